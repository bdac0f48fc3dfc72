Option Explicit On 

Imports System.IO.Ports

Partial Public Class frmArm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Loads the form and connects to the servos. Pass True to have this routine take and release
    ''' arm access itself. The body runs only while the form is hidden, the arm is enabled, and no
    ''' load or shutdown is under way. Making the form visible marks the load as done, so later
    ''' calls do nothing.
    ''' </summary>
    Public Sub subArmLoad(ByRef boolGetArmAccess As Boolean)
        ' Loads and Connects to the arm and servos
        Try
            If boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subArmLoad :  START " & " - Connected = " & boolArmConnected)
            ' Calls from another thread are passed to the UI thread, which owns the controls
            ' written below.
            If Me.InvokeRequired Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  subArmLoad  INVOKE :  ")
                Dim d As New DelegateArmLoad(AddressOf subArmLoad)
                Me.Invoke(d, New Object() {boolGetArmAccess})
            ElseIf boolEnableArm And Not boolShutDown And Not boolArmAlreadyClosed And Not boolArmLoadBusy And Not Me.Visible Then
                boolArmLoadBusy = True
                Me.Visible = True
                strStatusDriving = "Starting Arm "
                If boolGetArmAccess Then subGetArmAccess("subArmLoad")
                boolLocationFocused = False
                updnComPort.Value = intArmComPort
                subInitializeDynamixels(False)
                upDnCameraY.Value = intCameraY_mm
                UpDnCameraZ.Value = intCameraZ_mm
                updnShoulderBaseY.Value = intShoulderBaseY_mm
                updnShoulderBaseZ.Value = intShoulderBaseZ_mm
                upDnCameraTilt.Value = intCameraTiltAngle
                updnShoulderFlexFactor.Value = sngArmShoulderFlexFactor
                updnElbowFlexFactor.Value = sngArmElbowFlexFactor
                updnShoulderElbow.Value = intShoulderToElbow_mm
                upDnEbowToWristR.Value = intElbowToWristR_mm
                updnWristToGripperEnd.Value = intWristToGripperEnd_mm
                ' Total reach, used to scale the mouse view. For example, 150 + 150 + 100 = 400
                ' mm.
                intArmLength_mm = intShoulderToElbow_mm + intElbowToWristR_mm + 0 + intWristToGripperEnd_mm
                radio4Servo.Checked = boolEnable4ServoShoulder
                radioCoolDownEnable.Checked = boolEnableCoolDown
                upDnGripperRangeDegrees.Value = intGripperRangeDegrees
                ' When this routine already holds arm access, ftnGetArmAngles is told not to take
                ' it again.
                taaArmAngles = ftnGetArmAngles(Not boolGetArmAccess)
                If boolGetArmAccess Then subReleaseArmAccess()     ' ftnGetArmAngles requires this
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
                subHome(True)                                      'Move to a known good position for the gripper (and start endstop detection)
                ' These defaults stay in place when movement is simulated or no arm is connected.
                sngGripperClosedAngle = 80        ' Close enough for now
                sngGripperOpenAngle = 0      ' Closed = 0 degrees
                taaArmAngles.sngGripperOpening = 0
                If Not boolSimulatedMovement And boolArmConnected Then
                    Dim sngGripperClosedAnglePrevious As Single = 0
                    sngGripperClosedAngle = 80
                    sngGripperOpenAngle = -45                        ' Start at the previously known closed angle and pretend we are opening the gripper
                    ' Repeatedly search for the closed angle until the closed angle no longer changes
                    Dim dteFindClosedAngle As Date = Now()
                    dteFindClosedAngle.AddSeconds(45)
                    Dim intLoop As Integer = 0
                    ' The loop runs at least once, because the previous reading starts at 0. It
                    ' repeats, at most three times, while a reading moves more than 5 degrees from
                    ' the one before or lies 15 or more degrees from 80. Readings of 92 and then
                    ' 94 stop it after two passes. boolStop ends the search early.
                    Do While ((Math.Abs(sngGripperClosedAngle - sngGripperClosedAnglePrevious) > 5) Or (Math.Abs(sngGripperClosedAngle - 80) >= 15)) And intLoop < 3 And Not boolStop
                        If intLoop > 0 Then subWait_ms(1500)  'wait before trying again
                        intLoop += 1
                        sngGripperClosedAnglePrevious = sngGripperClosedAngle
                        sngGripperClosedAngle = ftnFindGripperClosedAngle()       ' Find the gripper closed (zero) angle
                    Loop
                    ' This check is wider than the loop's. After three tries, a reading up to 44
                    ' degrees from 80 is still accepted. A failed search returns 9999, which
                    ' always falls back to 80.
                    If Math.Abs(sngGripperClosedAngle - sngGripperClosedAnglePrevious) > 5 Or Math.Abs(sngGripperClosedAngle - 80) >= 45 Then
                        frmDebug.subWriteLogs(" subArmLoad :  ERROR - sngGripperClosedAngle not detected ")
                        subSpeak("play phrase alert")
                        sngGripperClosedAngle = 80
                    End If
                    ' With a closed angle of 82 and a range of 90, the open angle is -8.
                    sngGripperOpenAngle = sngGripperClosedAngle - intGripperRangeDegrees                 ' Gripper open = closed degrees - degrees range
                    subHome(True)                                      'Move to a known good position for the gripper (and start endstop detection)
                    subHome(True)                          ' Do it a second time, seems to confuse the ping test otherwise
                    subReduceLoad(0, True)      ' Reduce the torque of the shoulder, elbow and wrist we are not going to use it
                End If
                If boolDebugArm Then frmDebug.subWriteLogs(" subArmLoad :  boolArmConnected " & boolArmConnected)
                timerArmWatchDog.Enabled = True
                timerArmUpdate.Enabled = True
                boolArmLoadBusy = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subArmLoad :  " & ex.ToString)
            boolArmLoadBusy = False
            If boolGetArmAccess Then subReleaseArmAccess()
        End Try
    End Sub
    ''' <summary>
    ''' Drives the gripper toward 145 degrees, which it cannot reach, and reads the angle where it
    ''' stalls. That reading is taken as the closed angle. Returns 9999 on any exception. Takes and
    ''' releases arm access itself, so callers must not hold it.
    ''' </summary>
    Public Function ftnFindGripperClosedAngle() As Single
        ' Find the angle of the gripper when it is closed (zero angle)
        Dim strCaller As String
        Try
            ftnFindGripperClosedAngle = 9999
            strCaller = "ftnFindGripperClosedAngle"
            subGetArmAccess(strCaller)
            ftnSetGripperAngle(145, True, False)      ' Set gripper to a larger angle than any gripper can be physically (assuming the gripper is closed)
            ' A reading taken before motion ends would return an angle still in travel.
            subWait_ForArmToStopMoving(False)
            ftnFindGripperClosedAngle = ftnGripperAngle(False)
            ' Backing off from the stall angle keeps the servo from being left pressing against
            ' the stop.
            ftnSetGripperAngle(ftnFindGripperClosedAngle - 10, True, False)      ' Set gripper to the angle we think is closed (+/- 10 degrees)
            If boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ===============================   ftnFindGripperClosedAngle " & ftnFindGripperClosedAngle)
            subReleaseArmAccess()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnFindGripperClosedAngle :  " & ex.ToString)
            subReleaseArmAccess()
            ftnFindGripperClosedAngle = 9999               ' Can't open gripper that much let's hope we never need to
        End Try
    End Function
    ''' <summary>
    ''' Returns the COM number of the arm, or 999 when none is found. The stored port is tried
    ''' first. Otherwise every serial port is tried in two passes, skipping the ports held by the
    ''' robot base and the URG. A port counts only if the bus opens on it and a servo answers a
    ''' ping.
    ''' </summary>
    Public Function ftnFindArmPort() As Integer
        ' Warning: Do not try to find the camera on the arm com port. A stability test route 2018/8/9-05 caused the com to disconnect. It appears to be unreliable (extra symbols appear in the video when servos are moving) 
        Dim strCaller As String
        Dim fbusyPortName As String
        Dim intLoop As Integer
        Try
            ftnFindArmPort = intArmComPort
            If Not boolShutDown Then
                If boolDebugArm Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnFindArmPort: START ")
                ' Or evaluates both sides, so the bus is opened even in simulation. Simulation
                ' always counts as connected.
                boolArmConnected = UnSafeNativeMethods.dxl_initialize(intArmComPort, 1) <> 0 Or boolSimulatedMovement
                If Not boolArmConnected And Not boolSimulatedMovement Then
                    strStatusDriving = "Detecting Arm."
                    If boolBotConnected And comBot IsNot Nothing Then
                        fbusyPortName = comBot.PortName
                    End If
                    For intLoop = 1 To 2
                        ' Lets the UI process queued messages between passes, since each scan can
                        ' take a while.
                        Application.DoEvents()
                        For Each escPort As String In My.Computer.Ports.SerialPortNames
                            ' Once a port is found, the remaining ports are skipped.
                            If Not boolArmConnected And Not (boolBotConnected AndAlso boolER1Selected AndAlso escPort = comBot.PortName) And Not (boolURGConnected AndAlso escPort = comURG.PortName) Then
                                ' A name such as "COM12" becomes 12. A name that leaves no number
                                ' raises an exception, and the function returns 999.
                                intArmComPort = Int(Replace(escPort, "COM", ""))
                                boolArmConnected = UnSafeNativeMethods.dxl_initialize(intArmComPort, 1) <> 0
                                If boolArmConnected Then boolArmConnected = ftnServosConnected(False)
                            End If
                        Next
                    Next
                End If
                If boolArmConnected Then
                    ftnFindArmPort = intArmComPort
                Else
                    ftnFindArmPort = 999
                End If
                updnComPort.Value = ftnFindArmPort
                If boolDebugArm And Not boolArmConnected Then frmDebug.subWriteLogs(" ftnFindArmPort:  ftnFindArmPort = " & intArmComPort)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnFindArmPort :  " & ex.ToString)
            ftnFindArmPort = 999
        End Try
    End Function
    ''' <summary>
    ''' Opens the bus, locates the arm port, sets default speed, compliance and torque on all
    ''' servos, then reads the arm angles. Pass True to have this routine take and release arm
    ''' access itself. With no arm found, fixed fallback angles are used instead.
    ''' </summary>
    Public Sub subInitializeDynamixels(ByRef boolGetArmAccess As Boolean)
        ' on loading we are not connected (not yet)
        ' on startup 
        '       if arm is wired (usb connected)
        Try
            If Not boolSimulatedMovement Then
                If boolGetArmAccess Then subGetArmAccess("subInitializeDynamixels")
                UnSafeNativeMethods.dxl_initialize(intArmComPort, 1)       ' Set the servo to the default COM port
                ' May scan all serial ports when the stored one does not answer.
                intArmComPort = ftnFindArmPort()
                If Not boolArmConnected Then    ' Not sure we will ever get here 
                    boolArmConnected = False
                    taaArmAngles.sngShoulder = 114
                    taaArmAngles.sngElbow = 0
                    taaArmAngles.sngWrist = 0
                    taaArmAngles.sngWristRotate = 0
                    taaArmAngles.sngGripperOpening = sngGripperOpenAngle
                ElseIf Not boolShutDown Then
                    Dim dxServo As New SerialPort("COM" & intArmComPort.ToString)
                    dxServo.BaudRate = 115200
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, 32, 50)  ' default speed  
                    UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constCWComplianceMargin, 1)  ' very compliant clockwise both early and later in axis
                    UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, 27, 1)  ' Dont stop the gripper before it gets to where it wants to get
                    UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constCWComplianceSlope, 32)  ' of wiggle room to move more easily
                    UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constCCWComplianceSlope, 32)  ' of wiggle room to more more easily
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, &H3FF)    'XL320 value: this value can vary from 1 to 1023 (these values correspond to 0% (0 torque) to 100% (1023 torque) of the maximum load the servo can effectively hold/lift/whatever) so this whole control panel can vary from little to no torque to beefy.  
                    ' These per-servo writes override the broadcast values for servos 1 and 8, so
                    ' they must come after the broadcast writes.
                    If boolEnable4ServoShoulder Then
                        UnSafeNativeMethods.dxl_write_byte(8, constCWComplianceMargin, 8)  ' very compliant clockwise both early and later in axis
                        UnSafeNativeMethods.dxl_write_byte(8, 27, 8)  ' very compliant clockwise both early and later in axis
                        UnSafeNativeMethods.dxl_write_byte(1, constCWComplianceMargin, 8)  ' very compliant clockwise both early and later in axis
                        UnSafeNativeMethods.dxl_write_byte(1, 27, 8)  ' very compliant clockwise both early and later in axis
                    End If
                End If
                If boolGetArmAccess Then subReleaseArmAccess()
            End If
            ' This also runs in simulation, after access has been released above. Passing the flag
            ' on lets ftnGetArmAngles take access itself when asked to.
            taaArmAngles = ftnGetArmAngles(boolGetArmAccess)
            tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subInitializeDynamixels :  " & ex.ToString)
            If boolGetArmAccess Then subReleaseArmAccess()
        End Try
    End Sub
    ''' <summary>
    ''' True as soon as any servo with ID 2 to 7 answers a ping, where a result of 1 counts as an
    ''' answer. Pass True to have this function take and release arm access itself.
    ''' </summary>
    Public Function ftnServosConnected(ByRef boolGetArmAccess As Boolean) As Boolean
        Dim intServoLoop As Integer
        ftnServosConnected = False
        If boolGetArmAccess Then subGetArmAccess("ftnServosConnected")
        For intServoLoop = 2 To 7                '2,7,6,5,
            UnSafeNativeMethods.dxl_ping(intServoLoop)
            If UnSafeNativeMethods.dxl_get_result() = 1 Then
                ftnServosConnected = True
                Exit For
            End If
        Next
        If boolGetArmAccess Then subReleaseArmAccess()
    End Function
    ''' <summary>
    ''' Homes the arm, drops torque, closes the bus, then closes the form. Me.Close raises
    ''' FormClosing again, which lands back here; the flag set first makes that second call do
    ''' nothing.
    ''' </summary>
    Public Sub subArmExit() Handles Me.FormClosing
        'Exits: resets and disconnects the arm
        Try
            If Me.InvokeRequired And Not boolArmAlreadyClosed Then
                Dim d As New DelegateArmExit(AddressOf subArmExit)
                Me.Invoke(d, New Object() {})
                subWait_ms(2000)    ' Cannot close this at this point so pause here (about 1 loop)
            ElseIf Not boolArmAlreadyClosed And boolArmConnected Then
                boolArmAlreadyClosed = True
                boolLocationFocused = False
                ' The timers stop before homing so the watchdog cannot reconnect or move the arm
                ' during shutdown.
                timerArmWatchDog.Enabled = False
                timerArmUpdate.Enabled = False
                subHome(True)
                subGetArmAccess("subArmExit")
                ' The torque limit is cut to its minimum before torque is disabled.
                UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1)  ' Stop the XL servo immediately
                UnSafeNativeMethods.dxl_write_byte(BROADCAST_ID, constTorqueEnable, 0)  ' Disable torque until we enable it in constructor on load
                UnSafeNativeMethods.dxl_terminate()
                subReleaseArmAccess()
                ' Keeps the watchdog and subArmLoad from restarting the arm.
                boolEnableArm = False
                boolArmConnected = False
                strStatusDriving = "Arm exited"
                Me.Close()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subArmExit :  " & ex.ToString)
            subReleaseArmAccess()
        End Try
    End Sub
    ''' <summary>
    ''' Moves the selected segment by the wheel. A typical wheel notch has a delta of 120, so one
    ''' notch turns a joint 6 degrees, turns the gripper 12 degrees, or shifts the tip 6 mm. Wheel
    ''' events that arrive while a move is still running are dropped.
    ''' </summary>
    Private Sub subSegment_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        Try
            If Not boolSegment_MouseWheelBusy Then
                boolSegment_MouseWheelBusy = True
                boolStop = False
                boolLocationFocused = False
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subSegment_MouseWheel:  intArmSegmentSelect = " & intArmSegmentSelect & " / " & e.Delta)
                Dim taaCurrent As typeArmAngles = ftnGetArmAngles(True)
                Select Case intArmSegmentSelect
                    Case ARM_SEGMENT.SHOULDER
                        taaCurrent.sngShoulder += e.Delta / 20%
                        taaCurrent.sngShoulder = ftnConvertTo180(taaCurrent.sngShoulder)
                        taaCurrent.sngShoulder = Math.Max(Math.Min(taaCurrent.sngShoulder, 115), -70)
                        subMoveArmToNewAngles(taaCurrent, False)
                    Case ARM_SEGMENT.ELBOW
                        taaCurrent.sngElbow += e.Delta / 20%
                        taaCurrent.sngElbow = ftnConvertTo180(taaCurrent.sngElbow)
                        ' The elbow limit follows the shoulder. With the shoulder at 30, the elbow
                        ' stays within -85 to 145.
                        taaCurrent.sngElbow = Math.Max(Math.Min(taaCurrent.sngElbow, 115 + taaCurrent.sngShoulder), -115 + taaCurrent.sngShoulder)
                        subMoveArmToNewAngles(taaCurrent, False)
                    Case ARM_SEGMENT.WRIST_ROTATE
                        taaCurrent.sngWristRotate += e.Delta / 20%
                        taaCurrent.sngWristRotate = ftnConvertTo180(taaCurrent.sngWristRotate)
                        taaCurrent.sngWristRotate = Math.Max(Math.Min(taaCurrent.sngWristRotate, 150), -150)
                        subMoveArmToNewAngles(taaCurrent, False)
                    Case ARM_SEGMENT.GRIPPER
                        taaCurrent.sngGripperOpening += e.Delta / 10%
                        ' Keeps the gripper between the open and closed angles found at load.
                        taaCurrent.sngGripperOpening = Math.Min(Math.Max(taaCurrent.sngGripperOpening, sngGripperOpenAngle), sngGripperClosedAngle)
                        subMoveArmToNewAngles(taaCurrent, False)
                    Case ARM_SEGMENT.XGRIPPER 'uparrow
                        boolStop = False
                        Dim tpc As typePointCoordinate = tpcGripperEnd
                        tpc.Y += e.Delta / 20%
                        ' Reinitialises the bus and reapplies the speed, compliance and torque
                        ' defaults before each tip move.
                        subInitializeDynamixels(True)
                        ftnPlaceGripperAtPoint(tpc, 0, Not ftnGripperGraspingObject(True), tpc)
                        tpcGripperEnd = tpc
                    Case ARM_SEGMENT.ZGRIPPER
                        boolStop = False
                        Dim tpc As typePointCoordinate = tpcGripperEnd
                        tpc.Z += e.Delta / 20%
                        subInitializeDynamixels(True)
                        ftnPlaceGripperAtPoint(tpc, 0, Not ftnGripperGraspingObject(True), tpc)
                        tpcGripperEnd = tpc
                End Select
                boolSegment_MouseWheelBusy = False
            End If
        Catch ex As Exception
            boolSegment_MouseWheelBusy = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subSegment_MouseWheel :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Right click selects the next segment. Left click moves the gripper tip to the point under
    ''' the mouse. Middle click sets shoulder and elbow to 0 while keeping the wrist and gripper
    ''' angles.
    ''' </summary>
    Private Sub subArm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbxArm.MouseDown
        Try
            boolLocationFocused = False
            boolMouseDown = True
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                intArmSegmentSelect += 1
                If intArmSegmentSelect > 6 Then intArmSegmentSelect = 0
            ElseIf e.Button = System.Windows.Forms.MouseButtons.Left Then
                boolStop = False
                Dim tpcDestination As typePointCoordinate = ftnMousePointCoordinate()
                If boolDebugArm Then frmDebug.subWriteLogs(" subArm_MouseDown : tpcDestination = " & tpcDestination.X & ", " & tpcDestination.Y & ", " & tpcDestination.Z)
                subInitializeDynamixels(True)
                ftnPlaceGripperAtPoint(tpcDestination, 0, Not ftnGripperGraspingObject(True), tpcDestination)
            ElseIf e.Button = System.Windows.Forms.MouseButtons.Middle Then
                boolStop = False
                Dim taaCurrent As typeArmAngles = ftnGetArmAngles(True)
                taaCurrent.sngShoulder = 0
                taaCurrent.sngElbow = 0
                subMoveArmToNewAngles(taaCurrent, Not ftnGripperGraspingObject(True))
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subArm_MouseDown :  " & ex.ToString)
        End Try
    End Sub
    Private Sub subArm_MouseUp() Handles pbxArm.MouseUp
        On Error Resume Next
        boolMouseDown = False
    End Sub
    Private Sub subArm_MouseMove() Handles pbxArm.MouseMove
        On Error Resume Next
        Dim tpcMouse As typePointCoordinate = ftnMousePointCoordinate()
        tsslXY.Text = tpcMouse.Y & ", " & tpcMouse.Z
    End Sub
    ''' <summary>
    ''' Converts the screen mouse position to arm coordinates in mm for a side view, so X is always
    ''' the shoulder base X. The shoulder base maps to a quarter of the width from the left and to
    ''' half the height. Z grows upward while screen Y grows downward. With a 400-pixel-high picture
    ''' and a 400 mm arm, the scale is 0.5 pixel per mm, so the picture height spans 800 mm.
    ''' </summary>
    Public Function ftnMousePointCoordinate() As typePointCoordinate
        Dim sngMultFactor As Single
        Try
            ' 6.5 pixel mouse position adjustment for window borders,  
            ' offset + left offset + window offset + point right offset + window right padding + left margin + border + 4.5
            ' 23 pixel mouse position adjustment for window borders
            'offset + top offset + window offset + bottom offset + + window top padding + top margin + title bar + top border
            sngMultFactor = pbxArm.Height / intArmLength_mm / 2%
            ftnMousePointCoordinate.X = tjcJointCoordinates.tpcShoulderBase.X
            ftnMousePointCoordinate.Y = (((-pbxArm.Width * 0.25 - Me.Location.X - pbxArm.Location.X - pbxArm.Padding.Left - pbxArm.Margin.Left - 4.5) + System.Windows.Forms.Control.MousePosition.X) / sngMultFactor) + tjcJointCoordinates.tpcShoulderBase.Y
            ftnMousePointCoordinate.Z = ((pbxArm.Height * 0.5 - ((System.Windows.Forms.Control.MousePosition.Y - Me.Location.Y - pbxArm.Location.Y - pbxArm.Padding.Top - pbxArm.Margin.Top) - 23)) / sngMultFactor) + tjcJointCoordinates.tpcShoulderBase.Z
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnMousePointCoordinate :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Reconnects lost servos and checks for overload. The timer is turned off while a tick runs,
    ''' since a reconnect can take long. It is turned back on afterwards unless shutdown has begun,
    ''' including after an exception.
    ''' </summary>
    Private Sub timerWatchDog_Tick() Handles timerArmWatchDog.Tick
        ' We do not want the arm to stall or overload otherwise the servo may die.
        ' if we are connecting a webcam, then let's do this in the watchdog
        Try
            If boolEnableArm And Not boolShutDown And timerArmWatchDog.Enabled And Not boolArmWatchdogBusy Then
                boolArmWatchdogBusy = True
                timerArmWatchDog.Enabled = False
                ' Make sure servos are connected
                If Not boolArmConnected And Not boolSimulatedMovement Then
                    If boolDebugArm Then frmDebug.subWriteLogs(" timerWatchDog_Tick :  boolArmConnected " & boolArmConnected)
                    If Me.Visible Then
                        subInitializeDynamixels(True)
                    Else
                        subArmLoad(True)
                    End If
                ElseIf boolArmConnected Then
                    ' The tick holds arm access through the ping, the reinitialisation and the
                    ' overload check. ftnServosConnected and subInitializeDynamixels get False so
                    ' they do not take it again.
                    subGetArmAccess("timerWatchDog_Tick")
                    boolArmConnected = ftnServosConnected(False)
                    If Not boolArmConnected Then
                        If boolDebugArm Then frmDebug.subWriteLogs(" timerWatchDog_Tick :  boolArmConnected " & boolArmConnected)
                        subInitializeDynamixels(False)
                    End If
                    ' Close Gripper if arm is overloading
                    If boolArmConnected Then subCheckForOverLoad(False, False)
                    subReleaseArmAccess()
                End If
                timerArmWatchDog.Enabled = Not boolShutDown
                boolArmWatchdogBusy = False
            End If
        Catch ex As Exception
            boolArmWatchdogBusy = False
            timerArmWatchDog.Enabled = Not boolShutDown
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in timerWatchDog_Tick :  " & ex.ToString)
            subReleaseArmAccess()
        End Try
    End Sub
End Class
