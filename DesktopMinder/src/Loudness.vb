' Measures tracks with ffmpeg's EBU R 128 filter, turns the momentary block levels into gated
' integrated loudness, and brings each track, or each folder taken as an album, to a target. It
' does this either by changing the audio (a lossless rewrite, MP3 frame gain steps or the Opus
' header gain) or only by writing ReplayGain or R128 tags. NormalizeAsync is the entry point: it
' registers a linked cancellation source in Runs, waits on Gate so that one run works at a time,
' and hands off to Normalizing. Normalizing measures each file, calls Adjust on a thread-pool
' task, and writes tags built by FieldsFor. Progress goes out through Say, which stores the shared
' status text and percent and raises Changed; Linger keeps a run's final summary up for a while. A
' Test field that is set takes precedence over its Preferences value.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports FenreVel
''' <summary>
'''   Normalizes a music library's loudness: it measures each track's LUFS, figures
'''   the gain that brings it to a common target, and writes that gain in a way each
'''   format can actually act on.
''' </summary>
Public NotInheritable Class Loudness

    Private Sub New()
    End Sub

#Region "What the scanner says"

    ''' <summary>
    ''' Raised by Say after every status update, with no arguments; listeners read Activity and
    ''' Percent.
    ''' </summary>
    Public Shared Event Changed()
    ''' <summary>
    ''' Holds one linked source per NormalizeAsync call. Each is added before its run waits on Gate
    ''' and removed in its Finally, so queued runs count as running and Halt can cancel them too.
    ''' </summary>
    Private Shared ReadOnly Runs As New List(Of CancellationTokenSource)
    ''' <summary>
    ''' A one-slot semaphore: a second NormalizeAsync waits here until the first releases it.
    ''' </summary>
    Private Shared ReadOnly Gate As New SemaphoreSlim(1, 1)
    Private Shared _Said As String = ""
    Private Shared _Percent As Integer = 0

    ''' <summary>
    '''   The target loudness, in LUFS, used when none is given.
    ''' </summary>
    Public Const Reference As Double = -18.0

    ''' <summary>
    '''   The reference level of Opus R128 gain fields.
    ''' </summary>
    Private Const OpusReference As Double = -23.0

    ''' <summary>
    '''   The EBU R 128 gates and the offset of the loudness formula.
    ''' </summary>
    Private Const AbsoluteGate As Double = -70.0
    Private Const RelativeGate As Double = -10.0
    ''' <summary>
    ''' Added when Mean turns a block level into energy, and subtracted again when the mean energy
    ''' is turned back into a level.
    ''' </summary>
    Private Const Offset As Double = -0.691

    ''' <summary>
    ''' Created by the first Linger and reused for every later closing message.
    ''' </summary>
    Private Shared WithEvents Fading As System.Windows.Forms.Timer = Nothing
    ''' <summary>
    ''' Milliseconds a closing message stays up: ten seconds.
    ''' </summary>
    Private Const Lingers As Integer = 10000

    ''' <summary>
    '''   Override the settings when set.
    ''' </summary>
    Public Shared TestLossless As Boolean? = Nothing
    ''' <summary>
    ''' Like TestLossless, each of these replaces its Preferences value when it is not Nothing.
    ''' TestLevel is used only when NormalizeAsync is given no target.
    ''' </summary>
    Public Shared TestCompressed As Boolean? = Nothing
    Public Shared TestTags As Boolean? = Nothing
    Public Shared TestLimit As Boolean? = Nothing
    Public Shared TestLevel As Double? = Nothing

    ''' <summary>
    ''' Stores the message and the percent done, then raises Changed; a Total of zero or less gives
    ''' 0 percent. Example: Done 3 of Total 8 gives 300 \ 8 = 37 by integer division, and Min/Max
    ''' hold an overshoot such as 9 of 8 at 100.
    ''' </summary>
    Private Shared Sub Say(Text As String, Optional Done As Integer = 0, Optional Total As Integer = 0)
        _Said = Text
        _Percent = If(Total > 0, Math.Max(0, Math.Min(100, Done * 100 \ Total)), 0)
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    '''   Shows a closing message and clears it after a while unless a run is going.
    ''' </summary>
    Private Shared Sub Linger(Text As String)
        Say(Text)
        If Fading Is Nothing Then Fading = New System.Windows.Forms.Timer With {.Interval = Lingers}
        ' Stopping before starting restarts the countdown, so each new closing message gets the
        ' full Lingers time.
        Fading.Stop()
        Fading.Start()
    End Sub

    Private Shared Sub Fading_Tick(sender As Object, e As EventArgs) Handles Fading.Tick
        Fading.Stop()
        ' Clears the text only when no run is registered, so a run that started during the
        ' countdown keeps its own status.
        If Not Running Then Say("")
    End Sub

    ''' <summary>
    '''   Whether a normalizing run is going.
    ''' </summary>
    Public Shared ReadOnly Property Running As Boolean
        Get
            Return Runs.Count > 0
        End Get
    End Property

    ''' <summary>
    '''   The last status message.
    ''' </summary>
    Public Shared ReadOnly Property Activity As String
        Get
            Return _Said
        End Get
    End Property

    ''' <summary>
    '''   The progress of the current run in percent.
    ''' </summary>
    Public Shared ReadOnly Property Percent As Integer
        Get
            Return _Percent
        End Get
    End Property

    ''' <summary>
    '''   Cancels all runs.
    ''' </summary>
    Public Shared Sub Halt()
        ' Iterates a copy because a finishing run removes itself from Runs. A source that its run
        ' has already disposed throws ObjectDisposedException on Cancel, and that is ignored.
        For Each Run In Runs.ToList
            Try
                Run.Cancel()
            Catch ex As ObjectDisposedException
            End Try
        Next
    End Sub

#End Region

    ''' <summary>
    '''   Whether the tools needed to measure are there.
    ''' </summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return AudioConvert.Ready
        End Get
    End Property

    ''' <summary>
    '''   The gated integrated loudness of a list of momentary block levels.
    ''' </summary>
    Public Shared Function Integrated(Blocks As IEnumerable(Of Double)) As Double
        ' First gate: blocks at or below -70 LUFS are dropped. If nothing is left, the input was
        ' silent and the result is NaN.
        Dim Live = Blocks.Where(Function(B) B > AbsoluteGate).ToList
        If Live.Count = 0 Then Return Double.NaN
        ' The second gate sits 10 LU under the energy mean of the blocks that passed the first, so
        ' passages far below the rest don't pull the result down.
        Dim Threshold As Double = Mean(Live) + RelativeGate
        Dim Heard = Live.Where(Function(B) B > Threshold).ToList
        If Heard.Count = 0 Then Return Double.NaN
        Return Mean(Heard)
    End Function

    ''' <summary>
    ''' Averages in energy, not in decibels, and expects a non-empty list; Integrated checks the
    ''' count before each call. Example: blocks of -20 and -30 give 10·log10((0.01 + 0.001) / 2) ≈
    ''' -22.6, louder than their plain average of -25.
    ''' </summary>
    Private Shared Function Mean(Blocks As List(Of Double)) As Double
        Dim EnergySum As Double = 0.0
        For Each Block In Blocks
            EnergySum += 10 ^ ((Block - Offset) / 10)
        Next
        Return Offset + 10 * Math.Log10(EnergySum / Blocks.Count)
    End Function

    ''' <summary>
    ''' The gain is the target minus the measured loudness, rounded to hundredths. Adding 0.0 turns
    ''' a rounded negative zero into positive zero, so it prints as "0.00". Example: -14.237 LUFS
    ''' against -18 gives -3.763, written "-3.76 dB".
    ''' </summary>
    Public Shared Function GainText(Lufs As Double, Optional Target As Double = Reference) As String
        Return (Math.Round(Target - Lufs, 2) + 0.0).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " dB"
    End Function

    ''' <summary>
    '''   The reference loudness written in a set of tags, or NaN.
    ''' </summary>
    Public Shared Function TargetOf(Tags As IEnumerable(Of KeyValuePair(Of String, String))) As Double
        ' The first matching key whose value parses as a negative number wins; unparsable or
        ' non-negative values are passed over. A value such as "-18.00 LUFS", as FieldsFor writes
        ' it, is cut at the first space and gives -18.
        If Tags Is Nothing Then Return Double.NaN
        For Each Tag In Tags
            If String.Equals(Tag.Key, "REPLAYGAIN_REFERENCE_LOUDNESS", StringComparison.OrdinalIgnoreCase) Then
                Dim Text = If(Tag.Value, "").Trim
                Dim Space = Text.IndexOf(" "c)
                If Space > 0 Then Text = Text.Substring(0, Space)
                Dim Level As Double
                If Double.TryParse(Text, Globalization.NumberStyles.Float,
                                   Globalization.CultureInfo.InvariantCulture, Level) AndAlso Level < 0 Then
                    Return Level
                End If
            End If
        Next
        Return Double.NaN
    End Function

    Public Shared Function PeakText(Peak As Double) As String
        ' Six decimals in invariant culture, so the decimal separator doesn't follow the user's
        ' locale.
        Return Peak.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    '''   The measure of one track.
    ''' </summary>
    Public NotInheritable Class Reading
        ''' <summary>
        ''' The full path as passed to MeasureAsync. FieldsFor and WayFor pick the tag format and
        ''' the way to apply gain from it.
        ''' </summary>
        Public Path As String = ""

        ''' <summary>
        '''   The momentary block levels above the absolute gate.
        ''' </summary>
        Public ReadOnly Blocks As New List(Of Double)

        ''' <summary>
        '''   The highest true peak.
        ''' </summary>
        Public Peak As Double = 0.0

        ''' <summary>
        '''   The gated integrated loudness.
        ''' </summary>
        Public Function Integrated() As Double
            ' Recomputed from Blocks on every call, not cached.
            Return Loudness.Integrated(Blocks)
        End Function
    End Class

    ''' <summary>
    '''   What a run did.
    ''' </summary>
    Public NotInheritable Class Outcome
        ''' <summary>
        ''' Tracks whose tags were written or whose audio changed. A track left alone because tags
        ''' are off and its audio didn't move is not counted.
        ''' </summary>
        Public Tracks As Integer = 0

        ''' <summary>
        '''   The files whose audio was changed.
        ''' </summary>
        Public Adjusted As Integer = 0

        ''' <summary>
        ''' A folder counts once when its album loudness was computed and at least one of its tracks
        ''' was counted.
        ''' </summary>
        Public Albums As Integer = 0
        ''' <summary>
        ''' Folders passed over because every file already had track and album gain; counted per
        ''' folder, not per file.
        ''' </summary>
        Public Skipped As Integer = 0

        ''' <summary>
        '''   The names of the files that could not be measured or written.
        ''' </summary>
        Public ReadOnly Failed As New List(Of String)

        ''' <summary>
        ''' Set when either the caller's token or Halt cancelled, including while the run waited on
        ''' Gate.
        ''' </summary>
        Public Canceled As Boolean = False
    End Class

    ''' <summary>
    ''' Failed means an error. Not failed with Db 0 means nothing was changed; otherwise Db is the
    ''' gain actually applied.
    ''' </summary>
    Private NotInheritable Class AdjustResult
        Public Failed As Boolean = False
        Public Db As Double = 0.0
    End Class

    ''' <summary>
    '''   Measures one track, or gives Nothing.
    ''' </summary>
    Public Shared Async Function MeasureAsync(FullPath As String, Cancel As CancellationToken) _
            As Task(Of Reading)
        ' Gives Nothing for missing tools, an empty path, a failed ffmpeg run, or audio with no
        ' block above the absolute gate.
        If Not Ready OrElse String.IsNullOrEmpty(FullPath) Then Return Nothing
        ' The ebur128 filter attaches momentary loudness and true peak to the audio frames, and
        ' the two ametadata stages print those keys to standard output as key=value lines, which
        ' the loop below parses.
        Dim Filtered =
            "ebur128=metadata=1:peak=true," &
            "ametadata=mode=print:key=lavfi.r128.M:file=-," &
            "ametadata=mode=print:key=lavfi.r128.true_peak:file=-"
        ' Reads only the first audio stream and discards the decoded audio through the null muxer.
        ' The process runs below normal priority and is given up to two hours.
        Dim Result = Await FfmpegPipe.RunAsync(VideoConvert.Tool, {"-hide_banner", "-nostdin", "-nostats",
            "-loglevel", "error", "-i", FullPath, "-map", "0:a:0", "-vn", "-af", Filtered,
            "-f", "null", "-"}, Cancel, TimeSpan.FromHours(2), ProcessPriorityClass.BelowNormal)
        If Not Result.Succeeded Then Return Nothing
        Dim Measured = New Reading With {.Path = FullPath}
        ' Trimming the value removes any carriage return left after splitting on LF. Lines without
        ' "=" or with a non-numeric value are skipped.
        For Each Line In Encoding.ASCII.GetString(Result.Output).Split(ControlChars.Lf)
            Dim Equals = Line.IndexOf("="c)
            Dim Level As Double
            If Equals < 0 OrElse Not Double.TryParse(
                    Line.Substring(Equals + 1).Trim,
                    Globalization.NumberStyles.Float,
                    Globalization.CultureInfo.InvariantCulture, Level) Then Continue For
            Select Case Line.Substring(0, Equals)
                Case "lavfi.r128.M"
                    ' Blocks at or below the absolute gate are never stored, so Reading.Blocks
                    ' holds only gated-in levels.
                    If Level > AbsoluteGate Then Measured.Blocks.Add(Level)
                Case "lavfi.r128.true_peak"
                    ' Peak starts at 0, so only values above 0 are kept, and the result is the
                    ' largest seen.
                    If Level > Measured.Peak Then Measured.Peak = Level
            End Select
        Next
        ' Silence, with no block above the gate, makes Integrated NaN and so gives Nothing.
        Return If(Double.IsNaN(Measured.Integrated), Nothing, Measured)
    End Function

    ''' <summary>
    '''   Measures one track and gives the gain tags for it.
    ''' </summary>
    Public Shared Async Function TagsForAsync(FullPath As String, Target As Double,
                                              Cancel As CancellationToken) _
            As Task(Of List(Of KeyValuePair(Of String, String)))
        Dim Heard = Await MeasureAsync(FullPath, Cancel)
        If Heard Is Nothing Then Return Nothing
        ' A NaN album loudness and False for DropAlbum yield only the track fields, against the
        ' given target.
        Return FieldsFor(Heard, Double.NaN, 0.0, False, Target)
    End Function

    ''' <summary>
    ''' Builds the tag set for one track. Opus files get R128 gains in Q7.8 form, measured against
    ''' -23 LUFS and moved by however far Target is from Reference, with no peak or reference field.
    ''' Other files get ReplayGain text gains, peaks and the reference loudness. With DropAlbum and
    ''' no album loudness, the album fields are included with empty values.
    ''' </summary>
    Private Shared Function FieldsFor(Heard As Reading, AlbumLufs As Double,
                                      AlbumPeak As Double, DropAlbum As Boolean,
                                      Optional Target As Double = Reference) _
            As List(Of KeyValuePair(Of String, String))
        Dim Fields As New List(Of KeyValuePair(Of String, String))
        Dim HasAlbum = Not Double.IsNaN(AlbumLufs)
        If IsOpus(Heard.Path) Then
            ' Example: Target -16 is 2 above Reference, so OpusTarget is -21, and a track at -14
            ' LUFS gets Q78(-7) = -1792.
            Dim OpusTarget As Double = OpusReference + (Target - Reference)
            Fields.Add(Pair("R128_TRACK_GAIN", Q78(OpusTarget - Heard.Integrated)))
            If HasAlbum Then
                Fields.Add(Pair("R128_ALBUM_GAIN", Q78(OpusTarget - AlbumLufs)))
            ElseIf DropAlbum Then
                Fields.Add(Pair("R128_ALBUM_GAIN", ""))
            End If
            Return Fields
        End If
        Fields.Add(Pair("REPLAYGAIN_TRACK_GAIN", GainText(Heard.Integrated, Target)))
        Fields.Add(Pair("REPLAYGAIN_TRACK_PEAK", PeakText(Heard.Peak)))
        If HasAlbum Then
            Fields.Add(Pair("REPLAYGAIN_ALBUM_GAIN", GainText(AlbumLufs, Target)))
            Fields.Add(Pair("REPLAYGAIN_ALBUM_PEAK", PeakText(AlbumPeak)))
        ElseIf DropAlbum Then
            Fields.Add(Pair("REPLAYGAIN_ALBUM_GAIN", ""))
            Fields.Add(Pair("REPLAYGAIN_ALBUM_PEAK", ""))
        End If
        ' Written as "-18.00 LUFS" for the default target, a form TargetOf reads back.
        Fields.Add(Pair("REPLAYGAIN_REFERENCE_LOUDNESS", Target.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " LUFS"))
        Return Fields
    End Function

    ''' <summary>
    ''' ".opus" counts by its extension alone. ".ogg" is checked with OpusGain.Is_, and any
    ''' exception there gives False.
    ''' </summary>
    Private Shared Function IsOpus(FullPath As String) As Boolean
        Dim Extension = Path.GetExtension(FullPath)
        If String.Equals(Extension, ".opus", StringComparison.OrdinalIgnoreCase) Then Return True
        If Not String.Equals(Extension, ".ogg", StringComparison.OrdinalIgnoreCase) Then Return False
        Try
            Return OpusGain.Is_(FullPath)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function WantLossless() As Boolean
        ' An If on a nullable Boolean takes TestLossless when it has a value, otherwise the
        ' preference.
        Return If(TestLossless, Preferences.NormalizeLossless)
    End Function

    Private Shared Function WantCompressed() As Boolean
        Return If(TestCompressed, Preferences.NormalizeCompressed)
    End Function

    Private Shared Function WantLimit() As Boolean
        Return If(TestLimit, Preferences.NormalizeLimit)
    End Function

    Private Shared Function WantTags() As Boolean
        Return If(TestTags, Preferences.NormalizeTags)
    End Function

    ''' <summary>
    '''   The ways a track's loudness can be set.
    ''' </summary>
    Public Enum Ways
        Tags
        Lossless
        Mp3Frames
        OpusHeader
    End Enum

    ''' <summary>
    '''   The way a file is normalized under the current settings.
    ''' </summary>
    Public Shared Function WayFor(FullPath As String) As Ways
        ' Compressed handling is tried first, then lossless, and any exception, including a null
        ' path, falls back to Tags. Unlike IsOpus, a ".opus" file must also pass OpusGain.Is_ to
        ' get OpusHeader, while an MP3 gets Mp3Frames on its extension alone.
        Try
            Dim Extension = Path.GetExtension(FullPath).ToLowerInvariant
            If WantCompressed() Then
                If Extension = ".mp3" Then
                    Return Ways.Mp3Frames
                ElseIf Extension = ".opus" OrElse Extension = ".ogg" Then
                    If OpusGain.Is_(FullPath) Then Return Ways.OpusHeader
                End If
            End If
            If WantLossless() AndAlso LosslessGain.Can(FullPath) Then Return Ways.Lossless
        Catch
        End Try
        Return Ways.Tags
    End Function

    Private Shared Function AimFor(Way As Ways, Target As Double) As Double
        ' OpusHeader aims at the Opus reference, moved by the same offset FieldsFor uses. For
        ' example, a target of -18 aims at -23, so the header gain asked is 5 dB less than with
        ' the other ways.
        Return If(Way = Ways.OpusHeader, OpusReference + (Target - Reference), Target)
    End Function

    Private Shared Function HeadroomOf(Heard As Reading) As Double
        ' Decibels between the peak and full scale 1.0: a peak of 0.5 leaves about 6.02 dB, and a
        ' peak above 1.0 gives negative headroom. A zero peak gives no limit.
        Return If(Heard.Peak <= 0.0, Double.MaxValue, -20 * Math.Log10(Heard.Peak))
    End Function

    ''' <summary>
    ''' Runs on a thread-pool task from Normalizing. Each way writes the new audio to a temporary
    ''' path beside the file and swaps it in with LosslessGain.Replaced. On success, Db is the gain
    ''' actually applied, which for MP3 and Opus can differ from Asked.
    ''' </summary>
    Private Shared Function Adjust(FullPath As String, Way As Ways, Asked As Double,
                                   Optional Limited As Boolean = False) As AdjustResult
        Dim Outcome As New AdjustResult
        ' Less than 0.05 dB is treated as nothing to do: the result is not failed and Db is 0.
        If Math.Abs(Asked) < 0.05 Then Return Outcome
        Dim Temporary = LosslessGain.Beside(FullPath)
        Try
            Select Case Way
                Case Ways.Lossless
                    If Not LosslessGain.Apply(FullPath, Temporary, Asked, Limited) OrElse
                       Not LosslessGain.Replaced(FullPath, Temporary) Then
                        Outcome.Failed = True
                        Return Outcome
                    End If
                    Outcome.Db = Asked
                Case Ways.Mp3Frames
                    ' Only whole steps are used, never more than Asked: CInt rounds to the nearest
                    ' count, and the loop backs off while the step total exceeds Asked. For a step
                    ' of 2 dB, Asked 5.5 gives CInt(2.75) = 3, and since 6 > 5.5 it drops to 2
                    ' frames. A negative Asked skips the loop and keeps its rounded count.
                    Dim Frames As Integer = CInt(Asked / Mp3Gain.StepDb)
                    While Frames > 0 AndAlso Frames * Mp3Gain.StepDb > Asked + 0.0001
                        Frames -= 1
                    End While
                    If Frames = 0 Then Return Outcome
                    Dim FramesMoved = Mp3Gain.Shift(FullPath, Temporary, Frames)
                    ' Zero frames moved means no change: the temporary file is deleted, and the
                    ' result is neither failed nor changed.
                    If FramesMoved = 0 Then TryDelete(Temporary) : Return Outcome
                    If Not LosslessGain.Replaced(FullPath, Temporary) Then
                        Outcome.Failed = True
                        Return Outcome
                    End If
                    ' Uses the frame count Shift reports, not the count asked.
                    Outcome.Db = FramesMoved * Mp3Gain.StepDb
                Case Ways.OpusHeader
                    Dim Moved = OpusGain.Shift(FullPath, Temporary, Asked)
                    If Moved = 0.0 Then TryDelete(Temporary) : Return Outcome
                    If Not LosslessGain.Replaced(FullPath, Temporary) Then
                        Outcome.Failed = True
                        Return Outcome
                    End If
                    Outcome.Db = Moved
            End Select
            ' Reached only after a successful swap, since the earlier Returns skip it.
            AudioFacts.Forget(FullPath)
            SoundEffects.Forget(FullPath)
        Catch
            ' Any exception removes the temporary file and marks the result failed.
            TryDelete(Temporary)
            Outcome.Failed = True
        End Try
        Return Outcome
    End Function

    ''' <summary>
    '''   Deletes a leftover file, if it is there.
    ''' </summary>
    Private Shared Sub TryDelete(FullPath As String)
        Try
            If File.Exists(FullPath) Then File.Delete(FullPath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Predicts the reading after a gain without measuring again: every block moves by Db and the
    ''' peak scales by 10^(Db/20), so +6 dB roughly doubles the peak.
    ''' </summary>
    Private Shared Function Shifted(Heard As Reading, Db As Double) As Reading
        Dim Out As New Reading With {.Path = Heard.Path, .Peak = Heard.Peak * Math.Pow(10, Db / 20)}
        Out.Blocks.AddRange(Heard.Blocks.Select(Function(B) B + Db))
        Return Out
    End Function

    Private Shared Function GainFieldsOf(FullPath As String) As List(Of String)
        ' Gives the names of the track's existing tags that TagClipboard.IsGain accepts; an
        ' unreadable file gives none.
        Dim Whole = TagFields.Read(FullPath)
        If Whole IsNot Nothing Then Return Whole.Keys.Where(Function(K) TagClipboard.IsGain(K)).ToList
        Return New List(Of String)
    End Function

    Private Shared Function Pair(Name As String, Value As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(Name, Value)
    End Function

    Private Shared Function Q78(Decibels As Double) As String
        ' Q7.8 fixed point: decibels times 256, rounded and clamped to the 16-bit signed range.
        ' Example: -7 gives -1792, and 200 would give 51200, clamped to 32767.
        Dim Scaled As Double = Math.Round(Decibels * 256)
        Return CInt(Math.Max(-32768, Math.Min(32767, Scaled))).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    '''   Whether every track of an album already has track and album gain.
    ''' </summary>
    Private Shared Function Finished(Album As IEnumerable(Of String)) As Boolean
        ' Each file needs a track gain and an album gain, in either the ReplayGain or the R128
        ' form; an empty album gives True.
        For Each Item In Album
            Dim Whole = TagFields.Read(Item)
            ' An unreadable file counts as not done, so its folder is processed.
            If Whole Is Nothing Then Return False
            If Not (Whole.ContainsKey("REPLAYGAIN_TRACK_GAIN") OrElse Whole.ContainsKey("R128_TRACK_GAIN")) OrElse
               Not (Whole.ContainsKey("REPLAYGAIN_ALBUM_GAIN") OrElse Whole.ContainsKey("R128_ALBUM_GAIN")) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    '''   Whether a folder, or one of its first subfolders, holds audio files.
    ''' </summary>
    Public Shared Function HoldsRecordings(FolderPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FolderPath) OrElse Not Directory.Exists(FolderPath) Then Return False
            If Directory.EnumerateFiles(FolderPath).Any(AddressOf AudioConvert.CanRead) Then Return True
            ' Looks only at the direct files of the folder and of its first 12 subfolders; any
            ' error gives False.
            For Each ItemFolder In Directory.EnumerateDirectories(FolderPath).Take(12)
                If Directory.EnumerateFiles(ItemFolder).Any(AddressOf AudioConvert.CanRead) Then Return True
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    '''   All audio files under a folder.
    ''' </summary>
    Public Shared Function TracksUnder(FolderPath As String) As List(Of String)
        Dim Files As New List(Of String)
        Try
            ' An inaccessible folder, or any other error, gives back the files found so far.
            For Each File In Directory.EnumerateFiles(FolderPath, "*", SearchOption.AllDirectories)
                If AudioConvert.CanRead(File) Then Files.Add(File)
            Next
        Catch
        End Try
        Return Files
    End Function

    ''' <summary>
    '''   Normalizes the given files, one run at a time.
    ''' </summary>
    Public Shared Async Function NormalizeAsync _
        (Paths As IEnumerable(Of String),
         WithAlbums As Boolean, SkipDone As Boolean, Outer As CancellationToken,
         Report As Action(Of Integer, Integer, String),
         Optional Target As Double = Double.NaN) _
         As Task(Of Outcome)
        Dim Outcome As New Outcome
        ' A NaN target means the caller gave none, so TestLevel is used, and failing that the
        ' preference.
        If Double.IsNaN(Target) Then _
            Target = If(TestLevel, Preferences.NormalizeLevel)
        ' Linked to Outer, so Halt can cancel this run through its own source, and Outer still
        ' cancels it from outside.
        Dim Source As CancellationTokenSource =
            CancellationTokenSource.CreateLinkedTokenSource(Outer)
        Dim Mine = Source.Token
        ' Registered before waiting, so Running is already true while this run queues behind
        ' another.
        Runs.Add(Source)
        ' Stops a pending clear left from an earlier run's closing message.
        If Fading IsNot Nothing Then Fading.Stop()
        Dim Waited As Boolean = False
        Try
            ' CurrentCount 0 means another run holds Gate. It only chooses the message; the wait
            ' below does the ordering.
            If Gate.CurrentCount = 0 Then _
                Say("Normalizing loudness: waiting for the run before it...")
            Try
                ' Cancelling while queued lands in the Catch, so Waited stays False and the
                ' Finally doesn't release a slot this run never took.
                Await Gate.WaitAsync(Mine)
                Waited = True
            Catch ex As OperationCanceledException
                Outcome.Canceled = True
            End Try
            If Waited Then
                Say("Normalizing loudness...")
                Await Normalizing(Outcome, Paths, WithAlbums, SkipDone, Mine, Report, Target)
            End If
        Finally
            If Waited Then Gate.Release()
            Runs.Remove(Source)
            ' The source is disposed right after removal. Halt may still hold it in its copy,
            ' which is why Halt ignores ObjectDisposedException.
            Source.Dispose()
        End Try
        ' Also true when Outer was cancelled after the work ended.
        Outcome.Canceled = Outer.IsCancellationRequested OrElse Outcome.Canceled
        ' Only the last run to finish posts a summary, such as "Loudness normalized: 12 tracks, 1
        ' album, 3 files changed", which Linger clears after ten seconds if no run is going.
        If Runs.Count = 0 Then _
            Linger("Loudness " & If(Outcome.Canceled, "stopped: ", "normalized: ") &
                   Outcome.Tracks & If(Outcome.Tracks = 1, " track, ", " tracks, ") &
                   Outcome.Albums & If(Outcome.Albums = 1, " album", " albums") &
                   If(Outcome.Adjusted > 0, ", " & Outcome.Adjusted &
                       If(Outcome.Adjusted = 1, " file", " files") & " changed", "") &
                   If(Outcome.Skipped > 0, ", " & Outcome.Skipped & " already done", "") &
                   If(Outcome.Failed.Count > 0, ", " & Outcome.Failed.Count & " not written", ""))
        Return Outcome
    End Function

    ''' <summary>
    '''   Measures and normalizes the files folder by folder, each folder as one album.
    ''' </summary>
    Private Shared Async Function Normalizing(Result As Outcome,
                                              Paths As IEnumerable(Of String),
                                              WithAlbums As Boolean, SkipDone As Boolean,
                                              Cancel As CancellationToken,
                                              Report As Action(Of Integer, Integer, String),
                                              Target As Double) As Task
        ' Drops empty paths, removes duplicates ignoring case, groups files by directory ignoring
        ' case, and sorts each group by path; each group is then treated as one album.
        Dim Folders = If(Paths, Array.Empty(Of String)()) _
            .Where(Function(P) Not String.IsNullOrEmpty(P)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .GroupBy(Function(P) If(Path.GetDirectoryName(P), ""), StringComparer.OrdinalIgnoreCase) _
            .Select(Function(G) G.OrderBy(Function(P) P, StringComparer.OrdinalIgnoreCase).ToList) _
            .ToList
        Dim Total As Integer = Folders.Sum(Function(A) A.Count)
        Dim Done As Integer = 0
        For Each Album In Folders
            If Cancel.IsCancellationRequested Then Exit For
            ' Finished reads tags on the thread pool. A skipped folder advances Done by all of its
            ' files at once.
            If SkipDone AndAlso Await Task.Run(Function() Finished(Album)) Then
                Result.Skipped += 1
                Done += Album.Count
                Say("Normalizing loudness " & Done & " of " & Total & " (already done)", Done, Total)
                Continue For
            End If
            Dim Heard As New List(Of Reading)
            Dim AlbumFailed As Boolean = False
            For Each Item In Album
                If Report IsNot Nothing Then Report(Done, Total, Path.GetFileName(Item))
                Say("Normalizing loudness " & Done + 1 & " of " & Total & ": " &
                    Path.GetFileName(Item), Done, Total)
                Dim Measured = Await MeasureAsync(Item, Cancel)
                ' Cancelling abandons the folder right after the current measurement, before
                ' anything in it is written.
                If Cancel.IsCancellationRequested Then Exit For
                If Measured Is Nothing Then
                    Result.Failed.Add(Path.GetFileName(Item))
                    ' One failed measurement drops the album values for the whole folder. Its
                    ' other tracks are still adjusted and tagged as single tracks, and their album
                    ' fields are left as they are.
                    AlbumFailed = True
                Else
                    Heard.Add(Measured)
                End If
                Done += 1
            Next
            If Cancel.IsCancellationRequested Then Exit For
            Dim AlbumLufs As Double = Double.NaN
            Dim AlbumPeak As Double = 0.0
            If WithAlbums AndAlso Not AlbumFailed AndAlso Heard.Count > 0 Then
                ' Album loudness gates the pooled blocks of all tracks together, so longer tracks
                ' weigh more; it is not the average of the track values. The album peak is the
                ' highest track peak.
                AlbumLufs = Integrated(Heard.SelectMany(Function(H) H.Blocks))
                AlbumPeak = Heard.Max(Function(H) H.Peak)
            End If
            Dim ThereNow As Integer = 0
            ' In album mode every track is asked for the same gain, capped by the smallest
            ' headroom in the folder, so the tracks keep their relative levels and none is asked
            ' for more than its headroom.
            Dim Headroom As Double = Double.MaxValue
            If WithAlbums AndAlso Not Double.IsNaN(AlbumLufs) Then
                For Each Track In Heard
                    Headroom = Math.Min(Headroom, HeadroomOf(Track))
                Next
            End If
            For Each Track In Heard
                Dim Way As Ways = WayFor(Track.Path)
                Dim Bent As Double = 0.0
                Dim After As Reading = Nothing
                If Way <> Ways.Tags Then
                    Dim Asked As Double
                    If WithAlbums AndAlso Not Double.IsNaN(AlbumLufs) Then
                        ' Example: with an album at -12 LUFS and a target of -18, every track is
                        ' asked for -6 dB. If the album were at -24 with a smallest headroom of 3
                        ' dB, every track would get 3 dB instead of 6.
                        Asked = Math.Min(AimFor(Way, Target) - AlbumLufs, Headroom)
                    Else
                        Asked = AimFor(Way, Target) - Track.Integrated
                    End If
                    If Not Double.IsNaN(Asked) Then
                        ' Limiting is used only for lossless rewrites with the limit setting on,
                        ' when the gain asked exceeds this track's headroom; the full gain then
                        ' goes to Adjust with Limited set. Otherwise the gain is capped at the
                        ' headroom. Example: a peak of 0.5 (6.02 dB headroom) with 8 dB asked
                        ' gives 8 dB limited, or 6.02 dB without the setting.
                        Dim Limited As Boolean = Way = Ways.Lossless AndAlso WantLimit() AndAlso Asked > HeadroomOf(Track) + 0.01
                        Dim Amount As Double = If(Limited, Asked, Math.Min(Asked, HeadroomOf(Track)))
                        Dim Outcome = Await Task.Run(Function() Adjust(Track.Path, Way, Amount, Limited))
                        If Outcome.Failed Then
                            Result.Failed.Add(Path.GetFileName(Track.Path))
                        Else
                            Bent = Outcome.Db
                            ' After a limited rewrite the track is measured again, and the
                            ' measured change in loudness replaces Db. If that measurement fails,
                            ' Db stays and Shifted estimates the new reading.
                            If Limited AndAlso Bent <> 0.0 Then
                                Dim Again = Await MeasureAsync(Track.Path, Cancel)
                                If Again IsNot Nothing AndAlso Not Double.IsNaN(Again.Integrated) Then
                                    Bent = Again.Integrated - Track.Integrated
                                    After = Again
                                End If
                            End If
                        End If
                    End If
                End If
                ' Adjusted counts files whose audio moved, whether or not their tags are written
                ' afterwards.
                If Bent <> 0.0 Then Result.Adjusted += 1
                Dim Current As Reading = If(After, If(Bent = 0.0, Track, Shifted(Track, Bent)))
                ' The album loudness written to this file is moved by this file's own gain, so its
                ' album gain still fits the changed audio. Example: album -12 with a change of -6
                ' gives -18, which is an album gain of 0.00 dB at target -18.
                Dim AlbumNow As Double = If(Double.IsNaN(AlbumLufs), AlbumLufs, AlbumLufs + Bent)
                Dim PeakNow As Double = AlbumPeak * Math.Pow(10, Bent / 20)
                Dim Written As Boolean
                If WantTags() Then
                    ' Passing Not WithAlbums as DropAlbum means a track-only run writes empty
                    ' album fields.
                    Dim Fields = FieldsFor(Current, AlbumNow, PeakNow, Not WithAlbums, Target)
                    Written = Await Task.Run(Function() TagFields.Write(Track.Path, Fields))
                ElseIf Bent <> 0.0 Then
                    ' With tags off but the audio changed, every existing gain field is written
                    ' with an empty value, since values measured before the change no longer match
                    ' the audio.
                    Written = Await Task.Run(
                        Function() TagFields.Write(Track.Path,
                                                   GainFieldsOf(Track.Path).Select(Function(N) Pair(N, "")).ToList))
                Else
                    ' With tags off and no audio change, the track is neither counted nor failed.
                    Continue For
                End If
                ' A track whose audio changed counts even if its tag write failed.
                If Written OrElse Bent <> 0.0 Then
                    Result.Tracks += 1
                    ThereNow += 1
                Else
                    Result.Failed.Add(Path.GetFileName(Track.Path))
                End If
            Next
            If ThereNow > 0 AndAlso Not Double.IsNaN(AlbumLufs) Then Result.Albums += 1
        Next
        ' Set here too, so a cancellation that came during the last folder is reported.
        Result.Canceled = Cancel.IsCancellationRequested
        If Report IsNot Nothing Then Report(Done, Total, "")
    End Function

End Class
