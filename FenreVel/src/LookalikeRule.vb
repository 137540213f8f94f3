''' <summary>
''' A sender's domain dressed up as one the mailbox knows: read through its disguises (punycode,
''' invisible characters, foreign look-alike letters, a figure for a letter, rn for m), it turns
''' into a known domain it is not. That weighs 4.5, under the spam line, so it never files a
''' message by itself. A domain only mixing scripts, or differing from a known one by its accents
''' alone, draws a remark of one point. Short names, of two letters or fewer, are not compared:
''' they collide by accident. A skeleton two known domains share accuses nobody.
''' </summary>
Public Class LookalikeRule
    Implements ISpamRule

    Private Const Points As Double = 4.5
    Private Const Remark As Double = 1
    Private Const Shortest As Integer = 3

    Private ReadOnly Words As LookalikeVocabulary

    Public Sub New(Vocabulary As LookalikeVocabulary)
        Words = If(Vocabulary, New LookalikeVocabulary())
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Looks like a domain you know"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try
            If Summary Is Nothing OrElse String.IsNullOrWhiteSpace(Summary.FromAddress) Then Return SpamRuleResult.Neutral
            Dim Domain As String = DomainFold.Registrable(DomainFold.HostOf(Summary.FromAddress))
            If Domain = "" OrElse Words.Vouches(Domain.ToLowerInvariant()).HasValue Then Return SpamRuleResult.Neutral
            ' Each known domain by its folded form; a form two of them share names no one.
            Dim Skeletons As New Dictionary(Of String, List(Of KeyValuePair(Of String, KnownFrom)))(StringComparer.Ordinal)
            For Each Known In Words.Vouched()
                Dim Form As String = DomainFold.Canon(Known.Key, Nothing)
                If Not Skeletons.ContainsKey(Form) Then Skeletons(Form) = New List(Of KeyValuePair(Of String, KnownFrom))
                Skeletons(Form).Add(Known)
            Next
            Dim Marks As New FoldFlags()
            Dim Readings As List(Of FoldVariant) = DomainFold.Variants(Domain, Marks)
            Dim Intruder As String = DomainFold.IntruderScript(Domain)
            If DomainFold.FirstLabel(DomainFold.Canon(Domain, Nothing)).Length >= Shortest Then
                For Each Reading In Readings
                    Dim Twins As List(Of KeyValuePair(Of String, KnownFrom)) = Nothing
                    If Not Skeletons.TryGetValue(Reading.Text, Twins) OrElse Twins.Count <> 1 Then Continue For
                    Dim Real As KeyValuePair(Of String, KnownFrom) = Twins(0)
                    ' Read as written, only its accents apart: a remark, and often the same company.
                    If Reading.Swaps.Count = 0 AndAlso Not Marks.Disguised Then
                        Return SpamRuleResult.Spam(Remark, Domain & " differs from " & Real.Key & ", " & Whose(Real.Value) & ", only in its accents")
                    End If
                    Return SpamRuleResult.Spam(Points, Domain & " is made to look like " & Real.Key & ", " & Whose(Real.Value) & ": " & String.Join(", ", Disguises(Marks, Reading)))
                Next
            End If
            If Intruder <> "" Then Return SpamRuleResult.Spam(Remark, Domain & " has " & Intruder & " letters among its Latin ones")
            Return SpamRuleResult.Neutral
        Catch Ex As Exception
            Return SpamRuleResult.Neutral
        End Try
    End Function

    ''' <summary>The domain's owner, in the reason's words.</summary>
    Private Shared Function Whose(From As KnownFrom) As String
        Select Case From
            Case KnownFrom.Yours : Return "your own"
            Case KnownFrom.Book : Return "a contact's"
            Case KnownFrom.Allowed : Return "one you allowed"
            Case Else : Return "a brand's"
        End Select
    End Function

    ''' <summary>What had to be seen through, one phrase each.</summary>
    Private Shared Function Disguises(Marks As FoldFlags, Reading As FoldVariant) As List(Of String)
        Dim Said As New List(Of String)
        If Marks.Puny Then Said.Add("written in punycode")
        Said.AddRange(Marks.Hidden.Select(Function(H) "with " & H & " in it"))
        If Marks.Compatible Then Said.Add("in styled look-alike letters")
        Said.AddRange(Marks.Swaps)
        Said.AddRange(Reading.Swaps)
        If Said.Count = 0 Then Said.Add("folded to the same letters")
        Return Said
    End Function
End Class
