Imports FenreVel

''' <summary>One fragment's curve, carried beside the clip's own words. The fragment
''' carries MomentId, the moment it derives from, and the curve read from it.</summary>
Friend NotInheritable Class AudioEditClip
    Inherits ClipAudio

    ''' <summary>
    ''' The text and channel count go to ClipAudio unchanged; curve fields keep their defaults until
    ''' set.
    ''' </summary>
    Public Sub New(NewStart As Double, NewFinish As Double, NewText As String, NewChannels As Integer)
        MyBase.New(NewStart, NewFinish, NewText, NewChannels)
    End Sub

    ''' <summary>Which moment this fragment derives from — "" where there is no moment
    ''' to take the curve.</summary>
    Friend MomentId As String = ""
    ''' <summary>The fragment's own curve — its first sample at <see cref="CurveShift"/>
    ''' in clip frames, and Flat where the clip carries none.</summary>
    Friend Curve As VolumeCurve = VolumeCurve.Flat
    Friend CurveShift As Long = 0
    Friend CurveRate As Integer = 48000

    ''' <summary><paramref name="Seconds"/> from the clip's start, in clip time. The
    ''' curve lives in clip frames, so a moment joined onto a clip grown since it was
    ''' made sits at its true place: the new work falls outside, at gain one.</summary>
    Friend Function GainAt(Seconds As Double) As Double
        ' Seconds become a curve frame offset by CurveShift, e.g. shift 0, rate 48000, 0.5 s gives
        ' frame 24000 of 48000. The Max keeps the divisor at least 1 when the rate is zero.
        Return Curve.GainAt(New Instant(CurveShift + CLng(Seconds * CurveRate), Math.Max(1, CurveRate)))
    End Function
End Class
