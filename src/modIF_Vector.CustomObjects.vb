' Registers sixteen marker-labelled cubes with the robot's world model, then turns on vision
' detection of custom objects, and reports whether the whole sequence completed. Each definition
' is awaited before the next is built, so the registrations run strictly in order over the shared
' avrVector connection. Four marker families (circles, diamonds, hexagons, triangles), each with
' counts 2 to 5, fill CustomType00 to CustomType15 in turn. Any exception ends the sequence,
' clears the shared boolBotConnected flag and yields False instead of propagating.
Imports Anki.Vector
Imports Anki.Vector.Objects
Imports Anki.Vector.Events
Imports Anki.Vector.Types
Imports Microsoft.Win32
Imports System.Management
Imports System.Media

Partial Public Module modIF_Vector

    ''' <summary>
    ''' The result is True only when all sixteen definitions and the detection switch finish without
    ''' throwing. Every await uses ConfigureAwait(False), so code after the first await may run on a
    ''' thread-pool thread rather than the caller's context, and that includes the flag write in the
    ''' Catch block.
    ''' </summary>
    Public Async Function ftnDefineCustomObjects() As Task(Of Boolean)

        Try
            ' One variable is reused, but each block assigns a fresh instance, so later settings
            ' never alter an archetype that was already passed in.
            Dim tmpArchetype As CustomCubeArchetype

            'Custom Cube Architypes
            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Circles2}
            ' Marker height, marker width and cube size are all 25 mm, so the marker is as wide as
            ' the cube face. The same three values repeat in all sixteen blocks, so resizing the
            ' physical cubes means editing each block.
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            ' Type slots follow family, then count, giving index = family position × 4 + (count −
            ' 2). For Hexagons4, hexagons are family 2 and the count is 4, so 2 × 4 + 2 = 10,
            ' which matches CustomType10 below.
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType00, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Circles3}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType01, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Circles4}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType02, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Circles5}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType03, tmpArchetype, True).ConfigureAwait(False)

            ' Diamonds start the second group of four, so Diamonds2 lands on CustomType04.
            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Diamonds2}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType04, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Diamonds3}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType05, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Diamonds4}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType06, tmpArchetype, True).ConfigureAwait(False)


            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Diamonds5}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType07, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Hexagons2}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType08, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Hexagons3}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType09, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Hexagons4}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType10, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Hexagons5}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType11, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Triangles2}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType12, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Triangles3}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType13, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Triangles4}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType14, tmpArchetype, True).ConfigureAwait(False)

            tmpArchetype = New CustomCubeArchetype With {.Marker = CustomObjectMarker.Triangles5}
            tmpArchetype.MarkerHeightMm = 25
            tmpArchetype.MarkerWidthMm = 25
            tmpArchetype.SizeMm = 25
            Await avrVector.World.DefineCustomObject(CustomObjectType.CustomType15, tmpArchetype, True).ConfigureAwait(False)

            ' This line is reached only if every definition above completed. A throw in any of
            ' them jumps to the Catch and leaves detection off, and definitions that were already
            ' awaited are not undone here.
            Await avrVector.Vision.EnableCustomObjectDetection().ConfigureAwait(False)

            Return True

        Catch ex As Exception
            ' Any failure is treated as a lost connection: the shared flag is cleared so code
            ' checking boolBotConnected sees the robot as disconnected, and the exception details
            ' are not kept.
            boolBotConnected = False
            Return False
        End Try

    End Function


#Region "ii. Start: Audio Start Functions"

#End Region


End Module
