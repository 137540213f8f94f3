''' <summary>Shrinks the selection inward by a number of pixels.</summary>
<Applies(GetType(Thing_Selection), Order:=40)>
Public NotInheritable Class Operation_Shrink
    Inherits Operation_Select
    Public Sub New()
        ' The step starts at 5 pixels and stays within 1 to 200.
        Settings.Add(Setting.Numbered("By", 5, 1, 200, "px", True))
    End Sub
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Shrink"
        End Get
    End Property
    Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
        ' With no selection there is nothing to shrink, so Nothing stays Nothing. Otherwise
        ' Mask.Shrunk narrows it by Whole("By").
        Return If(Current Is Nothing, Nothing, Current.Shrunk(Whole("By")))
    End Function
End Class
