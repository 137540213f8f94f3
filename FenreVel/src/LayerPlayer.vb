Imports System.IO
Imports System.Threading
Imports NAudio.Wave
''' <summary>Play what's on the audio layers with NAudio</summary>
Public NotInheritable Class LayerPlayer : Implements IDisposable

    Public Event Status(Message As String)

    Public Event Stopped()

    'Link to what shows and moves the play back cursor
    Private ReadOnly Owner As System.Windows.Forms.Control
    Private ReadOnly View As TimeView

    'Follow the play back cursor while playing
    Private ReadOnly Follower As New System.Windows.Forms.Timer With {.Interval = 30}

    'Play what's on the audio layers
    Private Output As IWavePlayer 'The playing output
    Private Mixer As LayerMixer 'The mixer that is feeding it

    'Note what is playing for the follower
    Private StartedAt As Double 'The instant of the play back cursor moment the play started
    ''' <summary>
    ''' Busy keeps PlayAsync and PrepareAsync from starting twice while one is awaiting.
    ''' </summary>
    Private Busy As Boolean 'True while the prepare or the starting of the play is under way
    Private Ticks As Integer 'A count of the follower ticks, to note the status now and again

    'Whether there is playing audio
    Public ReadOnly Property IsPlaying As Boolean
        Get
            ' Stays true from the start of play until Release, including the time after a stop is
            ' requested but before the driver ends.
            Return Output IsNot Nothing
        End Get
    End Property

    'The audio layers that take part in the play
    Private Function AudioLayers() As List(Of LayerAudio)
        ' Only visible layers are mixed or prepared.
        Return View.Attached.OfType(Of LayerAudio)().Where(Function(One As LayerAudio) One.Visible).ToList()
    End Function

    'The audio clips of an audio layer
    Private Shared Function SoundOf(One As LayerAudio) As IEnumerable(Of ClipAudio)
        ' Clips with an empty source path have nothing to play and are skipped everywhere.
        Return One.Items.OfType(Of ClipAudio)().Where(Function(Clip As ClipAudio) Clip.SourcePath <> "")
    End Function

    'Whether there is any clip to play that is not yet stretched and chopped
    Public Function NeedsPreparing() As Boolean
        Return AudioLayers().Any(Function(One As LayerAudio) SoundOf(One).Any(Function(Clip As ClipAudio) Not ClipRender.IsReady(Clip)))
    End Function

    'The file where the play is noted as it happens, for the glitch that is just gone by
    Public Shared ReadOnly Property JournalPath As String
        Get
            Return Path.Combine(ClipRender.Folder, "Playing.log")
        End Get
    End Property

    'Note a line in the play journal, with the time of day
    Private Shared Sub Journal(Line As String)
        Try
            Directory.CreateDirectory(ClipRender.Folder)
            ' Any failure to write is swallowed, so the journal can never break playback.
            File.AppendAllText(JournalPath, DateTime.Now.ToString("HH:mm:ss.fff") & "  " & Line & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    'Show the waiting cursor and the busy arrow while the sound is prepared
    Private Sub SetWait(On_ As Boolean)
        ' The form may have been closed while awaiting, so it is checked before it is touched.
        If Owner IsNot Nothing AndAlso Not Owner.IsDisposed Then
            Owner.UseWaitCursor = On_
            If On_ Then System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        End If
    End Sub

    'Make the per layer mix description of the play, read on the driver thread
    'The description holds the clip paths instead of the clip objects
    Private Function Snapshot() As List(Of MixLayer)
        'Gather the layers that are playing
        Dim Layers As List(Of LayerAudio) = AudioLayers()
        'Pick the included part of the play
        Dim Picked As Boolean = LayerRule.AnyOf(Layers, Function(One As LayerAudio) One.Included)

        'Put the level settings and the played clips of the rendered file into the description of each layer
        Dim Mixes As New List(Of MixLayer)()
        For Each One As LayerAudio In Layers
            'Take the level settings of the layer and whether it is part of the playing
            Dim Mix As New MixLayer() With {.Volume = One.Volume, .Pan = One.Pan, .Heard = LayerRule.TakesPart(One.Excluded, One.Included, Picked)}
            'Put the stretched and chopped clips of the file on the layer as the clips of the timeline that need the file
            For Each Clip As ClipAudio In SoundOf(One)
                ' A rendered clip whose file is missing is left out of the mix entirely, not
                ' played from its source.
                If ClipRender.NeedsRender(Clip) Then
                    'The clip's timing is set and the file is different from its source
                    If File.Exists(ClipRender.PathFor(Clip)) Then Mix.Clips.Add(New MixClip() With {.Start = Clip.Start, .Finish = Clip.Finish, .Path = ClipRender.PathFor(Clip), .Offset = 0.0, .Gain = Clip.Gain})
                Else
                    'The timing is not set or the file is the same as its source, so play the source file straight and no wait
                    Mix.Clips.Add(New MixClip() With {.Start = Clip.Start, .Finish = Clip.Finish, .Path = Clip.SourcePath, .Offset = Clip.SourceStart, .Gain = Clip.Gain})
                End If
            Next
            Mixes.Add(Mix)
        Next
        Return Mixes
    End Function

    'Stop the play
    Public Sub [Stop]()
        If Output IsNot Nothing Then
            Try
                ' Release happens in Ended once the driver stops, not here.
                Output.Stop() 'Request the stop, which the driver carries out and raises the ended moment
            Catch ex As Exception
                'The engine was already disposed or failed, so fall back on the immediate release
                Release()
            End Try
        End If
    End Sub

    'Follow the play back moment to show it on the moving cursor
    Private Sub Follow(sender As Object, e As EventArgs)
        If Output IsNot Nothing Then
            Try
                'Read where the play has got to from the driver, the moment the audio is actually leaving the machine
                Dim Elapsed As Double = DirectCast(Output, IWavePosition).GetPosition() / 384000.0
                View.Position = StartedAt + Elapsed
                Ticks += 1
                ' At 30 ms a tick, every 15 ticks notes the status about every 0.45 s.
                If Ticks Mod 15 = 0 AndAlso Mixer IsNot Nothing Then
                    RaiseEvent Status("Playing " & LayerBasic.TimeText(StartedAt + Elapsed, 0.1) & "   output level " & LayerAudio.LevelWords(Mixer.RecentPeak) & " (full scale is 0 dB)")
                    'Note it in the journal, for the glitch that is too quick to be caught at the screen
                    Journal("at " & LayerBasic.TimeText(StartedAt + Elapsed, 0.01) & "  played " & Elapsed.ToString("0.00") & " s  peak " & LayerAudio.LevelWords(Mixer.RecentPeak) & "  slow reads " & CStr(Mixer.SlowReads) &
                        "  longest read " & Mixer.LongestRead.ToString("0.0") & " ms  device " & Output.PlaybackState.ToString())
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    'The playing reached the end or was stopped or failed
    Private Sub Ended(sender As Object, e As StoppedEventArgs)
        ' An exception here means the device failed rather than reaching the end or being stopped.
        Dim Detail As String = If(e.Exception Is Nothing, "", ": " & e.Exception.Message)
        'Release the device and the mixer
        Release()
        RaiseEvent Status(If(Detail = "", "Stopped.", "Stopped" & Detail))
        RaiseEvent Stopped()
    End Sub

    'Release the device and the mixer
    Private Sub Release()
        Follower.Stop()
        If Output IsNot Nothing Then
            ' Unhook Ended before disposing, so a stop raised while the device is torn down cannot
            ' call Ended and enter Release again.
            RemoveHandler Output.PlaybackStopped, AddressOf Ended
            Try
                Output.Dispose()
            Catch ex As Exception
            End Try
            Output = Nothing
        End If
        If Mixer IsNot Nothing Then
            Mixer.Dispose()
            Mixer = Nothing
        End If
    End Sub

    'Make the stretched and chopped file of every clip that needs it, so the play can start at once
    'Return whether the sound is ready to play
    Public Async Function PrepareAsync() As Task(Of Boolean)
        'Do not prepare again while a prepare or the play is already under way
        If Busy Then Return False
        'Gather the clips that still need their file
        Dim Needers As List(Of ClipAudio) = AudioLayers().SelectMany(Function(One As LayerAudio) SoundOf(One)).Where(Function(Clip As ClipAudio) Not ClipRender.IsReady(Clip)).ToList()
        ' Nothing to make, so return before Busy and the wait cursor are touched.
        If Needers.Count = 0 Then Return True
        Busy = True
        SetWait(True)
        Dim Seemed As Boolean = True
        Try
            For Count As Integer = 0 To Needers.Count - 1
                Dim Clip As ClipAudio = Needers(Count)
                RaiseEvent Status("Making the stretched sound of " & Clip.Text & " (" & (Count + 1).ToString() & " of " & Needers.Count.ToString() & ")...")
                Dim Bad As String = Await ClipRender.MakeAsync(Clip)
                If Bad <> "" Then
                    Seemed = False
                    RaiseEvent Status("Could not stretch " & Clip.Text & ": " & Bad)
                End If
            Next
        Finally
            SetWait(False)
            ' Cleared in Finally, so a render that throws does not leave the player refusing every
            ' later play.
            Busy = False
        End Try
        Return Seemed
    End Function

    'Stop the play if it is running
    'Otherwise make sure the sound is ready to play
    'Play from the value of the time cursor
    'Follow the moving time cursor
    'Return at once while the output plays on the driver thread
    Public Async Function PlayAsync() As Task
        'Stop a play that is running instead of starting another
        If IsPlaying Then
            ' A second play request while playing acts as a stop.
            [Stop]()
            Return
        ElseIf Busy Then
            ' A prepare or a start is already under way, so this request is dropped.
            Return
        End If

        'Make the files of the clips that need them, waiting for any that are still being stretched
        Await PrepareAsync()
        'Check the form is still there, in case it was closed while waiting
        If Owner Is Nothing OrElse Owner.IsDisposed Then Return

        'Make the mix description of the play, read on the driver thread
        Dim Mixes As List(Of MixLayer) = Snapshot()
        ' Nothing to mix, whether there are no layers or no clip has a usable file.
        If Not Mixes.Any(Function(One As MixLayer) One.Clips.Count > 0) Then
            RaiseEvent Status(If(AudioLayers().Count = 0, "There is no audio layer to play.", "There is no sound to play: no audio layer has a file on it yet. Add one first."))
            Return
        End If

        'Start the play from the spot the time cursor is on
        StartedAt = View.Position
        Dim Mixed As New LayerMixer(Mixes, StartedAt)
        'If the spot is at or past the end of the sound, play from the start
        If StartedAt >= Mixed.LengthSeconds - 0.01 Then
            StartedAt = 0
            ' The mixer built for the old spot is replaced, so dispose it rather than drop it.
            Mixed.Dispose()
            Mixed = New LayerMixer(Mixes, 0)
        End If
        RaiseEvent Status("Getting the sound ready...")
        Busy = True
        SetWait(True)
        Try
            'Read the first blocks of every clip now, before the clocked timer is held by the driver, so a slow disk does not hold the timer up at the start
            Await Task.Run(Sub() Mixed.Prepare())
        Catch
            ' This mixer was never handed to the output, so Release would not dispose it.
            Mixed.Dispose()
            Throw
        Finally
            SetWait(False)
            Busy = False
        End Try

        'Check the form is still there, in case it was closed while the sound was being read
        If Owner Is Nothing OrElse Owner.IsDisposed Then
            ' This mixer was never handed to the output, so Release would not dispose it.
            Mixed.Dispose()
            Return
        End If

        Try
            ' Mixer is set before Init, so if Init or Play throws, Release in the Catch still
            ' disposes the mixer.
            Mixer = Mixed

            'Play through waveOut, the plain Windows output
            'The latency and the buffers are set a little wide to steady the first and last bumps of the sound
            Output = Decks.Outlet(120, 3)

            'Note what the play is of, the one time when a glitch is being looked into
            Journal("---- play from " & LayerBasic.TimeText(StartedAt, 0.01) & ", " & CStr(Mixes.Sum(Function(One As MixLayer) One.Clips.Count)) & " clip(s) on " & CStr(Mixes.Count) & " layer(s); " &
                String.Join("; ", Mixes.Select(Function(One As MixLayer) "volume " & One.Volume.ToString("0.00") & " pan " & One.Pan.ToString("0.00") & " heard " & CStr(One.Heard))))

            'Watch for the play reaching the end and stopping
            AddHandler Output.PlaybackStopped, AddressOf Ended
            ' The handler is attached before Init and Play, so a device that fails at once still
            ' reaches Ended and gets released.
            Output.Init(Mixer)
            Output.Play()
            Follower.Start()
            RaiseEvent Status("Playing from " & LayerBasic.TimeText(StartedAt, 0.01) & ".")
        Catch ex As Exception
            RaiseEvent Status("Could not play: " & ex.Message)
            Release()
        End Try
    End Function

    'Link the player to what shows the play back cursor
    Public Sub New(NewOwner As System.Windows.Forms.Control, NewView As TimeView)
        Owner = NewOwner
        View = NewView
        AddHandler Follower.Tick, AddressOf Follow
    End Sub

    'Release the device and the follower
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unhook the tick first, so Follow cannot run against a half-released player.
        RemoveHandler Follower.Tick, AddressOf Follow
        Release()
        Follower.Dispose()
    End Sub

End Class
