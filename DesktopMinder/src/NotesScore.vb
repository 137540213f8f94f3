Public Structure Spelling
    Public Letter, Octave, Alter As Integer
    Public ReadOnly Property Position As Integer
        Get
            ' Counts diatonic steps, seven per octave, so Letter should stay 0 to 6; for example
            ' Letter 2 at Octave 4 gives 4*7+2 = 30.
            Return Octave * 7 + Letter
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Any positive Alter prints one "#" and any negative one "b", so a value of 2 still shows
        ' "#"; Letter 3, Alter -1, Octave 4 gives "Fb4".
        Return "CDEFGAB".Substring(Letter, 1) & If(Alter > 0, "#", If(Alter < 0, "b", "")) & Octave
    End Function
End Structure

Public Structure NoteValue
    Public Ticks As Long
    Public Kind As Integer
    Public Dotted As Boolean
    Public Triplet As Boolean
    Public Overrides Function ToString() As String
        ' Kind prints as a plain number with "." and then "t" appended, such as "8.t".
        Return CStr(Kind) & If(Dotted, ".", "") & If(Triplet, "t", "")
    End Function
End Structure

Public NotInheritable Class NotesHead
    Public Id As Integer, Pitch As Integer, Velocity As Integer
    Public Spelled As Spelling, Position As Integer
    Public Accidental As Integer? = Nothing
    Public Cross As Boolean
    Public Tied As Boolean
End Class

Public NotInheritable Class NotesSign
    Public Tick As Long, Value As NoteValue
    Public IsRest As Boolean, WholeBar As Boolean
    Public ReadOnly Heads As New List(Of NotesHead)
    ''' <summary>
    ''' Reads Value.Ticks on each access, so changing Value also changes Length.
    ''' </summary>
    Public ReadOnly Property Length As Long
        Get
            Return Value.Ticks
        End Get
    End Property
    Public StemUp As Boolean
End Class

Public NotInheritable Class NotesStaff
    Public Clef As ClefKind
    Public ReadOnly Signs As New List(Of NotesSign)
    Public Lowest As Integer
    Public Highest As Integer
    Public ReadOnly Property Bottom As Integer
        Get
            ' Non-bass clefs give Bottom 30, Middle 34 and Top 38, measured in the same steps as
            ' Spelling.Position.
            Return If(Clef = ClefKind.Bass, 18, 30)
        End Get
    End Property
    Public ReadOnly Property Top As Integer
        Get
            Return Bottom + 8
        End Get
    End Property
    Public ReadOnly Property Middle As Integer
        Get
            Return Bottom + 4
        End Get
    End Property
End Class

Public NotInheritable Class NotesPart
    Public Channel As Integer
    Public Name As String = ""
    Public Kind As StaffKind
    Public ReadOnly Staves As New List(Of NotesStaff)
End Class
