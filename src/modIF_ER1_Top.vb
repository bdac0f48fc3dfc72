Imports System.Math

Module modIF_ER1_Top

#Region " Constants "

	Private Const sngTurnFudgeFactor As Single = 60  'degrees; empirical rotation about the pivot point that guarantees hysterises for most angular speeds

	Private Const constER1FwdHysterises As Integer = 1      'cm
	Private Const constER1TurnHysterises As Single = 0.5    'degrees
#End Region

#Region " ER1 Text Command "

	''' <summary>
	''' Returns an empty string on shutdown, in simulated movement, or for an unrecognised command.
	''' The debug log is written before these checks.
	''' </summary>
	Public Function ftnER1_Command(ByRef strCommand As String) As String

		ftnER1_Command = ""

		If boolDebugER1IF Then
			frmDebug.subWriteLogs(" }}}}}}}}}}==== ")
			frmDebug.subWriteLogs(" }}}}}}}}}}====     Sent to Bot:    " & strCommand)
		End If

		Dim strText() As String = strCommand.Split(" "c)

		If boolShutDown = True Then Exit Function
		If boolSimulatedMovement Then Exit Function    'We are just pretending to operate...move along

		Select Case strText(0)

			Case "move"
				If boolStop Then Exit Function
				' The kind of move comes from tomTypeOfMovePlanned, not from the text. Only the
				' turn and straight moves read the second word.
				ftnER1_Command = ftnMoveCommand(strText, strCommand)

			Case "battery"
				ftnER1_Command = ftnGetBattery(strText, strCommand)

			Case "input"
				If UBound(strText) > 0 AndAlso strText(1) = "analog" Then ftnER1_Command = ftnGetAnalog(strText, strCommand)

			Case "pose"
				ftnER1_Command = ftnGetPoseFromOdometryTop()

			Case "moving"
				ftnER1_Command = ftnMoving()

			Case "bumper"
				ftnER1_Command = ftnGetBumper(strText, strCommand)

			Case "stop"
				' "stop" must carry a power percentage as its second word, otherwise strText(1) is
				' out of range.
				ftnER1_Command = ftnStop(strText, CInt(Val(strText(1))))

			Case "shutdown"
				ftnER1_Command = CStr(ftnER1_Close())

		End Select

	End Function

	Public Function ftnMoving() As String
		If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnMoving: START")
		' During the first half second, while a command is being issued, or while a non-HALT move
		' is in progress, the cached flag is used instead of querying the controller.
		If ftnElapsedTimeS() < 0.5 Or boolMoveCommandBusy Or (tmiMoveInfo.boolMoveCommandInProgress And tmiMoveInfo.tomTypeOfMove <> TypeOfMove.HALT) Then
			ftnMoving = (boolBotConnected And tmiMoveInfo.boolBotIsMoving).ToString

		Else
			'We cna get a genuine indication by checking the Motion Complete bit
			Dim byteMotionComplete As Byte = CByte(ftnSendER1_CommandTop(4, 0, 49, 0, 0, 0, 0, 0, 0, 2) And 1)
			Dim byteBlending As Byte = CByte(ftnSendER1_CommandTop(4, 1, 49, 0, 0, 0, 0, 0, 0, 2) And 1)

			Return (boolBotConnected And (byteMotionComplete = 0 Or byteBlending = 0 Or tmiMoveInfo.boolMoveCommandInProgress)).ToString
		End If

	End Function

#End Region

#Region " ER1 Move Command "

	Private Function ftnMoveCommand(ByRef strParsedText() As String, ByVal strCommand As String) As String

		ftnMoveCommand = "OK"

		If boolDebugDrive Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " ftnMoveCommand: " & strCommand)

		With tmiMoveInfo

			'When communicating with a Drive action, pose values are 16 bit integers. To minimise command time in cases where small motion tracking error accrues,
			' ftnStartDrive sets boolCourseCorrection = True when a move command is issued TO MOVE FROM A THEORETICAL POSITION DIFFERENT FROM THE CAMERA DERIVED POSE.
			' This "nudging" of the ER1 to a camera-derived pose is transparent to the user.

			If tomTypeOfMovePlanned = TypeOfMove.TURN Then
				ftnMoveTurn(strParsedText)
			ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD Then
				ftnMoveFwd(strParsedText)
			ElseIf tomTypeOfMovePlanned = TypeOfMove.CURVE Then
				ftnMoveCurved()
			End If

		End With

	End Function

	Public Function ftnMoveTurn(ByRef strParsedText() As String) As String

		Dim intVelocitySteps As Integer

		ftnMoveTurn = "OK"

		intVelocitySteps = CInt(4100 * sngBotAngularVelocity_dps)

		Dim sngDegrees As Single = Convert.ToSingle(Val(strParsedText(1)))
		'Add an angle difference such that the RESULTING turn angle is a bit larger than commanded.
		Dim sngAngleDelta As Single
		If sngDegrees > 0 Then
			' Pads the turn so it overshoots slightly. For example, 90 degrees gives 0.5 + 90/60 =
			' 2.0, so 92 degrees is commanded. ftnHysterisesCorrectedAngle removes this padding
			' when odometry is read back.
			sngAngleDelta = constER1TurnHysterises + sngDegrees / sngTurnFudgeFactor
			sngDegrees += sngAngleDelta
		Else
			sngAngleDelta = constER1TurnHysterises - sngDegrees / sngTurnFudgeFactor
			sngDegrees -= sngAngleDelta
		End If

		'Derive cm from degrees
		Dim sngWheelCenterDistance As Single = CSng(-PI * sngBotWheelSeparation_cm / 360 * sngDegrees)

		Dim intSteps As Integer = ftnCmsToSteps(sngWheelCenterDistance)

		' Scales so that 200 deg/s² gives 245, the value of ER1Default.Acceleration.
		Dim intAccel As Integer = CInt(245 * sngBotAngularAcceleration_dps2 / 200)
		subResetWheels(0, intAccel, intAccel)

		' Both axes get the same signed count, so the wheels spin opposite ways and the robot
		' pivots in place. A straight move sends opposite signs to the two axes.
		subMoveCommand(-intSteps, -intSteps, intVelocitySteps, intVelocitySteps)

	End Function

	Public Function ftnMoveFwd(ByRef strParsedText() As String) As String

		Dim intVelocitySteps As Integer

		ftnMoveFwd = "OK"

		intVelocitySteps = CInt(18700 * sngBotLinearVelocity_cmps)

		'To insure that we get primary points along the path to where we want to go, 
		'Add enough in the commanded direction so that we always exceed the target by a control point  
		Dim sngInches As Single = Convert.ToSingle(Val(strParsedText(1)))

		If Not tmiMoveInfo.boolBotIsMoving Then
			'Starting from a motionless state
			If sngInches > 0 Then
				' Adds one inch only from rest. ftnHysterisesCorrectedDistance subtracts
				' constER1FwdHysterises from the odometry unless the move is a course correction.
				sngInches += 1
			Else
				sngInches -= 1
			End If
		End If

		Dim sngCms As Single = ftnInchesToCm(sngInches)

		Dim intSteps As Integer = ftnCmsToSteps(sngCms)

		' Scales so that 70 cm/s² gives 245, the value of ER1Default.Acceleration.
		Dim intAccel As Integer = CInt(245 * sngBotLinearAcceleration_cmps2 / 70)
		subResetWheels(0, intAccel, intAccel)

		' subMoveCommand takes the right wheel's steps first and the left wheel's steps second,
		' but its velocities left first.
		subMoveCommand(-intSteps, intSteps, intVelocitySteps, intVelocitySteps)

	End Function

	Public Function ftnMoveCurved() As String

		Dim sngRadius_i As Single
		Dim boolBackingUp As Boolean
		Dim tmcCenterOfRotation As typeMapCoordinate
		Dim sngTotalCurveDistanceInches As Single
		Dim sngCentralAngle As Single

		ftnMoveCurved = "OK"

		'Get all of our move information from the move condition info
		subDeriveCurveVariables(tbpStartingPosePlanned, tbpTargetPosePlanned, sngRadius_i, boolBackingUp, tmcCenterOfRotation, sngCentralAngle, sngTotalCurveDistanceInches)

		'Translate intervals into integer velocity steps
		Dim sngLCurveLength As Single = CSng(0.01745329 * (sngRadius_i + sngBotHalfWheelSeparation_i) * sngCentralAngle)
		Dim sngRCurveLength As Single = CSng(0.01745329 * (sngRadius_i - sngBotHalfWheelSeparation_i) * sngCentralAngle)
		Dim intLCurveLengthSteps As Integer = ftnCmsToSteps(ftnInchesToCm(sngLCurveLength))
		Dim intRCurveLengthSteps As Integer = ftnCmsToSteps(ftnInchesToCm(sngRCurveLength))

		'Use curvature radius as a speed differential ratio
		Dim lngSpeedDifferentialRatio As Single = (sngLCurveLength / sngRCurveLength - 1) / 2 + 1
		Dim lngTotalIntegralSpeed As Single = 18700 * sngBotLinearVelocity_cmps
		Dim intLVelocitySteps As Integer = CInt(lngTotalIntegralSpeed / lngSpeedDifferentialRatio)				'Hyperbolic spiral - use differential 
		Dim intRVelocitySteps As Integer = CInt(lngTotalIntegralSpeed * lngSpeedDifferentialRatio)
		intLVelocitySteps = CInt(intLVelocitySteps * Math.Min(intRVelocitySteps, 1.3 * lngTotalIntegralSpeed) / intRVelocitySteps)		'Trim speeds to motion WWidth
		' The right speed is capped at 1.3 times the base speed. The line above scales the left
		' speed by the factor that holds the right speed to 1.3 times the base.
		intRVelocitySteps = CInt(Math.Min(intRVelocitySteps, 1.3 * lngTotalIntegralSpeed))									'Trim speeds to motion WWidth

		Dim intLAccel As Integer
		Dim intRAccel As Integer
		If tmiMoveInfo.boolBotIsMoving Then
			intLAccel = CInt(245 * sngBotLinearAcceleration_cmps2 / 70 * lngSpeedDifferentialRatio * 1.5)
			intRAccel = CInt(245 * sngBotLinearAcceleration_cmps2 / 70 / lngSpeedDifferentialRatio * 1.5)
		Else
			intLAccel = CInt(245 * sngBotLinearAcceleration_cmps2 / 70 * lngSpeedDifferentialRatio)
			intRAccel = CInt(245 * sngBotLinearAcceleration_cmps2 / 70 / lngSpeedDifferentialRatio)
		End If

		' When reversing, the accelerations and the step and velocity pairs are swapped between
		' the wheels.
		If boolBackingUp Then
			'We are moving reversing; the right wheel is the outer wheel
			subResetWheels(0, intRAccel, intLAccel)
			subMoveCommand(-intLCurveLengthSteps, intRCurveLengthSteps, intLVelocitySteps, intRVelocitySteps)
		Else
			subResetWheels(0, intLAccel, intRAccel)
			subMoveCommand(-intRCurveLengthSteps, intLCurveLengthSteps, intRVelocitySteps, intLVelocitySteps)
		End If


	End Function


#Region " ER1 General Move Commands "

	''' <summary>
	''' A byteProfile of 0 is PLProfile.Trapezoidal.
	''' </summary>
	Private Sub subResetWheels(ByRef byteProfile As Byte, ByRef intAccelL As Integer, ByRef intAccelR As Integer)

		If boolDebugER1IF Then frmDebug.subWriteLogs(" ER1 - subResetWheels :  " & intAccelL & ", " & intAccelR)

		Dim byteWheel As Byte
		byteWheel = 0 : subResetWheel(byteWheel, byteProfile, intAccelL)
		byteWheel = 1 : subResetWheel(byteWheel, byteProfile, intAccelR)

	End Sub

	Public Sub subResetWheel(ByRef byteWheel As Byte, ByRef byteProfile As Byte, ByRef intAcceleration As Integer)

		If boolDebugER1IF Then frmDebug.subWriteLogs("=== subResetWheel: START " & byteWheel)

		' Reset, limit switch mode, profile mode and jerk are sent only from rest. A mid-drive
		' call changes only acceleration and deceleration, so the motion is not interrupted.
		If Not tmiMoveInfo.boolBotIsMoving Then
			'Send Reset to specific axis.
			ftnSendER1_CommandTop(4, byteWheel, 57, 0, 0, 0, 0, 0, 0, 0)

			'Send SetLimitSwitchMode to specific axis.
			ftnSendER1_CommandTop(6, byteWheel, 128, 0, 0, 0, 0, 0, 0, 0)

			'Send SetProfileMode to specific axis.
			ftnSendER1_CommandTop(6, byteWheel, 160, 0, byteProfile, 0, 0, 0, 0, 0)

			'Send SetJerk to specific axis.
			ftnSendER1_CommandTop(8, byteWheel, 19, 3, 41, 10, 187, 0, 0, 0)
		End If

		'Send SetAcceleration to specific axis.
		ftnSendER1_CommandTop(8, byteWheel, 144, CByte(intAcceleration >> 24), CByte(intAcceleration >> 16 And 255), CByte((intAcceleration And 65535) >> 8), CByte(intAcceleration And 255), 0, 0, 0)

		'Send SetDeceleration to specific axis.
		ftnSendER1_CommandTop(8, byteWheel, 145, CByte(intAcceleration >> 24), CByte(intAcceleration >> 16 And 255), CByte((intAcceleration And 65535) >> 8), CByte(intAcceleration And 255), 0, 0, 0)

	End Sub

	Public Sub subMoveCommand(ByVal intStepsR As Integer, ByVal intStepsL As Integer, ByVal intVelocityL As Integer, ByVal intVelocityR As Integer)

		If boolDebugER1IF Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS) & "  === subMoveCommand: START")

		If boolDebugER1IF Then frmDebug.subWriteLogs(" ER1 - subMoveCommand :  " & intStepsL & ", " & intStepsR & ", " & intVelocityL & ", " & intVelocityR)

		' This is captured before ftnSetMoveInfo, so the branch below reflects whether the robot
		' was already moving when this command arrived.
		Dim boolCourseCorrection As Boolean = tmiMoveInfo.boolBotIsMoving
		ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True)
		subRecalculateBotSpeeds()

		If Not boolCourseCorrection Then
			'Execution of the previous ER1 Move command is complete 

			'Send SetMotionCompleteMode to both the left and right axes
			ftnSendER1_CommandTop(6, 0, 235, 0, 0, 0, 0, 0, 0, 0)
			ftnSendER1_CommandTop(6, 1, 235, 0, 0, 0, 0, 0, 0, 0)

			'Send ResetEventStatus to both the left and right axes
			ftnSendER1_CommandTop(6, 0, 52, 255, 254, 0, 0, 0, 0, 0)
			ftnSendER1_CommandTop(6, 1, 52, 255, 254, 0, 0, 0, 0, 0)

			'Send SetMotorPower
			Dim intPowerHoldingAtLastPoint As Integer = CInt(intPowerMoving * 32768 / 100)
			subSetPower(intPowerHoldingAtLastPoint)

		Else
			'This is just a pose correction in mid-drive.

			'Send SetActualPostion to both the left and right axes
			ftnSendER1_CommandTop(8, 0, 77, 0, 0, 0, 0, 0, 0, 0)
			ftnSendER1_CommandTop(8, 1, 77, 0, 0, 0, 0, 0, 0, 0)

		End If

		'Send SetAbsolutePosition of LEFT Wheel.
		ftnSendER1_CommandTop(8, 0, 16, CByte(intStepsL >> 24), CByte(intStepsL >> 16 And 255), CByte((intStepsL And 65535) >> 8), CByte(intStepsL And 255), 0, 0, 0)

		'Send SetAbsolutePosition of RIGHT Wheel.
		ftnSendER1_CommandTop(8, 1, 16, CByte(intStepsR >> 24), CByte(intStepsR >> 16 And 255), CByte((intStepsR And 65535) >> 8), CByte(intStepsR And 255), 0, 0, 0)

		'Send SetWheelVelocity (may be combined into one bus command now...)
		subSetWheelVelocity(intVelocityL, intVelocityR)

		' Sent after every position and velocity value, so both axes get the new profile together.
		subUpdateAll()

		'Transfer the starting bot pose to the Actual pose
		tbpBotPose = tbpStartingPosePlanned

		tmiMoveInfo.boolMoveCommandInProgress = False

		'Wait until the bot has stopped moving
		If Not boolCourseCorrection Then

			' This blocks the calling thread, polling every 15 ms. It ends only when
			' boolBotIsMoving is cleared, or boolShutDown or boolStop is set.
			Do While tmiMoveInfo.boolBotIsMoving And Not boolShutDown And Not boolStop
				subWait_ms(15)
			Loop
			subUpdateAll()

			'Set new top speed
			sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
			subRecalculateBotSpeeds()
		End If

		If boolDebugER1IF Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS) & "  //////////////////////////////// subMoveCommand: END  boolCourseCorrection = " & boolCourseCorrection)

	End Sub

	Private Function ftnGetPoseFromOdometryTop() As String
		Dim tbpPoseTraveled As typeBotPose
		tbpPoseTraveled = ftnGetPoseFromOdometry()
		' The reply is "OK", then X, Y and orientation, separated by spaces.
		Return "OK " & tbpPoseTraveled.Location.X.ToString & " " & tbpPoseTraveled.Location.Y.ToString & " " & tbpPoseTraveled.Orientation
	End Function

	Private Function ftnGetPoseFromOdometry() As typeBotPose
		Dim sngCms0 As Single
		Dim sngCms1 As Single
		Dim sngTraveledTurn As Single
		Dim sngTraveledFwd As Single

		ftnGetPoseFromOdometry = tbpBotPose

		' While a move command is still being issued, the last stored pose is returned instead of
		' reading the wheels.
		If tmiMoveInfo.boolMoveCommandInProgress Then Exit Function

		With ftnGetMoveInfo()

			'With GetAbsolutePosition and Wait_For_Motion_Complete as mode, we always wait for a safe ER1 position

			subGetRawOdometryER1(sngCms0, sngCms1)

			Select Case .tomTypeOfMove

				Case TypeOfMove.TURN
					'SngCms0 is length of the left wheel; boolBackingUp is from the ER1
					sngTraveledTurn = (sngCms0 + sngCms1) * 180 / sngBotWheelSeparation_cm / PI
					sngTraveledTurn = ftnHysterisesCorrectedAngle(sngTraveledTurn)
					ftnGetPoseFromOdometry = ftnTurnDR(.tbpStartingPose, sngTraveledTurn, True)

				Case TypeOfMove.FWD, TypeOfMove.CURVE
					'Curved motion is handled on the physical plane as two translations and a roatation about the camera center. The ER1 commands the translations
					'For a curved blended motion, the sngCms1 > sngCms0 thoughout the curve's length. The Odometry is derived using the wheel center-to-center delta about the 
					'axis oof rotation (the included angle of the arc swept by that wheel's width).
					sngTraveledFwd = ftnCmToInches((sngCms0 - sngCms1) / 2)
					sngTraveledFwd = ftnHysterisesCorrectedDistance(sngTraveledFwd)
					If .tomTypeOfMove = TypeOfMove.FWD Then
						ftnGetPoseFromOdometry = ftnFwdDR(.tbpStartingPose, sngTraveledFwd, True)
					Else
						ftnGetPoseFromOdometry = ftnCurve_DR(.tbpStartingPose, sngTraveledFwd, .tbpTargetPose, True)
					End If

				Case Else
					ftnGetPoseFromOdometry = tbpBotPose

			End Select

		End With
	End Function

	Public Sub subGetRawOdometryER1(ByRef sngCms0 As Single, ByRef sngCms1 As Single)

		If boolDebugER1IF Then frmDebug.subWriteLogs("=== subGetRawOdometryER1: START")
		'Get Odometry (Wheel placement relative to origin...sng_cms0 may be input from the bluetooth server in the future)

		Dim intSteps As Integer
		' Opcode 29 is GetCommandedPosition in classPilotSet, so odometry reflects the commanded
		' profile position.
		intSteps = CInt(ftnSendER1_CommandTop(4, 0, 29, 0, 0, 0, 0, 0, 0, 4))
		sngCms0 = ftnStepsToCms(intSteps)

		' While moving, only axis 0 is read for TURN and FWD, and the other axis is inferred:
		' equal for a pivot, negated for a straight move. CURVE needs both readings because the
		' wheels travel different distances.
		If tmiMoveInfo.boolBotIsMoving Then
			Select Case tmiMoveInfo.tomTypeOfMove
				Case TypeOfMove.TURN
					sngCms1 = sngCms0
				Case TypeOfMove.CURVE
					intSteps = CInt(ftnSendER1_CommandTop(4, 1, 29, 0, 0, 0, 0, 0, 0, 4))
					sngCms1 = ftnStepsToCms(intSteps)
				Case Else
					sngCms1 = -sngCms0
			End Select

		Else
			intSteps = CInt(ftnSendER1_CommandTop(4, 1, 29, 0, 0, 0, 0, 0, 0, 4))
			sngCms1 = ftnStepsToCms(intSteps)
		End If

		If boolDebugOdometry Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS) & " subGetRawOdometryER1:  sngCms0 raw       = " & sngCms0 & ":   sngCms1 raw      = " & sngCms1)

	End Sub

	Public Function ftnHysterisesCorrectedDistance(ByRef sngDistanceFromStart As Single) As Single
		If tmiMoveInfo.boolCourseCorrection Then ' Bot is moving in mid-drive
			Return sngDistanceFromStart
		Else
			If sngDistanceFromStart > 0 Then
				' The result is clamped at zero, so a reading of 0.5 returns 0, not a value of the
				' opposite sign.
				Return Math.Max(0, sngDistanceFromStart - constER1FwdHysterises)
			Else
				Return Math.Min(0, sngDistanceFromStart + constER1FwdHysterises)
			End If
		End If
	End Function

	Public Function ftnHysterisesCorrectedAngle(ByRef sngAngleTraveled As Single) As Single
		If Math.Abs(sngAngleTraveled) < constER1TurnHysterises Then
			ftnHysterisesCorrectedAngle = 0
		End If

		If sngAngleTraveled > 0 Then
			' Removes the padding that ftnMoveTurn added. A 92 degree reading gives 92 - 0.5 -
			' 92/60, about 89.97. The result is clamped so it never changes sign.
			Return Math.Max(0, sngAngleTraveled - constER1TurnHysterises - sngAngleTraveled / sngTurnFudgeFactor)
		Else
			Return Math.Min(0, sngAngleTraveled + constER1TurnHysterises - sngAngleTraveled / sngTurnFudgeFactor)
		End If
	End Function

	Private Function ftnGetBumper(ByRef strParsedText() As String, ByRef strCommand As String) As String

		ftnGetBumper = "7"
		If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnGetBumper: START")

		If boolEnableBumperSwitches_ER1 Then
			Dim byteBumper As Byte = CByte(ftnSendER1_CommandTop(6, 0, 131, 0, 0, 0, 0, 0, 0, 2) And 7)
			' Both "no bits set" and switches disabled return "7". The mask keeps only the low
			' three bits.
			If byteBumper = 0 Then
				ftnGetBumper = "7"
			Else
				ftnGetBumper = byteBumper.ToString
			End If
		End If
	End Function

#End Region

#End Region

#Region "ER1 Stop Command"

	Private Function ftnStop(strParsedText() As String, intPowerStopped As Integer) As String

		ftnStop = "OK"

		If boolDebugER1IF Then frmDebug.subWriteLogs(" === ftnStop: START")

		Dim tmiStartMoveInfo As typeMoveInfo
		tmiStartMoveInfo = ftnGetMoveInfo()

		'Send SetStopMode to both the left and right axes
		ftnSendER1_CommandTop(6, 0, 208, 0, 1, 0, 0, 0, 0, 0)
		ftnSendER1_CommandTop(6, 1, 208, 0, 1, 0, 0, 0, 0, 0)

		'Send SetMotorCommand to both the right and left axes
		ftnSendER1_CommandTop(6, 1, 119, 0, 0, 0, 0, 0, 0, 0)
		ftnSendER1_CommandTop(6, 0, 119, 0, 0, 0, 0, 0, 0, 0)

		'Update
		ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, True)
		subUpdateAll()

		'Wait for Actual Motion Complete
		If tmiStartMoveInfo.boolBotIsMoving Then subWait_ms(500)

		'Set motor power to poser supplied
		Dim intPowerStopping As Integer = CInt(intPowerStopped * 32768 / 100)
		subSetPower(intPowerStopping)

		subUpdateAll()

		'Clean it up
		ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

	End Function

#End Region

#Region "ER1 Info Commands"

	Private Function ftnGetBattery(ByVal strParsedText() As String, ByRef strCommand As String) As String

		If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnGetBattery: START")

		' Only if we are not doing a blended move
		If tmiMoveInfo.boolMoveCommandInProgress Then
			' During a blended move, the last stored voltage is reported so the controller is not
			' queried.
			strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
		Else
			' If we have a battery, we will return a valid reading
			sngBotBatteryVoltage = (Val(ftnSendER1_CommandTop(6, 1, 239, 0, 7, 0, 0, 0, 0, 2)) / 65536) * 16.4
			If sngBotBatteryVoltage = 0 Then
				System.Threading.Thread.Sleep(15)
				sngBotBatteryVoltage = (Val(ftnSendER1_CommandTop(6, 1, 239, 0, 7, 0, 0, 0, 0, 2)) / 65536) * 16.4
			End If
			If sngBotBatteryVoltage = 0 Or boolBotConnected = False Then
				strStatusBotVoltage = "   ??   "
				sngBotBatteryVoltage = 0
				If boolBotConnected Then subSpeak("play phrase 'No power'")
			Else
				strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
			End If
		End If

		'Send back response
		ftnGetBattery = strStatusBotVoltage

	End Function

	Private Function ftnGetAnalog(ByVal strParsedText() As String, ByRef strCommand As String) As String

		ftnGetAnalog = "OK "

		If boolDebugER1IF Then frmDebug.subWriteLogs("=== ftnGetAnalog: START")

		'Send ReadAnalog to specific analog port.
		'Analog 0-7 are read on axis 0; read port
		'Analog 8 and up are read on axis 1; read port -8
		Dim intInput As Integer
		For intInput = 2 To UBound(strParsedText)
			Dim byteInput As Byte = CByte(Val(strParsedText(intInput)))
			' Ports 0 to 7 are read on axis 0, and higher ports on axis 1 with 8 subtracted. For
			' example, port 10 becomes port 2 on axis 1. Each port number must fit in a Byte.
			If byteInput < 8 Then
				ftnGetAnalog = ftnGetAnalog & " " & ftnSendER1_CommandTop(6, 0, 239, 0, byteInput, 0, 0, 0, 0, 2).ToString
			Else
				ftnGetAnalog = ftnGetAnalog & " " & ftnSendER1_CommandTop(6, 1, 239, 0, CByte(byteInput - 8), 0, 0, 0, 0, 2).ToString
			End If
		Next

	End Function

	Private Function ftnSpeak(ByVal strCommand As String) As String

		ftnSpeak = "OK"
		subSpeak(strCommand)

	End Function

#End Region

#Region "ER1 Get & Set Commands"

	Public Sub subSetWheelVelocity(ByRef intVelocityL As UInteger, ByRef intVelocityR As UInteger)

		If boolDebugER1IF Then frmDebug.subWriteLogs("=== subSetWheelVelocity: START")

		'Send SetWheelVelocity to specific axis
		ftnSendER1_CommandTop(8, 0, 17, CByte(intVelocityL >> 24), CByte(intVelocityL >> 16 And 255), CByte((intVelocityL And 65535) >> 8), CByte(intVelocityL And 255), 0, 0, 0)
		ftnSendER1_CommandTop(8, 1, 17, CByte(intVelocityR >> 24), CByte(intVelocityR >> 16 And 255), CByte((intVelocityR And 65535) >> 8), CByte(intVelocityR And 255), 0, 0, 0)

	End Sub

	Public Sub subSetPower(ByRef intPower As Integer)
		If boolDebugER1IF Then frmDebug.subWriteLogs("=== subSetPower: START")

		ftnSendER1_CommandTop(6, 1, 119, CByte(intPower >> 8), CByte(intPower And 255), 0, 0, 0, 0, 0)
		ftnSendER1_CommandTop(6, 0, 119, CByte(intPower >> 8), CByte(intPower And 255), 0, 0, 0, 0, 0)
	End Sub

	Public Sub subUpdateAll()

		If boolDebugER1IF Then frmDebug.subWriteLogs("=== subUpdateAll: START")

		'Send Update command to update all axes channel.
		ftnSendER1_CommandTop(4, 1, 26, 0, 0, 0, 0, 0, 0, 0)
		ftnSendER1_CommandTop(4, 0, 26, 0, 0, 0, 0, 0, 0, 0)

	End Sub

#End Region

#Region "Commands to and from ER1"

	Public Function ftnCmsToSteps(ByRef sngCms As Single) As Integer
		' One wheel turn is 53760 counts over 31.3 cm. For example, 1 cm gives about 1717.6, which
		' CInt rounds to 1718.
		Return CInt(sngCms * ER1Metrics.CountsPerRev / ER1Metrics.WheelPer)
	End Function

	Public Function ftnStepsToCms(ByRef intSteps As Integer) As Single
		Return CSng(intSteps * ER1Metrics.WheelPer / ER1Metrics.CountsPerRev)
	End Function

#End Region

#Region "Enums"
	Public Class ER1Default
		Public Const Acceleration As Integer = 245      '770...not to exceed (white paper = 1100)
		Public Const Deceleration As Integer = 245      '770...not to exceed (white paper = 1100)
		Public Const Cycle As Integer = 204

	End Class
	Public Class ER1Metrics
		Public Const CountsPerRev As Integer = 53760        'This counts are corrected for the new round motor magnets
		Public Const WheelPer As Double = 31.3
	End Class

	Public Class PLProfile
		Public Const Trapezoidal As Byte = 0
		Public Const Contouring As Byte = 1
		Public Const SCurve As Byte = 2
	End Class

	Public Class PLMotionCompleteMode
		Public Const Commanded As Integer = 0
		Public Const Actual As Integer = 1
	End Class

	Public Class classPilotSet
		Public Const ClearInterrupt As Byte = &HAC
		Public Const AdjustActualPostion As Byte = &HF5
		Public Const ClearPositionError As Byte = &H47
		Public Const GetActivityStatus As Byte = &HA6
		Public Const GetActualVelocity As Byte = &HAD
		Public Const GetCaptureValue As Byte = &H36
		Public Const GetChecksum As Byte = &HF8
		Public Const GetCommandedAcceleration As Byte = &HA7
		Public Const GetCommandedPosition As Byte = &H1D
		Public Const GetCommandedVelocity As Byte = &H1E
		Public Const GetCurrentMotorCommand As Byte = &H3A
		Public Const GetDerivative As Byte = &H9B
		Public Const GetEventStatus As Byte = &H31
		Public Const GetHostIOError As Byte = &HA5
		Public Const GetIntegral As Byte = &H9A
		Public Const GetInterruptAxis As Byte = &HE1
		Public Const GetPhaseCommand As Byte = &HEA
		Public Const GetPositionError As Byte = &H99
		Public Const GetSignalStatus As Byte = &HA4
		Public Const GetTime As Byte = &H3E
		Public Const GetTraceCount As Byte = &HBB
		Public Const GetTraceStatus As Byte = &HBA
		Public Const GetVersion As Byte = &H8F
		Public Const InitializPhase As Byte = &H7A
		Public Const NoOperation As Byte = &H0
		Public Const ReadAnalog As Byte = &HEF
		Public Const ReadBuffer As Byte = &HC9
		Public Const ReadIO As Byte = &H83
		Public Const Reset As Byte = &H39
		Public Const ResetEventStatus As Byte = &H34
		Public Const SetAcceleration As Byte = &H90
		Public Const GetAcceleration As Byte = &H4C
		Public Const SetActualPostion As Byte = &H4D
		Public Const GetActualPosition As Integer = &H37
		Public Const SetActualPositionUnits As Byte = &HBE
		Public Const GetActualPositionUnits As Byte = &HBF
		Public Const SetAutoStopMode As Byte = &HD2
		Public Const GetAutoStopMode As Byte = &HD3
		Public Const SetAxisMode As Byte = &H87
		Public Const GetAxisMode As Byte = &H88
		Public Const SetAxisOutSource As Byte = &HED
		Public Const GetAxisOutSource As Byte = &HEE
		Public Const SetBreakpoint As Byte = &HD4
		Public Const GetBreakpoint As Byte = &HD5
		Public Const SetBreakpointValue As Byte = &HD6
		Public Const GetBreakpointValue As Byte = &HD7
		Public Const SetBufferFunction As Byte = &HCA
		Public Const GetBufferFunction As Byte = &HCB
		Public Const SetbufferLength As Byte = &HC2
		Public Const GetBufferLength As Byte = &HC3
		Public Const SetBufferReadIndex As Byte = &HC6
		Public Const GetBufferReadIndex As Byte = &HC7
		Public Const SetBufferStart As Byte = &HC0
		Public Const GetBufferStart As Byte = &HC1
		Public Const SetBufferWriteIndex As Byte = &HC4
		Public Const GetBufferWriteIndex As Byte = &HC5
		Public Const SetCaptureSource As Byte = &HD8
		Public Const GetCaptureSource As Byte = &HD9
		Public Const SetCommutationMode As Byte = &HE2
		Public Const GetCommutationMode As Byte = &HE3
		Public Const SetDeceleration As Byte = &H91
		Public Const GetDeceleration As Byte = &H92
		Public Const SetDerivativeTime As Byte = &H9C
		Public Const GetDerivativeTime As Byte = &H9D
		Public Const SetDiagnosticPortMode As Byte = &H89
		Public Const GetDiagnosticPortMode As Byte = &H8A
		Public Const SetEncoderModulus As Byte = &H8D
		Public Const GetEncoderModulus As Byte = &H8E
		Public Const SetEncoderSource As Byte = &HDA
		Public Const GetEncoderSource As Byte = &HDB
		Public Const SetEncoderToStepRatio As Byte = &HDE
		Public Const GetEncoderToStepRatio As Byte = &HDF
		Public Const SetIntegrationLimit As Byte = &H95
		Public Const GetIntegrationLimit As Byte = &H96
		Public Const SetInterruptMask As Byte = &H2F
		Public Const GetInterruptMask As Byte = &H56
		Public Const SetJerk As Byte = &H13
		Public Const GetJerk As Byte = &H58
		Public Const SetKaff As Byte = &H93
		Public Const GetKaff As Byte = &H94
		Public Const SetKd As Byte = &H27
		Public Const GetKd As Byte = &H52
		Public Const SetKi As Byte = &H26
		Public Const GetKi As Byte = &H51
		Public Const SetKout As Byte = &H9E
		Public Const GetKout As Byte = &H9F
		Public Const SetKp As Byte = &H25
		Public Const GetKp As Byte = &H50
		Public Const SetKvff As Byte = &H2B
		Public Const GetKvff As Byte = &H54
		Public Const SetLimitSwitchMode As Byte = &H80
		Public Const GetLimitSwitchMode As Byte = &H81
		Public Const SetMotionCompleteMode As Byte = &HEB
		Public Const GetMotionCompleteMode As Byte = &HEC
		Public Const SetMotorBias As Byte = &HF
		Public Const GetMotorBias As Byte = &H2D
		Public Const SetMotorCommand As Byte = &H77
		Public Const GetMotorCommand As Byte = &H69
		Public Const SetMotorLimit As Byte = &H6
		Public Const GetMotorLimit As Byte = &H7
		Public Const SetMotorMode As Byte = &HDC
		Public Const GetMotorMode As Byte = &HDD
		Public Const SetNumberPhases As Byte = &H85
		Public Const GetNumberPhases As Byte = &H86
		Public Const SetOutputMode As Byte = &HE0
		Public Const GetOutputMode As Byte = &H6E
		Public Const SetPhaseAngle As Byte = &H84
		Public Const GetPhaseAngle As Byte = &H2C
		Public Const SetPhaseCorrectionMode As Byte = &HE8
		Public Const GetPhaseCorrectionMode As Byte = &HE9
		Public Const SetPhaseCounts As Byte = &H75
		Public Const GetPhaseCounts As Byte = &H7D
		Public Const SetPhaseInitializeMode As Byte = &HE4
		Public Const GetPhaseInitializeMode As Byte = &HE5
		Public Const SetPhaseInitializeTime As Byte = &H72
		Public Const GetPhaseInitializeTime As Byte = &H7C
		Public Const SetPhaseOffset As Byte = &H76
		Public Const GetPhaseOffset As Byte = &H7B
		Public Const SetPhasePrescale As Byte = &HE6
		Public Const GetPhasePrescale As Byte = &HE7
		Public Const SetPosition As Byte = &H10
		Public Const GetPosition As Byte = &H4A
		Public Const SetPostionErrorLimit As Byte = &H97
		Public Const GetPostionErrorLimit As Byte = &H98
		Public Const SetProfileMode As Byte = &HA0
		Public Const GetProfileMode As Byte = &HA1
		Public Const SetSampleTime As Byte = &H38
		Public Const GetSampleTime As Byte = &H61
		Public Const SetSerialPortMode As Byte = &H8B
		Public Const GetSerialPortMode As Byte = &H8C
		Public Const SetSettleTime As Byte = &HAA
		Public Const GetSettleTime As Byte = &HAB
		Public Const SetSettleWindow As Byte = &HBC
		Public Const GetSettleWindow As Byte = &HBD
		Public Const SetSignalSense As Byte = &HA2
		Public Const GetSignalSense As Byte = &HA3
		Public Const SetStartMode As Byte = &HCC
		Public Const GetStartMode As Byte = &HCD
		Public Const SetStartVelocity As Byte = &H6A
		Public Const GetStartVelocity As Byte = &H6B
		Public Const SetStopMode As Byte = &HD0
		Public Const GetStopMode As Byte = &HD1
		Public Const SetSynchronizationMode As Byte = &HF2
		Public Const GetSynchronizationMode As Byte = &HF3
		Public Const SetTraceMode As Byte = &HB0
		Public Const GetTraceMode As Byte = &HB1
		Public Const SetTracePeriod As Byte = &HB8
		Public Const GetTracePeriod As Byte = &HB9
		Public Const SetTraceStart As Byte = &HB2
		Public Const GetTraceStart As Byte = &HB3
		Public Const SetTraceStop As Byte = &HB4
		Public Const GetTraceStop As Byte = &HB5
		Public Const SetTraceVariable As Byte = &HB6
		Public Const GetTraceVariable As Byte = &HB7
		Public Const SetTrackingWindow As Byte = &HA8
		Public Const GetTrackingWindow As Byte = &HA9
		Public Const SetVelocity As Byte = &H11
		Public Const GetVelocity As Byte = &H4B
		Public Const Update As Byte = &H1A
		Public Const WriteBuffer As Byte = &HC8
		Public Const WriteIO As Byte = &H82

	End Class
#End Region

End Module
