' Stand-in for DirectShowLib (DirectShowLib-2005.dll), the .NET wrapper of DirectShow: only the
' device list and the capture-format query that frmVideo.vb uses. There is no DirectShow here:
' the one "camera" is the folder "Camera" under the current working directory, whose image files
' are its frames (the Emgu CV stand-in's Capture reads the same folder). The device list shows the
' camera while that folder holds an image; its only format is the size of the first image
' (by ordinal file name), 24 bits per pixel, given as an unmanaged VIDEOINFOHEADER block.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace DirectShowLib

    Public NotInheritable Class FilterCategory
        Private Sub New()
        End Sub
        ''' <summary>The video capture source category.</summary>
        Public Shared ReadOnly VideoInputDevice As New Guid("860BB310-5D01-11D0-BD3B-00A0C911CE86")
    End Class

    Public NotInheritable Class PinCategory
        Private Sub New()
        End Sub
        ''' <summary>The capture output pin category.</summary>
        Public Shared ReadOnly Capture As New Guid("FB6C4281-0353-11D1-905F-0000C0CC16BA")
    End Class

    ''' <summary>The folder camera: where its frames are and what size they are.</summary>
    Friend Module CameraFolder
        Friend Const DeviceName As String = "Camera folder"
        Private ReadOnly Extensions As String() = {".bmp", ".gif", ".jpeg", ".jpg", ".png", ".tif", ".tiff"}

        ''' <summary>The first image file of ./Camera by ordinal name, or Nothing.</summary>
        Friend Function FirstImage() As String
            Dim folder = Path.Combine(Directory.GetCurrentDirectory(), "Camera")
            If Not Directory.Exists(folder) Then Return Nothing
            Return Directory.GetFiles(folder).
                Where(Function(f) Extensions.Contains(Path.GetExtension(f).ToLowerInvariant())).
                OrderBy(Function(f) f, StringComparer.Ordinal).FirstOrDefault()
        End Function

        ''' <summary>Frame size of the first image; Size.Empty when there is none or it is unreadable.</summary>
        Friend Function FrameSize() As Size
            Dim file = FirstImage()
            If file Is Nothing Then Return Size.Empty
            Try
                Using s As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                      img = Image.FromStream(s, False, False)
                    Return img.Size
                End Using
            Catch ex As Exception
                Return Size.Empty
            End Try
        End Function
    End Module

    Public Class DsDevice
        Private ReadOnly _name As String

        Private Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>No COM moniker exists here; the folder camera is found by AddSourceFilterForMoniker
        ''' without one, so this is Nothing.</summary>
        Public ReadOnly Property Mon As IMoniker
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>One device for the video input category while ./Camera holds an image; none otherwise.</summary>
        Public Shared Function GetDevicesOfCat(filterCategory As Guid) As DsDevice()
            If filterCategory = DirectShowLib.FilterCategory.VideoInputDevice AndAlso CameraFolder.FirstImage() IsNot Nothing Then
                Return {New DsDevice(CameraFolder.DeviceName)}
            End If
            Return New DsDevice() {}
        End Function
    End Class

    ''' <summary>A filter in a graph (here only the folder camera's source filter).</summary>
    Public Interface IBaseFilter
    End Interface

    Public Interface IFilterGraph2
        Function AddSourceFilterForMoniker(pMoniker As IMoniker, pCtx As IBindCtx, lpcwstrFilterName As String, ByRef ppFilter As IBaseFilter) As Integer
    End Interface

    Public Interface IPin
        Function EnumMediaTypes(ByRef ppEnum As IEnumMediaTypes) As Integer
    End Interface

    Public Interface IEnumMediaTypes
        Function [Next](cMediaTypes As Integer, ppMediaTypes As AMMediaType(), pcFetched As IntPtr) As Integer
    End Interface

    Public Class FilterGraph
        Implements IFilterGraph2

        ''' <summary>Adds the folder camera's source filter; fails (VFW_E_NOT_FOUND-like HRESULT, filter
        ''' Nothing) when the folder holds no image.</summary>
        Public Function AddSourceFilterForMoniker(pMoniker As IMoniker, pCtx As IBindCtx, lpcwstrFilterName As String, ByRef ppFilter As IBaseFilter) As Integer Implements IFilterGraph2.AddSourceFilterForMoniker
            If CameraFolder.FirstImage() Is Nothing Then
                ppFilter = Nothing
                Return &H80040216
            End If
            ppFilter = New CameraSourceFilter()
            Return 0
        End Function
    End Class

    Friend Class CameraSourceFilter
        Implements IBaseFilter
        Friend ReadOnly CapturePin As New CapturePin()
    End Class

    Public NotInheritable Class DsFindPin
        Private Sub New()
        End Sub

        ''' <summary>The camera filter has one pin, its capture pin (index 0); anything else is Nothing.</summary>
        Public Shared Function ByCategory(vSource As IBaseFilter, PinCategory As Guid, iIndex As Integer) As IPin
            Dim cam = TryCast(vSource, CameraSourceFilter)
            If cam Is Nothing OrElse PinCategory <> DirectShowLib.PinCategory.Capture OrElse iIndex <> 0 Then Return Nothing
            Return cam.CapturePin
        End Function
    End Class

    Friend Class CapturePin
        Implements IPin

        Public Function EnumMediaTypes(ByRef ppEnum As IEnumMediaTypes) As Integer Implements IPin.EnumMediaTypes
            Dim size = CameraFolder.FrameSize()
            ppEnum = New MediaTypeEnumerator(If(size.IsEmpty, New Size() {}, {size}))
            Return 0
        End Function
    End Class

    ''' <summary>Hands out one media type per frame size, then S_FALSE with the slots set to Nothing.</summary>
    Friend Class MediaTypeEnumerator
        Implements IEnumMediaTypes
        Private ReadOnly _sizes As Size()
        Private _next As Integer

        Friend Sub New(sizes As Size())
            _sizes = sizes
        End Sub

        Public Function [Next](cMediaTypes As Integer, ppMediaTypes As AMMediaType(), pcFetched As IntPtr) As Integer Implements IEnumMediaTypes.Next
            Dim fetched = 0
            For i = 0 To cMediaTypes - 1
                If _next < _sizes.Length Then
                    ppMediaTypes(i) = AMMediaType.ForVideo(_sizes(_next), 24)
                    _next += 1
                    fetched += 1
                Else
                    ppMediaTypes(i) = Nothing
                End If
            Next
            If pcFetched <> IntPtr.Zero Then Marshal.WriteInt32(pcFetched, fetched)
            Return If(fetched = cMediaTypes, 0, 1)
        End Function
    End Class

    Public Class AMMediaType
        ''' <summary>Unmanaged VIDEOINFOHEADER block describing the format.</summary>
        Public formatPtr As IntPtr

        Friend Shared Function ForVideo(size As Size, bitCount As Short) As AMMediaType
            Dim vih As New VideoInfoHeader()
            vih.BmiHeader.Size = Marshal.SizeOf(GetType(BitmapInfoHeader))
            vih.BmiHeader.Width = size.Width
            vih.BmiHeader.Height = size.Height
            vih.BmiHeader.Planes = 1
            vih.BmiHeader.BitCount = bitCount
            vih.BmiHeader.ImageSize = size.Width * size.Height * bitCount \ 8
            Dim mt As New AMMediaType()
            mt.formatPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(GetType(VideoInfoHeader)))
            Marshal.StructureToPtr(vih, mt.formatPtr, False)
            Return mt
        End Function
    End Class

    ''' <summary>VIDEOINFOHEADER layout: source and target rectangles, bit rates, frame time, bitmap header.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Class VideoInfoHeader
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Friend Rectangles As Integer() = New Integer(7) {}
        Friend BitRate As Integer
        Friend BitErrorRate As Integer
        Friend AvgTimePerFrame As Long
        Public BmiHeader As BitmapInfoHeader
    End Class

    ''' <summary>BITMAPINFOHEADER layout (40 bytes).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure BitmapInfoHeader
        Public Size As Integer
        Public Width As Integer
        Public Height As Integer
        Friend Planes As Short
        Public BitCount As Short
        Friend Compression As Integer
        Friend ImageSize As Integer
        Friend XPelsPerMeter As Integer
        Friend YPelsPerMeter As Integer
        Friend ClrUsed As Integer
        Friend ClrImportant As Integer
    End Structure

End Namespace
