' Builds a collapsible section with a painted caption band docked at the top and a fill-docked
' content panel below it. The section's own height is recomputed as the band height plus, when
' open, the extent of the visible content. A left click on the band, Space or Enter while it has
' focus, or its accessible default action raises the band's Clicked event, and the section answers
' by flipping Open. Open pushes its value into the content panel's visibility and the band's
' chevron, resizes the section, then raises Toggled and OpenChanged. Adding or removing controls
' in Body and changing any height setting all route through Relayout, so the height stays in step.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A click-to-toggle panel group: a caption band holds a <see cref="FoldHeader"/>
''' chevron, the content that belongs to the section lives in <see cref="Body"/>,
''' and the whole section collapses to just the band when closed.
''' </summary>
<DesignerCategory("Code")>
Public Class FoldSection
	Inherits Panel

	''' <summary>
	''' The band and the content panel are created once per section and never replaced, so every
	''' property below can forward to them directly.
	''' </summary>
	Private ReadOnly Band As New FoldHeader()
	Private ReadOnly Inside As New Panel()

	''' <summary>
	''' _Open, Inside.Visible and Band.Open stay in step only because SetOpenQuietly writes all
	''' three together.
	''' </summary>
	Private _Open As Boolean = True
	Private _HeaderHeight As Integer = 24
	''' <summary>
	''' Read by ContentExtent only while _AutoHeight is False.
	''' </summary>
	Private _BodyHeight As Integer = 0
	Private _AutoHeight As Boolean = True

    ''' <summary>
    ''' Raised just before OpenChanged, and only when Open actually changes value; Friend keeps it
    ''' out of reach outside this assembly.
    ''' </summary>
    Friend Event Toggled(ByVal sender As Object, ByVal e As EventArgs)

    Public Event OpenChanged(ByVal sender As Object, ByVal e As EventArgs)

	Public Sub New(ByVal NewCaption As String)
		MyBase.New()
		Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
		With Inside
			.Dock = DockStyle.Fill
			.BackColor = Color.Transparent
			' Only the bottom padding (8) feeds into the height, or the whole vertical padding (6
			' + 8 = 14) for an empty body; the left and right indents only position children.
			.Padding = New Padding(10, 6, 10, 8)
		End With
		With Band
			.Dock = DockStyle.Top
			.Height = _HeaderHeight
			.Caption = NewCaption
		End With
		' Every band click goes through the Open setter, so the events fire; the band never flips
		' its own Open state.
		AddHandler Band.Clicked, Sub() Open = Not Open
		' Adding or removing a child re-measures auto height; moving or resizing a child already
		' in Body does not trigger a relayout here.
		AddHandler Inside.ControlAdded, Sub() Relayout()
		AddHandler Inside.ControlRemoved, Sub() Relayout()
		' Inside goes in first so Band sits later in the collection; docking is laid out from the
		' last control back, so the Top-docked band claims its strip before the Fill panel takes
		' what remains.
		MyBase.Controls.Add(Inside)

		MyBase.Controls.Add(Band)
		MyBase.BackColor = SystemColors.Control

	End Sub

	''' <summary>
	''' Gets the container that belongs to the member. Add controls here - never to the section itself.
	''' </summary>
	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property Body() As Panel
		Get
			Return Inside
		End Get
	End Property

    <DefaultValue("")>
    Public Property Caption() As String
		Get
			Return Band.Caption
		End Get
		Set(ByVal Value As String)
			Band.Caption = Value
		End Set
	End Property

    <DefaultValue(True)>
    Public Property Open() As Boolean
		Get
			Return _Open
		End Get
		Set(ByVal Value As Boolean)
			' Assigning the current value returns early, with no events and no relayout.
			If _Open <> Value Then
				SetOpenQuietly(Value)
				RaiseEvent Toggled(Me, EventArgs.Empty)
				RaiseEvent OpenChanged(Me, EventArgs.Empty)
			End If
		End Set
	End Property

	''' <summary>
	''' Sets the member's open value without triggering an event.
	''' </summary>
    Friend Sub SetOpenQuietly(ByVal Value As Boolean)
        ' State, content visibility and chevron direction are written before Relayout, so the new
        ' height is computed from the new _Open.
        _Open = Value
        Inside.Visible = Value
        Band.Open = Value
        Relayout()
    End Sub

	''' <summary>
	''' Gets or sets the member's header height.
	''' </summary>
	<DefaultValue(24)>
	Public Property HeaderHeight() As Integer
		Get
			Return _HeaderHeight
		End Get
		Set(ByVal Value As Integer)
			' Clamped to at least 12 pixels, so a request of 8 stores 12; the band and the section
			' height both follow.
			_HeaderHeight = Math.Max(12, Value)
			Band.Height = _HeaderHeight
			Relayout()
		End Set
	End Property

    <DefaultValue(True)>
    Public Property AutoHeight() As Boolean
		Get
			Return _AutoHeight
		End Get
		Set(ByVal Value As Boolean)
			_AutoHeight = Value
			Relayout()
		End Set
	End Property

	''' <summary>
	''' Used only while the automatic height is turned off. 
	''' </summary>
	<DefaultValue(0)>
	Public Property BodyHeight() As Integer
		Get
			Return _BodyHeight
		End Get
		Set(ByVal Value As Integer)
			' Negative values become 0; with AutoHeight off and BodyHeight 0, an open section is
			' only as tall as its band.
			_BodyHeight = Math.Max(0, Value)
			Relayout()
		End Set
	End Property

	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Property HeaderColor() As Color
		Get
			Return Band.BandColor
		End Get
		Set(ByVal Value As Color)
			Band.BandColor = Value
		End Set
	End Property

	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Property HeaderTextColor() As Color
		Get
			Return Band.ForeColor
		End Get
		Set(ByVal Value As Color)
			Band.ForeColor = Value
		End Set
	End Property

	Public Sub Relayout()
		' With a header of 24 and a body whose lowest visible child ends at 50, the height is 24 +
		' 50 + 8 = 82 when open and 24 when closed.
		MyBase.Height = _HeaderHeight + If(_Open, ContentExtent(), 0)
	End Sub

	''' <summary>
	''' The height of the controls placed in the body - or the set height, while full control of the height is handed over.
	''' </summary>
	Private Function ContentExtent() As Integer
		If Not _AutoHeight Then
			Return _BodyHeight
		End If
		Dim Lowest As Integer = 0
        ' Control.Bottom is measured in Inside's coordinates, so it already includes the top
        ' padding and wherever the child was placed.
        For Each Control As Control In Inside.Controls
			If Control.Visible Then
                Lowest = Math.Max(Lowest, Control.Bottom)
            End If
		Next Control
		' With no visible child, the body still reserves its vertical padding; otherwise only the
		' bottom padding is added below the lowest child.
		Return If(Lowest = 0, Inside.Padding.Vertical, Lowest + Inside.Padding.Bottom)
    End Function

    ''' <summary>
    ''' Controls added straight to the section, including Band and Inside during construction, also
    ''' trigger Relayout.
    ''' </summary>
    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
		MyBase.OnControlAdded(e)
        Relayout()
    End Sub

End Class

''' <summary>
''' Draws the caption band: background, bottom divider, bold clipped caption and a chevron in a
''' fixed 34-pixel strip at the right. Left clicks, Space or Enter, and the accessible default
''' action all become one Clicked event. Open only picks the chevron direction and the accessible
''' state; this class never changes it itself.
''' </summary>
<DesignerCategory("Code")>
Friend Class FoldHeader
	Inherits Control

	' The chevron region follows the text and keeps the text from running beneath it.
	Private Const ChevronRoom As Integer = 34

    Public Event Clicked()

    Private _Caption As String = ""
    Private _Open As Boolean = True
    Private _BandColor As Color = SystemColors.ControlLight
    ''' <summary>
    ''' True between mouse enter and mouse leave; OnPaint then lightens the background.
    ''' </summary>
    Private Warm As Boolean = False

	Public Sub New()
		MyBase.New()
		' Selectable together with TabStop lets Tab reach the band so keyboard toggling works, and
		' ResizeRedraw repaints on resize so the chevron stays pinned to the right edge.
		MyBase.SetStyle(ControlStyles.AllPaintingInWmPaint Or
						ControlStyles.OptimizedDoubleBuffer Or
						ControlStyles.ResizeRedraw Or
						ControlStyles.Selectable Or
						ControlStyles.UserPaint, True)
		Cursor = Cursors.Hand
		MyBase.TabStop = True
		ForeColor = SystemColors.ControlText

	End Sub

    <DefaultValue("")>
    Public Property Caption() As String
		Get
			Return _Caption
		End Get
		Set(ByVal Value As String)
			' Nothing is stored as an empty caption, so OnPaint and the accessible Name never
			' receive Nothing.
			_Caption = If(Value, "")
			Invalidate()
		End Set
	End Property

    <DefaultValue(True)>
    Public Property Open() As Boolean
		Get
			Return _Open
		End Get
		Set(ByVal Value As Boolean)
			_Open = Value
			Invalidate()
		End Set
	End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property BandColor() As Color
		Get
			Return _BandColor
		End Get
		Set(ByVal Value As Color)
			_BandColor = Value
			Invalidate()
		End Set
	End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Hovering lightens the fill by 40%, while the divider is always derived from the untinted
        ' colour.
        Dim Tint As Color = If(Warm, ControlPaint.Light(_BandColor, 0.4F), _BandColor)
        Using BackBrush As New SolidBrush(Tint)
            e.Graphics.FillRectangle(BackBrush, ClientRectangle)
        End Using
        Using Dividing As New Pen(ControlPaint.Dark(_BandColor, 0.1F))
            e.Graphics.DrawLine(Dividing, 0, Height - 1, Width, Height - 1)
        End Using
        Using Layout As New StringFormat With {
            .LineAlignment = StringAlignment.Center,
            .Trimming = StringTrimming.EllipsisCharacter,
            .FormatFlags = StringFormatFlags.NoWrap}
            Using TextBrush As New SolidBrush(ForeColor)
                Using Bold As New Font(Font, FontStyle.Bold)
                    ' The text box starts 10 pixels in and is Width - 34 wide, so it stops short
                    ' of the chevron strip; NoWrap with EllipsisCharacter cuts a long caption, and
                    ' Math.Max keeps a band narrower than 34 pixels from getting a negative width.
                    e.Graphics.DrawString(_Caption, Bold, TextBrush, New RectangleF(10, 0, Math.Max(0, Width - ChevronRoom), Height), Layout)
                End Using
            End Using
        End Using
        DrawChevron(e.Graphics)
        If Focused Then
            ControlPaint.DrawFocusRectangle(e.Graphics, New Rectangle(2, 2, Width - 5, Height - 5))
        End If
    End Sub

    Private Sub DrawChevron(ByVal Surface As Graphics)
        ' Reach is capped at 9, and a 24-pixel band gives 8.64; Width - 17 is the middle of the
        ' 34-pixel chevron strip.
        Dim Reach As Single = Math.Min(9.0F, Height * 0.36F)
        Dim Centre As Single = Width - 17
        Dim Middle As Single = Height / 2.0F
        ' When open the swing is negative: with Middle 12 the arms end at y 16.32 and the tip at
        ' 7.68, an upward chevron; closed mirrors it to point down.
        Dim Swing As Single = If(_Open, -Reach * 0.5F, Reach * 0.5F)
        Dim Left As New PointF(Centre - Reach, Middle - Swing)
        Dim Tip As New PointF(Centre, Middle + Swing)
        Dim Right As New PointF(Centre + Reach, Middle - Swing)
        ' The caller's smoothing mode is saved and restored so the anti-aliasing used for the
        ' chevron does not carry into later painting on the same Graphics.
        Dim Quality As Drawing2D.SmoothingMode = Surface.SmoothingMode
        Surface.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using Stroke As New Pen(ForeColor, 1.6F) _
            With {.StartCap = Drawing2D.LineCap.Round, .EndCap = Drawing2D.LineCap.Round,
                  .LineJoin = Drawing2D.LineJoin.Round}
            Surface.DrawLines(Stroke, New PointF() {Left, Tip, Right})
        End Using
        Surface.SmoothingMode = Quality
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        Warm = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        Warm = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            ' Taking focus shows the focus rectangle and lets later Space or Enter presses reach
            ' this control.
            Focus()
            RaiseEvent Clicked()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
            RaiseEvent Clicked()
            e.Handled = True
        End If
    End Sub

    Protected Overrides Function IsInputKey(ByVal KeyData As Keys) As Boolean
        ' Claiming Space and Enter as input keys makes them reach OnKeyDown instead of being
        ' consumed as dialog keys, such as the Enter that triggers a form's accept button.
        If KeyData = Keys.Space OrElse KeyData = Keys.Enter Then
            Return True
        End If
        Return MyBase.IsInputKey(KeyData)
    End Function

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        ' Repaints so the focus rectangle appears or disappears.
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Function CreateAccessibilityInstance() As AccessibleObject
        Return New FoldHeaderAccessible(Me)
    End Function

    ''' <summary>
    ''' The nested accessible object cannot raise Clicked itself, so its default action goes through
    ''' here.
    ''' </summary>
    Friend Sub Toggle()
        RaiseEvent Clicked()
    End Sub

    ''' <summary>
    ''' Gives <see cref="FoldHeader"/> a role that can be reported for the FoldSection that uses it as band.
    ''' </summary>
    Private NotInheritable Class FoldHeaderAccessible
        Inherits ControlAccessibleObject

        Private ReadOnly Band As FoldHeader

        Public Sub New(ByVal Owner As FoldHeader)
            MyBase.New(Owner)
            Band = Owner
        End Sub

        Public Overrides Property Name() As String
            Get
                Return Band.Caption
            End Get
            Set(ByVal Value As String)
                ' Setting the accessible name rewrites the visible caption.
                Band.Caption = Value
            End Set
        End Property

        Public Overrides ReadOnly Property Role() As AccessibleRole
            Get
                Return AccessibleRole.PushButton
            End Get
        End Property

        Public Overrides ReadOnly Property State() As AccessibleStates
            Get
                ' Adds Expanded or Collapsed to the base state according to the band's Open value.
                Return MyBase.State Or If(Band.Open, AccessibleStates.Expanded, AccessibleStates.Collapsed)
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultAction() As String
            Get
                ' Names the action that DoDefaultAction would perform from the current state.
                Return If(Band.Open, "Collapse", "Expand")
            End Get
        End Property

        Public Overrides Sub DoDefaultAction()
            Band.Toggle()
        End Sub

    End Class

End Class
