Option Explicit On
Imports System.Math
Imports System.Runtime.InteropServices

Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    '   ***   SUBROUTINES, FUNCTIONS, and Classes in This Module  ***
    '   subWait_ForArmToStopMoving(at bottom of module)
    '   ftnCloseGripper (bottom of module)
    '   subOpenGripper (at bottom of module)
    '   ftnPositionToDegree (at bottom of module)
    '   ftnDegreeToPosition (at bottom of module)
    '   ftnJointAngleVerify (at bottom of module)
    '   ftnGripperGraspingObject (at bottom of module)
    '   ftnGripperAngle (at bottom of module)
    '   ftnGripperIsOpen (at bottom of module)
    '   ftnPointFromPoint (at bottom of module)
    '   ftnDistanceBetweenPoints_mm (at bottom of module)
    '   ftnPointsAreSame (at bottom of module)
    '   ftnConvertPointToMapCoordinate (at bottom of module)
    '   ftnConvertLocationToPointCoordinate(at bottom of module)
    '   ftnConvertToTPC (at bottom of module)
    '   subSetTorqueLimit (at bottom of module)
    '   subReduceLoad (at bottom of module)
    '   subPutDown (at bottom of module)
    '   subDeliverObjectToDestination (at bottom of module)

    '*************************************************************************  Variables and Constants *************************************************************

    ' Specific DynamixelMX-64 servo motor commands

    '   ***  EEPROM AREA  ***

    '   ***  RAM AREA  ***

    '******************************************************************************************************************************************************************

#Region " WAIT FOR ARM TO STOP MOVING "
    ''' <summary>
    ''' When boolGetAccess is True, arm access is taken and released here; callers already holding
    ''' access pass False.
    ''' </summary>
    Public Sub subWait_ForArmToStopMoving(ByRef boolGetAccess As Boolean)
        ' Description:  dynamixels report .IsMoving=false when they are not moving to target angle ..... or they were told not to move
        ' called by: ftnArmOK, ftnDigitalRead, subNudgeServoAngle, subReduceLoad, subSendMoveAngle, ftnMoveArmToDestination,
        Try
            If boolArmConnected And (modPublicDeclarations.boolSimulatedMovement = False) Then
                If boolGetAccess Then subGetArmAccess("subWait_ForArmToStopMoving")
                Dim dtCoolTimer As Date = Now.AddMilliseconds(10000)
                ' Polls the servos at IDs 2 to 7 until none reports moving. The loop gives up
                ' after 10 seconds, or on shutdown or disconnect, so callers cannot assume the arm
                ' is at rest.
                Do While Now < dtCoolTimer And modPublicDeclarations.boolShutDown = False And boolArmConnected And (UnSafeNativeMethods.dxl_read_word(2 + 1, constMoving) = 1 Or
                                                                                                                   UnSafeNativeMethods.dxl_read_word(1 + 1, constMoving) = 1 Or
                                                                                                                   UnSafeNativeMethods.dxl_read_word(6 + 1, constMoving) = 1 Or
                                                                                                                   UnSafeNativeMethods.dxl_read_word(5 + 1, constMoving) = 1 Or
                                                                                                                   UnSafeNativeMethods.dxl_read_word(4 + 1, constMoving) = 1 Or
                                                                                                                   UnSafeNativeMethods.dxl_read_word(3 + 1, constMoving) = 1)
                Loop
                ' Refreshes the shared angle and coordinate caches from the servos after motion
                ' ends. Other code reads these instead of querying the hardware.
                taaArmAngles = ftnGetArmAngles(False)
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
                If boolGetAccess Then subReleaseArmAccess()
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subWait_ForArmToStopMoving :  " & exError.ToString)     ' general error messages 
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Sub

#End Region

#Region "CLOSE OPEN GRIPPER"
    Public Function ftnCloseGripper(ByVal boolGetAccess As Boolean) As Boolean
        ' Description:  set gripper to close tightly at sngGripperClosedAngle = taaArmAngles.sngGripperClosing
        ' Called By:  ftnArmOK, subApproachGoal, ftnArmOK, subPutDownObjectInFrontOfRobot,
        '             ftnArmOK, ftnDeliverObjectAtTargetInOpenField
        '  Calls: subGetArmAccess, ftnGetArmAngles, subSendMoveAngle, subReleaseArmAccess, subWait_ForArmToStopMoving
        Dim boolSuccessGripperGrasp As Boolean

        Try
            If Me.InvokeRequired Then
                frmDebug.subWriteLogs(" ftnCloseGripper:  INVOKE ")
                Dim delCloseGripper As New Func(Of Boolean, Boolean)(AddressOf ftnCloseGripper)
                boolSuccessGripperGrasp = CBool(Me.Invoke(delCloseGripper, boolGetAccess))
            Else
                ' When stopped, exits before anything moves and returns False.
                If modPublicDeclarations.boolStop Then Exit Function
                If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Close Gripper")
                ' Without real hardware, or on shutdown, the close is only timed at 500 ms and
                ' always reported as a successful grasp.
                If boolSimulatedMovement Or (Not boolArmConnected) Or boolShutDown Then
                    subWait_ms(500)
                    taaArmAngles.sngGripperOpening = sngGripperClosedAngle
                    boolSuccessGripperGrasp = True
                Else
                    strStatusDriving = "Close Gripper"
                    ftnSetGripperAngle(sngGripperClosedAngle, True, boolGetAccess)
                    ' The gripper must have stopped before its position is read back.
                    subWait_ForArmToStopMoving(boolGetAccess)
                    If boolGetAccess Then subGetArmAccess("ftnCloseGripper")
                    ' Writing the present position back as the goal makes the gripper hold where
                    ' the jaws stopped on the object, instead of driving on toward the closed
                    ' angle.
                    If boolSimulatedMovement = False Then UnSafeNativeMethods.dxl_write_word(7, constGoalPosition, UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))
                    If boolGetAccess Then subReleaseArmAccess()
                    boolSuccessGripperGrasp = ftnGripperGraspingObject(boolGetAccess)
                    If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Close Gripper " &
                                                               boolSuccessGripperGrasp & " " & UnSafeNativeMethods.dxl_read_word(7, constPresentPosition) & " " & sngGripperClosedAngle)
                End If
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnCloseGripper :  " & exError.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try
        Return boolSuccessGripperGrasp
    End Function

#End Region

#Region " OPEN GRIPPER "
    Public Sub subOpenGripper(ByVal boolGetAccess As Boolean)
        ' Description:  set gripper servo to sngGripperOpenAngle = taaArmAngles.sngGripperOpening
        ' Called by:  ftnArmOK, ftnArmOK, ftnArmOK, ftnArmOK, ftnArmOK, subDeliverObjectToDestination, ftnDeliverObjectToDestination, subPutDown, 
        Try
            If Me.InvokeRequired Then
                frmDebug.subWriteLogs(" subOpenGripper:  INVOKE ")
                Dim delCloseGripper As New DelegateCloseGripper(AddressOf subOpenGripper)
                Me.Invoke(delCloseGripper, boolGetAccess)
            Else
                If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Open Gripper")
                If modPublicDeclarations.boolStop = False Then
                    If boolSimulatedMovement Or (Not boolArmConnected) Or boolShutDown Then
                        subWait_ms(500)
                        taaArmAngles.sngGripperOpening = sngGripperOpenAngle
                    Else
                        strStatusDriving = "Open Gripper"
                        If boolGetAccess Then subGetArmAccess("subOpenGripper")
                        ' Access is already held here, so the nested calls pass False.
                        ftnSetGripperAngle(sngGripperOpenAngle, True, False)
                        subWait_ForArmToStopMoving(False)
                        If boolGetAccess Then subReleaseArmAccess()
                    End If
                End If
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subOpenGripper :  " & exError.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Sub

#End Region

#Region "POSITION TO DEGREE"
    ''' <summary>
    ''' Maps 0 to 1024 onto 300 degrees centred at 0. Example: 512 gives 0 degrees, 853 gives about
    ''' 99.9 degrees.
    ''' </summary>
    Public Function ftnPositionToDegree(ByVal intPosition As Short) As Single
        ' Description:  Convert presentPosition to degree
        '  Called by: ftnForwardKinematicsCoordinates:2
        Return ftnConvertTo180(CSng(intPosition * 300 / 1024 - 150))        ' equation for dynamixel servo motor
    End Function

#End Region

#Region "DEGREE TO POSITION"
    ''' <summary>
    ''' Inverse of ftnPositionToDegree. Example: 90 degrees gives 240 / 300 * 1024 = 819.2, which
    ''' CShort rounds to 819.
    ''' </summary>
    Public Function ftnDegreeToPosition(ByVal sngDegree As Single) As Short
        ' Description:  Convert degree to presentPosition
        '  Called by: ftnForwardKinematicsCoordinates:2
        Return CShort((ftnConvertTo180(sngDegree) + 150) / 300 * 1024)
    End Function

#End Region

#Region " JOINT ANGLE ARE WITHIN RESTRAINTS "
    Public Function ftnJointAngleVerify(ByVal sngAngle As Single) As Single
        ' Description: Returns dynamixel servo angle set within limits of angle
        ' Called by: ftnSetShoulderAngle, subSendMoveAngle, ftnSetWristVerticalAngle, ftnAdjustedAngle: 2
        Try
            ' Clamps to plus or minus 115 degrees, so 130 becomes 115. If an exception occurs, the
            ' function returns 0.
            sngAngle = ftnConvertTo180(sngAngle)
            sngAngle = Max(sngAngle, -115.0F)
            Return Min(sngAngle, 115.0F)
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnJointAngleVerify :  " & exError.ToString)
        End Try
    End Function

#End Region

#Region " GRIPPER GRASPING OBJECT "
    Public Function ftnGripperGraspingObject(ByRef boolGetAccess As Boolean) As Boolean
        ' Description:  returns true if the gripper is not at fully closed and not at open angle
        ' Called by:  ftnDeliverObjectToDestination, subDeliverObjectToDestination, ftnArmOK, ftnArmOK, ftnCupGrasped, ftnDriveTowardGoal, 
        '             ftnArmOK, ftnArmOK, ftnCloseGripper, ftnPullBotFwdWithGrasp, ftnArmOK, ftnDeliverObjectAtTargetInOpenField
        ' Calls  ftnGripperAngle: 2
        Dim sngGripperAngle As Single
        Dim boolGraspingObject As Boolean
        Try
            sngGripperAngle = ftnGripperAngle(boolGetAccess)
            ' Grasping means the jaws stopped more than 8 degrees short of both limits, which
            ' requires the open angle to be below the closed angle. For example, open -40 and
            ' closed 20 count as grasping only for angles between -32 and 12. In simulation, being
            ' within 10 degrees of closed counts as grasping.
            boolGraspingObject = ((sngGripperAngle < sngGripperClosedAngle - 8) And (sngGripperAngle > sngGripperOpenAngle + 8)) Or ((boolSimulatedMovement) And (Abs(sngGripperAngle - sngGripperClosedAngle) < 10))
            If True Or (boolDebugArm And (Not boolGraspingObject)) Then
                frmDebug.subWriteLogs(" ftnGripperGraspingObject :  " & boolGraspingObject &
                ": sngGripperAngle = " & sngGripperAngle & ": sngGripperClosedAngle = " & sngGripperClosedAngle & ": sngGripperOpenAngle = " & sngGripperOpenAngle)
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnGripperGraspingObject :  " & exError.ToString)
        End Try
        Return boolGraspingObject
    End Function

#End Region

#Region " GRIPPER ANGLE "
    Public Function ftnGripperAngle(ByRef boolGetAccess As Boolean) As Single
        ' Description:  return gripper angle including jaw depth for finger length beyond servo motor
        ' Called by: ftnGripperGraspingObject
        Try
            If boolSimulatedMovement Then
                ' In simulation the gripper angle is the cached value set by the close and open
                ' routines.
                Return taaArmAngles.sngGripperOpening
            Else
                ' circumstantial evidence suggests there is a problem with ftnPositionToDegree reading gripper parameters.  Maybe need to cycle arm power?
                Dim intAttempts As Integer = 0
                If boolGetAccess Then subGetArmAccess("ftnGripperAngle")
                ftnGripperAngle = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))
                ' A reading more than 8 degrees outside the open to closed range is treated as
                ' bad. The servos are re-initialized and re-read up to three times, 500 ms apart,
                ' and the last reading is returned even if it is still out of range.
                Do While (ftnGripperAngle > sngGripperClosedAngle + 8 Or ftnGripperAngle < sngGripperOpenAngle - 8) And intAttempts < 3 And boolStop = False
                    subReleaseArmAccess()
                    intAttempts = intAttempts + 1
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " : " & intAttempts & " ftnGripperGraspingObject : invalid sngGripperAngle " & ftnGripperAngle)
                    subWait_ms(500)
                    subInitializeDynamixels(True)
                    subGetArmAccess("ftnGripperGraspingObject")
                    ftnGripperAngle = ftnPositionToDegree(UnSafeNativeMethods.dxl_read_word(7, constPresentPosition))
                Loop
                If boolGetAccess Then subReleaseArmAccess()
            End If

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnGripperAngle :  " & exError.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Function

#End Region

#Region " GRIPPER FULLY OPEN "
    Public Function ftnGripperIsOpen(ByRef boolGetAccess As Boolean) As Boolean
        ' Description:  returns true if the gripper servo open angle - gripper angle is less than 10 degrees
        '  Called by: subOpenFridge, subCloseFridge
        '  Calls: ftnGripperAngle
        Try
            ' Always passes True, so this read takes arm access itself whatever the caller passed.
            Dim sngGripperAngle As Single = ftnGripperAngle(True)
            ' Counts as open within 10 degrees either side of the open angle.
            ftnGripperIsOpen = (Abs(sngGripperOpenAngle - sngGripperAngle) < 10)
            If boolDebugArm Then frmDebug.subWriteLogs(" ftnGripperIsOpen :  " & ftnGripperIsOpen & ": sngGripperAngle = " & sngGripperAngle &
             ": sngGripperClosedAngle = " & sngGripperClosedAngle & ": sngGripperOpenAngle = " & sngGripperOpenAngle)
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnGripperIsOpen :  " & exError.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Function

#End Region

#Region " FIND NEW POINT AT ANGLE FROM GIVEN SOURCE "
    Public Function ftnPointFromPoint(ByVal tpcOrigin As typePointCoordinate, ByVal sngDistance_mm As Single, ByVal sngAngleYZ As Single, ByVal sngAngleYX As Single) As typePointCoordinate
        ' Find new point at angle
        ' Called by ftnArmInReach, ftnArmOK
        Try
            ' 0.017453 converts degrees to radians. Example: distance 100 with YZ 0 and YX 30
            ' moves Y by 86.6 and X by 50, leaving Z unchanged.
            Dim sngX As Single = sngDistance_mm * Cos(sngAngleYZ * 0.017453) * Cos(sngAngleYX * 0.017453)
            ftnPointFromPoint.Y = (tpcOrigin.Y + sngX)
            ftnPointFromPoint.X = (tpcOrigin.X + sngDistance_mm * Sin(sngAngleYX * 0.017453))
            ftnPointFromPoint.Z = (tpcOrigin.Z + sngDistance_mm * Sin(sngAngleYZ * 0.017453) * Cos(sngAngleYX * 0.017453))
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPointFromPoint :  " & exError.ToString)
        End Try
    End Function
#End Region

#Region " DISTANCE BETWEEN TWO POINTS "
    Public Function ftnDistanceBetweenPoints_mm(ByVal tpcCoordinate1 As typePointCoordinate, ByVal tpcCoordinate2 As typePointCoordinate) As Single
        Try
            ' Straight-line distance in 3D. Example: (0,0,0) to (30,40,0) is 50.
            ftnDistanceBetweenPoints_mm =
                Sqrt((tpcCoordinate2.X - tpcCoordinate1.X) ^ 2 + (tpcCoordinate2.Y - tpcCoordinate1.Y) ^ 2 + (tpcCoordinate2.Z - tpcCoordinate1.Z) ^ 2)
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDistanceBetweenPoints_mm :  " & exError.ToString)
        End Try
    End Function
#End Region

#Region " POINT COORDINATES ARE THE SAME "
    Public Function ftnPointsAreSame(ByVal tpcCoordinate1 As typePointCoordinate, ByVal tpcCoordinate2 As typePointCoordinate) As Boolean
        On Error Resume Next
        ' True only when all three coordinates are exactly equal.
        Return ((Not tpcCoordinate2.X = tpcCoordinate1.X) Or (Not tpcCoordinate2.Y = tpcCoordinate1.Y) Or (Not tpcCoordinate2.Z = tpcCoordinate1.Z)) = False
    End Function

#End Region

#Region " CONVERT POINT TO MAP COORDINATE "   ' detectedLocation relative to SLAM
    Public Function ftnConvertPointToMapCoordinate(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObjectCoordinate As typePointCoordinate) As typeMapCoordinate
        ' Description:  Find the physical location of an object assuming it is on a flat table
        ' Called by ftnFindClosestObject, ftnMarkObject, ftnMarkObject, ftnPredictedPerimeter, ftnMarkObject
        Try
            Dim sngAngle As Single
            ' Only X and Y are used, since the object is assumed to be on a flat table. The value
            ' is converted from mm to cm to inches, so Y 254 and X 0 give 25.4 cm, which is 10
            ' inches.
            Dim sngDistance_in As Single = ftnCmToInches(CSng(Sqrt(tpcObjectCoordinate.X ^ 2 + tpcObjectCoordinate.Y ^ 2) / 10))           ' inches from mm / 10 mm/cm
            ' Y of zero would divide by zero in Atan, so the angle is set to 90 directly.
            If tpcObjectCoordinate.Y = 0 Then
                sngAngle = 90
            Else
                ' 57.29578 converts radians to degrees.
                sngAngle = CSng(Atan(tpcObjectCoordinate.X / tpcObjectCoordinate.Y) * 57.29578)
            End If

            Return ftnLocationFromEstimatedPose(tbpEstimatedPose, -sngAngle, sngDistance_in)
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnConvertPointToMapCoordinate :  " & exError.ToString)
        End Try
    End Function

#End Region

#Region " CONVERT LOCATION TO POINT COORDINATE "
    Public Function ftnConvertLocationToPointCoordinate(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcObjectLocation As typeMapCoordinate, ByRef intObjectHeight_mm As Integer) As typePointCoordinate
        ' Description:  detectedLocation relative to SLAM.  Find the point coordinate of an object knowing its location assuming it is on a flat table.  
        '   Also, get relative angle to object from map location .... assume SLAM is at start 0 degree
        ' Called by subNearbyMapping, ftnDriveTowardGoal, ftnDeliverObjectAtPoint
        Try
            With ftnConvertLocationToPointCoordinate
                ' Assumes the object lies dead ahead, so the whole map distance goes into Y.
                ' Example: 10 inches gives 254 mm.
                .X = 0                                                      ' object in line with centerline of bot
                .Y = (ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tmcObjectLocation) * 25.4)    ' distance between points in inches * mm/inch 
                '                               ftnDistanceBetweenLocations_i returns inches
                .Z = intObjectHeight_mm
            End With
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnConvertLocationToPointCoordinate :  " & exError.ToString)
        End Try
    End Function

#End Region

#Region "CONVERT TO TPC"
    Public Function ftnConvertToTPC(ByVal intX As Integer, ByVal intY As Integer, ByVal intZ As Integer) As typePointCoordinate
        ' Convert to tpc
        Try
            With ftnConvertToTPC
                .X = intX
                .Y = intY
                .Z = intZ
            End With
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnConvertToTPC :  " & exError.ToString)
        End Try
    End Function
#End Region

#Region " SET TORQUE LIMIT "
    Public Sub subSetTorqueLimit(ByRef intTorqueLimit As Integer)
        ' Does nothing while stopped, disabled, disconnected or shutting down.
        If boolStop Or boolEnableArm = False Or boolArmConnected = False Or boolShutDown Then Exit Sub
        subGetArmAccess("subSetTorqueLimit")
        ' The broadcast ID sets the torque limit on every servo, the gripper included. The valid
        ' range is 0 to 1023.
        UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, intTorqueLimit)
        subReleaseArmAccess()
    End Sub


#End Region

#Region " REDUCE LOAD "
    ' Description:  set current angle as goal position to reduce servo load.
    ' Called By  ftnDriveToAndGetObject, ftnActivatePumps, ftnDeliverObjectToDestination, ftnArmOK, ftnApproachCup, subTestPickup, ftnArmOK, subApproachGoal, ftnDriveToGoal, 
    '           ftnApproachCup, ftnDeliverObjectToDestination, ftnHealthCheckMobileBase, ftnSetDefaults, ftnDeliverObjectToFridge, ftnDriveToAndPullObject, ftnSettleLostArm
    '  Calls ftnBotStop, subGetArmAccess, subReleaseArmAccess, subWait_ms
    Public Sub subReduceLoad(ByVal intCoolingTime As Integer, ByRef boolGetAccess As Boolean)
        Try
            ' Does nothing unless the arm and cool-down are enabled and real hardware is
            ' connected.
            If boolEnableArm = False Or boolEnableCoolDown = False Or boolArmConnected = False Or boolSimulatedMovement Then Exit Sub
            ' The base is stopped before the arm servos are relaxed.
            ftnBotStop(tbpBotPose, intPowerStopped / 3)
            If boolGetAccess Then subGetArmAccess("subReduceLoad")
            Dim intMotor As Integer                             ' servo motor number
            For intMotor = 1 To 8
                ' Servo 7 is the gripper and is skipped, so its existing goal is left unchanged.
                ' Servos 1 and 8 are relaxed only when the four-servo shoulder is enabled.
                If (Not intMotor = 7) And (boolEnable4ServoShoulder Or ((Not intMotor = 1) And (Not intMotor = 8))) Then
                    ' Setting each goal to its present position stops the servo from pushing
                    ' toward a goal it has not reached. This is what lowers the load while
                    ' cooling.
                    UnSafeNativeMethods.dxl_write_word(intMotor, constGoalPosition, UnSafeNativeMethods.dxl_read_word(intMotor, constPresentPosition))
                End If
            Next
            If boolGetAccess Then subReleaseArmAccess()
            strStatusDriving = " Cool Down "                   ' while arm dynamixel movements are minimized
            ' When a stop is requested, the wait is cut to 1000 ms instead of the full cooling
            ' time.
            If boolStop = False Then
                subWait_ms(intCoolingTime)
            Else
                subWait_ms(1000)
            End If
            strStatusDriving = ""
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subReduceLoad :  " & exError.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Sub

#End Region

#Region " PUT DOWN OBJECT "
    Public Sub subPutDown(ByVal intHeight_mm As Integer)
        ' Description:  put arm in down position while holding object
        ' Called by Me: ftnDeliverObjectToDestination, subPutDownObjectInFrontOfRobot, ftnApproachCup, subDeliverObjectToDestination, ftnDriveToAndPullObject
        '  Calls: ftnPlaceGripperAtPoint, subHome, subOpenGripper, ftnBotFwdDistance
        Try
            ' Horizontal reach at the given height, less 15 mm. Example: arm 400, shoulder 300,
            ' height 60 gives sqrt(400^2 - 240^2) - 15 = 305 mm. If the height difference exceeds
            ' the arm length the root is NaN and CInt throws, so the catch logs and nothing below
            ' runs.
            Dim intDistanceFromBotCenterline_mm As Integer = CInt(Sqrt(intArmLength_mm ^ 2 - (intShoulderBaseZ_mm - intHeight_mm) ^ 2) - 15)
            ' The gripper is only placed at the point with the four-servo shoulder; otherwise the
            ' arm goes straight to home.
            If boolEnable4ServoShoulder Then ftnPlaceGripperAtPoint(ftnConvertToTPC(0, intDistanceFromBotCenterline_mm, intHeight_mm), 0, False, ftnConvertToTPC(0, intDistanceFromBotCenterline_mm, intHeight_mm))
            subHome(True)
            ' The object is released only after subHome, then the bot backs off.
            subOpenGripper(True)
            tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subPutDown :  " & exError.ToString)
        End Try
    End Sub

#End Region

#Region " DELIVER OBJECT TO DESTINATION "
    Public Sub subDeliverObjectToDestination(ByVal intObjectToOpen As Integer, ByVal intObjectToGet As Integer, ByVal tbpDestination As typeBotPose)
        ' Description:  open the fridge door, find cup, get the cup, close the fridge, deliver the cup to the given destination.
        Dim boolTiltDetectSaveState As Boolean = boolTiltDetectEnable
        Dim boolEnableSaveState As Boolean = boolEnableFaceRecognition
        Try
            ' Called By  ftnMapObject, ftnMapObject, DeliverCoffeeToTargetInOpenField, ftnDeliverObjectToDestination, DeliverObjectFromFridgeToDesk,
            ' Calls  ftnDriveToAndGetObject, subDeliver, subCloseFridge, subArmLoad, ftnDriveToAndOpenFridge, ftnGeneratePathToDestination
            '      ftnGetItemFromFridge, subMapOpenDoor
            boolStop = False
            If Me.InvokeRequired Then
                frmDebug.subWriteLogs(" subDeliverObjectToDestination:  INVOKE ")
                Dim delDeliverToDestination As New DelegateDeliverToDestination(AddressOf subDeliverObjectToDestination)
                Me.Invoke(delDeliverToDestination, intObjectToOpen, intObjectToGet, tbpDestination)
            Else
                boolEnableSaveState = boolEnableFaceRecognition
                ' Face recognition is off for the whole delivery and is restored before the end.
                boolEnableFaceRecognition = False
                ' 999 means there is nothing to open, so the object is fetched from where it lies.
                If intObjectToOpen = 999 Then
                    ' deliver object from given location to designated destination
                    frmObjects.UpDnObject.Value = intObjectToGet
                    Dim boolSuccessFindObject As Boolean = ftnDriveToAndGetObject(intObjectToGet)
                    ' One retry if the first attempt fails.
                    If Not boolSuccessFindObject Then boolSuccessFindObject = ftnDriveToAndGetObject(intObjectToGet)
                    frmTorreRioTop.frmMain.subCloseRcc()
                    If boolSuccessFindObject Then subDeliver(True, intObjectToGet, tbpDestination)
                    boolTiltDetectEnable = boolTiltDetectSaveState
                Else
                    ' deliver object from fridge or cupboard to given destination
                    frmObjects.UpDnObject.Value = intObjectToOpen
                    ' The arm is enabled and loaded on demand, because the fridge or cupboard
                    ' steps need it.
                    If Not boolEnableArm Then
                        boolEnableArm = True                                            ' enable arm control
                        subArmLoad(True)
                    End If
                    If ftnDriveToAndOpenFridge(intObjectToOpen, intObjectToGet) Then
                        subMapOpenDoor(intObjectToOpen, intObjectToGet)
                        frmObjects.UpDnObject.Value = intObjectToGet
                        ' In simulation, getting the item always counts as success.
                        Dim boolSuccessGetItemInFridge As Boolean = ftnGetItemFromFridge(intObjectToOpen, intObjectToGet) Or boolSimulatedMovement
                        frmTorreRioTop.frmMain.subCloseRcc()

                        Dim intBotToDestinationPathSteps As Integer                                            ' path distance
                        ' Each call rebuilds intPathArray, so the step count to the destination
                        ' must be read before the second call overwrites it.
                        ftnGeneratePathToDestination(tbpDestination.Location, tbpBotPose.Location)                                              ' generate pathArray(,)
                        intBotToDestinationPathSteps = intPathArray(tbpBotPose.Location.X, tbpBotPose.Location.Y)
                        Dim intFridgeClosedToPointSteps As Integer
                        ftnGeneratePathToDestination(ftnFridgeClosePrePose(intObjectToOpen, intObjectToGet).Location, tbpBotPose.Location)        ' generate pathArray(,)
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subDeliverObjectToDestination : intPath  PreClose/Delivery = " & intPathArray(tbpBotPose.Location.X,
                                                tbpBotPose.Location.Y) & " / " & intBotToDestinationPathSteps)
                        intFridgeClosedToPointSteps = intPathArray(tbpBotPose.Location.X, tbpBotPose.Location.Y)    ' intPath distance to path around object 

                        ' When reaching the fridge close pose from here takes more steps than
                        ' reaching the destination, the item is delivered first and the door is
                        ' closed afterwards. Otherwise the door is closed first.
                        If intFridgeClosedToPointSteps > intBotToDestinationPathSteps Then     ' if was heavily blocked before the door was open
                            subDeliver(boolSuccessGetItemInFridge, intObjectToGet, tbpDestination)                ' deliver object to target
                            boolTiltDetectEnable = boolTiltDetectSaveState
                            subCloseFridge(intObjectToOpen, intObjectToGet)                  ' close the fridge
                        Else
                            subCloseFridge(intObjectToOpen, intObjectToGet)                  ' close the fridge
                            subDeliver(boolSuccessGetItemInFridge, intObjectToGet, tbpDestination)                ' deliver object to target
                            boolTiltDetectEnable = boolTiltDetectSaveState
                        End If
                    Else
                        frmDebug.subWriteLogs(" subDeliverFridgeToDesk:  ftnDriveToAndPullObject failed")
                        frmTorreRioTop.frmMain.subCloseRcc()
                    End If
                End If
                ' Docks only when the task was not stopped.
                If boolStop = False Then frmDock.subDock()
                boolEnableFaceRecognition = boolEnableSaveState
            End If
            boolStop = True
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDeliverObjectToDestination :  " & exError.ToString)
            boolTiltDetectEnable = boolTiltDetectSaveState
            boolEnableFaceRecognition = boolEnableSaveState
        End Try
    End Sub
#End Region

End Class
