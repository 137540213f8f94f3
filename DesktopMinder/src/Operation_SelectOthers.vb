''' <summary>Selects every pixel that is not in the current selection.</summary>
<Applies(GetType(Thing_Selection), Order:=20)>
Public NotInheritable Class Operation_SelectOthers
    Inherits Operation_Select
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Select Everything Else"
        End Get
    End Property
    ' Nothing picked yet means all the pixels of the layer.
    Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
        ' Layer is used only when nothing is picked yet.
        Return If(Current Is Nothing, Mask.Everything(Layer.Width, Layer.Height), Current.Inverted())
    End Function
End Class
