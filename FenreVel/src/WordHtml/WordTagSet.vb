Namespace WordHtml
''' <summary>
''' What <see cref="WordTags.Read"/> found in a document: its tags, the facts about it, and the
''' format they came from ("docx" or "doc").
''' </summary>
Public NotInheritable Class WordTagSet
    Public ReadOnly Property Tags As List(Of WordTag)
    Public ReadOnly Property Facts As List(Of WordFact)
    Public ReadOnly Property Format As String
    Friend Sub New(found As List(Of WordTag), known As List(Of WordFact), from As String)
        _Tags = found
        _Facts = known
        _Format = from
    End Sub
End Class
End Namespace
