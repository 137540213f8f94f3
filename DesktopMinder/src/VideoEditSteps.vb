''' <summary>The frame rate changed.</summary>
Public NotInheritable Class RateStep
    Inherits VideoStep

    ''' <summary>
    ''' The step records the rate it expects to find as well as the new one, so Apply can refuse to
    ''' run on a project whose rate has changed since the step was made.
    ''' </summary>
    Public Sub New(From As Instant, To_ As Instant)
        Me.From = From
        Me.To_ = To_
    End Sub

    Public ReadOnly Property From As Instant
    Public ReadOnly Property To_ As Instant

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Frame rate set to " & FrameRates.Named(Me.To_)
        End Get
    End Property

    ''' <summary>
    ''' Apply checks the current rate against From and refuses a rate of zero or less. It then sets
    ''' the new rate and moves every moment's start on every layer to the nearest frame of that
    ''' rate. Finally it refuses the result if any lane now has overlapping moments. Each refusal
    ''' returns Lost with a sentence for the user instead of a project.
    ''' </summary>
    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        If Before.Rate <> Me.From Then Return EditResult(Of VideoProject).Lost("The frame rate was expected to be " & FrameRates.Named(Me.From) & ", and it is " & FrameRates.Named(Before.Rate) & ".")
        ' Nearest divides by the rate, so a zero rate cannot reach it; negative rates are refused
        ' here too.
        If Me.To_ <= Instant.Zero Then Return EditResult(Of VideoProject).Lost("There is no such frame rate.")
        Dim After = Before.WithRate(Me.To_, "You")
        Dim Layers As New List(Of VideoLayer)
        For Each LayerOne In Before.Layers
            Dim Moments As New List(Of VideoMoment)
            For Each MomentOne In LayerOne.Moments
                ' Only the start is moved; moments keep their order within the layer, and sorting
                ' happens only in Clashing.
                Moments.Add(MomentOne.Changed(Nothing, Nothing, Nearest(MomentOne.Start, Me.To_), Nothing))
            Next
            Layers.Add(LayerOne.WithMoments(Moments))
        Next
        After = After.WithLayers(Layers)
        ' The overlap check runs on the moved project, since rounding a start down can pull a
        ' moment back across the end of the one before it.
        Dim Clashing As String = RateStep.Clashing(After)
        If Clashing <> "" Then Return EditResult(Of VideoProject).Lost(Clashing)
        Return EditResult(Of VideoProject).Made(After)
    End Function

    ''' <summary>
    '''     The start of a moment, moved to the nearest frame at the
    '''     new frame rate.
    ''' </summary>
    Private Shared Function Nearest(Start As Instant, Rate As Instant) As Instant
        ' Start times rate is the start counted in frames. For example, a start of 1/3 s at rate
        ' 25 gives 25/3, or 8 1/3 frames. The floor is 8, and the remainder 1/3 is not above 1/2,
        ' so frame 8 is kept and 8/25 s is returned.
        Dim Frame = Start * Rate
        Dim Floor = Frame.Floor()
        ' Only a remainder strictly above one half rounds up, so an exact half rounds down: 2.5
        ' frames becomes frame 2.
        Dim Whole = If(Frame - New Instant(Floor, 1) > New Instant(1, 2), Floor + 1, Floor)
        Return New Instant(Whole, 1) / Rate
    End Function

    ''' <summary>
    '''     Which picture or sound lane of a layer would have two
    '''     overlapping moments, or "" when none would.
    ''' </summary>
    Friend Shared Function Clashing(Project As VideoProject) As String
        ' Each layer is checked twice, once for moments with picture and once for moments with
        ' sound, so a moment with both is in both lanes. After sorting by start, each moment is
        ' compared only with the one just before it. An earlier moment that reaches past a later
        ' start also reaches past every start between them, so any overlap shows up between
        ' neighbours. A moment ending exactly where the next starts is allowed. The first clash
        ' found is returned, with the layer named by its position.
        For Index = 0 To Project.Layers.Count - 1
            For Each Picture In {True, False}
                Dim Moments = (From One In Project.Layers(Index).Moments Where If(Picture, One.Picture, One.Sound) Order By One.Start).ToList()
                For Later = 1 To Moments.Count - 1
                    If Planner.EndOf(Moments(Later - 1), Planner.StretchOf(Project, Moments(Later - 1))) > Moments(Later).Start Then Return "At that frame rate two moments on the " & VideoNouns.LayerName(Index, Project.Layers.Count) & " layer's " & If(Picture, "picture", "sound") & " lane would overlap."
                Next
            Next
        Next
        Return ""
    End Function

End Class

''' <summary>One of the other frame rates changed.</summary>
Public NotInheritable Class OtherRatesStep
    Inherits VideoStep

    Public Sub New(From As MomentTiming, To_ As MomentTiming)
        Me.From = From
        Me.To_ = To_
    End Sub

    Public ReadOnly Property From As MomentTiming
    Public ReadOnly Property To_ As MomentTiming

    Public Overrides ReadOnly Property Summary As String
        Get
            ' The timing name is lower-cased to fit inside the sentence.
            Return "Other frame rates set to " & FrameRates.TimingName(Me.To_).ToLowerInvariant()
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' Only the stored setting is compared and replaced; unlike RateStep, no moment is moved
        ' and nothing is checked for overlap.
        If Before.OtherRates <> Me.From Then Return EditResult(Of VideoProject).Lost("Other frame rates were expected to be " & FrameRates.TimingName(Me.From).ToLowerInvariant() & ".")
        Return EditResult(Of VideoProject).Made(Before.WithOtherRates(Me.To_))
    End Function

End Class

''' <summary>The background changed.</summary>
Public NotInheritable Class BackgroundStep
    Inherits VideoStep

    Public Sub New(From As Color, To_ As Color)
        Me.From = From
        Me.To_ = To_
    End Sub

    ''' <summary>
    ''' Each channel is written as two upper-case hex digits, so (255, 128, 0) gives "#FF8000".
    ''' Alpha is left out.
    ''' </summary>
    Private Shared Function Hex(Shade As Color) As String
        Return "#" & Shade.R.ToString("X2") & Shade.G.ToString("X2") & Shade.B.ToString("X2")
    End Function

    Public ReadOnly Property From As Color
    Public ReadOnly Property To_ As Color

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Background set to " & Hex(Me.To_)
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' Comparing through Hex ignores alpha, so colours that differ only in transparency count
        ' as the expected one.
        If Hex(Before.Background) <> Hex(Me.From) Then Return EditResult(Of VideoProject).Lost("The background was expected to be " & Hex(Me.From) & ", and it is " & Hex(Before.Background) & ".")
        ' The stored background is fully opaque: alpha 255 with the RGB of To_.
        Return EditResult(Of VideoProject).Made(Before.WithBackground(Color.FromArgb(255, Me.To_.R, Me.To_.G, Me.To_.B)))
    End Function

End Class

''' <summary>
'''     The number of layers changed. Only empty layers are taken
'''     away, so nothing on a layer is lost by making the layer
'''     stack smaller.
''' </summary>
Public NotInheritable Class LayerCountStep
    Inherits VideoStep

    Public Sub New(From As Integer, To_ As Integer)
        Me.From = From
        Me.To_ = To_
    End Sub

    Public ReadOnly Property From As Integer
    Public ReadOnly Property To_ As Integer

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Layers set to " & Me.To_.ToString(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' From is checked against the live count, so a step made for a different number of layers
        ' is refused.
        If Before.Layers.Count <> Me.From Then Return EditResult(Of VideoProject).Lost("The video was expected to have " & Me.From.ToString(Globalization.CultureInfo.InvariantCulture) & " layers, and it has " & Before.Layers.Count.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
        If Me.To_ < 1 Then Return EditResult(Of VideoProject).Lost("A video has at least one layer.")
        ' An unchanged count counts as a made edit that returns the project as it was.
        If Me.To_ = Me.From Then Return EditResult(Of VideoProject).Made(Before)
        Dim Layers As New List(Of VideoLayer)(Before.Layers)
        ' New layers go at the end of the list, which LayerName calls the bottom. After is rebuilt
        ' after each Add so that each NextId call is made on a project that already holds the
        ' layers added before it.
        If Me.To_ > Me.From Then
            Dim After = Before
            For Number = Me.From + 1 To Me.To_
                Dim Made = New VideoLayer(After.NextId("l"), Nothing, Nothing)
                Layers.Add(Made)
                After = After.WithLayers(Layers)
            Next
            Return EditResult(Of VideoProject).Made(After)
        End If
        ' Removal walks from the last layer toward the first and takes away only empty layers
        ' until Gone reaches zero. For example, going from 5 to 3 layers when indexes 3 and 4 hold
        ' moments and 0 to 2 are empty removes indexes 2 and 1. The layers with moments keep their
        ' order.
        Dim Gone = Me.From - Me.To_
        For Index = Layers.Count - 1 To 0 Step -1
            If Gone <= 0 Then Exit For
            If Layers(Index).Moments.Count = 0 Then
                Layers.RemoveAt(Index)
                Gone -= 1
            End If
        Next
        ' Layers is a copy, so refusing here leaves Before untouched. The message counts the empty
        ' layers in Before.
        If Gone > 0 Then
            Dim Empty = (From One In Before.Layers Where One.Moments.Count = 0).Count()
            Return EditResult(Of VideoProject).Lost("Only " & Empty.ToString(Globalization.CultureInfo.InvariantCulture) & " of the " & Me.From.ToString(Globalization.CultureInfo.InvariantCulture) & " layers " & If(Empty = 1, "is", "are") & " empty, and a layer with moments on it is not taken away.")
        End If
        Return EditResult(Of VideoProject).Made(Before.WithLayers(Layers))
    End Function

End Class

''' <summary>
'''     One layer's volume, pan, including or excluding. It carries
'''     one layer, not the others.
''' </summary>
Public Structure LayerMix

    Public Sub New(Volume As Double, Pan As Double, Excluded As Boolean, Included As Boolean)
        Me.Volume = Volume
        Me.Pan = Pan
        Me.Excluded = Excluded
        ' Included is not stored as passed; it goes through FenreVel.LayerRule.IncludedWith
        ' together with Excluded, so the stored value can differ from the argument.
        Me.Included = FenreVel.LayerRule.IncludedWith(Excluded, Included)
    End Sub

    Public Shared Function Of_(Layer As VideoLayer) As LayerMix
        Return New LayerMix(Layer.Volume, Layer.Pan, Layer.Excluded, Layer.Included)
    End Function

    Public Function SameAs(Other As LayerMix) As Boolean
        ' The doubles are compared exactly, with no tolerance. MixStep uses this to tell whether a
        ' layer's mix still matches what the step expects.
        Return Me.Volume = Other.Volume AndAlso Me.Pan = Other.Pan AndAlso Me.Excluded = Other.Excluded AndAlso Me.Included = Other.Included
    End Function

    Public Overrides Function ToString() As String
        Return Percent(Me.Volume) & ", " & PanWords(Me.Pan) & If(Me.Excluded, ", excluded", "") & If(Me.Included, ", included", "")
    End Function

    Friend Shared Function Percent(Value As Double) As String
        ' CInt rounds to the nearest whole number, and halves go to the even one. For example,
        ' 1.234 gives "123%".
        Return CInt(Value * 100).ToString(Globalization.CultureInfo.InvariantCulture) & "%"
    End Function

    Friend Shared Function PanWords(Value As Double) As String
        ' Any pan whose size is under 0.005 would print as 0%, so it reads as the middle.
        ' Otherwise the size and side are given, so -0.25 gives "25% left".
        If Math.Abs(Value) < 0.005 Then Return "the middle"
        Return Percent(Math.Abs(Value)) & If(Value < 0, " left", " right")
    End Function

    Public ReadOnly Volume As Double
    Public ReadOnly Pan As Double
    Public ReadOnly Excluded As Boolean
    Public ReadOnly Included As Boolean

End Structure

''' <summary>
'''     Volume, pan, excluded and included on one or more layers.
''' </summary>
Public NotInheritable Class MixStep
    Inherits VideoStep

    Public Sub New(Changes As IEnumerable(Of Change))
        ' A null sequence becomes an empty list, and ToList copies the rest, so later changes to
        ' the caller's sequence do not reach the step.
        Me.Changes = If(Changes, Array.Empty(Of Change)()).ToList()
    End Sub

    ''' <summary>
    '''     One layer's two mixes, by which layer to change. It
    '''     carries one layer, not the others.
    ''' </summary>
    Public NotInheritable Class Change
        Public Sub New(LayerId As String, Called As String, From As LayerMix, To_ As LayerMix)
            Me.LayerId = LayerId
            Me.Called = Called
            Me.From = From
            Me.To_ = To_
        End Sub

        Public ReadOnly Property LayerId As String
        Public ReadOnly Property Called As String
        Public ReadOnly Property From As LayerMix
        Public ReadOnly Property To_ As LayerMix
    End Class

    Public ReadOnly Property Changes As IReadOnlyList(Of Change)

    Public Overrides ReadOnly Property Summary As String
        Get
            ' Only the first change is described, and only one of its properties. They are tried
            ' in the order included, excluded, pan, volume, so when only volume differs, or
            ' nothing does, the volume is reported.
            If Me.Changes.Count = 0 Then Return "Mix unchanged"
            Dim One = Me.Changes(0)
            Dim Name As String = "Layer " & One.Called
            If One.From.Included <> One.To_.Included Then Return Name & If(One.To_.Included, " included", " not included")
            If One.From.Excluded <> One.To_.Excluded Then Return Name & If(One.To_.Excluded, " excluded", " not excluded")
            If One.From.Pan <> One.To_.Pan Then Return Name & " pan set to " & LayerMix.PanWords(One.To_.Pan)
            Return Name & " volume set to " & LayerMix.Percent(One.To_.Volume)
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' Changes are applied to a copy of the layer list. Layers are found by Id, not by
        ' position. The first missing layer or mismatched mix refuses the whole step, and no
        ' partly changed project is returned. A second change for the same layer is checked
        ' against the mix the first one set.
        Dim Layers As New List(Of VideoLayer)(Before.Layers)
        For Each Change In Me.Changes
            Dim Index = Layers.FindIndex(Function(L) L.Id = Change.LayerId)
            If Index < 0 Then Return EditResult(Of VideoProject).Lost("There is no layer " & Change.Called & " any more.")
            If Not LayerMix.Of_(Layers(Index)).SameAs(Change.From) Then Return EditResult(Of VideoProject).Lost("Layer " & Change.Called & "'s sound was expected to be " & Change.From.ToString() & ", and it is " & LayerMix.Of_(Layers(Index)).ToString() & ".")
            ' Volume and pan are set first, then excluded and included, each giving a new layer
            ' that replaces the one in the copy.
            Layers(Index) = Layers(Index).WithMix(Change.To_.Volume, Change.To_.Pan).WithExclusion(Change.To_.Excluded, Change.To_.Included)
        Next
        Return EditResult(Of VideoProject).Made(Before.WithLayers(Layers))
    End Function

End Class
