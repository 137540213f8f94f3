''' <summary>
'''     The words and times that the video timeline writes in its
'''     messages.
''' </summary>
Public NotInheritable Class VideoNouns

    Private Sub New()
    End Sub

    ''' <summary>The name of a layer by its place in the list.</summary>
    Public Shared Function LayerName(Index As Integer, Count As Integer) As String
        ' Index 0 is Top even when there is only one layer. Out-of-range indexes clamp to Top
        ' or Bottom.
        If Index <= 0 Then Return "Top"
        If Index >= Count - 1 Then Return "Bottom"
        ' Layers in the middle are numbered from 1, so index 1 of 3 is "2".
        Return (Index + 1).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A moment as hours, minutes, seconds and milliseconds.</summary>
    Public Shared Function SourceTime(At As Instant) As String
        ' The time is rounded to whole milliseconds before being split up.
        Dim Milliseconds = CLng(At.Seconds * 1000)
        ' The sign is written once in front. For example, -3725.5 s gives "-1:02:05.500", and
        ' hours do not wrap at 24.
        Dim Prefix = If(Milliseconds < 0, "-", "")
        Milliseconds = Math.Abs(Milliseconds)
        Dim Hours = Milliseconds \ 3600000
        Dim Minutes = (Milliseconds \ 60000) Mod 60
        Dim Secs = (Milliseconds \ 1000) Mod 60
        Dim Rest = Milliseconds Mod 1000
        Return Prefix & Hours.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & Minutes.ToString("00", Globalization.CultureInfo.InvariantCulture) & ":" & Secs.ToString("00", Globalization.CultureInfo.InvariantCulture) & "." & Rest.ToString("000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A layer's name, ready to go into a sentence.</summary>
    Public Shared Function LayerCalled(Index As Integer, Count As Integer) As String
        Dim Name = LayerName(Index, Count)
        If Name = "Top" OrElse Name = "Bottom" Then Return "the " & Name & " layer"
        Return "layer " & Name
    End Function

    ''' <summary>
    '''     A moment in the finished video, to the frame, not to
    '''     the second.
    ''' </summary>
    Public Shared Function TimeText(Frame As Long, Rate As Instant) As String
        ' A rate of zero or less falls back to 30 frames a second, and negative frames are
        ' shown as 0.
        If Rate <= Instant.Zero Then Rate = New Instant(30, 1)
        If Frame < 0 Then Frame = 0
        Dim WholeSeconds = (New Instant(Frame, 1) / Rate).Floor()
        ' This is the first whole frame at or after the start of that second. At 30000/1001,
        ' frame 100 is 3.34 s. Second 3 starts at frame 90, so the text is "0:00:03 +10".
        Dim FrameStarts = (New Instant(WholeSeconds, 1) * Rate).Ceiling()
        Dim FrameRest = Math.Max(0L, Frame - FrameStarts)
        Dim Hours = WholeSeconds \ 3600
        Dim Minutes = (WholeSeconds \ 60) Mod 60
        Dim Seconds = WholeSeconds Mod 60
        Return Hours.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & Minutes.ToString("00", Globalization.CultureInfo.InvariantCulture) & ":" & Seconds.ToString("00", Globalization.CultureInfo.InvariantCulture) & " +" & FrameRest.ToString("00", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

''' <summary>What a point on the timeline touched when it was clicked.</summary>
Public NotInheritable Class VideoSurfaceHit
    ''' <summary>
    ''' It starts at -1, which is not the index of any layer.
    ''' </summary>
    Public Property Layer As Integer = -1
    Public Property Moment As VideoMoment
    Public Property SeamLeft As VideoMoment
    Public Property SeamRight As VideoMoment
    Public Property Gap As GapSpan
End Class
