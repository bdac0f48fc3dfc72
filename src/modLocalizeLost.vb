Module modLocalizeLost
    ''' <summary>
    ''' Module-level guard so only one recovery runs at a time. It is cleared after a recovery and
    ''' in the exception handler.
    ''' </summary>
    Private boolLostRecoveryBusy As Boolean = False
    Private ReadOnly objLostRecoveryLock As New Object

    Function ftnLostRecoveryTop(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose

        Try

            ftnLostRecoveryTop = tbpEstimatedPose
            ' A caller waits at most three minutes for a running recovery. If the flag is still
            ' set after that, the test below skips recovery and the input pose is returned.
            Dim dtNow As DateTime = Now.AddMinutes(3)


            While boolLostRecoveryBusy And Now < dtNow And boolShutDown = False
                modUtilities.subWait_ms(intMillseconds:=15) 'wait for pending recovery to finish
            End While

            ' Recovery proceeds only when the bot is lost, not stopped or shutting down, no other
            ' recovery is busy, and vector mode is not selected. Otherwise the input pose comes
            ' back unchanged.
            Dim boolClaimed As Boolean = False
            SyncLock objLostRecoveryLock
                If ftnIAmLost(tbpEstimatedPose:=tbpEstimatedPose) AndAlso boolStop = False AndAlso boolShutDown = False AndAlso
                    boolLostRecoveryBusy = False AndAlso boolVectorSelected = False Then
                    boolLostRecoveryBusy = True
                    boolClaimed = True
                End If
            End SyncLock
            If boolClaimed Then

                If boolHeroSelected Then
                    'in case of kidnaping attempt a full 360 scan rather than use the cliffs, lift, charge contact and kinect
                    ftnLostRecoveryTop.OrientationUncertainty = Math.Max(35, ftnLostRecoveryTop.OrientationUncertainty + 10)
                    ftnLostRecoveryTop.LocationUncertainty.X += 10
                    ftnLostRecoveryTop.LocationUncertainty.Y += 10
                    ftnLostRecoveryTop = modBotMovementControl.ftnGetUnStuck(tbpEstimatedPose:=ftnLostRecoveryTop, tomTypeOfMove:=TypeOfMove.FWD)
                    ftnLostRecoveryTop = modLocalizeTop.ftnLocalizeTop(tbpEstimatedPose:=ftnLostRecoveryTop, intParticleNumber:=intBestParticle, boolGoodLocalization:=False)
                Else
                    ' Up to three attempts with widening bands: 60/40, then 140/65, then 170/120.
                    ' Each later attempt runs only if the bot is still lost and neither stopped
                    ' nor shutting down.
                    ftnLostRecoveryTop.OrientationUncertainty = 60
                    ftnLostRecoveryTop.LocationUncertainty.X = 40
                    ftnLostRecoveryTop.LocationUncertainty.Y = ftnLostRecoveryTop.LocationUncertainty.X
                    ftnLostRecoveryTop = ftnLostRecovery(tbpEstimatedPose:=ftnLostRecoveryTop)
                    If ftnIAmLost(ftnLostRecoveryTop) AndAlso boolStop = False AndAlso boolShutDown = False Then
                        ' Pause of 1.5 s before the wider search.
                        modUtilities.subWait_ms(intMillseconds:=1500)
                        ftnLostRecoveryTop.OrientationUncertainty = 140
                        ftnLostRecoveryTop.LocationUncertainty.X = 65
                        ftnLostRecoveryTop.LocationUncertainty.Y = ftnLostRecoveryTop.LocationUncertainty.X
                        ftnLostRecoveryTop = ftnLostRecovery(tbpEstimatedPose:=ftnLostRecoveryTop)
                    End If
                    If ftnIAmLost(ftnLostRecoveryTop) AndAlso boolStop = False AndAlso boolShutDown = False Then
                        modUtilities.subWait_ms(intMillseconds:=1500)
                        ftnLostRecoveryTop.OrientationUncertainty = 170
                        ftnLostRecoveryTop.LocationUncertainty.X = 120
                        ftnLostRecoveryTop.LocationUncertainty.Y = ftnLostRecoveryTop.LocationUncertainty.X
                        ftnLostRecoveryTop = ftnLostRecovery(tbpEstimatedPose:=ftnLostRecoveryTop)
                    End If
                    ' After all three attempts fail, the bot is stopped and boolStop is set. The
                    ' phrase is spoken only if the bot was not already stopped, so it is not
                    ' repeated.
                    If ftnIAmLost(ftnLostRecoveryTop) AndAlso boolStop = False AndAlso boolShutDown = False Then
                        'admit that the bot is lost but give the driving function a chance to recover by proceeding to the destination
                        frmDebug.subWriteLogs($"{intDrivingSequenceNumber} : HELP!  I'm lost - ")
                        strStatusDriving = $"{intDrivingSequenceNumber} : HELP!  I'm lost -"
                        modBotMovementControl.ftnBotStop(tbpEstimatedPose:=tbpBotPose, intPowerStopped:=intPowerStopped)
                        If boolStop = False Then
                            modUtilities.subSpeak(strCommand:="play phrase 'I give up'")
                        End If
                        boolStop = True
                    ElseIf boolStop = False AndAlso boolShutDown = False Then
                        modUtilities.subSpeak(strCommand:="play phraseA 'Ok. I know where I am.'")
                    End If
                End If

                boolDrivingToDestination = False
                ' Not reached when an exception is thrown; the handler clears the flag instead.
                boolLostRecoveryBusy = False
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs($"{modUtilities.ftnElapsedTimeS} EXCEPTION in ftnLostRecoveryTop :  {ex.ToString}")
            boolLostRecoveryBusy = False
        End Try

    End Function

    ''' <summary>
    ''' Always False in SLAM mode or during shutdown. Lost means a factor above 1200, heading
    ''' uncertainty above 40 degrees, or X plus Y above 50; for example, 30 and 25 give 55, which
    ''' counts as lost.
    ''' </summary>
    Function ftnIAmLost(ByVal tbpEstimatedPose As typeBotPose) As Boolean

        ftnIAmLost = False
        If boolSlamMode = False AndAlso (boolShutDown = False) Then
            If ftnPoseUncertaintyFactor(tbpPose:=tbpEstimatedPose) > 1200 OrElse tbpEstimatedPose.OrientationUncertainty > 40 OrElse (tbpEstimatedPose.LocationUncertainty.X + tbpEstimatedPose.LocationUncertainty.Y) > 50 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Private Function ftnLostRecovery(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose

        ftnLostRecovery = tbpEstimatedPose
        Dim shtScannerFOV_sampleNum As Int16  'the number of scans needed to orient 
        Dim shtScanTurnAngle As Int16  'the angle to turn between scans
        Dim tbpTurnPose As typeBotPose
        Dim intAttempts As Int16

        Try
            ftnLostRecovery = tbpEstimatedPose

            If boolStop = False AndAlso boolShutDown = False Then
                If ftnScannerConnected() Then
                    ' Number of turns to cover a full circle. A 60 degree field of view gives 6
                    ' scans 60 degrees apart. CType rounds, so a 70 degree view gives 5.
                    shtScannerFOV_sampleNum = CType((360 / sngScanFOV), Int16) 'how many scans will fit into 360 degrees
                    shtScanTurnAngle = CType(sngScanFOV, Int16)
                Else
                    shtScannerFOV_sampleNum = CType((360 / sngCameraFOV), Int16) 'how many scans will fit into 360 degrees
                    shtScanTurnAngle = CType(sngCameraFOV, Int16)
                End If

                modUtilities.subSpeak(strCommand:="play phraseA 'i am lost'")
                frmDebug.subWriteLogs(strDebugText:="@@@@@@@@@@@@@@@@ I'm lost, Attempting recovery........@@@@@@@@@@@@@@@@@@ ")

                ftnLostRecovery = modBotMovementControl.ftnGetUnStuck(tbpEstimatedPose:=ftnLostRecovery, tomTypeOfMove:=TypeOfMove.FWD)

                'Reset the bot orientation uncertainty as if it were just calibrated
                ftnLostRecovery.LocationUncertainty = tbpEstimatedPose.LocationUncertainty
                ftnLostRecovery.OrientationUncertainty = tbpEstimatedPose.OrientationUncertainty
                ftnLostRecovery = modLocalizeTop.ftnLocalizeTop(tbpEstimatedPose:=ftnLostRecovery, intParticleNumber:=intBestParticle, boolGoodLocalization:=False)

                intAttempts = 0
                ' The attempt limit caps the loop at about one full turn. The loop runs only while
                ' driving to a destination or docking.
                Do While ftnIAmLost(tbpEstimatedPose:=ftnLostRecovery) And intAttempts < shtScannerFOV_sampleNum And boolStop = False And boolShutDown = False And (boolDrivingToDestination Or boolDockMode)

                    'take scans until the bot is no longer lost: rotate the laser scanner and the bot to draw in the best orientation match

                    'MODIFY the bot reference pose
                    modUtilities.subCheckForPause() 'do not attempt recovery if paused
                    'turn to a new orientation to recover
                    'NOTE: the bot only turns to refresh the scanner and kinect values.  
                    'It doesn't matter which direction it turns but turning to the right is the default
                    tbpTurnPose = ftnLostRecovery
                    ' Turns by one field of view, wrapped to 0..360.
                    tbpTurnPose.Orientation = modUtilities.ftnConvertTo360(sngAngle:=ftnLostRecovery.Orientation + shtScanTurnAngle)
                    ftnLostRecovery = modBotMovementControl.ftnBotTurn(tbpEstimatedPose:=ftnLostRecovery, boolRestrictConsecutiveTurns:=False, tbpTargetPose:=tbpTurnPose)

                    ' tbpBotPose is updated after each step so that other code reading it sees the
                    ' latest pose during recovery.
                    tbpBotPose = ftnLostRecovery
                    modUtilities.subWait_ms(500)
                    ' Uncertainty is reset to the input bands before each localization, so every
                    ' scan searches as widely as the first.
                    ftnLostRecovery.LocationUncertainty = tbpEstimatedPose.LocationUncertainty
                    ftnLostRecovery.OrientationUncertainty = tbpEstimatedPose.OrientationUncertainty
                    tbpBotPose = ftnLostRecovery
                    'NO NEED TO UPDATE THE PATH ANGLE: tbpBotPose.Path
                    'JUST LOCALIZE IN THIS FUNCTION AND RETURN
                    ftnLostRecovery = modLocalizeTop.ftnLocalizeTop(tbpEstimatedPose:=tbpBotPose, intParticleNumber:=intBestParticle, boolGoodLocalization:=False)
                    tbpBotPose = ftnLostRecovery
                    ftnLostRecovery = ftnRefineLocalization(tbpEstimatedPose:=ftnLostRecovery)
                    tbpBotPose = ftnLostRecovery
                    intAttempts += 1S
                Loop

                ' If no route can be planned from the new pose, the original input pose is
                ' returned and the localization result is discarded.
                If ftnGeneratePathToDestination(tmcDestination:=tbpDestination.Location, tmcStartLocation:=tbpBotPose.Location) = False Then
                    ftnLostRecovery = tbpEstimatedPose  'set the Pose to the original pose because no path could be generated 
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs($"{modUtilities.ftnElapsedTimeS} EXCEPTION in ftnLostRecovery :  {ex.ToString}")
        End Try
    End Function

    Function ftnRefineLocalization(ByVal tbpEstimatedPose As typeBotPose) As typeBotPose

        Try
            ftnRefineLocalization = tbpEstimatedPose
            ' Refinement runs only with RCC enabled and no scanner connected.
            If boolEnableRcc And ftnScannerConnected() = False And boolStop = False And boolShutDown = False Then   'attempt to refine localization to clear the skewed bot toward the back of the navigator to avoid an arch duydy
                Dim boolInhibitRcc As Boolean = False
                For i As Integer = 1 To 3 'needed to resolve scanner Noise and find the martian case.  8/31/2018: was 6

                    ' Localizes again only while heading uncertainty lies strictly between 20 and
                    ' 55 degrees; outside that range the loop does nothing.
                    If (ftnRefineLocalization.OrientationUncertainty > 20 AndAlso ftnRefineLocalization.OrientationUncertainty < 55) AndAlso (boolStop = False) Then
                        ftnRefineLocalization = modLocalizeTop.ftnLocalizeTop(tbpEstimatedPose:=ftnRefineLocalization, intParticleNumber:=intBestParticle, boolGoodLocalization:=boolInhibitRcc)
                    End If

                Next i
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs($"{modUtilities.ftnElapsedTimeS} EXCEPTION in ftnRefineLocalization :  {ex.ToString}")
        End Try
    End Function

End Module
