Public Class TaughtRule : Implements ISpamRule, ILearningRule

    ' What a marked subject adds to the score.
    Public Const Phrase As Double = 5

    Private ReadOnly Taught As SpamMarks

    Public Sub New(ByVal Marks As SpamMarks)
        Taught = Marks
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Marked"
        End Get
    End Property

    ' A marked sender is convicted at once. A marked subject only
    ' adds to the score, because it can appear in legitimate mail.
    Public Function Evaluate(ByVal Summary As MailSummary) As SpamRuleResult _
           Implements ISpamRule.Evaluate
        Try
            ' An empty or missing mark list can match nothing, so the rule answers neutral without
            ' asking it.
            If Summary Is Nothing OrElse Taught Is Nothing OrElse Taught.Empty Then Return SpamRuleResult.Neutral

            Dim Hit As SpamMarkHit = Taught.Matched(
                Summary.FromAddress, Summary.Subject, Summary.ListId, Summary.FromName)
            If Hit Is Nothing Then Return SpamRuleResult.Neutral

            ' Only a subject mark is scored. Every other kind, the sender's address included,
            ' decides the message outright.
            If Hit.Kind = SpamMark.Subject Then Return SpamRuleResult.Spam(Phrase, Hit.Because)
            Return SpamRuleResult.DecisiveSpam(Hit.Because)

        Catch ex As Exception
            ' Any failure while matching counts as no opinion, so a broken mark list never
            ' condemns a message.
            Return SpamRuleResult.Neutral
        End Try
    End Function

    ' Marking a message as spam accuses its sender's address;
    ' marking it as not spam pardons whatever marks it matched.
    Public Sub Learn(ByVal Summary As MailSummary, ByVal IsSpam As Boolean) Implements ILearningRule.Learn
        If Summary Is Nothing OrElse Taught Is Nothing Then Return

        Try
            If IsSpam Then
                ' Only the sender's address is learned from spam. The subject, list and name stay
                ' unmarked.
                Taught.Accuse(SpamMark.Address, Summary.FromAddress)
            Else
                ' All four fields are handed over, so a mark matched through any of them can be
                ' lifted.
                Taught.Pardon(Summary.FromAddress, Summary.Subject, Summary.ListId, Summary.FromName)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class

Public Class UnvouchedRule : Implements ISpamRule

    ' What an unvouched message adds to the score
    Private Const Points As Double = 2

    Public Sub New()

    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Nothing vouches for the sender"
        End Get
    End Property

    ' MailAuth decides this. It only ever answers when the host looked
    ' for a way a message could be traced and found none; that
    ' absence alone condemns nothing.
    Public Function Evaluate(ByVal Summary As MailSummary) As SpamRuleResult _
           Implements ISpamRule.Evaluate
        If Summary Is Nothing OrElse Not MailAuth.Unvouched(Summary.Verdict) _
        Then Return SpamRuleResult.Neutral

        Return SpamRuleResult.Spam(Points,
            "its host found neither an SPF record nor a DKIM signature, so nothing vouches for who sent it")
    End Function

End Class

Public Class WrittenRule : Implements ISpamRule

    ' Who owns the account this rule is read for. An address
    ' written from that account is by definition the owner, so it
    ' never reads as a correspondent. Left nothing, nothing reads
    ' as the owner.
    Private ReadOnly Whose As MailAccount

    ' Addresses this account has written to, compared without
    ' regard to case
    Private Known As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(Optional ByVal Owner As MailAccount = Nothing)
        Whose = Owner
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Written to"
        End Get
    End Property

    ' The rule is handed every address to learn, then left to be
    ' asked for a verdict.
    Public Sub Learn(ByVal Addresses As IEnumerable(Of String))
        Dim Next_ As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Address As String In Addresses
            ' Addresses are stored trimmed, as Knows trims before looking up. Blank ones are
            ' dropped.
            If Not String.IsNullOrWhiteSpace(Address) Then Next_.Add(Address.Trim())
        Next

        ' This replaces the set rather than adding to it, so an address missing from the latest
        ' list is forgotten. The swap is one assignment, so Knows sees either the old set or the
        ' new one.
        Known = Next_
    End Sub

    ' Whether an address is one you have written to. The owner's
    ' own address never is.
    Public Function Knows(ByVal Address As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Address) Then Return False
            ' This is checked before the set, so writing to yourself never makes you a
            ' correspondent.
            If Whose IsNot Nothing AndAlso Whose.Mine(Address) Then Return False

            Return Known.Contains(Address.Trim())
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' A sender you have written to is vouched for, unless the host
    ' says the message was forged; then it only gives a reason.
    Public Function Evaluate(ByVal Summary As MailSummary) As SpamRuleResult _
           Implements ISpamRule.Evaluate
        If Summary Is Nothing OrElse Not Knows(Summary.FromAddress) _
            Then Return SpamRuleResult.Neutral
        ' This gives a reason but no verdict, so being written to cannot clear a message the host
        ' calls forged.
        If MailAuth.Forged(Summary.Verdict) Then Return New SpamRuleResult With {
            .Reason = "you have written to them, but the host says this message was not really from them"}
        Return SpamRuleResult.DecisiveHam("you have written to them")
    End Function

End Class
