Namespace ZALBEREX
''' <summary>
''' Tools > Options: the layer break, in sectors, that Go hands to the engine. The box opens with
''' frmMain's m_LayerBreak and takes only what frmMain.txtLB_KeyPress lets through; OK stores its
''' number there (an empty box stores 0), Cancel changes nothing.
''' </summary>
Public Class dlgOptions
    Inherits System.Windows.Forms.Form

    Friend lblLB As New Label()
    Friend txtLB As New TextBox()
    Friend WithEvents OK_Button As New Button()
    Friend WithEvents Cancel_Button As New Button()

    Public Sub New()
        lblLB.Text = "Layer break (sectors):"
        lblLB.AutoSize = True
        lblLB.Location = New Point(12, 15)
        txtLB.Location = New Point(150, 12)
        txtLB.Size = New Size(124, 20)
        AddHandler txtLB.KeyPress, AddressOf frmMain.txtLB_KeyPress
        OK_Button.Text = "OK"
        OK_Button.DialogResult = DialogResult.OK
        OK_Button.Location = New Point(118, 40)
        Cancel_Button.Text = "Cancel"
        Cancel_Button.DialogResult = DialogResult.Cancel
        Cancel_Button.Location = New Point(199, 40)
        Me.Controls.Add(lblLB)
        Me.Controls.Add(txtLB)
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

    Private Sub dlgOptions_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then txtLB.Text = CStr(frmMain.m_LayerBreak)
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        frmMain.m_LayerBreak = CInt(Val(txtLB.Text))
    End Sub

End Class
End Namespace
