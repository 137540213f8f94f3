Imports FenreVel

''' <summary>The multilayer audio editor: time on the x axis, one lane per layer. It shows the script's
''' audio layers and reports what you did. Every clip move, retime and mix change is asked as an
''' <see cref="AudioStep"/>, and the host applies it. A take being recorded draws its bar on a lane.</summary>
<System.ComponentModel.DesignerCategory("Code")>
Friend NotInheritable Class AudioLayersView
Inherits Panel
Implements ILayerSurface

#Region "Events"

''' <summary>The selection or the playhead changed.</summary>
Friend Event SelectionChanged() Implements ILayerSurface.SelectionChanged

''' <summary>The view changed.</summary>
Friend Event ViewChanged() Implements ILayerSurface.ViewChanged

''' <summary>I ask for a mix change (this class never changes a project).</summary>
Friend Event MixAsked(Layer As Integer, What As String, Value As Double) Implements ILayerSurface.MixAsked

''' <summary>I ask for a layer menu shown at this client position. The layer rides along, and InRange says
''' whether the selection covers where you clicked. My host owns the menu.</summary>
Friend Event LayerMenuAsked(LayerOn As Integer, At As Point, InRange As Boolean) Implements ILayerSurface.LayerMenuAsked

''' <summary>I ask for a clip trim; my host owns the clip.</summary>
Friend Event TrimAsked(Layer As Integer, AtEnd As Boolean, From As Long, [To] As Long) Implements ILayerSurface.TrimAsked

''' <summary>I ask for a step.</summary>
Friend Event StepAsked(Step_ As AudioStep) Implements ILayerSurface.StepAsked

''' <summary>Files were dropped. The layer and the frame where they fell ride along, and my host owns
''' the project.</summary>
Friend Event FilesDropped(Paths As String(), Layer As Integer, AtFrame As Long) Implements ILayerSurface.FilesDropped

''' <summary>A clip's stretch settled: MomentId, the start frame, the new length in frames.</summary>
Friend Event StretchAsked(MomentId As String, StartFrame As Long, LengthFrames As Long) Implements ILayerSurface.StretchAsked

''' <summary>Something worth a line in the messages bar.</summary>
Friend Event Said(Text As String) Implements ILayerSurface.Said

#End Region

#Region "Members"

''' <summary>The one time view shared by every lane: scroll, zoom, selection and playhead.</summary>
Private ReadOnly View As New TimeView

''' <summary>The zoom bar.</summary>
Private ReadOnly Zoom As New ZoomBar

''' <summary>The scroll bar.</summary>
Private ReadOnly Scroller As New ZoomBar

''' <summary>The panel that holds the lanes.</summary>
Private ReadOnly Stack As New Panel

''' <summary>One lane per layer.</summary>
Private ReadOnly Lanes As New List(Of AudioEditLayer)

''' <summary>What is shown; the host rebuilds it and shows it back.</summary>
Private Project As AudioProject

''' <summary>How the host finds a file on disk.</summary>
Private PathOf As Func(Of AudioSource, String) = Function(S) ""

''' <summary>Hush while I move things myself, so my own motion says nothing.</summary>
Private Quiet As Boolean

''' <summary>The layer you last pointed at.</summary>
Private CurrentLayer As Integer

''' <summary>Whether the host is playing.</summary>
Private Playing As Boolean

''' <summary>Where the playhead goes back to when playing stops.</summary>
Private CursorBeforePlay As Double

''' <summary>Where my playhead last stood.</summary>
Private LastPosition As Double

''' <summary>I am moving the playhead myself.</summary>
Private Moving As Boolean

''' <summary>Lets a sliding mix change settle before it is said as a step.</summary>
Private WithEvents MixRest As New Timer

''' <summary>A mix change waits to be said as a step.</summary>
Private MixPending As Boolean

''' <summary>The peaks of each source, as the host hands them.</summary>
Private PeaksOf As Func(Of AudioSource, PeakSet)

#End Region

#Region "Lifetime"

''' <summary>The zoom bar above the lanes and the scroll bar below them, both on the one view, and
''' the lanes between, where bare space takes dropped recordings.</summary>
Friend Sub New()

    ' The bars leave the layer-names column clear, 104 wide as it is on the lanes.
    Zoom.View = View : Zoom.LeftInset = 104 : Zoom.Dock = DockStyle.Top
    Scroller.View = View : Scroller.LeftInset = 104 : Scroller.ScrollOnly = True : Scroller.Dock = DockStyle.Bottom
    Stack.Dock = DockStyle.Fill : Stack.AutoScroll = True : Stack.AllowDrop = True
    AddHandler Stack.DragOver, AddressOf SpaceDragged
    AddHandler Stack.DragDrop, AddressOf SpaceDropped
    AddHandler View.Changed, AddressOf ViewMoved
    MixRest.Interval = 200
    ' Docking lays out the last added first, so the bars take their edges and the lanes fill the
    ' rest.
    Controls.Add(Stack) : Controls.Add(Scroller) : Controls.Add(Zoom)

End Sub

Protected Overrides Sub Dispose(Disposing As Boolean)

    If Disposing Then MixRest.Dispose()
    MyBase.Dispose(Disposing)

End Sub

''' <summary>A drag over the bare space: recordings may land here, on a layer of their own.</summary>
Private Sub SpaceDragged(Sender As Object, E As DragEventArgs)

    Dim Recordings = AudioEditLayer.RecordingsIn(E.Data)
    E.Effect = If(Recordings.Length > 0, DragDropEffects.Copy, DragDropEffects.None)
    RaiseEvent Said(If(Recordings.Length > 0, "Let go here to put it on a layer of its own.", ""))

End Sub

''' <summary>Recordings land on bare space: they go to a new layer after the last, where the host
''' puts them.</summary>
Private Sub SpaceDropped(Sender As Object, E As DragEventArgs)

    RaiseEvent Said("")
    Dim Recordings = AudioEditLayer.RecordingsIn(E.Data)
    If Recordings.Length = 0 Then Exit Sub
    ' All lanes share one View, so the first lane converts for all; a drop left of time zero, or
    ' onto a project with no lanes yet, lands on frame 0. Lanes.Count is the index one past the
    ' last layer.
    Dim At As Double = If(Lanes.Count = 0, 0, Math.Max(0, Lanes(0).FromPixel(Lanes(0).PointToClient(New Point(E.X, E.Y)).X)))
    RaiseEvent FilesDropped(Recordings, Lanes.Count, Frames(At))

End Sub

#End Region

#Region "The ruler"

''' <summary>The view moved: say so, unless I moved it myself or the playhead stayed where it was.</summary>
Private Sub ViewMoved()

    If Quiet OrElse Moving Then Exit Sub
    If View.Position = LastPosition Then Exit Sub
    LastPosition = View.Position
    ' While playing, a playhead you move becomes where it returns to when play stops.
    If Playing Then CursorBeforePlay = View.Position
    RaiseEvent SelectionChanged()

End Sub

''' <summary>The project's rate, never below one.</summary>
Private ReadOnly Property Rate As Double
    Get
        ' Rate is used as a divisor from seconds to frames, so a zero or negative project rate is
        ' held at one.
        Return Math.Max(1, Project.Rate)
    End Get
End Property

''' <summary>The frame a time in seconds lands on.</summary>
Private Function Frames(Seconds As Double) As Long
    ' CLng rounds to nearest, with halves going to even, and negative times clamp to 0. Example:
    ' 1.5 s at 48000 is frame 72000.
    Return Math.Max(0, CLng(Seconds * Rate))
End Function

#End Region

#Region "Picture and edits"

Friend Sub Locate(Finder As Func(Of AudioSource, String)) Implements ILayerSurface.Locate
    ' A Nothing finder falls back to one returning an empty string, so ClipsOf never calls
    ' Nothing.
    PathOf = If(Finder, Function(S) "")
End Sub


''' <summary>Shows a project, or a blank one when there is none; the selected clip and layer stay.</summary>
Friend Sub Show_(Made As AudioProject, Peaks As Func(Of AudioSource, PeakSet)) Implements ILayerSurface.Show_

    ' A blank project keeps Project set, so Rate and the layer lookups below always have something
    ' to read.
    Project = If(Made, AudioProject.Blank(48000, 2))
    PeaksOf = Peaks
    ' Selections are saved by MomentId before the lanes are cleared, because the clips are rebuilt
    ' as new objects and only the id survives.
    Dim KeepRange As String = "", KeepLayer = -1
    For Each Lane In Lanes
        Dim S = TryCast(Lane.Selected, AudioEditClip)
        If S IsNot Nothing Then KeepRange = S.MomentId
        If Lane.LayerSelected Then KeepLayer = Lane.Layer
    Next
    Dim KeepClip = If(TryCast(View.SelectionScope, AudioEditClip)?.MomentId, "")
    ' Quiet keeps the rebuild from raising mix steps or selection changes; the single
    ' SelectionChanged comes after Finally.
    Quiet = True
    Stack.SuspendLayout()
    Try
        Do While Lanes.Count < Project.Layers.Count
            Dim Lane As New AudioEditLayer With {.View = View, .Dock = DockStyle.Top}
            Wire(Lane)
            Lanes.Add(Lane)
            Stack.Controls.Add(Lane)
        Loop
        Do While Lanes.Count > Project.Layers.Count
            Dim Gone = Lanes(Lanes.Count - 1) : Lanes.RemoveAt(Lanes.Count - 1)
            Stack.Controls.Remove(Gone) : View.Detach(Gone) : Gone.Dispose()
        Loop
        For Place = 0 To Lanes.Count - 1
            Dim Lane = Lanes(Place), Layer = Project.Layers(Place)
            ' Docking lays out the highest child index first, so this reversed index puts layer 0
            ' in the top lane.
            Stack.Controls.SetChildIndex(Lane, Lanes.Count - 1 - Place)
            Lane.Layer = Place
            Lane.ShowRuler = Place = 0
            Lane.LayerName = Layer.Name
            Lane.Channels = Project.Channels
            Lane.Volume = Layer.Volume
            Lane.Pan = Layer.Pan
            ' Each branch clears the flag going false before setting the other, so the lane never
            ' holds both true at once; when a layer is included, its Excluded flag is not shown.
            If Layer.Included Then
                Lane.Excluded = False
                Lane.Included = True
            Else
                Lane.Included = False
                Lane.Excluded = Layer.Excluded
            End If
            Lane.Clear()
            For Each Item In ClipsOf(Place) : Lane.Add(Item) : Next
            Lane.LayerSelected = (Place = KeepLayer)
        Next
        LayerRule.Show(Lanes)
        Dim Length As Double = Project.Length / Rate
        ' The limit is the project length plus 5% and 2 s, never under 10 s. Example: 60 s gives
        ' 65 s, and 4 s gives 10 s.
        View.SetLimits(0, Math.Max(10, Length * 1.05 + 2))
        For Each Lane In Lanes
            For Each Item As AudioEditClip In Lane.Items
                If KeepRange <> "" AndAlso Item.MomentId = KeepRange Then Lane.Selected = Item
                ' A time selection scoped to a clip is narrowed to where it overlaps that clip's
                ' new bounds.
                If KeepClip <> "" AndAlso Item.MomentId = KeepClip AndAlso View.HasSelection Then View.SetSelection(Math.Max(Item.Start, View.SelectionStart), Math.Min(Item.Finish, View.SelectionFinish), Item)
            Next
        Next
        ' With no lanes, this gives 0.
        CurrentLayer = Math.Max(0, Math.Min(CurrentLayer, Lanes.Count - 1))
    Finally
        Stack.ResumeLayout() : Quiet = False
    End Try
    RaiseEvent SelectionChanged()

End Sub

''' <summary>The clips on this layer.</summary>
Private Function ClipsOf(Layer As Integer) As List(Of AudioEditClip)

    Dim Script = Project.Script
    Dim Clips As New List(Of AudioEditClip)
    ' Overlapping moments on one layer each show only the part no earlier clip covers. Example: a
    ' clip on 0 to 1000 then one from 600 for 1000 samples gives Holds 400, so the second shows
    ' 1000 to 1600, and its source start and curve move on by 400 samples.
    Dim AllReadToHere As Long = 0  ' Every sample of the layer up to here is already covered.
    For Each Item In Script.Layers(Layer).Moments.OrderBy(Function(M) M.Start)
        Dim Starts = SoundOps.StartOf(Script, Item)
        Dim Samples = SoundOps.LengthOf(Script, Item)
        If Samples <= 0 Then Continue For
        Dim Holds As Long = 0
        If Starts < AllReadToHere Then
            ' This clip's head overlaps samples already covered; show only what has not been covered yet.
            If Starts + Samples <= AllReadToHere Then Continue For
            Holds = AllReadToHere - Starts
            Samples -= Holds : Starts = AllReadToHere
        End If
        Dim Source = Project.SourceOf(Item.Asset)
        Dim Label = If(Source Is Nothing, "(missing)", System.IO.Path.GetFileNameWithoutExtension(Source.Name))
        Dim Clip As New AudioEditClip(Starts / Rate, (Starts + Samples) / Rate, Label, If(Source Is Nothing, Project.Channels, Source.Channels)) With {.MomentId = Item.Id, .Tag = Item.Id}
        Clip.SourceStart = (SoundOps.Samples(Script, Item.In) + Holds) / Rate
        Clip.Curve = Item.Volume
        Clip.CurveShift = Holds
        Clip.CurveRate = Project.Rate
        If Source IsNot Nothing Then
            ' A file the host cannot find stays unset; an errant host must not stop the picture.
            Dim Path = ""
            Try : Path = PathOf(Source) : Catch ex As Exception : End Try
            If Path <> "" AndAlso IO.File.Exists(Path) Then Clip.SourcePath = Path
            Clip.SourceRate = Source.Rate
            Clip.SourceLength = Source.Frames / CDbl(Source.Rate)
        End If
        Clips.Add(Clip)
        AllReadToHere = Starts + Samples
    Next
    Return Clips

End Function

''' <summary>The lane reports what you did; this view turns it into steps.</summary>
Private Sub Wire(Lane As AudioEditLayer)

    ' Each handler reads Lane.Layer when the event fires, so it follows the renumbering done in
    ' Show_.
    AddHandler Lane.ItemChanged, Sub(Item, Grip) ClipChanged(Lane, Item, Grip)
    AddHandler Lane.ItemChanging, Sub(Item, Grip) If Not Quiet Then RaiseEvent Said(Item.Text & "   " & LayerBasic.TimeText(Item.Start, 0.01) & " to " & LayerBasic.TimeText(Item.Finish, 0.01))
    AddHandler Lane.Refused, Sub(Item, Why) If Not Quiet Then RaiseEvent Said(Why)
    AddHandler Lane.DropChecked, Sub(Item, Why) RaiseEvent Said(If(Why = "", "", "Cannot go there: " & Why))
    AddHandler Lane.SelectionChanged, Sub() If Not Quiet Then RaiseEvent SelectionChanged()
    AddHandler Lane.ExcludedChanged, Sub() MixChanged(False)
    AddHandler Lane.IncludedChanged, Sub() MixChanged(False)
    AddHandler Lane.VolumeChanged, Sub() MixChanged(True)
    AddHandler Lane.PanChanged, Sub() MixChanged(True)
    AddHandler Lane.FilesLetGo, Sub(Paths, At) RaiseEvent FilesDropped(Paths, Lane.Layer, Frames(At))
    AddHandler Lane.ItemOpened, Sub(Item) ClipOpened(Lane, Item)
    AddHandler Lane.MouseDown, Sub(S, E) CurrentLayer = Lane.Layer
    AddHandler Lane.MouseUp, Sub(S, E) Pointed(Lane, E)

End Sub

''' <summary>A clip was opened: ask for a split where the cursor lies.</summary>
Private Sub ClipOpened(Lane As AudioEditLayer, Item As StretchItem)

    If Quiet Then Exit Sub
    If TypeOf Item IsNot AudioEditClip Then Exit Sub
    Dim Clip = DirectCast(Item, AudioEditClip)
    ' The cut falls where your cursor lies.
    Dim At = Selection()
    ' The cut must fall strictly inside the clip. Example: for a clip on frames 1000 to 2000, a
    ' cursor at 1000 or 2000 is refused and 1500 cuts; with a range selected, the cut falls at its
    ' start.
    If At.Item1 <= Frames(Clip.Start) OrElse At.Item1 >= Frames(Clip.Finish) Then
        RaiseEvent Said("Your cursor isn't on the clip.") : Exit Sub  ' No middle, no cut.
    End If
    RaiseEvent StepAsked(AudioStep.Splitting(Lane.Layer, At.Item1))

End Sub

''' <summary>Right clicking a layer puts you on that layer and asks the host to show the menu.</summary>
Private Sub Pointed(Lane As AudioEditLayer, E As MouseEventArgs)

    ' Clicks left of x 104, the same width LaneWidth subtracts, are not taken as a request for the
    ' layer menu.
    If E.Button <> MouseButtons.Right OrElse E.X < 104 Then Exit Sub
    CurrentLayer = Lane.Layer
    ' The layer's menu must know whether the selection is where you clicked.
    Dim At = Lane.FromPixel(E.X)
    Dim InRange = Lane.RangeSelected AndAlso At >= View.SelectionStart AndAlso At <= View.SelectionFinish
    ' The point goes from lane coordinates through the screen to this view's client coordinates.
    RaiseEvent LayerMenuAsked(Lane.Layer, PointToClient(Lane.PointToScreen(E.Location)), InRange)

End Sub

''' <summary>A clip was moved or resized in time; the grip tells which.</summary>
Private Sub ClipChanged(Lane As AudioEditLayer, Item As StretchItem, Grip As StretchGrip)

    If Quiet Then Exit Sub
    Dim Clip = TryCast(Item, AudioEditClip)
    If Clip Is Nothing Then Exit Sub
    Select Case Grip
        Case StretchGrip.Body
            ' How many clips across the layers show this same moment.
            Dim ClipSum As Integer = Lanes.Sum(Function(L) L.Items.OfType(Of AudioEditClip).Count(Function(C) C.MomentId = Clip.MomentId))
            RaiseEvent StepAsked(AudioStep.Placing(Clip.MomentId, Lane.Layer, Frames(Clip.Start), ClipSum > 1))
        Case StretchGrip.StartEdge, StretchGrip.FinishEdge
            ' The length is the difference of two rounded frames, so start plus length always
            ' equals the rounded finish frame.
            RaiseEvent StepAsked(AudioStep.Retiming(Clip.MomentId, Frames(Clip.Start), Frames(Clip.SourceStart), Frames(Clip.Finish) - Frames(Clip.Start)))
        Case StretchGrip.StartStretch, StretchGrip.FinishStretch
            RaiseEvent StretchAsked(Clip.MomentId, Frames(Clip.Start), Frames(Clip.Finish) - Frames(Clip.Start))
        Case Else
            ' No step is asked for other grips, so the lanes are redrawn from the project, undoing
            ' what the lane showed locally.
            Show_(Project, PeaksOf)
    End Select

End Sub

''' <summary>A layer's mix changed: a sliding change waits for the timer, any other is said at once.</summary>
Private Sub MixChanged(Sliding As Boolean)

    If Quiet Then Exit Sub
    LayerRule.Show(Lanes)
    MixPending = True
    ' A pending slide is cancelled, since the settled step compares every lane anyway.
    MixRest.Stop()
    ' BeginInvoke posts the call, so a toggle's step is said after the current lane event returns.
    If Sliding Then MixRest.Start() Else BeginInvoke(DirectCast(AddressOf MixSettled, Action))

End Sub

Private Sub MixRest_Tick(Sender As Object, E As EventArgs) Handles MixRest.Tick

    MixRest.Stop()
    MixSettled()

End Sub

''' <summary>What you did since the last step, said as one step against what the project says
''' is on each layer.</summary>
Private Sub MixSettled()

    ' MixPending makes a second call, from the timer or a posted call, do nothing once the step
    ' was said.
    If Not MixPending OrElse Quiet Then Exit Sub
    MixPending = False
    Dim Changes As New List(Of (Layer As Integer, Volume As Double, Pan As Double, Excluded As Boolean, Included As Boolean))
    Dim Reading As String = ""
    ' Every lane is compared with the project rather than tracked per change, so all changes since
    ' the last step become one step. Its name follows the first changed layer: include, then
    ' exclude, then pan, then volume.
    For Layer = 0 To Math.Min(Lanes.Count, Project.Layers.Count) - 1
        Dim Lane = Lanes(Layer), Audio = Project.Layers(Layer)
        If Lane.Volume <> Audio.Volume OrElse Lane.Pan <> Audio.Pan OrElse Lane.Excluded <> Audio.Excluded OrElse Lane.Included <> Audio.Included Then
            Changes.Add((Layer, Lane.Volume, Lane.Pan, Lane.Excluded, Lane.Included))
            If Reading = "" Then Reading = If(Lane.Included <> Audio.Included, If(Lane.Included, "Include Layer", "Do Not Include Layer"), If(Lane.Excluded <> Audio.Excluded, If(Lane.Excluded, "Exclude Layer", "Do Not Exclude Layer"), If(Lane.Pan <> Audio.Pan, "Layer Pan", "Layer Volume")))
        End If
    Next
    If Changes.Count = 0 Then Exit Sub
    ' The step captures the changes by layer index and skips any index the project it is applied
    ' to no longer has.
    RaiseEvent StepAsked(New AudioStep(Reading, Function(P) Changes.Aggregate(P, Function(Q, C) If(C.Layer < Q.Layers.Count, Q.WithLayer(C.Layer, Q.Layers(C.Layer).Mixed(C.Volume, C.Pan).WithExclusion(C.Excluded, C.Included)), Q))))

End Sub

Friend Function SelectedClipDeletion() As AudioStep Implements ILayerSurface.SelectedClipDeletion

    For Each Lane In Lanes
        Dim C = TryCast(Lane.Selected, AudioEditClip)
        If C IsNot Nothing Then Return AudioStep.RemovingClip(C.MomentId)
    Next
    Return Nothing

End Function

Friend Function SelectedClip() As String Implements ILayerSurface.SelectedClip

    For Each Lane In Lanes
        Dim C = TryCast(Lane.Selected, AudioEditClip)
        If C IsNot Nothing Then Return C.MomentId
    Next
    Return ""

End Function

''' <summary>While recording, the take's level is drawn as a bar on one layer; without a take, every
''' bar is taken off. This only draws, it never changes the project.</summary>
Friend Sub ShowLive(Take As PeakSet, Frames_ As Func(Of Long), Optional Layer As Integer = 0, Optional At As Long = -1) Implements ILayerSurface.ShowLive

    For Each Shown In Lanes
        ' Every lane is cleared first, so a take moved to another layer leaves no bar behind; a
        ' Nothing take only clears.
        Shown.LiveTake = Nothing : Shown.LiveFrames = Nothing  ' Not the bar of a take done with.
        Shown.Invalidate()
    Next
    If Take Is Nothing OrElse Frames_ Is Nothing OrElse Lanes.Count = 0 Then Exit Sub
    Dim Target = Lanes(Math.Max(0, Math.Min(Layer, Lanes.Count - 1)))
    Target.LiveTake = Take : Target.LiveFrames = Frames_
    ' A negative At puts the bar at the layer's current end.
    Target.LiveAt = (If(At >= 0, At, Project.LayerLength(Target.Layer))) / Rate

End Sub


''' <summary>The playhead follows the host's play; a negative frame stops it.</summary>
Friend Sub MovePlayhead(Frame As Long) Implements ILayerSurface.MovePlayhead

    If Frame < 0 Then
        ' A stop while not playing is ignored, so the playhead is not sent back to a stale spot.
        If Not Playing Then Exit Sub
        Playing = False
        Moving = True : Try : View.Position = CursorBeforePlay : Finally : Moving = False : End Try
        LastPosition = View.Position : If Not Quiet Then RaiseEvent SelectionChanged()
        Exit Sub
    End If
    ' The first frame of a play run records where to return to.
    If Not Playing Then Playing = True : CursorBeforePlay = View.Position
    ' Moving keeps playback motion from being said as a selection change.
    Moving = True : Try : View.Position = Frame / Rate : Finally : Moving = False : End Try
    LastPosition = View.Position

End Sub

Friend Sub Repaint() Implements ILayerSurface.Repaint

    For Each Lane In Lanes : Lane.Invalidate() : Next

End Sub

Private Function LaneWidth() As Integer
    ' Held at least 1, so FramesPerPixel never divides by zero.
    Return Math.Max(1, Stack.ClientSize.Width - 104)  ' Absent the layer-names column.
End Function

#End Region

#Region "The view"

Friend Function TotalFrames() As Long Implements ILayerSurface.TotalFrames
    Return Frames(View.Maximum)
End Function

Friend Function FirstFrame() As Long Implements ILayerSurface.FirstFrame
    Return Frames(View.Start)
End Function

Friend Function FramesPerPixel() As Double Implements ILayerSurface.FramesPerPixel
    Return View.Span * Rate / LaneWidth()
End Function

Friend Function VisibleFrames() As Long Implements ILayerSurface.VisibleFrames
    Return Frames(View.Span)
End Function

Friend Sub ScrollTo(Frame As Long) Implements ILayerSurface.ScrollTo
    Dim S = Frame / Rate
    View.SetRange(S, S + View.Span)
End Sub

Friend Sub ZoomTo(NewPerPixel As Double, Anchor_ As Long) Implements ILayerSurface.ZoomTo
    ' Example: 100 frames per pixel over 896 pixels at 48000 gives a span of about 1.87 s, centred
    ' on the anchor.
    Dim P As Double = NewPerPixel * LaneWidth() / Rate
    Dim M As Double = Anchor_ / Rate
    View.SetRange(M - P / 2, M + P / 2)
End Sub

Friend Sub ZoomFit() Implements ILayerSurface.ZoomFit

    View.ShowAll()

End Sub

Friend Sub ZoomSelection() Implements ILayerSurface.ZoomSelection

    If Not View.HasSelection Then
        For Each Lane In Lanes
            Dim C = TryCast(Lane.Selected, AudioEditClip)
            If C IsNot Nothing Then View.SetSelection(C.Start, C.Finish, C) : Exit For
        Next
    End If
    If Not View.HasSelection Then View.ShowAll() : Exit Sub
    ' 2% of the selection pads each side. Example: a 10 s selection gets 0.2 s each way.
    Dim Padding As Double = (View.SelectionFinish - View.SelectionStart) * 0.02
    View.SetRange(View.SelectionStart - Padding, View.SelectionFinish + Padding)

End Sub

''' <summary>Brings a frame into view, giving the view more end to scroll to when it lies beyond it.</summary>
Friend Sub EnsureVisible(Frame As Long) Implements ILayerSurface.EnsureVisible

    Dim At = Frame / Rate
    ' The end grows past the frame by half a span, at least 5 s.
    If At > View.Maximum Then View.SetLimits(View.Minimum, At + Math.Max(5, View.Span * 0.5))
    If At < View.Start OrElse At > View.Finish Then
        ' The frame lands a tenth of the span from the left. Example: at 100 s with a 20 s span,
        ' the view is 98 to 118 s.
        Dim Span = View.Span : View.SetRange(At - Span * 0.1, At - Span * 0.1 + Span)
    End If

End Sub

Friend Function ContentHeight() As Integer Implements ILayerSurface.ContentHeight
    Return 0
End Function

Friend Function ViewHeight() As Integer Implements ILayerSurface.ViewHeight
    Return 0
End Function

Friend Function Scrolled() As Integer Implements ILayerSurface.Scrolled
    Return 0
End Function

Friend Sub ScrollDown(Pixels As Integer) Implements ILayerSurface.ScrollDown

End Sub

Friend ReadOnly Property UsesScrollBars As Boolean Implements ILayerSurface.UsesScrollBars
    Get
        Return False
    End Get
End Property

Friend Sub EnsureLayerVisible(Layer As Integer) Implements ILayerSurface.EnsureLayerVisible
    If Layer >= 0 AndAlso Layer < Lanes.Count Then Stack.ScrollControlIntoView(Lanes(Layer))
End Sub

#End Region

#Region "The selection"

Friend Function Selection() As (Start As Long, [End] As Long) Implements ILayerSurface.Selection

    If View.HasSelection Then Return (Frames(View.SelectionStart), Frames(View.SelectionFinish))
    ' With no range, both ends sit at the playhead.
    Dim At = Frames(View.Position) : Return (At, At)

End Function

Friend Sub Select_(From_ As Long, To_ As Long) Implements ILayerSurface.Select_

    ' The ends are ordered and clamped at 0; equal ends only move the playhead.
    Dim F = Math.Max(0L, Math.Min(From_, To_)), T = Math.Max(0L, Math.Max(From_, To_))
    Quiet = True
    Try
        If T > F Then View.SetSelection(CDbl(F) / Rate, CDbl(T) / Rate, Nothing) Else View.ClearSelection()
        View.Position = CDbl(F) / Rate
        ' While playing, the new start also becomes where play returns to.
        If Playing Then CursorBeforePlay = CDbl(F) / Rate
        LastPosition = View.Position
    Finally
        Quiet = False
    End Try
    RaiseEvent SelectionChanged()

End Sub

Friend Sub SelectAll() Implements ILayerSurface.SelectAll

    Select_(0, Project.Length)

End Sub

''' <summary>The focus leaves the layers. A drag is cancelled first; otherwise the selection is put down
''' and the playhead stays put. Was there something to put down?</summary>
Friend Function LetGo() As Boolean Implements ILayerSurface.LetGo

    For Each Lane In Lanes
        ' Cancelling a drag uses up this call; the selection is put down only on the next one.
        If Lane.IsDragging Then Lane.CancelDrag() : Return True
    Next
    If Not View.HasSelection AndAlso Not Lanes.Any(Function(L) L.LayerSelected OrElse L.Selected IsNot Nothing) Then Return False
    For Each Lane In Lanes : Lane.LayerSelected = False : Lane.Selected = Nothing : Next
    View.ClearSelection()
    Return True

End Function

''' <summary>The layers an edit works on: those your selection covers, else the layer holding
''' the selected clip, else the layer you have pointed at.</summary>
Friend Function SelectedLayers() As List(Of Integer) Implements ILayerSurface.SelectedLayers

    If View.HasSelection Then
        ' A selection made from a clip stays on that clip's layer.
        Dim Scope = TryCast(View.SelectionScope, AudioEditClip)
        If Scope IsNot Nothing Then
            For Each Lane In Lanes
                If Lane.Items.Contains(Scope) Then Return New List(Of Integer) From {Lane.Layer}
            Next
        End If
        Dim Targets = Lanes.Where(Function(L) Not L.RangeExcluded).Select(Function(L) L.Layer).ToList()
        ' If every lane is range-excluded, the choice falls through to the selected layer or clip.
        If Targets.Count > 0 Then Return Targets
    End If
    For Each Lane In Lanes
        If Lane.LayerSelected OrElse Lane.Selected IsNot Nothing Then Return New List(Of Integer) From {Lane.Layer}
    Next
    ' With no lanes, this still gives layer 0.
    Return New List(Of Integer) From {Math.Max(0, Math.Min(CurrentLayer, Math.Max(0, Lanes.Count - 1)))}

End Function

''' <summary>The host says which layer you are at, so the layers come back the way they were.</summary>
Friend Sub SelectLayers(Layers As IEnumerable(Of Integer)) Implements ILayerSurface.SelectLayers

    ' Out-of-range and Nothing inputs are ignored; with none left, layer 0 is chosen.
    Dim First = If(Layers, Array.Empty(Of Integer)()).Where(Function(T) T >= 0 AndAlso T < Lanes.Count).DefaultIfEmpty(0).First()
    CurrentLayer = First
    For Each Lane In Lanes
        ' Clip selections are cleared, so SelectedLayers then falls to the layer set here.
        Lane.Selected = Nothing
        Lane.LayerSelected = (Lane.Layer = First)
    Next
    RaiseEvent SelectionChanged()

End Sub

#End Region

End Class
