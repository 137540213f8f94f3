Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' A thin scrollbar drawn as see-through glass: a faint track and a rounded thumb, for panels that
''' lay out and scroll their own children. It counts as a WinForms scrollbar does: Value runs from
''' Minimum to Maximum - LargeChange + 1, LargeChange being the part in view.
''' </summary>
<DesignerCategory("Code")>
Public Class GlassScrollBar
    Inherits Control

    ''' <summary>
    ''' Orientation picks which client dimension Track measures and which mouse coordinate Along
    ''' reads, so one set of arithmetic serves both directions.
    ''' </summary>
    Private _Orientation As Orientation = Orientation.Vertical
    Private _Minimum As Integer = 0
    Private _Maximum As Integer = 100
    Private _Value As Integer = 0
    Private _LargeChange As Integer = 10
    ' Where the thumb was taken hold of, in pixels from its start, while it is dragged; -1 when not.
    Private Held As Integer = -1
    ''' <summary>
    ''' Set on mouse enter and cleared on leave; it widens the thumb and makes it less transparent.
    ''' </summary>
    Private Hovering As Boolean = False

    ''' <summary>
    ''' Raised from the Value setter only, so it fires for code and mouse changes alike, but only
    ''' when the kept value actually differs.
    ''' </summary>
    Public Event ValueChanged(sender As Object, e As EventArgs)

    Public Sub New()
        ' The control paints itself double-buffered and allows a transparent back colour, so the
        ' parent shows through behind the glass.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        ' Clicks on the bar never take focus from the panel it scrolls.
        SetStyle(ControlStyles.Selectable, False)
        BackColor = Color.Transparent
        TabStop = False
    End Sub

    <DefaultValue(GetType(Orientation), "Vertical")>
    Public Property Orientation As Orientation
        Get
            Return _Orientation
        End Get
        Set(value As Orientation)
            _Orientation = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(0)>
    Public Property Minimum As Integer
        Get
            Return _Minimum
        End Get
        Set(value As Integer)
            _Minimum = value
            ' Maximum is pulled up with Minimum so the range never inverts; assigning Value to
            ' itself re-clamps it through the setter, which may raise ValueChanged.
            If _Maximum < value Then _Maximum = value
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <DefaultValue(100)>
    Public Property Maximum As Integer
        Get
            Return _Maximum
        End Get
        Set(value As Integer)
            ' A Maximum below Minimum is raised to Minimum.
            _Maximum = Math.Max(_Minimum, value)
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <DefaultValue(1)>
    Public Property SmallChange As Integer = 1

    <DefaultValue(10)>
    Public Property LargeChange As Integer
        Get
            Return _LargeChange
        End Get
        Set(value As Integer)
            ' LargeChange is kept at least 1, so Highest never exceeds Maximum.
            _LargeChange = Math.Max(1, value)
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    ''' <summary>The first unit in view; kept within what can be scrolled to.</summary>
    <DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(value As Integer)
            ' With Minimum 0, Maximum 100 and LargeChange 10, Highest is 91, so setting 200 keeps
            ' 91 and setting -5 keeps 0.
            Dim Kept As Integer = Math.Max(_Minimum, Math.Min(Highest, value))
            ' No repaint or event when clamping leaves the value unchanged.
            If Kept = _Value Then Return
            _Value = Kept
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ' The greatest value: the last screenful starts there.
    Private ReadOnly Property Highest As Integer
        Get
            ' When LargeChange covers the whole range, for example Maximum 5 and LargeChange 10,
            ' this falls back to Minimum, which means nothing can be scrolled.
            Return Math.Max(_Minimum, _Maximum - _LargeChange + 1)
        End Get
    End Property

    ' The length of the track along the bar.
    Private ReadOnly Property Track As Integer
        Get
            Return If(_Orientation = Orientation.Vertical, ClientSize.Height, ClientSize.Width)
        End Get
    End Property

    ' The thumb's start and length along the track, in pixels.
    Private Function Thumb() As KeyValuePair(Of Integer, Integer)
        ' Whole counts the units from Minimum to Maximum inclusive; the floor of 1 keeps the
        ' division defined.
        Dim Whole As Double = Math.Max(1, _Maximum - _Minimum + 1)
        ' The thumb's share of the track matches the share in view, at least 16 pixels but never
        ' longer than the track. With Track 200, LargeChange 10 and Whole 101, the length is
        ' CInt(19.8) = 20.
        Dim Length As Integer = Math.Min(Track, Math.Max(16, CInt(Track * Math.Min(1.0, _LargeChange / Whole))))
        Dim Room As Integer = Track - Length
        ' Continuing the example, Room is 180; Value 45 of Highest 91 gives Start CInt(180 * 45 /
        ' 91) = 89. With nothing to scroll, Start is 0 and the division is skipped.
        Dim Start As Integer = If(Highest = _Minimum, 0, CInt(Room * (_Value - _Minimum) / CDbl(Highest - _Minimum)))
        Return New KeyValuePair(Of Integer, Integer)(Start, Length)
    End Function

    Private Function Along(At As Point) As Integer
        Return If(_Orientation = Orientation.Vertical, At.Y, At.X)
    End Function

    Private _Translucent As Boolean = False
    Private _Tint As Integer = 20

    ''' <summary>Whether the bar shows the desktop's wallpaper behind it, as a translucent pane does.</summary>
    <DefaultValue(False)>
    Public Property Translucent As Boolean
        Get
            Return _Translucent
        End Get
        Set(value As Boolean)
            If _Translucent = value Then Return
            _Translucent = value
            Invalidate()
        End Set
    End Property

    ''' <summary>How much of the back colour lies over the wallpaper when Translucent, 0 (none) to 100 (all).</summary>
    <DefaultValue(20)>
    Public Property Tint As Integer
        Get
            Return _Tint
        End Get
        Set(value As Integer)
            If _Tint = value Then Return
            _Tint = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        If _Translucent Then
            ' When Translucent, WallpaperBackground.Paint draws the background, given the Tint, in
            ' place of the base painting.
            FenreVel.WallpaperBackground.Paint(Me, e, _Tint)
        Else
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Disabled, or with nothing to scroll, only the background is drawn: no track wash and no
        ' thumb.
        If Not Enabled OrElse Highest = _Minimum Then Return
        Dim Spot As KeyValuePair(Of Integer, Integer) = Thumb()
        Dim Across As Integer = If(_Orientation = Orientation.Vertical, ClientSize.Width, ClientSize.Height)
        ' An inset of 2 instead of 3 makes the thumb wider while hovered or dragged.
        Dim Inset As Integer = If(Hovering OrElse Held >= 0, 2, 3)
        ' The thumb is drawn 1 pixel short at each end along the track; the floors of 1 keep the
        ' rectangle valid on a tiny bar.
        Dim Bounds As Rectangle = If(_Orientation = Orientation.Vertical,
                                     New Rectangle(Inset, Spot.Key + 1, Math.Max(1, Across - 2 * Inset), Math.Max(1, Spot.Value - 2)),
                                     New Rectangle(Spot.Key + 1, Inset, Math.Max(1, Spot.Value - 2), Math.Max(1, Across - 2 * Inset)))
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' A faint wash of ForeColor at alpha 24 marks the whole track.
        Using Glass As New SolidBrush(Color.FromArgb(24, ForeColor))
            e.Graphics.FillRectangle(Glass, ClientRectangle)
        End Using
        ' Arcs as wide as the thumb's shorter side round its ends fully, giving a pill shape.
        Dim Round As Integer = Math.Max(1, Math.Min(Bounds.Width, Bounds.Height))
        Using Shape As New GraphicsPath()
            Shape.AddArc(Bounds.X, Bounds.Y, Round, Round, 180, 90)
            Shape.AddArc(Bounds.Right - Round, Bounds.Y, Round, Round, 270, 90)
            Shape.AddArc(Bounds.Right - Round, Bounds.Bottom - Round, Round, Round, 0, 90)
            Shape.AddArc(Bounds.X, Bounds.Bottom - Round, Round, Round, 90, 90)
            Shape.CloseFigure()
            ' Alpha is 160 while dragged, 130 while hovered and 100 at rest.
            Using Fill As New SolidBrush(Color.FromArgb(If(Held >= 0, 160, If(Hovering, 130, 100)), ForeColor))
                e.Graphics.FillPath(Fill, Shape)
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left OrElse Not Enabled Then Return
        Dim Spot As KeyValuePair(Of Integer, Integer) = Thumb()
        Dim Point As Integer = Along(e.Location)
        ' A press before the thumb pages back and one past its end pages forward, each clamped by
        ' the Value setter; a press on the thumb starts a drag.
        If Point < Spot.Key Then
            Value -= _LargeChange
        ElseIf Point >= Spot.Key + Spot.Value Then
            Value += _LargeChange
        Else
            ' Keeping the grab offset stops the thumb from jumping so that its start sits under
            ' the pointer.
            Held = Point - Spot.Key
            ' Capture keeps mouse moves and the release coming here even when the pointer leaves
            ' the bar.
            Capture = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Held < 0 Then Return
        Dim Spot As KeyValuePair(Of Integer, Integer) = Thumb()
        Dim Room As Integer = Track - Spot.Value
        ' Room is 0 when the thumb fills the track, and the division below would be undefined.
        If Room <= 0 Then Return
        ' The inverse of Thumb: Start 89 with Room 180 and Highest 91 gives Round(44.99) = 45, so
        ' the value round-trips.
        Dim Start As Integer = Math.Max(0, Math.Min(Room, Along(e.Location) - Held))
        Value = _Minimum + CInt(Math.Round(Start / CDbl(Room) * (Highest - _Minimum)))
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Only a press that began a drag is ended here; clearing Held also restores the resting
        ' thumb look.
        If Held < 0 Then Return
        Held = -1
        Capture = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        Hovering = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        Hovering = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Repaint so the thumb appears or disappears with Enabled.
        Invalidate()
    End Sub

End Class
