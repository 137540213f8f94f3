''' <summary>
''' The allowlist veto: if the sender is someone the user told the filter
''' never to block, the message is good, and the chain stops there.
''' Otherwise the rule has no opinion.
''' </summary>
Public Class AllowlistRule
    Implements ISpamRule

    Private ReadOnly MyList As Allowlist

    Public Sub New(List As Allowlist)
        MyList = List
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Allowlist"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        ' Contains answers False for a missing or blank sender, so such mail gets no verdict
        ' here rather than a pass.
        Return If(MyList.Contains(Summary.FromAddress), SpamRuleResult.DecisiveHam("known sender"), SpamRuleResult.Neutral)
    End Function

End Class
