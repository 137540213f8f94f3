''' <summary>
'''   One clip in an audio layer: a part of a sound, kept between two cut-points
'''   at <see cref="Start"/> and <see cref="Start"/> + <see cref="Length"/>, or a
'''   gap of silence. A clip's level runs from <see cref="GainFrom"/> to
'''   <see cref="GainTo"/>, or follows a curve of its own, so the clip may ease
'''   in and ease out again.
''' </summary>
''' <remarks>
'''   A clip whose sound is <see cref="IsSilence"/> holds a pause and not a
'''   sound. A pause clip has a length and a level as another clip would, so
'''   silence is an ordinary bit of the string.
''' </remarks>
Public NotInheritable Class AudioClip

  ''' <summary>The id, in the project's list of sounds, of the sound that makes up this clip. A blank id means the clip is only a gap of silence.</summary>
  Public ReadOnly Property SourceId As String
  ''' <summary>Where the clip starts in its sound, in frames from its start.</summary>
  Public ReadOnly Property Start As Long
  ''' <summary>How long the clip lasts, in frames.</summary>
  Public ReadOnly Property Length As Long
  ''' <summary>The level the clip begins at.</summary>
  Public ReadOnly Property GainFrom As Double
  ''' <summary>The level the clip ends at.</summary>
  Public ReadOnly Property GainTo As Double
  ''' <summary>The clip's volume curve, when its level does not run straight from GainFrom to GainTo; otherwise nothing.</summary>
  Public ReadOnly Property Curve As VolumeCurve
  ''' <summary>The frame rate the curve is counted in.</summary>
  Public ReadOnly Property CurveRate As Integer

  ''' <summary>A clip whose level runs in a straight line from NewGainFrom to NewGainTo.</summary>
  Public Sub New(NewSourceId As String, NewStart As Long, NewLength As Long,
                 Optional NewGainFrom As Double = 1, Optional NewGainTo As Double = 1)
    ' A Nothing id becomes "", which makes the clip a gap of silence.
    _SourceId = If(NewSourceId, "")
    _Start = Math.Max(0, NewStart)
    ' A clip whose length comes to 0 is dropped when it is put into a layer.
    _Length = Math.Max(0, NewLength)
    _GainFrom = NewGainFrom
    _GainTo = NewGainTo
  End Sub

  ''' <summary>A clip whose level follows a curve; a curve with points only at the clip's ends is kept as its two levels.</summary>
  Private Sub New(NewSourceId As String, NewStart As Long, NewLength As Long, NewCurve As VolumeCurve, NewRate As Integer)
    _SourceId = If(NewSourceId, "")
    _Start = Math.Max(0, NewStart)
    _Length = Math.Max(0, NewLength)
    ' The last frame is Length - 1. A clip of 0 or 1 frames ends at frame 0.
    Dim EndsAt As New Instant(Math.Max(0, Length - 1), NewRate)
    _GainFrom = NewCurve.GainAt(Instant.Zero)
    _GainTo = NewCurve.GainAt(EndsAt)
    ' A curve with no points, or with points only at frame 0 and the last frame, is dropped. Curve
    ' stays Nothing, CurveRate stays 0, and the level runs straight from GainFrom to GainTo.
    Dim Plain As Boolean = NewCurve.Points.Count = 0 OrElse
      (NewCurve.Points.Count <= 2 AndAlso NewCurve.Points.All(Function(P) P.At = Instant.Zero OrElse P.At = EndsAt))
    If Not Plain Then
      _Curve = NewCurve
      _CurveRate = NewRate
    End If
  End Sub

  ''' <summary>A moment's sound as a clip, cut to Length frames when a length is given.</summary>
  Public Shared Function OfMoment(Script As VideoProject, One As VideoMoment, Optional Length As Long = -1) As AudioClip
    Dim FullLength As Long = SoundOps.LengthOf(Script, One)
    ' A negative Length, the default of -1, keeps the whole sound. For example, with 1000 frames
    ' and Length 600, Shift is 400, so the clip begins 400 frames later in the sound.
    Dim Kept As Long = If(Length < 0, FullLength, Length)
    Dim Shift As Long = FullLength - Kept  ' A shortened clip keeps the end of the sound, and its curve moves back by the part cut off.
    Dim Moved As VolumeCurve = If(Shift = 0, One.Volume, One.Volume.Shifted(Instant.Zero - New Instant(Shift, Script.SoundRate)))
    Return New AudioClip(One.Asset, SoundOps.Samples(Script, One.In) + Shift, Kept, Moved, Script.SoundRate)
  End Function

  ''' <summary>Whether this clip holds a pause rather than a sound.</summary>
  Public ReadOnly Property IsSilence As Boolean
    Get
      Return SourceId = ""
    End Get
  End Property

  ''' <summary>Whether the level of the clip is the same at the start as at the end, with no curve of its own.</summary>
  Public ReadOnly Property IsFlat As Boolean
    Get
      Return Curve Is Nothing AndAlso GainFrom = GainTo
    End Get
  End Property

  ''' <summary>The level of this clip at a given frame, counted from the start of the clip.</summary>
  Public Function GainAt(Frame As Long) As Double
    If Curve IsNot Nothing Then Return Curve.GainAt(New Instant(Frame, CurveRate))
    ' One frame of sound has no place between a beginning and an end, so its
    ' level is its GainFrom.
    If Length <= 1 OrElse IsFlat Then Return GainFrom
    ' Frames outside the clip get the level at the nearer end. For example, with Length 101, frame
    ' 50 is halfway, so 0 to 1 gives 0.5.
    Dim P As Double = Math.Max(0, Math.Min(1, CDbl(Frame) / (Length - 1)))
    Return GainFrom + (GainTo - GainFrom) * P
  End Function

  ''' <summary>This clip's level as a volume curve, counted at ProjectRate when the clip has no curve of its own.</summary>
  Public Function AsCurve(ProjectRate As Integer) As VolumeCurve
    If Curve IsNot Nothing Then Return Curve
    If GainFrom = GainTo Then Return VolumeCurve.Constant(GainFrom)
    ' The end point sits at frame Length - 1 but never before frame 1, and the rate is at least 1,
    ' so a 1-frame clip ends at frame 1.
    Return New VolumeCurve({New VolumeCurve.GainPoint(Instant.Zero, GainFrom),
                            New VolumeCurve.GainPoint(New Instant(Math.Max(1, Length - 1), Math.Max(1, ProjectRate)), GainTo)})
  End Function

  ''' <summary>The part of this clip that starts Before frames in and lasts Take frames, with the level it has there.</summary>
  Public Function Slice(Before As Long, Take As Long) As AudioClip
    ' Both values are held inside the clip. For example, Length 100 with Slice(80, 50) keeps 20
    ' frames starting at frame 80.
    Dim At As Long = Math.Max(0, Math.Min(Before, Length))
    Dim Keep As Long = Math.Max(0, Math.Min(Take, Length - At))
    ' A gap of silence keeps Start at 0 whatever part of it is taken.
    Dim InSound As Long = If(IsSilence, 0, Start + At)
    If Curve IsNot Nothing Then
      Return New AudioClip(SourceId, InSound, Keep, Curve.Shifted(Instant.Zero - New Instant(At, CurveRate)), CurveRate)
    End If
    ' The new ends are this clip's levels at its first and last kept frames, so the slope carries
    ' on unchanged. For example, 0 to 1 over 101 frames with Slice(50, 51) gives 0.5 to 1.
    Return New AudioClip(SourceId, InSound, Keep, GainAt(At), GainAt(At + Keep - 1))
  End Function

  ''' <summary>This clip with its level multiplied by Factor everywhere, so the clip keeps its shape.</summary>
  Public Function Scaled(Factor As Double) As AudioClip
    If Curve IsNot Nothing Then Return New AudioClip(SourceId, Start, Length, Curve.Scaled(Factor), CurveRate)
    Return New AudioClip(SourceId, Start, Length, GainFrom * Factor, GainTo * Factor)
  End Function

  ''' <summary>This clip with a slope put in it, its level at the start multiplied by Ramp1 and at the end by Ramp2.</summary>
  Public Function Ramped(Ramp1 As Double, Ramp2 As Double) As AudioClip
    ' The ramp ends at the clip's last frame, and never before frame 1.
    If Curve IsNot Nothing Then Return New AudioClip(SourceId, Start, Length, Curve.Ramped(New Instant(Math.Max(1, Length - 1), CurveRate), Ramp1, Ramp2), CurveRate)
    Return New AudioClip(SourceId, Start, Length, GainFrom * Ramp1, GainTo * Ramp2)
  End Function

End Class
