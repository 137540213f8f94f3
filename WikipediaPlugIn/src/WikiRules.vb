Imports System.IO
Imports System.Text

''' <summary>
''' The whole of what makes an address "Wikipedia": which links count as ours
''' (any language of the Wikipedias), what's a real page rather than the front door
''' or a search, and what to call the little shortcut note for a remembered page.
''' <para>
''' Kept apart from the screen and from any files so it can be worked out without
''' either.
''' </para></summary>
Public NotInheritable Class WikiRules

    ''' <summary>Where a fresh browser's life starts: the main page, and where it goes
    ''' when nothing was typed.</summary>
    Public Const Home As String = "https://en.wikipedia.org/wiki/Main_Page"

    ''' <summary>An optional extra test: when set and it accepts an address, that
    ''' address counts as Wikipedia too.</summary>
    Public Shared Property Pretend As Func(Of Uri, Boolean)

    Private Sub New()
    End Sub

    ''' <summary>True for an http or https address on wikipedia.org or one of its
    ''' language sites, or one the extra test accepts.</summary>
    ''' <param name="Address">The address shown.</param>
    Public Shared Function IsWikipedia(Address As String) As Boolean
        Dim Page As Uri = Nothing
        If Not Uri.TryCreate(If(Address, "").Trim, UriKind.Absolute, Page) Then Return False
        ' The extra test runs before the scheme and host checks, so it can accept an address
        ' with any scheme or host.
        If Pretend IsNot Nothing AndAlso Pretend(Page) Then Return True
        If Page.Scheme <> Uri.UriSchemeHttps AndAlso Page.Scheme <> Uri.UriSchemeHttp Then Return False
        Dim Host = Page.Host.ToLowerInvariant
        ' Comparing against the leading dot means a host such as "notwikipedia.org" is refused
        ' while "en.wikipedia.org" is accepted.
        Return Host = "wikipedia.org" OrElse Host.EndsWith(".wikipedia.org", StringComparison.Ordinal)
    End Function

    ''' <summary>True when the page is an article rather than the front door or a
    ''' search results page, so only real reading gets remembered.</summary>
    ''' <param name="Address">The address shown.</param>
    Public Shared Function IsArticle(Address As String) As Boolean
        If Not IsWikipedia(Address) Then Return False
        ' The trimmed text already parsed in IsWikipedia, so building the Uri here cannot
        ' fail.
        Dim APath = New Uri(Address.Trim).AbsolutePath
        Dim StartAt = APath.IndexOf("/wiki/", StringComparison.Ordinal)
        If StartAt < 0 Then Return False
        ' 6 is the length of "/wiki/", so "/wiki/Cat" gives "Cat". Unescaping first means an
        ' escaped "Special%3ASearch" is still caught below.
        Dim Name = Uri.UnescapeDataString(APath.Substring(StartAt + 6))
        If Name = "" Then Return False
        Return Not Name.StartsWith("Special:", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>An address as it stands once it's ours to keep, without any fragment
    ''' after the #, so jumps within the same page reduce to one line.</summary>
    ''' <param name="Address">The address shown.</param>
    Public Shared Function Plain(Address As String) As String
        Dim Page As Uri = Nothing
        ' Text that won't parse is handed back trimmed, so it can still be compared with
        ' itself.
        If Not Uri.TryCreate(If(Address, "").Trim, UriKind.Absolute, Page) Then Return If(Address, "").Trim
        Return Page.GetLeftPart(UriPartial.Query)
    End Function

    ''' <summary>The same page with its address written out for comparing: scheme,
    ''' host in lower case, path and query, so a remembered page is remembered once.</summary>
    ''' <param name="Address">The address shown.</param>
    Public Shared Function Key(Address As String) As String
        Dim Page As Uri = Nothing
        If Not Uri.TryCreate(If(Address, "").Trim, UriKind.Absolute, Page) Then Return If(Address, "").Trim
        ' The path and query keep their case. The port and fragment are left out, so two
        ' addresses that differ only in those share one key.
        Return Page.Scheme & "://" & Page.Host.ToLowerInvariant & Page.AbsolutePath & Page.Query
    End Function

    ''' <summary>What to be shown for whatever was typed into the address line: a
    ''' Wikipedia address is read as itself, anything else goes off to search
    ''' Wikipedia for it instead; empty goes to the main page.</summary>
    ''' <param name="Typed">What's in the address line.</param>
    Public Shared Function AddressFor(Typed As String) As String
        Dim Text = If(Typed, "").Trim
        If Text = "" Then Return Home
        If IsWikipedia(Text) Then Return Text
        ' Escaping keeps spaces, "&" and "#" inside the search value instead of splitting the
        ' query.
        Return "https://en.wikipedia.org/wiki/Special:Search?search=" & Uri.EscapeDataString(Text) & "&go=Go"
    End Function

    ''' <summary>A name for the page in its own words: the title the page gave
    ''' itself (with a trailing " - Wikipedia" tidied off); failing that, the
    ''' article's name from its address; failing that, the address itself.</summary>
    ''' <param name="Address">The address.</param>
    ''' <param name="PageTitle">The page's own title.</param>
    Public Shared Function TitleOf(Address As String, PageTitle As String) As String
        Dim Page = (If(PageTitle, "")).Trim
        If Page.EndsWith(" - Wikipedia", StringComparison.OrdinalIgnoreCase) Then
            ' For example, "Cat - Wikipedia" becomes "Cat".
            Page = Page.Substring(0, Page.Length - " - Wikipedia".Length).Trim
        End If
        If Page <> "" Then Return Page
        Dim FromAddress As Uri = Nothing
        If Uri.TryCreate(If(Address, "").Trim, UriKind.Absolute, FromAddress) Then
            Dim Last = FromAddress.Segments.LastOrDefault
            If Last IsNot Nothing Then
                ' Segments keep their trailing slash, hence the trim: "Albert_Einstein" gives
                ' "Albert Einstein", and a bare "/" leaves nothing, so the address is used
                ' instead.
                Dim Words = Uri.UnescapeDataString(Last).Replace("_"c, " "c).Trim("/"c).Trim
                If Words <> "" Then Return Words
            End If
        End If
        Return If(Address, "")
    End Function

    ''' <summary>A file name for the little shortcut note that stands for a page: the
    ''' title with whatever a file can't be called replaced, cut to at most 80
    ''' characters, and ".wiki" on the end.</summary>
    ''' <param name="Title">The page's title.</param>
    Public Shared Function ShortcutName(Title As String) As String
        Dim Bad = Path.GetInvalidFileNameChars
        Dim Tidy As New StringBuilder
        For Each Ch In If(Title, "")
            ' Each character a file name can't hold becomes "_", so "AC/DC" gives "AC_DC".
            Tidy.Append(If(Bad.Contains(Ch), "_"c, Ch))
        Next
        ' Trailing dots are removed because Windows drops them from file names.
        Dim Words = Tidy.ToString.Trim.TrimEnd("."c)
        If Words = "" Then Words = "Wikipedia"
        ' Trimming after the cut keeps a space from sitting right before ".wiki".
        If Words.Length > 80 Then Words = Words.Substring(0, 80).TrimEnd
        Return Words & ".wiki"
    End Function

    ''' <summary>What the shortcut note says: the address, with what's needed to know
    ''' it carries it.</summary>
    ''' <param name="Address">The address.</param>
    Public Shared Function ShortcutText(Address As String) As String
        ' This is the Internet Shortcut layout: a section header, then a URL line, each ending
        ' in CRLF.
        Return "[InternetShortcut]" & vbCrLf & "URL=" & Address & vbCrLf
    End Function
End Class
