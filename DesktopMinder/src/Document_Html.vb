' Shows an HTML file in three modes. Read navigates the browser to the file, or shows it in a
' locked HtmlBox when ReadsInBox is set. Edit uses the HtmlBox with a style pullout beside it.
' Source hosts a separate editor page in the browser. Text_ holds the page text between modes.
' Harvest, SaveDocument and TitleTyped pull it back from whichever surface is showing. BoxHolds
' remembers which file and text the box was last filled with, so it is refilled only when that
' changes. The find menu is retargeted on every render, and the page title is read from and
' written into the title tag, which can also rename the file.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core

<Opens(FenreVel.FileKind.Web)>
Public Class Document_Html
    Inherits Document_Formatted

    ''' <summary>
    ''' Set only after Present has rendered successfully. DefaultMode, ApplyMode, Awaken and the
    ''' title code all wait on it.
    ''' </summary>
    Private Loaded As Boolean = False
    ''' <summary>
    ''' The mode most recently given to Render, after ModeShown has substituted it. FindKind and
    ''' BoxShowing read it.
    ''' </summary>
    Private Showing As DocumentMode = DocumentMode.View

    Protected Box As FenreVel.HtmlBox
    Private FindBar As MenuStrip
    ''' <summary>
    ''' The target is built through NewFindTarget each time it is needed, so it follows the mode
    ''' that is current at that moment.
    ''' </summary>
    Private ReadOnly Finding As New FindMenu(Function() NewFindTarget())

    Protected Slideout As FenreVel.SlideBox
    Private Designer As StylePanel

    Public Const SourceWidth As Integer = 80

    ''' <summary>
    ''' The HeldKey value when the box was last filled or read back. It starts as Nothing, so the
    ''' first ShowEditor always fills the box.
    ''' </summary>
    Private BoxHolds As String = Nothing

    ''' <summary>
    ''' True while RestoreStyles toggles the panel itself, so StylesToggled does not store that
    ''' toggle as the user's choice.
    ''' </summary>
    Protected Restoring As Boolean = False

    Private Const StylesIndex As Integer = 0

    ''' <summary>
    ''' Returns "code" in Source, "box" when the HtmlBox shows (Edit, or View with ReadsInBox), and
    ''' "page" otherwise. NewFindTarget, UpdateFind and Retarget all key on these strings.
    ''' </summary>
    Private Function FindKind() As String
        If Showing = DocumentMode.Source Then Return "code"
        Return If(BoxShowing, "box", "page")
    End Function

    Private Function NewFindTarget() As IFindTarget
        Select Case FindKind()
            Case "code" : Return New CodeFindTarget(Browser)
            Case "page" : Return New WebFindTarget(Browser)
            Case Else : Return New HtmlFindTarget(Box)
        End Select
    End Function

    ''' <summary>
    ''' Find keys are claimed here only when the browser shows the page for reading. In Source mode
    ''' they come from the editor page through FromPage instead.
    ''' </summary>
    Protected Overrides ReadOnly Property OwnsFindKeys() As Boolean
        Get
            Return FindKind() = "page"
        End Get
    End Property

    Friend Overrides Function FindKey(ByVal Pressed As Keys) As Boolean
        Return Finding.Handle(Pressed)
    End Function

    Protected Overrides Function KeyedMenu() As FindMenu
        Return Finding
    End Function

    ''' <summary>
    ''' A "find" message from the source editor becomes the key press the find menu already handles;
    ''' for example, payload "next" acts as F3. Unknown payloads are dropped. In any other mode, or
    ''' for other names, the message goes to the base class.
    ''' </summary>
    Protected Overrides Sub FromPage(ByVal Name As String, ByVal Payload As String)
        If Name = "find" AndAlso FindKind() = "code" Then
            Select Case Payload
                Case "find" : Finding.Handle(Keys.Control + Keys.F)
                Case "next" : Finding.Handle(Keys.F3)
                Case "previous" : Finding.Handle(Keys.Shift + Keys.F3)
                Case "replace" : Finding.Handle(Keys.Control + Keys.H)
            End Select
            Return
        End If
        MyBase.FromPage(Name, Payload)
    End Sub

    Public Overrides ReadOnly Property Toolbar() As Control
        Get
            Return FindBar
        End Get
    End Property

    Friend ReadOnly Property FindItems() As FindMenu
        Get
            Return Finding
        End Get
    End Property

    ''' <summary>
    ''' Does nothing until BuiltDisplay has made the box. Replace is offered in code, never on the
    ''' read page, and in the box only when it is not read-only; the quoted text is the reason given
    ''' when it is refused.
    ''' </summary>
    Private Sub UpdateFind()
        If Box Is Nothing Then Return
        Select Case FindKind()
            Case "code" : Finding.Allow(True, True, "", "")
            Case "page" : Finding.Allow(True, False, "", "This page can only be read. Switch to Edit to replace text.")
            Case Else : Finding.Allow(True, Not Box.ReadOnly, "", "This document can only be read. Open it for editing to replace text.")
        End Select
        Finding.Retarget(FindKind())
    End Sub

    ''' <summary>
    ''' Subclasses may point this at another file. PageFolder, SavedAt, ReadAddress and ImageBeside
    ''' all follow it.
    ''' </summary>
    Protected Overridable ReadOnly Property PageFile() As String
        Get
            Return Item.FullName
        End Get
    End Property

    Protected Overridable ReadOnly Property PageFolder() As String
        Get
            Return Path.GetDirectoryName(PageFile)
        End Get
    End Property

    Protected Overrides ReadOnly Property SavedAt() As String
        Get
            Return PageFile
        End Get
    End Property

    Protected Overridable ReadOnly Property WritesPaulsSource() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overridable ReadOnly Property HoldsTables() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overridable Function ReadPage(ByVal NewItem As FileItem) As String
        Return File.ReadAllText(NewItem.FullName)
    End Function

    Protected Overridable ReadOnly Property ReadAddress() As String
        Get
            Return FileAddress(PageFile)
        End Get
    End Property

    Protected Overridable Sub OnEditorShown()
    End Sub

    Protected Overridable ReadOnly Property ReadsInBox() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' SourceText and SourceEdited are the pair Source mode shows and gives back. By default both
    ''' go straight to Text_, but a subclass can show different text.
    ''' </summary>
    Protected Overridable Function SourceText() As String
        Return Text_
    End Function

    Protected Overridable Sub SourceEdited(ByVal Text As String)
        Text_ = Text
    End Sub

    ''' <summary>
    ''' A subclass may replace the requested mode here. Render stores the result in Showing, so
    ''' everything downstream uses it.
    ''' </summary>
    Protected Overridable Function ModeShown(ByVal Mode As DocumentMode) As DocumentMode
        Return Mode
    End Function

    ''' <summary>
    ''' True in Edit, and in View when the subclass reads in the box.
    ''' </summary>
    Private ReadOnly Property BoxShowing() As Boolean
        Get
            Return Showing = DocumentMode.Edit OrElse (Showing = DocumentMode.View AndAlso ReadsInBox)
        End Get
    End Property

    Protected Overridable ReadOnly Property CanvasWidth() As Integer
        Get
            Return 0
        End Get
    End Property

    Protected Overridable ReadOnly Property ConvertFolder() As String
        Get
            Return PageFolder
        End Get
    End Property

    Protected Overridable ReadOnly Property ImageSize() As Size
        Get
            Return New Size(1200, 0)
        End Get
    End Property

    Protected Overridable ReadOnly Property ImageSeeThrough() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' For C:\Site\about.html this gives C:\Site\about. FreeName then adds the extension.
    ''' </summary>
    Protected Overridable Function ImageBeside() As String
        Return Path.Combine(Path.GetDirectoryName(PageFile), Path.GetFileNameWithoutExtension(PageFile))
    End Function

    ''' <summary>
    ''' Checks files and folders alike. For "about" with ".png" it tries about.png, then about
    ''' (2).png, then about (3).png, and so on until a name is free.
    ''' </summary>
    Protected Shared Function FreeName(ByVal Without As String, ByVal Extension As String) As String
        Dim Candidate As String = Without & Extension
        Dim Number As Integer = 2
        Do While File.Exists(Candidate) OrElse Directory.Exists(Candidate)
            Candidate = Without & " (" & Number & ")" & Extension
            Number += 1
        Loop
        Return Candidate
    End Function

    Protected Overridable Function Photographed(ByVal Html As String) As String
        Return Html
    End Function

    ''' <summary>
    ''' Matches the first title element, with or without attributes and in any case. Group 1 is the
    ''' raw text up to the nearest closing tag.
    ''' </summary>
    Private Shared ReadOnly TitleTag As New Regex(
        "<title(?:\s[^>]*)?>([\s\S]*?)</title\s*>", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The tag name must be followed by whitespace or "&gt;", so "&lt;header&gt;" does not match.
    ''' </summary>
    Private Shared ReadOnly HeadTag As New Regex(
        "<head(?:\s[^>]*)?>", RegexOptions.IgnoreCase)
    Private Shared ReadOnly HtmlTag As New Regex(
        "<html(?:\s[^>]*)?>", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Runs once for the type, before the first instance or shared member is used. Every HtmlBox
    ''' then takes the shared environment from Document_Formatted.
    ''' </summary>
    Shared Sub New()
        FenreVel.HtmlBox.EnvironmentSource =
            Function() Document_Formatted.SharedEnvironment()
    End Sub

    ''' <summary>
    ''' A new page is created as an empty file, written as UTF-8 without a byte order mark.
    ''' </summary>
    Public Overrides Function Blank() As NewFile
        Return New NewFile("Full", ".html",
            Sub(FullPath As String) File.WriteAllText(FullPath, "", New UTF8Encoding(False)),
            "Text", 2, "Page")
    End Function

    Public Overrides ReadOnly Property SupportedModes() As DocumentMode()
        Get
            Return {DocumentMode.View, DocumentMode.Edit, DocumentMode.Source}
        End Get
    End Property

    Public Overrides Function VerbCaption(ByVal Mode As DocumentMode) As String
        If Mode = DocumentMode.View Then Return "Read"
        Return MyBase.VerbCaption(Mode)
    End Function

    ''' <summary>
    ''' A loaded file whose text is empty or only whitespace opens in Edit. Anything else, or
    ''' anything not yet loaded, opens in View.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultMode() As DocumentMode
        Get
            If Loaded AndAlso Item IsNot Nothing AndAlso Text_.Trim() = "" Then Return DocumentMode.Edit
            Return DocumentMode.View
        End Get
    End Property

    ''' <summary>
    ''' Forwards a shortcut pressed inside the box to its Frame form. BeginInvoke queues the call,
    ''' so it runs after the box's own handler returns. Failures are ignored.
    ''' </summary>
    Private Sub OnShortcut(ByVal Shortcut As Keys)
        Try
            Dim ToRun As Frame = TryCast(Box.FindForm(), Frame)
            If ToRun Is Nothing Then Return
            Box.BeginInvoke(New Action(Sub() ToRun.Pressed(Shortcut)))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The box starts hidden and is shown only by ShowEditor and Awaken. UpdateFind runs at the
    ''' end, after Box exists, so its first call does not return early.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Control
        Dim Shown As Control = MyBase.BuiltDisplay()
        Box = New FenreVel.HtmlBox With {.Dock = DockStyle.Fill, .Visible = False,
                                         .LookScope = FenreVel.HtmlScope.Style}
        AddHandler Box.Changed, Sub() MarkDirty()
        AddHandler Box.LinkActivated, AddressOf OnLinkActivated
        AddHandler Box.PictureRefused, AddressOf OnPictureRefused
        AddHandler Box.FilesDropped, AddressOf OnFilesDropped
        AddHandler Box.PicturePasted, AddressOf OnPicturePasted
        If Not HoldsTables Then Box.Tables = False
        ' When this overridable flag is on, the box writes entities and gets SourceWidth.
        If WritesPaulsSource Then
            Box.WritesEntities = True
            Box.SourceWidth = SourceWidth
        End If
        AddHandler Box.ShortcutPressed, AddressOf OnShortcut

        ' Adds one context entry per text conversion under "Convert to". Each entry needs a
        ' selection and converts it through ConvertFromBox.
        For Each One In TextConversions.All()
            Box.AddContextEntry(New FenreVel.HtmlContextEntry(One.Caption,
                Sub() ConvertFromBox(One), Nothing) With {.Group = "Convert to", .NeedsSelection = True})
        Next
        Shown.Controls.Add(Box)

        ' CanvasWidth is passed as a function, so the panel reads the current overridable value
        ' whenever it asks.
        Designer = New StylePanel With {.Dock = DockStyle.Fill, .CanvasWidth = Function() CanvasWidth}
        Slideout = StylePanel.Pullout(Designer)
        AddHandler Slideout.SelectionChanged, AddressOf StylesToggled
        ' The designer is attached to the box before the box's palette delegates point at it.
        Designer.Attach(Box)
        Box.ColorPalette = AddressOf Designer.PaletteGrid
        Box.ColorPaletteCss = AddressOf Designer.PaletteCss
        Shown.Controls.Add(Slideout)

        FindBar = FindMenu.NewBar()
        FindBar.Items.Add(Finding.Menu)
        UpdateFind()
        ' Read-only changes re-run UpdateFind, so replace follows the box's state.
        AddHandler Box.ReadOnlyChanged, Sub() UpdateFind()
        Return Shown
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then Finding.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Joins the path and the text with a NUL character; with no item, the path part is empty. A
    ''' rename or any change to the text gives a different key, for example "C:\a.html" &amp;
    ''' ChrW(0) &amp; "&lt;p&gt;x&lt;/p&gt;".
    ''' </summary>
    Private Function HeldKey() As String
        Return If(Item Is Nothing, "", Item.FullName) & ChrW(0) & Text_
    End Function

    Protected ReadOnly Property SourceShowing() As Boolean
        Get
            Return Showing = DocumentMode.Source
        End Get
    End Property

    ''' <summary>
    ''' Pushes SourceText back into the source editor, but only while Source mode is showing.
    ''' </summary>
    Protected Sub ResendSource()
        If Showing = DocumentMode.Source Then Run("window.setContent(" & Quoted(SourceText()) & ", 'html');")
    End Sub

    Protected Overridable Sub FrameBox()
    End Sub

    ''' <summary>
    ''' Called by ShowEditor every time the editor is shown, so the panel follows the current page
    ''' folder.
    ''' </summary>
    Friend Overridable Sub ConfigureDesigner(ByVal Panel As StylePanel)
        Panel.Site = Websites.SiteOf(PageFolder)
        Panel.PaletteVariables = False
    End Sub

    Protected Overridable ReadOnly Property ServedFolder() As String
        Get
            Return PageFolder
        End Get
    End Property

    ''' <summary>
    ''' By default the pullout is hidden when locked for reading and shown when editing.
    ''' </summary>
    Protected Overridable Sub PulloutShown(ByVal Locked As Boolean)
        Slideout.Visible = Not Locked
    End Sub

    Protected Overridable Function PulloutInRead() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Toggles the styles panel only when its open state differs from the state remembered for this
    ''' view. Restoring keeps StylesToggled from recording the change.
    ''' </summary>
    Private Sub RestoreStyles()
        If Slideout Is Nothing OrElse Face Is Nothing Then Return
        If StylesMemory.Opened(Desktop_General.ViewOf(Face)) <> Slideout.OpenIndices.Contains(StylesIndex) _
        Then
            Restoring = True
            Try
                Slideout.ToggleOpen(StylesIndex)
            Finally
                Restoring = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Records only real user toggles. It skips the change while restoring, when there is no Face,
    ''' or when the first panel is not on the strip.
    ''' </summary>
    Private Sub StylesToggled(ByVal sender As Object, ByVal e As EventArgs)
        If Restoring OrElse Face Is Nothing _
        OrElse (Slideout.Panels.Count > 0 AndAlso Not Slideout.Panels(0).OnStrip) Then Return
        StylesMemory.Remember(Desktop_General.ViewOf(Face), Slideout.OpenIndices.Contains(StylesIndex))
    End Sub

    ''' <summary>
    ''' Prepares for a browser-drawn mode: hides the box, hides or locks the pullout depending on
    ''' PulloutInRead, and shows the browser.
    ''' </summary>
    Private Sub Away()
        If Box IsNot Nothing Then Box.Visible = False
        If Slideout IsNot Nothing Then
            If PulloutInRead() Then
                PulloutShown(True)
            Else
                Slideout.Visible = False
            End If
        End If
        If Browser IsNot Nothing Then Browser.Visible = True
    End Sub

    ''' <summary>
    ''' JSON serialization gives a quoted, escaped string literal that can be spliced into the
    ''' scripts passed to Run. Nothing becomes an empty literal; for example, He said "hi" becomes
    ''' "He said \"hi\"".
    ''' </summary>
    Private Shared Function Quoted(ByVal Value As String) As String
        Return System.Text.Json.JsonSerializer.Serialize(If(Value, ""))
    End Function

    ''' <summary>
    ''' In Edit with the box visible, a point over the page yields a Thing_Spot carrying the screen
    ''' point. Lit later uses it to draw the drop mark.
    ''' </summary>
    Public Overrides Function ThingAt(ByVal At As Point) As Thing_Base
        If Showing = DocumentMode.Edit AndAlso Box IsNot Nothing AndAlso Box.Visible _
        AndAlso Face IsNot Nothing Then
            Dim Screen As Point = Face.PointToScreen(At)
            If Box.PageContains(Screen) Then Return New Thing_Spot(Me, Screen)
        End If
        Return MyBase.ThingAt(At)
    End Function

    ''' <summary>
    ''' Always refuses a drop on the document as a whole. Outside Edit it asks the user to switch;
    ''' in Edit it points them to the page, where ThingAt returns a spot.
    ''' </summary>
    Public Overrides Function Takes(ByVal Load As Handover, ByVal Held As Keys) As Landing
        If Not Showing = DocumentMode.Edit Then Return Landing.No("Switch to Edit to put a picture on the page")
        Return Landing.No("Drop the picture on the page itself")
    End Function

    Protected Friend Overridable Function Accepts(ByVal Load As Handover, ByVal Held As Keys) As Landing
        Return PagePicture.Would(Load, Held)
    End Function

    ''' <summary>
    ''' Only image documents count, and a missing load gives an empty list.
    ''' </summary>
    Protected Overridable Function Placeable(ByVal Load As Handover) As List(Of Document_Base)
        Dim Pictures As New List(Of Document_Base)
        If Load Is Nothing Then Return Pictures
        For Each One As Document_Base In Load.Documents.OfType(Of Document_Image)()
            Pictures.Add(One)
        Next
        Return Pictures
    End Function

    Public Overrides Sub Lit(ByVal Thing As Thing_Base)
        If Box Is Nothing Then Return
        Dim Spot As Thing_Spot = TryCast(Thing, Thing_Spot)
        If Spot IsNot Nothing Then
            Box.ShowDropMark(Spot.Screen)
        Else
            Box.HideDropMark()
        End If
    End Sub

    ''' <summary>
    ''' There are three cases. With no pictures, TakeDropped gets a chance and refusal shows the
    ''' reason from Accepts. For example, dropping two PNGs and a text file gives 2 &lt; 3, so the
    ''' pictures are placed and a note follows. If every item is a picture, they are placed
    ''' silently.
    ''' </summary>
    Private Sub OnFilesDropped(ByVal Paths As IReadOnlyList(Of String))
        Dim Load As Handover = Handover.OfFiles(Paths, "", Nothing)
        Dim Pictures As Integer = Placeable(Load).Count
        If Pictures = 0 Then
            If Not TakeDropped(Load) Then OnPictureRefused(Accepts(Load, Keys.None).WhyNot)
        ElseIf Pictures < Load.Documents.Count Then
            PutPictures(Load, Nothing, True)
            OnPictureRefused("Only what the page can show was put on it.")
        Else
            PutPictures(Load, Nothing, True)
        End If
    End Sub

    ''' <summary>
    ''' Pastes are forwarded to the overridable PastedPicture, which does nothing by default.
    ''' </summary>
    Private Sub OnPicturePasted(ByVal Bytes As Byte(), ByVal Mime As String)
        PastedPicture(Bytes, Mime)
    End Sub

    Protected Overridable Sub PastedPicture(ByVal Bytes As Byte(), ByVal Mime As String)
    End Sub

    Protected Overridable Function TakeDropped(ByVal Load As Handover) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The message box is owned by Face's form when there is one. Any failure to show it is
    ''' ignored.
    ''' </summary>
    Private Sub OnPictureRefused(ByVal Why As String)
        Try
            MessageBox.Show(Face?.FindForm(), Why, "Picture",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" for empty input or when no title element is found.
    ''' </summary>
    Public Shared Function TitleIn(ByVal Html As String) As String
        If String.IsNullOrEmpty(Html) Then Return ""
        Dim Match As Match = TitleTag.Match(Html)
        If Not Match.Success Then Return ""
        ' Entities are decoded and whitespace is collapsed. For example, "<title> A &amp;"
        ' followed by a newline and " B </title>" gives "A & B".
        Return Regex.Replace(Net.WebUtility.HtmlDecode(Match.Groups(1).Value), "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' The title is trimmed and entity-encoded first. An existing title is replaced, or removed
    ''' when the new one is blank. Otherwise the title goes after &lt;head&gt;, or into a new head
    ''' after &lt;html&gt;, or into a head placed before everything. For example,
    ''' "&lt;html&gt;&lt;body&gt;" with "Home" gives "&lt;html&gt;", a newline, then a head holding
    ''' &lt;title&gt;Home&lt;/title&gt;, then "&lt;body&gt;".
    ''' </summary>
    Public Shared Function WithTitle(ByVal Html As String, ByVal Title As String) As String
        Dim Text As String = If(Html, "")
        Dim Words As String = (If(Title, "")).Trim()
        Dim Tag As String = "<title>" & HtmlEntities.Text(Words) & "</title>"
        Dim Match As Match = TitleTag.Match(Text)
        If Match.Success Then
            If Words = "" Then Return Text.Remove(Match.Index, Match.Length)
            Return Text.Substring(0, Match.Index) & Tag &
                Text.Substring(Match.Index + Match.Length)
        End If
        If Words = "" Then Return Text
        Dim Head As Match = HeadTag.Match(Text)
        If Head.Success Then Return Text.Insert(Head.Index + Head.Length, vbLf & Tag)
        Dim Root As Match = HtmlTag.Match(Text)
        If Root.Success Then Return Text.Insert(Root.Index + Root.Length, vbLf & "<head>" & vbLf & Tag & vbLf & "</head>")
        Return "<head>" & vbLf & Tag & vbLf & "</head>" & vbLf & Text
    End Function

    ''' <summary>
    ''' Only plain files, not folders or shell items, whose kind is Web take their title from the
    ''' page head.
    ''' </summary>
    Private Function TitledByHead(ByVal Subject As FileItem) As Boolean
        If Subject Is Nothing OrElse Subject.IsFolder OrElse Subject.IsShellItem Then Return False
        Return FenreVel.FileKinds.KindOf(Subject.FullName, False) = FenreVel.FileKind.Web
    End Function

    ''' <summary>
    ''' For the loaded item the title comes from Text_, so unsaved edits count. When this document
    ''' has no item, the file's opening text is read from disk. A blank title, any other case, or
    ''' any exception falls back to the base title.
    ''' </summary>
    Public Overrides Function TitleOf(ByVal Subject As FileItem) As String
        Try
            If TitledByHead(Subject) Then
                Dim Words As String = ""
                If Item IsNot Nothing AndAlso Loaded AndAlso String.Equals(Subject.FullName,
                Item.FullName, StringComparison.OrdinalIgnoreCase) Then
                    Words = TitleIn(Text_)
                ElseIf Item Is Nothing AndAlso File.Exists(Subject.FullName) Then
                    Words = TitleIn(HeadOf(Subject.FullName))
                End If
                If Words <> "" Then Return Words
            End If
        Catch ex As Exception
        End Try
        Return MyBase.TitleOf(Subject)
    End Function

    ''' <summary>
    ''' Reads at most 32768 characters, since Buffer(32767) has that many elements. It uses UTF-8
    ''' unless a byte order mark says otherwise, so a title further in is not found.
    ''' </summary>
    Private Shared Function HeadOf(ByVal FullPath As String) As String
        Using Reader As New StreamReader(FullPath, Encoding.UTF8, True)
            Dim Buffer(32767) As Char
            Dim Read As Integer = Reader.Read(Buffer, 0, Buffer.Length)
            Return New String(Buffer, 0, Math.Max(0, Read))
        End Using
    End Function

    ''' <summary>
    ''' Builds a sheet only for a loaded web page, titled from the page head with the editable Page
    ''' group.
    ''' </summary>
    Public Overrides Function OwnSubject() As PropertySheet
        If Item Is Nothing OrElse Not Loaded OrElse Not TitledByHead(Item) Then Return MyBase.OwnSubject()
        Dim Sheet As New PropertySheet With {.Title = TitleOf(Item), .Subtitle = "Web page",
                                             .FileFactsFollow = True}
        PageGroup(Sheet)
        Return Sheet
    End Function

    ''' <summary>
    ''' Acts for a single web file only. The loaded item gets the editable title; with no item
    ''' loaded, a read-only title is read from the file head; other files get nothing more here.
    ''' </summary>
    Public Overrides Sub Describing(ByVal Sheet As PropertySheet, ByVal Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse Not TitledByHead(Items(0)) Then Return
        Try
            If Item IsNot Nothing AndAlso Loaded AndAlso String.Equals(Items(0).FullName,
            Item.FullName, StringComparison.OrdinalIgnoreCase) Then
                PageGroup(Sheet)
                Sheet.Lead("Page")
            ElseIf Item Is Nothing Then
                Dim Words As String = TitleIn(HeadOf(Items(0).FullName))
                If Words = "" Then Return
                Dim Group As PropertyGroup = Sheet.GroupNamed("Page")
                Group.StartsOpen = True
                Group.Add("Title", Words)
                Sheet.Lead("Page")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' TitleTyped is the edit callback. An empty reply means success, and any other reply is the
    ''' error shown.
    ''' </summary>
    Private Sub PageGroup(ByVal Sheet As PropertySheet)
        Dim Group As PropertyGroup = Sheet.GroupNamed("Page")
        Group.StartsOpen = True
        Group.AddText("Title", TitleIn(Text_), AddressOf TitleTyped, True)
    End Sub

    ''' <summary>
    ''' Source edits are pulled first, so rewriting Text_ does not lose them. Live is taken before
    ''' the change, so a box that matched the old text is updated in place and its key refreshed
    ''' rather than refilled later. The new text is then sent back to the source editor, marked
    ''' dirty, and the file renamed.
    ''' </summary>
    Private Function TitleTyped(ByVal Words As String) As String
        Try
            If Showing = DocumentMode.Source Then
                Dim Pulled As String = PulledSource()
                If Pulled <> "" Then SourceEdited(Pulled)
            End If
            Dim Live As Boolean = BoxHolds = HeldKey()
            Text_ = WithTitle(Text_, Words)
            If Live Then
                BoxHolds = HeldKey()
                Box.SetTitleAsync((If(Words, "")).Trim())
            End If
            If Showing = DocumentMode.Source Then Run("window.setContent(" & Quoted(SourceText()) & ", 'html');")
            MarkDirty()
            RenameToTitle(Words)
            RaiseTitleChanged()
            Return ""
        Catch ex As Exception
            Return "The title could not be changed: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Skipped for no item, butterflies, folders, subclasses that opt out, or an empty safe name.
    ''' For "Index.html" with safe name "About", the target is About.html, or About_2.html if taken.
    ''' Live is captured before the rename because HeldKey includes the path.
    ''' </summary>
    Protected Function RenameToTitle(ByVal Title As String) As Boolean
        If Item Is Nothing OrElse IsButterfly OrElse Item.IsFolder _
        OrElse Not KeepsNameFromTitle() Then Return False
        Dim Safe As String = Websites.WebSafe(Title)
        If Safe = "" Then Return False
        Dim Old As String = Item.FullName
        Dim Extension As String = Path.GetExtension(Old)
        If String.Equals(Safe & Extension, Path.GetFileName(Old), StringComparison.Ordinal) Then Return False
        Dim NewPath As String = FreeWebName(Path.GetDirectoryName(Old), Safe, Extension)
        If String.Equals(NewPath, Old, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim Live As Boolean = BoxHolds = HeldKey()
        If Not ItemMenu.Renamed(Old, Path.GetFileName(NewPath), Nothing, Nothing) Then Return False
        If Not String.Equals(Item.FullName, NewPath, StringComparison.OrdinalIgnoreCase) Then
            ' The item is moved only if the renamed file is actually found at the new path.
            If File.Exists(NewPath) Then Item.Relocate(NewPath)
        End If
        If Live Then BoxHolds = HeldKey()
        Return True
    End Function

    ''' <summary>
    ''' Numbers clashes with an underscore, for example About_2.html then About_3.html. FreeName
    ''' uses " (2)" instead.
    ''' </summary>
    Protected Shared Function FreeWebName(ByVal Folder As String, ByVal Safe As String,
    ByVal Extension As String) As String
        Dim Candidate As String = Path.Combine(Folder, Safe & Extension)
        Dim Number As Integer = 2
        Do While File.Exists(Candidate) OrElse Directory.Exists(Candidate)
            Candidate = Path.Combine(Folder, Safe & "_" & Number & Extension)
            Number += 1
        Loop
        Return Candidate
    End Function

    Protected Overridable Function KeepsNameFromTitle() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' In box modes it waits up to one second while the box is stale, then reads its HTML; in
    ''' Source it pulls the editor text. Either way, Text_ is current before the base save runs.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean
        If BoxShowing AndAlso Box IsNot Nothing AndAlso Box.Modified Then
            Dim Stop_Waiting As DateTime = DateTime.UtcNow.AddSeconds(1)
            Do While Box.Stale AndAlso DateTime.UtcNow < Stop_Waiting
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            Loop
            Text_ = Box.Html
            BoxHolds = HeldKey()
        ElseIf Showing = DocumentMode.Source Then
            Dim Pulled As String = PulledSource()
            If Pulled <> "" Then
                SourceEdited(Pulled)
                RaiseTitleChanged()
            End If
        End If
        Return MyBase.SaveDocument()
    End Function

    Private Function PulledSource() As String
        ' Messages are pumped for up to one second while the source editor hands back its
        ' content. An empty result means nothing arrived in time.
        Dim Pulling As Task(Of String) = Collect("window.getContent()")
        Dim Stop_Waiting As DateTime = DateTime.UtcNow.AddSeconds(1)
        Do While Not Pulling.IsCompleted AndAlso DateTime.UtcNow < Stop_Waiting
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        ' A faulted, cancelled or still-running pull also yields an empty string.
        If Pulling.Status <> TaskStatus.RanToCompletion Then Return ""
        Return Pulling.Result
    End Function

    ''' <summary>
    ''' Hides the box while quiet. Awaken shows it again only in a box mode after loading, and hides
    ''' the browser so only one surface is visible.
    ''' </summary>
    Public Overrides Sub Quieten()
        MyBase.Quieten()
        Finding.Quiet()
        Try
            If Box IsNot Nothing Then Box.Visible = False
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Awaken()
        MyBase.Awaken()
        Finding.Awake()
        Try
            If BoxShowing AndAlso Box IsNot Nothing AndAlso Loaded Then
                Browser.Visible = False
                Box.Visible = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fragment-only links are ignored, and web and mail links open in the shell. Any other link
    ''' has its fragment dropped, is unescaped and is resolved against PageFolder; for example,
    ''' "my%20dir/b.html#top" becomes PageFolder\my dir\b.html. It is opened only if that file
    ''' exists.
    ''' </summary>
    Private Sub OnLinkActivated(ByVal Address As String)
        If String.IsNullOrWhiteSpace(Address) OrElse Address.StartsWith("#") Then Return
        Try
            If Address.StartsWith("http:", StringComparison.OrdinalIgnoreCase) _
            OrElse Address.StartsWith("https:", StringComparison.OrdinalIgnoreCase) _
            OrElse Address.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase) Then
                Process.Start(New ProcessStartInfo(Address) With {.UseShellExecute = True})
                Return
            End If
            If Item Is Nothing Then Return
            Dim Relative As String = Uri.UnescapeDataString(Address.Split("#"c)(0))
            Dim Target As String = Path.GetFullPath(Path.Combine(PageFolder, Relative))
            If File.Exists(Target) Then RaiseNavigated(Target)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function ConvertsFile() As FileConversions.Entry
        Return TextConversion.EntryFor(TextForm.Page)
    End Function

    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        TextConversion.Add_To(Declared, Nothing)
    End Sub

    ''' <summary>
    ''' Copy and Select All run execCommand in the browser page. The selection is captured when the
    ''' menu is built, not when an entry is clicked.
    ''' </summary>
    Public Overrides Function BuildContextMenu(ByVal Paths As IList(Of String)) As ContextMenuStrip
        Dim Menu As ContextMenuStrip = MyBase.BuildContextMenu(Paths)
        If Menu.Items.Count > 0 Then Menu.Items.Add(New ToolStripSeparator())
        AddVerb(Menu, "Copy", "copy")
        AddVerb(Menu, "Select All", "selectAll")
        Menu.Items.Add(New ToolStripSeparator())

        Dim Convert As New ToolStripMenuItem("Convert to")
        Dim ToImage As New ToolStripMenuItem("Image (.png)")
        AddHandler ToImage.Click, Async Sub() Await ConvertToImage()
        Convert.DropDownItems.Add(ToImage)
        Dim Selection As String = SelectedWords
        If TextConversions.All().Count > 0 Then Convert.DropDownItems.Add(New ToolStripSeparator())
        TextConversions.AddTo(Convert, Function() Selection,
                              Function() If(Item Is Nothing, "", ConvertFolder), Function() Face)
        Menu.Items.Add(Convert)
        Return Menu
    End Function

    Private Sub AddVerb(ByVal Menu As ContextMenuStrip, ByVal Caption As String,
                        ByVal Command As String)
        Dim Owner As Document_Html = Me
        Dim Verb As ToolStripMenuItem = New ToolStripMenuItem(Caption)
        AddHandler Verb.Click, Async Sub() Await Owner.Run("document.execCommand(" &
                                   Document_Html.Quoted(Command) & ", false, null);")
        Menu.Items.Add(Verb)
    End Sub

    ''' <summary>
    ''' An entry of Nothing converts the page to an image instead. Errors are caught here, since an
    ''' Async Sub cannot pass them to a caller.
    ''' </summary>
    Private Async Sub ConvertFromBox(ByVal One As TextConversions.Entry)
        Try
            If One Is Nothing Then
                Await ConvertToImage()
                Return
            End If
            Dim Picked As String = Await Box.GetSelectedTextAsync()
            TextConversions.Convert(One, Picked, If(Item Is Nothing, "", ConvertFolder), Box)
        Catch ex As Exception
            Complain("The selection could not be converted: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Harvests first, so the returned text includes edits not yet taken from the box or source
    ''' editor.
    ''' </summary>
    Protected Async Function CurrentPage() As Task(Of String)
        Await Harvest()
        Return Text_
    End Function

    ''' <summary>
    ''' Renders the page as PageShot sees it and writes a PNG beside the page under a free name. It
    ''' returns that path, or "" after complaining.
    ''' </summary>
    Public Async Function ConvertToImage() As Task(Of String)
        Try
            Dim Html As String = Photographed(Await CurrentPage())
            Dim Wanted As Size = ImageSize
            Dim Picture As Byte() = Await PageShot.RenderAsync(
                PageFolder, Html, Wanted.Width, Wanted.Height, ImageSeeThrough)
            If Picture Is Nothing Then
                Complain(PageShot.LastWhy)
                Return ""
            End If
            Dim Beside As String = FreeName(ImageBeside(), ".png")
            File.WriteAllBytes(Beside, Picture)
            Return Beside
        Catch ex As Exception
            Complain("The page could not be made a picture: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A new file is always rendered in View first, whatever DefaultMode says. It is marked clean
    ''' and loaded only when that render succeeds.
    ''' </summary>
    Protected Overrides Async Function Present(ByVal NewItem As FileItem) As Task(Of Boolean)
        Text_ = ReadPage(NewItem)
        If Not Await Render(DocumentMode.View) Then
            Complain("Could not render " & NewItem.Title & ".")
            Return False
        End If
        MarkClean()
        Loaded = True
        Return True
    End Function

    ''' <summary>
    ''' Edits are harvested only for a loaded document that is actually changing mode.
    ''' </summary>
    Public Overrides Async Sub ApplyMode(ByVal Mode As DocumentMode)
        If Loaded AndAlso Mode <> Showing Then Await Harvest()
        Await Render(Mode)
    End Sub

    ''' <summary>
    ''' The awaiting counterpart of the pulls in SaveDocument. The box is read only when Modified,
    ''' and empty results never replace Text_.
    ''' </summary>
    Private Async Function Harvest() As Task
        If BoxShowing AndAlso Box IsNot Nothing AndAlso Box.Modified Then
            Dim Pulled As String = Await Box.GetHtmlAsync()
            If Pulled <> "" Then
                Text_ = Pulled
                BoxHolds = HeldKey()
            End If
        ElseIf Showing = DocumentMode.Source Then
            Dim Pulled As String = Await Collect("window.getContent()")
            If Pulled <> "" Then
                SourceEdited(Pulled)
                RaiseTitleChanged()
            End If
        End If
    End Function

    ''' <summary>
    ''' Showing is set before rendering, so FindKind already reports the new mode. The Finally block
    ''' retargets find again even when the render fails or throws.
    ''' </summary>
    Private Async Function Render(ByVal Mode As DocumentMode) As Task(Of Boolean)
        Mode = ModeShown(Mode)
        Showing = Mode
        UpdateFind()
        Try
            Return Await Rendered(Mode)
        Finally
            UpdateFind()
        End Try
    End Function

    Private Async Function Rendered(ByVal Mode As DocumentMode) As Task(Of Boolean)
        ' With no engine to draw it the page is shown nowhere: the mode is taken and the text kept.
        If Not Ready Then Return True
        If Mode = DocumentMode.Source Then Return Await ShowSource()
        If Mode = DocumentMode.Edit Then Return Await ShowEditor(False)
        If ReadsInBox Then Return Await ShowEditor(True)
        Return Await ShowPage()
    End Function

    ''' <summary>
    ''' After navigation, a dirty document is overwritten with Text_ so unsaved edits appear. The
    ''' margin style is inserted first in the head, so the page's own rules of equal weight override
    ''' it.
    ''' </summary>
    Private Async Function ShowPage() As Task(Of Boolean)
        If Item Is Nothing Then Return False
        Away()
        If Not Await VisitAndWait(ReadAddress) Then Return False
        If IsDirty Then Await Run("document.open(); document.write(" & Quoted(Text_) & "); document.close();")
        Await Run("document.designMode = 'off';")
        Await Run("(function(){var s=document.createElement('style');s.textContent='body{margin:10px}';document.head.insertBefore(s,document.head.firstChild);})();")
        Return True
    End Function

    ''' <summary>
    ''' Checks that the editor page exists in WebFolder before navigating to it, then hands it
    ''' SourceText.
    ''' </summary>
    Private Async Function ShowSource() As Task(Of Boolean)
        If Not File.Exists(Path.Combine(WebFolder, "editor.html")) Then
            Complain("The source editor is missing from " & WebFolder & ".")
            Return False
        End If
        Away()
        If Not Await VisitAndWait("https://app.norbenia/editor.html") Then Return False
        Await Run("window.setContent(" & Quoted(SourceText()) & ", 'html');")
        Return True
    End Function

    ''' <summary>
    ''' Locked means reading in the box. The box is refilled only when BoxHolds differs from
    ''' HeldKey, so returning to Edit without changes reuses the content already in it. FrameBox
    ''' runs just before a refill.
    ''' </summary>
    Private Async Function ShowEditor(ByVal Locked As Boolean) As Task(Of Boolean)
        If Item Is Nothing OrElse Box Is Nothing Then Return False

        Browser.Visible = False
        Box.Visible = True

        PulloutShown(Locked)
        If Not Locked Then RestoreStyles()

        Box.ReadOnly = Locked

        Box.BaseFolder = ServedFolder
        Box.DocumentFolder = PageFolder
        Try
            Await Box.WhenReady()
        Catch ex As Exception
            Complain("The editor could not start: " & ex.Message)
            Return False
        End Try
        If BoxHolds <> HeldKey() Then
            FrameBox()
            Box.Html = Text_
            BoxHolds = HeldKey()
        End If
        ConfigureDesigner(Designer)
        Designer.Refresh_()
        OnEditorShown()
        If Not Locked Then Box.FocusEditor()
        Return True
    End Function

    ''' <summary>
    ''' Clears any drop mark first. Failures are reported through the picture message rather than
    ''' thrown.
    ''' </summary>
    Friend Async Sub PutPictures(ByVal Load As Handover, ByVal Screen As Point?,
Optional ByVal AtDrop As Boolean = False)
        If Box Is Nothing Then Return
        Try
            Box.HideDropMark()
            Await PlaceLoad(Load, Screen, AtDrop)
        Catch ex As Exception
            OnPictureRefused("The picture could not be put on the page: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first picture goes at the given point and may use AtDrop. Later ones pass no point
    ''' and Following as True. Insertion stops at the first failure, and unreadable items are listed
    ''' together afterwards.
    ''' </summary>
    Protected Overridable Async Function PlaceLoad(ByVal Load As Handover, ByVal Screen As Point?,
ByVal AtDrop As Boolean) As Task
        Dim Failed As New List(Of String)
        Dim Drawings As List(Of PagePicture) = PagePicture.From(Load, Failed)
        Dim At As Point? = Screen
        Dim Following As Boolean = False
        For Each One As PagePicture In Drawings
            If Not Await Box.InsertPictureAsync(One.Bytes, One.Mime, At, One.Alt, Following, AtDrop AndAlso Not Following) Then Exit For
            At = Nothing
            Following = True
        Next
        If Failed.Count > 0 Then OnPictureRefused(String.Join(vbCrLf, Failed))
    End Function

End Class
