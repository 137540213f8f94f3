Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports FenreVel

''' <summary> Draws NotesLayout as proper music notation - treble and bass clefs, key signatures, barlines, ledger lines and noteheads. It is drop-in compatible with MidiRoll: the same View - a TimeView the editor shares with the roll, synths and scrubber - and the same song model - the MidiItems scored into a NotesLayout. </summary>
Public Class MidiStaves
    Inherits Control
    ''' <summary> Something to tell the user: a note heard, an edit done, or why a step was refused. </summary>
    Public Event Said(Words As String)

    '''<summary> The chosen notes changed, by a tap, a drag, the keys or the program. </summary>
    Public Event SelectionChanged()

    '''<summary> The staff scrolled, so the editor should put its ruler back in step. </summary>
    Public Event ScrollChanged()

    Public Const RulerHeight As Integer = 20
    Private Const NameHeight As Integer = 15
    Private Const LinesLeft As Integer = 12
    Private Const Symbols As String = "Segoe UI Symbol"

    '''<summary> The declared song - its parts, staves, signs, heads, key, meter and tempo. It is built, never edited in place. </summary>
    Private Layout_ As NotesLayout = NotesLayout.Build(Nothing)

    '''<summary> The time the notes are heard within. The view is shared with the rest of the program. </summary>
    Private _View As New TimeView

    '''<summary> The distance between two staff lines, and the size of every sign with it. </summary>
    Private _Space As Integer = 8

    '''<summary> How far down the staves are scrolled, in pixels. </summary>
    Private _Scroll As Integer

    '''<summary> The notes chosen - by Id - which the next press, drag, nudging key or Delete act on. </summary>
    Private ReadOnly Chosen_ As New HashSet(Of Integer)

    '''<summary> Gets the score to show and edit. </summary>
    Friend GetScore As Func(Of MidiScore) = Function() As MidiScore
                                                ' Until the page sets this, Score is Nothing,
                                                ' nothing can be chosen, and the staves show no
                                                ' score.
                                                Return Nothing
                                            End Function

    '''<summary> Offers a step to the page to take. It returns "" if the step was taken, or why it was not. </summary>
    Friend Taking As Func(Of MidiStep, String) = Function(S As MidiStep) As String
                                                     ' Until the page sets this, every step is refused
                                                     ' with this reason.
                                                     Return "There is no score."
                                                 End Function

    '''<summary> Sounds a note: channel, pitch and velocity. </summary>
    Friend Hearing As Action(Of Integer, Integer, Integer)

    Friend Hushing As Action
    ''' <summary> While not empty, every step is refused with this reason, and it is shown over the staves. </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Property FrozenWhy As String = ""

    '''<summary> The last hundred soundings, oldest first: "on channel:pitch" when a note starts, "off" when the sound stops. </summary>
    ReadOnly Property Heard As New List(Of String)

    '''<summary> The top line of every staff, and the name of every part, measured from the top of the control at scroll zero. </summary>
    Private Tops As New Dictionary(Of NotesStaff, Integer)
    Private PartTops As New Dictionary(Of NotesPart, Integer)
    Private Total As Integer

    Private Const SharpSign As String = "♯"
    Private Const FlatSign As String = "♭"
    Private Const NaturalSign As String = "♮"
    Private ReadOnly ChosenInk As Color = Color.FromArgb(25, 110, 225)
    Friend Shared ReadOnly TrebleClef As String = Char.ConvertFromUtf32(119070)
    Friend Shared ReadOnly BassClef As String = Char.ConvertFromUtf32(119074)
    Friend Shared ReadOnly DrumClef As String = Char.ConvertFromUtf32(119077)
    Friend Shared ReadOnly Brace As String = Char.ConvertFromUtf32(119060)
    Private Shared ReadOnly QuarterRest As String = Char.ConvertFromUtf32(119101)
    Private Shared ReadOnly EighthRest As String = Char.ConvertFromUtf32(119102)
    Private Shared ReadOnly SixteenthRest As String = Char.ConvertFromUtf32(119103)
    Private Shared ReadOnly ThirtySecondRest As String = Char.ConvertFromUtf32(119104)

    '''<summary> The staff positions of the sharps and flats of a key signature, in order. </summary>
    Private Shared ReadOnly SharpPlaces() As Integer = {38, 35, 39, 36, 33, 37, 34}
    Private Shared ReadOnly FlatPlaces() As Integer = {34, 37, 33, 36, 32, 35, 31}

    Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable, True)
        BackColor = Color.FromArgb(250, 249, 245)
        ForeColor = Color.FromArgb(24, 24, 24)
        Font = New Font("Segoe UI", 8)
        AddHandler _View.Changed, AddressOf ViewChanged
    End Sub

    Protected Overrides Sub Dispose(Disposing As Boolean)
        ' Unhooking matters because the view is shared: its event would otherwise keep this
        ' control referenced after disposal.
        If Disposing AndAlso _View IsNot Nothing Then RemoveHandler _View.Changed, AddressOf ViewChanged
        MyBase.Dispose(Disposing)
    End Sub

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property View As TimeView
        Get
            Return _View
        End Get
        Set
            ' Nothing is ignored and the current view stays.
            If Value IsNot Nothing AndAlso Not ReferenceEquals(Value, _View) Then
                RemoveHandler _View.Changed, AddressOf ViewChanged
                _View = Value
                AddHandler _View.Changed, AddressOf ViewChanged
                Invalidate()
            End If
        End Set
    End Property

    Private Sub ViewChanged()
        Invalidate()
    End Sub

    '''<summary> The song the score is showing, as notation. </summary>
    Public ReadOnly Property Written As NotesLayout
        Get
            Return Layout_
        End Get
    End Property

    '''<summary> The song the notes come from. </summary>
    Private ReadOnly Property Score As MidiScore
        Get
            Return GetScore.Invoke
        End Get
    End Property

    '''<summary> The distance between two staff lines, for the whole song. </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Space As Integer
        Get
            Return _Space
        End Get
        Set
            ' Clamped to 5..16. Every sign is scaled from this, and Arrange must rerun because
            ' staff heights depend on it.
            _Space = Math.Max(5, Math.Min(16, Value))
            Arrange()
            Invalidate()
        End Set
    End Property

    '''<summary> The width of everything to the left of the ruled lines - part names, clefs, key, meter and accidentals - at the current Space. It is the same for every staff, so the clefs line up. </summary>
    Public ReadOnly Property HeaderWidth As Integer
        Get
            ' Grows with Space but never below 104 px. With Space 8 it is 12 + 90.4 + 4 = 106;
            ' with Space 7 the floor of 104 holds.
            Return Math.Max(104, CInt(12 + _Space * 11.3 + 4))
        End Get
    End Property

    '''<summary> Rebuilds the layout from the score, and drops chosen notes that are gone. </summary>
    Sub Refill()
        Layout_ = NotesLayout.Build(Score)

        ' A selection's notes may have been edited away.
        Dim Has As HashSet(Of Integer) = New HashSet(Of Integer)(From P In Layout_.Parts From S In P.Staves From G In S.Signs From N In G.Heads Select N.Id)
        Dim Lost As Integer = Chosen_.Count
        Chosen_.RemoveWhere(Function(Id As Integer) Not Has.Contains(Id))
        ' SelectionChanged is raised only when some chosen note was dropped.
        If Chosen_.Count <> Lost Then RaiseEvent SelectionChanged()
        Arrange()
        Invalidate()
    End Sub

    '''<summary> Finds the top of every part and staff, measured from the top of the control at scroll zero. The score is one continuous strip, not broken into systems. </summary>
    Private Sub Arrange()
        ' The staves form one continuous strip. Each part gets a name row, and each staff gets
        ' room above and below its five lines. That room is clamped to 2 to 10 spaces, so a wild
        ' note cannot push the rest of the song off the page.
        Dim Width As Integer = _Space
        Dim At As Integer = 24
        Dim Top As New Dictionary(Of NotesStaff, Integer)
        Dim PartTop As New Dictionary(Of NotesPart, Integer)

        For Each Part As NotesPart In Layout_.Parts
            PartTop(Part) = At
            At += NameHeight
            For Each Staff As NotesStaff In Part.Staves
                ' Highest and Top are staff positions, and two positions make one space. With
                ' Space 8 and a note four positions above the top line, Above is 4 / 2 * 8 + 1.5 *
                ' 8 = 28 px.
                Dim Above As Integer = CInt(Math.Max(2 * Width, Math.Min(10 * Width, (Staff.Highest - Staff.Top) / 2 * Width + 1.5 * Width)))
                Dim Below As Integer = CInt(Math.Max(2 * Width, Math.Min(10 * Width, (Staff.Bottom - Staff.Lowest) / 2 * Width + 1.5 * Width)))
                At += Above
                Top(Staff) = At
                ' The five lines span four spaces, then comes the room below.
                At += 4 * Width + Below
            Next
            At += 6
        Next
        Tops = Top
        PartTops = PartTop
        ' Total is the height the strip needs below the ruler, which is what MaxScroll compares
        ' with the visible height.
        Total = At - RulerHeight
        ' Setting ScrollTop re-clamps the old scroll against the new Total. It does nothing if the
        ' clamped value is the same.
        ScrollTop = _Scroll
        RaiseEvent ScrollChanged()
    End Sub

    '''<summary> How far down the staves are scrolled, in pixels. The editor reads it to run its ruler. </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ScrollTop As Integer
        Get
            Return _Scroll
        End Get
        Set
            Dim Moved As Integer = Math.Max(0, Math.Min(MaxScroll, Value))
            If Moved <> _Scroll Then
                _Scroll = Moved
                Invalidate()
                RaiseEvent ScrollChanged()
            End If
        End Set
    End Property

    '''<summary> How far the staff can be scrolled down before every part is shown. </summary>
    Public ReadOnly Property MaxScroll As Integer
        Get
            Return Math.Max(0, Total - (ClientSize.Height - RulerHeight))
        End Get
    End Property

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' MaxScroll depends on the height, so a resize re-clamps the scroll. ScrollChanged is
        ' raised either way, so the ruler follows.
        ScrollTop = _Scroll
        RaiseEvent ScrollChanged()
    End Sub

    '''<summary> The width of the staves - the area right of the part names, clefs and key of each part. </summary>
    Private ReadOnly Property LaneWidth As Integer
        Get
            Return Math.Max(1, ClientSize.Width - HeaderWidth)
        End Get
    End Property

    '''<summary> The x at which the note, to be heard at Seconds, is written. </summary>
    Public Function XFor(Seconds As Double) As Single
        ' With no span, every time lands on the left edge of the lane, so a zero span cannot cause
        ' a division by zero.
        If _View.Span <= 0 Then Return CSng(HeaderWidth)
        Return CSng(HeaderWidth + (Seconds - _View.Start) / _View.Span * LaneWidth)
    End Function

    '''<summary> The time at which the note, written at X, is heard. </summary>
    Public Function SecondsAt(X As Single) As Double
        ' LaneWidth is at least 1, so this never divides by zero even in a zero-width control.
        Return _View.Start + (X - HeaderWidth) / LaneWidth * _View.Span
    End Function

    Private Function XAt(Map As TempoMap, Tick As Long) As Single
        Return XFor(Map.TickToSeconds(Tick))
    End Function

    '''<summary> The gap between the x of a sign's time and its heads. </summary>
    Private ReadOnly Property Lead As Single
        Get
            Return _Space * 1.2F
        End Get
    End Property

    '''<summary> The y of a staff's top line on screen, or -10000 for a staff that is not laid out. </summary>
    Public Function TopOf(Staff As NotesStaff) As Integer
        Dim Top As Integer
        ' A staff missing from Tops gets a y far above the control, so anything drawn for it falls
        ' outside the clip.
        If Not Tops.TryGetValue(Staff, Top) Then Return -10000
        Return Top - _Scroll
    End Function

    '''<summary> The y at which Position on the Staff is written - each step is half a space, and Staff.Top is the top line. </summary>
    Public Function YOf(Staff As NotesStaff, Position As Integer) As Single
        ' Positions count up the staff. With Top 38, Position 34 and Space 8, the head sits (38 -
        ' 34) * 4 = 16 px below the top line.
        Return TopOf(Staff) + (Staff.Top - Position) * _Space / 2.0F
    End Function

    '''<summary> The width of a notehead. </summary>
    Private ReadOnly Property HeadWidth As Single
        Get
            Return _Space * 1.3F
        End Get
    End Property

    '''<summary> The left of every head of the sign drawn at X. A head a second away from the one before it moves to the other side of the stem, unless that one was moved already. </summary>
    Private Function HeadLefts(Sign As NotesSign, X As Single) As Single()
        ' Heads are walked from the stem's far end: lowest first for a stem up, highest first for
        ' a stem down.
        Dim Lefts(0 To Sign.Heads.Count - 1) As Single
        Dim Below As New List(Of Integer)(Enumerable.Range(0, Sign.Heads.Count).OrderBy(Function(I As Integer) Sign.Heads(I).Position))
        If Not Sign.StemUp Then Below.Reverse()
        Dim PrevPosition = Integer.MinValue, Moved = False
        For Each I As Integer In Below
            Dim Position As Integer = Sign.Heads(I).Position
            ' A second, one position apart, goes to the other side only if the head before stayed
            ' put. For positions 30, 31 and 32 with the stem up, 30 stays at X, 31 moves right,
            ' and 32 stays at X.
            Dim Stagger As Boolean = Not Moved AndAlso PrevPosition <> Integer.MinValue AndAlso Math.Abs(Position - PrevPosition) = 1
            ' Stem up moves the head right of the stem and stem down moves it left. The one pixel
            ' of overlap lets the two heads share the stem's line.
            Lefts(I) = If(Stagger, If(Sign.StemUp, X + HeadWidth - 1, X - HeadWidth + 1), X)
            Moved = Stagger
            PrevPosition = Position
        Next
        Return Lefts
    End Function

    '''<summary> The point the middle of the head whose id is Id is drawn at. </summary>
    Public Function HeadOf(Id As Integer) As Point
        Dim Part As NotesPart = Nothing, Staff As NotesStaff = Nothing, Sign As NotesSign = Nothing
        Dim Head As NotesHead = Layout_.HeadFor(Id, Part, Staff, Sign)
        Dim Now_ As MidiScore = Score
        ' (-1, -1) means the note is not in the layout or there is no score.
        If Head Is Nothing OrElse Now_ Is Nothing Then Return New Point(-1, -1)
        Dim X As Single = HeadLefts(Sign, XAt(Now_.Timing, Sign.Tick) + Lead)(Sign.Heads.IndexOf(Head))
        Return New Point(CInt(X + HeadWidth / 2), CInt(YOf(Staff, Head.Position)))
    End Function

    '''<summary> The Id of the note whose head is at the point, or -1. </summary>
    Public Function NoteAt(At As Point) As Integer
        Dim Staff As NotesStaff = Nothing, Part As NotesPart = Nothing
        Return NoteAt(At, Part, Staff)
    End Function

    Private Function NoteAt(At As Point, ByRef Part As NotesPart, ByRef Staff As NotesStaff) As Integer
        Dim Now_ As MidiScore = Score
        ' Points on the ruler or in the header never hit a note.
        If Now_ Is Nothing OrElse At.X < HeaderWidth OrElse At.Y < RulerHeight Then Return -1
        Dim Map As TempoMap = Now_.Timing
        Dim Pad As Single = _Space * 0.35F
        For Each P As NotesPart In Layout_.Parts
            For Each T As NotesStaff In P.Staves
                For Each G As NotesSign In T.Signs
                    ' Rests have no heads and cannot be chosen.
                    If G.IsRest Then Continue For
                    Dim GX As Single = XAt(Map, G.Tick) + Lead
                    ' Cheap rejection: a sign more than three head widths away cannot hold the
                    ' point, so its heads are not measured.
                    If GX > At.X + 3 * HeadWidth OrElse GX < At.X - 3 * HeadWidth Then Continue For
                    Dim Lefts = HeadLefts(G, GX)
                    For I As Integer = 0 To G.Heads.Count - 1
                        Dim Y As Single = YOf(T, G.Heads(I).Position)
                        ' The hit box is the head widened by 0.35 spaces each side, and half a
                        ' space plus a pixel tall. The first match in part, staff and sign order
                        ' wins.
                        If At.X >= Lefts(I) - Pad AndAlso At.X <= Lefts(I) + HeadWidth + Pad AndAlso Math.Abs(At.Y - Y) <= _Space / 2 + 1 Then
                            Part = P
                            Staff = T
                            Return G.Heads(I).Id
                        End If
                    Next
                Next
            Next
        Next
        Return -1
    End Function

    '''<summary> The Ids of the chosen notes. </summary>
    Public ReadOnly Property Chosen As IReadOnlyCollection(Of Integer)
        Get
            Return Chosen_
        End Get
    End Property

    '''<summary> Chooses Ids, in place of the ones chosen, and says so. </summary>
    Sub Choose(Ids As IEnumerable(Of Integer))
        Chosen_.Clear()
        ' Nothing counts as an empty list. Ids of zero or less are dropped. SelectionChanged is
        ' raised even when the set is unchanged.
        For Each Id As Integer In If(Ids, Linq.Enumerable.Empty(Of Integer))
            If Id > 0 Then Chosen_.Add(Id)
        Next
        Invalidate()
        RaiseEvent SelectionChanged()
    End Sub

    '''<summary> Why the last step offered was refused, or "" if it was taken. </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Property LastWhy As String = ""

    '''<summary> Offers a step to the page, says why it was refused if it was, and returns that reason. </summary>
    Private Function Take(Step_ As MidiStep) As String
        ' While frozen, Taking is never called, so the page sees no step at all.
        LastWhy = If(FrozenWhy <> "", FrozenWhy, Taking(Step_))
        If LastWhy <> "" Then RaiseEvent Said(LastWhy)
        Return LastWhy
    End Function

    '''<summary> The pitch the note Id would have after moving Steps staff positions - scale degrees in the key at the note, or semitones for a drum note. -1 if there is no such note. </summary>
    Public Function SteppedPitch(Id As Integer, Steps As Integer) As Integer
        Dim Item As MidiItem = Score?.Find(Id)
        If Item Is Nothing Then Return -1
        ' Channel 10 is the drum channel. There a staff step is a semitone, clamped to the MIDI
        ' range 0..127.
        If Item.Channel = 10 Then
            Return Math.Max(0, Math.Min(127, Item.Number + Steps))
        End If
        Return Notation.StepPitch(Item.Number, Layout_.KeyAt(Item.Tick), Steps)
    End Function

    '''<summary> Moves the chosen notes Steps staff positions as one step, and returns why the step was refused, or "". </summary>
    Function Nudge(Steps As Integer) As String
        ' Nothing to move, or a move of zero, is not a refusal, so "" is returned.
        If Chosen_.Count = 0 OrElse Steps = 0 Then Return ""
        Dim Pitches As New Dictionary(Of Integer, Integer)
        For Each Id As Integer In Chosen_
            Dim P As Integer = SteppedPitch(Id, Steps)
            Dim Item As MidiItem = Score?.Find(Id)
            ' Notes that are gone, or whose pitch would not change (for example a drum note
            ' already at 0 or 127), are left out of the step.
            If P >= 0 AndAlso Item IsNot Nothing AndAlso P <> Item.Number Then Pitches(Id) = P
        Next
        ' If no chosen note would change, no step is offered and "" comes back without a message.
        If Pitches.Count = 0 Then Return ""
        Dim Why As String = Take(NotesSteps.Repitching(Pitches))
        ' Only a single moved note is named. A larger move says nothing when it is taken.
        If Why = "" AndAlso Pitches.Count = 1 Then
            Dim Chord As KeyValuePair(Of Integer, Integer) = Linq.Enumerable.First(Pitches)
            RaiseEvent Said("Moved to " & Spoken(Chord.Key, Chord.Value) & ".")
        End If
        Return Why
    End Function

    '''<summary> Deletes the chosen notes, and returns the step's Why if it can't be used. </summary>
    Function DeleteChosen() As String
        If Chosen_.Count = 0 Then Return ""
        ' The Ids are copied first, because a taken step can lead to Refill, which prunes Chosen_
        ' while it is still being read.
        Dim Ids As List(Of Integer) = Linq.Enumerable.ToList(Chosen_)
        Dim Why As String = Take(RollSteps.Deleting(Ids))
        ' Only a taken step is reported here. A refusal was already said by Take.
        If Why = "" Then RaiseEvent Said("Deleted " & If(Ids.Count = 1, "a note", Ids.Count & " notes") & ".")
        Return Why
    End Function

    '''<summary> The spoken name of Pitch for the note Id: the drum's name on the drum channel, else the note spelled in the key at the note. </summary>
    Private Function Spoken(Id As Integer, Pitch As Integer) As String
        Dim Item As MidiItem = Score?.Find(Id)
        If Item IsNot Nothing AndAlso Item.Channel = 10 Then
            Dim Drum As String = MidiNames.DrumName(Pitch)
            Return If(Drum = "", MidiNames.NoteName(Pitch), Drum)
        End If
        ' With no item, the key at tick 0 is used to spell the pitch.
        Return Notation.Spell(Pitch, Layout_.KeyAt(If(Item Is Nothing, 0L, Item.Tick))).ToString
    End Function

    Private Sub Hear(Channel As Integer, Pitch As Integer, Velocity As Integer)
        Heard.Add("on " & Channel & ":" & Pitch)
        ' Heard keeps at most 100 entries, dropping the oldest.
        If Heard.Count > 100 Then Heard.RemoveAt(0)
        ' Velocity is kept at 1 or more; some MIDI receivers treat a note-on with velocity 0 as a
        ' note-off.
        If Hearing IsNot Nothing Then Hearing.Invoke(Channel, Pitch, Math.Max(1, Velocity))
    End Sub

    Private Sub Hush()
        Heard.Add("off")
        If Heard.Count > 100 Then Heard.RemoveAt(0)
        If Hushing IsNot Nothing Then Hushing.Invoke()
    End Sub

    '''<summary> The note held under the pointer, and the pitch it sounds at while dragged. </summary>
    Private Holding As Boolean, OnRuler As Boolean
    ''' <summary>
    ''' HeldId is -1 while no note is held. SoundingPitch is the pitch last sent to Hearing during a
    ''' drag, so the same pitch is not sounded twice.
    ''' </summary>
    Private PressY As Integer, HeldId As Integer = -1, HeldChannel As Integer = 1, HeldVelocity As Integer = 100, SoundingPitch As Integer = -1
    Private DragSteps As Integer

    Public ReadOnly Property IsHolding As Boolean
        Get
            Return Holding
        End Get
    End Property

    Sub Press(At As Point, Modifiers As Keys)
        Dim Additive As Boolean = (Modifiers And Keys.Shift) = Keys.Shift
        DragSteps = 0
        ' Only the ruler strip right of the header moves the play position. The same press then
        ' keeps scrubbing until release.
        If At.Y < RulerHeight AndAlso At.X >= HeaderWidth Then
            OnRuler = True
            _View.Position = Math.Max(0, SecondsAt(At.X))
            Return
        End If
        Dim Id As Integer = NoteAt(At)
        If Id < 0 Then
            ' Pressing empty space without Shift clears the selection; with Shift it keeps it.
            If Not Additive AndAlso Chosen_.Count > 0 Then Choose(Linq.Enumerable.Empty(Of Integer))
            Return
        End If
        ' Shift on a chosen note takes it out and starts no drag.
        If Additive AndAlso Chosen_.Contains(Id) Then
            Chosen_.Remove(Id)
            Invalidate()
            RaiseEvent SelectionChanged()
            Return
        End If
        ' Pressing a note that is already chosen keeps the others chosen, so a drag then moves the
        ' whole group.
        If Not Additive AndAlso Not Chosen_.Contains(Id) Then Chosen_.Clear()
        Chosen_.Add(Id)
        RaiseEvent SelectionChanged()
        Dim Item As MidiItem = Score?.Find(Id)
        ' A note missing from the score stays chosen but is not held or sounded.
        If Item Is Nothing Then Return
        Holding = True
        PressY = At.Y
        HeldId = Id
        HeldChannel = Item.Channel
        HeldVelocity = Item.Value
        SoundingPitch = Item.Number
        Hear(HeldChannel, Item.Number, HeldVelocity)
        RaiseEvent Said(Spoken(Id, Item.Number) & " on channel " & Item.Channel & ".")
        Invalidate()
    End Sub

    Sub DragTo(At As Point, Modifiers As Keys)
        If OnRuler Then
            _View.Position = Math.Max(0, SecondsAt(At.X))
            Return
        End If
        If Not Holding Then Return

        ' Every half space the pointer moves is one staff position.
        Dim Steps As Integer = CInt((PressY - At.Y) / (_Space / 2))
        ' Only a change of step count re-sounds or repaints.
        If Steps = DragSteps Then Return
        DragSteps = Steps
        ' Only the held note is heard during the drag, even when several are chosen.
        Dim Read As Integer = SteppedPitch(HeldId, Steps)
        If Read >= 0 AndAlso Read <> SoundingPitch Then
            SoundingPitch = Read
            Hear(HeldChannel, Read, HeldVelocity)
        End If
        Invalidate()
    End Sub

    Sub Release(At As Point)
        OnRuler = False
        If Not Holding Then Return
        Holding = False
        Hush()
        ' The drag applies to every chosen note as one step, and only on release. DragSteps is
        ' cleared first so the repaint after Nudge draws no ghost.
        Dim Steps As Integer = DragSteps
        DragSteps = 0
        If Steps <> 0 Then Nudge(Steps)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(E As MouseEventArgs)
        MyBase.OnMouseDown(E)
        If E.Button <> MouseButtons.Left Then Return
        Focus()
        Press(E.Location, ModifierKeys)
    End Sub

    Protected Overrides Sub OnMouseMove(E As MouseEventArgs)
        MyBase.OnMouseMove(E)
        ' While held or scrubbing, every move drags, even when the pointer has left the note.
        If Holding OrElse OnRuler Then
            DragTo(E.Location, ModifierKeys)
        Else
            Cursor = If(NoteAt(E.Location) >= 0, Cursors.SizeNS, Cursors.Default)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(E As MouseEventArgs)
        MyBase.OnMouseUp(E)
        If E.Button <> MouseButtons.Left Then Return
        Release(E.Location)
    End Sub

    Protected Overrides Sub OnMouseWheel(E As MouseEventArgs)
        MyBase.OnMouseWheel(E)
        ' Each unit of Toward scrolls six spaces, and a positive Toward scrolls up. ScrollTop
        ' clamps the result.
        FenreVel.Wheel.Apply(_View, SecondsAt(Math.Max(HeaderWidth, E.X)), E.Delta, ModifierKeys, Sub(Toward As Integer) ScrollTop = _Scroll - Toward * 6 * _Space, WheelUse.Scroll)
    End Sub

    '''<summary> Up and Down reach the control, so they can move the chosen notes. </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' The modifiers are stripped, so Shift+Up and Ctrl+Down reach the control too.
        Select Case (keyData And Not Keys.Modifiers)
            Case Keys.Up, Keys.Down : Return True
            Case Else : Return MyBase.IsInputKey(keyData)
        End Select
    End Function
    ''' <summary> Applies Verb to the held drag or the chosen notes. </summary>
    ''' <returns> Whether the verb was used. </returns>
    Public Function Keyed(Verb As KeyVerb) As Boolean
        Select Case Verb

            Case KeyVerb.Deselect
                ' Deselect cancels a drag without applying it. With Holding false and DragSteps 0,
                ' the later Release only hushes nothing and returns.
                If Holding Then
                    Holding = False
                    DragSteps = 0
                    Hush()
                    Invalidate()
                    Return True
                End If
                If Chosen_.Count = 0 Then Return False
                Choose(Linq.Enumerable.Empty(Of Integer))
                Return True

            Case KeyVerb.Delete
                If Chosen_.Count = 0 Then Return False
                ' The verb counts as used even if the step is refused. The reason is said by Take.
                DeleteChosen()
                Return True


            Case KeyVerb.NudgeUp, KeyVerb.NudgeDown
                If Chosen_.Count = 0 Then Return False
                Nudge(If(Verb = KeyVerb.NudgeUp, 1, -1))
                Return True

            Case Else : Return False
        End Select
    End Function

#Region "Music Symbols"
    '''<summary> The outlines already made, by family, style and text. A text the font cannot draw is kept as Nothing. </summary>
    Private Shared ReadOnly Outlines As New Dictionary(Of String, GraphicsPath)

    '''<summary> The outline of Text in the given font at size 100, made once and cached; Nothing if the font cannot draw it. </summary>
    Private Shared Function Outline(Text As String, Optional Family As String = Symbols, Optional Style As FontStyle = Nothing) As GraphicsPath
        ' The key holds family, style and text. Style defaults to Nothing, which is Regular.
        Dim Name As String = Family & "|" & CInt(Style) & "|" & Text, Path As GraphicsPath = Nothing
        ' A cached Nothing is returned as well, so a string the font cannot draw is not retried.
        If Outlines.TryGetValue(Name, Path) Then Return Path
        Try
            Path = New GraphicsPath
            Using F As New FontFamily(Family)
                Path.AddString(Text, F, CInt(Style), 100.0F, PointF.Empty, StringFormat.GenericTypographic)
            End Using
            ' An empty outline means the font has no glyph for the text. It is stored as Nothing
            ' so that callers draw nothing.
            If Path.PointCount = 0 Then
                Path.Dispose()
                Path = Nothing
            End If
        Catch Ex As Exception
            Path = Nothing
        End Try
        ' Cached paths are shared by every control and kept for the life of the process. Callers
        ' must not transform or dispose them; Fit clones before it transforms.
        Outlines(Name) = Path
        Return Path
    End Function

    '''<summary> Fills the outline of Text so that its ink spans Height down from Top and starts at X. Width, if above zero, sets the width of the ink; otherwise the shape keeps its proportions. Returns the width drawn, or 0 if nothing was. </summary>
    Private Shared Function Fit(G As Graphics, Text As String, X As Single, Top As Single, Height As Single, Ink As Brush, Optional Width As Single = Nothing, Optional Family As String = Symbols, Optional Style As FontStyle = Nothing) As Single
        Dim Path As GraphicsPath = Outline(Text, Family, Style)
        ' Nothing as a Single is 0, so "drew nothing" and "drew zero width" read the same to the
        ' caller.
        If Path Is Nothing Then Return Nothing
        Dim Inked As RectangleF = Path.GetBounds
        If Inked.Height <= 0 OrElse Inked.Width <= 0 Then Return Nothing
        ' The outline was made at size 100, so this scale maps its ink height to Height. An ink 70
        ' high fitted into 24 px scales by about 0.343.
        Dim Down As Single = CSng(Height / Inked.Height)
        Dim Across As Single = If(Width > 0, CSng(Width / Inked.Width), Down)
        Using Done As GraphicsPath = DirectCast(Path.Clone, GraphicsPath)
            Using Move As New Matrix
                ' Matrix calls prepend by default, so they apply in reverse: the ink's corner
                ' moves to the origin, then scales, then moves to (X, Top).
                Move.Translate(X, Top)
                Move.Scale(Across, Down)
                Move.Translate(-Inked.Left, -Inked.Top)
                Done.Transform(Move)
                G.FillPath(Ink, Done)
            End Using
        End Using
        Return Inked.Width * Across
    End Function
#End Region

#Region "Drawing"
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim G As Graphics = e.Graphics
        G.Clear(BackColor)
        G.SmoothingMode = SmoothingMode.AntiAlias
        G.TextRenderingHint = TextRenderingHint.AntiAliasGridFit

        Dim Now_ As MidiScore = Score
        ' With no score or no parts, only the message and an empty ruler are drawn.
        If Now_ Is Nothing OrElse Layout_.Parts.Count = 0 Then
            TextRenderer.DrawText(G, If(Now_ Is Nothing, "There is no score.", "There are no notes in this score."), Font,
                                  New Rectangle(HeaderWidth + 8, 32, Math.Max(10, LaneWidth - 16), 20), Color.DimGray,
                                  TextFormatFlags.NoPrefix)
            DrawRuler(G, Now_)
            Return
        End If
        Dim Map As TempoMap = Now_.Timing
        ' First is the tick at the view's left edge, never before zero. The header shows the key
        ' and meter in force there.
        Dim First As Long = Map.SecondsToTick(Math.Max(0, _View.Start)), Lane As New Rectangle(HeaderWidth, RulerHeight, LaneWidth, Math.Max(1, ClientSize.Height - RulerHeight))

        ' The header column behind the names, clefs and keys.
        Using Pale As New SolidBrush(Color.FromArgb(240, 238, 232))
            G.FillRectangle(Pale, 0, RulerHeight, HeaderWidth, Lane.Height)
        End Using

        For Each Part As NotesPart In Layout_.Parts
            ' The names, clefs and keys are drawn under a clip that leaves out the ruler. The bars
            ' and signs are drawn under the lane clip, so they never spill into the header.
            Dim At As Integer = PartTops(Part) - _Scroll
            ' Every part is taken to have at least one staff.
            Dim TopStaff As NotesStaff = Part.Staves(0), BottomStaff As NotesStaff = Part.Staves(Part.Staves.Count - 1)
            Dim Above As Integer = TopOf(TopStaff), Below As Integer = TopOf(BottomStaff) + 4 * _Space
            ' A part is skipped when its bottom line, plus a margin of 12 spaces for low
            ' ledger notes, is above the ruler, or when its name row is below the control.
            If Below + 12 * _Space < RulerHeight OrElse At > ClientSize.Height Then Continue For
            G.SetClip(New Rectangle(0, RulerHeight, ClientSize.Width, Lane.Height))
            DrawName(G, Part, At)
            ' A brace joins the staves only for a part with more than one.
            If Part.Staves.Count > 1 Then
                Using Ink As New SolidBrush(ForeColor)
                    Fit(G, Brace, 2, Above, Below - Above, Ink, 8, Symbols)
                End Using
            End If
            For Each Staff As NotesStaff In Part.Staves
                DrawLines(G, Staff)
                DrawHeader(G, Staff, First)
            Next
            G.SetClip(Lane)
            DrawBars(G, Map, Part, Above, Below)
            For Each Staff As NotesStaff In Part.Staves
                DrawSigns(G, Map, Part, Staff)
            Next
            G.ResetClip()
        Next
        DrawRuler(G, Now_)

        ' The play position.
        If _View.Position >= _View.Start AndAlso _View.Position <= _View.Finish Then
            Dim Line As Integer = CInt(XFor(_View.Position))
            Using Pen As New Pen(Color.FromArgb(220, 50, 50))
                G.DrawLine(Pen, Line, 0, Line, ClientSize.Height)
            End Using
        End If
        If FrozenWhy <> "" Then TextRenderer.DrawText(G, FrozenWhy, Font, New Rectangle(HeaderWidth + 8, 22, LaneWidth - 16, 16), Color.FromArgb(180, 100, 0), TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
    End Sub

    '''<summary> The colour dot and name of a part, above its first staff. </summary>
    Private Sub DrawName(G As Graphics, Part As NotesPart, Top As Integer)
        Using Swatch As New SolidBrush(MidiRoll.ChannelColor(Part.Channel))
            G.FillEllipse(Swatch, 4, Top + 4, 7, 7)
        End Using
        TextRenderer.DrawText(G, Part.Name, Font, New Rectangle(14, Top, Math.Max(40, ClientSize.Width - 20), NameHeight),
                              Color.FromArgb(70, 70, 70), TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
    End Sub

    '''<summary> The five lines of a staff. </summary>
    Private Sub DrawLines(G As Graphics, Staff As NotesStaff)
        Dim Top As Integer = TopOf(Staff)
        Using Pen As New Pen(Color.FromArgb(120, 120, 120), 1)
            For Line As Integer = 0 To 4
                Dim Y As Single = Top + Line * _Space
                G.DrawLine(Pen, LinesLeft, Y, ClientSize.Width, Y)
            Next
        End Using
    End Sub

    '''<summary> The clef of a staff, and the key and meter at FirstTick, written right of the part's name. </summary>
    Private Sub DrawHeader(G As Graphics, Staff As NotesStaff, FirstTick As Long)
        Dim Width As Single = _Space, Top As Integer = TopOf(Staff)
        Using Ink As New SolidBrush(ForeColor)
            Dim X As Single = 14
            Select Case Staff.Clef
                Case ClefKind.Treble : Fit(G, TrebleClef, X, Top - 1.6F * Width, 7.2F * Width, Ink, 0, Symbols)
                Case ClefKind.Bass : Fit(G, BassClef, X, Top - 0.05F * Width, 3.3F * Width, Ink, 0, Symbols)
                Case ClefKind.Percussion : Fit(G, DrumClef, X + 0.4F * Width, Top + Width, 2 * Width, Ink, 0, Symbols)
            End Select
            X = 12 + 2.8F * Width
            ' Percussion staves have no key signature. The meter follows straight after the clef.
            If Staff.Clef <> ClefKind.Percussion Then X = DrawKey(G, Staff, X, Layout_.KeyAt(FirstTick), Nothing, Ink)
            Dim Bar As NotesBar = Layout_.BarAt(FirstTick)
            DrawMeter(G, Staff, X + 0.3F * Width, Bar.Numerator, Bar.Denominator, Ink)
        End Using
    End Sub

    '''<summary> The sharps or flats of Sharps from X, returning where the next sign begins. Was is the key before - the accidentals it had that the new key drops are canceled with naturals first. </summary>
    Private Function DrawKey(G As Graphics, Staff As NotesStaff, X As Single, Sharps As Integer, Was As Integer?, Ink As Brush) As Single
        Dim Width As Single = _Space
        ' On a bass staff every place drops 14 positions, seven spaces, so the same tables serve
        ' both clefs.
        Dim Drop As Integer = If(Staff.Clef = ClefKind.Bass, -14, 0)
        If Was.HasValue AndAlso Was.Value <> 0 Then
            ' Naturals are needed when the new key has no accidentals, switches between sharps and
            ' flats, or has fewer of the same kind. With three sharps going to one, the 2nd and
            ' 3rd sharps get naturals; with two sharps going to one flat, both sharps do.
            If Sharps = 0 OrElse Math.Sign(Sharps) <> Math.Sign(Was.Value) OrElse Math.Abs(Sharps) < Math.Abs(Was.Value) Then
                Dim Places() As Integer = If(Was.Value > 0, SharpPlaces, FlatPlaces)
                ' A key growing in the same direction, for example one sharp to three, cancels
                ' nothing.
                For I As Integer = If(Math.Sign(Sharps) = Math.Sign(Was.Value), Math.Abs(Sharps), 0) To Math.Abs(Was.Value) - 1
                    Accidental(G, Staff, X, Places(I) + Drop, 0, Ink)
                    X += 0.8F * Width
                Next
            End If
        End If
        For I As Integer = 0 To Math.Abs(Sharps) - 1
            Accidental(G, Staff, X, (If(Sharps > 0, SharpPlaces, FlatPlaces))(I) + Drop, Math.Sign(Sharps), Ink)
            X += 0.9F * Width
        Next
        Return X
    End Function

    '''<summary> A time signature - its numerator stacked on its denominator - with both centred on the wider. </summary>
    Private Sub DrawMeter(G As Graphics, Staff As NotesStaff, X As Single, Numerator As Integer, Denominator As Integer, Ink As Brush)
        Dim Width As Single = _Space, Top As Integer = TopOf(Staff)
        Dim Count As String = Numerator.ToString, Length As String = Denominator.ToString
        ' Each digit is 1.3 spaces wide, and the narrower number is centred under the wider. For
        ' 12 over 8, the 8 is moved in by 0.65 spaces.
        Dim Span As Single = 1.3F * Width * Math.Max(Count.Length, Length.Length)
        Fit(G, Count, X + (Span - 1.3F * Width * Count.Length) / 2, Top + 0.1F * Width, 1.8F * Width, Ink, 1.3F * Width * Count.Length, "Segoe UI", FontStyle.Bold)
        Fit(G, Length, X + (Span - 1.3F * Width * Length.Length) / 2, Top + 2.1F * Width, 1.8F * Width, Ink, 1.3F * Width * Length.Length, "Segoe UI", FontStyle.Bold)
    End Sub

    '''<summary> A sharp (1), flat (-1) or natural (anything else) at Position on the staff, from X. </summary>
    Private Sub Accidental(G As Graphics, Staff As NotesStaff, X As Single, Position As Integer, Kind As Integer, Ink As Brush)
        Dim Width As Single = _Space, Y As Single = YOf(Staff, Position)
        Select Case Kind
            Case -1 : Fit(G, FlatSign, X, Y - 1.75F * Width, 2.3F * Width, Ink, 0.75F * Width, Symbols)
            Case 1 : Fit(G, SharpSign, X, Y - 1.3F * Width, 2.6F * Width, Ink, 0.85F * Width, Symbols)
            Case Else : Fit(G, NaturalSign, X, Y - 1.3F * Width, 2.6F * Width, Ink, 0.6F * Width, Symbols)
        End Select
    End Sub

    '''<summary> The barlines of a part, with any change of key or meter after them, and the final double bar. </summary>
    Private Sub DrawBars(G As Graphics, Map As TempoMap, Part As NotesPart, Upper As Integer, Lower As Integer)
        Dim Width As Single = _Space
        Using Line As New Pen(Color.FromArgb(70, 70, 70), 1)
            Using Pale As New SolidBrush(Color.FromArgb(110, 110, 110))
                ' KeyAt starts at the opening key, so the first bar never redraws it. MeterAt
                ' starts empty, so the first bar's meter is never redrawn either.
                Dim KeyAt As Integer = Layout_.KeyAt(0), MeterAt As String = ""
                For I As Integer = 0 To Layout_.Bars.Count - 1
                    Dim Bar As NotesBar = Layout_.Bars(I), BarKey As Integer = Layout_.KeyAt(Bar.Start)
                    Dim Meter As String = Bar.Numerator & "/" & Bar.Denominator
                    Dim X As Single = XAt(Map, Bar.Start)
                    ' No barline is drawn at tick 0, and only bars on or near screen are drawn.
                    If X >= HeaderWidth - 2 AndAlso X <= ClientSize.Width + 2 AndAlso Bar.Start > 0 Then G.DrawLine(Line, X, Upper, X, Lower)
                    If X >= HeaderWidth - 2 AndAlso X <= ClientSize.Width + 2 AndAlso Bar.Start > 0 Then
                        Dim KeyX As Single = X + 0.4F * Width
                        For Each Staff As NotesStaff In Part.Staves
                            Dim AtX As Single = KeyX
                            ' A key change is drawn only where the key differs from the bar
                            ' before, and the meter goes right after it.
                            If BarKey <> KeyAt AndAlso Staff.Clef <> ClefKind.Percussion Then AtX = DrawKey(G, Staff, KeyX, BarKey, KeyAt, Pale)
                            If Meter <> MeterAt AndAlso MeterAt <> "" Then DrawMeter(G, Staff, AtX + 0.2F * Width, Bar.Numerator, Bar.Denominator, Pale)
                        Next
                    End If
                    ' The previous key and meter are tracked for every bar, including bars off
                    ' screen. This keeps the change marks correct after scrolling.
                    KeyAt = BarKey
                    MeterAt = Meter
                Next
                ' The final double bar is a thin line half a space before Finish and a bold one at
                ' Finish.
                Dim EndX As Single = XAt(Map, Layout_.Finish)
                G.DrawLine(Line, EndX - 0.5F * Width, Upper, EndX - 0.5F * Width, Lower)
                Using Bold As New Pen(Color.FromArgb(40, 40, 40), Math.Max(2, 0.45F * Width))
                    G.DrawLine(Bold, EndX, Upper, EndX, Lower)
                End Using
            End Using
        End Using
    End Sub

    '''<summary> The signs of a staff that fall in view, and a tied sign just left of it, so that its tie shows. </summary>
    Private Sub DrawSigns(G As Graphics, Map As TempoMap, Part As NotesPart, Staff As NotesStaff)
        ' Signs within four spaces outside the lane are still drawn, so heads and accidentals at
        ' the edges are not cut short.
        Dim Begin As Single = HeaderWidth - 4 * _Space, Finish As Single = ClientSize.Width + 4 * _Space
        Using Ink As New SolidBrush(ForeColor)
            Using Lit As New SolidBrush(ChosenInk)
                For I As Integer = 0 To Staff.Signs.Count - 1
                    Dim Sign As NotesSign = Staff.Signs(I), SignX As Single = XAt(Map, Sign.Tick) + Lead
                    ' Signs are taken to be in tick order; the loop stops at the first sign past
                    ' the right edge.
                    If SignX > Finish Then Exit For
                    If SignX < Begin Then
                        ' A sign left of view is drawn only if it has a tie whose next sign is in
                        ' view, so the tie's curve can be seen entering.
                        If Not Sign.Heads.Any(Function(H As NotesHead) H.Tied) OrElse I + 1 >= Staff.Signs.Count OrElse XAt(Map, Staff.Signs(I + 1).Tick) + Lead < Begin Then Continue For
                    End If
                    If Sign.IsRest Then
                        DrawRest(G, Map, Staff, Sign, SignX, Ink)
                    Else
                        ' The last sign on a staff has no next sign, so its tie runs three spaces.
                        Dim NextX As Single = If(I + 1 < Staff.Signs.Count, XAt(Map, Staff.Signs(I + 1).Tick) + Lead, SignX + 3 * _Space)
                        DrawChord(G, Staff, Sign, SignX, NextX, Ink, Lit)
                    End If
                Next
            End Using
        End Using
    End Sub

    '''<summary> A rest at X, with its dot and triplet mark; a rest that fills its bar is a whole rest in the middle of the bar. </summary>
    Private Sub DrawRest(G As Graphics, Map As TempoMap, Staff As NotesStaff, Sign As NotesSign, X As Single, Ink As Brush)
        Dim Width As Single = _Space, Top As Integer = TopOf(Staff)
        ' A whole-bar rest sits in the middle of its bar and returns early, so it gets no dot or
        ' triplet mark.
        If Sign.WholeBar Then
            Dim Bar As NotesBar = Layout_.BarAt(Sign.Tick)
            Dim CenterX As Single = (XAt(Map, Bar.Start) + XAt(Map, Bar.Finish)) / 2
            G.FillRectangle(Ink, CenterX - 0.6F * Width, Top + Width, 1.2F * Width, 0.5F * Width)
            Return
        Else
            Select Case Sign.Value.Kind
                Case 1 : G.FillRectangle(Ink, X, Top + Width, 1.2F * Width, 0.5F * Width)
                Case 2 : G.FillRectangle(Ink, X, Top + 1.5F * Width, 1.2F * Width, 0.5F * Width)
                Case 4 : Fit(G, QuarterRest, X, Top + 0.5F * Width, 3 * Width, Ink, Nothing, Symbols)
                Case 8 : Fit(G, EighthRest, X, Top + 1 * Width, 2 * Width, Ink, Nothing, Symbols)
                Case 16 : Fit(G, SixteenthRest, X, Top + 1 * Width, 3 * Width, Ink, Nothing, Symbols)
                Case Else : Fit(G, ThirtySecondRest, X, Top, 4 * Width, Ink, Nothing, Symbols)
            End Select
        End If
        If Sign.Value.Dotted Then G.FillEllipse(Ink, X + 1.6F * Width, Top + 1.3F * Width, 0.4F * Width, 0.4F * Width)
        If Sign.Value.Triplet Then Three(G, X, Top - 1.2F * Width)
    End Sub

    '''<summary> A small 3 marking a triplet. </summary>
    Private Sub Three(G As Graphics, X As Single, Y As Single)
        TextRenderer.DrawText(G, "3", Font, New Point(CInt(X), CInt(Y - 6)), Color.FromArgb(90, 90, 90),
                              TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
    End Sub

    '''<summary> A note or chord at X: its ledger lines, heads staggered at seconds, accidentals, dots, ties toward NextX, and its stem with flags. </summary>
    Private Sub DrawChord(G As Graphics, Staff As NotesStaff, Sign As NotesSign, X As Single, NextX As Single, Ink As Brush, Lit As Brush)
        Dim Width As Single = _Space, Own As Single = HeadWidth
        Dim Lefts() As Single = HeadLefts(Sign, X)
        Dim Ordered = Linq.Enumerable.ToList(Enumerable.Select(Sign.Heads, Function(H) H.Position))
        Dim Lowest As Integer = Linq.Enumerable.Min(Ordered), Highest As Integer = Linq.Enumerable.Max(Ordered)
        Using Leg As New Pen(Color.FromArgb(90, 90, 90), 1)
            Dim Left As Single = Linq.Enumerable.Min(Lefts) - 0.35F * Width, Right As Single = Linq.Enumerable.Max(Lefts) + Own + 0.35F * Width
            ' Ledger lines fall on every second position beyond the outer lines, reaching the
            ' highest and lowest heads. The lines are widened to cover staggered heads.
            For Position As Integer = Staff.Top + 2 To Highest Step 2
                Dim Y As Single = YOf(Staff, Position)
                G.DrawLine(Leg, Left, Y, Right, Y)
            Next
            For Position As Integer = Staff.Bottom - 2 To Lowest Step -2
                Dim Y As Single = YOf(Staff, Position)
                G.DrawLine(Leg, Left, Y, Right, Y)
            Next
        End Using

        ' KeyAt counts accidental columns here. Heads are walked from the highest down, and an
        ' accidental within six positions of the previous one moves one more column left, 0.9
        ' spaces further; otherwise it returns to the first column. With accidentals at 40 and 37,
        ' the second goes in column 1.
        Dim KeyAt As Integer = 0, Below = Integer.MaxValue
        For Each I As Integer In Enumerable.Range(0, Sign.Heads.Count).OrderByDescending(Function(J) Sign.Heads(J).Position)
            Dim Head As NotesHead = Sign.Heads(I)
            Dim Y As Single = YOf(Staff, Head.Position)
            Dim HeadInk As Brush = If(Chosen_.Contains(Head.Id), Lit, Ink)
            ' While dragging, the chosen head is shown faintly where it was and solid where it
            ' would land. The accidental stays at the old position.
            If Holding AndAlso DragSteps <> 0 AndAlso Chosen_.Contains(Head.Id) Then
                Using Moved As New SolidBrush(Color.FromArgb(70, ChosenInk))
                    DrawHead(G, Lefts(I), Y, Sign.Value.Kind, Head.Cross, Moved)
                End Using
                Y = YOf(Staff, Head.Position + DragSteps)
            End If
            If Head.Accidental IsNot Nothing Then
                KeyAt = If(Below - Head.Position < 6, KeyAt + 1, 0)
                Below = Head.Position
                Accidental(G, Staff, Linq.Enumerable.Min(Lefts) - (1.1F + KeyAt * 0.9F) * Width, Head.Position, Head.Accidental, HeadInk)
            End If
            DrawHead(G, Lefts(I), Y, Sign.Value.Kind, Head.Cross, HeadInk)
            If Sign.Value.Dotted Then
                ' A head on a line has the same parity as the bottom line, so its dot moves up
                ' half a space into the space.
                Dim PushedUp As Boolean = (Head.Position - Staff.Bottom) Mod 2 = 0
                G.FillEllipse(HeadInk, Linq.Enumerable.Max(Lefts) + Own + 0.35F * Width, If(PushedUp, Y - 0.5F * Width, Y) - 0.2F * Width, 0.4F * Width, 0.4F * Width)
            End If
            ' The tie keeps the head's stagger offset, so it ends beside the matching head of the
            ' next sign.
            If Head.Tied Then Tie(G, Lefts(I) + Own, NextX + (Lefts(I) - X), Y, Sign.StemUp)
        Next
        ' Whole notes (Kind 1) have no stem; halves and shorter do.
        If Sign.Value.Kind >= 2 Then
            Dim StemX As Single = If(Sign.StemUp, X + Own - 0.6F, X + 0.6F), Nearest As Single = YOf(Staff, Lowest), Furthest As Single = YOf(Staff, Highest)
            ' Eighths get one flag, sixteenths two, and thirty-seconds or shorter three.
            Dim Flags As Integer = If(Sign.Value.Kind >= 32, 3, If(Sign.Value.Kind >= 16, 2, If(Sign.Value.Kind >= 8, 1, 0)))
            ' Each flag beyond the first adds 0.8 spaces of stem. With Space 8 and a sixteenth,
            ' the stem is 28 + 6.4 = 34.4 px.
            Dim Length As Single = 3.5F * Width + Math.Max(0, Flags - 1) * 0.8F * Width
            Using Stalk As New Pen(Color.FromArgb(24, 24, 24), Math.Max(1, 0.13F * Width))
                Dim Other As Single
                If Sign.StemUp Then
                    ' A stem always reaches at least the middle line, however far the heads are
                    ' from it.
                    Other = Math.Min(Furthest - Length, YOf(Staff, Staff.Middle))
                    G.DrawLine(Stalk, StemX, Nearest, StemX, Other)
                Else
                    Other = Math.Max(Nearest + Length, YOf(Staff, Staff.Middle))
                    G.DrawLine(Stalk, StemX, Furthest, StemX, Other)
                End If
                Using Flag As New Pen(Color.FromArgb(24, 24, 24), Math.Max(1.4F, 0.28F * Width))
                    For I As Integer = 0 To Flags - 1
                        Dim Direction As Single = If(Sign.StemUp, 1, -1), Base As Single = Other + Direction * I * 0.8F * Width
                        G.DrawBezier(Flag, StemX, Base, StemX + 0.15F * Width, Base + Direction * 1 * Width, StemX + 1.2F * Width, Base + Direction * 1.3F * Width, StemX + 0.9F * Width, Base + Direction * 2.6F * Width)
                    Next
                End Using
                If Sign.Value.Triplet Then Three(G, X, If(Sign.StemUp, Other - 0.4F * Width, Furthest - 1.6F * Width))
            End Using
        End If
    End Sub

    '''<summary> A notehead from X, centred on Y: a cross, or an oval - hollow for whole and half notes, filled from the quarter on, and tilted unless whole. </summary>
    Private Sub DrawHead(G As Graphics, X As Single, Y As Single, Kind As Integer, Cross As Boolean, Ink As Brush)
        Dim Width As Single = _Space, Own As Single = HeadWidth
        If Cross Then
            Using Slash As New Pen(Ink, Math.Max(1.2F, 0.18F * Width))
                G.DrawLine(Slash, X + 0.1F * Width, Y - 0.45F * Width, X + Own - 0.1F * Width, Y + 0.45F * Width)
                G.DrawLine(Slash, X + 0.1F * Width, Y + 0.45F * Width, X + Own - 0.1F * Width, Y - 0.45F * Width)
            End Using
        Else
            Using Path As New GraphicsPath, Turn As New Matrix
                ' Whole and half notes are hollow. A whole note is 15% wider and is not tilted;
                ' from the quarter on, heads are filled.
                Dim Open_ As Single = If(Kind <= 1, Own * 1.15F, Own)
                Path.AddEllipse(X, Y - Width * 0.46F, Open_, Width * 0.92F)
                If Kind > 1 Then
                    Turn.RotateAt(-20, New PointF(X + Open_ / 2, Y))
                    Path.Transform(Turn)
                End If
                If Kind >= 4 Then
                    G.FillPath(Ink, Path)
                Else
                    Using Ring As New Pen(Ink, Math.Max(1.2F, 0.2F * Width))
                        G.DrawPath(Ring, Path)
                    End Using
                End If
            End Using
        End If
    End Sub

    '''<summary> A tie from FromX toward ToX, curved away from the stem side. </summary>
    Private Sub Tie(G As Graphics, FromX As Single, ToX As Single, Y As Single, StemUp As Boolean)
        Dim Width As Single = _Space
        ' A tie with no room to the right still gets a two-space arc.
        If ToX <= FromX + Width + 2 Then ToX = FromX + 3 * Width
        ' The tie curves below for a stem up and above for a stem down.
        Dim Skews As Single = If(StemUp, 1, -1), Top As Single = Y + Skews * 0.6F * Width
        Using Stem As New Pen(Color.FromArgb(40, 40, 40), Math.Max(1, 0.15F * Width))
            G.DrawBezier(Stem, FromX, Top, FromX + (ToX - FromX) * 0.25F, Top + Skews * 0.9F * Width, ToX - (ToX - FromX) * 0.25F - Width, Top + Skews * 0.9F * Width, ToX - Width, Top)
        End Using
    End Sub

    '''<summary> The strip above the staves, with a mark and number for each bar. </summary>
    Private Sub DrawRuler(G As Graphics, Now_ As MidiScore)
        Using Backing As New SolidBrush(Color.FromArgb(46, 46, 50))
            G.FillRectangle(Backing, 0, 0, ClientSize.Width, RulerHeight)
        End Using
        If Now_ Is Nothing OrElse _View.Span <= 0 Then Return
        Dim Map As TempoMap = Now_.Timing, Labeled As Integer = -100000
        G.SetClip(New Rectangle(HeaderWidth, 0, LaneWidth, RulerHeight))
        Using Mark As New Pen(Color.FromArgb(120, 120, 128))
            For I As Integer = 0 To Layout_.Bars.Count - 1
                Dim X As Integer = CInt(XAt(Map, Layout_.Bars(I).Start))
                ' Bars just left of the lane are still walked, so their clipped marks count toward
                ' label spacing.
                If X < HeaderWidth - 40 Then Continue For
                If X > ClientSize.Width Then Exit For
                G.DrawLine(Mark, X, 13, X, 19)
                ' A bar number is drawn only if it is at least 34 px from the last one drawn, so
                ' crowded bars are not numbered. The numbers start at 1.
                If X - Labeled >= 34 Then
                    TextRenderer.DrawText(G, (I + 1).ToString, Font, New Point(X + 3, 2), Color.Gainsboro, TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
                    Labeled = X
                End If
            Next
        End Using
        G.ResetClip()
    End Sub

#End Region
End Class
