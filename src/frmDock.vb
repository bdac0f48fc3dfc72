''' <summary>
''' Edits the dock's map position, orientation and charge triggers through a dialog whose handlers
''' write straight into shared settings and set boolSettingsChanged, and runs the docking and
''' undocking sequences. subDock localizes and drives to a pre-dock pose. When boolVectorSelected it
''' then sends a single "dock" command; otherwise it repeats subPreDockAdjust and ftnDockMakeContact
''' until docked, stopped, lost, shut down or out of dock mode. Contact means turning to
''' intDockOrientation, creeping past tmcDock at reduced power and half speed, then letting
''' ftnDocked watch laptop charge and averaged bot voltage for up to 25 seconds. A failed contact
''' backs out through subUnDock, which records the voltage on leaving, and most steps first check
''' the shared boolStop, boolPause and boolShutDown flags.
''' </summary>
Public Class frmDock

    ''' <summary>
    ''' Holds 999 until subUnDock first records the battery voltage here on leaving the dock;
    ''' subDock copies it before each contact attempt and writes it back after a failed attempt's
    ''' back-out.
    ''' </summary>
    Private sngBotVoltageLeavingDock As Single = 999

    Private Sub subDockLoad(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' A NumericUpDown throws when given a Value outside its Minimum and Maximum, so this lets
        ' one bad stored setting be skipped while the remaining controls still load.
        On Error Resume Next

        ' Assigning these values raises the ValueChanged, CheckedChanged and TextChanged handlers
        ' below, so loading the form also runs their map-limit clamping and sets
        ' boolSettingsChanged.
        UpDnLocX.Value = tmcDock.X
        UpDnLocY.Value = tmcDock.Y
        updnOrientation.Value = intDockOrientation
        UpDownPCTrigger.Value = intDockTriggerPC
        ' Written with the invariant culture so the decimal point is always '.', which is the only
        ' decimal separator that Val in the TextChanged handler reads.
        txtBotBatteryTrigger.Text = sngDockTriggerBot.ToString(System.Globalization.CultureInfo.InvariantCulture)
        chkBackIn.Checked = boolDockBackIn

    End Sub

    Private Sub UpDnLocX_ValueChanged(sender As System.Object, e As System.EventArgs) Handles UpDnLocX.ValueChanged
        On Error Resume Next

        boolSettingsChanged = True

        ' The edited coordinate goes through ftnCheckMapArrayLimits and is written back, so the
        ' control always shows the coordinate actually stored in tmcDock; the write-back raises no
        ' further event when the value is unchanged.
        tmcDock.X = UpDnLocX.Value
        tmcDock = ftnCheckMapArrayLimits(tmcDock)
        UpDnLocX.Value = tmcDock.X

    End Sub

    Private Sub UpDnLocY_ValueChanged(sender As System.Object, e As System.EventArgs) Handles UpDnLocY.ValueChanged
        On Error Resume Next

        ' Same clamp-and-write-back as the X handler, applied to the Y coordinate.
        tmcDock.Y = UpDnLocY.Value
        tmcDock = ftnCheckMapArrayLimits(tmcDock)
        UpDnLocY.Value = tmcDock.Y

        boolSettingsChanged = True

    End Sub

    Private Sub updnOrientation_ValueChanged(sender As System.Object, e As System.EventArgs) Handles updnOrientation.ValueChanged
        On Error Resume Next

        intDockOrientation = updnOrientation.Value

        boolSettingsChanged = True

    End Sub

    Private Sub ChkBackIn_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkBackIn.CheckedChanged
        On Error Resume Next

        boolDockBackIn = chkBackIn.Checked

        boolSettingsChanged = True

    End Sub

    Private Sub UpDownPCTrigger_ValueChanged(sender As System.Object, e As System.EventArgs) Handles UpDownPCTrigger.ValueChanged
        On Error Resume Next

        intDockTriggerPC = UpDownPCTrigger.Value

        boolSettingsChanged = True

    End Sub

    Private Sub txtBotBatteryTrigger_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtBotBatteryTrigger.TextChanged
        On Error Resume Next

        ' Empty text keeps the previous trigger instead of storing 0, but the settings are still
        ' flagged as changed.
        If txtBotBatteryTrigger.Text <> "" Then

            ' Val reads only the leading numeric part, so "12.5V" gives 12.5, while text that
            ' starts with a letter gives 0.
            sngDockTriggerBot = Val(txtBotBatteryTrigger.Text)
        End If

        boolSettingsChanged = True

    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        ' The handlers above have already stored every edit, so OK only sets the result, hides the
        ' form and closes it.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Me.Visible = False
        Close()

    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click

        ' Edits are already in the shared variables, so Cancel leaves them as edited unless the
        ' mnuLoadSettings_Click handler it calls after closing replaces them.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        Me.Close()
        frmTorreRioTop.frmMain.mnuLoadSettings_Click(sender, e)

    End Sub

    ''' <summary>
    ''' Runs on FormClosing and only hides the form; e.Cancel is not set, so the close itself goes
    ''' ahead.
    ''' </summary>
    Private Sub Exit_Click(sender As Object, e As System.EventArgs) Handles MyBase.FormClosing

        Me.Visible = False

    End Sub

    Sub subDock()
        Try
            'This needs to control docking of Vector as well as a TorreRio...a difference that makes a diffence on code flow.

            Dim sngBotVoltageBeforeUnDock As Single
            ' Built only on success: the current pose with its location snapped to tmcDock, then
            ' used as the stopped, current and planned pose.
            Dim tbpDockedPose As typeBotPose

            ' With stop or shutdown already set, nothing moves; the Else branch just clears dock
            ' mode.
            If Not boolStop And Not boolShutDown Then

                frmDebug.subWriteLogs(" =======  Docking ================================")
                subSpeak("play phraseA 'Docking.'")

                ' The retry loop below ends as soon as boolDockMode becomes False, so clearing it
                ' while docking is under way ends the retries.
                boolDockMode = True
                boolFollowMode = False
                boolDetectObjectMode = False

                'Locate
                Dim boolLocalizationOK As Boolean = False
                ' Localizing first gives subDriveToPreDock a current pose to plan from; a second
                ' localization after the drive corrects the estimate before contact.
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolLocalizationOK)

                'Navigation to PreDock
                subDriveToPreDock() ' Drive to Pre Dock

                'Locate
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolLocalizationOK)


                'Vector
                If boolVectorSelected And Not boolStop And Not boolShutDown Then

                    ' The Vector path sends one command and skips the contact loop, the voltage
                    ' checks and the boolDocked assignment done in the other branch.
                    Call ftnSendCommand("dock")

                    'TorreRio

                ElseIf Not boolStop And Not boolShutDown Then

                    ' Paired with subRestoreModesAndSpeeds after the loop and in the Catch block.
                    subSaveModesAndSpeeds()

                    Do

                        ' Each retry starts with a fresh fine approach to the pre-dock pose, so a
                        ' failed contact and back-out is followed by a new lineup.
                        subPreDockAdjust()

                        subCheckForPause()

                        sngBotVoltageBeforeUnDock = sngBotVoltageLeavingDock

                        boolDocked = ftnDockMakeContact() 'This DOCKS the Bot

                        If Not boolDocked Then

                            ' subUnDock overwrites sngBotVoltageLeavingDock with the present
                            ' voltage, so it is saved before the contact attempt and put back after
                            ' the back-out. A failed attempt then keeps the voltage recorded when
                            ' the bot last left the dock.
                            subUnDock(tbpBotPose)

                            sngBotVoltageLeavingDock = sngBotVoltageBeforeUnDock

                            ' After backing out, the bot relocalizes; if still lost after
                            ' recovery, the loop condition ends the retries.
                            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolLocalizationOK)

                            If ftnIAmLost(tbpBotPose) Then
                                tbpBotPose = ftnLostRecoveryTop(tbpBotPose)

                            End If
                        End If
                    Loop Until boolDocked Or boolStop Or ftnIAmLost(tbpBotPose) Or boolShutDown Or Not boolDockMode

                    ' After restoring, linear acceleration and velocity are forced back to their
                    ' maximums whatever the saved values were.
                    subRestoreModesAndSpeeds()
                    'TorreRio
                    sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationMax_cmps2
                    sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps

                    If boolDocked And Not boolStop And Not boolShutDown Then 'Docked

                        ' Success path: status set, dock mode cleared, particles rebuilt at the
                        ' pose and the pose pinned to the dock.
                        frmDebug.subWriteFinishedMessage()

                        strStatusDriving = "DOCKED"
                        subSpeak("play phrase 'Docking Completed.'")

                        boolDockMode = False

                        intMovementsSinceLocalization = 0
                        subInitParticles(tbpBotPose) 'Re-initialize the particles to the pose. Want the bot to localize accurately

                        If Not boolSlamMode Then
                            ' Outside SLAM mode the map file is reopened from disk to drop
                            ' overlays drawn during the approach.
                            Call subOpenMap("TorreRio_Map.bmp") 'reset because of overlays
                        End If

                        boolDocked = True

                        ' Orientation is kept from the estimate; only the location is replaced
                        ' with tmcDock, and tbpTargetPosePlanned is set to match so no leftover
                        ' target remains.
                        tbpDockedPose = tbpBotPose
                        tbpDockedPose.Location = tmcDock
                        ftnBotStop(tbpDockedPose, intPowerStopped)
                        tbpBotPose = tbpDockedPose
                        tbpTargetPosePlanned = tbpDockedPose

                        frmTorreRioTop.frmMain.subCloseRcc()
                        ' A second stop at one third of intPowerStopped follows the subCloseRcc
                        ' call; for example a stop power of 30 passes 10.
                        ftnBotStop(tbpBotPose, intPowerStopped / 3)


                        strStatusDriving = "DOCKED"

                    ElseIf ftnIAmLost(tbpBotPose) Then
                        ' Lost branch: dock mode cleared, bot stopped at one third stop power and
                        ' a localization attempted; boolDocked is left as it was.
                        boolDockMode = False
                        ftnBotStop(tbpBotPose, intPowerStopped / 3)
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolLocalizationOK)

                    ElseIf boolStop Then

                        ' A user stop clears both docked and dock-mode flags without speaking or
                        ' changing status.
                        boolDocked = False
                        boolDockMode = False

                        ftnBotStop(tbpBotPose, intPowerStopped / 3)

                    Else
                        ' Any other exit, such as shutdown or dock mode cleared elsewhere, is
                        ' reported as a docking failure.
                        boolDocked = False

                        strStatusDriving = "DOCKING FAILED"

                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolLocalizationOK)

                        subSpeak("play phraseA 'Docking Failed.'")

                        ftnBotStop(tbpBotPose, intPowerStopped / 3)
                        boolDockMode = False

                    End If

                    'Turn Off Secondary Motor SwitchOverride for small torrerio bot 
                    If boolGBotSelected And boolDocked And Not boolStop And Not boolShutDown Then
                        ' After a one second wait, the devices named by strGBot825SNL and
                        ' strGBot825SNR get --deenergize; the block after the If sends it again
                        ' whenever boolGBotSelected, whatever the docking outcome.
                        subWait_ms(1000)

                        Call ftnTicCmd(" -d " & strGBot825SNL & " --deenergize ", False)
                        Call ftnTicCmd(" -d " & strGBot825SNR & " --deenergize ", False)
                    End If
                End If

            Else

                boolDockMode = False

            End If

            'Turn Off Secondary Motor SwitchOverride for small torrerio bot 
            If boolGBotSelected Then
                Call ftnTicCmd(" -d " & strGBot825SNL & " --deenergize ", False)
                Call ftnTicCmd(" -d " & strGBot825SNR & " --deenergize ", False)
            End If

        Catch ex As Exception
            ' Any exception is logged and the saved modes and speeds are restored so the bot does
            ' not keep the docking settings.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subDock :  " & ex.ToString)
            subRestoreModesAndSpeeds()
        End Try

    End Sub


    Sub subUnDock(ByRef tbpEstimatedPose As typeBotPose)
        Try
            ' Backs out only if flagged docked or within ftnAtDock's limits, so a call made right
            ' after boolDocked is cleared moves only when the pose is within 2 units of the dock
            ' and within 7 degrees of its orientation.
            If Not boolStop And Not boolPause And (boolDocked Or ftnAtDock()) And Not boolShutDown Then

                subSpeak("play phrase prompt")

                frmDebug.subWriteLogs(vbNewLine & vbNewLine & vbNewLine & Now() & "    --------------------------  UnDocking.  ----------------------- ")

                strStatusDriving = "UnDocking"

                ' The scanner is started through ftnStartRcc if not connected, so the
                ' localizations below have data.
                If Not ftnScannerConnected() Then : ftnStartRcc() : End If

                boolDocked = False

                sngBotVoltageLeavingDock = sngBotBatteryVoltage 'Used for docking survellience logic to see if torrerio has actually made contact with the dock
                sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps

                ' Only the orientation from this localization is kept; the location stays as
                ' estimated before backing up.
                Call ftnURGInitializeTop() 'Localize in map to determine oientation before backing up.
                tbpBotPose.Orientation = ftnLocalizeTop(tbpBotPose, intBestParticle, False).Orientation

                If boolVectorSelected And Not boolSimulatedMovement Then

                    Call ftnSendCommand("undock")

                Else
                    ' The sign of the 6-unit move is opposite to the approach: a bot that backed
                    ' in drives forward, and one that went in nose-first reverses.
                    If boolDockBackIn Then
                        tbpEstimatedPose = ftnBotFwdDistance(tbpBotPose, 6) 'BACKING UP     sngDistanceCovered  had to go threw this call because the function will exit if the motors are set to go forward
                    Else
                        tbpEstimatedPose = ftnBotFwdDistance(tbpBotPose, -6) 'BACKING UP     sngDistanceCovered  had to go threw this call because the function will exit if the motors are set to go forward
                    End If

                End If

                boolDocked = False

                ' The final localization passes True as its third argument, unlike the
                ' orientation-only call above.
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)

            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subUnDock :  " & ex.ToString)
        End Try
    End Sub
    Function ftnAtDock() As Boolean

        ' Docked when within 2 map units of tmcDock and the ftnConvertTo180 heading difference is
        ' under 7 degrees; a distance of 2 passes, 3 fails.
        If ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcDock) <= 2 And (Math.Abs(ftnConvertTo180(tbpBotPose.Orientation - intDockOrientation)) < 7) Then 'We are located at the dock
            ftnAtDock = True
        Else
            ftnAtDock = False
        End If

    End Function

    Sub subDriveToPreDock()

        On Error Resume Next

        ' The pre-dock orientation is replaced with the bearing from that point to tmcDock, so
        ' this drive ends facing the dock point rather than along intDockOrientation.
        Dim tbpPreDock As typeBotPose = ftnPreDockPose()

        tbpPreDock.Orientation = ftnP1ToP2Angle(tbpPreDock.Location, tmcDock)

        ' Vector and scanner-less runs pass 4 as the fourth argument; with a scanner connected,
        ' 2.1 is passed, the same value subPreDockAdjust uses.
        If boolVectorSelected Then
            ftnDriveToDestinationTop(tbpBotPose, tbpPreDock, True, 4, False) 'This may be changed to false when a vector map has been generated.

        ElseIf Not ftnScannerConnected() Then
            ftnDriveToDestinationTop(tbpBotPose, tbpPreDock, False, 4, False) 'This may be changed to false when a vector map has been generated.
        Else
            ftnDriveToDestinationTop(tbpBotPose, tbpPreDock, True, 2.1, False)

        End If

        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)

    End Sub

    Sub subPreDockAdjust()
        Dim intAdjustedDockOrientation As Integer
        Dim sngVal As Single

        Try
            intAdjustedDockOrientation = intDockOrientation  'copy dock orientation

            If boolDockBackIn Then

                If Not (boolVectorSelected And Not boolSimulatedMovement) Then  'Only for reverse gear vehicles like torrerio.
                    sngVal = intAdjustedDockOrientation + 180
                    intAdjustedDockOrientation = ftnConvertTo360(sngVal)
                End If

            End If

            frmDebug.subWriteLogs(vbNewLine & ftnElapsedTimeS() & "    --------------------------  PreDocking Fine Adjustments  ----------------------- ")

            strStatusDriving = "PreDock Adjustment "

            ' Drives again to ftnPreDockPose, this time keeping its own orientation,
            ' intDockOrientation, instead of the bearing used by subDriveToPreDock.
            ftnDriveToDestinationTop(tbpBotPose, ftnPreDockPose(), True, 2.1, False) 'This may be changed to false when a vector map has been generated.


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subPreDockAdjust :  " & ex.ToString)
        End Try

    End Sub


    Function ftnDockMakeContact() As Boolean
        'Returns false only if it could not make contact

        Dim intAttempt As Integer
        Dim boolMadeDockingContact As Boolean = False
        Dim ex As Exception

        Try
            If Not boolStop And Not boolShutDown Then         'Drive To Pre Dock

                ' Cleared before the final sequence starts.
                boolDrivingToDestination = False

                frmDebug.subWriteLogs(vbNewLine & vbNewLine & vbNewLine & ftnElapsedTimeS() & "    --------  Final Docking Sequence  --------- ")

                'Left or Right
                'used to try to enter dock based upon lidar scan of dock in the RBPF.
                intAttempt = 0
                ' Up to two outer attempts, each of which turns up to twice inside
                ' ftnTurnToDockingOrientation, so at most four turns happen before giving up.
                Do While Not boolMadeDockingContact And intAttempt < 2 And Not boolStop And Not boolShutDown

                    boolMadeDockingContact = ftnTurnToDockingOrientation()
                    subCheckForPause()

                    intAttempt = intAttempt + 1
                Loop


                If boolMadeDockingContact Then 'if we made docking contact...this should have brought us right up to the dock if things are accurate
                    ' Alignment alone is not contact; the result is replaced by whether the final
                    ' movement actually docked.
                    boolMadeDockingContact = ftnDockMakeContactFinalMovement(tbpBotPose)
                End If

            End If

        Catch ex

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDockMakeContact :  " & ex.ToString)

        End Try
        ' False on stop, shutdown, failed alignment, failed contact or any exception.
        Return boolMadeDockingContact
    End Function

    Function ftnTurnToDockingOrientation() As Boolean
        'Turn to bring dock oriented parrallel to the Bot
        Try
            Dim intAttempt As Integer

            ftnTurnToDockingOrientation = False


            If Not boolStop And Not boolPause And Not boolShutDown Then

                intAttempt = 1
                ' A difference above 3 degrees triggers a turn; for example 5 degrees turns, 3
                ' does not, and attempts 1 and 2 give at most two turns.
                Do While Math.Abs(ftnConvertTo180(intDockOrientation - tbpBotPose.Orientation)) > 3 And intAttempt < 3 And Not boolStop And Not boolShutDown

                    intDrivingSequenceNumber = intDrivingSequenceNumber + 1

                    strStatusDriving = "Turn Towards Dock"

                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "    --------  Turn Charging Contacts Towards Dock  --------- ")

                    tbpBotPose = ftnBotTurn(tbpBotPose, False, ftnConvertToPose(tbpBotPose.Location, intDockOrientation))

                    ' Localization after the turn runs when a scanner is connected, or for any
                    ' nose-first approach.
                    If ftnScannerConnected() Or Not boolDockBackIn Then  'there are no scanners on G_Bot so don't do this.
                        'use a quick localization with the RBPF to correct the motion estimation
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                    End If

                    subCheckForPause()

                    intAttempt = intAttempt + 1
                Loop

                ' The result is taken from the final heading, so hitting the attempt limit still
                ' succeeds if the last turn landed within 3 degrees; a stop, pause or shutdown
                ' before the loop leaves it False.
                ftnTurnToDockingOrientation = Math.Abs(ftnConvertTo180(intDockOrientation - tbpBotPose.Orientation)) <= 3

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnTurnToDockingOrientation :  " & ex.ToString)
        End Try

    End Function


    Function ftnDockMakeContactFinalMovement(ByRef tbpEstimatedPose As typeBotPose) As Boolean
        Try
            'Return false only if it could not make contact 
            ftnDockMakeContactFinalMovement = False
            Dim intPowerMovingSave, intPowerStoppedSave As Integer 'always returns to original stopPower
            Dim tbpTargetContact As typeBotPose

            'Don't let ratocam affect movement!
            If Not boolStop And Not boolPause And Not boolShutDown Then

                ' Both powers are saved so they can be restored after the attempt; moving power
                ' drops to 60 percent, for example 50 becomes 30.
                intPowerMovingSave = intPowerMoving
                intPowerStoppedSave = intPowerStopped

                tbpTargetContact = tbpEstimatedPose
                intPowerMoving = intPowerMoving * 0.6

                intDrivingSequenceNumber = intDrivingSequenceNumber + 1

                'Move to make contact with dock
                If boolDockBackIn Then
                    If boolURGConnected Then
                        ' The target lies past the dock by 3 units with the URG scanner, or 5
                        ' without, along relative angle 180 for back-in; 10 units from the dock
                        ' with the scanner gives a 13-unit move.
                        tbpTargetContact.Location = ftnLocationFromEstimatedPose(tbpBotPose, 180, ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcDock) + 3)

                    Else
                        tbpTargetContact.Location = ftnLocationFromEstimatedPose(tbpBotPose, 180, ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcDock) + 5)
                    End If

                ElseIf boolURGConnected Then

                    tbpTargetContact.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcDock) + 3)

                Else
                    tbpTargetContact.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcDock) + 5)

                End If

                ' Stopping and waiting 5 seconds, except in simulation, lets the voltage settle
                ' before the baseline that ftnDocked compares against is taken.
                ftnBotStop(tbpBotPose, intPowerStopped)

                strStatusDriving = "Wait For Battery Stabilzation"

                If Not boolSimulatedMovement Then
                    subWait_ms(5000)
                End If

                sngBotBatteryPreDock = ftnAvgBotVoltage()

                frmDebug.subWriteLogs(Now() & "    --------  Make Contact With Dock  --------- ")


                'Slow to make contact at half previous acceleration and speed
                sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationMax_cmps2 / 2
                ' Acceleration and velocity are halved for the creep into the dock and restored
                ' right after ftnBotFwd.
                sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps / 2

                subRecalculateBotSpeeds()
                tbpBotPose = ftnBotFwd(tbpEstimatedPose, tbpTargetContact)

                'Set accelaration and velocity back to original
                sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationMax_cmps2
                sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
                subRecalculateBotSpeeds()

                'WAIT FOR HOME BASE TO RECOGNIZE then stop and assume we are in contact
                If boolSimulatedMovement Then
                    ' Simulation always counts as contact and places the bot at the target.
                    ftnDockMakeContactFinalMovement = True
                    tbpBotPose.Location = tbpTargetContact.Location
                ElseIf Not boolStop And Not boolShutDown And Not boolPause Then
                    ftnBotStop(tbpBotPose, intPowerStopped)

                    strStatusDriving = "Wait For Battery To Charge"

                    ' ftnDocked decides success from the baseline; the pose is moved to the target
                    ' either way for display.
                    ftnDockMakeContactFinalMovement = ftnDocked(sngBotBatteryPreDock)
                    tbpBotPose.Location = tbpTargetContact.Location 'don't store his yet.  Just display it.

                    If ftnDockMakeContactFinalMovement Then 'we docked
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " >DOCKED:  sngBotBatteryPreDock: " & sngBotBatteryPreDock & "    sngBotBatteryVoltage: " & sngBotBatteryVoltage)

                    Else

                        'We were not able to get into the hole.
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " >DOCKING FAILED: sngBotBatteryPreDock: " & sngBotBatteryPreDock & "    sngBotBatteryVoltage: " & sngBotBatteryVoltage)

                        ' Failure puts the pose at the dock and widens the uncertainty by 3, 3 and
                        ' 15 degrees so the next localization can correct it.
                        tbpBotPose.Location = tmcDock
                        tbpBotPose.LocationUncertainty.X += 3
                        tbpBotPose.LocationUncertainty.Y += 3
                        tbpBotPose.OrientationUncertainty += 15

                        'Back away so docking can be tried again
                        subUnDock(tbpBotPose)

                    End If
                End If

                'Restore speed
                intPowerMoving = intPowerMovingSave
                ' Powers and speeds are restored on every path that reached the move.
                intPowerStopped = intPowerStoppedSave

                sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationMax_cmps2
                sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps

                ' On success a HALT move is recorded and the bot stopped with the restored stop
                ' power.
                If ftnDockMakeContactFinalMovement = True Then
                    ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True)
                    ftnBotStop(tbpBotPose, intPowerStopped)
                End If

            End If
        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDockMakeContactFinalMovement :  " & ex.ToString)

        End Try

    End Function

    Public Function ftnPreDockPose() As typeBotPose
        Try
            Dim sngDistancToBackOff As Single

            ' Back-off distance is 5 units with the URG scanner, 10 with Kinect and 8 otherwise,
            ' negated for nose-first docking.
            If boolURGConnected Then
                sngDistancToBackOff = 5
            ElseIf boolKinectConnected Then
                sngDistancToBackOff = 10
            Else
                sngDistancToBackOff = 8
            End If

            If Not boolDockBackIn Then sngDistancToBackOff = -sngDistancToBackOff


            ftnPreDockPose = ftnConvertToPose(ftnLocationFromLocation(tmcDock, intDockOrientation, sngDistancToBackOff), intDockOrientation)

            ' If the pre-dock point lies closer to a wall than the bot radius (squared values,
            ' best particle), the offset is halved once, for example 8 to 4, without checking
            ' again.
            If intDistanceFromWallSquaredArray_i2(intBestParticle, ftnPreDockPose.Location.X, ftnPreDockPose.Location.Y) < intBotRadiusSquared_i2 Then

                ftnPreDockPose = ftnConvertToPose(ftnLocationFromLocation(tmcDock, intDockOrientation, sngDistancToBackOff / 2), intDockOrientation)
            End If

            ' On an exception the default typeBotPose is returned.
            Exit Function

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPreDockPose")
        End Try

    End Function


    Public Function ftnDockContactLocation() As typeMapCoordinate

        If boolDockBackIn Then
            ' Offsets the dock point by the bot radius, negative for back-in, which is the
            ' opposite sign to ftnPreDockPose's offset.
            ftnDockContactLocation = ftnLocationFromLocation(tmcDock, intDockOrientation, -sngBotRadius_i)
        Else
            ftnDockContactLocation = ftnLocationFromLocation(tmcDock, intDockOrientation, (sngBotRadius_i))
        End If
        Exit Function


    End Function


    Function ftnDocked(sngBotBatteryPreDock As Single) As Boolean

        Try
            ' With boolVectorSelected the loop is skipped and False is returned.
            ftnDocked = False

            Dim sngStartTime As DateTime
            ' This local hides the shared sngBotBatteryVoltage inside this function;
            ' ftnAvgBotVoltage still reads the shared one.
            Dim sngBotBatteryVoltage As Single
            Dim intLaptopChargeStart As Integer

            '[Obsolete]
            If Not boolVectorSelected Then

                ' Baseline laptop charge as a whole percent, for example 0.734 becomes 73.
                intLaptopChargeStart = Int(ftnLaptopBatteryLifePercent() * 100)


                ' Checking stops after 25 seconds, on detection, or on stop, pause or shutdown.
                sngStartTime = Now.AddSeconds(25) '   sngPresentTime + 25

                Do While Now < sngStartTime And ftnDocked = False And Not boolShutDown And Not boolStop And Not boolPause And Not boolShutDown

                    frmDebug.subWriteLogs("  ftnDocked : Int(SystemInformation.PowerStatus.BatteryLifePercent * 100) = " & Int(ftnLaptopBatteryLifePercent() * 100))
                    frmDebug.subWriteLogs("  ftnDocked : intLaptopChargeStart = " & intLaptopChargeStart)
                    frmDebug.subWriteLogs("  ftnDocked : SystemInformation.PowerStatus.BatteryChargeStatus = " & ftnLaptopBatteryChargeStatus().ToString)


                    'loop to see if battery power has increased

                    sngBotBatteryVoltage = ftnAvgBotVoltage()


                    frmDebug.subWriteLogs("  ftnDocked : sngBotBatteryVoltage = " & sngBotBatteryVoltage)


                    strStatusDriving = "Bot Voltage = " & sngBotBatteryVoltage

                    If boolSimulatedMovement Then
                        ftnDocked = True

                    ElseIf sngBotBatteryVoltage < sngBotBatteryPreDock Then
                        ftnDocked = False

                    ElseIf InStr(ftnLaptopBatteryChargeStatus().ToString, "Charging") <> 0 Then


                        If boolDebugDock Then

                            frmDebug.subWriteLogs(" ftnDocked - Laptop is charging BatteryLifePercent = " & Int(ftnLaptopBatteryLifePercent() * 100))
                        End If

                        strStatusDriving = "Laptop is charging"
                        ftnDocked = True

                    ElseIf Int(ftnLaptopBatteryLifePercent() * 100) >= intLaptopChargeStart + 1 Then

                        If boolDebugDock Then

                            frmDebug.subWriteLogs(" ftnDocked - Laptop is charging 2  BatteryLifePercent = " & Int(ftnLaptopBatteryLifePercent() * 100))
                        End If

                        strStatusDriving = "Laptop is charging"
                        ftnDocked = True


                    ElseIf sngBotBatteryVoltage > sngBotBatteryPreDock * 1.012 Then

                        If boolDebugDock Then


                            frmDebug.subWriteLogs(" ftnDocked - Charging sngBotBatteryVoltage = " & sngBotBatteryVoltage)

                        End If

                        strStatusDriving = "Bot is charging"

                        ftnDocked = True


                    ElseIf sngBotBatteryVoltage > sngBotBatteryPreDock * 1.005 Then

                        subWait_ms(1500) 'wait 1.5 seconds and check again.  want to avoid float spikes.

                        sngBotBatteryVoltage = ftnAvgBotVoltage()

                        If Int(ftnLaptopBatteryLifePercent() * 100) >= intLaptopChargeStart And sngBotBatteryVoltage > sngBotBatteryPreDock * 1.005 Then
                            ftnDocked = True
                        End If


                        If boolDebugDock Then

                            frmDebug.subWriteLogs(" ftnDocked - Slow Charge sngBotBatteryVoltage = " & sngBotBatteryVoltage)

                        End If

                    ElseIf boolDebugDock Then


                        frmDebug.subWriteLogs(" ftnDocked - No charging detected sngBotBatteryVoltage = " &
                                              sngBotBatteryVoltage & ", Pre = " & sngBotBatteryPreDock & ", LapTop = " & Int(ftnLaptopBatteryLifePercent() * 100))


                    End If
                Loop

            End If

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDocked :  " & ex.ToString)

        End Try

    End Function

    Public Function ftnAvgBotVoltage() As Single
        Dim i As Integer
        ftnAvgBotVoltage = 0

        ' Sends "battery" four times and averages the shared voltage read after each, for example
        ' 12.1, 12.2, 12.1 and 12.0 give 12.1.
        For i = 1 To 4
            ftnSendCommand("battery")
            ftnAvgBotVoltage += sngBotBatteryVoltage
        Next
        ftnAvgBotVoltage /= 4


    End Function

End Class
