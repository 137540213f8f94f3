Imports System.Xml.Linq

'## instant and pan in the moment's unit: Start the play position seen from the
'## series, Timing the onset behaviour. Volume the fade curve (a local function:
'## the mixer never calls around it). Picture / Sound the lane flags: a movie
'## moment carries any non-empty subset of the two streams. In / Out extend to
'## Instant (the moments travel in frames here), the core total order gives
'## order for free.
Public NotInheritable Class VideoMoment

    Public ReadOnly Property Id As String = ""

    Public ReadOnly Property Asset As String = ""

    Public ReadOnly Property [In] As Instant

    Public ReadOnly Property Out As Instant

    Public ReadOnly Property Start As Instant

    Public ReadOnly Property Picture As Boolean

    Public ReadOnly Property Sound As Boolean

    Public ReadOnly Property Timing As MomentTiming

    '## the fade curve belongs to the moment; a fresh moment sits flat
    Public ReadOnly Property Volume As VolumeCurve = VolumeCurve.Flat

    '## invariant: kept by identity, never interpreted (store: Defaulted)
    Friend ReadOnly Property Kept As XElement

    Public Sub New(Id As String, Asset As String, [In] As Instant, Out As Instant,
                   Start As Instant, Picture As Boolean, Sound As Boolean,
                   Timing As MomentTiming, Optional Kept As XElement = Nothing)
        ' Null Id and Asset become empty strings. In, Out and Start are taken without any ordering
        ' check.
        Me.Id = If(Id, "")
        Me.Asset = If(Asset, "")
        Me.[In] = [In]
        Me.Out = Out
        Me.Start = Start
        Me.Picture = Picture
        Me.Sound = Sound
        Me.Timing = Timing
        Me.Kept = Kept
    End Sub

    '## only the fade curve changes; the mixer hands the already
    '## clamped-down curve in here (store: TimeProject.MixedVolume)
    Public Function WithVolume(NewVolume As VolumeCurve) As VideoMoment
        Dim Renewed As VideoMoment = MemberwiseClone()
        ' Nothing resets the curve to flat.
        Renewed._Volume = If(NewVolume, VolumeCurve.Flat)
        Return Renewed
    End Function

    '## store: TimeProject.ChangedMoment - the CHANGED traits of a moment in one
    '## step; the give step feeds every changed trait in here in one piece. The
    '## in/out shift is got rid of once at this point: the fade curve follows in
    '## the shift of the In-point - anyone shifting the beginning carries the fade
    '## along; the asset changes via WithAsset, as a separate step.
    Public Function Changed(Optional NewIn As System.Nullable(Of Instant) = Nothing,
                            Optional NewOut As System.Nullable(Of Instant) = Nothing,
                            Optional NewStart As System.Nullable(Of Instant) = Nothing,
                            Optional NewTiming As System.Nullable(Of MomentTiming) = Nothing) _
                            As VideoMoment
        Dim Renewed As VideoMoment = MemberwiseClone()
        ' Each trait changes only when a value is supplied; a missing argument keeps the current
        ' one.
        If NewIn.HasValue Then Renewed._In = NewIn.Value
        If NewOut.HasValue Then Renewed._Out = NewOut.Value
        If NewStart.HasValue Then Renewed._Start = NewStart.Value
        If NewTiming.HasValue Then Renewed._Timing = NewTiming.Value
        ' The curve moves only when In and Start are both given; changing just one of them leaves
        ' the curve where it was.
        If NewIn.HasValue AndAlso NewStart.HasValue Then
            ' Reads _Start from Me, the untouched original, because Renewed._Start is already
            ' overwritten. For example, Start 100 to 80 passes a shift of 20.
            Renewed._Volume = _Volume.Shifted(_Start - Renewed._Start)
        End If
        Return Renewed
    End Function

    '## store: the same logic on the Timing tab - both lane flags in one step
    Public Function Laned(NewPicture As Boolean, NewSound As Boolean) As VideoMoment
        Dim Renewed As VideoMoment = MemberwiseClone()
        Renewed._Picture = NewPicture
        Renewed._Sound = NewSound
        Return Renewed
    End Function

    '## store: TimeProject.CopiedMoment - a fresh Id, the same source. The
    '## fade-curve travels by memberwise clone.
    Public Function Copied(NewId As String) As VideoMoment
        Dim Renewed As VideoMoment = MemberwiseClone()
        ' Everything else carries over, including the same Kept element and the same fade curve
        ' instance.
        Renewed._Id = NewId
        Return Renewed
    End Function

    Public Function WithAsset(NewAsset As String) As VideoMoment
        Dim Renewed As VideoMoment = MemberwiseClone()
        Renewed._Asset = If(NewAsset, "")
        Return Renewed
    End Function

End Class
