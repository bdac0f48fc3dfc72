' Sends one planned move to the Vector robot through the Anki Vector SDK, driven by shared module
' state: the planned move type, the manual-control flag and the current pose tbpBotPose. When
' docked, a call only undocks and moves nothing; when connected, it records the inertial pose,
' dead-reckons the expected end pose and stores it through ftnSetMoveInfo before commanding the
' robot. Manual control starts the wheel motors directly and leaves them running. Other moves use
' SDK behaviors and are then followed by ftnVectorLocalize. Any exception halts the robot and
' marks the move failed.
Imports Anki.Vector
Imports Anki.Vector.ExternalInterface
Imports Anki.Vector.Types

Partial Public Module modIF_Vector


    ''' <summary>
    ''' Being an Async Sub, callers cannot await completion. Work before the first Await runs on the
    ''' caller's thread, and the Try block catches exceptions raised after the Await.
    ''' </summary>
    Public Async Sub subMoveCommand(sngDistance_i As Single)

        Try

            Dim tbpPostMoveBotPose As typeBotPose

            ' Custom object detection is switched off before every command, including undock-only
            ' calls.
            Await avrVector.Vision.DisableCustomObjectDetection().ConfigureAwait(False)

            ' The docked branch and the connected branch are exclusive, so a docked robot needs a
            ' second call to actually move.
            If boolDocked Then

                Await ftnUnDock().ConfigureAwait(False)

            ElseIf boolBotConnected Then

                If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveCommand :  " & sngDistance_i)

                ' Captures the inertial pose before any motion command so the move can be compared
                ' against it afterwards.
                Call subVectorInertialPoseBeforeMove()

                ' A manual turn only starts the wheels spinning in opposite directions.
                ' sngDistance_i sets the dead-reckoned heading and the spin direction, not the
                ' motor run time.
                If tomTypeOfMovePlanned = TypeOfMove.TURN And boolManualControl Then

                    'Calculate the new bot pose
                    tbpPostMoveBotPose = ftnTurnDR(tbpBotPose, sngDistance_i, True)

                    ' Degrees to radians, for example 90 gives 90 * 0.017453 = 1.5708.
                    Dim sngTurnAngle As Single = sngDistance_i * 0.017453

                    If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveCommand :  sngTurnAngle = " & sngDistance_i)

                    'command the bot to execute a move
                    Dim sngMaxSpeedDeg_dps As Single = sngBotAngularVelocityMax_dps * 10.0F / 13.0F

                    'change desired PID parameters
                    sngBotAngularVelocity_dps = 65.0F
                    ' The angular speed and acceleration are fixed at 65 before
                    ' subRecalculateBotSpeeds derives the dependent speeds.
                    sngBotAngularAcceleration_dps2 = 65.0F

                    Call subRecalculateBotSpeeds()

                    Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpPostMoveBotPose, True)
                    tmiMoveInfo.boolMoveCommandInProgress = False

                    ' A negative value drives the left wheel forward and the right wheel backward,
                    ' and a positive value does the reverse. Both wheels use the same magnitude,
                    ' for example a maximum of 130 gives 130 * 10 / 13 = 100.
                    If sngDistance_i < 0 Then
                        avrVector.Motors.SetWheelMotors(sngMaxSpeedDeg_dps, -sngMaxSpeedDeg_dps, 0, 0)
                    Else
                        avrVector.Motors.SetWheelMotors(-sngMaxSpeedDeg_dps, sngMaxSpeedDeg_dps, 0, 0)
                    End If

                    tmiMoveInfo.boolMoveCommandInProgress = False

                Else
                    ' In automatic mode a turn is a blocking TurnInPlace, with both the angle and
                    ' the speed converted to radians.
                    If tomTypeOfMovePlanned = TypeOfMove.TURN Then

                        'Calculate the new bot pose
                        tbpPostMoveBotPose = ftnTurnDR(tbpBotPose, sngDistance_i, True)

                        ' Carpet compensation lengthens only the commanded amount, for example 10
                        ' becomes 10.6. The dead-reckoned pose above is computed before the
                        ' scaling.
                        If boolCarpetCompensation Then
                            sngDistance_i *= 1.06
                        End If

                        Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpPostMoveBotPose, True)
                        tmiMoveInfo.boolMoveCommandInProgress = False

                        Dim sngTurnAngle As Single = sngDistance_i * 0.017453

                        If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveCommand :  sngTurnAngle = " & sngDistance_i)

                        'command the bot to execute a move
                        Dim a_result As ActionResult = Await avrVector.Behavior.TurnInPlace(sngTurnAngle, sngBotAngularVelocity_dps * 0.017453, 0, 0, False, 0).ConfigureAwait(False)

                    ElseIf tomTypeOfMovePlanned = TypeOfMove.HALT Or tomTypeOfMovePlanned = TypeOfMove.CURVE Or tomTypeOfMovePlanned = TypeOfMove.NONE Then

                        ' These move types are logged and skipped, with the start pose reused as
                        ' the end pose so the move info stays consistent.
                        tbpPostMoveBotPose = tbpBotPose
                        Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpBotPose, True)
                        tmiMoveInfo.boolMoveCommandInProgress = False
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveCommand : ==========================  UNSUPPORTED MOVE " & tomTypeOfMovePlanned.ToString)

                    ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD And boolManualControl Then

                        frmDebug.subWriteLogs(ftnElapsedTimeS() & "  subMoveCommand  FWD :  ")

                        'get the new bot pose
                        tbpPostMoveBotPose = ftnFwdDR(tbpBotPose, sngDistance_i, True)


                        If boolCarpetCompensation Then
                            sngDistance_i *= 1.06
                        End If

                        ' Manual forward drive runs both wheels at the same speed, with the sign
                        ' taken from the distance. The maximum is scaled by 10, so 5 gives 50.
                        Dim sngFwdSpeed As Single = sngBotLinearVelocityMax_cmps * 10.0F

                        If sngDistance_i < 0 Then sngFwdSpeed = -sngFwdSpeed

                        Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpPostMoveBotPose, True)
                        tmiMoveInfo.boolMoveCommandInProgress = False

                        avrVector.Motors.SetWheelMotors(sngFwdSpeed, sngFwdSpeed, 0, 0)

                    Else
                        If tomTypeOfMovePlanned = TypeOfMove.FWD Then

                            'get the new bot pose
                            tbpPostMoveBotPose = ftnFwdDR(tbpBotPose, sngDistance_i, True)

                            If boolCarpetCompensation Then
                                sngDistance_i *= 1.06
                            End If

                            Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpPostMoveBotPose, True)
                            tmiMoveInfo.boolMoveCommandInProgress = False

                            'command the bot to execute a move
                            Dim a_result As ActionResult = Await avrVector.Behavior.DriveStraight(sngDistance_i * 25.4, sngBotLinearVelocity_cmps * 10.0F, False, 0).ConfigureAwait(False)

                        ElseIf tomTypeOfMovePlanned = TypeOfMove.CURVE Then

                            'Cacluculate the curve to be executed
                            tbpPostMoveBotPose = ftnCurve_DR(tbpBotPose, tbpPostMoveBotPose, sngDistance_i, True)

                            'compensate for driving in carpet
                            If boolCarpetCompensation Then
                                sngDistance_i *= 1.06
                            End If

                            ' The curve end pose comes from ftnCurve_DR, and both poses are
                            ' converted before ftnVectorMoveCurved runs.
                            Await ftnVectorMoveCurved(ftnConvertTotbpp(tbpBotPose.Location.X, tbpBotPose.Location.Y, tbpBotPose.Orientation), ftnConvertTotbpp(tbpPostMoveBotPose.Location.X, tbpPostMoveBotPose.Location.Y, tbpPostMoveBotPose.Orientation), ftnConvertTotmcp(0, 0)).ConfigureAwait(False)

                        Else
                            tbpPostMoveBotPose = tbpBotPose
                            Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpBotPose, tbpBotPose, True)
                            tmiMoveInfo.boolMoveCommandInProgress = False
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveCommand : ==========================  UNSUPPORTED MOVE " & tomTypeOfMovePlanned.ToString)
                        End If
                    End If
                End If

                ' Localization runs only in automatic mode. It replaces tbpBotPose with the
                ' corrected pose and receives the distance after carpet scaling.
                If Not boolManualControl Then
                    tbpBotPose = Await ftnVectorLocalize(tomTypeOfMovePlanned, tbpPostMoveBotPose, sngDistance_i).ConfigureAwait(False)
                End If

            End If

        Catch ex As Exception

            ' Writes 999 into the inertial start orientation, records a HALT with the unchanged
            ' pose and stops the robot before logging.
            tbpVectorInertialStartPose.Orientation = 999
            Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
            strStatusDriving = "Move Failed"
            Call subStop()
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subMoveCommand :  " & ex.ToString)
            Exit Sub

        End Try
    End Sub
End Module
