' Lists the named actions a key press can map to, covering editing, playback, zooming, nudging,
' panning and row movement; None, the zero value, means no action.
Option Strict On
Public Enum KeyVerb
    None
    Undo
    Redo
    Delete
    Play
    SelectAll
    Deselect
    Copy
    Cut
    Paste
    ZoomIn
    ZoomOut
    ZoomFit
    StepBack
    StepForward
    Home
    ''' <summary>
    ''' End is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    [End]
    Record
    Monitor
    Silence
    SecondBack
    SecondForward
    ExtendBack
    ExtendForward
    ExtendHome
    ExtendEnd
    LayerUp
    LayerDown
    NudgeLeft
    NudgeRight
    NudgeUp
    NudgeDown
    OctaveUp
    OctaveDown
    PanLeft
    PanRight
    PanUp
    PanDown
    ZoomActual
    BrushSmaller
    BrushLarger
    Refresh
    Rename
    Open
    GoUp
    MoveLeft
    MoveRight
    MoveUp
    MoveDown
    ExtendUp
    ExtendDown
    GoDown
End Enum
