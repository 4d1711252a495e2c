Imports System.Threading
Imports ASCOM.Utilities

''' <summary>
''' The driver's entry in the profile, as the tests store and read it. Tests that touch it
''' belong to the collection "Profile", so that they do not run at once.
''' </summary>
Friend Module TestProfile
    Public Function Read(name As String) As String
        Using profile As New Profile() With {.DeviceType = "SafetyMonitor"}
            Return profile.GetValue(DriverRegistration.DriverId, name, String.Empty, Nothing)
        End Using
    End Function

    Public Sub Write(name As String, value As String)
        Using profile As New Profile() With {.DeviceType = "SafetyMonitor"}
            profile.WriteValue(DriverRegistration.DriverId, name, value)
        End Using
    End Sub

    Public Sub Clear()
        Using profile As New Profile() With {.DeviceType = "SafetyMonitor"}
            profile.Unregister(DriverRegistration.DriverId)
        End Using
    End Sub

    ''' <summary>
    ''' Polls condition until it holds, for ten seconds at most.
    ''' </summary>
    Public Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            If watch.ElapsedMilliseconds > 10000 Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function
End Module
