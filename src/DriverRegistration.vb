' Adds or removes this driver's ASCOM Profile entry as a SafetyMonitor, keyed by the fixed ID and
' description below.
Imports ASCOM.Utilities

Friend NotInheritable Class DriverRegistration
    ' ASCOM Driver registration values
    Public Const DriverId As String = "EvriMex.SafetyMonitor"
    Public Const DriverDescription As String = "Branenex SafetyMonitor for Rain Sensor"

    Public Shared Sub Register()
        Using P As New Profile()
            ' Set before Register, so the entry is filed under the SafetyMonitor device type.
            P.DeviceType = "SafetyMonitor"
            P.Register(DriverId, DriverDescription)
        End Using
    End Sub

    Public Shared Sub Unregister()
        Using P As New Profile()
            P.DeviceType = "SafetyMonitor"
            P.Unregister(DriverId)
        End Using
    End Sub
End Class
