' Eleven kinds of MIDI item, Note first and Other last.
Option Strict On
Public Enum MidiItemKind
    Note
    ControlChange
    ProgramChange
    PitchBend
    ChannelPressure
    KeyPressure
    Tempo
    TimeSignature
    KeySignature
    Text
    Other
End Enum
