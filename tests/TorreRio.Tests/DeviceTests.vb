Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The robots and sensors through their stand-ins: the GBot 825 through stubs/ticcmd, the RCC
''' vision server through stubs/RccServer (er1); ER1, Hero, URG and Kinect with no device there.
''' </summary>
Public Class DeviceTests

    ''' <summary>
    ''' The selected robot, link and mode flags the tests change, put back afterwards.
    ''' </summary>
    Private Class SavedState
        Implements IDisposable
        ''' <summary>
        ''' Saved copies of the globals the tests change. Stop and RCC-link state are kept as well
        ''' as the robot selection. The tests run one at a time on shared globals, so a test that
        ''' sets either one would otherwise pass it on to the next test.
        ''' </summary>
        Private boolER1, boolGBot, boolHero, boolVector, boolConnected, boolSimulated, boolRcc, boolRccUp, boolStopSaved As Boolean
        Private tbpPose As typeBotPose
        ''' <summary>
        ''' Only the first landmark slot is kept, because the RCC test overwrites only
        ''' tlmLandMarkArray(0).
        ''' </summary>
        Private tlmFirstLandMark As typeLandMark
        Private ticResolution As typeImageCoordinate
        Private sngLocalizeTime As Single

        ''' <summary>
        ''' Makes sure the UI thread exists, then reads the globals on it, the same thread the form
        ''' code uses.
        ''' </summary>
        Public Sub New()
            UiThread.EnsureStarted()
            UiThread.Run(Sub()
                             boolER1 = boolER1Selected : boolGBot = boolGBotSelected : boolHero = boolHeroSelected : boolVector = boolVectorSelected
                             boolConnected = boolBotConnected : boolSimulated = boolSimulatedMovement : boolRcc = boolEnableRcc
                             boolRccUp = booRccConnected : boolStopSaved = boolStop : tbpPose = tbpBotPose
                             tlmFirstLandMark = tlmLandMarkArray(0) : ticResolution = ticCameraResolution : sngLocalizeTime = sngLocalizationTime
                             ' After copying, clears every robot selection, the connection,
                             ' simulated movement and the stop flag, so each test starts with no
                             ' robot chosen and nothing stopped.
                             boolER1Selected = False : boolGBotSelected = False : boolHeroSelected = False : boolVectorSelected = False
                             boolBotConnected = False : boolSimulatedMovement = False : boolStop = False
                         End Sub)
        End Sub

        ''' <summary>
        ''' Puts every saved value back on the UI thread.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            UiThread.Run(Sub()
                             boolER1Selected = boolER1 : boolGBotSelected = boolGBot : boolHeroSelected = boolHero : boolVectorSelected = boolVector
                             boolBotConnected = boolConnected : boolSimulatedMovement = boolSimulated : boolEnableRcc = boolRcc
                             booRccConnected = boolRccUp : boolStop = boolStopSaved : tbpBotPose = tbpPose
                             tlmLandMarkArray(0) = tlmFirstLandMark : ticCameraResolution = ticResolution : sngLocalizationTime = sngLocalizeTime
                             ' boolBotIsMoving is not saved but is always cleared here, so
                             ' whatever a test's drive left in tmiMoveInfo, the next test starts
                             ' with the robot not marked as moving.
                             tmiMoveInfo.boolBotIsMoving = False
                         End Sub)
        End Sub
    End Class

    ''' <summary>
    ''' Puts the ticcmd stand-in on PATH, with fresh controllers (a state folder of their own).
    ''' </summary>
    Private Shared Sub subUseTicCmdStandIn()
        ' Putting the stubs ticcmd folder first on PATH makes a launch of ticcmd by name find it
        ' before any other. The StartsWith check keeps repeated calls from adding it again. The
        ' separator is ':', the Unix form of PATH.
        Dim strTic As String = ftnStubFolder("ticcmd")
        Dim strPath As String = Environment.GetEnvironmentVariable("PATH")
        If Not strPath.StartsWith(strTic & ":") Then Environment.SetEnvironmentVariable("PATH", strTic & ":" & strPath)
        ' Each call gets a new GUID-named folder, so the controllers read through TICCMD_STATE_DIR
        ' start from fresh state in every test that calls this.
        Dim strState As String = Path.Combine(Path.GetTempPath(), "TorreRio.Tests.ticcmd." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strState)
        Environment.SetEnvironmentVariable("TICCMD_STATE_DIR", strState)
    End Sub

    ''' <summary>
    ''' Starts the RCC stand-in on the given world file text and waits until it takes connections.
    ''' </summary>
    Private Shared Function ftnStartEr1(strWorld As String) As Process
        ' The world text goes to a uniquely named temp file whose path is er1's only argument.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "TorreRio.Tests.world." & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(strFile, strWorld)
        ' Redirection needs UseShellExecute off. BeginOutputReadLine then drains stdout
        ' asynchronously, so the child never blocks on a full output pipe.
        Dim procEr1 As Process = Process.Start(New ProcessStartInfo(Path.Combine(ftnStubFolder("RccServer"), "er1"), strFile) With {
                                               .UseShellExecute = False, .RedirectStandardOutput = True})
        procEr1.BeginOutputReadLine()
        Dim dtEnd As DateTime = Now.AddSeconds(20)
        Do
            Try
                Using tcpProbe As New TcpClient("127.0.0.1", 9000)
                End Using
                Return procEr1
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Loop While Now < dtEnd And Not procEr1.HasExited
        Throw New TimeoutException("er1 stand-in did not start")
    End Function

    ''' <summary>
    ''' Kills er1 only if it is still running, then waits up to 5 s for it to end. The result of the
    ''' wait is not checked.
    ''' </summary>
    Private Shared Sub subStopEr1(procEr1 As Process)
        If Not procEr1.HasExited Then procEr1.Kill()
        procEr1.WaitForExit(5000)
    End Sub

    <Fact>
    Public Sub GBot825_ConnectsDrivesToDestinationAndReadsPoseBack()
        ' Must run before ftnGBotComsConfig, which is what launches ticcmd.
        subUseTicCmdStandIn()
        ' A localizing sensor must be up to drive: the RCC, with no landmark in view.
        Dim procEr1 As Process = ftnStartEr1("camera fov 60 width 640 height 480 offset -2" & vbLf & "pose 60 90 0" & vbLf)
        ' The Finally stops er1 before the Using restores the globals, even when an assertion
        ' fails.
        Using stsSaved As New SavedState()
            Try
                UiThread.Run(Sub()
                                 ' As the menu selects it.
                                 boolGBotSelected = True
                                 ' The connection result goes into boolBotConnected, as the robot
                                 ' menu stores it. subRecalculateVariables then runs with the GBot
                                 ' selected.
                                 boolBotConnected = modIF_GBot825.ftnGBotComsConfig()
                                 subRecalculateVariables()
                                 ' As the settings enable it; the drive itself starts the RCC.
                                 boolEnableRcc = True
                                 ' Forcing the link down means the drive itself has to start the
                                 ' RCC.
                                 booRccConnected = False
                                 sngLocalizationTime = 2
                                 ' Starts at 60, 90 facing 0 with an uncertainty of 3 in X, Y and
                                 ' heading. The destination at 84, 90 is 24 in straight ahead.
                                 tbpBotPose = New typeBotPose With {.Location = New typeMapCoordinate With {.X = 60, .Y = 90}, .Orientation = 0}
                                 tbpBotPose.LocationUncertainty.X = 3 : tbpBotPose.LocationUncertainty.Y = 3 : tbpBotPose.OrientationUncertainty = 3
                                 tbpDestination = New typeBotPose With {.Location = New typeMapCoordinate With {.X = 84, .Y = 90}, .Orientation = 999}
                             End Sub)
                ' Read on the test thread after Run has returned, so the UI-thread work above has
                ' finished.
                Assert.True(boolBotConnected)
                Assert.Equal("00330001", strGBot825SNL.Trim())
                Assert.Equal("00330002", strGBot825SNR.Trim())

                ' A move from rest ends when the background monitor sees the robot stopped.
                UiThread.Run(Function() ftnDriveToUserChosenDestination())

                UiThread.Run(Sub()
                                 ' The "pose" reply is split on spaces into "OK", x, y and
                                 ' heading. X must lie in 78–90 around the 84 target, Y within 3
                                 ' of 90, and the heading within 5 degrees of 0 once
                                 ' ftnConvertTo180 has been applied.
                                 Dim strPose() As String = ftnSendCommand("pose").Split(" "c)
                                 Assert.Equal("OK", strPose(0))
                                 Assert.InRange(Val(strPose(1)), 78, 90)
                                 Assert.InRange(Val(strPose(2)), 87, 93)
                                 Assert.InRange(Math.Abs(ftnConvertTo180(CSng(Val(strPose(3))))), 0, 5)
                                 ' Once the drive has returned, the controller must report it is
                                 ' not moving, and the battery reading must be "12.0".
                                 Assert.Equal("False", ftnSendCommand("moving"))
                                 Assert.Equal("12.0", ftnSendCommand("battery").Trim())
                                 ' The program's own tbpBotPose must also lie in the 78–90 band,
                                 ' so the pose was read back into the program and not only held by
                                 ' the controller.
                                 Assert.InRange(tbpBotPose.Location.X, 78, 90)
                             End Sub)

                ' A right and a left turn of the same angle turn the wheels by the same steps, the opposite way.
                Dim lstSteps As New List(Of Double)
                ' Each turn is sent raw in TURN mode. The 1 s sleep lets the move begin before
                ' ftnMoving is polled, so the poll does not see "not moving" before the turn has
                ' started.
                For Each strDegrees In {"90", "-90"}
                    UiThread.Run(Sub()
                                     tomTypeOfMovePlanned = TypeOfMove.TURN
                                     ftnSendCommand("move " & strDegrees)
                                 End Sub)
                    Thread.Sleep(1000)
                    Assert.True(UiThread.WaitFor(Function() Not modIF_GBot825.ftnMoving(True), 20000))
                    lstSteps.Add(UiThread.Run(Function() Val(modIF_GBot825.ftnReadParameter("Currentposition", True))))
                Next
                ' The two step readings must cancel to within 1% of the first. For example, 1000
                ' and -995 sum to 5, which is inside ±10.
                Assert.InRange(lstSteps(0) + lstSteps(1), -0.01 * Math.Abs(lstSteps(0)), 0.01 * Math.Abs(lstSteps(0)))
            Finally
                subStopEr1(procEr1)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Rcc_LocalizeUsesTheLandmarksItReports_CloseRccStopsIt()
        ' The robot stands at 100, 90 facing right; landmark LM1 is 100 in ahead of it.
        Dim procEr1 As Process = ftnStartEr1("camera fov 60 width 640 height 480 offset -2" & vbLf & "pose 100 90 0" & vbLf & "object LM1 200 90 0 180" & vbLf)
        Using stsSaved As New SavedState()
            Try
                UiThread.Run(Sub()
                                 boolEnableRcc = True
                                 ' With boolEnableRcc on, ftnStartRcc must report success.
                                 Assert.True(ftnStartRcc())
                                 sngLocalizationTime = 4
                                 ' Set to the 640 by 480 width and height given in the world file.
                                 ticCameraResolution = New typeImageCoordinate With {.X = 640, .Y = 480}
                                 ' Slot 0 carries the same name and map position as the world's
                                 ' LM1, so the landmark the RCC reports can be matched by name.
                                 ' The valid region 0,0–240,180 covers both the true position and
                                 ' the guess used below.
                                 tlmLandMarkArray(0) = New typeLandMark With {.LandMarkName = "LM1", .LandMarkLocation = New typeMapCoordinate With {.X = 200, .Y = 90},
                                                                              .LandMarkValidRegion = New Rectangle(0, 0, 240, 180)}
                             End Sub)
                ' The client connects again a few seconds after an earlier er1 went away.
                Assert.True(UiThread.WaitFor(Function() ftnRcc_Communicate("clear", "OK", 1000).Contains("OK"), 20000), "RCC link")
                UiThread.Run(Sub()
                                 ' The guess is 8 in ahead of the true X and 4 degrees off, with
                                 ' an uncertainty of 12. X <= 104 then means localization moved
                                 ' the estimate at least halfway back from 108 toward 100.
                                 Dim tbpGuess As New typeBotPose With {.Location = New typeMapCoordinate With {.X = 108, .Y = 90}, .Orientation = 4}
                                 tbpGuess.LocationUncertainty.X = 12 : tbpGuess.LocationUncertainty.Y = 12 : tbpGuess.OrientationUncertainty = 12
                                 tbpBotPose = tbpGuess
                                 Dim boolGood As Boolean
                                 Dim tbpPose As typeBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolGood)
                                 Assert.True(boolGood)
                                 Assert.True(tbpPose.Location.X <= 104, "X = " & tbpPose.Location.X)
                                 Assert.InRange(tbpPose.Location.Y, 87, 93)
                                 ' A positive LandMarkValid shows the landmark was used in this
                                 ' localization.
                                 Assert.True(tlmLandMarkArray(0).LandMarkValid > 0)

                                 ' subCloseRcc must clear booRccConnected here. The assertion
                                 ' after this Run checks that it also makes er1 exit within 5 s.
                                 frmTorreRioTop.frmMain.subCloseRcc()
                                 Assert.False(booRccConnected)
                             End Sub)
                Assert.True(procEr1.WaitForExit(5000), "er1 stopped")
            Finally
                subStopEr1(procEr1)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' RCC replies reach the reader whole: one sent after the reader's first wait has run out, and one
    ''' sent in two pieces (here the service is the test's own listener on the RCC port).
    ''' </summary>
    <Fact>
    Public Sub Rcc_LateAndSplitRepliesReachTheReaderWhole()
        ' The test binds port 9000 itself, so it is the server the RCC client connects to, and no
        ' er1 runs.
        Dim tlsService As New TcpListener(Net.IPAddress.Loopback, 9000)
        tlsService.Start()
        Using stsSaved As New SavedState()
            Try
                ' Turning RCC on is enough for the client to connect, which is why the test then
                ' waits on the accept.
                UiThread.Run(Sub() boolEnableRcc = True)
                Dim tskAccept = tlsService.AcceptTcpClientAsync()
                Assert.True(tskAccept.Wait(20000), "RCC link")
                Using tcpLink As TcpClient = tskAccept.Result
                    Dim nsLink As NetworkStream = tcpLink.GetStream()
                    ' With ASCII each character is one byte, so strText.Length is also the byte
                    ' count.
                    Dim subWrite = Sub(strText As String) nsLink.Write(Text.Encoding.ASCII.GetBytes(strText), 0, strText.Length)
                    ' For each request line, answers the first after 400 ms, past the reader's
                    ' first wait. It answers the second in two writes 300 ms apart, and only the
                    ' second of these ends the line.
                    Dim thService As New Thread(Sub()
                                                    Dim srLink As New StreamReader(nsLink, Text.Encoding.ASCII)
                                                    srLink.ReadLine()
                                                    Thread.Sleep(400)
                                                    subWrite("late reply" & vbCrLf)
                                                    srLink.ReadLine()
                                                    subWrite("first part")
                                                    Thread.Sleep(300)
                                                    subWrite("second part" & vbCrLf)
                                                End Sub) With {.IsBackground = True}
                    thService.Start()
                    ' Waits for classRccClient.Connected, so the first request does not race the
                    ' connection.
                    Assert.True(UiThread.WaitFor(Function() classRccClient.Connected, 10000))
                    Assert.Contains("late reply", UiThread.Run(Function() ftnRcc_Communicate("late", "reply", 2000)))
                    Dim strSplit As String = UiThread.Run(Function() ftnRcc_Communicate("split", "second", 2000))
                    Assert.Contains("second part", strSplit)
                    ' IndexOf equals LastIndexOf only when "first" occurs at most once, so the
                    ' first piece is not repeated when the two writes are joined.
                    Assert.Equal(strSplit.IndexOf("first"), strSplit.LastIndexOf("first"))
                End Using
            Finally
                ' Stopping the listener frees port 9000 for the other tests.
                tlsService.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ER1_SelectedWithNoDeviceReportsNotConnected()
        Using stsSaved As New SavedState()
            UiThread.Run(Sub()
                             boolER1Selected = True
                             Assert.False(modIF_ER1.ftnER1_ComsConfig())
                             Assert.False(boolBotConnected)
                             Assert.Equal("ER1 not Connected.", strStatusDriving)
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Hero_SelectedWithNoDeviceReportsNotDetectedAndGoesOn()
        Using stsSaved As New SavedState()
            Dim boolReturned As Boolean = False
            UiThread.Run(Sub() boolHeroSelected = True)
            ' BeginInvoke queues the call and returns at once. UiThread.Run would block here until
            ' the modal boxes closed, but it is this loop that closes them.
            frmTorreRioTop.frmMain.BeginInvoke(Sub()
                                                   modIF_Hero.ftnHeroComsConfig()
                                                   boolReturned = True
                                               End Sub)
            ' Its failure messages are modal message boxes: read each and press OK, as a user would.
            Dim lstMessages As New List(Of String)
            Dim dtEnd As DateTime = Now.AddSeconds(30)
            ' Every 100 ms, collects the text of each open MessageBoxForm and closes it on the UI
            ' thread. This goes on until the configuration returns or 30 s pass.
            Do Until UiThread.Run(Function() boolReturned) Or Now > dtEnd
                UiThread.Run(Sub()
                                 For Each frmBox In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                     lstMessages.Add(ftnAllText(frmBox))
                                     frmBox.Close()
                                 Next
                             End Sub)
                Thread.Sleep(100)
            Loop
            Assert.True(boolReturned)
            Assert.False(boolBotConnected)
            ' Only the last box is checked, against any of the three failure texts.
            Assert.Matches("not detected|Invalid Bot Com Port|Download Failed", lstMessages.Last())
        End Using
    End Sub

    ''' <summary>
    ''' The text a message box shows (Mono's message box draws it from a field of its own).
    ''' </summary>
    Private Shared Function ftnAllText(frmBox As Form) As String
        ' Joins every private instance string field of the box. Fields other than the message are
        ' included too, so callers only match or search the result.
        Return String.Join(" ", frmBox.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                           Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(frmBox))))
    End Function

    <Fact>
    Public Sub Scanner_NoKinectNoUrgReportsNoScannerAndKinectThreadGoesOn()
        Using stsSaved As New SavedState()
            UiThread.Run(Sub()
                             ' Kinect first (WMI is not implemented under Mono: no Kinect), then the URG.
                             Assert.False(ftnStartScannerAndRcc())
                             Assert.False(boolKinectConnected)
                             Assert.False(boolURGConnected)
                             Assert.True(boolStop)
                             ' A short URG reply decodes to every range that the URG reader indexes (up to 661).
                             Assert.True(classGetScanVectors.ftnDecodeStr("").Count > 661)
                         End Sub)
            ' The queue is locked while it is enumerated, so no entry can be added part-way
            ' through the check.
            SyncLock queueLogEntries.SyncRoot
                Assert.DoesNotContain(queueLogEntries.Cast(Of Object)(), Function(o) CStr(o).Contains("EXCEPTION in subGetKinectScanVectors"))
            End SyncLock
        End Using
    End Sub

End Class
