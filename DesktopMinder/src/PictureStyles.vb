Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Lays a picture out like the Windows Wallpaper styles.
''' </summary>
Public NotInheritable Class PictureStyles
    ''' <summary>
    ''' The style Parse falls back on. Laid also draws any value it does not list this way.
    ''' </summary>
    Public Const Standard As PictureStyle = PictureStyle.Fill

    Private Sub New()
    End Sub

    '''<summary>Lays the Picture in a window of the given size by the
    ''' Style. The space a fitted picture does not cover is filled with
    ''' the Ground colour. Gives Nothing when the picture or the window
    ''' is empty.</summary>
    ''' <returns>The new picture as a 32 bit image.</returns>
    ''' <param name="Picture">The picture.</param>
    ''' <param name="Window">The window.</param>
    ''' <param name="Style">The style.</param>
    ''' <param name="Ground">The ground colour.</param>
    Public Shared Function Laid(Picture As Image, Window As Size, Style As PictureStyle, Ground As Color) As Bitmap
        ' A zero side would divide by zero in the scale ratios.
        If Picture Is Nothing OrElse Window.Width <= 0 OrElse Window.Height <= 0 OrElse
            Picture.Width <= 0 OrElse Picture.Height <= 0 Then Return Nothing

        Dim WindowWidth As Integer = Window.Width, WindowHeight As Integer = Window.Height

        Dim DrawnWidth As Integer, DrawnHeight As Integer

        ' First get the size the picture is drawn at.
        Select Case Style
            Case PictureStyle.Fit
                ' Show the whole picture in the window, keeping its proportions.
                Dim FitScale As Double = Math.Min(WindowWidth / Picture.Width,
                                                    WindowHeight / Picture.Height)
                ' Example: 1000 by 500 into 800 by 600 scales by 0.8 to 800 by 400, 100 pixels
                ' down. Max keeps a very thin picture at least one pixel wide.
                DrawnWidth = Math.Max(1, CInt(Picture.Width * FitScale))
                DrawnHeight = Math.Max(1, CInt(Picture.Height * FitScale))

            Case PictureStyle.Stretch
                ' Fill the whole window and stretch the picture.
                DrawnWidth = WindowWidth
                DrawnHeight = WindowHeight

            Case PictureStyle.Centered
                ' Drawn at its own size; a larger picture is cropped evenly on each side by
                ' the negative offset.
                DrawnWidth = Picture.Width
                DrawnHeight = Picture.Height

            Case Else
                ' Fill the window, and overflow the picture to each side.
                Dim FillScale As Double = Math.Max(WindowWidth / Picture.Width,
                                                  WindowHeight / Picture.Height)
                ' Ceiling stops rounding from leaving a one pixel gap. Example: 1000 by 500
                ' into 800 by 600 scales by 1.2 to 1200 by 600, starting 200 pixels left.
                DrawnWidth = Math.Max(1, CInt(Math.Ceiling(Picture.Width * FillScale)))
                DrawnHeight = Math.Max(1, CInt(Math.Ceiling(Picture.Height * FillScale)))
        End Select
        ' Centre the picture on both sides.

        Dim DrawnLeft As Integer = (WindowWidth - DrawnWidth) \ 2,
            DrawnTop As Integer = (WindowHeight - DrawnHeight) \ 2

        ' Create the new image, 32 bit so transparency shows.
        Dim NewPicture As New Bitmap(WindowWidth, WindowHeight, PixelFormat.Format32bppArgb)
        Using Canvas As Graphics = Graphics.FromImage(NewPicture)
            ' Make the backdrop the ground colour.
            Canvas.Clear(Ground)
            ' Draw the picture by high quality settings.

            Canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
            Canvas.PixelOffsetMode = PixelOffsetMode.HighQuality
            Using Attributes As New ImageAttributes
                ' The bicubic filter samples beyond the picture's edges. Mirroring stops those
                ' samples from fading the edges into a faint border.
                Attributes.SetWrapMode(WrapMode.TileFlipXY)
                Canvas.DrawImage(Picture, New Rectangle(DrawnLeft, DrawnTop, DrawnWidth, DrawnHeight), 0, 0,
                    Picture.Width, Picture.Height, GraphicsUnit.Pixel, Attributes)
            End Using
        End Using

        ' A new bitmap that the caller must dispose; Picture itself is left open.
        Return NewPicture
    End Function

    ''' <summary>Gives the picture style named Name, for example from the XML.
    ''' A name that does not name a style gives the Standard style.</summary>
    Public Shared Function Parse(Name As String) As PictureStyle
        Dim Style As PictureStyle
        ' TryParse also takes numbers and comma-joined names. IsDefined turns away any that
        ' name no single style.
        If [Enum].TryParse(Of PictureStyle)(If(Name, "").Trim, True, Style) AndAlso [Enum].IsDefined(GetType(PictureStyle), Style) Then Return Style
        Return Standard
    End Function
End Class
