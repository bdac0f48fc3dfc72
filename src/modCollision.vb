' Recovers the bot's pose after a collision reported by a numeric code, using a shared pose and
' flags. It re-estimates the pose by dead reckoning, stops the bot and relocalizes. In SLAM mode
' it then halts and asks for a manual pose correction. Otherwise it backs away from a front hit or
' moves forward from a rear hit, keeps the result off walls and relocalizes. ftnPoseAfterCollision
' widens the pose uncertainty before localizing, so the search covers a larger area after the
' impact.
Option Strict Off
Option Explicit On

Module modCollision

    Public Function ftnCollisionRecovery(tbpEstimatedPose As typeBotPose, ByRef byteCollisionCode As Byte) As typeBotPose
        Try
            ' Default result, so a code of 7 returns the estimated pose unchanged.
            ftnCollisionRecovery = tbpEstimatedPose

            '*************************************************************************
            '*************************************************************************
            '*** BOT COLLISIONS ******************************************************
            '*************************************************************************
            '*************************************************************************

            If byteCollisionCode = 7 Then
                'do nothing
            Else
                ' Collision detection stays off for the whole recovery and is switched back on at
                ' its end.
                boolCollisionDetectionEnable = False

                tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0.2!, True)

                If tmiMoveInfo.boolBotIsMoving Then
                    tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                End If

                subSpeak("play phrase doh")
                ' The best particle is passed to every localization here, so all of them score
                ' against the same map hypothesis.
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)

                ftnCollisionRecovery = tbpBotPose

                If boolSlamMode Then
                    Dim strMsg As String
                    strMsg = " There was a collision and TorreRio cannot determine the resulting pose accurately!" & vbNewLine &
                                "Move the Bot away from whatever it collided with and adjust the Pose " & vbNewLine &
                                           "(Press Configure->Pose) to reflect the actual Pose.  " & vbNewLine &
                                           "Press Tools->Localization to perform a final correction."
                    boolStop = True
                    boolDrivingToDestination = False
                    ' The code is passed ByRef, so the caller sees 7, and any later call with this
                    ' code skips recovery entirely.
                    byteCollisionCode = 7
                    MsgBox(strMsg)
                Else
                    ' When a stop or shutdown is pending, no avoidance move is made, but the pose
                    ' is still clamped, wall-checked and relocalized below.
                    If boolStop = False And boolShutDown = False Then
                        frmDebug.subWriteLogs(" }}}}}}}}}}  WARNING: Collision Recovery Initiated")

                        Call subWait_ms(250)

                        ' Recovery starts from the caller's estimated pose, widened and
                        ' relocalized, rather than from the shared pose stopped above.
                        ftnCollisionRecovery = ftnPoseAfterCollision(tbpEstimatedPose)

                        tbpBotPose = ftnCollisionRecovery

                        Select Case byteCollisionCode
                            Case 6
                                frmDebug.subWriteLogs(" }}}}}}}}}}  WARNING: Collision Detected - Right Front")
                                strStatusDriving = CStr(intDrivingSequenceNumber) & ": COLLISION  - Right Front"
                                Dim rvCollision As typeRangeVector
                                ' The backward distance is the negated obstacle range clamped
                                ' between -6 and -2. For example, a range of 4 gives -4, a range
                                ' of 10 gives -6, and a range of 1 gives -1, which the Min raises
                                ' to -2.
                                rvCollision = ftnObstacleVectorTop(tbpBotPose, TypeOfMove.FWD, tbpEstimatedPose, ftnConvertToPose(ftnLocationFromEstimatedPose(tbpEstimatedPose, 180, 0), tbpEstimatedPose.Orientation))
                                ftnCollisionRecovery = ftnBotFwdDistance(ftnCollisionRecovery, Math.Min(Math.Max(-6.0!, -rvCollision.sngRange_i), -2.0!))
                                subSpeak("play phrase 'it jumped in front of me!'")

                            Case 5
                                frmDebug.subWriteLogs(" }}}}}}}}}}  WARNING: Collision Detected - Left Front")
                                strStatusDriving = CStr(intDrivingSequenceNumber) & ": COLLISION  - Left Front"

                                Dim rvCollision As typeRangeVector
                                ' Same clamped backward move as the right-front case; only the log
                                ' and speech differ.
                                rvCollision = ftnObstacleVectorTop(tbpBotPose, TypeOfMove.FWD, tbpEstimatedPose, ftnConvertToPose(ftnLocationFromEstimatedPose(tbpEstimatedPose, 180, 0), tbpEstimatedPose.Orientation))
                                ftnCollisionRecovery = ftnBotFwdDistance(ftnCollisionRecovery, Math.Min(Math.Max(-6.0!, -rvCollision.sngRange_i), -2.0!))
                                subSpeak("play phrase 'pardon me!'")

                            Case 4
                                frmDebug.subWriteLogs(" }}}}}}}}}}  WARNING: Collision Detected -  Front")
                                strStatusDriving = CStr(intDrivingSequenceNumber) & ": COLLISION  -  Front"

                                Dim rvCollision As typeRangeVector
                                ' Same clamped backward move as the other front cases.
                                rvCollision = ftnObstacleVectorTop(tbpBotPose, TypeOfMove.FWD, tbpEstimatedPose, ftnConvertToPose(ftnLocationFromEstimatedPose(tbpEstimatedPose, 180, 0), tbpEstimatedPose.Orientation))
                                ftnCollisionRecovery = ftnBotFwdDistance(ftnCollisionRecovery, Math.Min(Math.Max(-6.0!, -rvCollision.sngRange_i), -2.0!))
                                subSpeak("play phrase 'get out of my way!'")

                            Case 3
                                frmDebug.subWriteLogs(" }}}}}}}}}}  WARNING: Collision Detected - Rear")
                                strStatusDriving = CStr(intDrivingSequenceNumber) & ": COLLISION  - Rear"
                                ' A rear hit uses a fixed forward move of 6 with no obstacle
                                ' lookup.
                                ftnCollisionRecovery = ftnBotFwdDistance(ftnCollisionRecovery, 6.0!)
                                subSpeak("play phrase 'it snuck up on me!'")

                            Case Else
                                frmDebug.subWriteLogs(" }}}}}}}}}}  No Action taken:  no collision detected")

                        End Select
                    End If

                    ' The location is clamped first, so the wall-distance array below is indexed
                    ' within its bounds.
                    ftnCollisionRecovery.Location = ftnCheckMapArrayLimits(ftnCollisionRecovery.Location)
                    ' Squared distances are compared, so no square root is needed. If the moved
                    ' location lies closer to a wall than the bot's radius, the move is discarded
                    ' and the caller's estimated location is kept.
                    If intDistanceFromWallSquaredArray_i2(intBestParticle, ftnCollisionRecovery.Location.X, ftnCollisionRecovery.Location.Y) < intBotRadiusSquared_i2 Then
                        ftnCollisionRecovery.Location = tbpEstimatedPose.Location
                    End If

                    ' Final localization from the corrected pose; the shared pose and the result
                    ' are set to the same value.
                    tbpBotPose = ftnLocalizeTop(ftnCollisionRecovery, intBestParticle, False)

                    ftnCollisionRecovery = tbpBotPose

                    ftnSendCommand("battery")

                End If
                boolCollisionDetectionEnable = True
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " EXCEPTION in ftnCollisionRecovery :  " & ex.ToString)
        End Try
    End Function

    Private Function ftnPoseAfterCollision(tbpEstimatedPose As typeBotPose) As typeBotPose
        Try
            ' With a range sensor connected, the uncertainty grows from its current value. Without
            ' one, it is set to fixed wider values. For example, an orientation uncertainty of 10
            ' becomes 40 with a sensor and 60 without.
            If boolURGConnected Or boolKinectConnected Then
                frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " ************************ftnPoseAfterCollision: ")

                tbpEstimatedPose.OrientationUncertainty += 30
                tbpEstimatedPose.LocationUncertainty.X += 6
                tbpEstimatedPose.LocationUncertainty.Y += 6

                ftnPoseAfterCollision = ftnLocalizeTop(tbpEstimatedPose, intBestParticle, False)
            Else
                tbpEstimatedPose.OrientationUncertainty = 60
                tbpEstimatedPose.LocationUncertainty.X = 40
                tbpEstimatedPose.LocationUncertainty.Y = 40

                ftnPoseAfterCollision = ftnLocalizeTop(tbpEstimatedPose, intBestParticle, False)
            End If

        Catch ex As Exception
            ' On an exception the function returns its default structure, which the caller then
            ' uses as the recovered pose.
            frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " EXCEPTION in ftnPoseAfterCollision :  " & ex.ToString)
        End Try
    End Function

End Module
