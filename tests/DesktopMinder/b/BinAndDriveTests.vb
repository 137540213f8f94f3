Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The Recycle Bin and This PC: a delete from the item menu goes to the bin, the bin lists it
''' with where it came from, and Restore puts it back; a picture renamed into another kind leaves its
''' original there; the drives come with their space.
''' </summary>
Public Class BinAndDriveTests

    <Fact>
    Public Sub DeletedItemWaitsInTheBinAndIsRestored()
        Dim Folder As String = FolderViewTests.Made("gone.txt")
        Dim Gone As String = Path.Combine(Folder, "gone.txt")
        Dim Owner As New Form : Owner.Show()
        Dim Done As Boolean = False
        ' Delete from the item's own menu.
        Dim Menu As ContextMenuStrip = ItemMenu.Build({Gone}, Owner, Nothing, Sub() Done = True)
        Menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(I) I.Text = "Delete").PerformClick()
        FolderViewTests.Until(Function() Done)
        Assert.False(File.Exists(Gone))
        Dim Held As RecycleBin.Entry = RecycleBin.Items().Single(Function(E) E.RestoreTo = Gone)
        Assert.Equal("gone.txt", Held.OriginalName)
        Assert.True(FolderViewTests.Awaited(RecycleBin.Restore({Held}, IntPtr.Zero)))
        Assert.Equal("gone.txt holds " & New String("x"c, 24), File.ReadAllText(Gone))
        Assert.DoesNotContain(RecycleBin.Items(), Function(E) E.RestoreTo = Gone)
        Owner.Dispose()
    End Sub

    <Fact>
    Public Sub PictureRenamedToAnotherKindLeavesItsOriginalInTheBin()
        Dim Pic As String = Path.Combine(FolderViewTests.Made(), "pic.png")
        Using Red As New Bitmap(8, 8) : Red.Save(Pic, Imaging.ImageFormat.Png) : End Using
        Assert.True(ItemMenu.Renamed(Pic, "pic.jpg"))
        Assert.True(File.Exists(Path.ChangeExtension(Pic, ".jpg")))
        Assert.Contains(RecycleBin.Items(), Function(E) E.RestoreTo = Pic)
    End Sub

    <Fact>
    Public Sub ThisPCListsTheDrivesWithTheirSpace()
        Dim Drives As List(Of DriveViewer.Attached) = DriveViewer.Enumerate()
        Dim Root As DriveViewer.Attached = Drives.First(Function(D) D.OnDisk AndAlso Volumes.HasRoomToShow(D.Location))
        Dim Room As DiskSpace = Volumes.SpaceOn(Root.Location)
        Assert.True(Room.Known)
        Assert.InRange(Room.Free, 1L, Room.Total)
        Assert.Equal(Room.Free, Volumes.FreeSpace(Root.Location))
    End Sub

End Class
