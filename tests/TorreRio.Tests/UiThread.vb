Imports System.Threading

''' <summary>
''' Runs test bodies on one thread with a message loop, where the program's forms live: VB's
''' default form instances (frmTorreRioTop, frmDebug, ...) belong to the thread that first uses
''' them, as they do for the program's own UI thread. The program is started there once.
''' </summary>
Friend Module UiThread

    Public Const strTestPassword As String = "test-password"

    Private ReadOnly frmSync As Form = ftnStartUiThread()

    Private Function ftnStartUiThread() As Form
        Dim frmHidden As Form = Nothing
        Dim evtReady As New ManualResetEventSlim(False)
        Dim exStart As Exception = Nothing
        Dim thdUi As New Thread(Sub()
                                    Try
                                        frmHidden = New Form With {.ShowInTaskbar = False}
                                        Dim hwnd = frmHidden.Handle
                                    Catch ex As Exception
                                        exStart = ex
                                    Finally
                                        evtReady.Set()
                                    End Try
                                    If exStart Is Nothing Then Application.Run()
                                End Sub) With {.IsBackground = True}
        thdUi.SetApartmentState(ApartmentState.STA)
        thdUi.Start()
        If Not evtReady.Wait(60000) Then Throw New TimeoutException("the UI thread did not start")
        If exStart IsNot Nothing Then Throw New InvalidOperationException("the UI thread did not start", exStart)
        Return frmHidden
    End Function

    Public Sub Run(actBody As Action)
        frmSync.Invoke(actBody)
    End Sub

    Public Function Run(Of T)(fncBody As Func(Of T)) As T
        Return CType(frmSync.Invoke(fncBody), T)
    End Function

    ''' <summary>
    ''' Lets the UI thread work (timers, BeginInvoke) until the condition holds or the time is up.
    ''' </summary>
    Public Function WaitFor(fncCondition As Func(Of Boolean), Optional intTimeout_ms As Integer = 20000) As Boolean
        Dim dtEnd As DateTime = Now.AddMilliseconds(intTimeout_ms)
        Do
            If Run(fncCondition) Then Return True
            Thread.Sleep(50)
        Loop While Now < dtEnd
        Return False
    End Function

    ''' <summary>
    ''' Shows the main window once, as the program's start does, in a working folder of its own.
    ''' </summary>
    Public Sub EnsureStarted()
        Run(Sub()
                If Not My.MyProject.Forms.frmTorreRioTop.Visible Then
                    Directory.SetCurrentDirectory(ftnMakeWorkFolder())
                    My.MyProject.Forms.frmTorreRioTop.Show()
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' The program's files, with the shipped settings but for the API password, so that a test
    ''' can tell the start read them.
    ''' </summary>
    Private Function ftnMakeWorkFolder() As String
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim strWork As String = Path.Combine(Path.GetTempPath(), "TorreRio.Tests." & Process.GetCurrentProcess().Id)
        Directory.CreateDirectory(strWork)
        For Each strFile In {"TorreRio_Map.bmp", "haarcascade_frontalface_alt2.xml", "VectorWorld.xml"}
            File.Copy(Path.Combine(strBin, strFile), Path.Combine(strWork, strFile), True)
        Next
        Dim xdSettings = XDocument.Load(Path.Combine(strBin, frmTorreRioTop.strDefaultSettingsFile))
        xdSettings.Root.Element("xml_strApiPassword").Value = strTestPassword
        xdSettings.Save(Path.Combine(strWork, frmTorreRioTop.strDefaultSettingsFile))
        Return strWork
    End Function

End Module
