Option Strict On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D

<DefaultEvent("ColorChanged")>
Public Class ColorWheel
    Public Sub New()
        InitializeComponent()
        ' The wheel bitmap is drawn whole on every paint, so double buffering keeps markers from
        ' flickering over it during drags. ResizeRedraw repaints when the control grows or
        ' shrinks.
        DoubleBuffered = True
        ResizeRedraw = True
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

        ' the points that show up on the wheel
        markers.Clear()
        ' Start with one primary marker at hue 0 and full saturation. It matches the _hue and _sat
        ' defaults, so the first sync changes nothing.
        markers.Add(New ColorMarker(0.0, 1.0, True))

        SyncPrimaryHSFromMarker()   ' keep _hue and _sat in sync
        RecalculateMarkers()   ' build the rest based on current harmony
    End Sub

    ' Events
    Public Event ColorChanged(sender As Object, e As EventArgs)

    Private wheelBitmap As Bitmap
    Private wheelRadius As Integer
    Private isDragging As Boolean = False

    ' Color data
    Private _hue As Double = 0.0          ' 0–360, primary hue
    Private _sat As Double = 1.0          ' 0–1, primary saturation
    Private markers As New List(Of ColorMarker)
    Private activeMarker As ColorMarker = Nothing

    ' --- Properties ---
#Region "Properties"

    <Browsable(False)>
    ReadOnly Property Hue As Double
        Get
            Return _hue
        End Get
    End Property

    <Browsable(False)>
    ReadOnly Property Saturation As Double
        Get
            Return _sat
        End Get
    End Property

    ''' <summary>The current selection, full value/brightness. Derived from _hue and _sat.</summary>
    <Browsable(False)>
    ReadOnly Property SelectedColor As Color
        Get
            Return SuperColors.FromHSV(New HsvColor(_hue, _sat, 1.0))
        End Get
    End Property

    ''' <summary>The base (primary) color — full value — for the current collection of markers.</summary>
    <Browsable(False)>
    ReadOnly Property PrimaryColor As Color
        Get
            Dim m = GetPrimaryMarker()
            If m Is Nothing Then Return Color.Empty
            Return SuperColors.FromHSV(New HsvColor(m.Hue, m.Saturation, 1.0))
        End Get
    End Property

    ''' <summary>All harmony colors (including primary), full value, in marker order.</summary>
    <Browsable(False)>
    ReadOnly Property HarmonyColors As IReadOnlyList(Of Color)
        Get
            Dim result As New List(Of Color)(markers.Count)
            For Each m In markers
                result.Add(SuperColors.FromHSV(New HsvColor(m.Hue, m.Saturation, 1.0)))
            Next
            Return result.AsReadOnly()
        End Get
    End Property

#End Region

    ' --- Public API ---
#Region "Public API"

    Public Sub SetPrimaryHueSaturation(NewHue As Double, NewSaturation As Double)
        ' Normalize incoming values (assuming already in canonical 0–360 / 0–1 range)
        _hue = NormalizeHue(NewHue)
        _sat = Clamp01(NewSaturation)

        ' Update primary marker to match
        Dim primary = GetPrimaryMarker()
        If primary IsNot Nothing Then
            primary.Hue = _hue
            primary.Saturation = _sat
        End If

        RecalculateMarkers()
        Invalidate()
        RaiseEvent ColorChanged(Me, EventArgs.Empty)
    End Sub

#End Region

    ' --- Drawing ---
#Region "Drawing"

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        GenerateWheel()
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim size As Integer = Math.Min(Width, Height)
        Dim left As Integer = (Width - size) \ 2
        Dim top As Integer = (Height - size) \ 2

        If wheelBitmap IsNot Nothing Then
            e.Graphics.DrawImage(wheelBitmap, left, top)
        End If

        DrawMarkers(e.Graphics)
    End Sub

    ''' <summary>
    ''' The hue angle and the saturation radius used here must match MarkerToPoint and
    ''' GetHSFromMouse, or markers and clicks drift off the colours beneath them. Each call runs d²
    ''' SetPixel calls.
    ''' </summary>
    Private Sub GenerateWheel()
        ' Below 10 px the previous bitmap and wheelRadius are kept. Until the first successful run
        ' wheelRadius is 0, so every marker is drawn at the centre.
        If Width < 10 OrElse Height < 10 Then Return

        Dim d As Integer = Math.Min(Width, Height)
        wheelRadius = d \ 2
        wheelBitmap?.Dispose()
        wheelBitmap = New Bitmap(d, d)

        Dim cx As Integer = wheelRadius
        Dim cy As Integer = wheelRadius

        For y As Integer = 0 To d - 1
            For x As Integer = 0 To d - 1
                Dim dx As Double = x - cx
                Dim dy As Double = y - cy
                Dim dist As Double = Math.Sqrt(dx * dx + dy * dy)

                If dist <= wheelRadius Then
                    ' Screen y grows downward, so hue increases clockwise from the right-hand
                    ' edge. VB Mod keeps the sign of the dividend, so 360 is added first to map
                    ' Atan2's -180..180 range into 0..360.
                    Dim angle As Double = (Math.Atan2(dy, dx) * 180.0 / Math.PI + 360.0) Mod 360.0
                    Dim sat As Double = dist / wheelRadius
                    wheelBitmap.SetPixel(x, y, SuperColors.FromHSV(New HsvColor(angle, sat, 1.0)))
                Else
                    wheelBitmap.SetPixel(x, y, Color.Transparent)
                End If
            Next
        Next
    End Sub

    Private Sub DrawMarkers(g As Graphics)
        Dim d As Integer = Math.Min(Width, Height)
        Dim left As Integer = (Width - d) \ 2
        Dim top As Integer = (Height - d) \ 2

        g.SmoothingMode = SmoothingMode.AntiAlias

        For Each m In markers
            Dim p As PointF = MarkerToPoint(m)
            Dim size As Integer = If(m.IsPrimary, 12, 10)
            Dim rect As New RectangleF(CSng(p.X + left - size / 2.0), CSng(p.Y + top - size / 2.0), size, size)

            Using pen As New Pen(If(m.IsPrimary, Color.Black, Color.Gray), 2)
                g.DrawEllipse(pen, rect)
            End Using
        Next
    End Sub

    Private Sub UpdateHSFromMouse(pt As Point)
        If activeMarker Is Nothing Then Return

        Dim hs As Tuple(Of Double, Double) = GetHSFromMouse(pt)

        activeMarker.Hue = hs.Item1
        activeMarker.Saturation = hs.Item2

        If activeMarker.IsPrimary Then
            ' keep _hue/_sat in sync for single-color consumers
            SyncPrimaryHSFromMarker()
        End If

        If _harmony <> HarmonyMode.FreeStyle Then
            ' if not freestyle, recalculate all other markers to maintain harmony
            RecalculateMarkers()
        End If

        RaiseEvent ColorChanged(Me, EventArgs.Empty)
        Invalidate()
    End Sub

#End Region

    ' --- Harmony ---
#Region "Harmony"

    Private _harmony As HarmonyMode = HarmonyMode.None

    <Browsable(True), EditorBrowsable(EditorBrowsableState.Always), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Harmony As HarmonyMode
        Get
            Return _harmony
        End Get
        Set(value As HarmonyMode)
            _harmony = value
            _slotMarkers = False ' setting harmony mode exits custom shown-scheme mode
            RecalculateMarkers()
            Invalidate()
            RaiseEvent ColorChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Private _adjacentAngle As Double = 30.0

    <Browsable(True), DefaultValue(30.0)>
    Public Property AdjacentAngle As Double
        Get
            Return _adjacentAngle
        End Get
        Set(value As Double)
            _adjacentAngle = Math.Max(0, Math.Min(180, value))
            If _harmony = HarmonyMode.Adjacent Then
                RecalculateMarkers()
                Invalidate()
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Private _tetradAngle As Double = 90.0

    <Browsable(True), DefaultValue(90.0)>
    Public Property TetradAngle As Double
        Get
            Return _tetradAngle
        End Get
        Set(value As Double)
            _tetradAngle = Math.Max(0, Math.Min(180, value))
            If _harmony = HarmonyMode.Tetradic Then
                RecalculateMarkers()
                Invalidate()
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Private _triadAngle As Double = 60.0

    <Browsable(True), DefaultValue(60.0)>
    Public Property TriadAngle As Double
        Get
            Return _triadAngle
        End Get
        Set(value As Double)
            _triadAngle = Math.Max(0, Math.Min(180, value))
            If _harmony = HarmonyMode.Triadic Then
                RecalculateMarkers()
                Invalidate()
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Sub ShowScheme(Scheme As ColorScheme)
        If Scheme Is Nothing Then Throw New ArgumentNullException(NameOf(Scheme))

        ' Only a Custom scheme leaves the markers tied to slots. That flag decides whether
        ' ToScheme writes slot bases back and whether free markers can be added or removed.
        _slotMarkers = (Scheme.Kind = SchemeKind.Custom)

        Select Case Scheme.Kind
            Case SchemeKind.Custom
                ' let the wheel account for all base colors at once
                _harmony = HarmonyMode.FreeStyle
                markers.Clear()
                ' Markers follow the declaration order of SchemeSlot. Each marker's Slot keeps the
                ' enum value so ToScheme can write it back to the same slot.
                For Each slot As SchemeSlot In [Enum].GetValues(GetType(SchemeSlot))
                    ' Skip slots that aren't set on the incoming scheme
                    Dim baseColor = Scheme.BaseOf(slot)
                    If baseColor Is Nothing Then Continue For

                    ' Primary comes from the scheme's hue/sat directly; others are derived
                    ' from their base colors via HSL
                    Dim hsl As HslColor
                    If slot = SchemeSlot.Primary Then
                        ' The primary is taken from the scheme's own hue and saturation instead of
                        ' converting its base colour. That skips an RGB round trip which could
                        ' shift the values slightly.
                        hsl = New HslColor(Scheme.Hue, Scheme.Saturation, Scheme.Lightness)
                    Else
                        hsl = SuperColors.ToHSL(baseColor.Value)
                    End If

                    ' Slot gives both the order and the identity of the marker
                    markers.Add(New ColorMarker(hsl.H, hsl.S, slot = SchemeSlot.Primary) With {.Slot = CInt(slot)})
                Next
                ' If no slots were populated (unusual), keep the wheel working
                ' with a primary marker from the scheme's top-level hue/sat.
                If markers.Count = 0 Then
                    markers.Add(New ColorMarker(Scheme.Hue, Scheme.Saturation, True) With {.Slot = 0})
                End If

            Case SchemeKind.Adjacent
                _harmony = HarmonyMode.Adjacent
                _adjacentAngle = Math.Max(0, Math.Min(180, Scheme.Angle))

            Case SchemeKind.Complementary
                _harmony = HarmonyMode.Complementary

            Case SchemeKind.Triadic
                _harmony = HarmonyMode.Triadic
                _triadAngle = Math.Max(0, Math.Min(180, Scheme.Angle))

            Case SchemeKind.Tetradic
                _harmony = HarmonyMode.Tetradic
                _tetradAngle = Math.Max(0, Math.Min(180, Scheme.Angle))

            Case Else
                _harmony = HarmonyMode.Monochromatic   ' unrecognized kind — fall back safely
        End Select

        ' In FreeStyle, RecalculateMarkers returns early, so the slot markers built above survive
        ' this call. For other kinds it rebuilds the companions around the existing primary.
        SetPrimaryHueSaturation(Scheme.Hue, Scheme.Saturation)
    End Sub

    Public Function ToScheme(Optional Basis As ColorScheme = Nothing) As ColorScheme
        ' Start from Basis if supplied (preserves all base fields and extras),
        ' or from a fresh default scheme otherwise
        Dim scheme As ColorScheme = If(Basis Is Nothing, New ColorScheme(), Basis.Clone())

        ' This branch runs only while the wheel still shows a Custom scheme. After the Harmony
        ' setter runs, even FreeStyle is saved through the harmony branch with the primary hue and
        ' saturation.
        If _slotMarkers AndAlso _harmony = HarmonyMode.FreeStyle Then
            ' switch back to custom mode: write each visible marker into its slot's base,
            ' but only if it actually differs from the basis — avoids the precision drift
            ' that would otherwise be caused by a color round-trip (Int32 → normalized double
            ' → remainder-based math → different Int32)
            scheme.Kind = SchemeKind.Custom
            For Each m In markers
                ' Markers with Slot -1 (free markers) have no place in a scheme and are not
                ' written.
                If m.Slot >= 0 Then
                    Dim slot As SchemeSlot = CType(m.Slot, SchemeSlot)

                    ' Capture existing base (for lightness fallback)
                    Dim existingBase = scheme.BaseOf(slot)
                    ' Saturation on the wheel has no lightness, so a changed slot keeps the
                    ' lightness of its old base colour. It falls back to the scheme's lightness
                    ' when the slot was empty.
                    Dim existingL As Double = If(existingBase.HasValue,
                    SuperColors.ToHSL(existingBase.Value).L,
                    scheme.Lightness)

                    ' Compare this wheel marker against what the basis already holds.
                    ' If they match, skip the write — avoids colour-round-trip drift
                    ' (Int32 → normalized double → re-quantised Int32)
                    If existingBase.HasValue Then
                        Dim existingHsl As HslColor =
                            If(slot = SchemeSlot.Primary,
                               New HslColor(scheme.Hue, scheme.Saturation, scheme.Lightness),
                               SuperColors.ToHSL(existingBase.Value))

                        ' Both values must match within 1e-6 for the slot to be left untouched. A
                        ' wheel change of either hue or saturation triggers the write.
                        If Math.Abs(existingHsl.H - m.Hue) < 0.000001 AndAlso
                            Math.Abs(existingHsl.S - m.Saturation) < 0.000001 Then
                            Continue For    ' this slot hasn't changed on the wheel
                        End If
                    End If

                    If slot = SchemeSlot.Primary Then
                        scheme.Hue = m.Hue
                        scheme.Saturation = m.Saturation
                    Else
                        scheme.SetBase(slot, SuperColors.FromHSL(New HslColor(m.Hue, m.Saturation, existingL)))
                    End If
                End If
            Next
        Else
            Select Case _harmony
                Case HarmonyMode.Adjacent
                    scheme.Kind = SchemeKind.Adjacent
                    scheme.Angle = _adjacentAngle
                Case HarmonyMode.Complementary
                    scheme.Kind = SchemeKind.Complementary
                    scheme.Angle = 0.0
                Case HarmonyMode.Triadic
                    scheme.Kind = SchemeKind.Triadic
                    scheme.Angle = _triadAngle
                Case HarmonyMode.Tetradic
                    scheme.Kind = SchemeKind.Tetradic
                    scheme.Angle = _tetradAngle
                Case Else
                    scheme.Kind = SchemeKind.Monochromatic
                    scheme.Angle = 0.0
            End Select
            scheme.Hue = _hue
            scheme.Saturation = _sat
        End If

        Return scheme
    End Function

    Private _maxFreeStyleMarkers As Integer = 5

    <Browsable(True), DefaultValue(5)>
    Public Property MaxFreeStyleMarkers As Integer
        Get
            Return _maxFreeStyleMarkers
        End Get
        Set(value As Integer)
            _maxFreeStyleMarkers = Math.Max(1, value)
            If _harmony = HarmonyMode.FreeStyle AndAlso markers.Count > _maxFreeStyleMarkers Then
                ' remove non-primary markers beyond the new cap
                Dim lastMarker As ColorMarker
                ' Trimming stops at the primary marker. If the primary is last in the list, the
                ' count can stay above the new cap.
                Do While markers.Count > _maxFreeStyleMarkers
                    lastMarker = markers.Last
                    If lastMarker Is Nothing OrElse lastMarker.IsPrimary Then Exit Do
                    markers.Remove(lastMarker)
                Loop
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
                Invalidate()
            End If
        End Set
    End Property

    Private _slotMarkers As Boolean = False   ' tracks whether markers are slot-bearing (Custom/FreeStyle path)

    ''' <summary>
    ''' (Re)compute all harmony markers based on the current primary marker (IsPrimary) 
    ''' color and the selected harmony mode.
    ''' </summary>
    Private Sub RecalculateMarkers()

        EnsurePrimaryMarker()
        Dim primary = GetPrimaryMarker()
        If primary Is Nothing Then Return

        ' Keep _hue/_sat aligned with the primary marker
        SyncPrimaryHSFromMarker()

        ' FreeStyle markers are never cleared or regenerated. Only the primary is normalised
        ' above.
        If _harmony = HarmonyMode.FreeStyle Then Return ' the user has complete control

        ' Use the primary's hue/sat as the anchor
        Dim baseHue As Double = primary.Hue
        Dim satB As Double = primary.Saturation

        ' Companion markers are rebuilt from scratch on every call, so any position set on them by
        ' hand is lost. The primary is always first, so it wins hit tests where markers overlap.
        markers.Clear()
        markers.Add(primary)

        Select Case _harmony
            Case HarmonyMode.None
                ' markers stays with just the primary, and _hue/_sat are already aligned — no further work needed

            Case HarmonyMode.Monochromatic
                ' One marker less saturated, one more saturated, same hue
                Dim sDown = Clamp01(satB - 0.35)
                Dim sUp = Clamp01(satB + 0.20)
                If Math.Abs(sDown - satB) > 0.001 Then markers.Add(New ColorMarker(baseHue, sDown, False))
                If Math.Abs(sUp - satB) > 0.001 AndAlso Math.Abs(sUp - sDown) > 0.001 Then
                    markers.Add(New ColorMarker(baseHue, sUp, False))
                End If

            Case HarmonyMode.Adjacent
                ' Example: base 350 and angle 30 give 320 and 20.
                markers.Add(New ColorMarker(NormalizeHue(baseHue - _adjacentAngle), satB, False))
                markers.Add(New ColorMarker(NormalizeHue(baseHue + _adjacentAngle), satB, False))

            Case HarmonyMode.Complementary
                markers.Add(New ColorMarker(NormalizeHue(baseHue + 180.0), satB, False))

            Case HarmonyMode.Triadic
                ' Angles are measured from the complement. The default 60 with base 0 gives 120
                ' and 240, an even triad. An angle of 0 puts both markers on the complement.
                markers.Add(New ColorMarker(NormalizeHue(baseHue + 180.0 - _triadAngle), satB, False))
                markers.Add(New ColorMarker(NormalizeHue(baseHue + 180.0 + _triadAngle), satB, False))

            Case HarmonyMode.Tetradic
                Dim tetrad As Double = _tetradAngle
                ' The default 90 with base 0 gives 90, 180 and 270.
                markers.Add(New ColorMarker(NormalizeHue(baseHue + tetrad), satB, False))
                markers.Add(New ColorMarker(NormalizeHue(baseHue + 180.0), satB, False))
                markers.Add(New ColorMarker(NormalizeHue(baseHue + 180.0 + tetrad), satB, False))
        End Select
    End Sub

    Private Sub EnsurePrimaryMarker()
        If markers.Count = 0 Then
            markers.Add(New ColorMarker(_hue, _sat, True))
        ElseIf markers.FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.IsPrimary) Is Nothing Then
            markers(0).IsPrimary = True
        End If
    End Sub

    Private Function GetPrimaryMarker() As ColorMarker
        Return markers.FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.IsPrimary)
    End Function

    Private Sub SyncPrimaryHSFromMarker()
        Dim primary = GetPrimaryMarker()
        If primary Is Nothing Then Return
        _hue = NormalizeHue(primary.Hue)
        _sat = Clamp01(primary.Saturation)
        ' The marker is written back so that it stays equal to _hue and _sat after wrapping and
        ' clamping.
        primary.Hue = _hue
        primary.Saturation = _sat
    End Sub

    Private Function GetHSFromMouse(pt As Point) As Tuple(Of Double, Double)
        If wheelRadius <= 0 Then
            ' if the wheel hasn't been generated yet, generate it now; if that still
            ' yields no radius, return zeros to avoid divide-by-zero
            GenerateWheel()
            ' A (0, 0) result means hue 0 and no saturation, so the marker lands at the centre.
            If wheelRadius <= 0 Then Return Tuple.Create(0.0, 0.0)
        End If

        Dim d As Integer = Math.Min(Width, Height)
        Dim left As Integer = (Width - d) \ 2
        Dim top As Integer = (Height - d) \ 2

        Dim centerX As Double = d / 2.0
        Dim centerY As Double = d / 2.0

        Dim x As Double = pt.X - left
        Dim y As Double = pt.Y - top

        Dim dx As Double = x - centerX
        Dim dy As Double = y - centerY

        Dim angle As Double = Math.Atan2(dy, dx) ' -pi..pi
        Dim dist As Double = Math.Sqrt(dx * dx + dy * dy)

        Dim hue As Double = NormalizeHue(angle * 180.0 / Math.PI)
        ' Points beyond the rim clamp to saturation 1, so dragging outside the wheel keeps the
        ' marker on the edge.
        Dim sat As Double = Clamp01(dist / wheelRadius)

        Return Tuple.Create(hue, sat)
    End Function

    Private Function NormalizeHue(h As Double) As Double
        ' Example: -30 Mod 360 is -30 in VB, which then becomes 330. 400 becomes 40.
        Dim r = h Mod 360.0
        If r < 0 Then r += 360.0
        Return r
    End Function

    Private Function Clamp01(v As Double) As Double
        If v < 0 Then Return 0
        If v > 1 Then Return 1
        Return v
    End Function

    ''' <summary>
    ''' Returns the location (relative to the wheel's top-left corner) of the given color marker on the wheel.
    ''' </summary>
    ''' <param name="m">The color marker (hue and saturation determine position)</param>
    Private Function MarkerToPoint(m As ColorMarker) As PointF
        Dim size As Integer = Math.Min(Width, Height)
        Dim cx As Single = size / 2.0F
        Dim cy As Single = size / 2.0F

        Dim angle As Double = m.Hue * Math.PI / 180.0
        Dim dist As Double = m.Saturation * wheelRadius

        Return New PointF(CSng(cx + dist * Math.Cos(angle)),
                 CSng(cy + dist * Math.Sin(angle)))
    End Function

#End Region

    ' --- Mouse ---
#Region "Mouse"

    ' Track where on the active marker we grabbed, so we preserve the grab-offset
    Private grabX As Integer = 0
    Private grabY As Integer = 0

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The grab offset is added back so the marker centre, not the cursor, follows the mouse.
        ' The marker does not jump to the cursor when a drag begins.
        If isDragging AndAlso (e.Button And MouseButtons.Left) = MouseButtons.Left Then
            UpdateHSFromMouse(New Point(e.X + grabX, e.Y + grabY))
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Right-click on a free-style (non-primary) marker removes it
        If e.Button = MouseButtons.Right AndAlso _harmony = HarmonyMode.FreeStyle AndAlso Not _slotMarkers Then
            Dim hit = HitTestMarker(e.Location)
            If hit IsNot Nothing AndAlso Not hit.IsPrimary Then
                markers.Remove(hit)
                activeMarker = Nothing
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
                Invalidate()
                Return
            End If
        ElseIf e.Button = MouseButtons.Left Then

            isDragging = False
            grabX = 0
            grabY = 0

            ' If we're on a marker, grab it (create offset so we maintain grab-offset)
            ' Otherwise, if we're on the color disc, behave according to harmony mode
            activeMarker = HitTestMarker(e.Location)
            If activeMarker IsNot Nothing Then
                ' In harmony modes only the primary can be dragged. Companions are recomputed from
                ' it, so a click on one selects it without moving it.
                isDragging = (_harmony = HarmonyMode.FreeStyle OrElse activeMarker.IsPrimary)
                If isDragging Then
                    Capture = True
                    Dim center As Point = MarkerOnControl(activeMarker)
                    grabX = center.X - e.X
                    grabY = center.Y - e.Y
                End If
            ElseIf OnDisc(e.Location) Then
                If _harmony = HarmonyMode.FreeStyle Then
                    ' FreeStyle allows up to the cap; in other modes a new marker would conflict with the harmony.
                    If Not _slotMarkers Then
                        ' FreeStyle: add up to N markers, with the first being the primary.
                        If markers.Count < Math.Max(1, _maxFreeStyleMarkers) Then
                            Dim hs As Tuple(Of Double, Double) = GetHSFromMouse(e.Location)
                            Dim m As New ColorMarker(hs.Item1, hs.Item2, False)
                            markers.Add(m)
                            activeMarker = m
                            isDragging = True
                            Capture = True
                            RaiseEvent ColorChanged(Me, EventArgs.Empty)
                            Invalidate()
                            Return
                        End If
                    Else
                        ' Viewing a specific ColorScheme, cannot add markers beyond the assigned slots.
                        ' Find the lowest free slot (1–3); the primary occupies slot 0.
                        Dim free As Integer = -1
                        ' Slots 1 to 3 are tried in order. When all are taken the click does
                        ' nothing.
                        For s As Integer = 1 To 3
                            If Not markers.Any(Function(m) m.Slot = s) Then
                                free = s
                                Exit For
                            End If
                        Next
                        If free > 0 Then
                            Dim hs As Tuple(Of Double, Double) = GetHSFromMouse(e.Location)
                            Dim m As New ColorMarker(hs.Item1, hs.Item2, False) With {.Slot = free}
                            markers.Add(m)
                            activeMarker = m
                            isDragging = True
                            Capture = True
                            RaiseEvent ColorChanged(Me, EventArgs.Empty)
                            Invalidate()
                        End If
                    End If
                Else
                    ' Any other harmony mode: clicking on the disc moves the primary marker
                    ' and lets the others follow.
                    activeMarker = GetPrimaryMarker()
                    isDragging = True
                    Capture = True
                    ' The primary jumps to the clicked point at once, and the drag continues from
                    ' there with no grab offset.
                    UpdateHSFromMouse(e.Location)
                End If
            End If
        End If
    End Sub

    Private Function OnDisc(pt As Point) As Boolean
        Dim d As Integer = Math.Min(Width, Height)
        If d <= 0 Then Return False

        ' Use the same centre and effective radius
        ' as DrawMarkers/HitTestMarker and the wheel gradient.
        Dim dx As Double = pt.X - (Width - d) \ 2 - d / 2.0
        Dim dy As Double = pt.Y - (Height - d) \ 2 - d / 2.0

        ' Allow a 2-pixel slop so edge-pixels never slip through
        Return Math.Sqrt(dx * dx + dy * dy) <= d \ 2 + 2
    End Function

    Private Function MarkerOnControl(m As ColorMarker) As Point
        Dim d As Integer = Math.Min(Width, Height)
        Dim p As PointF = MarkerToPoint(m)
        Return New Point(CInt(p.X) + (Width - d) \ 2,
                         CInt(p.Y) + (Height - d) \ 2)
    End Function

    Private Function HitTestMarker(pt As Point) As ColorMarker
        Dim d As Integer = Math.Min(Width, Height)
        Dim offX As Integer = (Width - d) \ 2
        Dim offY As Integer = (Height - d) \ 2

        For Each m In markers
            Dim p As PointF = MarkerToPoint(m)
            ' The hit radius is 10 px and the first match in list order wins.
            If Math.Sqrt(Math.Pow(pt.X - (p.X + offX), 2) + Math.Pow(pt.Y - (p.Y + offY), 2)) <= 10 Then
                Return m
            End If
        Next
        Return Nothing
    End Function

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            isDragging = False
            Capture = False
            ' Releasing the button raises no event. Every change was already reported while
            ' dragging.
            activeMarker = Nothing
        End If
    End Sub

#End Region

#Region "Color Helpers"

    ' Convert hue sector to RGB (assumes p/q/t already computed for the sector)
    ' q = bright component
    ' p = starting gradient level
    ' t = gradient coordinate
    Private Shared Function HueToRGB(p As Double, q As Double, t As Double) As Double
        If t < 0 Then t += 1.0
        If t > 1 Then t -= 1.0

        If t < 1.0 / 6.0 Then
            Return p + (q - p) * 6.0 * t
        ElseIf t < 1.0 / 2.0 Then
            Return q
        ElseIf t < 2.0 / 3.0 Then
            Return p + (q - p) * (2.0 / 3.0 - t) * 6.0
        Else
            Return p
        End If
    End Function

#End Region


End Class
