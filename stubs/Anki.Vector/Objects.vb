' Stand-in for the Anki.Vector SDK 0.6.x, namespace Anki.Vector.Objects: things the simulated robot sees (World.Objects)
' and the custom-object definitions TorreRio passes to World.DefineCustomObject. Only the members TorreRio uses.
Imports Anki.Vector.Types

Namespace Anki.Vector.Objects

    ''' <summary>An object in the robot's world; IsVisible and LastImageRect are set when World.Objects is read.</summary>
    Public MustInherit Class ObservableObject
        Friend ObjectId As Integer
        Friend Visible As Boolean, Seen As Boolean
        Friend Rect As ImageRect
        Friend Sub New(id As Integer)
            ObjectId = id
        End Sub
        Public ReadOnly Property IsVisible As Boolean
            Get
                Return Visible
            End Get
        End Property
        Public ReadOnly Property LastImageRect As ImageRect
            Get
                Return Rect
            End Get
        End Property
        Public MustOverride ReadOnly Property ObjectTypeName As String
    End Class

    ''' <summary>Vector's own light cube.</summary>
    Public NotInheritable Class LightCube
        Inherits ObservableObject
        Friend Sub New(id As Integer)
            MyBase.New(id)
        End Sub
        Public Overrides ReadOnly Property ObjectTypeName As String
            Get
                Return "LightCube"
            End Get
        End Property
    End Class

    ''' <summary>A custom cube of the world file, reported under the type defined for its marker.</summary>
    Friend NotInheritable Class CustomCube
        Inherits ObservableObject
        Friend Type As CustomObjectType
        Friend Sub New(id As Integer)
            MyBase.New(id)
        End Sub
        Public Overrides ReadOnly Property ObjectTypeName As String
            Get
                Return "Custom Cube " & Type.ToString()
            End Get
        End Property
    End Class

    Public MustInherit Class CustomObjectArchetype
        Public Property MarkerWidthMm As Single
        Public Property MarkerHeightMm As Single
    End Class

    Public Class CustomCubeArchetype
        Inherits CustomObjectArchetype
        Public Property Marker As CustomObjectMarker
        Public Property SizeMm As Single
    End Class

End Namespace
