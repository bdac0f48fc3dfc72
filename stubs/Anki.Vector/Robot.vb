' Stand-in for the Anki.Vector SDK 0.6.x, namespace Anki.Vector: Robot (connection, sensors, status) over the simulated
' robot of Simulator.vb. A connection takes no network: NewConnection finds the one robot of VectorWorld.xml (any robot,
' or by its Name or Serial). Only the members TorreRio uses.
Imports Anki.Vector.StandIn
Imports Anki.Vector.Types

Namespace Anki.Vector

    ''' <summary>Connection settings of a robot (TorreRio never builds one).</summary>
    Public Interface IRobotConfiguration
    End Interface

    Public Enum ControlPriority
        [Default]
    End Enum

    Public Class Robot
        Friend ReadOnly S As Sim
        Friend Connected As Boolean, ControlHeld As Boolean

        Private Sub New(sim As Sim)
            S = sim
            Animation = New AnimationComponent(Me)
            Behavior = New BehaviorComponent(Me)
            Camera = New CameraComponent(Me)
            Control = New ControlComponent(Me)
            Motors = New MotorComponent(Me)
            Screen = New ScreenComponent(Me)
            Vision = New VisionComponent(Me)
            World = New WorldComponent(Me)
        End Sub

        ''' <summary>Connects to the robot of the world file.</summary>
        Public Shared Function NewConnection(Optional timeout As Integer = 10000) As Task(Of Robot)
            ' timeout is unused by every NewConnection overload here.
            Return Connect(Nothing)
        End Function

        ''' <summary>Connects to the robot with this name or serial number; fails for any other.</summary>
        Public Shared Function NewConnection(nameOrSerialNumber As String, Optional timeout As Integer = 10000) As Task(Of Robot)
            Return Connect(If(nameOrSerialNumber, ""))
        End Function

        Public Shared Function NewConnection(robotConfiguration As IRobotConfiguration, Optional timeout As Integer = 10000) As Task(Of Robot)
            ' The configuration's settings are never read. The robot of the world file is used
            ' whatever it holds.
            If robotConfiguration Is Nothing Then Return Task.FromException(Of Robot)(New ArgumentNullException(NameOf(robotConfiguration)))
            Return Connect(Nothing)
        End Function

        Private Shared Async Function Connect(nameOrSerial As String) As Task(Of Robot)
            Await Task.Delay(20).ConfigureAwait(False)
            Dim sim = StandIn.Sim.Instance()
            If nameOrSerial IsNot Nothing AndAlso
               Not String.Equals(nameOrSerial, sim.RobotName, StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(nameOrSerial, sim.RobotSerial, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("No Vector robot named or with serial number '" & nameOrSerial & "' was found.")
            End If
            SyncLock StandIn.Sim.Lock
                sim.NewSession()
            End SyncLock
            Return New Robot(sim) With {.Connected = True}
        End Function

        Friend Sub EnsureConnected()
            If Not Connected Then Throw New InvalidOperationException("The robot is not connected.")
        End Sub

        Public Function Disconnect() As Task
            Connected = False
            ControlHeld = False
            Return Task.Delay(10)
        End Function

        Public Async Function ReadBatteryState() As Task(Of BatteryState)
            EnsureConnected()
            Await Task.Delay(10).ConfigureAwait(False)
            SyncLock StandIn.Sim.Lock
                S.Advance()
                Return New BatteryState(S.Volts)
            End SyncLock
        End Function

        Public ReadOnly Property Animation As AnimationComponent
        Public ReadOnly Property Behavior As BehaviorComponent
        Public ReadOnly Property Camera As CameraComponent
        Public ReadOnly Property Control As ControlComponent
        Public ReadOnly Property Motors As MotorComponent
        Public ReadOnly Property Screen As ScreenComponent
        Public ReadOnly Property Vision As VisionComponent
        Public ReadOnly Property World As WorldComponent

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return Connected
            End Get
        End Property

        Public ReadOnly Property Status As RobotStatus
            Get
                SyncLock StandIn.Sim.Lock
                    S.Advance()
                    Return New RobotStatus(S)
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Proximity As ProximitySensorData
            Get
                SyncLock StandIn.Sim.Lock
                    S.Advance()
                    Dim q As Single, d = S.ProximityMm(q)
                    Return New ProximitySensorData(CUInt(Math.Min(d, UInteger.MaxValue)), q)
                End SyncLock
            End Get
        End Property

        ''' <summary>Touched while a file named "VectorTouch" exists in the working directory.</summary>
        Public ReadOnly Property Touch As TouchSensorData
            Get
                Return New TouchSensorData(File.Exists(Path.Combine(Directory.GetCurrentDirectory(), "VectorTouch")))
            End Get
        End Property

        Public ReadOnly Property Pose As Pose
            Get
                SyncLock StandIn.Sim.Lock
                    S.Advance()
                    Dim p = S.DrivePose()
                    Return New Pose(CSng(p(0)), CSng(p(1)), CSng(StandIn.Sim.Wrap(p(2))))
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property HeadAngleRad As Single
            Get
                SyncLock StandIn.Sim.Lock
                    S.Advance()
                    Return CSng(S.Value(StandIn.Sim.HEAD))
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property LiftHeightMm As Single
            Get
                SyncLock StandIn.Sim.Lock
                    S.Advance()
                    Return CSng(S.Value(StandIn.Sim.LIFT))
                End SyncLock
            End Get
        End Property

        ''' <summary>Id of the carried light cube, -1 when carrying nothing.</summary>
        Public ReadOnly Property CarryingObjectId As Integer
            Get
                SyncLock StandIn.Sim.Lock
                    Return If(S.Carrying, S.Light.ObjectId, -1)
                End SyncLock
            End Get
        End Property
    End Class

    ''' <summary>A snapshot of the robot's state flags.</summary>
    Public NotInheritable Class RobotStatus
        Friend Sub New(s As Sim)
            IsAnimating = s.Now < s.AnimUntil
            IsCarryingBlock = s.Carrying
            IsCharging = s.IsCharging
            IsOnCharger = s.OnCharger
            IsPathing = s.Pathing > 0
            IsRobotMoving = s.IsMoving
        End Sub
        Public ReadOnly Property IsAnimating As Boolean
        Public ReadOnly Property IsBeingHeld As Boolean     ' nobody lifts the simulated robot
        ''' <summary>
        ''' IsButtonPressed, IsFalling and IsPickedUp are never set, so they stay False in this
        ''' stub, unlike the SDK, which reads them from the robot.
        ''' </summary>
        Public ReadOnly Property IsButtonPressed As Boolean
        Public ReadOnly Property IsCarryingBlock As Boolean
        Public ReadOnly Property IsCharging As Boolean
        Public ReadOnly Property IsCliffDetected As Boolean ' the room has no stairs
        Public ReadOnly Property IsFalling As Boolean
        Public ReadOnly Property IsOnCharger As Boolean
        Public ReadOnly Property IsPathing As Boolean
        Public ReadOnly Property IsPickedUp As Boolean
        Public ReadOnly Property IsRobotMoving As Boolean
    End Class

    ''' <summary>The time-of-flight sensor: distance to the first wall or cube straight ahead.</summary>
    Public NotInheritable Class ProximitySensorData
        Friend Sub New(distance As UInteger, quality As Single)
            ' SignalQuality is only ever 0.5 or 0 in this stub, where the SDK reports the quality
            ' the sensor measures.
            DistanceMm = distance : SignalQuality = quality
        End Sub
        Public ReadOnly Property DistanceMm As UInteger
        Public ReadOnly Property SignalQuality As Single
    End Class

    Public NotInheritable Class TouchSensorData
        Friend Sub New(touched As Boolean)
            IsBeingTouched = touched
        End Sub
        Public ReadOnly Property IsBeingTouched As Boolean
    End Class

End Namespace
