Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports NAudio.Midi
Imports Xunit

''' <summary>
''' MIDI: a score opened by the MIDI document, shown in the piano roll and on staves, and
''' recorded to FLAC by FluidSynth through the document's Convert to FLAC.
''' </summary>
<Collection("Desktop Minder")>
Public Class MidiTests

    ''' <summary>A scale of eight eighth notes on a piano, at 120 beats a minute: two seconds.</summary>
    Friend Shared Sub Scale(FullPath As String)
        Dim Made As New MidiEventCollection(0, 480)
        Made.AddEvent(New TempoEvent(500000, 0), 0)
        Made.AddEvent(New PatchChangeEvent(0, 1, 0), 0)
        Dim Tick = 0
        For Each Pitch In {60, 62, 64, 65, 67, 69, 71, 72}
            Made.AddEvent(New NoteOnEvent(Tick, 1, Pitch, 100, 240), 0)
            Made.AddEvent(New NoteEvent(Tick + 240, 1, MidiCommandCode.NoteOff, Pitch, 0), 0)
            Tick += 240
        Next
        Made.AddEvent(New MetaEvent(MetaEventType.EndTrack, 0, Tick), 0)
        MidiFile.Export(FullPath, Made)
    End Sub

    <Fact>
    Public Sub ScoreShowsInRollAndStavesAndConvertsToFlac()
        Using Bench As New Workbench, Shown As New Form
            Dim Score = Bench.Within("Scale.mid")
            Scale(Score)
            Environment.SetEnvironmentVariable("NORBENIA_SOUNDFONT", "/usr/share/sounds/sf2/FluidR3_GM.sf2")
            MidiRender.LookAgain()
            Dim Document As New Document_Audio_MIDI
            Shown.Controls.Add(Document.Display) : Shown.Show()
            Assert.True(Workbench.Awaited(Document.Open(New FileItem(Score)), 120))

            Document.ApplyMode(DocumentMode.Roll)
            Document.RollView.Roll.ChooseAll()
            Assert.Equal(8, Document.RollView.Roll.Chosen.Count)
            Document.ApplyMode(DocumentMode.Notes)
            Dim Heads = Document.NotesView.Staves.Written.Parts.SelectMany(Function(P) P.Staves).
                SelectMany(Function(S) S.Signs).Sum(Function(S) S.Heads.Count)
            Assert.Equal(8, Heads)

            Dim Done = False
            Document_Audio_MIDI.ConvertAll({Score}, Shown, Sub() Done = True)
            Assert.True(Workbench.Pumped(Function() Done, 120))
            Dim Flac = Path.ChangeExtension(Score, ".flac")
            Assert.InRange(Workbench.SecondsOf(Flac), 1.9, 6)
            Assert.InRange(Workbench.LevelOf(Flac, 0.1, 1.5), 0.01, 1)
        End Using
    End Sub

End Class
