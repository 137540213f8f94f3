' Each AudioStep pairs a caption with a function from one AudioProject to the next, and Apply runs
' that function and wraps the outcome in an EditResult. A Nothing result or any thrown exception
' becomes a lost edit with a message. The shared factory functions capture their arguments in
' closures, so a step can be run against whichever project it is handed. Range edits mostly
' delegate to AudioOps, while clip edits work on the project's Script, a VideoProject of layers
' holding moments. Before placing a clip they look it up with MomentOf and check for overlaps with
' Crowded, whose exception surfaces as a lost result through Apply.
Imports System.IO

''' <summary>
''' A recorded audio edit: a description and a way of redoing it against
''' a project.
''' </summary>
Public NotInheritable Class AudioStep
    Implements IEditStep(Of AudioProject)

    ''' <summary>
    ''' The caption handed back by Summary; it is fixed when the step is built.
    ''' </summary>
    Private ReadOnly Said As String
    ''' <summary>
    ''' The edit itself; it returns the next project, returns Nothing when the edit cannot be made,
    ''' or throws with a message that becomes the lost reason.
    ''' </summary>
    Private ReadOnly Doing As Func(Of AudioProject, AudioProject)

    Public Sub New(Summary As String, Work As Func(Of AudioProject, AudioProject))
        Said = Summary
        Doing = Work
    End Sub

    ''' <summary>
    ''' The caption is whatever the factory chose, for example "Fade In" or "Shorten End", so it can
    ''' vary with the arguments.
    ''' </summary>
    Public ReadOnly Property Summary As String Implements IEditStep(Of AudioProject).Summary
        Get
            Return Said
        End Get
    End Property

    ''' <summary>
    ''' The result is either Made with the project the work function returned, or Lost with a reason
    ''' taken from a Nothing result or from an exception.
    ''' </summary>
    Public Function Apply(Before As AudioProject) As EditResult(Of AudioProject) _
        Implements IEditStep(Of AudioProject).Apply
        Try
            Dim After As AudioProject = Doing(Before)
            ' Factories return Nothing for a plain refusal such as an unknown clip id or an
            ' out-of-range layer; this fixed message is then given as the reason.
            If After Is Nothing Then Return EditResult(Of AudioProject).Lost(
                "That cannot be done to the layer as it is now.")
            Return EditResult(Of AudioProject).Made(After)
        Catch ex As Exception
            Return EditResult(Of AudioProject).Lost(ex.Message)
        End Try
    End Function

    ''' <summary>Applies one edit to a set of layers at once, skipping any
    ''' layer that is out of range.</summary>
    Public Shared Function OnLayers(Summary As String, Layers As IEnumerable(Of Integer),
                                    Work As Func(Of AudioProject, Integer, AudioProject)) As AudioStep
        ' The layer list is fixed when the step is built: Nothing counts as empty and duplicates
        ' are dropped, so each layer is edited once. For example, {2, 0, 2} becomes {2, 0}, and
        ' ToList keeps later changes to the caller's sequence out of the step.
        Dim [Each] = If(Layers, Array.Empty(Of Integer)()).Distinct.ToList
        Return New AudioStep(Summary,
            Function(P)
                Dim Current As AudioProject = P
                ' Each layer is edited on the result of the previous one, and the bounds are
                ' checked against the current project. A Work call that removes layers can
                ' therefore make later indices fall out of range and be skipped. If Work returns
                ' Nothing, the next check throws, or the loop returns Nothing; either way Apply
                ' reports a lost edit.
                For Each L As Integer In [Each]
                    ' Negative and past-end indices are skipped without complaint; with three
                    ' layers, index 3 is ignored.
                    If L >= 0 AndAlso L < Current.Layers.Count _
                        Then Current = Work(Current, L)
                Next
                ' When no index was in range, this is P itself, unchanged.
                Return Current
            End Function)
    End Function

    ''' <summary>Deletes a stretch of a layer.</summary>
    Public Shared Function Deleting(From_ As Long, To_ As Long,
                                    Optional Layer As Integer = 0) As AudioStep
        ' Deleting and Cutting both run AudioOps.Delete over From_ to To_ on one layer and differ
        ' only in their captions.
        Return New AudioStep("Delete",
            Function(P) AudioOps.Delete(P, From_, To_, Layer))
    End Function

    ''' <summary>Silences a stretch of a layer, deleting nothing.</summary>
    Public Shared Function Silencing(From_ As Long, To_ As Long,
                                     Optional Layer As Integer = 0) As AudioStep
        Return New AudioStep("Silence",
            Function(P) AudioOps.Silence(P, From_, To_, Layer))
    End Function

    ''' <summary>Puts a cut fragment back. <paramref name="ReplaceTo"/>
    ''' names the far end of a selection being withdrawn, so that the paste
    ''' puts the fragment in <i>place of</i> what was taken rather than
    ''' growing the layer back.</summary>
    Public Shared Function Pasting(At As Long, Fragment As IReadOnlyList(Of AudioClip),
                                   Optional ReplaceTo As Long = -1, Optional Layer As Integer = 0) As AudioStep
        Return New AudioStep("Paste",
            Function(P)
                Dim Current As AudioProject = P
                ' When ReplaceTo lies past At, the span from At to ReplaceTo is removed first, and
                ' then the fragment goes in at At, so it takes the place of that span. For
                ' example, At 100 and ReplaceTo 250 remove 150 frames before the insert. The
                ' default of -1, or any value not past At, gives a plain insert.
                If ReplaceTo > At Then Current = AudioOps.Delete(Current, At, ReplaceTo, Layer)
                Return AudioOps.Insert(Current, At, Fragment, Layer)
            End Function)
    End Function

    ''' <summary>Cuts a stretch out of a layer.</summary>
    Public Shared Function Cutting(From_ As Long, To_ As Long, Optional Layer As Integer = 0) As AudioStep
        Return New AudioStep("Cut",
            Function(P) AudioOps.Delete(P, From_, To_, Layer))
    End Function

    ''' <summary>Lifts or cuts the volume over a stretch. The soundfiles do
    ''' not change, so this holds the project's gain.</summary>
    Public Shared Function Amplifying(From_ As Long, To_ As Long, Factor As Double,
                                      Caption As String, Optional Layer As Integer = 0) As AudioStep
        ' The caller supplies the caption, so the same factory serves both raising and lowering
        ' the volume.
        Return New AudioStep(Caption,
            Function(P) AudioOps.Amplify(P, From_, To_, Factor, Layer))
    End Function

    ''' <summary>Fades a stretch of a layer in or out.</summary>
    Public Shared Function Fading(From_ As Long, To_ As Long, FadeIn As Boolean,
                                  Optional Layer As Integer = 0) As AudioStep
        Return New AudioStep(If(FadeIn, "Fade In", "Fade Out"),
            Function(P) AudioOps.Fade(P, From_, To_, FadeIn, Layer))
    End Function

    ''' <summary>Shortens one end of a layer such that it plays through only
    ''' part of its run, or restores the full run again while the end is not
    ''' beyond what the sources hold. Held as the bounds the end is given: a
    ''' clip is cut where it ends, so the trim keeps them rather than a
    ''' length a neighbour might widen.</summary>
    Public Shared Function Trimming(Layer As Integer, AtEnd As Boolean,
                                    Edge As Long, NewEdge As Long) As AudioStep
        ' Shortening depends on which end moves. At the end, an earlier edge shortens; at the
        ' start, a later edge shortens. For example, AtEnd with Edge 1000 and NewEdge 800 gives
        ' "Shorten End". Equal edges count as restoring, so 0 to 0 at the start reads "Restore
        ' Start".
        Dim Shortening As Boolean = If(AtEnd, NewEdge < Edge, NewEdge > Edge)
        Return New AudioStep(If(Shortening, "Shorten ", "Restore ") & If(AtEnd, "End", "Start"),
            Function(P)
                Dim Missing As String = ""
                ' Whatever Trimmed returns is passed straight back, so a Nothing from it shows up
                ' as a lost edit through Apply.
                Return AudioOps.Trimmed(P, Layer, AtEnd, Edge, NewEdge, Missing)
            End Function)
    End Function

    ''' <summary>Sets the given tags on the arrangement, each value
    ''' trimmed.</summary>
    Public Shared Function Tagging(Fields As IEnumerable(Of KeyValuePair(Of String, String))) As AudioStep
        ' The tags are copied when the step is built; Nothing gives an empty list, and the step
        ' then writes the script back unchanged.
        Dim Given As List(Of KeyValuePair(Of String, String)) =
            If(Fields, Array.Empty(Of KeyValuePair(Of String, String))()).ToList
        Return New AudioStep("Edit Tags",
            Function(P)
                Dim After As VideoProject = P.Script
                ' Tags are applied in order, so a key given twice ends with its last value. A
                ' Nothing value becomes an empty string before trimming, and "  Song  " is stored
                ' as "Song".
                For Each Change As KeyValuePair(Of String, String) In Given
                    After = After.WithTag(Change.Key, If(Change.Value, "").Trim)
                Next
                Return P.WithScript(After)
            End Function)
    End Function

    ''' <summary>Records a take onto a layer: at the layer's end when
    ''' <paramref name="At"/> is negative, otherwise at that point, writing
    ''' over what is there when <paramref name="Over"/> is set.</summary>
    Public Shared Function Recording(Made As AudioSource, At As Long,
                                     Optional Layer As Integer = 0,
                                     Optional Over As Boolean = False) As AudioStep
        Return New AudioStep("Record",
            Function(P)
                Dim After As AudioProject = P
                ' A project with no sound and zero length first takes the take's rate and channel
                ' count, so the first recording sets the project's shape.
                If Not After.HasSound AndAlso After.Length = 0 Then
                    After = After.WithShape(Made.Rate, Made.Channels)
                End If
                Dim Taken As AudioSource = Made
                ' When the take's id is already in the project, a copy with a new id from
                ' NextSourceId and the same name, frames, rate and channels is added instead.
                ' Existing clips then keep pointing at their own source.
                If After.SourceOf(Made.Id) IsNot Nothing Then
                    Taken = New AudioSource(After.NextSourceId,
                        Made.Name, Made.Frames, Made.Rate, Made.Channels)
                End If
                After = After.WithSources(After.Sources.Concat({Taken}))
                ' The clip covers the whole take from frame 0, with its length converted to the
                ' project rate by FramesAt; a 44100-frame take at 44100 in a 48000 project
                ' occupies 48000 frames.
                Dim Placed As New AudioClip(Taken.Id, 0, FramesAt(Taken, After.Rate), 1, 1)
                ' A negative At appends the take at the current end of the layer.
                Dim Start_ As Long = If(At < 0, After.LayerLength(Layer), At)
                ' Overwriting only applies when the start falls inside the layer. The span the
                ' take will occupy is deleted first, so the insert replaces audio rather than
                ' pushing later audio back. At or past the end, the take is simply appended.
                If Over AndAlso Start_ < After.LayerLength(Layer) Then
                    After = AudioOps.Delete(After, Start_, Start_ + Placed.Length, Layer)
                End If
                Return AudioOps.Insert(After, Start_, {Placed}, Layer)
            End Function)
    End Function

    ''' <summary>Moves or copies an existing clip to a start on a
    ''' layer.</summary>
    Public Shared Function Placing(MomentId As String, Layer As Integer,
                                   Start As Long, Copying As Boolean) As AudioStep
        Return New AudioStep(If(Copying, "Copy Clip", "Move Clip"),
            Function(P)
                Dim Script = P.Script
                Dim Here As (Layer As Integer, Moment As VideoMoment) = MomentOf(Script, MomentId)
                ' An unknown clip id or a target layer outside the script gives Nothing, which
                ' Apply reports as a lost edit.
                If Here.Moment Is Nothing OrElse Layer < 0 OrElse Layer >= Script.Layers.Count Then Return Nothing
                Dim Begin = Math.Max(0L, Start)
                ' The overlap check runs on the target layer at the clamped start for the clip's
                ' current length. A move exempts the clip's own id, so it may land over where it
                ' sits now.
                Crowded(Script, Layer, Begin, SoundOps.LengthOf(Script, Here.Moment),
                    If(Copying, "", MomentId))
                ' The clip keeps its other timing and gets the new start, converted from frames to
                ' script time by SoundOps.Time.
                Dim Done = Here.Moment.Changed(Nothing, Nothing, SoundOps.Time(Script, Begin), Nothing)
                ' A copy is given a fresh id from NextId("m"), so the original and the copy stay
                ' distinct.
                If Copying Then Done = Done.Copied(Script.NextId("m"))
                Dim Layers As New List(Of VideoLayer)(Script.Layers)
                ' The layer list is a fresh copy, so the removal and the addition both land in it.
                ' When the source and target layers are the same, the later read of Layers(Layer)
                ' already lacks the old clip, so it is not duplicated.
                If Not Copying Then
                    Layers(Here.Layer) = Layers(Here.Layer).WithMoments(
                        Layers(Here.Layer).Moments.Where(Function(M) M.Id <> MomentId).ToList)
                End If
                ' The clip is appended to the end of the moment list, not inserted in time order.
                Layers(Layer) = Layers(Layer).WithMoments(
                    Layers(Layer).Moments.Concat({Done}).ToList)
                Return P.WithScript(Script.WithLayers(Layers))
            End Function)
    End Function

    ''' <summary>
    ''' Sets a clip's source span and its start in one step, with In and Start clamped at zero and
    ''' the span ending at In plus Length. For example, In 500 and Length 1000 read source frames
    ''' 500 to 1500, placed at Start.
    ''' </summary>
    Public Shared Function Retiming(MomentId As String, Start As Long,
                                    [In] As Long, Length As Long) As AudioStep
        Return New AudioStep("Trim Clip",
            Function(P)
                Dim Script = P.Script
                Dim Here As (Layer As Integer, Moment As VideoMoment) = MomentOf(Script, MomentId)
                If Here.Moment Is Nothing OrElse Length <= 0 Then Return Nothing
                ' The overlap is checked on the clip's own layer, exempting the clip itself, so
                ' shrinking or sliding within its old span is allowed.
                Crowded(Script, Here.Layer, Math.Max(0L, Start), Length, MomentId)
                Dim Done = Here.Moment.Changed(SoundOps.Time(Script, Math.Max(0L, [In])),
                    SoundOps.Time(Script, Math.Max(0L, [In]) + Length), SoundOps.Time(Script, Math.Max(0L, Start)), Nothing)
                Return P.WithScript(Script.WithMomentReplaced(MomentId, Done))
            End Function)
    End Function

    ''' <summary>
    ''' An unknown id gives Nothing, so deleting a clip that is already gone reports a lost edit.
    ''' The removal calls WithMomentReplaced with no replacement.
    ''' </summary>
    Public Shared Function RemovingClip(MomentId As String) As AudioStep
        Return New AudioStep("Delete Clip",
            Function(P)
                If MomentOf(P.Script, MomentId).Moment Is Nothing Then Return Nothing
                Return P.WithScript(P.Script.WithMomentReplaced(MomentId))
            End Function)
    End Function

    ''' <summary>Places one source on a layer at a start point, adding the
    ''' layer when it is the one just below the last.</summary>
    Public Shared Function Dropping(Made As AudioSource, Layer As Integer, At As Long) As AudioStep
        ' The caption uses only the file-name part of Made.Name, for example "Drop take.wav".
        Return New AudioStep("Drop " & Path.GetFileName(Made.Name),
            Function(P)
                Dim After As AudioProject = P
                If Not After.HasSound AndAlso After.Length = 0 Then
                    After = After.WithShape(Made.Rate, Made.Channels)
                End If
                ' Below is true only when Layer equals the current layer count, one past the last,
                ' and a layer is then added before the range check. With two layers, index 2 adds
                ' a third, while index 3 or -1 gives Nothing.
                Dim Below = Layer = After.Layers.Count
                If Below Then After = After.WithNewLayer
                If Layer < 0 OrElse Layer >= After.Layers.Count Then Return Nothing
                Dim Taken As AudioSource = Made
                If After.SourceOf(Made.Id) IsNot Nothing Then
                    Taken = New AudioSource(After.NextSourceId,
                        Made.Name, Made.Frames, Made.Rate, Made.Channels)
                End If
                After = After.WithSources(After.Sources.Concat({Taken}))
                Dim Script = After.Script
                ' The length is taken at the project rate after any reshaping above, so the clip
                ' occupies the take's true duration.
                Dim Length = AudioStep.FramesAt(Taken, After.Rate)
                Dim Start_ = Math.Max(0L, At)
                Crowded(Script, Layer, Start_, Length, "")
                ' The new moment reads the source from 0 to Length and starts at the clamped
                ' start, with an id from NextId("m").
                Dim Moment As New VideoMoment(Script.NextId("m"), Taken.Id,
                    SoundOps.Time(Script, 0), SoundOps.Time(Script, Length), SoundOps.Time(Script, Start_),
                    False, True, MomentTiming.Rate, Nothing)
                Dim Layers As New List(Of VideoLayer)(Script.Layers)
                Layers(Layer) = Layers(Layer).WithMoments(
                    Layers(Layer).Moments.Concat({Moment}).ToList)
                ' Only a layer added by this drop is renamed, taking the file name without its
                ' extension.
                If Below Then Layers(Layer) = Layers(Layer).WithName(Path.GetFileNameWithoutExtension(Made.Name))
                Return After.WithScript(Script.WithLayers(Layers))
            End Function)
    End Function

    ''' <summary>Joining two clips that run together in one file. Without a
    ''' rendered source the seam must still hold, and a join then reports
    ''' itself lost rather than fusing what is no longer one run.</summary>
    Public Shared Function Joining(LeftId As String, RightId As String, Made As AudioSource) As AudioStep
        Return New AudioStep("Join Clips",
            Function(P)
                Dim After As AudioProject = P
                Dim Raw = ""
                ' With a rendered source, that source is added, re-identified if its id clashes,
                ' and its id goes to Joined. Without one, the two clips must still form a seam in
                ' the current script, or the step throws.
                If Made IsNot Nothing Then
                    Dim Taken As AudioSource = Made
                    If P.SourceOf(Made.Id) IsNot Nothing Then
                        Taken = New AudioSource(P.NextSourceId, Made.Name,
                            Made.Frames, Made.Rate, Made.Channels)
                    End If
                    After = P.WithSources(P.Sources.Concat({Taken}))
                    Raw = Taken.Id
                Else
                    Dim Was = P.Script
                    If Not MomentVerbs.SeamBetween(Was, Was.MomentById(LeftId),
                            Was.MomentById(RightId)) _
                        Then Throw New InvalidOperationException(
                            "The two clips no longer run on from each other in one file.")
                End If
                Dim Reason = ""
                ' Joined signals failure by returning Nothing with Reason holding the message,
                ' which is rethrown so Apply reports it.
                Dim Script = MomentVerbs.Joined(After.Script,
                    LeftId, RightId, Raw, Instant.Zero, Reason)
                If Script Is Nothing Then Throw New InvalidOperationException(Reason)
                Return After.WithScript(Script)
            End Function)
    End Function

    Public Shared Function Rerendered(MomentId As String, Made As AudioSource,
                                      Summary As String) As AudioStep
        Return New AudioStep(Summary,
            Function(P)
                Dim Pair = MomentOf(P.Script, MomentId)
                If Pair.Moment Is Nothing OrElse Made Is Nothing Then Return Nothing
                Dim New_ As AudioSource = Made
                If P.SourceOf(Made.Id) IsNot Nothing Then
                    New_ = New AudioSource(P.NextSourceId, Made.Name,
                        Made.Frames, Made.Rate, Made.Channels)
                End If
                Dim After As AudioProject = P.WithSources(P.Sources.Concat({New_}))
                Dim Old = Pair.Moment
                ' The clip switches to the new source with In reset to zero and Out set to its old
                ' length. It keeps its duration and position but reads the new file from the
                ' start; a clip over 2 to 5 seconds now reads 0 to 3.
                Dim Done = Old.WithAsset(New_.Id).Changed(Instant.Zero, Old.Out - Old.In,
                    Nothing, Nothing)
                Return After.WithScript(After.Script.WithMomentReplaced(MomentId, Done))
            End Function)
    End Function

    Public Shared Function Restretched(MomentId As String, Made As AudioSource,
                                       Start As Long, Length As Long,
                                       Rendered As VideoMoment) As AudioStep
        Return New AudioStep("Stretch Clip",
            Function(P)
                Dim Pair = MomentOf(P.Script, MomentId)
                If Pair.Moment Is Nothing OrElse Made Is Nothing OrElse Length <= 0 Then Return Nothing
                ' Rendered is the clip as it was when stretching began. If its asset, in, out or
                ' start differ now, the step throws, so a render made from a different state is
                ' not applied. Passing Nothing skips this check.
                If Rendered IsNot Nothing Then
                    If Pair.Moment.Asset <> Rendered.Asset OrElse Pair.Moment.In <> Rendered.In _
                        OrElse Pair.Moment.Out <> Rendered.Out OrElse Pair.Moment.Start <> Rendered.Start _
                        Then Throw New InvalidOperationException(
                            "The clip was changed while it was being stretched; stretch it again.")
                End If
                Dim New_ As AudioSource = Made
                If P.SourceOf(Made.Id) IsNot Nothing Then
                    New_ = New AudioSource(P.NextSourceId, Made.Name,
                        Made.Frames, Made.Rate, Made.Channels)
                End If
                Dim After As AudioProject = P.WithSources(P.Sources.Concat({New_}))
                Dim Script = After.Script
                Dim Begin = Math.Max(0L, Start)
                Crowded(Script, Pair.Layer, Begin, Length, MomentId)
                Dim Old = Pair.Moment
                ' The clip's current length in frames, floored at 1 so the ratio below never
                ' divides by zero.
                Dim Been = Math.Max(1L, SoundOps.LengthOf(Script, Old))
                ' The first Changed points the clip at the new source over 0 to Length, and the
                ' second sets its start. The volume envelope is stretched by Length over Been, so
                ' a 1000-frame clip stretched to 1500 scales it by 1.5.
                Dim Done = Old.WithAsset(New_.Id).Changed(Instant.Zero,
                    SoundOps.Time(Script, Length), Nothing, Nothing).Changed(Nothing, Nothing,
                    SoundOps.Time(Script, Begin), Nothing).WithVolume(
                        Old.Volume.Stretched(Length / Been, Script.SoundRate))
                Return After.WithScript(Script.WithMomentReplaced(MomentId, Done))
            End Function)
    End Function

    ''' <summary>
    ''' Scans layers in order and returns the first moment with a matching id, together with its
    ''' layer index. A missing id gives (-1, Nothing), and callers test Moment before using Layer.
    ''' </summary>
    Private Shared Function MomentOf(Script As VideoProject, Id As String) As (Layer As Integer, Moment As VideoMoment)
        For L As Integer = 0 To Script.Layers.Count - 1
            For Each One As VideoMoment In Script.Layers(L).Moments
                If One.Id = Id Then Return (L, One)
            Next
        Next
        Return (-1, Nothing)
    End Function

    ''' <summary>
    ''' Throws when the span from Start for Length frames meets any other clip on the layer,
    ''' skipping the one whose id is Except. Ends that only touch pass: after a clip at 0 of length
    ''' 100, a start of 100 is allowed. Layer must already be valid; each caller checks it or takes
    ''' it from MomentOf.
    ''' </summary>
    Private Shared Sub Crowded(Script As VideoProject, Layer As Integer, Start As Long,
                               Length As Long, Except As String)
        For Each Other As VideoMoment In Script.Layers(Layer).Moments
            If Other.Id <> Except Then
                Dim Begin As Long = SoundOps.StartOf(Script, Other)
                If Start < Begin + SoundOps.LengthOf(Script, Other) AndAlso Start + Length > Begin Then
                    Throw New InvalidOperationException("It would lie over another clip on that layer.")
                End If
            End If
        Next
    End Sub

    ''' <summary>Splits the clip of a layer at one point.</summary>
    Public Shared Function Splitting(Layer As Integer, At As Long) As AudioStep
        Return New AudioStep("Split",
            Function(P)
                If Layer < 0 OrElse Layer >= P.Layers.Count Then Return Nothing
                Dim Script = SoundOps.Cut(P.Script, Layer, Math.Max(0L, At))
                ' Cut hands back the same script instance when there is nothing to split at that
                ' point, and that no-op is turned into a lost edit.
                If ReferenceEquals(Script, P.Script) Then Return Nothing
                Return P.WithScript(Script)
            End Function)
    End Function

    ''' <summary>Adding a layer.</summary>
    Public Shared Function AddingLayer() As AudioStep
        Return New AudioStep("New Layer", Function(P) P.WithNewLayer)
    End Function

    ''' <summary>Deleting a layer. What it held goes with it — a layer is
    ''' nothing but its clips.</summary>
    Public Shared Function RemovingLayer(Layer As Integer) As AudioStep
        Return New AudioStep("Delete Layer",
            Function(P)
                ' A project always keeps at least one layer; deleting the only one is refused.
                If P.Layers.Count <= 1 Then Return Nothing
                Return P.WithoutLayer(Layer)
            End Function)
    End Function

    ''' <summary>Moving a layer one place up or down the hierarchy.</summary>
    Public Shared Function MovingLayer(Layer As Integer, Up As Boolean) As AudioStep
        Return New AudioStep(If(Up, "Move Layer Up", "Move Layer Down"),
            Function(P)
                Dim After = P.WithLayerMoved(Layer, Up)
                ' A move that changes nothing comes back as the same instance, such as moving the
                ' first layer up, and is turned into Nothing so it is reported as lost.
                Return If(ReferenceEquals(After, P), Nothing, After)
            End Function)
    End Function

    ''' <summary>
    ''' Moving a layer to the top or bottom of the hierarchy -- in
    ''' one action.
    ''' </summary>
    Public Shared Function MovingLayerToEnd(Layer As Integer, Top As Boolean) As AudioStep
        Return New AudioStep(If(Top, "Move Layer to Top", "Move Layer to Bottom"),
            Function(P)
                Dim After = P
                ' Moves the layer one place at a time, following its index. With four layers,
                ' moving index 1 to the bottom goes 1 to 2, then 2 to 3, and stops at 3. A layer
                ' already at that end leaves P untouched, which gives Nothing.
                Dim Step_ = Layer
                Dim Last = P.Layers.Count - 1
                While If(Top, Step_ > 0, Step_ < Last)
                    After = After.WithLayerMoved(Step_, Top)
                    Step_ += If(Top, -1, 1)
                End While
                Return If(ReferenceEquals(After, P), Nothing, After)
            End Function)
    End Function

    ''' <summary>Changes one layer's own settings, such as its name, its
    ''' exclusion or its mix.</summary>
    Public Shared Function ChangingLayer(Layer As Integer, Summary As String,
                                         Change As Func(Of AudioLayer, AudioLayer)) As AudioStep
        Return New AudioStep(Summary,
            Function(P)
                ' An out-of-range layer gives Nothing; otherwise Change receives the current layer
                ' and its result replaces it.
                If Layer < 0 OrElse Layer >= P.Layers.Count Then Return Nothing
                Return P.WithLayer(Layer, Change(P.Layers(Layer)))
            End Function)
    End Function

    ''' <summary>Renames a layer.</summary>
    Public Shared Function Naming(Layer As Integer, NewName As String) As AudioStep
        Return ChangingLayer(Layer, "Rename Layer",
            Function(L) L.Named(NewName))
    End Function

    ''' <summary>Excludes a layer or takes its exclusion away.</summary>
    Public Shared Function Excluding(Layer As Integer, Excluded As Boolean) As AudioStep
        ' Changing the exclusion keeps the layer's included flag as it was.
        Return ChangingLayer(Layer, If(Excluded, "Exclude Layer", "Do Not Exclude Layer"),
            Function(L) L.WithExclusion(Excluded, L.Included))
    End Function

    Public Shared Function Including(Layer As Integer, Included As Boolean) As AudioStep
        ' Including a layer also clears its exclusion, while taking inclusion away leaves any
        ' exclusion in place. For example, an excluded layer set to included ends with Excluded
        ' False.
        Return ChangingLayer(Layer, If(Included, "Include Layer", "Do Not Include Layer"),
            Function(L) L.WithExclusion(L.Excluded AndAlso Not Included, Included))
    End Function

    Public Shared Function Mixing(Layer As Integer, Volume As Double, Pan As Double) As AudioStep
        ' Volume and pan are set together under the single caption "Layer Volume".
        Return ChangingLayer(Layer, "Layer Volume",
            Function(L) L.Mixed(Volume, Pan))
    End Function

    ''' <summary>A take's length in frames at the project rate, which is
    ''' how long the audio occupies on the soundtrack.</summary>
    Public Shared Function FramesAt(One As AudioSource, Rate As Integer) As Long
        ' At the same rate the frame count is returned exactly. Otherwise it is scaled by the rate
        ' ratio and rounded by CLng; 1000 frames at 48000 into 44100 gives 918.75, which rounds to
        ' 919.
        If One.Rate = Rate Then Return One.Frames
        Return CLng(One.Frames * (Rate / One.Rate))
    End Function

End Class
