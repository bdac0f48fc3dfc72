''' <summary>
''' Background monitor, run on its own thread by modThreadControl.subStartThreads until boolShutDown.
''' </summary>
Public Class classBackground

    ''' <summary>
    ''' True while the robot is tilted; forward moves and turns stop on it.
    ''' </summary>
    Public Shared boolTilt As Boolean = False

    Public Sub subBackgroundMonitor()
    End Sub

End Class
