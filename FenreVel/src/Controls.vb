' Holds a time-line model, a tool strip whose tooltips carry a shortcut and a disabled-state
' reason, a helper that forces tool strip tooltips to show, and a renderer for flat rounded
' buttons. TimeView keeps limits (Minimum/Maximum), a visible range (Start/Finish) kept inside the
' limits and at least MinimumSpan wide, a clamped Position and an optional selection, raising
' Changed when a call alters them. SuperToolStrip stores per item a tip and a reason in Words,
' plus the raw tip and verb in Verbs, and rebuilds ToolTipText whenever an item's Enabled flag or
' the KeyText delegate changes. ToolTips.Serve is called from SuperToolStrip's constructor and
' from both renderers' Initialize, so strips that adopt them show tooltips even while their window
' is inactive.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Public Class TimeView

    '1. This class owns the Minimum, Maximum, Start and Finish numbers, handling constraints.
    '2. It also handles selections, accepting a start and finish, clipping these within the range and sending off change notifications.

    Public Event Changed()

    Public Property AssetFolder As String = ""

    Public ReadOnly Property Minimum As Double
        Get
            Return _Minimum
        End Get
    End Property

    Public ReadOnly Property Maximum As Double
        Get
            Return _Maximum
        End Get
    End Property

    'Set the limits upon the time line/view
    Public Sub SetLimits(NewMinimum As Double, NewMaximum As Double)
        Dim Minimum = NewMinimum
        ' The upper limit is forced at least MinimumSpan above the lower one, so SetLimits(10, 10)
        ' with the default span gives limits 10 to 10.05.
        Dim Maximum = Math.Max(NewMinimum + _MinimumSpan, NewMaximum)
        If Minimum = _Minimum AndAlso Maximum = _Maximum Then Exit Sub
        _Minimum = Minimum
        _Maximum = Maximum
        _Position = Math.Max(_Minimum, Math.Min(_Maximum, _Position))
        ' Fit raises Changed itself when it moves the range, so Changed is raised here only when
        ' the range stayed put; the limits changed either way, so one Changed always fires.
        Dim Moved = Fit(_Start, _Finish)
        If Moved = False Then RaiseEvent Changed()
    End Sub
    Private _Minimum As Double = 0.0
    Private _Maximum As Double = 60.0

    Public ReadOnly Property Start As Double
        Get
            Return _Start
        End Get
    End Property

    Public ReadOnly Property Finish As Double
        Get
            Return _Finish
        End Get
    End Property

    Public ReadOnly Property Span As Double
        Get
            Return _Finish - _Start
        End Get
    End Property

    ''' <summary>
    ''' Fit raises Changed only if the clamped range differs from the current one; its result is not
    ''' needed here.
    ''' </summary>
    Public Sub SetRange(NewStart As Double, NewFinish As Double)
        Fit(NewStart, NewFinish)
    End Sub
    Private _Start As Double = 0.0
    Private _Finish As Double = 60.0

    Public Property MinimumSpan As Double
        Get
            Return _MinimumSpan
        End Get
        Set(Value As Double)
            ' Values below 0.000001 are raised to it; the current range and limits are not
            ' refitted until the next Fit or SetLimits.
            _MinimumSpan = Math.Max(0.000001, Value)
        End Set
    End Property
    Private _MinimumSpan As Double = 0.05

    Public Event SelectionChanged()
    Public Sub SetSelection(A As Double, B As Double, Optional Scope As Object = Nothing)
        ' A and B may come in either order and are clipped to the limits, so SetSelection(70, 50)
        ' with limits 0 to 60 selects 50 to 60.
        Dim NewStart = Math.Max(_Minimum, Math.Min(A, B))
        Dim NewFinish = Math.Min(_Maximum, Math.Max(A, B))
        ' This also catches a request entirely outside the limits, such as 70 to 80, which clips
        ' to an inverted 70 to 60 and clears the selection instead.
        If NewFinish - NewStart < 0.000001 Then
            ClearSelection()
            Exit Sub
        End If
        ' A repeat of the current selection with the same scope object, compared by reference,
        ' raises no events.
        If _HasSelection AndAlso NewStart = _SelectionStart AndAlso NewFinish = _SelectionFinish AndAlso ReferenceEquals(Scope, _SelectionScope) = True Then Exit Sub
        _HasSelection = True
        _SelectionStart = NewStart
        _SelectionFinish = NewFinish
        _SelectionScope = Scope
        RaiseEvent SelectionChanged()
        RaiseEvent Changed()
    End Sub

    Public Sub ClearSelection()
        If _HasSelection = False Then Exit Sub
        _HasSelection = False
        ' SelectionStart and SelectionFinish keep their old values after clearing, so readers
        ' should check HasSelection first.
        _SelectionScope = Nothing
        RaiseEvent SelectionChanged()
        RaiseEvent Changed()
    End Sub

    Public ReadOnly Property HasSelection As Boolean
        Get
            Return _HasSelection
        End Get
    End Property
    Private _HasSelection As Boolean = False

    Public ReadOnly Property SelectionStart As Double
        Get
            Return _SelectionStart
        End Get
    End Property
    Private _SelectionStart As Double = 0

    Public ReadOnly Property SelectionFinish As Double
        Get
            Return _SelectionFinish
        End Get
    End Property
    Private _SelectionFinish As Double = 0

    Public ReadOnly Property SelectionScope As Object
        Get
            Return _SelectionScope
        End Get
    End Property
    Private _SelectionScope As Object


    'All views associated with this time line.
    Public ReadOnly Property Attached As IReadOnlyList(Of Control)
        Get
            Return _Attached
        End Get
    End Property

    Public Sub Attach(One As Control)
        If One Is Nothing Then Exit Sub
        ' Nothing and duplicates are ignored; attaching or detaching raises no event, and
        ' detaching an unknown control does nothing.
        If _Attached.Contains(One) Then Exit Sub
        _Attached.Add(One)
    End Sub

    Public Sub Detach(One As Control)
        _Attached.Remove(One)
    End Sub
    Private ReadOnly _Attached As New List(Of Control)

    Public Property FrameRate As Double
        Get
            Return _FrameRate
        End Get
        Set(Value As Double)
            Dim NewRate = Math.Max(1, Value)
            If NewRate = _FrameRate Then Exit Property
            _FrameRate = NewRate
            RaiseEvent Changed()
        End Set
    End Property
    Private _FrameRate As Double = 30

    Public Property ShowFrames As Boolean
        Get
            Return _ShowFrames
        End Get
        Set(Value As Boolean)
            If Value = _ShowFrames Then Exit Property
            _ShowFrames = Value
            RaiseEvent Changed()
        End Set
    End Property
    Private _ShowFrames As Boolean = False

    Public Property Position As Double
        Get
            Return _Position
        End Get
        Set(Value As Double)
            ' The value is clamped into the limits first, so setting 90 with limits 0 to 60 stores
            ' 60, and no event fires if the clamped value is unchanged.
            Dim NewPosition = Math.Max(_Minimum, Math.Min(_Maximum, Value))
            If NewPosition = _Position Then Exit Property
            _Position = NewPosition
            RaiseEvent Changed()
        End Set
    End Property
    Private _Position As Double = 0

    ''' <summary>
    ''' Factor above 1 zooms in and keeps Anchor at the same fraction of the view; with range 0 to
    ''' 60, anchor 30 and factor 2, Desired is 30, Portion 0.5 and the new range is 15 to 45.
    ''' </summary>
    Public Sub ZoomAbout(Anchor As Double, Factor As Double)
        If Factor <= 0.0 Then Exit Sub
        Dim Span = _Finish - _Start
        Dim Desired = Span / Factor
        ' Fit keeps the span at least MinimumSpan wide, so the centring fallback is reached only
        ' if the range was never fitted.
        Dim Portion As Double = If(Span > 0.0, (Anchor - _Start) / Span, 0.5)
        Dim NewStart = Anchor - Portion * Desired
        SetRange(NewStart, NewStart + Desired)
    End Sub

    Public Sub Pan(Seconds As Double)
        ' At an edge Fit shifts the start back to keep the span, so panning a 40 to 60 view by 10
        ' within limits 0 to 60 leaves it at 40 to 60 and raises nothing.
        SetRange(_Start + Seconds, _Finish + Seconds)
    End Sub

    Public Sub ShowAll()
        SetRange(_Minimum, _Maximum)
    End Sub

    ''' <summary>
    ''' The span is raised to MinimumSpan, then capped at the full limit width; the start is pushed
    ''' right of Minimum, then left of Maximum minus the span, so the range always ends inside the
    ''' limits.
    ''' </summary>
    Private Function Fit(WantedStart As Double, WantedFinish As Double) As Boolean
        Dim Span = Math.Max(_MinimumSpan, WantedFinish - WantedStart)
        Span = Math.Min(Span, _Maximum - _Minimum)
        Dim NewStart = WantedStart
        If NewStart < _Minimum Then NewStart = _Minimum
        If NewStart + Span > _Maximum Then NewStart = _Maximum - Span
        If NewStart = _Start AndAlso NewStart + Span = _Finish Then Return False
        _Start = NewStart
        _Finish = NewStart + Span
        RaiseEvent Changed()
        Return True
    End Function

End Class


''' <summary>
''' Tooltips show the plain tip while an item is enabled and the tip joined with its reason while it
''' is disabled.
''' </summary>
<DesignerCategory("Code")>
Public Class SuperToolStrip
    Inherits ToolStrip

    'Adds Tooltips and Reasons.

    Public Sub New()
        MyBase.New()
        ToolTips.Serve(Me)
    End Sub

    Public Sub SetTip(Item As ToolStripItem, Tip As String)
        If Item Is Nothing Then Exit Sub
        ' A plain tip drops any stored verb, so a later KeyText change will not overwrite this
        ' tip.
        Verbs.Remove(Item)
        Store(Item, Tip)
    End Sub

    Private Sub Store(Item As ToolStripItem, Tip As String)
        Dim Both As (String, String) = Nothing
        ' When the item is unknown, Both stays with Nothing strings, which the next line turns
        ' into empty text; the existing reason is kept.
        Words.TryGetValue(Item, Both)
        Me.Words(Item) = (If(Tip, ""), If(Both.Item2, ""))
        Compose(Item)
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property KeyText As Func(Of KeyVerb, String)
        Get
            Return Me._KeyText
        End Get
        Set(value As Func(Of KeyVerb, String))
            Me._KeyText = value
            ' Every keyed tip is rebuilt from its stored raw text and verb, so new shortcut text
            ' reaches existing items.
            For Each Pair In Verbs.ToList
                Store(Pair.Key, Keyed(Pair.Value.Item1, Pair.Value.Item2))
            Next
        End Set
    End Property
    Private _KeyText As Func(Of KeyVerb, String) = Nothing

    Public Function KeyOf(Verb As KeyVerb) As String
        ' No delegate, KeyVerb.None or a delegate returning Nothing all give empty text.
        Dim Text = If(Me._KeyText IsNot Nothing AndAlso Verb <> KeyVerb.None, Me._KeyText(Verb), "")

        If Text Is Nothing Then Return ""
        Return Text
    End Function

    Private Function Keyed(Tip As String, Verb As KeyVerb) As String
        Dim Text = KeyOf(Verb)
        ' Tip "Play" with key text "Space" becomes "Play (Space)".
        If Text <> "" Then Return Tip & " (" & Text & ")"
        Return If(Tip, "")
    End Function

    Public Sub SetTip(Item As ToolStripItem, Tip As String, Verb As KeyVerb)
        If Item Is Nothing Then Exit Sub
        Dim Inner = If(Tip, "")
        Dim Resolved = Keyed(Tip, Verb)
        ' The raw tip is stored rather than the resolved one, so a KeyText rebuild does not append
        ' the shortcut twice.
        Verbs(Item) = (Inner, Verb)
        Store(Item, Resolved)
    End Sub

    Public Sub SetReason(Item As ToolStripItem, Reason As String)
        If Item Is Nothing Then Exit Sub
        Dim Both As (String, String) = Nothing
        Words.TryGetValue(Item, Both)
        Me.Words(Item) = (If(Both.Item1, ""), If(Reason, ""))
        Compose(Item)
    End Sub

    Public Function TipOf(Item As ToolStripItem) As String
        Dim Both As (String, String) = Nothing
        If Item Is Nothing OrElse Me.Words.TryGetValue(Item, Both) = False Then Return ""
        Return If(Both.Item1, "")
    End Function

    Public Function ReasonOf(Item As ToolStripItem) As String
        Dim Both As (String, String) = Nothing
        If Item Is Nothing OrElse Me.Words.TryGetValue(Item, Both) = False Then Return ""
        Return If(Both.Item2, "")
    End Function

    ''' <summary>
    ''' Tip "Cut." with reason "Nothing is selected." gives "Cut, but nothing is selected"; a
    ''' trailing "..." is kept, and a reason whose first word is "I" or all capitals keeps its case.
    ''' </summary>
    Public Shared Function Composed(Tip As String, Reason As String) As String
        Dim Second = If(Reason, "").Trim
        Dim First = If(Tip, "").Trim
        If Second = "" Then Return First
        If Second.EndsWith(".") AndAlso Second.EndsWith("...") = False Then
            Second = Second.Substring(0, Second.Length - 1)
        End If
        ' Second is non-empty here because of the earlier return, so indexing its first character
        ' is safe.
        If First = "" Then Return Char.ToUpperInvariant(Second(0)) & Second.Substring(1)
        Dim Lead = Second.Split(" "c)(0)
        If Lead <> "I" AndAlso Lead.ToUpperInvariant <> Lead Then
            Second = Char.ToLowerInvariant(Second(0)) & Second.Substring(1)
        End If
        If First.EndsWith(".") AndAlso First.EndsWith("...") = False Then
            First = First.Substring(0, First.Length - 1)
        End If
        Return First & ", but " & Second
    End Function

    Private Sub Compose(Item As ToolStripItem)
        Dim Both As (String, String) = Nothing
        Dim Got = Me.Words.TryGetValue(Item, Both)
        ' Items without a Words entry keep whatever ToolTipText they already have.
        If Got Then Item.ToolTipText = If(Item.Enabled = False, Composed(Both.Item1, Both.Item2), If(Both.Item1, ""))
    End Sub

    Protected Overrides Sub OnItemAdded(e As ToolStripItemEventArgs)
        MyBase.OnItemAdded(e)
        ' Each added item reports Enabled changes so its tooltip switches between tip and reason.
        AddHandler e.Item.EnabledChanged, AddressOf ItemEnabledChanged
    End Sub

    Protected Overrides Sub OnItemRemoved(e As ToolStripItemEventArgs)
        MyBase.OnItemRemoved(e)
        RemoveHandler e.Item.EnabledChanged, AddressOf ItemEnabledChanged
        ' Forgetting both entries stops a removed item from being rebuilt when KeyText changes.
        Me.Words.Remove(e.Item)
        Me.Verbs.Remove(e.Item)
    End Sub

    Private Sub ItemEnabledChanged(sender As Object, e As EventArgs)
        Dim Item = TryCast(sender, ToolStripItem)
        If Item IsNot Nothing Then Compose(Item)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        ' MA_ACTIVATEANDEAT would activate the window and discard the click; turning it into
        ' MA_ACTIVATE lets the first click on an inactive window also press the item.
        If m.Msg = WM_MOUSEACTIVATE AndAlso m.Result = New IntPtr(MA_ACTIVATEANDEAT) Then m.Result = New IntPtr(MA_ACTIVATE)
    End Sub

    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const MA_ACTIVATE As Integer = 1
    Private Const MA_ACTIVATEANDEAT As Integer = 2


    Private ReadOnly Words As New Dictionary(Of ToolStripItem, (Tip As String, Reason As String))
    Private ReadOnly Verbs As New Dictionary(Of ToolStripItem, (Text As String, Verb As KeyVerb))


End Class


Public NotInheritable Class ToolTips

    ''' <summary>
    ''' Reads the strip's non-public ToolTip property; if the property is absent this is Nothing and
    ''' Serve only sets ShowItemToolTips.
    ''' </summary>
    Private Shared ReadOnly Hidden As Reflection.PropertyInfo = GetType(ToolStrip).GetProperty("ToolTip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

    Private Sub New()
    End Sub

    Public Shared Function Serve(Of T As ToolStrip)(Strip As T) As T
        If Strip Is Nothing Then Return Strip
        Strip.ShowItemToolTips = True
        ' Any failure while reading the hidden tooltip is ignored, leaving ShowItemToolTips
        ' already set.
        Try
            Dim Tip = TryCast(Hidden?.GetValue(Strip), ToolTip)
            If Tip IsNot Nothing Then Tip.ShowAlways = True
        Catch ex As Exception
        End Try
        Return Strip
    End Function

    Public Shared Sub ServeAllMenus()
        ' Installing the renderer again is skipped; it replaces the global ToolStripManager
        ' renderer, so strips using the manager renderer are served as they initialize.
        If TypeOf ToolStripManager.Renderer Is ServingRenderer Then Exit Sub
        ToolStripManager.Renderer = New ServingRenderer
    End Sub

    Private NotInheritable Class ServingRenderer
        Inherits ToolStripProfessionalRenderer
        ''' <summary>
        ''' Initialize runs when the renderer is attached to a strip, which is where each strip gets
        ''' served.
        ''' </summary>
        Protected Overrides Sub Initialize(toolStrip As ToolStrip)
            MyBase.Initialize(toolStrip)
            Serve(toolStrip)
        End Sub
    End Class


End Class

Public Class ToolBarRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property HoverTone As Color = Color.FromArgb(212, 212, 212)

    Public Property PressedTone As Color = Color.FromArgb(200, 200, 200)

    Public Property Corner As Integer = 6

    Protected Overrides Sub Initialize(toolStrip As ToolStrip)
        MyBase.Initialize(toolStrip)
        ToolTips.Serve(toolStrip)
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        ' The background is filled flat with the strip's BackColor, and the empty border override
        ' below draws no border.
        Using B As New SolidBrush(e.ToolStrip.BackColor())
            e.Graphics.FillRectangle(B, e.AffectedBounds())
        End Using
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        Dim Button = TryCast(e.Item, ToolStripButton)
        Dim Tone = e.Item.BackColor()
        If e.Item.Enabled() Then
            ' Pressed or checked takes priority over hover; a disabled item keeps its own
            ' BackColor.
            If e.Item.Pressed() OrElse (Button IsNot Nothing AndAlso Button.Checked()) Then
                Tone = Me.PressedTone()
            ElseIf e.Item.Selected() Then
                Tone = Me.HoverTone()
            End If
        End If
        ' One pixel is taken off width and height so the rounded right and bottom edges stay
        ' inside the item.
        Dim Outer As New Rectangle(0, 0, e.Item.Width() - 1, e.Item.Height() - 1)
        ' The caller's smoothing mode is saved and restored after the fill so later painting is
        ' unaffected.
        Dim Smoothing = e.Graphics.SmoothingMode
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using P = Rounded(Outer, Me.Corner)
            Using B As New SolidBrush(Tone)
                e.Graphics.FillPath(B, P)
            End Using
        End Using
        e.Graphics.SmoothingMode = Smoothing
    End Sub

    Private Shared Function Rounded(R As Rectangle, Radius As Integer) As GraphicsPath
        Dim Path As New GraphicsPath()
        ' With Corner 6 the diameter is 12, but a 24 by 10 item gives a 23 by 9 rectangle and a
        ' diameter of 9; the floor of 1 keeps the arcs from having zero size.
        Dim D = Math.Max(1, Math.Min(Radius * 2, Math.Min(R.Width(), R.Height())))
        ' The four corner arcs run clockwise from the top left, and CloseFigure joins them with
        ' straight edges.
        Path.AddArc(R.X(), R.Y(), D, D, 180, 90)
        Path.AddArc(R.Right() - D, R.Y(), D, D, 270, 90)
        Path.AddArc(R.Right() - D, R.Bottom() - D, D, D, 0, 90)
        Path.AddArc(R.X(), R.Bottom() - D, D, D, 90, 90)
        Path.CloseFigure()
        Return Path
    End Function

End Class
