' Uploads a local ASP.NET site folder to a host with Web Deploy, and can also build and publish a
' project with MSBuild. Each public Async method follows the same path: check the account with
' Unusable, find the tool through HostTools, build an argument list, run it with RunAsync, and
' turn the collected output into an Outcome or Leftovers with ChangeIn and WhyFrom. The rules for
' what stays on this computer (root folders, code and project files, web.config at the root, pages
' with code behind) are kept here once. Skips applies them as Web Deploy skip expressions, and
' Sendable, ChangedSince and Kept apply them as local checks. Begin, Finish and StopNow share one
' CancellationTokenSource under a lock, so one send runs at a time and can be cancelled from
' outside. LeftoversAsync lists the host through a dump read by Removals, and RemoveAsync takes
' those places away.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Holds only Shared members; the private constructor at the end means it is never instantiated.
''' </summary>
Public NotInheritable Class HostUpload

    ''' <summary>
    ''' How far an upload reaches. Web Deploy's <c>sync</c> verb sends the
    ''' chosen folder's contents to the same folder on the host, with the
    ''' skip list leaving out what does not belong there.
    ''' </summary>
    Public Enum Reach
        ''' <summary>
        ''' One page folder: its own files, with page folders inside it left
        ''' to their own page.
        ''' </summary>
        OnePage

        ''' <summary>The folder and everything below it.</summary>
        PageAndBelow

        ''' <summary>
        ''' The site's content; changed code linked into its projects is
        ''' reported as well.
        ''' </summary>
        SiteContent

        ''' <summary>The whole site.</summary>
        SiteWithCode

    End Enum

    ''' <summary>
    ''' A run's outcome: whether it worked, or the reason it did not.
    ''' </summary>
    Public NotInheritable Class Outcome

        ''' <summary>Whether the host took everything that was needed.</summary>
        Public Property Worked As Boolean

        ''' <summary>Whether somebody pressed the stop button instead.</summary>
        Public Property Stopped As Boolean

        ''' <summary>
        ''' What to say in a message box when this is not everything as it
        ''' should be; empty when it is.
        ''' </summary>
        Public Property Why As String = ""

        ''' <summary>What the host took, one path per file.</summary>
        Public ReadOnly Property Files As New List(Of String)

        ''' <summary>How many files Web Deploy reported deleting.</summary>
        Public Property Deleted As Integer

    End Class

    ''' <summary>
    ''' What changed under a folder since a given time.
    ''' </summary>
    Public NotInheritable Class Changes

        ''' <summary>Changed files that are sent as they are.</summary>
        Public ReadOnly Property Files As New List(Of String)

        ''' <summary>Changed pages that have code behind them.</summary>
        Public ReadOnly Property Coded As New List(Of String)

        ''' <summary>Changed files that lie outside what was included.</summary>
        Public ReadOnly Property Outside As New List(Of String)

        ''' <summary>Changed .vb and .cs files, and linked code of the site's projects.</summary>
        Public ReadOnly Property Code As New List(Of String)

    End Class

    ''' <summary>
    ''' What a folder of the host has that this computer no longer has, or
    ''' that listing it did not work.
    ''' </summary>
    Public NotInheritable Class Leftovers

        ''' <summary>Whether the list was read.</summary>
        Public Property Worked As Boolean

        ''' <summary>Whether somebody pressed the stop button instead.</summary>
        Public Property Stopped As Boolean

        ''' <summary>
        ''' What to say in a message box when this is not everything as it
        ''' should be; empty when it is.
        ''' </summary>
        Public Property Why As String = ""

        ''' <summary>Those that are left behind, one relative path per place.</summary>
        Public ReadOnly Property Places As New List(Of String)

    End Class

    ''' <summary>Whether a send is in flight.</summary>
    Public Shared ReadOnly Property UnderWay As Boolean
        Get
            ' The lock makes the read agree with Begin and Finish, which change Doing under the
            ' same Gate.
            SyncLock Gate
                Return Doing IsNot Nothing
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Give a send its cancel; Nothing if a send is already in flight.
    ''' </summary>
    Public Shared Function Begin() As CancellationTokenSource
        ' The check and the assignment happen inside one lock, so two callers racing here cannot
        ' both get a source; the loser gets Nothing and must not start.
        SyncLock Gate
            If Doing IsNot Nothing Then Return Nothing
            Doing = New CancellationTokenSource
            Return Doing
        End SyncLock
    End Function

    ''' <summary>Put the send away again once it is over.</summary>
    Public Shared Sub Finish(Token As CancellationTokenSource)
        ' Doing is cleared only when it is this same source, so a late Finish for an older send
        ' cannot clear a newer send that has already begun.
        SyncLock Gate
            If Doing Is Token Then Doing = Nothing
        End SyncLock
        Try
            ' The source is disposed even when it was no longer the current one; exceptions from
            ' Dispose are ignored.
            Token?.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stop the send in flight.
    ''' </summary>
    Public Shared Sub StopNow()
        ' Cancel runs under Gate, and Finish clears Doing under Gate before disposing it, so a
        ' stop never reaches a source that Finish has already taken away.
        SyncLock Gate
            Try
                ' Exceptions thrown by Cancel, including any from registered callbacks, are
                ' swallowed so the stop button cannot fail.
                Doing?.Cancel()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The source of the send in flight, or Nothing when idle; it is only read or written under
    ''' Gate.
    ''' </summary>
    Private Shared Doing As CancellationTokenSource = Nothing
    Private Shared ReadOnly Gate As New Object

    ' ---- ONE LIST OF RULES ----

    Private Shared ReadOnly CodedPages() As String = {".aspx", ".master", ".ascx", ".ashx", ".asax", ".asmx"}

    ''' <summary>Folders at the site root that are left out of a send.</summary>
    Private Shared ReadOnly RootFolders() As String = {
        "bin", "obj", "App_Data", "packages", ".vs", ".git", "My Project", "Properties", "node_modules"
    }

    ''' <summary>
    ''' One file-transfer line in Web Deploy's verbose output.
    ''' </summary>
    Private Shared ReadOnly FileLine As New Regex(
        "^(?:Info:\s*)?(Adding|Updating|Deleting)\s+(?:child\s+)?file(?:Path)?\s*\((.+?)\)\.?\s*$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>Code files, which are never sent on their own.</summary>
    Private Shared ReadOnly CodeKinds() As String = {".vb", ".cs"}

    ''' <summary>What does not travel, found no matter in what folder.</summary>
    Private Shared ReadOnly NeverSentKinds() As String = {
        ".vb", ".vbproj", ".cs", ".csproj",
        ".user", ".pubxml", ".sln", ".suo", ".dmini", ".dm",
        ".tmp", ".bak"
    }

    ''' <summary>
    ''' Whole file names that never travel, compared without regard to case; Sendable checks them,
    ''' and Skips holds the same names as a regular expression.
    ''' </summary>
    Private Shared ReadOnly NeverSentNames() As String = {
        "desktop.ini", "thumbs.db", "published.ini", "packages.config"
    }

    ''' <summary>
    ''' The host's own folders at the site root, which are never listed as
    ''' leftovers or taken away.
    ''' </summary>
    Private Shared ReadOnly HostsOwnFolders() As String = {
        "bin", "obj", "App_Data", "aspnet_client",
        ".well-known", "My Project", "Properties", "packages"
    }

    ' ---- PAGES AND THEIR CODE ----

    Public Shared Function HasCodeBehind(PageFolder As String) As Boolean
        ' Goes through CodeBehindOf, so an unreadable folder counts as having no coded pages.
        Return CodeBehindOf(PageFolder).Count > 0
    End Function

    ''' <summary>The pages in a folder that have code behind them.</summary>
    Public Shared Function CodeBehindOf(Folder As String) As List(Of String)
        ' Looks only at the folder's own files, not its subfolders; if listing fails partway, the
        ' pages found so far are returned.
        Dim Found As New List(Of String)
        Try
            For Each Item As String In Directory.EnumerateFiles(Folder)
                If IsCoded(Item) Then Found.Add(Item)
            Next
        Catch ex As Exception
        End Try
        Return Found
    End Function

    ''' <summary>Whether a page has code behind it.</summary>
    Public Shared Function IsCoded(Name As String) As Boolean
        ' Any IO failure along the way makes the page count as not coded.
        Try
            ' Only .aspx, .master, .ascx, .ashx, .asax and .asmx files can be coded; any other
            ' file is not coded.
            If Not CodedPages.Contains(Path.GetExtension(Name), StringComparer.OrdinalIgnoreCase) Then Return False
            ' A sibling code file, such as Default.aspx.vb next to Default.aspx, settles it
            ' without opening the page.
            If File.Exists(Name & ".vb") OrElse File.Exists(Name & ".cs") Then Return True
            ' Files of 4 MiB or more are not read and count as not coded.
            If New FileInfo(Name).Length >= 4194304L Then Return False
            ' The directive has to sit in the first 4000 characters; [^%]* keeps the match inside
            ' one <%@ … %> block, so <%@ Page Language="VB" Inherits="Site.Home" %> matches, but
            ' an Inherits after the closing %> does not.
            Return Regex.IsMatch(ReadHead(Name, 4000), "<%@\s*(Page|Master|Control|WebHandler|WebService|Application)\b[^%]*\b(Inherits|CodeFile)\s*=", RegexOptions.IgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The StreamReader detects the encoding from a byte order mark; Got may be smaller than Count
    ''' for a short file, and only the characters actually read go into the string.
    ''' </summary>
    Private Shared Function ReadHead(Name As String, Count As Integer) As String
        Using Reader As New StreamReader(Name, True)
            Dim Buffer(Count - 1) As Char
            Dim Got As Integer = Reader.Read(Buffer, 0, Count)
            Return New String(Buffer, 0, Got)
        End Using
    End Function

    Public Shared Function IsPage(Folder As String) As Boolean
        ' A folder counts as a page exactly when it directly holds a Default.aspx; the skip rules,
        ' CodedUnder, ChangedSince and Removals all use this test.
        Return File.Exists(Path.Combine(Folder, "Default.aspx"))
    End Function

    ''' <summary>
    ''' The skip rules for a send, as Web Deploy's objectName and absolutePath
    ''' regular expressions.
    ''' </summary>
    Public Shared Function Skips(Site As String, Source As String, Kind As Reach) As List(Of Tuple(Of String, String))
        ' Each tuple is an object kind and a case-insensitive regular expression matched against
        ' full local paths; Arguments turns each one into a -skip argument.
        Dim Found As New List(Of Tuple(Of String, String))
        ' The site path is trimmed and escaped, so C:\Web\ becomes C:\\Web inside the expressions
        ' and its dots and brackets match themselves.
        Dim SiteRx As String = Regex.Escape(Site.TrimEnd("\"c))

        ' Root folders are skipped only by exact path under the site root, so a folder named bin
        ' deeper in the site still travels.
        Dim Left As List(Of String) = RootFoldersLeftOut(Site)
        If Left.Count > 0 Then
            Found.Add(Tuple.Create("dirPath", "(?i)^" & SiteRx & "\\(" & String.Join("|", Left.Select(AddressOf Regex.Escape)) & ")$"))
        End If
        ' Any folder whose name ends in .edit is left out at any depth, matching the folders
        ' ChangedSince does not enter.
        Found.Add(Tuple.Create("dirPath", "(?i)\.edit$"))
        ' These extensions are the same as NeverSentKinds; a change to one list needs the same
        ' change to the other.
        Found.Add(Tuple.Create("filePath", "(?i)\.(vb|vbproj|cs|csproj|user|pubxml|sln|suo|dmini|dm|tmp|bak)$"))
        ' The names here match NeverSentNames, plus any file name starting with .git or ~$, as
        ' Sendable checks.
        Found.Add(Tuple.Create("filePath", "(?i)\\(desktop\.ini|thumbs\.db|published\.ini|packages\.config|\.git[^\\]*|~\$[^\\]*)$"))
        ' Only web.config and web.<anything>.config directly in the site root are skipped, so
        ' web.Release.config at the root stays home while a web.config in a subfolder is sent.
        Found.Add(Tuple.Create("filePath", "(?i)^" & SiteRx & "\\web(\.[^\\]+)?\.config$"))

        ' For one page, page subfolders directly under it are skipped whole, since each of them
        ' belongs to its own page.
        If Kind = Reach.OnePage Then
            Dim SourceRx As String = Regex.Escape(Source.TrimEnd("\"c))
            Dim Pages As New List(Of String)
            Try
                For Each Folder As String In Directory.EnumerateDirectories(Source)
                    If IsPage(Folder) Then Pages.Add(Regex.Escape(Path.GetFileName(Folder)))
                Next
            Catch ex As Exception
            End Try
            If Pages.Count > 0 Then
                Found.Add(Tuple.Create("dirPath", "(?i)^" & SourceRx & "\\(" & String.Join("|", Pages) & ")$"))
            End If
        End If

        Dim Coded As List(Of String) = CodedUnder(Site, Source, Kind)
        ' Coded pages are packed 25 to a rule, so 60 pages give three rules of 25, 25 and 10
        ' alternatives instead of 60 separate -skip arguments.
        For At As Integer = 0 To Coded.Count - 1 Step 25
            Found.Add(Tuple.Create("filePath", "(?i)^(?:" & String.Join("|", Coded.Skip(At).Take(25).Select(AddressOf Regex.Escape)) & ")$"))
        Next

        Return Found
    End Function

    ''' <summary>The pages with code behind them that a send of this reach would otherwise carry.</summary>
    Public Shared Function CodedUnder(Site As String, Source As String, Kind As Reach) As List(Of String)
        ' Lists the coded pages a send would reach under the same boundaries Skips sets, so they
        ' can be skipped by exact path; errors end the walk and return what was found so far.
        Dim Found As New List(Of String)
        Try
            If Kind = Reach.OnePage Then
                ' Left-out root folders matter only when the page being sent is the site root
                ' itself.
                Dim Left As List(Of String) = If(String.Equals(Source.TrimEnd("\"c), Site.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase),
                                                 RootFoldersLeftOut(Site), New List(Of String))
                ' For one page, its own coded pages count, and so do those in the plain subfolders
                ' below it; subfolders that are pages are passed over because the dirPath rule
                ' already skips them.
                Found.AddRange(CodeBehindOf(Source))
                For Each Folder As String In Directory.GetDirectories(Source)
                    If Not IsPage(Folder) AndAlso Not Left.Contains(Path.GetFileName(Folder), StringComparer.OrdinalIgnoreCase) Then
                        For Each Below As String In FoldersOf(Folder, Site)
                            Found.AddRange(CodeBehindOf(Below))
                        Next
                    End If
                Next
            Else
                ' For every wider reach, all folders under Source count, except left-out root
                ' folders at the site root.
                For Each Below As String In FoldersOf(Source, Site)
                    Found.AddRange(CodeBehindOf(Below))
                Next
            End If
        Catch ex As Exception
        End Try
        Return Found
    End Function

    ''' <summary>
    ''' A listed root folder is left out only if it exists and is not itself a page, so a bin folder
    ''' holding a Default.aspx would still be sent.
    ''' </summary>
    Private Shared Function RootFoldersLeftOut(Site As String) As List(Of String)
        Dim Found As New List(Of String)
        For Each Name As String In RootFolders
            Dim Full As String = Path.Combine(Site, Name)
            If Directory.Exists(Full) AndAlso Not IsPage(Full) Then Found.Add(Name)
        Next
        Return Found
    End Function

    ''' <summary>A folder and all folders below it, the site's left-out root folders excepted.</summary>
    Private Shared Iterator Function FoldersOf(Start As String, Site As String) As IEnumerable(Of String)
        ' Walks depth first with an explicit stack, in no sorted order; a folder is yielded before
        ' its children are read, so an unreadable folder is still returned and only its contents
        ' are missed.
        Dim Pending As New Stack(Of String)
        Pending.Push(Start)
        While Pending.Count > 0
            Dim Here As String = Pending.Pop()
            Yield Here
            Dim Below() As String
            Try
                Below = Directory.GetDirectories(Here)
            Catch ex As Exception
                Continue While
            End Try
            ' The left-out root folders apply only while the current folder is the site root, so a
            ' deeper folder that shares such a name is still entered.
            Dim Left As List(Of String) = If(String.Equals(Here.TrimEnd("\"c), Site.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase),
                                             RootFoldersLeftOut(Site), New List(Of String))
            For Each Folder As String In Below
                If Not Left.Contains(Path.GetFileName(Folder), StringComparer.OrdinalIgnoreCase) Then Pending.Push(Folder)
            Next
        End While
    End Function

    ' ---- THE ARGUMENTS TO WEB DEPLOY ----

    ''' <summary>
    ''' The arguments of a Web Deploy <c>sync</c> of a folder to the host,
    ''' with the skip rules and DoNotDeleteRule.
    ''' </summary>
    Public Shared Function Arguments(Account As HostAccount, Site As String, Source As String, Kind As Reach, Preview As Boolean) As List(Of String)

        ' The destination mirrors where Source sits in the site; with SiteName "Site1", Site
        ' C:\Web and Source C:\Web\news, and a relative path of news, Here becomes Site1/news.
        Dim Here As String = Account.SiteName.Trim().Trim("/"c)
        Dim FromSite As String = FenreVel.Net48.GetRelativePath(Site, Source)
        ' A relative path of "." or empty means Source is the site root, so the destination is the
        ' site name alone.
        If FromSite <> "." AndAlso FromSite <> "" Then Here &= "/" & FromSite.Replace("\"c, "/"c)

        ' Each value is wrapped in quotation marks inside one argument, which is why Unusable
        ' turns away accounts that contain one. DoNotDeleteRule keeps files that exist only on the
        ' host, and -verbose is needed so ChangeIn finds a line for every file.
        Dim GiveArgs As New List(Of String) From {
            "-verb:sync",
            "-source:contentPath=""" & Source.TrimEnd("\"c) & """",
            "-dest:contentPath=""" & Here & """,computerName=""" & Account.Server.Trim() &
                """,userName=""" & Account.UserName.Trim() & """,password=""" & Account.Password & """,authType=Basic",
            "-enableRule:DoNotDeleteRule",
            "-verbose"}

        ' Skips walks the disk to find coded pages, so building these arguments can take time on a
        ' large site.
        For Each Mark As Tuple(Of String, String) In Skips(Site, Source, Kind)
            GiveArgs.Add("-skip:objectName=" & Mark.Item1 & ",absolutePath=""" & Mark.Item2 & """")
        Next
        ' With -whatif, Web Deploy reports the same file lines without changing the host, which
        ' PreviewAsync relies on.
        If Preview Then GiveArgs.Add("-whatif")

        Return GiveArgs
    End Function

    ''' <summary>
    ''' Why the account cannot be used for a send, or empty if it can.
    ''' </summary>
    Public Shared Function Unusable(Account As HostAccount) As String
        ' The account's own completeness check comes first; its Missing text goes straight into
        ' the message.
        If Not Account.Complete Then Return "The Host account is missing " & Account.Missing & "."
        ' A quotation mark in any of these would end the quoted field early in the raw command
        ' lines built here, so such an account is refused before anything runs.
        For Each Line As String In {Account.Server, Account.SiteName, Account.UserName, Account.Password}
            If Line.Contains(""""c) Then
                Return "A quotation mark in the Host account cannot be passed to Web Deploy."
            End If
        Next
        Return ""
    End Function

    ' ---- WHAT WEB DEPLOY SAYS ----

    ''' <summary>The action and the file of a Web Deploy output line, or Nothing if it is not about a file.</summary>
    Public Shared Function ChangeIn(Line As String) As Tuple(Of String, String)
        ' The line is trimmed first, and Nothing becomes empty. For "Info: Updating filePath
        ' (Site1\Default.aspx)." the result is ("Updating", "Site1\Default.aspx"), and a line
        ' without a file action returns Nothing.
        Dim Found As Match = FileLine.Match(If(Line, "").Trim())
        If Not Found.Success Then Return Nothing
        Return Tuple.Create(Found.Groups(1).Value, Found.Groups(2).Value)
    End Function

    ''' <summary>
    ''' The reason Web Deploy reports for a failure, in words for a message
    ''' box; empty if nothing in its output points at one.
    ''' </summary>
    Public Shared Function WhyFrom(Output As IEnumerable(Of String)) As String
        ' The note lines are gathered first, while the known causes below are searched for across
        ' all of the output joined together, so a credential problem is named even when no line
        ' starts with Error.
        Dim Notes As List(Of String) = (From L In Output
                                         Where Regex.IsMatch(L, "^\s*(Error|Error code|Fatal)\b", RegexOptions.IgnoreCase) _
                                            OrElse L.Contains("ERROR_")).ToList()

        Dim Joined As String = String.Join(" ", Output)
        ' The checks run in this order, so output that mentions both a 401 and an unreachable host
        ' is reported as a rejected user name or password.
        If Regex.IsMatch(Joined, "\(401\)|Unauthorized|ERROR_USER_UNAUTHORIZED|credentials", RegexOptions.IgnoreCase) Then
            Return "The host did not accept the user name or password."
        End If
        If Regex.IsMatch(Joined, "\(404\)|\(403\)|ERROR_DESTINATION_NOT_REACHABLE|Could not connect|remote name could not be resolved|No such host", RegexOptions.IgnoreCase) Then
            Return "The host could not be reached at that server address (or the site name is not one it has)."
        End If
        If Regex.IsMatch(Joined, "ERROR_CERTIFICATE_VALIDATION_FAILED", RegexOptions.IgnoreCase) Then
            Return "The host's certificate was not accepted, so nothing was sent."
        End If
        ' Nothing that looks like an error means the caller falls back to a message with the exit
        ' code.
        If Notes.Count = 0 Then Return ""

        ' Only the first note counts. "Error: Access to the path is denied." becomes "Access to
        ' the path is denied.", and "Error Code: ERROR_X" becomes "ERROR_X".
        Dim Head As String = Notes(0).Trim()
        Return Regex.Replace(Head, "^Error( code)?:\s*", "", RegexOptions.IgnoreCase)
    End Function

    ' ---- WHAT BELONGS TO THE SITE ----

    ''' <summary>Whether a file is one that is ever sent.</summary>
    Public Shared Function Sendable(Site As String, FullName As String) As Boolean
        ' Applies to a single file the same rules that Skips gives Web Deploy: extension, exact
        ' name, .git and ~$ prefixes, and web.config at the root.
        Dim Name As String = IO.Path.GetFileName(FullName)

        If NeverSentKinds.Contains(IO.Path.GetExtension(Name), StringComparer.OrdinalIgnoreCase) Then Return False
        If NeverSentNames.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Return False
        ' The ~$ prefix is compared exactly, while .git is compared without regard to case, as in
        ' the skip expression.
        If Name.StartsWith(".git", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("~$", StringComparison.Ordinal) Then Return False

        ' The web.config files at the site root stay with the host.
        If String.Equals(IO.Path.GetDirectoryName(FullName).TrimEnd("\"c), Site.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) AndAlso
           Regex.IsMatch(Name, "^web(\.[^\\]+)?\.config$", RegexOptions.IgnoreCase) Then Return False

        ' Folder rules such as bin or .edit folders are not checked here; ChangedSince keeps them
        ' out by not entering those folders.
        Return True
    End Function

    ' ---- WHAT CHANGED ----

    ''' <summary>
    ''' Everything under the folder created or written after Since, sorted
    ''' by kind. Included (if not Nothing) decides which files count as
    ''' inside; the others go to Outside.
    ''' </summary>
    Public Shared Function ChangedSince(Site As String, Source As String, Kind As Reach, Since As DateTime,
                                        Cancel As Threading.CancellationToken, Optional Included As Func(Of String, Boolean) = Nothing) As Changes

        ' Walks the tree with an explicit stack; each folder is read on its own, so a failure in
        ' one folder loses only what was not yet read from it.
        Dim Found As New Changes
        Dim Stack As New Stack(Of String)
        Stack.Push(Source.TrimEnd("\"c))

        While Stack.Count > 0
            ' Cancellation is checked once per folder; the OperationCanceledException goes out to
            ' the caller instead of being swallowed like other errors.
            Cancel.ThrowIfCancellationRequested()
            Dim Here As String = Stack.Pop()
            ' Here is always trimmed of trailing backslashes, since it comes from the trimmed
            ' Source or from GetDirectories, so comparing it with the trimmed Site is exact.
            Dim AtSite As Boolean = String.Equals(Here, Site.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
            Dim IsRoot As Boolean = String.Equals(Here, Source.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)

            Try
                For Each Item As FileInfo In New DirectoryInfo(Here).EnumerateFiles()
                    ' A file counts from the later of its creation and write times, so a file
                    ' copied in with an old write time still counts as changed. Both are UTC and
                    ' compared to Since without converting its Kind, so Since must be given in
                    ' UTC.
                    Dim [When] As DateTime = If(Item.CreationTimeUtc > Item.LastWriteTimeUtc, Item.CreationTimeUtc, Item.LastWriteTimeUtc)
                    If [When] <= Since Then Continue For
                    ' .vb and .cs files go only to Code, and only when included; an excluded code
                    ' file is dropped and never reaches Outside.
                    If CodeKinds.Contains(Item.Extension, StringComparer.OrdinalIgnoreCase) Then
                        If Included Is Nothing OrElse Included(Item.FullName) Then Found.Code.Add(Item.FullName)
                    ElseIf Sendable(Site, Item.FullName) Then
                        ' Among sendable files, the Included filter is applied before the
                        ' coded-page test, so an excluded coded page goes to Outside and not to
                        ' Coded.
                        If Included IsNot Nothing AndAlso Not Included(Item.FullName) Then
                            Found.Outside.Add(Item.FullName)
                        ElseIf IsCoded(Item.FullName) Then
                            Found.Coded.Add(Item.FullName)
                        Else
                            Found.Files.Add(Item.FullName)
                        End If
                    End If
                Next

                ' These skips match the folder rules in Skips: left-out root folders at the site
                ' root, any .edit folder, and, for one page, the page subfolders directly under
                ' Source.
                Dim Left As List(Of String) = If(AtSite, RootFoldersLeftOut(Site), New List(Of String))
                For Each Folder As String In Directory.GetDirectories(Here)
                    Dim Name As String = IO.Path.GetFileName(Folder)
                    If Left.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                    If Name.EndsWith(".edit", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Kind = Reach.OnePage AndAlso IsRoot AndAlso IsPage(Folder) Then Continue For
                    Stack.Push(Folder)
                Next
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown so that the stop ends the whole scan; any other error
                ' in a folder is ignored and the walk goes on.
                Throw
            Catch ex As Exception
            End Try
        End While

        ' Only SiteContent reports code that lives outside the site; only its write time is
        ' compared to Since.
        If Kind = Reach.SiteContent Then
            For Each Project As String In LinkedCode(Site)
                Try
                    Dim Made As New FileInfo(Project)
                    If Made.Exists AndAlso Made.LastWriteTimeUtc > Since Then Found.Code.Add(Project)
                Catch ex As Exception
                End Try
            Next
        End If

        ' Only Files is sorted; the other lists keep the order of the walk.
        Found.Files.Sort(StringComparer.OrdinalIgnoreCase)
        Return Found
    End Function

    ''' <summary>The code files the site's projects compile from outside the site folder.</summary>
    Public Shared Function LinkedCode(Site As String) As List(Of String)
        ' Looks only at .vbproj and .csproj files directly in the site root; any read or parse
        ' error returns the paths found so far.
        Dim Found As New List(Of String)
        Try
            For Each Project As String In Directory.GetFiles(Site, "*.vbproj").Concat(Directory.GetFiles(Site, "*.csproj"))
                ' Only Include values starting with "..", which point above the project folder,
                ' are taken; files compiled from inside the site are left to the folder walk.
                For Each Ref As Match In Regex.Matches(File.ReadAllText(Project), "<Compile\s+Include=""(\.\.[^""]+)""", RegexOptions.IgnoreCase)
                    ' The value is unescaped from URL-style percent codes and resolved against the
                    ' site, so Include="..\Shared\Util.vb" with Site C:\Web\Site gives
                    ' C:\Web\Shared\Util.vb.
                    Dim Full As String = IO.Path.GetFullPath(IO.Path.Combine(Site, Uri.UnescapeDataString(Ref.Groups(1).Value)))
                    ' Two projects linking the same file give it once, compared without regard to
                    ' case.
                    If Not Found.Contains(Full, StringComparer.OrdinalIgnoreCase) Then Found.Add(Full)
                Next
            Next
        Catch ex As Exception
        End Try
        Return Found
    End Function

    ' ---- THE LIST OF FILES ----
    Public Shared Function RemoteName(Account As HostAccount, Site As String, FullName As String) As String
        ' SiteName is trimmed of spaces and slashes, then joined with the path relative to Site
        ' using forward slashes; Site1 with a relative path of about\Default.aspx gives
        ' Site1/about/Default.aspx.
        Return Account.SiteName.Trim().Trim("/"c) & "/" & FenreVel.Net48.GetRelativePath(Site, FullName).Replace("\"c, "/"c)
    End Function

    ''' <summary>
    ''' The two <c>sitemanifest</c> lists for a send of single files: the
    ''' files here, and the same files on the host.
    ''' </summary>
    Public Shared Function Manifests(Account As HostAccount, Site As String, Files As IEnumerable(Of String)) As Tuple(Of String, String)
        ' Both lists are built in the same order from the same Files, one entry each, so the nth
        ' local path and the nth host path stand for the same file.
        Dim Here As New StringBuilder("<sitemanifest>" & vbCrLf)
        Dim There As New StringBuilder("<sitemanifest>" & vbCrLf)

        For Each Item As String In Files
            ' SecurityElement.Escape turns &, <, >, " and ' into XML entities so paths containing
            ' them keep the manifest well formed.
            Here.Append("  <contentPath path=""").Append(Security.SecurityElement.Escape(Item)).
                 Append(""" />").Append(vbCrLf)
            There.Append("  <contentPath path=""").Append(Security.SecurityElement.Escape(RemoteName(Account, Site, Item))).
                  Append(""" />").Append(vbCrLf)
        Next

        Here.Append("</sitemanifest>" & vbCrLf)
        There.Append("</sitemanifest>" & vbCrLf)
        Return Tuple.Create(Here.ToString(), There.ToString())
    End Function

    ''' <summary>
    ''' The arguments of a Web Deploy <c>sync</c> from one manifest to the
    ''' other, with DoNotDeleteRule.
    ''' </summary>
    Public Shared Function ListArguments(Account As HostAccount, HereFile As String, ThereFile As String, Preview As Boolean) As List(Of String)
        ' Same verb, rule and verbose output as Arguments, but source and destination are the two
        ' manifest files, so no skip rules are needed: the list already holds only the chosen
        ' files.
        Dim GiveArgs As New List(Of String) From {
            "-verb:sync",
            "-source:manifest=""" & HereFile & """",
            "-dest:manifest=""" & ThereFile & """,computerName=""" & Account.Server.Trim() & """,userName=""" & Account.UserName.Trim() &
                """,password=""" & Account.Password & """,authType=Basic",
            "-enableRule:DoNotDeleteRule",
            "-verbose"}
        If Preview Then GiveArgs.Add("-whatif")
        Return GiveArgs
    End Function

    ''' <summary>Whether a path on the host, relative to the site, is the host's own and must be left alone.</summary>
    Public Shared Function Kept(Relative As String, IsFolder As Boolean) As Boolean
        ' Slashes are made into backslashes and trimmed at both ends before splitting, so
        ' /bin/x.dll and bin\x.dll both give the parts bin and x.dll.
        Dim Parts() As String = If(Relative, "").Replace("/"c, "\"c).Trim("\"c).Split("\"c)
        ' An empty or all-slash path is the site root itself, which is always kept.
        If Parts.Length = 0 OrElse Parts(0) = "" Then Return True  ' THE SITE ITSELF
        ' A host folder at the root is kept as a folder, and so is anything inside it; a plain
        ' file named bin at the root is not covered by this rule.
        If HostsOwnFolders.Contains(Parts(0), StringComparer.OrdinalIgnoreCase) Then
            If IsFolder OrElse Parts.Length > 1 Then Return True
        End If
        ' web.config, web.<anything>.config and app_offline.htm are kept only as files directly in
        ' the root; the same names deeper down are not protected.
        If Parts.Length = 1 AndAlso Not IsFolder Then
            If Regex.IsMatch(Parts(0), "^web(\.[^\\]+)?\.config$", RegexOptions.IgnoreCase) Then Return True
            If String.Equals(Parts(0), "app_offline.htm", StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        Return False
    End Function

    ' ---- THE FOLDER AS IT STANDS ----

    ''' <summary>
    ''' The arguments of a Web Deploy <c>dump</c> of a folder of the host,
    ''' as XML.
    ''' </summary>
    Public Shared Function HostListArguments(Account As HostAccount, Optional Under As String = "") As List(Of String)
        ' Under is relative to the site; empty or "." lists the whole site, and backslashes become
        ' forward slashes, so news\2024 gives SiteName/news/2024.
        Dim Here As String = Account.SiteName.Trim().Trim("/"c)
        Dim UnderSite As String = If(Under, "").Replace("\"c, "/"c).Trim("/"c)
        If UnderSite <> "" AndAlso UnderSite <> "." Then Here &= "/" & UnderSite

        ' The dump verb with -xml writes the folder tree as XML, which Removals reads; no -verbose
        ' is added here.
        Dim GiveArgs As New List(Of String) From {
            "-verb:dump",
            "-source:contentPath=""" & Here & """,computerName=""" & Account.Server.Trim() & """,userName=""" &
                Account.UserName.Trim() & """,password=""" & Account.Password & """,authType=Basic",
            "-xml"}
        Return GiveArgs
    End Function

    ''' <summary>
    ''' What the host's list of the site has that this computer does not,
    ''' relative to the site; the host's own things are left out. Under
    ''' narrows it to one folder; OwnOnly leaves out folders that are pages.
    ''' </summary>
    Public Shared Function Removals(Site As String, HostList As String, Optional Under As String = "",
                                    Optional OwnOnly As Boolean = False) As List(Of String)
        Dim Found As New List(Of String)
        ' The XML is cut from the first "<output" to the end of the last "</output>", so text the
        ' tool prints before or after it does not reach the parser.
        Dim From As Integer = HostList.IndexOf("<output", StringComparison.OrdinalIgnoreCase)
        Dim Through As Integer = HostList.LastIndexOf("</output>", StringComparison.OrdinalIgnoreCase)
        If From < 0 OrElse Through < From Then Throw New InvalidDataException("The host's list of the site could not be read.")

        ' The first dirPath under a contentPath element is taken as the listed folder; its
        ' children are compared with the local folder.
        Dim Root As XElement = XDocument.Parse(HostList.Substring(From, Through + "</output>".Length - From)).
            Descendants("contentPath").Elements("dirPath").FirstOrDefault()
        If Root Is Nothing Then Throw New InvalidDataException("The host's list of the site has no folder in it.")

        ' An empty Under means the whole site; a trailing backslash is trimmed so the relative
        ' path and the Path.Combine calls below are consistent.
        Dim Here As String = (If(String.IsNullOrWhiteSpace(Under), Site, Under)).TrimEnd("\"c)
        Dim Relative As String = FenreVel.Net48.GetRelativePath(Site.TrimEnd("\"c), Here)
        If Relative = "." Then Relative = ""
        ' A folder whose path relative to the site starts with ".." or stays rooted lies outside
        ' the site and is refused, so nothing outside it can be listed for removal.
        If Relative.StartsWith("..", StringComparison.Ordinal) OrElse Path.IsPathRooted(Relative) Then
            Throw New InvalidDataException("That folder is not in the site.")
        End If

        Gone(Here, Relative, Root, Found, OwnOnly)
        Return Found
    End Function

    ''' <summary>
    ''' Compares one host folder with the local folder Here; Found gets paths relative to the site,
    ''' with backslashes, ready for Kept and RemovalManifest.
    ''' </summary>
    Private Shared Sub Gone(Here As String, Relative As String, Folder As XElement, Found As List(Of String), Optional OwnOnly As Boolean = False)
        For Each Item As XElement In Folder.Elements()
            Dim Name As String = If(CStr(Item.Attribute("path")), "")
            ' Only plain child names are used; entries with separators, "." or ".." are passed
            ' over so a path can never leave the folder being compared.
            If Name = "" OrElse Name.Contains("\"c) OrElse Name.Contains("/"c) OrElse Name = "." OrElse Name = ".." Then Continue For
            Dim Rel As String = If(Relative = "", Name, Relative & "\" & Name)
            Dim At As String = Path.Combine(Here, Name)

            If Item.Name.LocalName = "dirPath" Then
                ' Kept is checked on the path relative to the site, so the host's own root folders
                ' are skipped even when they turn up under the root.
                If Kept(Rel, True) Then Continue For
                ' OwnOnly leaves out page folders, whether the local folder is a page or the
                ' host's entry holds a Default.aspx; the recursion below passes False, so this
                ' applies only at the first level.
                If OwnOnly AndAlso (IsPage(At) OrElse Item.Elements("filePath").Any(
                    Function(Inside) String.Equals(CStr(Inside.Attribute("path")), "Default.aspx", StringComparison.OrdinalIgnoreCase))) Then Continue For
                ' A host folder that exists here is compared entry by entry; one that does not
                ' exist here is listed once as a whole, not file by file.
                If Directory.Exists(At) Then
                    Gone(At, Rel, Item, Found, False)
                Else
                    Found.Add(Rel)
                End If
            ElseIf Item.Name.LocalName = "filePath" AndAlso Not Kept(Rel, False) AndAlso Not File.Exists(At) Then
                Found.Add(Rel)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The <c>sitemanifest</c> list of the host's paths to delete.
    ''' </summary>
    Public Shared Function RemovalManifest(Account As HostAccount, Places As IEnumerable(Of String)) As String
        Dim There As New StringBuilder("<sitemanifest>" & vbCrLf)
        For Each Item As String In Places
            There.Append("  <contentPath path=""").Append(Security.SecurityElement.Escape(Account.SiteName.Trim().Trim("/"c) & "/" & Item.Replace("\"c, "/"c))).
                  Append(""" />").Append(vbCrLf)
        Next
        There.Append("</sitemanifest>" & vbCrLf)
        Return There.ToString()
    End Function

    ''' <summary>
    ''' The arguments of a Web Deploy <c>delete</c> of what the manifest lists.
    ''' </summary>
    Public Shared Function RemovalArguments(Account As HostAccount, ThereFile As String) As List(Of String)
        ' The delete verb removes what the manifest names on the destination; there is no -whatif,
        ' so this always acts on the host.
        Dim GiveArgs As New List(Of String) From {
            "-verb:delete",
            "-dest:manifest=""" & ThereFile & """,computerName=""" & Account.Server.Trim() & """,userName=""" & Account.UserName.Trim() &
                """,password=""" & Account.Password & """,authType=Basic",
            "-verbose"}
        Return GiveArgs
    End Function

    ' ---- THE BUILD ----

    ''' <summary>
    ''' The MSBuild arguments that build the site's project and publish it to
    ''' the host with a publish profile.
    ''' </summary>
    Public Shared Function BuildArguments(Account As HostAccount, ProjectFile As String, ProfileName As String) As List(Of String)
        ' Raw is False for this run, so each entry goes through FenreVel.Net48.ArgumentList whole;
        ' the values are only MSBuild-escaped here. SkipExtraFilesOnServer keeps host files the
        ' publish does not produce, and AllowUntrustedCertificate=false means the host's
        ' certificate must be valid.
        Return New List(Of String) From {
            ProjectFile,
            "/nologo", "/v:minimal", "/restore",
            "/p:Configuration=Release",
            "/p:DeployOnBuild=true",
            "/p:PublishProfile=" & Escaped(ProfileName),
            "/p:MSDeployServiceURL=" & Escaped(Account.Server.Trim()),
            "/p:DeployIisAppPath=" & Escaped(Account.SiteName.Trim()),
            "/p:UserName=" & Escaped(Account.UserName.Trim()),
            "/p:Password=" & Escaped(Account.Password),
            "/p:SkipExtraFilesOnServer=True",
            "/p:AllowUntrustedCertificate=false"}
    End Function

    ''' <summary>A value as MSBuild should take it as text: its special characters escaped with percent codes.</summary>
    Private Shared Function Escaped(Value As String) As String
        ' % is replaced first, so the percent signs of later codes are not escaped again; "a;b%"
        ' becomes "a;b%25" and then "a%3Bb%25".
        Return Value.Replace("%", "%25").Replace(";", "%3B").Replace("$", "%24").Replace(
            "@", "%40").Replace("'", "%27").Replace("*", "%2A").Replace("?", "%3F").Replace(",", "%2C")
    End Function

    ' ---- THE WEB DEPLOY RUN ----

    ''' <summary>
    ''' Run a tool, collecting its output lines; the cancel kills it.
    ''' </summary>
    Public Shared Async Function RunAsync(Exe As String, Args As IEnumerable(Of String), OnLine As Action(Of String),
                                          Cancel As CancellationToken, Optional Raw As Boolean = False) As Task(Of Tuple(Of Integer, List(Of String)))
        ' Lines gets both standard output and standard error in the order their events arrive,
        ' which is the list callers search with ChangeIn and WhyFrom.
        Dim Lines As New List(Of String)
        Dim Info As New ProcessStartInfo(Exe) With {
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8}
        ' Raw joins the arguments with spaces exactly as written, so the quotation marks inside
        ' Web Deploy arguments reach the tool unchanged; otherwise each argument is added to the
        ' argument list one by one.
        If Raw Then
            Info.Arguments = String.Join(" ", Args)
        Else
            For Each One As String In Args
                FenreVel.Net48.ArgumentList(Info).Add(One)
            Next
        End If

        Using Running As New Process With {.StartInfo = Info}
            ' Output and error events can fire on different threads at once, so each line is added
            ' under a lock on Lines; an exception in OnLine is swallowed so a failing callback
            ' cannot stop the reading.
            Dim Heard As DataReceivedEventHandler =
                Sub(Sender As Object, E As DataReceivedEventArgs)
                    If E.Data IsNot Nothing Then
                        SyncLock Lines
                            Lines.Add(E.Data)
                        End SyncLock
                        Try
                            OnLine?.Invoke(E.Data)
                        Catch ex As Exception
                        End Try
                    End If
                End Sub
            AddHandler Running.OutputDataReceived, Heard
            AddHandler Running.ErrorDataReceived, Heard
            ' Both streams start being read right after Start, so a tool that writes a lot does
            ' not block on a full pipe.
            Running.Start()
            Running.BeginOutputReadLine()
            Running.BeginErrorReadLine()

            ' The registration is disposed when the wait ends, so a cancel that comes later does
            ' not try to kill a process that has been disposed.
            Using Cancel.Register(Sub()
                                      Try
                                          ' Kill ends the tool itself; net48 has no kill of the
                                          ' whole process tree.
                                          If Not Running.HasExited Then Running.Kill()
                                      Catch ex As Exception
                                      End Try
                                  End Sub)
                ' The blocking wait runs on a pool thread so the caller's thread is free; the
                ' second WaitForExit without a timeout also waits for the redirected streams to
                ' reach their end, so Lines is complete before it is copied.
                Await Task.Run(Sub() Running.WaitForExit()).ConfigureAwait(False)
                Running.WaitForExit()
            End Using

            ' A cancel that killed the tool, or that came as it ended, is raised as
            ' OperationCanceledException regardless of the exit code, which the callers turn into
            ' Stopped.
            If Cancel.IsCancellationRequested Then Throw New OperationCanceledException(Cancel)

            ' A copy of the lines is returned, taken under the lock, so late handler calls cannot
            ' change the list the caller reads.
            SyncLock Lines
                Return Tuple.Create(Running.ExitCode, New List(Of String)(Lines))
            End SyncLock
        End Using
    End Function

    ''' <summary>What a send would do, without sending.</summary>
    Public Shared Async Function PreviewAsync(Account As HostAccount, Site As String, Source As String, Kind As Reach,
                                              Cancel As CancellationToken) As Task(Of Outcome)
        ' The same run as SendAsync with -whatif and no progress, so the Outcome lists what would
        ' be added, updated or deleted.
        Return Await SyncAsync(Account, Site, Source, Kind, True, Nothing, Cancel).ConfigureAwait(False)
    End Function

    ''' <summary>Send a folder to the host.</summary>
    Public Shared Async Function SendAsync(Account As HostAccount, Site As String, Source As String, Kind As Reach,
                                           Progress As Action(Of Integer, String), Cancel As CancellationToken) As Task(Of Outcome)
        ' Runs the folder sync for real; Progress gets a running count and the path from each file
        ' line as the tool prints it.
        Return Await SyncAsync(Account, Site, Source, Kind, False, Progress, Cancel).ConfigureAwait(False)
    End Function

    Private Shared Async Function SyncAsync(Account As HostAccount, Site As String, Source As String, Kind As Reach, Preview As Boolean,
                                            Progress As Action(Of Integer, String), Cancel As CancellationToken) As Task(Of Outcome)
        ' Each early return leaves Worked False with Why set; only an exit code of 0 sets Worked.
        Dim Result As New Outcome
        Try
            Dim Problem As String = Unusable(Account)
            If Problem <> "" Then
                Result.Why = Problem
                Return Result
            End If
            Dim Tool As String = HostTools.WebDeploy()
            If Tool = "" Then
                Result.Why = "Web Deploy is not on this computer. Settings > Helpers says where to get it."
                Return Result
            End If

            Dim Count As Integer = 0
            ' The arguments are built on a pool thread because Skips walks the folders to find
            ' coded pages.
            Dim GiveArgs As List(Of String) = Await Task.Run(Function() Arguments(Account, Site, Source, Kind, Preview), Cancel).ConfigureAwait(False)
            ' Each argument plus a separating space is counted. Past 30000 characters the command
            ' line would come near the Windows limit of 32767, mostly because of the exact-path
            ' rules for coded pages, so the send is refused with a message instead.
            If GiveArgs.Sum(Function(One) One.Length + 1) > 30000 Then
                Result.Why = "So many pages have code behind them that Web Deploy cannot be told to leave them out. Upload > Site sends them."
                Return Result
            End If

            Dim Ran As Tuple(Of Integer, List(Of String)) = Await RunAsync(Tool, GiveArgs,
                Sub(Line As String)
                    Dim Change As Tuple(Of String, String) = ChangeIn(Line)
                    ' The counter goes up through Interlocked because output and error lines
                    ' arrive on different threads.
                    If Change IsNot Nothing Then Progress?.Invoke(Interlocked.Increment(Count), Change.Item2)
                End Sub, Cancel, True).ConfigureAwait(False)

            ' The totals are counted again from the full output after the run, not from the
            ' progress calls: Deleting lines add to Deleted, and Adding and Updating lines add the
            ' path to Files.
            For Each Written As String In Ran.Item2
                Dim Change As Tuple(Of String, String) = ChangeIn(Written)
                If Change IsNot Nothing Then
                    If String.Equals(Change.Item1, "Deleting", StringComparison.OrdinalIgnoreCase) Then
                        Result.Deleted += 1
                    Else
                        Result.Files.Add(Change.Item2)
                    End If
                End If
            Next

            ' A non-zero exit still leaves Files and Deleted filled from the lines that came out
            ' before the failure.
            If Ran.Item1 <> 0 Then
                Dim Said As String = WhyFrom(Ran.Item2)
                Result.Why = If(Said = "", "Web Deploy stopped with code " & Ran.Item1 & ".", Said)
                Return Result
            End If
            Result.Worked = True
        Catch ex As OperationCanceledException
            Result.Stopped = True
            Result.Why = "Stopped."
        Catch ex As Exception
            Result.Why = "Web Deploy could not be run: " & ex.Message
        End Try
        Return Result
    End Function

    ''' <summary>Send single files to the host, through two manifests.</summary>
    Public Shared Async Function SyncFilesAsync(Account As HostAccount, Site As String, Files As List(Of String), Preview As Boolean,
                                                Progress As Action(Of Integer, String), Cancel As CancellationToken) As Task(Of Outcome)
        Dim Result As New Outcome
        ' A new folder under the temporary path for each run, so runs at the same time do not
        ' overwrite each other's manifests; the Finally below removes it with its contents.
        Dim Work As String = Path.Combine(Path.GetTempPath(), "DesktopMinderUpload-" & Guid.NewGuid().ToString("N"))
        Try
            Dim Problem As String = Unusable(Account)
            If Problem <> "" Then
                Result.Why = Problem
                Return Result
            End If
            Dim Tool As String = HostTools.WebDeploy()
            If Tool = "" Then
                Result.Why = "Web Deploy is not on this computer. Settings > Helpers says where to get it."
                Return Result
            End If

            Directory.CreateDirectory(Work)
            Dim Lists As Tuple(Of String, String) = Manifests(Account, Site, Files)
            Dim HereFile As String = Path.Combine(Work, "here.xml")
            Dim ThereFile As String = Path.Combine(Work, "there.xml")
            ' The manifests are written as UTF-8 without a byte order mark.
            File.WriteAllText(HereFile, Lists.Item1, New UTF8Encoding(False))
            File.WriteAllText(ThereFile, Lists.Item2, New UTF8Encoding(False))

            Dim Count As Integer = 0
            Dim Ran As Tuple(Of Integer, List(Of String)) = Await RunAsync(Tool, ListArguments(Account, HereFile, ThereFile, Preview),
                Sub(Line As String)
                    Dim Change As Tuple(Of String, String) = ChangeIn(Line)
                    If Change IsNot Nothing Then Progress?.Invoke(Interlocked.Increment(Count), Change.Item2)
                End Sub, Cancel, True).ConfigureAwait(False)

            For Each Written As String In Ran.Item2
                Dim Change As Tuple(Of String, String) = ChangeIn(Written)
                If Change IsNot Nothing Then
                    If String.Equals(Change.Item1, "Deleting", StringComparison.OrdinalIgnoreCase) Then
                        Result.Deleted += 1
                    Else
                        Result.Files.Add(Change.Item2)
                    End If
                End If
            Next

            ' Files and Deleted are filled from the output even when the exit code reports a
            ' failure.
            If Ran.Item1 <> 0 Then
                Dim Said As String = WhyFrom(Ran.Item2)
                Result.Why = If(Said = "", "Web Deploy stopped with code " & Ran.Item1 & ".", Said)
                Return Result
            End If
            Result.Worked = True
        Catch ex As OperationCanceledException
            Result.Stopped = True
            Result.Why = "Stopped."
        Catch ex As Exception
            Result.Why = "Web Deploy could not be run: " & ex.Message
        Finally
            Try
                If Directory.Exists(Work) Then Directory.Delete(Work, True)
            Catch ex As Exception
            End Try
        End Try
        Return Result
    End Function

    ''' <summary>What the host has under a folder that this computer no longer has.</summary>
    Public Shared Async Function LeftoversAsync(Account As HostAccount, Site As String, Source As String, Kind As Reach,
                                                Cancel As CancellationToken) As Task(Of Leftovers)
        Dim Result As New Leftovers
        ' Whole is true when Source is the site root, which is compared after trimming backslashes
        ' and without regard to case.
        Dim Whole As Boolean = String.Equals(Source.TrimEnd("\"c), Site.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
        Try
            Dim Problem As String = Unusable(Account)
            If Problem <> "" Then
                Result.Why = Problem
                Return Result
            End If
            Dim Tool As String = HostTools.WebDeploy()
            If Tool = "" Then
                Result.Why = "Web Deploy is not on this computer. Settings > Helpers says where to get it."
                Return Result
            End If

            ' A folder below the site is listed on its own by passing its path relative to the
            ' site; the whole site passes an empty Under.
            Dim Ran As Tuple(Of Integer, List(Of String)) = Await RunAsync(Tool, HostListArguments(Account, If(Whole, "", FenreVel.Net48.GetRelativePath(Site, Source))),
                                                                           Nothing, Cancel, True).ConfigureAwait(False)
            If Ran.Item1 <> 0 Then
                ' For a subfolder, a not-found failure means the host does not have that folder
                ' yet, so nothing there can be left behind and the result is a success with no
                ' places. A 404 is excluded because WhyFrom treats it as an unreachable host.
                If Not Whole AndAlso Regex.IsMatch(String.Join(" ", Ran.Item2), "does not exist|could not be found|not found|ERROR_PATH_NOT_FOUND|ERROR_SITE_DOES_NOT_EXIST", RegexOptions.IgnoreCase) AndAlso
                   Not Regex.IsMatch(String.Join(" ", Ran.Item2), "\(404\)", RegexOptions.IgnoreCase) Then
                    Result.Worked = True
                    Return Result
                End If
                Dim Said As String = WhyFrom(Ran.Item2)
                Result.Why = If(Said = "", "Web Deploy stopped with code " & Ran.Item1 & ".", Said)
                Return Result
            End If

            ' The lines are joined with line feeds so the XML can be parsed again; with OnePage,
            ' folders that are pages of their own are not listed as leftovers.
            Result.Places.AddRange(Removals(Site, String.Join(vbLf, Ran.Item2), If(Whole, "", Source), Kind = Reach.OnePage))
            Result.Worked = True
        Catch ex As OperationCanceledException
            Result.Stopped = True
            Result.Why = "Stopped."
        Catch ex As Exception
            Result.Why = "The host's list of the site could not be used: " & ex.Message
        End Try
        Return Result
    End Function

    ''' <summary>Take places away from the host.</summary>
    Public Shared Async Function RemoveAsync(Account As HostAccount, Places As List(Of String), Progress As Action(Of Integer, String),
                                             Cancel As CancellationToken) As Task(Of Outcome)
        Dim Result As New Outcome
        Dim Work As String = Path.Combine(Path.GetTempPath(), "DesktopMinderUpload-" & Guid.NewGuid().ToString("N"))
        Try
            Dim Problem As String = Unusable(Account)
            If Problem <> "" Then
                Result.Why = Problem
                Return Result
            End If
            ' Places do not say whether each path is a file or a folder, so a place is refused if
            ' either reading would make it the host's own, and then nothing is deleted at all.
            If Places.Any(Function(One) Kept(One, False) OrElse Kept(One, True)) Then
                Result.Why = "Something of the host's own was on the list to take away, so nothing was taken."
                Return Result
            End If
            Dim Tool As String = HostTools.WebDeploy()
            If Tool = "" Then
                Result.Why = "Web Deploy is not on this computer. Settings > Helpers says where to get it."
                Return Result
            End If

            Directory.CreateDirectory(Work)
            Dim ThereFile As String = Path.Combine(Work, "gone.xml")
            File.WriteAllText(ThereFile, RemovalManifest(Account, Places), New UTF8Encoding(False))

            Dim Count As Integer = 0
            Dim Ran As Tuple(Of Integer, List(Of String)) = Await RunAsync(Tool, RemovalArguments(Account, ThereFile),
                Sub(Line As String)
                    Dim Change As Tuple(Of String, String) = ChangeIn(Line)
                    If Change IsNot Nothing Then Progress?.Invoke(Interlocked.Increment(Count), Change.Item2)
                End Sub, Cancel, True).ConfigureAwait(False)

            ' Every line ChangeIn recognises is counted as a deletion here, whatever its action
            ' word.
            Result.Deleted = Ran.Item2.Where(Function(Line) ChangeIn(Line) IsNot Nothing).Count()
            If Ran.Item1 <> 0 Then
                Dim Said As String = WhyFrom(Ran.Item2)
                Result.Why = If(Said = "", "Web Deploy stopped with code " & Ran.Item1 & ".", Said)
                Return Result
            End If
            Result.Worked = True
        Catch ex As OperationCanceledException
            Result.Stopped = True
            Result.Why = "Stopped."
        Catch ex As Exception
            Result.Why = "Web Deploy could not be run: " & ex.Message
        Finally
            Try
                If Directory.Exists(Work) Then Directory.Delete(Work, True)
            Catch ex As Exception
            End Try
        End Try
        Return Result
    End Function

    ''' <summary>Check that the host takes the account, with a preview of an empty send.</summary>
    Public Shared Async Function ValidateAsync(Account As HostAccount, Cancel As CancellationToken) As Task(Of Outcome)
        Dim Result As New Outcome
        ' The empty folder created below is the source of the check, so the preview has nothing to
        ' send.
        Dim Work As String = Path.Combine(Path.GetTempPath(), "DesktopMinderHostCheck-" & Guid.NewGuid().ToString("N"))
        Try
            Dim Problem As String = Unusable(Account)
            If Problem <> "" Then
                Result.Why = Problem
                Return Result
            End If
            Dim Tool As String = HostTools.WebDeploy()
            If Tool = "" Then
                Result.Why = "Web Deploy is not on this computer. Settings > Helpers says where to get it."
                Return Result
            End If

            Directory.CreateDirectory(Work)
            ' A -whatif sync of an empty folder to a fixed subfolder of the site makes the host
            ' check the account without changing anything; no -verbose is given because only the
            ' exit code and any error lines matter.
            Dim GiveArgs As New List(Of String) From {
                "-verb:sync",
                "-source:contentPath=""" & Work & """",
                "-dest:contentPath=""" & Account.SiteName.Trim().Trim("/"c) & "/__desktop_minder_check__"",computerName=""" & Account.Server.Trim() &
                    """,userName=""" & Account.UserName.Trim() & """,password=""" & Account.Password & """,authType=Basic",
                "-enableRule:DoNotDeleteRule",
                "-whatif"}

            Dim Ran As Tuple(Of Integer, List(Of String)) = Await RunAsync(Tool, GiveArgs, Nothing, Cancel, True).ConfigureAwait(False)
            If Ran.Item1 <> 0 Then
                Dim Said As String = WhyFrom(Ran.Item2)
                Result.Why = If(Said = "", "Web Deploy stopped with code " & Ran.Item1 & ".", Said)
            Else
                Result.Worked = True
            End If
        Catch ex As OperationCanceledException
            Result.Stopped = True
            Result.Why = "Stopped."
        Catch ex As Exception
            Result.Why = "Web Deploy could not be run: " & ex.Message
        Finally
            Try
                ' The folder stays empty, so deleting it without recursion is enough; a failure to
                ' delete it is ignored.
                Directory.Delete(Work)
            Catch ex As Exception
            End Try
        End Try
        Return Result
    End Function

    ''' <summary>Build the site's project with MSBuild and publish it to the host.</summary>
    Public Shared Async Function BuildAndSendAsync(Account As HostAccount, ProjectFile As String, ProfileName As String,
                                                   OnLine As Action(Of String), Cancel As CancellationToken) As Task(Of Outcome)
        Dim Result As New Outcome
        Try
            Dim Problem As String = Unusable(Account)
            If Problem <> "" Then
                Result.Why = Problem
                Return Result
            End If
            Dim Tool As String = HostTools.MsBuild()
            ' Both MSBuild and its web targets must be found, or the build is not attempted.
            If Tool = "" OrElse HostTools.WebTargets(Tool) = "" Then
                Result.Why = "Building a site needs MSBuild with Visual Studio's web tools. Settings > Helpers says where to get them."
                Return Result
            End If

            ' Raw is False, so the arguments go through the argument list one by one; OnLine gets
            ' every line of the build as it comes.
            Dim Ran As Tuple(Of Integer, List(Of String)) = Await RunAsync(Tool, BuildArguments(Account, ProjectFile, ProfileName),
                                                                           OnLine, Cancel, False).ConfigureAwait(False)
            If Ran.Item1 <> 0 Then
                Dim Said As String = WhyFrom(Ran.Item2)
                If Said = "" Then
                    ' If WhyFrom finds nothing, the last output line that contains "error"
                    ' anywhere in it serves as the reason.
                    Said = Ran.Item2.LastOrDefault(Function(L) L.IndexOf("error", StringComparison.OrdinalIgnoreCase) >= 0)
                End If
                Result.Why = If(String.IsNullOrWhiteSpace(Said), "The build stopped with code " & Ran.Item1 & ".", Said.Trim())
                Return Result
            End If
            Result.Worked = True
        Catch ex As OperationCanceledException
            Result.Stopped = True
            Result.Why = "Stopped."
        Catch ex As Exception
            Result.Why = "MSBuild could not be run: " & ex.Message
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; everything is used through
    ''' Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
