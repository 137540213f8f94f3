Option Explicit On
Option Strict On

''' <summary>A run of marks is taken out of the layers they are in.</summary>
Public NotInheritable Class DeleteStep
    Inherits MomentStep

    ''' <summary>The marks taken away.</summary>
    Public ReadOnly Property Marks As IReadOnlyList(Of MomentMark)

    Public Sub New(Marks As IEnumerable(Of MomentMark))
        ' ToList copies the sequence now, so later changes to the caller's sequence do not change
        ' this step.
        Me.Marks = Marks.ToList()
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Deleted " & Names(Marks)
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim Why = WhyNotAll(Before, Marks)
        If Why <> "" Then Return EditResult(Of VideoProject).Lost(Why)

        ' A layer with none of these ids is passed through as the same object. With no marks,
        ' every layer is left as it is.
        Dim Taken = Marks.Select(Function(One) One.Id).ToHashSet()
        Return EditResult(Of VideoProject).Made(Before.WithLayers(
            Before.Layers.Select(Function(Layer) If(Layer.Moments.Any(Function(One) Taken.Contains(One.Id)),
            Layer.WithMoments(Layer.Moments.Where(Function(One) Not Taken.Contains(One.Id))), Layer))))
    End Function

End Class

''' <summary>The marks in one layer are moved earlier by a shift, closing up the gap before them.</summary>
Public NotInheritable Class CloseUpStep
    Inherits MomentStep

    Private ReadOnly LayerId_ As String
    Private ReadOnly Said_ As String

    ''' <summary>The marks to go nearer.</summary>
    Public ReadOnly Property Marks As IReadOnlyList(Of MomentMark)

    ''' <summary>How far they are moved back.</summary>
    Public ReadOnly Property Shift As Instant

    Public Sub New(LayerId As String, Marks As IEnumerable(Of MomentMark), Shift As Instant, Said As String)
        Me.LayerId_ = LayerId
        ' Copied for the same reason as in DeleteStep.
        Me.Marks = Marks.ToList()
        Me.Shift = Shift
        Me.Said_ = Said
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            ' Said_ is shown as given. It is not worked out from Shift.
            Return "Closed up a gap of " & Me.Said_
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim Why = WhyNotAll(Before, Marks)
        If Why <> "" Then Return EditResult(Of VideoProject).Lost(Why)

        ' Keyed by id, so a mark given twice is moved once.
        Dim Now As New Dictionary(Of String, MomentMark)
        For Each Mark In Marks
            Now(Mark.Id) = Mark
            ' Only a start that would fall below zero is refused. For example, a start of 2 s with
            ' a shift of 3 s would give -1 s and fails before anything is changed.
            If Mark.Start - Shift < Instant.Zero Then
                Return EditResult(Of VideoProject).Lost(Mark.Called & " would start before the beginning of the video.")
            End If
        Next

        ' Only moments on the layer named LayerId_ are moved. Each one's start drops by Shift,
        ' while its In and Out stay the same.
        Dim Made = Before.WithLayers(Before.Layers.Select(Function(Layer) If(Layer.Id <> Me.LayerId_, Layer,
            Layer.WithMoments(Layer.Moments.Select(Function(One) If(Not Now.ContainsKey(One.Id), One,
            One.Changed(Nothing, Nothing, New Instant?(One.Start - Me.Shift), Nothing)))))))
        ' Clashes are checked on every layer of the changed project, not only on LayerId_'s layer.
        Dim Clash = MomentVerbs.Clash(Made, Enumerable.Range(0, Made.Layers.Count))
        If Clash <> "" Then Return EditResult(Of VideoProject).Lost(Clash)
        Return EditResult(Of VideoProject).Made(Made)
    End Function

End Class

''' <summary>Two moments that run on from each other become one: the left one is stretched to the right one's end, and the right one is taken away.</summary>
Public NotInheritable Class JoinStep
    Inherits MomentStep

    ''' <summary>The moment to be before.</summary>
    Public ReadOnly Property Left As MomentMark

    ''' <summary>The moment to be after that.</summary>
    Public ReadOnly Property Right As MomentMark

    Public Sub New(Left As MomentMark, Right As MomentMark)
        Me.Left = Left
        Me.Right = Right
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Joined " & Me.Left.Called & " and " & Me.Right.Called
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim Why = WhyNotAll(Before, {Me.Left, Me.Right})
        If Why <> "" Then Return EditResult(Of VideoProject).Lost(Why)

        ' The seam is tested on the moments as they are in this project, not on the copies held in
        ' the marks.
        Dim LeftNow = Before.MomentById(Me.Left.Id)
        Dim RightNow = Before.MomentById(Me.Right.Id)
        If Not MomentVerbs.SeamBetween(Before, LeftNow, RightNow) Then
            Return EditResult(Of VideoProject).Lost(Me.Left.Called & " and " & Me.Right.Called & " were expected to run on from each other, and they do not.")
        End If
        ' Left keeps its In and start, and its Out becomes Right's Out. For example, Left Out 4 s
        ' and Right Out 9 s give Left Out 9 s.
        Return EditResult(Of VideoProject).Made(Before.WithMomentReplaced(Me.Right.Id).WithMomentReplaced(Me.Left.Id,
            LeftNow.Changed(Nothing, New Instant?(RightNow.Out), Nothing, Nothing)))
    End Function

End Class

''' <summary>Two moments are joined into one, which may play from a new file made for the join.</summary>
Public NotInheritable Class JoinedStep
    Inherits MomentStep

    ''' <summary>The moment to be before.</summary>
    Public ReadOnly Property Left As MomentMark

    ''' <summary>The moment to be after that.</summary>
    Public ReadOnly Property Right As MomentMark

    ''' <summary>The file the joined moment plays from; Nothing when the two already run on from each other.</summary>
    Public ReadOnly Property NewAsset As VideoAsset

    ''' <summary>Where in that file the joined moment starts to play.</summary>
    Public ReadOnly Property NewIn As Instant

    Public Sub New(Left As MomentMark, Right As MomentMark, NewAsset As VideoAsset, NewIn As Instant)
        Me.Left = Left
        Me.Right = Right
        Me.NewAsset = NewAsset
        Me.NewIn = NewIn
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Joined " & Me.Left.Called & " and " & Me.Right.Called
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim Why = WhyNotAll(Before, {Me.Left, Me.Right})
        If Why <> "" Then Return EditResult(Of VideoProject).Lost(Why)

        Dim Grown = Before
        If Me.NewAsset IsNot Nothing Then
            ' A new file must not reuse an id the project already lists.
            If Before.AssetById(Me.NewAsset.Id) IsNot Nothing Then
                Return EditResult(Of VideoProject).Lost("The joined file was to be listed as " & Me.NewAsset.Id & ", and that place is taken.")
            End If
            ' The file is added before Joined is called, so Joined works on a project that already
            ' lists it.
            Grown = Before.WithAssets(Before.Assets.Concat({Me.NewAsset}))
        Else
            ' without a new file, the two must already run on from each other.
            If Not MomentVerbs.SeamBetween(Before, Before.MomentById(Me.Left.Id), Before.MomentById(Me.Right.Id)) Then
                Return EditResult(Of VideoProject).Lost(Me.Left.Called & " and " & Me.Right.Called & " were expected to run on from each other, and they do not.")
            End If
        End If

        ' An empty id is passed when there is no new file. If Joined returns Nothing, the step
        ' fails with whatever Why holds at that point.
        Dim Made = MomentVerbs.Joined(Grown, Me.Left.Id, Me.Right.Id, If(Me.NewAsset?.Id, ""), Me.NewIn, Why)
        If Made Is Nothing Then Return EditResult(Of VideoProject).Lost(Why)
        Return EditResult(Of VideoProject).Made(Made)
    End Function

End Class

''' <summary>A moment is made to play from a new file, keeping its length and its place in the video.</summary>
Public NotInheritable Class RerenderedStep
    Inherits MomentStep

    Private ReadOnly Words As String

    ''' <summary>The mark that was made again.</summary>
    Public ReadOnly Property Mark As MomentMark

    ''' <summary>The file it is now made from.</summary>
    Public ReadOnly Property NewAsset As VideoAsset

    ''' <summary>Where in the new file the moment starts to play.</summary>
    Public ReadOnly Property NewIn As Instant

    Public Sub New(Mark As MomentMark, NewAsset As VideoAsset, NewIn As Instant, Summary As String)
        Me.Mark = Mark
        Me.NewAsset = NewAsset
        Me.NewIn = NewIn
        Me.Words = Summary
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            ' The summary is the text given to the constructor.
            Return Me.Words
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim Why = WhyNotAll(Before, {Me.Mark})
        If Why <> "" Then Return EditResult(Of VideoProject).Lost(Why)
        If Me.NewAsset Is Nothing Then Return EditResult(Of VideoProject).Lost("There is no file for " & Me.Mark.Called & " to play.")

        If Before.AssetById(Me.NewAsset.Id) IsNot Nothing Then
            Return EditResult(Of VideoProject).Lost("The new file was to be listed as " & Me.NewAsset.Id & ", and that place is taken.")
        End If

        Dim Was = Before.MomentById(Me.Mark.Id)
        ' The length Out - In is kept, and the start is not changed. For example, In 10 s and Out
        ' 14 s with NewIn 2 s become In 2 s and Out 6 s.
        Dim Now = Was.WithAsset(Me.NewAsset.Id).Changed(New Instant?(Me.NewIn), New Instant?(Me.NewIn + (Was.Out - Was.In)), Nothing, Nothing)
        ' The new file is added only to the returned project.
        Return EditResult(Of VideoProject).Made(Before.WithAssets(Before.Assets.Concat({Me.NewAsset})) _
            .WithMomentReplaced(Me.Mark.Id, Now))
    End Function

End Class

''' <summary>A moment is made to play from a new file at a new start and length; its timing is set to Rate and its volume is stretched to match.</summary>
Public NotInheritable Class StretchedStep
    Inherits MomentStep

    ''' <summary>The moment that was stretched.</summary>
    Public ReadOnly Property Mark As MomentMark

    ''' <summary>The file it now plays from.</summary>
    Public ReadOnly Property NewAsset As VideoAsset

    ''' <summary>Where in that file the moment starts to play.</summary>
    Public ReadOnly Property NewIn As Instant

    ''' <summary>Where the moment now starts in the video.</summary>
    Public ReadOnly Property NewStart As Instant

    ''' <summary>How long the moment plays from the new file.</summary>
    Public ReadOnly Property NewLength As Instant

    Public Sub New(Mark As MomentMark, NewAsset As VideoAsset, NewIn As Instant, NewStart As Instant, NewLength As Instant)
        Me.Mark = Mark
        Me.NewAsset = NewAsset
        Me.NewIn = NewIn
        Me.NewStart = NewStart
        Me.NewLength = NewLength
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Stretched " & Me.Mark.Called
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim Why = WhyNotAll(Before, {Me.Mark})
        If Why <> "" Then Return EditResult(Of VideoProject).Lost(Why)
        ' A zero or negative length is refused with the same words as a missing file.
        If Me.NewAsset Is Nothing OrElse Me.NewLength <= Instant.Zero Then
            Return EditResult(Of VideoProject).Lost("There is no file for " & Me.Mark.Called & " to play.")
        End If
        If Before.AssetById(Me.NewAsset.Id) IsNot Nothing Then
            Return EditResult(Of VideoProject).Lost("The new file was to be listed as " & Me.NewAsset.Id & ", and that place is taken.")
        End If

        Dim Was = Before.MomentById(Me.Mark.Id)
        ' The moment's old length on the timeline, from its start to the end the Planner works out
        ' with its current stretch.
        Dim [Long] = Planner.EndOf(Was, Planner.StretchOf(Before, Was)) - Was.Start
        ' The ratio of new length to old length. For example, an old 4 s and a new 6 s give 1.5. A
        ' zero or negative old length uses 1.0, so there is no division by zero.
        Dim Quicker As Double = If([Long].Seconds > 0.0, Me.NewLength.Seconds / [Long].Seconds, 1.0)
        ' The first Changed sets In, Out and Rate timing, and the second sets the new start. The
        ' volume is stretched by the same ratio, with a sound rate of at least 1.
        Dim Now = Was.WithAsset(Me.NewAsset.Id).Changed(New Instant?(Me.NewIn), New Instant?(Me.NewIn + Me.NewLength), Nothing, New MomentTiming?(MomentTiming.Rate)).
            Changed(Nothing, Nothing, New Instant?(Me.NewStart), Nothing).WithVolume(Was.Volume.Stretched(Quicker, Math.Max(1, Before.SoundRate)))

        Dim Grown = Before.WithAssets(Before.Assets.Concat({Me.NewAsset})).WithMomentReplaced(Me.Mark.Id, Now)
        Dim At As Integer
        ' The moment's layer index is looked up in the changed project, so the clash check runs on
        ' the layer it now sits in.
        MomentVerbs.Locate(Grown, Me.Mark.Id, At)
        ' Only that one layer is checked for clashes.
        Dim Clash = MomentVerbs.Clash(Grown, {At})
        If Clash <> "" Then Return EditResult(Of VideoProject).Lost(Clash)
        Return EditResult(Of VideoProject).Made(Grown)
    End Function

End Class

''' <summary>A copy of a moment, put into a layer at a given start.</summary>
Public NotInheritable Class CopyStep
    Inherits MomentStep

    ''' <summary>The mark that is copied.</summary>
    Public ReadOnly Property Mark As MomentMark

    ''' <summary>The identity the new moment takes.</summary>
    Public ReadOnly Property NewId As String

    ''' <summary>The layer the new one is put on.</summary>
    Public ReadOnly Property ToLayerId As String

    ''' <summary>Where in the video the new moment starts.</summary>
    Public ReadOnly Property ToStart As Instant

    ''' <summary>A copy of <paramref name="Mark"/>, put on <paramref name="ToLayerId"/> so it starts at <paramref name="ToStart"/>, with <paramref name="NewId"/> as its identity.</summary>
    Public Sub New(Mark As MomentMark, NewId As String, ToLayerId As String, ToStart As Instant)
        Me.Mark = Mark
        Me.NewId = NewId
        Me.ToLayerId = ToLayerId
        Me.ToStart = ToStart
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Copied " & Me.Mark.Called
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' Only the copied mark is checked here. The new id and the target layer are checked
        ' separately below.
        Dim Why = Me.Mark.WhyNot(Before)
        If Why <> "" Then Return EditResult(Of VideoProject).Lost(Why)
        ' NewId must be unused anywhere in the project, not just on the target layer.
        If Before.MomentById(Me.NewId) IsNot Nothing Then
            Return EditResult(Of VideoProject).Lost("There is already a moment " & Me.NewId & ".")
        End If
        If Me.ToStart < Instant.Zero Then
            Return EditResult(Of VideoProject).Lost(Me.Mark.Called & " would start before the beginning of the video.")
        End If

        Dim To_ = Enumerable.ToList(Before.Layers).FindIndex(Function(One) One.Id = Me.ToLayerId)
        If To_ < 0 Then Return EditResult(Of VideoProject).Lost(Me.Mark.Called & " was to be copied to layer " & Me.ToLayerId & ", and there is no such layer.")

        ' The copy is taken from the moment as it is in this project, and only its start is
        ' changed.
        Dim Copy = Before.MomentById(Me.Mark.Id).Copied(Me.NewId).Changed(Nothing, Nothing, New Instant?(Me.ToStart), Nothing)
        Dim Layers = New List(Of VideoLayer)(Before.Layers)
        ' The layer is kept in start order. OrderBy is stable, so a copy with the same start as an
        ' existing moment goes after it.
        Layers(To_) = Layers(To_).WithMoments(
            Enumerable.OrderBy(Enumerable.Concat(Layers(To_).Moments, {Copy}), Function(One) One.Start).ToList())
        Dim Made = Before.WithLayers(Layers)
        ' Only the target layer is checked for clashes.
        Dim Clash = MomentVerbs.Clash(Made, {To_})
        If Clash <> "" Then Return EditResult(Of VideoProject).Lost(Clash)
        Return EditResult(Of VideoProject).Made(Made)
    End Function

End Class

''' <summary>A mark to be moved, and to where.</summary>
Public NotInheritable Class MoveMark
    ''' <summary>The mark.</summary>
    Public ReadOnly Property From As MomentMark

    ''' <summary>The layer it is to be put on.</summary>
    Public ReadOnly Property ToLayerId As String

    ''' <summary>Where it is to start in the video.</summary>
    Public ReadOnly Property ToStart As Instant

    Public Sub New(From As MomentMark, ToLayerId As String, ToStart As Instant)
        Me.From = From
        Me.ToLayerId = ToLayerId
        Me.ToStart = ToStart
    End Sub
End Class
