' Turns formatting and editing requests on this control into script calls on the page's hb object,
' each sent through Send. Property setters store the value in a field and, for settings the page
' needs, send the matching hb call. Strings go through Quoted, booleans through Flag and numbers
' use invariant culture, so the script text does not change with the user's locale. Assigning Html
' or Text resets Modified. The highlight palette, the drop mark and the context entries keep state
' here that mirrors what was last sent to the page.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.Json

Partial Public Class HtmlBox

    Inherits UserControl

    '<summary> Completes when the embedded page declares itself ready to receive commands.</summary>

    ' The point the drop mark was last shown at, so moving the mouse
    ' within the same point does not resend; empty shows no mark.

    Private _FileRoots As (Document As String, Site As String)

    ' True writes HTML entities; False leaves characters bare.

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property WritesEntities As Boolean
        Get
            Return _WritesEntities
        End Get
        Set(value As Boolean)
            _WritesEntities = value
            ' Both writing settings travel in one call, so changing either one also resends the
            ' current value of the other.
            Send("hb.writing(" & Flag(_WritesEntities) & "," & _SourceWidth & ");")
        End Set
    End Property

    ' Indent the HTML source writes to this many spaces; values below
    ' zero are taken as zero.

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SourceWidth As Integer
        Get
            Return _SourceWidth
        End Get
        Set(value As Integer)
            ' A negative width such as -4 is stored and sent as 0.
            _SourceWidth = Math.Max(0, value)
            Send("hb.writing(" & Flag(_WritesEntities) & "," & _SourceWidth & ");")
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shared ReadOnly Property DefaultStylesheet As String
        Get

            ' Each read calls Resource again for the embedded stylesheet; nothing is cached here.
            Return Resource("FenreVel.HtmlBox.default.css")

        End Get
    End Property

    '<summary> Why startup failed, or empty when it did not.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property StartupError As String
        Get
            Return _StartupError
        End Get
    End Property

    '<summary> Loads the given HTML into the editor; assigning marks the document as unmodified.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property [Html] As String
        Get
            Return _Html
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so the getter never returns Nothing.
            _Html = If(value, "")
            _Modified = False

            ' The page receives the markup and BaseAddress() together.
            Send("hb.load(" & Quoted(_Html) & "," & Quoted(BaseAddress()) & ");")
        End Set
    End Property

    '<summary> Loads plain text; assigning marks the document as unmodified.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = If(value, "")
            ' Clearing _Html stops the Html getter from returning markup from an earlier load
            ' after plain text replaces it.
            _Html = ""
            _Modified = False

            Send("hb.loadText(" & Quoted(_Text) & "," & Quoted(BaseAddress()) & ");")
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            _Modified = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Stale As Boolean
        Get
            Return _Stale
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Format As HtmlFormat
        Get
            Return _Format
        End Get
    End Property

    ' Clears the document and marks it as unmodified.
    Public Sub NewDocument()

        ' Goes through the Text setter, so clearing also empties _Html, resets Modified and sends
        ' hb.loadText with an empty string.
        Text = ""

    End Sub

    Public Function WhenReady() As Task
        ' Every caller gets the task held by Ready, so commands can wait until the page has
        ' reported it is ready.
        Return Ready.Task
    End Function

    Public Sub Perform(Verb As HtmlVerb)
        ' Link is handled on this side because it needs an address from a dialog before anything
        ' can be sent.
        If Verb = HtmlVerb.Link Then
            PromptForLink()
            Return
        End If
        Dim name As String = VerbName(Verb)
        ' An empty name from VerbName means the verb has no page command, and nothing is sent.
        If name <> "" Then
            Send("hb.run(" & Quoted(name) & ");")
        End If
    End Sub

    Public Sub ApplyStyle(Style As HtmlStyle)
        If Style IsNot Nothing Then
            Send("hb.style(" & Quoted(Style.Tag) & "," & Quoted(Style.ClassName) & ");")
        End If
    End Sub

    Public Sub ApplyFont(CssFamily As String)
        If Not String.IsNullOrWhiteSpace(CssFamily) Then
            Send("hb.font(" & Quoted(CssFamily) & ");")
        End If
    End Sub

    Public Sub ApplySize(Points As Single)
        ' Zero and negative sizes are dropped. The 0.## format sends 14 as "14" and 11.25 as
        ' "11.25", always with a dot.
        If Not (Points <= 0F) Then
            Send("hb.size(" & Points.ToString("0.##", CultureInfo.InvariantCulture) & ");")
        End If
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ColorPalette As Func(Of Color(,))
        Get
            Return _ColorPalette
        End Get
        Set(value As Func(Of Color(,)))
            _ColorPalette = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ColorPaletteCss As Func(Of Integer, Integer, String)
        Get
            Return _ColorPaletteCss
        End Get
        Set(value As Func(Of Integer, Integer, String))
            _ColorPaletteCss = value
        End Set
    End Property

    Public Sub ApplyColor(Value As Color)
        ' Css turns the colour into the text the page receives.
        Send("hb.color(" & Quoted(Css(Value)) & ");")
    End Sub

    Public Sub ApplyColorVariable(Variable As String, Fallback As Color)
        ' The page gets both the variable name and a fallback colour.
        Send("hb.color(" & Quoted(Variable) & "," & Quoted(Css(Fallback)) & ");")
    End Sub

    Public Sub ClearColor()
        Send("hb.color('inherit');")
    End Sub

    Public Sub ApplyHighlight(Value As Color)
        ' With a custom palette, the colour is sent as is, with no class name.
        If _HighlightPalette IsNot Nothing Then
            Send("hb.highlight(" & Quoted(Css(Value)) & ");")
            Return
        End If
        ' Without a custom palette, the colour is snapped to the nearest standard highlight, and
        ' that swatch and its class name are sent.
        Dim nearest As HtmlHighlight = HtmlHighlight.Nearest(HtmlHighlight.Standard(), Value)
        Send("hb.highlight(" & Quoted(Css(nearest.Swatch)) & "," & Quoted(nearest.ClassName) & ");")
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property HighlightPalette As IReadOnlyList(Of HtmlHighlight)
        Get
            Return _HighlightPalette
        End Get
        Set(value As IReadOnlyList(Of HtmlHighlight))
            ' An empty list counts the same as Nothing, so ApplyHighlight falls back to the
            ' standard highlights.
            _HighlightPalette = If(value IsNot Nothing AndAlso value.Count > 0, value, Nothing)
            ' The toolbar is told first, then the page gets the palette as JSON. The JSON is an
            ' empty string when no palette is set.
            _Toolbar.PaletteChanged()
            Send("hb.fixHighlights(" & Quoted(PaletteJson()) & ");")
        End Set
    End Property

    Private Function PaletteJson() As String
        Dim json As String
        Dim entries As List(Of Dictionary(Of String, String))
        ' No custom palette gives an empty string rather than an empty JSON array.
        If _HighlightPalette Is Nothing Then
            json = ""
        Else
            entries = New List(Of Dictionary(Of String, String))
            For Each highlight As HtmlHighlight In _HighlightPalette
                ' Each entry becomes an object with keys css and cls, so the result looks like
                ' [{"css":"…","cls":"…"}].
                entries.Add(New Dictionary(Of String, String) From {{"css", Css(highlight.Swatch)}, {"cls", highlight.ClassName}})
            Next
            json = JsonSerializer.Serialize(entries)
        End If
        Return json
    End Function

    Public Sub ClearHighlight()
        Send("hb.highlight('transparent');")
    End Sub

    Public Sub SetLink(Address As String)
        ' Nothing becomes empty and the address is trimmed, so " page.htm " is sent as "page.htm".
        Send("hb.link(" & Quoted(If(Address, "").Trim()) & ");")
    End Sub

    Public Sub PromptForLink()
        ' A Nothing result from the prompt leaves the document untouched. Otherwise the link is
        ' applied and focus goes back to the editor.
        Dim address As String = LinkPrompt.Ask(FindForm(), _Format.Link)
        If address IsNot Nothing Then
            SetLink(address)
            FocusEditor()
        End If
    End Sub

    Public Function PageContains(ScreenPoint As Point) As Boolean
        ' Both the point and the browser's client rectangle are compared in screen coordinates.
        Return Browser.RectangleToScreen(Browser.ClientRectangle).Contains(ScreenPoint)
    End Function

    Public Sub ShowDropMark(ScreenPoint As Point)
        ' The page works in client coordinates of the browser, so the screen point is converted
        ' before it is compared or sent.
        Dim local As Point = Browser.PointToClient(ScreenPoint)
        ' A script is sent only when the point changes, so repeated drag events over the same spot
        ' send nothing.
        If Not Marked.HasValue OrElse Not (Marked.Value = local) Then
            Marked = local
            Send("hb.dropMark(" & local.X.ToString(CultureInfo.InvariantCulture) & "," & local.Y.ToString(CultureInfo.InvariantCulture) & ");")
        End If
    End Sub

    Public Sub HideDropMark()
        ' hb.dropMark with no arguments clears the mark. It is sent only while a mark is recorded.
        If Marked.HasValue Then
            Marked = Nothing
            Send("hb.dropMark();")
        End If
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ContextEntries As IReadOnlyList(Of HtmlContextEntry)
        Get
            Return _ContextEntries
        End Get
    End Property

    Public Sub AddContextEntry(Entry As HtmlContextEntry)
        If Entry IsNot Nothing Then
            ' Duplicates are not checked. Adding the same entry twice lists it twice, and each add
            ' resends the flag.
            _ContextEntries.Add(Entry)
            Send("hb.rightClickWrites(true);")
        End If
    End Sub

    <DefaultValue(False)>
    Public Property MissingPictures As Boolean
        Get
            Return _MissingPictures
        End Get
        Set(value As Boolean)
            _MissingPictures = value
        End Set
    End Property

    Public Sub SetFileRoots(DocumentFolder As String, SiteFolder As String)
        ' Nulls are stored as empty strings, and the stored pair is what the page receives.
        _FileRoots = (If(DocumentFolder, ""), If(SiteFolder, ""))
        Send("hb.fileRoots(" & Quoted(_FileRoots.Document) & "," & Quoted(_FileRoots.Site) & ");")
    End Sub

    <DefaultValue(False)>
    Public Property UnclassedCenter As Boolean
        Get
            Return _UnclassedCenter
        End Get
        Set(value As Boolean)
            _UnclassedCenter = value
            ' This setting reaches the page at once. PasteOnGround, InsertOnGround,
            ' ReplaceMissing, MissingPictures and PictureDetails are only stored in this file.
            Send("hb.unclassedCenter(" & Flag(value) & ");")
        End Set
    End Property

    <DefaultValue(False)>
    Public Property PasteOnGround As Boolean
        Get
            Return _PasteOnGround
        End Get
        Set(value As Boolean)
            _PasteOnGround = value
        End Set
    End Property

    <DefaultValue(False)>
    Public Property InsertOnGround As Boolean
        Get
            Return _InsertOnGround
        End Get
        Set(value As Boolean)
            _InsertOnGround = value
        End Set
    End Property

    <DefaultValue(False)>
    Public Property ReplaceMissing As Boolean
        Get
            Return _ReplaceMissing
        End Get
        Set(value As Boolean)
            _ReplaceMissing = value
        End Set
    End Property

    Public Event PictureReplacing As PictureReplacingEventHandler

    Private Shared Function PasteScript(Html As String, Text As String, OnGround As Boolean) As String
        ' Builds the paste call from both the markup and the plain text, plus the on-ground flag.
        ' It does not send the call itself.
        Return "hb.pasteRich(" & Quoted(Html) & "," & Quoted(Text) & "," & Flag(OnGround) & ");"
    End Function

    Public Sub ClearContextEntries()
        _ContextEntries.Clear()
        ' Clearing the list also turns the page's right-click flag back off, which pairs with
        ' AddContextEntry.
        Send("hb.rightClickWrites(false);")
    End Sub

    <DefaultValue(True)>
    Public Property PictureDetails As Boolean
        Get
            Return _PictureDetails
        End Get
        Set(value As Boolean)
            _PictureDetails = value
        End Set
    End Property

End Class
