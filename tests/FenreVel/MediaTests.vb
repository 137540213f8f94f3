Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports FenreVel
Imports NAudio.Midi
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' FenreVel's media: a MIDI score read and written back, the peaks of a recording, a music
''' library built from a folder of tagged recordings, and a timeline of layers with clips.
''' </summary>
Public Class MediaTests

    ''' <summary>A folder of its own for one test, gone afterwards.</summary>
    Private NotInheritable Class Scratch
        Implements IDisposable
        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "MediaTests " & Guid.NewGuid().ToString("N"))
        Public Sub New()
            Directory.CreateDirectory(Folder)
        End Sub
        Public Function Within(ParamArray Parts As String()) As String
            Dim Made = Path.Combine({Folder}.Concat(Parts).ToArray())
            Directory.CreateDirectory(Path.GetDirectoryName(Made))
            Return Made
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Try : Directory.Delete(Folder, True) : Catch : End Try
        End Sub
    End Class

    ''' <summary>A mono 44100 Hz WAV: each (seconds, level) part a square wave at that level.</summary>
    Private Shared Sub Recording(FullPath As String, ParamArray Parts As (Seconds As Double, Level As Single)())
        Using Writer As New WaveFileWriter(FullPath, WaveFormat.CreateIeeeFloatWaveFormat(44100, 1))
            For Each Part In Parts
                Dim Count = CInt(Part.Seconds * 44100)
                Dim Samples(Count - 1) As Single
                For I = 0 To Count - 1
                    Samples(I) = If((I \ 50) Mod 2 = 0, Part.Level, -Part.Level)
                Next
                Writer.WriteSamples(Samples, 0, Count)
            Next
        End Using
    End Sub

    ''' <summary>The notes of a score as (channel, tick, note, velocity, length).</summary>
    Private Shared Function NotesOf(Score As MidiScore) As List(Of String)
        Return Score.Notes().Select(Function(N) $"{N.Channel} {N.Tick} {N.Number} {N.Value} {N.Length}").
            OrderBy(Function(S) S).ToList()
    End Function

    ' ---- MIDI ---------------------------------------------------------------------------

    ''' <summary>A format 1 file: a conductor, a piano on channel 1 (a note, then a chord of two
    ''' over an overlapping note of the same pitch) and drums on channel 10.</summary>
    Private Shared Function MadeMidi(FullPath As String) As String
        Dim Made As New MidiEventCollection(1, 480)
        Made.AddTrack()
        Made.AddEvent(New TempoEvent(400000, 0), 0)
        Made.AddEvent(New TimeSignatureEvent(0, 3, 2, 24, 8), 0)
        Made.AddTrack()
        Made.AddEvent(New PatchChangeEvent(0, 1, 40), 1)
        For Each N In {(0L, 60, 100, 480L), (480L, 64, 90, 240L), (480L, 67, 80, 240L), (960L, 60, 70, 960L), (1200L, 60, 60, 240L)}
            Made.AddEvent(New NoteOnEvent(N.Item1, 1, N.Item2, N.Item3, CInt(N.Item4)), 1)
            Made.AddEvent(New NoteEvent(N.Item1 + N.Item4, 1, MidiCommandCode.NoteOff, N.Item2, 0), 1)
        Next
        Made.AddTrack()
        Made.AddEvent(New NoteOnEvent(240, 10, 36, 120, 120), 2)
        Made.AddEvent(New NoteEvent(360, 10, MidiCommandCode.NoteOff, 36, 0), 2)
        Made.PrepareForExport()
        MidiFile.Export(FullPath, Made)
        Return FullPath
    End Function

    <Fact>
    Public Sub MidiScoreLoadsANoteFileAndSavesTheSameNotesBack()
        Using Here As New Scratch
            Dim Score = MidiScore.Load(MadeMidi(Here.Within("Made.mid")))
            Assert.Equal(480, Score.Ppq)
            ' Two notes of one pitch that overlap end in the order they began: the first off ends the
            ' first on.
            Assert.Equal({"1 0 60 100 480", "1 1200 60 60 720", "1 480 64 90 240", "1 480 67 80 240", "1 960 60 70 480", "10 240 36 120 120"},
                         NotesOf(Score))
            Assert.Equal({1, 10}, Score.Channels().Where(Function(C) C > 0).OrderBy(Function(C) C).ToArray())
            Assert.Equal(40, Score.ProgramOf(1))
            Assert.Equal("Drums", Score.Instrument(10))
            ' 400000 microseconds a beat: the second beat (tick 480) comes at 0.4 seconds.
            Assert.Equal(0.4, Score.Seconds(480), 6)

            Dim Saved = Here.Within("Saved.mid")
            Score.Save(Saved)
            Dim Again = MidiScore.Load(Saved)
            Assert.Equal(NotesOf(Score), NotesOf(Again))
            Assert.Equal(40, Again.ProgramOf(1))
            Assert.Equal(0.4, Again.Seconds(480), 6)
        End Using
    End Sub

    <Fact>
    Public Sub MidiScoreReadsARiffWrappedFileAndRefusesWhatIsNoMidi()
        Using Here As New Scratch
            Dim Plain = File.ReadAllBytes(MadeMidi(Here.Within("Made.mid")))
            ' An .rmi: "RIFF", size, "RMID", then a "data" chunk holding the standard file.
            Dim Wrapped As New MemoryStream
            Using Writer As New BinaryWriter(Wrapped)
                Writer.Write(System.Text.Encoding.ASCII.GetBytes("RIFF")) : Writer.Write(4 + 8 + Plain.Length)
                Writer.Write(System.Text.Encoding.ASCII.GetBytes("RMID"))
                Writer.Write(System.Text.Encoding.ASCII.GetBytes("data")) : Writer.Write(Plain.Length) : Writer.Write(Plain)
            End Using
            File.WriteAllBytes(Here.Within("Made.rmi"), Wrapped.ToArray())
            Assert.True(MidiScore.IsWrapped(Here.Within("Made.rmi")))
            Assert.False(MidiScore.IsWrapped(Here.Within("Made.mid")))
            Assert.Equal(NotesOf(MidiScore.Read(Plain)), NotesOf(MidiScore.Load(Here.Within("Made.rmi"))))

            File.WriteAllText(Here.Within("Not.mid"), "This is words, not music.")
            Assert.Throws(Of InvalidDataException)(Function() MidiScore.Load(Here.Within("Not.mid")))
        End Using
    End Sub

    ' ---- Peaks --------------------------------------------------------------------------

    <Fact>
    Public Sub PeaksOfARecordingFollowItsLoudness()
        Using Here As New Scratch
            Dim Wave = Here.Within("Loud then soft.wav")
            ' Each part is 172 bins of 256 frames, so no bin holds both.
            Dim Part = 172 * PeakSet.BinFrames
            Recording(Wave, (Part / 44100, 0.8F), (Part / 44100, 0.2F))
            Dim Peaks = AudioPeaks.Of(Wave, 44100, 1)
            Dim Clock = Stopwatch.StartNew()
            Do Until Peaks.IsComplete OrElse Clock.Elapsed.TotalSeconds > 20
                Threading.Thread.Sleep(20)
            Loop
            Assert.True(Peaks.IsComplete)
            Assert.Equal(2L * Part, Peaks.Frames)
            Assert.Equal(0.8, Peaks.PeakOf(0, Part), 3)
            Assert.Equal(0.2, Peaks.PeakOf(Part, 2 * Part), 3)
            ' The same file asked again is the same set, not a second decoding.
            Assert.Same(Peaks, AudioPeaks.Of(Wave, 44100, 1))
            ' Columns give each column the extremes of the frames under it.
            Dim Halves = Peaks.Columns(0, 0, Part, 2)
            Assert.Equal(2, Halves.Length)
            Assert.Equal(0.8F, Halves(0).High, 3)
            Assert.Equal(-0.8F, Halves(0).Low, 3)
            Assert.Equal(0.2F, Halves(1).High, 3)
        End Using
    End Sub

    ' ---- Music library ------------------------------------------------------------------

    ''' <summary>A recording with the tags given (Nothing leaves a tag unwritten).</summary>
    Private Shared Sub Tagged(FullPath As String, Title As String, Track As UInteger, Genre As String)
        Recording(FullPath, (0.2, 0.5F))
        If Title Is Nothing Then Return
        Using Tags = TagLib.File.Create(FullPath)
            Tags.Tag.Title = Title
            Tags.Tag.Track = Track
            Tags.Tag.Genres = {Genre}
            Tags.Save()
        End Using
    End Sub

    <Fact>
    Public Sub LibraryScanBuildsTheLibraryOfAFolderOfTaggedRecordings()
        Using Here As New Scratch
            Tagged(Here.Within("Ana", "(2021) Blue", "Opening.wav"), "The Opening", 1, "Jazz")
            Tagged(Here.Within("Ana", "(2021) Blue", "02 - second song.wav"), Nothing, 0, Nothing)
            Tagged(Here.Within("Ana", "Loose one.wav"), "Loose", 0, "Jazz")
            Tagged(Here.Within("Bo", "Red", "Red.wav"), "Red", 3, "Rock")
            Tagged(Here.Within(".hidden", "X", "x.wav"), "Hidden", 1, "Rock")
            File.WriteAllText(Here.Within("Bo", "Red", "notes.txt"), "not music")

            Dim Told = LibraryScan.Run(Here.Folder)
            Assert.Equal("", Told.Trouble)
            Assert.True(Told.Published)
            Assert.Equal(2, Told.Artists)
            Assert.Equal(3, Told.Albums)
            Assert.Equal(4, Told.Tracks)

            Using Library As New MusicLibrary(MusicLibrary.At(Here.Folder))
                Assert.Equal({"Ana", "Bo"}, Library.Artists().Select(Function(A) A.Name).OrderBy(Function(N) N).ToArray())
                Dim Ana = Library.Artists().Single(Function(A) A.Name = "Ana")
                Dim Albums = Library.Albums(Ana.Id)
                Dim Blue = Albums.Single(Function(A) A.Title = "Blue")
                Assert.Equal(2021, Blue.Year)
                Assert.Contains(Albums, Function(A) A.Title = "(Loose Tracks)")
                Dim Songs = Library.Tracks(Blue.Id).OrderBy(Function(T) T.Number).ToList()
                ' A tagged track keeps its tags; an untagged one is named and numbered from its file name.
                Assert.Equal({"second song", "The Opening"}, Songs.Select(Function(T) T.Title).OrderBy(Function(T) T).ToArray())
                Assert.Equal({1, 2}, Songs.Select(Function(T) T.Number).ToArray())
                Assert.Equal("Jazz", Songs.First().Genre)
                Assert.Equal("WAV", Songs.First().Codec)
                Assert.Equal(2, Library.TracksInGenre("Jazz").Count)
            End Using

            ' Brought up to date in place: a track gone and a new album come and go from the library.
            File.Delete(Here.Within("Bo", "Red", "Red.wav"))
            Tagged(Here.Within("Bo", "Green", "Green.wav"), "Green", 1, "Rock")
            Dim Again = LibraryScan.Sync(Here.Folder)
            Assert.Equal("", Again.Trouble)
            Assert.Equal(3, Again.Albums)
            Using Library As New MusicLibrary(MusicLibrary.At(Here.Folder))
                Dim Titles = Library.AllTracks().Select(Function(T) T.Title).OrderBy(Function(T) T).ToArray()
                Assert.Equal({"Green", "Loose", "second song", "The Opening"}, Titles)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LibraryScanRefusesToUpdateWhatWasNeverScanned()
        Using Here As New Scratch
            Tagged(Here.Within("Ana", "Blue", "One.wav"), "One", 1, "Jazz")
            Assert.Equal("Not scanned yet.", LibraryScan.Sync(Here.Folder).Trouble)
            Assert.Equal("No such folder.", LibraryScan.Run(Path.Combine(Here.Folder, "nowhere")).Trouble)
            Assert.False(MusicLibrary.Exists(Here.Folder))
        End Using
    End Sub

    ' ---- Jukebox ------------------------------------------------------------------------

    ''' <summary>Runs a jukebox on a window thread of its own, its messages pumped while it plays,
    ''' and asks Tick every tenth of a second, with the count of ticks, until it answers True.</summary>
    Private Shared Sub OnJukebox(Tick As Func(Of PlaylistBox, Integer, Boolean))
        Dim Done As New Threading.ManualResetEventSlim(False)
        Dim Window As New Threading.Thread(
            Sub()
                Using Form As New Form With {.Size = New Size(400, 700)}, Box As New PlaylistBox With {.Dock = DockStyle.Fill}
                    Form.Controls.Add(Box)
                    Dim Ticks As New Timer With {.Interval = 100}, Count = 0
                    AddHandler Ticks.Tick, Sub()
                                               Count += 1
                                               If Tick(Box, Count) OrElse Count > 60 Then Ticks.Stop() : Form.Close()
                                           End Sub
                    AddHandler Form.Shown, Sub() Ticks.Start()
                    Application.Run(Form)
                End Using
                Done.Set()
            End Sub)
        Window.SetApartmentState(Threading.ApartmentState.STA)
        Window.IsBackground = True
        Window.Start()
        Assert.True(Done.Wait(30000), "The jukebox stopped answering.")
    End Sub

    <Fact>
    Public Sub TheJukeboxPlaysItsQueueOneTrackAfterAnother()
        Using Here As New Scratch
            Dim First = Here.Within("01 First.wav"), Second = Here.Within("02 Second.wav")
            Recording(First, (0.4, 0.5F))
            Recording(Second, (5.0, 0.5F))
            Dim Seen As New List(Of String)
            OnJukebox(Function(Box, Count)
                          If Count = 1 Then Box.PlayNow({First, Second})
                          Seen.Add(Box.Playing & " " & Path.GetFileName(Box.OnDecks))
                          Return Box.Playing = 1
                      End Function)
            ' The first track plays on the first deck, then the box moves on to the second.
            Assert.Contains("0 01 First.wav", Seen)
            Assert.Equal(1, CInt(Seen.Last().Split(" "c)(0)))
            Assert.Contains("02 Second.wav", Seen.Last())
            ' A loaded track waits at its very start: loading skips none of it.
            Using Deck As New Decks
                Assert.True(Deck.Load(0, Second))
                Assert.Equal(0L, Deck.Position(0))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TheJukeboxQueuesFilesChosenBesideAFolder()
        Using Here As New Scratch
            Dim Album = Here.Within("Album", "01 Inside.wav"), Loose = Here.Within("Loose.wav")
            Recording(Album, (0.4, 0.5F))
            Recording(Loose, (0.4, 0.5F))
            Dim Queued As New List(Of String)
            OnJukebox(Function(Box, Count)
                          If Count = 1 Then Box.PlayLast({Path.GetDirectoryName(Album), Loose})
                          If Box.Tracks.Count < 2 Then Return False
                          Queued.AddRange(Box.Tracks.Select(AddressOf Path.GetFileName))
                          Return True
                      End Function)
            ' The file chosen on its own is queued after the folder's, not dropped with it.
            Assert.Equal({"01 Inside.wav", "Loose.wav"}, Queued.ToArray())
        End Using
    End Sub

    ' ---- Layers -------------------------------------------------------------------------

    <Fact>
    Public Sub ALayerOfClipsTellsWhichClipIsAtATime()
        Dim View As New TimeView()
        View.SetLimits(0, 60)
        View.SetRange(0, 60)
        Using Layer As New LayerAudio() With {.Size = New Size(800, 80)}
            Layer.View = View
            Dim First As New ClipAudio(0, 10, "First")
            Dim Second As New ClipAudio(20, 30, "Second")
            Assert.True(Layer.Add(First))
            Assert.True(Layer.Add(Second))
            Assert.Equal({"First", "Second"}, Layer.Clips().Select(Function(C) C.Text).ToArray())

            Dim Grip As StretchGrip
            Dim Middle = Layer.ItemRect(First).Top + Layer.ItemRect(First).Height \ 2
            Dim At = Function(Seconds As Double) Layer.HitTest(New Point(CInt(Layer.ToPixel(Seconds)), Middle), Grip)
            Assert.Same(First, At(5))
            Assert.Null(At(15))
            Assert.Same(Second, At(25))
            Assert.Equal(25.0, Layer.FromPixel(Layer.ToPixel(25)), 1)

            ' Clips on one layer do not overlap: one laid over another is refused, and a move onto
            ' another says which.
            Assert.False(Layer.Add(New ClipAudio(5, 12, "Over")))
            Assert.Equal(2, Layer.Clips().Count())
            Assert.Equal("That would overlap Second.", Layer.TryChange(First, 15, 25))
            Assert.Equal("", Layer.TryChange(First, 10, 20))
            Assert.Same(First, At(15))
        End Using
    End Sub

End Class
