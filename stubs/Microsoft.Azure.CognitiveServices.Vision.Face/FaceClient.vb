' Stand-in for the Azure Face SDK client (Microsoft.Azure.CognitiveServices.Vision.Face 2.x): FaceClient, its key
' credentials and the three operation groups the program calls. Nothing goes on the network: FaceService answers
' in-process. In the SDK the *Async calls are extension methods; here they are interface methods, which the
' program's calls bind to in the same way.
Imports System.Net.Http
Imports Microsoft.Azure.CognitiveServices.Vision.Face.Models

Namespace Microsoft.Azure.CognitiveServices.Vision.Face

    Public Class ApiKeyServiceClientCredentials
        Friend ReadOnly Key As String
        Public Sub New(subscriptionKey As String)
            Key = subscriptionKey
        End Sub
    End Class

    Public Interface IFaceClient
        Property Endpoint As String
        ReadOnly Property Face As IFaceOperations
        ReadOnly Property PersonGroup As IPersonGroupOperations
        ReadOnly Property PersonGroupPerson As IPersonGroupPerson
    End Interface

    Public Interface IFaceOperations
        Function DetectWithStreamAsync(image As Stream, Optional returnFaceId As Boolean? = True, Optional returnFaceLandmarks As Boolean? = False,
                                       Optional returnFaceAttributes As IList(Of FaceAttributeType) = Nothing) As Task(Of IList(Of DetectedFace))
        Function IdentifyAsync(faceIds As IList(Of Guid), Optional personGroupId As String = Nothing) As Task(Of IList(Of IdentifyResult))
    End Interface

    Public Interface IPersonGroupOperations
        Function CreateAsync(personGroupId As String, Optional name As String = Nothing) As Task
        Function ListAsync(Optional start As String = Nothing, Optional top As Integer? = 1000) As Task(Of IList(Of Models.PersonGroup))
        Function TrainAsync(personGroupId As String) As Task
        Function GetTrainingStatusAsync(personGroupId As String) As Task(Of TrainingStatus)
    End Interface

    Public Interface IPersonGroupPerson
        Function CreateAsync(personGroupId As String, Optional name As String = Nothing) As Task(Of Person)
        Function AddFaceFromStreamAsync(personGroupId As String, personId As Guid, image As Stream) As Task(Of PersistedFace)
        Function GetAsync(personGroupId As String, personId As Guid) As Task(Of Person)
    End Interface

    Public Class FaceClient
        Implements IFaceClient
        Private ReadOnly faceOps As IFaceOperations, groupOps As IPersonGroupOperations, personOps As IPersonGroupPerson
        Friend ReadOnly Key As String

        ''' <summary>The handlers are accepted and unused (no HTTP pipeline here).</summary>
        Public Sub New(credentials As ApiKeyServiceClientCredentials, ParamArray handlers As DelegatingHandler())
            If credentials Is Nothing Then Throw New ArgumentNullException(NameOf(credentials))
            Key = credentials.Key
            faceOps = New FaceOps(Me) : groupOps = New GroupOps(Me) : personOps = New PersonOps(Me)
        End Sub

        Public Property Endpoint As String Implements IFaceClient.Endpoint
        Public ReadOnly Property Face As IFaceOperations Implements IFaceClient.Face
            Get
                Return faceOps
            End Get
        End Property
        Public ReadOnly Property PersonGroup As IPersonGroupOperations Implements IFaceClient.PersonGroup
            Get
                Return groupOps
            End Get
        End Property
        Public ReadOnly Property PersonGroupPerson As IPersonGroupPerson Implements IFaceClient.PersonGroupPerson
            Get
                Return personOps
            End Get
        End Property

        ''' <summary>What the SDK and service refuse before doing anything: no endpoint, or no key (the service's 401).</summary>
        Friend Sub Check()
            If String.IsNullOrEmpty(Endpoint) Then Throw New InvalidOperationException("'Endpoint' cannot be null.")
            If String.IsNullOrEmpty(Key) Then Throw New InvalidOperationException("Operation returned an invalid status code 'Unauthorized' (Access denied due to invalid subscription key or wrong API endpoint.)")
        End Sub
    End Class

    Friend Class FaceOps
        Implements IFaceOperations
        Private ReadOnly c As FaceClient
        Public Sub New(client As FaceClient)
            c = client
        End Sub
        ''' <summary>
        ''' This stub ignores returnFaceLandmarks, so no landmarks ever come back, while the SDK
        ''' returns them when it is true. Check and the stream read run before any task is made, so
        ''' their errors are thrown by this call itself rather than carried in the returned task, as
        ''' the SDK's async calls do.
        ''' </summary>
        Public Function DetectWithStreamAsync(image As Stream, Optional returnFaceId As Boolean? = True, Optional returnFaceLandmarks As Boolean? = False,
                                              Optional returnFaceAttributes As IList(Of FaceAttributeType) = Nothing) As Task(Of IList(Of DetectedFace)) Implements IFaceOperations.DetectWithStreamAsync
            c.Check()
            Dim bytes = FaceService.ReadAll(image)
            Return Task.Run(Function() FaceService.Detect(bytes, returnFaceId.GetValueOrDefault(True), returnFaceAttributes))
        End Function
        ''' <summary>
        ''' Unlike the SDK's IdentifyAsync, this one takes no candidate-count or
        ''' confidence-threshold arguments.
        ''' </summary>
        Public Function IdentifyAsync(faceIds As IList(Of Guid), Optional personGroupId As String = Nothing) As Task(Of IList(Of IdentifyResult)) Implements IFaceOperations.IdentifyAsync
            c.Check()
            Return Task.FromResult(FaceService.Identify(faceIds, personGroupId))
        End Function
    End Class

    Friend Class GroupOps
        Implements IPersonGroupOperations
        Private ReadOnly c As FaceClient
        Public Sub New(client As FaceClient)
            c = client
        End Sub
        Public Function CreateAsync(personGroupId As String, Optional name As String = Nothing) As Task Implements IPersonGroupOperations.CreateAsync
            c.Check()
            FaceService.CreateGroup(personGroupId, name)
            Return Task.CompletedTask
        End Function
        Public Function ListAsync(Optional start As String = Nothing, Optional top As Integer? = 1000) As Task(Of IList(Of Models.PersonGroup)) Implements IPersonGroupOperations.ListAsync
            c.Check()
            Return Task.FromResult(FaceService.ListGroups(start, top.GetValueOrDefault(1000)))
        End Function
        Public Function TrainAsync(personGroupId As String) As Task Implements IPersonGroupOperations.TrainAsync
            c.Check()
            FaceService.Train(personGroupId)
            Return Task.CompletedTask
        End Function
        Public Function GetTrainingStatusAsync(personGroupId As String) As Task(Of TrainingStatus) Implements IPersonGroupOperations.GetTrainingStatusAsync
            c.Check()
            Return Task.FromResult(FaceService.TrainingStatusOf(personGroupId))
        End Function
    End Class

    Friend Class PersonOps
        Implements IPersonGroupPerson
        Private ReadOnly c As FaceClient
        Public Sub New(client As FaceClient)
            c = client
        End Sub
        Public Function CreateAsync(personGroupId As String, Optional name As String = Nothing) As Task(Of Person) Implements IPersonGroupPerson.CreateAsync
            c.Check()
            Return Task.FromResult(FaceService.CreatePerson(personGroupId, name))
        End Function
        ''' <summary>
        ''' As in DetectWithStreamAsync, Check and the stream read throw from the call itself, not
        ''' through the returned task.
        ''' </summary>
        Public Function AddFaceFromStreamAsync(personGroupId As String, personId As Guid, image As Stream) As Task(Of PersistedFace) Implements IPersonGroupPerson.AddFaceFromStreamAsync
            c.Check()
            Dim bytes = FaceService.ReadAll(image)
            Return Task.Run(Function() FaceService.AddFace(personGroupId, personId, bytes))
        End Function
        Public Function GetAsync(personGroupId As String, personId As Guid) As Task(Of Person) Implements IPersonGroupPerson.GetAsync
            c.Check()
            Return Task.FromResult(FaceService.GetPerson(personGroupId, personId))
        End Function
    End Class

End Namespace
