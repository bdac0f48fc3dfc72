''' <summary>
''' Landmark editor (Configure, Landmarks): edits tlmLandMarkArray one landmark at a time. A new
''' landmark is added by choosing an unused number and giving it a name. Edits go straight into
''' the table, which File, Save Settings saves; modMapDraw.subDrawLandMark reads the boxes to draw
''' the landmark being edited on the map.
''' </summary>
Public Class frmLandMarkEdit

    Private boolLoading As Boolean = False

    ''' <summary>
    ''' Fills the boxes from the landmark chosen. The boxes' own handler is held off meanwhile, or
    ''' it would write the half-filled boxes into the new landmark.
    ''' </summary>
    Private Sub subLandMarkLoad() Handles MyBase.Load, UpDnLandMark.ValueChanged
        Try
            boolLoading = True
            With tlmLandMarkArray(CInt(UpDnLandMark.Value))
                txtLandMarkName.Text = .LandMarkName
                UpDnLocX.Value = .LandMarkLocation.X
                UpDnLocY.Value = .LandMarkLocation.Y
                UpDnHeight.Value = .intLandMarkHeight
                UpDnValidX.Value = .LandMarkValidRegion.X
                UpDnValidY.Value = .LandMarkValidRegion.Y
                UpDnValidWidth.Value = .LandMarkValidRegion.Width
                UpDnValidHeight.Value = .LandMarkValidRegion.Height
            End With
            boolLoading = False
            subDrawLandMark()
        Catch ex As Exception
            boolLoading = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subLandMarkLoad :  " & ex.ToString)
        End Try
    End Sub

    Private Sub subLandMarkChanged() Handles txtLandMarkName.TextChanged, UpDnLocX.ValueChanged, UpDnLocY.ValueChanged, UpDnHeight.ValueChanged,
            UpDnValidX.ValueChanged, UpDnValidY.ValueChanged, UpDnValidWidth.ValueChanged, UpDnValidHeight.ValueChanged
        Try
            If Not boolLoading Then
                With tlmLandMarkArray(CInt(UpDnLandMark.Value))
                    .LandMarkName = txtLandMarkName.Text
                    .LandMarkLocation.X = UpDnLocX.Value
                    .LandMarkLocation.Y = UpDnLocY.Value
                    .intLandMarkHeight = UpDnHeight.Value
                    .LandMarkValidRegion = New Rectangle(UpDnValidX.Value, UpDnValidY.Value, UpDnValidWidth.Value, UpDnValidHeight.Value)
                End With
                boolSettingsChanged = True
                subDrawLandMark()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subLandMarkChanged :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Edits are already in the table, so OK only hides and closes the form.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Me.Visible = False
        Close()
    End Sub

End Class
