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

        Dim viwWidth As Integer = Window.Width, viwHeight As Integer = Window.Height

        Dim cloWidth As Integer, cloHeight As Integer

        ' First get the size the picture is drawn at.
        Select Case Style
            Case PictureStyle.Fit
                ' Show the whole picture in the window, keeping its proportions.
                Dim mulFitting As Double = Math.Min(viwWidth / Picture.Width,
                                                    viwHeight / Picture.Height)
                ' Example: 1000 by 500 into 800 by 600 scales by 0.8 to 800 by 400, 100 pixels
                ' down. Max keeps a very thin picture at least one pixel wide.
                cloWidth = Math.Max(1, CInt(Picture.Width * mulFitting))
                cloHeight = Math.Max(1, CInt(Picture.Height * mulFitting))

            Case PictureStyle.Stretch
                ' Fill the whole window and stretch the picture.
                cloWidth = viwWidth
                cloHeight = viwHeight

            Case PictureStyle.Centered
                ' Drawn at its own size; a larger picture is cropped evenly on each side by
                ' the negative offset.
                cloWidth = Picture.Width
                cloHeight = Picture.Height

            Case Else
                ' Fill the window, and overflow the picture to each side.
                Dim mulScale As Double = Math.Max(viwWidth / Picture.Width,
                                                  viwHeight / Picture.Height)
                ' Ceiling stops rounding from leaving a one pixel gap. Example: 1000 by 500
                ' into 800 by 600 scales by 1.2 to 1200 by 600, starting 200 pixels left.
                cloWidth = Math.Max(1, CInt(Math.Ceiling(Picture.Width * mulScale)))
                cloHeight = Math.Max(1, CInt(Math.Ceiling(Picture.Height * mulScale)))
        End Select
        ' Centre the picture on both sides.

        Dim siwWidth As Integer = (viwWidth - cloWidth) \ 2,
            siwHeight As Integer = (viwHeight - cloHeight) \ 2

        ' Create the new image, 32 bit so transparency shows.
        Dim viwNew As New Bitmap(viwWidth, viwHeight, PixelFormat.Format32bppArgb)
        Using givNew As Graphics = Graphics.FromImage(viwNew)
            ' Make the backdrop the ground colour.
            givNew.Clear(Ground)
            ' Draw the picture by high quality settings.

            givNew.InterpolationMode = InterpolationMode.HighQualityBicubic
            givNew.PixelOffsetMode = PixelOffsetMode.HighQuality
            Using imaAttr As New ImageAttributes
                ' The bicubic filter samples beyond the picture's edges. Mirroring stops those
                ' samples from fading the edges into a faint border.
                imaAttr.SetWrapMode(WrapMode.TileFlipXY)
                givNew.DrawImage(Picture, New Rectangle(siwWidth, siwHeight, cloWidth, cloHeight), 0, 0,
                    Picture.Width, Picture.Height, GraphicsUnit.Pixel, imaAttr)
            End Using
        End Using

        ' A new bitmap that the caller must dispose; Picture itself is left open.
        Return viwNew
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
