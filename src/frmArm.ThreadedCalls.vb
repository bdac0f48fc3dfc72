' Runs the arm's request dispatcher: other code sets shared request flags and parameter fields
' (intXAPI to intXAPI5, taaNewArmAnglesAPI), and each call to subArmApiControl serves at most one
' request, taking the first set flag in a fixed priority order. Most gripper and pickup actions
' start on new threads, some moves run on the calling thread, and the deliver request goes through
' Invoke. Relative moves (out, in, up, down) only compute target angles and raise
' boolMoveToNewAnglesAPI, so the actual move happens on a later call. boolArmApiBusy guards
' against re-entry, and boolArmDoneAPI is raised whenever a call finishes.
Imports System.Threading

Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    'Custom Public arm control structures

    'Public flags used for bot to arm interface

#Region "Threaded calls to methods in this form."

    ''' <summary>
    ''' Each call serves one request at most: the ElseIf chain stops at the first set flag, and any
    ''' lower-priority flags stay set for later calls.
    ''' </summary>
    Public Sub subArmApiControl()
        Try

            ' If a previous call still holds the busy flag, this call returns at once and does not
            ' set boolArmDoneAPI.
            If Not boolArmApiBusy Then
                boolArmApiBusy = True
                Dim strTmp As String

                'Do not perform singleton API actions if a shutdown is pending
                If boolShutDown Or boolArmClose Then
                    ' A pending shutdown or close wins over every other request, and the other
                    ' request flags are left untouched.
                    subArmExit()
                ElseIf boolCloseGripperAPI Then
                    ' Every action branch clears boolStop before starting its action.
                    boolStop = False
                    Dim CloseGripper As New Thread(AddressOf ftnCloseGripper)
                    ' The thread runs on its own, so boolArmDoneAPI is set at the end of this call
                    ' while the gripper may still be moving.
                    CloseGripper.Start(True) : boolCloseGripperAPI = False
                ElseIf boolOpenGripperAPI Then
                    boolStop = False
                    Dim OpenGripper As New Thread(AddressOf subOpenGripper)
                    OpenGripper.Start(True) : boolOpenGripperAPI = False
                ElseIf boolHomeArmAPI Then
                    boolStop = False
                    Dim HomeAgain As New Thread(AddressOf subHome)
                    HomeAgain.Start(False) : boolHomeArmAPI = False
                ElseIf boolGetAPI Then
                    boolStop = False
                    ' Invoke runs the delivery on the form's UI thread and blocks until it
                    ' returns. The pose is built from intXAPI3 and intXAPI4 through
                    ' ftnConvertToTMC, then combined with intXAPI5.
                    Dim GetDelegate As DelegateDeliverToDestination = AddressOf subDeliverObjectToDestination
                    Invoke(GetDelegate, intXAPI, intXAPI2, ftnConvertToPose(ftnConvertToTMC(intXAPI3, intXAPI4), intXAPI5))
                    boolGetAPI = False
                ElseIf boolPickUpAPI Then
                    boolStop = False
                    Dim PickupAgain As New Thread(AddressOf ftnDriveToAndGetObject)
                    ' intXAPI reaches the thread as its start argument, so it can change right
                    ' after this line without affecting the started action.
                    PickupAgain.Start(intXAPI) : boolPickUpAPI = False
                ElseIf boolPutDownAPI Then
                    boolStop = False
                    Dim PutDownAgain As New Thread(AddressOf subPutDown)
                    PutDownAgain.Start(intXAPI) : boolPutDownAPI = False
                ElseIf boolPullAPI Then
                    boolStop = False
                    Dim PullAgain As New Thread(AddressOf ftnDriveToAndPullObject)
                    PullAgain.Start(intXAPI) : boolPullAPI = False
                ElseIf boolMoveToNewAnglesAPI Then
                    boolStop = False
                    strTmp = ftnElapsedTimeS() & " subArmApiControl :   Move to new angles (shoulder,elbow,gripper) " & taaNewArmAnglesAPI.sngShoulder & ", " & taaNewArmAnglesAPI.sngElbow & ", " & taaNewArmAnglesAPI.sngGripperOpening : frmDebug.subWriteLogs(strTmp)
                    ' The move is called directly rather than on a new thread, so the busy flag
                    ' stays set for as long as this call takes.
                    subMoveArmToNewAngles(taaNewArmAnglesAPI, False)
                    boolMoveToNewAnglesAPI = False
                ElseIf boolLookUpAPI Then  'Pan camera up to look for objects
                    boolStop = False
                    Dim taaTmp As typeArmAngles
                    ' The current angles are read fresh, which keeps the gripper opening. Shoulder
                    ' and elbow are then set from the stored taaArmAngles plus 10, and only the
                    ' shoulder is passed through ftnJointAngleVerify. Example: stored shoulder -45
                    ' and elbow -120 give -35 and -110 when no limit applies.
                    taaTmp = ftnGetArmAngles(True)
                    taaTmp.sngShoulder = ftnJointAngleVerify(taaArmAngles.sngShoulder + 10)
                    taaTmp.sngElbow = taaArmAngles.sngElbow + 10
                    ' The second argument is True only when the gripper is not holding an object.
                    subMoveArmToNewAngles(taaTmp, Not (ftnGripperGraspingObject(True)))
                    boolLookUpAPI = False
                ElseIf boolLookDownAPI Then  'tilt camera down to look specifically near ground level
                    'I have chosen to do so by leaving the shoulder angle constant and raising the elbow angle.  
                    'This does introduce an upward tilt to the camera platform which presumably enhances the b-w-f effect and 
                    'speeds up convergence to the object being approached.
                    boolStop = False
                    Dim taaTmp As typeArmAngles
                    taaTmp = ftnGetArmAngles(True)
                    taaTmp.sngShoulder = ftnJointAngleVerify(taaArmAngles.sngShoulder - 10)
                    Dim sngTmp As Single
                    ' The verify is applied to the elbow-minus-shoulder difference, not to the
                    ' absolute elbow. Example: read elbow -120, new shoulder -45-10 = -55;
                    ' difference -120+55-10 = -75; elbow = -75 + -55 = -130. When no limit
                    ' applies, the elbow therefore ends 10 below its read value.
                    sngTmp = ftnJointAngleVerify(taaTmp.sngElbow - taaTmp.sngShoulder - 10)
                    taaTmp.sngElbow = sngTmp + taaTmp.sngShoulder
                    subMoveArmToNewAngles(taaTmp, Not (ftnGripperGraspingObject(True)))
                    boolLookDownAPI = False

                ElseIf boolArmOut Then  'extend arm outward from body (baseline at elbow-angle = -120, shoulder-angle = -45)
                    boolStop = False
                    Dim tmpStructure As typeJointCoordinate
                    ' Forward kinematics on the stored angles gives the gripper tip. The tip is
                    ' shifted along Y by intXAPI and solved back into angles. Example: tip Y 300
                    ' with intXAPI 50 gives a target of Y 350 with Z unchanged.
                    tmpStructure = ftnForwardKinematicsCoordinates(taaArmAngles)
                    tmpStructure.tpcGripperEnd.Y += intXAPI
                    taaNewArmAnglesAPI = ftnAnglesToPlaceGripperAtPoint(tmpStructure.tpcGripperEnd, True)
                    ' Setting this flag defers the move: the ElseIf chain means it runs on the
                    ' next call, not on this one.
                    boolMoveToNewAnglesAPI = True
                    boolArmOut = False
                ElseIf boolArmIn Then  'retract arm backward towards body
                    boolStop = False
                    Dim tmpStructure As typeJointCoordinate
                    tmpStructure = ftnForwardKinematicsCoordinates(taaArmAngles)
                    ' Same as the outward case, with Y reduced by intXAPI.
                    tmpStructure.tpcGripperEnd.Y -= intXAPI
                    taaNewArmAnglesAPI = ftnAnglesToPlaceGripperAtPoint(tmpStructure.tpcGripperEnd, True)
                    boolMoveToNewAnglesAPI = True
                    boolArmIn = False
                ElseIf boolArmDown Then  'lower arm toward ground
                    boolStop = False
                    Dim tmpStructure As typeJointCoordinate
                    tmpStructure = ftnForwardKinematicsCoordinates(taaArmAngles)
                    ' Z is reduced by intXAPI while Y stays put, so the tip drops straight down;
                    ' the move follows on the next call.
                    tmpStructure.tpcGripperEnd.Z -= intXAPI
                    taaNewArmAnglesAPI = ftnAnglesToPlaceGripperAtPoint(tmpStructure.tpcGripperEnd, True)
                    boolMoveToNewAnglesAPI = True
                    boolArmDown = False
                ElseIf boolArmUp Then  'raise arm upward from ground
                    boolStop = False
                    Dim tmpStructure As typeJointCoordinate
                    tmpStructure = ftnForwardKinematicsCoordinates(taaArmAngles)
                    ' Z is raised by intXAPI, and the move is deferred the same way.
                    tmpStructure.tpcGripperEnd.Z += intXAPI
                    taaNewArmAnglesAPI = ftnAnglesToPlaceGripperAtPoint(tmpStructure.tpcGripperEnd, True)
                    boolMoveToNewAnglesAPI = True
                    boolArmUp = False
                ElseIf boolPointLocate Then
                    boolStop = False
                    Dim pcTmp As typePointCoordinate
                    Dim boolFacedTarget As Boolean
                    ' The object chosen by intXAPI in taoObjectArray is turned into a point from
                    ' its location, its height and the bot pose. That point and the same index
                    ' then go to ftnPointAndLocate, which can set boolFacedTarget by reference.
                    pcTmp = ftnConvertLocationToPointCoordinate(tbpBotPose, taoObjectArray(intXAPI).tmcLocation, taoObjectArray(intXAPI).intObjectHeight)
                    pcTmp = ftnPointAndLocate(tbpBotPose, pcTmp, intXAPI, boolFacedTarget, False, 999) : boolPointLocate = False


                ElseIf frmTorreRioTop.frmMain.boolArmTest Then
                    Dim cdsTmp As typeJointCoordinate
                    Dim cdsReported As typeJointCoordinate
                    Beep()
                    boolStop = False
                    cdsTmp.tpcGripperEnd.Z = 647
                    cdsTmp.tpcGripperEnd.Y = 369
                    taaNewArmAnglesAPI = ftnAnglesToPlaceGripperAtPoint(cdsTmp.tpcGripperEnd, True)
                    subMoveArmToNewAngles(taaNewArmAnglesAPI, False)
                    Beep()

                    ' Re-reading the angles here overwrites the shared taaArmAngles that the
                    ' relative-move branches use as their base.
                    taaArmAngles = ftnGetArmAngles(True) : cdsReported = ftnForwardKinematicsCoordinates(taaArmAngles)
                    frmDebug.subWriteLogs(" subArmApiControl: Shoulder / Elbow Angles =  " & taaArmAngles.sngShoulder & " / " & taaArmAngles.sngElbow)
                    frmDebug.subWriteLogs("Elbow at " & cdsTmp.tpcElbow.Y & ", " & cdsTmp.tpcElbow.Z & " Desired / Reported = " & cdsReported.tpcElbow.Y & ", " & cdsReported.tpcElbow.Z)
                    frmDebug.subWriteLogs("Gripper at " & cdsTmp.tpcGripperEnd.Y & ", " & cdsTmp.tpcGripperEnd.Z & " Desired / Reported = " & cdsReported.tpcGripperEnd.Y & ", " & cdsReported.tpcGripperEnd.Z)
                    MsgBox("Gripper at " & cdsTmp.tpcGripperEnd.Y & ", " & cdsTmp.tpcGripperEnd.Z & " Desired / Reported = " & cdsReported.tpcGripperEnd.Y & ", " & cdsReported.tpcGripperEnd.Z)

                    cdsTmp.tpcGripperEnd.Z = 351
                    cdsTmp.tpcGripperEnd.Y = 521
                    taaNewArmAnglesAPI = ftnAnglesToPlaceGripperAtPoint(cdsTmp.tpcGripperEnd, True)
                    subMoveArmToNewAngles(taaNewArmAnglesAPI, False)
                    Beep()

                    taaArmAngles = ftnGetArmAngles(True) : cdsReported = ftnForwardKinematicsCoordinates(taaArmAngles)
                    frmDebug.subWriteLogs(" subArmApiControl: Shoulder / Elbow Angles =  " & taaArmAngles.sngShoulder & " / " & taaArmAngles.sngElbow)
                    frmDebug.subWriteLogs("Elbow at " & cdsTmp.tpcElbow.Y & ", " & cdsTmp.tpcElbow.Z & " Desired / Reported = " & cdsReported.tpcElbow.Y & ", " & cdsReported.tpcElbow.Z)
                    frmDebug.subWriteLogs("Gripper at " & cdsTmp.tpcGripperEnd.Y & ", " & cdsTmp.tpcGripperEnd.Z & " Desired / Reported = " & cdsReported.tpcGripperEnd.Y & ", " & cdsReported.tpcGripperEnd.Z)
                    MsgBox("Gripper at " & cdsTmp.tpcGripperEnd.Y & ", " & cdsTmp.tpcGripperEnd.Z & " Desired / Reported = " & cdsReported.tpcGripperEnd.Y & ", " & cdsReported.tpcGripperEnd.Z)

                    cdsTmp.tpcGripperEnd.Z = 139
                    cdsTmp.tpcGripperEnd.Y = 345
                    taaNewArmAnglesAPI = ftnAnglesToPlaceGripperAtPoint(cdsTmp.tpcGripperEnd, True)
                    subMoveArmToNewAngles(taaNewArmAnglesAPI, False)
                    Beep()

                    taaArmAngles = ftnGetArmAngles(True) : cdsReported = ftnForwardKinematicsCoordinates(taaArmAngles)
                    frmDebug.subWriteLogs(" subArmApiControl: Shoulder / Elbow Angles =  " & taaArmAngles.sngShoulder & " / " & taaArmAngles.sngElbow)
                    frmDebug.subWriteLogs("Elbow at " & cdsTmp.tpcElbow.Y & ", " & cdsTmp.tpcElbow.Z & " Desired / Reported = " & cdsReported.tpcElbow.Y & ", " & cdsReported.tpcElbow.Z)
                    frmDebug.subWriteLogs("Gripper at " & cdsTmp.tpcGripperEnd.Y & ", " & cdsTmp.tpcGripperEnd.Z & " Desired / Reported = " & cdsReported.tpcGripperEnd.Y & ", " & cdsReported.tpcGripperEnd.Z)
                    MsgBox("Gripper at " & cdsTmp.tpcGripperEnd.Y & ", " & cdsTmp.tpcGripperEnd.Z & " Desired / Reported = " & cdsReported.tpcGripperEnd.Y & ", " & cdsReported.tpcGripperEnd.Z)

                    ' The test flag lives on the main form and is cleared only after all three
                    ' targets have run.
                    frmTorreRioTop.frmMain.boolArmTest = False

                ElseIf frmTorreRioTop.frmMain.boolArmHorizontal Then
                    Dim newAngles As typeArmAngles
                    Beep()
                    boolStop = False
                    ' Zero shoulder and elbow angles with the gripper at sngGripperOpenAngle.
                    newAngles.sngShoulder = 0
                    newAngles.sngElbow = 0
                    newAngles.sngGripperOpening = sngGripperOpenAngle
                    subMoveArmToNewAngles(newAngles, Not (ftnGripperGraspingObject(True)))
                    Beep()
                    frmTorreRioTop.frmMain.boolArmHorizontal = False

                End If
                ' This runs after any branch, and also when no flag was set, so boolArmDoneAPI
                ' becomes True on every call that got past the busy check.
                boolArmDoneAPI = True : boolArmApiBusy = False
            End If

        Catch ex As Exception
            ' The flags are reset here as well, so an exception does not leave the dispatcher
            ' locked as busy for every later call.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subArmApiControl :  " & ex.ToString)
            boolArmDoneAPI = True : boolArmApiBusy = False
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Frees the designer components, then the base form. The Finally block makes the base Dispose
    ''' run even if components.Dispose throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
