' Holds the arm's shared data types, the delegate signatures for arm operations, the kinematic and
' flex-compensation math, and a snack-fetching drive routine. ftnAnglesToAimCameraAtPoint starts
' from a camera-aiming pose and can then sweep shoulder angles, solving the elbow for each and
' keeping the closest allowed pose. The two deflection functions share the fields
' sngShoulderDeflection and sngElbowDeflection. Compensation writes them and correction subtracts
' them, so correction matches only the pose most recently compensated. subGetSnack runs a drive,
' approach, back-off, delivery and dock sequence, guarded by boolGetSnackBusy and rechecking
' boolStop between steps.
Partial Public Class frmArm
    Inherits Form

    'this stripped down object is needed to be passed between object detection and arm 
    Public Structure typeArmObject
        Dim strName As String
        ''' <summary>
        ''' subGetSnack converts this location's X and Y into a pose, using intOrientation as the
        ''' pose heading.
        ''' </summary>
        Dim tmcLocation As modPublicDeclarations.typeMapCoordinate
        Dim intObjectHeight As Integer
        Dim intOrientation As Integer
        Dim intRotation As Integer
        Dim intGripOffset_mm As Integer
        ''' <summary>
        ''' subGetSnack sends this value in the "armheight" command before the final approach.
        ''' </summary>
        Dim intGripOffsetZ_mm As Integer
        Dim intGripOffsetY_mm As Integer
        Dim intGripOffsetX_mm As Integer
    End Structure

    ''' <summary>
    ''' Integer position in the same frame as the millimetre distances compared against it, so
    ''' fractional millimetres are truncated.
    ''' </summary>
    Public Structure typePointCoordinate
        Dim X As Integer
        Dim Y As Integer
        Dim Z As Integer
    End Structure

    ''' <summary>
    ''' All angles are in degrees; the math converts them with 0.017453 (to radians) and 57.29578
    ''' (to degrees).
    ''' </summary>
    Public Structure typeArmAngles
        Dim sngBaseYX As Single
        Dim sngBaseXZ As Single
        Dim sngShoulder As Single
        Dim sngElbow As Single
        Dim sngWrist As Single
        Dim sngWristRotate As Single
        Dim sngGripperOpening As Single
    End Structure

    ''' <summary>
    ''' Joint positions produced by ftnForwardKinematicsCoordinates; the camera-aiming search reads
    ''' tpcCamera, tpcGripperEnd and tpcElbow.
    ''' </summary>
    Public Structure typeJointCoordinate
        Dim tpcShoulderBase As typePointCoordinate
        Dim tpcShoulder As typePointCoordinate
        Dim tpcElbow As typePointCoordinate
        Dim tpcWrist As typePointCoordinate
        Dim tpcWristRotateB4Offset As typePointCoordinate
        Dim tpcWristRotate As typePointCoordinate
        Dim tpcGripperEnd As typePointCoordinate
        Dim tpcCamera As typePointCoordinate
    End Structure

    ''' <summary>
    ''' Delegate signatures that match the arm operations, so they can be invoked through delegates.
    ''' </summary>
    Public Delegate Function DelegateAimCamera(ByVal tpcAimPoint As typePointCoordinate, ByVal sngDistanceFromPoint_mm As Single) As Boolean
    Public Delegate Sub DelegateArmExit()
    Public Delegate Sub DelegateArmLoad(ByRef boolGetArmAccess As Boolean)
    Public Delegate Sub DelegateCloseGripper(ByVal boolGetAccess As Boolean)
    Public Delegate Sub DelegateDeliverToDestination(ByVal intObjectToOpen As Integer, ByVal intObjectToGet As Integer, ByVal tbpDestination As typeBotPose)
    Public Delegate Sub DelegateDrawArm()
    Public Delegate Sub DelegateDrawArmVector(ByVal tpcStartCoordinate As typePointCoordinate,
                                              ByVal tpcEndCoordinate As typePointCoordinate,
                                              ByVal intArmSegment As Integer,
                                              ByVal boolError As Boolean)
    Public Delegate Sub DelegateDrawSmallCircle(ByVal tpcCoordinate As typePointCoordinate, ByVal boolBlue As Boolean)
    Public Delegate Sub DelegateDriveToAndPullObject(ByVal intObjectNumber As Integer)
    Public Delegate Sub DelegateGetObject(ByVal intObjectNumber As Integer)
    Public Delegate Sub DelegateHome(ByVal boolSetGripperToOpen As Boolean)
    Public Delegate Sub DelegateMoveArm(ByRef taaDesiredArmAngles As typeArmAngles, ByRef boolFast As Boolean)
    Public Delegate Sub DelegateOpenGripper(ByVal boolGetAccess As Boolean)
    Public Delegate Function DelegatePullObject(ByVal intObjectNumber As Integer) As Boolean

#Region "Kinematic Functions"

    ''' <summary>
    ''' Returns angles that point the camera at tpcAimPoint, optionally moving the arm so the
    ''' gripper stays about sngDistanceFromPoint_mm short of it in Y.
    ''' </summary>
    Public Function ftnAnglesToAimCameraAtPoint(ByVal tpcAimPoint As typePointCoordinate,
                                                ByVal sngDistanceFromPoint_mm As Single) As typeArmAngles
        Try
            ' The one-argument overload seeds the result; on the 9999 path it is returned
            ' unchanged.
            ftnAnglesToAimCameraAtPoint = ftnAnglesToAimCameraAtPoint(tpcAimPoint) 'start with angle to aim camera at point

            ' 9999 is a sentinel meaning "no standoff distance", which skips the search entirely.
            If sngDistanceFromPoint_mm <> 9999 Then 'looking for closest pose to point
                'now loop through all possible arm angles to find one where the point is a set distance from
                Dim sngClosestToDistanceSoFar As Single = 9999
                ' Only shoulder and elbow are varied below; every other joint keeps the value
                ' returned here.
                Dim taaPossibleArmAngles As typeArmAngles = ftnGetArmAngles(True)
                Dim tjcPossibleEndCoordinate As typeJointCoordinate
                ' Declared Integer, so the start angle is whole degrees despite the prefix.
                Dim sngElbowStartAngle As Integer
                If tpcAimPoint.Z < 100 Then 'this is to start search below elbow to look for objects on feeder
                    sngElbowStartAngle = -70
                Else
                    sngElbowStartAngle = 0
                End If
                With taaPossibleArmAngles
                    .sngShoulder = 115
                    ' Shoulder steps down by 2° from 115. With a start of -70 it tests 115 to -69,
                    ' which is 93 poses. With a start of 0 it tests 115 to 1, which is 58 poses.
                    Do Until .sngShoulder < sngElbowStartAngle
                        ' The first forward pass locates the camera for this shoulder angle with
                        ' the current elbow. The elbow is then solved from that, and the second
                        ' pass recomputes the joints with the new elbow.
                        tjcPossibleEndCoordinate = ftnForwardKinematicsCoordinates(taaPossibleArmAngles)

                        Dim sngAngle As Single
                        ' Elevation from camera to point. Max keeps the divisor positive when the
                        ' point is level with or behind the camera. Example: a point 100 mm lower
                        ' and 100 mm ahead gives atan(-1), which is -45°.
                        sngAngle = Math.Atan((tpcAimPoint.Z - tjcPossibleEndCoordinate.tpcCamera.Z) /
                                          Math.Max(tpcAimPoint.Y - tjcPossibleEndCoordinate.tpcCamera.Y,
                                                       0.001)) * 57.29578
                        .sngElbow = ftnConvertTo180(sngAngle)
                        tjcPossibleEndCoordinate = ftnForwardKinematicsCoordinates(taaPossibleArmAngles)
                        If ftnValidKinematics(taaPossibleArmAngles) Then
                            ' The gripper tip must end at least the standoff distance short of the
                            ' point in Y.
                            If tjcPossibleEndCoordinate.tpcGripperEnd.Y < tpcAimPoint.Y - sngDistanceFromPoint_mm Then 'this prevents recording a point when elbow is up and goes past the point with the gripper rotating over
                                ' VB's And binds tighter than Or. The pose passes when the elbow
                                ' is at or above 0°, or when both the gripper is above the point
                                ' plus constGoalPosition and the shoulder is at or above 0°, or
                                ' when the elbow joint itself is that high.
                                If (.sngElbow >= 0 Or tjcPossibleEndCoordinate.tpcGripperEnd.Z > tpcAimPoint.Z + constGoalPosition And .sngShoulder >= 0) Or
                               (tjcPossibleEndCoordinate.tpcElbow.Z > tpcAimPoint.Z + constGoalPosition) Then 'this is to help avoid possible collisions

                                    Dim sngDistance As Single = ftnDistanceBetweenPoints_mm(tjcPossibleEndCoordinate.tpcGripperEnd, tpcAimPoint)
                                    ' Low targets weight the distance by |cos elbow| and high
                                    ' targets by |sin elbow|. Example: a 200 mm distance at elbow
                                    ' -45° scores about 141.
                                    If tpcAimPoint.Z < 100 Then 'adjust for elbow angle to find closest y & z distance
                                        sngDistance *= Math.Abs(Math.Cos(.sngElbow * 0.017453))
                                    Else
                                        sngDistance *= Math.Abs(Math.Sin(.sngElbow * 0.017453))
                                    End If
                                    ' A strict less-than means ties keep the earlier,
                                    ' higher-shoulder pose.
                                    If sngDistance < sngClosestToDistanceSoFar Then
                                        sngClosestToDistanceSoFar = sngDistance
                                        ftnAnglesToAimCameraAtPoint.sngElbow = taaPossibleArmAngles.sngElbow
                                        ftnAnglesToAimCameraAtPoint.sngShoulder = taaPossibleArmAngles.sngShoulder
                                    End If
                                End If
                            End If
                        End If
                        .sngShoulder = .sngShoulder - 2
                    Loop
                End With
            End If
            ' Forward kinematics here only feeds the debug log of the chosen gripper position.
            With ftnForwardKinematicsCoordinates(ftnAnglesToAimCameraAtPoint)
                If boolDebugArm Then
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnAnglesToAimCameraAtPoint :  tpcAimPoint(x,y,z) " & tpcAimPoint.X & ", " & tpcAimPoint.Y & ", " & tpcAimPoint.Z)
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  ftnAnglesToAimCameraAtPoint :  tpcGripperEnd(x,y,z) " & .tpcGripperEnd.X & ", " & .tpcGripperEnd.Y & ", " & .tpcGripperEnd.Z)
                End If
            End With
        Catch ex As Exception
            ' After an exception the function returns whatever result was assigned before the
            ' failure.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAnglesToAimCameraAtPoint :  " & ex.ToString)
        End Try
    End Function

    'ftnArmAnglesCompensatedForDeflection takes the anlges we want and returns the angles for the servos taking into account the current deflection
    Public Function ftnArmAnglesCompensatedForDeflection(ByVal taaDesiredArmAngles As typeArmAngles) As typeArmAngles
        Try
            ftnArmAnglesCompensatedForDeflection = taaDesiredArmAngles
            ' In simulation the angles pass through unchanged and the stored deflections are not
            ' updated.
            If Not boolSimulatedMovement Then
                ' Both offsets are stored in shared fields so ftnArmAnglesCorrectedForDeflection
                ' can later undo exactly these values.
                sngShoulderDeflection = ftnShoulderFlexOffsetDegrees(taaDesiredArmAngles.sngElbow, taaDesiredArmAngles.sngShoulder)
                sngElbowDeflection = ftnElbowFlexOffsetDegrees(taaDesiredArmAngles.sngElbow, taaDesiredArmAngles.sngShoulder)
                ftnArmAnglesCompensatedForDeflection.sngShoulder = ftnJointAngleVerify(taaDesiredArmAngles.sngShoulder + sngShoulderDeflection)
                ftnArmAnglesCompensatedForDeflection.sngElbow = ftnJointAngleVerify(taaDesiredArmAngles.sngElbow + sngElbowDeflection)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnArmAnglesCompensatedForDeflection :  " & ex.ToString)
        End Try
    End Function
    'ftnArmAnglesCorrectedForDeflection takes the angles for the servos and returns thange we want taking into account the current deflection
    Public Function ftnArmAnglesCorrectedForDeflection(ByVal taaArmAnglesReadFromServos As typeArmAngles) As typeArmAngles
        Try
            ftnArmAnglesCorrectedForDeflection = taaArmAnglesReadFromServos
            If Not boolSimulatedMovement Then
                ' Subtracts the last stored deflection rather than recomputing it for the read
                ' angles. It is an exact inverse only for the pose last sent through compensation.
                ftnArmAnglesCorrectedForDeflection.sngShoulder = ftnJointAngleVerify(ftnArmAnglesCorrectedForDeflection.sngShoulder - sngShoulderDeflection)
                ftnArmAnglesCorrectedForDeflection.sngElbow = ftnJointAngleVerify(ftnArmAnglesCorrectedForDeflection.sngElbow - sngElbowDeflection)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnArmAnglesCorrectedForDeflection :  " & ex.ToString)
        End Try
    End Function

    Public Function ftnElbowFlexOffsetDegrees(ByRef sngElbowAngle As Single,
                                              ByRef sngShoulderAngle As Single) As Single
        Try
            ' A shoulder factor of 99 switches both flex functions to fixed tilted-arm values. In
            ' that mode the elbow offset is a constant 4.5°.
            If sngArmShoulderFlexFactor = 99 Then ' placeholder for tilted arm position
                ftnElbowFlexOffsetDegrees = 4.5
            Else
                ' Flex is largest with the elbow horizontal and zero at ±90°. Example: a factor of
                ' 3 at elbow 60° gives 1.5°.
                ftnElbowFlexOffsetDegrees = sngArmElbowFlexFactor * Math.Cos(sngElbowAngle * 0.017453)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnElbowFlexOffsetDegrees :  " & ex.ToString)
        End Try
    End Function
    '.  First defined function to calculate arm flex based on the shoulder angle for when +/- 45 degrees when the arm was bent 90 degrees tilted forward and the elbow down
    '.  (see Arm Flex vs Angle.xlsx)
    Public Function ftnShoulderFlexOffsetDegrees(ByRef sngElbowAngle As Single,
                                                 ByRef sngShoulderAngle As Single) As Single
        Try
            If sngArmShoulderFlexFactor = 99 Then ' placeholder for tilted arm position
                ' Half-open bands checked in order, so each angle falls into the first band it is
                ' below. Example: shoulder 65° gives -0.5°, and 120° or more gives -2°.
                If sngShoulderAngle < -30 Then
                    ftnShoulderFlexOffsetDegrees = 0.0
                ElseIf sngShoulderAngle < -10 Then
                    ftnShoulderFlexOffsetDegrees = 1.0
                ElseIf sngShoulderAngle < 20 Then
                    ftnShoulderFlexOffsetDegrees = 2.0
                ElseIf sngShoulderAngle < 60 Then
                    ftnShoulderFlexOffsetDegrees = 0.0
                ElseIf sngShoulderAngle < 70 Then '68
                    ftnShoulderFlexOffsetDegrees = -0.5
                ElseIf sngShoulderAngle < 80 Then '75
                    ftnShoulderFlexOffsetDegrees = -1.0
                ElseIf sngShoulderAngle < 90 Then '85
                    ftnShoulderFlexOffsetDegrees = -1.0
                ElseIf sngShoulderAngle < 100 Then '93
                    ftnShoulderFlexOffsetDegrees = -2.0
                ElseIf sngShoulderAngle < 105 Then '105
                    ftnShoulderFlexOffsetDegrees = -2.0
                ElseIf sngShoulderAngle < 110 Then '110
                    ftnShoulderFlexOffsetDegrees = -2.0 '105 -- 110 deg
                Else '120
                    ftnShoulderFlexOffsetDegrees = -2.0 '115-120 deg
                End If
                If boolDebugArm Then frmDebug.subWriteLogs(" ftnShoulderFlexOffsetDegrees :  " & sngShoulderAngle & " + " & ftnShoulderFlexOffsetDegrees)
            Else
                ' Blends 90% shoulder cosine flex with 10% elbow flex. Example: shoulder factor 2
                ' at 0° with elbow factor 3 at 0° gives 1.8 + 0.3 = 2.1°. The ByRef angles are
                ' read but never modified.
                ftnShoulderFlexOffsetDegrees = 0.9 * sngArmShoulderFlexFactor * Math.Cos(sngShoulderAngle * 0.017453) + 0.1 * ftnElbowFlexOffsetDegrees(sngElbowAngle, sngShoulderAngle)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnShoulderFlexOffsetDegrees :  " & ex.ToString)
        End Try
    End Function

#End Region

#Region "Basic Moves"

    Public Async Sub subGetSnack(ByVal intObjectNumber As Integer,
                                 ByVal tbpDelivery As typeBotPose)
        Try
            ' The busy flag blocks re-entry while a fetch is running and is cleared again even
            ' when no vector is selected.
            If Not boolGetSnackBusy Then
                If boolVectorSelected Then
                    ftnSendCommand("battery")
                    ftnVectorCommand("headangle 20")
                    boolGetSnackBusy = True
                    ' Builds the target pose from the object's map location and its orientation.
                    Dim tbpDestination As typeBotPose = ftnConvertToPose(ftnConvertToTMC(taoObjectArray(intObjectNumber).tmcLocation.X,
                                                                                         taoObjectArray(intObjectNumber).tmcLocation.Y),
                                                                         taoObjectArray(intObjectNumber).intOrientation)
                    Dim tbpFrontOfSnack As typeBotPose = tbpDestination
                    ' The staging point is offset from the object at 180°, so the last approach
                    ' can be a straight line.
                    tbpFrontOfSnack.Location = ftnLocationFromEstimatedPose(tbpFrontOfSnack, 180, 6) 'make front of snack 6 inches behind the object to snack on

                    ' Only reaching this staging pose lets the pickup run; otherwise the routine
                    ' falls through to the abort log.
                    Dim boolAtFrontOfSnack As Boolean = ftnDriveToDestinationTop(modPublicDeclarations.tbpBotPose, tbpFrontOfSnack, True, 2, False)
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ******************************************** subGetSnack : 6 inches from snack ")
                    If boolAtFrontOfSnack And Not boolStop Then 'now in front of snack to do simple straight line drive
                        ftnVectorCommand("armheight " & taoObjectArray(intObjectNumber).intGripOffsetZ_mm & " 5 5")
                        'move arm to grab object
                        ftnBotTurnToTarget(modPublicDeclarations.tbpBotPose, tbpDestination.Location) 'turns bot to bot location along center of robot
                        ftnBotFwd(modPublicDeclarations.tbpBotPose, tbpDestination) ' last drive for object Location
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ******************************************** subGetSnack : receiving snack ")
                        strStatusDriving = "Receiving Snack"
                        Call subWait_ms(1000) 'wait for ultrasonic to get a chance to better detect the snack
                        If Not boolStop Then
                            ' Backs off in two steps, polling battery and head angle in between.
                            modPublicDeclarations.tbpBotPose = ftnBotFwdDistance(modPublicDeclarations.tbpBotPose, -1) 'backoff so grippers can open
                            ftnSendCommand("battery")
                            ftnVectorCommand("headangle 20")
                            modPublicDeclarations.tbpBotPose = ftnBotFwdDistance(modPublicDeclarations.tbpBotPose, -4) 'backoff so grippers can open

                            If Not boolStop Then ftnDriveToDestinationTop(modPublicDeclarations.tbpBotPose, tbpDelivery, True, 12, False)
                            ' Relocalizes after the delivery drive so accumulated movement error
                            ' does not carry into the put-down and docking.
                            modPublicDeclarations.tbpBotPose = ftnLocalizeTop(modPublicDeclarations.tbpBotPose, modPublicDeclarations.intBestParticle, True) 'to clear vector move errors

                            If Not boolStop Then
                                ftnVectorCommand("putdown")
                            End If
                            If Not boolStop Then subSpeak("play phrase 'Enjoy'")
                            ftnSendCommand("battery")
                            ftnVectorCommand("headangle 20")
                            modPublicDeclarations.tbpBotPose = ftnLocalizeTop(modPublicDeclarations.tbpBotPose, modPublicDeclarations.intBestParticle, True) 'put bot on known location
                            ' Inside this branch boolAtFrontOfSnack is already true, so only
                            ' boolStop can prevent docking.
                            If boolAtFrontOfSnack And Not boolStop Then frmDock.subDock()
                        End If
                    End If
                    ' Logs the abort only when the staging drive failed and was not a user stop.
                    If Not boolAtFrontOfSnack And Not boolStop Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetSnack : Aborted due to failure to drive to destination ")
                    End If
                End If
                boolGetSnackBusy = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subGetSnack :  " & ex.ToString)
            ' Any failure clears the busy flag so a later call can run, reports the failure status
            ' and sends the bot to dock.
            boolGetSnackBusy = False
            strStatusDriving = "Get Snack Failed"
            frmDock.subDock()
        End Try
    End Sub

#End Region

End Class
