Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Turning a page's references to a file it keeps beside it when that file is renamed.
''' </summary>
Public NotInheritable Class PageRenames

    Private Sub New()
    End Sub

#Region "  Naming  "

    ''' <summary>
    ''' The lookbehind rejects a name after a word character, a colon or a hyphen, so data-src and
    ''' xlink:href are not matched.
    ''' </summary>
    Private Shared ReadOnly NamingAttribute As New Regex(
        "(?<![\w:-])(?<name>src|srcset|href|poster)(?<eq>\s*=\s*)(?:""(?<v>[^""]*)""|'(?<v>[^']*)')",
        RegexOptions.IgnoreCase)

    Private Shared ReadOnly ThumbnailLiteral As New Regex(
        "(?<pre>\bThumbnailPath\s*=\s*)""(?<v>[^""]*)""",
        RegexOptions.IgnoreCase)

    ''' <summary>
    '''  A page's bytes with every src, href, poster and srcset attribute, and every ThumbnailPath
    '''  literal, that names the old file turned to the new name; the bytes exactly when none does.
    ''' </summary>
    Public Shared Function Retargeted(Bytes As Byte(), OldName As String, NewName As String) As Byte()
        If Bytes Is Nothing OrElse Bytes.Length = 0 OrElse String.IsNullOrEmpty(OldName) OrElse String.IsNullOrEmpty(NewName) Then Return Bytes
        ' A UTF-16 byte order mark returns the bytes untouched, since the patterns below read one
        ' character per byte.
        If Bytes.Length >= 2 AndAlso ((Bytes(0) = &HFF AndAlso Bytes(1) = &HFE) OrElse (Bytes(0) = &HFE AndAlso Bytes(1) = &HFF)) Then Return Bytes
        Dim changed As Boolean = False
        ' Latin1 maps each byte to one character and back, so every byte outside a turned address,
        ' UTF-8 sequences included, is written back unchanged.
        Dim result As String = NamingAttribute.Replace(FenreVel.Net48.Latin1.GetString(Bytes), Function(M)
                                                                                             Dim kept As String = M.Groups("v").Value
                                                                                             Dim turned As String = If(M.Groups("name").Value.Equals("srcset", StringComparison.OrdinalIgnoreCase), InSet(kept, OldName, NewName), InOne(kept, OldName, NewName))
                                                                                             If turned Is Nothing OrElse turned = kept Then Return M.Value
                                                                                             changed = True
                                                                                             ' The value keeps the quote character it was found
                                                                                             ' with.
                                                                                             Dim mark As String = If(M.Value.EndsWith("'", StringComparison.Ordinal), "'", """")
                                                                                             Return M.Groups("name").Value & M.Groups("eq").Value & mark & turned & mark
                                                                                         End Function)
        result = ThumbnailLiteral.Replace(result, Function(M)
                                                      Dim kept As String = InOne(M.Groups("v").Value, OldName, NewName)
                                                      If kept Is Nothing Then Return M.Value
                                                      changed = True
                                                      ' A code string is not an attribute, so the name's & is written bare.
                                                      Return M.Groups("pre").Value & """" & kept.Replace("&amp;", "&") & """"
                                                  End Function)
        ' When nothing changed, the very same array is returned; Rewrite relies on that identity.
        Return If(changed, FenreVel.Net48.Latin1.GetBytes(result), Bytes)
    End Function

    ''' <summary>A srcset with each of its addresses that names the file turned; Nothing when none does.</summary>
    Private Shared Function InSet(Value As String, OldName As String, NewName As String) As String
        Dim changed As Boolean = False
        ' A candidate's address is the first run without spaces or commas after the start or a
        ' comma. Descriptors stay, so in "a.png 1x, old.png 2x" only old.png turns.
        Dim result As String = Regex.Replace(Value, "(^|,)(\s*)([^\s,]+)", Function(M)
                                                                              Dim turned As String = InOne(M.Groups(3).Value, OldName, NewName)
                                                                              If turned Is Nothing Then Return M.Value
                                                                              changed = True
                                                                              Return M.Groups(1).Value & M.Groups(2).Value & turned
                                                                          End Function)
        Return If(changed, result, Nothing)
    End Function

    ''' <summary>One address, taken apart, turned when it is the file; Nothing when it names some other place.</summary>
    Private Shared Function InOne(Value As String, OldName As String, NewName As String) As String
        ' A value holding server template markers is never changed.
        If Value.Contains("<%") OrElse Value.Contains("%>") Then Return Nothing
        Dim Text As String
        Try
            ' Each char here holds one UTF-8 byte, so decoding turns a non-ASCII name back into
            ' text before it is compared.
            Text = Encoding.UTF8.GetString(FenreVel.Net48.Latin1.GetBytes(Value))
        Catch Ex As Exception
            Return Nothing
        End Try
        Dim Suffix As String = ""
        Dim PathPart As String = Text
        ' The query or fragment is carried over unchanged, so "old.png?v=2" becomes "new.png?v=2".
        Dim CutAt As Integer = PathPart.IndexOfAny({"?"c, "#"c})
        If CutAt >= 0 Then
            Suffix = PathPart.Substring(CutAt)
            PathPart = PathPart.Substring(0, CutAt)
        End If
        Dim Dot As String = ""
        If PathPart.StartsWith("./", StringComparison.Ordinal) Then Dot = "./" : PathPart = PathPart.Substring(2)
        Dim File As String = PathPart
        ' If the old address held any % escape, the new name is fully escaped. Otherwise only %,
        ' #, ? and & are escaped, with & written as an entity because the value sits in an
        ' attribute.
        Dim Escaped As Boolean = PathPart.Contains("%")
        If Escaped Then
            Try
                File = Uri.UnescapeDataString(PathPart)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        File = Net.WebUtility.HtmlDecode(File)
        ' Only a bare name beside the page matches. A leading "./" is allowed and kept, but any
        ' folder in the address leaves it alone.
        If File.Contains("/") OrElse File.Contains("\") Then Return Nothing
        If Not String.Equals(File, OldName, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        ' The result is turned back into one char per UTF-8 byte to match the Latin1 string it is
        ' spliced into.
        Return FenreVel.Net48.Latin1.GetString(Encoding.UTF8.GetBytes(Dot & Spelt(NewName, Escaped) & Suffix))
    End Function

    ''' <summary>The new name written the way the old one was found: escaped, or with the characters an address reads specially escaped.</summary>
    Private Shared Function Spelt(Name As String, Escaped As Boolean) As String
        If Escaped Then Return Uri.EscapeDataString(Name)
        Return Name.Replace("%", "%25").Replace("#", "%23").Replace("?", "%3F").Replace("&", "&amp;")
    End Function

    ''' <summary>
    '''  Rewrite a page file so it names a renamed file it keeps beside it.  The bytes are written to
    '''  a temporary file first and moved over the page, and nothing is written when no reference changed.
    ''' </summary>
    Public Shared Function Rewrite(PageFile As String, OldName As String, NewName As String, ByRef Why As String) As Boolean
        Why = ""
        Try
            ' A missing page gives False with Why left "".
            If Not IO.File.Exists(PageFile) Then Return False
            Dim Original As Byte() = IO.File.ReadAllBytes(PageFile)
            Dim Bytes As Byte() = Retargeted(Original, OldName, NewName)
            ' This is a reference comparison. An unchanged page is never written, and its file
            ' time stays as it was.
            If Bytes Is Original Then Return False
            Dim Tmp As String = PageFile & ".part"
            ' The bytes are written to PageFile.part first and then moved over the page, so a
            ' failed write never leaves the page half-written.
            IO.File.WriteAllBytes(Tmp, Bytes)
            FenreVel.Net48.MoveFile(Tmp, PageFile, True)
            Return True
        Catch Ex As Exception
            Why = "The page " & PageFile & " could not be changed to name " & NewName & " for " & OldName & ": " & Ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
