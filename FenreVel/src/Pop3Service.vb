Imports System.IO
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Pop3
Imports MailKit.Security

''' <summary>One POP3 account. It can connect, collect summaries of the
''' messages on the server, fetch the body or the raw bytes of one message,
''' and delete messages. This is a thin layer over MailKit.</summary>
''' <remarks>POP3 has no search and no change feed. <see cref="FetchSummaries"/>
''' compares the server's UIDs against the known ones, so only new messages
''' are read.</remarks>
Public Class Pop3Service

    Shared Sub New()
        MailCharsets.Ready()
    End Sub

    Public Property Host As String = ""
    Public Property Port As Integer = 995
    Public Property UseSsl As Boolean = True
    Public Property Username As String = ""
    Public Property Password As String = ""
    Public ReadOnly Property IsConfigured As Boolean
        Get
            Return Host.Length > 0 AndAlso Username.Length > 0
        End Get
    End Property

    ''' <summary>If set, every connection's protocol conversation is
    ''' written to this stream, with secrets redacted.</summary>
    Public Property Transcript As Stream = Nothing

    Private Function Connected() As Pop3Client
        Dim Client As Pop3Client
        If Transcript IsNot Nothing Then
            ' leaveOpen keeps the transcript stream open when a client is disposed, so one
            ' stream serves every connection in turn.
            Client = New Pop3Client(New ProtocolLogger(Transcript, leaveOpen:=True) With {
                                        .RedactSecrets = True})
        Else
            Client = New Pop3Client()
        End If
        ' Without UseSsl, STARTTLS is used only when the host offers it; otherwise the session
        ' stays in plain text.
        Dim Security = If(UseSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.StartTlsWhenAvailable)
        Try
            Client.Connect(Host, Port, Security)
            Client.Authenticate(Username, Password)
        Catch
            Client.Dispose()
            Throw
        End Try
        Return Client
    End Function

    ' One held connection for the span of a cycle. Disposing the session
    ' releases it
    Private Held As Pop3Client = Nothing
    Private HeldUids As IList(Of String) = Nothing

    ''' <summary>Open a session that holds one connection and its UID listing
    ''' for the span of a cycle, so summaries and bodies can be fetched
    ''' without reconnecting.</summary>
    ''' <remarks>If the connection dropped between uses, it is reopened
    ''' and the UID listing is read again. Dispose the result to close it.</remarks>
    Public Function Session() As IDisposable
        ' Any earlier held connection is quit first, so a second session never leaves the
        ' first one open.
        Release()
        Held = Connected()
        ' POP3 message numbers stay fixed for the life of a connection, even after deletion
        ' marks, so places found in this listing stay valid until it closes.
        Try
            HeldUids = ListedUids(Held)
        Catch
            Release()
            Throw
        End Try
        Return New Hold(Me)
    End Function

    ' UIDL is optional; without it the messages have no names
    Private Shared Function ListedUids(Client As Pop3Client) As IList(Of String)
        If Not Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then Return Nothing
        Return Client.GetMessageUids()
    End Function

    ' Take the held connection back, closing it politely. Safe to
    ' call often
    Private Sub Release()
        Dim Client = Held
        ' The fields are cleared before closing, so even if closing fails nothing is held and
        ' the next use connects afresh.
        Held = Nothing : HeldUids = Nothing
        If Client Is Nothing Then Return
        Try
            ' QUIT is what makes the host carry out deletion marks, so disposing a session
            ' commits every Mark made on it.
            If Client.IsConnected Then Client.Disconnect(quit:=True)
        Catch ex As Exception
        End Try
        Try
            Client.Dispose
        Catch ex As Exception
        End Try
    End Sub

    ' Bring the held connection back if it dropped
    Private Sub Reopen()
        ' A dropped connection ended without QUIT, so its marks were not carried out. The
        ' listing is read again because old places may no longer match.
        If Held Is Nothing OrElse Not Held.IsConnected Then
            Release()
            Held = Connected()
            HeldUids = ListedUids(Held)
        End If
    End Sub

    ' Does the host support UIDL?
    Public Function HasUids() As Boolean
        Using Client = Connected()
            Dim With_ = Client.Capabilities.HasFlag(Pop3Capabilities.UIDL)
            Client.Disconnect(quit:=True)
            Return With_
        End Using
    End Function

    ' The UIDs the server holds now, or Nothing if the host does not support
    ' them, from the held connection if there is one, otherwise from a new one
    Public Function CurrentUids() As HashSet(Of String)
        If Held IsNot Nothing Then
            Reopen()
            ' This is the listing taken when the held connection was opened, not a fresh one.
            Return AsSet(HeldUids)
        End If
        Using Client = Connected()
            Dim Current = AsSet(ListedUids(Client))
            Client.Disconnect(quit:=True)
            Return Current
        End Using
    End Function

    Private Shared Function AsSet(Uids As IList(Of String)) As HashSet(Of String)
        If Uids Is Nothing Then Return Nothing
        ' Empty UIDs are dropped and duplicates collapse; the comparison is ordinal, so UIDs
        ' differing only in case stay apart.
        Return New HashSet(Of String)(Uids.Where(Function(U) U <> ""), StringComparer.Ordinal)
    End Function

    ' How many messages refused to give their headers in the last fetch. They
    ' stay on the server and are read again on the next round
    Public ReadOnly Property Unreadable As Integer = 0

    Private Const GivingUp As Integer = 5

    ''' <summary>Fetch the headers of every message not already known,
    ''' and turn them into summaries.</summary>
    ''' <remarks>Messages are read in server order. If the host refuses the
    ''' headers of GivingUp messages in a row, a message known to answer is
    ''' tried; if that fails too, the fetch gives up.</remarks>
    Public Function FetchSummaries(Optional Known As ICollection(Of String) = Nothing) As List(Of MailSummary)
        Dim Total As New List(Of MailSummary)
        Dim Failures = 0
        Dim Read = -1 ' Last place known to give its headers
        _Unreadable = 0
        If Held IsNot Nothing Then Reopen()
        ' Only a connection opened here is quit and disposed here; a held one stays open for
        ' the session.
        Dim Private_ = Held Is Nothing
        Dim Client = If(Private_, Connected(), Held)
        Try
            Dim Uids As IList(Of String) = Nothing
            If Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then
                Uids = Client.GetMessageUids()
            End If
            For I = 0 To Client.Count - 1
                ' Without UIDL, or past the end of a short listing, the UID is empty; such a
                ' message cannot match a known one, so it is always summarised.
                Dim Uid = If(Uids IsNot Nothing AndAlso I < Uids.Count, Uids(I), "")
                If Uid = "" OrElse Known Is Nothing OrElse Not Known.Contains(Uid) Then
                    Try
                        Total.Add(Summarized(Client, I, Uid, Host))
                        ' A success ends the run of failures and marks this place as one that
                        ' answers.
                        Failures = 0
                        Read = I
                    Catch Ex As Exception
                        ' A lost connection is not counted as unreadable: every later read
                        ' would fail too, so it is thrown at once.
                        If Not Client.IsConnected Then Throw
                        _Unreadable += 1
                        Failures += 1
                        If Failures >= GivingUp Then
                            ' The probe prefers the last place that answered this round, then
                            ' the first already known UID, then the last message if not yet
                            ' reached.
                            Dim At = If(Read >= 0, Read, ReadableAt(Uids, Known))
                            If At < 0 AndAlso Client.Count - 1 > I Then At = Client.Count - 1
                            ' If the probe answers, the failed messages stay counted in
                            ' Unreadable and reading goes on.
                            If At >= 0 AndAlso Answers(Client, At) Then
                                Failures = 0 : Read = At
                            Else
                                ' Throwing discards the summaries gathered so far in this
                                ' call.
                                Throw New InvalidOperationException(
                                    "The host would not give the headers of " &
                                    GivingUp.ToString & " messages in a row (" & Trimmed(Ex.Message) &
                                    "). Nothing is lost; check again in a little while.", Ex)
                            End If
                        End If
                    End Try
                End If
            Next
            If Private_ Then Client.Disconnect(quit:=True)
        Finally
            If Private_ Then Client.Dispose()
        End Try
        Return Total
    End Function

    ' The first place whose UID is already known, or -1
    Private Shared Function ReadableAt(Uids As IList(Of String), Known As ICollection(Of String)) As Integer
        If Uids Is Nothing OrElse Known Is Nothing Then Return -1
        For I = 0 To Uids.Count - 1
            If Uids(I) <> "" AndAlso Known.Contains(Uids(I)) Then Return I
        Next
        Return -1
    End Function

    ' Does the host still give the headers of the message at this place?
    Private Shared Function Answers(Client As Pop3Client, Place As Integer) As Boolean
        Try
            Client.GetMessageHeaders(Place)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Trimmed(Said As String) As String
        ' The trailing period is dropped because the text sits in parentheses: "Timed out."
        ' reads "(Timed out)."
        Return If(Said, "").Trim.TrimEnd("."c)
    End Function

    ' Build a summary from the headers of the message at place I
    Private Shared Function Summarized(Client As Pop3Client, I As Integer,
                                       Uid As String, TrustedHost As String) As MailSummary
        Dim Said = Client.GetMessageHeaders(I)
        Dim S As New MailSummary With {.ServerIndex = I, .Uid = Uid,
                                           .ToLine = NullSafe(Said(HeaderId.To)),
                                           .CcLine = NullSafe(Said(HeaderId.Cc))}
        MailStore.Described(Said, S, TrustedHost)
        ' If the host will not give the size, it is left at zero
        Try
            ' A size of zero means unknown, not an empty message.
            S.Bytes = Client.GetMessageSize(I)
        Catch ex As Exception
            S.Bytes = 0
        End Try
        Return S
    End Function

    ''' <summary>The number of messages the held connection can see, or
    ''' -1 if no connection is held or it is not connected.</summary>
    Public Function HostCount() As Integer
        If Held Is Nothing OrElse Not Held.IsConnected Then Return -1
        Return Held.Count
    End Function

    ''' <summary>Read one message's summary again on the held connection.
    ''' Nothing if it is no longer there, or the connection is gone.</summary>
    Public Function Identify(Uid As String) As MailSummary
        Try
            If Held Is Nothing OrElse Not Held.IsConnected Then Return Nothing
            Dim Place = PlaceOf(HeldUids, Uid)
            If Place < 0 Then Return Nothing
            Return Summarized(Held, Place, Uid, Host)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Mark one message for deletion on the held connection. True
    ''' if it was marked; the host removes it when the connection is closed
    ''' with QUIT.</summary>
    Public Function Mark(Uid As String) As Boolean
        Try
            If Held Is Nothing OrElse Not Held.IsConnected Then Return False
            Dim Place = PlaceOf(HeldUids, Uid)
            If Place < 0 Then Return False
            ' This only marks the message; the host deletes it when the session is disposed
            ' with QUIT.
            Held.DeleteMessage(Place)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Close the held connection without QUIT, so the marks
    ''' made on it are not carried out.</summary>
    Public Sub Abandon()
        Try
            ' Held stays set; a later Reopen sees it disconnected and connects afresh, and
            ' Release then only disposes it.
            If Held IsNot Nothing AndAlso Held.IsConnected Then Held.Disconnect(quit:=False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Download the raw message with the given UID, writing its
    ''' bytes to the stream as they come down.</summary>
    ''' <remarks>Returns the number of bytes written, or -1 if the message
    ''' is not on the server.</remarks>
    Public Function Collect(Uid As String, Into As Stream) As Long
        If String.IsNullOrWhiteSpace(Uid) OrElse Into Is Nothing Then Return -1
        If Held IsNot Nothing Then
            Reopen()
            Dim Place = PlaceOf(HeldUids, Uid)
            If Place < 0 Then Return -1
            Return Pulled(Held, Place, Into)
        End If
        Using Client = Connected()
            Dim Place = Whereabouts(Client, Uid)
            ' A host without UIDL also gives -1 here, even when the message exists.
            If Place < 0 Then Client.Disconnect(quit:=True) : Return -1
            Dim Bytes = Pulled(Client, Place, Into)
            Client.Disconnect(quit:=True)
            Return Bytes
        End Using
    End Function

    Private Shared Function Pulled(Client As Pop3Client, Where As Integer, Into As Stream) As Long
        Dim Total = 0L
        Using Pipe = Client.GetStream(Where)
            ' 81,920 bytes stays below the 85,000-byte size at which arrays go on the large
            ' object heap.
            Dim Segment(81919) As Byte
            Dim Size = Pipe.Read(Segment, 0, Segment.Length)
            While Size > 0
                Into.Write(Segment, 0, Size)
                Total += Size
                Size = Pipe.Read(Segment, 0, Segment.Length)
            End While
        End Using
        Return Total
    End Function

    ' The place of the message with the given UID in a listing, or -1
    Private Shared Function PlaceOf(Current As IList(Of String), Uid As String) As Integer
        If Current Is Nothing Then Return -1
        For I = 0 To Current.Count - 1
            If String.Equals(Current(I), Uid, StringComparison.Ordinal) Then Return I
        Next
        Return -1
    End Function

    ''' <summary>Fetch one message by its place on the server and
    ''' return a text version of its body.</summary>
    Public Function FetchBody(ServerIndex As Integer) As String
        ' This always opens its own connection, even during a session. ServerIndex comes from
        ' an earlier listing; if the mailbox changed since, it can name another message.
        Using Client = Connected()
            Dim Message = Client.GetMessage(ServerIndex)
            ' The whole message is already parsed in memory, so the connection can close
            ' before its text is read.
            Client.Disconnect(quit:=True)
            If Not String.IsNullOrEmpty(Message.TextBody) Then Return Message.TextBody
            If Not String.IsNullOrEmpty(Message.HtmlBody) Then Return StripHtml(Message.HtmlBody)
            Return "(This message has no readable text part.)"
        End Using
    End Function

    ''' <summary>Delete the messages with the given UIDs from the server.
    ''' The deletions are committed when the connection closes with QUIT.</summary>
    Public Function DeleteMessages(Uids As IEnumerable(Of String)) As DeleteReport
        Dim Reported As New DeleteReport
        ' A null list counts as empty; duplicates collapse, and the default string comparer is
        ' ordinal.
        Dim Wanted = New HashSet(Of String)(If(Uids, Enumerable.Empty(Of String)))
        Wanted.Remove("")
        If Wanted.Count = 0 Then Reported.Committed = True : Return Reported
        Try
            Using Client = Connected()
                ' Places alone could name the wrong message if the mailbox changed, so nothing
                ' is deleted without UIDL.
                If Not Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then
                    Client.Disconnect(quit:=True)
                    Reported.Trouble =
                        "This server does not support UIDL, so its messages cannot be named safely enough to delete."
                    Return Reported
                End If
                Dim Current = Client.GetMessageUids()
                For I = 0 To Current.Count - 1
                    If Wanted.Contains(Current(I)) Then
                        Client.DeleteMessage(I)
                        Reported.Asked.Add(Current(I))
                    End If
                Next
                ' Committed is set only after QUIT returns. If anything throws first,
                ' Committed is False and Asked still lists what was marked.
                Client.Disconnect(quit:=True)
                Reported.Committed = True
            End Using
        Catch Ex As Exception
            Reported.Committed = False
            Reported.Trouble = Ex.Message
        End Try
        Return Reported
    End Function

    ' The place of the message with the given UID on this connection, or -1
    ' if it is not there or the host does not support UIDL
    Private Shared Function Whereabouts(Client As Pop3Client, Uid As String) As Integer
        If Not Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then Return -1
        Dim Current = Client.GetMessageUids()
        For I = 0 To Current.Count - 1
            If String.Equals(Current(I), Uid, StringComparison.Ordinal) Then Return I
        Next
        Return -1
    End Function

    Private Shared Function NullSafe(Value As String) As String
        Return If(Value, "")
    End Function

    ''' <summary>
    ''' Everything between &lt; and &gt; is dropped, then entities are decoded: "&lt;p&gt;A
    ''' &amp;amp; B&lt;/p&gt;" gives "A &amp; B".
    ''' </summary>
    Private Shared Function StripHtml(Html As String) As String
        Dim Text As New System.Text.StringBuilder()
        Dim InTag = False
        For Each C In Html
            If C = "<"c Then
                InTag = True
            ElseIf C = ">"c Then
                InTag = False
            ElseIf Not InTag Then
                Text.Append(C)
            End If
        Next
        Return System.Net.WebUtility.HtmlDecode(Text.ToString).Trim
    End Function

    ' Owns the held connection's life and ends it when the caller is done
    Private NotInheritable Class Hold
        Implements IDisposable

        Private ReadOnly Owner As Pop3Service

        Sub New(Whose As Pop3Service)
            Owner = Whose
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Owner.Release()
        End Sub
    End Class
End Class
