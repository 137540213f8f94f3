Option Strict On

Imports NAudio.Wave

Namespace SuperAudio
''' <summary>
''' XQ is 0, so an unset quality is XQ.
''' </summary>
Public Enum AudioQuality
    XQ
    HQ
    SQ
    LQ
    ' Not graded: no bit rate or sample rate was found; it shows a disc of its own.
    Unknown
End Enum
End Namespace
