' Three sweep modes: Off by default, then Preview and Live.
Option Strict On

Public Enum SweepMode
    Off
    Preview
    Live
End Enum
