''' <summary>
''' Background monitor, run on its own thread by modThreadControl.subStartThreads until boolShutDown.
''' It watches what must be acted on at once: the API's shutdown/quit, requests to start the video,
''' and the end of ER1/GBot moves. The battery and the robot link are checked once a minute by
''' frmTorreRioTop's timerWatchDog.
''' </summary>
Public Class classBackground

    ''' <summary>
    ''' True while the robot is tilted; forward moves and turns stop on it.
    ''' </summary>
    Public Shared boolTilt As Boolean = False

    Public Sub subBackgroundMonitor()
        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subBackgroundMonitor : START")
        Do While Not boolShutDown
            Try
                ' API "shutdown" / "quit": the program exits as File -> Exit does; the flags stay set,
                ' so that FormClosing closes without asking to save
                If boolApiShutDown Or boolApiQuit Then
                    frmTorreRioTop.frmMain.BeginInvoke(New MethodInvoker(AddressOf frmTorreRioTop.frmMain.Close))
                    Exit Do
                End If

                ' Patrol, follow, face recognition and photos ask for the video window
                If boolVideoStart And Not boolVideoStartBusy Then
                    boolVideoStart = False
                    frmTorreRioTop.frmMain.BeginInvoke(New MethodInvoker(AddressOf subShowVideo))
                End If

                ' ER1 and GBot moves wait until the move is no longer "moving": the bot is asked,
                ' and the wait ends when it has stopped; the mover then reads where it is
                If (boolER1Selected Or boolGBotSelected) And tmiMoveInfo.boolBotIsMoving And Not tmiMoveInfo.boolMoveCommandInProgress And Not boolSimulatedMovement Then
                    If ftnSendCommand("moving") = "False" Then tmiMoveInfo.boolBotIsMoving = False
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subBackgroundMonitor :  " & ex.ToString)
            End Try
            Threading.Thread.Sleep(100)
        Loop
        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subBackgroundMonitor : END")
    End Sub

    ''' <summary>
    ''' On the UI thread: opens the video window as Tools -> Video does.
    ''' </summary>
    Private Shared Sub subShowVideo()
        Try
            boolEnableVideo = True
            frmTorreRioTop.frmMain.mnuVideo.Checked = True
            Dim boolLoaded As Boolean = frmVideo.Created
            frmVideo.Show()
            ' Show runs subVideoStart only when it loads the window
            If boolLoaded Then frmVideo.subVideoStart()
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subShowVideo :  " & ex.ToString)
        End Try
    End Sub

End Class
