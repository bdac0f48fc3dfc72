Partial Class frmArm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmArm))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslArmStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslJoint = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslAngles = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslPosition = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslXY = New System.Windows.Forms.ToolStripStatusLabel()
        Me.butReset = New System.Windows.Forms.Button()
        Me.timerArmUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.pbxArm = New System.Windows.Forms.PictureBox()
        Me.butHome = New System.Windows.Forms.Button()
        Me.butStop = New System.Windows.Forms.Button()
        Me.rtbDynaParam = New System.Windows.Forms.RichTextBox()
        Me.timerArmWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.updnServo = New System.Windows.Forms.NumericUpDown()
        Me.updnComPort = New System.Windows.Forms.NumericUpDown()
        Me.upDnCameraY = New System.Windows.Forms.NumericUpDown()
        Me.UpDnCameraZ = New System.Windows.Forms.NumericUpDown()
        Me.upDnCameraTilt = New System.Windows.Forms.NumericUpDown()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.updnShoulderBaseZ = New System.Windows.Forms.NumericUpDown()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.updnShoulderBaseY = New System.Windows.Forms.NumericUpDown()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.updnShoulderFlexFactor = New System.Windows.Forms.NumericUpDown()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.updnElbowFlexFactor = New System.Windows.Forms.NumericUpDown()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.radio4Servo = New System.Windows.Forms.RadioButton()
        Me.updnWristToGripperEnd = New System.Windows.Forms.NumericUpDown()
        Me.upDnEbowToWristR = New System.Windows.Forms.NumericUpDown()
        Me.updnShoulderElbow = New System.Windows.Forms.NumericUpDown()
        Me.radioCoolDownEnable = New System.Windows.Forms.RadioButton()
        Me.upDnGripperRangeDegrees = New System.Windows.Forms.NumericUpDown()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.butMoreDetails = New System.Windows.Forms.Button()
        Me.lblComPort = New System.Windows.Forms.Label()
        Me.gbxCameraOffsets = New System.Windows.Forms.GroupBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.pbxArm, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnServo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnComPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDnCameraY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnCameraZ, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDnCameraTilt, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnShoulderBaseZ, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnShoulderBaseY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnShoulderFlexFactor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnElbowFlexFactor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnWristToGripperEnd, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDnEbowToWristR, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnShoulderElbow, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDnGripperRangeDegrees, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxCameraOffsets.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslArmStatus, Me.tsslJoint, Me.tsslAngles, Me.tsslPosition, Me.tsslXY})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 698)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(554, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslArmStatus
        '
        Me.tsslArmStatus.AutoSize = False
        Me.tsslArmStatus.AutoToolTip = True
        Me.tsslArmStatus.Name = "tsslArmStatus"
        Me.tsslArmStatus.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslArmStatus.Text = "--"
        Me.tsslArmStatus.ToolTipText = "Arm Status"
        '
        'tsslJoint
        '
        Me.tsslJoint.AutoSize = False
        Me.tsslJoint.Name = "tsslJoint"
        Me.tsslJoint.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslJoint.Text = "  --  "
        Me.tsslJoint.ToolTipText = "Joint Selected"
        '
        'tsslAngles
        '
        Me.tsslAngles.AutoSize = False
        Me.tsslAngles.AutoToolTip = True
        Me.tsslAngles.Name = "tsslAngles"
        Me.tsslAngles.Size = New System.Drawing.Size(107, constAlarm)
        Me.tsslAngles.Text = "--"
        Me.tsslAngles.ToolTipText = "Joint Angle"
        '
        'tsslPosition
        '
        Me.tsslPosition.AutoSize = False
        Me.tsslPosition.Name = "tsslPosition"
        Me.tsslPosition.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslPosition.Text = "  --  "
        Me.tsslPosition.ToolTipText = "Segment End Pont"
        '
        'tsslXY
        '
        Me.tsslXY.AutoSize = False
        Me.tsslXY.Name = "tsslXY"
        Me.tsslXY.Size = New System.Drawing.Size(97, constAlarm)
        Me.tsslXY.Text = "  --  "
        '
        'butReset
        '
        Me.butReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butReset.Location = New System.Drawing.Point(232, 675)
        Me.butReset.Name = "butReset"
        Me.butReset.Size = New System.Drawing.Size(97, 23)
        Me.butReset.TabIndex = 9
        Me.butReset.Text = "Reset"
        Me.butReset.UseVisualStyleBackColor = True
        '
        'timerArmUpdate
        '
        Me.timerArmUpdate.Interval = 500
        '
        'pbxArm
        '
        Me.pbxArm.Location = New System.Drawing.Point(12, 2)
        Me.pbxArm.Name = "pbxArm"
        Me.pbxArm.Size = New System.Drawing.Size(519, 397)
        Me.pbxArm.TabIndex = 10
        Me.pbxArm.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbxArm, "Manual Control:  Right click to select joint.  Mouse wheel to adjust.  OR, click " &
        "on desired gripper position.")
        '
        'butHome
        '
        Me.butHome.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butHome.Location = New System.Drawing.Point(335, 675)
        Me.butHome.Name = "butHome"
        Me.butHome.Size = New System.Drawing.Size(97, 23)
        Me.butHome.TabIndex = constHiTemperature
        Me.butHome.Text = "Home"
        Me.butHome.UseVisualStyleBackColor = True
        '
        'butStop
        '
        Me.butStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butStop.Location = New System.Drawing.Point(438, 675)
        Me.butStop.Name = "butStop"
        Me.butStop.Size = New System.Drawing.Size(97, 23)
        Me.butStop.TabIndex = 12
        Me.butStop.Text = "STOP"
        Me.butStop.UseVisualStyleBackColor = True
        '
        'rtbDynaParam
        '
        Me.rtbDynaParam.AcceptsTab = True
        Me.rtbDynaParam.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.rtbDynaParam.BackColor = System.Drawing.SystemColors.ControlLight
        Me.rtbDynaParam.Font = New System.Drawing.Font("Courier New", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbDynaParam.Location = New System.Drawing.Point(301, 417)
        Me.rtbDynaParam.Name = "rtbDynaParam"
        Me.rtbDynaParam.Size = New System.Drawing.Size(234, 156)
        Me.rtbDynaParam.TabIndex = 4
        Me.rtbDynaParam.Text = ""
        Me.rtbDynaParam.WordWrap = False
        '
        'timerArmWatchDog
        '
        Me.timerArmWatchDog.Interval = 1100
        '
        'updnServo
        '
        Me.updnServo.Location = New System.Drawing.Point(337, 544)
        Me.updnServo.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.updnServo.Name = "updnServo"
        Me.updnServo.Size = New System.Drawing.Size(38, 20)
        Me.updnServo.TabIndex = 55
        Me.ToolTip1.SetToolTip(Me.updnServo, "Desired Bot location for pickup")
        Me.updnServo.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'updnComPort
        '
        Me.updnComPort.Location = New System.Drawing.Point(266, 592)
        Me.updnComPort.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.updnComPort.Name = "updnComPort"
        Me.updnComPort.Size = New System.Drawing.Size(38, 20)
        Me.updnComPort.TabIndex = 56
        Me.ToolTip1.SetToolTip(Me.updnComPort, "Serial Port for usb2Dynamixel")
        Me.updnComPort.Value = New Decimal(New Integer() {999, 0, 0, 0})
        '
        'upDnCameraY
        '
        Me.upDnCameraY.Location = New System.Drawing.Point(6, 16)
        Me.upDnCameraY.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.upDnCameraY.Minimum = New Decimal(New Integer() {500, 0, 0, -2147483648})
        Me.upDnCameraY.Name = "upDnCameraY"
        Me.upDnCameraY.Size = New System.Drawing.Size(constPunch, 20)
        Me.upDnCameraY.TabIndex = 66
        Me.ToolTip1.SetToolTip(Me.upDnCameraY, "Distance (in mm)")
        '
        'UpDnCameraZ
        '
        Me.UpDnCameraZ.Location = New System.Drawing.Point(69, 16)
        Me.UpDnCameraZ.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.UpDnCameraZ.Minimum = New Decimal(New Integer() {500, 0, 0, -2147483648})
        Me.UpDnCameraZ.Name = "UpDnCameraZ"
        Me.UpDnCameraZ.Size = New System.Drawing.Size(constPunch, 20)
        Me.UpDnCameraZ.TabIndex = 68
        Me.ToolTip1.SetToolTip(Me.UpDnCameraZ, "Distance (in mm)")
        '
        'upDnCameraTilt
        '
        Me.upDnCameraTilt.Location = New System.Drawing.Point(132, 16)
        Me.upDnCameraTilt.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.upDnCameraTilt.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.upDnCameraTilt.Name = "upDnCameraTilt"
        Me.upDnCameraTilt.Size = New System.Drawing.Size(constPunch, 20)
        Me.upDnCameraTilt.TabIndex = 70
        Me.ToolTip1.SetToolTip(Me.upDnCameraTilt, "Tilt from elbow orientation")
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(129, 39)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(87, 13)
        Me.Label13.TabIndex = 69
        Me.Label13.Text = "Up Tilt (Degrees)"
        Me.ToolTip1.SetToolTip(Me.Label13, "Upwards Tilt in degrees from horizontal.  Usually a negative value denoting  a do" &
        "wnwards tilt")
        '
        'updnShoulderBaseZ
        '
        Me.updnShoulderBaseZ.Location = New System.Drawing.Point(69, 16)
        Me.updnShoulderBaseZ.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.updnShoulderBaseZ.Name = "updnShoulderBaseZ"
        Me.updnShoulderBaseZ.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnShoulderBaseZ.TabIndex = 68
        Me.ToolTip1.SetToolTip(Me.updnShoulderBaseZ, "Distance (in mm) from ground")
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(66, 39)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(39, 13)
        Me.Label15.TabIndex = 67
        Me.Label15.Text = "Z (mm)"
        Me.ToolTip1.SetToolTip(Me.Label15, "Distance (in mm) from ground")
        '
        'updnShoulderBaseY
        '
        Me.updnShoulderBaseY.Location = New System.Drawing.Point(6, 16)
        Me.updnShoulderBaseY.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.updnShoulderBaseY.Minimum = New Decimal(New Integer() {1000, 0, 0, -2147483648})
        Me.updnShoulderBaseY.Name = "updnShoulderBaseY"
        Me.updnShoulderBaseY.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnShoulderBaseY.TabIndex = 66
        Me.ToolTip1.SetToolTip(Me.updnShoulderBaseY, "Distance (in mm) from Bot center")
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(6, 39)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(39, 13)
        Me.Label16.TabIndex = 65
        Me.Label16.Text = "Y (mm)"
        Me.ToolTip1.SetToolTip(Me.Label16, "Distance (in mm) from Bot center")
        '
        'updnShoulderFlexFactor
        '
        Me.updnShoulderFlexFactor.Location = New System.Drawing.Point(330, 592)
        Me.updnShoulderFlexFactor.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.updnShoulderFlexFactor.Minimum = New Decimal(New Integer() {999, 0, 0, -2147483648})
        Me.updnShoulderFlexFactor.Name = "updnShoulderFlexFactor"
        Me.updnShoulderFlexFactor.Size = New System.Drawing.Size(38, 20)
        Me.updnShoulderFlexFactor.TabIndex = 73
        Me.ToolTip1.SetToolTip(Me.updnShoulderFlexFactor, "Compensates for Arm, Joint Flexes")
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(327, 628)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(96, 13)
        Me.Label14.TabIndex = 74
        Me.Label14.Text = "Flex Compensation"
        Me.ToolTip1.SetToolTip(Me.Label14, "Compensates for Arm, Joint Flexes")
        '
        'updnElbowFlexFactor
        '
        Me.updnElbowFlexFactor.Location = New System.Drawing.Point(374, 592)
        Me.updnElbowFlexFactor.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.updnElbowFlexFactor.Minimum = New Decimal(New Integer() {999, 0, 0, -2147483648})
        Me.updnElbowFlexFactor.Name = "updnElbowFlexFactor"
        Me.updnElbowFlexFactor.Size = New System.Drawing.Size(38, 20)
        Me.updnElbowFlexFactor.TabIndex = 75
        Me.ToolTip1.SetToolTip(Me.updnElbowFlexFactor, "Compensates for Arm, Joint Flexes")
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(327, 615)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(49, 13)
        Me.Label17.TabIndex = 76
        Me.Label17.Text = "Shoulder"
        Me.ToolTip1.SetToolTip(Me.Label17, "Compensates for Arm, Joint Flexes")
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(377, 615)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(constPresentPosition, 13)
        Me.Label18.TabIndex = 77
        Me.Label18.Text = "Elbow"
        Me.ToolTip1.SetToolTip(Me.Label18, "Compensates for Arm, Joint Flexes")
        '
        'radio4Servo
        '
        Me.radio4Servo.AutoCheck = False
        Me.radio4Servo.AutoSize = True
        Me.radio4Servo.Location = New System.Drawing.Point(428, 595)
        Me.radio4Servo.Name = "radio4Servo"
        Me.radio4Servo.Size = New System.Drawing.Size(107, constAlarm)
        Me.radio4Servo.TabIndex = 78
        Me.radio4Servo.Text = "4 Servo Shoulder"
        Me.ToolTip1.SetToolTip(Me.radio4Servo, "Add two servos (1 and 8) to Shoulder joint - see the maual.")
        Me.radio4Servo.UseVisualStyleBackColor = True
        '
        'updnWristToGripperEnd
        '
        Me.updnWristToGripperEnd.Location = New System.Drawing.Point(6, 67)
        Me.updnWristToGripperEnd.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.updnWristToGripperEnd.Name = "updnWristToGripperEnd"
        Me.updnWristToGripperEnd.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnWristToGripperEnd.TabIndex = 70
        Me.ToolTip1.SetToolTip(Me.updnWristToGripperEnd, "Distance (in mm)")
        '
        'upDnEbowToWristR
        '
        Me.upDnEbowToWristR.Location = New System.Drawing.Point(6, constVoltage)
        Me.upDnEbowToWristR.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.upDnEbowToWristR.Name = "upDnEbowToWristR"
        Me.upDnEbowToWristR.Size = New System.Drawing.Size(constPunch, 20)
        Me.upDnEbowToWristR.TabIndex = 68
        Me.ToolTip1.SetToolTip(Me.upDnEbowToWristR, "Distance (in mm)")
        '
        'updnShoulderElbow
        '
        Me.updnShoulderElbow.Location = New System.Drawing.Point(6, 16)
        Me.updnShoulderElbow.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.updnShoulderElbow.Name = "updnShoulderElbow"
        Me.updnShoulderElbow.Size = New System.Drawing.Size(constPunch, 20)
        Me.updnShoulderElbow.TabIndex = 66
        Me.ToolTip1.SetToolTip(Me.updnShoulderElbow, "Distance (in mm)")
        '
        'radioCoolDownEnable
        '
        Me.radioCoolDownEnable.AutoCheck = False
        Me.radioCoolDownEnable.AutoSize = True
        Me.radioCoolDownEnable.Location = New System.Drawing.Point(429, 618)
        Me.radioCoolDownEnable.Name = "radioCoolDownEnable"
        Me.radioCoolDownEnable.Size = New System.Drawing.Size(107, constAlarm)
        Me.radioCoolDownEnable.TabIndex = 79
        Me.radioCoolDownEnable.Text = "CoolDownEnable"
        Me.ToolTip1.SetToolTip(Me.radioCoolDownEnable, "Enable when battery has a low amperage thermal fuse")
        Me.radioCoolDownEnable.UseVisualStyleBackColor = True
        '
        'upDnGripperRangeDegrees
        '
        Me.upDnGripperRangeDegrees.Location = New System.Drawing.Point(25, 16)
        Me.upDnGripperRangeDegrees.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.upDnGripperRangeDegrees.Minimum = New Decimal(New Integer() {1000, 0, 0, -2147483648})
        Me.upDnGripperRangeDegrees.Name = "upDnGripperRangeDegrees"
        Me.upDnGripperRangeDegrees.Size = New System.Drawing.Size(constPunch, 20)
        Me.upDnGripperRangeDegrees.TabIndex = 66
        Me.ToolTip1.SetToolTip(Me.upDnGripperRangeDegrees, "Sets the Gripper Open position.  Equals the Degrees between Gripper closed and op" &
        "en.")
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(22, 39)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(53, 13)
        Me.Label23.TabIndex = 65
        Me.Label23.Text = "(Degrees)"
        Me.ToolTip1.SetToolTip(Me.Label23, "Distance (in mm) from Bot center")
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(63, 44)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(123, 13)
        Me.Label19.TabIndex = 69
        Me.Label19.Text = "Elbow-Wrist Rotate (mm)"
        '
        'butMoreDetails
        '
        Me.butMoreDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butMoreDetails.Location = New System.Drawing.Point(381, 541)
        Me.butMoreDetails.Name = "butMoreDetails"
        Me.butMoreDetails.Size = New System.Drawing.Size(97, 23)
        Me.butMoreDetails.TabIndex = 52
        Me.butMoreDetails.Text = "More Details"
        Me.butMoreDetails.UseVisualStyleBackColor = True
        '
        'lblComPort
        '
        Me.lblComPort.AutoSize = True
        Me.lblComPort.Location = New System.Drawing.Point(263, 615)
        Me.lblComPort.Name = "lblComPort"
        Me.lblComPort.Size = New System.Drawing.Size(50, 13)
        Me.lblComPort.TabIndex = 62
        Me.lblComPort.Text = "Com Port"
        '
        'gbxCameraOffsets
        '
        Me.gbxCameraOffsets.BackColor = System.Drawing.SystemColors.ControlDark
        Me.gbxCameraOffsets.Controls.Add(Me.upDnCameraTilt)
        Me.gbxCameraOffsets.Controls.Add(Me.Label13)
        Me.gbxCameraOffsets.Controls.Add(Me.UpDnCameraZ)
        Me.gbxCameraOffsets.Controls.Add(Me.Label12)
        Me.gbxCameraOffsets.Controls.Add(Me.upDnCameraY)
        Me.gbxCameraOffsets.Controls.Add(Me.Label11)
        Me.gbxCameraOffsets.Location = New System.Drawing.Point(12, 417)
        Me.gbxCameraOffsets.Name = "gbxCameraOffsets"
        Me.gbxCameraOffsets.Size = New System.Drawing.Size(234, 63)
        Me.gbxCameraOffsets.TabIndex = 63
        Me.gbxCameraOffsets.TabStop = False
        Me.gbxCameraOffsets.Text = "Camera Offsets From Wrist-Wrist Rotate Junction"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(66, 39)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(39, 13)
        Me.Label12.TabIndex = 67
        Me.Label12.Text = "Z (mm)"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 39)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(39, 13)
        Me.Label11.TabIndex = 65
        Me.Label11.Text = "Y (mm)"
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.GroupBox3.Controls.Add(Me.updnShoulderBaseZ)
        Me.GroupBox3.Controls.Add(Me.Label15)
        Me.GroupBox3.Controls.Add(Me.updnShoulderBaseY)
        Me.GroupBox3.Controls.Add(Me.Label16)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 486)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(127, 63)
        Me.GroupBox3.TabIndex = 71
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Shoulder Base Offsets"
        '
        'GroupBox4
        '
        Me.GroupBox4.BackColor = System.Drawing.SystemColors.ControlDark
        Me.GroupBox4.Controls.Add(Me.updnWristToGripperEnd)
        Me.GroupBox4.Controls.Add(Me.Label19)
        Me.GroupBox4.Controls.Add(Me.upDnEbowToWristR)
        Me.GroupBox4.Controls.Add(Me.Label20)
        Me.GroupBox4.Controls.Add(Me.updnShoulderElbow)
        Me.GroupBox4.Controls.Add(Me.Label21)
        Me.GroupBox4.Location = New System.Drawing.Point(12, 555)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(234, 93)
        Me.GroupBox4.TabIndex = 71
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Arm Lengths"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(63, 69)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(constMaxJointAngle, 13)
        Me.Label20.TabIndex = 67
        Me.Label20.Text = "Wrist-Gripper End (mm)"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(66, 23)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(INST_SYNC_WRITE, 13)
        Me.Label21.TabIndex = 65
        Me.Label21.Text = "Shoulder-Elbow Joint (mm)"
        '
        'GroupBox5
        '
        Me.GroupBox5.BackColor = System.Drawing.SystemColors.ControlDark
        Me.GroupBox5.Controls.Add(Me.Label23)
        Me.GroupBox5.Controls.Add(Me.upDnGripperRangeDegrees)
        Me.GroupBox5.Location = New System.Drawing.Point(147, 486)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(99, 63)
        Me.GroupBox5.TabIndex = 72
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Gripper Range"
        '
        'frmArm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(554, 720)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.radioCoolDownEnable)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.radio4Servo)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.updnElbowFlexFactor)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.updnShoulderFlexFactor)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.gbxCameraOffsets)
        Me.Controls.Add(Me.updnServo)
        Me.Controls.Add(Me.butMoreDetails)
        Me.Controls.Add(Me.rtbDynaParam)
        Me.Controls.Add(Me.lblComPort)
        Me.Controls.Add(Me.butStop)
        Me.Controls.Add(Me.updnComPort)
        Me.Controls.Add(Me.butHome)
        Me.Controls.Add(Me.butReset)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.pbxArm)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmArm"
        Me.Text = "GotAnArm"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.pbxArm, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnServo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnComPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDnCameraY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnCameraZ, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDnCameraTilt, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnShoulderBaseZ, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnShoulderBaseY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnShoulderFlexFactor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnElbowFlexFactor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnWristToGripperEnd, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDnEbowToWristR, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnShoulderElbow, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDnGripperRangeDegrees, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxCameraOffsets.ResumeLayout(False)
        Me.gbxCameraOffsets.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents tsslAngles As ToolStripStatusLabel
    Friend WithEvents tsslArmStatus As ToolStripStatusLabel
End Class
