Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports ImageMagick
Imports System.Drawing.Imaging
''' <summary>
''' Represents an organized selection of two or more colors. 
''' </summary>
Public Class ColorScheme
    Implements IEquatable(Of ColorScheme)

  Private _hue As Double
  Private _saturation As Double = 0.65
  Private _lightness As Double = 0.45
  Private _kind As SchemeKind = SchemeKind.Monochromatic
  ''' <summary>
  ''' One entry per slot, indexed by SchemeSlot; Nothing means the slot's colour is derived. Only
  ''' used by custom schemes.
  ''' </summary>
  Private _bases(3) As Color?
    ''' <summary>
    ''' Specifies how the hues are selected.
    ''' </summary>
    Public Property Kind As SchemeKind
        Get
            Return _kind
        End Get
        Set(value As SchemeKind)
            If value <> _kind Then
                If value = SchemeKind.Custom Then
                    Dim Custom(3) As Color?
                    ' PrimaryNow and the loop run before _kind changes, so every shade is taken
                    ' under the old kind's rules. Assigning _kind first would make Shade read the
                    ' still-empty custom bases.
                    Dim PrimaryNow As Color = Shade(SchemeSlot.Primary, 0)
                    For Each Slot As SchemeSlot In [Enum].GetValues(GetType(SchemeSlot))
                        'Save defined colors instead
                        Dim ThisColor As Color = Shade(Slot, 0)
                        ' Only slots whose colour differs from the primary are stored, so slots
                        ' that merely echoed the primary stay derived and keep following it.
                        If Slot = SchemeSlot.Primary OrElse ThisColor.ToArgb <> PrimaryNow.ToArgb Then
                            Custom(Slot) = ThisColor
                        End If
                    Next
                    _bases = Custom
                    _kind = value
                ElseIf _kind = SchemeKind.Custom Then
                    _bases = New Color?(3) {}
                    _kind = value
                    ' Leaving Custom drops every stored colour and resets Angle to the new kind's
                    ' default; switching between other kinds keeps the current Angle.
                    Angle = DefaultAngle(value)
                Else
                    _kind = value
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The hue of the primary color of this scheme, measured in degrees.
    ''' </summary>
    Public Property Hue As Double
    Get
      Return _hue
    End Get
    Set
      _hue = ColorScheme.Wrap(Value)
      RebuildPrimary()
    End Set
  End Property
    ''' <summary>
    ''' Applies a changed primary hue, saturation, or lightness to the stored primary color of a custom scheme.
    ''' </summary>
    Private Sub RebuildPrimary()
        If _kind = SchemeKind.Custom AndAlso _bases(0) IsNot Nothing Then
            ' Keeps a stored primary in step with changed Hue, Saturation or Lightness; an unset
            ' primary stays derived.
            _bases(0) = SuperColors.FromHSL(New HslColor(_hue, _saturation, _lightness), Nothing)
        End If
    End Sub
    ''' <summary>
    ''' How many degrees apart other colors are from the primary.
    ''' </summary>
    Public Property Angle As Double
  ''' <summary>
  ''' The saturation of the primary color of this scheme, ranging from 0 meaning gray to 1 being maximum saturation. Other colors may have different values.
  ''' </summary>
  Public Property Saturation As Double
    Get
      Return _saturation
    End Get
    Set
      _saturation = Clamp(Value)
      RebuildPrimary()
    End Set
  End Property
  ''' <summary>
  ''' The lightness of the primary color of this scheme, ranging from 0 meaning black to 1 meaning white. Other colors may have different values.
  ''' </summary>
  Public Property Lightness As Double
    Get
      Return _lightness
    End Get
    Set
      _lightness = Clamp(Value)
      RebuildPrimary()
    End Set
  End Property
  ''' <summary>
  ''' Creates a default anonymous color scheme.
  ''' </summary>
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Creates a scheme with Lightness, Saturation, and Angle initialized to the values of the NewKind.
  ''' </summary>
  ''' <param name="NewKind">One of the known kinds.</param>
  ''' <param name="NewHue">The primary hue of this scheme.</param>
  Public Sub New(NewKind As SchemeKind, NewHue As Double)
    Hue = NewHue
    ' Hue is set before Kind so that a switch to Custom snapshots the requested hue.
    Kind = NewKind
    Angle = DefaultAngle(NewKind)
    ' For a custom scheme only the primary is kept; the others stay derived.
    OnlyPrimary()
  End Sub
  ''' <summary>
  ''' Creates a scheme with Lightness, and Saturation initialized to the values of the NewKind.
  ''' </summary>
  ''' <param name="NewKind">One of the known kinds, other than Custom.</param>
  ''' <param name="NewHue">The primary hue of this scheme.</param>
  ''' <param name="NewAngle">The distance between the hue of the primary color and adjacent hues.</param>
  Public Sub New(NewKind As SchemeKind, NewHue As Double, NewAngle As Double)
    Hue = NewHue
    Kind = NewKind
    Angle = NewAngle
    OnlyPrimary()
  End Sub

  Private Sub OnlyPrimary()
    If _kind = SchemeKind.Custom Then
      _bases(1) = Nothing
      _bases(2) = Nothing
      _bases(3) = Nothing
    End If
  End Sub
  ''' <summary>
  ''' The default angle to use on colors an angle are associated with.
  ''' </summary>
  ''' <param name="Kind">One of the known kinds.</param>
  ''' <returns>30 for Adjacent, 60 for Triadic, 90 for Tetradic, else zero.</returns>
  Public Shared Function DefaultAngle(Kind As SchemeKind) As Double
    Select Case Kind
      Case SchemeKind.Adjacent : Return 30.0
      Case SchemeKind.Triadic : Return 60.0
      Case SchemeKind.Tetradic : Return 90.0
      Case Else
        Return 0
    End Select
  End Function
  ''' <summary>
  ''' Gets whether a slot has a hue of its own in this scheme.
  ''' </summary>
  ''' <param name="Slot">The desired slot.</param>
  ''' <returns>True for the primary, for the slots the Kind gives a hue of their own, for custom slots with a base color, and for any slot of other kinds.</returns>
  Public Function IsOwn(Slot As SchemeSlot) As Boolean
    If Slot = SchemeSlot.Primary Then Return True
    Select Case Kind
      Case SchemeKind.Custom : Return _bases(Slot) IsNot Nothing
      Case SchemeKind.Monochromatic : Return False
      Case SchemeKind.Adjacent : Return Slot = SchemeSlot.Secondary OrElse Slot = SchemeSlot.Tertiary
      Case SchemeKind.Complementary : Return Slot = SchemeSlot.Complement
      Case SchemeKind.Triadic : Return Slot = SchemeSlot.Secondary OrElse Slot = SchemeSlot.Tertiary
      Case Else
        ' Tetradic and any other kind not listed give every slot its own hue.
        Return True  'Unknown, treat all as own
    End Select
  End Function
  ''' <summary>
  ''' Gets the hue of a given slot.
  ''' </summary>
  ''' <param name="Slot">The desired slot.</param>
  ''' <returns>For custom colors, the hue of the color in the slot. The determined hue of Shade otherwise. Regardless of Lightness or Saturation.</returns>
  Public Function HueOf(Slot As SchemeSlot) As Double
    If _kind = SchemeKind.Custom Then
      'BaseHsl resorts to the primary when a slot has no base.
      Return Wrap(BaseHsl(Slot).H)
    Else
      Return Wrap(RawHue(Slot, 0))
    End If
  End Function
  ''' <summary>
  ''' Gets the actual base color of a slot in a custom scheme, or Nothing if it has none.
  ''' </summary>
  Public Function BaseOf(Slot As SchemeSlot) As Color?
    If _kind <> SchemeKind.Custom Then Return Nothing
    Return _bases(Slot)
  End Function
  ''' <summary>
  ''' Stores a color in a slot of a custom scheme, or clears it.
  ''' </summary>
  ''' <param name="NewBase">The color. Or Nothing to desire the color be derived rather than stored.</param>
  Public Sub SetBase(Slot As SchemeSlot, NewBase As Color?)
    If _kind <> SchemeKind.Custom Then Throw New InvalidOperationException("Only a Custom scheme has base colors.")
    If NewBase IsNot Nothing Then
      ' Alpha is forced to 255, so stored colours are always opaque.
      _bases(Slot) = Color.FromArgb(255, NewBase.Value.R, NewBase.Value.G, NewBase.Value.B)
      If Slot = SchemeSlot.Primary Then
        Dim Hsl As HslColor = SuperColors.ToHSL(_bases(0).Value)
        ' The fields are written directly rather than through the properties, so RebuildPrimary
        ' does not replace the exact stored colour with an HSL round trip.
        _saturation = ColorScheme.Clamp(Hsl.S)
        _lightness = ColorScheme.Clamp(Hsl.L)
        ' A gray has no meaningful hue, so the previous hue is kept for later shades and tones.
        If Hsl.S > 0 Then _hue = ColorScheme.Wrap(Hsl.H)  'Gray keeps the hue
      End If
    ElseIf Slot <> SchemeSlot.Primary Then
      ' Clearing the primary is ignored, because every derived slot falls back to it.
      _bases(Slot) = Nothing  'Can't have a cleared primary
    End If
  End Sub
  ''' <summary>
  ''' Calculates the base color of a slot in a custom scheme.
  ''' </summary>
  Private Function BaseHsl(Slot As SchemeSlot) As HslColor
    Dim StoredColor As Color? = _bases(Slot)
    If Slot = SchemeSlot.Primary OrElse StoredColor Is Nothing Then Return New HslColor(_hue, _saturation, _lightness)
    Return SuperColors.ToHSL(StoredColor.Value)
  End Function
  ''' <summary>
  ''' Calculates a possibly off hue. May be negative or exceed 360 degrees.
  ''' </summary>
  ''' <param name="Depth">Limits the amount of recursions. Raw of self for over 4.</param>
  Private Function RawHue(Slot As SchemeSlot, Depth As Integer) As Double
    ' Depth stops chains of slots that refer to other slots; past 4 steps the primary hue is used.
    If Slot = SchemeSlot.Primary OrElse Depth > 4 Then Return Hue
    Select Case Kind
      Case SchemeKind.Monochromatic : Return Hue
      Case SchemeKind.Adjacent
        If Slot = SchemeSlot.Secondary Then Return Hue + Angle
        If Slot = SchemeSlot.Tertiary Then Return Hue - Angle
        Return RawHue(SchemeSlot.Primary, Depth + 1)
      Case SchemeKind.Complementary
        If Slot = SchemeSlot.Complement Then Return Hue + 180.0
        If Slot = SchemeSlot.Tertiary Then Return RawHue(SchemeSlot.Complement, Depth + 1)
        Return RawHue(SchemeSlot.Primary, Depth + 1)
      Case SchemeKind.Triadic
        ' Triadic hues sit either side of the opposite hue, e.g. hue 0 with angle 60 gives 120 and
        ' 240.
        If Slot = SchemeSlot.Secondary Then Return Hue + 180.0 - Angle
        If Slot = SchemeSlot.Tertiary Then Return Hue + 180.0 + Angle
        Return RawHue(SchemeSlot.Secondary, Depth + 1)
      Case Else 'Other kinds shift the primary's hue, allowing an unwrapped hue.
        If Slot = SchemeSlot.Secondary Then Return Hue + Angle
        If Slot = SchemeSlot.Complement Then Return Hue + 180.0
        ' For hue 0 with angle 90 this gives 90 for the secondary, 180 for the complement and 270
        ' for the tertiary.
        Return Hue + 180.0 + Angle
    End Select
  End Function

  Public Function Shade(Slot As SchemeSlot, Index As Integer) As Color
    If Index < 0 OrElse Index > 4 Then Throw New ArgumentOutOfRangeException("Index", "A shade is numbered 0 to 4.")
    'For custom schemes, slots without a color resort to the primary. 
    Dim Sat As Double = Me.Saturation
    Dim Lum As Double = Me.Lightness
    If _kind = SchemeKind.Custom Then
      Dim storedColor As Color? = _bases(Slot)
      ' A slot without its own colour borrows the primary's stored colour; if the primary has none
      ' either, the scheme's own saturation and lightness are used.
      If storedColor Is Nothing Then storedColor = _bases(SchemeSlot.Primary)
      If storedColor IsNot Nothing Then
        'A set color is shown as it is
        If Index = 0 Then Return storedColor.Value
        'A derived shade is shown from a derived base
        Dim Base As HslColor = BaseHsl(Slot)
        Sat = Base.S
        Lum = Base.L
      End If
    End If
    'Scale the added saturation with the saturation, with a threshold at 0.15.
    Dim SaturationScale As Double = Math.Min(1.0, Sat / 0.15)
    Dim Saturation As Double, Lightness As Double
    Select Case Index
      Case 0
        Saturation = Sat
        Lightness = Lum
      Case 1
        'Significantly lighter
        Saturation = Sat
        ' With the default Lum 0.45, index 1 gives 0.758, index 2 0.604, index 3 0.207 and index 4
        ' 0.099; each stays within 0 to 1 when Lum does.
        Lightness = Lum + (1.0 - Lum) * 0.56
      Case 2
        'Slightly less saturated, slightly lighter
        Saturation = Sat * 0.9
        Lightness = Lum + (1.0 - Lum) * 0.28
      Case 3
        'More saturated, about half as light, less so for a grayish color
        Saturation = Sat + (1.0 - Sat) * 0.75 * SaturationScale
        Lightness = Lum * 0.46
      Case Else
        'Much more saturated, a fifth as light, less so for a grayish color
        Saturation = Sat + (1.0 - Sat) * 0.9 * SaturationScale
        Lightness = Lum * 0.22
    End Select
    Dim NewHsl As New HslColor(HueOf(Slot), Saturation, Lightness)
    Return SuperColors.FromHSL(NewHsl, Nothing)
  End Function
  ''' <summary>
  ''' Derives a color of a specified lightness.
  ''' </summary>
  ''' <param name="ToneLightness">The lightness of the new color.</param>
  ''' <param name="ToneSaturation">The saturation of the tone, or a negative value to use the saturation of the color in the slot.</param>
  Public Function Tone(Slot As SchemeSlot, ToneLightness As Double, Optional ToneSaturation As Double = -1) As Color
    Dim Saturation As Double
    ' A negative value, including the default -1, selects the slot's own saturation.
    Saturation = If(ToneSaturation < 0.0,
                    If(_kind = SchemeKind.Custom, BaseHsl(Slot).S, Me.Saturation),
                    ToneSaturation)
    Return SuperColors.FromHSL(New HslColor(HueOf(Slot), Saturation, ToneLightness), Nothing)
  End Function
  ''' <summary>
  ''' Tries to find a shade that contrasts against a specified color.
  ''' </summary>
  ''' <param name="Slot">The desired slot.</param>
  ''' <param name="Against">The color to make Slot readable against.</param>
  ''' <param name="Minimum">The minimum ratio between the two luminances. A ratio often used by accessibility checks is 4.5</param>
  ''' <returns>The shade with the best contrast if it passes the minimum, otherwise black or white, whichever contrasts more.</returns>
  Public Function Readable(Slot As SchemeSlot, Against As Color, Optional Minimum As Double = 4.5) As Color
    Dim Ratio As Double = 0.0
    Dim Result As Color = Color.Empty
    For I As Integer = 0 To 4
      Dim Candidate As Color = Me.Shade(Slot, I)
      Dim Contrast As Double = SuperColors.ContrastRatio(Candidate, Against)
      ' Strictly greater keeps the earlier, lighter shade when two shades tie.
      If Contrast > Ratio Then
        Result = Candidate
        Ratio = Contrast
      End If
    Next
    If Ratio >= Minimum Then
      Return Result
    End If
    ' When black and white contrast equally, black is chosen.
    Return If(SuperColors.ContrastRatio(Color.Black, Against) >= SuperColors.ContrastRatio(Color.White, Against), Color.Black, Color.White)
  End Function
  ''' <summary>
  ''' Composes the name of a color shade of this kind.
  ''' </summary>
  ''' <param name="Slot">Which base color this shade corresponds to.</param>
  ''' <param name="Index">A number from 0 to 4.</param>
  ''' <returns>The slot name followed by the index, for example "Secondary1".</returns>
  Public Shared Function ShadeName(Slot As SchemeSlot, Index As Integer) As String
    ' Invariant culture keeps the digit ASCII whatever the current culture is.
    Return Slot.ToString & Index.ToString(Globalization.CultureInfo.InvariantCulture)
  End Function
  ''' <summary>
  ''' Duplicates this scheme.
  ''' </summary>
  ''' <returns>A new instance.</returns>
  Public Function Clone() As ColorScheme
    Dim Copy As ColorScheme = DirectCast(Me.MemberwiseClone(), ColorScheme)
    ' MemberwiseClone would share the base array; a copied array keeps one scheme's SetBase from
    ' changing the other.
    Copy._bases = DirectCast(_bases.Clone(), Color?())
    Return Copy
  End Function
  ''' <summary>
  ''' Creates a custom scheme.
  ''' </summary>
  ''' <param name="Picture">Will retrieve up to four peak colors of the image. Slots without an obtained color have no base; if there are none, the primary keeps the default color.</param>
  ''' <returns>A new custom scheme.</returns>
  Public Shared Function FromImage(Picture As Bitmap) As ColorScheme
    If Picture Is Nothing Then Throw New ArgumentNullException(NameOf(Picture))
    Dim Peaks As List(Of Color) = ImageColors.Peaks(Picture, 4)
    ' Switching a fresh scheme to Custom stores only its default primary, since every
    ' monochromatic slot matches it.
    Dim NewColorScheme As New ColorScheme With {.Kind = SchemeKind.Custom}
    ' With zero peaks this loop runs from 0 to -1 and sets nothing.
    For I As Integer = 0 To Math.Min(3, Peaks.Count - 1)
      NewColorScheme.SetBase(CType(I, SchemeSlot), Peaks(I))
    Next
    ' Slots past the obtained peaks are cleared; starting at 1 keeps the primary. With no peaks
    ' the primary keeps the colour stored when the kind became Custom.
    For I As Integer = Math.Max(1, Peaks.Count) To 3 : NewColorScheme.SetBase(CType(I, SchemeSlot), Nothing) : Next
    Return NewColorScheme
  End Function
  ''' <summary>
  ''' Compares two scheme by their kind and Angle, Hue, Lightness, and Saturation or base colors in case of custom.
  ''' </summary>
  Public Overloads Function Equals(Other As ColorScheme) As Boolean Implements IEquatable(Of ColorScheme).Equals
    If Other Is Nothing OrElse Me.Kind <> Other.Kind Then Return False
    If Kind = SchemeKind.Custom Then
      For I As Integer = 0 To 3
        ' For custom schemes the stored colours alone decide equality; Angle is not compared.
        If Not Nullable.Equals(_bases(I), Other._bases(I)) Then Return False
      Next
      Return True
    Else
      ' Doubles are compared within a tolerance of 0.000001, so tiny arithmetic drift still counts
      ' as equal.
      Return Math.Abs(Hue - Other.Hue) < 0.000001 AndAlso Math.Abs(Angle - Other.Angle) < 0.000001 AndAlso Math.Abs(Saturation - Other.Saturation) < 0.000001 AndAlso Math.Abs(Lightness - Other.Lightness) < 0.000001
    End If
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    Return Equals(TryCast(obj, ColorScheme))
  End Function

  Public Overrides Function GetHashCode() As Integer
    If Kind = SchemeKind.Custom Then
      Return HashCode.Combine(Kind, _bases(0), _bases(1), _bases(2), _bases(3))
    Else
      ' Equals compares the doubles within a tolerance, so only the kind is hashed to keep equal schemes hashing alike.
      Return HashCode.Combine(Kind)
    End If
  End Function
  ''' <summary>
  ''' Composes the kind followed by Hue and Angle in degrees.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Kind.ToString & " hue " & Hue.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & ", angle " & Angle.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
  End Function

  Private Shared Function Wrap(Degrees As Double) As Double
    ' VB Mod keeps the sign of the dividend, so -30 gives -30 here and 330 after the next line.
    Dim Result As Double = Degrees Mod 360
    If Result < 0.0 Then Result += 360
    Return Result
  End Function

  Private Shared Function Clamp(Value As Double) As Double
    Return If(Value < 0.0, 0.0, If(Value > 1.0, 1.0, Value))
  End Function

End Class
