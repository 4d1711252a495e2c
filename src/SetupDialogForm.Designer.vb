Imports System.Windows.Forms

Partial Friend NotInheritable Class SetupDialogForm
    Inherits Form

    Private ReadOnly _txtHost As TextBox
    Private ReadOnly _numPrimaryPort As NumericUpDown
    Private ReadOnly _numPollMs As NumericUpDown
    Private ReadOnly _numConnectTimeout As NumericUpDown
    Private ReadOnly _numReadTimeout As NumericUpDown
    Private ReadOnly _btnOk As Button
    Private ReadOnly _btnCancel As Button
    Private ReadOnly _btnTest As Button
    Private ReadOnly _lblTestResult As Label
End Class
