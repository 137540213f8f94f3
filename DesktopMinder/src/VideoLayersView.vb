Option Strict On
Option Explicit On

Imports FenreVel
Imports System.ComponentModel

''' <summary>The editor's layered viewer.  A vertical stack of VideoEditLayer rows, one per LAYER
''' of the project, sharing a TimeView for the time axis.
''' <para>This class OWNS nothing that persists -- the PROJECT is the host's.  The viewer reads it,
''' draws from it, and turns every commit into a VerbPlan which it hands to the host through
''' Wanted.</para></summary>
<DesignerCategory("Code")>
Public NotInheritable Class VideoLayersView
    Inherits Panel
    Implements IVideoSurface

    Public Event PlayheadMoved(Frame As Long) Implements IVideoSurface.PlayheadMoved
    Public Event Asked(What As VideoSurfaceAsk) Implements IVideoSurface.Asked
    Public Event SelectionChanged() Implements IVideoSurface.SelectionChanged
    Public Event Wanted(Plan As VerbPlan) Implements IVideoSurface.Wanted
    Public Event MenuAsked(At As Point) Implements IVideoSurface.MenuAsked
    Public Event StretchAsked(MomentId As String, Picture As Long, Sound As Long) _
        Implements IVideoSurface.StretchAsked

    Private Const NearPlayhead As Integer = 4   'Pixels: a click this near the playhead leaves it.
    Private Const SeamReach As Integer = 3      'Pixels: a click this near a seam hits it.
    Private Const SnapReach As Integer = 6      'Pixels of snapping.

    ''' <summary>One TimeView and one ZoomBar across every layer: one ruler, one playhead.</summary>
    Private ReadOnly View As TimeView
    Private ReadOnly Zoom As ZoomBar
    Private ReadOnly Scroller As ZoomBar
    Private ReadOnly Stack As Panel
    Private ReadOnly Layers As List(Of VideoEditLayer)

    Private _Project As VideoProject   'The project the surface shows -- its layers TOP-DOWN, whole.
    Private _Playhead As Long = 0      'In FRAMES.
    Private _Frames As IFrameSource
    Private _Marks As Func(Of String, AssetMark)
    Private Quiet As Boolean           'Guards against echoes while the surface itself changes the View and the layers.
    Private Placed As Double           'The View's Position at the last PlacePlayhead.
    Private Reverting As Boolean       'Latch between a denied commit and its revert.

    Public Sub New()
        MyBase.New()

        View = New TimeView

        Zoom = New ZoomBar With {.View = View, .LeftInset = VideoEditLayer.HeaderWidth, .Dock = DockStyle.Top, .Height = 18}

        Stack = New Panel With {.Dock = DockStyle.Fill, .Margin = Padding.Empty}

        Scroller = New ZoomBar With {.View = View, .LeftInset = VideoEditLayer.HeaderWidth, .Dock = DockStyle.Bottom, .Height = 18}

        Layers = New List(Of VideoEditLayer)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        UpdateStyles()

        ' ONE time axis over all the layers.  A View the user moves takes the playhead with it.
        AddHandler View.Changed, AddressOf ViewMoved

        Stack.SuspendLayout()
        Stack.Controls.Add(Scroller)
        Stack.Controls.Add(Zoom)
        Controls.Add(Stack)
        Stack.ResumeLayout(False)
    End Sub

    Private ReadOnly Property Area As Control Implements IVideoSurface.Area
        Get
            Return Me
        End Get
    End Property

    ' -- The data: external readers -----------------------------------------------------
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Footage As Func(Of VideoAsset, SourceSpan) Implements IVideoSurface.Footage

    ''' <summary>The INSTANT at which the VIDEO begins in the moment's FILE -- read live, per
    ''' asset, exactly as Footage.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Begins As Func(Of VideoAsset, Instant)

    Private Function BeginSeconds(AssetId As String) As Double
        If Begins Is Nothing OrElse _Project Is Nothing Then Return 0
        Dim Holder As VideoAsset = _Project.AssetById(AssetId)
        ' Without a reader, a project or the asset, the video begins at 0 s.
        Return If(Holder Is Nothing, 0, Begins(Holder).Seconds)
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Thumbnails As Func(Of VideoMoment, Image) Implements IVideoSurface.Thumbnails

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public Property Marks As Func(Of String, AssetMark) Implements IVideoSurface.Marks

        Get
            Return _Marks
        End Get

        Set(value As Func(Of String, AssetMark))

            _Marks = value

            For Each Lay As VideoEditLayer In Layers
                Lay.MarkOf = value
            Next
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public Property Frames As IFrameSource Implements IVideoSurface.Frames

        Get
            Return _Frames
        End Get

        Set(value As IFrameSource)

            _Frames = value

            For Each Lay As VideoEditLayer In Layers
                Lay.Frames = value
            Next
        End Set
    End Property

    ''' <summary>Finds the path of an asset's footage.  It is called off the UI thread; what it
    ''' returns is used only if the file exists and is not cloud-only.</summary>
    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public Property Finder As Func(Of VideoAsset, String) Implements IVideoSurface.Finder

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Project As VideoProject
        Get
            Return _Project
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Shown As IReadOnlyList(Of VideoEditLayer)
        Get
            Return Layers
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Times As TimeView
        Get
            Return View
        End Get
    End Property

    ''' <summary>Frames per second; 30 without a project or a rate.</summary>
    Private ReadOnly Property Rate As Double
        Get
            ' Without a project, or with a rate of zero or below, 30 frames per second is
            ' used.
            If _Project Is Nothing OrElse _Project.Rate <= Instant.Zero Then Return 30
            Return _Project.Rate.Seconds
        End Get
    End Property

    Private Function SecondsOf(Frame As Long) As Double
        Return Frame / Rate
    End Function

    Private Function FrameOf(Seconds As Double) As Long
        ' The small nudge keeps a product such as 2.9999999, meaning frame 3, from flooring to
        ' frame 2. Negative seconds give frame 0.
        Return Math.Max(0L, CLng(Math.Floor(Seconds * Rate + 0.000001)))
    End Function

    Private Function LengthSeconds() As Double
        If _Project Is Nothing Then Return 30
        Dim Count As Long = Planner.FrameCount(_Project)
        ' An empty project shows a 30 s axis.
        Return If(Count <= 0L, 30, Count / Rate)
    End Function

    ''' <summary>Show a project: one row per layer, its mix and its clips; the selection is kept
    ''' where it still stands.</summary>
    Public Overloads Sub Show(Video As VideoProject, Optional Fit As Boolean = False) Implements IVideoSurface.Show

        _Project = Video
        ' With no project the rows are left as they are; only _Project is cleared.
        If Video Is Nothing Then Return

        ' The selection is captured before Clear drops the clips, and restored by moment id
        ' afterwards.
        Dim Chosen As String = If(Selected.FirstOrDefault(), "")
        Dim ChosenLayers As New HashSet(Of String)(SelectedLayers)
        Dim WasCount As Integer = If(Chosen <> "", 1, 0) + ChosenLayers.Count

        ' Quiet keeps the layers' SelectionChanged, mix and drag events from becoming commits
        ' while the rows are rewritten.
        Quiet = True
        Stack.SuspendLayout()
        Try
            While Layers.Count < Video.Layers.Count
                Dim Added As New VideoEditLayer With {.View = View, .Dock = DockStyle.Top, .Frames = _Frames, .MarkOf = _Marks, .BeginOf = AddressOf BeginSeconds}
                Wire(Added)
                Layers.Add(Added)
                Stack.Controls.Add(Added)
            End While

            While Layers.Count > Video.Layers.Count
                Dim Gone As VideoEditLayer = Layers(Layers.Count - 1)
                Layers.RemoveAt(Layers.Count - 1)
                Stack.Controls.Remove(Gone)
                View.Detach(Gone)
                Gone.Dispose()
            End While

            Dim Channels As Integer = If(Video.SoundChannels > 0, Video.SoundChannels, 2)

            For Row As Integer = 0 To Layers.Count - 1

                Dim Lay As VideoEditLayer = Layers(Row)
                Dim Source As VideoLayer = Video.Layers(Row)

                ' The layers take indices 0 to Count-1 and row 0 the highest of them, so it
                ' docks first and lies on top. Zoom and Scroller keep higher indices and dock
                ' before every layer.
                Stack.Controls.SetChildIndex(Lay, Layers.Count - 1 - Row)   'Docked top: the first layer on top.
                Lay.Index = Row
                Lay.LayerId = Source.Id
                Lay.ShowRuler = (Row = 0)
                Lay.LayerName = VideoNouns.LayerName(Row, Video.Layers.Count)
                Lay.Carries = ChannelSet.[Of](1, Channels, 0)
                Lay.Volume = Source.Volume
                Lay.Pan = Source.Pan

                ' The false switch is written first, so the pair is never both true, even for
                ' a moment.
                If Source.Included Then
                    Lay.Excluded = False
                    Lay.Included = True
                Else
                    Lay.Included = False
                    Lay.Excluded = Source.Excluded
                End If

                Lay.Clear()
                For Each Clip As VideoEditClip In ClipsOf(Video, Source)
                    Lay.Add(Clip)
                Next

                Lay.LayerSelected = ChosenLayers.Contains(Source.Id)
            Next

            LayerRule.Show(Layers)

            Dim Length As Double = LengthSeconds()
            View.FrameRate = Rate
            ' The scroll limit has 5% plus 2 s of slack. For example, a 60 s project scrolls
            ' to 65 s, and Fit shows 0 to 61.2 s.
            View.SetLimits(0, Length * 1.05 + 2)
            If Fit Then View.SetRange(0, Length * 1.02)

            ' The selection is restored after the limits, so a reselected clip's
            ' SelectionChanged is still muted by Quiet.
            For Each Lay In Layers
                For Each Clip In Lay.Items.OfType(Of VideoEditClip)()
                    If Chosen <> "" AndAlso Clip.MomentId = Chosen Then Lay.Selected = Clip
                Next
            Next

            PlacePlayhead()
        Finally
            Stack.ResumeLayout()
            Quiet = False
        End Try

        ' Only the count is compared. A selection that survived, or was lost, decides whether
        ' the host hears of it.
        If Selected.Count + SelectedLayers.Count <> WasCount Then RaiseEvent SelectionChanged()
    End Sub

    ''' <summary>The clips of one layer, in the order of their start.</summary>
    Private Function ClipsOf(Video As VideoProject, Source As VideoLayer) As List(Of VideoEditClip)

        Dim Clips As New List(Of VideoEditClip)

        For Each Moment As VideoMoment In Source.Moments.OrderBy(Function(M) M.Start)

            Dim Stretch As Instant = Planner.StretchOf(Video, Moment)
            Dim StartAt As Double = Moment.Start.Seconds
            Dim EndAt As Double = Planner.EndOf(Moment, Stretch).Seconds

            ' Moments of zero or negative length get no clip, and so cannot be selected or
            ' dragged.
            If EndAt <= StartAt Then Continue For   'Nothing to draw.

            Dim Asset As VideoAsset = Video.AssetById(Moment.Asset)
            Dim Channels As Integer = If(Asset IsNot Nothing AndAlso Asset.Channels > 0, Asset.Channels, 2)
            Dim Carries As ChannelSet = ChannelSet.[Of](If(Moment.Picture, 1, 0), If(Moment.Sound, Channels, 0), 0)
            Dim Mark As AssetMark = MarkOf(Moment.Asset)
            Dim Name As String = If(Asset Is Nothing, Moment.Asset, LayerRows.NameOf_(Asset))

            ' The mark is shown in the clip's name; a Missing or Changed footage keeps its
            ' clip.
            If Mark = AssetMark.Missing Then Name = "Missing: " & Name
            If Mark = AssetMark.Changed Then Name = "Changed: " & Name

            Dim Clip As New VideoEditClip(StartAt, EndAt, Name, Carries) With {.MomentId = Moment.Id, .AssetId = Moment.Asset}
            Clip.Tag = Moment.Id
            Clip.SourceStart = Moment.[In].Seconds
            ' The speed is the inverse of the stretch. For example, a stretch of 2 plays at
            ' 0.5; no stretch plays at 1.
            Clip.Speed = If(Stretch.Seconds > 0, 1.0 / Stretch.Seconds, 1.0)

            If Asset IsNot Nothing Then
                Clip.SourceRate = If(Asset.SampleRate > 0, Asset.SampleRate, 48000)
                Clip.SourceLength = SourceEnd(Asset)
                If Asset.Width > 0 AndAlso Asset.Height > 0 Then Clip.Aspect = CDbl(Asset.Width) / CDbl(Asset.Height)
                Clip.SourcePath = PathFor(Asset)
            End If

            Clips.Add(Clip)
        Next

        Return Clips
    End Function

    ''' <summary>Where the footage ends, in seconds -- the reader's answer, else the asset's length.</summary>
    Private Function SourceEnd(Asset As VideoAsset) As Double

        If Footage IsNot Nothing Then
            Try
                ' A reader that throws falls back to the asset's own length.
                Return Footage(Asset).Till.Seconds
            Catch
            End Try
        End If

        Return Asset.Length.Seconds
    End Function

    Private Function MarkOf(AssetId As String) As AssetMark

        If _Marks Is Nothing Then Return AssetMark.Fine

        ' A reader that throws counts as Fine, so painting goes on.
        Try
            Return _Marks(AssetId)
        Catch
            Return AssetMark.Fine
        End Try
    End Function

    Private Shared Function KeyOf(Asset As VideoAsset) As String
        Return Asset.Id & "|" & Asset.Name
    End Function

    ''' <summary>Found paths per footage.  A refusal is remembered ONLY for LookAgain: then the find
    ''' is tried AGAIN, because what stands missing can stand again.</summary>
    Private ReadOnly Found_ As New Dictionary(Of String, String)   'footage -> the READABLE path
    Private ReadOnly Looking As New HashSet(Of String)             'Footage -> a find is out at the moment.
    Private ReadOnly NoneAt As New Dictionary(Of String, DateTime) 'footage -> the tick it was refused at.

    Private Shared ReadOnly LookAgain As TimeSpan = TimeSpan.FromSeconds(15)  'How long a refusal is remembered.

    ''' <summary>The path a footage can be read from -- "" until it is found.  The find runs in the
    ''' background; its answer arrives through Arrived.</summary>
    Private Function PathFor(Asset As VideoAsset) As String

        ' Because the name is part of the key, renaming an asset starts a fresh find instead
        ' of reusing the old path.
        Dim Key As String = KeyOf(Asset)   '[id + name]: a changed footage is another asset

        Dim Where As String = Nothing
        If Found_.TryGetValue(Key, Where) Then
            If Where <> "" Then Return Where

            Dim NoneUnder As DateTime
            ' A refusal holds for LookAgain. For example, a miss at 10:00:00 returns "" until
            ' 10:00:15; the next call after that starts a new find.
            If NoneAt.TryGetValue(Key, NoneUnder) AndAlso DateTime.UtcNow - NoneUnder < LookAgain Then Return ""
        End If

        ' One find per footage at a time. Without a handle BeginInvoke could not deliver the
        ' answer, so no find starts.
        If Looking.Contains(Key) OrElse Finder Is Nothing OrElse Not IsHandleCreated Then Return ""

        Looking.Add(Key)

        ' Finder and the asset are copied into locals, so the find uses the reader in place
        ' when it started even if Finder is replaced meanwhile.
        Dim By As Func(Of VideoAsset, String) = Finder
        Dim Wanted As VideoAsset = Asset

        Task.Run(Function()
                     Try
                         Dim Here As String = By(Wanted)

                         If Here = "" OrElse Not IO.File.Exists(Here) OrElse FrameStack.IsCloudOnly(Here) Then Return ""
                         Return Here
                     Catch
                         Return ""
                     End Try
                 End Function) _
        .ContinueWith(Sub(Done As Task(Of String))

                          Try
                              If IsDisposed OrElse Not IsHandleCreated Then Return

                              ' The continuation runs on a pool thread. Arrived is marshalled
                              ' to the UI thread, so Found_, Looking and NoneAt are only ever
                              ' touched there.
                              BeginInvoke(Sub() Arrived(Key, If(Done.Status = TaskStatus.RanToCompletion, Done.Result, "")))
                          Catch

                          End Try
                      End Sub)

        Return ""  '[not here YET -- the find is out]
    End Function

    ''' <summary>A find came back: remember it, and hand a found path to every clip of that
    ''' footage that has none yet.</summary>
    Private Sub Arrived(Key As String, Where As String)

        Looking.Remove(Key)
        Found_(Key) = Where

        If Where = "" Then
            ' An empty answer is stored too, so PathFor can tell a refusal from a footage
            ' never looked up.
            NoneAt(Key) = DateTime.UtcNow
            Return
        End If

        NoneAt.Remove(Key)

        If _Project Is Nothing Then Return

        For Each Lay In Layers
            For Each Clip As VideoEditClip In Lay.Items.OfType(Of VideoEditClip)()

                Dim Footage = _Project.AssetById(Clip.AssetId)

                ' Only clips with no path yet take the found one; a path already set is never
                ' overwritten.
                If Footage IsNot Nothing AndAlso KeyOf(Footage) = Key AndAlso Clip.SourcePath = "" Then Clip.SourcePath = Where
            Next
            Lay.Invalidate()
        Next
    End Sub

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Finding As Boolean
        Get
            ' True while any footage find is still out.
            Return Looking.Count > 0
        End Get
    End Property

    Private Sub Wire(Layer As VideoEditLayer)

        AddHandler Layer.SelectionChanged, Sub()
                                               If Quiet Then Return
                                               RaiseEvent SelectionChanged()
                                           End Sub

        AddHandler Layer.ItemChanged, Sub(Item, Grip)
                                          ClipChanged(Layer, Item, Grip)
                                      End Sub

        AddHandler Layer.ItemOpened, Sub(Item)
                                         ClipOpened(Item)
                                     End Sub

        AddHandler Layer.Refused, Sub(Item, Why)
                                      If Quiet Then Return
                                      ' A refused drag still reaches the host, as a plan that
                                      ' does nothing but carry the reason.
                                      RaiseEvent Wanted(VerbPlan.No(Why))
                                  End Sub

        ' The MIX -- gain, pan, include, exclude -- lives on the layers.  The switches settle
        ' at once, the sliders when they rest; each settles into ONE MixStep, ONE undo.
        AddHandler Layer.ExcludedChanged, Sub()
                                              MixChanged(False)
                                          End Sub

        AddHandler Layer.IncludedChanged, Sub()
                                              MixChanged(False)
                                          End Sub

        AddHandler Layer.VolumeChanged, Sub()
                                            MixChanged(True)
                                        End Sub

        AddHandler Layer.PanChanged, Sub()
                                         MixChanged(True)
                                     End Sub

        ' A drag that leaves or drops takes its ghosts with it.
        AddHandler Layer.DragLeave, Sub()
                                        ClearDrop()
                                    End Sub

        AddHandler Layer.DragDrop, Sub()
                                       ClearDrop()
                                   End Sub

        AddHandler Layer.MouseUp,
            Sub(sender As Object, e As MouseEventArgs)

                If e.Button = MouseButtons.Right Then
                    ' The point is moved from the layer's coordinates into this control's.
                    RaiseEvent MenuAsked(PointToClient(Layer.PointToScreen(e.Location)))
                End If
            End Sub
    End Sub

#Region "Clips -- the line's one piece"

    'A clip is RENDERED on the LAYER it came FROM, and the layers are the ORDER -- the top row is
    'the first layer.  EVERY commit is a VERB PLAN.


    Private Function FrameNear(Seconds As Double) As Long
        ' Rounds to the nearest frame, unlike FrameOf which floors. For example, at 30 fps,
        ' 1.02 s is 30.6 and becomes frame 31. CLng rounds halves to even.
        Return Math.Max(0L, CLng(Seconds * Rate))
    End Function

    ''' <summary>A finished DRAG -- of the PIECE, an END, or the TRANSITION edges: ONE plan for ONE
    ''' moment.  What did not change shows the project again.</summary>
    Private Sub ClipChanged(Layer As VideoEditLayer, Item As StretchItem, Grip As StretchGrip)

        If Quiet OrElse _Project Is Nothing Then Return

        Dim EditOnClip = TryCast(Item, VideoEditClip)
        If EditOnClip Is Nothing Then Return

        Dim Track As Integer
        Dim EndFrame As Long
        Dim Holder = MomentVerbs.Locate(_Project, EditOnClip.MomentId, Track)
        If Holder Is Nothing Then
            Show(_Project)
            Return    'The truth is nothing to drag.
        End If

        Dim AtFrame As Long = MomentVerbs.FramesOf(_Project, Holder, EndFrame)

        Select Case Grip

            Case StretchGrip.Body

                ' A moment shown on more than one row is COPIED to the row it was dragged to.
                Dim Showings = Layers.Sum(Function(L) L.Items.OfType(Of VideoEditClip)().Count(
                Function(C) C.MomentId = EditOnClip.MomentId))

                Dim At As Long = FrameNear(EditOnClip.Start)

                If Showings > 1 Then

                    Dim Copied = MomentVerbs.Copied(_Project, EditOnClip.MomentId, At, Layer.Index)
                    ' The new moment is selected only when the copy rolled forward. On a
                    ' denial CopyStep's id names nothing.
                    If Want(Copied) Then Choose({DirectCast(Copied.Doing, CopyStep).NewId})

                ElseIf At = AtFrame AndAlso Layer.Index = Track Then

                    Show(_Project)   'The truth again: nothing changed.

                Else
                    ' The move is sent as deltas: frames along the axis and rows up or down.
                    ' For example, a clip from frame 90 on row 0 dropped at frame 120 on row 1
                    ' is (+30, +1).
                    Want(MomentVerbs.Dragged(_Project, {EditOnClip.MomentId}, At - AtFrame, Layer.Index - Track))
                End If

            Case StretchGrip.StartEdge, StretchGrip.FinishEdge

                Dim AtEnd = Grip = StretchGrip.FinishEdge
                Dim Boundary As Long = FrameNear(If(AtEnd, EditOnClip.Finish, EditOnClip.Start))

                ' A trim that lands on the same frame as before commits nothing.
                If Boundary = If(AtEnd, EndFrame, AtFrame) Then Show(_Project) : Return

                Want(MomentVerbs.Trimmed(_Project, EditOnClip.MomentId, AtEnd, Boundary, Footage))

            Case StretchGrip.StartStretch, StretchGrip.FinishStretch

                Dim At As Long = FrameNear(EditOnClip.Start)
                Dim Till As Long = FrameNear(EditOnClip.Finish)
                Dim Length As Long = FrameNear(Holder.Start.Seconds)
                Dim Along As Long = FrameNear(Planner.EndOf(Holder, Planner.StretchOf(_Project, Holder)).Seconds)

                ' The dragged edges are compared with the moment's own start and stretched
                ' end. An unchanged pair only redraws.
                If At = Length AndAlso Till = Along Then Show(_Project) : Return

                ' Transition edges are not committed here; the host answers StretchAsked, and
                ' it gets the frames as they were dragged.
                RaiseEvent StretchAsked(EditOnClip.MomentId, At, Till)

            Case Else

                Show(_Project)   'Not a grip -- nothing to commit.
        End Select
    End Sub

    ''' <summary>An opened clip is SPLIT at the playhead.</summary>
    Private Sub ClipOpened(Item As StretchItem)

        If Quiet OrElse _Project Is Nothing Then Return

        Dim EditOnClip = TryCast(Item, VideoEditClip)
        If EditOnClip Is Nothing Then Return

        ' The split is at the playhead frame, wherever the clip was opened.
        Want(MomentVerbs.Split(_Project, EditOnClip.MomentId, _Playhead))
    End Sub

    ''' <summary>Hand a plan to the host.</summary>
    ''' <returns>WHETHER the project ROLLED FORWARD -- a denied plan shows the project again.</returns>
    Private Function Want(Plan As VerbPlan) As Boolean

        ' The host is expected to call Show with a new project from inside its Wanted handler
        ' when it accepts a plan. A changed reference is the only sign of acceptance; the same
        ' reference means the plan was denied.
        Dim Was As VideoProject = _Project

        RaiseEvent Wanted(Plan)

        Dim Rolled As Boolean = Not ReferenceEquals(_Project, Was)

        ' On a denial the rows still show the user's drag or trim, so they are rebuilt from
        ' the unchanged project to snap back.
        If Not Rolled AndAlso _Project IsNot Nothing Then Show(_Project)   'The host denied it -- what is there IS the truth.

        Return Rolled
    End Function

#End Region
#Region "The MIX -- gain, pan, in and out: the layers"


    'A switch settles at once; a slider settles when MixRest finds it resting.
    Private Sub MixChanged(Sliding As Boolean)

        If Quiet OrElse _Project Is Nothing OrElse Not IsHandleCreated Then Return

        'The layer rule is shown again at once.
        LayerRule.Show(Layers)

        MixPending = True
        ' Stopping first lets a switch cancel a slider's pending rest. MixSettled compares
        ' every row, so the slider's change still goes into the same step.
        MixRest.Stop()

        If Sliding Then
            ' Each slider move restarts the 200 ms rest, so a continuous drag settles once,
            ' 200 ms after it stops.
            MixRest.Start()
        Else
            ' Posted so the settle runs after the current event has finished updating the
            ' layer.
            BeginInvoke(New Action(AddressOf MixSettled))
        End If
    End Sub

    Private MixPending As Boolean

    ' The rest after a slider moved; disposed with the control.
    Private WithEvents MixRest As New System.Windows.Forms.Timer With {.Interval = 200}

    Private Sub MixRest_Tick(sender As Object, e As EventArgs) Handles MixRest.Tick

        MixRest.Stop()
        MixSettled()
    End Sub

    Public Sub MixSettled()

        ' Public so the host can flush a pending mix, for example before an undo. Without a
        ' pending change it does nothing.
        If Not MixPending OrElse Quiet OrElse _Project Is Nothing Then Return

        MixPending = False
        MixRest.Stop()

        Dim Changes As New List(Of MixStep.Change)

        ' Rows beyond either count are skipped, so a layer count mismatch during a rebuild
        ' cannot index out of range.
        For Row = 0 To Math.Min(Layers.Count, _Project.Layers.Count) - 1

            Dim Lay = Layers(Row)
            Dim Holder = _Project.Layers(Row)
            Dim Seen As New LayerMix(Lay.Volume, Lay.Pan, Lay.Excluded, Lay.Included)
            Dim Was As LayerMix = LayerMix.Of_(Holder)

            ' LayerMix.SameAs is the ONE equality of a mix.
            If Not Seen.SameAs(Was) Then _
                Changes.Add(New MixStep.Change(Holder.Id, VideoNouns.LayerName(Row, _Project.Layers.Count), Was, Seen))
        Next

        ' One gesture, ONE undo: the changes of all rows are ONE MixStep.
        If Changes.Count <> 0 Then Want(VerbPlan.Of_(New MixStep(Changes)))
    End Sub

    ''' <summary>Show the project again, once, after the current event.</summary>
    Private Sub Revert()

        ' Any number of requests within one event lead to a single Show; the latch is cleared
        ' inside the posted call.
        If Quiet OrElse Reverting OrElse Not IsHandleCreated Then Return

        Reverting = True

        BeginInvoke(Sub()

                        Reverting = False

                        If _Project IsNot Nothing Then Show(_Project)
                    End Sub)

    End Sub

#End Region

#Region "One playhead, one time axis"

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Playhead As Long Implements IVideoSurface.Playhead

        Get
            Return _Playhead
        End Get

        Set(value As Long)

            ' The setter clamps at 0 only and raises nothing; MoveTo also clamps at the last
            ' frame and tells the host.
            value = Math.Max(0L, value)
            If value = _Playhead Then Return

            _Playhead = value
            PlacePlayhead()
            Reveal()
        End Set
    End Property

    ''' <summary>Lay the playhead on the View, quietly.</summary>
    Private Sub PlacePlayhead()

        ' Callers such as Show are already quiet; restoring the old value keeps them quiet
        ' afterwards.
        Dim Was As Boolean = Quiet   'Quiet can be ACTIVE! Only set it back.
        Quiet = True
        Try
            Dim At As Double = SecondsOf(_Playhead)

            'A playhead past the scrolling limit grows the axis.
            If At > View.Maximum Then View.SetLimits(View.Minimum, At + Math.Max(5.0, View.Span * 0.5))

            View.Position = At
            ' The View may clamp or adjust the Position. Keeping what it reports lets
            ' ViewMoved recognise this placement's own echo.
            Placed = View.Position   'The read-back: the VIEW answers for IT.

        Finally
            Quiet = Was
        End Try
    End Sub

    Private Sub Reveal()

        Dim At As Double = SecondsOf(_Playhead)

        If At < View.Start OrElse At > View.Finish Then

            Dim Span As Double = View.Span
            Dim Was As Boolean = Quiet
            Quiet = True
            Try
                ' The playhead is placed 10% in from the left. For example, with a span of 20
                ' s and the playhead at 50 s, the range is 48 to 68 s.
                View.SetRange(At - Span * 0.1, At - Span * 0.1 + Span)
            Finally
                Quiet = Was
            End Try
        End If
    End Sub

    ''' <summary>The View was moved: the playhead follows its Position, clamped to the last frame.</summary>
    Private Sub ViewMoved()

        If Quiet OrElse View.Position = Placed Then Return

        ' The playhead follows the View only up to the last frame.
        Dim At As Long = Math.Min(FrameOf(View.Position), LastFrame())

        ' On the same frame the View is laid back onto that frame's exact position, and
        ' nothing is raised.
        If At = _Playhead Then PlacePlayhead() : Return

        _Playhead = At
        PlacePlayhead()

        RaiseEvent PlayheadMoved(At)
    End Sub

    ''' <summary>Move the playhead, clamped to the project, and tell the host.</summary>
    Public Sub MoveTo(Frame As Long) Implements IVideoSurface.MoveTo

        Frame = Math.Max(0L, Math.Min(Frame, LastFrame()))
        If Frame = _Playhead Then Return

        Playhead = Frame
        RaiseEvent PlayheadMoved(Frame)
    End Sub

    Public Function LastFrame() As Long

        If _Project Is Nothing Then Return 0

        Dim Length As Long = Planner.FrameCount(_Project)

        ' An empty project still gets 30 seconds of frames. For example, at 30 fps the last
        ' frame is 899.
        If Length <= 0L Then Length = CLng(Math.Floor(30 * Rate))

        Return Math.Max(0L, Length - 1L)
    End Function

    Public Function Keyed(Key As Keys) As Boolean Implements IVideoSurface.Keyed

        Dim Verb As KeyVerb = KeyMap.VerbOf(EditorKind.Video, Key)
        ' Unmapped keys return False, so the caller can pass them on.
        Return Verb <> KeyVerb.None AndAlso Keyed(Verb)
    End Function

    ''' <summary>Keys, in FRAMES.</summary>
    Public Function Keyed(Verb As KeyVerb) As Boolean Implements IVideoSurface.Keyed

        Select Case Verb

            Case KeyVerb.StepBack
                MoveTo(_Playhead - 1) : Return True

            Case KeyVerb.StepForward
                MoveTo(_Playhead + 1) : Return True

            Case KeyVerb.SecondBack
                MoveTo(_Playhead - SecondFrames()) : Return True

            Case KeyVerb.SecondForward
                MoveTo(_Playhead + SecondFrames()) : Return True

            Case KeyVerb.Home
                MoveTo(0) : Return True

            Case KeyVerb.[End]
                MoveTo(LastFrame()) : Return True

            Case KeyVerb.Play
                RaiseEvent Asked(VideoSurfaceAsk.PlayPause) : Return True

            Case KeyVerb.Undo
                RaiseEvent Asked(VideoSurfaceAsk.Undo) : Return True

            Case KeyVerb.Redo
                RaiseEvent Asked(VideoSurfaceAsk.Redo) : Return True

            Case KeyVerb.Delete

                If _Project Is Nothing OrElse Selected.Count = 0 Then Return False
                RaiseEvent Wanted(MomentVerbs.Delete(_Project, Selected))
                Return True

            Case KeyVerb.Deselect
                ' With nothing to clear the key is reported as unhandled.
                If Selected.Count = 0 AndAlso SelectedLayers.Count = 0 AndAlso Not View.HasSelection Then Return False
                Choose(Array.Empty(Of String)())
                View.ClearSelection()
                Return True

            Case KeyVerb.ZoomIn
                ' 1.25 and 0.8 are reciprocals, so zooming in and then out restores the span.
                View.ZoomAbout((View.Start + View.Finish) / 2, 1.25) : Return True

            Case KeyVerb.ZoomOut
                View.ZoomAbout((View.Start + View.Finish) / 2, 0.8) : Return True

            Case KeyVerb.ZoomFit
                View.ShowAll() : Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>The frames of one second, at least one.</summary>
    Private Function SecondFrames() As Long
        ' The rate is rounded, so 29.97 fps steps 30 frames; at least one frame per step.
        Return Math.Max(1L, CLng(Rate))
    End Function

#End Region

#Region "Selection"

    ''' <summary>The selected moment, as a list of none or one id.</summary>
    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Selected As IReadOnlyList(Of String) Implements IVideoSurface.Selected
        Get
            For Each Lay In Layers
                Dim Clip = TryCast(Lay.Selected, VideoEditClip)
                ' At most one id: the first row from the top with a selected clip decides.
                If Clip IsNot Nothing Then Return New String() {Clip.MomentId}
            Next

            Return Array.Empty(Of String)()
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SelectedLayers As IReadOnlyList(Of String) Implements IVideoSurface.SelectedLayers
        Get
            Return Layers.Where(Function(L) L.LayerSelected).Select(Function(L) L.LayerId).ToList()
        End Get
    End Property

    ''' <summary>Select the first of the ids that names a moment of the project; the layers are
    ''' deselected.</summary>
    Public Sub Choose(Ids As IEnumerable(Of String)) Implements IVideoSurface.Choose

        ' Ids that name no moment of the project are skipped. A null list, or one without a
        ' match, clears the moment selection.
        Dim Chosen As String = If(Ids, Array.Empty(Of String)()).FirstOrDefault(
            Function(Id) _Project IsNot Nothing AndAlso _Project.MomentById(Id) IsNot Nothing)

        Dim Was As String = If(Selected.FirstOrDefault(), "")

        ' Selected layers always force the pass, because choosing a moment deselects them.
        If If(Chosen, "") <> Was OrElse SelectedLayers.Count <> 0 Then

            ' Quiet mutes each layer's own event, so only one SelectionChanged is raised.
            Quiet = True
            Try
                For Each Lay In Layers

                    Lay.LayerSelected = False

                    Dim Item As StretchItem = Nothing
                    If Chosen IsNot Nothing Then Item = Lay.Items.OfType(Of VideoEditClip)().FirstOrDefault(Function(C) C.MomentId = Chosen)

                    Lay.Selected = Item
                Next
            Finally
                Quiet = False
            End Try

            RaiseEvent SelectionChanged()
        End If
    End Sub

    ''' <summary>Select one layer; no moment stays selected.</summary>
    Public Sub ChooseLayer(Id As String)

        Quiet = True
        Try
            For Each Lay In Layers
                Lay.Selected = Nothing
                ' An id that matches no layer deselects every layer; the event is raised
                ' either way.
                Lay.LayerSelected = (Lay.LayerId = Id)
            Next
        Finally
            Quiet = False
        End Try

        RaiseEvent SelectionChanged()
    End Sub

#End Region

    Public Function LayerAt(At As Point) As Integer Implements IVideoSurface.LayerAt

        Dim Inside As Point
        Dim Lay As VideoEditLayer = LayerUnder(At, Inside)

        Return If(Lay Is Nothing, -1, Lay.Index)
    End Function

    ''' <summary>The layer under a point in this control's coordinates, its point in the LAYER's.
    ''' Only a visible layer can be hit by a point.</summary>
    Private Function LayerUnder(At As Point, ByRef Inside As Point) As VideoEditLayer

        ' The layers are children of Stack, not of this control, so the point passes through
        ' screen coordinates.
        Dim Screen As Point = PointToScreen(At)

        For Each Lay In Layers

            If Not Lay.Visible Then Continue For

            Dim Point As Point = Lay.PointToClient(Screen)

            If Lay.ClientRectangle.Contains(Point) Then

                Inside = Point

                Return Lay
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>The width of a lane -- the 104 pixels on the left hold the KEY of the row.</summary>
    Private Function LaneWidth() As Integer

        Dim Wide As Integer = If(Layers.Count > 0, Layers(0).ClientSize.Width, Stack.ClientSize.Width)

        Return Math.Max(1, Wide - 104)
    End Function

    Public Function FrameAtX(X As Integer) As Long Implements IVideoSurface.FrameAtX

        ' The +0.5 takes the pixel's centre. Left of the key edge the result clamps to frame
        ' 0.
        Dim At As Double = View.Start + (X - 104 + 0.5) / LaneWidth() * View.Span

        Return FrameOf(At)
    End Function

    Public Function XOfFrame(Frame As Long) As Integer
        ' The span floor keeps an empty span from dividing by zero.
        Return 104 + CInt((SecondsOf(Frame) - View.Start) / Math.Max(0.000001, View.Span) * LaneWidth())
    End Function

    ''' <summary>The snapping reach, in frames, at the present zoom.</summary>
    Public Function SnapFramesWide() As Long Implements IVideoSurface.SnapFramesWide
        ' For example, with 6 pixels, a 10 s span, a 1000-pixel lane and 30 fps: 0.06 s is 1.8
        ' frames, which gives 2. The result is never below 1.
        Return Math.Max(1L, CLng(SnapReach * View.Span / LaneWidth() * Rate))
    End Function

    ''' <summary>What a click at a point hits: the layer, the moment, a seam or a gap.  A click on
    ''' the key selects the layer, a click on the ruler moves the playhead, a click elsewhere moves
    ''' it too unless it is near it, and selects the moment under it.</summary>
    Public Function PointedAt(At As Point) As VideoSurfaceHit Implements IVideoSurface.PointedAt

        Dim Hit As New VideoSurfaceHit()

        If _Project Is Nothing Then Return Hit

        Dim Inside As Point
        Dim Lay As VideoEditLayer = LayerUnder(At, Inside)

        ' A row without a layer in the project hits nothing.
        If Lay Is Nothing OrElse Lay.Index >= _Project.Layers.Count Then Return Hit

        Hit.Layer = Lay.Index

        ' The first 104 pixels are the row's key: a click there selects the layer and hits no
        ' moment.
        If Inside.X < 104 Then
            If Not Lay.LayerSelected Then ChooseLayer(Lay.LayerId)
            Return Hit
        End If

        Dim Frame As Long = FrameOf(Lay.FromPixel(Inside.X + 0.5F))

        ' On the first row the top 24 pixels are the ruler, and a click there only moves the
        ' playhead.
        If Lay.ShowRuler AndAlso Inside.Y < 24 Then
            MoveTo(Frame)
            Return Hit
        End If

        ' A click within NearPlayhead pixels of the playhead leaves it where it is, so
        ' grabbing it does not make it jump.
        If Math.Abs(Inside.X - Lay.ToPixel(CSng(SecondsOf(_Playhead)))) > NearPlayhead Then MoveTo(Frame)

        Dim InPicture As Boolean = Lay.InPictureBand(Inside.Y)
        Dim Grip As StretchGrip
        Dim Clip = TryCast(Lay.HitTest(Inside, Grip), VideoEditClip)

        If Clip IsNot Nothing Then
            Hit.Moment = _Project.MomentById(Clip.MomentId)
            If Selected.FirstOrDefault() <> Clip.MomentId Then Choose({Clip.MomentId})
        End If

        For Each Seam As KeyValuePair(Of VideoMoment, VideoMoment) In MomentVerbs.SeamsOf(_Project, Lay.Index)

            ' A seam counts only in the band the click is in, picture or sound, and only when
            ' the left moment carries that band.
            If Not If(InPicture, Seam.Key.Picture, Seam.Key.Sound) Then Continue For

            Dim SeamX As Single = Lay.ToPixel(CSng(Seam.Value.Start.Seconds))

            If Math.Abs(Inside.X - SeamX) <= SeamReach Then
                Hit.SeamLeft = Seam.Key
                Hit.SeamRight = Seam.Value
                If Hit.Moment Is Nothing Then Hit.Moment = Seam.Key
                Exit For
            End If
        Next

        ' A gap is reported only when neither a clip nor a seam was hit.
        If Hit.Moment Is Nothing Then Hit.Gap = MomentVerbs.GapAt(_Project, Lay.Index, InPicture, Frame)

        Return Hit
    End Function

#Region "The drop -- the layers lit, the moment that comes"

    Private DropGhosts As IReadOnlyList(Of GhostBlock)   'The ghosts of the running drag.
    Private DropRefused_ As Boolean                      'The drop is refused here.

    ''' <summary>The height [Count] layers require.</summary>
    Public Function HeightFor(Count As Integer) As Integer Implements IVideoSurface.HeightFor
        ' 24 pixels are the first row's ruler. Even zero layers are given room for one row.
        Return Zoom.Height + Scroller.Height + 24 + Math.Max(1, Count) * LayerHeight() + 4
    End Function

    Private Shared Measured As Integer = 0

    Private Shared Function LayerHeight() As Integer

        ' Measured once for all instances, on a throwaway layer carrying picture and stereo
        ' sound.
        If Measured = 0 Then
            Using Lay As New VideoEditLayer
                Lay.Carries = ChannelSet.[Of](1, 2, 0)
                Measured = Lay.NeededHeight()
            End Using
        End If

        Return Measured
    End Function

    ''' <summary>Lay the ghosts of the running drag on their layers, refused or not.</summary>
    Public Sub ShowDrop(Ghosts As IReadOnlyList(Of GhostBlock), Refused As Boolean) Implements IVideoSurface.ShowDrop

        DropGhosts = Ghosts
        DropRefused_ = Refused

        For Each Lay In Layers

            ' Every layer gets a list, even an empty one, so ghosts left from an earlier
            ' position are cleared.
            Dim Mine As New List(Of GhostBand)

            If Ghosts IsNot Nothing Then
                For Each Ghost In Ghosts
                    If Ghost.Layer = Lay.Index Then _
                        Mine.Add(New GhostBand(SecondsOf(Ghost.From), SecondsOf(Ghost.Till), Ghost.Picture, Ghost.Sound))
                Next
            End If

            Lay.ShowGhosts(Mine, Refused)
        Next
    End Sub

    Public Sub ClearDrop() Implements IVideoSurface.ClearDrop

        ' Called on every DragLeave and DragDrop; with no drag shown there is nothing to
        ' clear.
        If DropGhosts Is Nothing Then Return

        DropGhosts = Nothing
        DropRefused_ = False

        For Each Lay In Layers
            Lay.ShowGhosts(Nothing, False)
        Next
    End Sub

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property DropShown As IReadOnlyList(Of GhostBlock) Implements IVideoSurface.DropShown
        Get
            Return DropGhosts
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property DropIsRefused As Boolean Implements IVideoSurface.DropIsRefused
        Get
            Return DropRefused_
        End Get
    End Property

#End Region

    Protected Overrides Sub Dispose(disposing As Boolean)

        ' The timer is not among the child controls, so it would not be disposed with them.
        If disposing Then MixRest.Dispose()

        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnInvalidated(e As InvalidateEventArgs)

        MyBase.OnInvalidated(e)

        ' Invalidating this panel does not repaint its children, so each layer is invalidated
        ' explicitly.
        For Each Lay In Layers
            Lay.Invalidate()
        Next
    End Sub

End Class
