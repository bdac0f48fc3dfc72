' Drives the robot to a map destination and reports whether it got there.
' ftnDriveToUserChosenDestination checks the global tbpDestination and calls
' ftnDriveToDestinationTop. That function makes one drive with ftnDriveToDestination, localizes,
' retries at most twice, and restores the saved modes and speeds. Each drive plans a path and runs
' subDriveToDestinationLoop, which calls ftnControlDriving for one move whenever the robot is
' idle; ftnControlDriving hands off to ftnDriveObstacleAvoid when an obstacle is detected. All of
' them share the global tbpBotPose, and boolDrivingToDestination is set by the inner drive and
' cleared by the top-level call so that a second top-level call cannot start while one is running.
Option Strict On
Option Explicit On

Module modDriveToDestination

    ''' <summary>
    ''' Counts the repeat drives in ftnDriveToDestinationTop. It is reset to 0 on each call there,
    ''' so at most two repeats follow the first drive.
    ''' </summary>
    Dim intDriveRetry As Integer = 0

    ''' <summary>
    ''' Its signature matches ftnDriveToDestinationTop so that the function can be marshalled
    ''' through Control.Invoke on the main form.
    ''' </summary>
    Public Delegate Function DelegateDriveToDestinationTop(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpDestinationLocal As typeBotPose, ByRef boolTurnToOrientation As Boolean _
                    , ByRef sngCloseEnoughDistance_i As Single, ByRef boolFinalDestination As Boolean) As Object
    ''' <summary>
    ''' Its signature matches ftnDriveToUserChosenDestination for the same Control.Invoke
    ''' marshalling.
    ''' </summary>
    Public Delegate Function DelegateDriveToUserChosenDestination() As Object

    ''' <summary>
    ''' Returns the result of ftnDriveToDestinationTop. It returns False when the destination is
    ''' rejected, after a marshalled call, or after an exception.
    ''' </summary>
    Public Function ftnDriveToUserChosenDestination() As Boolean
        Try
            ' When called off the UI thread, the function calls itself again on frmMain's thread
            ' through Invoke. This caller then falls through to Return False.
            If frmTorreRioTop.frmMain.InvokeRequired Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ===================  ftnDriveToUserChosenDestination:  INVOKE ")
                Dim InvokeVariable As New DelegateDriveToUserChosenDestination(AddressOf ftnDriveToUserChosenDestination)
                frmTorreRioTop.frmMain.Invoke(InvokeVariable)
            Else
                Dim boolCancelDrive As Boolean = False
                ' The destination is clamped to the map array first, so the wall-distance and
                ' occupancy lookups below stay inside the arrays.
                tbpDestination.Location = ftnCheckMapArrayLimits(tbpDestination.Location)
                ' Rejects a destination closer to a wall than the robot radius, comparing squares
                ' so no square root is needed, or one on an occupied cell. Both checks use the
                ' best particle's map and are skipped in SLAM mode.
                If (intDistanceFromWallSquaredArray_i2(intBestParticle, tbpDestination.Location.X, tbpDestination.Location.Y) < intBotRadiusSquared_i2 _
                        Or boolOccupiedCell(intBestParticle, tbpDestination.Location.X, tbpDestination.Location.Y)) And boolSlamMode = False Then
                    strStatusDriving = "In Wall"
                    subSpeak("play phrase ' I'm sorry Dave. I'm afraid I can't do that '")
                Else
                    ' A user-chosen drive clears stop, dock, follow and object-detection modes
                    ' before starting.
                    boolStop = False
                    boolDockMode = False
                    boolFollowMode = False
                    boolDetectObjectMode = False
                    frmDebug.subWriteLogs(vbCrLf & vbCrLf & vbCrLf & " ******************************************************************************************" & vbCrLf)
                    frmDebug.subWriteLogs(" TORRERIO       (Version " & My.Application.Info.Version.ToString(3) & ")")
                    subSpeak("play phraseA OK")
                    ' An orientation of exactly 999 turns off the final turn. The arrival
                    ' threshold is a third of the bot diameter with a floor of 5. For example, a
                    ' diameter of 30 gives 10, and a diameter of 12 gives 4, which is raised to 5.
                    Return ftnDriveToDestinationTop(tbpBotPose, tbpDestination, (tbpDestination.Orientation <> 999.0!), Math.Max((sngBotDiameter_i / 3), 5), True)
                End If
            End If
        Catch exc As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDriveToUserChosenDestination :  " & exc.ToString)
        End Try
        Return False
    End Function 'ftnDriveToUserChosenDestination

    ''' <summary>
    ''' The return value is named boolCancelDrive, but it is True when the robot reached the
    ''' destination (or was already there). It is False when another drive is in progress or the
    ''' destination was not reached.
    ''' </summary>
    Public Function ftnDriveToDestinationTop(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpDestinationLocal As typeBotPose, ByRef boolTurnToOrientation As Boolean _
                    , ByRef sngCloseEnoughDistance_i As Single, ByRef boolFinalDestination As Boolean) As Boolean

        Dim boolUseInvoke As Boolean = False
        Dim boolCancelDrive As Boolean
        Dim boolUpdateLocation As Boolean

        Try

            ' boolUseInvoke is a local set to False just above, so this branch is not taken and
            ' the drive runs on the calling thread.
            If boolUseInvoke And frmTorreRioTop.frmMain.InvokeRequired Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ===================  ftnDriveToDestinationTop:  INVOKE ")
                Dim InvokeVariable As New DelegateDriveToDestinationTop(AddressOf ftnDriveToDestinationTop)
                frmTorreRioTop.frmMain.Invoke(InvokeVariable, tbpEstimatedPose, tbpDestinationLocal, boolTurnToOrientation, sngCloseEnoughDistance_i, boolFinalDestination)
            Else

                ' A new drive starts only if none is running and the robot is farther than the
                ' threshold. Otherwise the Else branch below reports "already driving" (False) or
                ' "already there" (True).
                If boolDrivingToDestination = False And ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpDestinationLocal.Location) > sngCloseEnoughDistance_i Then
                    ' This must stay paired with subRestoreModesAndSpeeds further down so that
                    ' modes changed during the drive are put back.
                    subSaveModesAndSpeeds()
                    frmDebug.subWriteShortPose(vbCrLf & ftnElapsedTimeS() & " =============  ftnDriveToDestinationTop: tbpDestinationLocal ", tbpDestinationLocal)
                    boolStop = False
                    If boolVectorSelected = True Then ftnVectorCommand("armheight 111 2 2") 'raise arm

                    boolCancelDrive = ftnDriveToDestination(tbpEstimatedPose, tbpDestinationLocal, boolTurnToOrientation, sngCloseEnoughDistance_i, boolFinalDestination)
                    ' Re-localizes after the first drive; boolUpdateLocation is returned ByRef and
                    ' shows whether localization succeeded.
                    tbpBotPose = ftnLocalizeTop(tbpEstimatedPose, intBestParticle, boolUpdateLocation)
                    ' With a scanner connected, a failed localization widens the pose uncertainty
                    ' to 48, 48 and 130. It then localizes again from particle 0 instead of the
                    ' best particle.
                    If (boolKinectConnected Or boolURGConnected) And boolUpdateLocation = False Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToDestinationTop:  Localization Fail ===========")
                        tbpBotPose.LocationUncertainty.X = 48
                        tbpBotPose.LocationUncertainty.Y = 48
                        tbpBotPose.OrientationUncertainty = 130
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, 0, boolUpdateLocation)
                    End If

                    intDriveRetry = 0
                    ' Repeats the drive from the newly localized pose while it is still outside
                    ' the threshold. With intDriveRetry starting at 0, the loop body runs at most
                    ' twice.
                    Do While ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location) > sngCloseEnoughDistance_i And intDriveRetry < 2
                        intDriveRetry = intDriveRetry + 1
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToDestinationTop:  Reposition required ============== Distance From Target =  " &
                           ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location))
                        boolCancelDrive = ftnDriveToDestination(tbpBotPose, tbpDestinationLocal, boolTurnToOrientation, sngCloseEnoughDistance_i, boolFinalDestination)
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, boolUpdateLocation)
                    Loop

                    ' A drive that did not report arrival still counts as reached if the final
                    ' localized distance is under 2.5, even when that is more than the threshold.
                    If boolCancelDrive = False Then boolCancelDrive = (ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location) < 2.5)
                    If boolSlamMode = False And boolCancelDrive = False Then
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===========================  ftnDriveToDestinationTop:  FAILED to reach destination  ")
                        subSpeak("play phraseA 'WARNING.  Failed to reach destination'")
                        ' On failure with boolGBotSelected, a deenergize command goes through
                        ' ftnTicCmd to each of the two devices named by strGBot825SNL and
                        ' strGBot825SNR.
                        If boolGBotSelected = True Then
                            Dim strTicCommand As String
                            strTicCommand = " -d " & strGBot825SNL & " --deenergize "
                            ftnTicCmd(strTicCommand, False)
                            strTicCommand = " -d " & strGBot825SNR & " --deenergize "
                            ftnTicCmd(strTicCommand, False)
                        End If
                    End If
                    subRestoreModesAndSpeeds()
                    ' Clears the flag that ftnDriveToDestination set when the path was found, so
                    ' the next top-level call can drive again.
                    boolDrivingToDestination = False
                Else
                    If boolDrivingToDestination Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToDestinationTop :  already driving ")
                        boolCancelDrive = False
                    Else
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToDestinationTop :   already there")
                        boolCancelDrive = True
                    End If
                End If
                frmDebug.subWriteFinishedMessage()
                strStatusDriving = CStr(intDrivingSequenceNumber) & " : Finished Driving "
                If boolDebugDrive = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnDriveToDestinationTop : END  " & CStr(boolCancelDrive))
            End If

        Catch exc As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDriveToDestinationTop :  " & exc.ToString)
            ' The flag is also cleared on an exception, so later calls are not refused as "already
            ' driving".
            boolDrivingToDestination = False
        End Try
        Return boolCancelDrive
    End Function 'ftnDriveToDestinationTop

    ''' <summary>
    ''' Returns True when the robot ends within the threshold of the destination; with
    ''' boolTurnToOrientation, the check comes after the final turn. It returns False when the drive
    ''' is cancelled, no sensor is connected, no path is found, or an exception occurs.
    ''' </summary>
    Public Function ftnDriveToDestination(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpDestinationLocal As typeBotPose, ByRef boolTurnToOrientation As Boolean _
                    , ByRef sngCloseEnoughDistance_i As Single, ByRef boolFinalDestination As Boolean) As Boolean
        Dim boolUpdateLocation As Boolean
        Try

            boolUpdateLocation = False
            tbpDestinationLocal.Location = ftnCheckMapArrayLimits(tbpDestinationLocal.Location)
            ' Writes the global tbpDestination, so other code sees the current target.
            tbpDestination = tbpDestinationLocal

            ' Without a scanner the RCC localizes. Docking closes it (subCloseRcc) and the undock
            ' below would start it again, so it is started here, before the check, as subUnDock does.
            If Not ftnScannerConnected() Then ftnStartRcc()

            ' If there is no scanner, no RCC connection, no simulated movement and no
            ' boolVectorSelected, the function warns and tries to start the scanner, and no drive
            ' is made. That branch is only reached when neither stop nor shutdown is set;
            ' otherwise it falls to the cancel branch below.
            If ftnScannerConnected() = False And booRccConnected = False And boolSimulatedMovement = False And boolVectorSelected = False And
                        boolStop = False And boolShutDown = False Then
                subSpeak("play phraseA 'WARNING.  No localizing sensor connected. '")
                frmDebug.subWriteLogs(Now & " ftnDriveToDestination: WARNING.  No localizing sensor connected.")
                ftnURGInitializeTop()
            Else
                If boolShutDown = False And boolStop = False Then
                    subCheckForPause()
                    strStatusDriving = "Drive to " & tbpDestinationLocal.Location.X & ", " & tbpDestinationLocal.Location.Y
                    tbpBotPose = tbpEstimatedPose

                    ' If the robot is still moving, its pose is dead-reckoned and 45 is added to
                    ' the orientation uncertainty. The robot is then stopped, so path planning
                    ' starts from a stationary pose.
                    If tmiMoveInfo.boolBotIsMoving = True Then
                        tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)
                        tbpBotPose.OrientationUncertainty += 45
                        tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                    End If

                    If ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location) > sngCloseEnoughDistance_i And boolShutDown = False Then
                        ' The control state, start time and sequence number are reset, and the
                        ' robot undocks, before a path is requested. strStatusDriving later
                        ' reports intDrivingSequenceNumber from this drive.
                        subInitializeDrivingControl(tbpBotPose)
                        timeDrivingStarted = Now()
                        intDrivingSequenceNumber = 0
                        frmDock.subUnDock(tbpBotPose)
                        If ftnGeneratePathToDestination(tbpDestinationLocal.Location, tbpBotPose.Location) = True Then
                            ' The flag is set just before the loop because
                            ' subDriveToDestinationLoop keeps running only while it stays True.
                            boolDrivingToDestination = True
                            subDriveToDestinationLoop(tbpDestinationLocal.Location, sngCloseEnoughDistance_i, tbpDestinationLocal)
                        Else
                            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===========================  ftnDriveToDestination:  No path found  ")
                        End If
                        ' Arrival is read from the global tbpBotPose, which the drive loop updates
                        ' after each move, not from the pose passed in.
                        boolUpdateLocation = (ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location) <= sngCloseEnoughDistance_i)
                    Else
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===========================  ftnDriveToDestination:    already there  ")
                        boolUpdateLocation = (ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location) <= sngCloseEnoughDistance_i)
                    End If

                    ' The final turn is only made after arriving. The tolerance is 1 degree, or
                    ' 2.5 degrees with boolVectorSelected; for example, a 2-degree error triggers
                    ' a turn unless boolVectorSelected is set.
                    If boolUpdateLocation = True And boolTurnToOrientation = True And boolShutDown = False Then
                        Dim sngTempAngle As Single = tbpBotPose.Orientation - tbpDestinationLocal.Orientation
                        Dim sngAngleDiff_180 As Single = ftnConvertTo180(sngTempAngle)
                        If (Math.Abs(sngAngleDiff_180) > 1.0! And boolVectorSelected = False) Or Math.Abs(sngAngleDiff_180) > 2.5 Then
                            frmDebug.subWriteLogs(Now() & " ftnDriveToDestination: Turn to Orientation " & tbpDestinationLocal.Orientation)
                            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, tbpDestinationLocal.Orientation)
                            ' check angle again
                            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                            ' After the localize above, one more turn is made only if the error is
                            ' still over 5 degrees. Arrival is then checked again because turning
                            ' can move the estimated location.
                            sngTempAngle = tbpBotPose.Orientation - tbpDestinationLocal.Orientation
                            sngAngleDiff_180 = ftnConvertTo180(sngTempAngle)
                            If Math.Abs(sngAngleDiff_180) > 5.0! Then
                                tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, tbpDestinationLocal.Orientation)
                            End If
                            boolUpdateLocation = (ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location) <= sngCloseEnoughDistance_i)
                        End If
                    End If

                    If boolUpdateLocation = True And boolFinalDestination = True And boolShutDown = False Then
                        ' On the final destination, the robot is stopped with a third of
                        ' intPowerStopped. CInt rounds the result, so for example 100 gives 33.
                        ftnBotStop(tbpBotPose, CInt(intPowerStopped / 3))
                        ' "Nailed it" means within half the threshold; for example, with a
                        ' threshold of 10 a final distance of 4 qualifies and 7 gives "close
                        ' enough". Both phrases are silent in SLAM mode.
                        If boolSlamMode = False And ftnDistanceBetweenLocations_i(tbpBotPose.Location, tbpDestinationLocal.Location) <= (sngCloseEnoughDistance_i / 2) Then
                            subSpeak("play phraseA 'nailed it.'")
                        Else
                            If boolSlamMode = False Then subSpeak("play phraseA 'close enough'")
                        End If
                        If boolDockMode = False Then
                            frmDebug.subWriteFinishedMessage()
                            strStatusDriving = CStr(intDrivingSequenceNumber) & " : Finished Driving "
                        End If
                    End If

                    ' Linear velocity is returned to its maximum after every drive that was not
                    ' cancelled, and the derived speeds are recalculated.
                    sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
                    subRecalculateBotSpeeds()
                Else
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " Drive to new destination: CANCELLED     ")
                    If boolStop = True Then subSpeak("play phraseA 'please exit stop mode first'")
                    ' A cancelled drive also clears dock mode.
                    boolDockMode = False
                End If
            End If
        Catch exc As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDriveToDestination :  " & exc.ToString)
        End Try
        Return boolUpdateLocation
    End Function 'ftnDriveToDestination


    ''' <summary>
    ''' Each pass of the loop issues one move when the robot is idle. The loop ends when the robot
    ''' is within the threshold or when stop, shutdown, or the clearing of boolDrivingToDestination
    ''' ends it. The destination parameters are ByRef, so follow-mode changes to the destination
    ''' reach the caller.
    ''' </summary>
    Public Sub subDriveToDestinationLoop(ByRef tmcDestinationLocal As typeMapCoordinate, ByRef sngCloseEnoughDistance_i As Single, ByRef tbpDestinationLocal As typeBotPose)
        Try
            Dim tbpTargetPose As typeBotPose = tbpBotPose

            ' The distance is measured from the global tbpBotPose, which is only updated here
            ' after a move has been issued and localized.
            Do While ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcDestinationLocal) > sngCloseEnoughDistance_i And boolStop = False And boolDrivingToDestination And boolShutDown = False
                ' A copy of the current pose is taken so that each pass plans from one consistent
                ' estimate.
                Dim tbpEstimatedPose As typeBotPose = tbpBotPose
                subCheckForPause()
                ' In follow mode this can replace the destination with the tracked location; the
                ' pose destination is then rebuilt with the original orientation kept.
                tmcDestinationLocal = ftnFollowModeDestinationUpdate(tmcDestinationLocal, tbpEstimatedPose)
                tbpDestinationLocal = ftnConvertToPose(tmcDestinationLocal, tbpDestinationLocal.Orientation)
                ' The next intermediate pose is taken from the planned path for this estimate and
                ' destination.
                tbpTargetPose = ftnFindTargetPose(tbpEstimatedPose, tmcDestinationLocal)
                If boolDebugDrive = True Or boolDebugPath = True Then
                    frmDebug.subWritePose(ftnElapsedTimeS() & " subDriveToDestinationLoop:  tbpEstimatedPose  ", tbpEstimatedPose)
                    frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " subDriveToDestinationLoop:   tmcDestinationLocal  ", tmcDestinationLocal)
                    frmDebug.subWritePose(ftnElapsedTimeS() & " subDriveToDestinationLoop:   tbpTargetPose  ", tbpTargetPose)
                End If

                ' A new move is issued only when the robot is idle. While a move is still running,
                ' the loop just repeats its checks.
                If tmiMoveInfo.boolBotIsMoving = False Then
                    tbpBotPose = ftnControlDriving(tmcDestinationLocal, tbpEstimatedPose, tbpTargetPose)
                    If (boolSlamMode = False Or boolDrivingToDestination = True) Then
                        ' After the move, the robot is localized and the path is updated against
                        ' the target the move recorded in tmiMoveInfo.
                        tbpBotPose = ftnPostMoveLocalizeAndPath(tbpBotPose, tmiMoveInfo.tbpTargetPose)
                    End If

                End If
            Loop
            If boolDebugDrive = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subDriveToDestinationLoop:  END - Distance = " & CStr(ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcDestinationLocal)))

        Catch exc As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subDriveToDestinationLoop :  " & exc.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the destination to use, which is the new one if it was accepted and the unchanged
    ''' one otherwise. Outside follow mode, or without a scanner, the input comes back untouched and
    ''' no path is planned.
    ''' </summary>
    Public Function ftnFollowModeDestinationUpdate(ByRef tmcDestinationLocal As typeMapCoordinate, ByVal tbpEstimatedPose As typeBotPose) As typeMapCoordinate
        Dim tmcTempDestination As typeMapCoordinate = tmcDestinationLocal
        If boolFollowMode = True And ftnScannerConnected() = True Then
            Dim tmcScannedDestination As typeMapCoordinate = ftnScanDetectedLocation(tmcDestinationLocal)
            ' The scanned location is pulled back by a stop distance of 30, so the robot aims
            ' short of the tracked object.
            Dim tmcNewDestination As typeMapCoordinate = ftnLocationMinusStopDistance(tmcScannedDestination, 30)
            ' The new point is accepted only if it moved more than 5 from the current destination,
            ' lies more than 3 from the robot, and needs a turn under 145 degrees. A path to it
            ' must also exist.
            If ftnDistanceBetweenLocations_i(tmcDestinationLocal, tmcNewDestination) > 5 And ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tmcNewDestination) > 3 _
                    And Math.Abs(ftnTurnAngle(tbpEstimatedPose, tmcNewDestination)) < 145 Then
                If ftnGeneratePathToDestination(tmcNewDestination, tbpEstimatedPose.Location) Then
                    tmcTempDestination = tmcNewDestination
                    tmcDestinationLocal = tmcNewDestination
                    If boolDebugDrive = True Then frmDebug.subWriteCoordinate(ftnElapsedTimeS() & "  ftnFollowModeDestinationUpdate:    New Destination   ", tmcTempDestination)
                End If
            End If
            ' The path is regenerated to whichever destination is kept, so each pass works with a
            ' path for the current destination.
            Dim boolPathCreated As Boolean = ftnGeneratePathToDestination(tmcTempDestination, tbpEstimatedPose.Location)
        End If
        Return tmcTempDestination
    End Function

    ''' <summary>
    ''' Chooses one motion toward tbpTargetPose and returns the pose after it. tbpTargetPose is
    ''' ByRef, and the turn cases rewrite its orientation for the caller. On an exception the last
    ''' assigned pose is returned, which starts as the estimate.
    ''' </summary>
    Public Function ftnControlDriving(ByRef tmcDestination As typeMapCoordinate, ByVal tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As typeBotPose

        Dim tbpTargetPoseTemp As typeBotPose
        Dim sngTurnAngle As Single
        Dim tomTypeOfMoveBot As TypeOfMove
        Try
            tbpTargetPoseTemp = tbpEstimatedPose
            If boolDebugDrive = True Then frmDebug.subWriteCoordinate(vbCrLf & ftnElapsedTimeS() & " =============  ftnControlDriving: tmcDestination ", tmcDestination)

            ' The move type is computed before the stop and obstacle checks because the obstacle
            ' check depends on it.
            sngTurnAngle = ftnTurnAngleV2(tbpEstimatedPose, tbpTargetPose)
            tomTypeOfMoveBot = ftnTypeOfMove(tbpEstimatedPose, tbpTargetPose)
            If boolDebugDrive = True Or boolDebugPath = True Then frmDebug.subWriteLogs(" ftnControlDriving: tomTypeOfMove = " & tomTypeOfMoveBot.ToString)

            If boolStop Then
                ' Dead reckoning
                tbpTargetPoseTemp = ftnLocalizeUsingDeadReckoning(tbpEstimatedPose, 0, True)
                ' With stop set, the robot only dead-reckons and halts, whatever move type was
                ' chosen.
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnControlDriving  boolStop  ")
                tbpTargetPoseTemp = ftnBotStop(tbpTargetPoseTemp, intPowerStopped)
            ElseIf boolHeroSelected = False And tmiMoveInfo.boolBotIsMoving = False And tomTypeOfMoveBot <> TypeOfMove.TURN And ftnObstacleDetected(tbpEstimatedPose, tomTypeOfMoveBot, tbpEstimatedPose, tbpTargetPose) Then
                tbpTargetPoseTemp = ftnDriveObstacleAvoid(tbpTargetPoseTemp, tbpTargetPose, tomTypeOfMoveBot, tmcDestination)
            Else
                Select Case tomTypeOfMoveBot

                    Case TypeOfMove.TURN
                        Dim sngOrientationAbs As Single

                        ' ***********  Turn ********************
                        Dim sngDistance As Single = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpTargetPose.Location)

                        ' A plain turn is used for turns under 100 degrees, targets more than 12
                        ' away, or SLAM mode. Otherwise a large turn toward a near target becomes
                        ' "turn and backup".
                        If Math.Abs(sngTurnAngle) < 100 Or sngDistance > 12 Or boolSlamMode = True Then

                            tbpTargetPose = tbpEstimatedPose
                            ' The turn keeps the current location and aims at current orientation
                            ' plus the turn angle. For example, 350 plus 20 gives 370 before
                            ' ftnConvertTo360.
                            tbpTargetPose.Orientation = ftnConvertTo360(tbpTargetPoseTemp.Orientation + sngTurnAngle)

                            tbpTargetPoseTemp = ftnBotTurn(tbpTargetPoseTemp, True, tbpTargetPose)
                        Else
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ***** Turn and Backup: . *************************** " & CStr(sngTurnAngle))
                            ' The robot turns to face away from the target by subtracting 180 from
                            ' the absolute heading. For example, a heading of 90 with a turn angle
                            ' of 150 gives 60; ftnBotFwd then moves toward the target from that
                            ' heading.
                            sngOrientationAbs = tbpTargetPoseTemp.Orientation + sngTurnAngle - 180.0!
                            Dim sngAngleToPoint As Single = ftnConvertTo360(sngOrientationAbs)
                            tbpTargetPose.Orientation = sngAngleToPoint
                            ' The pre-turn is skipped when the turn angle is within 2 degrees of
                            ' ±180, for example 179. In that case the robot already faces almost
                            ' directly away.
                            If Math.Abs(Math.Abs(sngTurnAngle) - 180.0!) > 2.0! Then
                                tbpTargetPoseTemp = ftnBotTurnToOrientation(tbpTargetPoseTemp, sngAngleToPoint)
                            End If
                            tbpTargetPoseTemp = ftnBotFwd(tbpTargetPoseTemp, tbpTargetPose)
                        End If

                    Case TypeOfMove.FWD

                        tbpTargetPoseTemp = ftnBotFwd(tbpTargetPoseTemp, tbpTargetPose)
                        ' Velocity and acceleration are reset to their maximums after each forward
                        ' or curve move, since other code may have lowered them.
                        sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
                        sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationMax_cmps2
                        subRecalculateBotSpeeds()

                    Case TypeOfMove.CURVE
                        tbpTargetPoseTemp = ftnBotCurve(tbpTargetPoseTemp, tbpTargetPose)
                        sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
                        sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationMax_cmps2
                        subRecalculateBotSpeeds()
                    Case TypeOfMove.HALT
                        tbpTargetPoseTemp = ftnLocalizeUsingDeadReckoning(tbpTargetPoseTemp, 0, True)
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnControlDriving:  TypeOfMove.HALT")
                        tbpTargetPoseTemp = ftnBotStop(tbpTargetPoseTemp, intPowerStopped)
                    ' For an unknown move type, the pose is dead-reckoned and its uncertainty
                    ' widened. The extra 15 applies if the robot was moving, then 45 more for
                    ' orientation and 12 for each location axis. The global pose is written and
                    ' intMovementsSinceLocalization is set to 99 before stopping.
                    Case Else
                        frmDebug.subWriteLogs(" **********************  ftnControlDriving:  Unexpected TypeOfMove")
                        tbpTargetPoseTemp = ftnLocalizeUsingDeadReckoning(tbpTargetPoseTemp, 0, True)
                        If tmiMoveInfo.boolBotIsMoving Then
                            tbpTargetPoseTemp.OrientationUncertainty += 15
                        End If
                        tbpTargetPoseTemp.OrientationUncertainty += 45
                        tbpTargetPoseTemp.LocationUncertainty.X += 12
                        tbpTargetPoseTemp.LocationUncertainty.Y += 12
                        tbpBotPose = tbpTargetPoseTemp
                        intMovementsSinceLocalization = 99
                        tbpTargetPoseTemp = ftnBotStop(tbpTargetPoseTemp, intPowerStopped)
                End Select
            End If
            If boolDebugDrive = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnControlDriving  END  ")

        Catch exc As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnControlDriving :  " & exc.ToString)
        End Try
        Return tbpTargetPoseTemp
    End Function 'ftnControlDriving

    ''' <summary>
    ''' Backs away from a detected obstacle in steps of -2 through ftnMoveNonDestination, widening
    ''' the uncertainty and re-localizing between steps. In follow mode it waits for the obstacle to
    ''' clear; otherwise it may add the obstacle to the map. It returns the pose after the backups,
    ''' and tbpTargetPose and tomTypeOfMove are updated ByRef.
    ''' </summary>
    Function ftnDriveObstacleAvoid(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose,
                                   ByRef tomTypeOfMove As TypeOfMove, ByRef tmcDestination As typeMapCoordinate) As typeBotPose

        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************ftnDriveObstacleAvoid: move back 1")
        Dim tbpPoseTemporary As typeBotPose = tbpEstimatedPose
        ' do a small move back to get consistent locations near wall
        tbpPoseTemporary = ftnMoveNonDestination(tbpPoseTemporary, -2)
        ' Each backup adds 10 to each location uncertainty and 20 to orientation uncertainty, so
        ' the localizer can search a wider area.
        tbpPoseTemporary.LocationUncertainty.X += 10
        tbpPoseTemporary.LocationUncertainty.Y += 10
        tbpPoseTemporary.OrientationUncertainty += 20
        Dim boolUpdateLocation As Boolean = False
        tbpPoseTemporary = ftnLocalizeTop(tbpPoseTemporary, intBestParticle, boolUpdateLocation)
        ' A second backup is made only if the obstacle is still detected and the move is not a
        ' TURN.
        If ftnObstacleDetected(tbpEstimatedPose, tomTypeOfMove, tbpBotPose, tbpTargetPose) And tomTypeOfMove <> TypeOfMove.TURN Then
            frmDebug.subWriteLogs(" =======  ###########  ftnDriveObstacleAvoid :  Move back 2 ")
            tbpPoseTemporary = ftnMoveNonDestination(tbpPoseTemporary, -2)
        End If
        ' This only logs a warning when the localized pose is more than 5 away from the target, or
        ' more than 15 degrees off it. The location part counts only if localization succeeded.
        If (boolUpdateLocation And ftnDistanceBetweenLocations_i(tbpPoseTemporary.Location, tbpTargetPose.Location) > 5) _
                Or Math.Abs(ftnConvertTo180((tbpPoseTemporary.Orientation - tbpTargetPose.Orientation))) > 15 Then
            frmDebug.subWriteLogs("  ftnDriveObstacleAvoid : WARNING - tbpEstimatedPose was not near expected tbpTargetPose ")
        End If

        Dim DateTimeEnd As Date
        DateTimeEnd = Now
        ' Follow mode waits at most 45 seconds for the obstacle to clear.
        DateTimeEnd = DateTimeEnd.AddSeconds(45)

        ' Each wait lasts 3 seconds, then the robot re-localizes and the target and move type are
        ' recomputed. Leaving follow mode, a clear obstacle, a TURN move, shutdown, or the
        ' deadline ends the wait.
        Do While ftnObstacleDetected(tbpEstimatedPose, tomTypeOfMove, tbpBotPose, tbpTargetPose) And tomTypeOfMove <> TypeOfMove.TURN And boolFollowMode = True _
                And Now < DateTimeEnd And boolShutDown = False
            strStatusDriving = "Waiting for Obstacle "
            subWait_ms(3000)
            subSpeak("play phrase tick")
            frmDebug.subWriteLogs("  ftnDriveObstacleAvoid : WARNING - Follow Mode Obstacle ")
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
            tbpTargetPose = ftnFindTargetPose(tbpBotPose, tmcDestination)
            tomTypeOfMove = ftnTypeOfMove(tbpEstimatedPose, tbpTargetPose)
        Loop

        ' If the obstacle is still there after any waiting, a third backup is made and the target
        ' is recomputed from a fresh localization.
        If ftnObstacleDetected(tbpEstimatedPose, tomTypeOfMove, tbpBotPose, tbpTargetPose) And tomTypeOfMove <> TypeOfMove.TURN Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************  ftnDriveObstacleAvoid:  ftnObstacleDetected - move back 3")
            tbpPoseTemporary = ftnMoveNonDestination(tbpPoseTemporary, -2)
            tbpPoseTemporary.LocationUncertainty.X += 10
            tbpPoseTemporary.LocationUncertainty.Y += 10
            tbpPoseTemporary.OrientationUncertainty += 20
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
            tbpTargetPose = ftnFindTargetPose(tbpBotPose, tmcDestination)
            tomTypeOfMove = ftnTypeOfMove(tbpEstimatedPose, tbpTargetPose)
            ' The obstacle is added to the map only outside follow mode, after the first
            ' localization succeeded. The pose uncertainty factor must also be below 300, and the
            ' obstacle must still be detected on a non-TURN move. AndAlso skips that last
            ' detection call when the earlier conditions fail.
            If boolFollowMode = False And boolUpdateLocation = True And
                    ftnPoseUncertaintyFactor(tbpPoseTemporary) < 300 And tomTypeOfMove <> TypeOfMove.TURN AndAlso ftnObstacleDetected(tbpEstimatedPose, tomTypeOfMove, tbpBotPose, tbpTargetPose) Then
                subSpeak("play phrase notify")
                ftnAddObstacleToMap(tbpEstimatedPose, tomTypeOfMove, tbpEstimatedPose, tbpTargetPose)
                subSpeak("play phrase prompt")
                frmDebug.subWriteLogs(" =======  ###########  ftnDriveObstacleAvoid :  Move back Again")
                tbpPoseTemporary = ftnMoveNonDestination(tbpPoseTemporary, -2)
            End If
        End If

        Return tbpPoseTemporary
    End Function 'ftnDriveObstacleAvoid


End Module 'modDriveToDestination
