''' <summary>
''' What a pass over the outbox to the SMTP server did.
''' </summary>
Public Class SendReport

    ''' <summary>What the server said to the messages sent.</summary>
    Public ReadOnly Property Replies As New List(Of String)

    ''' <summary>How many messages were sent correctly.</summary>
    Public Property Sent As Integer

    ''' <summary>How many messages were refused by the server. They are
    ''' not sent again.</summary>
    Public Property Refused As Integer

    ''' <summary>How many messages are stored and waiting to be sent.</summary>
    Public Property Waiting As Integer

    ''' <summary>How many messages were begun but are not known to have
    ''' gone. They are not sent again.</summary>
    Public Property Uncertain As Integer

    ''' <summary>Why some messages did not get sent.</summary>
    Public Property Why As String = ""

    ''' <summary>What the pass did, in a sentence or two.</summary>
    Public ReadOnly Property Summary As String
        Get
            Dim Parts As New List(Of String)
            If Sent > 0 Then
                ' Only the last reply is quoted, however many messages were sent.
                Parts.Add(Sent.ToString & If(Sent = 1, " message sent", " messages sent") &
                    If(Replies.Count > 0, " (the host said: " & Replies(Replies.Count - 1) & ")", ""))
            End If
            If Waiting > 0 Then
                Parts.Add(Waiting.ToString & If(Waiting = 1, " message waiting for the network", " messages waiting for the network"))
            End If
            If Refused > 0 Then
                ' Why is added to the refused part only.
                Parts.Add(Refused.ToString & If(Refused = 1, " message refused", " messages refused") & If(Why <> "", ": " & Why, ""))
            End If
            If Uncertain > 0 Then
                ' Uncertain messages are told apart from refused ones, and the reader is pointed
                ' to the Outbox.
                Parts.Add(Uncertain.ToString & If(Uncertain = 1, " message begun and not known to have gone, so it was not sent again; look in the Outbox",
                    " messages begun and not known to have gone, so they were not sent again; look in the Outbox"))
            End If
            ' Example: Sent 2 with last reply "OK", Refused 1 and Why "mailbox full" give "2
            ' messages sent (the host said: OK). 1 message refused: mailbox full."
            Return If(Parts.Count = 0, "Nothing to send.", String.Join(". ", Parts) & ".")
        End Get
    End Property

End Class
