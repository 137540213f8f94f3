Option Strict On
Imports System.IO
Imports NAudio.Wave

''' <summary>
''' Renders a MIDI file into an audio file with no window: the console synthesizer FluidSynth
''' plays the score through a General MIDI soundfont. A score that asks other soundfonts for
''' some of its channels is played in groups, one per soundfont, and the groups are mixed.
''' Renders are kept in the Rendered folder, keyed to the file and the soundfonts used.
''' </summary>
Public NotInheritable Class MidiRender

    ''' <summary>
    ''' All members are Shared, and no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>True for a file that is a MIDI file - .mid, .midi, or .rmi.</summary>
    Public Shared Function IsMidi(FullPath As String) As Boolean
        If String.IsNullOrEmpty(FullPath) Then Return False
        Select Case IO.Path.GetExtension(FullPath).ToLowerInvariant()
            Case ".mid", ".midi", ".rmi" : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Given "fluidsynth.exe", this returns a path to try first. A failure or a missing file falls
    ''' through to the usual search.
    ''' </summary>
    Public Shared Property Preferred As Func(Of String, String)

    Private Shared Looked As Boolean
    Private Shared _Synth As String = ""
    Private Shared _SoundFont As String = ""
    Private Shared ReadOnly Gate As New Object

    ''' <summary>Path of the console synthesizer (fluidsynth.exe), else "".</summary>
    Public Shared ReadOnly Property Synth As String
        Get
            Look()
            Return _Synth
        End Get
    End Property

    ''' <summary>Path of the soundfont, the instrument sounds, else "".</summary>
    Public Shared ReadOnly Property SoundFont As String
        Get
            Look()
            Return _SoundFont
        End Get
    End Property

    ''' <summary>True when a MIDI renders: both the synthesizer and the soundfont are found.</summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return Synth <> "" AndAlso SoundFont <> ""
        End Get
    End Property

    ''' <summary>Like Ready, but once a look was taken it answers from what that look found,
    ''' without looking again.</summary>
    Public Shared ReadOnly Property ReadyAsKnown As Boolean
        Get
            ' After the first look this never searches again, even when RetryAfter has passed, so
            ' it is cheap to call often.
            If Not Looked Then Return Ready
            Return _Synth <> "" AndAlso _SoundFont <> ""
        End Get
    End Property

    ''' <summary>A short description of what is not found yet - the synthesizer, the soundfont,
    ''' or both - for a status line; "" when Ready.</summary>
    Public Shared ReadOnly Property Missing As String
        Get
            Look()
            If _Synth = "" AndAlso _SoundFont = "" Then Return "FluidSynth and a General MIDI soundfont (.sf2)"
            If _Synth = "" Then Return "FluidSynth (fluidsynth.exe)"
            If _SoundFont = "" Then Return "a General MIDI soundfont (.sf2)"
            Return ""
        End Get
    End Property

    ''' <summary>Forgets the last look and the kept plans: the next use finds the synthesizer
    ''' and the soundfont again.</summary>
    Public Shared Sub LookAgain()
        SyncLock Gate
            ' _Version is set to Nothing so the version is read again, not left as a failed "".
            Looked = False : _Version = Nothing
        End SyncLock
        SyncLock Plans
            Plans.Clear()
        End SyncLock
    End Sub

    Private Shared _Version As String
    Private Shared _VersionAt As Date

    ''' <summary>The synthesizer's version, the last word of the first line of its --version
    ''' output. "" when the synthesizer is not there or its version was not read; a failed read
    ''' is tried again after RetryAfter.</summary>
    Public Shared ReadOnly Property Version As String
        Get
            If Synth = "" Then Return ""
            SyncLock Gate
                ' Nothing means not read yet, and a found version is kept. "" means the last read
                ' failed, and it is kept until RetryAfter has passed.
                If _Version IsNot Nothing AndAlso
                   (_Version <> "" OrElse (Date.UtcNow - _VersionAt) < RetryAfter) Then Return _Version
                ' This is set before the run, so a throw or an empty output leaves "" and the time
                ' of the try.
                _Version = "" : _VersionAt = Date.UtcNow
                Try
                    Dim psi As New ProcessStartInfo(_Synth, "--version") With {
                        .UseShellExecute = False, .CreateNoWindow = True,
                        .RedirectStandardOutput = True}
                    Using proc = Process.Start(psi)
                        ' The output is read while the process runs, so a full pipe can't stop it
                        ' from exiting.
                        Dim Out = proc.StandardOutput.ReadToEndAsync()
                        If Not proc.WaitForExit(5000) Then
                            Try : proc.Kill() : Catch : End Try
                        End If
                        Dim what = (If(Out.Wait(1000), Out.Result, ""
                            ).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                            ).FirstOrDefault
                        ' The last space-separated word of the first non-empty line: a first line
                        ' "a b c" gives "c".
                        If what IsNot Nothing Then _Version = what.Trim().Split(" "c).Last()
                    End Using
                Catch : End Try
                Return _Version
            End SyncLock
        End Get
    End Property

    ''' <summary>The wait before a look is taken again when the synthesizer or the soundfont
    ''' was not found at the last one. Once both are found, no new look is taken.</summary>
    Public Shared Property RetryAfter As TimeSpan = TimeSpan.FromSeconds(10)
    Private Shared LookedAt As Date

    Private Shared Sub Look()
        SyncLock Gate
            Dim BothFound = _Synth <> "" AndAlso _SoundFont <> ""
            ' Once both are found, no look is taken again until LookAgain. While either is
            ' missing, a new look is taken at most once per RetryAfter.
            If Looked AndAlso (BothFound OrElse (Date.UtcNow - LookedAt) < RetryAfter) Then Return
            Looked = True : LookedAt = Date.UtcNow
            Dim SynthOld = _Synth, SoundFontOld = _SoundFont
            _Synth = FindSynth()
            _SoundFont = FindSoundFont(_Synth)
            ' A different synthesizer may have a different version, so its version is read again.
            If Not String.Equals(SynthOld, _Synth, StringComparison.OrdinalIgnoreCase) Then _Version = Nothing
            If Not String.Equals(SynthOld, _Synth, StringComparison.OrdinalIgnoreCase) OrElse
                       Not String.Equals(SoundFontOld, _SoundFont, StringComparison.OrdinalIgnoreCase) Then
                ' Plans are cleared because a plan holds the soundfont found then and font paths
                ' searched around the synthesizer, and both may have changed.
                SyncLock Plans
                    Plans.Clear()
                End SyncLock
            End If
        End SyncLock
    End Sub

    Private Shared Function FindSynth() As String
        Try
            Dim Chooser = Preferred
            If Chooser IsNot Nothing Then
                Dim p = Chooser("fluidsynth.exe")
                ' A chooser that throws or names no existing file is passed over, and the usual
                ' search goes on.
                If Not String.IsNullOrEmpty(p) AndAlso IO.File.Exists(p) Then Return p
            End If
        Catch : End Try
        Dim FromEnv = Environment.GetEnvironmentVariable("NORBENIA_FLUIDSYNTH")
        ' An unset variable is Nothing, which compares equal to "" here, so it is skipped.
        If FromEnv <> "" AndAlso IO.File.Exists(FromEnv) Then Return FromEnv
        Try
            ' Appending "" turns an unset PATH into "". Blank entries are skipped.
            For Each folder In (Environment.GetEnvironmentVariable("PATH") & "").Split(IO.Path.PathSeparator)
                If folder.Trim() = "" Then Continue For
                Dim Candidate = ProgramIn(folder.Trim(), "fluidsynth.exe")
                If Candidate <> "" Then Return Candidate
            Next
        Catch : End Try
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim programs = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        For Each home In {IO.Path.Combine(local, "Norbenia", "FluidSynth"),
                          IO.Path.Combine(local, "Programs", "FluidSynth"),
                          IO.Path.Combine(programs, "FluidSynth"),
                          "C:\FluidSynth", "C:\Tools\FluidSynth"}
            For Each Candidate In {IO.Path.Combine(home, "bin", "fluidsynth.exe"),
                                   IO.Path.Combine(home, "fluidsynth.exe")}
                If IO.File.Exists(Candidate) Then Return Candidate
            Next
        Next
        ' Last, a search anywhere under the program's own folder in LocalAppData.
        Try
            Dim deep = IO.Path.Combine(local, "Norbenia")
            If IO.Directory.Exists(deep) Then
                ' The first match in enumeration order is taken, and that order is whatever the
                ' file system gives.
                For Each Found In IO.Directory.EnumerateFiles(deep, "fluidsynth.exe", SearchOption.AllDirectories)
                    Return Found
                Next
            End If
        Catch : End Try
        Return ""
    End Function

    Private Shared Function FindSoundFont(SynthPath As String) As String
        Dim FromEnv = Environment.GetEnvironmentVariable("NORBENIA_SOUNDFONT")
        If FromEnv <> "" AndAlso IO.File.Exists(FromEnv) Then Return FromEnv
        Dim Places = FontPlacesFor(SynthPath)
        Dim FirstChoice = {"MuseScore_General.sf2", "OmegaGMGS2.sf2",
                           "FluidR3_GM.sf2", "FluidR3_GM2-2.sf2",
                           "GeneralUser GS.sf2", "GeneralUser-GS.sf2", "default.sf2"}
        For Each place In Places
            Try
                If Not IO.Directory.Exists(place) Then Continue For
                For Each Name In FirstChoice
                    Dim Candidate = IO.Path.Combine(place, Name)
                    If IO.File.Exists(Candidate) Then Return Candidate
                Next
                Dim Rest = IO.Directory.EnumerateFiles(place, "*.sf2", SearchOption.TopDirectoryOnly).
                               OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase).ToList
                ' These name prefixes are tried in this order before the alphabetically first .sf2
                ' file in the folder.
                For Each Want In {"MuseScore", "Omega", "FluidR3", "GeneralUser"}
                    For Each F In Rest
                        If Path.GetFileName(F).StartsWith(Want, StringComparison.OrdinalIgnoreCase) Then Return F
                    Next
                Next
                If Rest.Count > 0 Then Return Rest(0)
            Catch : End Try
        Next
        Return ""
    End Function

    ''' <summary>The folders, in order, where a soundfont is looked for: the program's own
    ''' folders, the user's Soundfonts folders, the common and FluidSynth folders, then the
    ''' folders around the found synthesizer.</summary>
    Public Shared Function FontPlaces() As List(Of String)
        Return FontPlacesFor(Synth)
    End Function

    ''' <summary>The path of the soundfont named FileName: FileName itself when it is a whole
    ''' path that exists, the found soundfont when the names match, else the first folder of
    ''' FontPlaces holding a file by that name. "" when there is none.</summary>
    Public Shared Function FindFont(FileName As String) As String
        If String.IsNullOrWhiteSpace(FileName) Then Return ""
        Try
            ' Only a rooted path is taken as it stands. A relative one is reduced to its file name
            ' and searched for.
            If IO.Path.IsPathRooted(FileName) AndAlso IO.File.Exists(FileName) Then Return FileName
            Dim Wanted = IO.Path.GetFileName(FileName)
            If SoundFont <> "" AndAlso
               String.Equals(IO.Path.GetFileName(SoundFont), Wanted, StringComparison.OrdinalIgnoreCase) Then Return SoundFont
            For Each folder In FontPlaces()
                Dim Candidate = IO.Path.Combine(folder, Wanted)
                If IO.File.Exists(Candidate) Then Return Candidate
            Next
        Catch : End Try
        Return ""
    End Function

    ''' <summary>When set, gives the folders a soundfont is looked for in, in place of the
    ''' usual ones - a hook for tests; else Nothing.</summary>
    Public Shared Property FontPlacesOverride As Func(Of List(Of String))

    Private Shared Function FontPlacesFor(SynthPath As String) As List(Of String)
        ' a hook for tests
        If FontPlacesOverride IsNot Nothing Then Return FontPlacesOverride.Invoke()
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)         ' AppData\Local
        Dim common = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)      ' ProgramData - all machine
        Dim programs = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim Profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        Dim OneDrive = If(Environment.GetEnvironmentVariable("OneDrive"),
                           IO.Path.Combine(Profile, "OneDrive"))
        Dim back As String = ""
        ' The parent of Desktop. When it can't be found, the profile's Soundfonts folder takes
        ' this slot.
        Try : back = IO.Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)).FullName : Catch : End Try
        Dim Places As New List(Of String) From {
            IO.Path.Combine(local, "Norbenia", "SoundFonts"), IO.Path.Combine(local, "Norbenia"),
            If(back <> "", IO.Path.Combine(back, "Soundfonts"), IO.Path.Combine(Profile, "Soundfonts")),
            IO.Path.Combine(OneDrive, "Soundfonts"), IO.Path.Combine(Profile, "Soundfonts"),
            "C:\soundfonts",
            IO.Path.Combine(common, "soundfonts"),
            IO.Path.Combine(programs, "FluidSynth", "share", "soundfonts"),
            IO.Path.Combine(programs, "FluidSynth", "sf2")}
        If SynthPath <> "" Then
            Try
                ' For example, C:\FluidSynth\bin\fluidsynth.exe gives C:\FluidSynth, so
                ' C:\FluidSynth\share\soundfonts, C:\FluidSynth\sf2, C:\FluidSynth and then
                ' C:\FluidSynth\bin are added.
                Dim home = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(SynthPath))
                ' A synthesizer in a drive's root leaves home as Nothing, so only its own folder
                ' is added.
                If home <> "" Then
                    Places.Add(IO.Path.Combine(home, "share", "soundfonts"))
                    Places.Add(IO.Path.Combine(home, "sf2"))
                    Places.Add(home)
                End If
                Places.Add(IO.Path.GetDirectoryName(SynthPath))
            Catch : End Try
        End If
        Return Places
    End Function

    Private Shared ReadOnly Plans As New Dictionary(Of String, MidiFontPlan)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The soundfonts a MIDI asks and the channels each is for: read from the score
    ''' once and kept, keyed to the file, its size and its date-and-time.</summary>
    Public Shared Function PlanFor(FullPath As String) As MidiFontPlan
        ' Size and write time are added, so an edited file gets a new plan. For a file that can't
        ' be read, the key is the bare path.
        Dim Key = FullPath
        Try
            Dim fi As New IO.FileInfo(FullPath)
            If fi.Exists Then Key &= "|" & fi.Length & "|" & fi.LastWriteTimeUtc.Ticks
        Catch : End Try
        SyncLock Plans
            Dim Known As MidiFontPlan = Nothing
            If Plans.TryGetValue(Key, Known) Then Return Known
        End SyncLock
        ' The score is read and the plan made outside the Plans lock. Making a plan reads
        ' SoundFont, which takes Gate, and Look takes Plans while holding Gate, so holding Plans
        ' here while taking Gate could deadlock.
        Dim Score As MidiScore = Nothing
        Try : Score = MidiScore.Load(FullPath) : Catch : Score = Nothing : End Try
        Dim MadePlan = PlanFor(Score)
        SyncLock Plans
            ' Going over 200 drops every kept plan, not the oldest.
            If Plans.Count > 200 Then Plans.Clear() ' a plan is tiny, but the kept ones can't grow without end
            Plans(Key) = MadePlan
        End SyncLock
        Return MadePlan
    End Function

    ''' <summary>Makes the plan of a score: the soundfont the score asks for as a whole (channel
    ''' 0's entry) replaces the usual one when found, each channel takes the soundfont it asks
    ''' for when found, else the usual one, and channels with the same soundfont form one group.
    ''' Soundfonts asked for but not found are listed in Missing.</summary>
    Public Shared Function PlanFor(Score As MidiScore) As MidiFontPlan
        Dim Plan As New MidiFontPlan With {.Score = Score, .Usual = SoundFont}
        If Score Is Nothing Then Return Plan
        Dim ScoreFont = Score.FontFor(0)
        If ScoreFont <> "" Then
            ' Chooses is set even when the font is not found, so ShelfPath adds the plan's Stamp
            ' for every score that asks for a soundfont of its own.
            Plan.Chooses = True
            Dim Found = FindFont(ScoreFont)               ' for the whole score
            If Found <> "" Then Plan.Usual = Found Else Plan.Missing.Add(ScoreFont)
        End If
        For Each Use In Score.Channels()
            Dim AskedFont = Score.FontFor(Use)
            ' If Usual is "", the group's key is "" and PlayedWith fails for it.
            Dim FontForUse = Plan.Usual    ' a channel whose own soundfont is not found plays with the usual one
            If AskedFont <> "" Then
                Plan.Chooses = True
                Dim Found = FindFont(AskedFont)
                ' A channel's missing font is listed once, ignoring case, even when the
                ' whole-score entry named it already.
                If Found <> "" Then FontForUse = Found Else If Not Plan.Missing.Contains(AskedFont, StringComparer.OrdinalIgnoreCase) Then Plan.Missing.Add(AskedFont)
            End If
            ' Groups are keyed by the resolved path, ignoring case, in the order their first
            ' channel appears. Played uses that index in its temp file names.
            Dim GroupIndex = Plan.Groups.FindIndex(Function(G) String.Equals(G.Key, FontForUse, StringComparison.OrdinalIgnoreCase))
            If GroupIndex < 0 Then Plan.Groups.Add(New KeyValuePair(Of String, List(Of Integer))(FontForUse, New List(Of Integer) From {Use})) Else Plan.Groups(GroupIndex).Value.Add(Use)
        Next
        Return Plan
    End Function

    ''' <summary>The folder where rendered music is kept: Norbenia\Rendered under the user's
    ''' LocalAppData.</summary>
    Public Shared ReadOnly Property Shelf As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                    "Norbenia", "Rendered")
        End Get
    End Property

    Private Shared Function ShelfPath(FullPath As String, Optional Leveled As Boolean = True) As String
        ' The path is lower-cased, so the same file named with other casing maps to the same
        ' render.
        Dim Key = FullPath.ToLowerInvariant()
        Try
            Dim fi As New IO.FileInfo(FullPath)
            If fi.Exists Then Key &= "|" & fi.Length & "|" & fi.LastWriteTimeUtc.Ticks
        Catch : End Try
        Try
            ' The default soundfont's name and size are part of the key, so a new default gives a
            ' new file name and a fresh render. The earlier render stays in the Shelf.
            If SoundFont <> "" Then Key &= "|" & IO.Path.GetFileName(SoundFont).ToLowerInvariant() & "|" & New IO.FileInfo(SoundFont).Length
        Catch : End Try
        Try
            Dim FontPlan = PlanFor(FullPath)
            If FontPlan.Chooses Then Key &= "|" & FontPlan.Stamp()   ' only when the score asks soundfonts of its own
        Catch : End Try
        Dim FileString As String
        Using hash = Security.Cryptography.SHA1.Create()
            ' Only the first 12 hex characters (48 bits) of the SHA-1 are used. For example,
            ' "Song.mid" gives "Song-" plus 12 hex characters, plus "n", plus ".wav".
            FileString = BitConverter.ToString(hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))).Replace("-", "").Substring(0, 12).ToLowerInvariant()
        End Using
        Dim Name = IO.Path.GetFileNameWithoutExtension(FullPath)
        For Each bad In IO.Path.GetInvalidFileNameChars()
            Name = Name.Replace(bad, "_"c)
        Next
        ' The "n" marks a peak-normalized render. Leveled False gives the unmarked name, which
        ' Render deletes.
        Return IO.Path.Combine(Shelf, Name & "-" & FileString & If(Leveled, "n", "") & ".wav")
    End Function

    ''' <summary>The kept render of FullPath if there is one, else "" - keyed to the file and
    ''' the soundfonts, so a new soundfont means a fresh render.</summary>
    Public Shared Function Rendered(FullPath As String) As String
        If Not IsMidi(FullPath) Then Return ""
        Try
            Dim Place = ShelfPath(FullPath, True)
            ' A canonical WAV header is 44 bytes, so a file no longer than that holds no samples.
            ' The same test is used for every output below.
            If IO.File.Exists(Place) AndAlso New IO.FileInfo(Place).Length > 44 Then Return Place
        Catch
        End Try
        Return ""
    End Function

    Public Const NormalPeakDb As Double = -1

    ''' <summary>Renders FullPath's music into a wav file in the Shelf and returns its path,
    ''' or "" when the kit is not Ready or the render failed. No window is shown.</summary>
    Public Shared Function Render(FullPath As String) As String
        Dim Ready = Rendered(FullPath)
        If Ready <> "" Then Return Ready
        Dim Place = ShelfPath(FullPath, True)
        Try
            Directory.CreateDirectory(Shelf)
            ' Deleting here, before the render, means an unmarked render is never left next to the
            ' normalized one.
            Dim other = ShelfPath(FullPath, False)   ' an older render that was not level-normalized
            If File.Exists(other) Then File.Delete(other)
        Catch
            Return "" ' the Shelf can't be made, so nowhere to render into
        End Try
        Return If(Perform(FullPath, Place, "wav"), Place, "")
    End Function

    ''' <summary>Writes Source to Target as 16-bit audio with its peak scaled to PeakDb.</summary>
    Public Shared Function Normalized(Source As String, Target As String,
                                      Optional PeakDb As Double = NormalPeakDb) As Boolean
        Try
            Dim Peak As Single = 0
            Using r As New NAudio.Wave.WaveFileReader(Source)
                Dim sp = r.ToSampleProvider()
                ' The buffer holds one second of interleaved samples, e.g. 44100 × 2 = 88200 for
                ' stereo at 44100 Hz.
                Dim Buffer(r.WaveFormat.SampleRate * r.WaveFormat.Channels - 1) As Single
                Dim Got As Integer
                Do
                    Got = sp.Read(Buffer, 0, Buffer.Length)
                    For i = 0 To Got - 1
                        Dim Level As Single = Math.Abs(Buffer(i))
                        If Level > Peak Then Peak = Level
                    Next
                Loop While Got > 0
            End Using
            ' For example, -1 dB gives 10^(-1/20) ≈ 0.891. A peak of 0.5 then gives a multiplier
            ' of about 1.78. A silent file (peak 0) keeps a multiplier of 1.
            Dim Goal = Math.Pow(10, PeakDb / 20)
            Dim Multiplier As Single = If(Peak <= 0, 1, CSng(Goal / Peak))
            ' The file is opened a second time because the first pass has read the first reader to
            ' its end.
            Using r As New NAudio.Wave.WaveFileReader(Source)
                Dim v As New NAudio.Wave.SampleProviders.VolumeSampleProvider(r.ToSampleProvider()) With {.Volume = Multiplier}
                NAudio.Wave.WaveFileWriter.CreateWaveFile16(Target, v)
            End Using
            Return IO.File.Exists(Target) AndAlso New IO.FileInfo(Target).Length > 44
        Catch
            Return False
        End Try
    End Function

    Private Shared Function Encoded(Source As String, Target As String, Kind As String) As Boolean
        Try
            If Not VideoConvert.Ready Then Return False
            Dim psi As New ProcessStartInfo(VideoConvert.Tool) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            psi.ArgumentList.Add("-y") : psi.ArgumentList.Add("-hide_banner") : psi.ArgumentList.Add("-loglevel") : psi.ArgumentList.Add("error")
            psi.ArgumentList.Add("-i") : psi.ArgumentList.Add(Source)
            Select Case Kind
                Case "flac"
                    psi.ArgumentList.Add("-f") : psi.ArgumentList.Add("flac")
                Case "ogg", "oga"
                    psi.ArgumentList.Add("-f") : psi.ArgumentList.Add("ogg") : psi.ArgumentList.Add("-c:a") : psi.ArgumentList.Add("libvorbis") : psi.ArgumentList.Add("-q:a") : psi.ArgumentList.Add("6")
                Case Else
                    Return False
            End Select
            psi.ArgumentList.Add(Target)
            Using proc = Process.Start(psi)
                Dim a = proc.StandardOutput.ReadToEndAsync()
                Dim e = proc.StandardError.ReadToEndAsync()
                ' The encoder gets at most 5 minutes (300000 ms) before it is killed and the
                ' conversion counts as failed.
                If Not proc.WaitForExit(5 * 60 * 1000) Then
                    Try : proc.Kill() : Catch : End Try
                    Return False
                End If
            End Using
            Return IO.File.Exists(Target) AndAlso New IO.FileInfo(Target).Length > 44
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Renders the music of FullPath into Target, typed by Target's extension
    ''' (.wav, .flac, .ogg, .oga; none means wav), and tells whether it was done. Target is
    ''' only replaced once the whole new file is there.</summary>
    Public Shared Function Convert(FullPath As String, Target As String) As Boolean
        If String.IsNullOrWhiteSpace(Target) Then Return False
        Dim Kind = Path.GetExtension(Target).TrimStart("."c).ToLowerInvariant()
        If Kind = "" Then Kind = "wav"
        Return Perform(FullPath, Target, Kind)
    End Function

    Private Shared Function Perform(FullPath As String, Target As String, Kind As String) As Boolean
        If Not Ready OrElse Not IO.File.Exists(FullPath) Then Return False
        ' Every step writes to a .part name, so Target is touched only after a whole output
        ' exists.
        Dim part = Target & ".part"
        Dim raw = Target & ".raw.part"       ' what the synthesizer puts out, before the volume is kept to the peak
        Dim lift = Target & ".level.part"    ' the raw held to the peak, then encoded as Kind
        Try
            ' Left-overs from an earlier run that was stopped are removed first.
            Tidy(part) : Tidy(raw) : Tidy(lift)
            If Not Played(FullPath, raw, "wav") Then Return False
            Dim Done As Boolean
            If Kind = "wav" Then
                Done = Normalized(raw, part)     ' 16-bit, peak-normalized
            Else
                ' normalized as wav first, then encoded from that wav
                Done = Normalized(raw, lift) AndAlso Encoded(lift, part, Kind)
                ' The two statements after Then run only when Done is False. The synthesizer
                ' writes Kind itself from the whole score, so this output is not peak-normalized,
                ' and a score with several groups fails here because Played mixes only wav.
                If Not Done Then Tidy(part) : Done = Played(FullPath, part, Kind)  ' no encoder: let the synthesizer write Kind itself
            End If
            If Not Done OrElse Not IO.File.Exists(part) OrElse New IO.FileInfo(part).Length <= 44 Then Return False
            ' File.Move does not overwrite here, so the old Target is deleted first. Target is
            ' briefly absent between the two steps.
            If IO.File.Exists(Target) Then IO.File.Delete(Target)
            IO.File.Move(part, Target)
            Return True
        Catch
            Return False
        Finally
            ' After a success, part has been moved away, so only raw and lift remain to delete.
            Tidy(part) : Tidy(raw) : Tidy(lift)
        End Try
    End Function

    Private Shared Sub Tidy(Part As String)
        Try
            If IO.File.Exists(Part) Then IO.File.Delete(Part)
        Catch
        End Try
    End Sub

    ''' <summary>Plays FullPath's music into the file named: one synthesizer run when one
    ''' soundfont serves the whole score, else (wav only) each channel group is rendered to its
    ''' own wav and the groups are mixed.</summary>
    Private Shared Function Played(FullPath As String, Into As String, Kind As String) As Boolean
        Dim FontPlan = PlanFor(FullPath)
        ' No groups means no score or no channels, so the whole file plays through Usual.
        If FontPlan.Groups.Count <= 1 Then
            Return PlayedWith(If(FontPlan.Groups.Count = 1, FontPlan.Groups(0).Key, FontPlan.Usual), FullPath, Into, Kind)
        ElseIf Kind <> "wav" OrElse FontPlan.Score Is Nothing Then
            Return False
        End If
        Dim Recordings As New List(Of String)
        Try
            For grouped = 0 To FontPlan.Groups.Count - 1
                Dim Group = FontPlan.Groups(grouped)
                ' For example, Into "x.wav.raw.part" gives "x.wav.raw.part.0.mid.part" and
                ' "x.wav.raw.part.0.wav.part".
                Dim Stem = Into & "." & grouped
                Dim part As String = Stem & ".mid.part", rec As String = Stem & ".wav.part"
                ' Both names are recorded before the files are written, so Finally removes even a
                ' half-written one.
                Recordings.Add(part) : Recordings.Add(rec)
                FontPlan.Score.OnlyChannels(Group.Value).Save(part)
                If Not PlayedWith(Group.Key, part, rec, "wav") Then Return False
            Next
            Return Mixed(Recordings.Where(Function(s) s.EndsWith(".wav.part", StringComparison.OrdinalIgnoreCase)).ToList, Into)
        Catch
            Return False
        Finally
            For Each Recording In Recordings : Tidy(Recording) : Next
        End Try
    End Function

    ''' <summary>Mixes the wav files of Recordings into the wav file Into.</summary>
    Private Shared Function Mixed(Recordings As List(Of String), Into As String) As Boolean
        Dim Readers As New List(Of NAudio.Wave.WaveFileReader)
        Try
            For Each Recording In Recordings : Readers.Add(New NAudio.Wave.WaveFileReader(Recording)) : Next
            ' MixingSampleProvider needs every input in the same format. All groups come from the
            ' same synthesizer with the same -r 44100. The mix runs until the longest group ends.
            Dim Mix As New NAudio.Wave.SampleProviders.MixingSampleProvider(Readers.Select(Function(R) R.ToSampleProvider()))
            ' SampleToWaveProvider gives float samples, so a sum of groups above full scale is
            ' kept as it is. Normalized then scales it down into 16-bit, which is why mixing comes
            ' before leveling.
            NAudio.Wave.WaveFileWriter.CreateWaveFile(Into, New NAudio.Wave.SampleProviders.SampleToWaveProvider(Mix))
            Return IO.File.Exists(Into) AndAlso New IO.FileInfo(Into).Length > 44
        Catch
            Return False
        Finally
            For Each M In Readers : M.Dispose() : Next
        End Try
    End Function

    ''' <summary>The arguments the synthesizer is given to render MidiPath through Font into
    ''' the file Into, of the file type Kind, at 44100 Hz, with no shell and quietly.</summary>
    Public Shared Function PerformerArguments(Font As String, MidiPath As String, Into As String, Kind As String) As List(Of String)
        ' The soundfont comes before the MIDI file in the arguments.
        Return New List(Of String) From {
            "-ni", "-q", "-r", "44100",
            "-T", Kind, "-F", Into,
            Font, MidiPath}
    End Function

    ''' <summary>One line per render group of FullPath: the soundfont's file name and the
    ''' channels it plays, or "(all)" when one soundfont plays the whole score.</summary>
    Public Shared Function Commands(FullPath As String) As List(Of String)
        Dim FontPlan = PlanFor(FullPath)
        If FontPlan.Groups.Count <= 1 Then Return New List(Of String) From {IO.Path.GetFileName(If(FontPlan.Groups.Count = 1, FontPlan.Groups(0).Key, FontPlan.Usual)) & ": (all)"}
        Return FontPlan.Groups.Select(Function(G) IO.Path.GetFileName(G.Key) & ": " & String.Join(",", G.Value)).ToList
    End Function

    ''' <summary>Plays FullPath's music with the synthesizer through the soundfont Font into
    ''' the file Into, of the file type Kind.</summary>
    Private Shared Function PlayedWith(Font As String, FullPath As String, Into As String, Kind As String) As Boolean
        Try
            If Font = "" Then Return False
            Dim psi As New ProcessStartInfo(Synth) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            For Each Argument In PerformerArguments(Font, FullPath, Into, Kind)
                psi.ArgumentList.Add(Argument)
            Next
            Using proc = Process.Start(psi)
                Dim a = proc.StandardOutput.ReadToEndAsync()   ' read so the pipes can't fill and hold the synthesizer
                Dim e = proc.StandardError.ReadToEndAsync()
                ' The synthesizer gets the same 5-minute limit. A killed run counts as failed even
                ' if it wrote part of Into.
                If Not proc.WaitForExit(5 * 60 * 1000) Then
                    Try : proc.Kill() : Catch : End Try
                    Return False
                End If
            End Using
            Return IO.File.Exists(Into) AndAlso New IO.FileInfo(Into).Length > 44
        Catch
            Return False
        End Try
    End Function

    Private Shared ReadOnly InHand As New Dictionary(Of String, Task(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Renders FullPath's music without holding the calling thread and returns the
    ''' path. A second call for a file already being rendered gets the same task. ("" when the
    ''' kit is not Ready or the render failed.)</summary>
    Public Shared Function RenderAsync(FullPath As String) As Task(Of String)
        Dim Existing = Rendered(FullPath)
        If Existing <> "" Then Return Task.FromResult(Existing)
        If Not Ready Then Return Task.FromResult("")
        ' Calls are joined by FullPath alone, ignoring case, so a call made while the soundfont
        ' changes still gets the task already running.
        SyncLock InHand
            Dim Was As Task(Of String) = Nothing
            If InHand.TryGetValue(FullPath, Was) Then Return Was
            ' The task's Finally takes the InHand lock, which this thread holds until the task is
            ' stored below, so the task can't remove its entry before it has been added, even if
            ' it ends at once.
            Dim it = Task.Run(Function()
                                  Try
                                      Return Render(FullPath)
                                  Finally
                                      SyncLock InHand : InHand.Remove(FullPath) : End SyncLock
                                  End Try
                              End Function)
            InHand(FullPath) = it
            Return it
        End SyncLock
    End Function

End Class
