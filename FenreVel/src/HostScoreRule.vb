''' <summary>
''' The host has already judged the message: if its own spam test reports a total of five or more,
''' that counts as two points here.
''' </summary>
Public Class HostScoreRule
    Implements ISpamRule

    ''' <summary>What the host's verdict is worth.</summary>
    Private Const Points As Double = 2

    ''' <summary>The host's score from which its verdict is listened to.</summary>
    Private Const Suspicious As Integer = 5

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "The host's spam score"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        ' No host score means no opinion, and a score of exactly five already counts.
        If Summary Is Nothing OrElse Not Summary.HostWeight.HasValue OrElse
           Summary.HostWeight.Value < Suspicious _
        Then Return SpamRuleResult.Neutral
        ' The points are fixed: a host total of 5 and one of 50 both add 2 here.
        Return SpamRuleResult.Spam(Points, "its host's own spam test totalled " & Summary.HostWeight.Value.ToString())
    End Function

End Class
