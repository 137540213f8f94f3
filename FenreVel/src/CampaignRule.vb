''' <summary>
''' A rule that reads the envelope of a mail rather than its words. A mass-mailed campaign
''' bears a return path built from a numbered code of the shape 104-988-349-client=name@
''' on the very domain it sends from, and often a sender name that is only its mailbox
''' name again. Either one lifts a mail toward spam; the numbered bounce address weighs
''' the more. Only the addresses are read, never the body.
''' </summary>
Public Class CampaignRule
    Implements ISpamRule

    ' The shape of a numbered bounce address: numbers joined by dashes, a code, the sign, the address.
    Private Shared ReadOnly Numbered As New System.Text.RegularExpressions.Regex("^\d+(-\d+){2,}-[^@=]+=[^@]+$", System.Text.RegularExpressions.RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200))

    ' Mailbox names that are plain roles; a sender named after one of these is not counted.
    Private Shared ReadOnly Plain As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "info", "support", "contact", "mail", "news", "newsletter", "noreply", "admin",
        "hello", "sales", "team", "service", "customerservice", "notifications", "notification",
        "alerts", "billing", "accounts", "help", "office", "orders", "marketing"}

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Sent by a mass-mailing tool"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try
            If Summary Is Nothing OrElse String.IsNullOrWhiteSpace(Summary.FromAddress) Then Return SpamRuleResult.Neutral
            Dim Points As Double = 0
            Dim Why As New List(Of String)
            ' A numbered bounce address on the same domain the sender uses is the stamp of a
            ' mass mailer sending its own campaigns.
            Dim Campaign As String = If(Summary.ReturnPath, "")
            ' A return path with no "@" gives -1 and one that starts with "@" gives 0; both skip
            ' the check, so only a non-empty local part is tested.
            Dim Sign As Integer = Campaign.LastIndexOf("@"c)
            ' The local part needs at least three dash-joined numbers, then a code, "=", and a
            ' rest, as in 104-988-349-client=name.
            If Sign > 0 AndAlso Numbered.IsMatch(Campaign.Substring(0, Sign)) Then
                Dim EnvelopeSite As String = DomainFold.Registrable(Campaign.Substring(Sign + 1))
                Dim SenderSite As String = DomainFold.Registrable(DomainFold.HostOf(Summary.FromAddress))
                ' Requiring a non-empty site keeps two unreadable domains from counting as the
                ' same one.
                If EnvelopeSite <> "" AndAlso String.Equals(EnvelopeSite, SenderSite, StringComparison.OrdinalIgnoreCase) Then
                    Points += 3
                    Why.Add("its bounce address is built from campaign numbers on its own domain, as a mass-mailing tool makes it")
                End If
            End If
            ' A sender name that is only the mailbox name over again, and not a plain role name.
            Dim Mailbox As String = Summary.FromAddress.Substring(0, Math.Max(0, Summary.FromAddress.IndexOf("@"c)))
            ' "Deal Hunter" and "deal.hunter" both fold to "dealhunter", so they count as the same
            ' name.
            Dim NameFolded As String = Folded(Summary.FromName)
            Dim MailboxFolded As String = Folded(Mailbox)
            ' Folded names shorter than six, such as "jsmith", and plain role names never count.
            If MailboxFolded.Length >= 6 AndAlso NameFolded = MailboxFolded AndAlso Not Plain.Contains(MailboxFolded) Then
                Points += 1.5
                Why.Add("the sender's name is only its mailbox name")
            End If
            ' The score is 0, 1.5, 3 or 4.5.
            If Points <= 0 Then Return SpamRuleResult.Neutral
            Return SpamRuleResult.Spam(Points, String.Join(", and ", Why))
        Catch
            ' Any failure is read as no finding.
            Return SpamRuleResult.Neutral
        End Try
    End Function

    ' Keeps only the letters and digits of a name, lower-cased.
    Private Shared Function Folded(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return New String(Text.Where(Function(C) Char.IsLetterOrDigit(C)).Select(Function(C) Char.ToLowerInvariant(C)).ToArray())
    End Function

End Class
