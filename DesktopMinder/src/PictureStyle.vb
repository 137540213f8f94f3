''' <summary>
''' How a picture lies in a window, after the Windows wallpaper styles. Fit is 0; Fill is the
''' style a desktop starts in (PictureStyles.Standard). Stored by name.
''' </summary>
Public Enum PictureStyle
    Fit
    Fill
    Stretch
    Centered
End Enum
