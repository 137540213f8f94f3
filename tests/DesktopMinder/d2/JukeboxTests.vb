Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The jukebox: tracks put on the one queue through the recordings' Play menu, played, and
''' the queue kept for the next start.
''' </summary>
<Collection("Desktop Minder")>
Public Class JukeboxTests

    <Fact>
    Public Sub PlayNowQueuesAndPlays()
        Using Bench As New Workbench, Shown As New Form
            Dim One = Bench.Within("one.flac"), Two = Bench.Within("two.flac"), Three = Bench.Within("three.flac")
            For Each Track In {One, Two, Three} : TrackTests.Track(Track, 2) : Next
            Player_Settings.QueueFile = Bench.Within("Player Queue.txt")
            Dim Queue = Jukebox.Player
            Shown.Controls.Add(Queue) : Shown.Show()
            Dim Recording As New Document_Audio_Recording

            TrackTests.Command(Recording, {One, Two}, False, "Play", "Now")
            TrackTests.Command(Recording, {Three}, False, "Play", "Last")
            Assert.Equal({One, Two, Three}, Queue.Tracks)
            Assert.Equal(0, Queue.Playing)
            Assert.True(Workbench.Pumped(Function() Queue.IsPlaying, 20))

            Jukebox.Remember()
            Assert.Contains(Two, File.ReadAllText(Player_Settings.QueueFile))
            Queue.Quiet()
        End Using
    End Sub

End Class
