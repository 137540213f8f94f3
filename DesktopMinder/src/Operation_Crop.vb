Imports System.Drawing.Imaging

''' <summary>Crops the drawing, layer by layer, to a selected frame.</summary>
<Applies(GetType(Thing_Selection), Order:=30)>
Public NotInheritable Class Operation_Crop
    Inherits Operation_Change
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Crop to It"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Cropped to the selection"
        End Get
    End Property
    Public Overrides ReadOnly Property Reshapes As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        Return Cut(Picture, Region)
    End Function
    ' The actual cut work, on a drawing or a single layer the same.
    ' Without a selection nothing is cut; an empty selection gives nothing at all.
    Friend Shared Function Cut(Picture As Bitmap, Region As Mask) As Bitmap
        ' The same bitmap object comes back, not a copy.
        If Region Is Nothing Then Return Picture
        Dim Frame As Rectangle = Region.Bounds()
        ' Callers must handle Nothing here.
        If Frame.IsEmpty Then Return Nothing
        ' The result is always a new 32-bit ARGB bitmap, whatever format the source has. Clone
        ' throws if Frame reaches outside the picture.
        Return Picture.Clone(Frame, PixelFormat.Format32bppArgb)
    End Function
End Class
