' A window for SLAM mode that switches the shared SLAM flag on and off, shows the pose and error
' of the best or a user-chosen particle, and lets the user drive the robot with arrow buttons or
' by holding the mouse on a drive pad. All robot state (tbpBotPose, intBestParticle, tmiMoveInfo,
' boolLocalizationInProgress) is shared with code outside the form. Each manual move replaces
' tbpBotPose with the move function's result, relocalizes from it, then stops the robot. Private
' busy flags stop the pirouette, arrow-button and pad handlers from re-entering themselves. The
' pad handler polls the left button through NativeMethods and starts curve, turn or reverse moves
' on new threads.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class frmSlam
    ''' <summary>
    ''' Matches subSlamInit's signature so the method can queue itself onto the UI thread.
    ''' </summary>
    Public Delegate Sub DelegateSlamInit()

    ''' <summary>
    ''' Guards butPirouette_Click only; it is reset at the end of a successful pirouette.
    ''' </summary>
    Private boolPirouetteBusy As Boolean = False
    ''' <summary>
    ''' Shared by the four arrow-button handlers, so only one button move runs at a time.
    ''' </summary>
    Private boolMovementInProgress As Boolean = False
    ''' <summary>
    ''' True while the pad loop in subManualDrive runs. It blocks re-entry, and timerUpdate_Tick
    ''' skips Me.Refresh so the drive line drawn on the pad is not repainted away.
    ''' </summary>
    Private boolManualDriveBusy As Boolean = False
    ''' <summary>
    ''' Public flag that is True from the moment a pad command is chosen until about 50 ms after its
    ''' thread starts, and cleared on every exit path of subManualDrive.
    ''' </summary>
    Public boolManualCommand As Boolean = False
    ''' <summary>
    ''' May be called from any thread. Off the UI thread it only queues itself with BeginInvoke and
    ''' returns at once, so the map conversion happens later on the UI thread.
    ''' </summary>
    Public Sub subSlamInit()
        Try

            If Me.InvokeRequired Then
                Dim d As New DelegateSlamInit(AddressOf subSlamInit)
                Me.BeginInvoke(d)
            Else
                boolSlamMode = True

                ' Variables are recalculated before the best particle's map is converted, so the
                ' conversion sees current values.
                subRecalculateVariables()
                subConvertMapToArrays(intBestParticle)

                boolSlamMode = True

            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subSlamInit :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on FormClosed however the form closes, so SLAM mode is always cleared and the best
    ''' particle index returns to 0.
    ''' </summary>
    Private Sub subSlamQuit(sender As System.Object, e As System.EventArgs) Handles Me.FormClosed
        Try
            boolSlamMode = False
            intBestParticle = 0
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subSlamQuit :  " & ex.ToString)
        End Try
    End Sub



    Private Sub butOK_Click(sender As System.Object, e As System.EventArgs) Handles butOK.Click
        ' Clears the mode before closing; subSlamQuit clears it again on FormClosed.
        boolSlamMode = False

        Me.Close()

    End Sub
    Private Sub butPirouette_Click() Handles butPirouette.Click
        Try
            ' Starts only when no pirouette is running, the robot is not moving and no destination
            ' drive is active.
            If Not boolPirouetteBusy And Not tmiMoveInfo.boolBotIsMoving And Not boolDrivingToDestination Then
                boolPirouetteBusy = True
                ' A full 360 degree turn ends where it started, so both the planned target and the
                ' planned start are the current pose.
                tbpTargetPosePlanned = tbpBotPose
                tbpStartingPosePlanned = tbpBotPose
                intDrivingSequenceNumber += 1
                frmDebug.subWriteStartMessage("Pirouette", tbpBotPose, tbpTargetPosePlanned)
                tomTypeOfMovePlanned = TypeOfMove.TURN
                ftnSendCommand("move 360 degrees")

                ' Relocalizes after the turn command and before the beep and stop, updating
                ' tbpBotPose with the result.
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)

                subSpeak("play phrase Beep")
                ' Blocks the UI thread for 200 ms after the beep before the stop is sent.
                Thread.Sleep(200)

                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                boolPirouetteBusy = False
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in butPiroette_Click :  " & ex.ToString)
        End Try
    End Sub


    Private Sub butLocalize_Click(sender As Object, e As EventArgs) Handles butLocalize.Click
        Try
            ' Does nothing while a localization is already running. The returned pose is
            ' discarded, so tbpBotPose is not updated by this button.
            If Not boolLocalizationInProgress Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "    butLocalize_Click:              Starting Localization ")
                ftnLocalizeTop(tbpBotPose, intBestParticle, True)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in butLocalize_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub updnMapSelect_ValueChanged(sender As Object, e As EventArgs) Handles updnMapSelect.ValueChanged
        Try
            ' Acts only when the user has focus on the selector, so the timer's programmatic
            ' writes to Value do not reload a map or overwrite the robot pose.
            If updnMapSelect.Focused Then
                With updnMapSelect
                    subConvertOccupencyOddsToMap(.Value)
                End With
                ' Choosing a particle makes its pose the robot's current pose, not only the
                ' displayed one.
                tbpBotPose = tbpParticlePose(updnMapSelect.Value)
                txtParticlePose.Text = tbpParticlePose(updnMapSelect.Value).Location.X & ", " & tbpParticlePose(updnMapSelect.Value).Location.Y & " at " & tbpParticlePose(updnMapSelect.Value).Orientation
                ' The error is shown relative to the unacceptable limit, e.g. a pose error of 3
                ' with a limit of 6 displays 0.50; a value above 1 means the error is past the
                ' limit.
                txtError.Text = FormatNumber(sngPoseError(updnMapSelect.Value) / sngUnacceptableError, 2)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnMapSelect_ValueChanged :  " & ex.ToString)
        End Try
    End Sub


    Private Sub timerUpdate_Tick() Handles timerUpdate.Tick
        ' Keeps the selector on the best particle unless the user is using it, localization is
        ' running or shutdown has begun.
        If Me.Visible And Not updnMapSelect.Focused And Not boolLocalizationInProgress And Not boolShutDown Then
            ' The selector is not focused here, so this assignment does not trigger the map reload
            ' in updnMapSelect_ValueChanged.
            updnMapSelect.Value = intBestParticle
            txtParticlePose.Text = tbpParticlePose(updnMapSelect.Value).Location.X & ", " & tbpParticlePose(updnMapSelect.Value).Location.Y & " at " & tbpParticlePose(updnMapSelect.Value).Orientation
            txtError.Text = FormatNumber(sngPoseError(updnMapSelect.Value) / sngUnacceptableError, 2)
            If Not boolManualDriveBusy Then
                Me.Refresh()
            End If
        End If
    End Sub

#Region "Manual Drive"

    ''' <summary>
    ''' Handles MouseDown, so the move starts on press; the whole move, relocalize and stop run on
    ''' the UI thread and block the form.
    ''' </summary>
    Private Sub butFWD_Click(sender As Object, e As MouseEventArgs) Handles butFWD.MouseDown
        Try
            If Not boolMovementInProgress And Not boolLocalizationInProgress Then
                Dim tbpTarget As typeBotPose = tbpBotPose
                boolMovementInProgress = True
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  Forward")

                ' The mouse button picks the distance: left 10, middle 20, right 40.
                If e.Button = MouseButtons.Left Then
                    tbpTarget.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, 10)
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, 10)
                ElseIf e.Button = MouseButtons.Middle Then
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, 20)
                ElseIf e.Button = MouseButtons.Right Then
                    tbpTarget.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, 40)
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, 40)
                End If
                Thread.Sleep(100)
                ' The movement flag is cleared before relocalizing, so the next press is gated
                ' only by boolLocalizationInProgress during localization.
                boolMovementInProgress = False
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in butFWD_Click :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors butFWD_Click with negative distances of 10, 20 or 40 to drive backwards.
    ''' </summary>
    Private Sub butBACK_Click(sender As Object, e As MouseEventArgs) Handles butBACK.MouseDown
        Try
            If Not boolMovementInProgress And Not boolLocalizationInProgress Then
                Dim tbpTarget As typeBotPose = tbpBotPose
                boolMovementInProgress = True
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  Back")

                If e.Button = MouseButtons.Left Then
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -10)
                ElseIf e.Button = MouseButtons.Middle Then
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -20)
                ElseIf e.Button = MouseButtons.Right Then
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -40)
                End If
                Thread.Sleep(100)
                boolMovementInProgress = False
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in butBACK_Click :  " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' A left turn adds to the orientation: left button 15, middle 45, right 90 degrees, passed
    ''' through ftnConvertTo360 before ftnBotTurn.
    ''' </summary>
    Private Sub butLEFT_Click(sender As Object, e As MouseEventArgs) Handles butLEFT.MouseDown
        Try
            If Not boolMovementInProgress And Not boolLocalizationInProgress Then

                Dim tbpTarget As typeBotPose = tbpBotPose
                boolMovementInProgress = True
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  Left")
                If e.Button = MouseButtons.Left Then
                    tbpTarget = tbpBotPose
                    tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation + 15)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTarget)
                    Thread.Sleep(100)
                ElseIf e.Button = MouseButtons.Middle Then
                    tbpTarget = tbpBotPose
                    tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation + 45)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTarget)
                    Thread.Sleep(100)
                ElseIf e.Button = MouseButtons.Right Then
                    tbpTarget = tbpBotPose
                    tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation + 90)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTarget)
                    Thread.Sleep(100)
                End If
                boolMovementInProgress = False

                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in butLEFT_Click :  " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' A right turn subtracts from the orientation by the same 15, 45 or 90 degree steps as
    ''' butLEFT_Click.
    ''' </summary>
    Private Sub butRight_Click(sender As Object, e As MouseEventArgs) Handles butRight.MouseDown
        Try
            If Not boolMovementInProgress And Not boolLocalizationInProgress Then

                Dim tbpTarget As typeBotPose = tbpBotPose
                boolMovementInProgress = True
                boolStop = False
                frmDebug.subWriteLogs("))))))  Manual Control:  Right")
                If e.Button = MouseButtons.Left Then
                    tbpTarget = tbpBotPose
                    tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation - 15)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTarget)
                    Thread.Sleep(100)

                ElseIf e.Button = MouseButtons.Middle Then
                    tbpTarget = tbpBotPose
                    tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation - 45)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTarget)
                    Thread.Sleep(100)
                ElseIf e.Button = MouseButtons.Right Then
                    tbpTarget = tbpBotPose
                    tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation - 90)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTarget)
                    Thread.Sleep(100)
                End If
                boolMovementInProgress = False

                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in butRight_Click :  " & ex.ToString)
        End Try
    End Sub

#Region "New ManualDrive"

    ''' <summary>
    ''' On release the pad is repainted to remove the drive line. If the robot is moving it is
    ''' stopped and relocalized, and only the relocalized pose is kept.
    ''' </summary>
    Private Sub subManualDrive_Stop(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picManualDrive.MouseUp

        picManualDrive.Refresh()
        If tmiMoveInfo.boolBotIsMoving Then
            ftnBotStop(tbpBotPose, intPowerStopped)
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)

        End If

    End Sub
    ''' <summary>
    ''' MouseDown fires once, so the handler loops while the left button stays down and issues a new
    ''' command at most about once a second.
    ''' </summary>
    Private Sub subManualDrive(sender As Object, e As MouseEventArgs) Handles picManualDrive.MouseDown


        Try

            If Not boolManualDriveBusy Then
                boolManualDriveBusy = True

                Dim tmcMouse, tmcCenter As typeMapCoordinate
                Dim boolInBounds As Boolean
                Dim tbpTarget As typeBotPose
                Dim sngAngle As Single
                Dim strCommand As String


                ' NativeMethods returns a nonzero value while the button is down, so the loop ends
                ' as soon as it is released.
                Do While NativeMethods.GetAsyncKeyState(Keys.LButton) <> 0

                    ' Converts the screen mouse position to pad coordinates by subtracting the
                    ' form and pad offsets plus fixed 5 and 40 pixel allowances.
                    tmcMouse.X = System.Windows.Forms.Control.MousePosition.X - Me.Location.X - picManualDrive.Location.X - picManualDrive.Padding.Left - picManualDrive.Margin.Left - 5
                    tmcMouse.Y = System.Windows.Forms.Control.MousePosition.Y - Me.Location.Y - picManualDrive.Location.Y - picManualDrive.Padding.Top - picManualDrive.Margin.Top - 40

                    ' Only strictly inside the pad counts; a position on or past an edge issues no
                    ' command and the loop waits 15 ms.
                    boolInBounds = (tmcMouse.X > 0 And tmcMouse.X < picManualDrive.Width And tmcMouse.Y > 0 And tmcMouse.Y < picManualDrive.Height)
                    picManualDrive.Refresh()

                    If Not (tmiMoveInfo.boolBotIsMoving And ftnElapsedTimeS() < 1.5) And Not boolLocalizationInProgress And boolInBounds Then
                        boolManualCommand = True

                        ' Direction is measured from the pad's centre, e.g. a 200 by 200 pad gives
                        ' a centre of 100, 100.
                        tmcCenter.X = picManualDrive.Width / 2
                        tmcCenter.Y = picManualDrive.Height / 2

                        If boolDebugSlam Then
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  new command,  present tomTypeOfMove " & tmiMoveInfo.tomTypeOfMove.ToString)
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  tmcMouse =  " & tmcMouse.X & ", " & tmcMouse.Y)
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  tmcCenter =  " & tmcCenter.X & ", " & tmcCenter.Y)
                        End If
                        ' Drawn with CreateGraphics, so the line is not persisted and disappears
                        ' at the next Refresh.
                        Using grfDrive As Graphics = picManualDrive.CreateGraphics, penDrive As New Pen(Color.DarkRed, 5)
                            grfDrive.DrawLine(penDrive, tmcCenter.X, tmcCenter.Y, tmcMouse.X, tmcMouse.Y)
                        End Using
                        tbpTarget = tbpBotPose
                        ' The angle picks one of four sectors: below 70 or above 290 curves
                        ' forward, 70 to 110 turns left, 250 to 290 turns right, and the rest
                        ' drives back. For example, 80 turns left and 180 reverses.
                        sngAngle = ftnConvertTo360(ftnP1ToP2Angle(tmcCenter, tmcMouse) - 90)

                        If boolDebugSlam Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  sngAngle = " & sngAngle)

                        ' Localization is checked again because it may have begun after the loop's
                        ' guard; the command is then dropped and logged.
                        If boolLocalizationInProgress Then
                            boolManualCommand = False
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "   \\\\\\\\\\\\\\\\\\\\  subManualDrive :  ERROR ERROR ERROR ERROR ERROR Localization timing conflict")

                        ElseIf sngAngle < 70 Or sngAngle > 290 Then
                            ' Aims 36 units ahead along the chosen angle and passes the result of
                            ' ftnCurve_DR to ftnBotCurve on its own thread, so the loop keeps
                            ' polling while the robot moves.
                            tbpTarget.Location = ftnLocationFromEstimatedPose(tbpBotPose, sngAngle, 36)
                            tbpTarget = ftnCurve_DR(tbpBotPose, 99999, tbpTarget, False)

                            If boolDebugSlam Then
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  Forward / Curve")
                                frmDebug.subWriteShortPose(ftnElapsedTimeS() & "   subManualDrive :  tbpBotPose  ", tbpBotPose)
                                frmDebug.subWriteShortPose(ftnElapsedTimeS() & "   subManualDrive :  tbpTarget  ", tbpTarget)
                            End If
                            Dim thdTurn As New Thread(AddressOf ftnBotCurve)
                            thdTurn.Start(tbpTarget)

                        ElseIf sngAngle >= 70 And sngAngle <= 110 Then
                            If boolDebugSlam Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  Left")
                            ' A moving robot is stopped and relocalized first, so the 90 degree
                            ' turn is measured from the fresh pose.
                            If tmiMoveInfo.boolBotIsMoving Then
                                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                                tbpTarget = tbpBotPose
                            End If

                            tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation + 90)


                            Dim thdTurn As New Thread(AddressOf ftnBotTurn)
                            thdTurn.Start(tbpTarget)

                        ElseIf sngAngle <= 290 And sngAngle >= 250 Then
                            If boolDebugSlam Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  Right")
                            If tmiMoveInfo.boolBotIsMoving Then
                                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                                tbpTarget = tbpBotPose
                            End If

                            tbpTarget.Orientation = ftnConvertTo360(tbpTarget.Orientation - 90)

                            Dim thdTurn As New Thread(AddressOf ftnBotTurn)
                            thdTurn.Start(tbpTarget)

                        Else
                            If boolDebugSlam Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "   subManualDrive :  Back")
                            If tmiMoveInfo.boolBotIsMoving Then
                                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
                                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
                                tbpTarget = tbpBotPose
                            End If

                            ' Reverses 30 units on a separate thread; the target pose is not used
                            ' in this sector.
                            Dim tbdDrive As New Threading.Thread(AddressOf ftnBotFwdDistance)
                            tbdDrive.Start(-30)  'now move forward or backwards.  Negative --> backwards.

                        End If

                        ' The 1 s wait after each command keeps a held button from flooding the
                        ' robot with commands.
                        subWait_ms(50) : boolManualCommand = False : subWait_ms(1000)
                    Else

                        subWait_ms(15)
                    End If

                Loop

                ' Reached only after release; both flags are cleared so the next press starts a
                ' new loop.
                boolManualDriveBusy = False
                boolManualCommand = False
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subManualDrive :  " & ex.ToString)
            ' Clears both flags on an exception so a later press is not blocked forever.
            boolManualCommand = False
            boolManualDriveBusy = False
        End Try

    End Sub

#End Region

    Public Class NativeMethods

        ' This is the call that allows us to access the mouse buttons at any time, even when the form doesn't have focus
        ' In other words we can watch the user to see when the mouse button is pressed or not.
        ' This is necessary otherwise to track when the mouse has already been clicked down, and since we are talking about
        ' holding the button down a normal event handler for a mouse down won't capture that state.
        ' There is no user32 under Mono: WinForms' own state answers, nonzero while down, for the keys
        ' this program asks for (the left mouse button and left Shift).
        Public Shared Function GetAsyncKeyState(ByVal vKey As Integer) As Short
            ' Any key other than these two always returns 0. &H8000S is -32768 as a Short, so
            ' callers must test for nonzero rather than for a positive value, as the pad loop
            ' does.
            Select Case vKey
                Case Keys.LButton
                    If (Control.MouseButtons And MouseButtons.Left) <> 0 Then Return &H8000S
                Case Keys.LShiftKey
                    If (Control.ModifierKeys And Keys.Shift) <> 0 Then Return &H8000S
            End Select
            Return 0
        End Function

    End Class

#End Region


End Class
