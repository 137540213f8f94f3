Imports System.Net.NetworkInformation
Imports MonoTorrent
Imports MonoTorrent.Client
Imports TorrentFile = MonoTorrent.Torrent

Partial Public NotInheritable Class Torrenting

    Public Shared Async Function StartAsync(ByVal Folder As String, Optional ByVal Again As Boolean = False) As Task(Of String)
        ' A held start and a folder being accepted return before taking Door, so they never wait
        ' on another start.
        Dim AlreadyWhy = HeldWhy()
        If AlreadyWhy <> "" Then
            ListenForNetwork()
            Return AlreadyWhy
        End If
        If IsAccepting(Folder) Then Return "It is being accepted."
        ' Every return below passes through the Finally, so Door is released even on the early
        ' returns and when an exception is turned into a message.
        Await Door.WaitAsync().ConfigureAwait(False)
        Try
            Dim Root = Normal(Folder)
            If Not TorrentFolder.IsDownloadFolder(Root) Then Return "This is not a Download folder."
            Dim RecipePath = TorrentFolder.RecipeOf(Root)
            If RecipePath = "" Then Return "The folder has no .torrent in it, so there is nothing to say what to download."
            Dim Facts = TorrentFolder.Read(Root)
            Remember(Root)
            Dim Skipped = TorrentFolder.ReadSkipped(Root)
            Dim File = Recipe(RecipePath)
            ' Every file is left out, so there is nothing to fetch or share.
            If File IsNot Nothing AndAlso File.Files.Count > 0 _
                AndAlso Enumerable.All(
                    Enumerable.Range(0, File.Files.Count),
                    Function(I) Complete(Root, I, Skipped)) Then
                Return NothingWanted
            End If
            If Again AndAlso Facts.SharingDone Then
                ' The user asked again, so the finished sharing is forgotten.
                Facts.SharingDone = False
                Facts.SentBytes = 0
                Facts.FinishedTicks = DateTime.UtcNow.Ticks
                TorrentFolder.Write(Root, Facts)
                DocumentFaces.Refreshed(Root)
            End If
            ' Sharing already finished and not asked again counts as success with nothing to do.
            If Facts.SharingDone Then Return ""
            Dim Entry As Entry = Nothing
            SyncLock Lock
                Entries.TryGetValue(Root, Entry)
            End SyncLock
            If Entry Is Nothing Then
                ' Reading the recipe is library work that can stall near
                ' enough to a good second, so it never lands on our thread.
                Dim Created = Await Task.Run(Function() Recipe(RecipePath)).ConfigureAwait(False)
                Dim Current = Torrenting.EngineNow()
                Dim Manager = Await AddClearingAsync(Current, Created.InfoHashes,
                    Function() Current.AddAsync(Created, Root, New TorrentSettingsBuilder() With {
                        .AllowWebSeeds = True, .CreateContainingDirectory = False
                    }.ToSettings())).ConfigureAwait(False)
                Dim Magnet = If(Facts.Shortcut <> "",
                    TorrentFolder.MagnetOf(IO.Path.Combine(Root, Facts.Shortcut)), "")
                Await SpreadTrackersAsync(Manager, Magnet).ConfigureAwait(False)
                Dim CreatedNames = TorrentFolder.ReadNames(Root)
                Await ApplyNamesAsync(Manager, Root, CreatedNames).ConfigureAwait(False)
                Entry = New Entry With {
                    .Folder = Root,
                    .Manager = Manager,
                    .Torrent = Created,
                    .Noted = Facts.Complete,
                    .Sent = Facts.SentBytes,
                    .Skipped = Skipped}
                ' A torrent that is already finished gets its stamp if it never had
                ' one, so it could be taken off the list if no one ever looked.
                If Facts.Complete Then
                    ' Zero or less means the folder was never stamped.
                    If Facts.FinishedTicks <= 0 Then
                        Facts.FinishedTicks = DateTime.UtcNow.Ticks
                        TorrentFolder.Write(Root, Facts)
                    End If
                    Entry.FinishedAt = New DateTime(Facts.FinishedTicks, DateTimeKind.Utc)
                End If
                Entry.Files = Enumerable.ToArray(Enumerable.Select(Manager.Files,
                    Function([Each], I) New FileTrack(Entry, I, [Each].Length)))
                ' A torrent a previous run saved with its swarm resumes where the
                ' pieces were instead of rehashing the lot, and a stale engine version or a
                ' missing file just leaves it to check for itself.
                Dim ResumePath = TorrentFolder.ResumeFileOf(Root)
                Dim Saved As FastResume = Nothing
                If IO.File.Exists(ResumePath) AndAlso FastResume.TryLoad(ResumePath, Saved) Then
                    Try
                        Await Manager.LoadFastResumeAsync(Saved).ConfigureAwait(False)
                    Catch
                    End Try
                End If
                ' The entry is published only after its files and fast resume are in place, so a
                ' reader taking Lock never sees one half built.
                SyncLock Lock
                    Entries(Root) = Entry
                End SyncLock
                Dim Hashing = Entry
                ' PieceComplete runs on the pool, so the engine's event is not held up by it.
                AddHandler Manager.PieceHashed, Sub(Sender, Hashed) Threading.ThreadPool.QueueUserWorkItem(
                    Sub(Ignored) PieceComplete(Hashing, Hashed))
            End If
            ' Cleared on disk so a later run does not bring it back paused.
            If Facts.Paused Then
                Facts.Paused = False
                TorrentFolder.Write(Root, Facts)
            End If
            ' An existing entry takes the current skipped list too, so changes made since it was
            ' created apply.
            Entry.Skipped = Skipped
            If Entry.Soft Then Await Unpause(Entry).ConfigureAwait(False)
            ' The download goes through exactly as many files at a time as the
            ' user said.
            Entry.FilesAtOnce = Facts.FilesAtOnce
            ' Start and pause settle the schedule themselves underneath, so
            ' asking again counts as a change on its own.
            Threading.Interlocked.Exchange(Entry.AskFresh, 1)
            ' Not here any more, so the starting starts from a blank slate; an
            ' attempt left over from an earlier run is not part of this start.
            Entry.Stopped = False
            Entry.Reached = False
            Entry.Swarm = Nothing
            ' Nothing has landed yet, so the quiet count starts from now rather
            ' than from whenever the torrent was once finished.
            Entry.LastGrowth = DateTime.UtcNow
            ' Asked again, so the count against the share limit starts from zero;
            ' otherwise a torrent that already had everything keeps its old total and gets
            ' stopped on the spot.
            If Again Then Entry.Sent = 0
            Entry.Whole.Reset()
            For Each [Each] In Entry.Files
                [Each].Rate.Reset()
            Next
            ' Materialize needs the torrents to already be created, so the
            ' creation happened just above.
            Await ScheduleAsync(Entry).ConfigureAwait(False)
            ' Only a stopped or paused manager is started, so asking again while it hashes or
            ' downloads does not restart it.
            If Entry.Manager.State = TorrentState.Stopped OrElse
                Entry.Manager.State = TorrentState.Paused Then
                Await Entry.Manager.StartAsync().ConfigureAwait(False)
            End If
            ' If file sharing is turned off in settings, the torrent takes the current
            ' settings; only a torrent turned off individually keeps its own setting.
            If Torrenting.Limits.Mode = DownloadSettings.ShareModes.Never AndAlso Not Entry.Soft Then
                Await Entry.Manager.UpdateSettingsAsync(Torrenting.TorrentSettingsNow()).ConfigureAwait(False)
            End If
            ' A peer added for the magnet link is easy to lose by the time the
            ' manager asks, so it is also handed over persistently.
            Dim Hints As IEnumerable(Of Uri) = Nothing
            ' A failed hint lookup or a rejected peer costs only that peer, never the whole start.
            Try
                Hints = PeerHints.Invoke(Entry.Manager.InfoHashes)
            Catch Missed As Exception
                Hints = Nothing
            End Try
            If Hints IsNot Nothing Then
                For Each Hint In Hints
                    Try
                        Await Entry.Manager.AddPeerAsync(New PeerInfo(Hint)).ConfigureAwait(False)
                    Catch
                    End Try
                Next
            End If
            Return ""
        Catch Why As Exception
            Return "It could not be started: " & Why.Message
        Finally
            Door.Release()
        End Try
    End Function

    ''' <summary>
    ''' Whether file Index of the torrent asks for nothing: it is left out.
    ''' </summary>
    Private Shared Function Complete(Root As String, Index As Integer, Skipped As ISet(Of Integer)) As Boolean
        Return Skipped IsNot Nothing AndAlso Skipped.Contains(Index)
    End Function

    ''' <summary>
    ''' Returns False for a blank folder, a path that cannot be normalized, or a command
    ''' BeginCommand refuses.
    ''' </summary>
    Public Shared Async Function PauseAsync(ByVal Folder As String, Optional ByVal Owner As Control = Nothing) As Task(Of Boolean)
        ' The engine stops as fast as it can, but even a moment has to
        ' show the document as in progress, so its icon shows it.
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        Dim Root As String
        Try
            Root = Normal(Folder)
        Catch
            Return False
        End Try
        Dim What = System.IO.Path.GetFileName(Root)
        If Not BeginCommand(Root, "paused", "") Then Return False
        Dim Document = WindowOf(Owner)
        Waiting(Document, True)
        Try
            Say.Invoke("Pausing " & What & "...", False)
            ' This await keeps the caller's context, unlike those in StartAsync, so the Finally
            ' runs back where the pause began.
            Dim Stopped = Await PauseCoreAsync(Root)
            ' A pause that did not take is said too, so "Pausing" does not stay on the strip.
            Say.Invoke(If(Stopped, "Paused ", "Could not pause ") & What & ".", True)
            Return Stopped
        Finally
            Waiting(Document, False)
            EndCommand(Root)
        End Try
    End Function

End Class
