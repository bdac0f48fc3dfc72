' Runs a TCP client to a local service on port 9000 and passes line-based text between it and
' callers on other threads. classRccClient.subMain loops until boolShutDown, connecting while
' boolEnableRcc is set and sending each queued command, while the receive callback keeps re-arming
' itself and appends incoming text to strRccReceiveMessage. Callers queue commands with
' ftnSendCommandRcc and collect replies with ftnGetTextRcc or ftnWaitForExpectedResponseRcc, and
' the hand-off works through the module-level strings, flags and ManualResetEvents. Any failure
' sets boolErrorDetected, which ends the connected loop so that subMain disconnects, builds a new
' socket and connects again.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module modRccClient
    ''' <summary>
    ''' Holds only the latest command, so a second ftnSendCommandRcc call made before subMain sends
    ''' the first one overwrites it.
    ''' </summary>
    Public strRccSendMessage As String = ""
    ''' <summary>
    ''' Collects received chunks, each followed by two spaces; it is emptied by ftnGetTextRcc and by
    ''' the receive callback after a handover.
    ''' </summary>
    Public strRccReceiveMessage As String = ""
    ''' <summary>
    ''' The event wakes the send loop, and the flag tells that loop a command is really pending,
    ''' because the loop also wakes on its one-second timeout.
    ''' </summary>
    Public evntRccDataWaitingToSend As New ManualResetEvent(False)
    Public booRccDataWaitingToSend As Boolean = False
    Public evntRccDataSent As New ManualResetEvent(False)
    ''' <summary>
    ''' The receive callback sets evntRccDataReceived when a line is ready, and the reader sets
    ''' evntRccClientDataPassed once it has copied the text; error paths also set
    ''' evntRccDataReceived so a waiting reader returns at once.
    ''' </summary>
    Public evntRccDataReceived As New ManualResetEvent(False)
    Public evntRccClientDataPassed As New ManualResetEvent(False)
    Private intNoResponseCounter As Integer = 0
    Private boolWaitingForData As Boolean = False
    ''' <summary>
    ''' Set by any failure or disconnect, it stops the send loop and the receive chain, and it is
    ''' cleared at the start of each connection attempt.
    ''' </summary>
    Private boolErrorDetected As Boolean = False


    Public Class classRccClient
        Public Shared evntConnectDone As New ManualResetEvent(False)
        ''' <summary>
        ''' Read by the module functions, which do nothing while it is False.
        ''' </summary>
        Public Shared Connected As Boolean = False


        Sub New()
        End Sub

        ''' <summary>
        ''' Each outer pass makes one connection on a new socket and stays in the inner loop while
        ''' that connection lasts; with boolEnableRcc off, the loop only polls every 500 ms. The
        ''' Catch sits outside the While, so an exception ends this routine instead of starting
        ''' another pass.
        ''' </summary>
        Public Sub subMain()
            Dim RccClientEndPoint As System.Net.IPEndPoint
            Dim RccClientSocket As System.Net.Sockets.Socket
            Dim strDebugMessage As String
            Try
                While (Not boolShutDown)
                    Connected = False 'connect to server
                    If boolEnableRcc Then
                        boolErrorDetected = False
                        intNoResponseCounter = 0
                        RccClientEndPoint = New System.Net.IPEndPoint(IPAddress.Parse("127.0.0.1"), 9000)
                        RccClientSocket = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        ' These timeouts bind only blocking calls; the Begin calls below are
                        ' bounded by the event waits instead.
                        RccClientSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1500)
                        RccClientSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1500)
                        RccClientSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                        RccClientSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, True)
                        If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " classRccClient:subMain 1  listening")
                        If Not (Connected) And Not (boolErrorDetected) And Not (boolShutDown) Then
                            System.Threading.Thread.Sleep(100)
                            evntConnectDone.Reset()
                            RccClientSocket.BeginConnect(RccClientEndPoint, New AsyncCallback(AddressOf subConnectCallback), RccClientSocket)
                            ' A connection reported within this 1.5 s wait gets one receive armed,
                            ' and from then on the receive callback re-arms itself.
                            evntConnectDone.WaitOne(1500)
                            If Connected And Not (boolShutDown) Then
                                subReceive(RccClientSocket)
                            End If
                        End If
                        intNoResponseCounter = 0
                        While (Connected) And Not (boolErrorDetected) And Not (boolShutDown) 'shutting down RCC
                            evntRccDataWaitingToSend.WaitOne(1000)
                            ' The event is reset right after waking so the next Set is caught, and
                            ' the flag decides whether to send, since the wait may simply have
                            ' timed out.
                            evntRccDataWaitingToSend.Reset()
                            If (booRccDataWaitingToSend) And Not boolErrorDetected And Not (boolShutDown) Then
                                ' Clearing the flag before the send gives a command queued during
                                ' the send its own pass.
                                booRccDataWaitingToSend = False
                                subSend(RccClientSocket, strRccSendMessage)
                                If intNoResponseCounter > 2 Then 'error getting response
                                    boolErrorDetected = True
                                End If
                            End If
                            System.Threading.Thread.Sleep(10)
                            ' Reading the socket's state on each pass ends the loop soon after the
                            ' link drops.
                            Connected = RccClientSocket.Connected
                        End While
                        ' Every exit from the inner loop closes and disposes the socket, and the
                        ' next outer pass builds a new one.
                        subDisconnect(RccClientSocket)
                    Else
                        System.Threading.Thread.Sleep(500)
                    End If
                End While
            Catch ex As Exception
                strDebugMessage = ftnElapsedTimeS() & " EXCEPTION In subMain :  " & ex.ToString
                frmDebug.subWriteLogs(strDebugMessage)
                boolErrorDetected = True
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
            End Try

        End Sub
        ' Close socket and prepare to listen again
        Private Sub subDisconnect(ByRef client As System.Net.Sockets.Socket)
            Dim strDebugMessage As String

            Try
                ' Marks the link down first, then shuts down both directions and disconnects,
                ' pausing 500 ms between steps, about 2 s in all.
                Connected = False
                intNoResponseCounter = 0
                Threading.Thread.Sleep(500)
                If Not (client Is Nothing) Then
                    If client.Connected Then
                        client.Shutdown(SocketShutdown.Both)
                        Threading.Thread.Sleep(500)
                        If client.Connected Then
                            client.Disconnect(Not (boolShutDown))
                        End If
                        Threading.Thread.Sleep(500)
                    End If
                    Connected = client.Connected
                    ' The socket is disposed whatever its state, so it must not be used again.
                    client.Dispose()
                Else
                    Connected = False
                End If
                ' Releases any waiting reader and sets the error flag, so the inner loop of
                ' subMain ends even when this runs from a callback.
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
                boolErrorDetected = True
                Threading.Thread.Sleep(500)
            Catch ex As Exception
                strDebugMessage = ftnElapsedTimeS() & " EXCEPTION In subDisconnect :  " & ex.ToString
                frmDebug.subWriteLogs(strDebugMessage)
                Connected = False
                boolErrorDetected = True
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
            End Try
        End Sub
        ''' <summary>
        ''' Runs on a thread-pool thread after BeginConnect. EndConnect and the Set happen only when
        ''' the socket reports a connection, so a failed attempt leaves subMain waiting its full 1.5
        ''' s.
        ''' </summary>
        Private Sub subConnectCallback(ByVal ar As IAsyncResult)
            Dim client As System.Net.Sockets.Socket
            Dim strDebugMessage As String

            Try
                If Not (boolErrorDetected) And Not (boolShutDown) And Not (ar Is Nothing) Then
                    client = ar.AsyncState
                    If Not (client Is Nothing) Then
                        If client.Connected And Not (boolShutDown) Then
                            client.EndConnect(ar)
                            evntConnectDone.Set()
                        End If
                        Connected = client.Connected
                    Else
                        subDisconnect(client)
                    End If
                Else
                    subDisconnect(ar)
                    Connected = False
                End If
            Catch ex As Exception
                strDebugMessage = ftnElapsedTimeS() & " EXCEPTION In subConnectCallback :  " & ex.ToString
                frmDebug.subWriteLogs(strDebugMessage)
                boolErrorDetected = True
                Connected = False
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
            End Try
        End Sub
        ''' <summary>
        ''' Arms the first read of up to 4096 bytes into a new state object that carries the socket.
        ''' </summary>
        Private Sub subReceive(ByVal client As System.Net.Sockets.Socket)
            Dim sock As typeSocketClass
            Dim strDebugMessage As String

            Try
                If Connected And Not (boolShutDown) And Not boolErrorDetected And Not (client Is Nothing) Then
                    sock = New typeSocketClass
                    sock.workSocket = client
                    client.BeginReceive(sock.byteReceiveBuffer, 0, 4096, SocketFlags.None, New AsyncCallback(AddressOf subReceiveCallback), sock)
                    Connected = client.Connected
                Else
                    subDisconnect(client)
                End If
            Catch ex As Exception
                strDebugMessage = ftnElapsedTimeS() & " EXCEPTION In subReceive :  " & ex.ToString
                frmDebug.subWriteLogs(strDebugMessage)
                boolErrorDetected = True
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
            End Try
        End Sub

        ''' <summary>
        ''' Handles each completed read: it decodes and stores the chunk, hands a finished line to a
        ''' waiting reader, then arms the next read on the same state object.
        ''' </summary>
        Private Sub subReceiveCallback(ByVal ar As IAsyncResult)
            Dim sock As typeSocketClass
            Dim client As System.Net.Sockets.Socket
            Dim intReceivedLength As Int32
            Dim strDebugMessage As String

            Try
                If Connected And Not (boolShutDown) And Not boolErrorDetected And Not (ar Is Nothing) Then 'message Received
                    sock = ar.AsyncState
                    client = sock.workSocket
                    ' Returns 0 once the service has closed its end. Nothing is appended then, and
                    ' the link counts as down, so subMain closes it and connects again.
                    intReceivedLength = client.EndReceive(ar)
                    If intReceivedLength = 0 Then client.Disconnect(False) : Connected = False
                    If Connected And Not boolErrorDetected And intReceivedLength > 0 And Not (boolShutDown) And Not client Is Nothing Then
                        ' A chunk is kept only if it fits below the upper bound of the receive
                        ' buffer; a chunk that does not fit is dropped from both the builder and
                        ' the reply.
                        If sock.sbReceivedData.Length < UBound(sock.byteReceiveBuffer) - intReceivedLength Then
                            ' ASCII decoding turns any byte above 127 into '?'.
                            Dim strChunk As String = System.Text.Encoding.ASCII.GetString(sock.byteReceiveBuffer, 0, intReceivedLength)
                            sock.sbReceivedData.Append(strChunk & " ")
                            sock.sbReceivedData.Append(" ")
                            If strRccReceiveMessage.Length + intReceivedLength < UBound(sock.byteReceiveBuffer) Then
                                ' Only this chunk: the text held before it is in the reply already.
                                strRccReceiveMessage &= strChunk & "  "
                            End If
                        End If
                        ' Text is handed over only while a reader waits and the text is longer
                        ' than three characters and holds a carriage return; otherwise it keeps
                        ' building up for the next read.
                        If strRccReceiveMessage.Length > 3 And boolWaitingForData Then
                            If InStr(strRccReceiveMessage, Chr(13)) <> 0 Then
                                ' Wakes the reader, then holds this callback for up to 500 ms
                                ' until the reader has copied the text, so no new read is armed in
                                ' the meantime.
                                evntRccDataReceived.Set()
                                evntRccClientDataPassed.WaitOne(500)
                                evntRccClientDataPassed.Reset()
                                sock.sbReceivedData.Clear()
                                ' Cleared after the wait, so text the reader did not take within
                                ' 500 ms is lost.
                                strRccReceiveMessage = ""
                            End If
                        End If
                    End If
                    'Continue Receive call
                    System.Threading.Thread.Sleep(15)
                    ' The read chain goes on only while the link is healthy; once it stops,
                    ' subMain notices through Connected or boolErrorDetected.
                    If Connected And Not (boolShutDown) And Not boolErrorDetected And Not client Is Nothing Then
                        client.BeginReceive(sock.byteReceiveBuffer, 0, 4096, SocketFlags.None, New AsyncCallback(AddressOf subReceiveCallback), sock)
                    End If
                    Connected = client.Connected
                Else
                    subDisconnect(ar)
                    boolErrorDetected = True
                End If
            Catch ex As Exception
                strDebugMessage = ftnElapsedTimeS() & " EXCEPTION In subReceiveCallback :  " & ex.ToString
                frmDebug.subWriteLogs(strDebugMessage)
                boolErrorDetected = True
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
            End Try
        End Sub
        ''' <summary>
        ''' Encodes as ASCII, starts an asynchronous send, then waits up to 300 ms for
        ''' subSendCallback, so each send holds up the send loop by at most that long.
        ''' </summary>
        Private Sub subSend(ByVal RccClientSocket As System.Net.Sockets.Socket, ByVal strMessage As String)
            Dim SendBuffer() As Byte
            Dim strDebugMessage As String

            Try
                SendBuffer = Encoding.ASCII.GetBytes(strMessage)
                Try
                    If Connected And Not (boolErrorDetected) And Not (boolShutDown) And Not RccClientSocket Is Nothing Then
                        RccClientSocket.BeginSend(SendBuffer, 0, SendBuffer.Length, SocketFlags.None, New AsyncCallback(AddressOf subSendCallback), RccClientSocket)
                    Else
                        subDisconnect(RccClientSocket)
                    End If
                    Connected = RccClientSocket.Connected
                Catch ex As Exception
                    ' A BeginSend failure only sets the flag here; failures of encoding or of the
                    ' wait reach the outer Catch, which also logs them.
                    boolErrorDetected = True
                End Try
                ' This wait runs even when no send was started, and the reset readies the event
                ' for the next send.
                evntRccDataSent.WaitOne(300)
                evntRccDataSent.Reset()
            Catch ex As Exception
                strDebugMessage = ftnElapsedTimeS() & " EXCEPTION In subSend :  " & ex.ToString
                frmDebug.subWriteLogs(strDebugMessage)
                boolErrorDetected = True
                evntRccDataSent.Reset()
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
            End Try
        End Sub

        ''' <summary>
        ''' When the guard fails the event stays unset, and subSend waits its full 300 ms.
        ''' </summary>
        Private Sub subSendCallback(ByVal ar As IAsyncResult)
            Dim client As System.Net.Sockets.Socket
            Dim strDebugMessage As String

            Try
                If Connected And Not (boolErrorDetected) And Not (boolShutDown) And Not (ar Is Nothing) Then
                    client = ar.AsyncState
                    ' A failed send throws here and is caught below as an error.
                    client.EndSend(ar)
                    evntRccDataSent.Set()
                End If
            Catch ex As Exception
                strDebugMessage = ftnElapsedTimeS() & " EXCEPTION In subSendCallback :  " & ex.ToString
                frmDebug.subWriteLogs(strDebugMessage)
                ' The event is set on failure too, so subSend is not held waiting.
                evntRccDataSent.Set()
                boolErrorDetected = True
                evntRccDataReceived.Set()
                evntRccClientDataPassed.Reset()
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Queues strCommand and, if strResponse is not empty, collects text until strResponse appears
    ''' or intTimeOut ms pass; an empty strResponse or a closed link gives an empty result.
    ''' </summary>
    Public Function ftnRcc_Communicate(ByVal strCommand As String, ByVal strResponse As String, ByVal intTimeOut As Integer) As String
        Dim strReply As String = ""
        Dim strDebugMessage As String

        Try
            If classRccClient.Connected And Not (boolShutDown) Then
                ' This only queues the command, so the reply wait below may begin before the bytes
                ' have gone out.
                ftnSendCommandRcc(strCommand)
                If strResponse <> "" Then strReply = ftnWaitForExpectedResponseRcc(strResponse, intTimeOut)
                If boolDebugER1IF Then
                    strDebugMessage = ftnElapsedTimeS() & " ftnRcc_Communicate:  sent =      " & strCommand
                    frmDebug.subWriteLogs(strDebugMessage)
                    strDebugMessage = ftnElapsedTimeS() & " ftnRcc_Communicate:  received =  " & strReply
                    frmDebug.subWriteLogs(strDebugMessage)
                End If
            End If
        Catch ex As Exception
            strDebugMessage = ftnElapsedTimeS() & " EXCEPTION in ftnRcc_Communicate :  " & ex.ToString
            frmDebug.subWriteLogs(strDebugMessage)
        End Try
        Return strReply
    End Function
    ''' <summary>
    ''' Hands the command to the client thread and returns at once; the returned string is always
    ''' empty.
    ''' </summary>
    Public Function ftnSendCommandRcc(ByVal strCommand As String) As String
        Dim strReply As String = ""
        Dim strDebugMessage As String

        Try
            If classRccClient.Connected And Not (boolShutDown) Then
                evntRccClientDataPassed.Reset()
                ' vbNewLine ends the command with a carriage return and line feed.
                strRccSendMessage = strCommand & vbNewLine
                ' The flag is set before the event, so subMain sees it as soon as it wakes.
                booRccDataWaitingToSend = True
                evntRccDataWaitingToSend.Set()
            End If
        Catch ex As Exception
            strDebugMessage = ftnElapsedTimeS() & " EXCEPTION in ftnSendCommandRcc :  " & ex.ToString
            frmDebug.subWriteLogs(strDebugMessage)
            strReply = ""
        End Try
        Return strReply
    End Function
    ''' <summary>
    ''' Repeats 150 ms reads, joining their text, until the target text appears, the deadline
    ''' passes, or boolStop or boolShutDown is set. With a 1000 ms timeout and no data, that is
    ''' about seven reads. While the link is down each read returns at once, so the loop spins until
    ''' the deadline.
    ''' </summary>
    Public Function ftnWaitForExpectedResponseRcc(ByVal strTextToWaitFor As String, ByVal intTimeOut As Integer) As String
        Dim datStartTime As DateTime
        Dim strReply As String = ""
        Dim strDebugMessage As String

        Try
            ' datStartTime holds the deadline, not the start time.
            datStartTime = Now.AddMilliseconds(intTimeOut)
            Do
                strReply &= ftnGetTextRcc(150)
            Loop Until (Now > datStartTime) Or InStr(strReply, strTextToWaitFor) <> 0 Or boolStop Or boolShutDown
        Catch ex As Exception
            strDebugMessage = ftnElapsedTimeS() & " EXCEPTION in ftnWaitForExpectedResponseRcc :  " & ex.ToString
            frmDebug.subWriteLogs(strDebugMessage)
        End Try
        Return strReply
    End Function
    ''' <summary>
    ''' Waits up to intTimeOut ms for a complete line, then takes whatever text has built up, which
    ''' may be partial or empty after a timeout.
    ''' </summary>
    Public Function ftnGetTextRcc(ByVal intTimeOut As Integer) As String
        Dim strText As String = ""
        Dim strDebugMessage As String

        Try
            If classRccClient.Connected And Not (boolShutDown) Then
                ' Only while this flag is True does the receive callback hand text over. A taken
                ' mark left by an earlier wait that timed out is cleared first.
                evntRccClientDataPassed.Reset()
                boolWaitingForData = True
                ' A timeout of zero or less skips the wait and takes only what is already there.
                If intTimeOut > 0 Then evntRccDataReceived.WaitOne(intTimeOut)
                strText = strRccReceiveMessage
                strRccReceiveMessage = ""
                ' Clearing the flag first stops another handover to a reader that has left; the
                ' Set then releases a callback held in its 500 ms wait.
                boolWaitingForData = False
                evntRccDataReceived.Reset()
                evntRccClientDataPassed.Set()
            End If
        Catch ex As Exception
            strDebugMessage = ftnElapsedTimeS() & " EXCEPTION in ftnGetTextRcc :  " & ex.ToString
            frmDebug.subWriteLogs(strDebugMessage)
            evntRccDataReceived.Reset()
        End Try
        Return strText
    End Function
End Module
