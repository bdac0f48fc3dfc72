Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' API server #2: HTTP POST commands, answered by modAPICommands.ftnAPICommands. The words are
''' the query values of the request line, e.g. POST /?p=password&amp;c=get&amp;d=pose&amp; HTTP/1.1;
''' the reply is the body of a text/plain response.
''' </summary>
Public Class classAPI2Server

    ''' <summary>
    ''' Uses the same accept loop as server #1, giving each connection to subServeRequest on its own
    ''' background thread.
    ''' </summary>
    Public Shared Sub subMain()
        classAPI1Server.subListen("classAPI2Server", intAPI2Port, AddressOf subServeRequest)
    End Sub

    ''' <summary>
    ''' Serves one request per connection, then closes the socket, as the response's Connection:
    ''' close header says.
    ''' </summary>
    Private Shared Sub subServeRequest(tscClient As typeSocketClass)
        Try
            strStatusAPIMessage = "API: Connected " & tscClient.workSocket.RemoteEndPoint.ToString
            ' The headers, then as many bytes of body as Content-Length says
            Dim strRequest As String = ""
            ' Stays -1 until the blank line ending the headers arrives; intLength stays 0 without
            ' a Content-Length header, so a headers-only request ends the loop at once.
            Dim intHeaderEnd As Integer = -1
            Dim intLength As Integer = 0
            ' With headers ending at index 40 and Content-Length 10, reading goes on until the
            ' text holds 40 + 4 + 10 = 54 characters; a closed connection ends it early.
            Do
                Dim intBytes As Integer = tscClient.workSocket.Receive(tscClient.byteReceiveBuffer, typeSocketClass.BufferSize, SocketFlags.None)
                If intBytes = 0 Then Exit Do
                tscClient.sbReceivedData.Append(Encoding.ASCII.GetString(tscClient.byteReceiveBuffer, 0, intBytes))
                strRequest = tscClient.sbReceivedData.ToString
                intHeaderEnd = strRequest.IndexOf(vbCrLf & vbCrLf)
                If intHeaderEnd >= 0 Then
                    ' Case-insensitive and multiline, so the header matches at the start of any
                    ' header line.
                    Dim mtcLength = RegularExpressions.Regex.Match(strRequest.Substring(0, intHeaderEnd), "(?im)^content-length:\s*(\d+)")
                    If mtcLength.Success Then intLength = CInt(mtcLength.Groups(1).Value)
                End If
            Loop Until intHeaderEnd >= 0 AndAlso strRequest.Length >= intHeaderEnd + 4 + intLength
            If strRequest <> "" Then
                ' The whole raw request text is passed as the command, and the reply is built on
                ' the UI thread.
                Dim byteBody() As Byte = Encoding.ASCII.GetBytes(classAPI1Server.ftnRunAPICommand(strRequest) & vbCrLf)
                ' Content-Length counts the ASCII body bytes, reply plus CR LF.
                tscClient.workSocket.Send(Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf &
                                                                  "Content-Length: " & byteBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf))
                tscClient.workSocket.Send(byteBody)
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in classAPI2Server.subServeRequest :  " & ex.ToString)
        End Try
        tscClient.workSocket.Close()
        strStatusAPIMessage = "API: Not connected"
    End Sub

End Class
