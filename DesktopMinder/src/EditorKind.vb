''' <summary>
''' Which table of shortcuts an editor answers to (see KeyMap). None is 0, so a document that
''' names no kind fires no shortcuts.
''' </summary>
Public Enum EditorKind
    None
    Folder
    Audio
    Video
    Midi
    Image
    Table
End Enum
