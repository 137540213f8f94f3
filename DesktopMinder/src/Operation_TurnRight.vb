''' <summary>Turns the drawing—or a single layer—a quarter turn right.</summary>
<Applies(GetType(Thing_Layer), Order:=43)>
Public NotInheritable Class Operation_TurnRight
    Inherits Operation_Turning
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Turn Right"
        End Get
    End Property
    Public Overrides ReadOnly Property Under As String
        Get
            Return "Turn"
        End Get
    End Property
    ''' <summary>
    ''' This shares "Turn" in Under with Operation_TurnLeft, and only the Choice text tells the two
    ''' apart.
    ''' </summary>
    Public Overrides ReadOnly Property Choice As String
        Get
            Return "Right"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Turned right"
        End Get
    End Property
    ''' <summary>
    ''' Rotate90FlipNone is a clockwise quarter turn, applied by Operation_Turning to the picture in
    ''' place. Width and height swap, so 800 x 600 becomes 600 x 800.
    ''' </summary>
    Protected Overrides ReadOnly Property How As RotateFlipType
        Get
            Return RotateFlipType.Rotate90FlipNone
        End Get
    End Property
End Class
