''' <summary>
''' How a tile lays out its picture and its name. Zero is no layout chosen yet.
''' </summary>
Public Enum ItemLayout
    ''' <summary>A tile with a 64-pixel picture over its name.</summary>
    Large = 1
    ''' <summary>A tile with a 32-pixel picture over its name.</summary>
    Medium
    ''' <summary>A line: the name beside its own 32-pixel icon.</summary>
    Row
    ''' <summary>A line at the head of a list, with a preview of the item.</summary>
    ListTop
    ''' <summary>A line of a tree, indented under its folder, with a chevron to open it.</summary>
    Branch
    ''' <summary>The large tile, by the name the drive list gives it.</summary>
    AsTile = Large
End Enum
