Imports DesktopMinder
Imports Xunit

''' <summary>
''' The rules the track and film commands rest on: what a file's name says of a film or a track,
''' the standard names they are given, and when a film counts as watched or finished.
''' </summary>
Public Class NamesTests

    <Fact>
    Public Sub FilmNamesAreReadAndMadeStandard()
        ' Words after the resolution, such as source and codec, are left out of the title, and the
        ' dots become spaces.
        Dim Release = FilmNames.Parsed("/films/The.Competition.1980.1080p.BluRay.x264.mkv")
        Assert.Equal(("The Competition", 1980, "1080p", False), (Release.Title, Release.Year, Release.Resolution, Release.IsEpisode))
        ' S03E11 gives season 3 and episode 11 and marks the file as an episode, even though the
        ' dotted show name contains dots itself.
        Dim Episode = FilmNames.Parsed("/shows/S.W.A.T.S03E11.Vendetta.720p.mkv")
        Assert.Equal((3, 11, True, "720p"), (Episode.Season, Episode.Episode, Episode.IsEpisode, Episode.Resolution))
        ' A year in parentheses ahead of the title is still read as the year.
        Assert.Equal(1917, FilmNames.Parsed("/films/(1917) Intolerance.avi").Year)
        ' A name that is nothing but a year is kept as the title.
        Assert.Equal("1917", FilmNames.Parsed("/films/1917.mp4").Title)

        Dim Usual As New FilmNames.Style
        Assert.Equal("Competition, The (1980) [1080p].mkv", FilmNames.Normal("The Competition", 1980, "1080p", Usual, ".mkv"))
        Dim Plain As New FilmNames.Style With {.YearFirst = True, .WithResolution = False, .ArticleLast = False}
        ' With ArticleLast off, a title given as "Competition, The" is turned back to article
        ' first. With WithResolution off, the 1080p is dropped.
        Assert.Equal("(1980) The Competition.mkv", FilmNames.Normal("Competition, The", 1980, "1080p", Plain, ".mkv"))
        ' For an episode, the season and episode take the place of the year, and the title's
        ' trailing dot is dropped.
        Assert.Equal("(S03E11) S.W.A.T.mkv", FilmNames.Normal("S.W.A.T.", 2017, "", Plain, ".mkv", True, 3, 11))
        ' An empty title gives an empty name rather than a bare extension.
        Assert.Equal("", FilmNames.Normal("", 1980, "", Usual, ".mkv"))
        Assert.True(FilmNames.Suspect("Movie.2019.1080p.WEB-DL"))
        Assert.False(FilmNames.Suspect("The Cut"))
    End Sub

    <Fact>
    Public Sub TrackNamesAreGuessedAndFiled()
        ' The leading number becomes the track, "&" and "feat." split the artists, and the rest, "
        ' - Live" included, stays as the title.
        Dim Guess = TrackNames.Parsed("/music/09 - Ada & Bo feat. Cy - Song - Live.flac")
        Assert.Equal((9, "Song - Live"), (Guess.Track, Guess.Title))
        Assert.Equal({"Ada", "Bo", "Cy"}, Guess.Artists)
        ' A leading 1999 is not taken as a track number: the track is 0 and the whole name is the
        ' title.
        Dim Lone = TrackNames.Parsed("/music/1999 probability-driven.flac")
        Assert.Equal((0, "1999 probability-driven"), (Lone.Track, Lone.Title))
        Assert.Equal(7, TrackNames.Parsed("/music/[07] Seven.mp3").Track)
        ' Filed turns the colon into " -" and the slash into "-", and drops the trailing dots.
        Assert.Equal("Act 1 - Intro-Part 2", TrackNames.Filed("Act 1: Intro/Part 2..."))
    End Sub

    <Fact>
    Public Sub AnArtistWhoseNameBeginsWithFeatStaysWhole()
        ' "feat" at the start of a word that goes on is not taken as a separator.
        Assert.Equal({"Featherweight"}, TrackNames.Parsed("/music/03 - Featherweight - Song.flac").Artists)
    End Sub

    <Fact>
    Public Sub WatchingIsJudged()
        ' For a 7200-second film, the line falls between 6899 and 6900 seconds. 540 of 600 also
        ' counts, and a length of 0 never does.
        Assert.True(WatchRules.IsFinished(6900, 7200))
        Assert.False(WatchRules.IsFinished(6899, 7200))
        Assert.True(WatchRules.IsFinished(540, 600))
        Assert.False(WatchRules.IsFinished(10, 0))
        ' StartFor(3, 0) gives 0, StartFor(125, 0) gives 120, and StartFor(200, 100) gives 100.
        Assert.Equal({0L, 120L, 100L}, {WatchRules.StartFor(3, 0), WatchRules.StartFor(125, 0), WatchRules.StartFor(200, 100)})
    End Sub

End Class
