''' <summary>Turns every color of a layer into its opposite—light into dark—keeping
''' the clear parts clear. Works pixel by pixel through the <see cref="Pixels"/> helper.</summary>
<Applies(GetType(Thing_Layer), Order:=20)>
<Applies(GetType(Thing_Selection), Order:=50)>
Public NotInheritable Class Operation_Negative
    Inherits Operation_Change

    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Invert the Colors"
        End Get
    End Property

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Inverted the colors"
        End Get
    End Property

    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' Each color byte becomes 255 minus itself, so (10, 200, 255) turns into (245, 55, 0).
        ' Running it twice gives the original back.
        Return PixelWork.Through(Picture, Region, Function(Was As Integer) As Integer
            'To the opposite color, keeping the alpha byte whole.
            Return Was Xor &HFFFFFF
        End Function)
    End Function
End Class
