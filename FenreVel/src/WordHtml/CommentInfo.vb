' Holds one comment's numeric id, its XML element and author, initials, date and paragraph-id
' text, plus Done and Emitted flags.
Imports System.Xml.Linq

Namespace WordHtml
Friend NotInheritable Class CommentInfo
    Public Id As Integer
    Public Element As XElement
    Public Author As String = ""
    Public Initials As String = ""
    Public Date_ As String = ""
    Public ParaId As String = ""
    Public ParentParaId As String = ""
    Public Done As Boolean
    Public Emitted As Boolean
End Class
End Namespace
