Namespace WordHtml
''' <summary>
''' One tag of a Word document: a standard one (title, author...) under its own key, or a custom
''' one under "custom:" and its name. An empty standard value removes that tag; a custom tag is
''' removed by <see cref="Remove"/>.
''' </summary>
Public NotInheritable Class WordTag
    Public Property Key As String = ""
    Public Property Caption As String = ""
    Public Property Kind As TagKind = TagKind.Text
    Public Property Value As String = ""
    ''' <summary>True when the custom tag is to be deleted from the document.</summary>
    Public Property Remove As Boolean

    ''' <summary>A custom tag: the key is "custom:" and the name, the caption the name itself.</summary>
    Public Shared Function Custom(name As String, kind As TagKind, value As String) As WordTag
        Return New WordTag With {.Key = "custom:" & name, .Caption = name, .Kind = kind, .Value = value}
    End Function

    ''' <summary>A copy of its own, so a change to one leaves the other alone.</summary>
    Public Function Copy() As WordTag
        Return DirectCast(MemberwiseClone(), WordTag)
    End Function
End Class
End Namespace
