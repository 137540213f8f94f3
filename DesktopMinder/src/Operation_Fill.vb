''' <summary>Fills the picked area with the picked color, like a paint bucket.</summary>
<Applies(GetType(Thing_Selection), Order:=10)>
Public NotInheritable Class Operation_Fill
    Inherits Operation_Change
    Public Sub New()
        ' The color setting starts from PixelWork.Remembered.
        Settings.Add(Setting.Colored("Color", PixelWork.Remembered))
    End Sub
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Fill With"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Filled with " & PixelWork.Called(Swatch("Color"))
        End Get
    End Property
    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' The paint is read once, as a full ARGB value with its alpha. Every pixel the region
        ' reaches gets that same value, and the old pixel is ignored.
        Dim Paint As Integer = Swatch("Color").ToArgb()
        Return PixelWork.Through(Picture, Region, Function(Was As Integer) As Integer
            Return Paint
        End Function)
    End Function
End Class
