' Sends a local image file to the Azure Computer Vision service and turns the reply into a
' caption, a space-separated tag string, or an array of detected objects with boxes and
' confidences. Each request function builds a new client from the shared subscription key and
' endpoint, then calls ftnAzureRequestValid before opening the file. That check also sets the
' message bar and plays a failure phrase. Exceptions are caught, logged to the debug form and
' answered with a fallback value instead of being rethrown.
Option Explicit On
Option Strict On

Imports TorreRio.modPublicDeclarations
Imports System.IO
Imports System.Threading.Tasks
Imports Microsoft.Azure.CognitiveServices.Vision.ComputerVision
Imports Microsoft.Azure.CognitiveServices.Vision.ComputerVision.Models
Imports Emgu.CV.Structure
Imports Emgu.CV

Module modAzureVision

    ''' <summary>
    ''' The lists are built once and only read afterwards; each holds one feature, so each call asks
    ''' only for the part of ImageAnalysis that its function reads.
    ''' </summary>
    Private ReadOnly listFeaturesDescription As List(Of VisualFeatureTypes?) = New List(Of VisualFeatureTypes?)() From {VisualFeatureTypes.Description}
    Private ReadOnly listFeaturesTags As List(Of VisualFeatureTypes?) = New List(Of VisualFeatureTypes?)() From {VisualFeatureTypes.Tags}
    Private ReadOnly listFeaturesObjects As List(Of VisualFeatureTypes?) = New List(Of VisualFeatureTypes?)() From {VisualFeatureTypes.Objects}

    ''' <summary>
    ''' Returns True unless the file is missing or Azure is disabled. The file is checked first, so
    ''' a missing file is reported even when Azure is off. Each False result also logs, sets the
    ''' message bar text and plays the fail phrase.
    ''' </summary>
    Public Function ftnAzureRequestValid(ByRef imageFilePath As String) As Boolean

        ftnAzureRequestValid = True
        If Not File.Exists(imageFilePath) Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAzureRequestValid:  Failed - Unable to open or read localImagePath:" & imageFilePath)
            strVideoMessageBar = "Image Not Found"
            subSpeak("play phrase fail")
            ftnAzureRequestValid = False
            Exit Function
        ElseIf Not boolEnableAzure Then
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnAzureRequestValid: Failed - Azure not enabled")
            strVideoMessageBar = "Please enable Azure"
            subSpeak("play phrase fail")
            ftnAzureRequestValid = False
            Exit Function
        End If
    End Function

    Public Async Function ftnMakeDescriptionAnalysisRequest(imageFilePath As String) As Task(Of String)

        Try
            Dim computerVision = New ComputerVisionClient(New ApiKeyServiceClientCredentials(strVisionSubscriptionKey))
            computerVision.Endpoint = strVisionEndPoint
            ' On a failed check the Async function leaves without a Return, so the awaited result
            ' is Nothing, not the string "nothing".
            If Not ftnAzureRequestValid(imageFilePath) Then Exit Function

            Dim analysis As ImageAnalysis
            ' The Using closes the file once the upload has finished, before the captions are
            ' read.
            Using fs As FileStream = File.OpenRead(imageFilePath)
                analysis = Await computerVision.AnalyzeImageInStreamAsync(fs, listFeaturesDescription)
            End Using

            ' Only the first caption is used. An empty caption list and a caught exception both
            ' give the literal "nothing".
            If analysis.Description.Captions.Count <> 0 Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & "ftnMakeDescriptionAnalysisRequest:  " & analysis.Description.Captions(0).Text & vbLf)
                Return analysis.Description.Captions(0).Text
            Else
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnMakeDescriptionAnalysisRequest: No description generated.")
                Return "nothing"
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnMakeDescriptionAnalysisRequest :  " & ex.ToString)
            subSpeak("play phrase fail")
            Return "nothing"
        End Try

    End Function

    Public Async Function ftnMakeTagsAnalysisRequest(imageFilePath As String) As Task(Of String)
        Dim strTags As String
        ' strTags starts empty so the catch block can return whatever tags were gathered before
        ' the failure; if the upload itself throws, the result is "".
        strTags = ""

        Try
            Dim computerVision = New ComputerVisionClient(New ApiKeyServiceClientCredentials(strVisionSubscriptionKey))
            computerVision.Endpoint = strVisionEndPoint
            If Not ftnAzureRequestValid(imageFilePath) Then Exit Function

            Dim analysis As ImageAnalysis
            Using fs As FileStream = File.OpenRead(imageFilePath)
                analysis = Await computerVision.AnalyzeImageInStreamAsync(fs, listFeaturesTags)
            End Using

            ' Output tags from analysis.
            If analysis.Tags IsNot Nothing AndAlso analysis.Tags.Count <> 0 Then
                frmDebug.subWriteLogs(ftnElapsedTimeS() & ":  TAGS  :")
                For i = 0 To analysis.Tags.Count - 1
                    frmDebug.subWriteLogs(CStr(i) & " " & analysis.Tags(i).Name)
                    ' Each name is followed by a space, so the tags dog, grass and outdoor give
                    ' "dog grass outdoor " with a trailing space.
                    strTags = strTags & analysis.Tags(i).Name & " "
                Next
            End If

            ' The notify phrase plays even when the service returned no tags.
            subSpeak("play phrase notify")
            Return strTags


        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnMakeTagsAnalysisRequest :  " & ex.ToString)
            subSpeak("play phrase fail")
            Return strTags
        End Try
    End Function

    Public Async Function ftnMakeObjectsAnalysisRequest(imageFilePath As String) As Task(Of typeVisualClassifier())

        ' A bound of 10 gives 11 slots, indices 0 to 10. Only indices 0 to 9 are ever filled, and
        ' unused slots stay as the array created them.
        Dim typeObjectsFound(10) As typeVisualClassifier

        Try
            Dim computerVision = New ComputerVisionClient(New ApiKeyServiceClientCredentials(strVisionSubscriptionKey))
            computerVision.Endpoint = strVisionEndPoint
            If ftnAzureRequestValid(imageFilePath) Then

                Dim analysis As ImageAnalysis
                Using fs As FileStream = File.OpenRead(imageFilePath)
                    analysis = Await computerVision.AnalyzeImageInStreamAsync(fs, listFeaturesObjects)
                End Using

                If analysis.Objects.Count <> 0 Then
                    ' Math.Min caps the index at 9. With 14 detected objects only the first ten
                    ' are copied; with 3 objects, indices 0 to 2 are filled.
                    For Object_ = 0 To Math.Min(analysis.Objects.Count - 1, 9)
                        typeObjectsFound(Object_).strName = analysis.Objects(Object_).ObjectProperty.ToString
                        typeObjectsFound(Object_).rect.X = analysis.Objects(Object_).Rectangle.X
                        typeObjectsFound(Object_).rect.Y = analysis.Objects(Object_).Rectangle.Y
                        typeObjectsFound(Object_).rect.Width = analysis.Objects(Object_).Rectangle.W
                        typeObjectsFound(Object_).rect.Height = analysis.Objects(Object_).Rectangle.H
                        typeObjectsFound(Object_).dblConfidence = analysis.Objects(Object_).Confidence
                    Next Object_
                End If
            Else
                ' This branch runs when validation fails, not when the service finds no objects.
                ' An empty detection list passes through the If above without logging.
                frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnMakeObjectsAnalysisRequest : No objects found ")
            End If

            Return typeObjectsFound

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnMakeObjectsAnalysisRequest :  " & ex.ToString)
            subSpeak("play phrase fail")
            ' Objects copied before the exception stay in the returned array.
            Return typeObjectsFound
        End Try
    End Function

End Module
