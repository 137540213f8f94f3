Imports System.Text.RegularExpressions

''' <summary>
''' Tidies featured-artist credits in a track's data: guests are taken out of the
''' Title, the Artist and Album Artist tags are split into names, and each name
''' is listed once, joined by '; '.
''' </summary>
Public Class ArtistCredits
    ''' <summary>
    ''' HardSplit splits at ';', so a string made by Join splits back into the same names.
    ''' </summary>
    Public Const Separator = "; "
    Private Const CreditWord As String = "(?:feat\.?|featuring|ft\.?|with|duet\s+with|w/)"
    ''' <summary>
    ''' Bare credits leave out "with", so a title like "Stay With Me" keeps its words. "With" counts
    ''' only inside brackets.
    ''' </summary>
    Private Const BareCreditWord As String = "(?:feat\.?|featuring|ft\.?|w/)"

    ' '(feat. X)', '[ft X]', '(with X)' and the like, in brackets.
    Private Shared ReadOnly Bracketed As New Regex(
        "\s*[\(\[\{]\s*" & CreditWord & "\s+([^\)\]\}]+?)\s*[\)\]\}]",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ' A bare 'feat. X' at the end of a title.
    Private Shared ReadOnly TitleTrailing As New Regex(
        "\s+" & BareCreditWord & "\s+(.+?)\s*$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ' A bare 'feat.' between names in an artist tag.
    Private Shared ReadOnly ArtistCreditSplit As New Regex(
        "\s+" & BareCreditWord & "\s+",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ' Separators that always divide names in a tag.
    Private Shared ReadOnly HardSplit As New Regex(
        "\s*(?:;|\|+|\\|\x00|\s/\s|//)\s*",
        RegexOptions.Compiled)

    ' Separators between names in a guest list.
    Private Shared ReadOnly ListSplit As New Regex(
        "\s*(?:,|&|\band\b|;|/)\s*",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Class Outcome
        Public Property Artist As String
        Public Property AlbumArtist As String
        ' The Title with the guest credits taken out.
        Public Property Title As String
        Public Property ArtistChanged As Boolean
        Public Property AlbumArtistChanged As Boolean
        Public Property TitleChanged As Boolean
        Public ReadOnly Property Changed As Boolean
            Get
                Return ArtistChanged OrElse AlbumArtistChanged OrElse TitleChanged
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds the tidied Artist, Album Artist and Title of a track, adding guests
    ''' named in the Title to the artists, and tells which of them changed.
    ''' </summary>
    Public Shared Function Normalize(Artists As IEnumerable(Of String), AlbumArtists As IEnumerable(Of String),
    Title As String) As Outcome
        Dim Result = New Outcome

        Dim ArtistList = New List(Of String)
        ' A Nothing list counts as empty.
        For Each a In If(Artists, Array.Empty(Of String))
            ArtistList.AddRange(SplitArtist(a))
        Next
        ' Guests credited in the Title join the artists.
        Dim CleanTitle = Title
        ' Title guests go after the tag's names, so the main artist stays first. Join drops names
        ' already listed, ignoring case.
        ArtistList.AddRange(GuestsFromTitle(Title, CleanTitle))
        Result.Artist = Join(ArtistList)
        ' A Nothing title stays Nothing rather than becoming "".
        Result.Title = If(Title Is Nothing, Nothing, CleanTitle)
        Result.TitleChanged = Title IsNot Nothing AndAlso Not String.Equals(CleanTitle, Title, StringComparison.Ordinal)
        ' This counts as unchanged only when the input was exactly one value equal to the result.
        ' For example, {"A", "B"} becoming "A; B" counts as changed.
        Result.ArtistChanged = Not SameAsSingle(Artists, Result.Artist)

        Dim AlbumArtistList = New List(Of String)
        For Each a In If(AlbumArtists, Array.Empty(Of String))
            AlbumArtistList.AddRange(SplitArtist(a))
        Next
        Result.AlbumArtist = Join(AlbumArtistList)
        Result.AlbumArtistChanged = Not SameAsSingle(AlbumArtists, Result.AlbumArtist)

        Return Result
    End Function

    Private Shared Function SameAsSingle(Values As IEnumerable(Of String), Wanted As String) As Boolean
        Dim v = If(Values, Array.Empty(Of String)).ToList()
        If String.IsNullOrEmpty(Wanted) Then
            ' An empty result is unchanged when the input was empty or all blank.
            Return v.Count = 0 OrElse v.All(Function(V2) String.IsNullOrWhiteSpace(V2))
        End If
        Return v.Count = 1 AndAlso String.Equals(v(0), Wanted, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The artist names in a raw tag: split at the hard separators, then at a
    ''' bare 'feat.', with bracketed guests added after the names of each part.
    ''' </summary>
    Public Shared Function SplitArtist(Raw As String) As List(Of String)
        Dim Names = New List(Of String)
        If String.IsNullOrWhiteSpace(Raw) Then Return Names
        ' A single '/' splits here only with spaces around it, so "AC/DC" stays one name.
        For Each part In HardSplit.Split(Raw)
            ' Bracketed guests are taken out and added after the main names.
            Dim Inner = New List(Of String)
            Dim Here = Bracketed.Match(part)
            Do While Here.Success
                Inner.AddRange(SplitList(Here.Groups(1).Value))
                ' Each pass removes the match and searches again from the start. The loop ends
                ' because the string gets shorter each time.
                part = part.Remove(Here.Index, Here.Length)
                Here = Bracketed.Match(part)
            Loop
            ' For example, "A feat. B (with C & D)" gives A, B, C, D.
            For Each name In ArtistCreditSplit.Split(part)
                Dim Clean = Tidy(name)
                If Clean.Length > 0 Then Names.Add(Clean)
            Next
            Names.AddRange(Inner)
        Next
        Return Names
    End Function

    ''' <summary>
    ''' The guests credited in a title, with <paramref name="CleanTitle"/> set to
    ''' the title without them. If nothing is left of the title, it stays as it was.
    ''' </summary>
    Public Shared Function GuestsFromTitle(Title As String, ByRef CleanTitle As String) As List(Of String)
        Dim Guests = New List(Of String)
        CleanTitle = Title
        If String.IsNullOrWhiteSpace(Title) Then Return Guests

        ' Every bracketed credit, wherever it stands.
        Dim Here = Bracketed.Match(CleanTitle)
        Do While Here.Success
            Guests.AddRange(SplitList(Here.Groups(1).Value))
            ' Removing the match also removes the spaces before the bracket.
            CleanTitle = CleanTitle.Remove(Here.Index, Here.Length)
            Here = Bracketed.Match(CleanTitle)
        Loop

        Dim TrailingMatch = TitleTrailing.Match(CleanTitle)
        If TrailingMatch.Success Then
            Guests.AddRange(SplitList(TrailingMatch.Groups(1).Value))
            ' Cutting at the match index drops the space before the credit too.
            CleanTitle = CleanTitle.Substring(0, TrailingMatch.Index)
        End If

        ' Collapse double spaces and drop a dash or colon left at the end.
        CleanTitle = Regex.Replace(CleanTitle, "\s{2,}", " ").Trim()
        ' For example, "Song - (feat. X)" becomes "Song -" after the bracket is removed, and then
        ' "Song".
        CleanTitle = CleanTitle.TrimEnd("-"c, "–"c, ":"c).Trim()
        ' A title that was only a credit, such as "(feat. X)", is kept as it was, but its guests
        ' are still returned.
        If CleanTitle.Length = 0 Then CleanTitle = Title
        Return Guests
    End Function

    ''' <summary>
    ''' A list of guests split at commas, '&amp;', 'and', ';' and '/', and tidied.
    ''' </summary>
    Private Shared Function SplitList(Text As String) As List(Of String)
        Dim Names = New List(Of String)
        For Each name In ListSplit.Split(Text)
            Dim Clean = Tidy(name)
            If Clean.Length > 0 Then Names.Add(Clean)
        Next
        Return Names
    End Function

    ''' <summary>
    ''' A name with underscores as spaces, brackets, commas and outer spaces
    ''' trimmed, and runs of spaces collapsed.
    ''' </summary>
    Private Shared Function Tidy(Name As String) As String
        If Name Is Nothing Then Return ""
        ' This strips stray brackets and commas left by unbalanced text, such as "(X" becoming
        ' "X".
        Return Regex.Replace(
            Name.Replace("_"c, " ").Trim().Trim("("c, ")"c, "["c, "]"c, "{"c, "}"c, " "c, ","c),
            "\s{2,}", " ").Trim()
    End Function

    ''' <summary>
    ''' The names joined by the separator, each listed once, ignoring case.
    ''' </summary>
    Public Shared Function Join(Names As IEnumerable(Of String)) As String
        Dim Seen = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Ordered = New List(Of String)
        For Each name In Names
            If String.IsNullOrWhiteSpace(name) Then Continue For
            ' The first spelling seen is kept. For example, "Abc" then "ABC" gives "Abc".
            If Seen.Add(name.Trim()) Then Ordered.Add(name.Trim())
        Next
        Return String.Join(Separator, Ordered)
    End Function
End Class
