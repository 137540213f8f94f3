Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' The desktops: made on the + page, renamed, closed and deleted from the
''' tab menu, their panes and folders, their Desktop Settings, and an unsaved picture kept across
''' a restart. Each test runs in a home of its own (Minder) with the window as the start makes it.
''' </summary>
Public Class DesktopTests

    ''' <summary>
    ''' A desktop's whole life from the + page: it is made with a typed title, description, folder
    ''' and colour, then renamed and closed. It is offered again as a previous entry that keeps its
    ''' settings, and once deleted it leaves only the start's Home desktop.
    ''' </summary>
    <Fact>
    Public Sub APlusPageDesktopIsRenamedClosedOfferedAgainAndDeleted()
        ' Leaving the Using block closes the window, puts the environment back and removes the
        ' temporary home and its registry key, so nothing made here reaches the next test.
        Using Place As New Minder()
            ' Window() makes and shows the main window on its first call and waits out the start's
            ' progress box; Tabs then finds the control named Desktops anywhere under it.
            Dim Strip As Desktop_Tabs = Minder.Tabs(Place.Window())
            Dim Folder As String = Path.Combine(Place.Home, "Work")
            ' Single proves the strip holds exactly one + page.
            Dim Plus As Desktop_Add = Strip.TabPages.OfType(Of Desktop_Add)().Single()
            Strip.SelectedTab = Plus
            Dim Title As ComboBox = DirectCast(Plus.Controls("cmb_DesktopTitle"), ComboBox)
            ' The program's templates are offered, each with its folder beside Desktop and its picture.
            Dim Internet As DesktopDefinition = Title.Items.OfType(Of DesktopDefinition)().Single(Function(D) D.Title = "Internet")
            ' With the Desktop folder at Home\Desktop, the Internet template's folder lies beside
            ' it in Home. Its picture is given by the bare name, with no folder.
            Assert.Equal((Path.Combine(Place.Home, "Desktop (Internet)"), "Desktop (Internet)"), (Internet.DesktopPath, Internet.BackgroundImagePath))
            ' The selection is cleared first, so the typed title is a new desktop's and not a
            ' template's entry.
            Title.SelectedIndex = -1
            Title.Text = "Work"
            ' The page has one multiline box, for the description, and one single-line box, for
            ' the folder; Single proves each of them is alone.
            Plus.Controls.OfType(Of TextBox)().Single(Function(B) B.Multiline).Text = "Things to do"
            Plus.Controls.OfType(Of TextBox)().Single(Function(B) Not B.Multiline).Text = Folder
            ' The colour shows up later as the desktop's BackgroundImageName, through
            ' DesktopDefinition.ColorName.
            Plus.UseColor(Color.Teal)
            DirectCast(Plus.Controls("cmd_AddDesktop"), Button).PerformClick()
            ' The new desktop becomes the selected tab; IsType both checks its type and hands it
            ' back cast.
            Dim Made As Desktop_General = Assert.IsType(Of Desktop_General)(Strip.SelectedTab)
            Assert.Equal(("Work", Folder), (Made.Title, Made.DesktopFolderPath))
            Assert.True(Made.Visible)
            Dim Why As String = ""
            ' Why is filled in by Rename, so only the refused call leaves a reason in it.
            Assert.True(Strip.Rename(Made, "Office", Why))
            ' Home is the start's own desktop, so the name is taken and the rename is refused.
            Assert.False(Strip.Rename(Made, "Home", Why))
            Assert.Equal("There is already a desktop called Home.", Why)
            Assert.True(Strip.CloseDesktop(Made))
            ' Closing finishes on the message loop, so messages are pumped, for up to 30 seconds,
            ' until the page is disposed.
            Assert.True(Minder.Pumped(Function() Made.IsDisposed))
            ' Put away with its settings in its folder, the + page offers it again under its new name.
            Strip.SelectedTab = Plus
            Title.SelectedIndex = -1
            ' Single proves exactly one previous desktop is offered, the one just closed.
            Title.SelectedItem = Title.Items.OfType(Of DesktopDefinition)().Single(Function(D) D.IsPrevious)
            DirectCast(Plus.Controls("cmd_AddDesktop"), Button).PerformClick()
            Dim Again As Desktop_General = Assert.IsType(Of Desktop_General)(Strip.SelectedTab)
            ' Each value comes back from the settings kept in its folder: the title after the
            ' rename, the description, the folder and the colour's name.
            Assert.Equal(("Office", "Things to do", Folder, DesktopDefinition.ColorName(Color.Teal)), (Again.Title, Again.Description, Again.DesktopFolderPath, Again.BackgroundImageName))
            ' Shown again, the page holds the entry it shows, not the folder of the desktop just made.
            Strip.SelectedTab = Plus
            ' The folder box shows the folder of the template whose title is in the box's text.
            Assert.Equal(Title.Items.OfType(Of DesktopDefinition)().Single(Function(D) D.Title = Title.Text).DesktopPath, Plus.Controls.OfType(Of TextBox)().Single(Function(B) Not B.Multiline).Text)
            ' Deleting, unlike closing, leaves nothing behind to be offered again.
            Assert.True(Strip.DeleteDesktop(Again, True))
            Assert.True(Minder.Pumped(Function() Again.IsDisposed))
            Strip.SelectedTab = Plus
            Assert.DoesNotContain(Title.Items.OfType(Of DesktopDefinition)(), Function(D) D.IsPrevious)
            Assert.Equal({"Home"}, Place.Desktops().Select(Function(D) D.Title))
        End Using
    End Sub

    ''' <summary>
    ''' A folder laid on the Desktop is opened as a launcher, pinned and made a desktop; after a
    ''' restart both desktops are back and the pin is kept.
    ''' </summary>
    <Fact>
    Public Sub AFolderOnTheDesktopOpensAsAPinnedPaneAndBecomesADesktop()
        Using Place As New Minder()
            Dim Projects As String = Path.Combine(Place.Desktop, "Projects")
            Directory.CreateDirectory(Projects)
            File.WriteAllText(Path.Combine(Projects, "plan.txt"), "Plan")
            Dim Home As Desktop_General = Place.Desktops().Single()
            ' AllPanes can hold Nothing entries, so they are passed over before the name is read.
            Dim Items As FileViewer = Home.AllPanes.First(Function(P) P IsNot Nothing AndAlso P.Name = "DesktopItems")
            ' The pane lays out its items on the message loop, so the folder's tile appears only
            ' after pumping.
            Assert.True(Minder.Pumped(Function() Items.LaidPaths.Contains(Projects)))
            Home.OpenLauncher(Projects)
            Home.Pin(Projects, True)
            ' The new desktop takes its title from the folder's name and becomes the selected tab.
            Dim Made As Desktop_General = Minder.Tabs(Place.Window()).NewDesktopFor(Projects)
            Assert.Equal("Projects", Made.Title)
            Assert.Same(Made, Minder.Tabs(Place.Window()).SelectedTab)
            ' Closed disposes the window; the next Desktops() call builds a new one, as a fresh
            ' start would, from what was saved.
            Place.Closed()
            ' Both desktops come back at the next start, Home with its pinned folder.
            Assert.Equal({"Home", "Projects"}, Place.Desktops().Select(Function(D) D.Title))
            ' Index 0 is Home, by the order asserted just above.
            Assert.True(Place.Desktops()(0).IsPinned(Projects))
        End Using
    End Sub

    <Fact>
    Public Sub AFolderMadeADesktopKeepsTheDescriptionAndPictureItsFolderHolds()
        ' A folder whose Desktop.dmini already holds a description and a colour is read by
        ' NewDesktopFor, and the file is not emptied afterwards.
        Using Place As New Minder()
            Dim Folder As String = Path.Combine(Place.Home, "Garden")
            Directory.CreateDirectory(Folder)
            Dim Kept As New IniFile(Path.Combine(Folder, "Desktop.dmini"))
            Kept("Desktop", "Description") = "Seeds and beds"
            Kept("Desktop", "Background") = DesktopDefinition.ColorName(Color.Teal)
            Assert.True(Kept.Save(True))
            Dim Made As Desktop_General = Minder.Tabs(Place.Window()).NewDesktopFor(Folder)
            Assert.Equal(("Seeds and beds", DesktopDefinition.ColorName(Color.Teal)), (Made.Description, Made.BackgroundImageName))
            ' A new IniFile reads the file from disk, so this checks what was written there, not
            ' what is held in memory.
            Assert.Equal("Seeds and beds", New IniFile(Path.Combine(Folder, "Desktop.dmini")).ValueOr("Desktop", "Description", ""))
        End Using
    End Sub

    <Fact>
    Public Sub DesktopSettingsRenameTheDesktopAndPutAPictureBehindIt()
        Using Place As New Minder()
            Dim Picture As String = Path.Combine(Place.Home, "Sky.png")
            Using Drawn As New Bitmap(64, 48)
                Graphics.FromImage(Drawn).Clear(Color.SkyBlue)
                Drawn.Save(Picture, Imaging.ImageFormat.Png)
            End Using
            Dim Work As Desktop_General = Minder.Tabs(Place.Window()).AddDesktop("Work", "", Path.Combine(Place.Home, "Work"), "")
            ' OpenSettings gives a task; Done pumps messages until it completes and throws
            ' TimeoutException after 30 seconds.
            Assert.True(Minder.Done(Work.OpenSettings()))
            Dim Sheet As Document_DesktopSettings = Assert.IsType(Of Document_DesktopSettings)(Work.ActiveView.CurrentDocument)
            Assert.True(Sheet.Rename("Studio"))
            Assert.True(Sheet.ChooseBackground(Picture))
            Assert.Equal("Studio", Work.Title)
            Assert.NotNull(Work.BackgroundImage)
            ' The picture is copied into the desktop's folder and named in its Desktop.dmini.
            Dim Worn As String = Path.Combine(Work.DesktopFolderPath, Work.BackgroundImageName)
            ' The copy matches the chosen file byte for byte.
            Assert.Equal(File.ReadAllBytes(Picture), File.ReadAllBytes(Worn))
            Place.Closed()
            ' The rename changes the title but not the folder, which is still Home\Work; after
            ' closing, its Desktop.dmini holds the full path of the copied picture.
            Assert.Equal(Worn, New IniFile(Path.Combine(Place.Home, "Work", "Desktop.dmini")).ValueOr("Desktop", "Background", ""))
            ' Contains, not Equal, because Home is still there too.
            Assert.Contains("Studio", Place.Desktops().Select(Function(D) D.Title))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnsavedPictureIsKeptAcrossARestart()
        Using Place As New Minder()
            Dim Home As Desktop_General = Place.Desktops().Single()
            Dim Pasted As New Bitmap(30, 20)
            Graphics.FromImage(Pasted).Clear(Color.Crimson)
            Assert.True(Minder.Done(Home.OpenButterfly(Document_Image.Carrying(Pasted))))
            Place.Closed()
            Dim Again As Desktop_General = Place.Desktops().Single()
            ' After the restart the view shows the picture again, but only once messages have been
            ' pumped.
            Assert.True(Minder.Pumped(Function() Again.ActiveView.ShowingButterfly IsNot Nothing))
            Dim Kept As Document_Base = Again.ActiveView.ShowingButterfly
            Assert.Equal("Pasted Image.png", Kept.ButterflyName)
            ' Snapshot gives the picture's bytes. Point (5,5) lies inside the 30x20 picture, and
            ' colours are compared by ToArgb because Color equality also compares names.
            Using Shown As Bitmap = DirectCast(Image.FromStream(New MemoryStream(Kept.Snapshot())), Bitmap)
                Assert.Equal(Color.Crimson.ToArgb(), Shown.GetPixel(5, 5).ToArgb())
            End Using
        End Using
    End Sub

End Class
