Imports System.IO

''' <summary>
''' The main window: the map, the bot on it, the menus and the status line.
''' </summary>
Public Class frmTorreRioTop

    ''' <summary>
    ''' The settings file read at start and written by Save Settings, in the working folder.
    ''' </summary>
    Public Const strDefaultSettingsFile As String = "TorreRio_Settings.xml"
    Public Const strDefaultMapFile As String = "TorreRio_Map.bmp"

    Public boolArmTest As Boolean = False
    Public boolArmHorizontal As Boolean = False

    Private Shared m_frmMain As frmTorreRioTop

    ' VB's default instance (frmTorreRioTop.X) belongs to the thread that uses it: a worker thread
    ' would get a hidden window of its own. The other files reach the one main window through this.
    Public Shared ReadOnly Property frmMain As frmTorreRioTop
        Get
            Return If(m_frmMain, My.Forms.frmTorreRioTop)
        End Get
    End Property

    Private Sub frmTorreRioTop_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        m_frmMain = Me
        Me.Text = String.Format(Me.Text, My.Application.Info.Version.Major, My.Application.Info.Version.Minor)
        frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & Me.Text & " starting in " & Directory.GetCurrentDirectory)
        LoadSettings(strDefaultSettingsFile)
        subRecalculateVariables()
        subOpenMap(strDefaultMapFile)
        ' After the variables are initialised, as modThreadControl asks.
        subStartThreads()
        timerGUI.Enabled = True
        timerWatchDog.Enabled = True
    End Sub

    Public Sub mnuLoadSettings_Click(sender As Object, e As EventArgs) Handles mnuLoadSettings.Click
        LoadSettings(strDefaultSettingsFile)
        subRecalculateVariables()
    End Sub

    Public Sub mnuSaveSettings_Click(sender As Object, e As EventArgs) Handles mnuSaveSettings.Click
        SaveSettings(strDefaultSettingsFile)
    End Sub

    ''' <summary>
    ''' Sizes the map picture to the loaded map times sngZoom, the scale modMapDraw draws at, and
    ''' the window to hold it.
    ''' </summary>
    Public Sub subResizeMap()
        myMap.Size = New Size(CInt(intMapWidth * sngZoom), CInt(intMapHeight * sngZoom))
        Me.ClientSize = New Size(Math.Max(Me.ClientSize.Width, myMap.Right + 8), Math.Max(Me.ClientSize.Height, myMap.Bottom + StatusStrip2.Height + 8))
    End Sub

    ''' <summary>
    ''' Ends the link to the RCC vision server once an errand or a dock is done: image recognition
    ''' stops and the er1 program that ftnStartRcc started is closed.
    ''' </summary>
    Public Sub subCloseRcc()
        Try
            subEndImageRecognition()
            For Each procRcc As Process In Process.GetProcessesByName("er1")
                procRcc.Kill()
            Next
            booRccConnected = False
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCloseRcc :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Once a minute: the Vector link, and, while the bot is idle off the dock, its battery. A battery
    ''' that reads as disconnected stops the bot (ftnBatteryDisconnected); one below its dock trigger,
    ''' or a laptop below intDockTriggerPC, sends the bot to recharge as the API's "dock" does.
    ''' </summary>
    Private Sub timerWatchDog_Tick(sender As Object, e As EventArgs) Handles timerWatchDog.Tick
        Try
            If boolSimulatedMovement Or boolShutDown Then Exit Sub
            If boolVectorSelected Then subCheckForDisconnect()
            If boolBotConnected And Not tmiMoveInfo.boolBotIsMoving And Not boolDockMode And Not boolDocked Then
                If boolVectorSelected Then ftnSendCommand("battery")
                If Not ftnBatteryDisconnected() AndAlso (sngBotBatteryVoltage < sngDockTriggerBot OrElse
                        Int(SystemInformation.PowerStatus.BatteryLifePercent * 100) < intDockTriggerPC) Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " timerWatchDog_Tick : battery low " & sngBotBatteryVoltage & " V, going to recharge")
                    subSpeak("play phrase 'battery is low'")
                    boolDockMode = True
                    boolStop = False
                    Dim thDock As New System.Threading.Thread(AddressOf frmDock.subDock)
                    thDock.Start()
                End If
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in timerWatchDog_Tick :  " & ex.ToString)
        End Try
    End Sub

End Class
