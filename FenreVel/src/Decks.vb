Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.CoreAudioApi.Interfaces
Imports NAudio.Vorbis
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

''' <summary>
''' The running mixer at the heart of playback.
''' Two decks, a main one and a preview one (a.k.a. the headphones), feed a single mixing sample chain that goes out through the
''' default output device. Every source is decoded to floating point and mixed in floating point.
''' A source is resampled when its rate differs from the output's and remapped to the output's channel layout, all inside the mixer,
''' so one speaker stream serves mono, stereo, and surround alike.
''' 
''' Each deck holds an "arm". It reads one file, applies its own replay-gain trim,
''' and carries and slides a playback gain. The deck can play, pause, seek and set to a specific level.
'''
''' The speaker stream pulls from the arms on its own render thread. The sound priority is raised while any music
''' is audible and lowered again when none is.
'''
''' The speaker stream is reopened on device errors, on default device changes and when the output's shape has to change.
''' </summary>
Public Class Decks
    Implements IDisposable

    ''' <summary>
    ''' Raised on the mixer's render thread, so be careful, when a deck's file runs to its natural end.
    ''' Not raised after a <see cref="Stop_(Integer)"/>.
    ''' Deck: which deck has ended (Int32).
    ''' </summary>
    Public Event Ended(Deck As Integer)

    Private Shape As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(44100, 2)
    Private Places As Layout = Layout.Stereo
    Private Table As MixingSampleProvider
    Private Loudness As VolumeSampleProvider
    Private Speaker As IWavePlayer
    Private Level_ As Single = 0.8F

    'the two arms, 1 for the deck and 1 for the headphones
    Private ReadOnly Arms(1) As Arm

    'serializes speaker access and arm lifetime against every caller, so the render thread also reads under this lock
    Private ReadOnly Gate As New Object()

    Private Opened As WaveFormat = Nothing
    Private Starvings As Integer = 0

    'device watchers
    Private Finder As MMDeviceEnumerator = Nothing
    Private Watcher As Ears
    Private Soon As Threading.Timer = Nothing

    'sound priority state
    Private ReadOnly Urgency As New Object()
    Private Urgent As Boolean = False

    Public Sub New()
        Build()
        Listen()
    End Sub

    ''' <summary>
    ''' Builds or rebuilds the mixing sample chain.
    ''' Reuses the existing arms if and when they exist and puts them back on the new mixer.
    ''' </summary>
    Private Sub Build()
        'unwire the old mixer so it doesn't raise ended events any more
        If Table IsNot Nothing Then RemoveHandler Table.MixerInputEnded, AddressOf Arm_Ended

        'rebuild the mixing sample chain
        Table = New MixingSampleProvider(Shape) With {.ReadFully = True}
        AddHandler Table.MixerInputEnded, AddressOf Arm_Ended
        Loudness = New VolumeSampleProvider(Table) With {.Volume = Level_}
        For Each Arm As Arm In Arms
            If Arm Is Nothing Then Continue For
            ' Each arm is rebuilt for the new shape and only arms that were on the old mixer
            ' are added to the new one, so a loaded but unplayed arm stays off.
            Arm.Reshape(Shape, Places)
            If Arm.OnTable Then Table.AddMixerInput(Arm)
        Next
    End Sub

    ''' <summary>
    ''' Opens the speaker when it isn't open.
    ''' </summary>
    ''' <returns>
    ''' Returns True when output is open, False when it couldn't be opened.
    ''' </returns>
    Private Function Awake() As Boolean
        SyncLock Gate
            If Speaker IsNot Nothing Then Return True
            ' Opens are tried in order: the mixer's own rate and layout, then stereo at the
            ' same rate, then stereo at 44100 Hz; the first that plays wins and Opened records
            ' which one.
            Dim Branch As New List(Of (Format As WaveFormat, Target As Layout))
            Branch.Add((ChannelMap.Format(Shape.SampleRate, Places), Places))
            Branch.Add((WaveFormat.CreateIeeeFloatWaveFormat(Shape.SampleRate, 2), Layout.Stereo))
            Branch.Add((WaveFormat.CreateIeeeFloatWaveFormat(44100, 2), Layout.Stereo))
            For Each Jump As (Format As WaveFormat, Target As Layout) In Branch
                Try
                    Dim Writer As IWaveProvider = Wire(Jump.Format, Jump.Target)
                    Dim Player As IWavePlayer = Outlet(120, 3)
                    Player.Init(Writer)
                    Player.Play()
                    AddHandler Player.PlaybackStopped, AddressOf Speaker_Stopped

                    Speaker = Player
                    Opened = Jump.Format
                    Return True
                Catch ex As Exception

                End Try
            Next
            ' All three opens failed; Speaker stays Nothing so the next Play tries again from
            ' the first choice.
            Speaker = Nothing
            Logged("the output could not be opened at " & Shape.SampleRate & " Hz " & Places.ToString() & ", nor in stereo, nor at 44100 stereo")
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' The output device: Windows' waveOut, with its latency split over its buffers; away from
    ''' Windows (as under Mono), the stand-in that plays at the pace of sound and is heard nowhere.
    ''' </summary>
    Friend Shared Function Outlet(Latency As Integer, Buffers As Integer) As IWavePlayer
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return New SoundOutputStandIn()
        Return New WaveOutEvent With {.DesiredLatency = Latency, .NumberOfBuffers = Buffers}
    End Function

    Private Function Wire(Format As WaveFormat, Target As Layout) As IWaveProvider
        Dim Passed As ISampleProvider = Loudness
        ' Channels are mapped before resampling, and each step is added only when the device's
        ' format differs from the mixer's.
        If Not Target.SameAs(Places) Then Passed = New ChannelMap(Passed, Places, Target)
        If Format.SampleRate <> Passed.WaveFormat.SampleRate Then Passed = New WdlResamplingSampleProvider(Passed, Format.SampleRate)
        Return New Labeled(New SampleToWaveProvider(Passed), Format, AddressOf Took)
    End Function

    ''' <summary>
    ''' Returns how many times the output has starved for samples.
    ''' </summary>
    Public ReadOnly Property Starved() As Integer
        Get
            Return Starvings
        End Get
    End Property

    ''' <summary>
    ''' Called from the output-reading thread after each read.
    ''' </summary>
    ''' <param name="Milliseconds">Milliseconds it took to read.</param>
    Private Sub Took(Milliseconds As Long)
        ' WaveOutEvent splits the 120 ms latency over 3 buffers, about 40 ms each, so a read
        ' that takes longer than one buffer's worth of sound is counted as a starve.
        If Milliseconds <= 40 Then Return
        Interlocked.Increment(Starvings)
        Ledger.Note("output starved", Milliseconds)
    End Sub

    Private Shared Sub Logged(Line As String)
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Busy.Log))
            IO.File.AppendAllText(Busy.Log, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  Decks: " & Line & Environment.NewLine)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reopens the speaker at the default output's settings if one is already open.
    ''' Reopens the speaker stream when the default device changes.
    ''' Does nothing when the deck isn't open.
    ''' </summary>
    Public Sub Reopen()
        SyncLock Gate
            If Speaker Is Nothing Then Return
            Hush()
            Awake()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Call only under the gate, to close the output in use and clear its state.
    ''' Awake() will open the output again when it is needed.
    ''' </summary>
    Private Sub Hush()
        ' Speaker is cleared first so Awake sees the output as closed, and the handler is
        ' removed before Stop so closing it schedules no reopen.
        Dim Player As IWavePlayer = Speaker
        Speaker = Nothing
        If Player Is Nothing Then Return
        Try
            RemoveHandler Player.PlaybackStopped, AddressOf Speaker_Stopped
            Player.Stop()
            Player.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Re-shapes the mixed output. And rebuilds the loading/playing arms to fit the new output shape.
    ''' Restarts the speaking stream if and when it's open to continue playing the mixed output.
    ''' </summary>
    ''' <param name="Rate">Sample rate</param>
    ''' <param name="Target">The layout of the output channels.</param>
    Private Sub Reshape(Rate As Integer, Target As Layout)
        SyncLock Gate
            ' Nothing is torn down when the shape already matches, so playing the same deck
            ' again doesn't interrupt the output.
            If Rate = Shape.SampleRate AndAlso Target.SameAs(Places) Then Return

            'close the sample outputting stream if and when it's open so each arm can rebuild its pipeline to the new shape
            Dim Open As Boolean = Speaker IsNot Nothing
            Hush()
            Shape = WaveFormat.CreateIeeeFloatWaveFormat(Rate, Target.Count)
            Places = Target
            Build()
            ' The output is reopened only if it was open before; otherwise the next Play opens
            ' it.
            If Open Then Awake()
        End SyncLock
    End Sub

    ''' <summary>
    ''' A description of the outgoing speaker stream.
    ''' </summary>
    Public ReadOnly Property Output() As String
        Get
            SyncLock Gate
                ' Opened can differ from the mixer's shape when Awake fell back to stereo or
                ' to 44100 Hz.
                Return Shape.SampleRate & " Hz " & Places.ToString() & If(Opened Is Nothing, "", " (device: " & Opened.SampleRate & " Hz, " & Opened.Channels & " channels)")
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Fires when the speaker stream stops. An error on the device should reopen the output.
    ''' Then the music can be heard again.
    ''' </summary>
    Private Sub Speaker_Stopped(sender As Object, e As StoppedEventArgs)
        If e.Exception Is Nothing Then Return
        'controlled stops leave no exception and are ignored by this function
        Logged("output stopped: " & e.Exception.GetType().Name & ": " & e.Exception.Message & Environment.NewLine & e.Exception.StackTrace)
        Later()
    End Sub

    ''' <summary>
    ''' Starts to listen for default output device changes; when it happens, the speaker stream is reopened.
    ''' If not possible on the operating system there is no fallback code.
    ''' </summary>
    Private Sub Listen()
        Try
            Finder = New MMDeviceEnumerator()
            Watcher = New Ears(Me)
            Finder.RegisterEndpointNotificationCallback(Watcher)
        Catch ex As Exception
            Finder = Nothing
            Watcher = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Starts or restarts a short timer that reopens the output device a little after the device has changed.
    ''' </summary>
    Private Sub Later()
        SyncLock Gate
            If Soon Is Nothing Then
                ' One timer serves all requests; each new one pushes the reopen back to 400
                ' ms, so a burst of device events yields one reopen.
                Soon = New Threading.Timer(Sub() Reopen(), Nothing, 400, Threading.Timeout.Infinite)
            Else
                Soon.Change(400, Threading.Timeout.Infinite)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The level of the decks. Percent getting clamped 0–100.
    ''' </summary>
    Public Property Volume() As Integer
        Get
            Return CInt(Level_ * 100)
        End Get
        Set(Value As Integer)
            'simple level -> mixer state, no decoder, so the UI thread may write it directly.
            'the render thread draws volume from the mixer under the gate, so the write is under the gate too
            Level_ = Math.Max(0, Math.Min(100, Value)) / 100.0F
            SyncLock Gate
                Loudness.Volume = Level_
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Sets a file on either the deck or the headphones.
    ''' Will load a file but not start playing it.
    ''' Any playing or paused music will be stopped if the new music was loaded successfully.
    ''' </summary>
    ''' <param name="Deck">Which of the two decks to set a music file on.</param>
    ''' <param name="FullPath">The absolute path to the music file</param>
    ''' <returns>Returns true if the new music was successfully loaded and the old music was unloaded, false otherwise.</returns>
    Public Function Load(Deck As Integer, FullPath As String, Optional AsAlbum As Boolean = False) As Boolean
        ' Load and Retrim reject a deck outside 0 to 1; every other member indexes Arms
        ' directly, so such a deck throws there.
        If Deck < 0 OrElse Deck > 1 Then Return False
        Try
            'Loads file and opens decoders; complete the removal of previous music only when successful
            Dim Arm As New Arm(FullPath)
            Arm.Trim = ReplayGain.Factor(FullPath, AsAlbum)
            SyncLock Gate
                ' The new arm is fitted to the mixer's current shape and starts off the mixer,
                ' so nothing plays until Play.
                Arm.Reshape(Shape, Places)
                Unload(Deck)
                Arms(Deck) = Arm
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Plays a music file loaded on either the deck or the headphone, from where it was paused or from the start.
    ''' </summary>
    ''' <param name="Deck">The deck to play.</param>
    ''' <returns>Returns true if the music was played successfully. Returns false if there was no playable music on the deck.</returns>
    Public Function Play(Deck As Integer) As Boolean
        SyncLock Gate
            Dim Arm As Arm = Arms(Deck)
            If Arm Is Nothing Then Return False

            'reshape the output if necessary to match the arm's own sample rate and channel layout
            Reshape(Arm.NativeRate, Arm.NativePlaces)
        End SyncLock

        'prepare the sample outputting stream if it isn't already set up
        If Not Awake() Then Return False

        'put the arm on the mixer if needed and continue playing it
        SyncLock Gate
            Dim Arm As Arm = Arms(Deck)
            If Arm Is Nothing Then Return False
            If Not Arm.OnTable Then
                Table.AddMixerInput(Arm)
                Arm.OnTable = True
            End If
            Arm.Paused = False
            Prioritize()
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Pauses the music loaded on either the deck or the headphone.
    ''' </summary>
    ''' <param name="Deck">The deck to pause music on if there is any.</param>
    Public Sub Pause(Deck As Integer)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Paused = True
            Prioritize()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the music playing on either the deck or the headphone, and unloads it.
    ''' </summary>
    ''' <param name="Deck">The deck to stop playing on.</param>
    Public Sub Stop_(Deck As Integer)
        SyncLock Gate
            Unload(Deck)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks whether music is audible on either deck and raises or lowers the sound priority to match.
    ''' </summary>
    Private Sub Prioritize()
        'Is there audible music anywhere?
        Dim Active As Boolean = False
        For Index As Integer = 0 To 1
            Dim Arm As Arm = Arms(Index)
            If Arm IsNot Nothing AndAlso Arm.OnTable AndAlso Not Arm.Paused Then Active = True
        Next
        ' Urgent has its own lock because Prioritize also runs from the render thread through
        ' Arm_Ended; Raise and Lower are called only on a change, so they always alternate.
        SyncLock Urgency
            'only change when necessary
            If Active AndAlso Not Urgent Then
                Urgent = True
                SoundPriority.Raise()
            ElseIf Not Active AndAlso Urgent Then
                Urgent = False
                SoundPriority.Lower()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unloads the music file on either the deck or the headphone
    ''' The music is stopped, the decoder is disposed, and the output stream is not reshaped.
    ''' Safe to call on an empty deck.
    ''' </summary>
    ''' <param name="Deck">The deck to unload music from.</param>
    Private Sub Unload(Deck As Integer)
        Dim Arm As Arm = Arms(Deck)
        If Arm Is Nothing Then Return

        'empty the deck and update the sound priority
        Arms(Deck) = Nothing
        Prioritize()

        'unhook the arm from the mixer so the mixer doesn't keep reading it
        Try
            ' The gain is zeroed first so any read that still reaches the arm before its
            ' removal is silent.
            Arm.Set_(0)
        Catch ex As Exception
        End Try
        Try
            If Arm.OnTable Then Table.RemoveMixerInput(Arm)
        Catch ex As Exception
        End Try
        ' The reader is disposed only after the arm is off the mixer.
        Arm.Dispose()
    End Sub

    ''' <summary>
    ''' Tells whether or not a music is playing in either the deck or the headphone.
    ''' </summary>
    ''' <param name="Deck">Which of the two decks to check.</param>
    Public Function IsPlaying(Deck As Integer) As Boolean
        SyncLock Gate
            Return Arms(Deck) IsNot Nothing AndAlso Arms(Deck).OnTable AndAlso Not Arms(Deck).Paused
        End SyncLock
    End Function

    Public Function HasFile(Deck As Integer) As Boolean
        SyncLock Gate
            Return Arms(Deck) IsNot Nothing
        End SyncLock
    End Function

    Public Function FileOn(Deck As Integer) As String
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return ""
            Return Arms(Deck).FullPath
        End SyncLock
    End Function

    Public Function Position(Deck As Integer) As Long
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return 0
            Return Arms(Deck).Position
        End SyncLock
    End Function

    Public Function Length(Deck As Integer) As Long
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return 0
            Return Arms(Deck).Length
        End SyncLock
    End Function

    Public Function Shape_(Deck As Integer) As String
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return ""
            Return Arms(Deck).NativeRate & " Hz " & Arms(Deck).NativePlaces.ToString()
        End SyncLock
    End Function

    Public Sub Seek(Deck As Integer, Fraction As Single)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Seek(Fraction)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Refreshes the loaded music arm's replay gain trim.
    ''' Intended to call after the music file's replay gain has been recalculated on DB maintenance.
    ''' </summary>
    ''' <param name="Deck">Which deck to refresh the music on.</param>
    ''' <param name="AsAlbum">Which trim to read (track or album).</param>
    Public Sub Retrim(Deck As Integer, AsAlbum As Boolean)
        If Deck < 0 OrElse Deck > 1 Then Return

        'read from DB outside the gate to prevent blocking the render thread
        Dim Path As String = FileOn(Deck)
        If Path = "" Then Return
        Dim Trim As Single = ReplayGain.Factor(Path, AsAlbum)

        'only apply to the same file, so if the user quickly changed tracks, the trim doesn't leak onto the new music
        SyncLock Gate
            If Arms(Deck) IsNot Nothing AndAlso String.Equals(Arms(Deck).FullPath, Path, StringComparison.OrdinalIgnoreCase) Then
                Arms(Deck).Trim = Trim
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the raw gain of a deck at once.
    ''' </summary>
    ''' <param name="Gain">Raw gain value from 0 to 1.</param>
    Public Sub Level(Deck As Integer, Gain As Single)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Set_(Gain)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Smooths the loudness of the music between gains by fading in or out the volume in a short time.
    ''' Reduces audio popping or clicking when changing the playback effects.
    ''' </summary>
    ''' <param name="Deck">The deck to fade the music in or out.</param>
    ''' <param name="Gain">Raw gain value from 0 to 1.</param>
    ''' <param name="Milliseconds">Length in time for the fading in or out to the gain value.</param>
    Public Sub Slide(Deck As Integer, Gain As Single, Milliseconds As Integer)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Slide(Gain, Milliseconds)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Raised by the mixer's render thread when a decoded input-source ends.
    ''' Cleans up records and tells who needs to know a Deck has ended.
    ''' </summary>
    Private Sub Arm_Ended(sender As Object, e As SampleProviderEventArgs)
        Dim At As Arm = TryCast(e.SampleProvider, Arm)
        If At Is Nothing Then Return
        Dim Slot As Integer = -1
        For Index As Integer = 0 To 1
            ' An arm that has already left its slot matches no deck, so no Ended is raised for
            ' it.
            If ReferenceEquals(Arms(Index), At) Then Slot = Index
        Next
        ' The mixer has already dropped this input, so a later Play adds it again.
        At.OnTable = False
        Prioritize()
        If Slot >= 0 Then RaiseEvent Ended(Slot)
    End Sub

    ''' <summary>
    ''' Prevents the audiopocalypse by emptying the decks, shutting off the output, and device watchers.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The watcher is unregistered first so no device change can schedule a reopen
            ' while the rest is torn down.
            If Finder IsNot Nothing AndAlso Watcher IsNot Nothing Then Finder.UnregisterEndpointNotificationCallback(Watcher)
            If Finder IsNot Nothing Then Finder.Dispose()
        Catch ex As Exception

        End Try
        Finder = Nothing
        Watcher = Nothing
        SyncLock Gate
            If Soon IsNot Nothing Then
                Soon.Dispose()
                Soon = Nothing
            End If
            ' Both decks are unloaded before the output is closed, so the mixer holds no
            ' disposed readers.
            Unload(0)
            Unload(1)
            Hush()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Hands the output device the stream under the label of the format it was opened with,
    ''' and times every read so starving can be noticed.
    ''' </summary>
    Private NotInheritable Class Labeled
        Implements IWaveProvider

        Private ReadOnly Inner As IWaveProvider
        Private ReadOnly Label As WaveFormat
        Private ReadOnly Timed As Action(Of Long)

        Public Sub New(NewInner As IWaveProvider, NewLabel As WaveFormat, NewTimed As Action(Of Long))
            Inner = NewInner
            Label = NewLabel
            Timed = NewTimed
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                ' The device is told the format it was opened with; Wire has already mapped
                ' and resampled the chain to that format's rate and layout.
                Return Label
            End Get
        End Property

        Public Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer Implements IWaveProvider.Read
            SoundPriority.ThisThread()
            Dim Started As Long = Net48.TickCount64
            Try
                Dim Got As Integer = Inner.Read(Buffer, Offset, Count)
                Timed(Net48.TickCount64 - Started)
                Return Got
            Catch ex As Exception
                Logged("output read failed: " & ex.GetType().Name & ": " & ex.Message & Environment.NewLine & ex.StackTrace)
                ' A failed read is handed on as silence at full count, because a short read
                ' would end playback on the output; the output keeps running and the error is
                ' only logged.
                Array.Clear(Buffer, Offset, Count)
                Return Count
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Watches the playback output device changes.
    ''' When the default output device changes, a reopen is scheduled.
    ''' </summary>
    Private NotInheritable Class Ears
        Implements IMMNotificationClient

        Private ReadOnly Owner As Decks
        Public Sub New(NewOwner As Decks)
            Owner = NewOwner
        End Sub
        Public Sub OnDefaultDeviceChanged(Flow As DataFlow, Role As Role, DefaultDeviceId As String) Implements IMMNotificationClient.OnDefaultDeviceChanged
            ' The default device changes once for each role, so only the multimedia render
            ' role is acted on, which gives one reopen instead of several.
            If Flow <> DataFlow.Render OrElse Role <> Role.Multimedia Then Return
            Owner.Later()
        End Sub
        Public Sub OnDeviceStateChanged(DeviceId As String, NewState As DeviceState) Implements IMMNotificationClient.OnDeviceStateChanged
        End Sub
        Public Sub OnDeviceAdded(DeviceId As String) Implements IMMNotificationClient.OnDeviceAdded
        End Sub
        Public Sub OnDeviceRemoved(DeviceId As String) Implements IMMNotificationClient.OnDeviceRemoved
        End Sub
        Public Sub OnPropertyValueChanged(DeviceId As String, Key As PropertyKey) Implements IMMNotificationClient.OnPropertyValueChanged
        End Sub
    End Class

    ''' <summary>
    ''' Wraps one file's reader.
    ''' Each Arm is a file that's opened for reading and may be played into the mixer.
    ''' </summary>
    Private NotInheritable Class Arm
        Implements ISampleProvider, IDisposable

        ' the file's fuel, as-is
        Private ReadOnly Reader As WaveStream
        Private ReadOnly Decoded As ISampleProvider

        ' the pipeline : mapped and resampled to the deck's current shape by Reshape, raw till then.
        ' Swapped whole on a shape change, under the gate.
        Private Source As ISampleProvider
        Private Shape As WaveFormat

        ' the file's own rate and layout, learned at open, read-only
        Public ReadOnly NativeRate As Integer
        Public ReadOnly NativePlaces As Layout
        Private ReadOnly Came As Layout

        ' this arm's own state
        Public Property OnTable As Boolean = False
        Public Property Paused As Boolean = False
        Public Trim As Single = 1.0F

        ' gain wants a slide, not a rattle : smooth, and tuning this one knob
        Private Gain As Single = 0F
        Private Target As Single = 0F
        Private Step_ As Single = 0F
        Private From_ As Single = 0F
        Private Along As Single = 1.0F
        Private StepAlong As Single = 0F

        Public ReadOnly FullPath As String
        Private Whole As Long = 0
        Private Primed() As Single = Array.Empty(Of Single)()
        Private PrimedAt As Integer = 0

        ' a seek's aim until the render thread lands it
        Private Pending As Long = -1
        Private ReadOnly Gate As New Object()

        Private Seeking As Boolean = False
        Private Aimed As Long = -1

        Public Sub New(NewFullPath As String)
            FullPath = NewFullPath
            Reader = Opened(FullPath)
            Decoded = Reader.ToSampleProvider()
            Whole = Measured(FullPath, Reader)
            NativeRate = Decoded.WaveFormat.SampleRate
            ' Vorbis files carry their own channel order, so their layout is read from the
            ' channel count alone.
            If TypeOf Reader Is VorbisWaveReader Then
                Came = Layout.Vorbis(Decoded.WaveFormat.Channels)
            Else
                Came = Layout.Of_(Decoded.WaveFormat)
            End If
            Dim Windows As Layout = Layout.Windows(Came.Count, Came.Mask)
            ' A layout that doesn't survive conversion to a Windows layout with the same count
            ' and mask falls back to stereo.
            NativePlaces = If(Windows.Count = Came.Count AndAlso Windows.Mask = Came.Mask, Windows, Layout.Stereo)

            'built as a native float pcm of the file's own rate at the windows channel layout, at least for now
            Shape = WaveFormat.CreateIeeeFloatWaveFormat(NativeRate, NativePlaces.Count)
            Reshape(Shape, NativePlaces)
        End Sub

        Private Shared Function Measured(FullPath As String, Reader As WaveStream) As Long
            ' For Vorbis the tagged duration is tried first; a length of 0 from both sources
            ' makes Seek do nothing.
            If TypeOf Reader Is VorbisWaveReader Then
                Try
                    Using Tagged As TagLib.File = TagLib.File.Create(FullPath, TagLib.ReadStyle.Average)
                        Dim Time As Long = CLng(Tagged.Properties.Duration.TotalMilliseconds)
                        If Time > 0 Then Return Time
                    End Using
                Catch ex As Exception
                End Try
            End If
            Try
                Return CLng(Reader.TotalTime.TotalMilliseconds)
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' After open, or on an output change, re-shape this file's pipeline to the deck's current 'wanted'.
        ''' Under the gate too, because the render thread pulls Source under it.
        ''' </summary>
        Public Sub Reshape(Wanted As WaveFormat, Target As Layout)
            ' The new chain is built outside the lock and swapped in whole; primed samples are
            ' dropped because they are in the old shape, and the reader goes back to where they
            ' began, so none of the sound is skipped.
            Dim Back As Long = Position
            Dim Passed As ISampleProvider = Decoded
            If Not Came.SameAs(Target) Then Passed = New ChannelMap(Passed, Came, Target)
            If Passed.WaveFormat.SampleRate <> Wanted.SampleRate Then
                Passed = New WdlResamplingSampleProvider(Passed, Wanted.SampleRate)
            End If
            SyncLock Gate
                Shape = Wanted
                Source = Passed
                Primed = Array.Empty(Of Single)()
                PrimedAt = 0
            End SyncLock
            Moved(Back)
        End Sub

        ' Media Foundation decoders are driven off a single-threaded apartment, so priming runs on an MTA thread
        Private Shared Sub OnMta(Work As Action)
            ' Work already on a non-STA thread runs inline; from an STA thread it runs on a
            ' pool thread and the caller waits, with its failures swallowed.
            If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then
                Work()
                Return
            End If
            Try
                Task.Run(Work).Wait()
            Catch ex As Exception
            End Try
        End Sub

        Private Sub Priming()
            Try
                ' For example 44100 Hz stereo primes 44100 \ 8 = 5512 samples, 2756 frames,
                ' about 62 ms; 48000 Hz at 6 channels primes 2000 samples.
                Dim Need As Integer = Shape.SampleRate \ (4 * Shape.Channels)
                Dim Buffer(Need - 1) As Single
                Dim Count As Integer = Source.Read(Buffer, 0, Need)
                ' A short read keeps only what was read, and an empty read or a failure leaves
                ' nothing primed, so Read falls straight through to Source.
                SyncLock Gate
                    If Count > 0 Then
                        ReDim Preserve Buffer(Count - 1)
                        Primed = Buffer
                    Else
                        Primed = Array.Empty(Of Single)()
                    End If
                    PrimedAt = 0
                End SyncLock
            Catch ex As Exception
                SyncLock Gate
                    Primed = Array.Empty(Of Single)()
                    PrimedAt = 0
                End SyncLock
            End Try
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Shape
            End Get
        End Property

        ''' <summary>
        ''' Opens a given file for reading. Ogg files try the vorbis reader first.
        ''' </summary>
        Private Shared Function Opened(FullPath As String) As WaveStream
            Dim Stream As IO.FileStream = Nothing
            Try
                ' Sharing read, write and delete lets other programs tag, rename or delete the
                ' file while it plays.
                Stream = New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete, 1048576)
            Catch ex As Exception
                Stream = Nothing
            End Try

            If FullPath.EndsWith(".ogg", StringComparison.OrdinalIgnoreCase) OrElse FullPath.EndsWith(".oga", StringComparison.OrdinalIgnoreCase) Then
                Try
                    If Stream IsNot Nothing Then Return New VorbisWaveReader(Stream, True)
                Catch ex As Exception
                    ' The Vorbis attempt may have consumed or closed the stream, so a fresh
                    ' one is opened for the Media Foundation reader.
                    Stream.Dispose()
                    Stream = Nothing
                    Try : Stream = New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete, 1048576) : Catch inner As Exception : Stream = Nothing : End Try
                End Try
            End If

            If Stream IsNot Nothing Then
                Try : Return New HeldReader(Stream) : Catch ex As Exception : Stream.Dispose() : End Try
            End If

            ' This last path-based open is not caught, so if it fails the Arm constructor
            ' throws and Load returns False. It reads a WAV itself, where Media Foundation is not
            ' (as under Mono), and any other file with Media Foundation.
            Return AudioReaders.Open(FullPath)
        End Function

        Public ReadOnly Property Position() As Long
            Get
                Dim Buffered As Long = 0
                SyncLock Gate
                    ' During a seek the aimed position is reported, so a position display
                    ' jumps at once instead of showing the old place until the reader lands.
                    If Pending >= 0 Then Return Pending
                    If Seeking Then Return Aimed
                    If Primed.Length > PrimedAt AndAlso Shape.SampleRate > 0 Then
                        'milliseconds of primed samples that have been decoded but not yet played
                        Buffered = CLng((Primed.Length - PrimedAt) / Shape.Channels * 1000.0 / Shape.SampleRate)
                    End If
                End SyncLock
                Try
                    Return Math.Max(0L, CLng(Reader.CurrentTime.TotalMilliseconds) - Buffered)
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        Public ReadOnly Property Length() As Long
            Get
                Return Whole
            End Get
        End Property

        ''' <summary>
        ''' Seeks to a fraction of the file duration: at once when the arm is off the mixer, otherwise from the render thread.
        ''' </summary>
        ''' <param name="Fraction">Float value from 0 to 1.</param>
        Public Sub Seek(Fraction As Single)
            Dim Whole As Long = Length
            If Whole <= 0 Then Return
            Dim At As Long = CLng(Whole * Math.Max(0F, Math.Min(1F, Fraction)))
            Dim Direct As Boolean
            SyncLock Gate
                ' Only an arm off the mixer with no seek in flight seeks at once on the
                ' caller's thread; otherwise the aim is parked in Pending, a later seek
                ' overwrites an earlier one, and Settle lands it on the next Read.
                Direct = Not OnTable AndAlso Not Seeking
                If Direct Then
                    Seeking = True
                    Aimed = At
                    'drained as 'tis sought
                    Primed = Array.Empty(Of Single)()
                    PrimedAt = 0
                Else
                    Pending = At
                End If
            End SyncLock
            If Not Direct Then Return
            Try
                Moved(At)
            Finally
                SyncLock Gate
                    Seeking = False
                End SyncLock
            End Try
        End Sub

        ''' <summary>
        ''' Moves the reader to a position (in milliseconds) and primes it again, on a thread in the multi-threaded apartment.
        ''' </summary>
        ''' <param name="Wanted">The position in milliseconds.</param>
        Private Sub Moved(Wanted As Long)
            OnMta(Sub()
                      If Reader IsNot Nothing Then
                          ' A failed seek is swallowed and priming starts from wherever the
                          ' reader stands.
                          Try : Reader.CurrentTime = TimeSpan.FromMilliseconds(Wanted) : Catch ex As Exception : End Try
                      End If
                      Priming()
                  End Sub)
        End Sub

        ''' <summary>
        ''' Carries out a seek that was requested while the arm was on the mixer, on a background task.
        ''' </summary>
        Private Sub Settle()
            Dim Wanted As Long
            SyncLock Gate
                If Pending < 0 OrElse Seeking Then Return
                Wanted = Pending
                Pending = -1
                Seeking = True
                Aimed = Wanted
                Primed = Array.Empty(Of Single)()
                PrimedAt = 0
            End SyncLock
            ' The reader is moved on a pool task so the render thread never waits on a decoder
            ' seek; Read gives silence until Seeking is cleared.
            Task.Run(Sub()
                         Try
                             Moved(Wanted)
                         Finally
                             SyncLock Gate
                                 Seeking = False
                             End SyncLock
                         End Try
                     End Sub)
        End Sub

        ''' <summary>
        ''' Sets the loaded music's volume to a defined value.
        ''' </summary>
        Public Sub Set_(Wanted As Single)
            ' Setting Along to 1 ends any slide in progress, so the gain holds at the new
            ' value.
            Gain = Clamp(Wanted)
            Target = Gain
            From_ = Gain
            Along = 1.0F
            StepAlong = 0F
        End Sub

        ''' <summary>
        ''' Fades the loaded music's volume to a defined value over time.
        ''' </summary>
        ''' <param name="Wanted">What to fade to</param>
        ''' <param name="Milliseconds">How long it will take to complete the fade.</param>
        Public Sub Slide(Wanted As Single, Milliseconds As Integer)
            From_ = Gain
            Target = Clamp(Wanted)
            ' Along advances once per frame in Read, so Span counts frames; 250 ms at 48000 Hz
            ' gives 12000 frames, and 0 ms or a negative length still gives 1, so the target
            ' is reached on the next frame.
            Dim Span As Integer = Math.Max(1, CInt(Shape.SampleRate * (Milliseconds / 1000.0)))
            Along = 0F
            StepAlong = 1.0F / Span
        End Sub

        Private Shared Function Clamp(Value As Single) As Single
            Return Math.Max(0F, Math.Min(1F, Value))
        End Function

        Private Function Curved() As Single
            If Along >= 1.0F Then Return Target
            ' The progress along the curve
            Dim Progress As Single = If(Target >= From_, Math.Sin(Along * Math.PI / 2.0), Math.Cos(Along * Math.PI / 2.0))
            ' Smooth end to start
            Dim LowEnd As Single = Math.Min(From_, Target)
            Dim HighEnd As Single = Math.Max(From_, Target)
            Return LowEnd + (HighEnd - LowEnd) * Progress
        End Function

        Public Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
            ' A paused arm stays on the mixer and returns silence at full count, so pausing
            ' never ends the input; a seek asked for while paused stays pending until play
            ' resumes.
            If Paused Then
                Array.Clear(Buffer, Offset, Count)
                Return Count
            End If
            Settle()

            Dim Passed As ISampleProvider
            Dim Channel As Integer
            Dim Got As Integer = 0
            SyncLock Gate
                ' While a seek is in flight the arm hands back silence at full count, so the
                ' mixer keeps it as an input instead of treating the short read as its end.
                If Seeking Then
                    Array.Clear(Buffer, Offset, Count)
                    Return Count
                End If
                Passed = Source
                Channel = Shape.Channels

                ' First, read from what has been buffered/primed
                Dim Remaining As Integer = Primed.Length - PrimedAt
                If Remaining > 0 Then
                    Got = Math.Min(Remaining, Count)
                    Array.Copy(Primed, PrimedAt, Buffer, Offset, Got)
                    PrimedAt += Got

                    If PrimedAt >= Primed.Length Then
                        Primed = Array.Empty(Of Single)()
                        PrimedAt = 0
                    End If
                End If
            End SyncLock

            If Got < Count Then
                Dim FromSource As Integer = Passed.Read(Buffer, Offset + Got, Count - Got)
                If FromSource > 0 Then Got += FromSource
            End If
            ' A read of zero, or any read shorter than asked, makes the mixer drop this input
            ' and raise MixerInputEnded, which is how a file's natural end reaches Arm_Ended.
            If Got <= 0 Then Return 0

            ' Apply the gain slide and the replay-gain trim to each frame
            Dim Index As Integer = Offset
            Dim Last As Integer = Offset + Got
            While Index < Last
                ' The slide is advanced once per frame, not per sample, so every channel of a
                ' frame gets the same gain.
                If Along < 1F Then
                    Along = Math.Min(1.0F, Along + StepAlong)
                    Gain = Curved()
                End If
                ' The trim multiplies the slid gain; a gain of 0.5 with a trim of 0.7 scales
                ' samples by 0.35.
                Dim Scaled As Single = Gain * Trim
                For Channels As Integer = 0 To Channel - 1
                    ' This guard keeps a read that ends partway through a frame from scaling
                    ' past the samples that were read.
                    If Index + Channels < Last Then Buffer(Index + Channels) *= Scaled
                Next
                Index += Channel
            End While
            Return Got
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Try : Reader.Dispose() : Catch ex As Exception : End Try
        End Sub

        ''' <summary>
        ''' A Media Foundation reader over a file stream that it holds and disposes along with itself.
        ''' </summary>
        Private NotInheritable Class HeldReader
            Inherits StreamMediaFoundationReader

            Private ReadOnly Held As IO.FileStream
            Public Sub New(Stream As IO.FileStream)
                MyBase.New(Stream)
                Held = Stream
            End Sub
            Protected Overrides Sub Dispose(disposing As Boolean)
                ' The base reader is disposed before the file stream it reads from.
                MyBase.Dispose(disposing)
                If disposing Then
                    Try : Held.Dispose() : Catch ex As Exception : End Try
                End If
            End Sub
        End Class
    End Class
End Class
