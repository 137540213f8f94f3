Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Icons: a picture brought into the icon library and put on a folder, and a library of
''' icons made from a folder of them; shortcut editors; cloud badges.
''' </summary>
Public Class IconAndShortcutTests

    Private Shared Function RedPicture(Where As String) As String
        Using Drawn As New Bitmap(64, 64)
            Using Paint As Graphics = Graphics.FromImage(Drawn)
                Paint.Clear(Color.FromArgb(255, 200, 30, 30))
            End Using
            Drawn.Save(Where, Imaging.ImageFormat.Png)
        End Using
        Return Where
    End Function

    <Fact>
    Public Sub ChosenIconFromTheLibraryIsWhatTheFolderShows()
        Dim Folder As String = FolderViewTests.Made("Library/", "Dressed/a.txt")
        Dim Was As String = IconLibrary.Mine
        IconLibrary.Mine = Path.Combine(Folder, "Library")
        Try
            Dim Icon As String = IconLibrary.Bring(RedPicture(Path.Combine(Folder, "red.png")), "Red")
            Assert.Equal(Path.Combine(Folder, "Library", "Red.ico"), Icon)
            Assert.True(Dressing.Dress(Path.Combine(Folder, "Dressed"), Icon))
            Using Shown As Image = FolderIcons.CustomFor(Path.Combine(Folder, "Dressed"), 32)
                Dim Middle As Color = CType(Shown, Bitmap).GetPixel(Shown.Width \ 2, Shown.Height \ 2)
                Assert.Equal({200, 30, 30}, {CInt(Middle.R), CInt(Middle.G), CInt(Middle.B)})
            End Using
            ' A folder of icons becomes one library file of them.
            Directory.CreateDirectory(Path.Combine(Folder, "Set"))
            File.Copy(Icon, Path.Combine(Folder, "Set", "Set-Red.ico"))
            Dim Made As IconDll.Report = IconDll.Convert(Path.Combine(Folder, "Set"))
            Assert.True(Made.Worked, Made.Trouble)
            Assert.Equal(1, Made.Count)
            Assert.True(File.Exists(Made.Path))
        Finally
            IconLibrary.Mine = Was
        End Try
    End Sub

    <Fact>
    Public Sub ShortcutOpensInItsEditorAndKeepsWhatIsTyped()
        Dim Folder As String = FolderViewTests.Made("tool.exe")
        Dim Link As String = Path.Combine(Folder, "tool.lnk")
        Assert.True(Shortcuts.Write(Link, New Shortcuts.Link With {.Target = Path.Combine(Folder, "tool.exe"), .WorkingDirectory = Folder}))
        ' Edit Shortcut opens it in a Document_Link.
        Dim Editor As New Document_Link
        Dim Boxes As List(Of TextBox) = Every(Of TextBox)(Editor.Display)
        Assert.True(FolderViewTests.Awaited(Editor.Open(New FileItem(Link))))
        Assert.Contains(Boxes, Function(B) B.Text = Path.Combine(Folder, "tool.exe"))
        Dim Arguments As TextBox = Boxes.Single(Function(B) B.Text = "")
        Arguments.Text = "/quiet"
        Assert.True(Editor.IsDirty)
        Assert.True(Editor.SaveDocument())
        Assert.Equal("/quiet", Shortcuts.Details(Link).Arguments)
        ' A web shortcut is written and read back as Windows keeps it.
        Dim Web As String = WebShortcuts.Write(Folder, "Local", "http://127.0.0.1:8089/page")
        Assert.Equal("http://127.0.0.1:8089/page", UrlFile.Value(Web, "URL"))
        Assert.Equal("http://127.0.0.1:8089/page", Document_Web.AddressIn(Web))
    End Sub

    Private Shared Function Every(Of T As Control)(Root As Control) As List(Of T)
        Dim Found As New List(Of T)
        For Each Child As Control In Root.Controls
            If TypeOf Child Is T Then Found.Add(CType(Child, T))
            Found.AddRange(Every(Of T)(Child))
        Next
        Return Found
    End Function

    <Fact>
    Public Sub CloudBadgeFollowsWhatOneDriveKeepsHere()
        ' Online wins over kept; a plain folder shows nothing, an unpinned one the cloud.
        Assert.Equal(CloudMarks.Mark.Online, CloudMarks.MarkFor(CType(&H80000 Or &H400000, FileAttributes), False))
        Assert.Equal(CloudMarks.Mark.Kept, CloudMarks.MarkFor(CType(&H80000, FileAttributes), False))
        Assert.Equal(CloudMarks.Mark.Here, CloudMarks.MarkFor(FileAttributes.Archive, False))
        Assert.Equal(CloudMarks.Mark.None, CloudMarks.MarkFor(FileAttributes.Directory, True))
        Assert.Equal(CloudMarks.Mark.Online, CloudMarks.MarkFor(CType(&H100000, FileAttributes) Or FileAttributes.Directory, True))
        ' Keep and Free are offered only inside OneDrive, and change nothing outside it.
        Dim Folder As String = FolderViewTests.Made("a.txt")
        Assert.False(Pinning.Offered({Path.Combine(Folder, "a.txt")}))
        Assert.False(Pinning.Choose(Path.Combine(Folder, "a.txt"), Pinning.Wishes.Keeping))
    End Sub

End Class
