' Stand-in for the Azure Face SDK models (Microsoft.Azure.CognitiveServices.Vision.Face.Models) the program reads.
Namespace Microsoft.Azure.CognitiveServices.Vision.Face.Models

    ''' <summary>
    ''' Only three attribute types exist here. The SDK enum also has others, such as Smile, Glasses
    ''' and HeadPose, and its FaceAttributes class has matching properties that this stub lacks.
    ''' </summary>
    Public Enum FaceAttributeType
        Age
        Gender
        Emotion
    End Enum

    Public Enum Gender
        Male
        Female
    End Enum

    Public Enum TrainingStatusType
        Nonstarted
        Running
        Succeeded
        Failed
    End Enum

    Public Class FaceRectangle
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public Class Emotion
        Public Property Anger As Double
        Public Property Contempt As Double
        Public Property Disgust As Double
        Public Property Fear As Double
        Public Property Happiness As Double
        Public Property Neutral As Double
        Public Property Sadness As Double
        Public Property Surprise As Double
    End Class

    Public Class FaceAttributes
        Public Property Age As Double?
        Public Property Gender As Gender?
        Public Property Emotion As Emotion
    End Class

    Public Class DetectedFace
        Public Property FaceId As Guid?
        Public Property FaceRectangle As FaceRectangle
        Public Property FaceAttributes As FaceAttributes
    End Class

    Public Class IdentifyCandidate
        Public Property PersonId As Guid
        Public Property Confidence As Double
    End Class

    Public Class IdentifyResult
        Public Property FaceId As Guid
        Public Property Candidates As IList(Of IdentifyCandidate)
    End Class

    Public Class NameAndUserDataContract
        Public Property Name As String
    End Class

    Public Class Person
        Inherits NameAndUserDataContract
        Public Property PersonId As Guid
    End Class

    Public Class PersonGroup
        Inherits NameAndUserDataContract
        Public Property PersonGroupId As String
    End Class

    Public Class PersistedFace
        Public Property PersistedFaceId As Guid
    End Class

    Public Class TrainingStatus
        Public Property Status As TrainingStatusType
    End Class

End Namespace
