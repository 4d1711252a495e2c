''' <summary>
''' Runs one TestOnceAsync of RainSensorClient against a LoopbackSensor on the primary port and
''' checks the connection, the safety and the error text. The theory sets the sensor's reply for
''' each case, and the fact points the client at a port whose listener was already stopped.
''' </summary>
Public Class RainSensorClientTests

    ''' <summary>
    ''' The 300 ms read timeout keeps the no-reply case short, while the connect timeout stays long
    ''' enough for a loopback connection.
    ''' </summary>
    Private Shared Async Function TestPortAsync(port As Integer) As Task(Of RainSensorClient.TestResult)
        Dim settings As New RainSensorClient.Settings() With {
            .Host = "127.0.0.1",
            .PrimaryPort = port,
            .ConnectTimeoutMs = 5000,
            .ReadTimeoutMs = 300
        }
        Using client As New RainSensorClient(settings)
            Return Await client.TestOnceAsync()
        End Using
    End Function

    <Theory>
    <InlineData("# r :", False, "")>
    <InlineData(":O#", True, "")>
    <InlineData("#X:", False, "connected / unexpected reply")>
    <InlineData(Nothing, False, "connected / no reply")>
    Public Async Function RepliesAreReadByTheRules(reply As String, safe As Boolean, errorText As String) As Task
        Using sensor As New LoopbackSensor(reply)
            Dim result = Await TestPortAsync(sensor.Port)
            Assert.True(result.IsConnected, result.ErrorText)
            Assert.Equal(safe, result.IsSafe)
            ' A non-empty expected error is prefixed with P and the port, for example
            ' "P4030:connected / no reply" on port 4030.
            Assert.Equal(If(errorText = "", "", $"P{sensor.Port}:{errorText}"), result.ErrorText)
        End Using
    End Function

    <Fact>
    Public Async Function APortWithNothingListeningIsNotConnected() As Task
        ' Disposing the sensor at once stops its listener, which leaves a loopback port with
        ' nothing listening.
        Dim closed As New LoopbackSensor(Nothing)
        closed.Dispose()

        Dim result = Await TestPortAsync(closed.Port)
        Assert.False(result.IsConnected)
        Assert.False(result.IsSafe)
    End Function
End Class
