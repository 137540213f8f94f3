Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' Watching a film: a film opened by the film document plays, steps a frame, copies the
''' frame, remembers where it stopped when put down, and is renamed and tagged in the film dialog.
''' </summary>
<Collection("Desktop Minder")>
Public Class FilmTests

    ''' <summary>A film of Seconds of ffmpeg's test picture and a tone, 25 frames a second.</summary>
    Friend Shared Sub Film(FullPath As String, Optional Seconds As Integer = 6)
        ' ffmpeg's lavfi sources make a 320x240 test picture at 25 frames a second and a sine tone
        ' of the same length, encoded as H.264 with AAC sound. The 320 is the width checked on the
        ' copied frame further down. -y overwrites an existing file, and -shortest ends the output
        ' at the shorter stream.
        Using Making = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("ffmpeg",
            $"-v error -y -f lavfi -i testsrc=duration={Seconds}:size=320x240:rate=25 -f lavfi -i sine=duration={Seconds} -c:v libx264 -pix_fmt yuv420p -c:a aac -shortest ""{FullPath}""") With {.UseShellExecute = False})
            ' Waiting for ffmpeg to exit means the file is finished before the caller opens it.
            ' The exit code is not read.
            Making.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Plays, steps a frame, copies it as PNG, then puts the document down and compares the
    ''' remembered resume second with where playback stood.
    ''' </summary>
    <Fact>
    Public Sub FilmPlaysStepsAndRemembersWhereItStopped()
        Using Bench As New Workbench, Shown As New Form With {.Width = 800, .Height = 600}
            Dim Made = Bench.Within("Films", "the test film.mp4")
            Film(Made)
            ' FilmMemory.StorePath and WatchRules.LookSeconds are shared settings.
            ' Workbench.Dispose puts both back, so later tests see the old values.
            FilmMemory.StorePath = Bench.Within("Watched.dmini")
            ' A film this short is remembered once a second of it is seen.
            WatchRules.LookSeconds = 1
            Dim Document As New Document_Video
            ' The display sits on a shown form so that it has a window and gets the messages that
            ' Workbench pumps.
            Shown.Controls.Add(Document.Display) : Shown.Show()
            ' Awaited pumps window messages until Open completes. It throws TimeoutException after
            ' 60 seconds.
            Assert.True(Workbench.Awaited(Document.Open(New FileItem(Made))))
            Dim Screen = DirectCast(Document.Display, MediaScreen)
            Assert.True(Workbench.Pumped(Function() Screen.Player.Playing = 0))
            Screen.Toggle()
            ' Position is in thousandths of a second, as the division by 1000 below shows. 2500 is
            ' two and a half seconds, past the one second LookSeconds asks for.
            Assert.True(Workbench.Pumped(Function() Screen.Position > 2500))

            Screen.Film.StepForward()
            Assert.True(Workbench.Pumped(Function() Screen.Film.IsParked))
            ' Single throws unless the parked menu holds exactly one ToolStripMenuItem. The first
            ' entry of its drop-down is used as the copy command.
            Dim Copy = Screen.Film.ParkedMenu.Items.OfType(Of ToolStripMenuItem)().Single().DropDownItems(0)
            ' The clipboard is cleared first, so the PNG check below can pass only from this copy.
            Clipboard.Clear()
            Copy.PerformClick()
            ' GetDataObject can give Nothing, and If(..., False) then keeps the condition from
            ' throwing while the pump waits.
            Assert.True(Workbench.Pumped(Function() If(Clipboard.GetDataObject()?.GetDataPresent("PNG"), False)))
            Using Copied = Image.FromStream(DirectCast(Clipboard.GetDataObject().GetData("PNG"), Stream))
                Assert.Equal(320, Copied.Width)
            End Using

            ' Integer division drops the fraction. For example, 2730 gives 2, the whole seconds
            ' ResumeSeconds is compared with.
            Dim Stopped = Screen.Position \ 1000
            ' Disposing the document is what records the stop point. Flush then waits up to 20
            ' seconds for the store to be written.
            Document.Dispose()
            Assert.True(FilmMemory.Flush(TimeSpan.FromSeconds(20)))
            Assert.Equal(Stopped, FilmMemory.StateOf(Made).ResumeSeconds)
        End Using
    End Sub

    <Fact>
    Public Sub FilmDialogRenamesAndTagsMatroska()
        Using Bench As New Workbench
            ' The dotted name carries the title with its article first, a year and a resolution,
            ' which the dialog reads to build the new name.
            Dim Made = Bench.Within("the.test.film.2019.1080p.mkv")
            Film(Made, 1)
            Dim Became As String
            ' Answering presses OK on any message box that comes up while the dialog works.
            Using Dialog As New FilmDialog(Made), Answers As New Workbench.Answering(DialogResult.OK)
                Dialog.Show()
                Dialog.Director.Text = "A. Tester"
                Dialog.OK.PerformClick()
                Became = Dialog.Became
            End Using
            ' The source file is gone, so the film was renamed, not copied.
            Assert.False(File.Exists(Made))
            ' The article moves to the end of the name, the year goes in parentheses and the
            ' resolution in brackets, while the TITLE tag keeps the article in front.
            Assert.Equal(Path.Combine(Bench.Folder, "Test Film, The (2019) [1080p].mkv"), Became)
            Dim Tags = TagFields.Read(Became)
            Assert.Equal("The Test Film", Tags("TITLE"))
            Assert.Equal("2019", Tags("YEAR"))
            Assert.Equal("A. Tester", Tags("DIRECTOR"))
        End Using
    End Sub

End Class
