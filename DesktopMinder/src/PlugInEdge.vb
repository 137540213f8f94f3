''' <summary>The side of the window a plug-in's slide-out clings to.</summary>
Public Enum PlugInEdge
    Right
    Left
    Top
    Bottom
End Enum
