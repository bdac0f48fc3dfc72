' Runs a fridge errand for the robot and sets its arm joints. The robot pulls the fridge door open
' and waits for the scanner to see it swing clear. It then reverses to the item and picks it up,
' delivers it to a spot in front of itself, and shuts the door by reversing into it. Several
' methods find the hinge side the same way, from the sign of ftnTurnAngle from the fridge pose to
' the item. Each move or localize call returns a new tbpBotPose, which the caller writes back to
' the shared variable. The global detection flags are switched off for close manoeuvres and
' restored afterwards.
Option Explicit On
Option Infer Off
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Microsoft.Kinect
Imports System.Math

Partial Public Class frmArm
    Inherits System.Windows.Forms.Form


#Region "  Structures  "

#End Region

#Region "  Declarations  "

#End Region

#Region "  Variables  "
    '*****************************************************************************************************************
    '*  Variables    
    '*****************************************************************************************************************

#End Region

#Region "  Arm Control  "
    '*****************************************************************************************************************
    '*  Arm Control
    '*****************************************************************************************************************


    Public Sub subDeliver(ByRef boolGotFood As Boolean, ByRef intObjectToGet As Integer, ByVal tbpDestination As typeBotPose)
        ' Each stage runs only while boolStop is clear and the item is still held. boolGotFood is
        ' ByRef, so the caller sees a lost grip as False.
        Try
            If Not boolStop And boolGotFood Then
                ' The return value is discarded. The arrival tolerance is one third of the bot
                ' diameter.
                ftnDriveToDestinationTop(tbpBotPose, tbpDestination, True, sngBotDiameter_i / 3, False)
                subHome(False)
                subReduceLoad(2500, True)
                ' Or is not short-circuiting, so ftnCloseGripper is always called to re-grip and
                ' confirm the hold. In simulation the Or with boolSimulatedMovement keeps the flag
                ' True so the delivery stage still runs.
                If boolGotFood Then boolGotFood = ftnCloseGripper(True) Or boolSimulatedMovement
            End If
            If Not boolStop And boolGotFood Then
                ' The same point (0, 350, 100) is passed as the target and as the last argument.
                ' The gripper rotation comes from the stored rotation of the object being fetched.
                ftnPlaceGripperAtPoint(ftnConvertToTPC(0, 350, 100), taoObjectArray(intObjectToGet).intRotation, False, ftnConvertToTPC(0, 350, 100)) '  Place on table in front of bot
                subOpenGripper(True)
                subSpeak("play phrase 'Enjoy'")
                subHome(True)
                subReduceLoad(1500, True)
                ' Tilt detection is switched off here and this method does not restore it. The
                ' negative distance then backs the bot 6 units away from the table.
                boolTiltDetectEnable = False
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -6)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDeliver :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once the door has been pulled and seen open. On success the bot is left 2 units
    ''' further forward.
    ''' </summary>
    Public Function ftnDriveToAndOpenFridge(ByVal intObjectToOpen As Integer, ByVal intObjectToGet As Integer) As Boolean
        '**************************************************************************************
        '*  Drive To Fridge & Open It 
        '*  -----------------------------------
        '*  Outputs: None
        '*  Returns: True =  Door Open
        '**************************************************************************************
        Dim boolIsSuccess As Boolean = False

        ' Allows two attempts. After a success the second pass does nothing because of the
        ' boolIsSuccess test, so the loop never repeats a completed opening.
        For intCount As Integer = 1 To 2
            If Not boolIsSuccess Then
                strStatusDriving = "Open Fridge"
                '==================================================================
                '  Get To Pull Point
                '==================================================================
                boolIsSuccess = ftnDriveToAndPullObject(intObjectToOpen)
                '==================================================================
                '  Open Door
                '==================================================================
                If boolIsSuccess Then
                    ' The door check runs only if the pull succeeded. A failed pull skips straight
                    ' to the log entry.
                    boolIsSuccess = ftnDoorOpen(intObjectToOpen, intObjectToGet)
                End If
                If boolIsSuccess Then
                    ' Pauses 5000 ms after the door is confirmed open, then moves 2 units forward.
                    subReduceLoad(5000, True)
                    tbpBotPose = ftnBotFwdDistance(tbpBotPose, 2)
                Else
                    ' Logs the attempt number. If attempt 2 also fails, the function returns
                    ' False.
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToAndPullObject failed :  " & intCount)
                End If
            End If
        Next

        Return boolIsSuccess
    End Function

    Public Function ftnDoorOpen(ByVal intObjectToOpen As Integer, ByVal intObjectToGet As Integer) As Boolean
        '****************************************************************************
        '*  Start Driving To Object To Open, While Door Is Opening  Wait Till Door Is Open
        '*  -----------------------------------
        '*  Outputs: None
        '*  Returns: Success
        '****************************************************************************
        Try
            ' Defaults to True, so when boolURGConnected is False the door is assumed open with no
            ' check.
            ftnDoorOpen = True
            If boolURGConnected Then
                strStatusDriving = "Check Door Open"
                ' A positive turn angle from the fridge pose (its location and orientation) to the
                ' item location counts as a left hinge. The same test appears in the other fridge
                ' methods.
                Dim boolFridgeHingeOnLeft As Boolean = ftnTurnAngle(ftnConvertToPose(taoObjectArray(intObjectToOpen).tmcLocation, taoObjectArray(intObjectToOpen).intOrientation), taoObjectArray(intObjectToGet).tmcLocation) > 0
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDriveToAndOpenFridge: boolFridgeHingeOnLeft =   " & boolFridgeHingeOnLeft)
                ' The wait is capped at 10 seconds from this point.
                Dim dtmEnd As Date = Now.AddSeconds(10)
                '==================================================================
                '  Wait For Fridge Door To Open
                '==================================================================
                If boolFridgeHingeOnLeft Then
                    ' Polls every 100 ms until ftnObjectAtVector reports something at (75, 34,
                    ' 15), or the deadline passes, or simulation or shutdown is set. The
                    ' right-hinge branch mirrors the first argument to -75.
                    While Not ftnObjectAtVector(75, 34, 15) And Now < dtmEnd And Not boolSimulatedMovement And Not boolShutDown
                        subWait_ms(100)
                    End While
                Else
                    While Not ftnObjectAtVector(-75, 34, 15) And Now < dtmEnd And Not boolSimulatedMovement And Not boolShutDown
                        subWait_ms(100)
                    End While
                End If
                ' Success means the loop ended before the deadline. An early exit through
                ' simulation or shutdown therefore also reports the door as open.
                ftnDoorOpen = Now < dtmEnd
                If ftnDoorOpen Then
                    strStatusDriving = "Door Is Open"
                Else
                    strStatusDriving = "Door Failed To Open"
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDoorOpen: Door Failed To Open   ")
                End If
            End If
        Catch ex As Exception
            ' The result keeps its last assigned value, which is True unless the exception came
            ' after the deadline test.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnDoorOpen :  " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Saves the tilt flag so it can be restored on both the normal path and the exception path.
    ''' </summary>
    Public Function ftnGetItemFromFridge(ByVal intObjectToOpen As Integer, ByVal intObjectToGet As Integer) As Boolean
        '***********************************************************************
        '*  Open Door And Get Object Outside Of Door  
        '***********************************************************************
        Dim boolTiltDetectEnableSave As Boolean = boolTiltDetectEnable
        Try
            ftnGetItemFromFridge = False
            '==================================================================
            '  Prepare To Use Scanner To Locate Object 
            '  TURN TO FACE AWAY FROM FRIDGE,  BOT MUST BE POSITIONED WITH FRIDGE IN FRONT ON LHS OF FRIDGE
            '==================================================================
            Dim boolFridgeHingeOnLeft As Boolean = ftnTurnAngle(ftnConvertToPose(taoObjectArray(intObjectToOpen).tmcLocation, taoObjectArray(intObjectToOpen).intOrientation), taoObjectArray(intObjectToGet).tmcLocation) > 0
            Dim sngTurnTo As Single
            ' Turns 90 degrees away from the current heading, the direction depending on the hinge
            ' side. For example, a heading of 120 with a left hinge turns the bot to 30.
            If boolFridgeHingeOnLeft Then
                sngTurnTo = ftnConvertTo360(tbpBotPose.Orientation - 90)
            Else
                sngTurnTo = ftnConvertTo360(tbpBotPose.Orientation + 90)
            End If
            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, sngTurnTo)
            ' Widens the orientation uncertainty by 20 before localizing, then turns to sngTurnTo
            ' again. This corrects the heading against the new pose estimate.
            tbpBotPose.OrientationUncertainty += 20
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
            tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, sngTurnTo)
            ' Caps the linear speed at 10 for the reverse move, and subRecalculateBotSpeeds
            ' applies the new value.
            sngBotLinearVelocity_cmps = Min(sngBotLinearVelocityMax_cmps, 10)
            subRecalculateBotSpeeds()
            ' Collision and tilt detection are off for the reverse. Collision detection comes back
            ' right after it; tilt detection is restored only at the end.
            boolCollisionDetectionEnable = False
            boolTiltDetectEnable = False
            ' Reverses by exactly the distance between the fridge location and the item location,
            ' so the bot ends up level with the item.
            tbpBotPose = ftnBotFwdDistance(tbpBotPose, -ftnDistanceBetweenLocations_i(taoObjectArray(intObjectToOpen).tmcLocation, taoObjectArray(intObjectToGet).tmcLocation))
            boolCollisionDetectionEnable = True
            tbpBotPose = ftnBotTurnToTarget(tbpBotPose, taoObjectArray(intObjectToGet).tmcLocation)
            ' Makes one retry after a 3000 ms pause if the first locate-and-pick-up fails.
            ftnGetItemFromFridge = ftnLocateAndPickUp(intObjectToGet)
            If Not ftnGetItemFromFridge Then
                subReduceLoad(3000, True)
                ftnGetItemFromFridge = ftnLocateAndPickUp(intObjectToGet)
            End If
            ' Re-closes the gripper on success to secure the item before driving.
            If ftnGetItemFromFridge Then ftnCloseGripper(True)
            ' Sets the speed to the maximum, not to the value it had before the method started.
            sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
            subRecalculateBotSpeeds()
            boolTiltDetectEnable = boolTiltDetectEnableSave
            ' Resets the uncertainty to fixed wide values (20, 20 and 45 degrees) so the next
            ' localization searches broadly after the close-quarters moves.
            tbpBotPose.LocationUncertainty.X = 20
            tbpBotPose.LocationUncertainty.Y = 20
            tbpBotPose.OrientationUncertainty = 45
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
        Catch ex As Exception
            ' The speed and collision settings keep whatever values they had when the exception
            ' was thrown.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnGetItemFromFridge :  " & ex.ToString)
            ftnGetItemFromFridge = False
            boolTiltDetectEnable = boolTiltDetectEnableSave
        End Try
    End Function

    ''' <summary>
    ''' Draws a black line of constCWComplianceMargin pixels on the map. It starts 30 units to the
    ''' side of the fridge pose (on the hinge-dependent side) and runs backwards at 1 unit per
    ''' pixel, drawn at -180 from that pose. The map is then saved and reloaded.
    ''' </summary>
    Public Sub subMapOpenDoor(ByVal intObjectToOpen As Integer, ByVal intObjectToGet As Integer)
        '***********************************************************************
        '*  Draw Scanning Area On Map
        '***********************************************************************
        Try
            Dim tbpFridgeOpen As typeBotPose = ftnConvertToPose(taoObjectArray(intObjectToOpen).tmcLocation, taoObjectArray(intObjectToOpen).intOrientation)
            Dim boolFridgeHingeOnLeft As Boolean = ftnTurnAngle(tbpFridgeOpen, taoObjectArray(intObjectToGet).tmcLocation) > 0
            Dim tbpStart As typeBotPose = tbpFridgeOpen
            If boolFridgeHingeOnLeft Then
                tbpStart.Location = ftnLocationFromEstimatedPose(tbpFridgeOpen, 90, 30)
            Else
                tbpStart.Location = ftnLocationFromEstimatedPose(tbpFridgeOpen, -90, 30)
            End If
            '==================================================================
            '  Draw Scan When Door Is Open
            '==================================================================
            For intCount As Integer = 1 To constCWComplianceMargin
                Dim tmcMap As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpStart, -180, intCount)
                ' SetPixel raises an exception for coordinates outside the bitmap. The catch logs
                ' it, and the map is then neither saved nor reopened.
                bmpMap.SetPixel(tmcMap.X, tmcMap.Y, Color.Black)
            Next intCount
            ' Writes the file to the working directory, and subOpenMap reloads the map from that
            ' same file name.
            bmpMap.Save("OpenDoor_Map.bmp")
            subOpenMap("OpenDoor_Map.bmp")
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subMapOpenDoor :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the pose from which the bot reverses into the open door. From the fridge pose it
    ''' moves 18 units backwards, then 55 units sideways toward the hinge side, and turns 90 degrees
    ''' that way. For a fridge facing 0 with a left hinge, the pose is reached through those two
    ''' offsets and faces 90.
    ''' </summary>
    Public Function ftnFridgeClosePrePose(ByVal intObjectToClose As Integer, ByVal intObjectToGet As Integer) As typeBotPose
        '******************************************************************************************
        '*  Pose From Which To Close The Fridge Door
        '******************************************************************************************
        Dim tbpPrePose As typeBotPose
        Try
            Dim tbpFridgeOpen As typeBotPose = ftnConvertToPose(taoObjectArray(intObjectToClose).tmcLocation, taoObjectArray(intObjectToClose).intOrientation)
            frmDebug.subWritePose(ftnElapsedTimeS() & " ftnFridgeClosePrePose: tbpFridgeOpen ", tbpFridgeOpen)
            Dim boolFridgeHingeOnLeft As Boolean = ftnTurnAngle(tbpFridgeOpen, taoObjectArray(intObjectToGet).tmcLocation) > 0
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnFridgeClosePrePose:  boolFridgeHingeOnLeft = " & boolFridgeHingeOnLeft)
            tbpPrePose = tbpFridgeOpen
            '================================================================
            '  Back Away To Close Door
            '================================================================
            tbpPrePose.Location = ftnLocationFromEstimatedPose(tbpPrePose, 180, 18)
            If boolFridgeHingeOnLeft Then
                tbpPrePose.Location = ftnLocationFromEstimatedPose(tbpPrePose, 90, 55)
                tbpPrePose.Orientation = ftnConvertTo360(tbpPrePose.Orientation + 90)
            Else
                tbpPrePose.Location = ftnLocationFromEstimatedPose(tbpPrePose, -90, 55)
                tbpPrePose.Orientation = ftnConvertTo360(tbpPrePose.Orientation - 90)
            End If
            frmDebug.subWritePose(ftnElapsedTimeS() & " ftnFridgeClosePrePose: ", tbpPrePose)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnFridgeClosePrePose :  " & ex.ToString)
            ' On any exception this returns the current bot pose, so the drive to the pre-pose
            ' becomes a near no-op.
            tbpPrePose = tbpBotPose
        End Try
        Return tbpPrePose
    End Function

    Public Sub subCloseFridge(ByVal intObjectToClose As Integer, ByVal intObjectToGet As Integer)
        ' Saves the tilt flag so it is restored on both the normal path and the exception path.
        Dim boolTiltDetectEnableSaved As Boolean = boolTiltDetectEnable
        Try
            If Not boolStop Then
                ' The bot drives to the pre-pose with a fixed tolerance of 2.25. The result of
                ' that drive call is not checked.
                Dim tbpPrePose As typeBotPose = ftnFridgeClosePrePose(intObjectToClose, intObjectToGet)
                '  Best To Go In To Rear Of  Fridge And Close Gently To Minimize Arm Noise And Commotion
                '==================================================================
                '  Back Away To Close Door
                '==================================================================
                ftnDriveToDestinationTop(tbpBotPose, tbpPrePose, True, 2.25, False)
                subReduceLoad(1500, True)
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                ' Turns to the absolute heading 270 in the map frame, whatever the fridge pose is.
                tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, 270)
                ' Mode and speed settings are saved here and restored by subRestoreModesAndSpeeds
                ' once the door push is finished.
                subSaveModesAndSpeeds()
                sngBotLinearVelocity_cmps = Min(sngBotLinearVelocityMax_cmps, 10)
                subRecalculateVariables()
                boolDrivingToDestination = False
                boolCollisionDetectionEnable = False
                boolTiltDetectEnable = False
                ' Reloads the named map file, which replaces the current map.
                subOpenMap("TorreRio_Map.bmp")
                ' Reverses 42 units, then turns so the rear faces the direction opposite the
                ' item's orientation. It localizes and turns again to correct any heading error.
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -42)
                tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, ftnConvertTo360(taoObjectArray(intObjectToGet).intOrientation + 180))
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, ftnConvertTo360(taoObjectArray(intObjectToGet).intOrientation + 180))
                ' The final 7 unit reverse push that shuts the door runs at motor power 55. The
                ' previous power is restored right after the push.
                Dim intPowerMovingSave As Integer = intPowerMoving
                intPowerMoving = 55
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, -7)
                intPowerMoving = intPowerMovingSave
                ' Safety settings come back in this order: collision detection, saved modes and
                ' speeds, a 1000 ms pause, then tilt detection.
                boolCollisionDetectionEnable = True
                subRestoreModesAndSpeeds()
                subReduceLoad(1000, True)
                boolTiltDetectEnable = boolTiltDetectEnableSaved
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
                ' After a final localization the bot moves 2 units forward, away from the closed
                ' door, and the arm is sent home.
                tbpBotPose = ftnBotFwdDistance(tbpBotPose, 2)
                subHome(True)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subCloseFridge :  " & ex.ToString)
            ' Only the tilt flag is restored here. Collision detection and the saved modes and
            ' speeds keep their state from the point of failure.
            boolTiltDetectEnable = boolTiltDetectEnableSaved
        End Try
    End Sub

    '  SHOULDER
    Public Function ftnSetShoulderAngle(ByVal sngAngle As Single, ByRef boolFast As Boolean, ByRef boolGetAccess As Boolean) As Boolean
        '*************************************************************************************************************************************
        '*  Set Shoulder Angle 
        '*  -------------------
        '*  Outputs: None
        '*  Returns: Success
        '*************************************************************************************************************************************
        Dim shtPosition As Short
        Try
            ' When simulated, disconnected or shutting down, only the stored angle is updated. The
            ' function value is never assigned in this branch, so it returns False.
            If boolSimulatedMovement Or Not boolArmConnected Or boolShutDown Then
                taaArmAngles.sngShoulder = sngAngle
            Else
                If boolGetAccess Then subGetArmAccess("ftnSetShoulderAngle")
                ' The angle is verified before it is stored and converted, so taaArmAngles holds
                ' the angle actually sent to the servos.
                sngAngle = ftnJointAngleVerify(sngAngle)
                taaArmAngles.sngShoulder = sngAngle
                shtPosition = ftnDegreeToPosition(sngAngle)
                ' Four servos drive the shoulder. IDs 2 and 8 get the mirrored value 1024 minus
                ' the position, and IDs 3 and 1 get the position itself; for example 600 is sent
                ' as 424 to the mirrored pair. And does not short-circuit, so all four writes are
                ' sent, and the result is True only if every write succeeded.
                ftnSetShoulderAngle = ftnSetDynamixelPosition(2, 1024 - shtPosition, boolFast, False) And ftnSetDynamixelPosition(3, shtPosition, boolFast, False)
                ftnSetShoulderAngle = ftnSetShoulderAngle And ftnSetDynamixelPosition(8, 1024 - shtPosition, boolFast, False) And ftnSetDynamixelPosition(1, shtPosition, boolFast, False)
                If boolSimulatedMovement Then taaArmAngles.sngShoulder = sngAngle
                If boolGetAccess Then subReleaseArmAccess()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnSetShoulderAngle :  " & ex.ToString)
            ' Access is released only if this call asked for it. This matches the acquire step
            ' above.
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Function

    '  ELBOW
    Public Function ftnSetElbowAngle(ByVal sngAngle As Single, ByRef boolFast As Boolean, ByRef boolGetAccess As Boolean) As Boolean
        '*************************************************************************************************************************************
        '*  Set Elbow Angle
        '*  -------------------
        '*  Outputs: None
        '*  Returns: Success
        '*************************************************************************************************************************************
        Dim shtPosition As Short
        Try
            ' Same pattern as the shoulder: when not driving hardware, only the stored elbow angle
            ' changes and the function returns False.
            If boolSimulatedMovement Or Not boolArmConnected Or boolShutDown Then
                taaArmAngles.sngElbow = sngAngle
            Else
                If boolGetAccess Then subGetArmAccess("ftnSetElbowAngle")
                sngAngle = ftnJointAngleVerify(sngAngle)
                taaArmAngles.sngElbow = sngAngle
                shtPosition = ftnDegreeToPosition(sngAngle)
                If boolSimulatedMovement Then taaArmAngles.sngElbow = taaArmAngles.sngShoulder + sngAngle

                ' The elbow uses servo 4 at the position and servo 5 at the mirrored value 1024
                ' minus the position. Both writes are always sent.
                ftnSetElbowAngle = ftnSetDynamixelPosition(4, shtPosition, boolFast, False) _
                                 And ftnSetDynamixelPosition(5, 1024 - shtPosition, boolFast, False)
                If boolGetAccess Then subReleaseArmAccess()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnSetElbowAngle :  " & ex.ToString)
            ' Any exception forces a False result after logging.
            ftnSetElbowAngle = False
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Function

    '  WRIST 1
    Public Function ftnSetWristRotateAngle(sngAngle As Single, ByRef boolFast As Boolean, ByRef boolGetAccess As Boolean) As Boolean
        '*************************************************************************************************************************************
        '*  Set WristRotate Angle
        '*  -------------------
        '*  Outputs: None
        '*  Returns: Success
        '*************************************************************************************************************************************
        Dim intPosition As Integer
        Try
            ' When not driving hardware, the raw angle is stored unclamped and the function
            ' returns False.
            If boolSimulatedMovement Or Not boolArmConnected Or boolShutDown Then
                taaArmAngles.sngWristRotate = sngAngle
            Else
                ' Here the angle is verified before arm access is taken, which is the reverse of
                ' the shoulder and elbow order.
                sngAngle = ftnJointAngleVerify(sngAngle)
                If boolGetAccess Then subGetArmAccess("ftnSetElbowAngle")
                taaArmAngles.sngWristRotate = sngAngle
                ' The stored angle is clamped to the range -115 to 115, so 130 is recorded as 115.
                ' Servo 6 still receives the position converted from the verified but unclamped
                ' sngAngle.
                taaArmAngles.sngWristRotate = Max(sngAngle, -115)
                taaArmAngles.sngWristRotate = Min(taaArmAngles.sngWristRotate, 115)
                intPosition = ftnDegreeToPosition(sngAngle)
                ftnSetWristRotateAngle = ftnSetDynamixelPosition(6, intPosition, boolFast, False)
                If boolSimulatedMovement Then taaArmAngles.sngWristRotate = sngAngle
                If boolGetAccess Then subReleaseArmAccess()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnSetWristRotateAngle :  " & ex.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Function

    '  GRIPPER
    Public Function ftnSetGripperAngle(ByRef sngAngle As Single, ByRef boolFast As Boolean, ByRef boolGetAccess As Boolean) As Boolean
        '*************************************************************************************************************************************
        '*  Set Gripper Angle  
        '*  -------------------
        '*  Outputs: None
        '*  Returns: Success
        '*************************************************************************************************************************************
        Try
            ' When not driving hardware, only the stored opening is updated and the function
            ' returns False.
            If boolSimulatedMovement Or Not boolArmConnected Or boolShutDown Then
                taaArmAngles.sngGripperOpening = sngAngle
            Else
                If boolGetAccess Then subGetArmAccess("ftnSetGripperAngle")
                ' Before the position write, servo 7 gets a word value at register 32: 300 when
                ' fast, otherwise 50.
                If boolFast Then UnSafeNativeMethods.dxl_write_word(7, 32, 300) Else UnSafeNativeMethods.dxl_write_word(7, 32, 50)
                taaArmAngles.sngGripperOpening = sngAngle
                ' The gripper result depends on the single position write to servo 7. sngAngle is
                ' ByRef but is not changed here.
                ftnSetGripperAngle = ftnSetDynamixelPosition(7, ftnDegreeToPosition(sngAngle), boolFast, False)
                If boolGetAccess Then subReleaseArmAccess()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnSetGripperAngle :  " & ex.ToString)
            If boolGetAccess Then subReleaseArmAccess()
        End Try
    End Function

#End Region

End Class
