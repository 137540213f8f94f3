Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports FenreVel

Partial Public Class VideoEditView

    ''' <summary>
    ''' Only one clip is made at a time: join uses Joining_, and pitch and stretch both use
    ''' Pitching_. Each is set before the first Await and cleared in Finally, so a failed render
    ''' never leaves it set.
    ''' </summary>
    Private Joining_ As Boolean = False
    Private Pitching_ As Boolean = False

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Joining() As Boolean
        Get
            Return Joining_
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Pitching() As Boolean
        Get
            Return Pitching_
        End Get
    End Property

    ' Joins a moment with its neighbour (the verb handler asks for that):
    ' where the two play on continuously from the same footage, one moment
    ' just continues over both, and otherwise the two are copied out to one
    ' new film which the moment becomes (the new file lands in the video's
    ' folder). Returns "" or the reason why
    Public Async Function JoinAsync(ByVal MomentId As String, ByVal Previous As Boolean) As Task(Of String)
        If Session_ Is Nothing Then Return "There is no video."
        If Joining_ OrElse Pitching_ Then Return "A clip is being made now."
        If Session_.ReadOnlyWhy <> "" Then Return Perform(VerbPlan.No(Session_.ReadOnlyWhy))
        ' Session and project are captured before the render. Here IsNot Session_ afterwards tells
        ' whether the video was put down meanwhile.
        Dim Here = Session_
        Dim Video = Here.Project
        Dim Joined = MomentVerbs.Joining(Video, MomentId, Previous)
        If Not Joined.Ok Then Return Perform(VerbPlan.No(Joined.Why))
        Dim LeftMark = MomentMark.Of_(Video, Joined.Left.Id)
        Dim RightMark = MomentMark.Of_(Video, Joined.Right.Id)
        ' Clips that play on continuously are joined with no new file: no asset and a zero start.
        If Joined.Continuous Then
            Return Perform(VerbPlan.Of_(New JoinedStep(LeftMark, RightMark, Nothing, Instant.Zero)))
        End If
        If Not VideoConvert.Ready Then Return Perform(VerbPlan.No("Joining them needs " & VideoConvert.Missing))
        ' An unchanged video's clip is made in the temp folder. The session's mover then puts it
        ' in Where\Joined, matching the asset's relative "Joined/" path.
        Dim Folder = If(Here.IsPlain, Path.Combine(Path.GetTempPath(), "Desktop Minder Joins"), Path.Combine(Here.Where, "Joined"))
        Joining_ = True
        Dim Made As JoinRender.Outcome = Nothing
        Using Busy As New Busy(True)
            Note = "Joining " & LeftMark.Called & " and " & RightMark.Called & " into one file..."
            Try
                ' The probes and the render run off the UI thread through ConfigureAwait(False).
                ' The outer Await comes back on the view's thread, where the flags and the session
                ' are touched. Sound is 48000 Hz, and a mono left with a stereo right gives 2
                ' channels.
                Made = Await Task.Run(Async Function()
                                          Dim LeftChannels = Await ChannelsOfFootageAsync(Video, Here, Joined.Left).ConfigureAwait(False)
                                          Dim RightChannels = Await ChannelsOfFootageAsync(Video, Here, Joined.Right).ConfigureAwait(False)
                                          Return Await JoinRender.JoinedAsync(
                                              Video, Joined, Function(One) Here.PathOf(Video.AssetById(One.Asset)),
                                              Folder, 48000, Math.Max(LeftChannels, RightChannels), CancellationToken.None).ConfigureAwait(False)
                                      End Function)
            Catch Troubled As Exception
                Made = New JoinRender.Outcome() With {.Why = "The joined file could not be made: " & Troubled.Message}
            Finally
                Joining_ = False
            End Try
        End Using
        If Made.Why <> "" Then Return Perform(VerbPlan.No(Made.Why))
        If Here IsNot Session_ Then
            ' The made file is forgotten and nothing is taken into a session that is no longer the
            ' view's.
            JoinRender.Forget(Made.FullPath)
            Return "The video was put down while the join was being made."
        End If
        Dim FileName = Path.GetFileName(Made.FullPath)
        Dim FilePath = Made.FullPath
        ' The new id is drawn from Here.Project as it is now, not from Video as captured before
        ' the render.
        Dim JoinedAsset = Made.Facts.AsAsset(Here.Project.NextId("a"), "Joined/" & FileName)
        ' Sound is kept only if either clip had sound, with at least 1 channel even when the
        ' file reports 0.
        If Joined.Left.Sound OrElse Joined.Right.Sound Then JoinedAsset = JoinedAsset.WithSound(48000, Math.Max(1, Made.Facts.Channels))
        ' Take calls the mover with the folder the file belongs in. A failed move refuses the
        ' step, and the made file is then forgotten.
        Dim Wish = Here.Take(New JoinedStep(LeftMark, RightMark, JoinedAsset, Made.Facts.Start),
                             Function(Where As String) Moved(FilePath, Path.Combine(Where, "Joined", FileName)))
        If Wish <> "" Then
            JoinRender.Forget(FilePath)
            Return Perform(VerbPlan.No(Wish))
        End If
        Here.Know(JoinedAsset, Made.Facts.Start)
        Note = "Joined " & LeftMark.Called & " and " & RightMark.Called & " into " & FileName & "."
        Return ""
    End Function

    ' Shifts a moment's sound's pitch (the verb handler asks for that): the
    ' footage is taken again, its sound's pitch shifted, and copied out to
    ' one new film which the moment becomes (the new file lands in the
    ' video's folder). Returns "" or the reason why
    Public Async Function PitchAsync(ByVal MomentId As String,
                                     ByVal Choice As PitchChoice) As Task(Of String)
        If Session_ Is Nothing Then Return "There is no video."
        ' With no choice or a zero amount there is nothing to do: "" comes back without a note.
        If Choice Is Nothing OrElse Choice.Amount = 0 Then Return ""
        If Joining_ OrElse Pitching_ Then Return Perform(VerbPlan.No("A clip is being made now."))
        If Session_.ReadOnlyWhy <> "" Then Return Perform(VerbPlan.No(Session_.ReadOnlyWhy))
        Dim Here = Session_
        Dim Video = Here.Project
        Dim Moment = Video.MomentById(MomentId)
        If Moment Is Nothing Then Return Perform(VerbPlan.No("That clip is no longer there."))
        If Not Moment.Sound Then Return Perform(VerbPlan.No("The clip has no sound to shift."))
        If Not VideoConvert.Ready Then Return Perform(VerbPlan.No("Shifting the pitch needs " & VideoConvert.Missing))
        Dim That = MomentMark.Of_(Video, MomentId)
        Dim Folder = If(Here.IsPlain, Path.Combine(Path.GetTempPath(), "Desktop Minder Pitched"), Path.Combine(Here.Where, "Pitched"))
        Pitching_ = True
        Dim Made As JoinRender.Outcome = Nothing
        Using Busy As New Busy(True)
            Note = "Shifting " & That.Called & " " & Choice.Said() & "..."
            Try
                Made = Await Task.Run(Async Function()
                                          Dim Channels = Await ChannelsOfFootageAsync(Video, Here, Moment).ConfigureAwait(False)
                                          Return Await PitchRender.ShiftedFilmAsync(
                                              Video, Moment, Function(One) Here.PathOf(Video.AssetById(One.Asset)),
                                              Folder, Choice.Amount, Choice.KeepVoice, 48000,
                                              Channels,
                                              CancellationToken.None).ConfigureAwait(False)
                                      End Function)
            Catch Troubled As Exception
                Made = New JoinRender.Outcome() With {.Why = "The shifted file could not be made: " & Troubled.Message}
            Finally
                Pitching_ = False
            End Try
        End Using
        If Made.Why <> "" Then Return Perform(VerbPlan.No(Made.Why))
        If Here IsNot Session_ Then
            JoinRender.Forget(Made.FullPath)
            Return "The video was put down while the clip was being shifted."
        End If
        Dim FileName = Path.GetFileName(Made.FullPath)
        Dim FilePath = Made.FullPath
        ' The asset always carries sound here, because the moment was checked to have sound.
        Dim Shifted = Made.Facts.AsAsset(Here.Project.NextId("a"), "Pitched/" & FileName).WithSound(48000, Math.Max(1, Made.Facts.Channels))
        Dim Wish = Here.Take(New RerenderedStep(That, Shifted, Made.Facts.Start, "Pitch Shift " & That.Called & " " & Choice.Said()),
                             Function(Where As String) Moved(FilePath, Path.Combine(Where, "Pitched", FileName)))
        If Wish <> "" Then
            JoinRender.Forget(FilePath)
            Return Perform(VerbPlan.No(Wish))
        End If
        Here.Know(Shifted, Made.Facts.Start)
        Note = That.Called & " now sounds " & Choice.Said() & "."
        Return ""
    End Function

    ' Stretches a moment's footage to a new length (the verb handler asks
    ' for that), its sound's pitch kept: the footage is taken again, slowed
    ' or sped to the new length, and put out as one new film which the
    ' moment becomes (the new file lands in the video's folder). Where it
    ' could not be done, the timeline is shown again as the video is.
    ' Returns "" or the reason why
    Public Async Function StretchAsync(ByVal MomentId As String,
                                       ByVal FromFrame As Long, ByVal ToFrame As Long) As Task(Of String)
        ' On failure the timeline is shown again from the project, so a dragged length that was
        ' refused does not stay on screen.
        Dim Why = Await Stretched(MomentId, FromFrame, ToFrame)
        If Why <> "" AndAlso Session_ IsNot Nothing AndAlso Not IsDisposed Then Surface_.Show(Session_.Project, False)
        Return Why
    End Function

    ' Stretches a moment: "" on success, or a word why it could not happen
    ' (already said, and put on the screen, by the time it returns)
    Private Async Function Stretched(ByVal MomentId As String,
                                     ByVal FromFrame As Long, ByVal ToFrame As Long) As Task(Of String)
        If Session_ Is Nothing Then Return "There is no video."
        If Joining_ OrElse Pitching_ Then Return Perform(VerbPlan.No("A clip is being made now."))
        If Session_.ReadOnlyWhy <> "" Then Return Perform(VerbPlan.No(Session_.ReadOnlyWhy))
        Dim Here = Session_
        Dim Video = Here.Project
        Dim Moment = Video.MomentById(MomentId)
        If Moment Is Nothing Then Return Perform(VerbPlan.No("That clip is no longer there."))
        ' Frames count from the start of the edit. An equal or reversed pair is refused.
        If ToFrame <= FromFrame Then Return Perform(VerbPlan.No("A clip cannot be stretched to nothing."))
        ' A clip whose footage is played at another rate cannot be stretched
        ' for now
        If Planner.StretchOf(Video, Moment) <> New Instant(1, 1) Then Return Perform(VerbPlan.No("The clip plays every frame of its footage at another rate, and such a clip cannot be stretched yet."))
        If Not VideoConvert.Ready Then Return Perform(VerbPlan.No("Stretching the clip needs " & VideoConvert.Missing))
        Dim This = MomentMark.Of_(Video, MomentId)
        ' For example, at 25 frames a second, frames 50 to 175 give an in point of 2 s and a new
        ' length of 5 s.
        Dim InPoint As Instant = (New Instant(FromFrame, 1)) / Video.Rate
        Dim LastSpan As Instant = (New Instant(ToFrame - FromFrame, 1)) / Video.Rate
        Dim Folder = If(Here.IsPlain, Path.Combine(Path.GetTempPath(), "Desktop Minder Stretched"), Path.Combine(Here.Where, "Stretched"))
        ' Stretching uses the pitch flag, so join, pitch and stretch all exclude one another.
        Pitching_ = True
        Dim Made As JoinRender.Outcome = Nothing
        Using Busy As New Busy(True)
            Note = "Stretching " & This.Called & " to " & VideoNouns.TimeText(ToFrame - FromFrame, Video.Rate) & "..."
            Try
                Made = Await Task.Run(Async Function()
                                          Dim Channels = Await ChannelsOfFootageAsync(Video, Here, Moment).ConfigureAwait(False)
                                          Return Await PitchRender.StretchedFilmAsync(
                                              Video, Moment, Function(One) Here.PathOf(Video.AssetById(One.Asset)),
                                              Folder, LastSpan, 48000,
                                              Channels,
                                              CancellationToken.None).ConfigureAwait(False)
                                      End Function)
            Catch Troubled As Exception
                Made = New JoinRender.Outcome() With {.Why = "The stretched file could not be made: " & Troubled.Message}
            Finally
                Pitching_ = False
            End Try
        End Using
        If Made.Why <> "" Then Return Perform(VerbPlan.No(Made.Why))
        If Here IsNot Session_ Then
            JoinRender.Forget(Made.FullPath)
            Return "The video was put down while the clip was being stretched."
        End If
        Dim FileName = Path.GetFileName(Made.FullPath)
        Dim FilePath = Made.FullPath
        Dim StretchedAsset = Made.Facts.AsAsset(Here.Project.NextId("a"), "Stretched/" & FileName)
        ' Sound is kept only where the clip had sound and the made file has some.
        If Moment.Sound AndAlso Made.Facts.HasSound Then StretchedAsset = StretchedAsset.WithSound(48000, Math.Max(1, Made.Facts.Channels))
        Dim Wish = Here.Take(New StretchedStep(This, StretchedAsset, Made.Facts.Start, InPoint, LastSpan),
                             Function(Where As String) Moved(FilePath, Path.Combine(Where, "Stretched", FileName)))
        If Wish <> "" Then
            JoinRender.Forget(FilePath)
            Return Perform(VerbPlan.No(Wish))
        End If
        Here.Know(StretchedAsset, Made.Facts.Start)
        Note = This.Called & " now lasts " & VideoNouns.TimeText(ToFrame - FromFrame, Video.Rate) & ", its sound's pitch kept."
        Return ""
    End Function

    ' How many sound channels a moment's footage has: at most two, and the
    ' video's own count where the footage has none to tell
    Private Shared Async Function ChannelsOfFootageAsync(ByVal Video As VideoProject,
                                                         ByVal Mine As VideoEditSession,
                                                         ByVal Moment As VideoMoment) As Task(Of Integer)
        ' For example, an asset with 6 channels gives 2, and one with 0 is probed. With no path or
        ' a failed probe, the project's count is used, at least 1 and not capped at two.
        Dim Asked = Math.Max(1, Video.SoundChannels)
        Dim Asset As VideoAsset = Nothing
        ' A moment without sound uses the project's count, even if its asset has channels.
        If Moment IsNot Nothing AndAlso Moment.Sound Then Asset = Video.AssetById(Moment.Asset)
        If Asset Is Nothing Then Return Asked
        If Asset.Channels > 0 Then Return Math.Min(2, Asset.Channels)
        Dim Path = Mine.PathOf(Asset)
        If String.IsNullOrEmpty(Path) Then Return Asked
        Dim Probed = Await FilmRender.ProbeAsync(Path, CancellationToken.None).ConfigureAwait(False)
        If Probed Is Nothing OrElse Not Probed.HasSound OrElse Probed.Channels <= 0 Then Return Asked
        Return Math.Min(2, Probed.Channels)
    End Function

End Class
