Imports System.IO.Ports
Imports System.Threading
Imports TorreRio.modPublicDeclarations
Imports TorreRio.modUtilities
Imports System.Runtime.CompilerServices

Partial Public Class frmArm
    Inherits System.Windows.Forms.Form


    ''' <summary>                'modBotMovementControl
    ''' Turn bot until an object is centered in the camera view. Then move the bot towards the object.
    ''' Iterate until bot's gripper is above the object
    ''' </summary>
    ''' <param name="tpcObject"></param>
    Public Function ftnTurnToObject(ByRef tbpEstimatedPose As typeBotPose, ByRef tpcObject As typePointCoordinate, intObjectNumber As Integer _
                                   , ByRef boolLocated As Boolean, ByRef boolLocalize As Boolean _
                                   ) As typeBotPose
        Dim sngCameraToObjectAngleYZ As Single
        Dim sngGripperToObjectDistance As Single

        Try
            ' The input pose is returned unchanged when no turn is needed or an exception occurs.
            ftnTurnToObject = tbpEstimatedPose

            ' Example: X = 100, Y = 1000 gives atan(0.1), about 5.7 degrees, enough to trigger a
            ' turn. With Y = 0 and X non-zero the angle is 90 degrees, signed like X.
            sngCameraToObjectAngleYZ = Math.Atan(tpcObject.X / tpcObject.Y) * 180 / Math.PI     ' Bot Yaw turn to be centered directly under object

            ' Object must be to the left or right so we will need to pivot the bot to get above it
            sngGripperToObjectDistance = ftnDistanceBetweenPoints_mm(tpcObject, tjcJointCoordinates.tpcGripperEnd)
            ' A turn is made when the object is more than 2 degrees off, or more than 1 degree off
            ' once the gripper end is within 200 mm of it. Stop and shutdown skip the turn.
            If (Math.Abs(sngCameraToObjectAngleYZ) > 2 Or (Math.Abs(sngCameraToObjectAngleYZ) > 1 And sngGripperToObjectDistance < 200)) And Not boolShutDown And Not boolStop Then
                If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>  ftnTurnToObject:  Object located at (xyz)  " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)

                ' Slow robot motion to avoid losing the object as we turn closer to the object
                Dim sngPreviousAngularAcceleration As Single = sngBotAngularAcceleration_dps2
                ' Acceleration is only lowered, to at most 30 deg/s² for this turn; a lower
                ' setting is kept. subRecalculateBotSpeeds runs after the change and again after
                ' the restore.
                sngBotAngularAcceleration_dps2 = Math.Min(sngPreviousAngularAcceleration, 30)
                subRecalculateBotSpeeds()

                ' Estimate the location of the bot pose once the turn is accomplished
                ftnTurnToObject = ftnBotTurnToOrientation(tbpEstimatedPose, ftnConvertTo360(tbpEstimatedPose.Orientation - sngCameraToObjectAngleYZ))

                ' Restore the previous turning acceleration
                sngBotAngularAcceleration_dps2 = sngPreviousAngularAcceleration
                subRecalculateBotSpeeds()

                ' tpcObject is ByRef, so the caller's X is zeroed. After the turn the object is
                ' taken as straight ahead, and this point is used if the visual search finds
                ' nothing.
                tpcObject.X = 0                     ' If nothing is found by visual search, we will go directly to the last known location of the object

                boolLocated = False
                If boolLocalize And Not boolSimulatedMovement Then
                    ftnAimCameraAtPoint(tpcObject, 9999)
                    tpcObject = ftnPointAndLocate(tbpBotPose, tpcObject, intObjectNumber, boolLocated, False, 999)
                End If
            End If


        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnTurnToObject :  " & excError.ToString)
            sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
        End Try

    End Function

    ''' <summary>
    ''' Move the gripper up to get the object into the graper
    ''' </summary>
    ''' <param name="sngDistance_mm"></param>
    Public Sub subLiftUp(ByRef sngDistance_mm As Single, ByRef intObjectNumber As Integer)
        Dim tpcTargetCoordinate As typePointCoordinate

        Try
            If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " subLiftUp:  " & sngDistance_mm)

            tpcTargetCoordinate = tjcJointCoordinates.tpcGripperEnd
            ' Z rises and Y falls by the same distance, a 45 degree diagonal. With 40 mm that is
            ' +40 mm Z and -40 mm Y.
            tpcTargetCoordinate.Z += sngDistance_mm
            tpcTargetCoordinate.Y -= sngDistance_mm
            If Not ftnPlaceGripperAtPoint(tpcTargetCoordinate, taoObjectArray(intObjectNumber).intRotation, False, tpcTargetCoordinate) Then
                ' If we were unsuccessful in raising the gripper, then levae it were it is and try going toward the object
                tpcTargetCoordinate.Z -= (sngDistance_mm / 2)
                ' The retry target is d/2 lower and d/4 higher in Y than tpcTargetCoordinate after
                ' the first attempt. With d = 40 that is 20 mm down and 10 mm up in Y.
                tpcTargetCoordinate.Y += (sngDistance_mm / 4)
                ftnPlaceGripperAtPoint(tpcTargetCoordinate, taoObjectArray(intObjectNumber).intRotation, False, tpcTargetCoordinate)
            End If

        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subLiftUp :  " & excError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Movethe gripper out of tha way so the vision system can see where the object is
    ''' </summary>
    Public Sub subMoveGripperOutOfWay()
        Dim taaDesiredArmangles As typeArmAngles

        Try
            If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " subMoveGripperOutOfWay: " & " ======================== Move gripper out of the way ")

            taaDesiredArmangles = ftnGetArmAngles(True)

            ' Gripper should have moved up and out of the way
            taaDesiredArmangles.sngElbow = Math.Min(taaDesiredArmangles.sngElbow + 50, 90)
            ' Math.Min caps the raise: elbow +50 up to 90, shoulder +25 up to 115. An elbow at 60
            ' ends at 90, not 110. An angle already above its cap is moved down to the cap.
            taaDesiredArmangles.sngShoulder = Math.Min(taaDesiredArmangles.sngShoulder + 25, 115)
            subMoveArmToNewAngles(taaDesiredArmangles, True)

        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subMoveGripperOutOfWay :  " & excError.ToString)
        End Try

    End Sub
    ''' <summary>
    '''  Visually locate the object and return its coordinate
    ''' </summary>
    ''' <param name="tbpEstimatedPose"></param>
    ''' <param name="tpcObject"></param>
    ''' <returns></returns>
    Public Function ftnVisuallyLocateObjectCoordinate(ByRef tbpEstimatedPose As typeBotPose, tpcObject As typePointCoordinate, intObjectNumber As Integer _
                                                      , ByRef boolLocated As Boolean, ByRef boolPerformSanityCheck As Boolean _
                                                      ) As typePointCoordinate
        Dim intCounter As Integer
        Dim sngCameraToObjectAngleYZ As Single, sngCameraToObjectAngleYX As Single
        Dim imrImageRecognized As typeImageRecognized

        Try
            ' In simulation tpcObject is returned unchanged and boolLocated keeps the caller's
            ' value.
            ftnVisuallyLocateObjectCoordinate = tpcObject

            If Not boolSimulatedMovement Then
                intCounter = 0
                If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Visually locate object  ")

                ' boolLocated is reset here and when a sighting is rejected, so an accepted sighting
                ' in the first pass keeps it true through the second unless that pass is rejected.
                boolLocated = False
                Do
                    ' Determine exact position of object being seen.
                    taaArmAngles = ftnGetArmAngles(True)
                    ' Angles and kinematics are re-read each pass because the camera position used
                    ' below depends on the current arm pose.
                    tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)       ' taaArmAngles.sngDeflection is expected to be set by ftnMoveArmToAllAngles, ftnareGripperAndCameraBlockedFromView

                    imrImageRecognized = ftnFindObjectVisually(tbpEstimatedPose, tpcObject, intObjectNumber)
                    boolLocalizationInProgress = False

                    ' InStr returns the match position, so any recognised name containing the
                    ' object's name counts as a match.
                    If InStr(imrImageRecognized.Name, taoObjectArray(intObjectNumber).strName) Then
                        boolLocated = True
                        ' Vertical angle is the pixel offset from image centre, scaled by FOV per
                        ' horizontal pixel, plus elbow angle minus camera tilt. With 640x480,
                        ' pixel Y 140 and a 60 degree FOV, the image part is (240-140)/640*60,
                        ' about 9.4 degrees.
                        sngCameraToObjectAngleYZ = (ticCameraResolution.Y / 2 - imrImageRecognized.intPixelY) / ticCameraResolution.X * sngCameraFOV + taaArmAngles.sngElbow - intCameraTiltAngle
                        sngCameraToObjectAngleYX = ftnPixelX_ToDegrees(imrImageRecognized.intPixelX)

                        ' The recognition distance is in inches; 25.4 converts it to mm. The
                        ' horizontal angle is negated here.
                        ftnVisuallyLocateObjectCoordinate = ftnPointFromPoint(tjcJointCoordinates.tpcCamera, imrImageRecognized.sngDistanceFromBotCenter_i * 25.4, sngCameraToObjectAngleYZ, -sngCameraToObjectAngleYX)

                        If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " =================== ftnVisuallyLocateObjectCoordinate: sngCameraToObjectAngleYZ = " & sngCameraToObjectAngleYZ & " / " & taaArmAngles.sngElbow)
                    End If
                    ' A sighting is accepted when it lies within 150 mm of the expected point, or
                    ' when the sanity check is off.
                    If ((ftnDistanceBetweenPoints_mm(ftnVisuallyLocateObjectCoordinate, tpcObject) < 150) And boolLocated) Or (boolLocated And Not boolPerformSanityCheck) Then
                        If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= " & imrImageRecognized.Name & " visually located at (xyz)  " & ftnVisuallyLocateObjectCoordinate.X & ", " & ftnVisuallyLocateObjectCoordinate.Y & ", " & ftnVisuallyLocateObjectCoordinate.Z)
                    ElseIf boolLocated Then
                        If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= " & imrImageRecognized.Name & "  localization rejected (xyz)  " & ftnVisuallyLocateObjectCoordinate.X & ", " & ftnVisuallyLocateObjectCoordinate.Y & ", " & ftnVisuallyLocateObjectCoordinate.Z)
                        If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= " & imrImageRecognized.Name & "  expected at (xyz)  " & tpcObject.X & ", " & tpcObject.Y & ", " & tpcObject.Z)
                        If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ========================================= sngCameraToObjectAngleYZ, sngCameraToObjectAngleYX " & sngCameraToObjectAngleYZ & ", " & sngCameraToObjectAngleYX)
                        strStatusDriving = imrImageRecognized.Name & " localization rejected"
                        boolLocated = False
                    Else
                        If boolDebugArm Then frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " =========================================  " & imrImageRecognized.Name & " not seen ")
                        strStatusDriving = imrImageRecognized.Name & " not seen "
                        ' When the object is not seen, the expected point is returned. That makes
                        ' the Y and Z differences zero, so the loop ends after this pass. A second
                        ' pass only happens when the object was seen but landed 50 mm or more away
                        ' in Y or Z.
                        ftnVisuallyLocateObjectCoordinate = tpcObject
                    End If

                    ' The loop runs at most two passes.
                    intCounter += 1
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " =================== ftnVisuallyLocateObjectCoordinate:  " & imrImageRecognized.Name & " located at (xyz)  " & ftnVisuallyLocateObjectCoordinate.X & ", " & ftnVisuallyLocateObjectCoordinate.Y & ", " & ftnVisuallyLocateObjectCoordinate.Z)
                Loop Until intCounter > 1 Or (Math.Abs(tpcObject.Y - ftnVisuallyLocateObjectCoordinate.Y) < 50 And Math.Abs(tpcObject.Z - ftnVisuallyLocateObjectCoordinate.Z) < 50)
                ' A rejected sighting returns the expected point, not the rejected one.
                If Not boolLocated Then ftnVisuallyLocateObjectCoordinate = tpcObject
            End If

        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnVisuallyLocateObjectCoordinate :  " & excError.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Uses the image recognition sofware to locate the object
    ''' </summary>
    ''' <returns></returns>
    Private Function ftnFindObjectVisually(ByRef tbpEstimatedPose As typeBotPose, tpcObject As typePointCoordinate, intObjectNumber As Integer) As typeImageRecognized
        Dim strObjectAsString As String
        Dim dtmEndTime As Date
        Dim intIterations As Integer
        Dim imrTemp As typeImageRecognized
        ' Defaults for when nothing is recognised: the empty name makes callers' name checks fail.
        ftnFindObjectVisually.Name = ""
        ftnFindObjectVisually.intPixelX = 0
        ftnFindObjectVisually.intPixelY = 0
        ftnFindObjectVisually.sngDistanceFromBotCenter_i = 0

        Try
            frmDebug.subWriteLogs(ftnElapsedTimeS() & "  >>>>>>>>>>>>>>>>>>>>>>>>>  ftnFindObjectVisually (START):  " & boolEnableRcc & ", " & booRccConnected & ", " & boolStop)
            strObjectAsString = ""
            strStatusDriving = " Searching for Object  ..."

            If boolSimulatedMovement Then
                ftnFindObjectVisually.Name = taoObjectArray(intObjectNumber).strName
                ' Simulation reports the object at the image centre at distance tpcObject.Y.
                ftnFindObjectVisually.sngDistanceFromBotCenter_i = tpcObject.Y
                ftnFindObjectVisually.intPixelX = ticCameraResolution.X / 2
                ftnFindObjectVisually.intPixelY = ticCameraResolution.Y / 2
                ftnFindObjectVisually.sngYRotation = 0
            ElseIf boolEnableRcc And booRccConnected And Not boolStop Then
                subStartImageRecognition()

                intIterations = 0
                dtmEndTime = Now.AddSeconds(sngLocalizationTime)
                imrTemp.Name = ""
                Do
                    ' GetNextObject will only return a time-filtered response associated with new images until the recognition software sends the ! End of List !
                    strObjectAsString = ftnGetNextObject()

                    If boolDebugArm And strObjectAsString <> "" Then frmDebug.subWriteLogs(" ftnFindObjectVisually : strObjectRecognized = " & strObjectAsString)

                    strStatusDriving = " Recognized Object : " & strObjectAsString
                    If InStr(strObjectAsString, taoObjectArray(intObjectNumber).strName) Then
                        If boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ========================================= Object found  " & strObjectAsString)
                        strStatusDriving = " Object Found = " & ftnFindObjectVisually.Name
                        imrTemp = ftnDecodeRecognitionString(strObjectAsString, False)
                    End If

                    subWait_ms(25)

                    ' Each time we get new data, filter it with sanity checks returning the best result found
                    ' Abort if object recognition locatcated and proccessed the specifed object or we timeout 
                    If Now > dtmEndTime Or InStr(strObjectAsString, taoObjectArray(intObjectNumber).strName) Or boolStop Or boolShutDown Then
                        If InStr(strObjectAsString, taoObjectArray(intObjectNumber).strName) Then
                            intIterations += 1
                            strStatusDriving = ftnFindObjectVisually.Name & " located " & intIterations

                            ' From the second sighting on, a sighting more than 10 pixels away in
                            ' X or Y is a conflict and is not averaged in. It replaces the result
                            ' only if it has over 20% more matched features, or more features and
                            ' a position nearer the horizontal image centre. A replacement
                            ' restarts the count at one; otherwise the sighting is dropped.
                            If intIterations > 1 And (Math.Abs(imrTemp.intPixelX - ftnFindObjectVisually.intPixelX) > 10 Or Math.Abs(imrTemp.intPixelY - ftnFindObjectVisually.intPixelY) > 10) Then
                                ' If the location of this sighting differs greatly from the last date stored, then it is either right of wrong so reject the bad one
                                If imrTemp.intFeaturesMatched > ftnFindObjectVisually.intFeaturesMatched * 1.2 Or (Math.Abs(imrTemp.intPixelX - ticCameraResolution.X / 2) < Math.Abs(ftnFindObjectVisually.intPixelX - ticCameraResolution.X / 2) And imrTemp.intFeaturesMatched > ftnFindObjectVisually.intFeaturesMatched) Then
                                    ftnFindObjectVisually = imrTemp
                                    intIterations = 1
                                End If
                            Else
                                ' Means of more than one found objects in the same region
                                If boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ========================================= Object  x, y, range  " & imrTemp.intPixelX & ", " & imrTemp.intPixelY & ", " & imrTemp.sngDistanceFromBotCenter_i)
                                ' Running mean over n = intIterations samples: (old*(n-1) +
                                ' sample)/n. With n = 1 the sample is copied. With old 300, sample
                                ' 310 and n = 2 the result is 305.
                                ftnFindObjectVisually.intPixelX = (ftnFindObjectVisually.intPixelX * (intIterations - 1) + imrTemp.intPixelX) / intIterations
                                ftnFindObjectVisually.intPixelY = (ftnFindObjectVisually.intPixelY * (intIterations - 1) + imrTemp.intPixelY) / intIterations
                                ftnFindObjectVisually.sngDistanceFromBotCenter_i = (ftnFindObjectVisually.sngDistanceFromBotCenter_i * (intIterations - 1) + imrTemp.sngDistanceFromBotCenter_i) / intIterations
                                ftnFindObjectVisually.intFeaturesMatched = (ftnFindObjectVisually.intFeaturesMatched * (intIterations - 1) + imrTemp.intFeaturesMatched) / intIterations
                                ftnFindObjectVisually.Name = imrTemp.Name

                            End If
                        End If
                        ' Ends on timeout, stop or shutdown, or after five accepted sightings.
                        If Now > dtmEndTime Or intIterations > 4 Or boolStop Or boolShutDown Then Exit Do
                    End If
                Loop

                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ========================================= Object Average x, y, range  " & ftnFindObjectVisually.intPixelX & ", " & ftnFindObjectVisually.intPixelY & ", " & ftnFindObjectVisually.sngDistanceFromBotCenter_i)

                subEndImageRecognition()
            End If

        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnFindObjectVisually :  " & excError.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Blocks the specified thread until access to the Dynamixel chain is free
    ''' Sets boolArmInterfaceBusy = TRUE  when access is acquired
    ''' </summary>
    Public Sub subGetArmAccess(ByRef strCalling As String)
        Dim dtmTimeout As Date

        Try
            If boolSimulatedMovement Then
                ' In simulation both flags are cleared and nothing waits.
                boolGetArmAccessBusy = False
                boolArmInterfaceBusy = False
            Else
                dtmTimeout = Now.AddMilliseconds(10000)
                ' Two flags form the lock. boolGetArmAccessBusy lets one caller at a time through
                ' this sub. That caller then waits on boolArmInterfaceBusy, which the current
                ' owner holds until subReleaseArmAccess.
                Do While boolGetArmAccessBusy And Now < dtmTimeout And Not boolShutDown
                    subWait_ms(15)
                Loop
                ' A timeout does not fail the call: after the beep and log the caller takes access
                ' anyway. boolShutDown also ends either wait early, without a timeout message.
                If Now >= dtmTimeout Then
                    subSpeak("play phrase Beep")
                    frmDebug.subWriteLogs(Now & " @@@@@@@@@@@@  subGetArmAccess: ERROR " & "boolGetArmAccessBusy timeout " & strCalling & " / " & strPreviousCalling)
                End If
                boolGetArmAccessBusy = True

                dtmTimeout = Now.AddMilliseconds(15000)
                Do While boolArmInterfaceBusy And Now < dtmTimeout And Not boolShutDown
                    subWait_ms(15)
                Loop
                If Now >= dtmTimeout Then
                    subSpeak("play phrase Beep")
                    frmDebug.subWriteLogs(Now & " @@@@@@@@@@@@  subGetArmAccess: ERROR " & "boolArmInterfaceBusy timeout 2 " & strCalling & " / " & strPreviousCalling)
                End If
                boolArmInterfaceBusy = True
                strPreviousCalling = strCalling
                ' The gate opens as soon as interface ownership is taken, so the next caller can
                ' start waiting on boolArmInterfaceBusy.
                boolGetArmAccessBusy = False
            End If

        Catch excError As Exception
            ' On exception both flags are cleared so the arm is not left locked.
            boolGetArmAccessBusy = False
            boolArmInterfaceBusy = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subGetArmAccess :  " & excError.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Clears only the interface flag and does not check which caller holds it.
    ''' </summary>
    Public Sub subReleaseArmAccess()
        boolArmInterfaceBusy = False
    End Sub

    ''' <summary>
    ''' Move arm to new angles.  Called frequently to check for arm stop 
    ''' This version of ftnMoveArmToAllAnges will get access to the arm interface 
    ''' </summary>
    ''' <param name="taaDesiredArmAngles"></param>
    ''' <param name="boolFast"></param>
    Public Sub subMoveArmToNewAngles(ByRef taaDesiredArmAngles As typeArmAngles, ByRef boolFast As Boolean)
        ' This block of code is so we can run this Sub on a forms thread instead of the serial threadthat calls it. 
        '  When the serial port calls a Sub on the forms thread, it blocks the serial thread until the call is complete
        ' allowing other threads to call form to do things while the form is waiting for serial data.
        'This isthe first part which redirects
        Dim methodInvokerDelegate As DelegateMoveArm
        Dim intTime_ms As Integer
        Dim taaSimulatedArmAngles As typeArmAngles
        Dim strStatus As String

        Try
            '(Once called asynchronously, the BeginInvoke(Delegate, Object()) method transfers the call to a thread from the managed thread pool and returns immediately to the calling thread.)
            ' Check to see if we are on the Form's thread
            'If the Invoke property returns true then we are on the calling controls thread - are we?
            If Me.InvokeRequired Then
                methodInvokerDelegate = AddressOf subMoveArmToNewAngles
                ' Invoke runs this sub again on the form's thread and blocks the caller until it
                ' finishes. That second call takes the other branches.
                Me.Invoke(methodInvokerDelegate, New Object() {taaDesiredArmAngles, boolFast})
                'the same function is called, but this time from the thread that created the control and can change it
            ElseIf boolSimulatedMovement Then
                ' Simulation waits 500 ms and then takes the desired angles as reached exactly.
                intTime_ms = 500
                subWait_ms(intTime_ms)
                taaArmAngles = taaDesiredArmAngles

            ElseIf Not boolArmInterfaceBusy And Not boolStop And boolArmConnected Then
                strStatusDriving = "Move Arm "
                boolArmMoving = True
                ' Servos receive deflection-compensated angles. The desired angles are kept for
                ' the elbow offset and the log.
                taaSimulatedArmAngles = ftnArmAnglesCompensatedForDeflection(taaDesiredArmAngles)

                ' Slow down the movements
                intTime_ms = 1023
                Call subSetTorqueLimit(intTime_ms)

                strStatus = "subMoveArmToNewAngles"
                subGetArmAccess(strStatus)

                ' BROADCAST_ID 254 addresses every servo on the chain at once. Register 32 is
                ' written 1 before the new goals are sent, then 150 (fast) or 50 after them.
                UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, 32, 1)

                ' Move the arm
                taaSimulatedArmAngles.sngShoulder = ftnConvertTo180(taaSimulatedArmAngles.sngShoulder)
                taaSimulatedArmAngles.sngElbow = ftnConvertTo180(taaSimulatedArmAngles.sngElbow)
                ftnSetShoulderAngle(taaSimulatedArmAngles.sngShoulder, boolFast, False)
                ' The elbow servo gets its angle relative to the desired shoulder: elbow 90 with
                ' shoulder 30 sends 60.
                ftnSetElbowAngle(taaSimulatedArmAngles.sngElbow - taaDesiredArmAngles.sngShoulder, boolFast, False)
                ftnSetWristRotateAngle(taaSimulatedArmAngles.sngWristRotate, boolFast, False)
                ftnSetGripperAngle(taaSimulatedArmAngles.sngGripperOpening, boolFast, False)
                If boolFast Then
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, 32, MAXNUM_TXPARAM)
                Else
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, 32, 50)
                End If

                ' Access is held until the arm stops, so no other caller can send goals mid-move.
                subWait_ForArmToStopMoving(False)
                strStatusDriving = " "
                boolArmMoving = False

                If boolDebugArm Then
                    frmDebug.subWriteLogs(" subMoveArmToNewAngles :     Shoulder Desired  " & taaDesiredArmAngles.sngShoulder & "  , Actual " & taaArmAngles.sngShoulder)
                    frmDebug.subWriteLogs(" subMoveArmToNewAngles :        Elbow Desired  " & taaDesiredArmAngles.sngElbow & "  , Actual " & taaArmAngles.sngElbow)
                End If
                tpcGripperEnd = tjcJointCoordinates.tpcGripperEnd
                subReleaseArmAccess()
            End If

        Catch excError As Exception
            ' Clearing both flags here keeps a failed move from blocking later callers.
            boolArmInterfaceBusy = False
            boolArmMoving = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subMoveArmToNewAngles :  " & excError.ToString)
            subReleaseArmAccess()
        End Try

    End Sub

End Class
