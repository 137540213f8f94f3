''' <summary>
''' Applies one Operation_Change, inside Region when there is one, to one layer, or to every layer
''' when the operation reshapes.
''' </summary>
Public NotInheritable Class PictureStep
    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    Public ReadOnly Property Operation As Operation_Change
    Public ReadOnly Property Region As Mask

    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            Return Operation.Summary
        End Get
    End Property

    Public Sub New(Operation As Operation_Change, Region As Mask)
        ' Id 0 aims the step at the first layer.
        Me.New(Operation, Region, 0)
    End Sub

    Public Sub New(Operation As Operation_Change, Region As Mask, LayerId As Integer)

        Me.Operation = Operation
        Me.Region = Region
        Me.LayerId = LayerId

    End Sub

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        '  A step aimed at a specific layer remakes only that one and leaves
        '  the others exactly as they came.  A step made before layers existed
        '  (id 0) is aimed at the one picture there is.

        Dim Target = If(LayerId = 0, Before.Layers(0), Before.Find(LayerId))

        If Target Is Nothing Then
            Return EditResult(Of PictureLayers).Lost("the layer it was done to is no longer there")
        End If

        ' A stale selection loses the step before any pixels are copied.
        If Region IsNot Nothing AndAlso Region.Fits(Target.Picture) = False Then
            Return EditResult(Of PictureLayers).Lost("its selection no longer fits the picture")
        End If

        If Operation.Reshapes = True Then

            '  A step that reshapes the picture must reshape every layer alike,
            '  or the layers no longer fit one another.
            '  So it is done to every layer, or it is lost.

            Dim Pixels_ As New List(Of Bitmap)

            For Each Layer_ In Before.Layers
                Dim Changed_ = Through(Layer_.Picture)

                ' Every layer must come out the same size as the first. On any failure, all
                ' bitmaps made so far are disposed and the whole step is lost, never half done.
                If Changed_ Is Nothing OrElse (Pixels_.Count > 0 AndAlso Changed_.Size <> Pixels_(0).Size) Then
                    Changed_?.Dispose()
                    For Each Made In Pixels_
                        Made.Dispose()
                    Next
                    Return EditResult(Of PictureLayers).Lost("it could not be done to every layer of this picture")
                End If

                Pixels_.Add(Changed_)
            Next

            ' Pixels_ is in the same order as Before.Layers.
            Dim After_ = Before.WithEveryPixels(Pixels_)

            If After_ Is Nothing Then
                For Each Made In Pixels_
                    Made.Dispose()
                Next
                Return EditResult(Of PictureLayers).Lost("it could not be done to every layer of this picture")
            End If

            Return EditResult(Of PictureLayers).Made(After_)
        End If

        Dim Pixels = Through(Target.Picture)

        If Pixels Is Nothing Then
            Return EditResult(Of PictureLayers).Lost("it could not be done to this picture")
        End If

        Dim After = Before.WithPixels(Target.Id, Pixels)

        If After Is Nothing Then
            Pixels.Dispose()
            Return EditResult(Of PictureLayers).Lost("it could not be done to this picture")
        End If

        Return EditResult(Of PictureLayers).Made(After)
    End Function

    Friend Function Through(Before As Bitmap) As Bitmap

        '  What an operation does to the pixels, paying no mind to which
        '  layers they belong to.

        If Region IsNot Nothing AndAlso Region.Fits(Before) = False Then
            Return Nothing
        End If

        Dim After As Bitmap = Nothing

        Try
            ' The operation works on a copy, so Before is never changed in place.
            After = Pixels.Copied(Before)

            Dim Changed_ = Operation.Changed(After, Region)

            If Changed_ Is Nothing Then
                After.Dispose()
                Return Nothing
            End If

            ' The operation may hand back the copy itself or a new bitmap. Only in the second case
            ' is the copy done with.
            If Changed_ IsNot After Then After.Dispose()

            Return Changed_

        Catch Ex As Exception
            After?.Dispose()
            Return Nothing
        End Try

    End Function

End Class
