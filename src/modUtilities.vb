' Shared helpers for a mobile robot program. They cover angle wrapping and heading math on map
' coordinates whose Y grows downward, pose averaging and uncertainty floors, one-step line
' tracing, derived size and speed constants, and wrappers that coordinate threads through
' module-level flags. The geometry functions build on one another: ftnConvertTo360 and
' ftnConvertTo180 normalise the headings from ftnP1ToP2Angle, and the turn-angle and
' commanded-distance functions use those headings, while the location functions project poses onto
' the map and clamp the result to intMapWidth and intMapHeight. subRecalculateVariables derives
' radii, error thresholds and wall distances before calling the table and speed builders that
' depend on them; subOpenMap and subRestoreModesAndSpeeds call it again after a change. Move
' information, the map bitmap and speech are each guarded by a busy flag that callers poll with a
' timeout, after which they proceed anyway.
Option Strict Off
Option Explicit On
Imports System.Speech.Synthesis
Imports System.Threading
Imports System.Drawing.Imaging

Module modUtilities
    ''' <summary>
    ''' Running weighted location average kept between calls of ftnFindAvgPose; it is reseeded from
    ''' the average pose whenever intPosesAveraged reaches 1 inside that function.
    ''' </summary>
    Private dblAvgPoseX, dblAvgPoseY As Double
    ''' <summary>
    ''' dx, dy, e2, sx, sy and Err are the working values of ftnFirstPointOnLine; each call
    ''' overwrites them, leaves the last step's values behind, and they are shared by all threads
    ''' that call it.
    ''' </summary>
    Public dx As Integer
    Public dy As Integer
    Public e2 As Integer
    Public sx As Integer
    Public sy As Integer
    Public Err As Integer

    ''' <summary>
    ''' Snapshot filled by subSaveModesAndSpeeds and written back by subRestoreModesAndSpeeds; there
    ''' is one snapshot, so a second save replaces the first. Before any save these hold False or 0,
    ''' except boolEnableFaceRecognitionTemp, which copies boolEnableFaceRecognition when the module
    ''' initialises.
    ''' </summary>
    Private boolEnableVideoTemp As Boolean
    Private boolEnableArmTemp As Boolean
    Private boolFollowModeTemp As Boolean
    Private boolDetectObjectModeTemp As Boolean
    Private boolGuardModeTemp As Boolean
    Private boolSlamModeTemp As Boolean
    Private boolDockModeTemp As Boolean
    Private boolEnableFaceRecognitionTemp As Boolean = boolEnableFaceRecognition
    Private boolTiltDetectEnableTemp As Boolean
    Private sngBotAngularVelocityTemp As Single
    Private sngBotAngularAccelerationTemp As Single
    Private sngBotLinearVelocityTemp As Single
    Private sngBotLinearAccelerationTemp As Single
    Private boolDrivingToDestinationTemp As Boolean
    ''' <summary>
    ''' Set by ftnLockMap and cleared by subUnLockMap so that two LockBits calls on bmpMap are kept
    ''' apart.
    ''' </summary>
    Public boolMapLocked As Boolean = False
    ''' <summary>
    ''' Serialises subSpeak so that phrases and sounds do not overlap.
    ''' </summary>
    Private boolSpeakBusy As Boolean = False


    ''' <summary>
    ''' Wraps any angle into [0, 360) by repeated subtraction or addition of 360, e.g. -30 gives 330
    ''' and 725 gives 5; the loop count grows with the magnitude of the input.
    ''' </summary>
    Public Function ftnConvertTo360(ByRef sngAngle As Single) As Single
        Dim sngNewAngle As Single
        ftnConvertTo360 = sngAngle
        sngNewAngle = sngAngle
        Do While sngNewAngle >= 360
            sngNewAngle = sngNewAngle - 360
        Loop
        Do While sngNewAngle < 0
            sngNewAngle = sngNewAngle + 360
        Loop
        ftnConvertTo360 = sngNewAngle
    End Function
    ''' <summary>
    ''' Wraps into [-180, 180] by steps of 360, e.g. 270 gives -90 and 190 gives -170; exactly 180
    ''' and -180 are left as they are.
    ''' </summary>
    Public Function ftnConvertTo180(ByRef sngAngle As Single) As Single
        Dim sngNewAngle As Single
        ftnConvertTo180 = sngAngle
        sngNewAngle = sngAngle
        Do While sngNewAngle > 180
            sngNewAngle = sngNewAngle - 360
        Loop
        Do While sngNewAngle < -180
            sngNewAngle = sngNewAngle + 360
        Loop
        ftnConvertTo180 = sngNewAngle
    End Function
    ''' <summary>
    ''' Heading from P1 to P2 in degrees, with 0 along +X and 90 toward smaller Y (up on the image).
    ''' The arctangent of |dy/dx| gives a 0-90 reference angle that the quadrant checks then place.
    ''' From (0,0) to (10,-10): no adjustment, so 45. From (0,0) to (10,10): 360-45 = 315.
    ''' </summary>
    Public Function ftnP1ToP2Angle(ByRef tmcP1 As typeMapCoordinate, ByRef tmcP2 As typeMapCoordinate) As Single
        ' A vertical line gives 270 when P2 is below and 90 otherwise, including identical points;
        ' the quadrant checks below need unequal X, so they leave this value alone.
        If (tmcP1.X = tmcP2.X) Then
            ftnP1ToP2Angle = If(tmcP1.Y < tmcP2.Y, 270, 90)
        Else
            ' CDbl forces a floating-point division of the integer differences; 57.29578 converts
            ' radians to degrees.
            ftnP1ToP2Angle = Math.Atan(Math.Abs(CDbl(tmcP1.Y - tmcP2.Y) / (CDbl(tmcP1.X - tmcP2.X)))) * 57.29578
        End If
        If (tmcP1.X > tmcP2.X) And (tmcP1.Y > tmcP2.Y) Then
            ftnP1ToP2Angle = 180 - ftnP1ToP2Angle
        ElseIf (tmcP1.X > tmcP2.X) Then  'bottom left quadrant
            ftnP1ToP2Angle = 180 + ftnP1ToP2Angle
        ElseIf (tmcP1.X < tmcP2.X) And (tmcP1.Y < tmcP2.Y) Then  'top right quadrant
            ftnP1ToP2Angle = 360 - ftnP1ToP2Angle
        End If
        ftnP1ToP2Angle = ftnConvertTo360(ftnP1ToP2Angle)
    End Function
    ''' <summary>
    ''' Floating-point overload with its own special cases. Equal X gives 90 when P2 is above and
    ''' -90 otherwise, including identical points; ftnConvertTo360 turns -90 into 270. Equal Y with
    ''' P2 to the left gives 180 directly, because the strict inequalities in the quadrant checks
    ''' leave it untouched.
    ''' </summary>
    Public Function ftnP1ToP2Angle(ByRef tmcpP1 As typeMapCoordinateP, ByRef tmcpP2 As typeMapCoordinateP) As Single
        If ((tmcpP1.X = tmcpP2.X) And (tmcpP1.Y > tmcpP2.Y)) Then
            ftnP1ToP2Angle = 90

        ElseIf ((tmcpP1.X = tmcpP2.X)) Then
            ftnP1ToP2Angle = -90
        ElseIf ((tmcpP1.Y = tmcpP2.Y) And (tmcpP1.X > tmcpP2.X)) Then
            ftnP1ToP2Angle = 180
        Else
            ' Reached only when X differs and the pair is not a leftward horizontal; a rightward
            ' horizontal gives atan(0) = 0.
            ftnP1ToP2Angle = Math.Atan(Math.Abs((tmcpP1.Y - tmcpP2.Y) / (tmcpP1.X - tmcpP2.X))) * 57.29578
        End If
        If (tmcpP1.X > tmcpP2.X) And (tmcpP1.Y > tmcpP2.Y) Then
            ftnP1ToP2Angle = 180 - ftnP1ToP2Angle
        ElseIf (tmcpP1.X > tmcpP2.X) And (tmcpP1.Y < tmcpP2.Y) Then 'bottom left quadrant
            ftnP1ToP2Angle = 180 + ftnP1ToP2Angle
        ElseIf (tmcpP1.X < tmcpP2.X) And (tmcpP1.Y < tmcpP2.Y) Then  'top right quadrant
            ftnP1ToP2Angle = 360 - ftnP1ToP2Angle
        End If
        ftnP1ToP2Angle = ftnConvertTo360(ftnP1ToP2Angle)
    End Function
    ''' <summary>
    ''' Mixed overload taking a floating-point start and an integer end; it returns 90 whenever the
    ''' X values match, whichever side P2 lies on.
    ''' </summary>
    Public Function ftnP1ToP2Angle(ByRef tmcpP1 As typeMapCoordinateP, ByRef tmcP2 As typeMapCoordinate) As Single
        If (tmcpP1.X = tmcP2.X) Then
            ftnP1ToP2Angle = 90

        Else
            ftnP1ToP2Angle = Math.Atan(Math.Abs((tmcpP1.Y - tmcP2.Y) / (tmcpP1.X - tmcP2.X))) * 57.29578
        End If
        If (tmcpP1.X > tmcP2.X) And (tmcpP1.Y > tmcP2.Y) Then
            ftnP1ToP2Angle = 180 - ftnP1ToP2Angle
        ElseIf (tmcpP1.X > tmcP2.X) Then  'bottom left quadrant
            ftnP1ToP2Angle = 180 + ftnP1ToP2Angle
        ElseIf (tmcpP1.X < tmcP2.X) And (tmcpP1.Y < tmcP2.Y) Then  'top right quadrant
            ftnP1ToP2Angle = 360 - ftnP1ToP2Angle

        End If
        ftnP1ToP2Angle = ftnConvertTo360(ftnP1ToP2Angle)
    End Function
    ''' <summary>
    ''' Signed turn in degrees from the estimated pose to the target pose. A positive result means
    ''' the orientation should increase. When the locations coincide, the turn is the orientation
    ''' difference; otherwise it is the heading to the target minus the current orientation.
    ''' Example: heading 350 and orientation 10 give 340, which the loops reduce to -20.
    ''' </summary>
    Public Function ftnTurnAngleV2(ByRef tbpEstimatedPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As Single
        If (tbpEstimatedPose.Location.X = tbpTargetPose.Location.X) And (tbpEstimatedPose.Location.Y = tbpTargetPose.Location.Y) Then
            ftnTurnAngleV2 = tbpTargetPose.Orientation - tbpEstimatedPose.Orientation
        Else
            ftnTurnAngleV2 = ftnP1ToP2Angle(tbpEstimatedPose.Location, tbpTargetPose.Location) - tbpEstimatedPose.Orientation
        End If
        ' Wraps the turn into [-180, 180] so that the shorter direction is chosen.
        Do While ftnTurnAngleV2 > 180
            ftnTurnAngleV2 = ftnTurnAngleV2 - 360
        Loop
        Do While ftnTurnAngleV2 < -180
            ftnTurnAngleV2 = ftnTurnAngleV2 + 360
        Loop
    End Function
    ''' <summary>
    ''' Same as the integer overload, for the floating-point pose types.
    ''' </summary>
    Public Function ftnTurnAngleV2(ByRef tbpEstimatedPose As typeBotPoseP, ByRef tbpTargetPose As typeBotPoseP) As Single
        If (tbpEstimatedPose.Location.X = tbpTargetPose.Location.X) And (tbpEstimatedPose.Location.Y = tbpTargetPose.Location.Y) Then
            ftnTurnAngleV2 = tbpTargetPose.Orientation - tbpEstimatedPose.Orientation
        Else
            ftnTurnAngleV2 = ftnP1ToP2Angle(tbpEstimatedPose.Location, tbpTargetPose.Location) - tbpEstimatedPose.Orientation
        End If
        Do While ftnTurnAngleV2 > 180
            ftnTurnAngleV2 = ftnTurnAngleV2 - 360
        Loop
        Do While ftnTurnAngleV2 < -180
            ftnTurnAngleV2 = ftnTurnAngleV2 + 360
        Loop
    End Function
    ''' <summary>
    ''' Turn needed to face a target location; returns 0 when the robot is already on it, since no
    ''' heading exists there. Example: orientation 90 and target straight to the right (heading 0)
    ''' give -90.
    ''' </summary>
    Public Function ftnTurnAngle(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcTargetLocation As typeMapCoordinate) As Single
        If (tbpEstimatedPose.Location.X = tmcTargetLocation.X) And (tbpEstimatedPose.Location.Y = tmcTargetLocation.Y) Then
            ftnTurnAngle = 0
            Exit Function
        End If
        ftnTurnAngle = ftnP1ToP2Angle(tbpEstimatedPose.Location, tmcTargetLocation) - tbpEstimatedPose.Orientation
        Do While ftnTurnAngle > 180
            ftnTurnAngle = ftnTurnAngle - 360
        Loop
        Do While ftnTurnAngle < -180
            ftnTurnAngle = ftnTurnAngle + 360
        Loop
    End Function
    ''' <summary>
    ''' Floating-point counterpart of the overload above, with the same zero result when the
    ''' location already matches.
    ''' </summary>
    Public Function ftnTurnAngle(ByRef tbppEstimatedPose As typeBotPoseP, ByRef tmcpTargetLocation As typeMapCoordinateP) As Single
        If (tbppEstimatedPose.Location.X = tmcpTargetLocation.X) And (tbppEstimatedPose.Location.Y = tmcpTargetLocation.Y) Then
            ftnTurnAngle = 0
            Exit Function
        End If
        ftnTurnAngle = ftnP1ToP2Angle(tbppEstimatedPose.Location, tmcpTargetLocation) - tbppEstimatedPose.Orientation
        Do While ftnTurnAngle > 180
            ftnTurnAngle = ftnTurnAngle - 360
        Loop
        Do While ftnTurnAngle < -180
            ftnTurnAngle = ftnTurnAngle + 360
        Loop
    End Function
    ''' <summary>
    ''' True for headings strictly between 270 and 90 through 0; exactly 90 and 270 are False.
    ''' ftnFindAvgPose uses it to choose the range in which it averages headings.
    ''' </summary>
    Public Function ftnOrientationPointsRight(ByVal sngAngle As Single) As Boolean
        Dim sngNewAngle As Single
        sngNewAngle = ftnConvertTo360(sngAngle)

        ftnOrientationPointsRight = (sngNewAngle < 90) Or (sngNewAngle > 270)
    End Function
    ''' <summary>
    ''' Euclidean distance between integer map cells; (0,0) to (3,4) gives 5.
    ''' </summary>
    Public Function ftnDistanceBetweenLocations_i(ByRef tmcLocation1 As typeMapCoordinate, ByRef tmcLocation2 As typeMapCoordinate) As Single
        Dim intDeltaX As Integer
        Dim intDeltaY As Integer
        intDeltaX = tmcLocation2.X - tmcLocation1.X
        intDeltaY = tmcLocation2.Y - tmcLocation1.Y
        ftnDistanceBetweenLocations_i = Math.Sqrt(intDeltaX * intDeltaX + intDeltaY * intDeltaY)
    End Function
    ''' <summary>
    ''' Same distance computed on the Single coordinates.
    ''' </summary>
    Public Function ftnDistanceBetweenLocations_i(ByRef tmcpLocation1 As typeMapCoordinateP, ByRef tmcpLocation2 As typeMapCoordinateP) As Single
        Dim sngDeltaX As Single
        Dim sngDeltaY As Single
        sngDeltaX = tmcpLocation2.X - tmcpLocation1.X
        sngDeltaY = tmcpLocation2.Y - tmcpLocation1.Y
        ftnDistanceBetweenLocations_i = Math.Sqrt(sngDeltaX * sngDeltaX + sngDeltaY * sngDeltaY)
    End Function
    Public Function ftnInchesToCm(ByRef sngDistanceInInches As Single) As Single
        ftnInchesToCm = sngDistanceInInches * 2.54        '2.54 cm/in
    End Function
    ''' <summary>
    ''' 0.3937 is 1/2.54 rounded, so a round trip loses a little: 100 cm gives 39.37 in, which gives
    ''' back 99.9998 cm.
    ''' </summary>
    Public Function ftnCmToInches(ByRef sngDistanceInCm As Single) As Single
        ftnCmToInches = sngDistanceInCm * 0.3937    '2.54 cm/in
    End Function
    ''' <summary>
    ''' Clamps the coordinates in place (ByRef) to the current map bounds 0..intMapWidth-1 and
    ''' 0..intMapHeight-1.
    ''' </summary>
    Public Sub subCheckMapArrayLimits(ByRef intX As Integer, ByRef intY As Integer)
        If (intY < 0) Then
            intY = 0
        End If
        If (intY >= intMapHeight) Then
            intY = intMapHeight - 1
        End If
        If (intX < 0) Then
            intX = 0
        End If
        If (intX >= intMapWidth) Then
            intX = intMapWidth - 1
        End If

    End Sub
    ''' <summary>
    ''' Returns a clamped copy and leaves the argument unchanged.
    ''' </summary>
    Public Function ftnCheckMapArrayLimits(ByRef tmcMapCoordinate As typeMapCoordinate) As typeMapCoordinate
        ftnCheckMapArrayLimits.Y = Math.Max(Math.Min(tmcMapCoordinate.Y, intMapHeight - 1), 0)
        ftnCheckMapArrayLimits.X = Math.Max(Math.Min(tmcMapCoordinate.X, intMapWidth - 1), 0)
    End Function
    ''' <summary>
    ''' Projects a distance along an absolute angle. 0.017453 is radians per degree, and Y is
    ''' subtracted because map Y grows downward. Example: from (100,100) at 90 degrees for 10 gives
    ''' (100,90). The result is clamped onto the map.
    ''' </summary>
    Public Function ftnLocationFromLocation(ByRef tmcStartingLocation As typeMapCoordinate, ByRef sngAngle As Single, ByVal sngDistance_i As Single) As typeMapCoordinate
        Dim sngAngleRadians As Single
        sngAngleRadians = sngAngle * 0.017453
        ftnLocationFromLocation = tmcStartingLocation
        ftnLocationFromLocation.X = ftnLocationFromLocation.X + CInt(Math.Round(sngDistance_i * Math.Cos(sngAngleRadians)))
        ftnLocationFromLocation.Y = ftnLocationFromLocation.Y - CInt(Math.Round(sngDistance_i * Math.Sin(sngAngleRadians)))
        ftnLocationFromLocation.Y = Math.Max(Math.Min(ftnLocationFromLocation.Y, intMapHeight - 1), 0)
        ftnLocationFromLocation.X = Math.Max(Math.Min(ftnLocationFromLocation.X, intMapWidth - 1), 0)
    End Function
    ''' <summary>
    ''' Rotates a robot-relative offset by the pose orientation, with offset X forward and offset Y
    ''' to the left, then clamps. Example: orientation 90 and offset (10,0) give X unchanged and Y
    ''' reduced by 10, i.e. up on the map.
    ''' </summary>
    Public Function ftnLocationFromEstimatedPose(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcRelativeOffset As typeMapCoordinate) As typeMapCoordinate
        Dim sngAngleRadians As Single
        Dim sngCos, sngSin As Single
        sngAngleRadians = tbpEstimatedPose.Orientation * 0.017453
        sngCos = Math.Cos(sngAngleRadians)
        sngSin = Math.Sin(sngAngleRadians)
        With ftnLocationFromEstimatedPose
            .X = tbpEstimatedPose.Location.X + CInt(Math.Round((tmcRelativeOffset.X * sngCos) - (tmcRelativeOffset.Y * sngSin)))
            .Y = tbpEstimatedPose.Location.Y - CInt(Math.Round((tmcRelativeOffset.Y * sngCos) + (tmcRelativeOffset.X * sngSin)))
            .Y = Math.Max(Math.Min(.Y, intMapHeight - 1), 0)
            .X = Math.Max(Math.Min(.X, intMapWidth - 1), 0)
        End With
    End Function
    ''' <summary>
    ''' Same rotation without clamping, so the result can be negative or beyond the map; callers
    ''' must check it before indexing map arrays.
    ''' </summary>
    Public Function ftnLocationFromEstimatedPoseNoChk(ByRef tbpEstimatedPose As typeBotPose, ByRef tmcRelativeOffset As typeMapCoordinate) As typeMapCoordinate
        Dim sngAngleRadians As Single
        Dim sngCos, sngSin As Single
        sngAngleRadians = tbpEstimatedPose.Orientation * 0.017453
        sngCos = Math.Cos(sngAngleRadians)
        sngSin = Math.Sin(sngAngleRadians)
        With ftnLocationFromEstimatedPoseNoChk
            .X = tbpEstimatedPose.Location.X + CInt(Math.Round((tmcRelativeOffset.X * sngCos) - (tmcRelativeOffset.Y * sngSin)))
            .Y = tbpEstimatedPose.Location.Y - CInt(Math.Round((tmcRelativeOffset.Y * sngCos) + (tmcRelativeOffset.X * sngSin)))
        End With
    End Function
    ''' <summary>
    ''' Converts a range reading taken at an angle relative to the robot heading into a clamped map
    ''' cell. Example: orientation 0, beam angle 90 and range 20 give Y reduced by 20.
    ''' </summary>
    Public Function ftnLocationFromEstimatedPose(ByRef tbpEstimatedPose As typeBotPose, ByRef trvRangeVector As typeRangeVector) As typeMapCoordinate
        Dim sngAngleRadians As Single
        ftnLocationFromEstimatedPose = tbpEstimatedPose.Location
        sngAngleRadians = (tbpEstimatedPose.Orientation + trvRangeVector.sngAngle) * 0.017453
        ftnLocationFromEstimatedPose.X = ftnLocationFromEstimatedPose.X + CInt(Math.Round(trvRangeVector.sngRange_i * Math.Cos(sngAngleRadians)))
        ftnLocationFromEstimatedPose.Y = ftnLocationFromEstimatedPose.Y - CInt(Math.Round(trvRangeVector.sngRange_i * Math.Sin(sngAngleRadians)))
        ftnLocationFromEstimatedPose.Y = Math.Max(Math.Min(ftnLocationFromEstimatedPose.Y, intMapHeight - 1), 0)
        ftnLocationFromEstimatedPose.X = Math.Max(Math.Min(ftnLocationFromEstimatedPose.X, intMapWidth - 1), 0)
    End Function
    ''' <summary>
    ''' Same projection with the relative angle and distance passed separately.
    ''' </summary>
    Public Function ftnLocationFromEstimatedPose(ByRef tbpEstimatedPose As typeBotPose, ByRef sngRelativeAngle As Single, ByRef sngDistance_i As Single) As typeMapCoordinate
        Dim sngAngleRadians As Single
        ftnLocationFromEstimatedPose = tbpEstimatedPose.Location
        sngAngleRadians = (tbpEstimatedPose.Orientation + sngRelativeAngle) * 0.017453
        ftnLocationFromEstimatedPose.X = ftnLocationFromEstimatedPose.X + CInt(Math.Round(sngDistance_i * Math.Cos(sngAngleRadians)))
        ftnLocationFromEstimatedPose.Y = ftnLocationFromEstimatedPose.Y - CInt(Math.Round(sngDistance_i * Math.Sin(sngAngleRadians)))
        ftnLocationFromEstimatedPose.Y = Math.Max(Math.Min(ftnLocationFromEstimatedPose.Y, intMapHeight - 1), 0)
        ftnLocationFromEstimatedPose.X = Math.Max(Math.Min(ftnLocationFromEstimatedPose.X, intMapWidth - 1), 0)
    End Function
    ''' <summary>
    ''' Product of the summed X/Y location uncertainty and the orientation uncertainty; (10+10)*15
    ''' gives 300.
    ''' </summary>
    Public Function ftnPoseUncertaintyFactor(ByRef tbpPose As typeBotPose) As Integer
        Return (tbpPose.LocationUncertainty.X + tbpPose.LocationUncertainty.Y) * (tbpPose.OrientationUncertainty)      'Higher score is better
    End Function
    ''' <summary>
    ''' Applies minimum uncertainties per platform flag, checked in the order boolHeroSelected, then
    ''' boolKinectConnected, then the rest. In the first branch a location uncertainty below 10 is
    ''' raised to 15, so 9 becomes 15 while 12 stays 12.
    ''' </summary>
    Public Function ftnMinPoseUncertainty(ByRef tbpPoseIn As typeBotPose) As typeBotPose
        ftnMinPoseUncertainty = tbpPoseIn
        If boolHeroSelected Then
            If (tbpPoseIn.OrientationUncertainty < 15) Then
                ftnMinPoseUncertainty.OrientationUncertainty = 15
            End If
            If tbpPoseIn.LocationUncertainty.Y < 10 Then
                ftnMinPoseUncertainty.LocationUncertainty.Y = 15
            End If
            If tbpPoseIn.LocationUncertainty.X < 10 Then
                ftnMinPoseUncertainty.LocationUncertainty.X = 15
            End If
        ElseIf boolKinectConnected Then
            If (tbpPoseIn.OrientationUncertainty < 15) Then
                ftnMinPoseUncertainty.OrientationUncertainty = 15
            End If
            If tbpPoseIn.LocationUncertainty.Y < 10 Then
                ftnMinPoseUncertainty.LocationUncertainty.Y = 10
            End If
            If tbpPoseIn.LocationUncertainty.X < 10 Then
                ftnMinPoseUncertainty.LocationUncertainty.X = 10
            End If
        Else
            If (tbpPoseIn.OrientationUncertainty < 10) Then
                ftnMinPoseUncertainty.OrientationUncertainty = 10
            End If
            If tbpPoseIn.LocationUncertainty.Y < 10 Then
                ftnMinPoseUncertainty.LocationUncertainty.Y = 10
            End If
            If tbpPoseIn.LocationUncertainty.X < 10 Then
                ftnMinPoseUncertainty.LocationUncertainty.X = 10
            End If
        End If

    End Function
    ''' <summary>
    ''' Turns a slant distance into a horizontal range by Pythagoras: distance 50 and height 30 give
    ''' 40. A height of 0 keeps the distance as measured; a height larger than the distance makes
    ''' Math.Sqrt return NaN.
    ''' </summary>
    Public Function ftnRangeCorrectForHeight(ByRef tlmLandMark As typeLandMark, ByRef tirLandMark As typeImageRecognized) As Single
        ftnRangeCorrectForHeight = tirLandMark.sngDistanceFromBotCenter_i    '- temp method
        If tlmLandMark.intLandMarkHeight <> 0 Then
            ftnRangeCorrectForHeight = Math.Sqrt(tirLandMark.sngDistanceFromBotCenter_i * tirLandMark.sngDistanceFromBotCenter_i -
                                                 tlmLandMark.intLandMarkHeight * tlmLandMark.intLandMarkHeight)

        End If
    End Function
    ''' <summary>
    ''' Blends a new pose estimate into a running average. The weight w of the new pose (at most 1)
    ''' is set by relative location uncertainty, the running pose gets 1+n-w, and the sum is divided
    ''' by n+1, so the weights total one. Location uses the module accumulators, while orientation
    ''' and uncertainties use tbpAveragePose directly. The result is clamped, kept off walls, given
    ''' uncertainty floors and passed through ftnValidatePose.
    ''' </summary>
    Public Function ftnFindAvgPose(ByRef tbpAveragePose As typeBotPose, ByRef tbpNewEstimatedPose As typeBotPose, ByRef intParticleNumber As Integer, ByRef intPosesAveraged As Integer) As typeBotPose
        Dim sngOwnPoseScore, sngMaxPoseScore, sngSampleWeight As Single
        Dim sngAngle As Single
        Dim tbpEstimatedOwnPose As typeBotPose
        ' w = min(old uncertainty sum / new uncertainty sum, 1). An average at (10,10) and a new
        ' pose at (20,20) give 20/40 = 0.5; a more certain new pose gets the full weight of 1.
        sngMaxPoseScore = Math.Min((tbpAveragePose.LocationUncertainty.X + tbpAveragePose.LocationUncertainty.Y) / (tbpNewEstimatedPose.LocationUncertainty.X + tbpNewEstimatedPose.LocationUncertainty.Y), 1)
        ' intPosesAveraged is ByRef and counts calls; the caller must reset it to 0 so that the
        ' next call reseeds the accumulators from tbpAveragePose.
        intPosesAveraged = intPosesAveraged + 1
        If intPosesAveraged = 1 Then
            dblAvgPoseX = tbpAveragePose.Location.X
            dblAvgPoseY = tbpAveragePose.Location.Y
        End If
        ' Example on a first call (n=1, w=0.5): own weight 1.5. Average X 100 and new X 110 give
        ' (150+55)/2 = 102.5.
        sngOwnPoseScore = 1 + intPosesAveraged - sngMaxPoseScore
        dblAvgPoseX = ((dblAvgPoseX * sngOwnPoseScore) + (tbpNewEstimatedPose.Location.X * sngMaxPoseScore)) / (intPosesAveraged + 1)
        dblAvgPoseY = ((dblAvgPoseY * sngOwnPoseScore) + (tbpNewEstimatedPose.Location.Y * sngMaxPoseScore)) / (intPosesAveraged + 1)
        ftnFindAvgPose.Location.X = dblAvgPoseX
        ftnFindAvgPose.Location.Y = dblAvgPoseY
        ftnFindAvgPose.Location = ftnCheckMapArrayLimits(ftnFindAvgPose.Location)
        ' If the averaged cell is closer to a wall than the robot radius (squared distances for
        ' intBestParticle), the previous average location is kept instead.
        If intDistanceFromWallSquaredArray_i2(intBestParticle, ftnFindAvgPose.Location.X, ftnFindAvgPose.Location.Y) < intBotRadiusSquared_i2 Then
            ftnFindAvgPose.Location = tbpAveragePose.Location
        End If
        ' These ByRef assignments also normalise the caller's two poses to [0, 360).
        tbpAveragePose.Orientation = ftnConvertTo360(tbpAveragePose.Orientation)
        tbpNewEstimatedPose.Orientation = ftnConvertTo360(tbpNewEstimatedPose.Orientation)
        ' Headings near 0/360 are averaged in [-180, 180] to avoid the wrap: 350 and 10 become -10
        ' and 10, averaging to 0 instead of 180.
        If (ftnOrientationPointsRight(tbpAveragePose.Orientation)) Then
            sngAngle = ftnConvertTo180(tbpAveragePose.Orientation)
            sngAngle = ((sngAngle * sngOwnPoseScore) + (ftnConvertTo180(tbpNewEstimatedPose.Orientation) * sngMaxPoseScore)) / (intPosesAveraged + 1)
            ftnFindAvgPose.Orientation = ftnConvertTo360(sngAngle)
        Else
            sngAngle = tbpAveragePose.Orientation
            sngAngle = ((sngAngle * sngOwnPoseScore) + (ftnConvertTo360(tbpNewEstimatedPose.Orientation) * sngMaxPoseScore)) / (intPosesAveraged + 1)
            ftnFindAvgPose.Orientation = ftnConvertTo360(sngAngle)
        End If
        ' Orientation uncertainty is blended with the same weights, then wrapped like an angle.
        sngAngle = (tbpAveragePose.OrientationUncertainty * sngOwnPoseScore + tbpNewEstimatedPose.OrientationUncertainty * sngMaxPoseScore) / (intPosesAveraged + 1)
        ftnFindAvgPose.OrientationUncertainty = ftnConvertTo360(sngAngle)
        ftnFindAvgPose.LocationUncertainty.X = ((tbpAveragePose.LocationUncertainty.X * sngOwnPoseScore) +
                                        (tbpNewEstimatedPose.LocationUncertainty.X * sngMaxPoseScore)) / (intPosesAveraged + 1)
        ftnFindAvgPose.LocationUncertainty.Y = ((tbpAveragePose.LocationUncertainty.Y * sngOwnPoseScore) +
                                        (tbpNewEstimatedPose.LocationUncertainty.Y * sngMaxPoseScore)) / (intPosesAveraged + 1)
        ' The floors from ftnMinPoseUncertainty are applied before validation, so validation never
        ' sees a pose more certain than the platform minimum.
        ftnFindAvgPose = ftnMinPoseUncertainty(ftnFindAvgPose)

        ' The validated pose is the value returned, which may differ from the blend computed
        ' above.
        tbpEstimatedOwnPose = modLocalizeChecks.ftnValidatePose(ftnFindAvgPose, tbpAveragePose, intBestParticle, True)
        Return tbpEstimatedOwnPose

    End Function

    ''' <summary>
    ''' True when either scanner flag is set, or when the robot is connected with boolHeroSelected.
    ''' </summary>
    Public Function ftnScannerConnected() As Boolean
        ftnScannerConnected = boolKinectConnected Or boolURGConnected Or (boolBotConnected And boolHeroSelected)
    End Function
    Public Function ftnCoordinatesEqual(ByRef tmcCoordinate1 As typeMapCoordinate, ByRef tmcCoordinate2 As typeMapCoordinate) As Boolean
        ftnCoordinatesEqual = (tmcCoordinate1.X = tmcCoordinate2.X) And (tmcCoordinate1.Y = tmcCoordinate2.Y)
    End Function
    Public Function ftnPosesEqual(ByRef tbpBotPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As Boolean
        ftnPosesEqual = (tbpBotPose.Location.X = tbpTargetPose.Location.X) And (tbpBotPose.Location.Y = tbpTargetPose.Location.Y) And
                        (tbpBotPose.Orientation = tbpTargetPose.Orientation)
    End Function
    Public Function ftnConvertToTMC(ByRef intX As Integer, ByRef intY As Integer) As typeMapCoordinate
        ftnConvertToTMC.X = intX
        ftnConvertToTMC.Y = intY
    End Function
    Public Function ftnConvertToTRV(ByRef sngRange As Single, ByRef sngAngle As Single) As typeRangeVector
        ftnConvertToTRV.sngRange_i = sngRange
        ftnConvertToTRV.sngAngle = sngAngle
    End Function
    ''' <summary>
    ''' Starts from a copy of the global tbpBotPose, so the fields not set here, such as the
    ''' uncertainties, come from the current robot pose.
    ''' </summary>
    Public Function ftnConvertToPose(ByRef tmcLocation As typeMapCoordinate, ByRef sngOrientation As Single) As typeBotPose
        ftnConvertToPose = tbpBotPose
        ftnConvertToPose.Location = tmcLocation
        ftnConvertToPose.Orientation = sngOrientation
    End Function
    ''' <summary>
    ''' Unlike the other overloads, this one starts from a default structure instead of tbpBotPose.
    ''' </summary>
    Public Function ftnConvertToPose(ByRef tmcLocation As typeMapCoordinateP, ByRef sngOrientation As Single) As typeBotPoseP
        ftnConvertToPose.Location = tmcLocation
        ftnConvertToPose.Orientation = sngOrientation
    End Function
    Public Function ftnConvertToPose(ByRef intX As Integer, ByRef intY As Integer, ByRef sngOrientation As Single) As typeBotPose
        ftnConvertToPose = tbpBotPose
        ftnConvertToPose.Location.X = intX
        ftnConvertToPose.Location.Y = intY
        ftnConvertToPose.Orientation = sngOrientation

    End Function
    ''' <summary>
    ''' One step of Bresenham's line algorithm: returns the next cell from the start toward the end.
    ''' Start (0,0) and end (5,2) give dx=5, dy=2 and e2=6; X advances because 6 &gt; -2, Y does not
    ''' because 6 is not below 5, so the result is (1,0). Identical points give back the start.
    ''' </summary>
    Public Function ftnFirstPointOnLine(ByRef tmcStartingPoint As typeMapCoordinate, ByRef tmcEndPoint As typeMapCoordinate) As typeMapCoordinate
        ftnFirstPointOnLine = tmcStartingPoint
        dx = Math.Abs(tmcEndPoint.X - tmcStartingPoint.X)
        dy = Math.Abs(tmcEndPoint.Y - tmcStartingPoint.Y)
        If tmcStartingPoint.X < tmcEndPoint.X Then sx = 1 Else sx = -1
        If tmcStartingPoint.Y < tmcEndPoint.Y Then sy = 1 Else sy = -1
        Err = dx - dy
        e2 = 2 * Err
        If e2 > -dy Then
            Err = Err - dy
            ftnFirstPointOnLine.X = ftnFirstPointOnLine.X + sx
        End If
        If e2 < dx Then
            Err = Err + dx
            ftnFirstPointOnLine.Y = ftnFirstPointOnLine.Y + sy
        End If
    End Function
    ''' <summary>
    ''' Same single Bresenham step with the end point passed as two integers.
    ''' </summary>
    Public Function ftnFirstPointOnLine(ByRef tmcStartingPoint As typeMapCoordinate, ByRef intEndPointX As Integer, ByRef intEndPointY As Integer) As typeMapCoordinate
        ftnFirstPointOnLine = tmcStartingPoint
        dx = Math.Abs(intEndPointX - tmcStartingPoint.X)
        dy = Math.Abs(intEndPointY - tmcStartingPoint.Y)
        If tmcStartingPoint.X < intEndPointX Then sx = 1 Else sx = -1
        If tmcStartingPoint.Y < intEndPointY Then sy = 1 Else sy = -1
        Err = dx - dy
        e2 = 2 * Err
        If e2 > -dy Then
            Err = Err - dy
            ftnFirstPointOnLine.X = ftnFirstPointOnLine.X + sx
        End If
        If e2 < dx Then
            Err = Err + dx
            ftnFirstPointOnLine.Y = ftnFirstPointOnLine.Y + sy
        End If
    End Function
    ''' <summary>
    ''' Same single Bresenham step with both points passed as integers.
    ''' </summary>
    Public Function ftnFirstPointOnLine(ByRef intStartingPointX As Integer, ByRef intStartingPointY As Integer,
                                        ByRef intEndPointX As Integer, ByRef intEndPointY As Integer) As typeMapCoordinate
        ftnFirstPointOnLine.X = intStartingPointX
        ftnFirstPointOnLine.Y = intStartingPointY
        dx = Math.Abs(intEndPointX - intStartingPointX)
        dy = Math.Abs(intEndPointY - intStartingPointY)
        If intStartingPointX < intEndPointX Then sx = 1 Else sx = -1
        If intStartingPointY < intEndPointY Then sy = 1 Else sy = -1
        Err = dx - dy
        e2 = 2 * Err
        If e2 > -dy Then
            Err = Err - dy
            ftnFirstPointOnLine.X = ftnFirstPointOnLine.X + sx
        End If
        If e2 < dx Then
            Err = Err + dx
            ftnFirstPointOnLine.Y = ftnFirstPointOnLine.Y + sy
        End If
    End Function

    ''' <summary>
    ''' Rebuilds every constant derived from robot size, platform flags and beam count, then the
    ''' lookup table and speed, beam-angle and calibration values that depend on them. Any exception
    ''' is only logged, and the steps after the failing one are skipped.
    ''' </summary>
    Public Sub subRecalculateVariables()
        Try
            sngBotRadius_i = sngBotDiameter_i / 2
            intBotRadiusSquared_i2 = sngBotRadius_i * sngBotRadius_i
            intBotRadiusZoom = sngBotRadius_i * sngZoom
            intBotDiameterZoom = sngBotDiameter_i * sngZoom
            sngBotHalfWheelSeparation_i = ftnCmToInches(sngBotWheelSeparation_cm) / 2
            ' The sigma value is chosen in the order boolHeroSelected, boolKinectConnected, then
            ' the rest.
            If boolHeroSelected Then
                sngOneSigma = 6
            ElseIf boolKinectConnected Then
                sngOneSigma = 3
            Else
                sngOneSigma = 4
            End If
            ' Example with boolKinectConnected alone: sigma 3, squared 9, unacceptable error 5.4,
            ' ok 4.32 and low 2.97.
            sngOneSigmaSquared = sngOneSigma * sngOneSigma
            sngOneDotFiveSigma = 1.5 * sngOneSigma
            intOneDotFiveSigmaSquared = sngOneDotFiveSigma * sngOneDotFiveSigma
            If boolURGConnected Then
                sngUnacceptableError = sngOneSigmaSquared * 0.6

            ElseIf boolKinectConnected Then
                sngUnacceptableError = sngOneSigmaSquared * 0.6
            ElseIf boolHeroSelected Then
                sngUnacceptableError = sngOneSigmaSquared * 0.85
            Else
                sngUnacceptableError = sngOneSigmaSquared * 0.6
            End If
            sngOkError = sngUnacceptableError * 0.8
            sngLowError = sngUnacceptableError * 0.55
            ' Thirty percent of the beams count as the minimum valid set; 100 beams give 30.
            intValidBeamMinimum = intNumberOfBeams * 0.3

            ' Each wall threshold is (radius + margin), rounded and squared. Radius 9 with a
            ' scanner flag gives (9+7)^2 = 256 for the largest.
            If boolHeroSelected Then
                intTotallySafeDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 12), 2)
                intSaferDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 8), 2)
                intSafeDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 7), 2)
                intMinDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 6), 2)
            ElseIf boolURGConnected Or boolKinectConnected Then
                intTotallySafeDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 7), 2)
                intSaferDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 6), 2)
                intSafeDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 5), 2)
                intMinDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 4), 2)
            Else
                intTotallySafeDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 9), 2)
                intSaferDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 7), 2)
                intSafeDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 6), 2)
                intMinDistanceFromWallSquared_i2 = Math.Pow(Math.Round(sngBotRadius_i + 6), 2)
            End If
            ' Back to a plain length (256 gives 16), which sizes the table built by
            ' subGenerateSquaredDistanceArray.
            intTotallySafeDistanceFromWall_i = Math.Sqrt(intTotallySafeDistanceFromWallSquared_i2)
            ' Integer division: 160 beams give a step of 4.
            intBeamStep = 640 \ intNumberOfBeams
            ' Must follow the threshold computation, because the table size comes from
            ' intTotallySafeDistanceFromWall_i.
            subGenerateSquaredDistanceArray()
            subRecalculateBotSpeeds()
            subCalculateScanBeamAngles()
            subCalculateScanCalCoefficients()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in subRecalculateVariables" &
            ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a table of x*x + y*y for 0..N-1 on each axis, so cell (3,4) holds 25. ReDim discards
    ''' the previous contents and resizes the table to the current N.
    ''' </summary>
    Public Sub subGenerateSquaredDistanceArray()
        Dim intDistanceX, intDistanceY, intSquaredDistanceX As Integer
        ReDim intSquareDistanceArray_i2(intTotallySafeDistanceFromWall_i - 1, intTotallySafeDistanceFromWall_i - 1)
        For intDistanceX = 0 To intTotallySafeDistanceFromWall_i - 1
            intSquaredDistanceX = intDistanceX * intDistanceX
            For intDistanceY = 0 To intTotallySafeDistanceFromWall_i - 1
                intSquareDistanceArray_i2(intDistanceX, intDistanceY) = intSquaredDistanceX + intDistanceY * intDistanceY
            Next
        Next

    End Sub
    ''' <summary>
    ''' Time to reach cruising speed is v/a, and the distance covered in that time is a*t*t/2,
    ''' converted from cm to inches. Example: 30 cm/s and 15 cm/s2 give 2 s and 30 cm, about 11.8
    ''' in. The angular values are the same in degrees.
    ''' </summary>
    Public Sub subRecalculateBotSpeeds()
        Try
            sngBotLinearAccelerationTime_s = sngBotLinearVelocity_cmps / sngBotLinearAcceleration_cmps2 'seconds
            sngBotLinearAccelerationDistance_i = sngBotLinearAcceleration_cmps2 * sngBotLinearAccelerationTime_s * sngBotLinearAccelerationTime_s / 2 * 0.3937 'inches
            sngBotAngularAccelerationTime_s = sngBotAngularVelocity_dps / sngBotAngularAcceleration_dps2 'seconds
            sngBotAngularAccelerationDistance_d = sngBotAngularAcceleration_dps2 * sngBotAngularAccelerationTime_s * sngBotAngularAccelerationTime_s / 2

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subRecalculateBotSpeeds :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing for boolVectorSelected or simulated movement. Otherwise, when the turn is small
    ''' enough, it walks up to 8 path cells toward the target, finds the closest wall approach, and
    ''' scales the linear velocity and acceleration down from their maximums.
    ''' </summary>
    Public Sub subAdjustBotSpeed(ByRef tmcStartingLocation As typeMapCoordinate, ByRef tmcTarget As typeMapCoordinate)

        'Slows the bot down as it gets closer to walls so that the bot arrives with plenty of time to stop before hitting a wall.
        Dim sngSpeedFactor, sngTurnAngle As Single

        Dim tmcPathLocation As typeMapCoordinate
        Dim intPropSteps As Integer
        Dim intMinDistFromWallSquared_i2 As Integer
        If boolVectorSelected Or boolSimulatedMovement Then Exit Sub
        sngTurnAngle = ftnTurnAngle(tbpBotPose, tmcTarget)
        ' The test is signed, so any negative turn passes and only left turns of 125 degrees or
        ' more skip the scan.
        If sngTurnAngle < 125 Then
            intPropSteps = 0
            tmcPathLocation = tmcStartingLocation
            ' The minimum starts capped at the squared safe distance, so open space never yields a
            ' factor above 1.
            intMinDistFromWallSquared_i2 = Math.Min(intSafeDistanceFromWallSquared_i2, intDistanceFromWallSquaredArray_i2(intBestParticle, tmcPathLocation.X, tmcPathLocation.Y))
            ' Each step moves to the lowest-valued neighbour cell from ftnLowestValueNeighbor; the
            ' walk stops at the target, on shutdown or after 8 steps.
            Do While Not ((tmcPathLocation.X = tmcTarget.X) And (tmcPathLocation.Y = tmcTarget.Y)) And
                                        Not boolShutDown And
                                        intPropSteps < 8
                intPropSteps = intPropSteps + 1
                tmcPathLocation = ftnLowestValueNeighbor(tmcPathLocation)
                intMinDistFromWallSquared_i2 = Math.Min(intMinDistFromWallSquared_i2, intDistanceFromWallSquaredArray_i2(intBestParticle,
                                                                                                             tmcPathLocation.X,
                                                                                                             tmcPathLocation.Y))
            Loop
            ' Ratio clamped to 0.7..1, then squared. A minimum of 144 against 225 gives 0.64,
            ' raised to 0.7, so the factor is 0.49; the speed never drops below 49% of the
            ' maximum.
            sngSpeedFactor = Math.Pow(Math.Min(Math.Max(0.7,
            (intMinDistFromWallSquared_i2 / intSafeDistanceFromWallSquared_i2)), 1), 2)
            sngBotLinearVelocity_cmps = sngSpeedFactor * sngBotLinearVelocityMax_cmps
            sngBotLinearAcceleration_cmps2 = sngSpeedFactor * sngBotLinearAccelerationMax_cmps2
            sngBotLinearAccelerationTime_s = sngBotLinearVelocityMax_cmps / sngBotLinearAcceleration_cmps2 'seconds
            sngBotLinearAccelerationDistance_i = sngBotLinearAccelerationMax_cmps2 * sngBotLinearAccelerationTime_s * sngBotLinearAccelerationTime_s / 2 * 0.3937 'inches
        End If
        ' Recomputes the acceleration times and distances from the velocities and accelerations
        ' now in effect, whether or not scaling took place.
        subRecalculateBotSpeeds()

    End Sub
    ''' <summary>
    ''' Blocks the calling thread while boolPause is set, polling every 250 ms through subWait_ms,
    ''' which keeps the UI pumping. A stop or shutdown ends the wait early.
    ''' </summary>
    Public Sub subCheckForPause()
        Try
            If boolPause Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " PAUSE mode ")
            End If
            Do While boolPause And Not boolStop And Not boolShutDown
                strStatusDriving = " PAUSED"
                subWait_ms(250)
            Loop
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCheckForPause :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Straight-line distance between the poses, made negative when the needed turn exceeds 145
    ''' degrees either way, i.e. the target lies mostly behind. A target straight behind at 20 gives
    ''' -20. Equal locations give 0.
    ''' </summary>
    Function ftnDistanceCommanded_i(ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose) As Single
        Dim sngDistance As Single
        Dim sngTurnAngle180 As Single
        Dim sngTurnAngle As Single
        Dim intDeltaX As Integer
        Dim intDeltaY As Integer

        intDeltaX = tbpStartingPose.Location.X - tbpTargetPose.Location.X
        intDeltaY = tbpStartingPose.Location.Y - tbpTargetPose.Location.Y
        sngDistance = Math.Sqrt((intDeltaX * intDeltaX + intDeltaY * intDeltaY))
        If (tbpStartingPose.Location.X = tbpTargetPose.Location.X) And (tbpStartingPose.Location.Y = tbpTargetPose.Location.Y) Then
            sngTurnAngle = tbpTargetPose.Orientation - tbpStartingPose.Orientation
            sngTurnAngle180 = ftnConvertTo180(sngTurnAngle)
        Else
            sngTurnAngle = ftnP1ToP2Angle(tbpStartingPose.Location, tbpTargetPose.Location) - tbpStartingPose.Orientation
            sngTurnAngle180 = ftnConvertTo180(sngTurnAngle)
        End If

        If Math.Abs(sngTurnAngle180) > 145 Then
            sngDistance = -sngDistance
        End If
        ftnDistanceCommanded_i = sngDistance
    End Function
    ''' <summary>
    ''' Writes the shared move record under boolSetMoveInfoBusy. It waits up to 2 s in 15 ms sleeps;
    ''' on timeout it logs and writes anyway.
    ''' </summary>
    Public Function ftnSetMoveInfo(ByRef tomTypeOfMove As TypeOfMove, ByRef tbpStartingPose As typeBotPose, ByRef tbpTargetPose As typeBotPose, ByRef boolNewMove As Boolean) As Boolean
        Dim dtmTimeOut As DateTime
        Try
            dtmTimeOut = Now.AddMilliseconds(2000)
            Do While boolSetMoveInfoBusy And (Now < dtmTimeOut) And Not boolShutDown
                Thread.Sleep(15)
            Loop
            If Now >= dtmTimeOut Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ********************  ftnSetMoveInfo: ERROR ERROR ERROR - Timeout")
            End If
            boolSetMoveInfoBusy = True
            ' The previous record is only snapshotted when the robot is not already moving, so a
            ' chain of corrections keeps the record from before the motion began. The send time
            ' set here restarts ftnElapsedTimeS.
            If boolNewMove Then
                If Not tmiMoveInfo.boolBotIsMoving Then
                    tmiMoveInfoPrevious = tmiMoveInfo
                End If
                tmiMoveInfo.boolMoveCommandInProgress = True
                tmiMoveInfo.timeMoveCommandSent = Now
            Else
                tmiMoveInfo.boolMoveCommandInProgress = False
            End If
            tmiMoveInfo.tbpStartingPose = tbpStartingPose
            tmiMoveInfo.tbpTargetPose = tbpTargetPose
            tmiMoveInfo.tomTypeOfMove = tomTypeOfMove
            ' With Option Strict Off, the move type converts to Boolean (non-zero is True). The
            ' flag is therefore set when a non-zero move arrives while the robot is already
            ' moving.
            tmiMoveInfo.boolCourseCorrection = (tmiMoveInfo.boolBotIsMoving) And tomTypeOfMove
            ' Moving only when the move type is non-zero and is not NONE.
            tmiMoveInfo.boolBotIsMoving = (tomTypeOfMove) And (tomTypeOfMove <> TypeOfMove.NONE)
            ' A moving command makes the starting pose the current robot pose.
            If tmiMoveInfo.boolBotIsMoving Then tbpBotPose = tbpStartingPose
            If boolSlamMode And boolNewMove Then subUpdateStartPose()
            boolSetMoveInfoBusy = False
        Catch ex As Exception
            ' Clears the busy flag and the in-progress flag so that an exception cannot leave
            ' readers waiting out their timeout.
            boolSetMoveInfoBusy = False
            tmiMoveInfo.boolMoveCommandInProgress = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnSetMoveInfo :  " & ex.ToString)
        End Try


    End Function

    ''' <summary>
    ''' Returns a copy of the move record, waiting up to 2 s for a writer. On timeout it takes the
    ''' copy anyway and clears boolSetMoveInfoBusy so that later callers are not blocked.
    ''' </summary>
    Public Function ftnGetMoveInfo() As typeMoveInfo
        Dim dtmTimeOut As DateTime

        dtmTimeOut = Now.AddMilliseconds(2000)
        Do While boolSetMoveInfoBusy And (Now < dtmTimeOut) And Not boolShutDown
            Thread.Sleep(15)
        Loop
        ftnGetMoveInfo = tmiMoveInfo
        If Now >= dtmTimeOut Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ********************  ftnGetMoveInfo: ERROR ERROR ERROR - Timeout")
            boolSetMoveInfoBusy = False
        End If
    End Function
    ''' <summary>
    ''' Writes every field of the shared move record to the debug log, one line each.
    ''' </summary>
    Public Sub subDebugTmi()
        Try
            frmDebug.subWriteLogs(" subDebugTmi: tomTypeOfMove = " & tmiMoveInfo.tomTypeOfMove.ToString)
            frmDebug.subWriteLogs(" subDebugTmi: boolBotIsMoving = " & tmiMoveInfo.boolBotIsMoving.ToString)
            frmDebug.subWriteLogs(" subDebugTmi: boolMoveCommandInProgress = " & tmiMoveInfo.boolMoveCommandInProgress.ToString)
            frmDebug.subWriteLogs(" subDebugTmi: boolCourseCorrection = " & tmiMoveInfo.boolCourseCorrection.ToString)
            frmDebug.subWriteLogs(" subDebugTmi: timeMoveCommandSent = " & tmiMoveInfo.timeMoveCommandSent.ToString)
            frmDebug.subWriteShortPose("subDebugTmi: tbpStartingPose  ", tmiMoveInfo.tbpStartingPose)
            frmDebug.subWriteShortPose("subDebugTmi: tbpTargetPose  ", tmiMoveInfo.tbpTargetPose)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subDebugTmi :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Waits in 15 ms sleeps while pumping Windows Forms messages, so the UI stays responsive. The
    ''' actual wait can overrun by up to about one slice, and a shutdown ends it early.
    ''' </summary>
    Public Sub subWait_ms(ByRef intMillseconds As Integer)
        Dim dtmTimeOut As DateTime
        Try
            dtmTimeOut = Now.AddMilliseconds(intMillseconds)
            Do
                Thread.Sleep(15)
                System.Windows.Forms.Application.DoEvents()
            Loop Until (Now > dtmTimeOut) Or (boolShutDown)
            dtmTimeOut = Nothing
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subWait_ms :  " & ex.ToString)
            ' With boolVectorSelected, an exception while waiting marks the robot as disconnected.
            If boolVectorSelected Then
                boolBotConnected = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The laptop's charge, 0 to 1, from SystemInformation.PowerStatus; where the platform has none (Mono),
    ''' as Windows answers for a computer without a battery: full.
    ''' </summary>
    Public Function ftnLaptopBatteryLifePercent() As Single
        ' Only NotImplementedException is caught; any other exception reaches the caller.
        Try
            Return SystemInformation.PowerStatus.BatteryLifePercent
        Catch ex As NotImplementedException
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' The laptop's charge status, from SystemInformation.PowerStatus; where the platform has none,
    ''' no system battery (so not charging).
    ''' </summary>
    Public Function ftnLaptopBatteryChargeStatus() As BatteryChargeStatus
        Try
            Return SystemInformation.PowerStatus.BatteryChargeStatus
        Catch ex As NotImplementedException
            Return BatteryChargeStatus.NoSystemBattery
        End Try
    End Function

    ''' <summary>
    ''' Seconds since the last move command was sent. It reads 0 while a command is in progress or
    ''' if the clock reads earlier than the send time. Most log lines in this module start with it.
    ''' </summary>
    Public Function ftnElapsedTimeS() As Single
        ftnElapsedTimeS = Now.Subtract(tmiMoveInfo.timeMoveCommandSent).TotalSeconds   'seconds since last move
        If (ftnElapsedTimeS < 0) Or tmiMoveInfo.boolMoveCommandInProgress Then
            ftnElapsedTimeS = 0
        End If
    End Function

    ''' <summary>
    ''' Offset from the image centre, scaled to degrees by FOV/width; positive is left of centre.
    ''' Width 640, FOV 60 and pixel 480 give (320-480)/640*60 = -15.
    ''' </summary>
    Public Function ftnCameraAngleX_degrees(ByRef tirObject As typeImageRecognized) As Single
        Try
            ftnCameraAngleX_degrees = (ticCameraResolution.X \ 2 - tirObject.intPixelX) / ticCameraResolution.X * (sngCameraFOV)
        Catch ex As Exception
            ftnCameraAngleX_degrees = 0
            frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in ftnCameraAngleX_degrees :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Vertical offset from the image centre, scaled by the same FOV/ticCameraResolution.X factor
    ''' as the horizontal angle.
    ''' </summary>
    Public Function ftnCameraAngleY_degrees(ByRef tirObject As typeImageRecognized) As Single
        Try
            ftnCameraAngleY_degrees = (ticCameraResolution.Y \ 2 - tirObject.intPixelY) / ticCameraResolution.X * (sngCameraFOV)
        Catch ex As Exception
            ftnCameraAngleY_degrees = 0
            frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in ftnCameraAngleY_degrees :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Same scaling as ftnCameraAngleX_degrees, but half the width is taken in Double, so an odd
    ''' width of 641 uses a centre of 320.5 instead of 320.
    ''' </summary>
    Public Function ftnPixelX_ToDegrees(ByRef intPixelX As Integer) As Single    'Returns offset angle in degree to left (CW) from center of image
        Try
            ftnPixelX_ToDegrees = -(intPixelX - CDbl(ticCameraResolution.X) / 2) / ticCameraResolution.X * sngCameraFOV
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnPixelX_ToDegrees :  " & ex.ToString)
            ftnPixelX_ToDegrees = 0
        End Try

    End Function

    ''' <summary>
    ''' Waits up to 1 s for boolMapLocked to clear, then sets it and locks the whole bitmap for
    ''' read/write in its own pixel format. The caller must hand the returned BitmapData to
    ''' subUnLockMap.
    ''' </summary>
    Public Function ftnLockMap() As BitmapData
        Dim dtmTimeOut As DateTime
        Dim rectCover As Rectangle
        rectCover = New Rectangle(0, 0, intMapWidth, intMapHeight) 'Create the rectanle size of the image to be covered
        dtmTimeOut = Now.AddMilliseconds(1000)
        Do While boolMapLocked And (Now < dtmTimeOut) And Not boolShutDown
            Thread.Sleep(15)
            If boolShutDown Then Exit Do
        Loop
        ' After a timeout the lock is still taken, so the previous holder and this caller may both
        ' hold the flag.
        If Now >= dtmTimeOut Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLockMap :  " & " timeOut")
        End If
        boolMapLocked = True
        ftnLockMap = bmpMap.LockBits(rectCover, ImageLockMode.ReadWrite, bmpMap.PixelFormat)
    End Function


    ''' <summary>
    ''' Waits up to 1 s for the flag to show a lock, then unlocks the bitmap with the given data and
    ''' clears boolMapLocked.
    ''' </summary>
    Public Sub subUnLockMap(ByRef bmdMapData As BitmapData)
        Dim dtmTimeOut As DateTime
        dtmTimeOut = Now.AddMilliseconds(1000)
        Do While Not boolMapLocked And (Now < dtmTimeOut) And Not boolShutDown
            Thread.Sleep(15)
            If boolShutDown Then Exit Do
        Loop
        If Now >= dtmTimeOut Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "boolMapLocked :  " & " timeOut")
        End If
        bmpMap.UnlockBits(bmdMapData)
        boolMapLocked = False
    End Sub

    ''' <summary>
    ''' Plays or speaks a command string, one at a time under boolSpeakBusy with a 6 s wait. Exact
    ''' "play phrase &lt;name&gt;" commands map to system sound files. With boolVectorSelected on a
    ''' connected, non-simulated robot, any other command goes to ftnVectorCommand. Otherwise the
    ''' prefix and apostrophes are stripped and the text is spoken.
    ''' </summary>
    Public Sub subSpeak(ByVal strCommand As String)
        Dim dtmTimeOut As DateTime
        Dim strSoundFile As String
        Try
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subSpeak :  " & strCommand)
            dtmTimeOut = Now.AddSeconds(6)
            Do While boolSpeakBusy And Now < dtmTimeOut And Not boolShutDown
                subWait_ms(15)
            Loop
            boolSpeakBusy = True
            ' When muted or shutting down nothing is played, but the busy flag is still set and
            ' then cleared.
            If Not boolMute And Not boolShutDown Then

                If strCommand = "play phrase Beep" Then
                    Beep()
                ElseIf strCommand = "play phrase fail" Then
                    strSoundFile = "C:\Windows\Media\Windows Hardware Fail.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase tada" Then
                    strSoundFile = "C:\Windows\Media\tada.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase prompt" Then
                    strSoundFile = "C:\Windows\Media\Windows Ding.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase alert" Then
                    strSoundFile = "C:\Windows\Media\Windows Hardware Fail.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase notify" Then
                    strSoundFile = "C:\Windows\Media\Windows Notify.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase error" Then
                    strSoundFile = "C:\Windows\Media\Windows Critical Stop.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase click" Then
                    strSoundFile = "C:\Windows\Media\Windows Recycle.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase doh" Then
                    strSoundFile = "doh.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase tick" Then
                    strSoundFile = "C:\Windows\Media\Windows Menu Command.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase pop" Then
                    strSoundFile = "C:\Windows\Media\Windows Pop-up Blocked.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase bar" Then
                    strSoundFile = "C:\Windows\Media\Windows Information Bar.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf strCommand = "play phrase default" Then
                    strSoundFile = "C:\Windows\Media\Windows Default.wav"
                    subPlaySoundFile(strSoundFile)
                ElseIf boolVectorSelected And boolBotConnected And Not boolSimulatedMovement Then
                    ftnVectorCommand(strCommand)
                ElseIf InStr(strCommand, "phraseA") Then
                    Dim synth000 As New SpeechSynthesizer
                    strCommand = strCommand.Replace("play phraseA", "")
                    strCommand = strCommand.Replace(Chr(39), "")
                    synth000.SpeakAsync(strCommand)
                Else
                    ' Synchronous speech: the call blocks until the text is spoken, with
                    ' boolSpeakBusy held throughout. "play phrase 'ERROR. No scanner is
                    ' connected'" is spoken as " ERROR. No scanner is connected".
                    Using synth As New SpeechSynthesizer
                        strCommand = strCommand.Replace("play phrase", "")
                        strCommand = strCommand.Replace(Chr(39), "")
                        synth.Speak(strCommand)
                    End Using
                End If

            End If
            boolSpeakBusy = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subSpeak :  " & ex.ToString)
            boolSpeakBusy = False
        End Try
    End Sub
    ''' <summary>
    ''' Plays a sound file in the background, so this returns at once; a missing file (Dir returns
    ''' "") gives a beep instead. "doh.wav" is resolved against the current directory.
    ''' </summary>
    Private Sub subPlaySoundFile(ByRef strSoundFile As String)
        Try
            If Dir(strSoundFile, FileAttribute.Normal) <> "" Then
                If Dir(strSoundFile, FileAttribute.Normal) <> "" Then
                    My.Computer.Audio.Play(strSoundFile, AudioPlayMode.Background)
                End If
            Else
                Beep()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subPlaySoundFile :  " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' When no scanner flag is set and neither boolHeroSelected nor boolVectorSelected is, it tries
    ''' the first scanner initialiser and then the second only if the first did not connect. It then
    ''' starts the RCC program, or stops the robot with a spoken error when no scanner is available.
    ''' </summary>
    Public Function ftnStartScannerAndRcc() As Boolean
        ftnStartScannerAndRcc = False
        Try
            If Not (boolURGConnected Or boolKinectConnected) And Not boolHeroSelected And Not boolVectorSelected Then
                ftnKinectInitializeTop()
                If Not boolKinectConnected Then
                    ftnURGInitializeTop()
                End If
            End If
            ' Simulated movement and the two robot-type flags count as not needing a scanner.
            If Not (boolURGConnected Or boolKinectConnected) And Not boolSimulatedMovement And Not boolHeroSelected And Not boolVectorSelected Then
                boolStop = True
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "================ ftnStartScannerAndRcc FAILED - no Scanner is connected ")
                subSpeak("play phrase 'ERROR. No scanner is connected'")
            ElseIf Not boolStop And Not boolShutDown Then
                boolEnableRcc = True
                ftnStartScannerAndRcc = ftnStartRcc()
            Else
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnStartScannerAndRcc:  boolStop = " & boolStop & ",  boolShutDown = " & boolShutDown)
            End If

        Catch ex As Exception
            ftnStartScannerAndRcc = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnStartScannerAndRcc :  " & ex.ToString)
        End Try
    End Function

    Public Delegate Function DelegateStartRcc() As Boolean
    ''' <summary>
    ''' Returns True when the RCC program is taken as running and stores that result in
    ''' booRccConnected.
    ''' </summary>
    Public Function ftnStartRcc() As Boolean
        Dim boolInvoke As Boolean = False
        If boolInvoke And frmTorreRioTop.frmMain.InvokeRequired Then
            ftnStartRcc = Dir("C:\Program Files (x86)\ER1\er1.exe", FileAttribute.Normal) <> "" Or
                Dir("C:\Program Files\ER1\er1.exe", FileAttribute.Normal) <> "" Or
                Dir(".\ER1\er1.exe", FileAttribute.Normal) <> ""
            Dim d As New DelegateStartRcc(AddressOf ftnStartRcc)
            frmTorreRioTop.frmMain.Invoke(d, New Object() {})
        Else
            ftnStartRcc = False
            ' With boolEnableRcc clear the result stays False.
            If boolEnableRcc Then
                Dim oneProc() As Process
                oneProc = Process.GetProcessesByName("er1")
                ' An existing connection flag or a running process with the executable's name
                ' counts as started, and no second copy is launched.
                If booRccConnected Or oneProc.Length <> 0 Then
                    ftnStartRcc = True
                ElseIf Dir("C:\Program Files (x86)\ER1\er1.exe", FileAttribute.Normal) <> "" Then
                    Using rccProcess As New Process()
                        Dim rccStartInfo As New ProcessStartInfo
                        rccStartInfo.FileName = "C:\Program Files (x86)\ER1\er1.exe"
                        If boolEnableVideo Then rccStartInfo.WindowStyle = ProcessWindowStyle.Minimized
                        rccStartInfo.Arguments = ""
                        Process.Start(rccStartInfo)
                    End Using
                    ftnStartRcc = True

                ElseIf Dir("C:\Program Files\ER1\er1.exe", FileAttribute.Normal) <> "" Then
                    Using rccProcess As New Process()
                        Dim rccStartInfo As New ProcessStartInfo
                        rccStartInfo.FileName = "C:\Program Files\ER1\er1.exe"
                        rccStartInfo.Arguments = ""
                        Process.Start(rccStartInfo)
                    End Using
                    ftnStartRcc = True
                ElseIf Dir(".\ER1\er1.exe", FileAttribute.Normal) <> "" Then
                    Using rccProcess As New Process()
                        Dim rccStartInfo As New ProcessStartInfo
                        rccStartInfo.FileName = ".\ER1\er1.exe"
                        rccStartInfo.Arguments = ""
                        Process.Start(rccStartInfo)
                    End Using
                    ftnStartRcc = True
                Else
                    subSpeak("play phrase 'Error.  Program R C C not found'")
                End If
            End If
            ' Records the outcome so that later calls skip the launch.
            booRccConnected = ftnStartRcc
        End If
    End Function
    ''' <summary>
    ''' Asks frmArm to aim the camera at a 3-D point by posting target angles and raising
    ''' boolMoveToNewAnglesAPI. It then waits up to 10 s for that flag to be cleared elsewhere; a
    ''' timeout or a disabled arm gives a spoken alert.
    ''' </summary>
    Public Sub subMoveArmToAimAtCoordinates(ByRef tpcAimCoordinates As frmArm.typePointCoordinate)
        Dim dtmTimeout As DateTime
        If frmArm.boolEnableArm Then
            frmArm.taaNewArmAnglesAPI = frmArm.ftnAnglesToAimCameraAtPoint(tpcAimCoordinates)
            ' The angles must be written before the flag is raised, because the flag is the signal
            ' that they are ready.
            frmArm.boolMoveToNewAnglesAPI = True
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveArmToAimAtCoordinates :  " & "Aim at (XYZ) " & tpcAimCoordinates.X.ToString & ", " & tpcAimCoordinates.Y.ToString & ", " & tpcAimCoordinates.Z.ToString)
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveArmToAimAtCoordinates :  " & "  Move to new angles (shoulder,elbow,gripper) " & frmArm.taaNewArmAnglesAPI.sngShoulder & ", " & frmArm.taaNewArmAnglesAPI.sngElbow & ", " & frmArm.taaNewArmAnglesAPI.sngGripperOpening)
            dtmTimeout = Now.AddMilliseconds(10000)
            Do While frmArm.boolMoveToNewAnglesAPI And (Now < dtmTimeout) And Not boolShutDown
                subWait_ms(15)
            Loop
            If Now >= dtmTimeout Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveArmToAimAtCoordinates :  " & "ERROR - boolMoveToNewAnglesAPI timeout")
                subSpeak("play phrase alert")
                Exit Sub
            End If
        Else
            subSpeak("play phrase alert")
        End If
    End Sub


    ''' <summary>
    ''' Same handshake as subMoveArmToAimAtCoordinates, with the joint angles supplied directly.
    ''' </summary>
    Public Sub subMoveArmToAngles(ByRef taaNewAngles As frmArm.typeArmAngles)
        Dim dtmTimeout As DateTime
        If frmArm.boolEnableArm Then
            frmArm.taaNewArmAnglesAPI = taaNewAngles
            frmArm.boolMoveToNewAnglesAPI = True
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveArmToAngles :  " & "  Move to new angles (shoulder,elbow,gripper) " & frmArm.taaNewArmAnglesAPI.sngShoulder & ", " & frmArm.taaNewArmAnglesAPI.sngElbow & ", " & frmArm.taaNewArmAnglesAPI.sngGripperOpening)
            dtmTimeout = Now.AddMilliseconds(10000)
            Do While frmArm.boolMoveToNewAnglesAPI And (Now < dtmTimeout) And Not boolShutDown
                subWait_ms(15)
            Loop
            If Now >= dtmTimeout Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subMoveArmToAngles :  " & "ERROR - boolMoveToNewAnglesAPI timeout")
                subSpeak("play phrase alert")
                Exit Sub
            End If
        Else
            subSpeak("play phrase alert")
        End If

    End Sub

    ''' <summary>
    ''' Picks the 10 highest confidences from elements 0..9 by repeated maximum search; ties go to
    ''' the lower index. The input must hold at least 10 elements. The caller's array is modified:
    ''' each picked entry's confidence ends as 0 there.
    ''' </summary>
    Public Function ftnSortVC(ByRef tvcObjects() As typeVisualClassifier) As typeVisualClassifier()
        Dim intMaxID As Integer
        Dim i, j As Integer
        ' Declared with upper bound 10, so the result has 11 elements and the last keeps default
        ' values.
        Dim arrReturnObjects(10) As typeVisualClassifier
        For i = 0 To 9
            intMaxID = 0
            For j = 1 To 9
                If tvcObjects(j).dblConfidence > tvcObjects(intMaxID).dblConfidence Then
                    intMaxID = j
                End If
            Next j
            arrReturnObjects(i) = tvcObjects(intMaxID)
            ' Zeroing the picked entry lets the next pass find the next largest; once all
            ' remaining confidences are 0, index 0 is picked again.
            tvcObjects(intMaxID).dblConfidence = 0
        Next
        Return arrReturnObjects
    End Function

    ''' <summary>
    ''' Looks at scan vectors 80 to 192 for the longest range. When that reaches
    ''' intMinSearchDistance_i it turns 90 degrees and adds 1 to the search counter; otherwise it
    ''' turns 180 and adds 2. It then relocalises from the new orientation.
    ''' </summary>
    Public Sub subTurnForVisualSearch(ByRef intSearchCounter As Integer, ByRef intMinSearchDistance_i As Integer)
        Dim sngMaxRange_i As Single = 0
        Dim sngSearchTurnAngle As Single
        For intScanVectorNo As Integer = 80 To 192
            If trvScanVectors(intScanVectorNo).sngRange_i > sngMaxRange_i Then
                sngMaxRange_i = trvScanVectors(intScanVectorNo).sngRange_i
            End If
        Next
        If sngMaxRange_i >= intMinSearchDistance_i Then
            sngSearchTurnAngle = 90
            intSearchCounter = intSearchCounter + 1
        Else
            sngSearchTurnAngle = 180
            intSearchCounter = intSearchCounter + 2
        End If
        ' The turn result becomes tbpBotPose, which ftnLocalizeTop then refines for
        ' intBestParticle.
        tbpBotPose = ftnBotTurnToOrientation(tbpBotPose, ftnConvertTo360(tbpBotPose.Orientation + sngSearchTurnAngle))
        tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, False)
    End Sub
    ''' <summary>
    ''' Copies the current modes, arm enable and speeds into the single snapshot kept in this
    ''' module.
    ''' </summary>
    Public Sub subSaveModesAndSpeeds()
        boolEnableVideoTemp = boolEnableVideo
        boolEnableArmTemp = frmArm.boolEnableArm
        boolFollowModeTemp = boolFollowMode
        boolDetectObjectModeTemp = boolDetectObjectMode
        boolGuardModeTemp = boolGuardMode
        boolSlamModeTemp = boolSlamMode
        boolDockModeTemp = boolDockMode
        boolEnableFaceRecognitionTemp = boolEnableFaceRecognition
        boolTiltDetectEnableTemp = boolTiltDetectEnable
        sngBotAngularVelocityTemp = sngBotAngularVelocity_dps
        sngBotAngularAccelerationTemp = sngBotAngularAcceleration_dps2
        sngBotLinearVelocityTemp = sngBotLinearVelocity_cmps
        sngBotLinearAccelerationTemp = sngBotLinearAcceleration_cmps2
        boolDrivingToDestinationTemp = boolDrivingToDestination
    End Sub

    ''' <summary>
    ''' Writes the snapshot back, shuts video down when it ends up disabled, and recomputes the
    ''' derived variables so that the speed-based values match the restored speeds.
    ''' </summary>
    Public Sub subRestoreModesAndSpeeds()
        boolEnableVideo = boolEnableVideoTemp
        frmArm.boolEnableArm = boolEnableArmTemp
        boolFollowMode = boolFollowModeTemp
        boolDetectObjectMode = boolDetectObjectModeTemp
        boolGuardMode = boolGuardModeTemp
        boolSlamMode = boolSlamModeTemp
        boolDockMode = boolDockModeTemp
        boolEnableFaceRecognition = boolEnableFaceRecognitionTemp
        boolTiltDetectEnable = boolTiltDetectEnableTemp
        sngBotAngularVelocity_dps = sngBotAngularVelocityTemp
        sngBotAngularAcceleration_dps2 = sngBotAngularAccelerationTemp
        sngBotLinearVelocity_cmps = sngBotLinearVelocityTemp
        sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationTemp
        boolDrivingToDestination = boolDrivingToDestinationTemp

        If Not boolEnableVideo Then
            frmVideo.subVideoExit()
        End If
        subRecalculateVariables()


    End Sub

    Public Delegate Sub DelegateOpenMap(ByRef strFileName As String)
    ''' <summary>
    ''' Loads a map image as the working bitmap and rebuilds everything sized from it. Calls from
    ''' other threads are re-posted to the main form with BeginInvoke, so they return before the map
    ''' is loaded.
    ''' </summary>
    Public Sub subOpenMap(ByRef strFileName As String)
        Try
            If frmTorrerioTop.frmMain.InvokeRequired Then
                Dim d As New DelegateOpenMap(AddressOf subOpenMap)
                frmTorrerioTop.frmMain.BeginInvoke(d, New Object() {strFileName})

            Else
                bmpMap.Dispose()
                ' The image is copied into a new Bitmap and the loaded Image is disposed, so the
                ' working map does not keep a hold on the file.
                Using imgFromFile As Image = Image.FromFile(strFileName)
                    bmpMap = New Bitmap(imgFromFile)
                End Using
                ' The dimensions must be set before resizing and before the recalculation and
                ' array conversion below, which read them.
                intMapHeight = bmpMap.Height
                intMapWidth = bmpMap.Width
                frmTorrerioTop.frmMain.subResizeMap()
                If frmTorrerioTop.frmMain.myMap.Image IsNot Nothing Then
                    frmTorrerioTop.frmMain.myMap.Image.Dispose()
                End If
                ' The display gets its own clone, so drawing on the picture box and locking bmpMap
                ' work on separate bitmaps.
                frmTorrerioTop.frmMain.myMap.Image = CType(bmpMap.Clone, Image)
                subRecalculateVariables()
                subConvertMapToArrays(intBestParticle)
                ' Particles are reinitialised around the current robot pose on the new map.
                subInitParticles(tbpBotPose)
                strMapFileName = strFileName
                frmTorrerioTop.frmMain.Refresh()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subOpenMap :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Awaits an object analysis of an image, sorts the results by confidence and either announces
    ''' what was seen ("*") or moves the first match for a named object above 0.5 confidence into
    ''' slot 0. It returns the sorted array; after an exception it logs and the task completes with
    ''' Nothing.
    ''' </summary>
    Public Async Function ftnProcessObjectsSeen(ByVal strFileName As String, ByVal strObjectToSearchFor As String) As Task(Of typeVisualClassifier())
        Try
            Dim ojbVCObjects() As typeVisualClassifier


            ojbVCObjects = Await ftnMakeObjectsAnalysisRequest(strFileName)
            If Not ojbVCObjects.Count = 0 Then
                ojbVCObjects = ftnSortVC(ojbVCObjects)
                If strObjectToSearchFor = "*" Then
                    If ojbVCObjects(0).dblConfidence > 0.5 And ojbVCObjects(0).strName <> "" Then
                        subSpeak("play phrase I see a " & ojbVCObjects(0).strName)
                    Else
                        subSpeak("play phrase  I did not recognize anything here")
                    End If
                    ' After the first object, up to four more are announced (indices 1 to 4) while
                    ' their confidence stays above 0.5.
                    Dim i As Integer = 1
                    Do While ojbVCObjects(i).dblConfidence > 0.5 And ojbVCObjects(0).strName <> "" And i < 5
                        subSpeak("play phrase and a " & ojbVCObjects(i).strName)
                        i = i + 1
                    Loop
                Else
                    ' When no entry matches, slot 0 keeps the highest-confidence object, so
                    ' callers must check its name themselves.
                    For i As Integer = 0 To 9
                        If ojbVCObjects(i).strName = strObjectToSearchFor And ojbVCObjects(i).dblConfidence > 0.5 Then
                            ojbVCObjects(0) = ojbVCObjects(i)
                            Exit For
                        End If
                    Next
                End If
            Else
                frmDebug.subWriteLogs(" ftnProcessObjectsSeen : No Objects Found ")
                If strObjectToSearchFor = "*" Then
                    subSpeak("play phrase  I did not recognize anything here")
                End If
            End If


            Return ojbVCObjects

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnProcessObjectsSeen :  " & ex.ToString)
        End Try

    End Function




End Module
