' Stand-in for Emgu CV 2.x (Emgu.CV.HaarCascade): reads an OpenCV 4 Haar cascade XML file (BOOST stages of tree/stump weak
' classifiers over upright HAAR features) and evaluates it with integral images, used by Image.DetectHaarCascade.
Imports System.Drawing
Imports System.Globalization
Imports System.Xml
Imports Emgu.CV.Structure

Namespace Emgu.CV

    ''' <summary>A boosted Haar cascade loaded from an OpenCV 4 cascade XML file.</summary>
    Public Class HaarCascade
        Private ReadOnly winW As Integer, winH As Integer
        ' Stages: weak classifiers stageFirst(s) .. stageFirst(s + 1) - 1.
        Private ReadOnly stageThr As Double(), stageFirst As Integer()
        ' Weak classifiers: first node and first leaf in the flat node/leaf arrays.
        Private ReadOnly wcNode As Integer(), wcLeaf As Integer()
        ' Nodes: feature, threshold, left/right (> 0: node index within the tree, <= 0: minus the leaf index).
        Private ReadOnly nodeFeat As Integer(), nodeThr As Double(), nodeLeft As Integer(), nodeRight As Integer()
        Private ReadOnly leaves As Double()
        ' Features: rectangles (x, y, w, h) and weights in window coordinates.
        Private ReadOnly featRects As Integer()(), featWts As Double()()

        Public Sub New(fileName As String)
            Dim path = If(Not File.Exists(fileName) AndAlso File.Exists(fileName.Replace("\"c, "/"c)), fileName.Replace("\"c, "/"c), fileName)
            Dim doc As New XmlDocument()
            doc.Load(path)
            Dim root = doc.DocumentElement?.SelectSingleNode("*[stages]")
            If root Is Nothing OrElse Text(root, "stageType") <> "BOOST" OrElse Text(root, "featureType") <> "HAAR" Then
                Throw New NotSupportedException("Emgu.CV stand-in: '" & fileName & "' is not an OpenCV 4 BOOST/HAAR cascade.")
            End If
            winW = CInt(Text(root, "width")) : winH = CInt(Text(root, "height"))

            Dim sThr As New List(Of Double), sFirst As New List(Of Integer), wNode As New List(Of Integer), wLeaf As New List(Of Integer)
            Dim nF As New List(Of Integer), nT As New List(Of Double), nL As New List(Of Integer), nR As New List(Of Integer), lv As New List(Of Double)
            For Each st As XmlNode In root.SelectNodes("stages/_")
                sThr.Add(Num(Text(st, "stageThreshold"))) : sFirst.Add(wNode.Count)
                For Each wc As XmlNode In st.SelectNodes("weakClassifiers/_")
                    wNode.Add(nF.Count) : wLeaf.Add(lv.Count)
                    Dim t = Tokens(Text(wc, "internalNodes"))
                    For i = 0 To t.Length - 4 Step 4
                        nL.Add(CInt(t(i))) : nR.Add(CInt(t(i + 1))) : nF.Add(CInt(t(i + 2))) : nT.Add(Num(t(i + 3)))
                    Next
                    lv.AddRange(Tokens(Text(wc, "leafValues")).Select(AddressOf Num))
                Next
            Next
            sFirst.Add(wNode.Count)
            stageThr = sThr.ToArray() : stageFirst = sFirst.ToArray() : wcNode = wNode.ToArray() : wcLeaf = wLeaf.ToArray()
            nodeFeat = nF.ToArray() : nodeThr = nT.ToArray() : nodeLeft = nL.ToArray() : nodeRight = nR.ToArray() : leaves = lv.ToArray()

            Dim fr As New List(Of Integer()), fw As New List(Of Double())
            For Each f As XmlNode In root.SelectNodes("features/_")
                If Text(f, "tilted") = "1" Then Throw New NotSupportedException("Emgu.CV stand-in: tilted Haar features are not supported.")
                Dim rs As New List(Of Integer), ws As New List(Of Double)
                For Each r As XmlNode In f.SelectNodes("rects/_")
                    Dim t = Tokens(r.InnerText)
                    rs.AddRange({CInt(t(0)), CInt(t(1)), CInt(t(2)), CInt(t(3))}) : ws.Add(Num(t(4)))
                Next
                fr.Add(rs.ToArray()) : fw.Add(ws.ToArray())
            Next
            featRects = fr.ToArray() : featWts = fw.ToArray()
        End Sub

        Private Shared Function Text(n As XmlNode, child As String) As String
            Return If(n.SelectSingleNode(child)?.InnerText.Trim(), "")
        End Function

        Private Shared Function Tokens(s As String) As String()
            Return s.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Private Shared Function Num(s As String) As Double
            Return Double.Parse(s, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Slides the cascade window (step max(2, scale) pixels) over a grey plane at scales minSize, minSize * scaleFactor, ...
        ''' (DO_CANNY_PRUNING is not needed for that and is ignored) and groups the hits:
        ''' hits whose edges lie within 20 % of their size are one group; groups with at least minNeighbors hits are kept
        ''' (averaged), except those lying inside a bigger kept group. minNeighbors &lt;= 0 returns the raw hits.
        ''' </summary>
        Friend Function Detect(px As Byte(), w As Integer, h As Integer, scaleFactor As Double, minNeighbors As Integer, minSize As Size) As MCvAvgComp()
            ' Integral images of the values and of their squares, (w + 1) x (h + 1), first row and column zero.
            Dim st = w + 1
            Dim ii((w + 1) * (h + 1) - 1) As Double, sq((w + 1) * (h + 1) - 1) As Double
            For y = 0 To h - 1
                Dim rs = 0.0, rq = 0.0
                For x = 0 To w - 1
                    Dim v As Double = px(y * w + x)
                    rs += v : rq += v * v
                    ii((y + 1) * st + x + 1) = ii(y * st + x + 1) + rs
                    sq((y + 1) * st + x + 1) = sq(y * st + x + 1) + rq
                Next
            Next

            Dim hits As New List(Of Rectangle)
            Dim scale = Math.Max(1.0, Math.Max(minSize.Width / winW, minSize.Height / winH))
            Dim nf = featRects.Length
            Dim off(nf - 1)() As Integer, wt(nf - 1)() As Double
            Do
                Dim sw = CInt(Math.Round(winW * scale)), sh = CInt(Math.Round(winH * scale))
                If sw > w OrElse sh > h Then Exit Do
                Dim invArea = 1.0 / (sw * sh)
                ' Scale each feature: corner offsets into the integral image and weights divided by the window area. The first
                ' weight is corrected so a flat patch still gives 0 after rounding the rectangles.
                For f = 0 To nf - 1
                    Dim r = featRects(f), nr = featWts(f).Length
                    off(f) = New Integer(nr * 4 - 1) {} : wt(f) = New Double(nr - 1) {}
                    Dim areas(nr - 1) As Double, origSum = 0.0
                    For k = 0 To nr - 1
                        Dim x0 = CInt(Math.Round(r(4 * k) * scale)), y0 = CInt(Math.Round(r(4 * k + 1) * scale))
                        Dim x1 = Math.Min(sw, CInt(Math.Round((r(4 * k) + r(4 * k + 2)) * scale)))
                        Dim y1 = Math.Min(sh, CInt(Math.Round((r(4 * k + 1) + r(4 * k + 3)) * scale)))
                        off(f)(4 * k) = y0 * st + x0 : off(f)(4 * k + 1) = y0 * st + x1
                        off(f)(4 * k + 2) = y1 * st + x0 : off(f)(4 * k + 3) = y1 * st + x1
                        areas(k) = (x1 - x0) * (y1 - y0)
                        wt(f)(k) = featWts(f)(k)
                        origSum += featWts(f)(k) * r(4 * k + 2) * r(4 * k + 3)
                    Next
                    If Math.Abs(origSum) < 0.000001 AndAlso areas(0) > 0 Then
                        Dim rest = 0.0
                        For k = 1 To nr - 1
                            rest += wt(f)(k) * areas(k)
                        Next
                        wt(f)(0) = -rest / areas(0)
                    End If
                    For k = 0 To nr - 1
                        wt(f)(k) *= invArea
                    Next
                Next

                Dim stp = Math.Max(2, CInt(Math.Round(scale)))
                Dim cBR = sh * st + sw, cTR = sw, cBL = sh * st
                For y = 0 To h - sh Step stp
                    For x = 0 To w - sw Step stp
                        Dim b = y * st + x
                        Dim s = ii(b + cBR) - ii(b + cTR) - ii(b + cBL) + ii(b)
                        Dim q = sq(b + cBR) - sq(b + cTR) - sq(b + cBL) + sq(b)
                        Dim mean = s * invArea, var = q * invArea - mean * mean
                        Dim sigma = If(var > 1, Math.Sqrt(var), 1.0)
                        If Passes(ii, b, off, wt, sigma) Then hits.Add(New Rectangle(x, y, sw, sh))
                    Next
                Next
                scale *= scaleFactor
            Loop While scaleFactor > 1

            Return Group(hits, minNeighbors)
        End Function

        ' Runs every stage on the window at integral offset b; False as soon as a stage sum falls below its threshold.
        Private Function Passes(ii As Double(), b As Integer, off As Integer()(), wt As Double()(), sigma As Double) As Boolean
            For s = 0 To stageThr.Length - 1
                Dim sum = 0.0
                For c = stageFirst(s) To stageFirst(s + 1) - 1
                    Dim node = 0
                    Do
                        Dim ni = wcNode(c) + node, f = nodeFeat(ni)
                        Dim o = off(f), ws = wt(f), v = 0.0
                        For k = 0 To ws.Length - 1
                            v += ws(k) * (ii(b + o(4 * k + 3)) - ii(b + o(4 * k + 2)) - ii(b + o(4 * k + 1)) + ii(b + o(4 * k)))
                        Next
                        Dim nxt = If(v < nodeThr(ni) * sigma, nodeLeft(ni), nodeRight(ni))
                        If nxt <= 0 Then sum += leaves(wcLeaf(c) - nxt) : Exit Do
                        node = nxt
                    Loop
                Next
                If sum < stageThr(s) Then Return False
            Next
            Return True
        End Function

        Private Shared Function Group(hits As List(Of Rectangle), minNeighbors As Integer) As MCvAvgComp()
            If minNeighbors <= 0 Then Return hits.Select(Function(r) New MCvAvgComp With {.rect = r}).ToArray()
            Dim n = hits.Count, parent = Enumerable.Range(0, n).ToArray()
            Dim find As Func(Of Integer, Integer) = Function(i)
                                                        While parent(i) <> i
                                                            parent(i) = parent(parent(i)) : i = parent(i)
                                                        End While
                                                        Return i
                                                    End Function
            For i = 0 To n - 1
                For j = i + 1 To n - 1
                    Dim a = hits(i), c = hits(j)
                    Dim d = 0.2 * (Math.Min(a.Width, c.Width) + Math.Min(a.Height, c.Height)) / 2
                    If Math.Abs(a.X - c.X) <= d AndAlso Math.Abs(a.Y - c.Y) <= d AndAlso
                       Math.Abs(a.Right - c.Right) <= d AndAlso Math.Abs(a.Bottom - c.Bottom) <= d Then parent(find(i)) = find(j)
                Next
            Next
            Dim groups = Enumerable.Range(0, n).GroupBy(find).Where(Function(g) g.Count() >= minNeighbors).
                Select(Function(g) Tuple.Create(g.Count(), New Rectangle(CInt(g.Average(Function(k) hits(k).X)), CInt(g.Average(Function(k) hits(k).Y)),
                                                                      CInt(g.Average(Function(k) hits(k).Width)), CInt(g.Average(Function(k) hits(k).Height))))).ToList()
            ' Drop a group lying inside a bigger, at least as strong group (10 % margin).
            Dim kept = groups.Where(Function(g) Not groups.Any(Function(o) o IsNot g AndAlso o.Item1 >= g.Item1 AndAlso o.Item2.Width > g.Item2.Width AndAlso
                Rectangle.Inflate(o.Item2, o.Item2.Width \ 10, o.Item2.Height \ 10).Contains(g.Item2)))
            Return kept.Select(Function(g) New MCvAvgComp With {.rect = g.Item2}).ToArray()
        End Function

    End Class

End Namespace
