''' <summary>
''' The brightness and the contrast of a drawing or a layer. Two sliders set it: the
''' brightness moves each light level, and the contrast widens the gap between the
''' dark and the light—through one prepared table for all light levels, so every solid
''' color keeps one answer all through the picture.
''' </summary>
<Applies(GetType(Thing_Layer), Order:=30)>
<Applies(GetType(Thing_Selection), Order:=60)>
Public NotInheritable Class Operation_Light
    Inherits Operation_Change

    Public Sub New()
        Settings.Add(Setting.Numbered("Brightness", 0, -100, 100, "", False))
        Settings.Add(Setting.Numbered("Contrast", 0, -100, 100, "", False))
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Brightness and Contrast"
        End Get
    End Property

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Brightness " & Signed(Whole("Brightness")) & ", contrast " & Signed(Whole("Contrast"))
        End Get
    End Property

    Private Shared Function Signed(Value As Integer) As String
        ' Zero and negative values keep their own form; only positive values get a "+".
        Return If(Value > 0, "+" & Value, Value.ToString())
    End Function

    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' Brightness from -100 to 100 gives an offset from -128 to 128; 50 gives 64.
        Dim Offset As Double = Number("Brightness") / 100.0 * 128
        ' Contrast -100 gives 0, so every level falls to the middle; 0 gives 1, with no change;
        ' 100 gives 4.
        Dim Strength As Double = ((Number("Contrast") + 100.0) / 100.0) ^ 2

        'One table entry for each light level, so a solid color turns as one
        'all through the whole picture.
        Dim Map(255) As Integer
        For Light As Integer = 0 To 255
            ' With contrast 100, level 100 gives -27.5 × 4 + 127.5 = 17.5, which CInt rounds to
            ' the even 18.
            Map(Light) = Pixels.Clamp(CInt((Light - 127.5) * Strength + 127.5 + Offset))
        Next

        Return PixelWork.Through(Picture, Region, Function(Was As Integer) As Integer
            ' The alpha byte is kept, and all three colors go through the same table.
            Return Pixels.Argb(Pixels.A(Was), Map(Pixels.R(Was)), Map(Pixels.G(Was)), Map(Pixels.B(Was)))
        End Function)
    End Function
End Class
