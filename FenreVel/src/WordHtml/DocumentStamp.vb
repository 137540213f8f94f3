Namespace WordHtml
''' <summary>
''' How a saved document is stamped when the caller names no policy.
''' </summary>
Public NotInheritable Class DocumentStamp
    Private Sub New()
    End Sub
    ''' <summary>Word's own way: the time, the user and the revision.</summary>
    Public Shared Property [Default] As StampPolicy = StampPolicy.WordLike
End Class
End Namespace
