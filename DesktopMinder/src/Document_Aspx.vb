Imports FenreVel

<Opens(FileKind.Aspx)>
Partial Public Class Document_Aspx
    Inherits Document_Html

    ' An .aspx page worked on the way its html file is: the browser-panel
    ' editor for the body, the panels of properties for the page's fields.
    ' Everything else in the file stays as it was.


    ' The page being worked on.
    Private Page As AspxPage = Nothing
    ' The byte-order mark carried over when the file was first read.
    Private Mark As Byte() = Array.Empty(Of Byte)()
    ' The code blocks shielded out of the body when the file was first read.
    Private Codes As New List(Of String)
    ' The body exactly as the editor was loaded with it.
    Private Shield As String = ""
    ' The editor blocks as first loaded and settled.
    Private Baseline As List(Of String) = Nothing
    ' The baseline being taken, so a reload overtaken by others is thrown away.
    Private Taking As Integer = 0
    ' The root of the page's website; "" when not filed in a website.
    Private Site As String = ""


    ' The rows that show the thumbnail as a picture and as a name.
    Private ThumbnailRow As PropertyRow = Nothing
    ''' <summary>
    ''' Both rows are Nothing until the page's properties are shown; ShowThumbnail skips them then.
    ''' </summary>
    Private ThumbnailPathRow As PropertyRow = Nothing

    ' The rows that show and take the page's banner and background, by name
    ' and by picture.
    Private ReadOnly LookNames As PropertyRow() = New PropertyRow(1) {}
    ''' <summary>
    ''' Indexed by CInt of a CustomizeCss.Look.
    ''' </summary>
    Private ReadOnly LookPictures As PropertyRow() = New PropertyRow(1) {}

    ''' <summary>
    ''' The properties of a page shown for a page that is not open.
    ''' </summary>
    Public Shared ReadOnly Fields As String() = {"Title", "Occurred", "Updated", "Posted",
        "Published", "Keywords", "Selected", "ChildSortOrder", "FolderSortOrder",
        "TruncateDescriptions", "Dismissed", "Ignore", "ThumbnailAlignment", "AlignThumbnail"}

    ' The badge of a web page, by Side.
    Private Shared ReadOnly PageBadges As New Dictionary(Of Integer, Drawing.Image)

    ' Whether the page's website has a master page to frame it.
    Private SiteHasMaster As Boolean = False

    ' The style elements in the head of an editor reading.
    Private Shared ReadOnly OwnStyle As Text.RegularExpressions.Regex =
        New Text.RegularExpressions.Regex(
            "<style\b(?<attrs>[^>]*)>(?<css>.*?)</style\s*>",
            Text.RegularExpressions.RegexOptions.IgnoreCase Or
            Text.RegularExpressions.RegexOptions.Singleline)

    ' The assets pullout and the files it shows.
    Private AssetsTab As SlidePanel = Nothing
    Private Assets As FileViewer = Nothing
    ' Whether the assets pullout is open, remembered by view.
    Private Shared ReadOnly AssetsMemory As New PanelMemory("AspxAssetsOpen")

    ' The Customize.css panel of the site and the file it shows.
    Private ColorsOfSite As ColorPanel = Nothing
    Private ColorsFor As String = ""

    ' The kinds of file a page can show.
    Private Shared ReadOnly Placed As FileKind() = {FileKind.Picture, FileKind.Film, FileKind.Audio}

    ' The folder watch over the files beside the page.
    Private Known As Dictionary(Of String, String) = Nothing
    Private Watcher As IO.FileSystemWatcher = Nothing
    Private Settle As System.Windows.Forms.Timer = Nothing
    ''' <summary>
    ''' Pairs of old and new full paths.
    ''' </summary>
    Private ReadOnly Renamed_ As New List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Names compared without letter case, as the keys of Listed are.
    ''' </summary>
    Private ReadOnly Touched As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The words told when an alignment was applied to a picture that is not
    ''' floated in the narrow view.
    ''' </summary>
    Public Const NotFloatedWords As String =
        "Alignment has been applied, but is only seen when the Page is in wide (desktop) mode. To see it, close slideouts."

    Private Shared _PictureMoveWait As Integer

    ' The pages open at the moment.
    Private Shared ReadOnly Live As New List(Of WeakReference(Of Document_Aspx))

    ''' <summary>
    ''' The stages of a page's writing offered as a choice.
    ''' </summary>
    Private Shared ReadOnly Milestones As String() =
        {"First draft", "With links", "With pictures", "With movies", "Fully edited", "Final"}


    ''' <summary>
    ''' The badge of a web page.
    ''' </summary>
    Public Overrides Function Badge(Side As Integer) As Drawing.Image
        ' Badges are cached by Side in PageBadges.
        Return Artwork.Sized(Artwork.ForWebPage(), Side, PageBadges)
    End Function

    ''' <summary>
    ''' Whether the text of the editor is understood as a page.
    ''' </summary>
    Public ReadOnly Property Recognized As Boolean
        Get
            Return Page IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The .aspx file of a place, whether a named file or a folder holding one.
    ''' </summary>
    Public Shared Function AspxFileOf(FullPath As String) As String
        ' A folder stands for its Default.aspx; an empty path is given back as it is.
        Return If(String.IsNullOrEmpty(FullPath), FullPath,
            If(System.IO.Directory.Exists(FullPath),
               System.IO.Path.Combine(FullPath, "Default.aspx"), FullPath))
    End Function


    ''' <summary>
    ''' Keeps track with the site's links and style sheets when something in
    ''' the site moves.
    ''' </summary>
    Public Overrides Sub Relocated(OldPath As String, NewPath As String)
        Try
            ' Only a move inside this page's site matters. Everything below is skipped for pages
            ' outside a site or not parsed.
            If Page Is Nothing OrElse Site = "" OrElse Not FileChanges.Within(Site, OldPath) Then Return
            '  Forgotten until the links to them are read again.
            Websites.ForgetUnder(OldPath)
            Websites.ForgetUnder(NewPath)
            SiteStyles.Forget()
            SiteFrame.Forget()
            ' The site is found again because the move may have carried the page into another site
            ' or out of one, which can also change whether it is framed.
            Site = Websites.SiteOf(PageFolder)
            SiteHasMaster = (Site <> "" AndAlso SiteStyles.MasterPage(Site) <> "")
            If Box IsNot Nothing Then
                Box.BaseFolder = ServedFolder
                Box.DocumentFolder = PageFolder
                Box.SetFileRoots(PageFolder, ServedFolder)
            End If
            '  The Customize.css it takes beside it.
            If ColorsOfSite IsNot Nothing Then ColorsShown()
            ' HearFolder does nothing while the watched folder is still the page's folder. It
            ' starts a new watch only when the page's folder moved.
            HearFolder()
            FrameBox()
            Restyle()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The file the page's text comes from.
    ''' </summary>
    Protected Overridable Function PageFileOf(NewItem As FileItem) As String
        Return NewItem.FullName
    End Function


    ''' <summary>
    ''' Separates the page from its file: its properties into the page, its
    ''' body into the editor.
    ''' </summary>
    Protected Overrides Function ReadPage(NewItem As FileItem) As String
        Dim FileOf As String = PageFileOf(NewItem)

        Dim Newline As String = Nothing
        Dim Source As String = AspxPage.Decode(IO.File.ReadAllBytes(FileOf), Mark, Newline)
        Baseline = Nothing
        ' The baseline and the code blocks of any earlier reading are cleared before parsing, so a
        ' new file never merges against another file's blocks.
        Codes = New List(Of String)
        ' Site and SiteHasMaster are set before EditorHtml runs, because the editor's head takes
        ' the site's style sheets from Site.
        Site = Websites.SiteOf(IO.Path.GetDirectoryName(FileOf))
        SiteHasMaster = (Site <> "" AndAlso SiteStyles.MasterPage(Site) <> "")
        Page = AspxPage.Parse(Source, Mark, Newline)
        ' A file that does not parse as a page is handed to the editor as its raw text, with an
        ' empty shield. The page's modes then fall back to source only.
        If Page Is Nothing Then
            Shield = ""
            Return Source
        End If

        Shield = AspxPage.Shielded(Page.Body, Codes)
        Return EditorHtml(Shield)
    End Function

    ''' <summary>
    ''' Whether the page is shown inside the frame of its site's master page.
    ''' </summary>
    Public ReadOnly Property Framed As Boolean
        Get
            Return Page IsNot Nothing AndAlso SiteHasMaster
        End Get
    End Property

    ''' <summary>
    ''' The page as a complete web page for the editor, the site's style
    ''' sheets and the page's own style in its head.
    ''' </summary>
    Private Function EditorHtml(Body As String) As String
        Dim Text As New System.Text.StringBuilder
        Text.Append("<!DOCTYPE html>").Append(vbLf).Append("<html>").Append(vbLf).Append("<head>").Append(vbLf)
        Text.Append("<meta charset=""utf-8"">").Append(vbLf)
        Text.Append("<title>").Append(Net.WebUtility.HtmlEncode(Page.GetString("Title"))).
            Append("</title>").Append(vbLf)
        '  The site's sheets first, so that the page's own style follows them.
        Dim StyleElement As String = SiteStyles.StyleElement(Site, PageFolder)
        If StyleElement <> "" Then Text.Append(StyleElement).Append(vbLf)
        Dim HeadStyle As String = Page.HeadStyle()
        If HeadStyle <> "" Then
            ' Any "</style" inside the page's CSS is written as "<\/style", so the text cannot
            ' close the style element early. OwnStyleOf turns it back when the CSS is read out
            ' again, so the CSS survives the round trip unchanged.
            Text.Append("<style>").Append(vbLf).
                Append(HeadStyle.Replace("</style", "<\/style")).Append(vbLf).
                Append("</style>").Append(vbLf)
        End If
        Text.Append("</head>").Append(vbLf).Append("<body>").Append(vbLf).Append(Body).Append(vbLf).
            Append("</body>").Append(vbLf).Append("</html>").Append(vbLf)
        Return Text.ToString()
    End Function

    ''' <summary>
    ''' The CSS the page writes about itself, in a style element of the head of
    ''' its reading that the editor did not add; "" when there is none.
    ''' </summary>
    Public Shared Function OwnStyleOf(Html As String) As String
        If String.IsNullOrEmpty(Html) Then Return ""
        Dim Head As Integer = BodyStart(Html)
        ' The search stops at the body tag, so a style element inside the body is never taken for
        ' the page's head style.
        Dim Reach As String = If(Head < 0, Html, Html.Substring(0, Head))
        For Each Piece As Text.RegularExpressions.Match In OwnStyle.Matches(Reach)
            ' Style elements carrying data-hb-extra are the editor's own additions, such as the
            ' site style Restyle sends, and are not part of the page. Only the first other style
            ' element in the head is taken; any later one is not read back.
            If Piece.Groups("attrs").Value.IndexOf("data-hb-extra",
                StringComparison.OrdinalIgnoreCase) < 0 Then
                Return Piece.Groups("css").Value.Replace("<\/style", "</style").Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Where the body tag of a reading starts, after the end of its head.
    ''' </summary>
    Private Shared Function BodyStart(Html As String) As Integer
        ' "<body" is looked for only after "</head>", so the text "<body" inside a head comment or
        ' style is not taken for the body tag. With no "</head>" the search starts at 0.
        Dim Head As Integer = Html.IndexOf("</head>", StringComparison.OrdinalIgnoreCase)
        Return Html.IndexOf("<body", If(Head < 0, 0, Head),
            StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The page's body out of an editor reading: what lies between the body
    ''' tags.
    ''' </summary>
    Public Shared Function BodyOf(Html As String) As String
        Dim Start As Integer = BodyStart(Html)
        If Start < 0 Then Return Html
        Dim Finish As Integer = Html.IndexOf(">"c, Start)
        If Finish < 0 Then Return Html
        Dim Last As Integer = Html.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase)
        ' With no "</body>" after the opening tag, everything after the tag is taken as the body.
        If Last < Finish Then Last = Html.Length
        Dim Text As String = Html.Substring(Finish + 1, Last - Finish - 1)
        ' One LF on each side is taken off, the two that EditorHtml puts around the body. For
        ' example "<body>" & vbLf & "X" & vbLf & "</body>" gives "X", and a body that itself began
        ' with a newline keeps the rest of its own.
        If Text.StartsWith(vbLf) Then Text = Text.Substring(1)
        If Text.EndsWith(vbLf) Then Text = Text.Substring(0, Text.Length - 1)
        Return Text
    End Function

    ''' <summary>
    ''' The page's body as the editor holds it at the moment.
    ''' </summary>
    Public Function CurrentBody() As String
        Return BodyFrom(Text_)
    End Function

    ''' <summary>
    ''' The page as a whole file, as it would be written down right now.
    ''' </summary>
    Public Function CurrentFile() As String
        Return If(Page Is Nothing, Text_, StyledPage(Text_).Text(CurrentBody()))
    End Function

    ' The page with the style written in the head of the editor reading.
    Private Function StyledPage(EditorPage As String) As AspxPage
        Return Page.WithHeadStyle(OwnStyleOf(EditorPage))
    End Function

    ''' <summary>
    ''' The body of the page taken back out of the editor's text: the original
    ''' body when untouched, else merged block by block.
    ''' </summary>
    Private Function BodyFrom(EditorPage As String) As String
        Dim Text As String = BodyOf(EditorPage)
        ' An editor reading whose body is exactly the shielded text it was loaded with gives back
        ' Page.Body itself. An unedited page is therefore written with its body just as it was
        ' read, with its own newlines and code blocks untouched.
        If Text = Shield Then Return Page.Body
        Dim Blocks As List(Of String) = AspxPage.Blocks(Text)
        '  Not enough markers for the blocks: the editor's markup stands as it is.
        If Blocks Is Nothing Then Return AspxPage.Unshielded(
            Text.Replace(vbLf, Page.Newline), Codes)
        Return AspxPage.Merge(Shield, Baseline, Blocks, Codes, Page.Newline)
    End Function

    ''' <summary>
    ''' The file written down, the body taken from the editor's text.
    ''' </summary>
    Protected Overrides Function SavedBytes(Text As String) As Byte()
        ' A page not recognized, or one typed into as source, is the text itself.
        If Page Is Nothing OrElse TypedIn Then
            ' The encoder is made without a byte-order mark. The mark the file was read with is
            ' put back in front, so a file read with a mark keeps it and a file read without one
            ' gets none.
            Dim Fresh As Byte() = New System.Text.UTF8Encoding(False).GetBytes(If(Text, ""))
            If Mark.Length = 0 Then Return Fresh
            Return Mark.Concat(Fresh).ToArray
        End If
        ' The page's head style is taken from the editor's reading before the body is merged, so
        ' changes made in the style designer are written along with the body.
        Return StyledPage(Text).Bytes(BodyFrom(Text))
    End Function


    ''' <summary>
    ''' Takes the baseline of the editor's blocks once it shows the page.
    ''' </summary>
    Protected Overrides Sub OnEditorShown()
        If Page IsNot Nothing AndAlso Baseline Is Nothing Then TakeBaseline()
    End Sub

    ''' <summary>
    ''' Frames the editor with the site's master page where the site has one.
    ''' </summary>
    Protected Overrides Sub FrameBox()
        If Box Is Nothing Then Return
        ' A page that is not framed clears any frame left from before.
        If Not Framed Then Box.FrameHtml = "" : Return
        Dim Titled As String = Page.GetString("Title")
        Box.FrameHtml = SiteFrame.Html(Site, PageFile, Titled)
        Box.SetFrameText("Title", SiteFrame.PlainTitle(Titled))
    End Sub

    ''' <summary>
    ''' Shows the page's title in the frame around the editor.
    ''' </summary>
    Private Sub MirrorTitle()
        Try
            If Box IsNot Nothing AndAlso Framed Then _
                Box.SetFrameText("Title", SiteFrame.PlainTitle(Page.GetString("Title")))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The style designer made ready for a page.
    ''' </summary>
    Friend Overrides Sub ConfigureDesigner(Panel As StylePanel)
        MyBase.ConfigureDesigner(Panel)

        ' A framed page's rules are scoped to "article", and palette variables take the place of
        ' themes.
        Panel.RuleScope = If(Framed, "article", "")
        Panel.ShowsThemes = Not Framed
        Panel.PaletteVariables = Framed
        If Page IsNot Nothing AndAlso Box IsNot Nothing Then _
            Box.SetFileRoots(PageFolder, ServedFolder)
    End Sub

    ''' <summary>
    ''' Reads the body in the editor whenever the file is a page.
    ''' </summary>
    Protected Overrides ReadOnly Property ReadsInBox As Boolean
        Get
            Return Page IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' A file that is not a page is only shown as source.
    ''' </summary>
    Protected Overrides Function ModeShown(Mode As DocumentMode) As DocumentMode
        Return If(Page Is Nothing, DocumentMode.Source, Mode)
    End Function

    ''' <summary>
    ''' A file with text that is not a page can only be worked on as source.
    ''' </summary>
    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            ' A page that did not parse but has text can only be shown as source. Without an item
            ' or text the base modes apply.
            If Page Is Nothing AndAlso Item IsNot Nothing AndAlso Text_ <> "" Then Return {DocumentMode.Source}
            Return MyBase.SupportedModes
        End Get
    End Property

    ''' <summary>
    ''' A page with nothing written yet opens for writing.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            ' A body with nothing written opens for editing, anything else for reading.
            Return If(Page Is Nothing, DocumentMode.Source,
                If(Unwritten(Page.Body), DocumentMode.Edit, DocumentMode.Read))
        End Get
    End Property

    ''' <summary>
    ''' Whether a body holds nothing written, only empty markup, spaces and
    ''' comments.
    ''' </summary>
    Public Shared Function Unwritten(Body As String) As Boolean
        ' Comments are removed before the markup, so tags inside a comment do not count. For
        ' example, "<p>&nbsp;</p><!-- x -->" is unwritten, but any img or other tag not in the
        ' list counts as written.
        Return Text.RegularExpressions.Regex.Replace(Text.RegularExpressions.Regex.Replace(
            If(Body, ""), "<!--.*?-->", "", Text.RegularExpressions.RegexOptions.Singleline),
            "</?(p|br|div|span|font|b|i|u|strong|em|h[1-6])\b[^>]*>|&nbsp;|\s+", "",
            Text.RegularExpressions.RegexOptions.IgnoreCase) = ""
    End Function

    ''' <summary>
    ''' The root the site's files are served from: the website, or the page's
    ''' folder when it is not in one.
    ''' </summary>
    Protected Overrides ReadOnly Property ServedFolder As String
        Get
            ' Without a site the page's folder serves its files, so rooted names resolve beside
            ' the page.
            If Site = "" Then Return PageFolder
            Return Site
        End Get
    End Property


    ''' <summary>
    ''' The whole file for the source view.
    ''' </summary>
    Protected Overrides Function SourceText() As String
        Return CurrentFile()
    End Function

    ''' <summary>
    ''' Takes the file apart again after it was edited as source.
    ''' </summary>
    Protected Overrides Sub SourceEdited(Text As String)
        TakeApart(Text)
        MirrorTitle() : RaiseTitleChanged()
        RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' The file taken back apart into the page and its editor text.
    ''' </summary>
    Private Sub TakeApart(Text As String)
        ' The page's current newline is passed on, so a source edit does not change the newline
        ' style of the file. When the text was not a page before, Nothing is passed.
        Dim Parsed As AspxPage = AspxPage.Parse(Text, Mark, If(Page Is Nothing, Nothing, Page.Newline))
        ' The baseline and the code blocks belonged to the old body and are dropped before the new
        ' body is shielded into a fresh list.
        Baseline = Nothing : Codes = New List(Of String)
        Page = Parsed
        ' Text that no longer parses as a page is kept as plain source with no shield, which is
        ' what SavedBytes and ReadsInBox expect when Page is Nothing.
        If Page Is Nothing Then Shield = "" : Text_ = Text : Return
        Shield = AspxPage.Shielded(Page.Body, Codes) : Text_ = EditorHtml(Shield)
    End Sub


    Protected Overrides Function PulloutInRead() As Boolean
        Return Page IsNot Nothing
    End Function


    ''' <summary>
    ''' Besides the base page's panels, a page's pullout carries its assets
    ''' and the site's colors, opened as they were last time.
    ''' </summary>
    Protected Overrides Sub PulloutShown(Locked As Boolean)
        If Page Is Nothing OrElse Slideout Is Nothing OrElse Slideout.Panels.Count = 0 Then
            MyBase.PulloutShown(Locked)
            Return
        End If
        Restoring = True
        Try
            ' Restoring is set while the strip is changed, so AssetsToggled does not remember this
            ' as the user's choice.
            Slideout.Panels(0).OnStrip = Not Locked
        Finally
            Restoring = False
        End Try
        AssetsShown()
        '  The Customize.css of the website.
        ColorsShown()
        Slideout.Visible = True
        '  The assets pullout opened as it was last time.
        RestoreAssets()
    End Sub


    ' The Customize.css of the page's website in a panel of the pullout.
    Private Sub ColorsShown()
        Try
            Dim Colors As String = If(Site = "", "", SiteColors.FileOf(Site))
            If Colors = "" Then Return
            If ColorsOfSite Is Nothing Then
                ColorsOfSite = New ColorPanel With {.Dock = DockStyle.Fill}
                ' The handler is added once, with the panel, and removed in Dispose.
                AddHandler ColorsNews.Changed, AddressOf ColorsHeard
                Slideout.AddPanel("Colors", False).Controls.Add(ColorsOfSite)
            End If
            '  The same file as before stays open as it is.
            If Not String.Equals(ColorsFor, Colors, StringComparison.OrdinalIgnoreCase) Then
                ColorsOfSite.Open(Colors)
                ColorsFor = Colors
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' The site's Customize.css was changed: the page is styled again.
    Private Sub ColorsHeard(ColorsFile As String, Source As Object)
        Try
            ' Only news about this page's Customize.css leads to restyling; the cached site styles
            ' are forgotten first so the new colors are read.
            If Not ColorsNews.Same(ColorsFile, ColorsFor) Then Return
            SiteStyles.Forget() : Restyle()
        Catch ex As Exception
        End Try
    End Sub


    Private Sub AssetsShown()
        If Assets Is Nothing Then
            Assets = New FileViewer With {
                .Dock = DockStyle.Fill, .MultiSelect = True,
                .ViewMode = PaneView.LargeIcons, .FoldersFirst = True}
            '  The page itself and bookkeeping files are left out.
            Assets.Unwanted = AddressOf NotAnAsset
            Assets.Opener = AddressOf OpenAsset
            Assets.Extra_Commands = Asset_Commands()
            Assets.Point(PageFolder)
            AssetsTab = Slideout.AddPanel("Assets", False)
            AssetsTab.Controls.Add(Assets)
            '  Remembers whether the pullout is open.
            AddHandler Slideout.SelectionChanged, AddressOf AssetsToggled
        ElseIf Not String.Equals(Assets.FolderPath, PageFolder, StringComparison.OrdinalIgnoreCase) Then
            ' The assets are of the page's own folder.
            Assets.Point(PageFolder)
        End If
        '  A filling held back until the pullout is shown.
        If Assets.Pending AndAlso Face IsNot Nothing AndAlso Face.Parent IsNot Nothing Then Assets.EnsureFilled()
        HearFolder()
    End Sub

    ' Not a page, and not the bookkeeping files that come of working on one.
    Private Function NotAnAsset(Entry As System.IO.FileSystemInfo) As Boolean
        If Entry Is Nothing Then Return False
        Try
            ' Every Default.aspx is left out, as well as this page's own file.
            If String.Equals(Entry.Name, "Default.aspx", StringComparison.OrdinalIgnoreCase) _
                Then Return True
            If Item IsNot Nothing AndAlso String.Equals(Entry.FullName, PageFile,
                StringComparison.OrdinalIgnoreCase) Then Return True
            If Websites.IsUnlisted(Entry) Then Return True
            '  A folder that is a page of the site of its own.
            Return TypeOf Entry Is IO.DirectoryInfo AndAlso
                Document_PageFolder.ClaimsFolder(Entry.FullName)
        Catch ex As Exception
            ' An entry that cannot be checked is shown.
            Return False
        End Try
    End Function

    ' Opens what is chosen in the assets.
    Private Function OpenAsset(One As FileItem) As Task(Of Boolean)
        If One Is Nothing Then Return Task.FromResult(False)
        RaiseActivated(One)
        Return Task.FromResult(True)
    End Function


    ''' <summary>
    ''' The commands the assets offer for a picture.
    ''' </summary>
    Public Function Asset_Commands() As Menu_Commands
        Dim Out As New Menu_Commands
        Dim Pictured As Func(Of Menu_Selection, Boolean) =
            Function(S) Page IsNot Nothing AndAlso S.Single_ AndAlso
                Not IO.Directory.Exists(S.First) AndAlso FileKinds.KindOf(S.First, False) = FileKind.Picture
        Out.Document_Commands.Add_With("Set as Thumbnail", Sub(S) ThumbnailFromAsset(S.First), Pictured)
        Out.Document_Commands.Add_With("Set as page Background",
            Sub(S) LookFromAsset(S.First, CustomizeCss.Look.Background),
            Function(S) Framed AndAlso Pictured(S))
        Out.Document_Commands.Add_With("Set as page Banner",
            Sub(S) LookFromAsset(S.First, CustomizeCss.Look.Banner),
            Function(S) Framed AndAlso Pictured(S))
        Return Out
    End Function

    ' The picture chosen in the assets made the page's thumbnail.
    Private Sub ThumbnailFromAsset(Picture As String)
        Try
            Dim Problem As String = UseThumbnail(Picture)
            If Problem <> "" Then Tell(Problem)
        Catch ex As Exception
            Tell("The thumbnail could not be set: " & ex.Message)
        End Try
    End Sub

    ' The picture chosen in the assets made the page's banner or background.
    Private Sub LookFromAsset(Picture As String, Which As CustomizeCss.Look)
        Try
            Dim Problem As String = UseLook(Which, Picture)
            If Problem <> "" Then Tell(Problem, LookCaption(Which))
        Catch ex As Exception
            Tell("The page's " & LookWord(Which) & " could not be set: " &
                ex.Message, LookCaption(Which))
        End Try
    End Sub

    ' The assets pullout opened or shut as it was last time in this view.
    Private Sub RestoreAssets()
        If AssetsTab Is Nothing OrElse Face Is Nothing Then Return
        Dim One As Integer = Slideout.IndexOf(AssetsTab)
        ' The pullout is toggled only when its remembered state for this view differs from how it
        ' stands.
        If One >= 0 AndAlso AssetsMemory.Opened(Desktop_General.ViewOf(Face)) <> Slideout.OpenIndices.Contains(One) Then
            Restoring = True
            Try
                Slideout.ToggleOpen(One)
            Finally
                Restoring = False
            End Try
        End If
    End Sub

    ' Remembers whether the assets pullout is open.
    Private Sub AssetsToggled(sender As Object, e As EventArgs)
        ' Changes made while restoring are not remembered, only the user's own.
        If Restoring OrElse Face Is Nothing OrElse AssetsTab Is Nothing Then Return
        Dim One As Integer = Slideout.IndexOf(AssetsTab)
        If One >= 0 Then AssetsMemory.Remember(Desktop_General.ViewOf(Face), Slideout.OpenIndices.Contains(One))
    End Sub

    ''' <summary>
    ''' No new blank page is made from here.
    ''' </summary>
    Public Overrides Function Blank() As NewFile
        Return Nothing
    End Function

    ''' <summary>
    ''' The conversion for .aspx text.
    ''' </summary>
    Public Shared Function ConvertsFile() As FileConversions.Entry
        Return TextConversion.EntryFor(TextForm.Aspx)
    End Function

    ''' <summary>
    ''' The title of the open page, where it has one.
    ''' </summary>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        If Page IsNot Nothing AndAlso Item IsNot Nothing AndAlso Subject IsNot Nothing AndAlso
            String.Equals(Subject.FullName, Item.FullName, StringComparison.OrdinalIgnoreCase) Then
            Dim Title As String = Page.GetString("Title")
            If Title <> "" Then Return Title
        End If
        Return MyBase.TitleOf(Subject)
    End Function


    ' What a page can show: pictures, films and recordings, and svg drawings.
    Private Shared Function Showable(Doc As Document_Base) As Boolean
        If Doc Is Nothing Then Return False
        '  A picture without a file can only be a picture.
        If Doc.IsButterfly Then Return TypeOf Doc Is Document_Image
        If Doc.Item Is Nothing OrElse Doc.Item.IsFolder Then Return False
        Return Placed.Contains(FileKinds.KindOf(Doc.Item.FullName, False)) OrElse
            IsSvg(Doc.Item.FullName)
    End Function

    Private Shared Function IsSvg(FullPath As String) As Boolean
        Return String.Equals(IO.Path.GetExtension(If(FullPath, "")), ".svg",
            StringComparison.OrdinalIgnoreCase)
    End Function

    ' A page takes copies of what it can show; a move is refused.
    Protected Friend Overrides Function Accepts(Load As Handover, Held As Keys) As Landing
        If Page Is Nothing Then Return MyBase.Accepts(Load, Held)
        If Load Is Nothing Then Return Landing.No("Nothing to drop")
        If Not Load.Documents.Any(AddressOf Showable) Then Return _
            Landing.No("Only pictures, films and recordings can be dropped on a page")
        ' Shift asks for a move, which is refused: the page takes a copy and the original stays
        ' where it is.
        If (Held And Keys.Shift) <> 0 Then Return _
            Landing.No("A page keeps its own copy of a file beside it; the original stays where it is")
        Return Landing.Yes(DragDropEffects.Copy, "")
    End Function

    Protected Overrides Function Placeable(Load As Handover) As List(Of Document_Base)
        If Page Is Nothing Then Return MyBase.Placeable(Load)
        If Load Is Nothing Then Return New List(Of Document_Base)
        Return Load.Documents.Where(AddressOf Showable).ToList
    End Function


    ''' <summary>
    ''' A picture from the clipboard is written as a file beside the page and
    ''' shown on it.
    ''' </summary>
    Protected Overrides Sub PastedPicture(Bytes As Byte(), Mime As String)
        If Page Is Nothing OrElse Bytes Is Nothing OrElse Bytes.Length = 0 Then Return
        Try
            ' Any type other than jpeg, gif or webp is written as png; FreeWebName keeps an
            ' existing file from being overwritten.
            Dim Extension As String = ".png"
            If Mime.Equals("image/jpeg", StringComparison.OrdinalIgnoreCase) Then Extension = ".jpg"
            If Mime.Equals("image/gif", StringComparison.OrdinalIgnoreCase) Then Extension = ".gif"
            If Mime.Equals("image/webp", StringComparison.OrdinalIgnoreCase) Then Extension = ".webp"
            Dim Target As String = FreeWebName(PageFolder, "Picture", Extension)
            IO.File.WriteAllBytes(Target, Bytes)
            PlaceSaid(NamedFrom(Target))
        Catch ex As Exception
            Tell("The pasted picture could not be put beside the page: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The web markup for a picture whose file is Said, standing as a block
    ''' of its own; the alt text taken from the file name when none is given.
    ''' </summary>
    Public Shared Function BlockPicture(Said As String,
                                        Optional Alt As String = Nothing,
                                        Optional Title As String = "",
                                        Optional Side As String = "") As String
        If Alt Is Nothing Then Alt = Text.RegularExpressions.Regex.Replace(
            IO.Path.GetFileNameWithoutExtension(If(Said, "")).Replace("_"c, " "c).
            Replace("-"c, " "c), "\s+", " ").Trim()
        Return PastedPictures.Element(Said, Alt, Title, Side, True, False)
    End Function


    Private Sub OnClipboardPasting(E As HtmlPasteEventArgs)
        If Page Is Nothing OrElse E Is Nothing OrElse E.Clip Is Nothing Then Return
        Dim Clip As HtmlClip = E.Clip
        '  The pictures of the clip that need a file beside the page, and the
        '  picture files on the clipboard.
        Dim Needed As List(Of PastedPictures.Found) =
            PastedPictures.ImagesIn(Clip.Html).Where(
            Function(F) PastedPictures.NeedsFile(F.Src)).ToList
        Dim Files As List(Of String) = Clip.Files.Where(
            Function(F) FileKinds.KindOf(F, False) = FileKind.Picture).ToList
        ' A bare bitmap counts only when the clip has no html and no text with it. Otherwise the
        ' html or text is pasted with the bitmap left out.
        Dim Bitmap As Boolean = Clip.Image IsNot Nothing AndAlso Clip.Image.Length > 0 AndAlso
            Clip.Html = "" AndAlso Clip.Text = ""
        '  Anything else is pasted the usual way.
        If Needed.Count = 0 AndAlso (Not E.OnGround OrElse (Files.Count = 0 AndAlso Not Bitmap)) _
            Then Return
        E.Handled = True
        PasteWithPictures(Clip, E.OnGround,
            Needed, If(E.OnGround, Files, New List(Of String)), Bitmap)
    End Sub

    ''' <summary>
    ''' The bytes of a picture prepared for a page: an svg or another format
    ''' turned into png, a large picture fitted; the problems told in Why.
    ''' </summary>
    Private Shared Function Prepared(Bytes As Byte(), Called As String,
                                     Why As List(Of String)) As (Byte(), String)
        Dim Ext As String = PastedPictures.ExtensionOf(Bytes)
        ' Svg is recognized by its content when the bytes carry no known picture format, and is
        ' turned into png because a page shows pictures as png, jpeg, gif or webp.
        If Ext = "" AndAlso SvgPictures.Looks(Bytes) Then
            Dim Complaint As String = ""
            Bytes = SvgPictures.ToPng(Bytes, Complaint)
            Ext = ".png"
            If Bytes Is Nothing Then
                Why.Add(Complaint)
                Return (Nothing, "")
            End If
        End If
        ' Any other unrecognized format is turned into png where possible; otherwise it is refused
        ' with a reason in Why.
        If Ext = "" Then
            Bytes = PastedPictures.AsPng(Bytes)
            Ext = ".png"
            If Bytes Is Nothing Then
                Why.Add("What was at " & Called &
                    " is not a picture a page can show (PNG, JPEG, GIF or WebP), so it was not brought in.")
                Return (Nothing, "")
            End If
        End If
        ' A picture that had to be fitted is still used; the note about it goes into Why, and only
        ' a failure gives back Nothing.
        Dim Fit As (Byte(), Boolean, String) = PastedPictures.Fitted(Bytes, Ext)
        If Fit.Item3 <> "" Then Why.Add(Fit.Item3)
        Return (Fit.Item1, Ext)
    End Function

    ''' <summary>
    ''' The web name of a source file for the page: a file of the site keeps
    ''' its own, a picture from elsewhere is prepared and copied beside the
    ''' page; "" when nothing was brought in, told in Why.
    ''' </summary>
    Public Function BroughtIn(Source As String, Why As List(Of String)) As String
        If Page Is Nothing OrElse String.IsNullOrWhiteSpace(Source) OrElse
            Not IO.File.Exists(Source) Then Return ""
        ' Anything that is neither a picture nor svg is copied as it is, with no conversion or
        ' fitting.
        If FileKinds.KindOf(Source, False) <> FileKind.Picture AndAlso Not IsSvg(Source) Then _
            Return Imported(Source)
        Dim Full As String = IO.Path.GetFullPath(Source)
        ' The served root is given a trailing separator, so that a folder whose name only begins
        ' with the site's name is not taken to be inside it.
        Dim ServedRoot As String = IO.Path.GetFullPath(ServedFolder).TrimEnd(IO.Path.DirectorySeparatorChar) &
            IO.Path.DirectorySeparatorChar
        ' A picture already inside the served folder is used where it is, without copying or
        ' converting.
        If Full.StartsWith(ServedRoot, StringComparison.OrdinalIgnoreCase) Then Return NamedFrom(Full)
        Dim Bytes As Byte()
        Try
            ' The size is checked before the file is read, so an oversized file is never loaded.
            ' The limit is 25 × 1024 × 1024 = 26214400 bytes, the 25 MB the message names.
            If New IO.FileInfo(Full).Length > 26214400L Then
                Why.Add(IO.Path.GetFileName(Source) & " is more than " & 25 &
                        " MB, which is more than a page takes, so it was not copied in.")
                Return ""
            End If
            Bytes = IO.File.ReadAllBytes(Full)
        Catch ex As Exception
            Why.Add(IO.Path.GetFileName(Source) & " could not be read: " & ex.Message)
            Return ""
        End Try
        Dim Made As (Pic As Byte(), Ext As String) = Prepared(Bytes, IO.Path.GetFileName(Source), Why)
        If Made.Pic Is Nothing Then Return ""
        ' An empty web-safe stem falls back to "Picture", and FreeWebName keeps an existing file
        ' beside the page from being overwritten.
        Dim Stem As String = Websites.WebSafe(IO.Path.GetFileNameWithoutExtension(Source))
        If Stem = "" Then Stem = "Picture"
        Dim Target As String = FreeWebName(PageFolder, Stem, Made.Ext)
        IO.File.WriteAllBytes(Target, Made.Pic)
        Return NamedFrom(Target)
    End Function

    Private Function ImportedPicture(Pic As Document_Image) As String
        ' A picture without a file is always written as a png called Picture, given a free name
        ' beside the page.
        Dim Made As Byte() = Pic.CarriedPng()
        If Made Is Nothing OrElse Made.Length = 0 Then _
            Throw New InvalidOperationException("the picture could not be read")
        Dim Fit As (Pic As Byte(), Shrunk As Boolean, Why As String) = PastedPictures.Fitted(Made, ".png")
        Dim Target As String = FreeWebName(PageFolder, "Picture", ".png")
        IO.File.WriteAllBytes(Target, Fit.Pic)
        Return NamedFrom(Target)
    End Function

    ''' <summary>
    ''' The web name of a source file kept beside the page; "" when it could
    ''' not be kept.
    ''' </summary>
    Public Function Imported(Source As String) As String
        Dim Taken As String = ImportedFile(Source)
        Return If(Taken <> "", NamedFrom(Taken), "")
    End Function

    ''' <summary>
    ''' The full path of a source file for the page: a file of the site as it
    ''' is, any other copied beside the page; "" when there is no such file.
    ''' </summary>
    Public Function ImportedFile(Source As String) As String
        If Page Is Nothing OrElse String.IsNullOrWhiteSpace(Source) OrElse
            Not IO.File.Exists(Source) Then Return ""
        Dim Full As String = IO.Path.GetFullPath(Source)
        Dim ServedRoot As String = IO.Path.GetFullPath(ServedFolder).TrimEnd(IO.Path.DirectorySeparatorChar) &
            IO.Path.DirectorySeparatorChar
        If Not Full.StartsWith(ServedRoot, StringComparison.OrdinalIgnoreCase) Then
            Dim Stem As String = Websites.WebSafe(IO.Path.GetFileNameWithoutExtension(Source))
            If Stem = "" Then Stem = "File"
            ' The extension is lowercased and the stem made web-safe, so the copy has a name a web
            ' address can carry. FreeWebName picks a name not yet taken, so the copy never
            ' overwrites.
            Full = FreeWebName(PageFolder, Stem, IO.Path.GetExtension(Source).ToLowerInvariant())
            IO.File.Copy(Source, Full)
        End If
        Return Full
    End Function


    ''' <summary>
    ''' The web markup for the file Said: a picture as an image, a film as a
    ''' video, a recording as audio.
    ''' </summary>
    Public Shared Function MarkupFor(Said As String) As String
        Dim Attr As String = Net.WebUtility.HtmlEncode(If(Said, ""))
        ' Words comes from the file name with underscores and dashes turned into spaces, and both
        ' it and the src are html-encoded.
        Dim Words As String = Net.WebUtility.HtmlEncode(Text.RegularExpressions.Regex.
            Replace(IO.Path.GetFileNameWithoutExtension(Said).Replace("_"c, " "c).Replace("-"c, " "c), "\s+", " ").Trim())
        ' Anything that is neither a film nor a recording, svg included, is written as an image.
        Select Case FileKinds.KindOf(Said, False)
            Case FileKind.Film
                Return "<video src=""" & Attr & """ controls></video>"
            Case FileKind.Audio
                Return "<audio src=""" & Attr & """ controls></audio>"
        End Select
        Return "<img src=""" & Attr & """ alt=""" & Words & """ />"
    End Function


    ' The files beside the page as they stand: each name with its size and
    ' when it was last written.
    Private Function Listed() As Dictionary(Of String, String)
        Dim Out As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' A folder that cannot be read gives whatever was listed before the failure, possibly
        ' nothing.
        Try
            For Each FileOf As String In IO.Directory.GetFiles(PageFolder)
                Dim Info As IO.FileInfo = New IO.FileInfo(FileOf)
                ' Size and write time together stand for the file's state, for example
                ' "20480|638000000000000000". A change in either counts as a change in
                ' FolderChanged.
                Out(Info.Name) = Info.Length & "|" & Info.LastWriteTimeUtc.Ticks
            Next
        Catch ex As Exception
        End Try
        Return Out
    End Function


    ' Files that come and go without standing for anything.
    Private Shared Function Bookkeeping(Name As String) As Boolean
        Dim Bare As String = IO.Path.GetFileName(If(Name, ""))
        ' A change with no file name is treated as bookkeeping and ignored.
        If Bare = "" Then Return True
        If Bare.Equals("desktop.ini", StringComparison.OrdinalIgnoreCase) OrElse
            Bare.Equals("Thumbs.db", StringComparison.OrdinalIgnoreCase) OrElse
            Bare.StartsWith("~$", StringComparison.Ordinal) Then Return True
        Select Case IO.Path.GetExtension(Bare).ToLowerInvariant()
            Case ".tmp", ".part", ".crdownload", ".dmini"
                Return True
        End Select
        Return False
    End Function


    ' Watches the page's folder for pictures that come, go or change.
    Private Sub HearFolder()
        Try
            If Box Is Nothing OrElse Page Is Nothing OrElse PageFolder = "" OrElse
                Not IO.Directory.Exists(PageFolder) Then Return
            ' The same folder already watched means the watch and its Known listing stay as they
            ' are.
            If Watcher IsNot Nothing AndAlso String.Equals(Watcher.Path.TrimEnd(
                IO.Path.DirectorySeparatorChar), IO.Path.GetFullPath(PageFolder).
                TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then Return
            StopHearing()
            ' The folder is listed before the watch starts, so the first Settled compares against
            ' the folder as it stood when hearing began.
            Known = Listed()
            ' The timer is a Windows Forms timer, so Settled runs on the editor's thread where the
            ' Box can be used.
            Settle = New System.Windows.Forms.Timer With {.Interval = 400}
            AddHandler Settle.Tick, AddressOf Settled
            '  The page's own folder only.
            Watcher = New IO.FileSystemWatcher(IO.Path.GetFullPath(PageFolder)) With {
                .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite,
                .IncludeSubdirectories = False,
                .InternalBufferSize = 65536}
            AddHandler Watcher.Created, AddressOf HeardChange
            AddHandler Watcher.Deleted, AddressOf HeardChange
            AddHandler Watcher.Changed, AddressOf HeardChange
            AddHandler Watcher.Renamed, AddressOf HeardRename
            Watcher.EnableRaisingEvents = True
        Catch ex As Exception
            StopHearing()
        End Try
    End Sub

    Private Sub StopHearing()
        Try
            If Watcher IsNot Nothing Then
                Watcher.EnableRaisingEvents = False
                Watcher.Dispose()
            End If
        Catch ex As Exception
        End Try
        Watcher = Nothing
        Try
            If Settle IsNot Nothing Then
                Settle.Stop()
                Settle.Dispose()
            End If
        Catch ex As Exception
        End Try
        Settle = Nothing
    End Sub

    ' Restarts the settling timer on the editor's thread.
    Private Sub Poke()
        Try
            Dim At As Control = Box
            If At Is Nothing OrElse At.IsDisposed OrElse Not At.IsHandleCreated Then Return
            At.BeginInvoke(New Action(Sub()
                                          ' FileSystemWatcher raises its events on pool threads,
                                          ' while a Windows Forms timer must be started on the
                                          ' thread that owns it, so the restart is posted to the
                                          ' editor's thread.
                                          If Settle IsNot Nothing Then
                                              ' Stopping and starting again restarts the 400 ms
                                              ' count. A burst of events therefore gives a single
                                              ' Settled call, 400 ms after the last event of the
                                              ' burst.
                                              Settle.Stop()
                                              Settle.Start()
                                          End If
                                      End Sub))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub HeardChange(sender As Object, e As IO.FileSystemEventArgs)
        If Bookkeeping(e.Name) Then Return
        SyncLock Touched
            Touched.Add(e.Name)
        End SyncLock
        Poke()
    End Sub

    Private Sub HeardRename(sender As Object, e As IO.RenamedEventArgs)
        ' A rename is skipped only when both names are bookkeeping. A .tmp or .crdownload file
        ' renamed to its final name still counts as a new file.
        If Bookkeeping(e.Name) AndAlso Bookkeeping(e.OldName) Then Return
        ' Renames are queued from watcher threads and taken off the queue on the editor's thread
        ' in Settled, so the list is always used under its lock.
        SyncLock Renamed_
            Renamed_.Add(New KeyValuePair(Of String, String)(e.OldFullPath, e.FullPath))
        End SyncLock
        SyncLock Touched
            Touched.Add(e.OldName) : Touched.Add(e.Name)
        End SyncLock
        Poke()
    End Sub

    Private Sub Settled(sender As Object, e As EventArgs)
        Try
            ' The timer is stopped first so that it fires once per burst, not every 400 ms.
            Settle.Stop()
            '  Renames are passed on first, then the changed files are reloaded.
            Dim Moves As List(Of KeyValuePair(Of String, String))
            SyncLock Renamed_
                ' The queue is copied and cleared under the lock, so renames that arrive during
                ' the loop wait for the next round.
                Moves = Renamed_.ToList : Renamed_.Clear()
            End SyncLock
            For Each Move As KeyValuePair(Of String, String) In Moves
                ' A rename whose new file is already gone again is not passed on.
                If IO.File.Exists(Move.Value) Then FileChanges.Relocated(Move.Key, Move.Value)
            Next
            FolderChanged()
        Catch ex As Exception
        End Try
    End Sub

    ' Reloads the pictures of the files that changed since the folder was
    ' last listed.
    Private Async Sub FolderChanged()
        Try
            If Box Is Nothing OrElse Known Is Nothing Then Return
            Dim Listing As Dictionary(Of String, String) = Listed()
            Dim Changes As New List(Of String)
            ' A file counts as changed when it is new or its size or write time differ; a file
            ' missing from the new listing counts as gone.
            For Each Pair As KeyValuePair(Of String, String) In Listing
                Dim Was As String = Nothing
                If Not Known.TryGetValue(Pair.Key, Was) OrElse Was <> Pair.Value Then Changes.Add(Pair.Key)
            Next
            For Each Gone As String In Known.Keys
                If Not Listing.ContainsKey(Gone) Then Changes.Add(Gone)
            Next
            ' Known is replaced before the await, so a change heard during the reload is compared
            ' with this listing rather than the old one.
            Known = Listing
            SyncLock Touched
                ' Names heard from the watcher are added even when the listing shows no
                ' difference, so a picture rewritten with the same size within one tick of the
                ' clock is still reloaded.
                For Each One As String In Touched
                    If Not Changes.Contains(One, StringComparer.OrdinalIgnoreCase) Then Changes.Add(One)
                Next
                Touched.Clear()
            End SyncLock
            If Changes.Count > 0 Then Await Box.ReloadPicturesAsync(Changes)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The file a src of the page names, relative to the page or to the site;
    ''' "" for web addresses and data.
    ''' </summary>
    Public Function FileOfSrc(Src As String) As String
        Dim Look As String = If(Src, "").Trim()
        ' Web addresses, data, blob and file links have no file of the site, so "" is returned.
        If Look = "" OrElse Text.RegularExpressions.Regex.IsMatch(Look, "^(https?:|data:|blob:|file:|//)",
            Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return ""
        Try
            ' The query and fragment are cut off before unescaping. For example,
            ' "img/a%20b.png?v=2" names PageFolder\img\a b.png.
            Dim Rest As String = Uri.UnescapeDataString(
                Text.RegularExpressions.Regex.Replace(Look, "[?#].*$", ""))
            Dim Root As String = PageFolder
            ' "/x" and "~/x" are read from the served folder; any other name is read from the
            ' page's folder.
            If Rest.StartsWith("/") OrElse Rest.StartsWith("~/") Then
                Root = ServedFolder
                Rest = Rest.TrimStart("~"c, "/"c)
            End If
            Return IO.Path.GetFullPath(IO.Path.Combine(Root,
                Rest.Replace("/"c, IO.Path.DirectorySeparatorChar)))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' A picture dragged out of the page as a move: once its file is gone,
    ' the picture is taken off the page.
    Private Async Sub OnPictureDragged(Src As String, Effect As String)
        Try
            If Page Is Nothing OrElse Not String.Equals(Effect, "move", StringComparison.OrdinalIgnoreCase) Then Return
            Dim Moved As String = FileOfSrc(Src)
            If Moved = "" Then Return
            Dim Deadline As Date = Date.UtcNow.AddSeconds(PictureMoveWait)
            ' The file is checked every 200 ms until it is gone or PictureMoveWait seconds have
            ' passed. With a wait of 0 it is checked only once.
            While IO.File.Exists(Moved) AndAlso Date.Compare(Date.UtcNow, Deadline) < 0
                Await Task.Delay(200)
                If Box Is Nothing Then Return
            End While
            ' A file still there means the move did not happen, so the picture stays on the page.
            If IO.File.Exists(Moved) Then Return
            Await Box.RemovePictureAsync(Src)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The seconds a picture dragged out as a move is waited for to leave.
    ''' </summary>
    Public Shared Property PictureMoveWait As Integer
        Get
            Return _PictureMoveWait
        End Get
        Set(value As Integer)
            _PictureMoveWait = value
        End Set
    End Property

    Private Shared Function StillThere(Weak As WeakReference(Of Document_Aspx)) As Boolean
        Dim Doc As Document_Aspx = Nothing
        Return Weak.TryGetTarget(Doc) AndAlso Not Doc.IsDisposed
    End Function

    ''' <summary>
    ''' The renames the program makes anywhere reach the open pages.
    ''' </summary>
    Shared Sub New()
        AddHandler FileChanges.Moved, AddressOf OnFileMoved
    End Sub

    ''' <summary>
    ''' Hears that a file was renamed, and renames it in the pages of its folder.
    ''' </summary>
    Private Shared Sub OnFileMoved(OldPath As String, NewPath As String)
        Try
            If String.IsNullOrWhiteSpace(OldPath) OrElse String.IsNullOrWhiteSpace(NewPath) Then Return
            If Not IO.File.Exists(NewPath) Then Return
            ' Only a rename inside one folder.
            Dim NewDir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(NewPath))
            If Not String.Equals(NewDir, IO.Path.GetDirectoryName(IO.Path.GetFullPath(OldPath)),
                                 StringComparison.OrdinalIgnoreCase) Then Return
            Dim OldName As String = IO.Path.GetFileName(OldPath)
            Dim NewName As String = IO.Path.GetFileName(NewPath)
            ' The comparison is ordinal, so a rename that only changes letter case is still passed
            ' on to the pages.
            If String.Equals(OldName, NewName, StringComparison.Ordinal) Then Return
            ' Not pages themselves, nor unfinished files.
            Dim ext As String = IO.Path.GetExtension(NewName).ToLowerInvariant()
            If ext = ".aspx" OrElse ext = ".part" OrElse ext = ".tmp" OrElse ext = ".bak" Then Return
            If String.Equals(IO.Path.GetExtension(OldName), ".aspx",
                             StringComparison.OrdinalIgnoreCase) Then Return
            Dim Ours As String = IO.Path.Combine(NewDir, "Default.aspx")
            Dim Found As Boolean = False

            Dim Pages As New List(Of Document_Aspx)
            ' The open pages are gathered under the lock and renamed outside it, so no page's work
            ' holds the shared list locked.
            SyncLock Live
                For Each Weak As WeakReference(Of Document_Aspx) In Live
                    Dim Doc As Document_Aspx = Nothing
                    If Weak.TryGetTarget(Doc) AndAlso Not Doc.IsDisposed Then Pages.Add(Doc)
                Next
            End SyncLock
            For Each Doc As Document_Aspx In Pages
                If Doc.Page IsNot Nothing AndAlso Not String.IsNullOrEmpty(Doc.PageFolder) AndAlso
                   String.Equals(IO.Path.GetFullPath(Doc.PageFolder).TrimEnd(IO.Path.DirectorySeparatorChar),
                   NewDir.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                    Doc.FileRenamed(OldName, NewName)
                    ' Found records whether the folder's Default.aspx is one of the open pages; if
                    ' it is not, its file is rewritten on disk instead.
                    If String.Equals(IO.Path.GetFullPath(Doc.PageFile), Ours, StringComparison.OrdinalIgnoreCase) _
                        Then Found = True
                End If
            Next
            '  A page of the folder that is not open is rewritten in its file.
            If Not Found AndAlso IO.File.Exists(Ours) Then
                Dim Complaint As String = ""
                PageRenames.Rewrite(Ours, OldName, NewName, Complaint)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' A file beside the open page was renamed: the page and its thumbnail
    ' follow the new name.
    Private Async Sub FileRenamed(OldName As String, NewName As String)
        Try
            If Box Is Nothing OrElse Page Is Nothing Then Return
            Await Box.RenameFileAsync(OldName, NewName)
            ' Only a thumbnail named by the bare old name follows the rename. A thumbnail named
            ' with a folder or rooted at the site is left as it is.
            If String.Equals(Page.GetString("ThumbnailPath"), OldName, StringComparison.OrdinalIgnoreCase) Then
                Page = Page.SetString("ThumbnailPath", NewName)
                MarkDirty()
                ShowThumbnail(IO.Path.Combine(PageFolder, NewName), NewName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' A missing picture replaced by a file chosen by the user.
    Private Async Sub OnPictureReplacing(Src As String)
        Try
            Dim Chosen As String = ""
            Using Dialog As New OpenFileDialog With {
                .Title = "Open File",
                .Filter = "Pictures|*.png;*.jpg;*.jpeg;*.gif;*.webp;*.svg;*.bmp;*.tif;*.tiff;*.heic;*.avif|All files|*.*",
                .CheckFileExists = True,
                .InitialDirectory = If(IO.Directory.Exists(PageFolder), PageFolder, "")}
                If Dialog.ShowDialog(Box.FindForm()) <> DialogResult.OK Then Return
                Chosen = Dialog.FileName
            End Using
            Dim Why As New List(Of String)
            Dim Said As String = BroughtIn(Chosen, Why)
            If Said = "" Then
                Tell(If(Why.Count > 0, String.Join(vbCrLf, Why), "That could not be put on the page."), "Open File")
                Return
            End If
            ' The editor is waited for before its pictures are retargeted.
            Await Box.WhenReady()
            Await Box.RetargetPictureAsync(Src, Said)
            ' The thumbnail follows when it named the missing picture.
            If Page IsNot Nothing AndAlso String.Equals(Page.GetString("ThumbnailPath"), Src, StringComparison.OrdinalIgnoreCase) Then
                Page = Page.SetString("ThumbnailPath", Said)
                MarkDirty()
                ShowThumbnail(ThumbnailFile(), Said)
            End If
        Catch ex As Exception
            Tell("That could not be put on the page: " & ex.Message, "Open File")
        End Try
    End Sub

    ' The pictures of the page that showed From_ show To_ instead.
    Private Async Sub Retarget(From_ As String, To_ As String)
        If Box Is Nothing Then Return
        Try
            Await Box.WhenReady()
            Await Box.RetargetPictureAsync(From_, To_)
        Catch ex As Exception
        End Try
    End Sub

    ' The thumbnail made sure of at the top of the page.
    Private Async Sub TopPicture(Said As String)
        If Box Is Nothing Then Return
        Try
            Await Box.WhenReady()
            Await Box.EnsureTopPictureAsync(Said, Text.RegularExpressions.Regex.Replace(
                IO.Path.GetFileNameWithoutExtension(Said).Replace("_"c, " "c).Replace("-"c, " "c), "\s+", " ").Trim())
        Catch ex As Exception
        End Try
    End Sub

    ' The site's extra style given to the editor again.
    Private Async Sub Restyle()
        Try
            ' Only a framed page takes the site's extra style.
            If Box Is Nothing OrElse Not Framed Then Return
            Await Box.WhenReady()
            Await Box.SetExtraStyleAsync("site", SiteStyles.ExtraCss(Site, PageFolder))
        Catch ex As Exception
        End Try
    End Sub

    ' The editor's blocks as first loaded, taken as the baseline when they
    ' match the body's blocks one for one.
    Private Async Sub TakeBaseline()
        ' The baseline has to be taken from the editor as it first settled, before any typing,
        ' because BodyFrom merges the later blocks against it block by block.
        Taking += 1
        Dim Mine As Integer = Taking
        Try
            Dim Blocks As List(Of String) = Await Box.GetBlocksAsync()
            ' Taking grows with every call, so a call whose await was overtaken by a later one
            ' finds Mine different and drops its result. The result is also dropped when a
            ' baseline was already taken, or when the editor was changed while the blocks were
            ' being fetched.
            If Mine <> Taking OrElse Baseline IsNot Nothing OrElse Box.Modified Then Return
            Dim Parsed As List(Of String) = AspxPage.Blocks(String.Join(vbLf, Blocks))
            ' The blocks are kept only when the body's own block parser finds as many blocks in
            ' them as the editor reported. Otherwise the baseline is an empty list rather than
            ' Nothing, so OnEditorShown does not try to take it again for this reading.
            Baseline = If(Parsed IsNot Nothing AndAlso Parsed.Count = Blocks.Count, Blocks, New List(Of String))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The folder watch stops with the page.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The watch and its timer are stopped first, so no event arrives on a page being
            ' disposed.
            StopHearing()
            RemoveHandler ColorsNews.Changed, AddressOf ColorsHeard
            If ColorsOfSite IsNot Nothing Then ColorsOfSite.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' The editor, set up for a page and its files.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Control
        Dim Shown As Control = MyBase.BuiltDisplay()
        ' Links dropped on the page name files of the site.
        Box.LinksFiles = True
        ' Pictures pasted or inserted are kept beside the page.
        Box.PasteOnGround = True
        Box.InsertOnGround = True
        Box.UnclassedCenter = True
        AddHandler Box.ClipboardPasting, AddressOf OnClipboardPasting
        ' Pictures whose files are missing are marked and can be replaced.
        Box.MissingPictures = True
        AddHandler Box.PictureDragged, AddressOf OnPictureDragged
        Box.ReplaceMissing = True
        AddHandler Box.PictureReplacing, AddressOf OnPictureReplacing
        AddHandler Box.AlignmentNotFloated, AddressOf OnAlignmentNotFloated
        SyncLock Live
            ' Closed pages are pruned each time a page builds its editor, so the list of weak
            ' references does not keep growing.
            Live.RemoveAll(Function(W) Not StillThere(W))
            Live.Add(New WeakReference(Of Document_Aspx)(Me))
        End SyncLock
        Box.AddContextEntry(New HtmlContextEntry("Set as Thumbnail",
                                                 AddressOf SetThumbnailFromBox,
                                                 Function() Page IsNot Nothing) With {.NeedsPicture = True})
        Return Shown
    End Function

    ''' <summary>
    ''' The picture under the editor's context menu made the thumbnail.
    ''' </summary>
    Private Sub SetThumbnailFromBox()
        Try
            Dim Picture As String = Box.PictureFile(Box.ContextPicture)
            ' A picture kept inside the page or found on the web has no file, so it cannot be the
            ' thumbnail.
            If Picture = "" Then
                Tell("Only a picture that is a file of the site can be the page's thumbnail. This one is kept inside the page, or is somewhere on the web.")
                Return
            End If
            Dim Problem As String = UseThumbnail(Picture)
            If Problem <> "" Then Tell(Problem)
        Catch ex As Exception
            Tell("The thumbnail could not be set: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Where messages of a page are told: the words and the caption; a message
    ''' box when not set.
    ''' </summary>
    Public Shared Property Telling As Action(Of String, String)


    ''' <summary>
    ''' Tells the user Words under Caption.
    ''' </summary>
    Private Sub Tell(Words As String, Optional Caption As String = "Thumbnail")
        ' When Telling is set it takes every message and no message box is shown.
        If Telling IsNot Nothing Then
            Telling.Invoke(Words, Caption)
            Return
        End If
        Try
            MessageBox.Show(If(Face Is Nothing, Nothing, Face.FindForm()), Words, Caption,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Makes Picture the page's thumbnail: a file of the site as it is, any
    ''' other copied beside the page as its Badge; "" when it was set, the
    ''' problem otherwise.
    ''' </summary>
    Public Function UseThumbnail(Picture As String) As String
        If Page Is Nothing Then Return "This file is not a page of the site."
        If String.IsNullOrWhiteSpace(Picture) OrElse Not IO.File.Exists(Picture) Then Return "There is no such picture."
        If FileKinds.KindOf(Picture, False) <> FileKind.Picture Then Return _
            IO.Path.GetFileName(Picture) & " is not a picture."
        Dim Target As String = IO.Path.GetFullPath(Picture)
        Dim ServedRoot As String = IO.Path.GetFullPath(ServedFolder).TrimEnd(IO.Path.DirectorySeparatorChar) &
            IO.Path.DirectorySeparatorChar
        ' A picture outside the served folder could not be reached by the site, so it is copied in
        ' as Badge plus its own extension, lowercased.
        If Not Target.StartsWith(ServedRoot, StringComparison.OrdinalIgnoreCase) Then
            Target = IO.Path.Combine(PageFolder, "Badge" & IO.Path.GetExtension(Picture).ToLowerInvariant())
            '  Any other badge is removed, and the page's pictures of it follow
            '  the new one.
            Dim Removed As New List(Of String)
            ' Other Badge pictures are deleted, so a page has only one. For example, setting a
            ' .png badge over Badge.jpg deletes Badge.jpg and makes the pictures that showed
            ' Badge.jpg show Badge.png.
            For Each Same As String In IO.Directory.GetFiles(PageFolder, "Badge.*")
                If Not String.Equals(Same, Target, StringComparison.OrdinalIgnoreCase) AndAlso
                    FileKinds.KindOf(Same, False) = FileKind.Picture Then
                    IO.File.Delete(Same)
                    Removed.Add(IO.Path.GetFileName(Same))
                End If
            Next
            ' Overwriting is allowed, so a new badge with the same extension replaces the old file
            ' in place.
            IO.File.Copy(Picture, Target, True)
            For Each Old As String In Removed
                Retarget(Old, IO.Path.GetFileName(Target))
            Next
        End If
        Dim Said As String = NamedFrom(Target)
        Page = Page.SetString("ThumbnailPath", Said)
        MarkDirty()
        ShowThumbnail(Target, Said)
        ' The thumbnail is also made sure of at the top of the page's body, with an alt text taken
        ' from its name.
        TopPicture(Said)
        Return ""
    End Function

    ' The web name of a file: relative to the page's folder, else rooted at
    ' the served folder, else its bare name.
    Private Function NamedFrom(Target As String) As String
        ' The roots end with a separator, so "C:\Site" does not claim "C:\SiteOld\a.png".
        Dim PageRoot As String = IO.Path.GetFullPath(PageFolder).TrimEnd(IO.Path.DirectorySeparatorChar) &
            IO.Path.DirectorySeparatorChar
        ' For example, with the page in C:\S\a and the site at C:\S: C:\S\a\img\x.png gives
        ' "img/x.png", C:\S\b\y.png gives "/b/y.png", and a file elsewhere gives its bare name
        ' "y.png".
        If Target.StartsWith(PageRoot, StringComparison.OrdinalIgnoreCase) Then _
            Return Target.Substring(PageRoot.Length).Replace(IO.Path.DirectorySeparatorChar, "/"c)
        Dim ServedRoot As String = IO.Path.GetFullPath(ServedFolder).TrimEnd(IO.Path.DirectorySeparatorChar) &
            IO.Path.DirectorySeparatorChar
        If Target.StartsWith(ServedRoot, StringComparison.OrdinalIgnoreCase) Then _
            Return "/" & Target.Substring(ServedRoot.Length).Replace(IO.Path.DirectorySeparatorChar, "/"c)
        Return IO.Path.GetFileName(Target)
    End Function

    ''' <summary>
    ''' The thumbnail's file, "" when it names none that exists.
    ''' </summary>
    Public Function ThumbnailFile() As String
        If Page Is Nothing Then Return ""
        Dim Under As String = Page.GetString("ThumbnailPath")
        If Under = "" Then Return ""
        Try
            Dim Full As String = If(Under.StartsWith("/") OrElse Under.StartsWith("~/"),
                IO.Path.Combine(ServedFolder, Under.TrimStart("~"c, "/"c).
                Replace("/"c, IO.Path.DirectorySeparatorChar)),
                IO.Path.Combine(PageFolder, Under.Replace("/"c, IO.Path.DirectorySeparatorChar)))
            Return If(IO.File.Exists(Full), IO.Path.GetFullPath(Full), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The thumbnail shown as a picture, Target, and as its name, Said.
    ''' </summary>
    Private Sub ShowThumbnail(Target As String, Said As String)
        Try
            If ThumbnailRow IsNot Nothing Then ThumbnailRow.Value = Target
            If ThumbnailPathRow IsNot Nothing Then ThumbnailPathRow.Value = Said
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The first dropped picture made the thumbnail; the problem otherwise.
    ''' </summary>
    Private Function DropThumbnail(Paths As IReadOnlyList(Of String)) As String
        For Each Path As String In Paths
            ' An https address that the editor serves from a file is turned into that file; the
            ' first dropped picture wins.
            If Box IsNot Nothing AndAlso Path.StartsWith("https://",
                    StringComparison.OrdinalIgnoreCase) Then Path = Box.PictureFile(Path)
            If Path <> "" AndAlso IO.File.Exists(Path) AndAlso FileKinds.KindOf(Path, False) = FileKind.Picture Then _
                Return UseThumbnail(Path)
        Next
        Return "Drop a picture file (a .png or a .jpg) to make it the thumbnail."
    End Function


    ' The word and the caption for the banner and the background.
    Private Shared Function LookWord(Which As CustomizeCss.Look) As String
        ' Any value other than Banner is treated as the background.
        Return If(Which <> CustomizeCss.Look.Banner, "background", "banner")
    End Function

    Private Shared Function LookCaption(Which As CustomizeCss.Look) As String
        Return If(Which <> CustomizeCss.Look.Banner, "Background", "Banner")
    End Function

    ''' <summary>
    ''' The picture file the page's banner or background comes from, set here
    ''' or inherited; "" when there is none.
    ''' </summary>
    Public Function LookFile(Which As CustomizeCss.Look) As String
        If Not Framed Then Return ""
        ' The file may be set in a folder above this one and inherited from it.
        Dim Of_ As String = CustomizeCss.Inherited(Site, PageFolder, Which)
        Return If(Of_ <> "" AndAlso IO.File.Exists(Of_), Of_, "")
    End Function

    ''' <summary>
    ''' The name of the banner or background set for this page's folder.
    ''' </summary>
    Public Function LookName(Which As CustomizeCss.Look) As String
        If Not Framed Then Return ""
        Return CustomizeCss.Named(PageFolder, Which)
    End Function

    ''' <summary>
    ''' Makes Picture the banner or background of this page and the pages
    ''' below it; "" when it was set, the problem otherwise.
    ''' </summary>
    Public Function UseLook(Which As CustomizeCss.Look, Picture As String) As String
        If Page Is Nothing Then Return "This file is not a page of the site."
        If Not Framed Then Return "This page is not in a website with a master page, so there is no " & LookWord(Which) & " to set."
        If String.IsNullOrWhiteSpace(Picture) OrElse Not IO.File.Exists(Picture) Then Return "There is no such picture."
        If FileKinds.KindOf(Picture, False) <> FileKind.Picture Then Return IO.Path.GetFileName(Picture) & " is not a picture."
        ' A file of the site as it is, any other copied beside the page.
        Dim Target As String = ImportedFile(Picture)
        If Target = "" Then Return "There is no such picture."
        ' The name is kept relative to the page's folder with slashes. For example,
        ' C:\S\a\img\bg.png from C:\S\a is "img/bg.png".
        Return Looked(Which, FenreVel.Net48.GetRelativePath(PageFolder,
            Target).Replace(IO.Path.DirectorySeparatorChar, "/"c))
    End Function

    ''' <summary>
    ''' Clears the banner or background set for this page's folder; "" when it
    ''' was cleared, the problem otherwise.
    ''' </summary>
    Public Function ClearLook(Which As CustomizeCss.Look) As String
        If Page Is Nothing Then Return "This file is not a page of the site."
        ' A page with no master has no look to clear, which counts as done.
        If Not Framed Then Return ""
        Return Looked(Which, "")
    End Function

    ' Writes the banner or background to Customize.css and shows the result.
    Private Function Looked(Which As CustomizeCss.Look, Name As String) As String
        Dim Problem As String = CustomizeCss.Apply(PageFolder, Which, Name)
        If Problem <> "" Then Return Problem
        ShowLooks()
        Restyle()
        Return ""
    End Function

    ' The banner and background shown by name and as pictures.
    Private Sub ShowLooks()
        Try
            For Each One As CustomizeCss.Look In
                New CustomizeCss.Look() {CustomizeCss.Look.Banner, CustomizeCss.Look.Background}
                Dim Where As Integer = CInt(One)
                If LookNames(Where) IsNot Nothing Then LookNames(Where).Value = LookName(One)
                ' Banner and Background index arrays of two slots, so they must convert to 0 and
                ' 1.
                If LookPictures(Where) IsNot Nothing Then LookPictures(Where).Value = LookFile(One)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ' A picture named by typing, relative to the page or rooted at the site.
    Private Function LookTyped(Which As CustomizeCss.Look, Words As String) As String
        Dim Path As String = (If(Words, "")).Trim().Replace("\"c, "/"c)
        ' An empty name clears the banner or background.
        If Path = "" Then Return ClearLook(Which)
        Dim Full As String
        Try
            ' "/x" is rooted at the site, but "//x" is not, and neither is any name when there is
            ' no site. Backslashes were turned into slashes first, so "\x" is read as "/x".
            Full = If(Path.StartsWith("/") AndAlso Not Path.StartsWith("//") AndAlso Site <> "",
                IO.Path.GetFullPath(IO.Path.Combine(Site, Path.TrimStart("/"c))),
                IO.Path.GetFullPath(If(IO.Path.IsPathRooted(Path), Path, IO.Path.Combine(PageFolder, Path))))
        Catch ex As Exception
            Return """" & Path & """ is not the name of a file."
        End Try
        If Not IO.File.Exists(Full) Then Return "There is no picture called " & Path & " beside this page."
        Return UseLook(Which, Full)
    End Function

    ' The first dropped picture made the banner or background.
    Private Function DropLook(Which As CustomizeCss.Look, Paths As IReadOnlyList(Of String)) As String
        For Each Path As String In Paths
            If Box IsNot Nothing AndAlso Path.StartsWith("https://",
                    StringComparison.OrdinalIgnoreCase) Then Path = Box.PictureFile(Path)
            If Path <> "" AndAlso IO.File.Exists(Path) AndAlso FileKinds.KindOf(Path, False) = FileKind.Picture Then _
                Return UseLook(Which, Path)
        Next
        Return "Drop a picture file (a .png or a .jpg) to use it as the page's " & LookWord(Which) & "."
    End Function

    ' The rows of the banner or background: its name, typed, and its picture,
    ' dropped.
    Private Sub LookRows(Group As PropertyGroup, Which As CustomizeCss.Look)
        Dim Where As Integer = CInt(Which)
        LookNames(Where) = Group.AddText(LookCaption(Which), LookName(Which),
            Function(Words As String) LookTyped(Which, Words), True)
        ' After typing, the row shows the name as Customize.css now holds it.
        LookNames(Where).Normalized = Function(Words As String) LookName(Which)
        LookPictures(Where) = Group.AddPicture("", LookFile(Which),
            Function(Paths As IReadOnlyList(Of String)) DropLook(Which, Paths),
            "Drop a picture here to use it for this page and every page below it")
    End Sub


    ''' <summary>
    ''' The rows of the open page's properties, each taking a change back into the page; a value
    ''' the page works out in code is only shown.
    ''' </summary>
    Private Sub PageGroup(Sheet As PropertySheet)
        Dim Group As PropertyGroup = Sheet.GroupNamed("Page")
        Group.StartsOpen = True
        If Page Is Nothing Then Return
        ' A typed title also renames the page after it.
        If Page.IsPlain("Title", AspxPage.LiteralKind.Words) AndAlso Page.CanChange("Title") Then
            Group.AddText("Title", Page.GetString("Title"), AddressOf TitleTyped, True).Normalized = Function(Words As String) Page.GetString("Title")
        Else
            Group.Add("Title", Page.Literal("Title"))
        End If
        WordsRow(Group, "Description", "Description")
        WordsRow(Group, "Keywords", "Keywords")
        WordsRow(Group, "Author", "Author")
        ThumbnailPathRow = Group.AddText(Caption("ThumbnailPath"), Page.GetString("ThumbnailPath"), AddressOf ThumbnailTyped, True)
        ThumbnailRow = Group.AddPicture("", ThumbnailFile(), AddressOf DropThumbnail,
            "Drop a picture here to make it the page's thumbnail")
        If Framed Then
            LookRows(Group, CustomizeCss.Look.Banner)
            LookRows(Group, CustomizeCss.Look.Background)
        End If
        MilestoneRow(Group)
        DateRow(Group, "Occurred")
        DateRow(Group, "Posted")
        DateRow(Group, "Updated")
        FlagRow(Group, "Published", "Published")
        FlagRow(Group, "Home", "Home")
        FlagRow(Group, "Section header", "SectionHeader")
        FlagRow(Group, "Pinned", "Pinned")
        FlagRow(Group, "Can print", "CanPrint")
        FlagRow(Group, "On the time ribbon", "IncludeOnTimeRibbon")
        FlagRow(Group, "By decades", "ByDecades")
        WordsRow(Group, "Redirect to", "RedirectTo")
        WordsRow(Group, "Region", "Region")
        WordsRow(Group, "Place name", "Placename")
        PositionRow(Group)
        WordsRow(Group, "Reader voice", "ReaderVoice")
        GatewayRow(Group)
        PageOrderRow(Group)
        SortRow(Group, "Child pages by", "ChildSortOrder",
            {ChildSorts.ByFolder, ChildSorts.ByTitle, ChildSorts.ByDate, ChildSorts.ByPageOrder})
        SortRow(Group, "Then by", "ChildSortOrderDefault", {ChildSorts.ByFolder, ChildSorts.ByTitle, ChildSorts.ByDate})
        FlagRow(Group, "Child pages reversed", "ReverseChildPages")
    End Sub

    ''' <summary>
    ''' The open page's own properties.
    ''' </summary>
    Public Overrides Function OwnSubject() As PropertySheet
        If Page Is Nothing OrElse Item Is Nothing Then Return Nothing
        Dim Sheet As New PropertySheet With {.Title = TitleOf(Item), .Subtitle = "Web page", .FileFactsFollow = True}
        PageGroup(Sheet)
        Return Sheet
    End Function

    ''' <summary>
    ''' The properties of a page described: the open page's with its rows to
    ''' change them, another page's read from its file.
    ''' </summary>
    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse Items(0) Is Nothing Then Return
        Try
            If Page IsNot Nothing AndAlso Item IsNot Nothing AndAlso
                String.Equals(Items(0).FullName, Item.FullName, StringComparison.OrdinalIgnoreCase) Then
                PageGroup(Sheet)
                Sheet.Lead("Page")
                Return
            End If
            ' Another page's file is read only when no file is open here, and its fields are only
            ' shown.
            If Item IsNot Nothing Then Return
            Dim Found As AspxPage = AspxPage.Read(AspxFileOf(Items(0).FullName))
            If Found Is Nothing Then Return
            Dim Group As PropertyGroup = Sheet.GroupNamed("Page")
            Group.StartsOpen = True
            For Each One As String In Fields
                Dim Value As String = Shown(Found, One)
                ' Empty fields are left out.
                If Value <> "" Then Group.Add(Caption(One), Value)
            Next
            If Found.GetString("Title") <> "" Then Sheet.Title = Found.GetString("Title")
            Sheet.Lead("Page")
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The caption of a field; ThumbnailPath is shown as Thumbnail.
    ''' </summary>
    Private Shared Function Caption(Name As String) As String
        Return If(Name = "ThumbnailPath", "Thumbnail", Name)
    End Function


    ''' <summary>
    ''' The value of a field as it is shown: dates in the current culture,
    ''' flags as Yes or No.
    ''' </summary>
    Private Shared Function Shown(Of_ As AspxPage, Name As String) As String
        Select Case Name
            Case "Occurred", "Posted", "Updated"
                Dim Day As Date? = Of_.GetDate(Name)
                ' Dates follow the current culture's short date, "d".
                Return If(Day.HasValue, Day.Value.ToString("d", Globalization.CultureInfo.CurrentCulture), "")
            Case "Published"
                Dim Flag As Boolean? = Of_.GetBoolean(Name)
                Return If(Flag.HasValue, If(Flag.Value, "Yes", "No"), "")
            Case Else
                Return Of_.GetString(Name)
        End Select
    End Function

    ' A row of words; a value the page cannot change plainly is only shown.
    Private Sub WordsRow(Group As PropertyGroup, Caption As String, Name As String,
                             Optional Longest As Integer = 0, Optional TooLong As String = "")
        If Not Page.IsPlain(Name, AspxPage.LiteralKind.Words) OrElse
            Not Page.CanChange(Name) Then
            Group.Add(Caption, Page.Literal(Name)) : Return
        End If

        Group.AddText(Caption, Page.GetString(Name),
            Function(Words As String) As String
                ' A Longest of 0 means no limit.
                If Longest > 0 AndAlso If(Words, "").Length > Longest Then Return TooLong
                Return Changed(Function() Page.SetString(Name, Words))
            End Function, True).Normalized = Function(Words As String) Page.GetString(Name)
    End Sub

    Private Function FlagRow(Group As PropertyGroup, Caption As String, Name As String) As PropertyRow
        If Not Page.IsPlain(Name, AspxPage.LiteralKind.Flag) OrElse
            Not Page.CanChange(Name) Then
            Group.Add(Caption, Page.Literal(Name)) : Return Nothing
        End If
        ' Nothing is returned when the flag is only shown.
        Dim Show As PropertyRow = Group.AddTick(Caption, Page.GetBoolean(Name),
            Sub(On_) Changed(Function() Page.SetBoolean(Name, On_)))
        '  Reset puts the master page's default back.
        Show.Default = AspxPage.DefaultOf(Name)
        Show.OnReset = Function()
                           ' The master page's default is written as "Yes" or otherwise; anything
                           ' other than "Yes" resets to False.
                           Dim On_ As Boolean = AspxPage.DefaultOf(Name) = "Yes"
                           Changed(Function() Page.SetBoolean(Name, On_))
                           Show.Ticked = On_
                           Return ""
                       End Function
        Return Show
    End Function

    Private Sub DateRow(Group As PropertyGroup, Name As String)
        If Not Page.IsPlain(Name, AspxPage.LiteralKind.DateValue) OrElse
            Not Page.CanChange(Name) Then
            Group.Add(Name, Page.Literal(Name)) : Return
        End If
        Group.AddDate(Name, Page.GetDate(Name),
            Function(Day As Date?) Changed(Function() Page.SetDate(Name, Day)), True)
    End Sub

    ''' <summary>
    ''' The row of a page's position: latitude and longitude in decimal
    ''' degrees with a semicolon between, such as "21.98;-159.37".
    ''' </summary>
    Private Sub PositionRow(Group As PropertyGroup)
        If Not Page.IsPlain("Position", AspxPage.LiteralKind.Words) OrElse
            Not Page.CanChange("Position") Then
            Group.Add("Position", Page.Literal("Position")) : Return
        End If
        Group.AddText("Position", Page.GetString("Position"),
            Function(Words As String) As String
                Dim Typed As String = If(Words, "").Trim()
                If Typed <> "" AndAlso Not PositionIsValid(Typed) Then
                    Return "Position is a latitude and a longitude in degrees with a semicolon between, such as 21.98;-159.37."
                End If
                Return Changed(Function() Page.SetString("Position", Typed))
            End Function, True).Normalized = Function(Words As String) Page.GetString("Position")
    End Sub

    ''' <summary>
    ''' Whether Words reads as a latitude and a longitude in decimal degrees,
    ''' each within its range.
    ''' </summary>
    Private Shared Function PositionIsValid(Words As String) As Boolean
        ' Exactly one semicolon; "21.98;-159.37;0" is refused.
        Dim Parts() As String = Words.Split(";"c)
        If Parts.Length <> 2 Then Return False
        Dim Latitude As Double, Longitude As Double
        ' Invariant culture, so "21,98" is refused whatever the user's culture; both ranges
        ' include their ends, so 90 and -180 pass.
        If Not Double.TryParse(Parts(0).Trim(), Globalization.NumberStyles.Float,
            Globalization.CultureInfo.InvariantCulture, Latitude) Then Return False
        If Not Double.TryParse(Parts(1).Trim(), Globalization.NumberStyles.Float,
            Globalization.CultureInfo.InvariantCulture, Longitude) Then Return False
        Return Latitude >= -90 AndAlso Latitude <= 90 AndAlso
            Longitude >= -180 AndAlso Longitude <= 180
    End Function

    ''' <summary>
    ''' The Milestone of a page as a choice; a value outside the choices is
    ''' only shown.
    ''' </summary>
    Private Sub MilestoneRow(Group As PropertyGroup)
        Dim Value As String = If(Page.IsPlain("Milestone", AspxPage.LiteralKind.Words),
            Page.GetString("Milestone"), Page.Literal("Milestone"))
        If Not Page.IsPlain("Milestone", AspxPage.LiteralKind.Words) OrElse
            Not Page.CanChange("Milestone") OrElse
            (Value <> "" AndAlso Not Milestones.Contains(Value)) Then
            Group.Add("Milestone", Value) : Return
        End If
        Group.AddChoice("Milestone", Value, Milestones,
            Function(Words As String) Changed(Function() Page.SetString("Milestone", Words)), True)
    End Sub

    ''' <summary>
    ''' The Gateway of a page as a whole number from 0 to 255.
    ''' </summary>
    Private Sub GatewayRow(Group As PropertyGroup)
        ' A Gateway that is absent can be set. One that is present but not a plain number is only
        ' shown.
        If Not Page.CanChange("Gateway") OrElse (Page.Has("Gateway") AndAlso
            Not Page.IsPlain("Gateway", AspxPage.LiteralKind.Number)) Then
            Group.Add("Gateway", Page.Literal("Gateway")) : Return
        End If
        Dim Value As Integer? = Page.GetInteger("Gateway")
        Dim Show As PropertyRow = Group.AddNumber("Gateway", If(Value.HasValue,
            Value.Value.ToString(Globalization.CultureInfo.InvariantCulture), ""),
            0, 255,
            Function(Words As String) As String
                Dim Number As Integer
                ' NumberStyles.None rejects a sign and grouping, so "-1" is refused, not clamped;
                ' the words are trimmed first.
                If Not Integer.TryParse(If(Words, "").Trim(),
                    Globalization.NumberStyles.None,
                    Globalization.CultureInfo.InvariantCulture, Number) Then _
                    Return "Gateway is a whole number from 0 to 255."
                Return Changed(Function() Page.SetInteger("Gateway", Number))
            End Function, True, False)
        Show.Default = AspxPage.DefaultOf("Gateway")
        ' Reset writes 0.
        Show.OnReset = Function() Changed(Function() Page.SetInteger("Gateway", 0))
    End Sub

    ''' <summary>
    ''' The PageOrder of a page as a whole number.
    ''' </summary>
    Private Sub PageOrderRow(Group As PropertyGroup)
        If Not Page.CanChange("PageOrder") OrElse
            (Page.Has("PageOrder") AndAlso Not Page.IsPlain("PageOrder", AspxPage.LiteralKind.Number)) Then
            Group.Add("Page order", Page.Literal("PageOrder")) : Return
        End If
        Dim Value As Integer? = Page.GetInteger("PageOrder")
        Dim Show As PropertyRow = Group.AddNumber("Page order", If(Value.HasValue,
            Value.Value.ToString(Globalization.CultureInfo.InvariantCulture), ""),
            -99999, 99999,
            Function(Words As String) As String
                Dim Number As Integer
                ' A leading sign is allowed here, unlike Gateway: above 0 puts the page first,
                ' below 0 puts it last.
                If Not Integer.TryParse(If(Words, "").Trim(), Globalization.NumberStyles.AllowLeadingSign,
                    Globalization.CultureInfo.InvariantCulture, Number) Then
                    Return "Page order is a whole number: above 0 puts the page first, below 0 puts it last."
                End If
                Return Changed(Function() Page.SetInteger("PageOrder", Number))
            End Function, True, False)
        Show.Default = AspxPage.DefaultOf("PageOrder")
        Show.OnReset = Function() Changed(Function() Page.SetInteger("PageOrder", 0))
    End Sub

    ''' <summary>
    ''' The ordering of a page's children or folders as a choice.
    ''' </summary>
    Private Sub SortRow(Group As PropertyGroup, Caption As String, Name As String,
                                  Choices() As ChildSorts)
        If Not Page.CanChange(Name) Then
            Group.Add(Caption, Page.Literal(Name)) : Return
        End If
        ' A missing value falls back to the sort the page reads as without it.
        Dim Falls As ChildSorts = PageOrdering.Parse(AspxPage.DefaultOf(Name), ChildSorts.ByFolder)
        Dim Word As String = Page.GetChildSort(Name, Falls).ToString()
        Group.AddChoice(Caption, Word, Choices.Select(Function(One) One.ToString()).ToList(),
            Function(Words As String) Changed(Function() Page.SetChildSort(Name,
                PageOrdering.Parse(Words, Falls))), False).Default = AspxPage.DefaultOf(Name)
    End Sub


    ''' <summary>
    ''' Applies a change to the page, taking the source apart first when it
    ''' was typed into; the problem when it is no longer a page.
    ''' </summary>
    Private Function Changed(Apply As Func(Of AspxPage),
                             Optional Retitles As Boolean = False) As String
        ' After the source has been typed into, the page object is behind the text. The source is
        ' taken apart again first, so the property change lands on what was typed and the typed
        ' text is not lost.
        If TypedIn Then
            TakeApart(Text_)
            ' When the typed source no longer parses, no property can be set. The reason is
            ' returned for the row to show.
            If Page Is Nothing Then Return _
                "The code no longer has the shape of a page, so its properties cannot be changed until it has."
        End If
        ' The changed page is sent back to the source view, so the source view and the page's
        ' fields show the same text.
        Page = Apply() : ResendSource() : MarkDirty()
        If Retitles Then RaiseTitleChanged()
        Return ""
    End Function


    ''' <summary>
    ''' A title typed: the page retitled, and renamed after it where it may be.
    ''' </summary>
    Private Function TitleTyped(Words As String) As String
        Dim Problem As String = Changed(Function() Page.SetString("Title", Words), Retitles:=True)
        If Problem <> "" Then Return Problem
        MirrorTitle() : RenameToTitle(Words) : Return ""
    End Function

    ''' <summary>
    ''' A page takes its file name from its title, unless it is a Default.aspx.
    ''' </summary>
    Protected Overrides Function KeepsNameFromTitle() As Boolean
        ' Default.aspx keeps its name, since the folder's page is found by it.
        Return Item IsNot Nothing AndAlso Not String.Equals(
            IO.Path.GetFileName(Item.FullName), "Default.aspx", StringComparison.OrdinalIgnoreCase)
    End Function


    ''' <summary>
    ''' A thumbnail name typed: kept in the page and shown as a picture.
    ''' </summary>
    Private Function ThumbnailTyped(Words As String) As String
        Dim Typed As String = If(Words, "").Trim().Replace("\"c, "/"c)
        ' The typed name is kept as typed, with slashes. The picture row shows "" when the name
        ' names no file.
        Dim Problem As String = Changed(Function() Page.SetString("ThumbnailPath", Typed))
        If Problem <> "" Then Return Problem
        If ThumbnailRow IsNot Nothing Then ThumbnailRow.Value = ThumbnailFile()
        Return ""
    End Function

    ' The page presented, then the selection told.
    Protected Overrides Async Function Present(NewItem As FileItem) As Task(Of Boolean)
        Dim Shown As Boolean = Await MyBase.Present(NewItem)
        If Shown Then RaiseSelectionChanged()
        Return Shown
    End Function


    ''' <summary>
    ''' Dropped or pasted files put on the page, each copied beside it where
    ''' needed; the problems told at the end.
    ''' </summary>
    Protected Overrides Async Function PlaceLoad(Load As Handover,
                                                 Screen As Point?,
                                                 AtDrop As Boolean) As Task
        If Page Is Nothing Then
            Await MyBase.PlaceLoad(Load, Screen, AtDrop)
            Return
        End If
        Dim Screen_ As Point? = Screen
        Dim Shrunk As Boolean = False
        Dim Complaints As New List(Of String)
        For Each Pic As Document_Base In Placeable(Load)
            Dim WebName As String
            Try
                ' A picture without a file is written as one; a file is brought in.
                WebName = If(Pic.IsButterfly, ImportedPicture(DirectCast(Pic, Document_Image)),
                             BroughtIn(Pic.Item.FullName, Complaints))
            Catch ex As Exception
                Complaints.Add(If(Pic.IsButterfly, "A picture", IO.Path.GetFileName(Pic.Item.FullName)) &
                    " could not be copied in beside the page: " & ex.Message)
                Continue For
            End Try
            If WebName = "" Then Continue For
            If Not Await Box.InsertMarkupAsync(MarkupFor(WebName), Screen_, Shrunk,
                                               AtDrop AndAlso Not Shrunk) Then Exit For
            ' Only the first file goes to the drop point. Later ones pass no point and Shrunk set,
            ' so AtDrop AndAlso Not Shrunk is False for them.
            Screen_ = Nothing : Shrunk = True
        Next
        ' Problems are gathered and told once at the end, rather than once per file.
        If Complaints.Count > 0 Then Tell(String.Join(vbCrLf, Complaints))
    End Function

    ''' <summary>
    ''' Puts the files named by Paths on the page; "" when all were placed, the
    ''' problem otherwise.
    ''' </summary>
    Public Async Function PlaceFiles(Paths As IEnumerable(Of String)) As Task(Of String)
        If Page Is Nothing Then Return "This file is not a page of the site."
        Dim Load As Handover = Handover.OfFiles(Paths, "", Nothing)
        Dim Pics As List(Of Document_Base) = Placeable(Load)
        ' When nothing is showable, the reason Accepts would give for a drop is returned.
        If Pics.Count = 0 Then Return Accepts(Load, Keys.None).WhyNot
        Await PlaceLoad(Load, Nothing, False)
        ' When some of the files could not be shown, the rest are still placed and a note is
        ' returned.
        Return If(Pics.Count < Load.Documents.Count,
                  "Only what the page can show was put on it.", "")
    End Function

    ''' <summary>
    ''' Puts the picture whose web name is Said on the page as a block.
    ''' </summary>
    Private Async Sub PlaceSaid(Said As String)
        Try
            Await Box.InsertMarkupAsync(BlockPicture(Said, Nothing, "", ""), Nothing, False, False)
        Catch ex As Exception
        End Try
    End Sub

    ' A paste holding pictures: each brought in beside the page, then the
    ' pictures placed or the markup pasted with their new names.
    Private Async Sub PasteWithPictures(Clip As HtmlClip, OnGround As Boolean,
                                        Wanted As List(Of PastedPictures.Found),
                                        Files As List(Of String), Bitmap As Boolean)
        Dim Why As New List(Of String)
        Try
            ' Picture files alone are placed like dropped files.
            If Files.Count > 0 AndAlso Wanted.Count = 0 Then
                Await PlaceLoad(Handover.OfFiles(Files, "", Nothing), Nothing, True)
                Return
            End If
            Dim Sought As New List(Of PastedPictures.Found)(Wanted)
            ' A bare bitmap gets the made-up src "clipboard:picture", which BringIn recognizes and
            ' takes from the clip's image.
            If Bitmap AndAlso Sought.Count = 0 Then Sought.Add(New PastedPictures.Found With {.Src = "clipboard:picture"})
            Dim Brought As New Dictionary(Of String, (String, String, String))
            ' Order keeps the clip's order of pictures, since the order in which a Dictionary
            ' gives back its entries is not a rule to rely on.
            Dim Order As New List(Of String)
            Using New Busy(True)
                For Each One As PastedPictures.Found In Sought
                    Dim Got As (String, String, String) = Await BringIn(One, Clip, Sought.Count = 1, Why)
                    If Got.Item1 <> "" Then
                        Brought(One.Src) = Got
                        Order.Add(One.Src)
                    End If
                Next
            End Using
            If Brought.Count > 0 Then
                ' A clip of pictures alone, pasted on the page, is placed as blocks. Mixed content
                ' is pasted as its own markup with the pictures' new names.
                If OnGround AndAlso (Bitmap OrElse PastedPictures.OnlyPictures(Clip.Html)) Then
                    Dim Placed_ As Boolean = False
                    For Each Src As String In Order
                        Dim Got As (String, String, String) = Brought(Src)
                        If Not Await Box.InsertMarkupAsync(BlockPicture(Got.Item1, Got.Item2, Got.Item3, ""),
                                                           Nothing, Placed_, Not Placed_) Then Exit For
                        Placed_ = True
                    Next
                Else
                    Await Box.PasteMarkupAsync(PastedPictures.Rewritten(Clip.Html, Brought), Clip.Text, OnGround)
                End If
            End If
        Catch ex As Exception
            Why.Add("The paste could not be finished: " & ex.Message)
        End Try
        If Why.Count > 0 Then Tell(String.Join(vbCrLf, Why), "Paste")
    End Sub

    ' One pasted picture brought in beside the page: its web name, alt text
    ' and title, or empty names when it could not be, told in Why.
    Private Async Function BringIn(One As PastedPictures.Found, Clip As HtmlClip, OnlyOne As Boolean,
                                   Why As List(Of String)) As Task(Of (String, String, String))
        Dim Missed As (String, String, String) = ("", "", "")
        Dim Local As String = ""
        Try
            ' An http src that the editor can trace to a local file is copied from that file, not
            ' fetched.
            If One.Src.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then Local = Box.PictureFile(One.Src)
        Catch ex As Exception
        End Try
        If Local <> "" AndAlso IO.File.Exists(Local) Then
            Dim Taken As String = Imported(Local)
            Return If(Taken = "", Missed, (Taken, If(One.Alt <> "", One.Alt,
                Text.RegularExpressions.Regex.Replace(IO.Path.GetFileNameWithoutExtension(Taken).Replace("_"c, " "c), "\s+", " ").Trim()),
                One.Title))
        End If
        Dim Fetched As (Byte(), String)
        If One.Src = "clipboard:picture" Then
            Fetched = (Clip.Image, "")
        Else
            Fetched = Await PastedPictures.BytesFor(One.Src, Clip, OnlyOne)
        End If
        If Fetched.Item2 <> "" Then
            Why.Add(Fetched.Item2)
            Return Missed
        End If
        Dim Made As (Byte(), String) = Prepared(Fetched.Item1,
            If(One.Src.Length > 60, One.Src.Substring(0, 57) & "...", One.Src), Why)
        If Made.Item1 Is Nothing Then Return Missed
        Dim Bytes As Byte() = Made.Item1
        Dim Ext As String = Made.Item2
        Dim Stem As String = PastedPictures.StemFor(One.Alt, One.Src)
        Dim Target As String = FreeWebName(PageFolder, Stem, Ext)
        IO.File.WriteAllBytes(Target, Bytes)
        Dim Alt As String = If(One.Alt <> "", One.Alt,
            Text.RegularExpressions.Regex.Replace(Stem.Replace("_"c, " "c), "\s+", " ").Trim())
        ' A description that cannot be written into the file is only told; the picture stays on
        ' the page.
        Dim Problem As String = PastedPictures.Described(Target, One.Alt, One.Title)
        If Problem <> "" Then
            Why.Add(IO.Path.GetFileName(Target) & " is on the page, but its description could not be kept in the file: " & Problem)
        End If
        Return (NamedFrom(Target), Alt, One.Title)
    End Function


    Private Sub OnAlignmentNotFloated(Side As String)
        Tell(NotFloatedWords, "Alignment")
    End Sub


End Class
