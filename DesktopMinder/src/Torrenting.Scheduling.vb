Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading
Imports MonoTorrent
Imports MonoTorrent.Client
Imports System.IO
Partial Public NotInheritable Class Torrenting

    ''' <summary>
    ''' Runs one file-prioritisation pass for a torrent. It plans which files to ask for, marks the files that began
    ''' or yielded so they start afresh, and sets each file's priority to Normal or DoNotDownload.
    ''' Only one pass runs per torrent at a time.
    ''' </summary>
    Private Shared Async Function ScheduleAsync(One As Entry) As Task
        ' Exchange sets the flag and returns the old value, so only a caller that found it clear
        ' runs the pass; concurrent callers return at once instead of waiting.
        If Interlocked.Exchange(One.Scheduling, 1) <> 1 Then
            Try
                If One.Soft OrElse One.Stopped Then Exit Function

                ' Start afresh when asked to
                If Interlocked.Exchange(One.AskFresh, 0) = 1 Then One.Asking.Forget()
                Dim Fresh As Boolean = Interlocked.Exchange(One.AskNow, 0) = 1

                Dim Files As List(Of ITorrentManagerFile) = One.Manager.Files.ToList
                Dim Declined As HashSet(Of Integer) = One.Skipped

                Dim Facts(Files.Count - 1) As FileAsking.Fact
                For x = 0 To Files.Count - 1
                    ' One.Files can be shorter than the manager's list; a file with no track
                    ' counts as a candidate that is not downloading.
                    Dim Track As FileTrack = If(x < One.Files.Length, One.Files(x), Nothing)
                    Facts(x).Candidate = Not Declined.Contains(x) AndAlso (Track Is Nothing OrElse Track.Length <> 0) AndAlso Not Files(x).BitField.AllTrue
                    Facts(x).Downloading = (Track IsNot Nothing AndAlso Track.Rate.Moving)
                Next

                Dim Verdict As FileAsking.Verdict = FileAsking.Plan(Facts, One.FilesAtOnce, One.Asking, AskClock(), Fresh)

                ' Files that began or yielded start afresh
                For Each Arrived In Verdict.Began.Concat(Verdict.Yielded)
                    ' Verdict indices cover every manager file, which can exceed One.Files.
                    If Arrived < One.Files.Length Then Interlocked.Exchange(One.Files(Arrived).Forget, 1)
                Next

                ' Set each file's priority; zero-length and finished files are left alone
                For x = 0 To Files.Count - 1
                    ' Checked on every turn, because the awaits below let Soft change partway
                    ' through a pass.
                    If One.Soft Then Exit For
                    If (x < One.Files.Length AndAlso One.Files(x).Length = 0) OrElse Files(x).BitField.AllTrue Then Continue For

                    Dim Turn As Priority = If(Facts(x).Candidate AndAlso Verdict.Ask(x), Priority.Normal, Priority.DoNotDownload)
                    If Files(x).Priority = Turn Then Continue For
                    Await One.Manager.SetFilePriorityAsync(Files(x), Turn).ConfigureAwait(False)
                Next
            Catch
            Finally
                Interlocked.Exchange(One.Scheduling, 0)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Re-announce the torrent to its trackers and, unless it is private, to the DHT, when the nudge plan calls for it
    ''' and no nudge is already in flight.
    ''' </summary>
    Private Shared Async Function NudgeAsync(One As Entry) As Task
        Dim Release As Boolean = False
        Try
            Dim Retry As PeerNudging.Fact
            Dim State As MonoTorrent.Client.TorrentState = One.Manager.State
            Retry.Running = Not One.Soft AndAlso Not One.Stopped AndAlso Not One.Noted AndAlso (State = MonoTorrent.Client.TorrentState.Downloading OrElse State = MonoTorrent.Client.TorrentState.Seeding)
            Retry.Blocked = HeldWhy() <> "" OrElse WaitingForConnection <> ""
            Retry.InFlight = (Volatile.Read(One.Nudging) = 1)
            Dim Wall As DateTime = AskClock()
            If Retry.Running Then
                Dim ManagerFiles As IList(Of ITorrentManagerFile) = One.Manager.Files
                Dim Skipped As HashSet(Of Integer) = One.Skipped
                Dim AskedSince() As DateTime = One.Asking.AskedSince
                For Index As Integer = 0 To Math.Min(ManagerFiles.Count, One.Files.Length) - 1
                    Dim Track As FileTrack = One.Files(Index)
                    If Skipped.Contains(Index) OrElse Track.Length = 0 OrElse ManagerFiles(Index).BitField.AllTrue Then Continue For
                    If Track.Rate.Moving Then
                        Retry.Arriving += 1
                    ElseIf Index < AskedSince.Length AndAlso AskedSince(Index) <> Nothing Then
                        Retry.Waiting += 1
                        ' Example: asked at 10:00:00 with Wall at 10:00:45 gives 45 seconds.
                        Retry.LongestWaitSeconds = Math.Max(Retry.LongestWaitSeconds, (Wall - AskedSince(Index)).TotalSeconds)
                    End If
                Next
                For Each Tier As MonoTorrent.Trackers.TrackerTier In One.Manager.TrackerManager.Tiers
                    For Each Box In Tier.Trackers
                        ' The largest minimum interval across all trackers is kept, so the plan
                        ' honours the strictest one.
                        Retry.TrackerMinSeconds = Math.Max(Retry.TrackerMinSeconds, Box.MinUpdateInterval.TotalSeconds)
                    Next
                Next
            End If
            If Not PeerNudging.Plan(Retry, One.Nudged, Wall) Then Exit Function
            ' The plan may approve two callers at once; this exchange lets only one claim the
            ' nudge.
            If Interlocked.Exchange(One.Nudging, 1) = 1 Then Exit Function
            ' Set only after the claim, so a caller that lost the race never clears the flag the
            ' winner holds.
            Release = True
            Using Give As New CancellationTokenSource(TimeSpan.FromSeconds(30))
                ' Tracker failures or the 30-second timeout are swallowed, so the DHT announce
                ' still runs.
                Try : Await One.Manager.TrackerManager.AnnounceAsync(Give.Token).ConfigureAwait(False) : Catch : End Try
                Try
                    ' Private torrents never announce to the DHT.
                    If One.Torrent IsNot Nothing AndAlso One.Torrent.IsPrivate Then Exit Try
                    Await One.Manager.DhtAnnounceAsync().ConfigureAwait(False)
                Catch
                End Try
            End Using
        Catch
        Finally
            If Release Then Interlocked.Exchange(One.Nudging, 0)
        End Try
    End Function

    ''' <summary>
    ''' Move each listed file of a torrent to its saved name under the folder, putting back what is on disk first
    ''' and taking the partial .!mt companion along.
    ''' </summary>
    Private Shared Async Function ApplyNamesAsync(Manager As TorrentManager, Folder As String, Names As Dictionary(Of Integer, String)) As Task
        If Names Is Nothing OrElse Names.Count = 0 Then Exit Function
        For Each Gone In Names
            Try
                ' Keys outside the file range are skipped; each file has its own Try, so one
                ' failure does not stop the rest.
                If Gone.Key < 0 OrElse Gone.Key >= Manager.Files.Count Then Continue For
                Dim Current As ITorrentManagerFile = Manager.Files(Gone.Key)
                Dim Restored As String = IO.Path.GetFullPath(IO.Path.Combine(Folder, Gone.Value))
                ' The file is already at its saved name, compared without case, so there is
                ' nothing to move.
                If String.Equals(Restored, Current.DownloadCompleteFullPath, StringComparison.OrdinalIgnoreCase) Then Continue For
                ' What is on disk is put back before the move, for both the complete file and its
                ' .!mt partial.
                PutBack(Restored, Current.DownloadCompleteFullPath)
                PutBack(Restored & ".!mt", Current.DownloadIncompleteFullPath)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Restored))
                Await Manager.MoveFileAsync(Current, Restored).ConfigureAwait(False)
            Catch
            End Try
        Next
    End Function

    ''' <summary>
    ''' Remove the torrents matching the path from the entries, optionally parking them to restart later,
    ''' then save their resume data and detach them. Returns the folders released.
    ''' </summary>
    Private Shared Async Function ReleaseAsync(FullPath As String, Park As Boolean) As Task(Of List(Of String))
        Dim Released As New List(Of String)
        Await Door.WaitAsync().ConfigureAwait(False)
        Try
            Dim Gone As List(Of Entry)
            ' Take every entry that matches the path
            SyncLock Lock
                ' Matches are copied to a list under the lock, so the later removals never change
                ' the collection being enumerated.
                Gone = Entries.Values.Where(Function(E) E.Matches(FullPath)).ToList
            End SyncLock
            For Each Taking In Gone
                Try
                    SyncLock Lock
                        ' Removal and parking happen under one lock, so other code sees both
                        ' changes together.
                        Entries.Remove(Taking.Folder)
                        If Park Then Pending(Taking.Folder) = New Parked With {.Folder = Taking.Folder, .Restart = Working(Taking) AndAlso Not Taking.Soft}
                    End SyncLock
                    ' Listed before saving and detaching, so the folder counts as released even if
                    ' either step throws.
                    Released.Add(Taking.Folder)
                    Await SaveResumeAsync(Taking).ConfigureAwait(False)
                    Await DetachAsync(Taking, StopLimit).ConfigureAwait(False)
                Catch
                End Try
            Next
        Catch
        Finally
            Door.Release()
        End Try
        Return Released
    End Function

End Class
