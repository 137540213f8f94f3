Imports FenreVel
Imports MimeKit

''' <summary>
''' Hands the letters waiting in a mailbox's Outbox to the account's SMTP server, one after
''' another, and files each by how it went: a sent one into Sent, a refused one kept in the
''' Outbox with the server's words, one the network cut off while it went left as begun, and the
''' rest left waiting for the next pass.
''' </summary>
Public NotInheritable Class MailSender

    Private Sub New()
    End Sub

    ''' <summary>The account's SMTP server, signed in as the account, for the caller to close.</summary>
    Public Shared Function Transport(Known As MailAccount) As ISmtpPort
        ' The sign-in name is the one the account collects with, or else its address.
        Return New SmtpTransport(Known.SmtpHost, Known.SmtpPort, Known.SmtpSecurity,
                                 If(Known.Username <> "", Known.Username, Known.Address), Known.Secret())
    End Function

    ''' <summary>Sends the queued letters of the Outbox through Port, and says how it went.</summary>
    Public Shared Function Send(Box As Mailbox, Port As ISmtpPort) As SendReport
        Dim Report As New SendReport
        Dim Queued As List(Of MailRow) = Box.Index.Rows(MailBasket.Outbox, "").
            Where(Function(R) R.Present AndAlso R.SendState = SendStage.Queued).ToList()
        If Queued.Count = 0 Then Return Report

        Try
            Port.Connect()
            Port.Authenticate()
        Catch ex As Exception
            ' Nothing was begun: every letter waits, with the reason noted on it.
            For Each Row As MailRow In Queued
                Box.Staged(Row.Print, SendStage.Queued, ex.Message)
            Next
            Report.Waiting = Queued.Count
            Report.Why = ex.Message
            Return Report
        End Try

        Try
            For Done As Integer = 0 To Queued.Count - 1
                Dim Row As MailRow = Queued(Done)
                Dim Letter As MimeMessage
                Try
                    Letter = MimeMessage.Load(System.IO.Path.Combine(Box.Root, Row.Path))
                Catch ex As Exception
                    Box.Staged(Row.Print, SendStage.Refused, "The letter could not be read: " & ex.Message)
                    Report.Refused += 1
                    Report.Why = ex.Message
                    Continue For
                End Try
                Dim From As MailboxAddress = If(Letter.From.Mailboxes.FirstOrDefault(),
                                                New MailboxAddress(Box.Account.DisplayName, Box.Account.Address))
                Dim Recipients As List(Of MailboxAddress) = Letter.To.Mailboxes.Concat(Letter.Cc.Mailboxes).
                    Concat(Letter.Bcc.Mailboxes).ToList()
                If Recipients.Count = 0 Then
                    Box.Staged(Row.Print, SendStage.Refused, "The letter is addressed to nobody.")
                    Report.Refused += 1
                    Report.Why = "The letter is addressed to nobody."
                    Continue For
                End If

                ' Marked as begun first: a letter the connection drops under stays begun and is
                ' not sent twice.
                Box.Staged(Row.Print, SendStage.Sending)
                Try
                    Port.Send(Letter, From, Recipients)
                Catch ex As MailRefusedException
                    Box.Staged(Row.Print, SendStage.Refused, ex.Message)
                    Report.Refused += 1
                    Report.Why = ex.Message
                    Continue For
                Catch ex As Exception
                    Box.Staged(Row.Print, SendStage.Sending, ex.Message)
                    Report.Uncertain += 1
                    ' The letters after it wait for the network.
                    Report.Waiting += Queued.Count - Done - 1
                    Report.Why = ex.Message
                    Exit For
                End Try

                Report.Sent += 1
                Dim Replying As IReplyingPort = TryCast(Port, IReplyingPort)
                If Replying IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Replying.Reply) Then Report.Replies.Add(Replying.Reply.Trim())
                Box.Staged(Row.Print, SendStage.Sent)
                Box.Move(Row.Print, MailBasket.Sent)
            Next
        Finally
            Try
                Port.Disconnect()
            Catch ex As Exception
            End Try
        End Try
        Return Report
    End Function

End Class
