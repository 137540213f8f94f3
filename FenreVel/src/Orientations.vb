' Nine anchor positions in three rows, top to bottom, each read left to right.
Option Strict On
Public Enum Orientations
    TopLeft
    TopCenter
    TopRight

    MiddleLeft
    Center
    MiddleRight

    BottomLeft
    BottomCenter
    BottomRight
End Enum
