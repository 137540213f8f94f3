Imports FenreVel

''' <summary>
''' Start a new contact from the mail: right click a message whose
''' sender you do not already know, or highlight more than one message,
''' and the sender is in your contacts - with their email address on the
''' card, so that every email they send from now on goes to the Inbox
''' instead of going to Unknown Senders.
''' </summary>
''' <summary>
''' Shared members only; the constructor is private.
''' </summary>
Public NotInheritable Class MailContacts

    ''' <remarks>
    ''' When the contact book changes while it is watched (Watch), the
    ''' waiting mail is sorted again this long after the last change, so
    ''' that a run of changes is answered once, not once for every change.
    ''' </remarks>
    Public Shared Property Settle As Integer = 2000

    ''' <summary>
    ''' One per watched mailbox key. Waiting stays Nothing until the book first changes.
    ''' </summary>
    Private NotInheritable Class Watched
        Public Key As String = ""
        Public Book As ContactList
        Public Judged As MailJudgment
        Public Handler As ContactList.ChangedEventHandler
        Public Waiting As Threading.Timer
    End Class

    Private Shared ReadOnly Gate As New Object
    ''' <summary>
    ''' Keys differing only in case share one watch.
    ''' </summary>
    Private Shared ReadOnly Watching As New Dictionary(Of String, Watched)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <remarks>
    ''' The contact book that goes with this mailbox, or nothing.
    ''' MailJudgment.ContactsNear is the same search MailJudgment itself
    ''' does, so the book a mailbox is judged against and the book that
    ''' is opened for it are always the one book.
    ''' </remarks>
    Friend Shared Function BookOf(Root As String) As ContactList
        Try
            Dim Absolute As String = MailJudgment.ContactsNear(Root)
            ' An empty path means no book near the mailbox.
            Return If(Absolute = "", Nothing, ContactBooks.For(Absolute))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <remarks>
    ''' Watches the contact book that a mailbox is judged against: when it
    ''' changes, the waiting mail is sorted again once the changes have
    ''' settled (Settle).
    ''' </remarks>
    Friend Shared Sub Watch(Key As String, Judged As MailJudgment)
        Try
            If String.IsNullOrWhiteSpace(Key) OrElse Judged Is Nothing OrElse Judged.Book Is Nothing Then Return
            ' The earlier watch on this key is dropped first, so re-watching never leaves two
            ' handlers or two timers on one book.
            Unwatch(Key)
            Dim Mine As New Watched With {.Key = Key, .Book = Judged.Book, .Judged = Judged}
            ' The delegate is kept on the entry, so Unwatch removes this very handler.
            Mine.Handler = Sub() Stirred(Mine)
            SyncLock Gate
                ' The entry is stored before the handler is added, so a change raised at once
                ' finds its entry in Stirred.
                Watching(Key) = Mine
            End SyncLock
            AddHandler Mine.Book.Changed, Mine.Handler
        Catch
        End Try
    End Sub

    ''' <remarks>
    ''' Stops watching the contact book of this mailbox.
    ''' </remarks>
    Friend Shared Sub Unwatch(Key As String)
        Dim Mine As Watched = Nothing
        SyncLock Gate
            ' The entry is taken out under the lock; unsubscribing and disposing happen outside
            ' it.
            If Watching.TryGetValue(Key, Mine) Then Watching.Remove(Key)
        End SyncLock
        If Mine Is Nothing Then Return
        Try
            RemoveHandler Mine.Book.Changed, Mine.Handler
            ' The timer exists only after the first change, hence ?.
            Mine.Waiting?.Dispose()
        Catch
        End Try
    End Sub

    ''' <remarks>
    ''' The book changed: the timer starts again with each change, fair on
    ''' a long name typed letter by letter.
    ''' </remarks>
    Private Shared Sub Stirred(Mine As Watched)
        Try
            SyncLock Gate
                Dim Current As Watched = Nothing
                ' A handler or timer left over from an earlier Watch or from Unwatch can still
                ' fire; only the entry now stored for this key may restart the countdown.
                If Not Watching.TryGetValue(Mine.Key, Current) OrElse
                        Not Object.ReferenceEquals(Current, Mine) Then Return
                ' The timer is made stopped (-1, -1) on the first change only. Later changes reuse
                ' it.
                If Mine.Waiting Is Nothing Then Mine.Waiting = New Threading.Timer(AddressOf Quiet, Mine, -1, -1)
                ' The countdown is one-shot (period -1) and starts over at every change, so Quiet
                ' runs Settle ms after the last change. For example, ten edits 500 ms apart give
                ' one sort, 2000 ms after the tenth.
                Mine.Waiting.Change(Settle, -1)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <remarks>
    ''' The changes have settled: the waiting mail is promoted by the
    ''' judgment, and what the sort found is told. When mail is being
    ''' collected just now, it is tried again a little later.
    ''' </remarks>
    Private Shared Sub Quiet(State As Object)
        Dim Mine As Watched = TryCast(State, Watched)
        If Mine Is Nothing Then Return
        Try
            SyncLock Gate
                Dim Current As Watched = Nothing
                ' This is the same check as in Stirred, so a timer that fires after its entry was
                ' replaced or unwatched does no sort.
                If Not Watching.TryGetValue(Mine.Key, Current) OrElse
                        Not Object.ReferenceEquals(Current, Mine) Then Return
            End SyncLock
            If Not MailChecks.Hold(Mine.Key) Then
                ' While mail is collected the same timer is rearmed, never sooner than 1000 ms, so
                ' a Settle of 0 cannot make it spin.
                Mine.Waiting?.Change(Math.Max(Settle, 1000), -1)
                Return
            End If
            Dim Reported As String = ""
            Try
                Using Box = Mailbox.Open(Mine.Key)
                    If Box IsNot Nothing Then Reported = MailSort.Promote(Box, Mine.Judged, "").Summary
                End Using
            Catch
            Finally
                ' The hold is released in Finally once it was taken, even when opening or
                ' promoting throws.
                MailChecks.Release(Mine.Key)
            End Try
            ' This runs on a timer thread, hence TellFromAnywhere. It is told only after the hold
            ' is released.
            If Reported <> "" Then MailChecks.TellFromAnywhere(MailChecks.Called(MailAccount.Read(Mine.Key), Mine.Key) & ": " & Reported)
        Catch
        End Try
    End Sub

    ''' <remarks>
    ''' The Add to Contacts item on the messages menu. Its caption and tip
    ''' come from Said; it is off while mail is being collected for the
    ''' mailbox.
    ''' </remarks>
    Friend Shared Sub Add_To(Commands As Menu_Commands)
        Dim _Menu = Commands.Document_Commands
        Dim Do_ = _Menu.Add_With("Add to Contacts...", _
        Sub(S)
            Dim Root As String = MailVerbs.MailboxFor(S)
            If S.Single_ Then
                AddOne(S.First, Root, S.Owner, S.After_Change)
            Else
                AddMany(S.Paths.ToList(), Root, S.Owner, S.After_Change)
            End If
        End Sub, _
        Function(S) Said(S) IsNot Nothing)
        Do_.Refresh = _
        Sub(S, Made)
            Dim Words As String() = Said(S)
            If Words Is Nothing Then Return
            Made.Caption = Words(0)
            Made.Tip = Words(1)
            ' The item is shown but disabled while mail is collected.
            Made.Enabled = Not MailChecks.IsRunning(MailVerbs.MailboxFor(S))
        End Sub
    End Sub

    ''' <remarks>
    ''' The words (caption and tip) for this selection, or nothing at all
    ''' when the item is to be left off: see Saying.
    ''' </remarks>
    Private Shared Function Said(S As Menu_Selection) As String()
        ' Said is both the test that shows the item and the source of its words.
        Return S.Known(Of String())("saying", Function() Saying(S))
    End Function

    ''' <remarks>
    ''' The words (caption and tip) for this selection. Nothing when a
    ''' message lies in a basket the item does not serve, or when there is
    ''' no contact book near the mailbox (BookOf).
    ''' </remarks>
    Private Shared Function Saying(S As Menu_Selection) As String()
        Try
            If S.Count = 0 OrElse MailVerbs.OnBar(S) Then Return Nothing
            Dim Root As String = MailVerbs.MailboxFor(S)
            If String.IsNullOrWhiteSpace(Root) Then Return Nothing
            For Each File_ In S.Paths
                Dim Basket = MailVerbs.BasketOf(File_)
                ' Every message must be in Inbox, Trash or Spam; one message elsewhere, or with no
                ' basket, leaves the item off.
                If Not Basket.HasValue OrElse (Basket.Value <> MailBasket.Inbox AndAlso Basket.Value <> MailBasket.Deleted AndAlso Basket.Value <> MailBasket.Spam) Then Return Nothing
            Next
            Dim Book As ContactList = BookOf(Root)
            If Book Is Nothing Then Return Nothing
            ' With several messages the words do not depend on who is known already; AddMany sorts
            ' that out.
            If S.Count > 1 Then
                Return {"Add Senders to Contacts...", "Make a contact of everybody these messages are from who is not one yet, and move their mail to the Inbox."}
            End If
            Dim Address As String = MailFacts.Of_(S.First).FromAddress
            If Address = "" Then Return Nothing
            ' A known address turns the item into Edit Contact.
            If Book.WithEmail(Address) IsNot Nothing Then Return {"Edit Contact...", Address & " is in your contacts. Open the contact."}
            Return {"Add to Contacts...", "Make a contact of " & Address & ", and move their mail to the Inbox."}
        Catch
            Return Nothing
        End Try
    End Function

    ''' <remarks>
    ''' The sender of the highlighted message is made a contact, offered in
    ''' the contact window first (ContactDialog.Offer). When a contact has
    ''' this address already, that contact is edited instead. When a
    ''' contact has the sender's name but not the address, it is asked
    ''' whether to add the address to it or to make a new contact.
    ''' An address that is not an ordinary one (Plain) is not added.
    ''' </remarks>
    Private Shared Sub AddOne(File_ As String, Root As String, Owner As Control, AfterChange As Action)
        Try
            Dim Known As MailAccount = MailAccount.Read(Root)
            ' Occupied tells the user itself before returning.
            If Known Is Nothing OrElse Occupied(Known, Root) Then Return
            Dim Book As ContactList = BookOf(Root)
            If Book Is Nothing Then
                MailChecks.Tell(MailChecks.Called(Known, Root) & ": there is no contact book near this mailbox to add to.")
                Return
            End If
            Dim Facts As MailFacts = MailFacts.Of_(File_)
            Dim Address As String = Facts.FromAddress
            If Address = "" Then
                MailChecks.Tell(MailChecks.Called(Known, Root) & ": that message does not say who it is from.")
                Return
            End If
            Dim Card As Contact = Book.WithEmail(Address)
            If Card IsNot Nothing Then
                ' Only is empty, so after an edit all of Unknown Senders is promoted, not just
                ' this address.
                If ContactDialog.Edit(GeneralCommands.Window_(Owner), Book, {Card}) Then Settled(Root, Known, Book, "Saved " & Said(Card) & ".", "", AfterChange)
                Return
            End If
            ' This comes after the lookup, so an odd address already on a card can still be
            ' edited.
            If Not Plain(Address) Then
                MailChecks.Tell(MailChecks.Called(Known, Root) & ": the sender's address (" & Address & ") is not an ordinary one, so it is not added to your contacts.")
                Return
            End If
            Dim Clash As Contact = Named(Book, Facts.From, Address)
            If Clash IsNot Nothing Then
                ' Cancel stops, Yes adds to the clash, and No falls through to a new contact.
                Select Case MessageBox.Show(GeneralCommands.Window_(Owner), _
                        Said(Clash) & " is already in your contacts, without " & Address & "." & vbCrLf & vbCrLf & _
                        "Yes adds this address to " & Said(Clash) & "." & vbCrLf & "No makes a new contact of it.", "Add to Contacts", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                    Case DialogResult.Cancel
                        Return
                    Case DialogResult.Yes
                        Clash.Emails.Add(New ContactField(Address))
                        Book.Touch(Clash)
                        Settled(Root, Known, Book, "Added " & Address & " to " & Said(Clash) & ".", Address, AfterChange)
                        Return
                End Select
            End If
            Dim Made As New Contact()
            ' The sender's name is used unless it is empty or just the address; then the part
            ' before @ is used.
            Made.SetName(If(Facts.From <> "" AndAlso Facts.From <> Address, Facts.From, LocalPart(Address)))
            Made.Emails.Add(New ContactField(Address))
            If Not ContactDialog.Offer(GeneralCommands.Window_(Owner), Book, Made, "Add to Contacts") Then Return
            ' If the dialog left neither a name nor an address, nothing is added.
            If Made.DisplayName = "" AndAlso Made.Emails.Count = 0 Then Return
            Book.Add(Made)
            Dim Message As String = Said(Made) & " is in your contacts."
            ' The address may have been removed in the dialog; then promoting by Only moves
            ' nothing.
            If Book.WithEmail(Address) Is Nothing Then Message &= " (" & Address & " is not on the card, so their mail stays where it is.)"
            Settled(Root, Known, Book, Message, Address, AfterChange)
        Catch Flaw As Exception
            MailChecks.Tell("Could not add to contacts: " & Flaw.Message)
        End Try
    End Sub

    Public NotInheritable Class MailSender
        Public Address As String = ""
        Public Name As String = ""
        Public Messages As Integer = 0
    End Class

    ''' <summary>
    ''' Each planned sender is in exactly one list or counted in Already.
    ''' </summary>
    Public NotInheritable Class SenderPlan
        Public Fresh As New List(Of MailSender)
        Public Clashes As New List(Of MailSender)
        Public Odd As New List(Of MailSender)
        Public Already As Integer = 0
    End Class

    ''' <remarks>
    ''' The senders of these messages, each address once, sorted into
    ''' those already in the book, those whose address is not an ordinary
    ''' one, those who share a name with a contact, and the fresh ones.
    ''' </remarks>
    Public Shared Function Planned(Files As IEnumerable(Of String), Book As ContactList) As SenderPlan
        Dim Plan As New SenderPlan()
        ' Addresses are compared ignoring case. The first message's name wins, and Messages counts
        ' every message from that address.
        Dim Senders As New Dictionary(Of String, MailSender)(StringComparer.OrdinalIgnoreCase)
        For Each File_ In Files
            Dim Facts As MailFacts = MailFacts.Of_(File_)
            If Facts.FromAddress <> "" Then
                Dim Mine As MailSender = Nothing
                If Not Senders.TryGetValue(Facts.FromAddress, Mine) Then
                    Mine = New MailSender With {.Address = Facts.FromAddress, .Name = If(Facts.From <> "" AndAlso Facts.From <> Facts.FromAddress, Facts.From, LocalPart(Facts.FromAddress))}
                    Senders(Facts.FromAddress) = Mine
                End If
                Mine.Messages += 1
            End If
        Next
        ' The order matters. Known addresses are counted before the odd-address test, and odd
        ' before the name test, so each sender lands in exactly one place.
        For Each Mine In Senders.Values
            If Book.WithEmail(Mine.Address) IsNot Nothing Then
                Plan.Already += 1
            ElseIf Not Plain(Mine.Address) Then
                Plan.Odd.Add(Mine)
            ElseIf Named(Book, Mine.Name, Mine.Address) IsNot Nothing Then
                Plan.Clashes.Add(Mine)
            Else
                Plan.Fresh.Add(Mine)
            End If
        Next
        Return Plan
    End Function

#Region "Add Make contact for senders..."   

    ''' <remarks>
    ''' Make a contact of every sender in Senders who is not one yet,
    ''' and whose address is an ordinary one; the others are left out.
    ''' </remarks>
    Public Shared Function Made(Book As ContactList, Senders As IEnumerable(Of MailSender)) As Integer
        Dim Added As Integer = 0
        For Each Mine In Senders
            ' A sender whose address is already in the book, or whose address is not Plain, is
            ' skipped and not counted.
            If Book.WithEmail(Mine.Address) Is Nothing AndAlso
                    Plain(Mine.Address) Then
                Dim Card As New Contact()
                Card.SetName(Mine.Name)
                Card.Emails.Add(New ContactField(Mine.Address))
                Book.Add(Card)
                Added += 1
            End If
        Next
        Return Added
    End Function

    Private Shared Sub AddMany(Files As List(Of String), Root As String, Owner As Control, AfterChange As Action)
        Try
            Dim Known As MailAccount = MailAccount.Read(Root)
            If Known Is Nothing OrElse Occupied(Known, Root) Then Return
            Dim Book As ContactList = BookOf(Root)
            Dim Who As String = MailChecks.Called(Known, Root)
            If Book Is Nothing Then
                MailChecks.Tell(Who & ": there is no contact book near this mailbox to add to.")
                Return
            End If
            Dim Plan As SenderPlan = MailContacts.Planned(Files, Book)
            Dim Clashing As List(Of MailSender) = Plan.Clashes
            ' With nobody fresh nothing is asked. A clash note replaces the base text, and an
            ' odd-address note is appended.
            If Plan.Fresh.Count = 0 Then
                Dim Skipped As String = If(Plan.Already > 0, "everybody you picked is in your contacts already", "there is nobody here to add")
                If Clashing.Count > 0 Then Skipped = Clashing.Count.ToString & If(Clashing.Count = 1, " has", " have") &
                    " the name of somebody already in your contacts: add " & If(Clashing.Count = 1, "that one", "those") & " one at a time"
                If Plan.Odd.Count > 0 Then Skipped &= "; " & (Plan.Odd.Count.ToString & If(Plan.Odd.Count = 1, " has", " have") &
                    " an address that is not an ordinary one, and " & If(Plan.Odd.Count = 1, "is", "are") & " not added")
                MailChecks.Tell(Who & ": " & Skipped & ".")
                Return
            End If
            Dim Named As New List(Of String)
            ' At most 8 are listed: with 11 fresh, 8 lines follow and then "... and 3 more".
            For Each Mine In Plan.Fresh.Take(8)
                Named.Add("    " & Mine.Name & "  <" & Mine.Address & ">")
            Next
            If Plan.Fresh.Count > 8 Then Named.Add("    ... and " & (Plan.Fresh.Count - 8).ToString & " more")
            If MessageBox.Show(GeneralCommands.Window_(Owner), "Add " & Plan.Fresh.Count.ToString & If(Plan.Fresh.Count = 1, " person", " people") & " to your contacts?" & vbCrLf & vbCrLf &
                String.Join(vbCrLf, Named) &
                vbCrLf & vbCrLf & "Their mail already here moves to the Inbox, and what comes later goes there.", "Add Senders to Contacts",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            ' Persons can be less than Fresh.Count if the book changed after planning.
            Dim Persons As Integer = MailContacts.Made(Book, Plan.Fresh)
            Dim Finished As String = "Added " & Persons.ToString & If(Persons = 1, " person", " people") & " to your contacts."
            If Clashing.Count > 0 Then Finished &= " " & Clashing.Count.ToString & If(Clashing.Count = 1, " was", " were") &
                " left, with the name of somebody already there: add " & If(Clashing.Count = 1, "it", "them") & " one at a time."
            If Plan.Odd.Count > 0 Then Finished &= " " & Plan.Odd.Count.ToString & If(Plan.Odd.Count = 1, " was", " were") &
                " left, with an address that is not an ordinary one."
            ' Only is empty because many addresses may have been added.
            Settled(Root, Known, Book, Finished, "", AfterChange)
        Catch Flaw As Exception
            MailChecks.Tell("Could not add to contacts: " & Flaw.Message)
        End Try
    End Sub
#End Region

    ''' <remarks>
    ''' The whole mailbox is judged again and tidied (see Resort).
    ''' </remarks>
    Public Shared Sub Sort(Root As String, Owner As Control, AfterChange As Action)
        Try
            Dim Known As MailAccount = MailAccount.Read(Root)
            If Known Is Nothing OrElse Occupied(Known, Root) Then Return
            Resort(Root, Known, "", "", AfterChange, True, Owner)
        Catch Flaw As Exception
            MailChecks.Tell("Could not sort the mail: " & Flaw.Message)
        End Try
    End Sub

    ''' <remarks>
    ''' The contact book is saved, and the mail is sorted again. When the
    ''' save fails, it is tried again shortly (SaveAgain).
    ''' </remarks>
    Private Shared Sub Settled(Root As String, Known As MailAccount, Book As ContactList, Preface As String, Only As String, AfterChange As Action)
        Dim Message As String = Preface
        Try
            ' A failed save does not stop the sort: the change is already in the book's list.
            Book.Save()
        Catch Problem As Exception
            Message = (Preface & " Your contacts could not be saved just now (" & Problem.Message & "): trying again shortly.").Trim()
            SaveAgain(Book, MailChecks.Called(Known, Root))
        End Try
        Resort(Root, Known, Message, Only, AfterChange)
    End Sub

    ''' <remarks>
    ''' Tries the save again every ten seconds, six times at most.
    ''' </remarks>
    Private Shared Sub SaveAgain(Book As ContactList, Called As String)
        Task.Run(Sub()
                     For Attempt As Integer = 1 To 6
                         ' The first retry comes 10 s after the failure, and the last one about 60
                         ' s after it.
                         Threading.Thread.Sleep(10000)
                         Try
                             Book.Save()
                             MailChecks.TellFromAnywhere(Called & ": your contacts are saved.")
                             Return
                         Catch
                         End Try
                     Next
                     MailChecks.TellFromAnywhere(Called & ": your contacts still could not be saved. They are in the list, and are written the next time the Contacts view saves.")
                 End Sub)
    End Sub

    ''' <remarks>
    ''' The mail sorted after a contact changes, on a thread of its own.
    ''' Otherwise the mail in Unknown Senders is promoted (only the mail
    ''' from Only, when given); with Whole the mailbox is judged again
    ''' (Judging) and tidied. What the sort found is told back where the
    ''' sort started.
    ''' </remarks>
    Private Shared Sub Resort(Root As String, Known As MailAccount, Preface As String, Only As String, AfterChange As Action, _
                             Optional Whole As Boolean = False, Optional Owner As Control = Nothing)
        Dim Called As String = MailChecks.Called(Known, Root)
        ' Nothing was held, so nothing is released. AfterChange is still called, so the caller
        ' refreshes either way.
        If Not MailChecks.Hold(Root) Then
            MailChecks.Tell(Called & ": " & If(Preface <> "", Preface & " ", "") & "Mail is being collected just now: it is sorted at the start of the next check.")
            GeneralCommands.Told(AfterChange)
            Return
        End If
        ' This is captured on the calling thread, before Task.Run, so the outcome can be posted
        ' back there.
        Dim Syncs As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        MailChecks.Working(Called & ": " & If(Whole, "looking through the mail again...", "sorting the mail..."))
        Dim Watch As Busy = Nothing
        If Whole AndAlso Owner IsNot Nothing Then Watch = New Busy(True)
        Task.Run(Sub()
                     Dim Judged As SortReport = Nothing
                     Dim Tidy As TidyReport = Nothing
                     Dim Wrong As String = ""
                     Try
                         ' The judgment is fetched with the caller's context current. The context
                         ' is cleared again before the mailbox work.
                         Threading.SynchronizationContext.SetSynchronizationContext(Syncs)
                         Dim Fetched As MailJudgment = MailChecks.Judgment(Root, Known)
                         Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
                         Using Box = Mailbox.Open(Root)
                             If Box Is Nothing Then
                                 Wrong = "the mailbox could not be opened."
                             ElseIf Not Whole Then
                                 Judged = MailSort.Promote(Box, Fetched, Only)
                             Else
                                 Judged = MailContacts.Judging(Box, Fetched)
                                 ' Tidying runs only after a judgment that was not busy, and only
                                 ' when the judgment has an account.
                                 If Not Judged.Busy AndAlso Fetched.Account IsNot Nothing Then Tidy = MailTidy.Run(Box, Box.Account, AddressOf MailChecks.Recycled)
                             End If
                         End Using
                     Catch Flaw As Exception
                         Wrong = Flaw.Message
                     End Try
                     Try
                         ' Release has a try of its own, so a failure there cannot hide a sort
                         ' error. The first error is kept.
                         MailChecks.Release(Root)
                     Catch Flaw As Exception
                         Wrong = If(Wrong = "", Flaw.Message, Wrong)
                     End Try
                     ' Watch is disposed and the user told on the caller's context, not on the
                     ' pool thread.
                     Back(Syncs, Sub()
                                     If Watch IsNot Nothing Then Watch.Dispose()
                                     Dim Summary As String = Preface
                                     If Judged IsNot Nothing Then
                                         ' When there is a report, it wins over Wrong; a busy
                                         ' report is told as deferred.
                                         If Judged.Busy Then
                                             Summary = (Summary & " The mailbox is busy: it is sorted at the start of the next check.").Trim()
                                         Else
                                             Summary = (Summary & " " & Judged.Summary).Trim()
                                         End If
                                     ElseIf Wrong <> "" Then
                                         Summary = (Summary & " Could not sort the mail: " & Wrong).Trim()
                                     End If
                                     If Tidy IsNot Nothing AndAlso Tidy.Summary <> "" Then Summary = (Summary & " " & Tidy.Summary).Trim()
                                     ' An empty summary still tells something, worded for whole or
                                     ' promote-only.
                                     If Summary = "" Then Summary = If(Whole, "Nothing needed moving or clearing away.", "Nothing in Unknown Senders is from anybody you know.")
                                     MailChecks.Tell(Called & ": " & Summary)
                                     GeneralCommands.Told(AfterChange)
                                 End Sub)
                 End Sub)
    End Sub

    ''' <remarks>
    ''' The whole mailbox judged again: the age budget is 0 when the
    ''' account does not use the spam age, else 40; the spam feeds are
    ''' refreshed when the account uses them. When the mailbox was not
    ''' busy, the judgment's revision is stored in the index.
    ''' </remarks>
    Private Shared Function Judging(Box As Mailbox, Judged As MailJudgment) As SortReport
        Dim Known As MailAccount = Judged.Account
        ' Only a known account with SpamAge off gets 0; without an account the budget is 40.
        Judged.Ages.Budget = If(Known IsNot Nothing AndAlso Not Known.SpamAge, 0, 40)
        If Known IsNot Nothing AndAlso Known.SpamFeeds Then
            Try
                Judged.Feeds.Refresh(False)
            Catch
            End Try
        End If
        Dim Sort As SortReport = MailSort.Rejudge(Box, Judged, Nothing)
        ' The revision is stored only after a judgment that was not busy.
        If Not Sort.Busy Then Box.Index.SetSetting("SpamWatchRev", Judged.Revision())
        Return Sort
    End Function

    ''' <remarks>
    ''' True, and told, when mail is being collected for the mailbox just now.
    ''' </remarks>
    Private Shared Function Occupied(Known As MailAccount, Root As String) As Boolean
        If Not MailChecks.IsRunning(Root) Then Return False
        MailChecks.Tell(MailChecks.Called(Known, Root) & ": mail is being collected just now. Try again in a moment.")
        Return True
    End Function

    ''' <remarks>
    ''' The one contact whose display name is the one this sender's name
    ''' would get, or Nothing - also when more than one contact has it.
    ''' A name that is an address is no name.
    ''' </remarks>
    Private Shared Function Named(Book As ContactList, Name As String, Address As String) As Contact
        Try
            ' A name that is empty, holds an @, or equals the address cannot clash.
            If String.IsNullOrWhiteSpace(Name) OrElse Name.Contains("@"c) OrElse Name.Equals(Address, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim Top As New Contact()
            ' The name goes through SetName the way a new card's would, so the comparison uses the
            ' display name the new contact would get.
            Top.SetName(Name.Trim())
            Dim Wanted As String = Top.DisplayName
            If Wanted = "" Then Return Nothing
            ' ToArray is a snapshot to query. The comparison ignores case in the current culture.
            Dim Merged As List(Of Contact) = (From C In Book.Contacts.ToArray() Where C.DisplayName.Equals(Wanted, StringComparison.CurrentCultureIgnoreCase)).ToList()
            ' Two or more matches count as no clash, so such a sender is treated as fresh.
            Return If(Merged.Count = 1, Merged(0), Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <remarks>
    ''' An ordinary address: one @ with something on both sides, and no
    ''' spaces, control characters or separators.
    ''' </remarks>
    Public Shared Function Plain(Address As String) As Boolean
        If String.IsNullOrWhiteSpace(Address) Then Return False
        Dim P As Integer = Address.IndexOf("@"c)
        ' Exactly one @, not first and not last: "a@b" passes; "@b", "a@" and "a@b@c" fail.
        If P <= 0 OrElse P <> Address.LastIndexOf("@"c) OrElse P = Address.Length - 1 Then Return False
        For Each Ch In Address
            If Char.IsWhiteSpace(Ch) OrElse Char.IsControl(Ch) Then Return False
            If ",;<>""():\".IndexOf(Ch) >= 0 Then Return False
        Next
        Return True
    End Function

    ''' <remarks>
    ''' The name to give an address no one has told us a name for.
    ''' </remarks>
    Private Shared Function LocalPart(Address As String) As String
        Dim Cut As Integer = If(Address, "").IndexOf("@"c)
        ' With no @, or @ first, the whole address is the name: "@b" stays "@b", while "ann@b"
        ' gives "ann".
        Return If(Cut <= 0, If(Address, ""), Address.Substring(0, Cut))
    End Function

    ''' <remarks>
    ''' What to call an existing contact: its name, else its main address.
    ''' </remarks>
    Private Shared Function Said(Card As Contact) As String
        Return If(Card Is Nothing, "", If(Card.DisplayName <> "", Card.DisplayName, Card.MainEmail))
    End Function

    ''' <remarks>
    ''' Back to where the sorting started.
    ''' </remarks>
    Private Shared Sub Back(Where As Threading.SynchronizationContext, Work As Action)
        ' Without a context the work runs inline on the worker thread.
        If Where Is Nothing Then
            Work.Invoke()
        Else
            Where.Post(Sub(State As Object) Work.Invoke(), Nothing)
        End If
    End Sub
End Class
