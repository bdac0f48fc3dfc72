Module modLocalizeChecks


    ''' <summary>
    ''' Returns the candidate only when every test passes, and then sets boolValidPose True.
    ''' Otherwise it returns the reference pose with boolValidPose False. A caller that passes
    ''' boolValidPose False gets the reference pose back without any test being run.
    ''' </summary>
    Function ftnValidatePose(ByRef tbpCandidatePose As typeBotPose, ByRef tbpReferencePose As typeBotPose, ByRef intParticleNumber As Integer, ByRef boolValidPose As Boolean) As typeBotPose

        ' Assigned first so that every early Exit Function yields the reference pose.
        ftnValidatePose = tbpReferencePose  'return the original pose 

        With tbpCandidatePose
            If boolValidPose = False Then Exit Function  'this case commonly arises
            ' Bounds are checked before the distance array is indexed by X and Y, so an off-map
            ' candidate never reaches that lookup.
            If .Location.Y < 0 Or .Location.Y >= intMapHeight Or .Location.X < 0 Or .Location.X >= intMapWidth Then   'the map has a border so this should never happen 
                boolValidPose = False
                Exit Function
            End If

            'test to see if the bot collides (has an obstruction within a radius equal to the bot)
            'this test prevents constraining the localization test to have walls on the left and rear (arbitrary) of the bot
            'test to see if the location is occupied
            If intDistanceFromWallSquaredArray_i2(intParticleNumber, .Location.X, .Location.Y) < intBotRadiusSquared_i2 _
                Or boolOccupiedCell(intBestParticle, .Location.X, .Location.Y) Then
                boolValidPose = False
                Exit Function
            End If

            'test:  keep localization based on a vertical map line to along the estimated pose vertical uncertainty band 
            If Math.Abs(.Location.X - tbpReferencePose.Location.X) > tbpReferencePose.LocationUncertainty.X And Math.Abs(.Location.Y - tbpReferencePose.Location.Y) <= tbpReferencePose.LocationUncertainty.Y Then
                boolValidPose = False
                Exit Function
            End If

            'test to see if the candidate pose is within the orientation range
            If Math.Abs(modUtilities.ftnConvertTo180(sngAngle:=.Orientation - tbpReferencePose.Orientation)) > tbpReferencePose.OrientationUncertainty Then
                boolValidPose = False
                Exit Function
            End If

            boolValidPose = True
            Return tbpCandidatePose
        End With

    End Function

    ''' <summary>
    ''' The location is passed ByVal, so the clamping below changes only the local value and never
    ''' the caller's coordinate.
    ''' </summary>
    Function ftnLocationOKForLM(ByVal tmcPossibleLocation As typeMapCoordinate, ByRef tlmLandMark As typeLandMark, ByRef tbpReferencePose As typeBotPose) As Boolean   'insure that the possible location is within map bounds and the pose (doesn't check size fitting)

        'insure that no location won't cause a crash
        tmcPossibleLocation.Y = Math.Max(Math.Min(tmcPossibleLocation.Y, intMapHeight - 1), 0)
        tmcPossibleLocation.X = Math.Max(Math.Min(tmcPossibleLocation.X, intMapWidth - 1), 0)

        'test for a location conflict
        If ftnLocationWithinPose(tmcPossibleLocation, tbpReferencePose) _
            And Not (boolOccupiedCell(intBestParticle, tmcPossibleLocation.X, tmcPossibleLocation.Y)) _
                And ftnLocationWithinLMValidRegion(tmcPossibleLocation, tlmLandMark) Then
            Return True
        Else
            Return False
        End If
    End Function

    Function ftnLocationWithinPose(ByRef tmcPossibleLocation As typeMapCoordinate, ByRef tbpReferencePose As typeBotPose) As Boolean   'perform an XY location test against an estimated pose within uncertainties

        ' Both sides are inclusive, so a point exactly at the uncertainty distance still passes.
        Return Math.Abs(tmcPossibleLocation.X - tbpReferencePose.Location.X) <= tbpReferencePose.LocationUncertainty.X And Math.Abs(tmcPossibleLocation.Y - tbpReferencePose.Location.Y) <= tbpReferencePose.LocationUncertainty.Y
    End Function


    Function ftnLocationWithinLMValidRegion(ByRef tmcPossibleLocation As typeMapCoordinate, ByRef LandMark As typeLandMark) As Boolean   'determine if the location lies within the rectangle defined by the landmark

        ' Edges are inclusive: a rectangle at X 10 with width 5 accepts X 10 through 15.
        If tmcPossibleLocation.X >= LandMark.LandMarkValidRegion.X And tmcPossibleLocation.X <= LandMark.LandMarkValidRegion.X + LandMark.LandMarkValidRegion.Width And tmcPossibleLocation.Y >= LandMark.LandMarkValidRegion.Y And tmcPossibleLocation.Y <= LandMark.LandMarkValidRegion.Y + LandMark.LandMarkValidRegion.Height Then
            Return True
        End If

        Return False

    End Function

    Function ftnPoseWithinLMValidRegion(ByRef tmcPossiblePose As typeBotPose, ByRef LandMark As typeLandMark) As Boolean   'determine if the pose lies within the rectangle defined by the landmark

        ' Passes when the uncertainty box around the pose overlaps the landmark rectangle at all,
        ' not only when the centre lies inside it.
        If tmcPossiblePose.Location.X + tmcPossiblePose.LocationUncertainty.X >= LandMark.LandMarkValidRegion.X And
        tmcPossiblePose.Location.X - tmcPossiblePose.LocationUncertainty.X <= LandMark.LandMarkValidRegion.X + LandMark.LandMarkValidRegion.Width And
        tmcPossiblePose.Location.Y + tmcPossiblePose.LocationUncertainty.Y >= LandMark.LandMarkValidRegion.Y And
        tmcPossiblePose.Location.Y - tmcPossiblePose.LocationUncertainty.Y <= LandMark.LandMarkValidRegion.Y + LandMark.LandMarkValidRegion.Height Then

            Return True

        End If

        Return False

    End Function

    Function ftnBotToLMAngleCheck(ByRef tlmLandMarkDetails As typeLandMark, ByRef sngBottoLMRelativeAngle As Single) As Boolean

        Dim sngAngleFromBot As Single
        Dim sngExpectedAngleToLM As Single
        Dim boolDebugInThisFunction As Boolean = True

        ' Both angles are wrapped to the 180 range so the difference below compares them on the
        ' same scale.
        sngAngleFromBot = modUtilities.ftnConvertTo180(sngAngle:=ftnP1ToP2Angle(tmcP1:=tbpBotPose.Location, tmcP2:=tlmLandMarkDetails.LandMarkLocation))
        sngExpectedAngleToLM = modUtilities.ftnConvertTo180(sngAngle:=tbpBotPose.Orientation + sngBottoLMRelativeAngle)
        If (boolDebugInThisFunction Or boolDebugLM) Then
            ' Same test as the Else branch; this branch only adds a log line when the check fails.
            If Math.Abs(modUtilities.ftnConvertTo180(sngAngle:=sngAngleFromBot - sngExpectedAngleToLM)) <= tbpBotPose.OrientationUncertainty Then
                Return True
            Else

                frmDebug.subWriteLogs($"{modUtilities.ftnElapsedTimeS()} /// ftnBotToLMAngleCheck:  Map/Measured/Uncertainty = {sngAngleFromBot}/{sngExpectedAngleToLM}/{tbpBotPose.OrientationUncertainty}")
                Return False
            End If
        Else
            Return Math.Abs(modUtilities.ftnConvertTo180(sngAngle:=sngAngleFromBot - sngExpectedAngleToLM)) <= tbpBotPose.OrientationUncertainty

        End If

    End Function

End Module
