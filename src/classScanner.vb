''' <summary>
''' Dialog for the laser scanner and depth-sensor settings: it copies the shared scanner settings
''' into its controls on load and writes user edits back, setting boolSettingsChanged. It recomputes
''' the beam angles or calibration coefficients as values change. A timer polls the connection flags
''' and shows which sensor is active in the status strip, and clicking the strip tries to connect
''' the URG first and the Kinect only after that. OK recomputes both derived tables and closes,
''' while Cancel reloads saved settings but keeps the current pose and landmarks.
''' </summary>
Public Class classScanner

    Private Sub frmScannerConfigure_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Visible = True
            ' Setting these controls in code raises their ValueChanged events, but those handlers
            ' act only when the control has focus, so loading writes nothing back and does not
            ' mark the settings as changed.
            updnOffsetX.Value = tmcScanVectorOffset.X
            updnOffsetY.Value = tmcScanVectorOffset.Y
            ' The slider stores the calibration factor times 100, so 1.25 shows as 125; the Scroll
            ' handler divides by 100 to undo this.
            sliderScannerRangeCalibrate.Value = CInt(sngScannerCalibrate * 100)
            ' The curve adjustment is shifted by 1 before scaling, so a value of -0.2 becomes (0.8
            ' × 100) = 80 on the slider.
            sliderScannerDepthCurveAdjust.Value = CInt((sngScannerCurveAdjust + 1) * 100)
            updnScannerOffsetDegrees.Value = intScanOffsetDegrees
            chkContinuous.Checked = False
            updnScannerOffsetDegrees.Value = intScanOffsetDegrees
            ' Starting the timer begins the periodic status polling, and the direct call below
            ' fills the label at once instead of waiting for the first tick.
            timerScanner.Enabled = True
            Call subReportScannerStatus()


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in frmScannerConfigure_Load :  " & ex.ToString)
        End Try
    End Sub

    ' Offset Programs
    Private Sub updnOffsetX_ValueChanged(sender As Object, e As EventArgs) Handles updnOffsetX.ValueChanged
        Try
            ' ContainsFocus separates a user edit from the assignment made in Load, so only real
            ' edits change the offset and raise the changed flag.
            If updnOffsetX.ContainsFocus Then
                tmcScanVectorOffset.X = updnOffsetX.Value
                boolSettingsChanged = True
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnOffsetX_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub updnOffsetY_ValueChanged(sender As Object, e As EventArgs) Handles updnOffsetY.ValueChanged
        Try
            If updnOffsetY.ContainsFocus Then
                tmcScanVectorOffset.Y = updnOffsetY.Value
                boolSettingsChanged = True
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnOffsetY_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    ' Range Calibrate
    Private Sub trbRangeCalibrate_Scroll(sender As Object, e As EventArgs) Handles sliderScannerRangeCalibrate.Scroll
        On Error Resume Next
        ' This handler has no focus check because Scroll is raised only by user interaction; for
        ' example, a slider value of 125 gives a factor of 1.25.
        sngScannerCalibrate = sliderScannerRangeCalibrate.Value / 100
        boolSettingsChanged = True
        ' The coefficients are recomputed on every scroll step so that the new calibration applies
        ' to scans right away.
        Call subCalculateScanCalCoefficients()
    End Sub
    Public Sub subRangeCaibrateChanged(sender As Object, e As EventArgs) Handles sliderScannerRangeCalibrate.ValueChanged
        Try
            ' This runs on every value change, including the one made in Load, so the label always
            ' matches the slider.
            RangeCalibrateLabel.Text = "Range Calibrate (" & sliderScannerRangeCalibrate.Value & ")"
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subRangeCaibrateChanged :  " & ex.ToString)
        End Try
    End Sub

    ' Scan Offset Degrees
    Private Sub updnScannerOffsetDegrees_ValueChanged(sender As Object, e As EventArgs) Handles updnScannerOffsetDegrees.ValueChanged
        Try
            If updnScannerOffsetDegrees.ContainsFocus Then
                intScanOffsetDegrees = updnScannerOffsetDegrees.Value
                ' The beam angles depend on the offset, so they are rebuilt at once rather than
                ' waiting for OK.
                Call subCalculateScanBeamAngles()
                boolSettingsChanged = True
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnScannerOffsetDegrees_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    ' Range Calibrate Depth 
    Private Sub sliderScannerDepthCurveAdjust_Scroll(sender As Object, e As EventArgs) Handles sliderScannerDepthCurveAdjust.Scroll
        On Error Resume Next
        If sliderScannerDepthCurveAdjust.ContainsFocus Then
            ' This reverses the scaling in Load, so a slider value of 80 gives 80/100 − 1 = −0.2.
            sngScannerCurveAdjust = sliderScannerDepthCurveAdjust.Value / 100 - 1
            boolSettingsChanged = True
            Call subCalculateScanCalCoefficients()
        End If
    End Sub
    Public Sub subRangeCurveChanged(sender As Object, e As EventArgs) Handles sliderScannerDepthCurveAdjust.ValueChanged
        Try
            CurveAdjustLabel.Text = "Curve Adjust (" & sliderScannerDepthCurveAdjust.Value & ")"
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subRangeCurveChanged :  " & ex.ToString)
        End Try
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Try
            DialogResult = System.Windows.Forms.DialogResult.Cancel
            ' The pose and landmark array are saved before the settings reload and restored
            ' afterwards, so Cancel reverts only the settings and keeps the robot's current
            ' position and map.
            Dim tbpBotPoseSave As typeBotPose = tbpBotPose
            Dim tlmLandMarkArraySave(128) As typeLandMark
            tlmLandMarkArraySave = tlmLandMarkArray
            ' The main form's Load Settings handler reads the stored settings again, discarding
            ' the edits made in this dialog.
            frmTorreRioTop.frmMain.mnuLoadSettings_Click(sender, e)
            tbpBotPose = tbpBotPoseSave
            tlmLandMarkArray = tlmLandMarkArraySave
            strStatusDriving = ""
            Close()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in Cancel_Button_Click :  " & ex.ToString)
        End Try
    End Sub

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Try
            Visible = False
            strStatusDriving = ""
            ' Both derived tables are rebuilt so that they match whatever values were left in the
            ' controls, even where a handler's focus check skipped the update.
            Call subCalculateScanBeamAngles()
            Call subCalculateScanCalCoefficients()
            Close()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in OK_Button_Click :  " & ex.ToString)
        End Try
    End Sub

    ' Turns off continuous scanning and the status timer when the form is closed.
    Private Sub me_exit(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Unchecking raises CheckedChanged, but that handler acts only on Checked = True, so no
        ' scanner start-up is triggered here.
        chkContinuous.Checked = False
        timerScanner.Enabled = False
        Visible = False
    End Sub

    Private Sub mnuDefaultElevation_Click(sender As Object, e As EventArgs) Handles mnuDefaultElevation.Click
        Try
            ' InputBox returns an empty string when the user cancels, which the test below treats
            ' as no change.
            Dim strElevation As String = InputBox("Enter Default Elevation Angle (-27 to 27 degrees) ",
                                                            "Elevation Angle",
                                                             Str(intDefaultElevation))
            ' Non-numeric text is ignored, and a number too large for Short makes CShort throw,
            ' which the Catch block logs.
            If Not strElevation = "" And IsNumeric(strElevation) Then
                intDefaultElevation = CShort(strElevation)
                ' Out-of-range input is clamped rather than rejected, so an entry of 40 is stored
                ' as 27.
                If intDefaultElevation < -27 Then intDefaultElevation = -27
                If intDefaultElevation > 27 Then intDefaultElevation = 27
                ' The new angle is sent to the sensor only when one exists, and it is always kept
                ' as the default.
                If K_Sensor IsNot Nothing Then K_Sensor.ElevationAngle = intDefaultElevation
                boolSettingsChanged = True
            End If
            Refresh()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in mnuDefaultElevation_Click :  " & ex.ToString)
        End Try
    End Sub


    ' delegate is used for write lines from threads other than the creating thread.
    Delegate Sub DelegateUpdateLabel(strNewText As String, colText As Color)
    Private Sub subUpdateScannerStatusLabel(strNewText As String, colText As Color)
        Try
            ' While the form is hidden, updates are dropped rather than marshalled.
            If Visible Then
                ' InvokeRequired compares the thread ID of the
                ' calling thread to the thread ID of the creating thread.
                ' If these threads are different, it returns true.
                If InvokeRequired Then
                    ' This method invokes itself through the delegate on the UI thread, where
                    ' InvokeRequired is False, so the second call goes on to set the label.
                    Dim d As New DelegateUpdateLabel(AddressOf subUpdateScannerStatusLabel)
                    Invoke(d, New Object() {strNewText, colText})
                Else
                    tsslScannerStatus.ForeColor = colText
                    tsslScannerStatus.Text = strNewText
                    Refresh()
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subUpdateScannerStatusLabel :  " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every timer tick and also directly from Load and the status-strip click. The URG is
    ''' checked first, then the Kinect, then the Hero and Vector selections, so only the highest one
    ''' present is reported.
    ''' </summary>
    Private Sub subReportScannerStatus() Handles timerScanner.Tick
        If Visible And Not boolShutDown Then
            '  If Scanner has been disconnected, turn off.
            If Not My.Computer.Ports.SerialPortNames.Contains(comURG.PortName) Then boolURGConnected = False
            If boolURGConnected Then
                If boolUrgLaserOn Then          ' If Beams Are maxed out write "Bad Vectors".
                    If boolBeamsSetToMax Then
                        Call subUpdateScannerStatusLabel("URG Connected on " & comURG.PortName.ToString & "  :  Bad Vectors", Color.Black)
                    Else
                        Call subUpdateScannerStatusLabel("URG Connected on " & comURG.PortName.ToString & "  :  Laser On", Color.Black)
                    End If
                Else
                    Call subUpdateScannerStatusLabel("URG Connected on " & comURG.PortName.ToString & "  :  Laser Off", Color.Black)
                End If
            Else
                If boolKinectConnected Then
                    If K_Sensor Is Nothing Then
                        ' A Kinect flagged as connected but with no sensor object stops continuous
                        ' mode, and the label is left unchanged on this tick.
                        chkContinuous.Checked = False
                    ElseIf boolBeamsSetToMax Then
                        Call subUpdateScannerStatusLabel("Kinect Connected.  Bad vectors", Color.Black)
                    Else
                        Call subUpdateScannerStatusLabel("Kinect Connected", Color.Black)
                    End If
                ElseIf boolHeroSelected Then
                    Call subUpdateScannerStatusLabel("Hero Selected", Color.Black)
                ElseIf boolVectorSelected Then
                    Call subUpdateScannerStatusLabel("Vector Selected", Color.Black)
                Else
                    Call subUpdateScannerStatusLabel("No Scanner", Color.Red)
                    ' With no source at all, continuous scanning is switched off so that it cannot
                    ' stay checked without a sensor.
                    chkContinuous.Checked = False
                End If
            End If
        End If

    End Sub
    Private Sub StatusStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles StatusStrip1.ItemClicked
        Try
            ' if a sensor is connected, there's nothing more to connect
            If boolKinectConnected = False And
               Not (boolURGConnected And boolUrgLaserOn And boolBeamsSetToMax = False) And
               boolHeroSelected = False And
               boolVectorSelected = False Then

                ' Attempt to connect with URG
                Call ftnURGInitializeTop()
            End If

            ' Attempt to connect with Kinect.
            If boolKinectConnected = False And
               boolURGConnected = False And
               boolHeroSelected = False And
               boolVectorSelected = False Then

                ' This runs only if the URG attempt above still left boolURGConnected False, so a
                ' working URG always takes priority over the Kinect.
                Call ftnKinectInitializeTop()
            End If
            ' Reports the result of the connection attempts at once instead of on the next tick.
            Call subReportScannerStatus()

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in StatusStrip1_ItemClicked :  " & ex.ToString)
        End Try
    End Sub
    Private Sub chkContinuous_CheckedChanged(sender As Object, e As EventArgs) Handles chkContinuous.CheckedChanged
        If chkContinuous.Checked Then
            ' Checking the box starts URG start-up, while unchecking it does nothing here.
            Call ftnURGInitializeTop()
        End If
    End Sub
End Class
