' Connects to an Anki Vector robot and runs short text commands on it, blocking the caller until
' each command finishes or times out. ftnVectorConnectTop makes up to three connection attempts on
' the main form's thread. ftnVectorCommand checks the link through subCheckForDisconnect, which
' reconnects through ftnVectorConnectTop when needed. It then takes the first word of the command
' to pick an action and polls module-level completion flags with fixed timeouts. The completion
' flags mean idle when True, and ftnVectorCommand sets them all back to True after each command,
' so a stuck action cannot block the next one.
Imports Anki
Imports Anki.Vector
Imports Anki.Vector.Types
Imports Anki.Vector.Events
Imports Anki.Vector.ExternalInterface
Imports Anki.Vector.Objects
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Features2D
Imports Emgu.CV.Structure
Imports Emgu.CV.UI
Imports Emgu.CV.Util
Imports Emgu.Util
Imports System.Drawing
Imports System.Speech.Synthesis

Partial Public Module modIF_Vector

    ''' <summary>
    ''' Shared robot handle; WithEvents lets this module handle its events. Only
    ''' subCheckForDisconnect tests it for Nothing before using it.
    ''' </summary>
    Public WithEvents avrVector As Robot

    ''' <summary>
    ''' ftnVectorConnectTop sets Orientation to 999 on every call that runs on the main form's
    ''' thread, whether or not a connection was made.
    ''' </summary>
    Private tbpVectorInertialStartPose As typeBotPose

    ''' <summary>
    ''' While True, ftnVectorCommand skips all robot work and returns "OK"; an exception in
    ''' ftnVectorCommand sets it back to False.
    ''' </summary>
    Public boolPauseCommands As Boolean = False

    ''' <summary>
    ''' Guards ftnVectorConnectTop against re-entry. ftnVectorCommand waits up to 60 s for it to
    ''' clear and then clears it unconditionally.
    ''' </summary>
    Public boolVectorConnectTopBusy As Boolean = False
    Private boolVectorConnectBusy As Boolean = False
    Private timeNotBusy As Date = Now

    ''' <summary>
    ''' Completion flags: True means idle. ftnVectorCommand waits up to 10 s for the head, arm and
    ''' speech flags before it dispatches a command.
    ''' </summary>
    Private boolVectorSpeakComplete As Boolean = True
    Private boolVectorBatteryComplete As Boolean = True
    Private boolArmMoveComplete As Boolean = True
    Private boolHeadMoveComplete As Boolean = True
    Private boolVectorPickUpInProgress As Boolean = False

    ''' <summary>
    ''' Stops a second caller of subCheckForDisconnect from starting another reconnect while one is
    ''' running.
    ''' </summary>
    Private boolCheckBusy As Boolean = False
    Private boolVectorStopBusy As Boolean = False

    Private boolCopyWindowToVectorScreenBusy As Boolean = False

    Private emcuFont As MCvFont = New MCvFont(CvEnum.FONT.CV_FONT_HERSHEY_TRIPLEX, 1, 1)

    Private boolPickUpBusy As Boolean = False
    ''' <summary>
    ''' Returns boolBotConnected after the attempt. If an exception occurs, the Catch sets no return
    ''' value, so the function returns False.
    ''' </summary>
    Function ftnVectorConnectTop() As Boolean

        Try
            ' Invoke blocks until the call on the main form's thread finishes; that call's result
            ' is discarded and this call returns the current boolBotConnected.
            If frmTorreRioTop.frmMain.InvokeRequired Then
                frmDebug.subWriteLogs(ftnElapsedTimeS & " ftnVectorConnectTop :  Invoke")
                Dim o As DelegateVectorConnect = Sub() ftnVectorConnectTop()
                frmTorreRioTop.frmMain.Invoke(o)
            Else

                If boolDebugVectorIF Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnVectorConnectTop :  START ")
                End If

                ' Simulated movement skips the robot entirely and just marks it connected.
                If boolSimulatedMovement And boolShutDown = False Then
                    boolBotConnected = True
                    boolVectorConnectTopBusy = False

                ElseIf boolBotConnected = False And boolShutDown = False And boolVectorConnectTopBusy = False Then

                    boolVectorConnectTopBusy = True

                    ' Records a HALT at the current pose before any reconnect, so no move is in
                    ' progress while the link is rebuilt.
                    ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

                    ' Each round acts only while still disconnected, so a success in round 1 turns
                    ' rounds 2 and 3 into no-ops.
                    For intIteration = 1 To 3

                        If boolBotConnected = False Then

                            ftnVectorInitialize()

                            ' Gives each attempt 15 s. The wait also ends early if the status text
                            ' exactly equals "Vector not Initialized.  Please wait. ", including
                            ' its spacing.
                            Dim timeStartToConnect = Now.AddSeconds(15)

                            While boolBotConnected = False And Now < timeStartToConnect _
                                    And strStatusDriving <> "Vector not Initialized.  Please wait. " And boolShutDown = False
                                subWait_ms(50)
                            End While

                            ' A failed round, including the third, pauses 2 s after setting a
                            ' numbered retry message such as "2: Vector did not connect.  Will
                            ' retry. ".
                            If avrVector.IsConnected = False Or avrVector.Control.HasControl = False Then
                                strStatusDriving = intIteration & ": Vector did not connect.  Will retry. "
                                subWait_ms(2000)
                            End If

                        End If

                    Next

                    boolVectorConnectTopBusy = False

                End If

                tbpVectorInertialStartPose.Orientation = 999

            End If

            Return boolBotConnected

        Catch ex As Exception

            ' Clears the busy flag so that later connect attempts and ftnVectorCommand are not
            ' held up by a failed call.
            boolVectorConnectTopBusy = False
            strStatusDriving = "Vector connection failed "
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnVectorConnectTop :  " & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Returns "OK" unless the case assigns a reply: battery, pose, moving, range and localize do
    ''' so. Each case blocks by polling its flag every 50-60 ms until done, stopped, shut down or
    ''' timed out.
    ''' </summary>
    Function ftnVectorCommand(strCommand As String) As String

        Try

            ' Also the reply when paused, shut down or simulated. The Catch never reassigns it, so
            ' any exception after this line still returns "OK".
            ftnVectorCommand = "OK"

            boolDocked = avrVector.Status.IsOnCharger

            If boolDebugVectorIF Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ================================     ftnVectorCommand:  START  " & strCommand)
            End If

            If boolShutDown = False And boolSimulatedMovement = False And boolPauseCommands = False Then

                Dim timeExpire As DateTime

                timeExpire = Now.AddSeconds(60)
                While boolVectorConnectTopBusy And Now < timeExpire And boolShutDown = False
                    subWait_ms(60)
                End While

                boolVectorConnectTopBusy = False

                ' Splits on single spaces, so "armheight 50 2 1" gives four parts. A missing
                ' argument throws IndexOutOfRange, which the Catch handles; Val turns non-numeric
                ' text into 0.
                Dim arrCommand() As String = strCommand.Split(" "c)

                ' Refreshes boolBotConnected and may block while it reconnects before the
                ' connected check below.
                subCheckForDisconnect()

                If boolBotConnected And boolShutDown = False Then

                    If boolDebugVectorIF Then
                        If boolHeadMoveComplete = False Or boolArmMoveComplete = False Or boolVectorSpeakComplete = False Then
                            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ftnVectorCommand:  boolHeadMoveComplete/boolArmMoveComplete/boolVectorSpeakComplete " _
                                                  & " " & boolHeadMoveComplete & "/" & boolArmMoveComplete & "/" & boolVectorSpeakComplete)
                        End If
                    End If

                    timeExpire = Now.AddSeconds(10)
                    ' Lets a previous head move, arm move or speech finish, for at most 10 s,
                    ' before the new command starts.
                    While boolBotConnected And (boolHeadMoveComplete = False Or boolArmMoveComplete = False Or boolVectorSpeakComplete = False) _
                        And Now < timeExpire And boolShutDown = False
                        subWait_ms(50)
                    End While

                    If boolDebugVectorIF Then
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ================================     ftnVectorCommand:    " & strCommand)
                    End If

                    Select Case arrCommand(0)

                        Case "play"
                            boolVectorSpeakComplete = False
                            ' Strips the prefix and quotes: "play phraseA 'Hello'" becomes "
                            ' Hello" and "play phrase 'hi'" becomes " hi". The leading space is
                            ' passed on to ftnVectorSpeak.
                            strCommand = strCommand.Replace("play phraseA", "")
                            strCommand = strCommand.Replace("'", "")
                            strCommand = strCommand.Replace("play phraseA", "")
                            strCommand = strCommand.Replace("play phrase", "")
                            ftnVectorSpeak(strCommand)
                            timeExpire = Now.AddSeconds(10)
                            While boolBotConnected And boolVectorSpeakComplete = False And Now < timeExpire And boolShutDown = False
                                subWait_ms(50)
                            End While
                            ' Marks speech idle even when the 10 s wait timed out.
                            boolVectorSpeakComplete = True

                        Case "move"
                            If boolStop Then Exit Select
                            subMoveCommand(Val(arrCommand(1)))
                            ' The 200 ms pause gives tmiMoveInfo.boolBotIsMoving time to turn
                            ' True; otherwise the loop below could end at once.
                            subWait_ms(200)
                            While boolBotConnected And tmiMoveInfo.boolBotIsMoving _
                                And ftnElapsedTimeS() < 180 And boolShutDown = False
                                subWait_ms(50)
                            End While
                            If boolDebugVectorIF Then
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " }}}}}}}}}}====     ftnVectorCommand:   END of Move  ")
                            End If

                        Case "battery"
                            boolVectorBatteryComplete = False
                            ' Queries the battery only when not moving; otherwise the reply uses
                            ' the last stored voltage. For example, 3.87 V formats with N1 as
                            ' "Bot: 3.9V".
                            If tmiMoveInfo.boolBotIsMoving = False Then
                                ftnGetBattery()
                                timeExpire = Now.AddSeconds(3)
                                While boolBotConnected And boolVectorBatteryComplete = False And Now < timeExpire And boolStop = False And boolShutDown = False
                                    subWait_ms(50)
                                End While
                                boolVectorBatteryComplete = True
                                ' Calls ftnSetHeadAngle(999) after the reading and then pauses 1
                                ' s.
                                ftnSetHeadAngle(999)
                                subWait_ms(1000)
                            End If
                            ftnVectorCommand = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
                            strStatusBotVoltage = ftnVectorCommand

                        Case "pose"
                            ' Reply format is "OK x y orientation", built from the dead-reckoning
                            ' pose.
                            tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)
                            ftnVectorCommand = "OK " & tbpBotPose.Location.X.ToString & " " & tbpBotPose.Location.Y.ToString & " " & tbpBotPose.Orientation

                        Case "moving"
                            ' Replies "True" while tmiMoveInfo reports movement; otherwise the
                            ' reply is the result of the second ftnMoving call.
                            ftnVectorCommand = ftnMoving()
                            If tmiMoveInfo.boolBotIsMoving = False Then
                                ftnVectorCommand = ftnMoving()
                            Else
                                ftnVectorCommand = "True"
                            End If

                        Case "stop"
                            subStop()

                        Case "dock"
                            ' Clears boolDocked, then waits up to 200 s for it to turn True. On
                            ' timeout it stops the robot, but a user stop or shutdown does not.
                            boolDocked = False
                            subDock()
                            timeExpire = Now.AddSeconds(200)
                            While boolDocked = False And Now < timeExpire And boolStop = False And boolShutDown = False
                                subWait_ms(50)
                            End While
                            If Now >= timeExpire Then subStop()

                        Case "undock"
                            ' The reverse of dock: waits up to 120 s for boolDocked to turn False,
                            ' with no stop on timeout.
                            boolDocked = True
                            ftnUnDock()
                            timeExpire = Now.AddSeconds(120)
                            While boolDocked = True And Now < timeExpire And boolStop = False And boolShutDown = False
                                subWait_ms(50)
                            End While

                        Case "armheight"
                            timeExpire = Now.AddSeconds(10)
                            ' This case does not clear boolArmMoveComplete itself, so the wait
                            ' lasts only while the flag is already False. The same holds for armup
                            ' and armdn.
                            ftnArmHeight(Val(arrCommand(1)), Val(arrCommand(2)), Val(arrCommand(3)))
                            While boolBotConnected And boolArmMoveComplete = False _
                                And Now < timeExpire And boolShutDown = False
                                subWait_ms(50)
                            End While

                        Case "armup"
                            subArmUp(Val(arrCommand(1)))
                            timeExpire = Now.AddSeconds(10)
                            While boolBotConnected And boolArmMoveComplete = False _
                                    And Now < timeExpire And boolShutDown = False
                                subWait_ms(50)
                            End While

                        Case "armdn"
                            subArmDn(Val(arrCommand(1)))
                            timeExpire = Now.AddSeconds(10)
                            While boolBotConnected And boolArmMoveComplete = False _
                                    And Now < timeExpire And boolShutDown = False
                                subWait_ms(50)
                            End While

                        Case "headangle"
                            ' In Pong mode the head is not moved. The flag left False here is set
                            ' back to True after the Select.
                            boolHeadMoveComplete = False
                            If frmTorreRioTop.frmMain.mnuPong.Checked Then
                                Exit Select
                            End If
                            ftnSetHeadAngle(Val(arrCommand(1)))
                            timeExpire = Now.AddSeconds(10)
                            While boolBotConnected And boolHeadMoveComplete = False _
                                And Now < timeExpire And boolShutDown = False
                                subWait_ms(50)
                            End While
                            ' 57.3 is roughly 180/π, so the value is logged in degrees; for
                            ' example, 0.35 rad logs about 20.
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnVectorCommand :  HeadAngle =  " & avrVector.HeadAngleRad * 57.3)

                        Case "headup"
                            boolHeadMoveComplete = False
                            ' Tilts the head 20° up from its current angle, converted from
                            ' radians; headdn below tilts it 10° down.
                            ftnSetHeadAngle(avrVector.HeadAngleRad * 57.3 + 20)
                            timeExpire = Now.AddSeconds(10)
                            While boolBotConnected And boolHeadMoveComplete = False _
                                    And Now < timeExpire And boolShutDown = False
                                subWait_ms(50)
                            End While
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnVectorCommand :  HeadAngle =  " & avrVector.HeadAngleRad * 57.3)

                        Case "headdn"
                            boolHeadMoveComplete = False
                            ftnSetHeadAngle(avrVector.HeadAngleRad * 57.3 - 10)
                            timeExpire = Now.AddSeconds(10)
                            While boolBotConnected And boolHeadMoveComplete = False _
                                    And Now < timeExpire And boolShutDown = False
                                subWait_ms(50)
                            End While
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnVectorCommand :  HeadAngle =  " & avrVector.HeadAngleRad * 57.3)

                        ' Accepted but does nothing, so the reply stays "OK".
                        Case "objects"

                        Case "range"
                            Dim sngRange As Single = ftnGetVectorRange_mm()
                            ftnVectorCommand = sngRange.ToString

                        Case "localize"

                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnVectorCommand: localize :  ")
                            ' Replaces the shared pose with the object-based estimate and replies
                            ' in the same "OK x y orientation" format as pose.
                            tbpBotPose = ftnLocalizeUsingVectorObjectsTop(0, TypeOfMove.NONE)
                            ftnVectorCommand = "OK " & tbpBotPose.Location.X.ToString & " " & tbpBotPose.Location.Y.ToString & " " & tbpBotPose.Orientation

                        Case "pickup"
                            ' Waits up to 300 s while the pick-up flag stays True, and shows a
                            ' progress message in the status text meanwhile.
                            boolVectorPickUpInProgress = True
                            ftnPickUp()
                            timeExpire = Now.AddSeconds(300)
                            While boolVectorPickUpInProgress And Now < timeExpire And boolStop = False And boolShutDown = False
                                strStatusDriving = " Pick Up In Progress "
                                subWait_ms(50)
                            End While

                        Case "putdown"
                            ftnPutDown()
                            ' Put-down has no completion flag, so a fixed 4.5 s pause stands in
                            ' for the wait.
                            subWait_ms(4500)

                        Case "capture"
                            ftnVectorCaptureCameraImage()

                        Case "shutdown"
                            ftnVectorExit()

                        Case "gotocube"
                            subGoToCube()

                        Case Else
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnVectorCommand :  unknown command " & strCommand)
                            ' Unknown first words are logged and answered with an audible alert
                            ' rather than an error reply.
                            subSpeak("play phrase alert")

                    End Select

                End If

                ' Runs after every dispatch, and also when the robot is not connected, so no flag
                ' stays busy for the next command.
                boolVectorSpeakComplete = True
                boolVectorBatteryComplete = True
                boolArmMoveComplete = True
                boolHeadMoveComplete = True
                boolVectorPickUpInProgress = False

                If boolDebugVectorIF Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ================================     ftnVectorCommand:   END " & strCommand)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " }}}}}}}}}}====    Received From Bot:    " & ftnVectorCommand)
                End If

            End If


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnVectorCommand :  " & ex.ToString)
            ' Besides setting every flag back to idle, it also clears boolPauseCommands, so an
            ' exception re-enables commands.
            boolArmMoveComplete = True
            boolHeadMoveComplete = True
            boolVectorSpeakComplete = True
            boolVectorBatteryComplete = True
            boolVectorPickUpInProgress = False
            boolPauseCommands = False
        End Try

    End Function


    ''' <summary>
    ''' A robot counts as connected only when the link is up and the app holds control. A robot that
    ''' is connected but has lost control triggers a reconnect.
    ''' </summary>
    Public Sub subCheckForDisconnect()

        Try

            If avrVector IsNot Nothing Then
                boolBotConnected = avrVector.IsConnected And avrVector.Control.HasControl
            Else
                boolBotConnected = False
            End If

            ' Reconnects only when a robot object exists, no other reconnect is running and
            ' shutdown is not in progress.
            If boolBotConnected = False And avrVector IsNot Nothing And boolCheckBusy = False And boolShutDown = False Then

                boolCheckBusy = True
                strStatusDriving = "Disconnected"
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "      subCheckForDisconnect:  Vector not connected  ")
                ftnVectorConnectTop()
                boolCheckBusy = False

            End If

            ' After a reconnect attempt, a still-False flag replaces the status text with "Not
            ' Connected".
            If boolBotConnected = False Then
                strStatusDriving = "Not Connected"
            End If

        Catch ex As Exception

            boolCheckBusy = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCheckForDisconnect :  " & ex.ToString)

        End Try

    End Sub


End Module
