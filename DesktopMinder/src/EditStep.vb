''' <summary>
''' <para>A step made of taking moments to a start in another layer,
''' or in the same one. What is taken keeps its in and its out.
''' Only its layer and its start are changed.
''' </para>
''' </summary>
Public NotInheritable Class MoveStep
    Inherits MomentStep

    Public ReadOnly Property Moves As IReadOnlyList(Of MoveMark)
    Public Sub New(Moves As IEnumerable(Of MoveMark))
        Me.Moves = Moves.ToList()
    End Sub
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Moved " & MomentStep.Names(Moves.Select(Function(One) One.From).ToList())
        End Get
    End Property

    ''' <summary>
    ''' Apply first checks every From mark against Before, then takes each moving moment out of
    ''' whatever layer holds it and adds it back to its target layer with a new start. Only the
    ''' layers touched by a move are rebuilt, and only those are checked for clashes. Any failed
    ''' check returns Lost with the reason.
    ''' </summary>
    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim WhyNo = WhyNotAll(Before, Moves.Select(Function(One) One.From))
        If WhyNo <> "" Then Return EditResult(Of VideoProject).Lost(WhyNo)
        ' The ids of the moments that are moving.
        Dim VacatingIds As New HashSet(Of String)(Moves.Select(Function(One) One.From.Id))
        ' The remaining moments of each layer, of which more may come.
        Dim Remaining = New List(Of List(Of VideoMoment))
        For Each Layer In Before.Layers
            ' Moving moments are removed by id from every layer, not only from their own layer. A
            ' moment moving within its layer is therefore taken out once and added back once, not
            ' held twice.
            Remaining.Add(Layer.Moments.Where(Function(One) Not VacatingIds.Contains(One.Id)).ToList())
        Next
        ' The layers that gain or give a moment.
        Dim Touched As New HashSet(Of Integer)
        For Each Moving In Moves
            ' Indexes are found in Before's layer order, which is also the order of Remaining and
            ' of the Layers list built below, so one index serves all three.
            Dim OldLayerIndex = Before.Layers.ToList().FindIndex(Function(One) One.Id = Moving.From.LayerId)
            Dim NewLayerIndex = Before.Layers.ToList().FindIndex(Function(One) One.Id = Moving.ToLayerId)
            ' The checks run move by move inside the loop, so the first bad move ends the whole
            ' step, and what was built for earlier moves is dropped.
            If NewLayerIndex < 0 Then Return EditResult(Of VideoProject).Lost(Moving.From.Called & " was to go to layer " & Moving.ToLayerId & ", and there is no such layer.")
            If Moving.ToStart < Instant.Zero Then Return EditResult(Of VideoProject).Lost(Moving.From.Called & " would start before the beginning of the video.")
            ' The moment is read again from Before by id rather than taken from the mark, and only
            ' the start is given to Changed.
            Remaining(NewLayerIndex).Add(Before.MomentById(Moving.From.Id).Changed(Nothing, Nothing, Moving.ToStart, Nothing))
            ' Both ends are marked so the old layer is rebuilt without the moment and the new one
            ' with it. A move from layer 0 to layer 2 marks {0, 2}, and layer 1 is kept as the
            ' same object.
            Touched.Add(OldLayerIndex)
            Touched.Add(NewLayerIndex)
        Next
        Dim Layers As New List(Of VideoLayer)
        For I = 0 To Before.Layers.Count - 1
            ' Moments added in the loop sit at the end of their list, so touched layers are sorted
            ' by Start before they are set.
            Layers.Add(If(Not Touched.Contains(I), Before.Layers(I), Before.Layers(I).WithMoments(Remaining(I).OrderBy(Function(One) One.Start).ToList())))
        Next
        Dim After = Before.WithLayers(Layers)
        ' Only touched layers are given to Clash; every other layer is the same object it was in
        ' Before.
        Dim Clashing = MomentVerbs.Clash(After, Touched)
        Return If(Clashing <> "", EditResult(Of VideoProject).Lost(Clashing), EditResult(Of VideoProject).Made(After))
    End Function

End Class
''' <summary>
''' The same step sets a moment's in, out and start at once, whether it shortens or restores.
''' Shortened and AtEnd only change the wording of Summary.
''' </summary>
Public NotInheritable Class TrimStep
    Inherits MomentStep

    Public ReadOnly Property Mark As MomentMark
    Public ReadOnly Property AtEnd As Boolean
    Public ReadOnly Property ToIn As Instant
    Public ReadOnly Property ToOut As Instant
    Public ReadOnly Property ToStart As Instant
    ' For the erase list to name it.
    Public ReadOnly Property Shortened As Boolean

    Public Sub New(Mark As MomentMark, AtEnd As Boolean, ToIn As Instant, ToOut As Instant, ToStart As Instant, Shortened As Boolean)
        Me.Mark = Mark
        Me.AtEnd = AtEnd
        Me.ToIn = ToIn
        Me.ToOut = ToOut
        Me.ToStart = ToStart
        Me.Shortened = Shortened
    End Sub
    Public Overrides ReadOnly Property Summary As String
        Get
            Return If(Shortened, "Shortened the ", "Restored the ") & If(AtEnd, "end", "start") & " of " & Mark.Called
        End Get
    End Property
    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim WhyNo As String = Mark.WhyNot(Before)
        If WhyNo <> "" Then Return EditResult(Of VideoProject).Lost(WhyNo)
        ' An out at or before the in leaves no span. With ToIn at 5s and ToOut at 5s, the step is
        ' refused before the project is touched.
        If ToOut <= ToIn Then Return EditResult(Of VideoProject).Lost(Mark.Called & " would be left with nothing in it.")
        Dim Changed = Before.MomentById(Mark.Id) _
            .Changed(ToIn, ToOut, ToStart, Nothing)
        Dim After = Before.WithMomentReplaced(Mark.Id, {Changed})
        ' Every layer is checked, not only the moment's own, as a new start or a longer span can
        ' place it over others.
        WhyNo = MomentVerbs.Clash(After, Enumerable.Range(0, After.Layers.Count))
        Return If(WhyNo <> "", EditResult(Of VideoProject).Lost(WhyNo), EditResult(Of VideoProject).Made(After))
    End Function
End Class
''' <summary>
''' The step splits a moment holding both picture and sound into two moments in its place: the
''' original id and a copy under SoundId, each given one lane. SoundId comes from whoever made the
''' step.
''' </summary>
Public NotInheritable Class UnlinkStep
    Inherits MomentStep

    Public ReadOnly Property Mark As MomentMark
    Public ReadOnly Property SoundId As String

    Public Sub New(Mark As MomentMark, SoundId As String)
        Me.Mark = Mark
        Me.SoundId = SoundId
    End Sub
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Unlinked " & Mark.Called
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim WhyNo = Mark.WhyNot(Before)
        If WhyNo <> "" Then Return EditResult(Of VideoProject).Lost(WhyNo)
        Dim Moment = Before.MomentById(Mark.Id)
        ' A moment missing either lane has nothing to split, so it is refused.
        If Not Moment.Picture OrElse Not Moment.Sound Then Return EditResult(Of VideoProject).Lost(Mark.Called & " was expected to have its picture and its sound together, and it does not.")
        ' A moment already found under SoundId means the id is taken, and the copy would share it.
        If Before.MomentById(SoundId) IsNot Nothing Then Return EditResult(Of VideoProject).Lost("There is already a moment " & SoundId & ".")
        ' The two moments replace Mark.Id in this order: the original first, then the copy.
        Return EditResult(Of VideoProject).Made(Before.WithMomentReplaced(Mark.Id,
            {Moment.Laned(True, False),
             Moment.Copied(SoundId).Laned(False, True)}))
    End Function
End Class
''' <summary>
''' The step joins a picture moment and a sound moment into one. Whether the two may be joined is
''' decided by MomentVerbs.WhyNotLink, and the joining itself is done by Linked.
''' </summary>
Public NotInheritable Class LinkStep
    Inherits MomentStep

    Public ReadOnly Property Picture As MomentMark
    Public ReadOnly Property Sound As MomentMark
    Public Sub New(Picture As MomentMark, Sound As MomentMark)
        Me.Picture = Picture
        Me.Sound = Sound
    End Sub
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Linked " & Picture.Called & "'s picture and sound"
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim WhyNo = WhyNotAll(Before, {Picture, Sound})
        If WhyNo <> "" Then Return EditResult(Of VideoProject).Lost(WhyNo)
        WhyNo = MomentVerbs.WhyNotLink(Before, Picture.Id, Sound.Id)
        Return If(WhyNo <> "", EditResult(Of VideoProject).Lost(WhyNo), EditResult(Of VideoProject).Made(Linked(Before, Picture.Id, Sound.Id)))
    End Function

    ''' <summary>
    ''' Linked removes the sound moment by replacing it with an empty list, then replaces the
    ''' picture moment with itself laned for both. It makes no checks of its own; Apply calls it
    ''' only after WhyNotLink gives an empty reason.
    ''' </summary>
    Friend Shared Function Linked(Before As VideoProject, PictureId As String, SoundId As String) As VideoProject
        Dim PictureNow = Before.MomentById(PictureId)
        Return Before.WithMomentReplaced(SoundId, {}).WithMomentReplaced(PictureId,
            {PictureNow.Laned(True, True)})
    End Function
End Class
''' <summary>
''' The layers to another place. The moments keep themselves.
''' </summary>
Public NotInheritable Class LayersMovedStep
    Inherits MomentStep

    ''' <summary>
    ''' FromOrder is the order of layer ids the step expects to find, and ToOrder is the order it
    ''' leaves.
    ''' </summary>
    Public ReadOnly Property FromOrder As IReadOnlyList(Of String)
    Public ReadOnly Property ToOrder As IReadOnlyList(Of String)

    Public Sub New(FromOrder As IEnumerable(Of String), ToOrder As IEnumerable(Of String), Said As String)
        Me.FromOrder = FromOrder.ToList()
        Me.ToOrder = ToOrder.ToList()
        Said_ = Said
    End Sub
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Moved " & Said_
        End Get
    End Property
    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' The whole sequence of ids is compared, so any layer added, removed or reordered since
        ' the step was made refuses it.
        If Not Before.Layers.Select(Function(One) One.Id).SequenceEqual(FromOrder) Then
            Return EditResult(Of VideoProject).Lost("The layers were expected to be in the order " & String.Join(", ", FromOrder) & ", and they are in the order " & String.Join(", ", Before.Layers.Select(Function(One) One.Id)) & ".")
        End If
        ' Each id in ToOrder is looked up among Before's own layers, so the layer objects and
        ' their moments are kept, and only their sequence changes.
        Return EditResult(Of VideoProject).Made(Before.WithLayers(ToOrder.Select(Function(Id) Before.Layers.First(Function(One) One.Id = Id))))
    End Function
    ''' <summary>
    ''' Set once at construction and used only by Summary, after "Moved ".
    ''' </summary>
    Private ReadOnly Said_ As String
End Class

''' <summary>
''' The timing of moments changed. The display timing only,
''' and so for the marked moments at once.
''' </summary>
Public NotInheritable Class TimingStep
    Inherits MomentStep

    Public ReadOnly Property Marks As IReadOnlyList(Of MomentMark)
    ''' <summary>What each was before, to undo to.</summary>
    Public ReadOnly Property Froms As IReadOnlyList(Of MomentTiming)
    Public ReadOnly Property To_ As MomentTiming

    Public Sub New(Marks As IEnumerable(Of MomentMark), Froms As IEnumerable(Of MomentTiming), To_ As MomentTiming)
        Me.Marks = Marks.ToList()
        Me.Froms = Froms.ToList()
        Me.To_ = To_
    End Sub
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Timing of " & MomentStep.Names(Marks) & " set to " & FrameRates.TimingName(To_).ToLowerInvariant()
        End Get
    End Property
    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim WhyNo = WhyNotAll(Before, Marks)
        If WhyNo <> "" Then Return EditResult(Of VideoProject).Lost(WhyNo)
        Dim MarksIdSet As New HashSet(Of String)(Marks.Select(Function(One) One.Id))
        For I = 0 To Marks.Count - 1
            ' A moment whose timing no longer matches its Froms entry, for example one changed by
            ' another step since, refuses the whole step.
            If Before.MomentById(Marks(I).Id).Timing <> Froms(I) Then
                Return EditResult(Of VideoProject).Lost("The timing of " & Marks(I).Called & " was expected to be " & FrameRates.TimingName(Froms(I)).ToLowerInvariant() & ".")
            End If
        Next
        ' A layer holding none of the marked moments is returned as the same object. In other
        ' layers only the marked moments are changed, and the rest are kept as they were.
        Dim After = Before.WithLayers(Before.Layers.Select(Function(Layer)
                                                               ' None of the marked moments are in this layer. This layer
                                                               ' need not be changed. It is given as it is.
                                                               If Layer.Moments.All(Function(One) Not MarksIdSet.Contains(One.Id)) Then Return Layer
                                                               Return Layer.WithMoments(Layer.Moments.Select(Function(One) If(Not MarksIdSet.Contains(One.Id), One, One.Changed(Nothing, Nothing, Nothing, To_))))
                                                           End Function))
        ' All layers are checked for clashes, as the marked moments may lie in any of them.
        Dim Clashing = MomentVerbs.Clash(After, Enumerable.Range(0, After.Layers.Count))
        Return If(Clashing <> "", EditResult(Of VideoProject).Lost(Clashing), EditResult(Of VideoProject).Made(After))
    End Function
End Class

''' <summary>
''' A step to take, or why none can be taken.
''' </summary>
Public NotInheritable Class VerbPlan
    ''' <summary>
    ''' Ok rests on Doing alone. Of_ always stores an empty Why, and No always stores a non-empty
    ''' one.
    ''' </summary>
    Public ReadOnly Property Doing As VideoStep
    Public ReadOnly Property Why As String
    ''' <summary>
    ''' The constructor is private, so plans are made only through Of_ and No.
    ''' </summary>
    Private Sub New(Doing As VideoStep, Why As String)
        Me.Doing = Doing
        Me.Why = If(String.IsNullOrEmpty(Why), "", Why)
    End Sub
    Public ReadOnly Property Ok As Boolean
        Get
            Return Doing IsNot Nothing
        End Get
    End Property
    Public Shared Function Of_(Doing As VideoStep) As VerbPlan
        Return New VerbPlan(Doing, "")
    End Function
    Public Shared Function No(Why As String) As VerbPlan
        ' An empty or Nothing reason is replaced by a default, so a refused plan always says why.
        Return New VerbPlan(Nothing, If(String.IsNullOrEmpty(Why), "That cannot be done.", Why))
    End Function
End Class

''' <summary>
''' Two moments to be joined, or why they cannot be.
''' </summary>
Public NotInheritable Class JoinPlan
    Public ReadOnly Property Left As VideoMoment
    Public ReadOnly Property Right As VideoMoment
    Public ReadOnly Property Depth As Integer
    Public ReadOnly Property Continuous As Boolean
    ''' <summary>
    ''' Ok rests on Why alone, not on Left or Right being set.
    ''' </summary>
    Public ReadOnly Property Why As String

    Friend Sub New(Left As VideoMoment, Right As VideoMoment, Depth As Integer, Continuous As Boolean, Why As String)
        Me.Left = Left
        Me.Right = Right
        Me.Depth = Depth
        Me.Continuous = Continuous
        ' Nothing becomes an empty string here, so Ok treats a Nothing reason and an empty one
        ' alike.
        Me.Why = If(Why, "")
    End Sub
    Public ReadOnly Property Ok As Boolean
        Get
            Return Why = ""
        End Get
    End Property
    Friend Shared Function No(Why As String) As JoinPlan
        ' A refused plan carries no moments, a Depth of -1 and Continuous False. An empty reason
        ' is replaced by a default so that Ok is False.
        Return New JoinPlan(Nothing, Nothing, -1, False, If(String.IsNullOrEmpty(Why), "They cannot be joined.", Why))
    End Function
End Class
