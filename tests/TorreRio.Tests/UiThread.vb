Imports System.Threading

''' <summary>
''' Runs test bodies on one thread with a message loop, where the program's forms live: VB's
''' default form instances (frmTorreRioTop, frmDebug, ...) belong to the thread that first uses
''' them, as they do for the program's own UI thread. The program is started there once.
''' </summary>
Friend Module UiThread

    Private ReadOnly frmSync As Form = ftnStartUiThread()

    Private Function ftnStartUiThread() As Form
        Dim frmHidden As Form = Nothing
        Dim evtReady As New ManualResetEventSlim(False)
        Dim thdUi As New Thread(Sub()
                                    frmHidden = New Form With {.ShowInTaskbar = False}
                                    Dim hwnd = frmHidden.Handle
                                    evtReady.Set()
                                    Application.Run()
                                End Sub) With {.IsBackground = True}
        thdUi.SetApartmentState(ApartmentState.STA)
        thdUi.Start()
        evtReady.Wait()
        Return frmHidden
    End Function

    Public Sub Run(actBody As Action)
        frmSync.Invoke(actBody)
    End Sub

    Public Function Run(Of T)(fncBody As Func(Of T)) As T
        Return CType(frmSync.Invoke(fncBody), T)
    End Function

    ''' <summary>
    ''' Starts an Async body on the UI thread and waits here while the UI thread runs it.
    ''' </summary>
    Public Function RunAsync(Of T)(fncBody As Func(Of Task(Of T)), Optional intTimeout_ms As Integer = 60000) As T
        Dim tskBody As Task(Of T) = Run(fncBody)
        Assert.True(tskBody.Wait(intTimeout_ms), "timed out")
        Return tskBody.Result
    End Function

    ''' <summary>
    ''' Lets the UI thread work (timers, BeginInvoke) until bCondition holds or the time is up.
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
    ''' Shows the main window once, in the test output folder, as the program's start does.
    ''' </summary>
    Public Sub EnsureStarted()
        Run(Sub()
                If Not frmTorreRioTop.Visible Then
                    Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
                    frmTorreRioTop.Show()
                End If
            End Sub)
    End Sub

End Module
