Option Strict On

Namespace WordHtml
''' <summary>
''' Block is 0, so an unset UnitKind reads as Block.
''' </summary>
Friend Enum UnitKind
    Block
    OpaqueBlock
    Table
    Row
    Cell
    Sdt
    Inline
    Marker
    Link
    Picture
    Note      ' footnote / endnote
    Comment
    Revision
    RunProps  ' a <w:r> wrapper, carrying its own direct formatting
End Enum
End Namespace
