''' <summary>
''' Estimates the robot's pose by dead reckoning from the last move command, the time since it was
''' sent and the robot's motion constants. ftnLocalizeUsingDeadReckoning picks the move type,
''' ftnAngleTravelled or ftnDistanceTravelled_i turn elapsed time into degrees or inches clamped to
''' the commanded amount, and ftnTurnDR, ftnFwdDR or ftnCurve_DR apply that to the starting pose. A
''' curve is an arc tangent to the starting heading through the target, and subDeriveCurveVariables
''' derives its geometry. The module fields hold the last derived curve. Each pose function can also
''' grow the pose uncertainty with the motion.
''' </summary>
Module modLocalizeDeadReckoning
    ''' <summary>
    ''' Curve geometry shared by ftnCurve_DR (elapsed-time overload) and ftnDistanceTravelled_i:
    ''' both fill these through ByRef calls to subDeriveCurveVariables, and ftnCurve_DR reads them
    ''' right after its own call to ftnDistanceTravelled_i, which recomputes them from the same two
    ''' poses.
    ''' </summary>
    Private sngRadius As Single
    Private sngCentralAngle As Single
    Private sngArcLength_i As Single
    Private boolClockwise As Boolean
    Private tmcCenterOfRotation As typeMapCoordinate

    ''' <summary>
    ''' Returns the dead-reckoned pose for the current move, or tbpEstimatedPose unchanged when no
    ''' estimate applies. sngSensorDelay_seconds is subtracted from the elapsed time so the estimate
    ''' matches the moment the sensors sampled rather than now.
    ''' </summary>
    Public Function ftnLocalizeUsingDeadReckoning(ByRef tbpEstimatedPose As typeBotPose, ByRef sngSensorDelay_seconds As Single, ByRef boolCalculateUncertainties As Boolean) As typeBotPose

        ' While the global move flag says a command is still being sent, the caller's estimate is
        ' returned untouched.
        If tmiMoveInfo.boolMoveCommandInProgress Then Return tbpEstimatedPose

        Dim tmiCurrentMoveInfo As typeMoveInfo = ftnGetMoveInfo()
        ' Example: command sent 1.5 s ago with a 0.3 s sensor delay gives 1.2 s; a 2 s delay would
        ' give a negative value, which Math.Max clamps to 0 so no backward motion is estimated.
        Dim sngElapsedTime As Single = Math.Max(Now.Subtract(tmiCurrentMoveInfo.timeMoveCommandSent).TotalSeconds - sngSensorDelay_seconds, 0)

        Select Case tmiCurrentMoveInfo.tomTypeOfMove
            Case TypeOfMove.TURN
                Dim sngAngleTravelled As Single = ftnAngleTravelled(tmiCurrentMoveInfo.tbpStartingPose, tmiCurrentMoveInfo.tbpTargetPose, sngElapsedTime, tmiCurrentMoveInfo.boolCourseCorrection)
                ftnLocalizeUsingDeadReckoning = ftnTurnDR(tmiCurrentMoveInfo.tbpStartingPose, sngAngleTravelled, boolCalculateUncertainties)
            Case TypeOfMove.FWD
                Dim sngDistanceTravelled As Single = ftnDistanceTravelled_i(tmiCurrentMoveInfo.tbpStartingPose, tmiCurrentMoveInfo.tbpTargetPose, sngElapsedTime, tmiCurrentMoveInfo.tomTypeOfMove, tmiCurrentMoveInfo.boolCourseCorrection)
                ftnLocalizeUsingDeadReckoning = ftnFwdDR(tmiCurrentMoveInfo.tbpStartingPose, sngDistanceTravelled, boolCalculateUncertainties)
            Case TypeOfMove.UnDOCK
                ' Undocking is dead-reckoned exactly like a forward move.
                Dim sngDistanceTravelled As Single = ftnDistanceTravelled_i(tmiCurrentMoveInfo.tbpStartingPose, tmiCurrentMoveInfo.tbpTargetPose, sngElapsedTime, tmiCurrentMoveInfo.tomTypeOfMove, tmiCurrentMoveInfo.boolCourseCorrection)
                ftnLocalizeUsingDeadReckoning = ftnFwdDR(tmiCurrentMoveInfo.tbpStartingPose, sngDistanceTravelled, boolCalculateUncertainties)
            Case TypeOfMove.CURVE
                ' Curves take the elapsed time directly because ftnCurve_DR derives both the arc
                ' and the distance itself.
                ftnLocalizeUsingDeadReckoning = ftnCurve_DR(tmiCurrentMoveInfo.tbpStartingPose, tmiCurrentMoveInfo.tbpTargetPose, sngElapsedTime, boolCalculateUncertainties)
            Case TypeOfMove.HALT
                ' Reads the starting pose from the global tmiMoveInfo rather than from the
                ' snapshot taken above.
                ftnLocalizeUsingDeadReckoning = tmiMoveInfo.tbpStartingPose
            Case Else
                ' Any other move type leaves the estimate as given.
                ftnLocalizeUsingDeadReckoning = tbpEstimatedPose
        End Select

        If boolDebugDR Then frmDebug.subWriteShortPose(vbCrLf & CStr(ftnElapsedTimeS()) & " ftnLocalizeUsingDeadReckoning : ftnLocalizeUsingDeadReckoning ", ftnLocalizeUsingDeadReckoning)

    End Function

    ''' <summary>
    ''' Moves the starting pose straight along its orientation by a signed distance in inches;
    ''' orientation is kept, and a negative distance moves backwards.
    ''' </summary>
    Public Function ftnFwdDR(ByRef tbpStartingPose As typeBotPose, ByRef sngDistanceTravelled_i As Single, ByRef boolCalculateUncertainties As Boolean) As typeBotPose
        ftnFwdDR = tbpStartingPose
        ' 0.017453 converts degrees to radians.
        Dim sngCurrentAngle_r As Single = tbpStartingPose.Orientation * 0.017453
        Dim intDeltaX As Integer = CInt(sngDistanceTravelled_i * Math.Cos(sngCurrentAngle_r))
        ' Y is negated because map Y grows in the opposite sense to the angle: orientation 90 and
        ' distance 10 give deltaX = 0 and deltaY = -10.
        Dim intDeltaY As Integer = CInt(sngDistanceTravelled_i * Math.Sin(-sngCurrentAngle_r))
        ftnFwdDR.Location.X += intDeltaX
        ftnFwdDR.Location.Y += intDeltaY
        If boolCalculateUncertainties Then
            ' Uncertainty grows with the axis movement: with sngBotMovementAccuracy = 5, deltaX =
            ' 100 adds 100 / 50 = 2 to X, and distance 100 adds 100 / 100 = 1 to orientation
            ' uncertainty.
            Dim sngFwdSpeed As Single = sngBotMovementAccuracy * 10
            ftnFwdDR.LocationUncertainty.X = CInt(tbpStartingPose.LocationUncertainty.X + Math.Abs(intDeltaX / sngFwdSpeed))
            ftnFwdDR.LocationUncertainty.Y = CInt(tbpStartingPose.LocationUncertainty.Y + Math.Abs(intDeltaY / sngFwdSpeed))
            ftnFwdDR.OrientationUncertainty = CInt(tbpStartingPose.OrientationUncertainty + Math.Abs(sngDistanceTravelled_i / (sngBotMovementAccuracy * 20)))
        End If

    End Function

    ''' <summary>
    ''' Pose after sngElapsedTime seconds of a curve from tbpStartingPose toward tbpTargetPose;
    ''' writes the module curve fields as a side effect.
    ''' </summary>
    Public Function ftnCurve_DR(ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef sngElapsedTime As Single, ByRef boolCalculateUncertainties As Boolean) As typeBotPose
        subDeriveCurveVariables(tbpStartingPose, tbpTargetPose, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength_i)

        ' This call derives the curve again into the same module fields, so the values read below
        ' come from this second derivation.
        Dim sngDistanceTravelled_i As Single = ftnDistanceTravelled_i(tbpStartingPose, tbpTargetPose, sngElapsedTime, TypeOfMove.CURVE, tmiMoveInfo.boolCourseCorrection)
        ftnCurve_DR = tbpStartingPose

        ' A degenerate arc (for example start and target almost together) leaves the start pose as
        ' the result.
        If sngArcLength_i < 1 Then Exit Function   ' not enough info to calculate a curve; return original values

        sngDistanceTravelled_i = Math.Min(sngDistanceTravelled_i, sngArcLength_i)
        ' The turn is the travelled fraction of the central angle: distance 5 on an arc of 20 with
        ' central angle 90 gives 22.5 degrees.
        Dim sngTurnAngle = sngDistanceTravelled_i / sngArcLength_i * sngCentralAngle

        Dim sngCurrentAngle_r As Single
        ' Clockwise turns reduce orientation; the bot then sits at orientation + 90 as seen from
        ' the centre, because the centre lies at orientation - 90 from the bot. Counter-clockwise
        ' mirrors both signs.
        If boolClockwise Then
            ftnCurve_DR.Orientation = ftnConvertTo360(tbpStartingPose.Orientation - sngTurnAngle)
            sngCurrentAngle_r = (ftnCurve_DR.Orientation + 90) * 0.017453
        Else
            ftnCurve_DR.Orientation = ftnConvertTo360(tbpStartingPose.Orientation + sngTurnAngle)
            sngCurrentAngle_r = (ftnCurve_DR.Orientation - 90) * 0.017453
        End If

        ' The new location is the point on the circle at that angle, with Y negated as in
        ' ftnFwdDR.
        ftnCurve_DR.Location.X = tmcCenterOfRotation.X + Math.Round(sngRadius * Math.Cos(sngCurrentAngle_r))
        ftnCurve_DR.Location.Y = tmcCenterOfRotation.Y + Math.Round(sngRadius * -Math.Sin(sngCurrentAngle_r))

        If boolCalculateUncertainties Then
            ' Uncertainty grows by a tenth of the arc distance on each axis and a tenth of the
            ' turn angle: 25 inches and 22.5 degrees add 2 to each axis and 2 to orientation.
            Dim intDist As Integer = CInt(sngDistanceTravelled_i / 10)
            ftnCurve_DR.LocationUncertainty.X += intDist
            ftnCurve_DR.LocationUncertainty.Y += intDist
            ftnCurve_DR.OrientationUncertainty += Math.Round(sngTurnAngle / 10)
        End If
    End Function

    ''' <summary>
    ''' Same curve pose as the elapsed-time overload but for a given distance, and its curve
    ''' variables are locals, so the module fields are left alone.
    ''' </summary>
    Public Function ftnCurve_DR(ByRef tbpStartingPose As typeBotPose, ByRef sngDistanceTravelled_i As Single, ByRef tbpTargetPose As typeBotPose, ByRef boolCalculateUncertainties As Boolean) As typeBotPose
        Dim sngRadius As Single
        Dim sngCentralAngle As Single
        Dim sngArcLength_i As Single
        Dim boolClockwise As Boolean
        Dim tmcCenterOfRotation As typeMapCoordinate
        subDeriveCurveVariables(tbpStartingPose, tbpTargetPose, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength_i)

        ftnCurve_DR = tbpStartingPose

        If sngArcLength_i < 1 Then Exit Function   ' not enough info to calculate a curve; return original values

        ' Because the distance is passed ByRef, the clamp to the arc length is written back into
        ' the caller's variable.
        sngDistanceTravelled_i = Math.Min(sngDistanceTravelled_i, sngArcLength_i)
        Dim sngTurnAngle = sngDistanceTravelled_i / sngArcLength_i * sngCentralAngle

        Dim sngCurrentAngle_r As Single
        If boolClockwise Then
            ftnCurve_DR.Orientation = ftnConvertTo360(tbpStartingPose.Orientation - sngTurnAngle)
            sngCurrentAngle_r = (ftnCurve_DR.Orientation + 90) * 0.017453
        Else
            ftnCurve_DR.Orientation = ftnConvertTo360(tbpStartingPose.Orientation + sngTurnAngle)
            sngCurrentAngle_r = (ftnCurve_DR.Orientation - 90) * 0.017453
        End If

        ftnCurve_DR.Location.X = tmcCenterOfRotation.X + Math.Round(sngRadius * Math.Cos(sngCurrentAngle_r))
        ftnCurve_DR.Location.Y = tmcCenterOfRotation.Y + Math.Round(sngRadius * -Math.Sin(sngCurrentAngle_r))

        If boolCalculateUncertainties Then
            Dim intDist As Integer = CInt(sngDistanceTravelled_i / 10)
            ftnCurve_DR.LocationUncertainty.X += intDist
            ftnCurve_DR.LocationUncertainty.Y += intDist
            ftnCurve_DR.OrientationUncertainty += Math.Round(sngTurnAngle / 10)
        End If
    End Function

    ''' <summary>
    ''' Fits a circle tangent to the bot's heading that passes through both the bot and the target,
    ''' returning its radius, direction, centre, central angle and arc length through the ByRef
    ''' arguments.
    ''' </summary>
    Public Sub subDeriveCurveVariables(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef sngRadius_i As Single, ByRef boolClockwise As Boolean,
                                       ByRef tmcCenterOfRotation As typeMapCoordinate, ByRef sngCentralAngle As Single, ByRef sngArcLength_i As Single)

        Dim sngBotToTarget_i As Single = ftnDistanceBetweenLocations_i(tbpEstimatedPose.Location, tbpTargetPose.Location)
        ' Seeding the radius with the straight-line distance makes the first loop step leave it
        ' unchanged.
        sngRadius_i = sngBotToTarget_i   ' initial estimate, refined below

        Dim sngCurrentAngle_r As Single = sngBotToTarget_i   ' initialize as anything not zero
        ' The sign of ftnTurnAngle toward the target chooses the side of the bot the centre lies
        ' on.
        boolClockwise = ftnTurnAngle(tbpEstimatedPose, tbpTargetPose.Location) < 0
        If boolClockwise Then
            sngCurrentAngle_r = (tbpEstimatedPose.Orientation - 90) * 0.017453
        Else
            sngCurrentAngle_r = (tbpEstimatedPose.Orientation + 90) * 0.017453
        End If

        ' center of rotation lies on the perpendicular line passing through the bot center
        ' orientated 90 deg. from the current bot direction.   Center of rotation is positioned on this line such
        ' that the distance from the bot center to center of rotation, and the distance from the center of rotation
        ' to the target, are equal.
        Dim tmpcCenterOfRotation As typeMapCoordinateP
        Dim sngDeltaToTarget_i As Single = 0.5
        ' With boolVectorSelected the loop must converge to 0.01 inch instead of 0.5.
        If boolVectorSelected Then sngDeltaToTarget_i = 0.01
        Do
            ' Each pass moves the radius 80% of the way toward the current centre-to-target
            ' distance. Example, counter-clockwise branch: bot (0,0) at orientation 0, target
            ' (10,-10): radius 14.14 gives centre (0,-14.14) and distance 10.82, then radius
            ' 11.48, 10.38 and onward toward 10, where centre (0,-10) is equidistant.
            sngRadius_i = sngRadius_i + (sngBotToTarget_i - sngRadius_i) * 0.8
            tmpcCenterOfRotation.X = tbpEstimatedPose.Location.X
            tmpcCenterOfRotation.Y = tbpEstimatedPose.Location.Y
            tmpcCenterOfRotation.X += sngRadius_i * Math.Cos(sngCurrentAngle_r)
            tmpcCenterOfRotation.Y += sngRadius_i * -Math.Sin(sngCurrentAngle_r)
            sngBotToTarget_i = Math.Sqrt((tmpcCenterOfRotation.X - tbpTargetPose.Location.X) * (tmpcCenterOfRotation.X - tbpTargetPose.Location.X) + (tmpcCenterOfRotation.Y - tbpTargetPose.Location.Y) * (tmpcCenterOfRotation.Y - tbpTargetPose.Location.Y))
            If boolDebugCC Then frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " subDeriveCurveVariables  tmpcCenterOfRotation = " & CStr(tmpcCenterOfRotation.X) & ", " & CStr(tmpcCenterOfRotation.Y) & " : sngRadius_i = " & CStr(sngRadius_i) & " : sngBotToTarget_i = " & CStr(sngBotToTarget_i))
        Loop Until sngRadius_i > 500 Or Math.Abs(sngRadius_i - sngBotToTarget_i) < sngDeltaToTarget_i Or boolShutDown  ' declare satisfaction when the estimate is within ~1/2 inch

        Dim sngAngleOfBotPosition As Single = ftnP1ToP2Angle(tmpcCenterOfRotation, tbpEstimatedPose.Location)
        Dim sngAngleOfTargetPosition As Single = ftnP1ToP2Angle(tmpcCenterOfRotation, tbpTargetPose.Location)
        ' ftnConvertTo180 wraps the difference of the two bearings from the centre, and Math.Abs
        ' makes the central angle an unsigned size.
        sngCentralAngle = Math.Abs(ftnConvertTo180(sngAngleOfBotPosition - sngAngleOfTargetPosition))

        ' Arc length is radius times the central angle in radians: radius 10 and 90 degrees give
        ' 15.71 inches.
        sngArcLength_i = 0.01745329 * sngRadius_i * sngCentralAngle  'formula from IGCSE geometry text-book
        ' The working centre is copied into the caller's typeMapCoordinate only after the loop
        ' finishes.
        tmcCenterOfRotation.X = tmpcCenterOfRotation.X : tmcCenterOfRotation.Y = tmpcCenterOfRotation.Y

        If boolDebugPath Then
            frmDebug.subWriteShortPose(vbCrLf & CStr(ftnElapsedTimeS()) & " subDeriveCurveVariables : tbpEstimatedPose ", tbpEstimatedPose)
            frmDebug.subWriteShortPose(CStr(ftnElapsedTimeS()) & " subDeriveCurveVariables : tbpTargetPose ", tbpTargetPose)
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  boolClockwise = " & CStr(boolClockwise))
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngRadius_i = " & CStr(sngRadius_i))
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngCentralAngle = " & CStr(sngCentralAngle))
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngArcLength_i = " & CStr(sngArcLength_i))
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  tmcCenterOfRotation = " & CStr(tmcCenterOfRotation.X) & ", " & CStr(tmcCenterOfRotation.Y) & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Variant for typeBotPoseP poses that also accepts a known centre of rotation and handles
    ''' coincident start and target. A centre of (0,0) means derive it; any other value is used as
    ''' given and only the radius is measured.
    ''' </summary>
    Public Sub subDeriveCurveVariables(ByRef tbppEstimatedPose As typeBotPoseP, ByRef tbppTargetPose As typeBotPoseP, ByRef sngRadius_i As Single, ByRef boolClockwise As Boolean,
                                       ByRef tmcpCenterOfRotation As typeMapCoordinateP, ByRef sngCentralAngle As Single, ByRef sngArcLength_i As Single)

        Dim sngBotToTarget_i As Single = ftnDistanceBetweenLocations_i(tbppEstimatedPose.Location, tbppTargetPose.Location)
        ' When bot and target coincide the direction cannot come from the target, so the supplied
        ' centre is used instead.
        If tbppEstimatedPose.Location.X = tbppTargetPose.Location.X And tbppEstimatedPose.Location.Y = tbppTargetPose.Location.Y Then
            boolClockwise = ftnTurnAngle(tbppEstimatedPose, tmcpCenterOfRotation) < 0
        Else
            boolClockwise = ftnTurnAngle(tbppEstimatedPose, tbppTargetPose.Location) < 0
        End If

        If tmcpCenterOfRotation.X = 0 And tmcpCenterOfRotation.Y = 0 Then   ' if center of rotation not supplied, derive it
            Dim sngCurrentAngle_r As Single = sngBotToTarget_i   ' initialize as anything not zero
            If boolClockwise Then
                sngCurrentAngle_r = (tbppEstimatedPose.Orientation - 90) * 0.017453
            Else
                sngCurrentAngle_r = (tbppEstimatedPose.Orientation + 90) * 0.017453
            End If

            ' center of rotation lies on the perpendicular line passing through the bot center
            ' orientated 90 deg. from the current bot direction.   Center of rotation is positioned on this line such
            ' that the distance from the bot center to center of rotation, and the distance from the center of rotation
            ' to the target, are equal.
            Dim sngDeltaToTarget_i As Single = 1 / 2
            If boolVectorSelected Then sngDeltaToTarget_i = 1 / 100
            Do
                ' Unlike the other overload, the radius is not reset first, so the caller's
                ' incoming sngRadius_i seeds the iteration.
                sngRadius_i = sngRadius_i + (sngBotToTarget_i - sngRadius_i) * 0.8
                tmcpCenterOfRotation.X = tbppEstimatedPose.Location.X
                tmcpCenterOfRotation.Y = tbppEstimatedPose.Location.Y
                tmcpCenterOfRotation.X += sngRadius_i * Math.Cos(sngCurrentAngle_r)
                tmcpCenterOfRotation.Y += sngRadius_i * -Math.Sin(sngCurrentAngle_r)
                sngBotToTarget_i = Math.Sqrt((tmcpCenterOfRotation.X - tbppTargetPose.Location.X) * (tmcpCenterOfRotation.X - tbppTargetPose.Location.X) + (tmcpCenterOfRotation.Y - tbppTargetPose.Location.Y) * (tmcpCenterOfRotation.Y - tbppTargetPose.Location.Y))
                ' This log line is written on every pass, with no debug flag check.
                frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " subDeriveCurveVariables & tmcpCenterOfRotation = " & CStr(tmcpCenterOfRotation.X) & ", " & CStr(tmcpCenterOfRotation.Y) & " : sngRadius_i = " & CStr(sngRadius_i) & " : sngBotToTarget_i = " & CStr(sngBotToTarget_i))
            Loop Until sngRadius_i > 500 Or Math.Abs(sngRadius_i - sngBotToTarget_i) < sngDeltaToTarget_i Or boolShutDown  ' declare satisfaction when the estimate is within ~1/2 inch
        Else
            ' With a supplied centre the radius is simply the bot-to-centre distance.
            sngRadius_i = ftnDistanceBetweenLocations_i(tbppEstimatedPose.Location, tmcpCenterOfRotation)
        End If

        Dim sngAngleOfBotPosition As Single = ftnP1ToP2Angle(tmcpCenterOfRotation, tbppEstimatedPose.Location)
        Dim sngAngleOfTargetPosition As Single = ftnP1ToP2Angle(tmcpCenterOfRotation, tbppTargetPose.Location)
        ' Equal bearings with distinct points put bot and target on the same ray from the centre,
        ' which is taken as a half circle.
        If sngAngleOfBotPosition = sngAngleOfTargetPosition And (tbppEstimatedPose.Location.X <> tbppTargetPose.Location.X Or tbppEstimatedPose.Location.Y <> tbppTargetPose.Location.Y) Then ' reversed
            sngCentralAngle = 180
        ElseIf tbppEstimatedPose.Location.X = tbppTargetPose.Location.X And tbppEstimatedPose.Location.Y = tbppTargetPose.Location.Y Then ' full circle
            ' Identical bot and target positions are treated as a full circle.
            sngCentralAngle = 360
        Else
            sngCentralAngle = Math.Abs(ftnConvertTo180(sngAngleOfBotPosition - sngAngleOfTargetPosition))
        End If

        ' The arc length is taken before the 180-degree adjustment below, so it does not include
        ' it.
        sngArcLength_i = 0.01745329 * sngCentralAngle * sngRadius_i  'formula from IGCSE geometry text-book

        ' Adds 180 when the target's turn side disagrees with boolClockwise. Because boolClockwise
        ' comes from this same test whenever bot and target differ, the adjustment can take effect
        ' only when they coincide and the direction came from the centre.
        If boolClockwise Then
            If ftnTurnAngle(tbppEstimatedPose, tbppTargetPose.Location) > 0 Then sngCentralAngle = sngCentralAngle + 180
        ElseIf ftnTurnAngle(tbppEstimatedPose, tbppTargetPose.Location) < 0 Then
            sngCentralAngle = sngCentralAngle + 180
        End If

        If boolDebugPath Then
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  boolClockwise = " & CStr(boolClockwise))
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngRadius_i = " & CStr(sngRadius_i) & " i or " & CStr(sngRadius_i * 25.4) & " mm")
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngCentralAngle = " & CStr(sngCentralAngle))
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  sngArcLength_i = " & CStr(sngArcLength_i) & " i or " & CStr(sngArcLength_i * 25.4) & " mm")
            frmDebug.subWriteLogs(" subDeriveCurveVariables :  tmcpCenterOfRotation (mm) = " & CStr(tmcpCenterOfRotation.X * 25.4) & ", " & CStr(tmcpCenterOfRotation.Y * 25.4) & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Pose at a given distance along a curve whose variables were already derived, so callers can
    ''' sample many points without repeating the centre search.
    ''' </summary>
    Public Function ftnCurvePoseDR(ByRef tbpStartingPose As typeBotPose, ByRef sngDistanceTravelled_i As Single, ByRef sngRadius As Single, ByRef boolClockwise As Boolean,
                                   ByRef tmcCenterOfRotation As typeMapCoordinate, ByRef sngCentralAngle As Single, ByRef sngArcLength_i As Single,
                                   ByRef boolCalculateUncertainties As Boolean) As typeBotPose

        ' Flooring the arc length at 0.01 avoids division by zero; the distance is not clamped to
        ' the arc, so larger distances keep going around the circle.
        Dim sngTurnAngle = CSng(sngDistanceTravelled_i / Math.Max(sngArcLength_i, 0.01) * sngCentralAngle)
        ftnCurvePoseDR = tbpStartingPose

        Dim sngCurrentAngle_r As Single
        If boolClockwise Then
            ftnCurvePoseDR.Orientation = ftnConvertTo360(tbpStartingPose.Orientation - sngTurnAngle)
            sngCurrentAngle_r = (ftnCurvePoseDR.Orientation + 90) * 0.017453
        Else
            ftnCurvePoseDR.Orientation = ftnConvertTo360(tbpStartingPose.Orientation + sngTurnAngle)
            sngCurrentAngle_r = (ftnCurvePoseDR.Orientation - 90) * 0.017453
        End If

        ' Same circle placement and Y negation as ftnCurve_DR.
        ftnCurvePoseDR.Location.X = tmcCenterOfRotation.X + Math.Round(sngRadius * Math.Cos(sngCurrentAngle_r))
        ftnCurvePoseDR.Location.Y = tmcCenterOfRotation.Y + Math.Round(sngRadius * -Math.Sin(sngCurrentAngle_r))

        If boolCalculateUncertainties Then
            Dim intDist As Integer = CInt(sngDistanceTravelled_i / 10)
            ftnCurvePoseDR.LocationUncertainty.X += intDist
            ftnCurvePoseDR.LocationUncertainty.Y += intDist
            ftnCurvePoseDR.OrientationUncertainty += Math.Round(sngTurnAngle / 10)
        End If

    End Function

    ''' <summary>
    ''' Location-only form of ftnCurvePoseDR; the orientation is used unwrapped because cosine and
    ''' sine are periodic, so no ftnConvertTo360 call is needed.
    ''' </summary>
    Public Function ftnCurveLocationDR(ByRef tbpStartingPose As typeBotPose, ByRef sngDistanceTravelled_i As Single, ByRef sngRadius As Single, ByRef boolClockwise As Boolean,
                                       ByRef tmcCenterOfRotation As typeMapCoordinate, ByRef sngCentralAngle As Single, ByRef sngArcLength_i As Single) As typeMapCoordinate

        Dim sngTurnAngle = CSng(sngDistanceTravelled_i / Math.Max(sngArcLength_i, 0.01) * sngCentralAngle)

        Dim sngCurrentAngle_r As Single
        If boolClockwise Then
            sngCurrentAngle_r = (tbpStartingPose.Orientation - sngTurnAngle + 90) * 0.017453
        Else
            sngCurrentAngle_r = (tbpStartingPose.Orientation + sngTurnAngle - 90) * 0.017453
        End If

        ftnCurveLocationDR.X = tmcCenterOfRotation.X + Math.Round(sngRadius * Math.Cos(sngCurrentAngle_r))
        ftnCurveLocationDR.Y = tmcCenterOfRotation.Y + Math.Round(sngRadius * -Math.Sin(sngCurrentAngle_r))

    End Function

    ''' <summary>
    ''' Turns in place: only orientation changes, and each turn adds a fixed 1 to both location
    ''' uncertainties.
    ''' </summary>
    Public Function ftnTurnDR(ByRef tbpStartingPose As typeBotPose, ByRef sngTurnAngle As Single, ByRef boolCalculateUncertainties As Boolean) As typeBotPose
        Try
            ftnTurnDR = tbpStartingPose
            Dim sngOrientation As Single = tbpStartingPose.Orientation + sngTurnAngle
            ftnTurnDR.Orientation = ftnConvertTo360(sngOrientation)
            If boolCalculateUncertainties Then
                ' Orientation uncertainty grows by the wrapped turn angle divided by
                ' sngBotMovementAccuracy * 20.
                ftnTurnDR.OrientationUncertainty += Math.Abs(ftnConvertTo180(sngTurnAngle) / (sngBotMovementAccuracy * 20))
                ftnTurnDR.LocationUncertainty.X += 1
                ftnTurnDR.LocationUncertainty.Y += 1
            End If
            If boolManualControl Then frmDebug.subWritePose(CStr(ftnElapsedTimeS()) & " =============== ftnTurnDR:   ", ftnTurnDR)
        Catch exc As Exception
            frmDebug.subWriteLogs(CStr(ftnElapsedTimeS()) & " EXCEPTION in ftnTurnDR :  " & exc.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Signed distance in inches covered after sngElapsedTime seconds, never more than the
    ''' commanded distance; for a CURVE it also rewrites the module curve fields.
    ''' </summary>
    Public Function ftnDistanceTravelled_i(ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef sngElapsedTime As Single, ByRef tomTypeOfMove As TypeOfMove, ByRef boolCourseCorrection As Boolean) As Single
        Dim sngDistanceCommanded_i As Single
        If tomTypeOfMove = TypeOfMove.CURVE Then
            subDeriveCurveVariables(tbpStartingPose, tbpTargetPose, sngRadius, boolClockwise, tmcCenterOfRotation, sngCentralAngle, sngArcLength_i)
            ' For curves the commanded distance is the arc length rather than the straight line to
            ' the target.
            sngDistanceCommanded_i = sngArcLength_i
        Else : sngDistanceCommanded_i = ftnDistanceCommanded_i(tbpStartingPose, tbpTargetPose)
        End If

        If boolSlamMode And boolCourseCorrection Then
            ' 0.3937 converts centimetres to inches; in SLAM mode with course correction 0.2 s is
            ' added to the elapsed time before applying constant speed.
            ftnDistanceTravelled_i = CSng((sngElapsedTime + 0.2) * sngBotLinearVelocity_cmps * 0.3937)
        ElseIf boolCourseCorrection Then
            ftnDistanceTravelled_i = CSng(sngElapsedTime * sngBotLinearVelocity_cmps * 0.3937)
        ElseIf sngElapsedTime > sngBotLinearAccelerationTime_s Then
            ' Past the acceleration phase, distance is the acceleration distance (already in
            ' inches) plus cruise: velocity 20 cm/s, acceleration time 0.5 s, acceleration
            ' distance 2 in and 2 s elapsed give 2 + 1.5 * 20 * 0.3937 = 13.81 in.
            ftnDistanceTravelled_i = CSng(sngBotLinearAccelerationDistance_i + (sngElapsedTime - sngBotLinearAccelerationTime_s) * sngBotLinearVelocity_cmps * 0.3937)
        Else : ftnDistanceTravelled_i = CSng(sngBotLinearAcceleration_cmps2 * sngElapsedTime * sngElapsedTime * 0.5 * 0.3937)
        End If

        ' The clamp uses the magnitude and the sign is restored afterwards: 13.81 against a
        ' command of -10 yields -10.
        ftnDistanceTravelled_i = Math.Min(ftnDistanceTravelled_i, Math.Abs(sngDistanceCommanded_i))
        If sngDistanceCommanded_i < 0 Then ftnDistanceTravelled_i = -ftnDistanceTravelled_i
    End Function

    ''' <summary>
    ''' Signed degrees turned after sngElapsedTime seconds, using the same phases as
    ''' ftnDistanceTravelled_i but in degrees without unit conversion.
    ''' </summary>
    Public Function ftnAngleTravelled(ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef sngElapsedTime As Single,
                                      ByRef boolCourseCorrection As Boolean) As Single

        Dim sngCommandedTurnAngle As Single = ftnConvertTo180(tbpTargetPose.Orientation - tbpStartingPose.Orientation)
        ' In SLAM mode a zero commanded change is read as a full 360-degree rotation; outside it
        ' the result is 0.
        If boolSlamMode AndAlso sngCommandedTurnAngle = 0 Then sngCommandedTurnAngle = 360
        If boolCourseCorrection Then
            ftnAngleTravelled = sngElapsedTime * sngBotAngularVelocity_dps
        ElseIf sngElapsedTime > sngBotAngularAccelerationTime_s Then
            ftnAngleTravelled = sngBotAngularAccelerationDistance_d + (sngElapsedTime - sngBotAngularAccelerationTime_s) * sngBotAngularVelocity_dps
        Else
            ftnAngleTravelled = CSng(sngBotAngularAcceleration_dps2 * sngElapsedTime * sngElapsedTime * 0.5)
        End If
        ' Clamped to zero, then to the commanded size, then signed: 30 dps, acceleration time 0.5
        ' s, acceleration distance 7.5 and 2 s elapsed give 52.5, which a command of -40 turns
        ' into -40.
        If ftnAngleTravelled < 0 Then ftnAngleTravelled = 0
        If ftnAngleTravelled > Math.Abs(sngCommandedTurnAngle) Then ftnAngleTravelled = Math.Abs(sngCommandedTurnAngle)
        If sngCommandedTurnAngle < 0 Then ftnAngleTravelled = -ftnAngleTravelled
    End Function

End Module
