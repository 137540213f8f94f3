Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

''' <summary>
''' Looks on a website for a newer Setup of Desktop Minder and, when one is
''' found, downloads it so the program can run it and end itself.
'''
''' A small description is put on the website beside the Setup.  It is read
''' to learn which version is on the website.  Only when that version is newer
''' is the Setup downloaded, checked against its checksum, and run.
'''
''' The description is the program's key with ".json" after it.  The website
''' address is changed in one place, SetupUpdates.BaseAddress, so every program
''' that uses this file looks on the same website.
''' </summary>
Public NotInheritable Class SetupUpdates

    ' --- The one place the website address lives ---
    Public Shared Property BaseAddress As String = "https://downloads.example/Updates/"

    ' --- Tunables.  Progress is reported through the Progress action on
    '     DownloadAsync. ---
    Public Shared Property CheckTimeout As TimeSpan = TimeSpan.FromSeconds(8)

    ' Same meaning as in UpdateCheck.PublicKey; set by the hosting program
    ' at start-up or not at all.
    Public Shared Property PublicKey As String = ""

    ' After this much quiet while the Setup file is being taken the download
    ' is given up, so a website that goes quiet cannot hang anyone's run.
    Public Shared Property StallTimeout As TimeSpan = TimeSpan.FromSeconds(30)

    ' The place where a downloaded Setup is set.  Old copies of it are
    ' cleaned away as time goes on.
    Public Shared Property DownloadRoot As String = _
        Path.Combine(Path.GetTempPath(), "Norbenia Updates")

    ' The description is small; the Setup may be far bigger.
    Private Const MaxManifestBytes As Integer = 65536
    Private Const MaxSetupBytes As Long = 1024L * 1024L * 1024L

    Private Shared ReadOnly Web As HttpClient = Made()

    Private Shared Function Made() As HttpClient
        Dim Client As New HttpClient() With {
            .Timeout = Timeout.InfiniteTimeSpan
        }
        Client.DefaultRequestHeaders.UserAgent.ParseAdd("NorbeniaSetupUpdates/1.0")
        ' Every check asks the website for the version as it is now, so a
        ' file written an hour ago is not tried again and again.
        Client.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue() With {
            .NoCache = True
        }
        Return Client
    End Function

    Private Sub New()
    End Sub

    ' The address of the small description for the program whose key is
    ' Key, on the website at BaseAddress.
    ' Returns Nothing when that is not a usable address.
    Public Shared Function ManifestAddress(Key As String) As Uri
        Try
            If String.IsNullOrWhiteSpace(Key) OrElse
               Key.IndexOfAny({"/"c, "\"c, ":"c, "?"c, "#"c, "."c, " "c}) >= 0 Then Return Nothing

            Dim WebSite As String = If(BaseAddress, "").Trim()
            If WebSite = "" Then Return Nothing
            If Not WebSite.EndsWith("/", StringComparison.Ordinal) Then WebSite &= "/"

            Dim Built As Uri = Nothing
            If Not Uri.TryCreate(WebSite & Uri.EscapeDataString(Key) & ".json",
                                 UriKind.Absolute, Built) Then Return Nothing

            If Built.Scheme = Uri.UriSchemeHttps OrElse
               (Built.Scheme = Uri.UriSchemeHttp AndAlso Built.IsLoopback) Then Return Built
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ' Reads the website's version for the program whose key is Key, and asks
    ' whether it is newer than the version HaveVersion found at HaveBuiltUtc.
    Public Shared Function CheckAsync(Key As String,
                                      HaveVersion As String,
                                      HaveBuiltUtc As DateTime,
                                      Optional Token As CancellationToken = Nothing) _
                                      As Task(Of UpdateAnswer)
        Return Task.Run(Function() Looking(Key, HaveVersion, HaveBuiltUtc, Token))
    End Function

    Private Shared Function Answer(State As UpdateState, Offered As UpdateManifest,
                                   Detail As String) As UpdateAnswer
        Return New UpdateAnswer(State, Offered, Detail)
    End Function

    ' Downloads the Setup the Offer describes; Progress reports bytes taken
    ' and bytes to come, and may be Nothing.
    Public Shared Function DownloadAsync(Offer As UpdateManifest,
                                         Progress As Action(Of Long, Long),
                                         Optional Token As CancellationToken = Nothing) _
                                         As Task(Of SetupDownload)
        Return Task.Run(Function() Fetching(Offer, Progress, Token))
    End Function

    Private Shared Function Failure(Offer As UpdateManifest, Problem As String) _
        As SetupDownload
        Return New SetupDownload(Offer, "", False, Problem)
    End Function

    Private Shared Sub Report(Progress As Action(Of Long, Long), Done As Long, Total As Long)
        Try
            If Progress IsNot Nothing Then Progress(Done, Total)
        Catch
        End Try
    End Sub

    ' Removes whatever a download left behind; anything may be there, and a
    ' download already off disk or in use is no reason to stop.
    Private Shared Sub Discard(Folder As String)
        Try
            If Folder <> "" AndAlso Directory.Exists(Folder) Then _
                Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

    ' Removes the folders of downloads nothing kept, that a run could not
    ' remove for being in use, once they are clearly done with.
    Private Shared Sub TidyOld()
        Try
            If Not Directory.Exists(DownloadRoot) Then Return
            For Each Folder In Directory.GetDirectories(DownloadRoot)
                If DateTime.UtcNow - Directory.GetCreationTimeUtc(Folder) > TimeSpan.FromDays(3) Then _
                    Discard(Folder)
            Next
        Catch
        End Try
    End Sub

    ' The SHA-256 checksum of the file at FullPath, in lower-case hex, to
    ' match the figure on the website.  Empty when it could not be read.
    Public Shared Function Sha256Of(FullPath As String) As String
        Try
            Using Stream As FileStream = File.OpenRead(FullPath)
                Using Hasher As SHA256 = SHA256.Create()
                    Return Convert.ToHexString(Hasher.ComputeHash(Stream)).ToLowerInvariant()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ' The way the Setup is started.  With a delay it is started by a hidden
    ' command line after a short wait, which lets this program end before the
    ' Setup runs; otherwise it is started directly.
    Public Shared Function LaunchCommand(SetupFile As String,
                                         DelaySeconds As Integer) As ProcessStartInfo
        If DelaySeconds > 0 AndAlso SetupFile.IndexOfAny({"&"c, "%"c, "^"c, """"c, "|"c, "<"c, ">"c}) < 0 Then
            Return New ProcessStartInfo("cmd.exe",
                "/c ping -n " & (DelaySeconds + 1) & " 127.0.0.1 >nul & start """" """ & SetupFile & """") With {
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
        End If
        Return New ProcessStartInfo(SetupFile) With {
            .UseShellExecute = True,
            .WorkingDirectory = Path.GetDirectoryName(SetupFile)
        }
    End Function

    ' Runs the Setup that was downloaded.  When False, Why says why, and the
    ' program goes on running.  The Setup is checked against its checksum
    ' once more before it is run, in case something in the place where it
    ' was put has been changed since.
    Public Shared Function StartSetup(Download As SetupDownload,
                                      DelaySeconds As Integer,
                                      ByRef Why As String) As Boolean
        Why = ""
        Try
            If Download Is Nothing OrElse Not Download.Ok OrElse
                Not File.Exists(Download.SetupFile) Then
                Why = "The Setup is no longer where it was downloaded to."
                Return False
            End If
            If Download.Checked AndAlso
                Not String.Equals(Sha256Of(Download.SetupFile), Download.Manifest.Sha256,
                                  StringComparison.OrdinalIgnoreCase) Then
                Why = "The Setup that was downloaded has changed since it was checked, so it was not run."
                Return False
            End If
            Process.Start(LaunchCommand(Download.SetupFile, DelaySeconds))
            Return True
        Catch Ex As Exception
            Why = "Setup could not be started: " & Ex.Message
            Return False
        End Try
    End Function

    Private NotInheritable Class SmallFile
        Public Status As HttpStatusCode
        Public Body As Byte()
        Public Landed As Uri
        Public TooBig As Boolean
    End Class

    ' --- The check, written the way UpdateCheck writes it, but with no
    '     download at the end of it. ---
    Private Shared Async Function Looking(Key As String, HaveVersion As String,
                                          HaveBuiltUtc As DateTime,
                                          Token As CancellationToken) As Task(Of UpdateAnswer)
        Dim Address As Uri = ManifestAddress(Key)
        If Address Is Nothing Then _
            Return Answer(UpdateState.Unreadable, Nothing, "the update address is not usable")

        Try
            Using Source As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
                Source.CancelAfter(CheckTimeout)

                Dim Found As SmallFile = Await FetchSmall(Address, Source.Token).ConfigureAwait(False)
                If Found.Status = HttpStatusCode.NotFound OrElse
                    Found.Status = HttpStatusCode.Gone Then _
                    Return Answer(UpdateState.NotPosted, Nothing,
                                  "the website has no file at " & Address.AbsoluteUri)
                If Found.Body Is Nothing Then _
                    Return Answer(UpdateState.Unreachable, Nothing,
                                  "the website answered " & CType(Found.Status, Integer))
                If Found.TooBig Then _
                    Return Answer(UpdateState.Unreadable, Nothing,
                                  "the file is far bigger than an update file")

                Dim Key2 = If(PublicKey, "").Trim()
                If Key2 <> "" Then
                    Dim Beside As SmallFile =
                        Await FetchSmall(UpdateSigning.SignatureAddress(Found.Landed),
                                         Source.Token).ConfigureAwait(False)
                    If Beside.Body Is Nothing OrElse Beside.TooBig Then _
                        Return Answer(UpdateState.Unsigned, Nothing,
                                      "the website has no signature beside " & Found.Landed.AbsoluteUri &
                                      " (it answered " & CType(Beside.Status, Integer) & ")")
                    If Not UpdateSigning.Verify(Found.Body, Beside.Body, Key2) Then _
                        Return Answer(UpdateState.Unsigned, Nothing,
                                      "the signature beside " & Found.Landed.AbsoluteUri &
                                      " is not the author's signature of it")
                End If

                Dim Complaint As String = ""
                Dim Offered As UpdateManifest =
                    UpdateManifest.Parse(Encoding.UTF8.GetString(Found.Body).TrimStart(ChrW(65279)),
                                         Found.Landed, Complaint)
                If Offered Is Nothing Then _
                    Return Answer(UpdateState.Unreadable, Nothing, Complaint)

                If Offered.IsNewerThan(HaveVersion, HaveBuiltUtc) Then _
                    Return Answer(UpdateState.Newer, Offered,
                                  "version " & Offered.Version & " is newer")
                Return Answer(UpdateState.Current, Offered,
                              "version " & Offered.Version & " is no newer")
            End Using
        Catch ex As OperationCanceledException
            Return Answer(UpdateState.Unreachable, Nothing,
                          If(Token.IsCancellationRequested, "cancelled",
                             "the website did not answer in time"))
        Catch ex As Exception
            Return Answer(UpdateState.Unreachable, Nothing, ex.GetType().Name & ": " & ex.Message)
        End Try
    End Function

    Private Shared Async Function FetchSmall(Address As Uri, Token As CancellationToken) _
        As Task(Of SmallFile)
        Dim Found As New SmallFile()
        If Address Is Nothing Then Return Found
        Using Response As HttpResponseMessage =
            Await Web.GetAsync(Address, HttpCompletionOption.ResponseHeadersRead, Token).ConfigureAwait(False)
            Found.Status = Response.StatusCode
            If Not Response.IsSuccessStatusCode Then Return Found
            Found.Landed = Response.RequestMessage.RequestUri
            Dim Said As Long? = Response.Content.Headers.ContentLength
            If Said.HasValue AndAlso Said.Value > MaxManifestBytes Then
                Found.Body = Array.Empty(Of Byte)()
                Found.TooBig = True
                Return Found
            End If
            Dim Taken As Byte() = New Byte(MaxManifestBytes) {}
            Dim Filled As Integer = 0
            Using Stream As Stream = Await Response.Content.ReadAsStreamAsync(Token).ConfigureAwait(False)
                Do While Filled < Taken.Length
                    Dim Big As Integer = Await Stream.ReadAsync(Taken, Filled, Taken.Length - Filled, Token).ConfigureAwait(False)
                    If Big = 0 Then Exit Do
                    Filled += Big
                Loop
            End Using
            If Filled > MaxManifestBytes Then
                Found.Body = Array.Empty(Of Byte)()
                Found.TooBig = True
                Return Found
            End If
            Found.Body = Taken.Take(Filled).ToArray()
        End Using
        Return Found
    End Function

    ' --- Downloading the Setup and checking it ---
    Private Shared Async Function Fetching(Offer As UpdateManifest,
                                           Progress As Action(Of Long, Long),
                                           Token As CancellationToken) As Task(Of SetupDownload)
        If Offer Is Nothing Then _
            Return Failure(Nothing, "There is nothing to download.")

        Dim Taken As String = ""
        Dim Keep As Boolean = False

        Try
            TidyOld()

            Taken = Path.Combine(DownloadRoot, Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Taken)
            Dim ProtoFile As String = Path.Combine(Taken, Offer.SetupName)

            Using Source As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
                Source.CancelAfter(StallTimeout)

                Using Response As HttpResponseMessage =
                    Await Web.GetAsync(Offer.SetupAddress, HttpCompletionOption.ResponseHeadersRead,
                                       Source.Token).ConfigureAwait(False)
                    If Not Response.IsSuccessStatusCode Then _
                        Return Failure(Offer, "The website would not send the Setup (it answered " &
                                          CType(Response.StatusCode, Integer) & ").")
                    Dim Landed As Uri = Response.RequestMessage.RequestUri
                    If Landed.Scheme <> Offer.SetupAddress.Scheme OrElse
                        Landed.Port <> Offer.SetupAddress.Port OrElse
                        Not String.Equals(Landed.Host, Offer.SetupAddress.Host,
                                          StringComparison.OrdinalIgnoreCase) Then _
                        Return Failure(Offer, "The website sent the download somewhere else, " &
                                          "so it was not taken.")
                    Dim GivesSize As Long = Response.Content.Headers.ContentLength.GetValueOrDefault()
                    If GivesSize > MaxSetupBytes Then _
                        Return Failure(Offer, "The Setup is far bigger than expected, " &
                                          "so it was not taken.")
                    If Offer.Size > 0 AndAlso GivesSize > 0 AndAlso GivesSize <> Offer.Size Then _
                        Return Failure(Offer, "The Setup on the website is not the size it was " &
                                          "said to be, so it was not taken.")
                    If GivesSize = 0 Then GivesSize = Offer.Size

                    Dim Done As Long = 0
                    Dim LastShown As Long = Environment.TickCount64
                    Using Hasher As IncrementalHash =
                        IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                        Using Stream As Stream = Await Response.Content.ReadAsStreamAsync(Source.Token).ConfigureAwait(False)
                            Using Output As New FileStream(ProtoFile, FileMode.CreateNew,
                                                            FileAccess.Write, FileShare.None, 81920, True)
                                Dim Filled As Byte() = New Byte(81919) {}
                                Do
                                    Source.CancelAfter(StallTimeout)
                                    Dim Big As Integer = Await Stream.ReadAsync(Filled, 0, Filled.Length, Source.Token).ConfigureAwait(False)
                                    If Big = 0 Then Exit Do
                                    Hasher.AppendData(Filled, 0, Big)
                                    Await Output.WriteAsync(Filled, 0, Big, Source.Token).ConfigureAwait(False)
                                    Done += Big
                                    If Done > MaxSetupBytes Then _
                                        Return Failure(Offer, "The Setup is far bigger than expected, " &
                                                           "so it was not taken.")
                                    If Environment.TickCount64 - LastShown >= 120 Then
                                        LastShown = Environment.TickCount64
                                        Report(Progress, Done, GivesSize)
                                    End If
                                Loop
                                Await Output.FlushAsync(Source.Token).ConfigureAwait(False)
                            End Using
                        End Using
                        If (GivesSize > 0 AndAlso Done <> GivesSize) OrElse Done = 0 Then _
                            Return Failure(Offer, "The download stopped short, so the Setup was not kept.")
                        Dim Shown As String = Convert.ToHexString(Hasher.GetHashAndReset()).ToLowerInvariant()
                        If Offer.Sha256 <> "" AndAlso Shown <> Offer.Sha256 Then _
                            Return Failure(Offer, "The download does not match the checksum the " &
                                              "website gives for it, so it was thrown away and " &
                                              "not run.")
                        Report(Progress, Done, Done)
                        Keep = True
                        Return New SetupDownload(Offer, ProtoFile, Offer.Sha256 <> "", "")
                    End Using
                End Using
            End Using
        Catch ex As OperationCanceledException
            Return Failure(Offer, If(Token.IsCancellationRequested,
                                     "The download was cancelled.",
                                     "The website stopped sending the Setup, so the download " &
                                     "was given up."))
        Catch ex As Exception
            Return Failure(Offer, "The Setup could not be downloaded: " & ex.Message)
        Finally
            If Not Keep Then Discard(Taken)
        End Try
    End Function

End Class
