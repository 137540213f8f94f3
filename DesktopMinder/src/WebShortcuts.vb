''' <summary>
''' Web shortcuts (.url files): writes one for an address into a folder, names one from
''' its address, and knows the social sites a folder can be given at once.
''' </summary>
Public NotInheritable Class WebShortcuts

    ''' <summary>
    ''' A site offered by Social Sites: the name of its shortcut and its address.
    ''' </summary>
    Public NotInheritable Class Site
        Public ReadOnly Property Name As String
        Public ReadOnly Property Address As String

        Public Sub New(NewName As String, NewAddress As String)
            Name = NewName
            Address = NewAddress
        End Sub
    End Class

    ''' <summary>
    ''' The social sites that New > Social Sites puts in a folder.
    ''' </summary>
    Public Shared ReadOnly Social As IReadOnlyList(Of Site) = New List(Of Site) From {
        New Site("Facebook", "https://www.facebook.com/"),
        New Site("Instagram", "https://www.instagram.com/"),
        New Site("X", "https://x.com/"),
        New Site("LinkedIn", "https://www.linkedin.com/"),
        New Site("YouTube", "https://www.youtube.com/"),
        New Site("Reddit", "https://www.reddit.com/")}

    ' The short country tags forming a second-level domain (bbc.co.uk, abc.net.au).
    Private Shared ReadOnly SecondLevel As String() = {"co", "com", "org", "net", "gov", "edu", "ac"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes a shortcut to Address in Folder, named Name (or, when Name is empty, after the
    ''' address). A name already taken gets a number, "Name-1". Returns the path of the
    ''' shortcut, or "" when it could not be written.
    ''' </summary>
    Public Shared Function Write(Folder As String, Name As String, Address As String) As String
        Try
            ' Every failure returns "" instead of throwing, so callers test for an empty result.
            If String.IsNullOrEmpty(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return ""
            If String.IsNullOrWhiteSpace(Address) Then Return ""

            Dim Stem As String = Cleaned(Name)
            If Stem = "" Then Stem = NameFor(Address)
            Dim Target As String = IO.Path.Combine(Folder, Stem & ".url")
            Dim Tries As Integer = 0
            ' At most 100 numbered names are tried, as for program shortcuts.
            While IO.File.Exists(Target) AndAlso Tries < 100
                Tries += 1
                Target = IO.Path.Combine(Folder, Stem & "-" & Tries & ".url")
            End While
            If IO.File.Exists(Target) Then Return ""

            If Not UrlFile.SetValue(Target, "URL", Address.Trim) Then Return ""
            Return Target
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when Folder already holds a shortcut of this name.
    ''' </summary>
    Public Shared Function Has(Folder As String, Name As String) As Boolean
        Try
            Dim Stem As String = Cleaned(Name)
            Return Stem <> "" AndAlso IO.File.Exists(IO.Path.Combine(Folder, Stem & ".url"))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A name for a shortcut to Address: its host without "www.", e.g. "example.com" for
    ''' https://www.example.com/news. An address without a host gives "Web Shortcut".
    ''' </summary>
    Public Shared Function NameFor(Address As String) As String
        Dim Host As String = HostOf(Address)
        If Host.StartsWith("www.", StringComparison.Ordinal) Then Host = Host.Substring(4)
        Dim Named As String = Cleaned(Host)
        Return If(Named = "", "Web Shortcut", Named)
    End Function

    ''' <summary>
    ''' The site's own name within the address's host: "bbc" for https://www.bbc.co.uk/news,
    ''' "example" for https://mail.example.com/. "" when the address has no host.
    ''' </summary>
    Public Shared Function StemOf(Address As String) As String
        Dim Labels As String() = HostOf(Address).Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
        If Labels.Length = 0 Then Return ""
        If Labels.Length = 1 Then Return Labels(0)
        ' "bbc.co.uk" reads past the country's second level to "bbc".
        If Labels.Length >= 3 AndAlso Array.IndexOf(SecondLevel, Labels(Labels.Length - 2)) >= 0 Then Return Labels(Labels.Length - 3)
        Return Labels(Labels.Length - 2)
    End Function

    ' The host of the address in lower case, "" when it has none.
    Private Shared Function HostOf(Address As String) As String
        Dim Parsed As Uri = Nothing
        If Not Uri.TryCreate(If(Address, "").Trim, UriKind.Absolute, Parsed) Then Return ""
        Return If(Parsed.Host, "").ToLowerInvariant
    End Function

    ' The name with the characters a file name cannot hold dropped, trimmed of blanks and of
    ' trailing dots, so "A/B." becomes "AB".
    Private Shared Function Cleaned(Name As String) As String
        Dim Clean As New Text.StringBuilder
        For Each Code As Char In If(Name, "")
            If Array.IndexOf(IO.Path.GetInvalidFileNameChars, Code) < 0 Then Clean.Append(Code)
        Next
        Return Clean.ToString.Trim.TrimEnd("."c).Trim
    End Function

End Class
