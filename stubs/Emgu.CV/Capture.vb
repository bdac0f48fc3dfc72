' Stand-in for Emgu CV 2.x (Emgu.CV.Capture): a webcam that plays image files. Frames are the *.jpg, *.jpeg, *.png and
' *.bmp files of the folder "Camera" in the current working directory, sorted by file name (ordinal, case ignored), one
' per QueryFrame, cycling; the folder is re-read on every call. Every camera index shows the same folder.
Imports Emgu.CV.Structure

Namespace Emgu.CV

    ''' <summary>A camera whose frames come from the files in ./Camera.</summary>
    Public Class Capture
        Implements IDisposable
        Private ReadOnly folder As String
        Private frameNo As Integer, width As Integer, height As Integer, disposed As Boolean

        ''' <summary>Opens "camera" camIndex; fails like a missing camera when ./Camera holds no image file.</summary>
        Public Sub New(camIndex As Integer)
            folder = Path.Combine(Directory.GetCurrentDirectory(), "Camera")
            If Frames().Length = 0 Then Throw New InvalidOperationException("Unable to create capture from camera " & camIndex & ": no image file in " & folder)
        End Sub

        Private Function Frames() As String()
            If Not Directory.Exists(folder) Then Return {}
            Dim exts = {".jpg", ".jpeg", ".png", ".bmp"}
            Return Directory.GetFiles(folder).Where(Function(f) exts.Contains(Path.GetExtension(f).ToLowerInvariant())).
                OrderBy(Function(f) Path.GetFileName(f), StringComparer.OrdinalIgnoreCase).ToArray()
        End Function

        ''' <summary>The next frame, resized to the requested width/height when set; Nothing when no file can be read.</summary>
        Public Function QueryFrame() As Image(Of Bgr, Byte)
            Dim files = If(disposed, {}, Frames())
            If files.Length = 0 Then Return Nothing
            Dim img As Image(Of Bgr, Byte)
            Try
                img = New Image(Of Bgr, Byte)(files(frameNo Mod files.Length))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException
                Return Nothing ' a file being written or not an image: no frame this time
            Finally
                frameNo = (frameNo + 1) Mod files.Length
            End Try
            Dim w = If(width > 0, width, img.W), h = If(height > 0, height, img.H)
            Return If(w = img.W AndAlso h = img.H, img, img.Resize(w, h, CvEnum.INTER.CV_INTER_CUBIC))
        End Function

        ''' <summary>Sets the frame width or height in pixels (values &lt;= 0 keep the file's size).</summary>
        Public Sub SetCaptureProperty([property] As CvEnum.CAP_PROP, value As Double)
            If [property] = CvEnum.CAP_PROP.CV_CAP_PROP_FRAME_WIDTH Then width = CInt(value) Else height = CInt(value)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            disposed = True
        End Sub
    End Class

End Namespace
