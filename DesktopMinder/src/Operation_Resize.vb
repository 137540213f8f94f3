' Scales a whole bitmap into a new 32-bit ARGB bitmap, either by a percentage or to an exact width
' and height. Both classes pass the result and the source to Pixels.TakeResolution. They then draw
' the full source into the new size with bicubic filtering. Neither reads the selection mask, so
' the whole picture is scaled, and both report Reshapes as True. The source bitmap is not drawn
' on, and a new one is returned.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>Resizes the drawing (or a single layer) to a percentage of itself.</summary>
<Applies(GetType(Thing_Layer), Order:=50)>
Public NotInheritable Class Operation_Resize
    Inherits Operation_Change
    Public Sub New()
        ' Size starts at 50 percent and stays within 1 to 400, so one hundredth to four times the
        ' size.
        Settings.Add(Setting.Numbered("Size", 50, 1, 400, "%", False))
    End Sub
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Resize"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Resized to " & Whole("Size") & "%"
        End Get
    End Property
    Public Overrides ReadOnly Property Reshapes As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        Dim Ratio As Double = Number("Size") / 100.0
        ' CInt rounds to the nearest whole number, and Math.Max keeps each side at least one
        ' pixel. For example, 640 at 1 percent is 6.4, giving 6, while 50 at 1 percent is 0.5,
        ' which rounds to 0 and is raised to 1.
        Dim Width As Integer = Math.Max(1, CInt(Picture.Width * Ratio))
        Dim Height As Integer = Math.Max(1, CInt(Picture.Height * Ratio))
        Dim Result As New Bitmap(Width, Height, PixelFormat.Format32bppArgb)
        Pixels.TakeResolution(Result, Picture)
        Using Draw As Graphics = Graphics.FromImage(Result)
            ' SourceCopy writes each pixel with its alpha straight into the result, instead of
            ' blending it over the empty bitmap.
            Draw.CompositingMode = CompositingMode.SourceCopy
            Draw.InterpolationMode = InterpolationMode.HighQualityBicubic
            Draw.PixelOffsetMode = PixelOffsetMode.HighQuality
            Using Attributes As New Imaging.ImageAttributes()
                ' TileFlipXY mirrors the picture past its edges when the bicubic filter samples
                ' outside it, so the border does not fade toward transparent.
                Attributes.SetWrapMode(WrapMode.TileFlipXY)
                Draw.DrawImage(Picture, New Rectangle(0, 0, Width, Height),
                    0, 0, Picture.Width, Picture.Height, GraphicsUnit.Pixel, Attributes)
            End Using
        End Using
        Return Result
    End Function
End Class

'''<summary>Sets the whole layer to an exact width and height.</summary>
Public NotInheritable Class Operation_ResizeTo
    Inherits Operation_Change
    ''' <summary>
    ''' Wide and Tall start at 1 and are set from outside. Changed raises anything below 1 to 1.
    ''' </summary>
    Public Property Wide As Integer = 1
    Public Property Tall As Integer = 1
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Resize to " & Wide & " x " & Tall
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Resized to " & Wide & " x " & Tall
        End Get
    End Property
    Public Overrides ReadOnly Property Reshapes As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        Dim Width As Integer = Math.Max(1, Wide)
        ' Zero or negative sizes become 1, so the Bitmap constructor always gets at least one
        ' pixel each way.
        Dim Height As Integer = Math.Max(1, Tall)
        Dim Result As New Bitmap(Width, Height, PixelFormat.Format32bppArgb)
        Pixels.TakeResolution(Result, Picture)
        Using Draw As Graphics = Graphics.FromImage(Result)
            Draw.CompositingMode = CompositingMode.SourceCopy
            Draw.InterpolationMode = InterpolationMode.HighQualityBicubic
            Draw.PixelOffsetMode = PixelOffsetMode.HighQuality
            Using Attributes As New Imaging.ImageAttributes()
                Attributes.SetWrapMode(WrapMode.TileFlipXY)
                ' The full source is stretched to exactly Width by Height, so its aspect ratio is
                ' not kept.
                Draw.DrawImage(Picture, New Rectangle(0, 0, Width, Height),
                    0, 0, Picture.Width, Picture.Height, GraphicsUnit.Pixel, Attributes)
            End Using
        End Using
        Return Result
    End Function
End Class
