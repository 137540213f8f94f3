''' <summary>Mirrors the drawing—or a single layer—from top to bottom.</summary>
<Applies(GetType(Thing_Layer), Order:=41)>
Public NotInheritable Class Operation_FlipDown
    Inherits Operation_Turning
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Flip Top to Bottom"
        End Get
    End Property
    Public Overrides ReadOnly Property Under As String
        Get
            Return "Flip"
        End Get
    End Property
    ''' <summary>
    ''' This shares "Flip" in Under with Operation_FlipAcross, and only this Choice text tells the
    ''' two apart.
    ''' </summary>
    Public Overrides ReadOnly Property Choice As String
        Get
            Return "Top to Bottom"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Flipped top to bottom"
        End Get
    End Property
    ''' <summary>
    ''' Operation_Turning passes this to Bitmap.RotateFlip on the picture itself. FlipY swaps top
    ''' and bottom and keeps the width and height.
    ''' </summary>
    Protected Overrides ReadOnly Property How As RotateFlipType
        Get
            Return RotateFlipType.RotateNoneFlipY
        End Get
    End Property
End Class
