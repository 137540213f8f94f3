Imports System.IO
Imports System.Runtime.InteropServices
Imports FenreVel
Imports MonoTorrent
Imports MonoTorrent.BEncoding
Imports MonoTorrent.Client

Partial Public NotInheritable Class Torrenting
    'Torrents parked while a deletion in the
    'file system runs; a parked row shows in
    'the list but cannot be touched
    'A folder was left waiting since the
    'start-up check
    'The watcher, live while something is
    'waiting, so a change does not wait for a
    'beat. Touched always under Lock
    'Each recipe file, already read, kept
    'until the file changes, so the numbers the
    'list shows each second do not touch the disk
    'The speed graph of every folder, and the
    'total of all of them

    Public Shared Sub GuardConnection()
        'The network is listened to only when a
        'connection is required
        If Limits.RequiredConnection <> "" Then ListenForNetwork()
        'And the connection is checked at once,
        'so the window is not held up
        Task.Run(AddressOf CheckConnectionAsync)
    End Sub

    Private Shared Sub ListenForNetwork()
        'Only once
        If Threading.Interlocked.Exchange(Listening, 1) <> 1 Then
            Try
                AddHandler NetworkGuard.Changed, AddressOf NetworkChanged
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Shared Sub NetworkChanged()
        ' This also checks when no connection is required any more, as long as torrents are still
        ' cut. That way a requirement that was cleared releases them.
        If Limits.RequiredConnection <> "" OrElse Cut Then
            Task.Run(AddressOf CheckConnectionAsync)
        End If
    End Sub

    Private Shared Sub WatchBeat(State As Object)
        CheckConnectionAsync()
    End Sub

    Private Shared Function FetchStopToken() As Threading.CancellationToken
        SyncLock Lock
            Return FetchStop.Token
        End SyncLock
    End Function

    ''' <summary>
    ''' Holds the torrents at start until the
    ''' required connection is up.
    ''' </summary>
    Private Shared Sub HoldAtStart()

        Dim Paused As Boolean
        ListenForNetwork()
        SyncLock Lock
            If Not Cut Then
                Cut = True
                CutFor = Limits.RequiredConnection
                ' The notice is only raised by the call that sets the cut, and only when there are
                ' folders to hold. Later calls stay quiet.
                Paused = KnownFolders().Count > 0
            End If
            ' This is set on every call, even when the cut was already in place.
            PendingStartUp = True
        End SyncLock
        'The watcher is live now, so a change
        'is followed while the torrents wait
        StartWatching()
        ' The message is sent outside the lock, with the requirement read while cut.
        If Paused Then Say.Invoke("Torrents held: " & NetworkGuard.NotConnected(CutFor) & ".", True)
    End Sub

    Private Shared Sub StartWatching()
        SyncLock Lock
            'Only the first start watches
            If Watcher Is Nothing Then Watcher = New Threading.Timer(AddressOf WatchBeat, Nothing, Math.Max(100, TickEvery), Math.Max(100, TickEvery))
        End SyncLock
    End Sub

    Private Shared Sub StopWatching()
        SyncLock Lock
            If Watcher IsNot Nothing Then
                Watcher.Dispose()
                ' The field is cleared so that the next StartWatching makes a new timer instead of
                ' keeping a disposed one.
                Watcher = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The torrent of the file given, kept as long
    ''' as the file does not change.
    ''' </summary>
    ''' <param name="FullPath">The file to have a look at.</param>
    ''' <returns>Nothing if the file is not one; else
    ''' the torrent, read out of the file.</returns>
    Public Shared Function Recipe(FullPath As String) As Torrent
        Try
            Dim Touched = New FileInfo(FullPath)
            If Not Touched.Exists Then Return Nothing
            'The write time and the length together
            'mark a change of the file
            Dim Side As Long = Touched.LastWriteTimeUtc.Ticks Xor Touched.Length
            SyncLock Recipes
                Dim Kept As KeyValuePair(Of Long, Torrent) = Nothing
                If Recipes.TryGetValue(FullPath, Kept) AndAlso Kept.Key = Side Then Return Kept.Value
            End SyncLock
            Dim Loaded As Torrent = Nothing
            ' A file that does not load is not kept, so it is read again on every call.
            If Not Torrent.TryLoad(FullPath, Loaded) Then Return Nothing
            SyncLock Recipes
                ' Past 256 files the whole cache is dropped, not one entry. The next reads of each
                ' file go to the disk again.
                If Recipes.Count > 256 Then Recipes.Clear()
                Recipes(FullPath) = New KeyValuePair(Of Long, Torrent)(Side, Loaded)
            End SyncLock
            Return Loaded
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The torrent out of the bytes given; a bare
    ''' info dictionary is wrapped first.
    ''' </summary>
    ''' <param name="Bytes">The bytes to have a look at.</param>
    ''' <returns>The torrent, when it can be read; else
    ''' nothing.</returns>
    Public Shared Function RecipeFrom(Bytes As Byte()) As Torrent
        Try
            Dim Dict = TryCast(BEncodedValue.Decode(Bytes), BEncodedDictionary)
            If Dict Is Nothing Then Return Nothing
            'A bare info dictionary is wrapped under "info"
            If Not Dict.ContainsKey(CType("info", BEncodedString)) Then
                Dim Holder = New BEncodedDictionary
                Holder.Add(CType("info", BEncodedString), Dict)
                Dict = Holder
            End If
            Return Torrent.Load(Dict)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The bytes of the torrent to write to a file;
    ''' a bare info dictionary is wrapped first.
    ''' </summary>
    ''' <param name="Wanted">The torrent.</param>
    ''' <param name="Original">The bytes given.</param>
    ''' <returns>The bytes to write; the bytes given
    ''' when they cannot be read.</returns>
    Public Shared Function FileBytes(Wanted As Torrent,
                                  Original As Byte()) As Byte()
        Try
            Dim Dict = TryCast(BEncodedValue.Decode(Original),
                       BEncodedDictionary)
            If Dict IsNot Nothing AndAlso
           Not Dict.ContainsKey(CType("info", BEncodedString)) Then
                Dim Holder = New BEncodedDictionary
                Holder.Add(CType("info", BEncodedString), Dict)
                Dict = Holder
            End If
            ' Bytes that are not a dictionary go back as given.
            Return If(Dict Is Nothing, Original,
               CType(Dict, BEncodedValue).Encode())
        Catch ex As Exception
            Return Original
        End Try
    End Function

    ''' <summary>
    ''' What is known of a torrent that is not
    ''' running, file by file.
    ''' </summary>
    ''' <param name="Wanted">The torrent.</param>
    ''' <param name="Where">Where the files are for it, or
    ''' empty.</param>
    ''' <param name="Skips">The skipped files, or
    ''' nothing to read them from the folder.</param>
    ''' <returns>What is now to be known.</returns>
    Public Shared Function Preview(Wanted As Torrent, Where As String,
                                Optional Skips As ISet(Of Integer) = Nothing) As Summary
        Dim Seen As New Summary With {.Name = Wanted.Name, .Phase = Phases.Preview}
        ' With no folder there are no names to read and nothing is skipped. Skips, when given, win
        ' over the folder.
        Dim Legacy As Dictionary(Of Integer, String) = If(Where = "", Nothing, TorrentFolder.ReadNames(Where))
        Dim Skipped As ISet(Of Integer) = If(Skips, If(Where = "", New HashSet(Of Integer), TorrentFolder.ReadSkipped(Where)))
        Dim Position = 0
        For Each TorrentFile In Wanted.Files
            ' Names and skips are matched by position, so the order of Wanted.Files must stay the
            ' same.
            Dim LegacyName = NameFor(TorrentFile.Path, Position, Legacy)
            Dim IsSkipped = Skipped.Contains(Position)
            Seen.Rows.Add(New RowInfo With {
                .Name = LegacyName,
                .Length = TorrentFile.Length,
                .Done = 0,
                .Skipped = IsSkipped,
                .State = If(IsSkipped, UncheckedState, "Not downloaded"),
                .FullPath = If(Where = "", TorrentFile.Path, Path.Combine(Where, LegacyName))})
            Position += 1
        Next
        Return Seen
    End Function

    ''' <summary>
    ''' What is known of the torrent in the folder
    ''' given, live or read from the disk.
    ''' </summary>
    ''' <param name="Folder">The folder.</param>
    ''' <returns>What is now to be known of the torrent; else
    ''' nothing, when the folder holds none.</returns>
    Public Shared Function Describe(Folder As String) As Summary
        Try
            Dim Look As String = Normal(Folder)
            Dim Wanted As Entry = Nothing
            SyncLock Lock
                Entries.TryGetValue(Look, Wanted)
            End SyncLock
            ' A torrent that is running wins over what is written on the disk.
            If Wanted IsNot Nothing Then Return Live(Wanted)
            Dim Facts = TorrentFolder.Read(Look)
            Dim RecipeFile = TorrentFolder.RecipeOf(Look)
            Dim Torrent = If(RecipeFile = "", Nothing, Recipe(RecipeFile))
            If Torrent Is Nothing Then Return Nothing
            Dim Seen = Preview(Torrent, Look, Nothing)
            Seen.Folder = Look
            Seen.FilesAtOnce = Facts.FilesAtOnce
            ' A complete folder does not read its resume data.
            Dim Held = If(Facts.Complete, Nothing, HeldFromResume(Torrent, Look))
            ' A paused or complete folder waits for nothing.
            Dim WaitingFor As String = If(Facts.Paused OrElse Facts.Complete, "", WaitingNow(Look))
            Dim NotConnectedState As String = If(WaitingFor <> "", "Waiting for " & WaitingFor, "Not downloading")
            For RowNumber = 0 To Seen.Rows.Count - 1
                Dim RowWanted = Seen.Rows(RowNumber)
                'The done files are judged straight on the disk
                If (Facts.Complete AndAlso Not RowWanted.Skipped) OrElse
                    (File.Exists(RowWanted.FullPath) AndAlso
                     New FileInfo(RowWanted.FullPath).Length = RowWanted.Length) Then
                    RowWanted.Done = RowWanted.Length
                    RowWanted.State = If(RowWanted.Skipped, UncheckedState, "Done")
                ElseIf Held IsNot Nothing AndAlso RowNumber < Held.Length Then
                    ' Resume bytes are capped at the row length, so a row never shows more done
                    ' than it holds.
                    RowWanted.Done = Math.Min(RowWanted.Length, Held(RowNumber))
                    RowWanted.State = If(RowWanted.Skipped, UncheckedState,
                        If(Facts.Paused, "Paused", NotConnectedState))
                Else
                    RowWanted.State = If(RowWanted.Skipped, UncheckedState, If(Facts.Paused, "Paused", NotConnectedState))
                End If
            Next
            Dim WantedRows = Seen.Rows.Where(Function(R) Not R.Skipped).ToList()
            ' The count check is needed because All is True on an empty list. A torrent with every
            ' file skipped must not read as complete.
            Seen.Phase = If(Facts.Complete OrElse (WantedRows.Count > 0 AndAlso WantedRows.All(Function(R) R.Complete)),
                   If(Facts.SharingDone, Phases.SharingEnded, Phases.Complete),
                   If(Facts.Paused, Phases.Paused,
                   If(WaitingFor = "", Phases.Checking, Phases.WaitingForConnection)))
            Seen.WaitingFor = WaitingFor
            Return Seen
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' How much of each file the resume data of
    ''' the folder holds.
    ''' </summary>
    ''' <param name="Listed">The torrent.</param>
    ''' <param name="Folder">The folder.</param>
    ''' <returns>The bytes held of each file, in order,
    ''' or nothing when the resume data cannot be read.</returns>
    Private Shared Function HeldFromResume(Listed As Torrent,
                                        Folder As String) As Long()
        Try
            Dim ResumePath = TorrentFolder.ResumeFileOf(Folder)
            Dim Saved As FastResume = Nothing
            If Not File.Exists(ResumePath) OrElse
           Not FastResume.TryLoad(ResumePath, Saved) Then Return Nothing
            ' A bitfield of another length belongs to another torrent or to stale data, so nothing
            ' is taken from it.
            If Saved.Bitfield.Length <> Listed.PieceCount Then Return Nothing
            'The share of each file stands in its pieces
            Dim These As New List(Of Long)
            For Each TorrentFile In Listed.Files
                Dim Whole As Long = 0
                ' A piece at the edge of two files counts in full for each of them, and the total
                ' is then capped at the file length. With pieces of 16384 bytes, a file of 20000
                ' bytes across two held pieces gives 32768, capped to 20000. So this is an
                ' estimate and can run high.
                For Piece = TorrentFile.StartPieceIndex To _
                    Math.Min(TorrentFile.EndPieceIndex, Saved.Bitfield.Length - 1)
                    If Saved.Bitfield(Piece) Then Whole += Listed.PieceLength
                Next
                These.Add(Math.Min(Whole, TorrentFile.Length))
            Next
            Return These.ToArray()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function Live(One As Entry) As Summary

        Dim Seen As New Summary With {.Name = One.Torrent.Name, .Folder = One.Folder,
            .FilesAtOnce = One.FilesAtOnce}
        Dim State = One.Manager.State
        Seen.Phase = PhaseOf(One, State)

        ' Only a downloading torrent shows row rates, swarm numbers and times left.
        Dim Moving = Seen.Phase = Phases.Downloading
        If State = TorrentState.Error Then
            Seen.Problem = If(One.Manager.[Error] Is Nothing, "",
                If(One.Manager.[Error].Exception Is Nothing, One.Manager.[Error].Reason.ToString(),
                    One.Manager.[Error].Exception.Message))
        End If
        Seen.DownBytesPerSecond = One.Manager.Monitor.DownloadRate
        Seen.UpBytesPerSecond = One.Manager.Monitor.UploadRate
        Dim Swarm = One.Swarm
        If Swarm IsNot Nothing Then
            ' Swarm numbers are only marked known while downloading, so SwarmNotice stays empty in
            ' every other phase.
            If Moving Then
                Seen.SwarmKnown = True
                Seen.PeersConnected = Swarm.Connected
                Seen.PeerSeeds = Swarm.Seeds
                Seen.PeersSending = Swarm.Sending
                Seen.PeersWithWanted = Swarm.WithWanted
                Seen.PeersKnown = Swarm.Known
            End If
        End If
        Seen.QuietSeconds =
            Math.Max(0R, (DateTime.UtcNow - One.LastGrowth).TotalSeconds)
        Dim Skipped = One.Skipped
        Dim ManagerFiles = One.Manager.Files
        Dim WholeTorrentLeft As Long
        Dim Number = 0
        For Each Track In One.Files
            Dim Left = Track.Length - Track.Done
            Dim IsSkipped = Skipped.Contains(Number)
            Dim RowWanted As New RowInfo With {.Name = Track.Name, .Length = Track.Length,
            .Done = Track.Done, .FullPath = Track.FullPath, .Skipped = IsSkipped, .BytesPerSecond = If(Moving AndAlso Left > 0 AndAlso Not IsSkipped, Track.Rate.BytesPerSecond, 0R)}
            If IsSkipped Then
                RowWanted.State = UncheckedState
            ElseIf Track.Length = 0 OrElse Left <= 0 Then
                RowWanted.State = "Done"
            Else
                Dim Waiting = Seen.Phase = Phases.Downloading AndAlso
                    Number < ManagerFiles.Count AndAlso ManagerFiles(Number).Priority = Priority.DoNotDownload
                Dim OnHold = Swarm IsNot Nothing AndAlso Number < Swarm.FilePeers.Length AndAlso Swarm.FilePeers(Number) = 0
                RowWanted.State = StateWord(Seen.Phase, Track.Rate.Moving, Waiting, OnHold)
                ' A paused or queued file gets no time left.
                If Moving AndAlso Not One.Soft AndAlso Not Waiting Then RowWanted.Eta = Track.Rate.Eta(Left)
                ' Only rows that are wanted and unfinished add to the total left.
                WholeTorrentLeft += Left
            End If
            Seen.Rows.Add(RowWanted)
            Number += 1
        Next
        If Moving AndAlso Not One.Soft Then Seen.Eta = One.Whole.Eta(WholeTorrentLeft)
        Seen.Notice = SwarmNotice(Seen)
        Return Seen
    End Function

    ''' <summary>
    ''' The state word of one file of a live torrent.
    ''' </summary>
    ''' <param name="Phase">The phase of the torrent.</param>
    ''' <param name="Moving">Whether the file is coming in.</param>
    ''' <param name="Queued">Whether the file waits its turn.</param>
    ''' <param name="NoPeerHas">Whether no peer has the file.</param>
    ''' <returns>The state in words.</returns>
    Private Shared Function StateWord(Phase As Phases, Moving As Boolean,
                                   Queued As Boolean, NoPeerHas As Boolean) As String
        Select Case Phase
            Case Phases.Checking : Return "Checking"
            Case Phases.Paused : Return "Paused"
            Case Phases.Failed : Return "Stopped"
            Case Phases.Downloading
                If Queued Then
                    Return "Queued"
                ElseIf Moving Then
                    Return "Downloading"
                Else
                    Return If(NoPeerHas, "Waiting for peers", "Waiting")
                End If
            Case Else : Return "Waiting"
        End Select
    End Function

    ''' <summary>
    ''' A note on the swarm when a downloading
    ''' torrent has been quiet for a while.
    ''' </summary>
    ''' <param name="Seen">The torrent seen now.</param>
    ''' <returns>The note, or empty.</returns>
    Public Shared Function SwarmNotice(Seen As Summary) As String
        If Seen Is Nothing OrElse Seen.Phase <> Phases.Downloading OrElse
            Not Seen.SwarmKnown OrElse Not Seen.WantedLeft Then Return ""
        ' There is no note before the quiet time is up, nor while any byte per second comes in.
        If Seen.QuietSeconds < QuietNoticeSeconds OrElse Seen.DownBytesPerSecond >= 1 Then Return ""
        Dim Connected = Seen.PeersConnected
        If Connected <= 0 Then
            If Seen.PeersKnown > 0 Then
                Return "Found " & Seen.PeersKnown.ToString() & If(Seen.PeersKnown = 1, " peer", " peers") &
                    ", but could not connect to " & If(Seen.PeersKnown = 1, "it", "any of them") & " yet."
            End If
            Return "No peers have been found yet."
        End If
        Dim PeerCount = Connected.ToString() & If(Connected = 1, " peer", " peers")
        If Seen.PeersWithWanted <= 0 Then
            Return "Connected to " & PeerCount & "; " &
                If(Connected = 1, "it does not have", "none of them has") & " the rest of this torrent."
        End If
        ' Example: 3 connected and 2 with the rest gives "Connected to 3 peers, 2 have what is
        ' left, but none is sending yet."
        Dim Having = If(Seen.PeersWithWanted >= Connected, If(Connected = 1, "it has", "all have"),
            Seen.PeersWithWanted.ToString() & " " & If(Seen.PeersWithWanted = 1, "has", "have"))
        Return "Connected to " & PeerCount & ", " & Having & " what is left, but none is sending yet."
    End Function

    ''' <summary>
    ''' The phase of one live torrent.
    ''' </summary>
    ''' <param name="One">The torrent wanted.</param>
    ''' <param name="State">The state of its manager.</param>
    ''' <returns>The phase of the torrent.</returns>
    Private Shared Function PhaseOf(One As Entry,
                                 State As TorrentState) As Phases
        'Complete
        If One.Manager.Complete OrElse WantedWhole(One) Then Return If(One.Reached, Phases.SharingEnded,
            If(State = TorrentState.Seeding, Phases.Sharing, Phases.Complete))
        'Paused by the user
        If One.Soft AndAlso Not State = TorrentState.[Error] Then _
        Return Phases.Paused
        Select Case State
            Case TorrentState.Starting, TorrentState.Hashing, TorrentState.HashingPaused
                Return Phases.Checking
            Case TorrentState.Downloading, TorrentState.Metadata, TorrentState.FetchingHashes
                Return Phases.Downloading
            Case TorrentState.Seeding
                ' Seeding here means the manager seeds while the wanted files are not yet whole,
                ' since a complete torrent has already returned above. So it counts as
                ' downloading.
                Return Phases.Downloading
            Case TorrentState.Paused
                Return Phases.Paused
            Case TorrentState.Error
                Return Phases.Failed
        End Select
        ' States not listed count as paused when stopped, else as checking.
        Return If(One.Stopped, Phases.Paused, Phases.Checking)
    End Function

    ''' <summary>
    ''' The speed series kept for the folder
    ''' asked, or the total of all folders.
    ''' </summary>
    ''' <param name="Folder">The folder asked
    ''' for, or empty for the total.</param>
    ''' <returns>The speed series, live and kept.</returns>
    Public Shared Function Speeds(Optional Folder As String = "") As SpeedSeries
        If String.IsNullOrWhiteSpace(Folder) Then Return TotalSeries
        Dim Look As String = Normal(Folder)
        SyncLock SeriesBook
            Dim Has As SpeedSeries = Nothing
            If SeriesBook.TryGetValue(Look, Has) Then Return Has
            ' The same cap of 256 applies. A folder asked for again after a clear gets a new,
            ' empty series.
            If SeriesBook.Count > 256 Then SeriesBook.Clear()
            Dim Gets As New SpeedSeries
            SeriesBook(Look) = Gets
            Return Gets
        End SyncLock
    End Function

    ''' <summary>
    ''' Every torrent the program knows of, as it
    ''' sees each of them now.
    ''' </summary>
    ''' <returns>What the torrents are now known as.</returns>
    Public Shared Function Everything() As List(Of Summary)
        Dim All As New List(Of Summary)
        For Each Folder In KnownFolders()
            Try
                ' A folder that is gone or is no download folder is skipped, and a failure in one
                ' folder skips only that folder.
                If Not Directory.Exists(Folder) OrElse Not TorrentFolder.IsDownloadFolder(Folder) Then Continue For
                Dim Seen = Describe(Folder)
                If Seen IsNot Nothing Then All.Add(Seen)
            Catch ex As Exception
            End Try
        Next
        Return All
    End Function

    ''' <summary>
    ''' The list line of a whole torrent folder.
    ''' </summary>
    ''' <param name="Seen">The torrent seen now.</param>
    ''' <returns>The row of the folder.</returns>
    Public Shared Function RowOf(Seen As Summary) As RowInfo
        Return New RowInfo With {
            .Name = Path.GetFileName(Seen.Folder),
            .Length = Seen.TotalLength,
            .Done = Seen.TotalDone,
            .State = PhaseWord(Seen),
            .BytesPerSecond = Seen.DownBytesPerSecond,
            .Eta = Seen.Eta,
            .FilesText = Seen.FilesDone & " of " & Seen.FilesWanted,
            .IsFolder = True,
            .FullPath = Seen.Folder}
    End Function

    ''' <summary>
    ''' The phase of a torrent in words.
    ''' </summary>
    ''' <param name="Seen">The torrent seen now.</param>
    ''' <returns>The phase in words.</returns>
    Public Shared Function PhaseWord(Seen As Summary) As String
        Select Case Seen.Phase
            Case Phases.Checking : Return "Checking"
            Case Phases.Downloading
                Return If(Seen.DownBytesPerSecond >= 1, "Downloading", "Waiting")
            Case Phases.Paused : Return "Paused"
            Case Phases.Sharing : Return "Sharing"
            Case Phases.Complete : Return "Done"
            Case Phases.SharingEnded : Return "Shared"
            Case Phases.Failed : Return "Stopped"
            Case Phases.WaitingForConnection : Return "Waiting for " & Seen.WaitingFor
            Case Else : Return "Not downloading"
        End Select
    End Function

    ''' <summary>
    ''' Whether any of the paths given belongs to
    ''' a torrent or a command still at work.
    ''' </summary>
    ''' <param name="Paths">The paths to look at.</param>
    ''' <returns>True if any of them is held; else False.</returns>
    Public Shared Function HoldsAny(Paths As IEnumerable(Of String)) As Boolean
        ' When shell work is not let through, nothing is reported as held.
        If Not LetsGoForShellWork Then Return False
        Try
            For Each One In Paths
                If String.IsNullOrWhiteSpace(One) Then Continue For
                SyncLock Lock
                    If Entries.Values.Any(Function(E)
                                              If E.Landed IsNot Nothing AndAlso E.Landed.ContainsKey(One) Then Return True
                                              Dim Folder = E.Folder
                                              ' A path also counts when the folder, joined with
                                              ' FileName of the path, gives the path back, case
                                              ' ignored. With an empty folder only FileName is
                                              ' compared.
                                              Return E.ShellWorkPath = One OrElse
                               (If(Folder = "", "", Folder & IO.Path.DirectorySeparatorChar) &
                                FileName(One)).Equals(One, StringComparison.OrdinalIgnoreCase)
                                          End Function) Then Return True
                End SyncLock
                SyncLock Commands
                    If Commands.Keys.Any(Function(Key)
                                             Dim Held = CommandKey.HeldFolder(Key)
                                             Return Held IsNot Nothing AndAlso (Held = One OrElse
                          FileName(One).Equals(Held, StringComparison.OrdinalIgnoreCase))
                                         End Function) Then Return True
                End SyncLock
            Next
        Catch Ex As Exception

        End Try
        ' A failure part way also ends here, as False.
        Return False
    End Function

    ''' <summary>
    ''' The last part of a path, a folder's name included.
    ''' </summary>
    Private Shared Function FileName(FullPath As String) As String
        Return IO.Path.GetFileName(If(FullPath, "").TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' A command's key is the folder it holds, or "*" for every folder at once.
    ''' </summary>
    Private NotInheritable Class CommandKey
        ''' <summary>
        ''' The folder the command holds; Nothing for the command on every folder.
        ''' </summary>
        Public Shared Function HeldFolder(Key As String) As String
            Return If(Key = EveryDownload, Nothing, Key)
        End Function
    End Class

    ''' <summary>
    ''' Ends the hold taken for a shell operation
    ''' once the operation is done.
    ''' </summary>
    ''' <param name="Hold">The hold taken.</param>
    ''' <param name="Paths">The paths worked on.</param>
    ''' <param name="Deleting">Whether the paths were deleted.</param>
    ''' <param name="Landed">Where moved paths landed, if known.</param>
    Public Shared Sub ShellWorkDone(Hold As ShellHold, Paths As IList(Of String),
                                 Deleting As Boolean, Landed As IReadOnlyDictionary(Of String, String))

        Try
            If Hold IsNot Nothing Then
                For Each Folder In Hold.Folders
                    If Deleting Then
                        Try
                            Dim Parked As Parked = Nothing
                            SyncLock Lock
                                Pending.TryGetValue(Folder, Parked)
                            End SyncLock
                            ' A folder that is gone has nothing left to pause, so its parking is
                            ' dropped.
                            If Not IO.Directory.Exists(Folder) Then
                                SyncLock Lock
                                    Pending.Remove(Folder)
                                End SyncLock
                                Continue For
                            End If
                            ' The folder itself was among the deleted paths but still stands. It
                            ' is unparked, and paused only when the parking asked for a restart.
                            If Paths.Any(Function(P) P.Equals(Folder, StringComparison.OrdinalIgnoreCase)) Then
                                SyncLock Lock
                                    Pending.Remove(Folder)
                                End SyncLock
                                If Parked IsNot Nothing AndAlso Parked.Restart Then PauseForDeletion(Folder)
                            Else
                                FenreVel.FileChanges.Kept(Folder)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next
                If Not Deleting Then
                    For Each Path In Paths
                        If String.IsNullOrWhiteSpace(Path) Then Continue For
                        ' Adding the separator keeps a folder from matching a sibling that starts
                        ' with the same name.
                        If Hold.Folders.Any(Function(T) Path.Equals(T, StringComparison.OrdinalIgnoreCase) OrElse
                            Path.StartsWith(T & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) Then
                            Dim Landing As String = Nothing
                            ' Moved paths are reported where they landed when that place exists.
                            ' Paths still in place are kept. A path found in neither place is not
                            ' reported.
                            If Landed IsNot Nothing AndAlso
                           Landed.TryGetValue(Path, Landing) AndAlso
                           (File.Exists(Landing) OrElse Directory.Exists(Landing)) Then
                                FileChanges.Relocated(Path, Landing)
                            ElseIf File.Exists(Path) OrElse Directory.Exists(Path) Then
                                FileChanges.Kept(Path)
                            End If
                        End If
                    Next
                End If
            End If
            If Deleting Then ForgetStale(Paths)
        Catch ex As Exception
        Finally
            ' This runs in Finally so that every command ends even when the work above fails. The
            ' keys are cleared so a second call ends none of them again.
            If Hold IsNot Nothing Then
                For Each Negative In Hold.Keys
                    EndCommand(Negative)
                Next
                Hold.Keys.Clear()
            End If
        End Try
        ' The list is refreshed even when no hold was given.
        RaiseListChanged()
    End Sub

    ''' <summary>
    ''' Pauses the torrent of a folder something
    ''' was deleted from, so it does not fetch it again.
    ''' </summary>
    ''' <param name="Folder">The folder of the torrent.</param>
    Private Shared Sub PauseForDeletion(Folder As String)
        Try
            Dim Facts = TorrentFolder.Read(Folder)
            ' A folder already complete or paused is left as it is, with no message.
            If Facts.Complete OrElse Facts.Paused Then Return
            Facts.Paused = True
            TorrentFolder.Write(Folder, Facts)
            DocumentFaces.Refreshed(Folder)
            Say.Invoke("Paused " & IO.Path.GetFileName(Folder) &
                ": something in it was deleted, and it would fetch it again. Choose Download to carry on.", True)
        Catch Ex As Exception

        End Try
    End Sub
End Class
