Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Emgu.CV.CvEnum
Imports Microsoft.Azure.CognitiveServices.Vision.Face

Imports System.IO
Imports System.Xml
Imports System.Threading

Public Module modFaceRecognition
    '
    ' PURPOSE:  Functions and subs related to recognizing faces
    ' REFERENCE:  n/a
    '
    ' CHANGE LOG
    ' Version      Date            Note
    ' 0.0          Dec 31, 2017       Original Code

    ' ************ 
    '   CLASS LEVEL VARIABLES
    ' ************ 
    Private Image_Encoder_JPG As System.Drawing.Imaging.ImageCodecInfo
    Private termCrit As MCvTermCriteria
    Private eigenFaceRecognizer As EigenObjectRecognizer
    Public intNumberOfImagesToRecord As Integer  ' tracker to keep track on how many pictures we want to record


    Private resultImages As New List(Of Image(Of Gray, Byte))
    Private imageResult As Image(Of Gray, Byte)
    Private intResultsListPos As Integer = 0

    Private ImagestoWrite As New List(Of Image(Of Gray, Byte))
    Private ENC_Parameters As New System.Drawing.Imaging.EncoderParameters(1)
    Private ENC As New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100)

    Private xmlDocumnt As XmlDocument = New XmlDocument
    Private imgTrainingList As New List(Of Image(Of Gray, Byte))
    Private strNamesList As New List(Of String)
    Private Face As New HaarCascade("haarcascade_frontalface_alt2.xml")
    Private emcuFont As MCvFont = New MCvFont(Emgu.CV.CvEnum.FONT.CV_FONT_HERSHEY_COMPLEX, 0.5, 0.5)

    '
    ' FRAME RATE SETTINGS
    '
    Private timeAzureRecognition As Date = Now
    ''' <summary>
    ''' Set for one ftnFaceRecognition call, including its Azure await, so overlapping frames are
    ''' dropped. Every exit path must clear it.
    ''' </summary>
    Private boolFaceRecognitionBusy As Boolean = False

    Private strNameLastRecognized(3) As String
    Private timeLastRecognized As Date = Now
    Private timeLastGreeted As Date = Now
    Private strNameLastGreeted(3) As String
    Private timePreviousRecord As Date = Now

    Private boolLookAtMeBusy As Boolean = False

    ''' <summary>
    ''' Returns True when at least one training image was loaded and the recognizer was built. It
    ''' returns False on an empty folder or any exception.
    ''' </summary>
    Public Function ftnLoadFaceRecognitionTrainingData_OCV() As Boolean
        '
        ' PURPOSE:  Loads face images
        ' Also trains EmguV
        ' 
        ' INPUT PARAMETERS:  ImgTrainingList() - data to training (actual pictures)
        '                    strNamesList() - data to training (name of person in picture)
        ' OUTPUT PARAMETERS: True - lets caller know training was successful
        '                    boolTrained_OCV
        ' 
        ' CALLED BY: subRunVideo

        Dim strName As String = ""
        Dim intFacesLoaded As Integer
        Dim fileName As FileInfo

        Try
            ' ********************************
            '  Initialize
            ' *********************************
            '
            ftnLoadFaceRecognitionTrainingData_OCV = False
            termCrit = New MCvTermCriteria(Nothing, 0.001)
            strName = ""

            strNamesList.Clear()
            imgTrainingList.Clear()

            ' The labels file is rebuilt from the jpg files on every load. Deleting it first keeps
            ' entries from doubling. The first ftnSaveTrainingXml call in the loop recreates it.
            If File.Exists(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml") Then
                My.Computer.FileSystem.DeleteFile(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
            End If

            ' Loop through our folders.
            If Not Directory.Exists(Application.StartupPath & "/TrainedFaces/") Then
                Directory.CreateDirectory(Application.StartupPath & "/TrainedFaces/")
            End If

            ' We will store the name of each image as a name.
            ' This is used when we recognize a face.
            Dim Dir As DirectoryInfo = New DirectoryInfo(Application.StartupPath & "\TrainedFaces")    ' Specify Camera Path
            ' Only look for *.jpg files
            Dim Files As FileInfo() = Dir.GetFiles("*.jpg")         ' GetFiles Method--

            '  Load Training Data
            For Each fileName In Files
                imgTrainingList.Add(New Image(Of Gray, Byte)(Application.StartupPath & "\TrainedFaces\" & fileName.Name))
                strName = fileName.Name
                strName = Replace(strName, ".jpg", "")
                strName = Mid(strName, InStr(strName, "_") + 1)
                ' Example of the name parsing: "face_Sam_42.jpg" becomes "face_Sam_42", then
                ' "Sam_42" after the first underscore, then "Sam". A file with no second
                ' underscore gives an empty name, because Math.Max turns the -1 length into 0.
                strName = Left(strName, Math.Max(InStr(strName, "_") - 1, 0))
                strNamesList.Add(strName)

                ' '  Write Training Data to TrainedLabels.xml
                ftnSaveTrainingXml(fileName.Name, strName)
                intFacesLoaded += 1
            Next fileName
            ftnLoadFaceRecognitionTrainingData_OCV = intFacesLoaded >= 10

            If imgTrainingList.ToArray.Length <> 0 Then
                '   Train our face recognization
                eigenFaceRecognizer = New EigenObjectRecognizer(imgTrainingList.ToArray, strNamesList.ToArray, 5000, termCrit)
                frmDebug.subWriteLogs(" ftnLoadFaceRecognitionTrainingData_OCV :  Loaded")
                ftnLoadFaceRecognitionTrainingData_OCV = True
            Else
                frmDebug.subWriteLogs(" ftnLoadFaceRecognitionTrainingData_OCV :  Failed")
                ftnLoadFaceRecognitionTrainingData_OCV = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnLoadFaceRecognitionTrainingData_OCV :  " & ex.ToString)
            ftnLoadFaceRecognitionTrainingData_OCV = False
            Exit Function
        End Try

    End Function

    Public Sub subFaceRecognitionPostProcess(ByRef imgCurrentFrame As Image(Of Bgr, Byte), ByRef tvcFaceRecognized As modPublicDeclarations.typeVisualClassifier)
        '
        ' PURPOSE:  Handle everthing to respond to finding a face

        If boolEnableFaceRecognition And ((boolEnableAzure And boolTrained_Azure) Or (Not boolEnableAzure And boolTrained_OCV) Or ftnElapsedTimeS() > 100) Then
            ' "unidentified" is compared without case. An empty string is what the eigen
            ' recognizer returns for no match.
            If LCase(tvcFaceRecognized.strName) = "unidentified" Or tvcFaceRecognized.strName = "" Then
                subUnidentified(imgCurrentFrame)
                strVideoMessageBar = ""
            Else
                strVideoMessageBar = "I saw " & tvcFaceRecognized.strName
                subRecordLastRecognized(tvcFaceRecognized.strName)
                ' Only Azure results lead to a spoken greeting. Local matches are logged and shown
                ' but not greeted.
                If boolEnableAzure And boolTrained_Azure Then
                    subGreet(tvcFaceRecognized.strName)
                End If
            End If
        End If

    End Sub
    Public Function ftnFaceRecognitionOpenCV(ByRef imgCurrentFrame As Image(Of Bgr, Byte)) As modPublicDeclarations.typeVisualClassifier
        '
        ' PURPOSE:  identify faces
        ' REFERENCE:  ??
        '
        ' CHANGE LOG
        ' Version      Date            Note
        ' 0.0          Dec 31, 2017       Original Code
        '
        ' INPUT PARAMETERS:   imgCurrentFrame
        ' OUTPUT PARAMETERS:  tvcFaceRecognized 

        Dim tvcFaceRecognized As modPublicDeclarations.typeVisualClassifier
        Dim avgFaceArray() As MCvAvgComp

        With tvcFaceRecognized.rect
            .Width = 0
            .Height = 0
            .X = 0
            .Y = 0
        End With

        tvcFaceRecognized.strName = "unidentified"
        Try
            Dim GrayFrame As Image(Of Gray, Byte) = imgCurrentFrame.Convert(Of Gray, Byte)  '  make a grayscale version
            avgFaceArray = ftnFindFaces(GrayFrame)                                    '  Find faces in grayscale version

            '
            ' PROCESS WHAT WE FOUND
            '
            If avgFaceArray IsNot Nothing Then                                                   ' If you have faces, see who you found

                For Each faceFound As MCvAvgComp In avgFaceArray
                    '
                    ' Let's make a grayscale face for later comparison
                    '
                    imageResult = imgCurrentFrame.Copy(faceFound.rect).Convert(Of [Gray], Byte).Resize(100, 100, CvEnum.INTER.CV_INTER_CUBIC)
                    imageResult._EqualizeHist()


                    ' In guard mode every face seen is saved as training data under strPersonName.
                    ' ftnSaveTrainingData refuses and speaks a prompt when that name is empty.
                    If boolGuardMode Then
                        intNumberOfImagesToRecord = 1
                    End If

                    If intNumberOfImagesToRecord > 0 Then
                        subRecordFaces(avgFaceArray) ' record the image
                    End If

                    With tvcFaceRecognized
                        .rect.X = faceFound.rect.X + (faceFound.rect.Width / 2)
                        .rect.Y = faceFound.rect.Y + (faceFound.rect.Height / 2)
                        ' The stored rect keeps the detector's top-left corner and size.
                        ' subLookAtMe adds half the width itself to find the centre.
                        .rect = faceFound.rect
                    End With

                    If boolEnableAzure = False Or boolTrained_Azure = False Then
                        If boolTrained_OCV Then
                            tvcFaceRecognized.strName = eigenFaceRecognizer.Recognize(imageResult)
                        End If
                        Exit For
                    End If

                    ' With Azure active, the name shown is the last published Azure answer. The
                    ' fresh Azure call is made afterwards in ftnFaceRecognition.
                    tvcFaceRecognized.strName = tvcFacesRecognized.strName

                    Exit For
                Next faceFound ' cycle through each face
            Else ' did Not find face
                tvcFaceRecognized.strName = "unidentified"
            End If ' did we find a face

        Catch ex As Exception
            frmDebug.subWriteLogs((ftnElapsedTimeS() & " EXCEPTION in ftnFaceRecognitionOpenCV :  " & ex.ToString))
        End Try

        Return tvcFaceRecognized

    End Function
    Public Sub subRecordLastRecognized(ByRef strName As String)
        '
        ' PURPOSE:  Keep track on who we I recognized
        '
        ' CHANGE LOG
        ' Version      Date            Note
        ' 0.0          Jan 27, 2018       Original Code
        '

        If (Now.Subtract(timeLastRecognized).TotalSeconds > 20 And strName <> strNameLastRecognized(0) And strName <> strNameLastRecognized(1) And strName <> strNameLastRecognized(2)) Or Now.Subtract(timeLastRecognized).TotalSeconds > 60 Then
            strNameLastRecognized(2) = strNameLastRecognized(1)
            strNameLastRecognized(1) = strNameLastRecognized(0)
            strNameLastRecognized(0) = strName
            timeLastRecognized = Now
            frmDebug.subWriteLogs((ftnElapsedTimeS() & " I see-" & strName & "-"))
        End If

    End Sub
    Public Sub subGreet(ByRef strName As String)
        '
        ' PURPOSE:  Say hello to person
        ' REFERENCE:  ?
        '
        ' CHANGE LOG
        ' Version      Date            Note
        ' 0.0          Jan 27, 2018       Original Code
        '
        If (Now.Subtract(timeLastGreeted).TotalSeconds > 20 And strName <> strNameLastGreeted(0) And strName <> strNameLastGreeted(1) And strName <> strNameLastGreeted(2)) Or Now.Subtract(timeLastGreeted).TotalSeconds > 600 Then
            strNameLastGreeted(2) = strNameLastGreeted(1)
            strNameLastGreeted(1) = strNameLastGreeted(0)
            strNameLastGreeted(0) = strName
            timeLastGreeted = Now
            subSpeak("play phraseA Hello " & strNameLastGreeted(0))
            frmDebug.subWriteLogs((ftnElapsedTimeS() & " I greeted-" & strName & "-"))
        End If

    End Sub
    Public Sub subUnidentified(ByRef imgCurrentFrame As Image(Of Bgr, Byte))
        '
        ' PURPOSE:  deal with when someone is unrecognized
        '
        ' INPUT PARAMETERS:  imgCurrentFrame
        '
        ' CHANGE LOG
        ' Version      Date            Note
        ' 0.0          Jan 27, 2018       Original Code
        '
        '
        ' Handle unidentified faces here

        Dim boolFileOpen As Boolean
        Dim strFileName As String
        Dim rnd As Random

        ' Pause between seeing unidentified persons so as to not overkill the torrerio
        If Now.Subtract(timeLastRecognized).TotalSeconds > 120 Then
            frmDebug.subWriteLogs((ftnElapsedTimeS() & " I see an unidentified person"))
            timeLastRecognized = Now
            '
            '  Give the picutre a unique file name
            '
            rnd = New Random
            boolFileOpen = True
            strFileName = "face_" & strPersonName & "_" & rnd.Next().ToString & ".jpg"
            If Not Directory.Exists(Application.StartupPath & "/Unidentified/") Then
                Directory.CreateDirectory(Application.StartupPath & "/Unidentified/")
            End If
            While boolFileOpen = True And Not boolShutDown
                If File.Exists(Application.StartupPath & "/Unidentified/" & strFileName) Then
                    ' When the random name is taken, the retry names follow the form
                    ' Unidentified_<number>.jpg, and each retry waits 500 ms.
                    strFileName = "Unidentified_" & rnd.Next().ToString & ".jpg"
                    frmDebug.subWriteLogs(" ftnSaveTrainingData :  " & strFileName)
                    Call subWait_ms(500)
                Else
                    boolFileOpen = False
                End If
            End While

            imgCurrentFrame.ToBitmap().Save(Convert.ToString((Application.StartupPath & "/Unidentified/" & strFileName)), System.Drawing.Imaging.ImageFormat.Jpeg)
        End If
    End Sub
    <Obsolete>
    Public Function ftnFindFaces(ByRef grayframe As Image(Of Gray, Byte)) As MCvAvgComp()

        Dim avgFaceArray() As MCvAvgComp
        '
        '  FInd the faces
        '

        avgFaceArray = grayframe.DetectHaarCascade(Face, 1.3, 4, CvEnum.HAAR_DETECTION_TYPE.DO_CANNY_PRUNING, New Size(20, 20))(0)   ' 20, 20 are good constants here
        ' A pause without DoEvents: this runs inside a frame, and an API command run here waited for that frame.
        Threading.Thread.Sleep(10)

        Return avgFaceArray

    End Function
    Public Sub subRecordFaces(ByRef faces As MCvAvgComp())
        '
        ' PURPOSE: Record actual recond images
        ' REFERENCE:  Emgu.CV samples
        '
        ' CHANGE LOG
        ' Version      Date            Note
        ' 0.0     Dec 2017      Original Code
        '
        ' INPUT PARAMETERS:  Faces - faces recognized
        '                    imageResult - grayscale of latest face
        '                    ImagesList - all the face images
        ' Output parameters:  ImagesList

        Try
            ' At most one crop is saved every 500 ms. Example: asking for 10 images takes at least
            ' 5 s of visible faces.
            If faces.Length > 0 And Now.Subtract(timePreviousRecord).TotalMilliseconds > 500 Then
                resultImages.Clear()
                resultImages.Add(imageResult)
                timePreviousRecord = Now
                If faces.Length > 1 Then
                    Call subSpeak("play phrase click")
                Else
                    Call subSpeak("play phrase prompt")
                End If
                ftnSaveTrainingData(imageResult.ToBitmap)
                ' The counter drops even when the save fails, for example when no name has been
                ' given.
                intNumberOfImagesToRecord -= 1
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subRecordFaces :  " & ex.ToString)
            Exit Sub
        End Try


    End Sub
    Public Function ftnSaveTrainingData(face_data As System.Drawing.Image) As Boolean
        '
        ' PURPOSE:  Save player's face into a file for later training
        '
        ' INPUT PARAMETERS:  face_data - the graphic
        '                    strPersonsName - training subject
        ' OUTPUT PARAMETERS:  file in save directory
        '
        Dim rnd As Random
        Dim boolFileOpen As Boolean
        Dim strFileName As String

        Try
            ' *************************************************
            '  Save player's face as an image file for later training/searching
            ' *************************************************
            If strPersonName <> "" Then
                rnd = New Random
                boolFileOpen = True
                ' Training files must be named face_<name>_<number>.jpg so the loader can recover
                ' the name. A name containing an underscore, such as "A_B", reloads as just "A".
                strFileName = "face_" & strPersonName & "_" & rnd.Next().ToString & ".jpg"
                If Not Directory.Exists(Application.StartupPath & "/TrainedFaces/") Then
                    Directory.CreateDirectory(Application.StartupPath & "/TrainedFaces/")
                End If
                While boolFileOpen = True And Not boolShutDown
                    If File.Exists(Application.StartupPath & "/TrainedFaces/" & strFileName) Then
                        strFileName = "face_" & strPersonName & "_" & rnd.Next().ToString & ".jpg"
                        frmDebug.subWriteLogs(" ftnSaveTrainingData :  " & strFileName)
                        Call subWait_ms(500)
                    Else
                        boolFileOpen = False
                    End If
                End While

                face_data.Save(Convert.ToString((Application.StartupPath & "/TrainedFaces/")) & strFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                frmDebug.subWriteLogs(" ftnSaveTrainingData :  END ")
                ' The image is already on disk when this runs. A failed XML append still leaves
                ' the file, and the next training load picks it up.
                ftnSaveTrainingData = ftnSaveTrainingXml(strFileName, strPersonName)

            Else
                Call subSpeak("play phrase tell me the name first")
                Return False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnSaveTrainingData :  " & ex.ToString)
            Return False
        End Try

    End Function
    '
    ' PURPOSE:  Functions and subs related to face training
    ' REFERENCE:  Emgu samples
    '
    ' CHANGE LOG
    ' Version      Date            Note
    ' 0.0          Dec 30, 2017       Original Code
    '
    Public Function ftnSaveTrainingXml(strFileName As String, strPersonName As String) As Boolean
        '
        ' PURPOSE:  Save the training data in TrainedFaces/TrainedLabels.xml
        '                          
        ' INPUT PARAMETERS:  strFileName - name of the picture file (xxx.jpg)
        '                    strPersonName - name of the person
        '
        Try
            If File.Exists(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml") Then

                Dim boolXmlLoaded As Boolean = True

                ' Loading is retried every 10 ms with a new document until it succeeds or
                ' shutdown begins. A malformed file is not retried and the call returns False.
                While boolXmlLoaded = True And Not boolShutDown
                    Try
                        xmlDocumnt.Load(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
                        boolXmlLoaded = False
                    Catch ex As XmlException
                        xmlDocumnt = New XmlDocument
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnSaveTrainingXml :  " & ex.ToString)
                        Return False
                    Catch ex As Exception
                        xmlDocumnt = Nothing
                        xmlDocumnt = New XmlDocument
                        Thread.Sleep(10)
                    End Try
                End While

                Dim nodes As XmlElement = xmlDocumnt.DocumentElement
                Dim NewFace As XmlElement = xmlDocumnt.CreateElement("FACE")
                Dim newName As XmlElement = xmlDocumnt.CreateElement("NAME")
                Dim newFile As XmlElement = xmlDocumnt.CreateElement("FILE")

                newName.InnerText = strPersonName   ' Add name of person in the training set.
                newFile.InnerText = strFileName     ' Add File Name of the person in the traning set.

                '   then add a couple of children(elements) to the child newly added.
                NewFace.AppendChild(newName)
                NewFace.AppendChild(newFile)

                '   and add all that to the parent
                nodes.AppendChild(NewFace)

                '   Don't forget to save the file.   geez...
                xmlDocumnt.Save(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")

            Else
                'Create a new file. We do this because only a few lines of code exist. If file is updated, app needs to quit reload.
                Dim fs As FileStream = File.OpenWrite(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
                Using writer As XmlWriter = XmlWriter.Create(fs)
                    writer.WriteStartDocument()                  '<?xml version="1.0"?>
                    writer.WriteStartElement("Faces_For_Training")  '<Faces_For_Training>

                    writer.WriteStartElement("FACE")            '    <FACE>
                    writer.WriteElementString("NAME", strPersonName)   '        <NAME>Name Of Person</NAME>
                    writer.WriteElementString("FILE", strFileName)     '        <FILE>NameofthePictureFile.jpg</FILE>
                    writer.WriteEndElement()                    '    </FACE>

                    writer.WriteEndElement()                     '</Faces_For_Training>
                    writer.WriteEndDocument()

                    writer.Close()
                    ' XmlWriter.Create over a stream leaves the stream open by default, so fs has
                    ' to be closed separately.
                    fs.Close()
                End Using
            End If

            ftnSaveTrainingXml = True
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnSaveTrainingXml :  " & ex.ToString)
            Return False
        End Try


    End Function

    Public Sub subTrainPhoto()
        '
        ' PURPOSE:  Allow user to add faces to the training set manually uploading photos

        Dim faceImage As Image(Of Bgr, Byte)
        Dim Face As New HaarCascade("haarcascade_frontalface_alt2.xml")

        Try
            With frmTorreRioTop.frmMain.OpenFD
                .Title = "Select a Photo"
                .Filter = "(Image Files)|*.jpg;*.png;*.bmp;*.gif;*.ico|" & "Jpg, | *.jpg|Png, | *.png|Bmp, | *.bmp|Gif, | *.gif|Ico | *.ico"
                If .ShowDialog() <> System.Windows.Forms.DialogResult.Cancel Then
                    frmDebug.subWriteLogs("file " & frmTorreRioTop.frmMain.OpenFD.FileName)
                    faceImage = New Image(Of Bgr, Byte)(frmTorreRioTop.frmMain.OpenFD.FileName)
                    Dim avgFaceArray() As MCvAvgComp
                    Dim GrayFrame As Image(Of Gray, Byte) = faceImage.Convert(Of Gray, Byte)        '  make a grayscale version
                    avgFaceArray = ftnFindFaces(GrayFrame)                                    '  Find faces in grayscale version
                    If Not avgFaceArray Is Nothing Then
                        Dim facesDetected(10) As typeVisualClassifier
                        '
                        '  cycle through faces
                        '
                        For Each faceFound As MCvAvgComp In avgFaceArray

                            '
                            ' Let's make a grayscale face for later comparison
                            '
                            Dim grayFace As Image(Of Gray, Byte) = faceImage.Copy(faceFound.rect).Convert(Of [Gray], Byte).Resize(100, 100, CvEnum.INTER.CV_INTER_CUBIC)
                            grayFace._EqualizeHist()
                            '
                            '  Save face
                            '
                            ftnSaveTrainingData(grayFace.ToBitmap)
                        Next faceFound
                    End If
                End If
            End With

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subTrainPhoto :  " & ex.ToString)
            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' boolLookAtMeBusy rejects a second call while one is running. The saved face, object-detect
    ''' and video flags are restored at the end.
    ''' </summary>
    Public Sub subLookAtMe()
        Dim boolEnableFaceRecognitionSav As Boolean
        Dim boolDetectObjectModeSav As Boolean
        Dim boolEnableVideoSav As Boolean
        Dim timeExpires As DateTime

        Try
            If Not boolLookAtMeBusy Then
                boolLookAtMeBusy = True

                Call subSpeak("play phraseA  'OK'")
                frmDebug.subWriteLogs((ftnElapsedTimeS() & " subLookAtMe :  Start "))
                boolEnableFaceRecognitionSav = boolEnableFaceRecognition
                boolDetectObjectModeSav = boolDetectObjectMode
                boolEnableVideoSav = boolEnableVideo
                boolDetectObjectMode = True
                If Not boolUrgLaserOn Then
                    Call ftnURG_Connect()
                End If

                ' Return function values
                tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)


                ' turn on video
                boolEnableVideo = True
                boolVideoStart = True
                Call subStartFaceRecognition()
                Call subWait_ms(250)
                boolStop = False
                '
                '  wait until it finds an object
                timeExpires = Now.AddSeconds(5)
                ' Polls every 25 ms for up to 5 s for the scan to report an object.
                While Not boolObjectDetectedViaScan And Now < timeExpires And Not boolShutDown
                    Call subWait_ms(25)
                End While
                If Now >= timeExpires Then
                    Call subSpeak("play phrase  'I can not find you'")

                Else
                    frmDebug.subWriteCoordinate((ftnElapsedTimeS() & " subLookAtMe :  tmcScanDetectedObject "), tmcScanDetectedObject)
                    ' Reorientamte to that object
                    tbpBotPose = ftnBotTurnToTarget(tbpBotPose, tmcScanDetectedObject)

                    ' Return function values
                    tbpBotPose = ftnLocalizeTop(tbpBotPose, intBestParticle, True)

                    ' Scaled by 25.4 (millimetres per inch) before it is passed to the arm.
                    Dim intDistToObject As Integer = Math.Round(ftnDistanceBetweenLocations_i(tbpBotPose.Location, tmcScanDetectedObject) * 25.4)
                    '   aim arm at object
                    Dim pcArm As frmArm.typePointCoordinate
                    pcArm = frmArm.ftnConvertToTPC(0, intDistToObject, 1450) ' need to reset joint angles once measurements/results are updated/verified
                    Call subMoveArmToAimAtCoordinates(pcArm)
                    boolStop = False
                    ' wait fro face recongtion
                    subWaitForFreshRecognition()
                    Dim tvcFirstFace As New typeVisualClassifier()
                    tvcFirstFace = tvcFacesRecognized
                    frmDebug.subWriteLogs((ftnElapsedTimeS() & " subLookAtMe : tfcFirstFace.strName " & tvcFirstFace.strName))
                    frmDebug.subWriteLogs((ftnElapsedTimeS() & " subLookAtMe :   tfcFirstFace.rect (WHXY) " & tvcFirstFace.rect.Width & ", " & tvcFirstFace.rect.Height & ", " & tvcFirstFace.rect.X & ", " & tvcFirstFace.rect.Y))

                    ' A face is only accepted with a name, a non-zero width and a non-zero Y. A
                    ' face touching the top row counts as none.
                    If tvcFirstFace.strName <> "" And tvcFirstFace.rect.Width <> 0 And tvcFirstFace.rect.Y <> 0 Then
                        '   center on face
                        Dim sngDegreesToCenterY As Single = -((tvcFirstFace.rect.Y + tvcFirstFace.rect.Height / 2) * ticCameraResolution.Y / 480 - ticCameraResolution.Y / 2) * sngCameraFOV / ticCameraResolution.X
                        frmDebug.subWriteLogs((" subLookAtMe :  sngDegreesToCenterY = " & sngDegreesToCenterY))
                        ' Example with 640 px width and a 60 degree FOV: X = 400 and Width = 80
                        ' put the face centre at 440, so (320 - 440) * 60 / 640 = -11.25 degrees.
                        ' A face left of centre gives a positive value.
                        Dim sngDegreesToCenterX As Single = (ticCameraResolution.X / 2 - (tvcFirstFace.rect.X + tvcFirstFace.rect.Width / 2)) * sngCameraFOV / ticCameraResolution.X
                        frmDebug.subWriteLogs((" subLookAtMe :  sngDegreesToCenterX = " & sngDegreesToCenterX))

                        ' Errors of 5 degrees or less are ignored so small offsets do not make the
                        ' robot turn or move the arm.
                        If Math.Abs(sngDegreesToCenterX) > 5 Then
                            Dim tbpTargetPose As typeBotPose = tbpBotPose
                            With tbpTargetPose
                                .Orientation = ftnConvertTo360(.Orientation + sngDegreesToCenterX)
                            End With
                            tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTargetPose)
                        End If
                        '
                        '   camera arm centered to center of face
                        '
                        If frmArm.boolEnableArm Then
                            If Math.Abs(sngDegreesToCenterY) > 5 Then
                                'Camer up/down
                                frmArm.taaNewArmAnglesAPI = frmArm.taaArmAngles
                                ' The tilt is split between joints. A 10 degree correction moves
                                ' the shoulder by -5, limited by ftnJointAngleVerify, and the
                                ' elbow by +10 with no limit.
                                frmArm.taaNewArmAnglesAPI.sngShoulder = frmArm.ftnJointAngleVerify(frmArm.taaArmAngles.sngShoulder - sngDegreesToCenterY / 2)
                                frmArm.taaNewArmAnglesAPI.sngElbow += sngDegreesToCenterY
                                frmArm.boolMoveToNewAnglesAPI = True
                                Call subMoveArmToAngles(frmArm.taaNewArmAnglesAPI)
                            End If
                        End If

                    Else
                        Call subSpeak("play phrase  'I do not see you'")

                    End If ' see a face

                End If ' find an object
                ' The robot is stopped whether or not a person was found.
                tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)

                '
                '  return other things to their former setup
                '
                boolEnableFaceRecognition = boolEnableFaceRecognitionSav
                boolDetectObjectMode = boolDetectObjectModeSav
                boolEnableVideo = boolEnableVideoSav
                ' Video is closed again only if it was off before this sub turned it on.
                If Not boolEnableVideo Then
                    frmVideo.exitToolStripMenuItem_Click()
                End If

                boolLookAtMeBusy = False
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs((ftnElapsedTimeS() & " EXCEPTION in subLookAtMe :  " & ex.ToString))
            boolEnableFaceRecognition = boolEnableFaceRecognitionSav
            boolDetectObjectMode = boolDetectObjectModeSav
            boolEnableVideo = boolEnableVideoSav
            If Not boolEnableVideo Then
                frmVideo.exitToolStripMenuItem_Click()
            End If
            tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
            boolLookAtMeBusy = False
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns at once unless Azure is enabled. Without Azure, callers use whatever result was last
    ''' published.
    ''' </summary>
    Public Sub subWaitForFreshRecognition()
        Dim timeSaved As DateTime
        Dim timeExpires As DateTime

        If boolEnableAzure Then
            timeSaved = timeAzureRecognition
            timeExpires = Now.AddSeconds(15)

            frmDebug.subWriteLogs(" subWaitForFreshRecognition 1 :  " & boolFaceRecognitionBusy & "  /  " & timeAzureRecognition)
            ' The first stage waits up to 15 s, and only while a recognition is running and no new
            ' Azure result has arrived. When nothing is busy it ends at once.
            While boolFaceRecognitionBusy And Now < timeExpires And timeAzureRecognition = timeSaved And Not boolShutDown
                Call subWait_ms(15)
            End While

            ' The later stages compare against the timestamp taken here. Stage 2 waits up to 25 s
            ' for a newer Azure result. Stages 3 and 4 each wait up to 25 s more while there is no
            ' newer result or the face Y is still 0. Worst case is about 90 s in all.
            timeSaved = timeAzureRecognition
            frmDebug.subWriteLogs(" subWaitForFreshRecognition 2 :  " & boolFaceRecognitionBusy & "  /  " & timeAzureRecognition & "  /  " & tvcFacesRecognized.strName)
            timeExpires = Now.AddSeconds(25)
            While Now < timeExpires And timeAzureRecognition = timeSaved And Not boolShutDown
                Call subWait_ms(15)
            End While

            frmDebug.subWriteLogs(" subWaitForFreshRecognition 3 :  " & boolFaceRecognitionBusy & "  /  " & timeAzureRecognition & "  /  " & tvcFacesRecognized.strName)
            timeExpires = Now.AddSeconds(25)
            While Now < timeExpires And (timeAzureRecognition = timeSaved Or tvcFacesRecognized.rect.Y = 0) And Not boolShutDown
                Call subWait_ms(15)
            End While

            frmDebug.subWriteLogs(" subWaitForFreshRecognition 4 :  " & boolFaceRecognitionBusy & "  /  " & timeAzureRecognition & "  /  " & tvcFacesRecognized.strName)
            timeExpires = Now.AddSeconds(25)
            While Now < timeExpires And (timeAzureRecognition = timeSaved Or tvcFacesRecognized.rect.Y = 0) And Not boolShutDown
                Call subWait_ms(15)
            End While

            frmDebug.subWriteLogs(" subWaitForFreshRecognition 5 :  " & boolFaceRecognitionBusy & "  /  " & timeAzureRecognition & "  /  " & tvcFacesRecognized.strName)
            Call subWait_ms(15)
        End If

    End Sub

    Public Sub subStartFaceRecognition()
        If Not boolEnableVideo Then
            boolEnableVideo = True
            boolEnableFaceRecognition = True
            boolVideoStart = True
            Call subWait_ms(1000)
        Else
            If Not boolEnableFaceRecognition Then
                frmVideo.mnuEnableFaceRecognition_Click()
                Call subWait_ms(1000)
            End If
        End If
        ' Local training data is loaded only once, and the flag becomes True when at least one
        ' image loads.
        If Not boolTrained_OCV Then
            boolTrained_OCV = ftnLoadFaceRecognitionTrainingData_OCV()
            Call subWait_ms(1000)
        End If
    End Sub
    ''' <summary>
    ''' Only the first detected face is used. The result is also stored in tvcFacesRecognized for
    ''' the other routines in this module.
    ''' </summary>
    Public Async Function ftnFaceRecognition(imgCurrentFrame As Image(Of Bgr, Byte)) As Task(Of typeVisualClassifier)
        '
        ' PURPOSE: Using either OpenCV or Azure, detect/recognize faces
        '          If AZure is used, Async is needed
        ' REF: Emgu.cv examples for facial recognition
        '
        ' CHANGE LOG
        ' Version      Date            Note
        ' 0.0  to 0.9  Jan 2, 2018  Original Code & development
        ' 0.10         Feb 13, 2018 Set up for Azure
        '                              
        '
        ' OUTPUT PARAMETERS:  typeVisualClassifier with: 
        '                     rect - hi/w, x/y coordinates
        '                     strName
        '
        ' NOTES: (1) cannot handle multiple faces

        Dim tvcFaceRecognized As typeVisualClassifier

        tvcFaceRecognized.strName = "unidentified"
        Try


            ' Frames are skipped while a recognition is running or the robot is moving, localizing
            ' or driving. tvcFacesRecognized then keeps its last value.
            If boolEnableFaceRecognition = True And boolFaceRecognitionBusy = False And Not tmiMoveInfo.boolBotIsMoving And Not boolLocalizationInProgress And Not boolDrivingToDestination Then
                boolFaceRecognitionBusy = True

                With tvcFaceRecognized.rect
                    .Width = 0
                    .Height = 0
                    .X = 0
                    .Y = 0
                End With


                ' Find face
                tvcFaceRecognized = ftnFaceRecognitionOpenCV(imgCurrentFrame)


                If Not boolEnableAzure Or boolTrained_Azure = False Then
                    ' Backdating by 20 s keeps the 3-second Azure gate open as soon as Azure
                    ' becomes usable. It also moves the timestamp on every processed frame, so the
                    ' waits in subWaitForFreshRecognition end at the next frame.
                    timeAzureRecognition = Now.AddSeconds(-20)
                Else
                    '
                    If tvcFaceRecognized.rect.Height > 36 And Now.Subtract(timeAzureRecognition).TotalSeconds > 3 Then ' then we need to see if Azure can identify it.
                        imgCurrentFrame.ToBitmap().Save("./WebCamCapture.jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
                        tvcFaceRecognized = Await ftnAzureIdentify("./WebCamCapture.jpg")
                        Call subFaceRecognitionPostProcess(imgCurrentFrame, tvcFaceRecognized)
                        timeAzureRecognition = Now
                    End If
                    'As I work thru this, I should put in some code to handle if a face has been recognized not that has alrady been identified.
                    'My thought here is that you want to transfer the person's name onto the box, or else the person gets unidentified soon as tracking mode goes on
                End If
                ' On the Azure branch this runs a second time for the same result. The 20 s and
                ' 120 s throttles in the subs it calls stop the second pass from logging, greeting
                ' or saving again.
                Call subFaceRecognitionPostProcess(imgCurrentFrame, tvcFaceRecognized)
                tvcFacesRecognized = tvcFaceRecognized

                boolFaceRecognitionBusy = False
            End If


        Catch ex As Exception
            boolFaceRecognitionBusy = False
            frmDebug.subWriteLogs((ftnElapsedTimeS() & " EXCEPTION in ftnFaceRecognition :  " & ex.ToString))
        End Try

        Return tvcFaceRecognized

    End Function
    Public Async Function ftnWhoAmI() As Task(Of String)
        Dim tvcWhoAmI As typeVisualClassifier
        Dim boolEnableFaceRecognitionSav As Boolean
        Dim boolEnableVideoSav As Boolean

        '
        ' PURPOSE: Ask TorreRio who it knows is in the room with it
        '
        Try
            '
            ' Turn things on
            boolEnableFaceRecognitionSav = boolEnableFaceRecognition
            boolEnableVideoSav = boolEnableVideo
            Call subStartFaceRecognition()


            ' Perform the identification 
            If boolEnableAzure And boolTrained_Azure Then
                frmVideo.subTakePhoto()
                tvcWhoAmI = Await ftnAzureIdentify("./WebCamCapture.jpg")
            Else
                tvcWhoAmI = tvcFacesRecognized
            End If

            '
            ' see who you know
            If tvcWhoAmI.strName = "" Or tvcWhoAmI.rect.Width = 0 Or tvcWhoAmI.rect.Y = 0 Then
                Call subSpeak("play phrase Sorry.  I see no one")
                frmDebug.subWriteLogs((ftnElapsedTimeS() & " ftnWhoAmI: I see no one " & tvcWhoAmI.strName & ", " & tvcWhoAmI.rect.Width & ", " & tvcWhoAmI.rect.Y))
            ElseIf tvcWhoAmI.strName = "unidentified" Then
                Call subSpeak("play phrase Sorry.  I do not know this person")
                frmDebug.subWriteLogs((ftnElapsedTimeS() & " ftnWhoAmI: Sorry.  I do not know this person "))
            Else
                Call subSpeak("play phrase Hello " & tvcWhoAmI.strName)
                frmDebug.subWriteLogs((ftnElapsedTimeS() & " ftnWhoAmI: I see " & tvcWhoAmI.strName))
            End If

            ' reset things
            boolEnableFaceRecognition = boolEnableFaceRecognitionSav
            boolEnableVideo = boolEnableVideoSav
            If Not boolEnableVideo Then
                frmVideo.exitToolStripMenuItem_Click()
            End If

            Return tvcWhoAmI.strName

        Catch ex As Exception
            frmDebug.subWriteLogs((ftnElapsedTimeS() & " EXCEPTION in ftnWhoAmI :  " & ex.ToString))
            boolEnableFaceRecognition = boolEnableFaceRecognitionSav
            boolEnableVideo = boolEnableVideoSav
            If Not boolEnableVideo Then
                frmVideo.exitToolStripMenuItem_Click()
            End If
            Return ""
        End Try
    End Function
End Module
