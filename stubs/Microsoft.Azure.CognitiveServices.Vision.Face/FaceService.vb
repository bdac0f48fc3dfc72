' Stand-in for the Azure Face service itself, in-process and in memory (one store per process): person groups, persons
' with their faces (a normalised 100x100 grey copy of each), training, detection, attributes and identification.
' Faces are found with the Emgu CV stand-in's Haar cascade (haarcascade_frontalface_alt2.xml).
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Azure.CognitiveServices.Vision.Face.Models

Namespace Microsoft.Azure.CognitiveServices.Vision.Face

    Friend Class StoredPerson
        Public Id As Guid, Name As String
        Public Faces As New List(Of Byte())
    End Class

    Friend Class StoredGroup
        Public Name As String
        Public Persons As New List(Of StoredPerson)
        Public Status As TrainingStatusType = TrainingStatusType.Nonstarted
        ''' <summary>Faces as they were when training was last asked for: identification uses these.</summary>
        Public Trained As New List(Of KeyValuePair(Of Guid, Byte()))
    End Class

    Friend Module FaceService
        Const N As Integer = 100                   ' side of the normalised face copy
        Const Spread As Double = 40                ' grey levels per standard deviation in the normalised copy (unrelated faces: RMS about 57)
        Const MatchRms As Double = 40              ' largest RMS grey distance that still identifies (the same face at another scale: about 30-37)
        Const KeptFaces As Integer = 1000          ' detected faces remembered for Identify (the service keeps them 24 h)
        Private ReadOnly gate As New Object
        Private ReadOnly groups As New Dictionary(Of String, StoredGroup)
        Private ReadOnly detected As New Dictionary(Of Guid, Byte())
        Private ReadOnly detectedOrder As New Queue(Of Guid)
        Private cascade As Emgu.CV.HaarCascade

        Private Function Fail(code As String, message As String) As Exception
            Return New InvalidOperationException("Operation returned an invalid status code (" & code & ": " & message & ")")
        End Function

        Friend Function ReadAll(s As Stream) As Byte()
            If s Is Nothing Then Throw New ArgumentNullException("image")
            Using m As New MemoryStream
                s.CopyTo(m)
                Return m.ToArray
            End Using
        End Function

        Private Function GroupOf(id As String) As StoredGroup
            Dim g As StoredGroup = Nothing
            If id Is Nothing OrElse Not groups.TryGetValue(id, g) Then Throw Fail("PersonGroupNotFound", "Person group is not found.")
            Return g
        End Function

        Private Function PersonOf(g As StoredGroup, id As Guid) As StoredPerson
            Dim p = g.Persons.FirstOrDefault(Function(x) x.Id = id)
            If p Is Nothing Then Throw Fail("PersonNotFound", "Person is not found.")
            Return p
        End Function

        Sub CreateGroup(id As String, name As String)
            If String.IsNullOrEmpty(id) OrElse id.Length > 64 OrElse id.Any(Function(ch) Not (Char.IsDigit(ch) OrElse (ch >= "a"c AndAlso ch <= "z"c) OrElse ch = "-"c OrElse ch = "_"c)) Then
                Throw Fail("BadArgument", "Invalid person group ID.")
            End If
            If String.IsNullOrEmpty(name) Then Throw Fail("BadArgument", "Name is empty.")
            SyncLock gate
                If groups.ContainsKey(id) Then Throw Fail("PersonGroupExists", "Person group already exists.")
                groups(id) = New StoredGroup With {.Name = name}
            End SyncLock
        End Sub

        ''' <summary>Groups in id order whose id comes after <paramref name="start"/>, at most <paramref name="top"/>.</summary>
        Function ListGroups(start As String, top As Integer) As IList(Of Models.PersonGroup)
            SyncLock gate
                Return groups.Where(Function(kv) start Is Nothing OrElse String.CompareOrdinal(kv.Key, start) > 0).
                    OrderBy(Function(kv) kv.Key, StringComparer.Ordinal).Take(Math.Max(0, Math.Min(top, 1000))).
                    Select(Function(kv) New Models.PersonGroup With {.PersonGroupId = kv.Key, .Name = kv.Value.Name}).ToList
            End SyncLock
        End Function

        Function CreatePerson(groupId As String, name As String) As Person
            If String.IsNullOrEmpty(name) Then Throw Fail("BadArgument", "Name is empty.")
            SyncLock gate
                Dim p As New StoredPerson With {.Id = Guid.NewGuid, .Name = name}
                GroupOf(groupId).Persons.Add(p)
                Return New Person With {.PersonId = p.Id}   ' the service answers with the id only
            End SyncLock
        End Function

        Function GetPerson(groupId As String, personId As Guid) As Person
            SyncLock gate
                Dim p = PersonOf(GroupOf(groupId), personId)
                Return New Person With {.PersonId = p.Id, .Name = p.Name}
            End SyncLock
        End Function

        ''' <summary>Keeps the largest face found in the image. An image with no face found, or whose face spans at least
        ''' 60% of its width, is taken whole as a face crop already (the program uploads its own 100x100 Haar crops; a
        ''' second Haar pass would keep only an inner part, unlike the faces later detected in whole frames).</summary>
        Function AddFace(groupId As String, personId As Guid, bytes As Byte()) As PersistedFace
            SyncLock gate
                PersonOf(GroupOf(groupId), personId)
            End SyncLock
            Dim img = Decode(bytes)
            If img Is Nothing Then Throw Fail("InvalidImage", "Decoding error, image format unsupported.")
            Dim rects = FindFaces(img)
            img.Bmp.Dispose()
            Dim r = If(rects.Count > 0 AndAlso rects(0).Width < 0.6 * img.W, rects(0), New Rectangle(0, 0, img.W, img.H))
            Dim face = Normalise(img, r)
            SyncLock gate
                PersonOf(GroupOf(groupId), personId).Faces.Add(face)
            End SyncLock
            Return New PersistedFace With {.PersistedFaceId = Guid.NewGuid}
        End Function

        ''' <summary>Training takes the faces as they are now; the first status asked for afterwards is Running, the next Succeeded.</summary>
        Sub Train(groupId As String)
            SyncLock gate
                Dim g = GroupOf(groupId)
                g.Trained = (From p In g.Persons From f In p.Faces Select New KeyValuePair(Of Guid, Byte())(p.Id, f)).ToList
                g.Status = TrainingStatusType.Running
            End SyncLock
        End Sub

        Function TrainingStatusOf(groupId As String) As TrainingStatus
            SyncLock gate
                Dim g = GroupOf(groupId)
                If g.Status = TrainingStatusType.Nonstarted Then Throw Fail("PersonGroupNotTrained", "Person group not trained.")
                Dim answer As New TrainingStatus With {.Status = g.Status}
                If g.Status = TrainingStatusType.Running Then g.Status = TrainingStatusType.Succeeded
                Return answer
            End SyncLock
        End Function

        Function Detect(bytes As Byte(), returnFaceId As Boolean, attributes As IList(Of FaceAttributeType)) As IList(Of DetectedFace)
            Dim result As New List(Of DetectedFace)
            Dim img = Decode(bytes)
            If img Is Nothing Then Return result
            Dim rects = FindFaces(img)
            img.Bmp.Dispose()
            For Each r In rects
                Dim face = Normalise(img, r)
                Dim d As New DetectedFace With {.FaceRectangle = New FaceRectangle With {.Left = r.X, .Top = r.Y, .Width = r.Width, .Height = r.Height}}
                If returnFaceId Then
                    d.FaceId = Guid.NewGuid
                    SyncLock gate
                        detected(d.FaceId.Value) = face
                        detectedOrder.Enqueue(d.FaceId.Value)
                        If detectedOrder.Count > KeptFaces Then detected.Remove(detectedOrder.Dequeue)
                    End SyncLock
                End If
                If attributes IsNot Nothing AndAlso attributes.Count > 0 Then d.FaceAttributes = Measure(face, attributes)
                result.Add(d)
            Next
            Return result
        End Function

        ''' <summary>For each face, the person owning the nearest trained face (RMS grey distance of the normalised copies)
        ''' when that distance is at most MatchRms; otherwise no candidate.</summary>
        Function Identify(faceIds As IList(Of Guid), groupId As String) As IList(Of IdentifyResult)
            If faceIds Is Nothing OrElse faceIds.Count = 0 OrElse faceIds.Count > 10 Then Throw Fail("BadArgument", "Face ID count must be between 1 and 10.")
            SyncLock gate
                Dim g = GroupOf(groupId)
                If g.Status <> TrainingStatusType.Succeeded Then Throw Fail("PersonGroupNotTrained", "Person group not trained.")
                Dim results As New List(Of IdentifyResult)
                For Each id In faceIds
                    Dim face As Byte() = Nothing
                    If Not detected.TryGetValue(id, face) Then Throw Fail("FaceNotFound", "Face is not found.")
                    Dim best = Double.MaxValue, bestPerson = Guid.Empty
                    For Each t In g.Trained
                        Dim d = Rms(face, t.Value)
                        If d < best Then best = d : bestPerson = t.Key
                    Next
                    Dim candidates As New List(Of IdentifyCandidate)
                    If best <= MatchRms Then candidates.Add(New IdentifyCandidate With {.PersonId = bestPerson, .Confidence = Math.Round(1 - best / (2 * Spread), 3)})
                    results.Add(New IdentifyResult With {.FaceId = id, .Candidates = candidates})
                Next
                Return results
            End SyncLock
        End Function

        ' ---- image work ----

        Friend Class GreyImage
            Public W As Integer, H As Integer, Px As Byte(), Bmp As Bitmap
        End Class

        ''' <summary>Decoded 24-bit copy plus its grey levels; Nothing for an empty or undecodable image.</summary>
        Private Function Decode(bytes As Byte()) As GreyImage
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
            Try
                Using m As New MemoryStream(bytes), src As New Bitmap(m)
                    Dim bmp As New Bitmap(src.Width, src.Height, PixelFormat.Format24bppRgb)
                    Using gr = Graphics.FromImage(bmp)
                        gr.DrawImage(src, 0, 0, src.Width, src.Height)
                    End Using
                    Dim bd = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
                    Dim raw(bd.Stride * bmp.Height - 1) As Byte
                    Marshal.Copy(bd.Scan0, raw, 0, raw.Length)
                    bmp.UnlockBits(bd)
                    Dim img As New GreyImage With {.W = bmp.Width, .H = bmp.Height, .Bmp = bmp}
                    ReDim img.Px(img.W * img.H - 1)
                    For y = 0 To img.H - 1
                        For x = 0 To img.W - 1
                            Dim o = y * bd.Stride + 3 * x
                            img.Px(y * img.W + x) = CByte((raw(o) * 114 + raw(o + 1) * 587 + raw(o + 2) * 299) \ 1000)
                        Next
                    Next
                    Return img
                End Using
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException
                Return Nothing
            End Try
        End Function

        ''' <summary>Haar faces, largest first (the service's order); the program's own detection settings, which give few false faces.</summary>
        Private Function FindFaces(img As GreyImage) As List(Of Rectangle)
            SyncLock gate
                If cascade Is Nothing Then
                    Const file = "haarcascade_frontalface_alt2.xml"
                    cascade = New Emgu.CV.HaarCascade(If(IO.File.Exists(file), file, "/usr/share/opencv4/haarcascades/" & file))
                End If
            End SyncLock
            Dim gray As New Emgu.CV.Image(Of Emgu.CV.Structure.Gray, Byte)(img.Bmp)
            Dim found = gray.DetectHaarCascade(cascade, 1.3, 4, Emgu.CV.CvEnum.HAAR_DETECTION_TYPE.DO_CANNY_PRUNING, New Size(20, 20))(0)
            Return found.Select(Function(f) f.rect).OrderByDescending(Function(r) r.Width * r.Height).ToList
        End Function

        ''' <summary>The face area averaged down to 100x100 grey, then set to mean 128 and Spread grey levels per
        ''' standard deviation, so lighting and contrast do not count in comparisons.</summary>
        Private Function Normalise(img As GreyImage, r As Rectangle) As Byte()
            r.Intersect(New Rectangle(0, 0, img.W, img.H))
            Dim v(N * N - 1) As Double
            For j = 0 To N - 1
                Dim y0 = r.Y + j * r.Height \ N, y1 = Math.Max(y0 + 1, r.Y + (j + 1) * r.Height \ N)
                For i = 0 To N - 1
                    Dim x0 = r.X + i * r.Width \ N, x1 = Math.Max(x0 + 1, r.X + (i + 1) * r.Width \ N)
                    Dim sum = 0.0
                    For y = y0 To y1 - 1
                        For x = x0 To x1 - 1
                            sum += img.Px(y * img.W + x)
                        Next
                    Next
                    v(j * N + i) = sum / ((y1 - y0) * (x1 - x0))
                Next
            Next
            Dim mean = v.Average, sd = Math.Max(1.0, Math.Sqrt(v.Select(Function(p) (p - mean) ^ 2).Average))
            Return v.Select(Function(p) CByte(Math.Max(0, Math.Min(255, Math.Round(128 + Spread * (p - mean) / sd))))).ToArray
        End Function

        Private Function Rms(a As Byte(), b As Byte()) As Double
            Dim s = 0.0
            For k = 0 To a.Length - 1
                s += (CInt(a(k)) - b(k)) ^ 2
            Next
            Return Math.Sqrt(s / a.Length)
        End Function

        Private Function MeanOf(f As Byte(), x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer) As Double
            Dim s = 0.0
            For y = y0 To y1 - 1
                For x = x0 To x1 - 1
                    s += f(y * N + x)
                Next
            Next
            Return s / ((x1 - x0) * (y1 - y0))
        End Function

        ''' <summary>Mean absolute difference between neighbouring pixels (texture) in a part of the face.</summary>
        Private Function TextureOf(f As Byte(), x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer) As Double
            Dim s = 0.0
            For y = y0 To y1 - 2
                For x = x0 To x1 - 2
                    s += Math.Abs(CInt(f(y * N + x + 1)) - f(y * N + x)) + Math.Abs(CInt(f((y + 1) * N + x)) - f(y * N + x))
                Next
            Next
            Return s / ((x1 - x0 - 1) * (y1 - y0 - 1))
        End Function

        ''' <summary>
        ''' NOT a real classifier: age, gender and emotion are simple, deterministic measures of the normalised face.
        ''' Age grows with the fine texture of the whole face; gender is Male when the lower third (mouth, chin) is darker
        ''' than the middle third; emotion scores come from the mouth texture (happiness), eye texture (surprise),
        ''' left-right asymmetry (contempt, disgust, anger), a dark lower face (sadness), a dark eye band (fear) and a
        ''' fixed base (neutral), scaled to add up to 1.
        ''' </summary>
        Private Function Measure(f As Byte(), wanted As IList(Of FaceAttributeType)) As FaceAttributes
            Dim a As New FaceAttributes
            Dim texture = TextureOf(f, 0, 0, N, N)
            Dim upper = MeanOf(f, 0, 0, N, 33), middle = MeanOf(f, 0, 33, N, 66), lower = MeanOf(f, 0, 66, N, N)
            If wanted.Contains(FaceAttributeType.Age) Then a.Age = Math.Round(Math.Max(1, Math.Min(90, 2 * texture)))
            If wanted.Contains(FaceAttributeType.Gender) Then a.Gender = If(lower < middle, Models.Gender.Male, Models.Gender.Female)
            If wanted.Contains(FaceAttributeType.Emotion) Then
                Dim mouth = TextureOf(f, 25, 66, 75, 92), eyes = TextureOf(f, 10, 20, 90, 45)
                Dim asym = 0.0
                For y = 0 To N - 1
                    For x = 0 To N \ 2 - 1
                        asym += Math.Abs(CInt(f(y * N + x)) - f(y * N + N - 1 - x))
                    Next
                Next
                asym /= N * N \ 2
                Dim eyeBand = MeanOf(f, 10, 25, 90, 45)
                Dim s = {Math.Max(0, mouth - eyes) / 10,          ' happiness
                         Math.Max(0, eyes - mouth) / 20,          ' surprise
                         asym / 60,                               ' contempt
                         asym / 120,                              ' disgust
                         asym / 180,                              ' anger
                         Math.Max(0, upper - lower) / 80,         ' sadness
                         Math.Max(0, 128 - eyeBand) / 160,        ' fear
                         0.5}                                     ' neutral
                Dim total = s.Sum
                Dim p = s.Select(Function(x) Math.Round(x / total, 3)).ToArray
                a.Emotion = New Emotion With {.Happiness = p(0), .Surprise = p(1), .Contempt = p(2), .Disgust = p(3),
                                              .Anger = p(4), .Sadness = p(5), .Fear = p(6), .Neutral = p(7)}
            End If
            Return a
        End Function

    End Module

End Namespace
