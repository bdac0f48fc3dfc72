' Connects the program's pose tracking to the Vector robot's odometry, gyro, proximity sensor and
' camera. Before a move, subVectorInertialPoseBeforeMove saves the robot's own pose, in inches and
' degrees, into tbpVectorInertialStartPose. After the move, ftnVectorInertialPoseAfterMove
' measures distance and, through ftnGetAngleTravelled, heading change against that snapshot, then
' applies both to the move's starting pose with the dead-reckoning helpers. An Orientation of 999
' in the snapshot marks it unusable, and the angle then comes from dead reckoning instead. subStop
' halts the robot, records a HALT move and restores turn speed. The camera functions turn the
' robot's image bytes into an Emgu frame and repack bitmap bytes three per pixel.
Partial Module modIF_Vector

    Public Function ftnGetAngleTravelled() As Single
        ' Heading change in degrees since the snapshot, or the dead-reckoned orientation when no
        ' valid snapshot exists.
        Dim sngReturnAngleTravelled As Single
        Try
            boolBotConnected = avrVector.IsConnected And avrVector.Control.HasControl

            'If we can get a starting orientation then get new orientation and angle turned
            If tbpVectorInertialStartPose.Orientation <> 999 And boolBotConnected Then

                ' Samples the gyro once a second. While 12 or more of the 15 seconds remain, the
                ' loop always continues, so the first few readings are always taken. After that,
                ' it keeps going only while two readings differ by more than 0.25 degrees, so it
                ' ends once the heading settles or the 15 seconds run out.
                Dim dteGyroTimeout As Date = Now.AddSeconds(15)
                Dim sngLastOrientation As Single = 0
                Do While boolBotConnected And Now < dteGyroTimeout _
                And (dteGyroTimeout.Subtract(Now).TotalSeconds >= 12 Or Math.Abs(sngReturnAngleTravelled - sngLastOrientation) > 0.25 Or boolManualControl And Math.Abs(sngReturnAngleTravelled - sngLastOrientation) > 1) And Not boolShutDown

                    strStatusDriving = "Localize Gyros " & sngReturnAngleTravelled

                    subWait_ms(1000)
                    sngLastOrientation = sngReturnAngleTravelled

                    If boolBotConnected Then
                        'Update bot angle
                        Dim sngVectorAngle As Single
                        ' AngleZ is converted from radians to degrees, the same scale as the
                        ' stored start orientation.
                        sngVectorAngle = CSng(avrVector.Pose.Rotation.AngleZ * 57.29578)
                        ' Subtracting two values from ftnConvertTo180 can yield up to twice their
                        ' range, so the result goes through it again. For example, 170 at the
                        ' start and -170 now gives a raw difference of -340 before that second
                        ' pass.
                        Dim sngAngleDifference As Single = ftnConvertTo180(sngVectorAngle) - ftnConvertTo180(tbpVectorInertialStartPose.Orientation)
                        sngReturnAngleTravelled = ftnConvertTo180(sngAngleDifference)
                    End If

                    If boolManualControl Or boolDebugVectorIF Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " =====????===++++++= ftnGetAngleTravelled " & sngReturnAngleTravelled)
                    End If

                Loop

            Else
                ' This path returns an absolute orientation from dead reckoning, not a difference
                ' from a snapshot.
                sngReturnAngleTravelled = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, False).Orientation
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetAngleTravelled : " & " " & ex.ToString)
            boolBotConnected = avrVector.IsConnected And avrVector.Control.HasControl
            ' Marks the snapshot invalid, so later calls skip the gyro loop until
            ' subVectorInertialPoseBeforeMove runs again.
            tbpVectorInertialStartPose.Orientation = 999
            sngReturnAngleTravelled = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, False).Orientation
        End Try
        Return sngReturnAngleTravelled
    End Function


    Public Sub subStop()
        Try
            ftnStop()
            subWait_ms(50)

            ' Polls every 50 ms, about 100 times at most, until the stop flag clears, the 5
            ' seconds pass or shutdown begins.
            Dim dteStopTimeout As Date = Now.AddSeconds(5)
            Do While boolVectorStopBusy And Now < dteStopTimeout And Not boolShutDown
                subWait_ms(50)
            Loop

            tbpBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, -0.5, True)
            ' Start and target are the same pose, so the recorded move has no extent.
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
            ' Turn rate and acceleration are restored here, so the next move does not inherit
            ' values set for an earlier one.
            sngBotAngularVelocity_dps = sngBotAngularVelocityMax_dps
            sngBotAngularAcceleration_dps2 = 10
            subRecalculateBotSpeeds()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subStop : " & " " & ex.ToString)
            ' ftnVectorInertialPoseAfterMove in turn calls subStop on its own disconnected and
            ' error paths.
            tbpBotPose = ftnVectorInertialPoseAfterMove()
        End Try
    End Sub

    Public Function ftnMoving() As String
        ' The Boolean is returned as text: "True" or "False".
        Dim strReturnMoving As String
        Try
            If boolBotConnected Then
                strReturnMoving = CStr(avrVector.Status.IsRobotMoving)
                If boolDebugVectorIF Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " }}}}}}}}}}====     ftnMoving:    " & strReturnMoving)
                End If
            Else
                strReturnMoving = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnMoving : " & " " & ex.ToString)
            ' On an exception the robot is reported as still moving.
            strReturnMoving = CStr(True)
        End Try
        Return strReturnMoving
    End Function

    Public Function ftnVectorInertialPoseAfterMove() As typeBotPose
        Dim tbp As typeBotPose
        Try
            If boolManualControl Or boolDebugVectorIF Then
                frmDebug.subWritePose(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove:   tbpBotPose b4 DR " & tmiMoveInfo.tomTypeOfMove.ToString, tbpBotPose)
            End If

            If boolManualControl Or boolDebugVectorIF Then
                frmDebug.subWritePose(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove:   tbpBotPose tbpStartingPose " & tmiMoveInfo.tomTypeOfMove.ToString, tmiMoveInfo.tbpStartingPose)
            End If

            Dim boolDebugVectorInertialPoseAfterMove As Boolean = False

            ' Checks the cached connection flag and the live connection and control state; any one
            ' failing takes the dead-reckoning path.
            If boolBotConnected And avrVector.IsConnected And avrVector.Control.HasControl Then
                strStatusDriving = "Localize Odometry"

                Dim eMoveType As TypeOfMove = tmiMoveInfo.tomTypeOfMove

                If boolDebugVectorInertialPoseAfterMove And boolDebugVectorIF Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove: tomTypeOfMove = " & tmiMoveInfo.tomTypeOfMove.ToString)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove: tbpVectorInertialStartPose " & tbpVectorInertialStartPose.Location.X & ", " & tbpVectorInertialStartPose.Location.Y & " at " & tbpVectorInertialStartPose.Orientation)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove: avrVector.Pose " & avrVector.Pose.Position.X & ", " & avrVector.Pose.Position.Y & " at " & avrVector.Pose.Rotation.AngleZ)
                End If

                If eMoveType = TypeOfMove.TURN Then

                    Dim sngAngle As Single = ftnGetAngleTravelled()
                    ' A turn applies only the measured heading change, with no distance.
                    tbpBotPose = ftnTurnDR(tmiMoveInfo.tbpStartingPose, sngAngle, True) 'Localized above

                    If boolManualControl Or boolDebugVectorIF Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove:  Turn Angle  = " & sngAngle)
                    End If

                ElseIf eMoveType = TypeOfMove.FWD Then

                    ' Converts millimetres to inches before subtracting the snapshot. The snapshot
                    ' coordinates were rounded with CInt, so each axis can be up to half an inch
                    ' off. Example: snapshot (10, 20), robot now at 381 mm, 508 mm, which is 15,
                    ' 20 inches, giving dx 5, dy 0 and a distance of 5.
                    Dim sngX As Single = CSng(avrVector.Pose.Position.X / 25.4 - tbpVectorInertialStartPose.Location.X)
                    Dim sngY As Single = CSng(avrVector.Pose.Position.Y / 25.4 - tbpVectorInertialStartPose.Location.Y)
                    Dim sngDistanceTravelled As Single = CSng(Math.Sqrt(sngX ^ 2 + sngY ^ 2))

                    ' The Euclidean distance has no sign. If the target lies more than 120 degrees
                    ' off the starting heading, the move is taken as a reverse and the distance is
                    ' negated.
                    If Math.Abs(ftnTurnAngle(tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose.Location)) > 120 Then sngDistanceTravelled = -sngDistanceTravelled

                    ' The heading change is applied before the distance, so the forward step runs
                    ' along the final heading.
                    tbpBotPose = ftnTurnDR(tmiMoveInfo.tbpStartingPose, ftnGetAngleTravelled(), True)
                    tbpBotPose = ftnFwdDR(tbpBotPose, sngDistanceTravelled, True)

                    If boolManualControl Or boolDebugVectorIF Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove:  FWD x, y / Distance  " & sngX & ", " & sngY & " / " & sngDistanceTravelled)
                    End If

                ElseIf eMoveType = TypeOfMove.UnDOCK Then

                    Dim sngX As Single = CSng(avrVector.Pose.Position.X / 25.4 - tbpVectorInertialStartPose.Location.X)
                    Dim sngY As Single = CSng(avrVector.Pose.Position.Y / 25.4 - tbpVectorInertialStartPose.Location.Y)
                    Dim sngDistanceTravelled As Single = CSng(Math.Sqrt(sngX ^ 2 + sngY ^ 2))

                    ' For undocking the distance is applied along the starting heading first, then
                    ' the turn, and the distance is never negated.
                    tbpBotPose = ftnFwdDR(tmiMoveInfo.tbpStartingPose, sngDistanceTravelled, True)
                    tbpBotPose = ftnTurnDR(tbpBotPose, ftnGetAngleTravelled(), True)
                    If boolDebugVectorIF Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove:  UNDOCK x, y / Distance  " & sngX & ", " & sngY & " / " & sngDistanceTravelled)
                    End If

                Else
                    Dim sngX As Single = CSng(avrVector.Pose.Position.X / 25.4 - tbpVectorInertialStartPose.Location.X)
                    Dim sngY As Single = CSng(avrVector.Pose.Position.Y / 25.4 - tbpVectorInertialStartPose.Location.Y)
                    Dim sngDistanceTravelled As Single = CSng(Math.Sqrt(sngX ^ 2 + sngY ^ 2))

                    ' Same sign rule and turn-then-forward order as the FWD case.
                    If Math.Abs(ftnTurnAngle(tmiMoveInfo.tbpStartingPose, tmiMoveInfo.tbpTargetPose.Location)) > 120 Then sngDistanceTravelled = -sngDistanceTravelled
                    tbpBotPose = ftnTurnDR(tmiMoveInfo.tbpStartingPose, ftnGetAngleTravelled(), True)
                    tbpBotPose = ftnFwdDR(tbpBotPose, sngDistanceTravelled, True)

                    If boolDebugVectorIF Then
                        frmDebug.subWritePose(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove:   tbpBotPose " & tmiMoveInfo.tomTypeOfMove.ToString, tbpBotPose)
                    End If
                End If
                tbp = tbpBotPose

                If boolManualControl Or boolDebugVectorIF Then
                    frmDebug.subWritePose(ftnElapsedTimeS() & " =============== ftnVectorInertialPoseAfterMove:   tbpBotPose " & tmiMoveInfo.tomTypeOfMove.ToString, tbpBotPose)
                End If

            Else

                ' Without a connection, the pose comes from dead reckoning alone and the robot is
                ' told to stop.
                tbp = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)
                subStop()
            End If

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnVectorInertialPoseAfterMove : " & " " & ex.ToString)
            tbp = tbpBotPose
            subStop()
        End Try
        Return tbp
    End Function

    Public Sub subVectorInertialPoseBeforeMove()
        Try
            subCheckForDisconnect()
            If boolBotConnected Then
                ' Position is stored in inches, rounded to whole numbers; AngleZ is converted from
                ' radians to degrees.
                tbpVectorInertialStartPose.Location.X = CInt(avrVector.Pose.Position.X / 25.4)
                tbpVectorInertialStartPose.Location.Y = CInt(avrVector.Pose.Position.Y / 25.4)
                tbpVectorInertialStartPose.Orientation = CSng(avrVector.Pose.Rotation.AngleZ * 57.29578)
                frmDebug.subWritePose(ftnElapsedTimeS() & " subVectorInertialPoseBeforeMove :  Bot ", tbpVectorInertialStartPose)
            Else
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subVectorInertialPoseBeforeMove :  Bot disconnected")
                ' 999 tells ftnGetAngleTravelled not to trust this snapshot.
                tbpVectorInertialStartPose.Orientation = 999
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subVectorInertialPoseBeforeMove : " & " " & ex.ToString)
            subStop()
        End Try
    End Sub

    Public Function ftnGetVectorRange_mm() As Single
        Dim sngVectorRange As Single
        Try
            ' Readings with signal quality of 0.02 or lower are ignored.
            If boolBotConnected And avrVector.Proximity.SignalQuality > 0.02 Then
                sngVectorRange = avrVector.Proximity.DistanceMm
            Else
                ' 400 mm is returned whenever no usable reading exists, including on an exception.
                sngVectorRange = 400
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetVectorRange_mm : " & " " & ex.ToString)
            sngVectorRange = 400
        End Try
        Return sngVectorRange
    End Function

    Public Function ftnVectorCaptureCameraImage() As Boolean
        Dim boolCameraImageGood As Boolean
        Try
            ' No frame is taken during shutdown, without a connection or in simulated movement,
            ' and the current frame stays as it was.
            If Not boolShutDown And boolBotConnected And Not boolSimulatedMovement Then

                Dim strm As System.IO.MemoryStream

                ' The robot's image bytes are decoded as an encoded image through a stream, and
                ' the Emgu image is built while the Bitmap is still alive inside the Using block.
                strm = New System.IO.MemoryStream(avrVector.Camera.ImageData)
                Using bmpFrame As New System.Drawing.Bitmap(strm)
                    imgCurrentFrame = New Emgu.CV.Image(Of Emgu.CV.Structure.Bgr, Byte)(bmpFrame)
                End Using
                ' Runs only after a new frame was stored successfully.
                subTextAndGraphics()
                boolCameraImageGood = True
            Else
                boolCameraImageGood = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnVectorCaptureCameraImage : " & " " & ex.ToString)
            boolCameraImageGood = False
        End Try
        Return boolCameraImageGood
    End Function

    Public Function ftnConvertBitMapToRGB(ByRef bmpPhoto As Drawing.Bitmap) As Byte()
        Try

            ' Locks the whole bitmap in its own pixel format. Rows in the locked buffer are Stride
            ' bytes apart, which can be more than Width times 4.
            Dim rect As New Rectangle(0, 0, bmpPhoto.Width, bmpPhoto.Height)
            Dim bmpData As Imaging.BitmapData = bmpPhoto.LockBits(rect, Imaging.ImageLockMode.ReadWrite, bmpPhoto.PixelFormat)

            ' Declare an array to hold the bytes of the bitmap.
            Dim byteBitMap(bmpData.Stride * bmpData.Height - 1) As Byte 'bpp = 32

            ' Copy the RGB values into the array.
            Runtime.InteropServices.Marshal.Copy(bmpData.Scan0, byteBitMap, 0, bmpPhoto.Width * bmpPhoto.Height * 4 - 1)
            bmpPhoto.UnlockBits(bmpData) ' Unlock the bits.

            'Convert from bpp = 32 to 24 and from RGB to BGR
            ' Declare an array to hold the bytes of the bitmap.
            Dim bytePhotoFrame(bmpPhoto.Width * bmpPhoto.Height * 3 - 1) As Byte

            ' The output rows are packed with no padding, Width times 3 bytes each, while the
            ' source rows are Stride bytes apart.
            Dim intOneLinebytePhoto As Integer = bmpPhoto.Width * 3

            ' For each pixel, the fourth source byte is dropped and the first and third bytes swap
            ' places. Example: pixel x=2, y=1 reads from 8 + Stride and writes to 6 + 3 × Width.
            For intPosX As Integer = 0 To bmpPhoto.Width - 1
                Dim intPosPhotoX As Integer = 3 * intPosX
                Dim intPosBitMapX As Integer = 4 * intPosX

                For intPosY As Integer = 0 To bmpPhoto.Height - 1
                    Dim intPosPhotoY As Integer = intPosY * intOneLinebytePhoto
                    Dim intPosBitMapY As Integer = intPosY * bmpData.Stride

                    bytePhotoFrame(intPosPhotoX + 2 + intPosPhotoY) = byteBitMap(intPosBitMapX + intPosBitMapY)
                    bytePhotoFrame(intPosPhotoX + 1 + intPosPhotoY) = byteBitMap(intPosBitMapX + 1 + intPosBitMapY)
                    bytePhotoFrame(intPosPhotoX + intPosPhotoY) = byteBitMap(intPosBitMapX + 2 + intPosBitMapY)
                Next intPosY

            Next intPosX

            Return bytePhotoFrame
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnConvertBitMapToRGB : " & " " & ex.ToString)
        End Try
        ' Nothing is returned when the conversion throws.
        Return Nothing
    End Function

End Module
