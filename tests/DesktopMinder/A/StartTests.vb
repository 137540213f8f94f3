Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Desktop Minder's start: the program as its own start runs it, through the VB
''' application framework's Main, My.Application's Startup and the Frame it makes.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub FirstStartMakesTheHomeDesktopAndClosingKeepsIt()
        Using Place As New Minder()
            Dim Titles As New List(Of String)
            Dim Ends As Date = Date.UtcNow.AddSeconds(60)
            ' Ticks inside the program's own message loop: once the window is up, what it shows is
            ' read and the window closed, as Exit closes it.
            Dim Watch As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler Watch.Tick,
                Sub()
                    Dim Up As Frame = Application.OpenForms.OfType(Of Frame)().FirstOrDefault()
                    If (Up Is Nothing OrElse Up.Opacity < 1) AndAlso Date.UtcNow < Ends Then Return
                    Watch.Stop()
                    If Up Is Nothing Then Return
                    Dim Shown As Desktop_Tabs = Minder.Tabs(Up)
                    If Shown.SelectedTab.Visible Then Titles.Add(Shown.SelectedTab.Text)
                    Titles.AddRange(Shown.TabPages.OfType(Of Desktop_General)().Select(Function(D) D.Title))
                    Up.Close()
                End Sub
            Watch.Start()
            Try
                GetType(Frame).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
            Finally
                Watch.Dispose()
                Minder.Settled()
                ' The program holds its single-instance gate for the life of its process, which
                ' goes on here: it is let go as the end of the process would let it go.
                Dim Gate As Mutex = DirectCast(GetType(Frame).Assembly.GetType("DesktopMinder.SingleInstance").GetField("Held", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Mutex)
                Gate?.ReleaseMutex()
                Gate?.Dispose()
            End Try
            ' The desktop in front is the one shown, and it is Home.
            Assert.Equal({"Home", "Home"}, Titles)
            Using Kept As New FenreVel.SystemRegistry()
                Assert.Equal("1", Kept("DesktopCount"))
                Assert.Equal(Place.Desktop, Kept("Desktop0_FolderPath"))
            End Using
        End Using
    End Sub

End Class
