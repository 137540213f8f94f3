Imports System.Text.RegularExpressions

''' <summary>
''' The definition of a search bar's search-template URL, and the read-outs built on
''' it: how to query a search address with words, where a search address lives (to tell
''' our own query page from somewhere else's), which key receives the searched words,
''' and the main-window decision about a browsing target.
''' </summary>
''' <remarks>
''' A template is a normal <c>http(s)</c> address of the search bar's configured
''' engine whose terms position is marked with the placeholder
''' <c>{searchTerms}</c>. Whether an address is "our" engine page is decided by
''' comparing it with the search bar's definition, not by parsing query pairs — a
''' search address carrying more strings than the bare query shape
''' (<c>?q={searchTerms}</c>) is still our search page.
''' </remarks>
Public NotInheritable Class SearchRules

    ''' <summary>
    ''' The class has only shared members, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The placeholder marking the terms position of a search template, in
    ''' its canonical spelling; every accepted spelling normalizes to exactly this.</summary>
    Public Const Placeholder As String = "{searchTerms}"

    ''' <summary>The accepted spellings of the placeholder: the canonical marker, its
    ''' percent-encoded form, and the form found in OpenSearch descriptions.</summary>
    Private Shared ReadOnly PlaceholderForms As New Regex(
        "\{searchTerms\}|%7BsearchTerms%7D|%s",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    ' The short country tags forming a second-level domain (google.co.uk, google.com.au).
    Private Shared ReadOnly SecondLevel As String() =
        {"co", "com", "org", "net", "gov", "edu", "ac"}

    ' First path segments of a search engine's OWN address that lead away to another
    ' page of the same engine's site: Google's maps and image search, Yahoo's click
    ' counter. Such an address never IS the engine's own search page.
    Private Shared ReadOnly Elsewhere As String() =
        {"maps", "imgres", "aclk", "url", "l", "ck"}

    ''' <summary>Whether the template carries the search-terms placeholder, in any
    ''' accepted spelling.</summary>
    Public Shared Function HasPlaceholder(Template As String) As Boolean
        If Template Is Nothing Then Return False
        Return PlaceholderForms.IsMatch(Template)
    End Function

    ''' <summary>The template brought to the fixed canonical form, the placeholder in
    ''' its single canonical spelling.</summary>
    Public Shared Function Normalized(Template As String) As String
        If Template Is Nothing Then Return ""
        ' Surrounding blanks are trimmed before the spellings are unified.
        Return PlaceholderForms.Replace(Template.Trim(), Placeholder)
    End Function

    ''' <summary>
    ''' The concrete address of a searching run: every placeholder spelling replaced
    ''' with the searched terms. A blank terms run yields the engine's home page, an
    ''' empty template yields the empty address, a template without the placeholder
    ''' cannot be expanded and is returned as it stands.
    ''' </summary>
    Public Shared Function QueryAddress(Template As String, Words As String) As String
        Dim Format As String = If(Template, "").Trim()
        If Format = "" Then Return ""
        Dim Term As String = If(Words, "").Trim()
        ' Blank terms give the home page even when the template has no placeholder. A template
        ' that is not an http(s) address with a host gives "".
        If Term = "" Then Return HomeOf(Format)
        If Not HasPlaceholder(Format) Then Return Format
        Dim Escaped As String = EscapeWords(Term)
        ' The evaluator form inserts the escaped terms literally, so no "$" substitution is
        ' read from them.
        Return PlaceholderForms.Replace(Format, Function(M) Escaped)
    End Function

    ''' <summary>
    ''' The web root of the template's host — the engine's home page — or the empty
    ''' string when the template is not an <c>http(s)</c> address with a host.
    ''' </summary>
    Public Shared Function HomeOf(Template As String) As String
        Dim Address As Uri = Parsed(Template)
        If Address Is Nothing Then Return ""
        Return Address.Scheme & "://" & Address.Authority & "/"
    End Function

    ''' <summary>
    ''' The leftmost query-text parameter of the template: a parameter whose value
    ''' carries the search-terms placeholder, taken in percent-decoded form. This is
    ''' the key through which the searched words must reach; the leading position is
    ''' the natural one choosing between several terms-carrying parameters. Empty when
    ''' the query part does not exist or no parameter value carries the placeholder.
    ''' </summary>
    Public Shared Function SearchKey(Template As String) As String
        ' After normalizing, only the canonical spelling needs to be searched for below.
        Dim Text As String = Normalized(Template)
        ' The fragment is cut first, so a placeholder there never produces a key.
        Dim Cut As Integer = Text.IndexOf("#"c)
        If Cut >= 0 Then Text = Text.Substring(0, Cut)
        Dim Mark As Integer = Text.IndexOf("?"c)
        If Mark < 0 Then Return ""
        Dim Pairs As String() = Text.Substring(Mark + 1).Split("&"c)
        For Each Pair As String In Pairs
            Dim Eq As Integer = Pair.IndexOf("="c)
            ' Eq > 0 skips pairs with an empty name, and the placeholder must sit after "=".
            ' For "?lang=en&q={searchTerms}", the key is "q".
            If Eq > 0 AndAlso
               Pair.IndexOf(Placeholder, Eq + 1, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' The name is decoded so it compares equal to the decoded names QueryValue
                ' matches against.
                Return Unescaped(Pair.Substring(0, Eq))
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Whether two host names are the same site likewise: equal, one a subdomain of
    ''' the other, or both Google hosts. Empty hosts are never the same site.
    ''' </summary>
    Public Shared Function SameSite(EngineHost As String, TargetHost As String) As Boolean
        Dim Engine As String = HostKey(EngineHost)
        Dim Target As String = HostKey(TargetHost)
        If Engine = "" OrElse Target = "" Then Return False
        ' Only the target is tested as a subdomain of the engine. The leading dot makes
        ' "cn.bing.com" fall under "bing.com", while "xbing.com" does not.
        If Engine = Target OrElse Target.EndsWith("." & Engine, StringComparison.Ordinal) Then
            Return True
        End If
        ' This lets country domains such as google.de and google.co.uk count as one site.
        Return IsGoogleHost(Engine) AndAlso IsGoogleHost(Target)
    End Function

    ''' <summary>
    ''' Whether the target is a click-tracking wrapper of a search result: an address
    ''' of a known search engine's host whose purpose is to forward a click to the
    ''' real target (Google's <c>/url?q=</c>, Bing's <c>/ck/a</c>, DuckDuckGo's
    ''' <c>/l/</c>, Yahoo's <c>r.search.yahoo.com</c>). False for every other
    ''' address and whenever the result cannot be determined.
    ''' </summary>
    Public Shared Function IsWrapper(Target As String) As Boolean
        Return UnwrapOrNothing(Target) IsNot Nothing
    End Function

    ''' <summary>
    ''' The real target of a tracking wrapper, or the target itself when it is not a
    ''' wrapper (or the wrapped address cannot be obtained). A "real" target is an
    ''' <c>http(s)</c> address with a host.
    ''' </summary>
    Public Shared Function Unwrap(Target As String) As String
        ' Target itself may be Nothing.
        Return If(UnwrapOrNothing(Target), Target)
    End Function

    ''' <summary>
    ''' Decides what the main window does with a browsing target. <paramref name="IsMainFrame"/>
    ''' answers whether the target is the page itself (not a subframe);
    ''' <paramref name="IsClick"/> whether the navigation comes from a user action.
    ''' Subframes, blank and embedded (<c>about:</c>, <c>data:</c>, <c>blob:</c>) targets
    ''' stay; other non-web addresses are dropped; a click-tracking wrapper goes to the
    ''' viewer; the engine's own search pages stay; any other navigation is judged by
    ''' the click rule, as are targets that cannot be judged.
    ''' </summary>
    Public Shared Function Decide(Template As String, Target As String,
                                  IsClick As Boolean, IsMainFrame As Boolean) As SearchWay
        Try
            ' Subframes always stay, before the target is even looked at.
            If Not IsMainFrame Then Return SearchWay.Stay
            Dim Text As String = If(Target, "").Trim()
            ' Blank, about:, data: and blob: targets must be let through here, since the
            ' scheme check below would drop them.
            If Text = "" OrElse StartsWithWord(Text, "about:") OrElse
               StartsWithWord(Text, "data:") OrElse StartsWithWord(Text, "blob:") Then
                Return SearchWay.Stay
            End If
            Dim Address As Uri = Nothing
            If Not Uri.TryCreate(Text, UriKind.Absolute, Address) OrElse
               (Address.Scheme <> Uri.UriSchemeHttp AndAlso
                Address.Scheme <> Uri.UriSchemeHttps) Then
                ' Any other non-web scheme, or text that does not parse, is dropped.
                Return SearchWay.Drop
            End If
            ' This is checked before the engine's own pages, so a wrapper on the engine's host
            ' goes to the viewer whether or not it was clicked.
            If IsWrapper(Text) Then Return SearchWay.ToView
            If IsEngineSearch(Template, Address) Then Return SearchWay.Stay
            ' A user click opens in the viewer, while a navigation without a click stays in
            ' the window.
            Return If(IsClick, SearchWay.ToView, SearchWay.Stay)
        Catch Ex As Exception
            ' Any failure falls back to the same click rule.
            Return If(IsClick, SearchWay.ToView, SearchWay.Stay)
        End Try
    End Function

    ''' <summary>
    ''' Whether the target is a search address of the search bar's OWN engine: an
    ''' address of the engine's host whose path, compared (path parameters dropped),
    ''' either equals the template's path or carries the query-key parameter too (the
    ''' template's own static path parameters might legitimately be appended). A path
    ''' leading away to another page of the same site's engine (Google's maps, Yahoo's
    ''' click counter) is no search address even when the key is present. An engine
    ''' whose search key is not determinable still counts the path part of its search
    ''' request in front of the placeholder.
    ''' </summary>
    Private Shared Function IsEngineSearch(Template As String, Target As Uri) As Boolean
        ' The canonical spelling is what SearchKey and BeforePlaceholderInPath look for.
        Dim Format As String = Normalized(Template)
        Dim EngineHost As Uri = Parsed(Format)
        If EngineHost Is Nothing OrElse
           Not SameSite(EngineHost.Host, Target.Host) Then Return False
        Dim FirstWord As String = FirstSegment(Target.AbsolutePath)
        ' A leading "url", "maps" and the like rule the address out even when it carries the
        ' search key. For example, Google's "/url?q=..." also has a "q" parameter.
        If Array.IndexOf(Elsewhere, FirstWord) >= 0 Then Return False
        Dim Goal As String = Tidy(Target.AbsolutePath)
        ' The root path is the engine's home page, and it always counts as its own page.
        If Goal = "" Then Return True
        Dim Key As String = SearchKey(Format)
        Dim Engine As String = Tidy(EngineHost.AbsolutePath)
        If Key = "" Then
            ' No known search key: the path part of the search request in front of the
            ' placeholder still identifies the engine's own search address.
            Dim Base As String = BeforePlaceholderInPath(Format)
            ' Length > 1 keeps a bare "/" from matching every path. A template path of
            ' "/search/{searchTerms}" gives "/search/", tidied to "/search", so "/search/cats"
            ' counts.
            If Base.Length > 1 AndAlso Goal.StartsWith(Tidy(Base), StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If
        If String.Equals(Goal, Engine, StringComparison.OrdinalIgnoreCase) Then Return True
        ' An empty value still counts, because QueryValue returns "" rather than Nothing for a
        ' present key.
        Return Key <> "" AndAlso QueryValue(Target.Query, Key) IsNot Nothing
    End Function

    ''' <summary>The path with each segment's parameters (from a ";" on) dropped and
    ''' trailing slashes removed.</summary>
    Private Shared Function Tidy(Path As String) As String
        Dim Parts As New List(Of String)
        For Each Piece As String In If(Path, "").Split("/"c)
            Dim Semi As Integer = Piece.IndexOf(";"c)
            Parts.Add(If(Semi >= 0, Piece.Substring(0, Semi), Piece))
        Next
        ' Trailing slashes go, so "/search/" equals "/search" and "/" becomes "".
        Return String.Join("/", Parts).TrimEnd("/"c)
    End Function

    ''' <summary>The first segment of a path, parameters dropped, in lower case.</summary>
    Private Shared Function FirstSegment(Path As String) As String
        ' Leading slashes are removed first; "/url;p/x" gives "url".
        Dim Full As String = Tidy((If(Path, "")).TrimStart("/"c))
        Dim Slash As Integer = Full.IndexOf("/"c)
        Return (If(Slash >= 0, Full.Substring(0, Slash), Full)).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' The search request path of the normalized template truncated at the
    ''' placeholder — the same portion as the start of a search address reaching the
    ''' engine. Empty when there is no path part in front of a placeholder within the
    ''' path.
    ''' </summary>
    Private Shared Function BeforePlaceholderInPath(Normal As String) As String
        Dim Scheme As Integer = Normal.IndexOf("://", StringComparison.Ordinal)
        If Scheme < 0 Then Return ""
        ' The first slash after "://" begins the path; with no path there is no base.
        Dim Slash As Integer = Normal.IndexOf("/"c, Scheme + 3)
        If Slash < 0 Then Return ""
        ' The path ends at "?" or "#", so a placeholder in the query part gives "".
        Dim Edge As Integer = Normal.IndexOfAny({"?"c, "#"c}, Slash)
        If Edge < 0 Then Edge = Normal.Length
        Dim Path As String = Normal.Substring(Slash, Edge - Slash)
        Dim Place As Integer = Path.IndexOf(Placeholder, StringComparison.OrdinalIgnoreCase)
        If Place < 0 Then Return ""
        Return Path.Substring(0, Place)
    End Function

    ''' <summary>
    ''' The real target of a recognized tracking wrapper, or nothing when the address
    ''' is no wrapper of a known engine or it cannot be determined.
    ''' </summary>
    Private Shared Function UnwrapOrNothing(Target As String) As String
        Try
            Dim Address As Uri = Nothing
            If Not Uri.TryCreate((If(Target, "")).Trim(), UriKind.Absolute, Address) Then Return Nothing
            If Address.Scheme <> Uri.UriSchemeHttp AndAlso
               Address.Scheme <> Uri.UriSchemeHttps Then Return Nothing
            Dim SiteHost As String = Address.Host.ToLowerInvariant()
            Dim Way As String = Address.AbsolutePath.ToLowerInvariant()
            Dim Real As String = Nothing
            If IsGoogleHost(SiteHost) AndAlso Way = "/url" Then
                ' Only http(s) targets with a host are accepted, and "url" is tried when "q"
                ' gives none.
                Real = Web(QueryValue(Address.Query, "q"))
                If Real Is Nothing Then Real = Web(QueryValue(Address.Query, "url"))
            ElseIf UnderHost(SiteHost, "duckduckgo.com") AndAlso (Way = "/l/" OrElse Way = "/l") Then
                Real = Web(QueryValue(Address.Query, "uddg"))
            ElseIf UnderHost(SiteHost, "bing.com") AndAlso Way = "/ck/a" Then
                Real = Web(FromBing(QueryValue(Address.Query, "u")))
            ElseIf UnderHost(SiteHost, "r.search.yahoo.com") Then
                ' The raw text is used because Yahoo carries the target in a path segment, not
                ' in the query.
                Real = Web(FromYahoo(Target.Trim()))
            End If
            ' Nothing here means either no known wrapper or a carried value that is not a web
            ' address.
            Return Real
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The URL carried by a Bing click code ("a1" plus the base64-encoded
    ''' URL, in the urlsafe spelling with possibly omitted padding), or nothing.</summary>
    Private Shared Function FromBing(Value As String) As String
        ' The code must be "a1" followed by at least two characters, otherwise there is
        ' nothing to decode.
        If Value Is Nothing OrElse Value.Length < 4 OrElse
           Not Value.StartsWith("a1", StringComparison.Ordinal) Then Return Nothing
        ' The urlsafe alphabet is mapped back to the standard one, since
        ' Convert.FromBase64String accepts only "+" and "/".
        Dim Body As String = Value.Substring(2).Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' The padding count rounds the body up to a multiple of four. A body of 10 characters
        ' gets (4 - 2) Mod 4 = 2 signs, giving 12, and a body of 12 gets (4 - 0) Mod 4 = 0.
        Body = Body.PadRight(Body.Length + (4 - Body.Length Mod 4) Mod 4, "="c)
        Try
            Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Body))
        Catch Ex As FormatException
            Return Nothing
        End Try
    End Function

    ''' <summary>The target carried by a Yahoo click-tracking address: between the
    ''' "/RU=" marker of the address (query and fragment cut off) and the next slash or
    ''' the end; nothing when Yahoo's marking is absent.</summary>
    Private Shared Function FromYahoo(Whole As String) As String
        Dim Cut As Integer = Whole.IndexOfAny({"?"c, "#"c})
        If Cut >= 0 Then Whole = Whole.Substring(0, Cut)
        ' The marker is matched case-sensitively.
        Dim At As Integer = Whole.IndexOf("/RU=", StringComparison.Ordinal)
        If At < 0 Then Return Nothing
        At += 4
        Dim Ends As Integer = Whole.IndexOf("/"c, At)
        ' The target ends at the next slash, so its own slashes must be percent-encoded inside
        ' the segment.
        Return Unescaped(If(Ends < 0, Whole.Substring(At), Whole.Substring(At, Ends - At)))
    End Function

    ''' <summary>
    ''' The address, trimmed, only when it actually points to a web page (an absolute
    ''' <c>http(s)</c> address with a host); nothing for other protocols and relative
    ''' references.
    ''' </summary>
    Private Shared Function Web(Address As String) As String
        If Address Is Nothing Then Return Nothing
        Dim ChildAddress As Uri = Nothing
        If Not Uri.TryCreate(Address.Trim(), UriKind.Absolute, ChildAddress) Then Return Nothing
        If (ChildAddress.Scheme <> Uri.UriSchemeHttp AndAlso
            ChildAddress.Scheme <> Uri.UriSchemeHttps) OrElse
           ChildAddress.Host = "" Then Return Nothing
        ' The trimmed original text is returned, not the parsed Uri's form.
        Return Address.Trim()
    End Function

    ''' <summary>The searched terms brought into their escaped form.</summary>
    Private Shared Function EscapeWords(Words As String) As String
        Try
            Return Uri.EscapeDataString(Words)
        Catch Ex As UriFormatException
            ' Round-tripping through UTF-8 replaces unpaired surrogates with U+FFFD, so the
            ' second escape gets well-formed text.
            Return Uri.EscapeDataString(System.Text.Encoding.UTF8.GetString(System.Text.Encoding.UTF8.GetBytes(Words)))
        End Try
    End Function

    ''' <summary>The template taken as an address of a searchable destination, the
    ''' placeholder being disguised for the parsing only; nothing when the template is
    ''' not an <c>http(s)</c> address with a host.</summary>
    Private Shared Function Parsed(Template As String) As Uri
        Dim Text As String = If(Template, "").Trim()
        If Text = "" Then Return Nothing
        Dim Address As Uri = Nothing
        ' Each placeholder spelling becomes a single letter so the parse sees an ordinary
        ' address. A placeholder inside the path therefore shows up as "x" in the returned
        ' path.
        If Not Uri.TryCreate(PlaceholderForms.Replace(Text, Function(M) "x"), UriKind.Absolute, Address) Then Return Nothing
        If (Address.Scheme <> Uri.UriSchemeHttp AndAlso
            Address.Scheme <> Uri.UriSchemeHttps) OrElse
           Address.Host = "" Then Return Nothing
        Return Address
    End Function

    ''' <summary>The value of the named parameter of the query part, accepting the
    ''' name in its raw or its percent-decoded form; nothing when the parameter is
    ''' absent. A name without an equal sign yields the empty string.</summary>
    Private Shared Function QueryValue(Query As String, Name As String) As String
        Dim Text As String = If(Query, "")
        Dim Cut As Integer = Text.IndexOf("#"c)
        If Cut >= 0 Then Text = Text.Substring(0, Cut)
        ' Uri.Query keeps its leading "?".
        Text = Text.TrimStart("?"c)
        For Each Pair As String In Text.Split("&"c)
            Dim Eq As Integer = Pair.IndexOf("="c)
            ' Names are compared decoded and case-insensitively.
            If String.Equals(Unescaped(If(Eq >= 0, Pair.Substring(0, Eq), Pair)), Name,
                             StringComparison.OrdinalIgnoreCase) Then
                ' Only the value reads "+" as a space, so a literal plus in a value must
                ' arrive as %2B.
                Return If(Eq >= 0, Unescaped(Pair.Substring(Eq + 1).Replace("+"c, " "c)), "")
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The percent-decoded form; a plus sign is not read as a space here.</summary>
    Private Shared Function Unescaped(Text As String) As String
        Return Uri.UnescapeDataString(If(Text, ""))
    End Function

    ''' <summary>The key a host name is matched by, upper or lower case and a leading
    ''' "www." ignored.</summary>
    Private Shared Function HostKey(Host As String) As String
        Dim Text As String = If(Host, "").Trim().ToLowerInvariant()
        If Text.StartsWith("www.", StringComparison.Ordinal) Then Text = Text.Substring(4)
        Return Text
    End Function

    ''' <summary>Whether a host is the named base or one of its subdomains.</summary>
    Private Shared Function UnderHost(Host As String, Base As String) As Boolean
        ' The comparison is case-sensitive, so the host must already be lower case, as it is
        ' at the call site.
        Return Host = Base OrElse Host.EndsWith("." & Base, StringComparison.Ordinal)
    End Function

    ''' <summary>The Google host recognition: a "google" label followed by a top-level
    ''' domain, or by a short country tag forming a second-level domain.</summary>
    Private Shared Function IsGoogleHost(Host As String) As Boolean
        Dim Part As String() = (If(Host, "")).ToLowerInvariant().Split("."c)
        ' "google" is never taken as the last label. For example, "mail.google.com" and
        ' "google.co.uk" match, while "google.example.org" does not.
        For I As Integer = 0 To Part.Length - 2
            If Part(I) = "google" Then
                Dim After As Integer = Part.Length - I - 1
                If After = 1 Then Return True
                If After = 2 AndAlso Array.IndexOf(SecondLevel, Part(I + 1)) >= 0 Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Whether the text begins with the word, case ignored.</summary>
    Private Shared Function StartsWithWord(Text As String, Word As String) As Boolean
        Return Text.StartsWith(Word, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
