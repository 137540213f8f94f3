Imports System.Drawing
Imports System.IO
Imports DesktopMinder
Imports Xunit

''' <summary>
''' What a picture's menu does to its file: Convert to another kind, an icon, Convert with
''' options, Set as Desktop Background.
''' </summary>
Public Class PictureFileTests
    Implements IDisposable

    Private ReadOnly Try_ As New PictureTry

    Public Sub Dispose() Implements IDisposable.Dispose
        Try_.Dispose()
    End Sub

    Private Shared Function Written(FullPath As String) As Boolean
        ' Pumps messages, for up to 20 seconds, until the file exists and has some bytes, because
        ' the conversion can finish after the click returns.
        PictureTry.Pumped(Function() File.Exists(FullPath) AndAlso New FileInfo(FullPath).Length > 0)
        ' Only existence is returned, so an empty file that is left when the wait ends still
        ' counts as written.
        Return File.Exists(FullPath)
    End Function

    <Fact>
    Public Sub APictureIsConvertedToAJpegAndAnIcon()
        Dim Doc As Document_Image = Try_.Opened(Try_.Made("try.png"))
        ' The converted file is written beside the source, with the same name and the new
        ' extension.
        PictureTry.Click(Doc, New Point(5, 5), "Convert to", "JPEG (.jpg)")
        Dim Jpeg As String = Path.Combine(Try_.Folder, "try.jpg")
        Assert.True(Written(Jpeg))
        Using Read As New ImageMagick.MagickImage(Jpeg)
            Assert.Equal(ImageMagick.MagickFormat.Jpeg, Read.Format)
            ' The converted picture keeps the source's width of 40.
            Assert.Equal(40UI, Read.Width)
        End Using

        PictureTry.Click(Doc, New Point(5, 5), "Convert to", "Icon (.ico)")
        Dim Icon As String = Path.Combine(Try_.Folder, "try.ico")
        Assert.True(Written(Icon))
        Using Read As New ImageMagick.MagickImageCollection(Icon)
            Assert.Equal(ImageMagick.MagickFormat.Ico, Read(0).Format)
        End Using
        ' Decoded gives the largest image in the icon. At an eighth of its width and half its
        ' height, the pixel lies in the blue left half whatever its size.
        Using Largest As Image = Document_Image.Decoded(Icon)
            Assert.Equal(PictureTry.Blue.ToArgb(), CType(Largest, Bitmap).GetPixel(Largest.Width \ 8, Largest.Height \ 2).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ConvertWithOptionsWritesWhatWasChosen()
        Dim Doc As Document_Image = Try_.Opened(Try_.Made("try.png"))
        ConvertOptions.AnswerFor = Function(Plan As ConvertPlan)
                                       ' GIF, made gray, with both marks set. Only the grayness of
                                       ' a pixel is checked.
                                       Plan.Extension = ".gif" : Plan.Grayscale = True : Plan.VisibleMark = "Minder" : Plan.HiddenMark = "Minder"
                                       Return True
                                   End Function
        PictureTry.Click(Doc, New Point(5, 5), "Convert to", "Options")
        Dim Gif As String = Path.Combine(Try_.Folder, "try.gif")
        Assert.True(Written(Gif))
        Using Read As New Bitmap(Gif)
            Dim Gray As Color = Read.GetPixel(5, 5)
            Assert.True(Gray.R = Gray.G AndAlso Gray.G = Gray.B)
        End Using
    End Sub

    <Fact>
    Public Sub APictureBecomesItsDesktopsBackground()
        Dim Tabs As New Desktop_Tabs With {.Dock = Windows.Forms.DockStyle.Fill}
        Try_.Window.Controls.Add(Tabs)
        Try_.Window.Show()
        ' A desktop whose folder is the try folder, so the picture is opened below in that
        ' desktop's own view.
        Dim Desk As Desktop_General = Tabs.AddDesktop("Pictures", "", Try_.Folder, "")
        Tabs.SelectedTab = Desk
        Dim File As String = Try_.Made("try.png")
        Dim Doc As Document_Image = Try_.Opened(File, Desk.PrimaryView)
        PictureTry.Click(Doc, New Point(5, 5), "Set as Desktop Background")
        ' The desktop keeps the picture's full path as its background's name.
        Assert.Equal(File, Desk.BackgroundImageName)
        Assert.NotNull(Desk.BackgroundImage)
    End Sub

End Class
