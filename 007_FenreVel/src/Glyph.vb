Option Strict On

''' <summary>
''' The pictures Pictures.Draw makes for the HTML toolbar's buttons.
''' </summary>
Friend Enum Glyph
    AlignLeft
    AlignCenter
    AlignRight
    Justify
    FlowLeft
    FlowRight
    Bullets
    Numbers
    Indent
    Outdent
    Link
    Clear
    Undo
    Redo
End Enum
