''' <summary>
''' Drives the robot one move at a time, either by sending text commands such as "move N i", "move N
''' degrees", "move curveto X, Y" and "stop N" through ftnSendCommand or, when boolSimulatedMovement
''' is set, by stepping a dead-reckoned pose in ftnSimulatedExecuteMove. The forward, curve and turn
''' entry points build a target pose, record it as the planned move and funnel into ftnExecuteMove,
''' which waits out any stop in progress, checks the battery, sends the command and returns a pose
''' corrected for communication errors and by dead reckoning and odometry.
''' ftnPostMoveLocalizeAndPath is the follow-up step: it widens uncertainty when the bot ended far
''' from its target, asks ftnLocalizationNeeded whether to relocalize, runs lost recovery and
''' replans the path when the bot has left it. Module fields carry the last localized pose, the pose
''' before the last turn, a consecutive-turn counter and a stop-in-progress flag from call to call,
''' and subInitializeDrivingControl seeds them.
''' </summary>
Module modBotMovementControl

    ''' <summary>
    ''' Reference pose for ftnLocalizationNeeded's drift checks; set at initialization and whenever
    ''' ftnLocalizeTop reports that it saved the map.
    ''' </summary>
    Dim tbpLastLocalizedPose As typeBotPose
    ''' <summary>
    ''' Pose held just before the last turn that was not refused, used by ftnBotTurn to spot a
    ''' request that repeats the same heading.
    ''' </summary>
    Dim tbpPreviousPose As typeBotPose
    ''' <summary>
    ''' Counts turns since the last forward or curve move; ftnBotFwdDistance, ftnBotFwd and
    ''' ftnBotCurve reset it to 0 when they start a move.
    ''' </summary>
    Dim intConsecutiveTurnCounter As Integer = 0

    ''' <summary>
    ''' Raised for the whole of ftnBotStop; ftnExecuteMove polls it and holds off a new move for up
    ''' to 15 seconds while it is set.
    ''' </summary>
    Dim boolStopInProgress As Boolean = False
    Dim boolExecuteMoveBusy As Boolean = False

    ''' <summary>
    ''' Must run before driving, because it sets the module state that the move functions read: the
    ''' reference pose, full speed, a HALT move record, zeroed counters and, outside SLAM mode, the
    ''' loaded map.
    ''' </summary>
    Public Sub subInitializeDrivingControl(ByRef tbpEstimatedPose As typeBotPose)
        Try


            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************subInitializeDrivingControl: START ********************************")


            tbpLastLocalizedPose = tbpEstimatedPose


            sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps

            ' A HALT record with identical start and target poses leaves no move in progress when
            ' the first real move begins.
            ftnSetMoveInfo(TypeOfMove.HALT, tbpEstimatedPose, tbpEstimatedPose, False)
            intMovementsSinceLocalization = 0
            boolCollisionDetectionEnable = True

            subRecalculateBotSpeeds()

            intConsecutiveTurnCounter = 0


            ' In SLAM mode the map is built as the robot goes, so a stored map is loaded only in
            ' the other mode.
            If Not boolSlamMode Then subOpenMap(strMapFileName)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subInitializeDrivingControl :  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Halts the robot and returns the resulting pose; intPowerStopped is sent as the argument of
    ''' "stop". A stop while moving adds uncertainty and, unless under manual control, relocalizes;
    ''' a stop while idle just sends the command again.
    ''' </summary>
    Public Function ftnBotStop(ByRef tbpEstimatedPose As typeBotPose, ByRef intPowerStopped As Integer) As typeBotPose

        Try

            ' Cleared on both the normal path and the exception path, so ftnExecuteMove is never
            ' left waiting on a stop that has already failed.
            boolStopInProgress = True

            ' A stop sent with power 0, such as the one from ftnBatteryDisconnected, leaves the
            ' status text it finds unchanged.
            If intPowerStopped <> 0 Then strStatusDriving = intDrivingSequenceNumber & " : Stop: "

            ftnBotStop = tbpEstimatedPose

            If tmiMoveInfo.boolBotIsMoving Then

                If Not boolManualControl Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************ftnBotStop: STOP commanded while moving ********************************")
                If Not boolSimulatedMovement Then
                    Dim s As String
                    s = "stop " & intPowerStopped.ToString
                    ' The response is checked for "COM ERROR" or "com timeout" so that a stop the
                    ' robot may not have carried out still raises the pose uncertainty.
                    Dim strResponse As String = ftnSendCommand(s)
                    ftnBotStop = ftnCheckForMoveComError(tbpEstimatedPose, strResponse, tbpEstimatedPose)
                Else
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************ftnBotStop: STOP commanded 1 ********************************")
                    ftnSetMoveInfo(TypeOfMove.HALT, tbpEstimatedPose, tbpEstimatedPose, False)
                End If

                ' Stopping in mid-move leaves the true pose unclear, so the caller's pose gets 45
                ' more degrees of heading doubt and 4 more in each location axis.
                tbpEstimatedPose.OrientationUncertainty += 45
                tbpEstimatedPose.LocationUncertainty.X += 4
                tbpEstimatedPose.LocationUncertainty.Y += 4

                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnBotStop :  boolBotIsMoving ")
                ' The global pose is relocalized first; the post-move step then gets the stop
                ' result as both estimate and target, so only its relocalize, lost-recovery and
                ' replan steps apply.
                If Not boolManualControl Then
                    tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                    ftnBotStop = ftnPostMoveLocalizeAndPath(ftnBotStop, ftnBotStop)
                End If

            Else

                ' When already idle, simulation records a HALT with the final flag True, while a
                ' real robot gets the stop command again and its response is not examined.
                If boolSimulatedMovement Then

                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************ftnBotStop: STOP commanded  ********************************")
                    ftnSetMoveInfo(TypeOfMove.HALT, tbpEstimatedPose, tbpEstimatedPose, True)

                Else
                    Dim s As String = "stop " & intPowerStopped
                    ftnSendCommand(s)
                End If
            End If

            ' Every stop returns the commanded speed to the maximum, undoing any cap set by
            ' reversing or by wide turns.
            sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps

            subRecalculateBotSpeeds()

            boolStopInProgress = False

        Catch ex As Exception
            boolStopInProgress = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnBotStop :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Shorthand that drives from the shared pose tbpBotPose.
    ''' </summary>
    Public Function ftnBotFwdDistance(ByVal sngDistance As Single) As typeBotPose
        ftnBotFwdDistance = ftnBotFwdDistance(tbpBotPose, sngDistance)
    End Function

    ''' <summary>
    ''' Drives straight by sngDistance, where a negative value means reversing. The move is issued
    ''' only when no stop is requested and either the distance is negative or no tilt is flagged, so
    ''' the robot can still back away from a tilt but not drive forward into one.
    ''' </summary>
    Public Function ftnBotFwdDistance(ByRef tbpEstimatedPose As typeBotPose, ByRef sngDistance As Single) As typeBotPose

        Dim tbpTargetPose As typeBotPose

        Try
            ftnBotFwdDistance = tbpEstimatedPose

            ' Reversing is a side move: modes and speeds are saved, destination driving is
            ' switched off and, with tilt detection on, speed is capped at 10 until
            ' subRestoreModesAndSpeeds runs below.
            If sngDistance < 0 Then

                subSaveModesAndSpeeds()

                boolDrivingToDestination = False

                If boolTiltDetectEnable Then
                    sngBotLinearVelocity_cmps = Math.Min(sngBotLinearVelocity_cmps, 10)
                    subRecalculateVariables()
                End If

            End If

            If Not boolStop And (sngDistance < 0 Or Not classBackground.boolTilt) Then

                tbpTargetPose = tbpEstimatedPose

                ' The target is sngDistance along the current heading (relative angle 0), for
                ' example 6 ahead or, for -6, 6 behind the bot.
                tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngDistance)

                tbpTargetPosePlanned = tbpTargetPose
                tomTypeOfMovePlanned = TypeOfMove.FWD

                intConsecutiveTurnCounter = 0

                ftnBotFwdDistance = ftnExecuteMove(tbpEstimatedPose, "move " & sngDistance & " i", tbpTargetPose)

            ElseIf boolStop Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnBotFwd : Aborted - boolStop")
            ElseIf classBackground.boolTilt Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnBotFwd : Aborted - Tilt Detected")
            Else
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnBotFwd : Aborted - ? ")
            End If

            ' Pairs with the save above; both depend only on the sign of sngDistance, so a reverse
            ' that was aborted still restores.
            If sngDistance < 0 Then subRestoreModesAndSpeeds()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnBotFwdDistance :  " & ex.ToString)
        End Try


    End Function

    ''' <summary>
    ''' Drives straight toward tbpTargetPose's location, capped at sngMaxTravel_i per call. A target
    ''' more than 120 degrees off the heading is handled like a reverse, with modes saved,
    ''' destination driving off and speed capped while tilt detection is on.
    ''' </summary>
    Public Function ftnBotFwd(ByRef tbpEstimatedPose As typeBotPose, tbpTargetPose As typeBotPose) As typeBotPose

        Dim sngTurnAngle As Single

        Try

            ftnBotFwd = tbpEstimatedPose

            If boolDebugDrive Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "        : ftnBotFwd   tbpEstimatedPose =: " & tbpEstimatedPose.Location.X & ", " & tbpEstimatedPose.Location.Y & "  at " & tbpEstimatedPose.Orientation)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "        : ftnBotFwd   tbpTargetPose =: " & tbpTargetPose.Location.X & ", " & tbpTargetPose.Location.Y & "  at " & tbpTargetPose.Orientation)
            End If

            ' Only the size of the heading error matters here; whether the target lies left or
            ' right does not affect the distance driven.
            sngTurnAngle = Math.Abs(ftnTurnAngle(tbpEstimatedPose, tbpTargetPose.Location))

            If sngTurnAngle > 120 Then

                subSaveModesAndSpeeds()

                boolDrivingToDestination = False

                If boolTiltDetectEnable Then
                    sngBotLinearVelocity_cmps = Math.Min(sngBotLinearVelocity_cmps, 10)
                    subRecalculateVariables()
                End If

            End If


            ' A wide turn angle is allowed even with tilt flagged, just as a negative distance is
            ' in ftnBotFwdDistance.
            If Not boolStop And (sngTurnAngle > 120 Or Not classBackground.boolTilt) Then

                tomTypeOfMovePlanned = TypeOfMove.FWD

                ' Example: with 30 to the target and sngMaxTravel_i at 12, the bot moves 12 and
                ' reaches the target over later calls.
                Dim sngMoveDistance = Math.Min(ftnDistanceCommanded_i(tbpEstimatedPose, tbpTargetPose), sngMaxTravel_i)

                ' A zero distance means the path gave nothing to drive, so a fixed 2 forward is
                ' commanded and the target is recomputed from that so later checks compare against
                ' a move that really happens.
                If sngMoveDistance = 0 Then
                    frmDebug.subWritePose(ftnElapsedTimeS() & " ***** Path Failure:  Fwd 2 commanded **************** tbpTargetPose  ", tbpTargetPose)
                    sngMoveDistance = 2
                    tbpTargetPose.Location = ftnLocationFromEstimatedPose(tbpEstimatedPose, 0, sngMoveDistance)
                    tbpTargetPosePlanned = tbpTargetPose
                End If


                strStatusDriving = intDrivingSequenceNumber & " : Fwd " & sngMoveDistance

                intConsecutiveTurnCounter = 0

                ftnBotFwd = ftnExecuteMove(tbpEstimatedPose, "move " & sngMoveDistance & " i", tbpTargetPose)

            ElseIf classBackground.boolTilt Then

                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnBotFwd : Aborted - Tilt Detected ")

            End If

            If sngTurnAngle > 120 Then subRestoreModesAndSpeeds()

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnBotFwd :  " & ex.ToString)
        End Try


    End Function

    ''' <summary>
    ''' Shorthand that curves from the shared pose tbpBotPose.
    ''' </summary>
    Public Function ftnBotCurve(tbpTargetPose As typeBotPose) As typeBotPose
        ftnBotCurve = ftnBotCurve(tbpBotPose, tbpTargetPose)
    End Function

    ''' <summary>
    ''' Issues a curve to the target location; only X and Y go into the command, so the target
    ''' orientation is carried only for the move record and later pose checks.
    ''' </summary>
    Public Function ftnBotCurve(ByRef tbpEstimatedPose As typeBotPose, tbpTargetPose As typeBotPose) As typeBotPose

        ftnBotCurve = tbpEstimatedPose

        Try

            If Not boolStop Then

                intConsecutiveTurnCounter = 0

                tomTypeOfMovePlanned = TypeOfMove.CURVE

                If boolDebugDrive Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "        : ftnBotCurve   tbpEstimatedPose =: " & tbpEstimatedPose.Location.X & ", " & tbpEstimatedPose.Location.Y & "  at " & tbpEstimatedPose.Orientation)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "        : ftnBotCurve   tbpTargetPose =: " & tbpTargetPose.Location.X & ", " & tbpTargetPose.Location.Y & "  at " & tbpTargetPose.Orientation)
                End If


                strStatusDriving = intDrivingSequenceNumber & " : Curve "

                ftnBotCurve = ftnExecuteMove(tbpEstimatedPose, "move curveto " & tbpTargetPose.Location.X & ", " & tbpTargetPose.Location.Y, tbpTargetPose)


            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnBotCurve :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Builds a pose at the current location facing sngOrientation and turns to it, with the
    ''' consecutive-turn limit off.
    ''' </summary>
    Public Function ftnBotTurnToOrientation(tbpEstimatedPose As typeBotPose, ByRef sngOrientation As Single) As typeBotPose

        Dim tbpTargetPose As typeBotPose

        Try

            tbpTargetPose = ftnConvertToPose(tbpEstimatedPose.Location, sngOrientation)

            ftnBotTurnToOrientation = ftnBotTurn(tbpEstimatedPose, False, tbpTargetPose)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnBotTurnToOrientation :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Faces a map location by adding the signed relative angle from ftnTurnAngle to the current
    ''' heading; for example 350 plus 20 gives 370, which ftnConvertTo360 brings back into the range
    ''' of that function.
    ''' </summary>
    Public Function ftnBotTurnToTarget(tbpEstimatedPose As typeBotPose, ByRef tmcTargetLocation As typeMapCoordinate) As typeBotPose

        Dim tbpTargetPose As typeBotPose

        Try

            ftnBotTurnToTarget = tbpEstimatedPose

            tbpTargetPose = tbpEstimatedPose
            tbpTargetPose.Orientation = ftnConvertTo360(tbpTargetPose.Orientation + ftnTurnAngle(tbpEstimatedPose, tmcTargetLocation))

            ftnBotTurnToTarget = ftnBotTurn(tbpEstimatedPose, False, tbpTargetPose)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnBotTurnToTarget :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Shorthand that turns from the shared pose tbpBotPose without the consecutive-turn limit.
    ''' </summary>
    Public Function ftnBotTurn(tbpTargetPose As typeBotPose) As typeBotPose
        ftnBotTurn = ftnBotTurn(tbpBotPose, False, tbpTargetPose)
    End Function

    ''' <summary>
    ''' Turns in place toward tbpTargetPose's heading. With boolRestrictConsecutiveTurns it may swap
    ''' the turn for a 2 forward move, turns too small to matter are also swapped for that move, and
    ''' turns over 135 degrees may be rerouted the long way round to avoid obstacles behind the bot.
    ''' </summary>
    Public Function ftnBotTurn(ByRef tbpEstimatedPose As typeBotPose, ByRef boolRestrictConsecutiveTurns As Boolean, tbpTargetPose As typeBotPose) As typeBotPose


        Dim sngTurnAngle As Single

        Try


            ftnBotTurn = tbpEstimatedPose

            If Not boolStop Then


                If boolDebugDrive Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "        : ftnBotTurn   tbpEstimatedPose =: " & tbpEstimatedPose.Location.X & ", " & tbpEstimatedPose.Location.Y & "  at " & tbpEstimatedPose.Orientation)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "        : ftnBotTurn   tbpTargetPose =: " & tbpTargetPose.Location.X & ", " & tbpTargetPose.Location.Y & "  at " & tbpTargetPose.Orientation)
                End If

                sngTurnAngle = ftnTurnAngleV2(tbpEstimatedPose, tbpTargetPose)  'will return slightly different answer choices than ftnTurnAngle (180 vs -180)


                tomTypeOfMovePlanned = TypeOfMove.TURN

                ' The turn is refused when the counter is above 2, above 1 outside vector mode, or
                ' above 0 while the new target heading is within 2 degrees of the pose saved
                ' before the previous turn, which would repeat that turn.
                If (boolRestrictConsecutiveTurns) And (intConsecutiveTurnCounter > 2 Or (intConsecutiveTurnCounter > 1 And Not boolVectorSelected) Or (intConsecutiveTurnCounter > 0 And Math.Abs(ftnConvertTo180(tbpTargetPose.Orientation - tbpPreviousPose.Orientation)) < 2)) Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " *********** Too many consecutive Turns - Moving forward instead ************* Target Orientation = " & tbpTargetPose.Orientation)
                    ftnBotTurn = ftnBotFwdDistance(tbpEstimatedPose, 2)
                Else

                    tbpPreviousPose = tbpEstimatedPose

                    strStatusDriving = intDrivingSequenceNumber & " : Turn " & sngTurnAngle

                    ' Because And binds tighter than Or, this reads (over 1 and not vector) or
                    ' over 2.5: outside vector mode turns up to 1 degree are skipped, in vector
                    ' mode turns up to 2.5.
                    If Math.Abs(sngTurnAngle) > 1 And Not boolVectorSelected Or Math.Abs(sngTurnAngle) > 2.5 Then  'Avoid target making silly little turns of a degree or two, unless normal turn mode is selected.


                        ' Example: -150 may come back as 210 when only the left side is blocked,
                        ' so the robot swings the other way round.
                        If Math.Abs(sngTurnAngle) > 135 Then
                            sngTurnAngle = ftnTurnWithoutHittingTail(tbpEstimatedPose, sngTurnAngle)
                        End If

                        ' The target is rebuilt from the angle actually commanded, so the planned
                        ' pose matches a rerouted turn rather than the original request.
                        tbpTargetPose.Orientation = ftnConvertTo360(tbpEstimatedPose.Orientation + sngTurnAngle)

                        tbpTargetPosePlanned = tbpTargetPose

                        ftnBotTurn = ftnExecuteMove(tbpEstimatedPose, "move " & sngTurnAngle & " degrees", tbpTargetPose)

                    Else
                        frmDebug.subWriteShortPose(ftnElapsedTimeS() & " *********** ftnBotTurn:   Turn Ignored.  Target  ", tbpTargetPose)

                        ' ftnBotFwdDistance sets the counter back to 0 when it starts its move, so
                        ' this increment lasts only if that move is aborted.
                        intConsecutiveTurnCounter += 1
                        ftnBotTurn = ftnBotFwdDistance(tbpEstimatedPose, 2)
                    End If


                    If boolKinectConnected Or boolURGConnected Then subWait_ms(150) 'Give Kinect and URG a chance to complete a scan in oscillating mode.

                    If boolRestrictConsecutiveTurns Then intConsecutiveTurnCounter += 1
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnBotTurn :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Picks the turn direction for a large turn. Outside SLAM mode, when the cell one bot radius
    ''' behind is free, it probes both sides at the bot radius, radius plus 2 and radius plus 4,
    ''' stopping at the first blocked side, and reverses the direction only if exactly one side is
    ''' blocked and the turn heads toward it.
    ''' </summary>
    Public Function ftnTurnWithoutHittingTail(ByRef tbpEstimatedPose As typeBotPose, ByRef sngTurnAngle As Single) As Single

        Try

            ftnTurnWithoutHittingTail = sngTurnAngle
            If Not boolSlamMode Then

                Dim boolLeftSideBlocked = False
                Dim boolRightSideBlocked = False

                ' If the cell straight behind is already occupied the side probes are skipped and
                ' the angle is returned unchanged.
                Dim tmcCritter As typeMapCoordinate = ftnLocationFromLocation(tbpEstimatedPose.Location, ftnConvertTo360(tbpEstimatedPose.Orientation - 180), sngBotRadius_i)

                If Not boolOccupiedCell(intBestParticle, tmcCritter.X, tmcCritter.Y) Then

                    Dim Fudge As Single = sngBotRadius_i

                    ' Starting at the bot radius and stepping by 2 while below radius plus 6 gives
                    ' at most three probe distances per side.
                    Do While Not boolLeftSideBlocked And Not boolRightSideBlocked And Fudge < sngBotRadius_i + 6 And Not boolShutDown

                        tmcCritter = ftnLocationFromEstimatedPose(tbpEstimatedPose, 90, Fudge)
                        boolLeftSideBlocked = boolOccupiedCell(intBestParticle, tmcCritter.X, tmcCritter.Y)

                        tmcCritter = ftnLocationFromEstimatedPose(tbpEstimatedPose, -90, Fudge)
                        boolRightSideBlocked = boolOccupiedCell(intBestParticle, tmcCritter.X, tmcCritter.Y)

                        Fudge += 2
                    Loop

                    ' Left side blocked and a negative turn: -150 becomes 360 + (-150) = 210, the
                    ' same heading reached the other way round.
                    If boolLeftSideBlocked And Not boolRightSideBlocked And sngTurnAngle < 0 Then
                        ftnTurnWithoutHittingTail = 360 + sngTurnAngle

                    ElseIf boolRightSideBlocked And Not boolLeftSideBlocked And sngTurnAngle > 0 Then
                        ' Right side blocked and a positive turn: 150 becomes -(360 - 150) = -210.
                        ftnTurnWithoutHittingTail = -(360 - sngTurnAngle)

                    Else
                        ftnTurnWithoutHittingTail = sngTurnAngle
                    End If

                End If


            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnTurnWithoutHittingTail :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Common path for every move command: runs it in simulation or sends it to the robot and
    ''' returns the best pose available afterward. It does nothing while a stop or shutdown is
    ''' flagged and returns tbpEstimatedPose unchanged when the battery check fails.
    ''' </summary>
    Public Function ftnExecuteMove(tbpEstimatedPose As typeBotPose, ByRef strCommand As String, tbpTargetPose As typeBotPose) As typeBotPose

        Dim strResponse As String
        Dim dtmTime As DateTime

        Try
            ftnExecuteMove = tbpEstimatedPose

            ' Gives a stop in progress up to 15 seconds to finish, polling every 100 ms; after
            ' that the move goes ahead anyway and the wait is logged.
            dtmTime = Now.AddMilliseconds(15000)

            Do While boolStopInProgress And Now < dtmTime And Not boolShutDown : subWait_ms(100) : Loop
            If Now >= dtmTime Then frmDebug.subWriteLogs(" ftnExecuteMove :  timeOut waiting for previous move ")

            boolExecuteMoveBusy = True

            subCheckForPause()

            If Not boolShutDown And Not boolStop Then


                tbpTargetPosePlanned = tbpTargetPose

                tbpStartingPosePlanned = tbpEstimatedPose

                If boolSimulatedMovement Then

                    subAdjustBotSpeed(tbpEstimatedPose.Location, tbpTargetPose.Location)

                    ftnExecuteMove = ftnSimulatedExecuteMove(tbpEstimatedPose, strCommand, tbpTargetPose)

                Else

                    ' The battery is queried only when the robot is idle, and a failed check has
                    ' already stopped the robot inside ftnBatteryDisconnected.
                    If Not tmiMoveInfo.boolBotIsMoving AndAlso ftnBatteryDisconnected() Then
                        boolExecuteMoveBusy = False
                        Exit Function
                    End If

                    ' Increments once per command sent, so status lines and logs can be matched to
                    ' each move.
                    intDrivingSequenceNumber += 1


                    frmDebug.subWriteStartMessage(strCommand, tbpEstimatedPose, tbpTargetPose)

                    strStatusDriving = intDrivingSequenceNumber & " : Driving: " & strCommand

                    strResponse = ftnSendCommand(strCommand)

                    ' When the robot reports no motion after the command, the pose is worked out
                    ' here; otherwise the shared tbpBotPose is returned as the pose to use while
                    ' the robot is still moving.
                    If Not tmiMoveInfo.boolBotIsMoving Then

                        subAdjustBotSpeed(tbpEstimatedPose.Location, tbpTargetPose.Location)

                        ' Dead reckoning starts from the shared tbpBotPose, not from
                        ' tbpEstimatedPose, and the result is then adjusted for any communication
                        ' error in the response.
                        ftnExecuteMove = ftnLocalizeUsingDeadReckoning(tbpBotPose, -999, True)

                        ftnExecuteMove = ftnCheckForMoveComError(ftnExecuteMove, strResponse, tbpTargetPose)

                        ' In vector mode the dead-reckoned and corrected pose is dropped and
                        ' tbpBotPose is returned instead.
                        If Not boolVectorSelected Or boolSimulatedMovement Then

                            frmDebug.subWritePose(ftnElapsedTimeS() & "       Pose Derived From Dead Reckoning", ftnExecuteMove)

                            ftnExecuteMove = ftnValidatePose(ftnLocalizeUsingOdometry(ftnExecuteMove), ftnExecuteMove, intBestParticle, True)

                            frmDebug.subWritePose(ftnElapsedTimeS() & "       Pose Derived From Odometry", ftnExecuteMove)

                        Else

                            ftnExecuteMove = tbpBotPose

                        End If

                    Else

                        ftnExecuteMove = tbpBotPose

                    End If

                End If

            ElseIf boolSlamMode And boolLocalizationInProgress Then
                ' Reached only when a shutdown or stop blocked the move; it just logs the reason
                ' when SLAM localization is running.
                frmDebug.subWriteLogs(" ftnExecuteMove :  No  move - boolLocalizationInProgress ")

            End If

            boolExecuteMoveBusy = False

        Catch ex As Exception
            boolExecuteMoveBusy = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnExecuteMove :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Checks a finished move against its target and updates the pose. A miss of more than 5 in
    ''' distance or 15 degrees in heading inflates uncertainty and forces localization, and in
    ''' non-simulated runs it then relocalizes or resets the SLAM path array, runs lost recovery and
    ''' replans if the bot has strayed from the path.
    ''' </summary>
    Public Function ftnPostMoveLocalizeAndPath(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As typeBotPose

        Try

            ftnPostMoveLocalizeAndPath = tbpEstimatedPose

            If boolDebugDrive Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnPostMoveLocalizeAndPath   START")
            End If

            ' ftnConvertTo180 is applied to the heading difference so that, for example, 359
            ' against 1 is treated as 2 degrees apart, not 358.
            If ftnDistanceBetweenLocations_i(ftnPostMoveLocalizeAndPath.Location, tbpTargetPose.Location) > 5 Or Math.Abs(ftnConvertTo180(ftnPostMoveLocalizeAndPath.Orientation - tbpTargetPose.Orientation)) > 15 Then
                frmDebug.subWriteShortPose("ftnPostMoveLocalizeAndPath: tbpEstimatedPose ", tbpEstimatedPose)
                frmDebug.subWriteShortPose("ftnPostMoveLocalizeAndPath: tbpTargetPose ", tbpTargetPose)
                ftnPostMoveLocalizeAndPath.LocationUncertainty.X += 10
                ftnPostMoveLocalizeAndPath.LocationUncertainty.Y += 10
                ftnPostMoveLocalizeAndPath.OrientationUncertainty += 20
                ' Setting the count to 99 makes ftnLocalizationNeeded's check for more than 2
                ' movements succeed unless one of its earlier branches decides first.
                intMovementsSinceLocalization = 99
                frmDebug.subWriteLogs( _
                    "  ftnPostMoveLocalizeAndPath : WARNING - tbpEstimatedPose was not near expected tbpTargetPose ")
            End If

            If Not boolShutDown _
                And Not boolSimulatedMovement Then

                ' Passed by reference to ftnLocalizeTop; only when it comes back True does this
                ' pose become the new reference for later drift checks.
                Dim boolMapSaved As Boolean = False
                If Not boolVectorSelected And ftnLocalizationNeeded(ftnPostMoveLocalizeAndPath) Then

                    ftnPostMoveLocalizeAndPath = ftnLocalizeTop(ftnPostMoveLocalizeAndPath, intBestParticle, boolMapSaved) 'localizeTop clears intMovementSinceLocalization so it will be 0 on return when localization succeeds.
                    If boolMapSaved Then tbpLastLocalizedPose = ftnPostMoveLocalizeAndPath

                ElseIf boolSlamMode Then

                    ' In vector mode with SLAM on, the path array is reset instead of localizing.
                    Call subPathArrayInitialize()

                End If

                ' Lost recovery runs after every non-simulated move, whether or not localization
                ' was done.
                ftnPostMoveLocalizeAndPath = ftnLostRecoveryTop(ftnPostMoveLocalizeAndPath)

                ' Driving toward a destination, a path array value below 4096 at the bot's cell is
                ' logged as off the path, and a new path is generated from the current location.
                If boolDrivingToDestination And intPathArray(ftnPostMoveLocalizeAndPath.Location.X, ftnPostMoveLocalizeAndPath.Location.Y) < 4096 Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnPostMoveLocalizeAndPath :  Bot is too far off the path")
                    Call ftnGeneratePathToDestination(tbpDestination.Location, ftnPostMoveLocalizeAndPath.Location)
                End If


                If boolDebugDrive Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnPostMoveLocalizeAndPath   END" & vbCrLf & vbCrLf & vbCrLf)
                End If
            End If


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPostMoveLocalizeAndPath :  " & ex.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Widens the pose uncertainty when the robot's reply shows the move may not have finished.
    ''' InStr returns 0 when the text is absent, so each branch runs only when its marker appears in
    ''' strResponse.
    ''' </summary>
    Public Function ftnCheckForMoveComError(ByRef tbpEstimatedPose As typeBotPose, ByRef strResponse As String, ByRef tbpTargetPose As typeBotPose) As typeBotPose

        Dim sngDistance As Single


        Try
            ftnCheckForMoveComError = tbpEstimatedPose

            If InStr(strResponse, "COM ERROR") Then

                ' After an error during a forward or curve move the pose stays at the estimate but
                ' gains half the planned distance in each axis, e.g. +10 for a 20 move, plus half
                ' the planned heading change.
                If tmiMoveInfo.tomTypeOfMove = TypeOfMove.FWD Or tmiMoveInfo.tomTypeOfMove = TypeOfMove.CURVE Then
                    sngDistance = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpTargetPose.Location)
                    ftnCheckForMoveComError.LocationUncertainty.X += sngDistance / 2
                    ftnCheckForMoveComError.LocationUncertainty.Y += sngDistance / 2
                    ftnCheckForMoveComError.OrientationUncertainty += Math.Abs(ftnConvertTo180(tbpEstimatedPose.Orientation - tbpTargetPose.Orientation) / 2)
                ElseIf tmiMoveInfo.tomTypeOfMove = TypeOfMove.TURN Then
                    ' A failed turn adds half the intended rotation to the heading doubt; a 90
                    ' degree turn adds 45.
                    ftnCheckForMoveComError.OrientationUncertainty += Math.Abs(ftnConvertTo180(tbpEstimatedPose.Orientation - tbpTargetPose.Orientation) / 2)
                End If

                subSpeak("play phrase 'Communication error.  '")
                intMovementsSinceLocalization = 99

                frmDebug.subWriteLogs("  ") : frmDebug.subWriteLogs(ftnElapsedTimeS() & " **************  Communication Error during movement.  ' *****************************") : frmDebug.subWriteLogs("  ")

            ElseIf InStr(strResponse, "com timeout") Then
                ' A timeout assumes the move reached its target, but with 10 more in each axis and
                ' at least 17 degrees of heading doubt; both this and the error branch force the
                ' next localization.
                ftnCheckForMoveComError = tbpTargetPose
                ftnCheckForMoveComError.LocationUncertainty.X += 10
                ftnCheckForMoveComError.LocationUncertainty.Y += 10
                ftnCheckForMoveComError.OrientationUncertainty = Math.Max(ftnCheckForMoveComError.OrientationUncertainty, 17)
                intMovementsSinceLocalization = 99

                frmDebug.subWriteLogs("  ") : frmDebug.subWriteLogs(ftnElapsedTimeS() & " **************  Communication Timeout during movement.  ' *****************************") : frmDebug.subWriteLogs("  ")

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnCheckForMoveComError :  " & ex.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Plays a move without hardware by stepping dead reckoning every 100 ms and copying each step
    ''' into tbpBotPose. HALT moves and requested stops just record a halt; other moves run until
    ''' their type's end condition is met, and forward and curve moves then jump to the stored
    ''' target.
    ''' </summary>
    Public Function ftnSimulatedExecuteMove(tbpEstimatedPose As typeBotPose, strCommand As String, tbpTargetPose As typeBotPose) As typeBotPose
        Dim boolAlwaysDebugSimulatedExecuteMove As Boolean = True

        Try

            ftnSimulatedExecuteMove = tbpEstimatedPose


            ' A stop request is treated the same as a planned HALT, so a simulated move never
            ' starts while boolStop is set.
            If tomTypeOfMovePlanned = TypeOfMove.HALT _
                Or boolStop Then

                If boolAlwaysDebugSimulatedExecuteMove _
                    Or boolDebugDrive Then frmDebug.subWriteShortPose(ftnElapsedTimeS() & "    )))))))) ftnSimulatedExecuteMove :  HALT", ftnSimulatedExecuteMove)
                ftnSetMoveInfo(TypeOfMove.HALT, ftnSimulatedExecuteMove, ftnSimulatedExecuteMove, True)

            Else

                frmDebug.subWriteStartMessage(strCommand, tbpEstimatedPose, tbpTargetPose)

                frmDebug.subWriteLogs(ftnElapsedTimeS() & "    )))))))) ftnSimulatedExecuteMove :  tomTypeOfMovePlanned = " & tomTypeOfMovePlanned.ToString)
                frmDebug.subWriteShortPose(ftnElapsedTimeS() & "    )))))))) ftnSimulatedExecuteMove :  tbpTargetPose ", tbpTargetPose)

                ' The move record set here holds the start and target poses that the loop's end
                ' tests read back.
                ftnSetMoveInfo(tomTypeOfMovePlanned, ftnSimulatedExecuteMove, tbpTargetPose, True)

                Dim sngGoalDistance = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpTargetPose.Location)
                Dim sngRemainingDistance As Single = sngGoalDistance

                tmiMoveInfo.boolMoveCommandInProgress = False

                ' And binds tighter than Or, so each move type has its own test: a turn continues
                ' until the rotation reaches the planned angle less 0.5 degree, a forward move
                ' while more than 3 remains and the distance covered has not passed the goal, and
                ' a curve while 3 or more remains.
                Do While (tmiMoveInfo.tomTypeOfMove = TypeOfMove.TURN And Math.Abs(ftnConvertTo180(tbpEstimatedPose.Orientation - tbpTargetPose.Orientation)) - 0.5 >= Math.Abs(ftnConvertTo180(tmiMoveInfo.tbpStartingPose.Orientation - ftnSimulatedExecuteMove.Orientation)) Or
                        tmiMoveInfo.tomTypeOfMove = TypeOfMove.FWD And sngRemainingDistance > 3 And sngGoalDistance >= ftnDistanceBetweenLocations_i(tmiMoveInfo.tbpStartingPose.Location, ftnSimulatedExecuteMove.Location) And Not ftnCoordinatesEqual(ftnSimulatedExecuteMove.Location, tbpTargetPose.Location) Or
                        tmiMoveInfo.tomTypeOfMove = TypeOfMove.CURVE And sngRemainingDistance >= 3) _
                        And Not boolStop And Not boolShutDown And Not ftnPosesEqual(ftnSimulatedExecuteMove, tbpTargetPose)
                    ftnSimulatedExecuteMove = ftnLocalizeUsingDeadReckoning(ftnSimulatedExecuteMove, 0, False)
                    sngRemainingDistance = ftnDistanceBetweenLocations_i(tbpTargetPose.Location, ftnSimulatedExecuteMove.Location)

                    If boolDebugDR = True Then
                        frmDebug.subWriteLogs(" ftnSimulatedExecuteMove :  " & CStr(sngRemainingDistance))
                        frmDebug.subWriteLogs(" ftnSimulatedExecuteMove :  " & ftnSimulatedExecuteMove.Location.X & ", " & ftnSimulatedExecuteMove.Location.Y & " at " & ftnSimulatedExecuteMove.Orientation)
                    End If
                    tbpBotPose = ftnSimulatedExecuteMove
                    subWait_ms(100)
                Loop

                If boolAlwaysDebugSimulatedExecuteMove _
                    Or boolDebugDrive Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ************************ ftnSimulatedExecuteMove: end of move  tmiMoveInfo.tomTypeOfMove = " & tmiMoveInfo.tomTypeOfMove.ToString)
                End If

                ' Forward and curve moves pause 100 ms per unit still remaining, e.g. 250 ms for
                ' 2.5, before snapping to the recorded target; turns keep the last dead-reckoned
                ' pose.
                If tmiMoveInfo.tomTypeOfMove <> TypeOfMove.TURN Then
                    subWait_ms(sngRemainingDistance * 100) 'Scale how long it takes as estimate of startup and decellration.
                    ftnSimulatedExecuteMove = tmiMoveInfo.tbpTargetPose
                End If

                ftnSetMoveInfo(TypeOfMove.HALT, ftnSimulatedExecuteMove, ftnSimulatedExecuteMove, False)

            End If

            If boolDebugDrive = True Then frmDebug.subWriteShortPose(ftnElapsedTimeS() & "    )))))))) ftnSimulatedExecuteMove :  ", ftnSimulatedExecuteMove)

            ' The closing HALT record is built from the shared tbpBotPose, which the stepping loop
            ' keeps equal to the last simulated pose.
            intDrivingSequenceNumber += 1
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tmiMoveInfo.tbpTargetPose, False)


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnSimulatedExecuteMove :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Decides whether the bot should relocalize now; the first matching test wins. It also counts
    ''' movements, resetting the count to 0 when it answers True and adding 1 otherwise, so each
    ''' call is treated as one movement.
    ''' </summary>
    Public Function ftnLocalizationNeeded(ByRef tbpEstimatedPose As typeBotPose) As Boolean

        Try
            ftnLocalizationNeeded = False

            If boolSimulatedMovement Or boolShutDown Then
                ftnLocalizationNeeded = False
            ElseIf (boolKinectConnected Or boolURGConnected) And
                (tbpEstimatedPose.LocationUncertainty.X > 11 Or tbpEstimatedPose.LocationUncertainty.Y > 11 Or tbpEstimatedPose.OrientationUncertainty > 11) Then
                ' With Kinect or URG connected, more than 11 of location doubt in either axis or
                ' 11 degrees of heading doubt is enough.
                ftnLocalizationNeeded = True
            ElseIf ftnPoseUncertaintyFactor(tbpEstimatedPose) > 480 Then
                ftnLocalizationNeeded = True
            ElseIf Not (Math.Abs(ftnConvertTo180(tbpLastLocalizedPose.Orientation - tbpEstimatedPose.Orientation)) < 25) Then
                ftnLocalizationNeeded = True
            ElseIf ftnDistanceBetweenLocations_i(tbpLastLocalizedPose.Location, tbpEstimatedPose.Location) > 6 Then
                ftnLocalizationNeeded = True
            ElseIf intMovementsSinceLocalization > 2 Then
                ftnLocalizationNeeded = True
            ElseIf intConsecutiveTurnCounter <= 3 Then
                ' The previous branch already took counts above 2, so here this gives False; the
                ' SLAM branch below is reached only after more than 3 turns in a row.
                ftnLocalizationNeeded = intMovementsSinceLocalization > 2
            ElseIf boolSlamMode Then ' Must have 2 consecutive movements in SLAM mode or they get lost. Must wander a little before the map expands enough to change the drain fields and that stops robot.
                ftnLocalizationNeeded = True
            End If


            If ftnLocalizationNeeded Then
                intMovementsSinceLocalization = 0
            Else
                intMovementsSinceLocalization += 1
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnLocalizationNeeded :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns True and stops the robot when the voltage reading looks missing or low. In
    ''' simulation it always returns False, and in vector mode the stored voltage values are checked
    ''' without sending a new battery query.
    ''' </summary>
    Public Function ftnBatteryDisconnected() As Boolean

        Try
            ftnBatteryDisconnected = False

            If Not boolSimulatedMovement Then

                Dim strStringToSend As String = "battery"

                If Not boolVectorSelected Then ftnSendCommand(strStringToSend)

                ' Disconnection is judged by the voltage status text (the exact literal here or
                ' any "--") or by a voltage under 70% of the docking trigger, e.g. below 8.4 when
                ' the trigger is 12.
                If strStatusBotVoltage = "   ??   " Or InStr(strStatusBotVoltage, "--") <> 0 Or sngBotBatteryVoltage < sngDockTriggerBot * 0.7 Then

                    ftnBatteryDisconnected = True

                    strStatusDriving = intDrivingSequenceNumber & " : BATTERY DISCONNECTED! "

                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "    |||||||||||  BATTERY DISCONNECT DETECTED  |||||||||||")
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "                   Battery Voltage = " & sngBotBatteryVoltage)

                    subSpeak("play phrase 'BATTERY DISCONNECTED'")

                    ' The stop is sent with power 0, so the status text set just above is not
                    ' overwritten.
                    ftnBotStop(tbpBotPose, 0)

                End If

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnBatteryDisconnected :  " & ex.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Recovery routine for a blocked move while driving to a destination: back up 6, relocalize,
    ''' go forward 2 and relocalize again. Whatever the branch, the result is written to tbpBotPose
    ''' at the end.
    ''' </summary>
    Public Function ftnGetUnStuck(ByRef tbpEstimatedPose As typeBotPose, ByRef tomTypeOfMove As TypeOfMove) As typeBotPose

        Try
            ftnGetUnStuck = tbpEstimatedPose

            If boolDebugDrive Then frmDebug.subWriteLogs(" tbpEstimatedPose:  START " & tomTypeOfMove.ToString)
            If Not boolStop And Not boolShutDown And boolDrivingToDestination Then

                frmDebug.subWriteLogs(" ftnGetUnStuck :  Move back 6 then forward 2")

                ' After a turn both moves start from the shared tbpBotPose, refreshed by
                ' localization in between; after forward or curve moves both start from the
                ' caller's pose.
                If tomTypeOfMove = TypeOfMove.TURN Then

                    ftnGetUnStuck = ftnMoveNonDestination(tbpBotPose, -6)
                    ftnGetUnStuck = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                    tbpBotPose = ftnGetUnStuck
                    ftnGetUnStuck = ftnMoveNonDestination(tbpBotPose, 2)

                ElseIf tomTypeOfMove = TypeOfMove.FWD _
                    Or tomTypeOfMove = TypeOfMove.CURVE Then
                    ftnGetUnStuck = ftnMoveNonDestination(tbpEstimatedPose, -6)
                    ftnGetUnStuck = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                    tbpBotPose = ftnGetUnStuck
                    ftnGetUnStuck = ftnMoveNonDestination(tbpEstimatedPose, 2)
                End If

                ' Moves of other types get no backing up, only this final localization.
                ftnGetUnStuck = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
            End If
            tbpBotPose = ftnGetUnStuck

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetUnStuck :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Drives straight without counting as destination driving, putting boolDrivingToDestination
    ''' back to its old value afterward; a negative distance reverses as in ftnBotFwdDistance.
    ''' </summary>
    Public Function ftnMoveNonDestination(ByRef tbpEstimatedPose As typeBotPose, ByRef sngDistance As Single) As typeBotPose

        Dim boolDrivingToDestinationWas As Boolean = boolDrivingToDestination

        boolDrivingToDestination = False
        ftnMoveNonDestination = ftnBotFwdDistance(tbpEstimatedPose, sngDistance)
        boolDrivingToDestination = boolDrivingToDestinationWas

    End Function


End Module
