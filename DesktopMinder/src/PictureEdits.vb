Partial Public NotInheritable Class PictureEdits
    Inherits Edits(Of PictureLayers)

    '  The picture a window is showing — always the flat composite of the
    '  layers.  Built once per set of layers, so drawing it every repaint
    '  costs nothing.  When the layers change, the old one is kept until the
    '  next change, so whatever the window is still showing is not disposed
    '  from under it the instant an edit is made.

    Private FlatFor As PictureLayers
    Private Flat As Bitmap
    Private FlatIsOwn As Boolean
    Private Retired As Bitmap

    Public Sub New(Opened As Bitmap)
        Me.New(PictureLayers.Starting(Opened))
    End Sub

    '  The history starts from a copy that holds the layers' pictures once
    '  more, so the layers handed in stay as they are whatever the steps do;
    '  earlier values are replayed from it, and a step is taken out only
    '  where Removability lets it.
    Public Sub New(Opened As PictureLayers)
        MyBase.New(Opened, False, Function(Layers) Layers.Shared_(), AddressOf Removability)
    End Sub

    Public ReadOnly Property Layers As PictureLayers
        Get
            Return Current
        End Get
    End Property

    Public ReadOnly Property Picture As Bitmap
        Get
            Dim Now = Current

            ' Compared by reference, so any new PictureLayers instance gets a fresh flat picture,
            ' even with the same pixels.
            If Object.ReferenceEquals(Now, FlatFor) Then Return Flat

            Retire()

            FlatFor = Now

            ' A plain set lends its first layer's own picture. FlatIsOwn stays False, so it is
            ' never disposed here.
            If Now.IsPlain = True Then
                Flat = Now.Layers(0).Picture
                FlatIsOwn = False
            Else
                Flat = Now.Composite
                FlatIsOwn = True
            End If

            Return Flat
        End Get
    End Property

    Private Sub Retire()

        '  The flat picture handed out above only lives until the next one is
        '  handed out, so whatever the window is showing right then cannot go
        '  from under it now.

        Retired?.Dispose()
        ' Only a composite made here waits in Retired; a borrowed layer picture is left alone. A
        ' picture handed out at change 1 is disposed when change 3's is made.
        Retired = If(FlatIsOwn, Flat, Nothing)
        Flat = Nothing
        FlatFor = Nothing
        FlatIsOwn = False
    End Sub

    Public Overrides Sub Dispose()

        '  The flat picture is disposed only when it was made here; otherwise
        '  it is a layer's own picture and the layers let it go.

        Retired?.Dispose()
        Retired = Nothing

        If FlatIsOwn = True Then Flat?.Dispose()
        Flat = Nothing
        FlatFor = Nothing

        MyBase.Dispose()
    End Sub

    Public Function NewLayerId() As Integer
        ' Takes the highest id in the current and original layers and in every step that made a
        ' layer, so no id is reused. NextId 4 and a step with id 6 give 7.
        Dim Id = Math.Max(Current.NextId - 1, Original.NextId - 1)

        For Each Edit In All
            Dim New_ = TryCast(Edit, NewLayerStep)
            If New_ IsNot Nothing Then Id = Math.Max(Id, New_.LayerId)

            Dim Copy = TryCast(Edit, DuplicateLayerStep)
            If Copy IsNot Nothing Then Id = Math.Max(Id, Copy.LayerId)
        Next

        Return Id + 1
    End Function

    Private Shared Function Removability(Steps As IReadOnlyList(Of IEditStep(Of PictureLayers)), Index As Integer) As String

        '  A step that made a layer cannot be taken out if a later step was
        '  done to that layer, copied it, or merged a layer onto it.

        Dim Bound As IPictureLayerBound = TryCast(Steps(Index), NewLayerStep)
        If Bound Is Nothing Then Bound = TryCast(Steps(Index), DuplicateLayerStep)

        If Bound IsNot Nothing Then

            For I = Index + 1 To Steps.Count - 1
                Dim Later = TryCast(Steps(I), IPictureLayerBound)
                If Later IsNot Nothing AndAlso Later.LayerId = Bound.LayerId AndAlso Object.ReferenceEquals(Steps(I), Bound) = False Then
                    Return "Later steps were done to the layer this step made."
                End If

                Dim Copy = TryCast(Steps(I), DuplicateLayerStep)
                If Copy IsNot Nothing AndAlso Copy.SourceId = Bound.LayerId Then
                    Return "A later step copied the layer this step made."
                End If

                Dim Joined = TryCast(Steps(I), MergeDownStep)
                If Joined IsNot Nothing AndAlso Joined.LowerId = Bound.LayerId Then
                    Return "A later step merged a layer onto the layer this step made."
                End If
            Next

            ' An empty string means the step can be taken out; any other text says why not.
            Return ""
        End If

        '  A step that reshapes the picture fixes the size of what comes after it.
        '  So it cannot be taken out once a later step has been made with a
        '  selection on the picture at the size it left it.

        Dim Reshape = TryCast(Steps(Index), PictureStep)
        ' A step that neither made a layer nor reshapes is always removable here.
        If Reshape Is Nothing OrElse Reshape.Operation.Reshapes = False Then Return ""

        For I = Index + 1 To Steps.Count - 1
            Dim Later = TryCast(Steps(I), PictureStep)
            If Later IsNot Nothing AndAlso Later.Region IsNot Nothing Then
                Return "Later steps were made on the picture at the size this step left it."
            End If
        Next

        Return ""
    End Function

    Public Function Preview(Step_ As PictureStep, Longest As Integer) As Bitmap

        '  Working on a smaller copy of the picture makes the operation come
        '  through much quicker.  The result is close to what the full picture
        '  would give, which is enough for a preview that is not kept.

        If Step_ Is Nothing Then Return Nothing

        Dim Now As PictureLayers = Current
        ' Capped at 1, so the preview never enlarges. 4000 x 3000 with Longest 800 gives 0.2, so
        ' 800 x 600.
        Dim Ratio As Double = Math.Min(1, Longest / Math.Max(Now.Width, Now.Height))

        Dim Small As PictureLayers = Nothing
        Dim Previewed As PictureLayers = Nothing

        Try

            If Ratio >= 1 Then

                Previewed = Step_.Apply(Now).Value
                Return Previewed?.Composite

            End If

            ' Max keeps a thin picture from reaching zero: 4000 x 2 at 0.2 rounds to 0, so it
            ' becomes 1.
            Dim Width As Integer = Math.Max(1, CInt(Now.Width * Ratio))
            Dim Height As Integer = Math.Max(1, CInt(Now.Height * Ratio))

            Small = Now.Scaled(Width, Height)
            If Small Is Nothing Then Return Nothing

            Dim Region As Mask = Nothing
            If Step_.Region IsNot Nothing Then Region = Step_.Region.Scaled(Width, Height)

            ' The selection and the operation are scaled with the picture so they keep lining up
            ' with it.
            Dim Small_Step As New PictureStep(DirectCast(Step_.Operation.Scaled(Ratio), Operation_Change), Region, Step_.LayerId)

            Previewed = Small_Step.Apply(Small).Value
            Return Previewed?.Composite

        Finally
            ' The scaled and previewed layers are disposed on every path, including the early
            ' returns.
            Previewed?.Dispose()
            Small?.Dispose()
        End Try

    End Function

End Class
