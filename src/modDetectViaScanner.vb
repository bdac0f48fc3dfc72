''' <summary>
''' Detects a moving object from the laser or depth scanner by finding the nearest cluster of scan
''' points that lie clear of the mapped walls. It also estimates that object's speed and heading,
''' and in guard mode speaks an alert. subObjectDetect is the entry point: it picks by mode whether
''' to run ftnDetectObjectViaScanner and whether to follow with subGuardModeScan. Each detection
''' feeds ftnCalculateDetectedObjectTrajectory, which keeps the previous position and time in module
''' fields between calls. ftnScanError and ftnObjectAtVector are separate queries against the
''' current scan and map.
''' </summary>
Module modDetectViaScanner

    ''' <summary>
    ''' Last announced position (guard-mode spacing) and last position passed to the trajectory
    ''' estimate.
    ''' </summary>
    Private tmcLastDetectedObject, tmcPreviousDetection As typeMapCoordinate
    ''' <summary>
    ''' Shared timer: the guard alert waits 10 s from this, and detect mode resets it while the bot
    ''' moves.
    ''' </summary>
    Private timeOfObjectDetection As Date = Now
    ''' <summary>
    ''' Set for the duration of a scan pass so that overlapping calls skip the scan and return the
    ''' default point.
    ''' </summary>
    Private boolDetectObjectBusy As Boolean = False
    Private timePreviousDetection As Date = Now

    Public Sub subObjectDetect()
        Try
            If boolSimulatedMovement = True Or boolURGConnected Or boolKinectConnected Then
                If boolUrgLaserOn = False And boolSimulatedMovement = False Then
                    Call ftnURG_Connect()
                End If
                If (boolDetectObjectMode Or boolGuardMode) And boolDrivingToDestination = False And tmiMoveInfo.boolBotIsMoving = False Then
                    tmcScanDetectedObject = ftnDetectObjectViaScanner(boolObjectDetectedViaScan, trvDetectedObjectTrajectory)
                    Call subGuardModeScan()
                ElseIf boolFollowMode = True Then
                    tmcScanDetectedObject = ftnDetectObjectViaScanner(boolObjectDetectedViaScan, trvDetectedObjectTrajectory)
                ElseIf boolDetectObjectMode = True And tmiMoveInfo.boolBotIsMoving = True Then
                    timeOfObjectDetection = Now
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subObjectDetect :  " & ex.ToString)
        End Try
    End Sub

    Public Sub subGuardModeScan()
        If boolGuardMode = True AndAlso Not frmVideo.Visible And boolObjectDetectedViaScan = True Then
            ' Both a 10 s gap and a move of more than 7 units from the last announced point are
            ' needed, so a stationary object is not announced repeatedly.
            If Now.Subtract(timeOfObjectDetection).TotalSeconds > 10 And
                    ftnDistanceBetweenLocations_i(tmcLastDetectedObject, tmcScanDetectedObject) > 7 Then
                frmDebug.subWriteCoordinate(ftnElapsedTimeS() & " tmcLastDetectedObject:  ######################### Object Detected At  ", tmcScanDetectedObject)
                tmcLastDetectedObject = tmcScanDetectedObject
                timeOfObjectDetection = Now
                ' Rnd() is in [0,1), so Int(Rnd()*4) yields 0 to 3 and one of the four branches
                ' always runs.
                Dim intRandomNumber As Single = Int(Rnd() * 4)
                If intRandomNumber = 0 Then
                    Call subSpeak("play phrase 'What was that?'")
                ElseIf intRandomNumber = 1 Then
                    Call subSpeak("play phrase 'I saw something move'")
                ElseIf intRandomNumber = 2 Then
                    Call subSpeak("play phrase 'Who goes there?'")
                ElseIf intRandomNumber = 3 Then
                    Call subSpeak("play phrase 'Something moved'")
                End If
            End If
        End If
    End Sub

    Public Function ftnDetectObjectViaScanner(ByRef boolObjectDetectedViaScan As Boolean, ByRef trvDetectedObjectTrajectory As typeRangeVector) As typeMapCoordinate
        Try
            boolObjectDetectedViaScan = False
            ' Default result when nothing qualifies or the pass is skipped: the point at angle 0,
            ' range 24 from the bot pose.
            ftnDetectObjectViaScanner = ftnLocationFromEstimatedPose(tbpBotPose, 0, 24.0)
            If boolDetectObjectBusy = False And (boolURGConnected Or boolKinectConnected) And boolBeamsSetToMax = False Then
                boolDetectObjectBusy = True
                Dim intScanCount As Integer = 0
                Dim sngClosestRange As Single = 99.0
                Dim tbpScanner As typeBotPose = tbpBotPose
                ' Degrees to radians; the offset is rotated by the bot heading so the scan origin
                ' sits at the sensor, not the bot centre.
                Dim sngBotOrientationInRadians As Single = tbpScanner.Orientation * 0.017453
                Dim sngCosX As Single = Math.Cos(sngBotOrientationInRadians)
                Dim sngSinX As Single = Math.Sin(sngBotOrientationInRadians)
                Dim boolValidDetection As Boolean = False
                tbpScanner.Location.X += Math.Round(tmcScanVectorOffset.X * sngCosX - tmcScanVectorOffset.Y * sngSinX)
                ' The Y term is negated, unlike X, to match the map's Y direction.
                tbpScanner.Location.Y += -Math.Round(tmcScanVectorOffset.Y * sngCosX + tmcScanVectorOffset.X * sngSinX)
                For L As Integer = 0 To 639 Step 1
                    ' Returns of 12 or less and 84 or more are ignored and leave the counter
                    ' unchanged.
                    If trvScanVectors(L).sngRange_i > 12 And trvScanVectors(L).sngRange_i < 84 Then
                        Dim tmcScanCoordinate As typeMapCoordinate = ftnLocationFromEstimatedPose(tbpScanner, trvScanVectors(L))
                        ' Points 11 or more from the nearest wall of the best particle's map count
                        ' as off-wall.
                        If Math.Sqrt(intDistanceFromWallSquaredArray_i2(intBestParticle, tmcScanCoordinate.X, tmcScanCoordinate.Y)) >= 11 Then
                            ' The run counter must reach 20 before a point qualifies, and a wall
                            ' hit subtracts 4. So after 20 off-wall points, one wall point drops
                            ' it to 16 and four more off-wall points are needed.
                            intScanCount = Math.Min(intScanCount + 1, 20)
                            ' Despite the name, this is the distance from the bot to the point;
                            ' the nearest qualifying point wins.
                            Dim sngSpeed As Single = ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcScanCoordinate)
                            If intScanCount > 19 And sngSpeed < sngClosestRange And boolBeamsSetToMax = False Then
                                If ftnValidLocationForMove(tmcScanCoordinate) Then
                                    ftnDetectObjectViaScanner = tmcScanCoordinate
                                    boolValidDetection = True
                                    sngClosestRange = sngSpeed
                                End If
                            End If
                        Else
                            intScanCount = Math.Max(intScanCount - 4, 0)
                        End If
                    End If
                Next
                If boolValidDetection Then
                    trvDetectedObjectTrajectory = ftnCalculateDetectedObjectTrajectory(ftnDetectObjectViaScanner)
                Else
                    ' With no detection, the previous point is passed again, giving zero distance,
                    ' hence speed 0, and refreshing the stored time.
                    trvDetectedObjectTrajectory = ftnCalculateDetectedObjectTrajectory(tmcPreviousDetection)
                End If
                boolObjectDetectedViaScan = boolValidDetection
                boolDetectObjectBusy = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnDetectObjectViaScanner :  " & ex.ToString)
            ' Clears the busy flag so an exception does not block every later scan.
            boolDetectObjectBusy = False
        End Try
    End Function

    Public Function ftnScanError(ByRef tbpScanner As typeBotPose, ByRef sngRelativeAngle As Single, ByRef sngRangeScan As Single) As Single
        Try
            ftnScanError = sngRangeScan
            Dim tmcVector As typeMapCoordinate
            Do
                ' Marches outward one unit at a time from the measured range until an occupied
                ' cell is reached.
                ftnScanError = ftnScanError + 1
                tmcVector = ftnLocationFromEstimatedPose(tbpScanner, sngRelativeAngle, ftnScanError)
            Loop While ftnScanError <= 999 And boolOccupiedCell(intBestParticle, tmcVector.X, tmcVector.Y) = False And boolShutDown = False
            ' Returns the extra distance to the first occupied cell. Example: range 50, wall cell
            ' at 53 gives steps 51, 52, 53, result 3. With no wall, stepping stops at 1000, giving
            ' 1000 minus the range.
            ftnScanError -= sngRangeScan
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnWallDistance :  " & ex.ToString)
            ftnScanError = 9999
        End Try
    End Function

    Public Function ftnCalculateDetectedObjectTrajectory(ByRef tmcDetectedObject As typeMapCoordinate) As typeRangeVector
        ' Floating division: zero elapsed time gives Infinity or NaN, both fail the test below, so
        ' the speed becomes 0.
        Dim sngSecondsPerScan As Single = Now.Subtract(timePreviousDetection).TotalSeconds
        Dim sngDetectedObjectSpeed As Single = ftnDistanceBetweenLocations_i(tmcDetectedObject, tmcPreviousDetection) / sngSecondsPerScan
        ' Reads and writes the shared trajectory. A new speed is accepted only below 60 and within
        ' 20 of the last one. Example: last 10, new 25 is kept; last 0, new 30 resets to 0.
        If sngDetectedObjectSpeed < 60 And Math.Abs(sngDetectedObjectSpeed - trvDetectedObjectTrajectory.sngRange_i) < 20 Then
            trvDetectedObjectTrajectory.sngRange_i = sngDetectedObjectSpeed
        Else
            trvDetectedObjectTrajectory.sngRange_i = 0
        End If
        ' Heading is from the previous point toward the new one.
        trvDetectedObjectTrajectory.sngAngle = ftnP1ToP2Angle(tmcPreviousDetection, tmcDetectedObject)
        timePreviousDetection = Now
        tmcPreviousDetection = tmcDetectedObject
        Return trvDetectedObjectTrajectory
    End Function

    Public Function ftnObjectAtVector(ByRef sngRelativeAngle As Single, ByRef sngDistance_i As Single, ByRef sngDistanceTolerance_i As Single) As Boolean
        Try
            If boolURGConnected Then
                ' Degrees per beam across the 640 beams.
                Dim sngPointAngle As Single = sngScanFOV / 640
                ' Converts the angle to a beam index, truncated down to a multiple of intBeamStep.
                ' Example: FOV 240, angle 0, offset 0 gives 0.375 per beam and 120/0.375 = 320.
                Dim intBeamNumber As Integer = Int(((sngScanFOV / 2 - sngRelativeAngle - intScanOffsetDegrees) / sngPointAngle) / intBeamStep) * intBeamStep
                ' Or evaluates all five beams (centre and two steps each side). An index off
                ' either end throws, and the catch leaves the result False.
                ftnObjectAtVector = Math.Abs(trvScanVectors(intBeamNumber).sngRange_i - sngDistance_i) < sngDistanceTolerance_i Or
                    Math.Abs(trvScanVectors(intBeamNumber - intBeamStep).sngRange_i - sngDistance_i) < sngDistanceTolerance_i Or
                    Math.Abs(trvScanVectors(intBeamNumber + intBeamStep).sngRange_i - sngDistance_i) < sngDistanceTolerance_i Or
                    Math.Abs(trvScanVectors(intBeamNumber - intBeamStep * 2).sngRange_i - sngDistance_i) < sngDistanceTolerance_i Or
                    Math.Abs(trvScanVectors(intBeamNumber + intBeamStep * 2).sngRange_i - sngDistance_i) < sngDistanceTolerance_i
                frmDebug.subWriteVector(vbCrLf & ftnElapsedTimeS() & " ftnObjectAtVector : intBeamNumber = " & intBeamNumber - intBeamStep * 2, trvScanVectors(intBeamNumber - intBeamStep * 2))
                frmDebug.subWriteVector(ftnElapsedTimeS() & " ftnObjectAtVector : intBeamNumber = " & intBeamNumber - intBeamStep, trvScanVectors(intBeamNumber - intBeamStep))
                frmDebug.subWriteVector(ftnElapsedTimeS() & " ftnObjectAtVector : intBeamNumber = " & intBeamNumber, trvScanVectors(intBeamNumber))
                frmDebug.subWriteVector(ftnElapsedTimeS() & " ftnObjectAtVector : intBeamNumber = " & intBeamNumber + intBeamStep, trvScanVectors(intBeamNumber + intBeamStep))
                frmDebug.subWriteVector(ftnElapsedTimeS() & " ftnObjectAtVector : intBeamNumber = " & intBeamNumber + intBeamStep * 2, trvScanVectors(intBeamNumber + intBeamStep * 2))
            Else
                ftnObjectAtVector = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In ftnObjectAtVector :  " & ex.ToString)
        End Try
    End Function

End Module
