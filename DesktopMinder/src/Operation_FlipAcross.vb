''' <summary>Mirrors the drawing—or a single layer—from left to right.</summary>
<Applies(GetType(Thing_Layer), Order:=40)>
Public NotInheritable Class Operation_FlipAcross
    Inherits Operation_Turning
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Flip Left to Right"
        End Get
    End Property
    Public Overrides ReadOnly Property Under As String
        Get
            Return "Flip"
        End Get
    End Property
    ''' <summary>
    ''' This shares "Flip" in Under with Operation_FlipDown, and only the Choice text tells the two
    ''' apart.
    ''' </summary>
    Public Overrides ReadOnly Property Choice As String
        Get
            Return "Left to Right"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Flipped left to right"
        End Get
    End Property
    ''' <summary>
    ''' Operation_Turning passes this to Bitmap.RotateFlip on the picture itself. FlipX swaps left
    ''' and right and keeps the width and height.
    ''' </summary>
    Protected Overrides ReadOnly Property How As RotateFlipType
        Get
            Return RotateFlipType.RotateNoneFlipX
        End Get
    End Property
End Class
