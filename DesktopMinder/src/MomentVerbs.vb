''' <summary>The editing actions on the moments and layers of a video project. Each is planned as a step or declined with a reason an actor reads: <see cref="Split"/>, <see cref="Join"/>, <see cref="Copied"/>, <see cref="Link"/>, <see cref="Unlink"/>, <see cref="Delete"/>, <see cref="Dragged"/>, <see cref="CloseUp"/>, <see cref="Trimmed"/>, <see cref="TimingSet"/> and <see cref="LayersMoved"/>. <see cref="GapsOf"/>, <see cref="SeamsOf"/>, <see cref="TrimRange"/> and <see cref="SnapFrames"/> describe the timeline for them.</summary>
Public NotInheritable Class MomentVerbs

    Private Sub New()
    End Sub

    ''' <summary>The name an actor reads of a moment: the name of its asset, or the asset's Id when the asset has no name.</summary>
    Public Shared Function Called(Project As VideoProject, Moment As VideoMoment) As String
        Dim Asset = Project.AssetById(Moment.Asset)
        If Asset Is Nothing Then Return "A moment of " & Moment.Asset
        Dim Name = LayerRows.NameOf_(Asset)
        ' An asset with an empty name falls back to the moment's asset Id, so the text is
        ' never empty when the Id is not.
        Return If(Name = "", Moment.Asset, Name)
    End Function

    ''' <summary>An instant in words, such as <c>"0:05"</c>, rounded to the frame.</summary>
    Public Shared Function TimeOf(Project As VideoProject, At As Instant) As String
        ' The instant is turned into frames by multiplying by the rate, then rounded to the
        ' nearest frame.
        Return VideoNouns.TimeText((At * Project.Rate).Rounded(), Project.Rate)
    End Function

    ''' <summary>The name of the layer with the Id, or <c>"layer " &amp; id</c> when the layer is unknown.</summary>
    Public Shared Function LayerCalled(Project As VideoProject, LayerId As String) As String
        Dim At = Project.Layers.ToList().FindIndex(Function(One) One.Id = LayerId)
        Return If(At < 0, "layer " & LayerId, VideoNouns.LayerCalled(At, Project.Layers.Count))
    End Function

    ''' <summary>The moment with the Id anywhere in the project, with <paramref name="Depth"/> set to the index of its layer in <see cref="VideoProject.Layers"/>; <c>Nothing</c> and <c>-1</c> when no moment has it.</summary>
    Public Shared Function Locate(Project As VideoProject, Id As String, ByRef Depth As Integer) As VideoMoment
        For Layer = 0 To Project.Layers.Count - 1
            For Each Moment In Project.Layers(Layer).Moments
                ' The first match wins, searching layers in order from index 0.
                If Moment.Id = Id Then Depth = Layer : Return Moment
            Next
        Next
        Depth = -1
        Return Nothing
    End Function

    ''' <summary>The moments of a layer that carry a picture (<paramref name="IsPicture"/>) or a sound, in the order they start; a linked moment belongs to both lanes.</summary>
    Public Shared Function Lane(Layer As VideoLayer, IsPicture As Boolean) As List(Of VideoMoment)
        ' A moment that carries neither channel belongs to no lane and is never checked for
        ' clashes.
        Return Layer.Moments.Where(Function(One) If(IsPicture, One.Picture, One.Sound)).OrderBy(Function(One) One.Start).ToList()
    End Function

    ''' <summary>The first frame of a moment in the frames of the project, with <paramref name="After"/> set to the frame just past its end.</summary>
    Public Shared Function FramesOf(Project As VideoProject, Moment As VideoMoment, ByRef After As Long) As Long
        ' After is exclusive: the first frame past the end, with the moment's stretch applied.
        After = Planner.EndFrame(Moment, Planner.StretchOf(Project, Moment), Project.Rate)
        Return Planner.FirstFrame(Moment, Project.Rate)
    End Function

    ''' <summary>The reason the moments on the layers at <paramref name="Depths"/> would run into each other in a picture or sound lane, or <c>""</c> when none do.</summary>
    Public Shared Function Clash(Project As VideoProject, Depths As IEnumerable(Of Integer)) As String
        For Each Depth In Depths.Distinct().OrderBy(Function(One) One)
            If Depth < 0 OrElse Depth >= Project.Layers.Count Then Continue For
            For Each Picture In {True, False}
                Dim Lane = MomentVerbs.Lane(Project.Layers(Depth), Picture)
                ' The lane is ordered by start, so checking each moment only against the next
                ' one finds every overlap. If the earlier moment does not reach the next
                ' start, it cannot reach any later start either. Ending exactly where the next
                ' one starts is allowed.
                For At = 1 To Lane.Count - 1
                    If Planner.EndOf(Lane(At - 1), Planner.StretchOf(Project, Lane(At - 1))) > Lane(At).Start Then Return MomentVerbs.Called(Project, Lane(At - 1)) & " would run into " & MomentVerbs.Called(Project, Lane(At)) & " on " & VideoNouns.LayerCalled(Depth, Project.Layers.Count) & "'s " & If(Picture, "picture", "sound") & " lane."
                Next
            Next
        Next
        Return ""
    End Function

    ''' <summary>Split the moment with the Id at the <paramref name="Frame"/> into two moments that together show every frame it showed; the second takes the project's next Id.</summary>
    Public Shared Function Split(Project As VideoProject, MomentId As String, Frame As Long) As VerbPlan
        Dim Where As Integer = 0
        ' The moment is looked up first, so a missing Id gets its own reason before the trial
        ' split.
        If MomentVerbs.Locate(Project, MomentId, Where) Is Nothing Then Return VerbPlan.No("There is no such moment.")

        Dim NextId = Project.NextId("m")
        Dim Why = ""
        ' This is a trial split with the Id the step will use; only its reason is kept when it
        ' fails.
        If Planner.Split(Project, MomentId, Frame, NextId, Why) Is Nothing Then Return VerbPlan.No(Why)

        ' A frame is turned back into an instant by dividing by the rate. For example, frame
        ' 120 at rate 24 is 5.
        Dim Cut = (New Instant(Frame, 1L)) / Project.Rate
        Return VerbPlan.Of_(New SplitStep(MomentMark.Of_(Project, MomentId), Cut, NextId, VideoNouns.TimeText(Frame, Project.Rate)))
    End Function

    ''' <summary>Delete the moments with the Ids; an Id of no moment is passed over.</summary>
    Public Shared Function Delete(Project As VideoProject, Ids As IEnumerable(Of String)) As VerbPlan
        Dim Marks As New List(Of MomentMark)()
        For Each OneId In Ids
            Dim Mark = MomentMark.Of_(Project, OneId)
            If Not Mark Is Nothing Then Marks.Add(Mark)
        Next

        ' Unknown Ids are dropped, and the step is declined only when none is left.
        If Marks.Count = 0 Then Return VerbPlan.No("Nothing is selected.")
        Return VerbPlan.Of_(New DeleteStep(Marks))
    End Function

    ''' <summary>The gaps of the picture (<paramref name="IsPicture"/>) or sound lane of the layer at <paramref name="Depth"/>: each stretch before a moment that no earlier moment of the lane reaches, in the order they start.</summary>
    Public Shared Function GapsOf(Project As VideoProject, Depth As Integer, IsPicture As Boolean) As List(Of GapSpan)
        Dim All As New List(Of GapSpan)()
        If Depth < 0 OrElse Depth >= Project.Layers.Count Then Return All

        ' The frame past the end of the moments of the lane met so far.
        Dim Used As Long = 0

        For Each Moment In MomentVerbs.Lane(Project.Layers(Depth), IsPicture)
            Dim After As Long = 0
            Dim First = MomentVerbs.FramesOf(Project, Moment, After)
            ' Used is the furthest end met so far, not the previous moment's end. A long
            ' moment that covers later, shorter ones therefore does not open a false gap.
            ' Space after the last moment is never a gap. For example, moments at frames 0–48
            ' and 72–96 give one gap, 48–72.
            If First > Used Then All.Add(New GapSpan(Depth, IsPicture, Used, First))
            Used = Math.Max(Used, After)
        Next

        Return All
    End Function

    ''' <summary>The gap of the lane that holds the <paramref name="Frame"/>, or <c>Nothing</c>.</summary>
    Public Shared Function GapAt(Project As VideoProject, Depth As Integer, IsPicture As Boolean, Frame As Long) As GapSpan
        ' From is inclusive and Till is exclusive, so the frame where the next moment starts
        ' is not in the gap.
        Return MomentVerbs.GapsOf(Project, Depth, IsPicture).FirstOrDefault(Function(One) Frame >= One.From AndAlso Frame < One.Till)
    End Function

    ''' <summary>Close the gap by moving every moment of its layer that starts at or after its end left by its length; declined when that would not fit.</summary>
    Public Shared Function CloseUp(Project As VideoProject, Gap As GapSpan) As VerbPlan
        If Gap Is Nothing Then Return VerbPlan.No("There is no gap here.")

        Dim Layer = Project.Layers(Gap.Layer)
        Dim ByDelta = (New Instant(Gap.Frames, 1L)) / Project.Rate
        Dim Edge = (New Instant(Gap.Till, 1L)) / Project.Rate
        Dim Marks As New List(Of MomentMark)()
        ' Every moment of the layer is moved, in both lanes, even when the gap is in only one
        ' lane. The trial Apply is what tells whether the other lane still fits.
        For Each Moment In Layer.Moments
            If Moment.Start >= Edge Then Marks.Add(MomentMark.Of_(Project, Moment.Id))
        Next

        Dim Step_ = New CloseUpStep(Layer.Id, Marks, ByDelta, VideoNouns.TimeText(Gap.Frames, Project.Rate))
        ' Applied once to check that the shifted moments fit. The plan is declined with the
        ' step's reason otherwise.
        Dim Was = Step_.Apply(Project)
        If Not Was.Succeeded Then Return VerbPlan.No("Closing up would not fit: " & Was.Why)
        Return VerbPlan.Of_(Step_)
    End Function

    ''' <summary>Whether the Right runs on from the Left: both show the same asset with the same channels and timing, the Right takes up the file where the Left leaves it, and starts where the Left ends.</summary>
    Public Shared Function SeamBetween(Project As VideoProject, Left As VideoMoment, Right As VideoMoment) As Boolean
        If Left Is Nothing OrElse Right Is Nothing OrElse Left.Id = Right.Id Then Return False
        ' The same file, the same channels and the same timing.
        If Left.Asset <> Right.Asset OrElse Left.Picture <> Right.Picture OrElse Left.Sound <> Right.Sound OrElse Left.Timing <> Right.Timing Then Return False

        ' The Right goes on in the file where the Left stops.
        If Left.Out <> Right.In Then Return False

        ' And in the project where the Left ends.
        Return Planner.EndOf(Left, Planner.StretchOf(Project, Left)) = Right.Start
    End Function

    ''' <summary>The seams between moments of the layer at <paramref name="Depth"/>, each as the Left and the Right that runs on from it.</summary>
    Public Shared Function SeamsOf(Project As VideoProject, Depth As Integer) As List(Of KeyValuePair(Of VideoMoment, VideoMoment))
        Dim All As New List(Of KeyValuePair(Of VideoMoment, VideoMoment))()
        If Depth < 0 OrElse Depth >= Project.Layers.Count Then Return All

        Dim OfLayer = Project.Layers(Depth).Moments
        ' Only moments starting exactly at a Left's end instant are candidates. SeamBetween
        ' then checks the rest.
        Dim StartingAt = OfLayer.ToLookup(Function(One) One.Start)
        For Each Left As VideoMoment In OfLayer
            ' A Right may carry either lane. What matters is that it starts exactly where the
            ' Left ends.
            For Each Right As VideoMoment In StartingAt(Planner.EndOf(Left, Planner.StretchOf(Project, Left)))
                If MomentVerbs.SeamBetween(Project, Left, Right) Then All.Add(New KeyValuePair(Of VideoMoment, VideoMoment)(Left, Right))
            Next
        Next

        Return All
    End Function

    ''' <summary>Join the moment with the Left Id and the moment with the Right Id, which must run on from each other, into one moment.</summary>
    Public Shared Function Join(Project As VideoProject, LeftId As String, RightId As String) As VerbPlan
        Dim Where As Integer = 0
        Dim Left = MomentVerbs.Locate(Project, LeftId, Where)
        Dim Right = MomentVerbs.Locate(Project, RightId, Where)
        If Left Is Nothing OrElse Right Is Nothing Then Return VerbPlan.No("There is no such seam.")
        If Not MomentVerbs.SeamBetween(Project, Left, Right) Then Return VerbPlan.No("These do not run on from each other.")

        Return VerbPlan.Of_(New JoinStep(MomentMark.Of_(Project, LeftId), MomentMark.Of_(Project, RightId)))
    End Function

    ''' <summary>The join of a moment with the moment on its layer that ends where it starts (<paramref name="Previous"/>) or starts where it ends, and carries the same channels; declined with the reason when there is none or when the two cannot be joined. The plan tells whether the two already form a seam.</summary>
    Public Shared Function Joining(Project As VideoProject, MomentId As String, Previous As Boolean) As JoinPlan
        Dim Where As Integer = 0
        Dim One = MomentVerbs.Locate(Project, MomentId, Where)
        If One Is Nothing Then Return JoinPlan.No("There is no such moment.")

        Dim OneAfter As Long = 0
        Dim AtFrame As Long = MomentVerbs.FramesOf(Project, One, OneAfter)
        Dim Pair As VideoMoment = Nothing
        Dim Blocking As VideoMoment = Nothing
        For Each Another In Project.Layers(Where).Moments
            If Another.Id <> One.Id Then
                Dim AnotherAfter As Long = 0
                Dim AnotherFrame = MomentVerbs.FramesOf(Project, Another, AnotherAfter)
                ' This branch chain skips moments with no frames and moments that do not touch
                ' the wanted edge, comparing in frames. The first touching moment with the
                ' same channels becomes the Pair. The first touching moment with other
                ' channels is kept only to word the refusal.
                If AnotherAfter <= AnotherFrame Then
                ElseIf If(Previous, AnotherAfter <> AtFrame, AnotherFrame <> OneAfter) Then
                ElseIf Another.Picture = One.Picture AndAlso Another.Sound = One.Sound Then
                    Pair = Another
                    Exit For
                ElseIf Blocking Is Nothing Then
                    Blocking = Another
                End If
            End If
        Next

        Dim Which = If(Previous, "start", "end")
        If Pair Is Nothing Then
            If Not Blocking Is Nothing Then Return JoinPlan.No(Called(Project, Blocking) & " carries " & Carried(Blocking) & " and " & Called(Project, One) & " " & Carried(One) & ": only clips that carry the same kinds of channel can be joined.")
            Return JoinPlan.No("Nothing touches the " & Which & " of " & Called(Project, One) & " on its layer.")
        End If

        Dim Left = If(Previous, Pair, One)
        Dim Right = If(Previous, One, Pair)
        ' An existing seam needs no further checks. Otherwise the two must be joined into a
        ' new file, which needs both assets present and no stretch.
        If MomentVerbs.SeamBetween(Project, Left, Right) Then Return New JoinPlan(Left, Right, Where, True, "")

        For Each OneMoment In {Left, Right}
            If Project.AssetById(OneMoment.Asset) Is Nothing Then Return JoinPlan.No("The footage of " & MomentVerbs.Called(Project, OneMoment) & " is not among the files.")
            ' A stretch other than 1 means the moment is timed against another rate, which the
            ' joined file cannot carry.
            If Planner.StretchOf(Project, OneMoment) <> (New Instant(1L, 1L)) Then Return JoinPlan.No(MomentVerbs.Called(Project, OneMoment) & " is timed to respect the frames of another rate, and a clip timed so cannot be joined into one file yet.")
        Next
        Return New JoinPlan(Left, Right, Where, False, "")
    End Function

    ''' <summary>The channels a moment carries, in words.</summary>
    Private Shared Function Carried(One As VideoMoment) As String
        If One.Picture AndAlso One.Sound Then Return "a picture and its sound"
        Return If(One.Picture, "only a picture", "only sound")
    End Function

    ''' <summary>The project with the Left and the Right moments replaced by one moment where the Left stands: the Left run on to the Right's out when <paramref name="NewAsset"/> is empty, or else the asset <paramref name="NewAsset"/> from <paramref name="NewIn"/> for the length of both, timed by rate. <c>Nothing</c>, with the reason in <paramref name="Why"/>, when the two are not both there, not on the same layer, the new asset is missing, or the result would clash.</summary>
    Public Shared Function Joined(Script As VideoProject, LeftId As String, RightId As String, NewAsset As String, NewIn As Instant, ByRef Why As String) As VideoProject
        Why = ""
        Dim LeftAt As Integer = 0
        Dim Left = MomentVerbs.Locate(Script, LeftId, LeftAt)
        Dim RightAt As Integer = 0
        Dim Right = MomentVerbs.Locate(Script, RightId, RightAt)
        If Left Is Nothing OrElse Right Is Nothing Then [Why] = "The two clips to join are not both there." : Return Nothing
        If LeftAt <> RightAt Then [Why] = "The two clips to join are not on the same layer." : Return Nothing

        ' Where the Right ends in the project.
        Dim RightEnd = Planner.EndOf(Right, Planner.StretchOf(Script, Right))

        ' The loudness of both moments as one curve, the Right's taking over where it started.
        Dim Loud = VolumeCurve.Joined(Left.Volume, Right.Start - Left.Start, Right.Volume)

        Dim New_ As VideoMoment
        If String.IsNullOrEmpty(NewAsset) Then
            ' The same file: the Left runs on to where the Right stopped.
            New_ = Left.Changed(Nothing, Right.Out, Nothing, Nothing).WithVolume(Loud)
        Else
            ' The joined file, from NewIn for the length of both moments, timed by rate.
            If Script.AssetById(NewAsset) Is Nothing Then [Why] = "The joined file is not among the files." : Return Nothing
            ' The new moment runs in the joined file from NewIn for the project length from
            ' the Left's start to the Right's end. For example, a Left starting at 2, a Right
            ' ending at 7 and NewIn 0 give In 0 and Out 5.
            New_ = Left.WithAsset(NewAsset) _
                .Changed(NewIn, NewIn + (RightEnd - Left.Start), Nothing, MomentTiming.Rate).WithVolume(Loud)
        End If

        Dim Result = Script.WithMomentReplaced(Right.Id).WithMomentReplaced(Left.Id, New_)
        ' Only the Left's layer is checked, since the Right was on the same layer.
        Dim Clash = MomentVerbs.Clash(Result, {LeftAt})
        If Not Clash = "" Then [Why] = Clash : Return Nothing
        Return Result
    End Function

    ''' <summary>Copy the moment with the Id to start at the frame <paramref name="ToFrame"/> on the layer at index <paramref name="ToLayer"/> in <see cref="VideoProject.Layers"/>; the copy takes the project's next Id. Declined when the copy would not fit.</summary>
    Public Shared Function Copied(Project As VideoProject, MomentId As String, ToFrame As Long, ToLayer As Integer) As VerbPlan
        Dim Where As Integer = 0
        If Locate(Project, MomentId, Where) Is Nothing Then Return VerbPlan.No("There is no such moment.")
        If ToLayer < 0 OrElse ToLayer >= Project.Layers.Count Then Return VerbPlan.No("There is no layer there.")
        If ToFrame < 0 Then Return VerbPlan.No("A moment cannot begin before the start of the video.")

        Dim Step_ = New CopyStep(MomentMark.Of_(Project, MomentId), Project.NextId("m"), Project.Layers(ToLayer).Id, New Instant(ToFrame, 1L) / Project.Rate)
        ' Applied once to check that the copy fits; its reason is passed on otherwise.
        Dim Was = Step_.Apply(Project)
        Return If(Was.Succeeded, VerbPlan.Of_(Step_), VerbPlan.No(Was.Why))
    End Function

    ''' <summary>Part the picture and the sound of the moment with the Id into two moments where it stands; the new moment takes the project's next Id.</summary>
    Public Shared Function Unlink(Project As VideoProject, MomentId As String) As VerbPlan
        Dim Where As Integer = 0
        Dim One = MomentVerbs.Locate(Project, MomentId, Where)
        If One Is Nothing Then Return VerbPlan.No("There is no such moment.")
        ' Only a moment that carries both picture and sound has anything to part.
        If Not (One.Picture AndAlso One.Sound) Then Return VerbPlan.No("Only a moment with its picture and its sound together can be unlinked.")

        Return VerbPlan.Of_(New UnlinkStep(MomentMark.Of_(Project, MomentId), Project.NextId("m")))
    End Function

    ''' <summary>The reason a picture moment cannot be linked with a sound moment, or <c>""</c>. Both must exist, carry one channel each, show the same file, and the linked project must not clash on their layers.</summary>
    Public Shared Function WhyNotLink(Project As VideoProject, PictureId As String, SoundId As String) As String
        Dim PictureAt As Integer = 0
        Dim Picture = MomentVerbs.Locate(Project, PictureId, PictureAt)
        Dim SoundAt As Integer = 0
        Dim Sound = MomentVerbs.Locate(Project, SoundId, SoundAt)
        If Picture Is Nothing OrElse Sound Is Nothing Then Return "There is no such moment."
        If Not Picture.Picture OrElse Picture.Sound Then Return Called(Project, Picture) & " is not a picture without its sound."
        If Not Sound.Sound OrElse Sound.Picture Then Return Called(Project, Sound) & " is not a sound without its picture."
        If Picture.Asset <> Sound.Asset Then Return "A picture links only with the sound of the same file."

        ' The linked project must not clash on the layer of the picture or of the sound.
        Dim Why = MomentVerbs.Clash(LinkStep.Linked(Project, PictureId, SoundId), {PictureAt, SoundAt})
        If Not Why = "" Then Return "The sound lane is not free for it: " & Why
        Return ""
    End Function

    ''' <summary>Link the picture moment with the PictureId and the sound moment with the SoundId into one moment, or decline with the reason from <see cref="WhyNotLink"/>.</summary>
    Public Shared Function Link(Project As VideoProject, PictureId As String, SoundId As String) As VerbPlan
        Dim Why = MomentVerbs.WhyNotLink(Project, PictureId, SoundId)
        If Not Why = "" Then Return VerbPlan.No(Why)

        Return VerbPlan.Of_(New LinkStep([MomentMark].Of_(Project, PictureId), [MomentMark].Of_(Project, SoundId)))
    End Function

    ''' <summary>The picture moment and the sound moment among the moments with the Ids, in that order; or <c>Nothing</c> when they are not exactly one picture moment and one sound moment.</summary>
    Public Shared Function Pair(Project As VideoProject, Ids As IEnumerable(Of String)) As VideoMoment()
        Dim Where As Integer = 0
        Dim Found = Ids.Select(Function(OneId) MomentVerbs.Locate(Project, OneId, Where)).Where(Function(One) Not One Is Nothing).ToList()
        ' Ids of no moment are dropped before counting. The same Id given twice counts twice
        ' but can never be both a picture and a sound, so the result is Nothing.
        If Found.Count <> 2 Then Return Nothing
        Dim First = Found.FirstOrDefault(Function(One) One.Picture AndAlso Not One.Sound)
        Dim Second = Found.FirstOrDefault(Function(One) One.Sound AndAlso Not One.Picture)
        If First Is Nothing OrElse Second Is Nothing Then Return Nothing
        Return New VideoMoment() {First, Second}
    End Function

    ''' <summary>The frames the start (<paramref name="AtEnd"/> <c>False</c>) or the end of the moment with the Id may be trimmed to, from <paramref name="Least"/> to <paramref name="Most"/>: as far as the span of the file from <paramref name="Span"/> allows, or the moment's own in and out when there is none, and no farther than the neighbouring moments of its lanes. <c>False</c> when there is no such moment or no such frame.</summary>
    Public Shared Function TrimRange(Project As VideoProject, MomentId As String, AtEnd As Boolean, Span As Func(Of VideoAsset, SourceSpan), ByRef Least As Long, ByRef Most As Long) As Boolean
        Dim At As Integer = 0
        Dim Moment = MomentVerbs.Locate(Project, MomentId, At)
        Least = 0 : Most = 0
        If Moment Is Nothing Then Return False

        Dim Rate = Project.Rate
        Dim Stretch = Planner.StretchOf(Project, Moment)
        Dim After As Long = 0
        Dim Start = FramesOf(Project, Moment, After)
        Dim Asset = Project.AssetById(Moment.Asset)
        ' With no Span or no asset, the moment's own In and Out bound the trim. In that case
        ' the range can only shorten the moment, not lengthen it.
        Dim Hold = If(Span Is Nothing OrElse Asset Is Nothing, New SourceSpan(Moment.In, Moment.Out), Span(Asset))
        If AtEnd Then
            Least = Start + 1L
            Most = After
            ' This is the last frame the file can fill: the moment's start plus the source
            ' left after In, stretched, in frames, rounded down so the end never passes the
            ' file. For example, starting at 0 with In 1, Hold.Till 4, stretch 1 and rate 24
            ' gives (0 + 3) × 24 = 72.
            Dim MostFit = ((Moment.Start + (Hold.Till - Moment.In) * Stretch) * Rate).Floor()
            ' Taking the larger value keeps the current end reachable even when the file's
            ' span is shorter than the moment already is.
            Most = Math.Max(Most, MostFit)

            ' The end can reach no farther than the start of the next moment in each lane the moment carries.
            For Each Picture In {True, False}
                If (Picture AndAlso Not Moment.Picture) OrElse (Not Picture AndAlso Not Moment.Sound) Then Continue For

                For Each One In MomentVerbs.Lane(Project.Layers(At), Picture)
                    If One.Id = Moment.Id Then Continue For

                    Dim SomeAfter As Long = 0
                    Dim SomeStart = FramesOf(Project, One, SomeAfter)
                    ' Only moments that start at or after the current end cap the end. A
                    ' neighbour that already overlaps is ignored here, and Clash catches it
                    ' when the step is applied.
                    If SomeStart >= After Then Most = Math.Min(Most, SomeStart)
                Next
            Next
            ' The current end always stays in range, even when a neighbour starts before it.
            Most = Math.Max(Most, After)
        Else
            Least = 0 : Most = After - 1L
            ' This mirrors MostFit for the start, rounded up so the start never precedes what
            ' the file holds.
            Dim LeastFit = ((Moment.Start + (Hold.From - Moment.In) * Stretch) * Rate).Ceiling()
            Least = Math.Max(Least, LeastFit)

            ' The start can reach no earlier than the end of the moment before in each lane the moment carries.
            For Each Picture In {True, False}
                If (Picture AndAlso Not Moment.Picture) OrElse (Not Picture AndAlso Not Moment.Sound) Then Continue For

                For Each One In MomentVerbs.Lane(Project.Layers(At), Picture)
                    If One.Id = Moment.Id Then Continue For

                    Dim SomeAfter As Long = 0
                    FramesOf(Project, One, SomeAfter)
                    If SomeAfter <= Start Then Least = Math.Max(Least, SomeAfter)
                Next
            Next
            ' The current start always stays in range, even when a moment before it overlaps.
            Least = Math.Min(Least, Start)
        End If
        Return Least <= Most
    End Function

    ''' <summary>Trim the start (<paramref name="AtEnd"/> <c>False</c>) or the end of the moment with the Id to the <paramref name="Frame"/>, which must lie in the range of <see cref="TrimRange"/>.</summary>
    Public Shared Function Trimmed(Project As VideoProject, MomentId As String, AtEnd As Boolean, Frame As Long, Span As Func(Of VideoAsset, SourceSpan)) As VerbPlan
        Dim At As Integer = 0
        Dim Moment = MomentVerbs.Locate(Project, MomentId, At)
        If Moment Is Nothing Then Return VerbPlan.No("There is no such moment.")
        Dim Least As Long = 0, Most As Long = 0
        If Not MomentVerbs.TrimRange(Project, MomentId, AtEnd, Span, Least, Most) Then Return VerbPlan.No("This moment cannot be made shorter or longer here.")
        ' For the end, Least is Start + 1, so going below it would leave no frame. For the
        ' start, Least comes from the file or the moment before. The two messages are worded
        ' accordingly.
        If Frame < Least Then Return VerbPlan.No(If(AtEnd, "A moment keeps at least one frame.", "That is the start of what the file holds, or the moment before."))
        ' For the start, Most is After - 1, which keeps one frame. For the end, Most comes
        ' from the file or the moment after.
        If Frame > Most Then Return VerbPlan.No(If(AtEnd, "That is the end of what the file holds, or the moment after.", "A moment keeps at least one frame."))

        Dim Rate = Project.Rate
        Dim Stretch = Planner.StretchOf(Project, Moment)
        Dim After As Long = 0
        Dim Start = FramesOf(Project, Moment, After)

        ' The step keeps whether the moment is made shorter.
        Dim Mark = MomentMark.Of_(Project, MomentId)
        If AtEnd Then
            ' Ending at the same frame is no change and would make an empty step.
            If Frame = After Then Return VerbPlan.No("The end is already there.")
            Dim Cut = Planner.SplitInstant(Moment, Stretch, Rate, Frame)
            ' The last argument records whether the moment gets shorter. The end is cut at the
            ' source instant that Frame falls on.
            Return VerbPlan.Of_(New TrimStep(Mark, True, Moment.In, Cut, Moment.Start, Frame < After))
        Else
            If Frame = Start Then Return VerbPlan.No("The start is already there.")
            Dim Cut = Planner.SplitInstant(Moment, Stretch, Rate, Frame)
            ' The new start is the frame's instant, and In moves to the source instant shown
            ' there.
            Return VerbPlan.Of_(New TrimStep(Mark, False, Cut, Moment.Out, (New Instant(Frame, 1L)) / Rate, Frame > Start))
        End If
    End Function

    ''' <summary>Move the layers with the Ids <paramref name="LayerIds"/> one step up (<paramref name="Up"/>) or down in <see cref="VideoProject.Layers"/> as a block: each named layer trades places with an unnamed neighbour, so named layers next to each other stay together. Declined when nothing would move.</summary>
    Public Shared Function LayersMoved(Project As VideoProject, LayerIds As IEnumerable(Of String), Up As Boolean) As VerbPlan
        Dim All As HashSet(Of String) = New HashSet(Of String)(LayerIds)
        Dim Now = (From One In Project.Layers Select One.Id).ToList()
        If Not Now.Any(Function(Id) All.Contains(Id)) Then Return VerbPlan.No("No layer is selected.")

        Dim Wanted = New List(Of String)(Now)
        If Up Then
            ' Each named layer trades places with the unnamed layer before it.
            For At = 1 To Wanted.Count - 1
                If All.Contains(Wanted(At)) AndAlso Not All.Contains(Wanted(At - 1)) Then
                    Dim Moment = Wanted(At - 1)
                    Wanted(At - 1) = Wanted(At)
                    Wanted(At) = Moment
                End If
            Next
        Else
            ' Each named layer trades places with the unnamed layer after it.
            For At = Wanted.Count - 2 To 0 Step -1
                If All.Contains(Wanted(At)) AndAlso Not All.Contains(Wanted(At + 1)) Then
                    Dim Moment = Wanted(At + 1)
                    Wanted(At + 1) = Wanted(At)
                    Wanted(At) = Moment
                End If
            Next
        End If
        ' Names keep the order of the layers, not the order of the Ids. Ids of no layer are
        ' ignored.
        Dim Names = (From One In Now Where All.Contains(One) Select MomentVerbs.Said(Project, One)).ToList()

        ' An unchanged order means every named layer is already at the edge or blocked only by
        ' other named layers.
        If Enumerable.SequenceEqual(Wanted, Now) Then
            Dim Name = (If(Names.Count = 1, VideoNouns.LayerCalled(Now.IndexOf(All.First(Function(Id) Now.Contains(Id))), Now.Count), "these layers"))
            Return VerbPlan.No(Char.ToUpperInvariant(Name(0)) & Name.Substring(1) & If(Names.Count = 1, " cannot", " cannot") & " go any farther " & If(Up, "up.", "down."))
        End If
        Return VerbPlan.Of_(New LayersMovedStep(Now, Wanted, If(Names.Count = 1, "layer " & Names(0), "layers " & String.Join(" and ", Names)) & If(Up, " up", " down")))
    End Function

    ''' <summary>The name of the layer with Id <paramref name="LayerId"/> from <see cref="VideoNouns.LayerName"/>, for the wording of <see cref="LayersMoved"/>.</summary>
    Private Shared Function Said(Project As VideoProject, LayerId As String) As String
        Return VideoNouns.LayerName(Project.Layers.ToList().FindIndex(Function(One) One.Id = LayerId), Project.Layers.Count)
    End Function

    ''' <summary>Whether the rate of the asset differs from the <see cref="VideoProject.Rate"/> of the video by a hundredth or more of it. <c>False</c> when either rate is unknown.</summary>
    Public Shared Function RateDiffers(Project As VideoProject, Asset As VideoAsset) As Boolean
        If Asset Is Nothing OrElse Asset.Rate <= Instant.Zero OrElse Project.Rate <= Instant.Zero Then Return False
        Dim Divided = Asset.Rate / Project.Rate
        Dim One = New Instant(1L, 1L)
        ' The test is on the relative difference |asset / project - 1|. A 25 against 24 gives
        ' about 0.042 and differs. A 23.976 against 24 gives 0.001 and does not.
        Return (If(Divided > One, Divided - One, One - Divided)) >= (New Instant(1L, 100L))
    End Function

    ''' <summary>Time the moments with the Ids <paramref name="Ids"/> by <paramref name="Timing"/>; moments already so timed are left as they are.</summary>
    Public Shared Function TimingSet(Project As VideoProject, Ids As IEnumerable(Of String), Timing As MomentTiming) As VerbPlan
        Dim Marks As New List(Of MomentMark)()
        Dim Prior As New List(Of MomentTiming)()
        ' Selected counts every moment found, so "nothing selected" can be told apart from
        ' "already timed that way".
        Dim Selected As Integer = 0
        For Each OneId In Ids
            Dim Where As Integer = 0
            Dim Moment = MomentVerbs.Locate(Project, OneId, Where)
            If Moment Is Nothing Then Continue For
            Selected += 1
            ' Prior holds each marked moment's old timing at the same index as its mark.
            If Moment.Timing <> Timing Then Marks.Add(MomentMark.Of_(Project, OneId)) : Prior.Add(Moment.Timing)
        Next

        If Selected = 0 Then Return VerbPlan.No("Nothing is selected.")
        If Marks.Count = 0 Then Return VerbPlan.No("It is timed that way already.")

        ' Applied once to check that the new timing fits.
        Dim Step_ = New TimingStep(Marks, Prior, Timing)
        Dim Was = Step_.Apply(Project)
        Return If(Was.Succeeded, VerbPlan.Of_(Step_), VerbPlan.No(Was.Why))
    End Function

    ' ---------------------------------------------------------------- moving and dragging moments

    ''' <summary>Move the moments with the Ids by <paramref name="DeltaFrames"/> frames and <paramref name="DeltaLayers"/> layers as one <see cref="MoveStep"/>. Ids of no moment are passed over; declined when a moment would leave the layers or start before the video, or the move would not fit.</summary>
    Public Shared Function Dragged(Project As VideoProject, Ids As IEnumerable(Of String), DeltaFrames As Long, DeltaLayers As Integer) As VerbPlan
        Dim Marks As New List(Of MoveMark)()
        Dim By = New Instant(DeltaFrames, 1L) / Project.Rate
        Dim At As Integer = 0
        For Each OneId In Ids
            Dim Moment = Locate(Project, OneId, At)
            If Moment Is Nothing Then Continue For

            ' Every moment moves by the same layers and frames, so their spacing is kept. One
            ' moment that would leave the layers or start before 0 declines the whole drag.
            Dim ToLayer = At + DeltaLayers
            If ToLayer < 0 OrElse ToLayer >= Project.Layers.Count Then Return VerbPlan.No("There is no layer there.")
            Dim Start = Moment.Start + By
            If Start < Instant.Zero Then Return VerbPlan.No("A moment cannot begin before the start of the video.")

            Marks.Add(New MoveMark(MomentMark.Of_(Project, OneId), Project.Layers(ToLayer).Id, Start))
        Next

        If Marks.Count = 0 Then Return VerbPlan.No("Nothing is selected.")
        Dim Step_ = New MoveStep(Marks)
        ' Applied once to check that the moved moments fit before the plan is offered.
        Dim Was = Step_.Apply(Project)
        Return If(Was.Succeeded, VerbPlan.Of_(Step_), VerbPlan.No(Was.Why))
    End Function

    ''' <summary>The frames a dragged moment snaps to: the start of the video and the first frame and the frame past the end of every moment, as <see cref="MomentVerbs.FramesOf"/> gives them. Moments whose Id is in <paramref name="Except"/> are not counted.</summary>
    Public Shared Function SnapFrames(Project As VideoProject, Except As ISet(Of String)) As List(Of Long)
        ' Frame 0 is always offered. The list is neither sorted nor free of duplicates.
        Dim Frames As New List(Of Long) From {0L}
        For Each Layer In Project.Layers
            For Each Moment In Layer.Moments
                ' Except may be Nothing, and then every moment counts.
                If Not Except Is Nothing AndAlso Except.Contains(Moment.Id) Then Continue For
                Dim After As Long = 0
                Frames.Add(MomentVerbs.FramesOf(Project, Moment, After))
                Frames.Add(After)
            Next
        Next
        Return Frames
    End Function
End Class
