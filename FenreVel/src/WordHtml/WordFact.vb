Namespace WordHtml
''' <summary>
''' One fact about a Word document that is shown but not edited, such as its page count, under
''' the group it is shown in.
''' </summary>
Public NotInheritable Class WordFact
    Public ReadOnly Property Group As String
    Public ReadOnly Property Caption As String
    Public ReadOnly Property Value As String
    Friend Sub New(groupName As String, text As String, shown As String)
        _Group = groupName
        _Caption = text
        _Value = shown
    End Sub
End Class
End Namespace
