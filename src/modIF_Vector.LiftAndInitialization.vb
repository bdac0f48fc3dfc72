' Supports a Vector robot: it works out the robot's pose from a recognized landmark, raises and
' lowers the lift, drives to a known object and picks it up, approaches a cube, and connects and
' initializes the robot. Pose finding walks the landmark table in order and derives a pose whose
' uncertainty scales with distance. Pick-up and initialization read and write shared module flags
' (stop, shutdown, connected, busy), which block re-entry and are reset on exit and on exception.
' Initialization must connect first, then gain control, and only then set up vision, camera,
' custom objects, head and battery.
Imports System.Speech.Synthesis
Imports System.Reflection

Imports Anki.Vector
Imports Anki.Vector.Types

Imports Microsoft.Azure.CognitiveServices.Vision.ComputerVision
Imports Microsoft.Rest


Partial Public Module modIF_Vector
    'This module is for control of the Vector robot

    Private Function ftnFindPoseFromVectorObject(ByRef tirVectorObject As typeImageRecognized, tbpReferencePose As typeBotPose, ByRef boolValidLocation As Boolean) As typeBotPose
        ' Because this constant is True, the pose and failure logs below are written even when
        ' boolDebugVectorIF is off.
        Const boolLocalDebug As Boolean = True


        Dim sngBearing As Single
        Dim tlmLmDetail As typeLandMark

        'This function is finds the2 location of TorreRio based on a recognized landmark
        'INPUT PARAMETERS: 
        '   eisImageRecognized object with the following properties used by this routine:
        '       Name: Name of landmark recognized
        '       tmcImageLocation:  Ceiling coordinates of the recognized landmark
        'OUTPUT PARAMETERS:
        '   tbpBotPose : estimated Bot pose
        '       Location with the following properties used by this routine: 
        '       intangle as integer: location Yaw
        '       tmcLocation as coordinate: location
        Try
            ' The reference pose is the default result, so a failed match or a rejected region
            ' returns the caller's pose unchanged.
            ftnFindPoseFromVectorObject = tbpReferencePose

            boolValidLocation = False
            ' Starting at -1 lets the first increment in the loop check index 0. When the loop
            ' ends, intNumber is left on the matched or last-checked entry, and that index is used
            ' to update the counters below.
            tirVectorObject.intNumber = -1
            sngBearing = ftnRelativeLandMarkBearing(tirVectorObject)

            ' The scan stops at the first entry with the same name that passes both the region
            ' check and the bearing check, at the last index, or on stop/shutdown. VB's Or does
            ' not short-circuit, so every term is evaluated on each pass.
            Do
                tirVectorObject.intNumber += 1
                tlmLmDetail = ftnGetLandMarkDetails(tirVectorObject.Name, tirVectorObject.intNumber)
                If boolDebugVectorIF Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---- ftnFindPoseFromVectorObject: " & _
                         tirVectorObject.intNumber & ":" & tirVectorObject.Name & ": sngDistanceFromBotCenter_i = " & tirVectorObject.sngDistanceFromBotCenter_i & "  @ " & sngBearing.ToString("N0") & " degrees : region/angle = " & _
                         ftnPoseWithinLMValidRegion(tbpReferencePose, tlmLmDetail) & " / " & ftnBotToLMAngleCheck(tlmLmDetail, sngBearing))
                End If
            Loop Until tirVectorObject.intNumber = UBound(tlmLandMarkArray) Or (tlmLmDetail.LandMarkName = tirVectorObject.Name And _
                ftnPoseWithinLMValidRegion(tbpReferencePose, tlmLmDetail) And _
                 ftnBotToLMAngleCheck(tlmLmDetail, sngBearing)) Or boolStop Or boolShutDown

            ' LandMarkRecognized counts every name match, whether or not it yields a pose.
            ' LandMarkValid, further down, counts only matches that yield a pose.
            If tlmLmDetail.LandMarkName = tirVectorObject.Name And tirVectorObject.Name <> "" Then tlmLandMarkArray(tirVectorObject.intNumber).LandMarkRecognized += 1
            If tlmLmDetail.LandMarkName = tirVectorObject.Name And tirVectorObject.Name <> "" Then
                strStatusDriving = "Localize " & tirVectorObject.Name
                'If a valid landmark, now check orientation, position, and distance
                If Not ftnPoseWithinLMValidRegion(tbpReferencePose, tlmLmDetail) Then
                    boolValidLocation = False
                    If boolLocalDebug Or boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---- ftnFindPoseFromVectorObject:  for " & _
                        tirVectorObject.Name & ":  Bot location outside of Object Validity Region")
                Else
                    Dim tbpTest As typeBotPose
                    ' Only when boolValidLocation comes back True after this call does the test
                    ' pose replace the reference pose.
                    tbpTest = ftnPoseFromLM(tlmLmDetail, tirVectorObject, boolValidLocation, tbpReferencePose)
                    If boolValidLocation Then
                        ' Position uncertainty is 10/12 of the distance, clamped to 10..20 and
                        ' rounded by CInt. A distance of 18 gives 15, a distance of 6 gives 5 and
                        ' is raised to 10, and a distance of 36 gives 30 and is cut to 20. X and Y
                        ' use the same value.
                        ftnFindPoseFromVectorObject = tbpTest
                        'Need to determine location uncertainty - need real data, not postulated
                        ftnFindPoseFromVectorObject.LocationUncertainty.X = CInt(Math.Min(Math.Max(10, 10 * tirVectorObject.sngDistanceFromBotCenter_i / 12), 20))
                        ftnFindPoseFromVectorObject.LocationUncertainty.Y = CInt(Math.Min(Math.Max(10, 10 * tirVectorObject.sngDistanceFromBotCenter_i / 12), 20))
                        ' Orientation uncertainty is fixed at 15 and does not depend on distance.
                        ftnFindPoseFromVectorObject.OrientationUncertainty = 15
                        tlmLandMarkArray(tirVectorObject.intNumber).LandMarkValid += 1
                        If boolLocalDebug Or boolDebugVectorIF Then frmDebug.subWritePose(ftnElapsedTimeS() & " ---- ftnFindPoseFromVectorObject: Pose for " & tirVectorObject.Name, ftnFindPoseFromVectorObject)
                    Else
                        If boolLocalDebug Or boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---- ftnFindPoseFromVectorObject:  No location determined for " & tirVectorObject.Name)
                    End If
                End If

            Else
                strStatusDriving = "Localize "

                If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ---- ftnFindPoseFromVectorObject : Unknown Or No Object for " & tirVectorObject.Name)
            End If

        Catch exException As Exception
            ' On an exception the reference pose is returned, and boolValidLocation keeps whatever
            ' value it had when the error occurred.
            ftnFindPoseFromVectorObject = tbpReferencePose
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnFindPoseFromVectorObject :  " & exException.ToString)
        End Try
    End Function

#Region " Vector Lift Control "

    Public Sub subArmUp(sngDistance As Single) 'distance specified in millimeters
        ' The target is the current lift height plus the requested millimeters. Raising passes
        ' different extra arguments to ftnArmHeight than lowering does.
        ftnArmHeight(avrVector.LiftHeightMm + sngDistance, 1, 10)
    End Sub

    Public Sub subArmDn(sngDistance As Single) 'distance specified in millimeters
        ' The target is the current lift height minus the requested millimeters.
        ftnArmHeight(avrVector.LiftHeightMm - sngDistance, 40, 40)
    End Sub

#End Region

#Region " Vector Pick Up "

    ''' <summary>
    ''' Returns False when the call is gated out, because boolResult is never set on that path.
    ''' </summary>
    Public Function ftnVectorDriveToAndPickUp(intObjectNumber As Integer) As Boolean
        Dim boolResult As Boolean
        Dim tbpObject As typeBotPose
        Dim sngDistanceFromBot As Single

        Try
            ' Find the object information
            If boolBotConnected And Not boolStop And Not boolShutDown And Not boolPickUpBusy Then
                ' The busy flag is cleared both at the end of this branch and in the Catch, so a
                ' second call made during the drive is refused with a spoken warning.
                boolPickUpBusy = True

                'calculate the object pose using the object and Bot pose as reference
                tbpObject.Location = frmArm.taoObjectArray(intObjectNumber).tmcLocation
                ' Despite its name, this variable holds the object's orientation turned by 180
                ' degrees, which ftnConvertTo360 then normalizes. The destination below is derived
                ' from this reversed pose with offsets 0 and 15.
                sngDistanceFromBot = frmArm.taoObjectArray(intObjectNumber).intOrientation + 180
                tbpObject.Orientation = ftnConvertTo360(sngDistanceFromBot)

                'Get the drive destination
                tbpDestination.Location = ftnLocationFromEstimatedPose(tbpObject, 0, 15)  'Drive by 15cm from the center of the cube
                tbpDestination.Orientation = frmArm.taoObjectArray(intObjectNumber).intOrientation

                If boolDebugVectorIF Then frmDebug.subWriteCoordinate(ftnElapsedTimeS() & "================ Drive to pre pick up location " & _
                    frmArm.taoObjectArray(intObjectNumber).strName & " at ", tbpDestination.Location)

                ' tbpBotPose and tbpDestination are module-level. Only a successful drive leads to
                ' the turn and the pick-up.
                boolResult = ftnDriveToDestinationTop(tbpBotPose, tbpDestination, True, 3, False)

                If boolResult Then
                    'Line up to the Object
                    ftnBotTurnToTarget(tbpBotPose, tbpObject.Location)
                    If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnVectorDriveToAndPickUp:  Drive Complete")

                    'Pick Up the Object
                    boolVectorPickUpInProgress = True
                    ' After the pick-up, the bot pose is overwritten with an estimate taken from
                    ' the object's reversed pose at offset 2.5, plus the object's orientation; it
                    ' is not measured.
                    ftnPickUp()
                    'Moving Forward Where we think cube is
                    tbpBotPose.Location = ftnLocationFromEstimatedPose(tbpObject, 0, 2.5)
                    tbpBotPose.Orientation = frmArm.taoObjectArray(intObjectNumber).intOrientation
                Else
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnVectorDriveToAndPickUp:  Failed")
                    strStatusDriving = " Pick Up Failed "
                End If

                boolPickUpBusy = False

            Else
                ' When the call is gated out, only the busy and stop cases speak. A disconnected
                ' robot or a shutdown returns False silently.
                If boolPickUpBusy Then
                    subSpeak("play phrase 'WARNING. I'm already doing that'")
                ElseIf boolStop Then
                    subSpeak("play phrase 'WARNING. I'm in Stop mode'")
                End If
            End If

        Catch exException As Exception
            boolResult = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnVectorDriveToAndPickUp :  " & exException.ToString)
            subSpeak("play phrase 'ERROR. Something went wrong'")
            strStatusDriving = " Pick Up Failed "
            boolPickUpBusy = False
        End Try

        Return boolResult
    End Function

#End Region

#Region "Cube Approach"

    Public Sub subGoToCube()
        'Debugging - trying to get Vector to align to cube
        Try
            ' Called only while connected, with arguments 25 and 0.
            If boolBotConnected Then avrVector.Behavior.GoToCube(25, 0)

        Catch exException As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subTurnTowardsCube :  " & exException.ToString)
        End Try

    End Sub

#End Region


#Region "Initialization"
    ''' <summary>
    ''' Returns the final connected-and-controlled state, or False after an exception.
    ''' </summary>
    Public Async Function ftnVectorInitialize() As Task(Of Boolean)
        Dim boolResult As Boolean

        Try
            Dim timeNow As DateTime = Now()
            Dim timeDif As TimeSpan = timeNow.Subtract(timeNotBusy)

            ' A busy flag older than 20 seconds is cleared, so an attempt that never finished
            ' cannot block every later call. For example, an attempt started at time t lets
            ' another call proceed from t+21, even if the first is still running.
            If timeDif.TotalSeconds > 20.0# Then boolVectorConnectBusy = False

            If Not boolVectorConnectBusy And Not boolShutDown Then
                boolVectorConnectBusy = True
                timeNotBusy = Now()

                ' The completion flags are reset here and again after the attempt, so code waiting
                ' on them does not stall on state from a failed session.
                boolVectorSpeakComplete = True
                boolVectorBatteryComplete = True
                boolArmMoveComplete = True
                boolHeadMoveComplete = True
                boolVectorPickUpInProgress = False

                Dim intStepNum As Integer = 0

                subSpeak("play phrase tick")
                strStatusDriving = "Connecting "
                ' intStepNum is always 0 at this point, so the connect step runs unless a shutdown
                ' is in progress.
                If intStepNum = 0 And Not boolShutDown Then
                    boolResult = Await ftnConnectVector().ConfigureAwait(False)
                End If

                If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnVectorInitialize :   IsConnected = " & avrVector.IsConnected())
                ' Control is requested only on a live connection that does not already hold it.
                If avrVector.IsConnected And Not avrVector.Control.HasControl And Not boolShutDown Then Await ftnControlVector().ConfigureAwait(False)

                If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnVectorInitialize :   HasControl = " & avrVector.Control.HasControl())
                ' If control could not be gained, the robot is disconnected so the next call
                ' starts a fresh connection.
                If avrVector.IsConnected And Not avrVector.Control.HasControl Then Await avrVector.Disconnect().ConfigureAwait(False)

                If avrVector.IsConnected And avrVector.Control.HasControl And Not boolShutDown Then
                    ' These setup steps run only with both a connection and control.
                    Await avrVector.Vision.DisableMotionDetection().ConfigureAwait(False)
                    Await avrVector.Vision.DisableFaceDetection().ConfigureAwait(False)

                    strStatusDriving = "Starting Camera "
                    Await avrVector.Camera.StartFeed().ConfigureAwait(False)
                    strStatusDriving = "Defining Objects "
                    Await ftnDefineCustomObjects().ConfigureAwait(False)

                    If avrVector.IsConnected And avrVector.Control.HasControl And Not boolShutDown Then
                        strStatusDriving = "Final Initializations "

                        Await ftnSetHeadAngle(999).ConfigureAwait(False)
                        ' ftnGetBattery reads only a connected robot (else 0 V, a disconnected battery)
                        boolBotConnected = True
                        Await ftnGetBattery().ConfigureAwait(False)

                    End If
                End If


                ' The final state is read back from the robot, which overrides the True set before
                ' the battery read if the connection or control was lost during setup.
                boolBotConnected = avrVector.IsConnected And avrVector.Control.HasControl

                If boolBotConnected Then strStatusDriving = "Vector Initialized " Else strStatusDriving = "Vector not Initialized.  Please wait. "

                boolVectorSpeakComplete = True
                boolVectorBatteryComplete = True
                boolArmMoveComplete = True
                boolHeadMoveComplete = True
                boolVectorPickUpInProgress = False

                If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnVectorInitialize :  boolBotConnected = " & boolBotConnected)

                boolVectorConnectBusy = False
            End If

            ' This is also returned when the busy gate skips the attempt, so a concurrent caller
            ' gets the current state.
            Return boolBotConnected

        Catch exException As Exception
            ' On an exception the busy flag and the connected flag are both cleared, so a later
            ' call can retry at once.
            strStatusDriving = "Vector Failed Initialization"
            boolVectorConnectBusy = False
            boolBotConnected = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnVectorInitialize :  " & exException.ToString)
            Return False
        End Try
    End Function

#End Region

End Module
