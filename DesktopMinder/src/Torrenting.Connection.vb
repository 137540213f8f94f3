' Stops and restarts torrenting as the connection comes and goes. CheckConnectionAsync compares
' HeldWhy with the Cut flag and calls CarryOnAsync or CutOffAsync. CutOffAsync records which
' folders were working, sets Cut, cancels pending fetches, starts watching, and then forcibly and
' quietly calls LetGo. LetGo runs under the Door semaphore. It detaches the engine and entries
' under Lock, then saves resume data and stops and disposes the engine outside the lock. Engine,
' Entries, Fetching, Cut, CutFor and FetchStop are shared state read and changed under Lock.
Imports System.Collections.Concurrent
Imports MonoTorrent
Imports MonoTorrent.BEncoding
Imports MonoTorrent.Client
Imports MonoTorrent.Trackers
Imports ReusableTasks

Partial Public NotInheritable Class Torrenting

    ''' <summary>
    ''' [async] Disposes of the entire engine and stops everything.
    ''' </summary>
    Public Shared Async Function LetGo(Optional Force As Boolean = False, Optional Quietly As Boolean = False) As Task
        ' Door lets only one shutdown run at a time, and Finally releases it even when a step
        ' throws.
        Await Door.WaitAsync().ConfigureAwait(False)
        Try
            Dim TorrentEngine As ClientEngine = Nothing
            Dim Resumes As List(Of Entry)
            ' Detaching under Lock means other code sees Engine as Nothing at once, while the slow
            ' awaits below run outside the lock.
            SyncLock Lock
                If Engine Is Nothing Then Return
                ' Unless forced, a running fetch or any working entry keeps the engine alive.
                If Not Force AndAlso (Fetching > 0 OrElse Entries.Values.Any(AddressOf Working)) Then Return
                TorrentEngine = Engine
                Engine = Nothing
                Resumes = Entries.Values.ToList()
                Entries.Clear()
                If (Not Ticker Is Nothing) Then : Ticker.Dispose : Ticker = Nothing : End If
            End SyncLock
            ' Every tracker is removed from each torrent before stopping, and any failure here is
            ' ignored.
            If Quietly Then
                Try
                    For Each Torrent As MonoTorrent.Client.TorrentManager In TorrentEngine.Torrents.ToList()
                        For Each Tracker In Torrent.TrackerManager.Tiers.SelectMany(Function(T) T.Trackers).ToList()
                            Await Torrent.TrackerManager.RemoveTrackerAsync(Tracker).ConfigureAwait(False)
                        Next
                    Next
                Catch ex As Exception
                End Try
            End If
            ' Resume data comes from the snapshot taken before Entries was cleared.
            For Each [Resume] In Resumes
                Await SaveResumeAsync([Resume]).ConfigureAwait(False)
            Next
            Try
                If StopDelay > TimeSpan.Zero Then
                    ' The wait is capped at StopLimit: a StopDelay of 30 seconds with a StopLimit
                    ' of 10 seconds waits 10 seconds.
                    Await Task.Delay(If(StopDelay < StopLimit, StopDelay, StopLimit)).ConfigureAwait(False)
                End If
                Await TorrentEngine.StopAllAsync(StopLimit).ConfigureAwait(False)
            Catch ex As Exception
            End Try
            Try : TorrentEngine.Dispose() : Catch ex As Exception : End Try
        Catch ex As Exception
        Finally : Door.Release()
        End Try
    End Function

    ''' <summary>
    ''' [async] Called from time to time to check there is a connection if a download is pending.
    ''' </summary>
    Public Shared Async Function CheckConnectionAsync() As Task
        Try
            ' This first check runs without the semaphore, so the call exits cheaply when Cut
            ' already matches HeldWhy.
            Select Case HeldWhy()
                Case ""
                    If Not Cut Then Return
                Case Else
                    If Cut Then
                        ' When already cut, only CutFor is refreshed.
                        SyncLock Lock : CutFor = Limits.RequiredConnection : End SyncLock
                        Return
                    ElseIf Not IsRunning AndAlso Fetching = 0 Then
                        Return
                    End If
            End Select
            Await Guarding.WaitAsync().ConfigureAwait(False)
            Try
                ' The state is checked again under Guarding because another caller may have
                ' changed Cut meanwhile.
                Select Case HeldWhy()
                    Case ""
                        If Not Cut Then Exit Select
                        Await CarryOnAsync().ConfigureAwait(False)
                    Case Else
                        If Cut Then Exit Select
                        Await CutOffAsync().ConfigureAwait(False)
                End Select
            Finally : Guarding.Release()
            End Try
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Stops torrenting, saves what is currently known of the torrents, and starts watching the connection.
    ''' </summary>
    Private Shared Async Function CutOffAsync() As Task
        Dim Folders As List(Of String)
        Dim Works As Boolean
        Dim Stopping As System.Threading.CancellationTokenSource
        SyncLock Lock
            ' Only entries that are not soft, not stopped and still working are recorded in
            ' Waiters.
            Folders = Entries.Values.Where(Function(E) Not E.Soft AndAlso Not E.Stopped AndAlso Working(E)).Select(Function(E) E.Folder).ToList()
            Works = Folders.Count > 0 OrElse Fetching > 0 OrElse (Not Engine Is Nothing AndAlso Not Engine.Disposed)
            Waiters.Clear()
            For Each Folder In Folders : Waiters.Add(Folder) : Next
            Cut = True
            CutFor = Limits.RequiredConnection
            ' A fresh token source is swapped in under Lock, and the old one is cancelled outside
            ' it.
            Stopping = FetchStop
            FetchStop = New System.Threading.CancellationTokenSource()
        End SyncLock
        StartWatching()
        Try : Stopping.Cancel() : Catch ex As Exception : End Try
        ' The message appears only if something was fetching, working or holding a live engine.
        If Works Then Say("Torrents stopped: " & NetworkGuard.NotConnected(CutFor) & ".", True)
        Await LetGo(Force:=True, Quietly:=True).ConfigureAwait(False)
    End Function

End Class
