Imports System.IO
Imports System.Runtime.InteropServices
Imports NAudio.Midi
Imports NAudio.Wave

''' <summary>
''' The MIDI synthesizer for auditioning notes, through FluidSynth if it can start
''' and through Windows' own synthesizer otherwise
''' </summary>
Partial Public NotInheritable Class MidiSynth
    Implements IDisposable

    ''' <summary>
    ''' The functions bound from the library once it has been loaded
    ''' </summary>
    Private Shared Loaded As Api = Nothing

    ''' <summary>
    ''' None means neither FluidSynth nor a MIDI port could be used.
    ''' </summary>
    Public Enum Engines
        None = 0
        FluidSynth
        Windows
    End Enum

    Private Shared _LibraryPath As String = ""
    ''' <summary>
    ''' The path to the library file (libfluidsynth-3.dll)
    ''' </summary>
    Public Shared Property LibraryPath As String
        Get
            Return _LibraryPath
        End Get
        Set(value As String)
            _LibraryPath = value
        End Set
    End Property

    ''' <summary>
    ''' Locates the library file libfluidsynth-3.dll, returning <see cref="String.Empty" />
    ''' if the library could not be found
    ''' </summary>
    Public Shared Function FindLibrary() As String
        ' An explicit path always wins. If it is missing, the result is empty without searching
        ' elsewhere.
        If LibraryPath <> "" Then
            Return If(File.Exists(LibraryPath), LibraryPath, "")
        End If

        Dim variable = Environment.GetEnvironmentVariable("NORBENIA_LIBFLUIDSYNTH")
        If variable <> "" AndAlso File.Exists(variable) Then Return variable

        ' The search looks beside MidiRender.Synth, then in a lib folder beside that file's
        ' folder. GetDirectoryName can return Nothing near a root, and Combine then throws, hence
        ' the catch.
        Try
            Dim synth = MidiRender.Synth
            If synth <> "" Then
                Dim Beside = Path.Combine(Path.GetDirectoryName(synth), LibraryName)
                If File.Exists(Beside) Then Return Beside

                Dim InLib = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(synth)), "lib", LibraryName)
                If File.Exists(InLib) Then Return InLib
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The library file's usual name
    ''' </summary>
    Public Const LibraryName As String = "libfluidsynth-3.dll"

    ''' <summary>
    ''' LoadGate serialises binding the library across all instances.
    ''' </summary>
    Private Shared ReadOnly LoadGate As New Object

    Private Shared LoadedFrom As String = ""

    Private Shared Function Bound(LibraryFile As String, ByRef Why As String) As Api
        SyncLock LoadGate
            ' One binding is kept per library path, compared ignoring case. A different path loads
            ' again and replaces it.
            If Loaded IsNot Nothing AndAlso String.Equals(LoadedFrom, LibraryFile, StringComparison.OrdinalIgnoreCase) Then Return Loaded

            Try
                Dim Native = NativeLibrary.Load(LibraryFile)
                Dim Found = New Api With {
                    .NewSettings = Entry(Of NewSettingsFn)(Native, "new_fluid_settings"),
                    .DeleteSettings = Entry(Of DeleteFn)(Native, "delete_fluid_settings"),
                    .SetNum = Entry(Of SetNumFn)(Native, "fluid_settings_setnum"),
                    .SetInt = Entry(Of SetIntFn)(Native, "fluid_settings_setint"),
                    .NewSynth = Entry(Of NewSynthFn)(Native, "new_fluid_synth"),
                    .DeleteSynth = Entry(Of DeleteFn)(Native, "delete_fluid_synth"),
                    .SfLoad = Entry(Of SfLoadFn)(Native, "fluid_synth_sfload"),
                    .NoteOn = Entry(Of Int3Fn)(Native, "fluid_synth_noteon"),
                    .NoteOff = Entry(Of Int2Fn)(Native, "fluid_synth_noteoff"),
                    .Cc = Entry(Of Int3Fn)(Native, "fluid_synth_cc"),
                    .ProgramChange = Entry(Of Int2Fn)(Native, "fluid_synth_program_change"),
                    .ProgramSelect = Entry(Of SelectFn)(Native, "fluid_synth_program_select"),
                    .AllNotesOff = Entry(Of Int1Fn)(Native, "fluid_synth_all_notes_off"),
                    .WriteFloat = Entry(Of WriteFloatFn)(Native, "fluid_synth_write_float")
                }
                ' Loaded is replaced only once every export is found. A missing export throws
                ' first, and the previous binding stays.
                Loaded = Found
                LoadedFrom = LibraryFile
                Return Found
            Catch ex As Exception
                ' Why is written only on failure.
                Why = LibraryName & " could not be loaded from " & LibraryFile & ": " & ex.Message
                Return Nothing
            End Try
        End SyncLock
    End Function

    Private Shared Function Entry(Of T)(Handle As IntPtr, Name As String) As T
        ' GetExport throws if the name is not exported, which fails the whole binding.
        Return Marshal.GetDelegateForFunctionPointer(Of T)(NativeLibrary.GetExport(Handle, Name))
    End Function

    ''' <summary>
    ''' Each delegate must match the native function's signature and cdecl convention exactly, or
    ''' the call corrupts the stack.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function NewSettingsFn() As IntPtr

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub DeleteFn(Handle As IntPtr)

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function SetNumFn(Settings As IntPtr, <MarshalAs(UnmanagedType.LPStr)> Name As String, Value As Double) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function SetIntFn(Settings As IntPtr, <MarshalAs(UnmanagedType.LPStr)> Name As String, Value As Integer) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function NewSynthFn(Settings As IntPtr) As IntPtr

    ''' <summary>
    ''' The file name is passed as UTF-8, so paths with non-ASCII characters reach FluidSynth
    ''' intact.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function SfLoadFn(Synth As IntPtr, <MarshalAs(UnmanagedType.LPUTF8Str)> FileName As String, Reset As Integer) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function Int3Fn(Synth As IntPtr, A As Integer, B As Integer, C As Integer) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function Int2Fn(Synth As IntPtr, A As Integer, B As Integer) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function Int1Fn(Synth As IntPtr, A As Integer) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function SelectFn(Synth As IntPtr, Channel As Integer, FontId As Integer, Bank As Integer, Preset As Integer) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function WriteFloatFn(Synth As IntPtr, Length As Integer, LeftOut As IntPtr, LeftOffset As Integer, LeftStep As Integer, RightOut As IntPtr, RightOffset As Integer, RightStep As Integer) As Integer

    Private NotInheritable Class Api
        Public NewSettings As NewSettingsFn
        Public DeleteSettings As DeleteFn
        Public SetNum As SetNumFn
        Public SetInt As SetIntFn
        Public NewSynth As NewSynthFn
        Public DeleteSynth As DeleteFn
        Public SfLoad As SfLoadFn
        Public NoteOn As Int3Fn
        Public NoteOff As Int2Fn
        Public Cc As Int3Fn
        Public ProgramChange As Int2Fn
        Public ProgramSelect As SelectFn
        Public AllNotesOff As Int1Fn
        Public WriteFloat As WriteFloatFn
    End Class

    Private NotInheritable Class Voices
        Implements ISampleProvider

        Private ReadOnly Owner As MidiSynth

        Public Sub New(NewOwner As MidiSynth, Rate As Integer)
            Owner = NewOwner
            _WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(Rate, 2)
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat

        Public Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
            ' Two samples make one frame. For example, Count 882 gives 441 frames. With an odd
            ' Count, the last sample is left untouched and one less is reported.
            Dim Frames = Count \ 2
            ' Rendering and font loading share Gate, so a SoundFont is never loaded into the synth
            ' while it renders.
            SyncLock Owner.Gate
                ' Silence is returned rather than zero samples, so the output device keeps running
                ' while no synth is alive.
                If Owner.Synth = IntPtr.Zero OrElse Owner.Disposed Then
                    For i = Offset To Offset + Frames * 2 - 1
                        Buffer(i) = 0!
                    Next
                    Return Frames * 2
                End If

                ' The buffer is pinned so the garbage collector cannot move it while native code
                ' writes into it.
                Dim Pin = GCHandle.Alloc(Buffer, GCHandleType.Pinned)
                Try
                    Dim Address = Pin.AddrOfPinnedObject()
                    ' Both outputs point into the same buffer, left from Offset and right from
                    ' Offset + 1, each with a step of 2. FluidSynth therefore writes interleaved
                    ' stereo straight into NAudio's buffer.
                    Owner.Fluid.WriteFloat(Owner.Synth, Frames, Address, Offset, 2, Address, Offset + 1, 2)
                Finally
                    Pin.Free()
                End Try
            End SyncLock

            Return Frames * 2
        End Function
    End Class

    Private Fluid As Api = Nothing

    Private Settings As IntPtr = IntPtr.Zero

    Private Synth As IntPtr = IntPtr.Zero

    Private Output As IWavePlayer = Nothing

    Private Port As MidiOut = Nothing

    Private Disposed As Boolean = False

    Private ReadOnly Gate As New Object

    ''' <summary>
    ''' Alive serialises reselecting channels.
    ''' </summary>
    Private ReadOnly Alive As New Object

    ''' <summary>
    ''' The table is keyed by full path ignoring case, mapping to FluidSynth's font number.
    ''' </summary>
    Private ReadOnly FontIds As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' These arrays are indexed by channel 1 through 16 directly, and element 0 is unused.
    ''' </summary>
    Private ReadOnly ChannelFonts(0 To 16) As String

    Private ReadOnly Programs(0 To 16) As Integer

    ''' <summary>
    ''' The engine so far
    ''' </summary>
    Public ReadOnly Property Engine As Engines
        Get
            Return Engine_
        End Get
    End Property

    ''' <summary>
    ''' Why the synthesizer is not the best available, or what went wrong with it,
    ''' <see cref="String.Empty" /> if nothing did
    ''' </summary>
    Public ReadOnly Property Why As String
        Get
            Return Why_
        End Get
    End Property

    ''' <summary>
    ''' True if the synthesizer has an output, and will play any notes
    ''' </summary>
    Public ReadOnly Property Audible As Boolean
        Get
            Return Output IsNot Nothing OrElse Port IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The sample rate in Hertz that the synthesizer was started at, or zero
    ''' if it has not been started or could not be
    ''' </summary>
    Public ReadOnly Property SampleRate As Integer
        Get
            Return Rate_
        End Get
    End Property

    ''' <summary>
    ''' What is playing just now for auditions, channel, colon, and pitch, empty if
    ''' nothing is
    ''' </summary>
    Public ReadOnly Property Sounding As String
        Get
            SyncLock Gate
                Return If(Sounding_.Item2 < 0, "", Sounding_.Item1 & ":" & Sounding_.Item2)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' File names but not paths of the SoundFonts loaded so far, in no particular order
    ''' </summary>
    Public ReadOnly Property FontsLoaded As List(Of String)
        Get
            SyncLock Gate
                ' Two fonts with the same file name in different folders appear twice.
                Return FontIds.Keys.Select(Function(K As String) Path.GetFileName(K)).ToList()
            End SyncLock
        End Get
    End Property

    Private Engine_ As Engines = Engines.None

    Private Why_ As String = ""

    Private Usual_ As String = ""

    ''' <summary>
    ''' Channel and pitch currently sounding, the pitch below zero if nothing is
    ''' </summary>
    Private Sounding_ As (Channel As Integer, Pitch As Integer) = (0, -1)

    Private Rate_ As Integer = 0

    ''' <summary>
    ''' Starts the best synthesizer there is to play
    ''' </summary>
    ''' <param name="UsualFont">The full path of the SoundFont to play otherwise</param>
    ''' <param name="Silent">True to set up silently</param>
    Public Sub New(Optional UsualFont As String = "", Optional Silent As Boolean = False)
        ' Every channel starts with an empty string, meaning it plays with the usual font.
        For C = 0 To ChannelFonts.Length - 1
            ChannelFonts(C) = ""
        Next

        ' Without a font given, MidiRender.SoundFont is used.
        Usual_ = If(UsualFont <> "", UsualFont, MidiRender.SoundFont)
        Dim Reason = ""
        If StartFluid(Silent, Reason) Then
            Engine_ = Engines.FluidSynth
        Else
            ' StartFluid can fail after creating settings or a synth, so these are stopped before
            ' falling back.
            StopFluid()
            Why_ = Reason
            StartWindows(Silent)
        End If
    End Sub

    ''' <summary>
    ''' Attempts to play with FluidSynth, returning true if successful, and if not
    ''' giving the reason why not
    ''' </summary>
    Private Function StartFluid(Silent As Boolean, ByRef Reason As String) As Boolean
        Dim existing = FindLibrary()
        If existing = "" Then
            Reason = $"{LibraryName} was not found" & If(LibraryPath <> "", $" at {LibraryPath}", "") & "."
            Return False
        End If

        If Usual_ = "" OrElse Not File.Exists(Usual_) Then
            Reason = "No SoundFont was found for FluidSynth."
            Return False
        End If

        Fluid = Bound(existing, Reason)
        If Fluid Is Nothing Then Return False

        Try
            Dim Rate = 44100
            If Not Silent Then
                Try
                    Using Devices As New NAudio.CoreAudioApi.MMDeviceEnumerator
                        ' The synth renders at the device's shared mix rate, such as 48000. On
                        ' failure, or when silent, 44100 is used.
                        Rate = Devices.GetDefaultAudioEndpoint(NAudio.CoreAudioApi.DataFlow.Render, NAudio.CoreAudioApi.Role.Multimedia).AudioClient.MixFormat.SampleRate
                    End Using
                Catch ex As Exception
                    Rate = 44100
                End Try
            End If

            Rate_ = Rate
            Settings = Fluid.NewSettings()
            If Settings = IntPtr.Zero Then
                Reason = "FluidSynth would not start."
                Return False
            End If

            ' These settings are set before NewSynth, which reads them when it creates the synth.
            Fluid.SetNum(Settings, "synth.sample-rate", Rate)
            Fluid.SetNum(Settings, "synth.gain", 0.6)
            Fluid.SetInt(Settings, "synth.dynamic-sample-loading", 1)
            Synth = Fluid.NewSynth(Settings)
            If Synth = IntPtr.Zero Then
                Reason = "FluidSynth would not start."
                Return False
            End If

            ' The usual font is loaded up front, so a bad font falls back to Windows rather than
            ' starting a synth with nothing to play.
            If FontId(Usual_) < 0 Then
                Reason = $"{Path.GetFileName(Usual_)} could not be loaded by FluidSynth."
                Return False
            End If

            ' A failed sound device still counts as success. The engine stays FluidSynth but is
            ' not Audible, and Why explains.
            If Not Silent Then
                Dim wavePlayer As WasapiOut = Nothing
                Try
                    ' This opens the device in shared mode with event sync and 40 ms latency.
                    wavePlayer = New WasapiOut(NAudio.CoreAudioApi.AudioClientShareMode.Shared, True, 40)
                    wavePlayer.Init(New Voices(Me, Rate))
                    wavePlayer.Play()
                    Output = wavePlayer
                Catch ex As Exception
                    If wavePlayer IsNot Nothing Then wavePlayer.Dispose()
                    Output = Nothing
                    Why_ = "No sound device could be opened: " & ex.Message
                End Try
            End If

            Return True
        Catch ex As Exception
            Reason = "FluidSynth would not start: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Boots up the Windows MIDI port if it can instead of FluidSynth
    ''' </summary>
    Private Sub StartWindows(Silent As Boolean)
        Dim Device As Integer = -1
        Try
            ' The first port is taken unless one whose name contains GS Wavetable is found, which
            ' wins. Device stays -1 when there are none.
            For Index = 0 To MidiOut.NumberOfDevices - 1
                If Device < 0 Then
                    Device = Index
                End If

                If MidiOut.DeviceInfo(Index).ProductName.IndexOf("GS Wavetable", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Device = Index
                    Exit For
                End If
            Next
        Catch ex As Exception
            Device = -1
        End Try

        If Device < 0 Then
            Engine_ = Engines.None
            ' The reason is appended to the one FluidSynth gave, separated by a space.
            Why_ &= If(Why_ = "", "", " ") & "There is no MIDI out port to play through either."
            Return
        End If

        Dim Earlier = Why_
        Engine_ = Engines.Windows
        Why_ &= If(Why_ = "", "", " ") & "Windows' own synthesizer plays instead."
        ' When silent, the engine reads Windows, but no port is opened, so nothing sounds.
        If Silent Then Return

        Try
            Port = New MidiOut(Device)
        Catch ex As Exception
            Port = Nothing
            Engine_ = Engines.None
            Why_ = Earlier & If(Earlier = "", "", " ") & "The MIDI out port could not be opened: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the font number in FluidSynth that that file was loaded off, loading
    ''' it first if it is not, and a value below 0 if it cannot be loaded
    ''' </summary>
    Private Function FontId(FullPath As String) As Integer
        If Synth = IntPtr.Zero OrElse FullPath = "" Then Return -1

        SyncLock Gate
            Dim value As Integer
            If FontIds.TryGetValue(FullPath, value) Then
                Return value
            End If

            ' A failed load is not cached, so it is retried on every call.
            If Not File.Exists(FullPath) Then Return -1

            ' A reset flag of 0 leaves the presets already chosen on each channel as they are.
            value = Fluid.SfLoad(Synth, FullPath, 0)
            If value < 0 Then Return -1

            FontIds(FullPath) = value
            Return value
        End SyncLock
    End Function

    ''' <summary>
    ''' The full path of the SoundFont that channels with no font of their own play with
    ''' </summary>
    Public Property UsualFont As String
        Get
            Return Usual_
        End Get
        Set(value As String)
            ' An empty path, or the same path ignoring case, changes nothing. Only channels
            ' without a font of their own follow the new one.
            If value <> "" AndAlso Not String.Equals(value, Usual_, StringComparison.OrdinalIgnoreCase) Then
                Usual_ = value
                For Channel = 1 To 16
                    If ChannelFonts(Channel) = "" Then
                        Reselect(Channel)
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the SoundFont to play with on that channel by its full path
    ''' </summary>
    ''' <param name="Channel">Channel to set from 1 through 16</param>
    ''' <param name="FullPath">Full path of SoundFont to play it with</param>
    Public Sub SetChannelFont(Channel As Integer, FullPath As String)
        If Channel < 1 OrElse Channel > 16 Then Return
        ' Nothing becomes empty, which returns the channel to the usual font.
        ChannelFonts(Channel) = If(FullPath, "")
        Reselect(Channel)
    End Sub

    ''' <summary>
    ''' File name without its path of the SoundFont that channel plays with
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    Public Function FontOf(Channel As Integer) As String
        If Channel < 1 OrElse Channel > 16 Then Return ""
        Return Path.GetFileName(If(ChannelFonts(Channel) <> "", ChannelFonts(Channel), Usual_))
    End Function

    ''' <summary>
    ''' The program that channel plays, zero by default
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    Public Function ProgramOf(Channel As Integer) As Integer
        If Channel < 1 OrElse Channel > 16 Then Return 0
        Return Programs(Channel)
    End Function

    ''' <summary>
    ''' Sets the program that channel plays with from zero through 127
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    ''' <param name="Program">Program to play with then</param>
    Public Sub ProgramChange(Channel As Integer, Program As Integer)
        If Channel < 1 OrElse Channel > 16 Then Return
        ' The program is clamped, so 200 becomes 127 and -5 becomes 0.
        Programs(Channel) = Math.Max(0, Math.Min(127, Program))
        Reselect(Channel)
    End Sub

    ''' <summary>
    ''' Sets the synthesizer to whichever SoundFont and program that channel has to
    ''' play with, unless FluidSynth has no synthesizer running
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    Private Sub Reselect(Channel As Integer)
        SyncLock Alive
            ' A FluidSynth engine with no synth has been stopped, so nothing is reselected.
            If Engine_ = Engines.FluidSynth AndAlso Synth = IntPtr.Zero Then Return

            Reselected(Channel)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the synthesizer to whichever SoundFont and program that channel has to
    ''' play with, falling back to the usual SoundFont and then to the first program
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    Private Sub Reselected(Channel As Integer)
        Try
            Select Case Engine_
                Case Engines.FluidSynth
                    Dim FontFile = If(ChannelFonts(Channel) <> "", ChannelFonts(Channel), Usual_)
                    Dim Id = FontId(FontFile)
                    If Id < 0 AndAlso FontFile <> Usual_ Then
                        Why_ = Path.GetFileName(FontFile) & " could not be loaded, so " & Path.GetFileName(Usual_) & " plays channel " & Channel & "."
                        Id = FontId(Usual_)
                    End If

                    ' Channel 10 takes bank 128, the SoundFont percussion bank for the General
                    ' MIDI drum channel.
                    Dim Bank = If(Channel = 10, 128, 0)
                    ' Programs are tried in order: the channel's program in its bank, then program
                    ' 0 in that bank, then a plain program change. FluidSynth channels count from
                    ' zero, so channel 1 is 0.
                    If Id < 0 OrElse Fluid.ProgramSelect(Synth, Channel - 1, Id, Bank, Programs(Channel)) <> 0 Then
                        If Id < 0 OrElse Fluid.ProgramSelect(Synth, Channel - 1, Id, Bank, 0) <> 0 Then
                            Fluid.ProgramChange(Synth, Channel - 1, Programs(Channel))
                        End If
                    End If

                Case Engines.Windows
                    If Port IsNot Nothing Then
                        ' NAudio's ChangePatch counts channels from 1, so no offset is applied
                        ' here.
                        Port.Send(MidiMessage.ChangePatch(Programs(Channel), Channel).RawData)
                    End If

            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Plays a note right now over any other
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    ''' <param name="Pitch">Zero through 127</param>
    ''' <param name="Velocity">Zero through 127</param>
    Public Sub Audition(Channel As Integer, Pitch As Integer, Velocity As Integer)
        If Channel < 1 OrElse Channel > 16 OrElse Disposed Then Return

        ' The sounding note is swapped under Gate, and its note-off is sent outside the lock,
        ' before the new note starts.
        Dim previous As (Channel As Integer, Pitch As Integer)
        SyncLock Gate
            previous = Sounding_
            Sounding_ = (Channel, Math.Max(0, Math.Min(127, Pitch)))
        End SyncLock

        If previous.Pitch >= 0 Then NoteOff(previous.Channel, previous.Pitch)

        NoteOn(Channel, Pitch, Velocity)
    End Sub

    ''' <summary>
    ''' Stops the note that was auditioned if it is sounding either way
    ''' </summary>
    Public Sub StopAudition()
        Dim previous As (Channel As Integer, Pitch As Integer)
        SyncLock Gate
            previous = Sounding_
            Sounding_ = (0, -1)
        End SyncLock

        If previous.Pitch >= 0 Then NoteOff(previous.Channel, previous.Pitch)
    End Sub

    ''' <summary>
    ''' Releases it all if it is not already
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Disposed Then Return

        AllNotesOff()
        ' Disposed is set after AllNotesOff, so the notes are released while the engine still
        ' runs. It is set before StopFluid, so Read writes silence from then on.
        Disposed = True

        StopFluid()

        Try
            If Port IsNot Nothing Then Port.Dispose()
        Catch ex As Exception
        End Try
        Port = Nothing
    End Sub
End Class
