Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports MimeKit
Imports Xunit

''' <summary>
''' Mail as Desktop Minder does it, against the local mail server that .ci/mailserver runs
''' on 127.0.0.1: POP3S on 1995 and SMTP on 1025, accounts other@localhost (the mailbox here) and
''' minder@localhost (its correspondent). Mail's house is in a temporary folder: the Desktop folder
''' the program sees is one there. Each run marks its messages with a word of its own, and takes
''' them off the server again at the end.
''' </summary>
Public Class MailJobsTests
    Implements IDisposable

    Private Const Mine As String = "other@localhost"
    Private Const MySecret As String = "other-secret"
    Private Const Friend_ As String = "minder@localhost"
    Private Const FriendSecret As String = "minder-secret"

    Private ReadOnly Word As String = "run" & Guid.NewGuid().ToString("N").Substring(0, 10)
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "MailJobsTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Root As String
    Private ReadOnly Owner As New Form With {.ShowInTaskbar = False}
    Private ReadOnly WasDesktop As String = Environment.GetEnvironmentVariable("XDG_DESKTOP_DIR")
    Private ReadOnly WasContext As SynchronizationContext = SynchronizationContext.Current

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "Desktop"))
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.Combine(Folder, "Desktop"))
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' As the program's start makes them: mail's house, the calendars and the book of contacts.
        PimFolders.Ready()
        Root = Path.Combine(Mailboxes.HousePath(), "Local")
        ' The mailbox as Set Up Email makes it, its mail moved off the host; no look-ups on the web.
        Dim Known As New MailAccount(Root) With {.Address = Mine, .DisplayName = "Other", .Host = "localhost", .Port = 1995,
            .Ssl = True, .Username = Mine, .SmtpHost = "localhost", .SmtpPort = 1025, .LeaveOnServer = False,
            .SpamAge = False, .SpamFeeds = False}
        Using Made As Mailbox = Mailbox.Make(Root, Known)
            Assert.NotNull(Made)
        End Using
        Known.Remember(MySecret)
        Owner.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Owner.Dispose()
        Dim Known As MailAccount = MailAccount.Read(Root)
        If Known IsNot Nothing Then
            Known.SignOut()
            Try : File.Delete(Known.IndexPath) : Catch : End Try
        End If
        MailChecks.Forget(Root)
        For Each Account In {Mine, Friend_}
            Try
                Using Pop As New MailKit.Net.Pop3.Pop3Client()
                    Pop.Connect("localhost", 1995, True)
                    Pop.Authenticate(Account, If(Account = Mine, MySecret, FriendSecret))
                    For Each At In Enumerable.Range(0, Pop.Count).Where(Function(I) Pop.GetMessageHeaders(I)(HeaderId.Subject).Contains(Word)).ToList()
                        Pop.DeleteMessage(At)
                    Next
                    Pop.Disconnect(True)
                End Using
            Catch
            End Try
        Next
        Try : Directory.Delete(Folder, True) : Catch : End Try
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", WasDesktop)
        SynchronizationContext.SetSynchronizationContext(WasContext)
    End Sub

    ''' <summary>
    ''' Answers the dialogs that come up as a person pressing their OK (or Answer in a message
    ''' box), and keeps their titles.
    ''' </summary>
    Private NotInheritable Class Answering
        Implements IDisposable

        Public ReadOnly Seen As New List(Of String)
        Private ReadOnly Ticks As New Windows.Forms.Timer With {.Interval = 50}

        Public Sub New(Answer As DialogResult)
            AddHandler Ticks.Tick,
                Sub()
                    For Each Box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If Not Box.Modal OrElse Not Box.Visible OrElse Box.DialogResult <> DialogResult.None Then Continue For
                        Seen.Add(Box.GetType().Name)
                        If Box.AcceptButton IsNot Nothing Then Box.AcceptButton.PerformClick() Else Box.DialogResult = Answer
                    Next
                End Sub
            Ticks.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticks.Dispose()
        End Sub
    End Class

    ''' <summary>Sends a letter to an account of the server from the other one, as test data.</summary>
    Private Sub Delivered(From As String, Secret As String, [To] As String, Subject As String, Text As String)
        Dim Letter As New MimeMessage()
        Letter.From.Add(MailboxAddress.Parse(From))
        Letter.To.Add(MailboxAddress.Parse([To]))
        Letter.Subject = Subject & " " & Word
        Letter.Body = New TextPart("plain") With {.Text = Text}
        Using Port As New SmtpTransport("localhost", 1025, "StartTls", If(From = Mine, Friend_, From), Secret)
            Port.Connect()
            Port.Authenticate()
            Port.Send(Letter, MailboxAddress.Parse(From), {MailboxAddress.Parse([To])})
            Port.Disconnect()
        End Using
    End Sub

    ''' <summary>The messages of this run in a basket.</summary>
    Private Function InBasket(Which As MailBasket) As List(Of String)
        Dim Basket As String = Path.Combine(Root, MailStore.Folder(Which))
        If Not Directory.Exists(Basket) Then Return New List(Of String)
        Return Directory.GetFiles(Basket, "*.eml").Where(Function(F) File.ReadAllText(F).Contains(Word)).ToList()
    End Function

    ''' <summary>The item of a menu at the end of Captions, each one under the one before.</summary>
    Private Shared Function Item(Items As IEnumerable(Of ToolStripItem), ParamArray Captions As String()) As ToolStripMenuItem
        Dim Found As ToolStripMenuItem = Items.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(I) I.Text = Captions(0))
        Assert.True(Found IsNot Nothing, "No " & Captions(0) & " in the menu: " & String.Join(", ", Items.Select(Function(I) I.Text)))
        If Captions.Length = 1 Then Return Found
        Return Item(Found.DropDownItems.Cast(Of ToolStripItem)(), Captions.Skip(1).ToArray())
    End Function

    ''' <summary>The menu a message file gets in a mailbox's folder view.</summary>
    Private Function MenuOf(File_ As String) As IEnumerable(Of ToolStripItem)
        Return ItemMenu.Build({File_}, Owner, Nothing, Nothing).Items.Cast(Of ToolStripItem)()
    End Function

    ''' <summary>Check Mail on the mailbox's own menu; True once the check is over.</summary>
    Private Function Checked() As Boolean
        Dim Over As Boolean = False
        Item(MailVerbs.ForPlace(Root, Owner, Sub() Over = True), "Check Mail").PerformClick()
        Return Minder.Pumped(Function() Over)
    End Function

    ''' <summary>A letter from Friend_ filed in a basket of the mailbox, as collected mail is.</summary>
    Private Function Filed(Which As MailBasket, Subject As String) As String
        Dim Letter As New MimeMessage()
        Letter.From.Add(New MailboxAddress("Minder", Friend_))
        Letter.To.Add(MailboxAddress.Parse(Mine))
        Letter.Subject = Subject & " " & Word
        Letter.Body = New TextPart("plain") With {.Text = "Shall we meet on Friday?"}
        Using Box As Mailbox = Mailbox.Open(Root)
            Assert.NotEqual("", Box.Drafted(Letter, Which))
        End Using
        Return InBasket(Which).Single()
    End Function

    <Fact>
    Public Sub CheckMailCollectsFromTheServerAndFilesSpamByItsRules()
        Delivered(Friend_, FriendSecret, Mine, "Lunch on Friday", "Shall we have lunch on Friday at noon?")
        ' Mail that claims the owner's own address, with a Bitcoin address in it.
        Delivered(Mine, FriendSecret, Mine, "Your account is suspended", "Send 0.5 BTC to 1BoatSLRHtKNngkdXEeobR76b53LETtpyT today.")
        Assert.True(Checked(), "Check Mail did not finish.")
        Assert.Contains("Lunch on Friday", File.ReadAllText(InBasket(MailBasket.Unknown).Single()))
        Assert.Contains("Your account is suspended", File.ReadAllText(InBasket(MailBasket.Spam).Single()))
        Assert.Empty(InBasket(MailBasket.Inbox))
        ' Collected mail is read from the folder view as unread.
        Assert.Contains(InBasket(MailBasket.Unknown).Single(), MailReading.Unread(Path.Combine(Root, MailStore.Folder(MailBasket.Unknown))))
        ' The mailbox moves its mail off the host: once checked, the host keeps none of it, and the
        ' next Check Mail collects none of it again.
        Using Pop As New MailKit.Net.Pop3.Pop3Client()
            Pop.Connect("localhost", 1995, True)
            Pop.Authenticate(Mine, MySecret)
            Assert.DoesNotContain(Enumerable.Range(0, Pop.Count), Function(I) Pop.GetMessageHeaders(I)(HeaderId.Subject).Contains(Word))
            Pop.Disconnect(True)
        End Using
        Assert.True(Checked(), "Check Mail did not finish.")
        Assert.Single(InBasket(MailBasket.Unknown))
        Assert.Single(InBasket(MailBasket.Spam))
    End Sub

    <Fact>
    Public Sub AMessageOpensInItsViewIsMarkedReadMovedAndItsSenderAddedToContacts()
        Dim Message As String = Filed(MailBasket.Unknown, "Friday")
        Dim Unknown As String = Path.GetDirectoryName(Message)
        ' Opened as a double-click opens it: its own view, which without WebView2's engine lays
        ' nothing out, so the letter is not taken as read.
        Using Host As New Document_Host With {.Dock = DockStyle.Fill}
            Owner.Controls.Add(Host)
            Assert.IsType(Of Document_Email)(Opened(Host, Message))
        End Using
        Assert.Contains(Message, MailReading.Unread(Unknown))
        Item(MenuOf(Message), "Mark", "Read").PerformClick()
        Assert.DoesNotContain(Message, MailReading.Unread(Unknown))
        ' Contacts are offered for mail in the Inbox, so it is moved there first.
        Item(MenuOf(Message), "Move To", "Inbox").PerformClick()
        Dim Moved As String = InBasket(MailBasket.Inbox).Single()
        Assert.Empty(InBasket(MailBasket.Unknown))
        Using New Answering(DialogResult.OK)
            Item(MenuOf(Moved), "Add to Contacts...").PerformClick()
        End Using
        Dim Book As ContactList = ContactBooks.For(MailJudgment.ContactsNear(Root))
        Assert.Equal("Minder", Book.WithEmail(Friend_).DisplayName)
        ' Known now, the sender's message offers its card instead.
        Assert.NotNull(Item(MenuOf(Moved), "Edit Contact..."))
    End Sub

    <Fact>
    Public Sub MarkingSpamTeachesTheMailboxToCatchTheSendersNextMail()
        Dim Message As String = Filed(MailBasket.Unknown, "Cheap watches")
        ' The dialog ticks the sender's address to start with; OK takes it.
        Using Asked As New Answering(DialogResult.OK)
            Item(MenuOf(Message), "Mark", "Spam...").PerformClick()
            Assert.Contains("SpamDialog", Asked.Seen)
        End Using
        Assert.Single(InBasket(MailBasket.Spam))
        Assert.Empty(InBasket(MailBasket.Unknown))
        ' The next mail from the sender is caught by the taught rule as it is collected.
        Delivered(Friend_, FriendSecret, Mine, "More cheap watches", "Still cheap.")
        Assert.True(Checked(), "Check Mail did not finish.")
        Assert.Equal(2, InBasket(MailBasket.Spam).Count)
        ' Not Spam takes the rule back and the message to the Inbox.
        Item(MenuOf(InBasket(MailBasket.Spam).First()), "Mark", "Not Spam").PerformClick()
        Assert.Single(InBasket(MailBasket.Inbox))
    End Sub

    ''' <summary>Opens a file in the view as the program does (Desktop_General.OpenIn); the document shown.</summary>
    Private Shared Function Opened(Host As Document_Host, FullPath As String) As Document_Base
        Dim Opening = Host.OpenDocument(New FileItem(FullPath))
        Assert.True(Minder.Pumped(Function() Opening.IsCompleted) AndAlso Opening.Result, "The letter did not open.")
        Return Host.CurrentDocument
    End Function

    ''' <summary>Opens a compose pointer as the program does (Desktop_General.TryOpenInline).</summary>
    Private Function Composing(Host As Document_Host, Pointer As String) As Document_Compose
        Return DirectCast(Opened(Host, Pointer), Document_Compose)
    End Function

    ''' <summary>Fills a letter's sheet as it is typed, and presses Send; True once it is reported.</summary>
    Private Function Sent(Letter As Document_Compose, [To] As String, Subject As String, Words As String) As String
        Dim Sheet As ComposeSheet = Letter.Contents
        If [To] IsNot Nothing Then Sheet.Controls.Find("txt_To", True).Single().Text = [To]
        If Subject IsNot Nothing Then Sheet.Controls.Find("txt_Subject", True).Single().Text = Subject
        Sheet.TypeBody(Words)
        Dim Told As String = ""
        Dim Heard As MailOutbox.ReportedEventHandler = Sub(Where, Said) Told = Said
        AddHandler MailOutbox.Reported, Heard
        Try
            DirectCast(Sheet.Controls.Find("cmd_Send", True).Single(), Button).PerformClick()
            Assert.True(Minder.Pumped(Function() Told <> ""), "The Outbox did not report.")
        Finally
            RemoveHandler MailOutbox.Reported, Heard
        End Try
        Return Told
    End Function

    ''' <summary>Whether the server's mailbox of minder@localhost holds a letter of this subject.</summary>
    Private Function Received(Subject As String) As Boolean
        Using Pop As New MailKit.Net.Pop3.Pop3Client()
            Pop.Connect("localhost", 1995, True)
            Pop.Authenticate(Friend_, FriendSecret)
            Dim Found As Boolean = Enumerable.Range(0, Pop.Count).Any(Function(I) Pop.GetMessageHeaders(I)(HeaderId.Subject) = Subject)
            Pop.Disconnect(True)
            Return Found
        End Using
    End Function

    <Fact>
    Public Sub NewMessageReplyAndForwardGoThroughTheServerAndARefusedOneStaysInTheOutbox()
        Using Host As New Document_Host With {.Dock = DockStyle.Fill}
            Owner.Controls.Add(Host)
            Assert.Contains("1 message sent", Sent(Composing(Host, Document_Compose.Written(Root, "new")), Friend_, "Hello " & Word, "A new letter."))
            Assert.True(Received("Hello " & Word))
            Assert.Contains("Hello " & Word, File.ReadAllText(InBasket(MailBasket.Sent).Single()))

            Dim Original As String = Filed(MailBasket.Inbox, "Plans")
            Dim Reply As Document_Compose = Composing(Host, Document_Compose.Written(Root, "reply", Original))
            Assert.Contains(Friend_, Reply.Contents.Controls.Find("txt_To", True).Single().Text)
            Sent(Reply, Nothing, Nothing, "Yes, Friday suits me.")
            Assert.True(Received("Re: Plans " & Word))
            Sent(Composing(Host, Document_Compose.Written(Root, "forward", Original)), Friend_, Nothing, "See below.")
            Assert.True(Received("Fwd: Plans " & Word))

            ' The server takes mail for its own accounts only.
            Assert.Contains("1 message refused", Sent(Composing(Host, Document_Compose.Written(Root, "new")), "nobody@example.com", "Lost " & Word, "Nowhere."))
            Dim Waiting As String = InBasket(MailBasket.Outbox).Single()
            Assert.Contains("Lost " & Word, File.ReadAllText(Waiting))
            Using Box As Mailbox = Mailbox.Open(Root)
                Dim Kept As String = Net48.GetRelativePath(Box.Root, Waiting)
                Assert.Equal(SendStage.Refused, Box.Index.Everything().Single(Function(R) R.Path = Kept).SendState)
            End Using
            Assert.Equal(3, InBasket(MailBasket.Sent).Count)
        End Using
    End Sub

End Class
