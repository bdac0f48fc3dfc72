' Stand-in for the Anki.Vector SDK 0.6.x, namespace Anki.Vector.Types: the value types TorreRio reads or passes.
' Part of a simulator of one Vector robot (see Simulator.vb); only the members TorreRio uses.

Namespace Anki.Vector.Types

    ''' <summary>Outcome of a Behavior action.</summary>
    Public NotInheritable Class ActionResult
        Friend Sub New(success As Boolean)
            IsSuccess = success
        End Sub
        Public ReadOnly Property IsSuccess As Boolean
    End Class

    ''' <summary>Outcome of a behavior such as DriveOnCharger (TorreRio reads the robot status instead).</summary>
    Public NotInheritable Class BehaviorResult
        Friend ReadOnly Success As Boolean
        Friend Sub New(success As Boolean)
            Me.Success = success
        End Sub
    End Class

    ''' <summary>Reply of a plain request (TorreRio never reads it).</summary>
    Public NotInheritable Class StatusCode
        Friend Sub New()
        End Sub
    End Class

    ''' <summary>Angle helper: Angle.Degrees(35) gives radians.</summary>
    Public NotInheritable Class Angle
        Private Sub New()
        End Sub
        Public Shared Function Degrees(value As Integer) As Single
            Return CSng(value * Math.PI / 180)
        End Function
    End Class

    Public NotInheritable Class BatteryState
        Friend Sub New(volts As Single)
            BatteryVolts = volts
        End Sub
        Public ReadOnly Property BatteryVolts As Single
    End Class

    ''' <summary>A colour for the face screen.</summary>
    Public NotInheritable Class Color
        Friend ReadOnly R, G, B As Byte
        Private Sub New(r As Byte, g As Byte, b As Byte)
            Me.R = r : Me.G = g : Me.B = b
        End Sub
        Public Shared ReadOnly Property Red As New Color(255, 0, 0)
        Public Shared ReadOnly Property Black As New Color(0, 0, 0)
    End Class

    Public Enum CustomObjectType
        CustomType00
        CustomType01
        CustomType02
        CustomType03
        CustomType04
        CustomType05
        CustomType06
        CustomType07
        CustomType08
        CustomType09
        CustomType10
        CustomType11
        CustomType12
        CustomType13
        CustomType14
        CustomType15
    End Enum

    Public Enum CustomObjectMarker
        Circles2
        Circles3
        Circles4
        Circles5
        Diamonds2
        Diamonds3
        Diamonds4
        Diamonds5
        Hexagons2
        Hexagons3
        Hexagons4
        Hexagons5
        Triangles2
        Triangles3
        Triangles4
        Triangles5
    End Enum

    ''' <summary>Where an object was last seen in the 640x360 camera image (pixels).</summary>
    Public NotInheritable Class ImageRect
        Friend Sub New(x As Single, y As Single, width As Single, height As Single)
            Me.X = x : Me.Y = y : Me.Width = width : Me.Height = height
        End Sub
        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
    End Class

    ''' <summary>Speeds the robot uses for its own path behaviors (go to cube, pick up, dock).</summary>
    Public NotInheritable Class MotionProfile
        Friend Sub New(speedMmps As Single, turnRadPerSec As Single)
            Me.SpeedMmps = speedMmps : PointTurnSpeedRadPerSec = turnRadPerSec
        End Sub
        Public ReadOnly Property SpeedMmps As Single
        Public ReadOnly Property PointTurnSpeedRadPerSec As Single
    End Class

    ''' <summary>Robot pose: Position in mm, Rotation.AngleZ in radians (counter-clockwise).</summary>
    Public NotInheritable Class Pose
        Friend Sub New(x As Single, y As Single, angleZ As Single)
            Position = New Position(x, y)
            Rotation = New Quaternion(angleZ)
        End Sub
        Public ReadOnly Property Position As Position
        Public ReadOnly Property Rotation As Quaternion
    End Class

    Public NotInheritable Class Position
        Friend Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
    End Class

    ''' <summary>A rotation about the vertical axis only (the robot stays on the floor).</summary>
    Public NotInheritable Class Quaternion
        Friend Sub New(angleZ As Single)
            Me.AngleZ = angleZ
        End Sub
        Public ReadOnly Property AngleZ As Single
    End Class

End Namespace
