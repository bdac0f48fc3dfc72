' Drives the robot base and arm to pull an object toward the robot. The object's stored location
' is turned into robot-relative coordinates, then the bot steers and drives until the object lies
' within 2 degrees and 25 mm of the arm's pick-up point, then grasps it and backs up. Locating is
' iterative: ftnPointAndLocate aims the camera and re-measures, ftnForwardToObject drives the
' computed gap and re-locates, and ftnMoveBotToPickUpPoint loops until both tolerances hold.
' Coordinates and the located flag pass ByRef, so each new measurement reaches the caller, and the
' functions share the form-wide pose tbpBotPose, the status text and the stop/shutdown flags,
' which most stages check before moving.
Imports System.IO.Ports
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports TorreRio.modPublicDeclarations
Imports TorreRio.modUtilities

Partial Public Class frmArm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Pull object to bot
    ''' </summary>
    Function ftnLocateAndPull(intObjectNumber As Integer) As Boolean
        ' Default result, so both the stopped/shutdown path and the exception handler return
        ' False.
        ftnLocateAndPull = False
        Try
            ' When called from a worker thread, the call is re-run on the form's UI thread through
            ' Invoke, and its boxed Boolean result is returned as is.
            If Me.InvokeRequired Then
                Dim d As New DelegatePullObject(AddressOf ftnLocateAndPull)
                ftnLocateAndPull = CBool(Me.Invoke(d, New Object() {intObjectNumber}))
            Else

                If boolStop = False And boolShutDown = False Then
                    Dim tpcObject As typePointCoordinate
                    ' Turns the object's stored location and height into coordinates relative to
                    ' the current bot pose.
                    tpcObject = ftnConvertLocationToPointCoordinate(tbpBotPose, taoObjectArray(intObjectNumber).tmcLocation, taoObjectArray(intObjectNumber).intObjectHeight)
                    Dim boolLocated As Boolean

                    ' Puts the arm at home before driving, and again after either outcome below.
                    subHome(True)

                    ' boolLocated starts False, so the first locate pass must find the object
                    ' visually; the refined coordinates returned here are the ones ftnPull uses.
                    tpcObject = ftnMoveBotToPickUpPoint(tpcObject, intObjectNumber, boolLocated)


                    ' In simulated movement the pull counts as successful whatever ftnPull
                    ' returns, though ftnPull still runs.
                    ftnLocateAndPull = ftnPull(tpcObject, intObjectNumber, boolLocated) Or boolSimulatedMovement

                    If ftnLocateAndPull = True Then
                        strStatusDriving = "  Pull Complete "
                        subHome(True)
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ftnLocateAndPull: ===============================  Pull complete")
                    Else
                        strStatusDriving = "  Pull Failed "
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ftnLocateAndPull: ===============================   FAILED - Could not grip object ")

                        subHome(True)
                        subSpeak("play phrase fail")
                    End If
                End If
            End If
        Catch ex As Exception
            ftnLocateAndPull = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnLocateAndPull :  " & ex.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Move bot so that collecting point is on object
    ''' </summary>
    Function ftnMoveBotToPickUpPoint(tpcObject As typePointCoordinate, intObjectNumber As Integer, ByRef boolLocated As Boolean) As typePointCoordinate
        Try

            ' Because the refined result is assigned only at the end, an exception makes this
            ' function return the input coordinates.
            ftnMoveBotToPickUpPoint = tpcObject

            If boolDebugArm Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnMoveBotToPickUpPoint:   START")
            End If

            ' The first look uses the far distance 999 and no sanity check.
            tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False, 999) 'move bot arm to location of object slowly

            ' Rotates the base so the object is ahead before the approach loop starts.
            tbpBotPose = ftnTurnToObject(tbpBotPose, tpcObject, intObjectNumber, boolLocated, True)

            ' Bearing is atan(X/Y) in degrees (57.29578 per radian). For X=10 and Y=200,
            ' atan(0.05) is about 0.05 rad, or 2.86°, which is above 2°, so the loop goes on. It
            ' exits within 2° and 25 mm, or on stop or shutdown, and it is skipped entirely in
            ' simulated movement.
            Do While ((Math.Abs(Math.Atan(tpcObject.X / tpcObject.Y)) * 57.29578 > 2) Or (Math.Abs(ftnDistanceToPickUpPoint_mm(tpcObject, intObjectNumber)) > 25)) And boolShutDown = False And boolStop = False And boolSimulatedMovement = False
                ' Drives forward and re-locates; this also resets and updates the caller's
                ' boolLocated and tpcObject.
                tbpBotPose = ftnForwardToObject(tbpBotPose, tpcObject, intObjectNumber, boolLocated)
                ' Re-measures with the sanity check on, now that the bot has moved closer.
                tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, True, 999) 'move bot arm to location of object slowly
            Loop

            ftnMoveBotToPickUpPoint = tpcObject

            If boolDebugArm Then
                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  =====================ftnMoveBotToPickUpPoint:  tpcObject at " & tpcObject.X & ",  " & tpcObject.Y & ",  " & tpcObject.Z)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnMoveBotToPickUpPoint :  " & ex.ToString)
        End Try
    End Function


    Function ftnPickUpObject(ByRef tpcObject As typePointCoordinate, intObjectNumber As Integer, boolLocated As Boolean) As Boolean
        ' Saved so tilt detection can be restored after reversing, including in the exception
        ' handler.
        Dim boolTiltDetectEnableSave As Boolean = boolTiltDetectEnable
        Try

            ftnPickUpObject = False

            If boolStop = False And boolShutDown = False Then
                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  =====================ftnPickUpObject:  object at " & tpcObject.X & ",  " & tpcObject.Y & ",  " & tpcObject.Z)
                End If

                ' Distance 75 is below the 999 threshold, so ftnPointAndLocate treats the object
                ' as close.
                tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, True, 75) 'move bot arm to location of object slowly

                ' Reach test: the object's height above the shoulder base must be less than arm
                ' length minus constGoalPosition; if it isn't, no grasp is tried and False is
                ' returned.
                ftnPickUpObject = tpcObject.Z - intShoulderBaseZ_mm < intArmLength_mm - constGoalPosition

                If ftnPickUpObject = True Then
                    ftnPickUpObject = ftnGraspObject(tpcObject, intObjectNumber)
                End If

                If ftnPickUpObject = True Then
                    If boolDebugArm Then
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Lift up and Move back ")
                    End If

                    subCheckForOverLoad(True, True)
                    ftnPickUpObject = ftnCloseGripper(True)

                    ' Lifts by 70 with the object held; the grip is then checked again by the next
                    ' close.
                    subLiftUp(70, intObjectNumber)

                    ftnPickUpObject = ftnCloseGripper(True)

                    ' Tilt detection is off only for the 6-unit reverse and is restored right
                    ' after it.
                    boolTiltDetectEnable = False


                    ' A negative distance drives the bot backward.
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
                    boolTiltDetectEnable = boolTiltDetectEnableSave

                    ' A last close confirms the object is still held after reversing.
                    If ftnPickUpObject = True Then
                        ftnPickUpObject = ftnCloseGripper(True)
                    End If
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnPickUpObject :  " & ex.ToString)
            ftnPickUpObject = False
            ' The error path also re-enables collision detection, which ftnForwardToObject may
            ' have switched off near the bot.
            boolCollisionDetectionEnable = True
            boolTiltDetectEnable = boolTiltDetectEnableSave
        End Try
    End Function


    Function ftnPull(ByRef tpcObject As typePointCoordinate, intObjectNumber As Integer, boolLocated As Boolean) As Boolean
        Dim boolTiltDetectEnableSave As Boolean = boolTiltDetectEnable

        Try

            ftnPull = False

            If boolStop = False And boolShutDown = False Then
                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  ===================== ftnPull:  object at " & tpcObject.X & ",  " & tpcObject.Y & ",  " & tpcObject.Z)
                End If

                tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, True, 75) 'move bot arm to location of object slowly

                ftnPull = tpcObject.Z - intShoulderBaseZ_mm < intArmLength_mm - constGoalPosition

                If ftnPull = True Then
                    ftnPull = ftnGraspObject(tpcObject, intObjectNumber)
                End If

                ' Stop and shutdown are checked again before the bot reverses with the object.
                If ftnPull = True And boolStop = False And boolShutDown = False Then

                    ftnPull = ftnCloseGripper(True) ' grip object more tightly

                    If boolDebugArm Then
                        frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Move back")
                    End If

                    ' Velocity and acceleration are multiplied by 1.75 for the pull and divided
                    ' back afterward, so 20 cm/s becomes 35 and returns to 20.
                    ' subRecalculateVariables runs after each change so that derived settings
                    ' follow.
                    sngBotLinearVelocity_cmps = sngBotLinearVelocity_cmps * 1.75
                    sngBotLinearAcceleration_cmps2 = sngBotLinearAcceleration_cmps2 * 1.75
                    subRecalculateVariables()

                    boolTiltDetectEnable = False


                    ' Backs up by 4, in inches, the same unit ftnForwardToObject gets by dividing
                    ' millimetres by 25.4.
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, -4)

                    boolTiltDetectEnable = boolTiltDetectEnableSave


                    sngBotLinearVelocity_cmps = sngBotLinearVelocity_cmps / 1.75
                    sngBotLinearAcceleration_cmps2 = sngBotLinearAcceleration_cmps2 / 1.75
                    subRecalculateVariables()


                    If ftnPull = True Then
                        ' Success needs the gripper to still close on the object after backing up;
                        ' simulated movement forces success.
                        ftnPull = ftnCloseGripper(True) Or boolSimulatedMovement
                    End If

                    ' The object is released wherever the pull left it, whether or not the last
                    ' close succeeded.
                    subOpenGripper(True)

                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnPull :  " & ex.ToString)
            ftnPull = False
            boolTiltDetectEnable = boolTiltDetectEnableSave
            boolCollisionDetectionEnable = True
        End Try
    End Function


    Function ftnDistanceToPickUpPoint_mm(tpcObject As typePointCoordinate, intObjectNumber As Integer) As Single
        Dim intObjectRelativeHeight_mm As Integer

        ' Height of the grip point above the shoulder: object Z plus the grip Z offset, minus
        ' shoulder-base Z, plus 24.3, rounded by CInt.
        intObjectRelativeHeight_mm = CInt(tpcObject.Z + taoObjectArray(intObjectNumber).intGripOffsetZ_mm - tjcJointCoordinates.tpcShoulderBase.Z + 24.3)

        ' The arm's horizontal reach at that height is sqrt(L²−h²). Pick-up Y is that reach minus
        ' 50, minus the grip Y offset, plus shoulder-base Y. With L=300, h=100, offset 20 and base
        ' 50, that is 282.84−50−20+50 = 262.84, so an object at Y=400 gives 137.16 mm. A positive
        ' result means the bot must advance. If |h| exceeds L, Math.Sqrt returns NaN, and so does
        ' the result.
        ftnDistanceToPickUpPoint_mm = tpcObject.Y - (Math.Sqrt(intArmLength_mm ^ 2 - intObjectRelativeHeight_mm ^ 2) - 50 - taoObjectArray(intObjectNumber).intGripOffsetY_mm + intShoulderBaseY_mm)

        ' Logs on every call, regardless of boolDebugArm.
        frmDebug.subWriteLogs(" ftnDistanceToPickUpPoint_mm =  " & ftnDistanceToPickUpPoint_mm & ", intObjectRelativeHeight_mm = " & intObjectRelativeHeight_mm & ",  intArmLength_mm = " & intArmLength_mm & ", object = " & taoObjectArray(intObjectNumber).strName & ", intShoulderBaseY_mm = " & intShoulderBaseY_mm & ", intGripOffsetY_mm = " & taoObjectArray(intObjectNumber).intGripOffsetY_mm & ", tpcObject.Y = " & tpcObject.Y)
    End Function


    Function ftnGraspObject(tpcObject As typePointCoordinate, intObjectNumber As Integer) As Boolean


        Try
            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnGraspObject :  tpcObject(x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)

            ' Passing the literal True as ByRef boolLocated means the reset inside is discarded.
            ' tpcObject is updated locally through the ByRef call, so every later target uses the
            ' re-located coordinates.
            tbpBotPose = ftnForwardToObject(tbpBotPose, tpcObject, intObjectNumber, True)
            Dim tpcObjectEnd As typePointCoordinate


            tpcObjectEnd = tpcObject
            ' Shifts the aim sideways by the object's grip X offset.
            tpcObjectEnd.X = tpcObjectEnd.X + taoObjectArray(intObjectNumber).intGripOffsetX_mm

            ' Turns toward the offset point without re-locating.
            tbpBotPose = ftnTurnToObject(tbpBotPose, tpcObjectEnd, intObjectNumber, False, False)

            ' The staging point stays at least 100 mm short of the object. For Y=300 and offset
            ' −20, the stages go to 180, then 235, then 280. For offset 30 they go to 200, then
            ' 285, then 330.
            If taoObjectArray(intObjectNumber).intGripOffsetY_mm > 0 Then
                tpcObjectEnd.Y = tpcObject.Y - 100
            Else
                tpcObjectEnd.Y = tpcObject.Y + taoObjectArray(intObjectNumber).intGripOffsetY_mm - 100
            End If

            ' The gripper height uses 80% of the grip Z offset, rounded.
            tpcObjectEnd.Z = CInt(tpcObject.Z + taoObjectArray(intObjectNumber).intGripOffsetZ_mm * 0.8)

            strStatusDriving = "move vertically,back & orient"
            ftnGraspObject = ftnPlaceGripperAtPoint(tpcObjectEnd, taoObjectArray(intObjectNumber).intRotation, False, tpcObject)

            ' Each approach stage runs only if the previous placement succeeded.
            If ftnGraspObject = True Then
                tpcObjectEnd.Y = tpcObject.Y + taoObjectArray(intObjectNumber).intGripOffsetY_mm - 45

                strStatusDriving = "move closer"
                ftnGraspObject = ftnPlaceGripperAtPoint(tpcObjectEnd, taoObjectArray(intObjectNumber).intRotation, False, tpcObject)
            End If

            If ftnGraspObject = True Then
                tpcObjectEnd.Y = tpcObject.Y + taoObjectArray(intObjectNumber).intGripOffsetY_mm
                strStatusDriving = "move around object"
                ftnGraspObject = ftnPlaceGripperAtPoint(tpcObjectEnd, taoObjectArray(intObjectNumber).intRotation, False, tpcObject)
            End If


            If ftnGraspObject = True Then
                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnGraspObject:   grasp object")
                End If
                If ftnGraspObject = True Then
                    ftnGraspObject = ftnCloseGripper(True)
                End If

                ' Load reduction runs between the first close and the two confirming closes,
                ' whatever the first close returned.
                subReduceLoad(4000, True)
                If ftnGraspObject = True Then
                    ftnGraspObject = ftnCloseGripper(True)
                End If
                If ftnGraspObject = True Then
                    ftnGraspObject = ftnCloseGripper(True)
                End If
            End If

            ' On failure the arm is homed and the fail phrase is spoken here, before the caller's
            ' own failure handling runs.
            If ftnGraspObject = False Then
                frmDebug.subWriteLogs(" ftnGraspObject :  FAIL ")

                strStatusDriving = " Grasp Fail "
                subHome(True)
                subSpeak("play phrase fail")
            Else
                strStatusDriving = " Grasp Complete "
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnGraspObject :  " & ex.ToString)
            ftnGraspObject = False
        End Try

    End Function

    'ftnPointAndLocate
    'move bot arm to location of object
    'reduce speed for precision movement until object is in close 
    Function ftnPointAndLocate(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObject As typePointCoordinate, intObjectNumber As Integer, ByRef boolLocated As Boolean, ByRef boolPerformSanityCheck As Boolean, ByRef intDistance_mm As Integer) As typePointCoordinate

        ' Every parameter is ByRef, and callers pass literals for the last two, so only
        ' tbpEstimatedPose, tpcObject and boolLocated ever flow back.
        Try
            ' The input coordinates are returned when stopped, shut down or on an exception.
            ftnPointAndLocate = tpcObject

            If boolStop = False And boolShutDown = False Then

                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ##############################   ftnPointAndLocate (START) :  tpcObject(x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
                End If

                ' 999 acts as the far setting; any smaller distance is logged as close.
                If intDistance_mm < 999 Then ' Object is close
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ###########>>>>>>>>>>   ftnPointAndLocate  :  Close ")
                End If

                'ftnAimCameraAtPoint
                'move camera to point object
                If boolLocated = False And boolSimulatedMovement = False Then
                    ' The distance is also passed to the camera aim.
                    ftnAimCameraAtPoint(tpcObject, intDistance_mm)

                    'ftnVisuallyLocateObjectCoordinate
                    'check the location of the object
                    tpcObject = ftnVisuallyLocateObjectCoordinate(tbpEstimatedPose, tpcObject, intObjectNumber, boolLocated, boolPerformSanityCheck)

                    ' The latest visual fix is kept in the shared tpcPointLocate, which is zeroed
                    ' when no new look is taken (already located, or simulated).
                    tpcPointLocate = tpcObject

                Else
                    tpcPointLocate = ftnConvertToTPC(0, 0, 0)
                End If


                If boolDebugArm Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ===============ftnPointAndLocate:  tpcCamera (YZ) = " & tjcJointCoordinates.tpcCamera.Y & ", " & tjcJointCoordinates.tpcCamera.Z)

                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ##############################  ftnPointAndLocate : (pre Turn) (x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
                End If

                ' The turn always runs, and its pose is written back through ByRef, so a caller
                ' passing tbpBotPose sees the updated pose.
                tbpEstimatedPose = ftnTurnToObject(tbpEstimatedPose, tpcObject, intObjectNumber, boolLocated, True)

                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ##############################  ftnPointAndLocate : (END) (x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)

                ftnPointAndLocate = tpcObject

            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnPointAndLocate :  " & ex.ToString)
        End Try
    End Function


    Function ftnForwardToObject(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObject As typePointCoordinate, intObjectNumber As Integer, ByRef boolLocated As Boolean) As typeBotPose

        Dim sngObjectDistanceToPickUpPoint As Single

        Try

            ftnForwardToObject = tbpEstimatedPose

            frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ======================  ftnForwardToObject Start:  object (x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)

            ' In millimetres; positive when the object lies beyond the pick-up point.
            sngObjectDistanceToPickUpPoint = ftnDistanceToPickUpPoint_mm(tpcObject, intObjectNumber)

            ' Within 25 mm nothing moves and the pose is returned unchanged.
            If Math.Abs(sngObjectDistanceToPickUpPoint) > 25 Then

                ' If the gripper end would pass the object after advancing, with a 50 mm margin,
                ' the arm is moved aside first.
                If tjcJointCoordinates.tpcGripperEnd.Y + sngObjectDistanceToPickUpPoint + 50 > tpcObject.Y Then
                    subMoveGripperOutOfWay()
                End If


                frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  ftnForwardToObject:   ======================== Move closer to object " & sngObjectDistanceToPickUpPoint / 25.4)

                ' Shifts the object coordinate by the drive distance so it stays relative to the
                ' bot after moving.
                tpcObject.Y = CInt(tpcObject.Y - sngObjectDistanceToPickUpPoint)


                ' With a 6-inch radius the limit is 152.4+20 = 172.4 mm; a closer target turns off
                ' collision detection, which this function does not turn back on.
                If tpcObject.Y < sngBotRadius_i * 25.4 + 20 Then
                    boolCollisionDetectionEnable = False
                End If

                ' Converts millimetres to inches for the drive.
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, sngObjectDistanceToPickUpPoint / 25.4)

                ' Forces a fresh visual fix, and resets the caller's flag too.
                boolLocated = False

                tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False, 999)

                ftnForwardToObject = tbpBotPose

                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnForwardToObject: at object (x,y,z) " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnForwardToObject :  " & ex.ToString)
        End Try

    End Function

End Class
