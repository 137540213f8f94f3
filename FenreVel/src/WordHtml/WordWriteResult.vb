Namespace WordHtml
''' <summary>
''' How a write to a Word document went: whether it succeeded, one line to show, whether there
''' was nothing to write, and where the original was kept ("" when no backup was made).
''' </summary>
Public NotInheritable Class WordWriteResult
    Public ReadOnly Property Succeeded As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property Unchanged As Boolean
    Public ReadOnly Property BackupPath As String
    Friend Sub New(ok As Boolean, text As String, nothingToDo As Boolean, backup As String)
        _Succeeded = ok
        _Message = text
        _Unchanged = nothingToDo
        _BackupPath = backup
    End Sub
End Class
End Namespace
