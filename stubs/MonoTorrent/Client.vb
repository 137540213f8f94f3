' Stand-in for MonoTorrent.Client, MonoTorrent.Connections, MonoTorrent.PortForwarding and
' MonoTorrent.Trackers (the MonoTorrent package is not served here). The engine is a plain one: it
' talks to no tracker, peer, DHT node or router, so nothing ever arrives. What is plain work is done
' for real: it keeps its torrents, checks the pieces already on the disk against the torrent's
' hashes, says which files are whole, moves files, keeps priorities and settings, writes and reads
' fast-resume data, and finds a magnet link's metadata in its cache when it was saved there.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports MonoTorrent.BEncoding
Imports MonoTorrent.Connections
Imports MonoTorrent.PortForwarding
Imports MonoTorrent.Trackers
Imports ReusableTasks

Namespace MonoTorrent.Connections

    Public Enum EncryptionType
        PlainText = 1
        RC4Header = 2
        RC4Full = 4
    End Enum

End Namespace

Namespace MonoTorrent.PortForwarding

    ''' <summary>One port asked of the router.</summary>
    Public NotInheritable Class Mapping
        Public ReadOnly Property PrivatePort As Integer

        Friend Sub New(PrivatePort As Integer)
            Me.PrivatePort = PrivatePort
        End Sub
    End Class

    ''' <summary>The ports asked of the router: made, failed, still asked. This engine finds no
    ''' router, so every list stays empty.</summary>
    Public NotInheritable Class Mappings
        Public ReadOnly Property Created As IList(Of Mapping) = New List(Of Mapping)().AsReadOnly()
        Public ReadOnly Property Failed As IList(Of Mapping) = New List(Of Mapping)().AsReadOnly()
        Public ReadOnly Property Pending As IList(Of Mapping) = New List(Of Mapping)().AsReadOnly()
    End Class

End Namespace

Namespace MonoTorrent.Trackers

    Public Interface ITracker
        ReadOnly Property Uri As Uri
        ''' <summary>How long the tracker wants between two announces.</summary>
        ReadOnly Property MinUpdateInterval As TimeSpan
    End Interface

    Friend NotInheritable Class Tracker
        Implements ITracker

        Public Sub New(Uri As Uri)
            Me.Uri = Uri
        End Sub

        Public ReadOnly Property Uri As Uri Implements ITracker.Uri
        ''' <summary>
        ''' Fixed at three minutes, since no announce ever gets an answer here that could set it.
        ''' </summary>
        Public ReadOnly Property MinUpdateInterval As TimeSpan = TimeSpan.FromMinutes(3) Implements ITracker.MinUpdateInterval
    End Class

    ''' <summary>Trackers tried one after the other.</summary>
    Public NotInheritable Class TrackerTier
        Public ReadOnly Property Trackers As IList(Of ITracker)

        Friend Sub New(Trackers As IEnumerable(Of ITracker))
            Me.Trackers = Trackers.ToList().AsReadOnly()
        End Sub
    End Class

    ''' <summary>The trackers of one torrent, tier by tier.</summary>
    Public NotInheritable Class TrackerManager

        Private ReadOnly Gate As New Object()
        Private Tiers_ As New List(Of TrackerTier)()

        Friend Sub New(Announces As IEnumerable(Of IEnumerable(Of String)), IsPrivate As Boolean)
            [Private] = IsPrivate
            For Each Tier As IEnumerable(Of String) In Announces
                Dim Made As New List(Of ITracker)()
                For Each Address As String In Tier
                    Dim Where As Uri = Nothing
                    If Uri.TryCreate(Address, UriKind.Absolute, Where) Then Made.Add(New Tracker(Where))
                Next
                If Made.Count > 0 Then Tiers_.Add(New TrackerTier(Made))
            Next
        End Sub

        ''' <summary>A private torrent keeps the trackers it came with.</summary>
        Public ReadOnly Property [Private] As Boolean

        Public ReadOnly Property Tiers As IList(Of TrackerTier)
            Get
                SyncLock Gate
                    Return Tiers_.AsReadOnly()
                End SyncLock
            End Get
        End Property

        Public Function AddTrackerAsync(TrackerUri As Uri) As ReusableTask
            If TrackerUri Is Nothing Then Throw New ArgumentNullException(NameOf(TrackerUri))
            If [Private] Then Throw New InvalidOperationException("Cannot add trackers to a private torrent.")
            SyncLock Gate
                Tiers_ = New List(Of TrackerTier)(Tiers_) From {New TrackerTier({New Tracker(TrackerUri)})}
            End SyncLock
            Return ReusableTask.CompletedTask
        End Function

        Public Function RemoveTrackerAsync(Gone As ITracker) As ReusableTask(Of Boolean)
            If [Private] Then Throw New InvalidOperationException("Cannot remove trackers from a private torrent.")
            Dim Found As Boolean = False
            SyncLock Gate
                Dim Kept As New List(Of TrackerTier)()
                For Each Tier As TrackerTier In Tiers_
                    If Tier.Trackers.Contains(Gone) Then
                        Found = True
                        ' A tier left empty goes with its last tracker.
                        If Tier.Trackers.Count > 1 Then Kept.Add(New TrackerTier(Tier.Trackers.Where(Function(T) T IsNot Gone)))
                    Else
                        Kept.Add(Tier)
                    End If
                Next
                Tiers_ = Kept
            End SyncLock
            Return New ReusableTask(Of Boolean)(Task.FromResult(Found))
        End Function

        ''' <summary>This engine reaches no tracker, so an announce finds nobody and ends at once.</summary>
        Public Function AnnounceAsync(Token As CancellationToken) As ReusableTask
            Token.ThrowIfCancellationRequested()
            Return ReusableTask.CompletedTask
        End Function

    End Class

End Namespace

Namespace MonoTorrent.Client

    ''' <summary>
    ''' MonoTorrent's TorrentState also has Stopping, which is missing here: StopAsync goes straight
    ''' to Stopped.
    ''' </summary>
    Public Enum TorrentState
        Stopped
        Paused
        Starting
        Downloading
        Seeding
        Hashing
        HashingPaused
        [Error]
        Metadata
        FetchingHashes
    End Enum

    ''' <summary>
    ''' MonoTorrent's RemoveMode also has values that delete the downloaded data; only the one that
    ''' keeps it is here.
    ''' </summary>
    Public Enum RemoveMode
        ''' <summary>The files fetched stay where they are.</summary>
        CacheDataOnly
    End Enum

    Public Enum Reason
        ReadFailure
        WriteFailure
    End Enum

    ''' <summary>Why a torrent stopped with an error.</summary>
    Public NotInheritable Class [Error]
        Public ReadOnly Property Reason As Reason
        Public ReadOnly Property Exception As Exception

        Friend Sub New(Reason As Reason, Exception As Exception)
            Me.Reason = Reason
            Me.Exception = Exception
        End Sub
    End Class

    ''' <summary>How the engine is made.</summary>
    Public NotInheritable Class EngineSettings

        Public ReadOnly Property CacheDirectory As String
        Friend ReadOnly Property UsePartialFiles As Boolean
        Friend ReadOnly Property AutoSaveLoadMagnetLinkMetadata As Boolean

        Friend Sub New(Made As EngineSettingsBuilder)
            CacheDirectory = If(Made.CacheDirectory, "")
            UsePartialFiles = Made.UsePartialFiles
            AutoSaveLoadMagnetLinkMetadata = Made.AutoSaveLoadMagnetLinkMetadata
        End Sub

        ''' <summary>Where the metadata of magnet links is kept, one file per info hash.</summary>
        Friend ReadOnly Property MetadataCacheDirectory As String
            Get
                Return If(CacheDirectory = "", "", Path.Combine(CacheDirectory, "metadata"))
            End Get
        End Property

    End Class

    Public NotInheritable Class EngineSettingsBuilder

        Public Property CacheDirectory As String = ""
        ''' <summary>Unfinished files carry ".!mt" after their name.</summary>
        Public Property UsePartialFiles As Boolean
        ''' <summary>
        ''' Never read: EngineSettings does not take it over, so it changes nothing in this engine.
        ''' </summary>
        Public Property AutoSaveLoadFastResume As Boolean = True
        Public Property AutoSaveLoadMagnetLinkMetadata As Boolean = True
        ' What follows is for the network side of an engine, which this stand-in does not have.
        Public Property MaximumConnections As Integer = 150
        Public Property MaximumDownloadRate As Integer
        Public Property MaximumUploadRate As Integer
        Public Property DiskCacheBytes As Integer
        Public Property MaximumOpenFiles As Integer
        Public Property ListenEndPoints As Dictionary(Of String, Net.IPEndPoint)
        Public Property DhtEndPoint As Net.IPEndPoint
        Public Property AllowPortForwarding As Boolean = True
        Public Property AllowedEncryption As IList(Of EncryptionType)

        Public Function ToSettings() As EngineSettings
            Return New EngineSettings(Me)
        End Function

    End Class

    ''' <summary>How one torrent is fetched.</summary>
    Public NotInheritable Class TorrentSettings
        ''' <summary>A torrent of many files goes into a folder of its name inside the one given.</summary>
        Public ReadOnly Property CreateContainingDirectory As Boolean
        Public ReadOnly Property UploadSlots As Integer
        Public ReadOnly Property AllowDht As Boolean
        Public ReadOnly Property AllowPeerExchange As Boolean
        Public ReadOnly Property AllowWebSeeds As Boolean
        Public ReadOnly Property MaximumUploadRate As Integer

        Friend Sub New(Made As TorrentSettingsBuilder)
            CreateContainingDirectory = Made.CreateContainingDirectory
            UploadSlots = Made.UploadSlots
            AllowDht = Made.AllowDht
            AllowPeerExchange = Made.AllowPeerExchange
            AllowWebSeeds = Made.AllowWebSeeds
            MaximumUploadRate = Made.MaximumUploadRate
        End Sub
    End Class

    Public NotInheritable Class TorrentSettingsBuilder

        Public Property CreateContainingDirectory As Boolean = True
        Public Property UploadSlots As Integer = 8
        Public Property AllowDht As Boolean = True
        Public Property AllowPeerExchange As Boolean = True
        Public Property AllowWebSeeds As Boolean = True
        Public Property MaximumUploadRate As Integer

        Public Sub New()
        End Sub

        Public Sub New(Settings As TorrentSettings)
            CreateContainingDirectory = Settings.CreateContainingDirectory
            UploadSlots = Settings.UploadSlots
            AllowDht = Settings.AllowDht
            AllowPeerExchange = Settings.AllowPeerExchange
            AllowWebSeeds = Settings.AllowWebSeeds
            MaximumUploadRate = Settings.MaximumUploadRate
        End Sub

        Public Function ToSettings() As TorrentSettings
            Return New TorrentSettings(Me)
        End Function

    End Class

    ''' <summary>Bytes and rates moved; this engine moves none.</summary>
    Public NotInheritable Class ConnectionMonitor
        Public ReadOnly Property DataBytesSent As Long
        Public ReadOnly Property DownloadRate As Long
        Public ReadOnly Property UploadRate As Long
    End Class

    ''' <summary>The peers known to a torrent.</summary>
    Public NotInheritable Class PeerManager
        ''' <summary>
        ''' Every peer added stays counted as available, since none is ever connected to or dropped
        ''' here.
        ''' </summary>
        Friend ReadOnly Known As New List(Of PeerInfo)()

        ''' <summary>Peers known and not connected to.</summary>
        Public ReadOnly Property Available As Integer
            Get
                SyncLock Known
                    Return Known.Count
                End SyncLock
            End Get
        End Property
    End Class

    ''' <summary>A peer connected to; this engine connects to none.</summary>
    Public NotInheritable Class PeerId
        Public ReadOnly Property IsConnected As Boolean
        Public ReadOnly Property IsSeeder As Boolean
        Public ReadOnly Property BitField As ReadOnlyBitField
        Public ReadOnly Property Monitor As New ConnectionMonitor()

        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class PieceHashedEventArgs
        Inherits EventArgs

        Public ReadOnly Property TorrentManager As TorrentManager
        Public ReadOnly Property PieceIndex As Integer
        Public ReadOnly Property HashPassed As Boolean

        Friend Sub New(Manager As TorrentManager, PieceIndex As Integer, HashPassed As Boolean)
            TorrentManager = Manager
            Me.PieceIndex = PieceIndex
            Me.HashPassed = HashPassed
        End Sub
    End Class

    ''' <summary>Which pieces of a torrent were here, kept so the next start need not check them again.</summary>
    Public NotInheritable Class FastResume

        Public ReadOnly Property InfoHashes As InfoHashes
        Public ReadOnly Property Bitfield As ReadOnlyBitField

        Friend Sub New(Hashes As InfoHashes, Bits As ReadOnlyBitField)
            InfoHashes = Hashes
            Bitfield = Bits
        End Sub

        ''' <summary>
        ''' Unlike MonoTorrent's, no unhashed-pieces entry is written, and TryLoad neither needs nor
        ''' reads one.
        ''' </summary>
        Public Function Encode() As Byte()
            Dim Made As New BEncodedDictionary()
            Made.Add("version", New BEncodedNumber(1))
            If InfoHashes.V1 IsNot Nothing Then Made.Add("infohash", New BEncodedString(FromHex(InfoHashes.V1.ToHex())))
            If InfoHashes.V2 IsNot Nothing Then Made.Add("infohash_v2", New BEncodedString(FromHex(InfoHashes.V2.ToHex())))
            Dim Bits As New MonoTorrent.BitField(Bitfield.Length)
            For I As Integer = 0 To Bitfield.Length - 1
                Bits.Set(I, Bitfield(I))
            Next
            Made.Add("bitfield", New BEncodedString(Bits.ToBytes()))
            Made.Add("bitfield_length", New BEncodedNumber(Bitfield.Length))
            Return Made.Encode()
        End Function

        Public Shared Function TryLoad(FullPath As String, ByRef Loaded As FastResume) As Boolean
            Loaded = Nothing
            Try
                Dim Read As BEncodedDictionary = TryCast(BEncodedValue.Decode(File.ReadAllBytes(FullPath)), BEncodedDictionary)
                If Read Is Nothing OrElse If(Read.Find(Of BEncodedNumber)("version")?.Number, 0L) <> 1 Then Return False
                Dim V1 As BEncodedString = Read.Find(Of BEncodedString)("infohash")
                Dim V2 As BEncodedString = Read.Find(Of BEncodedString)("infohash_v2")
                Dim Packed As BEncodedString = Read.Find(Of BEncodedString)("bitfield")
                Dim Length As BEncodedNumber = Read.Find(Of BEncodedNumber)("bitfield_length")
                If (V1 Is Nothing AndAlso V2 Is Nothing) OrElse Packed Is Nothing OrElse Length Is Nothing Then Return False
                Loaded = New FastResume(New InfoHashes(If(V1 Is Nothing, Nothing, New InfoHash(V1.TextBytes)), If(V2 Is Nothing, Nothing, New InfoHash(V2.TextBytes))),
                                        MonoTorrent.BitField.FromBytes(Packed.TextBytes, CInt(Length.Number)))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function FromHex(Text As String) As Byte()
            Return Enumerable.Range(0, Text.Length \ 2).Select(Function(I) Convert.ToByte(Text.Substring(I * 2, 2), 16)).ToArray()
        End Function

    End Class

    ''' <summary>One file of a torrent as the engine keeps it.</summary>
    Friend NotInheritable Class TorrentManagerFile
        Implements ITorrentManagerFile

        Private ReadOnly Listed As TorrentFile

        Public Sub New(Listed As TorrentFile, Complete As String, Partial_ As Boolean)
            Me.Listed = Listed
            DownloadCompleteFullPath = Complete
            DownloadIncompleteFullPath = If(Partial_, Complete & ".!mt", Complete)
            Bits = New BitField(If(Listed.Length = 0, 0, Listed.EndPieceIndex - Listed.StartPieceIndex + 1))
        End Sub

        Public Bits As BitField
        Public Property Priority As Priority = Priority.Normal Implements ITorrentManagerFile.Priority
        Public Property DownloadCompleteFullPath As String Implements ITorrentManagerFile.DownloadCompleteFullPath
        Public Property DownloadIncompleteFullPath As String Implements ITorrentManagerFile.DownloadIncompleteFullPath

        Public ReadOnly Property BitField As ReadOnlyBitField Implements ITorrentManagerFile.BitField
            Get
                Return Bits
            End Get
        End Property

        Public ReadOnly Property Path As String Implements ITorrentFile.Path
            Get
                Return Listed.Path
            End Get
        End Property

        Public ReadOnly Property Length As Long Implements ITorrentFile.Length
            Get
                Return Listed.Length
            End Get
        End Property

        Public ReadOnly Property StartPieceIndex As Integer Implements ITorrentFile.StartPieceIndex
            Get
                Return Listed.StartPieceIndex
            End Get
        End Property

        Public ReadOnly Property EndPieceIndex As Integer Implements ITorrentFile.EndPieceIndex
            Get
                Return Listed.EndPieceIndex
            End Get
        End Property

        Public ReadOnly Property Offset As Long
            Get
                Return Listed.Offset
            End Get
        End Property

        ''' <summary>Where its bytes are now: the finished file when it is there, else the unfinished one.</summary>
        Public ReadOnly Property OnDisk As String
            Get
                Return If(File.Exists(DownloadCompleteFullPath), DownloadCompleteFullPath, DownloadIncompleteFullPath)
            End Get
        End Property

    End Class

    ''' <summary>One torrent in the engine.</summary>
    Public NotInheritable Class TorrentManager

        Private ReadOnly Engine As ClientEngine
        Private ReadOnly SavePath As String
        Private Files_ As New List(Of TorrentManagerFile)()
        Private Bits As BitField = New BitField(0)
        Private Resumed As Boolean = False
        Private Checking As CancellationTokenSource = Nothing
        Private ReadOnly MetadataArrived As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Public ReadOnly Property InfoHashes As InfoHashes
        Public ReadOnly Property Torrent As Torrent
        Public ReadOnly Property State As TorrentState = TorrentState.Stopped
        Public ReadOnly Property [Error] As [Error]
        Public ReadOnly Property Settings As TorrentSettings
        Public ReadOnly Property Monitor As New ConnectionMonitor()
        Public ReadOnly Property Peers As New PeerManager()
        Public ReadOnly Property TrackerManager As TrackerManager

        Public Event PieceHashed As EventHandler(Of PieceHashedEventArgs)

        Friend Sub New(Engine As ClientEngine, Hashes As InfoHashes, Known As Torrent, SavePath As String, Settings As TorrentSettings, Trackers As IEnumerable(Of IEnumerable(Of String)))
            Me.Engine = Engine
            InfoHashes = Hashes
            Me.SavePath = SavePath
            Me.Settings = If(Settings, New TorrentSettingsBuilder().ToSettings())
            TrackerManager = New TrackerManager(Trackers, Known IsNot Nothing AndAlso Known.IsPrivate)
            If Known IsNot Nothing Then Learn(Known)
        End Sub

        ''' <summary>The torrent's files are known from here on.</summary>
        Private Sub Learn(Known As Torrent)
            _Torrent = Known
            Dim Folder As String = If(Settings.CreateContainingDirectory AndAlso Known.Files.Count > 1, Path.Combine(SavePath, Known.Name), SavePath)
            Files_ = Known.Files.Cast(Of TorrentFile)().Select(
                Function(F) New TorrentManagerFile(F, Path.Combine(Folder, F.Path.Replace("/"c, Path.DirectorySeparatorChar)), Engine.Settings.UsePartialFiles)).ToList()
            Bits = New BitField(Known.PieceCount)
            MetadataArrived.TrySetResult(True)
        End Sub

        Public ReadOnly Property HasMetadata As Boolean
            Get
                Return Torrent IsNot Nothing
            End Get
        End Property

        ''' <summary>Where the engine keeps the metadata of this torrent's info hash.</summary>
        Public ReadOnly Property MetadataPath As String
            Get
                Dim Folder As String = Engine.Settings.MetadataCacheDirectory
                Return If(Folder = "", "", Path.Combine(Folder, InfoHashes.V1OrV2.ToHex() & ".torrent"))
            End Get
        End Property

        Public ReadOnly Property Files As IList(Of ITorrentManagerFile)
            Get
                Return Files_.Cast(Of ITorrentManagerFile)().ToList().AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property Bitfield As ReadOnlyBitField
            Get
                Return Bits
            End Get
        End Property

        ''' <summary>True when every piece is here.</summary>
        Public ReadOnly Property Complete As Boolean
            Get
                Return HasMetadata AndAlso Bits.AllTrue
            End Get
        End Property

        ''' <summary>
        ''' Learn runs only from the constructor and nothing fetches metadata, so for a magnet link
        ''' not found in the cache the state stays Metadata and this task ends only when the token
        ''' is cancelled, as a cancelled task; with a token that is never cancelled it never ends.
        ''' </summary>
        Public Function WaitForMetadataAsync(Token As CancellationToken) As Task
            Return MetadataArrived.Task.ContinueWith(Sub(T) Token.ThrowIfCancellationRequested(), Token,
                                                     TaskContinuationOptions.None, TaskScheduler.Default)
        End Function

        ''' <summary>Starts the torrent: without metadata it waits for it; with it, the pieces on the
        ''' disk are checked (unless fast-resume data said which are here), then it seeds when all
        ''' are here and waits for peers otherwise.</summary>
        Public Function StartAsync() As Task
            If Engine.Disposed Then Throw New ObjectDisposedException("ClientEngine")
            If Not HasMetadata Then
                _State = TorrentState.Metadata
                Return Task.CompletedTask
            End If
            Dim Token As New CancellationTokenSource()
            Interlocked.Exchange(Checking, Token)?.Cancel()
            _Error = Nothing
            If Resumed Then
                Settle()
                Return Task.CompletedTask
            End If
            _State = TorrentState.Hashing
            Task.Run(Sub() CheckPieces(Token.Token))
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Limit is not used: stopping only cancels a piece check still running and sets the state.
        ''' </summary>
        Public Function StopAsync(Limit As TimeSpan) As Task
            Interlocked.Exchange(Checking, Nothing)?.Cancel()
            _State = TorrentState.Stopped
            Return Task.CompletedTask
        End Function

        Public Function UpdateSettingsAsync(Wanted As TorrentSettings) As Task
            _Settings = Wanted
            Return Task.CompletedTask
        End Function

        Public Function SetFilePriorityAsync(One As ITorrentManagerFile, Wanted As Priority) As Task
            DirectCast(One, TorrentManagerFile).Priority = Wanted
            Return Task.CompletedTask
        End Function

        ''' <summary>Takes which pieces are here from fast-resume data of this torrent, so the next
        ''' start does not check them again.</summary>
        Public Function LoadFastResumeAsync(Data As FastResume) As Task
            If Not HasMetadata OrElse Not Data.InfoHashes.Equals(InfoHashes) Then Throw New ArgumentException("The fast-resume data is of another torrent.")
            If Data.Bitfield.Length <> Bits.Length Then Throw New ArgumentException("The fast-resume data has another number of pieces.")
            For I As Integer = 0 To Bits.Length - 1
                Bits.Set(I, Data.Bitfield(I))
            Next
            ShareOut()
            Resumed = True
            Return Task.CompletedTask
        End Function

        Public Function SaveFastResumeAsync() As Task(Of FastResume)
            If Not HasMetadata Then Throw New InvalidOperationException("A torrent without metadata has nothing to resume.")
            Return Task.FromResult(New FastResume(InfoHashes, Bits))
        End Function

        ''' <summary>Remembers a peer; True when it was not known yet.</summary>
        Public Function AddPeerAsync(Peer As PeerInfo) As Task(Of Boolean)
            SyncLock Peers.Known
                If Peers.Known.Any(Function(P) P.ConnectionUri = Peer.ConnectionUri) Then Return Task.FromResult(False)
                Peers.Known.Add(Peer)
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>This engine has no DHT, so there is nobody to announce to.</summary>
        Public Function DhtAnnounceAsync() As Task
            Return Task.CompletedTask
        End Function

        ''' <summary>No peer is ever connected here.</summary>
        Public Function GetPeersAsync() As Task(Of List(Of PeerId))
            Return Task.FromResult(New List(Of PeerId)())
        End Function

        ''' <summary>Gives the file a new place, moving what of it is on the disk.</summary>
        Public Function MoveFileAsync(One As ITorrentManagerFile, NewPath As String) As Task
            Dim Kept As TorrentManagerFile = DirectCast(One, TorrentManagerFile)
            Dim Full As String = Path.GetFullPath(NewPath)
            Dim Partial_ As Boolean = Kept.DownloadIncompleteFullPath <> Kept.DownloadCompleteFullPath
            If File.Exists(Kept.DownloadCompleteFullPath) Then
                Directory.CreateDirectory(Path.GetDirectoryName(Full))
                File.Move(Kept.DownloadCompleteFullPath, Full)
            ElseIf Partial_ AndAlso File.Exists(Kept.DownloadIncompleteFullPath) Then
                Directory.CreateDirectory(Path.GetDirectoryName(Full))
                File.Move(Kept.DownloadIncompleteFullPath, Full & ".!mt")
            End If
            Kept.DownloadCompleteFullPath = Full
            Kept.DownloadIncompleteFullPath = If(Partial_, Full & ".!mt", Full)
            Return Task.CompletedTask
        End Function

        ' Reads every piece from the disk and compares it with the torrent's hash of it.
        Private Sub CheckPieces(Token As CancellationToken)
            Try
                Dim Known As Torrent = Torrent
                For Piece As Integer = 0 To Bits.Length - 1
                    Token.ThrowIfCancellationRequested()
                    Dim Passed As Boolean = PieceHere(Known, Piece)
                    Bits.Set(Piece, Passed)
                    RaiseEvent PieceHashed(Me, New PieceHashedEventArgs(Me, Piece, Passed))
                Next
                ShareOut()
                If Token.IsCancellationRequested Then Return
                Resumed = True
                Settle()
            Catch Stopped As OperationCanceledException
            Catch Failed As Exception
                _Error = New [Error](Reason.ReadFailure, Failed)
                _State = TorrentState.Error
            End Try
        End Sub

        Private Function PieceHere(Known As Torrent, Piece As Integer) As Boolean
            Dim Start As Long = CLng(Piece) * Known.PieceLength
            Dim Ends As Long = Start + Known.PieceLength
            Dim Over As List(Of TorrentManagerFile) = Files_.Where(Function(F) F.Length > 0 AndAlso F.Offset < Ends AndAlso F.Offset + F.Length > Start).ToList()
            If Known.PieceHashes Is Nothing Then
                ' Without v1 piece hashes, a piece counts as here when every file over it is whole.
                Return Over.All(Function(F) File.Exists(F.DownloadCompleteFullPath) AndAlso New FileInfo(F.DownloadCompleteFullPath).Length = F.Length)
            End If
            Using Sha As SHA1 = SHA1.Create()
                For Each One As TorrentManagerFile In Over
                    Dim Where As String = One.OnDisk
                    If Not File.Exists(Where) Then Return False
                    Dim From As Long = Math.Max(Start, One.Offset) - One.Offset
                    Dim Count As Integer = CInt(Math.Min(Ends, One.Offset + One.Length) - One.Offset - From)
                    Dim Buffer(Count - 1) As Byte
                    Using Stream As New FileStream(Where, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        If Stream.Length < From + Count Then Return False
                        Stream.Position = From
                        Dim Got As Integer = 0
                        Do While Got < Count
                            Dim Read As Integer = Stream.Read(Buffer, Got, Count - Got)
                            If Read <= 0 Then Return False
                            Got += Read
                        Loop
                    End Using
                    Sha.TransformBlock(Buffer, 0, Count, Nothing, 0)
                Next
                Sha.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                For I As Integer = 0 To 19
                    If Sha.Hash(I) <> Known.PieceHashes(Piece * 20 + I) Then Return False
                Next
            End Using
            Return True
        End Function

        ' Each file's own bits, read from the torrent's; a whole unfinished file takes its finished name.
        Private Sub ShareOut()
            For Each One As TorrentManagerFile In Files_
                For I As Integer = 0 To One.Bits.Length - 1
                    One.Bits.Set(I, Bits(One.StartPieceIndex + I))
                Next
                If One.Bits.AllTrue AndAlso One.Length > 0 AndAlso One.DownloadIncompleteFullPath <> One.DownloadCompleteFullPath _
                        AndAlso File.Exists(One.DownloadIncompleteFullPath) AndAlso Not File.Exists(One.DownloadCompleteFullPath) Then
                    Try
                        File.Move(One.DownloadIncompleteFullPath, One.DownloadCompleteFullPath)
                    Catch ex As IOException
                    End Try
                End If
            Next
        End Sub

        Private Sub Settle()
            _State = If(Bits.AllTrue, TorrentState.Seeding, TorrentState.Downloading)
        End Sub

    End Class

    ''' <summary>The engine that holds the torrents.</summary>
    Public NotInheritable Class ClientEngine
        Implements IDisposable

        Private ReadOnly Held As New List(Of TorrentManager)()

        Public Sub New(Settings As EngineSettings)
            Me.Settings = Settings
        End Sub

        Public ReadOnly Property Settings As EngineSettings
        Public ReadOnly Property Disposed As Boolean
        Public ReadOnly Property PortMappings As New Mappings()

        Public ReadOnly Property Torrents As IList(Of TorrentManager)
            Get
                SyncLock Held
                    Return Held.ToList().AsReadOnly()
                End SyncLock
            End Get
        End Property

        Public Function UpdateSettingsAsync(Wanted As EngineSettings) As Task
            _Settings = Wanted
            Return Task.CompletedTask
        End Function

        Public Function AddAsync(Wanted As Torrent, SaveDirectory As String, Settings As TorrentSettings) As Task(Of TorrentManager)
            ' Unlike MonoTorrent with AutoSaveLoadFastResume on, no saved fast-resume data is
            ' looked for here, so unless LoadFastResumeAsync is called the first start checks
            ' every piece on the disk.
            Return Register(New TorrentManager(Me, Wanted.InfoHashes, Wanted, SaveDirectory, Settings, Wanted.AnnounceUrls))
        End Function

        ''' <summary>A magnet link's torrent; its metadata is known at once when the engine kept it
        ''' from an earlier time.</summary>
        Public Function AddAsync(Link As MagnetLink, SaveDirectory As String, Optional Settings As TorrentSettings = Nothing) As Task(Of TorrentManager)
            Dim Known As Torrent = Nothing
            ' The cache is only read: nothing here writes metadata to it, since none ever arrives
            ' from peers.
            If Me.Settings.AutoSaveLoadMagnetLinkMetadata AndAlso Me.Settings.MetadataCacheDirectory <> "" Then
                Dim Kept As String = Path.Combine(Me.Settings.MetadataCacheDirectory, Link.InfoHashes.V1OrV2.ToHex() & ".torrent")
                Try
                    If File.Exists(Kept) Then Known = LoadMetadata(File.ReadAllBytes(Kept))
                Catch ex As Exception
                    Known = Nothing
                End Try
                ' Metadata of another torrent is no answer.
                If Known IsNot Nothing AndAlso Known.InfoHashes.V1OrV2 <> Link.InfoHashes.V1OrV2 AndAlso
                        Known.InfoHashes.V1 <> Link.InfoHashes.V1 Then Known = Nothing
            End If
            Dim Trackers As New List(Of IEnumerable(Of String))()
            If Known IsNot Nothing Then Trackers.AddRange(Known.AnnounceUrls)
            If Link.AnnounceUrls.Count > 0 Then Trackers.Add(Link.AnnounceUrls)
            Return Register(New TorrentManager(Me, Link.InfoHashes, Known, SaveDirectory, Settings, Trackers))
        End Function

        ' The cache holds either a whole torrent or its bare info dictionary.
        Private Shared Function LoadMetadata(Bytes As Byte()) As Torrent
            Dim Read As BEncodedDictionary = TryCast(BEncodedValue.Decode(Bytes), BEncodedDictionary)
            If Read Is Nothing Then Return Nothing
            If Not Read.ContainsKey("info") Then
                Dim Whole As New BEncodedDictionary()
                Whole.Add("info", Read)
                Read = Whole
            End If
            Return Torrent.Load(Read)
        End Function

        ' The manager, kept; a torrent already kept, or an engine disposed, gives a failed task.
        Private Function Register(Made As TorrentManager) As Task(Of TorrentManager)
            If Disposed Then Return Task.FromException(Of TorrentManager)(New ObjectDisposedException("ClientEngine"))
            SyncLock Held
                If Held.Any(Function(M) M.InfoHashes.V1OrV2 = Made.InfoHashes.V1OrV2) Then
                    Return Task.FromException(Of TorrentManager)(New InvalidOperationException("A manager for this torrent has already been registered."))
                End If
                Held.Add(Made)
            End SyncLock
            Return Task.FromResult(Made)
        End Function

        ''' <summary>
        ''' Mode is ignored and no file is deleted, where MonoTorrent's CacheDataOnly deletes the
        ''' torrent's cached fast-resume data and metadata.
        ''' </summary>
        Public Async Function RemoveAsync(Manager As TorrentManager, Optional Mode As RemoveMode = RemoveMode.CacheDataOnly) As Task(Of Boolean)
            If Manager.State <> TorrentState.Stopped Then Await Manager.StopAsync(TimeSpan.Zero).ConfigureAwait(False)
            SyncLock Held
                Return Held.Remove(Manager)
            End SyncLock
        End Function

        Public Async Function StopAllAsync(Limit As TimeSpan) As Task
            For Each One As TorrentManager In Torrents
                Await One.StopAsync(Limit).ConfigureAwait(False)
            Next
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Disposed Then Return
            _Disposed = True
            For Each One As TorrentManager In Torrents
                One.StopAsync(TimeSpan.Zero)
            Next
        End Sub

    End Class

End Namespace
