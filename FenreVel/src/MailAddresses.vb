Imports MimeKit

''' <summary>Reads the mailboxes and names off address lines such as From, To and Cc, and writes them back. The charsets are made ready once, before the first line is read.</summary>
Public NotInheritable Class MailAddresses

    ''' <summary>
    ''' Only shared members are used, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs before the first shared member is used, so every parse here sees the charsets ready.
    ''' </summary>
    Shared Sub New()
        MailCharsets.Ready()
    End Sub

    ''' <summary>The email addresses the line names, trimmed and in lower case, in line order.</summary>
    Public Shared Function Listed(ByVal Line As String) As List(Of String)

        Dim Addresses As New List(Of String)
        If String.IsNullOrWhiteSpace(Line) Then Return Addresses

        Try
            For Each Person As MimeKit.MailboxAddress In MimeKit.InternetAddressList.Parse(Line).Mailboxes
                ' Addresses are lower-cased for comparing, and entries with blank addresses are
                ' skipped. An unparsable line gives an empty list, never an error.
                If Not String.IsNullOrWhiteSpace(Person.Address) Then Addresses.Add(Person.Address.Trim().ToLowerInvariant())
            Next
        Catch ex As Exception
            ' a line that could not be parsed
        End Try

        Return Addresses

    End Function

    ''' <summary>The name and address of each mailbox the line names, in line order — the address stands in for a missing name.</summary>
    Public Shared Function Named(ByVal Line As String) As List(Of KeyValuePair(Of String, String))

        Dim People As New List(Of KeyValuePair(Of String, String))
        If String.IsNullOrWhiteSpace(Line) Then Return People

        Try
            For Each Person As MimeKit.MailboxAddress In MimeKit.InternetAddressList.Parse(Line).Mailboxes
                If Not String.IsNullOrWhiteSpace(Person.Address) Then People.Add(New KeyValuePair(Of String, String)(If(String.IsNullOrWhiteSpace(Person.Name), Person.Address, Person.Name), Person.Address.Trim()))
            Next
        Catch ex As Exception
            ' a line that could not be parsed
        End Try

        Return People

    End Function

    ''' <summary>The first email address the line names, or an empty string when it names none.</summary>
    Public Shared Function First(ByVal Line As String) As String

        ' Built on Listed, so the address comes back trimmed and in lower case.
        Dim Addresses As List(Of String) = Listed(Line)
        If Addresses.Count <= 0 Then Return ""
        Return Addresses(0)

    End Function

    ''' <summary>The first mailbox the line names, or nothing.</summary>
    Public Shared Function Only(ByVal Line As String) As MimeKit.MailboxAddress

        If String.IsNullOrWhiteSpace(Line) Then Return Nothing
        Try
            ' Unlike First, the mailbox comes back as parsed, with its case and name.
            Return MimeKit.InternetAddressList.Parse(Line).Mailboxes.FirstOrDefault()
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>The first mailbox a header names, read from the header's raw value, and only when that fails from its decoded value. Nothing when the header names none.</summary>
    Public Shared Function OnHeader(ByVal Headers As MimeKit.HeaderList, ByVal Which As MimeKit.HeaderId) As MimeKit.MailboxAddress

        If Headers Is Nothing Then Return Nothing

        Try
            Dim At As Integer = Headers.IndexOf(Which)
            If At >= 0 Then
                Dim These As MimeKit.InternetAddressList = Nothing
                ' Parsing the raw bytes lets the parser decode the charsets itself. The decoded
                ' text is only the fallback.
                If MimeKit.InternetAddressList.TryParse(MimeKit.ParserOptions.Default, Headers(At).RawValue, These) Then
                    Dim Account As MimeKit.MailboxAddress = These.Mailboxes.FirstOrDefault()
                    If Account IsNot Nothing Then Return Account
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' A header that is absent reads as Nothing, and appending "" turns that into an empty
            ' line, which Only answers with Nothing.
            Return Only(Headers(Which) & "")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>An address line for a set of people, each given as name then address — in the order given, skipping those without an address.</summary>
    Public Shared Function Written(ByVal Whom As IEnumerable(Of KeyValuePair(Of String, String))) As String

        Try
            Dim These As New MimeKit.InternetAddressList()
            ' A null set writes an empty line.
            For Each Person As KeyValuePair(Of String, String) In If(Whom, Enumerable.Empty(Of KeyValuePair(Of String, String)))
                ' A missing name is written as empty, so the mailbox appears as its address alone.
                If Not String.IsNullOrWhiteSpace(Person.Value) Then These.Add(New MimeKit.MailboxAddress(If(Person.Key, ""), Person.Value.Trim()))
            Next
            Return These.ToString()
        Catch ex As Exception
            ' Any failure gives an empty line rather than a part-written one.
            Return ""
        End Try

    End Function
End Class
