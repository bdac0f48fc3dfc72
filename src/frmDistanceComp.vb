''' <summary>
''' Lets the user view and edit three distance-correction coefficients that live in variables
''' outside this form. On load, the current x0, x1 and x2 values are copied into their text boxes.
''' Each box's change handler parses its text back into the matching variable, but only while that
''' box has focus. This means text set by code is not written back, and typed edits apply at once.
''' Parse errors and other exceptions are logged to the debug form with the elapsed time instead of
''' being raised.
''' </summary>
Public Class frmDistanceComp

    Private Sub frmDistanceCompensation_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try

            Me.Visible = True

            ' ToString here and Convert.ToSingle in the handlers both use the current culture, so
            ' the shown text parses back to the same value.
            txtCoeff_x0.Text = sngDistanceCorrectionCoeff_x0.ToString
            txtCoeff_x1.Text = sngDistanceCorrectionCoeff_x1.ToString
            txtCoeff_x2.Text = sngDistanceCorrectionCoeff_x2.ToString

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in frmDistanceCompensation_Load:  " & ex.ToString)

        End Try

    End Sub
    Private Sub txtCoeff_x2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCoeff_x2.TextChanged
        Try
            '----------------------------------------------------------------------------------
            'Value changed in textbox

            If (Me.InvokeRequired = False) Then
                ' Every keystroke is parsed, so typing "12" stores 1, then 12. Text that does not
                ' parse, such as empty or a lone "-", throws and is logged, and the coefficient
                ' keeps its last good value.
                If (txtCoeff_x2.Focused = True) Then
                    '------------------------------------------------------------------------------
                    sngDistanceCorrectionCoeff_x2 = Convert.ToSingle(txtCoeff_x2.Text)

                End If
            End If

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in txtCoeff_x2_TextChanged :  " & ex.ToString)

        End Try
    End Sub
    Private Sub txtCoeff_x1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCoeff_x1.TextChanged
        Try
            '----------------------------------------------------------------------------------
            'Value changed in textbox

            If (Me.InvokeRequired = False) Then
                ' Same focus and parse rules as for x2.
                If (txtCoeff_x1.Focused = True) Then
                    '------------------------------------------------------------------------------
                    sngDistanceCorrectionCoeff_x1 = Convert.ToSingle(txtCoeff_x1.Text)

                End If
            End If

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in txtCoeff_x1_TextChanged :  " & ex.ToString)

        End Try
    End Sub
    Private Sub txtCoeff_x0_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCoeff_x0.TextChanged
        Try
            '----------------------------------------------------------------------------------
            'Value changed in textbox

            If (Me.InvokeRequired = False) Then
                ' Same focus and parse rules as for x2.
                If (txtCoeff_x0.Focused = True) Then
                    '------------------------------------------------------------------------------
                    sngDistanceCorrectionCoeff_x0 = Convert.ToSingle(txtCoeff_x0.Text)

                End If
            End If

        Catch ex As Exception

            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in txtCoeff_x0_TextChanged :  " & ex.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' The coefficients are already updated while typing, so closing needs no save step.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click

        Me.Visible = False
        Me.Close()

    End Sub

End Class
