Option Explicit On

Partial Public Class frmArm
    Inherits System.Windows.Forms.Form


    ' Arm dimensions.  Measure in mm 

    ' Set Position of single Dynamixel Servo.
    ' In:
    '   intPosition = Servo Position
    '   boolFast = True:  Use maximum servo speed.  False:  Move with less power at a slower speed
    '   boolGetAccess = True:  Get Dynamixel Servo Access.  False: This sub already has access
    ' Returns Dynamixel Communications RX Success or False
    Function ftnSetDynamixelPosition(ByVal intServoID As Short, ByRef intPosition As Short, ByRef boolFast As Boolean, ByRef boolGetAccess As Boolean) As Boolean

        Dim boolSetDynamixelPositionSuccess As Boolean
        Dim i As Integer
        Const constWaitTime_ms = 15

        Try

            boolSetDynamixelPositionSuccess = False

            ' In simulation, when disconnected or during shutdown, this only waits 15 ms and
            ' returns False; no servo is written.
            If boolSimulatedMovement Or Not boolArmConnected Or boolShutDown Then
                ' Pretend to wait for simulated movement
                subWait_ms(constWaitTime_ms)
                Exit Function
            End If

            If boolGetAccess Then
                subGetArmAccess("ftnSetDynamixelPosition")
            End If

            ' intPosition is ByRef, so the clamp to 0..1023 also changes the caller's variable.
            If intPosition > 1023 Then
                intPosition = 1023
            End If
            If intPosition < 0 Then
                intPosition = 0
            End If

            i = 0
            ' Up to 3 writes; the loop stops at the first write whose result is RX success.
            Do While Not boolSetDynamixelPositionSuccess And i < 3
                UnSafeNativeMethods.dxl_write_word(intServoID, constGoalPosition, intPosition)
                boolSetDynamixelPositionSuccess = (UnSafeNativeMethods.dxl_get_result() = constCOMM_RXSUCCESS)
                i = i + 1
            Loop

            ' timeJointMove is indexed by servo ID, so the array must be sized for the highest ID
            ' in use.
            timeJointMove(intServoID) = Now                         ' Servos stay activated for a while.  Surrender position control after a long delay

            ' After 3 failed writes, the servos are re-initialized and exactly one more write is
            ' made, with no retry loop.
            If Not boolSetDynamixelPositionSuccess Then
                ' Retries failed and got to here.  Something is wrong.  Re-initialize arm and try again
                If UnSafeNativeMethods.dxl_get_result() <> constCOMM_RXSUCCESS Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnSetDynamixelPosition Fail : constCOMM_RXSUCCESS  = " & (UnSafeNativeMethods.dxl_get_result() = constCOMM_RXSUCCESS) & " :   REINITIALIZING ARM")
                End If
                subReleaseArmAccess()
                subWait_ms(500)
                subInitializeDynamixels(True)
                subGetArmAccess("ftnSetDynamixelPosition")
                UnSafeNativeMethods.dxl_write_word(intServoID, constGoalPosition, intPosition)
                boolSetDynamixelPositionSuccess = (UnSafeNativeMethods.dxl_get_result() = constCOMM_RXSUCCESS)
            End If

            If Not boolSetDynamixelPositionSuccess Then
                ' Last chance: this counts as success when the result is RX success and neither
                ' the overload nor the overheat error bit is set.
                boolSetDynamixelPositionSuccess = (UnSafeNativeMethods.dxl_get_result() = constCOMM_RXSUCCESS) And (UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERLOAD) <> 1) And (UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERHEAT) <> 1)
            End If
            If Not boolSetDynamixelPositionSuccess Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnSetDynamixelPosition Fail : dxl_get_result() =  " & UnSafeNativeMethods.dxl_get_result() & "  / dynamixel.dxl_get_rxpacket_error(dynamixel.ERRBIT_OVERLOAD) = " & UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERLOAD) & " dynamixel.dxl_get_rxpacket_error(dynamixel.ERRBIT_OVERHEAT) = " & UnSafeNativeMethods.dxl_get_rxpacket_error(ERRBIT_OVERHEAT))
                subHighlightDynamixelError(intServoID)
            End If

            If boolGetAccess Then
                subReleaseArmAccess()
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnSetDynamixelPosition :  " & ex.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try

        Return boolSetDynamixelPositionSuccess

    End Function

    ' Find and highlight the joint, vector for the souce of an arm error
    Public Sub subHighlightDynamixelError(intServo As Integer)

        Try

            ' Several servos share one highlighted vector. IDs not listed draw nothing but are
            ' still logged.
            Select Case intServo
                Case 1
                    ' Base Rotation - shoulder base
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2, True)
                Case 2
                    ' Right Shoulder
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2, True)
                Case 3
                    ' Left Shoulder
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2, True)
                Case 8
                    ' Neck
                    subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2, True)
                Case 4
                    ' Elbow
                    subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotate, 3, True)
                Case 5
                    ' Head Rotation
                    subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotate, 3, True)
                Case 6
                    ' Wrist Rotation - centered in the middle of the hand
                    subDrawArmVector(tjcJointCoordinates.tpcWristRotate, tjcJointCoordinates.tpcWrist, 4, True)
                Case 7
                    ' Head tilt 
                    subDrawArmVector(tjcJointCoordinates.tpcWrist, tjcJointCoordinates.tpcGripperEnd, 6, True)
                Case 9
                    ' Hand to gripper connection
                    subDrawArmVector(tjcJointCoordinates.tpcWrist, tjcJointCoordinates.tpcGripperEnd, 5, True)
            End Select
            frmDebug.subWriteLogs(" subHighlightDynamixelError:  intServo =  " & intServo)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subHighlightDynamixelError :  " & ex.ToString)
        End Try

    End Sub

    ' Read Arm Angles.
    ' In: boolGetArmAccess = True if access to the arm needs to be acquired
    ' Returns arm angles
    Function ftnGetArmAngles(ByRef boolGetArmAccess As Boolean) As typeArmAngles

        Try

            If boolArmConnected = False Or boolSimulatedMovement Then
                ' Return Simulated angles or old angles if arm is not connected
                ftnGetArmAngles = taaArmAngles
                Exit Function
            End If

            If boolGetArmAccess Then
                ' Get shared control of the arm
                subGetArmAccess("ftnGetArmAngles")
            End If

            With ftnGetArmAngles

                ' Get shoulder angle in degrees
                ' The shoulder's location is based on the average PWM reading of the two shoulder servos
                .sngGripperOpening = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))
                ' Servos 3 and 2 drive the shoulder from opposite sides, so one reading is
                ' subtracted and the difference is halved. Readings of 30 and -30 give a shoulder
                ' of 30.
                .sngShoulder = (ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(3, constPresentPosition)) - ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(2, constPresentPosition))) / 2

                ' Get elbow angle in degrees
                ' The elbow angle is based on the average PWM reading of the two elbow servos and the cummulative sum of angles before the elbow.
                .sngElbow = modUtilities.ftnConvertTo180(.sngShoulder + (ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(4, constPresentPosition)) - ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(5, constPresentPosition))) / 2)

                ' Get wrist angles in degrees
                ' There is only one wrist servo, so wrist rotate and wrist are always the same
                .sngWristRotate = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(6, constPresentPosition))
                ' Wrist and wrist rotate both come from servo 6.
                .sngWrist = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(6, constPresentPosition))

                ' Correct angles to reflect arm deflection under it's own weight
                ftnGetArmAngles = ftnArmAnglesCorrectedForDeflection(ftnGetArmAngles)
            End With

            If boolGetArmAccess Then
                ' Release shared control of the arm
                subReleaseArmAccess()
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetArmAngles :  " & ex.ToString)
            If boolGetArmAccess Then subReleaseArmAccess()
        End Try

    End Function

    ' Calculate joint coordinates based on arm angles.  Calculate all end points in each arm segment.  Also calculate end of gripper
    ' In: taaArmAnglesLocal, current or target angles
    ' Returns typeCoordinate Locations of all Arm Joints.  (See Shapes.vb)
    ' Calculates only x, y, z.  Does not calculate intersect tilt, platform motor contact based on intersect locations.
    ' Use a cylindrical model of the arm
    Function ftnForwardKinematicsCoordinates(taaArmAnglesLocal As typeArmAngles) As typeJointCoordinate

        Try

            With ftnForwardKinematicsCoordinates

                ' Shoulder Base is the only point that does not move relative to the arm base
                .tpcShoulderBase = ftnConvertToTPC(0, intShoulderBaseY_mm, intShoulderBaseZ_mm)

                ' Shoulder at supports Shoulder Base. Shoulder Vector calculated from "Shoulder Base" to "Shoulder"
                .tpcShoulder = ftnPointFromPoint(.tpcShoulderBase, 0, 0, 0)

                ' Elbow is a direction and length from live shoulder
                .tpcElbow = ftnPointFromPoint(.tpcShoulder, intShoulderToElbow_mm, taaArmAnglesLocal.sngShoulder, 0)

                ' WristRotate is short connection to the elbow(intElbowToWristR_mm). Wrist Vector calculated from "Wrist Rotate B4 Offset" to "Wrist"
                .tpcWristRotateB4Offset = ftnPointFromPoint(.tpcElbow, intElbowToWristR_mm, taaArmAnglesLocal.sngElbow, 0)

                ' Wrist rotate is 27 mm below the wrist
                .tpcWristRotate = ftnPointFromPoint(.tpcWristRotateB4Offset, 27, modUtilities.ftnConvertTo180(taaArmAnglesLocal.sngElbow - 90), 0)

                ' Calculate wrist center based on a point directly above the wrist pin
                .tpcWrist = ftnPointFromPoint(.tpcWristRotate, 0, taaArmAnglesLocal.sngElbow, 0)

                ' Calculate Gripper End based on wrist center and potentially variable gripper openiing
                .tpcGripperEnd = ftnPointFromPoint(.tpcWrist, intWristToGripperEnd_mm, taaArmAnglesLocal.sngElbow, 0)

                ' Calculate Camera location - Y then Z will work easier and not require error correction
                .tpcCamera = ftnPointFromPoint(.tpcWristRotate, intCameraY_mm, taaArmAnglesLocal.sngElbow, 0)
                .tpcCamera = ftnPointFromPoint(.tpcCamera, intCameraZ_mm, taaArmAnglesLocal.sngElbow + 90, 0)

            End With

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnForwardKinematicsCoordinates :  " & ex.ToString)
        End Try

    End Function

    ' Check to see if arm movement is within reach
    ' In target angles
    ' Returns valid angles = true
    Function ftnValidKinematics(taaArmAnglesLocal As typeArmAngles) As Boolean

        Dim sngDeltaArmSegments As Single
        Dim tjcJointCoordLocal As typeJointCoordinate

        Try

            ftnValidKinematics = True

            ' Develop the height and extend for the Invers Kinematics Model
            ' Based on FTC Tutorial:  Programming a 3 Degree of Freedom Manipulator Using the REV Robotics Robot Arm Kit
            sngDeltaArmSegments = modUtilities.ftnConvertTo180(taaArmAnglesLocal.sngElbow - taaArmAnglesLocal.sngShoulder)
            tjcJointCoordLocal = ftnForwardKinematicsCoordinates(taaArmAnglesLocal)

            ' Shoulder can be no higher than 110 degrees and no lower than -75 degrees
            If taaArmAnglesLocal.sngShoulder > 110 Or taaArmAnglesLocal.sngShoulder < -75 Then
                ftnValidKinematics = False
                If boolDebugArm Then
                    frmDebug.subWriteLogs("  ftnValidKinematics :  invalid 1 " & taaArmAnglesLocal.sngShoulder)
                End If
                ' Arm segments angles can not bend more than 104 degrees
            ElseIf sngDeltaArmSegments > 104 Or sngDeltaArmSegments < -104 Then
                ftnValidKinematics = False
                If boolDebugArm Then
                    frmDebug.subWriteLogs("  ftnValidKinematics :  invalid 2 " & sngDeltaArmSegments)
                End If
                ' Elbow (not constrained by base rotate) cannot be raised up too high
            ElseIf tjcJointCoordLocal.tpcElbow.Y < 0 And tjcJointCoordLocal.tpcElbow.Z < intShoulderBaseZ_mm Then
                ftnValidKinematics = False
                If boolDebugArm Then
                    frmDebug.subWriteLogs("  ftnValidKinematics :  invalid 3 " & tjcJointCoordLocal.tpcElbow.Y)
                End If
                ' Gripper end (not constrained by base rotate) cannot be raised up too high
            ElseIf tjcJointCoordLocal.tpcGripperEnd.Y < 0 And tjcJointCoordLocal.tpcGripperEnd.Z < intShoulderBaseZ_mm Then
                ftnValidKinematics = False
                If boolDebugArm Then
                    frmDebug.subWriteLogs("  ftnValidKinematics :  invalid 4 " & tjcJointCoordLocal.tpcGripperEnd.Y)
                End If
            ElseIf tjcJointCoordLocal.tpcGripperEnd.Z < 0 Then
                ' Gripper end cannot be lowered below the base of the arm
                ftnValidKinematics = False
                If boolDebugArm Then
                    frmDebug.subWriteLogs("  ftnValidKinematics :  invalid 5 " & tjcJointCoordLocal.tpcGripperEnd.Z)
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnValidKinematics :  " & ex.ToString)
        End Try

    End Function

    ' Place the end of the gripper at a target point copied from Kinect
    Public Function ftnPlaceGripperAtPoint(tpcTarget As typePointCoordinate, ByRef sngWristRotate As Single, ByRef boolFast As Boolean, ByRef tpcObject As typePointCoordinate) As Boolean

        Dim taaTargetAngle As typeArmAngles, boolCanPlace As Boolean
        Dim sngBotBaseShoulderZOffset As Single, sngBaseShoulderHypot As Single
        Dim sngBaseLegY As Single, sngBotMoveY As Single

        Try
            ftnPlaceGripperAtPoint = False

            If Not boolStop And boolEnableArm And (boolArmConnected Or boolSimulatedMovement) And Not boolShutDown Then

                ' The bot is stopped before the arm moves.
                Call ftnBotStop(tbpBotPose, 0)

                Call subDrawSmallCircleArm(tpcTarget, False)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ==========================  ftnPlaceGripperAtPoint : (x,y,z) = " & tpcTarget.X & ", " & tpcTarget.Y & ", " & tpcTarget.Z)
                taaTargetAngle = ftnAnglesToPlaceGripperAtPoint(tpcTarget, boolCanPlace)
                ' Test Valid Target Angles
                If Not ftnValidKinematics(taaTargetAngle) Or Not boolCanPlace Then

                    ' Fallback: the bot is driven forward or back so that the target falls within
                    ' arm reach, and then angles are solved again.
                    sngBotBaseShoulderZOffset = tpcObject.Z - tjcJointCoordinates.tpcShoulderBase.Z + (24.3) ' 9.55" = 24.3cm
                    sngBaseShoulderHypot = Math.Sqrt(intArmLength_mm ^ 2 - sngBotBaseShoulderZOffset ^ 2) - 25 + intShoulderBaseY_mm
                    frmDebug.subWriteLogs(" ==========================  ftnPlaceGripperAtPoint : Cannot place gripper.  Readjust distance to tpcTarget")
                    sngBaseLegY = tpcObject.Y - sngBaseShoulderHypot
                    ' Converts mm to inches for ftnBotFwdDistance; 254 mm gives 10.
                    sngBotMoveY = sngBaseLegY / 25.4
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, sngBotMoveY)
                    ' The target is shifted by the same distance so that it is expressed relative
                    ' to the bot's new pose.
                    tpcTarget.Y = tpcTarget.Y - sngBaseLegY
                    taaTargetAngle = ftnAnglesToPlaceGripperAtPoint(tpcTarget, boolCanPlace)
                End If
                ' Test Valid Target Angles
                If ftnValidKinematics(taaTargetAngle) And boolCanPlace Then
                    ' The caller's wrist rotate replaces the one read from the servo.
                    taaTargetAngle.sngWristRotate = sngWristRotate

                    Call subMoveArmToNewAngles(taaTargetAngle, boolFast)

                    ftnPlaceGripperAtPoint = True
                Else
                    ftnPlaceGripperAtPoint = False
                    Call subSpeak("play phrase fail")
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ======================  Failed to place Gripper at point(x,y,z) = " & tpcTarget.X & ", " & tpcTarget.Y & ", " & tpcTarget.Z)
                End If

            End If

            Call subDrawSmallCircleArm(tpcTarget, False)

            ' Actual angles are re-read and joint coordinates refreshed even when the arm was not
            ' moved.
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(ftnGetArmAngles(True))

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ===============================  ftnPlaceGripperAtPoint :  Actual tpcGripperEnd(x,y,z) " & tjcJointCoordinates.tpcGripperEnd.X & ", " & tjcJointCoordinates.tpcGripperEnd.Y & ", " & tjcJointCoordinates.tpcGripperEnd.Z)

        Catch ex As Exception
            subSpeak("play phrase Beep")
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPlaceGripperAtPoint :  " & ex.ToString)
        End Try

    End Function

    ' Calculate angles needed to place the gripper at a goal point.
    ' In: tpcTarget:  X, Y, Z measured in mm
    ' Returns valid servo angles
    Function ftnAnglesToPlaceGripperAtPoint(tpcTarget As typePointCoordinate, ByRef boolCanPlace As Boolean) As typeArmAngles

        Dim sngIntersectAtoB As Single
        Dim taaArmAnglesCurrent As typeArmAngles
        Dim tjcJointCoordCurrent As typeJointCoordinate
        Dim sngWrist2Target As Single
        Dim sngShoulder As Single
        Dim sngElbow As Single
        Dim boolGetArmAccess As Boolean

        Try
            boolGetArmAccess = True
            ' Shoulder and elbow are zeroed to get a reference pose. In that pose, the
            ' elbow-to-gripper distance is the fixed straight-line length of the forearm. sngElbow
            ' becomes the forearm's own direction, which is then added as an offset.
            taaArmAnglesCurrent = ftnGetArmAngles(boolGetArmAccess)
            ' set Arm Angle's Shoulder and Elbow angles to zero.
            taaArmAnglesCurrent.sngShoulder = 0
            taaArmAnglesCurrent.sngElbow = 0
            tjcJointCoordCurrent = ftnForwardKinematicsCoordinates(taaArmAnglesCurrent)

            ' Check to see if Arm Shoulder base to target (as if Arm Segment A was rotated before Arm Segment B)is with in Arm Length
            sngIntersectAtoB = ftnDistanceBetweenPoints_mm(tjcJointCoordCurrent.tpcShoulderBase, tpcTarget)
            ' Targets farther than intArmLength_mm from the shoulder base are rejected before the
            ' trigonometry is done.
            If sngIntersectAtoB <= intArmLength_mm Then
                sngWrist2Target = ftnDistanceBetweenPoints_mm(tjcJointCoordCurrent.tpcElbow, tjcJointCoordCurrent.tpcGripperEnd)
                ' Calculate Angle of Travel to Target from shoukder
                sngShoulder = Math.Atan((tpcTarget.Z - tjcJointCoordCurrent.tpcShoulderBase.Z) / Math.Max(Math.Abs(tjcJointCoordCurrent.tpcShoulderBase.Y - tpcTarget.Y), 0.001)) * 57.29578
                ' A target behind the base on Y is moved into the rear half. For example, 100 mm
                ' up and 100 mm behind gives 45, which becomes 135.
                If tjcJointCoordCurrent.tpcShoulderBase.Y > tpcTarget.Y And sngShoulder >= 0 Then
                    sngShoulder = 180 - sngShoulder
                ElseIf tjcJointCoordCurrent.tpcShoulderBase.Y > tpcTarget.Y Then
                    sngShoulder = -180 - sngShoulder
                End If
                ' Quadrant handling applied to the forearm's direction in the zero pose.
                sngElbow = Math.Atan((tjcJointCoordCurrent.tpcElbow.Z - tjcJointCoordCurrent.tpcGripperEnd.Z) / Math.Max(Math.Abs(tjcJointCoordCurrent.tpcElbow.Y - tjcJointCoordCurrent.tpcGripperEnd.Y), 0.001)) * 57.29578
                If tjcJointCoordCurrent.tpcElbow.Y > tjcJointCoordCurrent.tpcGripperEnd.Y And sngElbow >= 0 Then
                    sngElbow = sngElbow + 90
                ElseIf tjcJointCoordCurrent.tpcElbow.Y > tjcJointCoordCurrent.tpcGripperEnd.Y Then
                    sngElbow = sngElbow - 90
                End If
                ' Law of cosines for the shoulder's interior angle, between the upper arm and the
                ' line from the shoulder base to the target. With upper arm 200, forearm 200 and
                ' target distance 200, the ratio is 0.5 and the angle is 60 degrees. Math.Acos
                ' gives NaN when the ratio falls outside -1..1.
                taaArmAnglesCurrent.sngShoulder = Math.Acos((intShoulderToElbow_mm ^ 2 + sngIntersectAtoB ^ 2 - sngWrist2Target ^ 2) / (2 * intShoulderToElbow_mm * sngIntersectAtoB)) * 57.29578  ' Shoulder Servo
                taaArmAnglesCurrent.sngShoulder = modUtilities.ftnConvertTo180(taaArmAnglesCurrent.sngShoulder + sngShoulder)

                taaArmAnglesCurrent.sngElbow = Math.Acos((sngWrist2Target ^ 2 + intShoulderToElbow_mm ^ 2 - sngIntersectAtoB ^ 2) / (2 * sngWrist2Target * intShoulderToElbow_mm)) * 57.29578 ' Elbow Servo
                ' Law of cosines for the elbow's interior angle. Subtracting 180 turns it into a
                ' bend away from the upper arm's direction, so the elbow ends up measured from the
                ' same reference as the shoulder rather than from the upper arm.
                taaArmAnglesCurrent.sngElbow = modUtilities.ftnConvertTo180(taaArmAnglesCurrent.sngShoulder - 180 + taaArmAnglesCurrent.sngElbow + sngElbow)

                ' Wrist angles are kept as read
                taaArmAnglesCurrent.sngWrist = taaArmAnglesCurrent.sngWrist
                taaArmAnglesCurrent.sngWristRotate = taaArmAnglesCurrent.sngWristRotate
                boolCanPlace = True
            Else
                ' Gripper at point not reachable
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ====================== ftnAnglesToPlaceGripperAtPoint: Distance too great for Gripper at point(x,y,z) = " & tpcTarget.X & ", " & tpcTarget.Y & ", " & tpcTarget.Z)
                subSpeak("play phrase fail")
                boolGetArmAccess = True
                ' When the target is unreachable, the freshly read angles are returned and
                ' boolCanPlace is False, so callers must check boolCanPlace and not just the
                ' angles.
                taaArmAnglesCurrent = ftnGetArmAngles(boolGetArmAccess)
                boolCanPlace = False
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAnglesToPlaceGripperAtPoint :  " & ex.ToString)
        End Try

        Return taaArmAnglesCurrent

    End Function

    ' Aim at camera towards specified location
    ' Position 115 gave a useless image
    ' Return true if successful in aiming the camera
    Function ftnAimCameraAtPoint(ByVal tpcAimPoint As typePointCoordinate, ByVal sngDistanceFromPoint_mm As Single) As Boolean

        Dim dcDelegate As DelegateAimCamera
        Dim taaTargetAngle As typeArmAngles
        Dim boolFast As Boolean

        Try

            ' Arm moves and drawing must run on the UI thread, so calls from other threads are
            ' marshalled with Invoke.
            If Me.InvokeRequired Then
                ' Move call to ftnAimCameraAtPoint to the thread that runs the main GUI (Form).
                dcDelegate = New DelegateAimCamera(AddressOf ftnAimCameraAtPoint)
                ftnAimCameraAtPoint = CBool(Me.Invoke(dcDelegate, tpcAimPoint, sngDistanceFromPoint_mm))
            Else
                strStatusDriving = "Aim Camera at " & tpcAimPoint.Y & ", " & tpcAimPoint.Z
                ftnAimCameraAtPoint = False

                Call subDrawSmallCircleArm(tpcAimPoint, False)

                taaTargetAngle = ftnAnglesToAimCameraAtPoint(tpcAimPoint, sngDistanceFromPoint_mm)

                ftnAimCameraAtPoint = ftnValidKinematics(taaTargetAngle)
                If ftnAimCameraAtPoint Then
                    boolFast = False
                    Call subMoveArmToNewAngles(taaTargetAngle, boolFast)
                Else
                    frmDebug.subWriteLogs(" ftnAimCameraAtPoint :  invalid angles ")
                End If

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAimCameraAtPoint :  " & ex.ToString)
        End Try

    End Function

    ' Calculate angles needed to aim the camera at an object
    ' Need to minimize variables in the kinematics that tweak and correct the calculated angles
    ' This insures the angles init he valid kinematics range.  If invalid ranges need to be corrected, 
    '   correct the calculations here.
    ' In: tpcAimPoint
    ' Returns camera angles to aim at the object
    Function ftnAnglesToAimCameraAtPoint(tpcAimPoint As typePointCoordinate) As typeArmAngles

        Dim boolGetServoCameraPositionAccess As Boolean
        Dim sngElbowAimAngle As Single
        Dim taaArmAngSetting As typeArmAngles
        Dim tjcCalculatedAnglesJoints As typeJointCoordinate
        Dim intMinShoulderAngle As Integer
        Dim sngShoulderAimAngle As Single
        Dim strDebug As String

        Try
            ' Get current Angle settings (axial angles not used in setting general direction)
            boolGetServoCameraPositionAccess = True
            ftnAnglesToAimCameraAtPoint = ftnGetArmAngles(boolGetServoCameraPositionAccess)
            taaArmAngSetting = ftnAnglesToAimCameraAtPoint

            ' Aim points below 100 mm allow the shoulder to drop to -70 so the camera can look
            ' down; otherwise the sweep stops at 0.
            If tpcAimPoint.Z < 100 Then
                intMinShoulderAngle = -70
            Else
                intMinShoulderAngle = 0
            End If

            ' Calculate elbow joint position based on elbow angle and the axial translations of the arm (z only for now)
            ' Calculate Elbow Joint Location
            ' Start with the highest shoulder position and gradually reduce it til a valid elbow angle is found
            sngElbowAimAngle = Math.Atan((tpcAimPoint.Z - tjcCalculatedAnglesJoints.tpcCamera.Z) / Math.Max(tpcAimPoint.Y - tjcCalculatedAnglesJoints.tpcCamera.Y, 0.001)) * 57.29578
            taaArmAngSetting.sngElbow = modUtilities.ftnConvertTo180(sngElbowAimAngle) - intCameraTiltAngle
            sngShoulderAimAngle = intMinShoulderAngle
            taaArmAngSetting.sngShoulder = 115
            ' Sweeps the shoulder down 1 degree at a time from 115, so the highest valid shoulder
            ' wins. ftnValidKinematics rejects anything above 110, so 115 to 111 always fail. A
            ' floor of 0 allows up to 116 tries, and a floor of -70 allows up to 186.
            Do While taaArmAngSetting.sngShoulder >= sngShoulderAimAngle
                tjcCalculatedAnglesJoints = ftnForwardKinematicsCoordinates(taaArmAngSetting)
                ' The elbow is recomputed for each shoulder step, because the camera's position
                ' moves with the shoulder. intCameraTiltAngle is subtracted so that the camera's
                ' line of sight points at the target, not the forearm.
                sngElbowAimAngle = Math.Atan((tpcAimPoint.Z - tjcCalculatedAnglesJoints.tpcCamera.Z) / Math.Max(tpcAimPoint.Y - tjcCalculatedAnglesJoints.tpcCamera.Y, 0.001)) * 57.29578
                taaArmAngSetting.sngElbow = modUtilities.ftnConvertTo180(sngElbowAimAngle) - intCameraTiltAngle
                tjcCalculatedAnglesJoints = ftnForwardKinematicsCoordinates(taaArmAngSetting)
                If ftnValidKinematics(taaArmAngSetting) Then
                    ' Valid Kinematics, save these angles
                    ftnAnglesToAimCameraAtPoint.sngElbow = taaArmAngSetting.sngElbow
                    ftnAnglesToAimCameraAtPoint.sngShoulder = taaArmAngSetting.sngShoulder
                    If boolDebugArm Then
                        strDebug = ftnElapsedTimeS() & " ftnAimCameraAtPoint :  Valid angles. Shoulder/Elbow = " & taaArmAngSetting.sngShoulder & " / " & taaArmAngSetting.sngElbow
                        frmDebug.subWriteLogs(strDebug)
                    End If
                    Exit Function
                End If
                If boolDebugArm Then
                    strDebug = ftnElapsedTimeS() & " ftnAimCameraAtPoint :  invalid angles. Shoulder/Elbow = " & taaArmAngSetting.sngShoulder & " / " & taaArmAngSetting.sngElbow
                    frmDebug.subWriteLogs(strDebug)
                End If
                taaArmAngSetting.sngShoulder = taaArmAngSetting.sngShoulder - 1
            Loop
            ' Reached only when no step was valid; shoulder and elbow then keep the values read at
            ' entry.
            strDebug = ftnElapsedTimeS() & " ftnAimCameraAtPoint :  Final angles Shoulder/Elbow = " & taaArmAngSetting.sngShoulder & " / " & taaArmAngSetting.sngElbow
            frmDebug.subWriteLogs(strDebug)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAnglesToAimCameraAtPoint :  " & ex.ToString)
        End Try

    End Function

End Class
