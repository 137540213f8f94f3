Imports NAudio.Midi

''' <summary>A map of what relates a point in ticks in a score to a time in seconds.</summary>
Public NotInheritable Class TempoMap

    ''' <summary>
    ''' These three lists run in parallel with one entry per segment. Ticks strictly rise, Seconds
    ''' holds each segment's start time, and PerTick holds seconds per tick.
    ''' </summary>
    Private ReadOnly Ppq As Integer
    Private ReadOnly Ticks As New List(Of Long)
    Private ReadOnly Seconds, PerTick As New List(Of Double)

    ''' <summary>Builds a tempo map from the changes and ticks per beat in the score.</summary>
    Public Sub New(TicksPerBeat As Integer, Changes As IEnumerable(Of KeyValuePair(Of Long, Integer)))
        'Use 120 beats per minute until further told.
        Ppq = Math.Max(1, TicksPerBeat)
        Ticks.Add(0)
        Seconds.Add(0)
        ' At 120 beats per minute a beat lasts 0.5 s, so 480 ticks per beat gives about 0.00104 s
        ' per tick.
        PerTick.Add(0.5 / Ppq)

        If Changes IsNot Nothing Then
            ' Sorting keeps segments ascending. Because OrderBy is stable, the last of several
            ' changes at one tick wins.
            For Each C In Changes.OrderBy(Function(K) K.Key)
                'Add this setting as a new segment if it is good.
                If C.Value > 0 Then
                    Dim I As Integer = Ticks.Count - 1
                    Dim NewSecond As Double = Seconds(I) + (Math.Max(C.Key, Ticks(I)) - Ticks(I)) * PerTick(I)
                    ' Converts microseconds per beat to seconds per tick: 500000 at 480 gives
                    ' 0.5/480.
                    Dim NewPerTick As Double = C.Value / 1000000.0 / Ppq

                    ' A change at or before the last start, including at tick 0 or a negative
                    ' tick, only replaces the rate because that segment's start time is unchanged.
                    If C.Key <= Ticks(I) Then
                        'The change is simultaneous with this tick, so change this segment.
                        PerTick(I) = NewPerTick
                    Else
                        'The change comes after this one, so add a new segment.
                        Ticks.Add(C.Key)
                        Seconds.Add(NewSecond)
                        PerTick.Add(NewPerTick)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>Searches for the index of the segment to which this tick applies.</summary>
    Private Function SegmentAt(Tick As Long) As Integer
        Dim I As Integer = Ticks.BinarySearch(Tick)

        ' A miss returns the complement of the insertion point, and one less gives the segment
        ' that starts before the tick.
        If I < 0 Then I = (Not I) - 1
        Return Math.Max(0, I)
    End Function

    ''' <summary>Tells what time in seconds a given tick relates to.</summary>
    Public Function TickToSeconds(Tick As Long) As Double
        If Tick <= 0 Then Return 0

        Dim I As Integer = SegmentAt(Tick)
        Return Seconds(I) + (Tick - Ticks(I)) * PerTick(I)
    End Function

    ''' <summary>Tells what tick a given time in seconds relates to.</summary>
    Public Function SecondsToTick(When_ As Double) As Long
        If When_ <= 0 Then Return 0

        ' Seconds rise with Ticks because every rate is positive.
        Dim I As Integer = Seconds.BinarySearch(When_)

        If I < 0 Then I = (Not I) - 1
        I = Math.Max(0, I)
        ' CLng rounds to the nearest tick, with ties to even.
        Return Ticks(I) + CLng((When_ - Seconds(I)) / PerTick(I))
    End Function

    ''' <summary>Tells the tempo at a specific tick.</summary>
    Public Function BeatsPerMinuteAt(Tick As Long) As Double
        Return 60 / (PerTick(SegmentAt(Tick)) * Ppq)
    End Function

End Class
