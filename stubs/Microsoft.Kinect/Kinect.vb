' Stand-in for Microsoft.Kinect 1.x (Kinect for Windows SDK v1): the sensor, depth stream and depth
' frame members TorreRio calls. A plain depth-sensor model: this machine has no Kinect, so
' KinectSensor.KinectSensors is empty. A sensor object behaves as a device would: Start/Stop set
' IsRunning, the tilt motor holds ElevationAngle within ±27°, and a running sensor with the depth
' stream enabled delivers one 640×480 depth frame per 1/30 s from OpenNextFrame; with no scene in
' front of it every pixel reads 0 (unknown depth).
Imports System.Collections.ObjectModel
Imports System.Threading

Namespace Microsoft.Kinect

    Public Enum KinectStatus
        Undefined = 0
        Connected = 2
        Initializing = 3
    End Enum

    Public Enum DepthImageFormat
        Undefined = 0
        Resolution640x480Fps30 = 1
    End Enum

    Public Enum DepthRange
        [Default] = 0
    End Enum

    Public Class KinectSensorCollection
        Inherits ReadOnlyCollection(Of KinectSensor)
        Friend Sub New(sensors As IList(Of KinectSensor))
            MyBase.New(sensors)
        End Sub
    End Class

    Public Class KinectSensor
        ''' <summary>The sensors attached to this machine: none.</summary>
        Public Shared ReadOnly Property KinectSensors As New KinectSensorCollection(New List(Of KinectSensor)())

        Private _elevation As Integer
        Private _running As Boolean

        Friend Sub New()
            DepthStream = New DepthImageStream(Me)
        End Sub

        Public ReadOnly Property Status As KinectStatus = KinectStatus.Connected
        Public Property ForceInfraredEmitterOff As Boolean
        Public ReadOnly Property ColorStream As New ColorImageStream()
        Public ReadOnly Property SkeletonStream As New SkeletonStream()
        Public ReadOnly Property DepthStream As DepthImageStream

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _running
            End Get
        End Property

        ''' <summary>Tilt of the sensor in degrees; the motor stops at ±27.</summary>
        Public Property ElevationAngle As Integer
            Get
                Return _elevation
            End Get
            Set(value As Integer)
                _elevation = Math.Max(-27, Math.Min(27, value))
            End Set
        End Property

        Public Sub Start()
            _running = True
        End Sub

        Public Sub [Stop]()
            _running = False
        End Sub
    End Class

    ''' <summary>Never enabled here, so Disable leaves it as it is.</summary>
    Public Class ColorImageStream
        Public Sub Disable()
        End Sub
    End Class

    ''' <summary>Never enabled here, so Disable leaves it as it is.</summary>
    Public Class SkeletonStream
        Public Sub Disable()
        End Sub
    End Class

    Public Class DepthImageStream
        Friend Const Width As Integer = 640
        Friend Const Height As Integer = 480
        Private Const FrameIntervalMs As Integer = 33
        Private ReadOnly _sensor As KinectSensor
        Private _enabled As Boolean
        Private _lastFrame As DateTime = DateTime.MinValue

        Friend Sub New(sensor As KinectSensor)
            _sensor = sensor
        End Sub

        Public Property Range As DepthRange

        Public Sub Enable(format As DepthImageFormat)
            _enabled = (format = DepthImageFormat.Resolution640x480Fps30)
        End Sub

        ''' <summary>The next frame, waiting up to millisecondsWait for it; Nothing when none comes
        ''' (sensor stopped, stream disabled, or the wait is shorter than the frame interval).</summary>
        Public Function OpenNextFrame(millisecondsWait As Integer) As DepthImageFrame
            If Not (_enabled AndAlso _sensor.IsRunning) Then
                Thread.Sleep(Math.Max(0, millisecondsWait))
                Return Nothing
            End If
            Dim due = _lastFrame.AddMilliseconds(FrameIntervalMs)
            Dim wait = CInt(Math.Max(0, (due - DateTime.UtcNow).TotalMilliseconds))
            If wait > millisecondsWait Then
                Thread.Sleep(Math.Max(0, millisecondsWait))
                Return Nothing
            End If
            Thread.Sleep(wait)
            _lastFrame = DateTime.UtcNow
            Return New DepthImageFrame(New DepthImagePixel(Width * Height - 1) {})
        End Function
    End Class

    Public Class DepthImageFrame
        Implements IDisposable
        Private _pixels As DepthImagePixel()

        Friend Sub New(pixels As DepthImagePixel())
            _pixels = pixels
        End Sub

        ''' <summary>Copies the frame's 640×480 pixels, row by row, into pixelData.</summary>
        Public Sub CopyDepthImagePixelDataTo(pixelData As DepthImagePixel())
            If _pixels Is Nothing Then Throw New ObjectDisposedException(NameOf(DepthImageFrame))
            If pixelData Is Nothing OrElse pixelData.Length < _pixels.Length Then Throw New ArgumentException("pixelData must hold 640×480 pixels.", NameOf(pixelData))
            Array.Copy(_pixels, pixelData, _pixels.Length)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _pixels = Nothing
        End Sub
    End Class

    Public Structure DepthImagePixel
        ''' <summary>Distance in millimetres; 0 = unknown.</summary>
        Public Depth As Short
    End Structure

End Namespace
