Imports System.Windows.Forms

''' <summary>
''' The control panel, opened through SafetyMonitor.SetupDialog as a client opens it. Needs a
''' display: run under xvfb-run where there is no desktop.
''' </summary>
<Collection("Profile")>
Public Class SetupDialogTests
    Implements IDisposable

    ''' <summary>
    ''' Mono's Windows Forms hands every await continuation to the thread that used it first, so
    ''' all control panels of the test run are opened on this one thread, one after the other.
    ''' </summary>
    Private Shared ReadOnly UiWork As New Concurrent.BlockingCollection(Of Action)

    ''' <summary>
    ''' One background STA thread drains UiWork for the whole run, so every WithControlPanel call
    ''' runs on it, in the order the calls were added.
    ''' </summary>
    Shared Sub New()
        Dim ui As New Threading.Thread(
            Sub()
                For Each work In UiWork.GetConsumingEnumerable()
                    work()
                Next
            End Sub) With {.IsBackground = True}
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
    End Sub

    Public Sub New()
        TestProfile.Write("Host", "127.0.0.1")
        TestProfile.Write("PrimaryPort", "4030")
        TestProfile.Write("UseSecondaryPort", "True")
        TestProfile.Write("SecondaryPort", "5031")
    End Sub

    ''' <summary>
    ''' Opens the control panel on the UI thread, where a timer hands the shown form to act; act
    ''' ends by closing it. A failure inside act closes the form and is thrown here.
    ''' </summary>
    Private Shared Sub WithControlPanel(act As Action(Of Form))
        ' Set on the UI thread and read here only after closed is set, when the UI thread has
        ' finished with it.
        Dim failure As Exception = Nothing
        Using closed As New Threading.ManualResetEventSlim()
            UiWork.Add(
                Sub()
                    ' The timer is made on the UI thread before SetupDialog opens the form, so its
                    ' Tick runs inside the dialog's message loop and looks for a visible form
                    ' every 100 ms until one is shown.
                    Using timer As New Timer() With {.Interval = 100}
                        AddHandler timer.Tick,
                            Sub()
                                Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(form) form.Visible)
                                If dialog Is Nothing Then Return
                                ' Stopped before act runs, so that act, which may pump messages
                                ' with DoEvents, does not get a second Tick.
                                timer.Stop()
                                Try
                                    act(dialog)
                                Catch ex As Exception
                                    failure = ex
                                    ' Closing the dialog lets SetupDialog return, so the UI thread
                                    ' can go on to closed.Set and the next work item.
                                    dialog.Close()
                                End Try
                            End Sub
                        timer.Start()
                        Try
                            Using monitor As New SafetyMonitor()
                                monitor.SetupDialog()
                            End Using
                        Catch ex As Exception
                            ' A failure of SetupDialog itself, for example where there is no
                            ' display, comes back to the test thread the same way.
                            failure = ex
                        End Try
                    End Using
                    ' Set in every case after the timer is disposed, even when act failed, so the
                    ' test thread waits the full minute only when the dialog stays open.
                    closed.Set()
                End Sub)
            ' Sixty seconds bound a dialog that act never closes; a captured failure is then
            ' rethrown on the test thread so that xUnit reports it.
            Assert.True(closed.Wait(60000), "the control panel did not close")
        End Using
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>
    ''' Searches depth first, checking a child before its own children, so the first match in that
    ''' order wins; it gives Nothing when no control matches.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(parent As Control, match As Func(Of T, Boolean)) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso match(CType(child, T)) Then Return CType(child, T)
            Dim found = Find(child, match)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Shared Function FindButton(dialog As Form, caption As String) As Button
        Return Find(Of Button)(dialog, Function(button) button.Text = caption)
    End Function

    Private Shared Function PrimaryPortBox(dialog As Form) As NumericUpDown
        ' The primary port box is recognised by the 4030 the constructor stored, so this finds it
        ' only while its value is unchanged.
        Return Find(Of NumericUpDown)(dialog, Function(box) box.Value = 4030)
    End Function

    <Fact>
    Public Sub OkSavesHostAndPrimaryPortAndKeepsTheSecondaryPort()
        WithControlPanel(
            Sub(dialog)
                ' The host box is recognised by its text and then changed.
                Find(Of TextBox)(dialog, Function(box) box.Text = "127.0.0.1").Text = "sensor.local"
                PrimaryPortBox(dialog).Value = 4040
                FindButton(dialog, "OK").PerformClick()
            End Sub)

        Assert.Equal("sensor.local", TestProfile.Read("Host"))
        Assert.Equal("4040", TestProfile.Read("PrimaryPort"))
        ' The secondary port settings are not touched in the dialog, so OK must write back the
        ' values it was opened with.
        Assert.Equal("True", TestProfile.Read("UseSecondaryPort"))
        Assert.Equal("5031", TestProfile.Read("SecondaryPort"))
    End Sub

    <Fact>
    Public Sub CancelLeavesTheProfileAsItWas()
        WithControlPanel(
            Sub(dialog)
                Find(Of TextBox)(dialog, Function(box) box.Text = "127.0.0.1").Text = "sensor.local"
                FindButton(dialog, "CANCEL").PerformClick()
            End Sub)

        Assert.Equal("127.0.0.1", TestProfile.Read("Host"))
        ' Cancel writes nothing, so PollIntervalMs, which these tests never set, stays absent.
        Assert.Null(TestProfile.Read("PollIntervalMs"))
    End Sub

    <Fact>
    Public Sub TestButtonShowsTheResultAndIsUsableAgain()
        ' One sensor answers #C:, and the other has its listener stopped, so nothing listens on
        ' its port.
        Dim sensor As New LoopbackSensor("#C:")
        Dim closed As New LoopbackSensor(Nothing)
        closed.Dispose()
        Dim results As New List(Of String)

        WithControlPanel(
            Sub(dialog)
                Dim test = FindButton(dialog, "TEST")
                Dim result = Find(Of Label)(dialog, Function(label) label.Text = "READY")
                Dim portBox = PrimaryPortBox(dialog)
                For Each port In {sensor.Port, closed.Port}
                    ' The port box is set before each click, so each test run uses the value in
                    ' the box rather than the saved profile.
                    portBox.Value = port
                    test.PerformClick()
                    Assert.True(TestProfile.WaitFor(
                        Function()
                            Application.DoEvents()
                            ' A result counts as done when TEST is enabled again and the label no
                            ' longer says TESTING...; DoEvents meanwhile lets the dialog handle
                            ' the end of the test on this thread.
                            Return test.Enabled AndAlso result.Text <> "TESTING..."
                        End Function))
                    results.Add(result.Text)
                Next
                FindButton(dialog, "CANCEL").PerformClick()
            End Sub)
        sensor.Dispose()

        ' The listening port gives SAFE with the port and the reply, while the closed port gives
        ' NOT CONNECT with a connect timeout.
        Assert.Equal($"SAFE   P{sensor.Port}:#C:", results(0))
        Assert.Equal($"NOT CONNECT   P{closed.Port}: P{closed.Port}:connect timeout", results(1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the profile, so the host and ports written by the constructor do not carry over
        ' to the next test.
        TestProfile.Clear()
    End Sub
End Class
