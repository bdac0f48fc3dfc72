' Stand-in for Emgu CV 2.x (Emgu.CV.Image(Of TColor, TDepth)): an 8-bit Bgr or Gray image kept in managed memory, with
' the conversions, crops, bicubic resize, drawing, average, histogram equalisation and Haar detection TorreRio calls.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports Emgu.CV.Structure

Namespace Emgu.CV

    ''' <summary>
    ''' Image of Bgr (3 channels, stored B,G,R) or Gray (1 channel); only Byte depth is supported.
    ''' Pixels are row-major, channels interleaved, no padding.
    ''' </summary>
    Public Class Image(Of TColor As Structure, TDepth)
        Friend W As Integer, H As Integer, C As Integer
        Friend Data As Byte()

        Public Sub New(width As Integer, height As Integer)
            Allocate(width, height)
        End Sub

        ''' <summary>Loads an image file (a Windows path is retried with "/" separators when not found as given).</summary>
        Public Sub New(fileName As String)
            Dim p = If(Not File.Exists(fileName) AndAlso File.Exists(fileName.Replace("\"c, "/"c)), fileName.Replace("\"c, "/"c), fileName)
            Using fs As New FileStream(p, FileMode.Open, FileAccess.Read), bmp As New Bitmap(fs)
                Load(bmp)
            End Using
        End Sub

        Public Sub New(bmp As Bitmap)
            Load(bmp)
        End Sub

        Private Sub Allocate(width As Integer, height As Integer)
            If GetType(TDepth) IsNot GetType(Byte) Then Throw New NotSupportedException("Emgu.CV stand-in: only Byte depth images.")
            W = width : H = height : C = If(GetType(TColor) Is GetType(Gray), 1, 3)
            Data = New Byte(W * H * C - 1) {}
        End Sub

        Private Sub Load(bmp As Bitmap)
            Allocate(bmp.Width, bmp.Height)
            ' Redraw into a 24-bit bitmap so every source pixel format reads the same way.
            Using b24 As New Bitmap(W, H, PixelFormat.Format24bppRgb)
                Using g = Graphics.FromImage(b24)
                    g.InterpolationMode = InterpolationMode.NearestNeighbor
                    g.DrawImage(bmp, New Rectangle(0, 0, W, H), 0, 0, W, H, GraphicsUnit.Pixel)
                End Using
                Dim bd = b24.LockBits(New Rectangle(0, 0, W, H), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
                Dim row(W * 3 - 1) As Byte
                For y = 0 To H - 1
                    Marshal.Copy(bd.Scan0 + y * bd.Stride, row, 0, row.Length)
                    If C = 3 Then
                        Buffer.BlockCopy(row, 0, Data, y * W * 3, row.Length)
                    Else
                        For x = 0 To W - 1
                            Data(y * W + x) = GrayOf(row(x * 3), row(x * 3 + 1), row(x * 3 + 2))
                        Next
                    End If
                Next
                b24.UnlockBits(bd)
            End Using
        End Sub

        Private Shared Function GrayOf(b As Integer, g As Integer, r As Integer) As Byte
            Return CByte(Math.Min(255, Math.Round(0.299 * r + 0.587 * g + 0.114 * b)))
        End Function

        ''' <summary>Converts between Bgr and Gray (grey = 0.299 R + 0.587 G + 0.114 B).</summary>
        Public Function Convert(Of TOtherColor As Structure, TOtherDepth)() As Image(Of TOtherColor, TOtherDepth)
            Dim res As New Image(Of TOtherColor, TOtherDepth)(W, H)
            Dim n = W * H
            If res.C = C Then
                Buffer.BlockCopy(Data, 0, res.Data, 0, Data.Length)
            ElseIf C = 3 Then
                For i = 0 To n - 1
                    res.Data(i) = GrayOf(Data(3 * i), Data(3 * i + 1), Data(3 * i + 2))
                Next
            Else
                For i = 0 To n - 1
                    res.Data(3 * i) = Data(i) : res.Data(3 * i + 1) = Data(i) : res.Data(3 * i + 2) = Data(i)
                Next
            End If
            Return res
        End Function

        ''' <summary>A new image holding the part of this one inside roi (clipped to the image).</summary>
        Public Function Copy(roi As Rectangle) As Image(Of TColor, TDepth)
            Dim r = Rectangle.Intersect(roi, New Rectangle(0, 0, W, H))
            Dim res As New Image(Of TColor, TDepth)(r.Width, r.Height)
            For y = 0 To r.Height - 1
                Buffer.BlockCopy(Data, ((r.Y + y) * W + r.X) * C, res.Data, y * r.Width * C, r.Width * C)
            Next
            Return res
        End Function

        ''' <summary>The part of the image inside rect (a copy in the stand-in).</summary>
        Public Function GetSubRect(rect As Rectangle) As Image(Of TColor, TDepth)
            Return Copy(rect)
        End Function

        ''' <summary>Bicubic resize (cubic convolution, a = -0.5) to width x height.</summary>
        Public Function Resize(width As Integer, height As Integer, interpolationType As CvEnum.INTER) As Image(Of TColor, TDepth)
            Dim res As New Image(Of TColor, TDepth)(width, height)
            Dim sx = W / width, sy = H / height
            Dim xi(width * 4 - 1) As Integer, xw(width * 4 - 1) As Double
            For x = 0 To width - 1
                CubicTaps((x + 0.5) * sx - 0.5, W, x * 4, xi, xw)
            Next
            Dim yi(3) As Integer, yw(3) As Double
            For y = 0 To height - 1
                CubicTaps((y + 0.5) * sy - 0.5, H, 0, yi, yw)
                For x = 0 To width - 1
                    For ch = 0 To C - 1
                        Dim acc = 0.0
                        For j = 0 To 3
                            Dim rowBase = yi(j) * W
                            Dim s = 0.0
                            For i = 0 To 3
                                s += xw(x * 4 + i) * Data((rowBase + xi(x * 4 + i)) * C + ch)
                            Next
                            acc += yw(j) * s
                        Next
                        res.Data((y * width + x) * C + ch) = CByte(Math.Max(0, Math.Min(255, Math.Round(acc))))
                    Next
                Next
            Next
            Return res
        End Function

        ' The 4 source indices (clamped to the border) and weights around position t.
        Private Shared Sub CubicTaps(t As Double, n As Integer, at As Integer, idx As Integer(), wts As Double())
            Dim i0 = CInt(Math.Floor(t))
            For k = 0 To 3
                Dim d = Math.Abs(t - (i0 - 1 + k))
                wts(at + k) = If(d < 1, 1.5 * d * d * d - 2.5 * d * d + 1, If(d < 2, -0.5 * d * d * d + 2.5 * d * d - 4 * d + 2, 0))
                idx(at + k) = Math.Max(0, Math.Min(n - 1, i0 - 1 + k))
            Next
        End Sub

        ''' <summary>A 24-bit bitmap of the image.</summary>
        Public Function ToBitmap() As Bitmap
            Dim bmp As New Bitmap(Math.Max(W, 1), Math.Max(H, 1), PixelFormat.Format24bppRgb)
            Dim bd = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Dim row(W * 3 - 1) As Byte
            For y = 0 To H - 1
                If C = 3 Then
                    Buffer.BlockCopy(Data, y * W * 3, row, 0, row.Length)
                Else
                    For x = 0 To W - 1
                        Dim v = Data(y * W + x)
                        row(3 * x) = v : row(3 * x + 1) = v : row(3 * x + 2) = v
                    Next
                End If
                Marshal.Copy(row, 0, bd.Scan0 + y * bd.Stride, row.Length)
            Next
            bmp.UnlockBits(bd)
            Return bmp
        End Function

        ''' <summary>A bitmap of the image scaled to width x height.</summary>
        Public Function ToBitmap(width As Integer, height As Integer) As Bitmap
            Return Resize(width, height, CvEnum.INTER.CV_INTER_CUBIC).ToBitmap()
        End Function

        Private Shared Function Channels(color As Object) As Double()
            If TypeOf color Is Gray Then Return {DirectCast(color, Gray).Intensity}
            Dim c = DirectCast(color, Bgr)
            Return {c.B, c.G, c.R}
        End Function

        ''' <summary>Draws the outline of rect, thickness pixels wide, centred on its edges.</summary>
        Public Sub Draw(rect As Rectangle, color As TColor, thickness As Integer)
            Dim v = Channels(color)
            Dim t = Math.Max(1, thickness), lo = -(t \ 2), hi = t - 1 - t \ 2
            Dim x0 = rect.X, y0 = rect.Y, x1 = rect.Right - 1, y1 = rect.Bottom - 1
            Fill(x0 + lo, y0 + lo, x1 + hi, y0 + hi, v)
            Fill(x0 + lo, y1 + lo, x1 + hi, y1 + hi, v)
            Fill(x0 + lo, y0 + lo, x0 + hi, y1 + hi, v)
            Fill(x1 + lo, y0 + lo, x1 + hi, y1 + hi, v)
        End Sub

        Private Sub Fill(xa As Integer, ya As Integer, xb As Integer, yb As Integer, v As Double())
            For y = Math.Max(0, ya) To Math.Min(H - 1, yb)
                For x = Math.Max(0, xa) To Math.Min(W - 1, xb)
                    For ch = 0 To C - 1
                        Data((y * W + x) * C + ch) = CByte(Math.Max(0, Math.Min(255, Math.Round(v(ch)))))
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Writes message with its baseline starting at bottomLeft. The Hershey faces are drawn with the system serif font,
        ''' about 22 pixels high at scale 1, stretched by the font's hscale/vscale.
        ''' </summary>
        Public Sub Draw(message As String, ByRef font As MCvFont, bottomLeft As Point, color As TColor)
            If String.IsNullOrEmpty(message) OrElse W = 0 OrElse H = 0 Then Return
            Dim v = Channels(color)
            Using bmp = ToBitmap(), g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSerif, 30.0F, FontStyle.Regular, GraphicsUnit.Pixel)
                Dim ascent = f.Size * f.FontFamily.GetCellAscent(f.Style) / f.FontFamily.GetEmHeight(f.Style)
                Dim rgb = If(C = 3, Drawing.Color.FromArgb(CInt(v(2)), CInt(v(1)), CInt(v(0))), Drawing.Color.FromArgb(CInt(v(0)), CInt(v(0)), CInt(v(0))))
                g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
                g.TranslateTransform(bottomLeft.X, bottomLeft.Y)
                g.ScaleTransform(CSng(font.HScale), CSng(font.VScale))
                Using br As New SolidBrush(rgb)
                    g.DrawString(message, f, br, 0, -ascent)
                End Using
                g.Flush()
                Dim back As New Image(Of TColor, TDepth)(bmp)
                Buffer.BlockCopy(back.Data, 0, Data, 0, Data.Length)
            End Using
        End Sub

        ''' <summary>The mean of each channel.</summary>
        Public Function GetAverage() As TColor
            Dim sums(C - 1) As Double
            For i = 0 To Data.Length - 1
                sums(i Mod C) += Data(i)
            Next
            Dim n = Math.Max(1, W * H)
            If C = 1 Then Return DirectCast(CObj(New Gray(sums(0) / n)), TColor)
            Return DirectCast(CObj(New Bgr(sums(0) / n, sums(1) / n, sums(2) / n)), TColor)
        End Function

        ''' <summary>Histogram equalisation in place, each channel on its own: v -> 255 * (cdf(v) - cdfmin) / (n - cdfmin).</summary>
        Public Sub _EqualizeHist()
            Dim n = W * H
            If n = 0 Then Return
            For ch = 0 To C - 1
                Dim hist(255) As Integer
                For i = 0 To n - 1
                    hist(Data(i * C + ch)) += 1
                Next
                Dim lut(255) As Byte, cdf = 0, cdfMin = -1
                For v = 0 To 255
                    cdf += hist(v)
                    If cdfMin < 0 AndAlso cdf > 0 Then cdfMin = cdf
                    lut(v) = If(n = cdfMin, CByte(v), CByte(Math.Round(255.0 * Math.Max(0, cdf - cdfMin) / (n - cdfMin))))
                Next
                For i = 0 To n - 1
                    Data(i * C + ch) = lut(Data(i * C + ch))
                Next
            Next
        End Sub

        ''' <summary>
        ''' Runs the Haar cascade over each channel (the program passes Gray images, so one result array) and returns the
        ''' detected objects per channel.
        ''' </summary>
        Public Function DetectHaarCascade(haarObj As HaarCascade, scaleFactor As Double, minNeighbors As Integer,
                                          flag As CvEnum.HAAR_DETECTION_TYPE, minSize As Size) As MCvAvgComp()()
            Dim res(C - 1)() As MCvAvgComp
            For ch = 0 To C - 1
                Dim plane(W * H - 1) As Byte
                For i = 0 To plane.Length - 1
                    plane(i) = Data(i * C + ch)
                Next
                res(ch) = haarObj.Detect(plane, W, H, scaleFactor, minNeighbors, minSize)
            Next
            Return res
        End Function

    End Class

End Namespace
