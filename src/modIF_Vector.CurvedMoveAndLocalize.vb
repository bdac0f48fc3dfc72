Imports System.Management
Imports System.Threading
Imports Anki.Vector
Imports Anki.Vector.Exceptions
Imports Anki.Vector.Types
Imports System.Net.Http
Imports Anki.Vector.ExternalInterface

Partial Public Module modIF_Vector

    ''' <summary>
    ''' Turns a planned arc into left and right wheel speeds and a run time, drives it, then sets
    ''' the stored pose. Lengths are in inches and speeds in mm/s; the debug log multiplies by 25.4
    ''' to show mm.
    ''' </summary>
    Async Function ftnVectorMoveCurved(ByVal tbppStartingPosePlanned As typeBotPoseP, ByVal tbppTargetPosePlanned As typeBotPoseP, ByVal tmcpCenterOfRotation As typeMapCoordinateP) As Task(Of String)

        Dim sngRadius_i, sngArcLength_i As Single
        Dim boolMotionIsCCW As Boolean
        Dim sngVectorCurvedMoveRemoteInertialOrientation_deg As Single
        Dim sngVelocity As Single
        Dim sngAngleTravelled_rad As Single
        Dim sngArcLengthL, sngArcLengthR As Single
        Dim sngVelocityL, sngVelocityR As Single
        Dim sngTravelTime_ms As Single

        'Show : 

        'KinematicsDescription.m: a function to generate kinematic equations - 
        'two-wheel robot with mid-point at (x, y), wheel radius 1, and wheel separation 2b.

        'syms b x_f y_f x_r y_r x_tf y_tf x_tr y_tr w_fl w_fr w_tl w_tr real

        'Non-holonomoic constraint taken from the front axle:
        '% dx * sin(tf) - dy * cos(tf) = 0
        'solve_fwd_f = [sin(tf), -cos(tf); cos(tf), sin(tf)] \ [0;dx_f];
        '% f = 2*pi*[(dxdt_f + b*dtdt_f)*cos(tf);
        ' %           (dxdt_f - b*dtdt_f)*sin(tf)];
        'solve_inv_f = [cos(tf),cos(tf); sin(tf), sin(tf)] \ [w_fr; w_fl];

        'Non-holonomoic constraint taken from the rear axle:
        '% As tr=tf+pi, then dx * sin(tr) - dy * cos(tr) = - ( dx * sin(tf) - dy * cos(tf) ) = 0
        'solve_fwd_r = [sin(tf), -cos(tf); cos(tf), sin(tf)] \ [0;dx_r];
        '% r = 2*pi*[(dxdt_r - b*dtdt_r)*cos(tf);
        ' %           (dxdt_r + b*dtdt_r)*sin(tf)];
        'solve_inv_r = [cos(tf),cos(tf); sin(tf), sin(tf)] \ [w_tl; w_tr];
        'PAUSE

        'Case 1 :  All units in rad or rad/s

        'f =     w_fr = 1/2 * (dx_f / sin(tf) + b * dtdt_f / cos(tf))
        '        w_fl = 1/2 * (dx_f / sin(tf) - b * dtdt_f / cos(tf))
        'r = 2 * w_tr = dx_r / sin(tf) + b * dtdt_r / cos(tf)
        '        w_tl = dx_r / sin(tf) - b * dtdt_r / cos(tf)

        'dtdt_f = b * (w_fr - w_fl) * cos(tf)
        'dtdt_r = b * (w_tr - w_tl) * cos(tf)

        ''Case 1A :

        'sngBotLinearVelocity_f_ms   = radius * OrientationChange_rad / (LeftWheelDistance_rad - RightWheelDistance_rad)
        'sngBotLinearVelocity_r_ms   = radius * OrientationChange_rad / (LeftWheelDistance_rad - RightWheelDistance_rad)

        'w_fr = (radius * sngBotLinearVelocity_f_ms + b * sngBotLinearVelocity_f) / (2 * radius) <==> wheel_fr_ms   
        'w_fl = (radius * sngBotLinearVelocity_f_ms - b * sngBotLinearVelocity_f) / (2 * radius) <==> wheel_fl_ms
        'w_tr = (radius * sngBotLinearVelocity_r_ms + b * sngBotLinearVelocity_r) / (2 * radius) <==> wheel_rr_ms
        'w_tl = (radius * sngBotLinearVelocity_r_ms - b * sngBotLinearVelocity_r) / (2 * radius) <==> wheel_rl_ms 

        'wheel_fr_ms = (radius * sngBotLinearVelocity_f_ms + b * sngBotLinearVelocity_f) 
        'wheel_fl_ms = (radius * sngBotLinearVelocity_f_ms - b * sngBotLinearVelocity_f)
        'wheel_rr_ms = (radius * sngBotLinearVelocity_r_ms + b * sngBotLinearVelocity_r)
        'wheel_rl_ms = (radius * sngBotLinearVelocity_r_ms - b * sngBotLinearVelocity_r)

        'sngBotLinearVelocity = sngBotLinearVelocity_f = sngBotLinearVelocity_r = b * (Wheel_rr_Velocity + Wheel_rl_Velocity) / (radius * (Wheel_rr_Velocity - Wheel_rl_Velocity)): 
        'Case 1B :

        'sngBotLinearVelocity_f_ms   = radius * sngBotAngularVelocity_f_rad / (LeftWheelDistance_rad - RightWheelDistance_rad)
        'sngBotLinearVelocity_r_ms   = radius * sngBotAngularVelocity_r_rad / (LeftWheelDistance_rad - RightWheelDistance_rad)

        'dtdt_f_new = sngBotAngularVelocity_f = sngBotAngularVelocity_r = sngBotAngularVelocity_f * radius * (LeftWheelDistance_rad - RightWheelDistance_rad) / (b * cos(tf))
        'dtdt_r_new = sngBotAngularVelocity_r = sngBotAngularVelocity_r * radius * (LeftWheelDistance_rad - RightWheelDistance_rad) / (b * cos(tf))

        'Alternatively :

        'f =     w_fr = 1/2 * (dx_f_new / sin(tf) + b * dtdt_f_new / cos(tf))
        '        w_fl = 1/2 * (dx_f_new / sin(tf) - b * dtdt_f_new / cos(tf))
        'r = 2 * w_tr = dx_r_new / sin(tf) + b * dtdt_r_new / cos(tf)
        '        w_tl = dx_r_new / sin(tf) - b * dtdt_r_new / cos(tf)

        'dx_new = radius * (LeftWheelDistance_rad - RightWheelDistance_rad)
        'dtdt_new = dtdt * (LeftWheelDistance_rad - RightWheelDistance_rad)

        'Case 3 :  All lengths in mm, Vel in mm/s

        'w_tr = 1/2 * (dx_f / sin(tf) + b * dtdt_f / cos(tf))
        'w_tl = 1/2 * (dx_f / sin(tf) - b * dtdt_f / cos(tf))

        'dtdt_f = b * (w_tr - w_tl)  * cos(tf)

        'w_tr = 1/2 * (sngBotLinearVelocity_f / sin(tf) + b * dtdt_f_new / cos(tf))
        'w_tl = 1/2 * (sngBotLinearVelocity_f / sin(tf) - b * dtdt_f_new / cos(tf))

        'sngBotAngularVelocity_new   = sngBotAngularVelocity_f = b * radius * (LeftWheelDistance_rad - RightWheelDistance_rad) * ((Wheel_rr_Velocity - Wheel_rl_Velocity)) / max(sin(tf), cos(tf))

        'wheel_rr_ms = b * sngBotAngularVelocity_f = b * sngBotAngularVelocity_f_rad
        'wheel_rl_ms = b * sngBotAngularVelocity_f 

        ''Case 4 : Quadratic solution  : w_fr = w_tr

        'A = 1/2 / sin(tf)
        'B = 1/2 * b * dtdt_f / cos(tf)
        'C = 0
        'D = A * A 
        'E = - (B * B + 2 * b * (w_fr - w_tl)
        'F = 2 * A * B
        'G = 4 * (b * w_fr - w_tl) * A * B 
        'H = G * G - 4 * (B * B - E * D) * (B * B + 2 * b * (w_fr - w_tl) * A * B)
        'b = (- G + sgn(w_tr - w_tl) * sqrt(H)) / (2 * (B * B - E * D))
        'a = w_fr * A - D * b

        'dx_new = 2 * a
        'tf_new = pi * sgn * ( (w_fr - w_tr) + (w_fl - w_tl)) / 4 
        'Show : amfSym

        'Note : for curve drawing, the center of rotation that the co-ordinate transformation is applied to
        ''     MUST equal the instantaneous body centre of rotation.
        ''     So in curvedDrawing mode, tps_BodyHrbt = tps_CurveCenterOfRotation.  
        ''     THEREFORE : We want to set tps_CurveCenterOfRotation PRIOR to attempting a move.

        sngVelocity = sngBotLinearVelocity_cmps * 10

        '*****************************************************************************************************************************
        'Calculate Radius 
        '*****************************************************************************************************************************
        subDeriveCurveVariables(tbppStartingPosePlanned, tbppTargetPosePlanned, sngRadius_i, boolMotionIsCCW, tmcpCenterOfRotation, sngVectorCurvedMoveRemoteInertialOrientation_deg, sngArcLength_i)

        '   Bot not parking itself :
        'Adjust curved path length si that the bot draws precisely IF boolDrawingMOde = True
        If boolDrawingMode Then

            ' The radius must stay positive because the pen correction below divides by it.
            sngRadius_i = Math.Max(sngRadius_i, 0.01)       'ie. at most 2 degrees of ARC is ignored to prevent infinity

            If boolDrawingMode Then
                'Rough-out pen-to-Botcenter offsets.  Beware that in places like JIT trajectory location W. that marching AUTO ALIGN is called soon after
                Dim sngPath As Single = sngPenToBotCenter_mm / 25.4
                ' When the pen offset is no larger than the radius, the Max term is 1 and
                ' Sin(1.570796) is 1, so the radius shrinks by the whole offset. For example, a
                ' 25.4 mm offset on a 5 in radius leaves 4 in.
                sngRadius_i -= sngPath * Math.Sin(1.570796 * Math.Max(sngPath / sngRadius_i, 1))                 'so BotCentre traverses sngPath shorter than tbppBotPose_InTravelTarget
            End If

            ' The subtraction above can drive the radius to zero or below. Clamping again keeps
            ' sngArcLength_i non-zero, because it is the divisor for both wheel speeds.
            sngRadius_i = Math.Max(sngRadius_i, 0.01)       'See above
            ' 0.01745329 is pi/180. In drawing mode this replaces the arc length from
            ' subDeriveCurveVariables with one built on the adjusted radius. For example, 90° at 4
            ' in gives 6.28 in.
            sngArcLength_i = 0.01745329 * CSng(sngVectorCurvedMoveRemoteInertialOrientation_deg) * sngRadius_i        'Calculate sngArcLength_i

        End If

        ' Both wheel arcs use this same swept angle, so only their radii differ.
        sngAngleTravelled_rad = 0.01745329 * sngVectorCurvedMoveRemoteInertialOrientation_deg

        'Case 1A :

        If boolMotionIsCCW Then
            ' Counter-clockwise puts the left wheel on the outer track (radius + half separation)
            ' and the right wheel on the inner one. sngCurveCompensation stretches the outer arc
            ' and shrinks the inner, widening the speed ratio. If the radius is below the half
            ' separation, the inner arc goes negative and that wheel runs backwards.
            sngArcLengthL = (sngRadius_i + sngBotHalfWheelSeparation_i) * sngAngleTravelled_rad * sngCurveCompensation
            sngArcLengthR = (sngRadius_i - sngBotHalfWheelSeparation_i) * sngAngleTravelled_rad / sngCurveCompensation                'These are for drive wheels only
            ' When sngArcLength_i equals angle × radius, as in drawing mode, this reduces to v ×
            ' (r ± b) / r. For example, r = 4 in, b = 1 in, v = 100 mm/s and compensation 1 give L
            ' = 125 and R = 75 mm/s.
            sngVelocityL = sngVelocity * sngArcLengthL / sngArcLength_i
            sngVelocityR = sngVelocity * sngArcLengthR / sngArcLength_i
        Else
            ' Clockwise mirrors the case above: the right wheel takes the outer track.
            sngArcLengthL = (sngRadius_i - sngBotHalfWheelSeparation_i) * sngAngleTravelled_rad / sngCurveCompensation
            sngArcLengthR = (sngRadius_i + sngBotHalfWheelSeparation_i) * sngAngleTravelled_rad * sngCurveCompensation                'These are for drive wheels only
            sngVelocityL = sngVelocity * sngArcLengthL / sngArcLength_i
            sngVelocityR = sngVelocity * sngArcLengthR / sngArcLength_i
        End If

        'Using the equation d = v0*t + 0.5*a*t^2 we can solve for the required travel time t
        ' if the distance is less than 2*d_a then time d_a = 0.5*vmax/a
        ' otherwise time to d_a = vmax/a
        ' Thus t = 2*(vmax/a) + (d - 2*d_a) / vmax
        If sngArcLength_i > (2 * sngBotLinearAccelerationDistance_i) Then
            ' Arc inches × 2.54 gives cm, and dividing by cm/s gives seconds. Accelerating and
            ' decelerating take one sngBotLinearAccelerationTime_s each, and the middle is cruise.
            ' For example, 10 in, accel distance 1 in, accel time 0.5 s and 5 cm/s give 1 + 8 ×
            ' 2.54 / 5 = 5.064 s, or 5064 ms.
            sngTravelTime_ms = CSng(1000 * (2 * sngBotLinearAccelerationTime_s + (sngArcLength_i - (2 * sngBotLinearAccelerationDistance_i)) * 2.54 / sngBotLinearVelocity_cmps))
        Else
            ' For short arcs t = sqrt(2d / a) with d in cm. For example, 2 in at 10 cm/s² gives
            ' sqrt(1.016) = 1.008 s, or 1008 ms.
            sngTravelTime_ms = CSng(1000 * Math.Sqrt(2 * 2.54 * sngArcLength_i / sngBotLinearAcceleration_cmps2))
        End If

        ' Time is scaled by the same factor that lengthens the outer wheel's arc.
        sngTravelTime_ms *= sngCurveCompensation

        'Bot requires more time to draw curves with a pen as found by experiment
        If boolDrawingMode Then

            ' Time is reduced by 2000 ms per quarter turn, scaled by pen offset over speed. For
            ' example, 90°, 20 mm and 100 mm/s remove 400 ms.
            sngTravelTime_ms -= 2000 * Math.Abs(ftnConvertTo180(sngVectorCurvedMoveRemoteInertialOrientation_deg)) / 90 * sngPenToBotCenter_mm / sngVelocity

        End If

        ' Inch values are converted to mm only for the log; the stored values stay in inches.
        If boolDebugVectorIF Then

            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngBotLinearVelocity_cmps = " & sngBotLinearVelocity_cmps)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngBotLinearAcceleration_cmps2 = " & sngBotLinearAcceleration_cmps2)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngBotLinearAccelerationDistance_i (mm) = " & sngBotLinearAccelerationDistance_i * 25.4)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngBotLinearAccelerationTime_s = " & sngBotLinearAccelerationTime_s)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  boolDrawingMode = " & boolDrawingMode)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngRadius_i (mm) = " & sngRadius_i * 25.4)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngArcLength_i (mm) = " & sngArcLength_i * 25.4)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngVelocity_mmPerS = " & sngVelocity)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngBotHalfWheelSeparation_i (mm) = " & sngBotHalfWheelSeparation_i * 25.4)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngArcLengthL_i (mm) = " & sngArcLengthL * 25.4)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngArcLengthR_i (mm) = " & sngArcLengthR * 25.4)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngVelocity_mmPerS_L = " & sngVelocityL)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngVelocity_mmPerS_R = " & sngVelocityR)
            frmDebug.subWriteLogs(" ftnVectorMoveCurved :  sngTravelTime_ms = " & sngTravelTime_ms)

        End If

        '*****************************************************************************************************************************
        'MOVE in ARC
        '*****************************************************************************************************************************
        'Note :  need to tell BotMoveCUrved NOT to do the final bit as a lateral move IF a move to the TRUE target location is required
        subVectorInertialPoseBeforeMove()
        'Don't allow large jumps in vector odometry resulting from other threads
        Dim thrCaller As Thread = Thread.CurrentThread
        thrCaller.Priority = System.Threading.ThreadPriority.Highest
        ' Need to consider whether to use timestamps from Vector for this measurement
        Await avrVector.Motors.SetWheelMotors(sngVelocityL, sngVelocityR, 0, 0).ConfigureAwait(False)
        ' Motion is open loop: the wheels run for the computed time with no feedback. Any error in
        ' the timing lands directly in the distance driven.
        Await Task.Delay(CInt(Math.Max(sngTravelTime_ms, 0)))
        Await avrVector.Motors.SetWheelMotors(0, 0, 0, 0)
        ' This waits one acceleration time for the robot to settle before the pose is overwritten.
        ' Max keeps the delay non-negative, since Task.Delay rejects values below -1.
        Await Task.Delay(CInt(Math.Max(sngBotLinearAccelerationTime_s * 1000, 0))).ConfigureAwait(False)

        '4.0 Correct poses for rounding

        tbppBotPose.Location = tbppTargetPosePlanned.Location

        '** Need to consider why we discard ability to track rotation here - should we be adding vector measured change in rotation ??? 
        '3.6  Keep only the tbpBotPose.Orientation for boolCurvedParkingIntoStationInMapForm

        'Change #14.0.11.25.01A - assume that we have completed the move with a final aligning move possibly.
        tbppBotPose.Orientation = ftnConvertTo360(tbppBotPose.Orientation + ftnGetAngleTravelled())

        ' This line logs on every call, unlike the debug block above.
        frmDebug.subWriteLogs(" ftnVectorMoveCurved :  tbppBotPose.Orientation = " & tbppBotPose.Orientation)
        ' Restores the priority raised before the motors were started.
        thrCaller.Priority = System.Threading.ThreadPriority.Normal

        ' The shown code returns "OK" on every normal exit. Failures reach the caller as
        ' exceptions.
        Return "OK"

    End Function

    ''' <summary>
    ''' Picks a pose source for the finished move, refines it with seen objects, and records a HALT.
    ''' Any exception falls back to dead reckoning.
    ''' </summary>
    Async Function ftnVectorLocalize(ByVal tomTypeOfMovePlanned As TypeOfMove, ByVal tbpTargetPosePlanned As typeBotPose, ByVal sngDistance As Single) As Task(Of typeBotPose)

        'Return the Target Map Co-ordinate to Bot Origin
        ' the return to origin rotation at the end at this position should be done as an Inertial Reading

        Try

            ' Set first so the catch block always has at least the planned pose to dead-reckon
            ' from.
            tbpBotPose = tbpTargetPosePlanned       'set scratch pad pose

            Await avrVector.Vision.EnableCustomObjectDetection().ConfigureAwait(False)

            '*****************************************************************************************
            'UseInertialPoseOnly to LOCALIZE Bot - set tbpBotPose_RobotOrigin
            'Change # 1.0.17.04.18A :  Do like ftnDoLocalize i.e. start with tbpBotPose = tpbTargetGridPoint 
            '                            ( which normally = tbp_MapDeRotated ) and NOT at tpbTargetGridPoint.
            '*****************************************************************************************
            'Note :  only call this Modelling after subModelNewMotion

            frmDebug.subWritePose(ftnElapsedTimeS() & " ftnVectorLocalize:      Pose Derived From Dead Reckoning ", tbpBotPose)

            ' Short forward moves and small turns keep the planned pose instead of a measurement.
            ' These checks must stay ahead of the general FWD/TURN branch, or that branch would
            ' catch them.
            If tomTypeOfMovePlanned = TypeOfMove.FWD And Math.Abs(sngDistance) < 5 Then

                tbpBotPose = tbpTargetPosePlanned

            ElseIf tomTypeOfMovePlanned = TypeOfMove.TURN And Math.Abs(sngDistance) < 10 Then

                tbpBotPose = tbpTargetPosePlanned

            ElseIf tomTypeOfMovePlanned = TypeOfMove.FWD Or tomTypeOfMovePlanned = TypeOfMove.TURN Or tomTypeOfMovePlanned = TypeOfMove.UnDOCK Then

                'Default to Vector Measurement
                tbpBotPose = ftnVectorInertialPoseAfterMove()

            Else

                ' Move types other than FWD, TURN and UnDOCK never use the inertial measurement.
                tbpBotPose = tbpTargetPosePlanned

            End If

            ' The inertial or planned pose is checked against the plan before it is logged.
            tbpBotPose = ftnValidatePose(tbpBotPose, tbpTargetPosePlanned, 0, True)
            frmDebug.subWritePose(ftnElapsedTimeS() & " ftnVectorLocalize:      Pose Derived From Inertial Measurement ", tbpBotPose)

            'Determine the new location from Sensors after Vector Moves - the truth (Bot solely relies on InertialPose)
            tbpBotPose = ftnLocalizeUsingVectorObjectsTop(sngDistance, tomTypeOfMovePlanned)
            frmDebug.subWritePose(ftnElapsedTimeS() & " ftnVectorLocalize:      Pose Derived From Vector Object Localization ", tbpBotPose)
            ' The final pose is recorded as both start and end of a HALT, so the next move starts
            ' from it.
            ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False)

            Return tbpBotPose

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnVectorLocalize :  " & ex.ToString)
            tbpVectorInertialStartPose.Orientation = 999
            ' Dead reckoning starts from whichever pose tbpBotPose last held, which is at least
            ' the planned target.
            Return ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, True)

        End Try

    End Function


End Module
