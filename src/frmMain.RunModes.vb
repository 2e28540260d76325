' Handles part of the main form's interaction: a password prompt that checks the typed entry
' against an expected value, a helper that makes a text box read-only while keeping its background
' color, and mode-menu handling. A click on a mode button highlights that button and switches to
' the matching tab, but only while the run mode is Idle.
Imports System.Data.SqlClient


Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.CabineTRACK.CWS.Comm
Imports NorthernApex.RFID.ThingMagic

Partial Public Class frmMain
    Inherits Form

    Protected Enum RunModes
        Idle = 0
        TagInitialization = 1
        ReadTags = 2
        RecodeTags = 3
        ReadTagForItemNumber = 4
        KillTags = 5
        ReadTagForKill = 6
        RepairFinishTags = 7
        ReadTagForRepairFinish = 8
        PaintRecodeTag = 9
        EmployeeTagInit = 10
    End Enum

#Region "St-805 Writer Interaction"


  ''' <summary>
  ''' Returns True only when the trimmed entry exactly equals password; a mismatch after OK shows a
  ''' warning and returns False, and cancelling returns False with no message.
  ''' </summary>
  Private Function ValidatePassword(ByVal password As String) As Boolean

    Using pwd As New frmEnterPassword
      If pwd.ShowDialog = Windows.Forms.DialogResult.OK Then
        If Trim(pwd.Password) = password Then
          Return True
        End If
        MessageBox.Show("Unable to electronically authenticate your password, defaulting to local password." +
                        vbCrLf + vbCrLf + "Do not press cancel and the system will create a local temporary pass code. This will be sent to CabineTRACK so that working with the system will continue to work in just a few minutes.",
                        "Connectivity Issue Prevents Electronic Password Authentication",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
      End If
    End Using
    Return False

  End Function

  Private Shared Sub ApplyTextBoxStyle(ByVal targetBox As TextBox)

    targetBox.SuspendLayout()
    targetBox.ReadOnly = False
    ' The color is read before ReadOnly is set and written back afterwards, so the box keeps its
    ' editable background instead of the default read-only grey.
    Dim originalColor As Color = targetBox.BackColor
    targetBox.ReadOnly = True
    targetBox.BackColor = originalColor
    targetBox.ResumeLayout()

  End Sub


#End Region


#Region "Form Colors and Resetting"

  Private Sub OnModeButtonClick(ByVal sender As Object, ByVal e As EventArgs)

    ' Mode buttons are ignored unless the form is Idle, so the tab cannot change during an
    ' operation.
    If _runMode = RunModes.Idle Then
      Dim btn As Button = TryCast(sender, Button)

      SelectButton(btn)
    End If
  End Sub

  Private Sub SelectButton(ByVal selectBtn As Button)

    MenuInitTagButton.BackColor = SystemColors.Control
    MenuReadTagButton.BackColor = SystemColors.Control

    If selectBtn IsNot Nothing Then
      selectBtn.BackColor = Color.LawnGreen
      ' The tab is matched by button text, ignoring case: a button whose text matches
      ' MenuReadTagButton selects index 1. Clicking LastButton again skips the switch.
      If LastButton IsNot selectBtn Then
        Select Case LCase(selectBtn.Text)
          Case LCase(MenuInitTagButton.Text)
            ModesTabControl.SelectedIndex = 0

          Case LCase(MenuReadTagButton.Text)
            ModesTabControl.SelectedIndex = 1
        End Select
        LastButton = selectBtn
      End If
    End If
  End Sub

  Private Sub ApplyInitialState(ByVal sender As Object, ByVal e As EventArgs)

    WriteTagButton.Visible = False
    ModeLabel.BackColor = SystemColors.Control
    ModeLabel.ForeColor = SystemColors.ControlText
  End Sub


#End Region


End Class
