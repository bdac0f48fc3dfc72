Imports System.Threading
Imports Anki.Vector

''' <summary>
''' Jobs with the Anki Vector (stand-in stubs/Anki.Vector over ./VectorWorld.xml): each test selects and connects
''' the robot as Configure → Bot Select does, and leaves it disconnected and unselected.
''' </summary>
Public Class VectorTests
    Implements IDisposable

    ''' <summary>
    ''' Shared across every test instance, so VectorWorld.xml is rewritten at most once per process.
    ''' </summary>
    Private Shared boolWorldShortened As Boolean
    ''' <summary>
    ''' Field initializers run before the constructor body, so these hold the values from before New
    ''' sets 3.6 and 640×360. Dispose puts them back.
    ''' </summary>
    Private ReadOnly sngDockTriggerBotBefore As Single = sngDockTriggerBot
    Private ReadOnly ticCameraResolutionBefore As typeImageCoordinate = ticCameraResolution

    Public Sub New()
        UiThread.EnsureStarted()
        UiThread.Run(Sub()
                         ' Shorter actions, if the robot's world is not read yet in this process.
                         If Not boolWorldShortened Then
                             ' The relative path resolves against the current directory that
                             ' EnsureStarted set to the work folder.
                             Dim xdWorld = XDocument.Load("VectorWorld.xml")
                             xdWorld.Root.Element("Timing").SetAttributeValue("MaxActionSeconds", "0.3")
                             xdWorld.Save("VectorWorld.xml")
                             boolWorldShortened = True
                         End If
                         boolSimulatedMovement = False
                         boolStop = False
                         boolManualControl = False : boolLocalizationInProgress = False
                         sngDockTriggerBot = 3.6F         ' the Dock window's bot trigger, for Vector's 4 V battery
                         ticCameraResolution.X = 640 : ticCameraResolution.Y = 360' Video's resolution menu, Vector's camera
                         boolVectorSelected = True
                     End Sub)
        ' as the menu does; again while a reconnect left by an earlier test still runs
        Assert.True(UiThread.WaitFor(Function() ftnVectorConnectTop() AndAlso avrVector.IsConnected AndAlso avrVector.Control.HasControl, 30000))
        ' This runs only after the connect has succeeded, because the WaitFor above must pass
        ' first.
        UiThread.Run(Sub() subRecalculateVariables())
        ' The map pose starts equal to the robot's own pose, which subAssertMapFollowsRobot later
        ' compares against.
        subPoseFromRobot()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UiThread.Run(Sub()
                         ' Motors are stopped only while connected. Waiting on Disconnect means
                         ' the next test's constructor starts from a disconnected robot.
                         If avrVector.IsConnected Then avrVector.Motors.StopAllMotors()
                         avrVector.Disconnect().Wait()
                         boolBotConnected = False
                         boolVectorSelected = False
                         boolPauseCommands = False
                         boolStop = False
                         sngDockTriggerBot = sngDockTriggerBotBefore
                         ticCameraResolution = ticCameraResolutionBefore
                     End Sub)
    End Sub

    ''' <summary>The map pose of the robot's own pose (world file: mapX = X/25.4, mapY = (3810 - Y)/25.4).</summary>
    Private Shared Function ftnMapPoseOfRobot() As PointF
        Dim p = avrVector.Pose
        ' Example: a position of (2540, 1000) mm gives map (2540/25.4, (3810 − 1000)/25.4) = (100,
        ' 110.6). Map Y grows as the robot's Y shrinks.
        Return New PointF(p.Position.X / 25.4F, (3810 - p.Position.Y) / 25.4F)
    End Function

    Private Shared Function ftnRobotDeg() As Single
        ' 57.29578 converts the AngleZ radians to degrees (1.5708 rad gives 90) before
        ' ftnConvertTo360.
        Return ftnConvertTo360(avrVector.Pose.Rotation.AngleZ * 57.29578F)
    End Function

    ''' <summary>Sets the map pose to where the robot is, as a user places the bot on the map.</summary>
    Private Shared Sub subPoseFromRobot()
        UiThread.Run(Sub()
                         Dim pt = ftnMapPoseOfRobot()
                         ' CInt rounds the map point to whole inches, so the pose can start up to
                         ' 0.5 in off on each axis. That is well inside the 3 in tolerance of
                         ' subAssertMapFollowsRobot.
                         tbpBotPose = ftnConvertToPose(ftnConvertToTMC(CInt(pt.X), CInt(pt.Y)), CInt(ftnRobotDeg()))
                         ' A HALT move whose start and end are both the new pose.
                         ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
                     End Sub)
    End Sub

    Private Shared Sub subAssertMapFollowsRobot(Optional sngTolerance_i As Single = 3)
        UiThread.Run(Sub()
                         Dim pt = ftnMapPoseOfRobot()
                         ' Tolerances are in map inches. The heading difference passes through
                         ' ftnConvertTo180, so 359° against 1° counts as 2°, within the limit of
                         ' 4°.
                         Assert.InRange(tbpBotPose.Location.X, pt.X - sngTolerance_i, pt.X + sngTolerance_i)
                         Assert.InRange(tbpBotPose.Location.Y, pt.Y - sngTolerance_i, pt.Y + sngTolerance_i)
                         Assert.InRange(Math.Abs(ftnConvertTo180(tbpBotPose.Orientation - ftnRobotDeg())), 0, 4)
                     End Sub)
    End Sub

    Private Shared Function ftnApi(strCommand As String) As String
        ' Invoke returns once ftnAPICommands hands back its task. .Result then blocks this test
        ' thread, not the UI thread, until the command finishes.
        Return UiThread.Run(Function() ftnAPICommands(UiThread.strTestPassword & " " & strCommand)).Result
    End Function

    <Fact>
    Public Sub ApiForwardAndTurn_MoveTheRobotAndTheMapPoseFollows()
        Dim ptStart = UiThread.Run(Function() ftnMapPoseOfRobot())
        Dim sngDeg = UiThread.Run(Function() ftnRobotDeg())
        ftnApi("turn left 30")
        ' The expected heading is the start plus 30. Example: start 350, after 20 gives 20 − 350 −
        ' 30 = −360, which ftnConvertTo180 turns into 0.
        Assert.InRange(Math.Abs(ftnConvertTo180(UiThread.Run(Function() ftnRobotDeg()) - sngDeg - 30)), 0, 3)
        subAssertMapFollowsRobot()
        ftnApi("forward 10")
        Dim ptEnd = UiThread.Run(Function() ftnMapPoseOfRobot())
        ' "forward 10" must move the map point 10 in, ±1, measured straight from the start.
        Assert.InRange(Math.Sqrt((ptEnd.X - ptStart.X) ^ 2 + (ptEnd.Y - ptStart.Y) ^ 2), 9, 11)
        subAssertMapFollowsRobot()
    End Sub

    <Fact>
    Public Sub SlamFwdButton_DrivesTheRobotAndTheMapPoseFollows()
        Dim ptKey = UiThread.Run(Function() ftnMapPoseOfRobot())
        ' frmSlam's FWD, left button: 10 in
        UiThread.Run(Sub()
                         Dim frm = My.MyProject.Forms.frmSlam
                         ' The click handler is private, so it is called through reflection. A
                         ' left button click is the 10 in move.
                         GetType(frmSlam).GetMethod("butFWD_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                             Invoke(frm, {frm.butFWD, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
                     End Sub)
        Dim ptSlam = UiThread.Run(Function() ftnMapPoseOfRobot())
        Assert.InRange(Math.Sqrt((ptSlam.X - ptKey.X) ^ 2 + (ptSlam.Y - ptKey.Y) ^ 2), 9, 11)
        subAssertMapFollowsRobot()
    End Sub

    <Fact>
    Public Sub Battery_RepliesVoltageOnTheStatusLine()
        Dim strReply = UiThread.Run(Function() ftnSendCommand("battery"))
        ' A reply such as "Bot: 3.9V". The same text must also be on the status line.
        Assert.Matches("^Bot: [34]\.\dV$", strReply)
        Assert.Equal(strReply, UiThread.Run(Function() strStatusBotVoltage))
        Assert.InRange(UiThread.Run(Function() sngBotBatteryVoltage), 3.4F, 4.2F)
    End Sub

    <Fact>
    Public Sub Speak_SaysTextThroughTheRobot()
        Dim dtStart = Now
        ftnApi("speak hello there")
        ' "hello there" has 11 characters, so at 60 ms each it takes about 660 ms. More than 300
        ' ms shows the text was spoken and not skipped.
        Assert.True(Now.Subtract(dtStart).TotalMilliseconds > 300)   ' SayText takes 60 ms a character
    End Sub

    ''' <summary>transmit hands the robot the words after it, as a plain line and in the POST form.</summary>
    <Fact>
    Public Sub Transmit_PlainAndPost_ReachTheRobot()
        ftnApi("transmit headangle 30")
        ' HeadAngleRad × 57.3 gives degrees, so 30 ± 2.
        Assert.InRange(UiThread.Run(Function() avrVector.HeadAngleRad) * 57.3, 28, 32)
        ' The same command as an HTTP request line, with p, c, d and e as query fields. Wait
        ' blocks until it is done.
        UiThread.Run(Function() ftnAPICommands("POST /?p=" & UiThread.strTestPassword & "&c=transmit&d=headangle&e=10& HTTP/1.1")).Wait()
        Assert.InRange(UiThread.Run(Function() avrVector.HeadAngleRad) * 57.3, 8, 12)
    End Sub

    <Fact>
    Public Sub Disconnect_IsFoundAndReconnected()
        ' The link drops from the robot's side; boolBotConnected is left as it was for
        ' subCheckForDisconnect to notice.
        UiThread.Run(Sub() avrVector.Disconnect().Wait())
        ' as the watchdog checks (it may be checking at the same time: then the next check reconnects)
        Assert.True(UiThread.WaitFor(Function()
                                         subCheckForDisconnect()
                                         Return boolBotConnected AndAlso avrVector.IsConnected AndAlso avrVector.Control.HasControl
                                     End Function, 30000))
    End Sub

    <Fact>
    Public Sub DockAndUndock_RobotEndsOnItsChargerAndLeavesIt()
        ' tmcDock is restored in Finally, so later tests see the original dock location.
        Dim tmcBefore = tmcDock
        Try
            UiThread.Run(Sub() tmcDock = ftnConvertToTMC(12, 75))     ' the charger of VectorWorld.xml
            UiThread.Run(Sub() frmTorreRioTop.frmMain.mnuDock.PerformClick())     ' Tools → Dock
            Assert.True(UiThread.WaitFor(Function() avrVector.Status.IsOnCharger AndAlso boolDocked, 60000))
            UiThread.Run(Sub() ftnSendCommand("undock"))
            ' Or evaluates both sides; each must be false right after undock returns.
            Assert.False(UiThread.Run(Function() avrVector.Status.IsOnCharger Or boolDocked))
        Finally
            UiThread.Run(Sub() tmcDock = tmcBefore)
        End Try
    End Sub

    <Fact>
    Public Sub Clean_DrivesItsLanes()
        Dim lstPoses As New List(Of PointF)
        Dim ptStart = UiThread.Run(Function() ftnMapPoseOfRobot())
        ftnApi("clean")
        ' The map pose is sampled every 100 ms until the status reads "Cleaning Complete" or 40 s
        ' pass. A timeout then fails on the next Assert.Equal.
        Dim dtEnd = Now.AddSeconds(40)
        Do
            Thread.Sleep(100)
            lstPoses.Add(UiThread.Run(Function() ftnMapPoseOfRobot()))
        Loop Until UiThread.Run(Function() strStatusDriving = "Cleaning Complete") Or Now > dtEnd
        Assert.Equal("Cleaning Complete", UiThread.Run(Function() strStatusDriving))
        ' first lane 600 mm ahead, the robot's sweep spans the longest lane (845 mm = 33 in)
        Assert.InRange(lstPoses.Max(Function(p) Math.Sqrt((p.X - ptStart.X) ^ 2 + (p.Y - ptStart.Y) ^ 2)), 23, 40)
    End Sub

    <Fact>
    Public Sub DrawFile_SquareReturnsNearItsStartAndArcMoves()
        Dim strFile = Path.Combine(Path.GetTempPath(), "square." & Guid.NewGuid().ToString() & ".gcode")
        ' The square is 50 units a side, from (0, 0) back to (0, 0). M2 ends the program, so the
        ' G2 arc after it must not run on this pass.
        File.WriteAllText(strFile, "G0 X0 Y0 F5" & vbCrLf & "G1 X50 Y0" & vbCrLf & "G1 X50 Y50" & vbCrLf & "G1 X0 Y50" & vbCrLf & "G1 X0 Y0" & vbCrLf & "M2" & vbCrLf & "G2 X50 Y0 I25 J0" & vbCrLf)
        Dim strGcode = File.ReadAllText(strFile)
        File.Delete(strFile)
        ' the pen sits sngPenToBotCenter_mm ahead of the robot's centre
        Dim fncPen = Function()
                         Dim p = avrVector.Pose
                         ' Pen point = centre + offset × (cos, sin) of the heading, in mm. The
                         ' offset keeps the pen path apart from the centre's, because the robot
                         ' turns at each corner.
                         Return New PointF(p.Position.X + sngPenToBotCenter_mm * Math.Cos(p.Rotation.AngleZ), p.Position.Y + sngPenToBotCenter_mm * Math.Sin(p.Rotation.AngleZ))
                     End Function
        Dim pt0 = UiThread.Run(fncPen)
        Assert.True(UiThread.Run(Function() modGcode.ftnGCode_Top(strGcode)).Result)
        Dim pt1 = UiThread.Run(fncPen)
        ' The pen ending within 5 mm of where it began shows the square closed and that the arc
        ' after M2 did not run.
        Assert.InRange(Math.Sqrt((pt1.X - pt0.X) ^ 2 + (pt1.Y - pt0.Y) ^ 2), 0, 5)
        ' the arc after the end code moves the pen
        Assert.True(UiThread.Run(Function() modGcode.ftnGCode_Top(strGcode.Substring(strGcode.IndexOf("G2")))).Result)
        Dim pt2 = UiThread.Run(fncPen)
        Assert.True(Math.Sqrt((pt2.X - pt1.X) ^ 2 + (pt2.Y - pt1.Y) ^ 2) > 20)
        ' bare line feeds end lines too: the first line moves the pen 50 mm, M2 stops before the last
        Assert.True(UiThread.Run(Function() modGcode.ftnGCode_Top("G1 X50 Y0" & vbLf & "M2" & vbLf & "G1 X0 Y0")).Result)
        Dim pt3 = UiThread.Run(fncPen)
        ' The first line's 50 mm move, ±10, shows that vbLf alone split the lines and that M2
        ' stopped the final move back.
        Assert.InRange(Math.Sqrt((pt3.X - pt2.X) ^ 2 + (pt3.Y - pt2.Y) ^ 2), 40, 60)
    End Sub

    <Fact>
    Public Sub Pong_PaddleFromProximityScreenUpdatedTouchRestarts()
        UiThread.Run(Sub() My.MyProject.Forms.frmPong.Show())
        Try
            Assert.True(UiThread.WaitFor(Function() avrVector.Screen.LastImage IsNot Nothing, 5000))
            ' The frame must be 184 × 96 × 3 = 52,992 bytes long.
            Assert.Equal(184 * 96 * 3, UiThread.Run(Function() avrVector.Screen.LastImage.Length))
            ' The right paddle's top must equal the position ftnPlayerPaddlePosition gives.
            Assert.Equal(UiThread.Run(Function() My.MyProject.Forms.frmPong.ftnPlayerPaddlePosition()), UiThread.Run(Function() My.MyProject.Forms.frmPong.lblPaddleRight.Top))
            UiThread.Run(Sub() My.MyProject.Forms.frmPong.lblLeftScore.Text = "3")
            ' An empty file named VectorTouch in the working folder is the touch that must reset
            ' the left score from 3 to 0. Finally deletes it even when the wait fails.
            File.WriteAllText("VectorTouch", "")
            Assert.True(UiThread.WaitFor(Function() My.MyProject.Forms.frmPong.lblLeftScore.Text = "0", 5000))
        Finally
            File.Delete("VectorTouch")
            UiThread.Run(Sub() My.MyProject.Forms.frmPong.Close())
        End Try
    End Sub

    <Fact>
    Public Sub Localize_GivesThePoseFromTheCubesInView()
        UiThread.Run(Sub()
                         ' face the east wall's cubes, the map pose 6 in off
                         avrVector.Behavior.TurnInPlace(0, 0, 0, 0, True, 0).Wait()
                     End Sub)
        subPoseFromRobot()
        UiThread.Run(Sub()
                         ' The 6 in offset is more than the 3 in tolerance checked below, so the
                         ' test passes only if Localize moves the pose back.
                         tbpBotPose.Location.X += 6
                         tbpBotPose.LocationUncertainty = ftnConvertToTMC(12, 12)
                         tbpBotPose.OrientationUncertainty = 15
                         ' A camera image is captured before Localize starts.
                         ftnVectorCaptureCameraImage()
                     End Sub)
        UiThread.Run(Sub() frmTorreRioTop.frmMain.mnuLocalize.PerformClick())     ' Tools → Localize, on a thread
        ' Localize runs off the UI thread, so the test polls for up to 30 s until X is back within
        ' 3 in.
        Assert.True(UiThread.WaitFor(Function() Math.Abs(tbpBotPose.Location.X - ftnMapPoseOfRobot().X) <= 3, 30000))
        subAssertMapFollowsRobot(3)
    End Sub

    ''' <summary>
    ''' Tools → Find: the window takes a name and looks in the video (the robot's camera; Azure vision at the
    ''' VisionServer stand-in), and shows where the person is, or that the ball is not there after a turn round.
    ''' </summary>
    <Fact>
    Public Sub Find_FromItsWindow_ShowsWhereThePersonIs_BallNotFound()
        ' The vision server gets a free port. ftnMakeFolder's settings are not used here;
        ' strVisionEndPoint is set to this port below.
        Dim intVisionPort As Integer = ftnFreePort()
        Dim prcVision As Process = ftnStartVisionServer(intVisionPort)
        Dim boolAzureBefore, boolFaceBefore As Boolean
        Directory.CreateDirectory("Camera")
        ' The frame is saved under Camera in the working folder; Finally deletes the whole folder.
        VideoProgram.bmpShapes().Save(Path.Combine("Camera", "frame.png"), Imaging.ImageFormat.Png)
        Try
            UiThread.Run(Sub()
                             ' Both flags are kept so that Finally can restore them whatever the
                             ' outcome.
                             boolAzureBefore = boolEnableAzure : boolFaceBefore = boolEnableFaceRecognition
                             boolEnableAzure = True : boolEnableFaceRecognition = False
                             strVisionEndPoint = "http://127.0.0.1:" & intVisionPort & "/" : strVisionSubscriptionKey = "key"
                             frmTorreRioTop.frmMain.mnuFind.PerformClick()
                             My.MyProject.Forms.frmFind.txtObjectName.Text = "person"
                             My.MyProject.Forms.frmFind.butFind.PerformClick()
                         End Sub)
            ' butFind turning enabled again marks the end of the search.
            Assert.True(UiThread.WaitFor(Function() My.MyProject.Forms.frmFind.butFind.Enabled, 60000))
            ' The result must end in four whole numbers.
            Assert.Matches("^person found at \d+, \d+, \d+, \d+$", UiThread.Run(Function() My.MyProject.Forms.frmFind.lblResult.Text))
            UiThread.Run(Sub()
                             My.MyProject.Forms.frmFind.txtObjectName.Text = "ball"
                             My.MyProject.Forms.frmFind.butFind.PerformClick()
                         End Sub)
            ' The longer wait allows for the turn round made before "not found" is reported.
            Assert.True(UiThread.WaitFor(Function() My.MyProject.Forms.frmFind.butFind.Enabled, 120000))
            Assert.Equal("ball not found", UiThread.Run(Function() My.MyProject.Forms.frmFind.lblResult.Text))
        Finally
            UiThread.Run(Sub()
                             My.MyProject.Forms.frmFind.Close()
                             ' frmVideo is closed only when its window was created during the
                             ' search.
                             If My.MyProject.Forms.frmVideo.Created Then My.MyProject.Forms.frmVideo.Close()
                             boolEnableAzure = boolAzureBefore : boolEnableFaceRecognition = boolFaceBefore
                         End Sub)
            Directory.Delete("Camera", True)
            ' The vision server process is killed last, after the forms that used it are closed.
            prcVision.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub PickUpAndPutDown_TheLightCube()
        Dim taoBefore = frmArm.taoObjectArray(1)
        Try
            ' object 1 = the light cube of VectorWorld.xml, map (100, 111), approached facing 270
            UiThread.Run(Sub()
                             ' Map (100, 111) is robot (2540, 3810 − 111 × 25.4) = (2540, 990.6)
                             ' mm, the light cube's place in VectorWorld.xml.
                             frmArm.taoObjectArray(1).tmcLocation = ftnConvertToTMC(100, 111)
                             frmArm.taoObjectArray(1).intOrientation = 270
                         End Sub)
            ftnApi("pick up 1")
            ' On failure, the message shows the robot pose and the map pose, to compare where it
            ' stopped.
            Assert.True(UiThread.WaitFor(Function() avrVector.Status.IsCarryingBlock, 90000), UiThread.Run(Function() avrVector.Pose.Position.X & " " & avrVector.Pose.Position.Y & " " & avrVector.Pose.Rotation.AngleZ & " map " & tbpBotPose.Location.X & " " & tbpBotPose.Location.Y & " " & tbpBotPose.Orientation))
            ftnApi("put down 1")
            Assert.True(UiThread.WaitFor(Function() Not avrVector.Status.IsCarryingBlock, 20000))
            ' The arm's pick-up command, at the cube: it returns when the robot carries it.
            Dim dtStart As DateTime = Now
            ' ftnSendCommand must return only once the cube is carried, so the next line checks at
            ' once without waiting.
            UiThread.Run(Sub() ftnSendCommand("pickup"))
            Assert.True(avrVector.Status.IsCarryingBlock)
            Assert.InRange(Now.Subtract(dtStart).TotalSeconds, 0, 60)
            UiThread.Run(Sub() ftnSendCommand("putdown"))
        Finally
            UiThread.Run(Sub() frmArm.taoObjectArray(1) = taoBefore)
        End Try
    End Sub

    <Fact>
    Public Sub GetSnack_DrivesToTheSnackDeliversAndDocks()
        Dim taoBefore = frmArm.taoObjectArray(1)
        Dim tmcBefore = tmcDock
        Dim sngNearest As Double = Double.MaxValue, boolDone As Boolean
        Dim thdTrack As New Thread(Sub()
                                       Do Until boolDone
                                           Dim p = avrVector.Pose
                                           ' The distance in mm to (2540, 1000), next to the
                                           ' snack's (2540, 990.6) worked out above. The closest
                                           ' approach is kept.
                                           sngNearest = Math.Min(sngNearest, Math.Sqrt((p.Position.X - 2540) ^ 2 + (p.Position.Y - 1000) ^ 2))
                                           Thread.Sleep(50)
                                       Loop
                                   End Sub)
        Try
            UiThread.Run(Sub()
                             frmArm.taoObjectArray(1).tmcLocation = ftnConvertToTMC(100, 111)    ' the snack: VectorWorld.xml's light cube
                             frmArm.taoObjectArray(1).intOrientation = 270
                             tmcDock = ftnConvertToTMC(12, 75)
                         End Sub)
            thdTrack.Start()
            ' The wait below allows up to 90 s for the whole run to end on the charger.
            ftnApi("get snack 1 100 80 0")
            Assert.True(UiThread.WaitFor(Function() avrVector.Status.IsOnCharger, 90000))
            ' Ending the tracking loop before Join. Finally sets it again in case an assert fails
            ' first.
            boolDone = True
            thdTrack.Join()
            ' Passing within 120 mm of the snack shows the robot drove to it on the way to the
            ' dock.
            Assert.InRange(sngNearest, 0, 120)
        Finally
            boolDone = True
            UiThread.Run(Sub()
                             ' Undocking here leaves the robot off the charger for the next test.
                             ftnSendCommand("undock")
                             frmArm.taoObjectArray(1) = taoBefore
                             tmcDock = tmcBefore
                         End Sub)
        End Try
    End Sub

End Class
