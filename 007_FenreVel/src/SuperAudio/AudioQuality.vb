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
End Enum
End Namespace
