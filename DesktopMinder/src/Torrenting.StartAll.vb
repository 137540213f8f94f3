' Starts, pauses or drops torrent download folders and resumes queued ones, reporting progress
' through Say. StartAllAsync and PauseAllAsync first collect candidates from KnownFolders, then
' act on each one. An error on one folder is swallowed so the rest still run. Each public command
' is bracketed by BeginCommand and EndCommand with the same key, and by Waiting on the owner's
' window. CarryOnAsync shares Waiters, PendingStartUp, Cut and CutFor with other code through
' Lock, and puts held folders back into Waiters.
Imports System.Threading
Partial Public NotInheritable Class Torrenting
    ''' <summary>
    ''' The queue and flags are copied and cleared inside SyncLock because an Await cannot sit
    ''' within it; folders that are held again are re-added only after the loop.
    ''' </summary>
    Private Shared Async Function CarryOnAsync() As Task
        Dim Left As List(Of String)
        Dim WasPending As Boolean
        SyncLock Lock
            Left = Waiters.ToList
            Waiters.Clear()
            WasPending = PendingStartUp
            PendingStartUp = False
            Cut = False
        End SyncLock
        ' Watching stops here and restarts only if at least one folder comes back held.
        StopWatching()
        Dim Resumed As Integer = 0
        Dim Held As New List(Of String)
        Dim Known = KnownFolders()
        ' Folders resumed by ResumeKnownAsync count toward the single closing message.
        If WasPending Then Resumed += Await ResumeKnownAsync().ConfigureAwait(False)
        For Each item In Left
            Try
                ' A waiter whose folder is no longer known (compared ignoring case) or no longer
                ' exists is silently dropped from the queue.
                If Not (Known.Contains(item, StringComparer.OrdinalIgnoreCase) AndAlso IO.Directory.Exists(item)) Then Continue For
                If TorrentFolder.Read(item).Paused Then Continue For
                Dim Outcome = Await StartAsync(item, False).ConfigureAwait(False)
                If Outcome = "" Then Resumed += 1 : Continue For
                ' Any other non-empty outcome, or an exception, drops the folder without retry.
                If Outcome.StartsWith("Held:", StringComparison.Ordinal) Then Held.Add(item)
            Catch
            End Try
        Next
        ' With three waiters where one starts, one is held and one fails, Resumed is 1 and Waiters
        ' ends with one entry.
        If Held.Count > 0 Then
            SyncLock Lock
                For Each item In Held
                    Waiters.Add(item)
                Next
                Cut = True
                CutFor = Limits.RequiredConnection
            End SyncLock
            StartWatching()
        End If
        If Resumed > 0 Then Say("Torrents resumed.", True)
    End Function

    Public Shared Async Function StartAllAsync(Optional Owner As Control = Nothing) As Task(Of Integer)
        Dim Started As Integer = 0
        ' The "*" key covers all folders; if BeginCommand refuses, 0 is returned before the window
        ' is touched.
        If Not BeginCommand("*", "started", "The downloads are") Then Return 0
        Dim OwnWindow As Control = WindowOf(Owner)
        Waiting(OwnWindow, True)
        Try
            Dim Candidates As New List(Of String)
            For Each Item In KnownFolders()
                Try
                    If Not (IO.Directory.Exists(Item) AndAlso TorrentFolder.IsDownloadFolder(Item)) Then Continue For
                    If TorrentFolder.Read(Item).Complete Then Continue For
                    Dim Details = Describe(Item)
                    ' A folder that is running but in the Paused phase still counts as a
                    ' candidate.
                    If Details Is Nothing OrElse (Details.Running AndAlso Details.Phase <> Phases.Paused) Then Continue For
                    Candidates.Add(Item)
                Catch
                End Try
            Next
            For Each Item In Candidates
                Try
                    Say("Starting " & IO.Path.GetFileName(Item) & "...", False)
                    Dim Outcome = Await StartAsync(Item, True)
                    If Outcome = "" Then Started += 1
                Catch
                End Try
            Next
            ' Two successful starts give "Started 2 downloads."; an empty candidate list gives the
            ' nothing-to-start text even though Started is 0.
            Say(If(Candidates.Count = 0, "There is nothing to start.", If(Started = 1, "Started 1 download.", "Started " & Started.ToString & " downloads.")), True)
            Return Started
        Finally
            ' Finally restores the window and ends the "*" command even when an await throws.
            Waiting(OwnWindow, False) : EndCommand("*")
        End Try
    End Function

    Public Shared Async Function PauseAllAsync(Optional Owner As Control = Nothing) As Task(Of Integer)
        Dim Paused As Integer = 0
        If Not BeginCommand("*", "paused", "The downloads are") Then Return 0
        Dim OwnWindow As Control = WindowOf(Owner)
        Waiting(OwnWindow, True)
        Try
            Dim Candidates As New List(Of String)
            For Each Item In KnownFolders()
                Try
                    Dim Details = Describe(Item)
                    ' Unlike starting, pausing ignores completeness and phase, so any folder whose
                    ' Details report Running is a candidate.
                    If Details IsNot Nothing AndAlso Details.Running Then Candidates.Add(Item)
                Catch
                End Try
            Next
            For Each Item In Candidates
                Try
                    Say("Pausing " & IO.Path.GetFileName(Item) & "...", False)
                    Dim Outcome = Await PauseCoreAsync(Normal(Item))
                    If Outcome Then Paused += 1
                Catch
                End Try
            Next
            Say(If(Candidates.Count = 0, "Nothing is going.", If(Paused = 1, "Paused 1 download.", "Paused " & Paused.ToString & " downloads.")), True)
            Return Paused
        Finally
            Waiting(OwnWindow, False) : EndCommand("*")
        End Try
    End Function

    Public Shared Async Function RemoveFromListAsync(Folder As String, Optional Owner As Control = Nothing) As Task
        Dim Main As String
        Try
            ' A folder that cannot be normalised ends the call before BeginCommand, so no
            ' EndCommand is owed.
            Main = Normal(Folder)
        Catch
            Exit Function
        End Try
        Dim Name = IO.Path.GetFileName(Main)
        If Not BeginCommand(Main, "let go of", "") Then Exit Function
        Dim OwnWindow As Control = WindowOf(Owner)
        Waiting(OwnWindow, True)
        Try
            Say("Removing " & Name & " from the list...", False)
            ' Release, Forget and the list event run in order; a failure in any of them skips the
            ' success message, but Finally still ends the command keyed on Main.
            Await ReleaseAsync(Main, False)
            Forget(Main)
            RaiseListChanged()
            Say("Removed " & Name & " from the list. The folder is as it was.", True)
        Catch
        Finally
            Waiting(OwnWindow, False) : EndCommand(Main)
        End Try
    End Function
End Class
