' Drives the Vector robot through a cleaning sweep and cycles its head and arm, each as an Async
' Sub that callers cannot await. Each routine raises the shared boolPauseCommands flag while it
' runs. It lowers the flag when done, or when an exception is caught, logged and followed by a
' beep. The sweep first moves itself onto the main form's thread. It then reads charger status and
' the shared connection, stop and simulation flags to decide whether to move.
Option Strict Off
Option Explicit On

Imports Anki.Vector

Partial Public Module modIF_Vector

    Delegate Sub DelegateVectorClean()
    Async Sub subVectorClean()

        Try
            If frmTorreRioTop.frmMain.InvokeRequired Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subVectorClean :  Invoke")
                ' Re-enters this same Sub on the UI thread and returns, so the body below runs
                ' once, on that thread.
                frmTorreRioTop.frmMain.Invoke(New DelegateVectorClean(AddressOf subVectorClean))
                Exit Sub
            End If

            boolPauseCommands = True
            strStatusDriving = "Cleaning"
            boolStop = False

            Dim rsVec As RobotStatus = avrVector.Status
            boolDocked = rsVec.IsOnCharger

            If boolBotConnected And Not (boolStop) And Not (boolSimulatedMovement) And Not (boolDocked) Then

                ftnVectorSpeak("Cleaning")

                Dim rtnDriveDist As Integer = 35
                Dim intLongDist As Integer = 600

                ' Each pass drives a long leg, turns -90 degrees, drives a short leg and turns
                ' again. Both legs grow by 35 each pass, tracing a widening rectangular spiral:
                ' pass 1 uses 600 and 35, and pass 8 uses 845 and 280.
                For i = 1 To 8
                    ' Once boolStop is set, the remaining passes do nothing.
                    If Not (boolStop) Then
                        Await avrVector.Behavior.DriveStraight(intLongDist, (sngBotLinearVelocity_cmps * 10), False, 0).ConfigureAwait(False)
                        ' Multiplying by 0.017453 converts degrees to radians, so the turn is
                        ' about -1.5708 rad at half the configured angular speed.
                        Await avrVector.Behavior.TurnInPlace(-90 * 0.017453, (sngBotAngularVelocity_dps * 0.017453) / 2, 0, 0, False, 0).ConfigureAwait(False)
                        Await avrVector.Behavior.DriveStraight(rtnDriveDist, (sngBotLinearVelocity_cmps * 10), False, 0).ConfigureAwait(False)
                        Await avrVector.Behavior.TurnInPlace(-90 * 0.017453, (sngBotAngularVelocity_dps * 0.017453) / 2, 0, 0, False, 0).ConfigureAwait(False)

                        rtnDriveDist = rtnDriveDist + 35
                        intLongDist = intLongDist + 35
                    End If

                Next

                ftnVectorSpeak("Cleaning Complete")
                strStatusDriving = "Cleaning Complete"

            Else

                ftnVectorSpeak("Cleaning cancelled")
                strStatusDriving = "Cleaning Cancelled"
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  subVectorClean : cancelled  ")


            End If

            boolPauseCommands = False

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subVectorClean :  " & ex.ToString)
            boolPauseCommands = False
            Beep()
        End Try
        Return

    End Sub

    Delegate Sub DelegateVectorConnect()

    Async Sub subHeadCycle(intHeadAngle As Integer, intArmHeight As Integer)

        Try
            boolPauseCommands = True

            Await ftnSetHeadAngle(intHeadAngle).ConfigureAwait(False)
            Await ftnArmHeight(intArmHeight, 1, 10).ConfigureAwait(False)
            ' Holds the head and arm pose for 10000 ms before the arm is lowered back to 0.
            subWait_ms(10000)

            Await ftnArmHeight(0, 70, 70).ConfigureAwait(False)

            boolPauseCommands = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subHeadCycle :  " & ex.ToString)
            boolPauseCommands = False
            Beep()
        End Try
        Return

    End Sub


End Module
