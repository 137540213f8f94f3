' Keeps the playlist as a list of track paths with a current index, `At`, and loads, preloads,
' cues and plays those tracks on the decks of the engine. Folder loading searches on a worker
' thread, then hands the results back to the drawing thread through `BeginInvoke`. There `Keep`
' inserts the tracks, asks the host for titles in the background and preloads the first track.
' `Shuffle` stores an undo snapshot in `Was` and `WasAt`, and any insert drops it. File-watch
' handlers run on the drawing thread. `Releasing` stops a track whose file is about to move and
' records where it was in the `LetGo` fields, and `Stayed` or `Relocated` bring it back through
' `Resumed`.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Partial Public Class PlaylistBox
    Inherits UserControl

#Region "Fields"

    'The playlist is the heart of the player; these fields are its state

    Private WithEvents Clock As New Timer With {.Interval = 250}

#End Region

    ''' <summary>
    ''' Returns False and changes nothing when busy, given Nothing, or when no listed folder exists.
    ''' Otherwise it empties the queue at once and starts the load, so True means the load has
    ''' begun, not that it has finished.
    ''' </summary>
    Public Shadows Function ShowFolders(ByVal Folders As IEnumerable(Of String)) As Boolean

        If Busy Then Return False
        If Folders Is Nothing Then Return False
        Dim Directories = Folders.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).Where(AddressOf IO.Directory.Exists).ToList
        If Directories.Count = 0 Then Return False
        ' The queue is emptied before the worker starts, so the found tracks are appended behind
        ' anything added while the search runs.
        Queue.Clear()
        At = -1
        Redraw()
        Waiting(True)
        Task.Run(Sub()
                     Load_(Directories)
                 End Sub)
        Return True

    End Function

    ''' <summary>
    ''' Off the drawing thread: finds what the folders hold, then puts it in the queue on the
    ''' drawing thread.
    ''' </summary>
    Private Sub Load_(ByVal Directories As List(Of String))

        ' Each folder is searched in turn on the worker thread, and the results keep the folders'
        ' order.
        Dim Found = Directories.SelectMany(AddressOf Gathered).ToList
        BeginInvoke(Sub()
                        Waiting(False)
                        ' Passing `Queue.Count` as the position makes the found tracks go at the
                        ' end of the queue.
                        Keep(Found, Queue.Count)
                        Cover()
                    End Sub)

    End Sub

    ''' <summary>
    ''' Marshals itself onto the drawing thread and does nothing before the handle exists. True
    ''' creates a `Busy` only if none is held, so repeated calls don't stack. False disposes it, and
    ''' any error is swallowed.
    ''' </summary>
    Private Sub Waiting(ByVal Yes As Boolean)

        Try
            If Me.IsDisposed OrElse Me.IsHandleCreated = False Then Exit Sub
            If InvokeRequired Then BeginInvoke(New Action(Of Boolean)(AddressOf Waiting), Yes) : Exit Sub

            If Yes = True Then
                If Held_ Is Nothing Then Held_ = New Busy(False)
            ElseIf Held_ IsNot Nothing Then
                Held_.Dispose() : Held_ = Nothing
            End If
        Catch Ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Silences playback first. It then empties the queue, clears the current index and drops the
    ''' undo snapshot, so `CanUndo` turns False.
    ''' </summary>
    Public Shadows Sub Clear()

        Quiet()

        Queue.Clear()
        At = -1
        Forget()
        Redraw()
        Cover()

    End Sub

    Private Sub Forget()

        Was = Nothing
        WasAt = -1

    End Sub

    ''' <summary>
    ''' Keeps only non-blank paths that `Playback.IsMedia` accepts and clamps `Where` to 0..Count.
    ''' For example, with 5 tracks, `At`=3 and 2 new tracks at `Where`=2, `At` becomes 5 and so
    ''' still marks the same track. With `Where`=9 the tracks go at 5 and `At` stays 3.
    ''' </summary>
    Private Sub Keep(ByVal Paths As IEnumerable(Of String), ByVal Where As Integer)

        If Paths Is Nothing Then Exit Sub
        Dim M = Paths.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).Where(AddressOf Playback.IsMedia).ToList
        If M.Count = 0 Then Exit Sub

        Dim I = Math.Max(0, Math.Min(Queue.Count, Where))
        Queue.InsertRange(I, M)
        ' The undo snapshot is dropped because restoring it would discard the tracks just
        ' inserted.
        Forget()
        If At >= I Then At += M.Count
        Redraw()

        Ask(M)
        ' With no current track, the first queue entry is preloaded onto the current deck.
        If At < 0 Then Preload(0, 0)

    End Sub

    ''' <summary>
    ''' Skips films, a playing deck, a crossfade in progress, MIDI not yet rendered, a file already
    ''' on the deck, and a preload of the same file still running. The load runs in the `Ahead_`
    ''' task, and `AheadFor` names its file so that `LoadedOnto` and `Releasing` can wait on it.
    ''' </summary>
    Private Sub Preload(ByVal Which As Integer, ByVal Milliseconds As Long)

        'prepare a track on the current deck before it is needed

        If Which < 0 Then Exit Sub
        If Which >= Queue.Count Then Exit Sub
        If FilmAt(Which) Then Exit Sub 'a film is not preloaded
        If IsPlaying Then Exit Sub
        If Crossing_ Then Exit Sub
        If Unmade(Queue(Which)) Then Exit Sub 'a midi not rendered yet

        'Does Engine need to build?
        If Wake() = False Then Exit Sub

        Dim TheFile = Source(Queue(Which)) 'in the case of Midi this is the render, not the Midi

        If String.Equals(Engine.FileOn(Side), TheFile, StringComparison.OrdinalIgnoreCase) Then Exit Sub 'already loaded

        If Ahead_ IsNot Nothing AndAlso Ahead_.IsCompleted = False AndAlso String.Equals(AheadFor, TheFile, StringComparison.OrdinalIgnoreCase) Then Exit Sub 'already preloading

        ' `Side` and `Milliseconds` are copied first so the task loads onto the deck that was
        ' current at this call, even if `Side` changes later.
        Dim SideA = Side
        Dim MillisecondsA = Milliseconds
        AheadFor = TheFile
        Ahead_ = Task.Run(Sub()
                              LoadedOnto(SideA, TheFile)
                              ' `Seek` takes a fraction of the length: 30000 ms into a 120000 ms
                              ' track seeks to 0.25.
                              If MillisecondsA > 0 Then Engine.Seek(SideA, MillisecondsA / Engine.Length(SideA))
                          End Sub)

    End Sub

    Private Function Loaded(ByVal Deck As Integer, ByVal Track As String) As Boolean

        ' The `Busy` lasts only for the load, because `Using` disposes it once `LoadedOnto`
        ' returns.
        Using Held_ As New Busy(False)
            Return LoadedOnto(Deck, Track)
        End Using

    End Function

    ''' <summary>
    ''' Waits for any pending preload unless the caller is that preload's own task, which it detects
    ''' by comparing `Task.CurrentId` with `Ahead_.Id`; a failed preload is ignored. It returns True
    ''' without reloading when the deck already holds this file and is stopped. Any error gives
    ''' False.
    ''' </summary>
    Private Function LoadedOnto(ByVal Deck As Integer, ByVal Track As String) As Boolean

        Try

            ' A pending preload is awaited first so two loads never run on a deck at once; the
            ' preload itself, running this, does not wait on itself.
            If Ahead_ IsNot Nothing Then
                If Ahead_.IsCompleted = False AndAlso Task.CurrentId.GetValueOrDefault(-1) <> Ahead_.Id Then
                    Try
                        Ahead_.Wait()
                    Catch Ex As Exception
                    End Try
                End If
            End If
            Ahead_ = Nothing

            If String.Equals(Engine.FileOn(Deck), Track, StringComparison.OrdinalIgnoreCase) AndAlso Engine.IsPlaying(Deck) = False Then Return True
            Return Engine.Load(Deck, Track, InAlbum(Track))

        Catch Ex As Exception
            Return False
        End Try

    End Function

    Private Function InAlbum(ByVal Track As String) As Boolean

        Try

            ' Off and Track modes always give False and Album mode always gives True; only the
            ' remaining mode looks at the neighbouring queue entries.
            Select Case ReplayGain.Mode
                Case ReplayGain.Modes.Off, ReplayGain.Modes.Track : Return False
                Case ReplayGain.Modes.Album : Return True
            End Select 'neither, continue

            Dim LoadAt = -1
            ' Works on a copy of the queue, since `Retrimmed` calls this from a worker thread.
            Dim Files = Queue.ToList
            ' Looks for the track only at the current, next and previous rows, matching either the
            ' path or its rendered file. A track found anywhere else counts as not in an album.
            For Each Try_ In {At, At + 1, At - 1}
                If Try_ >= 0 AndAlso Try_ < Files.Count Then
                    If String.Equals(Files(Try_), Track, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Source(Files(Try_)), Track, StringComparison.OrdinalIgnoreCase) Then
                        LoadAt = Try_
                        Exit For
                    End If
                End If
            Next
            If LoadAt < 0 Then Return False

            Dim Same = IO.Path.GetDirectoryName(Files(LoadAt))
            ' True when a row next to the found one shares its folder. For example, if the track
            ' is at row 5 in folder A and row 4 is also in A, it is treated as album play.
            For Each Try_ In {LoadAt - 1, LoadAt + 1}
                If Try_ >= 0 AndAlso Try_ < Files.Count AndAlso (String.Equals(IO.Path.GetDirectoryName(Files(Try_)), Same, StringComparison.OrdinalIgnoreCase)) Then Return True
            Next

            Return False

        Catch Ex As Exception
            Return False
        End Try

    End Function

    Private Sub Retrimmed() 'Effects or ReplayGain changed: make both decks pick up the new gains and tempo right now

        ' The engine is copied to a local so the worker retrims that instance even if the field
        ' changes. Both decks, 0 and 1, are retrimmed.
        Dim Engine_ = Engine
        If Engine_ Is Nothing Then Exit Sub
        Task.Run(Sub()
                     For Deck = 0 To 1 : Engine_.Retrim(Deck, InAlbum(Engine_.FileOn(Deck))) : Next
                 End Sub)

    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanUndo() As Boolean
        Get
            Return Was IsNot Nothing
        End Get
    End Property

    Public Shadows Sub Shuffle()

        ' With fewer than two tracks nothing happens and any earlier snapshot is kept.
        If Queue.Count < 2 Then Exit Sub
        Was = New List(Of String)(Queue)
        WasAt = At

        Dim Indexes = New List(Of Integer)(Enumerable.Range(0, Queue.Count))
        Dim Dice As New Random
        ' Fisher–Yates shuffle of row indexes: each position from the end swaps with a random
        ' position at or before it.
        For I = Indexes.Count - 1 To 1 Step -1
            Dim J = Dice.Next(I + 1)
            Dim Swap = Indexes(I)
            Indexes(I) = Indexes(J)
            Indexes(J) = Swap
        Next

        ' The new order is built before the queue is cleared, because `Queue(From_)` reads the old
        ' rows.
        Dim Shuffled = Indexes.Select(Function(From_) Queue(From_)).ToList
        Queue.Clear()
        Queue.AddRange(Shuffled)
        ' The new position of the old current row is where its index landed. For example, with
        ' `Indexes` = [2,0,1] and `At`=0, `At` becomes 1.
        If At >= 0 Then At = Indexes.IndexOf(At)
        Redraw()

    End Sub

    ''' <summary>
    ''' Restores the snapshot and its position once; the snapshot is then cleared, so a second call
    ''' does nothing. Playback is not stopped.
    ''' </summary>
    Public Shadows Sub Undo()

        If Was Is Nothing Then Exit Sub
        Queue.Clear()
        Queue.AddRange(Was)
        At = WasAt
        Was = Nothing
        WasAt = -1
        Redraw()

    End Sub

    Private Sub Track_Moved(ByVal OldPath As String, ByVal NewPath As String)

        If IsDisposed Then Exit Sub
        ' Watcher events can arrive on other threads, so the handler re-posts itself onto the
        ' drawing thread.
        If InvokeRequired Then BeginInvoke(New Action(Sub() Track_Moved(OldPath, NewPath))) : Exit Sub

        Relocated(OldPath, NewPath)

    End Sub

    Private Sub Track_Gone(ByVal FullPath As String)

        If IsDisposed Then Exit Sub
        If InvokeRequired Then BeginInvoke(New Action(Sub() Track_Gone(FullPath))) : Exit Sub

        Removed(FullPath)

    End Sub

    ''' <summary>
    ''' Rebases every entry that is the old path or lies inside the old folder, moving its host
    ''' title to the new key.
    ''' </summary>
    Public Sub Relocated(ByVal OldPath As String, ByVal NewPath As String) 'Path of a track in the Queue moved

        Dim Renamed = False

        For I = 0 To Queue.Count - 1
            Dim Was_ = Queue(I)
            If FileChanges.Within(Was_, OldPath) = False Then Continue For 'track was not that file or in that folder

            Dim Is_ = FileChanges.Rebased(Was_, OldPath, NewPath)
            Queue(I) = Is_
            Dim Tag = ""
            If Named.TryGetValue(Was_, Tag) = True Then
                Named.Remove(Was_)
                Named(Is_) = Tag
            End If

            Renamed = True
        Next

        If Renamed Then Redraw()

        'to resume playing if this was the track stopped to rename or move
        If LetGo <> "" AndAlso FileChanges.Within(LetGo, OldPath) Then Resumed()

    End Sub

    Private Sub Track_Releasing(ByVal FullPath As String)

        If IsDisposed Then Exit Sub
        ' Uses `Invoke` rather than `BeginInvoke`, so the raiser waits until the track has been
        ' stopped and the file let go.
        If InvokeRequired Then Invoke(New Action(Sub() Track_Releasing(FullPath))) : Exit Sub

        Releasing(FullPath)

    End Sub

    Private Sub Track_Stayed(ByVal FullPath As String)

        If IsDisposed Then Exit Sub
        If InvokeRequired Then BeginInvoke(New Action(Sub() Track_Stayed(FullPath))) : Exit Sub

        Stayed(FullPath)

    End Sub

    Public Sub Releasing(ByVal FullPath As String) 'a song deck or film deck plays a track that is about to be moved or renamed

        If String.IsNullOrWhiteSpace(FullPath) Then Exit Sub

        ' Waits up to 3 seconds for a preload of the affected file, so its load does not hold the
        ' file while it moves.
        If Ahead_ IsNot Nothing AndAlso Ahead_.IsCompleted = False AndAlso FileChanges.Within(AheadFor, FullPath) Then
            Try
                Ahead_.Wait(3000)
            Catch Ex As Exception
            End Try
        End If

        Dim IsPlaying_ = False
        If Engine IsNot Nothing Then
            For Deck = 0 To 1
                Try
                    If FileChanges.Within(Engine.FileOn(Deck), FullPath) Then IsPlaying_ = True
                Catch Ex As Exception
                End Try
            Next
        End If
        If OnFilm AndAlso FileChanges.Within(FilmTrack, FullPath) Then IsPlaying_ = True
        ' When no deck or film uses the file, nothing is recorded and playback carries on.
        If IsPlaying_ = False Then Exit Sub

        LetGo = FullPath
        If At >= 0 AndAlso At < Queue.Count Then
            ' Position and playing state are read before `Stopping` runs, so they describe the
            ' track as it was before the stop.
            LetGoAt = At : LetGoMs = Elapsed : LetGoPlaying = IsPlaying
        Else
            LetGoAt = -1 : LetGoMs = 0 : LetGoPlaying = False 'no track to go back to
        End If
        Stopping(True)

    End Sub

    Public Sub Stayed(ByVal FullPath As String) 'a track released to be moved or renamed stayed where it was

        If LetGo <> "" AndAlso FileChanges.Within(LetGo, FullPath) Then Resumed() 'if the track was playing, play again; if it was paused leave it paused

    End Sub

    ''' <summary>
    ''' `LetGo` is cleared first, so a second notice for the same file does nothing. The saved
    ''' fields are reset at the end even if cueing or playing fails.
    ''' </summary>
    Private Sub Resumed() 'the LetGo track is free again

        LetGo = ""

        Try

            If LetGoAt >= 0 AndAlso LetGoAt < Queue.Count Then
                'cue the track back where it stopped, and play it again if it was playing
                CueAt(LetGoAt, LetGoMs)
                If LetGoPlaying Then Play()
            ElseIf At < 0 AndAlso Queue.Count > 0 Then
                ' With no saved row and no current track, the first entry is preloaded instead.
                Preload(0, 0)
            End If

        Catch Ex As Exception

        End Try

        LetGoAt = -1 : LetGoMs = 0 : LetGoPlaying = False

    End Sub

    Public Sub Removed(ByVal FullPath As String) 'remove rows from Queue whose track has been moved, renamed or deleted

        ' Finds every row equal to the path or inside that folder.
        Dim Gone As List(Of Integer) = Enumerable.Range(0, Queue.Count).Where(Function(P) FileChanges.Within(Queue(P), FullPath)).ToList
        If Gone.Count = 0 Then Exit Sub
        Dim GoneAt = Gone.Contains(At), WasPlaying = GoneAt AndAlso IsPlaying, [Resume] = If(GoneAt, At, -1)

        If GoneAt Then Quiet()
        ' Rows are removed from the highest down, so lower indexes stay valid. Example: with rows
        ' 0..4, `At`=2 and rows 1 and 2 removed, `[Resume]` ends at 1 and `PlayAt(1)` plays what
        ' was row 3.
        For Each Track In Gone.OrderByDescending(Function(R) R)
            Queue.RemoveAt(Track)
            If At > Track Then At -= 1
            If [Resume] > Track Then [Resume] -= 1
        Next
        Redraw()
        If WasPlaying = True Then If [Resume] >= 0 AndAlso [Resume] < Queue.Count Then PlayAt([Resume])

    End Sub

    Public Shadows Sub Remove(ByVal Which As Integer)

        ' Out-of-range rows are ignored; removing a row before the current one shifts `At` down by
        ' one.
        If Which < 0 Or Which >= Queue.Count Then Exit Sub
        If Which = At Then Quiet()
        Queue.RemoveAt(Which)
        If At > Which Then At -= 1
        Redraw()

    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property Verbs As Action(Of ToolStripItemCollection, IList(Of String))

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SelectedPaths As IList(Of String)
        Get
            ' Selected rows beyond the queue are left out.
            Return SelectedRows.Where(Function(R) R >= 0 AndAlso R < Queue.Count).Select(Function(R) Queue(R)).ToList
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SongMenu() As ContextMenuStrip
        Get
            Return DirectCast(Me.Songs, Control).ContextMenuStrip
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedRows As IList(Of Integer)
        Get
            ' Rows come back sorted ascending, whatever order they were selected in.
            Return Songs.SelectedIndices.Cast(Of Integer).OrderBy(Function(R) R).ToList
        End Get
        Set(value As IList(Of Integer))
            Songs.ClearSelected()
            If value Is Nothing Then Exit Property
            For Each Try_ In value
                If Try_ >= 0 AndAlso Try_ < Songs.Items.Count Then Songs.SetSelected(Try_, True) 'rows out of bounds are skipped
            Next
        End Set
    End Property

    Public Sub RemoveSelected()
        Dim InQueue = SelectedRows.Where(Function(R) R >= 0 AndAlso R < Queue.Count).ToList
        If InQueue.Count = 0 Then Exit Sub
        Dim GoneAt = InQueue.Contains(At)
        If GoneAt Then Quiet()
        For Each Row In InQueue.OrderByDescending(Function(R) R)
            Queue.RemoveAt(Row)
            If At > Row Then At -= 1
        Next
        Redraw()
        ' Selects the row now at the lowest removed index, clamped to the last row. For example,
        ' removing rows 3 and 4 of 5 selects row 2, and an emptied queue selects nothing.
        Dim NewSelected = Math.Min(InQueue.Min, Queue.Count - 1)
        If NewSelected >= 0 Then Songs.SelectedIndex = NewSelected
    End Sub

    Public Sub Rearrange(ByVal Rows As IEnumerable(Of Integer), ByVal Where As Integer)
        If Rows Is Nothing Then Exit Sub

        Dim Picked = Rows.Where(Function(R) R >= 0 AndAlso R < Queue.Count).Distinct.OrderBy(Function(R) R).ToList
        If Picked.Count = 0 Then Exit Sub
        Dim Buffered = Picked.Select(Function(R) Queue(R)).ToList
        Dim After = Picked.IndexOf(At)
        ' `Where` counts positions before removal, so picked rows above it are subtracted. For
        ' example, in [a,b,c,d,e,f], picking rows 1 and 2 with `Where`=4 gives 2, and the result
        ' is [a,d,b,c,e,f].
        Dim NewIndex = Where - Picked.Where(Function(R) R < Where).Count()
        For Each Row In Enumerable.Reverse(Picked)
            Queue.RemoveAt(Row)
        Next
        NewIndex = Math.Max(0, Math.Min(Queue.Count, NewIndex))
        Queue.InsertRange(NewIndex, Buffered)
        ' A moved current track keeps its place within the block. Otherwise `At` shifts just as
        ' the other tracks do. In the example above `At`=3 (d) becomes 1, and `At`=5 (f) stays 5.
        If After >= 0 Then
            At = NewIndex + After
        ElseIf At >= 0 Then
            Dim This = At - Picked.Where(Function(R) R < At).Count()
            If NewIndex <= This Then This += Buffered.Count
            At = This
        End If
        Redraw()
        ' The moved block stays selected at its new rows.
        SelectedRows = Enumerable.Range(NewIndex, Buffered.Count).ToList
    End Sub

    Private Function Calls(ByVal FullPath As String) As String 'find the title assigned or guess a title for this track, to draw a Bar

        Dim Tag As String = Nothing
        ' `Named` is locked because `Remember_` writes it from a worker thread.
        SyncLock Named
            If Named.TryGetValue(FullPath, Tag) AndAlso Tag <> "" Then Return Tag
        End SyncLock

        Return Tidied(FullPath)

    End Function
    Public Shared Function Tidied(ByVal FullPath As String) As String
        Try

            Dim Name = IO.Path.GetFileNameWithoutExtension(FullPath)
            If Name = "" Then Return FullPath
            ' Strips a leading number of one to three digits, which may sit in brackets and must
            ' be followed by a dash, dot or space. For example, "03 - Song" and "(12) Intro"
            ' become "Song" and "Intro", but "2001 - Theme" stays whole.
            Dim Tidy As New Regex("^\s*[\[\(]?\d{1,3}[\]\)]?\s*[-.\s]\s*")
            Dim Stripped = Tidy.Replace(Name, "") 'remove leading track numbers such as "1." or "12 - "
            ' If stripping would leave nothing, the untrimmed name is kept; any error returns the
            ' full path.
            Return If(Stripped.Trim = "", Name, Stripped.Trim)

        Catch Ex As Exception
            Return FullPath

        End Try
    End Function

    Private Sub Ask(ByVal Wanted As List(Of String))

        ' Without a `Naming` delegate no titles are fetched. The delegate and the list are copied
        ' for the worker.
        Dim Get_ = Naming
        If Get_ Is Nothing Then Exit Sub
        Dim Wanted_ = Wanted.ToList
        Task.Run(Sub()
                     Remember_(Wanted_, Get_)
                 End Sub)

    End Sub

    ''' <summary>
    ''' Off the drawing thread: keeps the title the host gives each track, then shows the titles.
    ''' </summary>
    Private Sub Remember_(ByVal Wanted As List(Of String), ByVal Get_ As Func(Of String, String))

        ' Each title is stored under the lock as it arrives, and blank titles are skipped. Redraw
        ' and `Said` run once on the drawing thread after all tracks are done.
        For Each Track In Wanted
            Dim Title As String = ""
            ' A title the host cannot give leaves the tidied file name showing.
            Try : Title = Get_(Track) : Catch Ex As Exception : End Try
            If String.IsNullOrEmpty(Title) Then Continue For
            SyncLock Named
                Named(Track) = Title
            End SyncLock
        Next
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        BeginInvoke(Sub()
                        Redraw()
                        Said()
                    End Sub)

    End Sub

#Region "Playing"

    Private Function Wake() As Boolean

        ' `Started` is set before the attempt, so a failed engine creation is not retried and
        ' every later call returns False.
        If Started Then Return Engine IsNot Nothing
        Started = True
        Try
            Engine = New Decks With {.Volume = If(Muted, 0, Volume)}
            Clock.Start()
            Return True
        Catch Ex As Exception
            Engine = Nothing
            Return False
        End Try

    End Function

    Public Sub PlayAt(ByVal Which As Integer)

        If Which < 0 Then Exit Sub
        If Which >= Queue.Count Then Exit Sub

        ' Films play without the audio engine, so only other tracks need `Wake`.
        If Not FilmAt(Which) Then If Wake() = False Then Exit Sub

        Stopping(False)
        At = Which
        Cued = False
        Redraw()
        Cover()
        LoadWords(Queue(At))

        If Playback.IsFilm(Queue(At)) = True Then
            PlayFilm(At, Queue(At))
        ElseIf Unmade(Queue(At)) = True Then
            Prepare_(At, Queue(At))
        ElseIf Loaded(Side, Source(Queue(At))) = False Then
            ' A track the engine cannot load is tried as a film when `_Solo` is set. Otherwise
            ' playback skips to the next track, counting failures in `Passed`. For example, with 3
            ' failing tracks from row 0, rows 1 and 2 are tried, then `Quiet`.
            If _Solo Then PlayFilm(At, Queue(At)) : Exit Sub
            Passed += 1 : If Passed < Queue.Count AndAlso At + 1 < Queue.Count Then PlayAt(At + 1) Else Quiet()
        Else
            ' A successful load resets the failure count.
            Passed = 0
            If Resume_ > 0 Then
                Dim TheLength = Engine.Length(Side)
                ' Seeks to the cued position only when it lies inside the track and the deck is
                ' more than a second short of it, so a position the preload already reached is not
                ' sought again.
                If TheLength > 0 AndAlso Resume_ < TheLength Then If Engine.Position(Side) < Resume_ - 1000 Then Engine.Seek(Side, Resume_ / TheLength)
                Resume_ = 0
            End If
            Bar.Reset()

            Engine.Level(Side, 1)
            Engine.Play(Side)
            Apply()

            RaiseEvent Woke()
            Schedule()
            Prefetch()
        End If

    End Sub

    Private Function Source(ByVal Track As String) As String 'if a path is a midi file, the file it renders into or has rendered into

        ' A MIDI file with no render yet returns its own path.
        If MidiRender.IsMidi(Track) = False Then Return Track
        Dim Rendered_ = MidiRender.Rendered(Track)
        Return If(Rendered_ = "", Track, Rendered_)

    End Function
    Private Function Unmade(ByVal Track As String) As Boolean

        ' MIDI counts as made when the renderer is not ready or the file is in `Unmakeable`, so
        ' `PlayAt` sends it down the normal load path.
        If MidiRender.IsMidi(Track) = False Then Return False 'files that need no render count as rendered
        If MidiRender.Ready = False Then Return False
        If Unmakeable.Contains(Track) Then Return False
        Return MidiRender.Rendered(Track) = ""

    End Function

    ''' <summary>
    ''' Marks a track and position without playing; negative milliseconds clamp to 0. `Cued` makes
    ''' `Elapsed` report the cued position while stopped.
    ''' </summary>
    Public Sub CueAt(ByVal Which As Integer, ByVal Milliseconds As Long)

        If Which < 0 Then Exit Sub
        If Which >= Queue.Count Then Exit Sub
        Stopping(False)
        At = Which
        Resume_ = Math.Max(0, Milliseconds)
        Cued = True
        Bar.Reset()
        Redraw()
        Cover()
        LoadWords(Queue(Which))

        Preload(Which, Resume_)

    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Elapsed() As Long 'where we are in the track now, for the transport bar
        Get
            If At < 0 Then Return 0

            If OnFilm AndAlso Film IsNot Nothing Then Return Film.Position

            ' A cued or resumed position takes priority over the deck's position until playback
            ' starts.
            If (Resume_ > 0 OrElse Cued) AndAlso IsPlaying = False Then
                Return Resume_
            End If

            If Engine Is Nothing OrElse Engine.HasFile(Side) = False Then
                Return Resume_
            Else
                Try
                    Return Engine.Position(Side)
                Catch Ex As Exception
                    Return 0
                End Try
            End If

        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Duration() As Long
        Get

            Try
                If At < 0 Then Return 0 'nothing

                ' Falls back to `FilmLength` while the film reports no length; any error gives 0.
                If OnFilm AndAlso Film IsNot Nothing Then Return If(Film.Length > 0, Film.Length, FilmLength)

                If Engine IsNot Nothing AndAlso Engine.HasFile(Side) Then Return Engine.Length(Side)

            Catch Ex As Exception

            End Try

            Return 0

        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsPlaying() As Boolean
        Get
            ' While a film is showing, the film's state decides; with no current track this is
            ' always False.
            If OnFilm Then Return Film IsNot Nothing AndAlso Film.IsPlaying
            Return At >= 0 AndAlso Engine IsNot Nothing AndAlso Engine.IsPlaying(Side)
        End Get
    End Property

#End Region
End Class
