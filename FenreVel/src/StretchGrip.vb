' Eight grip parts: None by default, then body, edges, stretch and scale.
Option Strict On

Public Enum StretchGrip
    None
    Body
    StartEdge
    FinishEdge
    StartStretch
    FinishStretch
    StartScale
    FinishScale
End Enum
