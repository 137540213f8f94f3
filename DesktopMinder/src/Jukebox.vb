Option Strict On
Option Explicit On

Imports FenreVel

''' <summary> The one real playback queue the whole app plays through.
''' Music, video, recordings, films, every kind of media file. It holds the
''' playback level the app listens to, and offers the lyrics of whatever is
''' playing. The queue is created the first time it is asked for. </summary>
Public NotInheritable Class Jukebox

    ''' <summary>
    ''' The single player; a disposed one is replaced by a new one on the next call to Player.
    ''' </summary>
    Private Shared One As PlaylistBox = Nothing

    ''' <summary> Set the moment the desktop starts to leave, and never cleared.
    ''' Every path that would write saved state, a debounced save or a timer
    ''' tick or even the exit save itself, checks this and stands down, so no
    ''' late work after the desktop begins closing undoes the clean shutdown
    ''' save and leaves a torn or stale file behind. </summary>
    Private Shared Leaving As Boolean = False

    ''' <summary> Writes the queue out a moment after the last change to it, so
    ''' a playback frame ticking every moment does not write the file over and
    ''' over, but nothing worth keeping is ever more than a moment stale. </summary>
    Private Shared ReadOnly Later As New Timer With {.Interval = 1000}

    ''' <summary> A backstop flush for the resume positions of the track that is
    ''' actually playing. The queue is only rewritten on this clock while
    ''' something is playing, and only about every fifteen seconds. </summary>
    Private Shared ReadOnly Ticking As New Timer With {.Interval = 15000}

    ''' <summary>
    ''' Guards the one-time wiring of the timer handlers in Soon.
    ''' </summary>
    Private Shared Wired As Boolean = False

    ''' <summary>
    ''' The film checkpoints still to be written, in the order they were taken.
    ''' </summary>
    Private Shared Filing As Task = Task.CompletedTask

    Private Shared ReadOnly FilingLock As New Object()

    Private Sub New()
    End Sub

    ''' <summary> The player that is already made, or Nothing. Does not make one. </summary>
    Public Shared ReadOnly Property Existing() As PlaylistBox
        Get
            If One IsNot Nothing AndAlso Not One.IsDisposed Then Return One
            Return Nothing
        End Get
    End Property

    ''' <summary> The player the whole app listens to, made the first time it is asked for. </summary>
    Public Shared ReadOnly Property Player() As PlaylistBox
        Get
            If One Is Nothing OrElse One.IsDisposed Then One = Made()
            Return One
        End Get
    End Property

    Private Shared Function Made() As PlaylistBox
        ' The level is loaded before the box is built, so the player starts at the saved level.
        Player_Settings.LoadLevel()
        Dim Box As PlaylistBox = New PlaylistBox With {
            .Dock = DockStyle.Fill,
            .Name = "Queue",
            .NoCover = Artwork.ForMusic()}
        Box.Sleeves = Function(Track) If(FileKinds.IsRecording(Track), Document_Audio.SleeveOf(Track, 256), Desktop_General.PictureOf(Track, 256))
        ' queue a playlist shortcut as what it points at, so adding a playlist
        ' to the queue puts in the tracks and not the shortcut itself, same as
        ' the other place playlists get played from
        Box.Unfolds = Function(Dropped) If(Shortcuts.IsShortcut(Dropped), Shortcuts.TargetOf(Dropped), Dropped)
        ' keep the text on the queue and the played marks the same as the
        ' folder listing uses, so a track looks the same wherever it is
        Box.Naming = AddressOf SongTitles.Of_
        ' an album is told by its best copy on the queue too, the same as in the
        ' folder
        Box.Choosing = AddressOf Albums.BestOfEach
        ' the queue rows get the same commands as the media lists and the
        ' search boxes
        Box.Verbs = Sub(Into, Paths) ItemMenu.Populate(Into, Paths, Box, Nothing, Nothing, False, False, Nothing, Nothing, "", Nothing, False, Nothing, Nothing)
        ' the second description line on the queue is the artist and the album,
        ' the same as the media lists show
        Box.Describing = Function(Track) As String
                             Dim Tags As AudioFacts = AudioFacts.Of_(Track)
                             Dim Parts As New List(Of String)
                             If Tags.Artist <> "" Then Parts.Add(Tags.Artist)
                             If Tags.Album <> "" Then Parts.Add(Tags.Album)
                             ' Empty tags are skipped, so artist "A" with no album gives "A" with
                             ' no separator, and neither gives an empty line.
                             Return String.Join("  --  ", Parts)
                         End Function
        ' the queue sorts into genres the same as the folder listing does
        Box.Genres = AddressOf SongTitles.GenreOf
        ' and offers the lyrics of a playing song in the queue's own menu
        Box.Words = AddressOf TrackLyrics.For_
        ' pick up the settings the queue was last saved with
        Player_Settings.Load(Box)
        ' save the queue's settings whenever they change
        AddHandler Box.SettingsChanged, Sub() Player_Settings.Save(Box)
        ' restore what was queued when the desktop was last closed
        Player_Settings.LoadQueue(Box, Nothing)
        ' every change to the queue and every change to the level is written,
        ' so a playing queue, what is playing and the level all carry over into
        ' the next session
        AddHandler Box.Changed_, AddressOf Soon
        AddHandler Box.Woke, AddressOf Soon
        AddHandler PlayerLevel.Changed, AddressOf Soon
        ' the resume position belongs to the file itself, not the folder where
        ' it happened to be played, so the position is taken from and put back
        ' against the file itself, a film picks back up where it was left no
        ' matter what is playing around it
        Box.FilmBeatSeconds = WatchRules.CheckpointSeconds
        ' The lookup runs on a worker thread; a file that shares its name with another recording
        ' beside it always resumes at zero.
        Box.FilmResume = Function(Track) Task.Run(Function() If(Filmed(Track), 0L, ResumeMilliseconds(Track)))
        AddHandler Box.FilmMoved, Sub(Track, Position, Length)
                                      ' Milliseconds become whole seconds by integer division, so
                                      ' 61999 ms is kept as 61 s. The checkpoint runs on a worker
                                      ' thread so the playback frame is not held up by the write.
                                      If Not Filmed(Track) Then
                                          SyncLock FilingLock
                                              Filing = Filing.ContinueWith(Sub(Prior) FilmMemory.Checkpoint(Track, Position \ 1000, Length \ 1000), TaskScheduler.Default)
                                          End SyncLock
                                      End If
                                  End Sub
        ' The closing position is handed to FilmMemory only after every checkpoint still queued
        ' has been written, so an older checkpoint cannot land over it.
        AddHandler Box.FilmPutDown, Sub(Track, Position, Length)
                                        If Not Filmed(Track) Then
                                            Dim Pending As Task
                                            SyncLock FilingLock
                                                Pending = Filing
                                            End SyncLock
                                            Try
                                                Pending.Wait()
                                            Catch ex As Exception
                                            End Try
                                            FilmMemory.Close(Track, Position \ 1000, Length \ 1000)
                                        End If
                                    End Sub
        ' tell the sound keeper when the queue starts playing, and how to
        ' pause it
        AddHandler Box.Woke, Sub() Sound.Began(Box, Sub() Box.Pause())
        Ticking.Start()
        Return Box
    End Function

    ''' <summary> Whether another recording beside the track shares its name,
    ''' in which case no resume position is read or kept for it. </summary>
    Private Shared Function Filmed(ByVal Track As String) As Boolean
        Try
            Dim Own As String = IO.Path.GetFileNameWithoutExtension(Track)
            Return Albums.RecordingsBeside(Track).Any(Function(F) Not F.Equals(Track, StringComparison.OrdinalIgnoreCase) AndAlso
                                                         IO.Path.GetFileNameWithoutExtension(F).Equals(Own, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary> The place a playing of the file is saved to resume from, in
    ''' milliseconds, or zero to let the playing begin from the start. </summary>
    Private Shared Function ResumeMilliseconds(ByVal Track As String) As Long
        Try
            Dim State As FilmState = FilmMemory.StateOf(Track)
            If State.ResumeSeconds.HasValue Then Return WatchRules.StartFor(State.ResumeSeconds.Value, 0L) * 1000L
        Catch ex As Exception
            ' nothing remembered, the playing begins from the start
        End Try
        ' Nothing converts to 0L for a Long, so a file with no remembered place, or one whose
        ' state cannot be read, starts from the beginning.
        Return Nothing
    End Function

    ''' <summary> Flush the queue and the level to disk at once, the last step
    ''' of a clean close, so the next session resumes from moments earlier
    ''' rather than from the last time the debounce happened to fire. </summary>
    Public Shared Sub Remember()
        ' once the desktop starts to leave, stand down and write nothing more,
        ' the clean save is the last thing it does and a late one must not
        ' follow it
        If Leaving Then Return
        Try
            ' The pending debounce is stopped first so it does not fire again for changes this
            ' save already covers.
            Later.Stop()
            ' flush without ever starting the player, so a close before the
            ' first playback leaves no empty queue or player behind
            If One IsNot Nothing AndAlso Not One.IsDisposed Then Player_Settings.SaveQueue(One, Nothing)
        Catch ex As Exception
        End Try
        ' the level is kept outside the settings file, so it is saved as it
        ' stands whether or not the queue was touched
        Player_Settings.SaveLevel()
    End Sub

    ''' <summary> Stop the flush timers for good as the desktop closes. Once
    ''' stopped the Soon handler cannot restart them, so no more writing is
    ''' queued, however late this runs. </summary>
    Public Shared Sub Hush()
        ' save once more, then mark the leaving, so even if a timer tick is
        ' already in flight and slips past the stopped timers, the flush it
        ' does is refused, nothing is written after this point
        Remember()
        ' Leaving is set only after Remember has run, because Remember returns at once when
        ' Leaving is set; in the other order the closing save would never be written.
        Leaving = True
        Try
            Ticking.Stop()
            Later.Stop()
            If One IsNot Nothing AndAlso Not One.IsDisposed Then One.Quiet()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary> The queue or level just changed, so write it a second after,
    ''' each change pushes that back, so the file is written once the queue
    ''' has settled, only now and again while music keeps playing. </summary>
    Private Shared Sub Soon()
        If Leaving Then Return
        ' The tick handlers are added once only; adding them on every change would make each tick
        ' save as many times as Soon had run. Ticking is already started in Made, but its ticks do
        ' nothing until the first change wires them.
        If Not Wired Then
            Wired = True
            ' write the queue once the changes have settled
            AddHandler Later.Tick, Sub()
                                       Later.Stop()
                                       Remember()
                                   End Sub
            ' the resume positions change every few seconds of a film, well past
            ' the debounce, so flush the queue on that slower clock too while
            ' something is playing
            AddHandler Ticking.Tick, Sub()
                                         ' Playing of zero or more means a track is current, so an
                                         ' idle queue is never rewritten on this clock.
                                         If One IsNot Nothing AndAlso One.Playing >= 0 Then Remember()
                                     End Sub
        End If
        ' Stopping and restarting resets the one second interval, so changes at 0.0s and 0.8s give
        ' a single write at about 1.8s, and a steady stream of changes keeps pushing the write
        ' back.
        Later.Stop()
        Later.Start()
    End Sub

    ''' <summary> A player to offer for the caller, made the first time it is
    ''' asked for, and Nothing only when that cannot be. </summary>
    Public Shared Function For_(ByVal Owner As Control) As PlaylistBox
        ' A failure while building the player gives Nothing, which the play commands show as
        ' disabled.
        Try
            Return Player
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary> The options every list of media has for putting up what is
    ''' picked on the player, so the media listings all offer the same play
    ''' commands in the same way. Where limits who is offered them, and What
    ''' gives the paths to play when the selection's own paths are not the
    ''' ones meant. </summary>
    Friend Shared Sub Add_Play_Commands(ByVal Declared As Menu_Commands,
                                 Optional ByVal Where As Func(Of Menu_Selection, Boolean) = Nothing,
                                 Optional ByVal What As Func(Of Menu_Selection, IEnumerable(Of String)) = Nothing)
        ' the paths a selection offers, worked out once per selection
        Dim Key As String = "Jukebox.Playing." & Guid.NewGuid().ToString("N")
        Dim Chosen As Func(Of Menu_Selection, List(Of String)) =
            Function(S) S.Known(Key, Function()
                                         Dim They As IEnumerable(Of String) = If(What Is Nothing, S.Paths, What(S))
                                         ' Blank and whitespace paths are dropped, so a selection
                                         ' of nothing but blanks counts as empty and the commands
                                         ' are not offered.
                                         Return They.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).ToList()
                                     End Function)
        ' remembers the player for the selection, so every command names the
        ' same player
        Dim Playing As Func(Of Menu_Selection, PlaylistBox) =
            Function(S) S.Known(Of PlaylistBox)("Jukebox.Queue", Function() Jukebox.For_(S.Owner))

        Dim Play As Func(Of String, String, Action(Of PlaylistBox, IEnumerable(Of String)), Menu_Item) =
            Function(Caption, Tip, Does) New Menu_Item(Caption) With {
                .Does_With = Sub(S)
                                 If Playing(S) IsNot Nothing Then Does(Playing(S), Chosen(S))
                             End Sub,
                .Tip = Tip,
                .Refresh = Sub(S, Made) Made.Enabled = (Playing(S) IsNot Nothing)}

        With Declared.Document_Commands.Add("Play",
            {Play("Now", "Replace the queue with this and play it", Sub(Q, Paths) Q.PlayNow(Paths)),
             Play("Next", "Play this straight after what is playing", Sub(Q, Paths) Q.PlayNext(Paths)),
             Play("Last", "Put this on the end of the queue", Sub(Q, Paths) Q.PlayLast(Paths))}, True, "")
            ' The commands are left out when Where refuses the selection, when there are no paths,
            ' or when the menu belongs to the player or something inside it, so queue rows do not
            ' offer to queue themselves. With no player they still show but are disabled by
            ' Refresh.
            .Offered = Function(S) If(Where Is Nothing OrElse Where(S), Chosen(S).Count > 0 AndAlso
                                          (Playing(S) Is Nothing OrElse S.Owner Is Nothing OrElse Not (S.Owner Is Playing(S) OrElse Playing(S).Contains(S.Owner))), False)
            .Refresh = Sub(S, Made) Made.Enabled = (Playing(S) IsNot Nothing)
        End With
    End Sub

    ''' <summary> Whether the given folder holds anything to play, its own
    ''' tracks or those of one folder a step down, so a listing can put up
    ''' the command that plays through a whole folder of music, only where
    ''' there is something to play. The folders a step down are checked only,
    ''' never looked into themselves, and capped at twelve. </summary>
    Public Shared Function Musical(ByVal FolderPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FolderPath) OrElse Not IO.Directory.Exists(FolderPath) Then Return False
            ' anything to play sits right in the folder, no need to look to the
            ' folders a step down for that
            If IO.Directory.EnumerateFiles(FolderPath).Any(AddressOf IsPlayable) Then Return True
            ' otherwise ask the folders a step down, a folder of albums has
            ' nothing in it but folders of music, so whether it is musical
            ' has to be carried down a level or the command never shows where
            ' it is wanted
            For Each Folder As String In IO.Directory.EnumerateDirectories(FolderPath).Take(12)
                If IO.Directory.EnumerateFiles(Folder).Any(AddressOf IsPlayable) Then Return True
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Shared Function IsPlayable(ByVal FullPath As String) As Boolean
        ' Audio files and films both count as something to play.
        Return FileKinds.KindOf(FullPath, False) = FileKind.Audio OrElse Playback.IsFilm(FullPath)
    End Function

End Class
