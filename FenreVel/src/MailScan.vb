Imports System.Threading

''' <summary>
''' One pass over an account's mailbox.  New mail is taken off the server
''' into the vault and noted in the index, classified on the way in, and,
''' where the account says so, swept off the host and tidied out of the box.
'''
''' When a judgment is handed in, the mail already sitting on the desk is
''' looked over against it too, once, and again whenever that judgment
''' changes.
''' </summary>
Public Class MailScan

    Private ReadOnly Box As Mailbox
    Private ReadOnly Port As IMailPort

    ''' <summary>What decides, message by message, what belongs on the desk.</summary>
    Private ReadOnly Filter As SpamFilter

    ''' <summary>Which of the host's copies may be taken off it once they sit safely in the vault.</summary>
    Public Property Sweeping As SweepMode = SweepMode.Off

    ''' <summary>What decides what goes to Spam or Bulk mail, handed in
    ''' for each check while the account keeps that.  When handed in, the
    ''' mail already sitting on the desk is looked over against it once,
    ''' and again whenever it is handed anew.</summary>
    Public Property Judgment As MailJudgment = Nothing

    ''' <summary>What is sure it may be let go of, message by message, when
    ''' the box is tidied toward the account's space limit.  When handed
    ''' in together with a judgment, each check tidies the box too.
    ''' Nothing leaves the box.</summary>
    Public Property Discard As Func(Of String, Boolean) = Nothing

    ''' <summary>The most age lookups a check may begin, so a large batch
    ''' of new mail does not ask all at once.</summary>
    Public Property AgeQuestions As Integer = 40

    ''' <summary>
    ''' This index setting holds the judgment revision the desk was last looked over against;
    ''' Judging compares Judgment.Revision with it.
    ''' </summary>
    Private Const WatchKey As String = "SpamWatchRev"

    ''' <summary>After this many failures in a row the host is considered to
    ''' have had enough for now. Whatever stayed is still on the server, and
    ''' the next check collects it.</summary>
    Private Const GivingUp As Integer = 5

    ''' <summary>
    ''' Nothing is checked here. Check reports a missing box or port as trouble, and a missing
    ''' filter only shows up as trouble once owed mail is classified.
    ''' </summary>
    Public Sub New(NewBox As Mailbox, NewPort As IMailPort, NewFilter As SpamFilter)
        Box = NewBox
        Port = NewPort
        Filter = NewFilter
    End Sub

    ''' <summary>Checks the account for new mail and takes it off the host
    ''' where the account's settings say so. When a judgment is handed in,
    ''' the mail already sitting on the desk is looked over against it too.
    ''' Reports what happened.</summary>
    Public Function Check(Optional Saying As Action(Of String) = Nothing, Optional Stopping As CancellationToken = Nothing) As ScanReport
        Dim Report As New ScanReport

        If Box Is Nothing OrElse Port Is Nothing Then
            Report.Trouble = "This mailbox has no way to reach its server."
            Return Report
        End If
        If Not Port.IsConfigured Then
            Report.Trouble = "This mailbox has not been told where its mail lives."
            Return Report
        End If

        Try
            MailStore.Tidy(Box.Root)
            ' Hold this account against anyone else's check of it while the
            ' scan runs; two checks of the one mailbox would fight over the
            ' mail and the index. Another mailbox's check is unaffected.
            Using Hold As MailLock = Box.Locked(Nothing)
                ' Returning here still releases Hold through Using.
                If Not Hold.Granted Then
                    Report.Trouble = "Another check of this mailbox is still running."
                    Return Report
                End If

                ' Mail fetched earlier but not yet admitted (an app that
                ' closed in between) goes on the desk now.
                Box.Reconcile()

                ' The mail already sitting on the desk is looked over
                ' against the judgment, once, and again whenever it is
                ' handed anew.
                If Judgment IsNot Nothing Then Me.Judging(Report, Saying)

                ' The session ends on every way out of this block, including an exception, before
                ' the Catch below runs.
                Using Port.Session
                    Told(Saying, "Looking for new mail...")

                    ' The host's uid listing at this moment. It confirms earlier deletions, tells
                    ' clashing prints apart and bounds the sweep.
                    Dim Live As HashSet(Of String) = Port.Uids
                    ' This is taken before this check keeps anything, so it holds only what
                    ' earlier checks collected. This check's prints go to the sweep separately.
                    Dim Held As HashSet(Of String) = Box.Collected
                    ' What is already collected, apart from what was swept,
                    ' is left out of the header fetch.
                    Dim Unseen As New HashSet(Of String)(Held, StringComparer.Ordinal)
                    ' This is a copy, so Held keeps the swept uids for the sweep. Its ordinal
                    ' comparer makes uid matches exact and case sensitive.
                    Unseen.ExceptWith(Box.Index.SweptUids)

                    ' A deletion asked for by an earlier check is confirmed
                    ' once a fresh listing shows its message gone from the host.
                    MailSweep.Confirm(Box, Live, Report.Sweep)

                    Dim Fresh As List(Of MailSummary) = Port.Summaries(Unseen)
                    ' This is read right after the header fetch whose skipped messages it counts.
                    Report.Unreadable = Port.Unreadable
                    ' The messages this check still owes the vault, in the
                    ' server's order.
                    Dim Owed As New List(Of MailSummary)
                    ' The prints already owed this check, so a message the
                    ' host holds twice is collected once.
                    Dim Taken As New HashSet(Of String)(StringComparer.Ordinal)

                    For Each Fetched As MailSummary In Fresh
                        ' Stopping here leaves Trouble empty, so the report still reads as Ok,
                        ' with counts only for what was looked at. The sweep and the tidy check
                        ' the token themselves.
                        If Stopping.IsCancellationRequested Then Exit For
                        ' A message without a Message-ID that clashes with
                        ' another one is told apart by its server uid.
                        Fetched.Print = MailStore.Printed(Fetched, "")
                        ' Only mail without a Message-ID gets a second print. So two such copies
                        ' on the host are both collected under separate prints, and Twins only
                        ' counts copies that keep one print, such as ones with a Message-ID or
                        ' without a uid.
                        If Fetched.MessageId = "" AndAlso Fetched.Uid <> "" AndAlso Another(Fetched, Taken, Live) Then
                            Fetched.Print = MailStore.Printed(Fetched, Fetched.Uid)
                        End If

                        ' A message already on disk is only noted against
                        ' its current uid.
                        If Box.OnDisk(Fetched) <> "" Then
                            ' Only the uid is brought up to date; the message is not fetched again
                            ' or counted as found.
                            Box.Index.Heard(Fetched.Print, Fetched.Uid, Live)
                            Report.Already += 1
                        ElseIf Not Taken.Add(Fetched.Print) Then
                            ' Two copies here of one mail: the first is in; later
                            ' ones are not collected again this time.
                            Report.Twins += 1
                        Else
                            Owed.Add(Fetched)
                        End If
                    Next
                    ' Found leaves out what was already on disk and the twins. Stored may end
                    ' below it when fetches fail or the check is stopped.
                    Report.Found = Owed.Count

                    If Owed.Count = 0 Then
                        ' The full summary is still said at the end, after any sweep.
                        Told(Saying, Leader(Report))
                    Else
                        ' After five straight failures this sets Trouble, which turns off the
                        ' sweep and the tidy below.
                        Gathered(Owed, Report, Saying, Stopping)

                        ' The mail already here was judged when the judgment
                        ' was handed in; what came now is judged here.
                        If Judgment IsNot Nothing Then
                            ' Every owed print is passed, including one whose fetch failed; each
                            ' was noted before fetching began.
                            Report.Sorted.Absorb(
                                MailSort.Rejudge(Box, Judgment, Owed.Select(Function(O) O.Print).ToList))
                        End If
                    End If

                    If Sweeping <> SweepMode.Off Then
                        If Report.Ok AndAlso Not Stopping.IsCancellationRequested Then
                            ' Held is the set from before this check, and the owed prints are what
                            ' came in now.
                            MailSweep.Run(Box, Port, Sweeping, Held, Live, Report.Sweep, Saying, Stopping, Owed.Select(Function(O) O.Print).ToList)
                        ElseIf Report.Sweep.Note = "" AndAlso Not Box.Account.LeaveOnServer Then
                            ' The account keeps no copy on the host, yet
                            ' nothing was taken off it: say so.
                            Report.Sweep.Note = "Nothing was taken off the host: this check did not go cleanly."
                        End If
                    End If

                    ' The mailbox is tidied toward the account's limit only
                    ' after a clean check.
                    If Report.Ok AndAlso Not Stopping.IsCancellationRequested AndAlso
                       Judgment IsNot Nothing AndAlso Discard IsNot Nothing Then
                        ' The tidy needs both a judgment and Discard, and runs only inside the
                        ' hold and the session.
                        Report.Tidied = MailTidy.Run(Box, Box.Account, Discard)
                    End If
                End Using
            End Using

            Told(Saying, Summed(Report))
        Catch Ex As Exception
            ' Any failure, including one in the sweep or the tidy, ends here with its message as
            ' the trouble. Counts already made stay in the report.
            Report.Trouble = Ex.Message
            ' An account set to clear the host must hear that nothing was
            ' taken off it.
            If Sweeping <> SweepMode.Off AndAlso
               Report.Sweep.Note = "" AndAlso Box IsNot Nothing AndAlso
               Not Box.Account.LeaveOnServer Then
                Report.Sweep.Note = "Nothing was taken off the host: this check did not go cleanly."
            End If
            ' Only the failure line is said on this path; Summed is not called.
            Told(Saying, "Could not check mail: " & Ex.Message)
        End Try

        Return Report
    End Function

    ''' <summary>True when the message's print was already seen this check,
    ''' or when the index holds it under a different server uid that the
    ''' host still lists.</summary>
    Private Function Another(One As MailSummary, Seen As HashSet(Of String), Live As HashSet(Of String)) As Boolean
        ' A print already taken this check clashes at once, without asking the index.
        If Seen.Contains(One.Print) Then Return True

        ' Example: the index holds the print under uid 7, this copy is uid 9, and the host still
        ' lists 7. The print is taken, so this copy is told apart by its uid.
        Dim Row As MailRow = Box.Index.Row(One.Print)
        Return Row IsNot Nothing AndAlso Row.ServerUid <> "" AndAlso
               Not String.Equals(Row.ServerUid, One.Uid, StringComparison.Ordinal) AndAlso
               Live IsNot Nothing AndAlso Live.Contains(Row.ServerUid)
    End Function

    ''' <summary>Classifies and notes the owed messages, then takes them off
    ''' the host into the vault. Stops after GivingUp straight failures; the
    ''' rest wait for the next check.</summary>
    Private Sub Gathered(Owed As List(Of MailSummary), Report As ScanReport, Saying As Action(Of String), Stopping As CancellationToken)
        ' All are given a Received date and classified into where it goes.
        For Each Fetched In Owed
            ' Stopping in this loop leaves later owed mail unclassified and unnoted; the fetch
            ' loop below then stops at once too.
            If Stopping.IsCancellationRequested Then Exit For
            ' This is the local time of this check, not any date in the message header.
            Fetched.Received = Date.Now
            Filter.Classify(Fetched)
            ' A stranger whose mail looks like a newsletter goes to
            ' Newsletters.
            If Fetched.Basket = MailBasket.Unknown AndAlso MailKind.Newsletter(Fetched) Then
                Fetched.Basket = MailBasket.Newsletters
            End If

            ' These are counted after the newsletter move, so each message adds to at most one of
            ' these counts.
            If Fetched.Basket = MailBasket.Unknown Then Report.Strangers += 1
            If Fetched.Basket = MailBasket.Newsletters Then Report.Newsletters += 1
            If Fetched.Basket = MailBasket.Spam Then Report.Scams += 1

            ' Each message is noted before any body is fetched, so one whose fetch later fails is
            ' still noted with its basket.
            Box.Noted(Fetched)
        Next

        Dim Done As Integer = 0
        Dim InARow As Integer = 0
        For Each Fetched In Owed
            If Stopping.IsCancellationRequested Then Return
            ' This counts attempts, failed ones too: "Collecting 3 of 10..." is the third try.
            Done += 1
            Told(Saying, "Collecting " & Done.ToString & " of " & Owed.Count.ToString & "...")

            ' Keep stores the message's raw bytes, fetched from the host.
            Dim Uid As String = Fetched.Uid
            Dim Stored As StoreResult = Box.Keep(Fetched, Function(Into As IO.Stream) Port.Collect(Uid, Into))
            If Stored.Ok Then
                ' Keep found the message already stored, so it adds to Already rather than Stored.
                If Stored.Already Then
                    Report.Already += 1
                Else
                    Report.Stored += 1
                End If
                ' Only straight failures count: four refusals, one success, then four more
                ' refusals does not give up.
                InARow = 0
            Else
                Report.Refused += 1
                InARow += 1
                ' With GivingUp at 5, the fifth refusal in a row ends the pass. Only those refused
                ' count in Refused, and the rest stay on the server uncounted.
                If InARow >= GivingUp Then
                    Report.Trouble = "The server stopped handing over messages (" & FirstLine(Stored.Trouble) & "). Nothing is lost; check again in a little while."
                    Return
                End If
            End If
        Next
    End Sub

    ''' <summary>Tells how a check went in a few sentences: what was
    ''' collected, sorted and kept away, and what happened on the host.</summary>
    Public Shared Function Summed(Report As ScanReport) As String
        If Report Is Nothing Then Return ""
        If Not Report.Ok Then
            ' Whatever was sorted or collected is said before what stopped
            ' the check.
            Dim Head As String = Sorting(Report).Trim
            If Head <> "" Then Head &= " "
            ' Stored here counts what was kept before the check stopped.
            If Report.Stored > 0 Then
                Return Head & Report.Stored.ToString & If(Report.Stored = 1, " message", " messages") & " collected, then the check stopped: " & Report.Trouble
            End If
            Return Head & "Could not check mail: " & Report.Trouble
        End If
        ' Every helper returns "" or text that begins with a space, so they chain without extra
        ' spacing.
        If Report.Found = 0 Then Return Leader(Report) & Sorting(Report) & Unread(Report) & Doubled(Report) & Hosted(Report.Sweep)
        ' Example: Stored 3, Strangers 1 and Scams 1 give "3 new messages collected, 1 from
        ' senders you do not know yet, 1 sent to Spam." The basket counts cover all owed mail,
        ' fetched or not.
        Dim Line As String = Report.Stored.ToString & If(Report.Stored = 1, " new message", " new messages") & " collected"
        If Report.Strangers > 0 Then Line &= ", " & Report.Strangers.ToString & " from senders you do not know yet"
        If Report.Newsletters > 0 Then Line &= ", " & Report.Newsletters.ToString & If(Report.Newsletters = 1, " newsletter", " newsletters")
        If Report.Scams > 0 Then Line &= ", " & Report.Scams.ToString & " sent to Spam"
        If Report.Refused > 0 Then Line &= ". " & Report.Refused.ToString & If(Report.Refused = 1, " could not be collected and is still on the server", " could not be collected and are still on the server")
        Return Line & "." & Sorting(Report) & Unread(Report) & Doubled(Report) & Hosted(Report.Sweep)
    End Function

    ''' <summary>What the judgment moved and what was tidied away, if
    ''' anything.</summary>
    Private Shared Function Sorting(Report As ScanReport) As String
        ' Both reports are settable properties, so either may be Nothing here.
        Dim Moved As String = If(Report.Sorted Is Nothing, "", Report.Sorted.Summary)
        Dim Tidied As String = If(Report.Tidied Is Nothing, "", Report.Tidied.Summary)
        Return If(Moved = "", "", " " & Moved) & If(Tidied = "", "", " " & Tidied)
    End Function

    ''' <summary>Given a judgment: sets its lookup budget, promotes what it
    ''' already knows, refreshes the spam feeds, and looks over the mail
    ''' already here whenever the judgment's revision has changed.</summary>
    Private Sub Judging(Report As ScanReport, Saying As Action(Of String))
        Dim Known As MailAccount = Judgment.Account
        ' An account that does not allow age lookups begins none.
        Judgment.Ages.Budget = If(Known IsNot Nothing AndAlso Not Known.SpamAge, 0, AgeQuestions)
        ' This replaces the report's empty SortReport. Judging runs before anything else adds to
        ' it, and later results are absorbed into this one.
        Report.Sorted = MailSort.Promote(Box, Judgment, "")

        ' The spam feeds are refreshed as every scan begins; a failed
        ' refresh still lets what is here be used.
        If Known IsNot Nothing AndAlso Known.SpamFeeds Then
            Try
                ' A failed refresh is dropped; the check goes on with the feeds as they were.
                Judgment.Feeds.Refresh(False)
            Catch Ex As Exception
            End Try
        End If

        Dim Settings As String = Judgment.Revision
        If Box.Index.Setting(WatchKey) <> Settings Then
            Told(Saying, "Looking through the mail already here for scams and newsletters...")
            ' Nothing asks for the whole desk, whereas Check passes only the owed prints.
            Dim Found As SortReport = MailSort.Rejudge(Box, Judgment, Nothing)
            Report.Sorted.Absorb(Found)
            ' While the pass is still busy the revision is not recorded,
            ' so it runs again next check.
            If Not Found.Busy Then Box.Index.SetSetting(WatchKey, Settings)
        End If
    End Sub

    ''' <summary>For when no new mail came in at all, depending on whether
    ''' some mail on the server could not be read.</summary>
    Private Shared Function Leader(Report As ScanReport) As String
        If Report.Unreadable > 0 Then Return "No new mail that could be read."
        Return "No new mail."
    End Function

    ''' <summary>Some mail the server would not give the headers of: it stays
    ''' there, and the next check has another go.</summary>
    Private Shared Function Unread(Report As ScanReport) As String
        If Report.Unreadable = 0 Then Return ""
        Return " " & Report.Unreadable.ToString & If(Report.Unreadable = 1, " message", " messages") & " the host would not give the headers of " & If(Report.Unreadable = 1, "was", "were") & " left for the next check."
    End Function

    ''' <summary>Further copies of a message the host holds twice, which were
    ''' not collected again.</summary>
    Private Shared Function Doubled(Report As ScanReport) As String
        If Report.Twins = 0 Then Return ""
        Return " " & Report.Twins.ToString & If(Report.Twins = 1, " more copy", " more copies") & " of a message the host holds twice " & If(Report.Twins = 1, "was", "were") & " not collected again."
    End Function

    ''' <summary>A line or two on what was taken off the host this check, if
    ''' anything. Says plainly what could not be: a message left for later,
    ''' one not safely the same here, one that was not on the host, one
    ''' refused, or one that could not be checked.</summary>
    Public Shared Function Hosted(Sweep As SweepReport) As String
        If Sweep Is Nothing Then Return ""

        Dim Notes As New List(Of String)
        If Sweep.Asked > 0 Then
            Notes.Add("The host was asked to delete " & Sweep.Asked.ToString & " collected " & If(Sweep.Asked = 1, "message", "messages") & ".")
        End If
        If Sweep.Confirmed > 0 Then
            Notes.Add(Sweep.Confirmed.ToString & If(Sweep.Confirmed = 1, " earlier request is", " earlier requests are") & " confirmed: gone from the host.")
        End If
        If Sweep.Would > 0 Then
            Notes.Add(Sweep.Would.ToString & If(Sweep.Would = 1, " message", " messages") & " collected would be taken off the host.")
        End If
        ' Counts are looked up by their reason text. A reason the sweep records under any other
        ' text is not told here.
        Dim NotYet As Integer = Sweep.KeptFor("over the limit")
        If NotYet > 0 Then
            Notes.Add(NotYet.ToString & " more will follow at the next check.")
        End If
        ' Three reasons share one sentence.
        Dim ChangedOn As Integer = Sweep.KeptFor("changed") + Sweep.KeptFor("missing") + Sweep.KeptFor("different message")
        If ChangedOn > 0 Then
            Notes.Add(ChangedOn.ToString & If(ChangedOn = 1, " was", " were") & " left on the host: it is not safely the same here.")
        End If
        Dim Elsewhere As Integer = Sweep.KeptFor("not on the host")
        If Elsewhere > 0 Then
            Notes.Add(Elsewhere.ToString & If(Elsewhere = 1, " was", " were") & " not on the host any more.")
        End If
        Dim Refused As Integer = Sweep.KeptFor("refused by the host")
        If Refused > 0 Then
            Notes.Add("The host refused to delete " & Refused.ToString & ".")
        End If
        Dim Unchecked As Integer = Sweep.KeptFor("could not be checked")
        If Unchecked > 0 Then
            Notes.Add(Unchecked.ToString & If(Unchecked = 1, " message", " messages") & " could not be checked against the host just now, and " & If(Unchecked = 1, "was", "were") & " left on it.")
        End If
        If Sweep.Note <> "" Then Notes.Add(Sweep.Note)

        If Notes.Count = 0 Then Return ""
        ' The leading space lets the result follow another sentence directly.
        Return " " & String.Join(" ", Notes)
    End Function

    ''' <summary>Builds the spam filter for an account.</summary>
    Public Shared Function Filtering(Known As MailAccount) As SpamFilter
        ' A full judgment, contacts included, is built only to hand back its filter.
        Return Judging(Known, "").Filter
    End Function

    ''' <summary>Builds what decides whether a given message belongs on the
    ''' desk for an account, with the contacts it keeps if they can be
    ''' loaded. It is built new for each scan.</summary>
    Public Shared Function Judging(Known As MailAccount, Optional Working As String = "") As MailJudgment
        Dim Found As ContactList = Nothing
        Try
            If Known IsNot Nothing Then
                Dim Location As String = MailJudgment.ContactsNear(Known.Root)
                If Location <> "" Then
                    Found = New ContactList(Location)
                    Found.Load()
                End If
            End If
        Catch Ex As Exception ' without contacts the judgment is built all the same
        End Try
        ' Found is Nothing when there is no account, no location, or the lookup throws before the
        ' list is made.
        Return New MailJudgment(Known, Found, Working)
    End Function

    Private Shared Function FirstLine(Said As String) As String
        Dim Result As String = If(Said, "").Trim
        Dim Cut As Integer = Result.IndexOfAny({ChrW(13), ChrW(10)})
        ' Trim has already removed any leading line break, so a cut here always keeps some text.
        If Cut > 0 Then Result = Result.Substring(0, Cut)
        ' Example: a 200-character first line becomes its first 120 characters, trimmed, plus
        ' "...".
        If Result.Length > 120 Then Result = Result.Substring(0, 120).TrimEnd & "..."
        ' A null, blank or whitespace-only reason still gives the message something to say.
        Return If(Result = "", "no reason given", Result)
    End Function

    ''' <summary>
    ''' A listener that throws cannot stop a check; its error is dropped.
    ''' </summary>
    Private Shared Sub Told(Saying As Action(Of String), What As String)
        Try
            If Saying IsNot Nothing Then Saying.Invoke(What)
        Catch Ex As Exception
        End Try
    End Sub

End Class
