''' <summary>A set of footage was put into the bin at once, and then down in a row.</summary>
Partial Public NotInheritable Class DropStep : Inherits VideoStep

    ''' <summary>The new files, and the timing to give them.</summary>
    Public ReadOnly Property NewAssets As IReadOnlyList(Of VideoAsset)
    Public ReadOnly Property Placed As IReadOnlyList(Of PlacedMoment)
    Private ReadOnly Said_ As String

    Public Sub New(NewAssets As IEnumerable(Of VideoAsset), Placed As IEnumerable(Of PlacedMoment), Said As String)
        Me.NewAssets = NewAssets.ToList
        Me.Placed = Placed.ToList
        Me.Said_ = Said

    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return Said_
        End Get
    End Property

    'The way the frame and rate are kept is these edits, so they can be undone and redone.
    Public Property SetsFrame As Boolean
    Public Property FromWidth As Integer
    Public Property FromHeight As Integer
    Public Property FromFrameSetBy As String = ""
    Public Property ToWidth As Integer
    Public Property ToHeight As Integer
    Public Property SetsRate As Boolean
    Public Property FromRate As Instant
    Public Property FromRateSetBy As String = ""
    Public Property ToRate As Instant

    ''' <summary>If we can do this. These edits check to see if the file list has been changed by some other way, because the rules would be different then.</summary>
    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' Every check returns before Made, so a lost step never hands back a half-built
        ' project.
        Dim After As VideoProject = Before

        'Frame and rate.
        If SetsFrame Then
            ' Both the size and who set it must still be as recorded. If another edit changed
            ' either, the step is lost rather than overwriting that edit.
            If Before.Width <> FromWidth OrElse Before.Height <> FromHeight OrElse Before.FrameSetBy <> FromFrameSetBy Then Return EditResult(Of VideoProject).Lost(
                "The size was expected to be " & FromWidth.ToString(Globalization.CultureInfo.InvariantCulture) & " x " & FromHeight.ToString(Globalization.CultureInfo.InvariantCulture) & ", and it is " & Before.Width.ToString(Globalization.CultureInfo.InvariantCulture) & " x " & Before.Height.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
            After = After.WithFrame(ToWidth, ToHeight, "FirstClip")
        End If
        If SetsRate Then
            If Before.Rate <> FromRate OrElse Before.RateSetBy <> FromRateSetBy Then Return EditResult(Of VideoProject).Lost(
                "The frame rate was expected to be " & FrameRates.Named(FromRate) & ", and it is " & FrameRates.Named(Before.Rate) & ".")
            After = After.WithRate(ToRate, "FirstClip")
        End If

        'The assets have to all be new.
        Dim Assets As New List(Of VideoAsset)(After.Assets)
        For Each Asset In NewAssets
            If After.AssetById(Asset.Id) IsNot Nothing Then Return EditResult(Of VideoProject).Lost("The file " & Asset.Name & " was expected to be new to the video, and its place in the list (" & Asset.Id & ") is taken.")
            Assets.Add(Asset)
        Next
        After = After.WithAssets(Assets)

        'This goes down on a layer each, all new.
        Dim Layers As New List(Of VideoLayer)(After.Layers)
        Dim Touched As New List(Of Integer)
        For Each Placement In Placed
            Dim At As Integer = Layers.FindIndex(Function(Layer) Layer.Id = Placement.LayerId)
            If At < 0 Then Return EditResult(Of VideoProject).Lost("The footage was to be put on layer " & Placement.LayerId & ", and there is no such layer.")
            ' This checks the project and also the layers being built, so two placements in
            ' this step with the same moment Id are caught too.
            If After.MomentById(Placement.Moment.Id) IsNot Nothing OrElse Layers.Any(Function(Layer) Layer.Moments.Any(Function(M) M.Id = Placement.Moment.Id)) Then Return EditResult(Of VideoProject).Lost("A moment called " & Placement.Moment.Id & " was to be put down, and there is one already.")
            ' This looks at After, which already holds this step's new files.
            If After.AssetById(Placement.Moment.Asset) Is Nothing Then Return EditResult(Of VideoProject).Lost("The footage " & Placement.Moment.Asset & " is not among the video's files.")
            Layers(At) = Layers(At).WithMoments(Layers(At).Moments.Concat({Placement.Moment}))
            ' Each layer index is kept only once, even when several moments go on the same
            ' layer.
            If Not Touched.Contains(At) Then Touched.Add(At)
        Next
        After = After.WithLayers(Layers)

        ' Only the layers this step changed are checked for clashes. An empty string means
        ' there is none.
        Dim Glitch As String = MomentVerbs.Clash(After, Touched)
        If Glitch <> "" Then Return EditResult(Of VideoProject).Lost(Glitch)

        Return EditResult(Of VideoProject).Made(After)
    End Function

End Class
