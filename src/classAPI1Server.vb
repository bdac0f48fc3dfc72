Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' API server #1: plain text command lines over TCP, answered by modAPICommands.ftnAPICommands.
''' A client stays connected and may send one command a line ("password words..."); each reply
''' ends with the "OK >" prompt.
''' </summary>
Public Class classAPI1Server

    Public Shared Sub subMain()
        subListen("classAPI1Server", intAPI1Port, AddressOf subServeClient)
    End Sub

    ''' <summary>
    ''' Listens on the loopback port and serves each client on a thread of its own until shutdown;
    ''' both API servers run here.
    ''' </summary>
    Friend Shared Sub subListen(strServer As String, intPort As Integer, actServe As Action(Of typeSocketClass))
        Dim tcpListener As TcpListener
        Try
            tcpListener = New TcpListener(IPAddress.Loopback, intPort)
            tcpListener.Start()
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & strServer & " : listening on port " & intPort)
        Catch ex As Exception
            ' e.g. the port is in use: the program goes on without this server
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & strServer & " port " & intPort & " :  " & ex.ToString)
            Exit Sub
        End Try
        Do While Not boolShutDown
            Try
                Dim tscClient As New typeSocketClass With {.workSocket = tcpListener.AcceptSocket()}
                Dim thdClient As New Threading.Thread(Sub() actServe(tscClient)) With {.IsBackground = True}
                thdClient.Start()
            Catch ex As Exception
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & strServer & ".subMain :  " & ex.ToString)
            End Try
        Loop
        tcpListener.Stop()
    End Sub

    Private Shared Sub subServeClient(tscClient As typeSocketClass)
        Try
            strStatusAPIMessage = "API: Connected " & tscClient.workSocket.RemoteEndPoint.ToString
            Do While Not boolShutDown
                Dim intBytes As Integer = tscClient.workSocket.Receive(tscClient.byteReceiveBuffer, typeSocketClass.BufferSize, SocketFlags.None)
                If intBytes = 0 Then Exit Do
                tscClient.sbReceivedData.Append(Encoding.ASCII.GetString(tscClient.byteReceiveBuffer, 0, intBytes))
                ' Each CR or LF ends a line; empty lines (the LF of a CR LF) are skipped
                Dim strData As String = tscClient.sbReceivedData.ToString
                Dim intEnd As Integer = strData.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
                Do While intEnd >= 0
                    Dim strLine As String = strData.Substring(0, intEnd)
                    strData = strData.Substring(intEnd + 1)
                    If strLine <> "" Then
                        tscClient.workSocket.Send(Encoding.ASCII.GetBytes(ftnRunAPICommand(strLine) & vbCrLf))
                    End If
                    intEnd = strData.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
                Loop
                tscClient.sbReceivedData.Clear().Append(strData)
            Loop
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in classAPI1Server.subServeClient :  " & ex.ToString)
        End Try
        tscClient.workSocket.Close()
        strStatusAPIMessage = "API: Not connected"
    End Sub

    ''' <summary>
    ''' ftnAPICommands works only on the UI thread: it is started there, and its Task is waited
    ''' for here, on the server's thread.
    ''' </summary>
    Public Shared Function ftnRunAPICommand(strMessage As String) As String
        Dim tskReply As Task(Of String) = CType(frmTorreRioTop.frmMain.Invoke(New Func(Of Task(Of String))(Function() ftnAPICommands(strMessage))), Task(Of String))
        Return If(tskReply.Result, "")
    End Function

End Class
