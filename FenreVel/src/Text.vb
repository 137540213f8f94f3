' ISpamRule evaluates a mail summary; ILearningRule learns from a summary flagged as spam or not.
Option Strict On


Public Interface ISpamRule
    ReadOnly Property Name As String
    Function Evaluate(Summary As MailSummary) As SpamRuleResult
End Interface
Public Interface ILearningRule
    Sub Learn(Summary As MailSummary, IsSpam As Boolean)
End Interface
