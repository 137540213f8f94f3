''' <summary>The clef a staff of the notation is written in.</summary>
Public Enum ClefKind
    Treble
    Bass
    ''' <summary>The drum clef: no key, and each note a drum.</summary>
    Percussion
End Enum
