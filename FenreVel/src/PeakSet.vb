''' <summary>
''' Keeps per-channel lowest and highest sample values for each block of BinFrames frames. Gate
''' guards all storage, so writers and readers may run on different threads.
''' </summary>
Public NotInheritable Class PeakSet

    ' One "bin". Analogous to an audio sample, in a stream of amplitude values
    Public Const BinFrames As Integer = 256

    Private ReadOnly Gate As New Object
    Private Lows()() As Single     ' [Channel][Bin]
    Private Highs()() As Single    ' [Channel][Bin]
    Private Bins As Integer = 0         ' Number of bins with data
    Private PartLow() As Single    ' [Channel] Extremes of the in-progress bin
    Private PartHigh() As Single   ' [Channel]
    ''' <summary>
    ''' Add keeps this below BinFrames, so _Frames always equals Bins * BinFrames + PartFrames.
    ''' </summary>
    Private PartFrames As Integer = 0 ' Number of frames accumulated into PartLow/PartHigh
    Private _Frames As Long = 0 ' Number of complete frames contained
    Private _Rate As Integer        ' Sample rate
    Private _Channels As Integer    ' Number of channels (internal to the local DSP). True original # is unknown

    ' Contains the sample rate of the peak data
    Public ReadOnly Property Rate As Integer
        Get
            Return _Rate
        End Get
    End Property

    ' Number of channels in the local source
    Public ReadOnly Property Channels As Integer
        Get
            Return _Channels
        End Get
    End Property



    Public Event Grew()


    Public Sub New(NewRate As Integer, NewChannels As Integer)
        Me._Rate = NewRate
        ' Forced to at least one channel, so dividing by Channels and reading Lows(0) never fail.
        Me._Channels = Math.Max(1, NewChannels)
        ReDim Me.Lows(0 To Me.Channels - 1)
        ReDim Me.Highs(0 To Me.Channels - 1)
        ReDim Me.PartLow(0 To Me.Channels - 1)
        ReDim Me.PartHigh(0 To Me.Channels - 1)
        For Channel As Integer = 0 To Me.Channels - 1
            ' Starts with room for 4096 bins (1,048,576 frames per channel); Close_ doubles it as
            ' needed.
            ReDim Me.Lows(Channel)(0 To 4096 - 1)
            ReDim Me.Highs(Channel)(0 To 4096 - 1)
        Next
        ResetPart()

    End Sub

    Public ReadOnly Property Frames As Long
        Get
            SyncLock Gate
                Return Me._Frames
            End SyncLock
        End Get
    End Property

    Public Property IsComplete As Boolean = False


    ' Reset the part-bin
    Private Sub ResetPart()
        For Channel As Integer = 0 To Me.Channels - 1
            ' Start values make the first sample replace both. An empty part-bin therefore has Low
            ' > High.
            Me.PartLow(Channel) = Single.MaxValue
            Me.PartHigh(Channel) = Single.MinValue
        Next
        Me.PartFrames = 0
    End Sub


    ' Push the part-bin into the storage.
    Private Sub Close_()

        ' Increase storage size if necessary
        If Me.Bins >= Me.Lows(0).Length Then
            ' Every channel is grown together, so checking Lows(0) stands for all of them.
            For Channel As Integer = 0 To Me.Channels - 1
                Array.Resize(Me.Lows(Channel), Me.Lows(Channel).Length * 2)
                Array.Resize(Me.Highs(Channel), Me.Highs(Channel).Length * 2)
            Next
        End If

        ' Push the part-bin into storage
        For Channel As Integer = 0 To Me.Channels - 1
            Me.Lows(Channel)(Me.Bins) = Me.PartLow(Channel)
            Me.Highs(Channel)(Me.Bins) = Me.PartHigh(Channel)
        Next
        Me.Bins += 1
        Me.ResetPart()
    End Sub


    ' Stash some samples
    Public Sub Add(Samples() As Single, Count As Integer)

        ' Count is a count of samples. Turn it into a count of frames
        Dim Frames As Integer = Count \ Me.Channels

        SyncLock Me.Gate

            ' Read samples into the part-bin
            Dim Position As Integer = 0
            ' Samples are interleaved with the channel varying fastest. Trailing samples that do
            ' not fill a whole frame are ignored.
            For Frame As Integer = 0 To Frames - 1
                For Channel As Integer = 0 To Me.Channels - 1

                    ' Get the sample
                    Dim Sample As Single = Samples(Position)
                    Position += 1

                    ' Update range
                    If Sample < Me.PartLow(Channel) Then Me.PartLow(Channel) = Sample
                    If Sample > Me.PartHigh(Channel) Then Me.PartHigh(Channel) = Sample

                Next

                ' Accumulate samples until 256 have been read, then push the part-bin into the storage.
                Me.PartFrames += 1
                ' A bin closes at exactly BinFrames frames. Frames past that go into the next
                ' part-bin, even within one call.
                If Me.PartFrames >= BinFrames Then
                    Me.Close_()
                End If

            Next

            ' Frames() MUST be incremented BEFORE Grew() gets called!!
            Me._Frames += Frames

        End SyncLock

        ' Raised after the lock is released, so handlers run without holding Gate.
        RaiseEvent Grew()

    End Sub


    Public Sub AddSilence(FrameCount As Long)
        If FrameCount <= 0 Then Return
        ' One bin's worth of zeros, reused for each chunk. Each chunk merges into the current
        ' part-bin like ordinary samples.
        Dim Dummy(0 To BinFrames * Me.Channels - 1) As Single
        Dim Left As Long = FrameCount
        While Left > 0
            Dim Frames As Integer = CInt(Math.Min(Left, BinFrames))
            Me.Add(Dummy, Frames * Me.Channels)
            Left -= Frames
        End While

    End Sub


    ' Column data for waveform rendering
    Public Structure Column
        Public Low As Single
        Public High As Single
        Public Known As Boolean
    End Structure

    ' Fill [Count] columns beginning [FromFrame] frames into the file and getting [FramesPerColumn] frames in each column.
    Public Function Columns(Channel As Integer, FromFrame As Double, FramesPerColumn As Double,
            Count As Integer) As Column()

        ' Count <= 0 still returns a single default column with Known = False.
        Dim Result(0 To Math.Max(0, Count - 1)) As Column
        If Count <= 0 Then Return Result

        SyncLock Me.Gate
            ' An out-of-range channel reads the nearest valid one.
            Channel = Math.Max(0, Math.Min(Channel, Me.Channels - 1))
            For Index As Integer = 0 To Count - 1

                Dim FileFrom As Double = FromFrame + Index * FramesPerColumn
                Dim FileTo As Double = FileFrom + FramesPerColumn
                ' Columns wholly before frame 0 or past the recorded frames stay unknown.
                If FileTo <= 0 OrElse FileFrom >= Me._Frames Then Continue For

                Dim BinFrom As Integer = CInt(Math.Max(0, Math.Floor(FileFrom / BinFrames)))
                ' The end is exclusive and clipped to the recorded frames. Example: FromFrame 1000
                ' and FramesPerColumn 300 give frames 1000 to 1299, which are bins 3 to 5.
                Dim BinTo As Integer = CInt(Math.Floor((Math.Min(FileTo, Me._Frames) - 1) / BinFrames))
                ' A column narrower than a bin, or one starting before zero, still reads at least
                ' one bin.
                If BinTo < BinFrom Then BinTo = BinFrom

                Dim Low As Single = Single.MaxValue
                Dim High As Single = Single.MinValue
                For Bin As Integer = BinFrom To BinTo
                    Dim L, H As Single
                    If Bin < Me.Bins Then
                        L = Me.Lows(Channel)(Bin)
                        H = Me.Highs(Channel)(Bin)
                    Else
                        ' An empty part-bin still holds its start values, so it is skipped rather
                        ' than merged.
                        If Me.PartFrames <= 0 Then Continue For
                        L = Me.PartLow(Channel)
                        H = Me.PartHigh(Channel)
                    End If
                    If L < Low Then Low = L
                    If H > High Then High = H
                Next

                ' This fails only when no bin contributed, leaving the column unknown.
                If High >= Low Then
                    Result(Index).Low = Low
                    Result(Index).High = High
                    Result(Index).Known = True
                End If

            Next
        End SyncLock

        Return Result

    End Function


    ' Return a peak value in range [FromFrame, ToFrame)
    Public Function PeakOf(FromFrame As Long, ToFrame As Long) As Double
        ' Returns the largest absolute value across all channels, over completed bins only; the
        ' in-progress bin is ignored. The range is widened to whole bins: frames 300 to 600 read
        ' bins 1 and 2 (frames 256 to 767). If ToFrame <= FromFrame, the single bin at FromFrame
        ' is read. With no completed bins the result is 0.
        Dim A As Double = 0.0
        SyncLock Me.Gate
            Dim FromBin As Integer = CInt(Math.Max(0L, FromFrame \ BinFrames))
            Dim ToBin As Integer = CInt(Math.Min(Me.Bins - 1, Math.Max(FromBin, (ToFrame - 1) \ BinFrames)))
            For Bin As Integer = FromBin To ToBin
                For Channel As Integer = 0 To Me.Channels - 1
                    A = Math.Max(A, Math.Max(Math.Abs(CDbl(Me.Lows(Channel)(Bin))), Math.Abs(CDbl(Me.Highs(Channel)(Bin)))))
                Next
            Next
        End SyncLock
        Return A
    End Function

End Class
