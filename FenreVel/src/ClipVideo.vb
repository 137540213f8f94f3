''' <summary>One thing a clip holds in a video layer</summary>
Public Class ClipVideo

    Inherits ClipAudio

    'Remember the drawing proportion
    Public Property Aspect As Double = 1.7777777777777777 'How wide is the drawing? Ratio of width to height.

    'A video clip has no sound channels of its own and carries the normal channel layout
    Public Sub New(NewStart As Double, NewFinish As Double, Optional NewText As String = "", Optional NewCarries As ChannelSet = Nothing)
        ' The base gets 0 as its last argument, as the summary says the clip has no channels of
        ' its own.
        MyBase.New(NewStart, NewFinish, NewText, 0)
        'Carry the given channels, or the normal ones of a video
        Carries = If(NewCarries, ChannelSet.Of(1, 2, 0))
        ' Set after the base constructor, so this colour replaces any fill the base set.
        Fill = Drawing.Color.FromArgb(92, 74, 140)
    End Sub

    'No peaks while it is silent
    Public Overrides ReadOnly Property Peaks() As PeakSet
        Get
            Dim Result As PeakSet

            ' A clip with zero or fewer channels reports Nothing, so callers drawing peaks must
            ' accept Nothing.
            If Channels <= 0 Then
                Result = Nothing
            Else
                Result = MyBase.Peaks
            End If

            Return Result
        End Get
    End Property

End Class
