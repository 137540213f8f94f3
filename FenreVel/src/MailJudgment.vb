''' <summary>
''' What decides, for one mailbox, where a message belongs: the spam filter with its rules in the
''' order they are asked, and what those rules know of the owner: the account, the contacts, the
''' allowed senders, the spam marks, the people written to, the scam feeds, the ages of domains,
''' the brands, the scripts and languages read. Built for an account with the contact book found
''' near its mailbox; Learn brings what it knows up to date from the mailbox itself.
''' </summary>
Public Class MailJudgment

    Public ReadOnly Property Account As MailAccount
    ''' <summary>The contact book the judgment was built with; Nothing when none could be had.</summary>
    Public ReadOnly Property Book As ContactList
    Public ReadOnly Property Contacts As ContactsRule
    Public ReadOnly Property Marks As SpamMarks
    Public ReadOnly Property Allowed As Allowlist
    Public ReadOnly Property Feeds As ScamFeeds
    Public ReadOnly Property Ages As DomainAge
    Public ReadOnly Property Brands As BrandWatch
    Public ReadOnly Property Scripts As New ScriptWatch()
    Public ReadOnly Property Languages As New LanguageWatch()
    Public ReadOnly Property Filter As New SpamFilter()

    Private ReadOnly Written As WrittenRule
    Private ReadOnly Familiar As New FamiliarRule()
    Private ReadOnly Vocabulary As New LookalikeVocabulary()

    ''' <param name="Working">The folder the scam feeds and the domain ages are kept in; the usual one when empty.</param>
    Public Sub New(Known As MailAccount, Found As ContactList, Optional Working As String = "")
        _Account = Known
        _Book = Found
        Dim Folder As String = If(String.IsNullOrEmpty(Working), ScamFeeds.Usually(), Working)
        _Contacts = New ContactsRule(Found, Known)
        _Marks = New SpamMarks(If(Known Is Nothing, Nothing, New Settings(Known.SpamPath)), SpamMarks.Shipped())
        _Allowed = New Allowlist(New Settings(If(Known Is Nothing, "", Known.AllowlistPath)))
        _Feeds = New ScamFeeds(Folder)
        _Ages = New DomainAge(Folder)
        _Brands = New BrandWatch(If(Known Is Nothing, Nothing, {Known.Address, Known.Host}))
        Written = New WrittenRule(Known)

        ' What the owner's own mail makes known, for the look-alike rule.
        If Known IsNot Nothing Then
            For Each Own In {Known.Address, Known.Username, Known.Host, Known.SmtpHost}
                Vocabulary.Learn(Own, KnownFrom.Yours)
            Next
        End If
        If Found IsNot Nothing Then
            For Each Card In Found.Contacts
                For Each Email In Card.Emails
                    Vocabulary.Learn(Email.Value, KnownFrom.Book)
                Next
            Next
        End If
        For Each Address In Allowed.Items
            Vocabulary.Learn(Address, KnownFrom.Allowed)
        Next

        ' The senders vouched for first, then what condemns outright, then what only weighs.
        For Each Rule As ISpamRule In {CType(New NoSenderRule(), ISpamRule), New AllowlistRule(Allowed), Contacts, Written,
                                       New GovernmentRule(), New OwnAddressRule(Known), New TaughtRule(Marks), New HostScoreRule(),
                                       New UnvouchedRule(), New BackscatterRule(Known), New CampaignRule(),
                                       New CrowdRule(Known, AddressOf KnowsSender), New ServerNameRule(),
                                       New ThrowawayRule(Ages, Known Is Nothing OrElse Known.SpamAge), New FreeMailOrderRule(),
                                       Familiar, New LookalikeRule(Vocabulary)}
            Filter.AddRule(Rule)
        Next
    End Sub

    ''' <summary>
    ''' Where the contact book for a mailbox is: a book folder named Contacts, or a MyContacts.vcf,
    ''' beside the mailbox or beside one of the folders above it (a PIM folder holds Mail and
    ''' Contacts side by side). "" when there is none.
    ''' </summary>
    Public Shared Function ContactsNear(Root As String) As String
        Try
            Dim Here As String = If(Root, "").TrimEnd(IO.Path.DirectorySeparatorChar)
            Do While Not String.IsNullOrEmpty(Here)
                Dim Book As String = IO.Path.Combine(Here, ContactList.HouseName)
                If ContactList.IsBookFolder(Book) Then Return Book
                Dim Loose As String = IO.Path.Combine(Here, ContactList.FileName)
                If IO.File.Exists(Loose) Then Return Loose
                Here = IO.Path.GetDirectoryName(Here)
            Loop
        Catch Ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>What the judgment rests on, as text: it changes whenever the account's choices, the contacts, the marks or the allowed senders change, so the mail already sorted is looked over again.</summary>
    Public Function Revision() As String
        Dim Choices As String = If(Account Is Nothing, "", String.Join(",", Account.SpamSelf, Account.SpamBitcoin, Account.SpamFeeds, Account.SpamScripts, Account.SpamAge, Account.SpamStrangers, Account.SpamKnownPercent))
        Dim Kept As String = String.Join(";", {SpamMark.Address, SpamMark.Domain, SpamMark.Subject, SpamMark.List, SpamMark.Body}.Select(Function(K) String.Join(",", Marks.Listed(K)))) & "|" & String.Join(",", Allowed.Items)
        Dim Contacted As String = If(Book Is Nothing, "", Book.Count.ToString() & "." & Book.Revision.ToString())
        Return "1|" & Choices & "|" & Contacted & "|" & ToHexString(Sha256Data(Text.Encoding.UTF8.GetBytes(Kept))).Substring(0, 16)
    End Function

    ''' <summary>Learns from the mailbox: whom the owner wrote to, which newsletters came before, and the scripts and languages of the mail kept.</summary>
    Public Sub Learn(Box As Mailbox)
        If Box Is Nothing Then Return
        Try
            Dim Sent As List(Of MailRow) = Box.Index.Rows(MailBasket.Sent, "").Concat(Box.Index.Rows(MailBasket.Outbox, "")).ToList()
            Dim Addressed As List(Of String) = Sent.SelectMany(Function(R) MailAddresses.Listed(R.ToLine).Concat(MailAddresses.Listed(R.CcLine))).ToList()
            Written.Learn(Addressed)
            For Each Address In Addressed
                Vocabulary.Learn(Address, KnownFrom.Written)
            Next
            Familiar.Learn(Box.Index.Rows(MailBasket.Newsletters, ""))
            Dim Kept As List(Of MailRow) = Box.Index.Rows(MailBasket.Inbox, "").Concat(Sent).ToList()
            Dim Cleared As List(Of String) = Box.Index.Everything().Where(Function(R) (R.Flags And MailMark.Cleared) <> 0).Select(Function(R) R.Subject).ToList()
            Scripts.Learn(Kept.Select(Function(R) R.Subject), Cleared)
            Languages.Learn(Kept.Select(Function(R) R.Subject), Cleared)
        Catch Ex As Exception
            ' What could not be learned leaves the judgment as it was.
        End Try
    End Sub

    ''' <summary>Why a sender is vouched for, under the host's verdict on a message: the allowed list, the contacts, being written to, a government; "" when nothing vouches.</summary>
    Public Function Vouched(Address As String, Verdict As String) As String
        Dim Asked As New MailSummary With {.FromAddress = If(Address, ""), .Verdict = If(Verdict, "")}
        For Each Rule As ISpamRule In {CType(New AllowlistRule(Allowed), ISpamRule), Contacts, Written, New GovernmentRule()}
            Dim Said As SpamRuleResult = Rule.Evaluate(Asked)
            If Said IsNot Nothing AndAlso Said.Decisive AndAlso Said.Score < 0 Then Return Said.Reason
        Next
        Return ""
    End Function

    ''' <summary>Whether the owner knows a sender: a contact, an allowed sender, or someone written to.</summary>
    Public Function KnowsSender(Address As String) As Boolean
        Return Contacts.Knows(Address) IsNot Nothing OrElse Allowed.Contains(Address) OrElse Written.Knows(Address)
    End Function

    ''' <summary>Puts a sender on the allowed list, so new mail from them goes to the Inbox; True when they were not on it before.</summary>
    Public Function Trust(Address As String) As Boolean
        If String.IsNullOrWhiteSpace(Address) OrElse Allowed.Contains(Address) Then Return False
        Allowed.Add(Address)
        Vocabulary.Learn(Address, KnownFrom.Allowed)
        Return Allowed.Contains(Address)
    End Function
End Class
