Imports System.Text.RegularExpressions

''' <summary>
''' Known senders are taken as decisive ham unless the host's verdict says the mail was forged.
''' </summary>
Public Class ContactsRule
    Implements ISpamRule

    Private ReadOnly Book As ContactList
    Private ReadOnly Whose As MailAccount

    ''' <summary>
    ''' Owner may be Nothing, and then no address is excluded as the account's own.
    ''' </summary>
    Public Sub New(NewBook As ContactList, Optional Owner As MailAccount = Nothing)
        Book = NewBook
        Whose = Owner
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Contacts"
        End Get
    End Property

    ''' <summary>
    ''' The contact, if any, that has this address.
    ''' </summary>
    Public Function Knows(Address As String) As Contact
        ' Any failure in the lookup counts as not knowing the sender, so the rule stays neutral.
        Try
            ' The account's own address is never taken as a known contact
            If Whose IsNot Nothing AndAlso Whose.Mine(Address) Then Return Nothing
            Return If(Book Is Nothing, Nothing, Book.WithEmail(Address))

        Catch Ex As Exception
            Return Nothing

        End Try
    End Function

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        If Summary Is Nothing Then Return SpamRuleResult.Neutral

        Dim Card = Knows(Summary.FromAddress)
        If Card Is Nothing Then Return SpamRuleResult.Neutral

        ' Mail that says it is from a host and is not is the one time where
        ' being known means something other than "this is a real person"
        If MailAuth.Forged(Summary.Verdict) Then
            Return New SpamRuleResult With {
                .Reason = Said(Card) & " is in your contacts, but the host says " &
                    "this message was not really from them"
            }
        End If

        Return SpamRuleResult.DecisiveHam("in your contacts: " & Said(Card))
    End Function

    Friend Shared Function Said(Card As Contact) As String
        If Card Is Nothing Then Return ""
        ' In Visual Basic a Nothing DisplayName compares equal to "", so a contact without a name
        ' shows its main email.
        Return If(Card.DisplayName <> "", Card.DisplayName, Card.MainEmail)
    End Function
End Class

''' <summary>
''' Mass mailings give themselves away by things that a hand written note
''' to one person does not do: a recipient list full of strangers, a To
''' line that says undisclosed recipients, a message addressed to its own
''' sender, replies routed to some other domain, a subject that answers
''' "your request", a link written in Markdown inside a subject, and your
''' own first name or website put into the sender or the subject.
''' </summary>
Public Class CrowdRule
    Implements ISpamRule

    ''' <summary>
    ''' Every pattern has a 500 ms timeout, and the exception it throws is caught by the callers.
    ''' </summary>
    Private Shared ReadOnly Address As New Regex(
        "[A-Za-z0-9._%+'-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,}",
        RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>
    ''' The leading word is optional, so a bare "your request" or "ur inquiry" in the subject also
    ''' matches.
    ''' </summary>
    Private Shared ReadOnly Request As New Regex(
        "\b(regarding|re:|about|concerning)?\s*(your|ur)\s+(request|inquiry|enquiry|submission|application)\b",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant,
        TimeSpan.FromMilliseconds(500))

    Private ReadOnly FirstName As String
    Private ReadOnly Limit As Integer = 20
    Private ReadOnly KnownPercent As Integer = 75
    Private ReadOnly Mine As String = ""
    Private ReadOnly Known As Func(Of String, Boolean)

    Public Sub New(Whose As MailAccount, Optional Knows As Func(Of String, Boolean) = Nothing)
        Known = Knows
        If Whose IsNot Nothing Then
            ' A limit of 0 turns off the strangers check, and negative settings are raised to 0.
            Limit = Math.Max(0, Whose.SpamStrangers)
            ' The percent is clamped to 0..100. At 0 the "enough of them are yours" exemption
            ' never applies.
            KnownPercent = Math.Max(0, Math.Min(100, Whose.SpamKnownPercent))
            Mine = If(Whose.Address, "")
        End If
        Try

            Dim Said = If(Whose?.DisplayName, "").Trim
            ' Only the first word of the trimmed display name is kept. A blank name leaves
            ' FirstName Nothing, which turns off both first-name checks.
            If Said <> "" Then FirstName = Said.Split(" "c)(0)

        Catch Ex As Exception

        End Try
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Looks like a mass mailing"
        End Get
    End Property

    ''' <summary>
    ''' Every address that appears in one of the recipient lines.
    ''' </summary>
    Public Shared Function Crowd(Summary As MailSummary) As List(Of String)
        ' Case-insensitive, so one address repeated across To, Cc and Bcc in different case counts
        ' once.
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A Nothing summary or a regex timeout ends the scan, and whatever was gathered so far is
        ' returned.
        Try

            For Each Line In {Summary.ToLine, Summary.CcLine, Summary.BccLine}
                If String.IsNullOrEmpty(Line) Then Continue For
                For Each Found As Match In Address.Matches(Line)
                    Seen.Add(Found.Value)
                Next
            Next

        Catch Ex As Exception

        End Try
        Return Seen.ToList
    End Function

    Private Function Somebody(One As String) As Boolean
        Try

            ' Your own address, or one that the caller knows
            If Mine <> "" AndAlso String.Equals(One, Mine, StringComparison.OrdinalIgnoreCase) Then Return True
            Return Known IsNot Nothing AndAlso Known(One)

        Catch Ex As Exception
            ' A failing callback counts the address as a stranger.
            Return False

        End Try
    End Function

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try

            If Summary Is Nothing Then Return SpamRuleResult.Neutral

            Dim Score As Double = 0
            Dim Reasons As New List(Of String)

            ' The whole crowd, then your own share of it
            Dim Crowd = CrowdRule.Crowd(Summary)
            ' Lists shorter than 8 addresses are never judged by size.
            If Limit > 0 AndAlso Crowd.Count >= 8 Then
                ' Integer arithmetic avoids rounding. With 10 addresses and 75 percent, 8 of them
                ' must be yours, since 7 * 100 < 750.
                Dim Yours = Crowd.Where(AddressOf Somebody).Count
                Dim Strangers = Crowd.Count - Yours

                ' When enough of the list is yours it is not a mass mailing.
                ' Otherwise the number of strangers decides.
                If Yours * 100 >= KnownPercent * Crowd.Count AndAlso KnownPercent > 0 Then
                ElseIf Strangers >= Limit Then
                    Score += 5
                    Reasons.Add("sent to " & Strangers.ToString & " strangers at once")
                ElseIf Strangers >= Math.Max(8, CInt(Math.Ceiling(Limit * 0.4))) Then
                    Score += 2.5
                    Reasons.Add("sent to " & Strangers.ToString & " strangers at once")
                End If
            End If

            If Regex.IsMatch(If(Summary.ToLine, ""), "undisclosed[\s-]*recipients?",
                             RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant,
                             TimeSpan.FromMilliseconds(500)) Then
                Score += 5
                Reasons.Add("its To line says undisclosed recipients, not you")
            End If

            ' A message addressed to nobody but its own sender is one that you
            ' were blind copied into
            Dim [From] As String = If(Summary.FromAddress, "")
            ' Distinct, so a To line naming the sender twice still counts as one address.
            Dim Pointed = CrowdRule.Address.Matches(If(Summary.ToLine, "")).
                                   Cast(Of Match)().Select(Function(M) M.Value).
                                   Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If [From] <> "" AndAlso Pointed.Count = 1 AndAlso Pointed(0).Equals([From], StringComparison.OrdinalIgnoreCase) Then
                ' Mail from your own address to itself is a note to yourself and is not scored.
                If Mine = "" OrElse Not [From].Equals(Mine, StringComparison.OrdinalIgnoreCase) Then
                    Score += 3.5
                    Reasons.Add("it is addressed to its own sender, so you were blind-copied")

                    ' Real mail answers on the same domain as the address it
                    ' writes from. One that does not is routing the reply
                    ' somewhere else
                    Dim SentFrom = DomainFold.Registrable(DomainFold.HostOf([From]))
                    Dim ReplyHost = If(String.IsNullOrWhiteSpace(Summary.ReplyTo), "",
                                       DomainFold.Registrable(DomainFold.HostOf(Summary.ReplyTo)))
                    ' A missing Reply-To gives an empty host and is never scored. This check runs
                    ' only for blind-copied mail.
                    If ReplyHost <> "" AndAlso Not String.Equals(ReplyHost, SentFrom, StringComparison.OrdinalIgnoreCase) Then
                        Score += 2
                        Reasons.Add("and replies are asked to go to another domain, " & ReplyHost)
                    End If

                End If
            End If

            ' Bcc is not looked at here, so mail with only Bcc recipients scores as naming nobody.
            If String.IsNullOrWhiteSpace(Summary.ToLine) AndAlso String.IsNullOrWhiteSpace(Summary.CcLine) Then
                Score += 5
                Reasons.Add("it names no recipient at all")
            End If

            Dim What As String = If(Summary.Subject, "")
            If What <> "" AndAlso Request.IsMatch(What) Then
                Score += 3
                Reasons.Add("the subject answers a request nobody made")
            End If

            ' A link with a label written in Markdown is not a person's link.
            ' It is what a mass mailer's template leaves in the subject line
            If What <> "" AndAlso Regex.IsMatch(What, "\[[^\]\r\n]{1,80}\]\(https?://[^)\s]+\)",
                                                RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant,
                                                TimeSpan.FromMilliseconds(500)) Then
                Score += 5
                Reasons.Add("its subject has a link written in Markdown, which a template left there")
            End If

            ' The domain of your own mailbox written into the subject, so
            ' that it shows in the preview. Needs a dot to count as a domain.
            Dim MyDomain As String = If(Mine.Contains("@"), Mine.Substring(Mine.IndexOf("@"c) + 1), "")
            If What <> "" AndAlso MyDomain.Contains("."c) AndAlso
               What.IndexOf(MyDomain, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Score += 2.5
                Reasons.Add("it names your own website in the subject")
            End If

            ' Their address built from your own first name
            If Not String.IsNullOrEmpty(FirstName) AndAlso FirstName.Length >= 4 AndAlso
               Not String.IsNullOrEmpty(Summary.FromAddress) AndAlso Summary.FromAddress.Contains("@"c) AndAlso
               Summary.FromAddress.Substring(0, Summary.FromAddress.IndexOf("@"c)).IndexOf(FirstName, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Scored only when the display name does not also carry the first name.
                If If(Summary.FromName, "").IndexOf(FirstName, StringComparison.OrdinalIgnoreCase) < 0 Then
                    Score += 2.5
                    Reasons.Add("its address is built around your first name")
                End If
            End If

            ' Subject names need 3 letters and must be whole words. Escape keeps characters in the
            ' name from being read as pattern syntax.
            If What <> "" AndAlso Not String.IsNullOrEmpty(FirstName) AndAlso FirstName.Length >= 3 AndAlso
               Regex.IsMatch(What, "\b" & Regex.Escape(FirstName) & "\b",
                   RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant,
                   TimeSpan.FromMilliseconds(500)) Then
                Score += 2.5
                Reasons.Add("it uses your first name in the subject")
            End If

            ' Every sign adds a positive amount, so 0 means no sign was found.
            If Score <= 0 Then Return SpamRuleResult.Neutral
            ' The Reply-To reason begins with "and" because it always follows the blind-copy
            ' reason in this list.
            Return SpamRuleResult.Spam(Score, String.Join(", ", Reasons))

        Catch Ex As Exception
            ' A rule that fails has nothing to say about the message
            Return SpamRuleResult.Neutral

        End Try
    End Function

End Class
