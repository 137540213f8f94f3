Imports MimeKit
Imports System.IO

''' <summary>
''' What a sorting pass achieved, so the screen can say what happened.
''' </summary>
Public Class SortReport
    Public Property Moved As Integer = 0
    Public Property Spammed As Integer = 0
    Public Property Filed As Integer = 0
    Public Property Doubtful As Integer = 0
    Public Property Stuck As Integer = 0
    ''' <summary>True when the mailbox was busy and nothing could be moved.</summary>
    Public Property Busy As Boolean = False

    ''' <summary>
    ''' Word for word what the screen shows the owner, built here so every screen reads
    ''' the same sentence for the same result.
    ''' </summary>
    Public ReadOnly Property Summary As String
        Get
            ' Only the nonzero counts make a sentence, in this fixed order. Moved = 1 reads "1
            ' message from people you know moved to the Inbox."; Moved = 2 reads "2 messages ...".
            Dim bits As New List(Of String)
            If Moved > 0 Then bits.Add($"{Moved} message{If(Moved = 1, "", "s")} from people you know moved to the Inbox.")
            If Spammed > 0 Then bits.Add($"{Spammed} scam or spam message{If(Spammed = 1, "", "s")} moved to Spam.")
            If Filed > 0 Then bits.Add($"{Filed} newsletter{If(Filed = 1, "", "s")} filed in Newsletters.")
            If Doubtful > 0 Then bits.Add($"{Doubtful} {If(Doubtful = 1, "was", "were")} left in Unknown Senders: the host says {If(Doubtful = 1, "it was not really from the person it names.", "they were not really from the people they name.")}")
            If Stuck > 0 Then bits.Add($"{Stuck} message{If(Stuck = 1, "", "s")} could not be moved just now.")
            ' With every count at zero the summary is an empty string, even when Busy is set,
            ' since Busy is not put into words here.
            Return String.Join(" ", bits)
        End Get
    End Property

    ''' <summary>Fold another mailbox's report into this one's, so several mailboxes
    ''' can be reported as one.</summary>
    Public Sub Absorb(Other As SortReport)
        ' A missing report adds nothing.
        If Other Is Nothing Then Exit Sub
        Moved += Other.Moved : Spammed += Other.Spammed : Filed += Other.Filed
        Doubtful += Other.Doubtful : Stuck += Other.Stuck
        ' Busy only ever turns on: one busy mailbox marks the whole combined report busy.
        If Other.Busy Then Busy = True
    End Sub
End Class

''' <summary>
''' Tidy a mailbox. Mail that arrives from now on is filed as it comes; this
''' goes through the mail already there: the messages in Unknown Senders, the Newsletters
''' and the Inbox, and gives each its place again.
''' </summary>
Public NotInheritable Class MailSort

    ''' <summary>A message bigger than this is not scanned while tidying a large backlog,
    ''' so a huge file cannot be pulled whole into memory at once.</summary>
    Private Const TooBigToRead As Long = 3 * 1024 * 1024

    ''' <summary>
    ''' No instances; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Walk Unknown Senders and move a mail to the Inbox where its sender is the owner or
    ''' is vouched for, and the host's verdict on the mail itself still vouches for it.
    ''' A vouched sender whose mail the verdict does not bear out is counted as doubtful
    ''' and left where it is. When Only is given, just that sender's mail is looked at.
    ''' </summary>
    Public Shared Function Promote(Box As Mailbox, Judged As MailJudgment, Optional Only As String = "") As SortReport
        Dim report As New SortReport()
        ' A missing mailbox or judgment gives an all-zero report with Busy false, which reads the
        ' same as a pass that found nothing to move.
        If Box Is Nothing OrElse Judged Is Nothing Then Return report
        ' Learn runs before the lock is asked for, so it still happens when the mailbox turns out
        ' busy.
        Judged.Learn(Box)
        ' Any exception ends the pass quietly; the report then holds only what was counted before
        ' it.
        Try
            Using hold = Box.Locked(Mailbox.Brief)
                If Not hold.Granted Then
                    report.Busy = True : Return report
                End If
                Dim host = If(Judged.Account Is Nothing, "", Judged.Account.Host)
                For Each row In Box.Index.Rows(MailBasket.Unknown, "")
                    If row.FromAddress = "" Then Continue For
                    ' An empty Only means every sender; the comparison ignores case.
                    If Only <> "" AndAlso Not String.Equals(row.FromAddress, Only, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Rows with this flag bit set are skipped here and in Rejudge alike.
                    If (row.Flags And MailMark.Cleared) <> 0 Then Continue For
                    ' A mail to the owner from the owner themselves is never doubtful.
                    Dim mine = Judged.Account IsNot Nothing AndAlso Judged.Account.Mine(row.FromAddress)
                    ' First a cheap check with no verdict, before any file is read; a sender who
                    ' fails even this is skipped without being counted.
                    If Not mine AndAlso Judged.Vouched(row.FromAddress, "") = "" Then Continue For
                    If Not row.Present OrElse row.Path = "" Then Continue For
                    ' The sender must still be vouched for under the host's verdict on
                    ' this very mail.
                    Dim full As String = Path.Combine(Box.Root, row.Path)
                    ' The same sender is checked again, now with the host's verdict read from this
                    ' mail's file.
                    If Judged.Vouched(row.FromAddress, MailStore.VerdictOf(full, host)) = "" Then
                        ' Except that the owner sent it: that is not counted as doubtful.
                        If Not mine Then report.Doubtful += 1
                        Continue For
                    End If
                    ' A move that fails counts as stuck, and the walk goes on with the next row.
                    If Box.Move(row.Print, MailBasket.Inbox) Then
                        report.Moved += 1
                    Else
                        report.Stuck += 1
                    End If
                Next
            End Using
        Catch
        End Try
        Return report
    End Function

    ''' <summary>
    ''' Give every message already in Unknown Senders, the Newsletters and the Inbox its
    ''' place again, with the account's own choices on reading bulk and feeds
    ''' applied. Where Prints is given, only those messages are looked at.
    ''' </summary>
    Public Shared Function Rejudge(Box As Mailbox, Judged As MailJudgment, Optional Prints As ICollection(Of String) = Nothing) As SortReport
        Dim report As New SortReport()
        If Box Is Nothing OrElse Judged Is Nothing Then Return report
        Judged.Learn(Box)
        Try
            Using hold = Box.Locked(Mailbox.Brief)
                If Not hold.Granted Then
                    report.Busy = True : Return report
                End If
                ' The account's choices on counting bulk and on consulting the scam feeds.
                Dim acct = Judged.Account
                Dim host = If(acct Is Nothing, "", acct.Host)
                ' With no account, bulk is counted and the scam feeds are consulted.
                Dim countBitcoin = (acct Is Nothing OrElse acct.SpamBitcoin)
                Dim blocks As ScamFeeds = If(acct Is Nothing OrElse acct.SpamFeeds, Judged.Feeds, Nothing)
                ' Each basket's rows are read only when its turn comes, so a mail moved into
                ' Newsletters or the Inbox earlier in this pass is judged again there, may move a
                ' second time and be counted in two totals.
                For Each basket In {MailBasket.Unknown, MailBasket.Newsletters, MailBasket.Inbox}
                    ' The rows are copied first, so moves made during the walk do not change the
                    ' list being walked.
                    For Each row In Box.Index.Rows(basket, "").ToList()
                        ' Nothing means every message; an empty collection means none.
                        If Prints IsNot Nothing AndAlso Not Prints.Contains(row.Print) Then Continue For
                        If Not row.Present OrElse row.Path = "" OrElse (row.Flags And MailMark.Cleared) <> 0 Then Continue For
                        Dim full = Path.Combine(Box.Root, row.Path)
                        Dim heads = MailStore.HeadsOf(full, host)
                        ' A mail whose headers cannot be read is skipped and not counted as stuck.
                        If heads Is Nothing Then Continue For
                        ' A row with no sender gets the one found in the headers, even when the
                        ' mail then stays where it is.
                        If row.FromAddress = "" AndAlso heads.FromAddress <> "" Then Box.Index.Addressed(row.Print, heads.FromName, heads.FromAddress)
                        ' Decide may add to Doubtful in the report itself.
                        Dim target As MailBasket = Decide(Judged, heads, basket, full, countBitcoin, blocks, report)
                        If target = basket Then Continue For        ' Nothing has changed its mind here.
                        If Box.Move(row.Print, target) Then
                            Select Case target
                                Case MailBasket.Inbox : report.Moved += 1
                                Case MailBasket.Spam : report.Spammed += 1
                                Case MailBasket.Newsletters : report.Filed += 1
                            End Select
                        Else
                            report.Stuck += 1
                        End If
                    Next
                Next
            End Using
        Catch
        End Try
        Return report
    End Function

    ''' <summary>
    ''' Which basket a message should be standing in now. A decisive spam verdict or a
    ''' scam found in the content sends it to Spam. A mail the filter puts in the Inbox,
    ''' or one already there, goes to or stays in the Inbox. Otherwise a mail that scores
    ''' as spam goes to Spam, a newsletter in Unknown Senders is filed in Newsletters, and
    ''' anything else stays where it is.
    ''' </summary>
    Private Shared Function Decide(Judged As MailJudgment, Heads As MailSummary, Current As MailBasket, Full As String, CountBitcoin As Boolean, Feeds As ScamFeeds, Report As SortReport) As MailBasket
        ' Classify runs first: the checks below read the Basket, Decisive and SpamScore it leaves
        ' on Heads.
        Judged.Filter.Classify(Heads)
        If Heads.Basket = MailBasket.Spam AndAlso Heads.Decisive Then Return MailBasket.Spam
        ' This empty verdict stands when the file is over 3,145,728 bytes or the scan throws, so
        ' the headers alone then decide.
        Dim content As New ContentVerdict()
        Try
            ' Only a mail of a manageable size is scanned; the script and language checks
            ' apply to Unknown Senders alone, where the account has them switched on.
            If New FileInfo(Full).Length <= TooBigToRead Then content = MailContent.Scan(Full, CountBitcoin, Feeds, Judged.Brands, If(Current = MailBasket.Unknown AndAlso (Judged.Account Is Nothing OrElse Judged.Account.SpamScripts), Judged.Scripts, Nothing), Judged.Marks, If(Current = MailBasket.Unknown AndAlso (Judged.Account Is Nothing OrElse Judged.Account.SpamScripts), Judged.Languages, Nothing))
        Catch
        End Try
        ' A scam in the content outranks both the filter's Inbox choice and a mail already
        ' standing in the Inbox.
        If content.Scam Then Return MailBasket.Spam
        ' This comes before the doubtful count, so a mail the filter sends to the Inbox is never
        ' counted as doubtful.
        If Heads.Basket = MailBasket.Inbox Then Return MailBasket.Inbox
        ' A mail already in the Inbox stays there.
        If Current = MailBasket.Inbox Then Return MailBasket.Inbox
        ' The mail scores as spam.
        If Heads.Basket = MailBasket.Spam OrElse Heads.SpamScore + content.Points >= Judged.Filter.SpamAt Then Return MailBasket.Spam
        ' A newsletter in Unknown Senders is filed, not spammed.
        If Current = MailBasket.Unknown AndAlso MailKind.Newsletter(Heads) Then Return MailBasket.Newsletters
        ' A known sender whose mail the host calls forged, left in Unknown Senders, is counted as doubtful.
        If Current = MailBasket.Unknown AndAlso Judged.KnowsSender(Heads.FromAddress) AndAlso MailAuth.Forged(Heads.Verdict) Then Report.Doubtful += 1
        ' Newsletters that do not score as spam and non-newsletters in Unknown Senders stay put.
        Return Current
    End Function
End Class
