Imports Microsoft.Data.Sqlite

''' <summary>
''' Counters start at zero, and the tally of reasons ignores case.
''' </summary>
Public Class SweepReport

    Public Property Asked As Integer = 0
    Public Property Would As Integer = 0
    Public Property Confirmed As Integer = 0
    Public Property Note As String = ""

    'Per-reason tally of what was kept after peeking
    Private ReadOnly _Kept As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns the same dictionary it tallies into, so callers that change it also change the
    ''' report's counts.
    ''' </summary>
    Public ReadOnly Property Kept As Dictionary(Of String, Integer)
        Get
            Return _Kept
        End Get
    End Property

    ''' <summary>
    ''' Returns zero for a reason that was never kept; for example, after two Keep("Bulk") calls,
    ''' KeptFor("bulk") returns 2.
    ''' </summary>
    Public Function KeptFor(ByVal Reason As String) As Integer
        Dim Count As Integer = 0
        If Not Kept.TryGetValue(Reason, Count) Then
            Return 0
        End If
        Return Count
    End Function

    ''' <summary>
    ''' Reads the current count through KeptFor, so the first call for a reason stores 1 instead of
    ''' failing on a missing key.
    ''' </summary>
    Friend Sub Keep(ByVal Reason As String)
        Kept(Reason) = KeptFor(Reason) + 1
    End Sub

End Class


#Region " Cache tables "

Public Class MailSummary
    Public Property Print As String = ""
    Public Property Uid As String = ""
    Public Property ServerIndex As Integer
    Public Property MessageId As String = ""
    Public Property FromAddress As String = ""
    Public Property FromName As String = ""
    Public Property ToLine As String = ""
    Public Property CcLine As String = ""
    Public Property ReplyTo As String = ""
    Public Property ReturnPath As String = ""
    Public Property BccLine As String = ""
    Public Property Subject As String = ""
    Public Property Verdict As String = ""
    Public Property HostWeight As Integer? = Nothing
    Public Property Bulk As Boolean = False
    Public Property ListId As String = ""
    Public Property Automatic As Boolean = False
    Public Property Transactional As Boolean = False
    Public Property [Date] As DateTime
    Public Property Received As DateTime
    Public Property Bytes As Long
    Public Property Basket As MailBasket = MailBasket.Unknown

    Public Property SpamScore As Double = 0

    Public Property ScoreReason As String = ""
    Public Property Decisive As Boolean = False

    'Nothing means "no body row in the cache"
    Public Property BodyText As String = Nothing

    ''' <summary>
    ''' An empty string still counts as a body; only Nothing reports false.
    ''' </summary>
    Public ReadOnly Property HasBody As Boolean
        Get
            Return BodyText IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uid starts as an empty string, so a summary is not deletable until one is set; VB string
    ''' comparison also treats Nothing as empty here.
    ''' </summary>
    Public ReadOnly Property Deletable As Boolean
        Get
            Return Uid <> ""
        End Get
    End Property


    ''' <summary>
    ''' Joins sender and subject with a spaced dash, and shows just " - " when both are empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{FromAddress} - {Subject}"
    End Function
End Class

#End Region
