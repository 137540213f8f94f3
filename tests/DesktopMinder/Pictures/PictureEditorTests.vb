Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The picture viewer and editor and its operations, as a user reaches them: a PNG opened
''' in a view, its Edit tab, a right-click on the picture and the menu's entries.
''' </summary>
Public Class PictureEditorTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder, window and
    ''' answered hooks, and Dispose puts them away after it.
    ''' </summary>
    Private ReadOnly Try_ As New PictureTry

    Public Sub Dispose() Implements IDisposable.Dispose
        Try_.Dispose()
    End Sub

    ''' <summary>What the settings dialog of an operation is answered with, by setting name.</summary>
    Private Shared Sub Answering(ParamArray Pairs As Object())
        ' Stands in for an operation's settings dialog, and returning True answers it as OK. The
        ' function stays in place until PictureTry's Dispose clears it, so every later operation
        ' in a test gets the same answers unless Answering is called again. A name that is not
        ' among the operation's settings makes First throw.
        Operations.AnswerFor = Function(Op As Operation)
                                   ' Step 2 walks the pairs: with ("With", Lime, "Tolerance",
                                   ' 12.0), indexes 0 and 2 are names and 1 and 3 are their
                                   ' values.
                                   For Index As Integer = 0 To Pairs.Length - 1 Step 2
                                       Dim Named As String = CStr(Pairs(Index))
                                       Op.Settings.First(Function(One) One.Name = Named).Value = Pairs(Index + 1)
                                   Next
                                   Return True
                               End Function
    End Sub

    <Fact>
    Public Sub APictureIsEditedUndoneAndWritten()
        Dim File As String = Try_.Made("try.png")
        Dim Doc As Document_Image = Try_.Edited(File)
        ' An empty Refused means the Edit tab took this PNG for editing.
        Assert.Equal("", Doc.Refused)

        PictureTry.Click(Doc, New Point(25, 5), "The whole picture", "Invert the Colors")
        ' Blue (0, 0, 255) inverts to (255, 255, 0), at a pixel in the blue half.
        Assert.Equal(Color.FromArgb(255, 255, 255, 0).ToArgb(), PictureTry.Pixel(Doc, 5, 5).ToArgb())
        Assert.True(Doc.Undo())
        Assert.Equal(PictureTry.Blue.ToArgb(), PictureTry.Pixel(Doc, 5, 5).ToArgb())

        ' Inverted again, so that SaveDocument has a change to write.
        PictureTry.Click(Doc, New Point(25, 5), "The whole picture", "Invert the Colors")
        ' The drive has a Recycle Bin, so nothing is asked (No would put the changes away) and
        ' the file as it was goes to the bin.
        SaveAsking.Answering = Function(D) DialogResult.No
        Assert.True(Doc.SaveDocument())
        Assert.False(Doc.IsDirty)
        ' The file as it stood before gets " (before changes)" after its name in the bin's restore
        ' path.
        Assert.Contains(RecycleBin.Items(), Function(E) E.RestoreTo = Path.Combine(Try_.Folder, "try (before changes).png"))
        Using Written As New Bitmap(File)
            ' (5,5) was blue and inverts to yellow; (25,5) was red and inverts to cyan (0, 255,
            ' 255).
            Assert.Equal(Color.FromArgb(255, 255, 255, 0).ToArgb(), Written.GetPixel(5, 5).ToArgb())
            Assert.Equal(Color.FromArgb(255, 0, 255, 255).ToArgb(), Written.GetPixel(25, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub TheWholePictureIsChanged()
        Dim Doc As Document_Image = Try_.Edited(Try_.Made("try.png"))
        ' Each case clicks its menu path at (25,5), checks the result and then undoes it, so every
        ' case starts from the made picture. The check after the last case confirms that the undos
        ' brought it back.
        Dim Did = Sub(Expect As Action, Captions As String())
                      PictureTry.Click(Doc, New Point(25, 5), Captions)
                      Expect()
                      Assert.True(Doc.Undo())
                  End Sub

        Did(Sub()
                Dim Gray As Color = PictureTry.Pixel(Doc, 5, 5), Grayer As Color = PictureTry.Pixel(Doc, 25, 5)
                ' Gray keeps R = G = B. The pixel from the red half comes out lighter than the one
                ' from the blue half.
                Assert.True(Gray.R = Gray.G AndAlso Gray.G = Gray.B AndAlso Grayer.R = Grayer.B AndAlso Grayer.R > Gray.R)
            End Sub, {"The whole picture", "Make Gray"})
        Did(Sub()
                ' Flipped across the 40-pixel width, red from the right edge lands at x 5 and blue
                ' from the left edge at x 39.
                Assert.Equal(PictureTry.Red.ToArgb(), PictureTry.Pixel(Doc, 5, 5).ToArgb())
                Assert.Equal(PictureTry.Blue.ToArgb(), PictureTry.Pixel(Doc, 39, 5).ToArgb())
            End Sub, {"The whole picture", "Flip", "Left to Right"})
        Did(Sub()
                ' A 40 x 30 picture turned becomes 30 x 40. Turned right, the blue left half
                ' becomes the top rows, so (5,5) is blue, and (5,35) comes from red at (35,24).
                Assert.Equal(New Size(30, 40), Doc.Picture.Size)
                Assert.Equal(PictureTry.Blue.ToArgb(), PictureTry.Pixel(Doc, 5, 5).ToArgb())
                Assert.Equal(PictureTry.Red.ToArgb(), PictureTry.Pixel(Doc, 5, 35).ToArgb())
            End Sub, {"The whole picture", "Turn", "Right"})
        Did(Sub()
                Assert.Equal(New Size(30, 40), Doc.Picture.Size)
                ' Turned left, (5,5) comes from (34,5) in the red right half.
                Assert.Equal(PictureTry.Red.ToArgb(), PictureTry.Pixel(Doc, 5, 5).ToArgb())
            End Sub, {"The whole picture", "Turn", "Left"})
        ' The Size answer of 50 halves 40 x 30 to 20 x 15.
        Answering("Size", 50.0)
        Did(Sub() Assert.Equal(New Size(20, 15), Doc.Picture.Size), {"The whole picture", "Resize"})
        Answering("Brightness", 50.0)
        ' Brightened, the blue pixel's red channel rises above 0 while its blue stays at 255.
        Did(Sub() Assert.True(PictureTry.Pixel(Doc, 5, 5).R > 0 AndAlso PictureTry.Pixel(Doc, 5, 5).B = 255), {"The whole picture", "Brightness and Contrast"})
        ' After every undo, the pixel in the blue half is the made blue again.
        Assert.Equal(PictureTry.Blue.ToArgb(), PictureTry.Pixel(Doc, 5, 5).ToArgb())
    End Sub

    <Fact>
    Public Sub APictureWithoutAResolutionIsResizedAndCroppedToASize()
        ' A BMP tells no resolution: Mono reads it as 0 x 0 dpi.
        Dim File As String = Path.Combine(Try_.Folder, "plain.bmp")
        Using Made As New Bitmap(Try_.Made("try.png"))
            ' A BMP copy of the same 40 x 30 picture, so the results below match those of the PNG.
            Made.Save(File, Imaging.ImageFormat.Bmp)
        End Using
        Dim Doc As Document_Image = Try_.Edited(File)
        Answering("Size", 50.0)
        ' "That could not be done to this picture." is answered, so a refusal fails the test.
        Using New Workbench.Answering(DialogResult.OK)
            PictureTry.Click(Doc, New Point(25, 5), "The whole picture", "Resize")
            ' The resize goes through without a resolution too: 50 gives 20 x 15.
            Assert.Equal(New Size(20, 15), Doc.Picture.Size)
            ' The Crop tab's size, scaled to: the frame held square, the crop made 170 x 170.
            DirectCast(Doc.CropPullout.Panels.Last().Controls(0), CropSidebar).Choose("Facebook: Profile (170 x 170)")
            PictureTry.Click(Doc, New Point(5, 5), "Crop")
            ' The size chosen on the Crop tab wins over the picture's own 20 x 15.
            Assert.Equal(New Size(170, 170), Doc.Picture.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ASelectionIsMadeGrownAndWorkedOn()
        Dim Doc As Document_Image = Try_.Edited(Try_.Made("try.png"))
        ' Tolerance 12 is the one answer both selecting operations below use.
        Answering("Tolerance", 12.0)
        ' Like this: both blues; this patch: the blue half alone.
        PictureTry.Click(Doc, New Point(5, 5), "Select All Like This")
        ' 600 is the 20 x 30 blue half and 36 is the 6 x 6 blue square in the red half.
        Assert.Equal(600 + 36, Doc.Chosen.Count())
        PictureTry.Click(Doc, New Point(5, 5), "The selection", "Select Nothing")
        ' Select Nothing leaves no selection at all, not an empty one.
        Assert.Null(Doc.Chosen)
        PictureTry.Click(Doc, New Point(5, 5), "Select This Patch")
        ' The patch is only the connected blue half, without the square.
        Assert.Equal(New Rectangle(0, 0, 20, 30), Doc.Chosen.Bounds())

        Answering("By", 5.0)
        ' Grow by 5 widens the patch to 25. It stays at 0 and 30 high because the picture ends
        ' there.
        PictureTry.Click(Doc, New Point(5, 5), "The selection", "Grow")
        Assert.Equal(New Rectangle(0, 0, 25, 30), Doc.Chosen.Bounds())
        PictureTry.Click(Doc, New Point(5, 5), "The selection", "Shrink")
        ' Shrink by the same 5 is taken from every side, borders included. So 25 x 30 at (0,0)
        ' becomes 15 x 20 at (5,5), which is not the patch from before Grow.
        Assert.Equal(New Rectangle(5, 5, 15, 20), Doc.Chosen.Bounds())
        PictureTry.Click(Doc, New Point(10, 10), "The selection", "Select Everything Else")
        ' The 1200 pixels less the 15 x 20 patch leave 900.
        Assert.Equal(1200 - 15 * 20, Doc.Chosen.Count())
        Assert.True(Doc.Chosen.Contains(New Point(2, 2)) AndAlso Not Doc.Chosen.Contains(New Point(10, 10)))
        ' Inverted again, the selection is the 15 x 20 patch, and the operations below work inside
        ' it.
        PictureTry.Click(Doc, New Point(2, 2), "The selection", "Select Everything Else")

        ' What is done to a selection is done inside it alone.
        Answering("Color", Color.Lime)
        PictureTry.Click(Doc, New Point(10, 10), "The selection", "Fill With")
        Assert.Equal(Color.Lime.ToArgb(), PictureTry.Pixel(Doc, 10, 10).ToArgb())
        ' (2,2) lies outside the selection and keeps its blue.
        Assert.Equal(PictureTry.Blue.ToArgb(), PictureTry.Pixel(Doc, 2, 2).ToArgb())
        PictureTry.Click(Doc, New Point(10, 10), "The selection", "Make See-Through")
        Assert.Equal(0, PictureTry.Pixel(Doc, 10, 10).A)
        ' (25,5) is outside the selection and stays opaque.
        Assert.Equal(255, PictureTry.Pixel(Doc, 25, 5).A)
        PictureTry.Click(Doc, New Point(10, 10), "The selection", "Crop to It")
        Assert.Equal(New Size(15, 20), Doc.Picture.Size)
        ' Only Fill With, Make See-Through and Crop to It are counted; selecting is not a change.
        Assert.Equal(3, Doc.Changes)
    End Sub

    <Fact>
    Public Sub AColorIsReplacedOrMadeSeeThroughWhereverItIs()
        Dim Doc As Document_Image = Try_.Edited(Try_.Made("try.png"))
        ' Both settings are given in one answer, and Replace With uses both.
        Answering("With", Color.Lime, "Tolerance", 12.0)
        PictureTry.Click(Doc, New Point(5, 5), "Replace With")
        Assert.Equal(Color.Lime.ToArgb(), PictureTry.Pixel(Doc, 5, 5).ToArgb())
        ' (32,12) is in the blue square, which is replaced too although it is not joined to the
        ' blue half.
        Assert.Equal(Color.Lime.ToArgb(), PictureTry.Pixel(Doc, 32, 12).ToArgb())
        ' Red is beyond tolerance 12 of blue and is left as it was.
        Assert.Equal(PictureTry.Red.ToArgb(), PictureTry.Pixel(Doc, 25, 5).ToArgb())
        Answering("Tolerance", 12.0)
        PictureTry.Click(Doc, New Point(25, 5), "Make See-Through")
        Assert.Equal(0, PictureTry.Pixel(Doc, 25, 5).A)
        ' The square is lime now, not red, so it stays opaque.
        Assert.Equal(255, PictureTry.Pixel(Doc, 32, 12).A)
    End Sub

    <Fact>
    Public Sub ACropFrameHeldToARatioCropsThePicture()
        Dim Doc As Document_Image = Try_.Edited(Try_.Made("try.png"))
        Answering("Tolerance", 12.0)
        ' The patch is the 20 x 30 blue half.
        PictureTry.Click(Doc, New Point(5, 5), "Select This Patch")
        ' Stands in for the crop dialog and chooses a 1:1 ratio.
        CropDialog.AnswerFor = Function(Choice As CropChoice)
                                   Choice.Kind = CropKind.Ratio : Choice.Ratio = "1:1"
                                   Return True
                               End Function
        PictureTry.Click(Doc, New Point(5, 5), "The selection", "Crop to a Ratio or Size")
        ' The frame stands over the selection, held square; its menu crops.
        PictureTry.Click(Doc, New Point(5, 5), "Crop")
        ' Held square over the 20 x 30 selection, the frame is 20 x 20.
        Assert.Equal(New Size(20, 20), Doc.Picture.Size)
    End Sub

    <Fact>
    Public Sub LayersAnAdjusterAndTagsAreAcceptedIntoTheFile()
        Dim File As String = Try_.Made("try.png")
        Dim Doc As Document_Image = Try_.Edited(File)
        ' A copy of the layer, its colours inverted, seen through at half strength.
        Assert.True(Doc.DuplicateLayer(Doc.ActiveLayerId))
        PictureTry.Click(Doc, New Point(25, 5), "Background copy", "Invert the Colors")
        Assert.True(Doc.SetOpacity(Doc.ActiveLayerId, 0.5))
        ' The Exposure tab of the pullout, its slider moved and applied.
        Doc.CropPullout.OpenOnly({Doc.CropPullout.Panels.ToList().FindIndex(Function(P) P.Caption = "Exposure")})
        ' Lets the opened panel build its controls before the walk looks for them.
        Application.DoEvents()
        Dim Exposure As Object = Nothing
        ' Walks the control tree from the host, depth first, for a control whose type is named
        ' ExposureSidebar. It is held as Object, so Put and PressApplyNow are called late bound.
        Dim Walk As Action(Of Control) = Sub(C) If C.GetType().Name = "ExposureSidebar" Then Exposure = C Else For Each K As Control In C.Controls : Walk(K) : Next
        Walk(Try_.Host)
        Exposure.Put("Exposure", 2.0)
        Application.DoEvents()
        Assert.True(Exposure.PressApplyNow())
        ' Given the file's tags, the asker returns a copy with the Title set.
        PictureTagsDialog.Asker = Function(W, Name, Tags)
                                      Dim Edited As New Dictionary(Of String, String)(Tags)
                                      Edited(PictureTags.Title) = "Sunset"
                                      Return Edited
                                  End Function
        Doc.TagsWith.PerformClick()
        Assert.Equal("Sunset", Doc.CurrentTags()(PictureTags.Title))
        ' Counted as five: the duplicate, the inversion, the opacity, the exposure and the tags.
        Assert.Equal(5, Doc.Changes)

        ' The publishing question is answered with Accept.
        Publishing.Decide = Function(W, Choice) Publishing.Decision.Accept
        Doc.AcceptWith.PerformClick()
        ' Accepting leaves a folder named after the file with ".edit" added.
        Assert.True(Directory.Exists(File & ".edit"))
        Using Written As New Bitmap(File)
            Dim Mixed As Color = Written.GetPixel(5, 5)
            ' The inverted copy over blue at half strength, after the exposure, gives a red
            ' channel well between 0 and 255.
            Assert.InRange(CInt(Mixed.R), 100, 200)
        End Using
        ' Opened again, the title is read back from the written file.
        Assert.Equal("Sunset", Try_.Opened(File).CurrentTags()(PictureTags.Title))
    End Sub

    <Fact>
    Public Sub AFileChangedElsewhereIsKeptBesideWhenWrittenOver()
        Dim File As String = Try_.Made("try.png")
        Dim Doc As Document_Image = Try_.Edited(File)
        PictureTry.Click(Doc, New Point(25, 5), "The whole picture", "Make Gray")
        ' Moving the write time five minutes back makes the file look changed since it was opened.
        IO.File.SetLastWriteTimeUtc(File, Date.UtcNow.AddMinutes(-5))
        ' On a drive with no Recycle Bin, writing over the file is asked first: Yes.
        SaveAsking.BinlessFor = Function(P) True
        ' With binning off, the earlier file has to stay in the folder, where the search below
        ' finds it.
        Document_Image.Binning = False
        SaveAsking.Answering = Function(D) DialogResult.Yes
        Assert.True(Doc.SaveDocument())
        ' Any try*.png other than the file itself is the kept copy, and there must be exactly one.
        Dim Kept As String() = Directory.GetFiles(Try_.Folder, "try*.png").Where(Function(P) P <> File).ToArray()
        Assert.Single(Kept)
        Using Before As New Bitmap(Kept(0))
            ' The kept copy holds the picture as first made, blue at (5,5), not the gray.
            Assert.Equal(PictureTry.Blue.ToArgb(), Before.GetPixel(5, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub PicturesThatCannotBeWrittenBackAreNotEdited()
        Dim Deep As String = Path.Combine(Try_.Folder, "deep.png")
        Using Picture As New ImageMagick.MagickImage(ImageMagick.MagickColors.Red, 4, 4)
            Picture.Depth = 16
            ' 16 bits per channel, written as Png48.
            Picture.Write(Deep, ImageMagick.MagickFormat.Png48)
        End Using
        Dim Posing As String = Path.Combine(Try_.Folder, "posing.jpg")
        ' A PNG under a .jpg name.
        IO.File.Copy(Try_.Made("real.png"), Posing)
        Dim Icon As String = Path.Combine(Try_.Folder, "icon.ico")
        IO.File.Copy(Try_.Made("icon.png"), Icon)
        ' Each is shown, but its Edit tab edits nothing and says why.
        For Each Refused As (Path As String, Why As String) In {(Deep, "more color depth"), (Posing, "really a PNG"), (Icon, "icon holds several pictures")}
            Dim Doc As Document_Image = Try_.Edited(Refused.Path)
            ' Refused names the reason, and with no Layers there is nothing for the editor to work
            ' on.
            Assert.Contains(Refused.Why, Doc.Refused)
            Assert.Null(Doc.Layers)
        Next
    End Sub

End Class
