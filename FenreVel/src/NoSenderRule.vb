''' <summary>A message with no sender address is spam.</summary>
Public Class NoSenderRule
    Implements ISpamRule

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "No sender"
        End Get
    End Property

    ''' <summary>
    ''' Judges only the sender address and ignores every other part of the summary.
    ''' </summary>
    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        ' A missing summary or any non-blank address gives Neutral, while an address of only
        ' spaces counts as no sender.
        If Summary Is Nothing OrElse Not String.IsNullOrWhiteSpace(Summary.FromAddress) Then Return SpamRuleResult.Neutral
        Return SpamRuleResult.DecisiveSpam("it has no sender address, so it is not from anybody")
    End Function

End Class
