''' <summary>Drops the whole selection, so nothing stays picked.</summary>
<Applies(GetType(Thing_Selection), Order:=10)>
Public NotInheritable Class Operation_SelectNone
    Inherits Operation_Select
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Select Nothing"
        End Get
    End Property
    ' Nothing at all—the same as no selection left.
    Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
        ' Layer and Current are not used.
        Return Nothing
    End Function
End Class
