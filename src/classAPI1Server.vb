''' <summary>
''' API server #1: plain text command lines over TCP, answered by modAPICommands.ftnAPICommands.
''' </summary>
Public Class classAPI1Server

    Public Shared Sub subMain()
    End Sub

End Class
