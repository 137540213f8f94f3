' Mutable option holder whose properties start as False, empty strings or Nothing, except Stamp,
' which starts as DocumentStamp.Default.
Namespace WordHtml
Public NotInheritable Class WordSaveOptions
    Public Property ForceRebuild As Boolean = False
    Public Property AuthorName As String = ""
    Public Property BaseFolder As String = ""
    Public Property BackupFolder As String = ""
    Public Property Stamp As StampPolicy = DocumentStamp.Default
    Public Property TagChanges As IEnumerable(Of WordTag) = Nothing
End Class
End Namespace
