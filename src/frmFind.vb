''' <summary>
''' Find (Tools, Find; API "find name"): looks for a named object or person with Azure visual recognition.
''' </summary>
Public Class frmFind

    Public Async Function ftnFindObject(strObjectName As String, boolSpeakResult As Boolean) As Task(Of typeVisualClassifier)
        Dim tvcFound As typeVisualClassifier
        Return Await Task.FromResult(tvcFound)
    End Function

End Class
