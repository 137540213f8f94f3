Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports NAudio.Vorbis
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

''' <summary>
''' This session's lookup of each track's peaks. A decoder starts on a track the
''' first time its peaks are asked for; a track that fell off the lookup is
''' decoded again when it's asked for again.
''' </summary>
Public NotInheritable Class AudioPeaks
    ''' <summary>How many tracks are kept before the lookup is cleared.</summary>
    Private Const MostKept As Integer = 24

    ''' <summary>
    ''' One lock guards both lookups, so a key's set and its cancellation source are always added
    ''' together.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object
    ''' <summary>
    ''' Keys hold the file name but not its folder, so two files in different folders with the same
    ''' name, size and write time share one entry.
    ''' </summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, PeakSet)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Making As New Dictionary(Of String, CancellationTokenSource)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' What a file is told apart from another by: its name, its size and the
    ''' time it was last written. Falls back to the path if the file can't be read.
    ''' </summary>
    Public Shared Function KeyOf(FullPath As String) As String
        ' For example, a 3 MB file gives "a.ogg|3145728|" followed by its write time in ticks. A
        ' missing file throws on Length and falls back to its full path.
        Try
            Dim file As New FileInfo(FullPath)
            Return file.Name + "|" + file.Length.ToString(CultureInfo.InvariantCulture) +
                   "|" + file.LastWriteTimeUtc.Ticks.ToString(CultureInfo.InvariantCulture)
        Catch e As Exception
            Return FullPath
        End Try
    End Function

    ''' <summary>
    ''' A track's peaks: the set already known, or a fresh set with its decoder
    ''' started on its own thread.
    ''' </summary>
    Public Shared Function [Of](FullPath As String, Rate As Integer, Channels As Integer) As PeakSet
        ' The key is read from disk before the lock is taken, so file access never holds up other
        ' callers.
        Dim key = KeyOf(FullPath)
        SyncLock Gate
            Dim Peaks As PeakSet = Nothing
            If Known.TryGetValue(key, Peaks) Then Return Peaks

            ' When full, every set is dropped at once, not just the oldest. Sets already handed
            ' out stay with their holders, and their decoders keep filling them.
            If Known.Count >= MostKept Then ClearAll()
            Dim set_ = New PeakSet(Rate, Channels)
            ' The set is stored before its decoder starts, so another call for this key while it
            ' decodes returns the same set rather than starting a second decoder.
            Known(key) = set_
            Dim cancellation = New CancellationTokenSource
            Making(key) = cancellation
            ' A background thread does not keep the process alive at exit.
            Dim decoder = New Thread(Sub() Fill(FullPath, set_, cancellation.Token)) With {
                .IsBackground = True,
                .Priority = ThreadPriority.Normal,
                .Name = "Peaks of " + Path.GetFileName(FullPath)}
            decoder.Start()
            Return set_
        End SyncLock
    End Function

    ''' <summary>Stores a set already there under this file's key, so the next
    ''' call to <see cref="[Of]"/> returns it rather than decoding again.</summary>
    Public Shared Sub Keep(FullPath As String, Peaks As PeakSet)
        SyncLock Gate
            ' Clears the same way as [Of], so the lookup never holds more than MostKept sets.
            If Known.Count >= MostKept Then ClearAll()
            Known(KeyOf(FullPath)) = Peaks
        End SyncLock
    End Sub

    ''' <summary>Empties both lookups; the caller holds <see cref="Gate"/>.</summary>
    Private Shared Sub ClearAll()
        Known.Clear()
        For Each source In Making.Values
            source.Dispose()
        Next
        Making.Clear()
    End Sub

    ''' <summary>Drops a track's peaks from the lookup.</summary>
    Public Shared Sub Forget(FullPath As String)
        SyncLock Gate
            ' A decoder already running keeps filling the set it was given.
            Known.Remove(KeyOf(FullPath))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the file right through, a quarter second at a time, and folds each
    ''' chunk into the set. Stops when cancelled; marks the set complete in any case.
    ''' </summary>
    Private Shared Sub Fill(FullPath As String, Into_ As PeakSet, Cancel As CancellationToken)
        Try
            ' A failure in Open is caught below like any read error, so the set is still marked
            ' complete.
            Using decoder = AudioReaders.Open(FullPath)
                ' Bring the decoded audio to the set's channel count.
                Dim reader = AudioReaders.Shaped(decoder.ToSampleProvider(), Into_.Channels)
                ' A quarter second of audio per chunk.
                Dim block(CInt(reader.WaveFormat.SampleRate \ 4) * reader.WaveFormat.Channels - 1) As Single
                While Not Cancel.IsCancellationRequested
                    Dim n = reader.Read(block, 0, block.Length)
                    If n <= 0 Then Exit While
                    ' Only the first n samples are passed on, because the last chunk is usually
                    ' partial.
                    Into_.Add(block, n)
                End While
            End Using
        Catch e As Exception
            ' A file that can't be read keeps whatever was folded so far.
        Finally
            ' This is in Finally, so the set reads complete whether the file ended, was cancelled
            ' or threw.
            Into_.IsComplete = True
        End Try
    End Sub
End Class

''' <summary>
''' Opens a file's audio for the peaks to be read from: OGG with the Vorbis
''' reader, WAV with the WAV reader, and anything else (or a file those fail on)
''' with the Media Foundation reader.
''' </summary>
Public NotInheritable Class AudioReaders
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Opens the file for reading, trying the reader its extension suggests first
    ''' and the Media Foundation reader after.
    ''' </summary>
    Public Shared Function Open(FullPath As String) As WaveStream
        ' The extension is lowered, so ".OGG" and ".Wav" match too.
        Select Case Path.GetExtension(FullPath).ToLowerInvariant()
            Case ".ogg", ".oga"
                Dim ogg = Stream(FullPath)
                Try
                    Return New VorbisWaveReader(ogg, True)
                Catch e As Exception
                    ' On failure the stream is closed here, and the file falls through to the
                    ' Media Foundation reader below.
                    ogg.Dispose()
                End Try
            Case ".wav"
                ' A '.wav' the WAV reader can't take goes to the Media Foundation reader.
                Dim file = Stream(FullPath)
                Try
                    Return New HeldWave(file)
                Catch e As Exception
                    file.Dispose()
                End Try
        End Select
        ' The stream-based reader is tried first. Only if it throws is the reader opened by path.
        ' An error from that last one reaches the caller.
        Dim mf = Stream(FullPath)
        Try
            ' Wrapped in Exact so seeks land on the frame asked for.
            Return New Exact(New HeldReader(mf))
        Catch e As Exception
            mf.Dispose()
        End Try
        ' Away from Windows there is no Media Foundation: ffmpeg decodes in its place.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return New MediaFoundationStandIn(VideoConvert.Tool, FullPath)
        Return New Exact(New MediaFoundationReader(FullPath))
    End Function

    ''' <summary>
    ''' The audio brought to <paramref name="Channels"/> channels: untouched if it
    ''' already has them, mono to stereo or stereo to mono where that fits, and
    ''' otherwise the first channels connected one to one.
    ''' </summary>
    Public Shared Function Shaped(Source As ISampleProvider, Channels As Integer) As ISampleProvider
        Dim OriginChannels = Source.WaveFormat.Channels
        If OriginChannels = Channels Then Return Source
        If Channels = 2 AndAlso OriginChannels = 1 Then Return New MonoToStereoSampleProvider(Source)
        If Channels = 1 AndAlso OriginChannels = 2 Then Return New StereoToMonoSampleProvider(Source)
        ' For example, 6 channels to 4 connects channels 0–3 one to one, and the rest of the
        ' source is left out.
        Dim manual = New MultiplexingSampleProvider({Source}, Channels)
        For c = 0 To Math.Min(Channels, OriginChannels) - 1
            manual.ConnectInputToOutput(c, c)
        Next
        Return manual
    End Function

    ''' <summary>
    ''' The file opened for reading, shared with other readers and writers, with
    ''' a one-megabyte buffer.
    ''' </summary>
    Private Shared Function Stream(FullPath As String) As FileStream
        ' Sharing read, write and delete lets the file open while another program holds it, and be
        ' renamed or deleted while peaks decode.
        Return New FileStream(FullPath, FileMode.Open,
                              FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 1024 * 1024)
    End Function

    ''' <summary>A WAV reader that closes the file stream it was given when it is disposed.</summary>
    Private NotInheritable Class HeldWave
        Inherits WaveFileReader

        Private ReadOnly Held As FileStream

        Public Sub New(Source As FileStream)
            ' If the base constructor throws, Held is never set, and Open's catch closes the
            ' stream instead.
            MyBase.New(Source)
            Me.Held = Source
        End Sub

        ''' <summary>An extensible WAV (ffmpeg writes one for float or 24-bit samples) is told as
        ''' the plain format its samples are in, which the sample readers take.</summary>
        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Dim Told = MyBase.WaveFormat
                If Told.Encoding <> WaveFormatEncoding.Extensible Then Return Told
                ' The sub-format's first two bytes, after six of the extension, name it: 3 for float.
                Dim Extra = TryCast(Told, WaveFormatExtraData)?.ExtraData
                If Extra IsNot Nothing AndAlso Extra.Length >= 8 AndAlso BitConverter.ToUInt16(Extra, 6) = 3 Then Return WaveFormat.CreateIeeeFloatWaveFormat(Told.SampleRate, Told.Channels)
                Return New WaveFormat(Told.SampleRate, Told.BitsPerSample, Told.Channels)
            End Get
        End Property

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The reader is disposed before its stream. Errors closing the stream are swallowed so
            ' Dispose never throws.
            MyBase.Dispose(disposing)
            If disposing Then
                Try
                    Held.Dispose()
                Catch e As Exception
                End Try
            End If
        End Sub
    End Class

    ''' <summary>A reader whose seek lands exactly on the frame asked for: the
    ''' seek is held until the next read, which then reads forward to that point,
    ''' from the start of the file if the point lies behind.</summary>
    Private NotInheritable Class Exact
        Inherits WaveStream

        Private ReadOnly Inner As WaveStream

        ' How far the inner reader has been read.
        Private Decoded As Long = 0
        ' Where a pending seek goes; -1 when there is none.
        Private Wanted As Long = -1
        ' Bytes read and thrown away while reading forward to a seek.
        Private Scratch As Byte() = Array.Empty(Of Byte)

        Public Sub New(Decoder As WaveStream)
            Me.Inner = Decoder
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return Inner.WaveFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return Inner.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                ' A pending seek is reported as the position, so Position reads back what was just
                ' set.
                If Wanted < 0 Then Return Decoded
                Return Wanted
            End Get
            Set(value As Long)
                ' Rounded down to a whole audio frame and held until the next read.
                Dim block = Math.Max(1, WaveFormat.BlockAlign)
                ' Math.Max(1, …) avoids Mod by zero. For example, with BlockAlign 4, 1002 becomes
                ' 1000. A negative value becomes 0.
                Wanted = Math.Max(0, value - value Mod block)
            End Set
        End Property

        Public Overrides Function Read(Buffer As Byte(), Offset As Integer, Count As Integer) As Integer
            If Wanted >= 0 Then
                Dim At = Wanted
                ' Cleared before reading forward, so the seek runs once even if that read stops
                ' short.
                Wanted = -1
                ' A point behind is reached by starting over from the beginning.
                If At < Decoded Then
                    ' A seek backwards costs a decode from the start up to the target.
                    Inner.Position = 0
                    Decoded = 0
                End If
                If At > Decoded Then
                    ' A 256 KB scratch buffer is made on the first forward seek and reused after.
                    If Scratch.Length = 0 Then Scratch = New Byte(256 * 1024 - 1) {}
                    Do While Decoded < At
                        ' The Min with Scratch.Length keeps the count within Integer range.
                        Dim drop = Inner.Read(Scratch, 0, CInt(Math.Min(Scratch.Length, At - Decoded)))
                        ' If the stream ends before the target, reading stops there and the next
                        ' read returns from the end.
                        If drop <= 0 Then Exit Do
                        Decoded += drop
                    Loop
                End If
            End If
            Dim n = Inner.Read(Buffer, Offset, Count)
            ' Decoded counts only the bytes actually returned, so Position stays in step with the
            ' inner reader.
            Decoded += n
            Return n
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Exact owns the inner reader and closes it with itself.
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' The Media Foundation reader over a file stream, closing that stream when
    ''' it is disposed.
    ''' </summary>
    Private NotInheritable Class HeldReader
        Inherits StreamMediaFoundationReader

        Private ReadOnly Held As FileStream

        Public Sub New(Source As FileStream)
            MyBase.New(Source, Nothing)
            Me.Held = Source
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            If disposing Then
                Try
                    Held.Dispose()
                Catch e As Exception
                End Try
            End If
        End Sub
    End Class
End Class
