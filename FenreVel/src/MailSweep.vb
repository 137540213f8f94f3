' Deletes from the mail host messages that have already been collected, but only after checking
' that each one still matches its local copy. Run (the automatic sweep) and Manual (messages the
' user picks by print) both check the host with Unsafe and then pass rows, oldest first, to Core.
' Core asks Unfit about each row, logs the intent, records Asked in the index and marks the UID on
' the port. Settled then checks the local files again and abandons every mark if any has gone.
' Confirm compares rows left Asked with the host's current UID list, marking each Gone or Held,
' and counts strikes; the third strike in a row sets a one-day pause in the mailbox settings,
' which Run honours and Manual clears.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading

Public NotInheritable Class MailSweep
    ''' <summary>
    ''' The number of Confirm passes in a row that find nothing removed before the pause is set; the
    ''' counter is kept in the mailbox settings under StrikesKey, so it lasts between runs.
    ''' </summary>
    Private Const StrikesToStop As Integer = 3
    Private Const StrikesKey As String = "SweepStrikes"
    ''' <summary>
    ''' Stored as the UTC ticks at which the pause ends; Paused compares it with the current ticks,
    ''' and Manual sets it to "0" so that it has already passed.
    ''' </summary>
    Private Const PausedKey As String = "SweepPausedUntil"
    Private Shared ReadOnly PausedFor As TimeSpan = TimeSpan.FromDays(1)


    ''' <summary>
    ''' The most messages Manual will ask to delete in one call; later rows are kept as over the
    ''' limit. Run passes Integer.MaxValue instead.
    ''' </summary>
    Private Const ManualMost As Integer = 5000


    ''' <summary>
    ''' Used for two counters in Core, consecutive refusals by Mark and consecutive unchecked rows;
    ''' either one reaching 3 ends the sweep.
    ''' </summary>
    Private Const RefusalsToStop As Integer = 3


    ' The mark of a message it cannot set before the host, so it is looked at again next time.
    Private Const Unchecking As String = "could not be checked"


    ''' <summary>
    ''' Private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Settles each row the index still lists as Asked: a non-empty UID missing from Live means the
    ''' host removed it (Gone), and anything else goes back to Held. At least one Gone resets the
    ''' strikes; otherwise strikes rise by one. Exceptions are swallowed, and states already written
    ''' stay as they are.
    ''' </summary>
    Friend Shared Sub Confirm(ByVal Box As Mailbox, ByVal Live As HashSet(Of String), ByVal Report As SweepReport)
        Try
            If Box Is Nothing OrElse Report Is Nothing Then Return
            Dim Asked As List(Of MailRow) = Box.Index.Asked()
            ' A null Live returns before any row is touched, so those rows wait for a pass that
            ' has the list; with no Asked rows, no strike is counted.
            If Asked.Count = 0 OrElse Live Is Nothing Then Return
            Dim Confirmed As Integer = 0
            For Each R In Asked
                If R.ServerUid <> "" AndAlso Not Live.Contains(R.ServerUid) Then
                    Box.Index.Hosted(R.Print, HostState.Gone)
                    Confirmed += 1
                Else
                    Box.Index.Hosted(R.Print, HostState.Held)
                End If
            Next
            Report.Confirmed = Confirmed
            If Confirmed > 0 Then
                Box.Index.SetSetting(StrikesKey, "0")
                Return
            End If
            ' Example: a stored "1" gives 2, which is saved; a stored "2" gives 3, which reaches
            ' StrikesToStop, so the pause runs until a day from now and the counter starts again
            ' from zero.
            Dim Strikes As Integer = Counted(Box.Index.Setting(StrikesKey)) + 1
            If Strikes >= StrikesToStop Then
                Box.Index.SetSetting(PausedKey, (DateTime.UtcNow + PausedFor).Ticks.ToString())
                Box.Index.SetSetting(StrikesKey, "0")
                Report.Note = Stopped()
            Else
                Box.Index.SetSetting(StrikesKey, Strikes.ToString())
            End If
        Catch ex As Exception
        End Try
    End Sub


    ' The account switched off for a spell because the host would not speak.
    Private Shared Function Stopped() As String
        Return "Deleting from the host has been switched off for a day: the host did not remove what it was asked to the last three times. Nothing is lost. Choose Delete from Host to ask by hand."
    End Function


    ''' <summary>
    ''' True only while the stored end time is still ahead; a missing or unparsable setting, "0", or
    ''' any exception reads as not paused.
    ''' </summary>
    Private Shared Function Paused(ByVal Box As Mailbox) As Boolean
        Try
            Dim Till As Long
            If Not Long.TryParse(Box.Index.Setting(PausedKey), Till) Then Return False
            Return Till > DateTime.UtcNow.Ticks
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Anything that is not an integer counts as zero, so a missing setting starts the strikes from
    ''' nothing.
    ''' </summary>
    Private Shared Function Counted(ByVal Said As String) As Integer
        If Not Integer.TryParse(Said, Nothing) Then Return 0
        Return Int32.Parse(Said)
    End Function


    ''' <summary>
    ''' The candidates are rows still present locally whose UID is live on the host and that either
    ''' appear in Earlier or have a print in Just; Core takes them with no count limit. Nothing
    ''' happens when the mode is Off, the account leaves mail on the server, the host check fails or
    ''' the pause is active. Unsafe runs before the filter, which also ensures that Live is not null
    ''' there.
    ''' </summary>
    Friend Shared Sub Run(ByVal Box As Mailbox, ByVal Port As IMailPort, ByVal Mode As SweepMode, _
                          ByVal Earlier As ICollection(Of String), ByVal Live As HashSet(Of String), _
                          ByVal Report As SweepReport, ByVal Saying As Action(Of String), _
                          ByVal Stopping As CancellationToken, Optional ByVal Just As ICollection(Of String) = Nothing)
        Try
            If Mode = SweepMode.Off Then Return
            If Box Is Nothing OrElse Report Is Nothing Then Return
            If Box.Account.LeaveOnServer Then Return
            Dim Unsafe As String = FenreVel.MailSweep.Unsafe(Port, Live)
            If Unsafe <> "" Then
                Report.Note = Unsafe
                Return
            End If
            If Paused(Box) Then
                Report.Note = Stopped()
                Return
            End If
            ' Ordinal comparison, so prints must match exactly; a null Just leaves only the
            ' Earlier test.
            Dim Held As New HashSet(Of String)(If(Just, Enumerable.Empty(Of String)()), StringComparer.Ordinal)
            Dim Rows = Box.Index.Everything().Where(Function(R) R.Present AndAlso _
                R.ServerUid <> "" AndAlso Live.Contains(R.ServerUid) AndAlso _
                (Earlier.Contains(R.ServerUid) OrElse Held.Contains(R.Print))).OrderBy(Function(R) R.Received).ToList()
            Core(Box, Port, Rows, Mode, Integer.MaxValue, Live, Report, Saying, Stopping)
        Catch ex As Exception
            Report.Note = "Could not take collected mail off the host: " & ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Runs under the mailbox lock and inside one port session, so the UID list, the checks and the
    ''' marks all belong to one connection. Earlier Asked rows are confirmed first, then Core runs
    ''' live, capped at ManualMost, with no cancellation. Rows are not filtered by presence or UID
    ''' here; Unfit rejects those that do not qualify. If anything was asked, the strikes and the
    ''' pause are cleared.
    ''' </summary>
    Public Shared Function Manual(ByVal Box As Mailbox, ByVal Port As IMailPort, _
                                  ByVal Prints As IEnumerable(Of String), _
                                  Optional ByVal Saying As Action(Of String) = Nothing) As SweepReport
        Dim Report As New SweepReport()
        Try
            Dim Want As New HashSet(Of String)(If(Prints, Enumerable.Empty(Of String)()), StringComparer.Ordinal)
            ' Empty prints are dropped; if none remain, an empty report comes back without taking
            ' the lock or reaching the host.
            Want.Remove("")
            If Want.Count = 0 Then Return Report
            If Box Is Nothing OrElse Port Is Nothing Then
                Report.Note = "There is no way to reach this mailbox's host."
                Return Report
            End If
            Using Lock = Box.Locked()
                If Not Lock.Granted Then
                    Report.Note = "Mail is being collected for this mailbox just now. Try again in a moment."
                    Return Report
                End If
                Using Port.Session()
                    Dim Live As HashSet(Of String) = Port.Uids()
                    Dim Unsafe As String = FenreVel.MailSweep.Unsafe(Port, Live)
                    If Unsafe <> "" Then
                        Report.Note = Unsafe
                        Return Report
                    End If
                    Confirm(Box, Live, Report)
                    Dim Rows As List(Of MailRow) = Box.Index.Everything() _
                        .Where(Function(R) Want.Contains(R.Print)).OrderBy(Function(R) R.Received).ToList()
                    Core(Box, Port, Rows, SweepMode.Live, ManualMost, Live, Report, Saying, Nothing)
                    If Report.Asked > 0 Then
                        Box.Index.SetSetting(StrikesKey, "0")
                        Box.Index.SetSetting(PausedKey, "0")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Report.Note = "Could not take the messages off the host: " & ex.Message
        End Try
        Return Report
    End Function


    ''' <summary>
    ''' Returns why nothing may be deleted, or "" when deleting may go ahead: the port must support
    ''' deletion and list UIDs, HostCount must not be negative (no connection), and the count must
    ''' equal the number of UIDs. Example: 40 held but 39 listed returns the mismatch note.
    ''' </summary>
    Private Shared Function Unsafe(ByVal Port As IMailPort, ByVal Live As HashSet(Of String)) As String
        If Port Is Nothing OrElse Not Port.CanDelete Then Return "This kind of mailbox cannot have mail deleted from its host."
        If Live Is Nothing Then Return "The host gives its messages no lasting names (no UIDL), so nothing can safely be deleted from it."
        Dim N As Integer = Port.HostCount()
        If N < 0 Then Return "There was no connection to delete over."
        If N <> Live.Count Then Return "The host says it holds " & N.ToString() & " messages but lists " & Live.Count.ToString() & ", so nothing was deleted from it."
        Return ""
    End Function


    ''' <summary>
    ''' In Preview it only counts Would. Otherwise the Asked state is written before Mark is called
    ''' and is rolled back to Held if Mark fails. Marked rows go to Settled at the end, even after
    ''' an early exit or a cancellation.
    ''' </summary>
    Private Shared Sub Core(ByVal Box As Mailbox, ByVal Port As IMailPort, ByVal Rows As List(Of MailRow), _
                            ByVal Mode As SweepMode, ByVal Most As Integer, ByVal Live As HashSet(Of String), _
                            ByVal Report As SweepReport, ByVal Saying As Action(Of String), _
                            ByVal Stopping As CancellationToken?)
        Dim Asked As Integer = 0
        Dim Marked As New List(Of MailRow)()
        Dim Refused As Integer = 0
        Dim Unchecked As Integer = 0
        For Each R In Rows
            If Stopping.HasValue AndAlso Stopping.Value.IsCancellationRequested Then Exit For
            ' Once Most rows have been asked, each remaining row is still walked and kept as over
            ' the limit, so every row appears in the report.
            If Asked >= Most Then
                Report.Keep("over the limit")
                Continue For
            End If

            Dim Where As String = ""
            Dim Why As String = FenreVel.MailSweep.Unfit(Box, Port, R, Live, Where)
            ' An unanswered check is kept for the next run. A negative HostCount shows that the
            ' connection dropped, and three unanswered rows in a row end the sweep; any other
            ' result starts this count again.
            If Why = Unchecking Then
                Report.Keep(Why)
                Unchecked += 1
                If Port.HostCount() < 0 Then
                    Report.Note = "The connection to the host was lost part way, so nothing more was asked of it."
                    Exit For
                End If
                If Unchecked >= RefusalsToStop Then
                    Report.Note = "The host would not answer about several messages in a row, so no more were asked of it."
                    Exit For
                End If
                Continue For
            End If
            Unchecked = 0
            If Why <> "" Then
                Report.Keep(Why)
                Continue For
            End If

            Asked += 1
            ' Preview counts towards Most but asks nothing of the host.
            If Mode = SweepMode.Preview Then
                Report.Would += 1
                Continue For
            End If

            Intended(Box, R, Where)
            Box.Index.Hosted(R.Print, HostState.Asked)
            ' A refused mark undoes both the Asked state and the count. Example: refuse, refuse,
            ' accept, refuse leaves Refused at 1, because a success resets it.
            If Not Port.Mark(R.ServerUid) Then
                Box.Index.Hosted(R.Print, HostState.Held)
                Asked -= 1
                If Port.HostCount() < 0 Then
                    Report.Note = "The connection to the host was lost part way, so nothing more was asked of it."
                    Exit For
                End If
                Report.Keep("refused by the host")
                Refused += 1
                If Refused >= RefusalsToStop Then
                    Report.Note = "The host refused to delete several messages in a row, so no more were asked of it."
                    Exit For
                End If
                Continue For
            End If
            Refused = 0
            Marked.Add(R)
            Report.Asked += 1
            Try
                ' Failures in the progress callback are swallowed so they cannot interrupt the
                ' sweep.
                If Saying IsNot Nothing Then Saying("Taking " & Report.Asked.ToString() & " collected messages off the host...")
            Catch
            End Try
        Next


        Settled(Box, Port, Marked, Report)
    End Sub


    ''' <summary>
    ''' After all marks, checks that every marked message still has a local file. If any Whereabouts
    ''' is now empty, or the check throws, it abandons the session's marks, returns every marked row
    ''' to Held and sets Report.Asked to zero, so the batch is treated as a whole.
    ''' </summary>
    Private Shared Sub Settled(ByVal Box As Mailbox, ByVal Port As IMailPort, _
                               ByVal Marked As List(Of MailRow), ByVal Report As SweepReport)
        Try
            If Marked.Count = 0 Then Return
            Dim Changed As Boolean = False
            For Each R In Marked
                If Box.Whereabouts(R.Print) = "" Then
                    Changed = True
                    Exit For
                End If
            Next
            If Not Changed Then Return

            Port.Abandon()
            For Each R In Marked : Box.Index.Hosted(R.Print, HostState.Held) : Next
            Report.Asked = 0
            Report.Note = "A message changed on this computer while the host was being asked, so nothing was deleted from the host this time."
        Catch ex As Exception
            Try
                Port.Abandon()
                For Each R In Marked : Box.Index.Hosted(R.Print, HostState.Held) : Next
                Report.Asked = 0
                Report.Note = "Could not check the messages again before the host was asked, so nothing was deleted from it."
            Catch
            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Returns "" when the row may be deleted, Unchecking when the host could not answer, or
    ''' another reason for keeping it; Where receives the local path used in the log. Local checks
    ''' come first: a stored Message-Id, an existing file, a hash equal to the stored Sha, and a
    ''' file that agrees with the Message-Id.
    ''' </summary>
    Private Shared Function Unfit(ByVal Box As Mailbox, ByVal Port As IMailPort, ByVal Row As MailRow, _
                                  ByVal Live As HashSet(Of String), ByRef Where As String) As String
        If Row.ServerUid = "" Then Return "not on the host"

        Dim Known = Box.Index.Kept(Row.Print)
        ' Mail stored before the keeping of Message-Ids has no mark to look for.
        If Known Is Nothing OrElse Known.MessageId = "" Then Return "no Message-Id"
        Where = Box.Whereabouts(Row.Print)
        If Where = "" Then Return "missing"
        If Known.Sha = "" OrElse Not String.Equals(MailStore.Hashed(Where), Known.Sha, StringComparison.OrdinalIgnoreCase) Then Return "changed"
        If Not MailStore.Agrees(Where, Known.MessageId) Then Return "changed"

        ' A Learned row is first checked by hashing the host's copy; a match moves it to Held.
        ' Digest returns Nothing when Collect fails and "" on an exception.
        If Row.ServerState = HostState.Learned Then
            Dim HostSha As String = Digest(Port, Row.ServerUid)
            If HostSha Is Nothing Then Return "not on the host"
            If HostSha = "" Then Return Unchecking
            If Not String.Equals(HostSha, Known.Sha, StringComparison.OrdinalIgnoreCase) Then Return "different message"
            Box.Index.Hosted(Row.Print, HostState.Held)
        End If

        Dim Summary = Port.Identify(Row.ServerUid)
        If Summary Is Nothing Then
            ' A null summary counts as unchecked while the UID is still listed, and otherwise as
            ' not on the host.
            Return If(Live IsNot Nothing AndAlso Live.Contains(Row.ServerUid), Unchecking, "not on the host")
        End If
        If Not String.Equals(Summary.MessageId, Known.MessageId, StringComparison.OrdinalIgnoreCase) Then
            If Summary.MessageId <> "" Then Box.Index.Unnamed(Row.Print)
            Return "different message"
        End If
        Dim HostFrom As String = Summary.FromAddress
        Dim KnownFrom As String = Row.FromAddress
        If KnownFrom <> "" AndAlso HostFrom <> "" AndAlso Not String.Equals(KnownFrom, HostFrom, StringComparison.OrdinalIgnoreCase) Then Return "different message"
        ' Dates are compared only when both are known, and they may differ by up to 2 seconds.
        If Row.Sent <> DateTime.MinValue AndAlso Summary.Date <> DateTime.MinValue Then
            If Math.Abs((Row.Sent - Summary.Date).TotalSeconds) > 2 Then Return "different message"
        End If
        If Summary.Bytes <= 0 Then Return Unchecking
        ' The leeway is 3% of the host size, at least 256 bytes. Example: 10,000 bytes gives 300,
        ' so a local file of 9,700 to 10,300 bytes passes; 4,000 bytes gives 120, which is raised
        ' to 256.
        Dim Leeway As Long = Math.Max(256, CType(Summary.Bytes * 0.03, Long))
        Return If(Math.Abs(New FileInfo(Where).Length - Summary.Bytes) <= Leeway, "", "different message")
    End Function


    ''' <summary>
    ''' Streams the host's copy through SHA-256 into Stream.Null, so the message is hashed without
    ''' being stored, and returns lowercase hexadecimal.
    ''' </summary>
    Private Shared Function Digest(ByVal Port As IMailPort, ByVal Uid As String) As String
        Try
            Using Hasher As SHA256 = SHA256.Create()
                Using Sink As New CryptoStream(Stream.Null, Hasher, CryptoStreamMode.Write, leaveOpen:=True)
                    If Port.Collect(Uid, Sink) < 0 Then Return Nothing
                    ' Finishes the hash before Hash is read; a negative Collect result has already
                    ' returned Nothing.
                    Sink.FlushFinalBlock()
                End Using
                Return ToHexString(Hasher.Hash).ToLowerInvariant()
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ' The log of each decision to take a message off the host, set before that
    ' message is asked.
    Private Shared Sub Intended(ByVal Box As Mailbox, ByVal Row As MailRow, ByVal Where As String)
        Try
            ' One tab-separated line per message: UTC time in round-trip format, DELE, UID, print
            ' and local path. A failed write is ignored and does not stop the mark.
            File.AppendAllText(Box.Account.LogPath, DateTime.UtcNow.ToString("o") & vbTab & "DELE" _
                & vbTab & Row.ServerUid & vbTab & Row.Print & vbTab & Where & vbCrLf, Text.Encoding.UTF8)
        Catch ex As Exception
        End Try
    End Sub


End Class
