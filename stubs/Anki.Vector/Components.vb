' Stand-in for the Anki.Vector SDK 0.6.x, namespace Anki.Vector: the robot's components (Behavior, Motors, Control,
' Camera, Screen, Vision, World, Animation) acting on the simulated robot of Simulator.vb. Only the members TorreRio uses.
' Actions need a connection (else InvalidOperationException) and control (else they fail without moving).
Imports System.Collections.ObjectModel
Imports System.Drawing.Imaging
Imports Anki.Vector.Objects
Imports Anki.Vector.StandIn
Imports Anki.Vector.Types

Namespace Anki.Vector

    Public NotInheritable Class AnimationComponent
        Private ReadOnly r As Robot
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        ''' <summary>Plays for half a second per loop (capped); the robot shows IsAnimating meanwhile.</summary>
        Public Async Function PlayAnimation(animationName As String, Optional loopCount As UInteger = 1, Optional ignoreBodyTrack As Boolean = False,
                                            Optional ignoreHeadTrack As Boolean = False, Optional ignoreLiftTrack As Boolean = False) As Task(Of StatusCode)
            ' Unlike the SDK, which plays the named animation on the robot, this stub plays
            ' nothing. animationName and the ignore flags are unused, and only the delay passes.
            r.EnsureConnected()
            If Not r.ControlHeld Then Return New StatusCode()
            Dim seconds As Double
            SyncLock Sim.Lock
                seconds = Math.Min(0.5 * Math.Max(1UI, loopCount), r.S.MaxAction)
                r.S.AnimUntil = r.S.Now + seconds
            End SyncLock
            Await Task.Delay(CInt(seconds * 1000)).ConfigureAwait(False)
            Return New StatusCode()
        End Function
    End Class

    Public NotInheritable Class BehaviorComponent
        Private ReadOnly r As Robot
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        ''' <summary>Starts a motion (under the lock) and waits for it; False without control, without a motion, or when stopped.</summary>
        Private Async Function Act(start As Func(Of Sim, Motion), Optional pathing As Boolean = False) As Task(Of Boolean)
            r.EnsureConnected()
            If Not r.ControlHeld Then Return False
            Dim m As Motion
            SyncLock Sim.Lock
                r.S.Advance()
                m = start(r.S)
                If m IsNot Nothing AndAlso pathing Then r.S.Pathing += 1
            End SyncLock
            If m Is Nothing Then Return False
            Try
                Return Await Sim.Run(m).ConfigureAwait(False)
            Finally
                If pathing Then
                    SyncLock Sim.Lock
                        r.S.Pathing -= 1
                    End SyncLock
                End If
            End Try
        End Function

        Private Shared Function Single1(ch As Integer, s As Sim, target As Double, seconds As Double) As Motion
            Return s.StartMotion(ch, New List(Of Double()) From {New Double() {s.Value(ch)}, New Double() {target}}, New List(Of Double) From {seconds})
        End Function

        ''' <summary>
        ''' shouldPlayAnimation and numRetries are ignored here, as numRetries is in every behavior
        ''' of this stub, whereas the SDK plays driving animations and retries failed actions.
        ''' </summary>
        Public Async Function DriveStraight(distanceMm As Single, speedMmps As Single, Optional shouldPlayAnimation As Boolean = True,
                                           Optional numRetries As Integer = 0) As Task(Of ActionResult)
            Dim ok = Await Act(Function(s)
                                   Dim p = s.DrivePose()
                                   Dim target = New Double() {p(0) + distanceMm * Math.Cos(p(2)), p(1) + distanceMm * Math.Sin(p(2)), p(2)}
                                   Dim speed = If(speedMmps <> 0, Math.Abs(speedMmps), Sim.DriveSpeed)
                                   Return s.StartMotion(Sim.DRIVE, New List(Of Double()) From {p, target}, New List(Of Double) From {Math.Abs(distanceMm) / speed})
                               End Function).ConfigureAwait(False)
            Return New ActionResult(ok)
        End Function

        ''' <summary>Turns by angle (rad, counter-clockwise), or to heading angle when isAbsolute.</summary>
        Public Async Function TurnInPlace(angle As Single, Optional speed As Single = 0, Optional acceleration As Single = 0, Optional angleTolerance As Single = 0,
                                          Optional isAbsolute As Boolean = False, Optional numRetries As Integer = 0) As Task(Of ActionResult)
            ' speed is the only option used here. acceleration, angleTolerance and numRetries have
            ' no effect, though the SDK passes them to the robot.
            Dim ok = Await Act(Function(s)
                                   Dim p = s.DrivePose()
                                   Dim delta = If(isAbsolute, Sim.Wrap(angle - p(2)), CDbl(angle))
                                   Dim rate = If(speed <> 0, Math.Abs(speed), Sim.TurnSpeed)
                                   Return s.StartMotion(Sim.DRIVE, New List(Of Double()) From {p, New Double() {p(0), p(1), p(2) + delta}}, New List(Of Double) From {Math.Abs(delta) / rate})
                               End Function).ConfigureAwait(False)
            Return New ActionResult(ok)
        End Function

        ''' <summary>Head angle in radians, limited to -22..45 degrees; maxSpeed in rad/s.</summary>
        Public Async Function SetHeadAngle(angle As Single, Optional acceleration As Single = 10, Optional maxSpeed As Single = 10, Optional duration As Single = 0,
                                           Optional numRetries As Integer = 0) As Task(Of ActionResult)
            ' acceleration and numRetries have no effect in this stub.
            Dim ok = Await Act(Function(s)
                                   Dim target = Math.Min(Math.Max(angle, Sim.HeadMin), Sim.HeadMax)
                                   Dim seconds = If(duration > 0, duration, Math.Abs(target - s.Value(Sim.HEAD)) / If(maxSpeed > 0, maxSpeed, 10))
                                   Return Single1(Sim.HEAD, s, target, seconds)
                               End Function).ConfigureAwait(False)
            Return New ActionResult(ok)
        End Function

        ''' <summary>
        ''' Lift height as TorreRio computes it, height = (mm - 31) / 57.3, so LiftHeightMm reads back height * 57.3 + 31,
        ''' limited to 32..92 mm; maxSpeed in height units per second. Lowering below 45 mm puts a carried cube down.
        ''' </summary>
        Public Async Function SetLiftHeight(height As Single, Optional acceleration As Single = 10, Optional maxSpeed As Single = 10, Optional duration As Single = 0,
                                            Optional numRetries As Integer = 0) As Task(Of ActionResult)
            Dim ok = Await Act(Function(s)
                                   Dim target = Math.Min(Math.Max(height * 57.3 + 31, Sim.LiftMin), Sim.LiftMax)
                                   Dim seconds = If(duration > 0, duration, Math.Abs(target - s.Value(Sim.LIFT)) / 57.3 / If(maxSpeed > 0, maxSpeed, 10))
                                   Return Single1(Sim.LIFT, s, target, seconds)
                               End Function).ConfigureAwait(False)
            SyncLock Sim.Lock
                r.S.Advance()
                r.S.CheckRelease()
            End SyncLock
            Return New ActionResult(ok)
        End Function

        ''' <summary>Drives to the charger (within 4 m) and backs onto it; IsOnCharger until the robot drives off.</summary>
        Public Async Function DriveOnCharger() As Task(Of BehaviorResult)
            r.EnsureConnected()
            SyncLock Sim.Lock
                r.S.Advance()
                If r.S.OnCharger AndAlso r.ControlHeld Then Return New BehaviorResult(True)
            End SyncLock
            Dim ok = Await Act(Function(s) s.DockPath(), True).ConfigureAwait(False)
            If ok Then
                SyncLock Sim.Lock
                    r.S.Advance()
                    r.S.OnCharger = True
                End SyncLock
            End If
            Return New BehaviorResult(ok)
        End Function

        ''' <summary>Drives up to the light cube (within 1.5 m), stopping distanceFromCube mm before its face.</summary>
        Public Async Function GoToCube(distanceFromCube As Single, Optional numRetries As Integer = 0) As Task(Of ActionResult)
            Dim ok = Await Act(Function(s) s.CubePath(distanceFromCube, Sim.CubeRange), True).ConfigureAwait(False)
            Return New ActionResult(ok)
        End Function

        ''' <summary>Picks up the light cube when it is within CubeRange: lift down, turn and drive up to it, lift.</summary>
        Public Async Function PickupObject(lightCube As LightCube, Optional usePreDockPose As Boolean = True, Optional numRetries As Integer = 0) As Task(Of ActionResult)
            ' usePreDockPose is ignored here.
            r.EnsureConnected()
            Dim ok As Boolean
            SyncLock Sim.Lock
                r.S.Advance()
                ok = r.ControlHeld AndAlso lightCube IsNot Nothing AndAlso lightCube Is r.S.Light AndAlso r.S.CanPickUp()
                If ok Then r.S.Pathing += 1
            End SyncLock
            If Not ok Then Return New ActionResult(False)
            Try
                ok = Await Act(Function(s) Single1(Sim.LIFT, s, Sim.LiftMin, (s.Value(Sim.LIFT) - Sim.LiftMin) / 57.3)).ConfigureAwait(False) AndAlso
                     Await Act(Function(s) s.CubePath(0, Sim.CubeRange)).ConfigureAwait(False)
                If ok Then
                    SyncLock Sim.Lock
                        r.S.Carrying = True
                    End SyncLock
                    ok = Await Act(Function(s) Single1(Sim.LIFT, s, Sim.LiftCarry, (Sim.LiftCarry - s.Value(Sim.LIFT)) / 57.3)).ConfigureAwait(False)
                End If
            Finally
                SyncLock Sim.Lock
                    r.S.Pathing -= 1
                End SyncLock
            End Try
            Return New ActionResult(ok)
        End Function

        ''' <summary>Speaks for 60 ms per character (capped).</summary>
        Public Async Function SayText(text As String, Optional useVectorVoice As Boolean = True, Optional durationScalar As Single = 1) As Task(Of StatusCode)
            r.EnsureConnected()
            If r.ControlHeld Then
                ' No speech is produced, unlike the SDK's text-to-speech. useVectorVoice is
                ' ignored, and only the waiting time is simulated.
                Await Task.Delay(CInt(1000 * Math.Min(0.06 * If(text, "").Length * Math.Max(durationScalar, 0.1), r.S.MaxAction))).ConfigureAwait(False)
            End If
            Return New StatusCode()
        End Function

        ''' <summary>Speeds of the robot's own path behaviors.</summary>
        Public ReadOnly Property MotionProfile As MotionProfile
            Get
                Return New MotionProfile(CSng(Sim.DriveSpeed), CSng(Sim.TurnSpeed))
            End Get
        End Property
    End Class

    Public NotInheritable Class CameraComponent
        Private ReadOnly r As Robot
        Private started As Boolean, frameNo As Integer
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        Public Function StartFeed() As Task
            r.EnsureConnected()
            started = True
            Return Task.Delay(10)
        End Function

        ''' <summary>
        ''' The latest frame as image-file bytes, Nothing before StartFeed: the *.jpg, *.jpeg, *.png, *.bmp files of the folder
        ''' "Camera" in the working directory, sorted by name, one per read, cycling (folder re-read every time). Without
        ''' such files, a grey JPEG of the camera size with the objects in view drawn as dark squares.
        ''' </summary>
        Public ReadOnly Property ImageData As Byte()
            Get
                ' The SDK's frames come from the robot's camera, so a program that reads this
                ' property gets files or drawings only under this stub.
                If Not started OrElse Not r.Connected Then Return Nothing
                Dim folder = Path.Combine(Directory.GetCurrentDirectory(), "Camera"), exts = {".jpg", ".jpeg", ".png", ".bmp"}
                Dim files = If(Directory.Exists(folder), Directory.GetFiles(folder).Where(Function(f) exts.Contains(Path.GetExtension(f).ToLowerInvariant())).
                    OrderBy(Function(f) Path.GetFileName(f), StringComparer.OrdinalIgnoreCase).ToArray(), {})
                If files.Length > 0 Then
                    Dim name = files(frameNo Mod files.Length)
                    frameNo = (frameNo + 1) Mod files.Length
                    Return File.ReadAllBytes(name)
                End If
                Dim seen As ReadOnlyObservableCollection(Of ObservableObject)
                SyncLock Sim.Lock
                    seen = r.S.Observe()
                End SyncLock
                Using bmp As New Bitmap(r.S.CamW, r.S.CamH), g = Graphics.FromImage(bmp), ms As New MemoryStream()
                    g.Clear(System.Drawing.Color.LightGray)
                    For Each o In seen.Where(Function(x) x.IsVisible)
                        g.FillRectangle(Brushes.DimGray, o.LastImageRect.X, o.LastImageRect.Y, o.LastImageRect.Width, o.LastImageRect.Height)
                    Next
                    bmp.Save(ms, ImageFormat.Jpeg)
                    Return ms.ToArray()
                End Using
            End Get
        End Property
    End Class

    Public NotInheritable Class ControlComponent
        Private ReadOnly r As Robot
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        Public ReadOnly Property HasControl As Boolean
            Get
                Return r.Connected AndAlso r.ControlHeld
            End Get
        End Property

        Public Async Function RequestControl(priority As ControlPriority, Optional timeout As Integer = 10000) As Task(Of Boolean)
            r.EnsureConnected()
            ' Control is granted every time, whatever the priority and timeout, whereas the SDK
            ' asks the robot for it and can fail.
            Await Task.Delay(10).ConfigureAwait(False)
            r.ControlHeld = True
            Return True
        End Function

        Public Async Function ReleaseControl() As Task(Of Boolean)
            r.EnsureConnected()
            Await Task.Delay(10).ConfigureAwait(False)
            r.ControlHeld = False
            Return True
        End Function
    End Class

    Public NotInheritable Class MotorComponent
        Private ReadOnly r As Robot
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        ''' <summary>Wheel speeds in mm/s (left, right); the robot moves until they are changed or stopped.</summary>
        Public Function SetWheelMotors(leftWheelSpeed As Single, rightWheelSpeed As Single, Optional leftWheelAccel As Single = 0,
                                       Optional rightWheelAccel As Single = 0) As Task(Of StatusCode)
            r.EnsureConnected()
            If r.ControlHeld Then
                SyncLock Sim.Lock
                    r.S.SetWheels(leftWheelSpeed, rightWheelSpeed)
                End SyncLock
            End If
            Return Task.FromResult(New StatusCode())
        End Function

        ''' <summary>Stops wheels, head and lift where they are; running actions end unsuccessfully.</summary>
        Public Function StopAllMotors() As Task(Of StatusCode)
            r.EnsureConnected()
            If r.ControlHeld Then
                SyncLock Sim.Lock
                    r.S.Advance()
                    For ch = 0 To 2
                        r.S.Halt(ch)
                    Next
                End SyncLock
            End If
            Return Task.FromResult(New StatusCode())
        End Function
    End Class

    Public NotInheritable Class ScreenComponent
        Private ReadOnly r As Robot
        Friend Const ScreenWidth = 184, ScreenHeight = 96
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        ''' <summary>The last image shown on the face (184 x 96, 3 bytes RGB per pixel), Nothing before the first.</summary>
        Public ReadOnly Property LastImage As Byte()

        Public Function DisplayImageRgb24(imageData As Byte(), durationMs As UInteger, Optional interruptRunning As Boolean = True) As Task(Of StatusCode)
            ' durationMs and interruptRunning are ignored. The image is only stored, with no face
            ' display involved.
            r.EnsureConnected()
            If imageData Is Nothing Then Throw New ArgumentNullException(NameOf(imageData))
            If imageData.Length <> ScreenWidth * ScreenHeight * 3 Then Throw New ArgumentException("The face screen takes 184 x 96 RGB24 pixels.", NameOf(imageData))
            If r.ControlHeld Then _LastImage = CType(imageData.Clone(), Byte())
            Return Task.FromResult(New StatusCode())
        End Function

        Public Function DisplaySolidColor(color As Types.Color, durationMs As UInteger, Optional interruptRunning As Boolean = True) As Task(Of StatusCode)
            r.EnsureConnected()
            If r.ControlHeld Then
                Dim img(ScreenWidth * ScreenHeight * 3 - 1) As Byte
                For i = 0 To img.Length - 1 Step 3
                    img(i) = color.R : img(i + 1) = color.G : img(i + 2) = color.B
                Next
                _LastImage = img
            End If
            Return Task.FromResult(New StatusCode())
        End Function
    End Class

    Public NotInheritable Class VisionComponent
        Private ReadOnly r As Robot
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        Private Function Detect(onOff As Boolean?) As Task(Of StatusCode)
            r.EnsureConnected()
            If onOff.HasValue Then
                SyncLock Sim.Lock
                    r.S.Detection = onOff.Value
                End SyncLock
            End If
            Return Task.FromResult(New StatusCode())
        End Function

        ''' <summary>Custom cubes show in World.Objects only while this is on.</summary>
        Public Function EnableCustomObjectDetection() As Task(Of StatusCode)
            Return Detect(True)
        End Function
        Public Function DisableCustomObjectDetection() As Task(Of StatusCode)
            Return Detect(False)
        End Function
        ''' <summary>
        ''' Face and motion detection are not simulated, so these two calls only check the
        ''' connection, whereas the SDK changes the robot's vision modes.
        ''' </summary>
        Public Function DisableFaceDetection() As Task(Of StatusCode)
            Return Detect(Nothing)
        End Function
        Public Function DisableMotionDetection() As Task(Of StatusCode)
            Return Detect(Nothing)
        End Function
    End Class

    Public NotInheritable Class WorldComponent
        Private ReadOnly r As Robot
        Friend Sub New(robot As Robot)
            r = robot
        End Sub

        ''' <summary>Makes cubes carrying the archetype's marker show as this type (one marker per type).</summary>
        Public Function DefineCustomObject(customObjectType As CustomObjectType, archetype As CustomObjectArchetype, Optional isUnique As Boolean = True) As Task(Of StatusCode)
            ' The SDK also defines box and wall objects, while this stub accepts cube archetypes
            ' only and ignores isUnique.
            r.EnsureConnected()
            Dim cube = TryCast(archetype, CustomCubeArchetype)
            If cube Is Nothing Then Throw New ArgumentException("Only cube archetypes are supported.", NameOf(archetype))
            SyncLock Sim.Lock
                For Each m In r.S.Defined.Where(Function(kv) kv.Value = customObjectType).Select(Function(kv) kv.Key).ToList()
                    r.S.Defined.Remove(m)
                Next
                r.S.Defined(cube.Marker) = customObjectType
            End SyncLock
            Return Task.FromResult(New StatusCode())
        End Function

        ''' <summary>The light cube of the world file, Nothing if it has none.</summary>
        Public ReadOnly Property LightCube As LightCube
            Get
                Return r.S.Light
            End Get
        End Property

        ''' <summary>Every object seen in this session; IsVisible and LastImageRect are as the camera sees them now.</summary>
        Public ReadOnly Property Objects As ReadOnlyObservableCollection(Of ObservableObject)
            Get
                SyncLock Sim.Lock
                    Return r.S.Observe()
                End SyncLock
            End Get
        End Property
    End Class

End Namespace
