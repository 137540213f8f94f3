''' <summary>An email folder treated as a device. The folder holds a marker, <c>Mailbox.dmini</c>, that names the account's transport and mailbox. The account's index and log are kept in the local application data folder.</summary>
Public Class MailAccount

    ' the file in a mailbox folder that marks it as a mailbox
    Public Const MarkerName As String = "Mailbox.dmini"

    ' the file in a mailbox folder that holds the spam list
    Public Const SpamName As String = "Spam.dmini"

    ' the file in a mailbox folder that holds the allow list
    Public Const AllowlistName As String = "Allowlist.dmini"

    ' the file in a mailbox folder that holds the copy journal
    Public Const JournalName As String = "Mailbox.flags"

    ' the transport that collects the mailbox over POP3
    Public Const PopTransport As String = "POP"

    ' the transport for Gmail mailboxes
    Public Const GmailTransport As String = "Gmail"

    ' the marker's sections
    Private Const MailboxSection As String = "Mailbox"
    ''' <summary>
    ''' The section and key names are the marker's file format, so renaming one leaves existing
    ''' markers unread and their values back at the defaults.
    ''' </summary>
    Private Const ServerSection As String = "Server"
    Private Const CollectionSection As String = "Collection"
    Private Const WatchSection As String = "SpamWatch"

    ''' <summary>
    ''' Set only by the constructor, so an account never moves to another folder.
    ''' </summary>
    Public ReadOnly Property Root As String = ""

    ' the name the account's index, log and password are kept under
    Public Property Id As String = ""

    ' how the account reaches the mailbox: "POP" or "Gmail"
    Public Property Transport As String = PopTransport

    ' the address the account receives mail as
    Public Property Address As String = ""

    ' the account's name, as it is written in mail from it
    Public Property DisplayName As String = ""

    ' the computer the account belongs to; empty means any computer
    Public Property Machine As String = ""

    ' the mail server to collect from
    Public Property Host As String = ""
    Public Property Port As Integer = 995

    ' whether the collect connection is encrypted
    Public Property Ssl As Boolean = True

    ' the user's name on the server
    Public Property Username As String = ""

    ' the mail server to send through
    Public Property SmtpHost As String = ""
    Public Property SmtpPort As Integer = 587

    ' how the send connection is secured, such as "StartTls" or "SslOnConnect"
    Public Property SmtpSecurity As String = "StartTls"

    ' whether collection leaves the mail on the server
    Public Property LeaveOnServer As Boolean = True

    ' the days collected mail is given before it may be removed from the server
    Public Property GraceDays As Integer = 14

    ' the most mail one pass collects
    Public Property SweepBatch As Integer = 50

    ' whether mail sent from the account's own address counts as spam
    Public Property SpamSelf As Boolean = True

    ' whether a mention of cryptocurrency counts toward the spam check
    Public Property SpamBitcoin As Boolean = True

    ' the hours spam is kept by default
    Public Const DefaultSpamKeepHours As Integer = 24
    ' ten years' worth of hours, the longest spam may be kept
    Public Const MostSpamKeepHours As Integer = 87600
    Public Property SpamKeepHours As Integer = DefaultSpamKeepHours

    ' whether the spam check looks up the age of a sender's address
    Public Property SpamAge As Boolean = True

    ' how many unknown addresses in a letter count as too many
    Public Property SpamStrangers As Integer = 20

    ' the percentage of known addresses in a letter that excuses the unknown ones
    Public Property SpamKnownPercent As Integer = 75

    ' whether links to feeds count toward the spam check
    Public Property SpamFeeds As Boolean = True

    ' whether text in foreign scripts counts toward the spam check
    Public Property SpamScripts As Boolean = True

    ' whether newsletters are replaced
    Public Property NewsletterReplace As Boolean = True

    ' how many newsletters are kept, from zero to ninety-nine
    Public Property NewsletterKeep As Integer = 0

    Public Shared ReadOnly JournalGate As Object = New Object()

    ''' <summary>The account of a mailbox folder. The marker is read only by <see cref="Read" /> and written only by <see cref="Save" />.</summary>
    Public Sub New(ByVal FolderPath As String)

        ' A null folder becomes empty, which makes Save refuse to write.
        _Root = If(FolderPath, "")

    End Sub

    ''' <summary>Whether an address is the account's own: the account's address, or its username when the username is an address.</summary>
    Public Function Mine(ByVal Said As String) As Boolean

        Dim address As String = If(Said, "").Trim().Trim("<"c, ">"c).Trim()
        If address = "" Then Return False
        If Me.Address <> "" AndAlso Me.Address.Trim().Equals(address, StringComparison.OrdinalIgnoreCase) Then Return True
        ' The username counts only when it holds an at sign, so a bare login name never matches a
        ' sender.
        Return Me.Username.Contains("@"c) AndAlso Me.Username.Trim().Equals(address, StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>Where the mailbox marker sits in a folder.</summary>
    Public Shared Function MarkerIn(ByVal FolderPath As String) As String

        ' On failure this gives an empty path, which the callers treat as no marker.
        Try
            Return IO.Path.Combine(FolderPath, MarkerName)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>Where the copy journal sits in a mailbox folder.</summary>
    Public Shared Function JournalIn(ByVal FolderPath As String) As String

        Try
            Return IO.Path.Combine(FolderPath, JournalName)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>Whether a file in a mailbox folder is bookkeeping rather than mail: the marker, the spam list, the allow list or the copy journal.</summary>
    Public Shared Function IsBookkeeping(ByVal FileName As String) As Boolean

        If String.IsNullOrEmpty(FileName) Then Return False
        Return FileName.Equals(MarkerName, StringComparison.OrdinalIgnoreCase) OrElse FileName.Equals(SpamName, StringComparison.OrdinalIgnoreCase) OrElse FileName.Equals(AllowlistName, StringComparison.OrdinalIgnoreCase) OrElse FileName.Equals(JournalName, StringComparison.OrdinalIgnoreCase)

    End Function

    Private Shared Function OpenMarker(ByVal FolderPath As String) As IniFile

        Dim file As String = MailAccount.MarkerIn(FolderPath)
        ' A missing marker gives nothing, so Read and TransportOf return without an exception.
        If file = "" OrElse Not IO.File.Exists(file) Then Return Nothing
        Return New IniFile(file)

    End Function

    ''' <summary>Whether a folder holds a mailbox marker.</summary>
    Public Shared Function Marks(ByVal FolderPath As String) As Boolean

        Try
            If String.IsNullOrWhiteSpace(FolderPath) Then Return False
            Return IO.File.Exists(MailAccount.MarkerIn(FolderPath))
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>The transport the mailbox folder's marker names, without building the account.</summary>
    Public Shared Function TransportOf(ByVal FolderPath As String) As String

        Try
            Dim marker As IniFile = OpenMarker(FolderPath)
            If marker Is Nothing Then Return ""

            ' Matched in any case but returned in the canonical spelling. Unlike Read, an empty or
            ' unknown transport gives an empty string here, not POP.
            Dim name As String = marker(MailboxSection, "Transport").Trim()
            If name.Equals(MailAccount.GmailTransport, StringComparison.OrdinalIgnoreCase) Then Return MailAccount.GmailTransport
            If name.Equals(MailAccount.PopTransport, StringComparison.OrdinalIgnoreCase) Then Return MailAccount.PopTransport
            Return ""
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>The account named by the marker in a mailbox folder, or nothing.</summary>
    Public Shared Function Read(ByVal FolderPath As String) As MailAccount

        Try
            Dim marker As IniFile = OpenMarker(FolderPath)
            If marker Is Nothing Then Return Nothing

            ' Fields missing from the marker take the same defaults as the property initializers,
            ' so a sparse marker reads like a new account.
            Dim account As New MailAccount(FolderPath) With {
                .Id = marker(MailboxSection, "Id"),
                .Transport = marker(MailboxSection, "Transport"),
                .Address = marker(MailboxSection, "Address"),
                .DisplayName = marker(MailboxSection, "DisplayName"),
                .Machine = marker(MailboxSection, "Machine"),
                .Host = marker(ServerSection, "Host"),
                .Ssl = marker.BoolValue(ServerSection, "Ssl", True),
                .Username = marker(ServerSection, "Username"),
                .SmtpHost = marker(ServerSection, "SmtpHost"),
                .SmtpSecurity = marker.ValueOr(ServerSection, "SmtpSecurity", "StartTls"),
                .GraceDays = MailAccount.Numbered(marker(CollectionSection, "GraceDays"), 14),
                .SweepBatch = MailAccount.Numbered(marker(CollectionSection, "SweepBatch"), 50)
            }
            account.Port = MailAccount.Numbered(marker(ServerSection, "Port"), 995)
            account.SmtpPort = MailAccount.Numbered(marker(ServerSection, "SmtpPort"), 587)
            ' Only the word False, in any case, turns these switches off. A missing or empty key
            ' leaves them on.
            account.LeaveOnServer = Not marker(CollectionSection, "LeaveOnServer").Equals("False", StringComparison.OrdinalIgnoreCase)
            account.SpamSelf = Not marker(WatchSection, "SelfIsSpam").Equals("False", StringComparison.OrdinalIgnoreCase)
            account.SpamBitcoin = Not marker(WatchSection, "CountBitcoin").Equals("False", StringComparison.OrdinalIgnoreCase)
            account.SpamAge = Not marker(WatchSection, "LookUpAge").Equals("False", StringComparison.OrdinalIgnoreCase)
            ' Clamped to the same ranges Save writes, so reading and saving agree: 0 to 10000
            ' strangers, 0 to 100 percent and 0 to 99 newsletters.
            account.SpamStrangers = Math.Max(0, Math.Min(10000, MailAccount.Numbered(marker(WatchSection, "TooManyStrangers"), 20)))
            account.SpamKnownPercent = Math.Max(0, Math.Min(100, MailAccount.Numbered(marker(WatchSection, "ExcusedWhenKnownPercent"), 75)))
            account.SpamFeeds = Not marker(WatchSection, "CheckFeeds").Equals("False", StringComparison.OrdinalIgnoreCase)
            account.SpamScripts = Not marker(WatchSection, "ForeignScripts").Equals("False", StringComparison.OrdinalIgnoreCase)
            ' This switch alone also accepts No, Off and 0 as off, and it trims the value first.
            account.NewsletterReplace = Not {"False", "No", "Off", "0"}.Contains(marker(WatchSection, "ReplaceNewsletters").Trim(), StringComparer.OrdinalIgnoreCase)
            account.NewsletterKeep = Math.Max(0, Math.Min(99, MailAccount.Numbered(marker(WatchSection, "KeepNewsletters"), 0)))
            account.SpamKeepHours = MailAccount.KeptFor(marker(WatchSection, "KeepSpamHours"), marker(WatchSection, "KeepSpamDays"))
            ' A made-up Id lives only in memory until Save writes it. Reading the same marker
            ' twice without saving gives two Ids, and so two index, log and password names.
            If account.Id = "" Then account.Id = MailAccount.Fresh()
            ' Any other unknown transport text is kept as written, and Opened then gives no port
            ' for it.
            If account.Transport = "" Then account.Transport = MailAccount.PopTransport

            Return account
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Keep the account as its mailbox's marker.</summary>
    Public Function Save() As Boolean

        Try
            If Me.Root = "" Then Return False
            ' The Id is settled before writing so the marker and the password, index and log names
            ' agree.
            If Me.Id = "" Then Me.Id = MailAccount.Fresh()

            ' The folder must exist before the marker can be written into it.
            IO.Directory.CreateDirectory(Me.Root)
            Dim marker As New IniFile(MailAccount.MarkerIn(Me.Root))
            marker(MailboxSection, "Id") = Me.Id
            marker(MailboxSection, "Transport") = Me.Transport
            marker(MailboxSection, "Address") = Me.Address
            marker(MailboxSection, "DisplayName") = Me.DisplayName
            marker(MailboxSection, "Machine") = Me.Machine
            marker(MailboxSection, "Schema") = "1"

            marker(ServerSection, "Host") = Me.Host
            marker(ServerSection, "Port") = Me.Port.ToString()
            marker(ServerSection, "Ssl") = Me.Ssl.ToString()
            marker(ServerSection, "Username") = Me.Username
            marker(ServerSection, "SmtpHost") = Me.SmtpHost
            marker(ServerSection, "SmtpPort") = Me.SmtpPort.ToString()
            marker(ServerSection, "SmtpSecurity") = Me.SmtpSecurity

            marker(CollectionSection, "LeaveOnServer") = Me.LeaveOnServer.ToString()
            marker(CollectionSection, "GraceDays") = Me.GraceDays.ToString()
            marker(CollectionSection, "SweepBatch") = Me.SweepBatch.ToString()
            marker(WatchSection, "SelfIsSpam") = Me.SpamSelf.ToString()
            marker(WatchSection, "CountBitcoin") = Me.SpamBitcoin.ToString()
            ' Hours are always written, clamped from 0 to 87600, and the older day count is
            ' dropped. A later Read then never falls back to days.
            marker(WatchSection, "KeepSpamHours") = Math.Max(0, Math.Min(MailAccount.MostSpamKeepHours, Me.SpamKeepHours)).ToString()
            marker.Remove(WatchSection, "KeepSpamDays")
            marker(WatchSection, "LookUpAge") = Me.SpamAge.ToString()
            marker(WatchSection, "TooManyStrangers") = Math.Max(0, Math.Min(10000, Me.SpamStrangers)).ToString()
            marker(WatchSection, "ExcusedWhenKnownPercent") = Math.Max(0, Math.Min(100, Me.SpamKnownPercent)).ToString()
            marker(WatchSection, "CheckFeeds") = Me.SpamFeeds.ToString()
            marker(WatchSection, "ForeignScripts") = Me.SpamScripts.ToString()
            marker(WatchSection, "ReplaceNewsletters") = Me.NewsletterReplace.ToString()
            marker(WatchSection, "KeepNewsletters") = Math.Max(0, Math.Min(99, Me.NewsletterKeep)).ToString()

            Return marker.Save(True)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>Where the account's index sits, in the local application data folder.</summary>
    Public ReadOnly Property IndexPath As String
        Get
            ' The index, log and password are all named by Id, so a changed Id leaves the old ones
            ' behind.
            Return IO.Path.Combine(MailAccount.Aside(), Id & ".db")
        End Get
    End Property

    ''' <summary>Where the account's allow list sits in the mailbox folder.</summary>
    Public ReadOnly Property AllowlistPath As String
        Get
            Return IO.Path.Combine(Root, AllowlistName)
        End Get
    End Property

    ''' <summary>Where the account's spam list sits in the mailbox folder.</summary>
    Public ReadOnly Property SpamPath As String
        Get
            Return IO.Path.Combine(Root, SpamName)
        End Get
    End Property

    ''' <summary>Where the account's log sits, beside the index.</summary>
    Public ReadOnly Property LogPath As String
        Get
            Return IO.Path.Combine(MailAccount.Aside(), Id & ".log")
        End Get
    End Property

    ''' <summary>The name the account's password is kept under.</summary>
    Public ReadOnly Property Purpose As String
        Get
            Return "Mail_" & Id
        End Get
    End Property

    ''' <summary>The account's saved password, or nothing.</summary>
    Public Function Secret() As String
        ' The password is looked up under Purpose, which is built from Id.
        Return Credentials.Recall(Me.Purpose)
    End Function

    ''' <summary>Keep the account's password.</summary>
    Public Function Remember(ByVal Password As String) As Boolean
        Return Credentials.Keep(Me.Purpose, Password)
    End Function

    ''' <summary>Whether the account has a saved password to sign in with.</summary>
    Public Function SignedIn() As Boolean
        ' Without an Id there is nothing to look a password up under, so the answer is no.
        Return Me.Id <> "" AndAlso Credentials.Holds(Me.Purpose)
    End Function

    ''' <summary>Forget the account's password.</summary>
    Public Function SignOut() As Boolean
        Return Credentials.Forget(Me.Purpose)
    End Function

    ''' <summary>The mail port for a POP account, or nothing for any other transport.</summary>
    Public Function Opened() As IMailPort

        ' Gmail and unknown transports get no port here.
        If Not Me.Transport.Equals(MailAccount.PopTransport, StringComparison.OrdinalIgnoreCase) Then Return Nothing

        Return New Pop3Transport(New Pop3Service() With {
            .Host = Me.Host,
            .Port = Me.Port,
            .UseSsl = Me.Ssl,
            .Username = Me.Username,
            .Password = Me.Secret()
        })

    End Function

    ''' <summary>Whether the account belongs to this computer — yes also when it names no computer.</summary>
    Public Function Ours() As Boolean

        ' An account that names no computer is taken as belonging to every computer.
        If Me.Machine = "" Then Return True
        Return Me.Machine.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>The folder the account's own files rest in — made when needed, ignored when it can't be made.</summary>
    Private Shared Function Aside() As String

        Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Mail")

        Try
            ' Failure is ignored, so callers may get a path whose folder does not exist.
            IO.Directory.CreateDirectory(folder)
        Catch ex As Exception

        End Try

        Return folder

    End Function

    ''' <summary>A new random name for an account.</summary>
    Public Shared Function Fresh() As String
        ' The N format gives 32 hex digits, and the first 16 are kept, so each new Id is 16 hex
        ' characters.
        Return Guid.NewGuid().ToString("N").Substring(0, 16)
    End Function

    Private Shared Function Numbered(ByVal Said As String, ByVal Fallback As Integer) As Integer

        Dim number As Integer
        ' Empty, missing, non-numeric or out-of-range text gives the fallback.
        If Integer.TryParse(Said, number) Then Return number
        Return Fallback

    End Function

    ''' <summary>How many hours spam is kept, from the marker's KeepSpamHours, or else from the older KeepSpamDays read as days, where the old value of thirty falls back to the default.</summary>
    Private Shared Function KeptFor(ByVal Hours As String, ByVal Days As String) As Integer

        ' -1 marks an hours value that is missing or unreadable. A negative value written in the
        ' file is treated the same way.
        Dim value As Integer = MailAccount.Numbered(Hours, -1)
        If value >= 0 Then Return Math.Min(MailAccount.MostSpamKeepHours, value)

        Dim old As Integer = MailAccount.Numbered(Days, -1)
        ' The old default of 30 days maps to the current default rather than to 720 hours. Days
        ' are multiplied as Long, so huge counts cap at 87600 instead of overflowing. For example,
        ' 7 days gives 168 hours, and 5000 days gives 87600.
        If old >= 0 AndAlso old <> 30 Then Return CInt(Math.Min(MailAccount.MostSpamKeepHours, old * 24L))

        Return MailAccount.DefaultSpamKeepHours

    End Function

End Class
