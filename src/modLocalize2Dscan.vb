' Refines a particle's pose by matching the latest scan vectors against that particle's map. For
' each candidate position and heading inside the pose's uncertainty window, ftnPoseWithBestFit
' calls ftnScanToMapError, which projects the returned beams into the map and averages the
' looked-up squared distance to the nearest wall; the lowest score wins. ftnPoseFrom2DScan runs
' this search coarse to fine, validates it and lets ftnPoseUncertainty set new uncertainties.
' ftnLocalizeFrom2DScanTop is the entry point: it reconnects scanners when vectors are stale and
' skips matching when ftnNonFlatWall finds the scan featureless.
Option Explicit On

Module modLocalize2Dscan

    Public Function ftnLocalizeFrom2DScanTop(ByRef tbpEstimatedPose As typeBotPose, ByRef intParticleNumber As Integer, ByRef boolGood2DLocalization As Boolean, ByRef sngPoseError As Single) As typeBotPose
        ' Adjusts particle pose based on a Kinect depth scans.
        Dim tbpNewPose As typeBotPose = tbpEstimatedPose
        ' Defaults mean no correction: error is reported as one sigma squared and the input pose
        ' is returned unless matching runs.
        sngPoseError = sngOneSigmaSquared
        boolGood2DLocalization = False
        If boolDebugLocalize2D Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ====================== ftnLocalizeFrom2DScanTop:  START")
        End If
        ' Vectors not processed for over 5 seconds are treated as a lost scanner: the Kinect is
        ' reinitialized first, the URG only if that fails, then the beam count is reset. Skipped
        ' when boolHeroSelected is set.
        If Now.Subtract(classGetScanVectors.timeVectorsProcessed).TotalSeconds > 5 And Not boolHeroSelected Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ====================== ftnLocalizeFrom2DScanTop:  WARNING - STALE VECTORS")
            boolKinectConnected = False
            boolURGConnected = False
            Call ftnKinectInitializeTop()
            If Not boolKinectConnected Then
                Call ftnURGInitializeTop()
            End If
            Call subSetBeamsToMax()
        End If
        ' With simulated movement or no connected scanner the estimate is returned unchanged.
        If ftnScannerConnected() And Not boolSimulatedMovement Then
            If ftnNonFlatWall() Then
                'Only run if:
                '   Kinect is using freshly processed vectors.
                '   Wall is not flat
                tbpNewPose = ftnPoseFrom2DScan(tbpEstimatedPose, intParticleNumber, sngPoseError, boolGood2DLocalization)
            Else
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeFrom2DScanTop: flat wall")
            End If
            If boolDebugLocalize2D Then
                frmDebug.subWriteShortPose(ftnElapsedTimeS() & " ftnLocalizeFrom2DScanTop: ftnLocalizeFrom2DScanTop = ", tbpNewPose)
                frmDebug.subWriteLogs("ftnLocalizeFrom2DScanTop: sngPoseError = " & sngPoseError / sngUnacceptableError)
            End If
        End If
        Return tbpNewPose
    End Function


    Public Function ftnPoseFrom2DScan(ByRef tbpEstimatedPose As typeBotPose, ByRef intParticleNumber As Integer, ByRef sngPoseError As Single, ByRef boolValidPose As Boolean) As typeBotPose
        Dim tbpLocalizedPose As typeBotPose = tbpEstimatedPose
        boolValidPose = True
        Try
            ' While turning or moving, the window is capped (orientation 15 or 10, location 5 each
            ' way), which bounds the first pass; a stationary bot keeps the estimate's own
            ' uncertainty.
            If tmiMoveInfo.tomTypeOfMove = TypeOfMove.TURN Then
                tbpLocalizedPose.OrientationUncertainty = Math.Min(15, tbpEstimatedPose.OrientationUncertainty)
                tbpLocalizedPose.LocationUncertainty.X = Math.Min(5, tbpEstimatedPose.LocationUncertainty.X)
                tbpLocalizedPose.LocationUncertainty.Y = Math.Min(5, tbpEstimatedPose.LocationUncertainty.Y)
            ElseIf tmiMoveInfo.boolBotIsMoving Then
                tbpLocalizedPose.OrientationUncertainty = Math.Min(10, tbpEstimatedPose.OrientationUncertainty)
                tbpLocalizedPose.LocationUncertainty.X = Math.Min(5, tbpEstimatedPose.LocationUncertainty.X)
                tbpLocalizedPose.LocationUncertainty.Y = Math.Min(5, tbpEstimatedPose.LocationUncertainty.Y)
            End If
            ' Coarse pass with steps of 2 in location and orientation. ftnPoseWithBestFit writes
            ' the best error back through sngPoseError, which gates the next passes.
            tbpLocalizedPose = ftnPoseWithBestFit(tbpLocalizedPose, intParticleNumber, sngPoseError, 2, 2)
            tbpLocalizedPose = ftnValidatePose(tbpLocalizedPose, tbpEstimatedPose, intParticleNumber, boolValidPose)
            ' Refinement runs only if the error beat intOneDotFiveSigmaSquared, the value
            ' ftnScanToMapError returns when too few beams hit, so such scans stop after the
            ' coarse pass.
            If sngPoseError < intOneDotFiveSigmaSquared And boolValidPose Then
                ' Second pass searches plus or minus 4 around the coarse result, with 1-degree
                ' steps across plus or minus 3 degrees.
                tbpLocalizedPose.LocationUncertainty.X = 4
                tbpLocalizedPose.LocationUncertainty.Y = 4
                tbpLocalizedPose.OrientationUncertainty = 3
                tbpLocalizedPose = ftnPoseWithBestFit(tbpLocalizedPose, intParticleNumber, sngPoseError, 2, 1)
                tbpLocalizedPose = ftnValidatePose(tbpLocalizedPose, tbpEstimatedPose, intParticleNumber, boolValidPose)
            End If
            'fine scan
            If sngPoseError < intOneDotFiveSigmaSquared And boolValidPose Then
                ' Fine pass checks every cell within 1 and every degree within 2; its result is
                ' not re-validated.
                tbpLocalizedPose.LocationUncertainty.X = 1
                tbpLocalizedPose.LocationUncertainty.Y = 1
                tbpLocalizedPose.OrientationUncertainty = 2
                tbpLocalizedPose = ftnPoseWithBestFit(tbpLocalizedPose, intParticleNumber, sngPoseError, 1, 1)
            End If
            tbpLocalizedPose.Orientation = ftnConvertTo360(tbpLocalizedPose.Orientation)

            ' The fit counts only if still valid and below sngUnacceptableError; on failure the
            ' searched pose is still returned, with error reset to one sigma squared.
            boolValidPose = boolValidPose And sngPoseError < sngUnacceptableError
            If boolValidPose Then
                tbpLocalizedPose = ftnPoseUncertainty(tbpEstimatedPose, tbpLocalizedPose, sngPoseError, boolValidPose)
            Else
                sngPoseError = sngOneSigmaSquared
            End If
            Return tbpLocalizedPose
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPoseFrom2DScan :  " & ex.ToString)
            frmDebug.subWriteLogs("     intParticleNumber = " & intParticleNumber)
            frmDebug.subWriteShortPose(" tbpEstimatedPose ", tbpEstimatedPose)
            frmDebug.subWritePose(" ftnPoseFrom2DScan ", tbpLocalizedPose)
            boolValidPose = False
            sngPoseError = sngOneSigmaSquared
            Return tbpLocalizedPose
        End Try
    End Function

    ''' <summary>
    ''' Maps fit error to fixed uncertainties: below sngLowError gives 10 everywhere, below
    ''' sngOkError 15 degrees and 10 location, otherwise 15 and 15. Without the URG orientation is
    ''' always 15. A failed fit returns the estimate unchanged.
    ''' </summary>
    Public Function ftnPoseUncertainty(ByRef tbpEstimatedPose As typeBotPose, ByVal tbpLocalizedPose As typeBotPose, ByRef sngPoseError As Single, ByRef boolValidPose As Boolean) As typeBotPose
        If sngPoseError >= sngUnacceptableError Or Not boolValidPose Then
            'failed to localize, go with previous data
            sngPoseError = sngOneSigmaSquared
            Return tbpEstimatedPose
        Else
            Dim tbpNewPose = tbpLocalizedPose
            'try to guess at how accurate we think our localization is.
            If sngPoseError < sngLowError Then
                'localization was excellent
                tbpNewPose.OrientationUncertainty = 10
                tbpNewPose.LocationUncertainty.X = 10
                tbpNewPose.LocationUncertainty.Y = 10
            ElseIf sngPoseError < sngOkError Then
                'localization was pretty good
                tbpNewPose.OrientationUncertainty = 15
                tbpNewPose.LocationUncertainty.X = 10
                tbpNewPose.LocationUncertainty.Y = 10
            Else
                'localization was fair, tip toys
                tbpNewPose.OrientationUncertainty = 15
                tbpNewPose.LocationUncertainty.X = 15
                tbpNewPose.LocationUncertainty.Y = 15
            End If
            If Not boolURGConnected Then
                'with the Kinect, relling on orientation in any way is a mistake.
                tbpNewPose.OrientationUncertainty = 15
            End If
            Return tbpNewPose
        End If
    End Function

    ''' <summary>
    ''' Exhaustive grid search over X, Y and heading within the pose plus or minus its
    ''' uncertainties, clamped to the map. With location uncertainty 5 and step 2, X = 50 gives 45,
    ''' 47 ... 55, six columns; heading plus or minus 15 at step 2 gives 16 values, so at most 6 x 6
    ''' x 16 = 576 evaluations.
    ''' </summary>
    Public Function ftnPoseWithBestFit(ByRef tbpEstimatedPose As typeBotPose, ByRef intParticleNumber As Integer, ByRef sngBestPoseError As Single, ByVal intLocationStep As Integer, ByVal intOrientationStep As Integer) As typeBotPose
        Dim tbpBestPose As typeBotPose = tbpEstimatedPose
        Dim sngBotOrientationMin As Single
        Dim sngBotOrientationMax As Single
        Dim sngPoseError As Single

        'adjust mimimum and maximum to stay within maps while keeping variable range
        Dim sngCurrentBotXMin As Integer = Math.Max(tbpEstimatedPose.Location.X - tbpEstimatedPose.LocationUncertainty.X, 0)
        Dim sngCurrentMaxBotX As Integer = Math.Min(tbpEstimatedPose.Location.X + tbpEstimatedPose.LocationUncertainty.X, intMapWidth - sngBotRadius_i - 1)
        Dim sngCurrentBotYMin As Integer = Math.Max(tbpEstimatedPose.Location.Y - tbpEstimatedPose.LocationUncertainty.Y, 0)
        Dim sngCurrentMaxBotY As Integer = Math.Min(tbpEstimatedPose.Location.Y + tbpEstimatedPose.LocationUncertainty.Y, intMapHeight - sngBotRadius_i - 1)

        'find best error
        sngBotOrientationMin = ftnConvertTo180(tbpEstimatedPose.Orientation - tbpEstimatedPose.OrientationUncertainty)
        sngBotOrientationMax = ftnConvertTo180(tbpEstimatedPose.Orientation + tbpEstimatedPose.OrientationUncertainty)
        ' Example: heading 175 with uncertainty 10 wraps to 165 and -175; adding 360 gives 165 to
        ' 185 so the loop runs forward across 180, and ftnConvertTo360 folds the winner back at
        ' the end.
        If sngBotOrientationMax < sngBotOrientationMin Then
            'need min always less than max. Don't want to count values twice.
            sngBotOrientationMax += 360
        End If
        'handle special case where current pose is best pose.
        If intDistanceFromWallSquaredArray_i2(intParticleNumber, tbpEstimatedPose.Location.X, tbpEstimatedPose.Location.Y) >= intBotRadiusSquared_i2 Then
            'current pose is not at a wall. Assign an initial value
            sngBestPoseError = ftnScanToMapError(tbpEstimatedPose.Location.X, tbpEstimatedPose.Location.Y, tbpEstimatedPose.Orientation, intParticleNumber)
        Else
            'current pose is inside/close to a wall. Assign a high initial value
            sngBestPoseError = sngOneSigmaSquared
        End If

        ' Only a strictly lower error replaces the best, so the starting pose survives ties and
        ' the first equal candidate in Y, X, heading order wins.
        For intY As Integer = sngCurrentBotYMin To sngCurrentMaxBotY Step intLocationStep
            For intX As Integer = sngCurrentBotXMin To sngCurrentMaxBotX Step intLocationStep
                ' Cells whose squared wall distance is below the squared bot radius are skipped.
                If intDistanceFromWallSquaredArray_i2(intParticleNumber, intX, intY) >= intBotRadiusSquared_i2 Then
                    'not at a wall
                    For sngBotOrientation As Single = sngBotOrientationMin To sngBotOrientationMax Step intOrientationStep
                        sngPoseError = ftnScanToMapError(intX, intY, sngBotOrientation, intParticleNumber)
                        If sngPoseError < sngBestPoseError Then
                            sngBestPoseError = sngPoseError
                            tbpBestPose.Location.X = intX
                            tbpBestPose.Location.Y = intY
                            tbpBestPose.Orientation = sngBotOrientation
                        End If
                    Next sngBotOrientation
                End If
            Next intX
        Next intY
        'keep orientation in range
        tbpBestPose.Orientation = ftnConvertTo360(tbpBestPose.Orientation)
        'display errors
        If boolDebugLocalize2D And Not tmiMoveInfo.boolBotIsMoving Then
            frmDebug.subWriteShortPose(ftnElapsedTimeS() & " === ftnPoseWithBestFit: " & intParticleNumber & " Error = " & sngBestPoseError / sngUnacceptableError & _
                                        " : intLocationStep = " & intLocationStep & " : intOrientationStep = " & intOrientationStep, tbpBestPose)
        End If
        Return tbpBestPose
    End Function


    ''' <summary>
    ''' Scores one candidate. The scanner offset is rotated by the heading and added to the bot
    ''' position; each beam goes out at its own angle plus the heading. Y terms are subtracted, so
    ''' map Y grows as the sine falls, as with image rows. 0.017453 converts degrees to radians.
    ''' </summary>
    Public Function ftnScanToMapError(ByRef intBotX As Integer, ByRef intBotY As Integer, ByRef sngBotOrientation As Single, ByRef intParticleNumber As Integer) As Single
        Dim sngDistanceFromWall As Single
        Dim intDistanceFromWallSquared As Integer
        Dim intValidBeamTotal As Integer = 0
        Dim intScanToMapErrorSquared As Integer = 0
        Dim sngBotAngleCos As Single
        Dim sngBotAngleSin As Single
        Dim intBotAngleInRadians As Single
        Dim intBeamX As Integer
        Dim intBeamY As Integer
        Dim intBeamAngleInRadians As Single
        intBotAngleInRadians = sngBotOrientation * 0.017453
        sngBotAngleCos = Math.Cos(intBotAngleInRadians)
        sngBotAngleSin = Math.Sin(intBotAngleInRadians)

        Dim intBotXWithoutAdjustments As Integer = intBotX + Math.Round(tmcScanVectorOffset.X * sngBotAngleCos - tmcScanVectorOffset.Y * sngBotAngleSin)
        Dim intBotYWithoutAdjustments As Integer = intBotY - Math.Round(tmcScanVectorOffset.Y * sngBotAngleCos + tmcScanVectorOffset.X * sngBotAngleSin)

        For i As Integer = 0 To intBeamTotal - 1 Step intBeamStep
            sngDistanceFromWall = trvScanVectors(i).sngRange_i
            ' A range of 0 is a beam with no return; it adds nothing and is not counted.
            If sngDistanceFromWall > 0 Then
                intBeamAngleInRadians = ((trvScanVectors(i).sngAngle + sngBotOrientation) * 0.017453)
                intBeamX = intBotXWithoutAdjustments + Math.Round(sngDistanceFromWall * Math.Cos(intBeamAngleInRadians))
                intBeamY = intBotYWithoutAdjustments - Math.Round(sngDistanceFromWall * Math.Sin(intBeamAngleInRadians))
                If intBeamY < 0 Or intBeamY >= intMapHeight Or intBeamX < 0 Or intBeamX >= intMapWidth Then
                    'beam is outside map area
                    intDistanceFromWallSquared = sngOneSigmaSquared
                Else
                    intDistanceFromWallSquared = intDistanceFromWallSquaredArray_i2(intParticleNumber, intBeamX, intBeamY)
                End If
                ' Beams off the map or beyond sngOneSigmaSquared are capped at it and still summed
                ' but not counted, raising the average. Example: 10 beams, 8 within range summing
                ' 40 and 2 capped at S, give (40 + 2S) / 8.
                If intDistanceFromWallSquared <= sngOneSigmaSquared Then
                    intValidBeamTotal += 1
                Else
                    intDistanceFromWallSquared = sngOneSigmaSquared
                End If
                intScanToMapErrorSquared += intDistanceFromWallSquared
            End If
        Next i
        ' Too few valid beams (not more than intValidBeamMinimum) yield the fixed
        ' intOneDotFiveSigmaSquared instead of an average.
        If intValidBeamTotal > intValidBeamMinimum Then
            Return intScanToMapErrorSquared / intValidBeamTotal
        Else
            Return intOneDotFiveSigmaSquared
        End If
    End Function

    ''' <summary>
    ''' Decides whether the scan has enough shape to localize against. With the URG, or a connected
    ''' Hero or Vector bot, it says yes; otherwise it looks for a jump of more than 3 between
    ''' neighbouring beam ranges.
    ''' </summary>
    Public Function ftnNonFlatWall() As Boolean
        If boolURGConnected Or ((boolHeroSelected Or boolVectorSelected) And boolBotConnected) Then
            ftnNonFlatWall = True
        Else
            'May not have a good scan of the room if the bot is too close to a wall. In that case, don't localize on scan.
            'Cant use scan until it is faces a wall at an angle. Beams can go any direction. Some will be blocked, some will be long.
            ftnNonFlatWall = False
            ' Arrays hold intBeamTotal + 1 entries; only indices that are multiples of intBeamStep
            ' are filled, matching the loops below.
            Dim sngRange(intBeamTotal) As Single
            Dim sngScanAngle(intBeamTotal) As Single
            For i As Integer = 0 To intBeamTotal - 1 Step intBeamStep
                sngRange(i) = trvScanVectors(i).sngRange_i
            Next
            'assume that the bot is parallel to the wall to the right if the center beam sees that wall
            Dim intLeftBeamIndex As Integer
            Dim intRightBeamIndex As Integer = intBeamStep + intBeamStep
            ' Zero ranges among the first three used beams are filled from the next higher beam,
            ' working from beam 3 down to beam 0.
            If sngRange(intRightBeamIndex) = 0 Then sngRange(intRightBeamIndex) = sngRange(3 * intBeamStep)
            If sngRange(intBeamStep) = 0 Then sngRange(intBeamStep) = sngRange(intRightBeamIndex)
            If sngRange(0) = 0 Then sngRange(0) = sngRange(intBeamStep)
            sngScanAngle(intBeamStep) = sngRange(intBeamStep) - sngRange(0)
            Dim intProcessedBeams As Integer = 0
            For i As Integer = intBeamStep To intBeamTotal - 1 Step intBeamStep
                intLeftBeamIndex = i - intBeamStep
                ' Any later zero copies the beam before it, so a gap adds no jump. Example: ranges
                ' 50, 51, 0, 58 become 50, 51, 51, 58, and the step of 7 from 51 to 58 returns
                ' True.
                If sngRange(i) = 0 Then sngRange(i) = sngRange(intLeftBeamIndex)
                sngScanAngle(i) = sngRange(i) - sngRange(intLeftBeamIndex)
                If sngRange(i) <> 0 And sngRange(intLeftBeamIndex) <> 0 Then
                    'this vector is valid and the one to the left is valid
                    intProcessedBeams += 1
                    If Math.Abs(sngRange(i) - sngRange(intLeftBeamIndex)) > 3 And (sngRange(i) > 40 Or intProcessedBeams > 0) Then
                        'It is not a flat wall
                        ftnNonFlatWall = True
                        Exit Function
                    End If
                End If
            Next
        End If
        If boolDebugLocalize2D Then
            frmDebug.subWriteLogs(" ftnNonFlatWall =  " & ftnNonFlatWall)
        End If
    End Function
End Module
