<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class classScanner
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(classScanner))
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.updnOffsetY = New System.Windows.Forms.NumericUpDown()
        Me.updnOffsetX = New System.Windows.Forms.NumericUpDown()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.RangeCalibrateLabel = New System.Windows.Forms.Label()
        Me.sliderScannerRangeCalibrate = New System.Windows.Forms.TrackBar()
        Me.chkContinuous = New System.Windows.Forms.CheckBox()
        Me.sliderScannerDepthCurveAdjust = New System.Windows.Forms.TrackBar()
        Me.CurveAdjustLabel = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslScannerStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDefaultElevation = New System.Windows.Forms.ToolStripMenuItem()
        Me.picRF_XY_Offset = New System.Windows.Forms.PictureBox()
        Me.updnScannerOffsetDegrees = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.timerScanner = New System.Windows.Forms.Timer(Me.components)
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.sliderScannerRangeCalibrate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sliderScannerDepthCurveAdjust, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.picRF_XY_Offset, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnScannerOffsetDegrees, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.OK_Button.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.OK_Button.FlatAppearance.BorderSize = 3
        Me.OK_Button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
        Me.OK_Button.Location = New System.Drawing.Point(493, 260)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 88
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Cancel_Button.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.Cancel_Button.FlatAppearance.BorderSize = 3
        Me.Cancel_Button.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
        Me.Cancel_Button.Location = New System.Drawing.Point(414, 260)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 89
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.UseVisualStyleBackColor = False
        '
        'updnOffsetY
        '
        Me.updnOffsetY.Location = New System.Drawing.Point(89, 38)
        Me.updnOffsetY.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.updnOffsetY.Name = "updnOffsetY"
        Me.updnOffsetY.Size = New System.Drawing.Size(49, 20)
        Me.updnOffsetY.TabIndex = 92
        Me.ToolTip1.SetToolTip(Me.updnOffsetY, "Offset from between Drive Wheel ")
        '
        'updnOffsetX
        '
        Me.updnOffsetX.Location = New System.Drawing.Point(25, 38)
        Me.updnOffsetX.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.updnOffsetX.Name = "updnOffsetX"
        Me.updnOffsetX.Size = New System.Drawing.Size(49, 20)
        Me.updnOffsetX.TabIndex = 91
        Me.ToolTip1.SetToolTip(Me.updnOffsetX, "Offset from between Drive Wheel ")
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel1.Controls.Add(Me.updnOffsetY)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.updnOffsetX)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Location = New System.Drawing.Point(42, 28)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(164, 71)
        Me.Panel1.TabIndex = 93
        Me.ToolTip1.SetToolTip(Me.Panel1, "Offset from between Drive Wheel ")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label3.Location = New System.Drawing.Point(22, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Offset X"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label4.Location = New System.Drawing.Point(85, 15)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Offset Y"
        '
        'RangeCalibrateLabel
        '
        Me.RangeCalibrateLabel.AutoSize = True
        Me.RangeCalibrateLabel.Location = New System.Drawing.Point(78, 137)
        Me.RangeCalibrateLabel.Name = "RangeCalibrateLabel"
        Me.RangeCalibrateLabel.Size = New System.Drawing.Size(110, 13)
        Me.RangeCalibrateLabel.TabIndex = 95
        Me.RangeCalibrateLabel.Text = "Range Calibrate (100)"
        '
        'sliderScannerRangeCalibrate
        '
        Me.sliderScannerRangeCalibrate.LargeChange = 1
        Me.sliderScannerRangeCalibrate.Location = New System.Drawing.Point(33, 105)
        Me.sliderScannerRangeCalibrate.Maximum = 110
        Me.sliderScannerRangeCalibrate.Minimum = 90
        Me.sliderScannerRangeCalibrate.Name = "sliderScannerRangeCalibrate"
        Me.sliderScannerRangeCalibrate.Size = New System.Drawing.Size(185, 45)
        Me.sliderScannerRangeCalibrate.TabIndex = 94
        Me.sliderScannerRangeCalibrate.Value = 100
        '
        'chkContinuous
        '
        Me.chkContinuous.AutoSize = True
        Me.chkContinuous.Location = New System.Drawing.Point(14, 248)
        Me.chkContinuous.Name = "chkContinuous"
        Me.chkContinuous.Size = New System.Drawing.Size(107, 17)
        Me.chkContinuous.TabIndex = 100
        Me.chkContinuous.Text = "Continuous Scan"
        Me.chkContinuous.UseVisualStyleBackColor = True
        '
        'sliderScannerDepthCurveAdjust
        '
        Me.sliderScannerDepthCurveAdjust.LargeChange = 1
        Me.sliderScannerDepthCurveAdjust.Location = New System.Drawing.Point(42, 156)
        Me.sliderScannerDepthCurveAdjust.Maximum = 140
        Me.sliderScannerDepthCurveAdjust.Minimum = 60
        Me.sliderScannerDepthCurveAdjust.Name = "sliderScannerDepthCurveAdjust"
        Me.sliderScannerDepthCurveAdjust.Size = New System.Drawing.Size(164, 45)
        Me.sliderScannerDepthCurveAdjust.TabIndex = 101
        Me.sliderScannerDepthCurveAdjust.Value = 100
        '
        'CurveAdjustLabel
        '
        Me.CurveAdjustLabel.AutoEllipsis = True
        Me.CurveAdjustLabel.AutoSize = True
        Me.CurveAdjustLabel.Location = New System.Drawing.Point(80, 188)
        Me.CurveAdjustLabel.Name = "CurveAdjustLabel"
        Me.CurveAdjustLabel.Size = New System.Drawing.Size(94, 13)
        Me.CurveAdjustLabel.TabIndex = 102
        Me.CurveAdjustLabel.Text = "Curve Adjust (100)"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslScannerStatus, Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 290)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(594, 22)
        Me.StatusStrip1.TabIndex = 105
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslScannerStatus
        '
        Me.tsslScannerStatus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsslScannerStatus.Name = "tsslScannerStatus"
        Me.tsslScannerStatus.Size = New System.Drawing.Size(39, 17)
        Me.tsslScannerStatus.Text = "Status"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(594, 24)
        Me.MenuStrip1.TabIndex = 119
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDefaultElevation})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'mnuDefaultElevation
        '
        Me.mnuDefaultElevation.Name = "mnuDefaultElevation"
        Me.mnuDefaultElevation.Size = New System.Drawing.Size(163, 22)
        Me.mnuDefaultElevation.Text = "Default Elevation"
        '
        'picRF_XY_Offset
        '
        Me.picRF_XY_Offset.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.picRF_XY_Offset.Image = CType(resources.GetObject("picRF_XY_Offset.Image"), System.Drawing.Image)
        Me.picRF_XY_Offset.InitialImage = CType(resources.GetObject("picRF_XY_Offset.InitialImage"), System.Drawing.Image)
        Me.picRF_XY_Offset.Location = New System.Drawing.Point(319, 28)
        Me.picRF_XY_Offset.Name = "picRF_XY_Offset"
        Me.picRF_XY_Offset.Size = New System.Drawing.Size(199, 195)
        Me.picRF_XY_Offset.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picRF_XY_Offset.TabIndex = 120
        Me.picRF_XY_Offset.TabStop = False
        '
        'updnScannerOffsetDegrees
        '
        Me.updnScannerOffsetDegrees.Location = New System.Drawing.Point(177, 221)
        Me.updnScannerOffsetDegrees.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.updnScannerOffsetDegrees.Name = "updnScannerOffsetDegrees"
        Me.updnScannerOffsetDegrees.Size = New System.Drawing.Size(49, 20)
        Me.updnScannerOffsetDegrees.TabIndex = 121
        Me.ToolTip1.SetToolTip(Me.updnScannerOffsetDegrees, "Compensates for when Scanner is not pointed directly ahead")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(39, 223)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(132, 13)
        Me.Label1.TabIndex = 122
        Me.Label1.Text = "Scanner Offset in Degrees"
        Me.ToolTip1.SetToolTip(Me.Label1, "Corrects for Scanner not pointed straight ahead.")
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(364, 0)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(59, 13)
        Me.LinkLabel1.TabIndex = 123
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "LinkLabel1"
        '
        'timerScanner
        '
        Me.timerScanner.Interval = 5000
        '
        'classScanner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(594, 312)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.updnScannerOffsetDegrees)
        Me.Controls.Add(Me.picRF_XY_Offset)
        Me.Controls.Add(Me.RangeCalibrateLabel)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.CurveAdjustLabel)
        Me.Controls.Add(Me.sliderScannerDepthCurveAdjust)
        Me.Controls.Add(Me.chkContinuous)
        Me.Controls.Add(Me.sliderScannerRangeCalibrate)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "classScanner"
        Me.ShowInTaskbar = False
        Me.Text = "Scanner Configuration"
        CType(Me.updnOffsetY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnOffsetX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.sliderScannerRangeCalibrate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sliderScannerDepthCurveAdjust, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.picRF_XY_Offset, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnScannerOffsetDegrees, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents updnOffsetY As System.Windows.Forms.NumericUpDown
    Friend WithEvents updnOffsetX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents RangeCalibrateLabel As System.Windows.Forms.Label
    Friend WithEvents sliderScannerRangeCalibrate As System.Windows.Forms.TrackBar
    Friend WithEvents chkContinuous As System.Windows.Forms.CheckBox
    Friend WithEvents sliderScannerDepthCurveAdjust As System.Windows.Forms.TrackBar
    Friend WithEvents CurveAdjustLabel As System.Windows.Forms.Label
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslScannerStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDefaultElevation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picRF_XY_Offset As System.Windows.Forms.PictureBox
    Friend WithEvents updnScannerOffsetDegrees As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents timerScanner As Timer
End Class
