Imports System.Reflection
Imports System.Threading

''' <summary>
''' The main window's menus, pictures, map and status line, used through the form's own handlers
''' on the UI thread, with simulated movement on.
''' </summary>
Public Class MainWindowTests

    Private ReadOnly Property frmMain As frmTorreRioTop
        Get
            Return frmTorreRioTop.frmMain
        End Get
    End Property

    ''' <summary>
    ''' Clicks a menu item, picture or the map as the mouse does (hidden menu items included).
    ''' </summary>
    Private Sub subClick(objTarget As Object, Optional intX As Integer = 0, Optional intY As Integer = 0)
        ' Calls the protected OnClick or OnMouseClick by reflection, so handlers run even for
        ' hidden menu items. Only the map gets mouse arguments with coordinates; for every other
        ' target intX and intY are ignored.
        Dim strOn As String = If(TypeOf objTarget Is PictureBox AndAlso objTarget Is frmMain.myMap, "OnMouseClick", "OnClick")
        Dim objArgs As EventArgs = If(strOn = "OnClick", EventArgs.Empty, New MouseEventArgs(MouseButtons.Left, 1, intX, intY, 0))
        objTarget.GetType().GetMethod(strOn, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(objTarget, {objArgs})
    End Sub

    ''' <summary>
    ''' Runs a handler that opens a modal InputBox or MsgBox, answers it (types strAnswer when it
    ''' has a text box) and returns the dialog's text.
    ''' </summary>
    Private Function ftnAnswerDialog(actHandler As Action, Optional strAnswer As String = Nothing) As String
        ' Open forms are listed first, so the dialog can be told apart as the new visible modal
        ' form. The handler runs on a Task, so the test thread is left free to poll and answer
        ' while the UI thread sits in the dialog.
        Dim frmBefore As Form() = UiThread.Run(Function() Application.OpenForms.Cast(Of Form).ToArray())
        Dim tskHandler As Task = Task.Run(Sub() UiThread.Run(actHandler))
        Dim frmDialog As Form = Nothing
        Assert.True(UiThread.WaitFor(Function()
                                         frmDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) Not frmBefore.Contains(f) And f.Visible And f.Modal)
                                         Return frmDialog IsNot Nothing
                                     End Function, 10000), "no dialog")
        Dim strText As String = UiThread.Run(Function()
                                                 Dim ctlAll As New List(Of Control)
                                                 ' Walks every nested control of the dialog with a
                                                 ' stack, depth first.
                                                 Dim stkControls As New Stack(Of Control)({frmDialog})
                                                 Do While stkControls.Count > 0
                                                     Dim ctl As Control = stkControls.Pop()
                                                     ctlAll.Add(ctl)
                                                     For Each ctlChild As Control In ctl.Controls : stkControls.Push(ctlChild) : Next
                                                 Loop
                                                 Dim txtBox As TextBox = ctlAll.OfType(Of TextBox).FirstOrDefault()
                                                 ' The first text box found gets the answer, and only
                                                 ' when both the box and an answer exist.
                                                 If txtBox IsNot Nothing And strAnswer IsNot Nothing Then txtBox.Text = strAnswer
                                                 Dim strShown As String = String.Join(vbLf, ctlAll.Select(Function(c) c.Text))
                                                 ' Mono's message box paints its text: it is in a field.
                                                 Dim fiText As FieldInfo = frmDialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                                 If fiText IsNot Nothing Then strShown &= vbLf & CStr(fiText.GetValue(frmDialog))
                                                 ' Setting DialogResult closes the modal dialog. The
                                                 ' handler then returns, and it must do so within 10
                                                 ' s.
                                                 frmDialog.DialogResult = DialogResult.OK
                                                 Return strShown
                                             End Function)
        Assert.True(tskHandler.Wait(10000), "handler did not return")
        Return strText
    End Function

    ''' <summary>
    ''' Runs a body with simulated movement on and the bot still at a known free place, then
    ''' puts back what drives change.
    ''' </summary>
    Private Sub subWithSimulatedBot(actBody As Action)
        UiThread.EnsureStarted()
        ' Pose, simulated-movement flag and velocity are saved on the UI thread and restored in
        ' the Finally.
        Dim tbpSaved As typeBotPose = UiThread.Run(Function() tbpBotPose)
        Dim boolSimulatedSaved As Boolean = UiThread.Run(Function() boolSimulatedMovement)
        Dim sngVelocitySaved As Single = UiThread.Run(Function() sngBotLinearVelocity_cmps)
        UiThread.Run(Sub()
                         boolSimulatedMovement = True
                         ' Current and maximum speed are both set to 100 cm/s. The bot starts at
                         ' 60, 90 facing 0 with an uncertainty of 2.
                         sngBotLinearVelocity_cmps = 100
                         sngBotLinearVelocityMax_cmps = 100
                         tbpBotPose = ftnConvertToPose(60, 90, 0)
                         tbpBotPose.LocationUncertainty = ftnConvertToTMC(2, 2)
                     End Sub)
        Try
            actBody()
        Finally
            UiThread.Run(Sub()
                             ' Sets stop, clears pause, then waits for any drive to end before the
                             ' pose is restored, so a running drive cannot overwrite the restored
                             ' pose.
                             boolStop = True
                             boolPause = False
                         End Sub)
            UiThread.WaitFor(Function() Not boolDrivingToDestination)
            UiThread.Run(Sub()
                             tbpBotPose = tbpSaved
                             boolSimulatedMovement = boolSimulatedSaved
                             sngBotLinearVelocity_cmps = sngVelocitySaved
                             ' The maximum is set back to the saved current velocity.
                             sngBotLinearVelocityMax_cmps = sngVelocitySaved
                             ' Stop is cleared last, after the drive has ended.
                             boolStop = False
                         End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub Settings_SavedChangedAndLoadedBackWithTheirMenuMarks()
        UiThread.EnsureStarted()
        Dim boolSaved As Boolean = UiThread.Run(Function() boolMute)
        Try
            UiThread.Run(Sub()
                             ' Toggle and save, then toggle back. Loading must then bring back the
                             ' toggled value, in both the flag and the menu mark.
                             subClick(frmMain.mnuMute)
                             frmMain.mnuSaveSettings_Click(Nothing, EventArgs.Empty)
                             subClick(frmMain.mnuMute)
                             Assert.True(boolSettingsChanged)
                             Assert.Equal(boolSaved, boolMute)
                             subClick(frmMain.mnuLoadSettings)
                             Assert.Equal(Not boolSaved, boolMute)
                             Assert.Equal(Not boolSaved, frmMain.mnuMute.Checked)
                         End Sub)
        Finally
            UiThread.Run(Sub()
                             ' Toggles back only when needed, then saves, so the file again holds
                             ' the mute value the test started with.
                             If boolMute <> boolSaved Then subClick(frmMain.mnuMute)
                             frmMain.mnuSaveSettings_Click(Nothing, EventArgs.Empty)
                         End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub Options_ToggleTheirFlagAndMark()
        UiThread.EnsureStarted()
        UiThread.Run(Sub()
                         ' Maps each option menu to the flag it drives. Guard mode counts as on
                         ' only when both the guard and the object-detection flags are set.
                         Dim dicOptions As New Dictionary(Of ToolStripMenuItem, Func(Of Boolean)) From {
                             {frmMain.mnuSimulatedMovement, Function() boolSimulatedMovement},
                             {frmMain.mnuLogFileEnable, Function() boolLogFileEnable},
                             {frmMain.mnuEnableBumperSwitches, Function() boolEnableBumperSwitches_ER1},
                             {frmMain.mnuGuardMode, Function() boolGuardMode And boolDetectObjectMode},
                             {frmMain.mnuTiltDetect, Function() boolTiltDetectEnable},
                             {frmMain.mnuSwapWheels, Function() boolSwapWheels},
                             {frmMain.mnuCarpetCompensation, Function() boolCarpetCompensation}}
                         For Each kvOption In dicOptions
                             Dim boolBefore As Boolean = kvOption.Value.Invoke()
                             ' Each option is clicked twice: the first click must flip the flag
                             ' and the check mark, and the second must bring the flag back.
                             subClick(kvOption.Key)
                             Assert.Equal(Not boolBefore, kvOption.Value.Invoke())
                             Assert.Equal(Not boolBefore, kvOption.Key.Checked)
                             subClick(kvOption.Key)
                             Assert.Equal(boolBefore, kvOption.Value.Invoke())
                         Next
                     End Sub)
    End Sub

    <Fact>
    Public Sub NewLogFile_StartsAnotherFileThatGetsTheLines()
        UiThread.EnsureStarted()
        ' The old log file name is kept to show the menu switched to a different file.
        Dim strOld As String = frmDebug.strLogFileName
        UiThread.Run(Sub()
                         boolLogFileEnable = True
                         subClick(frmMain.mnuNewLog)
                     End Sub)
        Assert.NotEqual(strOld, frmDebug.strLogFileName)
        ' Called from the test thread; the line must be in the new file at once.
        frmDebug.subWriteLogs("after new log")
        Assert.Contains("after new log", File.ReadAllText(frmDebug.strLogFileName))
    End Sub

    <Fact>
    Public Sub EditMap_ClicksPaintMapPixelsThatTheSavedMapKeeps()
        UiThread.EnsureStarted()
        ' The process id keeps the file name apart from other test runs.
        Dim strSaved As String = Path.Combine(Path.GetTempPath(), "TorreRio.Tests.EditedMap." & Process.GetCurrentProcess().Id & ".bmp")
        UiThread.Run(Sub()
                         frmMain.ColorDialog1.Color = Color.Black
                         ' Edit mode is checked directly, so the map click paints at 100, 50 in
                         ' black. The edit-map menu click then leaves edit mode, after which that
                         ' cell must be occupied or at zero wall distance.
                         frmMain.mnuEditMap.Checked = True
                         subClick(frmMain.myMap, CInt(100 * sngZoom), CInt(50 * sngZoom))
                         subClick(frmMain.mnuEditMap)
                         Assert.False(frmMain.mnuEditMap.Checked)
                         Assert.True(boolOccupiedCell(intBestParticle, 100, 50) Or intDistanceFromWallSquaredArray_i2(intBestParticle, 100, 50) = 0)
                         bmpMap.Save(strSaved, Imaging.ImageFormat.Bmp)
                         ' Reopening the default map leaves later tests with the map unedited.
                         subOpenMap(frmTorreRioTop.strDefaultMapFile)
                     End Sub)
        Using bmpEdited As New Bitmap(strSaved)
            ' Green is 0 at the clicked pixel and 255 at its right neighbour, so the click painted
            ' that pixel and not the one beside it.
            Assert.Equal(0, bmpEdited.GetPixel(100, 50).G)
            Assert.Equal(255, bmpEdited.GetPixel(101, 50).G)
        End Using
    End Sub

    <Fact>
    Public Sub PlaceBotThenDestination_DrivesThereWithTheStatusLineFollowing()
        subWithSimulatedBot(Sub()
                                UiThread.Run(Sub()
                                                 ' picBot, then a map click, places the bot at 50,
                                                 ' 100. picDestination, then a map click at 120, 100,
                                                 ' starts the drive.
                                                 subClick(frmMain.picBot)
                                                 subClick(frmMain.myMap, CInt(50 * sngZoom), CInt(100 * sngZoom))
                                                 Assert.Equal(ftnConvertToTMC(50, 100), tbpBotPose.Location)
                                                 subClick(frmMain.picDestination)
                                                 subClick(frmMain.myMap, CInt(120 * sngZoom), CInt(100 * sngZoom))
                                             End Sub)
                                Assert.True(UiThread.WaitFor(Function() boolDrivingToDestination))
                                ' The status line must show strStatusDriving once that text is
                                ' non-empty.
                                Assert.True(UiThread.WaitFor(Function() frmMain.StatusDriving.Text.Contains(strStatusDriving) And strStatusDriving <> ""))
                                ' Within 30 s the bot must be less than 10 from 120, 100, and the
                                ' status must end in "Finished Driving ".
                                Assert.True(UiThread.WaitFor(Function() ftnDistanceBetweenLocations_i(tbpBotPose.Location, ftnConvertToTMC(120, 100)) < 10 And
                                                                 strStatusDriving.EndsWith("Finished Driving "), 30000))
                            End Sub)
    End Sub

    <Fact>
    Public Sub PauseAndStop_ActOnADrive()
        subWithSimulatedBot(Sub()
                                UiThread.Run(Sub()
                                                 subClick(frmMain.picDestination)
                                                 ' The destination at 180, 90 is 120 in ahead of the
                                                 ' start, so a stopped drive ends with X below 170.
                                                 subClick(frmMain.myMap, CInt(180 * sngZoom), CInt(90 * sngZoom))
                                             End Sub)
                                Assert.True(UiThread.WaitFor(Function() boolDrivingToDestination))
                                UiThread.Run(Sub() subClick(frmMain.picPause))
                                Assert.True(UiThread.Run(Function() boolPause))
                                UiThread.Run(Sub() subClick(frmMain.picPause))
                                Assert.False(UiThread.Run(Function() boolPause))
                                UiThread.Run(Sub() subClick(frmMain.picStop))
                                Assert.True(UiThread.Run(Function() boolStop And Not boolDrivingToDestination))
                                ' The drive ends (stopped short); a drive left running would go on when stop is cleared.
                                Assert.True(UiThread.WaitFor(Function() strStatusDriving.EndsWith("Finished Driving ") And tbpBotPose.Location.X < 170))
                            End Sub)
    End Sub

    <Fact>
    Public Sub OrientationBox_TurnsTheBot()
        subWithSimulatedBot(Sub()
                                UiThread.Run(Sub()
                                                 ' The box is focused before its value changes, as
                                                 ' when a user types in it. The heading must follow
                                                 ' within the same UI-thread call.
                                                 frmMain.Activate()
                                                 frmMain.updnOrientation.Focus()
                                                 frmMain.updnOrientation.Value = 135
                                                 Assert.Equal(135.0!, tbpBotPose.Orientation)
                                             End Sub)
                            End Sub)
    End Sub

    <Fact>
    Public Sub ArrowKey_DrivesTheBotThroughManualControl()
        subWithSimulatedBot(Sub()
                                UiThread.Run(Sub()
                                                 ' Form's protected OnKeyDown and OnKeyUp are called
                                                 ' with Up, a key press and release. X must then grow
                                                 ' past its start of 60.
                                                 Dim miKey = GetType(Form).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic)
                                                 miKey.Invoke(frmMain, {New KeyEventArgs(Keys.Up)})
                                                 GetType(Form).GetMethod("OnKeyUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frmMain, {New KeyEventArgs(Keys.Up)})
                                             End Sub)
                                Assert.True(UiThread.WaitFor(Function() tbpBotPose.Location.X > 60))
                            End Sub)
    End Sub

    <Fact>
    Public Sub HelpAndAbout_ShowTheCommandsAndTheVersion()
        UiThread.EnsureStarted()
        Assert.Contains("get status", ftnAnswerDialog(Sub() subClick(frmMain.mnuHelpContents)))
        Dim strAbout As String = ftnAnswerDialog(Sub() subClick(frmMain.mnuAbout))
        Assert.Contains("Version " & My.MyProject.Application.Info.Version.ToString(3), strAbout)
        Assert.Contains(My.MyProject.Application.Info.Copyright, strAbout)
    End Sub

    <Fact>
    Public Sub BotSelect_SelectsExactlyOneRobotAndConnectsIt()
        subWithSimulatedBot(Sub()
                                Try
                                    ' The menu items are fetched on the UI thread. After each
                                    ' click exactly that robot's flag and check mark must be set,
                                    ' and the status must match the connection result.
                                    For Each mnuBot In UiThread.Run(Function() {frmMain.mnuER1, frmMain.mnuHero, frmMain.mnuGBot825, frmMain.mnuAnkiVector})
                                        UiThread.Run(Sub()
                                                         subClick(mnuBot)
                                                         Assert.Equal({mnuBot Is frmMain.mnuER1, mnuBot Is frmMain.mnuHero, mnuBot Is frmMain.mnuGBot825, mnuBot Is frmMain.mnuAnkiVector},
                                                                      {boolER1Selected, boolHeroSelected, boolGBotSelected, boolVectorSelected})
                                                         Assert.Equal(1, {frmMain.mnuER1, frmMain.mnuHero, frmMain.mnuGBot825, frmMain.mnuAnkiVector}.Count(Function(m) m.Checked))
                                                         Assert.Equal(If(boolBotConnected, "Bot connected.", "Bot not connected."), strStatusDriving)
                                                     End Sub)
                                    Next
                                    ' A simulated Vector counts as connected.
                                    Assert.True(UiThread.Run(Function() boolBotConnected))
                                Finally
                                    UiThread.Run(Sub()
                                                     boolER1Selected = False : boolHeroSelected = False : boolGBotSelected = False : boolVectorSelected = False
                                                     boolBotConnected = False
                                                     ' Clears every selection, then reloads the settings
                                                     ' to bring back the saved choice.
                                                     frmMain.mnuLoadSettings_Click(Nothing, EventArgs.Empty)
                                                 End Sub)
                                End Try
                            End Sub)
    End Sub

    <Fact>
    Public Sub BotDiameter_IsShownTakenAndSaved_WrongEntryChangesNothing()
        UiThread.EnsureStarted()
        Dim sngSaved As Single = UiThread.Run(Function() sngBotDiameter_i)
        Try
            ' The dialog must show the current diameter, and 17 is typed in. With an sngZoom of 2,
            ' intBotRadiusZoom becomes CInt(17 / 2 * 2) = 17.
            Assert.Contains(CStr(sngSaved), ftnAnswerDialog(Sub() subClick(frmMain.mnuBotDiameter), "17"))
            UiThread.Run(Sub()
                             Assert.Equal(17.0!, sngBotDiameter_i)
                             Assert.Equal(CInt(17 / 2 * sngZoom), intBotRadiusZoom)
                             frmMain.mnuSaveSettings_Click(Nothing, EventArgs.Empty)
                         End Sub)
            ' The saved file holds the new diameter in its xml_sngBotDiameter element.
            Assert.Equal("17", XDocument.Load(frmTorreRioTop.strDefaultSettingsFile).Root.Element("xml_sngBotDiameter").Value)
            ' An empty or non-numeric entry must leave the diameter at 17.
            For Each strWrong In {"", "abc"}
                ftnAnswerDialog(Sub() subClick(frmMain.mnuBotDiameter), strWrong)
                Assert.Equal(17.0!, UiThread.Run(Function() sngBotDiameter_i))
            Next
        Finally
            UiThread.Run(Sub()
                             sngBotDiameter_i = sngSaved
                             subRecalculateVariables()
                             ' Recalculating and rebuilding the map arrays with the original
                             ' diameter undoes what the change to 17 derived.
                             subConvertMapToArrays(intBestParticle)
                             frmMain.mnuSaveSettings_Click(Nothing, EventArgs.Empty)
                         End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub ConfigureAndToolsWindows_OpenFromTheirMenus()
        UiThread.EnsureStarted()
        UiThread.Run(Sub()
                         Dim dicWindows As New Dictionary(Of ToolStripMenuItem, Func(Of Form)) From {
                             {frmMain.mnuDockConfigure, Function() My.MyProject.Forms.frmDock},
                             {frmMain.mnuScannerConfigure, Function() My.MyProject.Forms.classScanner},
                             {frmMain.mnuBotPose, Function() My.MyProject.Forms.frmPose},
                             {frmMain.mnuLandmarkSetup, Function() My.MyProject.Forms.frmLandMarkEdit},
                             {frmMain.mnuObjects, Function() My.MyProject.Forms.frmObjects},
                             {frmMain.mnuDistanceCompensation, Function() My.MyProject.Forms.frmDistanceComp},
                             {frmMain.mnuViewDebug, Function() My.MyProject.Forms.frmDebug},
                             {frmMain.mnuFind, Function() My.MyProject.Forms.frmFind}}
                         For Each kvWindow In dicWindows
                             subClick(kvWindow.Key)
                             Assert.True(kvWindow.Value.Invoke().Visible, kvWindow.Key.Text)
                             kvWindow.Value.Invoke().Hide()
                         Next
                         ' A negative heading shows as its 0-360 value; a comma culture keeps the dock's decimal trigger.
                         Dim tbpSaved = tbpBotPose, sngTriggerSaved = sngDockTriggerBot, culSaved = Threading.Thread.CurrentThread.CurrentCulture
                         Try
                             tbpBotPose.Orientation = -90
                             subClick(frmMain.mnuBotPose)
                             ' A heading of -90 must show as 270 in the pose window.
                             Assert.Equal(270D, My.MyProject.Forms.frmPose.updnOrientation.Value)
                             Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                             sngDockTriggerBot = 3.6F
                             ' OnLoad is rerun under de-DE, where the decimal mark is a comma, and
                             ' must leave the 3.6 trigger unchanged.
                             GetType(Form).GetMethod("OnLoad", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(My.MyProject.Forms.frmDock, {EventArgs.Empty})
                             Assert.Equal(3.6F, sngDockTriggerBot)
                         Finally
                             Threading.Thread.CurrentThread.CurrentCulture = culSaved
                             tbpBotPose = tbpSaved
                             sngDockTriggerBot = sngTriggerSaved
                             My.MyProject.Forms.frmPose.Hide()
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub Slam_OpensInSlamModeAndItsForwardButtonMovesTheBot()
        subWithSimulatedBot(Sub()
                                Try
                                    UiThread.Run(Sub()
                                                     subClick(frmMain.mnuSLAM)
                                                     Assert.True(My.MyProject.Forms.frmSlam.Visible And boolSlamMode)
                                                     ' OnMouseDown on the forward button. From 60, 90
                                                     ' heading 0, the bot must reach X = 70.
                                                     GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(
                                                         My.MyProject.Forms.frmSlam.butFWD, {New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)})
                                                 End Sub)
                                    Assert.True(UiThread.WaitFor(Function() tbpBotPose.Location.X = 70))
                                Finally
                                    UiThread.Run(Sub() My.MyProject.Forms.frmSlam.Close())
                                End Try
                                ' Closing the SLAM window must clear SLAM mode.
                                Assert.False(UiThread.Run(Function() boolSlamMode))
                            End Sub)
    End Sub

    <Fact>
    Public Sub ArmHomeButton_BringsTheLoweredArmHome()
        subWithSimulatedBot(Sub()
                                Try
                                    UiThread.Run(Sub()
                                                     subClick(frmMain.mnuArmControl)
                                                     ' The same state the API's "down 50" sets. The arm
                                                     ' must lower its elbow below -5 and clear
                                                     ' boolArmDown once it has handled the request.
                                                     frmArm.intXAPI = 50
                                                     frmArm.boolArmDown = True      ' the API's "down 50"
                                                 End Sub)
                                    Assert.True(UiThread.WaitFor(Function() frmArm.taaArmAngles.sngElbow < -5 And Not frmArm.boolArmDown))
                                    UiThread.Run(Sub() My.MyProject.Forms.frmArm.butHome.PerformClick())
                                    ' Home must bring the shoulder to 111 and the elbow to 0.
                                    Assert.True(UiThread.WaitFor(Function() frmArm.taaArmAngles.sngShoulder = 111 And frmArm.taaArmAngles.sngElbow = 0))
                                Finally
                                    UiThread.Run(Sub() My.MyProject.Forms.frmArm.Close())
                                End Try
                            End Sub)
    End Sub

    <Fact>
    Public Sub Video_OpensCheckedAndUnchecksOnClose()
        UiThread.EnsureStarted()
        UiThread.Run(Sub()
                         ' Opening video checks its menu, and closing the window must uncheck it.
                         subClick(frmMain.mnuVideo)
                         Assert.True(frmMain.mnuVideo.Checked And My.MyProject.Forms.frmVideo.Visible)
                         My.MyProject.Forms.frmVideo.Close()
                         Assert.False(frmMain.mnuVideo.Checked)
                     End Sub)
    End Sub

    <Fact>
    Public Sub Pong_WithoutAConnectedVectorSaysSoAndStaysUnchecked()
        UiThread.EnsureStarted()
        UiThread.Run(Sub()
                         ' With no connected Vector, Pong must stay unchecked and say so in the
                         ' status line.
                         subClick(frmMain.mnuPong)
                         Assert.False(frmMain.mnuPong.Checked)
                         Assert.Equal("Pong needs a connected Vector.", strStatusDriving)
                     End Sub)
    End Sub

End Class
