' Paints an audio arrangement as a time ruler above stacked layer rows: each row has a header with
' toggles and volume and pan sliders, and a lane where clip peaks and any live take are drawn.
' Horizontal view state is First (the leftmost lane frame) and PerPixel (frames per screen pixel),
' and vertical state is ScrollY. XOf/FrameAt and TopOf/LayerAt convert between that state and
' pixels, and painting and hit testing go through them. Mouse input runs in three exclusive modes
' (slider drag, clip-edge trim, selection drag): OnMouseDown picks the mode, OnMouseMove updates
' it, and OnMouseUp ends it, raising mix and trim requests as events instead of changing the
' project. Project_ stays Nothing until Show_ runs, and painting, hit testing and most queries
' read it, so Show_ must be called first.
Imports System.ComponentModel
Imports FenreVel

''' <summary>
''' Draws a <see cref="AudioProject"/> as one row per layer, split by channel:
''' each layer has a labelled header and a lane, and each source clip is drawn
''' from the source's peaks as they stand, so drawing never waits on the disk.
''' Clicking sets the caret, dragging selects, the wheel scrolls and ctrl
''' zooms. Mix changes and trims are asked for through events.
''' </summary>
<DesignerCategory("Code")>
Public NotInheritable Class WaveformView
  Inherits Control
  Implements ILayerSurface

  ''' <summary>
  ''' The arrangement being shown; it is replaced as a whole by Show_ and never edited here.
  ''' </summary>
  Private Project_ As AudioProject
  ''' <summary>
  ''' Supplies the peak set for a source; when it returns Nothing, the clip is drawn as a flat line.
  ''' </summary>
  Private PeaksOf As Func(Of AudioSource, PeakSet)
  ''' <summary>
  ''' Peaks of the take being recorded. LiveFrames reports how many frames have arrived, counted at
  ''' the take's own rate, which LiveInProject converts to project frames.
  ''' </summary>
  Private Live_ As PeakSet
  Private LiveFrames As Func(Of Long)
  Private LiveLayer As Integer
  ''' <summary>
  ''' Project frame where the live take starts; a negative value means it is appended at the live
  ''' layer's current end.
  ''' </summary>
  Private LiveAt As Long
  ''' <summary>
  ''' Re-evaluated on each call, so an appended take follows the layer's length: with LiveAt = -1
  ''' and a layer 96000 frames long, the take starts at 96000.
  ''' </summary>
  Private Function LiveStart() As Long
    Return If(LiveAt < 0, Project_.LayerLength(LiveLayer), LiveAt)
  End Function

  ''' <summary>
  ''' First frame shown at the lane's left edge (pixel HeaderWidth); ScrollTo and ZoomTo keep it at
  ''' 0 or above.
  ''' </summary>
  Private First As Long
  ''' <summary>
  ''' Frames per screen pixel. The default of 64 at 48 kHz gives 750 pixels per second;
  ''' LeastPerPixel bounds zooming in.
  ''' </summary>
  Private PerPixel As Double = 64
  ''' <summary>
  ''' Vertical pixel offset of the layer rows, kept within 0..MostScroll().
  ''' </summary>
  Private ScrollY As Integer
  ''' <summary>
  ''' Selection in project frames. Select_ keeps SelFrom &lt;= SelTo, and equal ends mean a caret
  ''' rather than a range.
  ''' </summary>
  Private SelFrom As Long
  Private SelTo As Long
  ''' <summary>
  ''' Fixed end of a shift-extended or dragged selection; the other end follows the pointer or the
  ''' arrow keys.
  ''' </summary>
  Private Anchor As Long
  Private Dragging As Boolean
  ''' <summary>
  ''' Indices of the chosen layers, kept sorted. Show_ and SelectLayers keep the set from being left
  ''' empty.
  ''' </summary>
  Private ReadOnly Chosen As New SortedSet(Of Integer)
  ''' <summary>
  ''' Layer a shift range or drag range of layers is counted from.
  ''' </summary>
  Private AnchorLayer As Integer
  ''' <summary>
  ''' Layer whose volume or pan slider is being dragged, or -1. SliderValue is shown while dragging
  ''' and only sent through MixAsked on mouse up.
  ''' </summary>
  Private SliderLayer As Integer = -1
  Private SliderIsPan As Boolean
  Private SliderValue As Double
  ''' <summary>
  ''' Layer whose clip edge is being trimmed, or -1. TrimFrom is the edge's starting frame, TrimTo
  ''' is where it is dragged to, and TrimTo stays within TrimLeast..TrimMost.
  ''' </summary>
  Private TrimLayer As Integer = -1
  Private TrimAtEnd As Boolean
  Private TrimFrom As Long
  Private TrimTo As Long
  Private TrimLeast As Long
  Private TrimMost As Long

  ''' <summary>
  ''' Pixel tolerance for grabbing a clip edge, also used for snapping a dragged edge.
  ''' </summary>
  Private Const EdgeReach As Integer = 5
  ''' <summary>
  ''' Playhead frame; a negative value hides it, and snapping in DragEdge skips it.
  ''' </summary>
  Private Head As Long = -1

  ''' <summary>
  ''' The ruler strip occupies the top RulerHeight pixels and the header column occupies the left
  ''' HeaderWidth pixels. Lanes start at x = HeaderWidth, and each row's height is kept between
  ''' LeastLayerHeight and MostLayerHeight.
  ''' </summary>
  Private Const RulerHeight As Integer = 26
  Private Const HeaderWidth As Integer = 150
  Private Const LeastLayerHeight As Integer = 110
  Private Const MostLayerHeight As Integer = 360

  ''' <summary>
  ''' LeastPerPixel limits zooming in; LoudestVolume is the volume at the slider's right end.
  ''' </summary>
  Private Const LeastPerPixel As Double = 8
  Private Const LoudestVolume As Double = 2
  ''' <summary>
  ''' Candidate ruler spacings in seconds, in ascending order; PaintRuler takes the first one that
  ''' leaves at least 80 pixels between ticks.
  ''' </summary>
  Private Shared ReadOnly Steps As Double() = {0.001, 0.002, 0.005, 0.01, 0.02, 0.05, 0.1, 0.2, 0.5, 1,
    2, 5, 10, 15, 30, 60, 120, 300, 600, 900, 1800, 3600}

  ''' <summary>
  ''' Repaint timer that OnPaint starts or stops at its end, depending on AnyGrowing.
  ''' </summary>
  Private WithEvents Growing As Timer
  ''' <summary>
  ''' Cleared at the start of each paint and set by PaintClip and PaintLive, so only what the latest
  ''' paint drew decides whether the timer runs.
  ''' </summary>
  Private AnyGrowing As Boolean

  Friend Event SelectionChanged() Implements ILayerSurface.SelectionChanged
  Friend Event ViewChanged() Implements ILayerSurface.ViewChanged
  ''' <summary>
  ''' What is "exclude", "include", "volume" or "pan". Toggles send 1 to turn on and 0 to turn off;
  ''' the sliders send their value.
  ''' </summary>
  Friend Event MixAsked(ByVal Layer As Integer, ByVal What As String, ByVal Where As Double) Implements ILayerSurface.MixAsked
  Friend Event LayerMenuAsked(ByVal Layer As Integer, ByVal At As Point, ByVal OnSelection As Boolean) Implements ILayerSurface.LayerMenuAsked
  Friend Event TrimAsked(ByVal Layer As Integer, ByVal AtEnd As Boolean, ByVal From As Long, ByVal [To] As Long) Implements ILayerSurface.TrimAsked

  ''' <summary>
  ''' Only invalidates; the paint that follows decides whether the timer keeps running.
  ''' </summary>
  Private Sub Growing_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Growing.Tick
    Invalidate()
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      HeaderTips.Dispose()
      Growing.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  ''' <summary>
  ''' One tooltip serves the whole control. HeaderTipShown holds its current text, so SetToolTip is
  ''' only called when that text changes.
  ''' </summary>
  Private ReadOnly HeaderTips As New ToolTip()
  Private HeaderTipShown As String

  Friend Event StepAsked(ByVal S As AudioStep) Implements ILayerSurface.StepAsked
  Friend Event FilesDropped(Paths As String(), Layer As Integer, At As Long) Implements ILayerSurface.FilesDropped
  Friend Event StretchAsked(ByVal MomentId As String, ByVal Start As Long, ByVal Length As Long) Implements ILayerSurface.StretchAsked
  Friend Event Said(ByVal Note As String) Implements ILayerSurface.Said

  ''' <summary>Shows an arrangement; <paramref name="Peaks"/> works out a source's peaks.</summary>
  Friend Sub Show_(ByVal Project As AudioProject, ByVal Peaks As Func(Of AudioSource, PeakSet))
    ' A Nothing project is replaced by a blank 48000 Hz two-channel one, and a Nothing lookup by
    ' one that returns Nothing, so each clip then paints as a flat line.
    Project_ = If(Project, AudioProject.Blank(48000, 2))
    Me.PeaksOf = If(Peaks, Function(S As AudioSource) As PeakSet
                             Return Nothing
                           End Function)

    ' Clamps the selection to the longer of the project length and the frame count LiveFrames
    ' reports, so after an edit that shortens the project the selection does not point past the
    ' content.
    Dim Stretch As Long = Math.Max(Project_.Length, If(Me.LiveFrames Is Nothing, 0, Me.LiveFrames()))
    SelFrom = Math.Min(SelFrom, Stretch)
    SelTo = Math.Min(SelTo, Stretch)
    ' Drops chosen layers that no longer exist and falls back to layer 0, keeping the chosen set
    ' non-empty.
    Chosen.RemoveWhere(Function(T As Integer) T >= Project_.Layers.Count)
    If Chosen.Count = 0 Then Chosen.Add(0)
    AnchorLayer = Math.Min(AnchorLayer, Project_.Layers.Count - 1)
    ' Layer count and row height can change with the new project, so the vertical offset is
    ' clamped again.
    ScrollY = Math.Max(0, Math.Min(ScrollY, MostScroll()))

    Invalidate()
    RaiseEvent ViewChanged()
  End Sub
  Private Sub ILayerSurface_Show_(ByVal Project As AudioProject, ByVal Peaks As Func(Of AudioSource, PeakSet)) Implements ILayerSurface.Show_
    Me.Show_(Project, Peaks)
  End Sub

  ''' <summary>Puts a live take on the layer it is recording into, from <paramref name="At"/> (default: the layer's end). <paramref name="Frames"/> gives how much of it has come in.</summary>
  Friend Sub ShowLive(ByVal Take As PeakSet, ByVal Frames As Func(Of Long), Optional ByVal Layer As Integer = 0, Optional ByVal At As Long = -1)
    ' Only stores the take. PaintLive draws it and keeps the repaint timer running while it grows.
    Me.Live_ = Take
    Me.LiveFrames = Frames
    Me.LiveLayer = Layer
    Me.LiveAt = At
    Invalidate()
    RaiseEvent ViewChanged()
  End Sub

  Private Sub ILayerSurface_ShowLive(ByVal Take As PeakSet, ByVal Frames As Func(Of Long), Optional ByVal Layer As Integer = 0, Optional ByVal At As Long = -1) Implements ILayerSurface.ShowLive
    Me.ShowLive(Take, Frames, Layer, At)
  End Sub

  Friend Sub MovePlayhead(ByVal Frame As Long)
    ' Skipping an unchanged frame avoids a repaint when the playhead is reported at the same
    ' position again.
    If Frame = Me.Head Then Return
    Me.Head = Frame
    Invalidate()
  End Sub

  Private Sub ILayerSurface_MovePlayhead(ByVal Frame As Long) Implements ILayerSurface.MovePlayhead
    Me.MovePlayhead(Frame)
  End Sub

  Friend Function TotalFrames() As Long
    ' Extends the timeline to the end of a live take. For example, with the take appended at 96000
    ' and 48000 frames received at the project rate, the result is 144000 whenever the project is
    ' shorter than that.
    Return Math.Max(Project_.Length, If(Live_ Is Nothing OrElse LiveFrames Is Nothing, 0, LiveStart() + LiveInProject()))
  End Function
  Private Function ILayerSurface_TotalFrames() As Long Implements ILayerSurface.TotalFrames
    Return Me.TotalFrames()
  End Function

  Private Function LiveInProject() As Long
    If Live_ Is Nothing OrElse LiveFrames Is Nothing Then Return 0
    Dim Fresh As Long = LiveFrames()
    ' A take rate of zero or below is treated as equal to the project rate rather than divided by.
    If Live_.Rate = Project_.Rate OrElse Live_.Rate <= 0 Then Return Fresh
    ' Rescales the received frames to project frames; for example, 44100 frames taken at 44100 Hz
    ' into a 48000 Hz project become 48000.
    Return CLng(Fresh * (Project_.Rate / Live_.Rate))
  End Function

  Private Function LaneWidth() As Integer
    ' Never below 1, so the divisions in ZoomTo, ZoomFit and ZoomSelection never divide by zero.
    Return Math.Max(1, ClientSize.Width - HeaderWidth)
  End Function

  Friend Function FirstFrame() As Long
    Return First
  End Function
  Private Function ILayerSurface_FirstFrame() As Long Implements ILayerSurface.FirstFrame
    Return Me.FirstFrame()
  End Function
  Friend Function FramesPerPixel() As Double
    Return PerPixel
  End Function
  Private Function ILayerSurface_FramesPerPixel() As Double Implements ILayerSurface.FramesPerPixel
    Return Me.FramesPerPixel()
  End Function
  Friend Function VisibleFrames() As Long
    ' For example, an 850-pixel lane at 64 frames per pixel shows 54400 frames.
    Return CLng(LaneWidth() * PerPixel)
  End Function
  Private Function ILayerSurface_VisibleFrames() As Long Implements ILayerSurface.VisibleFrames
    Return Me.VisibleFrames()
  End Function

  Friend Sub ScrollTo(ByVal Frame As Long)
    ' First can go no further than the point where a quarter of a view's worth of content is still
    ' shown. With 480000 total frames and 54400 visible, that limit is 466400.
    Dim NewFirst As Long = Math.Max(0, Math.Min(Frame, Math.Max(0, TotalFrames() - VisibleFrames() \ 4)))
    If NewFirst = First Then Return
    First = NewFirst
    Invalidate()
    RaiseEvent ViewChanged()
  End Sub
  Private Sub ILayerSurface_ScrollTo(ByVal Frame As Long) Implements ILayerSurface.ScrollTo
    Me.ScrollTo(Frame)
  End Sub

  Friend Sub ZoomTo(ByVal NewPerPixel As Double, ByVal Anchor_ As Long)
    ' Zooming out is limited to the point where the whole timeline fills a quarter of the lane,
    ' and the limit is never less than 4 × LeastPerPixel = 32.
    Dim Most As Double = Math.Max(LeastPerPixel * 4, TotalFrames() / LaneWidth() * 4)
    Dim Hard As Double = Math.Max(LeastPerPixel, Math.Min(NewPerPixel, Most))
    ' Tiny differences are ignored, so repeated clamped zooms raise no ViewChanged.
    If Math.Abs(Hard - PerPixel) < 0.0001 Then Return

    ' Grip is the anchor's pixel offset into the lane, and the next two lines keep that frame
    ' under the same pixel. For example, with First 10000, PerPixel 64 and anchor 16400, Grip is
    ' 100; zooming to 96 gives First = 16400 − 9600 = 6800.
    Dim Grip As Double = (Anchor_ - First) / PerPixel
    PerPixel = Hard
    First = Math.Max(0, CLng(Anchor_ - Grip * PerPixel))
    Invalidate()
    RaiseEvent ViewChanged()
  End Sub
  Private Sub ILayerSurface_ZoomTo(ByVal NewPerPixel As Double, ByVal Anchor_ As Long) Implements ILayerSurface.ZoomTo
    Me.ZoomTo(NewPerPixel, Anchor_)
  End Sub

  Friend Sub ZoomFit()
    ' Fits at least one second of frames, with 4% extra room. For example, 480000 frames on an
    ' 850-pixel lane give about 587.3 frames per pixel.
    Dim Stretch As Long = Math.Max(TotalFrames(), CLng(Project_.Rate))
    PerPixel = Math.Max(LeastPerPixel, Stretch * 1.04 / LaneWidth())
    First = 0
    Invalidate()
    RaiseEvent ViewChanged()
  End Sub
  Private Sub ILayerSurface_ZoomFit() Implements ILayerSurface.ZoomFit
    Me.ZoomFit()
  End Sub

  Friend Sub ZoomSelection()
    ' A selection shorter than 2 frames falls back to ZoomFit. This zoom does not go through
    ' ZoomTo, so ZoomTo's zoom-out limit is not applied here.
    If SelTo - SelFrom < 2 Then ZoomFit() : Return
    PerPixel = Math.Max(LeastPerPixel, (SelTo - SelFrom) * 1.04 / LaneWidth())
    ' Starts 2% of the selection's span before its start; since the lane shows 104% of the span,
    ' about 2% is left on each side.
    First = Math.Max(0, SelFrom - CLng((SelTo - SelFrom) * 0.02))
    Invalidate()
    RaiseEvent ViewChanged()
  End Sub
  Private Sub ILayerSurface_ZoomSelection() Implements ILayerSurface.ZoomSelection
    Me.ZoomSelection()
  End Sub

  Friend Sub EnsureVisible(ByVal Frame As Long)
    ' A frame off to the left ends up an eighth of the way into the view, and one off to the right
    ' ends up seven eighths of the way in. Frames already in view cause no scrolling.
    If Frame < First Then
      ScrollTo(Frame - VisibleFrames() \ 8)
    ElseIf Frame > First + VisibleFrames() Then
      ScrollTo(Frame - VisibleFrames() * 7 \ 8)
    End If
  End Sub
  Private Sub ILayerSurface_EnsureVisible(ByVal Frame As Long) Implements ILayerSurface.EnsureVisible
    Me.EnsureVisible(Frame)
  End Sub

  Private Function FrameAt(ByVal X As Integer) As Long
    ' Pixels in the header give frames before First, and the clamp turns them into 0 when First is
    ' 0. Results are also capped at TotalFrames().
    Dim F As Long = First + CLng((X - HeaderWidth) * PerPixel)
    Return Math.Max(0, Math.Min(F, Math.Max(TotalFrames(), 0)))
  End Function

  Private Function XOf(ByVal Frame As Long) As Single
    ' Not clamped, so the result can lie in the header or past the right edge; callers compare it
    ' with HeaderWidth and ClientSize.Width themselves.
    Return CSng(HeaderWidth + (Frame - First) / PerPixel)
  End Function

  ''' <summary>The height of one layer's lane in pixels.</summary>
  Private Function LayerHeight() As Integer
    ' Shares the space below the ruler evenly among the layers. For example, a 560-pixel client
    ' leaves 534 pixels, giving 178 each for 3 layers; 10 layers would get 53 each, which is
    ' raised to 110, so vertical scrolling is then needed.
    Dim Fits As Integer = Math.Max(1, ClientSize.Height - RulerHeight)
    Return Math.Max(LeastLayerHeight, Math.Min(MostLayerHeight, Fits \ Math.Max(1, Project_.Layers.Count)))
  End Function
  Friend Function ContentHeight() As Integer
    Return LayerHeight() * Project_.Layers.Count
  End Function
  Private Function ILayerSurface_ContentHeight() As Integer Implements ILayerSurface.ContentHeight
    Return Me.ContentHeight()
  End Function

  Friend Function ViewHeight() As Integer
    Return Math.Max(1, ClientSize.Height - RulerHeight)
  End Function
  Private Function ILayerSurface_ViewHeight() As Integer Implements ILayerSurface.ViewHeight
    Return Me.ViewHeight()
  End Function
  Friend Function Scrolled() As Integer
    Return ScrollY
  End Function
  Private Function ILayerSurface_Scrolled() As Integer Implements ILayerSurface.Scrolled
    Return Me.Scrolled()
  End Function
  Private Function MostScroll() As Integer
    ' Zero when all rows fit, which lets OnMouseWheel use the wheel for horizontal scrolling
    ' instead.
    Return Math.Max(0, ContentHeight() - ViewHeight())
  End Function

  Friend Sub ScrollDown(ByVal Pixels As Integer)
    ' Pixels is the new absolute offset, not a distance, so callers pass ScrollY plus or minus a
    ' step.
    Dim NewY As Integer = Math.Max(0, Math.Min(Pixels, MostScroll()))
    If NewY = ScrollY Then Return
    ScrollY = NewY
    Invalidate()
    RaiseEvent ViewChanged()
  End Sub
  Private Sub ILayerSurface_ScrollDown(ByVal Pixels As Integer) Implements ILayerSurface.ScrollDown
    Me.ScrollDown(Pixels)
  End Sub

  Private Function TopOf(ByVal Layer As Integer) As Integer
    ' Can be negative, or lie under the ruler, for rows scrolled out of view.
    Return RulerHeight + Layer * LayerHeight() - ScrollY
  End Function

  ''' <summary>The layer a pixel lies in, -1 if none.</summary>
  Private Function LayerAt(ByVal Y As Integer) As Integer
    If Y < RulerHeight Then Return -1
    ' Adding ScrollY turns a screen y into a content y before dividing by the row height.
    Dim Layer As Integer = (Y - RulerHeight + ScrollY) \ LayerHeight()
    Return If(Layer >= 0 AndAlso Layer < Project_.Layers.Count, Layer, -1)
  End Function

  Friend Sub EnsureLayerVisible(ByVal Layer As Integer)
    ' Scrolls as little as possible: a row above the view is aligned to the top, and a row below
    ' it is aligned to the bottom.
    Dim At As Integer = Layer * LayerHeight()
    If At < ScrollY Then
      ScrollDown(At)
    ElseIf At + LayerHeight() > ScrollY + ViewHeight() Then
      ScrollDown(At + LayerHeight() - ViewHeight())
    End If
  End Sub
  Private Sub ILayerSurface_EnsureLayerVisible(ByVal Layer As Integer) Implements ILayerSurface.EnsureLayerVisible
    Me.EnsureLayerVisible(Layer)
  End Sub

  Friend Function Selection() As (From As Long, [To] As Long)
    Return (SelFrom, SelTo)
  End Function
  Private Function ILayerSurface_Selection() As (Start As Long, [End] As Long) Implements ILayerSurface.Selection
    Return Me.Selection()
  End Function

  Friend Sub Select_(ByVal From_ As Long, ByVal To_ As Long)
    ' Orders the two ends and raises each to at least 0; the upper end is not clamped here.
    ' SelectionChanged is raised only when something changed.
    Dim NewFrom As Long = Math.Max(0, Math.Min(From_, To_))
    Dim NewTo As Long = Math.Max(0, Math.Max(From_, To_))
    If NewFrom = SelFrom AndAlso NewTo = SelTo Then Return
    SelFrom = NewFrom
    SelTo = NewTo
    Invalidate()
    RaiseEvent SelectionChanged()
  End Sub
  Private Sub ILayerSurface_Select_(ByVal From_ As Long, ByVal To_ As Long) Implements ILayerSurface.Select_
    Me.Select_(From_, To_)
  End Sub
  Friend Sub SelectAll()
    ' Uses the project length only, so a live take still recording is not included.
    Select_(0, Project_.Length)
  End Sub
  Private Sub ILayerSurface_SelectAll() Implements ILayerSurface.SelectAll
    Me.SelectAll()
  End Sub

  ''' <summary>The chosen layers, in ascending order; there is always at least one.</summary>
  Friend Function SelectedLayers() As List(Of Integer)
    Return Chosen.ToList()
  End Function
  Private Function ILayerSurface_SelectedLayers() As List(Of Integer) Implements ILayerSurface.SelectedLayers
    Return Me.SelectedLayers()
  End Function

  ''' <summary>Chooses those layers; ones out of range are dropped, and layer 0 is chosen if none is left.</summary>
  Friend Sub SelectLayers(ByVal Layers As IEnumerable(Of Integer))
    ' Layers is read once; a Nothing argument counts as empty, and duplicates collapse in the set.
    Dim NewOnes As New SortedSet(Of Integer)(If(Layers, Array.Empty(Of Integer)()).Where(Function(T As Integer) T >= 0 AndAlso T < Project_.Layers.Count))
    If NewOnes.Count = 0 Then NewOnes.Add(0)
    ' No repaint or event when the chosen set stays the same.
    If NewOnes.SetEquals(Chosen) Then Return
    Chosen.Clear()
    ' Chosen is a ReadOnly field, so its contents are replaced in place.
    For Each One As Integer In NewOnes : Chosen.Add(One) : Next
    Invalidate()
    RaiseEvent SelectionChanged()
  End Sub
  Private Sub ILayerSurface_SelectLayers(ByVal Layers As IEnumerable(Of Integer)) Implements ILayerSurface.SelectLayers
    Me.SelectLayers(Layers)
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
    Dim G As Graphics = e.Graphics
    G.Clear(BackColor)
    ' Reset here so that only clips and takes drawn in this paint keep the timer alive.
    AnyGrowing = False

    Dim LaneHeight As Integer = LayerHeight()
    ' Clipping to the area under the ruler keeps rows that are scrolled partly up from drawing
    ' over it.
    G.SetClip(New Rectangle(0, RulerHeight, ClientSize.Width, Math.Max(1, ClientSize.Height - RulerHeight)))
    For Layer As Integer = 0 To Project_.Layers.Count - 1
      Dim Top As Integer = TopOf(Layer)
      ' Rows entirely above the ruler or below the client area are skipped.
      If Top + LaneHeight < RulerHeight OrElse Top > ClientSize.Height Then Continue For
      PaintLane(G, Layer, Top, LaneHeight)
      PaintHeader(G, Layer, Top, LaneHeight)
    Next
    ' The selection and trim overlays are drawn after all rows, so they sit on top of the
    ' waveforms.
    PaintSelection(G)
    PaintTrim(G)
    G.ResetClip()

    ' The ruler is drawn after the clip is reset, so it covers any row content above RulerHeight.
    PaintRuler(G)
    If AnyGrowing AndAlso Not Growing.Enabled Then Growing.Start()
    If Not AnyGrowing AndAlso Growing.Enabled Then Growing.Stop()

    ' The playhead is drawn last, from inside the ruler at y = 20 down to the bottom, so it
    ' crosses every row.
    If Head >= 0 Then
      Dim Point As Single = XOf(Head)
      If Point >= HeaderWidth AndAlso Point <= ClientSize.Width Then
        Using Line As New Pen(Color.Crimson, 1.5F)
          G.DrawLine(Line, Point, 20, Point, ClientSize.Height)
        End Using
      End If
    End If

    ' The hint appears only when the project has no sound and no take is being recorded.
    If Not Project_.HasSound AndAlso Live_ Is Nothing Then
      TextRenderer.DrawText(G, "Nothing recorded yet. Choose an input and press Record.", Font,
        New Rectangle(HeaderWidth, RulerHeight, LaneWidth(), ClientSize.Height - RulerHeight), SystemColors.GrayText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End If
  End Sub

  ''' <summary>Draws one layer's lane: its highlight when chosen, a centre line per channel, the clips, and the live take if it records into this layer.</summary>
  Private Sub PaintLane(ByVal G As Graphics, ByVal Layer As Integer, ByVal Top As Integer, ByVal Height As Integer)
    ' The channel count is raised to at least 1. FrameHeight is the height of one channel row, at
    ' least 10 pixels; for example, a 178-pixel lane with 2 channels gives 89.
    Dim Channels As Integer = Math.Max(1, Project_.Channels)
    Dim FrameHeight As Integer = Math.Max(10, Height \ Channels)

    If Chosen.Contains(Layer) Then
      Using Chosen As New SolidBrush(Color.FromArgb(246, 249, 253))
        G.FillRectangle(Chosen, HeaderWidth, Top, LaneWidth(), Height)
      End Using
    End If
    For Row As Integer = 0 To Channels - 1
      Dim Line As Integer = Top + Row * FrameHeight
      ' One centre line per channel row, which is the zero line for that channel's waveform.
      Using Separator As New Pen(Color.FromArgb(225, 225, 225))
        G.DrawLine(Separator, HeaderWidth, Line + FrameHeight \ 2, ClientSize.Width, Line + FrameHeight \ 2)
      End Using
    Next
    Using Stripe As New Pen(Color.FromArgb(190, 190, 190))
      G.DrawLine(Stripe, HeaderWidth, Top + Height - 1, ClientSize.Width, Top + Height - 1)
    End Using

    ' Clips lie end to end, so each clip's start frame is the sum of the lengths before it;
    ' LayerFrom accumulates that sum.
    Dim LayerFrom As Long = 0
    For Each One As AudioClip In Project_.Layers(Layer).Clips
      ' Draws a clip only if it overlaps the visible frame range.
      If LayerFrom + One.Length >= First AndAlso LayerFrom <= First + VisibleFrames() Then
        PaintClip(G, LayerFrom, One, Top, FrameHeight, Channels)
      End If
      LayerFrom += One.Length
      ' The loop stops once the running start passes the right edge, since every later clip starts
      ' even further right.
      If LayerFrom > First + VisibleFrames() Then Exit For
    Next

    ' The live take is drawn over the clips of the layer it records into.
    If Live_ IsNot Nothing AndAlso LiveFrames IsNot Nothing AndAlso Layer = LiveLayer Then
      PaintLive(G, LiveStart(), Top, FrameHeight, Channels)
    End If
  End Sub

  Private Sub PaintHeader(ByVal G As Graphics, ByVal Layer As Integer, ByVal Top As Integer, ByVal Height As Integer)
    Dim That As AudioLayer = Project_.Layers(Layer)
    Dim Chosen As Boolean = Me.Chosen.Contains(Layer)
    Using Back As New SolidBrush(If(Chosen, Color.FromArgb(214, 228, 245), Color.FromArgb(240, 240, 240)))
      G.FillRectangle(Back, 0, Top, HeaderWidth, Height)
    End Using
    Using Separator As New Pen(Color.FromArgb(190, 190, 190))
      G.DrawLine(Separator, 0, Top + Height - 1, HeaderWidth, Top + Height - 1)
      G.DrawLine(Separator, HeaderWidth - 1, Top, HeaderWidth - 1, Top + Height)
    End Using

    ' The layer's name is greyed when Project_.IsHeard reports the layer as not heard.
    TextRenderer.DrawText(G, That.Name, Font, New Rectangle(8, Top + 4, 134, 18),
      If(Project_.IsHeard(Layer), Color.Black, Color.Gray), TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis)
    PaintToggle(G, ExcludeBox(Top), "Exclude", That.Excluded)
    PaintToggle(G, IncludeBox(Top), "Include", That.Included)

    ' During a drag the header shows the dragged value instead of the stored one, so the knob
    ' follows the pointer before MixAsked commits it.
    Dim Volume As Double = If(SliderLayer = Layer AndAlso Not SliderIsPan, SliderValue, That.Volume)
    Dim Pan As Double = If(SliderLayer = Layer AndAlso SliderIsPan, SliderValue, That.Pan)
    ' Volume 0..LoudestVolume maps to 0..1, so volume 1 sits halfway along. Pan −1..1 maps to
    ' 0..1, and the pan slider is only shown for more than one channel.
    PaintSlider(G, VolumeBar(Top), Volume / LoudestVolume, "Volume")
    If Project_.Channels > 1 Then PaintSlider(G, PanBar(Top), (Pan + 1) / 2, "Pan")
  End Sub

  ''' <summary>
  ''' HeaderDown and HeaderTipFor hit-test these same rectangles, so what is drawn and what is
  ''' clicked always agree.
  ''' </summary>
  Private Shared Function ExcludeBox(ByVal Top As Integer) As Rectangle
    Return New Rectangle(8, Top + 26, 62, 20)
  End Function
  Private Shared Function IncludeBox(ByVal Top As Integer) As Rectangle
    Return New Rectangle(76, Top + 26, 62, 20)
  End Function
  Private Shared Function VolumeBar(ByVal Top As Integer) As Rectangle
    Return New Rectangle(10, Top + 64, 124, 12)
  End Function
  Private Shared Function PanBar(ByVal Top As Integer) As Rectangle
    Return New Rectangle(10, Top + 92, 124, 12)
  End Function

  Private Sub PaintToggle(ByVal G As Graphics, ByVal Box As Rectangle, ByVal Caption As String, ByVal Lit As Boolean)
    Dim Toggle As New FenreVel.HeaderToggle(Caption, Lit) With {.Bounds = Box}
    Toggle.Draw(G, Me.Font, Color.Black)
  End Sub

  ''' <summary>One of the header's sliders, <paramref name="Where"/> going from 0 to 1, with its caption 15 pixels above the bar.</summary>
  Private Sub PaintSlider(ByVal G As Graphics, ByVal Bar As Rectangle, ByVal Where As Double, ByVal Caption As String)
    TextRenderer.DrawText(G, Caption, Font, New Point(Bar.X, Bar.Y - 15),
      Color.DimGray, TextFormatFlags.NoPadding)
    Dim Mid As Integer = Bar.Y + Bar.Height \ 2
    Using Groove As New Pen(Color.FromArgb(160, 160, 160), 3)
      G.DrawLine(Groove, Bar.X, Mid, Bar.Right, Mid)
    End Using
    ' The position is clamped to 0..1 first. For example, Where 0.5 on the 124-pixel bar puts the
    ' knob's centre 62 pixels from the bar's left end.
    Dim At As Integer = Bar.X + CInt(Math.Max(0, Math.Min(1, Where)) * Bar.Width)
    Using Knob As New SolidBrush(Color.FromArgb(70, 110, 170))
      G.FillRectangle(Knob, At - 4, Bar.Y, 8, Bar.Height)
    End Using
  End Sub

  Private Sub PaintClip(ByVal G As Graphics, ByVal At As Long, ByVal One As AudioClip,
    ByVal Top As Integer, ByVal LaneHeight As Integer, ByVal Lanes As Integer)
    ' The clip's pixel span, cut to the visible lane; if nothing of it is visible, LastPixel <
    ' FirstPixel and nothing is drawn.
    Dim FirstPixel As Integer = Math.Max(HeaderWidth, CInt(Math.Floor(XOf(At))))
    Dim LastPixel As Integer = Math.Min(ClientSize.Width - 1, CInt(Math.Ceiling(XOf(At + One.Length))))
    If LastPixel < FirstPixel Then Return

    ' Silent clips get no background block or edges, only the grey line drawn further down.
    If Not One.IsSilence Then
      ' The block covers all channel rows of the lane.
      Dim LaneBottom As Integer = LaneHeight * Lanes - 1
      Using Block As New SolidBrush(Color.FromArgb(232, 240, 250))
        G.FillRectangle(Block, FirstPixel, Top, LastPixel - FirstPixel + 1, LaneBottom)
      End Using
      Using Edges As New Pen(Color.FromArgb(110, 140, 185))
        ' An edge line is drawn only where the clip really starts or ends on screen, not where it
        ' is cut off at the lane's border.
        If XOf(At) >= HeaderWidth Then G.DrawLine(Edges, FirstPixel, Top, FirstPixel, Top + LaneBottom)
        If XOf(At + One.Length) <= ClientSize.Width Then G.DrawLine(Edges, LastPixel, Top, LastPixel, Top + LaneBottom)
      End Using
    End If

    Dim Width As Integer = LastPixel - FirstPixel + 1
    Dim Source As AudioSource = If(One.IsSilence, Nothing, Project_.SourceOf(One.SourceId))

    Dim Peaks As PeakSet = If(Source Is Nothing, Nothing, PeaksOf(Source))
    ' Peaks that are still filling in keep the repaint timer going.
    If Peaks IsNot Nothing AndAlso Not Peaks.IsComplete Then AnyGrowing = True

    For Row As Integer = 0 To Lanes - 1
      Dim MidLine As Single = Top + Row * LaneHeight + LaneHeight / 2
      Dim Half As Single = LaneHeight / 2 - 3
      ' Without peaks, a silent clip is drawn as a grey centre line and a sounding clip as an
      ' orange-red one.
      If Peaks Is Nothing Then
        Using Stand As New Pen(If(One.IsSilence, Color.FromArgb(120, 120, 120), Color.OrangeRed))
          G.DrawLine(Stand, FirstPixel, MidLine, LastPixel, MidLine)
        End Using
        Continue For
      End If

      ' Convert turns project frames into source frames.
      Dim Convert As Double = Source.Rate / Project_.Rate
      ' The source frame under the first drawn pixel: the clip's Start offset plus the
      ' project-frame distance from the clip's start to that pixel, scaled. For example, with At
      ' 0, First 48000, FirstPixel at the lane edge and Start 0, a 44100 Hz source in a 48000 Hz
      ' project gives 48000 × 0.91875 = 44100.
      Dim From As Double = (One.Start + (First + (FirstPixel - HeaderWidth) * PerPixel - At)) * Convert
      ' One column per pixel, each covering PerPixel × Convert source frames.
      Dim Columns As PeakSet.Column() = Peaks.Columns(Row, From, PerPixel * Convert, Width)
      Using Line As New Pen(Color.FromArgb(46, 105, 170))
        For X As Integer = 0 To Width - 1
          If Not Columns(X).Known Then Continue For
          ' The clip's gain at that pixel's frame offset within the clip scales the peaks before
          ' they are clamped to −1..1.
          Dim Put As Single = CSng(One.GainAt(CLng(First + (FirstPixel - HeaderWidth + X) * PerPixel - At)))
          Dim High As Single = Math.Max(-1, Math.Min(1, Columns(X).High * Put))
          Dim Low As Single = Math.Max(-1, Math.Min(1, Columns(X).Low * Put))
          Dim YHigh As Single = MidLine - High * Half
          Dim YLow As Single = MidLine - Low * Half
          ' Every known column is at least one pixel tall, so near-silent stretches still show.
          If YLow - YHigh < 1 Then YLow = YHigh + 1
          G.DrawLine(Line, FirstPixel + X, YHigh, FirstPixel + X, YLow)
        Next
      End Using
    Next
  End Sub

  ''' <summary>Draws the part of the live take already taken in (<see cref="LiveInProject"/>) from <paramref name="At"/>, one row per channel.</summary>
  Private Sub PaintLive(ByVal G As Graphics, ByVal At As Long, ByVal Top As Integer, ByVal LaneHeight As Integer, ByVal Lanes As Integer)
    Dim Length As Long = LiveInProject()
    ' Returns only when nothing has arrived and the take holds no frames; otherwise the timer is
    ' kept running even if the take is off screen.
    If Length <= 0 AndAlso Live_.Frames <= 0 Then Return
    AnyGrowing = True
    ' No drawing if the received part lies wholly outside the visible frames.
    If At + Length < First OrElse At > First + VisibleFrames() Then Return
    Dim From As Integer = Math.Max(HeaderWidth, CInt(Math.Floor(XOf(At))))
    Dim [Until] As Integer = Math.Min(ClientSize.Width - 1, CInt(Math.Ceiling(XOf(At + Length))))
    If [Until] < From Then Return
    Dim Width As Integer = [Until] - From + 1
    ' Convert turns project frames into take frames, with the project rate raised to at least 1.
    Dim Convert As Double = Live_.Rate / Math.Max(1, Project_.Rate)
    For Row As Integer = 0 To Lanes - 1
      Dim MidLine As Single = Top + Row * LaneHeight + LaneHeight / 2
      Dim Half As Single = LaneHeight / 2 - 3
      ' The offset is measured from the take's start At, and no gain is applied, unlike clips.
      Dim Columns As PeakSet.Column() = Live_.Columns(Row, (First + (From - HeaderWidth) * PerPixel - At) * Convert, PerPixel * Convert, Width)
      Using Line As New Pen(Color.FromArgb(200, 60, 60))
        For X As Integer = 0 To Width - 1
          If Not Columns(X).Known Then Continue For
          Dim YHigh As Single = MidLine - Math.Max(-1, Math.Min(1, Columns(X).High)) * Half
          Dim YLow As Single = MidLine - Math.Max(-1, Math.Min(1, Columns(X).Low)) * Half
          If YLow - YHigh < 1 Then YLow = YHigh + 1
          G.DrawLine(Line, From + X, YHigh, From + X, YLow)
        Next
      End Using
    Next
  End Sub

  ''' <summary>The line where a clip edge is being pulled to, with its time.</summary>
  Private Sub PaintTrim(ByVal G As Graphics)
    ' Shows where the trimmed edge would go: a full-height line on the layer and its time to the
    ' millisecond, since a gap of 0.001 gives three decimals.
    If TrimLayer < 0 Then Return
    Dim X As Single = XOf(TrimTo)
    If X < HeaderWidth OrElse X > ClientSize.Width Then Return
    Dim Head As Integer = TopOf(TrimLayer)
    Using Line As New Pen(Color.DarkOrange, 2)
      G.DrawLine(Line, X, Head, X, Head + LayerHeight())
    End Using
    TextRenderer.DrawText(G, Stamp(TrimTo / Math.Max(1, Project_.Rate), 0.001),
      Font, New Point(CInt(X) + 4, Head + 3), Color.DarkOrange, TextFormatFlags.NoPadding)
  End Sub

  Private Sub PaintSelection(ByVal G As Graphics)
    Dim LaneHeight As Integer = LayerHeight()
    ' A range is tinted only on the chosen layers, while a caret is a single black line across
    ' every row.
    If SelTo > SelFrom Then
      Dim From As Single = Math.Max(HeaderWidth, XOf(SelFrom))
      Dim Till As Single = Math.Min(ClientSize.Width, XOf(SelTo))
      If Till <= From Then Return
      ' The alpha of 70 lets the waveforms show through the tint.
      Using Paint As New SolidBrush(Color.FromArgb(70, 0, 120, 215))
        For Each Layer As Integer In Chosen
          G.FillRectangle(Paint, From, TopOf(Layer), Till - From, LaneHeight)
        Next
      End Using
      Using Edge As New Pen(Color.FromArgb(0, 120, 215))
        For Each Layer As Integer In Chosen
          If XOf(SelFrom) >= HeaderWidth Then G.DrawLine(Edge, XOf(SelFrom), TopOf(Layer), XOf(SelFrom), TopOf(Layer) + LaneHeight)
          If XOf(SelTo) <= ClientSize.Width Then G.DrawLine(Edge, XOf(SelTo), TopOf(Layer), XOf(SelTo), TopOf(Layer) + LaneHeight)
        Next
      End Using
    Else
      Dim Point As Single = XOf(SelFrom)
      If Point >= HeaderWidth AndAlso Point <= ClientSize.Width Then
        Using Line As New Pen(Color.Black)
          G.DrawLine(Line, Point, RulerHeight, Point, ClientSize.Height)
        End Using
      End If
    End If
  End Sub

  Private Sub PaintRuler(ByVal G As Graphics)
    Using Paint As New SolidBrush(Color.FromArgb(244, 244, 244))
      G.FillRectangle(Paint, 0, 0, ClientSize.Width, RulerHeight)
    End Using
    G.DrawLine(Pens.Silver, 0, RulerHeight - 1, ClientSize.Width, RulerHeight - 1)

    Dim Rate As Double = Math.Max(1, Project_.Rate)
    ' Seconds per pixel, used to choose the tick spacing. For example, 64 frames per pixel at
    ' 48000 Hz is about 0.00133 s: 0.1 s would be 75 pixels, under 80, so 0.2 s (150 pixels) is
    ' chosen.
    Dim SecondsPP As Double = PerPixel / Rate

    ' If no step is wide enough, the largest (3600 s) is used.
    Dim [Step] As Double = Steps(Steps.Length - 1)
    For Each Size As Double In Steps
      If Size / SecondsPP >= 80 Then [Step] = Size : Exit For
    Next

    ' Starts at the last step multiple at or before First, so labels fall on round times even when
    ' scrolled.
    Dim At As Double = Math.Floor(First / Rate / [Step]) * [Step]
    ' Clipped to the lane part of the ruler, so labels do not spill over the header column.
    G.SetClip(New Rectangle(HeaderWidth, 0, LaneWidth(), RulerHeight))
    Do
      Dim Tick As Single = XOf(CLng(At * Rate))
      If Tick > ClientSize.Width Then Exit Do
      If Tick >= HeaderWidth Then
        G.DrawLine(Pens.Gray, Tick, 18, Tick, RulerHeight - 1)
        TextRenderer.DrawText(G, Stamp(At, [Step]), Font, New Point(CInt(Tick) + 3, 2), Color.DimGray, TextFormatFlags.NoPadding)
      End If
      ' A shorter minor tick halfway between labelled ticks.
      Dim Mid As Single = XOf(CLng(At * Rate + [Step] * Rate / 2))
      If Mid >= HeaderWidth AndAlso Mid <= ClientSize.Width Then G.DrawLine(Pens.Silver, Mid, 22, Mid, RulerHeight - 1)
      At += [Step]
    Loop
    G.ResetClip()
  End Sub

  ''' <summary>A time stamp; the digits after the decimal point fit what <paramref name="Gap"/> steps by.</summary>
  Friend Shared Function Stamp(ByVal Seconds As Double, Optional ByVal Gap As Double = 1) As String
    ' Negative times show as zero. Hours appear only when non-zero, and minutes are not
    ' zero-padded without hours.
    Dim Total As Double = Math.Max(0, Seconds)
    Dim Hours As Integer = CInt(Math.Floor(Total / 3600))
    Dim Minutes As Integer = CInt(Math.Floor((Total - Hours * 3600) / 60))
    Dim Taken As Double = Total - Hours * 3600 - Minutes * 60
    ' The number of decimals follows the gap: 1 s or more gives none, 0.1 gives one, 0.01 gives
    ' two, and anything finer gives three. For example, 65.25 s with gap 0.01 gives "1:05.25", and
    ' 3725.5 s with gap 1 gives "1:02:05".
    Dim Digits As Integer = If(Gap >= 1, 0, If(Gap >= 0.1, 1, If(Gap >= 0.01, 2, 3)))
    Dim Valued As String = If(Digits = 0, Math.Floor(Taken).ToString("00"), Taken.ToString("00." & New String("0"c, Digits)))
    Return If(Hours > 0, CStr(Hours) & ":" & Minutes.ToString("00") & ":" & Valued, CStr(Minutes) & ":" & Valued)
  End Function

  Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
    MyBase.OnMouseDown(e)
    ' Taking focus lets the arrow and editing keys that follow reach OnKeyDown.
    Focus()
    Dim Layer As Integer = LayerAt(e.Y)
    If e.Button = MouseButtons.Right Then
      If Layer >= 0 Then
        ' OnSelection is True only for a right-click inside a ranged selection, on a chosen layer,
        ' in the lane area.
        Dim OnSelection As Boolean = e.X >= HeaderWidth AndAlso SelTo > SelFrom AndAlso Chosen.Contains(Layer) AndAlso e.X >= XOf(SelFrom) AndAlso e.X <= XOf(SelTo)
        ' Right-clicking a layer that is not chosen makes it the only chosen layer before the menu
        ' is asked for.
        If Not Chosen.Contains(Layer) Then SelectLayers({Layer})
        RaiseEvent LayerMenuAsked(Layer, e.Location, OnSelection)
      End If
      Return
    End If
    If e.Button <> MouseButtons.Left Then Return
    If e.X < HeaderWidth Then
      If Layer >= 0 Then HeaderDown(Layer, e)
      Return
    End If

    Dim At As Long = FrameAt(e.X)
    Dim Extend As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    Dim Toggle As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
    ' Trimming is only started by a plain click; with Shift or Ctrl held the click selects
    ' instead.
    If Not Extend AndAlso Not Toggle Then
      Dim NearEnd As Boolean
      Dim NearEdge As Long
      Dim Least As Long
      Dim Most As Long
      Dim Edge As Integer = EdgeAt(e.Location, NearEnd, NearEdge)
      If Edge >= 0 AndAlso AudioOps.TrimRange(Project_, Edge, NearEnd, NearEdge, Least, Most) Then
        ' A trim starts only when AudioOps.TrimRange reports room to move the edge in at least one
        ' direction. TrimTo starts equal to TrimFrom, so a click with no drag raises no TrimAsked.
        If Least < NearEdge OrElse Most > NearEdge Then
          TrimLayer = Edge
          TrimAtEnd = NearEnd
          TrimFrom = NearEdge
          TrimTo = NearEdge
          TrimLeast = Least
          TrimMost = Most
          Capture = True
          Invalidate()
          Return
        End If
      End If
    End If

    ' Ctrl-click in a lane adds or removes that layer and leaves the time selection as it is.
    If Toggle AndAlso Layer >= 0 Then ToggleLayer(Layer) : Return

    ' Both statements after Then depend on the condition, as do both after Else on the next line.
    ' A plain click anchors the layer and sets a caret; Shift extends from Anchor.
    If Layer >= 0 AndAlso Not Extend Then AnchorLayer = Layer : SelectLayers({Layer})
    If Extend Then Select_(Anchor, At) Else Anchor = At : Select_(At, At)
    Dragging = True
    Capture = True
  End Sub

  ''' <summary>Adds <paramref name="Layer"/> to the chosen layers or takes it away from them; the last one can't be taken away.</summary>
  Private Sub ToggleLayer(ByVal Layer As Integer)
    Dim Next_ As New SortedSet(Of Integer)(Chosen)
    ' Add returns False when the layer is already chosen, and then it is removed only if another
    ' layer remains. For example, toggling 3 in {1, 3} gives {1}, while toggling 3 in {3} leaves
    ' {3}.
    If Not Next_.Add(Layer) AndAlso Next_.Count > 1 Then Next_.Remove(Layer)
    SelectLayers(Next_)
  End Sub

  Private Sub HeaderDown(ByVal Layer As Integer, ByVal e As MouseEventArgs)
    Dim Head As Integer = TopOf(Layer)
    Dim That As AudioLayer = Project_.Layers(Layer)
    ' The toggles ask for the opposite of their current state: 1 to turn on, 0 to turn off.
    If ExcludeBox(Head).Contains(e.Location) Then
      RaiseEvent MixAsked(Layer, "exclude", If(That.Excluded, 0, 1)) : Return
    ElseIf IncludeBox(Head).Contains(e.Location) Then
      RaiseEvent MixAsked(Layer, "include", If(That.Included, 0, 1)) : Return
    End If
    ' The volume grab area reaches 4 pixels beyond the bar on every side, which makes the thin bar
    ' easier to hit.
    If VolumeBar(Head).Contains(e.Location) OrElse (e.Y >= VolumeBar(Head).Y - 4 AndAlso e.Y <= VolumeBar(Head).Bottom + 4 AndAlso e.X >= VolumeBar(Head).X - 4 AndAlso e.X <= VolumeBar(Head).Right + 4) Then
      SliderLayer = Layer
      SliderIsPan = False
      SliderValue = Slid(VolumeBar(Head), e.X, 0, LoudestVolume)
      Capture = True
      Invalidate()
      Return
    End If
    ' The pan bar is only live for multi-channel projects, matching PaintHeader, which only draws
    ' it then.
    If Project_.Channels > 1 AndAlso e.Y >= PanBar(Head).Y - 4 AndAlso e.Y <= PanBar(Head).Bottom + 4 AndAlso e.X >= PanBar(Head).X - 4 AndAlso e.X <= PanBar(Head).Right + 4 Then
      SliderLayer = Layer
      SliderIsPan = True
      SliderValue = Slid(PanBar(Head), e.X, -1, 1)
      Capture = True
      Invalidate()
      Return
    End If
    ' Clicking elsewhere in the header selects layers and their time. Ctrl toggles the layer.
    ' Shift chooses the layers from AnchorLayer to this one and selects from 0 to the longest of
    ' their lengths, without moving AnchorLayer. A plain click chooses this layer and its full
    ' length.
    If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
      ToggleLayer(Layer)
    ElseIf (Control.ModifierKeys And Keys.Shift) = Keys.Shift AndAlso AnchorLayer >= 0 AndAlso AnchorLayer < Project_.Layers.Count Then
      Dim Range As New List(Of Integer)
      For L As Integer = Math.Min(AnchorLayer, Layer) To Math.Max(AnchorLayer, Layer) : Range.Add(L) : Next
      SelectLayers(Range)
      Select_(0, Range.Max(Function(T As Integer) Project_.Layers(T).Length))
    Else
      AnchorLayer = Layer
      SelectLayers({Layer})
      Select_(0, Project_.Layers(Layer).Length)
    End If
  End Sub

  ''' <summary>Where X stands on a slider's bar, <paramref name="Least"/> to <paramref name="Most"/>, snapping to the neutral value (0 for a range through zero, else 1) when near it.</summary>
  Private Shared Function Slid(ByVal Bar As Rectangle, ByVal X As Integer, ByVal Least As Double, ByVal Most As Double) As Double
    ' The pointer's fraction along the bar, clamped to 0..1; the bar width is raised to at least
    ' 1.
    Dim Where As Double = Math.Max(0, Math.Min(1, (X - Bar.X) / CDbl(Math.Max(1, Bar.Width))))
    Dim Take As Double = Least + Where * (Most - Least)
    Dim Begin As Double = If(Least < 0, 0, 1)
    ' Snaps within 3% of the range to the neutral value. For volume (0..2) that means within 0.06
    ' of 1: for example, x = 75 on a bar from 10 that is 124 wide gives 1.048, which becomes 1.
    ' Pan snaps to 0 the same way.
    If Math.Abs(Take - Begin) < (Most - Least) * 0.03 Then Take = Begin
    Return Math.Round(Take, 2)
  End Function

  ''' <summary>Sets the header's tip for the toggle under <paramref name="At"/>, or clears it.</summary>
  Private Sub HeaderTipFor(ByVal At As Point)
    Dim Said As String = ""
    Dim Layer As Integer = If(At.X < HeaderWidth, LayerAt(At.Y), -1)
    If Layer >= 0 AndAlso Project_ IsNot Nothing AndAlso Layer < Project_.Layers.Count Then
      Dim Head As Integer = TopOf(Layer)
      If ExcludeBox(Head).Contains(At) Then
        Said = "Exclude: Click to leave this layer out: nothing of it is heard, and it is not published"
      ElseIf IncludeBox(Head).Contains(At) Then
        Said = "Include: Click so that only the layers that are included take part; with none included, every layer does"
      End If
    End If
    ' The tooltip is only touched when its text changes, not on every mouse move.
    If Said = HeaderTipShown Then Return
    HeaderTipShown = Said
    HeaderTips.SetToolTip(Me, Said)
  End Sub

  Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
    MyBase.OnMouseMove(e)
    ' A slider drag takes precedence over everything else and only previews the value until mouse
    ' up.
    If SliderLayer >= 0 Then
      Dim Head As Integer = TopOf(SliderLayer)
      SliderValue = If(SliderIsPan, Slid(PanBar(Head), e.X, -1, 1), Slid(VolumeBar(Head), e.X, 0, LoudestVolume))
      Invalidate() : Return
    End If
    If TrimLayer >= 0 Then DragEdge(e.X) : Return

    HeaderTipFor(e.Location)

    Dim AtEnd As Boolean
    Dim Reach As Long
    ' The cursor shows what a click would do: default over the header, a sizing arrow over a
    ' grabbable clip edge, and a text beam elsewhere.
    Cursor = If(e.X < HeaderWidth, Cursors.Default, If(EdgeAt(e.Location, AtEnd, Reach) >= 0, Cursors.SizeWE, Cursors.IBeam))
    If Not Dragging Then Return

    ' Dragging past an edge scrolls by up to 60 pixels' worth per move, and the selection end
    ' follows the scrolled view.
    If e.X < HeaderWidth Then ScrollTo(First - CLng(Math.Min(60, HeaderWidth - e.X) * PerPixel))
    If e.X > ClientSize.Width Then ScrollTo(First + CLng(Math.Min(60, e.X - ClientSize.Width) * PerPixel))
    If e.Y < RulerHeight Then ScrollDown(ScrollY - 20)
    If e.Y > ClientSize.Height Then ScrollDown(ScrollY + 20)

    ' The moving end is taken from the pointer clamped to the lane, so it stops at the visible
    ' edges.
    Select_(Anchor, FrameAt(Math.Max(HeaderWidth, Math.Min(e.X, ClientSize.Width))))
    ' Chooses the layers from AnchorLayer to the row under the pointer, with the pointer's y
    ' clamped into the rows area.
    Dim Hover As Integer = LayerAt(Math.Max(RulerHeight, Math.Min(e.Y, ClientSize.Height - 1)))
    If Hover < 0 Then Return
    Dim Range As New List(Of Integer)
    For L As Integer = Math.Min(AnchorLayer, Hover) To Math.Max(AnchorLayer, Hover) : Range.Add(L) : Next
    SelectLayers(Range)
  End Sub

  Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
    MyBase.OnMouseUp(e)
    ' Drag state is copied and cleared before the event is raised, so a handler that repaints or
    ' calls back in sees no drag in progress.
    If SliderLayer >= 0 Then
      Dim Doing As Integer = SliderLayer
      Dim Where As Double = SliderValue
      Dim IsPan As Boolean = SliderIsPan
      SliderLayer = -1
      Capture = False
      Invalidate()
      RaiseEvent MixAsked(Doing, If(IsPan, "pan", "volume"), Where)
    ElseIf TrimLayer >= 0 Then
      Dim Doing As Integer = TrimLayer
      Dim AtEnd As Boolean = TrimAtEnd
      Dim From As Long = TrimFrom
      Dim [To] As Long = TrimTo
      TrimLayer = -1
      Capture = False
      Invalidate()
      ' A trim that ends where it started raises nothing.
      If [To] <> From Then RaiseEvent TrimAsked(Doing, AtEnd, From, [To])
    Else
      Dragging = False
      Capture = False
    End If
  End Sub

  ''' <summary>The layer whose clip edge lies near <paramref name="At"/>, -1 if none; <paramref name="AtEnd"/> tells whether it is a clip's end, <paramref name="Edge"/> where it stands.</summary>
  Private Function EdgeAt(ByVal At As Point, ByRef AtEnd As Boolean, ByRef Edge As Long) As Integer
    ' Silent clips have no grabbable edges. The zone inside a clip is cut to half its on-screen
    ' width, so a narrow clip's start and end zones do not overlap.
    If At.X < HeaderWidth Then Return -1
    Dim Layer As Integer = LayerAt(At.Y)
    If Layer < 0 Then Return -1

    Dim Least As Double = Double.MaxValue
    Dim Found As Boolean
    Dim LayerFrom As Long = 0
    For Each One As AudioClip In Project_.Layers(Layer).Clips
      If Not One.IsSilence Then
        Dim FromX As Double = XOf(LayerFrom)
        Dim EndX As Double = XOf(LayerFrom + One.Length)
        Dim Reach As Double = Math.Min(EdgeReach, (EndX - FromX) / 2)
        If At.X >= FromX - EdgeReach AndAlso At.X <= FromX + Reach Then
          ' Being outside the clip adds 0.01. Where one clip ends at the pixel the next starts,
          ' this lets the clip under the pointer win: at 2 pixels to the right of a shared edge,
          ' the next clip's start scores 2 and the previous clip's end scores 2.01.
          Dim Off As Double = Math.Abs(At.X - FromX) + If(At.X >= FromX, 0, 0.01)
          If Off < Least Then Least = Off : Found = True : AtEnd = False : Edge = LayerFrom
        End If
        If At.X >= EndX - Reach AndAlso At.X <= EndX + EdgeReach Then
          Dim Off As Double = Math.Abs(At.X - EndX) + If(At.X < EndX, 0, 0.01)
          If Off < Least Then Least = Off : Found = True : AtEnd = True : Edge = LayerFrom + One.Length
        End If
      End If
      LayerFrom += One.Length
    Next
    Return If(Found, Layer, -1)
  End Function

  ''' <summary>Pulls the trimmed edge to where X stands, within the room the clip has, snapping to the selection's ends and the playhead.</summary>
  Private Sub DragEdge(ByVal X As Integer)
    Cursor = Cursors.SizeWE
    If X > ClientSize.Width Then ScrollTo(First + CLng(Math.Min(60, X - ClientSize.Width) * PerPixel))
    If X < HeaderWidth Then ScrollTo(First - CLng(Math.Min(60, HeaderWidth - X) * PerPixel))
    ' The dragged frame comes from the pointer clamped to the lane.
    Dim Where As Long = Math.Max(0, First + CLng((Math.Max(HeaderWidth, Math.Min(X, ClientSize.Width)) - HeaderWidth) * PerPixel))
    ' Snaps to the selection's start, then its end, then the playhead, taking the first one within
    ' EdgeReach + 1 pixels that lies inside the trim range. A hidden playhead (−1) is skipped.
    For Each Cut As Long In {SelFrom, SelTo, Head}
      If Cut >= 0 AndAlso Cut >= TrimLeast AndAlso Cut <= TrimMost AndAlso Math.Abs(XOf(Cut) - X) <= EdgeReach + 1 Then Where = Cut : Exit For
    Next
    ' The final clamp keeps the edge within the room AudioOps.TrimRange gave.
    TrimTo = Math.Max(TrimLeast, Math.Min(Where, TrimMost))
    Invalidate()
  End Sub

  Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
    MyBase.OnMouseDoubleClick(e)
    If e.X < HeaderWidth Then Return
    Dim Layer As Integer = LayerAt(e.Y)
    If Layer < 0 Then Return
    ' Double-clicking selects the whole clip under the pointer, silent clips included. The chosen
    ' layers are left as they are.
    Dim At As Long = FrameAt(e.X)
    Dim LayerFrom As Long = 0
    For Each One As AudioClip In Project_.Layers(Layer).Clips
      If At >= LayerFrom AndAlso At < LayerFrom + One.Length Then Select_(LayerFrom, LayerFrom + One.Length) : Return
      LayerFrom += One.Length
    Next
  End Sub

  Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
    MyBase.OnMouseWheel(e)
    If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
      ' Ctrl+wheel zooms by a factor of 1.5 around the frame under the pointer.
      ZoomTo(If(e.Delta > 0, PerPixel / 1.5, PerPixel * 1.5), FrameAt(e.X))
    ElseIf (Control.ModifierKeys And Keys.Shift) = Keys.Shift OrElse MostScroll() = 0 Then
      ScrollTo(First - CLng(Math.Sign(e.Delta) * VisibleFrames() / 5))
    Else
      ScrollDown(ScrollY - Math.Sign(e.Delta) * 60)
    End If
  End Sub

  ''' <summary>Drops a trim in progress, else the selection; True if there was anything to let go of.</summary>
  Friend Function LetGo() As Boolean
    ' A trim in progress is dropped first. Otherwise a ranged selection collapses to a caret at
    ' its start.
    If TrimLayer >= 0 Then TrimLayer = -1 : Capture = False : Invalidate() : Return True
    If SelTo > SelFrom Then Select_(SelFrom, SelFrom) : Return True
    Return False
  End Function
  Private Function ILayerSurface_LetGo() As Boolean Implements ILayerSurface.LetGo
    Return Me.LetGo()
  End Function

  Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
    ' Marking the arrows, Home and End as input keys sends them to OnKeyDown instead of letting
    ' them move focus.
    Select Case keyData And Not Keys.Modifiers
      Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Home, Keys.End : Return True
      Case Else : Return MyBase.IsInputKey(keyData)
    End Select
  End Function

  Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
    MyBase.OnKeyDown(e)
    ' An arrow step is one second of frames with Ctrl, and four pixels' worth otherwise.
    Dim Step_ As Long = If(e.Control, Math.Max(1, CLng(Project_.Rate)), Math.Max(1, CLng(PerPixel * 4)))
    ' With Shift, the end that moves is whichever end is not the Anchor. For example, with Anchor
    ' = SelFrom = 1000 and SelTo = 5000, stepping starts from 5000.
    Dim Base_ As Long = If(e.Shift, (If(SelFrom = Anchor, SelTo, SelFrom)), SelFrom)
    ' Escape only cancels a trim; it is left unhandled otherwise.
    If e.KeyCode = Keys.Escape AndAlso TrimLayer >= 0 Then TrimLayer = -1 : Capture = False : Invalidate() : e.Handled = True : Return
    Select Case e.KeyCode
      Case Keys.Left : Move(Base_ - Step_, e.Shift) : e.Handled = True
      Case Keys.Right : Move(Base_ + Step_, e.Shift) : e.Handled = True
      Case Keys.Home : Move(0, e.Shift) : e.Handled = True
      Case Keys.End : Move(Project_.Length, e.Shift) : e.Handled = True
      Case Keys.Up, Keys.Down
        ' Up and Down step from the first or last chosen layer, clamped to the existing layers.
        ' With Shift the new layer is added to the set; without it, it becomes the only chosen
        ' layer and the new AnchorLayer.
        Dim Next_ As Integer = If(e.KeyCode = Keys.Up, Chosen.Min - 1, Chosen.Max + 1)
        Dim Layer As Integer = Math.Max(0, Math.Min(Next_, Project_.Layers.Count - 1))
        If e.Shift Then
          Dim Range As New List(Of Integer)(Chosen)
          Range.Add(Layer)
          SelectLayers(Range)
        Else
          AnchorLayer = Layer
          SelectLayers({Layer})
        End If
        EnsureLayerVisible(Layer)
        e.Handled = True
      Case Keys.A : If e.Control Then SelectAll() : e.Handled = True
    End Select
  End Sub

  Private Sub Move(ByVal Frame As Long, ByVal Extend As Boolean)
    ' Clamped to the project length, so keyboard movement does not reach into a live take's
    ' frames.
    Dim Where As Long = Math.Max(0, Math.Min(Frame, CLng(Project_.Length)))
    If Extend Then Select_(Anchor, Where) Else Anchor = Where : Select_(Where, Where)
    EnsureVisible(Where)
  End Sub

  Friend Sub Locate(ByVal PathOf As Func(Of AudioSource, String))
  End Sub
  Private Sub ILayerSurface_Locate(ByVal PathOf As Func(Of AudioSource, String)) Implements ILayerSurface.Locate
    Me.Locate(PathOf)
  End Sub

  Friend Sub Repaint()
    Invalidate()
  End Sub
  Private Sub ILayerSurface_Repaint() Implements ILayerSurface.Repaint
    Me.Repaint()
  End Sub

  Friend Function SelectedClipDeletion() As AudioStep
    Return Nothing
  End Function
  Private Function ILayerSurface_SelectedClipDeletion() As AudioStep Implements ILayerSurface.SelectedClipDeletion
    Return Me.SelectedClipDeletion()
  End Function

  Friend Function SelectedClip() As String
    Return ""
  End Function
  Private Function ILayerSurface_SelectedClip() As String Implements ILayerSurface.SelectedClip
    Return Me.SelectedClip()
  End Function

  Friend ReadOnly Property UsesScrollBars As Boolean Implements ILayerSurface.UsesScrollBars
    Get
      Return True
    End Get
  End Property

End Class
