' Exposes a rain sensor to ASCOM clients as a SafetyMonitor COM driver. Settings live in the ASCOM
' Profile under DriverRegistration.DriverId. LoadSettings reads them with typed fallbacks, and
' SaveSettings writes them back from SetupDialog. Connect builds a RainSensorClient from freshly
' loaded settings and starts it. Disconnect and Dispose tear it down, while IsSafe and DeviceState
' read through it only while connected. The fields _connected, _connecting and _client are only
' touched under _syncRoot, so connection changes and safety reads from different callers are
' serialized. The action and command members all throw NotImplementedException.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ASCOM.Utilities
Imports ASCOM.DeviceInterface

<ComVisible(True)>
<Guid("1F2B7A14-4A32-46A7-92C2-180F22A48C0F")>
<ProgId("EvriMex.SafetyMonitor")>
<ClassInterface(ClassInterfaceType.None)>
Public Class SafetyMonitor
    Implements ISafetyMonitorV3
    Implements IDisposable

    ''' <summary>
    ''' These are the fallbacks LoadSettings uses when a profile entry is missing or unparsable. The
    ''' Friend ones are also read by SetupDialogForm for its initial control values and its test
    ''' client.
    ''' </summary>
    Private Const DefaultHost As String = "127.0.0.1"
    Friend Const DefaultPrimaryPort As Integer = 4030
    Friend Const DefaultSecondaryPort As Integer = 4031
    Friend Const DefaultPollMs As Integer = 2000
    Private Const DefaultConnectTimeoutMs As Integer = 1500
    Private Const DefaultReadTimeoutMs As Integer = 1500

    ''' <summary>
    ''' This single lock guards the connection flags and the client, and every member that reads or
    ''' changes them takes it.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    Private _connected As Boolean
    Private _connecting As Boolean
    Private _client As RainSensorClient

    ''' <summary>
    ''' These COM registration hooks run when the assembly is registered or unregistered for COM,
    ''' and both hand the work to DriverRegistration.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub RegisterASCOM(ByVal t As Type)
        DriverRegistration.Register()
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub UnregisterASCOM(ByVal t As Type)
        DriverRegistration.Unregister()
    End Sub

    Public ReadOnly Property Name As String Implements ISafetyMonitorV3.Name
        Get
            Return "EvriMex"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ISafetyMonitorV3.Description
        Get
            Return "Branenex rain sensor SafetyMonitor driver"
        End Get
    End Property

    Public ReadOnly Property DriverInfo As String Implements ISafetyMonitorV3.DriverInfo
        Get
            Return "Branenex SafetyMonitor / TCP query :Q / #M:#R: compatible"
        End Get
    End Property

    Public ReadOnly Property DriverVersion As String Implements ISafetyMonitorV3.DriverVersion
        Get
            Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
            Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", v.Major, v.Minor)
        End Get
    End Property

    Public ReadOnly Property InterfaceVersion As Short Implements ISafetyMonitorV3.InterfaceVersion
        Get
            Return 3S
        End Get
    End Property

    Public Property Connected As Boolean Implements ISafetyMonitorV3.Connected
        Get
            SyncLock _syncRoot
                Return _connected
            End SyncLock
        End Get
        Set(value As Boolean)
            ' Setting true or false just forwards to Connect or Disconnect, so the early-return
            ' checks there also cover property-based connects.
            If value Then
                Connect()
            Else
                Disconnect()
            End If
        End Set
    End Property

    Public ReadOnly Property Connecting As Boolean Implements ISafetyMonitorV3.Connecting
        Get
            SyncLock _syncRoot
                Return _connecting
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Settings are reloaded from the profile on every connect, so values saved in SetupDialog take
    ''' effect at the next connect rather than on a client that is already running. A call made
    ''' while already connected or connecting returns without doing anything.
    ''' </summary>
    Public Sub Connect() Implements ISafetyMonitorV3.Connect
        SyncLock _syncRoot
            If _connected OrElse _connecting Then
                Return
            End If
            _connecting = True

            Try
                Dim settings = LoadSettings()
                _client = New RainSensorClient(settings)
                _client.Start()
                ' _connected is set only after Start returns. If loading or Start throws, the
                ' exception reaches the caller, _connected stays False and Finally still clears
                ' _connecting.
                _connected = True
            Finally
                _connecting = False
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns early when neither flag is set, so repeated calls, including a second Dispose, do
    ''' nothing. Otherwise the client is disposed and dropped before the connected flag is cleared.
    ''' </summary>
    Public Sub Disconnect() Implements ISafetyMonitorV3.Disconnect
        SyncLock _syncRoot
            If Not _connected AndAlso Not _connecting Then
                Return
            End If

            _connecting = True
            Try
                If _client IsNot Nothing Then
                    _client.Dispose()
                    _client = Nothing
                End If
                _connected = False
            Finally
                _connecting = False
            End Try
        End SyncLock
    End Sub

    Public ReadOnly Property IsSafe As Boolean Implements ISafetyMonitorV3.IsSafe
        Get
            SyncLock _syncRoot
                ' Reports unsafe whenever there is no running client, so a disconnected driver
                ' never reports safe. Otherwise the answer is whatever the client currently holds.
                If Not _connected OrElse _client Is Nothing Then
                    Return False
                End If
                Return _client.IsSafe
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property DeviceState As IStateValueCollection Implements ISafetyMonitorV3.DeviceState
        Get
            ' Builds a fresh snapshot on each read: a UTC timestamp plus Connected and IsSafe.
            ' Each of those takes the lock on its own, so the two values come from separate lock
            ' acquisitions.
            Return New StateValueCollection(
                New List(Of StateValue) From {
                    New StateValue(DateTime.UtcNow),
                    New StateValue("Connected", Connected),
                    New StateValue("IsSafe", IsSafe)
                })
        End Get
    End Property

    Public ReadOnly Property SupportedActions As ArrayList Implements ISafetyMonitorV3.SupportedActions
        Get
            ' A new empty list is returned on each call because no actions are offered; Action
            ' itself throws.
            Return New ArrayList()
        End Get
    End Property

    ''' <summary>
    ''' Copies the stored settings into the form and writes the form values back only when the user
    ''' confirms with OK. Cancel or closing the dialog leaves the profile untouched.
    ''' </summary>
    Public Sub SetupDialog() Implements ISafetyMonitorV3.SetupDialog
        Dim settings = LoadSettings()

        Using dlg As New SetupDialogForm()
            dlg.DriverHost = settings.Host
            dlg.PrimaryPort = settings.PrimaryPort
            dlg.UseSecondaryPort = settings.UseSecondaryPort
            dlg.SecondaryPort = settings.SecondaryPort
            dlg.PollIntervalMs = settings.PollIntervalMs
            dlg.ConnectTimeoutMs = settings.ConnectTimeoutMs
            dlg.ReadTimeoutMs = settings.ReadTimeoutMs

            If dlg.ShowDialog() = DialogResult.OK Then
                SaveSettings(New RainSensorClient.Settings() With {
                    .Host = dlg.DriverHost,
                    .PrimaryPort = dlg.PrimaryPort,
                    .SecondaryPort = dlg.SecondaryPort,
                    .UseSecondaryPort = dlg.UseSecondaryPort,
                    .PollIntervalMs = dlg.PollIntervalMs,
                    .ConnectTimeoutMs = dlg.ConnectTimeoutMs,
                    .ReadTimeoutMs = dlg.ReadTimeoutMs
                })
            End If
        End Using
    End Sub

    Public Function Action(ActionName As String, ActionParameters As String) As String Implements ISafetyMonitorV3.Action
        Throw New NotImplementedException("Action is not implemented.")
    End Function

    Public Sub CommandBlind(Command As String, Optional Raw As Boolean = False) Implements ISafetyMonitorV3.CommandBlind
        Throw New NotImplementedException("CommandBlind is not implemented.")
    End Sub

    Public Function CommandBool(Command As String, Optional Raw As Boolean = False) As Boolean Implements ISafetyMonitorV3.CommandBool
        Throw New NotImplementedException("CommandBool is not implemented.")
    End Function

    Public Function CommandString(Command As String, Optional Raw As Boolean = False) As String Implements ISafetyMonitorV3.CommandString
        Throw New NotImplementedException("CommandString is not implemented.")
    End Function

    ''' <summary>
    ''' LoadSettings and SaveSettings both use the SafetyMonitor device type and
    ''' DriverRegistration.DriverId with the same value names, which is what lets values round-trip
    ''' between them.
    ''' </summary>
    Private Shared Function LoadSettings() As RainSensorClient.Settings
        Using profile As New Profile()
            profile.DeviceType = "SafetyMonitor"
            Return New RainSensorClient.Settings() With {
                .Host = profile.GetValue(DriverRegistration.DriverId, "Host", String.Empty, DefaultHost),
                .PrimaryPort = ReadInt(profile, "PrimaryPort", DefaultPrimaryPort),
                .SecondaryPort = ReadInt(profile, "SecondaryPort", DefaultSecondaryPort),
                .UseSecondaryPort = ReadBool(profile, "UseSecondaryPort", True),
                .PollIntervalMs = ReadInt(profile, "PollIntervalMs", DefaultPollMs),
                .ConnectTimeoutMs = ReadInt(profile, "ConnectTimeoutMs", DefaultConnectTimeoutMs),
                .ReadTimeoutMs = ReadInt(profile, "ReadTimeoutMs", DefaultReadTimeoutMs)
            }
        End Using
    End Function

    Private Shared Sub SaveSettings(settings As RainSensorClient.Settings)
        Using profile As New Profile()
            profile.DeviceType = "SafetyMonitor"
            profile.WriteValue(DriverRegistration.DriverId, "Host", settings.Host)
            profile.WriteValue(DriverRegistration.DriverId, "PrimaryPort", settings.PrimaryPort.ToString(CultureInfo.InvariantCulture))
            profile.WriteValue(DriverRegistration.DriverId, "SecondaryPort", settings.SecondaryPort.ToString(CultureInfo.InvariantCulture))
            profile.WriteValue(DriverRegistration.DriverId, "UseSecondaryPort", settings.UseSecondaryPort.ToString())
            profile.WriteValue(DriverRegistration.DriverId, "PollIntervalMs", settings.PollIntervalMs.ToString(CultureInfo.InvariantCulture))
            profile.WriteValue(DriverRegistration.DriverId, "ConnectTimeoutMs", settings.ConnectTimeoutMs.ToString(CultureInfo.InvariantCulture))
            profile.WriteValue(DriverRegistration.DriverId, "ReadTimeoutMs", settings.ReadTimeoutMs.ToString(CultureInfo.InvariantCulture))
        End Using
    End Sub

    ''' <summary>
    ''' Any missing or non-integer entry falls back to the default, so a stored "abc" for
    ''' PrimaryPort yields 4030.
    ''' </summary>
    Private Shared Function ReadInt(profile As Profile, key As String, defaultValue As Integer) As Integer
        Dim text As String = profile.GetValue(DriverRegistration.DriverId, key, String.Empty, defaultValue.ToString(CultureInfo.InvariantCulture))
        Dim value As Integer
        If Integer.TryParse(text, value) Then
            Return value
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts True or False in any letter case, which matches what
    ''' Boolean.ToString writes in SaveSettings. Anything else yields the default.
    ''' </summary>
    Private Shared Function ReadBool(profile As Profile, key As String, defaultValue As Boolean) As Boolean
        Dim text As String = profile.GetValue(DriverRegistration.DriverId, key, String.Empty, defaultValue.ToString())
        Dim value As Boolean
        If Boolean.TryParse(text, value) Then
            Return value
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Disposing is the same as disconnecting and releases the client if one is running.
    ''' </summary>
    Public Sub Dispose() Implements ISafetyMonitorV3.Dispose, IDisposable.Dispose
        Disconnect()
    End Sub
End Class
