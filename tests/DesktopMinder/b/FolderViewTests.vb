Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The folder view: a folder made for the try opens in Document_Folder, as a desktop opens
''' it, its listing follows the view's settings, and a press after a drop is taken as a press.
''' </summary>
Public Class FolderViewTests

    ''' <summary>A fresh folder under the temp folder with the given files (a name ending in / is a folder).</summary>
    Friend Shared Function Made(ParamArray Names As String()) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "dm-b-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Folder)
        For Each Name As String In Names
            Dim Full As String = Path.Combine(Folder, Name.TrimEnd("/"c))
            If Name.EndsWith("/") Then
                Directory.CreateDirectory(Full)
            Else
                Directory.CreateDirectory(Path.GetDirectoryName(Full))
                File.WriteAllText(Full, Name & " holds " & New String("x"c, Name.Length * 3))
            End If
        Next
        Return Folder
    End Function

    ''' <summary>Lets the window's messages run until Done says so, or Seconds pass.</summary>
    Friend Shared Sub Until(Done As Func(Of Boolean), Optional Seconds As Integer = 2)
        Dim Stop_ As Date = Date.Now.AddSeconds(Seconds)
        Do Until Done() OrElse Date.Now > Stop_
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>The end of work that comes back to the window's thread, the messages running meanwhile.</summary>
    Friend Shared Function Awaited(Of T)(Work As Task(Of T)) As T
        Until(Function() Work.IsCompleted, 20)
        Return Work.Result
    End Function

    Friend Shared Sub Awaited(Work As Task)
        Until(Function() Work.IsCompleted, 20)
        Work.Wait()
    End Sub

    ''' <summary>The folder opened as the host opens it: the view's control made, then the item loaded.</summary>
    Friend Shared Function Opened(Folder As String) As Document_Folder
        Dim View As Document_Folder = CType(Document_Type_Registry.CreateFor(New FileItem(Folder)), Document_Folder)
        Dim Shown As New Form With {.Width = 900, .Height = 600}
        Shown.Controls.Add(View.Display)
        Shown.Show()
        Assert.True(Awaited(View.Open(New FileItem(Folder))))
        Until(Function() View.ListedPaths.Count > 0)
        Return View
    End Function

    Private Shared Function Names(View As Document_Folder) As List(Of String)
        Return View.ListedPaths.Select(Function(P) Path.GetFileName(P)).ToList()
    End Function

    <Fact>
    Public Sub FolderOpensWithItsFilesAndFollowsTheViewSettings()
        ' A name starting with a dot is hidden here.
        Dim Folder As String = Made("b.txt", ".a.txt", "Inner/c.txt")
        File.WriteAllText(Path.Combine(Folder, "big.txt"), New String("y"c, 4000))
        Dim View As Document_Folder = Opened(Folder)
        Assert.Equal({"b.txt", "big.txt", "Inner"}, Names(View).OrderBy(Function(N) N))
        ' Biggest first, by size.
        View.SortOn("Size", False)
        Until(Function() Names(View).FirstOrDefault() = "big.txt")
        Assert.Equal("big.txt", Names(View)(0))
        ' Hidden files shown, then the tree flattened: the file inside Inner is listed, Inner is not.
        View.ShowHidden = True
        Until(Function() Names(View).Contains(".a.txt"))
        Assert.Contains(".a.txt", Names(View))
        View.Flatten = True
        Until(Function() Names(View).Contains("c.txt"))
        Assert.Contains("c.txt", Names(View))
        Assert.DoesNotContain("Inner", Names(View))
        ' A column chosen from the header's menu is shown.
        Dim Created As ToolStripMenuItem = View.ColumnsMenu().Items.OfType(Of ToolStripMenuItem)().Single(Function(I) I.Text = "Created")
        Assert.False(Created.Checked)
        Created.PerformClick()
        Until(Function() View.ShownColumns.Count = 5)
        Assert.Contains(View.ShownColumns, Function(C) C.Contains("Created"))
    End Sub

    <Fact>
    Public Sub APressOnEmptySpaceAfterADropRenamesNothing()
        Dim Folder As String = Made("a.txt", "Inner/")
        Dim View As Document_Folder = Opened(Folder)
        Dim List As NoticingList = Minder.Found(Of NoticingList)(View.Display, "")
        Dim Mouse = Sub(Name As String, Spot As Point) GetType(Control).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                        Invoke(List.Rows, {New MouseEventArgs(MouseButtons.Left, 1, Spot.X, Spot.Y, 0)})
        ' a.txt pressed and dragged into Inner: the drop's move is made first, so the drag (which under
        ' Mono takes the button's release) ends at once, and the refresh then lists Inner alone.
        Dim At As Point = List.Items.Cast(Of ListViewItem)().Single(Function(R) R.Tag.Equals(Path.Combine(Folder, "a.txt"))).GetBounds(ItemBoundsPortion.Label).Location + New Size(2, 2)
        Mouse("OnMouseDown", At)
        File.Move(Path.Combine(Folder, "a.txt"), Path.Combine(Folder, "Inner", "a.txt"))
        Mouse("OnMouseMove", At + New Size(30, 30))
        View.Redrawn()
        Until(Function() View.ListedPaths.Count = 1)
        ' A press on the empty part of the list then starts no rename of the row that went.
        Assert.Null(Record.Exception(Sub() Mouse("OnMouseDown", New Point(List.Rows.Width - 5, List.Rows.Height - 5))))
    End Sub

    <Fact>
    Public Sub DeleteAskedOnceInAFolderIsRememberedForTheViewAlone()
        Dim Folder As String = Made("a.txt", "b.txt", "Other/c.txt")
        Dim Asked As Integer = 0, Confirmed As Integer = 0
        Dim WasAsking As Func(Of String, String, DeleteAsks.Reply) = DeleteAsks.Asking
        Dim WasConfirming As Func(Of String, String, Boolean) = ItemMenu.Confirming
        DeleteAsks.Asking = Function(Question, Title)
                                Asked += 1
                                Return New DeleteAsks.Reply(True, True)
                            End Function
        ItemMenu.Confirming = Function(Question, Title)
                                  Confirmed += 1
                                  Return True
                              End Function
        Using View As New Document_Host, Another As New Document_Host
            Try
                ' Yes with the box ticked: this view's later deletes in the folder are not asked.
                Assert.True(DeleteAsks.Allowed(View, {Path.Combine(Folder, "a.txt")}, "Delete?"))
                Assert.True(DeleteAsks.Allowed(View, {Path.Combine(Folder, "b.txt")}, "Delete?"))
                Assert.Equal(1, Asked)
                ' Another folder, another view, or a delete for good is asked again.
                DeleteAsks.Allowed(View, {Path.Combine(Folder, "Other", "c.txt")}, "Delete?")
                DeleteAsks.Allowed(Another, {Path.Combine(Folder, "a.txt")}, "Delete?")
                Assert.Equal(3, Asked)
                DeleteAsks.Allowed(View, {Path.Combine(Folder, "a.txt")}, "Delete?", True)
                Assert.Equal(1, Confirmed)
            Finally
                DeleteAsks.Asking = WasAsking
                ItemMenu.Confirming = WasConfirming
            End Try
        End Using
    End Sub

End Class
