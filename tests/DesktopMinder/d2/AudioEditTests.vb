Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' The audio editor: a recording opened in the editor as the recording document opens it,
''' changed through the editor's own verbs, and its changes accepted into the file.
''' </summary>
<Collection("Desktop Minder")>
Public Class AudioEditTests

    ''' <summary>A stereo 44100 Hz WAV of Seconds, a square wave at Level.</summary>
    Friend Shared Sub Recording(FullPath As String, Seconds As Double, Optional Level As Single = 0.5F)
        ' Samples are IEEE float, 44100 frames a second, two interleaved channels.
        Using Writer As New WaveFileWriter(FullPath, WaveFormat.CreateIeeeFloatWaveFormat(44100, 2))
            ' Each frame holds two samples, so 2 seconds gives 88200 frames and 176400 samples.
            Dim Count = CInt(Seconds * 44100) * 2
            Dim Samples(Count - 1) As Single
            For I = 0 To Count - 1
                ' The sign flips every 100 interleaved samples, which is every 50 frames per
                ' channel. That is a 441 Hz square wave crossing zero about 882 times a second,
                ' which is why the crossing count is checked at 860 to 900.
                Samples(I) = If((I \ 100) Mod 2 = 0, Level, -Level)
            Next
            Writer.WriteSamples(Samples, 0, Count)
        End Using
    End Sub

    <Fact>
    Public Sub FadeVolumeSplitAndJoinAreAccepted()
        Using Bench As New Workbench, Shown As New Form
            Dim Sound = Bench.Within("Song.wav")
            Recording(Sound, 2)
            Dim Why = ""
            Dim Session As New AudioEditSession(AudioFolder.Describe(Sound, Why), Sound, True)
            Assert.Equal("", Why)
            Dim Editor As New AudioEditView With {.Dock = DockStyle.Fill}
            Shown.Controls.Add(Editor) : Shown.Show()
            Editor.Attach(Session)
            Dim Surface = Workbench.Find(Of AudioLayersView)(Editor)
            Dim Rate = Session.Project.Rate

            ' While the changes are being accepted, the keys change nothing, as the buttons do.
            Dim Length = Session.Project.Length
            ' While Publishing is True, Delete and Cut on a selection must leave the project
            ' length unchanged.
            Editor.Publishing = True
            Surface.Select_(0, Rate \ 2) : Editor.Keyed(KeyVerb.Delete) : Editor.Keyed(KeyVerb.Cut)
            Assert.Equal(Length, Session.Project.Length)
            Editor.Publishing = False

            ' The first half second is faded in, so the level check over 0 to 0.1 s expects near
            ' silence.
            Surface.Select_(0, Rate \ 2) : Editor.Perform("FadeIn")
            ' An empty selection is used. The later level check expects -6 dB across the clip: 0.5
            ' × 0.501 ≈ 0.25, within 0.23 to 0.27.
            Surface.Select_(0, 0) : Editor.Perform("Louder", -1, -6)
            Dim Clips = Function() Session.Project.Script.Layers(0).Moments
            Dim Before = Clips().Count
            ' Splitting one second in adds one clip, whose start is then found at Rate.
            Surface.Select_(Rate, Rate) : Editor.Perform("Split")
            Assert.Equal(Before + 1, Clips().Count)
            Dim Second = Clips().First(Function(M) SoundOps.StartOf(Session.Project.Script, M) = Rate)
            ' Joining that clip back leaves the original count, while the fade and volume changes
            ' stay, so the session is no longer plain.
            Assert.Equal("", Workbench.Awaited(Editor.JoinAsync(Second.Id, True)))
            Assert.Equal(Before, Clips().Count)
            Assert.False(Session.IsPlain)
            Assert.Equal("", Session.Save())

            ' Choose answers Keep without asking.
            Publishing.Choose = Function(Owner, Words, Binless) Publishing.FolderFate.Keep
            Dim Accepted = Workbench.Awaited(AudioPublish.RunAsync(Nothing, Session.Where, Nothing))
            Assert.Equal("", Accepted.Why)
            Assert.True(Accepted.Published)
            ' Seconds are compared to one decimal place, so the edits must leave the length at 2.0
            ' s.
            Assert.Equal(2.0, Workbench.SecondsOf(Sound), 1)
            Assert.InRange(Workbench.LevelOf(Sound, 0, 0.1), 0.0, 0.05)
            Assert.InRange(Workbench.LevelOf(Sound, 1, 1.9), 0.23, 0.27)
        End Using
    End Sub

    ''' <summary>How often the left channel crosses zero in the second from At.</summary>
    Private Shared Function Crossings(FullPath As String, At As Double) As Integer
        ' At × 88200 interleaved samples is At seconds of stereo audio. One second is taken, and
        ' the even indices keep the left channel.
        Dim Left = Workbench.Samples(FullPath).Skip(CInt(At * 88200)).Take(88200).Where(Function(S, I) I Mod 2 = 0).ToArray()
        ' Each sign change counts once, and a sample of exactly zero is not counted as a crossing.
        Return Enumerable.Range(1, Left.Length - 1).Count(Function(I) Math.Sign(Left(I)) <> Math.Sign(Left(I - 1)) AndAlso Left(I) <> 0)
    End Function

    <Fact>
    Public Sub PitchShiftRaisesTheClipAnOctave()
        Using Bench As New Workbench, Shown As New Form
            Dim Sound = Bench.Within("Tune.wav")
            Recording(Sound, 2)
            Assert.InRange(Crossings(Sound, 0.5), 860, 900)
            Dim Why = ""
            Dim Session As New AudioEditSession(AudioFolder.Describe(Sound, Why), Sound, True)
            Dim Editor As New AudioEditView With {.Dock = DockStyle.Fill}
            Shown.Controls.Add(Editor) : Shown.Show()
            Editor.Attach(Session)
            Dim Clip = Session.Project.Script.Layers(0).Moments(0).Id
            ' Twelve semitones doubles the frequency, so crossings should rise from about 882
            ' toward about 1764. The check allows up to 120 for the pitch shift to finish.
            Assert.Equal("", Workbench.Awaited(Editor.PitchAsync(Clip, New PitchChoice With {.Semitones = 12}), 120))
            Assert.Equal("", Session.Save())
            Publishing.Choose = Function(Owner, Words, Binless) Publishing.FolderFate.Keep
            Assert.Equal("", Workbench.Awaited(AudioPublish.RunAsync(Nothing, Session.Where, Nothing)).Why)
            ' A range of 1600 to 1950 allows for the shifted wave no longer being an exact square.
            Assert.InRange(Crossings(Sound, 0.5), 1600, 1950)
        End Using
    End Sub

End Class
