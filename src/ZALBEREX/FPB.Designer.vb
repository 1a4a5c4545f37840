Namespace ZALBEREX
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FPB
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
        Me.components = New System.ComponentModel.Container
        Me.mainset = New System.Windows.Forms.PictureBox
        Me.labCaption = New System.Windows.Forms.Label
        Me.ttFBP = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.mainset, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mainset
        '
        Me.mainset.BackColor = System.Drawing.Color.Cyan
        Me.mainset.Location = New System.Drawing.Point(0, 12)
        Me.mainset.Name = "mainset"
        Me.mainset.Size = New System.Drawing.Size(196, 32)
        Me.mainset.TabIndex = 0
        Me.mainset.TabStop = False
        '
        'labCaption
        '
        Me.labCaption.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.labCaption.Location = New System.Drawing.Point(246, 50)
        Me.labCaption.Name = "labCaption"
        Me.labCaption.Size = New System.Drawing.Size(169, 30)
        Me.labCaption.TabIndex = 1
        Me.labCaption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ttFBP
        '
        Me.ttFBP.AutoPopDelay = 60000
        Me.ttFBP.InitialDelay = 1000
        Me.ttFBP.IsBalloon = True
        Me.ttFBP.ReshowDelay = 100
        Me.ttFBP.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ttFBP.ToolTipTitle = "Scan Progress"
        Me.ttFBP.UseAnimation = False
        '
        'FPB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Controls.Add(Me.labCaption)
        Me.Controls.Add(Me.mainset)
        Me.Name = "FPB"
        Me.Size = New System.Drawing.Size(518, 96)
        CType(Me.mainset, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mainset As System.Windows.Forms.PictureBox
    Friend WithEvents labCaption As System.Windows.Forms.Label
    Friend WithEvents ttFBP As System.Windows.Forms.ToolTip

End Class
End Namespace
