' Starts playback of a film queue entry and loads lyrics for a track, both asynchronously. Each
' call bumps its own request counter (FilmAsk or LyricAsk) and keeps a copy, so when an await
' resumes after a newer call has started, the older one returns without changing state. A film
' that fails to load moves playback to the next entry. The file also declares the event delegates
' and the Crossings and Repeats enums.
Imports System.Net.Security
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports NAudio.CoreAudioApi.Interfaces
Imports TagLib.Id3v2
Imports TagLib.Mpeg
Imports TagLib.Ogg

Partial Public Class PlaylistBox
    Inherits UserControl


    Private Async Sub PlayFilm(ByVal Which As Integer, ByVal Track As String)
        Me.FilmAsk += 1
        Dim Stamp As Integer = Me.FilmAsk
        ' Resume_ is used once: it is copied and then zeroed, so a later play does not reuse the
        ' same offset.
        Dim [Resume] As Long = Me.Resume_
        Me.Resume_ = 0
        Me.FilmPending = True
        Me.HoldFilm = False

        If Not Me.Clock.Enabled Then Me.Clock.Start()

        If Me.FromTop Then
            Me.FromTop = False
        ElseIf Me.FilmResume IsNot Nothing Then
            Try
                ' A positive offset from FilmResume replaces Resume_. If the call throws or
                ' returns zero, Resume_ still applies.
                Dim Offset As Long = Await Me.FilmResume.Invoke(Track)

                If Offset > 0 Then [Resume] = Offset
            Catch

            End Try
        End If

        ' A newer PlayFilm call owns FilmPending, so this stale call leaves it alone.
        If Me.IsDisposed OrElse Stamp <> Me.FilmAsk Then Return
        If Me.At <> Which OrElse Which >= Me.Queue.Count OrElse Not String.Equals(Me.Queue(Which), Track, StringComparison.OrdinalIgnoreCase) Then
            Me.FilmPending = False
            Return
        End If

        Me.FilmPending = False

        Dim Player As MediaBox = Me.FilmVoice()
        ' HoldFilm was cleared at the start, so a pause requested while the film was pending shows
        ' up here.
        Dim Paused As Boolean = Me.HoldFilm

        If Player IsNot Nothing Then Player.AutoPlay = Not Paused
        Dim Found As Boolean = Player IsNot Nothing AndAlso Player.Present(Track)

        ' AutoPlay stays off only for the duration of Present.
        If Player IsNot Nothing Then Player.AutoPlay = True
        Me.HoldFilm = False

        If Not Found Then
            '  He couldn't load, so play the next one instead
            Me.OnFilm = False

            ' Passed counts consecutive load failures. With three entries that all fail from index
            ' 0, Passed goes to 1 and plays index 1, then to 2 and plays index 2, then stops
            ' because 3 is not less than 3.
            Me.Passed += 1

            If Me.Passed < Me.Queue.Count AndAlso Me.At + 1 < Me.Queue.Count Then
                Me.PlayAt(Me.At + 1)
            Else
                Me.Quiet()
            End If

            Return
        End If

        '  Start him at the saved spot
        If [Resume] > 0 Then Player.StartAt([Resume])

        '  He's driving, so set the film-related state
        Me.Passed = 0

        Me.OnFilm = True
        Me.FilmTrack = Track

        '  Start off uncertain about the runtime and end-fade
        Me.FilmLength = 0
        Me.Ending = False

        '  Reset the beat phase and restyle
        Me.BeatAt = Stopwatch.GetTimestamp()
        Me.Bar.Reset()

        Me.Apply()

        RaiseEvent FilmBegan(Track)

        ' Woke is raised only when playback actually starts, not when it opens paused.
        If Not Paused Then RaiseEvent Woke()
    End Sub


    Private Async Sub LoadWords(ByVal Track As String)
        '  This clears any line for the track playing, whether the lyrics
        '  have arrived Or Not
        Me.LyricAsk += 1
        Dim Stamp As Integer = Me.LyricAsk

        Me.Lyric = TrackWords.None
        Me.Bar.HasWords = False

        Me.ShowWords()

        Dim Extract As Func(Of String, TrackWords) = Me.Words

        ' Films never get lyrics, so Lyric stays None for them.
        If Extract IsNot Nothing AndAlso Not Playback.IsFilm(Track) Then
            Dim Text As TrackWords = TrackWords.None

            Try
                ' Extract runs on the thread pool. If it throws, the result is None.
                Text = Await Task.Run(Function() Extract.Invoke(Track))
            Catch

            End Try

            If Me.IsDisposed OrElse Stamp <> Me.LyricAsk Then Return

            '  Arriving late, after the track Is long past, has no effect
            Me.Lyric = If(Text, TrackWords.None)
            Me.Bar.HasWords = Me.WordsAvailable()
            Me.ShowWords()
        End If
    End Sub


    Public Delegate Sub Changed_EventHandler()
    Public Delegate Sub ContractAskedEventHandler()
    Public Delegate Sub ContractedEventHandler()

    Public Enum Crossings As Integer
        Never = 0
        Auto = 1
        Always = 2
    End Enum

    Public Delegate Sub ExpandAskedEventHandler()
    Public Delegate Sub ExpandedEventHandler()
    Public Delegate Sub FilmBeganEventHandler(ByVal Track As String)
    Public Delegate Sub FilmMadeEventHandler(ByVal Player As MediaBox)
    Public Delegate Sub FilmMovedEventHandler(ByVal Track As String, ByVal Position As Long, ByVal Length As Long)
    Public Delegate Sub FilmPutDownEventHandler(ByVal Track As String, ByVal Position As Long, ByVal Length As Long)

    Public Enum Repeats As Integer
        Off = 0
        One = 1
        All = 2
    End Enum

    Public Delegate Sub SettingsChangedEventHandler()
    Public Delegate Sub WokeEventHandler()


End Class
