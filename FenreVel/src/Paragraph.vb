' Declares the paragraph toolbar glyph set and, in WordHtml, a plain width and height pair of
' Int32 values.
Option Strict On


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

Namespace WordHtml
Friend Structure Size_
    Public W As Int32
    Public H As Int32
End Structure
End Namespace
