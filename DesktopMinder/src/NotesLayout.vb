Imports FenreVel

''' <summary>
''' The staff plan for a whole score.  It decides how channels become parts
''' and staves, where the bars fall, and how every note sits on the beats.
''' </summary>
Public NotInheritable Class NotesLayout
    Public ReadOnly Parts As New List(Of NotesPart)
    Public ReadOnly Bars As New List(Of NotesBar)

    ''' <summary>
    ''' The key signature from each tick on — sharps positive, flats negative.
    ''' </summary>
    Public ReadOnly Keys As New List(Of KeyValuePair(Of Long, Integer))

    ''' <summary>The score's division, in ticks per quarter note.</summary>
    Public Ppq As Integer = 480

    Public ReadOnly Property Finish As Long
        Get
            Return If(Bars.Count = 0, 0L, Bars(Bars.Count - 1).Finish)
        End Get
    End Property

    ''' <summary>
    ''' The valid note values for the score's division: whole to 32nd notes,
    ''' dotted ones (half again) down to the 16th, and triplets (two thirds)
    ''' from the quarter to the 16th, each where it comes out in whole ticks.
    ''' Longest first.
    ''' </summary>
    Friend Function Values() As List(Of NoteValue)
        ' The list is cached on first use, so Ppq must be final before the first call to Values or
        ' Cut.
        If Values_ IsNot Nothing Then Return Values_
        Dim L As New List(Of NoteValue)
        For Each Rung In {1, 2, 4, 8, 16, 32}
            ' A rung is left out when it does not come out in whole ticks. At Ppq 480 the rungs
            ' are 1920, 960, 480, 240, 120 and 60, with triplets of 320, 160 and 80.
            If (4L * Ppq) Mod Rung <> 0 Then Continue For
            Dim A As Long = 4L * Ppq \ Rung
            L.Add(New NoteValue With {.Ticks = A, .Kind = Rung})
            If Rung <= 16 AndAlso (A * 3) Mod 2 = 0 Then L.Add(New NoteValue With {.Ticks = A * 3 \ 2, .Kind = Rung, .Dotted = True})
            If Rung >= 4 AndAlso Rung <= 16 AndAlso (A * 2) Mod 3 = 0 Then L.Add(New NoteValue With {.Ticks = A * 2 \ 3, .Kind = Rung, .Triplet = True})
        Next
        ' On equal ticks the plain or dotted value comes before the triplet, and Cut takes the
        ' first that fits.
        Values_ = L.OrderByDescending(Function(V) V.Ticks).ThenBy(Function(V) If(V.Triplet, 1, 0)).ToList()
        Return Values_
    End Function

    Private Values_ As List(Of NoteValue)

    ''' <summary>Cuts the span from From to Upto into note values that keep to bars and beats.</summary>
    Public Function Cut(From As Long, Upto As Long) As List(Of (Tick As Long, Value As NoteValue))
        Dim L As New List(Of (Tick As Long, Value As NoteValue))
        Dim T As Long = From, Spin As Integer = 0
        ' The spin count bounds the loop if T ever fails to move.
        While T < Upto AndAlso Spin < 100000
            Spin += 1
            Dim B As NotesBar = BarAt(T)
            Dim M As Long = Upto
            ' Past the last bar BarAt gives the last bar, whose end is then behind T, so only the
            ' beat limits the piece.
            If B.Finish > T Then M = Math.Min(M, B.Finish)
            Dim Away As Long = T - B.Start
            ' Off the beat, a piece ends at the next beat so no value crosses a beat; on the beat
            ' it may run to the bar's end. With Ppq 480 in 4/4, Cut(240, 1920) gives an eighth at
            ' 240 and a dotted half at 480.
            If Away Mod B.BeatTicks <> 0 Then M = Math.Min(M, B.Start + (Away \ B.BeatTicks + 1) * B.BeatTicks)
            Dim P As Long = M - T
            Dim V As NoteValue = Values().FirstOrDefault(Function(W) W.Ticks <= P)
            ' A remainder shorter than every value (say 30 ticks when the shortest is 60) is
            ' skipped with no sign, so the list can leave gaps.
            If V.Ticks <= 0 Then
                T = M
            Else
                L.Add((T, V))
                T += V.Ticks
            End If
        End While
        Return L
    End Function

    ''' <summary>The key signature in force at Tick.</summary>
    Public Function KeyAt(Tick As Long) As Integer
        Dim S As Integer = 0
        For Each K In Keys
            ' Keys is in tick order; before the first entry there are no sharps or flats.
            If K.Key > Tick Then Exit For
            S = K.Value
        Next
        Return S
    End Function

    ''' <summary>Finds the head with Id, and the part, staff and sign that hold it.</summary>
    Public Function HeadFor(Id As Integer, ByRef Part As NotesPart, ByRef Staff As NotesStaff, ByRef Sign As NotesSign) As NotesHead
        For Each P In Parts
            For Each S In P.Staves
                For Each Si In S.Signs
                    For Each H In Si.Heads
                        If H.Id = Id Then
                            Part = P
                            Staff = S
                            Sign = Si
                            Return H
                        End If
                    Next
                Next
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>The bar the tick is in, or the last one short of the tick.</summary>
    Public Function BarAt(Tick As Long) As NotesBar
        Dim Lo As Integer = 0, Hi As Integer = Bars.Count - 1
        While Lo < Hi
            Dim Mid As Integer = (Lo + Hi + 1) \ 2
            ' Mid is rounded up so Lo always moves. The search finds the last bar starting at or
            ' before Tick and needs at least one bar, sorted by start.
            If Bars(Mid).Start <= Tick Then Lo = Mid Else Hi = Mid - 1
        End While
        Return Bars(Lo)
    End Function

    ''' <summary>
    ''' Lays a whole score out.
    ''' </summary>
    Public Shared Function Build(Score As MidiScore) As NotesLayout
        Dim L As New NotesLayout
        If Score Is Nothing Then
            ' A missing score still gets one bar, since BarAt and Finish need one.
            L.Bars.Add(New NotesBar With {.Start = 0, .Finish = 1920, .Numerator = 4, .Denominator = 4, .BeatTicks = 480})
            Return L
        End If

        ' At least 1, since Values and MakeBars divide by it.
        L.Ppq = Math.Max(1, Score.Ppq)
        For Each C In Score.Conductor.Items.Where(Function(I) I.Kind = MidiItemKind.KeySignature).OrderBy(Function(I) I.Tick).ThenBy(Function(I) I.Id)
            Dim S As Integer = Math.Max(-7, Math.Min(7, C.Sharps))
            ' Of two keys at one tick, the later by Id replaces the earlier.
            If L.Keys.Count > 0 AndAlso L.Keys(L.Keys.Count - 1).Key = C.Tick Then L.Keys.RemoveAt(L.Keys.Count - 1)
            L.Keys.Add(New KeyValuePair(Of Long, Integer)(C.Tick, S))
        Next

        ' Each channel with notes becomes a part.
        Dim Players As New List(Of (Channel As Integer, Notes As List(Of MidiItem), Quantizer As Quantizer))
        Dim UpperEnd As Long = 0
        For Each Channel In Score.Channels()
            Dim Notes As List(Of MidiItem) = Score.TrackFor(Channel, True).Notes().ToList()
            If Notes.Count = 0 Then Continue For

            ' One quantizer per channel, fed every note's start and end.
            Dim Points As New List(Of Long)
            For Each N In Notes
                Points.Add(N.Tick)
                ' A zero or negative length counts as one tick.
                Points.Add(N.Tick + Math.Max(1L, N.Length))
            Next
            Dim Q As New Quantizer(Points, L.Ppq)
            For Each N In Notes
                ' The later of the snapped end and the snapped start plus a step, matching the
                ' fallback in Write, so the bars reach every note.
                UpperEnd = Math.Max(UpperEnd, Math.Max(Q.Snap(N.Tick + Math.Max(1L, N.Length)), Q.Snap(N.Tick) + Q.Step(N.Tick)))
            Next
            Players.Add((Channel, Notes, Q))
        Next

        ' Lay the bars once, by the longest part; shorter parts end short.
        L.MakeBars(Score.Meters(), Math.Max(1L, UpperEnd))

        For Each Player In Players
            Dim P As New NotesPart With {.Channel = Player.Channel, .Kind = StaffFor(Player.Channel, Player.Notes.Select(Function(N) N.Number))}
            Dim Track As MidiTrack = Score.TrackFor(Player.Channel, False)
            Dim TrackName As String = If(Track Is Nothing, "", Track.Name)
            ' The track name is added in brackets only when it is set and differs from the
            ' instrument.
            P.Name = CStr(Player.Channel) & "  " & Score.Instrument(Player.Channel) & If(TrackName <> "" AndAlso TrackName <> Score.Instrument(Player.Channel), " (" & TrackName & ")", "")
            Select Case P.Kind
                Case StaffKind.Grand
                    ' Middle C (60) and above go on the treble staff, the rest on the bass.
                    P.Staves.Add(L.Write(ClefKind.Treble, Player.Notes.Where(Function(N) N.Number >= 60).ToList(), Player.Quantizer))
                    P.Staves.Add(L.Write(ClefKind.Bass, Player.Notes.Where(Function(N) N.Number < 60).ToList(), Player.Quantizer))
                Case StaffKind.Bass
                    P.Staves.Add(L.Write(ClefKind.Bass, Player.Notes, Player.Quantizer))
                Case StaffKind.Percussion
                    P.Staves.Add(L.Write(ClefKind.Percussion, Player.Notes, Player.Quantizer))
                Case Else
                    P.Staves.Add(L.Write(ClefKind.Treble, Player.Notes, Player.Quantizer))
            End Select
            L.Parts.Add(P)
        Next
        Return L
    End Function

    ''' <summary>Lays the bars from the meters up to Upto; with no bar laid,
    ''' one bar of the first meter (or of 4/4) stands alone.</summary>
    Friend Sub MakeBars(Meters As List(Of MidiMeter), Upto As Long)
        Bars.Clear()
        For I As Integer = 0 To Meters.Count - 1
            Dim M As MidiMeter = Meters(I)
            ' A bar cut short by the next meter ends at that meter's tick.
            Dim Limit As Long = If(I + 1 < Meters.Count, Meters(I + 1).Tick, Long.MaxValue)
            ' At Ppq 480, 6/8 gives a beat of 240 and a bar of 1440.
            Dim Beat As Long = Math.Max(1L, Ppq * 4L \ M.Denominator)
            Dim Length As Long = Beat * M.Numerator
            Dim T As Long = M.Tick
            While T < Limit AndAlso T < Upto
                Bars.Add(New NotesBar With {.Start = T, .Finish = Math.Min(T + Length, Limit), .Numerator = M.Numerator, .Denominator = M.Denominator, .BeatTicks = Beat})
                T += Length
            End While
            ' The last bar is not clipped to Upto, so it ends full.
            If T >= Upto Then Exit For
        Next
        ' Also taken when Upto falls at or before the first meter's tick.
        If Bars.Count = 0 Then
            Dim First As MidiMeter = If(Meters.Count > 0, Meters(0), New MidiMeter(0L, 4, 4))
            Dim FirstBeat As Long = Math.Max(1L, Ppq * 4L \ First.Denominator)
            Bars.Add(New NotesBar With {.Start = 0, .Finish = FirstBeat * First.Numerator, .Numerator = First.Numerator, .Denominator = First.Denominator, .BeatTicks = FirstBeat})
        End If
    End Sub

    ''' <summary>The staff that can carry the channel: drums take the
    ''' percussion staff, a part that stays high the treble clef, one that
    ''' stays low the bass clef, and one that spans both the grand staff.</summary>
    Public Shared Function StaffFor(Channel As Integer, Pitches As IEnumerable(Of Integer)) As StaffKind
        ' Channel 10 is the General MIDI drum channel.
        If Channel = 10 Then Return StaffKind.Percussion
        Dim L As List(Of Integer) = If(Pitches, Enumerable.Empty(Of Integer)()).ToList()
        If L.Count = 0 Then Return StaffKind.Treble
        ' A range inside 55 to 67 passes both tests and gets the treble clef, since that test
        ' comes first.
        If L.Min() >= 55 Then Return StaffKind.Treble
        If L.Max() <= 67 Then Return StaffKind.Bass
        Return StaffKind.Grand
    End Function

    ''' <summary>The head shape and staff line of a note.</summary>
    Public Shared Function Spell(Pitch As Integer, Sharps As Integer) As Spelling
        Return Notation.Spell(Pitch, Sharps)
    End Function

    ''' <summary>The staff position of a drum note.</summary>
    Public Shared Function DrumPosition(Pitch As Integer) As Integer
        Select Case Pitch
            Case 35, 36 : Return 31
            Case 37, 38, 40 : Return 35
            Case 41 : Return 32
            Case 43 : Return 33
            Case 45, 47 : Return 36
            Case 48, 50 : Return 37
            Case 42, 46 : Return 39
            Case 44 : Return 29
            Case 49, 52, 55, 57 : Return 40
            Case 51, 53, 59 : Return 38
            ' Drum pitches not listed take position 34.
            Case Else : Return 34
        End Select
    End Function

    Public Shared Function DrumCross(Pitch As Integer) As Boolean
        Select Case Pitch
            Case 37, 39, 42, 44, 46, 49, 51, 52, 53, 55, 57, 59
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>Writes one voice's notes on one clef: notes struck together
    ''' share a sign, each span is cut into note values tied to one another,
    ''' and the gaps are filled with rests.</summary>
    Friend Function Write(Clef As ClefKind, Notes As List(Of MidiItem), Q As Quantizer) As NotesStaff
        Dim Staff As New NotesStaff With {.Clef = Clef}
        Dim S As New List(Of (Note As MidiItem, A As Long, B As Long))(Notes.Select(Function(N)
                                                                                       Dim A As Long = Q.Snap(N.Tick)
                                                                                       Dim B As Long = Q.Snap(N.Tick + Math.Max(1L, N.Length))
                                                                                       ' An end that snaps onto or before the start lasts
                                                                                       ' one quantizer step, the same span Build counts
                                                                                       ' toward UpperEnd.
                                                                                       If B <= A Then B = A + Q.Step(N.Tick)
                                                                                       Return (N, A, B)
                                                                                   End Function))

        ' Walk the distinct start times in order.
        Dim Times As List(Of Long) = S.Select(Function(P) P.A).Distinct().OrderBy(Function(T) T).ToList()
        Dim Reached As Long = 0
        For I As Integer = 0 To Times.Count - 1
            Dim T As Long = Times(I)
            Dim Play As List(Of (Note As MidiItem, A As Long, B As Long)) = S.Where(Function(P) P.A = T).ToList()

            ' The chord runs to its longest note but stops at the next start, so held notes are
            ' cut short there and a note struck later starts its own sign.
            Dim Upto As Long = Play.Max(Function(P) P.B)
            If I + 1 < Times.Count Then Upto = Math.Min(Upto, Times(I + 1))
            If T > Reached Then Rest(Staff, Reached, T)
            Dim Pieces As List(Of (Tick As Long, Value As NoteValue)) = Cut(T, Upto)
            For J As Integer = 0 To Pieces.Count - 1
                Dim Sign As New NotesSign With {.Tick = Pieces(J).Tick, .Value = Pieces(J).Value}
                ' The heads run from the lowest pitch to the highest.
                For Each P In Play.OrderBy(Function(X) X.Note.Number)
                    ' Every piece but the last is tied to the next.
                    Dim H As New NotesHead With {.Id = P.Note.Id, .Pitch = P.Note.Number, .Velocity = P.Note.Value, .Tied = J < Pieces.Count - 1}
                    If Clef = ClefKind.Percussion Then
                        H.Position = DrumPosition(P.Note.Number)
                        H.Cross = DrumCross(P.Note.Number)
                        ' Drum heads are spelled with no key; their position comes from the drum
                        ' map.
                        H.Spelled = Spell(P.Note.Number, 0)
                    Else
                        ' The key is read at the chord's start, not at each piece.
                        H.Spelled = Spell(P.Note.Number, KeyAt(T))
                        H.Position = H.Spelled.Position
                    End If
                    Sign.Heads.Add(H)
                Next
                Dim H0 As Integer = Sign.Heads.Min(Function(H) H.Position)
                Dim H1 As Integer = Sign.Heads.Max(Function(H) H.Position)
                ' Stems go up when the mid position of the heads lies below the staff middle.
                Sign.StemUp = (H0 + H1) / 2.0 < Staff.Middle
                Staff.Signs.Add(Sign)
            Next

            Reached = Math.Max(Reached, Upto)
        Next
        ' Rests fill the voice to the end of the last bar.
        If Reached < Finish Then Rest(Staff, Reached, Finish)
        ' Runs once every sign is in place, since it walks the signs in tick order and checks ties
        ' against the sign before.
        Accidentals(Staff)

        Dim Heads As List(Of NotesHead) = Staff.Signs.SelectMany(Function(Si As NotesSign) Si.Heads).ToList()
        ' The range always covers the staff's own lines.
        Staff.Lowest = If(Heads.Count = 0, Staff.Bottom, Math.Min(Staff.Bottom, Heads.Min(Function(H) H.Position)))
        Staff.Highest = If(Heads.Count = 0, Staff.Top, Math.Max(Staff.Top, Heads.Max(Function(H) H.Position)))
        Return Staff
    End Function

    ''' <summary>Lays a voice's rests from From to Upto, bar by bar, so every
    ''' bar the voice touches is full.</summary>
    Private Sub Rest(Staff As NotesStaff, From As Long, Upto As Long)
        Dim At As Long = From
        While At < Upto
            Dim B As NotesBar = BarAt(At)
            ' Past the last bar no rests are laid.
            If B.Finish <= At Then Exit While
            Dim E As Long = Math.Min(Upto, B.Finish)
            ' Only a rest covering a whole bar becomes a whole-bar rest, whatever the meter; in
            ' 3/4 at Ppq 480 it is one sign of 1440 ticks.
            If At = B.Start AndAlso E = B.Finish Then
                ' An empty bar takes one whole-bar rest.
                Staff.Signs.Add(New NotesSign With {.Tick = At, .IsRest = True, .WholeBar = True, .Value = New NoteValue With {.Ticks = B.Finish - B.Start, .Kind = 1}})
            Else
                For Each V In Cut(At, E)
                    Staff.Signs.Add(New NotesSign With {.Tick = V.Tick, .Value = V.Value, .IsRest = True})
                Next
            End If
            At = E
        End While
    End Sub

    ''' <summary>Marks the accidentals: a head whose alteration differs from
    ''' the one standing at its position in the bar (or from the key's) shows
    ''' it, unless the head is tied over from the sign before.</summary>
    Private Sub Accidentals(Staff As NotesStaff)
        If Staff.Clef = ClefKind.Percussion Then Return
        Dim Standing As New Dictionary(Of Integer, Integer)
        Dim Bar As Long = -1, Carried As New HashSet(Of Integer)
        For Each Sign In Staff.Signs
            Dim B As NotesBar = BarAt(Sign.Tick)
            If B.Start <> Bar Then
                Bar = B.Start
                ' Alterations stand only until the bar ends, and per staff position, so another
                ' octave of the same letter is judged apart.
                Standing.Clear()
            End If
            If Sign.IsRest Then Continue For
            Dim K As Integer = KeyAt(Sign.Tick)
            Dim Tied As New HashSet(Of Integer)
            For Each H In Sign.Heads
                Dim Was As Integer
                If Not Standing.TryGetValue(H.Position, Was) Then Was = Notation.KeyAlter(K, H.Spelled.Letter)
                ' A head tied from the sign before shows no accidental but still sets the standing
                ' alteration for later heads.
                If Not Carried.Contains(H.Id) AndAlso H.Spelled.Alter <> Was Then H.Accidental = H.Spelled.Alter
                Standing(H.Position) = H.Spelled.Alter
                If H.Tied Then Tied.Add(H.Id)
            Next
            ' Rests skip this line, so ties carry across them.
            Carried = Tied
        Next
    End Sub
End Class
