''' <summary>One kind of file the app can create: the caption shown (Caption), the routine that fills in the new file (Make), and its extension (Extension). Group labels its submenu (blank = flat); Rank orders within it (low first); Stem names the file before the time is added (blank = Caption).</summary>
Public NotInheritable Class NewFile
    Public ReadOnly Caption, Extension As String, Make As Action(Of String), Group, Stem As String : Public ReadOnly Rank As Integer
    Public Sub New(NewCaption As String, NewExtension As String, NewMake As Action(Of String), Optional NewGroup As String = "", Optional NewRank As Integer = 0, Optional NewStem As String = "")
        Caption = NewCaption : Extension = NewExtension : Make = NewMake : Group = NewGroup : Rank = NewRank
        ' A Nothing stem also equals "" here, so it too falls back to Caption.
        Stem = If(NewStem = "", NewCaption, NewStem)
    End Sub
    ''' <summary>The dated name: Stem without spaces, -yyMMdd-HHmmss and the extension.</summary>
    Public Function NameNow() As String
        ' Only spaces are removed; Extension is appended as given, so it needs its own dot. Two
        ' calls within one second give the same name.
        Return Stem.Replace(" ", "") & "-" & DateTime.Now.ToString("yyMMdd-HHmmss") & Extension
    End Function
End Class
