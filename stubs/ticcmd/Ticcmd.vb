' Stand-in for Pololu's "ticcmd" command-line tool with two Tic T825 stepper motor controllers
' attached (the GBot 825's wheels). Each run applies its options to the controllers and exits, like
' the real tool; the controllers' state lives between runs in the file "state.txt" of the folder
' $TICCMD_STATE_DIR (default <temp>/ticcmd-standin), created with two serial numbers on first use.
' Motion is worked out from timestamps when the next command runs: the position moves toward the
' target (position or velocity) at the set max speed, max acceleration and max deceleration, while
' the motor is energized and no error stops it. Units as on the Tic: position in microsteps, speed in
' microsteps per 10000 s, acceleration in microsteps per 100 s².
' Calls that overlap are applied in the order they were started: the launcher script ticcmd.exe
' leaves a file named after its process id in <state dir>/pending, and a run waits (at most 3 s) while
' an earlier, still running call has not been applied.
Imports System.Diagnostics
Imports System.Globalization
Imports System.Text
Imports System.Threading

Module TicCmd
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly StateDir As String = If(Environment.GetEnvironmentVariable("TICCMD_STATE_DIR"),
                                             Path.Combine(Path.GetTempPath(), "ticcmd-standin"))
    Private ReadOnly DefaultSerials As String() = {"00330001", "00330002"}

    ''' <summary>One Tic T825 controller.</summary>
    Private Class Tic
        Public Serial As String
        Public Position As Double          ' microsteps
        Public Travel As Double            ' microsteps moved since the state was made (--halt-and-set-position leaves it)
        Public Velocity As Double          ' microsteps per second
        Public Mode As String = "none"     ' none | position | velocity
        Public Target As Long              ' microsteps, or microsteps per 10000 s
        Public MaxSpeed As Long = 2000000  ' microsteps per 10000 s
        Public MaxAccel As Long = 40000    ' microsteps per 100 s²
        Public MaxDecel As Long = 0        ' 0: the max acceleration is used
        Public CurrentLimit As Long = 1000 ' mA
        Public StepMode As Long = 1
        Public Decay As String = "mixed"
        Public Energized As Boolean = False
        Public SafeStart As Boolean = True ' safe start violation pending
        Public VinMillivolts As Long = 12000
        Public Latched As String = ""      ' errors since the last status report

        ''' <summary>
        ''' Only these two causes can stop the motor in this stub, whereas the real Tic also stops
        ''' for causes such as a command timeout, low VIN or a motor driver error. None of those
        ''' arise here, and VinMillivolts is a fixed number from the state file, not a measurement.
        ''' </summary>
        Public Function Errors() As List(Of String)
            Dim e As New List(Of String)
            If Not Energized Then e.Add("Intentionally de-energized")
            If SafeStart Then e.Add("Safe start violation")
            Return e
        End Function

        ''' <summary>Stops at once and drops the target.</summary>
        Public Sub Halt()
            Velocity = 0
            Mode = "none"
        End Sub

        ''' <summary>Raises an error: the motor halts and the error is latched.</summary>
        Public Sub CheckErrors()
            Dim e = Errors()
            If e.Count = 0 Then Return
            Halt()
            For Each x In e
                If Not Latched.Split(","c).Contains(x) Then Latched = If(Latched = "", x, Latched & "," & x)
            Next
        End Sub

        ''' <summary>Moves the motor on by dt seconds.</summary>
        Public Sub Advance(dt As Double)
            If Errors().Count > 0 Then Velocity = 0 : Return
            Const H As Double = 0.001
            Dim vmax = MaxSpeed / 10000.0
            Dim acc = Math.Max(MaxAccel, 1) / 100.0
            Dim dec = If(MaxDecel = 0, acc, MaxDecel / 100.0)
            Dim left = dt
            Do While left > 0
                Dim stepT = Math.Min(H, left)
                Dim want As Double
                If Mode = "position" Then
                    Dim togo = Target - Position
                    If Math.Abs(togo) < 1 AndAlso Math.Abs(Velocity) <= dec * H * 4 Then
                        Position = Target : Velocity = 0 : Exit Do
                    End If
                    want = Math.Sign(togo) * Math.Min(vmax, Math.Sqrt(2 * dec * Math.Abs(togo)))
                    If Velocity = want AndAlso Math.Abs(want) = vmax Then
                        ' Cruising: jump to where braking must start.
                        Dim cruise = (Math.Abs(togo) - vmax * vmax / (2 * dec)) / vmax - H
                        If cruise > H Then stepT = Math.Min(cruise, left)
                    End If
                ElseIf Mode = "velocity" Then
                    want = Math.Max(-vmax, Math.Min(vmax, Target / 10000.0))
                    If Velocity = want Then Position += want * left : Exit Do
                Else
                    want = 0
                    If Velocity = 0 Then Exit Do
                End If
                Dim speedingUp = Math.Abs(want) > Math.Abs(Velocity) AndAlso (Velocity = 0 OrElse Math.Sign(want) = Math.Sign(Velocity))
                Dim rate = If(speedingUp, acc, dec)
                Dim v0 = Velocity
                Dim dv = want - Velocity
                Velocity = If(Math.Abs(dv) <= rate * stepT, want, Velocity + Math.Sign(dv) * rate * stepT)
                Position += (v0 + Velocity) / 2 * stepT
                left -= stepT
            Loop
        End Sub
    End Class

    Private Class Options
        Public ReadOnly Items As New List(Of KeyValuePair(Of String, String))
        Public Serial As String
    End Class

    Private ReadOnly WithValue As String() = {"-d", "--serial", "-p", "--position", "-y", "--velocity", "--halt-and-set-position",
        "--max-speed", "--max-accel", "--max-decel", "--current", "--step-mode", "--decay"}
    Private ReadOnly WithoutValue As String() = {"--list", "--status", "--halt-and-hold", "--energize", "--deenergize",
        "--exit-safe-start", "--resume", "--clear-driver-error", "-h", "--help"}

    Function Main(args As String()) As Integer
        Dim opts As Options
        Try
            opts = Parse(args)
        Catch ex As ArgumentException
            Console.Error.WriteLine("Error: " & ex.Message)
            Return 1
        End Try
        If opts.Items.Count = 0 OrElse opts.Items.Any(Function(o) o.Key = "-h" OrElse o.Key = "--help") Then
            Console.Write(Help())
            Return 0
        End If

        Directory.CreateDirectory(Path.Combine(StateDir, "pending"))
        Dim myPid = Process.GetCurrentProcess().Id
        Using lockFile As New FileStream(Path.Combine(StateDir, "lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim deadline = DateTime.UtcNow.AddSeconds(3)
            Do
                If TryLock(lockFile) Then
                    If Not EarlierCallPending(myPid) OrElse DateTime.UtcNow > deadline Then Exit Do
                    lockFile.Unlock(0, 1)
                End If
                Thread.Sleep(2)
            Loop
            Try
                Return Run(opts)
            Finally
                File.Delete(Path.Combine(StateDir, "pending", myPid.ToString(Inv)))
                lockFile.Unlock(0, 1)
            End Try
        End Using
    End Function

    Private Function TryLock(fs As FileStream) As Boolean
        Try
            fs.Lock(0, 1)
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    ''' <summary>True while a call started before this one (lower process id) is still running and
    ''' not yet applied; entries of calls that died are removed.</summary>
    Private Function EarlierCallPending(myPid As Integer) As Boolean
        For Each f In Directory.GetFiles(Path.Combine(StateDir, "pending"))
            Dim pid As Integer
            If Not Integer.TryParse(Path.GetFileName(f), pid) OrElse pid >= myPid Then Continue For
            Dim cmdline = "/proc/" & pid.ToString(Inv) & "/cmdline"
            Dim alive = False
            Try
                alive = File.Exists(cmdline) AndAlso File.ReadAllText(cmdline).Contains("ticcmd")
            Catch ex As IOException
            End Try
            If alive Then Return True
            Try
                File.Delete(f)
            Catch ex As IOException
            End Try
        Next
        Return False
    End Function

    Private Function Parse(args As String()) As Options
        Dim o As New Options()
        Dim i = 0
        Do While i < args.Length
            Dim a = args(i)
            If WithValue.Contains(a) Then
                If i + 1 >= args.Length Then Throw New ArgumentException("Expected a value after '" & a & "'.")
                Dim v = args(i + 1)
                Select Case a
                    Case "-d", "--serial"
                        o.Serial = v
                    Case "--decay"
                        v = v.ToLowerInvariant()
                        If Not {"mixed", "slow", "fast"}.Contains(v) Then Throw New ArgumentException("Invalid decay mode: '" & args(i + 1) & "'.")
                    Case "--step-mode"
                        If Not {"1", "2", "4", "8", "16", "32"}.Contains(v) Then Throw New ArgumentException("Invalid step mode: '" & v & "'.")
                    Case Else
                        Dim n As Long
                        If Not Long.TryParse(v, NumberStyles.AllowLeadingSign, Inv, n) Then Throw New ArgumentException("Invalid number after '" & a & "': '" & v & "'.")
                End Select
                If a <> "-d" AndAlso a <> "--serial" Then o.Items.Add(New KeyValuePair(Of String, String)(a, v))
                i += 2
            ElseIf WithoutValue.Contains(a) Then
                o.Items.Add(New KeyValuePair(Of String, String)(a, Nothing))
                i += 1
            Else
                ' Options the real ticcmd has and these lists lack, such as
                ' --reset-command-timeout or --settings, end here as unknown options with exit
                ' code 1.
                Throw New ArgumentException("Unknown option: '" & a & "'.")
            End If
        Loop
        Return o
    End Function

    Private Function Run(opts As Options) As Integer
        Dim stateFile = Path.Combine(StateDir, "state.txt")
        Dim time As DateTime
        Dim tics = Load(stateFile, time)
        Dim now = DateTime.UtcNow
        Dim dt = Math.Max(0, (now - time).TotalSeconds)
        For Each t In tics
            Dim before = t.Position
            t.Advance(dt)
            t.Travel += t.Position - before
        Next

        Dim output As New StringBuilder()
        Dim exitCode = 0
        If opts.Items.Any(Function(o) o.Key <> "--list") Then
            Dim chosen = tics.Where(Function(t) opts.Serial Is Nothing OrElse t.Serial = opts.Serial).ToList()
            If chosen.Count = 0 Then
                Console.Error.WriteLine("Error: No device was found with serial number '" & opts.Serial & "'.")
                exitCode = 2
            ElseIf chosen.Count > 1 Then
                Console.Error.WriteLine("Error: There are multiple qualifying devices; use -d to pick one.")
                exitCode = 2
            Else
                Apply(chosen(0), opts, output)
            End If
        ElseIf opts.Items.Count > 0 Then
            For Each t In tics
                output.Append(t.Serial & ",  Tic T825 Stepper Motor Controller" & vbCrLf)
            Next
        End If

        Save(stateFile, tics, now)
        Console.Out.Write(output.ToString())
        Console.Out.Flush()
        Return exitCode
    End Function

    ''' <summary>Applies the options in command-line order; --list and --status print.</summary>
    Private Sub Apply(t As Tic, opts As Options, output As StringBuilder)
        For Each o In opts.Items
            Dim n As Long = 0
            If o.Value IsNot Nothing Then Long.TryParse(o.Value, NumberStyles.AllowLeadingSign, Inv, n)
            Select Case o.Key
                Case "-p", "--position"
                    If t.Errors().Count = 0 Then t.Mode = "position" : t.Target = n
                Case "-y", "--velocity"
                    If t.Errors().Count = 0 Then t.Mode = "velocity" : t.Target = n
                Case "--halt-and-set-position"
                    t.Halt() : t.Position = n
                Case "--halt-and-hold"
                    t.Halt()
                Case "--energize"
                    t.Energized = True
                Case "--deenergize"
                    t.Energized = False : t.SafeStart = True
                Case "--exit-safe-start"
                    t.SafeStart = False
                Case "--resume"
                    t.Energized = True : t.SafeStart = False
                Case "--clear-driver-error"
                    ' No motor driver error is modelled, so there is none to clear.
                Case "--max-speed" : t.MaxSpeed = Math.Abs(n)
                Case "--max-accel" : t.MaxAccel = Math.Abs(n)
                Case "--max-decel" : t.MaxDecel = Math.Abs(n)
                Case "--current" : t.CurrentLimit = Math.Abs(n)
                Case "--step-mode" : t.StepMode = n
                Case "--decay" : t.Decay = o.Value
                Case "--list"
                    output.Append(t.Serial & ",  Tic T825 Stepper Motor Controller" & vbCrLf)
                Case "--status"
                    output.Append(Status(t))
                    t.Latched = ""
            End Select
            t.CheckErrors()
        Next
    End Sub

    ''' <summary>
    ''' The report is a subset of the real ticcmd status. Fields such as the operation state,
    ''' firmware version and input readings are left out.
    ''' </summary>
    Private Function Status(t As Tic) As String
        Dim sb As New StringBuilder()
        Dim line = Sub(k As String, v As String) sb.Append((k & ":").PadRight(40) & v & vbCrLf)
        line("Name", "Tic T825 Stepper Motor Controller")
        line("Serial number", t.Serial)
        line("Energized", If(t.Energized, "Yes", "No"))
        Select Case t.Mode
            Case "position" : line("Target position", t.Target.ToString(Inv))
            Case "velocity" : line("Target velocity", t.Target.ToString(Inv))
            Case Else : line("Target", "No target")
        End Select
        line("Current position", CLng(Math.Round(t.Position)).ToString(Inv))
        line("Current velocity", CLng(Math.Round(t.Velocity * 10000)).ToString(Inv))
        line("Max speed", t.MaxSpeed.ToString(Inv))
        line("Max acceleration", t.MaxAccel.ToString(Inv))
        line("Max deceleration", t.MaxDecel.ToString(Inv))
        line("Step mode", If(t.StepMode = 1, "Full step", "1/" & t.StepMode.ToString(Inv) & " step"))
        line("Current limit", t.CurrentLimit.ToString(Inv) & " mA")
        line("Decay mode", Char.ToUpperInvariant(t.Decay(0)) & t.Decay.Substring(1))
        line("VIN voltage", (t.VinMillivolts / 1000.0).ToString("0.0", Inv) & " V")
        Dim e = t.Errors()
        line("Errors currently stopping the motor", If(e.Count = 0, "None", String.Join(", ", e)))
        line("Errors that occurred since last check", If(t.Latched = "", "None", t.Latched.Replace(",", ", ")))
        Return sb.ToString()
    End Function

    ' State file: a "time" line (UTC ticks of the last update) and one "device" line per controller
    ' of "key value" pairs. Serial numbers and "vin" (supply millivolts) may be edited; the RCC
    ' stand-in (stubs/RccServer) reads "travel" to move its robot with the wheels.
    Private Function Load(file As String, ByRef time As DateTime) As List(Of Tic)
        Dim tics As New List(Of Tic)
        time = DateTime.UtcNow
        If IO.File.Exists(file) Then
            For Each raw In IO.File.ReadAllLines(file)
                Dim w = raw.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If w.Length = 2 AndAlso w(0) = "time" Then
                    time = New DateTime(Long.Parse(w(1), Inv), DateTimeKind.Utc)
                ElseIf w.Length >= 2 AndAlso w(0) = "device" Then
                    Dim t As New Tic With {.Serial = w(1)}
                    For k = 2 To w.Length - 2 Step 2
                        Dim v = w(k + 1)
                        Select Case w(k)
                            Case "position" : t.Position = Double.Parse(v, Inv)
                            Case "velocity" : t.Velocity = Double.Parse(v, Inv)
                            Case "travel" : t.Travel = Double.Parse(v, Inv)
                            Case "mode" : t.Mode = v
                            Case "target" : t.Target = Long.Parse(v, Inv)
                            Case "maxspeed" : t.MaxSpeed = Long.Parse(v, Inv)
                            Case "maxaccel" : t.MaxAccel = Long.Parse(v, Inv)
                            Case "maxdecel" : t.MaxDecel = Long.Parse(v, Inv)
                            Case "current" : t.CurrentLimit = Long.Parse(v, Inv)
                            Case "stepmode" : t.StepMode = Long.Parse(v, Inv)
                            Case "decay" : t.Decay = v
                            Case "energized" : t.Energized = (v = "1")
                            Case "safestart" : t.SafeStart = (v = "1")
                            Case "vin" : t.VinMillivolts = Long.Parse(v, Inv)
                            Case "latched" : t.Latched = If(v = "-", "", v.Replace("_", " "))
                        End Select
                    Next
                    tics.Add(t)
                End If
            Next
        End If
        If tics.Count = 0 Then
            For Each s In DefaultSerials
                tics.Add(New Tic With {.Serial = s})
            Next
        End If
        Return tics
    End Function

    Private Sub Save(file As String, tics As List(Of Tic), time As DateTime)
        Dim sb As New StringBuilder()
        sb.AppendLine("# ticcmd stand-in: state of the Tic T825 controllers (see Ticcmd.vb). Delete to power-cycle them.")
        sb.AppendLine("time " & time.Ticks.ToString(Inv))
        For Each t In tics
            sb.AppendLine(String.Join(" ", "device", t.Serial,
                "position", t.Position.ToString("R", Inv), "velocity", t.Velocity.ToString("R", Inv), "travel", t.Travel.ToString("R", Inv),
                "mode", t.Mode, "target", t.Target.ToString(Inv), "maxspeed", t.MaxSpeed.ToString(Inv),
                "maxaccel", t.MaxAccel.ToString(Inv), "maxdecel", t.MaxDecel.ToString(Inv),
                "current", t.CurrentLimit.ToString(Inv), "stepmode", t.StepMode.ToString(Inv), "decay", t.Decay,
                "energized", If(t.Energized, "1", "0"), "safestart", If(t.SafeStart, "1", "0"),
                "vin", t.VinMillivolts.ToString(Inv), "latched", If(t.Latched = "", "-", t.Latched.Replace(" ", "_"))))
        Next
        Dim tmp = file & ".tmp"
        IO.File.WriteAllText(tmp, sb.ToString())
        If IO.File.Exists(file) Then IO.File.Delete(file)
        IO.File.Move(tmp, file)
    End Sub

    Private Function Help() As String
        Return "ticcmd (stand-in): control two simulated Tic T825 stepper motor controllers." & vbCrLf &
            "  --list                         list the controllers" & vbCrLf &
            "  -d, --serial SERIAL            pick a controller" & vbCrLf &
            "  --status                       show the controller's status" & vbCrLf &
            "  -p, --position NUM             target position (microsteps)" & vbCrLf &
            "  -y, --velocity NUM             target velocity (microsteps per 10000 s)" & vbCrLf &
            "  --halt-and-set-position NUM    stop at once and set the position" & vbCrLf &
            "  --halt-and-hold                stop at once" & vbCrLf &
            "  --energize, --deenergize       power the motor on / off" & vbCrLf &
            "  --exit-safe-start, --resume    allow motion / energize and allow motion" & vbCrLf &
            "  --clear-driver-error           clear a latched motor driver error" & vbCrLf &
            "  --max-speed, --max-accel, --max-decel NUM, --current MA, --step-mode N, --decay MODE" & vbCrLf &
            "State: $TICCMD_STATE_DIR/state.txt (default <temp>/ticcmd-standin)." & vbCrLf
    End Function
End Module
