Option Strict On
Imports System.ComponentModel
Partial Public Class PlaylistBox
    Inherits UserControl

    Public Sub Play()

        If Queue.Count = 0 Then Return

        If At < 0 Then
            'Quiet: no current track, just take the top of the queue.
            PlayAt(0)
        ElseIf FilmPending Then
            ' A film still loading only has its hold lifted, and plays once it's ready.
            HoldFilm = False
        ElseIf OnFilm AndAlso Film IsNot Nothing Then
            'Something had paused it, so we're on track.
            Ending = False
            Film.Play()
            RaiseEvent Woke()
        ElseIf Wake Then
            ' A cued track, or an empty deck, is loaded fresh from the queue.
            If Cued OrElse Not Engine.HasFile(Side) Then
                Cued = False
                PlayAt(At)
            Else
                ' A paused deck resumes from level 0 and rises over Dip, mirroring the fade-out in
                ' Pause.
                If Engine.HasFile(Side) AndAlso Not Engine.IsPlaying(Side) Then
                    Engine.Level(Side, 0)
                    Engine.Play(Side)
                    Engine.Slide(Side, 1, Dip)
                Else
                    Engine.Play(Side)
                    If Hush.Enabled Then
                        Hush.Stop()
                        Engine.Slide(Side, 1, Dip)
                    End If
                End If
                ' Hush pauses the crossing deck too, so it must be restarted. While crossing,
                ' Ticks_Tick calls Schedule once the crossing ends.
                If Crossing_ Then Engine.Play(1 - Side)
                If Not Crossing_ Then Schedule()
                RaiseEvent Woke()
            End If
        End If
    End Sub


    Public Sub Toggle()
        If FilmPending Then
            If HoldFilm Then Play() Else Pause()
        ElseIf OnFilm Then
            If IsPlaying Then Pause() Else Play()
        ElseIf Wake Then
            ' A running Hush means a pause is still fading. Toggling cancels it and fades back up,
            ' instead of pausing or restarting.
            If Hush.Enabled Then
                Hush.Stop()
                Engine.Slide(Side, 1, Dip)
                If Not Crossing_ Then Schedule()
            Else
                If Engine.IsPlaying(Side) Then Pause() Else Play()
            End If
        End If
    End Sub

    Public Sub Pause()
        'The user turns away mid-track. We dim, then pause the engine once
        'it's quiet.
        If FilmPending Then
            HoldFilm = True
        ElseIf OnFilm Then
            If Film IsNot Nothing AndAlso Film.IsPlaying Then
                Film.Pause()
                ' Report where the film was paused, so the host can record where it was left.
                RaiseEvent FilmMoved(FilmTrack, Film.Position, Film.Length)
            End If
        ElseIf Engine IsNot Nothing AndAlso Engine.IsPlaying(Side) _
                AndAlso Not Hush.Enabled Then
            'Fade any crossing with us, and stop the cue and rest.
            Engine.Slide(Side, 0, Dip)
            If Crossing_ Then Engine.Slide(1 - Side, 0, Dip)
            Cue.Stop()
            Rest.Stop()
            ' This is Dip plus 60, so 360 ms. The engine pauses only after the 300 ms fade-out has
            ' finished; pausing earlier would cut the sound off at part level.
            Hush.Interval = Dip + 60
            Hush.Start()
        End If
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property NextCued() As Boolean
        Get
            Return Cue.Enabled
        End Get
    End Property

    Private WithEvents Hush As New Timer

    Private Sub Hush_Tick(ByVal sender As Object, ByVal e As EventArgs) _
            Handles Hush.Tick
        Hush.Stop()
        If Engine IsNot Nothing Then
            Engine.Pause(Side)
            If Crossing_ Then Engine.Pause(1 - Side)
        End If
    End Sub

    Public Sub Ahead()
        'Skip up to the next track, wrapping only when the whole list repeats.
        Dim N As Integer = At + 1
        ' Wrap to the top only under Repeat All. Repeat One doesn't hold a manual skip. With a
        ' single track under Repeat All, N comes back to At and the track restarts.
        If N >= Queue.Count Then N = If(Repeat = Repeats.All AndAlso Queue.Count > 0, 0, -1)
        If N < 0 Then
            Quiet()
        ElseIf N = At Then
            PlayAt(At)
        Else
            GoTo_(N)
        End If
    End Sub

    <DefaultValue(0)>
    Public Property Repeat() As Repeats
        Get
            Return _Repeat
        End Get
        Set(ByVal value As Repeats)
            _Repeat = value
            Bar.Looping = CInt(value)
            ' The following track may change with the mode, so read ahead again.
            Prefetch()
        End Set
    End Property

    Private Function Following(From As Integer) As Integer
        If Queue.Count = 0 Then Return -1
        ' Repeat One returns the same index, but only for a valid From.
        If Repeat = Repeats.One AndAlso From >= 0 AndAlso From < Queue.Count Then Return From
        If From + 1 < Queue.Count Then Return From + 1
        If Repeat = Repeats.All Then Return 0
        Return -1
    End Function

    Private Sub Bar_Looped() Handles Bar.Looped
        ' This cycles the three modes 0 to 1 to 2 and back to 0.
        Chosen(CType((CInt(Repeat) + 1) Mod 3, Repeats))
    End Sub

    Private Sub Chosen(Wanted As Repeats)
        Repeat = Wanted
        RaiseEvent SettingsChanged()
    End Sub

    Private Sub Bar_Emptied() Handles Bar.Emptied
        ' Out-of-range selections don't count. With none in range, the whole list is cleared.
        If SelectedRows.Any(Function(R) R >= 0 AndAlso R < Queue.Count) Then
            RemoveSelected()
        Else
            Clear()
        End If
    End Sub


    Public Sub Back()
        If Wake Then
            Dim Gone As Long = If(OnFilm AndAlso Film IsNot Nothing, Film.Position, Engine.Position(Side))
            ' Within the first 3000 ms, go to the previous track; later, restart the current one.
            ' The first track always restarts.
            If At > 0 AndAlso Gone < 3000 Then
                PlayAt(At - 1)
            ElseIf At >= 0 Then
                SeekTo(0)
            End If
        End If
    End Sub

    Public Sub Quiet()
        'We've played what we had. Drop the engine out without the fade
        'that Pause-soften would give.
        Stopping(Silent:=False)
        LetGoOfReadAhead()
        At = -1
        Passed = 0
        Bar.Reset()
        Redraw()
        LyricAsk += 1
        Lyric = TrackWords.None
        Bar.HasWords = False
        ShowWords()
    End Sub

    Private Sub LetGoOfReadAhead()
        ' Work on a local copy of the task. The wait is capped at 5 s, and a faulted task's
        ' exception is swallowed so shutdown still goes ahead.
        Dim Task = Ahead_
        If Task Is Nothing Then Return
        If Not Task.IsCompleted Then
            Try
                Task.Wait(5000)
            Catch ex As Exception
            End Try
        End If

        Ahead_ = Nothing
        AheadFor = ""
        Try
            If Engine IsNot Nothing Then
                ' Both decks are stopped, not only Side.
                Engine.Stop_(0)
                Engine.Stop_(1)
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub Stopping(Optional Silent As Boolean = False)
        'We're about to move off the current track, by hand, by the clock,
        'or because the list emptied. Stop every clock and park the engine,
        'one track and one crossing on the two decks. Either way everything
        'pending for that track is now stale and should be ignored.
        FilmAsk += 1
        FilmPending = False
        If OnFilm Then
            Try
                If Film IsNot Nothing Then
                    ' Leave full screen before the film is put down.
                    If Film.IsFullScreen Then Film.FullScreen()
                    ' Fall back to the stored FilmLength when the film reports no length.
                    Dim Whole As Long = If(Film.Length > 0, Film.Length, FilmLength)
                    ' An ended film reports the whole length as its point, so it reads as
                    ' finished.
                    Dim Point As Long = If(Film.HasEnded, Whole, Film.Position)
                    Try
                        If Not Silent Then RaiseEvent FilmPutDown(FilmTrack, Point, Whole)
                    Finally
                        'Put it down however the save went.
                        Film.Quiet()
                    End Try
                End If
            Catch ex As Exception
            End Try
            OnFilm = False
            ShowFilm(False)
            Bar.Steps = False
            Bar.Caption = ""
        End If

        Ticks.Stop()
        Cue.Stop()
        Rest.Stop()
        Hush.Stop()
        Crossing_ = False
        Going = -1
        If Engine IsNot Nothing Then
            ' Both decks are silenced and stopped, since a crossing may have the spare deck
            ' sounding.
            Engine.Level(0, 0) : Engine.Level(1, 0)
            Engine.Stop_(0) : Engine.Stop_(1)
        End If
    End Sub

    Private Sub Engine_Ended(ByVal Deck As Integer) Handles Engine.Ended
        Try
            ' BeginInvoke needs a live handle. The queued work runs on the UI thread, where the
            ' timers and decks are handled.
            If IsDisposed OrElse Not IsHandleCreated Then Return
            If OnFilm Then Return
            ' Only the current deck's end counts. The outgoing deck ending during a crossing is
            ' ignored.
            If Deck <> Side Then Return
            BeginInvoke(Sub()
                            ' The new deck ended before the crossing finished, for a track shorter
                            ' than the join. Stop the outgoing deck before moving on, so it
                            ' doesn't keep sounding.
                            If Crossing_ Then
                                Ticks.Stop()
                                Crossing_ = False
                                If Engine IsNot Nothing AndAlso Going >= 0 Then _
                                    Engine.Stop_(Going)
                                Going = -1
                            End If
                            Finished()
                        End Sub)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Finished()

        'We've reached the end of the current track, so it's time to jump
        ' to the next track in the play list.

        If _Solo AndAlso OnFilm Then Exit Sub

        Dim Next_Song As Integer = Following(At)
        If Next_Song < 0 Then
            Quiet()
        ElseIf Gap > 0 Then
            ' Gap is in seconds. For example, Join -1.5 gives 1500 ms. Timer intervals must be at
            ' least 1.
            Rest.Interval = CInt(Math.Max(1, Gap * 1000))
            Rest.Start()
        Else
            Onward(Next_Song)
        End If
    End Sub

    Private Sub Onward(ByVal Which As Integer)
        If Which < 0 OrElse Which >= Queue.Count Then
            Quiet()
        ElseIf Which = At Then
            FromTop = FilmAt(At)
            PlayAt(At)
        Else
            GoTo_(Which)
        End If
    End Sub

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) _
        Handles Clock.Tick

        Report()
    End Sub

    Private Sub Report()
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Return

            If OnFilm Then
                ReportFilm()
                Exit Sub
            End If

            If Engine Is Nothing Then Return
            If At < 0 Then
                Bar.Show_(False, 0, 0)
            Else
                Bar.Show_(Engine.IsPlaying(Side), Engine.Position(Side), Engine.Length(Side))

                'And if we're showing words on the deck, then give the
                'current line or chapter marker a highlight.

                If LyricsOn AndAlso Lyric.IsTimed Then _
                        Sing(Engine.Position(Side))
            End If
        Catch ex As Exception
        End Try
    End Sub


    <DefaultValue(Crossings.Auto)>
    Public Property Fades() As Crossings
        Get
            Return _Fades
        End Get
        Set(ByVal value As Crossings)
            _Fades = value
            Shown_()
        End Set
    End Property

    <DefaultValue(0.0R)>
    Public Property Join() As Double
        Get
            Return _Join
        End Get
        Set(ByVal value As Double)
            ' Clamped to -2 through 2 seconds. Negative values are a gap and positive values an
            ' overlap.
            _Join = Math.Max(-2, Math.Min(2, value))
            Shown_()
        End Set
    End Property

    Private Sub Shown_()
        'Show the settings on the host's controls.
        If Not Quiet_ Then
            Quiet_ = True
            Try
                Never_.Checked = _Fades = Crossings.Never
                Auto_.Checked = _Fades = Crossings.Auto
                Always_.Checked = _Fades = Crossings.Always
                ' The slider counts quarter seconds. For example, Join 1.25 gives 5, and -2
                ' through 2 maps to -8 through 8 before clamping to the slider's range.
                Dim L As Integer = CInt(_Join * 4)
                Slider.Value = Math.Max(Slider.Minimum, Math.Min(Slider.Maximum, L))
                Told_()
            Catch ex As Exception
            Finally
                Quiet_ = False
            End Try
        End If
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Genres() As Func(Of String, String)

    Private Sub Leveled()
        Try
            If IsDisposed Then Return
            Apply()
        Catch ex As Exception
        End Try
    End Sub


    Private WithEvents Ticks As New Timer
    Private WithEvents Rest As New Timer    'The quiet between tracks when there's a gap.

    Private ReadOnly Property Gap() As Double
        Get
            ' The gap is the size of a negative Join; a positive Join gives no gap.
            Return If(Join < 0, -Join, 0)
        End Get
    End Property

    Public Function Overlap() As Double
        'How many seconds, if any, the next track joins over the current.
        Dim Which As Integer = Following(At)
        If Which < 0 Then Return 0
        If Which = At Then Return Rejoin() 'Back onto this track.
        Return OverlapTo(Which)
    End Function

    Public Function OverlapTo(Which As Integer) As Double
        'The join, in seconds, into the track at Which from the current
        'one, or zero where there's no join to speak of.
        If Join <= 0 Then Return 0                    'No overlap, no vote.
        If Fades = Crossings.Never Then Return 0      'Told never mix.
        If At < 0 OrElse At >= Queue.Count Then Return 0   'Nothing playing to come in over.
        If Which < 0 OrElse Which >= Queue.Count _
                OrElse Which = At Then Return 0       'Nothing to come in over it.
        If FilmAt(At) OrElse FilmAt(Which) Then Return 0   'A film plays out in the full, stopping every clock.
        If Fades = Crossings.Always Then Return Join  'Always mix.
        Dim Cur As String = Queue(At), Nxt As String = Queue(Which)
        If Crossing.Allows(Cur, Nxt, GenreOf(Cur), GenreOf(Nxt), Calls(Cur), Calls(Nxt)) Then Return Join 'Auto.
        Return 0
    End Function

    Private Function FilmAt(Which As Integer) As Boolean
        Return Which >= 0 AndAlso Which < Queue.Count AndAlso Playback.IsFilm(Queue(Which))
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property OnDecks() As String
        Get
            '"|"-joined files currently sounded by the player.
            Try
                If Engine Is Nothing Then Return ""
                ' Empty decks are dropped, so a single file gives no stray "|".
                Return String.Join("|", {Engine.FileOn(0), Engine.FileOn(1)}.Where(Function(F) Not String.IsNullOrEmpty(F)))
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    Private Function GenreOf(Track As String) As String
        'Genres from the host, so the playlist needn't hold the music page's MP3 reader itself.
        Dim F = Genres
        If F Is Nothing Then Return ""
        Try
            ' A null genre becomes "".
            Return If(F(Track), "")
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Sub Schedule()
        'Call for the join a join-ahead short of the end of the track
        Cue.Stop()
        If FilmAt(At) OrElse Crossing_ Then Return 'No joins onto a film, none once we're on the join.
        If Engine Is Nothing OrElse At < 0 OrElse Not Engine.IsPlaying(Side) Then Return
        Dim Length As Double = Overlap()
        If Length <= 0 Then Return
        Dim Whole As Long = Engine.Length(Side)
        ' The track must last at least twice the join. For example, a 2 s join needs a track of
        ' 4000 ms or more.
        If Whole <= 0 OrElse Whole < Length * 2000 Then Return 'Too short, judged or not, to come and go.
        ' Time left minus the join. For example, length 180000, position 170000 and a 2 s join
        ' give a wait of 8000 ms. Timer intervals must be positive, hence the floor of 1.
        Dim Wait As Long = Whole - Engine.Position(Side) - CLng(Length * 1000)
        If Wait < 1 Then Wait = 1
        ' CInt would overflow above Integer.MaxValue.
        Cue.Interval = CInt(Math.Min(Wait, Integer.MaxValue))
        Cue.Start()
    End Sub

    Private Sub Cue_Tick(sender As Object, e As EventArgs) Handles Cue.Tick
        Cue.Stop()
        Dim Which As Integer = Following(At)
        ' The next track isn't ready yet. Prefetch it and try again every 500 ms, rather than
        ' crossing into nothing.
        If Which >= 0 AndAlso Which <> At AndAlso _
                Unmade(Queue(Which)) Then
            Prefetch()
            Cue.Interval = 500
            Cue.Start()
            Return
        End If
        Dim Length As Double = Overlap()
        Try
            If Engine IsNot Nothing Then
                Dim Left As Double = (Engine.Length(Side) - Engine.Position(Side)) / 1000
                ' Cap the fade at the time actually left, so a late tick can't fade for longer
                ' than the track still has to run.
                If Left > 0 Then Length = Math.Min(Length, Left)
            End If
        Catch ex As Exception
        End Try
        Begin_(Which, Length)
    End Sub

    Private Sub Begin_(ByVal Which As Integer, ByVal Seconds As Double, Optional From As Single = 0)
        If Which < 0 OrElse Which >= Queue.Count _
                OrElse Seconds <= 0 Then Return
        If Crossing_ Then Return 'Already onto one.
        If Wake Then
            ' The next track can't sound on the spare deck, so fall back to a hard change with no
            ' crossing.
            If Unmade(Queue(Which)) _
                    OrElse Not Loaded(1 - Side, Source(Queue(Which))) Then
                PlayAt(Which)
                Return
            End If
            ' From is a fraction of the track, as SeekTo passes it, not milliseconds.
            If From > 0 Then Engine.Seek(1 - Side, From)
            ' Every crossing lasts at least 250 ms.
            Dim Over As Integer = CInt(Math.Max(250, Seconds * 1000))
            Engine.Level(1 - Side, 0)
            Engine.Play(1 - Side)
            Engine.Slide(1 - Side, 1, Over)
            Engine.Slide(Side, 0, Over)
            ' Going holds the outgoing deck, the one being faded down, not the incoming one.
            ' Ticks and Engine_Ended stop it once the crossing is over.
            Going = Side
            Side = 1 - Side
            ' NewTrack is false when rejoining the same track, so the words aren't reloaded then.
            Dim NewTrack As Boolean = (At <> Which)
            At = Which
            Crossing_ = True
            Redraw()
            Cover()
            If NewTrack Then LoadWords(Queue(Which))
            ' Plus 100 ms, so the outgoing fade has reached silence before its deck is stopped.
            Ticks.Interval = Over + 100
            Ticks.Start()
            Prefetch()
        End If
    End Sub

    Private Sub Ticks_Tick(sender As Object, e As EventArgs) Handles Ticks.Tick
        Ticks.Stop()
        If Crossing_ Then
            Crossing_ = False
            If Engine IsNot Nothing AndAlso Going >= 0 Then _
                Engine.Stop_(Going)
            Going = -1
            ' Schedule refuses while Crossing_ is set, so the next join can only be reckoned here.
            Schedule()
        End If
    End Sub

    Private Sub Rest_Tick(sender As Object, e As EventArgs) _
        Handles Rest.Tick

        Rest.Stop()
        ' The next track is reckoned again when the rest ends, so a Repeat change made during the
        ' gap takes effect.
        Onward(Following(At))
    End Sub

    <DefaultValue(80)>
    Public Property Volume() As Integer
        Get
            Return PlayerLevel.Volume
        End Get
        Set(value As Integer)
            PlayerLevel.Volume = value
        End Set
    End Property

    <DefaultValue(False)>
    Public Property Muted() As Boolean
        Get
            Return PlayerLevel.Muted
        End Get
        Set(value As Boolean)
            PlayerLevel.Muted = value
        End Set
    End Property

    Private Sub SetLoudness(Level As Integer)
        ' Clamp to 0 through 100. Setting a level also unmutes.
        Volume = Math.Max(0, Math.Min(100, Level))
        Muted = False
        Apply()
    End Sub

    Private Sub ToggleMute()
        Muted = Not Muted
        Apply()
    End Sub

    Private Sub Apply()
        Try
            If Engine IsNot Nothing Then Engine.Volume = If(Muted, 0, Volume)
            If Film IsNot Nothing Then Film.Volume = Volume
            Bar.Loud(Volume, Muted)
        Catch ex As Exception
        End Try

    End Sub

    Public Sub Nudge(Milliseconds As Long)
        Try
            If OnFilm Then
                If Film IsNot Nothing Then Film.Nudge(Milliseconds)
                Return
            End If
            If Engine Is Nothing OrElse At < 0 Then Return
            Dim Whole As Long = Engine.Length(Side)
            If Whole <= 0 Then Return
            ' Clamp to the track before turning it into a fraction. For example, position 5000
            ' with a nudge of -10000 gives 0.
            Dim Place As Long = Math.Max(0, Math.Min(Whole, Engine.Position(Side) + Milliseconds))
            SeekTo(CSng(Place / Whole))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SeekTo(ByVal Fraction As Single)
        Try
            If OnFilm Then
                If Film IsNot Nothing AndAlso Film.Length > 0 Then _
                        Film.JumpTo(CLng(Math.Max(0.0F, Math.Min(1.0F, Fraction)) * Film.Length))
                Return
            End If
            If Engine Is Nothing OrElse At < 0 Then Return
            Dim Place As Single = Math.Max(0.0F, Math.Min(1.0F, Fraction))
            Dim Length As Double = Rejoin()
            ' While a join onto this track is allowed, a seek replays the track on the other deck
            ' from Place and crosses into it, rather than jumping.
            If Length > 0 AndAlso Not Crossing_ AndAlso Engine.IsPlaying(Side) Then 'Mid-track seek onto a join.
                Cue.Stop()
                Begin_(At, Length, Place)
                Return
            End If
            Engine.Seek(Side, Place)
            If Not Crossing_ Then Schedule() 'Reckon the join off wherever we have seeked to.
        Catch ex As Exception
        End Try
    End Sub

    Private Function Rejoin() As Double
        'The join we'd make back onto the track we're on.
        If Join <= 0 OrElse Fades = Crossings.Never OrElse At < 0 OrElse At >= Queue.Count Then Return 0
        If FilmAt(At) Then Return 0
        If Fades = Crossings.Always Then Return Join 'Always mix.
        Dim Cur As String = Queue(At)
        ' Auto mode asks Crossing.Allows with the current track on both sides.
        Return If(Crossing.Allows(Cur, Cur, GenreOf(Cur), GenreOf(Cur), Calls(Cur), Calls(Cur)), Join, 0)
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FilmResume() As Func(Of String, Task(Of Long))

    <DefaultValue(10)>
    Public Property FilmBeatSeconds() As Integer

End Class
