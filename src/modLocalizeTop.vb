''' <summary>
''' Estimates the robot's pose from a scan-based localization and, when needed, a visual-landmark
''' localization, then validates the result and stores it in the shared tbpBotPose. subLocalizeTop
''' is the entry point: it passes the current pose through ftnLocalizeTop and writes it back,
''' logging any exception. ftnLocalizeTop chooses the scan method by SLAM mode, consults landmarks
''' only when the scan failed or looks uncertain, and averages both poses when both succeed.
''' subWriteLocalizationResult logs the outcome and sets the driving status text.
''' boolLocalizationInProgress is raised during the work and cleared before each return.
''' </summary>
Module modLocalizeTop
    Public Sub subLocalizeTop()
        Try
            ' The success flag is passed as a literal, so the ByRef result is discarded here.
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subLocalizeTop :  " & ex.ToString)
        End Try
    End Sub

    Public Function ftnLocalizeTop(tbpEstimatedPose As typeBotPose, ByRef intParticleNumber As Integer, ByRef boolGoodLocalization As Boolean) As typeBotPose
        Try
            Dim tbpBest As typeBotPose = tbpEstimatedPose
            Dim tbpPose As typeBotPose
            Dim tbpLMPose As typeBotPose
            ' Starts as failure and becomes true only if a scan or landmark pass succeeds.
            boolGoodLocalization = False

            ' During simulated movement, shutdown or stop, tbpBest stays at the incoming estimate
            ' and only goes through the final validation.
            If Not boolSimulatedMovement And Not boolShutDown And Not boolStop Then
                boolLocalizationInProgress = True

                'convert orientation between 0 and 360
                tbpEstimatedPose.Orientation = ftnConvertTo360(tbpEstimatedPose.Orientation)

                Dim boolGoodLocalization2Dscan As Boolean = False
                Dim boolGoodLocalizationLM As Boolean = False
                Dim sngError1 As Single = 0

                strStatusDriving = intDrivingSequenceNumber & ":  Localize = "

                ' In this branch the pose already held in tbpBotPose is taken as a good landmark
                ' result, and no scan pass runs, so tbpPose keeps its default value.
                If boolVectorSelected Then
                    ftnSendCommand("localize")
                    tbpLMPose = tbpBotPose
                    boolGoodLocalizationLM = True
                ElseIf boolKinectConnected Or boolURGConnected Or (boolBotConnected And boolHeroSelected) Then
                    If boolHeroSelected Then
                        ftnGetHeroScanVectors()
                    ElseIf (boolBeamsSetToMax Or Not boolUrgLaserOn) And boolURGConnected Then
                        'make sure beams at max if using licensed URG vector engine
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeTop :  boolBeamsSetToMax / boolUrgLaserOn = " & boolBeamsSetToMax & " / " & boolUrgLaserOn)
                        Call subWait_ms(300)
                    End If

                    ' Both methods report success and a scan error back through their ByRef
                    ' arguments.
                    If boolSlamMode Then
                        tbpPose = ftnLocalizeRBPF_Top(tbpEstimatedPose, boolGoodLocalization2Dscan, sngError1) ' Use less accurate but reliable cdf (Monte Carlo) localization
                    Else
                        tbpPose = ftnLocalizeFrom2DScanTop(tbpEstimatedPose, 0, boolGoodLocalization2Dscan, sngError1)
                    End If

                    ' Vector display flags are only updated while the robot is stationary.
                    If Not tmiMoveInfo.boolBotIsMoving Then
                        boolShowGreenVectors = boolGoodLocalization2Dscan
                        boolShowVectors = True
                    End If
                End If

                ' AndAlso skips the second test when landmarks are disabled or disconnected, or
                ' when a scanner is connected and SLAM or an arm grab is active. Inside it, Or
                ' does not short-circuit, so the uncertainty factor is computed even when the scan
                ' already failed.
                If boolEnableRcc And booRccConnected And Not (ftnScannerConnected() And (boolSlamMode Or frmArm.boolGetObjectBusy)) AndAlso 'skip if using RBPF and SLAM
                    (Not boolGoodLocalization2Dscan Or ftnPoseUncertaintyFactor(tbpPose) > 442) Then 'localize with LMs only if needed
                    tbpLMPose = ftnLocalizeUsingVisualLMsTop(tbpBest, tbpEstimatedPose, boolGoodLocalizationLM)
                End If

                boolGoodLocalization = boolGoodLocalization2Dscan Or boolGoodLocalizationLM

                ' Both succeeding gives an averaged pose; only one succeeding uses that pose
                ' alone.
                If boolGoodLocalization2Dscan And boolGoodLocalizationLM Then
                    tbpBest = ftnFindAvgPose(tbpPose, tbpLMPose, intParticleNumber, 0)
                ElseIf boolGoodLocalization2Dscan Then
                    tbpBest = tbpPose
                ElseIf boolGoodLocalizationLM Then
                    tbpBest = tbpLMPose
                End If

                If boolGoodLocalization Then
                    ' Validation can clear boolGoodLocalization through its ByRef argument; on
                    ' failure the incoming estimate is kept.
                    tbpBest = ftnValidatePose(tbpBest, tbpEstimatedPose, intBestParticle, boolGoodLocalization)
                Else
                    tbpBest = tbpEstimatedPose
                End If

                tbpBotPose = tbpBest
                If Not tmiMoveInfo.boolBotIsMoving Then subWriteLocalizationResult(boolGoodLocalization2Dscan, tbpPose, sngError1, tbpBest)
            Else
                If boolStop Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnLocalizeTop :  called when boolStop")
                End If
            End If

            ' This runs on every non-exception path, including the skipped one, so each returned
            ' pose has been validated.
            tbpBest = ftnValidatePose(tbpBest, tbpEstimatedPose, intBestParticle, True)

            If boolDebugLocalize2D Or boolDebugLM Then frmDebug.subWritePose(ftnElapsedTimeS() & " ftnLocalizeTop End :  ", tbpBest)
            boolLocalizationInProgress = False

            Return tbpBest
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnLocalizeTop :  " & ex.ToString)
            ' On any exception the caller gets its own estimate back unchanged.
            Dim pose As typeBotPose = tbpEstimatedPose
            boolLocalizationInProgress = False
            Return pose
        End Try
    End Function

    Public Sub subWriteLocalizationResult(ByRef boolGood2dLocalization As Boolean, ByRef tbp2dPose As typeBotPose, ByRef sngPoseError As Single, ByRef tbpFinal As typeBotPose)
        'this routine is used to write debug results for the localization, but also generates some strStatusDriving info
        If ftnScannerConnected() Then
            ' The error is shown as a fraction of sngUnacceptableError: an error of 3 against a
            ' limit of 6 shows 0.50, and values above 1.00 exceed the limit.
            strStatusDriving = "Scan Error =" & FormatNumber(sngPoseError / sngUnacceptableError, 2)

            frmDebug.subWritePose(ftnElapsedTimeS() & "       Pose Derived From Scanner  ", tbp2dPose)
            If boolGood2dLocalization Then
                frmDebug.subWriteLogs("                         Scan Error = " & FormatNumber(sngPoseError / sngUnacceptableError, 2) & "   (localization success)")
            Else
                frmDebug.subWriteLogs("                         Scan Error = " & FormatNumber(sngPoseError / sngUnacceptableError, 2) & "   (localization failed)")
            End If
        End If

        ' The final pose is logged whether or not a scanner is connected.
        frmDebug.subWritePose(ftnElapsedTimeS() & "       Pose Derived From All Data      ", tbpFinal)
    End Sub
End Module
