''' <summary>
''' The backscatter rule: an automatic reply passed on by a mailing list.
''' Such a message answers someone else's post and bounces to the reader
''' through the list, so it scores as spam, and more so when it is not
''' addressed to the account at all.
''' </summary>
Public Class BackscatterRule
    Implements ISpamRule

    Private ReadOnly Account As MailAccount

    Public Sub New(Whose As MailAccount)
        Account = Whose
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Passed-on automatic reply"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try
            ' Needs both the automatic flag and a list id; anything else gets no opinion.
            If Summary Is Nothing OrElse Not Summary.Automatic OrElse String.IsNullOrWhiteSpace(Summary.ListId) Then Return SpamRuleResult.Neutral
            Dim Points As Double = 3
            Dim Why As String = "an automatic reply passed on by the mailing list " & Summary.ListId
            ' "& """ turns a missing To line into an empty one. An account with no address
            ' never counts as addressed, so it takes the extra 2 (3 + 2 = 5 points).
            If Not (Account IsNot Nothing AndAlso Account.Address <> "" AndAlso (Summary.ToLine & "").IndexOf(Account.Address, StringComparison.OrdinalIgnoreCase) >= 0) Then
                Points += 2
                Why &= ", and not addressed to you"
            End If
            Return SpamRuleResult.Spam(Points, Why)
        Catch ex As Exception
            ' A failure leaves the rule with no opinion instead of scoring the message.
            Return SpamRuleResult.Neutral
        End Try
    End Function

End Class
