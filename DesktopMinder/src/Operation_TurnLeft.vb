''' <summary>Turns the drawing—or a single layer—a quarter turn left.</summary>
<Applies(GetType(Thing_Layer), Order:=42)>
Public NotInheritable Class Operation_TurnLeft
    Inherits Operation_Turning
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Turn Left"
        End Get
    End Property
    Public Overrides ReadOnly Property Under As String
        Get
            Return "Turn"
        End Get
    End Property
    ''' <summary>
    ''' This shares "Turn" in Under with Operation_TurnRight, and only the Choice text tells the two
    ''' apart.
    ''' </summary>
    Public Overrides ReadOnly Property Choice As String
        Get
            Return "Left"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Turned left"
        End Get
    End Property
    ''' <summary>
    ''' Rotate270FlipNone is a clockwise turn of 270 degrees, which is a quarter turn left. Width
    ''' and height swap, so 800 x 600 becomes 600 x 800.
    ''' </summary>
    Protected Overrides ReadOnly Property How As RotateFlipType
        Get
            Return RotateFlipType.Rotate270FlipNone
        End Get
    End Property
End Class
