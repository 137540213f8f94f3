''' <summary>How a part of the notation is written: on one treble or bass staff, on the two
''' staves of a grand staff split at middle C, or on a drum staff.</summary>
Public Enum StaffKind
    Treble
    Bass
    Grand
    Percussion
End Enum
