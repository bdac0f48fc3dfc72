' Connects to a Vector robot through the Anki Vector SDK, then requests behavior control from it.
' ftnControlVector uses the avrVector instance that ftnConnectVector stores, so the connect call
' must come first. Both functions overwrite the shared strStatusDriving text as they go. On an
' exception they log it with the elapsed time to the debug form and return False.
Imports Anki
Imports Anki.Vector
Imports Anki.Vector.Streaming
Imports Anki.Vector.ExternalInterface
Imports Color = Emgu.CV.Structure.Bgr
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports System.Drawing
Imports Emgu.CV.CvEnum
Imports Microsoft.Azure.CognitiveServices.Vision.ComputerVision
Imports Microsoft.Azure.CognitiveServices.Vision.ComputerVision.Models
Imports Microsoft.Azure.CognitiveServices
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Runtime.InteropServices


Partial Public Module modIF_Vector

    Public Async Function ftnControlVector() As Task(Of Boolean)

        Try
            strStatusDriving = "Requesting Control "
            ' The result is read from HasControl after this await, so a request that completes
            ' without granting control still returns False.
            Await avrVector.Control.RequestControl(ControlPriority.Default, 3000).ConfigureAwait(False)
            If avrVector.Control.HasControl Then
                strStatusDriving = "Vector Controlled "
            Else
                strStatusDriving = "Vector not controlled "
            End If
            Return avrVector.Control.HasControl
        Catch ex As Exception
            strStatusDriving = "Vector Failed Control"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnControlVector : " & " " & ex.ToString())
            Return False
        End Try
    End Function
    Public Async Function ftnConnectVector() As Task(Of Boolean)
        Dim config As IRobotConfiguration
        Dim blnFlgTCP = False
        Try

            strStatusDriving = "Connecting to Vector "
            If blnFlgTCP And frmTorreRioTop.frmMain.mnuIPAddress.Checked Then
                avrVector = Await Robot.NewConnection(config, 5000).ConfigureAwait(False)

            ElseIf strSerialNumber = "xxx" Then
                ' When strSerialNumber holds the literal "xxx", the overload without a serial
                ' number is used; any other value is passed on to the SDK.
                avrVector = Await Robot.NewConnection(3000).ConfigureAwait(False)
            Else
                avrVector = Await Robot.NewConnection(strSerialNumber, 3000).ConfigureAwait(False)
            End If
            ' If the connection call returns but the robot is not connected, this yields False
            ' without raising an exception.
            If avrVector.IsConnected Then
                strStatusDriving = "Vector connected 1"

            Else
                strStatusDriving = "Vector not connected 1 "
            End If
                Return avrVector.IsConnected
        Catch ex As Exception
            strStatusDriving = "Vector Failed To Connect 1"
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in " & "ftnConnectVector : " & " " & ex.ToString())
            Return False
        End Try
    End Function
End Module
