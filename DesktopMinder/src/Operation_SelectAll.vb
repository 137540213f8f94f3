''' <summary>Selects the whole layer.</summary>
<Applies(GetType(Thing_Layer), Order:=10)>
Public NotInheritable Class Operation_SelectAll
    Inherits Operation_Select
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Select Everything"
        End Get
    End Property
    ' The whole layer, every pixel of its width and height.
    Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
        ' A new mask the size of the layer; any current selection is ignored.
        Return Mask.Everything(Layer.Width, Layer.Height)
    End Function
End Class
