Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

Imports LibVLCSharp.Shared
Imports LibVLCSharp.Shared.Structures
Imports LibVLCSharp.WinForms

''' <summary>
''' Plays any media file, video or sound, inside its own rectangle through libVLC. Give it a file with <see cref="Present"/>;
''' a sound file shows the album art found beside it (or <see cref="NoCover"/>). A <see cref="TransportBar"/> at the bottom
''' plays and pauses, seeks, sets the volume, chooses subtitles and switches to full screen.
''' </summary>
''' <remarks>
''' The engine is started once, in the background, by <see cref="Warm"/>; a file presented before it is ready is presented
''' again as soon as it is. While paused, the position shown is the one read at the moment of pausing.
''' </remarks>
Partial Public Class MediaBox : Inherits UserControl

    Private ReadOnly Screen_ As New VideoView() With {.Dock = DockStyle.Fill, .BackColor = Color.Black}
    Private ReadOnly Sleeve As New PictureBox() With {.Dock = DockStyle.Fill, .BackColor = Color.Black,
        .SizeMode = PictureBoxSizeMode.Zoom, .Visible = False}
    Private ReadOnly Bar As New TransportBar() With {.Dock = DockStyle.Bottom, .Height = 100}
    Private ReadOnly Trouble As New Label() With {
        .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
        .ForeColor = Color.Gainsboro, .BackColor = Color.Black, .Font = New Font("Segoe UI", 8.5F),
        .Visible = False}

    Private Engine As LibVLC            ' Nothing until the engine has been started.
    Private Player As MediaPlayer       ' Nothing until the player is up.
    Private Loaded As Media             ' The item put into play, retired once the next replaces it.
    ''' <summary>
    ''' The path presented, or "" when there is none; Quiet clears it.
    ''' </summary>
    Private Wanted As String = ""

    Private _Steps As Boolean = False   ' Whether the bar may show the step buttons (films only).
    Private Parked As Long = -1         ' The millisecond a still picture is parked on, or minus one.
    Private _ParkedMenu As ContextMenuStrip = Nothing ' The menu the parked picture carries while parked.
    Private WithEvents TellTimer As New Timer() With {.Interval = 2000}
    Private TellBack As String = ""     ' The caption put away while a message is shown.
    Private ResumeAt As Long = -1       ' The place to go to once playing has begun.
    Private StartingAt As Long = -1     ' The place to begin from, set once the length is known.
    Private WithEvents StartTimer As New Timer() With {.Interval = 100}

    Private Moves_ As Integer = 0           ' Counts every change of position, so a view can follow.
    Private Heard As Tuple(Of Long, Long) = Nothing ' The last time reported by the player and the timestamp it came at.
    Private StillAt As Long = -1            ' The millisecond held through a pause, or minus one.

    ''' <summary>
    ''' Whether a new file starts playing as soon as it is presented.
    ''' </summary>
    <DefaultValue(False)>
    Public Property AutoPlay() As Boolean = False

    ''' <summary>
    ''' The picture shown for a sound file that has no album art beside it.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property NoCover() As Image = Nothing

    Private ReadOnly Reading_ As New HashSet(Of Media)()        ' The items still being parsed.
    Private ReadOnly Spent As New HashSet(Of Media)()           ' The items retired while still being parsed.
    Private Held_ As Busy = Nothing     ' The busy indicator shown while the file opens.

    ''' <summary>
    ''' The volume last sent to the player, or -1 to force the next send.
    ''' </summary>
    Private Told As Integer = -1
    Private ToldMute As Boolean
    Private CheckOutput As Boolean          ' Still to make sure the audio reaches the current output.
    Private Const OutputCheckMs As Long = 2500  ' The early span in which the mute state is checked again.
    Private WithEvents Resyncing As New Timer() With {.Interval = 350}
    ''' <summary>
    ''' Whether this box has raised SoundPriority.
    ''' </summary>
    Private Urgent As Boolean
    Private ReachedEnd As Boolean           ' Set when the end is reached, to leave full screen.
    Private WithEvents Keys_ As New Timer() With {.Interval = 100} ' Polls the arrow and space keys.
    Private ReadOnly KeysDown As New HashSet(Of Integer)

    Private Const VK_SPACE As Integer = &H20, VK_LEFT As Integer = &H25, VK_RIGHT As Integer = &H27

    Private Stage_ As Stage = Nothing ' The full-screen window while full screen is on.
    ''' <summary>
    ''' Set once a subtitle track has been chosen for the current file, either by Subtitled or from
    ''' the menu.
    ''' </summary>
    Private Chose As Boolean = False

    Public Sub New(ByVal Hosted As Boolean)

        BackColor = Color.Black

        ' Hosted is True when a view provides its own bar and keys; otherwise this box adds its own bar and reads the keys.

        Controls.Add(Screen_)
        Controls.Add(Sleeve)
        Controls.Add(Trouble)

        ' WinForms docks from the back of the z-order first. The bar, added last, therefore takes
        ' its strip at the bottom before the filling controls share what is left.
        If Not Hosted Then Controls.Add(Bar)

        AddHandler Bar.Pressed, AddressOf Toggle
        AddHandler Bar.Sought, AddressOf SeekTo
        AddHandler Bar.Turned, AddressOf SetLoudness
        AddHandler Bar.Hushed, AddressOf ToggleMute
        AddHandler Bar.Captioned, AddressOf Captions
        AddHandler Bar.Widened, AddressOf FullScreen
        AddHandler Bar.Rewound, Sub() Nudge(-5000)
        ' Nudge clamps the result at 0, so any amount larger than the current place goes back to
        ' the beginning.
        AddHandler Bar.Restarted, Sub() Nudge(-TransportBar.RestartBy)
        AddHandler Bar.Forwarded, Sub() Nudge(5000)
        AddHandler Bar.StepAsked, AddressOf Stepping
        AddHandler Screen_.SizeChanged, Sub() RaiseEvent PictureResized()
        AddHandler Bar.MouseDown, Sub() Bar.Focus()

        If Not Hosted Then Keys_.Start()
    End Sub

    ''' <summary>
    ''' The full path of the file presented, or "" when there is none.
    ''' </summary>
    Public ReadOnly Property Source() As String
        Get
            Return Wanted
        End Get
    End Property

    ''' <summary>
    ''' Whether the player has been created.
    ''' </summary>
    Public ReadOnly Property Ready() As Boolean
        Get
            Return Player IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Loads a file for playing; returns False when there is no such file or it cannot be opened.
    ''' </summary>
    Public Function Present(ByVal FullPath As String) As Boolean

        Quiet()
        Wanted = If(FullPath, "")
        ' Quiet has already stopped the previous file, so even a missing path leaves the box
        ' empty.
        If Wanted = "" OrElse Not File.Exists(Wanted) Then Return False

        ' While the engine is still starting, the same file is presented again once it has started.

        If Player Is Nothing AndAlso Not Warmed Then
            Trouble.Text = "Starting the player..."
            Trouble.Visible = True
            Trouble.BringToFront()
            ' The continuation runs on the window thread through its synchronization context, so
            ' it needs no window handle.
            Warm().ContinueWith(Sub(Done As Task(Of LibVLC))
                                    ' The repeat is dropped when another file was
                                    ' presented, or Quiet ran, in the meantime.
                                    If IsDisposed OrElse Wanted <> FullPath Then Exit Sub
                                    ' Present calls Quiet, which clears StartingAt. A
                                    ' place asked for with StartAt while the engine was
                                    ' starting is kept and put back after the repeat.
                                    Dim keptStart As Long = StartingAt
                                    Present(FullPath)
                                    If keptStart >= 0 Then StartingAt = keptStart
                                End Sub, TaskScheduler.FromCurrentSynchronizationContext())
            ' True here means the file exists and will be opened once the engine is up, not that
            ' it is open yet.
            Return True
        End If

        If Not Start() Then
            Trouble.Text = "The player could not be started."
            Trouble.Visible = True
            Return False
        End If

        Try
            Trouble.Visible = False
            Dim previous As Media = Loaded

            Loaded = New Media(Engine, New Uri(Wanted))
            ' This is the read cache for the file, a libVLC option given in milliseconds.
            Loaded.AddOption(":file-caching=2000")
            Try
                ' Any exception from the host's callback leaves hardware decoding as it is.
                If SoftwareDecoding IsNot Nothing AndAlso SoftwareDecoding() Then Loaded.AddOption(":avcodec-hw=none")
            Catch ex As Exception
            End Try
            For Each sidecar In Sidecars(Wanted)
                Try
                    ' Each matching subtitle file is attached as a subtitle slave at priority 4. A
                    ' file that fails to attach is skipped.
                    Loaded.AddSlave(MediaSlaveType.Subtitle, 4, New Uri(sidecar).AbsoluteUri)
                Catch ex As Exception
                End Try
            Next
            Chose = False
            Player.Media = Loaded
            ' The old item is retired only after the player has been given the new one, so the
            ' player never holds a disposed item.
            Retire(previous)
            Bar.Reset()
            Cover()
            Offer()
            ' Told of -1 makes the next Apply send both volume and mute to the player, and
            ' CheckOutput starts the early mute check for this file.
            Told = -1
            CheckOutput = True
            Waiting(True)
            ' Parsing fills in the duration, so the bar can show a length before playing starts.
            Ask(Loaded)
            If AutoPlay Then Player.Play()
            Return True
        Catch ex As Exception
            Trouble.Text = "That could not be opened for playing." & vbNewLine & vbNewLine & ex.Message
            Trouble.Visible = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses an item on the thread pool, so that its duration is known early.
    ''' </summary>
    Private Sub Ask(ByVal Item As Media)
        If Item Is Nothing Then Exit Sub
        SyncLock Reading_
            Reading_.Add(Item)
        End SyncLock
        Task.Run(Async Function() As Task
                     Try
                         Await Item.Parse()
                     Catch ex As Exception
                     End Try
                     Dim Dropped As Boolean
                     SyncLock Reading_
                         Reading_.Remove(Item)
                         ' Spent only ever holds items that are also in Reading_, and both sets
                         ' change under the same lock. An item retired during parsing is therefore
                         ' disposed exactly once, here, after Parse has finished with it.
                         Dropped = Spent.Remove(Item)
                     End SyncLock
                     If Dropped Then
                         Try
                             Item.Dispose()
                         Catch ex As Exception
                         End Try
                     Else
                         Report()
                     End If
                 End Function)
    End Sub

    ''' <summary>
    ''' Disposes an item no longer in play, or leaves that to its parsing when it is still being parsed.
    ''' </summary>
    Private Sub Retire(ByVal Item As Media)
        If Item Is Nothing Then Exit Sub
        SyncLock Reading_
            ' An item still being parsed is not disposed under the running Parse. It is marked
            ' spent, and the parsing task disposes it when done.
            If Reading_.Contains(Item) Then
                Spent.Add(Item)
                Exit Sub
            End If
        End SyncLock
        Try
            Item.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows or removes the busy indicator, on the window thread.
    ''' </summary>
    Private Sub Waiting(ByVal Yes As Boolean)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            If InvokeRequired Then
                BeginInvoke(CType(AddressOf Waiting, Action(Of Boolean)), Yes)
                Exit Sub
            End If
            If Yes Then
                If Held_ Is Nothing Then
                    Held_ = New Busy(False)
                    RaiseEvent WaitBegun(Me, Wanted)
                End If
            ElseIf Held_ IsNot Nothing Then
                Held_.Dispose() : Held_ = Nothing
                RaiseEvent WaitOver(Me)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Event WaitBegun(ByVal Box As MediaBox, ByVal FullPath As String)
    Public Shared Event WaitOver(ByVal Box As MediaBox)

    ''' <summary>
    ''' One line describing the player's state, for diagnosing.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Said() As String
        Get
            Try
                ' A local copy is used so that Player turning Nothing during Dispose does not
                ' break the line.
                Dim P As MediaPlayer = Player
                If P Is Nothing Then Return "no player (warmed=" & Warmed & ")"
                Return "state=" & P.State.ToString() & " playing=" & P.IsPlaying & " time=" & P.Time & " length=" & P.Length & " source=" & Wanted
            Catch ex As Exception
                Return "(" & ex.Message & ")"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stops playing and lets go of the file.
    ''' </summary>
    Public Sub Quiet()

        ' Wanted is cleared first, so anything that checks it while the rest runs sees no file.
        Wanted = ""
        Try
            If Player IsNot Nothing AndAlso (Player.IsPlaying OrElse Player.State = VLCState.Paused OrElse Player.Media IsNot Nothing) Then
                ' A paused player is muted for the Stop and then given back its earlier mute
                ' state. A playing one is stopped as it is.
                Dim wasPaused As Boolean = Player.State = VLCState.Paused, wasMuted As Boolean = Player.Mute
                If wasPaused Then
                    Try : Player.Mute = True : Catch ex As Exception : End Try
                End If
                Player.Stop()
                If wasPaused Then
                    Try : Player.Mute = wasMuted : Catch ex As Exception : End Try
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If Loaded IsNot Nothing Then Retire(Loaded) : Loaded = Nothing
        Catch ex As Exception
        End Try
        Bar.Reset()
        Trouble.Visible = False
        Waiting(False)
        Parked = -1
        Bar.Caption = ""
        ResumeAt = -1
        StartingAt = -1
        StillAt = -1 : Heard = Nothing
        ' Moves_ is bumped so that a view following the position knows the position was reset.
        Moves_ += 1 : RaiseEvent MovedOn()
        LetGo()
        Sleeve.Visible = False
        Offer()
    End Sub

    ''' <summary>
    ''' Takes the picture off the sleeve and disposes it, unless it is the shared <see cref="NoCover"/>.
    ''' </summary>
    Private Sub LetGo()
        Dim got As Image = Sleeve.Image : Sleeve.Image = Nothing
        ' NoCover belongs to whoever set it, so it is never disposed here. Any other sleeve
        ' picture is owned by this box.
        If got IsNot Nothing AndAlso got IsNot NoCover Then got.Dispose()
    End Sub

    ''' <summary>
    ''' Plays when paused or stopped, pauses when playing.
    ''' </summary>
    Public Sub Toggle()

        If Player Is Nothing OrElse Wanted = "" Then Exit Sub

        Moves_ += 1
        RaiseEvent MovedOn()

        Dim pausedAt As Long = StillAt : StillAt = -1
        If Parked >= 0 Then
            ' clean is True when the parked picture sits at a different place from where playing
            ' was paused, for example after stepping. Only then is the player moved to the parked
            ' place.
            Dim parkedAt As Long = Parked, clean As Boolean = parkedAt <> pausedAt
            Unpark()
            If clean Then
                ' ResumeAt has Report repeat this seek once the player is playing.
                ResumeAt = parkedAt
                Try : Player.Time = parkedAt : Catch ex As Exception : End Try
            End If
        End If

        Try
            If Player.IsPlaying Then
                ' The place is taken before Pause, including the in-between estimate, so Position
                ' reports where the pause happened rather than the last report.
                StillAt = Math.Max(CLng(0), Running()) : Player.Pause()
                If Playback.IsFilm(Wanted) Then RaiseEvent Stilled()
                Exit Sub
            End If
            Heard = Nothing

            Dim fresh As Boolean = False, paused As Boolean = False
            Try
                fresh = Player.State = VLCState.Ended OrElse Player.State = VLCState.Stopped OrElse Player.State = VLCState.NothingSpecial
                paused = Player.State = VLCState.Paused
            Catch ex As Exception
            End Try
            ' After the end or a stop, the item is set again so that Play starts it over.
            If fresh AndAlso Loaded IsNot Nothing Then
                Player.Stop() : Player.Media = Loaded : Bar.Reset()
            ElseIf Loaded IsNot Nothing AndAlso Player.Media Is Nothing Then
                Player.Media = Loaded
            ElseIf paused Then
                ' For a paused player only the Time set above applies, and any pending ResumeAt is
                ' dropped.
                ResumeAt = -1
            End If

            Player.Play()
        Catch ex As Exception
            Trouble.Text = "That would not play." & vbNewLine & vbNewLine & ex.Message
            Trouble.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Shows the album art of a sound file, or the generic picture when there is none.
    ''' </summary>
    Private Sub Cover()
        LetGo()
        If Wanted = "" OrElse Not Playback.IsSound(Wanted) Then Sleeve.Visible = False : Exit Sub
        Try
            Dim art As String = AlbumArt.In_(Path.GetDirectoryName(Wanted))
            If art <> "" Then
                ' The file's bytes are copied into memory and the picture into a new Bitmap.
                ' Image.FromStream needs its stream open for the image's life, so the copy lets
                ' both the stream and the file go.
                Using s As New MemoryStream(File.ReadAllBytes(art))
                    Using pic As Image = Image.FromStream(s)
                        Sleeve.Image = New Bitmap(pic)
                    End Using
                End Using
            End If
        Catch ex As Exception
            Sleeve.Image = Nothing
        End Try
        If Sleeve.Image Is Nothing AndAlso NoCover IsNot Nothing Then
            Sleeve.Image = NoCover : Sleeve.SizeMode = PictureBoxSizeMode.CenterImage
        Else
            Sleeve.SizeMode = PictureBoxSizeMode.Zoom
        End If
        Sleeve.Visible = Sleeve.Image IsNot Nothing
        If Sleeve.Visible Then Sleeve.BringToFront()
    End Sub

    Private Property Loudness() As Integer
        Get
            Return PlayerLevel.Volume
        End Get
        Set(ByVal Value As Integer)
            PlayerLevel.Volume = Value
        End Set
    End Property

    Private Property Silenced() As Boolean
        Get
            Return PlayerLevel.Muted
        End Get
        Set(ByVal Value As Boolean)
            PlayerLevel.Muted = Value
        End Set
    End Property

    ''' <summary>
    ''' The volume, from 0 to 100.
    ''' </summary>
    <DefaultValue(80)>
    Public Property Volume() As Integer
        Get
            Return Loudness
        End Get
        Set(ByVal Value As Integer)
            ' Values outside 0 to 100 are clamped; for example, 140 becomes 100.
            Loudness = Math.Max(0, Math.Min(100, Value))
            Apply()
            Bar.Loud(Loudness, Silenced)
        End Set
    End Property

    <DefaultValue(False)>
    Public Property Muted() As Boolean
        Get
            Return Silenced
        End Get
        Set(ByVal Value As Boolean)
            Silenced = Value
            Apply()
            Bar.Loud(Loudness, Silenced)
        End Set
    End Property

    Private Sub SetLoudness(ByVal Level As Integer)
        ' Turning the volume also unmutes. Volume's setter then sends both to the player in one
        ' Apply.
        Silenced = False
        Volume = Level
    End Sub

    Private Sub ToggleMute()
        Muted = Not Silenced
    End Sub

    '##################################################################################

    Private Sub Apply()
        Try
            If Player Is Nothing Then Exit Sub
            ' Told and ToldMute hold what was last sent, so unchanged values are not sent again.
            If Told = Loudness AndAlso ToldMute = Silenced Then
                ' For the first 2500 ms of playing a new file, a player mute that differs from
                ' Silenced is put back on every report. After that the check stops until the next
                ' Present.
                If CheckOutput AndAlso Player.IsPlaying Then
                    If Player.Time > OutputCheckMs Then
                        CheckOutput = False
                    ElseIf Player.Mute <> Silenced Then
                        Player.Mute = Silenced
                    End If
                End If
                Exit Sub
            End If
            Told = Loudness : ToldMute = Silenced
            Player.Volume = Loudness
            Player.Mute = Silenced
        Catch ex As Exception
        End Try
    End Sub

    '##################################################################################
    ' Seeking.

    Private Sub SeekTo(ByVal Fraction As Single)
        If Player Is Nothing Then Exit Sub
        Moves_ += 1 : RaiseEvent MovedOn()
        ResumeAt = -1 : StillAt = -1
        Unpark()
        Try
            Player.Position = Math.Max(0, Math.Min(1, Fraction))
            Resync()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Re-selects the subtitle track shortly after a seek, so that stale subtitles are cleared.
    ''' </summary>
    Private Sub Resync()
        ' Restarting the timer means a run of seeks re-selects the subtitles only once, 350 ms
        ' after the last seek.
        Resyncing.Stop() : Resyncing.Start()
    End Sub

    Private Sub Resyncing_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Resyncing.Tick
        Resyncing.Stop()
        Try
            If Player Is Nothing OrElse Not Player.IsPlaying Then Exit Sub
            Dim s As Integer = Player.Spu
            ' Nothing is redone when no track is selected (-1).
            If s < 0 Then Exit Sub
            Player.SetSpu(-1) : Player.SetSpu(s)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts the libVLC engine once, on the thread pool; every box shares it.
    ''' </summary>
    Private Shared Starting As Task(Of LibVLC) = Nothing
    Private Shared ReadOnly StartGate As New Object()
    Public Shared SoftwareDecoding As Func(Of Boolean) = Nothing

    Public Shared Function Warm() As Task(Of LibVLC)
        SyncLock StartGate
            ' The task is created once for the whole process and never replaced. If the start
            ' failed, its result stays Nothing for every box.
            If Starting Is Nothing Then
                Starting = Task.Run(Function() As LibVLC
                                        Try
                                            Core.Initialize(Nothing)
                                            Return New LibVLC("--quiet", "--no-video-title-show")
                                        Catch ex As Exception
                                            Return Nothing
                                        End Try
                                    End Function)
            End If
            Return Starting
        End SyncLock
    End Function

    Public Shared ReadOnly Property Warmed() As Boolean
        Get
            ' Completed includes a start that failed, so Warmed alone does not mean the engine is
            ' usable; Start checks the result.
            Return Starting IsNot Nothing AndAlso Starting.IsCompleted
        End Get
    End Property

    Private Function Start() As Boolean

        If Player IsNot Nothing Then Return True
        With MediaBox.Warm()
            ' Start never waits for the engine. Present only calls it once Warm has completed or a
            ' player exists.
            If Not .IsCompleted Then Return False
            Try
                ' Result does not block here because the task has already completed.
                Engine = .Result() : If Engine Is Nothing Then Return False
                Player = New MediaPlayer(Engine)
                Screen_.MediaPlayer = Player
                AddHandler Player.LengthChanged, AddressOf Grew
                AddHandler Player.TimeChanged, AddressOf Moved
                ' Playing drives both the state report and the Sounding event.
                AddHandler Player.Playing, AddressOf Changed
                AddHandler Player.Playing, AddressOf Began
                AddHandler Player.Paused, AddressOf Changed
                AddHandler Player.Stopped, AddressOf Changed
                AddHandler Player.EndReached, AddressOf Finished
                Return True
            Catch ex As Exception
                Player = Nothing : Engine = Nothing
                Return False
            End Try
        End With
    End Function

    ''' <summary>
    ''' Notes the time the player reported and when, so the position can be filled in between reports.
    ''' </summary>
    Private Sub Moved(ByVal sender As Object, ByVal e As MediaPlayerTimeChangedEventArgs)
        ' Time and timestamp go into one new tuple, so a reader on another thread never sees one
        ' without the other.
        Heard = Tuple.Create(e.Time, Stopwatch.GetTimestamp())
        Report()
    End Sub

    Private Sub Grew(ByVal sender As Object, ByVal e As MediaPlayerLengthChangedEventArgs)
        Report()
    End Sub

    Private Sub Changed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            BeginInvoke(CType(AddressOf Report, Action))
        Catch ex As Exception
        End Try
    End Sub

    Public Event Sounding()

    Private Sub Began(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            BeginInvoke(CType(Sub() RaiseEvent Sounding(), Action))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Prioritize(ByVal Playing As Boolean)
        ' Raise and Lower are called only on a change, so each raise from this box is matched by
        ' at most one lower. Dispose lowers a raised one.
        If Playing = Urgent Then Exit Sub
        Urgent = Playing
        If Playing Then SoundPriority.Raise() Else SoundPriority.Lower()
    End Sub

    Private Sub Finished(ByVal sender As Object, ByVal e As EventArgs)
        ReachedEnd = True
        Report()
    End Sub

    Private Sub Report()
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        Try
            ' libVLC raises its events on its own threads, so Report runs again on the window
            ' thread.
            If InvokeRequired Then BeginInvoke(CType(AddressOf Report, Action)) : Exit Sub
            If Player Is Nothing Then Exit Sub

            Apply() : Prioritize(Player.IsPlaying)
            ' A seek asked for before playing began is applied once, on the first report that
            ' finds the player playing.
            If ResumeAt >= 0 AndAlso Player.IsPlaying Then
                Dim at As Long = ResumeAt : ResumeAt = -1
                Try : Player.Time = at : Catch ex As Exception : End Try
            End If
            ' While a still is parked the film is kept paused; if playing started anyway, it is
            ' paused again.
            If Parked >= 0 AndAlso Player.IsPlaying Then
                Try : Player.SetPause(True) : Catch ex As Exception : End Try
            End If
            Dim L As Long = Player.Length
            If L <= 0 AndAlso Loaded IsNot Nothing Then L = Loaded.Duration
            ' The busy indicator goes once the length is known, from the player or from the parse,
            ' or once playing has begun.
            If L > 0 OrElse Player.IsPlaying Then Waiting(False)

            ' While parked, the bar shows the parked place rather than the player's time.
            Bar.Show_(Player.IsPlaying, If(Parked >= 0, Parked, Player.Time), L)
            Bar.Loud(Loudness, Silenced)
            Subtitled()
            If ReachedEnd Then
                ReachedEnd = False
                ' Finished sets the flag on libVLC's thread, and full screen is left here on the
                ' window thread.
                If IsFullScreen Then Stage_.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    '##################################################################################
    ' Keys: left and right skip, space plays and pauses.

    <DllImport("user32.dll")> Private Shared Function GetAsyncKeyState(ByVal Key As Integer) As Short : End Function

    <DllImport("user32.dll")> Private Shared Function GetForegroundWindow() As IntPtr : End Function

    ''' <summary>
    ''' The keys are polled from the whole desktop, so they are listened to only while this box
    ''' shows and its form, or its full-screen stage, is the window in front.
    ''' </summary>
    Private Function Listening() As Boolean
        If IsDisposed OrElse Not Visible Then Return False
        Dim Front As IntPtr = GetForegroundWindow()
        Dim Form As Form = FindForm()
        If Form IsNot Nothing AndAlso Form.IsHandleCreated AndAlso Form.Handle = Front Then Return True
        Return IsFullScreen AndAlso Stage_.IsHandleCreated AndAlso Stage_.Handle = Front
    End Function

    Private Sub Keys_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Keys_.Tick
        Try
            ' Clearing the held keys means a key still held when listening resumes counts as one
            ' fresh press.
            If Not Listening() Then KeysDown.Clear() : Exit Sub
            For Each K As Integer In {VK_LEFT, VK_RIGHT, VK_SPACE}
                ' Bit &H8000 means the key is down now. Bit &H1 means it was pressed since the
                ' previous call, which catches a tap shorter than the 100 ms interval.
                Dim state As Integer = GetAsyncKeyState(K), down As Boolean = (state And &H8000) <> 0
                Dim pressed As Boolean = (down AndAlso Not KeysDown.Contains(K)) OrElse (state And &H1) <> 0
                ' Remembering held keys makes a key held across several ticks act once, not once
                ' per tick.
                If down Then KeysDown.Add(K) Else KeysDown.Remove(K)
                If Not pressed Then Continue For
                Select Case K
                    Case VK_LEFT : Nudge(-5000)
                    Case VK_RIGHT : Nudge(5000)
                    Case VK_SPACE : If ContainsFocus Then Toggle()
                End Select
            Next
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' These codes equal the Keys values with no modifier, so Shift+Left and the like pass
        ' through. While this box has focus and is not full screen, the three keys are swallowed
        ' so the focused child does not act on them as well.
        If (keyData = VK_SPACE OrElse keyData = VK_LEFT OrElse keyData = VK_RIGHT) AndAlso ContainsFocus AndAlso Not IsFullScreen Then Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Raised when a step forward or back is asked for; the host supplies the frame.
    ''' </summary>
    Public Event StepAsked(ByVal Forward As Boolean)
    Public Event Stilled()

    ''' <summary>
    ''' Counts every change of position.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Moves() As Integer
        Get
            Return Moves_
        End Get
    End Property

    Public Event MovedOn()

    ''' <summary>
    ''' Whether the step buttons are offered for films.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Steps() As Boolean
        Get
            Return _Steps
        End Get
        Set(ByVal Value As Boolean)
            _Steps = Value
            Offer()
        End Set
    End Property

    ''' <summary>
    ''' Whether the bar shows the step buttons now.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property StepsShown() As Boolean
        Get
            Return Bar.Steps
        End Get
    End Property

    ''' <summary>
    ''' True when a subtitle track is selected.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ShowsWords() As Boolean
        Get
            Try
                Return Player IsNot Nothing AndAlso Player.Spu >= 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shows the step buttons only for a film, and only when asked for.
    ''' </summary>
    Private Sub Offer()
        Bar.Steps = _Steps AndAlso Wanted <> "" AndAlso Playback.IsFilm(Wanted)
    End Sub

    ''' <summary>
    ''' The current position in milliseconds: the parked or paused place when there is one, else the running time.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Position() As Long
        Get
            If Parked >= 0 Then Return Parked
            If StillAt >= 0 Then Return StillAt
            Try
                If Player IsNot Nothing Then Return Math.Max(CLng(0), Running())
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The player's time, advanced by the time since it was last reported (at most 600 ms) while playing.
    ''' </summary>
    Private Function Running() As Long
        Dim T As Long = Player.Time
        Dim H As Tuple(Of Long, Long) = Heard
        ' The extra time is added only while the player's time still equals the last reported one,
        ' so a seek that changes Player.Time drops the estimate. For example, 10000 ms reported
        ' 250 ms ago gives 10250; reported 900 ms ago it gives 10600, the cap.
        If Player.IsPlaying AndAlso H IsNot Nothing AndAlso H.Item1 = T Then
            Dim Since As Long = CLng(Net48.GetElapsedTime(H.Item2).TotalMilliseconds)
            Return T + Math.Max(0L, Math.Min(Since, 600L))
        End If
        Return T
    End Function

    ''' <summary>
    ''' Starts playing from the given place once the file is playing and its length is known.
    ''' </summary>
    Public Sub StartAt(ByVal Milliseconds As Long)
        StartingAt = Math.Max(CLng(0), Milliseconds)
        StartTimer.Start()
    End Sub

    Private Sub StartTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StartTimer.Tick
        Try
            If StartingAt < 0 Then StartTimer.Stop() : Exit Sub
            ' The timer keeps polling every 100 ms until the file plays and its length is known.
            ' Quiet sets StartingAt to -1, which stops the timer on the next tick.
            If Player Is Nothing OrElse Not Player.IsPlaying OrElse Player.Length <= 0 Then Exit Sub
            ' Playing never starts later than one second before the end. With a length of 60000
            ' and 90000 asked, it plays from 59000; with a length of 500 it plays from 0.
            Dim at As Long = Math.Min(StartingAt, Math.Max(CLng(0), Player.Length - 1000))
            StartingAt = -1
            StartTimer.Stop()
            Player.Time = at
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The length in milliseconds, or 0 while unknown.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Length() As Long
        Get
            Return Whole()
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HasEnded() As Boolean
        Get
            Try
                Return Player IsNot Nothing AndAlso Player.State = VLCState.Ended
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsPlaying() As Boolean
        Get
            Try
                Return Player IsNot Nothing AndAlso Player.IsPlaying
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Whether the loaded item has a video track.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HasVideo() As Boolean
        Get
            Try
                Return Player IsNot Nothing AndAlso Player.VideoTrackCount > 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The number of subtitle tracks.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SubtitleCount() As Integer
        Get
            Try
                Return If(Player Is Nothing, 0, Math.Max(0, Player.SpuCount))
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Plays, unless already playing.
    ''' </summary>
    Public Sub Play()
        If Not IsPlaying Then Toggle()
    End Sub

    ''' <summary>
    ''' Pauses, when playing.
    ''' </summary>
    Public Sub Pause()
        If IsPlaying Then Toggle()
    End Sub

    ''' <summary>
    ''' Goes to the given place in milliseconds.
    ''' </summary>
    Public Sub JumpTo(ByVal Milliseconds As Long)
        Moves_ += 1 : RaiseEvent MovedOn()
        Try
            ResumeAt = -1 : StillAt = -1
            Unpark()
            If Player Is Nothing OrElse Player.Length <= 0 Then Exit Sub
            ' The target is clamped to 0 through Length, and nothing happens while the length is
            ' unknown.
            Player.Time = Math.Max(CLng(0), Math.Min(CLng(Player.Length), Milliseconds))
            Resync()
        Catch ex As Exception
        End Try
    End Sub

    '########################################################################
    ' Parking: a still picture shown over the rectangle at a given place.

    ''' <summary>
    ''' Whether a still picture is parked over the rectangle.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsParked() As Boolean
        Get
            Return Parked >= 0
        End Get
    End Property

    ''' <summary>
    ''' The context menu of the parked picture.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ParkedMenu() As ContextMenuStrip
        Get
            Return _ParkedMenu
        End Get
        Set(ByVal Value As ContextMenuStrip)
            _ParkedMenu = Value
            If Parked >= 0 Then Sleeve.ContextMenuStrip = _ParkedMenu
        End Set
    End Property

    ''' <summary>
    ''' Whether the parked picture carries its menu now.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ParkedMenuShown() As Boolean
        Get
            Return Parked >= 0 AndAlso Sleeve.ContextMenuStrip IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shows a message in the caption for two seconds while parked, then puts the caption back.
    ''' </summary>
    Public Sub Tell(ByVal Message As String)
        If Parked < 0 Then Exit Sub
        If Not TellTimer.Enabled Then TellBack = Bar.Caption
        TellTimer.Stop()
        Bar.Caption = If(Message, "")
        TellTimer.Start()
    End Sub

    ''' <summary>
    ''' The parked picture, or Nothing.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ParkedPicture() As Image
        Get
            Return If(Parked >= 0, Sleeve.Image, Nothing)
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ParkedCaption() As String
        Get
            Return If(Parked >= 0, Bar.Caption, "")
        End Get
        Set(ByVal Value As String)
            If Parked >= 0 Then Bar.Caption = If(Value, "")
        End Set
    End Property

    ''' <summary>
    ''' The text the bar's clock shows.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ClockShows() As String
        Get
            Return Bar.ClockText
        End Get
    End Property

    ''' <summary>
    ''' The size of the video surface, or of the whole box while the surface is too small.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PictureSize() As Size
        Get
            Dim Actual As Size = Screen_.ClientSize
            ' A surface under 16 px on either side yields the box's own size instead.
            Return If(Actual.Width >= 16 AndAlso Actual.Height >= 16, Actual, ClientSize)
        End Get
    End Property

    ''' <summary>
    ''' Raised when the video surface changes size.
    ''' </summary>
    Public Event PictureResized()

    ''' <summary>
    ''' Pauses and asks the host for the next or previous frame.
    ''' </summary>
    Public Sub StepForward()
        Stepping(True)
    End Sub

    Public Sub StepBack()
        Stepping(False)
    End Sub

    Private Sub Stepping(ByVal Forward As Boolean)
        If Player Is Nothing OrElse Wanted = "" OrElse Not Bar.Steps Then Exit Sub
        Try
            ' The place is noted before pausing, so that the host's step and later skips start
            ' from it.
            If Player.IsPlaying Then StillAt = Math.Max(CLng(0), Running()) : Player.SetPause(True)
        Catch ex As Exception
        End Try
        RaiseEvent StepAsked(Forward)
    End Sub

    Public Sub Park(ByVal Picture As Image, ByVal At As Long)
        If Picture Is Nothing OrElse Wanted = "" Then Exit Sub
        Try
            If Player IsNot Nothing AndAlso Player.IsPlaying Then Player.SetPause(True)
        Catch ex As Exception
        End Try
        ' The picture is copied, so the caller keeps and disposes its own. The previous sleeve
        ' picture, album art included, is let go first.
        LetGo() : Sleeve.Image = New Bitmap(Picture)
        Sleeve.SizeMode = PictureBoxSizeMode.Zoom : Sleeve.Visible = True
        Sleeve.ContextMenuStrip = _ParkedMenu
        Sleeve.BringToFront()
        ' In full screen the sleeve and the bar share the stage window, so the bar is brought back
        ' above the still.
        If IsFullScreen Then Bar.BringToFront()
        ' The place is clamped at 0 because -1 means not parked.
        Parked = Math.Max(CLng(0), At) : Bar.Caption = ""
        Bar.Show_(False, Parked, Whole())
    End Sub

    Private Sub Unpark()
        If Parked < 0 Then Exit Sub
        Parked = -1
        TellTimer.Stop() : Bar.Caption = ""
        LetGo()
        Sleeve.Visible = False
        Sleeve.ContextMenuStrip = Nothing
    End Sub

    Private Sub TellTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TellTimer.Tick
        TellTimer.Stop()
        ' The old caption comes back only if the still is still parked.
        If Parked >= 0 Then Bar.Caption = TellBack
    End Sub

    Private Function Whole() As Long
        Try
            If Player IsNot Nothing AndAlso Player.Length > 0 Then Return Player.Length
            If Loaded IsNot Nothing Then Return Loaded.Duration
        Catch ex As Exception
        End Try
        Return 0
    End Function

    '##################################################################################

    ''' <summary>
    ''' Whether the rectangle is shown full screen.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsFullScreen() As Boolean
        Get
            Return Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed
        End Get
    End Property

    ''' <summary>
    ''' Switches full screen on or off: the video, the picture and the bar are moved onto a full-screen window.
    ''' </summary>
    Public Sub FullScreen()
        ' Calling again while in full screen closes the stage. FormClosed then brings the controls
        ' back through Home.
        If IsFullScreen Then Stage_.Close() : Exit Sub

        Dim S As New Stage(Me)
        S.Host(Screen_, Sleeve, Trouble)
        ' A host's bar, when one is given, goes on stage instead of this box's own.
        Dim L As TransportBar = If(HostBar, Bar)
        S.Float(L)
        If Parked >= 0 Then Sleeve.BringToFront() : L.BringToFront()
        AddHandler S.Toggled, Sub()
                                  If HostToggle IsNot Nothing Then HostToggle.Invoke() Else Toggle()
                              End Sub
        AddHandler S.Skipped, Sub(Forward As Boolean)
                                  If HostNudge IsNot Nothing Then HostNudge.Invoke(If(Forward, 5000L, -5000L)) Else Nudge(If(Forward, 5000, -5000))
                              End Sub
        AddHandler S.FormClosed, Sub() Home()
        ' Stage_ is set before Show, so IsFullScreen already holds while the window opens.
        Stage_ = S
        L.OnStage = True
        S.Show(FindForm())
        L.Focus()
    End Sub

    ''' <summary>
    ''' The bar of the hosting view, used in full screen instead of this box's own.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property HostBar() As TransportBar

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property HostToggle() As Action

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property HostNudge() As Action(Of Long)

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property HostRestore() As Action

    ''' <summary>
    ''' Takes the controls back from the full-screen window when it closes.
    ''' </summary>
    Private Sub Home()
        Stage_ = Nothing
        Try
            If IsDisposed Then Exit Sub
            ' The controls are added again in the constructor's order, so docking and stacking
            ' match the start.
            Controls.Add(Screen_)
            Controls.Add(Sleeve)
            Controls.Add(Trouble)
            ' A host's bar is given back to the host; this box's own bar is docked again at the bottom.
            If HostBar IsNot Nothing Then HostBar.OnStage = False : HostRestore?.Invoke() Else Bar.Visible = True : Bar.Dock = DockStyle.Bottom : Controls.Add(Bar) : Bar.OnStage = False
            If Parked >= 0 Then Sleeve.BringToFront()
        Catch ex As Exception
        End Try
    End Sub

    '##################################################################################
    ' Skipping.

    ''' <summary>
    ''' Skips by the given milliseconds, from the parked or paused place when there is one.
    ''' </summary>
    Public Sub Nudge(ByVal Milliseconds As Long)
        Moves_ += 1 : RaiseEvent MovedOn()
        Try
            ' The paused place counts only when stepping is offered; otherwise a skip goes from
            ' the player's own time. Parked at 12000, a skip of -5000 goes to 7000; from 3000 it
            ' goes to 0.
            Dim from As Long = If(Parked >= 0, Parked, If(_Steps, StillAt, -1))
            ResumeAt = -1 : StillAt = -1
            Unpark()
            ' Without a known length nothing moves, though the still and any pending seek are
            ' still dropped.
            If Player Is Nothing OrElse Player.Length <= 0 Then Exit Sub
            If from < 0 Then from = Player.Time
            Player.Time = Math.Max(CLng(0), Math.Min(CLng(Player.Length), from + Milliseconds))
            Resync()
        Catch ex As Exception
        End Try
    End Sub

    '##################################################################################
    ' Subtitles.

    Private Sub Subtitled()
        If Player Is Nothing Then Exit Sub
        Dim n As Integer = 0
        Try : n = Player.SpuCount : Catch ex As Exception : End Try
        Bar.HasWords = n > 0
        ' A default track is chosen once per file, and only after playing has begun. Present
        ' clears Chose for the next file.
        If Chose OrElse n <= 0 OrElse Not Player.IsPlaying Then Exit Sub
        Try
            If Player.Spu < 0 Then
                ' TrackDescription is a structure, so the cast to Nullable lets FirstOrDefault
                ' return Nothing when no track qualifies. Without it, the default is a blank entry
                ' whose Id of 0 would be selected. Ids below zero mark the entry that turns
                ' subtitles off.
                Dim pick As TrackDescription? = Player.SpuDescription.Cast(Of TrackDescription?)().FirstOrDefault(Function(T) T.Value.Id >= 0)
                If pick.HasValue Then Player.SetSpu(pick.Value.Id)
            End If
            Chose = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Captions()
        CaptionsOn(Bar)
    End Sub

    ''' <summary>
    ''' Opens the menu of subtitle tracks at the given bar's subtitle button.
    ''' </summary>
    Friend Sub CaptionsOn(ByVal Anchor As TransportBar)
        If Player Is Nothing Then Exit Sub
        Dim Choosing As New ContextMenuStrip()
        Dim current As Integer = -1
        Try : current = Player.Spu : Catch ex As Exception : End Try
        Try
            For Each T As TrackDescription In Player.SpuDescription
                Dim Id As Integer = T.Id
                ' Id is a fresh variable on each pass, so each item's handler selects its own
                ' track. Id -1 is the entry that turns subtitles off.
                Dim pick As New ToolStripMenuItem(If(Id < 0, "None", If(String.IsNullOrEmpty(T.Name), "Track " & Id, T.Name))) With {.Checked = (Id = current)}
                AddHandler pick.Click, Sub()
                                           ' Chose stops Subtitled from overriding the user's
                                           ' pick.
                                           Try : Player.SetSpu(Id) : Chose = True : Catch ex As Exception : End Try
                                       End Sub
                Choosing.Items.Add(pick)
            Next
        Catch ex As Exception
        End Try
        If Choosing.Items.Count = 0 Then Choosing.Items.Add(New ToolStripMenuItem("No subtitles in this film") With {.Enabled = False})
        AddHandler Choosing.Closed, Sub() Anchor.BeginInvoke(New MethodInvoker(AddressOf Choosing.Dispose))
        Choosing.Show(Anchor, New Point(Anchor.WordsAt, 0))
    End Sub

    ''' <summary>
    ''' The subtitle files beside a film whose names begin with the film's name.
    ''' </summary>
    Private Shared Function Sidecars(ByVal Film As String) As List(Of String)
        Dim Found As New List(Of String)
        Try
            Dim folder As String = Path.GetDirectoryName(Film), name As String = Path.GetFileNameWithoutExtension(Film)
            For Each F In Directory.EnumerateFiles(folder, name & "*.*")
                Select Case Path.GetExtension(F).ToLowerInvariant()
                    Case ".srt", ".ass", ".ssa", ".vtt"
                        Dim [set] As String = Path.GetFileNameWithoutExtension(F).Substring(name.Length)
                        ' The part of the name after the film's name must be empty or begin with a
                        ' dot. For "Film.mkv", "Film.srt" and "Film.en.srt" are taken but
                        ' "Film2.srt" is not, although the search pattern matches all three.
                        If [set] = "" OrElse [set].StartsWith(".") Then Found.Add(F)
                End Select
            Next
        Catch ex As Exception
        End Try
        Return Found
    End Function

    '##################################################################################

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Try
                If IsFullScreen Then Stage_.Close()
            Catch ex As Exception
            End Try
            Try
                If Held_ IsNot Nothing Then Held_.Dispose() : Held_ = Nothing : RaiseEvent WaitOver(Me)
            Catch ex As Exception
            End Try
            Try
                Prioritize(False)
                Keys_.Stop() : Keys_.Dispose()
                Resyncing.Dispose()
                TellTimer.Stop() : TellTimer.Dispose()
                StartTimer.Stop() : StartTimer.Dispose()
                ' The video view is detached before the player it shows is disposed.
                If Player IsNot Nothing Then Screen_.MediaPlayer = Nothing : Player.Dispose() : Player = Nothing
                ' Retire defers the disposal when the item is still being parsed.
                If Loaded IsNot Nothing Then Retire(Loaded) : Loaded = Nothing
                ' The engine is shared by every box through Warm, so it is only dropped here,
                ' never disposed.
                Engine = Nothing
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
