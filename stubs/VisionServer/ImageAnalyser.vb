' Part of the Azure Computer Vision stand-in: computes the analysis from the image's pixels. Not a real recogniser:
' objects are connected regions whose colour stands out from the background (the median colour of the image border),
' named by their colour ("red object"; a tall skin-coloured region is "person"), with a confidence from their contrast;
' tags are the colour names found plus a brightness word; the caption is a sentence built from the objects.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Turns image bytes into an Azure Computer Vision v3.2-style analysis by colour arithmetic rather
''' than the trained recognition the real service uses, so names come only from colour, region shape
''' and a skin test. Analyse decodes the bytes into a 24-bit bitmap, copies its pixel rows and calls
''' Find. Find averages pixels into cells (at most 160 a side), takes the per-channel median of the
''' border cells as the background, and flood-fills cells that stand out from it into regions.
''' Regions smaller than the size floor or covering more than 90% of the grid are dropped, and only
''' the ten largest are kept. Tags and Caption are derived from those regions, the background colour
''' and the mean brightness. ToJson assembles only the requested sections and relies on Find having
''' run first, which Analyse ensures.
''' </summary>
Class ImageAnalyser
    Const GridSide As Integer = 160        ' the image is averaged down to at most this many cells a side
    Const StandOut As Double = 60          ' RGB distance from the background that makes a cell part of an object
    Const SameRegion As Double = 60        ' RGB distance between neighbouring cells that keeps them in one object

    Public Width As Integer, Height As Integer, Format As String
    Private background As Double(), brightness As Double
    Private ReadOnly objects As New List(Of Found)

    Private Class Found
        Public Name As String, Colour As String, Confidence As Double, Rect As Rectangle, Cells As Integer
    End Class

    ''' <summary>Nothing when the bytes are not an image.</summary>
    Shared Function Analyse(bytes As Byte()) As ImageAnalyser
        Dim a As New ImageAnalyser
        Dim raw As Byte(), stride As Integer
        Try
            Using m As New MemoryStream(bytes), src As New Bitmap(m), bmp As New Bitmap(src.Width, src.Height, PixelFormat.Format24bppRgb)
                Using g = Graphics.FromImage(bmp)
                    g.DrawImage(src, 0, 0, src.Width, src.Height)
                End Using
                a.Width = bmp.Width : a.Height = bmp.Height
                a.Format = If(src.RawFormat.Equals(ImageFormat.Jpeg), "Jpeg", If(src.RawFormat.Equals(ImageFormat.Png), "Png",
                           If(src.RawFormat.Equals(ImageFormat.Gif), "Gif", If(src.RawFormat.Equals(ImageFormat.Bmp), "Bmp", "Unknown"))))
                Dim bd = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
                stride = bd.Stride
                ReDim raw(stride * bmp.Height - 1)
                Marshal.Copy(bd.Scan0, raw, 0, raw.Length)
                bmp.UnlockBits(bd)
            End Using
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException
            Return Nothing
        End Try
        a.Find(raw, stride)
        Return a
    End Function

    Private Shared Function Dist(a As Double(), b As Double()) As Double
        Return Math.Sqrt((a(0) - b(0)) ^ 2 + (a(1) - b(1)) ^ 2 + (a(2) - b(2)) ^ 2)
    End Function

    Private Sub Find(raw As Byte(), stride As Integer)
        ' Average the pixels into a grid of cells (RGB).
        Dim stp = Math.Max(1, CInt(Math.Ceiling(Math.Max(Width, Height) / GridSide)))
        Dim gw = (Width + stp - 1) \ stp, gh = (Height + stp - 1) \ stp
        Dim cell(gw * gh - 1)() As Double
        For cy = 0 To gh - 1
            For cx = 0 To gw - 1
                Dim s(2) As Double, n = 0
                For y = cy * stp To Math.Min(Height, (cy + 1) * stp) - 1
                    For x = cx * stp To Math.Min(Width, (cx + 1) * stp) - 1
                        Dim o = y * stride + 3 * x
                        s(0) += raw(o + 2) : s(1) += raw(o + 1) : s(2) += raw(o) : n += 1
                    Next
                Next
                cell(cy * gw + cx) = {s(0) / n, s(1) / n, s(2) / n}
            Next
        Next
        brightness = cell.Average(Function(c) 0.299 * c(0) + 0.587 * c(1) + 0.114 * c(2))
        ' Background: per-channel median of the border cells.
        Dim border = Enumerable.Range(0, cell.Length).Where(Function(i) i Mod gw = 0 OrElse i Mod gw = gw - 1 OrElse i < gw OrElse i >= gw * (gh - 1)).Select(Function(i) cell(i)).ToList
        background = Enumerable.Range(0, 3).Select(Function(ch) border.Select(Function(c) c(ch)).OrderBy(Function(v) v).ElementAt(border.Count \ 2)).ToArray
        ' Connected regions of cells that stand out, grown only across similar neighbours.
        Dim label(cell.Length - 1) As Integer
        Dim minCells = Math.Max(4, cell.Length \ 300)
        For start = 0 To cell.Length - 1
            If label(start) <> 0 OrElse Dist(cell(start), background) <= StandOut Then Continue For
            label(start) = start + 1
            Dim members As New List(Of Integer) From {start}
            Dim k = 0
            While k < members.Count
                Dim i = members(k) : k += 1
                Dim x = i Mod gw, y = i \ gw
                For Each j In {If(x > 0, i - 1, -1), If(x < gw - 1, i + 1, -1), If(y > 0, i - gw, -1), If(y < gh - 1, i + gw, -1)}
                    If j >= 0 AndAlso label(j) = 0 AndAlso Dist(cell(j), background) > StandOut AndAlso Dist(cell(j), cell(i)) < SameRegion Then
                        label(j) = start + 1 : members.Add(j)
                    End If
                Next
            End While
            If members.Count < minCells OrElse members.Count > cell.Length * 9 \ 10 Then Continue For
            Dim mean = Enumerable.Range(0, 3).Select(Function(ch) members.Average(Function(i) cell(i)(ch))).ToArray
            Dim x0 = members.Min(Function(i) i Mod gw) * stp, y0 = members.Min(Function(i) i \ gw) * stp
            Dim x1 = Math.Min(Width, (members.Max(Function(i) i Mod gw) + 1) * stp), y1 = Math.Min(Height, (members.Max(Function(i) i \ gw) + 1) * stp)
            Dim f As New Found With {.Colour = ColourName(mean), .Cells = members.Count, .Rect = New Rectangle(x0, y0, x1 - x0, y1 - y0),
                                     .Confidence = Math.Round(Math.Min(0.99, 0.5 + 0.5 * Dist(mean, background) / 255), 3)}
            f.Name = If(IsSkin(mean) AndAlso f.Rect.Height >= 1.2 * f.Rect.Width, "person", f.Colour & " object")
            objects.Add(f)
        Next
        Dim kept = objects.OrderByDescending(Function(o) o.Cells).Take(10).ToList
        objects.Clear() : objects.AddRange(kept)
    End Sub

    Private Shared Function ColourName(c As Double()) As String
        Dim mx = c.Max, mn = c.Min, v = mx / 255, s = If(mx = 0, 0, (mx - mn) / mx)
        If v < 0.2 Then Return "black"
        If s < 0.25 Then Return If(v > 0.8, "white", "gray")
        Dim h As Double
        If mx = c(0) Then
            h = 60 * (c(1) - c(2)) / (mx - mn)
        ElseIf mx = c(1) Then
            h = 120 + 60 * (c(2) - c(0)) / (mx - mn)
        Else
            h = 240 + 60 * (c(0) - c(1)) / (mx - mn)
        End If
        If h < 0 Then h += 360
        If h < 15 OrElse h >= 340 Then Return "red"
        If h < 40 Then Return If(v < 0.6, "brown", "orange")
        If h < 70 Then Return "yellow"
        If h < 165 Then Return "green"
        If h < 200 Then Return "cyan"
        If h < 255 Then Return "blue"
        If h < 290 Then Return "purple"
        Return "pink"
    End Function

    Private Shared Function IsSkin(c As Double()) As Boolean
        Return c(0) > 95 AndAlso c(1) > 40 AndAlso c(2) > 20 AndAlso c(0) > c(1) AndAlso c(0) > c(2) AndAlso c(0) - Math.Min(c(1), c(2)) > 15 AndAlso Math.Abs(c(0) - c(1)) > 15
    End Function

    Private Function Tags() As List(Of KeyValuePair(Of String, Double))
        Dim t As New Dictionary(Of String, Double)
        For Each o In objects
            For Each name In If(o.Name = "person", {"person", o.Colour}, {o.Colour})
                If Not t.ContainsKey(name) Then t(name) = o.Confidence
            Next
        Next
        Dim bg = ColourName(background)
        If Not t.ContainsKey(bg) Then t(bg) = 0.9
        If brightness < 70 Then t("dark") = Math.Round(0.6 + (70 - brightness) / 200, 3)
        If brightness > 170 Then t("bright") = Math.Round(0.6 + (brightness - 170) / 250, 3)
        Return t.OrderByDescending(Function(kv) kv.Value).ToList
    End Function

    Private Function Caption() As String
        Dim counts = objects.GroupBy(Function(o) o.Name).Select(Function(g) If(g.Count = 1, If("aeiou".Contains(g.Key(0)), "an ", "a ") & g.Key,
                         {"", "", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten"}(g.Count) & " " & If(g.Key = "person", "people", g.Key & "s"))).ToList
        Dim where = If(brightness < 70, "a dark ", "a ") & ColourName(background) & " background"
        If counts.Count = 0 Then Return "a plain " & where.Substring(2)
        Dim list = If(counts.Count = 1, counts(0), String.Join(", ", counts.Take(counts.Count - 1)) & " and " & counts.Last)
        Return list & " on " & where
    End Function

    Private Shared Function Q(s As String) As String
        Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Private Shared Function N(d As Double) As String
        Return d.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The v3.2 analyze answer with only the sections asked for (Tags, Description, Objects; others are not produced).</summary>
    Function ToJson(features As List(Of String)) As String
        Dim j As New StringBuilder("{")
        Dim tagList = Tags()
        If features.Contains("Tags") Then
            j.Append("""tags"":[" & String.Join(",", tagList.Select(Function(t) "{""name"":" & Q(t.Key) & ",""confidence"":" & N(t.Value) & "}")) & "],")
        End If
        If features.Contains("Description") Then
            Dim conf = If(objects.Count = 0, 0.5, objects.Average(Function(o) o.Confidence))
            j.Append("""description"":{""tags"":[" & String.Join(",", tagList.Select(Function(t) Q(t.Key))) & "],""captions"":[{""text"":" & Q(Caption()) & ",""confidence"":" & N(conf) & "}]},")
        End If
        If features.Contains("Objects") Then
            j.Append("""objects"":[" & String.Join(",", objects.Select(Function(o) "{""rectangle"":{""x"":" & o.Rect.X & ",""y"":" & o.Rect.Y & ",""w"":" & o.Rect.Width & ",""h"":" & o.Rect.Height &
                                                                          "},""object"":" & Q(o.Name) & ",""confidence"":" & N(o.Confidence) & "}")) & "],")
        End If
        j.Append("""requestId"":" & Q(Guid.NewGuid.ToString) & ",""metadata"":{""width"":" & Width & ",""height"":" & Height & ",""format"":" & Q(Format) & "},""modelVersion"":""2021-05-01""}")
        Return j.ToString
    End Function
End Class
