''' <summary>
''' API server #2: HTTP POST commands, answered by modAPICommands.ftnAPICommands.
''' </summary>
Public Class classAPI2Server

    Public Shared Sub subMain()
    End Sub

End Class
