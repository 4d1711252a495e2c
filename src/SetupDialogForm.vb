' Builds, entirely in code, the modal settings dialog that SafetyMonitor.SetupDialog shows. The
' constructor creates the controls and stacks five rows: a banner, a communication group, a timing
' group, a test-result panel and a button row. Typed properties map straight onto the controls, so
' the caller fills them before ShowDialog and reads them back after OK. The TEST button builds a
' throwaway RainSensorClient from the values currently on screen, runs one query and paints the
' outcome into the result label without saving anything.
Imports System.Drawing
Imports System.Windows.Forms

Partial Friend NotInheritable Class SetupDialogForm

    Public Property DriverHost As String
        Get
            Return _txtHost.Text.Trim()
        End Get
        Set(value As String)
            _txtHost.Text = value
        End Set
    End Property

    Public Property PrimaryPort As Integer
        Get
            Return CInt(_numPrimaryPort.Value)
        End Get
        Set(value As Integer)
            ' NumericUpDown rejects values outside its Minimum to Maximum range, so a stored port
            ' outside 1 to 65535 makes this assignment throw ArgumentOutOfRangeException.
            _numPrimaryPort.Value = value
        End Set
    End Property

    ' The panel has no controls for the secondary port; these keep what SetupDialog hands
    ' them, so that OK writes it back unchanged.
    Public Property UseSecondaryPort As Boolean

    Public Property SecondaryPort As Integer

    Public Property PollIntervalMs As Integer
        Get
            Return CInt(_numPollMs.Value)
        End Get
        Set(value As Integer)
            ' The same range rule applies here: a stored poll interval below 250 or above 60000
            ' throws on assignment.
            _numPollMs.Value = value
        End Set
    End Property

    Public Property ConnectTimeoutMs As Integer
        Get
            Return CInt(_numConnectTimeout.Value)
        End Get
        Set(value As Integer)
            ' Both timeout setters throw for stored values outside 250 to 10000.
            _numConnectTimeout.Value = value
        End Set
    End Property

    Public Property ReadTimeoutMs As Integer
        Get
            Return CInt(_numReadTimeout.Value)
        End Get
        Set(value As Integer)
            _numReadTimeout.Value = value
        End Set
    End Property

    Public Sub New()
        _txtHost = New TextBox()
        _numPrimaryPort = New NumericUpDown()
        _numPollMs = New NumericUpDown()
        _numConnectTimeout = New NumericUpDown()
        _numReadTimeout = New NumericUpDown()
        _btnOk = New Button()
        _btnCancel = New Button()
        _btnTest = New Button()
        _lblTestResult = New Label()

        Me.Text = "EvriMex Control Panel"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(540, 470)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.Font = New Font("Yu Gothic UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point)
        Me.BackColor = Color.FromArgb(34, 39, 46)
        Me.ForeColor = Color.Gainsboro

        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(12), .BackColor = Me.BackColor}
        ' The root rows are fixed at 58+122+150+56+44 = 430 pixels, plus 24 of padding, for 454 in
        ' all, which fits the 470-pixel client height. Adding a field therefore means enlarging
        ' the group's row and ClientSize together.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 122))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 150))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        Me.Controls.Add(root)

        Dim banner As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(48, 56, 65), .Margin = New Padding(0, 0, 0, 8)}
        Dim bannerText As New Label() With {
            .Text = "EVRIMEX  CONTROL PANEL",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(120, 255, 170),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Yu Gothic UI", 14.0F, FontStyle.Bold, GraphicsUnit.Point),
            .Padding = New Padding(12, 0, 0, 0)
        }
        banner.Controls.Add(bannerText)
        root.Controls.Add(banner, 0, 0)

        Dim commGroup = CreateGroup("COMMUNICATION")
        commGroup.Margin = New Padding(0, 0, 0, 8)
        root.Controls.Add(commGroup, 0, 1)
        ' Two fixed 36-pixel rows plus 20 pixels of vertical padding take 92 of the 122 pixels
        ' given to this group, leaving the rest for its caption.
        Dim commTable As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .Padding = New Padding(10, 12, 10, 8), .BackColor = commGroup.BackColor}
        commTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        commTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        commTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        commTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        commGroup.Controls.Add(commTable)

        StyleTextBox(_txtHost)
        ' The default shown here lasts only until SetupDialog assigns the stored port through
        ' PrimaryPort.
        ConfigureNumeric(_numPrimaryPort, 1, 65535, SafetyMonitor.DefaultPrimaryPort)
        AddRow(commTable, 0, "IP ADDRESS / HOST", _txtHost)
        AddRow(commTable, 1, "PRIMARY PORT", _numPrimaryPort)

        Dim timingGroup = CreateGroup("TIMING")
        timingGroup.Margin = New Padding(0, 0, 0, 8)
        root.Controls.Add(timingGroup, 0, 2)
        ' Three 36-pixel rows plus padding take 128 of the 150 pixels given to this group.
        Dim timingTable As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3, .Padding = New Padding(10, 12, 10, 8), .BackColor = timingGroup.BackColor}
        timingTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        timingTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        timingTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        timingTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        timingTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        timingGroup.Controls.Add(timingTable)

        ConfigureNumeric(_numPollMs, 250, 60000, SafetyMonitor.DefaultPollMs)
        ' The 2000 values are placeholders until SetupDialog assigns the stored timeouts through
        ' the properties.
        ConfigureNumeric(_numConnectTimeout, 250, 10000, 2000)
        ConfigureNumeric(_numReadTimeout, 250, 10000, 2000)
        AddRow(timingTable, 0, "POLL INTERVAL (ms)", _numPollMs)
        AddRow(timingTable, 1, "CONNECT TIMEOUT", _numConnectTimeout)
        AddRow(timingTable, 2, "READ TIMEOUT", _numReadTimeout)

        Dim testPanel As New Panel() With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.FromArgb(24, 28, 32), .Margin = New Padding(0, 0, 0, 8)}
        _lblTestResult.Dock = DockStyle.Fill
        _lblTestResult.AutoSize = False
        _lblTestResult.TextAlign = ContentAlignment.MiddleLeft
        _lblTestResult.Padding = New Padding(12, 0, 12, 0)
        _lblTestResult.ForeColor = Color.FromArgb(255, 220, 120)
        _lblTestResult.Font = New Font("Consolas", 10.0F, FontStyle.Bold, GraphicsUnit.Point)
        ' READY is shown before any test has run; each test overwrites both the text and the
        ' color.
        _lblTestResult.Text = "READY"
        testPanel.Controls.Add(_lblTestResult)
        root.Controls.Add(testPanel, 0, 3)

        Dim buttons As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .BackColor = Me.BackColor}
        ' The percentages sum to exactly 100, so the three buttons split the row evenly.
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
        StyleButton(_btnTest, "TEST", Color.FromArgb(60, 90, 140))
        StyleButton(_btnCancel, "CANCEL", Color.FromArgb(96, 96, 96))
        StyleButton(_btnOk, "OK", Color.FromArgb(60, 120, 80))
        ' A button with a DialogResult closes the modal dialog with that result when clicked. TEST
        ' has none, so it only runs its handler and the dialog stays open.
        _btnOk.DialogResult = DialogResult.OK
        _btnCancel.DialogResult = DialogResult.Cancel
        AddHandler _btnTest.Click, AddressOf BtnTest_Click
        buttons.Controls.Add(_btnTest, 0, 0)
        buttons.Controls.Add(_btnCancel, 1, 0)
        buttons.Controls.Add(_btnOk, 2, 0)
        root.Controls.Add(buttons, 0, 4)

        ' Enter triggers OK and Escape triggers Cancel.
        Me.AcceptButton = _btnOk
        Me.CancelButton = _btnCancel
    End Sub

    Private Shared Function CreateGroup(title As String) As GroupBox
        Return New GroupBox() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(120, 255, 170),
            .BackColor = Color.FromArgb(40, 46, 54),
            .Font = New Font("Yu Gothic UI", 9.5F, FontStyle.Bold, GraphicsUnit.Point)
        }
    End Function

    ''' <summary>
    ''' Puts a caption in column 0 and the given control, stretched to fill, in column 1 of the same
    ''' row. The caller supplies a distinct rowIndex for each field.
    ''' </summary>
    Private Shared Sub AddRow(table As TableLayoutPanel, rowIndex As Integer, labelText As String, control As Control)
        table.Controls.Add(New Label() With {
            .Text = labelText,
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .ForeColor = Color.Gainsboro,
            .Font = New Font("Yu Gothic UI", 9.0F, FontStyle.Bold, GraphicsUnit.Point),
            .Margin = New Padding(3, 8, 3, 3)
        }, 0, rowIndex)
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 4, 3, 4)
        table.Controls.Add(control, 1, rowIndex)
    End Sub

    ''' <summary>
    ''' Minimum and Maximum are set before Value because a NumericUpDown starts with a 0 to 100
    ''' range and would reject, for example, 4030 for the port.
    ''' </summary>
    Private Shared Sub ConfigureNumeric(box As NumericUpDown, minimum As Integer, maximum As Integer, defaultValue As Integer)
        box.Minimum = minimum
        box.Maximum = maximum
        box.Value = defaultValue
        box.ThousandsSeparator = False
        box.BackColor = Color.FromArgb(18, 22, 26)
        box.ForeColor = Color.FromArgb(120, 255, 170)
        box.BorderStyle = BorderStyle.FixedSingle
        box.TextAlign = HorizontalAlignment.Right
    End Sub

    Private Shared Sub StyleTextBox(box As TextBox)
        box.BackColor = Color.FromArgb(18, 22, 26)
        box.ForeColor = Color.FromArgb(120, 255, 170)
        box.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Private Shared Sub StyleButton(button As Button, caption As String, fillColor As Color)
        button.Text = caption
        button.Dock = DockStyle.Fill
        button.Height = 30
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 1
        button.FlatAppearance.BorderColor = Color.Black
        button.BackColor = fillColor
        button.ForeColor = Color.White
        button.Font = New Font("Yu Gothic UI", 9.0F, FontStyle.Bold, GraphicsUnit.Point)
        button.Margin = New Padding(4, 0, 4, 0)
    End Sub

    ''' <summary>
    ''' This handler is Async Sub because it is an event handler. After the Await it resumes on the
    ''' UI thread, so the label and button are updated directly. The button stays disabled for the
    ''' whole test, so a second click cannot start an overlapping query, and Finally re-enables it
    ''' even when the test throws.
    ''' </summary>
    Private Async Sub BtnTest_Click(sender As Object, e As EventArgs)
        _btnTest.Enabled = False
        _lblTestResult.Text = "TESTING..."
        _lblTestResult.ForeColor = Color.FromArgb(255, 220, 120)

        Try
            ' The settings come from the controls as they are now, saved or not. Only the primary
            ' port is tested: UseSecondaryPort is forced off, and the secondary port is filled
            ' with the default just to complete the settings.
            Dim settings As New RainSensorClient.Settings() With {
                .Host = DriverHost,
                .PrimaryPort = PrimaryPort,
                .SecondaryPort = SafetyMonitor.DefaultSecondaryPort,
                .UseSecondaryPort = False,
                .PollIntervalMs = PollIntervalMs,
                .ConnectTimeoutMs = ConnectTimeoutMs,
                .ReadTimeoutMs = ReadTimeoutMs
            }

            ' Using disposes the temporary client once the result has been shown.
            Using client As New RainSensorClient(settings)
                Dim result = Await client.TestOnceAsync()
                Dim status As String
                ' A connection failure takes precedence over the safety flag, so an unreachable
                ' sensor shows NOT CONNECT in orange rather than UNSAFE.
                If Not result.IsConnected Then
                    status = "NOT CONNECT"
                    _lblTestResult.ForeColor = Color.FromArgb(255, 160, 120)
                ElseIf result.IsSafe Then
                    status = "SAFE"
                    _lblTestResult.ForeColor = Color.FromArgb(120, 255, 170)
                Else
                    status = "UNSAFE"
                    _lblTestResult.ForeColor = Color.FromArgb(255, 120, 120)
                End If

                ' A Nothing RawResponse or ErrorText concatenates as empty, and Trim drops the
                ' joining space. With an empty response and error text E, the label reads "NOT
                ' CONNECT   E"; when both are empty, only the status is shown.
                Dim detail As String = (result.RawResponse & " " & result.ErrorText).Trim()
                If detail <> "" Then
                    _lblTestResult.Text = status & "   " & detail
                Else
                    _lblTestResult.Text = status
                End If
            End Using
        Catch ex As Exception
            ' Any exception from building or running the test shows its message in orange instead
            ' of leaving the handler.
            _lblTestResult.Text = ex.Message
            _lblTestResult.ForeColor = Color.FromArgb(255, 160, 120)
        Finally
            _btnTest.Enabled = True
        End Try
    End Sub
End Class
