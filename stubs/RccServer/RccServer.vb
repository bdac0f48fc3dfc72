' Stand-in for the ER1 Robot Control Center (er1.exe), the Evolution Robotics program whose object
' recognition TorreRio reads over TCP 127.0.0.1:9000 (modRccClient.vb, modImageRecognition.vb).
' Commands are text lines ending in CR LF; each accepted command is answered "OK" + CR LF:
'   sense objects  - turn object recognition on
'   events         - start reporting recognitions
'   clear          - stop reporting (recognitions not yet sent are dropped)
' Anything else is answered "Error: unknown command". While recognition and reporting are on, every
' 300 ms one write carries a record per object in view, one line each:
'   object "<NAME>" <features matched> <confidence> <pixel x> <pixel y> <distance cm> Rotation <deg>
' The protocol carries no robot pose, so what is in view is computed from the world file (the first
' argument, else world.txt in the working folder, else the one next to the launcher), re-read for
' every batch: the camera, the robot's pose and the objects' places. Pixel x/y come from the
' direction of the object seen from the camera, the distance is the straight-line distance
' camera-object, and Rotation is the angle at which the camera sees the object's face (0 = head on;
' only for objects with a facing).
' A world line "wheels <ticcmd state file> <left serial> <right serial> <microsteps per inch> <wheel
' separation in>" makes the robot move with the ticcmd stand-in's two wheels (a GBot 825): from the
' "pose" line (again whenever that line is changed) the pose follows the wheels' travel, read every
' 100 ms, and is written back to the "pose" line; the left wheel counts up and the right wheel down
' when driving forward.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module RccServer
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private WorldFile As String

    Private Class Camera
        Public Fov As Double = 64, Width As Integer = 640, Height As Integer = 480
        Public Offset As Double, OffsetDeg As Double, CamHeight As Double, MaxRangeCm As Double = 500
    End Class

    Private Class WorldObject
        Public Name As String, X As Double, Y As Double, H As Double, Facing As Double?
    End Class

    Sub Main(args As String())
        WorldFile = If(args.Length > 0, args(0), If(File.Exists("world.txt"), Path.GetFullPath("world.txt"),
                       Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)), "world.txt")))
        Dim listener As New TcpListener(IPAddress.Loopback, 9000)
        listener.Start()
        Console.WriteLine("er1 (RCC stand-in): listening on 127.0.0.1:9000, world " & WorldFile)
        Dim tracker As New Thread(AddressOf Track) With {.IsBackground = True}
        tracker.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim sensing = False, reporting = False
        Dim gate As New Object()
        Dim stream = client.GetStream()
        Dim send = Sub(text As String)
                       Dim bytes = Encoding.ASCII.GetBytes(text)
                       SyncLock gate
                           stream.Write(bytes, 0, bytes.Length)
                       End SyncLock
                   End Sub
        Dim open = True
        Dim reporter As New Thread(
            Sub()
                Do While open
                    Thread.Sleep(300)
                    Try
                        Dim batch As String = Nothing
                        SyncLock gate
                            If sensing AndAlso reporting Then batch = Records()
                        End SyncLock
                        If Not String.IsNullOrEmpty(batch) Then send(batch)
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                        open = False
                    End Try
                Loop
            End Sub) With {.IsBackground = True}
        reporter.Start()
        Try
            Dim buffer(4095) As Byte
            Dim pending As New StringBuilder()
            Do
                Dim n = stream.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                pending.Append(Encoding.ASCII.GetString(buffer, 0, n))
                Do
                    Dim text = pending.ToString()
                    Dim eol = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
                    If eol < 0 Then Exit Do
                    pending.Remove(0, eol + 1)
                    Dim cmd = text.Substring(0, eol).Trim().ToLowerInvariant()
                    If cmd = "" Then Continue Do
                    Console.WriteLine("er1: " & cmd)
                    Dim reply = "OK"
                    SyncLock gate
                        Select Case cmd
                            Case "sense objects" : sensing = True
                            Case "events" : reporting = True
                            Case "clear" : reporting = False
                            Case Else : reply = "Error: unknown command '" & cmd & "'"
                        End Select
                    End SyncLock
                    send(reply & vbCrLf)
                Loop
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        Finally
            open = False
            client.Close()
        End Try
    End Sub

    ''' <summary>Every 100 ms, with a "wheels" line: moves the "pose" line by the wheels' travel since the last look.</summary>
    Private Sub Track()
        Dim trackedPose As Double() = Nothing       ' x, y, heading, unrounded
        Dim trackedFrom As String = Nothing, lastTravel As Double() = Nothing
        Do
            Try
                Dim raw = File.ReadAllLines(WorldFile)
                Dim lines = raw.Select(Function(l) l.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)).ToList()
                Dim pose = lines.FirstOrDefault(Function(w) w.Length >= 4 AndAlso w(0) = "pose")
                Dim wheels = lines.FirstOrDefault(Function(w) w.Length >= 6 AndAlso w(0) = "wheels")
                If wheels Is Nothing OrElse pose Is Nothing Then
                    trackedPose = Nothing
                Else
                    Dim travel(1) As Double
                    For Each device In File.ReadAllLines(wheels(1))
                        Dim w = device.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim k = Array.IndexOf(w, "travel")
                        If w.Length > 2 AndAlso w(0) = "device" AndAlso k > 0 Then
                            If w(1) = wheels(2) Then travel(0) = Double.Parse(w(k + 1), Inv)
                            If w(1) = wheels(3) Then travel(1) = -Double.Parse(w(k + 1), Inv)
                        End If
                    Next
                    If trackedPose Is Nothing OrElse String.Join(" ", pose) <> trackedFrom Then
                        trackedFrom = String.Join(" ", pose)
                        trackedPose = {Double.Parse(pose(1), Inv), Double.Parse(pose(2), Inv), Double.Parse(pose(3), Inv)}
                    Else
                        Dim perInch = Double.Parse(wheels(4), Inv)
                        Dim dl = (travel(0) - lastTravel(0)) / perInch, dr = (travel(1) - lastTravel(1)) / perInch
                        Dim turn = (dr - dl) / Double.Parse(wheels(5), Inv) * 180 / Math.PI
                        Dim mid = (trackedPose(2) + turn / 2) * Math.PI / 180
                        trackedPose = {trackedPose(0) + (dl + dr) / 2 * Math.Cos(mid), trackedPose(1) - (dl + dr) / 2 * Math.Sin(mid),
                                       (trackedPose(2) + turn + 360) Mod 360}
                    End If
                    lastTravel = travel
                    ' Written back: Records reads the pose there, and the next start of the stand-in begins there.
                    Dim line = String.Format(Inv, "pose {0:0.0} {1:0.0} {2:0.0}", trackedPose(0), trackedPose(1), trackedPose(2))
                    If line <> trackedFrom Then
                        raw(lines.IndexOf(pose)) = line
                        File.WriteAllLines(WorldFile & ".tmp", raw)
                        File.Replace(WorldFile & ".tmp", WorldFile, Nothing)
                        trackedFrom = line
                    End If
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException
            End Try
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>The records of the objects in view from the world file's pose, or "" if none.</summary>
    Private Function Records() As String
        Dim cam As New Camera()
        Dim px, py, heading As Double
        Dim objects As New List(Of WorldObject)
        Try
            For Each raw In File.ReadAllLines(WorldFile)
                Dim w = raw.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If w.Length = 0 OrElse w(0).StartsWith("#") Then Continue For
                Select Case w(0)
                    Case "camera"
                        For k = 1 To w.Length - 2 Step 2
                            Dim v = Double.Parse(w(k + 1), Inv)
                            Select Case w(k)
                                Case "fov" : cam.Fov = v
                                Case "width" : cam.Width = CInt(v)
                                Case "height" : cam.Height = CInt(v)
                                Case "offset" : cam.Offset = v
                                Case "offsetdeg" : cam.OffsetDeg = v
                                Case "camheight" : cam.CamHeight = v
                                Case "maxrange" : cam.MaxRangeCm = v
                            End Select
                        Next
                    Case "pose"
                        px = Double.Parse(w(1), Inv) : py = Double.Parse(w(2), Inv) : heading = Double.Parse(w(3), Inv)
                    Case "object"
                        objects.Add(New WorldObject With {.Name = w(1), .X = Double.Parse(w(2), Inv), .Y = Double.Parse(w(3), Inv),
                            .H = If(w.Length > 4, Double.Parse(w(4), Inv), 0),
                            .Facing = If(w.Length > 5, Double.Parse(w(5), Inv), CType(Nothing, Double?))})
                End Select
            Next
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException
            Console.Error.WriteLine("er1: cannot read world file " & WorldFile & ": " & ex.Message)
            Return ""
        End Try

        Const Rad As Double = Math.PI / 180
        ' Camera place and axis on the map (Y down, angles counter-clockwise).
        Dim cx = px + cam.Offset * Math.Cos(heading * Rad)
        Dim cy = py - cam.Offset * Math.Sin(heading * Rad)
        Dim axis = heading - cam.OffsetDeg
        Dim sb As New StringBuilder()
        For Each o In objects
            Dim ground = Math.Sqrt((o.X - cx) ^ 2 + (o.Y - cy) ^ 2)
            Dim rise = o.H - cam.CamHeight
            Dim distanceCm = Math.Sqrt(ground ^ 2 + rise ^ 2) * 2.54
            If ground < 1 OrElse distanceCm > cam.MaxRangeCm Then Continue For
            Dim direction = Math.Atan2(-(o.Y - cy), o.X - cx) / Rad
            Dim bearing = Normalize180(direction - axis)                    ' left of the camera axis is positive
            If Math.Abs(bearing) > cam.Fov / 2 Then Continue For
            Dim rotation As Double = 0
            If o.Facing.HasValue Then
                rotation = Normalize180(direction + 180 - o.Facing.Value)  ' face normal vs. object-to-camera line
                If Math.Abs(rotation) > 75 Then Continue For
            End If
            Dim pixelX = CInt(Math.Round(cam.Width / 2 - bearing * cam.Width / cam.Fov))
            Dim elevation = Math.Atan2(rise, ground) / Rad
            Dim pixelY = CInt(Math.Round(cam.Height / 2 - elevation * cam.Width / cam.Fov))
            If pixelX < 0 OrElse pixelX >= cam.Width OrElse pixelY < 0 OrElse pixelY >= cam.Height Then Continue For
            ' Fewer features match as the object gets farther away or turns aside.
            Dim quality = (1 - distanceCm / cam.MaxRangeCm) * Math.Cos(rotation * Rad)
            Dim features = 30 + CInt(Math.Round(170 * Math.Max(0, quality)))
            sb.Append(String.Format(Inv, "object ""{0}"" {1} {2:0.000} {3} {4} {5:0.0} Rotation {6:0}", o.Name, features,
                                    0.5 + 0.5 * Math.Max(0, quality), pixelX, pixelY, distanceCm, rotation) & vbCrLf)
        Next
        Return sb.ToString()
    End Function

    Private Function Normalize180(a As Double) As Double
        a = a Mod 360
        If a > 180 Then a -= 360
        If a <= -180 Then a += 360
        Return a
    End Function
End Module
