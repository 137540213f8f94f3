Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports FenreVel

Public MustInherit Class WebSite_Basic

    ' how the pages of a folder are sorted when shown
    Public Property Shows As SiteSorts = SiteSorts.Site

    ' guards the items, the folders and the pending changes
    Protected ReadOnly Gate As New Object

    ' the items of the project file, by kind
    Protected ReadOnly Items As New Dictionary(Of String, HashSet(Of String))(System.StringComparer.OrdinalIgnoreCase)

    ' the items that are in the project through a wildcard
    Protected ReadOnly Covered As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)

    ' the folders that hold items
    Protected ReadOnly Folders As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)

    ' the items that depend on another item, keyed by that item
    Protected ReadOnly Dependents As New Dictionary(Of String, List(Of String))(System.StringComparer.OrdinalIgnoreCase)

    ' the changes not yet written to the project file, in the order they were made
    Protected ReadOnly Pending As New List(Of ItemChange)

    ' when the project file was last read and its length then
    Private LoadedWrite As Date
    Private LoadedLength As Long

    ' the published address, worked out once
    Private _PublishedAddress As String = ""
    ' guards the published address
    Private ReadOnly AddressGate As New Object

    ' the page in each folder that holds the page
    Public Const PageName As String = "Default.aspx"

    ' what each page file says, kept until the file changes
    Private ReadOnly Said As New Dictionary(Of String, PageSays)(System.StringComparer.OrdinalIgnoreCase)

    ' reads the items of the project file
    Protected MustOverride Sub LoadItems()

    ' writes the pending changes to the project file, returns "" if it went ok or the error
    Protected MustOverride Function WriteItems() As String

    ' the kind of item a file is in the project file, and what it depends on
    Protected MustOverride Function KindFor(ByVal RelativePath As String, ByRef DependentUpon As String) As String

    ' the websites open in this session, keyed by their root
    Private Shared ReadOnly Opened As New Dictionary(Of String, WebSite_Basic)(System.StringComparer.OrdinalIgnoreCase)
    ' keeps the opening from fighting itself
    Private Shared ReadOnly OpenGate As New Object
    ' lock for the websites open
    Private Shared ReadOnly OpenedLock As New Object
    ''' <summary>
    ''' a shared field initialiser, so Listen runs once, when the class is first used
    ''' </summary>
    Private Shared ReadOnly Mends As Boolean = StartMending()

    ' names a folder can't have on Windows, and the order prefix of a folder name
    Private Shared ReadOnly DeviceName As Regex = New Regex("^(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly OrderPrefix As Regex = New Regex("^[0-9][0-9.\-]*\.", RegexOptions.Compiled)

    Private Shared Function StartMending() As Boolean

        SiteMender.Listen()
        Return True

    End Function

    ' gets the website at Site,
    ' returns the site or Nothing if not a site
    Public Shared Function Open(ByVal Site As String) As WebSite_Basic

        If String.IsNullOrWhiteSpace(Site) Then Return Nothing

        Dim SiteRoot As String
        Dim Project As String

        Try
            ' the root is made full and without a trailing separator so "C:\Site\" and "C:\Site"
            ' find the same kept site
            SiteRoot = Trimmed(Site)
            If Reach.IsSilent(SiteRoot) OrElse Not Directory.Exists(SiteRoot) Then Return Nothing
        Catch
            Return Nothing
        End Try

        '   checks it is one and where the project is that holds all its pages
        Project = Websites.ProjectIn(SiteRoot)
        If Project = "" Then Return Nothing

        ' OpenGate is held for the whole open so two opens of one root cannot both make and load a
        ' site; OpenedLock is held only briefly, so IsKept, Forget and ForgetUnder do not wait on
        ' a load
        SyncLock OpenGate

            '   the website kept already is given back unless its project file has changed since
            Dim Known As WebSite_Basic = Nothing
            SyncLock OpenedLock
                Opened.TryGetValue(SiteRoot, Known)
            End SyncLock
            If Known IsNot Nothing Then
                ' a kept site with pending changes is given back even if its project file changed,
                ' so those changes are not dropped by a reload; Save then refuses to write over
                ' the newer file
                If Known.Dirty OrElse Not Known.FileChangedSinceLoad Then Return Known
                '   was read from an older project file, so made again
                SyncLock OpenedLock
                    Opened.Remove(SiteRoot)
                End SyncLock
            End If

            '   else made new, by the kind of project file
            Dim Website As WebSite_Basic = Nothing
            If Project.EndsWith(".vbproj", System.StringComparison.OrdinalIgnoreCase) OrElse
                Project.EndsWith(".csproj", System.StringComparison.OrdinalIgnoreCase) Then
                Website = New WebSite_VisualStudio2022(SiteRoot, Project)
            End If
            ' only .vbproj and .csproj projects make a site, any other project file gives Nothing
            If Website Is Nothing Then Return Nothing

            Try
                Website.Load()
            Catch ex As Exception
                ' a site that fails to load is not kept, so the next open tries again
                Return Nothing
            End Try

            '   the sort comes from the folder settings, and reading it cannot stop the website opening
            Try
                Website.Shows = SortNamed(New Folder_Settings(SiteRoot).SiteSort())
            Catch ex As Exception
            End Try
            SyncLock OpenedLock
                ' kept before Background is started for the root
                Opened(SiteRoot) = Website
            End SyncLock
            SiteMender.Background(SiteRoot)
            Return Website

        End SyncLock

    End Function

    ' whether the website is open
    Friend Shared Function IsKept(ByVal Site As String) As Boolean

        Try
            SyncLock OpenedLock
                Return Opened.ContainsKey(Trimmed(Site))
            End SyncLock
        Catch ex As Exception
            Return False
        End Try

    End Function

    ' forgets every open website within Folder, returns the roots forgotten
    Public Shared Function ForgetUnder(ByVal Folder As String) As List(Of String)

        Dim Forgotten As New List(Of String)
        If String.IsNullOrWhiteSpace(Folder) Then Return Forgotten
        Try
            SyncLock OpenedLock
                ' the keys are copied so sites can be removed during the loop
                For Each Site As String In Opened.Keys.ToList
                    If FileChanges.Within(Site, Folder) Then
                        Opened.Remove(Site)
                        Forgotten.Add(Site)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
        End Try
        Return Forgotten

    End Function

    ' the sort of the name given, or Site if it names none
    Public Shared Function SortNamed(ByVal Name As String) As SiteSorts

        Dim Value As SiteSorts

        If System.Enum.TryParse(Of SiteSorts)(If(Name, "").Trim, True, Value) AndAlso
           System.Enum.IsDefined(GetType(SiteSorts), Value) Then Return Value

        Return SiteSorts.Site

    End Function

    ' the pages under Folder in the order the website shows them
    Public Function PagesShown(ByVal Folder As String) As IList(Of String)

        Dim Found As IList(Of String) = PagesUnder(Folder)
        '   a single page, or none, has no order
        If Shows = SiteSorts.Site OrElse Found.Count < 2 Then Return Found

        Try
            Select Case Shows
                Case SiteSorts.Title
                    '   by the title, with the name only as a breaker for two that are the same
                    Return Found.OrderBy(Function(One) TitleOf(One), System.StringComparer.CurrentCultureIgnoreCase).
                                     ThenBy(Function(One) System.IO.Path.GetFileName(Trimmed(One)), System.StringComparer.OrdinalIgnoreCase).ToList
                Case SiteSorts.Name
                    '   by the name of the folder alone
                    Return Found.OrderBy(Function(One) System.IO.Path.GetFileName(Trimmed(One)), System.StringComparer.OrdinalIgnoreCase).ToList
                Case Else
                    '   by the latest of when the page occurred, was posted or last updated
                    Return Found.OrderBy(Function(One) LatestDateOf(One)).ThenBy(Function(One) System.IO.Path.GetFileName(Trimmed(One)), System.StringComparer.OrdinalIgnoreCase).ToList
            End Select
        Catch ex As Exception
            '   if something is wrong, show them as they come
        End Try
        Return Found

    End Function

    ' the latest of the time that the page occurred, was posted and last updated
    Public Function LatestDateOf(ByVal Page As String) As Date

        Try
            Dim Says As PageSays = SaidBy(PageFileOf(Page))
            ' Nothing is the earliest possible date, so a missing page sorts first
            If Says Is Nothing Then Return Nothing
            Dim Latest As Date = Says.Posted
            If Says.Occurred > Latest Then Latest = Says.Occurred
            If Says.Updated > Latest Then Latest = Says.Updated
            Return Latest
        Catch ex As Exception
            '   if nothing then goes first
        End Try
        Return Nothing
    End Function

    ' forgets the website whatever its state, so it is read again next time
    Public Shared Sub Forget(ByVal Site As String)
        If String.IsNullOrWhiteSpace(Site) Then Exit Sub
        Try
            SyncLock OpenedLock
                Opened.Remove(Trimmed(Site))
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub New(ByVal NewRoot As String, ByVal NewProjectFile As String)
        _Root = Trimmed(NewRoot)
        _Name = Path.GetFileName(Root)
        _ProjectFile = NewProjectFile
    End Sub

    ' the root folder of the website
    Public ReadOnly Property Root As String

    ' the name of the root folder
    Public ReadOnly Property Name As String

    ' the project file that holds the items of the website
    Public ReadOnly Property ProjectFile As String

    ' whether there are changes not yet saved
    Public ReadOnly Property Dirty As Boolean
        Get
            SyncLock Gate
                Return Pending.Count > 0
            End SyncLock
        End Get
    End Property

    ' raised when the items of the website have changed
    Public Event Changed As EventHandler

    ' reads the project file again, dropping the pending changes
    Protected Sub Load()

        SyncLock Gate
            Items.Clear()
            Covered.Clear()
            Folders.Clear()
            Dependents.Clear()
            ' loading drops pending changes; callers reload only when nothing is pending or after
            ' the changes are written
            Pending.Clear()
            Dim Info As New FileInfo(ProjectFile)
            ' the time and length are taken before LoadItems reads, so a write that lands during
            ' the read leaves the stamp older and is seen as a change later
            LoadedWrite = Info.LastWriteTimeUtc
            LoadedLength = Info.Length
            LoadItems()
        End SyncLock

    End Sub

    ' whether the project file has changed since it was read
    Protected Function FileChangedSinceLoad() As Boolean

        Try
            Dim Info As New FileInfo(ProjectFile)
            ' a missing file, or one that cannot be checked, counts as changed, so Save will not
            ' write it and Open makes the site again
            Return Not Info.Exists OrElse Info.LastWriteTimeUtc <> LoadedWrite OrElse Info.Length <> LoadedLength
        Catch ex As Exception
            Return True
        End Try

    End Function

    ' notes an item of the project file, with its folders and what it depends on
    Protected Sub Noted(ByVal Kind As String, ByVal RelativePath As String, ByVal ByWildcard As Boolean, ByVal DependentUpon As String)

        If String.IsNullOrWhiteSpace(Kind) OrElse String.IsNullOrWhiteSpace(RelativePath) Then Exit Sub
        Dim Clean As String = RelativePath.Replace("/"c, "\"c).Trim.TrimEnd("\"c)
        If Clean = "" Then Exit Sub

        Dim Known As HashSet(Of String) = Nothing
        If Not Items.TryGetValue(Kind, Known) Then
            Known = New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
            Items(Kind) = Known
        End If
        Known.Add(Clean)
        If ByWildcard Then Covered.Add(Clean)

        ' a Folder item counts itself as a folder, any other item its containing folder;
        ' "a\b\c.aspx" adds "a\b" and then "a"
        Dim Folder As String = If(String.Equals(Kind, "Folder", System.StringComparison.OrdinalIgnoreCase), Clean, FolderOf(Clean))
        While Folder <> ""
            ' once a folder is already known all its parents are too, so the walk stops there
            If Not Folders.Add(Folder) Then Exit While
            Folder = FolderOf(Folder)
        End While

        If Not String.IsNullOrEmpty(DependentUpon) Then
            ' DependentUpon is relative to the item's own folder: "Contents\P\Default.aspx.vb"
            ' depending on "Default.aspx" is keyed by "Contents\P\Default.aspx"
            Dim Master As String = Joined(FolderOf(Clean), DependentUpon)
            Dim Dependent As List(Of String) = Nothing
            If Not Dependents.TryGetValue(Master, Dependent) Then
                Dependent = New List(Of String)
                Dependents(Master) = Dependent
            End If
            Dependent.Add(Clean)
        End If

    End Sub

    ' the path within the website, "" if outside it or the root itself
    Public Function RelativeTo(ByVal FullPath As String) As String

        If String.IsNullOrWhiteSpace(FullPath) Then Return ""
        Dim Full As String
        Try
            ' GetFullPath resolves ".." parts, so "Root\..\x" is outside the website
            Full = Path.GetFullPath(FullPath.Trim).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Catch ex As Exception
            Return ""
        End Try
        ' the root itself, and the root with a separator, give ""
        If Full.Length <= Root.Length + 1 Then Return ""
        If Not Full.StartsWith(Root & Path.DirectorySeparatorChar, System.StringComparison.OrdinalIgnoreCase) Then Return ""
        ' written as the project file writes its items, with backslashes, where the system's own
        ' separator is another
        Return Full.Substring(Root.Length + 1).Replace(Path.DirectorySeparatorChar, "\"c)

    End Function

    ' the full path of a path within the website
    Public Function FullPathOf(ByVal RelativePath As String) As String

        ' a leading separator is trimmed because Path.Combine keeps only a rooted second path
        Return Path.Combine(Root, If(RelativePath, "").Replace("/"c, "\"c).TrimStart("\"c).Replace("\"c, Path.DirectorySeparatorChar))

    End Function

    ' whether the path is the website or within it
    Public Function Holds(ByVal FullPath As String) As Boolean

        If String.IsNullOrWhiteSpace(FullPath) Then Return False
        Try
            Dim Full As String = Trimmed(FullPath)
            Return String.Equals(Full, Root, System.StringComparison.OrdinalIgnoreCase) OrElse
                   Full.StartsWith(Root & Path.DirectorySeparatorChar, System.StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ' the folder of a relative path, "" at the root
    Protected Shared Function FolderOf(ByVal RelativePath As String) As String

        Dim Last As Integer = RelativePath.LastIndexOf("\"c)
        If Last >= 0 Then Return RelativePath.Substring(0, Last)
        Return ""

    End Function

    ' a relative path joined to a name
    Protected Shared Function Joined(ByVal Folder As String, ByVal Name As String) As String

        If Folder <> "" Then Return Folder & "\" & Name
        Return Name

    End Function

    ' whether Below is Folder or under it
    Protected Shared Function Beneath(ByVal Below As String, ByVal Folder As String) As Boolean

        If Folder = "" Then Return True
        Return String.Equals(Below, Folder, System.StringComparison.OrdinalIgnoreCase) OrElse
               Below.StartsWith(Folder & "\", System.StringComparison.OrdinalIgnoreCase)

    End Function

    ' the full path without a trailing separator, except for a drive
    Protected Shared Function Trimmed(ByVal Folder As String) As String

        Dim Full As String = Path.GetFullPath(Folder.Trim).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' "C:" alone means the current folder on that drive, so the separator is kept for a drive
        ' root
        If Full.Length = 2 AndAlso Full(1) = ":"c Then Full &= Path.DirectorySeparatorChar
        Return Full

    End Function

    ' the scheme and domain the website is published to, "" if not known
    Public ReadOnly Property PublishedAddress As String
        Get
            SyncLock AddressGate
                ' only a found address is kept, so an empty result is looked for again on the next
                ' get
                If _PublishedAddress = "" Then
                    Dim Found As String = FromProfiles(ProfileFolders())
                    ' the master page constant is tried before the folder settings
                    If Found = "" Then Found = AddressWithoutProject(Root)
                    _PublishedAddress = Found
                End If
                Return _PublishedAddress
            End SyncLock
        End Get
    End Property

    ' the folders of the website that hold publish profiles
    Protected Overridable Function ProfileFolders() As IEnumerable(Of String)

        ' with no profile folders, a site gets its address from its master page or folder settings
        ' alone
        Return Array.Empty(Of String)()

    End Function

    ' keeps the address typed as the published address, returns the domain kept or ""
    Public Function Remember(ByVal Typed As String) As String

        Dim Domain As String = Store(Root, Typed)
        If Domain <> "" Then
            SyncLock AddressGate
                _PublishedAddress = Domain
            End SyncLock
        End If
        Return Domain

    End Function

    ' keeps the scheme and domain of what is typed in the site's folder settings, returns it or "" if not kept
    Shared Function Store(ByVal Site As String, ByVal Typed As String) As String

        '   to the bare domain, so a path typed with it isn't saved
        Dim Domain As String = SchemeAndHost(Typed)
        If Domain = "" Then Return ""
        Try
            Dim Settings As New Folder_Settings(Site)
            Settings.SetPublishedAddress(Domain)
            ' a settings file that fails to save gives "", and the address is not kept
            If Not Settings.Save Then Return ""
        Catch ex As Exception
            Return ""
        End Try
        Return Domain

    End Function

    ' the published address of a site without a publish profile, from its master page or else its folder settings
    Public Shared Function AddressWithoutProject(ByVal Site As String) As String

        Dim FromBase As String = FromSiteBase(Site)
        If FromBase <> "" Then Return FromBase
        Try
            Return SchemeAndHost(New Folder_Settings(Site).PublishedAddress())
        Catch
            Return ""
        End Try

    End Function

    ' the scheme and domain of an http or https address, else ""
    Shared Function SchemeAndHost(ByVal Text As String) As String

        Try
            If String.IsNullOrWhiteSpace(Text) Then Return ""
            Dim Address As Uri = Nothing
            If Not Uri.TryCreate(Text.Trim, UriKind.Absolute, Address) Then Return ""
            If Address.Scheme <> Uri.UriSchemeHttp AndAlso Address.Scheme <> Uri.UriSchemeHttps Then Return ""
            ' an address with a user name or password in it is refused
            If Address.Host = "" OrElse Address.UserInfo <> "" Then Return ""
            '   this alone is the scheme and domain
            Return Address.GetLeftPart(UriPartial.Authority)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ' the published domain from the publish profiles, one published by MSDeploy first
    Private Function FromProfiles(ByVal Folders As IEnumerable(Of String)) As String

        Try
            '   ordered by the file name so the same profile always wins
            Dim Profiles As New List(Of String)
            For Each Folder As String In Folders
                Dim Profile As String = Path.Combine(Root, Folder)
                If Directory.Exists(Profile) Then Profiles.AddRange(Directory.GetFiles(Profile, "*.pubxml"))
            Next
            Dim Service As String = ""
            ' a profile published by MSDeploy wins at once; else the first by file name with an
            ' address
            For Each File As String In Profiles.OrderBy(Function(One) One, StringComparer.OrdinalIgnoreCase)
                Dim fileText As String = System.IO.File.ReadAllText(File)
                Dim data As String = Regex.Match(fileText, "<SiteUrlToLaunchAfterPublish>\s*([^<]*?)\s*</SiteUrlToLaunchAfterPublish>", RegexOptions.IgnoreCase).Groups(1).Value
                ' the address in the profile is XML text, so entities are decoded before it is
                ' read
                Dim domain As String = SchemeAndHost(System.Net.WebUtility.HtmlDecode(data))
                If domain = "" Then Continue For
                If Regex.IsMatch(fileText, "<WebPublishMethod>\s*MSDeploy\s*</WebPublishMethod>", RegexOptions.IgnoreCase) Then Return domain
                If Service = "" Then Service = domain
            Next
            Return Service
        Catch ex As Exception
        End Try
        Return ""

    End Function

    ' the domain in the SiteBase constant of the site's master page code, "" if none
    Private Shared Function FromSiteBase(ByVal Site As String) As String

        Try
            ' only the root and the folders directly in it are looked in, and the named folders
            ' and those starting with a dot or underscore are passed over
            Dim Places As New List(Of String) From {Site}
            For Each Folder As String In Directory.EnumerateDirectories(Site)
                Dim FolderName As String = Path.GetFileName(Folder)
                If Not FolderName.StartsWith(".") AndAlso Not FolderName.StartsWith("_") AndAlso
                   Not {"bin", "obj", "packages", "node_modules", "App_Data", "Scripts"}.Contains(FolderName, StringComparer.OrdinalIgnoreCase) Then
                    Places.Add(Folder)
                End If
            Next
            For Each Place As String In Places
                For Each Master As String In Directory.EnumerateFiles(Place, "*.Master.*").OrderBy(Function(One) One, StringComparer.OrdinalIgnoreCase)
                    Dim Extension As String = Path.GetExtension(Master)
                    If Extension.Equals(".vb", StringComparison.OrdinalIgnoreCase) OrElse Extension.Equals(".cs", StringComparison.OrdinalIgnoreCase) Then
                        ' master code files over 2 MiB are not read
                        If New FileInfo(Master).Length <= 2097152 Then
                            ' the first quoted value after "=" on a const line naming SiteBase, in
                            ' a .vb or .cs master code file
                            Dim Found As Match = Regex.Match(File.ReadAllText(Master), "\bconst\b[^=\r\n]*?\bSiteBase\b[^=\r\n]*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
                            If Found.Success Then
                                Dim Domain As String = SchemeAndHost(Found.Groups(1).Value)
                                If Domain <> "" Then Return Domain
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
        Return ""

    End Function

    ' the web address of the page in Folder, "" if not known
    Public Function PageAddress(ByVal Folder As String) As String

        Return PageAddress(PublishedAddress, Root, Folder)

    End Function

    ' the web address of the page in Folder of the site at Site published at Address, "" if not known
    Public Shared Function PageAddress(ByVal Address As String, ByVal Site As String, ByVal Folder As String) As String

        Try
            If Address = "" OrElse String.IsNullOrWhiteSpace(Site) OrElse String.IsNullOrWhiteSpace(Folder) Then Return ""

            ' Trimmed on both, so a trailing separator on either gives the same relative path
            Dim Relative As String = FenreVel.Net48.GetRelativePath(Trimmed(Site), Trimmed(Folder))
            '   the root of the website has the address as it is
            If Relative = "." Then Return Address & "/"

            '   a folder outside the site has no address
            If Relative = ".." OrElse Relative.StartsWith(".." & Path.DirectorySeparatorChar) OrElse Path.IsPathRooted(Relative) Then Return ""

            Return Address & "/" & String.Join("/", Relative.Split(Path.DirectorySeparatorChar,
                                                                     Path.AltDirectorySeparatorChar).
                                                       Select(Function(One) Uri.EscapeDataString(One))) & "/"
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ' the folders of the website that hold its pages
    Public Function Roots() As IList(Of String)

        Dim Found As New List(Of String)

        For Each Entry As String In {"Contents", "Content", "Design", "Gateways"}
            Dim Path As String = System.IO.Path.Combine(Root, Entry)
            If Directory.Exists(Path) Then
                ' Content is taken only when Contents is not there; Design and Gateways are taken
                ' whenever they are there
                If Entry <> "Content" OrElse Found.Count <= 0 Then Found.Add(Path)
            End If
        Next

        Return Found

    End Function

    ' whether the folder is a page of the website, so not its root nor outside it and with a page file
    Public Function IsPage(ByVal Folder As String) As Boolean

        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return False
            Dim Full As String = Trimmed(Folder)
            ' the root is never a page, even with a page file
            If String.Equals(Full, Root, System.StringComparison.OrdinalIgnoreCase) OrElse Not Holds(Full) Then Return False
            Return File.Exists(Path.Combine(Full, PageName))
        Catch ex As Exception
            Return False
        End Try

    End Function

    ' the pages under Folder, in the order their parent page sets
    Public Function PagesUnder(ByVal Folder As String) As IList(Of String)

        Dim Found As New List(Of String)
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not Holds(Folder) Then Return Found
            GatherPages(New DirectoryInfo(Trimmed(Folder)), Found, 0)
        Catch ex As Exception
        End Try
        '   the directory enumeration order is not the name order, so sorted by name first
        Found.Sort(StringComparer.OrdinalIgnoreCase)
        Return InOrder(Folder, Found)

    End Function

    ' whether Folder has any pages beneath it, without gathering them
    Public Function HasPagesUnder(ByVal Folder As String) As Boolean

        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not Holds(Folder) Then Return False
            Return AnyPage(New DirectoryInfo(Trimmed(Folder)), 0)
        Catch ex As Exception
        End Try
        Return False

    End Function

    ' same as GatherPages except this returns whether one was found
    Private Function AnyPage(ByVal Where As DirectoryInfo, ByVal Depth As Integer) As Boolean

        ' the same depth limit as GatherPages, so HasPagesUnder agrees with PagesUnder
        If Depth > 8 Then Return False
        For Each NewTarget As DirectoryInfo In Where.EnumerateDirectories
            If Websites.IsUnlisted(NewTarget) Then Continue For
            If File.Exists(Path.Combine(NewTarget.FullName, PageName)) OrElse AnyPage(NewTarget, Depth + 1) Then Return True
        Next
        Return False

    End Function

    ' the pages found, arranged by what the parent page sets for them
    Private Function InOrder(ByVal Parent As String, ByVal Found As List(Of String)) As IList(Of String)

        If Found.Count < 2 Then Return Found
        Try
            Dim Says As PageSays = Nothing
            Dim ParentPage As String = Path.Combine(Trimmed(Parent), PageName)
            If File.Exists(ParentPage) Then Says = SaidBy(ParentPage)
            Dim ChildSort As ChildSorts = If(Says Is Nothing, ChildSorts.ByFolder, Says.ChildSort)
            Dim Reversed As Boolean = Says IsNot Nothing AndAlso Says.Reverse
            ' with the Site sort the pages keep name order, reversed if the parent says so
            If ChildSort = ChildSorts.ByFolder Then
                If Reversed Then Found.Reverse()
                Return Found
            End If
            Dim Page As New List(Of OrderEntry)
            For Each One As String In Found
                Dim Child As PageSays = SaidBy(PageFileOf(One))
                ' a child without a page file sorts with order 0 and the earliest possible date
                Page.Add(New OrderEntry(One, TitleOf(One), If(Child Is Nothing, 0, Child.PageOrder),
                                         If(Child Is Nothing, Date.MinValue, PageOrdering.Earliest(Child.Occurred, Child.Posted)), Nothing))
            Next
            ' Remainder is Name when the parent has no page file
            Return PageOrdering.Sorted(Page, ChildSort, If(Says Is Nothing, ChildSorts.ByFolder, Says.Remainder), Reversed).Select(Function(One) One.Path).ToList
        Catch
            Return Found
        End Try

    End Function

    ' gathers the pages beneath Where, not looking under a page
    Private Sub GatherPages(ByVal Where As DirectoryInfo, ByVal Found As List(Of String), ByVal Depth As Integer)

        ' pages are looked for at most nine folders below Where; a page folder is not looked into,
        ' its own pages are found through PagesUnder of that page
        If Depth > 8 Then Exit Sub
        For Each Item As DirectoryInfo In Where.EnumerateDirectories
            If Websites.IsUnlisted(Item) Then Continue For
            If File.Exists(Path.Combine(Item.FullName, PageName)) Then
                Found.Add(Item.FullName)
            Else
                GatherPages(Item, Found, Depth + 1)
            End If
        Next

    End Sub

    ' the folders and then the files directly in Folder, each by name
    Public Function EntriesUnder(ByVal Folder As String) As IList(Of String)

        Dim Found As New List(Of String)
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not Holds(Folder) Then Return Found
            Dim Here As New DirectoryInfo(Trimmed(Folder))
            ' folders first, then files, each group by full path
            Found.AddRange(Here.EnumerateDirectories.Where(Function(One) Not Websites.IsUnlisted(One)).
                                                     Select(Function(One) One.FullName).
                                                     OrderBy(Function(One) One, StringComparer.OrdinalIgnoreCase))
            Found.AddRange(Here.EnumerateFiles.Where(Function(One) Not Websites.IsUnlisted(One)).
                                               Select(Function(One) One.FullName).
                                               OrderBy(Function(One) One, StringComparer.OrdinalIgnoreCase))
        Catch ex As Exception
        End Try
        Return Found

    End Function

    ' what the page file says, kept until the file changes, Nothing if there is no file
    Private Function SaidBy(ByVal PageFile As String) As PageSays

        Dim FileInfo As New FileInfo(PageFile)
        If Not FileInfo.Exists Then Return Nothing

        '   what it says is already known if the file is unchanged since
        SyncLock Said
            Dim Known As PageSays = Nothing
            ' a kept entry is used only while the file's write time is unchanged
            If Said.TryGetValue(PageFile, Known) AndAlso Known.Written = FileInfo.LastWriteTimeUtc Then Return Known
        End SyncLock

        Dim Says As New PageSays With {.Written = FileInfo.LastWriteTimeUtc}
        ' the file is read outside the lock, so two threads may both read it; the later one is
        ' kept
        Dim Page As AspxPage = AspxPage.Read(PageFile)

        ' a page that cannot be read keeps the defaults: no title, order 0, no dates, Site sort,
        ' not reversed, published
        If Page IsNot Nothing Then
            Says.Title = Page.GetString("Title").Trim
            Says.Thumbnail = Page.GetString("ThumbnailPath").Trim
            Says.PageOrder = If(Page.GetInteger("PageOrder"), 0)
            Says.Occurred = If(Page.GetDate("Occurred"), Date.MinValue)
            Says.Posted = If(Page.GetDate("Posted"), Date.MinValue)
            Says.Updated = If(Page.GetDate("Updated"), Date.MinValue)
            Says.ChildSort = Page.GetChildSort("ChildSortOrder", ChildSorts.ByFolder)
            Says.Remainder = Page.GetChildSort("ChildSortOrderDefault", ChildSorts.ByFolder)
            Says.Reverse = Page.GetBoolean("ReverseChildPages").GetValueOrDefault(False)
            Says.Published = Page.GetBoolean("Published").GetValueOrDefault(True)
        End If

        SyncLock Said
            ' the whole cache is dropped past 8192 entries, which bounds its size
            If Said.Count > 8192 Then Said.Clear()
            Said(PageFile) = Says
        End SyncLock
        Return Says

    End Function

    ' the page file of a page folder, or what is sent if not a folder
    Private Shared Function PageFileOf(ByVal Page As String) As String

        Return If(Directory.Exists(Page), Path.Combine(Trimmed(Page), PageName), Page)

    End Function

    ' the title of the page, else made from its folder name
    Public Function TitleOf(ByVal Page As String) As String

        If String.IsNullOrWhiteSpace(Page) Then Return ""
        Dim Source As String
        Dim Name As String
        Try
            Source = PageFileOf(Page)
            Name = Path.GetFileName(Path.GetDirectoryName(Source))
        Catch ex As Exception
            Return ""
        End Try
        Dim Fallback As String = Untitled(Name)
        Try
            Dim Says As PageSays = SaidBy(Source)
            Return If(Says Is Nothing OrElse Says.Title = "", Fallback, Says.Title)
        Catch ex As Exception
            Return Fallback
        End Try

    End Function

    ' whether the page is published
    Public Function IsPublished(ByVal Page As String) As Boolean

        If String.IsNullOrWhiteSpace(Page) Then Return True
        Try
            Dim Says As PageSays = SaidBy(PageFileOf(Page))
            Return Says Is Nothing OrElse Says.Published
        Catch ex As Exception
            Return True
        End Try

    End Function

    ' the full path of the page's thumbnail, "" if none or not within the website
    Public Function ThumbnailOf(ByVal Page As String) As String

        If String.IsNullOrWhiteSpace(Page) Then Return ""
        Try
            Dim Source As String = PageFileOf(Page)
            Dim Says As PageSays = SaidBy(Source)
            If Says Is Nothing OrElse Says.Thumbnail = "" Then Return ""

            Dim Value As String = Says.Thumbnail
            '   if the path starts with a slash or ~/, then it is from the root of the website
            Dim Thumbnail As String
            If Value.StartsWith("/") OrElse Value.StartsWith("~/") Then
                ' "/img/a.png" and "~/img/a.png" both give Root\img\a.png
                Thumbnail = Path.Combine(Root, Value.TrimStart("~"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar))
            Else
                '   else the path is from the folder of the page
                Thumbnail = Path.Combine(Path.GetDirectoryName(Source), Value.Replace("/"c, Path.DirectorySeparatorChar))
            End If
            ' ".." parts are resolved here, so a thumbnail that climbs out of the website gives ""
            Thumbnail = Path.GetFullPath(Thumbnail)
            Return If(Holds(Thumbnail) AndAlso File.Exists(Thumbnail), Thumbnail, "")
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ' makes a new page titled Title in a folder beneath Parent and adds it to the project,
    ' returns "" if it went ok or the error, Made is the folder made or ""
    Public Function NewPage(ByVal Parent As String, ByVal Title As String, ByRef Made As String) As String

        Made = ""
        Dim Name As String = (If(Title Is Nothing, "", Title)).Trim
        If Name = "" Then Return "A page needs a title."

        Try
            If String.IsNullOrWhiteSpace(Parent) OrElse RelativeTo(Parent) = "" OrElse Not Directory.Exists(Parent) Then Return "There is no folder of the website to put the page in."
            Dim Page As AspxPage = AspxPage.Parse(TextConversion.Convert("", TextForm.Plain, TextForm.Aspx, "Page"),
                                                     New UTF8Encoding(True).GetPreamble, vbNewLine)
            If Page Is Nothing Then Return "The page could not be made."
            Page = Page.SetString("Title", Name)

            '   reads the project file again if it changed and nothing is pending
            SyncLock Gate
                ' reloaded only when nothing is pending, since Load drops pending changes
                If Pending.Count = 0 AndAlso FileChangedSinceLoad() Then Load()
            End SyncLock

            '   the folder name is the web safe title, numbered if already taken
            Dim Web As String = Websites.WebSafe(Name)
            ' cut to 60 characters, then trailing underscores and dots trimmed from the cut; an
            ' empty result falls back to "Page"
            If Web.Length > 60 Then Web = Web.Substring(0, 60).Trim("_"c, "."c)
            If Web = "" Then Web = "Page"
            Dim FolderPath As String = Trimmed(Parent)
            Dim Place As String = Path.Combine(FolderPath, Web)
            Dim Count As Integer = 2
            ' Windows cannot make folders named CON, PRN, AUX, NUL, COM1-9 or LPT1-9, so those are
            ' numbered too; with Web taken, Web_2 is tried, then Web_3, and so on
            While Directory.Exists(Place) OrElse File.Exists(Place) OrElse DeviceName.IsMatch(Path.GetFileName(Place))
                Place = Path.Combine(FolderPath, Web & "_" & Count)
                Count += 1
            End While

            Directory.CreateDirectory(Place)
            File.WriteAllBytes(Path.Combine(Place, PageName), Page.Bytes(Page.Body))
            Made = Place
        Catch ex As Exception
            Return "The page could not be made: " & ex.Message
        End Try

        ' if including fails the folder and page stay on disk and Made still names them
        Dim Noted As String = Include(Made)
        If Noted <> "" Then Return Noted

        ' Save writes every pending change, not only the one for this page
        Return Save()

    End Function

    ' changes the title of the page, returns "" if it went ok or the error
    Public Function Retitle(ByVal Page As String, ByVal Title As String) As String

        Dim Name As String = (If(Title Is Nothing, "", Title)).Trim
        If Name = "" Then Return "A page needs a title."

        Try
            Dim Source As String = PageFileOf(Page)
            If Not Holds(Source) OrElse Not File.Exists(Source) Then Return "There is no page of the website there."

            Dim Says As AspxPage = AspxPage.Read(Source)
            If Says Is Nothing Then Return "This page is not of the shape the site's pages have, so its title is changed in the page itself."
            If Not Says.IsPlain("Title", AspxPage.LiteralKind.Words) OrElse Not Says.CanChange("Title") Then Return "This page's title is worked out by its code, so it is changed in the page's Source."
            '   nothing written if the title is the same
            If String.Equals(Says.GetString("Title"), Name, System.StringComparison.Ordinal) Then Return ""

            Dim NewPage As AspxPage = Says.SetString("Title", Name)

            File.WriteAllBytes(Source, NewPage.Bytes(NewPage.Body))
        Catch ex As Exception
            Return "The title could not be changed: " & ex.Message
        End Try

        Return ""

    End Function

    ' the nearest folder above the page that holds a page, "" if none below the root
    Public Function ParentPageOf(ByVal Page As String) As String

        Try
            Dim Folder As String = Path.GetDirectoryName(Trimmed(Page))
            ' the root is never given as a parent page even if it holds a page file
            While Folder IsNot Nothing AndAlso Holds(Folder) AndAlso Not String.Equals(Trimmed(Folder), Root, StringComparison.OrdinalIgnoreCase)
                If File.Exists(Path.Combine(Folder, PageName)) Then Return Folder
                Folder = Path.GetDirectoryName(Folder)
            End While
        Catch ex As Exception
        End Try
        Return ""

    End Function

    ' whether the website's own code knows page order
    Public Function KnowsPageOrder() As Boolean

        Try
            Dim Properties As String = Path.Combine(Root, "Design", "NorbeniaWeb", "PageProperties.vb")
            If Not File.Exists(Properties) Then Return True
            Return File.ReadAllText(Properties).Contains("ChildSortOrder")
        Catch ex As Exception
            Return True
        End Try

    End Function

    ' moves the page one place later or earlier among its parent's pages,
    ' returns "" if it went ok or the error, Touched holds the page files written
    Public Function MovePage(ByVal Page As String, ByVal Later As Boolean, ByRef Touched As List(Of String)) As String

        Touched = New List(Of String)
        Try
            ' page order is only refused when PageProperties.vb exists and lacks ChildSortOrder; a
            ' missing or unreadable file counts as knowing it
            If Not KnowsPageOrder() Then Return "The site's own code does not know page order yet, so a page cannot be given a place until it does."
            Dim Parent As String = ParentPageOf(Page)
            If Parent = "" OrElse Not IsPage(Page) Then Return "This page is not one of a parent page's pages, so it has no place among them."

            Dim ParentFile As String = Path.Combine(Trimmed(Parent), PageName)
            Dim Says As PageSays = SaidBy(ParentFile)
            Dim Reversed As Boolean = Says IsNot Nothing AndAlso Says.Reverse

            Dim Pages As IList(Of String) = PagesUnder(Parent)
            '   pages pinned last by a negative number keep their place
            Dim Standing As New List(Of String)
            ' pages pinned last by a negative PageOrder are left out of Standing, so they get no
            ' new number and stay last
            For Each Child In Pages
                Dim ChildsSay As PageSays = SaidBy(PageFileOf(Child))
                If ChildsSay IsNot Nothing AndAlso ChildsSay.PageOrder < 0 Then
                    If Not String.Equals(Trimmed(Child), Trimmed(Page), StringComparison.OrdinalIgnoreCase) Then Continue For
                    Return "This page is pinned last by its number, so it is moved by changing the number."
                End If
                Standing.Add(Child)
            Next
            Dim Place As Integer = Standing.FindIndex(Function(One) String.Equals(Trimmed(One), Trimmed(Page), StringComparison.OrdinalIgnoreCase))
            If Place < 0 Then Return "This page is not among its parent's pages."
            ' the page swaps with its neighbour: moving later the third of five swaps with the
            ' fourth
            Dim Swap As Integer = Place + If(Later, 1, -1)
            If Swap < 0 Then Return "This page is the first of its parent's pages already."
            If Swap >= Standing.Count Then Return "This page is the last of its parent's pages already."
            Dim Moved As String = Standing(Place)
            Standing(Place) = Standing(Swap)
            Standing(Swap) = Moved
            Return Renumbered(ParentFile, Reversed, Standing, Touched)
        Catch ex As Exception
            Return "The page could not be moved: " & ex.Message
        End Try

    End Function

    ' puts the page beside Beside, after it if After else before it,
    ' returns "" if it went ok or the error, Touched holds the page files written
    Public Function PlacePage(ByVal Page As String, ByVal Beside As String, ByVal After As Boolean, ByRef Touched As List(Of String)) As String

        Touched = New List(Of String)
        Try
            If Not KnowsPageOrder() Then Return "The site's own code does not know page order yet, so a page cannot be given a place until it does."
            Dim Parent As String = ParentPageOf(Page)
            If Parent = "" OrElse Not IsPage(Page) Then Return "This page is not one of a parent page's pages, so it has no place among them."
            ' both pages must have the same nearest parent page
            If Not String.Equals(Trimmed(ParentPageOf(Beside)), Trimmed(Parent), StringComparison.OrdinalIgnoreCase) Then Return "A page is given a place among the pages of its own parent; that one belongs to another."

            Dim ParentFile As String = Path.Combine(Trimmed(Parent), PageName)
            Dim Says As PageSays = SaidBy(ParentFile)
            Dim Reversed As Boolean = Says IsNot Nothing AndAlso Says.Reverse

            '   pages pinned last by a negative number keep their place
            Dim Standing As New List(Of String)
            For Each Child In PagesUnder(Parent)
                Dim ChildsSay As PageSays = SaidBy(PageFileOf(Child))
                If ChildsSay IsNot Nothing AndAlso ChildsSay.PageOrder < 0 Then
                    If String.Equals(Trimmed(Child), Trimmed(Page), StringComparison.OrdinalIgnoreCase) Then Return "This page is pinned last by its number, so it is moved by changing the number."
                    If Not String.Equals(Trimmed(Child), Trimmed(Beside), StringComparison.OrdinalIgnoreCase) Then Continue For
                    Return "That page is pinned last by its number, so nothing is put beside it."
                End If
                Standing.Add(Child)
            Next
            Dim SameAs As Func(Of String, String, Boolean) =
                Function(A As String, B As String) String.Equals(Trimmed(A), Trimmed(B), StringComparison.OrdinalIgnoreCase)
            Dim Place As Integer = Standing.FindIndex(Function(One) SameAs(One, Page))
            If Place < 0 Then Return "This page is not among its parent's pages."
            ' placing a page beside itself writes nothing
            If SameAs(Page, Beside) Then Return ""
            Dim Moved As String = Standing(Place)
            ' taken out first, so Aim is found in the list without the page and After puts it
            ' straight after Beside
            Standing.RemoveAt(Place)

            Dim Aim As Integer = Standing.FindIndex(Function(One) SameAs(One, Beside))
            If Aim < 0 Then Return "That page is not among its parent's pages."
            Standing.Insert(If(After, Aim + 1, Aim), Moved)

            Return Renumbered(ParentFile, Reversed, Standing, Touched)
        Catch ex As Exception
            Return "The page could not be moved: " & ex.Message
        End Try

    End Function

    ' numbers the pages in the order standing and sets the parent to custom order, writing all or none,
    ' returns "" if it went ok or the error, Touched holds the page files written
    Private Function Renumbered(ByVal ParentFile As String, ByVal Reverse As Boolean, ByVal Standing As List(Of String),
                                ByRef Touched As List(Of String)) As String

        Dim Changed As New List(Of String)
        Dim Before As New List(Of Byte())
        Dim After As New List(Of Byte())
        ' every page is read and checked before any is written, so one page that cannot take a
        ' number stops the move with nothing changed; numbers go up by 10 from the first, so three
        ' pages get 10, 20, 30, or 30, 20, 10 when the parent reverses its pages
        For Seat As Integer = 0 To Standing.Count - 1
            Dim Number As Integer = If(Reverse, 10 * (Standing.Count - Seat), 10 * (Seat + 1))
            Dim ChildPage As String = PageFileOf(Standing(Seat))
            Dim Says As AspxPage = AspxPage.Read(ChildPage)
            If Says Is Nothing Then Return Path.GetFileName(Path.GetDirectoryName(ChildPage)) &
                                           " is not of the shape the site's pages have, so its number is set in the page itself."
            ' a PageOrder that is there but not a plain number is worked out by code and is not
            ' written over; a page without one gets it added
            If Not Says.CanChange("PageOrder") OrElse
                (Says.Has("PageOrder") AndAlso Not Says.IsPlain("PageOrder", AspxPage.LiteralKind.Number)) Then
                Return Path.GetFileName(Path.GetDirectoryName(ChildPage)) & " works out its own number, so it is set in the page's Source."
            End If
            Dim Current As Integer? = Says.GetInteger("PageOrder")
            ' a page already holding its number is not rewritten and is not put in Touched
            If Current.HasValue AndAlso Current.Value = Number Then Continue For
            Dim NewPage As AspxPage = Says.SetInteger("PageOrder", Number)
            Changed.Add(ChildPage)
            Before.Add(File.ReadAllBytes(ChildPage))
            After.Add(NewPage.Bytes(NewPage.Body))
        Next

        Dim ParentSays As AspxPage = AspxPage.Read(ParentFile)
        If ParentSays Is Nothing Then Return "The parent page is not of the shape the site's pages have, so it is told to go by page order in the page itself."
        If Not ParentSays.CanChange("ChildSortOrder") Then Return "The parent page works out its own order, so it is set in the page's Source."
        ' the parent is only rewritten when it does not already say Custom
        If ParentSays.GetChildSort("ChildSortOrder", ChildSorts.ByFolder) <> ChildSorts.ByPageOrder OrElse Not ParentSays.Has("ChildSortOrder") Then
            Dim NewPage As AspxPage = ParentSays.SetChildSort("ChildSortOrder", ChildSorts.ByPageOrder)
            Changed.Add(ParentFile)
            Before.Add(File.ReadAllBytes(ParentFile))
            After.Add(NewPage.Bytes(NewPage.Body))
        End If

        ' Touched gets a file only once its write has gone through
        Dim Written As Integer = 0
        Try
            For One As Integer = 0 To Changed.Count - 1
                File.WriteAllBytes(Changed(One), After(One))
                Written += 1
                Touched.Add(Changed(One))
            Next
        Catch ex As Exception
            '   puts back what was written up to then
            For One As Integer = 0 To Math.Min(Written, Changed.Count - 1)
                Try
                    ' the index Written is the file whose write threw, and it is put back too
                    ' because a failed write can leave that file cut short; the Min keeps the
                    ' index within the list
                    File.WriteAllBytes(Changed(One), Before(One))
                Catch
                End Try
            Next
            ' after the files are put back, none counts as touched
            Touched = New List(Of String)
            Return "The pages could not be written, and are as they were: " & ex.Message
        End Try

        Return ""

    End Function

    ' the title made from a folder name, without its order prefix and with spaces for underscores
    Public Shared Function Untitled(ByVal FolderName As String) As String

        If String.IsNullOrWhiteSpace(FolderName) Then Return ""

        ' the prefix is leading digits, dots and dashes up to a dot: "1.2.About_Us" gives "About
        ' Us"; a name that is all prefix, such as "12.", is kept whole
        Dim Clean As String = OrderPrefix.Replace(FolderName, "")
        If Clean = "" Then Clean = FolderName
        Return Clean.Replace("_"c, " "c).Trim

    End Function

    ' whether the file or folder is included in the project
    Public Function IsIncluded(ByVal FullPath As String) As Boolean

        Dim Relative As String = RelativeTo(FullPath)
        If Relative = "" Then Return False

        SyncLock Gate
            '   a page folder is included when its page file is
            If IsFolderPath(FullPath, Relative) Then
                ' a page folder counts as included when its page file is an item, even if no other
                ' file of it is
                If File.Exists(Path.Combine(FullPathOf(Relative), PageName)) Then Return IsFileItem(Joined(Relative, PageName))
                Return Folders.Contains(Relative)
            End If
            Return IsFileItem(Relative)
        End SyncLock

    End Function

    ' whether the path is of a folder, by the disk or else by the items
    Private Function IsFolderPath(ByVal FullPath As String, ByVal Relative As String) As Boolean

        Try
            If Directory.Exists(FullPath) Then Return True
            If File.Exists(FullPath) Then Return False
        Catch
        End Try
        ' for a path that is gone from disk the items decide: a file item is a file, else it is a
        ' folder if it holds items
        Return Not IsFileItem(Relative) AndAlso Folders.Contains(Relative)

    End Function

    ' whether the path is an item of the project other than a folder
    Private Function IsFileItem(ByVal Relative As String) As Boolean

        For Each Kind In Items
            If String.Equals(Kind.Key, "Folder", System.StringComparison.OrdinalIgnoreCase) Then Continue For
            If Kind.Value.Contains(Relative) Then Return True
        Next
        Return False

    End Function

    ' includes the file, or every file under the folder, in the project as a pending change,
    ' returns "" if it went ok or the error
    Public Function Include(ByVal FullPath As String) As String

        Dim Relative As String = RelativeTo(FullPath)
        If Relative = "" Then Return "That is not inside the website."

        Dim AnyChange As Boolean = False
        SyncLock Gate
            Try
                If Directory.Exists(FullPath) Then
                    For Each FileInfo As FileInfo In New DirectoryInfo(FullPath).EnumerateFiles("*", SearchOption.AllDirectories)
                        ' a file is skipped when it or any folder between it and the root is
                        ' unlisted
                        If UnlistedAnywhere(FileInfo) Then Continue For
                        ' AddFile gives False for a file already included, so including a folder
                        ' twice adds nothing
                        If AddFile(RelativeTo(FileInfo.FullName)) Then AnyChange = True
                    Next
                ElseIf File.Exists(FullPath) Then
                    If AddFile(Relative) Then AnyChange = True
                Else
                    Return "There is no file or folder at " & FullPath & "."
                End If
            Catch ex As Exception
                Return "The website's folders could not be read: " & ex.Message
            End Try
        End SyncLock

        ' raised after Gate is let go
        If AnyChange Then RaiseEvent Changed(Me, EventArgs.Empty)

        Return ""

    End Function

    ' whether the file or one of its folders within the website is unlisted
    Private Function UnlistedAnywhere(ByVal Entry As FileInfo) As Boolean

        If Websites.IsUnlisted(Entry) Then Return True
        Dim UpFolder As DirectoryInfo = Entry.Directory
        While UpFolder IsNot Nothing AndAlso Holds(UpFolder.FullName) AndAlso Not String.Equals(UpFolder.FullName, Root, StringComparison.OrdinalIgnoreCase)
            If Websites.IsUnlisted(UpFolder) Then Return True
            UpFolder = UpFolder.Parent
        End While
        Return False

    End Function

    ' adds the file as a pending change, returns True if it was new
    Private Function AddFile(ByVal Relative As String) As Boolean

        ' "" and files already in the project add nothing
        If Relative = "" OrElse IsFileItem(Relative) Then Return False

        Dim DependentUpon As String = ""
        Dim Kind As String = KindFor(Relative, DependentUpon)
        ' a file KindFor gives no kind for is not added
        If String.IsNullOrWhiteSpace(Kind) Then Return False

        Noted(Kind, Relative, False, DependentUpon)

        Pending.Add(New ItemChange With {
            .Kind = Kind,
            .RelativePath = Relative,
            .Added = True,
            .DependentUpon = If(DependentUpon, "")})

        Return True

    End Function

    ' takes the file, or every item under the folder, out of the project as a pending change,
    ' returns "" if it went ok or the error
    Public Function Exclude(ByVal FullPath As String) As String

        Dim Relative As String = RelativeTo(FullPath)
        If Relative = "" Then Return "That is not inside the website."

        Dim AnyChange As Boolean = False
        SyncLock Gate
            If IsFolderPath(FullPath, Relative) Then
                '   gathers the items under the folder before removing any
                Dim Under As New List(Of KeyValuePair(Of String, String))
                For Each Kind In Items
                    For Each Collected In Kind.Value
                        If Beneath(Collected, Relative) Then Under.Add(New KeyValuePair(Of String, String)(Kind.Key, Collected))
                    Next
                Next
                Dim ToldOff As New List(Of String)
                For Each Item In Under
                    If Covered.Contains(Item.Value) Then
                        ToldOff.Add(Item.Value)
                        Continue For
                    End If
                    If RemoveItem(Item.Key, Item.Value) Then AnyChange = True
                Next
                ' the items taken out before the wildcard ones stay pending even though an error
                ' is returned
                If AnyChange Then RebuildFolders()
                '   items in through a wildcard can't be taken out on their own
                If ToldOff.Count > 0 Then
                    If AnyChange Then RaiseEvent Changed(Me, EventArgs.Empty)
                    ' only the first wildcard item is named
                    Return WildcardWhy(ToldOff(0))
                End If
            Else
                If Covered.Contains(Relative) Then Return WildcardWhy(Relative)
                For Each Kind In Items.Keys.ToList
                    If RemoveItem(Kind, Relative) Then AnyChange = True
                Next
                '   the items that depend on it go with it
                Dim DependentList As List(Of String) = Nothing
                ' Dependents is keyed by the master's relative path, so only the items that depend
                ' on this exact file go with it
                If Dependents.TryGetValue(Relative, DependentList) Then
                    For Each Dependent In DependentList.ToList
                        For Each Kind In Items.Keys.ToList
                            If RemoveItem(Kind, Dependent) Then AnyChange = True
                        Next
                    Next
                    Dependents.Remove(Relative)
                End If
                ' folders are worked out again because taking an item out can leave a folder with
                ' no items, which Noted's adding walk cannot undo
                If AnyChange Then RebuildFolders()
            End If
        End SyncLock

        If AnyChange Then RaiseEvent Changed(Me, EventArgs.Empty)
        Return ""

    End Function

    ' why an item in through a wildcard can't be taken out
    Private Shared Function WildcardWhy(ByVal Relative As String) As String

        Return System.IO.Path.GetFileName(Relative) & " is in the project through a wildcard, so it cannot be taken out on its own."

    End Function

    ' removes the item, dropping a pending add of it or else noting a pending remove, returns True if it was there
    Private Function RemoveItem(ByVal Kind As String, ByVal Relative As String) As Boolean

        Dim Found As HashSet(Of String) = Nothing
        If Not Items.TryGetValue(Kind, Found) OrElse Not Found.Remove(Relative) Then Return False

        ' an add still pending is dropped instead of noting a remove, so adding and then taking
        ' out the same item leaves no change to write
        Dim Earlier As ItemChange = Pending.FirstOrDefault(
            Function(One) One.Added AndAlso String.Equals(One.Kind, Kind, System.StringComparison.OrdinalIgnoreCase) AndAlso
                          String.Equals(One.RelativePath, Relative, System.StringComparison.OrdinalIgnoreCase))
        If Earlier IsNot Nothing Then
            Pending.Remove(Earlier)
        Else
            Pending.Add(New ItemChange With {.Kind = Kind, .RelativePath = Relative, .Added = False})
        End If

        Return True

    End Function

    ' works out the folders again from the items
    Private Sub RebuildFolders()

        Folders.Clear()

        For Each Item In Items
            Dim FolderItem As Boolean = String.Equals(Item.Key, "Folder", System.StringComparison.OrdinalIgnoreCase)
            For Each Relative In Item.Value
                Dim Folder As String = If(FolderItem, Relative, FolderOf(Relative))
                While Folder <> ""
                    ' the same early stop as in Noted, since Folders was cleared and refilled in
                    ' one pass
                    If Not Folders.Add(Folder) Then Exit While
                    Folder = FolderOf(Folder)
                End While
            Next
        Next

    End Sub

    ' writes the pending changes to the project file and reads it again,
    ' returns "" if it went ok or the error
    Public Function Save() As String

        SyncLock Gate
            If Pending.Count = 0 Then Return ""

            ' checked inside Gate before writing, so the check and the write are not split by
            ' another save of this site
            If FileChangedSinceLoad() Then
                '   so changes made by something else are not lost
                Return "The project file has been changed by something else since it was read, so it was not written over. Open the website again."
            End If

            Dim Problem As String = WriteItems()
            ' on a failed write the pending changes stay, so Save can be called again
            If Problem <> "" Then Return Problem

            Try
                ' reading back clears the pending changes and takes a new stamp, so the next
                ' FileChangedSinceLoad compares against the file just written
                Load()
            Catch ex As Exception
                Return "The project file was written, but could not be read back: " & ex.Message
            End Try
        End SyncLock

        RaiseEvent Changed(Me, EventArgs.Empty)
        Return ""

    End Function

    ' a line for each pending change
    Public Function PendingText() As String

        SyncLock Gate
            Return String.Join(System.Environment.NewLine, Pending.Select(Function(One) (If(One.Added, "+ ", "- ") & One.Kind & " " & One.RelativePath)))
        End SyncLock

    End Function

    ' every page of the website with the line of folders it is shown under
    Public Function EveryPage() As IList(Of SitePage)

        Dim Found As New List(Of SitePage)

        For Each Root As String In Roots()
            Dim Line As String = System.IO.Path.GetFileName(Root)
            ' a root folder that holds a page is itself listed, with its own name as its line
            If IsPage(Root) Then Found.Add(New SitePage(Root, Line))
            Walk(Root, Line, String.Equals(Line, "Design", System.StringComparison.OrdinalIgnoreCase), Found, 0)
        Next

        Return Found

    End Function

    ' gathers the pages under Folder, in Design through every folder, elsewhere through the pages alone
    Private Sub Walk(ByVal Folder As String, ByVal Line As String, ByVal Design As Boolean,
                     ByVal Found As List(Of SitePage), ByVal Depth As Integer)

        ' folders more than 24 below a root are not walked
        If Depth > 24 Then Exit Sub

        If Design Then
            For Each Entry As String In EntriesUnder(Folder)
                If Not Directory.Exists(Entry) Then Continue For
                Dim NewTrail As String = Line & "|" & RelativeTo(Entry)
                If IsPage(Entry) Then
                    Found.Add(New SitePage(Entry, Line))
                    ' under a page only pages are walked, whatever the folder above was
                    Walk(Entry, NewTrail, False, Found, Depth + 1)
                Else
                    Walk(Entry, NewTrail, True, Found, Depth + 1)
                End If
            Next
        Else
            For Each Child As String In PagesUnder(Folder)
                Found.Add(New SitePage(Child, Line))
                Walk(Child, Line & "|" & RelativeTo(Child), False, Found, Depth + 1)
            Next
        End If

    End Sub

    ' the line of folders the folder is shown under, "" if not within a root of the website
    Public Function LineOf(ByVal Folder As String) As String

        Try
            Dim Relative As String = RelativeTo(Folder)
            If Relative = "" Then Return ""
            Dim Parts As String() = Relative.Split("\"c)
            Dim Root As String = Roots.FirstOrDefault(Function(One) String.Equals(Path.GetFileName(One), Parts(0), StringComparison.OrdinalIgnoreCase))
            If Root Is Nothing Then Return ""
            Dim Scheme As String = Path.GetFileName(Root)
            Dim Gateways As Boolean = String.Equals(Scheme, "Design", StringComparison.OrdinalIgnoreCase)
            Dim Designing As String = Scheme
            ' the last part is the folder itself, so it is not added to its own line; in Design
            ' every folder is added until the first page, after that only pages, as Walk does:
            ' "Contents\Blog\Post" with Blog a page gives "Contents|Contents\Blog"
            For One As Integer = 1 To Parts.Length - 2
                Designing = Joined(Designing, Parts(One))
                Dim NewOne As Boolean = IsPage(FullPathOf(Designing))
                If Gateways OrElse NewOne Then Scheme &= "|" & Designing
                If NewOne Then Gateways = False
            Next
            Return Scheme
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ' a change to the project file not yet written
    Public NotInheritable Class ItemChange

        ' the kind of item in the project file
        Public Kind As String
        ' the path of the item within the website
        Public RelativePath As String
        ' True if added, False if removed
        Public Added As Boolean
        ' the item it depends on, "" if none
        Public DependentUpon As String = ""

    End Class

    ' what is known of one page from its page file
    Private NotInheritable Class PageSays

        Public Written As Date
        Public Title As String = ""
        Public Thumbnail As String = ""
        Public PageOrder As Integer = 0
        Public Occurred As Date = Nothing
        Public Posted As Date = Nothing
        Public Updated As Date = Nothing
        Public ChildSort As ChildSorts = ChildSorts.ByFolder
        Public Remainder As ChildSorts = ChildSorts.ByFolder
        Public Reverse As Boolean = False
        Public Published As Boolean = True

    End Class

    ' how the pages of a folder are sorted
    Public Enum SiteSorts
        ' as the parent page sets
        Site
        ' by the title
        Title
        ' by the name of the folder
        Name
        ' by the date
        [Date]
    End Enum

End Class
