Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports DesktopMinderUpdater
Imports FenreVel
Imports Org.BouncyCastle.Asn1.Nist
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Utilities
Imports Xunit

''' <summary>
''' The Updater's jobs against a signed list and its zips served on 127.0.0.1: an
''' installed copy whose app.txt is old and whose same.txt is as listed.
''' </summary>
Public Class UpdaterJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own install folder under the temp path, so runs never share one; the
    ''' folder is not deleted afterwards.
    ''' </summary>
    Private ReadOnly Install As String = Path.Combine(Path.GetTempPath(), "dm-upd-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Maps a request path such as "/list.json" to the bytes served for it. The constructor fills
    ''' it, and a test may swap an entry before running the Updater.
    ''' </summary>
    Private ReadOnly Site As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Every path the Updater asked for, in order, so tests can check which zips were downloaded.
    ''' </summary>
    Private ReadOnly Asked As New List(Of String)
    ''' <summary>
    ''' Port 0 lets the system pick a free port; the real one is read from LocalEndpoint after
    ''' Start.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Address As String
    Private ReadOnly Key As ECDsa = MadeKey()

    Public Sub New()
        Directory.CreateDirectory(Install)
        File.WriteAllText(Path.Combine(Install, "app.txt"), "old program")
        File.WriteAllText(Path.Combine(Install, "same.txt"), "unchanged")
        ' A plain HTTP server on a socket: Mono's HttpListener fails once a test has registered
        ' the code pages provider.
        Listener.Start()
        ' Must come after Listener.Start, since the port is only assigned then.
        Address = "http://127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port & "/"
        ' Only one accept is pending at a time; Serve arms the next one.
        Listener.BeginAcceptTcpClient(AddressOf Serve, Nothing)
        ' The Program zip holds app.txt with text that differs from the installed "old program",
        ' so its file hash no longer matches.
        Dim Program As Byte() = Zipped("app.txt", "new program")
        ' The Data zip holds the same text as the installed same.txt, so only the Program piece
        ' counts as changed.
        Dim Data As Byte() = Zipped("same.txt", "unchanged")
        Dim List As String = "{""ListVersion"": 1, ""Version"": ""2.0.0"", ""Made"": ""2030-01-01T00:00:00Z"", ""Components"": [" &
            Component("Program", "program.zip", Program, "app.txt", "new program") & ", " &
            Component("Data", "data.zip", Data, "same.txt", "unchanged") & "]}"
        Site("/list.json") = Encoding.UTF8.GetBytes(List)
        ' The signature covers exactly the UTF-8 bytes served as /list.json, so changing the list
        ' after this line would break verification.
        Site("/list.json.sig") = Encoding.ASCII.GetBytes(UpdateSigning.Sign(Site("/list.json"), Key))
        Site("/program.zip") = Program
        Site("/data.zip") = Data
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener completes the pending accept; its EndAcceptTcpClient then throws,
        ' and Serve's Catch ends the loop.
        Listener.Stop()
    End Sub

    ''' <summary>A P-256 key pair made for the test.</summary>
    Friend Shared Function MadeKey() As ECDsa
        ' Builds a key pair with BouncyCastle, then hands its numbers to P256Ecdsa.
        Dim Curve = NistNamedCurves.GetByName("P-256")
        ' A random 255-bit number plus one gives a private scalar from 1 to 2^255: never zero, and
        ' below the order of P-256.
        Dim D = New Org.BouncyCastle.Math.BigInteger(255, New SecureRandom()).Add(Org.BouncyCastle.Math.BigInteger.One)
        ' The public point Q = D·G, normalized so its affine X and Y can be read.
        Dim Q = Curve.G.Multiply(D).Normalize()
        ' Each coordinate and the scalar are padded to 32 unsigned big-endian bytes, the width
        ' that P-256 parameters use.
        Dim Made As New ECParameters With {.Curve = ECCurve.NamedCurves.nistP256, .D = BigIntegers.AsUnsignedByteArray(32, D)}
        Made.Q.X = BigIntegers.AsUnsignedByteArray(32, Q.AffineXCoord.ToBigInteger())
        Made.Q.Y = BigIntegers.AsUnsignedByteArray(32, Q.AffineYCoord.ToBigInteger())
        Return New P256Ecdsa(Made)
    End Function

    Private Sub Serve(Result As IAsyncResult)
        Dim Client As TcpClient
        Try
            Client = Listener.EndAcceptTcpClient(Result)
            ' The next accept is armed before this request is answered, so a second connection
            ' need not wait.
            Listener.BeginAcceptTcpClient(AddressOf Serve, Nothing)
        Catch
            Return
        End Try
        ' Runs on a thread-pool callback rather than the test's thread.
        Answer(Client, Site, Asked)
    End Sub

    ''' <summary>Answers one HTTP request with what Site holds at its path, and notes the path in Asked.</summary>
    Friend Shared Sub Answer(Client As TcpClient, Site As Dictionary(Of String, Byte()), Asked As List(Of String))
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Dim Reader As New StreamReader(Stream, Encoding.ASCII)
            ' Takes the path from a request line such as "GET /list.json HTTP/1.1". A query string
            ' would be kept in it and would miss in Site.
            Dim Asking As String = Reader.ReadLine().Split(" "c)(1)
            ' Reads header lines up to the blank line that ends them. In VB a Nothing string
            ' compares equal to "", so the connection closing also ends the loop.
            Do While Reader.ReadLine() <> ""
            Loop
            ' Adds come from callback threads, so they are locked.
            SyncLock Asked
                Asked.Add(Asking)
            End SyncLock
            Dim Body As Byte() = Nothing
            Dim Found As Boolean = Site.TryGetValue(Asking, Body)
            ' An unknown path gets a 404 with an empty body.
            If Not Found Then Body = {}
            ' Content-Length plus "Connection: close" tell the client where the body ends; the
            ' Using then closes the socket.
            Dim Head As Byte() = Encoding.ASCII.GetBytes(If(Found, "HTTP/1.1 200 OK", "HTTP/1.1 404 Not Found") & vbCrLf &
                                                        "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            Stream.Write(Head, 0, Head.Length)
            Stream.Write(Body, 0, Body.Length)
        End Using
    End Sub

    Private Shared Function Sha256Hex(Bytes As Byte()) As String
        Using Sha As SHA256 = SHA256.Create()
            ' Gives 64 lowercase hex characters with no dashes.
            Return BitConverter.ToString(Sha.ComputeHash(Bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Friend Shared Function Zipped(Name As String, Text As String) As Byte()
        Using Kept As New MemoryStream()
            ' The True leaves Kept open when the archive is disposed. The archive must be disposed
            ' before ToArray, because only then is the zip's central directory written.
            Using Pack As New ZipArchive(Kept, ZipArchiveMode.Create, True)
                ' The writer is disposed first, which flushes the entry's text into the archive.
                Using Writer As New StreamWriter(Pack.CreateEntry(Name).Open())
                    Writer.Write(Text)
                End Using
            End Using
            Return Kept.ToArray()
        End Using
    End Function

    Friend Shared Function Component(Name As String, Zip As String, Bytes As Byte(), FileName As String, Text As String) As String
        Dim Content As Byte() = Encoding.UTF8.GetBytes(Text)
        ' Builds one list component: the zip's size and SHA-256, and one file with the size and
        ' SHA-256 of its UTF-8 text. The names are put into the JSON as they are, without
        ' escaping.
        Return "{""Name"": """ & Name & """, ""Zip"": """ & Zip & """, ""ZipSize"": " & Bytes.Length & ", ""ZipSha256"": """ & Sha256Hex(Bytes) &
            """, ""Files"": [{""Path"": """ & FileName & """, ""Size"": " & Content.Length & ", ""Sha256"": """ & Sha256Hex(Content) &
            """, ""Written"": ""2030-01-01T00:00:00Z""}]}"
    End Function

    Private Function Updater(Command As String) As (Code As Integer, Said As String)
        ' Every job gets the same install, list and public key. The key comes from Key, so the
        ' constructor's signature verifies unless a test re-signs the list.
        Return ProgramTests.Run(Command, "/anywhere", "/install:" & Install, "/list:" & Address & "list.json",
                                "/publickey:" & UpdateSigning.PublicKeyText(Key))
    End Function

    <Fact>
    Public Sub LookFindsThePiecesAvailable()
        Dim Answer = Updater("/look")
        Assert.Equal(CInt(UpdateOutcome.Available), Answer.Code)
        ' Only Program differs from what is installed, hence "1 piece". Looking reads the list but
        ' fetches no zip.
        Assert.Contains("RESULT|Available|Version 2.0.0: 1 piece", Answer.Said)
        Assert.DoesNotContain("/program.zip", Asked)
    End Sub

    <Fact>
    Public Sub CheckStagesTheChangedPieceOnly()
        Dim Answer = Updater("/check")
        Assert.Equal(CInt(UpdateOutcome.Staged), Answer.Code)
        Assert.Contains("/program.zip", Asked)
        ' same.txt already matches, so data.zip is never fetched.
        Assert.DoesNotContain("/data.zip", Asked)
        Dim Plan As ReadyPlan = ReadyPlan.FromJson(File.ReadAllText(Path.Combine(Install, "Update", "ready.json")))
        Assert.Equal({"app.txt"}, Plan.Files.Select(Function(F) F.Path))
        Assert.Equal("new program", File.ReadAllText(Path.Combine(Install, "Update", "stage", "app.txt")))
        ' Checking only stages; the installed file is untouched until apply.
        Assert.Equal("old program", File.ReadAllText(Path.Combine(Install, "app.txt")))
    End Sub

    <Fact>
    Public Sub ApplyPutsTheStagedPieceInPlace()
        Updater("/check")
        Dim Answer = Updater("/apply")
        Assert.Equal(Program.AppliedOk, Answer.Code)
        Assert.Contains("RESULT|Applied|Desktop Minder 2.0.0 is in place.", Answer.Said)
        Assert.Equal("new program", File.ReadAllText(Path.Combine(Install, "app.txt")))
        Assert.Contains("Applied version 2.0.0 (1 files).", File.ReadAllText(Path.Combine(Install, "Update", "updater.log")))
        ' A finished apply leaves no journal and no set-aside copies.
        Assert.False(File.Exists(Path.Combine(Install, "Update", "journal.txt")))
        Assert.Empty(Directory.GetFiles(Install, "*.upd-old*"))
        ' The list now matches what is in place.
        Assert.Equal(CInt(UpdateOutcome.UpToDate), Updater("/check").Code)
    End Sub

    <Fact>
    Public Sub RecoverPutsBackAnApplyThatWasCutOff()
        Updater("/check")
        ' An apply cut off after its first move: the journal names the file, its set-aside
        ' copy and where it was staged.
        Dim Target As String = Path.Combine(Install, "app.txt")
        Dim Staged As String = Path.Combine(Install, "Update", "stage", "app.txt")
        File.Move(Target, Target & ".upd-old")
        File.Move(Staged, Target)
        ' A journal line holds the target, its set-aside copy and the staged file, separated by
        ' tabs.
        File.WriteAllText(Path.Combine(Install, "Update", "journal.txt"), Target & vbTab & Target & ".upd-old" & vbTab & Staged & vbLf)
        Assert.Equal(Program.AppliedOk, Updater("/recover").Code)
        Assert.Equal("old program", File.ReadAllText(Target))
        ' Recovering moves the new file back to the stage and the set-aside copy back to the
        ' target.
        Assert.Equal("new program", File.ReadAllText(Staged))
        Assert.False(File.Exists(Path.Combine(Install, "Update", "journal.txt")))
    End Sub

    <Fact>
    Public Sub RecoverKeepsTheFileOfAnApplyCutOffBeforeItsFirstMove()
        Updater("/check")
        ' The journal line is written, but the file was never set aside.
        Dim Target As String = Path.Combine(Install, "app.txt")
        Dim Staged As String = Path.Combine(Install, "Update", "stage", "app.txt")
        ' Here the set-aside copy does not exist, so recovering has to keep the target as it
        ' stands rather than treat it as missing.
        File.WriteAllText(Path.Combine(Install, "Update", "journal.txt"), Target & vbTab & Target & ".upd-old" & vbTab & Staged & vbLf)
        Assert.Equal(Program.AppliedOk, Updater("/recover").Code)
        Assert.Equal("old program", File.ReadAllText(Target))
        Assert.False(File.Exists(Path.Combine(Install, "Update", "journal.txt")))
    End Sub

    <Fact>
    Public Sub ListSignedByAnotherKeyIsRejected()
        ' The list is re-signed with a fresh key that does not match the /publickey passed to the
        ' Updater.
        Site("/list.json.sig") = Encoding.ASCII.GetBytes(UpdateSigning.Sign(Site("/list.json"), MadeKey()))
        Dim Answer = Updater("/check")
        Assert.Equal(CInt(UpdateOutcome.Rejected), Answer.Code)
        Assert.Contains("RESULT|Rejected|UNSIGNED:", Answer.Said)
        ' The list is rejected before any zip is fetched.
        Assert.DoesNotContain("/program.zip", Asked)
    End Sub

End Class
