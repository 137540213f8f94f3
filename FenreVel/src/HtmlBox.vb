' A WinForms user control that hosts a WebView2 browser filling its area, a centred grey notice
' label and a toolbar docked along the top. Most property setters keep a backing field as the
' host-side copy of a setting and also compose an hb.* script call that they hand to Send, so the
' page and the fields stay in step. Styles and Tables depend on each other: a standard style list
' is rebuilt whenever Tables changes, while a caller's list is only stripped of table entries. The
' toolbar is shown only when ToolbarVisible is set and ReadOnly is not.
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

<DesignerCategory("Code"), DefaultEvent("Changed")>
Partial Public Class HtmlBox
    Inherits UserControl

    ''' <summary>
    ''' AllowExternalDrop lets files and content dragged from outside the application be dropped
    ''' onto the page.
    ''' </summary>
    Private ReadOnly Browser As WebView2 = ShownWhenReady(New WebView2 With {.Dock = DockStyle.Fill, .AllowExternalDrop = True})
    Private ReadOnly _Toolbar As New HtmlToolbar
    ''' <summary>
    ''' Holds what the host asked for; the toolbar's real visibility also depends on _Locked, so
    ''' ShowToolbar combines the two.
    ''' </summary>
    Private _ToolbarWanted As Boolean = True
    Private ReadOnly Notice As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = SystemColors.GrayText, .Visible = False}
    ''' <summary>
    ''' RunContinuationsAsynchronously makes code awaiting this task resume separately instead of
    ''' running inline inside the call that completes it.
    ''' </summary>
    Private ReadOnly Ready As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
    Private Starting As Boolean = False

    Private _Support As TextSupport = TextSupport.Formatted
    Private _Locked As Boolean = False
    Private _BaseFolder As String = ""
    Private _DocumentFolder As String = ""
    Private _ContextPicture As String = ""
    Private _ContextMedia As Boolean = False
    Private _ContextAlign As String = ""
    Private _PictureDetails As Boolean = True
    Private _ContextGround As Boolean = False
    Private _PasteOnGround As Boolean = False
    Private _ContextScenery As Boolean = False
    Private _ContextSceneryAt As DateTime = DateTime.MinValue
    Private _Html As String = ""
    Private _Text As String = ""
    Private _Modified As Boolean = False
    Private _Stale As Boolean = False
    ''' <summary>
    ''' Starting format until another is known: paragraph block, left alignment, Collapsed set, and
    ''' no class, cell or inline element.
    ''' </summary>
    Private _Format As New HtmlFormat With {.Block = "p", .ClassName = "", .Cell = "", .Inline = "", .Align = "left", .Collapsed = True}
    Private _Styles As List(Of HtmlStyle) = HtmlStyle.Standard(True)
    ''' <summary>
    ''' True while _Styles came from HtmlStyle.Standard rather than from a caller. Tables uses this
    ''' to choose between rebuilding the list and pruning it.
    ''' </summary>
    Private _StylesAreStandard As Boolean = True
    Private _Tables As Boolean = True
    Private _ContextCell As Boolean = False
    Private _ContextHeadingRow As Boolean = False
    Private _ContextHeadingColumn As Boolean = False
    Private _LookScope As HtmlScope = HtmlScope.Paragraph
    Private _StartupError As String = ""
    Private _HighlightPalette As IReadOnlyList(Of HtmlHighlight) = Nothing
    Private ReadOnly _ContextEntries As New List(Of HtmlContextEntry)
    Private Const VirtualHost As String = "doc.htmlbox.norbenia"
    Private _TableOnly As Boolean = False
    Private _LinksFiles As Boolean = False
    Private _FrameHtml As String = ""
    Private _WritesEntities As Boolean = False
    Private _SourceWidth As Integer = 0
    Private _ColorPalette As Func(Of Color(,))
    Private _ColorPaletteCss As Func(Of Integer, Integer, String)
    Public Shared ReadOnly DefaultHighlight As Color = Color.FromArgb(255, 235, 59)
    ''' <summary>
    ''' 30 × 1024 × 1024 = 31,457,280 bytes. The L suffix makes the product a Long.
    ''' </summary>
    Public Const MostPictureBytes As Long = 30L * 1024 * 1024
    Private ReadOnly Placing As New Dictionary(Of String, TaskCompletionSource(Of Boolean))
    Private Marked As Point? = Nothing
    Private _MissingPictures As Boolean = False
    Private _UnclassedCenter As Boolean = False
    Private _InsertOnGround As Boolean = False
    Private _ContextSrc As String = ""
    Private _ReplaceMissing As Boolean = False
    ''' <summary>
    ''' A fixed set of clipboard-related command names. The HashSet gives quick membership tests.
    ''' </summary>
    Private Shared ReadOnly ClipboardEntries As New HashSet(Of String) From { _
        "cut", "copy", "paste", "pasteAndMatchStyle", _
        "copyImage", "copyImageLocation", "copyVideoFrame" _
    }

    Public Event Changed As ChangedEventHandler
    Public Event Mounted As MountedEventHandler
    Public Event FormatChanged As FormatChangedEventHandler
    Public Event LinkActivated As LinkActivatedEventHandler
    Public Event PictureRefused As PictureRefusedEventHandler
    Public Event FilesDropped As FilesDroppedEventHandler
    Public Event PicturePasted As PicturePastedEventHandler
    Public Event ClipboardPasting As ClipboardPastingEventHandler
    Public Event PictureDragged As PictureDraggedEventHandler
    Public Event AlignmentNotFloated As AlignmentNotFloatedEventHandler
    Public Event ShortcutPressed As ShortcutPressedEventHandler

    <Browsable(False)>
    Public Shared Property EnvironmentSource As Func(Of Task(Of CoreWebView2Environment)) = Nothing

    ''' <summary>
    ''' Shared, so every HtmlBox in the process sees the same environment task.
    ''' </summary>
    Private Shared OwnEnvironment As Task(Of CoreWebView2Environment)

    ''' <summary>
    ''' Controls are added with the Fill browser first and the Top toolbar last. WinForms lays out
    ''' docking from the last-added control backwards, so the toolbar takes its strip before the
    ''' browser and notice fill the remaining area. AutoScaleMode None keeps the 480×320 size from
    ''' being rescaled.
    ''' </summary>
    Public Sub New()
        AutoScaleMode = AutoScaleMode.None
        Size = New Size(480, 320)
        Me.BackColor = Color.White
        Controls.Add(Browser)
        Controls.Add(Notice)
        Controls.Add(_Toolbar)
        _Toolbar.Dock = DockStyle.Top
        _Toolbar.Attach(Me)
        _Toolbar.Styles = _Styles
    End Sub

    Public Event ReadOnlyChanged As EventHandler
    <Category("Behavior"), DefaultValue(GetType(TextSupport), "Formatted")>
    Public Property Support As TextSupport
        Get
            Return _Support
        End Get
        Set(Value As TextSupport)
            ' Nothing happens when the value is unchanged. Otherwise the content is marked
            ' modified, the toolbar is refreshed from the current format, and the page is
            ' reconfigured with the support name, the lock flag and the stylesheet, followed by
            ' hb.snapshot.
            If Value <> _Support Then
                _Support = Value
                _Modified = True
                _Toolbar.Reflect(_Format)
                Send("hb.configure(" & Quoted(SupportName()) & "," & Flag(_Locked) & "," & Quoted(DefaultStylesheet) & ");hb.snapshot();")
            End If
        End Set
    End Property
    <Category("Behavior"), DefaultValue(False)>
    Public Property [ReadOnly] As Boolean
        Get
            Return _Locked
        End Get
        Set(Value As Boolean)
            ' Setting ReadOnly to True disables the toolbar, and ShowToolbar hides it. The page is
            ' told through hb.lock before ReadOnlyChanged is raised, so handlers run after the
            ' page has been told.
            If Value <> _Locked Then
                _Locked = Value
                _Toolbar.Enabled = Not Value
                ShowToolbar()
                Send("hb.lock(" & Flag(Value) & ");")
                RaiseEvent ReadOnlyChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property
    <Category("Appearance"), DefaultValue(True)>
    Public Property ToolbarVisible As Boolean
        Get
            Return _ToolbarWanted
        End Get
        Set(Value As Boolean)
            _ToolbarWanted = Value
            ShowToolbar()
        End Set
    End Property
    Private Sub ShowToolbar()
        ' Acts only while this control is the toolbar's parent. If the toolbar has been moved into
        ' another container, its visibility is left to that host.
        If _Toolbar.Parent Is Me Then _Toolbar.Visible = _ToolbarWanted AndAlso Not _Locked
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Toolbar As HtmlToolbar
        Get
            Return _Toolbar
        End Get
    End Property
    <DefaultValue(GetType(HtmlScope), "Paragraph"), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LookScope As HtmlScope
        Get
            Return _LookScope
        End Get
        Set(Value As HtmlScope)
            _LookScope = Value
            ' Unlike Support and ReadOnly, this setter sends to the page even when the value is
            ' unchanged.
            Send("hb.setScope(" & Quoted(ScopeName(Value)) & ");")
        End Set
    End Property
    Private Shared Function ScopeName(Value As HtmlScope) As String
        ' Style maps to "all" and Ask maps to "ask". Paragraph, or any other value, maps to
        ' "paragraph".
        Select Case Value
            Case HtmlScope.Style
                Return "all"
            Case HtmlScope.Ask
                Return "ask"
            Case Else
                Return "paragraph"
        End Select
    End Function
    Public Event ScopeAsked As ScopeAskedEventHandler
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Styles As List(Of HtmlStyle)
        Get
            Return _Styles
        End Get
        Set(Value As List(Of HtmlStyle))
            ' Assigning Nothing returns to the standard list built for the current Tables value.
            ' Any other list is kept as the caller's own.
            _StylesAreStandard = Value Is Nothing
            _Styles = If(Value Is Nothing, HtmlStyle.Standard(_Tables), Value)
            ' RemoveAll edits the assigned list in place, so with Tables False the caller's own
            ' list loses its entries whose Tag is "table", compared case-insensitively.
            If Not _Tables Then _Styles.RemoveAll(Function(S) String.Equals(S.Tag, "table", StringComparison.OrdinalIgnoreCase))
            _Toolbar.Styles = _Styles
        End Set
    End Property
    <DefaultValue(True)>
    Public Property Tables As Boolean
        Get
            Return _Tables
        End Get
        Set(Value As Boolean)
            _Tables = Value
            ' A standard list is rebuilt for the new value. A custom list only loses its table
            ' styles when Tables turns False, and turning it back to True does not add them again.
            If _StylesAreStandard Then
                _Styles = HtmlStyle.Standard(Value)
            ElseIf Not Value Then
                _Styles.RemoveAll(Function(S) String.Equals(S.Tag, "table", StringComparison.OrdinalIgnoreCase))
            End If
            _Toolbar.Styles = _Styles
            Send("hb.tables(" & Flag(Value) & ");")
        End Set
    End Property
    <DefaultValue(False), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TableOnly As Boolean
        Get
            Return _TableOnly
        End Get
        Set(Value As Boolean)
            _TableOnly = Value
            Send("hb.tableOnly(" & Flag(Value) & ");")
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BaseFolder As String
        Get
            Return _BaseFolder
        End Get
        Set(Value As String)
            ' Nothing is stored as an empty string, so the getter never returns Nothing.
            _BaseFolder = If(Value, "")
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DocumentFolder As String
        Get
            Return _DocumentFolder
        End Get
        Set(Value As String)
            _DocumentFolder = If(Value, "")
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LinksFiles As Boolean
        Get
            Return _LinksFiles
        End Get
        Set(Value As Boolean)
            _LinksFiles = Value
            Send("hb.linksFiles(" & Flag(Value) & ");")
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FrameHtml As String
        Get
            Return _FrameHtml
        End Get
        Set(Value As String)
            ' Normalizing first makes Nothing and "" count as the same value, so switching between
            ' them sends no script.
            Value = If(Value, "")
            If Value <> _FrameHtml Then
                _FrameHtml = Value
                Send("hb.frame(" & Quoted(Value) & ");")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends straight to the page without keeping a copy on the host side.
    ''' </summary>
    Public Sub SetFrameText(Name As String, Text As String)
        Send("hb.setFrameText(" & Quoted(Name) & "," & Quoted(Text) & ");")
    End Sub

End Class
