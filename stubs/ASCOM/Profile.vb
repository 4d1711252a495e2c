' Stand-in for the ASCOM Platform's Profile, which no package registry serves. It keeps the
' values for real in the registry (Mono keeps that on disk), under
' Software\ASCOM\<DeviceType> Drivers\<driver id> of the current user.
Imports Microsoft.Win32

Namespace ASCOM.Utilities

    Public Class Profile
        Implements IDisposable

        ''' <summary>
        ''' Entries are filed by device type, so this is set before any other call.
        ''' </summary>
        Public Property DeviceType As String

        ''' <summary>
        ''' Files the driver, with its description as the default value of its key.
        ''' </summary>
        Public Sub Register(driverId As String, descriptiveName As String)
            Using key = Registry.CurrentUser.CreateSubKey(DriverKey(driverId))
                key.SetValue(String.Empty, descriptiveName)
            End Using
        End Sub

        Public Sub Unregister(driverId As String)
            Registry.CurrentUser.DeleteSubKeyTree(DriverKey(driverId), False)
        End Sub

        ''' <summary>
        ''' Gives defaultValue where nothing is stored. An empty subKey reads the driver's own key.
        ''' </summary>
        Public Function GetValue(driverId As String, name As String, subKey As String, defaultValue As String) As String
            Dim path = If(String.IsNullOrEmpty(subKey), DriverKey(driverId), DriverKey(driverId) & "\" & subKey)
            Using key = Registry.CurrentUser.OpenSubKey(path)
                Dim value = key?.GetValue(name)
                Return If(value Is Nothing, defaultValue, value.ToString())
            End Using
        End Function

        Public Sub WriteValue(driverId As String, name As String, value As String)
            Using key = Registry.CurrentUser.CreateSubKey(DriverKey(driverId))
                key.SetValue(name, value)
            End Using
        End Sub

        Private Function DriverKey(driverId As String) As String
            Return "Software\ASCOM\" & DeviceType & " Drivers\" & driverId
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
