Imports System.IO
Imports NAudio.Vorbis
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Math

Public NotInheritable Class MixClip
    Public Property Start As Double
    Public Property Finish As Double
    '
    Public Property Path As String = ""
    '
    Public Property Offset As Double
    Public Property Gain As Double = 1
End Class
'
'
Public NotInheritable Class MixLayer
    '
    Public ReadOnly Clips As New List(Of MixClip)
    Public Property Volume As Double = 1
    Public Property Pan As Double
    Public Property Heard As Boolean = True
    '
End Class
'Class LayerMixer: Mixes audio into a stereo output buffer from a list of MixLayer objects.
'MixLayer keeps a list of MixClip objects for each layer.
'Each MixClip in each MixLayer carries the path to a single playable audio file.
'LayerMixer opens each file on demand, including multiple files per layer if necessary.
'The procedure is:
'1. Create a LayerMixer object.  All of the required information is carried in the MixLayer objects.
'This part should be very fast.
'2. Prepare the LayerMixer, so that the clips that sound from the start position are opened
'and positioned ahead of playback.
Public NotInheritable Class LayerMixer
    Implements ISampleProvider, IDisposable
    '
    Private ReadOnly Layers As List(Of MixLayer)
    ''' <summary>
    ''' Feeds are created on first use and kept until Dispose, keyed by the MixClip instance.
    ''' </summary>
    Private ReadOnly Feeds As New Dictionary(Of MixClip, ClipFeed)
    ''' <summary>
    ''' ClipFeed uses 48000 directly, so a change here must be made there too.
    ''' </summary>
    Private ReadOnly Rate As Integer = 48000
    'EndFrame is the largest absolute location in frames where something sounds.  It
    'can be thought of as its length from zero.
    Private ReadOnly EndFrame As Long
    '
    Private Scratch(8191) As Single
    '
    Private _Position As Long
    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
    Private _RecentPeak As Single
    Private _SlowReads As Integer
    Private _LongestRead As Double
    Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
    '
    Public Sub New(NewLayers As IEnumerable(Of MixLayer), StartAt As Double)
        Me.Layers = New List(Of MixLayer)(NewLayers)
        Me._WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(Rate, 2)
        ' A negative StartAt starts at zero. For example, 2.5 seconds gives frame 120000.
        Me._Position = CLng(Math.Max(0.0, StartAt) * Rate)
        '
        For Each Layer In Me.Layers
            For Each Clip In Layer.Clips
                ' With no clips, EndFrame stays 0 and the first Read returns 0.
                EndFrame = Math.Max(EndFrame, CLng(Clip.Finish * Rate))
            Next
        Next
    End Sub
    '
    'The current position in seconds.
    Public ReadOnly Property PositionSeconds As Double
        Get
            Return Me._Position / Rate
        End Get
    End Property
    '
    'The peak sample magnitude actually mixed in the most recent Read,
    'for driving a level meter.
    Public ReadOnly Property RecentPeak As Double
        Get
            Return Me._RecentPeak
        End Get
    End Property
    '
    'The music's length in seconds, from zero to the latest clip finish.
    Public ReadOnly Property LengthSeconds As Double
        Get
            Return Me.EndFrame / Rate
        End Get
    End Property
    '
    'The number of reads that took longer than 50 milliseconds -- these are
    'warnings that help tell where playback stutters and why.
    Public ReadOnly Property SlowReads As Integer
        Get
            Return _SlowReads
        End Get
    End Property
    '
    'The longest any read took, in milliseconds, updated to highest.
    Public ReadOnly Property LongestRead As Double
        Get
            Return _LongestRead
        End Get
    End Property
    '
    Public Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
        Dim at0 As Double = Clock.Elapsed.TotalMilliseconds
        Dim written As Integer = Me.Mix(Buffer, Offset, Count)
        Dim elapsed As Double = Clock.Elapsed.TotalMilliseconds - at0
        If elapsed > _LongestRead Then
            _LongestRead = elapsed
        End If
        If elapsed > 50 Then
            Me._SlowReads += 1
        End If
        Return written
    End Function
    '
    Private Function Mix(Buffer() As Single, Offset As Integer, Count As Integer) As Integer
        ' The whole requested range is zeroed, even when 0 is returned because the end has
        ' been reached.
        For i As Integer = Offset To Offset + Count - 1
            Buffer(i) = 0
        Next
        '
        If Me._Position >= Me.EndFrame Then
            Return 0
        End If
        '
        'Read only as many whole frames as the requester asked for.
        'ToTake is the number of frames (one sample per channel = stereo/2)
        'to take.
        '
        'The request asks for a number of samples in
        'the buffer:
        '
        Dim ToTake As Integer = CInt(Math.Min(CLng(Count \ 2), Me.EndFrame - Me._Position))
        ' Scratch only grows, so it can be reused by later, smaller reads.
        If Me.Scratch.Length < ToTake * 2 Then
            ReDim Me.Scratch(ToTake * 2 - 1)
        End If
        '
        For Each Layer In Me.Layers
            If Not Layer.Heard Then
                Continue For
            End If
            ' Pan above zero lowers only the left side, and pan below zero lowers only the
            ' right. At Pan 1 the left is silent, and at 0.5 it is cos(pi/4), about 0.707.
            Dim LeftMul As Double = If(Layer.Pan > 0, Cos(Layer.Pan * Math.PI / 2), 1.0)
            Dim RightMul As Double = If(Layer.Pan < 0, Cos(-Layer.Pan * Math.PI / 2), 1.0)
            For Each Clip In Layer.Clips
                ' A clip covers frames iStart up to but not including iFinish. At 48000 Hz,
                ' Start 1.5 gives frame 72000.
                Dim iStart As Long = CLng(Clip.Start * Rate)
                Dim iFinish As Long = CLng(Clip.Finish * Rate)
                Dim FirstHere As Long = Max(Me._Position, iStart)
                Dim LastHere As Long = Min(Me._Position + ToTake, iFinish)
                If LastHere <= FirstHere Then Continue For
                Dim N As Integer = CInt(LastHere - FirstHere)
                ' Only the N frames this clip fills are cleared, not the whole scratch buffer.
                Array.Clear(Me.Scratch, 0, N * 2)
                ' FirstHere - iStart is the frame within the clip. Reads that follow on from
                ' the previous one match the feed's Expected, so the file is not reopened. A
                ' jump in position forces a reopen and a seek.
                Dim Got As Integer = Me.FeedOf(Clip).Read(FirstHere - iStart, N, Me.Scratch)
                Dim Fader As Double = Layer.Volume * Clip.Gain
                ' A clip that starts partway through this window is placed at its own frame.
                ' With Position 1000, iStart 1200 and Offset 0, it lands at sample 400.
                Dim DestAt As Integer = Offset + CInt(FirstHere - Me._Position) * 2
                For Frame As Integer = 0 To Got - 1
                    Buffer(DestAt + Frame * 2) += CSng(Me.Scratch(Frame * 2) * Fader * LeftMul)
                    Buffer(DestAt + Frame * 2 + 1) += CSng(Me.Scratch(Frame * 2 + 1) * Fader * RightMul)
                Next
            Next
        Next
        Dim Peak As Single = 0
        ' Clips are summed first and then limited to -1..1, so the peak is taken after
        ' limiting and never exceeds 1.
        For i As Integer = Offset To Offset + ToTake * 2 - 1
            If Buffer(i) > 1 Then
                Buffer(i) = 1
            End If
            If Buffer(i) < -1 Then
                Buffer(i) = -1
            End If
            Dim Magnitude As Single = Math.Abs(Buffer(i))
            If Magnitude > Peak Then
                Peak = Magnitude
            End If
        Next
        Me._RecentPeak = Peak
        ' The position advances by ToTake even when feeds return fewer frames, so the timeline
        ' never drifts. A shortfall is left as silence.
        Me._Position += ToTake
        Return ToTake * 2
    End Function
    '
    Public Sub Prepare()
        For Each Layer In Me.Layers
            If Not Layer.Heard Then
                Continue For
            End If
            For Each Clip In Layer.Clips
                Dim StartAt As Long = CLng(Clip.Start * Rate)
                ' Clips that have already finished at the start position are not opened.
                If CLng(Clip.Finish * Rate) <= Me._Position Then
                    Continue For
                End If
                Try
                    ' Clips that have not started yet are opened at frame 0, which is exactly
                    ' where their first Read will ask for. Errors are swallowed so one bad
                    ' file does not stop the others. The feed is left closed, and Read tries
                    ' again.
                    Me.FeedOf(Clip).Prepare(Max(0L, Me._Position - StartAt))
                Catch
                End Try
            Next
        Next
    End Sub
    '
    Private Function FeedOf(Clip As MixClip) As ClipFeed
        Dim result As ClipFeed = Nothing
        If Not Me.Feeds.TryGetValue(Clip, result) Then
            result = New ClipFeed(Clip)
            Me.Feeds(Clip) = result
        End If
        Return result
    End Function
    '
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each v In Me.Feeds.Values
            v.Dispose()
        Next
        Me.Feeds.Clear()
    End Sub
    '
    Private NotInheritable Class ClipFeed
        Implements IDisposable
        Private ReadOnly Clip As MixClip
        Private Reader As WaveStream
        Private Source As ISampleProvider
        Private Expected As Long = -1
        '
        Public Sub New(NewClip As MixClip)
            Me.Clip = NewClip
        End Sub
        '
        'Returns the number of Frames we can read.  This always is all of them except
        'at the end of a sound, and may be zero at the end even after initial success.
        Public Function Read(K As Long, Frames As Integer, Dest() As Single) As Integer
            Try
                ' A request that does not continue the last one reopens the file at K.
                If Me.Source Is Nothing OrElse K <> Me.Expected Then
                    Me.Open(K)
                End If
                Dim Done As Integer = 0
                ' The source may return fewer samples than asked, so the loop runs until it is
                ' full or the source has nothing left.
                While Done < Frames
                    Dim Got As Integer = Me.Source.Read(Dest, Done * 2, (Frames - Done) * 2) \ 2
                    If Got <= 0 Then
                        Exit While
                    End If
                    Done += Got
                End While
                Me.Expected = K + Done
                Return Done
            Catch ex As Exception
                'There is no log, here: the view of a problem is from above.
                Me.Close()
                Return 0
            End Try
        End Function
        '
        Public Sub Prepare(K As Long)
            If Me.Source Is Nothing OrElse K <> Me.Expected Then
                Me.Open(K)
            End If
        End Sub
        '
        Private Sub Open(K As Long)
            Me.Close()
            Me.Reader = AudioReaders.Open(Me.Clip.Path)
            ' At is the frame in the file: Offset seconds plus K. Offset 0.5 with K 24000
            ' gives 48000, or one second in.
            Dim At As Long = CLng(Me.Clip.Offset * 48000.0) + K
            ' Only these two reader types are sought directly. Any other reader is decoded and
            ' discarded up to At below.
            Dim Seekable As Boolean = TypeOf Me.Reader Is WaveFileReader OrElse TypeOf Me.Reader Is VorbisWaveReader
            If Seekable AndAlso At > 0 Then
                Me.Reader.CurrentTime = TimeSpan.FromSeconds(At / 48000.0)
            End If
            '
            Dim Provider As ISampleProvider = AudioReaders.Shaped(Me.Reader.ToSampleProvider(), 2)
            ' Resampling to 48000 keeps frame counts in step with the mixer's timeline.
            If Provider.WaveFormat.SampleRate <> 48000 Then
                Provider = New WdlResamplingSampleProvider(Provider, 48000)
            End If
            Me.Source = Provider
            If Not Seekable AndAlso At > 0 Then
                ' 96000 samples is one second of stereo, which is the most discarded in each
                ' pass.
                Dim Scratch(95999) As Single
                Dim Skip As Long = At
                While Skip > 0
                    Dim Got As Integer = Me.Source.Read(Scratch, 0, CInt(Min(Skip, 48000L)) * 2) \ 2
                    If Got <= 0 Then
                        Exit While
                    End If
                    Skip -= Got
                End While
            End If
            ' Expected is relative to the clip (K), not the file (At), to match the K that Mix
            ' passes.
            Me.Expected = K
        End Sub
        '
        Private Sub Close()
            Me.Source = Nothing
            Me.Expected = -1
            If Me.Reader IsNot Nothing Then
                ' A failure in Dispose is ignored, so Close always finishes clearing the
                ' state.
                Try
                    Me.Reader.Dispose()
                Catch
                End Try
                Me.Reader = Nothing
            End If
        End Sub
        '
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Close()
        End Sub
    End Class
End Class
'
'LayerRule gives every editor the same answer to "is this layer heard or idle"
'in the presence of solos.  An excluded layer must render silent while the
'solo (Included) layers play.  With no solos, every layer that is not
'excluded takes part.
Public NotInheritable Class LayerRule
    Private Sub New()
    End Sub
    '
    'True if this is not excluded and, if any layer is Included,
    'also included.
    Public Shared Function TakesPart(Excluded As Boolean, Included As Boolean, AnyIncluded As Boolean) As Boolean
        ' Excluded always wins over Included. With any layer Included, a layer that is not
        ' Included is idle. With none Included, every layer that is not Excluded takes part.
        If Excluded Then
            Return False
        End If
        If AnyIncluded Then
            Return Included
        End If
        Return True
    End Function
    '
    'True if this one is included and not excluded.
    'This tells what is Included for action or rendering.
    Public Shared Function IncludedWith(Excluded As Boolean, Included As Boolean) As Boolean
        Return Included AndAlso Not Excluded
    End Function
    '
    'True if any is included
    Public Shared Function AnyOf(Of T)(Layers As IEnumerable(Of T), IncludedOf As Func(Of T, Boolean)) As Boolean
        If Layers Is Nothing Then
            Return False
        End If
        Return Layers.Any(IncludedOf)
    End Function
    '
    'Sets the Idle status of each layer from its Excluded and Included flags.
    Public Shared Sub Show(Layers As IEnumerable(Of LayerBasic))
        If Layers Is Nothing Then
            Return
        End If
        ' The layers are listed once so that AnyOf and the loop see the same items.
        Dim List = Layers.ToList()
        Dim AnyIncluded = LayerRule.AnyOf(List, Function(One) One.Included)
        For Each One In List
            One.Idle = Not LayerRule.TakesPart(One.Excluded, One.Included, AnyIncluded)
        Next
    End Sub
End Class
'
'A Layout is an ordered list of speaker positions, one per channel.
'Layout equipment in Norbenia is based on Speaker positions: Speakers mapped to Front Left,
'Front Right, Back Left, Back Right; with possibilities of Center, Side, and Low Frequency.
'Channels are numbered from zero upward.
'If you want to find out anything about a Layout, ask to find Speakers in the Layout.
'Everything Layout is read-only; Layout does not and should not change.  If you wish to reorder your
'channels, this can be done by a mapping array but it does not fall under the purview of the Layout
'class.
Public NotInheritable Class Layout
    Private ReadOnly Places As Speaker()
    '
    'Any use of a Layout class must know something about its types of Speakers and in which
    'order they answer.
    '
    Public Shared ReadOnly Mono As New Layout(New Speaker() {Speaker.FrontCenter})
    Public Shared ReadOnly Stereo As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight})
    Public Shared ReadOnly Quad As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.BackLeft, Speaker.BackRight})
    'Surround layouts in the Windows channel order:
    Public Shared ReadOnly Surround51 As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter, Speaker.LowFrequency, Speaker.BackLeft, Speaker.BackRight})
    Public Shared ReadOnly Surround71 As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter, Speaker.LowFrequency, Speaker.BackLeft, Speaker.BackRight, Speaker.SideLeft, Speaker.SideRight})
    '
    'Private constructor, only for the uses of the class itself:
    Private Sub New(NewPlaces As Speaker())
        Me.Places = NewPlaces
    End Sub
    '
    Default Public ReadOnly Property PositionOf(Channel As Integer) As Speaker
        Get
            Return Me.Places(Channel)
        End Get
    End Property
    '
    'The number of channels/speakers.
    Public ReadOnly Property Count As Integer
        Get
            Return Me.Places.Length
        End Get
    End Property
    '
    'A bit mask labeling the speakers we know, as
    'one bit set at each speaker position. It is not guaranteed
    'everywhere to be accurate for the layout in question
    Public ReadOnly Property Mask As Integer
        Get
            Dim Bits As Integer = 0
            For Each p In Me.Places
                ' Each Speaker's value is taken as a bit index.
                Bits = Bits Or (1 << CInt(p))
            Next
            Return Bits
        End Get
    End Property
    '
    'Which channel contains the speaker with this position, if any.
    'Returns the index of the channel or -1 if the layout does not
    'contain it.
    Public Function ChannelOf(Place As Speaker) As Integer
        Return Array.IndexOf(Me.Places, Place)
    End Function
    '
    'Whether the layout contains a given speaker.
    Public Function Has(Place As Speaker) As Boolean
        Return Me.ChannelOf(Place) >= 0
    End Function
    '
    'Whether two layouts are the same, that is to say that one can be
    'interchanged with the other without a speaker assignment table or array.
    Public Function SameAs(Other As Layout) As Boolean
        If Other Is Nothing OrElse Other.Count <> Me.Count Then
            Return False
        End If
        For i As Integer = 0 To Me.Count - 1
            ' Order matters, so the same speakers in a different order are not the same
            ' layout.
            If Me.Places(i) <> Other.Places(i) Then
                Return False
            End If
        Next
        Return True
    End Function
    '
    Public Overrides Function ToString() As String
        Return String.Join(" ", Me.Places.Select(Function(P) P.ToString()))
    End Function
    '
    '
    'Vorbis (Ogg) layout is entirely fixed by the number of channels.
    Public Shared Function Vorbis(Channels As Integer) As Layout
        'Vorbis channel order for the common channel counts.
        Select Case Channels
            ' The Vorbis order puts the center second, unlike the Windows order.
            Case 1 : Return Mono
            Case 2 : Return Stereo
            Case 3 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight})
            Case 4 : Return Quad
            Case 5 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight, Speaker.BackLeft, Speaker.BackRight})
            Case 6 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight, Speaker.BackLeft, Speaker.BackRight, Speaker.LowFrequency})
            Case 7 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight, Speaker.SideLeft, Speaker.SideRight, Speaker.BackCenter, Speaker.LowFrequency})
            Case 8 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight, Speaker.SideLeft, Speaker.SideRight, Speaker.BackLeft, Speaker.BackRight, Speaker.LowFrequency})
            Case Else : Return Alternating(Channels)
        End Select
    End Function
    '
    Public Shared Function Windows(Channels As Integer, Optional MaskBits As Integer = 0) As Layout
        If MaskBits <> 0 Then
            Dim Found As New List(Of Speaker)()
            For Bit As Integer = 0 To 17
                If (MaskBits And (1 << Bit)) <> 0 Then
                    Found.Add(CType(Bit, Speaker))
                End If
            Next
            ' The mask is used only when its set bits number exactly Channels. Bit n becomes
            ' the Speaker with value n, in ascending order of bits. Otherwise the fixed order
            ' below is used.
            If Found.Count = Channels Then
                Return New Layout(Found.ToArray())
            End If
        End If
        'When the mask isn't present or doesn't fit, use the canonical Windows order
        'per channel count, as WAVE_FORMAT_EXTENSIBLE assigns it.
        Select Case Channels
            Case 1 : Return Mono
            Case 2 : Return Stereo
            Case 3 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter})
            Case 4 : Return Quad
            Case 5 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter, Speaker.BackLeft, Speaker.BackRight})
            Case 6 : Return Surround51
            Case 7 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter, Speaker.LowFrequency, Speaker.BackCenter, Speaker.SideLeft, Speaker.SideRight})
            Case 8 : Return Surround71
            Case Else : Return Alternating(Channels)
        End Select
    End Function
    '
    Public Shared Function Of_(Format As NAudio.Wave.WaveFormat) As Layout
        Return Windows(Format.Channels, MaskOf(Format))
    End Function
    '
    'The signed integer speaker bit mask of a
    'WaveFormatExtensible format, or zero if we have no mask.
    Public Shared Function MaskOf(Format As NAudio.Wave.WaveFormat) As Integer
        Dim XFormat = TryCast(Format, WaveFormatExtensible)
        If XFormat Is Nothing Then
            Return 0
        End If
        Try
            Dim field = GetType(WaveFormatExtensible).GetField("dwChannelMask", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If field Is Nothing Then
                Return 0
            End If
            ' Any failure, or a missing field, gives 0, which Windows treats as no mask.
            Return CInt(field.GetValue(XFormat))
        Catch
            Return 0
        End Try
    End Function
    '
    Private Shared Function Alternating(Channels As Integer) As Layout
        Dim List(Channels - 1) As Speaker
        For I As Integer = 0 To Channels - 1
            ' Counts without a fixed order alternate left and right. For example, 10 channels
            ' give L R L R L R L R L R.
            List(I) = If(I Mod 2 = 0, Speaker.FrontLeft, Speaker.FrontRight)
        Next
        Return New Layout(List)
    End Function
    '
End Class
