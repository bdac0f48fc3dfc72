' Stand-in for Emgu CV 2.x (Emgu.CV.CvEnum): the enumeration values TorreRio passes.
Namespace Emgu.CV.CvEnum

    ''' <summary>Font faces for Image.Draw(text, ...). The stand-in draws both with a serif system font.</summary>
    Public Enum FONT
        CV_FONT_HERSHEY_COMPLEX = 3
        CV_FONT_HERSHEY_TRIPLEX = 4
    End Enum

    ''' <summary>Interpolation for Image.Resize.</summary>
    Public Enum INTER
        CV_INTER_CUBIC = 2
    End Enum

    ''' <summary>Capture properties set through Capture.SetCaptureProperty.</summary>
    Public Enum CAP_PROP
        CV_CAP_PROP_FRAME_WIDTH = 3
        CV_CAP_PROP_FRAME_HEIGHT = 4
    End Enum

    ''' <summary>Detection flags; the stand-in takes DO_CANNY_PRUNING as a hint only.</summary>
    <Flags>
    Public Enum HAAR_DETECTION_TYPE
        DO_CANNY_PRUNING = 1
    End Enum

End Namespace
