' Keeps the state of one opened document: units by key with their block order, the package and
' parsed XML, and hashes and flags. It also holds sets of referenced footnote and endnote numbers,
' comments and relationships captured at open, pending tags, diagnostics and a pending baseline
' task. Units are created through Add.
Namespace WordHtml
Public NotInheritable Class WordSide
    Friend ReadOnly Units As New Dictionary(Of String, Unit)(StringComparer.Ordinal)
    Friend ReadOnly BlockOrder As New List(Of String)
    Friend OriginalHash As String = ""
    Friend TrackChanges As Boolean
    Friend HasWords As Boolean
    Friend LastWrittenHash As String = ""
    Friend Package As DocxPackage
    Friend PendingTags As New Dictionary(Of String, WordTag)(StringComparer.OrdinalIgnoreCase)
    Friend OriginalPath As String = ""
    Friend MainPart As String = "word/document.xml"
    Friend Document As XDocument
    Friend BodyTail As New List(Of XNode)
    Friend FinalSectPr As XElement
    Friend OpenSig As String = ""
    Friend HadMarkers As New HashSet(Of Integer)
    Friend FootnotesReferenced As New HashSet(Of Integer)
    Friend EndnotesReferenced As New HashSet(Of Integer)
    Friend CommentsAtOpen As New Dictionary(Of Integer, CommentInfo)
    Friend RelsAtOpen As New Dictionary(Of String, Rel)
    Friend Baseline As Task(Of HashSet(Of String))
    Friend Diagnostics As New List(Of String)

    ''' <summary>
    ''' One counter serves every prefix, so keys stay unique within this instance; for example,
    ''' NewKey("p") followed by NewKey("t") gives "p1" and then "t2".
    ''' </summary>
    Friend Function NewKey(prefix As String) As String
        Counter += 1
        Return prefix & Counter.ToString
    End Function

    Private Counter As Integer = 0

    Friend Function Add(prefix As String, kind As UnitKind, xml As XElement) As Unit
        Dim u As New Unit With {.Key = NewKey(prefix), .Kind = kind, .Xml = xml}
        Units(u.Key) = u
        Return u
    End Function

End Class
End Namespace
