Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The program started as a user would, in a process of its own: its files in a temp folder that is
''' also its working folder, settings written there, commands sent to API #1 over TCP.
''' </summary>
Friend Module ProgramProcess

    ''' <summary>Sends lines to API #1 and returns what came back up to the last "OK >".</summary>
    Function ftnSendLines(intPort As Integer, ParamArray strLines() As String) As String
        Dim dtEnd As DateTime = Now.AddSeconds(60)         ' a program just started may take a while on a busy machine
        Dim tcpClient As TcpClient = Nothing
        Do Until tcpClient IsNot Nothing
            Try
                tcpClient = New TcpClient("127.0.0.1", intPort)
            Catch ex As SocketException When Now < dtEnd
                Threading.Thread.Sleep(200)
            End Try
        Loop
        Using tcpClient
            tcpClient.ReceiveTimeout = 40000
            Dim stmClient = tcpClient.GetStream()
            Dim byteLines = Encoding.ASCII.GetBytes(String.Join(vbCrLf, strLines) & vbCrLf)
            stmClient.Write(byteLines, 0, byteLines.Length)
            Dim sbReply As New StringBuilder
            Dim byteBuffer(4095) As Byte
            Do Until Text.RegularExpressions.Regex.Matches(sbReply.ToString, "OK >").Count = strLines.Length
                Dim intBytes = stmClient.Read(byteBuffer, 0, byteBuffer.Length)
                If intBytes = 0 Then Exit Do
                sbReply.Append(Encoding.ASCII.GetString(byteBuffer, 0, intBytes))
            Loop
            Return sbReply.ToString
        End Using
    End Function

    Function ftnFreePort() As Integer
        Dim tcpListener As New TcpListener(IPAddress.Loopback, 0)
        tcpListener.Start()
        ftnFreePort = CType(tcpListener.LocalEndpoint, IPEndPoint).Port
        tcpListener.Stop()
    End Function

    ''' <summary>The folder of a stand-in in stubs/, found upwards from the test's folder.</summary>
    Function ftnStubFolder(strName As String) As String
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(strDir, "stubs", strName))
            strDir = Path.GetDirectoryName(strDir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(strDir, "stubs", strName)
    End Function

    ''' <summary>Starts the VisionServer stand-in (Azure Computer Vision) on the port.</summary>
    Function ftnStartVisionServer(intPort As Integer) As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(ftnStubFolder("VisionServer"), "bin", "Debug", "net48", "VisionServer.exe") & """ " & intPort) With {
                             .UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    ''' <summary>
    ''' A new temp folder with the program's files (and its shipped settings, the password and two
    ''' free API ports set, then changed by actSettings); returns the folder and the API #1 port.
    ''' </summary>
    Function ftnMakeFolder(strName As String, actSettings As Action(Of XElement), ByRef intAPI1Port As Integer) As String
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim strWork As String = Path.Combine(Path.GetTempPath(), "TorreRio." & strName & "." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strWork)
        For Each strFile In Directory.GetFiles(strBin).Where(Function(f) Not Path.GetFileName(f).StartsWith("TorreRio.Tests") And
                                                                   {".dll", ".exe", ".config", ".xml", ".bmp"}.Contains(Path.GetExtension(f)))
            File.Copy(strFile, Path.Combine(strWork, Path.GetFileName(strFile)))
        Next
        intAPI1Port = ftnFreePort()
        Dim xdSettings = XDocument.Load(Path.Combine(strBin, "TorreRio_Settings.xml"))
        xdSettings.Root.Element("xml_strApiPassword").Value = UiThread.strTestPassword
        xdSettings.Root.Element("xml_intAPI1Port").Value = intAPI1Port.ToString
        xdSettings.Root.Element("xml_intAPI2Port").Value = ftnFreePort().ToString
        If actSettings IsNot Nothing Then actSettings(xdSettings.Root)
        xdSettings.Save(Path.Combine(strWork, "TorreRio_Settings.xml"))
        Return strWork
    End Function

    ''' <summary>Starts "mono TorreRio.exe" in its folder (as its working folder); stdout is kept in sbOut.</summary>
    Function ftnStart(strWork As String, sbOut As StringBuilder) As Process
        Dim psiProgram As New ProcessStartInfo("mono", "TorreRio.exe") With {
            .WorkingDirectory = strWork, .UseShellExecute = False, .RedirectStandardOutput = sbOut IsNot Nothing}
        psiProgram.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim prcProgram As Process = Process.Start(psiProgram)
        If sbOut IsNot Nothing Then
            AddHandler prcProgram.OutputDataReceived, Sub(s, e)
                                                          SyncLock sbOut
                                                              sbOut.AppendLine(e.Data)
                                                          End SyncLock
                                                      End Sub
            prcProgram.BeginOutputReadLine()
        End If
        Return prcProgram
    End Function

End Module
