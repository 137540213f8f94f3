''' <summary>What the video timeline asks its host for from a key pressed on it.</summary>
Public Enum VideoSurfaceAsk
    PlayPause
    Undo
    Redo
End Enum
