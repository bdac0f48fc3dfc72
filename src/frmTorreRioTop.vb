Imports System.IO

''' <summary>
''' The main window: the map, the bot on it, the menus and the status line.
''' </summary>
Public Class frmTorreRioTop

    ''' <summary>
    ''' The settings file read at start and written by Save Settings, in the working folder.
    ''' </summary>
    Public Const strDefaultSettingsFile As String = "TorreRio_Settings.xml"
    ''' <summary>
    ''' The map bitmap that Load opens. Like the settings file, it is a bare name, so it is found in
    ''' the current working folder.
    ''' </summary>
    Public Const strDefaultMapFile As String = "TorreRio_Map.bmp"

    Public boolArmTest As Boolean = False
    Public boolArmHorizontal As Boolean = False

    ''' <summary>
    ''' The window that Load actually showed. It stays Nothing until Load has run.
    ''' </summary>
    Private Shared m_frmMain As frmTorreRioTop

    ' VB's default instance (frmTorreRioTop.X) belongs to the thread that uses it: a worker thread
    ' would get a hidden window of its own. The other files reach the one main window through this.
    Public Shared ReadOnly Property frmMain As frmTorreRioTop
        Get
            ' Until Load has stored the shown window, callers get the calling thread's default
            ' instance instead.
            Return If(m_frmMain, My.Forms.frmTorreRioTop)
        End Get
    End Property

    Private Sub frmTorreRioTop_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Stored before anything else in Load, so the connection and the threads started below
        ' reach this window through frmMain.
        m_frmMain = Me
        ' The designer title holds format placeholders that are filled with the major and minor
        ' version. For example, "{0}.{1}" with version 3.2 shows "3.2".
        Me.Text = String.Format(Me.Text, My.Application.Info.Version.Major, My.Application.Info.Version.Minor)
        ' The working folder is logged because the default settings and map files are looked up
        ' there.
        frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & Me.Text & " starting in " & Directory.GetCurrentDirectory)
        ' The handler is called directly. It reads the default settings file, sets the menu ticks
        ' from it, recalculates the derived values, and clears boolSettingsChanged.
        mnuLoadSettings_Click(sender, e)
        subOpenMap(strDefaultMapFile)
        ' Right-click menu for the map. Its localize item shares mnuLocalize_Click.
        myMap.ContextMenuStrip = MapContextMenu
        ' The robot of the settings is connected before the threads start, as they read which one it is.
        If boolER1Selected Or boolHeroSelected Or boolGBotSelected Or boolVectorSelected Then subConnectBot()
        ' After the variables are initialised, as modThreadControl asks.
        subStartThreads()
        ' Both timers start last, so their first ticks find the robot connected and the threads
        ' running.
        timerGUI.Enabled = True
        timerWatchDog.Enabled = True
    End Sub

    ''' <summary>
    ''' Exit, the window's close box and the API's shutdown end here: the settings may be saved
    ''' (asked only when the user closes), every loop ends on boolShutDown, the devices close.
    ''' </summary>
    Private Sub frmTorreRioTop_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Only a user close with unsaved changes asks. The Exit menu qualifies, since Me.Close
            ' reports UserClosing. An API shutdown or quit closes without asking.
            If boolSettingsChanged And e.CloseReason = CloseReason.UserClosing And Not (boolApiShutDown Or boolApiQuit) Then
                ' Yes saves to the default file and goes on closing. No goes on closing without
                ' saving. Cancel keeps the window open.
                Select Case MsgBox("Save the changed settings?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, Me.Text)
                    Case MsgBoxResult.Yes
                        mnuSaveSettings_Click(sender, e)
                    Case MsgBoxResult.Cancel
                        ' Exit Sub skips everything below, so boolShutDown stays False and every
                        ' loop keeps running.
                        e.Cancel = True
                        Exit Sub
                End Select
            End If
            ' Set before anything is closed, so threads, timerWatchDog_Tick and timerGUI's restart
            ' all see it.
            boolShutDown = True
            timerGUI.Enabled = False
            ' The same command mnuBotSelect_Click sends for the previous robot's close routine.
            ftnSendCommand("shutdown")
            ftnUrgClose()
            ftnKinectStop()
            ' The arm, video and Pong windows close their devices in their own FormClosing.
            For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToArray()
                ' This window is skipped, as its own close is already under way.
                If frmOpen IsNot Me Then frmOpen.Close()
            Next
            ' A close inside a wait (a drive, localizing) runs in its DoEvents, which under Mono takes the
            ' quit message of this close: once those waits are left, the quit is posted again, to the
            ' application, as the main window is gone by then.
            AddHandler Application.Idle, Sub()
                                             ' ExitThread ends the UI thread's message loop once
                                             ' MainForm no longer points at the closed window.
                                             My.Application.ApplicationContext.MainForm = Nothing
                                             Application.ExitThread()
                                         End Sub
        Catch ex As Exception
            ' A failure here is only logged. e.Cancel is untouched, so the window still closes.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in frmTorreRioTop_FormClosing :  " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ' Goes through FormClosing with CloseReason.UserClosing, so the save question applies.
        Me.Close()
    End Sub

#Region "File and Options menus"
    Public Sub mnuLoadSettings_Click(sender As Object, e As EventArgs) Handles mnuLoadSettings.Click
        ' Public, because Load calls it to read the default settings at start.
        subLoadSettings(strDefaultSettingsFile)
    End Sub

    Public Sub mnuSaveSettings_Click(sender As Object, e As EventArgs) Handles mnuSaveSettings.Click
        ' Clearing the flag after the save means closing no longer asks.
        SaveSettings(strDefaultSettingsFile)
        boolSettingsChanged = False
    End Sub

    ''' <summary>
    ''' The toolbar's open button shares this. A cancelled dialog leaves the current settings as
    ''' they are.
    ''' </summary>
    Private Sub mnuLoadSettingsFileSelect_Click(sender As Object, e As EventArgs) Handles mnuLoadSettingsFileSelect.Click, OpenToolStripButton.Click
        OpenFD.Filter = "Settings (*.xml)|*.xml|All files (*.*)|*.*"
        If OpenFD.ShowDialog() = DialogResult.OK Then subLoadSettings(OpenFD.FileName)
    End Sub

    Private Sub mnuSaveSettingsFileSelect_Click(sender As Object, e As EventArgs) Handles mnuSaveSettingsFileSelect.Click, SaveToolStripButton.Click
        SaveFileDialog1.Filter = "Settings (*.xml)|*.xml"
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            ' The flag is cleared only when a file was actually chosen and written.
            SaveSettings(SaveFileDialog1.FileName)
            boolSettingsChanged = False
        End If
    End Sub

    ''' <summary>
    ''' Reads a settings file, shows its choices on the menus and recalculates what depends on it.
    ''' </summary>
    Private Sub subLoadSettings(strFileName As String)
        ' LoadSettings sets the global variables; the lines below copy them onto the menu ticks
        ' that the toggle handlers flip.
        LoadSettings(strFileName)
        mnuER1.Checked = boolER1Selected
        mnuHero.Checked = boolHeroSelected
        mnuGBot825.Checked = boolGBotSelected
        mnuAnkiVector.Checked = boolVectorSelected
        mnuSwapWheels.Checked = boolSwapWheels
        mnuCarpetCompensation.Checked = boolCarpetCompensation
        mnuSimulatedMovement.Checked = boolSimulatedMovement
        mnuMute.Checked = boolMute
        mnuLogFileEnable.Checked = boolLogFileEnable
        mnuEnableBumperSwitches.Checked = boolEnableBumperSwitches_ER1
        mnuGuardMode.Checked = boolGuardMode
        mnuTiltDetect.Checked = boolTiltDetectEnable
        ' Values derived from the loaded settings are recomputed before anything uses them.
        subRecalculateVariables()
        ' Cleared last, so a freshly loaded file counts as unchanged and closing won't ask to save
        ' it.
        boolSettingsChanged = False
    End Sub

    Private Sub mnuNewLog_Click(sender As Object, e As EventArgs) Handles mnuNewLog.Click
        ' Starts a new log file.
        frmDebug.subNewLogFile()
    End Sub

    Private Sub mnuOpenMapLog_Click(sender As Object, e As EventArgs) Handles mnuOpenMapLog.Click
        OpenFD.Filter = "Log files (TorreRio_Log_*.txt)|TorreRio_Log_*.txt|All files (*.*)|*.*"
        ' The dialog opens with the current log file preselected.
        OpenFD.FileName = frmDebug.strLogFileName
        If OpenFD.ShowDialog() = DialogResult.OK Then frmDebug.subShowLogFile(OpenFD.FileName)
    End Sub

    Private Sub mnuSimulatedMovement_Click(sender As Object, e As EventArgs) Handles mnuSimulatedMovement.Click
        ' Each toggle here follows one pattern: flip the global, mirror it on the menu tick, and
        ' mark the settings changed for the save question.
        boolSimulatedMovement = Not boolSimulatedMovement
        mnuSimulatedMovement.Checked = boolSimulatedMovement
        boolSettingsChanged = True
    End Sub

    Private Sub mnuMute_Click(sender As Object, e As EventArgs) Handles mnuMute.Click
        boolMute = Not boolMute
        mnuMute.Checked = boolMute
        boolSettingsChanged = True
    End Sub

    Private Sub mnuLogFileEnable_Click(sender As Object, e As EventArgs) Handles mnuLogFileEnable.Click
        boolLogFileEnable = Not boolLogFileEnable
        mnuLogFileEnable.Checked = boolLogFileEnable
        boolSettingsChanged = True
    End Sub

    Private Sub mnuEnableBumperSwitches_Click(sender As Object, e As EventArgs) Handles mnuEnableBumperSwitches.Click
        ' The tick shows boolEnableBumperSwitches_ER1, the flag this toggle flips.
        boolEnableBumperSwitches_ER1 = Not boolEnableBumperSwitches_ER1
        mnuEnableBumperSwitches.Checked = boolEnableBumperSwitches_ER1
        boolSettingsChanged = True
    End Sub

    Private Sub mnuTiltDetect_Click(sender As Object, e As EventArgs) Handles mnuTiltDetect.Click
        boolTiltDetectEnable = Not boolTiltDetectEnable
        mnuTiltDetect.Checked = boolTiltDetectEnable
        boolSettingsChanged = True
    End Sub

    ''' <summary>
    ''' As the API's guard mode toggle: scans and video watch for objects while it is on.
    ''' </summary>
    Private Sub mnuGuardMode_Click(sender As Object, e As EventArgs) Handles mnuGuardMode.Click
        ' Unlike the other toggles, this one does not set boolSettingsChanged.
        boolGuardMode = Not boolGuardMode
        ' Object detection is switched on and off together with guard mode.
        boolDetectObjectMode = boolGuardMode
        mnuGuardMode.Checked = boolGuardMode
        ' timerGUI shows this on the status line at its next tick. It is cleared when guard mode
        ' goes off.
        strStatusDriving = If(boolGuardMode, "Guard Mode", "")
        subSpeak(If(boolGuardMode, "play phrase 'Guard Mode active.'", "play phrase 'Guard Mode disabled.'"))
    End Sub
#End Region

#Region "Map menu, map pictures and status line"
    Private Sub mnuOpenMap_Click(sender As Object, e As EventArgs) Handles mnuOpenMap.Click
        OpenFD.Filter = "Maps (*.bmp)|*.bmp|All files (*.*)|*.*"
        If OpenFD.ShowDialog() = DialogResult.OK Then subOpenMap(OpenFD.FileName)
    End Sub

    Private Sub mnuSaveMap_Click(sender As Object, e As EventArgs) Handles mnuSaveMap.Click
        SaveFileDialog1.Filter = "Maps (*.bmp)|*.bmp"
        ' Saves bmpMap, which holds the pixels painted in edit mode.
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then bmpMap.Save(SaveFileDialog1.FileName, Imaging.ImageFormat.Bmp)
    End Sub

    ''' <summary>
    ''' While checked, map clicks paint map pixels in the colour picked here; unchecking rebuilds
    ''' the map arrays from the edited map.
    ''' </summary>
    Private Sub mnuEditMap_Click(sender As Object, e As EventArgs) Handles mnuEditMap.Click
        ' The tick is flipped first; the branches then act on the new state.
        mnuEditMap.Checked = Not mnuEditMap.Checked
        If mnuEditMap.Checked Then
            ' A cancelled colour dialog unticks the menu again, so map clicks don't paint.
            If ColorDialog1.ShowDialog() <> DialogResult.OK Then mnuEditMap.Checked = False
        Else
            ' Leaving edit mode shows a fresh copy of bmpMap, which wipes what was drawn over the
            ' picture. The map arrays are then rebuilt from the edited bitmap for particle
            ' intBestParticle.
            myMap.Image = CType(bmpMap.Clone, Image)
            subConvertMapToArrays(intBestParticle)
        End If
    End Sub

    ' What the next left click on the map does: place the bot (picBot) or drive there (picDestination).
    Private picMapClickTool As PictureBox

    Private Sub picBot_Click(sender As Object, e As EventArgs) Handles picBot.Click, picDestination.Click
        ' Both pictures share this handler; the one clicked becomes the tool for the next map
        ' click.
        picMapClickTool = CType(sender, PictureBox)
    End Sub

    Private Sub myMap_MouseClick(sender As Object, e As MouseEventArgs) Handles myMap.MouseClick
        Try
            ' Other buttons are left to the map's context menu.
            If e.Button <> MouseButtons.Left Then Exit Sub
            ' Picture coordinates are divided by sngZoom to get map pixels. For example, at zoom 2
            ' a click at (300, 150) becomes (150, 75).
            Dim tmcClick As typeMapCoordinate = ftnConvertToTMC(CInt(e.X / sngZoom), CInt(e.Y / sngZoom))
            ' Checked against the map array limits before it is used as a pixel index below.
            tmcClick = ftnCheckMapArrayLimits(tmcClick)
            If mnuEditMap.Checked Then
                ' Painted both on screen and in bmpMap. The arrays change only when edit mode is
                ' left.
                subDrawMapPixel(tmcClick.X, tmcClick.Y, ColorDialog1.Color)
                bmpMap.SetPixel(tmcClick.X, tmcClick.Y, ColorDialog1.Color)
            ElseIf picMapClickTool Is picBot Then
                ' The particles move by the same offset as the bot, so this runs before tbpBotPose
                ' changes. For example, a bot at (100, 100) moved by a click at (120, 90) shifts
                ' them by (20, -10) with no turn.
                subChangeParticlePose(tmcClick.X - tbpBotPose.Location.X, tmcClick.Y - tbpBotPose.Location.Y, 0)
                tbpBotPose.Location = tmcClick
                ' The starting pose of the current move is reset as well.
                tmiMoveInfo.tbpStartingPose.Location = tmcClick
                frmDebug.subWriteCoordinate(" ************  New Bot Location selected:  ", tmcClick)
            ElseIf picMapClickTool Is picDestination Then
                tbpDestination.Location = tmcClick
                tbpDestination.Orientation = 999
                ' boolStop is cleared so the new drive isn't halted at once. The drive runs on its
                ' own thread, leaving the UI free.
                boolStop = False
                Dim thDriveToDestination As New Threading.Thread(AddressOf ftnDriveToUserChosenDestination)
                thDriveToDestination.Start()
            End If
            ' Each tool works for one click only; the picture must be clicked again for the next
            ' placement.
            picMapClickTool = Nothing
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in myMap_MouseClick :  " & ex.ToString)
        End Try
    End Sub

    Private Sub updnOrientation_ValueChanged(sender As Object, e As EventArgs) Handles updnOrientation.ValueChanged
        ' Only the user's change turns the bot; the timer writes the pose into the unfocused box.
        If updnOrientation.Focused Then
            ' The typed value is brought into range through ftnConvertTo360 before it is used.
            updnOrientation.Value = ftnConvertTo360(CShort(updnOrientation.Value))
            ' The particles turn by the difference between the new heading and the current one,
            ' through ftnConvertTo180. This must run before tbpBotPose.Orientation is overwritten.
            subChangeParticlePose(0, 0, ftnConvertTo180(CShort(updnOrientation.Value) - tbpBotPose.Orientation))
            tbpBotPose.Orientation = CSng(updnOrientation.Value)
            ' The starting pose of the current move gets the same heading.
            tmiMoveInfo.tbpStartingPose.Orientation = CSng(updnOrientation.Value)
            frmDebug.subWriteLogs(" ************  New Bot Orientation selected:  = " & updnOrientation.Value & " Degrees")
        End If
    End Sub

    Private Sub picStop_Click(sender As Object, e As EventArgs) Handles picStop.Click
        ' The stop is sent first. The flags are then cleared so docking, driving and localizing
        ' loops end.
        tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
        boolStop = True
        boolDockMode = False
        boolDrivingToDestination = False
        boolLocalizationInProgress = False
        strStatusDriving = "STOP mode"
        subSpeak("play phrase 'By your command.'")
    End Sub

    Private Sub picPause_Click(sender As Object, e As EventArgs) Handles picPause.Click
        boolPause = Not boolPause
        ' The sunken border shows that pause is on.
        picPause.BorderStyle = If(boolPause, BorderStyle.Fixed3D, BorderStyle.None)
    End Sub

    Private Sub StatusDriving_Click(sender As Object, e As EventArgs) Handles StatusDriving.Click
        ' Clicking the status line asks the robot for its battery.
        ftnSendCommand("battery")
    End Sub

    Private Sub mnuLocalize_Click(sender As Object, e As EventArgs) Handles mnuLocalize.Click, mnuLocalizeContext.Click
        ' Localizing runs on its own thread. Both the main and the context menu items start it.
        Dim thLocalize As New Threading.Thread(AddressOf subLocalizeTop)
        thLocalize.Start()
    End Sub

    ''' <summary>
    ''' Destination whose path was drawn last; a different destination triggers a redraw.
    ''' </summary>
    Private tmcPathDrawn As typeMapCoordinate

    ''' <summary>
    ''' Shows the status texts and redraws the bot; a new drive's path over a fresh map, and the
    ''' last scan and the landmark being edited, are drawn too.
    ''' </summary>
    Private Sub timerGUI_Tick(sender As Object, e As EventArgs) Handles timerGUI.Tick
        ' Stopped while it draws: under Mono a DoEvents wait elsewhere on this thread does not return
        ' while a timer comes due again before its tick is done.
        timerGUI.Stop()
        Try
            ' The three parts come from globals that other code sets.
            StatusDriving.Text = "STATUS:  " & strStatusDriving & "   " & strStatusBotVoltage & "   " & strStatusAPIMessage
            ' Clamped to the box's own range, because a NumericUpDown throws when given a value
            ' outside Minimum..Maximum. A box being edited is left alone.
            If Not updnOrientation.Focused Then updnOrientation.Value = Math.Max(Math.Min(CDec(tbpBotPose.Orientation), updnOrientation.Maximum), updnOrientation.Minimum)
            ' The path is redrawn only when a drive is under way and its destination differs from
            ' the one drawn last.
            If boolDrivingToDestination And Not ftnCoordinatesEqual(tmcPathDrawn, tbpDestination.Location) Then
                tmcPathDrawn = tbpDestination.Location
                ' Refresh repaints the map picture, erasing the old path before the new one is
                ' drawn.
                myMap.Refresh()
                tbpPreviousPose = tbpBotPose
                subDrawPath(tmcPathDrawn)
            End If
            subDrawBot()
            If boolShowVectors Then
                ' A one-shot request: clearing it means each setting of boolShowVectors draws the
                ' last scan once, in green or red.
                boolShowVectors = False
                subDrawScanVectors(tbpBotPose, If(boolShowGreenVectors, Color.Green, Color.Red))
            End If
            ' Looked up by name, so nothing is drawn while the editor is closed or hidden.
            Dim frmLandMarks As Form = Application.OpenForms("frmLandMarkEdit")
            If frmLandMarks IsNot Nothing AndAlso frmLandMarks.Visible Then subDrawLandMark()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in timerGUI_Tick :  " & ex.ToString)
        End Try
        ' Restarted only after this tick has finished, so ticks never overlap. Once shutdown
        ' begins, it stays stopped.
        If Not boolShutDown Then timerGUI.Start()
    End Sub

    ' The main window hands keys to manual control, as the video window does.
    Private Sub frmTorreRioTop_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Key events are passed on unchanged to frmManualControl.
        frmManualControl.Form_KeyDown(sender, e)
    End Sub

    Private Sub frmTorreRioTop_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        frmManualControl.Form_KeyUp(sender, e)
    End Sub
#End Region

#Region "Help"
    ''' <summary>
    ''' The program's own help text is the API's list of commands.
    ''' </summary>
    Private Async Sub mnuHelpContents_Click(sender As Object, e As EventArgs) Handles mnuHelpContents.Click, HelpToolStripButton.Click
        ' The help text is fetched through the API command handler, with the API password in front
        ' of "help".
        Dim strHelp As String = Await ftnAPICommands(strApiPassword & " help")
        ' The "OK >" markers of the API's replies are removed before the text is shown.
        MsgBox(strHelp.Replace("OK >", ""), MsgBoxStyle.Information, "TorreRio Help")
    End Sub

    Private Sub frmTorreRioTop_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        ' Cancelling keeps the form out of its click-for-help mode; the Help menu's text is shown
        ' instead.
        e.Cancel = True
        mnuHelpContents_Click(sender, e)
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        With My.Application.Info
            MsgBox(.Title & vbCrLf & String.Format("Version {0}.{1:0}.{2:0}", .Version.Major, .Version.Minor, .Version.Build) & vbCrLf & .Copyright, MsgBoxStyle.Information, "About " & .Title)
        End With
    End Sub
#End Region

#Region "Configure menu"
    Private Sub mnuBotSelect_Click(sender As Object, e As EventArgs) Handles mnuER1.Click, mnuHero.Click, mnuGBot825.Click, mnuAnkiVector.Click
        If boolBotConnected Then ftnSendCommand("shutdown")    ' the previous robot's close routine
        boolBotConnected = False
        ' Comparing sender with each item leaves exactly one robot flag true.
        boolER1Selected = sender Is mnuER1
        boolHeroSelected = sender Is mnuHero
        boolGBotSelected = sender Is mnuGBot825
        boolVectorSelected = sender Is mnuAnkiVector
        mnuER1.Checked = boolER1Selected
        mnuHero.Checked = boolHeroSelected
        mnuGBot825.Checked = boolGBotSelected
        mnuAnkiVector.Checked = boolVectorSelected
        boolSettingsChanged = True
        ' The newly chosen robot is connected at once.
        subConnectBot()
    End Sub

    ''' <summary>
    ''' Connects the selected robot through its own routine and tells on the status line whether it answered.
    ''' </summary>
    Private Sub subConnectBot()
        Try
            If boolER1Selected Then
                ftnER1_ComsConfig()
                boolER1Selected = True      ' its probing closes ports, and closing deselects the ER1
            ElseIf boolHeroSelected Then
                ftnHeroComsConfig()
            ElseIf boolGBotSelected Then
                ' For the GBot, its config function's result decides boolBotConnected. For the
                ' other robots, the flag is read as their routines leave it.
                boolBotConnected = ftnGBotComsConfig()
            ElseIf boolVectorSelected Then
                ftnVectorConnectTop()
            End If
            ' Written after the attempt, so the status line reflects this connection.
            strStatusDriving = If(boolBotConnected, "Bot connected.", "Bot not connected.")
            subRecalculateVariables()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subConnectBot :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a value and returns the new one typed, or "" when the entry is empty or, for a
    ''' number, not a number.
    ''' </summary>
    Private Function ftnAskValue(strName As String, objValue As Object, Optional boolNumber As Boolean = True) As String
        ' InputBox returns "" when cancelled, so cancelling counts the same as an empty entry.
        Dim strReturn As String = Trim(InputBox("Enter " & strName, strName, CStr(objValue)))
        ' For numbers, "12.5" passes while "abc" becomes "" and is ignored by the callers.
        If boolNumber And Not IsNumeric(strReturn) Then strReturn = ""
        ' Any non-empty answer marks the settings changed, even one equal to the old value.
        If strReturn <> "" Then boolSettingsChanged = True
        Return strReturn
    End Function

    Private Sub mnuBotComPort_Click(sender As Object, e As EventArgs) Handles mnuBotComPort.Click
        ' The prompt lists the serial ports this computer has.
        Dim strPort As String = ftnAskValue("Bot Com Port (" & String.Join(", ", My.Computer.Ports.SerialPortNames) & ")", strBotComName, False)
        If strPort = "" Then Exit Sub
        strBotComName = strPort
        ' Saved from this port, as LoadSettings sets it.
        If Not comBot.IsOpen Then comBot.PortName = strBotComName
    End Sub

    Private Sub mnuSN_Left_Click(sender As Object, e As EventArgs) Handles mnuSN_Left.Click
        Dim strReturn As String = ftnAskValue("GBot S/N Left", strGBot825SNL, False)
        If strReturn <> "" Then strGBot825SNL = strReturn
    End Sub

    Private Sub mnuSN_Right_Click(sender As Object, e As EventArgs) Handles mnuSN_Right.Click
        Dim strReturn As String = ftnAskValue("GBot S/N Right", strGBot825SNR, False)
        If strReturn <> "" Then strGBot825SNR = strReturn
    End Sub

    Private Sub mnuSerialNumber_Click(sender As Object, e As EventArgs) Handles mnuSerialNumber.Click
        Dim strReturn As String = ftnAskValue("Serial Number", strSerialNumber, False)
        If strReturn <> "" Then strSerialNumber = strReturn
    End Sub

    Private Sub mnuIPAddress_Click(sender As Object, e As EventArgs) Handles mnuIPAddress.Click
        Dim strReturn As String = ftnAskValue("Remote IP Address", strBotIpAddr, False)
        If strReturn = "" Then Exit Sub
        strBotIpAddr = strReturn
        ' Once an address has been entered, the menu item is ticked.
        mnuIPAddress.Checked = True
    End Sub

    Private Sub mnuApiPassword_Click(sender As Object, e As EventArgs) Handles mnuApiPassword.Click
        Dim strReturn As String = ftnAskValue("API Password", strApiPassword, False)
        If strReturn <> "" Then strApiPassword = strReturn
    End Sub

    Private Sub mnuSwapWheels_Click(sender As Object, e As EventArgs) Handles mnuSwapWheels.Click
        boolSwapWheels = Not boolSwapWheels
        mnuSwapWheels.Checked = boolSwapWheels
        ' The wheel drivers are swapped at once to match the flag.
        subSwapPololuDrivers()
        boolSettingsChanged = True
    End Sub

    Private Sub mnuCarpetCompensation_Click(sender As Object, e As EventArgs) Handles mnuCarpetCompensation.Click
        boolCarpetCompensation = Not boolCarpetCompensation
        mnuCarpetCompensation.Checked = boolCarpetCompensation
        boolSettingsChanged = True
    End Sub

    Private Sub mnuBotDiameter_Click(sender As Object, e As EventArgs) Handles mnuBotDiameter.Click
        Dim strReturn As String = ftnAskValue("Bot Diameter (in)", sngBotDiameter_i)
        ' A diameter of zero or less is ignored.
        If strReturn = "" OrElse CSng(strReturn) <= 0 Then Exit Sub
        sngBotDiameter_i = CSng(strReturn)
        subRecalculateVariables()
        ' The map arrays are rebuilt after the recalculation, for particle intBestParticle.
        subConvertMapToArrays(intBestParticle)
    End Sub

    Private Sub mnuWheelSeparation_Click(sender As Object, e As EventArgs) Handles mnuWheelSeparation.Click
        Dim strReturn As String = ftnAskValue("Wheel Separation (cm)", sngBotWheelSeparation_cm)
        If strReturn = "" Then Exit Sub
        sngBotWheelSeparation_cm = CSng(strReturn)
        subRecalculateVariables()
    End Sub

    Private Sub mnuBotAcceleration_Click(sender As Object, e As EventArgs) Handles mnuBotAcceleration.Click
        Dim strReturn As String = ftnAskValue("Acceleration (cm/s²)", sngBotLinearAcceleration_cmps2)
        If strReturn = "" Then Exit Sub
        sngBotLinearAcceleration_cmps2 = CSng(strReturn)
        ' The maximum follows the new value too.
        sngBotLinearAccelerationMax_cmps2 = sngBotLinearAcceleration_cmps2
        subRecalculateBotSpeeds()
    End Sub

    Private Sub mnuVelocity_Click(sender As Object, e As EventArgs) Handles mnuVelocity.Click
        Dim strReturn As String = ftnAskValue("Velocity (cm/s)", sngBotLinearVelocity_cmps)
        If strReturn = "" Then Exit Sub
        sngBotLinearVelocity_cmps = CSng(strReturn)
        sngBotLinearVelocityMax_cmps = sngBotLinearVelocity_cmps
        subRecalculateVariables()
        ' The new velocity is also sent to the robot.
        ftnSendCommand("set linear velocity " & sngBotLinearVelocity_cmps)
    End Sub

    Private Sub mnuAngularAcceleration_Click(sender As Object, e As EventArgs) Handles mnuAngularAcceleration.Click
        Dim strReturn As String = ftnAskValue("Angular Acceleration (deg/s²)", sngBotAngularAcceleration_dps2)
        If strReturn = "" Then Exit Sub
        sngBotAngularAcceleration_dps2 = CSng(strReturn)
        subRecalculateBotSpeeds()
    End Sub

    Private Sub mnuAngularVelocity_Click(sender As Object, e As EventArgs) Handles mnuAngularVelocity.Click
        Dim strReturn As String = ftnAskValue("Angular Velocity (deg/s)", sngBotAngularVelocity_dps)
        If strReturn = "" Then Exit Sub
        sngBotAngularVelocity_dps = CSng(strReturn)
        sngBotAngularVelocityMax_dps = sngBotAngularVelocity_dps
        subRecalculateVariables()
        ' Like linear velocity, the maximum is updated and the value is sent to the robot.
        ftnSendCommand("set angular velocity " & sngBotAngularVelocity_dps)
    End Sub

    Private Sub mnuSteeringBiasCorrection_Click(sender As Object, e As EventArgs) Handles mnuSteeringBiasCorrection.Click
        Dim strReturn As String = ftnAskValue("Steering Bias Correction", sngSteeringBiasOffsetCorrection)
        If strReturn <> "" Then sngSteeringBiasOffsetCorrection = CSng(strReturn)
    End Sub

    Private Sub mnuPowerMoving_Click(sender As Object, e As EventArgs) Handles mnuPowerMoving.Click
        Dim strReturn As String = ftnAskValue("Power Moving", intPowerMoving)
        ' CInt rounds halves to even, so "12.5" stores 12 and "13.5" stores 14.
        If strReturn <> "" Then intPowerMoving = CInt(strReturn)
    End Sub

    Private Sub mnuPowerStopped_Click(sender As Object, e As EventArgs) Handles mnuPowerStopped.Click
        Dim strReturn As String = ftnAskValue("Power Stopped", intPowerStopped)
        If strReturn <> "" Then intPowerStopped = CInt(strReturn)
    End Sub

    Private Sub mnuDistanceCompensation_Click(sender As Object, e As EventArgs) Handles mnuDistanceCompensation.Click
        frmDistanceComp.Show()
    End Sub

    Private Sub mnuDockConfigure_Click(sender As Object, e As EventArgs) Handles mnuDockConfigure.Click
        frmDock.Show()
    End Sub

    Private Sub mnuScannerConfigure_Click(sender As Object, e As EventArgs) Handles mnuScannerConfigure.Click
        classScanner.Show()
    End Sub

    Private Sub mnuBotPose_Click(sender As Object, e As EventArgs) Handles mnuBotPose.Click
        frmPose.Show()
    End Sub

    Private Sub mnuLandmarkSetup_Click(sender As Object, e As EventArgs) Handles mnuLandmarkSetup.Click
        frmLandMarkEdit.Show()
    End Sub

    Private Sub mnuObjects_Click(sender As Object, e As EventArgs) Handles mnuObjects.Click
        frmObjects.Show()
    End Sub
#End Region

#Region "Tools and Games menus"
    Private Sub mnuViewDebug_Click(sender As Object, e As EventArgs) Handles mnuViewDebug.Click
        ' boolViewDebug is set before the debug window is shown.
        boolViewDebug = True
        frmDebug.Show()
    End Sub

    Private Sub mnuSLAM_Click(sender As Object, e As EventArgs) Handles mnuSLAM.Click
        frmSlam.Show()
        ' SLAM is initialised, then the particles are placed around the bot's current pose.
        frmSlam.subSlamInit()
        subInitParticles(tbpBotPose)
    End Sub

    Private Sub mnuDock_Click(sender As Object, e As EventArgs) Handles mnuDock.Click
        boolDockMode = True
        ' boolStop is cleared so the dock routine, run on its own thread, isn't halted at once.
        boolStop = False
        Dim thDock As New Threading.Thread(AddressOf frmDock.subDock)
        thDock.Start()
    End Sub

    Private Sub mnuArmControl_Click(sender As Object, e As EventArgs) Handles mnuArmControl.Click
        ' The arm is enabled before frmArm's load routine runs.
        frmArm.boolEnableArm = True
        frmArm.subArmLoad(True)
    End Sub

    Private Sub mnuVideo_Click(sender As Object, e As EventArgs) Handles mnuVideo.Click
        ' Video is enabled and the menu ticked before the window opens.
        boolEnableVideo = True
        mnuVideo.Checked = True
        frmVideo.Show()
    End Sub

    Private Sub mnuFind_Click(sender As Object, e As EventArgs) Handles mnuFind.Click
        frmFind.Show()
    End Sub

    Private Sub mnuClean_Click(sender As Object, e As EventArgs) Handles mnuClean.Click
        ' Only a Vector cleans; with any other robot, this menu does nothing.
        If boolVectorSelected Then
            Dim thVectorClean As New Threading.Thread(AddressOf subVectorClean)
            thVectorClean.Start()
        End If
    End Sub

    Private Sub mnuDrawFile_Click(sender As Object, e As EventArgs) Handles mnuDrawFile.Click
        OpenFD.Filter = "G-code (*.gcode;*.nc;*.txt)|*.gcode;*.nc;*.txt|All files (*.*)|*.*"
        ' The whole G-code file is read as one string and handed to ftnGCode_Top.
        If OpenFD.ShowDialog() = DialogResult.OK Then ftnGCode_Top(File.ReadAllText(OpenFD.FileName))
    End Sub

    Private Sub mnuPenToBotCentermm_Click(sender As Object, e As EventArgs) Handles mnuPenToBotCentermm.Click
        Dim strReturn As String = ftnAskValue("Pen To Bot Center (mm)", sngPenToBotCenter_mm)
        If strReturn <> "" Then sngPenToBotCenter_mm = CSng(strReturn)
    End Sub

    Private Sub mnuCurveCompensation_Click(sender As Object, e As EventArgs) Handles mnuCurveCompensation.Click
        Dim strReturn As String = ftnAskValue("Curve Compensation", sngCurveCompensation)
        If strReturn <> "" Then sngCurveCompensation = CSng(strReturn)
    End Sub

    ''' <summary>
    ''' The game plays on a connected Vector only (frmPong's Load); the menu stays checked while it runs.
    ''' </summary>
    Private Sub mnuPong_Click(sender As Object, e As EventArgs) Handles mnuPong.Click
        ' Pong needs a connected robot and real movement; otherwise only the status line explains
        ' why.
        If boolBotConnected And Not boolSimulatedMovement Then
            mnuPong.Checked = True
            ' Each opening adds a handler that unticks the menu when the game's window closes.
            AddHandler frmPong.FormClosed, Sub() mnuPong.Checked = False
            frmPong.Show()
        Else
            strStatusDriving = "Pong needs a connected Vector."
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sizes the map picture to the loaded map times sngZoom, the scale modMapDraw draws at, and
    ''' the window to hold it.
    ''' </summary>
    Public Sub subResizeMap()
        ' For example, a 400 × 300 map at zoom 2 makes an 800 × 600 picture.
        myMap.Size = New Size(CInt(intMapWidth * sngZoom), CInt(intMapHeight * sngZoom))
        ' The window only grows: a client area already larger is kept. Otherwise it gets room for
        ' the picture, the status strip and an 8-pixel margin.
        Me.ClientSize = New Size(Math.Max(Me.ClientSize.Width, myMap.Right + 8), Math.Max(Me.ClientSize.Height, myMap.Bottom + StatusStrip2.Height + 8))
    End Sub

    ''' <summary>
    ''' Ends the link to the RCC vision server once an errand or a dock is done: image recognition
    ''' stops and the er1 program that ftnStartRcc started is closed.
    ''' </summary>
    Public Sub subCloseRcc()
        Try
            subEndImageRecognition()
            ' Every process named er1 is ended.
            For Each procRcc As Process In Process.GetProcessesByName("er1")
                procRcc.Kill()
            Next
            ' The connected flag is cleared after the processes are ended.
            booRccConnected = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCloseRcc :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Once a minute: the Vector link, and, while the bot is idle off the dock, its battery. A battery
    ''' that reads as disconnected stops the bot (ftnBatteryDisconnected); one below its dock trigger,
    ''' or a laptop below intDockTriggerPC, sends the bot to recharge as the API's "dock" does.
    ''' </summary>
    Private Sub timerWatchDog_Tick(sender As Object, e As EventArgs) Handles timerWatchDog.Tick
        Try
            ' Nothing is checked in simulation or once shutdown has begun.
            If boolSimulatedMovement Or boolShutDown Then Exit Sub
            If boolVectorSelected Then subCheckForDisconnect()
            ' The battery is checked only while connected, idle, and neither docking nor docked.
            If boolBotConnected And Not tmiMoveInfo.boolBotIsMoving And Not boolDockMode And Not boolDocked Then
                If boolVectorSelected Then ftnSendCommand("battery")
                ' The disconnect test runs first and short-circuits the rest. With a trigger of
                ' 11.5 V, a reading of 11.2 V docks. A laptop fraction of 0.237 truncates to 23,
                ' which docks with intDockTriggerPC at 25.
                If Not ftnBatteryDisconnected() AndAlso (sngBotBatteryVoltage < sngDockTriggerBot OrElse
                        Int(ftnLaptopBatteryLifePercent() * 100) < intDockTriggerPC) Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " timerWatchDog_Tick : battery low " & sngBotBatteryVoltage & " V, going to recharge")
                    subSpeak("play phrase 'battery is low'")
                    boolDockMode = True
                    boolStop = False
                    ' The dock starts on its own thread, as mnuDock_Click does.
                    Dim thDock As New System.Threading.Thread(AddressOf frmDock.subDock)
                    thDock.Start()
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in timerWatchDog_Tick :  " & ex.ToString)
        End Try
    End Sub

End Class
