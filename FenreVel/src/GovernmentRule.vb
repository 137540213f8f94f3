''' <summary>
''' Mail from a government domain, when the host says the sender's authentication holds, is decisively not spam.
''' </summary>
Public Class GovernmentRule
    Implements ISpamRule

    ''' <summary>The domain endings that belong to governments.</summary>
    Private Shared ReadOnly Endings As String() =
        {".gov", ".mil", ".gov.uk", ".gov.au", ".gov.nz", ".gov.ie", ".gov.scot", ".gov.wales", ".gc.ca",
         ".gouv.fr", ".bund.de"}

    ''' <summary>
    ''' True when a host belongs to one of the governments above, or a subdomain of one.
    ''' </summary>
    Public Shared Function IsGovernment(Host As String) As Boolean
        If String.IsNullOrWhiteSpace(Host) Then Return False
        ' The leading dot makes each ending match only on a label boundary: "mygov.uk" becomes
        ' ".mygov.uk", which does not end in ".gov.uk", while "gov.uk" itself does. A trailing
        ' root dot is dropped, and lowercasing matters because the comparison is ordinal.
        Dim Bare As String = "." & Host.Trim().TrimEnd("."c).ToLowerInvariant()
        Return Endings.Any(Function(E) Bare.EndsWith(E, StringComparison.Ordinal))
    End Function

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Government sender"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try
            If Summary Is Nothing OrElse String.IsNullOrWhiteSpace(Summary.FromAddress) Then _
                Return SpamRuleResult.Neutral
            Dim Host As String = DomainFold.HostOf(Summary.FromAddress)
            If Not IsGovernment(Host) Then Return SpamRuleResult.Neutral
            ' A government domain in the From address proves nothing by itself; only the
            ' host's authentication verdict makes it decisive.
            If Not MailAuth.Aligned(Summary.Verdict) Then Return SpamRuleResult.Neutral
            Return SpamRuleResult.DecisiveHam("from " & DomainFold.Registrable(Host) &
                                              ", a government, and the host says it really is")

        Catch ex As Exception
            ' Any failure falls back to neutral, never to ham.
            Return SpamRuleResult.Neutral
        End Try
    End Function
End Class
