' Options for opening a document, holding a media folder path.
Namespace WordHtml

    Public NotInheritable Class WordOpenOptions
        Public Property MediaFolder As String = ""
    End Class

End Namespace
