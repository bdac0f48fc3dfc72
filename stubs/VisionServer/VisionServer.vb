' Stand-in for the Azure Computer Vision service (the "analyze" call of API v3.2, as sent by the
' Microsoft.Azure.CognitiveServices.Vision.ComputerVision 7.0.1 client): a small HTTP server on 127.0.0.1.
' Usage: mono VisionServer.exe [port]   (default 5055); the program's vision endpoint is then http://127.0.0.1:<port>/
' Answers are computed from the image sent (see ImageAnalyser.vb). Stops on Ctrl+C or when killed.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module VisionServer
    Const MaxImageBytes As Integer = 4 * 1024 * 1024

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 5055)
        ' Plain HTTP on the loopback address only, where the real Computer Vision service is
        ' reached over HTTPS.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        AddHandler Console.CancelKeyPress, Sub(s, e) listener.Stop()
        Console.WriteLine("VisionServer listening on http://127.0.0.1:" & port & "/")
        Try
            Do
                Dim client = listener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub() Serve(client))
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            Console.WriteLine("VisionServer stopped")
        End Try
    End Sub

    ''' <summary>One request per connection (the answer says Connection: close).</summary>
    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim net = client.GetStream()
                client.ReceiveTimeout = 15000
                ' Header block, up to the empty line.
                Dim head As New List(Of Byte)
                Do
                    Dim b = net.ReadByte()
                    If b < 0 Then Return
                    head.Add(CByte(b))
                    If head.Count > 65536 Then Return
                Loop Until head.Count >= 4 AndAlso head(head.Count - 4) = 13 AndAlso head(head.Count - 3) = 10 AndAlso head(head.Count - 2) = 13 AndAlso head(head.Count - 1) = 10
                Dim lines = Encoding.ASCII.GetString(head.ToArray).Split({vbCrLf}, StringSplitOptions.None)
                Dim first = lines(0).Split(" "c)
                If first.Length < 3 Then Return
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each l In lines.Skip(1).Where(Function(x) x.Contains(":"))
                    headers(l.Substring(0, l.IndexOf(":"c)).Trim) = l.Substring(l.IndexOf(":"c) + 1).Trim
                Next
                Dim length = 0L
                If headers.ContainsKey("Content-Length") Then Long.TryParse(headers("Content-Length"), length)
                If length > MaxImageBytes Then
                    Reply(net, 400, ErrorJson("InvalidRequest", "InvalidImageSize", "Image size is too large."))
                    Return
                End If
                If headers.ContainsKey("Expect") Then Send(net, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                Dim body(CInt(length) - 1) As Byte, got = 0
                While got < length
                    Dim n = net.Read(body, got, CInt(length) - got)
                    If n <= 0 Then Return
                    got += n
                End While
                Dim result = Answer(first(0), first(1), headers, body)
                Reply(net, result.Key, result.Value)
                Console.WriteLine(Date.Now.ToString("HH:mm:ss") & " " & first(0) & " " & first(1) & " -> " & result.Key)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException
                ' client went away
            End Try
        End Using
    End Sub

    ''' <summary>Status code and JSON body for one request.</summary>
    Private Function Answer(method As String, target As String, headers As Dictionary(Of String, String), body As Byte()) As KeyValuePair(Of Integer, String)
        Dim q = target.IndexOf("?"c)
        Dim path = "/" & String.Join("/", If(q < 0, target, target.Substring(0, q)).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries))
        If Not path.Equals("/vision/v3.2/analyze", StringComparison.OrdinalIgnoreCase) Then Return Pair(404, "{""error"":{""code"":""404"",""message"":""Resource not found""}}")
        If method <> "POST" Then Return Pair(405, "{""error"":{""code"":""405"",""message"":""Method not allowed""}}")
        Dim key As String = Nothing
        ' Any non-empty key is accepted here, whereas the real service answers 401 unless the key
        ' belongs to an active resource for that endpoint.
        If Not headers.TryGetValue("Ocp-Apim-Subscription-Key", key) OrElse key = "" Then
            Return Pair(401, "{""error"":{""code"":""401"",""message"":""Access denied due to invalid subscription key or wrong API endpoint. Make sure to provide a valid key for an active subscription and use a correct regional API endpoint for your resource.""}}")
        End If
        ' visualFeatures=Description,Tags,... (case does not matter); none asked gives only the metadata.
        Dim features As New List(Of String)
        If q >= 0 Then
            ' Only visualFeatures is read from the query, whereas the real analyze call also takes
            ' parameters such as details and language, which are ignored here.
            For Each part In target.Substring(q + 1).Split("&"c)
                Dim kv = part.Split({"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Equals("visualFeatures", StringComparison.OrdinalIgnoreCase) Then
                    For Each f In Uri.UnescapeDataString(kv(1)).Split(","c).Select(Function(x) x.Trim).Where(Function(x) x <> "")
                        Dim known = {"Categories", "Tags", "Description", "Faces", "ImageType", "Color", "Adult", "Brands", "Objects"}.FirstOrDefault(Function(k) k.Equals(f, StringComparison.OrdinalIgnoreCase))
                        If known Is Nothing Then Return Pair(400, ErrorJson("InvalidRequest", "NotSupportedVisualFeature", "Specified feature type is not valid"))
                        features.Add(known)
                    Next
                End If
            Next
        End If
        ' The body is always taken as raw image bytes whatever the Content-Type, whereas the real
        ' service also accepts a JSON body that names an image URL.
        If body.Length = 0 Then Return Pair(400, ErrorJson("InvalidRequest", "InvalidImageFormat", "Input data is not a valid image."))
        Dim analysis = ImageAnalyser.Analyse(body)
        If analysis Is Nothing Then Return Pair(400, ErrorJson("InvalidRequest", "InvalidImageFormat", "Input data is not a valid image."))
        If analysis.Width < 50 OrElse analysis.Height < 50 OrElse analysis.Width > 16000 OrElse analysis.Height > 16000 Then
            Return Pair(400, ErrorJson("InvalidRequest", "InvalidImageSize", "Image must be at least 50 pixels in width and height and at most 16000."))
        End If
        Return Pair(200, analysis.ToJson(features))
    End Function

    Private Function Pair(code As Integer, json As String) As KeyValuePair(Of Integer, String)
        Return New KeyValuePair(Of Integer, String)(code, json)
    End Function

    Private Function ErrorJson(code As String, inner As String, message As String) As String
        Return "{""error"":{""code"":""" & code & """,""message"":""" & message & """,""innererror"":{""code"":""" & inner & """,""message"":""" & message & """}}}"
    End Function

    Private Sub Reply(net As IO.Stream, code As Integer, json As String)
        Dim reason = New Dictionary(Of Integer, String) From {{200, "OK"}, {400, "Bad Request"}, {401, "Unauthorized"}, {404, "Not Found"}, {405, "Method Not Allowed"}}(code)
        Dim payload = Encoding.UTF8.GetBytes(json)
        Send(net, "HTTP/1.1 " & code & " " & reason & vbCrLf & "Content-Type: application/json; charset=utf-8" & vbCrLf &
                  "apim-request-id: " & Guid.NewGuid.ToString & vbCrLf & "Content-Length: " & payload.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        net.Write(payload, 0, payload.Length)
    End Sub

    Private Sub Send(net As IO.Stream, text As String)
        Dim b = Encoding.ASCII.GetBytes(text)
        net.Write(b, 0, b.Length)
    End Sub
End Module
