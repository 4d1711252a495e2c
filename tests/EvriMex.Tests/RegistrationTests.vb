''' <summary>
''' Registers the driver through its own registration function, checks that the profile holds its
''' description, then unregisters it and checks that the entry is gone.
''' </summary>
<Collection("Profile")>
Public Class RegistrationTests

    <Fact>
    Public Sub RegisterFilesTheDriverUnderSafetyMonitorAndUnregisterRemovesIt()
        SafetyMonitor.RegisterASCOM(GetType(SafetyMonitor))
        Assert.Equal("Branenex SafetyMonitor for Rain Sensor", TestProfile.Read(String.Empty))

        SafetyMonitor.UnregisterASCOM(GetType(SafetyMonitor))
        Assert.Null(TestProfile.Read(String.Empty))
    End Sub
End Class
