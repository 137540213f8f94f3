''' <summary>Keeps a mailbox to size: keeps only the latest newsletters from
''' each sender, and empties the spam basket of messages older than the
''' account's keep time.</summary>
Public NotInheritable Class MailTidy
    Private Sub New()
    End Sub

    ''' <summary>Tidy the mailbox in one pass, as the account is set.</summary>
    ''' <param name="Remove">Deletes the file at the given path; True if it did.</param>
    Public Shared Function Run(Box As Mailbox, Account As MailAccount,
                               Remove As Func(Of String, Boolean)) As TidyReport
        Dim Report As New TidyReport
        If Box Is Nothing OrElse Account Is Nothing OrElse Remove Is Nothing Then Return Report
        If Account.LeaveOnServer Then Return Report
        Try
            Using Lock = Box.Locked(Mailbox.Brief)
                ' If the lock is not granted, nothing is tidied this run.
                If Not Lock.Granted Then Return Report
                If Account.NewsletterReplace Then Report.Replaced = Replacing(Box, Account, Remove)
                Report.Purged = Purging(Box, Account, Account.SpamKeepHours, Remove)
            End Using
        Catch ex As Exception
            ' Quiet and normal.
        End Try
        Return Report
    End Function

    ''' <summary>One spam purge pass on its own: removes everything that has
    ''' been in the spam basket longer than Account.SpamKeepHours.</summary>
    Public Shared Function PurgeSpam(Box As Mailbox, Account As MailAccount,
                                     Remove As Func(Of String, Boolean)) As TidyReport
        Dim Report As New TidyReport
        If Box Is Nothing OrElse Account Is Nothing OrElse Remove Is Nothing Then Return Report
        If Account.LeaveOnServer Then Return Report
        Try
            Using Lock = Box.Locked(Mailbox.Brief)
                If Not Lock.Granted Then Return Report
                Report.Purged = Purging(Box, Account, Account.SpamKeepHours, Remove)
            End Using
        Catch ex As Exception
            ' Quiet and normal.
        End Try
        Return Report
    End Function

    ' Has the host let go of its copy of this row's message?
    Private  Shared Function HostLetGo(Row As MailRow, Account As MailAccount) As Boolean
        If Row.ServerState = HostState.Gone Then Return True
        Return Account IsNot Nothing AndAlso Not Account.LeaveOnServer AndAlso
               Pop3Transport.Googles(Account.Host) AndAlso Row.ServerUid <> ""
    End Function

    ' Is the row's file directly in its basket, not in a subfolder?
    Private  Shared Function Loose(Row As MailRow) As Boolean
        ' Paths are relative to Box.Root: "Spam/a.eml" is loose, "Spam/old/a.eml" is not.
        Return Row.Path.Count(Function(C) C = "\"c OrElse C = "/"c) <= 1
    End Function

    ' The day a message belongs to: the day it was sent, unless that date is
    ' implausible, then the day it was received
    Private Shared Function DayOf(Row As MailRow) As Date
        ' Sent dates before 1990 or more than a day ahead are set aside. Sent is turned to local
        ' time; Received is used as it stands.
        If Row.Sent > New Date(1990, 1, 1) AndAlso Row.Sent < Date.Now.AddDays(1) Then Return Row.Sent.ToLocalTime.Date
        Return Row.Received.Date
    End Function

    ' The key that groups messages by sender: the name if there is one,
    ' otherwise the address without any +tag
    Public Shared Function SourceKey(FromAddress As String, FromName As String) As String
        Dim Mail = If(FromAddress, "").Trim.ToLowerInvariant
        Dim Name = If(FromName, "").Trim.ToLowerInvariant
        ' The bar sits before a name and after an address, so the two kinds of key never match.
        If Name <> "" Then Return "|" & Name
        Dim AtSign = Mail.LastIndexOf("@"c)
        If AtSign > 0 Then
            Dim Plus = Mail.IndexOf("+"c)
            ' The part from + to @ is dropped, so name+tag@domain and name@domain share a key; a
            ' leading + is kept.
            If Plus > 0 AndAlso Plus < AtSign Then Mail = Mail.Substring(0, Plus) & Mail.Substring(AtSign)
        End If
        Return Mail & "|" & Name
    End Function

    ' Remove older newsletters from each sender: keep the latest
    ' Account.NewsletterKeep of them, or if that is not set, those of the
    ' latest day. Returns the number removed.
    Private Shared Function Replacing(Box As Mailbox, Account As MailAccount,
                                      Remove As Func(Of String, Boolean)) As Integer
        Dim Lost = 0
        Dim Bin = Box.Index.Rows(MailBasket.Newsletters, "").
            Where(Function(R) R.Present AndAlso R.Path <> "" AndAlso R.FromAddress <> "" _
                      AndAlso Loose(R) AndAlso IO.File.Exists(IO.Path.Combine(Box.Root, R.Path)) _
                      AndAlso Not MailKind.Transactional(R.Subject)).ToList
        For Each Origin In Bin.GroupBy(Function(R) SourceKey(R.FromAddress, R.FromName))
            ' Latest is the newest day in the group. Without NewsletterKeep, every message of that
            ' day is kept, however many.
            Dim Latest = Origin.Max(Function(R) DayOf(R))
            Dim Keep As New HashSet(Of String)
            If Account IsNot Nothing AndAlso Account.NewsletterKeep > 0 Then
                ' Newest day first, ties broken by Received: with NewsletterKeep 2 and five
                ' messages, the newest two are kept.
                For Each Row In Origin.OrderByDescending(Function(R) DayOf(R)).ThenByDescending(Function(R) R.Received).Take(Account.NewsletterKeep)
                    Keep.Add(Row.Print)
                Next
            End If
            For Each Row In Origin
                If Keep.Count > 0 Then
                    If Keep.Contains(Row.Print) Then Continue For
                ElseIf DayOf(Row) >= Latest Then
                    Continue For
                End If
                ' A message the host still holds is kept; only a file actually deleted is counted.
                If HostLetGo(Row, Account) AndAlso DeletedOne(Box, Row, Remove) Then Lost += 1
            Next
        Next
        Return Lost
    End Function

    ''' <summary>Remove every message that has been in the spam basket longer
    ''' than KeepHours. Returns the number removed.</summary>
    Private Shared Function Purging(Box As Mailbox, Account As MailAccount, KeepHours As Integer,
                                    Remove As Func(Of String, Boolean)) As Integer
        ' A negative keep time turns purging off; zero purges everything already filed.
        If KeepHours < 0 Then Return 0
        Dim Lost = 0
        Dim Cutoff = Date.Now.AddHours(-KeepHours)
        ' ToList fixes the rows before deletions change the index.
        For Each Row In Box.Index.Rows(MailBasket.Spam, "").ToList
            If Not Row.Present OrElse Row.Path = "" Then Continue For
            ' Age counts from the later of Filed and Received: with KeepHours 48, a message
            ' received five days ago but filed one day ago stays one more day.
            If Loose(Row) AndAlso HostLetGo(Row, Account) AndAlso
               If(Row.Filed > Row.Received, Row.Filed, Row.Received) <= Cutoff AndAlso DeletedOne(Box, Row, Remove) _
                Then Lost += 1
        Next
        Return Lost
    End Function

    ' Delete one row's file and drop it from the index. True if it was deleted
    Private Shared Function DeletedOne(Box As Mailbox, Row As MailRow, Remove As Func(Of String, Boolean)) As Boolean
        Try
            Dim File = IO.Path.Combine(Box.Root, Row.Path)
            ' The index row is dropped only after the file is gone; if Remove gives False, both
            ' stay.
            If Not IO.File.Exists(File) OrElse Not Remove.Invoke(File) Then Return False
            Box.Index.Lost(Row.Print)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

End Class
