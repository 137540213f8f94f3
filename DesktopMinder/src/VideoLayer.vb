Imports System.Collections.ObjectModel
Imports System.Xml.Linq
Imports FenreVel

'## types - the SUBSTANCE: identity, its live moments and the document
'## round-trip remainder; the mixer clause (name, volume, pan, exclusion -
'## the Mixer board's doorway on the Timing tab) travels with the substance;
'## the moment collection is exposed read-only, changing happens only via
'## WithMoments - the copy comes from the time model (the veneer has moved
'## the live VideoEditClips; here only their MomentIds travel)
Public NotInheritable Class VideoLayer

    Public ReadOnly Property Id As String = ""

    Public ReadOnly Property Moments As ReadOnlyCollection(Of VideoMoment)

    '## invariant: kept by identity, never interpreted (store: Defaulted)
    Friend ReadOnly Property Kept As XElement

    Public Sub New(Id As String, Moments As IEnumerable(Of VideoMoment),
                   Optional Kept As XElement = Nothing)
        Me.Id = If(Id, "")
        ' The moments are copied into a new list, so later changes to the caller's sequence never
        ' reach the layer. Nothing gives an empty collection.
        Me.Moments = New ReadOnlyCollection(Of VideoMoment)(
            If(Moments, Array.Empty(Of VideoMoment)()).ToList)
        Me.Kept = Kept
    End Sub

    Public Function WithMoments(NewMoments As IEnumerable(Of VideoMoment)) As VideoLayer
        ' The clone keeps Id, Kept and the whole mixer clause; only the collection is replaced,
        ' copied the same way as in New.
        Dim Renewed As VideoLayer = MemberwiseClone()
        Renewed._Moments = New ReadOnlyCollection(Of VideoMoment)(
            If(NewMoments, Array.Empty(Of VideoMoment)()).ToList)
        Return Renewed
    End Function

    '## -- mixer clause (in sync with VideoLayerRule - the other motors' layer
    '## shape) --------------------------------------------------------------

    '## empty = unnamed, no objection (the board shows the Id)
    Public ReadOnly Property Name As String = ""

    '## the volume knob only governs, it never changes the recording
    Public ReadOnly Property Volume As Double = 1.0

    '## pan: -1L ... +1R
    Public ReadOnly Property Pan As Double = 0.0

    Public ReadOnly Property Excluded As Boolean = False

    Public ReadOnly Property Included As Boolean = False

    Public ReadOnly Property IsMixed As Boolean
        Get
            ' Exact comparison against the defaults. Empty name, Volume 1.0, Pan 0.0 and both
            ' flags False is the one unmixed state.
            Return Name <> "" OrElse Volume <> 1.0 OrElse Pan <> 0.0 OrElse
                Excluded OrElse Included
        End Get
    End Property

    Public Function WithName(NewName As String) As VideoLayer
        Dim Renewed As VideoLayer = MemberwiseClone()
        Renewed._Name = If(NewName, "")
        Return Renewed
    End Function

    '## store: TimeProject.MixedLayer - correct values in, no calling-around
    Public Function WithMix(NewVolume As Double, NewPan As Double) As VideoLayer
        Dim Renewed As VideoLayer = MemberwiseClone()
        ' Volume only floors at 0 and has no cap, e.g. 2.5 stays 2.5. Pan is held to -1..+1, e.g.
        ' 1.4 becomes 1.0.
        Renewed._Volume = Math.Max(0.0, NewVolume)
        Renewed._Pan = Math.Max(-1.0, Math.Min(1.0, NewPan))
        Return Renewed
    End Function

    '## store: TimeProject.MixedLayer - one business call deals with both
    Public Function WithExclusion(NewExcluded As Boolean, NewIncluded As Boolean) As VideoLayer
        Dim Renewed As VideoLayer = MemberwiseClone()
        Renewed._Excluded = NewExcluded
        ' Included is stored as LayerRule.IncludedWith decides from both flags, so it may differ
        ' from NewIncluded. Excluded is stored as given.
        Renewed._Included = LayerRule.IncludedWith(NewExcluded, NewIncluded)
        Return Renewed
    End Function

    '## store: the same logic on the Timing tab
    Public Function WithExcluded(NewExcluded As Boolean) As VideoLayer
        ' The current Included goes back through the same rule, so changing one flag can also
        ' change the other.
        Return WithExclusion(NewExcluded, _Included)
    End Function

    Public Function WithIncluded(NewIncluded As Boolean) As VideoLayer
        Return WithExclusion(_Excluded, NewIncluded)
    End Function

End Class
