' Keeps the arm's geometry settings in step with the form's spin boxes and option buttons, draws a
' scaled side view of the arm and gripper on pbxArm, and runs the drive-to-object, pick-up and
' pull sequences. The setting handlers write shared fields such as intShoulderToElbow_mm and
' intArmLength_mm and raise boolSettingsChanged. The drawing routines read intArmLength_mm and
' tjcJointCoordinates to scale and place each segment. Methods that may be called from other
' threads re-enter themselves through Invoke so the controls are touched on the UI thread. The
' sequences use boolGetObjectBusy, boolStop and boolShutDown as gates, and ftnDriveToAndGetObject
' and ftnDriveToAndPullObject both drive with ftnDriveToObject and go on to the gripping step only
' when it returns True.
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    Private Sub updnShoulderBaseZ_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnShoulderBaseZ.ValueChanged
        Try
            ' Any change to this spin box clears boolLocationFocused, whether the user typed it or
            ' code set it.
            boolLocationFocused = False
            ' Value can also change from code, so testing Focused keeps such changes from being
            ' stored back or marking the settings as changed.
            If updnShoulderBaseZ.Focused Then
                boolSettingsChanged = True
                intShoulderBaseZ_mm = updnShoulderBaseZ.Value
            End If
        Catch excError As Exception
            ' Exceptions are logged with the elapsed time and swallowed, so a failed handler
            ' leaves the field as it was.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnShoulderBaseZ_ValueChanged :  " & excError.ToString)
        End Try

    End Sub
    Private Sub updnFlexFactor_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnShoulderFlexFactor.ValueChanged
        Try
            boolLocationFocused = False
            If updnShoulderFlexFactor.Focused Then
                boolSettingsChanged = True
                sngArmShoulderFlexFactor = updnShoulderFlexFactor.Value
            End If
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnFlexFactor_ValueChanged :  " & excError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A double-click on this box sets the main form's boolArmHorizontal flag and leaves the value
    ''' itself alone.
    ''' </summary>
    Private Sub updnFlexFactor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnShoulderFlexFactor.MouseDoubleClick
        Try
            boolLocationFocused = False
            frmTorreRioTop.frmMain.boolArmHorizontal = True
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnFlexFactor_Click :  " & excError.ToString)
        End Try
    End Sub

    Private Sub updnElbowFlexFactor_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnElbowFlexFactor.ValueChanged
        Try
            boolLocationFocused = False
            If updnElbowFlexFactor.Focused Then
                boolSettingsChanged = True
                sngArmElbowFlexFactor = updnElbowFlexFactor.Value
            End If
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnElbowFlexFactor_ValueChanged :  " & excError.ToString)
        End Try
    End Sub
    Private Sub updnElbowFlexFactor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnElbowFlexFactor.MouseDoubleClick
        Try
            boolLocationFocused = False
            frmTorreRioTop.frmMain.boolArmHorizontal = True
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnElbowFlexFactor_Click :  " & excError.ToString)
        End Try
    End Sub

    Private Sub updnShoulderElbow_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updnShoulderElbow.ValueChanged
        Try
            boolLocationFocused = False
            If updnShoulderElbow.Focused Then
                boolSettingsChanged = True
                intShoulderToElbow_mm = updnShoulderElbow.Value
            End If
            ' The total reach is recomputed on every change, even unfocused ones, so it always
            ' follows the three stored lengths. For example, 150 + 160 + 90 gives 400 mm. The
            ' drawing scale and the reach in ftnDriveToObject both depend on this total.
            intArmLength_mm = intShoulderToElbow_mm + intElbowToWristR_mm + 0 + intWristToGripperEnd_mm
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnShoulderElbow_ValueChanged :  " & excError.ToString)
        End Try
    End Sub
    Private Sub upDnEbowToWristR_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles upDnEbowToWristR.ValueChanged
        Try
            boolLocationFocused = False
            If upDnEbowToWristR.Focused Then
                boolSettingsChanged = True
                intElbowToWristR_mm = upDnEbowToWristR.Value
            End If
            ' This is the same total as in the shoulder-to-elbow handler, kept current whichever
            ' length changes.
            intArmLength_mm = intShoulderToElbow_mm + intElbowToWristR_mm + 0 + intWristToGripperEnd_mm
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In upDnEbowToWristR_ValueChanged :  " & excError.ToString)
        End Try
    End Sub
    Private Sub updnWristToGripperEnd_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnWristToGripperEnd.ValueChanged
        Try
            boolLocationFocused = False
            If updnWristToGripperEnd.Focused Then
                boolSettingsChanged = True
                intWristToGripperEnd_mm = updnWristToGripperEnd.Value
            End If
            intArmLength_mm = intShoulderToElbow_mm + intElbowToWristR_mm + 0 + intWristToGripperEnd_mm
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnWristToGripperEnd_ValueChanged :  " & excError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The handler is wired to Click rather than CheckedChanged. The flag is toggled and Checked
    ''' forced to match, so a second click unchecks the option, which a radio button would not do by
    ''' itself. The display is then refreshed through subDisplayDynaParameters.
    ''' </summary>
    Private Sub radio4Servo_CheckedChanged(sender As Object, e As EventArgs) Handles radio4Servo.Click
        boolEnable4ServoShoulder = Not boolEnable4ServoShoulder
        radio4Servo.Checked = boolEnable4ServoShoulder
        boolSettingsChanged = True
        subDisplayDynaParameters(True)
    End Sub

    ''' <summary>
    ''' This uses the same click-toggle pattern as radio4Servo but does not refresh the display.
    ''' </summary>
    Private Sub radioCoolDownEnable_CheckedChanged(sender As Object, e As EventArgs) Handles radioCoolDownEnable.Click
        boolEnableCoolDown = Not boolEnableCoolDown
        radioCoolDownEnable.Checked = boolEnableCoolDown
        boolSettingsChanged = True
    End Sub

    Private Sub UpDnGripperRangeDegrees_ValueChanged(sender As Object, e As EventArgs) Handles upDnGripperRangeDegrees.ValueChanged
        ' Unlike the other handlers, this one clears boolLocationFocused only for focused edits.
        If upDnGripperRangeDegrees.Focused Then
            boolLocationFocused = False
            intGripperRangeDegrees = upDnGripperRangeDegrees.Value
            boolSettingsChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Redraws the whole arm. It clears the picture box, draws segments from shoulder to elbow,
    ''' from elbow to the pre-offset wrist point and on to the wrist, then draws two gripper fingers
    ''' spaced by the current opening. Nothing is drawn while shutting down, when the arm is
    ''' disabled or when the form is hidden. Because it paints through CreateGraphics, the picture
    ''' is not retained and is lost on the next repaint of pbxArm.
    ''' </summary>
    Public Sub subDrawArm()

        Try
            ' When called off the UI thread, the method hands itself to Invoke, and the drawing
            ' happens in that nested call.
            If Me.InvokeRequired Then
                Dim d As New DelegateDrawArm(AddressOf subDrawArm)
                Me.Invoke(d, New Object() {New Object})
            Else
                If boolShutDown Or Not boolEnableArm Or Not Me.Visible Then Exit Sub

                ' erase screen
                Using g As Graphics = pbxArm.CreateGraphics
                    g.Clear(Color.LightGray)
                End Using

                ' Start and end are the same point here, so no line is drawn, but the end circle
                ' marks the shoulder. The segment numbers 2, 3, 4 and 6 are compared with
                ' intArmSegmentSelect to colour the selected part green.
                subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcShoulder, 2, False)
                subDrawArmVector(tjcJointCoordinates.tpcShoulder, tjcJointCoordinates.tpcElbow, 2, False)
                subDrawArmVector(tjcJointCoordinates.tpcElbow, tjcJointCoordinates.tpcWristRotateB4Offset, 3, False)
                subDrawArmVector(tjcJointCoordinates.tpcWristRotateB4Offset, tjcJointCoordinates.tpcWrist, 4, False)

                Dim tpcTemp As typePointCoordinate, tpcTemp2 As typePointCoordinate

                ' Each finger root lies half the gripper width from the wrist. It is passed to
                ' ftnPointFromPoint at the elbow angle plus 90 here and minus 90 below, so a 40 mm
                ' opening puts each root 20 mm out on opposite sides.
                tpcTemp = ftnPointFromPoint(tjcJointCoordinates.tpcWrist, ftnGripperDegreesToWidth(taaArmAngles.sngGripperOpening) / 2, taaArmAngles.sngElbow + 90, 0)
                subDrawArmVector(tjcJointCoordinates.tpcWrist, tpcTemp, 6, False)

                ' Each finger then runs intWristToGripperEnd_mm from its root at the plain elbow
                ' angle, so both fingers use the same direction.
                tpcTemp2 = ftnPointFromPoint(tpcTemp, intWristToGripperEnd_mm, taaArmAngles.sngElbow, 0)
                subDrawArmVector(tpcTemp, tpcTemp2, 6, False)

                tpcTemp = ftnPointFromPoint(tjcJointCoordinates.tpcWrist, ftnGripperDegreesToWidth(taaArmAngles.sngGripperOpening) / 2, taaArmAngles.sngElbow - 90, 0)
                subDrawArmVector(tjcJointCoordinates.tpcWrist, tpcTemp, 6, False)

                tpcTemp2 = ftnPointFromPoint(tpcTemp, intWristToGripperEnd_mm, taaArmAngles.sngElbow, 0)
                subDrawArmVector(tpcTemp, tpcTemp2, 6, False)

            End If
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subDrawArm :  " & excError.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Draws one segment as an 8-pixel line in the Y-Z plane, with a circle at its end. The colour
    ''' is chosen in order: crimson when boolError is set, green when intArmSegment equals
    ''' intArmSegmentSelect, otherwise black.
    ''' </summary>
    Public Sub subDrawArmVector(tpcStartCoordinate As typePointCoordinate, tpcEndCoordinate As typePointCoordinate, intArmSegment As Integer, boolError As Boolean)

        Try
            If Me.InvokeRequired Then
                Dim d As New DelegateDrawArmVector(AddressOf subDrawArmVector)
                Me.Invoke(d, New Object() {tpcStartCoordinate, tpcEndCoordinate, intArmSegment, boolError})
            Else
                Dim sngScaleFactor As Single

                ' The scale is in pixels per millimetre, sized so the full arm length spans half
                ' the box height. With a 400 px box and a 400 mm arm this gives 0.5, so a 200 mm
                ' segment is drawn 100 px long.
                sngScaleFactor = pbxArm.Height / intArmLength_mm / 2

                ' The circle gets the raw model coordinates, before the conversion below.
                ' subDrawSmallCircleArm applies the same scaling itself, so moving this call after
                ' the conversion would scale the point twice.
                subDrawSmallCircleArm(tpcEndCoordinate, True)
                ' Coordinates are taken relative to the shoulder base, scaled, then shifted so the
                ' base lands a quarter of the box width across and half its height down.
                tpcStartCoordinate.X = CInt(pbxArm.Width * 0.25 + (tpcStartCoordinate.X - tjcJointCoordinates.tpcShoulderBase.X) * sngScaleFactor)
                tpcStartCoordinate.Y = CInt(pbxArm.Width * 0.25 + (tpcStartCoordinate.Y - tjcJointCoordinates.tpcShoulderBase.Y) * sngScaleFactor)
                tpcStartCoordinate.Z = CInt(pbxArm.Height * 0.5 + (tpcStartCoordinate.Z - tjcJointCoordinates.tpcShoulderBase.Z) * sngScaleFactor)
                ' Screen Y grows downward, so Z is flipped to make higher points appear higher.
                tpcStartCoordinate.Z = pbxArm.Height - tpcStartCoordinate.Z

                tpcEndCoordinate.X = CInt(pbxArm.Width * 0.25 + (tpcEndCoordinate.X - tjcJointCoordinates.tpcShoulderBase.X) * sngScaleFactor)
                tpcEndCoordinate.Y = CInt(pbxArm.Width * 0.25 + (tpcEndCoordinate.Y - tjcJointCoordinates.tpcShoulderBase.Y) * sngScaleFactor)
                tpcEndCoordinate.Z = CInt(pbxArm.Height * 0.5 + (tpcEndCoordinate.Z - tjcJointCoordinates.tpcShoulderBase.Z) * sngScaleFactor)
                tpcEndCoordinate.Z = pbxArm.Height - tpcEndCoordinate.Z
                Using g As Graphics = pbxArm.CreateGraphics
                    If boolError Then
                        Using pen As New Pen(Brushes.Crimson)
                            pen.Width = 8
                            g.DrawLine(pen, tpcStartCoordinate.Y, tpcStartCoordinate.Z, tpcEndCoordinate.Y, tpcEndCoordinate.Z)
                        End Using
                    ElseIf intArmSegment = intArmSegmentSelect Then
                        Using pen As New Pen(Brushes.Green)
                            pen.Width = 8
                            g.DrawLine(pen, tpcStartCoordinate.Y, tpcStartCoordinate.Z, tpcEndCoordinate.Y, tpcEndCoordinate.Z)
                        End Using
                    Else
                        Using pen As New Pen(Brushes.Black)
                            pen.Width = 8
                            g.DrawLine(pen, tpcStartCoordinate.Y, tpcStartCoordinate.Z, tpcEndCoordinate.Y, tpcEndCoordinate.Z)
                        End Using
                    End If

                    g.Flush()
                End Using
            End If
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDrawArmVector :  " & excError.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Marks a joint with a filled circle, blue when boolBlue is set and green otherwise, using the
    ''' same scale and origin as subDrawArmVector.
    ''' </summary>
    Public Sub subDrawSmallCircleArm(tpcCoordinate As typePointCoordinate, boolBlue As Boolean)
        Try
            If Me.InvokeRequired Then
                Dim d As New DelegateDrawSmallCircle(AddressOf subDrawSmallCircleArm)
                Me.Invoke(d, New Object() {tpcCoordinate, boolBlue})
            Else
                Dim sngScaleFactor As Single

                sngScaleFactor = pbxArm.Height / intArmLength_mm / 2

                tpcCoordinate.X = CInt(pbxArm.Width * 0.25 + (tpcCoordinate.X - tjcJointCoordinates.tpcShoulderBase.X) * sngScaleFactor)
                tpcCoordinate.Y = CInt(pbxArm.Width * 0.25 + (tpcCoordinate.Y - tjcJointCoordinates.tpcShoulderBase.Y) * sngScaleFactor)
                tpcCoordinate.Z = CInt(pbxArm.Height * 0.5 + (tpcCoordinate.Z - tjcJointCoordinates.tpcShoulderBase.Z) * sngScaleFactor)
                tpcCoordinate.Z = pbxArm.Height - tpcCoordinate.Z
                ' Nothing is drawn when the converted point equals the shoulder base's stored Y
                ' and Z.
                If tpcCoordinate.Y = tjcJointCoordinates.tpcShoulderBase.Y And tpcCoordinate.Z = tjcJointCoordinates.tpcShoulderBase.Z Then
                Else

                    Using g As Graphics = pbxArm.CreateGraphics
                        If boolBlue Then
                            ' The bounding box starts 12 px left of and above the point and uses
                            ' constTorqueEnable as both width and height.
                            g.DrawArc(Pens.Blue, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, constTorqueEnable, constTorqueEnable, 0, 360)
                            g.FillEllipse(Brushes.Blue, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, constTorqueEnable, constTorqueEnable)
                        Else
                            g.DrawArc(Pens.Green, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, constTorqueEnable, constTorqueEnable, 0, 360)
                            g.FillEllipse(Brushes.Green, tpcCoordinate.Y - 12, tpcCoordinate.Z - 12, constTorqueEnable, constTorqueEnable)
                        End If

                        g.Flush()
                    End Using
                End If
            End If
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDrawSmallCircleArm :  " & excError.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Maps a gripper servo angle linearly to a finger opening, where sngGripperClosedAngle gives 0
    ''' and sngGripperOpenAngle gives 55. With closed 100, open 40 and an input of 70 degrees, (100
    ''' - 70) * 55 / 60 = 27.5.
    ''' </summary>
    Public Function ftnGripperDegreesToWidth(ByRef sngDegrees As Single) As Single
        Try
            ftnGripperDegreesToWidth = (sngGripperClosedAngle - sngDegrees) * 55 / (sngGripperClosedAngle - sngGripperOpenAngle)
            ' Angles beyond either end are clamped, so the result stays within 0 to 55.
            ftnGripperDegreesToWidth = Math.Min(Math.Max(ftnGripperDegreesToWidth, 0), 55)
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnGripperDegreesToWidth :  " & excError.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Runs the full fetch: home the arm, set the torque limit, call ftnStartScannerAndRcc, drive
    ''' to the object, then pick it up locally or send a pickup command. It returns True when the
    ''' drive succeeds and, outside vector mode, the local pick-up also succeeds.
    ''' </summary>
    Public Function ftnDriveToAndGetObject(intObjectNumber As Integer) As Boolean

        Try
            ftnDriveToAndGetObject = False
            ' Marshalling to the UI thread is skipped when boolVectorSelected is set, so in that
            ' mode the sequence runs on the calling thread.
            If Me.InvokeRequired And Not boolVectorSelected Then
                frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  INVOKE ")
                Dim d As New DelegateGetObject(AddressOf ftnDriveToAndGetObject)
                Me.Invoke(d, New Object() {intObjectNumber})
            ElseIf Not boolGetObjectBusy And Not boolStop And Not boolShutDown Then
                ' boolGetObjectBusy stops a second fetch or pull from starting while this one
                ' runs. It is cleared on every exit from this branch, including the Catch.
                boolGetObjectBusy = True
                subHome(True)
                Call subSetTorqueLimit(10)
                ' In simulated movement the OrElse skips the scanner start. Otherwise the drive is
                ' tried only if ftnStartScannerAndRcc returns True, and the result stays False
                ' when it does not.
                If boolSimulatedMovement OrElse ftnStartScannerAndRcc() Then
                    Me.Refresh()
                    ftnDriveToAndGetObject = ftnDriveToObject(intObjectNumber)
                End If
                If ftnDriveToAndGetObject Then
                    ' In vector mode only the pickup command is sent and its return value is not
                    ' checked, so success here reflects the drive alone.
                    If boolVectorSelected Then
                        ftnSendCommand("pickup")
                    Else
                        ftnDriveToAndGetObject = ftnLocateAndPickUp(intObjectNumber)
                    End If
                Else
                    frmDebug.subWriteLogs(" ftnDriveToAndGetObject2:  DriveTo Failed ")
                End If
                ' subCloseRcc runs whether or not the drive or pickup worked.
                frmTorreRioTop.frmMain.subCloseRcc()
                boolGetObjectBusy = False
                If ftnDriveToAndGetObject Then
                    frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  Complete ")
                Else
                    frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  Failed ")
                End If
            Else
                frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  Failed = " & boolGetObjectBusy & ", boolStop = " & boolStop)
            End If
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnDriveToAndGetObject :  " & excError.ToString)
            boolGetObjectBusy = False
        End Try
    End Function
    ''' <summary>
    ''' Drives to the object and pulls it, with one retry. On failure the load is reduced, the
    ''' gripper opened and the arm homed before driving and pulling again.
    ''' </summary>
    Public Function ftnDriveToAndPullObject(intObjectNumber As Integer) As Boolean

        Try
            ftnDriveToAndPullObject = False
            If Me.InvokeRequired Then
                Dim d As New DelegateDriveToAndPullObject(AddressOf ftnDriveToAndPullObject)
                Me.Invoke(d, New Object() {intObjectNumber})
            ElseIf Not boolGetObjectBusy And Not boolStop And Not boolShutDown Then
                ftnDriveToAndPullObject = ftnDriveToObject(intObjectNumber)
                ' Pulling is attempted only when the drive returned True.
                If ftnDriveToAndPullObject Then ftnDriveToAndPullObject = ftnLocateAndPull(intObjectNumber)
                If Not ftnDriveToAndPullObject Then
                    frmDebug.subWriteLogs(" ftnDriveToAndGetObject:  Failed - retrying ")
                    Call subReduceLoad(5000, True)
                    Call subOpenGripper(True)
                    subHome(True)
                    ftnDriveToAndPullObject = ftnDriveToObject(intObjectNumber)
                    If ftnDriveToAndPullObject Then ftnDriveToAndPullObject = ftnLocateAndPull(intObjectNumber)
                End If
                If ftnDriveToAndPullObject Then
                    frmDebug.subWriteLogs(" ftnDriveToAndPullObject:  Success")
                End If
                ' The flag is cleared here because ftnDriveToObject sets it; otherwise later
                ' fetches and pulls would be refused.
                boolGetObjectBusy = False
            End If
        Catch excError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnDriveToAndPullObject :  " & excError.ToString)
            boolGetObjectBusy = False
            ftnDriveToAndPullObject = False
        End Try
    End Function
    ''' <summary>
    ''' Computes a standoff point in front of the object from the arm's reach, drives the bot there,
    ''' then turns it toward the object. The result is the outcome of ftnDriveToDestinationTop, and
    ''' the load is reduced afterwards either way.
    ''' </summary>
    Public Function ftnDriveToObject(intObjectNumber As Integer) As Boolean
        ' Intended to park the bot in a position that straddles the object to be picked up.  Additional code will ensure that the bot will be correctly positioned.
        Try
            ftnDriveToObject = False
            If Not boolStop And Not boolShutDown Then
                boolGetObjectBusy = True
                subHome(True)
                Call subSetTorqueLimit(10)
                ' The object is selected in frmObjects only when the scanner starts, but the drive
                ' below runs regardless.
                If ftnStartScannerAndRcc() Then
                    frmObjects.UpDnObject.Value = intObjectNumber
                    Me.Refresh()
                End If
                Dim tbpCurrentPose As typeBotPose
                Dim sngObjectToArmShoulder_mm As Integer
                Dim dblXDistance_mm As Double
                Dim sngShoulderDistanceFromPerpendicularToObjectFace_mm As Double

                tbpCurrentPose.Location = taoObjectArray(intObjectNumber).tmcLocation
                ' The pose is placed on the object but turned 180 degrees from its orientation.
                ' ftnConvertTo360 brings the sum back into its range before the standoff is
                ' projected from this pose.
                Dim sngOrientation As Single = taoObjectArray(intObjectNumber).intOrientation + 180
                tbpCurrentPose.Orientation = ftnConvertTo360(sngOrientation)

                sngObjectToArmShoulder_mm = taoObjectArray(intObjectNumber).intObjectHeight + taoObjectArray(intObjectNumber).intGripOffsetZ_mm - tjcJointCoordinates.tpcShoulderBase.Z + 24.3 ' 24.3 to set positioning in centre of object but not the shoulder 24.3 is absolute min to keep the shoulder on top of the object
                ' The horizontal reach comes from Pythagoras, with the full arm length as the
                ' hypotenuse and the height difference as the other side. A 400 mm arm and a 240
                ' mm height give sqrt(160000 - 57600) = 320 mm.
                dblXDistance_mm = Math.Sqrt(intArmLength_mm ^ 2 - sngObjectToArmShoulder_mm ^ 2)
                ' The standoff subtracts 50 mm and the object's Y grip offset and adds the
                ' shoulder base Y offset, so offsets of 20 and 30 turn 320 into 280 mm. The next
                ' step divides by 25.4 to get inches and raises anything under 18 to 18, so 280 mm
                ' (about 11 in) becomes 18.
                sngShoulderDistanceFromPerpendicularToObjectFace_mm = dblXDistance_mm - 50 - taoObjectArray(intObjectNumber).intGripOffsetY_mm + intShoulderBaseY_mm
                ' must have the final in-front of object position above the object so that it has a top view of the object to work with
                tbpDestination.Location = ftnLocationFromEstimatedPose(tbpCurrentPose, 0, Math.Max(18, sngShoulderDistanceFromPerpendicularToObjectFace_mm / 25.4)) ' aligns to the gap between perfect position and the object
                ' The destination faces the object's own orientation, the reverse of the pose used
                ' to place it.
                tbpDestination.Orientation = taoObjectArray(intObjectNumber).intOrientation

                frmDebug.subWriteCoordinate(ftnElapsedTimeS() & "================ Drive to pre pick up location " & taoObjectArray(intObjectNumber).strName & " at ", tbpDestination.Location)
                ftnDriveToObject = ftnDriveToDestinationTop(tbpBotPose, tbpDestination, True, 2.25, False)
                If ftnDriveToObject Then
                    ' The bot turns toward the object location only after a successful drive.
                    Call ftnBotTurnToTarget(tbpBotPose, tbpCurrentPose.Location)
                    frmDebug.subWriteLogs(" ftnDriveToObject:  Complete")
                    strStatusDriving = " Drive To Object Complete "
                Else
                    frmDebug.subWriteLogs(" ftnDriveToObject:  Failed")
                    strStatusDriving = " Drive To Object Failed "
                End If
                ' The load is reduced after both success and failure.
                Call subReduceLoad(6000, True)
            End If
        Catch excError As Exception
            ftnDriveToObject = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDriveToObject :  " & excError.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Converts the object's location and height, relative to tbpBotPose, into a target point,
    ''' moves the bot to a pick-up point and grips. On success the arm homes and a success phrase is
    ''' spoken. On failure the gripper is opened before homing and a failure phrase is spoken.
    ''' </summary>
    Public Function ftnLocateAndPickUp(intObjectNumber As Integer) As Boolean
        ' Intended to get the angle from the X axis straight from the Z Axis that the arm needs to be pointed at to pickup the object when the bot is in a position that straddles the object
        '********** UNIT IN mm **********
        Try
            ftnLocateAndPickUp = False
            If Not boolStop And Not boolShutDown Then
                Dim tpcTemp As typePointCoordinate = ftnConvertLocationToPointCoordinate(tbpBotPose, taoObjectArray(intObjectNumber).tmcLocation, taoObjectArray(intObjectNumber).intObjectHeight) ' find the coordinates for the top of the object
                Dim boolBotFrontToObjectSide As Boolean
                subHome(True)
                ' ftnMoveBotToPickUpPoint returns the adjusted target point and is also handed
                ' boolBotFrontToObjectSide, which ftnPickUpObject receives next.
                tpcTemp = ftnMoveBotToPickUpPoint(tpcTemp, intObjectNumber, boolBotFrontToObjectSide)
                ' tpcTemp has the new object X and Y, Z in absolute terms based on the shoulder base height as Zero.  Positive value means greater than the arm base, negative means it is less.
                ftnLocateAndPickUp = ftnPickUpObject(tpcTemp, intObjectNumber, boolBotFrontToObjectSide)
                If ftnLocateAndPickUp Then
                    strStatusDriving = "  Pick up complete "
                    subHome(False)
                    subSpeak("play phrase tada")
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & " ===============================  Pick up complete ")
                Else
                    strStatusDriving = "  Pick up Failed "
                    frmDebug.subWriteLogs(vbCrLf & ftnElapsedTimeS() & "  ===============================   FAILED - Could not grip object ")
                    ' On failure the gripper opens and subHome gets True, whereas success homes
                    ' with subHome(False).
                    subOpenGripper(True)
                    subHome(True)
                    subSpeak("play phrase fail")
                End If
            End If
        Catch excError As Exception
            ftnLocateAndPickUp = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnLocateAndPickUp :  " & excError.ToString)
        End Try

    End Function

End Class
