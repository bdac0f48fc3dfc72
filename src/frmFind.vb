''' <summary>
''' Find (Tools, Find; API "find name"): looks for a named object or person with Azure visual recognition.
''' </summary>
Public Class frmFind

    Private Async Sub butFind_Click(sender As Object, e As EventArgs) Handles butFind.Click
        Dim strObjectName As String = txtObjectName.Text
        Try
            butFind.Enabled = False
            boolStop = False
            lblResult.Text = "Looking for " & strObjectName
            Dim tvcFound As typeVisualClassifier = Await ftnFindObject(strObjectName, True)
            ' The same test as the API's answer.
            If tvcFound.dblConfidence > 0.5 And tvcFound.strName = strObjectName Then
                lblResult.Text = strObjectName & " found at " & tvcFound.rect.X & ", " & tvcFound.rect.Y & ", " & tvcFound.rect.Width & ", " & tvcFound.rect.Height
            Else
                lblResult.Text = strObjectName & " not found"
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in butFind_Click :  " & ex.ToString)
        End Try
        butFind.Enabled = True
    End Sub

    ''' <summary>
    ''' Takes a photo (the video window must be running) and asks Azure for the objects in it; when
    ''' the object is not among them, turns (a quarter, or a half facing a wall) and looks again,
    ''' until the bot has turned all the way round or is stopped. Returns the object found with its
    ''' box in the photo; otherwise what ftnProcessObjectsSeen ranked first, so the caller must check
    ''' the name. boolSpeakResult speaks the outcome.
    ''' </summary>
    Public Async Function ftnFindObject(strObjectName As String, boolSpeakResult As Boolean) As Task(Of typeVisualClassifier)
        Dim tvcFound As typeVisualClassifier
        Dim intSearchCounter As Integer = 0
        Try
            Do While intSearchCounter < 4 And Not boolStop And Not boolShutDown
                frmVideo.subTakePhoto()
                Dim tvcSeen() As typeVisualClassifier = Await ftnProcessObjectsSeen("./WebCamCapture.jpg", strObjectName)
                If tvcSeen IsNot Nothing Then tvcFound = tvcSeen(0)
                If tvcFound.strName = strObjectName And tvcFound.dblConfidence > 0.5 Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnFindObject : " & strObjectName & " found at " & tvcFound.rect.ToString)
                    If boolSpeakResult Then subSpeak("play phrase I found the " & strObjectName)
                    Return tvcFound
                End If
                subTurnForVisualSearch(intSearchCounter, 36)
            Loop
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnFindObject : " & strObjectName & " not found")
            If boolSpeakResult Then subSpeak("play phrase I did not find the " & strObjectName)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnFindObject :  " & ex.ToString)
        End Try
        Return tvcFound
    End Function

End Class
