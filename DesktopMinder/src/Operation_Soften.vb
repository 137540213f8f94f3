''' <summary>Softens the edge of the selection into a fading band.</summary>
<Applies(GetType(Thing_Selection), Order:=50)>
Public NotInheritable Class Operation_Soften
    Inherits Operation_Select
    Public Sub New()
        ' The band starts 8 pixels wide and stays within 1 to 200.
        Settings.Add(Setting.Numbered("Across", 8, 1, 200, "px", True))
    End Sub
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Soften the Edge"
        End Get
    End Property
    Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
        ' With no selection there is no edge to soften, so Nothing is returned. Otherwise
        ' Mask.Feathered fades it across Whole("Across").
        Return If(Current Is Nothing, Nothing, Current.Feathered(Whole("Across")))
    End Function
End Class
