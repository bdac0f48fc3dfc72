''' <summary>
''' Periodically drives the robot to one fixed map coordinate, spins it in place taking photos if it
''' got there, then docks it, repeating until boolPatrolMode is cleared or boolShutDown is set.
''' subPatrolTop owns the timing loop and calls subPatrolPirouette after a successful drive. Both
''' work through shared module-level state: tbpBotPose is read and overwritten by driving and
''' localization, and boolApiTakePhoto signals the video thread. The loop checks the clock every 5
''' seconds, so a patrol may start up to 5 seconds after its interval ends.
''' </summary>
Module modPatrol

    Public Sub subPatrolTop(ByRef tmcPatrolDestination As typeMapCoordinate, ByRef intPatrolInterval_min As Integer)
        Try
            Dim timeLastPatrolStarted As Date
            Dim boolArrived As Boolean

            subSpeak("play phrase 'Patrol Mode enabled.'")

            If boolEnableVideo = False Or frmVideo.Visible = False Then
                ' Video is turned on unless the Vector robot is selected with simulated movement.
                boolEnableVideo = Not (boolVectorSelected And boolSimulatedMovement)
                boolVideoStart = boolEnableVideo
            End If

            ' The first patrol waits a full interval: with 30 minutes, it starts about 30 minutes
            ' after entry.
            timeLastPatrolStarted = Now
            boolPatrolMode = True
            While boolPatrolMode And boolShutDown = False
                '=================================================================================
                '       Start patrols periodically (every intPatrolInterval_min minutes)
                If Now > timeLastPatrolStarted.AddMinutes(intPatrolInterval_min) Then
                    subSpeak("play phrase 'STARTING PATROL.'")
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " subPatrolTop:  ######################### STARTING PATROL  ")
                    ' The timer resets when a patrol starts, not when it ends, so a patrol longer
                    ' than the interval is followed by the next one right after docking.
                    timeLastPatrolStarted = Now


                    boolArrived = ftnDriveToDestinationTop( _
                    tbpBotPose, _
                    ftnConvertToPose(tmcPatrolDestination, 0), _
                    False, _
                    6, _
                    False)


                    If boolArrived Then
                        subPatrolPirouette()
                    End If

                    ' Docking happens whether or not the destination was reached.
                    frmDock.subDock()
                End If

                '================================================================================
                '       Wait 5 seconds before looking for a new command
                subWait_ms(5000)

            End While

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION In subPatrolTop :  " & ex.ToString)
        End Try
    End Sub

    Public Sub subPatrolPirouette()
        Dim intNumberOfTurns As Integer
        Dim intTurnCounter As Integer
        Dim intSleepTime_ms As Integer

        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subPatrolPirouette :  START ")

        tomTypeOfMovePlanned = TypeOfMove.TURN

        ' With the 60° field of view this gives 12. The loop runs 0 To 12, so 13 turns of 30° each
        ' cover 390°.
        intNumberOfTurns = Math.Round(360 / sngCameraFOV * 2)

        For intTurnCounter = 0 To intNumberOfTurns
            intSleepTime_ms = 1000
            subWait_ms(intSleepTime_ms)

            ' The flag asks the video thread for a photo. The waits of 1 second on each side give
            ' it time to act before the robot turns.
            boolApiTakePhoto = True

            intSleepTime_ms = 1000
            subWait_ms(intSleepTime_ms)

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subPatrolPirouette :  boolApiTakePhoto = " & CStr(boolApiTakePhoto))

            intDrivingSequenceNumber = intDrivingSequenceNumber + 1



            ftnBotTurnToOrientation(tbpBotPose, ftnConvertTo360(tbpBotPose.Orientation + Int(sngCameraFOV / 2)))

            ' The robot re-localizes after every turn, and the result replaces the shared pose
            ' used for the next turn.
            tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)

        Next

        intSleepTime_ms = 1000
        subWait_ms(intSleepTime_ms)

        boolApiTakePhoto = True

        subRestoreModesAndSpeeds()
    End Sub

End Module
