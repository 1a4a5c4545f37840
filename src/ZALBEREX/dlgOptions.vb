Namespace ZALBEREX
''' <summary>
''' Tools > Options. No option is read yet, so the dialog holds only OK and Cancel.
''' </summary>
Public Class dlgOptions
    Inherits System.Windows.Forms.Form

    Friend WithEvents OK_Button As New Button()
    Friend WithEvents Cancel_Button As New Button()

    Public Sub New()
        OK_Button.Text = "OK"
        OK_Button.DialogResult = DialogResult.OK
        OK_Button.Location = New Point(118, 40)
        Cancel_Button.Text = "Cancel"
        Cancel_Button.DialogResult = DialogResult.Cancel
        Cancel_Button.Location = New Point(199, 40)
        Me.Controls.Add(OK_Button)
        Me.Controls.Add(Cancel_Button)
        Me.AcceptButton = OK_Button
        Me.CancelButton = Cancel_Button
        Me.ClientSize = New Size(286, 75)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Options"
    End Sub

End Class
End Namespace
