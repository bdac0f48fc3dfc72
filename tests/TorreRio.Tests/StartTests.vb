Imports System.Threading

''' <summary>
''' Two tests check the start in this test process. UiThread.EnsureStarted shows the main window
''' once, in a work folder whose settings differ from the shipped ones only in the API password. The
''' first test then reads, on the UI thread, the globals filled from that settings file and map. The
''' second shows the debug window, writes one unique line from a worker thread, and looks for it in
''' the window and in the log file.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_ReadsSettingsFileAndMap()
        UiThread.EnsureStarted()
        UiThread.Run(Sub()
                         ' ftnMakeWorkFolder changes only this element, so a match shows the start
                         ' read the work folder's settings file.
                         Assert.Equal(UiThread.strTestPassword, strApiPassword)
                         Assert.Equal("TorreRio_Map.bmp", strMapFileName)
                         Assert.Equal(240, intMapWidth)
                         Assert.Equal(180, intMapHeight)
                         Assert.Equal(New Size(240, 180), frmTorreRioTop.frmMain.myMap.Image.Size)
                         Assert.Matches("^TorreRio Version \d+\.\d+$", frmTorreRioTop.frmMain.Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub DebugInfo_ShowsLinesFromAnyThreadAndWritesLogFile()
        UiThread.EnsureStarted()
        Dim strLine As String = "log line " & Guid.NewGuid().ToString()
        UiThread.Run(Sub()
                         boolLogFileEnable = True
                         My.MyProject.Forms.frmDebug.Show()
                     End Sub)
        Dim thdWorker As New Thread(Sub() frmDebug.subWriteLogs(strLine))
        thdWorker.Start()
        thdWorker.Join()
        ' WaitFor checks the text box on the UI thread every 50 ms, for up to its default 20 s, so
        ' the UI thread can do queued work between checks.
        Assert.True(UiThread.WaitFor(Function() My.MyProject.Forms.frmDebug.txtDebug.Text.Contains(strLine)))
        Assert.Contains(strLine, File.ReadAllText(frmDebug.strLogFileName))
    End Sub

End Class
