' Predicts and reacts to collisions for a moving robot, and adds newly seen obstacles to the
' occupancy map. subCollisionPredictAndDetect is the entry point. It gets the nearest obstacle
' along the current move from ftnObstacleVectorTop, which picks either a scanner search
' (ftnScannerObstacleVector, re-checked by ftnCurveObstacleVector for curved moves) or a march
' through the map (ftnMapObstacleVector). ftnObstacleForwardDistance_i then turns that vector into
' a distance along the bot's swept corridor. Depending on the obstacle's bearing and distance, the
' bot is stopped through subCollisionPrevent, sent into collision recovery, or checked for bumper
' hits, while ftnAddObstacleToMap marks scanned beam ends as occupied cells and replans. The
' range-vector searches share module-level pose, scan and map state, and they use a range of 9999
' (99999 in ftnObstacleVectorTop) to mean no obstacle.
#Region "   Option Definitions "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

Public Module modObstacle

#Region "   Declarations "

    Dim boolEnableBumperSwitch As Boolean = False
    ''' <summary>
    ''' Re-entrancy guard for subCollisionPredictAndDetect. It is set when a pass starts and cleared
    ''' on both the normal path and the exception path, so a call that overlaps a running pass
    ''' returns without doing anything.
    ''' </summary>
    Private boolCollisionPredictAndDetectBusy As Boolean = False
    ''' <summary>
    ''' Running average, in seconds, of how long obstacle-vector generation takes. It starts at
    ''' 0.15, is blended with each new measurement, and widens the safe stopping distance.
    ''' </summary>
    Private sngTimeToGenerateObstacleDistanceS As Single = 0.15
    ''' <summary>
    ''' Parameterless delegate matching subCollisionPrevent, so that routine can pass itself to the
    ''' main form's Invoke when it is called off the UI thread.
    ''' </summary>
    Delegate Sub DelegateCollisionPredicted()

#End Region

#Region "   Procedures and Functions intended for Public access "

    '    ##########################################################################################################################
    Public Sub subCollisionPredictAndDetect()
        '           06/01/19            Revised
        '           08/05/19            Reduce  InflationDistance to 1 from 2
        '           09/21/19            Remove DR code - BMP subBumperSwitchCheck integrated into this procedure
        '           09/30/19            Move bumper code below the collision detection
        '           10/13/19            Remove frmDebug arguement in ftnGenerateObstacleDistanceArray_f
        '           10/16/20            Compare sngRangeToObstacle to sngMinRange in collision predict
        '           01/04/2021          Integrating frmTorreRio and frmTorreRioLite into one interface

        Dim boolPredictionDebugged As Boolean = True
        ' Each call makes one pass. It works out the move geometry, finds the nearest obstacle
        ' along the move, and sizes a safe distance from speed and measured latency. It then takes
        ' at most one action from an ordered ElseIf chain: stop for an obstacle behind, recover
        ' from contact inside the bot radius, handle a bumper hit, or stop ahead of a predicted
        ' forward or curve collision. The bumpers are polled only when the range vector shows no
        ' contact, and the predictive stop runs only when nothing earlier fired.
        Try
            'debugging obstacle issues
            If boolCollisionDetectionEnable And Not boolCollisionPredictAndDetectBusy And Not boolSimulatedMovement Then        'obstacle detection enabled - Not (boolHouseSelected and not TCPConnected)
                ' Set before any work, so a second caller that enters while this pass runs sees
                ' the flag and returns.
                boolCollisionPredictAndDetectBusy = True
                ' Start time for the latency measurement that is folded into
                ' sngTimeToGenerateObstacleDistanceS below.
                Dim datTimeStarted As Date = Now
                Dim tmiMoveInfo As typeMoveInfo = ftnGetMoveInfo()
                ' Checks run only when the starting pose faces the target within 90 degrees either
                ' side. A target behind the start, or the Vector robot, gets no prediction, but
                ' the busy flag is still cleared afterwards.
                If Not boolVectorSelected AndAlso Math.Abs(ftnTurnAngle(tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose.Location)) < 90 Then                                  'start before or behind target
                    ' Length of the whole segment. It caps both distances below so neither can
                    ' exceed the move itself.
                    Dim sngMaxDistanceToTravel As Single = ftnDistanceBetweenLocations_i(tmiMoveInfo.tbpTargetPose.Location, tmiMoveInfo.tbpStartingPose.Location)
                    ' Remaining distance from the current pose, capped at the segment length. For
                    ' example, a 50 segment with the current pose 60 from the target gives 50.
                    Dim sngDistanceLeftToTravel As Single = Math.Min(ftnDistanceBetweenLocations_i(tmiMoveInfo.tbpTargetPose.Location, tbpBotPose.Location), sngMaxDistanceToTravel)
                    Dim trvObstacleVector As typeRangeVector = ftnObstacleVectorTop(tbpBotPose, tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose)
                    ' Corridor distance to the obstacle, capped at the segment length. A far or
                    ' absent obstacle (9999) therefore becomes the segment length, and can never
                    ' satisfy the predictive test, which needs it below the remaining distance
                    ' less 2.
                    Dim sngDistanceToObstacle_i As Single = Math.Min(ftnObstacleForwardDistance_i(trvObstacleVector), sngMaxDistanceToTravel)
                    ' Averages the previous estimate with this pass's elapsed time, which covers
                    ' ftnGetMoveInfo and the obstacle search. For example, 0.15 s before and 0.05
                    ' s measured gives 0.10 s.
                    sngTimeToGenerateObstacleDistanceS = CSng(((sngTimeToGenerateObstacleDistanceS + Now.Subtract(datTimeStarted).TotalSeconds) / 2))
                    Dim sngInflationDistance As Single = 10 'cm
                    Dim sngSafetyDistanceInches As Single = 3
                    ' Distance covered during the detection window: velocity times the two fixed
                    ' delays plus the averaged generation time. At 20 cm/s with 0.15 s this is 20
                    ' * 0.45 = 9 cm.
                    Dim sngDistanceTraveledInDetectionTimeCM As Single = CSng(sngBotLinearVelocity_cmps * (0.1 + 0.2 + sngTimeToGenerateObstacleDistanceS))
                    ' The safe distance is the 10 inflation plus three times the window travel
                    ' after the ftnCmToInches conversion. It grows with speed and with slower
                    ' obstacle generation.
                    Dim sngSafeDistance As Single = sngInflationDistance + (sngSafetyDistanceInches * ftnCmToInches(sngDistanceTraveledInDetectionTimeCM))
                    ' Filled through ByRef by ftnBumperHit when the bumper branch is evaluated,
                    ' then passed on as the recovery code.
                    Dim bytBumperCode As Byte = 0
                    If boolDebugObstacle And tmiMoveInfo.boolBotIsMoving Then
                        frmDebug.subWriteVector("     subCollisionPredictAndDetect : trvObstacleVector = ", trvObstacleVector)
                        frmDebug.subWriteLogs("     subCollisionPredictAndDetect:  - sngDistanceToObstacle_i " & sngDistanceToObstacle_i)
                        frmDebug.subWriteLogs("     subCollisionPredictAndDetect:  - sngDistanceLeftToTravel " & sngDistanceLeftToTravel)
                        frmDebug.subWriteLogs("     subCollisionPredictAndDetect:  - sngSafeDistance " & sngSafeDistance)
                    End If

                    ' A bearing beyond 175 degrees either way lies directly behind the bot, as
                    ' ftnMapObstacleVector reports for its backward march at 180. Such a bearing
                    ' stops the bot at once, whatever the range.
                    If Math.Abs(trvObstacleVector.sngAngle) > 175 Then
                        frmDebug.subWriteVector(ftnElapsedTimeS() & " /// Collision was Predicted 1: Range = ", trvObstacleVector)
                        subCollisionPrevent()
                    ElseIf trvObstacleVector.sngRange_i < sngBotRadius_i Then
                        ' boolPredictionDebugged is set True above, so this block runs on every
                        ' contact. subDebugObstacleVector still writes its details only when
                        ' boolDebugObstacle is set.
                        If boolPredictionDebugged Or boolDebugCollision Then
                            frmDebug.subWriteVector(ftnElapsedTimeS() & " subCollisionPredictAndDetect:  Collision Detected: trvObstacleVector ", trvObstacleVector)  'SPEED
                            subDebugObstacleVector(tbpBotPose, "???", trvObstacleVector, tmiMoveInfo.tomTypeOfMove, tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose)
                        End If
                        ' The bands are tested in order, so the overlap at 0 goes to the first
                        ' match. From -20 to 20 gives code 4, above 20 up to 90 gives 5, and below
                        ' -20 down to -90 gives 6; for example, 35 degrees gives 5. Bearings
                        ' beyond 90 but within 175 take no recovery.
                        If trvObstacleVector.sngAngle >= -20 And trvObstacleVector.sngAngle <= 20 Then
                            tbpBotPose = ftnCollisionRecovery(tbpBotPose, CByte(4))
                        ElseIf trvObstacleVector.sngAngle >= 0 And trvObstacleVector.sngAngle <= 90 Then
                            tbpBotPose = ftnCollisionRecovery(tbpBotPose, CByte(5))
                        ElseIf trvObstacleVector.sngAngle <= 0 And trvObstacleVector.sngAngle >= -90 Then
                            tbpBotPose = ftnCollisionRecovery(tbpBotPose, CByte(6))
                        End If

                    ElseIf boolER1Selected And boolEnableBumperSwitches_ER1 AndAlso ftnBumperHit(bytBumperCode) Then
                        'We have collided so handle the collision and return
                        tbpBotPose = ftnCollisionRecovery(tbpBotPose, bytBumperCode)

                    ElseIf tmiMoveInfo.tomTypeOfMove = typeOfMove.FWD Or tmiMoveInfo.tomTypeOfMove = typeOfMove.CURVE Then
                        ' Stop only when the obstacle is both short of the end of the move (less a
                        ' 2 margin) and inside the safe distance. For example, with 40 left and a
                        ' safe distance of 25, an obstacle at 20 stops the bot, but one at 39 does
                        ' not, because 39 is not below 38.
                        If sngDistanceToObstacle_i < sngDistanceLeftToTravel - 2 And sngDistanceToObstacle_i < sngSafeDistance Then
                            subCollisionPrevent()
                            frmDebug.subWriteVector(ftnElapsedTimeS() & " /// Collision was Predicted: Range = ", trvObstacleVector)
                            If boolDebugObstacle Then
                                frmDebug.subWriteLogs(Now() & " subCollisionPredictAndDetect: sngTimeToGenerateObstacleDistanceS = " & sngTimeToGenerateObstacleDistanceS)
                                frmDebug.subWriteLogs(Now() & " subCollisionPredictAndDetect: sngDistanceLeftToTravel = " & sngDistanceLeftToTravel & " sngDistanceToObstacle_i =  " & sngDistanceToObstacle_i)
                                frmDebug.subWriteLogs(Now() & " subCollisionPredictAndDetect:  sngMaxDistanceToTravel =  " & sngMaxDistanceToTravel & " sngSafeDistance =  " & sngSafeDistance)
                            End If
                        End If

                    End If
                End If
                ' Cleared here on the normal path. The Catch clears it as well, since a flag left
                ' set by one exception would block every later pass.
                boolCollisionPredictAndDetectBusy = False
            End If
        Catch ex As Exception
            boolCollisionPredictAndDetectBusy = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCollisionPredictAndDetect :  " & ex.ToString)
        End Try
    End Sub
    '    ##########################################################################################################################
    Private Function ftnBumperHit(ByRef bytBumperCode As Byte) As Boolean
        ' Val turns the command reply into a number, so a non-numeric reply reads as 0. A value
        ' outside 0 to 255 makes CByte throw, and the caller's handler logs that exception.
        bytBumperCode = CByte(Val(ftnSendCommand("bumper")))
        ' Any code other than 0 and 7 counts as a hit, and is handed back through the ByRef
        ' argument for ftnCollisionRecovery.
        Return bytBumperCode <> 7 AndAlso bytBumperCode <> 0
    End Function
    '    ##########################################################################################################################
    Public Sub subCollisionPrevent()
        '       08/12/2016          Revised
        '       08/01/2017          Added logic to handle command prior to localization.
        '       08/01/2017          Added uncertainty to increase the likelihood that localization will actually run.
        '       03/04/2018          Added oSim_Bot.subSetIntent for the simulator
        '       06/09/2019          Changed intMovementsSinceLocalization from 6 to 99
        '       10/19/2019          Don't increase uncertainty if it is uncertain already
        '       01/04/2021          Integrating frmTorreRio and frmTorreRioLite into one interface
        '------------------------------------------------------------------------------------------------------------------------------

        Try
            ' When called from a worker thread, the same routine is re-run on the main form's
            ' thread through Invoke, which waits for it to finish. The stop and the pose changes
            ' therefore always happen on the UI thread.
            If frmTorreRioTop.frmMain.InvokeRequired Then
                Dim d As New DelegateCollisionPredicted(AddressOf subCollisionPrevent)
                frmTorreRioTop.frmMain.Invoke(d)
            Else
                ' Reads the outer tmiMoveInfo, not the local copy in subCollisionPredictAndDetect.
                ' Nothing happens when the bot is not moving.
                If tmiMoveInfo.boolBotIsMoving Then
                    tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, -0.2, True)  'Provides intent of stop by temporarily setting the distance estimate to a negative value so that the obstacle is not detected
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " subCollisionPrevent :  STOP Commanded")

                    ' On every stop commanded here, orientation uncertainty grows by 15 and each
                    ' location axis by 4, whatever their current values.
                    tbpBotPose.OrientationUncertainty += 15
                    tbpBotPose.LocationUncertainty.X += 4
                    tbpBotPose.LocationUncertainty.Y += 4
                    ftnBotStop(tbpBotPose, intPowerStopped)
                    ' Sets the movements-since-localization count to 99, rather than counting this
                    ' stop as one more movement.
                    intMovementsSinceLocalization = 99
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCollisionPrevent :  " & ex.ToString)
        End Try
    End Sub
    '    ##########################################################################################################################
    Public Function ftnObstacleDetected(ByRef tbpEstimatedPose As typeBotPose, ByRef tomTypeOfMove As TypeOfMove, ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As Boolean
        '       02/17/2018          Created
        '       05/05/2018          Added input arguements for ftnObstacleVectorTop
        '       09/20/19            Add code to disable obstacle detection for frmGarage
        '       09/21/2019          Change tbpPredictPose to tbpEstimatedPose
        '       01/04/2021          Integrating frmTorreRio and frmTorreRioLite into one interface
        '***************************************************************************************************************************

        Try
            ' Defaults to False, so unsupported move types, simulated movement, the Vector or Hero
            ' robots, and any exception thrown before the comparison all report no obstacle.
            ftnObstacleDetected = False
            If (tomTypeOfMove = typeOfMove.FWD Or tomTypeOfMove = typeOfMove.CURVE) And Not boolSimulatedMovement And Not boolVectorSelected And Not boolHeroSelected Then
                ' Full distance to the target, without the bot-radius reduction that
                ' ftnObstacleVectorTop applies.
                Dim sngDistanceToTravel As Single = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpTargetPose.Location)
                Dim trvObstacleVector As typeRangeVector = ftnObstacleVectorTop(tbpEstimatedPose, tomTypeOfMove, tbpStartingPose, tbpTargetPose)
                ' True when the obstacle's corridor distance falls short of the target. A
                ' no-obstacle vector (range 99999, angle 0) gives a forward distance near 99999,
                ' so it does not qualify for ordinary moves.
                ftnObstacleDetected = ftnObstacleForwardDistance_i(trvObstacleVector) < sngDistanceToTravel
                If ftnObstacleDetected Then
                    frmDebug.subWriteVector(" =======  ###########  ftnObstacleDetected :  ", trvObstacleVector)
                    ' Logs with the shared tbpBotPose rather than tbpEstimatedPose.
                    subDebugObstacleVector(tbpBotPose, "???", trvObstacleVector, tomTypeOfMove, tbpStartingPose, tbpTargetPose)
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnObstacleDetected :  " & ex.ToString)
        End Try

    End Function
    '    ##########################################################################################################################
    Public Function ftnObstacleVectorTop(ByRef tbpEstimatedPose As typeBotPose, ByRef tomTypeOfMove As TypeOfMove, ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As typeRangeVector
        '       12/11/2017          Revised
        '       03/13/2018          Changed lookahead for fwd 4
        '       03/05/2018          Removed sngLookAheadDistance
        '       09/20/2019          Add code to run slam prior to next command if scanner is connected
        '       09/21/2019          Change tbpPredictPose to tbpEstimatedPose
        '       10/31/19            Changed  Scanner Vector to Map Vector
        '       01/04/2021          Integrating frmTorreRio and frmTorreRioLite into one interface
        '***************************************************************************************************************************

        Try
            If boolDebugObstacle And tmiMoveInfo.boolBotIsMoving Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " =========================== ftnObstacleVectorTop:  START")
            ' Starts from the no-obstacle result, angle 0 and range 99999. TURN moves return it
            ' unchanged.
            With ftnObstacleVectorTop
                .sngAngle = 0
                .sngRange_i = 99999
            End With
            If tomTypeOfMove = typeOfMove.TURN Then
            Else
                ' The search limit is the distance to the target minus the bot radius. Forward
                ' distances from ftnObstacleForwardDistance_i already have the radius subtracted.
                Dim sngDistanceToTravel As Single = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpTargetPose.Location) - sngBotRadius_i
                ' The scanner is used only when it is connected and the target lies within 145
                ' degrees of the starting heading. Otherwise the map is marched instead, even when
                ' a scanner is connected.
                If ftnScannerConnected() And Math.Abs(ftnTurnAngle(tbpStartingPose, tbpTargetPose.Location)) < 145 Then
                    'Check for obstacles using scanner
                    Dim trvScannerObstacle As typeRangeVector = ftnScannerObstacleVector(tbpEstimatedPose, tbpStartingPose, tbpTargetPose, tomTypeOfMove)
                    ' A candidate is adopted only if its corridor distance is within the search
                    ' limit. Otherwise the 99999 default stands.
                    If ftnObstacleForwardDistance_i(trvScannerObstacle) < sngDistanceToTravel Then
                        ftnObstacleVectorTop = trvScannerObstacle
                        subDebugObstacleVector(tbpEstimatedPose, "Scanner", ftnObstacleVectorTop, tomTypeOfMove, tbpStartingPose, tbpTargetPose)
                    End If
                Else
                    'Check for obstacles using map
                    Dim trvObstacle As typeRangeVector = ftnMapObstacleVector(tbpEstimatedPose, tbpTargetPose, tbpStartingPose, tomTypeOfMove)
                    If ftnObstacleForwardDistance_i(trvObstacle) < sngDistanceToTravel Then
                        ftnObstacleVectorTop = trvObstacle
                        subDebugObstacleVector(tbpEstimatedPose, "Map", ftnObstacleVectorTop, tomTypeOfMove, tbpStartingPose, tbpTargetPose)
                    End If
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnObstacleVectorTop :  " & ex.ToString)
            ftnObstacleVectorTop.sngAngle = 0
            ftnObstacleVectorTop.sngRange_i = 99999
        End Try
    End Function
    '    ##########################################################################################################################
    Public Sub subDebugObstacleVector(ByRef tbpEstimatedPose As typeBotPose, ByRef strSource As String, ByRef trvObstacleVector As typeRangeVector, ByRef tomTypeOfMove As TypeOfMove, ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose)
        '       06/21/2020          Created
        '                           Executed when debugging a close proximity movement (sngCloseProximityDistance)
        '***************************************************************************************************************************

        Try
            ' Writes nothing unless boolDebugObstacle is set, so callers can invoke it
            ' unconditionally.
            If boolDebugObstacle Then
                frmDebug.subWriteLogs("   OBSTACLE DETECTED By " & strSource)
                frmDebug.subWritePose("       tbpEstimatedPose = ", tbpEstimatedPose)
                frmDebug.subWritePose("       tbpStartingPose = ", tbpStartingPose)
                frmDebug.subWritePose("       tbpTargetPose = ", tbpTargetPose)
                frmDebug.subWriteLogs("       tomTypeOfMove = " & tomTypeOfMove.ToString)

                frmDebug.subWriteVector("        Obstacle Vector  = ", trvObstacleVector)
                ' The obstacle's map position, taken from the estimated pose plus the vector's
                ' bearing and range.
                Dim tmcObstacleLocation As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpEstimatedPose, trvObstacleVector.sngAngle, trvObstacleVector.sngRange_i)
                frmDebug.subWriteCoordinate("           Obstacle Location = ", tmcObstacleLocation)
                Dim sngFwdDistance As Single = ftnObstacleForwardDistance_i(trvObstacleVector)
                frmDebug.subWriteLogs("           sngFwdDistance = " & sngFwdDistance)

                ' Dumps every sampled beam with a 15 ms pause each, blocking the caller. At 64
                ' beams that costs about 0.96 s.
                For intIndex As Integer = 0 To 639 Step CInt(640 / intNumberOfBeams)
                    frmDebug.subWriteVector(ftnElapsedTimeS() & "    " & intIndex & ": ", trvScanVectors(intIndex))
                    subWait_ms(15)
                Next
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subDebugObstacleVector :  " & ex.ToString)
        End Try
    End Sub
    '    ##########################################################################################################################
    Public Function ftnMapObstacleVector(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef tbpStartingPose As typeBotPose, ByRef tomTypeOfMove As TypeOfMove) As typeRangeVector
        '       12/08/2017          Created
        '       03/04/2018          Change code to not calculate obstacles when turns are exessive
        '       03/13/2018          Changed number of points from 7 to 3 which resulted in returning sngViewingAreaCm/6
        '       01/04/2021          Integrating frmTorreRio and frmTorreRioLite into one interface
        '***************************************************************************************************************************

        Try
            ' Range 9999 doubles as the loop's not-found test, so it must be set before the march
            ' begins.
            ftnMapObstacleVector.sngRange_i = 9999
            Dim tmcLocation As typeMapCoordinate = tbpEstimatedPose.Location
            Dim sngDistanceToTravel As Single = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpTargetPose.Location) - sngBotRadius_i
            ftnMapObstacleVector.sngAngle = 0
            ' Forward march, used outside SLAM mode when the turn to the target pose is under 145
            ' degrees. It samples points at 2, 4, 6 and so on along the straight heading (FWD) or
            ' along the dead-reckoned curve from the starting pose (CURVE). The first point nearer
            ' a wall than the bot radius, compared as squared distances in the best particle's
            ' map, sets the range. For other move types the sampled point stays at the estimated
            ' location.
            If Not boolSlamMode And Math.Abs(ftnTurnAngleV2(tbpStartingPose, tbpTargetPose)) < 145 Then
                Dim sngScanRange As Single = 2
                ftnMapObstacleVector.sngAngle = 0
                ' Do...Loop Until runs the body at least once, so one point is checked even when
                ' the search limit is under 2. The march also ends early on boolStop or
                ' boolShutDown.
                Do
                    If tomTypeOfMove = typeOfMove.FWD Then
                        tmcLocation = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngScanRange)
                    ElseIf tomTypeOfMove = typeOfMove.CURVE Then
                        tmcLocation = ftnCurve_DR(tbpStartingPose, sngScanRange, tbpTargetPose, False).Location
                    End If
                    ' Comparing squared values avoids a square root; both sides are squared
                    ' quantities tied to intBestParticle's map.
                    If intDistanceFromWallSquaredArray_i2(intBestParticle, tmcLocation.X, tmcLocation.Y) < intBotRadiusSquared_i2 Then
                        ftnMapObstacleVector.sngRange_i = sngScanRange
                    End If
                    'Increment to start at the robot's body
                    sngScanRange += 2
                Loop Until sngScanRange > sngDistanceToTravel Or ftnMapObstacleVector.sngRange_i <> 9999 Or boolStop Or boolShutDown
            ElseIf tomTypeOfMove = typeOfMove.FWD Then
                Dim sngScanRange As Single = 0
                ftnMapObstacleVector.sngAngle = 180
                Do
                    tmcLocation = ftnLocationFromEstimatedPose(tbpEstimatedPose, 180, sngScanRange)
                    If intDistanceFromWallSquaredArray_i2(intBestParticle, tmcLocation.X, tmcLocation.Y) < intBotRadiusSquared_i2 Then
                        ftnMapObstacleVector.sngRange_i = sngScanRange
                    End If
                    'Increment to start at the robot's body
                    sngScanRange += 2
                Loop Until sngScanRange > sngDistanceToTravel Or ftnMapObstacleVector.sngRange_i <> 9999 Or boolStop Or boolShutDown
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnMapObstacleVector :  " & ex.ToString)
            ' On any exception the no-obstacle vector (9999, angle 0) is returned.
            ftnMapObstacleVector.sngRange_i = 9999
            ftnMapObstacleVector.sngAngle = 0
        End Try
    End Function
    '    ##########################################################################################################################
    Public Function ftnScannerObstacleVector(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef tomTypeOfMove As TypeOfMove) As typeRangeVector
        '       03/06/2018          Revised
        '       03/13/2018          Changed to ftnCurveObstacleVector
        '       03/14/2018          Fix sub calls
        '       09/14/2019          Change sngBotRadius_i to sngBotRadius_i / 2 
        '       09/21/2019          Change tbpPredictPose to tbpEstimatedPose
        '       10/15/2019          Replace strMissionType.ToString with missiontype
        '       01/04/2021          Integrating frmTorreRio and frmTorreRioLite into one interface
        '***************************************************************************************************************************

        Try
            ' Starts as no obstacle. TURN moves return it unchanged.
            ftnScannerObstacleVector.sngRange_i = 9999
            ftnScannerObstacleVector.sngAngle = 0
            If tomTypeOfMove = typeOfMove.TURN Then

            Else
                Dim sngObstacleTravelDistance As Single = 9999
                ' Smallest corridor distance seen so far. A beam replaces the result only when it
                ' beats this value.
                Dim sngSmallestTravelDistance As Single = 9999
                Dim tbpScannerPose As typeBotPose = tbpEstimatedPose
                ' The scanner's position is the estimated pose shifted by tmcScanVectorOffset,
                ' keeping the bot's heading, so beam ends can be placed in map coordinates.
                tbpScannerPose.Location = ftnLocationFromEstimatedPoseNoChk(tbpEstimatedPose, tmcScanVectorOffset)
                ' Samples every (640 / intNumberOfBeams)-th entry of trvScanVectors. For example,
                ' 64 beams gives step 10 and indices 0, 10, ..., 630.
                For intBeamIndex As Integer = 0 To 639 Step CInt(640 / intNumberOfBeams)
                    ' Keeps only beams within 90 degrees of the scanner heading and with range
                    ' above 2, which drops rear-facing and near-zero returns.
                    If Math.Abs(trvScanVectors(intBeamIndex).sngAngle) < 90 And (trvScanVectors(intBeamIndex).sngRange_i > 2) Then
                        Dim tmcObstacleLocation As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpScannerPose, trvScanVectors(intBeamIndex))
                        Dim trvVectorFromBotCenter As typeRangeVector
                        ' Re-expresses the beam end as a bearing from the bot's centre, because
                        ' the scanner sits offset from it.
                        trvVectorFromBotCenter.sngAngle = ftnTurnAngle(tbpEstimatedPose, tmcObstacleLocation)
                        If boolDebugObstacle Then
                            frmDebug.subWritePose(ftnElapsedTimeS() & " ftnScannerObstacleVector :  tbpScannerPose ", tbpScannerPose)
                            frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " ftnScannerObstacleVector :  tmcObstacleLocation ", tmcObstacleLocation)  'SUPERDEBUG
                            frmDebug.subWriteVector(ftnElapsedTimeS() & " ftnScannerObstacleVector :  trvVectorFromBotCenter ", trvVectorFromBotCenter)
                        End If
                        ' Second cut on the bot-centred bearing: points behind the centre are
                        ' ignored even if the scanner saw them ahead of itself.
                        If Math.Abs(trvVectorFromBotCenter.sngAngle) <= 90 Then
                            trvVectorFromBotCenter.sngRange_i = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tmcObstacleLocation)
                            sngObstacleTravelDistance = ftnObstacleForwardDistance_i(trvVectorFromBotCenter)
                            ' Also ignores points within half a bot radius of the centre. For
                            ' example, with radius 10, a point at range 30 and 10 degrees gives
                            ' 30*cos(10)-10 = 19.5, which replaces an earlier best of 25.
                            If sngObstacleTravelDistance < sngSmallestTravelDistance And trvVectorFromBotCenter.sngRange_i > sngBotRadius_i / 2 Then  'obstacle is closer and is in front of the bot
                                sngSmallestTravelDistance = sngObstacleTravelDistance
                                ftnScannerObstacleVector = trvVectorFromBotCenter
                                If boolDebugObstacle Then frmDebug.subWriteVector(intBeamIndex & "        trvVectorFromBotCenter   ", trvVectorFromBotCenter)  'SUPERDEBUG
                            End If
                        End If
                    End If
                Next intBeamIndex
                ' For a curved move, the nearest straight-corridor hit is re-checked against the
                ' curve, which may clear it.
                If tomTypeOfMove = typeOfMove.CURVE Then
                    ftnScannerObstacleVector = ftnCurveObstacleVector(tbpEstimatedPose, tbpStartingPose, tbpTargetPose, ftnScannerObstacleVector)
                End If
                If boolDebugObstacle Then frmDebug.subWriteVector(ftnElapsedTimeS() & "  ftnScannerObstacleVector:       Obstacle Vector  = ", ftnScannerObstacleVector)  'SUPERDEBUG
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnScannerObstacleVector :  " & ex.ToString)
            ftnScannerObstacleVector.sngRange_i = 9999
            ftnScannerObstacleVector.sngAngle = 0
        End Try
    End Function
    '    ##########################################################################################################################
    Public Function ftnCurveObstacleVector(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, trvObstacleVector As typeRangeVector) As typeRangeVector
        ' Works on a copy, since trvObstacleVector is passed by value. The copy is returned
        ' unchanged when the curve passes within one bot radius of the obstacle.
        Dim trvCurveObstacleVector As typeRangeVector = trvObstacleVector
        ' Pose reached after travelling the obstacle's range along the curve from the starting
        ' pose. It is compared below with the obstacle's map position.
        Dim tbpCheckPose As typeBotPose = ftnCurve_DR(tbpStartingPose, trvObstacleVector.sngRange_i, tbpTargetPose, False)
        Dim tmcObstacleLocation As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpEstimatedPose, trvObstacleVector)
        If boolDebugObstacle Then
            frmDebug.subWritePose(" ftnCurveObstacleVector:  tbpCheckPose = ", tbpCheckPose) 'SUPERDEBUG
            frmDebug.subWriteCoordinate(" ftnCurveObstacleVector:  tmcObstacleLocation = ", tmcObstacleLocation) 'SUPERDEBUG
        End If
        ' If the bot's centre on the curve at that distance is more than a radius from the
        ' obstacle, the curve misses it and the result becomes no obstacle.
        If ftnDistanceBetweenLocations_i(tbpCheckPose.Location, tmcObstacleLocation) > sngBotRadius_i Then
            If boolDebugObstacle Then frmDebug.subWriteLogs(" ftnCurveObstacleVector:  No obstacle") 'SUPERDEBUG
            trvCurveObstacleVector.sngRange_i = 9999
            trvCurveObstacleVector.sngAngle = 0
        End If
        Return trvCurveObstacleVector
    End Function
    '    ##########################################################################################################################
    Public Function ftnObstacleForwardDistance_i(ByRef trvObstacleVector As typeRangeVector) As Single
        '       12/08/2017          Created
        '       02/21/2018          Revised
        '***************************************************************************************************************************
        If trvObstacleVector.sngRange_i * Math.Abs(Math.Sin(trvObstacleVector.sngAngle * 0.017453)) < sngBotRadius_i Then
            ' 0.017453 converts degrees to radians. The obstacle lies in the bot's swept corridor
            ' only when its perpendicular offset, range*|sin|, is under the bot radius; the result
            ' is then the distance along the heading minus the radius. For example, with radius 10
            ' and range 30 at 10 degrees, the offset is 5.2 and the result is 30*0.985-10 = 19.5.
            ' At 30 degrees the offset is 15, so the result is 9999. Bearings past 90 degrees give
            ' a negative result.
            ftnObstacleForwardDistance_i = CSng(trvObstacleVector.sngRange_i * Math.Cos(Math.Abs(trvObstacleVector.sngAngle * 0.017453)) - sngBotRadius_i)
        Else
            ftnObstacleForwardDistance_i = 9999
        End If
    End Function
    '    ##########################################################################################################################
    Public Function ftnAddObstacleToMap(ByRef tbpEstimatedPose As typeBotPose, ByRef tomTypeOfMove As TypeOfMove, ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As typeBotPose
        '       03/08/2017          Revised
        '       03/10/2017          Added strMapFileName and pass to subSaveMap
        '       04/16/2018          Added tomTypeOfMove as arguement for ftnObstacleVectorTop
        '       09/21/2019          Change tbpPredictPose to tbpEstimatedPose
        '***************************************************************************************************************************

        Try
            'Study the vector that is directly ahead of the bot
            ftnAddObstacleToMap = tbpEstimatedPose
            ' The input pose is returned unchanged unless the bot is out of SLAM mode with a
            ' scanner connected. Only then is the pose relocalized and the map possibly updated.
            If Not boolSlamMode And ftnScannerConnected() Then
                ' Planned distance for this segment. It is the upper bound for beams that count as
                ' obstacles.
                Dim sngPlannedDistance As Single = ftnDistanceCommanded_i(tbpEstimatedPose, tbpTargetPose)
                ' Relocalizes against the best particle. The updated pose becomes the return value
                ' and the origin for placing beam ends, while the obstacle check just below still
                ' uses the incoming estimate.
                ftnAddObstacleToMap = ftnLocalizeTop(ftnAddObstacleToMap, intBestParticle, False)
                Dim trvObstacleVector As typeRangeVector = ftnObstacleVectorTop(tbpEstimatedPose, tomTypeOfMove, tbpStartingPose, tbpTargetPose)
                Dim sngObstacleForwardDistance As Single = ftnObstacleForwardDistance_i(trvObstacleVector)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ======================================ftnAddObstacleToMap:   ================= ")  'DEBUGBOT
                frmDebug.subWriteShortPose("ftnAddObstacleToMap: tbpEstimatedPose ", tbpEstimatedPose)
                frmDebug.subWriteShortPose("ftnAddObstacleToMap: tbpTargetPose ", tbpTargetPose)  'SUPERDEBUG
                frmDebug.subWriteVector("  ftnAddObstacleToMap:       Obstacle Vector  = ", trvObstacleVector)  'SUPERDEBUG
                frmDebug.subWriteLogs("ftnAddObstacleToMap:   sngFwdDistance = " & sngPlannedDistance)
                frmDebug.subWriteLogs("ftnAddObstacleToMap:   sngObstacleFwdDistance = " & sngObstacleForwardDistance)
                'Study Each beam from the scanner and add an obstacle to the map
                If (sngObstacleForwardDistance > sngBotRadius_i) And (sngObstacleForwardDistance <= sngPlannedDistance) Then

                    Dim tmcLocation As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpEstimatedPose, trvObstacleVector)
                    ' Each sampled beam is converted to a bot-centred vector from the relocalized
                    ' pose. A beam marks an occupied cell when its corridor distance is within the
                    ' planned distance, it lies ahead of the centre, and its raw range is above 2.
                    ' For example, with intBeamStep 10, beams 0, 10, ..., 630 are checked.
                    For intBeamIndex As Integer = 0 To 639 Step intBeamStep
                        trvObstacleVector = ftnScannerToBotCenterVector(ftnAddObstacleToMap, trvScanVectors(intBeamIndex))
                        sngObstacleForwardDistance = ftnObstacleForwardDistance_i(trvObstacleVector)
                        If sngObstacleForwardDistance <= sngPlannedDistance And Math.Abs(trvObstacleVector.sngAngle) < 90 And trvScanVectors(intBeamIndex).sngRange_i > 2 Then
                            ' Pulls the point 1 unit toward the bot before marking, so the cell
                            ' lands on the near side of the beam end.
                            trvObstacleVector.sngRange_i -= 1
                            tmcLocation = ftnLocationFromEstimatedPose(ftnAddObstacleToMap, trvObstacleVector)
                            frmDebug.subWriteCoordinate("ftnAddObstacleToMap:   =============================  Adding Obstacle to Map ", tmcLocation)
                            ' Only the best particle's occupancy grid is changed.
                            boolOccupiedCell(intBestParticle, tmcLocation.X, tmcLocation.Y) = True
                        End If
                    Next intBeamIndex
                    ' The order matters. Cells are marked first, then the derived wall-distance
                    ' data is rebuilt, and then the path to tbpDestination is replanned from the
                    ' relocalized location, so the new route accounts for the new cells.
                    subGenerateDistanceFromWallSquaredArray(intBestParticle)             'Create new array based on the updated occupied cells
                    strStatusDriving = "New Map Array Generated "
                    ftnGeneratePathToDestination(tbpDestination.Location, ftnAddObstacleToMap.Location)   'Regenerate the bot's planned path.
                Else
                    ' When the obstacle is inside the bot radius or beyond the planned distance,
                    ' no cells are marked and only this -2 move is made.
                    ftnBotFwdDistance(tbpEstimatedPose, -2)               'Back the bot up to the end of the planned path segment.
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAddObstacleToMap :  " & ex.ToString)
        End Try
    End Function
    '    ##########################################################################################################################
    Public Function ftnScannerToBotCenterVector(tbpEstimatedPose As typeBotPose, ByRef trvScannerVector As typeRangeVector) As typeRangeVector

        'This function converts a scanner vector into one measured from the centerpoint of the bot
        Dim tmcObstacleLocation As typeMapCoordinate

        ' Starts as a copy of the scanner vector. Both fields are replaced below, so the result is
        ' the same obstacle seen from the bot's centre.
        ftnScannerToBotCenterVector = trvScannerVector

        Dim tbpRobotPose As typeBotPose = tbpEstimatedPose
        ' The scanner's pose keeps the bot's heading but sits at tmcScanVectorOffset from the
        ' centre.
        tbpRobotPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, tmcScanVectorOffset)

        'Add end of beam to robot pose to get the obstacle location.
        tmcObstacleLocation = ftnLocationFromEstimatedPose(tbpRobotPose, trvScannerVector)

        With ftnScannerToBotCenterVector
            'Find the Turn angle from the BotPose to the obstacle tmcObstacleLocation
            .sngAngle = ftnTurnAngle(tbpEstimatedPose, tmcObstacleLocation)

            'Find the range from the BotPose to the obstacle tmcObstacleLocation
            .sngRange_i = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tmcObstacleLocation)

        End With

    End Function
    '    ##########################################################################################################################

#End Region


End Module
