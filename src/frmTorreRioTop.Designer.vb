<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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


    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTorreRioTop))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLoadSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLoadSettingsFileSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveSettingsFileSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenMapLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuER1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHero = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGBot825 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnkiVector = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotComPort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSN_Left = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSN_Right = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSerialNumber = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSwapWheels = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBotDiameter = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWheelSeparation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBotAcceleration = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVelocity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAngularAcceleration = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAngularVelocity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSteeringBiasCorrection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDistanceCompensation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPowerMoving = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPowerStopped = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCarpetCompensation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIPAddress = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDockConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuScannerConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSimulatedMovement = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMute = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLogFileEnable = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableBumperSwitches = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGuardMode = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTiltDetect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBotPose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLandmarkSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuObjects = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuApiPassword = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewDebug = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocalize = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSLAM = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDock = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArmControl = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVideo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFind = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClean = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDraw = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDrawFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPenToBotCentermm = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCurveCompensation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGames = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPong = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.StatusStrip2 = New System.Windows.Forms.StatusStrip()
        Me.StatusDriving = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OpenFD = New System.Windows.Forms.OpenFileDialog()
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.toolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.OpenToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.SaveToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.HelpToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.updnOrientation = New System.Windows.Forms.NumericUpDown()
        Me.lblupdnOrientation = New System.Windows.Forms.Label()
        Me.MapContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLocalizeContext = New System.Windows.Forms.ToolStripMenuItem()
        Me.API_Thread = New System.ComponentModel.BackgroundWorker()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.timerWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.picDestination = New System.Windows.Forms.PictureBox()
        Me.picBot = New System.Windows.Forms.PictureBox()
        Me.picPause = New System.Windows.Forms.PictureBox()
        Me.picStop = New System.Windows.Forms.PictureBox()
        Me.pgbProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.timerGUI = New System.Windows.Forms.Timer(Me.components)
        Me.myMap = New System.Windows.Forms.PictureBox()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip2.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MapContextMenu.SuspendLayout()
        CType(Me.picDestination, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBot, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPause, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picStop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.myMap, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.FromArgb(162, 181, 205)
        Me.MenuStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Visible
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem1, Me.mnuConfigure, Me.mnuTools, Me.HelpToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.MenuStrip1.ShowItemToolTips = True
        Me.MenuStrip1.Size = New System.Drawing.Size(579, 24)
        Me.MenuStrip1.TabIndex = 31
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem1
        '
        Me.FileToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLoadSettings, Me.mnuLoadSettingsFileSelect, Me.mnuSaveSettings, Me.mnuSaveSettingsFileSelect, Me.ToolStripSeparator1, Me.mnuNewLog, Me.mnuOpenMapLog, Me.ToolStripSeparator10, Me.mnuExit})
        Me.FileToolStripMenuItem1.Name = "FileToolStripMenuItem1"
        Me.FileToolStripMenuItem1.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem1.Text = "&File"
        '
        'mnuLoadSettings
        '
        Me.mnuLoadSettings.Image = CType(resources.GetObject("mnuLoadSettings.Image"), System.Drawing.Image)
        Me.mnuLoadSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuLoadSettings.Name = "mnuLoadSettings"
        Me.mnuLoadSettings.ShortcutKeys = CType((System.Windows.Forms.Keys.O Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuLoadSettings.ShowShortcutKeys = False
        Me.mnuLoadSettings.Size = New System.Drawing.Size(175, 22)
        Me.mnuLoadSettings.Text = "Load Settings"
        '
        'mnuLoadSettingsFileSelect
        '
        Me.mnuLoadSettingsFileSelect.Name = "mnuLoadSettingsFileSelect"
        Me.mnuLoadSettingsFileSelect.Size = New System.Drawing.Size(175, 22)
        Me.mnuLoadSettingsFileSelect.Text = "Load Settings File..."
        '
        'mnuSaveSettings
        '
        Me.mnuSaveSettings.Name = "mnuSaveSettings"
        Me.mnuSaveSettings.Size = New System.Drawing.Size(175, 22)
        Me.mnuSaveSettings.Text = "Save Settings"
        '
        'mnuSaveSettingsFileSelect
        '
        Me.mnuSaveSettingsFileSelect.Name = "mnuSaveSettingsFileSelect"
        Me.mnuSaveSettingsFileSelect.Size = New System.Drawing.Size(175, 22)
        Me.mnuSaveSettingsFileSelect.Text = "Save Settings File..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(172, 6)
        '
        'mnuNewLog
        '
        Me.mnuNewLog.Name = "mnuNewLog"
        Me.mnuNewLog.Size = New System.Drawing.Size(175, 22)
        Me.mnuNewLog.Text = "New Log File"
        '
        'mnuOpenMapLog
        '
        Me.mnuOpenMapLog.Name = "mnuOpenMapLog"
        Me.mnuOpenMapLog.Size = New System.Drawing.Size(175, 22)
        Me.mnuOpenMapLog.Text = "Open Log File"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(172, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(175, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuConfigure
        '
        Me.mnuConfigure.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBotConfigure, Me.mnuDockConfigure, Me.mnuScannerConfigure, Me.mnuMap, Me.mnuOptions, Me.mnuBotPose, Me.mnuLandmarkSetup, Me.mnuObjects, Me.mnuApiPassword})
        Me.mnuConfigure.Name = "mnuConfigure"
        Me.mnuConfigure.Size = New System.Drawing.Size(72, 20)
        Me.mnuConfigure.Text = "&Configure"
        '
        'mnuBotConfigure
        '
        Me.mnuBotConfigure.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBotSelect, Me.mnuBotComPort, Me.mnuSN_Left, Me.mnuSN_Right, Me.mnuSerialNumber, Me.mnuSwapWheels, Me.ToolStripSeparator2, Me.mnuBotDiameter, Me.mnuWheelSeparation, Me.ToolStripSeparator4, Me.mnuBotAcceleration, Me.mnuVelocity, Me.mnuAngularAcceleration, Me.mnuAngularVelocity, Me.mnuSteeringBiasCorrection, Me.mnuDistanceCompensation, Me.ToolStripSeparator11, Me.mnuPowerMoving, Me.mnuPowerStopped, Me.mnuCarpetCompensation, Me.mnuIPAddress})
        Me.mnuBotConfigure.Name = "mnuBotConfigure"
        Me.mnuBotConfigure.Size = New System.Drawing.Size(180, 22)
        Me.mnuBotConfigure.Text = "Bot"
        '
        'mnuBotSelect
        '
        Me.mnuBotSelect.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuER1, Me.mnuHero, Me.mnuGBot825, Me.mnuAnkiVector})
        Me.mnuBotSelect.Name = "mnuBotSelect"
        Me.mnuBotSelect.Size = New System.Drawing.Size(200, 22)
        Me.mnuBotSelect.Text = "Bot Select"
        '
        'mnuER1
        '
        Me.mnuER1.Name = "mnuER1"
        Me.mnuER1.Size = New System.Drawing.Size(149, 22)
        Me.mnuER1.Text = "ER1"
        '
        'mnuHero
        '
        Me.mnuHero.Name = "mnuHero"
        Me.mnuHero.Size = New System.Drawing.Size(149, 22)
        Me.mnuHero.Text = "HeathKit Hero"
        '
        'mnuGBot825
        '
        Me.mnuGBot825.Name = "mnuGBot825"
        Me.mnuGBot825.Size = New System.Drawing.Size(149, 22)
        Me.mnuGBot825.Text = "GBot 825"
        '
        'mnuAnkiVector
        '
        Me.mnuAnkiVector.Name = "mnuAnkiVector"
        Me.mnuAnkiVector.Size = New System.Drawing.Size(149, 22)
        Me.mnuAnkiVector.Text = "Anki Vector"
        '
        'mnuBotComPort
        '
        Me.mnuBotComPort.Name = "mnuBotComPort"
        Me.mnuBotComPort.Size = New System.Drawing.Size(200, 22)
        Me.mnuBotComPort.Text = "Bot Com Port"
        '
        'mnuSN_Left
        '
        Me.mnuSN_Left.Name = "mnuSN_Left"
        Me.mnuSN_Left.Size = New System.Drawing.Size(200, 22)
        Me.mnuSN_Left.Text = "GBot S/N Left"
        '
        'mnuSN_Right
        '
        Me.mnuSN_Right.Name = "mnuSN_Right"
        Me.mnuSN_Right.Size = New System.Drawing.Size(200, 22)
        Me.mnuSN_Right.Text = "GBot S/N Right"
        '
        'mnuSerialNumber
        '
        Me.mnuSerialNumber.Name = "mnuSerialNumber"
        Me.mnuSerialNumber.Size = New System.Drawing.Size(200, 22)
        Me.mnuSerialNumber.Text = "Serial Number"
        '
        'mnuSwapWheels
        '
        Me.mnuSwapWheels.Name = "mnuSwapWheels"
        Me.mnuSwapWheels.Size = New System.Drawing.Size(200, 22)
        Me.mnuSwapWheels.Text = "Swap Wheels"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(197, 6)
        '
        'mnuBotDiameter
        '
        Me.mnuBotDiameter.Name = "mnuBotDiameter"
        Me.mnuBotDiameter.Size = New System.Drawing.Size(200, 22)
        Me.mnuBotDiameter.Text = "Bot Diameter"
        '
        'mnuWheelSeparation
        '
        Me.mnuWheelSeparation.Name = "mnuWheelSeparation"
        Me.mnuWheelSeparation.Size = New System.Drawing.Size(200, 22)
        Me.mnuWheelSeparation.Text = "Wheel Separation"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(197, 6)
        '
        'mnuBotAcceleration
        '
        Me.mnuBotAcceleration.Name = "mnuBotAcceleration"
        Me.mnuBotAcceleration.Size = New System.Drawing.Size(200, 22)
        Me.mnuBotAcceleration.Text = "Acceleration"
        '
        'mnuVelocity
        '
        Me.mnuVelocity.Name = "mnuVelocity"
        Me.mnuVelocity.Size = New System.Drawing.Size(200, 22)
        Me.mnuVelocity.Text = "Velocity"
        '
        'mnuAngularAcceleration
        '
        Me.mnuAngularAcceleration.Name = "mnuAngularAcceleration"
        Me.mnuAngularAcceleration.Size = New System.Drawing.Size(200, 22)
        Me.mnuAngularAcceleration.Text = "Angular Acceleration"
        '
        'mnuAngularVelocity
        '
        Me.mnuAngularVelocity.Name = "mnuAngularVelocity"
        Me.mnuAngularVelocity.Size = New System.Drawing.Size(200, 22)
        Me.mnuAngularVelocity.Text = "Angular Velocity"
        '
        'mnuSteeringBiasCorrection
        '
        Me.mnuSteeringBiasCorrection.Name = "mnuSteeringBiasCorrection"
        Me.mnuSteeringBiasCorrection.Size = New System.Drawing.Size(200, 22)
        Me.mnuSteeringBiasCorrection.Text = "Steering Bias Correction"
        '
        'mnuDistanceCompensation
        '
        Me.mnuDistanceCompensation.Name = "mnuDistanceCompensation"
        Me.mnuDistanceCompensation.Size = New System.Drawing.Size(200, 22)
        Me.mnuDistanceCompensation.Text = "Distance Compensation"
        Me.mnuDistanceCompensation.Visible = False
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(197, 6)
        '
        'mnuPowerMoving
        '
        Me.mnuPowerMoving.Name = "mnuPowerMoving"
        Me.mnuPowerMoving.Size = New System.Drawing.Size(200, 22)
        Me.mnuPowerMoving.Text = "Power Moving"
        '
        'mnuPowerStopped
        '
        Me.mnuPowerStopped.Name = "mnuPowerStopped"
        Me.mnuPowerStopped.Size = New System.Drawing.Size(200, 22)
        Me.mnuPowerStopped.Text = "Power Stopped"
        '
        'mnuCarpetCompensation
        '
        Me.mnuCarpetCompensation.Name = "mnuCarpetCompensation"
        Me.mnuCarpetCompensation.Size = New System.Drawing.Size(200, 22)
        Me.mnuCarpetCompensation.Text = "Carpet Compensation"
        Me.mnuCarpetCompensation.ToolTipText = "Compensates for carpet induced drag."
        '
        'mnuIPAddress
        '
        Me.mnuIPAddress.Name = "mnuIPAddress"
        Me.mnuIPAddress.Size = New System.Drawing.Size(200, 22)
        Me.mnuIPAddress.Text = "Remote IP Address"
        Me.mnuIPAddress.Visible = False
        '
        'mnuDockConfigure
        '
        Me.mnuDockConfigure.Name = "mnuDockConfigure"
        Me.mnuDockConfigure.Size = New System.Drawing.Size(180, 22)
        Me.mnuDockConfigure.Text = "Dock"
        '
        'mnuScannerConfigure
        '
        Me.mnuScannerConfigure.Name = "mnuScannerConfigure"
        Me.mnuScannerConfigure.Size = New System.Drawing.Size(180, 22)
        Me.mnuScannerConfigure.Text = "Scanner"
        '
        'mnuMap
        '
        Me.mnuMap.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenMap, Me.mnuEditMap, Me.mnuSaveMap})
        Me.mnuMap.Name = "mnuMap"
        Me.mnuMap.Size = New System.Drawing.Size(180, 22)
        Me.mnuMap.Text = "&Map"
        '
        'mnuOpenMap
        '
        Me.mnuOpenMap.Name = "mnuOpenMap"
        Me.mnuOpenMap.Size = New System.Drawing.Size(165, 22)
        Me.mnuOpenMap.Text = "&Open Map"
        '
        'mnuEditMap
        '
        Me.mnuEditMap.Name = "mnuEditMap"
        Me.mnuEditMap.Size = New System.Drawing.Size(165, 22)
        Me.mnuEditMap.Text = "Edit Map"
        '
        'mnuSaveMap
        '
        Me.mnuSaveMap.Image = CType(resources.GetObject("mnuSaveMap.Image"), System.Drawing.Image)
        Me.mnuSaveMap.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuSaveMap.Name = "mnuSaveMap"
        Me.mnuSaveMap.ShortcutKeys = CType((System.Windows.Forms.Keys.S Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuSaveMap.Size = New System.Drawing.Size(165, 22)
        Me.mnuSaveMap.Text = "&Save Map"
        '
        'mnuOptions
        '
        Me.mnuOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSimulatedMovement, Me.mnuMute, Me.mnuLogFileEnable, Me.mnuEnableBumperSwitches, Me.mnuGuardMode, Me.mnuTiltDetect})
        Me.mnuOptions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(180, 22)
        Me.mnuOptions.Text = "&Options"
        '
        'mnuSimulatedMovement
        '
        Me.mnuSimulatedMovement.Name = "mnuSimulatedMovement"
        Me.mnuSimulatedMovement.Size = New System.Drawing.Size(188, 22)
        Me.mnuSimulatedMovement.Text = "Simulated Movement"
        '
        'mnuMute
        '
        Me.mnuMute.Name = "mnuMute"
        Me.mnuMute.Size = New System.Drawing.Size(188, 22)
        Me.mnuMute.Text = "Mute"
        '
        'mnuLogFileEnable
        '
        Me.mnuLogFileEnable.Checked = True
        Me.mnuLogFileEnable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLogFileEnable.Name = "mnuLogFileEnable"
        Me.mnuLogFileEnable.Size = New System.Drawing.Size(188, 22)
        Me.mnuLogFileEnable.Text = "Log File Enable"
        '
        'mnuEnableBumperSwitches
        '
        Me.mnuEnableBumperSwitches.Name = "mnuEnableBumperSwitches"
        Me.mnuEnableBumperSwitches.Size = New System.Drawing.Size(188, 22)
        Me.mnuEnableBumperSwitches.Text = "Bumper Switches"
        '
        'mnuGuardMode
        '
        Me.mnuGuardMode.Name = "mnuGuardMode"
        Me.mnuGuardMode.Size = New System.Drawing.Size(188, 22)
        Me.mnuGuardMode.Text = "Guard Mode"
        '
        'mnuTiltDetect
        '
        Me.mnuTiltDetect.Name = "mnuTiltDetect"
        Me.mnuTiltDetect.Size = New System.Drawing.Size(188, 22)
        Me.mnuTiltDetect.Text = "Tilt Detect Enable"
        Me.mnuTiltDetect.ToolTipText = "For Tablets and 2 in 1s.  Only works for moving backwards"
        '
        'mnuBotPose
        '
        Me.mnuBotPose.Name = "mnuBotPose"
        Me.mnuBotPose.Size = New System.Drawing.Size(180, 22)
        Me.mnuBotPose.Text = "Pose"
        '
        'mnuLandmarkSetup
        '
        Me.mnuLandmarkSetup.Name = "mnuLandmarkSetup"
        Me.mnuLandmarkSetup.Size = New System.Drawing.Size(180, 22)
        Me.mnuLandmarkSetup.Text = "Landmarks"
        '
        'mnuObjects
        '
        Me.mnuObjects.AutoToolTip = True
        Me.mnuObjects.Name = "mnuObjects"
        Me.mnuObjects.Size = New System.Drawing.Size(180, 22)
        Me.mnuObjects.Text = "Objects"
        Me.mnuObjects.ToolTipText = "Objects are items which may be picked up by an Arm equiped robot.  They are marked by an image similer to a LandMark." & vbCrLf
        Me.mnuObjects.Visible = False
        '
        'mnuApiPassword
        '
        Me.mnuApiPassword.Name = "mnuApiPassword"
        Me.mnuApiPassword.Size = New System.Drawing.Size(180, 22)
        Me.mnuApiPassword.Text = "API Password"
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewDebug, Me.mnuLocalize, Me.mnuSLAM, Me.mnuDock, Me.mnuArmControl, Me.mnuVideo, Me.mnuFind, Me.mnuClean, Me.mnuDraw, Me.mnuGames})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Size = New System.Drawing.Size(46, 20)
        Me.mnuTools.Text = "&Tools"
        '
        'mnuViewDebug
        '
        Me.mnuViewDebug.Name = "mnuViewDebug"
        Me.mnuViewDebug.ShortcutKeys = CType((System.Windows.Forms.Keys.D Or System.Windows.Forms.Keys.Alt), System.Windows.Forms.Keys)
        Me.mnuViewDebug.Size = New System.Drawing.Size(171, 22)
        Me.mnuViewDebug.Text = "Debug Info"
        '
        'mnuLocalize
        '
        Me.mnuLocalize.Name = "mnuLocalize"
        Me.mnuLocalize.ShortcutKeys = CType((System.Windows.Forms.Keys.L Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuLocalize.Size = New System.Drawing.Size(171, 22)
        Me.mnuLocalize.Text = "Localize"
        '
        'mnuSLAM
        '
        Me.mnuSLAM.Name = "mnuSLAM"
        Me.mnuSLAM.ShortcutKeys = CType((System.Windows.Forms.Keys.M Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuSLAM.Size = New System.Drawing.Size(171, 22)
        Me.mnuSLAM.Text = "SLAM"
        '
        'mnuDock
        '
        Me.mnuDock.Name = "mnuDock"
        Me.mnuDock.ShortcutKeys = CType((System.Windows.Forms.Keys.D Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuDock.Size = New System.Drawing.Size(171, 22)
        Me.mnuDock.Text = "Dock"
        '
        'mnuArmControl
        '
        Me.mnuArmControl.Name = "mnuArmControl"
        Me.mnuArmControl.ShortcutKeys = CType((System.Windows.Forms.Keys.A Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuArmControl.Size = New System.Drawing.Size(171, 22)
        Me.mnuArmControl.Text = "Arm"
        '
        'mnuVideo
        '
        Me.mnuVideo.Name = "mnuVideo"
        Me.mnuVideo.ShortcutKeys = CType((System.Windows.Forms.Keys.V Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuVideo.Size = New System.Drawing.Size(171, 22)
        Me.mnuVideo.Text = "&Video"
        '
        'mnuFind
        '
        Me.mnuFind.AutoToolTip = True
        Me.mnuFind.Name = "mnuFind"
        Me.mnuFind.ShortcutKeys = CType((System.Windows.Forms.Keys.F Or System.Windows.Forms.Keys.Control), System.Windows.Forms.Keys)
        Me.mnuFind.Size = New System.Drawing.Size(171, 22)
        Me.mnuFind.Text = "Find"
        Me.mnuFind.ToolTipText = "Find an object or person using Azure visual recognition"
        '
        'mnuClean
        '
        Me.mnuClean.Name = "mnuClean"
        Me.mnuClean.Size = New System.Drawing.Size(171, 22)
        Me.mnuClean.Text = "Clean"
        Me.mnuClean.ToolTipText = "Use the Swiffer attachment to clean"
        '
        'mnuDraw
        '
        Me.mnuDraw.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDrawFile, Me.mnuPenToBotCentermm, Me.mnuCurveCompensation})
        Me.mnuDraw.Name = "mnuDraw"
        Me.mnuDraw.Size = New System.Drawing.Size(171, 22)
        Me.mnuDraw.Text = "Draw"
        '
        'mnuDrawFile
        '
        Me.mnuDrawFile.Name = "mnuDrawFile"
        Me.mnuDrawFile.Size = New System.Drawing.Size(201, 22)
        Me.mnuDrawFile.Text = "Draw File"
        '
        'mnuPenToBotCentermm
        '
        Me.mnuPenToBotCentermm.Name = "mnuPenToBotCentermm"
        Me.mnuPenToBotCentermm.Size = New System.Drawing.Size(201, 22)
        Me.mnuPenToBotCentermm.Text = "Pen To Bot Center (mm)"
        '
        'mnuCurveCompensation
        '
        Me.mnuCurveCompensation.Name = "mnuCurveCompensation"
        Me.mnuCurveCompensation.Size = New System.Drawing.Size(201, 22)
        Me.mnuCurveCompensation.Text = "Curve Compensation"
        Me.mnuCurveCompensation.ToolTipText = "Compensation Factor "
        '
        'mnuGames
        '
        Me.mnuGames.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPong})
        Me.mnuGames.Name = "mnuGames"
        Me.mnuGames.Size = New System.Drawing.Size(171, 22)
        Me.mnuGames.Text = "Games"
        '
        'mnuPong
        '
        Me.mnuPong.Name = "mnuPong"
        Me.mnuPong.Size = New System.Drawing.Size(102, 22)
        Me.mnuPong.Text = "Pong"
        '
        'HelpToolStripMenuItem1
        '
        Me.HelpToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.toolStripSeparator5, Me.mnuAbout})
        Me.HelpToolStripMenuItem1.Name = "HelpToolStripMenuItem1"
        Me.HelpToolStripMenuItem1.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem1.Text = "&Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(122, 22)
        Me.mnuHelpContents.Text = "&Contents"
        '
        'toolStripSeparator5
        '
        Me.toolStripSeparator5.Name = "toolStripSeparator5"
        Me.toolStripSeparator5.Size = New System.Drawing.Size(119, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(122, 22)
        Me.mnuAbout.Text = "&About..."
        '
        'StatusStrip2
        '
        Me.StatusStrip2.AllowMerge = False
        Me.StatusStrip2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.StatusStrip2.AutoSize = False
        Me.StatusStrip2.BackColor = System.Drawing.Color.LightGray
        Me.StatusStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusDriving})
        Me.StatusStrip2.Location = New System.Drawing.Point(0, 631)
        Me.StatusStrip2.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.StatusStrip2.Name = "StatusStrip2"
        Me.StatusStrip2.ShowItemToolTips = True
        Me.StatusStrip2.Size = New System.Drawing.Size(901, 22)
        Me.StatusStrip2.TabIndex = 36
        Me.StatusStrip2.Text = "StatusStrip2"
        '
        'StatusDriving
        '
        Me.StatusDriving.AutoToolTip = True
        Me.StatusDriving.BackColor = System.Drawing.Color.FromArgb(224, 224, 224)
        Me.StatusDriving.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.StatusDriving.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusDriving.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.StatusDriving.Margin = New System.Windows.Forms.Padding(0, 3, 5, 2)
        Me.StatusDriving.Name = "StatusDriving"
        Me.StatusDriving.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.StatusDriving.Size = New System.Drawing.Size(881, 17)
        Me.StatusDriving.Spring = True
        Me.StatusDriving.Text = "STATUS:"
        Me.StatusDriving.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.StatusDriving.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.StatusDriving.ToolTipText = "TorreRio Status / Click to update Battery Voltage"
        '
        'OpenFD
        '
        Me.OpenFD.FileName = "OpenFileDialog1"
        '
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'toolStripSeparator7
        '
        Me.toolStripSeparator7.Name = "toolStripSeparator7"
        Me.toolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStrip1
        '
        Me.ToolStrip1.BackColor = System.Drawing.Color.LightSteelBlue
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenToolStripButton, Me.SaveToolStripButton, Me.toolStripSeparator6, Me.toolStripSeparator7, Me.HelpToolStripButton, Me.ToolStripButton1})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(579, 25)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 32
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'OpenToolStripButton
        '
        Me.OpenToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.OpenToolStripButton.Image = CType(resources.GetObject("OpenToolStripButton.Image"), System.Drawing.Image)
        Me.OpenToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OpenToolStripButton.Name = "OpenToolStripButton"
        Me.OpenToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.OpenToolStripButton.Text = "&Open"
        '
        'SaveToolStripButton
        '
        Me.SaveToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SaveToolStripButton.Image = CType(resources.GetObject("SaveToolStripButton.Image"), System.Drawing.Image)
        Me.SaveToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveToolStripButton.Name = "SaveToolStripButton"
        Me.SaveToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.SaveToolStripButton.Text = "&Save"
        Me.SaveToolStripButton.ToolTipText = "Save Settings."
        '
        'HelpToolStripButton
        '
        Me.HelpToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.HelpToolStripButton.Image = CType(resources.GetObject("HelpToolStripButton.Image"), System.Drawing.Image)
        Me.HelpToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HelpToolStripButton.Name = "HelpToolStripButton"
        Me.HelpToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.HelpToolStripButton.Text = "He&lp"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton1.Text = "ToolStripButton1"
        Me.ToolStripButton1.Visible = False
        '
        'updnOrientation
        '
        Me.updnOrientation.BackColor = System.Drawing.Color.LightYellow
        Me.updnOrientation.CausesValidation = False
        Me.updnOrientation.InterceptArrowKeys = False
        Me.updnOrientation.Location = New System.Drawing.Point(234, 28)
        Me.updnOrientation.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.updnOrientation.Maximum = New Decimal(New Integer() {361, 0, 0, 0})
        Me.updnOrientation.Minimum = New Decimal(New Integer() {5, 0, 0, -2147483648})
        Me.updnOrientation.Name = "updnOrientation"
        Me.updnOrientation.Size = New System.Drawing.Size(48, 21)
        Me.updnOrientation.TabIndex = 64
        Me.ToolTip1.SetToolTip(Me.updnOrientation, "Adjust Bot orientation.")
        '
        'lblupdnOrientation
        '
        Me.lblupdnOrientation.AutoSize = True
        Me.lblupdnOrientation.BackColor = System.Drawing.Color.Green
        Me.lblupdnOrientation.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblupdnOrientation.ForeColor = System.Drawing.Color.Yellow
        Me.lblupdnOrientation.Location = New System.Drawing.Point(148, 30)
        Me.lblupdnOrientation.Name = "lblupdnOrientation"
        Me.lblupdnOrientation.Size = New System.Drawing.Size(89, 17)
        Me.lblupdnOrientation.TabIndex = 66
        Me.lblupdnOrientation.Text = "Orientation"
        '
        'MapContextMenu
        '
        Me.MapContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLocalizeContext})
        Me.MapContextMenu.Name = "MapContextMenu"
        Me.MapContextMenu.Size = New System.Drawing.Size(117, 26)
        '
        'mnuLocalizeContext
        '
        Me.mnuLocalizeContext.Name = "mnuLocalizeContext"
        Me.mnuLocalizeContext.Size = New System.Drawing.Size(116, 22)
        Me.mnuLocalizeContext.Text = "Localize"
        '
        'timerWatchDog
        '
        Me.timerWatchDog.Interval = 60000
        '
        'picDestination
        '
        Me.picDestination.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picDestination.Image = CType(resources.GetObject("picDestination.Image"), System.Drawing.Image)
        Me.picDestination.Location = New System.Drawing.Point(295, 24)
        Me.picDestination.Margin = New System.Windows.Forms.Padding(0)
        Me.picDestination.Name = "picDestination"
        Me.picDestination.Size = New System.Drawing.Size(24, 23)
        Me.picDestination.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picDestination.TabIndex = 67
        Me.picDestination.TabStop = False
        Me.picDestination.Tag = "Set Destination"
        Me.ToolTip1.SetToolTip(Me.picDestination, "Select Destination.")
        '
        'picBot
        '
        Me.picBot.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picBot.Image = CType(resources.GetObject("picBot.Image"), System.Drawing.Image)
        Me.picBot.Location = New System.Drawing.Point(109, 24)
        Me.picBot.Margin = New System.Windows.Forms.Padding(0)
        Me.picBot.Name = "picBot"
        Me.picBot.Size = New System.Drawing.Size(24, 23)
        Me.picBot.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picBot.TabIndex = 68
        Me.picBot.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picBot, "Move Bot location.")
        '
        'picPause
        '
        Me.picPause.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picPause.Image = CType(resources.GetObject("picPause.Image"), System.Drawing.Image)
        Me.picPause.InitialImage = CType(resources.GetObject("picPause.InitialImage"), System.Drawing.Image)
        Me.picPause.Location = New System.Drawing.Point(334, 24)
        Me.picPause.Margin = New System.Windows.Forms.Padding(0)
        Me.picPause.Name = "picPause"
        Me.picPause.Size = New System.Drawing.Size(26, 23)
        Me.picPause.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picPause.TabIndex = 69
        Me.picPause.TabStop = False
        Me.picPause.Tag = "Pause"
        Me.ToolTip1.SetToolTip(Me.picPause, "Pause all activities.")
        '
        'picStop
        '
        Me.picStop.BackColor = System.Drawing.Color.LightSteelBlue
        Me.picStop.Image = CType(resources.GetObject("picStop.Image"), System.Drawing.Image)
        Me.picStop.InitialImage = CType(resources.GetObject("picStop.InitialImage"), System.Drawing.Image)
        Me.picStop.Location = New System.Drawing.Point(375, 24)
        Me.picStop.Margin = New System.Windows.Forms.Padding(0)
        Me.picStop.Name = "picStop"
        Me.picStop.Size = New System.Drawing.Size(26, 23)
        Me.picStop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picStop.TabIndex = 52
        Me.picStop.TabStop = False
        Me.picStop.Tag = "Stop"
        Me.ToolTip1.SetToolTip(Me.picStop, "Stop all motion and processing.")
        '
        'pgbProgressBar1
        '
        Me.pgbProgressBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pgbProgressBar1.Location = New System.Drawing.Point(0, 630)
        Me.pgbProgressBar1.Name = "pgbProgressBar1"
        Me.pgbProgressBar1.Size = New System.Drawing.Size(579, 23)
        Me.pgbProgressBar1.Step = 5
        Me.pgbProgressBar1.TabIndex = 70
        Me.pgbProgressBar1.Visible = False
        '
        'timerGUI
        '
        Me.timerGUI.Interval = 150
        '
        'myMap
        '
        Me.myMap.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.myMap.Cursor = System.Windows.Forms.Cursors.Hand
        Me.myMap.Image = CType(resources.GetObject("myMap.Image"), System.Drawing.Image)
        Me.myMap.InitialImage = CType(resources.GetObject("myMap.InitialImage"), System.Drawing.Image)
        Me.myMap.Location = New System.Drawing.Point(32, 64)
        Me.myMap.Name = "myMap"
        Me.myMap.Size = New System.Drawing.Size(500, 560)
        Me.myMap.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.myMap.TabIndex = 0
        Me.myMap.TabStop = False
        '
        'frmTorreRioTop
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.FromArgb(224, 224, 224)
        Me.ClientSize = New System.Drawing.Size(579, 653)
        Me.Controls.Add(Me.pgbProgressBar1)
        Me.Controls.Add(Me.StatusStrip2)
        Me.Controls.Add(Me.picDestination)
        Me.Controls.Add(Me.picBot)
        Me.Controls.Add(Me.picPause)
        Me.Controls.Add(Me.picStop)
        Me.Controls.Add(Me.updnOrientation)
        Me.Controls.Add(Me.lblupdnOrientation)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.myMap)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximumSize = New System.Drawing.Size(2000, 2000)
        Me.Name = "frmTorreRioTop"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "TorreRio Version {0}.{1:0}"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip2.ResumeLayout(False)
        Me.StatusStrip2.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.updnOrientation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MapContextMenu.ResumeLayout(False)
        CType(Me.picDestination, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBot, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPause, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picStop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.myMap, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLoadSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLoadSettingsFileSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveSettingsFileSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuNewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenMapLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBotConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBotSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuER1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHero As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGBot825 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnkiVector As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBotComPort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSN_Left As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSN_Right As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSerialNumber As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSwapWheels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBotDiameter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWheelSeparation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBotAcceleration As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVelocity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAngularAcceleration As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAngularVelocity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSteeringBiasCorrection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDistanceCompensation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPowerMoving As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPowerStopped As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCarpetCompensation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIPAddress As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDockConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuScannerConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSimulatedMovement As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMute As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLogFileEnable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableBumperSwitches As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGuardMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTiltDetect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBotPose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLandmarkSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuObjects As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuApiPassword As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewDebug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocalize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSLAM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDock As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArmControl As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVideo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFind As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClean As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDraw As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDrawFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPenToBotCentermm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCurveCompensation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGames As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPong As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusDriving As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents OpenFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents OpenToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SaveToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents HelpToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents updnOrientation As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblupdnOrientation As System.Windows.Forms.Label
    Friend WithEvents MapContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLocalizeContext As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents API_Thread As System.ComponentModel.BackgroundWorker
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents timerWatchDog As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents picDestination As System.Windows.Forms.PictureBox
    Friend WithEvents picBot As System.Windows.Forms.PictureBox
    Friend WithEvents picPause As System.Windows.Forms.PictureBox
    Friend WithEvents picStop As System.Windows.Forms.PictureBox
    Friend WithEvents pgbProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents timerGUI As System.Windows.Forms.Timer
    Friend WithEvents myMap As System.Windows.Forms.PictureBox
End Class
