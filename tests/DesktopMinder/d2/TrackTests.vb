Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The track commands: tags edited in the tags dialog and written by TagLib, copied from one
''' track and pasted into another through the recordings' Tags menu, a folder's tracks numbered
''' in Set Track Numbers, and their loudness written as ReplayGain.
''' </summary>
<Collection("Desktop Minder")>
Public Class TrackTests

    ''' <summary>A FLAC of Seconds of a tone, made by ffmpeg, untagged.</summary>
    Friend Shared Sub Track(FullPath As String, Optional Seconds As Integer = 3, Optional Hertz As Integer = 440)
        ' ffmpeg writes a stereo sine tone (-ac 2) of the given pitch and length. No tags are
        ' written.
        Using Making = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("ffmpeg",
            $"-v error -y -f lavfi -i sine=frequency={Hertz}:duration={Seconds} -ac 2 ""{FullPath}""") With {.UseShellExecute = False})
            Making.WaitForExit()
        End Using
    End Sub

    ''' <summary>Does the command at Captions in the Document menu of Thing for the paths; with
    ''' Told, waits until it tells of the change.</summary>
    Friend Shared Sub Command(Thing As Thing_Base, Paths As IEnumerable(Of String), Told As Boolean, ParamArray Captions As String())
        ' The first caption is looked up among the document commands, and each later one among the
        ' submenus of the one before. For example, "Tags", "Paste" reaches Paste under Tags.
        Dim Item = Thing.Commands.Document_Commands.Named(Captions(0))
        For Each Caption In Captions.Skip(1) : Item = Item.Submenus.Named(Caption) : Next
        Dim Done = False
        ' The selection passes the paths, Nothing as owner, and a callback that sets Done when the
        ' command reports its change.
        Item.Does_With.Invoke(New Menu_Selection(Paths, Nothing, Sub() Done = True))
        ' When Told is False, this returns at once. The Copy before a Paste is called that way,
        ' and its effect shows only in the Paste.
        If Told Then Assert.True(Workbench.Pumped(Function() Done))
    End Sub

    ''' <summary>
    ''' Edits tags in the dialog, then copies them from one track and pastes them into another
    ''' through the Tags menu.
    ''' </summary>
    <Fact>
    Public Sub TagsAreEditedCopiedAndPasted()
        Using Bench As New Workbench
            Dim One = Bench.Within("Album", "one.flac"), Two = Bench.Within("Album", "two.flac")
            Track(One) : Track(Two)
            Using Dialog As New TagsDialog({One})
                Dialog.Choose("TITLE", "Morning")
                Dialog.Choose("ARTIST", "The Testers")
                ' Apply is expected to give 0 for these two edits on one file.
                Assert.Equal(0, Dialog.Apply())
            End Using
            ' TagLib reads the file again from disk, so this sees what Apply wrote, not what the
            ' dialog holds.
            Assert.Equal("Morning", TagLib.File.Create(One).Tag.Title)
            Assert.Equal("The Testers", TagLib.File.Create(One).Tag.FirstPerformer)

            Dim Recording As New Document_Audio_Recording
            Command(Recording, {One}, False, "Tags", "Copy")
            Command(Recording, {Two}, True, "Tags", "Paste")
            ' Only ARTIST is checked on the second track, read through TagFields rather than
            ' TagLib.
            Assert.Equal("The Testers", TagFields.Read(Two)("ARTIST"))
        End Using
    End Sub

    <Fact>
    Public Sub TagsSheetWritesEveryTrack()
        Using Bench As New Workbench
            Dim Tracks = {"one.flac", "two.flac"}.Select(Function(N) Bench.Within("Album", N)).ToList()
            For Each One In Tracks : Track(One) : Next
            ' Written makes a sheet file for the tracks, and ClaimsFile confirms that the tags
            ' document takes that file.
            Dim Sheet = Document_Tags.Written(Tracks)
            Assert.True(Document_Tags.ClaimsFile(Sheet))
            Using Document As New Document_Tags
                Assert.True(Workbench.Awaited(Document.Open(New FileItem(Sheet))))
                Document.Contents.Choose("ALBUM", "Together")
                ' Changing a field marks the document dirty. SaveDocument then writes the change
                ' through to every listed track.
                Assert.True(Document.IsDirty)
                Assert.True(Document.SaveDocument())
            End Using
            Assert.All(Tracks, Sub(One) Assert.Equal("Together", TagFields.Read(One)("ALBUM")))
        End Using
    End Sub

    ''' <summary>
    ''' Names a track from its tags, then converts it to MP3 with its tags kept.
    ''' </summary>
    <Fact>
    Public Sub TrackIsNamedFromItsTagsAndConverted()
        Using Bench As New Workbench, Shown As New Form
            Dim One = Bench.Within("Album", "one.flac")
            Track(One)
            ' The colon in the title checks how it is changed in the file name while the tag keeps
            ' it.
            TagFields.Write(One, "TITLE", "Morning: Early")
            Dim Recording As New Document_Audio_Recording
            ' Told is True, so this waits for the rename to be reported. The expected name numbers
            ' the track 01 and turns the colon into " -".
            Command(Recording, {One}, True, "Normalize", "Filename")
            Dim Named = Bench.Within("Album", "[01] Morning - Early.flac")
            Assert.True(File.Exists(Named))

            Dim Done = False
            ' Single picks the "Convert to" entry that has a submenu maker. That maker builds the
            ' format list for this selection, with Shown as owner and the callback that sets Done.
            Dim Kinds = Recording.Commands.Document_Commands.Single(Function(C) C.Caption = "Convert to" AndAlso C.Make_Submenus IsNot Nothing).Make_Submenus.Invoke(New Menu_Selection({Named}, Shown, Sub() Done = True))
            ' The first entry under MP3 starts the conversion, and the pump below waits up to 120
            ' seconds for it to report.
            Kinds.Single(Function(K) K.Caption = "MP3 (.mp3)").Submenus(0).Action.Invoke()
            Assert.True(Workbench.Pumped(Function() Done, 120))
            Dim Made = Path.ChangeExtension(Named, ".mp3")
            Assert.Equal("Morning: Early", TagFields.Read(Made)("TITLE"))
            ' Workbench.SecondsOf counts decoded samples at 44100 Hz stereo. The last argument
            ' compares to one decimal place.
            Assert.Equal(3.0, Workbench.SecondsOf(Made), 1)
        End Using
    End Sub

    <Fact>
    Public Sub FolderIsNumberedAndItsLoudnessWritten()
        Using Bench As New Workbench, Shown As New Form
            Dim Tracks = {"a.flac", "b.flac"}.Select(Function(N) Bench.Within("Album", N)).ToList()
            ' Different pitches make the two tracks differ for the loudness measure below.
            Track(Tracks(0), 3, 440) : Track(Tracks(1), 3, 660)
            Using Dialog As New TrackNumbersDialog(Tracks)
                Dialog.Show(Shown)
                Dialog.OK.PerformClick()
                ' The pump waits until the click has been handled and has set DialogResult to OK.
                Assert.True(Workbench.Pumped(Function() Dialog.DialogResult = DialogResult.OK))
            End Using
            ' The tracks are numbered in list order with two digits.
            Assert.Equal({"01", "02"}, Tracks.Select(Function(T) TagFields.Read(T)("TRACK")))

            ' NormalizeAsync is awaited with message pumping for up to 120 seconds. Its result
            ' lists any track that failed.
            Dim Measured = Workbench.Awaited(Loudness.NormalizeAsync(Tracks, True, False, Threading.CancellationToken.None, Nothing), 120)
            Assert.Empty(Measured.Failed)
            For Each One In Tracks
                ' Each track gets both a track gain and an album gain, written as text ending in "
                ' dB".
                Assert.EndsWith(" dB", TagFields.Read(One)("REPLAYGAIN_TRACK_GAIN"))
                Assert.EndsWith(" dB", TagFields.Read(One)("REPLAYGAIN_ALBUM_GAIN"))
            Next
        End Using
    End Sub

End Class
