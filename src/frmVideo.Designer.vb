<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVideo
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVideo))
        Me.message_bar1 = New System.Windows.Forms.Label()
        Me.MenuStrip2 = New System.Windows.Forms.MenuStrip()
        Me.fileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.exitToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCamera1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVidSelectComboBox = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuResolutionSelectComboBox = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuFOV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCameraOffsetDegrees = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImageRecognition = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnableFaceRecognition = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrainPhoto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrainWebcam = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIdentifyTrainingPhotos = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIdentifyPerson = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDescribePerson = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDescribeScene = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIdentifyObjects = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAzureEnable = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAzureFaceKey = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAzureFaceEndPoint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAzureVisionKey = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAzureVisionEndPoint = New System.Windows.Forms.ToolStripMenuItem()
        Me.picVideo = New System.Windows.Forms.PictureBox()
        Me.timerFrameCapture = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip2.SuspendLayout()
        CType(Me.picVideo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'message_bar1
        '
        Me.message_bar1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.message_bar1.AutoSize = True
        Me.message_bar1.Location = New System.Drawing.Point(21, 497)
        Me.message_bar1.Name = "message_bar1"
        Me.message_bar1.Size = New System.Drawing.Size(50, 13)
        Me.message_bar1.TabIndex = 1
        Me.message_bar1.Text = "Message"
        '
        'MenuStrip2
        '
        Me.MenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.fileToolStripMenuItem1, Me.mnuCamera1, Me.mnuImageRecognition})
        Me.MenuStrip2.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip2.Name = "MenuStrip2"
        Me.MenuStrip2.Size = New System.Drawing.Size(729, 24)
        Me.MenuStrip2.TabIndex = 2
        Me.MenuStrip2.Text = "MenuStrip2"
        '
        'fileToolStripMenuItem1
        '
        Me.fileToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.exitToolStripMenuItem4})
        Me.fileToolStripMenuItem1.Name = "fileToolStripMenuItem1"
        Me.fileToolStripMenuItem1.Size = New System.Drawing.Size(37, 20)
        Me.fileToolStripMenuItem1.Text = "&File"
        '
        'exitToolStripMenuItem4
        '
        Me.exitToolStripMenuItem4.Name = "exitToolStripMenuItem4"
        Me.exitToolStripMenuItem4.Size = New System.Drawing.Size(93, 22)
        Me.exitToolStripMenuItem4.Text = "&Exit"
        '
        'mnuCamera1
        '
        Me.mnuCamera1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVidSelectComboBox, Me.mnuResolutionSelectComboBox, Me.mnuFOV, Me.mnuCameraOffsetDegrees})
        Me.mnuCamera1.Name = "mnuCamera1"
        Me.mnuCamera1.Size = New System.Drawing.Size(60, 20)
        Me.mnuCamera1.Text = "&Camera"
        '
        'mnuVidSelectComboBox
        '
        Me.mnuVidSelectComboBox.Name = "mnuVidSelectComboBox"
        Me.mnuVidSelectComboBox.Size = New System.Drawing.Size(171, 23)
        '
        'mnuResolutionSelectComboBox
        '
        Me.mnuResolutionSelectComboBox.Name = "mnuResolutionSelectComboBox"
        Me.mnuResolutionSelectComboBox.Size = New System.Drawing.Size(171, 23)
        '
        'mnuFOV
        '
        Me.mnuFOV.Name = "mnuFOV"
        Me.mnuFOV.Size = New System.Drawing.Size(231, 22)
        Me.mnuFOV.Text = "Field Of View"
        '
        'mnuCameraOffsetDegrees
        '
        Me.mnuCameraOffsetDegrees.Name = "mnuCameraOffsetDegrees"
        Me.mnuCameraOffsetDegrees.Size = New System.Drawing.Size(231, 22)
        Me.mnuCameraOffsetDegrees.Text = "Camera Offset Degrees"
        Me.mnuCameraOffsetDegrees.ToolTipText = "Correct for Camera not pointed straight ahead."
        '
        'mnuImageRecognition
        '
        Me.mnuImageRecognition.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEnableFaceRecognition, Me.mnuTrainPhoto, Me.mnuTrainWebcam, Me.mnuIdentifyTrainingPhotos, Me.mnuIdentifyPerson, Me.mnuDescribePerson, Me.mnuDescribeScene, Me.mnuIdentifyObjects, Me.mnuAzureEnable, Me.mnuAzureFaceKey, Me.mnuAzureFaceEndPoint, Me.mnuAzureVisionKey, Me.mnuAzureVisionEndPoint})
        Me.mnuImageRecognition.Name = "mnuImageRecognition"
        Me.mnuImageRecognition.Size = New System.Drawing.Size(119, 20)
        Me.mnuImageRecognition.Text = "Image Recognition"
        '
        'mnuEnableFaceRecognition
        '
        Me.mnuEnableFaceRecognition.Name = "mnuEnableFaceRecognition"
        Me.mnuEnableFaceRecognition.Size = New System.Drawing.Size(203, 22)
        Me.mnuEnableFaceRecognition.Text = "Enable Face Recognition"
        '
        'mnuTrainPhoto
        '
        Me.mnuTrainPhoto.Name = "mnuTrainPhoto"
        Me.mnuTrainPhoto.ShowShortcutKeys = False
        Me.mnuTrainPhoto.Size = New System.Drawing.Size(203, 22)
        Me.mnuTrainPhoto.Text = "Train Photo"
        Me.mnuTrainPhoto.ToolTipText = "Use Photo(s) to train Facial Recognition"
        '
        'mnuTrainWebcam
        '
        Me.mnuTrainWebcam.Name = "mnuTrainWebcam"
        Me.mnuTrainWebcam.Size = New System.Drawing.Size(203, 22)
        Me.mnuTrainWebcam.Text = "Train Webcam"
        Me.mnuTrainWebcam.ToolTipText = "Use webcam to train Facial Recognition"
        '
        'mnuIdentifyTrainingPhotos
        '
        Me.mnuIdentifyTrainingPhotos.Name = "mnuIdentifyTrainingPhotos"
        Me.mnuIdentifyTrainingPhotos.Size = New System.Drawing.Size(203, 22)
        Me.mnuIdentifyTrainingPhotos.Text = "Identify Training Photos"
        Me.mnuIdentifyTrainingPhotos.ToolTipText = "Assign names to unidentified faces"
        '
        'mnuIdentifyPerson
        '
        Me.mnuIdentifyPerson.Name = "mnuIdentifyPerson"
        Me.mnuIdentifyPerson.Size = New System.Drawing.Size(203, 22)
        Me.mnuIdentifyPerson.Text = "Identify Person"
        '
        'mnuDescribePerson
        '
        Me.mnuDescribePerson.Name = "mnuDescribePerson"
        Me.mnuDescribePerson.Size = New System.Drawing.Size(203, 22)
        Me.mnuDescribePerson.Text = "Describe Person"
        '
        'mnuDescribeScene
        '
        Me.mnuDescribeScene.Name = "mnuDescribeScene"
        Me.mnuDescribeScene.Size = New System.Drawing.Size(203, 22)
        Me.mnuDescribeScene.Text = "Describe Scene"
        '
        'mnuIdentifyObjects
        '
        Me.mnuIdentifyObjects.Name = "mnuIdentifyObjects"
        Me.mnuIdentifyObjects.Size = New System.Drawing.Size(203, 22)
        Me.mnuIdentifyObjects.Text = "Identify Objects"
        '
        'mnuAzureEnable
        '
        Me.mnuAzureEnable.Name = "mnuAzureEnable"
        Me.mnuAzureEnable.Size = New System.Drawing.Size(203, 22)
        Me.mnuAzureEnable.Text = "Azure Enable"
        Me.mnuAzureEnable.ToolTipText = resources.GetString("mnuAzureEnable.ToolTipText")
        '
        'mnuAzureFaceKey
        '
        Me.mnuAzureFaceKey.Name = "mnuAzureFaceKey"
        Me.mnuAzureFaceKey.Size = New System.Drawing.Size(203, 22)
        Me.mnuAzureFaceKey.Text = "Azure Face Key"
        '
        'mnuAzureFaceEndPoint
        '
        Me.mnuAzureFaceEndPoint.Name = "mnuAzureFaceEndPoint"
        Me.mnuAzureFaceEndPoint.Size = New System.Drawing.Size(203, 22)
        Me.mnuAzureFaceEndPoint.Text = "Azure Face End Point"
        '
        'mnuAzureVisionKey
        '
        Me.mnuAzureVisionKey.Name = "mnuAzureVisionKey"
        Me.mnuAzureVisionKey.Size = New System.Drawing.Size(203, 22)
        Me.mnuAzureVisionKey.Text = "Azure Vision Key"
        '
        'mnuAzureVisionEndPoint
        '
        Me.mnuAzureVisionEndPoint.Name = "mnuAzureVisionEndPoint"
        Me.mnuAzureVisionEndPoint.Size = New System.Drawing.Size(203, 22)
        Me.mnuAzureVisionEndPoint.Text = "Azure Vision End Point"
        '
        'picVideo
        '
        Me.picVideo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.picVideo.Cursor = System.Windows.Forms.Cursors.Default
        Me.picVideo.Location = New System.Drawing.Point(24, 27)
        Me.picVideo.Name = "picVideo"
        Me.picVideo.Size = New System.Drawing.Size(674, 467)
        Me.picVideo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picVideo.TabIndex = 0
        Me.picVideo.TabStop = False
        '
        'frmVideo
        '
        Me.ClientSize = New System.Drawing.Size(729, 518)
        Me.Controls.Add(Me.message_bar1)
        Me.Controls.Add(Me.picVideo)
        Me.Controls.Add(Me.MenuStrip2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip2
        Me.Name = "frmVideo"
        Me.Text = "Video"
        Me.MenuStrip2.ResumeLayout(False)
        Me.MenuStrip2.PerformLayout()
        CType(Me.picVideo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TrainToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCamera As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents image_PICBX As System.Windows.Forms.PictureBox
    Friend WithEvents message_bar As System.Windows.Forms.Label
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picVideo As System.Windows.Forms.PictureBox
    Friend WithEvents message_bar1 As System.Windows.Forms.Label
    Friend WithEvents MenuStrip2 As System.Windows.Forms.MenuStrip
    Friend WithEvents fileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents exitToolStripMenuItem4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImageRecognition As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCamera1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVidSelectComboBox As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuFOV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableFaceRecognition As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTrainPhoto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTrainWebcam As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResolutionSelectComboBox As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuCameraOffsetDegrees As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents timerFrameCapture As System.Windows.Forms.Timer
    Friend WithEvents mnuIdentifyTrainingPhotos As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAzureEnable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAzureFaceKey As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAzureFaceEndPoint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIdentifyPerson As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDescribePerson As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAzureVisionKey As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAzureVisionEndPoint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDescribeScene As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIdentifyObjects As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
