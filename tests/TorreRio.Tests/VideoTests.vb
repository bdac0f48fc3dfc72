Imports System.Text

''' <summary>
''' The camera, face, speech and Azure jobs (jobs 41, 49-52, 54), as a user runs them: the program in a
''' process of its own (its working folder is its own folder), the Vector stand-in connected (frames are
''' processed only with a robot connected), camera frames from ./Camera, Azure vision at the VisionServer
''' stand-in, commands over API #1. One program for the whole class; each test shows its own frame.
''' </summary>
Public Class VideoTests
    Implements IClassFixture(Of VideoProgram)

    Private ReadOnly vp As VideoProgram

    Public Sub New(vpProgram As VideoProgram)
        vp = vpProgram
    End Sub

    <Fact>
    Public Sub Photo_SavesAPhotoInPhotos()
        vp.subSetFrame(VideoProgram.bmpFace())
        Dim intBefore As Integer = vp.ftnFiles("Photos", "Photo_*.bmp").Length
        Assert.Equal("", vp.ftnApi("photo"))
        Assert.True(VideoProgram.ftnWaitFor(Function() vp.ftnFiles("Photos", "Photo_*.bmp").Length = intBefore + 1))
    End Sub

    ''' <summary>Guard mode: a change of the picture's brightness takes a guard photo.</summary>
    <Fact>
    Public Sub GuardMode_BrightnessChangeTakesAGuardPhoto()
        vp.subSetFrame(VideoProgram.bmpShapes())
        vp.ftnApi("guard mode on")
        Try
            vp.subSetFrame(VideoProgram.bmpFace())
            Assert.True(VideoProgram.ftnWaitFor(Function() vp.ftnFiles("Guard", "Photo_*.bmp").Length > 0))
        Finally
            vp.ftnApi("guard mode off")
        End Try
    End Sub

    ''' <summary>"my name is" and "remember me" (run by the fixture, which needs the training) record 10 faces.</summary>
    <Fact>
    Public Sub MyNameIsRememberMe_RecordTenFacesUnderTheName()
        Assert.Equal(10, vp.ftnFiles("TrainedFaces", "face_lionel_*.jpg").Length)
        Dim xdLabels = XDocument.Load(Path.Combine(vp.strWork, "TrainedFaces", "TrainedLabels.xml"))
        Assert.Equal(Enumerable.Repeat("lionel", 10), xdLabels.Root.Elements("FACE").Select(Function(x) x.Element("NAME").Value))
    End Sub

    <Fact>
    Public Sub WhoAmI_NamesTheTrainedFaceInAnotherFrame_NoFaceSeesNoOne()
        vp.subSetFrame(VideoProgram.bmpOtherFace())
        Assert.Equal("lionel", vp.ftnApi("who am i"))
        ' No face: the program says it sees no one and answers the name it holds for no face.
        vp.subSetFrame(VideoProgram.bmpShapes())
        Assert.Equal("unidentified", vp.ftnApi("who am i"))
        Assert.Matches("ftnWhoAmI: I see no one unidentified, 0, 0", vp.ftnLog())
    End Sub

    ''' <summary>With Vector connected, the robot says the text (the program logs it).</summary>
    <Fact>
    Public Sub Speak_VectorSaysTheText()
        Assert.Equal("", vp.ftnApi("speak the speaker knows my " & UiThread.strTestPassword & " plan"))
        Assert.Matches("ftnVectorSpeak :\s+the speaker knows my " & UiThread.strTestPassword & " plan", vp.ftnLog())
    End Sub

    <Fact>
    Public Sub DescribeScene_CaptionOfTheFrame()
        vp.subSetFrame(VideoProgram.bmpShapes())
        Dim strReply As String = vp.ftnApi("describe scene")
        Assert.Contains("a person", strReply)
        Assert.Contains("a red object", strReply)
    End Sub

    <Fact>
    Public Sub DetectObjects_ListsObjectsWithTheirBoxes()
        vp.subSetFrame(VideoProgram.bmpShapes())
        Dim strReply As String = vp.ftnApi("detect objects")
        Assert.Matches("0\.\d+ person \d+ \d+ \d+ \d+", strReply)
        Assert.Matches("0\.\d+ red object \d+ \d+ \d+ \d+", strReply)
    End Sub

    ''' <summary>The objects seen are spoken (by Vector here), after the reply.</summary>
    <Fact>
    Public Sub IdentifyObjects_SpeaksTheObjectsSeen()
        vp.subSetFrame(VideoProgram.bmpShapes())
        Assert.Equal("", vp.ftnApi("identify objects"))
        Assert.True(VideoProgram.ftnWaitFor(Function() vp.ftnLog().Contains("ftnVectorSpeak :   I see a red object")))
    End Sub

    <Fact>
    Public Sub DescribeMe_DescribesTheFace()
        vp.subSetFrame(VideoProgram.bmpFace())
        Assert.Matches("^(Male|Female) \d+ ", vp.ftnApi("describe me"))
        ' No face: nothing to describe, and no failure.
        vp.subSetFrame(VideoProgram.bmpShapes())
        Assert.Equal("", vp.ftnApi("describe me"))
        Assert.DoesNotContain("EXCEPTION in ftnDescribeMe", vp.ftnLog())
    End Sub

    <Fact>
    Public Sub Find_PersonFoundWithWhere_BallNotFound()
        vp.subSetFrame(VideoProgram.bmpShapes())
        ' where: the box of the skin-coloured block drawn at 100, 60, 80 x 220 (the stand-in works on a 4-pixel grid of a JPEG)
        Dim intBox() As Integer = vp.ftnApi("find person").Split(","c).Select(Function(s) CInt(s)).ToArray()
        For i = 0 To 3
            Assert.InRange(intBox(i), {100, 60, 80, 220}(i) - 8, {100, 60, 80, 220}(i) + 8)
        Next
        Assert.Equal("ball not found", vp.ftnApi("find ball"))
    End Sub

End Class

''' <summary>
''' Azure face (job 52): the video window opens with face recognition on (as shipped) and gives Azure the
''' faces trained before (four a person); Azure then answers who am i. A program of its own.
''' </summary>
Public Class AzureFaceTests
    Implements IClassFixture(Of VideoProgram)

    Private ReadOnly vp As VideoProgram

    Public Sub New(vpProgram As VideoProgram)
        vp = vpProgram
    End Sub

    <Fact>
    Public Sub AzureFace_TrainedAtVideoStartAnotherDay_ThenIdentifiesThePerson()
        ' A second person: the faces kept, mirrored, under another name (one person a name, four faces each).
        For Each strFace In vp.ftnFiles("TrainedFaces", "face_lionel_*.jpg")
            Using bmpFace As New Bitmap(strFace)
                bmpFace.RotateFlip(RotateFlipType.RotateNoneFlipX)
                bmpFace.Save(strFace.Replace("lionel", "bob"), Imaging.ImageFormat.Jpeg)
            End Using
        Next
        vp.subRestart()
        vp.subSetFrame(VideoProgram.bmpOtherFace())
        vp.ftnApi("who am i")              ' opens the video window
        Assert.True(VideoProgram.ftnWaitFor(Function() vp.ftnLog().Contains("subAzureFaceLoad  : Loaded = 8"), 30000))
        Assert.Equal("lionel", vp.ftnApi("who am i"))
        Assert.Contains("Identified as  lionel", vp.ftnLog())
        ' No face: Azure is asked about none, and the program answers its own "unidentified".
        vp.subSetFrame(VideoProgram.bmpShapes())
        Assert.Equal("unidentified", vp.ftnApi("who am i"))
    End Sub

End Class

''' <summary>The program and the VisionServer stand-in, started once for VideoTests; trained on the face.</summary>
Public Class VideoProgram
    Implements IDisposable

    Private Const strPhoto As String = "/usr/share/doc/opencv-doc/examples/data/messi5.jpg"
    Public ReadOnly strWork As String
    Private ReadOnly intPort As Integer
    Private ReadOnly sbOut As New StringBuilder
    Private prcProgram As Process
    Private ReadOnly prcVision As Process

    Public Sub New()
        Dim intVisionPort As Integer = ftnFreePort()
        prcVision = ftnStartVisionServer(intVisionPort)
        strWork = ftnMakeFolder("Video", Sub(xeSettings)
                                             xeSettings.Element("xml_boolVectorSelected").Value = "true"
                                             xeSettings.Element("xml_boolSimulatedMovement").Value = "false"
                                             xeSettings.Element("xml_sngDockTriggerBot").Value = "3.6"
                                             xeSettings.Element("xml_mnuboolEnableAzure").Value = "true"
                                             xeSettings.Element("xml_strVisionEndPoint").Value = "http://127.0.0.1:" & intVisionPort & "/"
                                             xeSettings.Element("xml_strVisionSubscriptionKey").Value = "key"
                                             xeSettings.Element("xml_strFaceEndPoint").Value = "http://127.0.0.1:" & ftnFreePort() & "/"
                                             xeSettings.Element("xml_strFaceSubscriptionKey").Value = "key"
                                         End Sub, intPort)
        subSetFrame(bmpFace())
        prcProgram = ftnStart(strWork, sbOut)
        ' Trains the face as a user does; "remember me" also opens the video window. Sent at once after the
        ' start, the window shows but no frame is ever processed (not settled; see the report): a user waits.
        ftnApi("my name is lionel")
        Threading.Thread.Sleep(3000)
        ftnApi("remember me")
        Assert.True(ftnWaitFor(Function() ftnFiles("TrainedFaces", "face_lionel_*.jpg").Length = 10, 30000))
    End Sub

    ''' <summary>Another day: the program ended and started again in its folder (one instance at a time).</summary>
    Sub subRestart()
        prcProgram.Kill()
        prcProgram.WaitForExit()
        For Each strLog In Directory.GetFiles(strWork, "TorreRio_Log_*.txt") : File.Delete(strLog) : Next
        prcProgram = ftnStart(strWork, sbOut)
    End Sub

    ''' <summary>A command with the password; the reply without its "OK >" end.</summary>
    Function ftnApi(strCommand As String) As String
        Return ftnSendLines(intPort, UiThread.strTestPassword & " " & strCommand).Replace(vbCrLf & "OK >" & vbCrLf, "").Trim()
    End Function

    Function ftnFiles(strFolder As String, strPattern As String) As String()
        Dim strDir As String = Path.Combine(strWork, strFolder)
        Return If(Directory.Exists(strDir), Directory.GetFiles(strDir, strPattern), {})
    End Function

    Function ftnLog() As String
        Using fsLog As New FileStream(Directory.GetFiles(strWork, "TorreRio_Log_*.txt").First(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
              srLog As New StreamReader(fsLog)
            Return srLog.ReadToEnd()
        End Using
    End Function

    Shared Function ftnWaitFor(fnCondition As Func(Of Boolean), Optional intMs As Integer = 10000) As Boolean
        Dim dtEnd As DateTime = Now.AddMilliseconds(intMs)
        Do Until fnCondition()
            If Now > dtEnd Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>Shows this frame alone in the camera folder (written aside, then renamed in), and waits for it to be seen.</summary>
    Sub subSetFrame(bmpFrame As Bitmap)
        Dim strCamera As String = Path.Combine(strWork, "Camera")
        Directory.CreateDirectory(strCamera)
        Dim strTemp As String = Path.Combine(strCamera, "frame.tmp")
        bmpFrame.Save(strTemp, Imaging.ImageFormat.Png)
        For Each strFile In Directory.GetFiles(strCamera, "*.png") : File.Delete(strFile) : Next
        File.Move(strTemp, Path.Combine(strCamera, "frame" & Guid.NewGuid().ToString("N") & ".png"))
        ' A frame with face detection takes about a second here: the next two are of this picture.
        Threading.Thread.Sleep(2000)
    End Sub

    ''' <summary>The photo: one face.</summary>
    Shared Function bmpFace() As Bitmap
        Return New Bitmap(strPhoto)
    End Function

    ''' <summary>Another frame of the same face: cropped around it and enlarged by half.</summary>
    Shared Function bmpOtherFace() As Bitmap
        Dim bmp As New Bitmap(450, 330)
        Using g = Graphics.FromImage(bmp), bmpSource = bmpFace()
            g.DrawImage(bmpSource, New Rectangle(0, 0, 450, 330), New Rectangle(130, 20, 300, 220), GraphicsUnit.Pixel)
        End Using
        Return bmp
    End Function

    ''' <summary>No face: a tall skin-coloured block (a "person" to the vision stand-in) and a red disc on white.</summary>
    Shared Function bmpShapes() As Bitmap
        Dim bmp As New Bitmap(640, 360)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.FillRectangle(New SolidBrush(Color.FromArgb(200, 140, 110)), 100, 60, 80, 220)
            g.FillEllipse(Brushes.Red, 380, 140, 100, 100)
        End Using
        Return bmp
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each prc In {prcProgram, prcVision}
            If prc IsNot Nothing AndAlso Not prc.HasExited Then prc.Kill()
        Next
    End Sub
End Class
