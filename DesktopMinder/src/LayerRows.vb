Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Windows.Forms

Imports FenreVel

''' <summary>
''' The multi layer editor of a video. Layers are stacked one below the other, each taking a
''' horizontal row. Each row has two lanes, the upper the picture lane and the lower the sound
''' lane, and both speak of the same run of time. Left of each row is the name of the layer,
''' right of it two boxes to exclude or include the layer. The time ruler runs at the top and
''' the playhead moves over the rows. Clips can be chosen, moved in time and among the layers,
''' trimmed at their edges and split at the playhead.
''' </summary>
Public Class LayerRows : Inherits Control : Implements IVideoSurface

    ''' <summary>
    ''' The width of the label holding the name of the layer.
    ''' </summary>
    Public Const LabelWidth As Integer = 72
    ''' <summary>
    ''' The width of the two boxes that each layer has.
    ''' </summary>
    Public Const CheckWidth As Integer = 54

    ''' <summary>
    ''' The height of the ruler running at the top.
    ''' </summary>
    Public Const RulerHeight As Integer = 22

    ''' <summary>
    ''' The height of the picture lane in each layer.
    ''' </summary>
    Public Const PictureHeight As Integer = 30

    ''' <summary>
    ''' The height of the sound lane in each layer.
    ''' </summary>
    Public Const SoundHeight As Integer = 20

    ''' <summary>
    ''' The gap each layer has towards the row below.
    ''' </summary>
    Public Const RowGap As Integer = 6

    ''' <summary>
    ''' The height of a single layer.
    ''' </summary>
    Public Const RowHeight As Integer = PictureHeight + SoundHeight + RowGap

    ''' <summary>
    ''' The margin in pixels within which a click counts as being on the playhead already.
    ''' </summary>
    Public Const NearPlayhead As Integer = 4

    ''' <summary>
    ''' The range on each side of a clip in which the edge can be grabbed for trimming.
    ''' </summary>
    Public Const EdgeWidth As Integer = 5

    ''' <summary>
    ''' How far the mouse must have drifted to start a drag, so that a plain click won't do.
    ''' </summary>
    Public Const DragAfter As Integer = 4

    ''' <summary>
    ''' How near the mouse must be to the seam of two touching clips to hit it.
    ''' </summary>
    Public Const SeamReach As Integer = 3

    ''' <summary>
    ''' How near a dragged point must come to a time before it snaps to it.
    ''' </summary>
    Public Const SnapReach As Integer = 6

    Private Shared ReadOnly PictureShade As Color = Color.FromArgb(188, 212, 238)
    Private Shared ReadOnly SoundShade As Color = Color.FromArgb(190, 226, 200)
    Private Shared ReadOnly Edge As Color = Color.FromArgb(120, 140, 165)

    ''' <summary>
    ''' Happens when the playhead is moved.
    ''' </summary>
    Public Event PlayheadMoved(Frame As Long) Implements IVideoSurface.PlayheadMoved

    ''' <summary>
    ''' Happens when the user wants a layer excluded or included again.
    ''' </summary>
    Public Event ExcludeToggled(Layer As Integer)

    ''' <summary>
    ''' Happens when the user ticks or unticks the include box of a layer.
    ''' </summary>
    Public Event IncludeToggled(Layer As Integer)

    ' asks the presenter for play, pause, undo or redo.
    Public Event Asked(Request As VideoSurfaceAsk) Implements IVideoSurface.Asked

    ' the chosen clips or layers changed.
    Public Event SelectionChanged() Implements IVideoSurface.SelectionChanged

    ' a plan the user wants carried out.
    Public Event Wanted(Plan As VerbPlan) Implements IVideoSurface.Wanted

    ' the right mouse button was pressed at a spot of this surface.
    Public Event MenuAsked(At As Point) Implements IVideoSurface.MenuAsked

    ' tells the footage of an asset, used when trimming a clip.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Footage As Func(Of VideoAsset, SourceSpan) Implements IVideoSurface.Footage

    ' draws the thumbnail of a clip.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Thumbnails As Func(Of VideoMoment, Image) Implements IVideoSurface.Thumbnails

    ' tells the present condition of an asset, so that clips of missing or changed assets
    ' can be marked.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Marks As Func(Of String, AssetMark) Implements IVideoSurface.Marks

    ' the shared decoder reading frames.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Frames As IFrameSource Implements IVideoSurface.Frames

    ' finds the file of an asset.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Finder As Func(Of VideoAsset, String) Implements IVideoSurface.Finder

    ' asks the presenter to stretch a clip.
    Public Event StretchAsked As IVideoSurface.StretchAskedEventHandler Implements IVideoSurface.StretchAsked

    ' the tooltip explaining the part under the mouse, and the text it shows.
    Private ReadOnly Tips As New ToolTip() With {.ShowAlways = True}
    ''' <summary>
    ''' The last tooltip text set, compared to avoid setting the same text again.
    ''' </summary>
    Private Tipped As String = ""

    ' the project shown.
    Private _Project As VideoProject
    ' the place on the time ruler being played at this moment, counted in frames.
    Private _Playhead As Long = 0
    ' how many pixels represent a second on the time ruler, the thing that zooming changes.
    Private _PixelsPerSecond As Double = 20
    ' the amount of time this surface is scrolled from the start.
    Private _ScrollX As Double = 0
    ' the amount of pixels this surface is scrolled into the stack of layers.
    Private _ScrollY As Integer = 0
    ' True while a press on the ruler drags on, so that the mouse moves the playhead.
    Private Scrubbing As Boolean = False
    ' the ids of the chosen clips and of the chosen layers.
    Private ReadOnly Chosen As New List(Of String)
    ''' <summary>
    ''' At most one of Chosen and ChosenLayers holds ids, because every path that adds to one clears
    ''' the other.
    ''' </summary>
    Private ReadOnly ChosenLayers As New List(Of String)
    ' the state of a press on a clip, until the mouse is released.
    Private Dragging As DragState = Nothing
    ' the ghost clips of an item being dropped, and if the drop is refused.
    Private DropGhosts As IReadOnlyList(Of GhostBlock) = Nothing
    Private DropRefused_ As Boolean = False

    ''' <summary>
    ''' Create a new row of layers.
    ''' </summary>
    Public Sub New()
        ' Double buffering keeps the many drawn parts from flickering. ResizeRedraw repaints on
        ' resize, since the lane width follows the control width. Selectable lets the control take
        ' the focus for keys.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable Or
                 ControlStyles.UserPaint, True)
        TabStop = True
        BackColor = Color.White
        Font = New Font("Segoe UI", 8.5!)
        MinimumSize = New Size(120, 78)
    End Sub

    ''' <summary>
    ''' The project shown.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Project As VideoProject
        Get
            Return _Project
        End Get
    End Property

    ''' <summary>
    ''' Show a project, dropping chosen clips and layers that it no longer holds.
    ''' </summary>
    Public Sub Show(Video As VideoProject, Optional Fit As Boolean = False) Implements IVideoSurface.Show
        ' Fit happens before ClampScroll, so the scroll is kept within the fitted length.
        _Project = Video
        If Fit Then FitToVideo()
        ClampScroll()
        Dim changed As Boolean = False
        If Video IsNot Nothing Then
            ' Chosen clips and layers that the new project lacks are dropped. With no project, the
            ' choice is kept as it is.
            changed = Chosen.RemoveAll(Function(Id) Video.MomentById(Id) Is Nothing) > 0
            changed = (ChosenLayers.RemoveAll(
                Function(Id) Not Video.Layers.Any(Function(One) One.Id = Id)) > 0) OrElse changed
        End If
        ' A drag in progress belongs to the earlier project, so it ends here without raising a
        ' plan.
        Dragging = Nothing
        Invalidate()
        ' SelectionChanged is raised only when something was dropped from the choice.
        If changed Then RaiseEvent SelectionChanged()
    End Sub

    ''' <summary>
    ''' The frames per second of the video, 30 when there is none.
    ''' </summary>
    Private ReadOnly Property RateD As Double
        Get
            If _Project Is Nothing OrElse
               _Project.Rate <= Instant.Zero Then Return 30
            Return _Project.Rate.Seconds
        End Get
    End Property

    ''' <summary>
    ''' The place on the time ruler being played now, measured in frames.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Playhead As Long Implements IVideoSurface.Playhead
        Get
            Return _Playhead
        End Get
        Set(value As Long)
            ' Negative frames become 0. The end is not clamped here, and setting this raises no
            ' PlayheadMoved. MoveTo does both.
            value = Math.Max(0, value)
            If value = _Playhead Then Return
            _Playhead = value
            Reveal()
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' How many pixels a second takes on the time ruler.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property PixelsPerSecond As Double
        Get
            Return _PixelsPerSecond
        End Get
    End Property

    ''' <summary>
    ''' The amount of time this surface is scrolled from the start.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ScrollSeconds As Double
        Get
            Return _ScrollX
        End Get
    End Property

    ''' <summary>
    ''' The amount of pixels this is scrolled into the stack of layers.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ScrollRows As Integer
        Get
            Return _ScrollY
        End Get
    End Property

    ''' <summary>
    ''' The length of the video in seconds, 30 when it is empty.
    ''' </summary>
    Public ReadOnly Property LengthSeconds As Double
        Get
            If _Project Is Nothing Then Return 30
            Dim total As Long = Planner.FrameCount(_Project)
            If total <= 0 Then Return 30
            Return total / RateD
        End Get
    End Property

    ''' <summary>
    ''' The width of the time lanes seen at the moment.
    ''' </summary>
    Public ReadOnly Property LaneWidth As Integer
        Get
            ' At least 1, so divisions by the lane width stay finite on a control narrower than
            ' the label and boxes.
            Return Math.Max(1, ClientSize.Width - LabelWidth - CheckWidth)
        End Get
    End Property

    ''' <summary>
    ''' Fit the whole video into the lanes.
    ''' </summary>
    Public Sub FitToVideo()
        _ScrollX = 0
        ' The 2% margin leaves room after the end, and the zoom never goes below 0.5. With lanes
        ' 474 wide and a video of 10 s, the zoom is about 46.5 pixels a second, and the end falls
        ' about 9 pixels before the right side.
        _PixelsPerSecond = Math.Max(0.5, LaneWidth / (LengthSeconds * 1.02))
        Invalidate()
    End Sub

    ' the total height of all the rows.
    Private ReadOnly Property RowsHeight As Integer
        Get
            ' An empty project still counts one row, as HeightFor does.
            Return RowHeight * Math.Max(1, If(_Project Is Nothing, 1, _Project.Layers.Count))
        End Get
    End Property

    ' keeps the scrolling between the start and the end of the video, and within the rows.
    Private Sub ClampScroll()
        ' The time scroll may reach the full length, so the end can sit at the left of the lanes.
        ' Rows scroll only as far as the last row needs: 3 layers are 168 pixels high, and with
        ' 100 pixels below the ruler the scroll can reach 68.
        _ScrollX = Math.Max(0, Math.Min(_ScrollX, Math.Max(0, LengthSeconds)))
        Dim maxScrollY As Integer = Math.Max(0, RowsHeight - (ClientSize.Height - RulerHeight))
        _ScrollY = Math.Max(0, Math.Min(_ScrollY, maxScrollY))
    End Sub

    ''' <summary>
    ''' The x coordinate of a place on the time axis, in frames from the beginning of the video.
    ''' </summary>
    Public Function XOfFrame(Frame As Long) As Integer
        ' Rounds to the nearest pixel. With scroll 1, 20 pixels a second and 30 frames a second,
        ' frame 45 lies at 72 + 10 = 82, and FrameAtX(82) gives frame 45 back.
        Return LabelWidth + CInt(((Frame / RateD) - _ScrollX) * _PixelsPerSecond)
    End Function

    ''' <summary>
    ''' The x coordinate of a time, in seconds from the beginning of the video.
    ''' </summary>
    Public Function XOfSeconds(Seconds As Double) As Integer
        Return LabelWidth + CInt((Seconds - _ScrollX) * _PixelsPerSecond)
    End Function

    ''' <summary>
    ''' The frame lying under an x coordinate.
    ''' </summary>
    Public Function FrameAtX(X As Integer) As Long Implements IVideoSurface.FrameAtX
        ' The half pixel measures from the middle of the pixel. The tiny addition keeps a product
        ' such as 2.9999999 from flooring one frame low. With scroll 1, 20 pixels a second and 30
        ' frames a second, X 82 gives 1.525 s, which is frame 45.75, so frame 45.
        Dim Seconds As Double = _ScrollX + (((X - LabelWidth) + 0.5) / _PixelsPerSecond)
        Return Math.Max(0, CLng(Math.Floor((Seconds * RateD) + 0.0000001)))
    End Function

    Private Function RowTop(Layer As Integer) As Integer
        Return RulerHeight + (Layer * RowHeight) - _ScrollY
    End Function

    ''' <summary>
    ''' The rectangle of a lane of a layer, picture or sound, in pixels on the screen.
    ''' </summary>
    Public Function LaneRectangle(Layer As Integer, Picture As Boolean) As Rectangle
        Dim Top As Integer = RowTop(Layer) + If(Picture, 0, PictureHeight)
        Return New Rectangle(LabelWidth, Top, LaneWidth, If(Picture, PictureHeight, SoundHeight))
    End Function

    ''' <summary>
    ''' The rectangle of a clip on its lane, from where it starts to where it ends. Empty if
    ''' the clip has no part in that lane.
    ''' </summary>
    Public Function BlockRectangle(Layer As Integer, Moment As VideoMoment, Picture As Boolean) As Rectangle
        If _Project Is Nothing OrElse Moment Is Nothing Then Return Rectangle.Empty
        ' A clip without a picture has no block in the picture lane, and a clip without sound has
        ' none in the sound lane.
        If If(Picture, Not Moment.Picture, Not Moment.Sound) Then Return Rectangle.Empty
        Dim Lane As Rectangle = LaneRectangle(Layer, Picture)
        Dim Left As Integer = XOfSeconds(Moment.Start.Seconds)
        Dim Right As Integer = XOfSeconds(Planner.EndOf(Moment,
                                                        Planner.StretchOf(_Project, Moment)).Seconds)
        ' The block is at least 2 pixels wide, so a very short clip can still be seen and hit. It
        ' sits 1 pixel inside the lane at the top and the bottom.
        Return New Rectangle(Left, Lane.Top + 1, Math.Max(2, Right - Left), Lane.Height - 2)
    End Function

    ''' <summary>
    ''' What a place on the screen points at: the row it falls on and the part of it.
    ''' </summary>
    Public Function HitAt(At As Point) As RowHit
        ' Frame is filled even when nothing is hit, so callers can place the playhead from any
        ' hit.
        Dim Hit As New RowHit With {.Part = RowPart.Nothing_, .Layer = -1, .Frame = FrameAtX(At.X)}
        If _Project Is Nothing Then Return Hit

        If At.Y < RulerHeight Then
            ' the time ruler at the top; its corner above the labels holds nothing
            Hit.Part = If(At.X < LabelWidth, RowPart.Nothing_, RowPart.Ruler)
            Return Hit
        End If

        ' each row is just as high
        Dim Layer As Integer = (At.Y - RulerHeight + _ScrollY) \ RowHeight
        ' The layer is found by integer division. Points below the last row count as no layer,
        ' with Layer -1.
        If Layer < 0 OrElse Layer >= _Project.Layers.Count Then Return Hit
        Hit.Layer = Layer
        ' The offset of the point within its row decides the lane. With no vertical scroll, Y 80
        ' is 58 below the ruler, which is layer 1 at offset 2, so the picture lane.
        Dim [In] As Integer = (At.Y - RulerHeight + _ScrollY) Mod RowHeight

        ' Left of LabelWidth is the label. From Width - CheckWidth on are the boxes, split at
        ' Width - 27, which is half of CheckWidth, as DrawRow draws them. At a width of 600, the
        ' exclude box is hit from 546 to 572 and the include box from 573 on.
        If At.X < LabelWidth Then
            ' the name of the layer on the left
            Hit.Part = RowPart.Label
            Return Hit
        ElseIf At.X >= ClientSize.Width - CheckWidth Then
            ' the left box excludes, the right one includes
            Hit.Part = If(At.X < ClientSize.Width - 27, RowPart.ExcludeBox, RowPart.IncludeBox)
            Return Hit
        End If

        ' the gap below the lanes
        If [In] >= PictureHeight + SoundHeight Then Return Hit
        Dim Pic As Boolean = [In] < PictureHeight
        Hit.Part = If(Pic, RowPart.PictureLane, RowPart.SoundLane)

        ' which clip is under the mouse, if any
        For Each One In _Project.Layers(Layer).Moments
            Dim Block As Rectangle = BlockRectangle(Layer, One, Pic)
            If Not Block.IsEmpty AndAlso (Block.Contains(At)) Then
                Hit.Moment = One
                ' A grip is at most 5 pixels and at most half the clip, so the two grips never
                ' overlap. A clip 6 pixels wide has grips of 3.
                Dim Edge As Integer = Math.Min(EdgeWidth, Block.Width \ 2)
                ' Since Edge is at most half the width, a point in the left grip always passes the
                ' next test as well, so it keeps -1 and leaves the loop.
                If At.X < Block.Left + Edge Then
                    ' near the left edge of the clip
                    Hit.Edge = -1
                End If
                If At.X < Block.Right - Edge Then
                    Exit For
                End If
                ' near the right edge of the clip
                Hit.Edge = 1
                Exit For
            End If
        Next

        ' if the click is just beside an edge, it holds that edge.
        If Hit.Moment Is Nothing Then
            ' This runs only when no clip contains the point, so the body of a neighbouring clip
            ' wins over an edge just beside it. The first clip in the layer's order that matches
            ' is taken.
            For Each One In _Project.Layers(Layer).Moments
                Dim Block As Rectangle = BlockRectangle(Layer, One, Pic)
                If Not Block.IsEmpty AndAlso
                   At.Y >= Block.Top AndAlso At.Y < Block.Bottom Then
                    ' Reaches up to 5 pixels outside the right edge or the left edge, on the same
                    ' lane height as the clip.
                    If At.X >= Block.Right AndAlso At.X < Block.Right + EdgeWidth Then
                        Hit.Moment = One
                        Hit.Edge = 1
                        Exit For
                    ElseIf At.X < Block.Left AndAlso At.X >= Block.Left - EdgeWidth Then
                        Hit.Moment = One
                        Hit.Edge = -1
                        Exit For
                    End If
                End If
            Next
        End If

        ' the seams between clips touching end to end
        For Each Seam In MomentVerbs.SeamsOf(_Project, Layer)
            If If(Pic, Not Seam.Key.Picture, Not Seam.Key.Sound) Then Continue For
            ' The seam lies at the start of the right clip. A hit spans SeamReach pixels on each
            ' side, 7 pixels in all.
            Dim SeamX As Integer = XOfSeconds(Seam.Value.Start.Seconds)
            If Math.Abs(At.X - SeamX) <= SeamReach Then
                Hit.SeamLeft = Seam.Key
                Hit.SeamRight = Seam.Value
                ' A clip already hit stays the hit clip. Only a bare seam takes the left clip as
                ' the hit clip.
                If Hit.Moment Is Nothing Then Hit.Moment = Seam.Key
                Exit For
            End If
        Next

        ' if no clip is hit, the gap the place lies in.
        If Hit.Moment Is Nothing Then Hit.Gap = MomentVerbs.GapAt(_Project, Layer, Pic, Hit.Frame)
        ' Gap is looked up only when no clip and no seam was hit, so a hit has either a clip or a
        ' gap, never both.
        Return Hit
    End Function

    ''' <summary>
    ''' Act on a click: toggle the boxes of a layer, or move the playhead to the place.
    ''' </summary>
    Public Function ClickAt(At As Point) As RowHit
        Dim Hit As RowHit = HitAt(At)
        Select Case Hit.Part
            Case RowPart.ExcludeBox
                RaiseEvent ExcludeToggled(Hit.Layer)
            Case RowPart.IncludeBox
                RaiseEvent IncludeToggled(Hit.Layer)
            Case RowPart.Nothing_, RowPart.PictureLane, RowPart.SoundLane
                ' The empty corner above the labels and the space left of the lanes below the last
                ' row leave the playhead where it is.
                If Hit.Layer >= 0 OrElse At.X >= LabelWidth Then
                    ' the playhead follows, so that a clip can be placed there on every row
                    PlaceAt(At.X, True)
                End If
            Case RowPart.Ruler
                PlaceAt(At.X, False)
        End Select
        Return Hit
    End Function

    ''' <summary>
    ''' Put the playhead at a screen coordinate.
    ''' </summary>
    Public Sub Scrub(X As Integer)
        PlaceAt(X, False)
    End Sub

    ' Put the playhead where the X coordinate points; when OnlyIfFar, not if it already
    ' lies near x.
    Private Sub PlaceAt(X As Integer, OnlyIfFar As Boolean)
        ' A press within NearPlayhead pixels keeps the exact frame of the playhead rather than the
        ' frame under the pixel, which at low zoom can lie several frames away.
        If OnlyIfFar AndAlso Math.Abs(X - XOfFrame(_Playhead)) <= NearPlayhead Then Return
        MoveTo(FrameAtX(X))
    End Sub

    ''' <summary>
    ''' Move the playhead to a frame, no further than the last frame of the video.
    ''' </summary>
    Public Sub MoveTo(Frame As Long) Implements IVideoSurface.MoveTo
        ' The frame is clamped to 0 through LastFrame. PlayheadMoved is raised only on a real
        ' move, after the setter, so handlers read the new Playhead.
        Dim Last As Long = Math.Max(0, LastFrame)
        Frame = Math.Max(0, Math.Min(Frame, Last))
        If Frame = _Playhead Then Return
        Playhead = Frame
        RaiseEvent PlayheadMoved(Frame)
    End Sub

    ''' <summary>
    ''' The last frame the playhead can go to.
    ''' </summary>
    Public ReadOnly Property LastFrame As Long
        Get
            If _Project Is Nothing Then Return 0
            Dim total As Long = Planner.FrameCount(_Project)
            ' An empty video is treated as 30 seconds long, as LengthSeconds does. At 25 frames a
            ' second that is 750 frames, so the last frame is 749.
            If total <= 0 Then total = CLng(Math.Floor(30 * RateD))
            Return Math.Max(0, total - 1)
        End Get
    End Property

    ''' <summary>
    ''' Act on the wheel: scroll the rows, scroll the time, or zoom the time around the
    ''' mouse, as the held keys tell.
    ''' </summary>
    Public Sub Wheeled(At As Point, Delta As Integer, Modifiers As Keys)
        ' One notch of the wheel is a Delta of 120. Sideways, a notch moves 60 pixels of time, 3 s
        ' at 20 pixels a second. Up and down, a notch moves half a row, 28 pixels.
        Dim Clicks As Double = Delta / 120
        Select Case FenreVel.Wheel.Use(Modifiers, WheelUse.Scroll)
            Case WheelUse.PanTime
                _ScrollX -= Clicks * 60 / _PixelsPerSecond
                ClampScroll()
                Invalidate()
            Case WheelUse.Zoom
                ZoomBy(FenreVel.Wheel.ZoomFactor(Delta), At.X)
            Case Else
                _ScrollY -= CInt(Clicks * RowHeight / 2)
                ClampScroll()
                Invalidate()
        End Select
    End Sub

    ''' <summary>
    ''' Zoom the time by Factor, keeping the time under AroundX in its place.
    ''' </summary>
    Public Sub ZoomBy(Factor As Double, AroundX As Integer)
        ' The time under AroundX stays in its place. With scroll 10, 20 pixels a second and
        ' AroundX 172, that time is 15 s. Doubling the zoom gives 40 pixels a second and a scroll
        ' of 12.5. ClampScroll may still shift it near the start.
        Dim Seconds As Double = _ScrollX + ((AroundX - LabelWidth) / _PixelsPerSecond)
        _PixelsPerSecond = Math.Max(0.5, Math.Min(4000.0, _PixelsPerSecond * Factor))
        _ScrollX = Seconds - ((AroundX - LabelWidth) / _PixelsPerSecond)
        ClampScroll()
        Invalidate()
    End Sub

    ' Bring the playhead into view if it is outside it.
    Private Sub Reveal()
        ' Before layout gives lanes any width, nothing is revealed.
        If _Project Is Nothing OrElse Width <= LabelWidth + CheckWidth Then Return
        Dim Seconds As Double = _Playhead / RateD
        Dim Span As Double = LaneWidth / _PixelsPerSecond
        ' A playhead before the view is put 10% in from the left, and one past the view 90%
        ' across. With a span of 23.7 s and the playhead at 40 s, the scroll becomes about 18.67.
        If Seconds < _ScrollX Then
            _ScrollX = Math.Max(0, Seconds - Span * 0.1)
        ElseIf Seconds > _ScrollX + Span Then
            _ScrollX = Seconds - Span * 0.9
        End If
        ClampScroll()
    End Sub

    Protected Overrides Sub OnMouseDown(E As MouseEventArgs)
        MyBase.OnMouseDown(E)
        ' Taking the focus on a press lets the keys reach Keyed.
        Focus()
        PressAt(E.Location, E.Button, Control.ModifierKeys)
    End Sub

    Protected Overrides Sub OnMouseMove(E As MouseEventArgs)
        MyBase.OnMouseMove(E)
        ' While the left button is held, a move drags. With no button held, only the cursor and
        ' tooltip follow the mouse.
        If E.Button = MouseButtons.Left Then
            DragTo(E.Location)
        ElseIf E.Button = MouseButtons.None Then
            Cursor = CursorAt(E.Location)
            Dim tip As String = TipAt(E.Location)
            ' The tooltip is set only when its text changes, not on every move.
            If tip <> Tipped Then
                Tipped = tip
                Tips.SetToolTip(Me, tip)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(E As MouseEventArgs)
        MyBase.OnMouseUp(E)
        If E.Button = MouseButtons.Left Then
            ReleaseAt(E.Location)
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(E As MouseEventArgs)
        MyBase.OnMouseDoubleClick(E)
        If E.Button = MouseButtons.Left Then
            DoubleClickAt(E.Location)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(E As EventArgs)
        MyBase.OnMouseLeave(E)
        ' During a drag, the sizing cursor stays even outside the control.
        If Dragging Is Nothing Then Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The ids of the chosen clips.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Selected As IReadOnlyList(Of String) Implements IVideoSurface.Selected
        Get
            ' A copy, so callers cannot change the chosen ids through it.
            Return Chosen.ToList()
        End Get
    End Property

    ''' <summary>
    ''' The ids of the chosen layers.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property SelectedLayers As IReadOnlyList(Of String) Implements IVideoSurface.SelectedLayers
        Get
            Return ChosenLayers.ToList()
        End Get
    End Property

    ''' <summary>
    ''' Choose the given clips, in their order, and no others. Only clips found in the
    ''' project are chosen, and the chosen layers are cleared.
    ''' </summary>
    Public Sub Choose(Ids As IEnumerable(Of String)) Implements IVideoSurface.Choose
        ' Distinct keeps the first place of each id. The comparison is in order, so the same ids
        ' in another order count as a change and raise SelectionChanged. With no project, nothing
        ' is chosen.
        Dim Found As List(Of String) =
            (From Id In Ids Where _Project IsNot Nothing AndAlso
             _Project.MomentById(Id) IsNot Nothing
             Distinct).ToList()
        ' SelectionChanged is raised only on a real change, and clearing chosen layers counts as
        ' one.
        If Not Found.SequenceEqual(Chosen) OrElse
           ChosenLayers.Count <> 0 Then
            Chosen.Clear()
            Chosen.AddRange(Found)
            ChosenLayers.Clear()
            Invalidate()
            RaiseEvent SelectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Choose the given layers, in their order, and no others. Only layers found in the
    ''' project are chosen, and the chosen clips are cleared.
    ''' </summary>
    Public Sub ChooseLayers(Ids As IEnumerable(Of String))
        Dim Layers As List(Of String) =
            (From Id In Ids Where
                _Project IsNot Nothing AndAlso
                _Project.Layers.Any(Function(One) One.Id = Id)
             Distinct).ToList()
        If Not Layers.SequenceEqual(ChosenLayers) OrElse
           Chosen.Count <> 0 Then
            ChosenLayers.Clear()
            ChosenLayers.AddRange(Layers)
            Chosen.Clear()
            Invalidate()
            RaiseEvent SelectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' A mouse button pressed: the right one asks for a menu, the left one chooses and may
    ''' start a drag of the chosen clips or of an edge.
    ''' </summary>
    Public Sub PressAt(At As Point, Button As MouseButtons, Modifiers As Keys)
        ' Whatever drag or scrub an earlier press left ends here, even when this press is then
        ' ignored.
        Scrubbing = False
        Dragging = Nothing
        If _Project Is Nothing Then Return
        If Button = MouseButtons.Right Then
            RaiseEvent MenuAsked(At)
            Return
        End If
        If Button <> MouseButtons.Left Then Return

        Dim Hit As RowHit = HitAt(At)
        Dim Ctrl As Boolean =
            (Modifiers And Keys.Control) = Keys.Control

        Select Case Hit.Part
            Case RowPart.Label
                ' chooses the layer; with Ctrl it is added to or taken from the chosen ones
                Dim One As VideoLayer = _Project.Layers(Hit.Layer)
                If Ctrl Then
                    ' Remove returns False when the id is absent, so this single call toggles the
                    ' layer.
                    If Not ChosenLayers.Remove(One.Id) Then
                        ChosenLayers.Add(One.Id)
                    End If
                    ' Choosing layers with Ctrl drops the chosen clips, keeping the two choices
                    ' apart.
                    Chosen.Clear()
                    Invalidate()
                    RaiseEvent SelectionChanged()
                    Return
                End If
                ChooseLayers(New String() {One.Id})
                Return
            Case RowPart.PictureLane, RowPart.SoundLane
                If Hit.Moment IsNot Nothing Then
                    ' pressed on a clip
                    Dim Id As String = Hit.Moment.Id
                    Dim already As Boolean = Chosen.Contains(Id)
                    ' if already chosen and released without a drag, the choice narrows to
                    ' just this clip
                    Dim NarrowTo As String = ""
                    If Ctrl Then
                        ' Ctrl adds or takes away this clip
                        If already Then
                            Chosen.Remove(Id)
                        Else
                            Chosen.Add(Id)
                        End If
                        ChosenLayers.Clear()
                        Invalidate()
                        RaiseEvent SelectionChanged()
                    ElseIf Not already Then
                        ' a clip not chosen before becomes the only one
                        Choose(New String() {Id})
                    Else
                        ' one of the chosen clips: the others are let go at the release,
                        ' only if no drag comes first.
                        NarrowTo = Id
                    End If
                    ' After a Ctrl press that took the clip away, it is no longer chosen, so no
                    ' drag starts.
                    If Chosen.Contains(Id) Then
                        ' all the chosen clips move with the pressed one.
                        Dragging = New DragState() With {
                            .Origin = At,
                            .PressedId = Id,
                            .NarrowTo = NarrowTo,
                            .OriginDepth = Hit.Layer}
                        ' A trim works only on PressedId and leaves Ids empty. A move takes a
                        ' snapshot of the chosen clips at the press.
                        If Hit.Edge <> 0 Then
                            Dragging.Kind = If(Hit.Edge < 0, DragKind.TrimStart, DragKind.TrimEnd)
                            ' trimming an edge does not narrow the choice.
                            Dragging.NarrowTo = ""
                        Else
                            Dragging.Kind = DragKind.Move
                            Dragging.Ids.AddRange(Chosen)
                        End If
                    End If
                ElseIf Not Ctrl Then
                    ' pressed away from every clip, nothing stays chosen
                    Choose({})
                End If
            Case RowPart.Nothing_
                If Not Ctrl Then
                    Choose({})
                End If
        End Select
        ' Runs after the choice is settled. It may move the playhead for a press on a lane or the
        ' ruler. The label case returns before it is reached, so a press on a label never moves
        ' the playhead.
        ClickAt(At)
        ' Only a press on the ruler starts scrubbing, and DragTo then follows the mouse with the
        ' playhead instead of dragging clips.
        Scrubbing = (Hit.Part = RowPart.Ruler)
    End Sub

    ''' <summary>
    ''' The mouse being dragged, moving the clips or trimming an edge.
    ''' </summary>
    Public Sub DragTo(At As Point)
        If Scrubbing Then
            Scrub(At.X)
            Return
        End If
        If Dragging Is Nothing OrElse
           _Project Is Nothing Then Return
        If Not Dragging.Armed Then
            ' Both axes must stay under DragAfter for the press to remain a click. A drift of 3
            ' pixels right and 3 down is still a click.
            If (Math.Abs(At.X - Dragging.Origin.X) < DragAfter AndAlso
                Math.Abs(At.Y - Dragging.Origin.Y) < DragAfter) Then Return
            Dragging.Armed = True
            ' once dragged, the release no longer narrows the choice
            Dragging.NarrowTo = ""
        End If

        If Dragging.Kind = DragKind.Move Then
            MoveDrag(At)
        Else
            TrimDrag(At)
        End If
        Cursor = If(Dragging.Kind = DragKind.Move, Cursors.SizeAll, Cursors.SizeWE)
        Invalidate()
    End Sub

    ' The number of pixels of an amount of frames at the current zoom.
    Private Function PixelsOf(Frames As Long) As Double
        Return (Frames / RateD) * _PixelsPerSecond
    End Function

    ' Among the candidates, the one nearest to the frame no more than the snap reach
    ' away, if any.
    Private Function NearTo(Frame As Long, Candidates As IEnumerable(Of Long)) As Long?
        ' A candidate further than SnapReach pixels is skipped, and on a tie the earlier candidate
        ' stays. At 20 pixels a second and 30 frames a second, 6 pixels is 9 frames.
        Dim Best As Long? = Nothing
        For Each Candidate In Candidates
            If Math.Abs(PixelsOf(Candidate - Frame)) > SnapReach Then Continue For
            If Best Is Nothing OrElse Math.Abs(Candidate - Frame) < Math.Abs(Best.Value - Frame) Then
                Best = Candidate
            End If
        Next
        Return Best
    End Function

    ' The chosen clips being dragged: the shift in time, snapped, and the shift in layers.
    Private Sub MoveDrag(At As Point)
        ' the shift in time of the mouse
        Dim Along As Long = CLng(((At.X - Dragging.Origin.X) / _PixelsPerSecond) * RateD)

        ' the start and end frames of the dragged clips, each of which may snap.
        Dim Near As New List(Of Long)
        ' Both the start and the end of every dragged clip may snap. First is the earliest start,
        ' kept so the move can be stopped at frame 0.
        Dim First As Long = Long.MaxValue
        For Each Id In Dragging.Ids
            Dim Layer As Integer
            Dim One As VideoMoment = MomentVerbs.Locate(_Project, Id, Layer)
            If One Is Nothing Then Continue For
            Dim Till As Long
            Dim A As Long = MomentVerbs.FramesOf(_Project, One, Till)
            Near.Add(A)
            Near.Add(Till)
            First = Math.Min(First, A)
        Next
        ' When none of the dragged clips can be found, the last plan and shifts are left as they
        ' were.
        If Near.Count = 0 Then Return
        ' the frames the clips may snap to
        Dim Snapped As List(Of Long) = MomentVerbs.SnapFrames(_Project, New HashSet(Of String)(Dragging.Ids))
        ' The playhead is always one of the frames a move can snap to.
        Snapped.Add(_Playhead)
        ' Along is the raw mouse shift in frames, rounded by CLng. For example, 50 pixels right at
        ' 20 pixels a second and 30 frames a second is 2.5 s, so 75 frames.
        Dim SnappedAlong As Long = Along
        Dragging.Snapped = Nothing
        Dim Best As Long? = Nothing
        ' snap on the edge which comes closest to a snap point
        For Each Field In Near
            Dim Where As Long? = NearTo(Field + Along, Snapped)
            If Where Is Nothing Then Continue For
            ' Each candidate offset is the correction one edge needs to land on its snap frame,
            ' and the smallest correction wins. For example, with Along 75, a start at 100 near a
            ' snap at 180 needs +5, and an end at 200 near 273 needs -2, so -2 wins and the clips
            ' move 73 frames.
            If Best Is Nothing OrElse Math.Abs(Where.Value - (Field + Along)) < Math.Abs(Best.Value) Then
                Best = Where.Value - (Field + Along)
                Dragging.Snapped = Where.Value
            End If
        Next
        If Best IsNot Nothing Then SnappedAlong = Along + Best.Value
        ' A shift that would put the earliest start before frame 0 is held at exactly 0. The snap
        ' mark is dropped then, because the clips no longer sit on it.
        If First + SnappedAlong < 0 Then
            SnappedAlong = -First
            Dragging.Snapped = Nothing
        End If

        ' The layer under the mouse is clamped into the existing layers before the pressed layer
        ' is taken off. A mouse above the ruler or below the last row still gives a layer within
        ' the stack.
        Dim DeltaLayers As Integer = (Math.Max(0, Math.Min(_Project.Layers.Count - 1,
            (At.Y - RulerHeight + _ScrollY) \ RowHeight))) - Dragging.OriginDepth
        Dim TopLayer As Integer = Integer.MaxValue
        Dim BottomLayer As Integer = Integer.MinValue
        For Each Id In Dragging.Ids
            Dim Layer As Integer
            If MomentVerbs.Locate(_Project, Id, Layer) Is Nothing Then Continue For
            TopLayer = Math.Min(TopLayer, Layer)
            BottomLayer = Math.Max(BottomLayer, Layer)
        Next
        If TopLayer <> Integer.MaxValue Then
            ' Keeps every dragged clip inside the stack. With 4 layers and clips on layers 1 and
            ' 3, a wish of +2 is cut to 0 (4 - 1 - 3), and a wish of -3 is cut to -1.
            DeltaLayers = Math.Max(-TopLayer, Math.Min(_Project.Layers.Count - 1 - BottomLayer, DeltaLayers))
        End If

        Dragging.MoveFrames = SnappedAlong
        Dragging.MoveLayers = DeltaLayers
        Dragging.Plan = MomentVerbs.Dragged(_Project, Dragging.Ids, SnappedAlong, DeltaLayers)
    End Sub

    ' An edge of a clip being dragged, trimming or lengthening the clip.
    Private Sub TrimDrag(At As Point)
        Dim AtEnd As Boolean = (Dragging.Kind = DragKind.TrimEnd)
        ' The edge follows the mouse time rounded by CLng, without the half-pixel step of
        ' FrameAtX. Snapping then uses only the pressed clip.
        Dim Where As Long = CLng((_ScrollX + ((At.X - LabelWidth) / _PixelsPerSecond)) * RateD)
        Dim Snapped As List(Of Long) = MomentVerbs.SnapFrames(_Project, New HashSet(Of String) From {Dragging.PressedId})
        Snapped.Add(_Playhead)
        Dim Near As Long? = NearTo(Where, Snapped)
        Dragging.Snapped = Near
        If Near IsNot Nothing Then Where = Near.Value
        ' the range the edge can go to
        Dim Low, High As Long
        ' When TrimRange gives no range, the edge is not clamped here, and Trimmed decides.
        If MomentVerbs.TrimRange(_Project, Dragging.PressedId, AtEnd, Footage, Low, High) Then
            ' a snap outside the range does not count
            If Where < Low OrElse Where > High Then Dragging.Snapped = Nothing
            ' A snap frame outside the range is no longer marked, because the edge will not sit on
            ' it.
            Where = Math.Max(Low, Math.Min(High, Where))
        End If

        Dragging.EdgeFrame = Where
        Dragging.Plan = MomentVerbs.Trimmed(_Project, Dragging.PressedId, AtEnd, Where, Footage)
    End Sub

    ''' <summary>
    ''' The mouse released: a drag asks for its plan, a plain click may narrow the choice.
    ''' </summary>
    Public Sub ReleaseAt(At As Point)
        Scrubbing = False
        Dim State As DragState = Dragging
        ' Dragging is cleared before any event is raised, so handlers already see IsDragging False
        ' and DragMoved (0, 0).
        Dragging = Nothing
        Cursor = CursorAt(At)
        Invalidate()
        If State Is Nothing OrElse _Project Is Nothing Then Return
        ' A press that never passed DragAfter is a click, and it narrows the choice only if it was
        ' a press without Ctrl on a clip already chosen. A trim always raises its plan, even with
        ' no change. A move raises its plan only when it shifts in time or in layers. A refused
        ' plan is raised as well, and its Ok and Why go to the receiver.
        If Not State.Armed Then
            ' released without moving, the choice narrows to the pressed clip
            If State.NarrowTo <> "" Then Choose({State.NarrowTo})
        ElseIf State.Plan IsNot Nothing Then
            ' a move that ends where it began asks for nothing
            If State.Kind <> DragKind.Move OrElse
               State.MoveFrames <> 0 OrElse
               State.MoveLayers <> 0 Then RaiseEvent Wanted(State.Plan)
        End If
    End Sub

    ''' <summary>
    ''' Cancel Dragging.
    ''' </summary>
    Public Sub CancelDrag()
        If Dragging IsNot Nothing Then
            Dragging = Nothing
            Cursor = Cursors.Default
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' If the mouse is being dragged now.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property IsDragging As Boolean
        Get
            ' A press that has not yet drifted DragAfter pixels does not count as dragging.
            Return Dragging IsNot Nothing AndAlso Dragging.Armed
        End Get
    End Property

    ''' <summary>
    ''' The reason why the present drag is refused, or else "".
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DragRefusal As String
        Get
            If Dragging Is Nothing OrElse
               Dragging.Plan Is Nothing Then Return ""
            Return Dragging.Plan.Why
        End Get
    End Property

    ''' <summary>
    ''' While dragging a move, the frames the clips move in time and the layers they move.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DragMoved As (Long, Integer)
        Get
            If Dragging Is Nothing Then Return (0, 0)
            Return (Dragging.MoveFrames, Dragging.MoveLayers)
        End Get
    End Property

    ''' <summary>
    ''' While dragging a trim, the frame the edge would go to.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DragEdge As Long
        Get
            If Dragging Is Nothing Then Return 0
            Return Dragging.EdgeFrame
        End Get
    End Property

    ''' <summary>
    ''' While dragging, the frame the drag snaps to, or nothing.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DragSnappedTo As Long?
        Get
            If Dragging Is Nothing Then Return Nothing
            Return Dragging.Snapped
        End Get
    End Property

    ''' <summary>
    ''' The cursor for a spot: the sizing cursor over the edge of a clip, else the default.
    ''' </summary>
    Public Function CursorAt(At As Point) As Windows.Forms.Cursor
        If _Project Is Nothing Then Return Cursors.Default

        Dim Hit As RowHit = HitAt(At)
        If Hit.Moment IsNot Nothing AndAlso Hit.Edge <> 0 Then
            Return Cursors.SizeWE
        End If
        Return Cursors.Default
    End Function

    ''' <summary>
    ''' The tooltip for a spot.
    ''' </summary>
    Public Function TipAt(At As Point) As String
        If _Project Is Nothing Then Return ""

        Dim Hit As RowHit = HitAt(At)
        Select Case Hit.Part
            Case RowPart.Ruler
                Return "Ruler: Click to put the playhead there, or drag along it to scrub"
            Case RowPart.Label
                Return "Layer: Click to choose this layer; Ctrl+click to choose more than one"
            Case RowPart.ExcludeBox
                Return "Exclude: Tick to leave this layer out: nothing of it is shown or heard, and it is not published"
            Case RowPart.IncludeBox
                Return "Include: Tick so that only the layers that are included take part; with none included, every layer does"
            Case RowPart.PictureLane, RowPart.SoundLane
                If Hit.Moment Is Nothing Then Return ""
                If Hit.Edge <> 0 Then
                    Return "Clip edge: Drag to make the clip shorter or longer"
                Else
                    Return "Clip: Click to choose it (Ctrl+click for more), drag to move it, double-click to split it at the playhead (Delete takes it away)"
                End If
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' A double click on a clip splits it at the playhead.
    ''' </summary>
    Public Sub DoubleClickAt(At As Point)
        If _Project Is Nothing Then Return
        Dim Hit As RowHit = HitAt(At)
        If Hit.Part <> RowPart.PictureLane AndAlso
           Hit.Part <> RowPart.SoundLane Then Return
        If Hit.Moment Is Nothing Then Return
        RaiseEvent Wanted(MomentVerbs.Split(_Project, Hit.Moment.Id, _Playhead))
    End Sub

    ''' <summary>
    ''' A click of the right mouse button: moves the playhead and chooses the clip or layer
    ''' under it if it is not chosen yet. Returns what the right click was over.
    ''' </summary>
    Public Function RightClickAt(At As Point) As RowHit
        Dim Hit As RowHit = HitAt(At)
        If _Project Is Nothing Then Return Hit

        Select Case Hit.Part
            Case RowPart.PictureLane, RowPart.SoundLane, RowPart.Nothing_
                ' the playhead follows on the rows
                If Hit.Layer >= 0 OrElse At.X >= LabelWidth Then
                    PlaceAt(At.X, True)
                End If
            ' and exactly on the ruler
            Case RowPart.Ruler
                PlaceAt(At.X, False)
        End Select

        ' a clip not among the chosen becomes the chosen one
        If Hit.Moment IsNot Nothing AndAlso Not Chosen.Contains(Hit.Moment.Id) Then
            ' A clip that is not chosen becomes the only chosen one.
            Choose({Hit.Moment.Id})
        End If
        If Hit.Part = RowPart.Label AndAlso Hit.Layer >= 0 AndAlso
           Not ChosenLayers.Contains(_Project.Layers(Hit.Layer).Id) Then
            ChooseLayers({_Project.Layers(Hit.Layer).Id})
        End If
        Return Hit
    End Function

    ''' <summary>
    ''' Besides telling what lies under the point, this moves the playhead and the choice just as a
    ''' right click does.
    ''' </summary>
    Private Function PointedAt(At As Point) As VideoSurfaceHit Implements IVideoSurface.PointedAt
        Dim Hit = RightClickAt(At)
        Return New VideoSurfaceHit With {
            .Layer = Hit.Layer,
            .Moment = Hit.Moment,
            .SeamLeft = Hit.SeamLeft,
            .SeamRight = Hit.SeamRight,
            .Gap = Hit.Gap}
    End Function

    ''' <summary>
    ''' The control of this surface.
    ''' </summary>
    Private ReadOnly Property Area As Control Implements IVideoSurface.Area
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The height this surface needs to show the layers.
    ''' </summary>
    Private Function HeightFor(Layers As Integer) As Integer Implements IVideoSurface.HeightFor
        ' One more RowGap sits below the last row. Three layers need 22 + 168 + 6 = 196 pixels.
        Return RulerHeight + RowHeight * Math.Max(1, Layers) + RowGap
    End Function

    Protected Overrides Sub OnMouseWheel(E As MouseEventArgs)
        ' Scrolls and zooms before the base raises MouseWheel, so handlers see the new view.
        Wheeled(E.Location, E.Delta, Control.ModifierKeys)
        MyBase.OnMouseWheel(E)
    End Sub

    ''' <summary>
    ''' A key pressed. Returns true if the key was used.
    ''' </summary>
    Public Function Keyed(Key As Keys) As Boolean Implements IVideoSurface.Keyed
        Dim Verb As KeyVerb = KeyMap.VerbOf(EditorKind.Video, Key)
        Return Verb <> KeyVerb.None AndAlso Keyed(Verb)
    End Function

    ''' <summary>
    ''' Act on the verb of a key. Returns true if it was used.
    ''' </summary>
    Public Function Keyed(Verb As KeyVerb) As Boolean Implements IVideoSurface.Keyed
        Select Case Verb
            Case KeyVerb.StepBack
                ' MoveTo clamps, so a step back at frame 0 changes nothing and raises no event.
                ' The key still counts as used.
                MoveTo(_Playhead - 1)

            Case KeyVerb.StepForward
                MoveTo(_Playhead + 1)

            Case KeyVerb.SecondBack
                MoveTo(_Playhead - SecondFrames())

            Case KeyVerb.SecondForward
                MoveTo(_Playhead + SecondFrames())

            Case KeyVerb.Home
                MoveTo(0)

            Case KeyVerb.[End]
                MoveTo(LastFrame)

            Case KeyVerb.Play
                RaiseEvent Asked(VideoSurfaceAsk.PlayPause)

            Case KeyVerb.Delete
                ' With no project, Delete is not used, and the key is left for others.
                If _Project Is Nothing Then Return False
                RaiseEvent Wanted(MomentVerbs.Delete(_Project, Chosen.ToList()))

            Case KeyVerb.Deselect
                ' Escape with no drag is not used, so another handler may take it.
                If Dragging Is Nothing Then Return False
                CancelDrag()

            Case KeyVerb.Undo
                RaiseEvent Asked(VideoSurfaceAsk.Undo)

            Case KeyVerb.Redo
                RaiseEvent Asked(VideoSurfaceAsk.Redo)

            Case KeyVerb.ZoomIn
                ' Zooms around the middle of the lanes. Since 1.25 × 0.8 = 1, zooming in and then
                ' out returns to the same zoom unless a limit was hit.
                ZoomBy(1.25, LabelWidth + (LaneWidth \ 2))

            Case KeyVerb.ZoomOut
                ZoomBy(0.8, LabelWidth + (LaneWidth \ 2))

            Case Else
                Return False
        End Select
        Return True
    End Function

    ' the number of frames in a second, not below one frame.
    Private Function SecondFrames() As Long
        ' Rounds the rate to whole frames, so 29.97 gives 30 and 23.976 gives 24.
        Return Math.Max(1, CLng(RateD))
    End Function

    ' the arrow keys come to this control as well.
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Without this, the arrow keys would move the focus to another control instead of reaching
        ' this one.
        Select Case keyData And Keys.KeyCode
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub OnPaint(E As PaintEventArgs)
        Dim G As Graphics = E.Graphics
        G.Clear(BackColor)
        If _Project Is Nothing Then Return

        G.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' the rows are drawn below the ruler only
        Dim BelowRuler As New Rectangle(0, RulerHeight, ClientSize.Width,
                                        Math.Max(0, ClientSize.Height - RulerHeight))
        ' Rows, drag and drop ghosts are clipped below the ruler. The ruler is drawn next, and the
        ' playhead is drawn last, over everything.
        Dim State As GraphicsState = G.Save()
        G.SetClip(BelowRuler)
        For Layer = 0 To _Project.Layers.Count - 1
            DrawRow(G, Layer)
        Next
        ' the clips or edge being dragged
        DrawDrag(G)

        ' the ghosts of an item being dropped
        DrawDrop(G)
        G.Restore(State)

        ' the ruler, and the playhead over everything
        DrawRuler(G)
        Dim PlayX As Integer = XOfFrame(_Playhead)
        ' The playhead is drawn only while it falls within the lanes, never over the labels or the
        ' boxes.
        If PlayX >= LabelWidth AndAlso
           PlayX <= ClientSize.Width - CheckWidth Then
            Using Pen As New Pen(Color.FromArgb(220, 30, 30), 1.5!)
                G.DrawLine(Pen, PlayX, 0, PlayX, ClientSize.Height)
            End Using
            Using brush As New SolidBrush(Color.FromArgb(220, 30, 30))
                G.FillPolygon(brush, {New Point(PlayX - 5, 0), New Point(PlayX + 6, 0), New Point(PlayX, 8)})
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Show a set of ghost clips while an item is dragged over.
    ''' </summary>
    Public Sub ShowDrop(Ghosts As IReadOnlyList(Of GhostBlock),
                        Refused As Boolean) Implements IVideoSurface.ShowDrop
        DropGhosts = Ghosts
        DropRefused_ = Refused
        Invalidate()
    End Sub

    ''' <summary>
    ''' Take away the ghost clips.
    ''' </summary>
    Public Sub ClearDrop() Implements IVideoSurface.ClearDrop
        If DropGhosts Is Nothing Then Return
        DropGhosts = Nothing
        DropRefused_ = False
        Invalidate()
    End Sub

    ''' <summary>
    ''' The ghost clips shown, or Nothing.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DropShown As IReadOnlyList(Of GhostBlock) Implements IVideoSurface.DropShown
        Get
            Return DropGhosts
        End Get
    End Property

    ''' <summary>
    ''' If the item shown can't be dropped here.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DropIsRefused As Boolean Implements IVideoSurface.DropIsRefused
        Get
            Return DropRefused_
        End Get
    End Property

    ''' <summary>
    ''' The snap reach at this zoom, in frames, at least one.
    ''' </summary>
    Public Function SnapFramesWide() As Long Implements IVideoSurface.SnapFramesWide
        ' At 20 pixels a second and 30 frames a second, this is 6 / 20 × 30 = 9 frames. At 4000
        ' pixels a second it would round to 0, so it is raised to 1.
        Return Math.Max(1, CLng((SnapReach / _PixelsPerSecond) * RateD))
    End Function

    ''' <summary>
    ''' The layer on which the point falls, or -1.
    ''' </summary>
    Public Function LayerAt(At As Point) As Integer Implements IVideoSurface.LayerAt
        Return HitAt(At).Layer
    End Function

    ' Washes the place where each ghost clip would fall on its layer.
    Private Sub DrawDrop(G As Graphics)
        If DropGhosts Is Nothing OrElse _Project Is Nothing Then
            Return
        End If
        Dim wash As Color = If(DropRefused_,
                               Color.FromArgb(120, 214, 48, 48),
                               Color.FromArgb(110, 40, 110, 210))
        Using Fill As New SolidBrush(wash),
              Pen As New Pen(If(DropRefused_, Color.DarkRed, Color.RoyalBlue), 1.5!)
            For Each Ghost In DropGhosts
                ' Ghosts on layers the project lacks are skipped.
                If Ghost.Layer < 0 OrElse Ghost.Layer >= _Project.Layers.Count Then
                    Continue For
                End If
                ' the picture and sound lanes the ghost takes
                For Each Picture In {True, False}
                    If If(Picture, Not Ghost.Picture, Not Ghost.Sound) Then
                        Continue For
                    End If
                    Dim Lane As Rectangle = LaneRectangle(Ghost.Layer, Picture)
                    Dim Left As Integer = XOfFrame(Ghost.From)
                    Dim Right As Integer = XOfFrame(Ghost.Till)
                    ' A ghost is at least 3 pixels wide, so even a short one can be seen.
                    Dim Block As New Rectangle(Left, Lane.Top + 1, Math.Max(3, Right - Left), Lane.Height - 2)
                    G.FillRectangle(Fill, Block)
                    G.DrawRectangle(Pen, Block.X, Block.Y, Block.Width - 1, Block.Height - 1)
                Next
            Next
        End Using
    End Sub

    ' Draws the drag: the moved clips where they would land, or the line of the trimmed
    ' edge, in red when refused, and the line of the frame the drag snaps to.
    Private Sub DrawDrag(G As Graphics)
        If Dragging Is Nothing OrElse
           Not Dragging.Armed OrElse
           _Project Is Nothing Then Return

        ' A drag is drawn refused until it has a plan and whenever its plan is not Ok.
        Dim Refused As Boolean = Dragging.Plan Is Nothing OrElse Not Dragging.Plan.Ok
        Dim Wash As Color = If(Refused,
                               Color.FromArgb(120, 214, 48, 48),
                               Color.FromArgb(110, 40, 110, 210))
        Using Fill As New SolidBrush(Wash),
              Pen As New Pen(Color.FromArgb(If(Refused, 230, 200),
                                            If(Refused, Color.DarkRed, Color.RoyalBlue)), 1.5!)

            If Dragging.Kind = DragKind.Move Then
                ' every dragged clip is drawn shifted in time and in layers.
                Dim Rate As Instant = _Project.Rate
                For Each Id In Dragging.Ids
                    Dim Layer As Integer
                    Dim One As VideoMoment = MomentVerbs.Locate(_Project, Id, Layer)
                    If One Is Nothing Then Continue For
                    ' The start moves by MoveFrames divided by the rate. 75 frames at 30 frames a
                    ' second is 2.5 s.
                    Dim Picked As VideoMoment = One.Changed(Nothing, Nothing, One.Start + (New Instant(Dragging.MoveFrames, 1) / Rate), Nothing)

                    For Each IsPictureLane In {True, False}
                        ' MoveDrag already keeps Layer + MoveLayers within the stack.
                        Dim Block As Rectangle = BlockRectangle(Layer + Dragging.MoveLayers, Picked, IsPictureLane)
                        If Block.IsEmpty Then Continue For

                        G.FillRectangle(Fill, Block)
                        G.DrawRectangle(Pen, Block.X, Block.Y, Block.Width - 1, Block.Height - 1)
                    Next
                Next
            Else
                Dim Layer As Integer
                Dim One As VideoMoment = MomentVerbs.Locate(_Project, Dragging.PressedId, Layer)
                If One Is Nothing Then Return
                ' The line of a trim stands at EdgeFrame, over each lane the clip has.
                Dim Left As Integer = XOfFrame(Dragging.EdgeFrame)

                ' the new place of the edge, over both lanes of the clip
                For Each Picture In {True, False}
                    Dim Block As Rectangle = BlockRectangle(Layer, One, Picture)
                    If Block.IsEmpty Then Continue For
                    G.DrawLine(Pen, Left, Block.Top - 2, Left, Block.Bottom + 2)
                Next
            End If
        End Using

        ' the frame the drag snaps to
        If Dragging.Snapped IsNot Nothing Then
            Using Pen As New Pen(Color.FromArgb(200, 255, 140, 0), 1)
                Dim X As Integer = XOfFrame(Dragging.Snapped.Value)
                G.DrawLine(Pen, X, RulerHeight, X, ClientSize.Height)
            End Using
        End If
    End Sub

    ' Draws the time ruler with its ticks and times.
    Private Sub DrawRuler(G As Graphics)
        Using back As New SolidBrush(Color.FromArgb(244, 245, 247))
            G.FillRectangle(back, 0, 0, ClientSize.Width, RulerHeight)
        End Using

        Using Tick As New Pen(Color.Silver)
            G.DrawLine(Tick, 0, RulerHeight - 1, ClientSize.Width, RulerHeight - 1)

            Dim TickGap As Double = TickStep()
            ' Ticks start at a whole multiple of the step, so their labels stay on the same times
            ' while scrolling. At a scroll of 13.4 with a step of 5, the first tick is at 10.
            Dim First As Double = Math.Floor(_ScrollX / TickGap) * TickGap
            Dim Last As Double = _ScrollX + (LaneWidth / _PixelsPerSecond)

            ' the ticks stay above the lanes
            Dim State As GraphicsState = G.Save()
            G.SetClip(New Rectangle(LabelWidth, 0, LaneWidth, RulerHeight))

            ' One more step beyond the view draws the tick that is only partly visible. The clip
            ' keeps the ticks over the lanes.
            For Time As Double = First To Last + TickGap Step TickGap
                Dim X As Integer = XOfSeconds(Time)
                G.DrawLine(Tick, X, RulerHeight - 7, X, RulerHeight - 1)
                TextRenderer.DrawText(G, SecondsText(Time), Font, New Point(X + 2, 3), Color.DimGray,
                                      TextFormatFlags.NoPadding)
            Next
            G.Restore(State)
        End Using
    End Sub

    ' The distance in seconds between the ticks of the ruler at this zoom, the first at
    ' least 70 pixels wide.
    Private Function TickStep() As Double
        ' The first step at least 70 pixels wide is taken. At 20 pixels a second that is 5 s,
        ' since 5 × 20 = 100, and at 1 pixel a second it is 120 s.
        Dim Steps As Double() = {0.1, 0.2, 0.5, 1, 2, 5, 10, 15, 30, 60, 120, 300, 600, 1800, 3600}
        For Each Step_ In Steps
            If (Step_ * _PixelsPerSecond) >= 70 Then Return Step_
        Next
        Return 3600
    End Function

    ' The text of a time on the ruler: tenths of seconds, seconds, minutes or hours.
    Private Shared Function SecondsText(Seconds As Double) As String
        ' The small addition keeps a sum like 2.9999999 reading as "3s". Examples: 2.5 gives
        ' "2.5s", 12 gives "12s", 90 gives "1:30", and 3725 gives "1:02:05".
        Dim Whole As Long = CLng(Math.Floor(Seconds + 0.00001))
        If Math.Abs(Seconds - Whole) > 0.001 Then Return Seconds.ToString("0.0", CultureInfo.InvariantCulture) & "s"
        If Whole >= 3600 Then Return $"{Whole \ 3600}:{(Whole \ 60) Mod 60:00}:{Whole Mod 60:00}"
        If Whole >= 60 Then Return $"{Whole \ 60}:{Whole Mod 60:00}"
        Return Whole.ToString() & "s"
    End Function

    ' Draws a row, if it is within reach of the screen.
    Private Sub DrawRow(G As Graphics, Layer As Integer)
        Dim Top As Integer = RowTop(Layer)
        ' Rows wholly above the ruler or below the control are not drawn.
        If Top + RowHeight < RulerHeight Then Return
        If Top > ClientSize.Height Then Return

        Dim One As VideoLayer = _Project.Layers(Layer)
        Dim TakesPart As Boolean = _Project.Takes(One)

        ' the background of the lanes
        Using Shade As New SolidBrush(Color.FromArgb(248, 248, 250))
            G.FillRectangle(Shade, LabelWidth, Top, LaneWidth, PictureHeight + SoundHeight)
        End Using
        Using Line As New Pen(Color.Gainsboro)
            G.DrawRectangle(Line, LabelWidth, Top, LaneWidth - 1, PictureHeight + SoundHeight - 1)
            G.DrawLine(Line, LabelWidth, Top + PictureHeight, LabelWidth + LaneWidth - 1, Top + PictureHeight)
        End Using

        ' a chosen layer is shaded
        If ChosenLayers.Contains(One.Id) Then
            Using Select_ As New SolidBrush(Color.FromArgb(205, 224, 247))
                G.FillRectangle(Select_, 0, Top, 70, PictureHeight + SoundHeight)
            End Using
        End If

        ' the name of the layer, gray if it takes no part
        TextRenderer.DrawText(G, VideoNouns.LayerName(Layer, _Project.Layers.Count), Font,
                              New Rectangle(0, Top, LabelWidth - 6, PictureHeight + SoundHeight),
                              If(TakesPart, Color.Black, Color.Gray),
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.Right Or
                              TextFormatFlags.NoPadding)

        ' the clips stay within the lanes of their row.
        Dim State As GraphicsState = G.Save()
        ' Intersected with the clip of OnPaint, and the top is held at the ruler, so clips of a
        ' row partly scrolled away never draw over the ruler.
        G.SetClip(New Rectangle(LabelWidth, Math.Max(RulerHeight, Top),
                                LaneWidth, PictureHeight + SoundHeight),
                  CombineMode.Intersect)
        For Each Moment In One.Moments
            For Each Picture In {True, False}
                Dim Block As Rectangle = BlockRectangle(Layer, Moment, Picture)
                ' Blocks wholly left or right of the view are skipped.
                If Block.IsEmpty OrElse Block.Right < LabelWidth OrElse
                   Block.Left > ClientSize.Width Then Continue For
                DrawBlock(G, Moment, Block, Picture, TakesPart)
            Next
        Next
        G.Restore(State)

        ' the exclude box and the include box.
        Const CheckSize As Integer = 14
        ' The boxes are each centred in half of CheckWidth. At a width of 600, the exclude box
        ' spans 552 to 566 and the include box 579 to 593, on each side of the split HitAt uses at
        ' 573.
        Const Gap As Integer = CheckWidth \ 2
        Dim ExcludeBox As New Rectangle(ClientSize.Width - CheckWidth + ((Gap - CheckSize) \ 2),
                                        Top + 18, CheckSize, CheckSize)
        Dim IncludeBox As New Rectangle(ExcludeBox.Left + Gap, ExcludeBox.Top, CheckSize, CheckSize)

        Using thin As New Pen(Color.DimGray)
            G.DrawRectangle(thin, ExcludeBox)
            G.DrawRectangle(thin, IncludeBox)
        End Using

        If One.Excluded Then
            Using cross As New Pen(Color.FromArgb(190, 40, 40), 2.0F)
                ' a red cross in the exclude box
                G.DrawLine(cross, ExcludeBox.Left + 3, ExcludeBox.Top + 3, ExcludeBox.Right - 3, ExcludeBox.Bottom - 3)
                G.DrawLine(cross, ExcludeBox.Left + 3, ExcludeBox.Bottom - 3, ExcludeBox.Right - 3, ExcludeBox.Top + 3)
            End Using
        End If

        If One.Included Then
            Using check As New Pen(Color.FromArgb(30, 110, 60), 2.0F)
                G.DrawLines(check, {
                    New Point(IncludeBox.Left + 3, IncludeBox.Top + 7),
                    New Point(IncludeBox.Left + 6, IncludeBox.Top + 10),
                    New Point(IncludeBox.Left + 11, IncludeBox.Top + 3)})
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draw a clip on its lane: its shade, its border, its thumbnail and its name, marked
    ''' when its asset is missing or changed.
    ''' </summary>
    Private Sub DrawBlock(G As Graphics, One As VideoMoment, Block As Rectangle, IsPicture As Boolean, TakesPart As Boolean)
        Dim Wash As Color = If(IsPicture, PictureShade, SoundShade)
        ' Clips of a layer that takes no part are drawn gray, whatever their lane.
        If Not TakesPart Then Wash = Color.FromArgb(225, 225, 228)
        Dim Selected As Boolean = Chosen.Contains(One.Id)
        ' The picture shade 188, 212, 238 becomes 148, 187, 248 when the clip is chosen.
        If Selected Then
            ' deeper and bluer when chosen
            Wash = Color.FromArgb(Math.Max(0, Wash.R - 40),
                                  Math.Max(0, Wash.G - 25),
                                  Math.Min(255, Wash.B + 10))
        End If
        Dim State As AssetMark = AssetMark.Fine
        If Marks IsNot Nothing Then
            ' A failing Marks callback counts as Fine, so the exception never leaves OnPaint.
            Try
                State = Marks(One.Asset)
            Catch Ex As Exception
                State = AssetMark.Fine
            End Try
        End If

        Using Fill As New SolidBrush(Wash)
            G.FillRectangle(Fill, Block)
        End Using

        ' hatched over if the asset is missing
        If State = AssetMark.Missing Then
            Using Hatch As New HatchBrush(HatchStyle.WideUpwardDiagonal,
                                          Color.FromArgb(200, 214, 60, 60),
                                          Color.FromArgb(0, 255, 255, 255))
                G.FillRectangle(Hatch, Block)
            End Using
        End If

        ' the border color tells the state of the asset and if the clip is chosen
        Dim Edging As Color
        Select Case State
            Case AssetMark.Changed
                ' a changed asset, less red than a missing one
                Edging = Color.FromArgb(214, 130, 20)
            Case AssetMark.Missing
                Edging = Color.FromArgb(190, 40, 40)
            Case Else
                Edging = If(Selected,
                        Color.FromArgb(20, 90, 200),
                        If(TakesPart, Edge, Color.Silver))
        End Select
        Using Pen As New Pen(Edging, If(Selected OrElse State <> AssetMark.Fine, 2.0!, 1.0!))
            If State = AssetMark.Changed Then Pen.DashStyle = DashStyle.Dash
            G.DrawRectangle(Pen, Block.X, Block.Y, Block.Width - 1, Block.Height - 1)
        End Using

        ' a thumbnail at the left of a picture clip whose asset isn't missing
        Dim TextLeft As Integer = Block.Left + 2
        ' A thumbnail is drawn only on a picture clip more than 48 pixels wide.
        If IsPicture AndAlso State <> AssetMark.Missing AndAlso
           Thumbnails IsNot Nothing AndAlso Block.Width > 48 Then
            Dim Thumb As Image = Nothing
            ' A failing Thumbnails callback means no thumbnail, for the same reason.
            Try
                Thumb = Thumbnails(One)
            Catch Ex As Exception
                Thumb = Nothing
            End Try
            If Thumb IsNot Nothing Then
                Dim Height As Integer = Block.Height - 4
                ' Keeps the aspect of the image, and the Max guards against a zero height. A lane
                ' 28 high gives 24 pixels, and a 160 × 90 image is 43 wide, but never more than
                ' half the block.
                Dim Wide As Integer = Math.Max(1, CInt((Height * Thumb.Width) / Math.Max(1, Thumb.Height)))
                Wide = Math.Min(Wide, Block.Width \ 2)
                ' The name moves right only when the thumbnail was drawn.
                Try
                    G.DrawImage(Thumb, New Rectangle(TextLeft, Block.Top + 2, Wide, Height))
                    TextLeft += Wide + 3
                Catch Ex As Exception
                    ' ignore drawing issues...
                End Try
            End If
        End If

        Dim Asset As VideoAsset = _Project.AssetById(One.Asset)
        ' With no asset of that id, the raw id is shown.
        Dim Name As String = If(Asset Is Nothing, One.Asset, NameOf_(Asset))
        If State = AssetMark.Missing Then Name = "Missing: " & Name
        If State = AssetMark.Changed Then Name = "Changed: " & Name
        Dim TextWide As Integer = Block.Right - TextLeft
        ' No name is drawn in 24 pixels or less.
        If TextWide > 24 Then
            TextRenderer.DrawText(G, Name, Font, New Rectangle(TextLeft, Block.Top, TextWide - 2, Block.Height),
                                  If(TakesPart, Color.Black, Color.Gray),
                                  TextFormatFlags.EndEllipsis Or TextFormatFlags.Left Or TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter)
        End If
    End Sub

    ''' <summary>
    ''' The name shown for an asset.
    ''' </summary>
    Public Shared Function NameOf_(Asset As VideoAsset) As String
        Return NameOfFile(Asset.Name)
    End Function

    ''' <summary>
    ''' The name of a file without its folder and extension, and without a ".dmref" ending.
    ''' </summary>
    Public Shared Function NameOfFile(FileName As String) As String
        ' Nothing gives "". The 6 is the length of ".dmref", so "clips\take.mp4.dmref" gives
        ' "take.mp4" and then "take".
        Dim Name As String = IO.Path.GetFileName(If(FileName, ""))
        If Name.EndsWith(".dmref", StringComparison.OrdinalIgnoreCase) Then
            Name = Name.Substring(0, Name.Length - 6)
        End If
        Return IO.Path.GetFileNameWithoutExtension(Name)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The ToolTip is created here and not through a components container, so it is
            ' disposed here.
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' What a drag does: move the clips, or trim the start or the end of a clip.
    Private Enum DragKind
        Move
        TrimStart
        TrimEnd
    End Enum

    ' The part of the rows a place falls on.
    Public Enum RowPart
        Nothing_
        Ruler
        Label
        ' the box to exclude the layer
        ExcludeBox
        ' the box to include the layer
        IncludeBox
        ' the picture and sound lanes of a layer
        PictureLane
        SoundLane
    End Enum

    ''' <summary>
    ''' What lies under a place of the rows.
    ''' </summary>
    Public Structure RowHit
        Public Part As RowPart
        ''' <summary>
        ''' the index of the layer hit, or -1 if none.
        ''' </summary>
        Public Layer As Integer
        ''' <summary>
        ''' the clip hit, or Nothing.
        ''' </summary>
        Public Moment As VideoMoment
        ''' <summary>
        ''' the frame under the place.
        ''' </summary>
        Public Frame As Long
        ''' <summary>
        ''' -1 if the left edge of the clip is hit, +1 if the right edge, and 0 if neither.
        ''' </summary>
        Public Edge As Integer
        ''' <summary>
        ''' If a seam of two touching clips is hit, the left clip.
        ''' </summary>
        Public SeamLeft As VideoMoment
        ''' <summary>
        ''' If a seam of two touching clips is hit, the right clip.
        ''' </summary>
        Public SeamRight As VideoMoment
        ''' <summary>
        ''' The gap hit on the layer, or Nothing.
        ''' </summary>
        Public Gap As GapSpan
    End Structure

    ' The state of a drag, between mouse down and mouse up.
    Private NotInheritable Class DragState

        Public Kind As DragKind
        ' where the mouse was pressed
        Public Origin As Point
        ' True once the mouse has drifted far enough to drag
        Public Armed As Boolean
        ' the id of the pressed clip
        Public PressedId As String = ""
        ' the ids of the clips being moved
        Public ReadOnly Ids As New List(Of String)
        ' the layer pressed on
        Public OriginDepth As Integer
        ' how many frames the clips move in time
        Public MoveFrames As Long
        ' how many layers the clips move
        Public MoveLayers As Integer
        ' the frame the trimmed edge would go to
        Public EdgeFrame As Long
        ''' <summary>
        ''' The plan of the present drag, Nothing until the first armed move, and rebuilt on every
        ''' move after.
        ''' </summary>
        Public Plan As VerbPlan
        ' the frame the drag snaps to, if any
        Public Snapped As Long? = Nothing
        ' the clip the choice narrows to at the release, if no drag came first
        Public NarrowTo As String = ""

    End Class

End Class
