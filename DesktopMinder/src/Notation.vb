Imports FenreVel

''' <summary>Notes spelled by the key signature — the signature's letters, a pitch read against it, and pitches moved by so many steps — so every view spells a note the one way, here and not scattered through each view.</summary>
Public NotInheritable Class Notation

    Private Sub New()
    End Sub

    ''' <summary>The letters raised by sharps, in the order the signature adds them.</summary>
    Private Shared ReadOnly SharpOrder As Integer() = {3, 0, 4, 1, 5, 2, 6}

    ''' <summary>The letters lowered by flats, in the order the signature adds them.</summary>
    Private Shared ReadOnly FlatOrder As Integer() = {6, 2, 5, 1, 4, 0, 3}

    ''' <summary>The letters a key signature of so many sharps — flats when minus — raises or lowers.</summary>
    Public Shared Function SignatureLetters(Sharps As Integer) As Integer()
        If Sharps > 0 Then
            ' More than seven sharps still gives only the seven letters; the same cap holds for
            ' flats below.
            Return SharpOrder.Take(Math.Min(7, Sharps)).ToArray()
        ElseIf Sharps < 0 Then
            Return FlatOrder.Take(Math.Min(7, -Sharps)).ToArray()
        End If
        Return Array.Empty(Of Integer)()
    End Function

    ''' <summary>The raise — one sharp, minus one flat — a letter carries in a key with so many sharps.</summary>
    Public Shared Function KeyAlter(Sharps As Integer, Letter As Integer) As Integer
        If Sharps > 0 Then
            ' Array.IndexOf returns -1 for a letter not in the order, which would pass the first
            ' test on its own, so the second test keeps such a letter unraised.
            Return If(Array.IndexOf(SharpOrder, Letter) < Math.Min(7, Sharps) AndAlso Array.IndexOf(SharpOrder, Letter) >= 0, 1, 0)
        ElseIf Sharps < 0 Then
            Return If(Array.IndexOf(FlatOrder, Letter) < Math.Min(7, -Sharps) AndAlso Array.IndexOf(FlatOrder, Letter) >= 0, -1, 0)
        End If
        Return 0
    End Function

    ''' <summary>The pitch classes of the natural letters C to B.</summary>
    Private Shared ReadOnly Naturals As Integer() = {0, 2, 4, 5, 7, 9, 11}

    ''' <summary>The letter and raise a pitch reads as in a key signature of so many sharps — so a G reads back as its own letter G and not as an F double-sharp.</summary>
    Public Shared Function Spell(Pitch As Integer, Sharps As Integer) As Spelling
        ' VB's Mod keeps the sign of the pitch, so -1 Mod 12 is -1; adding 12 and taking Mod again
        ' gives 11.
        Dim Chroma As Integer = ((Pitch Mod 12) + 12) Mod 12
        ' The key's own spellings are tried first, so a note in the key takes the key's raise.
        For Letter As Integer = 0 To 6
            Dim Raise As Integer = KeyAlter(Sharps, Letter)
            ' Wraps a raised B or a lowered C: with seven flats, C carries -1, and 0 - 1 wraps to
            ' 11, so pitch class 11 reads as C flat.
            If ((Naturals(Letter) + Raise) Mod 12 + 12) Mod 12 = Chroma Then Return Made(Pitch, Letter, Raise)
        Next
        ' Off the key, a natural pitch reads as its plain letter.
        Dim Plain As Integer = Array.IndexOf(Naturals, Chroma)
        If Plain >= 0 Then Return Made(Pitch, Plain, 0)
        ' Every black key sits one above a natural, so Chroma - 1 always finds a letter; chroma 1
        ' reads as C sharp.
        If Sharps >= 0 Then Return Made(Pitch, Array.IndexOf(Naturals, Chroma - 1), 1)
        ' In flat keys a black key reads as the natural above lowered; chroma 10 reads as B flat.
        Return Made(Pitch, Array.IndexOf(Naturals, (Chroma + 1) Mod 12), -1)
    End Function

    Private Shared Function Made(Pitch As Integer, Letter As Integer, Alter As Integer) As Spelling
        ' The octave is taken from the letter's natural pitch, so a B sharp at pitch 72 gets
        ' floor(71 / 12) - 1 = 4 and stays in the B's octave; pitch 60 gets octave 4.
        Return New Spelling With {.Letter = Letter, .Alter = Alter, .Octave = CInt(Math.Floor((Pitch - Alter) / 12.0)) - 1}
    End Function

    ''' <summary>The pitch as many steps higher — the nearest key note ahead, so five steps of a G is the next D — or lower when minus, stopping at the score's range.</summary>
    Public Shared Function StepPitch(Pitch As Integer, Sharps As Integer, Steps As Integer) As Integer
        ' No steps returns the pitch as it is, even when it lies off the key.
        If Steps = 0 Then Return Pitch
        Dim Position As Integer = Spell(Pitch, Sharps).Position + Steps
        ' Position is read as seven letters to the octave, and the double Mod keeps the letter 0
        ' to 6 for negative positions.
        Dim Letter As Integer = ((Position Mod 7) + 7) Mod 7
        ' The result always takes the key's raise for its letter and is clamped to 0 to 127;
        ' Position 30 in C is letter 2, octave 4, pitch 5 * 12 + 4 = 64.
        Return Math.Max(0, Math.Min(127, ((CInt(Math.Floor(Position / 7.0)) + 1) * 12) + Naturals(Letter) + KeyAlter(Sharps, Letter)))
    End Function

End Class

''' <summary>Snaps ticks to a straight grid of four to the beat, or of three where the notes played in that beat land truer on the triplet.</summary>
Public NotInheritable Class Quantizer

    Private ReadOnly Ppq As Integer

    ''' <summary>
    ''' Holds beat indexes (Tick \ Ppq), not ticks.
    ''' </summary>
    Private ReadOnly Threes As New HashSet(Of Long)

    Public Sub New(Ticks As IEnumerable(Of Long), TicksPerBeat As Integer)
        ' At least one, so the divisions below never divide by zero.
        Ppq = Math.Max(1, TicksPerBeat)
        'Beats ruled in three parts when the notes land truer on the triplet than on the straight are read from what was played, not stamped on the score
        Dim Straight As New Dictionary(Of Long, Double)
        Dim Triplet As New Dictionary(Of Long, Double)
        ' No ticks leaves every beat straight.
        For Each Tick As Long In If(Ticks, [Enumerable].Empty(Of Long))
            Dim Beat As Long = Tick \ Ppq
            Dim Into As Double = Tick - (Beat * Ppq)
            ' With Ppq 480, a tick 160 into the beat misses the straight 120 grid by 40 and the
            ' triplet 160 grid by 0.
            Straight(Beat) = If(Straight.ContainsKey(Beat), Straight(Beat), 0.0) + Miss(Into, Ppq / 4.0)
            Triplet(Beat) = If(Triplet.ContainsKey(Beat), Triplet(Beat), 0.0) + Miss(Into, Ppq / 3.0)
        Next
        For Each Beat As Long In Straight.Keys
            ' Triplet always has the beat, since both totals are filled together; the small margin
            ' keeps a tie straight.
            If Triplet(Beat) + 0.000001 < Straight(Beat) Then Threes.Add(Beat)
        Next
    End Sub

    Private Shared Function Miss(Into As Double, Grid As Double) As Double
        Return Math.Abs(Into - (Math.Round(Into / Grid, MidpointRounding.AwayFromZero) * Grid))
    End Function

    ''' <summary>True when the beat the tick falls in is ruled in three parts rather than four.</summary>
    Public Function IsTriplet(Tick As Long) As Boolean
        Return Threes.Contains(Tick \ Ppq)
    End Function

    ''' <summary>The smallest step in ticks — a sixteenth in a straight beat, a triplet's when the beat is ruled in three.</summary>
    Public Function [Step](Tick As Long) As Long
        ' A Ppq of 1 would round the step to 0; the floor of 1 keeps it moving.
        Return Math.Max(1L, CLng(Math.Round(If(IsTriplet(Tick), Ppq / 3.0, Ppq / 4.0))))
    End Function

    ''' <summary>The tick rounded to the nearest step within its own beat, on the grid that beat is ruled in.</summary>
    Public Function Snap(Tick As Long) As Long
        Dim Beat As Long = Tick \ Ppq
        Dim Grid As Double = If(Threes.Contains(Beat), Ppq / 3.0, Ppq / 4.0)
        Dim Into As Double = Tick - (Beat * Ppq)
        ' A tick late in its beat can land on the next beat's start: 470 with Ppq 480 rounds to 4
        ' * 120 = 480.
        Return (Beat * Ppq) + CLng(Math.Round(Math.Round(Into / Grid, MidpointRounding.AwayFromZero) * Grid))
    End Function

End Class
