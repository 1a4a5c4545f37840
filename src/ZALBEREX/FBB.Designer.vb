Namespace ZALBEREX
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FBB
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.labCaption = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'labCaption
        '
        Me.labCaption.BackColor = System.Drawing.Color.Transparent
        Me.labCaption.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.labCaption.Location = New System.Drawing.Point(3, 12)
        Me.labCaption.Name = "labCaption"
        Me.labCaption.Size = New System.Drawing.Size(169, 30)
        Me.labCaption.TabIndex = 2
        Me.labCaption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FBB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.labCaption)
        Me.Name = "FBB"
        Me.Size = New System.Drawing.Size(194, 77)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labCaption As System.Windows.Forms.Label

End Class
End Namespace
