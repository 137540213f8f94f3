Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports FenreVel
Imports System.Threading

''' <summary>
''' Records one audio source to one wave file in the source's own format, or
''' only listens to it when no file is given. It is free of any screen: a
''' window drives it and reads the levels and peaks to draw the waveform.
''' </summary>
Public NotInheritable Class AudioRecorder
    Implements IDisposable

    ''' <summary>Raised when capture or writing fails, passing the reason; it
    ''' may come from the audio thread.</summary>
    Public Event Failed(ByVal Why As String)

    ' When capture stalls the missing samples are written as silence rather
    ' than skipped, so the track stays exactly the length of the recording.
    ' Only a stall longer than half a second is treated as a jam; anything
    ' shorter is ordinary scheduling and is left alone.
    Private Const MakeUpAfterSeconds As Double = 0.5
    ' Audio still in flight at the instant recording stops is padded out with
    ' silence so the file carries every moment heard through it; this much
    ' must be missing before any is added.
    Private Const MakeUpAtEndSeconds As Double = 0.1
    ' How long finishing waits for the writing thread to catch up.
    Private Const CatchUpMilliseconds As Integer = 20000

    Private ReadOnly Input As AudioInput
    Private ReadOnly Target As String

    Private ReadOnly Gate As New Object()
    Private Queue As Collections.Concurrent.BlockingCollection(Of Packet) = Nothing
    Private Worker As Thread = Nothing
    Private Boosted As Boolean = False
    Private Raised As Boolean = False
    ' Names the dead writer once, and not again as a second breakage it caused.
    Private WriteFailed As Boolean = False
    Private Capture As IWaveIn = Nothing
    Private Writer As WaveFileWriter = Nothing
    Private Format As WaveFormat = Nothing
    ' How much time is elapsed
    Private ReadOnly Clock As New Stopwatch()
    Private Written As Long = 0   ' The number of frames saved
    ' Set once the recording has ended; audio arriving after it is ignored.
    Private Finished As Boolean = False
    ' The number of frames saved at the last flush.
    Private LastFlush As Long = 0
    ' The highest level of each channel since it was last read, kept as the
    ' bits of a Single so it can be swapped atomically.
    Private LevelLeft As Integer = 0
    Private LevelRight As Integer = 0

    ''' <summary>
    ''' The peaks of what has been recorded, gathered as it is written so the
    ''' waveform can be drawn at once without reading the file again.
    ''' </summary>
    Public ReadOnly Property Peaks As PeakSet = Nothing

    Public Sub New(ByVal Source As AudioInput, ByVal TargetPath As String)
        Input = Source
        Target = If(TargetPath Is Nothing, "", TargetPath)
    End Sub

    Private ReadOnly Property Monitoring As Boolean
        Get
            ' The constructor turns a Nothing path into "", so both mean monitoring.
            Return Target = ""
        End Get
    End Property

    ' The sample rate and channel count of what is being recorded; zero before
    ' the recording can even begin.
    Public ReadOnly Property Rate As Integer
        Get
            Return If(Format Is Nothing, 0, Format.SampleRate)
        End Get
    End Property
    Public ReadOnly Property Channels As Integer
        Get
            Return If(Format Is Nothing, 0, Format.Channels)
        End Get
    End Property

    ''' <summary>
    ''' How many frames the recording spans so far: the frames written, or the
    ''' time on the clock if that is further along.
    ''' </summary>
    Public ReadOnly Property Frames As Long
        Get
            If Format Is Nothing Then Return 0
            ' During a stall the clock keeps advancing while Written does not, so the span shown
            ' keeps growing. At 48 kHz, 3.0 s on the clock gives 144000 even if fewer frames are
            ' written.
            Return Math.Max(Volatile.Read(Written), CLng(Math.Round(Clock.Elapsed.TotalSeconds * Format.SampleRate)))
        End Get
    End Property

    ' Hands out the highest level of each channel since the last call and
    ' resets it.
    Public Sub Level(ByRef Left As Single, ByRef Right As Single)
        ' The bits of 0.0F are zero, so exchanging with 0 resets the level to silence.
        Left = BitConverter.ToSingle(BitConverter.GetBytes(Interlocked.Exchange(LevelLeft, 0)), 0)
        Right = BitConverter.ToSingle(BitConverter.GetBytes(Interlocked.Exchange(LevelRight, 0)), 0)
    End Sub

    Public Function Start() As String
        Try
            If Input.IsProgram Then
                ' The source program must still be running to record its sound.
                Dim ProcessID As Integer = Input.ProcessId()
                If ProcessID = 0 Then Return "That program is not running any more, so there is nothing of its sound to record."
                Capture = New ProcessLoopbackCapture(ProcessID)
            Else
                ' Selects the device; if it is gone then it bails out. A
                ' loopback is used if it is a speaker device rather than a
                ' microphone.
                Dim device As MMDevice = Input.Device()
                If device Is Nothing Then Return "That input is not there any more."
                If Input.IsLoopback Then
                    Capture = New WasapiLoopbackCapture(device)
                Else
                    Capture = New WasapiCapture(device)
                End If
            End If
            Format = Capture.WaveFormat
            If Format.Encoding <> WaveFormatEncoding.IeeeFloat Then
                ' Shared mode delivers 32-bit float; some devices deliver
                ' 16-bit PCM instead, which is accepted too.
                If Format.Encoding <> WaveFormatEncoding.Pcm OrElse Format.BitsPerSample <> 16 Then
                    Dim what As String = "This input is not in a format that can be recorded (" & Format.ToString() & ")."
                    ' Disposes of the capture object so it is not left open.
                    Capture.Dispose() : Capture = Nothing
                    Return what
                End If
            End If
            If Not Monitoring Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Target))
                Writer = New WaveFileWriter(Target, Format)
            End If
            ' Two channels at most, matching what Peaked reads.
            _Peaks = New PeakSet(Format.SampleRate, Math.Min(2, Format.Channels))
            ' While saving, the sound work is given a raised priority.
            If Not Monitoring Then
                SoundPriority.Raise()
                ' Remembers the raise so Release lowers the priority exactly once.
                Raised = True
            End If
            ' Writing happens on its own thread, so the audio callback only
            ' has to queue what it receives.
            Queue = New Collections.Concurrent.BlockingCollection(Of Packet)()
            ' A background thread does not keep the process alive if Finish is never called.
            Worker = New Thread(AddressOf Me.Work) With {.IsBackground = True, .Name = "Recording writer", .Priority = ThreadPriority.Highest}
            Worker.Start()
            AddHandler Capture.DataAvailable, AddressOf Me.Arrived
            AddHandler Capture.RecordingStopped, AddressOf Me.Stopped
            ' Started before capture, so packet stamps and the end padding count from just before
            ' recording begins.
            Clock.Start()
            Capture.StartRecording()
            Return ""
        Catch ex As Exception
            Dim why As String = ex.Message
            ' Closes the writer, deletes any partial file, releases the capture and lowers the
            ' priority if it was raised.
            Me.Abandon()
            Return "Recording could not begin: " & why
        End Try
    End Function

    ''' <summary>
    ''' Takes each buffer of captured audio and queues it, stamped with its
    ''' time, for the writing thread.
    ''' </summary>
    Private Sub Arrived(ByVal sender As Object, ByVal e As WaveInEventArgs)
        ' Finished is read without the lock here; a stale read only queues a packet that Written_
        ' then drops.
        If e.BytesRecorded > 0 AndAlso Not Finished Then
            ' Only the first callback raises the priority of the thread it runs on.
            If Not Boosted Then Boosted = True : SoundPriority.ThisThread()
            Dim one As New Packet With {.Stamp = Clock.Elapsed.TotalSeconds}
            ReDim one.Bytes(e.BytesRecorded - 1)
            Buffer.BlockCopy(e.Buffer, 0, one.Bytes, 0, e.BytesRecorded)
            ' Once writing has ended the queue refuses further packets.
            Try : Queue.Add(one) : Catch ex As InvalidOperationException : End Try
        End If
    End Sub

    Private Sub Work()
        Try
            For Each one As Packet In Queue.GetConsumingEnumerable()
                Written_(one)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Written_(ByVal One As Packet)
        Dim why As String = ""
        SyncLock Gate
            ' Finish and Abandon set Finished under Gate, so packets still queued after that are
            ' dropped. After one write failure nothing more is written.
            If Finished OrElse WriteFailed Then Exit Sub
            Try
                If Monitoring Then
                    ' Only the levels are read while monitoring.
                    Peaked(One.Bytes, One.Bytes.Length) : Exit Sub
                End If
                If Writer Is Nothing Then Exit Sub
                ' A gap in the stream longer than half a second, judged by
                ' when the packet arrived, is written in as silence so the
                ' file keeps the length of the recording.
                Dim Frames As Long = One.Bytes.Length \ Format.BlockAlign
                ' Expected frames by this packet's arrival, less what is written and this packet
                ' itself. At 48000 Hz a stamp of 2.0 s gives 96000; with 60000 written and 480 in
                ' the packet, 35520 frames of silence go in first.
                Dim Missed As Long = CLng(Math.Round(One.Stamp * Format.SampleRate)) - Me.Written - Frames
                ' The threshold is half the rate, 24000 frames at 48 kHz, so ordinary callback
                ' jitter adds nothing.
                If Missed > Format.SampleRate * MakeUpAfterSeconds Then Silent(Missed)
                ' Audio being written into the track as it is acquired.
                Writer.Write(One.Bytes, 0, One.Bytes.Length)
                Peaked(One.Bytes, One.Bytes.Length)
                Volatile.Write(Written, Me.Written + Frames)
                ' The file is flushed to disk every second of audio so that an
                ' unexpected stop loses at most the last second.
                If Me.Written - LastFlush > Format.SampleRate Then Writer.Flush() : LastFlush = Me.Written
            Catch ex As Exception
                WriteFailed = True : why = ex.Message
            End Try
        End SyncLock
        ' Raised outside the lock so a handler never runs while holding Gate.
        If why <> "" Then RaiseEvent Failed("The recording could not be written: " & why)
    End Sub

    ' Writes the quiet periods as silence to bring the timing of the recording back in sync.
    Private Sub Silent(ByVal FrameCount As Long)
        ' One block of 4096 silent frames, 32768 bytes for stereo float, reused for every chunk.
        Dim Zeros(Format.BlockAlign * 4096 - 1) As Byte
        Dim Left As Long = FrameCount
        Do While Left > 0
            ' The Min with 4096 keeps CInt in range.
            Dim Chunk As Integer = CInt(Math.Min(Left, 4096))
            Writer.Write(Zeros, 0, Chunk * Format.BlockAlign)
            Left -= Chunk
        Loop
        _Peaks.AddSilence(FrameCount)
        Volatile.Write(Written, Me.Written + FrameCount)
    End Sub

    ' Reads the samples of the first two channels from the captured bytes,
    ' finds the peak level of each and, while saving, adds them to the peaks.
    Private Sub Peaked(ByVal Buffer() As Byte, ByVal Count As Integer)
        Dim frameCount As Integer = Count \ Format.BlockAlign
        Dim channelCount As Integer = Math.Min(2, Format.Channels)
        Dim samples(frameCount * channelCount - 1) As Single
        Dim left As Single = 0.0F
        Dim right As Single = 0.0F
        Dim slot As Integer = 0
        For frame As Integer = 0 To frameCount - 1
            For channel As Integer = 0 To channelCount - 1
                ' For stereo float, BlockAlign is 8, so frame 3, channel 1 starts at byte 28.
                ' Channels past the second are skipped.
                Dim at As Integer = frame * Format.BlockAlign + channel * (Format.BitsPerSample \ 8)
                ' 16-bit PCM is divided by 32768, so -32768 maps to -1.0 and 32767 to just under
                ' 1.0.
                Dim sample As Single = If(Format.Encoding = WaveFormatEncoding.IeeeFloat, BitConverter.ToSingle(Buffer, at), BitConverter.ToInt16(Buffer, at) / 32768.0F)
                samples(slot) = sample
                slot += 1
                Dim level As Single = Math.Abs(sample)
                If channel = 0 Then
                    If level > left Then left = level
                ElseIf level > right Then
                    right = level
                End If
            Next
        Next
        ' Mono drives both meters with the same level.
        If channelCount = 1 Then right = left
        ' The exact samples go to the peaks so the waveform found later by
        ' reading the file is identical to this one - but only while saving.
        If Not Monitoring Then _Peaks.Add(samples, samples.Length)
        ' The levels only ever rise here; Level resets them when it reads them.
        Raise(LevelLeft, left) : Raise(LevelRight, right)
    End Sub

    ' Stores the value in the slot if it is higher than what the slot holds.
    Private Shared Sub Raise(ByRef Slot As Integer, ByVal Value As Single)
        Dim old As Integer = Volatile.Read(Slot)
        ' Compares as Single, not as raw bits; levels are absolute values, so never negative.
        If Value > BitConverter.ToSingle(BitConverter.GetBytes(old), 0) Then Volatile.Write(Slot, BitConverter.ToInt32(BitConverter.GetBytes(Value), 0))
    End Sub

    Private Sub Stopped(ByVal sender As Object, ByVal e As StoppedEventArgs)
        ' A failure that stops the capture is passed on.
        If e.Exception IsNot Nothing AndAlso Not Finished Then RaiseEvent Failed(e.Exception.Message)
    End Sub

    ''' <summary>
    ''' Stops capture, lets the writing thread catch up, pads the end and closes
    ''' the file; returns the frames written, the rate and the channels.
    ''' </summary>
    Public Function Finish() As (Frames As Long, Rate As Integer, Channels As Integer)
        ' Start never succeeded, or Finish or Abandon already released the capture; repeat calls
        ' return zeros.
        If Capture Is Nothing Then Return (0, 0, 0)
        ' The clock stops with capture, so the wait for the writer is not counted as recording.
        Clock.Stop()
        Try : Capture.StopRecording() : Catch ex As Exception : End Try
        Try
            ' Lets the consuming loop end once the queue is drained; the join then waits up to
            ' CatchUpMilliseconds for that.
            Queue?.CompleteAdding()
            Worker?.Join(CatchUpMilliseconds)
        Catch ex As Exception : End Try
        SyncLock Gate
            ' Set under Gate before padding, so a writer thread still running after the join
            ' timeout drops its packets instead of writing after the padding.
            Finished = True
            ' Pad out with silence the audio still in flight when recording stopped.
            If Writer IsNot Nothing Then
                ' At 48 kHz, 10.05 s on the clock gives 482400. With 480000 written, 2400 frames
                ' are missing, under the 4800 threshold, so none are added.
                Dim Missing As Long = CLng(Math.Round(Clock.Elapsed.TotalSeconds * Format.SampleRate)) - Written
                If Missing > Format.SampleRate * MakeUpAtEndSeconds Then Silent(Missing)
                Writer.Dispose() : Writer = Nothing
            End If
        End SyncLock
        ' Taken before Release; Format stays set, so Rate and Channels still read afterwards.
        Dim result = (Frames:=Written, Rate:=Format.SampleRate, Channels:=Format.Channels)
        _Peaks.IsComplete = True    ' Flag when complete
        Clock.Stop()
        Release()
        Return result
    End Function

    ' Stops everything, closes the writer and deletes the unfinished file.
    Public Sub Abandon()
        Try
            SyncLock Gate : Finished = True : End SyncLock
            Try
                Queue?.CompleteAdding()
                Worker?.Join(2000)
            Catch ex As Exception : End Try
            SyncLock Gate
                If Writer IsNot Nothing Then Writer.Dispose() : Writer = Nothing
            End SyncLock
            Release()
            ' In monitoring there is no file, so there is nothing to delete.
            If Target <> "" AndAlso IO.File.Exists(Target) Then IO.File.Delete(Target)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Release()
        Try
            If Capture IsNot Nothing Then
                RemoveHandler Capture.DataAvailable, AddressOf Me.Arrived
                RemoveHandler Capture.RecordingStopped, AddressOf Me.Stopped
                Capture.Dispose()
            End If
        Catch ex As Exception
        End Try
        Capture = Nothing
        If Raised Then Raised = False : SoundPriority.Lower()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After Finish this does nothing; before it, the recording is abandoned and its file
        ' deleted.
        If Not Finished Then Me.Abandon()
    End Sub

    ''' <summary>
    ''' One buffer of captured audio with the moment it arrived, so the writing
    ''' thread can tell how far behind the clock the file is.
    ''' </summary>
    Private NotInheritable Class Packet
        Friend Bytes() As Byte
        Friend Stamp As Double
    End Class

End Class
