''' <summary>The common base of the flips and quarter turns, done on the picture in place.</summary>
Public MustInherit Class Operation_Turning
    Inherits Operation_Change
    Protected MustOverride ReadOnly Property How As RotateFlipType
    ''' <summary>
    ''' Quarter turns swap the width and the height.
    ''' </summary>
    Public Overrides ReadOnly Property Reshapes As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' This changes the given bitmap itself and returns that same object. Region is not used,
        ' so the whole picture turns.
        Picture.RotateFlip(How)
        Return Picture
    End Function
End Class
