''' <summary>
''' What a pane sorts its items by, as its Sort menu offers them.
''' </summary>
Public Enum PaneSort
    Name
    Kind
    Modified
    Size
End Enum
