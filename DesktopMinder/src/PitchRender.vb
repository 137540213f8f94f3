Imports System.Threading

''' <summary>
''' Renders pitch-shifted and time-stretched copies of a clip to disk. 'Shift' moves a
''' clip's pitch without changing its length, and 'Stretch' changes its length without
''' moving its pitch. Both carry the sound through ffmpeg's Rubber Band filter. The
''' functions return an outcome that holds either the path of a fresh file or the
''' reason it could not be made. The sound is written raw, in the channel layout asked for.
''' </summary>
Public NotInheritable Class PitchRender

    ''' <summary>
    ''' The folder, beside the joins, that keeps the shifted files.
    ''' </summary>
    Public Const FolderName As String = "Pitched"

    ''' <summary>
    ''' The folder, beside the joins, that keeps the stretched files.
    ''' </summary>
    Public Const StretchedFolder As String = "Stretched"

    ''' <summary>
    ''' Shared members only, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The next name free in <paramref name="Folder"/> for a shifted <paramref name="Extension"/>.
    ''' </summary>
    Public Shared Function NextName(Folder As String, Optional Extension As String = ".wav") As String
        ' Counting starts at 1 and the first missing number wins. With "Pitched 1" and
        ' "Pitched 3" present, "Pitched 2" is returned.
        Dim Number As Integer = 1

        While True
            Dim Candidate As String = "Pitched " & Number.ToString(Globalization.CultureInfo.InvariantCulture) & Extension
            If Not IO.File.Exists(IO.Path.Combine(Folder, Candidate)) Then Return Candidate
            Number += 1
        End While
    End Function

    ''' <summary>
    ''' The filter that moves only the tempo, Rubber Band playing the clip at a speed
    ''' of <paramref name="Speed"/> without touching the pitch, the formants kept.
    ''' </summary>
    Public Shared Function Tempo(Speed As Double) As String
        ' The invariant culture keeps a '.' decimal point. A culture's ',' would split the
        ' ffmpeg filter chain at the number. Up to ten decimals are kept, so 1.25 stays "1.25"
        ' and 1.0 becomes "1".
        Return "rubberband=tempo=" & Speed.ToString("0.##########", Globalization.CultureInfo.InvariantCulture) &
            ":pitchq=quality:formant=preserved"
    End Function

    ''' <summary>
    ''' The next name free in <paramref name="Folder"/> for a stretched <paramref name="Extension"/>.
    ''' </summary>
    Public Shared Function NextStretchedName(Folder As String, Extension As String) As String
        ' Same rule as NextName, with the "Stretched" prefix.
        Dim Number As Integer = 1

        While True
            Dim Candidate As String = "Stretched " & Number.ToString(Globalization.CultureInfo.InvariantCulture) & Extension
            If Not IO.File.Exists(IO.Path.Combine(Folder, Candidate)) Then Return Candidate
            Number += 1
        End While
    End Function

    ''' <summary>
    ''' The filter that moves the sound <paramref name="Semitones"/> up for positive
    ''' and down for negative, Rubber Band by way of the ratio, the formants kept when
    ''' <paramref name="KeepVoice"/> so a vocal keeps its character in its new pitch.
    ''' </summary>
    Public Shared Function Filter(Semitones As Double, KeepVoice As Boolean) As String
        ' "preserved" keeps the vocal formants in place. "shifted" moves them with the pitch.
        Return "rubberband=pitch=" & Ratio(Semitones).ToString("0.##########", Globalization.CultureInfo.InvariantCulture) &
            ":pitchq=quality:formant=" & If(KeepVoice, "preserved", "shifted")
    End Function

    ''' <summary>
    ''' The frequency ratio for a shift of <paramref name="Semitones"/>,
    ''' 1 for no shift, 2 a full octave up and 0.5 a full one down.
    ''' </summary>
    Public Shared Function Ratio(Semitones As Double) As Double
        ' A semitone is a twelfth of an octave. +7 gives 2^(7/12) ≈ 1.498, and -12 gives 0.5.
        Return Math.Pow(2.0, Semitones / 12.0)
    End Function

    ''' <summary>
    ''' The ffmpeg arguments that pitch <paramref name="Length"/> of the sound of
    ''' <paramref name="Source"/> from <paramref name="From"/> by <paramref name="Semitones"/>
    ''' and write it to <paramref name="Target"/>, the sound brought to <paramref name="SampleRate"/>
    ''' and <paramref name="Channels"/> before the filter and written raw.
    ''' A <paramref name="KeepVoice"/> keeps the formants, so a vocal stays itself.
    ''' </summary>
    Public Shared Function CommandFor(Source As String, From As Instant, Length As Instant, Semitones As Double,
                               KeepVoice As Boolean, SampleRate As Integer, Channels As Integer,
                               Target As String) As List(Of String)
        ' Rates below 8000, including 0 or negative, are raised to 8000 Hz.
        Dim Rate As String = Math.Max(8000, SampleRate).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim LengthText As String = Length.ForCommandLine()
        ' The chain runs in a fixed order. asetpts first resets the cut to start at zero.
        ' aresample and aformat then fix the rate, float samples and layout before Rubber Band
        ' sees them. apad with atrim pads with silence and then cuts to exactly Length, so the
        ' file is as long as the clip even when Rubber Band or the source ends early. Without
        ' apad a short source would give a short file.
        Dim Chain As String = "[0:a:0]asetpts=PTS-STARTPTS,aresample=" & Rate & ",aformat=sample_fmts=fltp:channel_layouts=" & LayoutOf(Channels) & "," & Filter(Semitones, KeepVoice) & ",apad,atrim=duration=" & LengthText & ",asetpts=PTS-STARTPTS[a]"

        ' -ss and -t sit before -i, so they limit what is read from the input, and
        ' -seek_timestamp makes -ss a timestamp. pcm_f32le writes the 32-bit float samples
        ' that aformat produced.
        Return New List(Of String) From {
            "-hide_banner", "-nostdin", "-loglevel", "error", "-y", "-seek_timestamp", "1",
            "-ss", From.ForCommandLine(), "-t", LengthText, "-i", Source,
            "-filter_complex", Chain, "-map", "[a]", "-c:a", "pcm_f32le", Target}
    End Function

    ''' <summary>
    ''' The name of the channel layout that suits <paramref name="Channels"/>.
    ''' </summary>
    Friend Shared Function LayoutOf(Channels As Integer) As String
        ' Any count not listed, such as 0, 2, 7, a negative number or more than 8, falls to
        ' stereo.
        Select Case Channels
            Case 1 : Return "mono"
            Case 3 : Return "2.1"
            Case 4 : Return "quad"
            Case 5 : Return "5.0"
            Case 6 : Return "5.1"
            Case 8 : Return "7.1"
            Case Else : Return "stereo"
        End Select
    End Function

    ''' <summary>
    ''' Pitches the sound of a clip - <paramref name="Length"/> from <paramref name="From"/>
    ''' of the file <paramref name="Source"/> - by <paramref name="Semitones"/>, written as an
    ''' uncompressed <paramref name="Channels"/>-channel sound sampled at
    ''' <paramref name="SampleRate"/> into a freshly numbered file in <paramref name="Into"/>
    ''' whose <see cref="JoinRender.Outcome.FullPath"/> is the outcome. A
    ''' <paramref name="KeepVoice"/> keeps the formants. The file carries sound only;
    ''' to shift a clip with its picture use <see cref="ShiftedFilmAsync"/>.
    ''' </summary>
    Public Shared Async Function ShiftedAsync(Source As String, From As Instant, Length As Instant, Semitones As Double,
                                       KeepVoice As Boolean, SampleRate As Integer, Channels As Integer,
                                       Into As String, Cancel As CancellationToken) As Task(Of JoinRender.Outcome)
        If String.IsNullOrEmpty(Source) OrElse Not IO.File.Exists(Source) Then Return New JoinRender.Outcome With {.Why = "The clip's recording cannot be found."}
        If Length <= Instant.Zero Then Return New JoinRender.Outcome With {.Why = "The clip has no length to shift."}

        ' Rubber Band is checked before the folder is created, so a missing filter leaves
        ' nothing behind on disk.
        Dim NoRubberBand As String = Await Helpers.WhyNoPitchAsync(Cancel).ConfigureAwait(False)
        If NoRubberBand <> "" Then Return New JoinRender.Outcome With {.Why = NoRubberBand}

        IO.Directory.CreateDirectory(Into)
        Dim Target As String = IO.Path.Combine(Into, NextName(Into, ".wav"))
        Dim Pitched As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, CommandFor(Source, From, Length, Semitones, KeepVoice, SampleRate, Channels, Target), Cancel, TimeSpan.FromHours(4), Diagnostics.ProcessPriorityClass.Normal, True).ConfigureAwait(False)
        ' Success needs both a clean run and the file on disk. A run that claims success but
        ' left no file falls through as a failure.
        If Pitched.Succeeded AndAlso IO.File.Exists(Target) Then Return New JoinRender.Outcome With {.FullPath = Target}

        JoinRender.Forget(Target)
        ' A stop is checked before the messages, so a cancelled render reads "Stopped." and
        ' not an ffmpeg error.
        If Pitched.Canceled Then Return New JoinRender.Outcome With {.Why = "Stopped."}
        ' Only the last non-empty line of ffmpeg's messages is reported. With -loglevel error
        ' that is usually the line that stopped it. No messages leaves Last as Nothing.
        Dim Last As String = If(Pitched.Messages, "").Trim().Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault()
        ' A last line naming rubberband, in any case, is taken to mean this ffmpeg lacks the
        ' filter and is worded that way.
        If Last IsNot Nothing AndAlso Last.IndexOf("rubberband", StringComparison.OrdinalIgnoreCase) >= 0 Then Return New JoinRender.Outcome With {.Why = "This copy of ffmpeg cannot shift pitch (it has no Rubber Band): " & Last}
        Return New JoinRender.Outcome With {.Why = "The shifted file could not be made" & If(String.IsNullOrEmpty(Last), ".", ": " & Last)}
    End Function

    ''' <summary>
    ''' Pitches the whole of <paramref name="Moment"/>, its picture and its sound
    ''' carried together, read from the file <paramref name="PathOf"/> gives, into a
    ''' freshly numbered file in <paramref name="Into"/>, the sound moved by
    ''' <paramref name="Semitones"/> with the formants kept when <paramref name="KeepVoice"/>.
    ''' A moment that is missing, has no sound or no length, or whose footage cannot be
    ''' found or read, gives an outcome with the reason instead.
    ''' </summary>
    Public Shared Async Function ShiftedFilmAsync(Script As VideoProject, Moment As VideoMoment, PathOf As Func(Of VideoMoment, String),
                                           Into As String, Semitones As Double, KeepVoice As Boolean, SampleRate As Integer,
                                           Channels As Integer, Cancel As CancellationToken) As Task(Of JoinRender.Outcome)
        If Moment Is Nothing Then Return New JoinRender.Outcome With {.Why = "That clip is no longer there."}
        If Not Moment.Sound Then Return New JoinRender.Outcome With {.Why = "The clip has no sound to shift."}

        Dim What As String = MomentVerbs.Called(Script, Moment)
        Dim Source As String = ""
        ' Any exception from PathOf is swallowed and handled the same as a path that cannot be
        ' found.
        Try : Source = PathOf(Moment) : Catch : End Try
        If String.IsNullOrEmpty(Source) OrElse Not IO.File.Exists(Source) Then Return New JoinRender.Outcome With {.Why = "The footage of " & What & " cannot be found."}

        Dim Length As Instant = Moment.Out - Moment.In
        If Length <= Instant.Zero Then Return New JoinRender.Outcome With {.Why = What & " has no length to shift."}

        Dim Facts As FilmRender.SourceFacts = Await FilmRender.ProbeAsync(Source, Cancel).ConfigureAwait(False)
        If Facts Is Nothing Then Return New JoinRender.Outcome With {.Why = What & " could not be read."}
        If Not Facts.HasSound Then Return New JoinRender.Outcome With {.Why = What & "'s footage has no sound to shift."}

        Dim NoRubberBand As String = Await Helpers.WhyNoPitchAsync(Cancel).ConfigureAwait(False)
        If NoRubberBand <> "" Then Return New JoinRender.Outcome With {.Why = NoRubberBand}

        ' Picture is rendered only if the moment asks for it and the file has it. The part
        ' still reports what the file holds.
        Dim HasPicture As Boolean = Moment.Picture AndAlso Facts.HasPicture
        Dim One As New JoinRender.Part With {.FullPath = Source, .From = Moment.In, .Length = Length, .HasPicture = Facts.HasPicture, .HasSound = True}
        Dim Width As Integer = Script.Width
        Dim Height As Integer = Script.Height
        ' Frame size falls back from the project, to the clip's asset, and finally to
        ' 1280×720.
        If Width <= 0 OrElse Height <= 0 Then
            Dim Reeled As VideoAsset = Script.AssetById(Moment.Asset)
            If Reeled IsNot Nothing Then Width = Reeled.Width : Height = Reeled.Height
        End If
        If Width <= 0 OrElse Height <= 0 Then Width = 1280 : Height = 720
        ' A project with no rate is rendered at 30/1.
        Dim Rate As Instant = If(Script.Rate > Instant.Zero, Script.Rate, New Instant(30, 1))

        IO.Directory.CreateDirectory(Into)
        ' With picture the result is an .mp4. Otherwise it is sound only, as a .wav.
        Dim Target As String = IO.Path.Combine(Into, NextName(Into, If(HasPicture, ".mp4", ".wav")))
        ' An explicit channel count wins. Otherwise the source's count is used, never fewer
        ' than 1. The pitch filter is passed for JoinRender to apply to the sound.
        Dim Wrong As String = Await JoinRender.RenderAsync(New JoinRender.Part() {One}, HasPicture, True, Width, Height, Rate, SampleRate, If(Channels > 0, Channels, Math.Max(1, Facts.Channels)), Target, Cancel, Filter(Semitones, KeepVoice)).ConfigureAwait(False)
        ' The reason is reworded by text match, so it depends on JoinRender's message starting
        ' with "The joined file".
        If Wrong <> "" Then Return New JoinRender.Outcome With {.Why = Wrong.Replace("The joined file", "The shifted file")}

        ' The output is probed so the outcome carries its facts. A file that cannot be read
        ' back is handed to Forget and reported as a failure.
        Dim Made As FilmRender.SourceFacts = Await FilmRender.ProbeAsync(Target, Cancel).ConfigureAwait(False)
        If Made Is Nothing Then JoinRender.Forget(Target) : Return New JoinRender.Outcome With {.Why = "The shifted file was made, and could not be read back."}
        Return New JoinRender.Outcome With {.FullPath = Target, .Facts = Made}
    End Function

    ''' <summary>
    ''' Stretches the sound of a clip - <paramref name="Span"/> from <paramref name="From"/>
    ''' of the file <paramref name="Source"/> - to the length <paramref name="NewLength"/>,
    ''' written as an uncompressed sound sampled at <paramref name="SampleRate"/> with
    ''' <paramref name="Channels"/> channels into a freshly numbered file in
    ''' <paramref name="Into"/>, whose <see cref="JoinRender.Outcome.FullPath"/> is the
    ''' outcome. The tempo comes from the old length against the new one and is set by
    ''' ffmpeg's Rubber Band without moving the pitch.
    ''' </summary>
    Public Shared Async Function StretchedAsync(Source As String, From As Instant, Span As Instant, NewLength As Instant,
                                         SampleRate As Integer, Channels As Integer, Into As String,
                                         Cancel As CancellationToken) As Task(Of JoinRender.Outcome)
        If String.IsNullOrEmpty(Source) OrElse Not IO.File.Exists(Source) Then Return New JoinRender.Outcome With {.Why = "The clip's recording cannot be found."}
        If Span <= Instant.Zero OrElse NewLength <= Instant.Zero Then Return New JoinRender.Outcome With {.Why = "The clip has no length to stretch."}

        Dim NoRubberBand As String = Await Helpers.WhyNoRubberBandAsync("Stretching the clip", "stretch a clip", Cancel).ConfigureAwait(False)
        If NoRubberBand <> "" Then Return New JoinRender.Outcome With {.Why = NoRubberBand}

        ' Old length over new gives the playback speed. Squeezing 10 s into 5 s gives 2.0, and
        ' stretching 10 s to 20 s gives 0.5. NewLength is checked above, so this never divides
        ' by zero.
        Dim Speed As Double = Span.Seconds / NewLength.Seconds
        Dim Rate As String = Math.Max(8000, SampleRate).ToString(Globalization.CultureInfo.InvariantCulture)
        IO.Directory.CreateDirectory(Into)
        Dim Target As String = IO.Path.Combine(Into, NextStretchedName(Into, ".wav"))
        ' Same order as in CommandFor, but the trim is to NewLength. Tempo changes the
        ' duration, so apad and atrim make the file exactly the asked length.
        Dim Chain As String = "[0:a:0]asetpts=PTS-STARTPTS,aresample=" & Rate & ",aformat=sample_fmts=fltp:channel_layouts=" & LayoutOf(Channels) & "," & Tempo(Speed) & ",apad,atrim=duration=" & NewLength.ForCommandLine() & ",asetpts=PTS-STARTPTS[a]"
        ' -t reads the old span. The output length is set by atrim in the chain.
        Dim Arguments As New List(Of String) From {
            "-hide_banner", "-nostdin", "-loglevel", "error", "-y", "-seek_timestamp", "1",
            "-ss", From.ForCommandLine(), "-t", Span.ForCommandLine(), "-i", Source,
            "-filter_complex", Chain, "-map", "[a]", "-c:a", "pcm_f32le", Target}

        Dim Made As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, Arguments, Cancel, TimeSpan.FromHours(4), Diagnostics.ProcessPriorityClass.Normal, True).ConfigureAwait(False)
        If Made.Succeeded AndAlso IO.File.Exists(Target) Then Return New JoinRender.Outcome With {.FullPath = Target}

        JoinRender.Forget(Target)
        If Made.Canceled Then Return New JoinRender.Outcome With {.Why = "Stopped."}
        Dim Last As String = If(Made.Messages, "").Trim().Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault()
        Return New JoinRender.Outcome With {.Why = "The stretched file could not be made" & If(String.IsNullOrEmpty(Last), ".", ": " & Last)}
    End Function

    ''' <summary>
    ''' Stretches the whole of <paramref name="Moment"/> - its picture and its sound
    ''' carried together - to the length <paramref name="NewLength"/>, read from the file
    ''' <paramref name="PathOf"/> gives, into a freshly numbered file in
    ''' <paramref name="Into"/>. A moment that is missing, has no length, carries neither
    ''' picture nor sound, or whose footage cannot be found or read, gives an outcome
    ''' with the reason instead.
    ''' </summary>
    Public Shared Async Function StretchedFilmAsync(Script As VideoProject, Moment As VideoMoment, PathOf As Func(Of VideoMoment, String),
                                             Into As String, NewLength As Instant, SampleRate As Integer, Channels As Integer,
                                             Cancel As CancellationToken) As Task(Of JoinRender.Outcome)
        If Moment Is Nothing Then Return New JoinRender.Outcome With {.Why = "That clip is no longer there."}

        Dim What As String = MomentVerbs.Called(Script, Moment)
        Dim Source As String = ""
        Try : Source = PathOf(Moment) : Catch : End Try
        If String.IsNullOrEmpty(Source) OrElse Not IO.File.Exists(Source) Then Return New JoinRender.Outcome With {.Why = "The footage of " & What & " cannot be found."}

        Dim Length As Instant = Moment.Out - Moment.In
        If Length <= Instant.Zero OrElse NewLength <= Instant.Zero Then Return New JoinRender.Outcome With {.Why = What & " has no length to stretch."}

        Dim Facts As FilmRender.SourceFacts = Await FilmRender.ProbeAsync(Source, Cancel).ConfigureAwait(False)
        If Facts Is Nothing Then Return New JoinRender.Outcome With {.Why = What & " could not be read."}
        Dim HasPicture As Boolean = Moment.Picture AndAlso Facts.HasPicture
        Dim HasSound As Boolean = Moment.Sound AndAlso Facts.HasSound
        ' At least one of picture or sound must survive both the moment's flags and the file's
        ' contents.
        If Not HasPicture AndAlso Not HasSound Then Return New JoinRender.Outcome With {.Why = What & " carries nothing to stretch."}
        ' Rubber Band is needed only when sound is carried. A picture-only moment is stretched
        ' without it.
        If HasSound Then
            Dim NoRubberBand As String = Await Helpers.WhyNoRubberBandAsync("Stretching the clip", "stretch a clip", Cancel).ConfigureAwait(False)
            If NoRubberBand <> "" Then Return New JoinRender.Outcome With {.Why = NoRubberBand}
        End If

        ' The tempo travels on the part as Speed, old length over new, so no extra filter is
        ' passed below.
        Dim One As New JoinRender.Part With {.FullPath = Source, .From = Moment.In, .Length = Length, .HasPicture = Facts.HasPicture, .HasSound = Facts.HasSound, .Speed = Length.Seconds / NewLength.Seconds}
        Dim Width As Integer = Script.Width
        Dim Height As Integer = Script.Height
        If Width <= 0 OrElse Height <= 0 Then
            Dim Reeled As VideoAsset = Script.AssetById(Moment.Asset)
            If Reeled IsNot Nothing Then Width = Reeled.Width : Height = Reeled.Height
        End If
        If Width <= 0 OrElse Height <= 0 Then Width = 1280 : Height = 720
        Dim Rate As Instant = If(Script.Rate > Instant.Zero, Script.Rate, New Instant(30, 1))

        IO.Directory.CreateDirectory(Into)
        Dim Target As String = IO.Path.Combine(Into, NextStretchedName(Into, If(HasPicture, ".mp4", ".wav")))
        ' The filter argument is empty. JoinRender applies the stretch from the part's Speed.
        Dim Wrong As String = Await JoinRender.RenderAsync(New JoinRender.Part() {One}, HasPicture, HasSound, Width, Height, Rate, SampleRate, If(Channels > 0, Channels, Math.Max(1, Facts.Channels)), Target, Cancel, "").ConfigureAwait(False)
        If Wrong <> "" Then Return New JoinRender.Outcome With {.Why = Wrong.Replace("The joined file", "The stretched file")}

        ' Same read-back rule as the shifted film.
        Dim Made As FilmRender.SourceFacts = Await FilmRender.ProbeAsync(Target, Cancel).ConfigureAwait(False)
        If Made Is Nothing Then JoinRender.Forget(Target) : Return New JoinRender.Outcome With {.Why = "The stretched file was made, and could not be read back."}
        Return New JoinRender.Outcome With {.FullPath = Target, .Facts = Made}
    End Function

End Class
