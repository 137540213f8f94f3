Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class SiteFrame
    Private Shared ReadOnly Tags As New Regex("<[^>]*>")
    ''' <summary>
    ''' Each entry holds a value and the UTC time it was stored, so Kept and PageAt can expire it
    ''' after a minute.
    ''' </summary>
    Private Shared ReadOnly Cache As New Dictionary(Of String, KeyValuePair(Of String, Date))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Pages As New Dictionary(Of String, KeyValuePair(Of AspxPage, Date))(StringComparer.OrdinalIgnoreCase)
    Private Sub New()
    End Sub
    Public Shared Function Html(ByVal Site As String,
                                ByVal PageFile As String,
                                ByVal Title As String) As String
        Dim Text As New StringBuilder
        Text.Append("<form onsubmit=""return false"">").Append(vbLf)
        Text.Append("<header>").Append(vbLf)
        Text.Append("<h1 class=""loaded"">").
          Append(SiteTitle(Site)).Append("</h1>").Append(vbLf)
        Text.Append("<h2>").
          Append(Encoded(PlainTitle(SectionTitle(Site, PageFile)))).
          Append("</h2>").Append(vbLf)
        Text.Append("<h3 data-hb-text=""Title"">").
          Append(Encoded(PlainTitle(Title))).
          Append("</h3>").Append(vbLf)
        Text.Append("</header>").Append(vbLf)
        Text.Append("<div id=""Middle""><main><article data-hb-root></article></main></div>").Append(vbLf)
        Text.Append("<footer>").Append(Copyright(Site)).Append("</footer>").Append(vbLf)
        Text.Append("</form>")
        Return Text.ToString
    End Function
    Private Shared Function Encoded(ByVal Words As String) As String
        ' "&" must be replaced first, or the "&" in "&lt;" and "&gt;" would be encoded a second
        ' time.
        Return Words.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function
    ''' <summary>
    ''' Removes line breaks, turns tabs into spaces and strips tags before decoding, so tag-like
    ''' text produced by decoding stays in the title; e.g. "&lt;b&gt;A&lt;/b&gt;" plus a tab plus
    ''' "B" becomes "A B".
    ''' </summary>
    Public Shared Function PlainTitle(ByVal Title As String) As String
        If String.IsNullOrEmpty(Title) Then Return ""
        Dim Sole As String = Title.Replace(vbCr, "").Replace(vbLf, "").
            Replace(vbTab, " ").Trim
        Return SiteSearch.Decoded(Tags.Replace(Sole, "")).Trim
    End Function
    Public Shared Sub Forget()
        SyncLock Cache
            Cache.Clear()
        End SyncLock
        SyncLock Pages
            Pages.Clear()
        End SyncLock
    End Sub
    ''' <summary>
    ''' The lock is released while Make runs, so slow file reads do not block other lookups. Two
    ''' callers may then compute the same key, and the last one stored wins. Failures are stored as
    ''' "" for the same minute.
    ''' </summary>
    Private Shared Function Kept(ByVal Key As String, ByVal Make As Func(Of String)) As String
        SyncLock Cache
            Dim Held As New KeyValuePair(Of String, Date)
            If Cache.TryGetValue(Key, Held) AndAlso
              Date.UtcNow - Held.Value < TimeSpan.FromMinutes(1) Then Return Held.Key
        End SyncLock
        Dim Words As String = ""
        Try
            Words = If(Make(), "")
        Catch ex As Exception
            Words = ""
        End Try
        SyncLock Cache
            ' Past 128 entries the whole cache is dropped rather than evicting single keys.
            If Cache.Count > 128 Then Cache.Clear()
            Cache(Key) = New KeyValuePair(Of String, Date)(Words, Date.UtcNow)
        End SyncLock
        Return Words
    End Function
    ''' <summary>
    ''' Reads the Master directive's CodeBehind attribute. "~/x.vb" or "/x.vb" is resolved from the
    ''' site root, and any other path from the master page's folder. If that file is absent, it
    ''' falls back to the master page name plus ".vb". It returns "" when nothing exists.
    ''' </summary>
    Private Shared Function CodeBehind(ByVal Site As String) As String
        Dim Page As String = SiteStyles.MasterPage(Site)
        If Page = "" Then Return ""
        Dim Folder As String = Path.GetDirectoryName(Page)
        Dim Directive As Match = Regex.Match(File.ReadAllText(Page),
            "<%@\s*Master\b(?<d>.*?)%>",
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Directive.Success Then
            Dim Named As Match = Regex.Match(Directive.Groups("d").Value,
                "\bCodeBehind\s*=\s*""(?<f>[^""]+)""", RegexOptions.IgnoreCase)
            If Named.Success Then
                Dim Laid As String = Named.Groups("f").Value
                ' The local named Path hides IO.Path, which is why the calls below are qualified.
                Dim Path As String = If(Laid.StartsWith("~/") OrElse Laid.StartsWith("/"),
                    IO.Path.Combine(Site, Laid.TrimStart("~"c).TrimStart("/"c).Replace("/"c, IO.Path.DirectorySeparatorChar)),
                    IO.Path.Combine(Folder, Laid.Replace("/"c, IO.Path.DirectorySeparatorChar)))
                If File.Exists(Path) Then Return Path
            End If
        End If
        Return If(File.Exists(Page & ".vb"), Page & ".vb", "")
    End Function
    ''' <summary>
    ''' Matches a Const declaration of Name with an optional As clause and either a quoted string or
    ''' a run of digits. Doubled quotes are unescaped, so "A ""B"" C" yields A "B" C. No match, or
    ''' no code-behind, gives "".
    ''' </summary>
    Private Shared Function MasterConst(ByVal Site As String, ByVal Name As String) As String
        Dim Code As String = CodeBehind(Site)
        If Code = "" Then Return ""
        Dim Found As Match = Regex.Match(File.ReadAllText(Code),
            "\bconst\b[^=\r\n]*?\b" & Regex.Escape(Name) & "\b\s*(?:As\s+\w+\s*)?=\s*(?:""(?<s>(?:[^""]|"""")*)""|(?<n>\d+))",
            RegexOptions.IgnoreCase)
        If Not Found.Success Then Return ""
        Return If(Found.Groups("s").Success,
                  Found.Groups("s").Value.Replace("""""", """"),
                  Found.Groups("n").Value)
    End Function
    Public Shared Function SiteTitle(ByVal Site As String) As String
        If String.IsNullOrEmpty(Site) Then Return ""
        Return Kept("title|" & Site, Function() MasterConst(Site, "SiteTitle"))
    End Function
    Public Shared Function Copyright(ByVal Site As String) As String
        If String.IsNullOrEmpty(Site) Then Return ""
        ' The current year is part of the key, so a notice cached under one year is never reused
        ' under another.
        Return Kept("copyright|" & Site & "|" & Date.Now.Year, Function() CopyrightNotice(Site))
    End Function
    Private Shared Function CopyrightNotice(ByVal Site As String) As String
        Dim Holder As String = MasterConst(Site, "CopyrightHolder")
        If Holder = "" Then Return ""
        Dim Origin As Integer
        Integer.TryParse(MasterConst(Site, "CopyrightOriginYear"), Origin)
        ' A missing or unparsable origin leaves 0, giving the current year alone. A different
        ' origin gives a range such as origin-current.
        Dim Span As String = If(Origin <> 0 AndAlso Origin <> Date.Now.Year,
                                Origin.ToString & "-" & Date.Now.Year.ToString,
                                Date.Now.Year.ToString)
        Return "<p class='Copyright'>&copy;" & Span & " " & Holder &
               "<br /><i>All Rights Reserved</i>" &
               "<br />Site v" & SiteVersion(Site) &
               " &middot; NorbeniaWeb v" & NorbeniaWebVersion(Site) & "</p>"
    End Function
    ''' <summary>
    ''' Uses the first .vbproj by case-insensitive name and its newest built DLL date. Without one
    ''' it uses the code-behind's last write time, and it gives "" on any error.
    ''' </summary>
    Private Shared Function SiteVersion(ByVal Site As String) As String
        Try
            Dim Project As String = Directory.EnumerateFiles(Site, "*.vbproj").
                                    OrderBy(Function(One) One, StringComparer.OrdinalIgnoreCase).
                                    FirstOrDefault
            If Project IsNot Nothing Then
                Dim [When] As Date = BuiltDate(Project)
                If [When] <> Date.MinValue Then Return [When].ToString("yyyy.MM.dd")
            End If
            Dim Page As String = CodeBehind(Site)
            Return If(Page = "", "", File.GetLastWriteTime(Page).ToString("yyyy.MM.dd"))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The DLL name comes from AssemblyName or the project file name. Candidate folders are bin\,
    ''' BaseOutputPath and each OutputPath, each tried for Debug and Release. A path that lacks
    ''' $(Configuration) is also tried with the configuration as a subfolder; e.g. bin\ gives bin\,
    ''' bin\Debug and bin\Release.
    ''' </summary>
    Private Shared Function BuiltDate(ByVal Project As String) As Date
        Dim [When] As Date = Nothing
        Try
            Dim Read As String = File.ReadAllText(Project)
            Dim Title As String = Path.GetFileNameWithoutExtension(Project)
            Dim Folder As String = Path.GetDirectoryName(Project)
            Dim Named As Match = Regex.Match(Read, "<AssemblyName>\s*([^<]+?)\s*</AssemblyName>",
                                             RegexOptions.IgnoreCase)
            Dim Maker As String = (If(Named.Success, Named.Groups(1).Value, Title)) & ".dll"
            Dim Shelter As New List(Of String)
            Dim Based As Match = Regex.Match(Read, "<BaseOutputPath>\s*([^<]+?)\s*</BaseOutputPath>",
                                             RegexOptions.IgnoreCase)
            Dim Places As New List(Of String) From {"bin\"}
            If Based.Success Then Places.Add(Based.Groups(1).Value)
            For Each Point As Match In Regex.Matches(Read, "<OutputPath>\s*([^<]+?)\s*</OutputPath>",
                                                     RegexOptions.IgnoreCase)
                Places.Add(Point.Groups(1).Value)
            Next
            For Each Place As String In Places
                For Each Style As String In {"Debug", "Release"}
                    Dim Mould As String = Place.
                        Replace("$(MSBuildProjectName)", Title).
                        Replace("$(Configuration)", Style)
                    ' Folders still holding another unexpanded property cannot be resolved, so
                    ' they are skipped.
                    If Mould.Contains("$(") Then Continue For
                    Shelter.Add(Mould)
                    If Not Place.Contains("$(Configuration)") Then Shelter.Add(Path.Combine(Mould, Style))
                Next
            Next
            For Each Slot As String In Shelter
                Dim Lodged As String = Path.Combine(Folder, Slot.Replace("/"c, "\"c), Maker)
                ' Keeps the newest write time among the DLLs found. Date.MinValue means none was
                ' found, which SiteVersion tests for.
                If File.Exists(Lodged) Then [When] = If(File.GetLastWriteTime(Lodged) > [When], File.GetLastWriteTime(Lodged), [When])
            Next
        Catch ex As Exception
        End Try
        Return [When]
    End Function
    ''' <summary>
    ''' Uses the newest .vb file in a fixed subfolder beside the master page. If that folder is
    ''' missing, empty or fails to read, it gives "Unknown".
    ''' </summary>
    Private Shared Function NorbeniaWebVersion(ByVal Site As String) As String
        Try
            Dim [Shared] As String = Path.Combine(Path.GetDirectoryName(SiteStyles.MasterPage(Site)), "NorbeniaWeb")
            If Directory.Exists([Shared]) Then
                Dim [When] As Date = Directory.EnumerateFiles([Shared], "*.vb").
                    Select(Function(One) File.GetLastWriteTime(One)).DefaultIfEmpty.Max
                If [When] <> Date.MinValue Then Return [When].ToString("yyyy.MM.dd")
            End If
        Catch ex As Exception
        End Try
        Return "Unknown"
    End Function
    ''' <summary>
    ''' Returns "" when the page sets Published to False; a missing flag counts as published. It
    ''' climbs at most 64 levels through ParentOf and stops at the root or a Home page. It takes the
    ''' Title of the first SectionHeader page whose own parent exists and is not Home, so a header
    ''' directly under Home yields "".
    ''' </summary>
    Public Shared Function SectionTitle(ByVal Site As String, ByVal PageFile As String) As String
        If String.IsNullOrEmpty(Site) OrElse String.IsNullOrEmpty(PageFile) Then Return ""
        Try
            ' Only the primary separator is trimmed, so Root matches ParentOf's prefix test on
            ' full paths.
            Dim Root As String = Path.GetFullPath(Site).TrimEnd(Path.DirectorySeparatorChar)
            Dim Down As String = Path.GetFullPath(PageFile)
            Dim Shown As AspxPage = PageAt(Down)
            Dim ShownOn As Boolean? = Shown?.GetBoolean("Published")
            If ShownOn.GetValueOrDefault(True) = False Then Return ""
            For Rise As Integer = 1 To 64
                Dim Folder As String = ParentOf(Root, Down)
                If Folder = "" OrElse IsHome(Folder) Then Return ""
                Dim Aloft As AspxPage = PageAt(Folder)
                Dim Edged As Boolean? = Aloft?.GetBoolean("SectionHeader")
                If Edged.GetValueOrDefault(False) Then
                    Dim Beyond As String = ParentOf(Root, Folder)
                    If Beyond <> "" AndAlso IsHome(Beyond) = False Then Return Aloft.GetString("Title")
                End If
                Down = Folder
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Uses the same one-minute scheme as Kept, but the lock is held only around the dictionary.
    ''' Nothing results from AspxPage.Read are cached too, and more than 256 entries clears the
    ''' dictionary.
    ''' </summary>
    Private Shared Function PageAt(ByVal PageFile As String) As AspxPage
        SyncLock Pages
            Dim Held As New KeyValuePair(Of AspxPage, Date)
            If Pages.TryGetValue(PageFile, Held) AndAlso
              Date.UtcNow - Held.Value < TimeSpan.FromMinutes(1) Then Return Held.Key
        End SyncLock
        Dim Page As AspxPage = AspxPage.Read(PageFile)
        SyncLock Pages
            If Pages.Count > 256 Then Pages.Clear()
            Pages(PageFile) = New KeyValuePair(Of AspxPage, Date)(Page, Date.UtcNow)
        End SyncLock
        Return Page
    End Function
    Private Shared Function IsHome(ByVal PageFile As String) As Boolean
        Dim Page As AspxPage = PageAt(PageFile)
        Return Page IsNot Nothing AndAlso
               Page.GetBoolean("Home").GetValueOrDefault(False)
    End Function
    ''' <summary>
    ''' A page other than Default.aspx climbs to its own folder's Default.aspx, or "" if there is
    ''' none. A Default.aspx climbs to the nearest ancestor folder under Root that has one. The Root
    ''' test is a case-insensitive prefix match on the path text.
    ''' </summary>
    Private Shared Function ParentOf(ByVal Root As String,
                                     ByVal PageFile As String) As String
        Dim Folder As String = Path.GetDirectoryName(PageFile)
        If Folder Is Nothing Then Return ""
        If String.Equals(Path.GetFileName(PageFile), "Default.aspx",
                         StringComparison.OrdinalIgnoreCase) = False Then
            Dim SameFolder As String = Path.Combine(Folder, "Default.aspx")
            Return If(File.Exists(SameFolder), SameFolder, "")
        End If
        Dim Above As DirectoryInfo = Directory.GetParent(Folder)
        While Above IsNot Nothing AndAlso
          Above.FullName.TrimEnd(Path.DirectorySeparatorChar).StartsWith(Root, StringComparison.OrdinalIgnoreCase)
            Dim Page As String = Path.Combine(Above.FullName, "Default.aspx")
            If File.Exists(Page) Then Return Page
            Above = Above.Parent
        End While
        Return ""
    End Function
End Class
