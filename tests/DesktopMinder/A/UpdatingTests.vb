Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports DesktopMinder
Imports FenreVel
Imports Org.BouncyCastle.Asn1.Nist
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Utilities
Imports Xunit

''' <summary>
''' Desktop Minder's own update check (job J4): Check Now runs the real Updater beside the
''' program against a signed list of pieces served on 127.0.0.1, and asks about what it found.
''' </summary>
Public Class UpdatingTests

    Private ReadOnly Site As New Dictionary(Of String, Byte())

    ''' <summary>A plain HTTP server on a socket, answering with Site.</summary>
    Private Sub Serve(Listener As TcpListener)
        Do
            Dim Client As TcpClient
            Try
                Client = Listener.AcceptTcpClient()
            Catch
                Return
            End Try
            Using Client
                Dim Stream As NetworkStream = Client.GetStream()
                Dim Reader As New StreamReader(Stream, Encoding.ASCII)
                Dim Asking As String = Reader.ReadLine().Split(" "c)(1)
                Do While Reader.ReadLine() <> ""
                Loop
                Dim Body As Byte() = Nothing
                Dim Found As Boolean = Site.TryGetValue(Asking, Body)
                If Not Found Then Body = {}
                Dim Head As Byte() = Encoding.ASCII.GetBytes(If(Found, "HTTP/1.1 200 OK", "HTTP/1.1 404 Not Found") & vbCrLf &
                                                            "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Stream.Write(Head, 0, Head.Length)
                Stream.Write(Body, 0, Body.Length)
            End Using
        Loop
    End Sub

    Private Shared Function Hex(Bytes As Byte()) As String
        Return Net48.ToHexString(Net48.Sha256Data(Bytes)).ToLowerInvariant()
    End Function

    <Fact>
    Public Sub CheckNowRunsTheUpdaterAndAsksAboutTheNewPieces()
        Dim Curve = NistNamedCurves.GetByName("P-256")
        Dim D = New Org.BouncyCastle.Math.BigInteger(255, New SecureRandom()).Add(Org.BouncyCastle.Math.BigInteger.One)
        Dim Q = Curve.G.Multiply(D).Normalize()
        Dim Made As New ECParameters With {.Curve = ECCurve.NamedCurves.nistP256, .D = BigIntegers.AsUnsignedByteArray(32, D)}
        Made.Q.X = BigIntegers.AsUnsignedByteArray(32, Q.AffineXCoord.ToBigInteger())
        Made.Q.Y = BigIntegers.AsUnsignedByteArray(32, Q.AffineYCoord.ToBigInteger())
        Dim Key As New P256Ecdsa(Made)
        Dim Content As Byte() = Encoding.UTF8.GetBytes("new notes")
        Dim Zip As Byte()
        Using Kept As New MemoryStream()
            Using Pack As New ZipArchive(Kept, ZipArchiveMode.Create, True)
                Using Entry As Stream = Pack.CreateEntry("notes.txt").Open()
                    Entry.Write(Content, 0, Content.Length)
                End Using
            End Using
            Zip = Kept.ToArray()
        End Using
        Site("/list.json") = Encoding.UTF8.GetBytes("{""ListVersion"": 1, ""Version"": ""2.0.0"", ""Made"": ""2030-01-01T00:00:00Z"", ""Components"": [{""Name"": ""Notes"", ""Zip"": ""notes.zip"", ""ZipSize"": " & Zip.Length &
            ", ""ZipSha256"": """ & Hex(Zip) & """, ""Files"": [{""Path"": ""notes.txt"", ""Size"": " & Content.Length & ", ""Sha256"": """ & Hex(Content) & """, ""Written"": ""2030-01-01T00:00:00Z""}]}]}")
        Site("/list.json.sig") = Encoding.ASCII.GetBytes(UpdateSigning.Sign(Site("/list.json"), Key))
        Site("/notes.zip") = Zip
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Serving = Task.Run(Sub() Serve(Listener))
        Dim Asked As New List(Of String)
        Dim WasAsker = Updating.Asker
        Using Place As New Minder()
            Try
                Updating.LocalList = "http://127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port & "/list.json"
                Updating.LocalKey = UpdateSigning.PublicKeyText(Key)
                Updating.Asker = Function(Owner, Words)
                                     Asked.Add(Words)
                                     Return False
                                 End Function
                Preferences.UpdateMode = Preferences.UpdateWays.Asking
                Assert.Equal(Updating.Outcome.Declined, Minder.Done(Updating.Run(Nothing, False)))
                Assert.Equal("New pieces of Desktop Minder are on the website. Version 2.0.0: 1 piece (1 KB)" & vbCrLf & vbCrLf &
                             "Download them now? Nothing is changed until you restart to finish.", Asked.Single())
            Finally
                Updating.Asker = WasAsker
                Updating.LocalList = ""
                Updating.LocalKey = ""
                Listener.Stop()
                ' The Updater keeps its log in the folder it updates, the program's own.
                Try : Directory.Delete(Path.Combine(AppContext.BaseDirectory, "Update"), True) : Catch : End Try
            End Try
        End Using
    End Sub

End Class
