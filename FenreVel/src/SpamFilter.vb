''' <summary>Scores MailSummary against a list of rules and decides a basket.</summary>
Public Class SpamFilter
    Private ReadOnly Rules As New List(Of ISpamRule)
    Private _Threshold As Double = 5.0

    Public Sub New()
    End Sub

    ''' <summary>Score at or above this is spam; below 0 is Inbox; otherwise Unknown.</summary>
    Public Property Threshold As Double
        Get
            Return _Threshold
        End Get
        Set(value As Double)
            _Threshold = value
        End Set
    End Property

    Public Sub AddRule(Rule As ISpamRule)
        Rules.Add(Rule)
    End Sub

    Public ReadOnly Property RuleList As IEnumerable(Of ISpamRule)
        Get
            Return Rules
        End Get
    End Property

    ''' <summary>Run every rule's Evaluate, then set Summary's verdict fields. A decisive result stops the run.</summary>
    Public Sub Classify(Summary As MailSummary)
        ' Rules add up in list order from 0, so with no rules, or only Nothing results, the
        ' total stays 0 and lands Unknown (0 is neither below 0 nor at the default Threshold
        ' of 5).
        Dim Running As Double = 0
        Dim Reasons As New List(Of String)
        For Each Rule As ISpamRule In Rules
            Dim Result As SpamRuleResult = Rule.Evaluate(Summary)
            ' A rule that gives Nothing adds no score and no reason.
            If Result Is Nothing Then Continue For
            Running += Result.Score
            If Not String.IsNullOrEmpty(Result.Reason) Then
                Reasons.Add($"{Rule.Name}: {Result.Reason}")
            End If
            ' A decisive rule stops later rules from running, but the basket still comes from
            ' the running total. A decisive rule scoring 2 with Threshold 5 lands Unknown, not
            ' Spam.
            If Result.Decisive Then
                Summary.SpamScore = Running
                Summary.ScoreReason = String.Join(" | ", Reasons)
                Summary.Basket = Landed(Running)
                Summary.Decisive = True
                Return
            End If
        Next
        Summary.SpamScore = Running
        Summary.ScoreReason = String.Join(" | ", Reasons)
        Summary.Basket = Landed(Running)
        Summary.Decisive = False
    End Sub

    ''' <summary>The score at which mail counts as spam.</summary>
    Public ReadOnly Property SpamAt As Double
        Get
            Return Threshold
        End Get
    End Property

    ''' <summary>Below 0 Inbox, at or above Threshold Spam, otherwise Unknown.</summary>
    Private Function Landed(Total As Double) As MailBasket
        ' The Inbox test comes first, so with a negative Threshold a negative total still
        ' lands Inbox.
        If Total < 0 Then Return MailBasket.Inbox
        If Total >= Threshold Then Return MailBasket.Spam
        Return MailBasket.Unknown
    End Function

    ''' <summary>Tell every learning rule to learn from the Summary.</summary>
    Public Sub Teach(Summary As MailSummary, IsSpam As Boolean)
        ' Only rules that implement ILearningRule are taught, in the order they were added.
        For Each Rule As ILearningRule In Rules.OfType(Of ILearningRule)()
            Rule.Learn(Summary, IsSpam)
        Next
    End Sub

End Class
