' Three uses of the mouse wheel; Scroll is the zero default.
Option Strict On

Public Enum WheelUse
    Scroll
    PanTime
    Zoom
End Enum
