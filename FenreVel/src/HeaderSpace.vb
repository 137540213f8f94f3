' Header strip controls drawn by hand: an abstract part with placement, tooltip, height and mouse
' hooks, and a check box and a slider built on it. Each part draws itself inside Bounds, which its
' owner sets, and takes mouse calls in the same coordinates. Changed, raised through OnChanged,
' means the part's look has changed, while Toggled and ValueChanged report a change made by the
' user. The slider only follows MouseMove after a MouseDown inside its bar, until MouseUp.
Imports System.Drawing.Drawing2D
Imports System.Globalization

''' <summary>One control drawn in a header strip.</summary>
Public MustInherit Class HeaderPart
    Public Event Changed()

    ''' <summary>Where the owner places the part.</summary>
    Public Property Bounds As Rectangle
    ''' <summary>Tooltip text for the part.</summary>
    Public Property Tip As String = ""

    ''' <summary>Height the part needs in the header.</summary>
    Public Overridable ReadOnly Property RowHeight As Integer
        Get
            Return 16
        End Get
    End Property

    ''' <summary>A press on the part; True when the part takes it.</summary>
    Public Overridable Function MouseDown(at As Point) As Boolean
        Return False
    End Function

    Public Overridable Sub MouseMove(at As Point)
    End Sub

    Public Overridable Sub MouseUp(at As Point)
    End Sub

    Public Overridable Sub DoubleClick(at As Point)
    End Sub

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise Changed, so subclasses call this instead.
    ''' </summary>
    Protected Sub OnChanged()
        RaiseEvent Changed()
    End Sub

    ''' <summary>Draws the part with its current values.</summary>
    Public MustOverride Sub Draw(g As Graphics, font As Font, ink As Color)
End Class

''' <summary>A check box with a caption in the header; any click on it flips it.</summary>
Public Class HeaderToggle
    Inherits HeaderPart

    Public Event Toggled

    Private ReadOnly _Caption As String
    Private _Checked As Boolean

    Public Sub New(newCaption As String, Optional ByVal newChecked As Boolean = False)
        _Caption = If(newCaption, "")
        _Checked = newChecked
    End Sub

    Public Property Checked() As Boolean
        Get
            Return _Checked
        End Get
        Set(value As Boolean)
            ' Setting the same value raises nothing, and this setter never raises Toggled, so a
            ' change made in code is not reported as a user toggle.
            If value = _Checked Then Return
            _Checked = value
            OnChanged()
        End Set
    End Property

    ''' <summary>
    ''' With Bounds 20 high at top 0, the box spans rows 4 to 16.
    ''' </summary>
    Private Function Box() As Rectangle
        ' Box at the left of the part, centred vertically
        Return New Rectangle(Bounds.Left, Bounds.Top + (Bounds.Height - 12) \ 2, 12, 12)
    End Function

    Public Overrides Sub Draw(g As Graphics, font As Font, ink As Color)
        Dim BoxAt = Box()
        Using Line = New Pen(Color.FromArgb(150, 150, 150))
            g.DrawRectangle(Line, BoxAt)
        End Using
        If _Checked Then
            ' The smoothing mode is restored after the tick so later drawing on the same Graphics
            ' is unchanged.
            Dim Was = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using Tick = New Pen(Color.FromArgb(120, 210, 130), 2.0F)
                g.DrawLines(Tick, {
                    New Point(BoxAt.Left + 2, BoxAt.Top + 6),
                    New Point(BoxAt.Left + 5, BoxAt.Top + 9),
                    New Point(BoxAt.Left + 10, BoxAt.Top + 2)})
            End Using
            g.SmoothingMode = Was
        End If
        ' The caption starts 5 pixels right of the box, with its width kept at 0 or more, and is
        ' drawn grey while unchecked.
        TextRenderer.DrawText(g, _Caption, font,
            New Rectangle(BoxAt.Right + 5, Bounds.Top, Math.Max(0, Bounds.Right - BoxAt.Right - 5), Bounds.Height),
            If(_Checked, ink, Color.FromArgb(150, 150, 150)),
            TextFormatFlags.Left Or TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
    End Sub

    ''' <summary>
    ''' Flipping the field rather than going through Checked means every press raises Changed and
    ''' then Toggled, and every press is taken.
    ''' </summary>
    Public Overrides Function MouseDown(at As Point) As Boolean
        ' Anywhere on the part (the box too)
        _Checked = Not _Checked
        OnChanged()
        RaiseEvent Toggled()
        Return True
    End Function
End Class

''' <summary>A slider in the header, built with a range and a usual value;
''' double click returns it to the usual value.</summary>
Public Class HeaderSlider
    Inherits HeaderPart

    Public Event ValueChanged()
    Private ReadOnly _Caption As String
    Private ReadOnly _Minimum As Double
    Private ReadOnly _Maximum As Double
    Private ReadOnly _Usual As Double
    Private ReadOnly _Format As Func(Of Double, String)

    Public Sub New(newCaption As String, newMinimum As Double, newMaximum As Double, newUsual As Double,
                   Optional ByVal newFormat As Func(Of Double, String) = Nothing)
        _Caption = If(newCaption, "")
        _Minimum = newMinimum
        ' A maximum below the minimum is raised to it, and the usual value is clamped; range 0 to
        ' -5 with usual 3 becomes 0 to 0 with usual 0.
        _Maximum = Math.Max(newMinimum, newMaximum)
        _Usual = Math.Max(_Minimum, Math.Min(_Maximum, newUsual))
        ' Start usual
        _Value = _Usual
        _Format = newFormat
    End Sub

    Private _Value As Double
    Public Property Value() As Double
        Get
            Return _Value
        End Get
        Set(newValue As Double)
            ' Kept in range
            Dim Stops = Math.Max(_Minimum, Math.Min(_Maximum, newValue))
            If Stops = _Value Then Return
            _Value = Stops
            OnChanged()
        End Set
    End Property

    Private Dragging As Boolean = False
    Private Const CaptionWidth As Integer = 30 ' Space kept for the caption

    Private Function Layer() As Rectangle
        ' The bar starts 30 pixels in and leaves 6 at the right, at least 1 wide; Bounds 136 wide
        ' at left 0 gives a bar from 30, 100 wide.
        Return New Rectangle(Bounds.Left + CaptionWidth, Bounds.Top, Math.Max(1, Bounds.Width - CaptionWidth - 6), Bounds.Height)
    End Function

    Private Function ValueAt(X As Integer) As Double
        ' X becomes a fraction of the bar clamped to 0..1, then scaled to the range; with that bar
        ' and range 0 to 2, X = 80 gives 1.0.
        Dim Frac = Math.Max(0.0R, Math.Min(1.0R, CDbl(X - Layer().Left) / Math.Max(1, Layer().Width)))
        Return _Minimum + Frac * (_Maximum - _Minimum)
    End Function

    Private Function XOf(At As Double) As Integer
        Dim Rect = Layer()
        ' An empty range puts every value at the left end, which avoids dividing by zero.
        If _Maximum <= _Minimum Then Return Rect.Left
        Return Rect.Left + CInt((At - _Minimum) / (_Maximum - _Minimum) * Rect.Width)
    End Function

    Public Overrides Sub Draw(g As Graphics, font As Font, ink As Color)
        ' While dragging, the live value replaces the caption, using the given format or invariant
        ' "0.##", so 1.5 shows "1.5" and 2 shows "2".
        Dim Caption = If(Dragging, If(_Format Is Nothing, _Value.ToString("0.##", CultureInfo.InvariantCulture), _Format(_Value)), _Caption)
        TextRenderer.DrawText(g, Caption, font, New Rectangle(Bounds.Left, Bounds.Top, 36, Bounds.Height),
                              If(Dragging, ink, Color.FromArgb(150, 150, 150)),
                              TextFormatFlags.Left Or TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        ' Smooth bar, usual mark across it
        Dim Rect = Layer()
        Dim Mid = Rect.Top + Rect.Height \ 2
        Dim Was = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using Line = New Pen(Color.FromArgb(90, 90, 90), 3.0F)
            g.DrawLine(Line, Rect.Left, Mid, Rect.Right, Mid)
        End Using
        Using Stress = New Pen(Color.FromArgb(140, 140, 140), 1.0F)
            g.DrawLine(Stress, XOf(_Usual), Mid - 4, XOf(_Usual), Mid + 4)
        End Using
        Dim Grip = XOf(_Value)
        Using Pawn = New SolidBrush(If(Dragging, Color.White, Color.FromArgb(200, 200, 200)))
            g.FillEllipse(Pawn, Grip - 5, Mid - 5, 10, 10)
        End Using
        g.SmoothingMode = Was
    End Sub

    Public Overrides Function MouseDown(at As Point) As Boolean
        ' Presses outside the bar, including on the caption, are refused and start no drag.
        If Not Layer().Contains(at) Then Return False
        Dragging = True
        SetFrom(at.X)
        Return True
    End Function

    Public Overrides Sub MouseMove(at As Point)
        ' Follows the mouse even when it leaves the bar
        If Dragging Then SetFrom(at.X)
    End Sub

    Public Overrides Sub MouseUp(at As Point)
        ' Raising Changed after clearing Dragging lets the caption return to grey text;
        ' ValueChanged is not raised, as SetFrom already reported each change.
        Dragging = False
        OnChanged()
    End Sub

    Public Overrides Sub DoubleClick(at As Point)
        If Not Layer().Contains(at) Then Return
        Dim Was = _Value
        ' Going through the setter keeps the reset clamped and raises Changed only when the value
        ' moves.
        Value = _Usual
        If _Value <> Was Then RaiseEvent ValueChanged()
    End Sub

    Private Sub SetFrom(X As Integer)
        Dim Was = _Value
        Value = ValueAt(X)
        If _Value <> Was Then RaiseEvent ValueChanged()
        ' Changed is raised even when the value stays, so every drag step signals a redraw of the
        ' live caption.
        OnChanged()
    End Sub
End Class
