''' <summary>
''' One note the piano roll holds after a copy: how many ticks after the first copied note it
''' starts, its pitch, length and velocity. A paste lays each piece that far after the playhead.
''' </summary>
Public NotInheritable Class RollPiece
    Public Property Ahead As Long
    Public Property Pitch As Integer
    Public Property Length As Long
    Public Property Velocity As Integer
End Class
