Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Torrents: a .torrent and a magnet link each make a download folder that shows the
''' torrent's name, files and sizes; Pause All and Remove change the list of all torrents; the
''' VPN-only guard holds a download back.
''' </summary>
Public Class TorrentTests

    ' Bencoding, as a .torrent file is written.
    Private Shared Function Coded(Value As Object) As Byte()
        ' Select Case True takes the first Case that matches, so byte arrays and dictionaries are
        ' handled before the list case; any other value reaches the CType to IEnumerable(Of
        ' Object) and throws InvalidCastException if it cannot be cast.
        Dim Out As New List(Of Byte)
        Select Case True
            Case TypeOf Value Is Integer : Out.AddRange(Encoding.ASCII.GetBytes("i" & CStr(Value) & "e"))
            ' A string is turned into UTF-8 bytes first because the length prefix counts bytes,
            ' not characters; "Songs" becomes 5:Songs.
            Case TypeOf Value Is String : Return Coded(Encoding.UTF8.GetBytes(CStr(Value)))
            Case TypeOf Value Is Byte()
                Out.AddRange(Encoding.ASCII.GetBytes(CType(Value, Byte()).Length & ":")) : Out.AddRange(CType(Value, Byte()))
            Case TypeOf Value Is SortedDictionary(Of String, Object)
                Out.Add(AscW("d"c))
                ' A SortedDictionary gives its keys in order; with the ordinal comparer the info
                ' keys come out as files, name, piece length, pieces, since the space (0x20) sorts
                ' before "s".
                For Each Pair In CType(Value, SortedDictionary(Of String, Object))
                    Out.AddRange(Coded(Pair.Key)) : Out.AddRange(Coded(Pair.Value))
                Next
                Out.Add(AscW("e"c))
            Case Else
                Out.Add(AscW("l"c))
                For Each One As Object In CType(Value, IEnumerable(Of Object)) : Out.AddRange(Coded(One)) : Next
                Out.Add(AscW("e"c))
        End Select
        Return Out.ToArray()
    End Function

    ' A two-file torrent called Songs, written beside the test's folder; its info dictionary comes back.
    Private Shared Function Made(TorrentPath As String) As Byte()
        ' The content is 50000 bytes, matching the two file lengths 20000 + 30000; only its piece
        ' hashes go into the torrent, and the bytes are never written as files.
        Dim Data As Byte() = Enumerable.Range(0, 50000).Select(Function(I) CByte(I Mod 251)).ToArray()
        Dim Pieces As New List(Of Byte)
        Using Sha As SHA1 = SHA1.Create()
            ' Pieces start at 0, 16384, 32768 and 49152; the last one is Min(16384, 848) = 848
            ' bytes, so "pieces" holds 4 × 20 = 80 bytes of SHA-1.
            For At As Integer = 0 To Data.Length - 1 Step 16384
                Pieces.AddRange(Sha.ComputeHash(Data, At, Math.Min(16384, Data.Length - At)))
            Next
        End Using
        Dim Info As New SortedDictionary(Of String, Object)(StringComparer.Ordinal) From {
            {"name", "Songs"}, {"piece length", 16384}, {"pieces", Pieces.ToArray()},
            {"files", New List(Of Object) From {
                New SortedDictionary(Of String, Object)(StringComparer.Ordinal) From {{"length", 20000}, {"path", New List(Of Object) From {"one.bin"}}},
                New SortedDictionary(Of String, Object)(StringComparer.Ordinal) From {{"length", 30000}, {"path", New List(Of Object) From {"two.bin"}}}}}}
        File.WriteAllBytes(TorrentPath, Coded(New SortedDictionary(Of String, Object)(StringComparer.Ordinal) From {
            {"announce", "http://127.0.0.1:6969/announce"}, {"info", Info}}))
        ' The info dictionary is encoded the same way it is inside the file, so its SHA-1 is the
        ' info hash that the magnet link below is built from.
        Return Coded(Info)
    End Function

    Private Shared Sub Shows(Folder As String)
        Dim Seen As Torrenting.Summary = Torrenting.Describe(Folder)
        Assert.Equal("Songs", Seen.Name)
        ' Rows become "name:length" and are sorted, so only the names and sizes are checked, not
        ' their order.
        Assert.Equal({"one.bin:20000", "two.bin:30000"}, Seen.Rows.Select(Function(R) R.Name & ":" & R.Length).OrderBy(Function(R) R))
    End Sub

    <Fact>
    Public Sub TorrentAndMagnetMakeDownloadFoldersThatTheListFollows()
        Dim Folder As String = FolderViewTests.Made()
        ' The list of all torrents is kept in the test's folder.
        Dim Kept As String = Torrenting.KnownPath
        ' Pointing the list of all torrents at the test's folder keeps the user's own list out of
        ' this test; it is put back in the Finally.
        Torrenting.KnownPath = Path.Combine(Folder, "Downloads.dmini")
        Dim Info As Byte() = Made(Path.Combine(Folder, "Songs.torrent"))
        ' The whole file is kept so that the same bytes can be placed in the metadata cache for
        ' the magnet part.
        Dim Whole As Byte() = File.ReadAllBytes(Path.Combine(Folder, "Songs.torrent"))
        Dim Owner As New Form : Owner.Show()
        Dim Seen As Torrenting.DownloadResult = FolderViewTests.Awaited(Torrenting.DownloadAsync(Path.Combine(Folder, "Songs.torrent"), Owner))
        Try
            ' An empty Why means the download was neither held nor refused.
            Assert.Equal("", Seen.Why)
            Shows(Seen.Folder)
            Assert.Contains(Torrenting.Everything(), Function(S) S.Folder = Seen.Folder)
            ' Pause All pauses it in the list.
            FolderViewTests.Awaited(Torrenting.PauseAllAsync(Owner))
            Assert.Equal(Torrenting.Phases.Paused, Torrenting.Everything().Single(Function(S) S.Folder = Seen.Folder).Phase)
        Finally
            ' Removing the torrent comes before KnownPath is restored, so the removal edits the
            ' test's own list.
            FolderViewTests.Awaited(Torrenting.RemoveFromListAsync(Seen.Folder, Owner))
            Torrenting.KnownPath = Kept
            Owner.Dispose()
        End Try
        Assert.DoesNotContain(Torrenting.Everything(), Function(S) S.Folder = Seen.Folder)
        ' A magnet link whose metadata the engine kept shows the same files (the stand-in engine
        ' reaches no peer to ask).
        Dim Hash As String
        ' The 20-byte hash comes out of BitConverter as dash-separated hex pairs; dropping the
        ' dashes leaves the 40 hex digits a btih link carries.
        Using Sha As SHA1 = SHA1.Create() : Hash = BitConverter.ToString(Sha.ComputeHash(Info)).Replace("-", "") : End Using
        Dim Link As String = "magnet:?xt=urn:btih:" & Hash & "&dn=Songs"
        Dim Cache As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Torrents", "metadata")
        Directory.CreateDirectory(Cache)
        ' Storing the torrent under its hash in the cache lets FindOutAsync find the metadata
        ' there, with no peer to ask.
        File.WriteAllBytes(Path.Combine(Cache, Hash & ".torrent"), Whole)
        Try
            Dim Found As KeyValuePair(Of MonoTorrent.Torrent, Byte()) = FolderViewTests.Awaited(Torrenting.FindOutAsync(Link, Threading.CancellationToken.None))
            Assert.Equal("Songs", Found.Key.Name)
            Assert.Equal({20000L, 30000L}, Found.Key.Files.Select(Function(F) F.Length))
        Finally
            ' The cache file lives outside the temporary folder, so it is deleted even when an
            ' assertion fails.
            File.Delete(Path.Combine(Cache, Hash & ".torrent"))
        End Try
    End Sub

    <Fact>
    Public Sub WithoutAVpnTheGuardHoldsTheDownloadAndSaysSo()
        Dim Folder As String = FolderViewTests.Made()
        Made(Path.Combine(Folder, "Songs.torrent"))
        Dim Was As String = DownloadSettings.RequiredConnection
        ' Requiring a VPN makes the guard hold the download; the checks expect that no VPN
        ' connection is up on the machine.
        DownloadSettings.RequiredConnection = NetworkGuard.AnyVpn
        Try
            Dim Seen As Torrenting.DownloadResult = FolderViewTests.Awaited(Torrenting.DownloadAsync(Path.Combine(Folder, "Songs.torrent"), Nothing))
            Assert.StartsWith("Held: ", Seen.Why)
            Assert.Equal("", Seen.Folder)
            ' Being held, the download made no Songs folder and reported no folder.
            Assert.False(Directory.Exists(Path.Combine(Folder, "Songs")))
        Finally
            DownloadSettings.RequiredConnection = Was
        End Try
    End Sub

    <Fact>
    Public Sub AFastDownloadSpeedStillHandsOverEverySetting()
        ' Both speeds are saved as a tuple so the Finally can put them back.
        Dim Was = (DownloadSettings.DownloadKBps, DownloadSettings.UploadKBps)
        DownloadSettings.DownloadKBps = 3000000
        DownloadSettings.UploadKBps = 500
        Try
            DownloadSettings.Apply()
            ' At 1024 bytes per KB, 3000000 KBps is 3,072,000,000 bytes per second, beyond Int32's
            ' 2,147,483,647, so only a positive limit is checked; the upload limit is exact, 500 ×
            ' 1024 = 512000.
            Assert.True(Torrenting.Limits.DownloadBytesPerSecond > 0)
            Assert.Equal(512000, Torrenting.Limits.UploadBytesPerSecond)
        Finally
            DownloadSettings.DownloadKBps = Was.Item1
            DownloadSettings.UploadKBps = Was.Item2
            ' Apply runs again after the restore so the limits match the user's settings once
            ' more.
            DownloadSettings.Apply()
        End Try
    End Sub

End Class
