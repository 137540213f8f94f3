''' <summary>One bar of the notation: the ticks it spans (Finish is where the next begins), its
''' meter, and the ticks of one beat of it.</summary>
Public NotInheritable Class NotesBar
    Public Start As Long, Finish As Long
    Public Numerator As Integer, Denominator As Integer
    Public BeatTicks As Long
End Class
