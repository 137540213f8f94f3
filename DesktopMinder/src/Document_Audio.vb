Imports System.IO
Imports FenreVel

''' <summary>
''' The audio item on disc: the sound effects and the recordings.
''' </summary>
Public MustInherit Class Document_Audio : Inherits Document_Media

  ''' <summary>
  ''' This one value is used three ways: as the milliseconds waited for the sound-effect state, as
  ''' the width of the Title and Comment columns, and as the order of the Length column. Changing it
  ''' changes all three.
  ''' </summary>
  Friend Const SoundEffectGlance As Integer = 200

  ''' <summary>The one wording of the Normalize Loudness commands' tip.</summary>
  Private Const StandardLevel As String = "Set the audio volume to a standard level."

  Private Const Most As Integer = 512

  ''' <summary>
  ''' What is being written: "pasted" or "cleared". Empty while nothing is.
  ''' Many at once is no use.
  ''' </summary>
  Private Shared TagsUnderway As String = ""

  ''' <summary>The extensions a cover picture beside the recording may
  ''' have.</summary>
  Private Shared ReadOnly CoverTypes As String() =
    {".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp", ".tif", ".tiff"}

  ''' <summary>The disc pictures, resized, by their kind.</summary>
  Private Shared ReadOnly Discs As New Dictionary(Of String, Dictionary(Of Integer, Image))

  ''' <summary>The pictures found for each recording, by <see cref="Stamped"/>.</summary>
  Private Shared ReadOnly Sources As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' The pictures fitted to a size, by <see cref="Stamped"/> and the size.
  ''' It holds no more than 2048 fits.
  ''' </summary>
  Private Shared ReadOnly Fits As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)


  ''' <inheritdoc/>
  Public Overrides Function VerbCaption(Mode As DocumentMode) As String

    ' A recording is listened to, not read.
    If Mode = DocumentMode.Play Then Return "Listen"
    Return MyBase.VerbCaption(Mode)
  End Function

  ''' <inheritdoc/>
  Public Overrides Function Columns() As IEnumerable(Of FolderColumn)

    ' The columns from Disc on are hidden by default.
    Return New FolderColumn() {
      Written(FolderColumn.Read(
        "Track",
        "#",
        5,
        HorizontalAlignment.Right,
        40,
        True,
        Function(P) AudioFacts.Of_(P).TrackText,
        FileKind.Audio), "Track"),
      Written(FolderColumn.Read(
        "Title",
        "Title",
        10,
        HorizontalAlignment.Left,
        SoundEffectGlance,
        True,
        Function(P) AudioFacts.Of_(P).Title,
        FileKind.Audio), "Title"),
      Written(FolderColumn.Read(
        "Artist",
        "Artist",
        20,
        HorizontalAlignment.Left,
        160,
        True,
        Function(P) AudioFacts.Of_(P).Artist,
        FileKind.Audio), "Artist"),
      Written(FolderColumn.Read(
        "Album",
        "Album",
        22,
        HorizontalAlignment.Left,
        160,
        True,
        Function(P) AudioFacts.Of_(P).Album,
        FileKind.Audio), "Album"),
      Written(FolderColumn.Read(
        "AlbumArtist",
        "Album Artist",
        24,
        HorizontalAlignment.Left,
        140,
        True,
        Function(P) AudioFacts.Of_(P).AlbumArtist,
        FileKind.Audio), "AlbumArtist"),
      FolderColumn.Read(
        "Length",
        "Length",
        SoundEffectGlance,
        HorizontalAlignment.Right,
        70,
        True,
        Function(P) AudioFacts.Of_(P).LengthText,
        FileKind.Audio),
      FolderColumn.Read(
        "BitRate",
        "Bit rate",
        210,
        HorizontalAlignment.Right,
        80,
        True,
        Function(P) AudioFacts.Of_(P).BitrateText,
        FileKind.Audio),
      FolderColumn.Read(
        "Frequency",
        "Frequency",
        220,
        HorizontalAlignment.Right,
        80,
        True,
        Function(P) AudioFacts.Of_(P).FrequencyText,
        FileKind.Audio),
      FolderColumn.Read(
        "BitDepth",
        "Bit Depth",
        222,
        HorizontalAlignment.Right,
        70,
        True,
        Function(P) AudioFacts.Of_(P).BitDepthText,
        FileKind.Audio),
      FolderColumn.Read(
        "Quality",
        "Quality",
        223,
        HorizontalAlignment.Left,
        60,
        True,
        Function(P) AudioFacts.Of_(P).QualityText,
        FileKind.Audio),
      FolderColumn.Read(
        "Channels",
        "Channels",
        225,
        HorizontalAlignment.Left,
        70,
        True,
        Function(P) AudioFacts.Of_(P).ChannelsText,
        FileKind.Audio),
      FolderColumn.Read(
        "Disc",
        "Disc",
        3,
        HorizontalAlignment.Right,
        45,
        False,
        Function(P) AudioFacts.Of_(P).DiscText,
        FileKind.Audio),
      Written(FolderColumn.Read(
        "Composer",
        "Composer",
        26,
        HorizontalAlignment.Left,
        140,
        False,
        Function(P) AudioFacts.Of_(P).Composer,
        FileKind.Audio), "Composer"),
      FolderColumn.Read(
        "Conductor",
        "Conductor",
        28,
        HorizontalAlignment.Left,
        130,
        False,
        Function(P) AudioFacts.Of_(P).Conductor,
        FileKind.Audio),
      FolderColumn.Read(
        "Genre",
        "Genre",
        30,
        HorizontalAlignment.Left,
        110,
        False,
        Function(P) AudioFacts.Of_(P).Genre,
        FileKind.Audio),
      FolderColumn.Read(
        "Year",
        "Year",
        32,
        HorizontalAlignment.Right,
        50,
        False,
        Function(P) AudioFacts.Of_(P).YearText,
        FileKind.Audio),
      FolderColumn.Read(
        "BPM",
        "BPM",
        227,
        HorizontalAlignment.Right,
        50,
        False,
        Function(P) AudioFacts.Of_(P).BeatsText,
        FileKind.Audio),
      FolderColumn.Read(
        "Comment",
        "Comment",
        500,
        HorizontalAlignment.Left,
        SoundEffectGlance,
        False,
        Function(P) AudioFacts.Of_(P).Comment,
        FileKind.Audio),
      FolderColumn.Read(
        "Copyright",
        "Copyright",
        502,
        HorizontalAlignment.Left,
        160,
        False,
        Function(P) AudioFacts.Of_(P).Copyright,
        FileKind.Audio)}
  End Function

  ''' <summary>Gives a column the tag writing behind it.</summary>
  Friend Shared Function Written(Column As FolderColumn, Field As String) As FolderColumn

    Column.Writer =
      Function(FullPath, Value) AudioFacts.Write(FullPath, Field, Value)
    Column.Editable = Function(FullPath) AudioFacts.CanWrite(FullPath)
    Return Column
  End Function

  ''' <inheritdoc/>
  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)

    MyBase.Declare_Commands(Declared)

    ' Audio tracks: anything selected but a single folder. The commands
    ' that write into the files leave MIDI songs out.
    Dim Sound As Func(Of Menu_Selection, Boolean) =
      Function(S As Menu_Selection) S.Known(
      "audio tracks", Function() S.Count > 0 AndAlso
      (Not S.Single_ OrElse Not Directory.Exists(S.First)))
    ' One MIDI file anywhere in the selection hides every command that writes into the files.
    Dim NotSongs As Func(Of Menu_Selection, Boolean) =
      Function(S As Menu_Selection) Sound(S) AndAlso Not S.Paths.Any(
      AddressOf MidiRender.IsMidi)

    ' The Play commands must be added first, since the separator below looks Play up by name.
    Jukebox.Add_Play_Commands(Declared, Sound, Nothing)

    Declared.Document_Commands.Add_Separator(
      Declared.Document_Commands.Named("Play").Offered)

    Add_Number_Commands(Declared, NotSongs)
    Add_Tag_Commands(Declared, NotSongs)
    Add_Filename_Command(Declared, NotSongs)

    Add_Loudness_Commands(Declared, ForFolder:=False, Sound)

    Declared.Document_Commands.Add_Separator(NotSongs)

    Add_Convert_Commands(Declared, Sound)

    ' This separator shows only when the Convert commands could be offered.
    Declared.Document_Commands.Add_Separator(
      Function(S As Menu_Selection) Sound(S) AndAlso Recordings(S))
  End Sub

  ''' <summary>
  ''' Both of two filters; the second may be missing.
  ''' </summary>
  Private Shared Function Both(
      Own As Func(Of Menu_Selection, Boolean),
      Where As Func(Of Menu_Selection, Boolean)) As Func(Of Menu_Selection, Boolean)

    ' With no second filter, the first is returned unwrapped.
    If Where Is Nothing Then Return Own
    Return Function(S As Menu_Selection) Own(S) AndAlso Where(S)
  End Function

  ''' <summary>
  ''' Whether something is selected and every one of the selected is a
  ''' recording that can be read.
  ''' </summary>
  Private Shared Function Recordings(S As Menu_Selection) As Boolean

    ' All is true for an empty list, so the count check is what makes an empty selection false.
    Return S.Count > 0 AndAlso S.Paths.All(AddressOf AudioConvert.CanRead)
  End Function

  ''' <summary>
  ''' Offers the Tags submenu: edit, copy, paste and clear the tags, and mark
  ''' the recordings as sound effects.
  ''' </summary>
  Friend Shared Sub Add_Tag_Commands(Declared As Menu_Commands,
    Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)

    Dim Tags As Menu_Item = Declared.Document_Commands.Submenu("Tags")
    Tags.Offered = Where

    Tags.Submenus.Add_With("Edit", AddressOf Edit_Tags, Nothing)

    Tags.Submenus.Add_With("Copy",
      Sub(S) TagClipboard.Copy(S.Paths), Nothing)

    Dim Paste As Menu_Item = Tags.Submenus.Add_With("Paste", AddressOf Paste_Tags, Nothing)
    Paste.Refresh =
      Sub(S, Made)
        ' This is worked out at each refresh, since the clipboard can change between menus. For
        ' example, three copied sets from a.flac read "3 tracks' tags, from a.flac on".
        Made.Enabled = TagClipboard.HasTags
        If TagClipboard.HasTags Then
          Made.Tip =
            If(TagClipboard.Count = 1,
            "From " & IO.Path.GetFileName(TagClipboard.CopiedFrom),
            TagClipboard.Count & " tracks' tags, from " &
            IO.Path.GetFileName(TagClipboard.CopiedFrom) & " on")
        End If
      End Sub

    Tags.Submenus.Add_With("Clear", AddressOf Clear_Tags, Nothing)

    Dim SoundEffect As Menu_Item = Tags.Submenus.Add_With(
      "Sound Effect", AddressOf Mark_Sound_Effects, Nothing)
    SoundEffect.Tip = "A short sound, not a song: shown with its own " &
      "icon, and Sound effect is put in the Genre tag where the file " &
      "can hold it"
    SoundEffect.Refresh = AddressOf Show_Sound_Effects
  End Sub

  ''' <summary>
  ''' Opens the tags for editing: inline where the box around can show them,
  ''' otherwise in the dialog.
  ''' </summary>
  Private Shared Sub Edit_Tags(S As Menu_Selection)

    Dim Box As Desktop_General = Desktop_General.Around(S.Owner)

    ' With no box around, Editing stays empty and the dialog is used.
    Dim Editing As String = If(Box Is Nothing, "", Document_Tags.Written(S.Paths))
    If Editing <> "" Then
      Box.TryOpenInline(New FileItem(Editing))
      Return
    End If

    If TagsDialog.Edit(GeneralCommands.Window_(S.Owner), S.Paths) Then GeneralCommands.Told(S.After_Change)
  End Sub

  ''' <summary>
  ''' Reports the progress of a tag write in the status, at most every
  ''' quarter second.
  ''' </summary>
  ''' <returns>
  ''' The reporter.
  ''' </returns>
  Private Shared Function Reporting(Verb As String, Total As Integer,
    Where As Threading.SynchronizationContext) As Action(Of Integer, String)

    Dim OnActive As Stopwatch = Stopwatch.StartNew()
    Dim LastOn As Long = -1

    Return Sub(Index As Integer, Name As String)

      ' The first call always shows, since LastOn starts at -1. After that, a call within 250 ms
      ' of the last shown one is dropped, not queued, so the final index may not appear.
      If LastOn >= 0 AndAlso OnActive.ElapsedMilliseconds - LastOn < 250 Then Exit Sub
      LastOn = OnActive.ElapsedMilliseconds

      Dim Working As String =
        Verb & " tags: " & Index & " of " & Total & ", " & Name

      ' The reporter runs inside Task.Run. With a captured context, the status is posted back to
      ' that thread; with none, it is written from the calling thread.
      If Where Is Nothing Then MailChecks.Working(Working) : Exit Sub
      Where.Post(Sub(State) MailChecks.Working(Working), Nothing)
    End Sub
  End Function

  ''' <summary>
  ''' The noun for the files, one or more: films, recordings or, mixed,
  ''' files.
  ''' </summary>
  ''' <returns>
  ''' The noun.
  ''' </returns>
  Private Shared Function Noun(Paths As IEnumerable(Of String), Count As Integer) As String

    ' Paths sets the noun and Count sets the plural. For example, 2 films and 1 MP3 give "files",
    ' and an empty Paths gives "film".
    Dim Films As Integer = Paths.Count(AddressOf VideoFolder.IsFilmName)
    Dim What As String =
      If(Films = Paths.Count, "film",
      If(Films = 0, "recording", "file"))
    Return If(Count = 1, What, What & "s")
  End Function

  ''' <summary>
  ''' The words for the end of a tag write: how many were done and, when
  ''' some failed, the first reason given.
  ''' </summary>
  ''' <returns>
  ''' The words.
  ''' </returns>
  Private Shared Function Outcome(Done As String, Paths As IEnumerable(Of String),
    Total As Integer, Reasons As List(Of String)) As String

    Dim What As String = Noun(Paths, Total)

    If Reasons.Count = 0 Then Return Done & " " & Total & " " & What & "."

    Dim Why As String = Reasons.FirstOrDefault(Function(R) R <> "")
    ' Reasons.Count stands for the files not done. For example, 5 paths with 2 reasons read
    ' "Pasted tags into 3 of 5 recordings: " and then the first reason that is not empty. The
    ' reason's own closing periods are trimmed so that only one period ends the words.
    Return Done & " " & (Total - Reasons.Count) & " of " & Total & " " & What &
      If(Why Is Nothing, ".", ": " & Why.TrimEnd("."c) & ".")
  End Function

  ''' <summary>
  ''' The words for failed writes: the first reason when every failure gave
  ''' one, otherwise a general one.
  ''' </summary>
  ''' <returns>
  ''' The words.
  ''' </returns>
  Private Shared Function FailedWords(Failed As Integer, Reasons As List(Of String)) As String

    ' Failed counts writes, so it can exceed the number of files. The first reason is quoted only
    ' when no entry is empty; a file whose only failure was its cover leaves an empty entry and
    ' brings the general words.
    If Reasons.Count > 0 AndAlso Reasons.All(Function(R) R <> "") Then _
      Return Failed & " of the writes failed: " & Reasons(0)
    Return Failed & " of the writes failed: a file that would not take " &
      "the change."
  End Function

  ''' <summary>
  ''' Clears the tags and the covers of the recordings one by one, reporting
  ''' the progress. Returns the number of writes that failed; each file with
  ''' a failure adds its reason.
  ''' </summary>
  Private Shared Function Cleared(Paths As IList(Of String),
    Progress As Action(Of Integer, String), Reasons As List(Of String)) As Integer

    Dim Unready As Integer = 0
    For Number As Integer = 0 To Paths.Count - 1
      Dim FullPath As String = Paths(Number)
      Dim Because As String = ""
      Dim Scrapes As Integer = 0

      ' A failing progress report must not stop the clearing, so its exception is swallowed.
      Try : Progress(Number + 1, IO.Path.GetFileName(FullPath)) : Catch : End Try

      ' Every tag the file holds is emptied.
      Dim Tags As Dictionary(Of String, String) = TagFields.Read(FullPath)
      If Tags IsNot Nothing AndAlso Tags.Count > 0 Then
        Dim Failure As Exception = Nothing
        ' Every key the file holds is written back empty; a file with no tags skips the write.
        If Not TagFields.Write(FullPath, Tags.Keys.Select(
          Function(K As String) New KeyValuePair(Of String, String)(K, "")).ToList, Failure) Then
          Scrapes += 1
          Because = TagClipboard.ReasonOf(Failure, FullPath)
        End If
      End If
      ' A cover that fails to come out counts as a write of its own but gives no reason. A file
      ' can therefore add 2 failures and leave an empty reason behind.
      If TagFields.CoverOf(FullPath) IsNot Nothing AndAlso
        Not TagFields.RemoveCover(FullPath) Then Scrapes += 1
      Unready += Scrapes
      ' This adds one reason per file that had a failure, not one per write. Outcome relies on
      ' this when it takes Reasons.Count as the number of files not done.
      If Scrapes > 0 Then Reasons.Add(Because)
    Next
    Return Unready
  End Function

  ''' <summary>
  ''' Whether the selected are sound effects, looked up on a worker thread
  ''' and remembered for the selection.
  ''' </summary>
  ''' <returns>
  ''' The state.
  ''' </returns>
  Private Shared Function Sound_Effects_Of(S As Menu_Selection) As Task(Of CheckState)
    ' Known keeps one lookup per selection, so the Refresh and the Mark command share the same
    ' task.
    Return S.Known("sound effects", Function() Task.Run(Function() SoundEffects.StateOf(S.Paths.ToList)))
  End Function

  ''' <summary>
  ''' Shows whether the selection is marked as sound effects; an answer that
  ''' takes longer than a glance follows when it comes.
  ''' </summary>
  Private Shared Sub Show_Sound_Effects(S As Menu_Selection, Made As Menu_Item)

    Dim Looking As Task(Of CheckState) = Sound_Effects_Of(S)
    ' The menu waits at most 200 ms. The Catch swallows a faulted lookup, whose state then shows
    ' as Indeterminate.
    Try : Looking.Wait(SoundEffectGlance) : Catch : End Try
    Made.Check_State = If(Looking.Status = TaskStatus.RanToCompletion,
      Looking.Result, CheckState.Indeterminate)
    ' A slow answer replaces the Indeterminate mark once it comes; a lookup that fails leaves the
    ' mark as it is.
    If Not Looking.IsCompleted Then _
      Looking.ContinueWith(Sub(Done)
                             If Done.Status = TaskStatus.RanToCompletion Then _
                               Made.Check_State = Done.Result
                           End Sub)
  End Sub


  ''' <summary>
  ''' Offers the setting of the track numbers.
  ''' </summary>
  Friend Shared Sub Add_Number_Commands(Declared As Menu_Commands,
    Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)

    Declared.Document_Commands.Add_With("Set Track Numbers...",
      AddressOf Number_Tracks, Where)
  End Sub

  ''' <summary>
  ''' Sets the track numbers of the selected in the dialog.
  ''' </summary>
  Private Shared Sub Number_Tracks(S As Menu_Selection)

    If TrackNumbersDialog.Assign(GeneralCommands.Window_(S.Owner), S.Paths) Then GeneralCommands.Told(S.After_Change)
  End Sub

  ''' <summary>
  ''' Offers the renaming of the tracks after their tags, under Normalize.
  ''' </summary>
  ''' <param name="Declared">
  ''' The commands the renaming is added to.
  ''' </param>
  Friend Shared Sub Add_Filename_Command(Declared As Menu_Commands,
    Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)

    Declared.Document_Commands.Submenu("Normalize").Submenus.Add_With(
      "Filename", AddressOf Name_From_Tags, Where)
  End Sub

  ''' <summary>
  ''' Renames the tracks after their tags, and lists those left as they were
  ''' because their new name is taken.
  ''' </summary>
  Private Shared Sub Name_From_Tags(S As Menu_Selection)

    Dim Settled As New List(Of String)

    Using New Busy(False)
      For Each Track As String In S.Paths
        ' An empty answer is taken to mean that the new name is already in use.
        If TrackNames.Normalize(Track) = "" Then Settled.Add(IO.Path.GetFileName(Track))
      Next
    End Using

    If Settled.Count > 0 Then
      ' At most 12 names are listed, with "..." for the rest.
      MessageBox.Show(GeneralCommands.Window_(S.Owner),
        "Not renamed, since something is already called what they would be:" &
        vbCrLf & vbCrLf & String.Join(vbCrLf, Settled.Take(12)) &
        If(Settled.Count > 12, vbCrLf & "...", ""), "Normalize Filename",
        MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End If
    GeneralCommands.Told(S.After_Change)
  End Sub

  ''' <summary>
  ''' Lists the tracks that could not be normalized, if any.
  ''' </summary>
  Private Shared Sub Reported(Window As IWin32Window, Result As Loudness.Outcome)

    ' A missing outcome shows nothing.
    If Result IsNot Nothing AndAlso Result.Failed.Count <> 0 Then _
      MessageBox.Show(Window, "Not written, since they could not be " &
        "heard or would not take the tags:" & vbCrLf & vbCrLf &
        String.Join(vbCrLf, Result.Failed.Take(12)) &
        If(Result.Failed.Count > 12, vbCrLf & "...", ""),
        "Normalize Loudness", MessageBoxButtons.OK, MessageBoxIcon.Warning)
  End Sub

  ''' <summary>
  ''' Offers Normalize Loudness: the ReplayGain of each track, or of each
  ''' album too, written into the files' tags. The music itself is not
  ''' changed.
  ''' </summary>
  ''' <param name="ForFolder">
  ''' Whether the tracks under the one selected folder are meant, rather than
  ''' the selected recordings.
  ''' </param>
  Friend Shared Sub Add_Loudness_Commands(Declared As Menu_Commands,
    ForFolder As Boolean, Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)

    ' For a folder, a single selection is enough and its tracks are gathered later. Otherwise
    ' every selected item must be a readable recording.
    Dim Heard As Func(Of Menu_Selection, Boolean) =
      Both(Function(S As Menu_Selection) _
        Preferences.NormalizeAny AndAlso
        (If(ForFolder, S.Single_, Recordings(S))), Where)

    Dim Normalize As Menu_List = Declared.Document_Commands.Submenu("Normalize").Submenus
    ' The note is offered only while the converter is not ready and Loudness only while it is, so
    ' just one of the two shows.
    Ffmpeg_Needed(Normalize, "Loudness", Heard)

    Dim Loudness As New Menu_Item("Loudness") With {
      .Tip = StandardLevel,
      .Offered = Function(S As Menu_Selection)
                   Return AudioConvert.Ready AndAlso Heard(S)
                 End Function}
    Normalize.Add(Loudness)

    ' Each track on its own, or the albums' loudness as well; an album
    ' needs more than one track.
    Loudness.Submenus.Add_With("Track",
      Sub(S) Normalize_Loudness(S, WithAlbums:=False, ForFolder), Nothing).Tip = StandardLevel

    Dim AnAlbum As Menu_Item = Loudness.Submenus.Add_With("Album",
      Sub(S) Normalize_Loudness(S, WithAlbums:=True, ForFolder), Nothing)
    AnAlbum.Tip = StandardLevel
    If Not ForFolder Then
      ' For a folder this stays enabled, since the tracks are not known until they are gathered.
      AnAlbum.Refresh = Sub(S, Made) Made.Enabled = S.Count > 1
    End If
  End Sub

  ''' <summary>
  ''' A note in place of a command while the converter it needs is missing;
  ''' its tip names what is missing.
  ''' </summary>
  Private Shared Sub Ffmpeg_Needed(Into As Menu_List, Caption As String,
    Wanted As Func(Of Menu_Selection, Boolean))

    Dim Note As Menu_Item = Into.Add_Note(Caption, "")
    Note.Offered = Function(S As Menu_Selection) Not AudioConvert.Ready AndAlso Wanted(S)
    Note.Refresh = Sub(S, Made) Made.Tip = "Needs " & AudioConvert.Missing
  End Sub

  ''' <summary>
  ''' Works out the loudness of the recordings and writes it into their
  ''' tags. For a folder, its tracks are gathered and the work confirmed
  ''' first.
  ''' </summary>
  ''' <param name="WithAlbums">
  ''' Whether each album's loudness is worked out as well.
  ''' </param>
  ''' <param name="ForFolder">
  ''' Whether the tracks under the one selected folder are meant.
  ''' </param>
  Private Shared Async Sub Normalize_Loudness(S As Menu_Selection,
    WithAlbums As Boolean, ForFolder As Boolean)

    Dim Window As IWin32Window = GeneralCommands.Window_(S.Owner)
    Dim Content As List(Of String) = S.Paths.ToList

    If ForFolder Then
      Using New Busy(False)
        Content = Await Task.Run(Function() Loudness.TracksUnder(S.First))
      End Using

      If Content.Count = 0 Then
        MessageBox.Show(Window,
          "There are no recordings in " & IO.Path.GetFileName(S.First.TrimEnd("\"c)) & ".",
          "Normalize Loudness", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Exit Sub
      End If

      ' Albums are counted as distinct folders, ignoring case. For example, 10 tracks in two
      ' folders read "10 tracks in 2 albums".
      Dim AlbumsOf As Integer =
        Content.Select(Function(P) IO.Path.GetDirectoryName(P)).
          Distinct(StringComparer.OrdinalIgnoreCase).Count

      If MessageBox.Show(Window, "Listen to " & Content.Count & If(Content.Count = 1, " track", " tracks") & " in " & AlbumsOf & If(AlbumsOf = 1, " album", " albums") & " and write their ReplayGain into the files' tags?" &
      vbCrLf & vbCrLf & If(WithAlbums, "Every track is heard again, and each album's loudness worked " &
      "out afresh. ", "Every track is heard again, and any album loudness " &
      "already in the tags is taken out. ") & "This can take a while: the strip " &
      "at the foot of the window shows how far it has got, and clicking it " &
      "stops it.", "Normalize Loudness", MessageBoxButtons.OKCancel,
      MessageBoxIcon.Question) <> DialogResult.OK Then Exit Sub

    End If

    Dim Result As Loudness.Outcome = Await Loudness.NormalizeAsync(Content, WithAlbums, False,
      Threading.CancellationToken.None, Nothing, Double.NaN)

    Reported(Window, Result)
    GeneralCommands.Told(S.After_Change)
  End Sub

  ''' <summary>
  ''' Offers Convert to: each recording written beside itself as another
  ''' kind, or as a kind asked for. Where the converter is missing, a note
  ''' says so.
  ''' </summary>
  Friend Shared Sub Add_Convert_Commands(Declared As Menu_Commands,
    Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)

    Dim Convert As Func(Of Menu_Selection, Boolean) =
      Both(AddressOf Recordings, Where)

    Ffmpeg_Needed(Declared.Document_Commands, "Convert to", Convert)

    Declared.Document_Commands.Add_Made("Convert to",
      AddressOf Convert_Kinds,
      Function(S As Menu_Selection) AudioConvert.Ready AndAlso Convert(S))
  End Sub

  ''' <summary>
  ''' The kinds the selection can be converted to: all but the one they all
  ''' share, MP3 with its levels, and Any... to ask.
  ''' </summary>
  Private Shared Function Convert_Kinds(S As Menu_Selection) As IEnumerable(Of Menu_Item)

    ' The kind the selection already is, if they are all of one.
    Dim From As AudioConvert.Kind = AudioConvert.KindOf(S.First)
    ' Kinds are compared with IsNot, that is by reference. A mixed selection sets From to Nothing,
    ' so every kind is offered.
    If S.Paths.Any(Function(P) AudioConvert.KindOf(P) IsNot From) Then From = Nothing

    Dim Menu As New Menu_List

    For Each What As AudioConvert.Kind In AudioConvert.Kinds
      If What Is From Then Continue For

      Dim Into As String = What.Caption & " (" & What.Extension & ")"
      ' The extension is compared in lower case exactly, so only a Kind whose extension is ".mp3"
      ' gets the levels submenu.
      If What.Extension = ".mp3" Then
        ' MP3 offers its levels in a submenu.
        Dim Levels As New List(Of Menu_Item)
        For Each How As AudioConvert.Level In What.Levels
          Levels.Add(New Menu_Item(How.Caption,
            Sub() Beside(S, What, How)))
        Next
        Menu.Add(Into, Levels, True, "")
      Else
        Menu.Add(Into, Sub() Beside(S, What, Nothing), True, "")
      End If

    Next

    Menu.Add_Separator(Nothing)

    Menu.Add("Any...", Sub() Convert_As_Asked(S), True, "")

    Return Menu

  End Function

  ''' <summary>
  ''' Asks for the kind and the level and, for one recording, the target,
  ''' then converts.
  ''' </summary>
  Private Shared Sub Convert_As_Asked(S As Menu_Selection)

    Dim Chosen As AudioConvertDialog.Choice = AudioConvertDialog.Ask(S.Owner, S.Paths)
    If Chosen Is Nothing Then Exit Sub

    ' Only a single recording uses the chosen target; many are always written beside themselves.
    If S.Single_ Then
      Convert(S.First, Chosen.Target, Chosen.Kind, Chosen.Level, S.Owner, S.After_Change)
    Else
      Beside(S, Chosen.Kind, Chosen.Level)
    End If
  End Sub

  ''' <summary>
  ''' Converts each of the selected beside itself into the kind.
  ''' </summary>
  Private Shared Sub Beside(S As Menu_Selection,
    Kind As AudioConvert.Kind, Level As AudioConvert.Level)

    If S.Single_ Then
      Convert(S.First, AudioConvert.Beside(S.First, Kind),
        Kind, Level, S.Owner, S.After_Change)
    Else
      ConvertMany(S.Paths, Kind, Level, S.Owner, S.After_Change)
    End If
  End Sub

  ''' <summary>
  ''' Adds the recording's tags and the facts of its sound to the
  ''' properties of a single file.
  ''' </summary>
  Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))

    MyBase.Describing(Sheet, Items)

    If Sheet Is Nothing OrElse Items Is Nothing OrElse
      Items.Count <> 1 OrElse Items(0) Is Nothing OrElse Items(0).IsShellItem Then Exit Sub

    Dim Facts As AudioFacts = AudioFacts.Of_(Items(0).FullName)
    ' With neither a length nor a title, there is nothing to show.
    If Facts.Seconds <= 0 AndAlso Facts.Title = "" Then Exit Sub

    Dim RecordingGroup As PropertyGroup = Sheet.GroupNamed("Recording")

    If Facts.TrackText <> "" Then _
      RecordingGroup.Add("Track", Facts.TrackText)
    If Facts.Title <> "" Then _
      RecordingGroup.Add("Title", Facts.Title)
    If Facts.Artist <> "" Then _
      RecordingGroup.Add("Artist", Facts.Artist)
    If Facts.Album <> "" Then _
      RecordingGroup.Add("Album", Facts.Album)
    ' The album artist is shown only when it differs from the artist.
    If Facts.AlbumArtist <> "" AndAlso Facts.AlbumArtist <> Facts.Artist Then _
      RecordingGroup.Add("Album artist", Facts.AlbumArtist)
    If Facts.YearText <> "" Then _
      RecordingGroup.Add("Year", Facts.YearText)
    If Facts.Genre <> "" Then _
      RecordingGroup.Add("Genre", Facts.Genre)

    ' The sound itself.
    If Facts.LengthText <> "" Then _
      RecordingGroup.Add("Length", Facts.LengthText)
    If Facts.BitrateText <> "" Then _
      RecordingGroup.Add("Bit rate", Facts.BitrateText)
    If Facts.FrequencyText <> "" Then _
      RecordingGroup.Add("Frequency", Facts.FrequencyText)
    If Facts.BitDepthText <> "" Then _
      RecordingGroup.Add("Bit depth", Facts.BitDepthText)
    If Facts.ChannelsText <> "" Then _
      RecordingGroup.Add("Channels", Facts.ChannelsText)
    If Facts.QualityText <> "" Then _
      RecordingGroup.Add("Quality", Facts.QualityText & If(Facts.Lossless, " (lossless)", ""))
  End Sub

  ''' <summary>
  ''' The display, where playing does not start by itself.
  ''' </summary>
  Protected Overrides Function BuiltDisplay() As Control

    Dim MadeDisplay As Control = MyBase.BuiltDisplay()

    ' This is set after the base display is built, so it overrides whatever that set.
    Screen_.AutoPlay = False

    Return MadeDisplay
  End Function

  ''' <summary>
  ''' The small picture of the recording: its disc, or else a picture found
  ''' for it.
  ''' </summary>
  ''' <param name="FullPath">
  ''' The file's complete name.
  ''' </param>
  ''' <param name="Side">
  ''' The longest side.
  ''' </param>
  ''' <param name="OrIcon">
  ''' Whether the disc may stand for the recording.
  ''' </param>
  ''' <returns>
  ''' The picture.
  ''' </returns>
  Public Overrides Function Thumbnail(FullPath As String, Side As Integer,
    Optional OrIcon As Boolean = True) As Image

    ' With OrIcon, the disc comes first, so the found picture is reached only when no disc is
    ' given.
    If OrIcon Then
      Dim Facing As Image = DiscFor(FullPath, Side, False)
      If Facing IsNot Nothing Then Return Facing
    End If

    Dim Picture As Image = Found(FullPath)
    Return If(Picture Is Nothing, MyBase.Thumbnail(FullPath, Side, OrIcon),
      Fitted(FullPath, Picture, Side))
  End Function

  ''' <summary>
  ''' The cover in the recording's tags, its disc being the reserve.
  ''' </summary>
  ''' <returns>
  ''' The picture, or nothing if there is none.
  ''' </returns>
  Public Shared Function SleeveOf(FullPath As String, Side As Integer) As Image

    Try
      ' The tag picture is disposed once it is sized. Sized gets a fresh dictionary, so nothing is
      ' kept from it.
      Using Sleeve As Image = AlbumArt.InTags(FullPath)
        If Sleeve IsNot Nothing Then _
          Return Artwork.Sized(Sleeve, Side, New Dictionary(Of Integer, Image))
      End Using
    Catch
    End Try

    Return DiscFor(FullPath, Side, False)
  End Function

  ''' <summary>
  ''' The picture shown while a recording plays: a cover picture beside it,
  ''' the cover in its tags, the folder's picture, or else its disc.
  ''' </summary>
  ''' <returns>
  ''' The picture, or nothing if there is none.
  ''' </returns>
  Public Shared Function ListenPictureOf(FullPath As String, Side As Integer) As Image

    Dim Found As Image = Nothing

    Try

      ' A picture named cover beside the recording comes first, the
      ' largest if there are several.
      Dim Folder As String = IO.Path.GetDirectoryName(FullPath)
      ' Nothing compares equal to "" in VB, so a path without a folder skips the search.
      If Folder <> "" AndAlso IO.Directory.Exists(Folder) Then
        Dim CoverNamed As String = IO.Directory.EnumerateFiles(Folder).
          Where(Function(P) IO.Path.GetFileNameWithoutExtension(P).
            Equals("cover", StringComparison.OrdinalIgnoreCase) AndAlso
            CoverTypes.Contains(IO.Path.GetExtension(P).ToLowerInvariant)).
          OrderByDescending(Function(P) New IO.FileInfo(P).Length).
          FirstOrDefault
        If CoverNamed IsNot Nothing Then Found = Loaded(CoverNamed)
      End If

      ' Then the cover in the tags, then the folder's picture.
      If Found Is Nothing Then Found = AlbumArt.InTags(FullPath)
      If Found Is Nothing AndAlso Folder <> "" Then
        Dim Folded As String = AlbumArt.In_(Folder)
        If Folded <> "" Then Found = Loaded(Folded)
      End If

      If Found IsNot Nothing Then
        ' Found is disposed in the Finally, even when Sized throws.
        Try : Return Artwork.Sized(Found, Side, New Dictionary(Of Integer, Image))
        Finally : Found.Dispose() : End Try
      End If

    Catch
    End Try

    ' Any failure above, or no picture at all, falls back to the disc.
    Return DiscFor(FullPath, Side, False)
  End Function

  ''' <summary>
  ''' The disc picture for the recording, by its quality or as a sound
  ''' effect, resized and kept for reuse.
  ''' </summary>
  ''' <param name="ForceEditing">
  ''' Whether the picture for a recording being edited is wanted.
  ''' </param>
  ''' <returns>
  ''' The image, or nothing when there is none.
  ''' </returns>
  Friend Shared Function DiscFor(FullPath As String, Side As Integer,
                                 Optional ForceEditing As Boolean = False) As Image
    Try

      ' A recording whose project is still being edited shows the disc of
      ' the project's playable file or, lacking it, of its original.
      Dim Editing As String = FullPath
      ' ForceEditing skips the project lookup and leaves Editing empty below. The quality is then
      ' Unknown and it is never a sound effect.
      Dim Of_Project As String =
        If(ForceEditing, "", ProjectFolders.ProjectFor(FullPath))
      Dim MyEditing As Boolean = ForceEditing
      If Of_Project <> "" Then
        ' A project counts as being edited while it is pending or while its file does not exist.
        MyEditing = ProjectFolders.IsPending(Of_Project) OrElse
                                               Not IO.File.Exists(ProjectFolders.FileOf(Of_Project))
      End If

      If MyEditing AndAlso Of_Project <> "" Then
        Editing = AudioFolder.PlayableOf(Of_Project)
        ' The playable file is preferred; an empty answer falls back to the original.
        If Editing = "" Then Editing = AudioFolder.OriginalOf(Of_Project)
      ElseIf MyEditing Then
        Editing = ""
      End If

      ' A sound effect has a disc of its own; the others show their quality.
      Dim Effect As Boolean =
        Editing <> "" AndAlso SoundEffects.IsIt(Editing)
      Dim Quality As SuperAudio.AudioQuality =
        If(Editing = "", SuperAudio.AudioQuality.Unknown,
        AudioFacts.Of_(Editing).Quality)

      Dim Source As Image =
        If(Effect, Artwork.ForSoundEffect(MyEditing),
        Artwork.ForQuality(Quality, MyEditing))
      ' A non-positive side returns before anything is cached.
      If Source Is Nothing OrElse Side <= 0 Then Return Nothing

      Dim Resized As Dictionary(Of Integer, Image) = Nothing
      ' The key must cover everything that chose Source: "SFX" or the quality's name, plus "x"
      ' while editing. For example, an unknown quality being edited gives "Unknownx".
      Dim SourceKey As String = String.Concat(If(Effect, "SFX", Quality.ToString()), If(MyEditing, "x", ""))
      SyncLock Discs
        If Not Discs.TryGetValue(SourceKey, Resized) Then
          Resized = New Dictionary(Of Integer, Image)
          Discs(SourceKey) = Resized
        End If
      End SyncLock

      Return Artwork.Sized(Source, Side, Resized)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The picture found for the recording: the cover in its tags, else the
  ''' picture of its folder or of the folder above. Kept by
  ''' <see cref="Stamped"/>, so a change is found anew.
  ''' </summary>
  ''' <returns>
  ''' The picture, or nothing if none is there.
  ''' </returns>
  Private Shared Function Found(FullPath As String) As Image

    If String.IsNullOrEmpty(FullPath) Then Return Nothing

    ' The key holds the write times, so a changed file or folder misses the store and is read
    ' anew.
    Dim Distinct As String = Stamped(FullPath)
    SyncLock Sources
      Dim Known As Image = Nothing
      ' A stored Nothing is found too, so a recording without a picture is not searched again
      ' until its stamp changes.
      If Sources.TryGetValue(Distinct, Known) Then _
        Return Known
    End SyncLock

    Dim Picture As Image = Nothing
    Try
      Picture = AlbumArt.InTags(FullPath)
      If Picture Is Nothing Then
        Dim Album As String = IO.Path.GetDirectoryName(FullPath)
        Picture = Loaded(AlbumArt.Named(Album))
        ' In VB, Nothing compares equal to "", so this also stops at a root that has no folder
        ' above.
        If Picture Is Nothing AndAlso Album <> "" Then _
          Picture = Loaded(AlbumArt.Named(IO.Path.GetDirectoryName(Album)))
      End If
    Catch
      Picture = Nothing
    End Try

    SyncLock Sources
      ' At 512 entries the whole store is emptied rather than trimmed.
      If Sources.Count >= Most Then Sources.Clear()
      Sources(Distinct) = Picture
    End SyncLock

    Return Picture
  End Function

  ''' <summary>
  ''' A key for the file as it now is: its path and the write times of it,
  ''' its folder and the folder above, so that a change shows without
  ''' reading the picture again.
  ''' </summary>
  ''' <param name="FullPath">
  ''' The complete name of the file.
  ''' </param>
  ''' <returns>
  ''' The stamp.
  ''' </returns>
  Private Shared Function Stamped(FullPath As String) As String

    Dim Stamp As New Text.StringBuilder(FullPath)
    Try
      ' A failing time read stops the appending; the key is then the path plus whatever was read
      ' before. For example, a readable file two folders deep gives "path|ticks|ticks|ticks".
      Stamp.Append("|").Append(IO.File.GetLastWriteTimeUtc(FullPath).Ticks)
      Dim Folder As String = IO.Path.GetDirectoryName(FullPath)
      If Folder <> "" Then
        Stamp.Append("|").Append(IO.Directory.GetLastWriteTimeUtc(Folder).Ticks)
        Dim Parent As String = IO.Path.GetDirectoryName(Folder)
        If Parent <> "" Then _
          Stamp.Append("|").Append(IO.Directory.GetLastWriteTimeUtc(Parent).Ticks)
      End If
    Catch
    End Try
    Return Stamp.ToString
  End Function

  ''' <summary>
  ''' Loads a picture from its file without keeping the file open.
  ''' </summary>
  ''' <param name="PicturePath">
  ''' The picture's complete name.
  ''' </param>
  ''' <returns>
  ''' The image, or nothing if it cannot be loaded.
  ''' </returns>
  Private Shared Function Loaded(PicturePath As String) As Image
    If String.IsNullOrEmpty(PicturePath) Then Return Nothing

    Try
      ' GDI+ needs a stream kept open for as long as its image lives. Copying into a new Bitmap
      ' lets the stream close, and reading the bytes first leaves the file unlocked.
      Using Bytes As New IO.MemoryStream(IO.File.ReadAllBytes(PicturePath)), Read As Image = Image.FromStream(Bytes)
        Return New Bitmap(Read)
      End Using
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The picture resized to the side, kept by <see cref="Stamped"/> and the
  ''' side; past 2048 fits, the store starts anew.
  ''' </summary>
  ''' <param name="FullPath">
  ''' The complete name of the file the picture stands for.
  ''' </param>
  ''' <param name="Picture">
  ''' The picture to be resized.
  ''' </param>
  ''' <param name="Side">
  ''' The longest side.
  ''' </param>
  ''' <returns>
  ''' The image.
  ''' </returns>
  Private Shared Function Fitted(FullPath As String, Picture As Image, Side As Integer) As Image

    ' The side is part of the key, so "…|96" and "…|256" are kept apart.
    Dim Distinct As String = Stamped(FullPath) & "|" & Side
    SyncLock Fits
      Dim Known As Image = Nothing
      If Fits.TryGetValue(Distinct, Known) Then Return Known

      Dim Fit As Image = Artwork.Sized(Picture, Side, New Dictionary(Of Integer, Image))
      ' At 2048 fits the whole store is emptied.
      If Fits.Count >= 2048 Then Fits.Clear()
      Fits(Distinct) = Fit

      Return Fit
    End SyncLock
  End Function

  Protected Sub Dress(FullPath As String)

    Try
      ' The listening picture is asked for at 512 on its longest side; Artwork.ForMusic stands in
      ' when none is found.
      Screen_.NoCover = If(ListenPictureOf(FullPath, Most), Artwork.ForMusic())
    Catch
    End Try
  End Sub

  Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
    ' Shell items have no file to look for a cover beside.
    If NewItem IsNot Nothing AndAlso Not NewItem.IsShellItem Then _
      Dress(NewItem.FullName)
    Return MyBase.LoadDocument(NewItem)
  End Function

  ''' <summary>
  ''' Pastes the copied tags onto the selected recordings, one set each in
  ''' order, with the progress in the status and the outcome told at the
  ''' end.
  ''' </summary>
  Private Shared Async Sub Paste_Tags(S As Menu_Selection)

    If Document_Audio.TagsUnderway <> "" Then
      MailChecks.Tell("Tags are being " & TagsUnderway & " already.")
      Exit Sub
    End If

    ' This is set before the first await. Paste and Clear share this one guard, so only one tag
    ' write runs at a time.
    TagsUnderway = "pasted"
    Dim Reasons As New List(Of String)
    ' Only the first Count selected get a set each, so the counts in the words that follow cover
    ' just those.
    Dim Paths As List(Of String) =
      S.Paths.Take(TagClipboard.Count).ToList
    Dim Report As Action(Of Integer, String) =
      Reporting("Pasting", Paths.Count,
        Threading.SynchronizationContext.Current)

    Dim Failed As Integer
    Try
      Using New Busy(False)
        Failed = Await Task.Run(Function() _
          TagClipboard.Paste(S.Paths, Report, Reasons))
      End Using
    Finally
      TagsUnderway = ""
    End Try

    ' Nothing is reported when no recording had a set to take.
    If Paths.Count > 0 Then MailChecks.Tell(Document_Audio.Outcome(
      "Pasted tags into", Paths, Paths.Count, Reasons))

    If Failed > 0 Then _
      MessageBox.Show(GeneralCommands.Window_(S.Owner), Document_Audio.FailedWords(Failed, Reasons),
      "Paste Tags", MessageBoxButtons.OK, MessageBoxIcon.Warning)

    GeneralCommands.Told(S.After_Change)
  End Sub

  ''' <summary>
  ''' Marks the selected as sound effects, or unmarks them when they all are
  ''' marked already.
  ''' </summary>
  Private Shared Async Sub Mark_Sound_Effects(S As Menu_Selection)

    Dim Looking As Task(Of CheckState) = Sound_Effects_Of(S)
    ' This does not wait. The selection is unmarked only when the lookup has already finished with
    ' every one of them marked; otherwise they are all marked.
    Dim Making As Boolean = Looking.Status <> TaskStatus.RanToCompletion _
      OrElse Not (Looking.Result = CheckState.Checked)

    Using New Busy(False)
      Await Task.Run(Sub()
                       SoundEffects.Mark(S.Paths.ToList, Making)
                     End Sub)
    End Using

    GeneralCommands.Told(S.After_Change)
  End Sub


  ''' <summary>
  ''' Takes every tag and the cover out of the selected recordings, once
  ''' asked.
  ''' </summary>
  Private Shared Async Sub Clear_Tags(S As Menu_Selection)

    If Document_Audio.TagsUnderway <> "" Then
      MailChecks.Tell("Tags are being " & TagsUnderway & " already.")
      Exit Sub
    End If
    Dim Window As IWin32Window = GeneralCommands.Window_(S.Owner)
    Dim What As String = If(S.Single_,
      IO.Path.GetFileName(S.First), S.Count & " files")
    If MessageBox.Show(Window,
      "Take every tag and the cover out of " & What & "?",
      "Clear Tags", MessageBoxButtons.YesNo,
      MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub

    ' The state is checked again after the question because the modal box keeps messages flowing,
    ' so a paste or another clear can start while it is open.
    If Document_Audio.TagsUnderway <> "" Then
      MailChecks.Tell("Tags are being " & TagsUnderway & " already.")
      Exit Sub
    End If
    ' This is set on the UI thread before any await, so a second command started later sees it.
    ' The Finally below empties it even when the work throws.
    TagsUnderway = "cleared"

    Dim Reasons As New List(Of String)
    Dim Paths As List(Of String) = S.Paths.ToList
    Dim Report As Action(Of Integer, String) =
      Reporting("Clearing", Paths.Count,
      Threading.SynchronizationContext.Current)
    Dim Failed As Integer
    Try
      Using New Busy(False)
        Failed = Await Task.Run(Function() Cleared(Paths, Report, Reasons))
      End Using
    Finally
      TagsUnderway = ""
    End Try

    MailChecks.Tell(Document_Audio.Outcome("Cleared the tags of",
      Paths, Paths.Count, Reasons))

    If Failed > 0 Then MessageBox.Show(Window,
      FailedWords(Failed, Reasons),
      "Clear Tags", MessageBoxButtons.OK, MessageBoxIcon.Warning)

    ' Announce is called even when some writes failed.
    TagClipboard.Announce(S.Paths)
    GeneralCommands.Told(S.After_Change)

  End Sub

  ''' <summary>
  ''' Converts the recordings beside themselves into the kind, asking before
  ''' overwriting. Returns how many were written.
  ''' </summary>
  Public Shared Async Function ConvertMany(Paths As IList(Of String), Kind As AudioConvert.Kind,
      Level As AudioConvert.Level, Owner As Control, AfterChange As Action) As Task(Of Integer)

    If Paths Is Nothing OrElse Kind Is Nothing Then Return 0

    ' Those already of the kind are left out; those whose target exists
    ' are written over only if so answered.
    Dim [Short] As List(Of String) = Paths.Where(Function(P) AudioConvert.KindOf(P) IsNot Kind).ToList
    Dim Already As List(Of String) =
      [Short].Where(Function(P) File.Exists(AudioConvert.Beside(P, Kind))).ToList
    If Already.Count > 0 Then
      Dim Answer As DialogResult =
        MessageBox.Show(Owner, If(Already.Count = 1,
        IO.Path.GetFileName(AudioConvert.Beside(Already(0), Kind)) & " already exists.",
        Already.Count & " of these already exist as " & Kind.Caption & ".") &
        vbCrLf & vbCrLf & "Overwrite? No leaves those as they are and writes the rest.", "Convert",
        MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
      ' Cancel writes nothing and returns 0 without telling of a change.
      If Answer = DialogResult.Cancel Then Return 0
      ' No keeps the existing targets and writes only the rest.
      If Answer = DialogResult.No Then [Short] = [Short].Except(Already).ToList
    End If
    Dim Written As Integer = 0
    Dim Failed As New List(Of String)
    Using New Busy(False)
      For Each FullPath As String In [Short]
        Dim Outcome As Boolean = False
        Try
          ' The conversions are awaited one after another, never together.
          Outcome = Await Task.Run(Function() AudioConvert.Convert(FullPath, AudioConvert.Beside(FullPath, Kind), Kind, Level))
        Catch
          Outcome = False
        End Try
        If Outcome Then
          Written += 1
        Else
          Failed.Add(IO.Path.GetFileName(FullPath))
        End If
      Next
    End Using
    If Failed.Count > 0 Then MessageBox.Show(Owner,
      "Could not write as " & Kind.Caption & ":" & vbCrLf & vbCrLf &
      String.Join(vbCrLf, Failed), "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    GeneralCommands.Told(AfterChange)
    Return Written

  End Function

  ''' <summary>
  ''' Converts one recording into the target file, asking before writing
  ''' over another file.
  ''' </summary>
  Public Shared Async Sub Convert(FullPath As String, Target As String,
      Kind As AudioConvert.Kind, Level As AudioConvert.Level, Owner As Control, AfterChange As Action)

    If String.IsNullOrEmpty(Target) OrElse Kind Is Nothing Then Exit Sub
    ' Writing onto itself is not asked about.
    Dim Same As Boolean = String.Equals(Target, FullPath, StringComparison.OrdinalIgnoreCase)
    If File.Exists(Target) AndAlso Not Same AndAlso
      MessageBox.Show(Owner, IO.Path.GetFileName(Target) & " already exists." & vbCrLf & vbCrLf &
        "Overwrite it?", "Convert", MessageBoxButtons.YesNo, MessageBoxIcon.Question,
        MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
    Dim Result As Boolean = False
    Using New Busy(False)
      Try
        Result = Await Task.Run(Function() AudioConvert.Convert(FullPath, Target, Kind, Level))
      Catch
        Result = False
      End Try
    End Using
    ' The converter's last complaint is added only when it has one.
    If Not Result Then MessageBox.Show(Owner, "The recording could not be written as " &
      IO.Path.GetFileName(Target) & "." & If(AudioConvert.LastComplaint <> "", vbCrLf & vbCrLf &
      AudioConvert.LastComplaint, ""), "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    GeneralCommands.Told(AfterChange)
  End Sub

End Class
