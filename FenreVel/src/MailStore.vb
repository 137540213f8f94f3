Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports MimeKit
Imports MimeKit.Utils

''' <summary>
''' How a mailbox keeps its messages on disk: one .eml file a message, in the folder of its basket,
''' named by when it was sent and what it is about, with a tag from its print in square brackets so
''' the file can be found again whatever becomes of the index. A message is first written beside its
''' place as a .part file and renamed once whole, so a half-written message is never taken for mail.
''' </summary>
Public NotInheritable Class MailStore
    Private Sub New()
    End Sub

    ''' <summary>The baskets that have a folder, in the order they are shown. Deleted mail has none.</summary>
    Public Shared ReadOnly Baskets As MailBasket() = {MailBasket.Inbox, MailBasket.Unknown, MailBasket.Newsletters, MailBasket.Spam, MailBasket.Sent, MailBasket.Outbox, MailBasket.Drafts}

    ''' <summary>How many hex digits of a print go into a file name.</summary>
    Private Const TagLength As Integer = 10

    ''' <summary>The longest subject kept in a file name.</summary>
    Private Const SubjectLength As Integer = 60

    ''' <summary>The folder name of a basket, under the mailbox root.</summary>
    Public Shared Function Folder(Basket As MailBasket) As String
        Select Case Basket
            Case MailBasket.Unknown : Return "Unknown Senders"
            Case MailBasket.Newsletters : Return "Newsletters"
            Case MailBasket.Spam : Return "Spam"
            Case MailBasket.Sent : Return "Sent"
            Case MailBasket.Outbox : Return "Outbox"
            Case MailBasket.Drafts : Return "Drafts"
            Case Else : Return "Inbox"
        End Select
    End Function

    ''' <summary>The basket whose folder a path relative to the mailbox root starts in; Nothing for a path outside every basket folder.</summary>
    Public Shared Function BasketOf(Relative As String) As MailBasket?
        If String.IsNullOrEmpty(Relative) Then Return Nothing
        Dim First As String = Relative.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
        ' A file lying loose at the root is in no basket.
        If First Is Nothing OrElse First = Relative.Trim("\"c, "/"c) Then Return Nothing
        For Each Basket In Baskets
            If String.Equals(Folder(Basket), First, StringComparison.OrdinalIgnoreCase) Then Return Basket
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The print of a message: what names it in the index. Built from the Message-ID when there is
    ''' one, else from the sender, the date and the subject; a Uid given is mixed in, to tell apart
    ''' two copies on the host that nothing else tells apart.
    ''' </summary>
    Public Shared Function Printed(Summary As MailSummary, Uid As String) As String
        Dim Id As String = If(Summary.MessageId, "").Trim().Trim("<"c, ">"c).ToLowerInvariant()
        Dim Seed As String = If(Id <> "", "id|" & Id,
                                "at|" & If(Summary.FromAddress, "").ToLowerInvariant() & "|" & Summary.Date.ToUniversalTime().Ticks.ToString() & "|" & If(Summary.Subject, ""))
        If Not String.IsNullOrEmpty(Uid) Then Seed &= "|uid|" & Uid
        Return ToHexString(Sha256Data(Encoding.UTF8.GetBytes(Seed))).Substring(0, 32).ToLowerInvariant()
    End Function

    ''' <summary>The tag a print leaves in a file name.</summary>
    Public Shared Function TagFor(Print As String) As String
        Dim Said As String = If(Print, "")
        Return If(Said.Length > TagLength, Said.Substring(0, TagLength), Said).ToLowerInvariant()
    End Function

    ''' <summary>The tag in a file name ("... [0a1b2c3d4e].eml"), or "" when it carries none.</summary>
    Public Shared Function TagOf(FileName As String) As String
        Dim Stem As String = Path.GetFileNameWithoutExtension(If(FileName, ""))
        Dim Close As Integer = Stem.LastIndexOf("]"c)
        Dim Open As Integer = Stem.LastIndexOf("["c)
        If Open < 0 OrElse Close < Open Then Return ""
        Dim Tag As String = Stem.Substring(Open + 1, Close - Open - 1)
        Return If(Tag.Length = TagLength AndAlso Tag.All(Function(C) Uri.IsHexDigit(C)), Tag.ToLowerInvariant(), "")
    End Function

    ''' <summary>
    ''' A file name every machine can hold: no character Windows refuses, no control character, no
    ''' name Windows keeps for a device, no dot or space at the end of the stem, and not too long. A
    ''' name already sound comes back as it is.
    ''' </summary>
    Public Shared Function Sound(FileName As String) As String
        Dim Stem As String = Path.GetFileNameWithoutExtension(If(FileName, ""))
        Dim Ending As String = Path.GetExtension(If(FileName, ""))
        Dim Made As New StringBuilder()
        For Each C As Char In Stem
            Made.Append(If(Char.IsControl(C) OrElse "<>:""/\|?*".IndexOf(C) >= 0, "_"c, C))
        Next
        Stem = Made.ToString().TrimEnd("."c, " "c).TrimStart(" "c)
        If Stem.Length > 120 Then
            ' A tag at the end is kept when a long name is cut.
            Dim Tag As String = TagOf(Stem & Ending)
            Stem = Stem.Substring(0, 120 - If(Tag = "", 0, TagLength + 3)).TrimEnd("."c, " "c) & If(Tag = "", "", " [" & Tag & "]")
        End If
        If Stem = "" OrElse {"CON", "PRN", "AUX", "NUL", "COM1", "COM2", "COM3", "COM4", "LPT1", "LPT2", "LPT3"}.Contains(Stem.ToUpperInvariant()) Then Stem = "_" & Stem
        Return Stem & Ending
    End Function

    ''' <summary>The Nth name for a taken one: "name (2).eml".</summary>
    Public Shared Function Spaced(FullPath As String, Number As Integer) As String
        Return Path.Combine(Path.GetDirectoryName(FullPath), Path.GetFileNameWithoutExtension(FullPath) & " (" & Number.ToString() & ")" & Path.GetExtension(FullPath))
    End Function

    ''' <summary>The SHA-256 of a file, in lower-case hex; "" when it cannot be read.</summary>
    Public Shared Function Hashed(FullPath As String) As String
        Try
            Using Reading As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read), Hasher As SHA256 = SHA256.Create()
                Return ToHexString(Hasher.ComputeHash(Reading)).ToLowerInvariant()
            End Using
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Whether the file holds the message with this Message-ID; any file agrees with an empty one.</summary>
    Public Shared Function Agrees(FullPath As String, MessageId As String) As Boolean
        If String.IsNullOrWhiteSpace(MessageId) Then Return True
        Dim Heads As HeaderList = HeadersOf(FullPath)
        If Heads Is Nothing Then Return False
        Return String.Equals(Bare(Heads(HeaderId.MessageId)), Bare(MessageId), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Searches the basket folders for the file of a print, by its tag, confirmed by its Message-ID; "" when there is none.</summary>
    Public Shared Function Located(Root As String, Print As String, MessageId As String) As String
        Try
            Dim Tag As String = TagFor(Print)
            If Tag = "" Then Return ""
            For Each Basket In Baskets
                Dim Holder As String = Path.Combine(Root, Folder(Basket))
                If Not Directory.Exists(Holder) Then Continue For
                For Each Found In Directory.EnumerateFiles(Holder, "*[" & Tag & "]*.eml", SearchOption.AllDirectories)
                    If TagOf(Path.GetFileName(Found)) = Tag AndAlso Agrees(Found, MessageId) Then Return Found
                Next
            Next
        Catch Ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>Clears what an interrupted write left behind: the .part files in the basket folders.</summary>
    Public Shared Sub Tidy(Root As String)
        Try
            For Each Basket In Baskets
                Dim Holder As String = Path.Combine(Root, Folder(Basket))
                If Not Directory.Exists(Holder) Then Continue For
                For Each Stale In Directory.EnumerateFiles(Holder, "*.eml.part").ToList()
                    Try : File.Delete(Stale) : Catch Ex As Exception : End Try
                Next
            Next
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes a message into the folder of its basket through Fill, which writes the message into
    ''' the stream it is given and returns its length (below zero when the host no longer has it),
    ''' and reads back what the stored file says of itself.
    ''' </summary>
    Public Shared Function Written(Root As String, Summary As MailSummary, Print As String, Basket As MailBasket, Fill As Func(Of Stream, Long)) As StoreResult
        Dim Part As String = ""
        Try
            Dim Holder As String = Path.Combine(Root, Folder(Basket))
            Directory.CreateDirectory(Holder)
            Dim Sent As Date = If(Summary.Date > Date.MinValue, Summary.Date, Summary.Received)
            Dim About As String = If(Summary.Subject, "").Trim()
            If About.Length > SubjectLength Then About = About.Substring(0, SubjectLength).Trim()
            Dim Target As String = Path.Combine(Holder, Sound(Sent.ToString("yyyy-MM-dd HHmm", Globalization.CultureInfo.InvariantCulture) & " " & About & " [" & TagFor(Print) & "].eml"))
            For Number As Integer = 2 To 99
                If Not File.Exists(Target) Then Exit For
                Target = Spaced(Path.Combine(Holder, Path.GetFileName(Target)), Number)
            Next
            Part = Target & ".part"
            Dim Length As Long
            Using Writing As New FileStream(Part, FileMode.Create, FileAccess.Write, FileShare.None)
                Length = Fill(Writing)
            End Using
            If Length < 0 Then
                File.Delete(Part)
                Return New StoreResult With {.Trouble = "The host no longer has this message."}
            End If
            File.Move(Part, Target)
            Dim Result As New StoreResult With {.Ok = True, .RelativePath = GetRelativePath(Root, Target), .Bytes = New FileInfo(Target).Length, .Sha = Hashed(Target)}
            Try
                Dim Loaded As MimeMessage = MimeMessage.Load(Target)
                Result.MessageId = If(Loaded.MessageId, "")
                Result.ThreadKey = Bare(Loaded.MessageId).ToLowerInvariant()
                Result.HasAttachment = Loaded.Attachments.Any()
                Result.TextBody = If(Loaded.TextBody, "")
            Catch Ex As Exception
                ' A file MimeKit cannot read is still kept: it is what the host handed over.
            End Try
            Return Result
        Catch Ex As Exception
            Try
                If Part <> "" AndAlso File.Exists(Part) Then File.Delete(Part)
            Catch
            End Try
            Return New StoreResult With {.Trouble = Ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Fills a summary from a message's headers: who it is from, what about, when, its ids, the
    ''' host's verdict on it (the hosts to trust reach down to TrustedHost), and what sort of mail it is.
    ''' </summary>
    Public Shared Sub Described(Headers As HeaderList, Summary As MailSummary, TrustedHost As String)
        If Headers Is Nothing OrElse Summary Is Nothing Then Return
        Dim From As MailboxAddress = MailAddresses.OnHeader(Headers, HeaderId.From)
        Summary.FromAddress = If(From Is Nothing, "", If(From.Address, "").Trim())
        Summary.FromName = If(From Is Nothing, "", If(From.Name, "").Trim())
        Summary.Subject = If(Headers(HeaderId.Subject), "").Trim()
        Summary.MessageId = Bare(Headers(HeaderId.MessageId))
        Dim Reply As MailboxAddress = MailAddresses.OnHeader(Headers, HeaderId.ReplyTo)
        Summary.ReplyTo = If(Reply Is Nothing, "", Reply.Address)
        Summary.ReturnPath = If(Headers(HeaderId.ReturnPath), "").Trim().Trim("<"c, ">"c)
        Dim Sent As DateTimeOffset
        If DateUtils.TryParse(If(Headers(HeaderId.Date), ""), Sent) Then Summary.Date = Sent.UtcDateTime
        If String.IsNullOrEmpty(Summary.ToLine) Then Summary.ToLine = If(Headers(HeaderId.To), "")
        If String.IsNullOrEmpty(Summary.CcLine) Then Summary.CcLine = If(Headers(HeaderId.Cc), "")
        Summary.Verdict = MailAuth.Digest(Headers, If(TrustedHost, ""))
        Summary.ListId = MailKind.ListIdOf(Headers)
        Dim Precedence As String = If(Headers(HeaderId.Precedence), "").Trim().ToLowerInvariant()
        Summary.Bulk = Headers.Contains(HeaderId.ListUnsubscribe) OrElse Precedence = "bulk" OrElse Precedence = "list"
        Dim Auto As String = If(Headers("Auto-Submitted"), "").Trim()
        Summary.Automatic = (Auto <> "" AndAlso Not Auto.Equals("no", StringComparison.OrdinalIgnoreCase)) OrElse Precedence = "auto_reply"
        Summary.Transactional = MailKind.Transactional(Summary.Subject)
        Summary.HostWeight = Nothing
        For Each Named In {"X-SmarterMail-TotalSpamWeight", "X-Spam-Score"}
            Dim Lead As String = New String(If(Headers(Named), "").Trim().TakeWhile(Function(C) Char.IsDigit(C)).ToArray())
            Dim Weight As Integer
            If Lead <> "" AndAlso Integer.TryParse(Lead, Weight) Then Summary.HostWeight = Weight : Exit For
        Next
    End Sub

    ''' <summary>A summary of a stored message read from its headers alone; Nothing when the file cannot be read.</summary>
    Public Shared Function HeadsOf(FullPath As String, Host As String) As MailSummary
        Dim Heads As HeaderList = HeadersOf(FullPath)
        If Heads Is Nothing Then Return Nothing
        Dim Summary As New MailSummary With {.Bytes = New FileInfo(FullPath).Length, .Received = File.GetLastWriteTime(FullPath)}
        Described(Heads, Summary, Host)
        Return Summary
    End Function

    ''' <summary>The host's verdict on a stored message, as MailAuth digests it; "" when there is none.</summary>
    Public Shared Function VerdictOf(FullPath As String, Host As String) As String
        Return MailAuth.Digest(HeadersOf(FullPath), If(Host, ""))
    End Function

    Private Shared Function HeadersOf(FullPath As String) As HeaderList
        Try
            Using Reading As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return HeaderList.Load(Reading)
            End Using
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function Bare(MessageId As String) As String
        Return If(MessageId, "").Trim().Trim("<"c, ">"c).Trim()
    End Function
End Class
