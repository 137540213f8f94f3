''' <summary>
''' A picture step aimed at one layer, told by the layer's id; the history uses it to tell
''' whether a later step was done to the layer an earlier step made.
''' </summary>
Public Interface IPictureLayerBound
    ReadOnly Property LayerId As Integer
End Interface
