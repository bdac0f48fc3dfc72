Public Module modLocalizeOdometry
    ''' <summary>
    ''' Returns the pose from the ER1 "pose" reply. Otherwise it returns the dead-reckoning pose
    ''' with zero movement: when movement is simulated, when a move command is in progress, or when
    ''' the reply can't be parsed. On an exception it returns the caller's pose unchanged.
    ''' </summary>
    Function ftnLocalizeUsingOdometry(tbpEstimatedPose As typeBotPose) As typeBotPose
        Dim tbpReturn As typeBotPose                ' set up local pose variable
        Dim strReply As String                      ' error reply from "pose" command
        Dim timeOldMoveCommandSent As DateTime      ' used to detect when new "pose" info available

        ' This is the default result for every path that doesn't overwrite it below.
        tbpReturn = ftnLocalizeUsingDeadReckoning(tbpEstimatedPose, 0.0, True) ' assume no movement when getting new pose from odometry

        Try
            If boolSimulatedMovement = False Then  ' if not simulating get actual odometry data from ER1 robot
                ' This is captured before "pose" is sent. If a move command is issued while
                ' waiting for the reply, the check below drops the reply and the default pose
                ' stands.
                timeOldMoveCommandSent = tmiMoveInfo.timeMoveCommandSent       ' set timeOldMoveCommandSent to last time a move command was issued
                If tmiMoveInfo.boolMoveCommandInProgress = False Then      ' if new Commands not in Progress then New move command can be processed    set additional parameters for the move command
                    strReply = ftnSendCommand("pose")          ' get current position estimate from ER1 robot
                    If tmiMoveInfo.boolMoveCommandInProgress = False And timeOldMoveCommandSent = tmiMoveInfo.timeMoveCommandSent Then   ' if new move command not in progress and no new move command was issued since "pose" was sent
                        Dim strSplitLine() As String = strReply.Split(CChar(" "))  ' divide the response into strings separated by spaces
                        ' Fields 1 to 3 are read and field 0 is skipped. Val gives 0 for a
                        ' non-numeric field instead of throwing. CInt rounds halves to even, so
                        ' "12.5" becomes 12 mm and "13.5" becomes 14 mm.
                        If UBound(strSplitLine) = 3 And InStr(strReply, "OK") <> 0 Then ' if the reply contains 3 items (plus OK) then interpret as X, Y, O (we won't consider Z coordinate now)
                            tbpReturn.Location.X = CInt(Val(strSplitLine(1)))      ' place X returned by ER1 into Estimated Location in mm
                            tbpReturn.Location.Y = CInt(Val(strSplitLine(2)))      ' place Y returned by ER1 into Estimated Location in mm
                            tbpReturn.Orientation = CSng(Val(strSplitLine(3)))     ' place heading estimate from ER1 into Estimated Heading
                        Else
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ============  ftnLocalizeUsingOdometry: ERROR ==========  " & strReply)
                            frmDebug.subWriteShortPose(ftnElapsedTimeS() & " ftnLocalizeUsingOdometry: ERROR ftnLocalizeUsingOdometry =   ", tbpEstimatedPose)
                        End If
                    End If
                ElseIf boolDebugOdometry Or boolDebugCC Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeUsingOdometry:   boolMoveCommandInProgress")
                End If
            End If
            If boolDebugOdometry Then
                frmDebug.subWritePose(ftnElapsedTimeS() & "ftnLocalizeUsingOdometry:     Pose Derived From Odometry Data ", tbpReturn)
            End If
        Catch exError As Exception
            ' This returns the caller's pose, not the dead-reckoning pose set above.
            tbpReturn = tbpEstimatedPose
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnLocalizeUsingOdometry :  " & exError.ToString)
        End Try
        Return tbpReturn
    End Function
End Module
