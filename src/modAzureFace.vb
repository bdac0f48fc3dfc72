' Wraps the Azure Face service to train a person group from local photos and then recognize or
' describe faces in camera images. subAzureFaceLoad drives training: it resets the shared module
' state, creates a new person group, feeds each photo in the TrainedFaces folder through
' ftnAddFace, and calls ftnTrainAzureFace once at least two faces were added. ftnAzureIdentify
' then matches a photo against whichever group the latest load created, found through the
' module-level personGroupId. ftnDescribeMe takes a webcam photo, gets age, gender and emotion
' through ftnAttributes and ftnGetFaceAttributes, and speaks the result. Progress and failure are
' reported through boolTrained_Azure, strStatusDriving, strVideoMessageBar and the debug log.
Imports Microsoft.Azure.CognitiveServices.Vision.Face
Imports Microsoft.Azure.CognitiveServices.Vision.Face.Models

Module modAzureFace

    ''' <summary>
    ''' Created when the module loads and again by each subAzureFaceLoad, with the subscription key
    ''' of that moment. Every call sets Endpoint again before it uses the client.
    ''' </summary>
    Dim faceClient As IFaceClient = New FaceClient(New Microsoft.Azure.CognitiveServices.Vision.Face.ApiKeyServiceClientCredentials(strFaceSubscriptionKey))
    ''' <summary>
    ''' Names the group every call works on; subAzureFaceLoad replaces it with a new GUID each time,
    ''' so each load trains a fresh group and identification uses only the latest one.
    ''' </summary>
    Dim personGroupId As String = Guid.NewGuid.ToString
    ''' <summary>
    ''' These three hold the name, Person and face count of the person ftnAddFace last created. They
    ''' carry over between calls so that consecutive photos with the same name share one Person, and
    ''' subAzureFaceLoad clears them before each load.
    ''' </summary>
    Dim strCurrentName As String = ""
    Dim intCurrentFacesAlreadyAdded As Integer = 0
    Dim perCurrentPerson As Person
    ''' <summary>
    ''' Set while a load is in progress, so a second call arriving during its awaits returns at once
    ''' instead of building a second group.
    ''' </summary>
    Dim boolAzureFaceLoadBusy As Boolean = False

    ''' <summary>
    ''' Builds the words gender, age and emotion for each face, each followed by a space, so one
    ''' face gives three words and a trailing space. An empty list gives an empty string.
    ''' </summary>
    Public Function ftnGetFaceAttributes(faceList As IList(Of DetectedFace), imagePath As String) As String
        Dim strAttributes As String = ""
        For Each face In faceList
            Dim age As String = face.FaceAttributes.Age.ToString
            Dim gender As String = face.FaceAttributes.Gender.ToString
            ' The emotion kept is the highest score, checked in the order happiness, fear, anger,
            ' disgust, contempt, neutral, sadness, surprise; the strict greater-than keeps the
            ' earlier one on a tie. Example: happiness 0.2, neutral 0.7, sadness 0.1 gives
            ' Neutral.
            Dim emotion As Double = face.FaceAttributes.Emotion.Happiness
            Dim strEmotion As String = "Happy"
            If face.FaceAttributes.Emotion.Fear > emotion Then
                strEmotion = "Fearfull"
                emotion = face.FaceAttributes.Emotion.Fear
            End If
            If face.FaceAttributes.Emotion.Anger > emotion Then
                strEmotion = "Angry"
                emotion = face.FaceAttributes.Emotion.Anger
            End If
            If face.FaceAttributes.Emotion.Disgust > emotion Then
                strEmotion = "Disgusted"
                emotion = face.FaceAttributes.Emotion.Disgust
            End If
            If face.FaceAttributes.Emotion.Contempt > emotion Then
                strEmotion = "Contempted"
                emotion = face.FaceAttributes.Emotion.Contempt
            End If
            If face.FaceAttributes.Emotion.Neutral > emotion Then
                strEmotion = "Neutral"
                emotion = face.FaceAttributes.Emotion.Neutral
            End If
            If face.FaceAttributes.Emotion.Sadness > emotion Then
                strEmotion = "Sad"
                emotion = face.FaceAttributes.Emotion.Sadness
            End If
            If face.FaceAttributes.Emotion.Surprise > emotion Then
                strEmotion = "Surprised"
                emotion = face.FaceAttributes.Emotion.Surprise
            End If
            strAttributes &= gender & " " & age & " " & strEmotion & " "
        Next
        Return strAttributes
    End Function
    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it and learn the outcome only from
    ''' boolTrained_Azure and the status strings. It runs only when Azure is enabled, no load is
    ''' busy and the group is not yet trained, so a successful load is not repeated until
    ''' boolTrained_Azure becomes False again.
    ''' </summary>
    Public Async Sub subAzureFaceLoad()
        Dim intPhotoCount As Integer = 0
        Try
            If boolEnableAzure Then
                If Not boolAzureFaceLoadBusy Then
                    If Not boolTrained_Azure Then
                        boolTrained_Azure = False
                        boolAzureFaceLoadBusy = True
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " subAzureFaceLoad  : START ")
                        faceClient = New FaceClient(New Microsoft.Azure.CognitiveServices.Vision.Face.ApiKeyServiceClientCredentials(strFaceSubscriptionKey))
                        faceClient.Endpoint = strFaceEndPoint
                        ' CREATE EMPTY PERSON GROUP
                        personGroupId = Guid.NewGuid.ToString
                        ' Clears the ftnAddFace state so the first photo with a non-empty name
                        ' starts a new Person in the new group rather than reusing one from the
                        ' previous group.
                        strCurrentName = ""
                        intCurrentFacesAlreadyAdded = 0
                        perCurrentPerson = Nothing
                        If Await modAzureFace.ftnCreateEmptyPersonGroup() Then
                            ' CHECK DIRECTORY EXISTS
                            If Not IO.Directory.Exists(Application.StartupPath & "\TrainedFaces") Then
                                IO.Directory.CreateDirectory(Application.StartupPath & "\TrainedFaces")
                            End If
                            ' ADD PEOPLE TO PERSON GROUP
                            Dim di As New IO.DirectoryInfo(Application.StartupPath & "\TrainedFaces")
                            ' In name order, as Windows lists them, so that the faces of one name follow each other
                            Dim fileArray As IO.FileInfo() = di.GetFiles("*.jpg").OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).ToArray()
                            For Each fileItem As IO.FileInfo In fileArray
                                strVideoMessageBar = intPhotoCount & ":   Adding " & fileItem.Name
                                frmDebug.subWriteLogs(ftnElapsedTimeS() & "  " & intPhotoCount & ": subAzureFaceLoad  : Adding file  " & fileItem.Name)
                                ' The person name is the text between the first and second
                                ' underscores of the file name. Example: "007_Alice_2.jpg" becomes
                                ' "007_Alice_2", then "Alice_2", then "Alice". With no second
                                ' underscore, Math.Max clamps the length to 0 and the name is
                                ' empty. intPhotoCount counts only faces actually added.
                                Dim strName As String = Replace(fileItem.Name, ".jpg", "")
                                strName = Mid(strName, InStr(strName, "_") + 1)
                                If Await modAzureFace.ftnAddFace(Left(strName, Math.Max(InStr(strName, "_") - 1, 0)), fileItem.FullName) = True Then intPhotoCount += 1
                            Next fileItem
                            ' TRAIN PERSON GROUP
                            If intPhotoCount > 1 Then
                                boolTrained_Azure = Await modAzureFace.ftnTrainAzureFace()
                            End If
                        End If
                        If boolTrained_Azure Then
                            strStatusDriving = "Waiting for command "
                            strVideoMessageBar = "Azure Face Loaded " & intPhotoCount
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subAzureFaceLoad  : Loaded = " & intPhotoCount)
                        Else
                            strStatusDriving = "Azure Load failed"
                            strVideoMessageBar = "Azure Load failed"
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " subAzureFaceLoad  : Failed = " & intPhotoCount)
                        End If
                        boolAzureFaceLoadBusy = False
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception clears both the trained and busy flags, so a later call can run the
            ' whole load again.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subAzureFaceLoad :  " & ex.ToString)
            strStatusDriving = "Azure Load failed"
            strVideoMessageBar = "Azure Load failed"
            boolTrained_Azure = False
            boolAzureFaceLoadBusy = False
        End Try
    End Sub
    ''' <summary>
    ''' Creates the group under personGroupId on the service. A failure is logged and returned as
    ''' False, so the load adds no photos and reports failure.
    ''' </summary>
    Public Async Function ftnCreateEmptyPersonGroup() As Task(Of Boolean)
        Try
            faceClient.Endpoint = strFaceEndPoint
            Await faceClient.PersonGroup.CreateAsync(personGroupId, "TorreRio")
            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnCreateEmptyPersonGroup :  " & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one photo to the Person for strName, creating that Person when the name differs from
    ''' the previous call. The counter caps each run of one name: calls 1 to 4 upload a face, and
    ''' the fifth and later return False without uploading, so at most four faces per Person count
    ''' toward intPhotoCount. A name that reappears after a different one gets a new Person with the
    ''' same name. Errors are logged, set strStatusDriving and return False.
    ''' </summary>
    Public Async Function ftnAddFace(strName As String, strImageFilePath As String) As Task(Of Boolean)
        Try
            faceClient.Endpoint = strFaceEndPoint

            Dim perPerson As Person = perCurrentPerson
            If Not strName = strCurrentName Then
                frmDebug.subWriteLogs(" ftnAddFace :  Adding " & strName)
                perPerson = Await faceClient.PersonGroupPerson.CreateAsync(personGroupId, strName)
                strCurrentName = strName
                perCurrentPerson = perPerson
                intCurrentFacesAlreadyAdded = 1
            Else
                intCurrentFacesAlreadyAdded += 1
            End If
            If intCurrentFacesAlreadyAdded >= 5 Then Return False
            Using s As IO.Stream = IO.File.OpenRead(strImageFilePath)
                Await faceClient.PersonGroupPerson.AddFaceFromStreamAsync(personGroupId, perPerson.PersonId, s)
            End Using
            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAddFace :  strImageFilePath " & strImageFilePath)
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAddFace :  " & ex.ToString)
            strStatusDriving = "ftnAddFace failed"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Trains the group and reads its status, making at most two attempts. Each attempt lists
    ''' groups, starts training, then re-reads the status with no delay until it is no longer
    ''' running. Any final status other than succeeded counts as a failure and plays the alert.
    ''' Example: the first attempt fails, the alert plays, and the second succeeds, giving True; two
    ''' failures give two alerts and False.
    ''' </summary>
    Public Async Function ftnTrainAzureFace() As Task(Of Boolean)
        Try
            Dim stateTraining As TrainingStatus
            Dim intLoopCounter As Integer = 0
            Dim PersonGroupListList As IList(Of PersonGroup)
            Do
                faceClient.Endpoint = strFaceEndPoint
                PersonGroupListList = Await faceClient.PersonGroup.ListAsync(personGroupId, 1000)
                Await faceClient.PersonGroup.TrainAsync(personGroupId)
                frmDebug.subWriteLogs("ftnTrainAzureFace:List" & PersonGroupListList.ToString)
                stateTraining = Await faceClient.PersonGroup.GetTrainingStatusAsync(personGroupId)
                strStatusDriving = "Training Azure Faces "
                strVideoMessageBar = "Training Azure Faces"
                While (stateTraining.Status = TrainingStatusType.running)
                    stateTraining = Await faceClient.PersonGroup.GetTrainingStatusAsync(personGroupId)
                End While
                intLoopCounter += 1
                If stateTraining.Status <> TrainingStatusType.succeeded Then
                    modUtilities.subSpeak("play phrase alert")
                End If
            Loop Until ((stateTraining.Status = TrainingStatusType.succeeded) Or (intLoopCounter >= 2))
            Return stateTraining.Status = TrainingStatusType.succeeded
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnTrainAzureFace :  " & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a zero rectangle named "unidentified" unless a face in the image is matched to a
    ''' Person in the current group; exceptions return the same default. Faces are detected with ids
    ''' but no landmarks, and a face lacking an id is given a fresh random GUID in its place.
    ''' </summary>
    Public Async Function ftnAzureIdentify(imageFilePath As String) As Task(Of typeVisualClassifier)
        Dim faceClassifier As New typeVisualClassifier
        faceClassifier.rect.Width = 0
        faceClassifier.rect.Height = 0
        faceClassifier.rect.X = 0
        faceClassifier.rect.Y = 0
        faceClassifier.strName = "unidentified"
        Try
            If ftnAzureRequestValid(imageFilePath) Then
                faceClient.Endpoint = strFaceEndPoint
                Using s As IO.Stream = IO.File.OpenRead(imageFilePath)
                    Dim detectedFaces As IList(Of DetectedFace) = Await faceClient.Face.DetectWithStreamAsync(s, True, False)
                    Dim listofFaces = (From face In detectedFaces Select face.FaceId.GetValueOrDefault(Guid.NewGuid)).ToArray
                    Dim results As IList(Of IdentifyResult) = Await faceClient.Face.IdentifyAsync(listofFaces, personGroupId)
                    ' Both branches leave the loop, so only the first identify result is examined.
                    ' When it has a candidate, the top candidate's name is fetched and the box is
                    ' taken from the first detected face.
                    For Each identifyResult In results
                        If identifyResult.Candidates.Count = 0 Then
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " No one identified")
                            Exit For
                        Else
                            ' Get top 1 among all candidates returned
                            Dim candidateId As Guid = identifyResult.Candidates(0).PersonId
                            Dim person As NameAndUserDataContract = Await faceClient.PersonGroupPerson.GetAsync(personGroupId, candidateId)
                            frmDebug.subWriteLogs(ftnElapsedTimeS() & " Identified as  " & person.Name)

                            faceClassifier.rect.Width = detectedFaces(0).FaceRectangle.Width
                            faceClassifier.rect.Height = detectedFaces(0).FaceRectangle.Height
                            faceClassifier.rect.X = detectedFaces(0).FaceRectangle.Left
                            faceClassifier.rect.Y = detectedFaces(0).FaceRectangle.Top
                            faceClassifier.strName = person.Name
                            Exit For
                        End If
                    Next identifyResult
                End Using
            End If
            Return faceClassifier
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAzureIdentify :  " & ex.ToString)
            Return faceClassifier
        End Try
    End Function
    ''' <summary>
    ''' Takes a webcam photo, gets its attributes and speaks a sentence built from the first face's
    ''' three words: words(0) is the gender, words(1) the age and words(2) the emotion. An age below
    ''' 13 chooses boy or girl. Example: "Female 9 Happy " splits into "Female", "9", "Happy" and
    ''' "", and the result is a girl about 9 with a Happy emotional state. When Azure is disabled,
    ''' it asks the user to enable it and returns an empty string.
    ''' </summary>
    Public Async Function ftnDescribeMe() As Task(Of String)
        Try
            Dim strAttributes As String = ""
            If boolEnableAzure Then
                frmVideo.subTakePhoto()
                strAttributes = Await modAzureFace.ftnAttributes("./WebCamCapture.jpg")
                ' The error text and an empty result (no face found) stop here, before words(1)
                ' and words(2) are read from a split that would be too short.
                If strAttributes = "EXCEPTION in ftnAttributes" Or strAttributes = "" Then Return strAttributes
                ' OUTPUT
                Dim words() As String = strAttributes.Split(" ")
                Select Case True
                    Case words(0) = "Male" And Val(words(1)) < 13
                        subSpeak("play phrase I see a boy who is about " & words(1) & "years old")
                    Case words(0) = "Female" And Val(words(1)) < 13
                        subSpeak("play phrase I see a girl who is about " & words(1) & "years old")
                    Case words(0) = "Male"
                        subSpeak("play phrase I see a man who is about " & words(1) & "years old")
                    Case words(0) = "Female"
                        subSpeak("play phrase I see a woman who is about " & words(1) & "years old")
                    ' Reached only when the gender is neither Male nor Female. The error text
                    ' from ftnAttributes returns early above and never reaches this case.
                    Case boolTrained_Azure
                        subSpeak("play phrase I see a " & words(0) & " who is about " & words(1) & "years old")
                End Select
                subSpeak("play phrase Your emotional state appears to be " & words(2))
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnDescribeMe: strAttributes = " & strAttributes & vbLf)
            Else
                strVideoMessageBar = "Please enable Azure"
                subSpeak("play phrase Please enable Azure first")
            End If
            Return strAttributes
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnDescribeMe :  " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Detects faces in the file, asking for age, gender and emotion, and turns them into the word
    ''' string. On any exception it returns the fixed text "EXCEPTION in ftnAttributes", which
    ''' ftnDescribeMe tests for. The Using block closes the file stream even though Return leaves
    ''' from inside it.
    ''' </summary>
    Public Async Function ftnAttributes(imageFilePath As String) As Task(Of String)
        Try
            faceClient.Endpoint = strFaceEndPoint
            Using s As IO.Stream = IO.File.OpenRead(imageFilePath)
                Dim requiredFaceAttributes As FaceAttributeType() = New FaceAttributeType() {FaceAttributeType.Age,
                                                                                           FaceAttributeType.Gender,
                                                                                           FaceAttributeType.Emotion}
                Dim detectedFaces As IList(Of DetectedFace) = Await faceClient.Face.DetectWithStreamAsync(s, True, False, requiredFaceAttributes)
                Return ftnGetFaceAttributes(detectedFaces, imageFilePath)
            End Using
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnAttributes :  " & ex.ToString)
            Return "EXCEPTION in ftnAttributes"
        End Try
    End Function
End Module
