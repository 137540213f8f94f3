Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles

''' <summary>
''' Small slider bar whose thumb is clamped.
''' </summary>
<DesignerCategory("Code")>
Public Class VolLevel : Inherits ToolStripItem
    ''' <summary>
    ''' Raised after the value changes.
    ''' </summary>
    Public Event ValueChanged As EventHandler

    ''' <summary>
    ''' Start of the range.
    ''' </summary>
    <DefaultValue(0)>
    Public Property Minimum As Integer
        Get
            Return _Minimum
        End Get
        Set(ByVal value As Integer)
            ' Minimum is stored before Maximum is checked, so the pull-up below always
            ' compares against the new floor.
            _Minimum = value

            ' Maximum must be >= Minimum; raising the floor lifts the ceiling
            ' with it so the pair stays orderly.
            If _Maximum < _Minimum Then _Maximum = _Minimum

            ' Restating the level forces Value back inside the narrowed run.
            Me.Value = _Value
            ' The repaint runs even when Value is left unchanged, because the thumb's X still
            ' shifts once the range changes.
            Invalidate()
        End Set
    End Property
    Private _Minimum As Integer = 0

    ''' <summary>
    ''' End of the range.
    ''' </summary>
    <DefaultValue(100)>
    Public Property Maximum As Integer
        Get
            Return _Maximum
        End Get
        Set(ByVal value As Integer)
            _Maximum = value

            ' Lowering the ceiling drops the floor with it so Minimum never
            ' overtakes Maximum; the stored run stays orderly.
            If _Minimum > _Maximum Then _Minimum = _Maximum

            ' Restating the level clamps a Value that now sits past the
            ' narrowed ceiling.
            Me.Value = _Value
            Invalidate()
        End Set
    End Property
    Private _Maximum As Integer = 100

    ''' <summary>
    ''' Current thumb position, kept between Minimum and Maximum.
    ''' </summary>
    <DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(ByVal NewValue As Integer)
            ' A requested level outside the present run is held to the near
            ' limit, so Value always rests inside [Minimum, Maximum].
            Dim clamped As Integer = Math.Max(_Minimum, Math.Min(_Maximum, NewValue))
            ' An unchanged level neither repaints nor raises ValueChanged. So a range change
            ' that leaves Value inside the range stays silent, and stepping at either end does
            ' nothing.
            If clamped = _Value Then Exit Property

            _Value = clamped

            Invalidate()
            ' The value is stored and the repaint queued before handlers run, so a handler
            ' reading Value sees the new level.
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property
    Private _Value As Integer = 0

    Private Dragging As Boolean = False
    Private Const ThumbWidth As Integer = 11
    Private Const ThumbHeight As Integer = 20

    ''' <summary>
    ''' Steps one place apart; read and applied by holders.
    ''' </summary>
    <DefaultValue(1)>
    Public Property SmallChange As Integer
        Get
            Return _SmallChange
        End Get
        Set(ByVal value As Integer)
            _SmallChange = value
        End Set
    End Property
    Private _SmallChange As Integer

    ''' <summary>
    ''' Steps ten places apart; read and applied by holders.
    ''' </summary>
    <DefaultValue(10)>
    Public Property LargeChange As Integer
        Get
            Return _LargeChange
        End Get
        Set(ByVal value As Integer)
            _LargeChange = value
        End Set
    End Property
    Private _LargeChange As Integer

    ''' <summary>
    ''' Sets up the bar at its default reach and leveling step.
    ''' </summary>
    Public Sub New()
        ' The backing fields have no initializer and would start at 0. These lines bring them
        ' in line with the DefaultValue attributes.
        SmallChange = 1
        LargeChange = 10   ' A few passes wider than the single-pass step

        ' Our own Paint below draws the whole bar, so it keeps the size
        ' given here; the thumb sits centered in whatever room there is.
        AutoSize = False
        ' The Run trim reserves 7 pixels at each side. At 90 wide that leaves a 75-pixel
        ' trail.
        Size = New Size(90, 26)
    End Sub

    ''' <summary>
    ''' The bar's own preferred reach, echoing the Size given in New so
    ''' layout always has a figure to hand.
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        ' The constraint is ignored, so the strip never stretches or shrinks the bar; only
        ' Size changes its reach.
        Return Size
    End Function

    '' Truncate the beginning and end of the bar so the start of the thumb
    '' will align with the beginning of the bar, and end with the end of the
    '' bar.
    Private Function Run() As (Trim As Integer, [End] As Integer)
        ' With Width 90 this gives (7, 82). Any Width below 16 still gives an End of Trim + 1,
        ' so the run is always at least one pixel.
        Dim Truncating As Integer = 7, RightEnd As Integer = Width - Truncating - 1
        Return (Truncating, System.Math.Max(Truncating + 1, RightEnd))
    End Function

    '' Find X count according to Level.
    Private Function XOf(ByVal Level As Integer) As Integer
        ' With Width 90, Minimum 0, Maximum 100 and Level 50, this is 7 + CInt(50 * 75 / 100)
        ' = 7 + 38 = 45.
        Dim BeginX As Integer, EndX As Integer, Graduation As (Trim As Integer, [End] As Integer) = Run()
        BeginX = Graduation.Trim : EndX = Graduation.[End]
        If _Maximum = _Minimum Then Return BeginX  ' single-point range, no run to span

        '' X = Offset + (((Level - Minimal) * Runs) / Total_of_Trail)
        Return BeginX + CInt(((Level - _Minimum) * (EndX - BeginX)) / (_Maximum - _Minimum))
    End Function

    '' Find level according to X count.
    Private Function LevelAt(ByVal X As Integer) As Integer
        ' Set up the bar's run
        Dim BeginX As Integer, EndX As Integer, Graduation As (Trim As Integer, [End] As Integer) = Run()
        BeginX = Graduation.Trim : EndX = Graduation.[End]
        If EndX <= BeginX Then Return _Minimum ' zero-width guard

        '' The requested X tracks the cursor and so may lie outside the bar;
        '' its fraction of the run is held to the ends, so a press at or
        '' before BeginX yields _Minimum and one at or beyond EndX yields
        '' _Maximum, and the conversion below never projects past them.
        Dim RunShifted As Integer = EndX - BeginX
        ' With Width 90 and X = 44 the ratio is 37 / 75 = 0.493, which gives level 49.
        Dim Ratio As Double = Math.Max(0.0, Math.Min(1.0, CDbl(X - BeginX) / RunShifted))

        '' Position = Minimal + Ratio * (Maximum - Minimal)
        Return _Minimum + CInt(Ratio * (_Maximum - _Minimum))
    End Function

    '' ----------------------------------------------------
    '' Draws the trail and thumb directly so the bar's real
    '' bounds set its reach, and the thumb sits tucked from
    '' Top and Bottom at whatever height we choose.
    '' ----------------------------------------------------
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim G As Graphics = e.Graphics
        ' Integer division: a Height of 26 puts the trail on rows 11 to 14 and the thumb on
        ' rows 3 to 22.
        Dim Center As Integer = Height \ 2  ' vertical center of the bar

        Dim Graduation As (Trim As Integer, [End] As Integer) = Run()

        ' The thumb is drawn 5 pixels either side of XOf. At Width 90 it therefore spans 2 to
        ' 12 at Minimum and 77 to 87 at Maximum, so the 7-pixel trim keeps it inside the bar.
        Dim TrailBounds As New Rectangle(Graduation.Trim, Center - 2, Graduation.[End] - Graduation.Trim, 4)

        '' Center (X Count) * Value, Top (Y Count), Width, Height
        Dim ThumbBounds As New Rectangle(XOf(_Value) - (ThumbWidth \ 2), Center - (ThumbHeight \ 2), ThumbWidth, ThumbHeight)

        ' Without visual styles the renderer is unavailable, so a classic sunken trail and
        ' raised thumb are drawn instead.
        If TrackBarRenderer.IsSupported Then
            TrackBarRenderer.DrawHorizontalTrack(G, TrailBounds)
            ' Disabled outranks pressed, and pressed outranks hot.
            Dim ThumbState As TrackBarThumbState =
                If(Not Enabled, TrackBarThumbState.Disabled,
                If(Dragging, TrackBarThumbState.Pressed,
                If(Selected, TrackBarThumbState.Hot, TrackBarThumbState.Normal)))
            TrackBarRenderer.DrawHorizontalThumb(G, ThumbBounds, ThumbState)
        Else
            ControlPaint.DrawBorder3D(G, TrailBounds, Border3DStyle.Sunken)
            Using GripBrush As New SolidBrush(If(Enabled, SystemColors.Control, SystemColors.ControlLight))
                G.FillRectangle(GripBrush, ThumbBounds)
            End Using
            ControlPaint.DrawBorder3D(G, ThumbBounds, Border3DStyle.Raised)
        End If
    End Sub

    '' The owning item supplies mouse input through these overrides, since a
    '' ToolStripItem has no child window to receive the mouse input itself.
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        '' Only the primary button drags, so a secondary click at the thumb
        '' does not take hold.
        If e.Button <> MouseButtons.Left Then Exit Sub
        ' Take hold and level the thumb to the press.
        Dragging = True
        ' Value repaints only on a change. The Invalidate after it still shows the pressed
        ' thumb when the press lands on the current level.
        Value = LevelAt(e.X)
        Invalidate()
    End Sub

    '' Keeps the thumb trailing the cursor while the button stays held.
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        '' Movement only levels the thumb while the drag is held and the
        '' primary button is still down.
        If Dragging AndAlso (Control.MouseButtons And MouseButtons.Left) = MouseButtons.Left Then Value = LevelAt(e.X)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Any button coming up ends the drag and clears the pressed look.
        Dragging = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)

        '' A pointer that slips out while the button is held must not end
        '' the drag; the drag ends only once the button has come up.
        If (Control.MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then Dragging = False
        ' This repaint drops the hot look once the pointer leaves.
        Invalidate()
    End Sub

    '' Arrow keys and Page keys move the thumb; Home and End jump to the ends.
    '' Other keys go to the base handling.
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' A disabled bar lets every key pass through untouched.
        If Not Enabled Then Return MyBase.ProcessDialogKey(keyData)

        ' Masking with KeyCode drops the modifiers, so Shift or Ctrl with an arrow still
        ' steps.
        Select Case (keyData And Keys.KeyCode)
            ' The Value setter clamps, so stepping past an end stops there. Returning True
            ' marks the key as handled, so the strip does not move focus.
            Case Keys.Left, Keys.Down : Value -= SmallChange : Return True
            Case Keys.Right, Keys.Up : Value += SmallChange : Return True
            Case Keys.PageDown : Value -= LargeChange : Return True
            Case Keys.PageUp : Value += LargeChange : Return True
            Case Keys.Home : Value = _Minimum : Return True
            Case Keys.End : Value = _Maximum : Return True
            Case Else : Return MyBase.ProcessDialogKey(keyData)
        End Select
    End Function
End Class
