#Region "The layers of the edit"

''' <summary>
''' Merges a layer down onto the layer beneath it.
''' </summary>
Public NotInheritable Class MergeDownStep
    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' Leaves LowerId at zero, so Apply merges onto whatever layer sits beneath at that time.
    ''' </summary>
    Sub New(ByVal Id As Integer)
        LayerId = Id
    End Sub

    ''' <summary>
    ''' Records the layer beneath, so Apply refuses the merge if a different layer has since moved
    ''' under it.
    ''' </summary>
    Sub New(ByVal Id As Integer, ByVal LowerId As Integer)
        LayerId = Id
        Me.LowerId = LowerId
    End Sub

    ''' <summary>Which layer it merges down.</summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The layer beneath it when it was done, or zero for no merge-down yet.
    ''' </summary>
    Public ReadOnly Property LowerId As Integer

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            Return "Merged a layer down"
        End Get
    End Property

    Public Function Apply(ByVal Before As PictureLayers) As EditResult(Of PictureLayers) _
        Implements IEditStep(Of PictureLayers).Apply
        ' A negative index means the layer is gone, and an index of Count - 1 means it is the last
        ' layer, with nothing at UpperIndex + 1 beneath it; with three layers, index 2 is refused.
        Dim UpperIndex = Before.IndexOf(LayerId)
        If UpperIndex < 0 Then Return EditResult(Of PictureLayers).Lost("the layer is no longer there")
        If UpperIndex >= Before.Count - 1 Then _
            Return EditResult(Of PictureLayers).Lost("there is no layer beneath it")

        Dim Upper = Before.Layers(UpperIndex)
        Dim Beneath = Before.Layers(UpperIndex + 1)
        ' A LowerId of zero skips this check.
        If LowerId <> 0 AndAlso Beneath.Id <> LowerId Then _
            Return EditResult(Of PictureLayers).Lost("the layer beneath it is not the one it was merged onto")
        If Not Before.Takes(Upper) OrElse Not Before.Takes(Beneath) Then _
            Return EditResult(Of PictureLayers).Lost("a layer that is left out of the picture is not merged")

        ' These are declared outside Try so that Finally can dispose whichever intermediates were
        ' built, even after an exception.
        Dim CompositeCopy As Bitmap = Nothing
        Dim BelowOnly As PictureLayers = Nothing
        Dim BlendedBelow As PictureLayers = Nothing
        Dim Opaque As PictureLayers = Nothing
        Try
            ' Composite (the merged pixels) from just the two layers, not the whole
            ' picture in between.
            BelowOnly = PictureLayers.Assembled({
                New PictureLayer(Upper.Id, Upper.Name, Upper.Bits, Upper.Opacity, False,
                                 False, Nothing),
                New PictureLayer(Beneath.Id, Beneath.Name, Beneath.Bits, Beneath.Opacity, False,
                                 False, Nothing)})
            ' A Nothing result from Assembled is reported as a size mismatch.
            If BelowOnly Is Nothing Then
                Return EditResult(Of PictureLayers).Lost("the two layers are not the same size")
            End If
            CompositeCopy = BelowOnly.Composite()

            ' The beneath layer takes the composited pixels, and the upper layer is removed
            ' afterwards.
            BlendedBelow = Before.WithPixels(Beneath.Id, CompositeCopy)
            If BlendedBelow Is Nothing Then
                CompositeCopy.Dispose()
                Return EditResult(Of PictureLayers).Lost("the layers could not be merged")
            End If
            ' Both layers' opacities were passed into BelowOnly before compositing, so the merged
            ' layer is set fully opaque.
            Opaque = BlendedBelow.WithOpacity(Beneath.Id, 1.0#)
            ' The ?. carries a Nothing from WithOpacity through to Collapsed, so either failure
            ' lands in the check below.
            Dim Collapsed = Opaque?.Removed(Upper.Id)
            If Collapsed Is Nothing Then
                Return EditResult(Of PictureLayers).Lost("the layers could not be merged")
            End If
            Return EditResult(Of PictureLayers).Made(Collapsed)
        Catch ex As Exception
            ' Any exception during the merge becomes a Lost result instead of propagating.
            Return EditResult(Of PictureLayers).Lost("the layers could not be merged")
        Finally
            ' The intermediates are disposed on every path, including success; Collapsed is not
            ' among them.
            BelowOnly?.Dispose()
            BlendedBelow?.Dispose()
            Opaque?.Dispose()
        End Try
    End Function

End Class

#End Region
