Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The music library: a folder of artists scanned through Scan Music Library, then listed
''' in the Artists and Albums panes a library root gets, and opened as a library.
''' </summary>
<Collection("Desktop Minder")>
Public Class LibraryTests

    ''' <summary>A tagged FLAC of a second's tone, made by ffmpeg.</summary>
    Friend Shared Sub Tagged(FullPath As String, Artist As String, Album As String, Title As String)
        ' ffmpeg writes a one-second sine tone as FLAC, with artist and album artist both set to
        ' Artist. Album and title are set from the other arguments.
        Using Making = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("ffmpeg",
            $"-v error -y -f lavfi -i sine=duration=1 -metadata artist=""{Artist}"" -metadata album_artist=""{Artist}"" -metadata album=""{Album}"" -metadata title=""{Title}"" ""{FullPath}""") With {.UseShellExecute = False})
            Making.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Scans a small music folder and checks the counts in the Artists and Albums panes.
    ''' </summary>
    <Fact>
    Public Sub ScanFillsArtistsAndAlbums()
        Using Bench As New Workbench, Shown As New Form
            ' Two artists and three albums in all: Ada has two albums and Bo has one. These give
            ' the 2 and 3 counted at the end.
            Tagged(Bench.Within("Music", "Ada", "Early", "one.flac"), "Ada", "Early", "One")
            Tagged(Bench.Within("Music", "Ada", "Late", "two.flac"), "Ada", "Late", "Two")
            Tagged(Bench.Within("Music", "Bo", "Only", "three.flac"), "Bo", "Only", "Three")
            Dim Root = Path.Combine(Bench.Folder, "Music")
            Shown.Show()
            Dim Done = False
            ' Answering presses Yes on any message box the scan raises, but only while this block
            ' lasts.
            Using New Workbench.Answering(DialogResult.Yes)
                ScanDialog.Start(Root, Shown, Sub() Done = True)
                ' The wait ends when the done callback has run or when any open ScanDialog has a
                ' Report, whichever comes first.
                Assert.True(Workbench.Pumped(Function() Done OrElse Application.OpenForms.OfType(Of ScanDialog)().Any(Function(D) D.Report IsNot Nothing)))
            End Using
            Libraries.Forget(Root)
            Assert.True(Document_Library.ClaimsFolder(Root))

            For Each Listing In {LibraryViewer.Lists.Artists, LibraryViewer.Lists.Albums}
                ' Each list gets a fresh pane, so the count of FileItemControl children is for
                ' that list alone.
                Dim Pane As New LibraryViewer With {.Dock = DockStyle.Fill}
                Shown.Controls.Add(Pane)
                Pane.Point(Root, Listing)
                Pane.Rebuild()
                ' The pump waits up to 60 seconds for the pane to fill, since Rebuild may finish
                ' after it returns.
                Assert.True(Workbench.Pumped(Function() Pane.Controls.OfType(Of FileItemControl)().Count() = If(Listing = LibraryViewer.Lists.Artists, 2, 3)))
            Next
        End Using
    End Sub

End Class
