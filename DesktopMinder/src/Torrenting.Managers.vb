Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Threading
Imports MimeKit
Imports MonoTorrent
Imports MonoTorrent.BEncoding
Imports MonoTorrent.Client
Imports MonoTorrent.PiecePicking
Imports SharpCompress
Imports AngleSharp
Imports ReusableTasks

Partial Public NotInheritable Class Torrenting

    ''' <summary>
    ''' Adds a manager, clearing leftover managers of the same infohash and retrying if it's already registered.
    ''' Throws if this is already being downloaded to a folder.
    ''' </summary>
    Private Shared Async Function AddClearingAsync(Running As ClientEngine, Hashes As InfoHashes, Add As Func(Of Task(Of TorrentManager))) As Task(Of TorrentManager)

        Dim Attempts = 0
Start:
        Dim Known As HashSet(Of TorrentManager)

        Try
            Return Await Add().ConfigureAwait(False)
        Catch ex As Exception When ex.Message.Contains("already been registered") AndAlso Attempts < 5
        End Try
        Attempts += 1

        'If the torrent is one of our own downloads, say where it's going.
        Dim RunningFolder As String = ""
        SyncLock Lock
            ' Managers compare by reference, which keeps every manager held by Entries out of the
            ' cleanup, even one for the same torrent as a leftover.
            Known = New HashSet(Of TorrentManager)(Entries.Values.Select(Function(E) E.Manager))
            Dim Found = Entries.Values.FirstOrDefault(Function(E) Object.Equals(E.Manager?.InfoHashes, Hashes))
            If Found IsNot Nothing Then RunningFolder = Found.Folder
        End SyncLock
        If RunningFolder <> "" Then Throw New InvalidOperationException("This torrent is already downloading into " & RunningFolder & ".")

        'Otherwise, leftover managers for the same infohash are stopped and removed before trying again.
        For Each M In Running.Torrents.Where(Function(T) Not Known.Contains(T) AndAlso T.InfoHashes.V1OrV2 = Hashes.V1OrV2).ToList
            ' Failures are ignored so one stuck manager cannot stop the retry.
            Try
                Await M.StopAsync(TimeSpan.FromSeconds(2)).ConfigureAwait(False)
                Await Running.RemoveAsync(M).ConfigureAwait(False)
            Catch ex As Exception
            End Try
        Next

        ' Removal gets a moment to settle before Add is tried again.
        Await Task.Delay(300).ConfigureAwait(False)
        GoTo Start
    End Function

    ''' <summary>
    ''' Starts a manager for the magnet link and returns the torrent's metadata once it has arrived, reading it from disk.
    ''' Returns Nothing if the metadata couldn't be fetched.
    ''' </summary>
    Private Shared Async Function FetchWithEngine(Magnet As String, Token As CancellationToken) As Task(Of Byte())
        Dim SelfMagnet = MagnetLink.Parse(Magnet)
        Await Door.WaitAsync(Token).ConfigureAwait(False)
        Dim Running As ClientEngine = Nothing
        ' Door is held only while getting the engine, and is released even if EngineNow throws.
        Try : Running = EngineNow() : Finally : Door.Release() : End Try

        Dim R = Await AddClearingAsync(Running, SelfMagnet.InfoHashes, Function() Running.AddAsync(SelfMagnet, FindingFolder(SelfMagnet.InfoHashes))).ConfigureAwait(False)

        Dim Bytes As Byte() = Nothing
        ' Any failure from here on leaves Bytes as Nothing, yet R is still released below.
        Try
            Await SpreadTrackersAsync(R, Magnet).ConfigureAwait(False)
            Await R.StartAsync().ConfigureAwait(False)

            If Await ArrivedAsync(R, Token).ConfigureAwait(False) Then
                Dim HavePath As String = R.MetadataPath
                If String.IsNullOrEmpty(HavePath) = False AndAlso File.Exists(HavePath) Then Bytes = File.ReadAllBytes(HavePath)
            End If
        Catch
        End Try

        'The manager is stopped and removed in the background.
        LetGoOfAsync(Running, R)
        Return Bytes
    End Function

    ''' <summary>
    ''' The folder a manager fetching only a magnet link's metadata is given: a place of its own in
    ''' the engine's cache, as nothing is downloaded into it.
    ''' </summary>
    Private Shared Function FindingFolder(Hashes As InfoHashes) As String
        Dim Settings As EngineSettings = CurrentEngine?.Settings
        Dim Cache As String = If(Settings Is Nothing OrElse Settings.CacheDirectory = "", System.IO.Path.GetTempPath(), Settings.CacheDirectory)
        Return System.IO.Path.Combine(Cache, "Finding", Hashes.V1OrV2.ToHex())
    End Function

    ''' <summary>
    ''' Stops and removes this manager from Running, ignoring any errors.
    ''' </summary>
    Private Shared Async Function LetGoOfAsync(Running As ClientEngine, Manager As TorrentManager) As Task
        Try
            Await Manager.StopAsync(TimeSpan.FromSeconds(2)).ConfigureAwait(False)
            Await Running.RemoveAsync(Manager).ConfigureAwait(False)
        Catch
        End Try
    End Function

End Class
