''' <summary>A message that claims to come from the account's own address.
''' It passes if the host vouches for it; otherwise it is spam or let
''' through, as the account is set.</summary>
Public Class OwnAddressRule
    Implements ISpamRule
    Private ReadOnly Account As MailAccount

    Public Sub New(Whose As MailAccount)
        Account = Whose
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Own address"
        End Get
    End Property

    Public Function Mine(Address As String) As Boolean
        ' Without an account no address counts as its own, so the rule stays neutral.
        Return Account IsNot Nothing AndAlso Account.Mine(Address)
    End Function

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        If Summary Is Nothing OrElse Not Mine(Summary.FromAddress) Then Return SpamRuleResult.Neutral
        ' The host's vouching is checked first, so a vouched message passes even when SpamSelf is
        ' set.
        If MailAuth.Aligned(Summary.Verdict)
            Return SpamRuleResult.DecisiveHam("from you, and your host vouches that it was")
        End If
        If Account.SpamSelf Then
            Return SpamRuleResult.DecisiveSpam("it says it is from you, and your host does not vouch that it was")
        End If
        Return SpamRuleResult.DecisiveHam("from your own address, which you have said to let through")
    End Function

End Class
