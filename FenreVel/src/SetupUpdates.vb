Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Looks for and fetches new Norbenia Setup builds posted on our own website.
''' Each kind of build has a JSON manifest file named after its key under the website address. The manifest
''' gives the address, size and checksum of the new Setup, and the update is fetched from there.
''' </summary>
Public NotInheritable Class SetupUpdates

    ''' <summary>The address of our hosted updates folder.</summary>
    Public Shared Property BaseAddress As String = "https://downloads.example/Updates/"

    ''' <summary>How long to wait for the website when checking for a newer build.</summary>
    Public Shared Property CheckTimeout As TimeSpan = TimeSpan.FromSeconds(8)

    ''' <summary>The public key that the update files must be signed with. When it is empty, signatures are not checked.</summary>
    Public Shared Property PublicKey As String = ""

    ''' <summary>
    ''' How long the download of the new Setup may stall without a single byte of it.
    ''' </summary>
    Public Shared Property StallTimeout As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary>Where new Setups are downloaded to, each download in its own folder underneath.</summary>
    Public Shared Property DownloadRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "Norbenia Updates")

    ' A manifest file is only a small thing, not more than 64 KB; anything past that is not ours.
    Private Const MaxManifestBytes As Integer = 64 * 1024

    ' A new Setup is not more than 1 GB in size; anything beyond that is not taken.
    Private Const MaxSetupBytes As Long = 1073741824

    ' One web client for the whole app. No time limit of its own (the check and stall limits are given to every call).
    Private Shared ReadOnly Web As HttpClient = Made()

    Private Shared Function Made() As HttpClient

        Dim Client As New HttpClient() With {.Timeout = Threading.Timeout.InfiniteTimeSpan}

        Client.DefaultRequestHeaders.UserAgent.ParseAdd("NorbeniaSetupUpdates/1.0")
        Client.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue With {.NoCache = True}

        Return Client

    End Function

    ''' <summary>
    ''' Turns a key, such as "Stable" or "Beta", into the address of its manifest file on the website.
    ''' Returns Nothing when the key or the address is not usable.
    ''' </summary>
    Public Shared Function ManifestAddress(Key As String) As Uri

        Try

            If String.IsNullOrWhiteSpace(Key) Then Return Nothing
            ' A key is only a name, never a path like "../Other".
            If Key.IndexOfAny({"/"c, "\"c, ":"c, "?"c, "#"c, "."c, " "c}) >= 0 Then Return Nothing

            Dim AddressFolder = If(BaseAddress, "").Trim()
            If AddressFolder = "" Then Return Nothing

            ' The address always ends with "/" no matter what was put in to it.
            If Not AddressFolder.EndsWith("/", StringComparison.Ordinal) Then AddressFolder &= "/"

            Dim Address As Uri = Nothing
            If Not Uri.TryCreate(AddressFolder & Uri.EscapeDataString(Key) & ".json", UriKind.Absolute, Address) Then Return Nothing

            ' Only https, or plain http to this computer for tests.
            If Address.Scheme = Uri.UriSchemeHttps OrElse (Address.Scheme = Uri.UriSchemeHttp AndAlso Address.IsLoopback) Then Return Address
            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Checks whether a newer build has been posted under the given key. Every outcome is described in the answer.
    ''' The token cancels the check.
    ''' </summary>
    Public Shared Function CheckAsync(Key As String, HaveVersion As String, HaveBuiltUtc As Date, Optional Token As Threading.CancellationToken = Nothing) As Task(Of UpdateAnswer)

        Return Task.Run(Function() Looking(Key, HaveVersion, HaveBuiltUtc, Token))

    End Function

    Private Shared Function Answer(State As UpdateState, Offered As UpdateManifest, Detail As String) As UpdateAnswer

        Return New UpdateAnswer(State, Offered, Detail)

    End Function

    ''' <summary>
    ''' Downloads the new Setup that a check offered, into a folder of its own. The size and the checksum the manifest
    ''' gives are checked, and a download that fails any check is thrown away.
    ''' </summary>
    Public Shared Function DownloadAsync(Offer As UpdateManifest, Progress As Action(Of Long, Long), Optional Token As Threading.CancellationToken = Nothing) As Task(Of SetupDownload)

        Return Task.Run(Function() Fetching(Offer, Progress, Token))

    End Function

    Private Shared Function Failure(Offer As UpdateManifest, Problem As String) As SetupDownload

        Return New SetupDownload(Offer, "", False, Problem)

    End Function

    Private Shared Sub Report(Progress As Action(Of Long, Long), Done As Long, Total As Long)

        Try

            Progress?.Invoke(Done, Total)

        Catch ex As Exception

            ' A failing progress handler must never stop the download.

        End Try

    End Sub

    Private Shared Sub Discard(Folder As String)

        Try

            If Folder = "" OrElse Not IO.Directory.Exists(Folder) Then Return
            IO.Directory.Delete(Folder, True)

        Catch ex As Exception

            ' It will be taken at the next start.

        End Try

    End Sub

    ' Removes the folders of downloads that are older than three days.
    Private Shared Sub TidyOld()

        Try

            If Not IO.Directory.Exists(DownloadRoot) Then Return

            For Each Folder In IO.Directory.GetDirectories(DownloadRoot)
                If Date.UtcNow - IO.Directory.GetCreationTimeUtc(Folder) > TimeSpan.FromDays(3) Then Discard(Folder)
            Next

        Catch ex As Exception

            ' The next start tries again.

        End Try

    End Sub

    ''' <summary>The SHA-256 of a file on disk as lowercase hex, or "" when it cannot be read.</summary>
    Public Shared Function Sha256Of(FullPath As String) As String

        Try

            Using File = IO.File.OpenRead(FullPath), Hasher As SHA256 = SHA256.Create()
                Return BitConverter.ToString(Hasher.ComputeHash(File)).Replace("-", "").ToLowerInvariant()
            End Using

        Catch ex As Exception

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' How the new Setup is started. With a delay, a hidden command window waits that many seconds first, so that the
    ''' running app has time to close before the Setup starts.
    ''' </summary>
    Public Shared Function LaunchCommand(SetupFile As String, DelaySeconds As Integer) As ProcessStartInfo

        If DelaySeconds > 0 AndAlso SetupFile.IndexOfAny({"&"c, "%"c, "^"c, """"c, "|"c, "<"c, ">"c}) < 0 Then
            Return New ProcessStartInfo("cmd.exe", "/c ping -n " & (DelaySeconds + 1) & " 127.0.0.1 >nul & start """" """ & SetupFile & """") With {
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
        End If

        ' No delay: the Setup is started directly.
        Return New ProcessStartInfo(SetupFile) With {
            .UseShellExecute = True,
            .WorkingDirectory = IO.Path.GetDirectoryName(SetupFile)
        }

    End Function

    ' Starts the new Setup that was downloaded, optionally after a delay.
    Public Shared Function StartSetup(Download As SetupDownload, DelaySeconds As Integer, ByRef Why As String) As Boolean

        Why = ""

        Try

            If Download Is Nothing OrElse Not Download.Ok OrElse Not IO.File.Exists(Download.SetupFile) Then
                Why = "The Setup is no longer where it was downloaded to."
                Return False
            End If

            ' Do not start it when the Setup on disk no longer matches the checksum it was checked against.
            If Download.Checked AndAlso Not String.Equals(Sha256Of(Download.SetupFile), Download.Manifest.Sha256, StringComparison.OrdinalIgnoreCase) Then
                Why = "The Setup that was downloaded has changed since it was checked, so it was not run."
                Return False
            End If

            Process.Start(LaunchCommand(Download.SetupFile, DelaySeconds))
            Return True

        Catch ex As Exception

            Why = "Setup could not be started: " & ex.Message
            Return False

        End Try

    End Function

    Private NotInheritable Class SmallFile

        Public Status As HttpStatusCode

        ' The bytes of the file, or Nothing when none was received.
        Public Body As Byte()

        ' The address the file came from in the end (after redirects).
        Public Landed As Uri

        ' The file was bigger than a small file may be.
        Public TooBig As Boolean

    End Class

    Private Shared Async Function Looking(Key As String, HaveVersion As String, HaveBuiltUtc As Date, Token As Threading.CancellationToken) As Task(Of UpdateAnswer)

        Dim Address = ManifestAddress(Key)
        If Address Is Nothing Then Return Answer(UpdateState.Unreadable, Nothing, "the update address is not usable")

        Try

            Using Timer = Threading.CancellationTokenSource.CreateLinkedTokenSource(Token)

                Timer.CancelAfter(CheckTimeout)

                Dim File = Await FetchSmall(Address, Timer.Token).ConfigureAwait(False)

                If File.Status = HttpStatusCode.NotFound OrElse File.Status = HttpStatusCode.Gone Then
                    Return Answer(UpdateState.NotPosted, Nothing, "the website has no file at " & Address.AbsoluteUri)
                ElseIf File.Body Is Nothing Then
                    Return Answer(UpdateState.Unreachable, Nothing, "the website answered " & CInt(File.Status))
                ElseIf File.TooBig Then
                    Return Answer(UpdateState.Unreadable, Nothing, "the file is far bigger than an update file")
                End If

                ' When a public key is set, the manifest must have a valid signature in the file beside it.
                Dim Pin = If(PublicKey, "").Trim()
                If Pin <> "" Then

                    Dim Mark = Await FetchSmall(UpdateSigning.SignatureAddress(File.Landed), Timer.Token).ConfigureAwait(False)

                    If Mark.Body Is Nothing OrElse Mark.TooBig Then
                        Return Answer(UpdateState.Unsigned, Nothing,
                                      "the website has no signature beside " & File.Landed.AbsoluteUri & " (it answered " & CInt(Mark.Status) & ")")
                    ElseIf Not UpdateSigning.Verify(File.Body, Mark.Body, Pin) Then
                        Return Answer(UpdateState.Unsigned, Nothing,
                                      "the signature beside " & File.Landed.AbsoluteUri & " is not the author's signature of it")
                    End If

                End If

                Dim Problem = ""
                Dim Offered = UpdateManifest.Parse(Encoding.UTF8.GetString(File.Body).TrimStart(ChrW(&HFEFF)), File.Landed, Problem)

                If Offered Is Nothing Then Return Answer(UpdateState.Unreadable, Nothing, Problem)
                If Offered.IsNewerThan(HaveVersion, HaveBuiltUtc) Then Return Answer(UpdateState.Newer, Offered, "version " & Offered.Version & " is newer")

                Return Answer(UpdateState.Current, Offered, "version " & Offered.Version & " is no newer")

            End Using

        Catch ex As OperationCanceledException

            Return Answer(UpdateState.Unreachable, Nothing, If(Token.IsCancellationRequested, "cancelled", "the website did not answer in time"))

        Catch ex As Exception

            Return Answer(UpdateState.Unreachable, Nothing, ex.GetType().Name & ": " & ex.Message)

        End Try

    End Function

    Private Shared Async Function FetchSmall(Address As Uri, Token As Threading.CancellationToken) As Task(Of SmallFile)

        Dim File As New SmallFile()

        If Address Is Nothing Then Return File

        Using Answer = Await Web.GetAsync(Address, HttpCompletionOption.ResponseHeadersRead, Token).ConfigureAwait(False)

            File.Status = Answer.StatusCode
            If Not Answer.IsSuccessStatusCode Then Return File

            File.Landed = Answer.RequestMessage.RequestUri

            ' A manifest is a few lines of text; anything bigger is not read in full.
            Dim Size As Long? = Answer.Content.Headers.ContentLength
            If Size.HasValue AndAlso Size.Value > MaxManifestBytes Then
                File.Body = Array.Empty(Of Byte)()
                File.TooBig = True
                Return File
            End If

            Dim Buffer(0 To MaxManifestBytes) As Byte
            Dim FileFilled = 0

            Using Grab = Await Answer.Content.ReadAsStreamAsync().ConfigureAwait(False)
                Do While FileFilled < Buffer.Length
                    Dim Bit = Await Grab.ReadAsync(Buffer, FileFilled, Buffer.Length - FileFilled, Token).ConfigureAwait(False)
                    If Bit = 0 Then Exit Do
                    FileFilled += Bit
                Loop
            End Using

            If FileFilled > MaxManifestBytes Then
                File.Body = Array.Empty(Of Byte)()
                File.TooBig = True
                Return File
            End If

            File.Body = Buffer.Take(FileFilled).ToArray()
            Return File

        End Using

    End Function

    Private Shared Async Function Fetching(Offer As UpdateManifest, Progress As Action(Of Long, Long), Token As Threading.CancellationToken) As Task(Of SetupDownload)

        If Offer Is Nothing Then Return Failure(Nothing, "There is nothing to download.")

        Dim Folder = ""
        Dim Completed = False

        Try

            TidyOld()
            Folder = IO.Path.Combine(DownloadRoot, Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(Folder)

            Dim Kept = IO.Path.Combine(Folder, Offer.SetupName)

            Using Timer = Threading.CancellationTokenSource.CreateLinkedTokenSource(Token)

                Timer.CancelAfter(StallTimeout)

                Using Answer = Await Web.GetAsync(Offer.SetupAddress, HttpCompletionOption.ResponseHeadersRead, Timer.Token).ConfigureAwait(False)

                    If Not Answer.IsSuccessStatusCode Then Return Failure(Offer, "The website would not send the Setup (it answered " & CInt(Answer.StatusCode) & ").")

                    Dim Comes = Answer.RequestMessage.RequestUri

                    ' Not from another place than the manifest gave:
                    If Comes.Scheme <> Offer.SetupAddress.Scheme OrElse Comes.Port <> Offer.SetupAddress.Port OrElse
                        Not String.Equals(Comes.Host, Offer.SetupAddress.Host, StringComparison.OrdinalIgnoreCase) Then Return Failure(Offer, "The website sent the download somewhere else, so it was not taken.")

                    Dim Size As Long = Answer.Content.Headers.ContentLength.GetValueOrDefault()

                    ' The size must be within the limit and match the size the manifest gives.
                    If Size > MaxSetupBytes Then Return Failure(Offer, "The Setup is far bigger than expected, so it was not taken.")
                    If Offer.Size > 0 AndAlso Size > 0 AndAlso Size <> Offer.Size Then Return Failure(Offer, "The Setup on the website is not the size it was said to be, so it was not taken.")

                    ' Without a length from the website, the size the manifest gives is the total.
                    If Size = 0 Then Size = Offer.Size

                    Dim Filled As Long = 0
                    Dim Shown As Long = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond

                    Using HashWork As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)

                        Using Grab = Await Answer.Content.ReadAsStreamAsync().ConfigureAwait(False)

                            Using Collect As New IO.FileStream(Kept, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 81920, True)

                                Dim Parcel(0 To 81919) As Byte

                                Do

                                    Timer.CancelAfter(StallTimeout)

                                    Dim Bit = Await Grab.ReadAsync(Parcel, 0, Parcel.Length, Timer.Token).ConfigureAwait(False)
                                    If Bit = 0 Then Exit Do

                                    ' We hash and write the same bytes so that the hash is surely of the file that was kept.
                                    HashWork.AppendData(Parcel, 0, Bit)
                                    Await Collect.WriteAsync(Parcel, 0, Bit, Timer.Token).ConfigureAwait(False)

                                    Filled += Bit
                                    If Filled > MaxSetupBytes Then Return Failure(Offer, "The Setup is far bigger than expected, so it was not taken.")
                                    If DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond - Shown < 120 Then Continue Do

                                    Shown = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond
                                    Report(Progress, Filled, Size)

                                Loop

                                Await Collect.FlushAsync(Timer.Token).ConfigureAwait(False)

                            End Using

                        End Using

                        ' The download must be as long as was said, and not empty.
                        If (Size > 0 AndAlso Filled <> Size) OrElse Filled = 0 Then Return Failure(Offer, "The download stopped short, so the Setup was not kept.")

                        Dim Calculated = BitConverter.ToString(HashWork.GetHashAndReset()).Replace("-", "").ToLowerInvariant()

                        If Offer.Sha256 <> "" AndAlso Calculated <> Offer.Sha256 Then Return Failure(Offer, "The download does not match the checksum the website gives for it, so it was thrown away and not run.")

                        Report(Progress, Filled, Filled)
                        Completed = True

                        Return New SetupDownload(Offer, Kept, Offer.Sha256 <> "", "")

                    End Using

                End Using

            End Using

        Catch ex As OperationCanceledException

            Return Failure(Offer, If(Token.IsCancellationRequested, "The download was cancelled.", "The website stopped sending the Setup, so the download was given up."))

        Catch ex As Exception

            Return Failure(Offer, "The Setup could not be downloaded: " & ex.Message)

        Finally

            ' A download that is not complete has no place on the disk.
            If Not Completed Then Discard(Folder)

        End Try

    End Function

End Class
