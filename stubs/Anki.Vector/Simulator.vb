' Stand-in for the Anki.Vector SDK 0.6.x: THIS FILE SIMULATES THE ROBOT. One Vector in a room read from VectorWorld.xml
' (see that file for the format): its pose, head, lift, battery, charger, light cube, what its camera sees and what its
' proximity sensor measures. Motions run in real time (distance / speed, capped at Timing MaxActionSeconds) and the
' state is brought up to date whenever it is read. Nothing here is reachable from outside the assembly.
Imports System.Collections.ObjectModel
Imports System.Xml.Linq
Imports Anki.Vector.Objects
Imports Anki.Vector.Types

Namespace Anki.Vector.StandIn

    ''' <summary>A custom cube of the world file.</summary>
    Friend NotInheritable Class WorldCube
        Friend Marker As CustomObjectMarker
        Friend X, Y, Z, Size, MarkerSize As Double
        Friend Obj As CustomCube
    End Class

    ''' <summary>A timed motion of one channel: values at key times, linear in between.</summary>
    Friend NotInheritable Class Motion
        Friend ReadOnly Times() As Double
        Friend ReadOnly Values()() As Double
        Friend Done As Boolean
        Friend Sub New(times() As Double, values()() As Double)
            Me.Times = times : Me.Values = values
        End Sub
        Friend ReadOnly Property EndTime As Double
            Get
                Return Times(Times.Length - 1)
            End Get
        End Property
        Friend Function At(t As Double) As Double()
            If t >= EndTime Then Return CType(Values(Values.Length - 1).Clone(), Double())
            Dim i = 0
            While i < Times.Length - 2 AndAlso t >= Times(i + 1)
                i += 1
            End While
            Dim f = If(Times(i + 1) > Times(i), Math.Max(0, (t - Times(i)) / (Times(i + 1) - Times(i))), 1.0)
            Return Values(i).Select(Function(v, k) v + (Values(i + 1)(k) - v) * f).ToArray()
        End Function
    End Class

    ''' <summary>Builds a drive path (x, y, unwrapped heading) of turns and straight legs at the motion-profile speeds.</summary>
    Friend NotInheritable Class PathBuilder
        Friend ReadOnly Vals As New List(Of Double())
        Friend ReadOnly Durs As New List(Of Double)
        Friend Sub New(start() As Double)
            Vals.Add(start)
        End Sub
        Private ReadOnly Property Last As Double()
            Get
                Return Vals(Vals.Count - 1)
            End Get
        End Property
        Friend Sub TurnTo(heading As Double)
            Dim d = Sim.Wrap(heading - Last(2))
            If Math.Abs(d) < 0.001 Then Return
            Vals.Add({Last(0), Last(1), Last(2) + d})
            Durs.Add(Math.Abs(d) / Sim.TurnSpeed)
        End Sub
        Friend Sub TurnToward(x As Double, y As Double)
            If Math.Abs(x - Last(0)) + Math.Abs(y - Last(1)) > 1 Then TurnTo(Math.Atan2(y - Last(1), x - Last(0)))
        End Sub
        ''' <summary>Straight to (x, y) keeping the heading (backwards if the point is behind).</summary>
        Friend Sub MoveTo(x As Double, y As Double)
            Dim d = Math.Sqrt((x - Last(0)) ^ 2 + (y - Last(1)) ^ 2)
            If d < 0.5 Then Return
            Vals.Add({x, y, Last(2)})
            Durs.Add(d / Sim.DriveSpeed)
        End Sub
    End Class

    Friend NotInheritable Class Sim
        Friend Shared ReadOnly Lock As New Object
        Private Shared inst As Sim

        Friend Const DRIVE = 0, HEAD = 1, LIFT = 2
        Friend Const DriveSpeed = 100.0, TurnSpeed = Math.PI / 2        ' mm/s, rad/s of the robot's own path behaviors
        Friend Const HeadMin = -22 * Math.PI / 180, HeadMax = 45 * Math.PI / 180
        Friend Const LiftMin = 32.0, LiftMax = 92.0, LiftCarry = 75.0, LiftRelease = 45.0
        Private Const WheelBase = 48.0, BodyRadius = 40.0, FrontMm = 30.0
        Private Const LightSize = 44.0, LightMarker = 31.1
        Private Const VoltsFull = 4.2, VoltsEmpty = 3.4, DrainIdle = 0.0002, DrainMoving = 0.0003, ChargeRate = 0.01  ' V, V/s
        Friend Const DockRange = 4000.0, CubeRange = 1500.0

        ' the world (VectorWorld.xml)
        Friend RobotName As String, RobotSerial As String
        Private roomW, roomD, chargerX, chargerY, chargerTh As Double
        Friend CamW, CamH As Integer
        Private fovDeg, camZ, camFwd, camRange, proxRange As Double
        Friend MaxAction As Double
        Friend ReadOnly Cubes As New List(Of WorldCube)
        Friend Light As LightCube
        Private lightX, lightY As Double

        ' the state
        Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
        Private ReadOnly cur(2)() As Double
        Private ReadOnly mot(2) As Motion
        Private wheelL, wheelR, lastT, battery As Double
        Friend OnCharger, Carrying, Detection As Boolean
        Friend ReadOnly Defined As New Dictionary(Of CustomObjectMarker, CustomObjectType)
        Friend AnimUntil As Double, Pathing As Integer

        Friend Shared Function Instance() As Sim
            SyncLock Lock
                If inst Is Nothing Then inst = New Sim()
                Return inst
            End SyncLock
        End Function

        Private Sub New()
            Dim file = Path.Combine(Directory.GetCurrentDirectory(), "VectorWorld.xml")
            If Not IO.File.Exists(file) Then file = Path.Combine(Path.GetDirectoryName(GetType(Sim).Assembly.Location), "VectorWorld.xml")
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("VectorWorld.xml is in neither the working directory nor " & Path.GetDirectoryName(file), file)
            Dim w = XElement.Load(file)
            Dim num = Function(e As XElement, a As String, def As Double) As Double
                          Dim v = e?.Attribute(a)?.Value
                          Return If(v Is Nothing, def, Double.Parse(v, Globalization.CultureInfo.InvariantCulture))
                      End Function
            Dim r = w.Element("Robot"), c = w.Element("Camera")
            RobotName = If(r?.Attribute("Name")?.Value, "Vector-S1M1")
            RobotSerial = If(r?.Attribute("Serial")?.Value, "00e2s1m1")
            roomW = num(w.Element("Room"), "WidthMm", 5080) : roomD = num(w.Element("Room"), "DepthMm", 3810)
            chargerX = num(w.Element("Charger"), "X", 305) : chargerY = num(w.Element("Charger"), "Y", roomD / 2)
            chargerTh = num(w.Element("Charger"), "AngleDeg", 0) * Math.PI / 180
            CamW = CInt(num(c, "WidthPx", 640)) : CamH = CInt(num(c, "HeightPx", 360)) : fovDeg = num(c, "FovDeg", 60)
            camZ = num(c, "HeightMm", 40) : camFwd = num(c, "ForwardMm", 0) : camRange = num(c, "MaxRangeMm", 4500)
            MaxAction = num(w.Element("Timing"), "MaxActionSeconds", 2)
            proxRange = num(w.Element("Proximity"), "MaxRangeMm", 1000)
            Dim id = 1
            If w.Element("LightCube") IsNot Nothing Then
                Light = New LightCube(id) : id += 1
                lightX = num(w.Element("LightCube"), "X", 0) : lightY = num(w.Element("LightCube"), "Y", 0)
            End If
            For Each e In w.Elements("Cube")
                Cubes.Add(New WorldCube With {
                    .Marker = CType([Enum].Parse(GetType(CustomObjectMarker), e.Attribute("Marker").Value, True), CustomObjectMarker),
                    .X = num(e, "X", 0), .Y = num(e, "Y", 0), .Z = num(e, "Z", 45.72), .Size = num(e, "SizeMm", 91.44),
                    .MarkerSize = num(e, "MarkerSizeMm", 88.5), .Obj = New CustomCube(id)})
                id += 1
            Next
            cur(DRIVE) = {num(r, "X", roomW / 2), num(r, "Y", roomD / 2), num(r, "AngleDeg", 0) * Math.PI / 180}
            If r?.Attribute("OnCharger")?.Value?.ToLowerInvariant() = "true" Then
                cur(DRIVE) = {chargerX, chargerY, chargerTh} : OnCharger = True
            End If
            cur(HEAD) = {0} : cur(LIFT) = {LiftMin}
            battery = num(r, "BatteryVolts", 4.05)
        End Sub

        Friend Shared Function Wrap(a As Double) As Double
            a = Math.IEEERemainder(a, 2 * Math.PI)
            Return If(a <= -Math.PI, a + 2 * Math.PI, a)
        End Function

        Friend ReadOnly Property Now As Double
            Get
                Return clock.Elapsed.TotalSeconds
            End Get
        End Property

        ''' <summary>A fresh SDK session: no custom objects defined, detection off, nothing seen yet.</summary>
        Friend Sub NewSession()
            Defined.Clear() : Detection = False
            For Each o In AllObjects()
                o.Seen = False : o.Visible = False
            Next
        End Sub

        Private Iterator Function AllObjects() As IEnumerable(Of ObservableObject)
            If Light IsNot Nothing Then Yield Light
            For Each c In Cubes
                Yield c.Obj
            Next
        End Function

        ''' <summary>Brings the state up to the present: wheel motion, finished motions, battery, leaving the charger.</summary>
        Friend Sub Advance()
            Dim t = Now, dt = t - lastT
            If mot(DRIVE) Is Nothing AndAlso (wheelL <> 0 OrElse wheelR <> 0) Then
                Dim p = cur(DRIVE), v = (wheelL + wheelR) / 2, w = (wheelR - wheelL) / WheelBase
                If Math.Abs(w) < 0.000001 Then
                    p(0) += v * dt * Math.Cos(p(2)) : p(1) += v * dt * Math.Sin(p(2))
                Else
                    Dim th1 = p(2) + w * dt
                    p(0) += v / w * (Math.Sin(th1) - Math.Sin(p(2))) : p(1) -= v / w * (Math.Cos(th1) - Math.Cos(p(2)))
                    p(2) = th1
                End If
                cur(DRIVE) = Clamp(p)
            End If
            For ch = 0 To 2
                If mot(ch) IsNot Nothing AndAlso t >= mot(ch).EndTime Then
                    cur(ch) = If(ch = DRIVE, Clamp(mot(ch).At(t)), mot(ch).At(t))
                    mot(ch).Done = True : mot(ch) = Nothing
                End If
            Next
            If OnCharger Then
                battery = Math.Min(VoltsFull, battery + ChargeRate * dt)
                Dim p = DrivePose()
                If Math.Sqrt((p(0) - chargerX) ^ 2 + (p(1) - chargerY) ^ 2) > 15 Then OnCharger = False
            Else
                battery = Math.Max(VoltsEmpty, battery - (DrainIdle + If(IsMoving, DrainMoving, 0)) * dt)
            End If
            lastT = t
        End Sub

        Private Function Clamp(p() As Double) As Double()
            p(0) = Math.Min(Math.Max(p(0), BodyRadius), roomW - BodyRadius)
            p(1) = Math.Min(Math.Max(p(1), BodyRadius), roomD - BodyRadius)
            Return p
        End Function

        ''' <summary>x, y (mm), heading (rad, unwrapped) now.</summary>
        Friend Function DrivePose() As Double()
            Return If(mot(DRIVE) Is Nothing, CType(cur(DRIVE).Clone(), Double()), Clamp(mot(DRIVE).At(Now)))
        End Function

        Friend Function Value(ch As Integer) As Double
            Return If(mot(ch) Is Nothing, cur(ch)(0), mot(ch).At(Now)(0))
        End Function

        Friend ReadOnly Property IsMoving As Boolean
            Get
                Return mot(DRIVE) IsNot Nothing OrElse wheelL <> 0 OrElse wheelR <> 0
            End Get
        End Property

        Friend ReadOnly Property Volts As Single
            Get
                Return CSng(battery)
            End Get
        End Property

        Friend ReadOnly Property IsCharging As Boolean
            Get
                Return OnCharger AndAlso battery < VoltsFull - 0.001
            End Get
        End Property

        ''' <summary>Stops a channel where it is now (its motion then reports "not done").</summary>
        Friend Sub Halt(ch As Integer)
            If mot(ch) IsNot Nothing Then
                cur(ch) = If(ch = DRIVE, DrivePose(), {Value(ch)})
                mot(ch) = Nothing
            End If
            If ch = DRIVE Then wheelL = 0 : wheelR = 0
        End Sub

        Friend Sub SetWheels(l As Double, r As Double)
            Advance() : Halt(DRIVE)
            wheelL = l : wheelR = r
        End Sub

        ''' <summary>Starts a motion through the given values; durations are scaled down so the whole takes at most MaxAction.</summary>
        Friend Function StartMotion(ch As Integer, vals As List(Of Double()), durs As List(Of Double)) As Motion
            Advance() : Halt(ch)
            Dim total = durs.Sum(), k = If(total > MaxAction AndAlso total > 0, MaxAction / total, 1.0)
            Dim times(vals.Count - 1) As Double
            times(0) = Now
            For i = 1 To vals.Count - 1
                times(i) = times(i - 1) + durs(i - 1) * k
            Next
            If vals.Count = 1 Then
                vals.Add(vals(0)) : times = {Now, Now}
            End If
            mot(ch) = New Motion(times, vals.ToArray())
            Return mot(ch)
        End Function

        ''' <summary>Waits for a motion; True if it finished, False if it was stopped or replaced.</summary>
        Friend Shared Async Function Run(m As Motion) As Task(Of Boolean)
            Dim s = Instance()
            Do
                Dim waitMs As Integer
                SyncLock Lock
                    s.Advance()
                    If m.Done Then Return True
                    If Not s.mot.Contains(m) Then Return False
                    waitMs = CInt(Math.Ceiling((m.EndTime - s.Now) * 1000))
                End SyncLock
                Await Task.Delay(Math.Max(1, Math.Min(waitMs, 50))).ConfigureAwait(False)
            Loop
        End Function

        ' ---- behaviors that plan their own path ----

        Friend Function DockPath() As Motion
            Dim p = DrivePose()
            If Math.Sqrt((p(0) - chargerX) ^ 2 + (p(1) - chargerY) ^ 2) > DockRange Then Return Nothing
            Dim preX = chargerX + 100 * Math.Cos(chargerTh), preY = chargerY + 100 * Math.Sin(chargerTh)
            Dim b As New PathBuilder(p)
            b.TurnToward(preX, preY) : b.MoveTo(preX, preY) : b.TurnTo(chargerTh) : b.MoveTo(chargerX, chargerY)
            Return StartMotion(DRIVE, b.Vals, b.Durs)
        End Function

        ''' <summary>Path that ends facing the light cube with the robot's front gap mm from its face; Nothing if out of reach.</summary>
        Friend Function CubePath(gap As Double, range As Double) As Motion
            If Light Is Nothing OrElse Carrying Then Return Nothing
            Dim p = DrivePose(), d = Math.Sqrt((lightX - p(0)) ^ 2 + (lightY - p(1)) ^ 2)
            If d > range Then Return Nothing
            Dim reach = gap + FrontMm + LightSize / 2, b As New PathBuilder(p)
            b.TurnToward(lightX, lightY)
            If d > reach Then b.MoveTo(lightX - (lightX - p(0)) / d * reach, lightY - (lightY - p(1)) / d * reach)
            Return StartMotion(DRIVE, b.Vals, b.Durs)
        End Function

        ''' <summary>True when the light cube is within the range at which the robot sees cubes, so it can drive to it.</summary>
        Friend Function CanPickUp() As Boolean
            If Light Is Nothing OrElse Carrying Then Return False
            Dim p = DrivePose()
            Return Math.Sqrt((lightX - p(0)) ^ 2 + (lightY - p(1)) ^ 2) <= CubeRange
        End Function

        ''' <summary>With the lift down while carrying, the cube is left on the floor in front of the robot.</summary>
        Friend Sub CheckRelease()
            If Carrying AndAlso Value(LIFT) < LiftRelease Then
                Dim p = DrivePose(), a = FrontMm + LightSize / 2
                lightX = p(0) + a * Math.Cos(p(2)) : lightY = p(1) + a * Math.Sin(p(2))
                Carrying = False
            End If
        End Sub

        ' ---- sensors ----

        ''' <summary>Distance (mm) from the front of the robot to the first wall or cube straight ahead.</summary>
        Friend Function ProximityMm(ByRef quality As Single) As Double
            Dim p = DrivePose(), c = Math.Cos(p(2)), s = Math.Sin(p(2))
            Dim ox = p(0) + FrontMm * c, oy = p(1) + FrontMm * s, best = Double.MaxValue
            If c > 0.000001 Then best = Math.Min(best, (roomW - ox) / c)
            If c < -0.000001 Then best = Math.Min(best, -ox / c)
            If s > 0.000001 Then best = Math.Min(best, (roomD - oy) / s)
            If s < -0.000001 Then best = Math.Min(best, -oy / s)
            Dim obstacles = Cubes.Select(Function(k) {k.X, k.Y, k.Size / 2}).ToList()
            If Light IsNot Nothing AndAlso Not Carrying Then obstacles.Add({lightX, lightY, LightSize / 2})
            For Each o In obstacles
                Dim along = (o(0) - ox) * c + (o(1) - oy) * s, off2 = (o(0) - ox) ^ 2 + (o(1) - oy) ^ 2 - along ^ 2
                If along > 0 AndAlso off2 <= o(2) ^ 2 Then best = Math.Min(best, along - Math.Sqrt(o(2) ^ 2 - off2))
            Next
            best = Math.Max(0, best)
            quality = If(best <= proxRange, 0.5F, 0F)
            Return best
        End Function

        ''' <summary>
        ''' Where a marker of markerSize (mm) at the centre (x, y, z) of a cube of size (mm) shows in the image, or Nothing.
        ''' Pixels are linear in angle (CamW / fov per degree) from the image centre; the marker is f·s/depth pixels tall
        ''' (f = CamW/2 / tan(fov/2), depth = face distance · cos of the horizontal and vertical angles), the vertical angle
        ''' being taken, as TorreRio's ftnObjectDistanceFromCamera_cm takes it, at the box's centre.
        ''' </summary>
        Private Function Project(x As Double, y As Double, z As Double, size As Double, markerSize As Double) As ImageRect
            Dim p = DrivePose(), tilt = Value(HEAD)
            Dim cx = p(0) + camFwd * Math.Cos(p(2)), cy = p(1) + camFwd * Math.Sin(p(2))
            Dim horiz = Math.Sqrt((x - cx) ^ 2 + (y - cy) ^ 2), dz = z - camZ
            Dim face = Math.Sqrt(horiz ^ 2 + dz ^ 2) - size / 2
            If face < 30 OrElse face > camRange Then Return Nothing
            Dim ax = Wrap(Math.Atan2(y - cy, x - cx) - p(2)) * 180 / Math.PI
            Dim ay = (Math.Atan2(dz, horiz) - tilt) * 180 / Math.PI
            If Math.Abs(ax) > fovDeg / 2 Then Return Nothing
            Dim perDeg = CamW / fovDeg, f = CamW / 2 / Math.Tan(fovDeg / 2 * Math.PI / 180)
            Dim px = CamW / 2 - ax * perDeg, py = CamH / 2 - ay * perDeg, h = 0.0, ayProg = ay
            For i = 1 To 5
                h = f * markerSize / (face * Math.Cos(ax * Math.PI / 180) * Math.Cos(ayProg * Math.PI / 180))
                ayProg = (CamH \ 2 - py) / CamW * fovDeg
            Next
            Dim r As New ImageRect(CSng(px - h / 2), CSng(py - h / 2), CSng(h), CSng(h))
            If r.X < 0 OrElse r.Y < 0 OrElse r.X + r.Width > CamW OrElse r.Y + r.Height > CamH Then Return Nothing
            Return r
        End Function

        ''' <summary>Looks: custom cubes (with detection on and their marker defined) and the light cube in view.</summary>
        Friend Function Observe() As ReadOnlyObservableCollection(Of ObservableObject)
            Advance()
            Dim seen As New ObservableCollection(Of ObservableObject)
            If Light IsNot Nothing Then
                Dim r = If(Carrying, Nothing, Project(lightX, lightY, LightSize / 2, LightSize, LightMarker))
                Mark(Light, r, seen)
            End If
            For Each c In Cubes
                Dim known = Defined.ContainsKey(c.Marker)
                If known Then c.Obj.Type = Defined(c.Marker)
                Mark(c.Obj, If(known AndAlso Detection, Project(c.X, c.Y, c.Z, c.Size, c.MarkerSize), Nothing), seen)
            Next
            Return New ReadOnlyObservableCollection(Of ObservableObject)(seen)
        End Function

        Private Shared Sub Mark(o As ObservableObject, r As ImageRect, seen As ObservableCollection(Of ObservableObject))
            o.Visible = r IsNot Nothing
            If o.Visible Then o.Rect = r : o.Seen = True
            If o.Seen Then seen.Add(o)
        End Sub

    End Class

End Namespace
