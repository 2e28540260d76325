''' <summary>
''' Asks for the password that opens the options; the text typed is masked.
''' </summary>
Public Class frmEnterPassword
    Inherits Form

    Friend ReadOnly PasswordTextBox As New TextBox() With {.UseSystemPasswordChar = True, .Location = New Point(12, 12), .Width = 260}

    Public Sub New()
        Dim okButton As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(116, 44)}
        Dim cancelButton As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(197, 44)}
        Controls.AddRange(New Control() {PasswordTextBox, okButton, cancelButton})
        ' Enter presses OK, whose DialogResult closes a modal dialog with OK; Escape does the same
        ' through Cancel.
        AcceptButton = okButton
        ' Me is required: VB names ignore case, so a bare CancelButton would mean the local button
        ' and assign it to itself.
        Me.CancelButton = cancelButton
        Text = "Password"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(284, 80)
    End Sub

    ''' <summary>
    ''' This reads the text box live, so it still holds the typed text after the dialog closes,
    ''' until the form is disposed.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            Return PasswordTextBox.Text
        End Get
    End Property

End Class
