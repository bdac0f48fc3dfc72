' Wraps Vector robot SDK calls for speech, battery reading, screen images and lift moves, logging
' through frmDebug. Each routine checks boolBotConnected before touching the robot and sets
' module-level flags that other code can poll. The two screen routines share
' boolCopyWindowToVectorScreenBusy, so a frame that arrives while another is being sent is
' dropped, not queued. ftnPutDown chains a direct lift lowering, a backward move and a raise
' through ftnArmHeight.
Imports Anki.Vector
Imports Anki.Vector.Events
Imports Anki.Vector.Types
Imports Anki.Vector.ExternalInterface
Imports Emgu.CV
Imports Emgu.CV.Structure

Imports System.Threading


Partial Public Module modIF_Vector

    Public Async Function ftnVectorSpeak(strTextToSpeak) As Tasks.Task(Of Boolean)

        frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnVectorSpeak :  " & strTextToSpeak)

        If boolBotConnected Then
            Await avrVector.Behavior.SayText(strTextToSpeak).ConfigureAwait(False)
        End If

        ' Set whether or not speech was sent, so code polling this flag is not left waiting when
        ' the robot is disconnected.
        boolVectorSpeakComplete = True

        Return True

    End Function


    Public Async Function ftnGetBattery() As Tasks.Task(Of Single)

        Dim batteryState As Types.BatteryState

        Try
            'get battery voltage
            If boolBotConnected Then
                batteryState = Await avrVector.ReadBatteryState().ConfigureAwait(False)

                sngBotBatteryVoltage = batteryState.BatteryVolts


                ' A reading of exactly 0 volts is treated as no battery, so the status text shows
                ' the placeholder instead of "0.0V".
                If sngBotBatteryVoltage = 0 Or boolBotConnected = False Then
                    sngBotBatteryVoltage = 0
                    strStatusBotVoltage = "   ??   "

                    'play sound that battery is missing
                    If boolBotConnected Then
                        Dim strCommand As String = "play phrase 'No power'"
                        subSpeak(strCommand)
                    End If
                Else
                    ' Formats to one decimal place, so 3.87 volts gives "Bot: 3.9V".
                    strStatusBotVoltage = "Bot: " & sngBotBatteryVoltage.ToString("N1") & "V"
                End If
            Else
                sngBotBatteryVoltage = 0
                strStatusBotVoltage = "   ??   "
            End If

            boolVectorBatteryComplete = True
            Return sngBotBatteryVoltage

        Catch ex As Exception

            sngBotBatteryVoltage = 0
            strStatusBotVoltage = "   ??   "

            ' Any failure while reading the battery also calls subStop before the exception is
            ' logged.
            subStop()
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnGetBattery :  " & ex.ToString())

            Return 0

        End Try

    End Function


    Public Async Sub subImageToVectorScreen(imgFrame As Image(Of Bgr, Byte), intDuration As Integer)

        Try

            ' A frame that arrives while another is still on screen is discarded, not queued.
            If boolCopyWindowToVectorScreenBusy Then Exit Sub

            boolCopyWindowToVectorScreenBusy = True

            'convert to bitmap for vector screen size
            Dim bmpFrame As Bitmap = imgFrame.ToBitmap(184, 96)

            'convert to rgb
            Dim Frame() As Byte = ftnConvertBitMapToRGB(bmpFrame)
            ' The resized 184x96 bitmap is no longer needed once its bytes are extracted.
            bmpFrame.Dispose()

            'send to bot 
            Await avrVector.Screen.DisplayImageRgb24(Frame, intDuration, True)
            ' Keeps the busy flag set for the display time, in milliseconds for Task.Delay, so a
            ' later frame cannot replace this one early.
            Await Task.Delay(intDuration)
            boolCopyWindowToVectorScreenBusy = False

        Catch ex As Exception

            boolCopyWindowToVectorScreenBusy = False

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subImageToVectorScreen :  " & ex.ToString())

        End Try

    End Sub

    Public Async Function ftnBmpToVectorScreen(bmpFrame As Bitmap, intDuration As Integer) As Tasks.Task(Of Boolean)

        Try

            ' Unlike subImageToVectorScreen, this clears the flag as soon as the image is sent. On
            ' an exception it falls through to End Function and returns the default False.
            If boolCopyWindowToVectorScreenBusy Then Return False

            boolCopyWindowToVectorScreenBusy = True

            'convert to rgb
            Dim Frame() As Byte = ftnConvertBitMapToRGB(bmpFrame)

            'send to bot 
            Await avrVector.Screen.DisplayImageRgb24(Frame, intDuration, True)

            boolCopyWindowToVectorScreenBusy = False
            Return True

        Catch ex As Exception

            boolCopyWindowToVectorScreenBusy = False

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnBmpToVectorScreen :  " & ex.ToString())

        End Try

    End Function


    Public Async Function ftnArmHeight(sngLiftHeight As Single, sngMaxAccel As Single, sngMaxSpeed As Single) As Tasks.Task(Of Boolean)
        Try

            ' Waits up to 5 s, polling every 60 ms, for the previous lift move to finish, and
            ' stops waiting at shutdown.
            Dim datTimeOut As Date = Now.AddSeconds(5)         ' set datTimeOut in case ActionResult gets screwed up
            Do While boolArmMoveComplete = False And datTimeOut > Now And boolShutDown = False
                subWait_ms(60)
            Loop

            If datTimeOut <= Now Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnArmHeight :  ERROR - timeOut")

            ' Clearing the flag marks this move as in progress, so other callers wait in the loop
            ' above.
            boolArmMoveComplete = False
            If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnArmHeight : Commanded Height =  " & sngLiftHeight)

            ' Formula for this is Radians=(Degrees-31)/57.3
            If boolBotConnected Then
                ' Nothing for a Single is 0, so an acceleration of 0 selects 10 for both values
                ' and also overrides the speed that was passed.
                If sngMaxAccel = Nothing Then
                    sngMaxAccel = 10.0
                    sngMaxSpeed = 10.0
                End If
                ' Converts with (h - 31) / 57.3, so 111 gives about 1.396 and 31 gives 0.
                Await avrVector.Behavior.SetLiftHeight((sngLiftHeight - 31) / 57.3, sngMaxAccel, sngMaxSpeed).ConfigureAwait(False)
                If boolDebugVectorIF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnArmHeight : Resulting Height =  " & avrVector.LiftHeightMm)
            End If

            boolArmMoveComplete = True
            ' Reports the connection state, not whether the lift reached the height.
            Return boolBotConnected

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnArmHeight :  " & ex.ToString())
            boolArmMoveComplete = True
            Return boolBotConnected

        End Try

    End Function


    Public Async Function ftnPutDown() As Task(Of Boolean)

        Try

            ' When disconnected or shutting down, nothing moves but True is still returned.
            If boolBotConnected = True And boolShutDown = False Then

                'stick arm off the ground 
                Await avrVector.Behavior.SetLiftHeight((1 - 31) / 57.3, 70, 70).ConfigureAwait(False)

                ' move back off the widget
                tomTypeOfMovePlanned = TypeOfMove.FWD
                tbpStartingPosePlanned = tbpBotPose
                ' The planned target keeps the current orientation, and its location is offset by
                ' (0, -5), matching the -5 passed to subMoveCommand.
                tbpTargetPosePlanned.Location = ftnLocationFromEstimatedPose(tbpBotPose, 0, -5)
                tbpTargetPosePlanned.Orientation = tbpBotPose.Orientation
                ftnSetMoveInfo(tomTypeOfMovePlanned, tbpStartingPosePlanned, tbpTargetPosePlanned, True)
                tomTypeOfMovePlanned = TypeOfMove.FWD
                subMoveCommand(-5)

                ' Goes through ftnArmHeight, which waits for any earlier lift move before raising
                ' to 111.
                Await ftnArmHeight(111, 10, 10).ConfigureAwait(False)

            End If

            Return True

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnPutDown :  " & ex.ToString())
            Return False

        End Try

    End Function

End Module
