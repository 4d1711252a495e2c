''' <summary>
''' Tests SafetyMonitor against two LoopbackSensors that answer #C:, with the profile pointing the
''' driver's host, primary port and secondary port at them and a 250 ms poll interval. xUnit makes a
''' new instance for each test, so each test gets fresh sensors, a fresh monitor and a fresh
''' profile, and Dispose clears the profile afterwards. Changes of IsSafe are waited for with
''' TestProfile.WaitFor, since they show only some time after Connect or after a reply changes.
''' </summary>
<Collection("Profile")>
Public Class SafetyMonitorTests
    Implements IDisposable

    Private ReadOnly _primary As New LoopbackSensor("#C:")
    Private ReadOnly _secondary As New LoopbackSensor("#C:")
    ''' <summary>
    ''' Field initializers run before the constructor body, so the monitor exists before the profile
    ''' is written; the tests rely on the settings counting from Connect on.
    ''' </summary>
    Private ReadOnly _monitor As New SafetyMonitor()

    Public Sub New()
        TestProfile.Write("Host", "127.0.0.1")
        TestProfile.Write("PrimaryPort", _primary.Port.ToString())
        TestProfile.Write("SecondaryPort", _secondary.Port.ToString())
        TestProfile.Write("PollIntervalMs", "250")
    End Sub

    <Fact>
    Public Sub IdentityGivesInterfaceVersionThreeAndTheAssemblyVersion()
        Dim version = GetType(SafetyMonitor).Assembly.GetName().Version
        Assert.Equal(3S, _monitor.InterfaceVersion)
        Assert.Equal($"{version.Major}.{version.Minor}", _monitor.DriverVersion)
    End Sub

    <Fact>
    Public Sub ConnectPollsUntilSafeAndDisconnectMakesItUnsafe()
        ' Before any connection the monitor reports unsafe.
        Assert.False(_monitor.IsSafe)
        _monitor.Connected = True
        Assert.True(TestProfile.WaitFor(Function() _monitor.IsSafe))

        _monitor.Connected = False
        Assert.False(_monitor.Connected)
        Assert.False(_monitor.IsSafe)
    End Sub

    <Fact>
    Public Sub RainOnTheSecondaryPortMakesItUnsafeAndDeviceStateSaysSo()
        _monitor.Connect()
        Assert.True(TestProfile.WaitFor(Function() _monitor.IsSafe))

        ' Only the secondary port turns to rain, so becoming unsafe here shows that rain on either
        ' port is enough.
        _secondary.Reply = "#R:"
        Assert.True(TestProfile.WaitFor(Function() Not _monitor.IsSafe))

        Dim state = _monitor.DeviceState.ToDictionary(Function(entry) entry.Name, Function(entry) entry.Value)
        Assert.IsType(Of Date)(state("TimeStamp"))
        Assert.Equal(True, state("Connected"))
        Assert.Equal(False, state("IsSafe"))
    End Sub

    <Fact>
    Public Sub SecondaryPortIsNotAskedWhenSwitchedOff()
        ' Written after the monitor was made but before Connect, which is when the test expects it
        ' to take effect.
        TestProfile.Write("UseSecondaryPort", "False")
        _secondary.Reply = "#R:"
        _monitor.Connect()

        Assert.True(TestProfile.WaitFor(Function() _monitor.IsSafe))
        ' A count of zero means not a single read reached the secondary sensor while the monitor
        ' polled.
        Assert.Equal(0, _secondary.Queries)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _monitor.Dispose()
        _primary.Dispose()
        _secondary.Dispose()
        ' Removing the driver's key keeps one test's settings out of the next.
        TestProfile.Clear()
    End Sub
End Class
