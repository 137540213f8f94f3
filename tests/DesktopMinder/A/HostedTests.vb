Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Hosted programs (job J10): the Claude drawer's chat moves into a view on the desktop in front
''' and back to its drawer. (Claude's own window, the Calculator and Store apps are Windows
''' programs reached through user32; here the drawer holds what it says instead.)
''' </summary>
Public Class HostedTests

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
