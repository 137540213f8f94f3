Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Hosted programs: a program opened in a view from its menu, and the Claude drawer's
''' chat moved into a view on the desktop in front and back to its drawer. (A program's window,
''' Claude's own, the Calculator and Store apps are reached through user32; here the view or the
''' drawer holds what it says instead.)
''' </summary>
Public Class HostedTests

    <Fact>
    Public Sub AProgramOpensInAViewFromItsMenuAndSaysItDidNotOpen()
        Using Place As New Minder()
            Dim Program As String = Path.Combine(Place.Desktop, "Tool.exe")
            File.WriteAllText(Program, "")
            Dim Home As Desktop_General = Place.Desktops().Single()
            Dim Items As FileViewer = Home.AllPanes.First(Function(P) P IsNot Nothing AndAlso P.Name = "DesktopItems")
            Assert.True(Minder.Pumped(Function() Items.LaidPaths.Contains(Program)))
            Dim Started As New List(Of String)
            Dim Was = FileItem.Starting
            FileItem.Starting = Function(Info)
                                    Started.Add(Info.FileName)
                                    Return Nothing
                                End Function
            Try
                Dim Tile As FileItemControl = Items.Controls.OfType(Of FileItemControl)().Single(Function(T) T.Item.FullName = Program)
                ' A double click on the tile's own surface, beside its picture and name, is one double click.
                Tile.OpenOnDoubleClick = False
                Dim Doubled = 0
                AddHandler Tile.OnItemDoubleClicked, Sub() Doubled += 1
                For Each Sent In {&H201, &H202, &H203, &H202}
                    Dim Pressed = Message.Create(Tile.Handle, Sent, New IntPtr(If(Sent = &H202, 0, 1)), New IntPtr(2 << 16 Or 2))
                    GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Tile, {Pressed})
                Next
                Assert.Equal(1, Doubled)
                Tile.OpenOnDoubleClick = True
                ' Rename, picked from a menu whose tile was laid away while it was open, leaves no tile renaming.
                Dim Stale = Items.ItemMenuFor(Tile)
                Items.Rebuild()
                Stale.Items.OfType(Of ToolStripMenuItem)().Single(Function(I) I.Text = "Rename").PerformClick()
                Assert.False(Tile.IsRenaming)
                Tile = Items.Controls.OfType(Of FileItemControl)().Single(Function(T) T.Item.FullName = Program)
                ' The program's Open shows it in a view and starts it; no window of it can be found here.
                Items.ItemMenuFor(Tile).Items.OfType(Of ToolStripMenuItem)().Single(Function(I) I.Text = "Open").PerformClick()
                Assert.True(Minder.Pumped(Function() TypeOf Home.ActiveView.CurrentDocument Is Document_App))
                Dim Shown As Document_App = DirectCast(Home.ActiveView.CurrentDocument, Document_App)
                Assert.True(Minder.Pumped(Function() Minder.Found(Of Label)(Shown.Display, Shown.TitleOf(Shown.Item) & " did not open.") IsNot Nothing))
                Assert.Equal({Program}, Started)
            Finally
                FileItem.Starting = Was
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheClaudeDrawerMovesIntoAViewAndBack()
        Using Place As New Minder()
            Dim Home As Desktop_General = Place.Desktops().Single()
            Dim Pane As ClaudePane = ClaudePane.Existing
            Assert.Same(Place.Window(), Pane.FindForm())
            ' The drawer opened, and its hop button pressed: open Claude in a view.
            Frame.Strip.ToggleOpen(Frame.Strip.IndexOf(Frame.Strip.Panels.Single(Function(P) P.Caption = "Claude")))
            Minder.Found(Of Button)(Pane.Half, ChrW(&HE8A7)).PerformClick()
            Assert.True(Minder.Pumped(Function() TypeOf Home.ActiveView.CurrentDocument Is Document_Claude))
            Dim Shown As Document_Claude = DirectCast(Home.ActiveView.CurrentDocument, Document_Claude)
            Assert.True(Shown.Holding)
            Assert.True(Pane.IsExpanded)
            Assert.True(Home.ActiveView.Contains(Pane.Half))
            ' Its hop, now in the view, closes the view and takes the chat back to its drawer.
            Minder.Found(Of Button)(Pane.Half, ChrW(&HE73F)).PerformClick()
            Assert.True(Minder.Pumped(Function() Not Pane.IsExpanded))
            Assert.True(Pane.Contains(Pane.Half))
            Assert.False(Shown.Holding)
            Assert.True(Minder.Pumped(Function() TypeOf Home.ActiveView.CurrentDocument IsNot Document_Claude))
        End Using
    End Sub

End Class
