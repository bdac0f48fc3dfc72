' Stand-in for Emgu CV 2.x (Emgu.CV.EigenObjectRecognizer): eigenfaces. Training computes the mean image and the principal
' components of the training images (Jacobi on the small Gram matrix); Recognize returns the label of the nearest training
' image in eigen space when that distance is within the threshold, else "".
Imports Emgu.CV.Structure

Namespace Emgu.CV

    ''' <summary>Eigenface recogniser over equally sized grey images.</summary>
    Public Class EigenObjectRecognizer
        Private ReadOnly labels As String(), threshold As Double
        Private ReadOnly w As Integer, h As Integer
        Private ReadOnly mean As Double()
        Private ReadOnly eigen As Double()()     ' unit-length eigenimages, largest eigenvalue first
        Private ReadOnly trained As Double()()   ' projection of each training image

        ''' <summary>
        ''' Trains on images (all the same size) with their labels. termCrit.MaxIter caps the number of eigenimages (0: all,
        ''' at most images - 1); components whose eigenvalue is below termCrit.Epsilon times the largest are dropped.
        ''' </summary>
        Public Sub New(images As Image(Of Gray, Byte)(), labels As String(), eigenDistanceThreshold As Double, ByRef termCrit As MCvTermCriteria)
            If images Is Nothing OrElse images.Length = 0 OrElse labels Is Nothing OrElse labels.Length <> images.Length Then
                Throw New ArgumentException("Emgu.CV stand-in: one label per training image is needed.")
            End If
            Me.labels = labels : threshold = eigenDistanceThreshold
            w = images(0).W : h = images(0).H
            If images.Any(Function(im) im.W <> w OrElse im.H <> h) Then Throw New ArgumentException("Emgu.CV stand-in: training images differ in size.")
            Dim n = images.Length, d = w * h

            mean = New Double(d - 1) {}
            For Each im In images
                For p = 0 To d - 1
                    mean(p) += im.Data(p) / n
                Next
            Next
            Dim a(n - 1)() As Double ' centred images
            For i = 0 To n - 1
                a(i) = New Double(d - 1) {}
                For p = 0 To d - 1
                    a(i)(p) = images(i).Data(p) - mean(p)
                Next
            Next

            ' Gram matrix G(i,j) = a_i . a_j; its eigenvectors v give the eigenimages A v / sqrt(lambda).
            Dim g(n - 1, n - 1) As Double
            For i = 0 To n - 1
                For j = i To n - 1
                    Dim s = 0.0
                    For p = 0 To d - 1
                        s += a(i)(p) * a(j)(p)
                    Next
                    g(i, j) = s : g(j, i) = s
                Next
            Next
            Dim vals As Double() = Nothing, vecs As Double(,) = Nothing
            Jacobi(g, n, vals, vecs)
            Dim order = Enumerable.Range(0, n).OrderByDescending(Function(k) vals(k)).ToArray()
            Dim maxComp = If(termCrit.MaxIter > 0, Math.Min(termCrit.MaxIter, n - 1), n - 1)
            Dim floor = Math.Max(termCrit.Epsilon, 0.000000001) * vals(order(0))
            Dim keep = order.Take(maxComp).Where(Function(k) vals(k) > floor AndAlso vals(k) > 0).ToArray()

            eigen = New Double(keep.Length - 1)() {}
            For c = 0 To keep.Length - 1
                Dim k = keep(c), e(d - 1) As Double, norm = 1 / Math.Sqrt(vals(k))
                For i = 0 To n - 1
                    Dim f = vecs(i, k) * norm
                    For p = 0 To d - 1
                        e(p) += f * a(i)(p)
                    Next
                Next
                eigen(c) = e
            Next
            trained = images.Select(Function(im) Project(im)).ToArray()
        End Sub

        ' Cyclic Jacobi rotations on the symmetric matrix m (n x n): eigenvalues in vals, eigenvectors in the columns of vecs.
        Private Shared Sub Jacobi(m As Double(,), n As Integer, ByRef vals As Double(), ByRef vecs As Double(,))
            vecs = New Double(n - 1, n - 1) {}
            For i = 0 To n - 1
                vecs(i, i) = 1
            Next
            Dim total = 0.0
            For i = 0 To n - 1
                For j = 0 To n - 1
                    total += m(i, j) * m(i, j)
                Next
            Next
            For sweep = 1 To 100
                Dim off = 0.0
                For i = 0 To n - 1
                    For j = i + 1 To n - 1
                        off += m(i, j) * m(i, j)
                    Next
                Next
                If off <= 1.0E-24 * total Then Exit For
                For p = 0 To n - 2
                    For q = p + 1 To n - 1
                        If m(p, q) = 0 Then Continue For
                        Dim theta = (m(q, q) - m(p, p)) / (2 * m(p, q))
                        Dim t = Math.Sign(theta + 0.0000000000000001) / (Math.Abs(theta) + Math.Sqrt(theta * theta + 1))
                        Dim c = 1 / Math.Sqrt(t * t + 1), s = t * c
                        For k = 0 To n - 1 ' columns p, q
                            Dim mkp = m(k, p), mkq = m(k, q)
                            m(k, p) = c * mkp - s * mkq : m(k, q) = s * mkp + c * mkq
                        Next
                        For k = 0 To n - 1 ' rows p, q
                            Dim mpk = m(p, k), mqk = m(q, k)
                            m(p, k) = c * mpk - s * mqk : m(q, k) = s * mpk + c * mqk
                        Next
                        For k = 0 To n - 1
                            Dim vkp = vecs(k, p), vkq = vecs(k, q)
                            vecs(k, p) = c * vkp - s * vkq : vecs(k, q) = s * vkp + c * vkq
                        Next
                    Next
                Next
            Next
            vals = New Double(n - 1) {}
            For i = 0 To n - 1
                vals(i) = m(i, i)
            Next
        End Sub

        Private Function Project(im As Image(Of Gray, Byte)) As Double()
            Dim res(eigen.Length - 1) As Double
            For c = 0 To eigen.Length - 1
                Dim e = eigen(c), s = 0.0
                For p = 0 To e.Length - 1
                    s += e(p) * (im.Data(p) - mean(p))
                Next
                res(c) = s
            Next
            Return res
        End Function

        ''' <summary>The label of the nearest training image in eigen space, or "" when it is farther than the threshold.</summary>
        Public Function Recognize(image As Image(Of Gray, Byte)) As String
            If image.W <> w OrElse image.H <> h Then Throw New ArgumentException("Emgu.CV stand-in: image size differs from the training images.")
            Dim v = Project(image), best = -1, bestDist = Double.MaxValue
            For i = 0 To trained.Length - 1
                Dim s = 0.0
                For c = 0 To v.Length - 1
                    s += (v(c) - trained(i)(c)) ^ 2
                Next
                If s < bestDist Then bestDist = s : best = i
            Next
            Return If(best >= 0 AndAlso Math.Sqrt(bestDist) <= threshold, labels(best), "")
        End Function
    End Class

End Namespace
