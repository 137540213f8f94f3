Public Class ThrowawayRule : Implements ISpamRule

    Private ReadOnly Ages As DomainAge

    ' Whether a domain the cache has never heard of is looked up
    ' there and then, true while a check is worth the wait
    Private ReadOnly Looking As Boolean

    Public Sub New(ByVal Known As DomainAge, ByVal Look As Boolean)
        Ages = Known
        Looking = Look
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Throwaway domain"
        End Get
    End Property

    ' A cheap ending and a young domain only add to the score;
    ' none of them decides a message on its own.
    Public Function Evaluate(ByVal Summary As MailSummary) As SpamRuleResult _
           Implements ISpamRule.Evaluate
        If Summary Is Nothing OrElse String.IsNullOrWhiteSpace(Summary.FromAddress) _
        Then Return SpamRuleResult.Neutral

        Dim Root As String = DomainFold.Registrable(DomainFold.HostOf(Summary.FromAddress))
        ' With no registrable root there is nothing to weigh, so the rule has no opinion.
        If Root = "" Then Return SpamRuleResult.Neutral

        Dim Cheap As Boolean = DomainAge.IsCheap(Root)
        Dim Score As Double = 0.0
        Dim Clues As New List(Of String)()

        ' A cheap ending weighs a little by itself, and more
        ' together with what the message does: a personal mail with
        ' nothing to unsubscribe from, or a mailing from a stranger.
        If Cheap Then
            Score += 2
            Clues.Add("a cheap ending (" & Root.Substring(Root.LastIndexOf("."c)) & ")")

            ' Both branches add 3, so a cheap ending always totals 5. Only the clue differs.
            If Not Summary.Bulk Then
                Score += 3
                Clues.Add("nothing to unsubscribe from")
            Else
                Score += 3
                Clues.Add("a mailing from a stranger")
            End If
        End If

        ' Recent is a band, not a line: under a month weighs more
        ' than under three.
        If Ages IsNot Nothing AndAlso (Cheap OrElse Not Summary.Bulk) Then
            Dim Made As Date? = Ages.Created(Root, Looking)
            ' Without a date, age adds nothing. A cheap ending registered 10 days ago scores 5 + 3
            ' = 8.
            If Made.HasValue Then
                Dim Days As Double = (Date.UtcNow - Made.Value).TotalDays
                If Days < 30 Then
                    Score += 3
                    ' A creation date ahead of the clock would give negative days, so it reads as
                    ' 0.
                    Clues.Add("a domain registered " & Math.Max(0, CInt(Days)).ToString() & " days ago")
                ElseIf Days < 90 Then
                    Score += 1.5
                    Clues.Add("a domain registered " & CInt(Days).ToString() & " days ago")
                End If
            End If
        End If

        ' Finding nothing gives no opinion rather than a zero-point spam result.
        If Score <= 0.0 Then Return SpamRuleResult.Neutral
        Return SpamRuleResult.Spam(Score, String.Join(", ", Clues))
    End Function

End Class
