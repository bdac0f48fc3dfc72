' Stops the robot session and points the robot's head. ftnVectorExit halts motion and clears the
' connected flag, then releases control before disconnecting. ftnSetHeadAngle sets
' boolHeadMoveComplete False before a move and True once it finishes or fails.
Option Explicit On
Imports Anki.Vector
Imports Anki.Vector.Types
Imports System.Math

Partial Public Module modIF_Vector

    Public Async Function ftnVectorExit() As Task(Of String)

        ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
        boolBotConnected = False

        Await avrVector.Control.ReleaseControl.ConfigureAwait(False)
        Await avrVector.Disconnect.ConfigureAwait(False)
        Return "Exit"

    End Function

    Public Async Function ftnSetHeadAngle(intAngle As Integer) As Task(Of Boolean)
        Try
            ' When the Pong menu item is checked, nothing moves and True is returned with
            ' boolHeadMoveComplete left unchanged.
            If frmTorreRioTop.frmMain.mnuPong.Checked Then Return True
            boolHeadMoveComplete = False

            ' 999 asks for a preset angle chosen by state in priority order: docked 35°, guard
            ' mode 27°, snack task 14°, otherwise 22°.
            If intAngle = 999 Then
                If boolDocked Then
                    Await avrVector.Behavior.SetHeadAngle(Angle.Degrees(35), 10, 10, 0, 0).ConfigureAwait(False)
                ElseIf boolGuardMode Then
                    Await avrVector.Behavior.SetHeadAngle(Angle.Degrees(27), 10, 10, 0, 0).ConfigureAwait(False)
                ElseIf My.Forms.frmArm.boolGetSnackBusy Then
                    Await avrVector.Behavior.SetHeadAngle(Angle.Degrees(14), 10, 10, 0, 0).ConfigureAwait(False)
                Else
                    Await avrVector.Behavior.SetHeadAngle(Angle.Degrees(22), 10, 10, 0, 0).ConfigureAwait(False)
                End If

                boolHeadMoveComplete = True
                Return True
            End If

            Dim strTemp As String = ftnElapsedTimeS() & " ftnSetHeadAngle : intAngle =  " & intAngle
            frmDebug.subWriteLogs(strTemp)

            ' Any other value is logged and then used directly as degrees.
            Await avrVector.Behavior.SetHeadAngle(Angle.Degrees(intAngle), 10, 10, 0, 0).ConfigureAwait(False)
            boolHeadMoveComplete = True
            Return True
        Catch ex As Exception
            ' Completion is set even on failure, so False is the only sign of the error.
            boolHeadMoveComplete = True
            Return False
        End Try
    End Function

End Module
