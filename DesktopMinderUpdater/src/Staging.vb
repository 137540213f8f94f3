' Stages an update of the installed program. It fetches the website's list of pieces and checks
' its signature against the build's public key. It then decides which components have changed,
' downloads and vets their zips, and unpacks them into a staging folder. RunAsync runs Looking on
' the thread pool, and Looking drives every step: FetchBytes gets the list and its signature,
' Needs judges each file, Download streams each zip, and ZipVetting inspects and extracts it. One
' shared HttpClient has no timeout of its own, so every time limit comes from a linked
' cancellation source. The result is a ReadyPlan written to the ready file only once all
' components have been staged.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public NotInheritable Class Staging

  ''' <summary>
  ''' ListTimeout is armed once and bounds the whole fetch of the list or its signature.
  ''' StallTimeout is re-armed before every read in Download, so it limits each silence between
  ''' chunks rather than a download's total time.
  ''' </summary>
  Public Shared Property ListTimeout As TimeSpan = TimeSpan.FromSeconds(15)
  Public Shared Property StallTimeout As TimeSpan = TimeSpan.FromSeconds(30)

  ''' <summary>
  ''' MaxListBytes caps the list and the signature. MaxZipBytes caps each zip both by its
  ''' Content-Length header and by the bytes actually counted.
  ''' </summary>
  Private Const MaxListBytes As Integer = 4 * 1024 * 1024
  Private Const MaxZipBytes As Long = 512 * 1024 * 1024
  Private Shared ReadOnly Web As HttpClient = Made()
  ''' <summary>
  ''' Slack is the tolerance Needs allows between an installed file's write time and the time the
  ''' list gives for it.
  ''' </summary>
  Private Shared ReadOnly Slack As TimeSpan = TimeSpan.FromSeconds(10)
  Private Sub New()
  End Sub

  Private Shared Function Made() As HttpClient
    ' The timeout is infinite because each call brings its own cancellation deadline; HttpClient's
    ' default 100-second limit would otherwise cut off long downloads.
    Dim Visitor As New HttpClient() With {.Timeout = Timeout.InfiniteTimeSpan}
    Visitor.DefaultRequestHeaders.UserAgent.ParseAdd("NorbeniaUpdater/1.0")
    ' no-cache asks any cache along the way for a fresh copy, so a stale list is not served in
    ' place of the current one.
    Visitor.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue() With {.NoCache = True}
    Return Visitor
  End Function

  Private Shared Sub Say(Options As UpdateOptions, Percent As Integer, Words As String)
    ' Any exception from the progress callback is swallowed, so a faulty handler cannot abort
    ' staging.
    Try
      If Options.Progress IsNot Nothing Then
        Options.Progress.Invoke(Percent, Words)
      End If
    Catch Ex As Exception
    End Try
  End Sub

  Public Shared Function RunAsync(Options As UpdateOptions) As Task(Of StageResult)
    Return Task.Run(Function() Looking(Options))
  End Function

  ''' <summary>
  ''' Reuses an earlier staged plan only when the ready file matches this list's Made and Version,
  ''' names at least one file, and every staged file exists with the listed size. Only sizes are
  ''' compared here, not hashes. Any exception, such as unreadable JSON, counts as nothing staged.
  ''' </summary>
  Private Shared Function StillWaiting(Place As Workplace, List As ComponentList) As ReadyPlan
    Try
      If Not File.Exists(Place.ReadyFile) Then Return Nothing
      Dim Plan As ReadyPlan = ReadyPlan.FromJson(File.ReadAllText(Place.ReadyFile))
      If Plan Is Nothing OrElse Plan.Made <> List.Made OrElse Plan.Version <> List.Version OrElse Plan.Files.Count = 0 Then
        Return Nothing
      End If
      For Each F As PlannedFile In Plan.Files
        Dim Staged As New FileInfo(Place.StagedPath(F.Path))
        If Not Staged.Exists OrElse Staged.Length <> F.Size Then
          Return Nothing
        End If
      Next
      Return Plan
    Catch Ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Used when downloaded content fails a check. The ready file and both folders are removed before
  ''' Rejected is reported, so nothing from the rejected download stays staged.
  ''' </summary>
  Private Shared Function Spoiled(Place As Workplace, Why As String) As StageResult
    ClearStage(Place)
    Place.Log("REJECTED: " & Why)
    Return New StageResult(UpdateOutcome.Rejected, Why, Nothing)
  End Function

  ''' <summary>
  ''' Each deletion has its own Try, so a failure on one still lets the others be attempted.
  ''' </summary>
  Public Shared Sub ClearStage(Place As Workplace)
    Try
      If File.Exists(Place.ReadyFile) Then File.Delete(Place.ReadyFile)
    Catch Ex As Exception
    End Try
    For Each Folder As String In {Place.Downloads, Place.Stage}
      Try
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
      Catch Ex As Exception
      End Try
    Next
  End Sub

  ''' <summary>
  ''' Returns False when the installed file's hash matches the list, and True when the hash comes
  ''' back empty. Otherwise the file is replaced only if it was not written after the listed time
  ''' plus Slack. Example: listed 12:00:00 and on disk at 12:00:08 gives 12:00:08 &lt;= 12:00:10, so
  ''' it is needed; on disk at 12:05 it is left alone. If the write time cannot be read, the file
  ''' counts as needed.
  ''' </summary>
  Private Shared Function Needs(Place As Workplace, State As InstallState, F As ListedFile, Token As CancellationToken) As Boolean
    Dim Held As String = Place.HashOfInstalled(State, F.Path, Token)
    If Held = F.Sha256 Then Return False
    If Held = "" Then Return True
    Try
      Return File.GetLastWriteTimeUtc(F.UnderFolder(Place.Install)) <= F.Written.Add(Slack)
    Catch Ex As Exception
      Return True
    End Try
  End Function

  ''' <summary>
  ''' 1572864 bytes gives "1.5 MB". 500 bytes, or even 0, gives "1 KB", because whole kilobytes are
  ''' floored and never shown below 1.
  ''' </summary>
  Private Shared Function Megabytes(Bytes As Long) As String
    If Bytes >= 1048576 Then Return (Bytes / 1048576.0).ToString("0.0") & " MB"
    Return Math.Max(1, CInt(Bytes \ 1024)).ToString() & " KB"
  End Function

  Private Shared Async Function Looking(Options As UpdateOptions) As Task(Of StageResult)
    Dim Place As New Workplace(Options.Install)
    Try
      Say(Options, 0, "Looking on the website for new pieces of Desktop Minder...")
      ' Without a key no signature can be checked, so the list is rejected before any network
      ' access.
      Dim Key As String = If(Options.PublicKey, "").Trim()
      If Key = "" Then
        Place.Log("REJECTED: this build carries no public key, so no list can be checked")
        Return New StageResult(UpdateOutcome.Rejected, "UNSIGNED: this build of the Updater carries no key to check the website's list with.", Nothing)
      End If
      Dim Where As Uri = Options.ListAddress
      ' With no list address configured, SetupUpdates is asked where the list lives. Its shared
      ' PublicKey is set first so its own answer is checked with the same key. NotPosted and
      ' Unreadable are reported as Unreachable, not Rejected.
      If Where Is Nothing Then
        SetupUpdates.PublicKey = Key
        Dim Answer As UpdateAnswer = Await SetupUpdates.CheckAsync(Options.Key, "0", Nothing, Options.Token).ConfigureAwait(False)
        Select Case Answer.State
          Case UpdateState.Unreachable
            Return New StageResult(UpdateOutcome.Unreachable, Answer.Detail, Nothing)
          Case UpdateState.NotPosted, UpdateState.Unreadable
            Return New StageResult(UpdateOutcome.Unreachable, Answer.Detail, Nothing)
          Case UpdateState.Unsigned
            Place.Log("REJECTED: " & Answer.Detail)
            Return New StageResult(UpdateOutcome.Rejected, "UNSIGNED: " & Answer.Detail, Nothing)
          Case Else
            Where = Answer.Offered.ComponentsAddress
            If Where Is Nothing Then
              Return New StageResult(UpdateOutcome.FullSetup, "The website offers the full Setup only.", Nothing)
            End If
        End Select
      End If
      Dim Bytes As Byte() = Await FetchBytes(Where, Options.Token).ConfigureAwait(False)
      If Bytes Is Nothing Then
        Return New StageResult(UpdateOutcome.Unreachable, "The website's list of pieces could not be fetched.", Nothing)
      End If
      ' The signature's address is derived from the list's address. Verification runs over the raw
      ' bytes before decoding, so the text parsed is exactly what was signed.
      Dim Signature As Byte() = Await FetchBytes(UpdateSigning.SignatureAddress(Where), Options.Token).ConfigureAwait(False)
      If Signature Is Nothing Then
        Place.Log("REJECTED: the website has no signature beside its list of pieces")
        Return New StageResult(UpdateOutcome.Rejected, "UNSIGNED: the website has no signature beside its list of pieces.", Nothing)
      End If
      If Not UpdateSigning.Verify(Bytes, Signature, Key) Then
        Place.Log("REJECTED: the signature beside the list of pieces is not the author's signature of it")
        Return New StageResult(UpdateOutcome.Rejected, "UNSIGNED: the signature beside the website's list of pieces is not the author's signature of it.", Nothing)
      End If
      ' The byte-order mark is stripped only after verification, since the signature covers the
      ' bytes as downloaded.
      Dim Text As String = Encoding.UTF8.GetString(Bytes).TrimStart(ChrW(&HFEFF))
      Dim Oops As String = ""
      Dim List As ComponentList = ComponentList.Parse(Text, Where, Oops)
      If List Is Nothing Then
        ' Parse errors that begin with "UNSAFE" count as rejection and are logged; any other parse
        ' error is treated like an unreachable website.
        If Oops.StartsWith("UNSAFE", StringComparison.Ordinal) Then
          Place.Log("REJECTED: " & Oops)
          Return New StageResult(UpdateOutcome.Rejected, Oops, Nothing)
        End If
        Return New StageResult(UpdateOutcome.Unreachable, "The website's list of pieces was not usable: " & Oops, Nothing)
      End If
      Dim State As InstallState = Place.LoadState()
      ' A list made before the last applied one is refused as NotNewer, which guards against
      ' rolling back. The check is skipped when either date is unset.
      If State.LastMade <> Date.MinValue AndAlso List.Made <> Date.MinValue AndAlso
      List.Made < State.LastMade Then
        Return New StageResult(UpdateOutcome.NotNewer, "The website's list is older than the last update applied.", Nothing)
      End If
      ' Built dates within one minute count as the same build. Example: with LastBuilt at 10:00,
      ' Built 9:58:30 is NotNewer; Built 10:00:40 is UpToDate and the stage is cleared; Built
      ' 10:01 or later goes on.
      If State.LastBuilt <> Date.MinValue AndAlso List.Built <> Date.MinValue Then
        If List.Built < State.LastBuilt.AddMinutes(-1) Then
          Return New StageResult(UpdateOutcome.NotNewer, "The website's pieces are older than the last update applied.", Nothing)
        ElseIf List.Built < State.LastBuilt.AddMinutes(1) Then
          ClearStage(Place)
          Return New StageResult(UpdateOutcome.UpToDate, "The website's pieces are the ones already applied; nothing built later.", Nothing)
        End If
      End If
      ' A component is needed if any one of its files is. Once one file is needed, the
      ' short-circuit skips hashing the rest. Progress fills 0–15%, updated every 25 files: 50 of
      ' 200 files gives 50*15\200 = 3.
      Dim Needed As New List(Of ListedComponent)()
      Dim Counted As Integer = 0
      Dim Looked As Integer = List.Components.Sum(Function(C) C.Files.Count)
      For Each C As ListedComponent In List.Components
        Dim AnyNeeded As Boolean = False
        For Each F As ListedFile In C.Files
          Options.Token.ThrowIfCancellationRequested()
          Counted += 1
          If Counted Mod 25 = 0 Then
            Say(Options, Math.Min(15, Counted * 15 \ Math.Max(1, Looked)), "Checking which pieces have changed...")
          End If
          If Not AnyNeeded AndAlso Needs(Place, State, F, Options.Token) Then AnyNeeded = True
        Next
        If AnyNeeded Then Needed.Add(C)
      Next
      ' Gone lists applied paths that no listed component names (ignoring case) and that still
      ' exist on disk. Stored paths use forward slashes, converted here for the local file system.
      Dim Gone As List(Of String) = State.Applied.Where(Function(P) Not List.Components.Any(Function(C) C.Files.Any(Function(F) String.Equals(F.Path, P, StringComparison.OrdinalIgnoreCase))) AndAlso File.Exists(Path.Combine(Place.Install, P.Replace("/"c, Path.DirectorySeparatorChar)))).ToList()
      Try
        ' A failure to save the state does not stop staging.
        Place.SaveState(State)
      Catch Ex As Exception
      End Try
      If Needed.Count = 0 AndAlso Gone.Count = 0 Then
        ClearStage(Place)
        Return New StageResult(UpdateOutcome.UpToDate, "Every file is as the website's list says.", Nothing)
      End If
      '  A full setup needed what the website offers in place of the full
      '  setup's own pieces -- what seemed like a few changed files may not
      '  be all there is.
      If List.FullSetupRequired <> "" Then
        Return New StageResult(UpdateOutcome.FullSetup, List.FullSetupRequired, Nothing)
      End If
      ' Words reads, for example, "Version 2.1: 3 pieces (4.5 MB)".
      Dim NeededBytes As Long = Needed.Sum(Function(C) C.ZipSize)
      Dim Words As String = "Version " & List.Version & ": " & CStr(Needed.Count) & If(Needed.Count = 1, " piece (", " pieces (") & Megabytes(NeededBytes) & ")"
      ' A matching staged plan is returned as Staged without downloading again. This check comes
      ' before LookOnly, so even a look-only run reports it.
      Dim Waiting As ReadyPlan = StillWaiting(Place, List)
      If Waiting IsNot Nothing Then
        Return New StageResult(UpdateOutcome.Staged, Words, Waiting)
      End If
      '  Look-only: stop before either download or unpack.
      If Options.LookOnly Then Return New StageResult(UpdateOutcome.Available, Words, Nothing)
      ' Old downloads and staged files are cleared so they cannot mix with the new ones.
      ClearStage(Place)
      Directory.CreateDirectory(Place.Downloads)
      Directory.CreateDirectory(Place.Stage)
      Dim Plan As New ReadyPlan() With {
      .Version = List.Version, .Built = List.Built, .Made = List.Made,
      .UpdaterNames = New List(Of String)(List.UpdaterNames), .Remove = Gone
    }
      Dim Expected As Long = Needed.Sum(Function(C) C.ZipSize)
      Dim Shown As Long = 0
      For Each C As ListedComponent In Needed
        Dim Zip As String = Path.Combine(Place.Downloads, C.Zip)
        Dim Address As Uri = List.ZipAddress(C)
        If Address Is Nothing Then
          Return Spoiled(Place, "the address of " & C.Zip & " is not on the website's own site")
        End If
        ' Got freezes the bytes finished before this component, so the callback can report a
        ' running total in the 15–85% range. Example: 40 MB done of 100 MB, plus 10 MB of this
        ' zip, gives 15 + 70*50\100 = 50.
        Dim Got As Long = Shown
        Dim Fault As String = Await Download(Address, Zip, C, Options.Token,
        Sub(Done)
          Shown = Got + Done
          Say(Options, 15 + CInt(70 * Shown \ Math.Max(1, Expected)), "Downloading " & C.Name & ": " & Megabytes(Shown) & " of " & Megabytes(Expected))
        End Sub).ConfigureAwait(False)
        If Fault <> "" Then
          ClearStage(Place)
          ' After the stage is cleared, a user cancellation is rethrown here so it ends as
          ' "Cancelled." rather than as Unreachable.
          Options.Token.ThrowIfCancellationRequested()
          Return New StageResult(UpdateOutcome.Unreachable, Fault, Nothing)
        End If
        ' Download has already confirmed that exactly ZipSize bytes arrived, so the total is
        ' advanced by the listed size.
        Shown = Got + C.ZipSize
        ' Each zip is inspected before anything is extracted into the stage. Unpacking progress
        ' fills 85–95%.
        Dim Why As String = ZipVetting.Inspect(Zip, C)
        If Why <> "" Then
          Return Spoiled(Place, Why)
        End If
        Say(Options, CInt(85 + 10 * Shown \ Math.Max(1L, Expected)), "Unpacking " & C.Name & "...")
        Why = ZipVetting.Extract(Zip, C, Place.Stage)
        If Why <> "" Then
          Return Spoiled(Place, Why)
        End If
        ' A failed delete is ignored; the next ClearStage removes the whole Downloads folder.
        Try
          File.Delete(Zip)
        Catch Ex As Exception
        End Try
        ' Needs is asked again after unpacking, and only files still differing from the installed
        ' copy enter the plan, even though the whole component was extracted.
        For Each F As ListedFile In C.Files
          If Needs(Place, State, F, Options.Token) Then
            Plan.Files.Add(New PlannedFile() With {.Path = F.Path, .Size = F.Size, .Sha256 = F.Sha256, .Written = F.Written, .Component = C.Name})
          End If
        Next
      Next
      Plan.DownloadedBytes = Expected
      ' The plan is written in full to a .new file, then swapped in, so the ready file is only
      ' ever replaced by a complete plan.
      Dim Temp As String = Place.ReadyFile & ".new"
      File.WriteAllText(Temp, Plan.ToJson(), New UTF8Encoding(False))
      If File.Exists(Place.ReadyFile) Then File.Replace(Temp, Place.ReadyFile, Nothing) Else File.Move(Temp, Place.ReadyFile)
      Say(Options, 100, "Ready to finish updating.")
      Return New StageResult(UpdateOutcome.Staged, Words, Plan)
    Catch Ex As OperationCanceledException
      Return New StageResult(UpdateOutcome.Failed, "Cancelled.", Nothing)
    Catch Ex As HttpRequestException
      Return New StageResult(UpdateOutcome.Unreachable, "The website could not be reached: " & Ex.Message, Nothing)
    Catch Ex As Exception
      Place.Log("Looking failed: " & Ex.ToString())
      Return New StageResult(UpdateOutcome.Failed, Ex.Message, Nothing)
    End Try
  End Function

  Private Shared Async Function FetchBytes(Address As Uri, Token As CancellationToken) As Task(Of Byte())
    ' Returns Nothing for a missing address, a failed status, a reply redirected off the site, or
    ' an oversized body.
    Try
      If Address Is Nothing Then Return Nothing
      Using Borrow As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
        Borrow.CancelAfter(ListTimeout)
        Using Reply As HttpResponseMessage = Await Web.GetAsync(Address, HttpCompletionOption.ResponseHeadersRead, Borrow.Token).ConfigureAwait(False)
          If Not Reply.IsSuccessStatusCode Then Return Nothing
          If Not ComponentList.SameSite(Reply.RequestMessage.RequestUri, Address) Then Return Nothing
          Dim Len As Long? = Reply.Content.Headers.ContentLength
          If Len.HasValue AndAlso Len.Value > MaxListBytes Then Return Nothing
          ' VB arrays take an upper bound, so Kept holds MaxListBytes + 1 bytes. Reading that one
          ' extra byte is how a body without Content-Length is caught as too big.
          Dim Kept(MaxListBytes) As Byte
          Dim Total As Integer = 0
          Using Stream As Stream = Await Reply.Content.ReadAsStreamAsync().ConfigureAwait(False)
            Do While Total < Kept.Length
              Dim Came As Integer = Await Stream.ReadAsync(Kept, Total, Kept.Length - Total, Borrow.Token).ConfigureAwait(False)
              If Came = 0 Then Exit Do
              Total += Came
            Loop
          End Using
          If Total > MaxListBytes Then Return Nothing
          Return Kept.Take(Total).ToArray()
        End Using
      End Using
    Catch Ex As OperationCanceledException When Token.IsCancellationRequested
      Throw
    Catch Ex As Exception When TypeOf Ex Is OperationCanceledException OrElse TypeOf Ex Is IOException
      Throw New HttpRequestException("The website did not answer: " & Ex.Message, Ex)
    Catch Ex As HttpRequestException
      Throw
    Catch Ex As Exception
      Return Nothing
    End Try
  End Function

  '  Every pass over the Internet is watched: an answer that stops
  '  coming within StallTimeout is given up on, so a stalled website cannot
  '  hold the Updater forever.
  Private Shared Async Function Download(Address As Uri, Target As String, C As ListedComponent, Token As CancellationToken, Told As Action(Of Long)) As Task(Of String)
    ' Returns "" on success, otherwise a message for the user. The zip is streamed to Target while
    ' being hashed, and on failure a partial file is left for the caller's ClearStage.
    Try
      Using Borrow As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
        Borrow.CancelAfter(StallTimeout)
        Using Reply As HttpResponseMessage = Await Web.GetAsync(Address, HttpCompletionOption.ResponseHeadersRead, Borrow.Token).ConfigureAwait(False)
          If Not Reply.IsSuccessStatusCode Then Return "The website would not send " & C.Zip & " (it answered " & CInt(Reply.StatusCode) & ")."
          If Not ComponentList.SameSite(Reply.RequestMessage.RequestUri, Address) Then Return "The website sent " & C.Zip & " from somewhere else, so it was not taken."
          ' A missing Content-Length reads as 0, which skips the size-match check; a known length
          ' must not exceed MaxZipBytes and must equal ZipSize when the list gives one.
          Dim Len As Long = Reply.Content.Headers.ContentLength.GetValueOrDefault()
          If Len > MaxZipBytes OrElse C.ZipSize > 0 AndAlso Len > 0 AndAlso Len <> C.ZipSize Then
            Return C.Zip & " is not the size the list says."
          End If
          Dim Moved As Long = 0
          ' Pace holds milliseconds, so Told is called at most once every 200 ms.
          Dim Pace As Long = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond
          Using Poured As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
            Using Stream As Stream = Await Reply.Content.ReadAsStreamAsync().ConfigureAwait(False)
              Using Kept As New FileStream(Target, FileMode.Create, FileAccess.Write, FileShare.None, 81920, useAsync:=True)
                Dim Buffer As Byte() = New Byte(81919) {}
                Do
                  Borrow.CancelAfter(StallTimeout)
                  Dim Came As Integer = Await Stream.ReadAsync(Buffer, 0, Buffer.Length, Borrow.Token).ConfigureAwait(False)
                  If Came = 0 Then Exit Do
                  Poured.AppendData(Buffer, 0, Came)
                  Await Kept.WriteAsync(Buffer, 0, Came, Borrow.Token).ConfigureAwait(False)
                  Moved += Came
                  If Moved > MaxZipBytes Then Return C.Zip & " is far bigger than expected."
                  If (DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond) - Pace >= 200 Then Pace = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond : Told(Moved)
                Loop
              End Using
            End Using
            ' The byte count must equal ZipSize exactly. The listed hash is compared character for
            ' character against lowercase hex.
            If Moved <> C.ZipSize Then Return "The download of " & C.Zip & " stopped short."
            If BitConverter.ToString(Poured.GetHashAndReset()).Replace("-", "").ToLowerInvariant() <> C.ZipSha256 Then Return C.Zip & " does not match the SHA-256 the list gives for it."
          End Using
        End Using
      End Using
      Return ""
    Catch Ex As OperationCanceledException
      ' A cancelled user token means "Cancelled."; otherwise the cancellation came from
      ' StallTimeout firing between reads.
      Return If(Token.IsCancellationRequested, "Cancelled.", "The website stopped sending " & C.Zip & ".")
    Catch Ex As Exception
      Return C.Zip & " could not be downloaded: " & Ex.Message
    End Try
  End Function

End Class
