' Runs the video window: it opens a webcam or uses Vector's camera, drives a timer that grabs
' frames, draws recognized faces, shows each frame and feeds guard-mode motion checks.
' subVideoStart runs on Load. It fills the camera and resolution menus and calls
' subInitializeCapture, which attaches subFrameGrabber to timerFrameCapture. subStopCapture
' detaches that handler and frees the webcam, and subVideoExit clears the video flags when the
' form closes. Photo requests use a flag handshake: subTakePhoto sets boolTakePhoto and polls
' until the next frame saves WebCamCapture.jpg, which the Azure describe and object requests then
' read. Menu handlers edit shared settings such as intVideoSource, ticCameraResolution,
' sngCameraFOV and the Azure keys, and set boolSettingsChanged.
Option Explicit On
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Anki.Vector

Partial Public Class frmVideo
    'Public Declarations

    Delegate Sub DelegateVideoStart()

    'Video Source
    Dim emcuFont As MCvFont = New MCvFont(CvEnum.FONT.CV_FONT_HERSHEY_TRIPLEX, 1, 1)
    ''' <summary>
    ''' Webcam capture object. subInitializeCapture creates it for a webcam source, subFrameGrabber
    ''' reads frames from it, and subStopCapture disposes it.
    ''' </summary>
    Dim grabber As Capture
    ''' <summary>
    ''' Re-entry guard for subFrameGrabber. It is set for the whole frame, including the awaited
    ''' send to Vector's screen, and cleared at the end or in the catch.
    ''' </summary>
    Dim boolFrameGrabberIsBusy As Boolean = False
    ''' <summary>
    ''' Running average of grey-level frame brightness used by subGuardMode. The value 0.001 marks
    ''' "no baseline yet".
    ''' </summary>
    Dim dblAvgFrameIntensity As Double
    ''' <summary>
    ''' Time of the last guard-mode detection. It starts at form creation, so the 5-second photo
    ''' window in subGuardMode is open for the first 5 seconds.
    ''' </summary>
    Dim timeMotionDetected As Date = Now
    ''' <summary>
    ''' Cleared only when forwarding a KeyUp fails.
    ''' </summary>
    Dim boolKeyUpBusy As Boolean = False

    'KeyDown handler for Form
    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Key presses on the video window are passed to frmManualControl, so the robot can be
        ' driven while this form has focus.
        Try
            frmManualControl.Form_KeyDown(sender, e)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in Form_KeyDown :  " & ex.ToString)
            ' A failed forward turns manual control off rather than leaving it half-handled.
            boolManualControl = False
        End Try

    End Sub

    'KeyUp handler for Form
    Private Sub Form_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        Try
            frmManualControl.Form_KeyUp(sender, e)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in Form_KeyUp :  " & ex.ToString)
            boolKeyUpBusy = False
            boolManualControl = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs on Load and can be called again. If it is called off the UI thread it re-invokes itself
    ''' through the delegate. The body runs only once per start: it is skipped when boolVideoStarted
    ''' or boolVideoStartBusy is already set.
    ''' </summary>
    Public Sub subVideoStart() Handles Me.Load
        Try
            ' Waits up to 2 seconds, polling every 15 ms, for another running instance to release
            ' boolVideoStartBusy before this call tries.
            Dim timeEnd = Now.AddSeconds(2)
            'Wait for subVideoStart to exit
            Do While boolVideoStartBusy And Now < timeEnd
                subWait_ms(15)
            Loop
            ' Clears the start request flag that subTakePhoto raises when video is not running.
            boolVideoStart = False

            If InvokeRequired Then
                Dim dte As New DelegateVideoStart(AddressOf subVideoStart)
                Invoke(dte)
            Else
                If boolVideoStarted = False And boolVideoStartBusy = False Then
                    'Instance Busy flag
                    boolVideoStartBusy = True
                    subWait_ms(15)
                    'Main Subroutine to Start Video
                    Visible = boolEnableFaceRecognition Or boolEnableVideo
                    timerFrameCapture.Enabled = True
                    strStatusDriving = "Starting Video  "
                    ' The camera list must be filled before the index check below. With no
                    ' entries, Items(intVideoSource) throws, and the catch shows "Please select a
                    ' camera".
                    subPopulateCameraList()


                    ' Both sides of Or are evaluated, so the item lookup runs even for Vector. The
                    ' Vector entry added by subPopulateCameraList keeps index 0 valid then.
                    If mnuVidSelectComboBox.Items(intVideoSource) IsNot Nothing Or (boolVectorSelected And boolSimulatedMovement = False) Then
                        ' Setting the index raises TextChanged. The handler ignores it because the
                        ' combo is not focused.
                        mnuVidSelectComboBox.SelectedIndex = intVideoSource
                        subConfigureMenu()

                        'Load Face Detector
                        If boolTrained_OCV = False And boolEnableFaceRecognition = True Then
                            boolTrained_OCV = ftnLoadFaceRecognitionTrainingData_OCV()
                        End If

                        If boolTrained_OCV = True And boolEnableFaceRecognition = True Then
                            strVideoMessageBar = "Open CV Training Data loaded"
                        ElseIf boolEnableFaceRecognition = True Then
                            strVideoMessageBar = "No training data found, please train program using Train menu option"
                        End If

                        ' With both features off, any capture still running is stopped instead of
                        ' started.
                        If boolEnableFaceRecognition Or boolEnableVideo Then
                            subInitializeCapture()
                        Else
                            subStopCapture()
                        End If

                        'Load Drop down menus
                        mnuEnableFaceRecognition.Checked = boolEnableFaceRecognition
                        mnuAzureEnable.Checked = boolEnableAzure
                        mnuAzureFaceEndPoint.Visible = boolEnableAzure
                        mnuAzureFaceKey.Visible = boolEnableAzure
                        mnuAzureVisionEndPoint.Visible = boolEnableAzure
                        mnuAzureVisionKey.Visible = boolEnableAzure
                        mnuDescribePerson.Visible = boolEnableAzure
                        mnuDescribeScene.Visible = boolEnableAzure
                        mnuIdentifyObjects.Visible = boolEnableAzure

                        ' Azure faces are loaded only when Azure and face recognition are both on
                        ' and Azure is not yet trained.
                        If boolTrained_Azure = False And boolEnableAzure And boolEnableFaceRecognition = True Then
                            subAzureFaceLoad()
                        End If

                        subMenuConfig()

                        boolVideoStarted = True
                        'End of Form_Load
                        strStatusDriving = "Video started"
                    ElseIf mnuVidSelectComboBox.Items(intVideoSource) Is Nothing Then
                        strVideoMessageBar = "Please select a camera"
                    End If

                    ' Released on every path through the start, so a later call can run again.
                    boolVideoStartBusy = False
                End If
            End If
        Catch ex As Exception
            strVideoMessageBar = "Please select a camera"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subVideoStart :  " & ex.ToString)
            ' Also released on failure, or the 2-second wait at the top would time out on every
            ' later start.
            boolVideoStartBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Relabels the camera menu for Vector, where the chosen webcam is shown on the robot's screen.
    ''' The FOV entry is hidden then. subFrameGrabber calls this every frame.
    ''' </summary>
    Public Sub subMenuConfig()
        If boolVectorSelected Then
            mnuCamera1.Text = "Screen"
            mnuCamera1.ToolTipText = "Select Webcam to display on Vector"
            mnuFOV.Visible = False
        Else
            mnuCamera1.Text = "Camera"
            mnuCamera1.ToolTipText = "Select Webcam "
            mnuFOV.Visible = True
        End If
    End Sub
    Public Sub exitToolStripMenuItem_Click() Handles exitToolStripMenuItem4.Click
        frmDebug.subWriteLogs(ftnElapsedTimeS() & "   exitToolStripMenuItem_Click:   frmVideo Quit :  ")
        Close()
    End Sub

    ''' <summary>
    ''' Stopping capture comes before the file cleanup. If TrainedFaces is missing, GetFiles
    ''' throws, and only the status text below is skipped.
    ''' </summary>
    Public Sub subVideoExit() Handles Me.FormClosing
        Try
            ' Returns Vector's eyes to the default pose when a real, connected robot is in use.
            ' The animation task is not awaited.
            If boolVectorSelected And boolBotConnected And boolSimulatedMovement = False Then
                avrVector.Animation.PlayAnimation("anim_eyepose_default").ConfigureAwait(False)
            End If

            boolEnableFaceRecognition = False
            boolEnableVideo = False
            boolVideoStarted = False

            ' Keeps the main form's Video menu check in step with the closed window.
            frmTorreRioTop.frmMain.mnuVideo.Checked = False
            subStopCapture()

            'Erase Unknown Files if any exist
            For Each fileName As String In My.Computer.FileSystem.GetFiles(Application.StartupPath & "\TrainedFaces\", Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*unidentified*.*")
                My.Computer.FileSystem.DeleteFile(fileName)
            Next

            strStatusDriving = "Video ended"
            boolVideoStarted = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subVideoExit :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Handles TextChanged. The Focused test limits it to user picks, since subConfigureMenu also
    ''' sets the text. Items have the form "WxH" from ftnGetAllAvailableResolution.
    ''' </summary>
    Private Sub mnuResolutionSelectComboBox_Click(sender As Object, e As EventArgs) Handles mnuResolutionSelectComboBox.TextChanged
        Try
            If Me.mnuResolutionSelectComboBox.Focused Then
                Dim intTempX As Integer = Val(mnuResolutionSelectComboBox.SelectedIndex)
                If mnuResolutionSelectComboBox.Items(intTempX) IsNot Nothing Then
                    ' "1280x720" splits into "1280" and "720". Convert.ToInt16 limits each side to
                    ' 32767.
                    Dim strTempArray As String() = CStr(mnuResolutionSelectComboBox.Items(intTempX)).Split("x")
                    ticCameraResolution.X = Convert.ToInt16(strTempArray(0))
                    ticCameraResolution.Y = Convert.ToInt16(strTempArray(1))
                    subWait_ms(200)
                    ' The capture is rebuilt so the new size is applied to a fresh device.
                    subInitializeCapture()
                    subWait_ms(200)
                    boolSettingsChanged = True
                    subConfigureMenu()
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in mnuResolutionSelectComboBox_Click :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the camera combo with entries of (index, name). With Vector, entry 0 is Vector and
    ''' webcams start at 1. Without Vector, webcams start at 0. The resolution list is then filled
    ''' from the chosen device.
    ''' </summary>
    Public Sub subPopulateCameraList()
        Dim intCount As Integer
        Dim strCamReso As List(Of String)

        Try
            intCount = 0
            If boolVectorSelected Then
                mnuResolutionSelectComboBox.Items.Clear()
                mnuVidSelectComboBox.Items.Add(New KeyValuePair(Of Integer, String)(0, "Vector"))

                If intVideoSource = 0 Then
                    ' If the device lookup below throws before the list is cleared again, this
                    ' entry is what remains.
                    mnuResolutionSelectComboBox.Items.Add("640, 360")
                End If
                intCount = 1
            End If

            Dim vidDevices() As DirectShowLib.DsDevice = DirectShowLib.DsDevice.GetDevicesOfCat(DirectShowLib.FilterCategory.VideoInputDevice)

            For Each vidDev As DirectShowLib.DsDevice In vidDevices
                mnuVidSelectComboBox.Items.Add(New KeyValuePair(Of Integer, String)(intCount, vidDev.Name))
                intCount = intCount + 1
            Next

            ' An out-of-range saved source falls back to entry 0. Example: saved 3 with two
            ' entries gives 0.
            If mnuVidSelectComboBox.Items.Count <= intVideoSource Then
                intVideoSource = 0
            End If

            ' vidDevices must not be empty here, or the indexing throws and is logged.
            strCamReso = ftnGetAllAvailableResolution(vidDevices(ftnCaptureDeviceIndex()))
            mnuResolutionSelectComboBox.Items.Clear()
            For Each strTemp In strCamReso
                mnuResolutionSelectComboBox.Items.Add(strTemp)
            Next
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subPopulateCameraList :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Always stops the current capture first, so each AddHandler here follows a RemoveHandler and
    ''' subFrameGrabber stays attached once. Vector's own camera only needs the timer, at 50 ms. A
    ''' webcam opens a Capture and ticks at 100 ms.
    ''' </summary>
    Public Sub subInitializeCapture()
        Try
            subStopCapture()
            subWait_ms(150)
            If (boolEnableFaceRecognition Or boolEnableVideo) And boolVectorSelected And intVideoSource = 0 Then
                timerFrameCapture.Interval = 50
                AddHandler timerFrameCapture.Tick, AddressOf subFrameGrabber
                timerFrameCapture.Enabled = True
            ElseIf boolEnableFaceRecognition Or boolEnableVideo And mnuVidSelectComboBox.Items(intVideoSource) IsNot Nothing Then
                ' With Vector listed, this opens the webcam at intVideoSource minus 1.
                ' subFrameGrabber then sends its frames to Vector's screen.
                grabber = New Capture(ftnCaptureDeviceIndex())
                subWait_ms(25)
                ' A frame is read before and after the height and width are set, with 25 ms pauses
                ' between the steps.
                grabber.QueryFrame()
                subWait_ms(25)
                grabber.SetCaptureProperty(CvEnum.CAP_PROP.CV_CAP_PROP_FRAME_HEIGHT, ticCameraResolution.Y)
                subWait_ms(25)
                grabber.SetCaptureProperty(CvEnum.CAP_PROP.CV_CAP_PROP_FRAME_WIDTH, ticCameraResolution.X)
                subWait_ms(25)
                grabber.QueryFrame()
                timerFrameCapture.Interval = 100
                AddHandler timerFrameCapture.Tick, AddressOf subFrameGrabber
                timerFrameCapture.Enabled = True
            ElseIf mnuVidSelectComboBox.Items(intVideoSource) Is Nothing Then
                strVideoMessageBar = "Please select a camera"
                timerFrameCapture.Enabled = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subInitializeCapture :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The capture device of the camera picked. With Vector listed, entry 0 is Vector and entry 1 is
    ''' device 0, so the combo index is shifted down by one (clamped at 0).
    ''' </summary>
    Private Function ftnCaptureDeviceIndex() As Integer
        Return Math.Max(intVideoSource - If(boolVectorSelected, 1, 0), 0)
    End Function

    Private Sub subStopCapture()
        ' Pairs with the AddHandler calls in subInitializeCapture. Without it, each restart would
        ' add another subscription and frames would be grabbed several times per tick.
        RemoveHandler timerFrameCapture.Tick, AddressOf subFrameGrabber
        timerFrameCapture.Enabled = False
        ' grabber is disposed but keeps its reference.
        If grabber IsNot Nothing Then
            grabber.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Motion check run after each frame. It compares the frame's mean grey level with a running
    ''' average and also reacts to objects reported by the scanner flags. When Guard mode is off, it
    ''' only resets the baseline.
    ''' </summary>
    Public Sub subGuardMode()
        Dim dblRatio As Double
        Dim dblRatioBool As Boolean
        Dim dblScanBool As Boolean
        Dim sngTurnAngle As Single
        Try
            If boolGuardMode Then
                ' Adding 0.001 keeps the divisions non-zero on a black frame. A fully black frame
                ' gives exactly 0.001, the same as the no-baseline marker.
                dblRatio = ((imgCurrentFrame.Convert(Of Gray, Byte)).GetAverage.Intensity) + 0.001
                ' No detection on the first frame after guard mode starts, because there is no
                ' baseline to compare with.
                If dblAvgFrameIntensity <> 0.001 Then

                    ' A change of more than 2 percent either way counts as motion. Example:
                    ' average 100, frame 103.001: 103.001/100 = 1.03 > 1.02, so motion.
                    dblRatioBool = dblAvgFrameIntensity / dblRatio > 1.02 Or dblRatio / dblAvgFrameIntensity > 1.02
                    dblScanBool = (dblRatioBool Or (boolObjectDetectedViaScan And (boolURGConnected Or boolKinectConnected)))
                    ' Photos keep being taken for 5 seconds after the last detection, even on
                    ' quiet frames.
                    If dblScanBool Or Now.Subtract(timeMotionDetected).TotalSeconds < 5 Then

                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGuardMode:  ######################### Ratio =   " & dblAvgFrameIntensity / dblRatio)

                        sngTurnAngle = ftnTurnAngle(tbpBotPose, tmcScanDetectedObject)
                        ' Scanner detections take a photo only when the object is inside the
                        ' camera's view. Example: FOV 60, turn angle 20 gives |20| < 30, so a
                        ' photo is taken.
                        If dblRatioBool Or ((boolURGConnected Or boolKinectConnected) And Math.Abs(sngTurnAngle) < sngCameraFOV / 2) Then
                            subTakeGuardPhoto()
                        End If
                        'Scanning the scene - Object Detected
                        If dblScanBool And Now.Subtract(timeMotionDetected).TotalSeconds > 20 Then
                            If boolObjectDetectedViaScan Then
                                frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " subGuardMode:  ######################### Object Detected At  ", tmcScanDetectedObject)
                            Else
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGuardMode:  ######################### Motion Detected  ")
                            End If
                            If tmiMoveInfo.boolBotIsMoving = False Then
                                ' Rnd()*4 lies in [0,4) and Math.Round rounds halves to even.
                                ' Cases 0 and 4 each get about an eighth of draws, and cases 1 to
                                ' 3 about a quarter each.
                                Select Case Int(Math.Round(Rnd() * 4))
                                    Case 0
                                        subSpeak("play phrase 'What was that?'")
                                    Case 1
                                        subSpeak("play phrase 'I saw something move'")
                                    Case 2
                                        subSpeak("play phrase 'Something moved'")
                                    Case 3
                                        subSpeak("play phrase 'Who goes there?'")
                                    Case 4
                                        subSpeak("play phrase 'What was that?")
                                End Select
                            End If
                        End If
                        If dblScanBool Then
                            timeMotionDetected = Now
                        End If
                    End If
                End If

                ' The first real frame sets the baseline directly.
                If dblAvgFrameIntensity = 0.001 Then
                    dblAvgFrameIntensity = dblRatio
                Else
                    ' Exponential average with 10 percent weight on the new frame. Example:
                    ' average 100, frame 110 gives (900+110)/10 = 101.
                    dblAvgFrameIntensity = (dblAvgFrameIntensity * 9 + dblRatio) / 10
                End If
            Else
                dblAvgFrameIntensity = 0.001
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subGuardMode :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the displayed image, with any face boxes drawn on it, to Guard under a random name.
    ''' Random.Next is non-negative, so names look like Photo_123456.bmp.
    ''' </summary>
    Public Sub subTakeGuardPhoto()

        Dim intTemp As Random
        Dim strFaceFileName As String
        Try
            intTemp = New Random
            strFaceFileName = "Photo_" & intTemp.Next.ToString & ".bmp"

            If IO.Directory.Exists(Application.StartupPath & "/Guard/") = False Then
                IO.Directory.CreateDirectory(Application.StartupPath & "/Guard/")
            End If

            ' Draws new names until one is unused. During shutdown the loop ends at once and the
            ' current name is used even if it exists.
            Do While IO.File.Exists(Convert.ToString(Application.StartupPath & "/Guard/") & strFaceFileName) And boolShutDown = False
                strFaceFileName = "Photo_" & intTemp.Next.ToString & ".bmp"
            Loop

            picVideo.Image.Save(Convert.ToString(Application.StartupPath & "/Guard/") & strFaceFileName)
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subTakeGuardPhoto :  " & strFaceFileName)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subTakeGuardPhoto :  " & ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Run by subFrameGrabber when boolApiTakePhoto is set. It saves the displayed image to Photos
    ''' and plays a click.
    ''' </summary>
    Public Sub subTakeAPIPhoto()

        Dim intTemp As Random
        Dim strFaceFileName As String
        Try
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subTakeAPIPhoto :  START ")
            ' Cleared first so only one photo is saved per request, even if saving fails.
            boolApiTakePhoto = False
            intTemp = New Random
            strFaceFileName = "Photo_" & intTemp.Next.ToString & ".bmp"

            If IO.Directory.Exists(Application.StartupPath & "/Photos/") = False Then
                IO.Directory.CreateDirectory(Application.StartupPath & "/Photos/")
            End If

            Do While IO.File.Exists(Convert.ToString(Application.StartupPath & "/Photos/") & strFaceFileName) And boolShutDown = False
                strFaceFileName = "Photo_" & intTemp.Next.ToString & ".bmp"
            Loop

            picVideo.Image.Save(Convert.ToString(Application.StartupPath & "/Photos/") & strFaceFileName)
            subSpeak("play phrase click")
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subTakeAPIPhoto :  " & strFaceFileName)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subTakeAPIPhoto :  " & ex.ToString)

        End Try

    End Sub

    Private Sub FieldOfViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuFOV.Click
        Try
            Dim strReturn As String
            ' sngCameraFOV is stored as the horizontal angle, but the user edits the diagonal.
            ' Example: 640x480 with 60 degrees gives a vertical of 45 and a diagonal of
            ' sqrt(3600+2025) = 75.
            Dim sngCameraDiagonalFOV As Single = Math.Sqrt((sngCameraFOV ^ 2) + (sngCameraFOV * ticCameraResolution.Y / ticCameraResolution.X) ^ 2)
            strReturn = InputBox("Enter Camera Diagonal Field Of View ", "Camera FOV", Str(sngCameraDiagonalFOV))

            If strReturn <> "" And IsNumeric(strReturn) Then
                ' Converts back to horizontal: 75 * 640 / sqrt(640²+480²) = 75 * 640 / 800 = 60.
                sngCameraFOV = Convert.ToSingle(strReturn) * ticCameraResolution.X / (Math.Sqrt((ticCameraResolution.X ^ 2) + (ticCameraResolution.Y ^ 2)))
            End If

            ' Marked changed even when the box was cancelled or held non-numeric text.
            boolSettingsChanged = True
            subConfigureMenu()
            mnuCamera1.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in FieldOfViewToolStripMenuItem_Click :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles face recognition. Training data is reloaded on each enable, and Azure faces too when
    ''' Azure is on. Disabling leaves the trained flags as they were.
    ''' </summary>
    Public Sub mnuEnableFaceRecognition_Click() Handles mnuEnableFaceRecognition.Click
        Try
            boolEnableFaceRecognition = Not boolEnableFaceRecognition
            mnuEnableFaceRecognition.Checked = boolEnableFaceRecognition

            If boolEnableFaceRecognition Then
                boolTrained_OCV = ftnLoadFaceRecognitionTrainingData_OCV()
                If boolEnableAzure Then
                    subAzureFaceLoad()
                End If
            End If

            mnuImageRecognition.ShowDropDown()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In mnuEnableFaceRecognition_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuTrainPhoto_Click(sender As Object, e As EventArgs) Handles mnuTrainPhoto.Click
        ' Names are stored lower-case.
        strPersonName = LCase(InputBox("What is the person's name ", "Name", strPersonName))
        subTrainPhoto()
    End Sub

    ''' <summary>
    ''' Starting webcam training asks for a name and requests 10 images. subFrameGrabber resets this
    ''' check every frame from intNumberOfImagesToRecord &gt; 0, so a manual uncheck does not hold
    ''' while the count is positive.
    ''' </summary>
    Private Sub mnuTrainWebcam_Click(sender As Object, e As EventArgs) Handles mnuTrainWebcam.Click
        If mnuTrainWebcam.Checked = False Then
            strPersonName = LCase(InputBox("What is the person's name ", "Name", strPersonName))
            intNumberOfImagesToRecord = 10
        End If

        mnuTrainWebcam.Checked = Not mnuTrainWebcam.Checked
    End Sub

    ''' <summary>
    ''' Builds a DirectShow filter graph for the device and walks its capture pin's media types one
    ''' by one. It keeps only the sizes with the highest bit depth seen, as "WxH" strings. Any
    ''' failure returns an empty list.
    ''' </summary>
    Public Function ftnGetAllAvailableResolution(vidDev As DirectShowLib.DsDevice) As List(Of String)
        'DirectShowLib-2005.DLL Wrapper
        'Load all available resolutions of the highest bit depth for the capture device.
        Dim returnList As List(Of String)
        Try
            Dim cnt As Integer = 0
            Dim filter As DirectShowLib.IBaseFilter = Nothing
            Dim iFg As DirectShowLib.IFilterGraph2 = New DirectShowLib.FilterGraph()
            iFg.AddSourceFilterForMoniker(vidDev.Mon, Nothing, vidDev.Name, filter)
            Dim pRaw As DirectShowLib.IPin = DirectShowLib.DsFindPin.ByCategory(filter, DirectShowLib.PinCategory.Capture, 0)
            Dim strSize As List(Of String) = New List(Of String)
            Dim videoInfoHeader As DirectShowLib.VideoInfoHeader = New DirectShowLib.VideoInfoHeader

            Dim mTypes As DirectShowLib.IEnumMediaTypes
            Dim mTypesArray As DirectShowLib.AMMediaType() = New DirectShowLib.AMMediaType(0) {}
            pRaw.EnumMediaTypes(mTypes)
            Dim fetch As IntPtr = IntPtr.Zero
            mTypes.Next(1, mTypesArray, fetch)
            ' Enumeration also stops when shutdown begins.
            While mTypesArray(0) IsNot Nothing And boolShutDown = False
                Runtime.InteropServices.Marshal.PtrToStructure(mTypesArray(0).formatPtr, videoInfoHeader)
                ' Formats with no bitmap header size or bit count are skipped.
                If videoInfoHeader.BmiHeader.Size <> 0 AndAlso videoInfoHeader.BmiHeader.BitCount <> 0 Then
                    ' Example: types 640x480 at 16, 1280x720 at 24, 640x480 at 24 give
                    ' ["1280x720", "640x480"]. A deeper type discards all shallower sizes found so
                    ' far.
                    If videoInfoHeader.BmiHeader.BitCount > cnt Then
                        strSize.Clear()
                        cnt = videoInfoHeader.BmiHeader.BitCount
                        strSize.Add(videoInfoHeader.BmiHeader.Width & "x" & videoInfoHeader.BmiHeader.Height)
                    ElseIf videoInfoHeader.BmiHeader.BitCount = cnt Then
                        strSize.Add(videoInfoHeader.BmiHeader.Width & "x" & videoInfoHeader.BmiHeader.Height)
                    End If
                End If
                mTypes.Next(1, mTypesArray, fetch)
            End While
            returnList = strSize
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetAllAvailableResolution :  " & ex.ToString)
            returnList = New List(Of String)
        End Try

        Return returnList
    End Function

    Private Sub mnuCameraOffsetDegrees_Click(sender As Object, e As EventArgs) Handles mnuCameraOffsetDegrees.Click
        Dim strReturn As String
        Try
            strReturn = InputBox("Enter Camera Offset in degrees ", "Camera Offset", Str(sngCameraOffsetDegrees))
            If strReturn <> "" And IsNumeric(strReturn) Then
                sngCameraOffsetDegrees = Convert.ToSingle(strReturn)
            End If

            boolSettingsChanged = True
            subConfigureMenu()

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in mnuCameraOffsetDegrees_Click :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current settings into menu captions. A bad intVideoSource throws on the first
    ''' line, and the other captions are left as they were.
    ''' </summary>
    Private Sub subConfigureMenu()

        Try
            ' Items are KeyValuePair values, so the text reads like "[1, name]".
            mnuVidSelectComboBox.Text = mnuVidSelectComboBox.Items(intVideoSource).ToString
            ' Str gives positive numbers a leading space, so this shows " 640x 480".
            mnuResolutionSelectComboBox.Text = Str(ticCameraResolution.X) & "x" & Str(ticCameraResolution.Y)
            ' Shown as the diagonal: 60 * 800 / 640 = 75.0 for 640x480.
            mnuFOV.Text = "Camera FOV                 (" & FormatNumber(sngCameraFOV * Math.Sqrt((ticCameraResolution.X ^ 2) + (ticCameraResolution.Y ^ 2)) / ticCameraResolution.X, 1) & ")"
            mnuCameraOffsetDegrees.Text = "Camera Offset Degrees   (" & sngCameraOffsetDegrees & ")"
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subConfigureMenu :  " & ex.ToString)
        End Try

    End Sub


    Private Sub mnuIdentify_Click(sender As Object, e As EventArgs) Handles mnuIdentifyTrainingPhotos.Click
        Try
            System.Diagnostics.Process.Start("explorer.exe", Application.StartupPath & "\TrainedFaces")
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in mnuIdentify_Click :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Asks subFrameGrabber to save WebCamCapture.jpg and waits up to 3 seconds, polling every 15
    ''' ms, for it to clear boolTakePhoto. If video is not started, it raises boolVideoStart as
    ''' well.
    ''' </summary>
    Public Sub subTakePhoto()
        Dim dteEndWait As Date

        If boolVideoStarted = False Then
            boolVideoStart = True
        End If
        boolTakePhoto = True
        dteEndWait = Now.AddSeconds(3)
        Do While boolTakePhoto And Now < dteEndWait And boolShutDown = False
            subWait_ms(15)
        Loop

        ' On timeout no click is played and no new file is written. The caller still goes on and
        ' reads whatever file exists.
        If Now > dteEndWait Then
            frmDebug.subWriteLogs(" ####################################################  WARNING subTakePhoto : boolTakePhoto timeout ")
            Exit Sub
        End If
        subSpeak("play phrase click")
    End Sub

    Private Sub MnuAzureEnable_Click(sender As Object, e As EventArgs) Handles mnuAzureEnable.Click
        Try
            mnuAzureEnable.Checked = Not mnuAzureEnable.Checked
            ' The menu check is the source of truth, and the flag copies it.
            boolEnableAzure = mnuAzureEnable.Checked
            boolSettingsChanged = True
            mnuAzureFaceEndPoint.Visible = boolEnableAzure
            mnuAzureFaceKey.Visible = boolEnableAzure
            mnuDescribePerson.Visible = boolEnableAzure
            mnuAzureVisionKey.Visible = boolEnableAzure
            mnuAzureVisionEndPoint.Visible = boolEnableAzure
            mnuDescribeScene.Visible = boolEnableAzure
            mnuIdentifyObjects.Visible = boolEnableAzure

            ' Turning Azure off, or having face recognition off, marks Azure as untrained so it is
            ' loaded again when both are on.
            If boolEnableAzure And boolEnableFaceRecognition Then
                subAzureFaceLoad()
            Else
                boolTrained_Azure = False
            End If

            mnuImageRecognition.ShowDropDown()

            Me.Refresh()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In MnuAzureEnable_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub MnuAzureKey_Click(sender As Object, e As EventArgs) Handles mnuAzureFaceKey.Click
        Dim strTemp As String
        strTemp = InputBox("What is the Azure Face Subscription Key?", "Subscription Key", strFaceSubscriptionKey)
        ' An empty reply, which is what Cancel returns, keeps the old key.
        If strTemp <> "" Then
            strFaceSubscriptionKey = strTemp
            boolSettingsChanged = True
        End If
    End Sub
    Private Sub MnuAzureEndPoint_Click(sender As Object, e As EventArgs) Handles mnuAzureFaceEndPoint.Click
        Dim strTemp As String
        strTemp = InputBox("What is the Azure EndPoint?", "End Point", strFaceEndPoint)
        ' An empty reply keeps the old endpoint.
        If strTemp <> "" Then
            strFaceEndPoint = strTemp
            boolSettingsChanged = True
        End If
    End Sub

    Private Sub MnuAzureVisionKey_Click(sender As Object, e As EventArgs) Handles mnuAzureVisionKey.Click
        Dim strTemp As String
        strTemp = InputBox("What is the Azure Vision Subscription Key?", "Subscription Key", strVisionSubscriptionKey)
        ' An empty reply keeps the old key.
        If strTemp <> "" Then
            strVisionSubscriptionKey = strTemp
            boolSettingsChanged = True
        End If
    End Sub
    Private Sub MnuAzureVisionEndPoint_Click(sender As Object, e As EventArgs) Handles mnuAzureVisionEndPoint.Click
        Dim strTemp As String
        strTemp = InputBox("What is the Azure Vision EndPoint?", "End Point", strVisionEndPoint)
        ' An empty reply keeps the old endpoint.
        If strTemp <> "" Then
            strVisionEndPoint = strTemp
            boolSettingsChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Handles user camera changes while video or face recognition is on. It resets the size to
    ''' 640x480, refills the resolutions from the mapped device and restarts capture. When Vector's
    ''' own camera (entry 0) is picked, the capture is not restarted; a connected real robot instead
    ''' has its screen blanked and its eyes reset.
    ''' </summary>
    Public Async Sub VidSelectComboBox1_Change() Handles mnuVidSelectComboBox.TextChanged
        Try
            If mnuVidSelectComboBox.Focused And (boolEnableFaceRecognition Or boolEnableVideo) Then
                intVideoSource = Val(mnuVidSelectComboBox.SelectedIndex)
                mnuVidSelectComboBox.Text = "Video Device : " & mnuVidSelectComboBox.Items(intVideoSource).ToString
                strVideoMessageBar = "Video Device : " & mnuVidSelectComboBox.Items(intVideoSource).ToString
                boolSettingsChanged = True

                ticCameraResolution.X = 640
                ticCameraResolution.Y = 480
                Dim vidDevices() As DirectShowLib.DsDevice = DirectShowLib.DsDevice.GetDevicesOfCat(DirectShowLib.FilterCategory.VideoInputDevice)
                ' For entry 0 with Vector, ftnCaptureDeviceIndex clamps to 0, so webcam 0's
                ' resolutions are listed.
                Dim strCamReso = ftnGetAllAvailableResolution(vidDevices(ftnCaptureDeviceIndex()))
                mnuResolutionSelectComboBox.Items.Clear()
                For Each strTemp In strCamReso
                    mnuResolutionSelectComboBox.Items.Add(strTemp)
                Next

                ' Entry 0 without Vector is a webcam, so it also restarts capture.
                If intVideoSource <> 0 Or boolVectorSelected = False Then
                    subWait_ms(200)
                    subInitializeCapture()
                    subWait_ms(200)
                ElseIf boolVectorSelected And boolBotConnected And boolSimulatedMovement = False Then
                    Await avrVector.Screen.DisplaySolidColor(Types.Color.Black, 200, True)
                    avrVector.Animation.PlayAnimation("anim_eyepose_default").ConfigureAwait(False)
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in VidSelectComboBox1_Change :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Timer tick handler doing one frame. It reads the source, runs face recognition and draws the
    ''' result, shows the frame, serves photo requests, then runs guard mode. It needs video
    ''' enabled, started, not busy, not simulated and boolBotConnected set, in webcam mode too. It
    ''' closes the form once video is disabled.
    ''' </summary>
    Public Async Sub subFrameGrabber()
        Dim bmpTemp As System.Drawing.Bitmap
        Dim imgTemp As Image(Of Bgr, Byte)
        Try
            If boolEnableVideo And boolVideoStarted And boolFrameGrabberIsBusy = False And boolSimulatedMovement = False And boolBotConnected Then
                boolFrameGrabberIsBusy = True
                ' Stopped while a frame is processed: Mono's DoEvents (in subWait_ms) fires a timer that is due
                ' again and never returns while frames take longer than the interval.
                timerFrameCapture.Stop()

                subMenuConfig()
                ' Keeps the training check in step with the images still to record.
                mnuTrainWebcam.Checked = intNumberOfImagesToRecord > 0
                message_bar1.Text = strVideoMessageBar
                If boolVectorSelected = True Then

                    'Capture Vector Camera
                    ftnVectorCaptureCameraImage()

                    ' A webcam picked while Vector is selected is mirrored onto the robot's
                    ' screen. In Vector mode imgCurrentFrame is not assigned here.
                    If intVideoSource <> 0 Then
                        imgTemp = New Image(Of Bgr, Byte)(32, 96)
                        ' The webcam frame is scaled to 184x136, then rows 20 to 115 are cut out
                        ' to give the 184x96 image sent to Vector's screen.
                        ' New Bitmap gives the 32 bpp that ftnConvertBitMapToRGB needs (Mono's Clone keeps 24 bpp).
                        Using bmpFrame As System.Drawing.Bitmap = grabber.QueryFrame.Resize(184, 136, CvEnum.INTER.CV_INTER_CUBIC).GetSubRect(New Rectangle(0, 20, 184, 96)).ToBitmap
                            bmpTemp = New System.Drawing.Bitmap(bmpFrame)
                        End Using
                        ' The await yields to the UI. The busy flag and the stopped timer keep
                        ' another frame from starting meanwhile.
                        Await avrVector.Screen.DisplayImageRgb24(ftnConvertBitMapToRGB(bmpTemp), 0, False)
                        bmpTemp.Dispose()
                    End If
                Else
                    'Capture Webcam
                    imgCurrentFrame = grabber.QueryFrame
                End If

                'Facial Recognition
                If boolEnableFaceRecognition And imgCurrentFrame IsNot Nothing Then
                    ' The box and name are drawn from tvcFacesRecognized: green when Azure is
                    ' trained, sky blue otherwise. The label sits 2 px up and left of the box
                    ' corner.
                    ftnFaceRecognition(imgCurrentFrame)
                    If boolTrained_Azure Then
                        imgCurrentFrame.Draw(tvcFacesRecognized.rect, New Bgr(Color.LightGreen), 2)
                        imgCurrentFrame.Draw(tvcFacesRecognized.strName, emcuFont, New Point(tvcFacesRecognized.rect.X - 2, tvcFacesRecognized.rect.Y - 2), New Bgr(Color.LightGreen))
                    Else
                        imgCurrentFrame.Draw(tvcFacesRecognized.rect, New Bgr(Color.LightSkyBlue), 2)
                        imgCurrentFrame.Draw(tvcFacesRecognized.strName, emcuFont, New Point(tvcFacesRecognized.rect.X - 2, tvcFacesRecognized.rect.Y - 2), New Bgr(Color.LightSkyBlue))
                    End If
                End If

                If imgCurrentFrame IsNot Nothing Then
                    ' The annotated frame is what the photo methods save from picVideo.
                    picVideo.Image = imgCurrentFrame.ToBitmap
                End If

                If boolApiTakePhoto Then
                    subTakeAPIPhoto()
                End If

                ' This is the other half of the handshake in subTakePhoto. Saving
                ' WebCamCapture.jpg (in the working folder, where its readers look) and clearing
                ' the flag releases the caller's wait.
                If boolTakePhoto Then
                    ' If no frame exists yet, this throws. The catch then restarts capture and the
                    ' flag stays set until a later frame saves.
                    imgCurrentFrame.ToBitmap.Save("./WebCamCapture.jpg", Drawing.Imaging.ImageFormat.Jpeg)
                    boolTakePhoto = False
                End If

                Refresh()

                ' Runs after display, using the same frame.
                subGuardMode()

                boolFrameGrabberIsBusy = False
                timerFrameCapture.Start()

            ElseIf boolEnableVideo = False Then
                ' Closing raises FormClosing, so subVideoExit runs.
                Me.Close()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subFrameGrabber :  " & ex.ToString)
            ' Any frame error rebuilds the capture, which re-adds the handler and re-enables the
            ' timer, then frees the busy guard.
            subInitializeCapture()
            boolFrameGrabberIsBusy = False
        End Try
    End Sub

    Public Async Function ftnIdentify_Click() As Task(Of String) Handles mnuIdentifyPerson.Click
        Dim strOutput As String
        ' The result goes only to a caller that awaits this directly.
        strOutput = Await ftnWhoAmI()
        Return strOutput
    End Function

    Public Async Function ftnDescribeScene() As Task(Of String) Handles mnuDescribeScene.Click
        Dim strOutput As String
        If boolEnableAzure Then
            ' The description is requested for the file that subTakePhoto's handshake just saved.
            subTakePhoto()
            strOutput = Await ftnMakeDescriptionAnalysisRequest("./WebCamCapture.jpg")
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDescribeScene: I see  " & strOutput)
            If strOutput <> "" Then
                subSpeak("play phrase I see  " & strOutput)
            Else
                subSpeak("play phrase fail")
            End If
        Else
            subSpeak("play phrase fail")
        End If
        ' When Azure is off, strOutput is never assigned, so Nothing is returned.
        Return strOutput
    End Function

    Private Async Function ftnDescribeMe_Click() As Task(Of String) Handles mnuDescribePerson.Click
        Dim strOutput As String
        strOutput = Await ftnDescribeMe()
        Return strOutput
    End Function

    ''' <summary>
    ''' Returns up to 10 detected objects, in the order ftnSortVC gives. Each is one line of
    ''' confidence, name, x, y, width and height, ending in CRLF. Example: "0.91 chair 10 20 100
    ''' 150". The result is empty when Azure is off or nothing is found.
    ''' </summary>
    Public Async Function ftnDetectObjects() As Task(Of String)
        Dim strOutputBuff As String
        Dim vcObjectsDetected() As typeVisualClassifier
        strOutputBuff = ""
        If boolEnableAzure Then
            subTakePhoto()
            vcObjectsDetected = Await ftnMakeObjectsAnalysisRequest("./WebCamCapture.jpg")
            If vcObjectsDetected.Count <> 0 Then
                vcObjectsDetected = ftnSortVC(vcObjectsDetected)
                ' Math.Min caps the loop at index 9, so at most 10 lines are written.
                For i As Integer = 0 To Math.Min(vcObjectsDetected.Count - 1, 9) Step 1
                    strOutputBuff = strOutputBuff & vcObjectsDetected(i).dblConfidence & " " & vcObjectsDetected(i).strName & " " &
                    vcObjectsDetected(i).rect.X & " " & vcObjectsDetected(i).rect.Y & " " & vcObjectsDetected(i).rect.Width & " " & vcObjectsDetected(i).rect.Height & vbCrLf
                Next
            End If
        Else
            subSpeak("play phrase fail")
        End If
        Return strOutputBuff
    End Function

    ''' <summary>
    ''' Logs up to 10 detected objects and speaks the first one if its confidence is above 0.65.
    ''' Then it adds "and a ..." for following entries while they stay above 0.65, up to index 4, so
    ''' at most 5 names are spoken.
    ''' </summary>
    Public Async Sub subIdentifyObjects() Handles mnuIdentifyObjects.Click
        Dim vcObjectsDetected() As typeVisualClassifier
        If boolEnableAzure Then
            subTakePhoto()
            vcObjectsDetected = Await ftnMakeObjectsAnalysisRequest("./WebCamCapture.jpg")
            If vcObjectsDetected.Count <> 0 Then
                vcObjectsDetected = ftnSortVC(vcObjectsDetected)
                For i As Integer = 0 To Math.Min(vcObjectsDetected.Count - 1, 9) Step 1
                    frmDebug.subWriteLogs(vcObjectsDetected(i).dblConfidence & " " & vcObjectsDetected(i).strName & " " &
                    vcObjectsDetected(i).rect.X & " " & vcObjectsDetected(i).rect.Y & " " & vcObjectsDetected(i).rect.Width & " " & vcObjectsDetected(i).rect.Height)
                Next
                If vcObjectsDetected(0).dblConfidence > 0.65 And vcObjectsDetected(0).strName <> "" Then
                    subSpeak("play phrase I see a " & vcObjectsDetected(0).strName)
                Else
                    subSpeak("play phrase  I did not recognize anything here")
                End If

                Dim i1 As Integer = 1
                ' AndAlso binds after And, so the count test guards the index. The loop stops at
                ' the first entry at or below 0.65. Example: 0.9, 0.8, 0.5, 0.9 speaks entries 0
                ' and 1 only.
                Do While i1 < vcObjectsDetected.Count AndAlso vcObjectsDetected(i1).dblConfidence > 0.65 And vcObjectsDetected(0).strName <> "" And i1 < 5
                    subSpeak("play phrase and a " & vcObjectsDetected(i1).strName)
                    i1 += 1
                Loop

            Else
                subSpeak("play phrase fail")
            End If
        Else
            subSpeak("play phrase fail")
        End If
    End Sub

End Class
