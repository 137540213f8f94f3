''' <summary>
''' The kind of shape a crop frame keeps: any shape, a kept ratio, or an exact pixel size.
''' Its names are written lower-case in a saved crop choice ("ratio|16:9|0|0").
''' </summary>
Public Enum CropKind
    Free
    Ratio
    Size
End Enum
