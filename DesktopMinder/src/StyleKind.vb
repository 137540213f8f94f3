''' <summary>
''' The kind of thing a style (<see cref="StyleChoice"/>) dresses, which decides the rows
''' the style panel lays out for it.
''' </summary>
Public Enum StyleKind
    ''' <summary>The page as a whole (body).</summary>
    Page
    ''' <summary>A paragraph, a heading or another block of words.</summary>
    Block
    ''' <summary>Words inside a paragraph (bold, a link...).</summary>
    Words
    ''' <summary>A picture (img).</summary>
    Picture
    ''' <summary>A dividing line (hr).</summary>
    Divider
    ''' <summary>A list (ol, ul).</summary>
    List
    ''' <summary>One entry in a list (li).</summary>
    Item
    ''' <summary>A table.</summary>
    Table
    ''' <summary>A heading or a cell of a table (th, td).</summary>
    TableCell
    ''' <summary>The caption of a table.</summary>
    TableCaption
    ''' <summary>Blocks that flow beside one another (Flow Left, Flow Right).</summary>
    Flow
End Enum
