Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Gathers the extra style sheets that a site adds to its design, in the
''' order in which they apply. These are the sheets linked in the head of
''' the master page, followed by a Customize.css in each folder from the
''' site folder down to the page folder. Their url() addresses are rebased
''' to the site root, and the editor's own rules come last.
''' </summary>
Public NotInheritable Class SiteStyles

    Private Const HostRules = "header h1 { pointer-events: none; }"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A style element holding the extra rules; empty if there are none.
    ''' </summary>
    Public Shared Function StyleElement(Site As String, PageFolder As String) As String
        Dim Extras = ExtraCss(Site, PageFolder)
        If Extras = "" Then Return ""
        Return "<style data-hb-extra=""site"">" & vbLf & Extras & "</style>"
    End Function

    ''' <summary>
    ''' The site's rules with any closing style tag escaped, followed by the editor's own rules.
    ''' </summary>
    Public Shared Function ExtraCss(Site As String, PageFolder As String) As String
        Dim Rules = SiteStyles.Rules(Site, PageFolder)
        If Rules = "" Then Return ""
        ' "</style" becomes "<\/style" so the rules cannot close the element early. In CSS, "\/"
        ' still reads as "/". The editor's rules come last, so they win over site rules of equal
        ' specificity.
        Return Regex.Replace(Rules, "</(?=style)", "<\/", RegexOptions.IgnoreCase) &
               "/* the editor's own, after the site's */" & vbLf &
               HostRules & vbLf
    End Function

    ''' <summary>
    ''' The site's extra CSS rules. They are empty if there is no site or if
    ''' reading fails. The result is kept for a minute per site and page folder.
    ''' </summary>
    Public Shared Function Rules(Site As String, PageFolder As String) As String
        If String.IsNullOrEmpty(Site) Then Return ""
        Dim K = Site & "|" & PageFolder
        SyncLock Known
            Dim S As KeyValuePair(Of String, DateTime)
            ' Answers are kept for one minute. Changes on disk show within a minute unless Forget
            ' is called.
            If Known.TryGetValue(K, S) AndAlso DateTime.UtcNow - S.Value < TimeSpan.FromMinutes(1) Then Return S.Key
        End SyncLock
        Dim V = ""
        ' A failure is stored as "" too, so a failing site is not read again for a minute.
        Try : V = Gathered(Site, PageFolder) : Catch Ex As Exception : V = "" : End Try
        SyncLock Known
            ' Past 64 entries, every entry is dropped at once.
            If Known.Count > 64 Then Known.Clear()
            Known(K) = New KeyValuePair(Of String, DateTime)(V, DateTime.UtcNow)
        End SyncLock
        Return V
    End Function

    Private Shared ReadOnly Known As New Dictionary(Of String, KeyValuePair(Of String, DateTime))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Forgets the rules that were kept.
    ''' </summary>
    Public Shared Sub Forget()
        SyncLock Known
            Known.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The style sheets in the order in which they apply: the linked ones first,
    ''' then each Customize.css from the site folder down to the page folder.
    ''' </summary>
    Public Shared Function Sheets(Site As String, PageFolder As String) As List(Of String)
        Dim Linked = SiteStyles.Linked(Site)
        ' With no master page, Linked is already empty, so no Customize.css is gathered either.
        If MasterPage(Site) = "" Then Return Linked
        Dim Extra As New List(Of String)
        Try
            Dim Root = Path.GetFullPath(Site).TrimEnd(Path.DirectorySeparatorChar)
            Dim Where As DirectoryInfo = If(String.IsNullOrEmpty(PageFolder), Nothing, New DirectoryInfo(PageFolder))
            While Where IsNot Nothing AndAlso Where.FullName.TrimEnd(Path.DirectorySeparatorChar).Length >= Root.Length
                Dim Candidate = Path.Combine(Where.FullName, "Customize.css")
                If File.Exists(Candidate) Then Extra.Add(Candidate)
                ' The walk ends at the site root, compared without regard to case.
                If String.Equals(Where.FullName.TrimEnd(Path.DirectorySeparatorChar), Root, StringComparison.OrdinalIgnoreCase) Then Exit While
                Where = Where.Parent
            End While
        Catch Ex As Exception
        End Try
        ' The files were found from the page folder upward. Reversing them puts the site root's
        ' file first and the deepest one last, so the deepest wins at equal specificity.
        Extra.Reverse()
        Linked.AddRange(Extra)
        Return Linked
    End Function

    ''' <summary>
    ''' The style sheets that the master page links with a ~/ address, in their
    ''' order. Print sheets and missing files are left out.
    ''' </summary>
    Public Shared Function Linked(Site As String) As List(Of String)
        Dim V As New List(Of String)
        Dim M = MasterPage(Site)
        If M = "" Then Return V
        For Each Tag As Match In LinkTag.Matches(File.ReadAllText(M))
            ' Only the quoted form media="print" is left out.
            If Regex.IsMatch(Tag.Value, "\bmedia\s*=\s*""print""", RegexOptions.IgnoreCase) Then Continue For
            ' For example, "~/Design/Main.css" becomes Site\Design\Main.css.
            Dim F = Path.Combine(Site, Tag.Groups("path").Value.Replace("/"c, Path.DirectorySeparatorChar))
            If File.Exists(F) Then V.Add(F)
        Next
        Return V
    End Function

    ''' <summary>
    ''' A link tag whose address is a .css file relative to the site root (~/).
    ''' </summary>
    Private Shared ReadOnly LinkTag As New Regex(
        "<link\b(?:%>|[^>])*?~/(?<path>[^""'()\s]+?\.css)(?:%>|[^>])*>",
        RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The site's master page: Design\Site.Master, or else the one with the
    ''' shortest path outside bin and obj. It is empty if finding one fails.
    ''' </summary>
    Public Shared Function MasterPage(Site As String) As String
        Try
            Dim Usual = Path.Combine(Site, "Design", "Site.Master")
            If File.Exists(Usual) Then Return Usual
            ' If no master page is found this is Nothing. The = "" checks treat Nothing as equal
            ' to "".
            Return Directory.EnumerateFiles(Site, "*.Master", SearchOption.AllDirectories) _
                   .Where(Function(One) Not One.Contains(Path.DirectorySeparatorChar & "bin" & Path.DirectorySeparatorChar) AndAlso
                                        Not One.Contains(Path.DirectorySeparatorChar & "obj" & Path.DirectorySeparatorChar)) _
                   .OrderBy(Function(One) One.Length) _
                   .FirstOrDefault()
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' All style sheets in the order in which they apply, each headed by its file name.
    ''' </summary>
    Private Shared Function Gathered(Site As String, PageFolder As String) As String
        Dim Every As New StringBuilder
        For Each Sheet In SiteStyles.Sheets(Site, PageFolder)
            Every.Append("/* ").Append(Path.GetFileName(Sheet)).Append(" */").Append(vbLf)
            ' Each sheet is rebased against its own folder.
            Every.Append(Rebased(File.ReadAllText(Sheet), Sheet, Site)).Append(vbLf)
        Next
        Return Every.ToString()
    End Function

    Private Shared ReadOnly UrlToken As New Regex(
        "url\(\s*(?:""(?<d>[^""]*)""|'(?<s>[^']*)'|(?<u>[^)\s'""]+))\s*\)",
        RegexOptions.IgnoreCase)
    Private Shared ReadOnly HasScheme As New Regex("^[A-Za-z][A-Za-z0-9+.\-]*:")

    ''' <summary>
    ''' Rewrites the relative url() addresses of a sheet so that they start at the site root.
    ''' </summary>
    Public Shared Function Rebased(Css As String, SheetPath As String, Site As String) As String
        If String.IsNullOrEmpty(Css) OrElse Css.IndexOf("url(", StringComparison.OrdinalIgnoreCase) < 0 Then Return Css
        ' The sheet's folder below the site root, part by part. It is Nothing
        ' if the folder lies outside the site, and empty if it is the root.
        Dim Folder As List(Of String) = Nothing
        Try
            Dim Rest = FenreVel.Net48.GetRelativePath(Path.GetFullPath(Site),
                                            Path.GetDirectoryName(Path.GetFullPath(SheetPath)))
            ' "." means the sheet sits at the site root.
            If Rest = "." Then
                Folder = New List(Of String)
            ElseIf (Not Rest.StartsWith("..")) AndAlso Not Path.IsPathRooted(Rest) Then
                ' Each folder part is escaped, so "My Files" becomes "My%20Files".
                Folder = Rest.Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries) _
                             .Select(New Func(Of String, String)(AddressOf Uri.EscapeDataString)).ToList()
            End If
        Catch Ex As Exception
        End Try
        ' A sheet outside the site is returned unchanged.
        If Folder Is Nothing Then Return Css
        Return UrlToken.Replace(Css, Function(Found As Match)
                                         ' The original kind of quote, or none, is kept.
                                         Dim Quote = If(Found.Groups("d").Success, """", If(Found.Groups("s").Success, "'", ""))
                                         Dim New_ = RootedAddress(If(Found.Groups("d").Success, Found.Groups("d").Value,
                                                                 If(Found.Groups("s").Success, Found.Groups("s").Value,
                                                                    Found.Groups("u").Value)), Folder)
                                         If New_ Is Nothing Then Return Found.Value    ' left as it was
                                         Return "url(" & Quote & New_ & Quote & ")"
                                     End Function)
    End Function

    ''' <summary>
    ''' The address, rooted at the site. It is Nothing if the address is empty,
    ''' starts at the root, is a fragment, has a scheme, or leaves the site.
    ''' </summary>
    Private Shared Function RootedAddress(Value As String, Folder As List(Of String)) As String
        ' Addresses like "/x.png", "//host/x.png", "#id" and "data:..." are left as they are.
        If Value = "" OrElse Value.StartsWith("/") OrElse Value.StartsWith("#") OrElse
           HasScheme.IsMatch(Value) Then Return Nothing
        Dim Suffix = ""
        Dim Path_ = Value
        Dim Cut = Value.IndexOfAny(New Char() {"?"c, "#"c})
        ' The query and fragment are kept as they are. For example, "a.png?v=2#x" keeps "?v=2#x".
        If Cut >= 0 Then Suffix = Value.Substring(Cut) : Path_ = Value.Substring(0, Cut)
        If Path_ = "" Then Return Nothing
        Dim Current As New List(Of String)(Folder)
        For Each Share In Path_.Split("/"c)
            If Share = "" OrElse Share = "." Then
                ' Empty parts and "." change nothing.
            ElseIf Share = ".." Then
                ' A ".." above the site root leaves the whole address unchanged.
                If Current.Count = 0 Then Return Nothing
                Current.RemoveAt(Current.Count - 1)
            Else
                ' Unescaping first keeps "a%20b" from being escaped twice, while "a b" becomes
                ' "a%20b".
                Current.Add(Uri.EscapeDataString(Uri.UnescapeDataString(Share)))
            End If
        Next
        ' For a sheet in Design\Css, "../img/x.png" becomes "/Design/img/x.png".
        Return "/" & String.Join("/", Current) & Suffix
    End Function
End Class
