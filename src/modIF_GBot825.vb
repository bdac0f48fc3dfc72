Option Explicit On
Imports System.Diagnostics.Process

Module modIF_GBot825

    ''' <summary>
    ''' Scales the angle-dependent share of the turn padding in ftnMoveTurn and of the correction in
    ''' ftnHysterisesCorrectedAngle; with 20, a 90 degree request is padded by 0.5 + 4.5 to 95
    ''' degrees.
    ''' </summary>
    Private Const constTurnFudgeFactor As Single = 20
    ''' <summary>
    ''' Taken off the magnitude of odometry distances, after their conversion to inches, by
    ''' ftnHysterisesCorrectedDistance; ftnMoveFwd pads a move from rest by a literal 1 in the
    ''' opposite sense.
    ''' </summary>
    Private Const constER1FwdHysterises As Integer = 1
    ''' <summary>
    ''' Odometry angles smaller than this in magnitude read as zero in ftnHysterisesCorrectedAngle;
    ''' larger ones lose this much toward zero on top of the fudge-factor share.
    ''' </summary>
    Private Const constER1TurnHysterises As Single = 0.5
    ''' <summary>
    ''' Passed as the --step-mode argument when subResetTic reconfigures both drivers.
    ''' </summary>
    Private Const constMicroSteps = 8
    ''' <summary>
    ''' Multiplier from a power level to the --current argument, which is capped at 2000; power 50
    ''' gives 1300, while power 100 gives 2600 and is capped to 2000.
    ''' </summary>
    Private Const constCurrent = 26

    ''' <summary>
    ''' Single scale between centimetres and driver steps, used by ftnCmsToSteps and ftnStepsToCms;
    ''' 10 cm gives 2139.04, stored as 2139 steps.
    ''' </summary>
    Private Const constCmToSteps As Double = 213.90424351550735


    ''' <summary>
    ''' Claimed by ftnMoveCommand before a move is dispatched and cleared by subMoveCommand once
    ''' both drivers have their targets, or on an exception, so a second move waits up to one
    ''' second; the moving and battery commands also check it so drivers are not queried
    ''' mid-command.
    ''' </summary>
    Public boolMoveCommandBusy As Boolean = False
    ''' <summary>
    ''' Driver positions, in steps, at which the current move segment began; subMoveCommand sets
    ''' them when a move is chained onto a moving bot and zeroes them otherwise, and
    ''' subGetRawOdometrGBot825 subtracts them so odometry counts from the segment start.
    ''' </summary>
    Private intStepOffsetL As Integer = 0
    Private intStepOffsetR As Integer = 0

    ''' <summary>
    ''' Marks a ticcmd.exe launch in progress; ftnTicCmd and subWaitProcessEnd wait on it for at
    ''' most 500 ms.
    ''' </summary>
    Public boolTicCmdBusy As Boolean = False
    ''' <summary>
    ''' Lets ftnReadParameter call itself once when the status is short or lacks the parameter;
    ''' after a failed retry it stays set until a later call parses a status of more than ten tokens
    ''' or throws.
    ''' </summary>
    Private boolRetried As Boolean = False

    ''' <summary>
    ''' Returns True only when the --list output contains the driver model name and splits into at
    ''' least five tokens; then tokens 0 and 2 become the left and right serial numbers, are put in
    ''' order, and both drivers are reset at the stopped power level.
    ''' </summary>
    Public Function ftnGBotComsConfig() As Boolean

        Dim strStatus As String = ""
        Dim strParsedText() As String
        Dim strList As String
        Try
            '--------------------------------------- Initialize and get the tic serial numbers --------------------------------------------------------------
            strStatus = ftnTicCmd(" --list  ", True) & "Pad" & vbCrLf
            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strList =  " & vbCrLf & strStatus)
            ' Line breaks become commas, every space is dropped, then each comma is widened to ' ,
            ' ', so the split leaves each field with surrounding spaces; Val ignores them when
            ' serials are compared, and in commands they only add whitespace between arguments.
            strStatus = Replace(strStatus, vbCrLf, ",")
            strStatus = Replace(strStatus, " ", "")
            strStatus = Replace(strStatus, ",", " , ")
            strParsedText = strStatus.Split(CType(",", Char))
            ' The model name is matched in its space-free form because every space was removed
            ' above.
            ftnGBotComsConfig = InStr(strStatus, "TicT825Stepper") <> 0 And strParsedText.Length >= 5
            If ftnGBotComsConfig Then   'check if good reply
                strGBot825SNL = strParsedText(0)
                strGBot825SNR = strParsedText(2)
                ' Puts the numerically smaller serial on the left unless boolSwapWheels is set;
                ' e.g. serials 500 and 300 are exchanged so 300 becomes the left driver.
                If Val(strGBot825SNL) > Val(strGBot825SNR) And Not boolSwapWheels Then      'Reassign left vs right wheel if needed
                    Call subSwapPololuDrivers()
                End If

                ' Leaves both newly identified drivers halted, zeroed, reconfigured and
                ' deenergized at the stopped power level.
                Call subResetTic(intPowerStopped)
            End If
            If boolDebugGBotIF Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strParsedList.Length = " & strParsedText.Length)
                For i = 0 To strParsedText.Length - 1
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strParsedList(i) = " & strParsedText(i))
                Next
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strGBot825SNL = " & strGBot825SNL)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strGBot825SNR = " & strGBot825SNR)
            End If

        Catch ex As Exception
            ' Any exception reports the drivers as not found, and the raw list text is logged for
            ' diagnosis.
            ftnGBotComsConfig = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGBotComsConfig :  " & ex.ToString())
            frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnGBotComsConfig: strList =  " & vbCrLf & strStatus)

        End Try
    End Function

    ''' <summary>
    ''' Exchanges the two serial numbers, so every later command addresses the other board for each
    ''' wheel.
    ''' </summary>
    Public Sub subSwapPololuDrivers()
        Dim strTemp As String
        strTemp = strGBot825SNL
        strGBot825SNL = strGBot825SNR
        strGBot825SNR = strTemp
    End Sub


    ''' <summary>
    ''' Routes one space-separated command by its first word and returns the reply text, or an empty
    ''' string when the command is ignored or fails; nothing reaches the drivers while boolShutDown
    ''' or boolSimulatedMovement is set.
    ''' </summary>
    Public Function ftnGBot_Command(ByRef strCommand As String) As String
        ftnGBot_Command = ""
        Dim strParsedText() As String
        Try

            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " }}}}}}}}}}====     Sent to Bot:    " & strCommand)

            ' Splitting on single spaces keeps empty tokens for repeated spaces, so an argument
            ' must follow the command word after exactly one space: 'move 90' gives '90' at index
            ' 1, while 'move  90' gives an empty token that Val reads as 0.
            strParsedText = strCommand.Split(CType(" ", Char))
            If Not boolShutDown And Not boolSimulatedMovement Then
                Select Case strParsedText(0)
                    Case "move"     'Commands if bot is moving
                        ' A pending stop request drops the move with an empty reply.
                        If boolStop = True Then Exit Function
                        ftnGBot_Command = ftnMoveCommand(strParsedText, strCommand)
                    Case "battery"
                        ' While the bot moves the driver is not queried and a fixed placeholder
                        ' voltage is returned instead.
                        If Not tmiMoveInfo.boolBotIsMoving Then
                            ftnGBot_Command = ftnGetBattery(strParsedText, strCommand)
                        Else
                            Return ("Bot: 12.0V")
                        End If
                    Case "pose"
                        If Not tmiMoveInfo.boolBotIsMoving Then
                            ftnGBot_Command = ftnGetPoseFromOdometryTop()
                        Else
                            ' While moving, the stored pose is reported in the same 'OK x y
                            ' orientation' form that the odometry path returns.
                            ftnGBot_Command = "OK " & tbpBotPose.Location.X.ToString & " " & tbpBotPose.Location.Y.ToString & " " & tbpBotPose.Orientation
                        End If
                    Case "moving"
                        ' Early in the run or while a move is being issued the drivers are not
                        ' queried and the bot is reported as moving; otherwise the left driver's
                        ' current velocity decides.
                        If ftnElapsedTimeS() > 0.5 And Not boolMoveCommandBusy Then
                            ftnGBot_Command = CStr(ftnMoving(True))
                        Else
                            ftnGBot_Command = "True"
                        End If
                    Case "stop"     ' command from Bot Move Control
                        ' The second word is the power level applied after the reset; a bare
                        ' 'stop' has no index 1, so the lookup throws and the Catch below logs it.
                        Call subStop(Val(strParsedText(1)))

                    Case "test"     ' force a multiple read after start up
                        Dim i As Integer
                        ' Runs a hundred left-driver status reads in a row and returns only the
                        ' last one.
                        For i = 1 To 100
                            ftnGBot_Command = ftnGBot825Status(True)
                        Next

                    Case "status"
                        ' Logs both drivers' status and leaves the reply empty.
                        frmDebug.subWriteLogs(" ftnGBot_Command :  STATUS" & vbCrLf & _
                                      ftnGBot825Status(True) & vbCrLf & _
                                      ftnGBot825Status(False))
                    Case "shutdown"
                        ' The Boolean result is returned as the text True or False through
                        ' implicit conversion.
                        ftnGBot_Command = ftnGBot_Close()
                    Case Else

                        ' Any other text is passed unchanged as ticcmd arguments, but only while
                        ' the bot is stationary; e.g. '-d 123 --status' returns the tool's output.
                        If tmiMoveInfo.boolBotIsMoving Then Exit Function
                        ftnGBot_Command = ftnTicCmd(strCommand, True)
                        Exit Select
                End Select
            End If

        Catch ex As Exception
            ' Exceptions are only logged, so the caller gets an empty reply.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGBot_Command :  " & ex.ToString())
        End Try


    End Function


    ''' <summary>
    ''' Marks the bot unselected and, if it had been selected, disconnected; no command is sent to
    ''' either driver.
    ''' </summary>
    Public Function ftnGBot_Close() As Boolean
        Try
            If boolGBotSelected Then
                boolBotConnected = False
            End If
            boolGBotSelected = False
            Return (True)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGBot_Close :  " & ex.ToString())
            Return (False)
        End Try
    End Function


    ''' <summary>
    ''' Polls every 15 ms for up to one second for the previous move to release boolMoveCommandBusy,
    ''' then claims the flag even after a timeout, raises the thread priority and dispatches on
    ''' tomTypeOfMovePlanned; the planned move type, not the command word, picks the handler, and a
    ''' normal return always replies OK.
    ''' </summary>
    Private Function ftnMoveCommand(ByRef strParsedText() As String, strCommand As String) As String
        ftnMoveCommand = "OK"
        Dim targetTimeS As DateTime = Now.AddMilliseconds(1000)
        While boolMoveCommandBusy And Now < targetTimeS And Not boolShutDown
            System.Threading.Thread.Sleep(15)
        End While

        ' After a timeout the unfinished move is only logged and the new one proceeds over it.
        If boolMoveCommandBusy Then     ' let move be completed 
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ====================  subMoveCommand : ERROR boolMoveCommandThreadBusy 1 ")
        End If
        boolMoveCommandBusy = True

        Dim ThreadTemp As Integer
        ThreadTemp = System.Threading.Thread.CurrentThread.Priority
        System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest


        Try
            ' Each handler ends in subMoveCommand, which clears boolMoveCommandBusy itself; only
            ' an unknown move type needs the flag cleared here.
            If tomTypeOfMovePlanned = TypeOfMove.TURN Then
                Call ftnMoveTurn(strParsedText)
            ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD Then
                Call ftnMoveFwd(strParsedText)
            ElseIf tomTypeOfMovePlanned = TypeOfMove.CURVE Then
                Call ftnMoveCurved()
            Else
                boolMoveCommandBusy = False
            End If
        Catch ex As Exception
            ' Releasing the flag before rethrowing lets the next move start without the one-second
            ' wait; the Catch in ftnGBot_Command logs the exception.
            boolMoveCommandBusy = False
            Throw
        End Try

        ' subMoveCommand drops the priority to Normal before its wait loop; this puts back the
        ' priority saved on entry.
        System.Threading.Thread.CurrentThread.Priority = ThreadTemp
    End Function

    ''' <summary>
    ''' Turns in place by the degrees in token 1: pads the angle, converts it to steps using the
    ''' circle the wheels trace, and gives both drivers the same signed step target and velocity,
    ''' whereas ftnMoveFwd gives them opposite signs.
    ''' </summary>
    Public Function ftnMoveTurn(ByRef strParsedText() As String) As String
        ftnMoveTurn = "OK"

        Dim sngAngle As Single
        sngAngle = Val(strParsedText(1))
        ' The padding grows the magnitude by 0.5 plus a twentieth of the angle: 90 becomes 95 and
        ' -90 becomes -95; a zero angle takes the Else branch and becomes -0.5.
        If sngAngle > 0 Then
            sngAngle = sngAngle + (0.5F + sngAngle / constTurnFudgeFactor)
        Else
            sngAngle = sngAngle - (0.5F - sngAngle / constTurnFudgeFactor)
        End If

        Dim intVelocity_uStepsPer10000s As Integer
        Dim sngCmsPerRev As Single = CSng(Math.PI * sngBotWheelSeparation_cm)
        ' Steps per full rotation of the bot, since each wheel then travels pi times the wheel
        ' separation; a 30 cm separation gives 94.25 cm, or 20160 steps.
        Dim intSteps As Single = ftnCmsToSteps(sngCmsPerRev)
        ' Negated so a positive angle gives negative step targets; at 20160 steps per rotation the
        ' padded 95 degrees becomes -5320 steps.
        Dim intSteps2Turn As Integer = CInt(-(intSteps * sngAngle / 360))
        ' Degrees per second times steps per degree, scaled by 10000 into the per-10000-seconds
        ' unit the name carries; 45 dps at 20160 steps per rotation gives 25,200,000.
        intVelocity_uStepsPer10000s = CInt(sngBotAngularVelocity_dps * intSteps / 360 * 10000)

        ' Acceleration is the velocity divided by 100 times the square of acceleration over
        ' velocity; 25,200,000 with a ratio of 2 gives 1,008,000, used for both wheels.
        Dim intAccelL As Integer = intVelocity_uStepsPer10000s / 100 * Math.Pow(sngBotAngularAcceleration_dps2 / sngBotAngularVelocity_dps, 2)
        ' Both step targets and both velocities share a sign, and the drivers are powered at
        ' intPowerMoving.
        Call subMoveCommand(intSteps2Turn, intSteps2Turn, intVelocity_uStepsPer10000s, intVelocity_uStepsPer10000s, intAccelL, intAccelL, intPowerMoving)

    End Function


    ''' <summary>
    ''' Drives straight by the distance in token 1, which passes through ftnInchesToCm before
    ''' conversion to steps; the left driver gets the step count and velocity as computed and the
    ''' right driver their negatives, matching subGetRawOdometrGBot825, which negates the right
    ''' reading.
    ''' </summary>
    Public Function ftnMoveFwd(ByRef strParsedText() As String) As String
        ftnMoveFwd = "OK"
        Dim sngCms As Single

        sngCms = Val(strParsedText(1))
        ' Only a move from rest is padded by 1 away from zero, so 12 becomes 13 and -12 becomes
        ' -13, while zero takes the Else branch and becomes -1; a move chained onto a moving bot
        ' is sent as given.
        If Not tmiMoveInfo.boolBotIsMoving Then
            If sngCms > 0 Then      ' hysterises correction
                sngCms = sngCms + 1
            Else
                sngCms = sngCms - 1
            End If
        End If

        Dim intSteps As Integer
        Dim intVelocity_uStepsPer10000s As Integer
        Dim intAccelL As Integer

        intSteps = ftnCmsToSteps(ftnInchesToCm(sngCms))
        intVelocity_uStepsPer10000s = ftnCmsToSteps(sngBotLinearVelocity_cmps * 10000)
        ' The velocity takes the sign of the steps, so in reverse the left velocity is negative
        ' and the right positive; the acceleration computed next inherits that sign.
        If intSteps < 0 Then intVelocity_uStepsPer10000s = -intVelocity_uStepsPer10000s
        intAccelL = intVelocity_uStepsPer10000s / 100 * Math.Pow(sngBotLinearAcceleration_cmps2 / sngBotLinearVelocity_cmps, 2)
        ' The first argument is the right wheel, so 2139 steps gives right -2139 and left 2139.
        Call subMoveCommand(-intSteps, intSteps, intVelocity_uStepsPer10000s, -intVelocity_uStepsPer10000s, intAccelL, intAccelL, intPowerMoving)

    End Function

    ''' <summary>
    ''' Drives an arc between the planned start and target poses: subDeriveCurveVariables supplies
    ''' radius, side, angle and centre arc length, and each wheel's distance, velocity and
    ''' acceleration come from the centre values scaled by that wheel's arc over the centre arc. The
    ''' left wheel is the outer one on a right curve and the inner one on a left curve.
    ''' </summary>
    Public Function ftnMoveCurved() As String
        ftnMoveCurved = "OK"
        Dim sngRadius, sngAbsRadius, sngAngle, sngArcLength As Single
        Dim boolRight As Boolean
        Dim tbpCenterOfCurvature As typeMapCoordinate

        Dim intAccelL As Integer
        Dim intVelocity_uStepsPer10000s_Center As Integer

        ' Centre-line velocity and acceleration are computed as in ftnMoveFwd before the per-wheel
        ' scaling.
        intVelocity_uStepsPer10000s_Center = ftnCmsToSteps(sngBotLinearVelocity_cmps * 10000)
        intAccelL = intVelocity_uStepsPer10000s_Center / 100 * Math.Pow(sngBotLinearAcceleration_cmps2 / sngBotLinearVelocity_cmps, 2)

        Call subDeriveCurveVariables(tbpStartingPosePlanned, tbpTargetPosePlanned, sngRadius, boolRight, tbpCenterOfCurvature, sngAngle, sngArcLength)

        Dim sngRadianAngle As Single = 0.01745329 * sngAngle     'convert to radians
        Dim sngOuterRadius, sngInnerRadius As Single
        Dim intStepsInnerWheel, intStepsOuterWheel As Integer

        If boolRight Then
            ' Despite their names, sngOuterRadius and sngInnerRadius hold arc lengths: radius plus
            ' or minus half the wheel separation, times the angle in radians; radius 20, half
            ' separation 5 and 90 degrees give 39.27 and 23.56.
            sngOuterRadius = (sngRadius + sngBotHalfWheelSeparation_i) * sngRadianAngle
            sngInnerRadius = (sngRadius - sngBotHalfWheelSeparation_i) * sngRadianAngle

            ' intStepsOuterWheel and intStepsInnerWheel hold velocities rather than step counts;
            ' if sngArcLength is 31.42, the outer wheel gets 1.25 and the inner 0.75 times the
            ' centre velocity, and accelerations scale the same way.
            intStepsOuterWheel = CInt(intVelocity_uStepsPer10000s_Center * sngOuterRadius / sngArcLength)
            intStepsInnerWheel = CInt(intVelocity_uStepsPer10000s_Center * sngInnerRadius / sngArcLength)
            Dim intAccelOuterWheel As Integer = CInt(intAccelL * sngOuterRadius / sngArcLength)
            Dim intAccelInnerWheel As Integer = CInt(intAccelL * sngInnerRadius / sngArcLength)
            ' The arc lengths go through ftnInchesToCm and ftnCmsToSteps to become step targets;
            ' the right wheel gets a negated target and velocity, as in a forward move.
            Call subMoveCommand(-ftnCmsToSteps(ftnInchesToCm(sngInnerRadius)), ftnCmsToSteps(ftnInchesToCm(sngOuterRadius)), intStepsOuterWheel, -intStepsInnerWheel, intAccelOuterWheel, intAccelInnerWheel, intPowerMoving)
        Else
            sngInnerRadius = (sngRadius - sngBotHalfWheelSeparation_i) * sngRadianAngle
            sngOuterRadius = (sngRadius + sngBotHalfWheelSeparation_i) * sngRadianAngle

            intStepsInnerWheel = CInt(intVelocity_uStepsPer10000s_Center * sngInnerRadius / sngArcLength)
            intStepsOuterWheel = CInt(intVelocity_uStepsPer10000s_Center * sngOuterRadius / sngArcLength)

            Dim intAccelOuterWheel As Integer = CInt(intAccelL * sngOuterRadius / sngArcLength)
            Dim intAccelInnerWheel As Integer = CInt(intAccelL * sngInnerRadius / sngArcLength)

            ' Left curve: the left wheel takes the inner arc, velocity and acceleration, and the
            ' right wheel the negated outer ones.
            Call subMoveCommand(-ftnCmsToSteps(ftnInchesToCm(sngOuterRadius)), ftnCmsToSteps(ftnInchesToCm(sngInnerRadius)), intStepsInnerWheel, -intStepsOuterWheel, intAccelInnerWheel, intAccelOuterWheel, intPowerMoving)
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Stops by running the full driver reset at the given power level, which halts and zeroes both
    ''' drivers and then deenergizes them; exceptions are logged rather than passed on.
    ''' </summary>
    Private Sub subStop(ByVal intPowerStopped As Integer)
        '////////////////////////////////////////////////////////////////////////////
        ' Description: Stop all Bot movement
        '////////////////////////////////////////////////////////////////////////////

        Try
            Call subResetTic(intPowerStopped)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subStop :  " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Sends one move to both drivers; step targets are listed right then left, while velocities
    ''' and accelerations are listed left then right. A move chained onto a moving bot changes speed
    ''' on the fly and then retargets relative to the live positions; a move from rest zeroes both
    ''' positions, sends targets and blocks until motion ends.
    ''' </summary>
    Public Sub subMoveCommand(ByVal intStepsR As Integer, intStepsL As Integer, intVelocity_uStepsPer10000s_L As Integer,
                              intVelocity_uStepsPer10000s_R As Integer, ByRef intAccelL As Integer, ByRef intAccelR As Integer, ByRef intPower As Integer)

        Dim strStatus, strCommand As String
        Dim boolBotWasMoving As Boolean

        Try
            System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest  ' for testing
            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveCommand :  " & intStepsL & ", " & intStepsR & ", " & intVelocity_uStepsPer10000s_L & ", " & intVelocity_uStepsPer10000s_R & ", " & intAccelL & ", " & intAccelR)

            boolBotWasMoving = tmiMoveInfo.boolBotIsMoving
            If boolBotWasMoving Then
                ' -y sets a target velocity, so the wheels change speed under the new acceleration
                ' limit without stopping first; the right driver is handled the same way next.
                strCommand = " -d " & strGBot825SNL & "   --max-accel " & intAccelL & " --max-decel 0  --max-speed 499999999 -y " & intVelocity_uStepsPer10000s_L
                Call ftnTicCmd(strCommand, False)
                strCommand = " -d " & strGBot825SNR & "   --max-accel " & intAccelR & " --max-decel 0  --max-speed 499999999 -y " & intVelocity_uStepsPer10000s_R
                Call ftnTicCmd(strCommand, False)
                Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True)

                ' Waits sngBotLinearAccelerationTime_s in milliseconds, e.g. 0.5 s gives 500 ms,
                ' before positions are read and retargeted.
                Dim intSleepMS As Integer = sngBotLinearAccelerationTime_s * 1000
                Call subWait_ms(intSleepMS)

                Dim targetTime As Date = Now
                strStatus = "Currentposition"
                ' The right driver's current position becomes its new offset and the move is added
                ' to it, less the steps covered while the status read ran; offset 10,000 and a 0.1
                ' s read at 20,000,000 per 10000 s add 10,000 - 200 to intStepsR.
                intStepOffsetR = Val(ftnReadParameter(strStatus, False))
                intStepsR = intStepsR + (intStepOffsetR - Now.Subtract(targetTime).TotalSeconds * intVelocity_uStepsPer10000s_R / 10000)
                strCommand = " -d " & strGBot825SNR & " --max-speed " & Math.Abs(intVelocity_uStepsPer10000s_R) & " -p " & intStepsR
                Call ftnTicCmd(strCommand, False)

                targetTime = Now
                strStatus = "Currentposition"
                ' The left wheel repeats this after the right one, with its own read time
                ' measured.
                intStepOffsetL = Val(ftnReadParameter(strStatus, True))
                intStepsL = intStepsL + (intStepOffsetL - Now.Subtract(targetTime).TotalSeconds * intVelocity_uStepsPer10000s_L / 10000)
                strCommand = " -d " & strGBot825SNL & " --max-speed " & Math.Abs(intVelocity_uStepsPer10000s_L) & " -p " & intStepsL
                Call ftnTicCmd(strCommand, False)

                ' A target beyond 800,000,000 steps either way stops the bot through ftnBotStop
                ' and is logged.
                If Math.Abs(intStepsL) > 800000000 Or Math.Abs(intStepsR) > 800000000 Then   ' Unrecovarable error detected. Force initialization
                    Call ftnBotStop(tbpBotPose, intPowerStopped)
                    frmDebug.subWriteLogs(" /////////////  subMoveCommand : ERROR:  intStepsL / R =  " & intStepsL & " / " & intStepsR)
                End If
            Else
                ' From rest each driver is resumed, cleared of errors, halted with its position
                ' set to 0, given intPowerMoving times constCurrent capped at 2000, and limited to
                ' the given acceleration and speed; position targets are sent only after both
                ' drivers are prepared.
                strCommand = " -d " & strGBot825SNL & " --resume --clear-driver-error --halt-and-set-position 0 --current " & Int(Math.Min(intPowerMoving * constCurrent, 2000)).ToString() & " --max-accel " & intAccelL & " --max-decel 0  --max-speed " & Math.Abs(intVelocity_uStepsPer10000s_L)
                Call ftnTicCmd(strCommand, False)

                strCommand = " -d " & strGBot825SNR & " --resume --clear-driver-error --halt-and-set-position 0 --current " & Int(Math.Min(intPowerMoving * constCurrent, 2000)).ToString() & " --max-accel " & intAccelR & " --max-decel 0  --max-speed " & Math.Abs(intVelocity_uStepsPer10000s_R)
                Call ftnTicCmd(strCommand, False)

                ' Zero offsets match the zeroed driver positions, so odometry counts from this
                ' move's start.
                intStepOffsetL = 0
                intStepOffsetR = 0
                strCommand = " -d " & strGBot825SNL & " -p " & intStepsL
                Call ftnTicCmd(strCommand, False)

                strCommand = " -d " & strGBot825SNR & " -p " & intStepsR
                Call ftnTicCmd(strCommand, False)
                Call ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True)
            End If

            ' Both busy flags are cleared as soon as targets are sent, before the wait below, so a
            ' following move can be chained while this one runs.
            boolMoveCommandBusy = False
            tmiMoveInfo.boolMoveCommandInProgress = False

            System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Normal  '  for testing
            ' Only a move from rest blocks the caller, polling every 15 ms until
            ' tmiMoveInfo.boolBotIsMoving turns false or shutdown or stop is flagged; a chained
            ' move returns at once.
            If Not boolBotWasMoving Then
                While tmiMoveInfo.boolBotIsMoving And Not boolShutDown And Not boolStop
                    Call subWait_ms(15)    ' this eats up a lot of time
                End While
            End If

        Catch ex As Exception
            ' Clearing both flags on failure keeps later moves from waiting on a command that
            ' never completed; the arguments are logged with the exception.
            boolMoveCommandBusy = False
            tmiMoveInfo.boolMoveCommandInProgress = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subMoveCommand :  " & ex.ToString())
            frmDebug.subWriteLogs(" subMoveCommand : intStepsL =  " & intStepsL)
            frmDebug.subWriteLogs(" subMoveCommand : intStepsR =  " & intStepsR)
            frmDebug.subWriteLogs(" subMoveCommand : intVelocity_uStepsPer10000s_L =  " & intVelocity_uStepsPer10000s_L)
            frmDebug.subWriteLogs(" subMoveCommand : intVelocity_uStepsPer10000s_R =  " & intVelocity_uStepsPer10000s_R)
            frmDebug.subWriteLogs(" subMoveCommand : intAccelL =  " & intAccelL)
            frmDebug.subWriteLogs(" subMoveCommand : intAccelR =  " & intAccelR)
        End Try
    End Sub


    ''' <summary>
    ''' Reads both drivers' status and treats 'No target' or the 'Motor Controller ERROR' marker
    ''' appended by ftnGBot825Status as a failed move: it stops the bot, widens pose uncertainty,
    ''' relocalizes, announces the failure and, once the bot has stopped, starts driving to
    ''' tbpDestination again.
    ''' </summary>
    Public Sub subCheckForMoveError()
        Dim strStatus As String = ftnGBot825Status(True) & ftnGBot825Status(False)

        ' InStr returns a position or 0, and Or on two non-negative positions is nonzero exactly
        ' when either text was found.
        If InStr(strStatus, "No target") Or InStr(strStatus, "Motor Controller ERROR") Then
            tmiMoveInfo.boolMoveCommandInProgress = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " +/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=+/=  subMoveCommand Target = No target:  " & vbCrLf & strStatus)

            tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
            ' Uncertainty is widened to 35 in X and Y and 55 in orientation before ftnLocalizeTop
            ' refines the stopped pose.
            tbpBotPose.LocationUncertainty.X = 35
            tbpBotPose.LocationUncertainty.Y = 35
            tbpBotPose.OrientationUncertainty = 55
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
            Call subSpeak("play phrase fail")
            Call subSpeak("play phrase 'ERROR Motor Controller failure'")
            boolMoveCommandBusy = False
            ' The drive to tbpDestination restarts from the relocalized pose only when the bot is
            ' no longer moving; otherwise the Sub simply ends.
            If Not tmiMoveInfo.boolBotIsMoving Then
                boolDrivingToDestination = False
                ftnDriveToDestinationTop(tbpBotPose, tbpDestination, False, sngBotDiameter_i / 3, True)
                Exit Sub
            End If
        Else
            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " +\\\\\\\\\\\\\\\\\\\\\\\\\" & "  strStatus:  " & vbCrLf & strStatus)
        End If
    End Sub


    ''' <summary>
    ''' Waits up to 500 ms, polling every 15 ms, while another launch is flagged or a process named
    ''' proTic exists, and proceeds even after a timeout. With boolReadResult the tool's standard
    ''' output is read to its end and returned; otherwise the call returns without waiting for the
    ''' tool, with the default ' ' as result.
    ''' </summary>
    Public Function ftnTicCmd(ByRef strArguments As String, ByRef boolReadResult As Boolean) As String
        '////////////////////////////////////////////////////////////////////////////
        ' Description:  all tic commands sent to the driver pass through here.  Can also be used with strArguments = "-h" to return the TIC help file
        ' Calling Arguments:    strArguments

        Dim targetTimeS As DateTime = Now.AddMilliseconds(500)
        Dim TargetProcess() As System.Diagnostics.Process
        Dim ProcessStartInfo As System.Diagnostics.ProcessStartInfo
        Dim strStatus As String
        Dim varExitCode As Integer
        Try
            ftnTicCmd = " "

            TargetProcess = GetProcessesByName("proTic")
            ' Each pass re-reads the process list; the loop ends once neither condition holds or
            ' the deadline passes.
            While (boolTicCmdBusy Or TargetProcess.Length > 0) And Now < targetTimeS
                If TargetProcess.Length > 0 Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  =======================++++++++++++++++++++//////////// ftnTicCmd:  TargetProcess.Length ")
                TargetProcess = GetProcessesByName("proTic")
                Call subWait_ms(15)
            End While
            ' The flag is claimed after the wait whether or not it was released, and is cleared
            ' again on both the normal and the exception path.
            boolTicCmdBusy = True
            If Not Now < targetTimeS Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  =======================++++++++++++++++++++//////////// ftnTicCmd:  TIMEOUT ")
            End If

            If boolDebugGBotIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnTicCmd:   " & strArguments)


            ' The argument string is passed as given, so callers supply the -d serial selection
            ' themselves.
            ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("ticcmd.exe", strArguments)
            ProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            ProcessStartInfo.CreateNoWindow = True
            If boolReadResult Then
                ' Redirecting output requires UseShellExecute False; ReadToEnd blocks until the
                ' tool closes its output.
                ProcessStartInfo.UseShellExecute = False
                ProcessStartInfo.RedirectStandardOutput = True
                Dim procTic As New System.Diagnostics.Process() With {
                    .StartInfo = ProcessStartInfo
                }
                procTic.Start()
                ftnTicCmd = procTic.StandardOutput.ReadToEnd
                procTic.Close()
            Else

                Dim procTic As New System.Diagnostics.Process() With {
                    .StartInfo = ProcessStartInfo
                }
                procTic.Start()
                ' Close frees the process handle without waiting for the tool to exit or stopping
                ' it.
                procTic.Close()
            End If

            boolTicCmdBusy = False

        Catch ex As Exception
            boolTicCmdBusy = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnTicCmd :  " & ex.ToString())
        End Try
    End Function


    ''' <summary>
    ''' Same 500 ms wait with 15 ms polling as ftnTicCmd, but it also ends on shutdown and neither
    ''' claims boolTicCmdBusy nor starts anything.
    ''' </summary>
    Public Sub subWaitProcessEnd()
        '////////////////////////////////////////////////////////////////////////////
        ' Description: Give the Tic processer time to finsh any process
        '////////////////////////////////////////////////////////////////////////////


        Dim targetTimeS As DateTime = Now.AddMilliseconds(500)
        Dim TargetProcess() As System.Diagnostics.Process = GetProcessesByName("proTic")
        While (boolTicCmdBusy Or TargetProcess.Length > 0) And Now < targetTimeS And Not boolShutDown
            If TargetProcess.Length > 0 Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  =======================++++++++++++++++++++//////////// ftnTicCmd:  TargetProcess.Length ")
            End If
            TargetProcess = GetProcessesByName("proTic")
            Call subWait_ms(15)
        End While

    End Sub


    ''' <summary>
    ''' Full reset of both drivers: halt and zero positions, wait a second if the bot had been
    ''' moving, reapply step mode, mixed decay and current at intPower with a zero target velocity,
    ''' then deenergize; HALT is recorded in move info with True at the start and with False at the
    ''' end.
    ''' </summary>
    Public Sub subResetTic(ByRef intPower As Integer)
        '////////////////////////////////////////////////////////////////////////////
        ' Description: Reset and reenergize the tic to remove any stop commands
        '////////////////////////////////////////////////////////////////////////////


        Dim strStatus, strCommand As String
        Dim threadTemp As Integer
        Try
            threadTemp = Threading.Thread.CurrentThread.Priority
            Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
            ' Snapshot taken before HALT is recorded, so the wait below reflects whether the bot
            ' was moving when the reset began; this local hides the module-level tmiMoveInfo
            ' inside the method.
            Dim tmiMoveInfo As typeMoveInfo = ftnGetMoveInfo()

            Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True)
            strCommand = " -d " & strGBot825SNL & " --resume --clear-driver-error --halt-and-set-position 0 "
            Call ftnTicCmd(strCommand, False)
            strCommand = " -d " & strGBot825SNR & " --resume --clear-driver-error --halt-and-set-position 0 "
            Call ftnTicCmd(strCommand, False)
            ' Offsets are zeroed together with the driver positions so odometry restarts from 0.
            intStepOffsetL = 0
            intStepOffsetR = 0
            If tmiMoveInfo.boolBotIsMoving Then        'wait for the bot to come to a complete stop since you cant reset when moving
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************************** subResetTic :  Called while Bot was moving")
                Call subWait_ms(1000)
            End If
            ' Current is intPower times constCurrent capped at 2000, as in subMoveCommand; -y 0
            ' sets a zero target velocity before the drivers are deenergized.
            strCommand = " -d " & strGBot825SNL & " --resume --clear-driver-error --step-mode " & constMicroSteps & " --decay mixed --current " & Int(Math.Min(intPower * constCurrent, 2000)).ToString & " -y 0"
            Call ftnTicCmd(strCommand, False)
            strCommand = " -d " & strGBot825SNR & " --resume --clear-driver-error --step-mode " & constMicroSteps & " --decay mixed --current " & Int(Math.Min(intPower * constCurrent, 2000)).ToString & " -y 0"
            Call ftnTicCmd(strCommand, False)
            strCommand = " -d " & strGBot825SNL & " --deenergize "
            Call ftnTicCmd(strCommand, False)
            strCommand = " -d " & strGBot825SNR & " --deenergize "
            Call ftnTicCmd(strCommand, False)
            Call ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)
            Threading.Thread.CurrentThread.Priority = threadTemp
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subResetTic :  " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Returns one driver's --status text, True selecting the left serial and False the right, with
    ''' 'STAT STAT STAT STAT' appended, or 'FAILED' if an exception occurs.
    ''' </summary>
    Public Function ftnGBot825Status(ByRef boolLeftWheel As Boolean) As String
        '////////////////////////////////////////////////////////////////////////////
        ' Description: Description: Get the Tic status
        '////////////////////////////////////////////////////////////////////////////

        Dim strArg As String
        ftnGBot825Status = " "
        Try

            If boolLeftWheel Then
                strArg = " -d " & strGBot825SNL & " --status  "
                ftnGBot825Status = ftnTicCmd(strArg, True)
            Else
                strArg = " -d " & strGBot825SNR & " --status  "
                ftnGBot825Status = ftnTicCmd(strArg, True)
            End If


            ' In debug mode while the bot moves, a status containing 'No target' also gets 'Motor
            ' Controller ERROR ' appended, which is the marker subCheckForMoveError searches for.
            If boolDebugGBotIF And tmiMoveInfo.boolBotIsMoving Then
                If InStr(ftnGBot825Status, "No target") Then

                    ftnGBot825Status = ftnGBot825Status & "Motor Controller ERROR "
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ftnGBot825Status :  Motor Controller ERROR.   boolLeftWheel = " & boolLeftWheel)
                    frmDebug.subWriteLogs(ftnGBot825Status)
                End If
            End If
            ftnGBot825Status = ftnGBot825Status & "STAT STAT STAT STAT"
        Catch ex As Exception
            frmDebug.subWriteLogs(" ftnGBot825Status FAILED :  " & vbCrLf & ftnGBot825Status)
            ftnGBot825Status = "FAILED"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGBot825Status :  " & ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Flattens one driver's status so each 'Name: value' line becomes a space-free name token
    ''' followed by its value, then returns the token after the first one containing the requested
    ''' name (case-sensitive). A status of ten or fewer tokens, or one without the name, is read
    ''' once more by a recursive call guarded by boolRetried; a second failure returns FAILED, an
    ''' exception 'FAILED  for ex'.
    ''' </summary>
    Public Function ftnReadParameter(ByRef strParameterName As String, ByRef boolLeftWheel As Boolean) As String
        '////////////////////////////////////////////////////////////////////////////
        ' Description: Returns the value of the requested stepper driver parameter
        ' Calling Arguments:    strParameterName;  boolLeftWheel
        '////////////////////////////////////////////////////////////////////////////
        Dim strParameterValues(), boolShowAll As Boolean
        boolShowAll = False
        ftnReadParameter = "0"
        Dim strStatus As String = ""
        Dim strPararameterValues() As String
        Dim i As Integer

        Try

            strStatus = ftnGBot825Status(boolLeftWheel)
            ' Trace: 'Current position:  1234' plus a line break becomes 'Current position:
            ' 1234:', then 'Currentposition:1234:', then 'Currentposition 1234 ', which splits
            ' into the name, the value and an empty token.
            strStatus = Replace(strStatus, vbCrLf, ":")
            strStatus = Replace(strStatus, " ", "")
            strStatus = Replace(strStatus, ":", " ")
            strPararameterValues = strStatus.Split(CType(" ", Char))
            If strPararameterValues.Length > 10 Then
                ' The flag is read and cleared before the search, so a retry launched from here
                ' runs with boolWasRetried True and cannot recurse again.
                Dim boolWasRetried As Boolean = boolRetried
                boolRetried = False
                i = 0
                ' Stops at the last token; a match there has no value and counts as not found.
                Do While i < strPararameterValues.Length - 1 And InStr(strPararameterValues(i), strParameterName) = 0
                    i += 1
                Loop
                If i < strPararameterValues.Length - 1 Then
                    ftnReadParameter = strPararameterValues(i + 1)
                ElseIf Not boolWasRetried Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ============================ ftnReadParameter:  WARNING - incomplete status for strParameterName = " & strParameterName & vbCrLf & strStatus)
                    boolRetried = True
                    ftnReadParameter = ftnReadParameter(strParameterName, boolLeftWheel)
                Else
                    ftnReadParameter = "FAILED"
                End If
                If boolDebugGBotIF Then
                    ' Debug only: scans on from the matched position to the first token containing
                    ' 'themotor' and logs it with the following three tokens when the first or
                    ' third of them is not None.
                    Do While i < strPararameterValues.Length - 3 And InStr(strPararameterValues(i), "themotor") = 0
                        i += 1
                    Loop
                    If (strPararameterValues(i + 1) <> "None" Or strPararameterValues(i + 3) <> "None") And InStr(strStatus, "Intentionally de-energized") = 0 Then
                        If InStr(strPararameterValues(i), "themotor") Then frmDebug.subWriteLogs("  ftnReadParameter :  WARNING - ERRORS detected while reading  " & strParameterName & " / boolLeftWheel = " & boolLeftWheel & vbCrLf & strPararameterValues(i) & "   " & strPararameterValues(i + 1) & vbCrLf & strPararameterValues(i + 2) & "   " & strPararameterValues(i + 3))
                    End If
                End If
            Else
                If Not boolRetried Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ============================ ftnReadParameter:  WARNING - invalid status for strParameterName = " & strParameterName & vbCrLf & strStatus)
                    boolRetried = True
                    ftnReadParameter = ftnReadParameter(strParameterName, boolLeftWheel)
                Else
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & "  ============================ ftnReadParameter:  FAILED to read status for strParameterName = " & strParameterName & vbCrLf & strStatus)
                    ftnReadParameter = "FAILED"
                End If
            End If
            If boolShowAll And boolDebugGBotIF Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  === ftnReadParameter:  " & strParameterName & " = " & ftnReadParameter)
            End If

        Catch ex As Exception
            ' Clearing boolRetried on an exception lets the next call retry again.
            boolRetried = False
            ftnReadParameter = "FAILED  for ex"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnReadParameter :  " & ex.ToString())
            frmDebug.subWriteLogs("  ftnReadParameter:  strParameterName = " & strParameterName)
            frmDebug.subWriteLogs("  ftnReadParameter:  strStatus = " & vbCrLf & strStatus)

        End Try
    End Function


    ''' <summary>
    ''' Reports motion from the reported current velocity: a FAILED read on the requested wheel
    ''' falls back to the other wheel, text Val cannot parse counts as 0 and so as stopped, and an
    ''' exception returns True, so the bot is taken as still moving.
    ''' </summary>
    Public Function ftnMoving(ByRef boolLeftWheel As Boolean) As Boolean
        '////////////////////////////////////////////////////////////////////////////
        ' Description:  Determine if bot is moving based on the commanded velocity
        ' Calling Arguments:    boolLeftWheel
        '////////////////////////////////////////////////////////////////////////////

        Dim strStatus, strCurrentVelocityL As String
        Dim sngCurrentVelocity As Single
        Try
            strStatus = ftnReadParameter("Currentvelocity", boolLeftWheel)
            If strStatus = "FAILED" Then strStatus = ftnReadParameter("Currentvelocity", Not boolLeftWheel)
            sngCurrentVelocity = Val(strStatus)
            ftnMoving = sngCurrentVelocity <> 0     'moving
            ' In debug mode the right driver is also read, and both velocities must be nonzero for
            ' True.
            If boolDebugGBotIF Then
                strCurrentVelocityL = ftnReadParameter("Currentvelocity", False)
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ****************  ftnMoving :  Velocity Left /Right = " & strStatus & " / " & strCurrentVelocityL)
                ftnMoving = sngCurrentVelocity <> 0 And Val(strCurrentVelocityL) <> 0           ' returns TRUE if both wheels are not zero
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnMoving :  " & ex.ToString())
            Return (True)
        End Try
    End Function

    ''' <summary>
    ''' Starts from a dead-reckoning pose and, unless a move command is being issued, replaces it
    ''' with a pose from wheel odometry for the current move type, measured from that move's
    ''' starting pose; the reply has the form 'OK x y orientation'.
    ''' </summary>
    Private Function ftnGetPoseFromOdometryTop() As String
        '////////////////////////////////////////////////////////////////////////////
        ' Description: Get the Pose based on odonetr
        ' Calling Arguments:    tbpBotPose
        '////////////////////////////////////////////////////////////////////////////

        Dim tbpPose As typeBotPose = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)
        If Not tmiMoveInfo.boolMoveCommandInProgress Then

            Dim tmiCurrentMoveInfo As typeMoveInfo = ftnGetMoveInfo()
            Dim sngTurnOffsetLR, sngAngularTraveled, sngCourseOffsetAngle, sngFwdOffsetLR, sngCmsL, sngCmsR, sngFwdTraveled As Single
            Call subGetRawOdometrGBot825(sngCmsL, sngCmsR)
            Dim sngOffset As Single 'Start time offset since we did not start at time 0
            Dim sngFwdStartOffset, sngTurnStartOffset As Single
            ' While moving, amounts proportional to sngBotLinearVelocity_cmps are added to the
            ' readings: 0.075 times it for turns, forward moves and the left wheel in curves, and
            ' 0.037 times it for the right wheel in curves; 20 gives 1.5 and 0.74.
            If tmiCurrentMoveInfo.boolBotIsMoving Then
                sngOffset = sngBotLinearVelocity_cmps * 0.075
                sngTurnStartOffset = sngBotLinearVelocity_cmps * 0.037
            Else
                sngOffset = 0
                sngTurnStartOffset = 0
            End If
            ' 999999 is the failure value from subGetRawOdometrGBot825; a failed left read keeps
            ' the dead-reckoning pose, and a curve also needs a good right read.
            If sngCmsL <> 999999 Then
                Dim sngCmsTraveled As Single
                Select Case tmiCurrentMoveInfo.tomTypeOfMove
                    Case TypeOfMove.TURN
                        ' Negating the left reading sets the sign the two branches test; degrees
                        ' are the arc over pi times the wheel separation, times 360, so 23.56 cm
                        ' on a 30 cm separation is 90 degrees.
                        sngCmsL = -sngCmsL
                        If sngCmsL > 0 Then     'Turn in RIGHT
                            sngAngularTraveled = sngCmsL * 360 / sngBotWheelSeparation_cm / Math.PI + sngOffset
                            ' The correction shrinks the reading toward zero, roughly undoing
                            ' ftnMoveTurn's padding: a turn padded to 95 degrees reads back as
                            ' 89.75.
                            sngCourseOffsetAngle = ftnHysterisesCorrectedAngle(sngAngularTraveled)
                            tbpPose = ftnTurnDR(tmiCurrentMoveInfo.tbpStartingPose, sngCourseOffsetAngle, True)
                        Else        'Turn is LEFT
                            sngAngularTraveled = sngCmsL * 360 / sngBotWheelSeparation_cm / Math.PI - sngOffset
                            sngCourseOffsetAngle = ftnHysterisesCorrectedAngle(sngAngularTraveled)
                            tbpPose = ftnTurnDR(tmiCurrentMoveInfo.tbpStartingPose, sngCourseOffsetAngle, True)
                        End If

                    Case TypeOfMove.FWD
                        ' Forward distance uses the left wheel alone; the offset is added away
                        ' from zero and the sum is converted to inches before the hysteresis
                        ' correction.
                        If sngCmsL > 0 Then     'Fwd
                            sngCmsTraveled = sngCmsL + sngOffset
                            sngFwdTraveled = ftnHysterisesCorrectedDistance(ftnCmToInches(sngCmsTraveled))
                            tbpPose = ftnFwdDR(tmiCurrentMoveInfo.tbpStartingPose, sngFwdTraveled, True)
                        Else        'Reverse
                            sngCmsTraveled = sngCmsL - sngOffset
                            sngFwdTraveled = ftnHysterisesCorrectedDistance(ftnCmToInches(sngCmsTraveled))
                            tbpPose = ftnFwdDR(tmiCurrentMoveInfo.tbpStartingPose, sngFwdTraveled, True)
                        End If
                    Case TypeOfMove.CURVE
                        If sngCmsR <> 999999 Then
                            If sngCmsL > 0 Then ' Fwd
                                ' The curve distance is the mean of both wheel readings with their
                                ' offsets, halved after conversion to inches; the right reading
                                ' was already sign-flipped, so both wheels count positive going
                                ' forward.
                                sngCmsTraveled = sngCmsL + sngOffset + (sngCmsR + sngTurnStartOffset)
                                sngFwdTraveled = ftnHysterisesCorrectedDistance(ftnCmToInches(sngCmsTraveled) / 2)
                                tbpPose = ftnCurve_DR(tmiCurrentMoveInfo.tbpStartingPose, sngFwdTraveled, tmiCurrentMoveInfo.tbpTargetPose, True)
                            Else    ' Rev
                                sngCmsTraveled = sngCmsL - sngOffset + (sngCmsR - sngTurnStartOffset)
                                sngFwdTraveled = ftnHysterisesCorrectedDistance(ftnCmToInches(sngCmsTraveled) / 2)
                                tbpPose = ftnCurve_DR(tmiCurrentMoveInfo.tbpStartingPose, sngFwdTraveled, tmiCurrentMoveInfo.tbpTargetPose, True)
                            End If
                        End If

                End Select
            End If
        End If

        If boolDebugGBotIF Then frmDebug.subWritePose(ftnElapsedTimeS() & " =============== ftnGetPoseFromOdometryTop: tbpPose ", tbpPose)

        Return ("OK " & tbpPose.Location.X.ToString & " " & tbpPose.Location.Y.ToString & " " & tbpPose.Orientation)
    End Function

    ''' <summary>
    ''' Reads each driver's current position, subtracts that wheel's step offset and converts to
    ''' centimetres; the right value is negated to undo the opposite sign the right driver receives,
    ''' and a read that fails twice yields 999999 instead.
    ''' </summary>
    Public Sub subGetRawOdometrGBot825(ByRef sngCmsL As Single, ByRef sngCmsR As Single)
        '////////////////////////////////////////////////////////////////////////////
        ' Description: Get the raw odometry data and convert to single precision
        ' Calling Arguments: sngCmsL, sngCmsR         
        '////////////////////////////////////////////////////////////////////////////

        Dim strCurrentvelocity, strCurrentVelocityL, strCurrentposition As String
        Dim boolShowAll As Boolean = False
        strCurrentposition = ftnReadParameter("Currentposition", True)
        ' A FAILED result is read once more before the wheel is given the failure value.
        If strCurrentposition = "FAILED" Then strCurrentposition = ftnReadParameter("Currentposition", True)

        If strCurrentposition = "FAILED" Then
            sngCmsL = 999999
            frmDebug.subWriteLogs("========================= subGetRawOdometryGBot825 L: FAILED **********************************")
        Else
            ' E.g. a position of 12139 with offset 10000 leaves 2139 steps, or 10.0 cm.
            sngCmsL = ftnStepsToCms(Val(strCurrentposition) - intStepOffsetL)
        End If


        strCurrentposition = ftnReadParameter("Currentposition", False)
        If strCurrentposition = "FAILED" Then strCurrentposition = ftnReadParameter("Currentposition", False)
        If strCurrentposition = "FAILED" Then
            sngCmsR = 999999
            frmDebug.subWriteLogs("========================= subGetRawOdometryGBot825 R: FAILED **********************************")
        Else
            sngCmsR = -ftnStepsToCms(Val(strCurrentposition) - intStepOffsetR)

        End If
        If boolShowAll And boolDebugOdometry Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetRawOdometrGBot825:  sngCmsL raw       = " & sngCmsL & ":   sngCmsR raw      = " & sngCmsR)

    End Sub
    ''' <summary>
    ''' Takes constER1FwdHysterises off the magnitude and clamps at zero: 5 becomes 4, -3 becomes
    ''' -2, 0.6 becomes 0 and zero stays zero; during a course correction the distance is returned
    ''' unchanged.
    ''' </summary>
    Public Function ftnHysterisesCorrectedDistance(ByRef sngDistanceFromStart As Single) As Single
        '////////////////////////////////////////////////////////////////////////////
        ' Description:   compensate for erro caused by the design of the odometer
        ' Calling Arguments:    sngDistanceFromStart
        ' Globals:  constER1FwdHysterises
        '////////////////////////////////////////////////////////////////////////////

        If tmiMoveInfo.boolCourseCorrection Then        'Cancel if CORRECtiING
            Return (sngDistanceFromStart)
        ElseIf sngDistanceFromStart > 0 Then
            Return (Math.Max(0, sngDistanceFromStart - constER1FwdHysterises))

        Else
            Return (Math.Min(0, sngDistanceFromStart + constER1FwdHysterises))
        End If
    End Function

    ''' <summary>
    ''' Shrinks an odometry angle toward zero by the same fixed 0.5 and one-twentieth share that
    ''' ftnMoveTurn adds to a requested angle.
    ''' </summary>
    Public Function ftnHysterisesCorrectedAngle(ByRef sngAngleTraveled As Single) As Single
        '////////////////////////////////////////////////////////////////////////////
        ' Description:   compensate for erro caused by the design of the odometer
        ' Calling Arguments:    sngAngleTraveled
        ' Globals:  constER1TurnHysterises
        '////////////////////////////////////////////////////////////////////////////
        If Math.Abs(sngAngleTraveled) < constER1TurnHysterises Then Return (0)

        ' Above the threshold the magnitude loses 0.5 plus a twentieth of the angle, clamped at
        ' zero: 95 gives 95 - 0.5 - 4.75 = 89.75, and -95 gives -89.75.
        If sngAngleTraveled > 0 Then
            Return (Math.Max(0, sngAngleTraveled - constER1TurnHysterises - sngAngleTraveled / constTurnFudgeFactor))
        Else
            Return (Math.Min(0, sngAngleTraveled + constER1TurnHysterises - sngAngleTraveled / constTurnFudgeFactor))
        End If
    End Function


    ''' <summary>
    ''' While a move is being issued it returns the cached voltage text without querying; otherwise
    ''' it reads voltage from the left driver, retrying once on FAILED, strips the V and stores the
    ''' number in sngBotBatteryVoltage. The reply is the number text rather than the formatted
    ''' status, and 8888 after an exception.
    ''' </summary>
    Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String
        Try
            Dim strStatus, strVoltage, strCommand2 As String
            If tmiMoveInfo.boolMoveCommandInProgress Or boolMoveCommandBusy Then
                strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
                Return (strStatusBotVoltage)
            End If

            strStatus = ftnReadParameter("voltage", True)
            If strStatus = "FAILED" Then strStatus = ftnReadParameter("voltage", True)
            strVoltage = Replace(strStatus, "V", "")
            sngBotBatteryVoltage = Val(strVoltage)
            ' A reading of zero, including FAILED, which Val reads as 0, or a disconnected bot
            ' shows '   ??   ' and resets the stored voltage; the No power phrase is spoken only
            ' while connected.
            If sngBotBatteryVoltage = 0 Or Not boolBotConnected Then
                strStatusBotVoltage = "   ??   "
                sngBotBatteryVoltage = 0
                If boolBotConnected Then
                    strCommand2 = "play phrase 'No power'"
                    Call subSpeak(strCommand2)

                End If
            Else
                strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"

            End If
            Return (strVoltage)

        Catch ex As Exception
            ftnGetBattery = "8888"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetBattery :  " & ex.ToString())
        End Try
    End Function


    ''' <summary>
    ''' Assigning the Double product to the Integer result rounds to nearest with halves to even, so
    ''' 1 cm gives 214 steps; a product outside the Integer range throws OverflowException.
    ''' </summary>
    Public Function ftnCmsToSteps(ByRef sngCms As Single) As Integer
        '////////////////////////////////////////////////////////////////////////////
        ' Description:  Convert cms to steps
        '////////////////////////////////////////////////////////////////////////////
        ftnCmsToSteps = sngCms * constCmToSteps
    End Function
    ''' <summary>
    ''' Inverse of ftnCmsToSteps: 2139 steps gives 10.0 cm, so a round trip can differ by up to half
    ''' a step of rounding.
    ''' </summary>
    Public Function ftnStepsToCms(ByRef intSteps As Integer) As Single
        '////////////////////////////////////////////////////////////////////////////
        ' Description:  Convert steps to cms
        '////////////////////////////////////////////////////////////////////////////
        ftnStepsToCms = intSteps / constCmToSteps
    End Function

End Module
