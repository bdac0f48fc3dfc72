' Drives the Vector robot off and onto its charger and stops its motors, keeping the module's
' shared pose, docking flags and status text in step with each move. Undocking drives the wheels
' for a fixed time and then sets the pose to a dead-reckoned point, without measuring the distance
' travelled. Docking turns toward the dock and runs the SDK charger behaviour up to three times,
' then takes the result from the SDK charger status; simulation mode skips the robot and places
' the pose at the dock. Stopping is serialised through a busy flag so that overlapping callers do
' not issue competing stop commands. On an exception each routine logs it, writes 999 to the
' inertial start orientation, and resets.
Imports System.Runtime.CompilerServices
Imports Anki.Vector
Imports Anki.Vector.Types

Partial Public Module modIF_Vector

    ''' <summary>
    ''' Returns boolDocked after the attempt, so False means the robot left the charger. When the
    ''' robot is not connected, is stopping, is shutting down or is not docked, nothing moves and
    ''' the current flag is returned unchanged.
    ''' </summary>
    Public Async Function ftnUnDock() As Task(Of Boolean)

        Dim tbpDockStartPose As typeBotPose

        Dim zTask As ConfiguredTaskAwaitable(Of StatusCode)
        Dim zTaskBool As ConfiguredTaskAwaitable(Of Boolean)

        Try
            If boolBotConnected And boolStop = False And boolShutDown = False Then
                If boolDocked Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " =====????===++++++= ftnUnDock:  ")

                    ' Target pose derived by ftnFwdDR at 5 units from the current pose; it becomes
                    ' the robot's pose after the drive.
                    tbpDockStartPose = ftnFwdDR(tbpBotPose, 5, True)

                    Call subVectorInertialPoseBeforeMove()
                    Call ftnSetMoveInfo(TypeOfMove.UnDOCK, tbpBotPose, tbpDockStartPose, True) 'Uses 'tbpBotPose and passes 'tbpDockStartPose' back

                    ' Both wheels run at speed 100 with zero acceleration in open loop. The
                    ' distance comes only from the 1400 ms wait that follows, not from any
                    ' feedback.
                    zTask = avrVector.Motors.SetWheelMotors(100, 100, 0, 0).ConfigureAwait(False)
                    Await zTask

                    'wait a second
                    subWait_ms(1400)

                    zTask = avrVector.Motors.StopAllMotors().ConfigureAwait(False)
                    Await zTask

                    ' The pose is assumed rather than measured: it becomes the predicted target
                    ' whatever distance the wheels actually covered.
                    tbpBotPose = tbpDockStartPose

                    Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
                    tmiMoveInfo.boolMoveCommandInProgress = False

                    ' The arm and head move only after the motors have stopped and the new pose is
                    ' committed.
                    zTaskBool = ftnArmHeight(111, 10, 10).ConfigureAwait(False)
                    Await zTaskBool

                    boolStop = False
                    sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps

                    strStatusDriving = "UnDocked"
                    boolDocked = False

                    'Set head back to normal then end
                    zTaskBool = ftnSetHeadAngle(999).ConfigureAwait(False)
                    Await zTaskBool
                End If
            End If

            Return boolDocked
        Catch exception As Exception
            strStatusDriving = "UnDock Failed"

            ' Every error path in this module writes this same orientation value.
            tbpVectorInertialStartPose.Orientation = 999

            Call subStop()

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnUnDock :  " & exception.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As an Async Sub this cannot be awaited. Callers see the outcome only through boolDocked,
    ''' strStatusDriving and the pose.
    ''' </summary>
    Public Async Sub subDock()
        Dim zTask As ConfiguredTaskAwaitable(Of Boolean)
        Dim ztaskBehavior As ConfiguredTaskAwaitable(Of BehaviorResult)

        Dim tbpStartDock As typeBotPose

        Try
            ' The simulation branch is tested first, so it runs even when no robot is connected.
            If boolSimulatedMovement And boolStop = False And boolShutDown = False Then

                'For Simulations
                Call subWait_ms(5000)

                tbpBotPose = ftnConvertToPose(tmcDock, intDockOrientation)
                boolDocked = True
                Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

                strStatusDriving = "DOCKED"

                Call subSpeak("play phrase 'Docking Completed.'")

                ' Both the simulated path and the successful real path set these same uncertainty
                ' values: 12 in X and Y, and 15 in orientation.
                tbpBotPose.LocationUncertainty.X = 12
                tbpBotPose.LocationUncertainty.Y = 12
                tbpBotPose.OrientationUncertainty = 15

            ElseIf boolBotConnected And Not boolStop And Not boolShutDown Then

                'BOT TYPE VECTOR

                If Not boolDocked Then
                    If boolDebugVectorIF Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " =====????===++++++= ftnDock: START ")
                    End If

                    'Set the head down
                    zTask = ftnSetHeadAngle(999).ConfigureAwait(False)
                    Await zTask

                    'wait a second
                    Call subWait_ms(1400)

                    ' The robot turns to face the dock before the SDK behaviour takes over the
                    ' approach.
                    Call ftnBotTurnToTarget(tbpBotPose, tmcDock)

                    ' boolDockMode stays True for the whole attempt and is cleared on both success
                    ' and failure. The exception path does not clear it.
                    boolDockMode = True

                    tbpStartDock = ftnConvertToPose(tmcDock, intDockOrientation)

                    Call ftnSetMoveInfo(TypeOfMove.Dock, tbpBotPose, tbpStartDock, True)  'Uses tbpBotPose and passes back tbpStartDock

                    Call subVectorInertialPoseBeforeMove()

                    strStatusDriving = "Docking"

                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ==== ftnDock: START ANKI VECTOR DOCKING BEHAVIOUR")

                    'Start docking
                    ztaskBehavior = avrVector.Behavior.DriveOnCharger().ConfigureAwait(False)
                    Await ztaskBehavior

                    ' This retry depends on boolDocked, which this method has not changed since
                    ' the outer check. The next retry depends on the SDK's IsOnCharger instead.
                    If Not boolDocked Then
                        ztaskBehavior = avrVector.Behavior.DriveOnCharger().ConfigureAwait(False)
                        Await ztaskBehavior

                    End If

                    'BUG: Sometimes the clipper does not lock on the charger and 'IsOnCharger' does not update.

                    'Check for the undocking behaviour loop - a known bug
                    'Or: The clipper does not lock on to the charger
                    'Handle this by retrying the docking behaviour again
                    If Not avrVector.Status.IsOnCharger Then
                        ztaskBehavior = avrVector.Behavior.DriveOnCharger().ConfigureAwait(False)
                        Await ztaskBehavior

                    End If

                    tmiMoveInfo.boolMoveCommandInProgress = False
                    ' The pose is set to the dock pose before success is known. On failure it is
                    ' replaced by the localizer result below.
                    tbpBotPose = tbpStartDock

                    Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpStartDock, False)

                    If boolDebugVectorIF Then
                        frmDebug.subWriteShortPose(ftnElapsedTimeS() & " =====????===++++++= subDock: tbpBotPose after Docking", tbpBotPose)
                    End If

                    If avrVector.Status.IsOnCharger Then
                        '*****************************
                        '*** DOCKING WAS SUCCESSFUL *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** ***
                        '*****************************
                        boolDocked = True

                        strStatusDriving = "DOCKED"

                        Call subSpeak("play phrase 'Docking Completed.'")

                        tbpBotPose = tbpStartDock

                        tbpBotPose.LocationUncertainty.X = 12
                        tbpBotPose.LocationUncertainty.Y = 12
                        tbpBotPose.OrientationUncertainty = 15

                        Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

                        'Set the head down to normal angle, so the face tracker settings work when driving in Map Mode
                        zTask = ftnSetHeadAngle(999).ConfigureAwait(False)
                        Await zTask


                    Else
                        '*****************************
                        '*** DOCKING FAILED *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** *** ***
                        '*****************************

                        boolDocked = False

                        strStatusDriving = "DOCKING FAILED"

                        ' After a failure the pose is re-estimated from the best particle, because
                        ' the robot's real position after the behaviour is unknown.
                        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)

                        Call subSpeak("play phrase 'Docking Failed.'")

                        ' intPowerStopped / 3 uses VB's floating-point division, so the power
                        ' argument may be fractional.
                        Call ftnBotStop(tbpBotPose, intPowerStopped / 3)

                    End If
                    boolDockMode = False
                End If

            End If

            ' Every non-simulated path that gets here without an exception takes boolDocked from the
            ' SDK charger status, including the case where nothing was attempted.
            If Not boolSimulatedMovement Then
                boolDocked = avrVector.Status.IsOnCharger
            End If

            Exit Sub

        Catch exception As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subDock :  " & exception.ToString)

            boolDocked = False
            strStatusDriving = "Dock Failed"
            tbpVectorInertialStartPose.Orientation = 999

            Call subStop()

        End Try
    End Sub

    ''' <summary>
    ''' Contains no Await, so it runs synchronously on the caller's thread. It returns True on every
    ''' path except an exception.
    ''' </summary>
    Public Async Function ftnStop() As Task(Of Boolean)

        Dim dteTimeOut As Date

        Try
            'DO NOT DO A CHECK FOR DISCONNECT HERE

            'Resolve contention for the Vector stop command
            dteTimeOut = Now.AddSeconds(10)
            ' Polls every 50 ms. The loop ends when another caller clears the busy flag, after 10
            ' seconds, or at shutdown.
            Do While boolVectorStopBusy And Now < dteTimeOut And Not boolShutDown
                subWait_ms(50)
            Loop

            ' When the flag is still set after the wait, the else branch sends no stop command. It
            ' only marks the inertial orientation and clears the flag, so the next caller can
            ' proceed.
            If Not boolVectorStopBusy Then
                boolVectorStopBusy = True

                'Fix the new pose because fast updates are off
                tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)

                'Stop all motor commands
                If boolBotConnected And avrVector.IsConnected And avrVector.Control.HasControl Then
                    ' The returned task is not awaited. The busy flag is therefore cleared as soon
                    ' as the command is issued, and any error the task raises does not reach this
                    ' Catch.
                    avrVector.Motors.StopAllMotors()
                Else
                    'We have been disconnected from the Vector SDK server
                    tbpVectorInertialStartPose.Orientation = 999
                    ' subCheckForDisconnect can change boolBotConnected, so the error phrase is
                    ' spoken only if the robot is still disconnected afterwards.
                    Call subCheckForDisconnect()
                    If Not boolBotConnected Then
                        subSpeak("play phrase error")
                    End If
                End If

                'Done
                boolVectorStopBusy = False
                Return True
            Else
                tbpVectorInertialStartPose.Orientation = 999

                boolVectorStopBusy = False
                Return True
            End If

        Catch exception As Exception
            ' Clearing the flag here keeps a failed stop from making later callers wait out the
            ' 10-second timeout.
            boolVectorStopBusy = False
            tbpVectorInertialStartPose.Orientation = 999

            'Fix the new pose because fast updates are off
            tbpBotPose = ftnVectorInertialPoseAfterMove()

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnStop :  " & exception.ToString)
            Return False
        End Try

    End Function

End Module
