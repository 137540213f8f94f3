''' <summary>Grows the selection outward by a number of pixels.</summary>
<Applies(GetType(Thing_Selection), Order:=30)>
Public NotInheritable Class Operation_Grow
    Inherits Operation_Select
    Public Sub New()
        ' The step starts at 5 pixels and stays within 1 to 200.
        Settings.Add(Setting.Numbered("By", 5, 1, 200, "px", True))
    End Sub
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Grow"
        End Get
    End Property
    Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
        ' With no selection there is nothing to grow, so Nothing is returned as is. Otherwise
        ' Mask.Grown widens it by Whole("By").
        Return If(Current Is Nothing, Nothing, Current.Grown(Whole("By")))
    End Function
End Class
