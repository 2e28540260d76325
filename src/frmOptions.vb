''' <summary>
''' Edits the settings that the main window reacts to after the dialog: the reader, the AWC codes,
''' the shift start times and the core endpoint. OK writes them; Cancel leaves them as they were.
''' While a mode runs, the reader settings are read-only.
''' </summary>
Public Class frmOptions
    Inherits Form

    ''' <summary>
    ''' Two columns, so each AddField call fills one row with the caption on the left and its box on
    ''' the right; OK and Cancel share the last row.
    ''' </summary>
    Private ReadOnly OptionsLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
    Friend ReadOnly SerialNumberTextBox As TextBox
    Friend ReadOnly TxPowerTextBox As TextBox
    ''' <summary>
    ''' Order is manufacturer, filter, process, plant; OnOkClick maps indexes 0 to 3 onto the
    ''' settings in that same order, so both lists must stay aligned.
    ''' </summary>
    Friend ReadOnly CodeTextBoxes As TextBox()
    Friend ReadOnly ShiftTextBoxes As TextBox()
    Friend ReadOnly EndpointTextBox As TextBox

    Public Sub New(ByVal reader As M5eControl, ByVal running As Boolean)
        Dim settings As AppConfig = App.Configuration
        SerialNumberTextBox = AddField("Reader serial number", settings.RG900_SerialNumber)
        TxPowerTextBox = AddField("Tx power (dBm)", settings.RG900_TxPower_dBm.ToString())
        SerialNumberTextBox.ReadOnly = running
        TxPowerTextBox.ReadOnly = running
        CodeTextBoxes = {AddField("AWC manufacturer code", settings.AWC96_MfrCode.ToString()), AddField("AWC filter value", settings.AWC96_FilterValue.ToString()),
                         AddField("AWC process code", settings.AWC96_ProcCode.ToString()), AddField("AWC plant code", settings.AWC96_PlantCode.ToString())}
        ShiftTextBoxes = {AddField("Shift 1 start", settings.Shift1StartTime.ToString()), AddField("Shift 2 start", settings.Shift2StartTime.ToString()),
                          AddField("Shift 3 start", settings.Shift3StartTime.ToString())}
        EndpointTextBox = AddField("Core endpoint", settings.CoreEndpointName)

        Dim okButton As New Button() With {.Text = "OK"}
        ' Only Cancel carries a DialogResult, so it closes the dialog by itself; OK stays open
        ' until OnOkClick sets the result after saving.
        Dim cancelButton As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        AddHandler okButton.Click, AddressOf OnOkClick
        OptionsLayout.Controls.Add(okButton)
        OptionsLayout.Controls.Add(cancelButton)
        Controls.Add(OptionsLayout)
        ' Enter runs OnOkClick and Escape acts as Cancel.
        AcceptButton = okButton
        Me.CancelButton = cancelButton
        Text = "Options"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Private Function AddField(ByVal caption As String, ByVal value As String) As TextBox
        Dim box As New TextBox() With {.Text = value, .Width = 200}
        OptionsLayout.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left})
        OptionsLayout.Controls.Add(box)
        Return box
    End Function

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim txPower As Double
        Dim codes(3) As Byte
        Dim shifts(2) As TimeSpan
        ' Every later check is joined with AndAlso, so once valid is False the remaining boxes are
        ' not parsed. For example, a code of 256 fails Byte.TryParse.
        Dim valid As Boolean = Double.TryParse(TxPowerTextBox.Text, txPower) AndAlso M5eControl.TxPowerIsValid(txPower)
        For i As Integer = 0 To 3
            valid = valid AndAlso Byte.TryParse(CodeTextBoxes(i).Text, codes(i))
        Next
        For i As Integer = 0 To 2
            ' The shift start must fall within one day. "-01:00" fails the zero check, and
            ' "1.02:00" parses as one day two hours and fails TotalDays < 1.
            valid = valid AndAlso TimeSpan.TryParse(ShiftTextBoxes(i).Text, shifts(i)) AndAlso shifts(i) >= TimeSpan.Zero AndAlso shifts(i).TotalDays < 1
        Next
        If Not valid Then
            MessageBox.Show(String.Format("Tx power must lie from {0} to {1} dBm, the AWC codes from 0 to 255, the shift starts from 00:00 to 23:59.",
                                          M5eControl.MinTxPower_dBm, M5eControl.MaxTxPower_dBm), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The dialog stays open with the entries as typed, so they can be corrected, and
            ' nothing has been written yet.
            Return
        End If

        Dim settings As AppConfig = App.Configuration
        ' The serial number and endpoint are only trimmed, not checked, so an empty value is saved
        ' as is.
        settings.RG900_SerialNumber = SerialNumberTextBox.Text.Trim()
        settings.RG900_TxPower_dBm = txPower
        settings.AWC96_MfrCode = codes(0)
        settings.AWC96_FilterValue = codes(1)
        settings.AWC96_ProcCode = codes(2)
        settings.AWC96_PlantCode = codes(3)
        settings.Shift1StartTime = shifts(0)
        settings.Shift2StartTime = shifts(1)
        settings.Shift3StartTime = shifts(2)
        settings.CoreEndpointName = EndpointTextBox.Text.Trim()
        ' The settings are written first; setting DialogResult then closes the modal dialog.
        settings.Write()
        DialogResult = DialogResult.OK
    End Sub

End Class
