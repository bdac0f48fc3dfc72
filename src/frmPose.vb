''' <summary>
''' Lets the user view and edit the bot pose held in tbpBotPose: location, orientation and their
''' uncertainties. When the form loads or its visibility changes, subLoad copies the pose into the
''' up-down controls and runs the timer only while the form is visible. Each timer tick refreshes
''' every control the user is not focused on. An edit to a focused control writes back to
''' tbpBotPose, and location and orientation edits first pass the change to subChangeParticlePose.
''' Closing the form stops the timer.
''' </summary>
Public Class frmPose
    Sub subLoad() Handles Me.VisibleChanged, MyBase.Load
        Try
            updnLocationX.Value = tbpBotPose.Location.X
            updnLocationY.Value = tbpBotPose.Location.Y
            updnUncertaintyX.Value = tbpBotPose.LocationUncertainty.X
            updnUncertaintyY.Value = tbpBotPose.LocationUncertainty.Y
            updnOrientation.Value = ftnConvertTo360(tbpBotPose.Orientation)
            updnOrientationUncertainty.Value = tbpBotPose.OrientationUncertainty
            timerPoseUpdate.Enabled = Me.Visible
            Refresh()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subLoad :  " & ex.ToString)
        End Try
    End Sub
    Sub subClose() Handles Me.Closing
        timerPoseUpdate.Enabled = False
    End Sub
    Private Sub updnPositionX_ValueChanged(sender As Object, e As EventArgs) Handles updnLocationX.ValueChanged
        Try
            If Not InvokeRequired Then
                ' Only edits made while the control has focus are applied. Values set by subLoad
                ' or the timer on an unfocused control still raise ValueChanged but are ignored,
                ' so refreshing the display never feeds back into the pose.
                If updnLocationX.Focused Then
                    updnLocationX.Enabled = False
                    subChangeParticlePose(updnLocationX.Value - tbpBotPose.Location.X, 0, 0)
                    tbpBotPose.Location.X = updnLocationX.Value
                    updnLocationX.Enabled = True
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnPositionX_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub updnPositionY_ValueChanged(sender As Object, e As EventArgs) Handles updnLocationY.ValueChanged
        Try
            If Not InvokeRequired Then
                If updnLocationY.Focused Then
                    updnLocationY.Enabled = False
                    subChangeParticlePose(0, updnLocationY.Value - tbpBotPose.Location.Y, 0)
                    tbpBotPose.Location.Y = updnLocationY.Value
                    updnLocationY.Enabled = True
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnPositionY_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    Private Sub updnOrientation_ValueChanged(sender As Object, e As EventArgs) Handles updnOrientation.ValueChanged
        Try
            If Not InvokeRequired Then
            If updnOrientation.Focused Then
                updnOrientation.Enabled = False 'ensures will not catch change half way through processing
                ' The entered value is passed through ftnConvertTo360 and written back before any
                ' use, so the later steps see the converted value.
                updnOrientation.Value = ftnConvertTo360(CShort(updnOrientation.Value))

                subChangeParticlePose(0, 0, ftnConvertTo180(CShort(updnOrientation.Value) - tbpBotPose.Orientation))
                tbpBotPose.Orientation = CSng(updnOrientation.Value)
                frmDebug.subWriteLogs(" ************  New Bot Orientation selected:  = " & updnOrientation.Value & " Degrees")
                ' tmiMoveInfo's starting pose gets the same new orientation, so it matches
                ' tbpBotPose.
                tmiMoveInfo.tbpStartingPose.Orientation = CSng(updnOrientation.Value)
                updnOrientation.Enabled = True
            End If
            End If
        Catch ex As Exception
            ' The control is enabled again here so that an exception part way through does not
            ' leave it disabled.
            updnOrientation.Enabled = True
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnOrientation_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub updnUncertaintyX_ValueChanged(sender As Object, e As EventArgs) Handles updnUncertaintyX.ValueChanged
        Try
            If Not InvokeRequired Then
                If updnUncertaintyX.Focused Then
                    updnUncertaintyX.Enabled = False
                    ' Uncertainty edits only update tbpBotPose; unlike location and orientation
                    ' edits, they make no subChangeParticlePose call.
                    tbpBotPose.LocationUncertainty.X = updnUncertaintyX.Value
                    updnUncertaintyX.Enabled = True
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnUncertaintyX_ValueChanged :  " & ex.ToString)
        End Try
    End Sub
    Private Sub updnUncertaintyY_ValueChanged(sender As Object, e As EventArgs) Handles updnUncertaintyY.ValueChanged
        Try
            If Not InvokeRequired Then
                If updnUncertaintyY.Focused Then
                    updnUncertaintyY.Enabled = False
                    tbpBotPose.LocationUncertainty.Y = updnUncertaintyY.Value
                    updnUncertaintyY.Enabled = True
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnUncertaintyY_ValueChanged :  " & ex.ToString)
        End Try
    End Sub

    Private Sub updnOrientationUncertainty_ValueChanged(sender As Object, e As EventArgs) Handles updnOrientationUncertainty.ValueChanged
        Try
            If Not InvokeRequired Then
                If updnOrientationUncertainty.Focused Then
                    updnOrientationUncertainty.Enabled = False
                    tbpBotPose.OrientationUncertainty = updnOrientationUncertainty.Value
                    updnOrientationUncertainty.Enabled = True
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in updnOrientationUncertainty_ValueChanged :  " & ex.ToString)
        End Try
    End Sub


    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        ' Hiding the form raises VisibleChanged, so subLoad turns the timer off before Close
        ' raises Closing.
        Me.Visible = False
        [Close]()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles timerPoseUpdate.Tick
        ' Nothing is refreshed while hidden or once boolShutDown is set.
        If Visible And Not boolShutDown Then
            ' A focused control is skipped so the tick does not overwrite a value the user is
            ' still typing.
            If Not updnLocationX.Focused Then
                updnLocationX.Value = tbpBotPose.Location.X
            End If
            If Not updnLocationY.Focused Then
                updnLocationY.Value = tbpBotPose.Location.Y
            End If
            If Not updnOrientation.Focused Then
                ' As in subLoad, the stored orientation is shown through ftnConvertTo360.
                updnOrientation.Value = ftnConvertTo360(tbpBotPose.Orientation)
            End If
            If Not updnUncertaintyX.Focused Then
                updnUncertaintyX.Value = tbpBotPose.LocationUncertainty.X
            End If
            If Not updnUncertaintyY.Focused Then
                updnUncertaintyY.Value = tbpBotPose.LocationUncertainty.Y
            End If
            If Not updnOrientationUncertainty.Focused Then
                updnOrientationUncertainty.Value = tbpBotPose.OrientationUncertainty
            End If
        End If
    End Sub
End Class
