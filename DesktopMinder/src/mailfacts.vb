Imports FenreVel
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Threading
Imports MimeKit
Imports MimeKit.Utils

''' <summary>The few facts about a mail file that a list column needs. Each file is parsed once
''' and remembered until it is written again.</summary>
Public NotInheritable Class MailFacts

    ''' <summary>
    ''' Shared by every path that cannot be read or parsed; its Received is Nothing.
    ''' </summary>
    Private Shared ReadOnly Empty As New MailFacts("", "", Nothing)

    ''' <summary>
    ''' Keyed by path without regard to case; the stored write time decides whether an entry
    ''' still holds.
    ''' </summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, Held)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The host of each mailbox root. Looking the account up for every message is a file
    ''' read each time, so the host is remembered for a minute and the lookup happens once.</summary>
    Private Shared ReadOnly Hosts As New Dictionary(Of String, KeyValuePair(Of String, Date))(StringComparer.OrdinalIgnoreCase)

    Private Structure Held
        Public Facts As MailFacts
        Public Written As Date
    End Structure

    Shared Sub New()
        MailCharsets.Ready()
    End Sub

    Public ReadOnly Property From As String = ""

    ''' <summary>The From header's own address; the From property holds the name it shows.</summary>
    Public ReadOnly Property FromAddress As String = ""

    Public ReadOnly Property Subject As String = ""

    Public ReadOnly Property Received As Date

    Public ReadOnly Property Recipients As String = ""

    Public ReadOnly Property ReplyTo As String = ""

    ''' <summary>The literal address in the first Received header. "" when that header carries
    ''' none or the file cannot be read.</summary>
    Public ReadOnly Property ArrivedFrom As String = ""

    Public ReadOnly Property Checks As String = ""

    Public ReadOnly Property Mailer As String = ""

    Public ReadOnly Property CanUnsubscribe As Boolean = False

    ''' <summary>The RFC 2919 list identifier, when one was sent.</summary>
    Public ReadOnly Property ListId As String = ""

    Private Sub New()
    End Sub

    ''' <param name="NewFromAddress">The from header's own address.</param>
    Private Sub New(NewFrom As String, NewSubject As String, NewReceived As Date,
                    Optional NewRecipients As String = "", Optional NewReplyTo As String = "",
                    Optional NewArrivedFrom As String = "", Optional NewChecks As String = "",
                    Optional NewMailer As String = "", Optional NewCanUnsubscribe As Boolean = Nothing,
                    Optional NewFromAddress As String = "", Optional NewListId As String = "")
        ListId = NewListId
        From = NewFrom
        FromAddress = NewFromAddress
        Subject = NewSubject
        Received = NewReceived
        Recipients = NewRecipients
        ReplyTo = NewReplyTo
        ArrivedFrom = NewArrivedFrom
        Checks = NewChecks
        Mailer = NewMailer
        CanUnsubscribe = NewCanUnsubscribe
    End Sub

    ''' <param name="FullPath">The message file.</param>
    ''' <returns>The facts the file holds; empty for what cannot be parsed.</returns>
    Public Shared Function Of_(FullPath As String) As MailFacts
        If String.IsNullOrWhiteSpace(FullPath) Then Return Empty

        Dim Stamp As Date
        Try
            ' A missing or unreadable file returns Empty without touching the cache.
            If Not System.IO.File.Exists(FullPath) Then Return Empty
            Stamp = System.IO.File.GetLastWriteTimeUtc(FullPath)
        Catch ex As Exception
            Return Empty
        End Try

        SyncLock Known
            Dim Saved As Held
            ' A hit needs the stored write time to equal the current one, so a rewritten file
            ' is parsed afresh.
            If Known.TryGetValue(FullPath, Saved) AndAlso Saved.Written = Stamp Then Return Saved.Facts
        End SyncLock

        ' Parsing runs outside the lock, so two threads may parse the same file together; both
        ' store the same facts. A file that fails to parse is stored as Empty under its stamp
        ' and is not tried again until it is written.
        Dim Made = Opened(FullPath, Stamp)

        SyncLock Known
            ' The whole cache is dropped rather than trimmed: memory stays bounded, and after
            ' 20000 distinct paths every file is parsed again once.
            If Known.Count > 20000 Then Known.Clear()
            Known(FullPath) = New Held With {.Facts = Made, .Written = Stamp}
        End SyncLock

        Return Made
    End Function

    Public Shared Function SubjectOf(FullPath As String) As String
        Return Of_(FullPath).Subject
    End Function

    Private Shared Function Opened(FullPath As String, Stamp As Date) As MailFacts
        Try
            Dim Lines As HeaderList
            Using File = New System.IO.FileStream(FullPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                ' Only the header block is parsed, not the body. A file held open for writing
                ' elsewhere throws here and yields Empty.
                Lines = New MimeKit.MimeParser(File).ParseHeaders()
            End Using

            If Lines Is Nothing Then Return Empty

            Dim FromName = ""
            Dim FromMailbox = MailAddresses.OnHeader(Lines, HeaderId.From)
            If FromMailbox IsNot Nothing Then
                FromName = If(String.IsNullOrWhiteSpace(FromMailbox.Name), FromMailbox.Address, FromMailbox.Name)
            End If

            ' Without a parseable Date header the file's own write time is shown, in local
            ' time.
            Dim WhenLocal = Stamp.ToLocalTime()
            Dim SentWhen As DateTimeOffset
            If DateUtils.TryParse(Said(Lines, HeaderId.Date), SentWhen) Then
                WhenLocal = SentWhen.LocalDateTime
            End If

            Dim ReplyTo = ""
            Dim ReplyToBox = MailAddresses.OnHeader(Lines, HeaderId.ReplyTo)
            ' Reply-To is shown only when it names a different address from From, ignoring
            ' case, or when there is no From.
            If ReplyToBox IsNot Nothing AndAlso FromMailbox IsNot Nothing AndAlso
               Not String.Equals(ReplyToBox.Address, FromMailbox.Address, StringComparison.OrdinalIgnoreCase) Then
                ReplyTo = ReplyToBox.ToString()
            ElseIf ReplyToBox IsNot Nothing AndAlso FromMailbox Is Nothing Then
                ReplyTo = ReplyToBox.ToString()
            End If

            Return New MailFacts(FromName, Said(Lines, HeaderId.Subject), WhenLocal,
                                 Said(Lines, HeaderId.To), ReplyTo, Arrived(Lines),
                                 Verdicts(MailAuth.Digest(Lines, HostOf(FullPath))), Composed(Lines),
                                 Said(Lines, "List-Unsubscribe") <> "",
                                 If(FromMailbox Is Nothing, "", FromMailbox.Address),
                                 MailKind.ListIdOf(Lines))
        Catch ex As Exception
            Return Empty
        End Try
    End Function

    ''' <summary>The address at the host that handed the message in, as the first Received header
    ''' names it.</summary>
    Private Shared Function Arrived(Lines As HeaderList) As String
        Try
            For Each W In Lines
                If Not W.Field.Equals("Received", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim Hop = Regex.Match(W.Value, "\[([0-9a-fA-F\.:]{7,45})\]")
                Return If(Hop.Success, Hop.Groups(1).Value, "")
            Next
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>The host of the account whose mailbox holds the message file; "" when the file
    ''' lies in no mailbox or the account cannot be read.</summary>
    Private Shared Function HostOf(FullPath As String) As String
        Try
            Dim Root = Mailboxes.RootOf(System.IO.Path.GetDirectoryName(FullPath))
            If Root = "" Then Return ""

            SyncLock Hosts
                Dim Saved As KeyValuePair(Of String, Date)
                ' A host is reused for one minute per root. A missing account is not stored,
                ' so it is read again each time.
                If Hosts.TryGetValue(Root, Saved) AndAlso
                   DateTime.UtcNow - Saved.Value < TimeSpan.FromMinutes(1) Then Return Saved.Key
            End SyncLock

            Dim Account = MailAccount.Read(Root)
            If Account Is Nothing Then Return ""
            SyncLock Hosts
                Hosts(Root) = New KeyValuePair(Of String, Date)(Account.Host, DateTime.UtcNow)
            End SyncLock
            Return Account.Host
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <returns>The spf, dkim and dmarc verdicts of an authentication verdict header; ""
    ''' when the message carries none.</returns>
    Private Shared Function Verdicts(Verdict As String) As String
        If Verdict = "" Then Return ""

        Dim Parts As New List(Of String)
        Try
            For Each Method In {"spf", "dkim", "dmarc"}
                ' Each method must follow a semicolon, as in "mx; spf=pass smtp.mailfrom=a;
                ' dkim=fail", which gives "SPF pass, DKIM fail". Only the first match per
                ' method counts, and the order is always SPF, DKIM, DMARC.
                Dim Verdicted = Regex.Match(Verdict, ";\s*" & Method & "=(\w+)", RegexOptions.IgnoreCase)
                If Verdicted.Success Then Parts.Add(Method.ToUpperInvariant() & " " & Verdicted.Groups(1).Value.ToLowerInvariant())
            Next
        Catch ex As Exception

        End Try

        Return String.Join(", ", Parts)
    End Function

    Private Shared Function Said(Lines As HeaderList, Which As HeaderId) As String
        Try
            ' A missing header gives "" rather than null, so callers can compare and trim
            ' freely.
            Return If(Lines(Which), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>A header that HeaderId does not name, looked up by its field name.</summary>
    Private Shared Function Said(Lines As HeaderList, Field As String) As String
        Try
            Return If(Lines(Field), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <returns>The writer the message names, X-Mailer first, then the user agent header.</returns>
    Private Shared Function Composed(Lines As HeaderList) As String
        ' X-Mailer wins over User-Agent; a value of only spaces counts as absent.
        For Each Field In {"X-Mailer", "User-Agent"}
            Dim Named = Said(Lines, Field).Trim()
            If Named <> "" Then Return Named
        Next
        Return ""
    End Function

    ''' <summary>The columns the folder list adds for mail files.</summary>
    Public Shared Function Columns() As IEnumerable(Of FolderColumn)
        ' Each cell calls Of_, so the three columns of one file share a single parse through
        ' the cache.
        Return {
            FolderColumn.Read("MailFrom", "From", 8, HorizontalAlignment.Left, 180, True,
                              Function(P) Of_(P).From, FileKind.Mail),
            FolderColumn.Read("MailSubject", "Subject", 10, HorizontalAlignment.Left, 260, True,
                              Function(P) Of_(P).Subject, FileKind.Mail),
            FolderColumn.Read("MailReceived", "Received", 12, HorizontalAlignment.Left, 130, True,
                              Function(P) Written_(Of_(P).Received), FileKind.Mail)
        }
    End Function

    Private Shared Function Written_([When] As Date) As String
        ' Nothing is the minimum date, which Empty carries, so unreadable files show a blank
        ' cell.
        If [When] = Nothing Then Return ""
        Return [When].ToString("g")
    End Function

End Class

''' <summary>Sends the outgoing mail waiting in the mailboxes' Outbox, on request or when the
''' network returns.</summary>
''' <remarks>It keeps no mail of its own; only the list of mailbox roots it knows is written to
''' disk.</remarks>
Public NotInheritable Class MailOutbox

    ''' <summary>The transport for an account, for the caller to close.</summary>
    Public Shared Transport As Func(Of MailAccount, ISmtpPort) = Function(Known) MailSender.Transport(Known)

    ''' <summary>Whether the account is signed in and can send.</summary>
    Public Shared Signed As Func(Of MailAccount, Boolean) = Function(Known) Known.SignedIn()

    ''' <summary>Reports a send to the user; replaceable so a caller can keep the dialog away.</summary>
    Public Shared Says As Action(Of String) = Sub(What) MailChecks.TellFromAnywhere(What)

    ''' <summary>Where this machine remembers the mailboxes it may send from: one root path per
    ''' line.</summary>
    Public Shared RootsFile As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                        "Norbenia", "Desktop Minder", "Mail", "outbox-roots.txt")

    Private Shared ReadOnly Gate As New Object
    Private Shared ReadOnly Busy As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Loaded on first use and never reloaded. Known_ is only called while holding Gate.
    ''' </summary>
    Private Shared Roots As HashSet(Of String) = Nothing
    Private Shared Listening As Boolean = False
    Private Shared Pending As Integer = 0

    ''' <summary>How long after the network returns the hand-out waits before it tries, so the
    ''' connection can settle first.</summary>
    Public Shared Settle As TimeSpan = TimeSpan.FromSeconds(5)

    Private Sub New()
    End Sub

    Private Shared Function Known_() As HashSet(Of String)
        If Roots IsNot Nothing Then Return Roots
        Roots = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            If System.IO.File.Exists(RootsFile) Then
                For Each Line In System.IO.File.ReadAllLines(RootsFile)
                    ' Lines are trimmed and blank lines skipped.
                    If Line.Trim() <> "" Then Roots.Add(Line.Trim())
                Next
            End If
        Catch ex As Exception
        End Try
        Return Roots
    End Function

    ''' <summary>Remember a mailbox's root, so the hand-out can send its mail when the network
    ''' returns even before anything has opened the mailbox. Idempotent.</summary>
    Public Shared Sub Remember(Root As String)
        If String.IsNullOrWhiteSpace(Root) Then Return
        SyncLock Gate
            ' Trailing separators are dropped, so "C:\Mail\" and "C:\Mail" count as one root.
            ' The file is rewritten only when a root is new.
            If Not Known_().Add(Root.TrimEnd(System.IO.Path.DirectorySeparatorChar)) Then Return
            Try
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(RootsFile))
                ' A failed write is ignored; the root then stays known only until the program
                ' exits.
                System.IO.File.WriteAllLines(RootsFile, Roots)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Public Shared Event Reported(Root As String, Said As String)

    ''' <summary>Notes what was sent and when in the sending log.</summary>
    Private Shared Sub Logged(Name As String, Said As String)
        Try
            Dim Folder = System.IO.Path.GetDirectoryName(RootsFile)
            If String.IsNullOrEmpty(Folder) Then Return
            System.IO.Directory.CreateDirectory(Folder)
            System.IO.File.AppendAllText(System.IO.Path.Combine(Folder, "Sending.log"),
                                  Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Said & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Hand the Outbox out now, off the UI thread. The root is remembered first so
    ''' later hand-outs reach it too.</summary>
    Public Shared Sub SendNow(Root As String)
        Remember(Root)
        ' Nothing waits on this task; Send catches its own failures and returns "".
        Task.Run(Sub() Send(Root, True))
    End Sub

    ''' <summary>Hands the Outbox out once: the waiting mail goes to its account's service.</summary>
    ''' <param name="Root">The mailbox's root path.</param>
    ''' <param name="Tell">Says the summary to the user as well.</param>
    ''' <returns>The message said; "" when there was nothing to send or the Outbox was
    ''' already being handled.</returns>
    Public Shared Function Send(Root As String, Tell As Boolean) As String
        ' Trimmed the same way as in Remember, so Busy and Roots use the same key for one
        ' mailbox.
        Dim Key = If(Root, "").TrimEnd(System.IO.Path.DirectorySeparatorChar)
        If Key = "" Then Return ""

        SyncLock Gate
            ' A second call for a root already being sent returns "" at once instead of
            ' waiting.
            If Not Busy.Add(Key) Then Return ""
        End SyncLock

        Try
            Dim Account = MailAccount.Read(Key)
            If Account Is Nothing Then Return ""

            Using Repository = Mailbox.Open(Key)
                If Repository Is Nothing Then Return ""

                ' Only rows still present and waiting are counted.
                Dim Waiting = Repository.Index.Rows(MailBasket.Outbox, "").
                                         Where(Function(R) R.Present AndAlso R.SendState = SendStage.Queued).Count()
                If Waiting = 0 Then Return ""

                Dim Who = MailChecks.Called(Account, Key)

                Dim Said_ As String
                If Not Signed(Account) Then
                    ' Not signed in: say what is waiting instead of trying to send.
                    Said_ = Who & ": " & Waiting.ToString() & If(Waiting = 1, " message is", " messages are") &
                           " waiting to be sent. Sign in to this mailbox and they will go."
                Else
                    Using Transport_ = Transport(Account)
                        Dim Report = MailSender.Send(Repository, Transport_)
                        Said_ = Who & ": " & Report.Summary
                        ' A root reached through Send alone is remembered here, so mail still
                        ' waiting is retried when the network next returns.
                        If Report.Waiting > 0 Then Remember(Key)
                    End Using
                End If

                ' The log is written first, then the event, then the user is told. If a
                ' handler or Says throws, the catch returns "" although the log already holds
                ' the line.
                Logged(Who, Said_)
                RaiseEvent Reported(Key, Said_)
                If Tell Then Says(Said_)
                Return Said_
            End Using
        Catch ex As Exception
            Return ""
        Finally
            ' Runs on every early return inside the Try as well, so a root is never left
            ' marked busy.
            SyncLock Gate
                Busy.Remove(Key)
            End SyncLock
        End Try
    End Function

    ''' <summary>Notices when the network comes back, and sends what is waiting. Started
    ''' once, at startup.</summary>
    Public Shared Sub Start()
        SyncLock Gate
            ' Guards against adding the handler twice when Start is called again.
            If Listening Then Return
            Listening = True
        End SyncLock
        AddHandler Net.NetworkInformation.NetworkChange.NetworkAvailabilityChanged, AddressOf Availability
    End Sub

    Public Shared Sub [Stop]()
        SyncLock Gate
            If Not Listening Then Return
            Listening = False
        End SyncLock
        RemoveHandler Net.NetworkInformation.NetworkChange.NetworkAvailabilityChanged, AddressOf Availability
    End Sub

    Private Shared Sub Availability(sender As Object, e As Net.NetworkInformation.NetworkAvailabilityEventArgs)
        If e.IsAvailable Then NetworkReturned()
    End Sub

    ''' <summary>NetworkAvailabilityChanged can fire several times for one return. The hand-out
    ''' waits for the network to settle, and notices that arrive while it waits send only once.</summary>
    Public Shared Sub NetworkReturned()
        ' Exchange returns the old value, so only the call that turns Pending from 0 to 1
        ' starts a hand-out; notices arriving during the wait do nothing. Pending drops back
        ' to 0 before SendAll, so a return noticed while sending schedules one more pass, and
        ' Busy keeps a root from being sent twice at once.
        If Interlocked.Exchange(Pending, 1) <> 1 Then
            Task.Run(
                Sub()
                    Try
                        ' A zero or negative Settle sends at once.
                        If Settle > TimeSpan.Zero Then Thread.Sleep(Settle)
                    Finally
                        Interlocked.Exchange(Pending, 0)
                    End Try
                    SendAll()
                End Sub)
        End If
    End Sub

    ''' <summary>Sends the Outbox of every remembered mailbox.</summary>
    Public Shared Sub SendAll()
        Dim Roots_ As List(Of String)
        SyncLock Gate
            ' A copy is taken under the lock, so roots remembered during sending do not alter
            ' the list being walked.
            Roots_ = Known_().ToList()
        End SyncLock

        For Each Root In Roots_
            ' Roots are sent one after another, and each one that has waiting mail reports to
            ' the user.
            Send(Root, True)
        Next
    End Sub

End Class
