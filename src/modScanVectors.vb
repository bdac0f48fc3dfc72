' Turns raw readings from a Kinect depth camera or a URG serial scanner into the shared
' scan-vector ranges, and raises an event whose handlers run course correction, collision
' prediction and object detection. Beam angles must be computed before calibration coefficients,
' because each coefficient reads its beam's angle. Each reader loops on its own named thread and
' scales every raw range by that beam's coefficient. The readers share connection flags,
' boolBeamsSetToMax and timeVectorsProcessed. On any failure the ranges are set to the maximum,
' which makes the next pass reinitialise the sensor.
Imports System.Threading

Module modScanVectors


    Public Sub subCalculateScanBeamAngles()

        Try

            Dim sngAngleStep As Single
            Dim i As Integer

            ' The divisor is fixed at 640 whatever intScanVectorsMaxIndex is; for example, an FOV
            ' of 240 gives a step of 0.375 per beam.
            sngAngleStep = sngScanFOV / 640

            For i = 0 To intScanVectorsMaxIndex

                ' Beam 0 sits at +FOV/2 and angles fall as the index rises, then every angle is
                ' shifted by the offset; with FOV 240 and offset 0, beam 320 is at 120 - 0.375*320
                ' = 0.
                trvScanVectors(i).sngAngle = sngScanFOV / 2 - sngAngleStep * i + intScanOffsetDegrees

            Next i

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCalculateScanBeamAngles :  " & ex.ToString)
        End Try

    End Sub


    Public Sub subCalculateScanCalCoefficients()

        Try

            Dim sngDistanceCalibration As Single
            Dim sngCurveCorrection As Single
            Dim intIndex As Integer

            sngDistanceCalibration = (sngScannerCalibrate / 10) * 0.3937
            ' The curve term is normalised so that at the edge angle (|angle| = FOV/2) it equals
            ' sngScannerCurveAdjust.
            sngCurveCorrection = sngScannerCurveAdjust / ((sngScanFOV / 2) ^ 1.4)

            For intIndex = 0 To intScanVectorsMaxIndex

                ' The coefficient is the base scale at angle 0 and grows symmetrically with
                ' |angle|^1.4; for example, a curve adjust of 0.1 gives 1.1 times the base at
                ' either edge.
                sngScannerCalCoefficients(intIndex) = sngDistanceCalibration * (1 + sngCurveCorrection * ((Math.Abs(trvScanVectors(intIndex).sngAngle)) ^ 1.4))
            Next intIndex

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCalculateScanCalCoefficients :  " & ex.ToString)
        End Try

    End Sub

    Public Sub subSetBeamsToMax()
        Try
            ' Every range is set to the maximum, and boolBeamsSetToMax is raised; the reader loops
            ' test that flag to force a sensor restart.
            If boolDebugURG Or boolDebugKinect Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subSetBeamsToMax :  START")

            Dim index As Integer

            For index = 0 To intScanVectorsMaxIndex

                trvScanVectors(index).sngRange_i = intScanVectorsMaxRange_i

            Next index

            boolBeamsSetToMax = True


        Catch ex As Exception
            ' The flag is raised in the Catch as well, so a failed reset still triggers
            ' reconnection.
            boolBeamsSetToMax = True
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subSetBeamsToMax :  " & ex.ToString)
        End Try
    End Sub

    Public Class classGetScanVectors

        ''' <summary>
        ''' The handlers below are bound with Handles MyClass, so RaiseEvent runs all three
        ''' synchronously on the reader thread that raised it.
        ''' </summary>
        Public Shared Event evntVectorsReceived()

        ''' <summary>
        ''' Gives the time of the last processed scan; the readers compare against it before raising
        ''' the event. The URG reader refreshes it only when it actually raises the event.
        ''' </summary>
        Public Shared timeVectorsProcessed As Date

        Public Shared Sub subGetKinectScanVectors()

            Dim arrKinectPixels() As Microsoft.Kinect.DepthImagePixel

            Try

                'Initialize variables
                ReDim arrKinectPixels(INT_KINECT_PIXELS - 1)

                ' Initialize Variables
                ReDim arrKinectPixels(INT_KINECT_PIXELS - 1)
                Thread.CurrentThread.Name = "GetKinectScanVectors"

                ' The loop also ends when either selection flag is set; after it ends, the thread
                ' finishes.
                Do Until boolShutDown Or boolHeroSelected Or boolVectorSelected

                    ' ### Get thread to sleep / wakeup upon request ###

                    If (Not boolKinectConnected And Not boolURGConnected) Or (boolBeamsSetToMax And boolKinectConnected) Then

                        ' Connect to Kinect
                        If boolBeamsSetToMax And boolKinectConnected Then ftnKinectStop()
                        ' Reinitialises when no sensor is connected, or when the beams were reset
                        ' while the Kinect was running; in that case the sensor is stopped first,
                        ' and the reset flag is then cleared.
                        boolKinectConnected = ftnKinectInitializeTop()
                        boolBeamsSetToMax = False

                    End If

                    ' Read Kinect
                    If boolKinectConnected AndAlso K_Sensor.IsRunning And Not boolShutDown And Not boolURGConnected Then

                        ' Priority is raised only while frames are being read, and lowered to
                        ' BelowNormal in the idle branch.
                        Thread.CurrentThread.Priority = ThreadPriority.AboveNormal

                        If boolDebugKinect Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetKinectScanVectors:  START")

                        ' Waits up to 100 ms for a frame; a timeout yields Nothing, and this pass
                        ' then does no processing.
                        Using s = K_Sensor.DepthStream.OpenNextFrame(100)
                            If Not s Is Nothing Then

                                If boolDebugKinect Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetKinectScanVectors:  CopyDepthImagePixelDataTo")
                                s.CopyDepthImagePixelDataTo(arrKinectPixels)

                                ' Extract Scan Vector Information
                                Dim intStart As Integer = intBeamStep
                                ' intBeamStep skips beams to save work, and skipped beams keep
                                ' their previous ranges; SLAM mode reads every beam.
                                If boolSlamMode Then intStart = 1

                                For intIndex = 0 To intScanVectorsMaxIndex Step intStart
                                    ' Reads consecutive pixels in reverse, so beam 0 takes pixel
                                    ' 205438 and beam 10 takes pixel 205428.
                                    trvScanVectors(intIndex).sngRange_i = arrKinectPixels(205438 - 1 * intIndex).Depth
                                    trvScanVectors(intIndex).sngRange_i = trvScanVectors(intIndex).sngRange_i * sngScannerCalCoefficients(intIndex)
                                    ' A range above the maximum is zeroed rather than clamped.
                                    If trvScanVectors(intIndex).sngRange_i > intScanVectorsMaxRange_i Then trvScanVectors(intIndex).sngRange_i = 0
                                Next intIndex

                                ' The event fires only if the previous frame was under 5 s ago, so
                                ' the first frame after a long gap just restarts the timer.
                                If Now.Subtract(timeVectorsProcessed).TotalSeconds < 5 Then
                                    boolBeamsSetToMax = False
                                    RaiseEvent evntVectorsReceived()
                                End If

                                timeVectorsProcessed = Now

                            End If

                        End Using

                    Else
                        If Not boolShutDown Then
                            If boolDebugKinect Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetKinectScanVectors: Kinect not connected  or shutdown  or URG connected")
                            Thread.CurrentThread.Priority = ThreadPriority.BelowNormal
                            Thread.Sleep(100)
                            ' Idles for up to 60 s, polling every 500 ms, and wakes early on
                            ' shutdown, guard mode, continuous scanning or localisation.
                            Dim WaitTime As Date = Now.AddSeconds(60)
                            Do While Now < WaitTime And Not boolShutDown And Not boolGuardMode And Not classScanner.chkContinuous.Checked And Not boolLocalizationInProgress

                                Thread.Sleep(500)

                            Loop
                        End If

                    End If

                Loop

                frmDebug.subWriteLogs("subGetKinectScanVectors - END !!! ")

            Catch ex As Exception
                ' The thread ends here: it logs the exception, then resets the beams to the
                ' maximum.
                frmDebug.subWriteLogs(" EXCEPTION in subGetKinectScanVectors - :  " & ex.ToString)

                subSetBeamsToMax()

            End Try

        End Sub

        Public Shared Sub subGetURGScanVectors()
            Dim lstIntScanVectorLengths As New List(Of Integer)

            Try
                Thread.CurrentThread.Priority = ThreadPriority.AboveNormal
                'Initialize other variables
                Thread.CurrentThread.Name = "GetURGScanVectors"

                ' The loop also stops once the Kinect is connected, so the Kinect takes over from
                ' the URG.
                Do Until boolShutDown Or boolHeroSelected Or boolKinectConnected Or boolVectorSelected

                    ' ### Get thread to sleep / wakeup upon request ###
                    If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ==================================== subGetURGScanVectors: START  ")
                    ' Reconnects when not connected, when the beams were reset, or when the laser
                    ' is off.
                    If Not boolURGConnected Or (boolURGConnected And (boolBeamsSetToMax Or Not boolUrgLaserOn)) Then

                        ' Connect to URG
                        boolURGConnected = ftnURGInitializeTop()
                        If boolURGConnected Then
                            boolBeamsSetToMax = False
                        Else
                            ' The sleep happens only on a failed connect, which paces the retries.
                            Thread.Sleep(500)
                        End If

                    End If

                    ' Read URG
                    If boolURGConnected And boolUrgLaserOn Then
                        If comURG.IsOpen Then

                            Dim strCmd As String

                            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: Request data ===================================  ")
                            strCmd = "GD0044072501"

                            ' A reply counts as valid only if it is not the literal ERROR and is
                            ' at least 2134 characters long; otherwise the beams are reset.
                            Dim strUrgDataReceived As String = ftnUrgXmit(strCmd, 2134, 300)

                            If strUrgDataReceived <> "ERROR" And strUrgDataReceived.Length >= 2134 Then
                                If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: data received  ")

                                ' Splits the reply on line feeds; lines from index 3 onward are
                                ' joined after each loses its last character, and empty lines are
                                ' skipped so Substring never gets a negative length.
                                Dim arrSplitStrings() As String = strUrgDataReceived.Split(vbLf)

                                Dim strUrgDataFiltered As String = ""
                                lstIntScanVectorLengths.Clear()

                                ' Strip out the extra data (leave the first three lines, reading only the fourth line
                                For intIndex As Integer = Math.Min(3, arrSplitStrings.Length) To Math.Max(arrSplitStrings.Length - 1, 0)
                                    If arrSplitStrings(intIndex).Length > 0 Then
                                        strUrgDataFiltered &= arrSplitStrings(intIndex).Substring(0, arrSplitStrings(intIndex).Length - 1).ToString
                                    End If
                                Next

                                ' Each value is decoded from three characters of the joined text.
                                lstIntScanVectorLengths.AddRange(ftnDecodeStr(strUrgDataFiltered))

                                ' Extract Scan Vector Information
                                Dim intStart As Integer = intBeamStep
                                ' Object-detect mode also reads every beam.
                                If boolSlamMode Or boolDetectObjectMode Then intStart = 1

                                For intIndex = 0 To intScanVectorsMaxIndex Step intStart
                                    ' The index is reversed (beam 0 reads entry 660). A zero
                                    ' reading falls back to neighbour 661 and then to 659; if all
                                    ' three are zero, the range stays 0 after scaling.
                                    trvScanVectors(intIndex).sngRange_i = lstIntScanVectorLengths(660 - intIndex)
                                    If trvScanVectors(intIndex).sngRange_i = 0 Then trvScanVectors(intIndex).sngRange_i = lstIntScanVectorLengths(661 - intIndex)
                                    If trvScanVectors(intIndex).sngRange_i = 0 Then trvScanVectors(intIndex).sngRange_i = lstIntScanVectorLengths(659 - intIndex)
                                    trvScanVectors(intIndex).sngRange_i = trvScanVectors(intIndex).sngRange_i * sngScannerCalCoefficients(intIndex)
                                Next intIndex

                                ' Scans more than 0.4 s apart, or any scan while boolHeroSelected
                                ' is set, reset the beams instead of raising the event.
                                If Now.Subtract(timeVectorsProcessed).TotalSeconds < 0.4 And Not boolHeroSelected Then
                                    boolBeamsSetToMax = False
                                    timeVectorsProcessed = Now
                                    RaiseEvent evntVectorsReceived()
                                Else
                                    subSetBeamsToMax()
                                End If

                            Else
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: ERROR - ftnUrgXmit = failed . strUrgDataReceived = " & strUrgDataReceived)
                                subSetBeamsToMax()
                            End If
                        Else
                            frmDebug.subWriteLogs(" subGetURGScanVectors:  comURG is not open ")
                            subSetBeamsToMax()
                            ' With the port found closed, the beams are reset and the port is
                            ' closed before a short sleep.
                            ftnUrgClose()
                            Thread.Sleep(100)

                        End If

                    Else
                        If Not boolURGConnected Then

                            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: URG not connected   ")
                            Thread.Sleep(100)
                            Dim WaitTime As Date = Now.AddSeconds(60)
                            Thread.CurrentThread.Priority = ThreadPriority.BelowNormal
                            ' Idles for up to 60 s, polling every 100 ms, and wakes on shutdown,
                            ' detection mode, a live laser connection, continuous scanning,
                            ' localisation, driving or movement.
                            Do While Now < WaitTime And Not boolShutDown And Not boolDetectObjectMode And Not (boolURGConnected And boolUrgLaserOn) And Not classScanner.chkContinuous.Checked And Not boolLocalizationInProgress And Not boolDrivingToDestination And Not tmiMoveInfo.boolBotIsMoving
                                Thread.Sleep(100)

                            Loop

                        Else

                            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: Laser is off   ")
                            Thread.Sleep(100)
                        End If
                    End If

                    If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subGetURGScanVectors: END  ")

                Loop

            Catch ex As Exception
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subGetURGScanVectors :  " & ex.ToString)
                ' The port is closed before the beams are reset, and the thread then ends.
                ftnUrgClose()
                subSetBeamsToMax()

            End Try

        End Sub

        Public Shared Sub subStartCourseCorrection() Handles MyClass.evntVectorsReceived
            ' While a real robot moves in SLAM mode, the pose is replaced by ftnLocalizeRBPF_Top's
            ' result instead of running course correction.
            If boolSlamMode And Not boolSimulatedMovement And tmiMoveInfo.boolBotIsMoving And Not boolLocalizationInProgress Then
                tbpBotPose = ftnLocalizeRBPF_Top(tbpBotPose, False, 0.0)
            Else
                ' Correct position and direction
                subCourseCorrection_Top()
            End If

        End Sub

        Public Shared Sub subStartCollisionPredictAndDetect() Handles MyClass.evntVectorsReceived
            subCollisionPredictAndDetect()
        End Sub

        Public Shared Sub subStartObjectDetect() Handles MyClass.evntVectorsReceived
            subObjectDetect()
        End Sub

        ''' <summary>
        ''' Input shorter than 1980 characters yields 664 zeros, which keeps the reader's index 661
        ''' within range. Otherwise each three-character group gives one value; because the loop
        ''' bound includes the length, an input whose length divides by 3 also gets a trailing 0
        ''' from an empty substring.
        ''' </summary>
        Public Shared Function ftnDecodeStr(strUrgDataReceivedLine As String) As List(Of Integer)

            Dim lstScanVectorLengths As New List(Of Integer)

            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDecodeStr: START " & strUrgDataReceivedLine.Length)

            ' Short data yields 664 zero ranges instead of decoded ones.
            If strUrgDataReceivedLine.Length < 1980 Then
                frmDebug.subWriteLogs(" ftnDecodeStr: ERROR ERROR ERROR Incomplete URG data received " & strUrgDataReceivedLine.Length)
                frmDebug.subWriteLogs(" ftnDecodeStr:                strUrgDataReceivedLine =  " & strUrgDataReceivedLine)
                For intIndex = 0 To 663
                    lstScanVectorLengths.Add(0)
                Next

            Else

                Dim intEnd As Integer = strUrgDataReceivedLine.Length
                Dim strSubstring As String = ""

                For intIndex As Integer = 0 To intEnd Step 3

                    ' At the last group, Substring(intIndex) takes whatever remains, which may be
                    ' fewer than three characters.
                    If intIndex < strUrgDataReceivedLine.Length - 3 Then
                        strSubstring = strUrgDataReceivedLine.Substring(intIndex, 3)
                    Else
                        strSubstring = strUrgDataReceivedLine.Substring(intIndex)
                    End If

                    lstScanVectorLengths.Add(ftnDecode(strSubstring))
                Next
            End If

            Return lstScanVectorLengths

        End Function

        ''' <summary>
        ''' Each character contributes six bits: it is offset by 48 and ORed in after the running
        ''' value shifts left 6. For example, "1" gives 1, and "10" gives 1&lt;&lt;6 | 0 = 64.
        ''' </summary>
        Public Shared Function ftnDecode(strSixBitEncode As String) As Integer

            ' Returns the value represented by the six-bit encoded characters read in

            Dim intDecodedValue As Integer
            Dim chrInput As Char

            intDecodedValue = 0

            For Each chrInput In strSixBitEncode

                intDecodedValue = intDecodedValue << 6
                ' The mask clears the low six bits, which the shift has already zeroed, before the
                ' new character is ORed in.
                intDecodedValue = intDecodedValue And &HFFFFFFC0
                intDecodedValue = intDecodedValue Or (Asc(chrInput) - 48)

            Next

            Return intDecodedValue

        End Function

    End Class

End Module
