Imports Wave = NAudio.Wave

''' <summary>A project as one interleaved float stream - its heard layers under their clips, from a frame.</summary>
Public NotInheritable Class LayerReader
    Implements Wave.ISampleProvider, IDisposable


    ''' <summary>
    ''' Mixes every heard layer with clips into one float stream at the project's rate and channel
    ''' count.
    ''' </summary>
    Private ReadOnly Project As AudioProject
    Private ReadOnly Format As Wave.WaveFormat
    Private ReadOnly Runs As New List(Of Run)
    Private ReadOnly Where As Func(Of AudioSource, String)
    Private Place As Long = 0
    ''' <summary>
    ''' Grows to the largest Take seen and is reused. It never shrinks.
    ''' </summary>
    Private Scratch() As Single = {}
    ''' <summary>The wave behind each source and run - kept open through the block.</summary>
    Private ReadOnly Streams As New Dictionary(Of String, Wave.WaveStream)(StringComparer.OrdinalIgnoreCase)


    ''' <summary>One layer's reading: its clips in turn, the voice under the current one.</summary>
    Private NotInheritable Class Run

        ''' <summary>The reader a run plays for.</summary>
        Private ReadOnly Owner As LayerReader

        ''' <summary>The layer whose clips it reads.</summary>
        Private ReadOnly Layer As AudioLayer

        ''' <summary>The project's channel count.</summary>
        Private ReadOnly Channels As Integer

        ''' <summary>The clip under the cursor; a count when past the last.</summary>
        Private ClipIndex As Integer = 0

        ''' <summary>Project frames into the current clip.</summary>
        Private ClipAt As Long = 0

        ''' <summary>The voice narrating the current clip.</summary>
        Private Voice As Wave.ISampleProvider = Nothing

        ''' <summary>The clip the voice narrates - to survive a cursor step.</summary>
        Private VoiceFor As Integer = -1


        ''' <summary>Binds a run to its reader and layer.</summary>
        Friend Sub New(Reader As LayerReader, Made As AudioLayer)
            Owner = Reader : Layer = Made : Channels = Reader.Project.Channels
        End Sub


        ''' <summary>True when a chunk needs no fader and no pan math.</summary>
        Friend ReadOnly Property IsStraight As Boolean
            Get
                ' Exactly unity volume and centred, or mono. Read can then write straight into the
                ' output.
                Return Layer.Volume = 1 AndAlso (Layer.Pan = 0 OrElse Channels < 2)
            End Get
        End Property

        ''' <summary>Finds the clip holding Frame.</summary>
        Friend Sub Seek(Frame As Long)
            ' Clips lie end to end from frame 0. With lengths 100 and 50, frame 120 gives clip 1
            ' at ClipAt 20. Past the end, ClipIndex becomes Count.
            Dim StartOf As Long = 0
            ClipIndex = 0
            For Index = 0 To Layer.Clips.Count - 1
                ' The voice is dropped so the next read reopens the file at the new place.
                If Frame < StartOf + Layer.Clips(Index).Length Then ClipIndex = Index : ClipAt = Frame - StartOf : Voice = Nothing : VoiceFor = -1 : Return
                StartOf += Layer.Clips(Index).Length
            Next
            ClipIndex = Layer.Clips.Count : ClipAt = 0 : Voice = Nothing : VoiceFor = -1
        End Sub

        ''' <summary>Lays Count samples into Buffer - clips under their envelopes.</summary>
        Friend Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer
            Dim Done As Integer = 0
            While Done < Count AndAlso ClipIndex < Layer.Clips.Count
                Dim One As AudioClip = Layer.Clips(ClipIndex)
                Dim Rest As Long = One.Length - ClipAt
                ' Whole frames only: the least of frames requested and frames left in the clip.
                ' Stereo, Count 1024, Rest 300 gives 300 frames, which is 600 samples.
                Dim Take As Integer = CInt(Math.Min(CLng((Count - Done) \ Channels), Rest)) * Channels
                If Take <= 0 Then Exit While
                If One.IsSilence Then
                    LayerReader.Zero(Buffer, Offset + Done, Take)
                Else
                    Dim Had As Integer = ReadClip(One, Buffer, Offset + Done, Take)
                    ' A short or failed read is padded with silence, so the clip still spans its
                    ' full length.
                    If Had < Take Then LayerReader.Zero(Buffer, Offset + Done + Had, Take - Had)
                    ' The envelope is applied per frame at its clip offset. It is skipped only
                    ' when flat at unity gain.
                    If Not One.IsFlat OrElse One.GainFrom <> 1 Then
                        Dim At As Integer = Offset + Done
                        For Frames = 0 To Take \ Channels - 1
                            Dim Factor As Single = CSng(One.GainAt(ClipAt + Frames))
                            For Channel = 0 To Channels - 1
                                Buffer(At) *= Factor
                                At += 1
                            Next
                        Next
                    End If
                End If
                Done += Take
                ClipAt += Take \ Channels
                ' Stepping to the next clip drops the voice so that clip opens its own source.
                If ClipAt >= One.Length Then ClipIndex += 1 : ClipAt = 0 : Voice = Nothing : VoiceFor = -1
            End While
            ' Less than Count once the layer's clips run out. The caller has already zeroed the
            ' rest.
            Return Done
        End Function

        ''' <summary>Lays a heard chunk into Mix under the layer's fader and pan.</summary>
        Friend Sub Added(Heard() As Single, Mix() As Single, Offset As Integer, Count As Integer)
            Dim Volume As Single = CSng(Layer.Volume)
            If Channels < 2 Then
                For I = 0 To Count - 1
                    Mix(Offset + I) += Heard(I) * Volume
                Next
                Return
            End If
            ' Linear pan: the centre keeps both sides at full volume. Pan 0.5 gives left
            ' Volume*0.5 and right Volume.
            Dim LeftGain As Single = Volume * CSng(Math.Min(1, 1 - Layer.Pan))
            Dim RightGain As Single = Volume * CSng(Math.Min(1, 1 + Layer.Pan))
            For I = 0 To Count - 1 Step Channels
                Mix(Offset + I) += Heard(I) * LeftGain
                Mix(Offset + I + 1) += Heard(I + 1) * RightGain
                For Channel = 2 To Channels - 1
                    Mix(Offset + I + Channel) += Heard(I + Channel) * Volume
                Next
            Next
        End Sub


        ''' <summary>Reads Count samples of One from the cursor - from its file, or none.</summary>
        Private Function ReadClip(One As AudioClip, Buffer() As Single, Offset As Integer, Count As Integer) As Integer
            ' The voice is rebuilt after a seek or a clip change, and reused otherwise.
            If VoiceFor <> ClipIndex OrElse Voice Is Nothing Then
                Voice = Nothing : VoiceFor = ClipIndex
                Dim Source As AudioSource = Owner.Project.SourceOf(One.SourceId)
                ' A missing source or file reads as silence through the caller's padding.
                If Source Is Nothing Then Return 0
                Dim File As Wave.WaveStream = Owner.OpeningFor(Source, Me)
                If File Is Nothing Then Return 0
                Dim NativeAt As Long = One.Start + ClipAt
                ' Clip offsets are project frames. At project 48000 and source 44100, frame 48000
                ' becomes source frame 44100.
                Dim AtNative As Long = If(Source.Rate = Owner.Project.Rate, NativeAt, CLng(NativeAt * (Source.Rate / Owner.Project.Rate)))
                ' Frames become bytes through BlockAlign, clamped so a clip past the file's end
                ' reads nothing.
                File.Position = Math.Min(AtNative * File.WaveFormat.BlockAlign, File.Length)
                Dim Played As Wave.ISampleProvider = FenreVel.AudioReaders.Shaped(Wave.WaveExtensionMethods.ToSampleProvider(File), Owner.Project.Channels)
                If Played.WaveFormat.SampleRate <> Owner.Project.Rate Then Played = New Wave.SampleProviders.WdlResamplingSampleProvider(Played, Owner.Project.Rate)
                Voice = Played
            End If
            Dim Done As Integer = 0
            ' A provider may return less than asked. Zero means it has ended.
            While Done < Count
                Dim Got As Integer = Voice.Read(Buffer, Offset + Done, Count - Done)
                If Got <= 0 Then Exit While
                Done += Got
            End While
            Return Done
        End Function

    End Class


    ''' <summary>Takes the project and opens its heard layers with clips.</summary>
    Public Sub New(Opened_ As AudioProject, Located As Func(Of AudioSource, String), Optional FromFrame As Long = 0)
        Project = Opened_
        Where = Located
        Format = Wave.WaveFormat.CreateIeeeFloatWaveFormat(Project.Rate, Project.Channels)
        For Index = 0 To Project.Layers.Count - 1
            ' Muted layers and layers without clips get no run and cost nothing per read.
            If Project.IsHeard(Index) AndAlso Project.Layers(Index).Clips.Count > 0 Then Runs.Add(New Run(Me, Project.Layers(Index)))
        Next
        Seek(FromFrame)
    End Sub


    ''' <summary>The stream's wave shape - the project's rate and channels, as floats.</summary>
    Public ReadOnly Property WaveFormat As Wave.WaveFormat Implements Wave.ISampleProvider.WaveFormat
        Get
            Return Format
        End Get
    End Property

    ''' <summary>The frame the stream stands on.</summary>
    Public ReadOnly Property Position As Long
        Get
            Return Place
        End Get
    End Property

    ''' <summary>Stands the stream on Frame.</summary>
    Public Sub [Seek](Frame As Long)
        ' Clamped to 0..Length, so a negative or oversized frame still gives a valid stream.
        Place = Math.Max(0, Math.Min(Frame, Project.Length))
        For Each One In Runs
            One.Seek(Place)
        Next
    End Sub

    ''' <summary>Lays the heard layers into Buffer under their faders, clips, envelopes and pan.</summary>
    Public Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements Wave.ISampleProvider.Read
        Dim Channels As Integer = Project.Channels
        Dim Left As Long = (Project.Length - Place) * Channels
        Dim Take As Integer = CInt(Math.Max(0, Math.Min(CLng(Count), Left)))
        Take -= Take Mod Channels
        ' Zero at the project's end, which NAudio takes as end of stream.
        If Take <= 0 Then Return 0
        ' Zeroed first, so layers that end early leave silence.
        Zero(Buffer, Offset, Take)
        ' A single straight layer skips the scratch copy and the mixing.
        If Runs.Count = 1 AndAlso Runs(0).IsStraight Then
            Runs(0).Read(Buffer, Offset, Take)
        ElseIf Runs.Count > 0 Then
            If Scratch.Length < Take Then ReDim Scratch(Take - 1)
            For Each One In Runs
                ' Cleared per layer because Run.Read may stop short and leave older samples.
                Array.Clear(Scratch, 0, Take)
                One.Read(Scratch, 0, Take)
                One.Added(Scratch, Buffer, Offset, Take)
            Next
        End If
        ' Advances by the full Take even when layers ran short. Position follows the project
        ' length, not the content.
        Place += Take \ Channels
        Return Take
    End Function

    ''' <summary>Lays silence into Count samples of Buffer from an offset.</summary>
    Friend Shared Sub Zero(Buffer() As Single, Offset As Integer, Count As Integer)
        For I = Offset To Offset + Count - 1
            Buffer(I) = 0
        Next
    End Sub


    ''' <summary>Lets the open streams go.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each One In Streams.Values
            Try
                ' One stream that throws must not stop the others closing. Entries of Nothing are
                ' skipped.
                If One IsNot Nothing Then One.Dispose()
            Catch Ex As Exception
                'skip a stream that will not close
            End Try
        Next
        Streams.Clear()
        ' Read afterwards yields silence up to the project length.
        Runs.Clear()
    End Sub

    ''' <summary>The open wave for a source - one per run, kept for the block - or Nothing.</summary>
    Private Function OpeningFor(Source As AudioSource, Asker As Run) As Wave.WaveStream
        ' The run index gives each layer its own stream, so two layers on one source keep separate
        ' read positions.
        Dim Cache As String = Source.Id & "#" & Runs.IndexOf(Asker).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim Open As Wave.WaveStream = Nothing
        If Streams.TryGetValue(Cache, Open) Then Return Open
        Try
            Dim Resolved As String = Where(Source)
            ' A source with no existing file is cached as Nothing and stays silent for this
            ' reader's life, even if the file appears later.
            If String.IsNullOrEmpty(Resolved) OrElse Not IO.File.Exists(Resolved) Then Streams(Cache) = Nothing : Return Nothing
            Dim File As Wave.WaveStream = FenreVel.AudioReaders.Open(Resolved)
            Streams(Cache) = File : Return File
        Catch Ex As Exception
            ' An open that throws is cached as Nothing the same way.
            Streams(Cache) = Nothing : Return Nothing
        End Try
    End Function

End Class
