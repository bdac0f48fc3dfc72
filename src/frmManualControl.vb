''' <summary>
''' Turns key presses on this form into manual robot actions, bracketed by KeyDown and KeyUp through
''' the shared boolManualControl flag. Drive and turn keys move the shared pose tbpBotPose through
''' movement helpers, then relocalize it when a Kinect or URG sensor is connected. Arm, head, speech
''' and range keys send text commands when boolVectorSelected is set; otherwise they raise request
''' flags on frmArm or call subSpeak. KeyDown claims control and KeyUp releases it after stopping
''' any curve, turn or forward move. The boolKeyUpBusy flag keeps KeyUp handlers from overlapping.
''' </summary>
Public Class frmManualControl
    ''' <summary>
    ''' Set while a KeyUp handler is stopping the bot and cleared on both its normal and exception
    ''' paths, so a later KeyUp waits for it.
    ''' </summary>
    Dim boolKeyUpBusy As Boolean = False
    Public Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Because this stays False, the H and F keys take the frmArm branch even when
        ' boolVectorSelected is set.
        Dim boolFast As Boolean = False

        Dim ftoEstimatedPose As typeBotPose
        Dim strMsg As String

        Try
            ' A press is ignored while manual control is already claimed, localization runs or
            ' SLAM mode is on, so repeated key downs from a held key do nothing until KeyUp clears
            ' boolManualControl. Docking flags are cleared because the bot is about to move.
            If Not boolManualControl And Not boolLocalizationInProgress And Not boolSlamMode Then
                boolManualControl = True
                boolDocked = False
                boolDockMode = False

                ' The turn branches build their target orientation from this value.
                ftoEstimatedPose = tbpBotPose
                If e.KeyCode = Keys.Down Or e.KeyCode = Keys.S Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:  BACK")
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -sngMaxTravel_i)
                    If boolKinectConnected Or boolURGConnected Then
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, 0)
                    End If
                ElseIf e.KeyCode = Keys.Up Or e.KeyCode = Keys.W Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:  FWD")
                    ftoEstimatedPose.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, sngMaxTravel_i)
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, sngMaxTravel_i)
                    If boolKinectConnected Or boolURGConnected Then
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, 0)
                    End If
                ElseIf e.KeyCode = Keys.Right Or e.KeyCode = Keys.D Then  'This is the code for right arrow.
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:  TURN RIGHT")
                    ' A right turn subtracts 179 degrees and a left turn adds 179 degrees. For an
                    ' orientation of 90, the right turn passes -89 to ftnConvertTo360.
                    ftoEstimatedPose.Orientation = ftnConvertTo360(ftoEstimatedPose.Orientation - 179)
                    tbpBotPose = ftnBotTurn(tbpBotPose, 0, ftoEstimatedPose)
                    If boolKinectConnected Or boolURGConnected Then
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, 0)
                    End If
                ElseIf e.KeyCode = Keys.Left Or e.KeyCode = Keys.A Then  'This is the code for left arrow.
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:  TURN LEFT")
                    ftoEstimatedPose.Orientation = ftnConvertTo360(ftoEstimatedPose.Orientation + 179)
                    tbpBotPose = ftnBotTurn(tbpBotPose, 0, ftoEstimatedPose)
                    If boolKinectConnected Or boolURGConnected Then
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, 0)
                    End If
                ElseIf e.KeyCode = Keys.T Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:   Lift Arm")
                    If boolVectorSelected Then
                        ftnSendCommand("armup 15")
                    Else
                        ' frmArm acts on these fields elsewhere. intXAPI is set to 10 before each
                        ' arm direction flag is raised.
                        frmArm.intXAPI = 10
                        frmArm.boolArmUp = True

                    End If
                ElseIf e.KeyCode = Keys.G Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:   Lower Arm")
                    If boolVectorSelected Then
                        ftnSendCommand("armdn 20")
                    Else
                        frmArm.intXAPI = 10
                        frmArm.boolArmDown = True
                    End If
                ElseIf e.KeyCode = Keys.H Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:   Arm Out")
                    If boolFast And boolVectorSelected Then
                        ftnSendCommand("armup 10")
                    Else
                        frmArm.intXAPI = 10
                        frmArm.boolArmOut = True
                    End If
                ElseIf e.KeyCode = Keys.F Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:   Arm In")
                    If boolFast And boolVectorSelected Then
                        ftnSendCommand("armdn 10")
                    Else
                        frmArm.intXAPI = 10
                        frmArm.boolArmIn = True
                    End If
                ElseIf e.KeyCode = Keys.U Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:   Lift Head")
                    If boolVectorSelected Then
                        ftnSendCommand("headup")
                    Else
                        ' The head keys only raise a look flag on frmArm; unlike the arm keys,
                        ' they set no intXAPI value.
                        frmArm.boolLookUpAPI = True
                    End If
                ElseIf e.KeyCode = Keys.J Then
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:   Lower Head")
                    If boolVectorSelected Then
                        ftnSendCommand("headdn")
                    Else
                        frmArm.boolLookDownAPI = True
                    End If
                ElseIf e.KeyCode = Keys.Enter Then  'This is the code for Enter.
                    boolStop = False
                    strMsg = InputBox("What do you want to say ", "Text to Speak", "")
                    ' Cancelling the InputBox returns an empty string, so nothing is spoken or
                    ' logged.
                    If strMsg <> "" Then
                        frmDebug.subWriteLogs("))))))  Manual Control:   Speak " & strMsg)
                        If boolVectorSelected Then
                            ftnSendCommand("play phrase '" & strMsg & "'")
                        Else
                            subSpeak("play phrase '" & strMsg & "'")
                        End If
                    End If
                ElseIf boolVectorSelected And e.KeyCode = Keys.O Then  'This is the code for O.
                    boolStop = False
                    frmDebug.subWriteLogs("))))))  Manual Control:  Vector Obstacle Distance = " & ftnSendCommand("range"))
                End If

                ' With boolHeroSelected set, the handler pauses 500 ms after issuing the command.
                If boolHeroSelected Then subWait_ms(500)
                ' If boolManualControl was cleared while this handler ran, the move is halted
                ' here, with the current pose as both start and target.
                If Not boolManualControl Then
                    ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True)
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in Form_KeyDown :  " & ex.ToString)
            ' Releasing control here lets the next key press be accepted after a failure.
            boolManualControl = False
        End Try

    End Sub

    Public Sub Form_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Try
            ' Polls every 50 ms for up to 5 seconds, or until shutdown, while another KeyUp holds
            ' boolKeyUpBusy. After the timeout it carries on anyway.
            Dim dtTimeOut As Date = Now.AddSeconds(5)
            Do While boolKeyUpBusy And Now < dtTimeOut And Not boolShutDown
                subWait_ms(50)
            Loop
            boolKeyUpBusy = True

            ' Only curve, turn and forward moves are stopped, only for a connected or simulated
            ' bot, and never when boolHeroSelected is set.
            If boolManualControl And Not boolHeroSelected Then
                If (boolBotConnected Or boolSimulatedMovement) And (tmiMoveInfo.tomTypeOfMove = TypeOfMove.CURVE Or tmiMoveInfo.tomTypeOfMove = TypeOfMove.TURN Or tmiMoveInfo.tomTypeOfMove = TypeOfMove.FWD) Then
                    ' For Vector, the move target is set to the current pose before ftnBotStop is
                    ' called.
                    If boolVectorSelected Then tmiMoveInfo.tbpTargetPose = tbpBotPose
                    tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                End If
            End If
            ' Control is released on every normal exit, even when no stop was sent, so the next
            ' KeyDown can start a new action.
            boolManualControl = False
            boolKeyUpBusy = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in Form_KeyUp :  " & ex.ToString)
            boolKeyUpBusy = False
            boolManualControl = False
        End Try
    End Sub
End Class
