Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The item menu: Copy, Cut and Paste as the menu's commands do them, through the clipboard,
''' with clashes at the target handled; and Create Shortcut.
''' </summary>
Public Class ItemMenuTests

    <Fact>
    Public Sub CopyAndCutPasteThroughTheClipboardWithClashesSettled()
        Dim Folder As String = FolderViewTests.Made("a.txt", "Other/a.txt")
        Dim Owner As New Form : Owner.Show()
        Dim Asked As New List(Of String)
        Dim Was As Func(Of String, String, Boolean) = ItemMenu.Confirming
        ItemMenu.Confirming = Function(Question, Title)
                                  Asked.Add(Question)
                                  Return False
                              End Function
        Try
            ' A copy pasted where it came from lands beside it under a free name.
            ItemMenu.Hold({Path.Combine(Folder, "a.txt")}, False)
            ItemMenu.Paste(Folder, Owner, Nothing)
            FolderViewTests.Until(Function() Directory.GetFiles(Folder).Length = 2)
            Dim Copy As String = Directory.GetFiles(Folder).Single(Function(F) Path.GetFileName(F) <> "a.txt")
            Assert.Equal(File.ReadAllText(Path.Combine(Folder, "a.txt")), File.ReadAllText(Copy))
            ' A cut pasted into a folder holding that name asks; No leaves both where they were.
            File.Move(Copy, Path.Combine(Folder, "b.txt"))
            ItemMenu.Hold({Path.Combine(Folder, "b.txt")}, True)
            File.WriteAllText(Path.Combine(Folder, "Other", "b.txt"), "theirs")
            ItemMenu.Paste(Path.Combine(Folder, "Other"), Owner, Nothing)
            FolderViewTests.Until(Function() Asked.Count > 0)
            Assert.Single(Asked)
            Assert.True(File.Exists(Path.Combine(Folder, "b.txt")))
            Assert.Equal("theirs", File.ReadAllText(Path.Combine(Folder, "Other", "b.txt")))
            ' Without a clash the cut moves it.
            File.Delete(Path.Combine(Folder, "Other", "b.txt"))
            ItemMenu.Hold({Path.Combine(Folder, "b.txt")}, True)
            ItemMenu.Paste(Path.Combine(Folder, "Other"), Owner, Nothing)
            FolderViewTests.Until(Function() File.Exists(Path.Combine(Folder, "Other", "b.txt")))
            Assert.False(File.Exists(Path.Combine(Folder, "b.txt")))
        Finally
            ItemMenu.Confirming = Was
            Owner.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PastedTextNeverWritesOverAnEarlierPaste()
        Dim Folder As String = FolderViewTests.Made()
        ' A hundred and two pastes at once, more than the numbered names up to -100.
        For Paste As Integer = 0 To 101
            Assert.NotEqual("", ItemMenu.PastedText("paste " & Paste, Folder))
        Next
        Dim Kept = Directory.GetFiles(Folder).Select(Function(F) File.ReadAllText(F)).ToList()
        Assert.Equal(102, Kept.Count)
        Assert.Equal(102, Kept.Distinct().Count())
    End Sub

End Class
