' Releases quiet torrent entries and keeps folders in step when files move. ReleasePausedAsync
' holds Door and removes a soft, quiet entry from Entries under Lock. It then saves resume data
' and hands the manager to DetachAsync to stop it and remove it from the engine. FollowAsync
' rewrites the stored known-folder list for folders under a moved path, rekeys them, and then
' restarts parked folders through StartParkedAsync. ResumeKnownAsync walks the known folders,
' forgets stale ones, and starts those that the saved state and limits allow.
Imports FenreVel
Imports MonoTorrent.Client
Imports System.Threading

Partial Public NotInheritable Class Torrenting

    ''' <summary>
    ''' Stopping and removing sit in separate Try blocks, so removal is still tried when stopping
    ''' throws. The delay is capped at Limit: a 5 s StopDelay with a 2 s Limit waits 2 s.
    ''' </summary>
    Private Shared Async Function DetachAsync(One As Entry, ByVal Limit As TimeSpan) As Task
        Try
            If StopDelay > TimeSpan.Zero Then Await Task.Delay(If(StopDelay < Limit, StopDelay, Limit)).ConfigureAwait(False)
            Await One.Manager.StopAsync(Limit).ConfigureAwait(False)
        Catch
        End Try
        Try
            Dim Session = CurrentEngine
            If Session IsNot Nothing Then Await Session.RemoveAsync(One.Manager, RemoveMode.CacheDataOnly).ConfigureAwait(False)
        Catch
        End Try
    End Function

    Private Shared Async Function ReleasePausedAsync(One As Entry) As Task
        ' Exchange returns the old flag, so a second caller that sees 1 returns at once; the
        ' Finally resets it to 0.
        If Interlocked.Exchange(One.Releasing, 1) = 1 Then Return
        Await Door.WaitAsync().ConfigureAwait(False)
        Try
            Dim Hit As Boolean
            SyncLock Lock
                Dim Found As Entry = Nothing
                ' The entry is checked again under Lock, so a newer entry stored for the same
                ' folder is left in place.
                Hit = Entries.TryGetValue(One.Folder, Found) AndAlso ReferenceEquals(Found, One) AndAlso One.Soft AndAlso SoftQuiet(One, DateTime.UtcNow)
                If Hit Then Entries.Remove(One.Folder)
            End SyncLock
            ' Returning here still runs Finally, which releases Door and clears the flag.
            If Not Hit Then Return
            Await SaveResumeAsync(One).ConfigureAwait(False)
            Await DetachAsync(One, StopLimit).ConfigureAwait(False)
        Catch
        Finally
            Door.Release()
            Interlocked.Exchange(One.Releasing, 0)
        End Try
    End Function

#Region " Selected "

    Private Shared Async Function StartParkedAsync(Chosen As Func(Of Parked, Boolean), OldRoot As String, NewRoot As String) As Task
        Dim Movers As List(Of Parked)
        SyncLock Lock
            ' Parked folders are taken out of Pending under Lock, so each is claimed once;
            ' StartAsync is awaited only after the lock is left.
            Movers = Pending.Values.Where(Chosen).ToList
            For Each One In Movers
                Pending.Remove(One.Folder)
            Next
        End SyncLock
        For Each One In Movers
            Try
                Dim NewFolder = If(OldRoot Is Nothing, One.Folder, FileChanges.Rebased(One.Folder, OldRoot, NewRoot))
                ' Only folders marked Restart that exist at the new place are started; the rest
                ' are dropped from Pending anyway.
                If One.Restart AndAlso IO.Directory.Exists(NewFolder) Then Await StartAsync(NewFolder, False).ConfigureAwait(False)
            Catch
            End Try
        Next
    End Function

    Private Shared Async Function FollowAsync(OldPath As String, NewPath As String) As Task
        Try
            Dim Moved As Boolean
            For Each Known In KnownFolders()
                If FileChanges.Within(Known, OldPath) Then
                    Dim KnownNew = Normal(FileChanges.Rebased(Known, OldPath, NewPath))
                    ' Paths are compared normalized and case-insensitively, and KnownGate
                    ' serializes the read-modify-write of the stored list.
                    SyncLock KnownGate
                        Dim Before = ReadKnown()
                        For I = 0 To Before.Count - 1
                            If String.Equals(Normal(Before(I)), Normal(Known), StringComparison.OrdinalIgnoreCase) Then Before(I) = KnownNew
                        Next
                        WriteKnown(Before)
                    End SyncLock

                    TorrentFolder.Forget(Known)
                    TorrentFolder.Forget(KnownNew)
                    Rekey(Known, KnownNew)
                    DocumentFaces.Refreshed(KnownNew)
                    Moved = True
                End If
            Next
            If Not Moved Then
                Dim OldHolder = TorrentFolder.HolderOf(OldPath)
                ' When no known folder lay under the old path, the rename goes to the folder's
                ' holder, if one exists.
                If OldHolder <> "" Then Renamed(OldHolder, OldPath, NewPath)
            End If
            Await StartParkedAsync(Function(Pause) FileChanges.Within(Pause.Folder, OldPath), OldPath, NewPath).ConfigureAwait(False)
        Catch
        End Try
    End Function

    Public Shared Async Function ResumeKnownAsync() As Task(Of Integer)
        Dim Resumed As Integer
        ' A hold reason stops startup and returns 0 without touching any folder.
        If HeldWhy() <> "" Then HoldAtStart() : Return 0
        Try
            For Each Path In KnownFolders()
                Try
                    If Not IO.Directory.Exists(Path) Then
                        ' A missing folder is forgotten only when its drive root exists, so
                        ' folders on an absent drive stay listed.
                        If IO.Directory.Exists(IO.Path.GetPathRoot(Path)) Then Forget(Path)
                        Continue For
                    End If
                    If Not TorrentFolder.IsDownloadFolder(Path) Then
                        Forget(Path)
                        Continue For
                    End If
                    Dim Was = TorrentFolder.Read(Path)
                    If Was.Paused Then Continue For
                    ' Example: a complete folder with KeepSharing on, sharing not done and a mode
                    ' other than Never is resumed; any other complete folder is skipped.
                    If Was.Complete AndAlso (Not Limits.KeepSharing OrElse Was.SharingDone OrElse Limits.Mode = DownloadSettings.ShareModes.Never) Then Continue For
                    If Not Was.Complete AndAlso Not Limits.ResumeUnfinished Then Continue For
                    Dim Outcome = Await StartAsync(Path, False).ConfigureAwait(False)
                    ' Only starts that return no reason are counted; exceptions are not.
                    If Outcome = "" Then Resumed += 1
                Catch
                End Try
            Next
        Catch
        End Try
        Return Resumed
    End Function

#End Region

End Class
