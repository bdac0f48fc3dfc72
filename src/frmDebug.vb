Imports System.IO

''' <summary>
''' The log window (Tools, Debug Info) that every module writes to. The writers are Shared, so a
''' call from a worker thread reaches the one log instead of a thread's own default form: lines go
''' to queueLogEntries and, while boolLogFileEnable, to the log file at once; the window shows the
''' queued lines on its timer.
''' </summary>
Public Class frmDebug

    Private Const constMaxDisplayChars As Integer = 200000
    Private Shared ReadOnly objLogFileLock As New Object
    Public Shared strLogFileName As String = ftnNewLogFileName()

    Public Shared Sub subWriteLogs(strDebugText As String)
        Dim strLine As String = CStr(strDebugText)
        modPublicDeclarations.strDebugText = strLine
        SyncLock queueLogEntries.SyncRoot
            queueLogEntries.Enqueue(strLine)
            If queueLogEntries.Count > 5000 Then queueLogEntries.Dequeue()
        End SyncLock
        If boolLogFileEnable Then
            SyncLock objLogFileLock
                Try
                    File.AppendAllText(strLogFileName, Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & strLine & Environment.NewLine)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            End SyncLock
        End If
    End Sub

    Public Shared Sub subWritePose(strText As String, tbpPose As typeBotPose)
        subWriteLogs(strText & " " & ftnPoseText(tbpPose))
    End Sub

    Public Shared Sub subWriteShortPose(strText As String, tbpPose As typeBotPose)
        subWriteLogs(strText & " X = " & tbpPose.Location.X & "  Y = " & tbpPose.Location.Y & "  O = " & Format(tbpPose.Orientation, "0.0"))
    End Sub

    Public Shared Sub subWriteCoordinate(strText As String, tmcCoordinate As typeMapCoordinate)
        subWriteLogs(strText & " X = " & tmcCoordinate.X & "  Y = " & tmcCoordinate.Y)
    End Sub

    Public Shared Sub subWriteVector(strText As String, trvVector As typeRangeVector)
        subWriteLogs(strText & " Angle = " & Format(trvVector.sngAngle, "0.00") & "  Range = " & Format(trvVector.sngRange_i, "0.0") & " in")
    End Sub

    Public Shared Sub subWriteStartMessage(strMoveName As String, tbpStartPose As typeBotPose, tbpTargetPose As typeBotPose)
        subWriteLogs(ftnElapsedTimeS() & " START " & strMoveName & "  from " & ftnPoseText(tbpStartPose) & "  to " & ftnPoseText(tbpTargetPose))
    End Sub

    Public Shared Sub subWriteFinishedMessage()
        subWriteLogs(ftnElapsedTimeS() & " FINISHED  at " & ftnPoseText(tbpBotPose))
    End Sub

    ''' <summary>
    ''' Starts a new log file, named by the time, in the working folder.
    ''' </summary>
    Public Shared Sub subNewLogFile()
        SyncLock objLogFileLock
            strLogFileName = ftnNewLogFileName()
        End SyncLock
        subWriteLogs("TorreRio log " & strLogFileName)
    End Sub

    Private Shared Function ftnNewLogFileName() As String
        Return Path.GetFullPath("TorreRio_Log_" & Now.ToString("yyyyMMdd_HHmmss_fff") & ".txt")
    End Function

    Private Shared Function ftnPoseText(tbpPose As typeBotPose) As String
        Return "X = " & tbpPose.Location.X & " +/- " & tbpPose.LocationUncertainty.X & "  Y = " & tbpPose.Location.Y & " +/- " & tbpPose.LocationUncertainty.Y &
            "  O = " & Format(tbpPose.Orientation, "0.0") & " +/- " & tbpPose.OrientationUncertainty
    End Function

    ''' <summary>
    ''' Shows the text of a log file in the window.
    ''' </summary>
    Public Sub subShowLogFile(strFileName As String)
        txtDebug.Text = File.ReadAllText(strFileName)
        Me.Text = "Debug Info - " & Path.GetFileName(strFileName)
        Me.Show()
    End Sub

    Private Sub frmDebug_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        timerDebug.Enabled = True
    End Sub

    Private Sub timerDebug_Tick(sender As Object, e As EventArgs) Handles timerDebug.Tick
        ' Stopped while it writes: under Mono a DoEvents wait elsewhere on this thread does not return
        ' while a timer comes due again before its tick is done.
        timerDebug.Stop()
        Dim sbLines As New System.Text.StringBuilder
        SyncLock queueLogEntries.SyncRoot
            Do While queueLogEntries.Count > 0
                sbLines.AppendLine(CStr(queueLogEntries.Dequeue()))
            Loop
        End SyncLock
        If sbLines.Length > 0 Then
            If txtDebug.TextLength + sbLines.Length > constMaxDisplayChars Then
                txtDebug.Text = txtDebug.Text.Substring(Math.Min(txtDebug.TextLength, sbLines.Length + constMaxDisplayChars \ 2))
            End If
            txtDebug.AppendText(sbLines.ToString)
        End If
        timerDebug.Start()
    End Sub

    ''' <summary>
    ''' Closing only hides the window, so Debug Info can show it again with its lines.
    ''' </summary>
    Private Sub frmDebug_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing And Not boolShutDown Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

End Class
