''' <summary>
''' Editing operations on a sound Layer, worked out in samples (SoundRate per second).
''' Every edit returns a new Script.  Trims go through the same MomentVerbs a mouse
''' edit uses.
''' </summary>
Public NotInheritable Class SoundOps

    ''' <summary>
    ''' Holds only shared functions, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    '--- Time, samples ---------------------------------------------------

    Public Shared Function Time(Script As VideoProject, Samples As Long) As Instant

        ' Samples counted at SoundRate per second; at a SoundRate of 48000, 24000 samples is half
        ' a second.
        Return New Instant(Samples, Script.SoundRate)

    End Function

    Public Shared Function Samples(Script As VideoProject, At As Instant) As Long

        ' Rounded to a whole sample, so a time between two samples lands on the nearer one.
        Return (At * New Instant(Script.SoundRate, 1)).Rounded

    End Function

    Public Shared Function StartOf(Script As VideoProject, Moment As VideoMoment) As Long

        Return Samples(Script, Moment.Start)

    End Function

    Public Shared Function LengthOf(Script As VideoProject, Moment As VideoMoment) As Long

        ' The length is the footage span Out - In, taken as the time the sound covers on the
        ' timeline.
        Return Samples(Script, Moment.Out - Moment.In)

    End Function

    Public Shared Function EndOf(Script As VideoProject, Moment As VideoMoment) As Long

        ' The end is exclusive: the first sample after the sound.
        Return StartOf(Script, Moment) + LengthOf(Script, Moment)

    End Function

    Public Shared Function LayerLength(Script As VideoProject, Layer As Integer) As Long

        ' A layer index out of range counts as an empty layer of length 0.
        If Layer < 0 OrElse Layer >= Script.Layers.Count Then Return 0

        Dim Most As Long = 0

        For Each Moment In Script.Layers(Layer).Moments

            Most = Math.Max(Most, EndOf(Script, Moment))

        Next

        Return Most

    End Function

    Public Shared Function Length(Script As VideoProject) As Long

        Dim Most As Long = 0

        For Index = 0 To Script.Layers.Count - 1

            Most = Math.Max(Most, LayerLength(Script, Index))

        Next

        Return Most

    End Function

    ''' <summary>
    ''' The samples between From_ and To_, taken in either order, clipped to zero and
    ''' to the length of the layer.
    ''' </summary>
    Public Shared Function Within(Script As VideoProject, From_ As Long, To_ As Long,
        Optional Layer As Integer = 0) As (From As Long, [To] As Long)

        ' Example: From_ 400 and To_ 500 on a layer 300 samples long give (400, 400), an empty
        ' stretch, because Later is raised to Earlier.
        Dim Earlier = Math.Max(0L, Math.Min(From_, To_))
        Dim Later = Math.Min(LayerLength(Script, Layer), Math.Max(From_, To_))

        Return (Earlier, If(Later < Earlier, Earlier, Later))

    End Function

    '--- The footage a sound plays from: the whole asset, Zero to its Length.

    Public Shared Function Footage(Asset As VideoAsset) As SourceSpan

        Return New SourceSpan(Instant.Zero, Asset.Length)

    End Function

    '--- Layers are immutable: a new Script with the one Layer replaced.

    Private Shared Function Replaced(Script As VideoProject, Layer As Integer, Row As VideoLayer) As VideoProject

        ' Works on a copy, so the Script passed in keeps its own layer list.
        Dim Rows As New List(Of VideoLayer)(Script.Layers)
        Rows(Layer) = Row

        Return Script.WithLayers(Rows)

    End Function

    ''' <summary>
    ''' Cut the sound at sample Place into two sounds over the same asset, the second
    ''' with a fresh Id.  Nothing changes when Place is not inside a sound.
    ''' </summary>
    Public Shared Function Cut(Script As VideoProject, Layer As Integer, Place As Long) As VideoProject

        ' Cut ignores a bad layer, so CutAround needs no check of its own.
        If Layer < 0 OrElse Layer >= Script.Layers.Count Then Return Script

        For Each Moment In Script.Layers(Layer).Moments

            Dim Start_ = StartOf(Script, Moment)

            ' Strict on both sides: a cut on a sound's edge does nothing and never leaves a
            ' zero-length piece.
            If Place > Start_ AndAlso Place < EndOf(Script, Moment) Then

                ' Place is timeline samples; At is the matching point in the footage, counted on
                ' from In.
                Dim At = Moment.In + Time(Script, Place - Start_)

                Dim Earlier = Moment.Changed(Nothing, At, Nothing, Nothing)
                ' The second piece needs its own Id, since WithMomentReplaced finds the sound to
                ' split by Id.
                Dim Later = Moment.Copied(Script.NextId("m")).Changed(At, Nothing, Time(Script, Place), Nothing)

                ' Only the first sound holding Place is cut.
                Return Script.WithMomentReplaced(Moment.Id, New VideoMoment() {Earlier, Later})

            End If

        Next

        Return Script

    End Function

    Private Shared Function CutAround(Script As VideoProject, Layer As Integer,
        From_ As Long, To_ As Long) As VideoProject

        ' The second cut works on the pieces of the first, so a stretch inside one sound ends up
        ' as three sounds.
        Return Cut(Cut(Script, Layer, From_), Layer, To_)

    End Function

    ''' <summary>
    ''' Merge each sound into the one before it when both play the same asset without a
    ''' seam, with the same settings and the same constant volume.
    ''' </summary>
    Public Shared Function Joined(Script As VideoProject, Layer As Integer) As VideoProject

        If Layer < 0 OrElse Layer >= Script.Layers.Count Then Return Script

        Dim Row = Script.Layers(Layer)
        Dim Joined_ As New List(Of VideoMoment)

        ' Sorted by Start, so "the one before" is the timeline neighbour and the result is in
        ' start order.
        For Each Moment In Row.Moments.OrderBy(Function(M) M.Start)

            If Joined_.Count > 0 Then

                Dim Growing = Joined_(Joined_.Count - 1)

                ' Seamless means the footage carries on (Out = In) and the timeline carries on
                ' (end = next start).
                Dim WouldJoin = Growing.Asset = Moment.Asset AndAlso
                    Growing.Out = Moment.In AndAlso
                    Growing.Start + (Growing.Out - Growing.In) = Moment.Start AndAlso
                    Growing.Picture = Moment.Picture AndAlso Growing.Sound = Moment.Sound AndAlso
                    Growing.Timing = Moment.Timing

                Dim Volume_ As Double, Ending As Double

                ' Only constant volumes merge; the tolerance absorbs Double rounding between two
                ' levels meant to be equal.
                Dim SameVolume = Growing.Volume.IsConstant(Volume_) AndAlso
                    Moment.Volume.IsConstant(Ending) AndAlso
                    Math.Abs(Volume_ - Ending) < 0.0000001

                If WouldJoin AndAlso SameVolume Then

                    ' Only Out grows, so the merged sound keeps the first sound's Id, Start, In
                    ' and volume.
                    Joined_(Joined_.Count - 1) = Growing.Changed(Nothing, Moment.Out, Nothing, Nothing)

                    Continue For

                End If

            End If

            Joined_.Add(Moment)

        Next

        Return Replaced(Script, Layer, Row.WithMoments(Joined_))

    End Function

    ''' <summary>
    ''' Delete the named stretch: sounds inside it are dropped, sounds crossing an end
    ''' are cut there, and the sounds after it move back by the stretch's length.
    ''' </summary>
    Public Shared Function Delete(Script As VideoProject, From_ As Long, To_ As Long, Optional Layer As Integer = 0) As VideoProject

        Dim Range = Within(Script, From_, To_, Layer)

        ' Also covers a bad layer: Within then returns an empty stretch, so Replaced never sees an
        ' out-of-range index.
        If Range.To <= Range.From Then Return Script

        Dim Cut_ = CutAround(Script, Layer, Range.From, Range.To)
        Dim Length_ = Time(Script, Range.To - Range.From)

        Dim Kept As New List(Of VideoMoment)

        For Each Moment In Cut_.Layers(Layer).Moments

            Dim Start_ = StartOf(Cut_, Moment)

            ' After CutAround each sound lies wholly before, inside or after the stretch; only the
            ' inside ones fail this test.
            If Start_ < Range.From OrElse EndOf(Cut_, Moment) > Range.To Then

                ' Example: deleting samples 1000 to 3000 moves a sound starting at 5000 back to
                ' 3000.
                Kept.Add(If(Start_ >= Range.To,
                    Moment.Changed(Nothing, Nothing, Moment.Start - Length_, Nothing), Moment))

            End If

        Next

        ' Joined merges any pieces left seamless again by the cuts.
        Return Joined(Replaced(Cut_, Layer, Cut_.Layers(Layer).WithMoments(Kept)), Layer)

    End Function

    ''' <summary>
    ''' Empty the named stretch WITHOUT moving what follows: cut the ends, drop every
    ''' sound inside, leave the rest where it stood.
    ''' </summary>
    Public Shared Function Silence(Script As VideoProject, From_ As Long, To_ As Long, Optional Layer As Integer = 0) As VideoProject

        Dim Range = Within(Script, From_, To_, Layer)

        If Range.To <= Range.From Then Return Script

        Dim Cut_ = CutAround(Script, Layer, Range.From, Range.To)

        Dim Kept As New List(Of VideoMoment)

        For Each Moment In Cut_.Layers(Layer).Moments

            If StartOf(Cut_, Moment) < Range.From OrElse EndOf(Cut_, Moment) > Range.To Then

                Kept.Add(Moment)

            End If

        Next

        Return Joined(Replaced(Cut_, Layer, Cut_.Layers(Layer).WithMoments(Kept)), Layer)

    End Function

    ''' <summary>
    ''' The sounds inside the stretch as clips in order, with a silent clip for each gap
    ''' before and between them, and for the gap after the last one.  The Script is not
    ''' changed.
    ''' </summary>
    Public Shared Function Copy(Script As VideoProject, From_ As Long, To_ As Long,
        Optional Layer As Integer = 0) As List(Of AudioClip)

        Dim Range = Within(Script, From_, To_, Layer)

        Dim Clips As New List(Of AudioClip)

        ' An empty stretch copies as an empty list.
        If Range.To <= Range.From Then Return Clips

        Dim Cut_ = CutAround(Script, Layer, Range.From, Range.To)
        Dim At = Range.From

        ' Sorted so each gap is measured from the end of the sound before.
        For Each Moment In Cut_.Layers(Layer).Moments.OrderBy(Function(M) M.Start)

            Dim Start_ = StartOf(Cut_, Moment)

            If Start_ < Range.From OrElse EndOf(Cut_, Moment) > Range.To Then Continue For

            ' A silent clip fills the gap from At up to this sound, including a gap at the start
            ' of the stretch.
            If Start_ > At Then Clips.Add(New AudioClip("", 0, Start_ - At, 1.0, 1.0))

            Clips.Add(AudioClip.OfMoment(Cut_, Moment, -1))

            At = EndOf(Cut_, Moment)

        Next

        ' A stretch holding no sound gives an empty list, not one long silence, so pasting it
        ' changes nothing.
        If At < Range.To AndAlso Clips.Count > 0 Then Clips.Add(New AudioClip("", 0, Range.To - At, 1.0, 1.0))

        Return Clips

    End Function

    ''' <summary>
    ''' Put the Fragment's clips down at sample At, moving the later sounds on by the
    ''' Fragment's length.  Silent clips only leave space.  An empty Fragment changes
    ''' nothing.
    ''' </summary>
    Public Shared Function Insert(Script As VideoProject, At As Long,
        Fragment As IEnumerable(Of AudioClip), Optional Layer As Integer = 0) As VideoProject

        If Layer < 0 OrElse Layer >= Script.Layers.Count Then Return Script

        ' A Fragment of Nothing is treated as empty.
        Dim Arriving = If(Fragment, Array.Empty(Of AudioClip))

        ' Clips of zero or negative length would neither play nor leave space.
        Dim Clips = Arriving.Where(Function(C) C.Length > 0).ToList

        If Clips.Count = 0 Then Return Script

        ' Silent clips count too; 100 samples of silence and a 400-sample clip push later sounds
        ' on by 500.
        Dim Width As Long = 0

        For Each Clip_ In Clips

            Width += Clip_.Length

        Next

        ' A negative place pastes at the very start.
        Dim Place = Math.Max(0L, At)

        Dim Result = Script

        ' At or past the layer's end nothing needs to move; the clips go down at Place, leaving a
        ' gap after the last sound.
        If Place < LayerLength(Script, Layer) Then

            ' Splits a sound crossing Place so its later half moves with the rest.
            Result = Cut(Result, Layer, Place)

            Dim Push = Time(Script, Width)

            Dim Vacant As New List(Of VideoMoment)

            For Each Moment In Result.Layers(Layer).Moments

                ' >= takes in the piece the cut just made, which starts exactly at Place.
                Vacant.Add(If(StartOf(Result, Moment) >= Place,
                    Moment.Changed(Nothing, Nothing, Moment.Start + Push, Nothing), Moment))

            Next

            Result = Replaced(Result, Layer, Result.Layers(Layer).WithMoments(Vacant))

        End If

        ' Seam walks across the Fragment, one clip length at a time.
        Dim Seam = Place

        For Each Clip_ In Clips

            If Clip_.IsSilence Then

                Seam += Clip_.Length

                Continue For

            End If

            ' Re-read every time, because Result is replaced after each clip.
            Dim Row = Result.Layers(Layer)

            ' NextId is asked of Result so each pasted sound gets an Id unused by those added
            ' before it.
            Dim New_ = New VideoMoment(Result.NextId("m"), Clip_.SourceId,
                Time(Script, Clip_.Start), Time(Script, Clip_.Start + Clip_.Length),
                Time(Script, Seam), False, True, MomentTiming.Rate, Nothing).WithVolume(Clip_.AsCurve(Script.SoundRate))

            Result = Replaced(Result, Layer, Row.WithMoments(Row.Moments.Concat(New VideoMoment() {New_})))

            Seam += Clip_.Length

        Next

        ' Sounds were appended out of order; Joined sorts them by Start and merges seamless
        ' neighbours.
        Return Joined(Result, Layer)

    End Function

    '--- Volume ----------------------------------------------------------

    ''' <summary>
    ''' Scale the volume of every sound inside the named stretch by Factor.  A negative
    ''' Factor changes nothing.
    ''' </summary>
    Public Shared Function Amplify(Script As VideoProject, From_ As Long, To_ As Long,
        Factor As Double, Optional Layer As Integer = 0) As VideoProject

        Dim Range = Within(Script, From_, To_, Layer)

        ' A Factor of zero is allowed and leaves the stretch silent.
        If Range.To <= Range.From OrElse Factor < 0 Then Return Script

        Dim Cut_ = CutAround(Script, Layer, Range.From, Range.To)

        Dim Adjusted As New List(Of VideoMoment)

        For Each Moment In Cut_.Layers(Layer).Moments

            Dim Inside = StartOf(Cut_, Moment) >= Range.From AndAlso EndOf(Cut_, Moment) <= Range.To

            Adjusted.Add(If(Inside, Moment.WithVolume(Moment.Volume.Scaled(Factor)), Moment))

        Next

        ' Amplifying by 1 leaves the volumes equal, so Joined merges the cut pieces again.
        Return Joined(Replaced(Cut_, Layer, Cut_.Layers(Layer).WithMoments(Adjusted)), Layer)

    End Function

    ''' <summary>
    ''' Fade the named stretch in or out.  Each sound inside gets the part of one ramp
    ''' that runs across the whole stretch, from silence to full level or back.  Sounds
    ''' crossing an end of the stretch are cut there first.
    ''' </summary>
    Public Shared Function Fade(Script As VideoProject, From_ As Long, To_ As Long,
        FadeIn As Boolean, Optional Layer As Integer = 0) As VideoProject

        Dim Range = Within(Script, From_, To_, Layer)

        ' Span below is the stretch length minus one; fewer than two samples would divide by zero.
        If Range.To - Range.From < 2 Then Return Script

        Dim Cut_ = CutAround(Script, Layer, Range.From, Range.To)
        ' The ramp runs from the stretch's first sample (0) to its last (1).
        Dim Span = CDbl(Range.To - Range.From - 1)

        Dim Adjusted As New List(Of VideoMoment)

        For Each Moment In Cut_.Layers(Layer).Moments

            Dim Start_ = StartOf(Cut_, Moment)
            Dim Length_ = LengthOf(Cut_, Moment)

            ' After the cuts these are the sounds outside the stretch; they keep their volume.
            If Start_ < Range.From OrElse Start_ + Length_ > Range.To Then

                Adjusted.Add(Moment)

            Else

                ' Example: stretch 0 to 101 gives Span 100; a sound from 50 of length 51 runs from
                ' 0.5 to (50 + 51 - 1) / 100 = 1.0.
                Dim After = CDbl(Start_ - Range.From) / Span
                Dim Before = CDbl(Start_ - Range.From + Length_ - 1) / Span

                ' The ramp spans first to last sample, Length_ - 1 samples; at least 1 so a
                ' one-sample sound still gets a ramp of some length.
                Dim Inner = Time(Script, Math.Max(1L, Length_ - 1))

                ' A fade out mirrors the positions, so the stretch goes from full level to
                ' silence.
                Adjusted.Add(Moment.WithVolume(Moment.Volume.Ramped(Inner,
                    If(FadeIn, After, 1 - After), If(FadeIn, Before, 1 - Before))))

            End If

        Next

        Return Joined(Replaced(Cut_, Layer, Cut_.Layers(Layer).WithMoments(Adjusted)), Layer)

    End Function

    ''' <summary>
    ''' The sound on the Layer that ends (AtEnd) or starts at sample Edge, or Nothing
    ''' when no sound has an edge there.
    ''' </summary>
    Private Shared Function EdgeOf(Script As VideoProject, Layer As Integer, AtEnd As Boolean, Edge As Long) As VideoMoment

        If Layer < 0 OrElse Layer >= Script.Layers.Count Then Return Nothing

        For Each Moment In Script.Layers(Layer).Moments

            ' End is exclusive, so AtEnd matches the sample just after the sound; the first match
            ' wins.
            If (If(AtEnd, EndOf(Script, Moment), StartOf(Script, Moment))) = Edge Then Return Moment

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' The range the chosen edge of the chosen sound may be trimmed within, as the
    ''' MomentVerbs give it.  False, with Least and Most at Edge, when there is no sound
    ''' there to trim.
    ''' </summary>
    Public Shared Function TrimRange(Script As VideoProject, Layer As Integer, AtEnd As Boolean, Edge As Long,
        ByRef Least As Long, ByRef Most As Long) As Boolean

        ' Set first, so a False result leaves both at Edge.
        Least = Edge
        Most = Edge

        Dim Moment = EdgeOf(Script, Layer, AtEnd, Edge)

        If Moment Is Nothing Then Return False

        ' Footage lets a trim reach over the whole asset.
        Return MomentVerbs.TrimRange(Script, Moment.Id, AtEnd, AddressOf Footage, Least, Most)

    End Function

    ''' <summary>
    ''' Move the chosen edge of the chosen sound to NewEdge through the MomentVerbs.
    ''' Returns Nothing and fills in Why when there is no sound there or the edit cannot
    ''' be made.
    ''' </summary>
    Public Shared Function Trimmed(Script As VideoProject, Layer As Integer, AtEnd As Boolean, Edge As Long,
        NewEdge As Long, ByRef Why As String) As VideoProject

        ' Cleared first, so a successful trim leaves Why empty.
        Why = ""

        Dim Moment = EdgeOf(Script, Layer, AtEnd, Edge)

        If Moment Is Nothing Then
            Why = "There is no sound with an edge there."
            Return Nothing
        End If

        Dim Plan = MomentVerbs.Trimmed(Script, Moment.Id, AtEnd, NewEdge, AddressOf Footage)

        If Plan.Doing Is Nothing Then
            Why = Plan.Why
            Return Nothing
        End If

        ' A plan can still fail when applied, so its result is checked too.
        Dim Mended = Plan.Doing.Apply(Script)

        If Not Mended.Succeeded Then
            Why = Mended.Why
            Return Nothing
        End If

        Return Mended.Value

    End Function

End Class
