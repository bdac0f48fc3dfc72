Public Module modCourseCorrection
    ''' <summary>
    ''' Delay in seconds used three ways: in the start guard's distance check, as a negative time
    ''' offset for dead reckoning in subCourseCorrect, and as a running average that
    ''' subCourseCorrect updates after each curve it sends.
    ''' </summary>
    Public sngCcDelayS As Single = 0.15 ' ~ (delay time)
    ''' <summary>
    ''' Re-entry guard. Set before localization starts and cleared after it ends or fails, including
    ''' in the exception handler, so overlapping calls fall through to the no-correction branch.
    ''' </summary>
    Private boolCourseCorrectionBusy As Boolean = False
    Public Sub subCourseCorrection_Top()
        Dim boolLocalizationOK As Boolean
        Try
            Dim timeCCStart As System.DateTime
            Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
            If boolDebugCC Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ==================================== subCourseCorrection_Top: START  ")
            ' Move info is read once, so every guard condition below tests the same snapshot.
            Dim tmiCcMoveInfo As typeMoveInfo = ftnGetMoveInfo()
            ' Correction runs only when all of these hold: not busy, not stopped, in SLAM mode,
            ' paused, shutting down or simulating, and the bot is moving. An ER1 or GBot must be
            ' selected with the URG connected while driving to a destination. The move must not be
            ' a TURN, no move command may be in progress, and acceleration time must have passed.
            ' The target must also be farther than the distance covered in delay plus acceleration
            ' (cm/s times 0.3937 gives inches): at 30 cm/s, 0.15 s delay and 0.5 s acceleration
            ' that is 30*0.3937*0.65, about 7.7.
            If Not boolCourseCorrectionBusy And Not boolStop And Not boolSlamMode And Not boolPause And Not boolShutDown And Not boolSimulatedMovement And tmiCcMoveInfo.boolBotIsMoving And (boolER1Selected Or boolGBotSelected) And
                    boolURGConnected And boolDrivingToDestination And Not tmiCcMoveInfo.tomTypeOfMove = TypeOfMove.TURN _
                    And Not tmiCcMoveInfo.boolMoveCommandInProgress And ftnElapsedTimeS() > sngBotLinearAccelerationTime_s And
                    (ftnDistanceBetweenLocations_i(tmiCcMoveInfo.tbpTargetPose.Location, tbpBotPose.Location) > sngBotLinearVelocity_cmps * 0.3937 * (sngCcDelayS + sngBotLinearAccelerationTime_s)) Then
                Dim tbpCcScanPose As typeBotPose
                Dim tbpBotPoseAtStartOfCCLocalization As typeBotPose
                boolCourseCorrectionBusy = True
                If boolDebugCC Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "               subCourseCorrection_Top:  START Process ")
                'Do not use CCDelayS in the localization
                tbpBotPoseAtStartOfCCLocalization = ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, False)
                ' The global pose is overwritten with the dead-reckoned pose before the scan runs.
                tbpBotPose = tbpBotPoseAtStartOfCCLocalization 'Kludge to speed up motion detect.
                Dim tbpDr As typeBotPose = tbpBotPoseAtStartOfCCLocalization
                ' The scan localizer is seeded with a fixed uncertainty of 5 in X and Y around the
                ' dead-reckoned pose.
                tbpDr.LocationUncertainty.X = 5
                tbpDr.LocationUncertainty.Y = 5
                Dim sngConfidence As Single = 0
                ' Start time is back-dated 70 ms. The 0.3 s window in subCourseCorrect therefore
                ' leaves about 0.23 s from this point for scan localization and planning.
                timeCCStart = Now.AddMilliseconds(-70)
                ' Localization success and confidence come back through the ByRef arguments. Only
                ' success is checked.
                tbpCcScanPose = ftnLocalizeFrom2DScanTop(tbpDr, intBestParticle, boolLocalizationOK, sngConfidence)
                If boolLocalizationOK Then
                    subCourseCorrect(timeCCStart, tbpCcScanPose, tbpBotPoseAtStartOfCCLocalization)
                Else
                    If boolDebugCC Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "               subCourseCorrection_Top:  Localization failed")
                End If
                boolCourseCorrectionBusy = False
            Else
                If boolDebugCC Then frmDebug.subWriteShortPose(ftnElapsedTimeS() & "     subCourseCorrection_Top - No correction - tbpBotPose:  ", tbpBotPose)
            End If
        Catch ex As Exception
            ' Logged regardless of boolDebugCC. The busy flag is cleared next so one failure does
            ' not block all later corrections.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCourseCorrection_Top :  " & ex.ToString)
            boolCourseCorrectionBusy = False
        End Try
    End Sub
    Public Sub subCourseCorrect(ByRef timeLocalizationStart As DateTime, ByRef tbpScanPose As typeBotPose, ByRef tbpDR As typeBotPose)
        '-------------------------------------------------------------------------------
        ' Correct course as closely as is possible given the way localization takes time, bot motions and time take from sending a move command until the bot starts moving.
        ' Locations or time lines:
        'timeLocalizationStart - when localization starts
        'tbpDR (after mDRTracking derived)
        'timeLocalizationEnd - end of localization
        'timeChangeCommandSent -  com received from Moves worker indicating move now in progress or Moves worker detects a change in trajectory
        'tbpScanPose (reported)
        'tbpBotPose (when movement is detected)

        '-------------------------------------------------------------------------------
        If boolDebugCC Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "               subCourseCorrect:  START - ")
        ' The difference between this projected pose and tbpDR is the motion expected during the
        ' delay. That difference is added to the scan pose below.
        Dim tbpDRStartingPose As typeBotPose = ftnLocalizeUsingDeadReckoning(tbpDR, -sngCcDelayS, True)
        Dim tbpCcStartingPosePlanned As typeBotPose = tbpScanPose
        ' Example: tbpDR X 100, projected X 104, scan X 98 gives a planned start X of 102. Y is
        ' handled the same way.
        tbpCcStartingPosePlanned.Location.X += tbpDRStartingPose.Location.X - tbpDR.Location.X
        tbpCcStartingPosePlanned.Location.Y += tbpDRStartingPose.Location.Y - tbpDR.Location.Y
        ' The heading change from dead reckoning is added to the scan heading, and the sum is
        ' passed through ftnConvertTo360.
        tbpCcStartingPosePlanned.Orientation = ftnConvertTo360(tbpScanPose.Orientation + tbpDRStartingPose.Orientation - tbpDR.Orientation)
        ' When no path exists from the planned start to the destination, no move is commanded and
        ' speeds stay unchanged.
        If ftnGeneratePathToDestination(tbpDestination.Location, tbpCcStartingPosePlanned.Location) Then
            Dim tbpCcTarget As typeBotPose = ftnFindTargetPose(tbpCcStartingPosePlanned, tbpDestination.Location)
            If boolDebugCC Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subCourseCorrect: ##############  Course Correction :  ##############  ")
                frmDebug.subWriteLogs("       tbpBotPose =             " & tbpBotPose.Location.X & ", " & tbpBotPose.Location.Y & " at " & tbpBotPose.Orientation & " degrees.")
                frmDebug.subWriteLogs("       tbpDR =            " & tbpDR.Location.X & ", " & tbpDR.Location.Y & " at " & tbpDR.Orientation & " degrees.")
                frmDebug.subWriteLogs("       ScanPose =               " & tbpScanPose.Location.X & ", " & tbpScanPose.Location.Y & " at " & tbpScanPose.Orientation & " degrees.")
                frmDebug.subWriteLogs("       tbpStartingPoseDR =      " & tbpDRStartingPose.Location.X & ", " & tbpDRStartingPose.Location.Y & " at " & tbpDRStartingPose.Orientation & " degrees.")
                frmDebug.subWriteLogs("       tbpStartingPosePlanned = " & tbpCcStartingPosePlanned.Location.X & ", " & tbpCcStartingPosePlanned.Location.Y & " at " & tbpCcStartingPosePlanned.Orientation & " degrees.")
                frmDebug.subWriteLogs("       tbpCcTarget =            " & tbpCcTarget.Location.X & ", " & tbpCcTarget.Location.Y & " at " & tbpCcTarget.Orientation & " degrees.")
                frmDebug.subWriteLogs("       distance  =              " & ftnDistanceBetweenLocations_i(tbpCcTarget.Location, tbpCcStartingPosePlanned.Location))
                frmDebug.subWriteLogs("       tomTypeOfMoveCorrection = " & ftnTypeOfMove(tbpCcStartingPosePlanned, tbpCcTarget).ToString)
            End If
            ' Results older than 0.3 s from the back-dated start are dropped and only logged.
            If Now.Subtract(timeLocalizationStart).TotalSeconds < 0.3 Then
                ' Only CURVE corrections are sent. Any other move type returns without a command
                ' and skips the speed restore below.
                If ftnTypeOfMove(tbpCcStartingPosePlanned, tbpCcTarget) = TypeOfMove.CURVE Then
                    ftnBotCurve(tbpCcStartingPosePlanned, tbpCcTarget)
                    ' The delay becomes the mean of its old value and (time since localization
                    ' start minus ftnElapsedTimeS()). Example: old 0.15 and new sample 0.25 give
                    ' 0.2.
                    sngCcDelayS = (sngCcDelayS + Now.Subtract(timeLocalizationStart).TotalSeconds - ftnElapsedTimeS()) / 2
                Else
                    Exit Sub
                End If
            Else
                ' This log line is written even when boolDebugCC is off.
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "               subCourseCorrect:  Delay from timeLocalizationStart - " & Now.Subtract(timeLocalizationStart).TotalSeconds)
                Exit Sub
            End If
            ' Reached only after a curve is sent. Velocity and acceleration are reset to their
            ' maxima before speeds are recalculated.
            sngBotLinearVelocity_cmps = sngBotLinearVelocityMax_cmps
            sngBotLinearAcceleration_cmps2 = sngBotLinearAccelerationMax_cmps2
            subRecalculateBotSpeeds()
        Else
            If boolDebugCC Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "               subCourseCorrect:  No Path Found ")
        End If

    End Sub
End Module
