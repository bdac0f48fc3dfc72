''' <summary>
''' Handles picLM_Large's Click event, but the handler takes no action.
''' </summary>
Public Class frmLM_Image
    Private Sub picLM_Large_Click(sender As Object, e As EventArgs) Handles picLM_Large.Click

    End Sub
End Class
