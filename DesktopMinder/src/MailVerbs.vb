' Builds the mail verbs of the context menu for mailboxes, baskets and message files, and carries
' out the moves those verbs start. Add_Place_To declares the folder verbs and Add_To declares the
' message verbs, each gated by a predicate over a Menu_Selection whose derived values (mailbox
' root, account, read state) go through S.Known under their own keys. ForPlace, NewEmail and
' NewMailbox replay Add_Place_To against throwaway Menu_Commands to get ready-made ToolStripItems.
' MovingTo, Accusing and Excusing open the Mailbox, move rows by their Print, set or clear the
' Cleared mark, sweep related mail, report through MailChecks.Tell and run AfterChange in their
' Finally blocks. Each of those three first refuses through Busy while a collection runs for the
' root, and Accusing also takes MailChecks.Hold, releasing it only when it got it.
Imports System.IO
Imports FenreVel

Public NotInheritable Class MailVerbs

    ''' <summary>
    ''' Upper bound for the message count in Describe: enumeration stops after CountCap + 1 files,
    ''' so a huge basket is never walked to its end just to fill the Properties sheet.
    ''' </summary>
    Private Const CountCap As Integer = 5000

    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The one folder under the cursor, or "" when several are chosen or the
    ''' selection is on the bar.
    ''' </summary>
    Private Shared Function Folder_Of(ByVal S As Menu_Selection) As String

        ' "" is the answer for a multi-selection or a bar selection, so the folder predicates in
        ' Add_Place_To reject those selections without needing their own checks.
        If Not S.Single_ OrElse OnBar(S) Then Return ""
        Return S.First

    End Function

    ''' <summary>
    ''' The account of the mailbox that holds the one folder under the
    ''' cursor, else Nothing.
    ''' </summary>
    Private Shared Function AccountOf(ByVal S As Menu_Selection) As MailAccount

        ' The lookup goes through S.Known under its own key, as MailboxFor and Read_ do with
        ' theirs. When the folder lies outside any mailbox, RootOf gives "" and the result is
        ' Nothing, which every Wanted predicate below tests before using the account.
        Return S.Known(Of MailAccount)(
            "mail account",
            Function()
                Dim Root As String = Mailboxes.RootOf(Folder_Of(S))
                If Root <> "" Then Return MailAccount.Read(Root)
                Return Nothing
            End Function)

    End Function

    ''' <summary>
    ''' Wanted decides whether the item appears at all; Usable only greys it out through Refresh.
    ''' Every Usable passed in Add_Place_To is paired with a Wanted that already requires
    ''' AccountOf(S) to be non-Nothing, which is why those Usable lambdas read account members
    ''' without a Nothing check.
    ''' </summary>
    Private Shared Sub Place_Command(ByVal Into As Menu_List, ByVal Caption As String,
                                     ByVal Tip As String,
                                     ByVal Wanted As Func(Of Menu_Selection, Boolean),
                                     ByVal Does As Action(Of Menu_Selection),
                                     Optional ByVal Usable As Func(Of Menu_Selection, Boolean) = Nothing)

        ' Add_With takes the action and the offer test; the tip is set afterwards on the returned
        ' item.
        Dim Item As Menu_Item = Into.Add_With(Caption, Does, Wanted)
        Item.Tip = Tip
        If Usable IsNot Nothing Then
            ' Usable is wrapped so it is re-evaluated on each Refresh rather than once at build
            ' time.
            Item.Refresh = Sub(S As Menu_Selection, Made As Menu_Item) Made.Enabled = Usable(S)
        End If

    End Sub

    ''' <summary>
    ''' The verbs on a mailbox or a basket: the account's own commands, and
    ''' writing a message from it under New Message.
    ''' </summary>
    Friend Shared Sub Add_Place_To(ByVal Commands As Menu_Commands)

        ' Every folder verb goes into Document_Commands, which is also the list Items_For reads
        ' back first.
        Dim Documents As Menu_List = Commands.Document_Commands
        ' Offered only for one folder that Mailboxes counts as a mail folder; the dialog receives
        ' After_Change so the view can update once the mailbox exists.
        Place_Command(Documents, "New Mailbox",
                      "Set up a new mailbox: where its mail comes from and who it belongs to.",
                      Function(S) Mailboxes.IsMailFolder(Folder_Of(S)),
                      Sub(S) MailSetup.NewMailbox(S.Owner, S.After_Change))
        ' Offered on a mailbox root or on its Outbox basket, and disabled while the account has no
        ' address to send from.
        Place_Command(Documents, "New Message",
                      "Write a new message from this mailbox.",
                      Function(S) AccountOf(S) IsNot Nothing AndAlso (Mailboxes.IsMailbox(S.First) OrElse IsOutbox(S.First)),
                      Sub(S) MailComposing.NewMessage(AccountOf(S).Root, S.Owner),
                      Function(S) AccountOf(S).Address <> "")
        ' Offered anywhere inside a mailbox, root or basket, and disabled while a check for that
        ' root is already running.
        Place_Command(Documents, "Check Mail",
                      "Collect whatever the host is holding for this mailbox.",
                      Function(S) AccountOf(S) IsNot Nothing,
                      Sub(S) MailChecks.Check(AccountOf(S).Root, S.Owner, S.After_Change),
                      Function(S) Not MailChecks.IsRunning(AccountOf(S).Root))
        ' The file list depends on the folder: on the mailbox root MessagesIn gathers every
        ' basket's .eml files, on a basket only that basket's. Copies hides the verb when the host
        ' keeps no copy to delete.
        Place_Command(Documents, "Delete from Host...",
                      "Delete the host's copy of every message here that is safely on this computer. The copies here stay.",
                      Function(S) AccountOf(S) IsNot Nothing AndAlso Copies(AccountOf(S)),
                      Sub(S) MailChecks.RemoveFromHost(AccountOf(S).Root, MessagesIn(S.First, AccountOf(S).Root), S.Owner, S.After_Change),
                      Function(S) Not MailChecks.IsRunning(AccountOf(S).Root))

        ' Shared by the three account verbs below: true only on the mailbox root itself, never on
        ' one of its baskets.
        Dim Is_Mailbox As Func(Of Menu_Selection, Boolean) =
            Function(S) AccountOf(S) IsNot Nothing AndAlso Mailboxes.IsMailbox(S.First)
        ' The callback re-evaluates AccountOf(S) when the dialog finishes, and Settled then drops
        ' cached state for the root and may send the Outbox.
        Place_Command(Documents, "Mailbox Settings...",
                      "Where this mailbox's mail comes from, who it belongs to, and whether the host keeps its copy.",
                      Is_Mailbox,
                      Sub(S) MailSetup.Settings(AccountOf(S).Root, S.Owner, Sub() Settled(AccountOf(S).Root, S.After_Change)))
        ' Sign Out and Sign In test SignedIn() in opposite ways, so a mailbox root shows exactly
        ' one of them.
        Place_Command(Documents, "Sign Out",
                      "Forget this mailbox's password on this computer. The mail already collected stays.",
                      Function(S) Is_Mailbox(S) AndAlso AccountOf(S).SignedIn(),
                      Sub(S) SignOut(AccountOf(S), S.Owner, S.After_Change))
        ' Sign In stays disabled until the account has both a host and a username, since the
        ' dialog needs both.
        Place_Command(Documents, "Sign In...",
                      "Give this mailbox its password, so mail can be collected without asking again.",
                      Function(S) Is_Mailbox(S) AndAlso Not AccountOf(S).SignedIn(),
                      Sub(S) SignIn(AccountOf(S), S.Owner, S.After_Change),
                      Function(S) AccountOf(S).Host <> "" AndAlso AccountOf(S).Username <> "")

    End Sub

    ''' <summary>
    ''' "New Email" under an opened Outbox: write a message and file it
    ''' straight into it.  Nothing other than the Outbox gets the verb.
    ''' </summary>
    Public Shared Function NewEmail(ByVal Folder As String, ByVal Owner As Control) As ToolStripItem

        ' Only an Outbox gets the item; the "New Message" verb is pulled from ForPlace and
        ' retitled "Email".
        If Not IsOutbox(Folder) Then Return Nothing
        Return Under_New(Folder, Owner, Nothing, "New Message", "Email")

    End Function

    ''' <summary>
    ''' "New Mailbox" under a mail folder: set up a mailbox there.
    ''' </summary>
    Public Shared Function NewMailbox(ByVal Folder As String, ByVal Owner As Control, ByVal AfterChange As Action) As ToolStripItem

        ' Returns Nothing whenever "New Mailbox" was not offered for this folder, that is when it
        ' is not a mail folder.
        Return Under_New(Folder, Owner, AfterChange, "New Mailbox", "Mailbox")

    End Function

    ''' <summary>
    ''' The one item of a kind under a drawn folder, re-titled for where the
    ''' action will be.
    ''' </summary>
    Private Shared Function Under_New(ByVal Folder As String, ByVal Owner As Control,
                                      ByVal AfterChange As Action, ByVal Caption As String,
                                      ByVal Called As String) As ToolStripItem

        ' The item is found by its caption text, so the captions passed here must stay identical
        ' to the Place_Command captions in Add_Place_To; renaming one there silently makes this
        ' return Nothing.
        Dim Item As ToolStripItem = ForPlace(Folder, Owner, AfterChange).
            FirstOrDefault(Function(One) One.Text = Caption)
        If Item IsNot Nothing Then Item.Text = Called
        Return Item

    End Function

    ''' <summary>
    ''' True for a mailbox's Outbox basket.
    ''' </summary>
    Private Shared Function IsOutbox(ByVal Folder As String) As Boolean

        ' BasketOf gives Nothing for a path that is not a basket, so a mailbox root or an ordinary
        ' folder is never an Outbox.
        Dim Which As MailBasket? = Mailboxes.BasketOf(Folder)
        Return Which.HasValue AndAlso Which.Value = MailBasket.Outbox

    End Function

    ''' <summary>
    ''' Every message file under Folder -- every basket when it is a mailbox,
    ''' else the folder itself.
    ''' </summary>
    Private Shared Function MessagesIn(ByVal Folder As String, ByVal Root As String) As List(Of String)

        ' Exceptions are swallowed, so the caller gets whatever was gathered before a failure,
        ' possibly an empty list.
        Dim Found As New List(Of String)
        Try
            Dim Baskets As New List(Of String)
            If Mailboxes.IsMailbox(Folder) Then
                ' On a mailbox root the root folder itself is not scanned; each basket path is
                ' built from Root plus MailStore.Folder, in the order MailStore.Baskets gives.
                For Each Which As MailBasket In MailStore.Baskets
                    Baskets.Add(Path.Combine(Root, MailStore.Folder(Which)))
                Next
            Else
                Baskets.Add(Folder)
            End If
            For Each Basket As String In Baskets
                ' A basket whose folder does not exist yet is skipped rather than raising.
                If Directory.Exists(Basket) Then
                    Found.AddRange(Directory.EnumerateFiles(Basket, "*.eml", SearchOption.AllDirectories))
                End If
            Next
        Catch Ex As Exception
        End Try
        Return Found

    End Function

    ''' <summary>
    ''' Whether this account's host keeps a copy of the mail that "Delete
    ''' from Host" could remove.  Not for Gmail.
    ''' </summary>
    Private Shared Function Copies(ByVal Account As MailAccount) As Boolean

        ' All three conditions must hold: the account leaves mail on the server, the mailbox kind
        ' is not "Gmail", and Pop3Transport does not report the host as a Google one. With
        ' LeaveOnServer False the answer is False whatever the host.
        Return Account.LeaveOnServer AndAlso Mailboxes.KindOf_(Account.Root) <> "Gmail" AndAlso Not Pop3Transport.Googles(Account.Host)

    End Function

    ''' <summary>
    ''' Forgets what Mailboxes and Mail Check hold about a mailbox, then, if
    ''' the account is signed in, sends whatever waits in its Outbox.
    ''' </summary>
    Private Shared Sub Settled(ByVal Root As String, ByVal AfterChange As Action)

        ' Both caches are forgotten before the account is re-read and before AfterChange runs.
        Mailboxes.Forget(Root)
        MailChecks.Forget(Root)
        ' Reading and sending sit in a Try of their own, so a failed send still lets AfterChange
        ' refresh the view.
        Try
            Dim Known As MailAccount = MailAccount.Read(Root)
            If Known IsNot Nothing AndAlso Known.SignedIn() Then MailOutbox.SendNow(Root)
        Catch Ex As Exception
        End Try
        Try
            If AfterChange IsNot Nothing Then AfterChange()
        Catch Ex As Exception
        End Try

    End Sub

    Private Shared Sub SignIn(ByVal Known As MailAccount, ByVal Owner As Control, ByVal AfterChange As Action)

        ' Settled runs only when the dialog reports success; a cancelled sign-in changes nothing
        ' and does not refresh.
        If SignInDialog.Ask(Known, GeneralCommands.Window_(Owner)) Then Settled(Known.Root, AfterChange)

    End Sub

    Private Shared Sub SignOut(ByVal Known As MailAccount, ByVal Owner As Control, ByVal AfterChange As Action)

        ' The prompt names the address, falling back to the username when the account has no
        ' address.
        Dim Address As String = If(Known.Address <> "", Known.Address, Known.Username)
        If MessageBox.Show(GeneralCommands.Window_(Owner),
                           "Forget the password for " & Address & " on this computer?" & vbCrLf & vbCrLf _
                         & "The mail already collected stays where it is. Nothing is removed from " _
                         & "the host, and other computers are not signed out.", "Sign out",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' The password is forgotten first, so when Settled re-reads the account it finds it
            ' signed out and sends nothing.
            Known.SignOut()
            Settled(Known.Root, AfterChange)
        End If

    End Sub

    ''' <summary>
    ''' The verbs on the mail itself; a plain file gets none of them.
    ''' </summary>
    Public Shared Sub Add_To(ByVal Commands As Menu_Commands)

        ' The contact verbs are declared before any verb below.
        MailContacts.Add_To(Commands)

        ' Offered for any selection whose every path is a message of one mailbox; MailboxFor gives
        ' "" otherwise. Safe turns a throwing test into "not offered".
        Dim Mark As New Menu_Item("Mark") With {
            .Offered = Function(S) Safe(Function() Not OnBar(S) AndAlso MailboxFor(S) <> ""),
            .Refresh = Sub(S, Made) Made.Tip = "Say what " & Many(S) & " " & If(S.Single_, "is", "are") & "."
        }
        ' Read works as a toggle. Read_ is True only when every selected message is read. If all
        ' three of three are read, Does_With passes False and all become unread. If one of the
        ' three is unread, it passes True and all become read.
        Mark.Submenus.Add(New Menu_Item("Read") With {
            .Offered = Function(S) Safe(Function() S.Paths.All(AddressOf MailReading.CanBeRead)),
            .Does_With = Sub(S) MailReading.Mark(S.Paths.ToList(), Not Read_(S)),
            .Refresh = Sub(S, Made)
                           Dim On_ As Boolean = Read_(S)
                           Made.Checked = On_
                           Made.Tip = If(On_, "Show " & Many(S) & " as unread, in bold.",
                                              "Show " & Many(S) & " as read, not in bold.")
                       End Sub
        })
        ' Only a single message in a receiving basket (Inbox, Unknown Senders, Newsletters) can be
        ' accused; mail already in Spam cannot.
        Mark.Submenus.Add(New Menu_Item("Spam...") With {
            .Offered = Function(S) Safe(Function() S.Single_ AndAlso Received_(BasketOf(S.First))),
            .Does_With = Sub(S) Accusing(S.First, MailboxFor(S), S.Owner, S.After_Change, Nothing),
            .Refresh = Sub(S, Made)
                           ' Disabled during a collection, matching the Busy refusal inside
                           ' Accusing.
                           Made.Enabled = Not MailChecks.IsRunning(MailboxFor(S))
                           Made.Tip = "Ask how to recognize mail like this, and move it to Spam."
                       End Sub
        })
        ' Only a single message sitting in Spam can be excused.
        Mark.Submenus.Add(New Menu_Item("Not Spam") With {
            .Offered = Function(S) Safe(Function() S.Single_ AndAlso BasketOf(S.First).HasValue AndAlso
                                                   BasketOf(S.First).Value = MailBasket.Spam),
            .Does_With = Sub(S) Excusing(S.First, MailboxFor(S), S.After_Change),
            .Refresh = Sub(S, Made)
                           Made.Enabled = Not MailChecks.IsRunning(MailboxFor(S))
                           Made.Tip = "Take back what caught this message, and move it to the Inbox."
                       End Sub
        })
        Commands.Document_Commands.Add(Mark)

        'Answering needs one message under the cursor.
        Dim Respond As New Menu_Item("Respond") With {
            .Offered = Function(S) Safe(Function() Not OnBar(S) AndAlso S.Single_ AndAlso MailboxFor(S) <> "" AndAlso
                                                   Answerable(BasketOf(S.First)))
        }
        ' The three answer items carry no Offered of their own; the Respond parent's test (one
        ' message, one mailbox, Answerable basket) governs all three.
        Respond.Submenus.Add(New Menu_Item("Reply to Sender") With {
            .Does_With = Sub(S) MailComposing.Reply(MailboxFor(S), S.First, False, S.Owner),
            .Tip = "Write an answer to the sender."
        })
        Respond.Submenus.Add(New Menu_Item("Reply to All") With {
            .Does_With = Sub(S) MailComposing.Reply(MailboxFor(S), S.First, True, S.Owner),
            .Tip = "Write an answer to everybody this message went to."
        })
        Respond.Submenus.Add(New Menu_Item("Forward") With {
            .Does_With = Sub(S) MailComposing.Forward(MailboxFor(S), S.First, S.Owner),
            .Tip = "Pass this message on to somebody else."
        })
        Commands.Document_Commands.Add(Respond)

        ' Offered when every path sits in an Outbox. GetValueOrDefault(Inbox) makes a file outside
        ' any basket count as Inbox, so it fails the test. The final clause withholds the verb
        ' only when every message is still open for writing: of two Outbox messages with one being
        ' written, it is still offered.
        Dim Again As Menu_Item = Commands.Document_Commands.Add_With("Send Again",
            Sub(S) MailComposing.SendAgain(MailboxFor(S), S.Paths.ToList()),
            Function(S) Safe(Function() Not OnBar(S) AndAlso MailboxFor(S) <> "" AndAlso
                                        S.Paths.All(Function(One) BasketOf(One).GetValueOrDefault(MailBasket.Inbox) = MailBasket.Outbox) AndAlso
                                        Not S.Paths.All(AddressOf MailComposing.IsBeingWritten)))
        Again.Refresh = Sub(S, Made) Made.Tip = "Try to send " & Many(S) & " again."

        ' Offered for any messages of one mailbox, but Refresh enables it only when every message
        ' is in a basket listed in Arriving. Sent, Drafts, Outbox and Deleted mail see it greyed
        ' out with the tip explaining why. The basket list itself is built lazily by Baskets.
        Dim Move_To As New Menu_Item("Move To") With {
            .Offered = Function(S) Safe(Function() MailboxFor(S) <> ""),
            .Make_Submenus = AddressOf Baskets,
            .Refresh = Sub(S, Made)
                           Dim On_ As Boolean = S.Paths.All(Function(One) BasketOf(One).HasValue AndAlso Arrives(BasketOf(One).Value))
                           Made.Enabled = On_
                           Made.Tip = If(On_, "File " & Many(S) & " in another basket.",
                                              "Mail you wrote stays where it is.")
                       End Sub
        }
        ' Placed in the file commands, before the existing "Rename" entry.
        Commands.File_Commands.Insert_Before("Rename", Move_To)

        ' The per-message counterpart of the folder verb. CopiesMail decides the offer from the
        ' mailbox's account, and the selected paths go straight to RemoveFromHost.
        Dim From_Host As New Menu_Item("Delete from Host...") With {
            .Offered = Function(S) Safe(Function() Not OnBar(S) AndAlso CopiesMail(MailboxFor(S))),
            .Does_With = Sub(S) MailChecks.RemoveFromHost(MailboxFor(S), S.Paths.ToList(), S.Owner, S.After_Change),
            .Refresh = Sub(S, Made)
                           Made.Enabled = Not MailChecks.IsRunning(MailboxFor(S))
                           Made.Tip = "Delete the host's copy of " & Many(S) & ", if " _
                                    & If(S.Single_, "it is", "they are") & " safely on this computer. " _
                                    & "The copy here stays."
                       End Sub
        }
        ' Placed before the existing "Properties" entry of the file commands.
        Commands.File_Commands.Insert_Before("Properties", From_Host)

    End Sub

    ''' <summary>
    ''' The items the mailbox verbs put on the menu of one folder.
    ''' </summary>
    Public Shared Function ForPlace(ByVal Folder As String, ByVal Owner As Control, ByVal AfterChange As Action) As List(Of ToolStripItem)

        ' The single folder is wrapped as a one-path selection, so the results match what the real
        ' menu offers for that folder.
        Return Items_For(AddressOf Add_Place_To, {Folder}, Owner, AfterChange)

    End Function

    ''' <summary>
    ''' What the verbs put in their menu for the given paths, built by the
    ''' same verb code the menu runs, against throwaway commands.
    ''' </summary>
    Private Shared Function Items_For(ByVal Declare_Into As Action(Of Menu_Commands),
                                      ByVal Paths As IList(Of String), ByVal Owner As Control,
                                      ByVal AfterChange As Action) As List(Of ToolStripItem)

        ' Any exception yields whatever items were already collected, possibly none.
        Dim Found As New List(Of ToolStripItem)
        Try
            ' An empty or missing path list returns the empty list without declaring any verb.
            If Paths Is Nothing OrElse Paths.Count = 0 Then Return Found

            ' A fresh Menu_Commands is used each time, so declarations never pile up between
            ' calls.
            Dim Commands As New Menu_Commands()
            Declare_Into(Commands)
            Dim Context As New Menu_Context()
            ' Commands.Send fills Context for this selection; only its Document_Commands and
            ' File_Commands are read back, in that order.
            Commands.Send(Context, New Menu_Selection(Paths, Owner, AfterChange))

            Found.AddRange(Context.Document_Commands.To_ToolStrip())
            Found.AddRange(Context.File_Commands.To_ToolStrip())
        Catch Ex As Exception
        End Try
        Return Found

    End Function

    ''' <summary>
    ''' The one mailbox every one of these message files belongs to, else "".
    ''' </summary>
    Friend Shared Function MailboxOf(ByVal Paths As IEnumerable(Of String)) As String

        ' Each path must be an .eml file whose immediate folder is a basket, and that basket's
        ' parent is taken as the mailbox root. All roots must agree, compared case-insensitively.
        ' C:\M\Inbox\a.eml with C:\M\Spam\b.eml gives "C:\M", while adding C:\N\Inbox\c.eml gives
        ' "". An empty sequence also gives "".
        Dim Box As String = ""
        For Each One As String In Paths

            ' One non-message file anywhere disqualifies the whole selection.
            If Not One.EndsWith(".eml", StringComparison.OrdinalIgnoreCase) Then Return ""

            Dim Basket As String = Path.GetDirectoryName(One)
            If Not Mailboxes.BasketOf(Basket).HasValue Then Return ""
            Dim Root As String = Path.GetDirectoryName(Basket)

            ' The first path seeds Box; every later root is compared against it.
            If Box = "" Then Box = Root
            If Not String.Equals(Box, Root, StringComparison.OrdinalIgnoreCase) Then Return ""
        Next

        Return Box

    End Function

    ''' <summary>
    ''' The basket a message file sits in.
    ''' </summary>
    Friend Shared Function BasketOf(ByVal File_ As String) As MailBasket?

        ' Only the file's immediate folder is examined, so a file nested deeper inside a basket
        ' gives Nothing.
        Return Mailboxes.BasketOf(Path.GetDirectoryName(File_))

    End Function

    ''' <summary>
    ''' True when the selection is on the address bar.
    ''' </summary>
    Friend Shared Function OnBar(ByVal S As Menu_Selection) As Boolean

        Return S.On_Bar

    End Function

    ''' <summary>
    ''' The one mailbox the selection belongs to, else "".
    ''' </summary>
    Friend Shared Function MailboxFor(ByVal S As Menu_Selection) As String

        ' Many verbs ask this for the same selection, so it goes through S.Known under the key
        ' "mailbox".
        Return S.Known(Of String)("mailbox", Function() MailboxOf(S.Paths))

    End Function

    Private Shared Function Read_(ByVal S As Menu_Selection) As Boolean

        ' True only when AllRead finds no selected message among the unread; goes through S.Known
        ' under the key "read".
        Return S.Known(Of Boolean)("read", Function() AllRead(S.Paths))

    End Function

    ''' <summary>
    ''' Run a verb's own decision; if that fails, decide that the verb does
    ''' not exist.
    ''' </summary>
    Private Shared Function Safe(ByVal Check As Func(Of Boolean)) As Boolean

        ' Predicates read the index, accounts and files and can throw; any exception hides the
        ' verb instead of breaking the menu.
        Try
            Return Check()
        Catch Ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The messages named on a menu.
    ''' </summary>
    Private Shared Function Many(ByVal S As Menu_Selection) As String

        ' Keeps tips grammatical: "this message" for one item, "these messages" otherwise.
        Return If(S.Single_, "this message", "these messages")

    End Function

    ''' <summary>
    ''' Sitting in a basket that mail arrives in: the Inbox, Unknown Senders
    ''' or Newsletters.
    ''' </summary>
    Private Shared Function Received_(ByVal Which As MailBasket?) As Boolean

        ' Spam is deliberately absent, which is why "Spam..." is never offered on mail already in
        ' Spam.
        Return Which.HasValue AndAlso (Which.Value = MailBasket.Inbox OrElse
                                       Which.Value = MailBasket.Unknown OrElse
                                       Which.Value = MailBasket.Newsletters)

    End Function

    ''' <summary>
    ''' One that could be answered: not a Draft, not in the Outbox.
    ''' </summary>
    Private Shared Function Answerable(ByVal Which As MailBasket?) As Boolean

        ' Nothing, meaning a file outside any basket, also counts as not answerable. Sent mail can
        ' be answered.
        Return Which.HasValue AndAlso Which.Value <> MailBasket.Drafts AndAlso
             Which.Value <> MailBasket.Outbox

    End Function

    ''' <summary>
    ''' True when none of the files is among the unread of its basket.
    ''' </summary>
    Private Shared Function AllRead(ByVal Paths As IList(Of String)) As Boolean

        ' Grouping by folder, case-insensitively, fetches each basket's unread set once. Files
        ' a.eml and b.eml in Inbox plus c.eml in Spam cost two lookups.
        For Each Basket As IGrouping(Of String, String) In Paths.GroupBy(Function(F) Path.GetDirectoryName(F),
                                                                         StringComparer.OrdinalIgnoreCase)
            Dim Unread As HashSet(Of String) = MailReading.Unread(Basket.Key)
            ' A basket whose unread set is Nothing makes the whole selection count as not read.
            If Unread Is Nothing OrElse Basket.Any(Function(F) Unread.Contains(F)) Then Return False
        Next

        Return True

    End Function

    Private Shared Function CopiesMail(ByVal Root As String) As Boolean

        ' "" means no single mailbox, so the verb is not offered.
        If Root = "" Then Return False

        Dim Known As MailAccount = MailAccount.Read(Root)
        ' When the account cannot be read, the answer is True and the verb stays offered;
        ' otherwise Copies decides.
        Return Known Is Nothing OrElse Copies(Known)

    End Function

    ''' <summary>
    ''' Move To: name every basket a message could go into, and say which
    ''' one it is in already.
    ''' </summary>
    Private Shared Function Baskets(ByVal S As Menu_Selection) As IEnumerable(Of Menu_Item)

        ' These values are read now; each submenu item's click closes over them, not over S.
        Dim Root As String = MailboxFor(S)
        Dim Members As List(Of String) = S.Paths.ToList()
        Dim After As Action = S.After_Change
        Dim Where As MailBasket? = Nothing

        ' Same ends True only when every message with a known basket shares one. Files with no
        ' basket are ignored, and the first known basket becomes Where. Inbox with Inbox puts the
        ' check on Inbox; Inbox with Spam checks nothing.
        Dim Same As Boolean = True
        For Each One As String In Members
            Dim Found As MailBasket? = BasketOf(One)
            If Not Where.HasValue Then
                Where = Found
            ElseIf Found.HasValue AndAlso Where.Value <> Found.Value Then
                Same = False
            End If
        Next

        Dim Items As New List(Of Menu_Item)
        For Each Basket As MailBasket In Arriving
            ' The basket everything already sits in is checked and disabled, so a no-op move
            ' cannot be chosen.
            Dim Here As Boolean = Same AndAlso Where.HasValue AndAlso Where.Value = Basket
            ' MovingTo reports the outcome itself, so its Boolean result is discarded here.
            Items.Add(New Menu_Item(Named(Basket), Sub() MovingTo(Members, Root, Basket, After)) With
                   {
                       .Checked = Here,
                       .Enabled = Not Here
                   })
        Next

        Return Items

    End Function

    ''' <summary>
    ''' Used by the Move To item's Refresh to enable the item only when each message sits in one of
    ''' these baskets.
    ''' </summary>
    Private Shared Function Arrives(ByVal Which As MailBasket) As Boolean

        Return Arriving.Contains(Which)

    End Function

    ''' <summary>
    ''' Moves to the Inbox whatever else these senders have in Unknown
    ''' Senders or Newsletters, and returns how many moved.
    ''' </summary>
    Public Shared Function MovedWith(ByVal Box As Mailbox, ByVal Senders As ICollection(Of String)) As Integer

        ' Only Unknown Senders and Newsletters are searched; Spam is left alone. An exception ends
        ' the sweep, and the count so far is returned.
        Dim Total As Integer = 0
        Try
            For Each Where As MailBasket In {MailBasket.Unknown, MailBasket.Newsletters}
                ' ToList takes a snapshot, so the moves below do not run while the index rows are
                ' still being enumerated.
                For Each Row As MailRow In Box.Index.Rows(Where, "").ToList()
                    If String.IsNullOrWhiteSpace(Row.FromAddress) Then Continue For
                    ' Senders are matched case-insensitively; rows with a blank sender are skipped
                    ' above.
                    If Not Senders.Contains(Row.FromAddress, StringComparer.OrdinalIgnoreCase) Then Continue For
                    If Not Box.Move(Row.Print, MailBasket.Inbox) Then Continue For
                    Total += 1
                    ' Moved mail gets Cleared, the flag Swept and SweptText skip, so a later sweep
                    ' will not pull it back out of the Inbox.
                    Box.Mark(Row.Print, MailMark.Cleared, True)
                Next
            Next
        Catch Ex As Exception
        End Try
        Return Total

    End Function

    ''' <summary>
    ''' The baskets mail can be filed into by hand. Move To offers exactly these and accepts only
    ''' messages already in one of them; Sent, Drafts, Outbox and Deleted are absent.
    ''' </summary>
    Private Shared ReadOnly Arriving As MailBasket() = New MailBasket() _
        {MailBasket.Inbox, MailBasket.Unknown,
         MailBasket.Newsletters, MailBasket.Spam}

    ''' <summary>
    ''' Returns True only when every chosen file moved. Files not found in the index or lacking a
    ''' Print count as failures. The result is always reported through MailChecks.Tell, and
    ''' AfterChange runs even after an early exit.
    ''' </summary>
    Friend Shared Function MovingTo(ByVal Chosen As IList(Of String), ByVal Root As String,
                                    ByVal Target As MailBasket, ByVal AfterChange As Action) As Boolean

        Dim N As Integer = 0
        Dim Whole As Boolean = False
        Dim Kept As Integer = 0
        Dim Exonerated As New List(Of String)

        Try
            Dim Known As MailAccount = MailAccount.Read(Root)
            ' Exit Try skips the rest of the work but not the Finally, so the view still
            ' refreshes.
            If Known Is Nothing Then
                MailChecks.Tell("Could not move the mail: this mailbox's settings could not be read.")
                Exit Try
            End If
            If Busy(Known, Root) Then Exit Try

            ' Sender judgment is only needed when moving to the Inbox, where senders may be
            ' trusted and their other mail pulled along.
            Dim Judged As MailJudgment = If(Target = MailBasket.Inbox, MailChecks.Judgment(Root, Known), Nothing)

            Dim Word As String
            Using Box As Mailbox = Mailbox.Open(Root)
                If Box Is Nothing Then
                    MailChecks.Tell(MailChecks.Called(Known, Root) & ": could not open the mailbox to move the mail.")
                    Exit Try
                End If

                ' Maps each index path to its Print, case-insensitively, so a chosen absolute path
                ' can be found through its path relative to Box.Root. Rows with no path are left
                ' out.
                Dim Current As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each Whole_Row As MailRow In Box.Index.Everything()
                    If Whole_Row.Path <> "" Then Current(Whole_Row.Path) = Whole_Row.Print
                Next

                'A message put into the Inbox or Newsletters by hand is one the
                'spam sweeps leave alone.
                Dim By_Hand As Boolean = Target = MailBasket.Inbox OrElse Target = MailBasket.Newsletters
                Dim These_Senders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                ' Maps Print to the sender of the first row carrying that Print; rows without a
                ' Print are excluded.
                Dim Rows As List(Of MailRow) = Box.Index.Everything()
                Dim Shown As IEnumerable(Of MailRow) = Rows.Where(Function(R) R.Print <> "")
                Dim Sender As Dictionary(Of String, String) = Shown.GroupBy(Function(R) R.Print).
                    ToDictionary(Function(G) G.Key, Function(G) G.First().FromAddress)

                For Each File_ As String In Chosen
                    Dim Was As String = Nothing
                    ' Files missing from the index, or indexed with an empty Print, are skipped
                    ' and count toward the "could not be moved" rest.
                    If Not Current.TryGetValue(FenreVel.Net48.GetRelativePath(Box.Root, File_), Was) OrElse Was = "" Then Continue For

                    If Box.Move(Was, Target) Then

                        N += 1
                        Try
                            ' A failure to set the mark is swallowed, so the move still counts and
                            ' the sender is still collected.
                            Box.Mark(Was, MailMark.Cleared, By_Hand)
                        Catch Ex As Exception
                        End Try

                        Dim Who_ As String = Nothing
                        If Sender.TryGetValue(Was, Who_) AndAlso Not String.IsNullOrWhiteSpace(Who_) Then
                            These_Senders.Add(Who_)
                        End If
                    End If
                Next

                ' Only an Inbox move with at least one known sender and a judgment pulls that
                ' sender's other mail out of Unknown Senders and Newsletters. Each sender for whom
                ' Trust returns True is named in the report.
                If Target = MailBasket.Inbox AndAlso These_Senders.Count > 0 AndAlso
                     Judged IsNot Nothing Then
                    Kept = MovedWith(Box, These_Senders)
                    For Each Who_ In These_Senders
                        If Judged.Trust(Who_) Then Exonerated.Add(Who_)
                    Next
                End If

            End Using

            ' Three chosen with two moved gives "2 of 3 messages moved to Inbox; the rest could
            ' not be moved just now." and a False result.
            Whole = (N = Chosen.Count)

            If N = 0 Then
                ' "it" for one file and "them" for several, based on how many were chosen.
                Word = "Could not move " & If(Chosen.Count = 1, "it", "them") & " to " & Named(Target) & "."
            ElseIf Whole Then
                Word = If(N = 1, "Moved to ", N.ToString() & " messages moved to ") & Named(Target) & "."
            Else
                Word = N.ToString() & " of " & Chosen.Count.ToString() & " messages moved to " & Named(Target) _
                     & "; the rest could not be moved just now."
            End If
            ' Kept counts only the mail MovedWith pulled along, not the chosen messages
            ' themselves.
            If Kept > 0 Then
                Word &= "   " & Kept.ToString() & If(Kept = 1, " other message", " other messages") &
                    " from the same sender moved with it."
            End If
            If Exonerated.Count > 0 Then
                Word &= "   Mail from " & String.Join(", ", Exonerated) & " now goes to the Inbox."
            End If
            ' Every report is prefixed with the mailbox's display name from MailChecks.Called.
            MailChecks.Tell(MailChecks.Called(Known, Root) & ": " & Word)

        Catch Ex As Exception
            ' This path reports without the mailbox name, since the account may never have been
            ' read.
            MailChecks.Tell("Could not move the mail: " & Ex.Message)
        Finally
            Try
                ' AfterChange is guarded on its own, so a failing refresh cannot replace the
                ' outcome already reported.
                If AfterChange IsNot Nothing Then AfterChange()
            Catch Ex As Exception
            End Try
        End Try

        Return Whole

    End Function

    ''' <summary>
    ''' Asks how to recognize mail like this one, adds the marks, moves the
    ''' message to Spam and sweeps whatever else the marks now catch.
    ''' </summary>
    Public Shared Function Accusing(ByVal File_ As String, ByVal Root As String,
                                    ByVal Owner As Control, ByVal AfterChange As Action,
                                    Optional ByVal Picked As SpamSelection = Nothing) As Boolean

        ' True only when the named message itself reached Spam; sweeps of other mail do not affect
        ' it.
        Dim Became As Boolean = False
        Dim Held As Boolean = False
        Try

            Dim Known As MailAccount = MailAccount.Read(Root)
            ' An unreadable account ends the call silently, with no report.
            If Known Is Nothing Then Exit Try
            If Busy(Known, Root) Then Exit Try
            ' Busy checks first. Hold can still fail if a collection starts between the two
            ' checks, and that case is reported with the same wording.
            If Not MailChecks.Hold(Root) Then
                MailChecks.Tell(MailChecks.Called(Known, Root) & ": mail is being collected just now. Try again in a moment.")
                Exit Try
            End If
            ' Held is set only after a successful Hold, so the Finally never releases a hold some
            ' other caller owns.
            Held = True

            ' Picked, when given, is handed to the dialog alongside the message's sender, subject
            ' and list id.
            Dim Fact As MailFacts = MailFacts.Of_(File_)
            Dim Choices As List(Of SpamChoice) = SpamDialog.Asked(GeneralCommands.Window_(Owner),
                                                       Fact.From, Fact.FromAddress, Fact.Subject,
                                                       Fact.ListId, Picked)
            ' A cancelled or empty choice changes nothing; the hold is still released and
            ' AfterChange still runs.
            If Choices Is Nothing OrElse Choices.Count = 0 Then Exit Try

            Dim Judged As MailJudgment = MailChecks.Judgment(Root, Known)

            Dim Added As Boolean = False
            For Each Choice In Choices
                ' Marks are added before any move, so the sweeps below already see them. Added
                ' becomes True if any Accuse returns True, which picks "Marked." over "Already
                ' marked.".
                If Judged.Marks.Accuse(Choice.Kind, Choice.What) Then Added = True
            Next

            Dim Swept_ As Integer = 0
            Dim Moved As Boolean = False
            Using Box As Mailbox = Mailbox.Open(Root)
                ' Returning here still runs the Finally (release and refresh), but nothing is
                ' reported to the user.
                If Box Is Nothing Then Return False

                'Move the named message first, on its own name.
                Dim Print As String = PrintOf(Box, File_)
                ' PrintOf finds the message by path or by file-name tag; with neither, Moved stays
                ' False and the report says it could not be moved.
                If Print <> "" Then
                    Moved = Box.Move(Print, MailBasket.Spam)
                    ' Clearing the Cleared flag on the message now in Spam mirrors MovingTo, which
                    ' sets it only for Inbox and Newsletters targets.
                    If Moved Then Box.Mark(Print, MailMark.Cleared, False)
                End If

                ' Header sweep over the receiving baskets using all current marks, not only the
                ' ones just added.
                Swept_ = Swept(Box, Judged)

                'And everything quoting a chosen phrase, whoever sent it.
                For Each Choice In Choices
                    ' Only Body choices get a text sweep, which reads each candidate file's
                    ' content.
                    If Choice.Kind = SpamMark.Body Then Swept_ += SweptText(Box, Judged, Choice.What)
                Next
            End Using

            Became = Moved
            ' Two choices with a successful new mark read, for example, "Marked. Mail from anyone
            ' at … now goes to Spam. Mail with "…" in its text or links now goes to Spam.",
            ' followed by the sweep count.
            Dim Word As String = (If(Moved, If(Added, "Marked. ", "Already marked. "), "Could not move it to Spam. ")) _
                               & String.Join(" ", Choices.Select(New Func(Of SpamChoice, String)(AddressOf Wording)))
            If Swept_ > 0 Then Word &= "   " & Swept_.ToString() & If(Swept_ = 1, " other message", " other messages") _
                                     & " moved to Spam."

            'A known or allowed sender's new mail still goes to the Inbox.
            Dim Vouched As Contact = Judged.Contacts.Knows(Fact.FromAddress)
            ' Contacts are checked before the allowed list. Either only adds a note: the accused
            ' message has already been moved.
            If Vouched IsNot Nothing Then
                Word &= "   " & If(Vouched.DisplayName <> "", Vouched.DisplayName, Fact.FromAddress) _
                     & " is in your contacts, so new mail from them still goes to the Inbox, " _
                     & "and their other mail stays where it is."
            ElseIf Judged.Vouched(Fact.FromAddress, "") <> "" Then
                Word &= "   " & Fact.FromAddress & " is on your allowed list, so new mail from them " _
                     & "still goes to the Inbox, and their other mail stays where it is."
            End If

            ' The summary is reported once, after the mailbox is closed.
            MailChecks.Tell(MailChecks.Called(Known, Root) & ": " & Word)
        Catch Ex As Exception
            MailChecks.Tell("Could not mark it as spam: " & Ex.Message)
        Finally
            'Release only a hold this call took.
            If Held Then MailChecks.Release(Root)
            Try
                If AfterChange IsNot Nothing Then AfterChange()
            Catch Ex As Exception
            End Try
        End Try

        Return Became

    End Function

    Private Shared Function Busy(ByVal Known As MailAccount, ByVal Root As String) As Boolean

        ' When no check is running for this root, returns False and says nothing; otherwise it
        ' tells the user and returns True.
        If Not MailChecks.IsRunning(Root) Then Return False
        MailChecks.Tell(MailChecks.Called(Known, Root) & ": mail is being collected just now. Try again in a moment.")
        Return True

    End Function

    ''' <summary>
    ''' Moves to Spam the mailbox's mail that the marks now catch, except
    ''' mail placed by hand or from a vouched sender.  Returns how many moved.
    ''' </summary>
    Public Shared Function Swept(ByVal Box As Mailbox, ByVal Judged As MailJudgment) As Integer

        ' The list-id argument to Matched is passed as "", so list marks never sweep existing mail
        ' here, which is what Wording's "Sort Mail moves what is already here" refers to. Any
        ' exception ends the sweep and the count so far is returned.
        Dim Moved As Integer = 0
        Try
            For Each Where As MailBasket In {MailBasket.Inbox, MailBasket.Unknown, MailBasket.Newsletters}

                For Each Row As MailRow In Box.Index.Rows(Where, "")
                    ' Mail marked Cleared, having been placed by hand, is skipped even when a mark
                    ' matches it.
                    If Judged.Marks.Matched(Row.FromAddress, Row.Subject, "", Row.FromName) Is Nothing _
                         OrElse (Row.Flags And MailMark.Cleared) <> 0 Then Continue For

                    ' A verdict is read from the file only when it is present on disk; otherwise
                    ' "" is handed to Vouched.
                    Dim Verdict As String = If(Row.Present AndAlso Row.Path <> "",
                                                MailStore.VerdictOf(Path.Combine(Box.Root, Row.Path),
                                                   If(Judged.Account Is Nothing, "", Judged.Account.Host)),
                                               "")
                    ' A sender vouched for, whether by contacts, allowed list or verdict, keeps
                    ' the message where it is.
                    If Judged.Vouched(Row.FromAddress, Verdict) <> "" Then Continue For

                    If Box.Move(Row.Print, MailBasket.Spam) Then
                        Moved += 1
                    End If
                Next

            Next

        Catch Ex As Exception
        End Try
        Return Moved

    End Function

    ''' <summary>
    ''' Moves to Spam the mailbox's mail whose text holds the phrase, except
    ''' mail placed by hand or from a vouched sender.  Returns how many moved.
    ''' </summary>
    Public Shared Function SweptText(ByVal Box As Mailbox, ByVal Judged As MailJudgment,
                                     ByVal Phrase As String) As Integer

        ' Same baskets and exceptions as Swept, but each candidate's file text is read, so the
        ' cheap checks run first.
        Dim Moved As Integer = 0
        Try
            For Each Where As MailBasket In {MailBasket.Inbox, MailBasket.Unknown, MailBasket.Newsletters}

                For Each Row As MailRow In Box.Index.Rows(Where, "").ToList()
                    ' Cleared and missing-file rows are skipped before any file is opened.
                    If (Row.Flags And MailMark.Cleared) <> 0 Then Continue For
                    If Not Row.Present OrElse Row.Path = "" Then Continue For

                    Dim File_ As String = Path.Combine(Box.Root, Row.Path)
                    ' HasPhrase on the extracted text decides; the phrase is the Body choice's
                    ' text.
                    If Not Judged.Marks.HasPhrase(MailContent.TextOf(File_), Phrase) Then Continue For

                    Dim Verdict As String = MailStore.VerdictOf(File_,
                                               If(Judged.Account Is Nothing, "", Judged.Account.Host))
                    ' Only now is the verdict read, because only mail that matches the phrase
                    ' needs it.
                    If Judged.Vouched(Row.FromAddress, Verdict) <> "" Then Continue For

                    If Box.Move(Row.Print, MailBasket.Spam) Then Moved += 1
                Next
            Next
        Catch Ex As Exception
        End Try
        Return Moved

    End Function

    ''' <summary>
    ''' Each mark kind gets its own sentence; Case Else covers any other kind, worded as a sender
    ''' mark.
    ''' </summary>
    Private Shared Function Wording(ByVal Chosen As SpamChoice) As String

        Select Case Chosen.Kind
            Case SpamMark.Domain
                Return "Mail from anyone at " & Chosen.What & " now goes to Spam."
            Case SpamMark.Subject
                Return "Mail with """ & Chosen.What & """ in the subject or the sender's name now goes to Spam."
            Case SpamMark.Body
                Return "Mail with """ & Chosen.What & """ in its text or links now goes to Spam."
            Case SpamMark.List
                Return "Anything through the mailing list " & Chosen.What & " now goes to Spam. " _
                     & "Sort Mail moves what is already here."
            Case Else
                Return "Mail from " & Chosen.What & " now goes to Spam."
        End Select

    End Function

    ''' <summary>
    ''' Takes the spam call back: the filter is taught this message is not
    ''' spam, the message and the sender's other caught mail go to the
    ''' Inbox, and the rule that caught it is named.
    ''' </summary>
    Private Shared Sub Excusing(ByVal File_ As String, ByVal Root As String,
                                ByVal AfterChange As Action)

        ' Undoes a spam call. The account is read and Busy checked, the filter is taught the
        ' message is good, then the message goes to the Inbox with its sender's held mail. A
        ' failed read or a busy mailbox ends the call early, and AfterChange still runs.
        Try
            Dim Known As MailAccount = MailAccount.Read(Root)
            If Known Is Nothing Then Exit Try
            If Busy(Known, Root) Then Exit Try

            Dim Fact As MailFacts = MailFacts.Of_(File_)
            Dim Judged As MailJudgment = MailChecks.Judgment(Root, Known)
            ' The summary passed to Teach is built from the file's own headers.
            Dim Met As New MailSummary() With {.FromAddress = Fact.FromAddress,
                                               .FromName = Fact.From,
                                               .Subject = Fact.Subject,
                                               .ListId = Fact.ListId}

            ' Header marks are tried first; Quoted is used only when no header mark matches.
            Dim Caught As SpamMarkHit = Judged.Marks.Matched(Fact.FromAddress, Fact.Subject,
                                                             Fact.ListId, Fact.From)
            ' Message text is read only when the marks hold body phrases at all.
            Dim Quoted As SpamMarkHit = If(Judged.Marks.HasBodyPhrases,
                                           Judged.Marks.PardonText(MailContent.TextOf(File_)), Nothing)
            If Caught Is Nothing Then Caught = Quoted
            ' Teaching happens before the mailbox is opened, so it stands even when the move below
            ' fails.
            Judged.Filter.Teach(Met, False)

            Dim Moved As Boolean = False
            Dim Kept As Integer = 0
            Dim Trusted As Boolean = False
            Dim Word As String
            Using Box As Mailbox = Mailbox.Open(Root)
                ' Exit Try leaves without a report but still reaches the Finally.
                If Box Is Nothing Then Exit Try
                Dim Print As String = PrintOf(Box, File_)
                If Print <> "" Then
                    Moved = Box.Move(Print, MailBasket.Inbox)
                    ' Setting Cleared makes later sweeps leave this message in the Inbox.
                    If Moved Then Box.Mark(Print, MailMark.Cleared, True)
                End If
                ' MovedWith and Trust run only after a successful move and only for a non-blank
                ' sender.
                If Moved AndAlso Fact.FromAddress <> "" Then
                    Kept = MovedWith(Box, {Fact.FromAddress})
                    Trusted = Judged.Trust(Fact.FromAddress)
                End If
            End Using

            Word = If(Moved, "Moved to the Inbox.", "Could not move it to the Inbox.")
            If Kept > 0 Then
                Word &= "   " & Kept.ToString() & If(Kept = 1, " other message", " other messages") _
                    & " from the same sender moved with it."
            End If
            If Trusted Then Word &= "   Mail from " & Fact.FromAddress _
                                  & " now goes to the Inbox."

            ' The named rule comes from Caught.Because. Without one, the report names the
            ' registrable domain derived from the sender's host instead.
            If Caught IsNot Nothing Then
                Word &= "   The rule that caught it -- " & Caught.Because _
                     & " -- has been taken back."
            ElseIf Fact.FromAddress <> "" Then
                Word &= "   " & DomainFold.Registrable(DomainFold.HostOf(Fact.FromAddress)) _
                     & " will not be questioned again."
            End If
            ' Reported with the mailbox's display name from MailChecks.Called.
            MailChecks.Tell(MailChecks.Called(Known, Root) & ": " & Word)

        Catch Ex As Exception
            MailChecks.Tell("Could not take that back: " & Ex.Message)
        Finally
            Try
                If AfterChange IsNot Nothing Then AfterChange()
            Catch Ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' The Print of the message in this file: by its path in the index,
    ''' else by the tag in its file name; "" when neither finds it.
    ''' </summary>
    Friend Shared Function PrintOf(ByVal Box As Mailbox, ByVal File_ As String) As String

        ' The index stores paths relative to the mailbox root, so the file's absolute path is
        ' converted first.
        Dim Relative As String = FenreVel.Net48.GetRelativePath(Box.Root, File_)

        Dim Rows As List(Of MailRow) = Box.Index.Everything()

        ' First pass: an exact, case-insensitive match on the index path.
        For Each Row As MailRow In Rows
            If String.Equals(Row.Path, Relative, StringComparison.OrdinalIgnoreCase) Then Return Row.Print
        Next

        'The message whose tag is this one's, whichever basket it now sits in.
        Dim Tag As String = MailStore.TagOf(Path.GetFileName(File_))
        ' A file name without a tag cannot be matched by the second pass.
        If Tag = "" Then Return ""

        For Each Row As MailRow In Rows
            ' MailStore.TagFor derives each row's tag from its Print for the comparison.
            If MailStore.TagFor(Row.Print).Equals(Tag, StringComparison.OrdinalIgnoreCase) Then Return Row.Print
        Next

        Return ""

    End Function

    ''' <summary>
    ''' The Mailbox block of the Properties sheet, for one mailbox or one
    ''' basket.
    ''' </summary>
    Public Shared Sub Describe(ByVal Sheet_ As PropertySheet, ByVal Items As IList(Of FileItem))

        Try
            ' Only a single, non-Nothing item gets a block; a multi-selection gets nothing.
            If Sheet_ Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse Items(0) Is Nothing Then Return

            Dim File_ As String = Items(0).FullName

            ' A mailbox root gets the account details; a basket falls through to the basket branch
            ' below.
            If Mailboxes.IsMailbox(File_) Then
                Dim Known As MailAccount = MailAccount.Read(File_)
                If Known Is Nothing Then Return

                Dim Group As PropertyGroup = Sheet_.GroupNamed("Mailbox")
                If Known.Address <> "" Then Group.Add("Address", Known.Address)
                If Known.DisplayName <> "" Then Group.Add("Name", Known.DisplayName)
                ' The port is always shown, with "(encrypted)" or "(in the clear)" taken from Ssl.
                If Known.Host <> "" Then Group.Add("Collects from", Known.Host & ":" & Known.Port.ToString() &
                                                   If(Known.Ssl, " (encrypted)", " (in the clear)"))
                If Known.SmtpHost <> "" Then Group.Add("Sends through", Known.SmtpHost & ":" & Known.SmtpPort.ToString())
                Group.Add("Signed in", If(Known.SignedIn(), "yes, on this computer", "no"))
                ' Wording(MailAccount) says whether the host keeps its copy.
                Group.Add("From the host", Wording(Known))
                Return
            End If

            Dim Which As MailBasket? = Mailboxes.BasketOf(File_)
            If Which.HasValue Then
                Dim Group As PropertyGroup = Sheet_.GroupNamed("Mailbox")
                Group.Add("Basket", Named(Which.Value))
                ' Take(CountCap + 1) stops counting early. A basket of 8,000 files counts to
                ' 5,001, which is above CountCap, so the sheet shows 5000 in "N0" format followed
                ' by " or more". A basket of exactly 5,000 shows 5000.
                Dim Count As Integer = Directory.EnumerateFiles(File_, "*.eml", SearchOption.AllDirectories).Take(CountCap + 1).Count()
                Group.Add("Messages", If(Count > CountCap, CountCap.ToString("N0") & " or more", Count.ToString()))
            End If

        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' What the account settings say about the host's copy of the mail.
    ''' </summary>
    Public Shared Function Wording(ByVal Known As MailAccount) As String

        ' Nothing yields "", so callers can add the line unconditionally.
        If Known Is Nothing Then Return ""

        ' LeaveOnServer True means nothing is deleted from the host, whatever Sweeping says.
        If Known.LeaveOnServer Then Return "copied: the host keeps its copy of every message"
        ' With LeaveOnServer False the wording depends on Mailboxes.Sweeping: when it is off, a
        ' note says nothing is actually deleted.
        Return "moved: once a message is safely here, the host's copy is deleted" _
             & If(Mailboxes.Sweeping, "", " (switched off, so nothing is deleted)")

    End Function

    ''' <summary>
    ''' The name a basket is given where the program names it.
    ''' </summary>
    Public Shared Function Named(ByVal Which As MailBasket) As String

        ' Case Else catches Deleted and any basket value not listed here.
        Select Case Which
            Case MailBasket.Inbox : Return "Inbox"
            Case MailBasket.Sent : Return "Sent"
            Case MailBasket.Drafts : Return "Drafts"
            Case MailBasket.Outbox : Return "Outbox"
            Case MailBasket.Unknown : Return "Unknown Senders"
            Case MailBasket.Spam : Return "Spam"
            Case MailBasket.Newsletters : Return "Newsletters"
            Case Else : Return "Deleted"
        End Select

    End Function

End Class
