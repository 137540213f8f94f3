Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports FenreVel

''' <summary>
''' What a website is, and how a folder comes to be known as one.
'''
''' A folder is a website when its own settings mark it as one, or when
''' it holds a web project and is not marked as a plain folder. Each
''' answer is remembered for a minute, behind a lock.
''' </summary>
Public NotInheritable Class Websites

    ''' <summary>What the website-open command puts in this folder's own settings to mark it as a website.</summary>
    Public Const KindWord As String = "Website"

    ''' <summary>The same wording said the other way - a folder marked to be opened as a plain folder.</summary>
    Public Const PlainWord As String = "Folder"

    ''' <summary>What each folder is known to be. Guarded by a lock.</summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, KeyValuePair(Of Boolean, Date))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The kinds of project file a folder may hold.</summary>
    Private Shared ReadOnly ProjectKinds() As String = {".vbproj", ".csproj"}

    ''' <summary>The names a website gives to its server-side machinery; none is its content.</summary>
    Private Shared ReadOnly Machinery As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) _
        From {"App_Start", "bin", "mobile-testing", "packages", "pdf-export"}

    ''' <summary>The faces a website gives its parts: its Content, the support beside it, and its Gateways, kept by size.</summary>
    Private Shared ReadOnly ContentsFaces As New Dictionary(Of Integer, Image)
    Private Shared ReadOnly SupportFaces As New Dictionary(Of Integer, Image)
    Private Shared ReadOnly GatewayFaces As New Dictionary(Of Integer, Image)

    ''' <summary>The face a website's Design folder wears.</summary>
    Private Shared ReadOnly DesignFaces As New Dictionary(Of Integer, Image)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Whether a folder is a website. The answer is judged once and held
    ''' for a minute.
    ''' </summary>
    Public Shared Function IsWebsite(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        Dim Key = Trimmed(Folder)
        ' A path made only of separators trims to an empty key.
        If Key = "" Then Return False
        SyncLock Known
            Dim Note As KeyValuePair(Of Boolean, Date) = Nothing
            ' The lock is released before Judged runs, so disk checks never block other callers.
            ' Two threads may then judge the same folder at once, and the later write wins.
            If Known.TryGetValue(Key, Note) AndAlso (Date.UtcNow - Note.Value) < TimeSpan.FromMinutes(1) Then Return Note.Key
        End SyncLock
        ' Not known: ask. This is a folder alone, not a tree of them.
        Dim Site = Judged(Key)
        SyncLock Known
            ' This empties the whole map rather than dropping the oldest entries once it passes
            ' 4096, so every folder is judged afresh afterwards.
            If Known.Count > 4096 Then Known.Clear()
            Known(Key) = New KeyValuePair(Of Boolean, Date)(Site, Date.UtcNow)
        End SyncLock
        Return Site
    End Function

    ''' <summary>
    ''' Put a folder's remembered answer out of mind - done at the place
    ''' that changes its word.
    ''' </summary>
    Public Shared Sub Forget(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Return
        SyncLock Known
            Known.Remove(Trimmed(Folder))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Put the remembered answer of every folder under this one out of mind.
    ''' </summary>
    Public Shared Sub ForgetUnder(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Return
        SyncLock Known
            ' The keys are copied first because entries are removed while looping.
            For Each Key In Known.Keys.ToList()
                If FileChanges.Within(Key, Folder) Then Known.Remove(Key)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Whether a folder is a website: by its own mark when it has one,
    ''' else by whether it holds a web project.
    ''' </summary>
    Private Shared Function Judged(Folder As String) As Boolean
        Try
            If Reach.IsSilent(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return False
            ' A mark overrules what the folder holds. Any word other than these two falls through
            ' to the project check.
            Select Case Marked(Folder)
                Case KindWord : Return True
                Case PlainWord : Return False
            End Select
            Return HoldsWebProject(Folder)
        Catch ex As Exception
            ' A failure reads as not a website, and IsWebsite holds that answer for a minute like
            ' any other.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A folder's own word on whether it is to be opened as a website:
    ''' Website for one the open-as-a-website command marked, Folder for
    ''' one marked as a plain folder, an empty string for one said nothing
    ''' about at all.
    ''' </summary>
    Public Shared Function Marked(Folder As String) As String
        Try
            ' With no settings file, the settings are never loaded.
            If SettingsFiles.Existing(Folder) = "" Then Return "" Else Return New Folder_Settings(Folder).ChosenKind().Trim()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Whether a folder shows a web project - a Web.config file or a wwwroot folder, together with a project file of a known kind.</summary>
    Public Shared Function HoldsWebProject(Folder As String) As Boolean
        Try
            ' Web.config or wwwroot alone is not enough; a project file of a known kind must sit
            ' beside it.
            If Not IO.File.Exists(IO.Path.Combine(Folder, "Web.config")) AndAlso Not IO.Directory.Exists(IO.Path.Combine(Folder, "wwwroot")) Then Return False
            Return ProjectIn(Folder) <> ""
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The project file in this folder - a vb or cs project - the one named like the folder ahead of any other, or an empty string when it holds none of a known kind.</summary>
    Public Shared Function ProjectIn(Folder As String) As String
        ' The pattern is only a coarse filter; ProjectKinds decides. An .fsproj passes the pattern
        ' but is dropped.
        Return Named(Folder, "*.*proj", ProjectKinds)
    End Function

    ''' <summary>The solution file in this folder, the one named like the folder ahead of any other, or an empty string when it holds none.</summary>
    Public Shared Function SolutionIn(Folder As String) As String
        ' The extension check drops names such as "a.sln.bak" that the pattern lets through.
        Return Named(Folder, "*.sln*", {".sln", ".slnx"})
    End Function

    ''' <summary>
    ''' What Visual Studio is handed for this folder: the solution when
    ''' there is one, else the project, else the folder itself.
    ''' </summary>
    Public Shared Function OpenedBy(Folder As String) As String
        Dim Solution = SolutionIn(Folder)
        If Solution <> "" Then Return Solution
        Dim Project = ProjectIn(Folder)
        If Project <> "" Then Return Project
        Return Folder
    End Function

    ''' <summary>The closest folder from here or above that is a website, or an empty string when there is none.</summary>
    Public Shared Function SiteOf(Folder As String) As String
        Try
            Dim Here = If(String.IsNullOrWhiteSpace(Folder), Nothing, New IO.DirectoryInfo(Folder))
            Do While Here IsNot Nothing
                ' The trimmed form is returned so it matches the cache keys.
                If IsWebsite(Here.FullName) Then Return Trimmed(Here.FullName)
                Here = Here.Parent
            Loop
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Say, in this folder's own settings, whether it is a website. A mark
    ''' is written only where it differs from what the folder shows by
    ''' itself. True when the settings were written.
    ''' </summary>
    Public Shared Function SetMarked(Folder As String, IsSite As Boolean) As Boolean
        Try
            Dim Settings As New Folder_Settings(Folder)
            ' A folder holding a web project is a website without a mark,
            ' and one holding none is a plain folder without one.
            If IsSite Then Settings.SetKind(If(HoldsWebProject(Folder), "", KindWord)) Else Settings.SetKind(If(HoldsWebProject(Folder), PlainWord, ""))
            ' The cached answer is dropped whether or not the save worked (see also the failure
            ' branch), so the next IsWebsite reads the settings again.
            Dim Saved = Settings.Save()
            Forget(Folder)
            Return Saved
        Catch ex As Exception
            Forget(Folder)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The open-as-a-website command: it turns a single folder between
    ''' opening as a website and opening as a plain folder.
    ''' </summary>
    Friend Shared Sub Add_Toggle_Command(Declared As Menu_Commands, Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)
        Declared.Open_Commands.Add_With(KindWord, Sub(S)
                                                      ' The new state is the opposite of how the folder
                                                      ' reads now. On failure the message shows, and the
                                                      ' faces and selection are still refreshed.
                                                      If Not SetMarked(S.First, Not Ticked(S)) Then SuperMessages.MsgBox("This folder's settings could not be written, so it opens as it did.", IO.Path.GetFileName(S.First), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                      DocumentFaces.Invalidate()
                                                      S.Changed()
                                                  End Sub, Function(S) S.Single_ AndAlso (Where Is Nothing OrElse Where(S))).Refresh = Sub(S, Made)
                                                                                                                                           Made.Checked = Ticked(S)
                                                                                                                                           Made.Tip = If(Ticked(S), "Open this folder as a plain folder from now on.", "Open this folder as a website: its files, and Visual Studio for its project.")
                                                                                                                                       End Sub
    End Sub

    ''' <summary>Whether the open-as-a-website command is offered for a folder: one that reads as a website or holds a web project - not a drive.</summary>
    Public Shared Function OffersToggle(FullPath As String) As Boolean
        Return Not Volumes.IsDrive(FullPath) AndAlso (IsWebsite(FullPath) OrElse HoldsWebProject(FullPath))
    End Function

    ''' <summary>The web kind is on when the chosen folder is a website.</summary>
    Private Shared Function Ticked(S As Menu_Selection) As Boolean
        Return S.Known("Websites.Ticked", Function() IsWebsite(S.First))
    End Function

    ''' <summary>The open-as-a-website command, made alone as a menu item.</summary>
    Public Shared Function ToggleVerb(FullPath As String, AfterChange As Action) As ToolStripMenuItem
        Dim Verb = LauncherCommands.Item_Of(Sub(Declared) Add_Toggle_Command(Declared), FullPath, Nothing, AfterChange, True)
        Verb.Text = "Open as Website"
        Return Verb
    End Function

    ''' <summary>
    ''' The file of the given extensions in this folder that is named like
    ''' the folder, else the first by name, else an empty string.
    ''' </summary>
    Private Shared Function Named(Folder As String, Pattern As String, Extensions() As String) As String
        Try
            Dim Found = IO.Directory.EnumerateFiles(Folder, Pattern, IO.SearchOption.TopDirectoryOnly).Where(Function(One) Extensions.Contains(IO.Path.GetExtension(One), StringComparer.OrdinalIgnoreCase)).OrderBy(Function(One) One, StringComparer.OrdinalIgnoreCase).ToList()
            If Found.Count = 0 Then Return ""
            ' The one named like the folder comes first.
            Dim Apt = IO.Path.GetFileName(Trimmed(Folder))
            ' For a folder "Shop" holding "Admin.sln" and "Shop.sln", this gives Shop.sln. Without
            ' Shop.sln it gives Admin.sln, the first by the sort above.
            Return If(Found.FirstOrDefault(Function(One) String.Equals(IO.Path.GetFileNameWithoutExtension(One), Apt, StringComparison.OrdinalIgnoreCase)), Found(0))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function Trimmed(Folder As String) As String
        Dim Key = Folder.Trim().TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        ' A bare drive like "C:" gets its separator back, so "C:\" and "C:" share one key. For
        ' example, " C:\Sites\ " becomes "C:\Sites".
        If Key.Length = 2 AndAlso Key(1) = ":"c Then Key &= IO.Path.DirectorySeparatorChar
        Return Key
    End Function

    ''' <summary>
    ''' The face standing for a folder that is one of a site's parts -
    ''' so it stands out as part of the whole - or Nothing for one that is
    ''' not: only a folder whose parent is itself a website.
    ''' </summary>
    Public Shared Function SupportFace(Folder As String, Side As Integer) As Image
        Try
            ' A size of zero or less gives no face.
            If String.IsNullOrWhiteSpace(Folder) OrElse Side <= 0 Then Return Nothing
            Dim Parent = New IO.DirectoryInfo(Trimmed(Folder)).Parent
            If Parent Is Nothing OrElse Not IsWebsite(Parent.FullName) Then Return Nothing
            ' Names are matched in lower case, and "content" and "contents" share one face. Every
            ' other child of a website gets the support face.
            Select Case New IO.DirectoryInfo(Trimmed(Folder)).Name.ToLowerInvariant()
                Case "contents", "content" : Return Artwork.Sized(Artwork.ForWebsite(), Side, ContentsFaces)
                Case "gateways" : Return Artwork.Sized(Artwork.ForWebGateways(), Side, GatewayFaces)
                Case "design" : Return Artwork.Sized(Artwork.ForWebDesign(), Side, DesignFaces)
                Case Else : Return Artwork.Sized(Artwork.ForWebsiteControl(), Side, SupportFaces)
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Whether a folder name is one of a website's machinery names, or obj.
    ''' </summary>
    Public Shared Function IsMachinery(RootName As String) As Boolean
        ' A null name is read as empty. Obj counts here but is not in Machinery, so IsUnlisted
        ' does not hide it.
        Return Machinery.Contains(If(RootName, "")) OrElse String.Equals(RootName, "obj", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>True when this entry is not listed: a machinery folder directly inside a website, or a name starting with an underscore or a dot anywhere within a website.</summary>
    Public Shared Function IsUnlisted(Entry As FileSystemInfo) As Boolean
        Try
            If Entry Is Nothing Then Return False
            Dim Name = Entry.Name
            ' A name starting with an underscore or a dot is hidden at any depth within a site.
            ' Machinery is hidden only when it is a directory whose parent is itself a website.
            Dim Spared = Name.StartsWith("_", StringComparison.Ordinal) OrElse Name.StartsWith(".", StringComparison.Ordinal)
            Dim Machine = Not Spared AndAlso TypeOf Entry Is DirectoryInfo AndAlso Machinery.Contains(Name)
            If Not Spared AndAlso Not Machine Then Return False
            ' Trailing separators are trimmed so a directory path yields its real parent rather
            ' than itself.
            Dim ParentPath = Path.GetDirectoryName(Entry.FullName.TrimEnd(Path.DirectorySeparatorChar))
            If String.IsNullOrEmpty(ParentPath) Then Return False
            If Machine Then Return IsWebsite(ParentPath) Else Return SiteOf(ParentPath) <> ""
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The name of a thing rendered safe: accents taken off, ASCII letters
    ''' and figures, full stops, dashes and underscores kept, white space
    ''' changed to underscores, '&amp;' written as 'and', anything else
    ''' taken off, runs of underscores made one, and underscores and full
    ''' stops trimmed from the ends.
    ''' </summary>
    Public Shared Function WebSafe(Words As String) As String
        If String.IsNullOrWhiteSpace(Words) Then Return ""
        ' To pull marks off, the words are first decomposed and shorn one by
        ' one.
        Dim Rendered As New StringBuilder(Words.Normalize(NormalizationForm.FormD).Length)
        ' FormD splits "é" into "e" plus a combining mark, so dropping the mark leaves "e". "Café
        ' & Bar" becomes "Cafe_and_Bar".
        For Each Mark In Words.Normalize(NormalizationForm.FormD)
            Dim What = Globalization.CharUnicodeInfo.GetUnicodeCategory(Mark)
            ' A combining mark is left out.
            If What = Globalization.UnicodeCategory.NonSpacingMark OrElse What = Globalization.UnicodeCategory.SpacingCombiningMark OrElse What = Globalization.UnicodeCategory.EnclosingMark Then Continue For
            ' Only ASCII letters and figures survive. Letters with no decomposition, such as "ß"
            ' or "ø", are dropped, and wholly non-Latin input yields an empty string.
            If Char.IsLetterOrDigit(Mark) AndAlso Mark < ChrW(128) Then
                Rendered.Append(Mark)
            ElseIf Mark = "." OrElse Mark = "-" OrElse Mark = "_" Then
                ' Kept: dots, dashes and underscores serve in names.
                Rendered.Append(Mark)
            ElseIf Char.IsWhiteSpace(Mark) Then
                Rendered.Append("_"c)
            ElseIf Mark = "&" Then
                Rendered.Append("and")
            End If
        Next
        ' "  __Hello   World!.  " builds "____Hello___World.__", collapses to "_Hello_World._" and
        ' trims to "Hello_World".
        Return Regex.Replace(Rendered.ToString(), "_{2,}", "_").Trim("_"c, "."c)
    End Function

End Class
