' Stand-in for the ASCOM Platform's device interfaces, which no package registry serves.
' It holds only the members that the EvriMex driver implements or calls.

Namespace ASCOM.DeviceInterface

    Public Interface ISafetyMonitorV3
        ReadOnly Property Name As String
        ReadOnly Property Description As String
        ReadOnly Property DriverInfo As String
        ReadOnly Property DriverVersion As String
        ReadOnly Property InterfaceVersion As Short
        Property Connected As Boolean
        ReadOnly Property Connecting As Boolean
        Sub Connect()
        Sub Disconnect()
        ReadOnly Property IsSafe As Boolean
        ReadOnly Property DeviceState As IStateValueCollection
        ReadOnly Property SupportedActions As ArrayList
        Sub SetupDialog()
        Function Action(ActionName As String, ActionParameters As String) As String
        Sub CommandBlind(Command As String, Optional Raw As Boolean = False)
        Function CommandBool(Command As String, Optional Raw As Boolean = False) As Boolean
        Function CommandString(Command As String, Optional Raw As Boolean = False) As String
        Sub Dispose()
    End Interface

    ''' <summary>
    ''' The operational state of a device, one named value an entry.
    ''' </summary>
    Public Interface IStateValueCollection
        Inherits IEnumerable(Of StateValue)
    End Interface

    Public Class StateValueCollection
        Implements IStateValueCollection

        Private ReadOnly _values As List(Of StateValue)

        Public Sub New(values As List(Of StateValue))
            _values = values
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of StateValue) Implements IEnumerable(Of StateValue).GetEnumerator
            Return _values.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function
    End Class

    Public Class StateValue
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        ''' <summary>
        ''' The entry that tells when the state was read.
        ''' </summary>
        Public Sub New(timeStamp As Date)
            Me.New("TimeStamp", timeStamp)
        End Sub
    End Class
End Namespace
