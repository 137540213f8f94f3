Imports FenreVel

Partial Public Class VideoEditView

    ' The picture settled after a resize: it is repainted (not while playing)
    Private Sub Resting_Tick(sender As Object, e As EventArgs) Handles Resting.Tick
        ' The timer is one-shot: it is stopped on each tick and restarted only by a size change.
        Resting.Stop()
        If Session_ IsNot Nothing AndAlso Not Playing Then Repaint()
    End Sub

    ' The playhead moved: its place is shown, and (except while playing) the
    ' picture is painted for that place
    Private Sub Moved()
        If Session_ Is Nothing Then Return
        TimeLabel.Text = VideoNouns.TimeText(Surface_.Playhead, Session_.Project.Rate)
        If Not Playing Then Repaint()
        RaiseEvent PlayheadChanged(Surface_.Playhead)
    End Sub

    ' Moving the playhead
    Public Sub ToStart()
        If Session_ Is Nothing Then Return
        If Playing Then StopPlaying()
        Surface_.MoveTo(0)
    End Sub

    Public Sub StepBy(ByVal Frames As Long)
        ' Playing stops first; otherwise the next tick would set the playhead from PlayFrame and
        ' the elapsed time, undoing the step.
        If Playing Then StopPlaying()
        Surface_.MoveTo(Surface_.Playhead + Frames)
    End Sub

    ' Playing and stopping playing
    Public Sub PlayOrPause()
        If Session_ Is Nothing Then Return
        If Playing Then
            StopPlaying()
        Else
            BeginPlaying()
        End If
    End Sub

    ''' <summary>
    ''' Frames run from 0 to one under this count.
    ''' </summary>
    Private Function EndFrame() As Long
        Return Planner.FrameCount(Session_.Project)
    End Function

    Private Sub TipPlay()
        Bar.SetTip(PlayButton, If(Playing,
            "Pause: Stop where it is; press again to go on",
            "Play: Play the video from the playhead; press again to pause"), KeyVerb.Play)
    End Sub

    Private Sub BeginPlaying()
        Dim Count As Long = EndFrame()
        If Count <= 0 Then
            Note = "Nothing to play yet."
            Return
        End If
        ' At or past the last frame, play starts over from 0. For example, with 250 frames, a
        ' playhead at 249 restarts at 0.
        If Surface_.Playhead >= Count - 1 Then Surface_.Playhead = 0
        Playing = True
        PlayFrame = Surface_.Playhead
        PlayStamp = Stopwatch.GetTimestamp()
        OnPlayer = Nothing
        PlayButton.Text = "Pause"
        TipPlay()
        Follow(PlayFrame)
        Clock.Start()
        RaiseEvent PlayingChanged(True)
    End Sub

    Public Sub StopPlaying()
        ' Calling this twice is harmless. Moved() runs last, with Playing already False, so the
        ' still picture is painted.
        If Not Playing Then Return
        Clock.Stop()
        Playing = False
        PlayButton.Text = "Play"
        TipPlay()
        Try
            ' The player is kept hidden rather than disposed, for the next play.
            If Player IsNot Nothing Then
                Player.Quiet()
                Player.Visible = False
            End If
        Catch Trouble As Exception
        End Try
        OnPlayer = Nothing
        OnPlayerPath = ""
        Pic.Visible = True
        RaiseEvent PlayingChanged(False)
        If Session_ IsNot Nothing Then Moved()
    End Sub

    ' The playback clock: when the film passes its last frame, playing stops
    ' by itself
    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        If Not Playing OrElse Session_ Is Nothing Then Return
        Dim Rate = Session_.Project.Rate
        ' For example, at 25 frames a second, 2.5 s after starting from frame 100 gives frame 162,
        ' rounding down.
        Dim Elapsed = (Stopwatch.GetTimestamp() - PlayStamp) / Stopwatch.Frequency
        Dim Count As Long = PlayFrame + CLng(Math.Floor(Elapsed * Rate.Seconds))
        If Count >= EndFrame() Then
            ' Playing ends on the last frame, 0 for an empty film.
            Surface_.Playhead = Math.Max(0, EndFrame() - 1)
            StopPlaying()
        ElseIf Count <> Surface_.Playhead Then
            Surface_.Playhead = Count
            TimeLabel.Text = VideoNouns.TimeText(Count, Rate)
            Follow(Count)
        End If
    End Sub

    ' The moment uppermost at the frame: the first of those showing there
    Public Shared Function Uppermost(ByVal Video As VideoProject, ByVal Frame As Long) As Planner.Shown
        Return Planner.Showing(Video, Frame, Nothing).FirstOrDefault()
    End Function

    ' The playhead moved while playing: the player follows the uppermost
    ' moment, and one that continues the same footage keeps playing on
    Private Sub Follow(ByVal Frame As Long)
        ' Session_ must be set here; every caller checks it first.
        Dim Video = Session_.Project
        Dim Shown = Uppermost(Video, Frame)
        If Shown Is Nothing Then
            If Player IsNot Nothing AndAlso OnPlayer IsNot Nothing Then
                Try
                    Player.Quiet()
                    Player.Visible = False
                Catch Trouble As Exception
                End Try
            End If
            OnPlayer = Nothing
            ' Nothing there: the background shows
            ShowBackground()
            Return
        End If
        ' A moment that continues the footage keeps the player running; only OnPlayer moves on.
        If OnPlayer IsNot Nothing AndAlso Continues(OnPlayer, Shown.Moment, Video) Then
            OnPlayer = Shown.Moment
            Return
        End If
        OnPlayer = Shown.Moment
        Dim One = Shown.Moment
        Dim Rate = Video.Rate
        Dim Voiced = One.Sound
        Dim Played = Planner.StretchOf(Video, One)
        Dim Home = Planner.SplitInstant(One, Played, Rate, Frame)
        Dim AssetId = One.Asset
        Dim Asset As VideoAsset = Video.AssetById(AssetId)
        If Asset Is Nothing Then Return
        Dim Mine = Session_
        ' The path is found off the UI thread with the captured session. The continuation runs on
        ' a pool thread, so the player is set up through BeginInvoke.
        Dim Finding As Task(Of String) = Task.Run(Function() Mine.PathOf(Asset))
        ' The footage's path found: it is put on the player on the view's thread
        Finding.ContinueWith(Sub(Found As Task(Of String))
                                 Try
                                     If IsDisposed OrElse Not IsHandleCreated Then Return
                                     BeginInvoke(New Action(Sub() Begin(One, Found.Result, Home, Voiced)))
                                 Catch Trouble As Exception
                                 End Try
                             End Sub)
    End Sub

    ' Whether a moment continues the one before as if it were the same
    ' footage playing on: same footage, same sound, same speed, and starting
    ' where the other ends in the footage and in the film
    Private Shared Function Continues(ByVal Was As VideoMoment, ByVal Now_ As VideoMoment, ByVal Video As VideoProject) As Boolean
        ' For example, a clip whose footage ends at 10 s, followed by one from the same file that
        ' starts at 10 s where the first ends on the timeline, plays on.
        Return Was.Id = Now_.Id OrElse (Was.Asset = Now_.Asset AndAlso Was.Sound = Now_.Sound AndAlso Planner.StretchOf(Video, Was) = Planner.StretchOf(Video, Now_) AndAlso Was.Out = Now_.In AndAlso Planner.EndOf(Was, Planner.StretchOf(Video, Was)) = Now_.Start)
    End Function

    ' Nothing playing for the playhead: the project's background takes the
    ' whole picture
    Private Sub ShowBackground()
        Try
            If Session_ Is Nothing Then Return
            ' A copy of the 2×2 bitmap goes to the picture, because Bars is disposed at End Using.
            Using Bars As New Bitmap(2, 2)
                Using Picture As Graphics = Graphics.FromImage(Bars)
                    Picture.Clear(Session_.Project.Background)
                End Using
                Pic.Show(New Bitmap(Bars))
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class
