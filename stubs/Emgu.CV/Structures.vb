' Stand-in for Emgu CV 2.x (Emgu.CV.Structure): the colour, font, detection and termination structures TorreRio uses.
Imports System.Drawing

Namespace Emgu.CV.[Structure]

    ''' <summary>A blue-green-red colour, each channel 0..255.</summary>
    Public Structure Bgr
        Friend B As Double, G As Double, R As Double

        Public Sub New(color As Color)
            B = color.B : G = color.G : R = color.R
        End Sub

        Friend Sub New(blue As Double, green As Double, red As Double)
            B = blue : G = green : R = red
        End Sub
    End Structure

    ''' <summary>A grey level, 0..255.</summary>
    Public Structure Gray
        Public Property Intensity As Double

        Friend Sub New(value As Double)
            Intensity = value
        End Sub
    End Structure

    ''' <summary>Text style for Image.Draw(text, ...): face and horizontal/vertical scale.</summary>
    Public Structure MCvFont
        Friend FontType As CvEnum.FONT, HScale As Double, VScale As Double

        Public Sub New(fontType As CvEnum.FONT, hscale As Double, vscale As Double)
            Me.FontType = fontType : Me.HScale = hscale : Me.VScale = vscale
        End Sub
    End Structure

    ''' <summary>One detected object (a group of neighbouring Haar hits).</summary>
    Public Structure MCvAvgComp
        Public rect As Rectangle
    End Structure

    ''' <summary>Termination criteria for EigenObjectRecognizer: most eigenvectors kept (0 = all) and accuracy.</summary>
    Public Structure MCvTermCriteria
        Friend MaxIter As Integer, Epsilon As Double

        Public Sub New(maxIteration As Integer, epsilon As Double)
            MaxIter = maxIteration : Me.Epsilon = epsilon
        End Sub
    End Structure

End Namespace
