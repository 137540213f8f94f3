Imports System.Collections.ObjectModel

''' <summary>
'''   One of a project's layers of sound. Every layer sounds together, and a
'''   layer keeps one volume and one balance of its own that apply to every part
'''   of it. It is built of the moments' sounds, laid end to end, and may hold a
'''   gap of nothing but silence in among them.
''' </summary>
''' <remarks>
'''   The clips — both the real parts and the gaps of silence — are strung end to
'''   end within a layer rather than laid over fixed places in the sound. A gap
'''   of silence is an ordinary bit of the string, and a part of one moment's
'''   sound may be cut short, or drawn out and left with silence after it, all
'''   without disturbing the parts around it. Nothing stands on its own out of
'''   the string.
''' </remarks>
Public NotInheritable Class AudioLayer

  ''' <summary>What a layer is called when it has no name of its own: "Layer 1", "Layer 2", and so on down the column.</summary>
  Public Shared Function DefaultName(Index As Integer) As String
    ' Index counts from 0, so index 0 gives "Layer 1". The invariant culture keeps the digits the
    ' same on every machine.
    Return "Layer " & (Index + 1).ToString(Globalization.CultureInfo.InvariantCulture)
  End Function

  ''' <summary>The layer's name, so the layers can be told apart by more than their place.</summary>
  Public ReadOnly Property Name As String
  ''' <summary>The layer's clips in order, some of them parts of sounds and some of them gaps of silence, ready to be played one after the other.</summary>
  Public ReadOnly Property Clips As IReadOnlyList(Of AudioClip)
  ''' <summary>The level the layer is played at, from nothing and up. With it at 1 the layer's own hand in the mix is no gain at all.</summary>
  Public ReadOnly Property Volume As Double
  ''' <summary>Where the layer stands between the channels, a value from -1 at the left to 1 at the right, with 0 in the middle.</summary>
  Public ReadOnly Property Pan As Double

  ''' <summary>Set when the layer is left out of the mix.</summary>
  Public ReadOnly Property Excluded As Boolean

  ''' <summary>
  '''   Set when the layer is singled out to be heard. What it holds is settled
  '''   together with <see cref="Excluded"/> when the layer is made.
  ''' </summary>
  Public ReadOnly Property Included As Boolean

  Public Sub New(NewName As String, NewClips As IEnumerable(Of AudioClip), Optional NewVolume As Double = 1,
                 Optional NewPan As Double = 0, Optional NewExcluded As Boolean = False,
                 Optional NewIncluded As Boolean = False)
    ' A blank name becomes plain "Layer" with no number. Only DefaultName gives numbered names.
    _Name = If(String.IsNullOrWhiteSpace(NewName), "Layer", NewName)
    ' Only clips that hold some length are kept.
    _Clips = New ReadOnlyCollection(Of AudioClip)((From C In If(NewClips, {}) Where C.Length > 0).ToList)
    ' Volume has no upper bound, so values above 1 boost the layer. Anything below 0 becomes 0.
    _Volume = Math.Max(0, NewVolume)
    ' Pan is held to -1..1, so 1.5 becomes 1.
    _Pan = Math.Max(-1, Math.Min(1, NewPan))
    _Excluded = NewExcluded
    ' Included is whatever LayerRule.IncludedWith makes of both flags, not NewIncluded as passed
    ' in. Every copy below runs the pair through the same rule again.
    _Included = FenreVel.LayerRule.IncludedWith(NewExcluded, NewIncluded)
  End Sub

  ''' <summary>How long the layer is from start to finish, in frames, gaps of silence included.</summary>
  Public ReadOnly Property Length As Long
    Get
      ' The total is a Long, and a layer with no clips is 0 long.
      Dim L As Long = 0
      For Each C In Clips : L += C.Length : Next
      Return L
    End Get
  End Property

  ''' <summary>Whether the layer is played at full level, in the middle, and is neither left out nor singled out.</summary>
  Public ReadOnly Property IsPlain As Boolean
    Get
      ' This is an exact comparison, so a volume of 0.9999 or a pan of 1E-9 is not plain.
      Return Volume = 1 AndAlso Pan = 0 AndAlso Not Excluded AndAlso Not Included
    End Get
  End Property

  ''' <summary>The same layer with other clips in it, its volume and balance left as they are.</summary>
  Public Function WithClips(NewClips As IEnumerable(Of AudioClip)) As AudioLayer
    ' Every copy goes through the constructor, so the same clamps apply and clips with no length
    ' are dropped again.
    Return New AudioLayer(Name, NewClips, Volume, Pan, Excluded, Included)
  End Function

  ''' <summary>The same layer with another name.</summary>
  Public Function Named(NewName As String) As AudioLayer
    Return New AudioLayer(NewName, Clips, Volume, Pan, Excluded, Included)
  End Function

  ''' <summary>The same layer played at another level and in the balance.</summary>
  Public Function Mixed(NewVolume As Double, NewPan As Double) As AudioLayer
    ' Out-of-range values are clamped here as well. For example, Mixed(-2, 3) gives volume 0 and
    ' pan 1.
    Return New AudioLayer(Name, Clips, NewVolume, NewPan, Excluded, Included)
  End Function

  ''' <summary>The same layer with other settings for leaving it out or singling it out.</summary>
  Public Function WithExclusion(NewExcluded As Boolean, NewIncluded As Boolean) As AudioLayer
    Return New AudioLayer(Name, Clips, Volume, Pan, NewExcluded, NewIncluded)
  End Function

End Class
