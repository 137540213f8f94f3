' Gathers swarm statistics for torrent entries, and handles their shutdown and saved state.
' SampleSwarmAsync reads the manager's bitfield and connected peers. It counts how many peers
' could supply pieces of each unfinished, unskipped file, and stores the result in the entry's
' Swarm field. EndSharing and SaveResumeAsync both write the sent-byte total into the folder's
' stored facts, and SaveResumeAsync also writes fast-resume data. All four methods swallow
' exceptions, so a failure leaves earlier state in place.
Imports System.IO.Compression
Imports System.Threading
Imports MonoTorrent
Imports MonoTorrent.Client

Partial Public NotInheritable Class Torrenting


    Private Shared Async Function SampleSwarmAsync(One As Entry) As Task
        ' Sampling works as a per-entry flag: an overlapping call returns at once, and the Finally
        ' block clears the flag.
        If System.Threading.Interlocked.Exchange(One.Sampling, 1) = 1 Then Exit Function
        Try
            Dim Facts As New SwarmFacts
            Dim Peers = Await One.Manager.GetPeersAsync().ConfigureAwait(False)
            Dim Skip As HashSet(Of Integer) = One.Skipped
            Dim Bits As ReadOnlyBitField = One.Manager.Bitfield
            Dim Files = One.Manager.Files
            Dim Unstarted As New List(Of Integer())
            For Index As Integer = 0 To Files.Count - 1
                Dim Found As New List(Of Integer)
                If Skip.Contains(Index) = False AndAlso Files(Index).BitField.AllTrue = False Then
                    Dim First As Integer = Files(Index).StartPieceIndex
                    ' The stride caps checks at about 2000 per file: a file spanning 10000 pieces
                    ' gives step 5, testing First, First+5 and so on, while small files use step
                    ' 1.
                    Dim [Step] As Integer = Math.Max(1, (Files(Index).EndPieceIndex - First + 1) \ 2000)
                    For Piece As Integer = First To Files(Index).EndPieceIndex Step [Step]
                        If Piece < Bits.Length AndAlso Bits(Piece) = False Then Found.Add(Piece)
                    Next
                End If
                ' An empty array is still added for skipped or complete files, so Unstarted
                ' indexes line up with Files and FileHas.
                Unstarted.Add(Found.ToArray)
            Next
            Dim FileHas(Files.Count - 1) As Integer
            ' At most 300 peers are examined in one sample.
            For Each Peer As PeerId In Peers.Take(300)
                If Peer.IsConnected = False Then Continue For
                Facts.Connected += 1
                Dim peerBits = Peer.BitField
                Dim IsSeed As Boolean = Peer.IsSeeder OrElse (peerBits IsNot Nothing AndAlso peerBits.Length > 0 AndAlso peerBits.AllTrue)
                If IsSeed = True Then Facts.Seeds += 1
                If Peer.Monitor.DownloadRate >= 1 Then Facts.Sending += 1
                Dim Covers As Boolean = False
                For Index As Integer = 0 To Unstarted.Count - 1
                    If Unstarted(Index).Length = 0 Then Continue For
                    ' A seed, whether flagged or holding a full bitfield, counts as having every
                    ' file with missing sampled pieces.
                    Dim Has As Boolean = IsSeed
                    If Has = False AndAlso peerBits IsNot Nothing Then
                        For Each Piece As Integer In Unstarted(Index)
                            If Piece < peerBits.Length AndAlso peerBits(Piece) = True Then Has = True : Exit For
                        Next
                    End If
                    If Has = True Then FileHas(Index) += 1 : Covers = True
                Next
                If Covers = True Then Facts.WithWanted += 1
            Next
            Facts.FilePeers = FileHas
            ' A failure here leaves Known at its default without discarding the other counts.
            Try : Facts.Known = One.Manager.Peers.Available : Catch Ex As Exception : End Try
            Facts.At = Date.UtcNow
            ' Swarm is replaced as a whole only after every count is filled in.
            One.Swarm = Facts
        Catch Ex As Exception
        Finally
            System.Threading.Interlocked.Exchange(One.Sampling, 0)
        End Try
    End Function

    Private Shared Async Function EndSharing(One As Entry) As Task
        Try
            ' Reached is false only when the share mode is Never, and it then suppresses the
            ' finished message.
            One.Reached = Limits.Mode <> DownloadSettings.ShareModes.Never
            Torrenting.Account(One)
            Dim Facts = TorrentFolder.Read(One.Folder)
            Facts.SharingDone = One.Reached
            Facts.SentBytes = One.Sent
            ' SentSaved records what is on disk, so SaveResumeAsync can skip rewriting an
            ' unchanged total.
            If TorrentFolder.Write(One.Folder, Facts) = True Then One.SentSaved = One.Sent
            Await Torrenting.SaveResumeAsync(One).ConfigureAwait(False)
            Await One.Manager.StopAsync(StopLimit).ConfigureAwait(False)
            DocumentFaces.Refreshed(One.Folder)
            If One.Reached = True Then Torrenting.Say.Invoke("Finished sharing " & IO.Path.GetFileName(One.Folder) & ".", True)
        Catch Ex As Exception
        End Try
    End Function

    Private Shared Async Function Dropped(One As Entry) As Task
        Try
            SyncLock Torrenting.Lock
                ' The entry is removed under the lock first, so other code stops finding it while
                ' it is being detached.
                Entries.Remove(One.Folder)
            End SyncLock
            Await DetachAsync(One, StopLimit).ConfigureAwait(False)
            ' If the folder's drive root no longer exists, the record is kept rather than
            ' forgotten.
            If IO.Directory.Exists(IO.Path.GetPathRoot(One.Folder)) = True Then Torrenting.Forget(One.Folder)
            RaiseListChanged()
        Catch Ex As Exception
        End Try
    End Function

    Private Shared Async Function SaveResumeAsync(One As Entry) As Task
        Try
            If IO.Directory.Exists(One.Folder) = False Then Exit Function
            Dim [Resume] = Await One.Manager.SaveFastResumeAsync().ConfigureAwait(False)
            Dim Path As String = TorrentFolder.ResumeFileOf(One.Folder)
            Dim Temp As String = Path & ".tmp"
            ' Writing to a .tmp file and then moving it over the real path avoids leaving a
            ' half-written resume file if the write fails.
            IO.File.WriteAllBytes(Temp, [Resume].Encode())
            FenreVel.Net48.MoveFile(Temp, Path, True)
            IO.File.SetAttributes(Path, IO.File.GetAttributes(Path) Or IO.FileAttributes.Hidden)
            Account(One)
            If One.Sent <> One.SentSaved Then
                Dim Facts = TorrentFolder.Read(One.Folder)
                Facts.SentBytes = One.Sent
                If TorrentFolder.Write(One.Folder, Facts) = True Then One.SentSaved = One.Sent
            End If
        Catch Ex As Exception
        End Try
    End Function

End Class
