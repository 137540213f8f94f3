Imports System.IO
Imports System.Text
Imports FenreVel
Imports MimeKit
Imports Xunit

''' <summary>
''' FenreVel's mail, spam, contacts and password book, on mailboxes, messages,
''' cards and books made in a temporary folder.
''' </summary>
Public Class MailTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so every test gets its own folder,
    ''' named with a fresh GUID so that runs never share files.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "MailTests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Index paths reported by each mailbox that Opened makes; Dispose deletes each one besides the
    ''' folder, so an index kept outside Folder is removed as well.
    ''' </summary>
    Private ReadOnly Indexes As New List(Of String)

    ''' <summary>
    ''' Runs before each test, so the folder exists before Account, the contact book or the password
    ''' book write into it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>
    ''' Runs after each test, even one that failed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every delete sits in an empty Try so that a file still locked or already gone never
        ' turns a passed test into a failure; the folder goes first, and an index inside it is
        ' then already gone.
        Try : Directory.Delete(Folder, True) : Catch : End Try
        For Each Made In Indexes
            Try : File.Delete(Made) : Catch : End Try
        Next
    End Sub

    ''' <summary>A mail account for a mailbox folder beside a contact book, as a PIM folder holds them.</summary>
    Private Function Account(Optional Name As String = "Box") As MailAccount
        ' The mailbox root is Folder\Mail\Name, so a contact book made at Folder level sits beside
        ' the Mail folder; the optional name lets a test keep a second account in its own folder.
        Dim Known As New MailAccount(Path.Combine(Folder, "Mail", Name)) With {
            .Address = "owner@home.example", .DisplayName = "Owner Person", .Host = "pop.home.example", .LeaveOnServer = True,
            .SpamFeeds = False, .SpamAge = False}
        Return Known
    End Function

    ''' <summary>
    ''' Builds one plain-text message addressed to the owner; the From text may carry a display
    ''' name, since it is parsed as a mailbox address.
    ''' </summary>
    Private Shared Function Message(From As String, Subject As String, Optional Body As String = "Hello there.", Optional Bulk As Boolean = False) As MimeMessage
        Dim Made As New MimeMessage()
        Made.From.Add(MailboxAddress.Parse(From))
        Made.To.Add(MailboxAddress.Parse("owner@home.example"))
        Made.Subject = Subject
        ' A new GUID for each message keeps two messages with the same sender and subject
        ' distinct.
        Made.MessageId = Guid.NewGuid().ToString("N") & "@sender.example"
        ' A fixed send time keeps each message independent of the clock running the test.
        Made.Date = New DateTimeOffset(2024, 5, 1, 10, 0, 0, TimeSpan.Zero)
        ' The two list headers make the message look like bulk mail, which the check test expects
        ' to be filed under Newsletters.
        If Bulk Then
            Made.Headers.Add("List-Unsubscribe", "<mailto:leave@news.example>")
            Made.Headers.Add("List-Id", "Weekly News <weekly.news.example>")
        End If
        Made.Body = New TextPart("plain") With {.Text = Body}
        Return Made
    End Function

    ''' <summary>A host holding messages, as the caller of the library hands one in.</summary>
    Private Class FakePort
        Implements IMailPort

        ''' <summary>
        ''' UID mapped to the message's raw bytes, as a host would store it; holding a UID a second
        ''' time replaces its bytes.
        ''' </summary>
        Public ReadOnly Held As New Dictionary(Of String, Byte())

        ''' <summary>
        ''' Serialises with WriteTo, so Summaries and Collect parse and hand out exactly the bytes a
        ''' real download would give.
        ''' </summary>
        Public Sub Hold(Uid As String, One As MimeMessage)
            Using Bytes As New MemoryStream()
                One.WriteTo(Bytes)
                Held(Uid) = Bytes.ToArray()
            End Using
        End Sub

        Public ReadOnly Property Name As String Implements IMailPort.Name
            Get
                Return "fake"
            End Get
        End Property
        ''' <summary>
        ''' The three constants below say the port is set up, allows deletion and holds no
        ''' unreadable messages.
        ''' </summary>
        Public ReadOnly Property IsConfigured As Boolean = True Implements IMailPort.IsConfigured
        Public ReadOnly Property CanDelete As Boolean = True Implements IMailPort.CanDelete
        Public ReadOnly Property Unreadable As Integer = 0 Implements IMailPort.Unreadable
        Public Function HasUids() As Boolean Implements IMailPort.HasUids
            Return True
        End Function
        ''' <summary>
        ''' A throwaway MemoryStream serves as the session handle, since there is no connection to
        ''' close.
        ''' </summary>
        Public Function Session() As IDisposable Implements IMailPort.Session
            Return New MemoryStream()
        End Function
        Public Function Listing() As List(Of String) Implements IMailPort.Listing
            Return Held.Keys.ToList()
        End Function
        ''' <summary>
        ''' Every held UID; with HasUids returning True, the caller can tell by UID which messages
        ''' it already has.
        ''' </summary>
        Public Function Uids() As HashSet(Of String) Implements IMailPort.Uids
            Return New HashSet(Of String)(Held.Keys)
        End Function
        Public Function HostCount() As Integer Implements IMailPort.HostCount
            Return Held.Count
        End Function
        ''' <summary>
        ''' Identify and Mark find nothing here, so the tests never rely on either.
        ''' </summary>
        Public Function Identify(Uid As String) As MailSummary Implements IMailPort.Identify
            Return Nothing
        End Function
        Public Function Mark(Uid As String) As Boolean Implements IMailPort.Mark
            Return False
        End Function
        Public Sub Abandon() Implements IMailPort.Abandon
        End Sub
        ''' <summary>
        ''' Summarises only the UIDs not in Known, and all of them when Known is Nothing; for
        ''' example, holding 1 to 4 with Known {1, 2} yields summaries for 3 and 4 only.
        ''' </summary>
        Public Function Summaries(Known As ICollection(Of String)) As List(Of MailSummary) Implements IMailPort.Summaries
            Dim Found As New List(Of MailSummary)
            For Each Pair In Held
                If Known IsNot Nothing AndAlso Known.Contains(Pair.Key) Then Continue For
                Using Bytes As New MemoryStream(Pair.Value)
                    Dim One As MimeMessage = MimeMessage.Load(Bytes)
                    ' Bytes records the raw size; the sender, subject and other fields come from
                    ' MailStore.Described reading the parsed headers.
                    Dim Summary As New MailSummary With {.Uid = Pair.Key, .Bytes = Pair.Value.Length}
                    MailStore.Described(One.Headers, Summary, "")
                    Found.Add(Summary)
                End Using
            Next
            Return Found
        End Function
        ''' <summary>
        ''' Copies the stored bytes into the caller's stream and returns their count, or returns -1
        ''' for a UID the port does not hold.
        ''' </summary>
        Public Function Collect(Uid As String, Into As Stream) As Long Implements IMailPort.Collect
            If Not Held.ContainsKey(Uid) Then Return -1
            Into.Write(Held(Uid), 0, Held(Uid).Length)
            Return Held(Uid).Length
        End Function
        ''' <summary>
        ''' Deletes nothing, so the messages stay held and a second Check finds the same UIDs on the
        ''' port again.
        ''' </summary>
        Public Function Remove(Uids As IEnumerable(Of String)) As DeleteReport Implements IMailPort.Remove
            Return New DeleteReport()
        End Function
    End Class

    ''' <summary>
    ''' Mailbox.Make returns Nothing on failure, and WhyNot then gives the reason as the assertion
    ''' message; the index path is recorded for Dispose.
    ''' </summary>
    Private Function Opened(Known As MailAccount) As Mailbox
        Dim Box As Mailbox = Mailbox.Make(Known.Root, Known)
        Assert.True(Box IsNot Nothing, Mailbox.WhyNot)
        Indexes.Add(Box.Account.IndexPath)
        Return Box
    End Function

    ' ---- A check collects new mail, classifies it and files it in its basket ----

    <Fact>
    Public Sub CheckFilesCollectedMailByTheJudgment()
        ' Leads the main check test: four messages, each expected to end up in a different basket.
        Dim Known As MailAccount = Account()
        ' The contact book sits beside the Mail folder, where ContactsNear finds it.
        Dim Book As New ContactList(ContactList.ReadyBook(Path.Combine(Folder, ContactList.HouseName)))
        Dim Friend_ As New Contact With {.FormattedName = "Jane Friend"}
        Friend_.Emails.Add(New ContactField("jane@friends.example"))
        Book.Add(Friend_)
        ' The book is saved before the mailbox is opened, so Judging can find it on disk.
        Book.Save()

        Using Box As Mailbox = Opened(Known)
            ' The judgment is built with a Feeds folder inside Folder, so nothing it writes leaves
            ' the test's own folder.
            Dim Judged As MailJudgment = MailScan.Judging(Box.Account, Path.Combine(Folder, "Feeds"))
            Assert.True(Judged.Book IsNot Nothing, "the contact book beside the mailbox was not found")
            ' Accuse returns True when the mark is new; this one marks the second sender's address
            ' as spam before any mail arrives.
            Assert.True(Judged.Marks.Accuse(SpamMark.Address, "crook@bad.example"))

            Dim Port As New FakePort()
            ' One message per expected basket: from a contact to Inbox, from the marked address to
            ' Spam, with list headers to Newsletters, and from a stranger to Unknown.
            Port.Hold("1", Message("Jane Friend <jane@friends.example>", "Lunch #2 on Friday?"))
            Port.Hold("2", Message("crook@bad.example", "You have won"))
            Port.Hold("3", Message("Weekly News <news@weekly.example>", "This week in gardening", Bulk:=True))
            Port.Hold("4", Message("Someone New <new@stranger.example>", "A question about the bike"))

            ' This check uses the judgment's own filter, so contacts and marks take part in the
            ' filing.
            Dim Report As ScanReport = New MailScan(Box, Port, Judged.Filter) With {.Judgment = Judged}.Check()

            Assert.True(Report.Ok, Report.Trouble)
            Assert.Equal(4, Report.Stored)
            ' Keyed by sender, which works because the four senders differ; a repeated sender
            ' would make ToDictionary throw.
            Dim Filed = Box.Index.Everything().ToDictionary(Function(R) R.FromAddress, Function(R) R)
            Assert.Equal(MailBasket.Inbox, Filed("jane@friends.example").Basket)
            Assert.Equal(MailBasket.Spam, Filed("crook@bad.example").Basket)
            Assert.Equal(MailBasket.Newsletters, Filed("news@weekly.example").Basket)
            Assert.Equal(MailBasket.Unknown, Filed("new@stranger.example").Basket)
            ' Each file sits in its basket's folder, and a second check takes nothing twice.
            For Each Row In Filed.Values
                ' Row.Path is relative to the mailbox root.
                Assert.True(File.Exists(Path.Combine(Box.Root, Row.Path)), Row.Path)
                ' BasketOf reads the basket back from the path alone, so the file's folder must
                ' agree with the basket recorded in the index.
                Assert.Equal(Row.Basket, MailStore.BasketOf(Row.Path).Value)
            Next
            ' The port still holds all four messages, so this proves a second check skips what it
            ' already has: nothing new is stored and the index still has four rows.
            Dim Again As ScanReport = New MailScan(Box, Port, Judged.Filter) With {.Judgment = Judged}.Check()
            Assert.Equal(0, Again.Stored)
            Assert.Equal(4, Box.Index.Everything().Count)
        End Using
    End Sub

    <Fact>
    Public Sub SortMovesAStrangerToTheInboxOnceTrusted()
        ' A stranger's message goes to Unknown, and is moved once its sender is trusted.
        Dim Known As MailAccount = Account()
        Using Box As Mailbox = Opened(Known)
            Dim Judged As New MailJudgment(Box.Account, Nothing, Path.Combine(Folder, "Feeds"))
            Dim Port As New FakePort()
            Port.Hold("1", Message("Someone New <new@stranger.example>", "A question about the bike"))
            Call New MailScan(Box, Port, Judged.Filter).Check()
            ' The Print is read before the move, because the test later finds the same row by it
            ' after the row's path has changed.
            Dim Print As String = Box.Index.Rows(MailBasket.Unknown, "").Single().Print

            ' Trust returns True only when the address is newly trusted; the repeat call returns
            ' False.
            Assert.True(Judged.Trust("new@stranger.example"))
            Assert.False(Judged.Trust("new@stranger.example"))
            Dim Sorted As SortReport = MailSort.Promote(Box, Judged)

            Assert.Equal(1, Sorted.Moved)
            ' Found again by its Print; the row now names an Inbox path, and a file exists there.
            Dim Row As MailRow = Box.Index.Row(Print)
            Assert.Equal(MailBasket.Inbox, Row.Basket)
            Assert.True(File.Exists(Path.Combine(Box.Root, Row.Path)))
            Assert.Equal(MailBasket.Inbox, MailStore.BasketOf(Row.Path).Value)
            ' The trust is kept in the mailbox's allow list, so a judgment made afresh has it too.
            Assert.Equal("known sender", New MailJudgment(MailAccount.Read(Known.Root), Nothing, Path.Combine(Folder, "Feeds")).Vouched("new@stranger.example", ""))
        End Using
    End Sub

    <Fact>
    Public Sub SortCountsAsDoubtfulOnlyForgedMailLeftInUnknownSenders()
        ' Expects that a forged newsletter from a known sender is not left among Unknown senders
        ' and is not counted as doubtful.
        Dim Known As MailAccount = Account()
        Dim Book As New ContactList(ContactList.ReadyBook(Path.Combine(Folder, ContactList.HouseName)))
        Dim Sender As New Contact With {.FormattedName = "Weekly News"}
        Sender.Emails.Add(New ContactField("news@weekly.example"))
        Book.Add(Sender)
        Book.Save()
        Using Box As Mailbox = Opened(Known)
            Dim Judged As MailJudgment = MailScan.Judging(Box.Account, Path.Combine(Folder, "Feeds"))
            Dim Port As New FakePort()
            ' A newsletter from a sender in the contacts that the host says is forged; it is filed in Newsletters.
            Dim Forged As MimeMessage = Message("Weekly News <news@weekly.example>", "This week in gardening", Bulk:=True)
            ' The host's result header reports a failed DMARC check for this message.
            Forged.Headers.Add("Authentication-Results", "pop.home.example; dmarc=fail")
            Port.Hold("1", Forged)
            ' Filed first by a fresh SpamFilter with no contacts or marks; only Rejudge below
            ' applies the judgment that knows the sender.
            Call New MailScan(Box, Port, New SpamFilter()).Check()

            Dim Sorted As SortReport = MailSort.Rejudge(Box, Judged)

            Assert.NotEqual(MailBasket.Unknown, Box.Index.Everything().Single().Basket)
            Assert.Equal(0, Sorted.Doubtful)
        End Using
    End Sub

    <Fact>
    Public Sub IndexIsRebuiltFromTheFilesAlone()
        ' Expects that emptying the index table and rebuilding it recovers every message from the
        ' stored files.
        Dim Known As MailAccount = Account()
        Using Box As Mailbox = Opened(Known)
            Dim Port As New FakePort()
            Port.Hold("1", Message("a@one.example", "First"))
            Port.Hold("2", Message("b@two.example", "Second"))
            Call New MailScan(Box, Port, New SpamFilter()).Check()
            ' Raw SQL clears every row while the message files stay on disk.
            Box.Index.Run("DELETE FROM Messages")

            ' Rebuild returns the number of messages it found in the files.
            Assert.Equal(2, Box.Rebuild())
            Assert.Equal({"a@one.example", "b@two.example"}, Box.Index.Everything().Select(Function(R) R.FromAddress).OrderBy(Function(A) A).ToArray())
            ' The test expects rebuilt rows to be present and filed as Unknown, whatever basket
            ' they held before.
            Assert.True(Box.Index.Everything().All(Function(R) R.Present AndAlso R.Basket = MailBasket.Unknown))
        End Using
    End Sub

    ' ---- The spam filter's rules ----

    <Fact>
    Public Sub FilterMarksBySpamMarkAndClearsByAllowlist()
        Dim Known As MailAccount = Account()
        ' Saving writes the account's marker, so MailAccount.Read below can find it again.
        Assert.True(Known.Save())
        Dim Judged As New MailJudgment(Known, Nothing, Path.Combine(Folder, "Feeds"))

        Dim Marked As New MailSummary With {.FromAddress = "offers@deals.example", .Subject = "Big savings", .ToLine = "owner@home.example"}
        Judged.Filter.Classify(Marked)
        ' Before any mark, this sender is not judged spam.
        Assert.NotEqual(MailBasket.Spam, Marked.Basket)

        ' A mark is saved in the mailbox's spam list and read back by a judgment made afresh.
        Assert.True(Judged.Marks.Accuse(SpamMark.Domain, "someone@deals.example"))
        ' A judgment made from the saved account must read the domain mark back from the mailbox's
        ' spam list.
        Dim Again As New MailJudgment(MailAccount.Read(Known.Root), Nothing, Path.Combine(Folder, "Feeds"))
        Again.Filter.Classify(Marked)
        Assert.Equal(MailBasket.Spam, Marked.Basket)
        ' The test expects a matching mark to decide the verdict outright, not just add to a
        ' score.
        Assert.True(Marked.Decisive)
        Assert.Contains("deals.example is a domain you marked as spam", Marked.ScoreReason)

        ' An allowed sender is cleared before any mark is asked.
        Again.Trust("offers@deals.example")
        ' Classifying the same summary again overwrites its earlier verdict; trust is checked
        ' before marks, so the domain mark no longer applies.
        Again.Filter.Classify(Marked)
        Assert.Equal(MailBasket.Inbox, Marked.Basket)
        Assert.Contains("Allowlist: known sender", Marked.ScoreReason)
    End Sub

    <Fact>
    Public Sub FilterWeighsRulesThatDoNotDecide()
        ' Expects that rules which do not decide add up points, and that a missing sender decides
        ' on its own.
        Dim Judged As New MailJudgment(Account(), Nothing, Path.Combine(Folder, "Feeds"))
        ' Nobody named, and sent from a server's generated name: 5 + 2 points, over the line of 5.
        Dim Crowd As New MailSummary With {.FromAddress = "x@vps-1a2b3c.example.net", .Subject = "hello"}
        Judged.Filter.Classify(Crowd)
        Assert.Equal(MailBasket.Spam, Crowd.Basket)
        ' Spam by score: the verdict is not decisive.
        Assert.False(Crowd.Decisive)
        Assert.Equal(7.0, Crowd.SpamScore, 3)

        ' An empty sender is decisive, with no score needed.
        Dim NoSender As New MailSummary With {.FromAddress = "", .ToLine = "owner@home.example"}
        Judged.Filter.Classify(NoSender)
        Assert.True(NoSender.Decisive)
        Assert.Equal(MailBasket.Spam, NoSender.Basket)
    End Sub

    <Fact>
    Public Sub LookalikeProbePasses()
        ' The test passes only when Run returns an empty list.
        Assert.Equal(New List(Of String), LookalikeProbe.Run())
    End Sub

    ' ---- Contacts ----

    <Fact>
    Public Sub VcfKeepsFieldsAddressesAndLinks()
        ' A round trip of one vCard file keeping names, fields, addresses, categories, extras and
        ' a link.
        Dim Where As String = Path.Combine(Folder, "People.vcf")
        Dim List As New ContactList(Where)
        ' A comma and a semicolon with a line feed are characters vCard must escape; both must
        ' come back unchanged.
        Dim Jane As New Contact With {.Organization = "Acme, Inc.", .Note = "Met at the fair;" & vbLf & "likes tea"}
        ' SetName splits the full name into prefix, given, additional, family and suffix, checked
        ' after reading.
        Jane.SetName("Dr. Jane Q Doe Jr.")
        ' After reading, pref becomes the Preferred flag and only cell stays among the kinds.
        Jane.Phones.Add(New ContactField("+1 555 123 4567", {"cell", "pref"}))
        Jane.Emails.Add(New ContactField("jane@doe.example", {"home"}))
        Jane.Addresses.Add(New ContactAddress With {.Street = "1 Main St", .Locality = "Springfield", .Region = "IL", .PostalCode = "62701", .Country = "USA", .Kinds = New List(Of String) From {"home"}})
        ' Added in lower case, read back capitalised.
        Jane.AddCategory("family")
        ' An unknown X- property with its parameters is expected to survive as an extra.
        Jane.Extras.Add(New ContactExtra With {.Name = "X-SHOE-SIZE", .Parameters = "TYPE=eu", .Value = "38"})
        Dim John As New Contact
        John.SetName("John Doe")
        List.Add(Jane)
        List.Add(John)
        ' Link returns True when the relation is made between two contacts already in the list.
        Assert.True(List.Link(Jane, John, "spouse"))
        List.Save()

        Dim Read As New ContactList(Where)
        Read.Load()
        Assert.Equal(2, Read.Count)
        Dim Her As Contact = Read.Find(Jane.Uid)
        Assert.Equal("Dr. Jane Q Doe Jr.", Her.FormattedName)
        Assert.Equal({"Dr.", "Jane", "Q", "Doe", "Jr."}, {Her.Prefix, Her.Given, Her.Additional, Her.Family, Her.Suffix})
        Assert.Equal("Acme, Inc.", Her.Organization)
        Assert.Equal("Met at the fair;" & vbLf & "likes tea", Her.Note)
        Assert.Equal("+1 555 123 4567", Her.MainPhone)
        Assert.True(Her.Phones(0).Preferred)
        Assert.Equal({"cell"}, Her.Phones(0).Kinds.ToArray())
        ' Lookup by email ignores angle brackets and letter case.
        Assert.Same(Her, Read.WithEmail("<JANE@doe.example>"))
        ' OneLine joins street, locality, region with postal code, and country.
        Assert.Equal("1 Main St, Springfield, IL 62701, USA", Her.MainAddress.OneLine)
        Assert.Equal("home", Her.MainAddress.Label)
        Assert.Equal({"Family"}, Her.Categories.ToArray())
        Assert.Equal("38", Her.Extras.Single(Function(X) X.Name = "X-SHOE-SIZE").Value)
        ' The link leads both ways, each side named by its relation.
        Assert.Same(Read.Find(John.Uid), Read.Target(Her.Links.Single()))
        Assert.Equal("spouse", Her.Links.Single().Kinds(0))
        ' OneWayLinks is empty, so each link has its reverse.
        Assert.Empty(Read.OneWayLinks())
    End Sub

    <Fact>
    Public Sub GoogleExportIsTidiedAndMerged()
        Dim Where As String = Path.Combine(Folder, "Book.vcf")
        Dim List As New ContactList(Where)
        ' A Google-style export: a grouped phone with its label line, a system group among the
        ' categories and an escaped comma in the address.
        Dim Export As String = String.Join(vbCrLf, {
            "BEGIN:VCARD", "VERSION:3.0", "FN:Ann Lee", "N:Lee;Ann;;;",
            "EMAIL;TYPE=INTERNET;TYPE=WORK:ann@work.example",
            "item1.TEL:+44 20 7946 0000", "item1.X-ABLABEL:Office",
            "CATEGORIES:myContacts,friends", "END:VCARD",
            "BEGIN:VCARD", "VERSION:3.0", "FN:Bo Chen", "N:Chen;Bo;;;",
            "EMAIL:bo@chen.example", "ADR;TYPE=HOME:;;2 High\, St;Leeds;;LS1;UK", "END:VCARD"}) & vbCrLf
        Dim First As MergeReport = List.Merge(Export)
        Assert.Equal(2, First.Added)
        Dim Ann As Contact = List.WithEmail("ann@work.example")
        ' TYPE=INTERNET is dropped and WORK lower-cased, leaving a single kind.
        Assert.Equal({"work"}, Ann.Emails(0).Kinds.ToArray())
        ' The escaped comma in the address is unescaped.
        Assert.Equal("2 High, St", List.Contacts.Single(Function(C) C.Family = "Chen").MainAddress.Street)

        ' The same export again changes nothing; a card adding a phone fills it in.
        Assert.Equal(2, List.Merge(Export).Unchanged)
        ' The email differs from the stored one only in case and still matches the existing card,
        ' so the phone is filled in and one card counts as updated.
        Dim More As MergeReport = List.Merge("BEGIN:VCARD" & vbCrLf & "FN:Bo Chen" & vbCrLf & "EMAIL:BO@chen.example" & vbCrLf & "TEL:0113 496 0000" & vbCrLf & "END:VCARD" & vbCrLf)
        Assert.Equal(1, More.Updated)
        List.Save()

        Dim Read As New ContactList(Where)
        Read.Load()
        Dim Again As Contact = Read.WithEmail("ann@work.example")
        ' Google's own group and its label extras are dropped; the user's category is kept, capitalised.
        Assert.Equal({"Friends"}, Again.Categories.ToArray())
        Assert.DoesNotContain(Again.Extras, Function(X) X.Name = "X-ABLABEL")
        Assert.Equal("0113 496 0000", Read.Contacts.Single(Function(C) C.Family = "Chen").MainPhone)
    End Sub

    <Fact>
    Public Sub BookKeepsOneCardAFile()
        ' ReadyBook returns the folder path the book uses, holding one card per file.
        Dim Where As String = ContactList.ReadyBook(Path.Combine(Folder, "Contacts"))
        Dim Book As New ContactList(Where)
        Dim Ann As New Contact
        Ann.SetName("Ann Lee")
        Book.Add(Ann)
        Dim Bo As New Contact
        Bo.SetName("Bo Chen")
        Book.Add(Bo)
        Book.Save()
        ' Each card is saved to its own file named after the display name, listed in name order
        ' here.
        Assert.Equal({"Ann Lee.vcf", "Bo Chen.vcf"}, ContactList.EveryCardFile(Where).Select(AddressOf Path.GetFileName).ToArray())

        Assert.True(Book.Remove(Bo))
        ' Saving after Remove deletes the removed card's file, so a fresh load sees only the
        ' remaining card.
        Book.Save()
        Dim Read As New ContactList(Where)
        Read.Load()
        Assert.Equal({"Ann Lee"}, Read.Contacts.Select(Function(C) C.DisplayName).ToArray())
    End Sub

    <Fact>
    Public Sub BookKeepsTheCardsOfAFileRewrittenWithSeveral()
        Dim Where As String = ContactList.ReadyBook(Path.Combine(Folder, "Contacts"))
        Dim Book As New ContactList(Where)
        Dim Ann As New Contact
        Ann.SetName("Ann Lee")
        Book.Add(Ann)
        Book.Save()
        ' Another program writes a second card into Ann's file.
        Dim AnnFile As String = Path.Combine(Where, "Ann Lee.vcf")
        ' The file now holds two cards instead of one.
        File.WriteAllText(AnnFile, "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Ann Lee" & vbCrLf & "N:Lee;Ann;;;" & vbCrLf & "END:VCARD" & vbCrLf &
                                   "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Bo Chen" & vbCrLf & "N:Chen;Bo;;;" & vbCrLf & "END:VCARD" & vbCrLf)
        ' The file's time is set a minute ahead so Rescan sees it as changed even if it was
        ' written within the timestamp's resolution of the last Save.
        File.SetLastWriteTimeUtc(AnnFile, DateTime.UtcNow.AddMinutes(1))
        Book.Rescan()
        Book.Save()
        Dim Read As New ContactList(Where)
        Read.Load()
        ' Both cards from the rewritten file are expected to survive the next Save and load.
        Assert.Equal({"Ann Lee", "Bo Chen"}, Read.Contacts.Select(Function(C) C.DisplayName).OrderBy(Function(N) N).ToArray())
    End Sub

    ' ---- The password book ----

    <Fact>
    Public Sub PasswordBookOpensWhatItSavedAndRefusesAWrongPassphrase()
        Dim Where As String = Path.Combine(Folder, PasswordBook.FileName)
        Dim Why As String = ""
        Using Book As PasswordBook = PasswordBook.Open(Where)
            ' No book exists on disk before the first Save.
            Assert.False(Book.Exists)
            ' Start refuses a passphrase it judges too short and puts the reason into Why.
            Assert.False(Book.Start("too short", Why))
            Assert.True(Book.Start("correct horse battery", Why), Why)
            Assert.True(Book.Add(New PasswordEntry With {.Site = "Bank", .Address = "https://bank.example", .UserName = "ann", .Password = "s3cret!", .Notes = "PIN 1234"}))
            Assert.True(Book.Save(Why), Why)
        End Using
        ' The password does not appear as plain text anywhere in the saved file.
        Assert.DoesNotContain("s3cret!", File.ReadAllText(Where))

        Using Book As PasswordBook = PasswordBook.Open(Where)
            Assert.True(Book.Exists)
            Assert.False(Book.UnlockWith("wrong horse battery"))
            ' After a failed unlock, Find returns Nothing; with no entries visible, the ?. gives
            ' Find a Nothing Id.
            Assert.Null(Book.Find(Book.Entries.FirstOrDefault()?.Id))
            ' Spaces around the passphrase are ignored when unlocking.
            Assert.True(Book.UnlockWith("  correct horse battery  "))
            Dim One As PasswordEntry = Book.ForAddress("https://bank.example").Single()
            Assert.Equal("s3cret!", One.Password)
            Assert.Equal("PIN 1234", One.Notes)
            Assert.False(One.Damaged)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordBookShowsATamperedFieldAsDamaged()
        Dim Where As String = Path.Combine(Folder, PasswordBook.FileName)
        Dim Why As String = ""
        Using Book As PasswordBook = PasswordBook.Open(Where)
            Book.Start("correct horse battery", Why)
            Book.Add(New PasswordEntry With {.Site = "Shop", .UserName = "bo", .Password = "pa55word"})
            Assert.True(Book.Save(Why), Why)
        End Using
        ' The entry's user name is changed outside the book: its sealed password no longer belongs to it.
        File.WriteAllText(Where, File.ReadAllText(Where).Replace("UserName=""bo""", "UserName=""eve"""))

        ' The entry whose user name was changed outside the book is expected to open as damaged,
        ' with an empty password.
        Using Book As PasswordBook = PasswordBook.Open(Where)
            Assert.True(Book.UnlockWith("correct horse battery"))
            Assert.Equal(1, Book.DamagedCount)
            Assert.Equal("", Book.Entries.Single().Password)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordBookKeepsItsKeyWhenAnEmptyBookOfAnotherKeyLiesOnDisk()
        Dim Where As String = Path.Combine(Folder, PasswordBook.FileName)
        Dim Other As String = Path.Combine(Folder, "Other" & PasswordBook.Extension)
        Dim Why As String = ""
        Using Book As PasswordBook = PasswordBook.Open(Where)
            Assert.True(Book.Start("correct horse battery", Why), Why)
            Book.Add(New PasswordEntry With {.Site = "Bank", .UserName = "ann", .Password = "s3cret!"})
            Assert.True(Book.Save(Why), Why)
            ' Another PC starts a book of its own, with no entries, and it lands on this file.
            Using Theirs As PasswordBook = PasswordBook.Open(Other)
                Assert.True(Theirs.Start("correct horse battery", Why), Why)
                Assert.True(Theirs.Save(Why), Why)
            End Using
            ' Overwrites the open book's file with an empty book started elsewhere under its own
            ' key, while Book stays open.
            File.Copy(Other, Where, True)
            Book.Add(New PasswordEntry With {.Site = "Shop", .UserName = "bo", .Password = "pa55word"})
            ' The open book saves again over the copied file.
            Assert.True(Book.Save(Why), Why)
        End Using

        Using Book As PasswordBook = PasswordBook.Open(Where)
            ' The reopened book must still unlock with the original book's key and show both
            ' entries undamaged.
            Assert.True(Book.UnlockWith("correct horse battery"))
            Assert.Equal(2, Book.Entries.Count)
            Assert.Equal(0, Book.DamagedCount)
        End Using
    End Sub

    ' ---- settings files the mail keeps ----

    <Fact>
    Public Sub AccountMarkerRoundTripsThroughItsIniFile()
        Dim Known As MailAccount = Account()
        ' A keep time far too large, read back capped at MostSpamKeepHours.
        Known.SpamKeepHours = 100000
        Known.Port = 110
        Assert.True(Known.Save())
        Dim Marker As String = MailAccount.MarkerIn(Known.Root)
        ' The marker is an INI file with a Server section.
        Assert.Contains("[Server]", File.ReadAllText(Marker))
        Dim Read As MailAccount = MailAccount.Read(Known.Root)
        Assert.Equal(Known.Id, Read.Id)
        Assert.Equal(110, Read.Port)
        Assert.Equal(MailAccount.MostSpamKeepHours, Read.SpamKeepHours)
        Assert.Equal("owner@home.example", Read.Address)

        ' Keys are matched whatever their case, and a missing key takes its default.
        File.WriteAllText(Marker, "[mailbox]" & vbCrLf & "ID=abc" & vbCrLf & "[SpamWatch]" & vbCrLf & "KeepSpamDays=7" & vbCrLf)
        Dim Sparse As MailAccount = MailAccount.Read(Known.Root)
        Assert.Equal("abc", Sparse.Id)
        ' The file gives seven days, read back as 7 × 24 = 168 hours.
        Assert.Equal(168, Sparse.SpamKeepHours)
        ' No transport key is given, so the default transport is used.
        Assert.Equal(MailAccount.PopTransport, Sparse.Transport)
    End Sub

End Class
