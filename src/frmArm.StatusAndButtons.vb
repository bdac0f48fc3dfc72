Imports System.IO.Ports
Imports System
Imports System.Runtime.CompilerServices


Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks each active servo for high load and overheat and relieves it. Servos 1 and 8 are
    ''' checked only with the four-servo shoulder, and servo 7 is skipped while the bot is moving.
    ''' With boolGetAccess False the caller must already hold servo access; with True, access is
    ''' taken here and released on both the normal and the exception path.
    ''' </summary>
    Public Sub subCheckForOverLoad(ByRef boolCheckNow As Boolean, ByRef boolGetAccess As Boolean)

        Try

            Dim intServo As Integer            'ID of the current servo

            Dim intCurrentLoad As Integer      'Current load from servo

            If boolGetAccess Then
                'Indicate that we are using the servos...
                Call subGetArmAccess("subCheckForOverLoad")
            End If

            'Check each servo
            For intServo = 1 To 8

                'Check servos except shoulder 2, and skip the gripper while the bot is moving
                If (boolEnable4ServoShoulder Or (intServo <> 1 And intServo <> 8)) And (intServo <> 7 Or Not tmiMoveInfo.boolBotIsMoving) Then

                    ' The ping gets a status packet from this servo, so the overheat loop below
                    ' tests this servo's error bits even when neither load branch reads from it.
                    Call UnSafeNativeMethods.dxl_ping(intServo)

                    ' Thresholds depend on time since this joint last moved. After more than 6 s,
                    ' any load beyond ±120 pins the servo. Between 3 and 6 s, or at once when
                    ' boolCheckNow is set, the limit is ±180 and is applied only while
                    ' boolArmMoving is False. For example, a joint moved 4 s ago reading 150 is
                    ' left alone, but at 7 s the same reading pins it. While frmTest is visible no
                    ' load is checked at all.
                    If Not frmTest.Visible And DateTime.Compare(timeJointMove(intServo).AddSeconds(6), Now) < 0 Then
                        'If there is a problem
                        intCurrentLoad = ftnGetDynaLoad(intServo, False)
                        If Math.Abs(intCurrentLoad) > 120 Then

                            'Force the servo back to its current presentPosition
                            UnSafeNativeMethods.dxl_write_word(intServo, constGoalPosition, UnSafeNativeMethods.dxl_read_word(intServo, constPresentPosition))

                            If boolDebugArm Then
                                'Give notice in the debugging logs
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ########################  subCheckForOverLoad :  High Load on Servo " & intServo.ToString & "  ########################")
                            End If
                        End If
                    ElseIf Not frmTest.Visible And Not boolArmMoving And (DateTime.Compare(timeJointMove(intServo).AddSeconds(3.0), Now) < 0 Or boolCheckNow) Then

                        'If there is a problem
                        intCurrentLoad = ftnGetDynaLoad(intServo, False)
                        If Math.Abs(intCurrentLoad) > 180 Then

                            'Force the servo back to its current presentPosition
                            UnSafeNativeMethods.dxl_write_word(intServo, constGoalPosition, UnSafeNativeMethods.dxl_read_word(intServo, constPresentPosition))

                            If boolDebugArm Then
                                'Give notice in the debugging logs
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ########################  subCheckForOverLoad :  High Load on Servo " & intServo.ToString & "  ########################")
                            End If
                        End If
                    End If 'not test form visible

                    'check for the Max Load
                    While (boolArmConnected) And UnSafeNativeMethods.dxl_get_rxpacket_error(4) = 1

                        'Force the servo back to its current presentPosition
                        UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1)
                        ' Torque on every servo has just been cut to 1 by broadcast before this
                        ' servo is pinned. The loop repeats until the last status packet stops
                        ' showing the error bit the log reports as overheat, or the arm
                        ' disconnects. After the loop, torque on all servos goes back to 1023;
                        ' that restore runs after every checked servo, not only one that
                        ' overheated.
                        UnSafeNativeMethods.dxl_write_word(intServo, constGoalPosition, UnSafeNativeMethods.dxl_read_word(intServo, constPresentPosition))

                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ########################  subCheckForOverLoad :  OverHeat on Servo " & intServo.ToString & "  ########################")

                        subSpeak("play phrase 'Error.  A Servo has overHeated  '")
                        subHighlightDynamixelError(intServo)
                        Call subReduceLoad(20000, False)

                        'Check for the Max Load
                    End While

                    'Restore the full torque limit
                    UnSafeNativeMethods.dxl_write_word(BROADCAST_ID, constTorqueLimit, 1023)

                End If 'servo checked
            Next 'servo

            If boolGetAccess Then
                Call subReleaseArmAccess()
            End If

        Catch ex As Exception
            ' Released on the exception path only when this call took access.
            If boolGetAccess Then Call subReleaseArmAccess()
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCheckForOverLoad :  " & ex.ToString)

        End Try


    End Sub


    ''' <summary>
    ''' Disabling the timer and setting boolArmUpdateBusy keep a second tick from entering while
    ''' servo reads are in progress. The timer is turned back on only when not shutting down, on
    ''' both the normal and the exception path.
    ''' </summary>
    Private Sub subTimerUpdate() Handles timerArmUpdate.Tick

        'This procedure is only called by the timer. It
        'displays the arms current angles and position
        'Due to the ability to drop out of Manual mode
        'This timer is always running and must be a safeguard
        'for both manual and visualstudio control


        Try

            ' The timerArmUpdate.Enabled test also makes a tick that arrives after the timer was
            ' stopped elsewhere do nothing.
            If boolEnableArm And (boolArmConnected Or boolSimulatedMovement) And
                Not boolShutDown And timerArmUpdate.Enabled And Not boolArmUpdateBusy Then

                'Prevent further entry into this sub
                boolArmUpdateBusy = True
                'Stop the timer
                timerArmUpdate.Enabled = False

                Call subArmApiControl() 'Read for remote user

                Call subGetArmAccess("timerArmUpdate")

                'Get the current angles of the arm
                taaArmAngles = ftnGetArmAngles(False)

                'Determine the joint coordinates
                tjcJointCoordinates = ftnForwardKinematicsCoordinates(taaArmAngles)

                ' False because servo access is already held by this routine.
                Call subDisplayDynaParameters(False)

                'Release servo access
                Call subReleaseArmAccess()

                'Show whether the arm is connected
                If boolArmConnected = True Then
                    'Indicate to the user that it is Connected
                    tsslArmStatus.ForeColor = Color.Green
                    tsslArmStatus.Text = "Operating" 'connected (com X)
                Else
                    'Indicate to the user that the application is Disconnected
                    tsslArmStatus.ForeColor = Color.Red
                    ' Reached only with simulated movement, since the outer test requires a
                    ' connected arm or simulation.
                    tsslArmStatus.Text = "Simulated" 'Arm Offline
                End If

                'Keep track of where the movement was commanded from
                Select Case intArmSegmentSelect
                    Case 2 'Shoulder
                        tsslJoint.Text = "Shoulder"
                        tsslAngles.Text = taaArmAngles.sngShoulder.ToString
                        tsslPosition.Text = "" & tjcJointCoordinates.tpcShoulder.X & ",  " & tjcJointCoordinates.tpcShoulder.Y & ",  " & tjcJointCoordinates.tpcShoulder.Z

                    Case 3 'Elbow
                        tsslJoint.Text = "Elbow"
                        tsslAngles.Text = taaArmAngles.sngElbow.ToString
                        tsslPosition.Text = "" & tjcJointCoordinates.tpcElbow.X & ",  " & tjcJointCoordinates.tpcElbow.Y & ",  " & tjcJointCoordinates.tpcElbow.Z

                    Case 4 'Wrist Rotate
                        tsslJoint.Text = "Wrist Rotate"
                        tsslAngles.Text = taaArmAngles.sngWristRotate.ToString
                        tsslPosition.Text = "" & tjcJointCoordinates.tpcWristRotate.X & ",  " & tjcJointCoordinates.tpcWristRotate.Y & ",  " & tjcJointCoordinates.tpcWristRotate.Z

                    Case 5 'Wrist
                        tsslJoint.Text = "Wrist"
                        tsslAngles.Text = taaArmAngles.sngWrist.ToString
                        tsslPosition.Text = "" & tjcJointCoordinates.tpcWrist.X & ",  " & tjcJointCoordinates.tpcWrist.Y & ",  " & tjcJointCoordinates.tpcWrist.Z

                    Case 6 'Gripper
                        tsslJoint.Text = "Gripper"
                        tsslAngles.Text = taaArmAngles.sngGripperOpening.ToString
                        tsslPosition.Text = "" & tjcJointCoordinates.tpcGripperEnd.X & ",  " & tjcJointCoordinates.tpcGripperEnd.Y & ",  " & tjcJointCoordinates.tpcGripperEnd.Z

                    ' Y and Z only rename the joint; the angle and position text keep whatever an
                    ' earlier tick wrote.
                    Case 0 'Y
                        tsslJoint.Text = "Y"
                    Case 1 'Z
                        tsslJoint.Text = "Z"
                    ' Any other selection shows the camera position and leaves the angle text
                    ' unchanged.
                    Case Else
                        tsslJoint.Text = "-----"
                        'Display the camera location
                        tsslPosition.Text = "" & tjcJointCoordinates.tpcCamera.X & ",  " & tjcJointCoordinates.tpcCamera.Y & ",  " & tjcJointCoordinates.tpcCamera.Z

                End Select 'intArmSegmentSelected

                'Draw the current arm position
                Call subDrawArm()

                'Restart the timer
                timerArmUpdate.Enabled = Not boolShutDown 'causes crashing on exit if runs again

                'Permit this timer routine to be entered again - it is no longer busy
                boolArmUpdateBusy = False


            End If 'Arm Enabled

        Catch ex As Exception

            'Set trigger with the new timer interval 
            timerArmUpdate.Enabled = Not boolShutDown

            'Permit this timer routine to be entered again - it is no longer busy
            boolArmUpdateBusy = False

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subTimerUpdate :  " & ex.ToString)

            ' Released here as well because the exception may have come between taking and
            ' releasing access.
            Call subReleaseArmAccess()

        End Try

    End Sub
    ''' <summary>
    ''' Returns the servo load as a signed value. Raw values above 1023 carry the direction bit, so
    ''' 1024 minus the raw value becomes the result; for example, 1124 gives -100 while 100 stays
    ''' 100. The overload check uses the magnitude only. If the read throws, the function returns 0,
    ''' which looks the same as no load.
    ''' </summary>
    Public Function ftnGetDynaLoad(ByRef intServoID As Integer, ByRef boolGetAccess As Boolean) As Integer

        Try
            If boolGetAccess Then
                'Indicate that we are using the servos...
                Call subGetArmAccess("ftnGetDynaLoad")
            End If

            ftnGetDynaLoad = UnSafeNativeMethods.dxl_read_word(intServoID, constLoad)
            'convert to negative value if needed
            If ftnGetDynaLoad > 1023 Then ftnGetDynaLoad = -(ftnGetDynaLoad - 1024)

            If boolGetAccess Then
                Call subReleaseArmAccess()
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetDynaLoad :  " & ex.ToString)
            If boolGetAccess Then Call subReleaseArmAccess()
        End Try
    End Function

    ''' <summary>
    ''' Builds a text table of goal, position, angle, load and temperature for each active servo.
    ''' When disconnected, values are simulated from taaArmAngles with goal equal to position, load
    ''' 0 and temperature 22. With boolGetAccess True, access is taken and released once per servo,
    ''' not around the whole loop.
    ''' </summary>
    Public Sub subDisplayDynaParameters(ByRef boolGetAccess As Boolean)

        'This routine display the Dynamixel parameters

        Dim intPresentPosition As Integer  'position of the specific servo
        Dim intGoalPosition As Integer 'target of the specific servo
        Dim intLoad As Integer  'Current motor load
        Dim intAngle As Integer  'current angle
        Dim intTemperature As Integer  'current temperature
        Dim strOutMessage As String 'message to write to the application

        Dim intDynaID As Integer

        Try

            strOutMessage = "Servo Joint    Goal  Actual Angle  Load  Temp"
            strOutMessage &= vbCrLf & "=========================================="
            Dim strServoName As String = ""
            For intDynaID = 1 To 8
                'Move servos except shoulder 2
                If (boolEnable4ServoShoulder Or (intDynaID <> 1 And intDynaID <> 8)) Then
                    Select Case intDynaID
                        Case 1
                            ' Names share one width so the numeric columns of every row line up.
                            strServoName = CByte(1).ToString & "  -ShoulderR2"
                        Case 2
                            strServoName = CByte(2).ToString & "  -ShoulderR "
                        Case 3
                            strServoName = CByte(3).ToString & "  ShoulderL  "
                        Case 4
                            strServoName = CByte(4).ToString & "  Elbow      "
                        Case 5
                            strServoName = CByte(5).ToString & "  -Elbow     "
                        Case 6
                            strServoName = CByte(6).ToString & "  Wrist R    "
                        Case 7
                            strServoName = CByte(7).ToString & "  Gripper    "
                        Case 8
                            strServoName = CByte(8).ToString & "  ShoulderL2 "
                    End Select

                    If Not boolArmConnected Then
                        'Simulate the position from the current angles
                        Select Case intDynaID
                            Case 2
                                intPresentPosition = ftnDegreeToPosition(taaArmAngles.sngShoulder)
                            Case 3
                                intPresentPosition = ftnDegreeToPosition(taaArmAngles.sngShoulder)
                            Case 4
                                ' Elbow servos are placed relative to the shoulder, so the
                                ' simulated position uses elbow minus shoulder and the simulated
                                ' angle below adds the shoulder back.
                                intPresentPosition = ftnDegreeToPosition(taaArmAngles.sngElbow - taaArmAngles.sngShoulder)
                            Case 5
                                intPresentPosition = ftnDegreeToPosition(taaArmAngles.sngElbow - taaArmAngles.sngShoulder)
                            Case 6
                                intPresentPosition = ftnDegreeToPosition(taaArmAngles.sngWristRotate)
                            Case 7
                                intPresentPosition = ftnDegreeToPosition(taaArmAngles.sngWrist)
                        End Select

                        intGoalPosition = intPresentPosition
                        intLoad = 0

                        Select Case intDynaID
                            Case 4
                                intAngle = CInt(ftnPositionToDegree(CShort(intPresentPosition)) + taaArmAngles.sngShoulder)

                            Case 5
                                intAngle = CInt(ftnPositionToDegree(CShort(intPresentPosition)) + taaArmAngles.sngShoulder)
                            Case Else
                                intAngle = CInt(ftnPositionToDegree(CShort(intPresentPosition)))
                        End Select

                        'Simulated temperature
                        intTemperature = 22

                    Else

                        If boolGetAccess Then
                            'Indicate that we are using the servos...
                            Call subGetArmAccess("subDisplayDynaParameters")
                        End If

                        'Get Status Information from Dynamixels

                        intPresentPosition = UnSafeNativeMethods.dxl_read_word(intDynaID, constPresentPosition)
                        intGoalPosition = UnSafeNativeMethods.dxl_read_word(intDynaID, constGoalPosition)
                        intLoad = ftnGetDynaLoad(intDynaID, False)
                        Select Case intDynaID
                            Case 4
                                intAngle = CInt(ftnPositionToDegree(CShort(intPresentPosition)) + taaArmAngles.sngShoulder)

                            Case 5
                                intAngle = CInt(ftnPositionToDegree(CShort(intPresentPosition)) - taaArmAngles.sngShoulder)

                            Case Else
                                intAngle = CInt(ftnPositionToDegree(CShort(intPresentPosition)))
                        End Select

                        intTemperature = UnSafeNativeMethods.dxl_read_byte(intDynaID, constTemperature)

                        If boolGetAccess Then
                            'Release servos for other routines 
                            Call subReleaseArmAccess()
                        End If

                    End If   'boolArmConnected

                    ' Each value is right-aligned to a fixed width (5, 7, 6, 6, 6) so rows line up
                    ' with each other.
                    strOutMessage = strOutMessage & vbCrLf & strServoName & intGoalPosition.ToString.PadLeft(5) & intPresentPosition.ToString.PadLeft(7) & intAngle.ToString.PadLeft(6) & intLoad.ToString.PadLeft(6) & intTemperature.ToString.PadLeft(6)
                End If  'ignore shoulder

            Next 'nextServo ID

            'Write the servo information to the form
            rtbDynaParam.Text = strOutMessage

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subDisplayDynaParameters :  " & ex.ToString)
            If boolGetAccess Then Call subReleaseArmAccess()
        End Try


    End Sub

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it re-invokes itself through Invoke, which
    ''' blocks the caller until this routine has returned on the UI thread.
    ''' </summary>
    Public Sub subHome(ByVal boolSetGripperToOpen As Boolean)

        'This routine returns the arm to its home angles

        Try

            If Me.InvokeRequired Then
                Dim DA As New DelegateHome(AddressOf subHome)
                Me.Invoke(DA, New Object() {boolSetGripperToOpen})
            Else

                boolLocationFocused = False
                If boolDebugArm Then frmDebug.subWriteLogs(" subHome: boolSetGripperToOpen = " & CStr(boolSetGripperToOpen))

                Dim taaPivotAngles As typeArmAngles

                'Set the home angles for shoulder, elbow and wrist
                taaPivotAngles = taaArmAngles
                ' Home pose is shoulder 111, elbow 0, wrist 0. Wrist rotate and gripper keep their
                ' current angles unless boolSetGripperToOpen is True.
                taaPivotAngles.sngShoulder = 111
                taaPivotAngles.sngElbow = 0
                taaPivotAngles.sngWrist = 0
                If boolSetGripperToOpen Then

                    'Set gripper open locations 
                    taaPivotAngles.sngGripperOpening = sngGripperOpenAngle
                    taaPivotAngles.sngWristRotate = 0

                End If

                'Make sure we aren't grasping an object
                Call subMoveArmToNewAngles(taaPivotAngles, Not ftnGripperGraspingObject(True))

                'When opening gripper check that it did open
                If boolSetGripperToOpen And Not ftnGripperIsOpen(True) Then
                    ' One retry only, after a 2 s pause; the result of the retry is not checked.
                    frmDebug.subWriteLogs(" subHome : WARNING - Gripper did not open - retrying  ")
                    subWait_ms(2000)
                    taaPivotAngles.sngGripperOpening = sngGripperOpenAngle
                    taaPivotAngles.sngWristRotate = 0
                    Call subMoveArmToNewAngles(taaPivotAngles, Not ftnGripperGraspingObject(True))

                End If

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subHome :  " & ex.ToString)

        End Try
    End Sub


    Private Sub butReset_Click() Handles butReset.Click

        Try

            boolLocationFocused = False

            'In case a stop had occurred in simulated movement
            boolStop = False

            ' A disconnected or simulated arm just goes home with the gripper left as it is.
            If Not boolArmConnected Or boolSimulatedMovement Then
                Call subHome(False)
            Else

                ' boolStop was cleared above, so only boolShutDown can block this branch.
                If Not boolStop And Not boolShutDown Then

                    ' butStop_Click takes and releases servo access on its own, so it runs before
                    ' access is taken here. On a connected arm it also sets boolStop, which is
                    ' still set when the reset finishes.
                    Call butStop_Click()

                    'Indicate that we are using the servos...
                    Call subGetArmAccess("butReset_Click")

                    'Move it back to where it is
                    Dim intServoID As Integer
                    For intServoID = 1 To 8
                        'Move servos except shoulder 2
                        If (boolEnable4ServoShoulder Or (intServoID <> 1 And intServoID <> 8)) Then
                            Call UnSafeNativeMethods.dxl_write_word(intServoID, constGoalPosition, UnSafeNativeMethods.dxl_read_word(intServoID, constPresentPosition))
                        End If
                    Next

                    Call subReleaseArmAccess()

                End If 'boolStop or boolShutDown

            End If 'boolArmConnected

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In butReset_Click :  " & ex.ToString)
            Call subReleaseArmAccess()

        End Try

    End Sub

    Private Sub butHome_Click() Handles butHome.Click

        'This routine sets all the servos to a close to vertical position
        'Used to prepare for programming the servos for a new matrix

        Try

            boolLocationFocused = False
            'In case a stop had occurred in simulated movement
            boolStop = False
            If boolDebugArm Then
                frmDebug.subWriteLogs(" ===============================  butHome_Click :  START")
            End If

            ' boolStop was just cleared, so only boolShutDown can prevent the move. Holding left
            ' Shift, as reported by GetAsyncKeyState, homes without opening the gripper.
            If Not boolStop And Not boolShutDown Then

                'Is the shift key down?
                If frmSlam.NativeMethods.GetAsyncKeyState(Keys.LShiftKey) Then
                    'Go to home without opening the gripper
                    Call subHome(False)
                Else
                    Call subHome(True)
                End If

            End If 'boolStop or boolShutDown

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In butHome_Click :  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Halts each active servo by making its goal equal to its present position. Servos are touched
    ''' only when connected. boolStop is then set when connected or simulating.
    ''' </summary>
    Private Sub butStop_Click() Handles butStop.Click

        'This routine is used to stop the movement of the servos


        Try

            boolLocationFocused = False

            'Set the Arm to the Stop Position
            If boolArmConnected Then

                'Keep track of where the movement was commanded from
                Call subGetArmAccess("butStop_Click")

                'Stop the arm movement
                Dim intServoID As Integer
                For intServoID = 1 To 8
                    'Move servos except shoulder 2
                    If (boolEnable4ServoShoulder Or (intServoID <> 1 And intServoID <> 8)) Then
                        Call UnSafeNativeMethods.dxl_write_word(intServoID, constGoalPosition, UnSafeNativeMethods.dxl_read_word(intServoID, constPresentPosition))
                    End If
                Next

                'Release servos for other routines 
                Call subReleaseArmAccess()

            End If

            If boolArmConnected Or boolSimulatedMovement Then
                'Set the stop flag
                boolStop = True
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In butStop_Click :  " & ex.ToString)
            Call subReleaseArmAccess()

        End Try

    End Sub

    ''' <summary>
    ''' Reads the selected servo's registers straight into a message box. MsgBox is modal and access
    ''' is released only after it closes, so servo access stays held while the box is open. Voltage
    ''' bytes are tenths of a volt; a byte of 120 shows as 12V.
    ''' </summary>
    Private Sub MoreDetails_Click() Handles butMoreDetails.Click

        'This routine shows more Dynamixel servo details
        '(Max Torque,  temperature limit, voltages)

        Try

            Dim intServoID As Integer

            'Get the selected servo
            intServoID = CInt(updnServo.Value)

            boolLocationFocused = False

            'Indicate that we are using the servos...
            Call subGetArmAccess("MoreDetails_Click")

            'Show the servo details to the user
            MsgBox("DYNAMIXEL # " & CStr(intServoID) & ":  " & vbCrLf & _
                    "Goal (R) = " & CStr(UnSafeNativeMethods.dxl_read_word(intServoID, constGoalPosition)) & vbCrLf & _
                    "Present Position = " & CStr(UnSafeNativeMethods.dxl_read_word(intServoID, constPresentPosition)) & vbCrLf & _
                    "Speed = " & CStr(UnSafeNativeMethods.dxl_read_word(intServoID, 32)) & vbCrLf & _
                    "CW Angle Limit = " & CStr(UnSafeNativeMethods.dxl_read_word(intServoID, 6)) & vbCrLf & _
                    "CCW Angle Limit = " & CStr(UnSafeNativeMethods.dxl_read_word(intServoID, 8)) & vbCrLf & _
                    "CW Compliance = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, constCWComplianceMargin)) & vbCrLf & _
                    "CCW Compliance = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, 27)) & vbCrLf & _
                    "Torque Limit = " & CStr(UnSafeNativeMethods.dxl_read_word(intServoID, constTorqueLimit)) & vbCrLf & _
                    "Torque Enable = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, constTorqueEnable)) & vbCrLf & _
                    "Timeout = " & CStr(UnSafeNativeMethods.dxl_get_result() = 6) & vbCrLf & _
                    "High limit T = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, constHiTemperature)) & vbCrLf & _
            "Temperature = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, constTemperature)) & vbCrLf & _
            "Low limit V = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, 12) * 0.1) & "V" & vbCrLf & _
            "High limit V = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, 13) * 0.1) & "V" & vbCrLf & _
            "Voltage = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, constVoltage) * 0.1) & "V" & vbCrLf & _
            "Alarm Shutdown = " & CStr(UnSafeNativeMethods.dxl_read_byte(intServoID, constAlarmShutDown)))

            'Release servos for other routines 
            Call subReleaseArmAccess()

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In MoreDetails_Click :  " & ex.ToString)
            Call subReleaseArmAccess()

        End Try

    End Sub


    Private Sub updnComPort_ValueChanged() Handles updnComPort.ValueChanged


        Try

            boolLocationFocused = False
            ' Only edits made while the control has focus are stored. A value set from code while
            ' it is unfocused neither changes intArmComPort nor marks the settings as changed.
            If updnComPort.Focused Then
                'Indicate that the arm settings have changed  
                boolSettingsChanged = True

                intArmComPort = CInt(updnComPort.Value)
            End If


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnComPort_ValueChanged :  " & ex.ToString)
        End Try

    End Sub

    Private Sub tsslArmStatus_Click(sender As Object, e As EventArgs) Handles tsslArmStatus.Click

        Try
            boolLocationFocused = False
            Call subArmLoad(True)

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In tsslArmStatus_Click :  " & ex.ToString)
        End Try

    End Sub


    Private Sub upDnGripOffset_ValueChanged(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub upDnCameraY_ValueChanged(sender As System.Object, e As System.EventArgs) Handles upDnCameraY.ValueChanged

        Try
            boolLocationFocused = False
            ' Same focus rule as the COM port control, so loading values from code does not flag
            ' the settings as changed.
            If upDnCameraY.Focused Then
                'Indicate that the arm settings have changed  
                boolSettingsChanged = True
                intCameraY_mm = CInt(upDnCameraY.Value)
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In upDnCameraY_ValueChanged :  " & ex.ToString)
        End Try

    End Sub

    Private Sub UpDnCameraZ_ValueChanged(sender As System.Object, e As System.EventArgs) Handles UpDnCameraZ.ValueChanged

        Try
            boolLocationFocused = False
            If UpDnCameraZ.Focused Then
                'Indicate that the arm settings have changed  
                boolSettingsChanged = True
                intCameraZ_mm = CInt(UpDnCameraZ.Value)

            End If


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In UpDnCameraZ_ValueChanged :  " & ex.ToString)
        End Try

    End Sub

    Private Sub upDnCameraTilt_ValueChanged(sender As System.Object, e As System.EventArgs) Handles upDnCameraTilt.ValueChanged

        Try
            boolLocationFocused = False
            If upDnCameraTilt.Focused Then
                'Indicate that the arm settings have changed  
                boolSettingsChanged = True
                intCameraTiltAngle = CInt(upDnCameraTilt.Value)

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In upDnCameraTilt_ValueChanged :  " & ex.ToString)
        End Try

    End Sub

    Private Sub updnShoulderBaseY_ValueChanged(sender As System.Object, e As System.EventArgs) Handles updnShoulderBaseY.ValueChanged

        Try
            boolLocationFocused = False
            If updnShoulderBaseY.Focused Then
                'Indicate that the arm settings have changed  
                boolSettingsChanged = True
                intShoulderBaseY_mm = CInt(updnShoulderBaseY.Value)

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In updnShoulderBaseY_ValueChanged :  " & ex.ToString)
        End Try

    End Sub

End Class
