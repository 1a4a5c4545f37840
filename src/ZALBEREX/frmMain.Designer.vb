Namespace ZALBEREX
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmdBrowseSource = New System.Windows.Forms.Button()
        Me.cmdBrowseDestination = New System.Windows.Forms.Button()
        Me.cmdGo = New System.Windows.Forms.Button()
        Me.sfdDestination = New System.Windows.Forms.SaveFileDialog()
        Me.ofdSource = New System.Windows.Forms.OpenFileDialog()
        Me.PBIcon = New System.Windows.Forms.PictureBox()
        Me.cmdAbort = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdAbout = New System.Windows.Forms.Button()
        Me.cmdShowLog = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BrowseSourceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BrowseDestinationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrDongle = New System.Windows.Forms.Timer(Me.components)
        Me.fpbUsageMeter = New ZALBEREX.FPB()
        Me.fbbDest = New ZALBEREX.FBB()
        Me.fbbSource = New ZALBEREX.FBB()
        Me.fpbExpDate = New ZALBEREX.FPB()
        Me.FpbProgress = New ZALBEREX.FPB()
        Me.FpbDest = New ZALBEREX.FPB()
        Me.FpbSource = New ZALBEREX.FPB()
        CType(Me.PBIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdBrowseSource
        '
        Me.cmdBrowseSource.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowseSource.Location = New System.Drawing.Point(480, 54)
        Me.cmdBrowseSource.Name = "cmdBrowseSource"
        Me.cmdBrowseSource.Size = New System.Drawing.Size(97, 18)
        Me.cmdBrowseSource.TabIndex = 3
        Me.cmdBrowseSource.Text = "Browse Source"
        Me.cmdBrowseSource.UseVisualStyleBackColor = True
        '
        'cmdBrowseDestination
        '
        Me.cmdBrowseDestination.Enabled = False
        Me.cmdBrowseDestination.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowseDestination.Location = New System.Drawing.Point(480, 78)
        Me.cmdBrowseDestination.Name = "cmdBrowseDestination"
        Me.cmdBrowseDestination.Size = New System.Drawing.Size(97, 18)
        Me.cmdBrowseDestination.TabIndex = 4
        Me.cmdBrowseDestination.Text = "Browse Destination"
        Me.cmdBrowseDestination.UseVisualStyleBackColor = True
        '
        'cmdGo
        '
        Me.cmdGo.Enabled = False
        Me.cmdGo.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdGo.Location = New System.Drawing.Point(480, 102)
        Me.cmdGo.Name = "cmdGo"
        Me.cmdGo.Size = New System.Drawing.Size(97, 18)
        Me.cmdGo.TabIndex = 5
        Me.cmdGo.Text = "GO !"
        Me.cmdGo.UseVisualStyleBackColor = True
        '
        'sfdDestination
        '
        Me.sfdDestination.CheckFileExists = False
        '
        'ofdSource
        '
        Me.ofdSource.FileName = "OpenFileDialog1"
        '
        'PBIcon
        '
        Me.PBIcon.Image = CType(resources.GetObject("PBIcon.Image"), System.Drawing.Image)
        Me.PBIcon.Location = New System.Drawing.Point(2, 54)
        Me.PBIcon.Name = "PBIcon"
        Me.PBIcon.Size = New System.Drawing.Size(64, 64)
        Me.PBIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PBIcon.TabIndex = 6
        Me.PBIcon.TabStop = False
        '
        'cmdAbort
        '
        Me.cmdAbort.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAbort.Location = New System.Drawing.Point(480, 102)
        Me.cmdAbort.Name = "cmdAbort"
        Me.cmdAbort.Size = New System.Drawing.Size(97, 18)
        Me.cmdAbort.TabIndex = 7
        Me.cmdAbort.Text = "Abort"
        Me.cmdAbort.UseVisualStyleBackColor = True
        Me.cmdAbort.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(2, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(115, 12)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Video Images Processed :"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(270, 33)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 12)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Expiry Date :"
        '
        'cmdAbout
        '
        Me.cmdAbout.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAbout.Location = New System.Drawing.Point(531, 30)
        Me.cmdAbout.Name = "cmdAbout"
        Me.cmdAbout.Size = New System.Drawing.Size(46, 18)
        Me.cmdAbout.TabIndex = 13
        Me.cmdAbout.Text = "About"
        Me.cmdAbout.UseVisualStyleBackColor = True
        '
        'cmdShowLog
        '
        Me.cmdShowLog.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdShowLog.Location = New System.Drawing.Point(480, 126)
        Me.cmdShowLog.Name = "cmdShowLog"
        Me.cmdShowLog.Size = New System.Drawing.Size(97, 20)
        Me.cmdShowLog.TabIndex = 14
        Me.cmdShowLog.Text = "Show Log File"
        Me.cmdShowLog.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(2, 131)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 12)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Source Size :"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(234, 131)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 12)
        Me.Label4.TabIndex = 18
        Me.Label4.Text = "Destination Size :"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(137, 148)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(30, 12)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "DVD5"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(202, 148)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(30, 12)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "DVD9"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(379, 148)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(30, 12)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "DVD5"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(444, 148)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(30, 12)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "DVD9"
        '
        'cmdHelp
        '
        Me.cmdHelp.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdHelp.Location = New System.Drawing.Point(480, 30)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(46, 18)
        Me.cmdHelp.TabIndex = 25
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(581, 24)
        Me.MenuStrip1.TabIndex = 26
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BrowseSourceToolStripMenuItem, Me.BrowseDestinationToolStripMenuItem, Me.ToolStripSeparator1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'BrowseSourceToolStripMenuItem
        '
        Me.BrowseSourceToolStripMenuItem.Name = "BrowseSourceToolStripMenuItem"
        Me.BrowseSourceToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.BrowseSourceToolStripMenuItem.Text = "Browse Source"
        '
        'BrowseDestinationToolStripMenuItem
        '
        Me.BrowseDestinationToolStripMenuItem.Enabled = False
        Me.BrowseDestinationToolStripMenuItem.Name = "BrowseDestinationToolStripMenuItem"
        Me.BrowseDestinationToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.BrowseDestinationToolStripMenuItem.Text = "Browse Destination"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(174, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OptionsToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ToolsToolStripMenuItem.Text = "Tools"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(122, 22)
        Me.OptionsToolStripMenuItem.Text = "Options"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HelpToolStripMenuItem1, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'HelpToolStripMenuItem1
        '
        Me.HelpToolStripMenuItem1.Name = "HelpToolStripMenuItem1"
        Me.HelpToolStripMenuItem1.Size = New System.Drawing.Size(114, 22)
        Me.HelpToolStripMenuItem1.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'tmrDongle
        '
        Me.tmrDongle.Interval = 5000
        '
        'fpbUsageMeter
        '
        Me.fpbUsageMeter.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.fpbUsageMeter.BarBackColor = System.Drawing.SystemColors.Control
        Me.fpbUsageMeter.BarDividerColor = System.Drawing.SystemColors.Highlight
        Me.fpbUsageMeter.BarForeColor = System.Drawing.SystemColors.Highlight
        Me.fpbUsageMeter.BarText = "0 of 30"
        Me.fpbUsageMeter.BarTextForeColor = System.Drawing.SystemColors.ControlText
        Me.fpbUsageMeter.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fpbUsageMeter.InnerBorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fpbUsageMeter.Location = New System.Drawing.Point(120, 30)
        Me.fpbUsageMeter.MainMax = 100
        Me.fpbUsageMeter.MainMin = 0
        Me.fpbUsageMeter.MultiBar = False
        Me.fpbUsageMeter.Name = "fpbUsageMeter"
        Me.fpbUsageMeter.Size = New System.Drawing.Size(354, 18)
        Me.fpbUsageMeter.SubBar = False
        Me.fpbUsageMeter.SubBars = 0
        Me.fpbUsageMeter.TabIndex = 8
        Me.fpbUsageMeter.ToolTipBackColor = System.Drawing.SystemColors.Info
        Me.fpbUsageMeter.ToolTipText = Nothing
        Me.fpbUsageMeter.Value = 0
        '
        'fbbDest
        '
        Me.fbbDest.BarText = ""
        Me.fbbDest.BorderColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.fbbDest.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.fbbDest.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fbbDest.Location = New System.Drawing.Point(314, 127)
        Me.fbbDest.Name = "fbbDest"
        Me.fbbDest.NumBars = 2
        Me.fbbDest.Size = New System.Drawing.Size(160, 18)
        Me.fbbDest.TabIndex = 16
        '
        'fbbSource
        '
        Me.fbbSource.BarText = ""
        Me.fbbSource.BorderColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.fbbSource.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.fbbSource.Location = New System.Drawing.Point(72, 127)
        Me.fbbSource.Name = "fbbSource"
        Me.fbbSource.NumBars = 3
        Me.fbbSource.Size = New System.Drawing.Size(160, 18)
        Me.fbbSource.TabIndex = 15
        '
        'fpbExpDate
        '
        Me.fpbExpDate.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.fpbExpDate.BarBackColor = System.Drawing.SystemColors.Window
        Me.fpbExpDate.BarDividerColor = System.Drawing.SystemColors.Window
        Me.fpbExpDate.BarForeColor = System.Drawing.SystemColors.Window
        Me.fpbExpDate.BarText = ""
        Me.fpbExpDate.BarTextForeColor = System.Drawing.SystemColors.ControlText
        Me.fpbExpDate.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fpbExpDate.InnerBorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fpbExpDate.Location = New System.Drawing.Point(337, 30)
        Me.fpbExpDate.MainMax = 100
        Me.fpbExpDate.MainMin = 0
        Me.fpbExpDate.MultiBar = False
        Me.fpbExpDate.Name = "fpbExpDate"
        Me.fpbExpDate.Size = New System.Drawing.Size(137, 18)
        Me.fpbExpDate.SubBar = False
        Me.fpbExpDate.SubBars = 0
        Me.fpbExpDate.TabIndex = 11
        Me.fpbExpDate.ToolTipBackColor = System.Drawing.SystemColors.Info
        Me.fpbExpDate.ToolTipText = Nothing
        Me.fpbExpDate.Value = 0
        '
        'FpbProgress
        '
        Me.FpbProgress.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.FpbProgress.BarBackColor = System.Drawing.SystemColors.Control
        Me.FpbProgress.BarDividerColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(113, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.FpbProgress.BarForeColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.FpbProgress.BarText = "0 %"
        Me.FpbProgress.BarTextForeColor = System.Drawing.SystemColors.ControlText
        Me.FpbProgress.Enabled = False
        Me.FpbProgress.InnerBorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FpbProgress.Location = New System.Drawing.Point(72, 102)
        Me.FpbProgress.MainMax = 100
        Me.FpbProgress.MainMin = 0
        Me.FpbProgress.MultiBar = False
        Me.FpbProgress.Name = "FpbProgress"
        Me.FpbProgress.Size = New System.Drawing.Size(402, 18)
        Me.FpbProgress.SubBar = False
        Me.FpbProgress.SubBars = 0
        Me.FpbProgress.TabIndex = 2
        Me.FpbProgress.ToolTipBackColor = System.Drawing.SystemColors.Info
        Me.FpbProgress.ToolTipText = Nothing
        Me.FpbProgress.Value = 0
        '
        'FpbDest
        '
        Me.FpbDest.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.FpbDest.BarBackColor = System.Drawing.SystemColors.Control
        Me.FpbDest.BarDividerColor = System.Drawing.SystemColors.Highlight
        Me.FpbDest.BarForeColor = System.Drawing.SystemColors.Highlight
        Me.FpbDest.BarText = ""
        Me.FpbDest.BarTextForeColor = System.Drawing.SystemColors.ControlText
        Me.FpbDest.Enabled = False
        Me.FpbDest.InnerBorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FpbDest.Location = New System.Drawing.Point(72, 78)
        Me.FpbDest.MainMax = 100
        Me.FpbDest.MainMin = 0
        Me.FpbDest.MultiBar = False
        Me.FpbDest.Name = "FpbDest"
        Me.FpbDest.Size = New System.Drawing.Size(402, 18)
        Me.FpbDest.SubBar = False
        Me.FpbDest.SubBars = 0
        Me.FpbDest.TabIndex = 1
        Me.FpbDest.ToolTipBackColor = System.Drawing.SystemColors.Info
        Me.FpbDest.ToolTipText = Nothing
        Me.FpbDest.Value = 0
        '
        'FpbSource
        '
        Me.FpbSource.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.FpbSource.BarBackColor = System.Drawing.SystemColors.Window
        Me.FpbSource.BarDividerColor = System.Drawing.SystemColors.Highlight
        Me.FpbSource.BarForeColor = System.Drawing.SystemColors.Highlight
        Me.FpbSource.BarText = ""
        Me.FpbSource.BarTextForeColor = System.Drawing.SystemColors.ControlText
        Me.FpbSource.InnerBorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FpbSource.Location = New System.Drawing.Point(72, 54)
        Me.FpbSource.MainMax = 100
        Me.FpbSource.MainMin = 0
        Me.FpbSource.MultiBar = False
        Me.FpbSource.Name = "FpbSource"
        Me.FpbSource.Size = New System.Drawing.Size(402, 18)
        Me.FpbSource.SubBar = False
        Me.FpbSource.SubBars = 0
        Me.FpbSource.TabIndex = 0
        Me.FpbSource.ToolTipBackColor = System.Drawing.SystemColors.Info
        Me.FpbSource.ToolTipText = Nothing
        Me.FpbSource.Value = 0
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(581, 167)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.fpbUsageMeter)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.fbbDest)
        Me.Controls.Add(Me.fbbSource)
        Me.Controls.Add(Me.cmdShowLog)
        Me.Controls.Add(Me.cmdAbout)
        Me.Controls.Add(Me.fpbExpDate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PBIcon)
        Me.Controls.Add(Me.cmdGo)
        Me.Controls.Add(Me.cmdBrowseDestination)
        Me.Controls.Add(Me.cmdBrowseSource)
        Me.Controls.Add(Me.FpbProgress)
        Me.Controls.Add(Me.FpbDest)
        Me.Controls.Add(Me.FpbSource)
        Me.Controls.Add(Me.cmdAbort)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.Text = "Patronus"
        CType(Me.PBIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FpbSource As ZALBEREX.FPB
    Friend WithEvents FpbDest As ZALBEREX.FPB
    Friend WithEvents FpbProgress As ZALBEREX.FPB
    Friend WithEvents cmdBrowseSource As System.Windows.Forms.Button
    Friend WithEvents cmdBrowseDestination As System.Windows.Forms.Button
    Friend WithEvents cmdGo As System.Windows.Forms.Button
    Friend WithEvents sfdDestination As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ofdSource As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PBIcon As System.Windows.Forms.PictureBox
    Friend WithEvents cmdAbort As System.Windows.Forms.Button
    Friend WithEvents fpbUsageMeter As ZALBEREX.FPB
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents fpbExpDate As ZALBEREX.FPB
    Friend WithEvents cmdAbout As System.Windows.Forms.Button
    Friend WithEvents cmdShowLog As System.Windows.Forms.Button
    Friend WithEvents fbbSource As ZALBEREX.FBB
    Friend WithEvents fbbDest As ZALBEREX.FBB
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BrowseSourceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BrowseDestinationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrDongle As System.Windows.Forms.Timer

End Class
End Namespace
