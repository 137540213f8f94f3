''' <summary>
''' How a pane shows its items, as its View menu offers them.
''' </summary>
Public Enum PaneView
    LargeIcons
    MediumIcons
    List
    ListTop
    Tree
End Enum
