' Plays and manages video files: it shows a film with two text overlays, remembers how far it was
' watched, and draws cached thumbnails with a film frame. It also declares the context-menu
' commands offered for films, including converting them with an external tool. Snap turns the
' screen's position into whole seconds and chains each checkpoint onto Snapping, so writes land in
' the order they were taken. Remember must run for anything to be recorded. Dispose reads the last
' position and waits for pending checkpoints before it writes the closing one through
' FilmMemory.Close.
Imports FenreVel
Imports System.IO

<Opens(FileKind.Film)>
Partial Public Class Document_Video
	Inherits Document_Media
	Implements IHistoryOwner

	''' <summary>
	''' Words is a full-screen message over the film, and Strip is a thin bar along the top; both
	''' stay hidden while they hold no text.
	''' </summary>
	Private Words, Strip As Label
	''' <summary>
	''' The path of the film being watched; while it is empty, Snap records nothing.
	''' </summary>
	Protected Property Played As String = ""
	Private Remembering As Boolean = False
	Private Ticker As Timer = Nothing
	''' <summary>
	''' The last second recorded, so the same second is not written twice; -1 means nothing yet, and
	''' Remember resets it to that.
	''' </summary>
	Private LastSnap As Long = -1
	' The checkpoints taken, written one after another in the order they were taken.
	Private Snapping As Task = Task.CompletedTask
	''' <summary>
	''' Thumbnails shared by every video document, keyed by path, side and last write time, with the
	''' path compared without regard to case.
	''' </summary>
	Private Shared ReadOnly Frames As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Once the cache holds this many thumbnails, it is emptied whole rather than trimmed.
	''' </summary>
	Private Const Most As Integer = 2000
	Public Const FlacVerb As String = "Convert to FLAC (audio only)"
	Private Drops As DropSite = Nothing
	Private Dropped_ As Task(Of String) = Task.FromResult("")
	Private Shared LastShown_ As New ValueTuple(Of String, Long)("", 0)
	Private Mode_ As DocumentMode = DocumentMode.Play
	Private Editor_ As VideoEditView = Nothing
	Private Session_ As VideoEditSession = Nothing
	Private WithEvents Saver As Timer = Nothing
	Private Opening As Task = Task.CompletedTask
	Private Unreadable As Boolean = False
	Private NewerWhy As String = ""
	Private Const SaveAfterMilliseconds As Integer = 3000
	Private WatchTurn As Integer = 0
	Private Folder As String = ""
	Private Instructions As VideoProject = Nothing
	Private Awaiting As TaskCompletionSource(Of Boolean) = Nothing
	Private Joined As Boolean = False
	Private ReadOnly Using_ As Func(Of String, Boolean) = Function(Film As String) FilmInUse(Film)
	Public Const OutOfDateWords As String = "Out of date"
	Private Showing As ContextMenuStrip = Nothing
	Private PublishWords As String = ""

	Public Overrides Function VerbCaption(ByVal Mode As DocumentMode) As String
		' Only play mode gets its own caption; every other mode keeps the base wording.
		If Mode = DocumentMode.Play Then Return "Watch"
		Return MyBase.VerbCaption(Mode)
	End Function
	Protected Overrides Function BuiltDisplay() As Control
		Dim C As Control = MyBase.BuiltDisplay()
		Words = New Label With {.Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleCenter, .ForeColor = Color.Gainsboro, .BackColor = Color.Black, .Font = New Font("Segoe UI", 12), .Visible = False}
		Screen_.Controls.Add(Words)
		Strip = New Label With {.Dock = DockStyle.Top, .Height = 22, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft, .ForeColor = Color.Gainsboro, .BackColor = Color.FromArgb(40, 40, 40), .Font = New Font("Segoe UI", 9), .Padding = New Padding(8, 0, 0, 0), .Visible = False}
		Screen_.Controls.Add(Strip)
		Return C
	End Function
	''' <summary>
	''' Edit mode and a display not yet built both silence the message; Nothing is shown as empty,
	''' which hides the label.
	''' </summary>
	Protected Sub Say(ByVal Message As String)
		If Words Is Nothing OrElse Mode_ = DocumentMode.Edit Then Exit Sub
		Words.Text = If(Message, "")
		Words.Visible = Words.Text <> ""
		If Words.Visible Then Words.BringToFront()
	End Sub
	Protected Sub Notify(ByVal Message As String)
		' A word said about the watching itself - in a strip of its own,
		' where it cannot be mistaken for what is being watched.
		If Strip Is Nothing OrElse Mode_ = DocumentMode.Edit Then Exit Sub
		Strip.Text = If(Message, "")
		Strip.Visible = Strip.Text <> ""
		' In WinForms the control at the back is docked first, so the strip takes the top edge and
		' the fill label keeps the rest.
		If Strip.Visible Then Strip.SendToBack()
	End Sub
	Public ReadOnly Property Noticed As String
		Get
			' A hidden strip reads as empty, even when it still holds old text.
			Return If(Strip IsNot Nothing AndAlso Strip.Visible, Strip.Text, "")
		End Get
	End Property
	Public ReadOnly Property Saying As String
		Get
			Return If(Words IsNot Nothing AndAlso Words.Visible, Words.Text, "")
		End Get
	End Property
	Public Shared Function IsEmptyFilm(ByVal FullPath As String) As Boolean
		' A film whose file is there but empty - never yet made into anything
		' - cannot be played, said safely.
		Try
			' Any failure to look at the file, such as a bad path or no access, counts as "not
			' empty", so the caller goes on to try to read it.
			Return Not String.IsNullOrEmpty(FullPath) AndAlso IO.File.Exists(FullPath) AndAlso New FileInfo(FullPath).Length = 0
		Catch ex As Exception
			Return False
		End Try
	End Function
	Public Overrides Function Blank() As NewFile
		' A blank video is made as a ".mp4.edit" file, built by VideoFolder.MakeBlank.
		Return New NewFile("Video", ".mp4.edit", New Action(Of String)(Sub(FullPath As String) VideoFolder.MakeBlank(FullPath)), "", 0, "Video")
	End Function
	Private Sub Remember()
		LastSnap = -1
		Remembering = True
		' The timer is made once and reused, so calling Remember again does not add a second Tick
		' handler.
		If Ticker Is Nothing Then
			Ticker = New Timer()
			AddHandler Ticker.Tick, Sub() Clock()
		End If
		' The checkpoint interval is never below one second: 0 or a negative CheckpointSeconds
		' gives 1000 ms, and 30 gives 30000 ms.
		Ticker.Interval = Math.Max(1, WatchRules.CheckpointSeconds) * 1000
		Ticker.Start()
		' Removing the handler before adding it keeps Snap subscribed to Stilled only once,
		' however often Remember runs.
		RemoveHandler Screen_.Stilled, AddressOf Snap
		AddHandler Screen_.Stilled, AddressOf Snap
	End Sub
	Private Sub Snap()
		Try
			If Not Remembering OrElse Screen_ Is Nothing OrElse Item Is Nothing OrElse Played = "" Then Exit Sub
			' Lengths and positions come in milliseconds and are kept as whole seconds, so a
			' position of 125500 becomes 125.
			Dim Length As Long = Screen_.Length \ 1000
			If Length <= 0 Then Exit Sub
			' A film that has ended counts as watched to its full length, even if the position
			' sits just short of it.
			Dim Watched As Long = If(Screen_.HasEnded, Length, Screen_.Position \ 1000)
			If Watched = LastSnap Then Exit Sub
			LastSnap = Watched
			Dim TheFilm As String = Played
			' Each write is chained onto the one before and runs off the UI thread. The film and
			' the second are copied into locals so a later change to Played cannot alter a queued
			' write.
			Snapping = Snapping.ContinueWith(Function(Prior) FilmMemory.Checkpoint(TheFilm, Watched, Length), TaskScheduler.Default)
		Catch ex As Exception
		End Try
	End Sub
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		Dim TheFilm As String = ""
		Dim Watched As Long = 0
		Dim Length As Long = 0
		' The closing position is read before MyBase.Dispose runs. If it cannot be read, TheFilm
		' is emptied and no closing record is written.
		If disposing AndAlso Remembering Then
			Remembering = False
			Try
				TheFilm = Played
				Length = Screen_.Length \ 1000
				Watched = If(Screen_.HasEnded, Length, Screen_.Position \ 1000)
			Catch
				TheFilm = ""
			End Try
			Try
				If Ticker IsNot Nothing Then Ticker.Stop() : Ticker.Dispose() : Ticker = Nothing
			Catch
			End Try
		End If
		If disposing Then LetGoOfEditing()
		MyBase.Dispose(disposing)
		' Closing is only written when playback was being remembered and the position could be
		' read.
		If TheFilm <> "" Then
			' Any checkpoint still being written goes first, so an older one cannot land over the
			' closing position.
			Try : Snapping.Wait() : Catch : End Try
			FilmMemory.Close(TheFilm, Watched, Length)
		End If
	End Sub
	Public Overrides Function Badge(ByVal Side As Integer) As Image
		Return Artwork.Sized(Artwork.ForVideo(), Side, New Dictionary(Of Integer, Image)())
	End Function
	Public Overrides Function Thumbnail(ByVal FullPath As String, ByVal Side As Integer, Optional ByVal OrIcon As Boolean = True) As Image
		' No path or no positive size gives no image at all, not even the badge.
		If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing
		Dim Key As String = FullPath & "|" & CStr(Side)
		Try
			' The write time is part of the key, so a changed file gets a fresh thumbnail. If it
			' cannot be read, the key falls back to path and size only.
			Key &= "|" & CStr(IO.File.GetLastWriteTimeUtc(FullPath).Ticks)
		Catch
		End Try
		SyncLock Frames
			Dim Cut As Image = Nothing
			' The same Image instance is handed to every caller that asks with the same key.
			If Frames.TryGetValue(Key, Cut) Then Return Cut
		End SyncLock
		' The lock is not held while decoding, so a slow decode does not block other lookups; two
		' callers may decode the same key, and the later one stores its result.
		Dim Decoded As Image = Nothing
		If Not IsEmptyFilm(FullPath) Then
			Try
				' Frames are decoded at no less than 96 pixels, then drawn down to Side by
				' Artwork.Filmed.
				Decoded = Thumbnails.Of_(FullPath, Math.Max(Side, 96), False)
			Catch
				Decoded = Nothing
			End Try
		End If
		' An empty or unreadable film gets the video badge in place of a frame. The decoded frame
		' is disposed once it has been drawn.
		Dim Drawn As Image = If(Decoded Is Nothing, Badge(Side), Artwork.Filmed(Decoded, Side))
		If Decoded IsNot Nothing Then Decoded.Dispose()
		SyncLock Frames
			If Frames.Count >= Most Then Frames.Clear()
			Frames(Key) = Drawn
		End SyncLock
		Return Drawn
	End Function
	Private Function Own_File(ByVal S As Menu_Selection) As Boolean
		' True only while an edit session is open and the one selected path is this document's
		' file or its folder, compared without regard to case.
		Return Session_ IsNot Nothing AndAlso S.Single_ AndAlso Item IsNot Nothing AndAlso (String.Equals(S.First, Item.FullName, StringComparison.OrdinalIgnoreCase) OrElse (FolderPath <> "" AndAlso String.Equals(S.First, FolderPath, StringComparison.OrdinalIgnoreCase)))
	End Function
	Private Shared Function Is_Film(ByVal S As Menu_Selection) As Boolean
		Return S.Count > 0 AndAlso Not Is_Video(S)
	End Function
	Private Shared Function Among_Recordings(ByVal S As Menu_Selection) As Boolean
		' Every selected path must be a recording, and the answer is asked through S.Known under
		' its own key.
		Return S.Known("among recordings", Function() S.Count > 0 AndAlso S.Paths.All(AddressOf FileKinds.IsRecording))
	End Function
	Protected Overrides Sub Declare_Commands(ByVal Declared As Menu_Commands)
		MyBase.Declare_Commands(Declared)
		Dim IsFilmOnly As Func(Of Menu_Selection, Boolean) = Function(S As Menu_Selection) FilmOnly(S)
		Dim IsOwnFile As Func(Of Menu_Selection, Boolean) = Function(S As Menu_Selection) Own_File(S)
		' History commands are given IOwnHistory, so they act on this document only when its own
		' file is the selection.
		HistoryMenu.Add_To(Declared, AddressOf IOwnHistory)
		Declared.Document_Commands.Add_Separator(Function(S As Menu_Selection) FilmOnly(S))
		Declared.Document_Commands.Add_With("Show Properties", Sub(S As Menu_Selection) ShowProperties(), IsOwnFile)
		Declared.Document_Commands.Add_Separator(IsOwnFile)
		Add_Video_Commands(Declared)
		Jukebox.Add_Play_Commands(Declared, AddressOf Is_Film, Nothing)
		Declared.Document_Commands.Add_Separator(Nothing)
		Add_Bring_Up(Declared, Function(S As Menu_Selection) Is_Film(S) AndAlso S.Single_)
		Declared.Document_Commands.Add_Separator(Nothing)
		Add_Accept(Declared, AddressOf Beside)
		Declared.Document_Commands.Add_Separator(Nothing)
		Document_Audio.Add_Number_Commands(Declared, IsFilmOnly)
		Document_Audio.Add_Tag_Commands(Declared, AddressOf Is_Film)
		Declared.Document_Commands.Add_Separator(Nothing)
		Document_Audio.Add_Filename_Command(Declared, IsFilmOnly)
		' Normalize and Convert are offered whenever at least one selected path is an existing
		' file, even if folders are selected too.
		Declared.Document_Commands.Submenu("Normalize").Submenus.Add_With("Filename...", Sub(S As Menu_Selection) DoNormalizeAllFiles(S), AddressOf ContainsAFile)
		With Declared.Document_Commands.Add_With("Convert...", Sub(S As Menu_Selection) ConvertVideo(S), AddressOf ContainsAFile)
			.Refresh = Sub(S As Menu_Selection, Entry As Menu_Item) Shown_Converting(S, Entry)
		End With
		With Declared.Document_Commands.Add_With(FlacVerb, Sub(S As Menu_Selection) ToFlac(S), IsFilmOnly)
			.Refresh = Sub(S As Menu_Selection, Entry As Menu_Item) Shown_Flac(S, Entry)
		End With
		With Declared.Document_Commands.Add_With("Watched", AddressOf Mark, AddressOf Is_Film)
			' The Watched entry is refreshed as a three-state check from Watching each time it is
			' shown.
			.Refresh = Sub(S As Menu_Selection, Entry As Menu_Item) Entry.Check_State = Watching(S)
		End With
	End Sub
	Public Shared Function MarkAll(ByVal Paths As IEnumerable(Of String), ByVal Watched As Boolean) As Integer
		Dim Changed As Integer = 0
		' A null list is treated as empty; only paths whose kind is Film are passed to
		' FilmMemory.Mark.
		For Each Path As String In If(Paths, Array.Empty(Of String)())
			If FileKinds.KindOf(Path, False) = FileKind.Film AndAlso Not FilmMemory.Mark(Path, Watched) Then Changed += 1
		Next
		Return Changed
	End Function
	Private Shared Function Watching(ByVal S As Menu_Selection) As CheckState
		Return S.Known("watching", Function()
									   ' The state is worked out across every selected path. For
									   ' example, two finished films give Checked, and one
									   ' finished with one not gives Indeterminate.
									   If Not ContainsAFile(S) Then Return System.Windows.Forms.CheckState.Indeterminate
									   If S.Paths.All(Function(P As String) FilmMemory.IsFinished(P)) Then Return System.Windows.Forms.CheckState.Checked
									   If S.Paths.All(Function(P As String) Not FilmMemory.IsFinished(P)) Then Return System.Windows.Forms.CheckState.Unchecked
									   Return System.Windows.Forms.CheckState.Indeterminate
								   End Function)
	End Function
	Public Overrides Function Columns() As IEnumerable(Of FolderColumn)
		' The columns this kind of files is known for - the audio tags a film
		' carries the same, but it is film's own other tag, its watching.
		Return {Document_Audio.Written(FolderColumn.Read("Track", "#", 5, HorizontalAlignment.Right, 40, False, Function(P As String) AudioFacts.Of_(P).TrackText, FileKind.Film), "Track"),
				   Document_Audio.Written(FolderColumn.Read("Title", "Title", FolderColumns.RankTitle, HorizontalAlignment.Left, 200, False, Function(P As String) AudioFacts.Of_(P).Title, FileKind.Film), "Title"),
				   Document_Audio.Written(FolderColumn.Read("Artist", "Artist", 20, HorizontalAlignment.Left, 160, False, Function(P As String) AudioFacts.Of_(P).Artist, FileKind.Film), "Artist"),
				   Document_Audio.Written(FolderColumn.Read("Album", "Album", 22, HorizontalAlignment.Left, 160, False, Function(P As String) AudioFacts.Of_(P).Album, FileKind.Film), "Album"),
				   Document_Audio.Written(FolderColumn.Read("AlbumArtist", "Album Artist", 24, HorizontalAlignment.Left, 140, False, Function(P As String) AudioFacts.Of_(P).AlbumArtist, FileKind.Film), "AlbumArtist"),
				   Document_Audio.Written(FolderColumn.Read("Composer", "Composer", 26, HorizontalAlignment.Left, 140, False, Function(P As String) AudioFacts.Of_(P).Composer, FileKind.Film), "Composer"),
				   FolderColumn.Read("Length", "Length", FolderColumns.RankLength, HorizontalAlignment.Right, 70, True, AddressOf LengthOf, FileKind.Film),
				   FolderColumn.Shell("BitRate", "Bit rate", "Bit rate", FolderColumns.RankRate, HorizontalAlignment.Right, 80, False, FileKind.Film),
				   FolderColumn.Shell("FrameWidth", "Width", "Frame width", FolderColumns.RankWidth, HorizontalAlignment.Right, 70, False, FileKind.Film),
				   FolderColumn.Shell("FrameHeight", "Height", "Frame height", FolderColumns.RankHeight, HorizontalAlignment.Right, 70, False, FileKind.Film),
				   FolderColumn.Shell("FrameRate", "Frame rate", "Frame rate", 316, HorizontalAlignment.Right, 90, False, FileKind.Film),
				   FolderColumn.Shell("DataRate", "Data rate", "Data rate", 212, HorizontalAlignment.Right, 80, False, FileKind.Film),
				   FolderColumn.Shell("TotalBitrate", "Total bit rate", "Total bitrate", 214, HorizontalAlignment.Right, 90, False, FileKind.Film),
				   FolderColumn.Shell("Genre", "Genre", "Genre", FolderColumns.RankGenre, HorizontalAlignment.Left, 110, False, FileKind.Film),
				   FolderColumn.Shell("Year", "Year", "Year", FolderColumns.RankYear, HorizontalAlignment.Right, 50, False, FileKind.Film),
				   FolderColumn.Shell("Rating", "Rating", "Rating", FolderColumns.RankRating, HorizontalAlignment.Left, 90, False, FileKind.Film),
				   Measured(FolderColumn.Read("Watched", "Watched", 205, HorizontalAlignment.Left, 70, True, Function(P As String) FilmMemory.WatchedText(P), FileKind.Film), Function(Text As String) If(String.Equals(Text, "Yes", StringComparison.Ordinal), 1.0R, 0.0R)),
				   Measured(FolderColumn.Read("LastWatched", "Last watched", 34, HorizontalAlignment.Left, 120, False, Function(P As String) FilmMemory.LastWatchedText(P), FileKind.Film), Function(Text As String) If(WatchRules.ParseLocal(Text) Is Nothing, CType(Nothing, Double?), CDbl(WatchRules.ParseLocal(Text).Value.Ticks))),
				   Measured(FolderColumn.Read("ResumeAt", "Resume at", 36, HorizontalAlignment.Right, 80, False, Function(P As String) FilmMemory.ResumeAtText(P), FileKind.Film), Function(Text As String) If(WatchRules.ParseClock(Text) Is Nothing, CType(Nothing, Double?), CDbl(WatchRules.ParseClock(Text).Value)))}
	End Function
	Private Shared Function LengthOf(ByVal FullPath As String) As String
		' The file's own length - from the shell where there is one to offer;
		' otherwise read from the file itself, where it can be.
		Dim Shown As String = ""
		Try
			' A null from the shell becomes empty, and a thrown error leaves Shown empty too, so
			' both fall through to reading the file.
			Shown = If(ShellDetails.Of_(FullPath, "Length"), "")
		Catch ex As Exception
		End Try
		If Shown <> "" Then Return Shown
		Try
			' A file whose cloud mark is Online is not opened for its facts, and its length shows
			' blank.
			If CloudMarks.MarkFor(IO.File.GetAttributes(FullPath), False) = CloudMarks.Mark.Online Then Return ""
			Return AudioFacts.Of_(FullPath).LengthText
		Catch ex As Exception
			Return ""
		End Try
	End Function
	Private Shared Function Measured(ByVal Column As FolderColumn, ByVal Measure As Func(Of String, Double?)) As FolderColumn
		' Sets the numeric measure on the column it is given and returns that same column, so it
		' can be used inside the array in Columns.
		Column.Measure = Measure : Return Column
	End Function
	Public Overrides Sub Describing(ByVal Sheet As PropertySheet, ByVal Items As IList(Of FileItem))
		MyBase.Describing(Sheet, Items)
		' The base facts come first, then the film's own facts are added to the same sheet.
		FilmFacts(Sheet, Items)
	End Sub
	''' <summary>
	''' Each checkpoint of the ticker notes how far the film has been played, while it plays.
	''' </summary>
	Private Sub Clock()
		' Ticks while paused or stopped record nothing; the Stilled event covers the moment
		' playback stops.
		If Screen_ IsNot Nothing AndAlso Screen_.IsPlaying Then Snap()
	End Sub
	''' <summary>
	''' Whether a file, not only folders, is among the selection.
	''' </summary>
	Private Shared Function ContainsAFile(ByVal S As Menu_Selection) As Boolean
		' Paths that are folders or do not exist are not counted.
		Return S.Paths.Any(Function(P As String) File.Exists(P))
	End Function
	''' <summary>
	''' Whether every one of the selection is a film.
	''' </summary>
	Private Shared Function FilmOnly(ByVal S As Menu_Selection) As Boolean
		' An empty selection is not "film only", though All would be true for it.
		Return S.Count > 0 AndAlso S.Paths.All(Function(P As String) FileKinds.KindOf(P, False) = FileKind.Film)
	End Function
	''' <summary>
	''' This document, when the selection is its own file being edited: the one the history
	''' commands work on.
	''' </summary>
	Private Function IOwnHistory(ByVal S As Menu_Selection) As IHistoryOwner
		Return If(Own_File(S), Me, Nothing)
	End Function
	''' <summary>
	''' Renames the selected films to the normal filename form, one film dialog each, and writes
	''' the tags that changed.
	''' </summary>
	Private Shared Sub DoNormalizeAllFiles(ByVal S As Menu_Selection)
		' Only existing files are handed to the dialog. The change is announced only when the
		' dialog reports True.
		Dim Films As List(Of String) = S.Paths.Where(Function(P As String) File.Exists(P)).ToList()
		If FilmDialog.Normalize(GeneralCommands.Window_(S.Owner), Films) Then GeneralCommands.Told(S.After_Change)
	End Sub
	''' <summary>
	''' The kinds of film the films can be written as, by extension.
	''' </summary>
	Private Shared ReadOnly FilmKinds As String() = {"mp4", "mkv", "webm", "mov", "avi"}
	''' <summary>
	''' Asks which kind of film the selected films are to be, and writes each beside itself as
	''' that kind, under a name not taken; the films themselves stay as they are.
	''' </summary>
	Private Shared Async Sub ConvertVideo(ByVal S As Menu_Selection)
		' Without the converter the command does nothing at all; Shown_Converting keeps it
		' disabled in that case.
		If Not VideoConvert.Ready Then Exit Sub
		Dim Window As IWin32Window = GeneralCommands.Window_(S.Owner)
		Dim Films As List(Of String) = S.Paths.Where(Function(P As String) File.Exists(P)).ToList()
		If Films.Count = 0 Then Exit Sub
		' The answer is trimmed, its leading dot removed and lowercased, so " .MKV " becomes
		' "mkv"; the first kind is offered as the default.
		Dim Asked As String = Interaction.InputBox("Write " & If(Films.Count = 1, Path.GetFileName(Films(0)), Films.Count & " films") & " as which kind of film? (" & String.Join(", ", FilmKinds) & ")", "Convert", FilmKinds(0)).Trim().TrimStart("."c).ToLowerInvariant()
		' An empty answer is a cancel.
		If Asked = "" Then Exit Sub
		If Not FilmKinds.Contains(Asked) Then
			MessageBox.Show(Window, "A film is written as one of: " & String.Join(", ", FilmKinds) & ".", "Convert", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Exit Sub
		End If
		Dim Failed As New List(Of String)
		Using New Busy(False)
			For Each Film As String In Films
				' A film already of the kind is left alone.
				If String.Equals(Path.GetExtension(Film).TrimStart("."c), Asked, StringComparison.OrdinalIgnoreCase) Then Continue For
				' FreeName is given the film's own path with the new extension, so the output sits
				' beside the source.
				Dim Target As String = ConvertPlan.FreeName(Path.ChangeExtension(Film, Asked))
				' Each film is converted on a worker thread and awaited in turn, one at a time, so
				' the window stays responsive.
				Dim Made As Boolean = Await Task.Run(Function() Filmed(Film, Target))
				If Not Made Then Failed.Add(Path.GetFileName(Film))
			Next
		End Using
		If Failed.Count > 0 Then MessageBox.Show(Window, "Could not write as " & Asked & ":" & vbCrLf & vbCrLf & String.Join(vbCrLf, Failed), "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
		' Listeners are told of the change even when some films failed, since the others may have
		' been written.
		GeneralCommands.Told(S.After_Change)
	End Sub
	''' <summary>
	''' Writes the film into Target, in the kind Target's extension names, with the converter;
	''' true when it ended well. A part left by a failure is taken away.
	''' </summary>
	Private Shared Function Filmed(ByVal Film As String, ByVal Target As String) As Boolean
		Try
			' The arguments overwrite the target without asking, never read standard input, print
			' only errors, and carry the source's metadata across to the output.
			Dim Info As New ProcessStartInfo(VideoConvert.Tool, FenreVel.Net48.ArgumentLine({"-y", "-hide_banner", "-nostdin", "-loglevel", "error", "-i", Film, "-map_metadata", "0", Target})) With {
				.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
			Using Running As Process = Process.Start(Info)
				' The complaints are read as they come, so a full pipe cannot stall the converter.
				Running.StandardError.ReadToEnd()
				Running.WaitForExit()
				' Success needs both a zero exit code and the target file actually present.
				If Running.ExitCode = 0 AndAlso File.Exists(Target) Then Return True
			End Using
		Catch ex As Exception
		End Try
		Try
			' Reached after any failure, including a throw from Process.Start; a target the
			' converter half wrote is deleted, and an error while deleting is ignored.
			If File.Exists(Target) Then File.Delete(Target)
		Catch ex As Exception
		End Try
		Return False
	End Function
	''' <summary>
	''' Convert... is offered only where the converter is found; otherwise it says what it needs.
	''' </summary>
	Private Shared Sub Shown_Converting(ByVal S As Menu_Selection, ByVal Entry As Menu_Item)
		' Both the enabled state and the tip follow VideoConvert.Ready each time the entry is
		' refreshed.
		Entry.Enabled = VideoConvert.Ready
		Entry.Tip = If(VideoConvert.Ready, "Write the films beside themselves as another kind of film; they stay as they are", "Needs " & VideoConvert.Missing)
	End Sub
	''' <summary>
	''' Writes the sound of the selected films beside each as FLAC.
	''' </summary>
	Private Shared Sub ToFlac(ByVal S As Menu_Selection)
		' Every selected path is passed on, and the FLAC kind is looked up from a sample file name
		' ending in ".flac".
		Sounds(S.Paths.ToList(), AudioConvert.KindOf("Sound.flac"), S.Owner, S.After_Change)
	End Sub
	''' <summary>
	''' The FLAC entry is offered only where the converter is found; otherwise it says what it
	''' needs.
	''' </summary>
	Private Shared Sub Shown_Flac(ByVal S As Menu_Selection, ByVal Entry As Menu_Item)
		' Follows AudioConvert.Ready, not VideoConvert, since only the sound is written out.
		Entry.Enabled = AudioConvert.Ready
		Entry.Tip = If(AudioConvert.Ready, "Write the sound of the films beside them as FLAC, losing nothing of it", "Needs " & AudioConvert.Missing)
	End Sub

End Class
