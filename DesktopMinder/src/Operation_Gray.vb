''' <summary>
''' Makes every color gray, pixel by pixel through the <see cref="Pixels"/> helper.
''' </summary>
<Applies(GetType(Thing_Layer), Order:=10)>
<Applies(GetType(Thing_Selection), Order:=40)>
Public NotInheritable Class Operation_Gray
    Inherits Operation_Change

    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Make Gray"
        End Get
    End Property

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Made gray"
        End Get
    End Property

    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        Return PixelWork.Through(Picture, Region, Function(Was As Integer) As Integer
            'The usual luma weights, keeping the alpha byte whole.
            Dim Level As Integer = (Pixels.R(Was) * 299 + Pixels.G(Was) * 587 + Pixels.B(Was) * 114) \ 1000
            Return Pixels.Argb(Pixels.A(Was), Level, Level, Level)
        End Function)
    End Function
End Class
