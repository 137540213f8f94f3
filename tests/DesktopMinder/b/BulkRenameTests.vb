Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Bulk Rename: the panel the folder view pulls out, set up as a user ticks and types,
''' shows the new names, renames, and puts the names back; keys typed in its boxes stay there.
''' </summary>
Public Class BulkRenameTests

    ''' <summary>
    ''' The selection is handed over as a function that returns the Chosen list itself, so items
    ''' added to that list later are seen once the panel is told through SelectionChanged.
    ''' </summary>
    Private Shared Function Panel(Chosen As List(Of String)) As BulkRenamePanel
        Dim Made As New BulkRenamePanel
        Made.Attach(Function() Chosen, Nothing, Nothing)
        Return Made
    End Function

    <Fact>
    Public Sub RenamesByARuleWithPreviewAndRevert()
        Dim Folder As String = FolderViewTests.Made("one.txt", "two.txt", "three.txt")
        ' Only two of the three files are chosen, so three.txt shows that the rename touches
        ' nothing outside the selection.
        Dim Chosen As List(Of String) = {"one.txt", "two.txt"}.Select(Function(N) Path.Combine(Folder, N)).ToList()
        Using Shown As BulkRenamePanel = Panel(Chosen)
            ' Ticking InsertOn turns the insert group on; without it the prefix typed next would
            ' take no part in the new names.
            CType(Shown.FieldControl("InsertOn"), CheckBox).Checked = True
            Shown.FieldControl("InsertPrefix").Text = "x_"
            Shown.Preview(True)
            ' Each preview row is joined as "old|new" and the rows are sorted, so the check does
            ' not depend on the order the panel lists them in.
            Assert.Equal({"one.txt|x_one.txt", "two.txt|x_two.txt"}, Shown.PreviewRows().Select(Function(R) R(0) & "|" & R(1)).OrderBy(Function(R) R))
            ' Awaited keeps window messages running while the rename task finishes, since the work
            ' comes back to the window's thread.
            Assert.Equal(BulkOutcome.Ended.Done, FolderViewTests.Awaited(Shown.RenameNow(False)).Result)
            Assert.Equal({"three.txt", "x_one.txt", "x_two.txt"}, Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N))
            ' Reverting with the same panel uses the renames it just made, giving back one.txt and
            ' two.txt.
            Assert.Equal(BulkOutcome.Ended.Done, FolderViewTests.Awaited(Shown.RevertNow(False)).Result)
            Assert.Equal({"one.txt", "three.txt", "two.txt"}, Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N))
        End Using
    End Sub

    <Fact>
    Public Sub KeysTypedInThePanelOfAFolderViewStayInItsBox()
        Dim Folder As String = FolderViewTests.Made("one.txt", "Inner/two.txt")
        ' The view is opened on Inner, which holds one file, while the folder above lists one.txt
        ' and Inner, which makes two rows.
        Dim View As Document_Folder = FolderViewTests.Opened(Path.Combine(Folder, "Inner"))
        Dim Box As Control = Minder.Found(Of BulkRenamePanel)(View.Display, "").FieldControl("InsertPrefix")
        ' Backspace, which takes the list up to the folder above, is the box's own.
        Box.PreProcessControlMessage(Message.Create(Box.Handle, &H100, CType(Keys.Back, IntPtr), IntPtr.Zero))
        ' The wait is capped at one second; if Backspace had reached the list and gone up a
        ' folder, the count would have changed from 1 to 2.
        FolderViewTests.Until(Function() View.ListedPaths.Count <> 1, 1)
        Assert.Equal({Path.Combine(Folder, "Inner", "two.txt")}, View.ListedPaths)
    End Sub

    <Fact>
    Public Sub NamesThatWouldCollideRenameNothingAndTheButtonsSayWhy()
        Dim Folder As String = FolderViewTests.Made("one.txt", "two.txt")
        Dim Chosen As New List(Of String)
        Using Shown As BulkRenamePanel = Panel(Chosen)
            ' With the chosen list still empty, Rename is grayed for lack of a selection.
            Assert.Equal("Nothing is selected in the list.", Shown.WhyGray("Rename"))
            ' The folder tells the panel when its selection changes.
            Chosen.AddRange(Directory.GetFiles(Folder))
            ' The panel does not pick up the new list on its own until this call.
            Shown.SelectionChanged()
            ' Two files are now chosen but no group is ticked yet, so the reason moves on to the
            ' next missing step.
            Assert.Equal("No group is ticked, so there is nothing to rename by.", Shown.WhyGray("Rename"))
            ' Both would be called "same.txt".
            CType(Shown.FieldControl("NameOn"), CheckBox).Checked = True
            ' In Fixed mode with the text "same", one.txt and two.txt would both become same.txt.
            CType(Shown.FieldControl("NameMode"), ComboBox).SelectedIndex = BulkNameMode.Fixed
            Shown.FieldControl("NameText").Text = "same"
            Dim Result As BulkOutcome = FolderViewTests.Awaited(Shown.RenameNow(False))
            ' Only a result other than Done is required here; the exact refusal is not pinned
            ' down.
            Assert.NotEqual(BulkOutcome.Ended.Done, Result.Result)
            Assert.Equal({"one.txt", "two.txt"}, Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N))
            ' Because the refused rename changed nothing, Revert still has nothing to undo.
            Assert.Equal("There is nothing to revert yet: no rename has been made on this panel.", Shown.WhyGray("Revert"))
        End Using
    End Sub

End Class
