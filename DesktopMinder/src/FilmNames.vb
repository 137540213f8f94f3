Imports System.IO
Imports System.Text.RegularExpressions
Imports FenreVel
Imports Microsoft.Win32

''' <summary>
''' Knows what a film file's name means, so that the name can be tidied.
''' 'The.Example.2020.2160p.AAC2.0.10bit.WEBRip.x265-GalaxyRG265.mp4' holds
''' its title, year and resolution, and this turns it back out in a chosen
''' style, such as 'Example, The (2020) [2160p].mp4'. The styles are kept in
''' the Windows registry through FenreVel's SystemRegistry.
''' </summary>
Public NotInheritable Class FilmNames

    ''' <summary>
    ''' Stands in for the dots of initials while the other dots become spaces.
    ''' </summary>
    Private Const Held As Char = ChrW(1)

    ''' <summary>
    ''' What this program calls the genres a film may be given.
    ''' </summary>
    Public Shared ReadOnly Genres() As String = {"Action", "Adventure", "Animation", "Biography",
        "Comedy", "Crime", "Documentary", "Drama", "Family", "Fantasy", "History", "Horror", "Musical",
        "Mystery", "Romance", "Science Fiction", "Superheroes", "Thriller", "War", "Western"}

    ''' <summary>
    ''' Release, encode, quality and site words that end the title part of a
    ''' release name.
    ''' </summary>
    Private Shared ReadOnly Junk As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
        {
            "x264", "x265", "h264", "h265", "h.264", "h.265", "hevc", "avc", "av1", "xvid", "divx",
            "10bit", "8bit", "12bit", "hdr", "hdr10", "hdr10+", "dv", "dolby", "vision", "sdr",
            "webrip", "web-dl", "webdl", "web", "bluray", "blu-ray", "brrip", "bdrip", "hdrip", "dvdrip",
            "dvd", "hdtv", "pdtv", "cam", "hdcam", "ts", "telesync", "tc", "r5",
            "remux", "uhd", "4k", "aac", "aac2", "ac3", "dts", "dts-hd", "ddp", "ddp5", "dd5",
            "truehd", "atmos", "eac3", "mp3", "flac", "opus", "2ch", "6ch", "8ch", "5.1", "7.1", "2.0",
            "multi", "dual", "dubbed", "subbed", "esub", "esubs", "subs",
            "yify", "yts", "yts.mx", "yts.am", "yts.lt", "rarbg", "psa", "galaxyrg", "galaxyrg265",
            "mrn", "jyk", "amzn", "nf", "dsnp", "hmax", "atvp",
            "proper", "repack", "rerip", "extended", "unrated", "remastered",
            "directors", "cut", "theatrical", "imax", "limited", "internal",
            "www", "com", "org", "net",
            "mkv", "mp4", "avi"
            }

    ''' <summary>
    ''' Of the Junk words, those that on their own mark a name as a release
    ''' name, since no title would hold them.
    ''' </summary>
    Private Shared ReadOnly Telling As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
        {
            "x264", "x265", "h264", "h265", "hevc", "xvid", "divx", "10bit", "8bit",
            "webrip", "webdl", "bluray", "brrip", "bdrip", "hdrip", "dvdrip", "hdtv", "remux",
            "aac", "ac3", "dts", "ddp", "truehd", "eac3", "6ch", "8ch",
            "yify", "yts", "rarbg", "psa", "galaxyrg", "amzn", "dsnp", "hmax", "atvp",
            "repack", "rerip"
            }

    ''' <summary>
    ''' A season and episode, as software writes them into a name.
    ''' </summary>
    Private Shared ReadOnly EpisodeMark As Regex = New Regex(
        "(?<![A-Za-z0-9])S(\d{1,2})E(\d{1,3})(?![0-9A-Za-z])", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The small words kept lower case in a title - except where first or last.
    ''' </summary>
    Private Shared ReadOnly Minor As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
        {
            "a", "an", "and", "as", "at", "but", "by", "for", "from", "in", "nor", "of", "on", "or", "per",
            "so", "the", "to", "up", "via", "vs", "with", "yet"
            }

    ''' <summary>
    ''' Every member is Shared, so no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' How a film's name comes out when tidied.
    ''' </summary>
    Public Class Style

        ''' <summary>
        ''' True if the year comes first - '(1978) The Competition.mkv' - and
        ''' false if it comes afterwards.
        ''' </summary>
        Public YearFirst As Boolean

        ''' <summary>
        ''' True keeps the resolution with the name - 'The Competition [1080p].mkv'.
        ''' </summary>
        Public WithResolution As Boolean

        ''' <summary>
        ''' True moves a leading The/A/An to the end - 'The Competition' is
        ''' filed as 'Competition, The'.
        ''' </summary>
        Public ArticleLast As Boolean

        Private Const KeyYearFirst As String = "FilmYearFirst"
        Private Const KeyResolution As String = "FilmResolution"
        Private Const KeyArticle As String = "FilmArticleLast"

        ''' <summary>
        ''' The defaults.
        ''' </summary>
        Public Sub New()
            YearFirst = False
            WithResolution = True
            ArticleLast = True
        End Sub

        ''' <summary>
        ''' The styles kept, or the defaults when nothing is kept yet.
        ''' </summary>
        Public Shared Function Kept() As Style
            ' Starting from the defaults means a registry failure, even part way through, still
            ' gives a whole style; each default below matches the one New sets.
            Dim Got = new Style

            Try
                using Box = new SystemRegistry("", Nothing)
                    Got.YearFirst           = Box.BoolValue(KeyYearFirst, false)
                    Got.WithResolution      = Box.BoolValue(KeyResolution, true)
                    Got.ArticleLast         = Box.BoolValue(KeyArticle, true)
                End Using
            Catch ex As Exception
            End Try

            Return Got
        End Function

        ''' <summary>
        ''' Keeps these styles in the registry.
        ''' </summary>
        Public Sub Keep()
            ' A failure to write is ignored, and the styles in memory stay as they are.
            Try
                using Box = new SystemRegistry("", Nothing)
                    Box.SetValue(KeyYearFirst, YearFirst)
                    Box.SetValue(KeyResolution, WithResolution)
                    Box.SetValue(KeyArticle, ArticleLast)
                End Using
            Catch ex As Exception
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' What a film's name says, once it has been unpicked.
    ''' </summary>
    Public Structure Guess

        ''' <summary>
        ''' The film's name, with no year, season, episode nor resolution in it.
        ''' </summary>
        Public Title As String

        ''' <summary>
        ''' The year the film came out, or 0 when no year comes in its name.
        ''' </summary>
        Public Year As Integer

        ''' <summary>
        ''' The resolution from its name - '1080p' - or '' when there is none.
        ''' </summary>
        Public Resolution As String

        ''' <summary>
        ''' The season from its name, or 0 when there is none.
        ''' </summary>
        Public Season As Integer

        ''' <summary>
        ''' The episode from its name, or 0 when there is none.
        ''' </summary>
        Public Episode As Integer

        ''' <summary>
        ''' True when the name spoke of a season and episode.
        ''' </summary>
        Public IsEpisode As Boolean

    End Structure

    ''' <summary>
    ''' True when a title looks like a release file's name rather than a plain
    ''' film name; false when it holds nothing that marks it so.
    ''' </summary>
    Public Shared Function Suspect(Title As String) As Boolean
        Dim Face As String = If(Title, "").Trim
        Dim Said As String
        Dim Appeared As Integer = 0

        ' An empty or Nothing title is never suspect.
        If Face = "" Then Return False
        'A | holds nothing of a title, and no real name has one.
        If Face.Contains("|"c) Then Return True
        'So does a website name.
        If Regex.IsMatch(Face, "(^|\W)www\.|\.(com|net|org|mx|am|lt|to|cc|info|biz|tv|me)(\W|$)", RegexOptions.IgnoreCase) Then Return True
        'So does a resolution.
        If Regex.IsMatch(Face, "(?<!\d)\d{3,4}(p|i)(?!\w)", RegexOptions.IgnoreCase) Then Return True

        'One release word may belong to a title; a telling word, or two release
        'words, mark a release name.
        For Each Said In Regex.Split(Face, "[\s._\-\[\]\(\)]+")
            ' A separator at the start or end of the title leaves an empty piece.
            If Said = "" then continue for
            if Junk.Contains(Said) = false then continue for
            If Telling.Contains(Said) = true
                Return True
            End If

            ' Each appearance counts, so 'Dual Cut' marks a release name while 'The Cut' does not.
            Appeared += 1
        Next

        'All in all, enough to be worth a look.
        Return Appeared >= 2

    End Function

    ''' <summary>
    ''' The year, resolution, season, episode and title in a full path's file
    ''' name, or as much of it as the name says of these.
    ''' </summary>
    Public Shared Function Parsed(FullPath As String) As Guess
        Dim Out As Guess = New Guess
        Dim Real As String = ""
        Dim Working As String
        Dim NameLed As Boolean
        Dim Spoken As MatchCollection
        Dim Took As Integer
        Dim Start As Integer
        Dim Resolved As Match
        Dim Pieces As Match
        Dim Said As String
        Dim After As String

        Out.Title = ""
        Out.Year = 0
        Out.Resolution = ""
        Out.Season = 0
        Out.Episode = 0
        Out.IsEpisode = false

        try
            Real = Path.GetFileNameWithoutExtension(FullPath)
        Catch ex As Exception
        End Try
        Real = If(Real, "").Trim
        If Real = "" Then Return Out

        'Initials such as 'S.W.A.T.' keep their dots, held aside while the other dots become spaces.
        Working = Regex.Replace(Real, "\b(?:[A-Za-z]\.){2,}",
            Function(M As Match) M.Value.Replace("."c, Held) & " ")

        Working = Working.Replace("."c, " "c).Replace("_"c, " "c)
        ' This must be tested before the next line blanks out the brackets, since after it '(2020)
        ' Example' and '2020 Example' can no longer be told apart.
        NameLed = Regex.IsMatch(Working, "^\s*[\(\[]\s*(18[89]\d|19\d\d|20\d\d)\s*[\)\]]")
        Working = Regex.Replace(Working, "[\[\]\(\)\{\}]", " ")
        ' Spaces are collapsed before the year is looked for, because Start and the year matches
        ' index into this final Working; changing Working after that would put those indexes out
        ' of step.
        Working = Regex.Replace(Working, "\s+", " ").Trim

        'The last year in the name is taken - '2001 A Space Odyssey 1968' - or
        'the first when the name starts with a bracketed year; the title is
        'what stands before it.
        Spoken = Regex.Matches(Working, "(?<!\d)(18[89]\d|19\d\d|20\d\d)(?!\d)")
        ' -1 means no year was taken; Start is only 0 or more when one was, so Spoken is never
        ' empty where Start is used.
        Start = -1

        If Spoken.Count > 0 Then
            Dim YearSpoken As Match = If(NameLed, Spoken(0), Spoken(Spoken.Count - 1))

            'A year alone, with nothing of a title after it, is the title itself - '1917'.
            If NameLed = false     AndAlso      Spoken.Count = 1 AndAlso YearSpoken.Index = 0 _
               AndAlso TitleAfter(Working, YearSpoken) = "" Then YearSpoken = Nothing

            If YearSpoken IsNot Nothing
                ' The match is four digits, so the parse cannot fail.
                Integer.TryParse(YearSpoken.Value, Out.Year)
                Start = YearSpoken.Index
                Took = YearSpoken.Length
            End If
        End If

        ' Only the first resolution in the name counts; '2160P' is kept as '2160p'.
        Resolved = Regex.Match(Working, "(?<!\d)(\d{3,4})(p|i)(?!\w)", RegexOptions.IgnoreCase)
        If Resolved.Success Then
            Out.Resolution = Resolved.Groups(1).Value & Resolved.Groups(2).Value.ToLowerInvariant
        End If

        'The title comes before the year.
        If Start > 0 Then
            Said = Working.Substring(0, Start)
        ElseIf Start = 0 Then
            'A name led by its year has its title after it.
            Said = TitleAfter(Working, If(NameLed, Spoken(0), Spoken(Spoken.Count - 1)))

        Else 'With no year, the whole name is worked on.
            Said = Working
        End If

        Said = Cut(Said)

        'An episode's title is what goes with its season and episode mark -
        ''S03E11' - rather than what stands before the year.
        After = ""
        ' The whole working name is searched for the mark, and when one is found its title
        ' replaces what was taken from before the year.
        If TryEpisode(Working, Out.Season, Out.Episode, After) = True
            Out.IsEpisode = True

            'A year after the episode's title is cut off with what follows it.
            Pieces = Regex.Match(After, "(?<!\d)(18[89]\d|19\d\d|20\d\d)(?!\d)")
            ' A year at the very start of the episode's title is kept, since cutting there would
            ' leave nothing; 'Pilot 2019 1080p' becomes 'Pilot '.
            If Pieces.Success = true andalso Pieces.Index > 0
                After = After.Substring(0, Pieces.Index)
            End If
            Said = Cut(After)
        End If

        'A dash or bar left at the end of the title goes.
        Said = Regex.Replace(Said, "\s*[-" & ChrW(&H2013) & ChrW(&H2014) & "|]\s*$", "")
        ' Initials get their dots back only after Cut and the dash trimming, so 'S.W.A.T.' stays
        ' one word through them and is never split at its dots.
        Said = Said.Replace(Held, "."c)
        Said = Regex.Replace(Said, "\s+", " ").Trim
        Out.Title = Cased(Said)

        'Cutting may leave nothing of a title; then the whole name is used.
        If Out.Title = ""
            ' Only the dots of the file name become spaces here; underscores and brackets stay.
            Out.Title = Cased(Real.Replace(".", " ")) ' Name uses '.' as a space.
        End If

        Return Out
    End Function

    ''' <summary>
    ''' True where a name holds a season and episode mark, giving these and,
    ''' in After, the episode's title from what follows the mark - or from
    ''' what comes before it when nothing follows; False where there is no mark.
    ''' </summary>
    Public Shared Function TryEpisode(Said As String, ByRef Season As Integer, ByRef Episode As Integer, ByRef After As String) As Boolean
        Dim Spoken As Match

        Season = 0
        Episode = 0
        After = ""

        Spoken = EpisodeMark.Match(If(Said, ""))
        If Spoken.Success = False Then Return False

        ' Each group is one to three digits, so Parse cannot fail or overflow.
        Season = Integer.Parse(Spoken.Groups(1).Value)
        Episode = Integer.Parse(Spoken.Groups(2).Value)
        'What follows the mark is the episode's title.
        After = Said.Substring(Spoken.Index + Spoken.Length).TrimStart(" "c, "-"c, "_"c, ":"c, "."c, ","c).TrimEnd

        'Nothing after the mark: what stands before it is used instead.
        If After = "" then After = Said.Substring(0, Spoken.Index).Trim(" "c, "-"c, "_"c, ":"c, ","c)
        Return True
    End Function

    ''' <summary>
    ''' Everything in the working filename after the year, cut down and filtered.
    ''' </summary>
    Private Shared Function TitleAfter(Working As String, Year As Match) As String

        ' For '1917' nothing follows the year, so this gives '' and the year is taken as the
        ' title.
        Return Cut(Working.Substring(Year.Index + Year.Length).TrimStart(" "c, "-"c, "_"c, ":"c)).Trim
    End Function

    ''' <summary>
    ''' The words of a title, up to the first resolution or release word.
    ''' </summary>
    Private Shared Function Cut(Said As String) As String
        Dim Worked As String() = Said.Split(" "c)
        Dim Kept As List(Of String) = new List (Of String)
        Dim Part As String
        Dim Place As Integer = -1

        For Each TitleWord As String In Worked
            Place += 1

            'Doubled spaces leave empty words.
            If TitleWord = "" then continue for

            ' Dashes and commas are trimmed only for matching; the word is kept as written.
            Part = TitleWord.Trim("-"c, ","c)

            'A resolution, a telling word, or a release word with more release words after it ends the title.
            If Regex.IsMatch(Part, "^\d{3,4}(p|i)$", RegexOptions.IgnoreCase) = true OrElse Telling.Contains(Part) = true OrElse
                (Junk.Contains(Part) = true AndAlso Worked.Skip(Place + 1).Any(Function(W As String) Junk.Contains(W.Trim("-"c, ","c)) OrElse
                    Regex.IsMatch(W.Trim("-"c, ","c), "^\d{3,4}(p|i)$", RegexOptions.IgnoreCase))) Then Exit For

            'So does a hyphened word with a release word among its parts - 'x265-GalaxyRG'.
            if Part.Contains("-"c) = true then

                ' 'x265-GalaxyRG265' splits into 'x265' and 'GalaxyRG265' and ends the title,
                ' while 'Spider-Man' holds no release word and is kept.
                Dim Shortest = Part.Split("-"c)

                If Shortest.Any(Function(Piece As String) Junk.Contains(Piece)) Then Exit For

            End If

            Kept.Add(TitleWord)
        Next

        Return String.Join(" ", Kept)
    End Function

    ''' <summary>
    ''' The title sent back with its small words kept lower case and the first
    ''' letter capitalised in every other word.
    ''' </summary>
    Public Shared Function Cased(Title As String) As String
        Dim Ordered As String() = Regex.Replace(If(Title, ""), "\s+", " ").Trim.Split(" "c)
        Dim Worded As String

        'An empty title stays empty.
        If Ordered(0) = "" then return ""

        For Word = 0 To Ordered.Length - 1

            ' Every word is lower-cased first, so capitals inside a word are not kept: 'NASA'
            ' comes out as 'Nasa'.
            Worded = Ordered(Word).ToLowerInvariant

            if Worded = "" then continue for

            'Initials are written in capitals.
            if Regex.IsMatch(Worded,"^(?:[a-z]\.)+$") = true

                Ordered(Word) = Worded.ToUpperInvariant
                continue for
            End If

            'The first and last words, and all but the small words, are capitalised.
            if Word = 0 or Word = Ordered.Length - 1 orelse Minor.Contains(Worded) = false

                'The first letter or digit is the one capitalised.
                Dim Letter = 0
                ' Leading marks are stepped over, so '(example' becomes '(Example'; a word
                ' starting with a digit, such as '2nd', stays as it is.
                Do until Letter >= Worded.Length OrElse Char.IsLetterOrDigit(Worded(Letter))
                    Letter += 1
                Loop

                If Letter < Worded.Length Then
                    Worded = Worded.Substring(0, Letter) & Char.ToUpperInvariant(Worded(Letter)) & Worded.Substring(Letter + 1)
                end if
            End If

            Ordered(Word) = Worded

        Next

        Return String.Join(" ", Ordered)
    End Function

    ''' <summary>
    ''' A film's name with a leading article moved to the end - 'The Example'
    ''' filed as 'Example, The'; a name not starting with an article goes as given.
    ''' </summary>
    Public Shared Function ArticleMoved(Title As String) As String
        ' The article must have something after it, so 'The' alone is returned unchanged; 'the
        ' example' becomes 'example, The', with only the article cased.
        Dim Spoken As Match = Regex.Match(If(Title, "").Trim, "^(The|An|A)\s+(\S.*)$", RegexOptions.IgnoreCase)
        Dim Said As String

        If Spoken.Success = false Then Return if(Title, "").Trim
        Said = Spoken.Groups(2).Value

        Return Said.Trim & ", " & Cased(Spoken.Groups(1).Value)
    End Function


    ''' <summary>
    ''' An article filed after the name brought back to the front of it - 'Example,
    ''' The' becomes 'The Example'; a name not ending with an article goes as given.
    ''' </summary>
    Public Shared Function ArticleRestored(Title As String) As String
        ' Both 'Example, The' and 'Example ,the' become 'The Example'.
        Dim Spoken As Match = Regex.Match(If(Title, "").Trim, "^(.*\S)\s*,\s*(The|An|A)$", RegexOptions.IgnoreCase)
        If Spoken.Success = false Then return if(Title, "").Trim

        Return Cased(Spoken.Groups(2).Value) & " " & Spoken.Groups(1).Value.Trim

    End Function

    ''' <summary>
    ''' A tidy file name built from the title, the year or the season and
    ''' episode, and the resolution, the way the style says - such as
    ''' 'Example, The (2020) [1080p].mkv' or '(S07E04) Example [720p].mkv'.
    ''' </summary>
    Public Shared Function Normal(Title As String, Year As Integer, Resolution As String,
                                  How As Style, Extension As String,
                                  Optional Series As Boolean = False, Optional Season As Integer = 0, Optional Episode As Integer = 0) As String
        Dim Filed As String
        Dim AlsoKept As String

        ' An article already filed last is brought to the front first, so ArticleMoved can find it
        ' and a name is never filed twice, and a style without ArticleLast gets 'The Example'
        ' back.
        Filed = ArticleRestored(Title)
        AlsoKept = TrackNames.Filed(Filed)
        ' An empty name here gives an empty result, which Renamed takes as nothing to rename.
        If AlsoKept = "" then return ""
        If How Is Nothing then How = new Style

        'A name ending in initials keeps the last one's full stop.
        If Regex.IsMatch(Filed, "(?:[A-Za-z]\.){2,}$") AndAlso AlsoKept.EndsWith(".") = false
            AlsoKept &= "."
        End If

        'A leading article goes to the end when the style asks for it.
        If How.ArticleLast Then AlsoKept = ArticleMoved(AlsoKept)

        'An episode is marked with its season and episode.
        If Series = True

            ' Season 7, episode 4 gives '(S07E04) '; a three-digit episode stays whole, as in
            ' 'S01E123'. A series never carries its year, and YearFirst has no effect on it.
            AlsoKept = "(S" & Season.ToString("00") & "E" & Episode.ToString("00") & ") " & AlsoKept

            'Anything else carries its year, when it has one.
        ElseIf Year > 0

            ' YearFirst gives '(2020) Example', and otherwise 'Example (2020)'.
            AlsoKept = If(How.YearFirst, "(" & Year & ") " & AlsoKept, AlsoKept & " (" & Year & ")")
        End If

        If How.WithResolution = true
            If If(Resolution, "").Trim <> "" then AlsoKept &= " [" & Resolution.Trim & "]"
        end if

        'Stray spaces go, and doubled full stops before the extension become one.
        Filed = Regex.Replace(AlsoKept, "\s+", " ").Trim
        ' Extension is expected to bring its own leading dot, so 'S.W.A.T.' and '.mkv' would give
        ' 'S.W.A.T..mkv', which this turns into 'S.W.A.T.mkv'. Any run of dots elsewhere in the
        ' name is cut to one as well.
        return Regex.Replace(Filed & Extension, "\.{2,}", ".")
    End Function

    ''' <summary>
    ''' Renames a file to the wanted name in its own folder, and tells the rest of
    ''' the program of the move; the new path, or '' when it could not be renamed.
    ''' </summary>
    Public Shared Function Renamed(FullPath As String, Wanted As String) As String
        Try
            If String.IsNullOrEmpty(Wanted) Then Return ""

            ' Any failure from here on, such as a root path whose folder is Nothing, ends in the
            ' outer handler and returns ''.
            Dim NewlyNamed As String = Path.Combine(Path.GetDirectoryName(FullPath), Wanted)

            'Already so named.
            If String.Equals(NewlyNamed, FullPath, StringComparison.Ordinal)
                Return FullPath
            End If

            'Another file or folder has the name already; a change of case alone is allowed.
            If String.Equals(NewlyNamed, FullPath, StringComparison.OrdinalIgnoreCase) = False _
                AndAlso (File.Exists(NewlyNamed) OrElse Directory.Exists(NewlyNamed)) Then Return ""


            ' FileChanges hears of the file before the move; Kept follows if the move fails, and
            ' Relocated only once it has succeeded.
            FileChanges.LettingGo(FullPath)
            try
                File.Move(FullPath, NewlyNamed)
            Catch ex As Exception
                FileChanges.Kept(FullPath)
                ' The rethrow reaches the outer handler, so a failed move also returns ''.
                Throw
            End Try
            AudioFacts.Forget(FullPath)
            FileChanges.Relocated(FullPath, NewlyNamed)

            Return NewlyNamed
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
