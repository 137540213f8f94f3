''' <summary>Crops the drawing to a ratio or a size.</summary>
<Applies(GetType(Thing_Selection), Order:=31)>
Public NotInheritable Class Operation_CropTo
    Inherits Operation_Change
    'The ratio and the frame the crop was asked for.
    Public Property Shape As CropShape = CropShape.Loose
    ''' <summary>
    ''' Area only feeds the summary; the cut itself comes from Region alone.
    ''' </summary>
    Public Property Area As Rectangle = Rectangle.Empty
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Crop to a Ratio or Size"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            'Shows the pixel size the drawing was cut to.
            If Area.IsEmpty Then Return "Cropped to a frame"
            ' An Area of 640 by 480 reads "Cropped to 640 x 480"; the ratio is added only for a
            ' ratio shape.
            Dim Size As String = Area.Width & " x " & Area.Height
            Return "Cropped to " & Size & If(Shape.Kind = CropKind.Ratio, " (" & Shape.Described() & ")", "")
        End Get
    End Property
    Public Overrides ReadOnly Property AsksFirst As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property Reshapes As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' This is the same cut as Operation_Crop, so with no selection the picture comes back
        ' whole.
        Return Operation_Crop.Cut(Picture, Region)
    End Function
End Class
