Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports FenreVel
Imports Xunit

''' <summary>
''' FenreVel's colours and controls: a scheme derives its colours from a base colour, the main
''' colours of a picture are found, and the lane and the slide strip lay out their items.
''' </summary>
Public Class ControlsTests

    ''' <summary>Hue, saturation and lightness of a colour, read the way the library reads them.</summary>
    Private Shared Function Tone(Value As Color) As HslColor
        Return SuperColors.ToHSL(Value)
    End Function

    Private Shared Function HueGap(A As Double, B As Double) As Double
        Dim Gap As Double = Math.Abs(A - B) Mod 360.0
        Return If(Gap > 180.0, 360.0 - Gap, Gap)
    End Function

    <Fact>
    Public Sub SchemeDerivesItsColoursFromTheBaseHue()
        Dim Scheme As New ColorScheme(SchemeKind.Complementary, 200)
        Dim Primary As Color = Scheme.Shade(SchemeSlot.Primary, 0)
        Dim Complement As Color = Scheme.Shade(SchemeSlot.Complement, 0)
        Assert.Equal(255, Primary.A)
        Assert.InRange(HueGap(Tone(Primary).H, 200), 0, 2)
        Assert.InRange(Math.Abs(Tone(Primary).S - 0.65), 0, 0.02)
        Assert.InRange(Math.Abs(Tone(Primary).L - 0.45), 0, 0.02)
        ' The complement sits across the wheel: 200 + 180 wraps to 20.
        Assert.Equal(20.0, Scheme.HueOf(SchemeSlot.Complement), 6)
        Assert.InRange(HueGap(Tone(Complement).H, 20), 0, 2)
        ' Shades 1 and 2 are lighter than the base, 3 and 4 darker, each keeping the slot's hue.
        Dim Lightness As Double() = Enumerable.Range(0, 5).Select(Function(I) Tone(Scheme.Shade(SchemeSlot.Primary, I)).L).ToArray()
        Assert.True(Lightness(1) > Lightness(2) AndAlso Lightness(2) > Lightness(0) AndAlso Lightness(0) > Lightness(3) AndAlso Lightness(3) > Lightness(4))
        Assert.InRange(HueGap(Tone(Scheme.Shade(SchemeSlot.Primary, 4)).H, 200), 0, 4)
        ' A shade chosen to read on white does read on it.
        Assert.True(SuperColors.ContrastRatio(Scheme.Readable(SchemeSlot.Primary, Color.White), Color.White) >= 4.5)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Scheme.Shade(SchemeSlot.Primary, 5))
    End Sub

    <Fact>
    Public Sub CustomSchemeTakesItsPrimaryFromAStoredColour()
        Dim Scheme As New ColorScheme With {.Kind = SchemeKind.Custom}
        Dim Brick As Color = Color.FromArgb(180, 60, 40)
        Scheme.SetBase(SchemeSlot.Primary, Brick)
        ' The stored colour is shown as it is, and the scheme's hue follows it.
        Assert.Equal(Brick.ToArgb, Scheme.Shade(SchemeSlot.Primary, 0).ToArgb)
        Assert.InRange(HueGap(Scheme.Hue, Tone(Brick).H), 0, 0.001)
        ' A slot with no colour of its own borrows the primary's.
        Assert.Equal(Brick.ToArgb, Scheme.Shade(SchemeSlot.Secondary, 0).ToArgb)
        Assert.False(Scheme.IsOwn(SchemeSlot.Secondary))
        ' A gray keeps the hue the scheme had.
        Scheme.SetBase(SchemeSlot.Primary, Color.FromArgb(128, 128, 128))
        Assert.InRange(HueGap(Scheme.Hue, Tone(Brick).H), 0, 0.001)
        Assert.Equal(0.0, Scheme.Saturation, 3)
        ' Only a custom scheme holds colours.
        Dim Triad As New ColorScheme(SchemeKind.Triadic, 10)
        Assert.Throws(Of InvalidOperationException)(Sub() Triad.SetBase(SchemeSlot.Primary, Brick))
    End Sub

    ''' <summary>A picture of stripes: each colour with its share of the rows.</summary>
    Private Shared Function Striped(ParamArray Bands As (Colour As Color, Rows As Integer)()) As Bitmap
        Dim Picture As New Bitmap(80, Bands.Sum(Function(B) B.Rows))
        Using Drawer As Graphics = Graphics.FromImage(Picture)
            Dim Y As Integer = 0
            For Each Band In Bands
                Using Brush As New SolidBrush(Band.Colour)
                    Drawer.FillRectangle(Brush, 0, Y, Picture.Width, Band.Rows)
                End Using
                Y += Band.Rows
            Next
        End Using
        Return Picture
    End Function

    <Fact>
    Public Sub ImageColorsFindsTheMainColoursOfAPicture()
        ' Red over more rows than blue, with white and black that vote for nothing.
        Using Picture As Bitmap = Striped((Color.FromArgb(200, 30, 30), 50), (Color.FromArgb(30, 60, 200), 30), (Color.White, 10), (Color.Black, 10))
            Dim Found As List(Of Color) = ImageColors.Dominant(Picture, 4)
            Assert.Equal(2, Found.Count)
            Assert.InRange(HueGap(Tone(Found(0)).H, 0), 0, 3)
            Assert.InRange(HueGap(Tone(Found(1)).H, Tone(Color.FromArgb(30, 60, 200)).H), 0, 3)
            ' A scheme made from the picture takes the red as its primary and the blue as its
            ' secondary, their lightness held where a map can carry them.
            Dim Scheme As ColorScheme = ColorScheme.FromImage(Picture)
            Assert.Equal(SchemeKind.Custom, Scheme.Kind)
            Assert.InRange(HueGap(Tone(Scheme.BaseOf(SchemeSlot.Primary).Value).H, 0), 0, 3)
            Assert.InRange(HueGap(Tone(Scheme.BaseOf(SchemeSlot.Secondary).Value).H, Tone(Found(1)).H), 0, 3)
            Assert.Null(Scheme.BaseOf(SchemeSlot.Tertiary))
            Assert.InRange(Tone(Scheme.BaseOf(SchemeSlot.Primary).Value).L, 0.29, 0.61)
        End Using
    End Sub

    <Fact>
    Public Sub ImageColorsFallsBackToGraysForAPictureWithoutColour()
        Using Picture As Bitmap = Striped((Color.FromArgb(40, 40, 40), 40), (Color.FromArgb(200, 200, 200), 40))
            Dim Found As List(Of Color) = ImageColors.Dominant(Picture, 2)
            Assert.Equal(2, Found.Count)
            Assert.All(Found, Sub(C) Assert.True(C.R = C.G AndAlso C.G = C.B))
            Assert.Contains(Found, Function(C) Math.Abs(C.R - 40) <= 1)
            Assert.Contains(Found, Function(C) Math.Abs(C.R - 200) <= 1)
        End Using
    End Sub

    <Fact>
    Public Sub StretchableContainerLaysItsItemsAlongTheLane()
        Using Host As New Form With {.ClientSize = New Size(400, 100)}
            Dim Lane As New StretchableContainer With {.Bounds = New Rectangle(0, 0, 300, 40), .Minimum = 0, .Maximum = 100}
            Host.Controls.Add(Lane)
            Host.Show()
            Application.DoEvents()
            Dim Intro As New StretchItem(10, 30, "Intro"), Verse As New StretchItem(50, 60, "Verse")
            Assert.True(Lane.Add(Intro))
            Assert.True(Lane.Add(Verse))
            ' 300 pixels over 0 to 100 gives 3 pixels a unit; two pixels are kept top and bottom.
            Assert.Equal(Rectangle.FromLTRB(30, 2, 90, 38), Lane.ItemRect(Intro))
            Assert.Equal(Rectangle.FromLTRB(150, 2, 180, 38), Lane.ItemRect(Verse))
            ' Grips: the ends stretch, the middle moves, items added later are found first.
            Dim Grip As StretchGrip
            Assert.Same(Intro, Lane.HitTest(New Point(31, 20), Grip))
            Assert.Equal(StretchGrip.StartEdge, Grip)
            Assert.Same(Intro, Lane.HitTest(New Point(60, 20), Grip))
            Assert.Equal(StretchGrip.Body, Grip)
            Assert.Same(Verse, Lane.HitTest(New Point(179, 20), Grip))
            Assert.Equal(StretchGrip.FinishEdge, Grip)
            Assert.Null(Lane.HitTest(New Point(120, 20), Grip))
            ' An overlapping item is refused, and says why.
            Dim Why As String = ""
            AddHandler Lane.Refused, Sub(Item, Reason) Why = Reason
            Assert.False(Lane.Add(New StretchItem(25, 55)))
            Assert.Equal("It would overlap Intro.", Why)
            Assert.Equal("That would overlap Verse.", Lane.TryChange(Intro, 40, 55))
            ' A drag stops at the neighbour and keeps the item's length.
            Dim Changed As StretchItem = Nothing
            AddHandler Lane.ItemChanged, Sub(Item, Moved) Changed = Item
            Lane.SnapDistance = 0
            Lane.BeginDrag(Intro, StretchGrip.Body, 20)
            Lane.DragTo(70)
            Lane.EndDrag()
            Assert.Same(Intro, Changed)
            Assert.Equal(30.0, Intro.Start, 6)
            Assert.Equal(50.0, Intro.Finish, 6)
            ' Stretching an end stops at the shortest length allowed.
            Lane.MinimumLength = 5
            Lane.BeginDrag(Verse, StretchGrip.FinishEdge, 60)
            Lane.DragTo(10)
            Lane.EndDrag()
            Assert.Equal(55.0, Verse.Finish, 6)
        End Using
    End Sub

    <Fact>
    Public Sub SlideBoxLaysOutItsTabsAndOpenPanels()
        Using Host As New Form With {.ClientSize = New Size(900, 500)}
            Dim Box As New SlideBox()
            Host.Controls.Add(Box)
            Host.Show()
            Dim Notes As SlidePanel = Box.AddPanel("Notes")
            Dim Music As SlidePanel = Box.AddPanel("Music")
            Dim Help As SlidePanel = Box.AddPanel("Help", AtEnd:=True)
            Application.DoEvents()
            ' The first panel opens by itself: strip 20, panel 280 and grip 10.
            Assert.Equal(0, Box.SelectedIndex)
            Assert.Equal(310, Box.Width)
            Assert.Equal(DockStyle.Left, Box.Dock)
            Assert.Equal(Box.Height, Host.ClientSize.Height)
            Assert.True(Notes.Visible)
            Assert.False(Music.Visible)
            ' A second panel opens beside it, each at the narrower width, the first docked left.
            Box.ToggleOpen(1)
            Application.DoEvents()
            Assert.Equal({0, 1}, Box.OpenIndices.ToArray())
            Assert.Equal(20 + 220 + 220 + 10, Box.Width)
            Assert.Equal(220, Notes.Width)
            Assert.True(Music.Left >= Notes.Right)
            ' A panel that needs more room gets it.
            Music.MinWidth = 300
            Application.DoEvents()
            Assert.Equal(20 + 220 + 300 + 10, Box.Width)
            ' Arranged by caption, the same panels stay open at their new places.
            Box.Arrange({"Music", "Notes"}, {"Help"})
            Assert.Equal({"Music", "Notes"}, Box.TopCaptions())
            Assert.Equal({"Help"}, Box.EndCaptions())
            Assert.Same(Music, Box.Panels(0))
            Assert.Equal({0, 1}, Box.OpenIndices.ToArray())
            ' Closed down to the bare strip, or to one panel when collapsing is not allowed.
            Box.Collapse()
            Application.DoEvents()
            Assert.True(Box.IsCollapsed)
            Assert.Equal(30, Box.Width)
            Box.AllowCollapse = False
            Assert.Equal(0, Box.SelectedIndex)
            Box.RemovePanel(0)
            Assert.Equal(0, Box.SelectedIndex)
            Assert.Same(Notes, Box.Panels(0))
            Assert.True(Notes.Visible)
            Assert.False(Help.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub AWallpaperPanelShowsItsParentsTiledWallpaperAsTheParentLaysIt()
        ' A 20 by 20 tile, red on its left half and blue on its right.
        Using Tile As New Bitmap(20, 20), Parent As New Panel With {.Size = New Size(100, 100), .BackgroundImage = Tile},
              Pane As New WallpaperPanel With {.Bounds = New Rectangle(0, 0, 100, 100)}, Drawn As New Bitmap(100, 100)
            Using G = Graphics.FromImage(Tile)
                G.Clear(Color.Red)
                G.FillRectangle(Brushes.Blue, 10, 0, 10, 20)
            End Using
            Parent.Controls.Add(Pane)
            Using G = Graphics.FromImage(Drawn)
                WallpaperBackground.Paint(Pane, New PaintEventArgs(G, Pane.ClientRectangle), 0)
            End Using
            ' The second tile's right half is blue; stretched, that spot would be red.
            Assert.Equal(Color.Blue.ToArgb(), Drawn.GetPixel(35, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub FolderTreesCompareEntryByEntry()
        Dim Root As String = Path.Combine(Path.GetTempPath(), "fv-trees-" & Guid.NewGuid().ToString("N"))
        Try
            Dim Mine As String = Path.Combine(Root, "Mine"), Theirs As String = Path.Combine(Root, "Theirs")
            Directory.CreateDirectory(Path.Combine(Mine, "Sub"))
            Directory.CreateDirectory(Path.Combine(Theirs, "Sub"))
            For Each Pair In {(Path.Combine(Mine, "Sub", "a.txt"), #2024-01-02#), (Path.Combine(Theirs, "Sub", "a.txt"), #2024-01-01#),
                              (Path.Combine(Mine, "b.txt"), #2024-01-01#), (Path.Combine(Theirs, "b.txt"), #2024-01-01#),
                              (Path.Combine(Mine, "c.txt"), #2024-01-01#)}
                File.WriteAllText(Pair.Item1, "x")
                File.SetLastWriteTime(Pair.Item1, Pair.Item2)
            Next
            Directory.SetLastWriteTime(Path.Combine(Mine, "Sub"), #2024-02-01#)
            Directory.SetLastWriteTime(Path.Combine(Theirs, "Sub"), #2024-02-01#)
            Using Left As New FolderTreeView(), Right As New FolderTreeView()
                Left.StartFolderPath = Mine
                Right.StartFolderPath = Theirs
                Assert.Equal(4, Left.Items.Count)
                Left.Items.CompareTo(Right.Items)
                Dim Key As String = Path.Combine("Sub", "a.txt")
                Assert.Equal(FolderTreeItem.StatusTypes.Newer, Left.Items(Key).Status)
                Assert.Equal(FolderTreeItem.StatusTypes.Older, Right.Items(Key).Status)
                Assert.Equal(FolderTreeItem.StatusTypes.Match, Left.Items("b.txt").Status)
                Assert.Equal(FolderTreeItem.StatusTypes.Match, Left.Items("Sub").Status)
                Assert.Equal(FolderTreeItem.StatusTypes.NoMatch, Left.Items("c.txt").Status)
                Assert.True(Left.Items("Sub").IsFolder)
            End Using
        Finally
            If Directory.Exists(Root) Then Directory.Delete(Root, True)
        End Try
    End Sub

    <Fact>
    Public Sub HtmlBoxSaysWhyItsEditorCannotStartAndKeepsWorking()
        Using Host As New Form With {.ClientSize = New Size(500, 300)}
            Dim Box As New HtmlBox With {.Dock = DockStyle.Fill}
            Host.Controls.Add(Box)
            Host.Show()
            ' The browser engine cannot start here; the box says so instead of failing.
            Dim Waited As Task = Box.WhenReady()
            Dim Until As Date = Date.Now.AddSeconds(10)
            Do While Not Waited.IsCompleted AndAlso Date.Now < Until
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            Assert.True(Waited.IsFaulted)
            Assert.NotEqual("", Box.StartupError)
            ' Settings that reach for the editor's own stylesheet still work.
            Assert.Contains("blockquote", HtmlBox.DefaultStylesheet)
            Box.Support = TextSupport.Plain
            Box.Html = "<p>Kept</p>"
            Assert.Equal("<p>Kept</p>", Box.Html)
            Assert.False(Box.Modified)
        End Using
    End Sub

End Class
