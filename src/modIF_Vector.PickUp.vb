' Runs two scripted robot routines: picking up the light cube and a fixed chess-move demo. Both
' drive the robot through the shared avrVector object and set module-wide flags such as
' boolPauseCommands and boolVectorPickUpInProgress. The pickup stores the current motion profile
' in module variables. The chess demo converts those stored values back into the units its drive
' and turn calls take.
Option Strict Off
Option Explicit On

Imports Anki.Vector
Imports System.Math
Imports Anki.Vector.Types
Imports Anki.Vector.ExternalInterface
Imports Anki.Vector.Events
Imports Google.Protobuf
Imports Anki
Imports System.Reflection

Partial Module modIF_Vector
#Region "commands"

    '********************************************************************************************************
    '                   Vector Commands
    '********************************************************************************************************

    Public Async Function ftnPickUp() As Task(Of Integer)
        Try

            ' Acts only while connected and not shutting down. Otherwise it clears the flag and
            ' falls through, so the function returns the Integer default 0.
            If boolBotConnected = True And boolShutDown = False Then
                ' HeadAngleRad * 57.3 converts radians to degrees. The head is tipped 10 degrees
                ' below its current angle before the pickup and raised 10 degrees afterwards.
                Await ftnSetHeadAngle(CInt(avrVector.HeadAngleRad * 57.3 - 10)).ConfigureAwait(False)
                Dim response As ActionResult = Await avrVector.Behavior.PickupObject(avrVector.World.LightCube, True, 3).ConfigureAwait(False)
                If boolDebugVectorIF = True Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnPickUp:  PickupObject Complete = " & response.IsSuccess)
                With avrVector.Behavior.MotionProfile
                    ' Stores the motion profile in display units: SpeedMmps / 10 gives cm/s (100
                    ' mm/s becomes 10), and radians per second times 57.3 gives degrees per
                    ' second.
                    sngBotLinearVelocity_cmps = .SpeedMmps / 10
                    sngBotAngularVelocity_dps = .PointTurnSpeedRadPerSec * 57.3
                End With
                Await ftnSetHeadAngle(CInt(avrVector.HeadAngleRad * 57.3 + 10)).ConfigureAwait(False)
                strStatusDriving = " Pick Up Complete "
                ' Returns the carried object's id whether or not the pickup reported success.
                Return avrVector.CarryingObjectId

            Else
                boolVectorPickUpInProgress = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPickUp :  " & ex.ToString)
            strStatusDriving = " Pick Up Failed "

            subSpeak("play phrase 'ERROR. Pick Up Failed'")
            Return 0
        Finally
            ' Runs on every path, including the early exit and exceptions, so the waiting pickup
            ' command is always released.
            boolVectorPickUpInProgress = False      ' ends the "pickup" command's wait
        End Try
    End Function

    Public Async Sub subChessDemo()
        Try
            subSpeak("play phrase Beep")
            Dim status As Anki.Vector.RobotStatus = avrVector.Status
            boolDocked = status.IsOnCharger   'variable that is set to true if docked on charge stand
            ' Pauses other commands and disables collision detection for the scripted moves. Both
            ' the normal end and the exception handler clear the pause.
            boolPauseCommands = True
            boolStop = False
            boolCollisionDetectionEnable = False
            frmDebug.subWriteLogs(" ============================================  CHESS START ============================================================ ")
            Dim taskResult As Boolean = Await ftnSetHeadAngle(15).ConfigureAwait(False)
            subWait_ms(8000)
            taskResult = Await ftnArmHeight(60, 40, 40).ConfigureAwait(False)

            taskResult = Await ftnArmHeight(0, 70, 70).ConfigureAwait(False)
            subWait_ms(8000)

            Dim boolTask As Boolean = Await ftnVectorSpeak("Check Mate in two moves").ConfigureAwait(False)

            subWait_ms(1000)
            ' 1.57077 rad is a quarter turn. Degrees per second times 0.017453 converts back to
            ' radians per second, and cm/s times 10 converts back to mm/s.
            Dim result As ActionResult = Await avrVector.Behavior.TurnInPlace(1.57077F, CSng(sngBotAngularVelocity_dps * 0.017453), 0, 0, False, 0).ConfigureAwait(False)
            result = Await avrVector.Behavior.DriveStraight(94, CSng(sngBotLinearVelocity_cmps * 10), False, 0).ConfigureAwait(False)
            taskResult = Await ftnArmHeight(75, 0.5, 10).ConfigureAwait(False)
            Dim result1 As ActionResult = Await avrVector.Behavior.DriveStraight(47, CSng(sngBotLinearVelocity_cmps * 10), False, 0).ConfigureAwait(False)

            ' Turns the opposite way at half the stored angular speed.
            result = Await avrVector.Behavior.TurnInPlace(-1.57077F, CSng(sngBotAngularVelocity_dps * 0.017453 / 2), 0, 0, False, 0).ConfigureAwait(False)
            result = Await avrVector.Behavior.DriveStraight(70.5F, CSng(sngBotLinearVelocity_cmps * 10), False, 0).ConfigureAwait(False)

            taskResult = Await ftnArmHeight(0, 70, 70).ConfigureAwait(False)
            ' Reverses 141 mm, the sum of the two earlier forward legs of 94 and 47 mm.
            result = Await avrVector.Behavior.DriveStraight(-141, CSng(sngBotLinearVelocity_cmps * 10), False, 0).ConfigureAwait(False)
            Await avrVector.Animation.PlayAnimation("anim_feedback_goodrobot_01", 1UI, False, False, False).ConfigureAwait(False)
            boolPauseCommands = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subChessDemo :  " & ex.ToString)
            boolPauseCommands = False
            Beep()
        End Try
    End Sub

#End Region

End Module
