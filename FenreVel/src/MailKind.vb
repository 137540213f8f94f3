Imports System.Text.RegularExpressions
Imports MimeKit

''' <summary>
''' What sort of mail a message is, read from its headers alone: a mailing (a newsletter), or a
''' message about one's own business (a receipt, an order, a code to sign in with).
''' </summary>
Public NotInheritable Class MailKind
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Words that mark a subject as one's own business rather than a mailing. The timeout makes a
    ''' slow match count as none.
    ''' </summary>
    Private Shared ReadOnly Business As New Regex(
        "\b(order|invoice|receipt|payment|purchase|transaction|refund|shipment|shipped|delivery|delivered|tracking|booking|reservation|confirmation|confirm|verify|verification|password|security code|sign[- ]?in|log[- ]?in|one[- ]time|statement|bill|renewal|subscription|account)s?\b",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200))

    ''' <summary>Whether a subject is about the reader's own business: an order, a payment, a sign-in code.</summary>
    Public Shared Function Transactional(Subject As String) As Boolean
        Try
            Return Not String.IsNullOrWhiteSpace(Subject) AndAlso Business.IsMatch(Subject)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Whether a message is a mailing: sent in bulk or through a list, and not about the reader's own business.</summary>
    Public Shared Function Newsletter(Summary As MailSummary) As Boolean
        If Summary Is Nothing Then Return False
        If Not Summary.Bulk AndAlso Summary.ListId = "" Then Return False
        Return Not Summary.Transactional AndAlso Not Transactional(Summary.Subject)
    End Function

    ''' <summary>The list a message came through, from its List-Id header: the id inside the angle brackets, lower case; "" when there is none.</summary>
    Public Shared Function ListIdOf(Headers As HeaderList) As String
        Try
            Dim Said As String = If(Headers?(HeaderId.ListId), "").Trim()
            Dim Open As Integer = Said.LastIndexOf("<"c)
            Dim Close As Integer = Said.LastIndexOf(">"c)
            If Open >= 0 AndAlso Close > Open Then Said = Said.Substring(Open + 1, Close - Open - 1)
            Return Said.Trim().ToLowerInvariant()
        Catch Ex As Exception
            Return ""
        End Try
    End Function
End Class
