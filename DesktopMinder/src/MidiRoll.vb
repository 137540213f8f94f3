' Draws and edits the notes of one MIDI channel over a time axis taken from a shared TimeView,
' with the other channels' notes shown faintly behind. Refill copies the score's notes into a
' private list, with their start and finish turned into seconds. Painting, hit-testing and
' selection then work only from that list, so Refill must run again after each change to the
' score. Mouse input goes Press, DragTo, Release: the press picks what the held button does, drags
' only update pending deltas that are drawn as a preview, and the release turns them into a single
' edit step. Every edit passes through Take, which refuses while FrozenWhy is set and otherwise
' hands the step to Taking and reports a refusal through Said.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports FenreVel

''' <summary>A piano-roll note editor: a pitch lane and a note lane you scroll vertically, plus a
''' piano keyboard that plays notes and a timer that scrolls horizontally. The lane gridlines
''' and the ruler's bars come from one source (Lines), so they always agree.
''' Edits are handed to the form as steps through Taking, and sound through the Hearing and
''' Hushing delegates the form wires to the synthesizer.</summary>
Public Class MidiRoll : Inherits Control

    ''' <summary>A note of the score, drawn and hit-tested.</summary>
    Private Structure RollNote
        ''' <summary>
        ''' Matches the score item's Id; the selection, hit-testing, Find and every edit step refer
        ''' to notes by it.
        ''' </summary>
        Public Id As Integer
        Public Channel As Integer
        Public Pitch As Integer
        Public Velocity As Integer
        Public Tick As Long
        ''' <summary>
        ''' Never negative: Refill clamps it at zero.
        ''' </summary>
        Public Length As Long
        Public Start As Double 'In seconds.
        ''' <summary>
        ''' Tick plus Length converted through the tempo map, so under tempo changes it is not Start
        ''' plus a fixed time per tick.
        ''' </summary>
        Public Finish As Double
    End Structure

    ''' <summary>What a held mouse button is doing.</summary>
    Private Enum Holding
        ''' <summary>
        ''' None means no press is in progress; IsHolding tests for it, and LetGo and Release put it
        ''' back.
        ''' </summary>
        None
        Move
        ''' <summary>
        ''' Dragging the right end of a note to change the length of every chosen note.
        ''' </summary>
        Resize
        ''' <summary>
        ''' A rubber band that chooses the notes it touches.
        ''' </summary>
        Band
        Keys
        ''' <summary>
        ''' Dragging in the ruler to move the playhead.
        ''' </summary>
        Ruler
    End Enum

    ''' <summary>The ruler across the top, and the piano keyboard at the left of the lane.</summary>
    Public Const RulerHeight As Integer = 20
    Public Const KeyWidth As Integer = 104
    ''' <summary>
    ''' Width in pixels at a note's right end that grabs it for resizing; notes narrower than twice
    ''' this have no end to grab.
    ''' </summary>
    Private Const EndReach As Integer = 5
    ''' <summary>
    ''' Pixels the pointer must travel from the press, in X or in Y, before a drag counts; smaller
    ''' jitter leaves Moved false, so a plain click moves nothing.
    ''' </summary>
    Private Const Wobble As Integer = 3

    ''' <summary>
    ''' Carries refusal reasons from Take and summaries such as "Moved 2 notes."
    ''' </summary>
    Public Event Said(Words As String)
    Public Event ScrollChanged()
    Public Event SelectionChanged()

    ''' <summary>
    ''' The snapshot built by Refill; it is replaced whole, never edited in place.
    ''' </summary>
    Private Notes As New List(Of RollNote)
    ''' <summary>
    ''' Holds only ids of the current channel: Choose filters, and Channel and Refill prune.
    ''' </summary>
    Private ReadOnly Chosen_ As New HashSet(Of Integer)
    Private _View As New TimeView
    Private _Channel As Integer = 1
    Private _RowHeight As Integer = 12
    Private _Scroll As Integer = 0
    ''' <summary>
    ''' Divisions of a whole note per grid line, kept between 1 and 64 by GridDivision.
    ''' </summary>
    Private _Division As Integer = 8

    ''' <summary>The score to draw and edit.</summary>
    Friend GetScore As Func(Of MidiScore) = Function() Nothing

    ''' <summary>Applies an edit step to the score; says why it was refused, or nothing.</summary>
    Friend Taking As Func(Of MidiStep, String) = Function(S) "There is no score."

    ''' <summary>Plays a note, and hushes it again.</summary>
    Friend Hearing As Action(Of Integer, Integer, Integer)
    ''' <summary>
    ''' Both may stay unset; Hear and Hush call them through ?.Invoke, so nothing sounds until the
    ''' form assigns them.
    ''' </summary>
    Friend Hushing As Action

    ''' <summary>When not empty, every edit is refused with this reason, which is also shown
    ''' over the lane.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property FrozenWhy As String = ""

    ''' <summary>The notes sounded and hushed, newest last, at most a hundred.</summary>
    Public ReadOnly Property Heard As New List(Of String)

    ''' <summary>
    ''' The answer of the last Take: the refusal reason, or empty when the step was accepted.
    ''' </summary>
    Private _LastWhy As String = ""

    Private Hold As Holding = Holding.None
    ''' <summary>
    ''' Where the press landed; DragTo measures Wobble from it, and it is one corner of the band.
    ''' </summary>
    Private PressPoint As Point
    ''' <summary>
    ''' The tick and pitch under the press; drags measure their offsets from these rather than from
    ''' the note itself.
    ''' </summary>
    Private PressTick As Long
    Private PressPitch As Integer
    ''' <summary>
    ''' A copy of the pressed note as it was at the press; the drag offset is applied to it and
    ''' snapped, so it lands on the grid and the other chosen notes keep their distance from it.
    ''' </summary>
    Private Anchor As RollNote
    ''' <summary>
    ''' Copying is set by Shift on a move press; Moved is set once the pointer leaves the Wobble
    ''' box.
    ''' </summary>
    Private Copying, Moved As Boolean
    ''' <summary>
    ''' Pending changes for the held notes: DrawNotes draws them as a preview, and Release applies
    ''' them in one step.
    ''' </summary>
    Private DeltaTick, DeltaLength As Long
    Private DeltaPitch As Integer
    ''' <summary>
    ''' The pitch now sounding, or -1; drags compare against it so a note is played again only when
    ''' the pitch changes.
    ''' </summary>
    Private SoundingPitch As Integer = -1
    Private BandTo As Point
    ''' <summary>
    ''' The selection as it stood at a band press, which the band adds to rather than replaces.
    ''' </summary>
    Private BandBase As New HashSet(Of Integer)

    ''' <summary>What you last copied.</summary>
    Private Held As New List(Of RollPiece)

    Public Sub New()
        ' Double buffering and user painting keep the full redraw from flickering, and
        ' ResizeRedraw repaints on every size change.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.Selectable Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.FromArgb(30, 30, 30)
        ForeColor = Color.Gainsboro
        Font = New Font("Segoe UI", 8.0!)
        ' Any change to the shared view repaints the roll.
        AddHandler _View.Changed, AddressOf ViewChanged
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Unhooks from the view, whose Changed event would otherwise keep a reference to this
        ' control.
        If disposing AndAlso _View IsNot Nothing Then RemoveHandler _View.Changed, AddressOf ViewChanged
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>The shared time view; replace it and the roll follows.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property View As TimeView
        Get
            Return _View
        End Get
        Set(value As TimeView)
            ' Moves the handler from the old view to the new one, so only the current view
            ' repaints the roll.
            If value Is Nothing OrElse ReferenceEquals(value, _View) Then Return
            RemoveHandler _View.Changed, AddressOf ViewChanged
            _View = value
            AddHandler _View.Changed, AddressOf ViewChanged
            Invalidate()
        End Set
    End Property

    Private Sub ViewChanged()
        Invalidate()
    End Sub

    Private ReadOnly Property Score As MidiScore
        Get
            ' Calls the form's delegate on each use, so every read sees the current score; the
            ' default delegate gives Nothing.
            Return GetScore.Invoke()
        End Get
    End Property

    ''' <summary>Which channel you are editing.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Channel As Integer
        Get
            Return _Channel
        End Get
        Set(value As Integer)
            ' For example, 0 becomes 1 and 20 becomes 16.
            Dim C As Integer = Math.Max(1, Math.Min(16, value))
            If C <> _Channel Then
                _Channel = C
                ' The selection may hold only the current channel's ids, so it is emptied, and
                ' SelectionChanged is raised only when something was chosen.
                If Chosen_.Count > 0 Then Chosen_.Clear() : RaiseEvent SelectionChanged()
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>The ids of the notes chosen, all of them of the current channel.</summary>
    Public ReadOnly Property Chosen As IReadOnlyCollection(Of Integer)
        Get
            Return Chosen_
        End Get
    End Property

    ''' <summary>Chooses these notes, those of the current channel, instead of what was chosen.</summary>
    Public Sub Choose(Ids As IEnumerable(Of Integer))
        ' Nothing counts as no ids, and ids that are unknown or of another channel are dropped
        ' without a word; SelectionChanged is raised even when the choice did not change.
        Chosen_.Clear()
        Dim Mine As HashSet(Of Integer) = ChannelIds()
        For Each Id As Integer In If(Ids, Enumerable.Empty(Of Integer)())
            If Mine.Contains(Id) Then Chosen_.Add(Id)
        Next
        Invalidate()
        RaiseEvent SelectionChanged()
    End Sub

    ''' <summary>Chooses all of the current channel's notes.</summary>
    Public Sub ChooseAll()
        Choose(ChannelIds())
    End Sub

    Private Function ChannelIds() As HashSet(Of Integer)
        ' Read from the Refill snapshot, not the live score, so notes added since the last Refill
        ' are not yet included.
        Return New HashSet(Of Integer)(
            Notes.Where(Function(N) N.Channel = _Channel).Select(Function(N) N.Id))
    End Function

    ''' <summary>The division of the whole note each grid line falls on.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property GridDivision As Integer
        Get
            Return _Division
        End Get
        Set(value As Integer)
            _Division = Math.Max(1, Math.Min(64, value))
            Invalidate()
        End Set
    End Property

    ''' <summary>How many ticks one grid line is worth.</summary>
    Public ReadOnly Property GridTicks As Long
        Get
            Dim Now_ As MidiScore = Score
            Dim Ppq As Integer = If(Now_ Is Nothing, 480, Now_.Ppq)
            ' Ppq times four ticks is a whole note: at Ppq 480 and division 8 a line is 240 ticks,
            ' and at Ppq 96 and division 64 it is 6. With no score, a Ppq of 480 is assumed, and
            ' the result is never below 1.
            Return Math.Max(1L, Ppq * 4L \ _Division)
        End Get
    End Property

    ''' <summary>Tick rounded to the nearest grid line.</summary>
    Public Function Snap(Tick As Long) As Long
        Dim Size As Long = GridTicks
        ' Halves round away from zero: on a 240-tick grid, 119 gives 0, 120 gives 240 and 361
        ' gives 480.
        Return CLng(Math.Round(Tick / CDbl(Size), MidpointRounding.AwayFromZero)) * Size
    End Function

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property RowHeight As Integer
        Get
            Return _RowHeight
        End Get
        Set(value As Integer)
            _RowHeight = Math.Max(6, Math.Min(32, value))
            ' Setting ScrollTop again clamps the scroll to the MaxScroll of the new row height.
            ScrollTop = _Scroll
            Invalidate()
        End Set
    End Property

    ''' <summary>How many pixels the lane is scrolled down from the highest pitch.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ScrollTop As Integer
        Get
            Return _Scroll
        End Get
        Set(value As Integer)
            ' Clamped to 0..MaxScroll, and an unchanged value returns early, so ScrollChanged
            ' fires only on a real move.
            Dim Chosen As Integer = Math.Max(0, Math.Min(MaxScroll, value))
            If Chosen = _Scroll Then Return
            _Scroll = Chosen
            Invalidate()
            RaiseEvent ScrollChanged()
        End Set
    End Property

    Public ReadOnly Property MaxScroll As Integer
        Get
            ' All 128 pitches stacked minus the visible lane: with rows of 12 the roll is 1536 px,
            ' and a client 420 px high shows 400 of them, so the maximum is 1136; it is zero when
            ' the whole keyboard fits.
            Return Math.Max(0, (128 * _RowHeight) - (ClientSize.Height - RulerHeight))
        End Get
    End Property

    ''' <summary>Centers the lane on this pitch.</summary>
    Public Sub CenterOn(Pitch As Integer)
        ' With rows of 12 and 400 px visible, pitch 60 gives 67 × 12 − 200 = 604; the ScrollTop
        ' setter clamps the result.
        ScrollTop = ((127 - Pitch) * _RowHeight) - ((ClientSize.Height - RulerHeight) \ 2)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Clamps the scroll to the new MaxScroll; ScrollChanged is raised even when the scroll
        ' stayed, since its range may have changed.
        ScrollTop = _Scroll
        RaiseEvent ScrollChanged()
    End Sub

    ''' <summary>Reads the channel's notes out of the score; the form calls this after anything
    ''' changes one.</summary>
    Public Sub Refill()
        Dim Now_ As MidiScore = Score, Next_ As New List(Of RollNote)
        If Now_ IsNot Nothing Then
            ' Each note's start and end are converted to seconds once here, so painting and
            ' hit-testing need no tempo lookups.
            Dim Timing_ As TempoMap = Now_.Timing()
            For Each I As MidiItem In Now_.Notes()
                Next_.Add(New RollNote With {
                    .Id = I.Id, .Channel = I.Channel, .Pitch = I.Number, .Velocity = I.Value,
                    .Tick = I.Tick, .Length = Math.Max(0L, I.Length),
                    .Start = Timing_.TickToSeconds(I.Tick),
                    .Finish = Timing_.TickToSeconds(I.Tick + Math.Max(0L, I.Length))})
            Next
        End If
        ' The new list replaces the old one whole, so notes deleted from the score disappear from
        ' the roll.
        Notes = Next_
        Dim Mine As HashSet(Of Integer) = ChannelIds()
        Dim Was As Integer = Chosen_.Count
        ' Drops chosen ids that are no longer on this channel, and raises SelectionChanged only
        ' when some were dropped.
        Chosen_.RemoveWhere(Function(Id) Not Mine.Contains(Id))
        If Chosen_.Count <> Was Then RaiseEvent SelectionChanged()
        Invalidate()
    End Sub

    ''' <summary>The pitch between the lowest and the highest notes already on this channel, or 60.</summary>
    Public Function MiddleOf(Channel As Integer) As Integer
        Dim Held As List(Of RollNote) = Notes.Where(Function(N) N.Channel = Channel).ToList()
        If Held.Count = 0 Then Return 60
        ' Integer midpoint: pitches from 48 to 67 give 57.
        Return (Held.Min(Function(N) N.Pitch) + Held.Max(Function(N) N.Pitch)) \ 2
    End Function

    Private ReadOnly Property LaneWidth As Integer
        Get
            ' Never below 1, so SecondsAt never divides by zero on a narrow control.
            Return Math.Max(1, ClientSize.Width - KeyWidth)
        End Get
    End Property

    ''' <summary>The x that a moment falls at; with no span, everything falls at the keys' edge.</summary>
    Public Function XFor(Seconds As Double) As Single
        If _View.Span <= 0 Then Return KeyWidth
        ' Linear across the lane: with Start 10, Span 5 and a 500-px lane, 12.5 s falls at 104 +
        ' 250 = 354.
        Return CSng(KeyWidth + (Seconds - _View.Start) / _View.Span * LaneWidth)
    End Function

    ''' <summary>The moment under an x.</summary>
    Public Function SecondsAt(X As Single) As Double
        ' The inverse of XFor; it does not check Span, so with a zero span every x gives Start.
        Return _View.Start + (X - KeyWidth) / LaneWidth * _View.Span
    End Function

    ''' <summary>The tick under an x, on the score's tempo map.</summary>
    Public Function TickAt(X As Single) As Long
        Dim T As MidiScore = Score
        If T Is Nothing Then Return 0L
        ' Moments before zero, to the left of the lane or before the score's start, all give tick
        ' 0.
        Return Math.Max(0L, T.Timing().SecondsToTick(Math.Max(0, SecondsAt(X))))
    End Function

    ''' <summary>The top edge of a pitch row, where pitch 127 is the top of the roll.</summary>
    Public Function YFor(Pitch As Integer) As Integer
        ' With rows of 12 and no scroll, pitch 127 starts at 20 and pitch 60 at 20 + 67 × 12 =
        ' 824.
        Return RulerHeight + ((127 - Pitch) * _RowHeight) - _Scroll
    End Function

    ''' <summary>The pitch a y falls on, clamped to the keyboard's.</summary>
    Public Function PitchAt(Y As Integer) As Integer
        ' The inverse of YFor, floored: with rows of 12 and no scroll, y from 20 to 31 gives 127
        ' and y 32 gives 126; anything outside the keyboard is clamped to 0..127.
        Return Math.Max(0, Math.Min(127, 127 - CInt(Math.Floor((Y - RulerHeight + _Scroll) / CDbl(_RowHeight)))))
    End Function

    Private Function RectOf(Note As RollNote) As Rectangle
        Dim Left As Integer = CInt(XFor(Note.Start)),
            Right As Integer = Math.Max(Left + 3, CInt(XFor(Note.Finish)))
        ' Inset one pixel from the row top and one row-pixel shorter, which leaves a gap between
        ' stacked rows.
        Return New Rectangle(Left, YFor(Note.Pitch) + 1, Right - Left, Math.Max(2, _RowHeight - 1))
    End Function

    ''' <summary>A point a little left of a note's middle, where a drag moves it; (-1, -1) when there is none.</summary>
    Public Function CenterOf(Id As Integer) As Point
        For Each N As RollNote In Notes
            If N.Id = Id Then
                Dim R As Rectangle = RectOf(N)
                ' Stays EndReach left of the middle, but at least a pixel inside the left edge;
                ' for a 40-px note that is 15 px in, well clear of the end zone that starts 35 px
                ' in.
                Return New Point(R.Left + Math.Max(1, (R.Width \ 2) - EndReach), R.Top + (R.Height \ 2))
            End If
        Next
        Return New Point(-1, -1)
    End Function

    ''' <summary>A point on a note's right end, where a drag resizes it; (-1, -1) when there is none.</summary>
    Public Function EndOf(Id As Integer) As Point
        For Each N As RollNote In Notes
            If N.Id = Id Then
                Dim R As Rectangle = RectOf(N)
                ' Two pixels inside the right edge, which falls in the end zone whenever the note
                ' has one, that is when it is at least 10 px wide.
                Return New Point(R.Right - 2, R.Top + (R.Height \ 2))
            End If
        Next
        Return New Point(-1, -1)
    End Function

    ''' <summary>
    ''' Mine picks the current channel's notes when True and every other channel's when False.
    ''' </summary>
    Private Function Under(At As Point, Mine As Boolean, ByRef OnEnd As Boolean) As MidiItem
        OnEnd = False
        ' Points over the keys or the ruler never hit a note.
        If At.X < KeyWidth OrElse At.Y < RulerHeight Then Return Nothing
        For I As Integer = Notes.Count - 1 To 0 Step -1 'The later note draws over the earlier.
            Dim N As RollNote = Notes(I)
            If (N.Channel = _Channel) = Mine Then
                Dim R As Rectangle = RectOf(N)
                If R.Contains(At) Then
                    'A short note has no end to grab; it only moves.
                    OnEnd = R.Width >= EndReach * 2 AndAlso At.X >= R.Right - EndReach
                    ' Gives the live score item rather than the snapshot, or Nothing when there is
                    ' no score or the id is gone from it.
                    Return Score?.Find(N.Id)
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The note under a point, of the current channel; OnEnd when on its end.</summary>
    Public Function NoteAt(At As Point, ByRef OnEnd As Boolean) As MidiItem
        Return Under(At, True, OnEnd)
    End Function

    ''' <summary>A note of another channel under a point; you may only look at it, not touch it.</summary>
    Public Function GhostAt(At As Point) As MidiItem
        Dim OnEnd As Boolean
        ' OnEnd is ignored, since notes of another channel can only be looked at.
        Return Under(At, False, OnEnd)
    End Function

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property LastWhy As String
        Get
            Return _LastWhy
        End Get
        Set(value As String)
            _LastWhy = value
        End Set
    End Property

    Private Function Take(Step_ As MidiStep) As String
        ' A set FrozenWhy refuses without ever calling Taking.
        LastWhy = If(FrozenWhy <> "", FrozenWhy, Taking.Invoke(Step_))
        ' Only refusals are announced here; callers announce their own successes.
        If LastWhy <> "" Then RaiseEvent Said(LastWhy)
        Return LastWhy
    End Function

    Private Function Mine(Ids As IEnumerable(Of Integer)) As List(Of Integer)
        Dim OfThis As HashSet(Of Integer) = ChannelIds()
        ' Distinct makes duplicates count once, so "Moved 2 notes" counts notes, not ids; Nothing
        ' counts as no ids.
        Return If(Ids, Enumerable.Empty(Of Integer)()).Distinct().Where(Function(Id) OfThis.Contains(Id)).ToList()
    End Function

    ''' <summary>Moves these notes of this channel, or copies them when Copy; says why they did not move.</summary>
    Public Function MoveNotes(Ids As IEnumerable(Of Integer), DeltaTick As Long, DeltaPitch As Integer, Optional Copy As Boolean = False) As String
        Dim Try_ As List(Of Integer) = Mine(Ids)
        ' Nothing to do returns empty, the same answer as a success; a copy with no offset still
        ' goes ahead and lays copies on the originals.
        If Try_.Count = 0 OrElse (DeltaTick = 0 AndAlso DeltaPitch = 0 AndAlso Not Copy) Then Return ""
        Dim Now_ As MidiScore = Score
        If Now_ Is Nothing Then Return "There is no score."
        ' Read before the step is taken, because the step is what hands these ids out.
        Dim First As Integer = Now_.NextIdToGive
        Dim Why As String = Take(RollSteps.Moving(Try_, DeltaTick, DeltaPitch, Copy))
        If Why = "" Then
            Choose(If(Copy, Enumerable.Range(First, Try_.Count), Try_)) 'The copies take the next ids.
            ' For example "Copied 3 notes." or "Moved a note."
            RaiseEvent Said((If(Copy, "Copied ", "Moved ")) & Words(Try_.Count) & ".")
        End If
        Return Why
    End Function

    ''' <summary>Lengthens these notes of this channel, all by the same amount; says why they did not.</summary>
    Public Function ResizeNotes(Ids As IEnumerable(Of Integer), DeltaLength As Long) As String
        Dim Try_ As List(Of Integer) = Mine(Ids)
        ' Unlike moving and deleting, a successful resize is not announced through Said.
        If Try_.Count = 0 OrElse DeltaLength = 0 Then Return ""
        Return Take(RollSteps.Resizing(Try_, DeltaLength))
    End Function

    ''' <summary>Deletes these notes of this channel; says why they were not deleted.</summary>
    Public Function DeleteNotes(Ids As IEnumerable(Of Integer)) As String
        Dim Try_ As List(Of Integer) = Mine(Ids)
        If Try_.Count = 0 Then Return ""
        Dim Why As String = Take(RollSteps.Deleting(Try_))
        If Why = "" Then RaiseEvent Said("Deleted " & Words(Try_.Count) & ".")
        Return Why
    End Function

    ''' <summary>Makes a note, one grid line long, of the current channel at this place: its id,
    ''' or -1 when there is no score or nothing was made. Free places it at the tick itself
    ''' instead of the grid line before it.</summary>
    Public Function CreateNote(Tick As Long, Pitch As Integer, Optional Free As Boolean = False) As Integer
        Dim Now_ As MidiScore = Score
        If Now_ Is Nothing Then Return -1
        Dim Size As Long = GridTicks,
            At As Long = If(Free, Math.Max(0L, Tick), Math.Max(0L, Tick \ Size * Size)),
            Id As Integer = Now_.NextIdToGive
        ' The note is one grid line long at velocity 90, and a refusal gives -1.
        If Take(RollSteps.Making(_Channel, At, Pitch, Size, 90)) <> "" Then Return -1
        Choose({Id})
        Return Id
    End Function

    Private Shared Function Words(Count As Integer) As String
        ' One gives "a note", any other count "N notes", including "0 notes".
        Return If(Count = 1, "a note", Count & " notes")
    End Function

    Private Sub Hear(Pitch As Integer, Velocity As Integer)
        ' Entries read like "on 1:60"; once past a hundred the oldest is dropped.
        _Heard.Add("on " & _Channel & ":" & Pitch)
        If _Heard.Count > 100 Then _Heard.RemoveAt(0)
        ' Velocity is raised to at least 1, since in MIDI a note-on with velocity 0 acts as a
        ' note-off.
        Hearing?.Invoke(_Channel, Pitch, Math.Max(1, Velocity))
    End Sub
    Private Sub Hush()
        ' Hushing takes no pitch; it stops whatever Hearing started.
        _Heard.Add("off")
        If _Heard.Count > 100 Then _Heard.RemoveAt(0)
        Hushing?.Invoke()
    End Sub

    ''' <summary>True when a press is waiting to be let go of.</summary>
    Public ReadOnly Property IsHolding As Boolean
        Get
            Return Hold <> Holding.None
        End Get
    End Property

    ''' <summary>Takes a press of the left button. Clicks is how many there were; a second one
    ''' on an empty place makes a note.</summary>
    Public Sub Press(At As Point, Modifiers As Keys, Optional Clicks As Integer = 1)
        Dim Ctrl As Boolean = (Modifiers And Keys.Control) = Keys.Control,
            Shft As Boolean = (Modifiers And Keys.Shift) = Keys.Shift,
            OnEnd As Boolean
        PressPoint = At
        Moved = False
        DeltaTick = 0 : DeltaPitch = 0 : DeltaLength = 0
        ' Only the ruler to the right of the keys moves the playhead; the corner above the keys
        ' falls through to the keys branch.
        If At.Y < RulerHeight AndAlso At.X >= KeyWidth Then
            Hold = Holding.Ruler
            ' The playhead jumps on the press itself, and DragTo keeps moving it.
            _View.Position = SecondsAt(At.X)
            Return
        End If
        If At.X < KeyWidth Then
            Hold = Holding.Keys
            SoundingPitch = PitchAt(At.Y)
            Hear(SoundingPitch, 100)
            Return
        End If
        Dim Note As MidiItem = NoteAt(At, OnEnd)
        ' A second click on an empty place makes a note, with Control placing it at the exact
        ' tick; a second click on a note only ends the hold.
        If Clicks >= 2 Then
            Hold = Holding.None
            ' Only a positive id counts as made; the new note sounds and holds like a key until
            ' the button is let go.
            If Note Is Nothing AndAlso CreateNote(TickAt(At.X), PitchAt(At.Y), Ctrl) > 0 Then
                SoundingPitch = PitchAt(At.Y)
                Hear(SoundingPitch, 90)
                Hold = Holding.Keys 'So you hear it until you let go.
            End If
            Return
        End If
        If Note IsNot Nothing Then
            ' Control-clicking a chosen note only takes it out of the choice and starts no drag.
            If Ctrl AndAlso Chosen_.Contains(Note.Id) Then
                Chosen_.Remove(Note.Id)
                Hold = Holding.None
                Invalidate()
                RaiseEvent SelectionChanged()
                Return
            End If
            ' Control adds the note; a plain click on an unchosen note chooses only it, while a
            ' plain click on a chosen one keeps the whole choice so the group drags together.
            If Ctrl Then
                Chosen_.Add(Note.Id)
            ElseIf Not Chosen_.Contains(Note.Id) Then
                Chosen_.Clear() : Chosen_.Add(Note.Id)
            End If
            RaiseEvent SelectionChanged()
            ' The snapshot's copy of the pressed note becomes the anchor that DragTo offsets and
            ' snaps.
            Anchor = Notes.First(Function(N) N.Id = Note.Id)
            PressTick = TickAt(At.X)
            PressPitch = PitchAt(At.Y)
            Hold = If(OnEnd, Holding.Resize, Holding.Move)
            ' Shift copies only on a move; a resize ignores it.
            Copying = Shft AndAlso Not OnEnd
            SoundingPitch = Note.Number
            ' Sounds the pressed note at its own velocity.
            Hear(Note.Number, Note.Value)
        Else
            ' A press on an empty place clears the choice unless Control is held, in which case
            ' the band adds to it.
            If Not Ctrl AndAlso Chosen_.Count > 0 Then
                Chosen_.Clear() : RaiseEvent SelectionChanged()
            End If
            BandBase = New HashSet(Of Integer)(Chosen_)
            BandTo = At
            Hold = Holding.Band
        End If
        Invalidate()
    End Sub

    ''' <summary>The held button moves to here.</summary>
    Public Sub DragTo(At As Point, Modifiers As Keys)
        ' Ignored until the pointer leaves the Wobble box around the press; after that, every
        ' small move counts.
        If Hold = Holding.None OrElse (Not Moved AndAlso
                Math.Abs(At.X - PressPoint.X) < Wobble AndAlso Math.Abs(At.Y - PressPoint.Y) < Wobble) Then Return
        Moved = True
        ' Control during a drag places freely, without snapping to the grid.
        Dim Lets As Boolean = (Modifiers And Keys.Control) = Keys.Control, Now_ As MidiScore = Score
        Select Case Hold
            Case Holding.Ruler
                _View.Position = SecondsAt(At.X)
            Case Holding.Keys
                Dim Pitch As Integer = PitchAt(At.Y)
                ' A new pitch sounds only when the pointer reaches a different key.
                If Pitch <> SoundingPitch Then SoundingPitch = Pitch : Hear(Pitch, 100)
            Case Holding.Band
                BandTo = At
                Dim Box As Rectangle = Band()
                ' Rebuilt from BandBase on each move, so shrinking the band lets go of notes it no
                ' longer touches while notes chosen before the press stay.
                Chosen_.Clear()
                Chosen_.UnionWith(BandBase)
                For Each N As RollNote In Notes
                    If N.Channel = _Channel AndAlso RectOf(N).IntersectsWith(Box) Then Chosen_.Add(N.Id)
                Next
                RaiseEvent SelectionChanged()
            Case Holding.Move
                If Now_ Is Nothing Then Return
                ' The offset is the tick under the pointer minus the tick under the press, added
                ' to the anchor; on a 240-tick grid an anchor at 250 dragged by 100 lands at 350,
                ' which snaps to 240, giving a DeltaTick of -10.
                Dim AsTick As Long = TickAt(At.X) - PressTick, Here As Long = Anchor.Tick + AsTick
                If Not Lets Then Here = Snap(Here)
                Dim Chosen As List(Of RollNote) = Notes.Where(Function(N) Chosen_.Contains(N.Id)).ToList()
                ' The earliest chosen note may not pass tick 0: if it sits at 120, a delta of -300
                ' becomes -120; nothing bounds the delta later in time.
                DeltaTick = Math.Max(-Chosen.Min(Function(N) N.Tick), Here - Anchor.Tick)
                Dim ByPitch As Integer = PitchAt(At.Y) - PressPitch
                ' Keeps every chosen pitch within 0..127: with chosen pitches from 60 to 120, a
                ' drag of +10 becomes +7.
                DeltaPitch = Math.Max(-Chosen.Min(Function(N) N.Pitch),
                                      Math.Min(127 - Chosen.Max(Function(N) N.Pitch), ByPitch))
                Dim AtPitch As Integer = Anchor.Pitch + DeltaPitch
                ' Plays the anchor's new pitch, at its velocity, each time it changes.
                If AtPitch <> SoundingPitch Then SoundingPitch = AtPitch : Hear(AtPitch, Anchor.Velocity)
            Case Holding.Resize
                If Now_ Is Nothing Then Return
                Dim AsTick As Long = TickAt(At.X) - PressTick,
                    FromEnd As Long = Anchor.Tick + Anchor.Length,
                    Landing As Long = FromEnd + AsTick
                If Not Lets Then Landing = Snap(Landing)
                ' The anchor keeps at least one grid line, or one tick when free: an anchor at
                ' 480, 240 long, dragged back 300 lands at 420, snaps to 480 and is raised to 720,
                ' so the delta is 0.
                Landing = Math.Max(Landing, Anchor.Tick + If(Lets, 1L, GridTicks))
                ' One delta for every chosen note, clamped so the shortest keeps at least one
                ' tick: if it is 60 ticks, the delta cannot go below -59.
                DeltaLength = Math.Max(1 - Notes.Where(Function(N) Chosen_.Contains(N.Id)).Min(Function(N) N.Length),
                                       Landing - FromEnd)
        End Select
        Invalidate()
    End Sub

    ''' <summary>The held button is let go of here.</summary>
    Public Sub Release(At As Point)
        ' Hold is cleared first, so the paint after the step no longer draws a preview.
        Dim Was As Holding = Hold
        Hold = Holding.None
        Select Case Was
            Case Holding.Move
                Hush()
                ' Only a real drag with an offset edits; a click just chooses and sounds the note.
                If Moved AndAlso (DeltaTick <> 0 OrElse DeltaPitch <> 0) Then
                    MoveNotes(Chosen_.ToList(), DeltaTick, DeltaPitch, Copying)
                End If
            Case Holding.Resize
                Hush()
                If Moved AndAlso DeltaLength <> 0 Then ResizeNotes(Chosen_.ToList(), DeltaLength)
            Case Holding.Keys
                Hush()
        End Select
        ' The ruler and the band need no final step, since the playhead and the choice were
        ' already changed during the drag.
        DeltaTick = 0 : DeltaPitch = 0 : DeltaLength = 0 : Copying = False
        Invalidate()
    End Sub

    Private Function Band() As Rectangle
        ' The +1 gives even a zero-size band a 1 × 1 box, so it can still touch a note.
        Return Rectangle.FromLTRB(Math.Min(PressPoint.X, BandTo.X), Math.Min(PressPoint.Y, BandTo.Y),
                                  Math.Max(PressPoint.X, BandTo.X) + 1, Math.Max(PressPoint.Y, BandTo.Y) + 1)
    End Function

    ''' <summary>Chooses all of this channel's notes that touch a box in the lane.</summary>
    Public Sub ChooseIn(Box As Rectangle, Optional Adding As Boolean = False)
        ' Box is in the control's pixels; Adding keeps what was already chosen.
        If Not Adding Then Chosen_.Clear()
        For Each N As RollNote In Notes
            If N.Channel = _Channel AndAlso RectOf(N).IntersectsWith(Box) Then Chosen_.Add(N.Id)
        Next
        Invalidate()
        RaiseEvent SelectionChanged()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        ' Taking focus lets the arrow keys and key gestures reach the roll after a click.
        Focus()
        Press(e.Location, ModifierKeys, e.Clicks)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' During a hold, moves drive the drag; otherwise they only set the cursor: resize on a
        ' note's end, move on its body, a hand over the keys.
        If Hold <> Holding.None Then DragTo(e.Location, ModifierKeys) : Return
        Dim OnEnd As Boolean, Note As MidiItem = NoteAt(e.Location, OnEnd)
        Cursor = If(Note Is Nothing,
                    (If(e.X < KeyWidth, Cursors.Hand, Cursors.Default)),
                    (If(OnEnd, Cursors.SizeWE, Cursors.SizeAll)))
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then Release(e.Location)
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' The wheel works around the moment under the pointer, with x clamped to the lane's left
        ' edge; the callback moves ScrollTop three rows per unit of Toward, up when Toward is
        ' positive.
        Wheel.Apply(_View, SecondsAt(Math.Max(KeyWidth, e.X)), e.Delta, ModifierKeys,
                    Sub(Toward) ScrollTop = _Scroll - (Toward * 3 * _RowHeight), WheelUse.Scroll)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Left, Up, Right and Down are consecutive in the Keys enum, so this range claims the four
        ' arrows as input rather than focus movement.
        If (keyData And Keys.KeyCode) >= Keys.Left AndAlso (keyData And Keys.KeyCode) <= Keys.Down Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function

    ''' <summary>
    ''' Raised for the Play gesture; the roll leaves the playing to whoever listens.
    ''' </summary>
    Public Event PlayAsked()

    ''' <summary>The gestures of the keyboard that this editor turns into edits; True when it turned one.</summary>
    Public Function Keyed(Verb As KeyVerb) As Boolean
        ' True means the gesture was taken, not that the edit succeeded: Delete, Cut and the
        ' nudges return True even when Take refuses.
        Select Case Verb
            Case KeyVerb.Deselect : Return LetGo()
            Case KeyVerb.Delete
                If Chosen_.Count = 0 Then Return False
                DeleteNotes(Chosen_.ToList())
            Case KeyVerb.SelectAll : ChooseAll()
            Case KeyVerb.Play : RaiseEvent PlayAsked()
            Case KeyVerb.Copy
                If Chosen_.Count = 0 Then Return False
                Copied()
            Case KeyVerb.Cut
                If Chosen_.Count = 0 Then Return False
                ' Copies first, so the held pieces exist before the notes are deleted.
                Copied() : DeleteNotes(Chosen_.ToList())
            Case KeyVerb.Paste
                If Held.Count = 0 Then Return False
                Pasted()
            Case KeyVerb.NudgeLeft, KeyVerb.NudgeRight
                If Chosen_.Count = 0 Then Return False
                Dim First As Long = Notes.Where(Function(N) Chosen_.Contains(N.Id)).Min(Function(N) N.Tick)
                ' Nudging left stops at tick 0: on a 240-tick grid with the earliest chosen note
                ' at 100 the delta is -100, and at 0 it is 0, which MoveNotes treats as nothing to
                ' do.
                MoveNotes(Chosen_.ToList(), If(Verb = KeyVerb.NudgeRight, GridTicks, -Math.Min(GridTicks, First)), 0)
            Case KeyVerb.NudgeUp, KeyVerb.NudgeDown, KeyVerb.OctaveUp, KeyVerb.OctaveDown
                If Chosen_.Count = 0 Then Return False
                Dim Step_ As Integer = If(Verb = KeyVerb.NudgeUp OrElse Verb = KeyVerb.OctaveUp, 1, -1)
                ' One semitone or twelve; unlike a drag, no clamp to 0..127 is applied here.
                MoveNotes(Chosen_.ToList(), 0,
                          Step_ * If(Verb = KeyVerb.OctaveUp OrElse Verb = KeyVerb.OctaveDown, 12, 1))
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>Lets go of a held note, or abandons a choice; True when it had something to let go of.</summary>
    Public Function LetGo() As Boolean
        ' A held press is abandoned without applying its deltas; only when nothing is held does
        ' the call clear the choice, so one call does one or the other.
        If Hold <> Holding.None Then
            Hold = Holding.None : Hush()
            DeltaTick = 0 : DeltaPitch = 0 : DeltaLength = 0
            Invalidate()
            Return True
        End If
        If Chosen_.Count = 0 Then Return False
        Choose(Enumerable.Empty(Of Integer)())
        Return True
    End Function

    ''' <summary>Holds your chosen notes, measured from the first of them, and says so.</summary>
    Private Sub Copied()
        ' The choice is read from the snapshot, while the pieces are built from the live score, so
        ' notes missing from the score are dropped.
        Dim Taken As List(Of RollNote) = Notes.Where(Function(N) Chosen_.Contains(N.Id)).ToList(), Now_ As MidiScore = Score
        If Taken.Count = 0 OrElse Now_ Is Nothing Then Return
        Dim First As Long = Taken.Min(Function(N) N.Tick)
        Held = Taken.OrderBy(Function(N) N.Tick).Select(Function(N) Now_.Find(N.Id)).
            Where(Function(I) I IsNot Nothing).Select(Function(I) New RollPiece With {
                .Ahead = I.Tick - First, .Pitch = I.Number, .Length = I.Length, .Velocity = I.Value}).ToList()
        RaiseEvent Said("Copied " & Words(Held.Count) & ".")
    End Sub

    ''' <summary>Lays out what you last copied, at the playhead, and chooses the copies.</summary>
    Private Sub Pasted()
        Dim Now_ As MidiScore = Score
        If Now_ Is Nothing OrElse Held.Count = 0 Then Return
        ' The playhead's moment as a tick, clamped at zero.
        Dim Ticks As Long = Math.Max(0L, Now_.Timing().SecondsToTick(Math.Max(0, _View.Position))),
            First As Integer = Now_.NextIdToGive, Copying As List(Of RollPiece) = Held.ToList()
        If Take(RollSteps.Pasting(_Channel, Ticks, Copying)) <> "" Then Return
        ' Chooses the Copying.Count ids that follow First.
        Choose(Enumerable.Range(First, Copying.Count))
        RaiseEvent Said("Pasted " & Words(Copying.Count) & ".")
    End Sub

    ''' <summary>The color that a channel's notes are drawn in, of a small palette.</summary>
    Public Shared Function ChannelColor(Channel As Integer) As Color
        Static Colors() As Color =
            {Color.FromArgb(66, 133, 244), Color.FromArgb(219, 68, 55), Color.FromArgb(244, 180, 0),
             Color.FromArgb(15, 157, 88), Color.FromArgb(171, 71, 188), Color.FromArgb(0, 172, 193),
             Color.FromArgb(255, 112, 67), Color.FromArgb(124, 179, 66), Color.FromArgb(92, 107, 192),
             Color.FromArgb(240, 98, 146), Color.FromArgb(38, 166, 154), Color.FromArgb(255, 202, 40),
             Color.FromArgb(161, 136, 127), Color.FromArgb(126, 87, 194), Color.FromArgb(41, 182, 246),
             Color.FromArgb(212, 225, 87)}
        ' The channel is clamped to 1..16 and made zero-based, so channel 1 takes the first color
        ' and channel 10 the tenth.
        Return Colors((Math.Max(1, Math.Min(16, Channel)) - 1) Mod 16)
    End Function

    Private Shared Function IsBlack(Pitch As Integer) As Boolean
        ' With C at a multiple of 12, these are C#, D#, F#, G# and A#.
        Select Case Pitch Mod 12
            Case 1, 3, 6, 8, 10
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function Mix(A As Color, B As Color, Amount As Double) As Color
        ' Amount is clamped to 0..1 before blending A toward B.
        Dim Chosen As Double = Math.Max(0, Math.Min(1, Amount))
        Return Color.FromArgb(A.R + CByte(B.R - A.R) * Chosen,
                              A.G + CByte(B.G - A.G) * Chosen, A.B + CByte(B.B - A.B) * Chosen)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim G As Graphics = e.Graphics
        G.Clear(BackColor)
        ' Low and High are the pitches at the bottom and top edges, the range every row loop and
        ' cull uses.
        Dim Lane As New Rectangle(KeyWidth, RulerHeight, LaneWidth, Math.Max(1, ClientSize.Height - RulerHeight)),
            Low As Integer = PitchAt(ClientSize.Height), High As Integer = PitchAt(RulerHeight)
        'Each row, sunken when its pitch is a black key.
        G.SetClip(Lane)
        For P As Integer = Low To High
            Dim Top As Integer = YFor(P)
            Using B As New SolidBrush(If(IsBlack(P), Color.FromArgb(24, 24, 26), Color.FromArgb(34, 34, 37)))
                G.FillRectangle(B, Lane.Left, Top, Lane.Width, _RowHeight)
            End Using
            If P Mod 12 = 0 Then 'The bottom of every C.
                Using Pen As New Pen(Color.FromArgb(58, 58, 64))
                    G.DrawLine(Pen, Lane.Left, Top + _RowHeight - 1, Lane.Right, Top + _RowHeight - 1)
                End Using
            End If
        Next
        DrawGrid(G, Lane)
        DrawNotes(G)
        ' The band is drawn only after the drag passes Wobble, so a plain click shows no box.
        If Hold = Holding.Band AndAlso Moved Then
            Dim Box As Rectangle = Band()
            Using B As New SolidBrush(Color.FromArgb(40, 120, 170, 255))
                G.FillRectangle(B, Box)
            End Using
            Using Pen As New Pen(Color.FromArgb(200, 140, 190, 255))
                G.DrawRectangle(Pen, Box)
            End Using
        End If
        G.ResetClip()
        'Keys and ruler over the gridlines and notes.
        DrawRuler(G)
        DrawKeys(G)
        'The playhead.
        If _View.Position >= _View.Start AndAlso _View.Position <= _View.Finish Then
            Dim X As Integer = CInt(XFor(_View.Position))
            Using Pen As New Pen(Color.FromArgb(230, 60, 60))
                G.DrawLine(Pen, X, 0, X, ClientSize.Height)
            End Using
        End If
        'Why edits are refused, over the note lane just below the ruler.
        If FrozenWhy <> "" Then
            TextRenderer.DrawText(G, FrozenWhy, Font,
                New Rectangle(KeyWidth + 8, 24, LaneWidth - 16, 18), Color.FromArgb(255, 200, 120),
                TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        End If
    End Sub

    Private Sub DrawGrid(G As Graphics, Lane As Rectangle)
        Dim Now_ As MidiScore = Score
        ' Without a score or a positive span there is no time axis to draw lines on.
        If Now_ Is Nothing OrElse _View.Span <= 0 Then Return
        Dim Timing_ As TempoMap = Now_.Timing(),
            FirstTick As Long = Timing_.SecondsToTick(Math.Max(0, _View.Start)),
            LastTick As Long = Timing_.SecondsToTick(Math.Max(0, _View.Finish)) + 1,
            Grid As Long = GridTicks
        Using Every As New Pen(Color.FromArgb(96, 96, 104)),
              Every8 As New Pen(Color.FromArgb(60, 60, 66)),
              Every16 As New Pen(Color.FromArgb(44, 44, 50))
            For Each R As (Tick As Long, Beat As Boolean, Half As Boolean) In
                    Lines(Now_, FirstTick, LastTick, Grid)
                Dim X As Integer = CInt(XFor(Timing_.TickToSeconds(R.Tick)))
                ' Lines on a bar take the brightest pen, lines on a beat the middle one, and the
                ' rest the faintest.
                G.DrawLine(If(R.Beat, Every, If(R.Half, Every8, Every16)), X, Lane.Top, X, Lane.Bottom)
            Next
        End Using
    End Sub

    Private Sub DrawNotes(G As Graphics)
        Dim Client As Size = ClientSize,
            Low As Integer = PitchAt(Client.Height), High As Integer = PitchAt(RulerHeight),
            Smoothing As SmoothingMode = G.SmoothingMode
        ' Smoothing is turned off for crisp rectangles, and the caller's mode is restored at the
        ' end.
        G.SmoothingMode = SmoothingMode.None
        'The other channels', behind this channel's notes, which you may see but not touch.
        For Each N As RollNote In Notes
            ' Culled to the visible pitches and moments before drawing.
            If N.Channel <> _Channel AndAlso N.Pitch >= Low AndAlso N.Pitch <= High AndAlso
               N.Finish >= _View.Start AndAlso N.Start <= _View.Finish Then
                Using Brush As New SolidBrush(Color.FromArgb(90, ChannelColor(N.Channel)))
                    G.FillRectangle(Brush, RectOf(N))
                End Using
            End If
        Next
        'This channel's, the held ones drawn where they will lie.
        Dim Color_ As Color = ChannelColor(_Channel),
            Now_ As MidiScore = Score, Timing_ As TempoMap = If(Now_ Is Nothing, Nothing, Now_.Timing()),
            Dragging As Boolean = (Hold = Holding.Move OrElse Hold = Holding.Resize) AndAlso Moved
        For Each N As RollNote In Notes
            If N.Channel <> _Channel Then Continue For
            Dim Chosen As Boolean = Chosen_.Contains(N.Id), Drawing As RollNote = N
            ' During a real drag the chosen notes are drawn where they will land; when copying, a
            ' faint copy also stays at the original place.
            If Chosen AndAlso Dragging AndAlso Timing_ IsNot Nothing Then
                If Copying Then DrawNote(G, N, Color.FromArgb(110, Color_), False, Low, High)
                Drawing.Tick = N.Tick + DeltaTick : Drawing.Pitch = N.Pitch + DeltaPitch
                ' At least one tick long, matching the clamp in DragTo.
                Drawing.Length = Math.Max(1L, N.Length + DeltaLength)
                Drawing.Start = Timing_.TickToSeconds(Drawing.Tick)
                Drawing.Finish = Timing_.TickToSeconds(Drawing.Tick + Drawing.Length)
            End If
            ' Softer notes are paler: velocity 127 keeps the channel color, while velocity 0 mixes
            ' it 45% toward white.
            DrawNote(G, Drawing, Mix(Color_, Color.White, CDbl(127 - N.Velocity) / 127 * 0.45), Chosen, Low, High)
        Next
        G.SmoothingMode = Smoothing
    End Sub

    Private Sub DrawNote(G As Graphics, Note As RollNote, Fill As Color, IsChosen As Boolean, Low As Integer, High As Integer)
        ' Notes outside the visible pitches or moments are skipped.
        If Note.Pitch < Low OrElse Note.Pitch > High OrElse Note.Finish < _View.Start OrElse Note.Start > _View.Finish Then Return
        Dim R As Rectangle = RectOf(Note)
        Using Brush As New SolidBrush(Fill)
            G.FillRectangle(Brush, R)
        End Using
        ' Chosen notes get a 2-px white outline; the rest are outlined in their fill darkened by
        ' 80 per channel, floored at zero.
        Using Pen As New Pen(If(IsChosen, Color.White, Color.FromArgb(Math.Max(0, Fill.R - 80), Math.Max(0, Fill.G - 80), Math.Max(0, Fill.B - 80))), If(IsChosen, 2.0!, 1.0!))
            ' One pixel narrower and shorter, so the outline stays inside the filled rectangle.
            G.DrawRectangle(Pen, R.Left, R.Top, Math.Max(1, R.Width - 1), Math.Max(1, R.Height - 1))
        End Using
    End Sub

    Private Sub DrawRuler(G As Graphics)
        Using Brush As New SolidBrush(Color.FromArgb(46, 46, 50))
            G.FillRectangle(Brush, 0, 0, ClientSize.Width, RulerHeight)
        End Using
        Dim Now_ As MidiScore = Score
        If Now_ Is Nothing OrElse _View.Span <= 0 Then Return
        Dim Timing_ As TempoMap = Now_.Timing(),
            FirstTick As Long = Timing_.SecondsToTick(Math.Max(0, _View.Start)),
            LastTick As Long = Timing_.SecondsToTick(Math.Max(0, _View.Finish)) + 1,
            Grid As Long = GridTicks,
            LastNumberAt As Integer = -100000 'A bar's number is skipped when it would crowd the last one.
        G.SetClip(New Rectangle(KeyWidth, 0, LaneWidth, RulerHeight))
        Using Pen As New Pen(Color.FromArgb(120, 120, 128))
            For Each R As (Tick As Long, Beat As Boolean, Half As Boolean) In
                    Lines(Now_, FirstTick, LastTick, Grid)
                If R.Beat Then
                    Dim X As Integer = CInt(XFor(Timing_.TickToSeconds(R.Tick)))
                    ' Only bars get a tick mark in the ruler.
                    G.DrawLine(Pen, X, 13, X, 19)
                    Dim Measure, Top, Bottom As Integer
                    ' A number is drawn only when Place can locate the bar, and only 34 px or more
                    ' after the last number drawn.
                    If X - LastNumberAt >= 34 AndAlso Now_.Place(R.Tick, Measure, Top, Bottom) Then
                        TextRenderer.DrawText(G, Measure.ToString(), Font,
                            New Point(X + 3, 2), Color.Gainsboro, TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
                        LastNumberAt = X
                    End If
                End If
            Next
        End Using
        G.ResetClip()
    End Sub

    Private Sub DrawKeys(G As Graphics)
        Dim Strip As New Rectangle(0, RulerHeight, KeyWidth, Math.Max(1, ClientSize.Height - RulerHeight))
        G.SetClip(Strip)
        Using Brush As New SolidBrush(Color.FromArgb(240, 240, 240))
            G.FillRectangle(Brush, Strip)
        End Using
        Dim Drums As Boolean = _Channel = 10 'Channel ten plays names, not notes on a keyboard.
        Dim Low As Integer = PitchAt(ClientSize.Height), High As Integer = PitchAt(RulerHeight)
        Using Line As New Pen(Color.FromArgb(190, 190, 190)), Black As New SolidBrush(Color.FromArgb(40, 40, 40)),
              Pressed As New SolidBrush(Color.FromArgb(120, ChannelColor(_Channel)))
            For P As Integer = Low To High
                Dim Top As Integer = YFor(P)
                If Hold = Holding.Keys AndAlso P = SoundingPitch Then
                    G.FillRectangle(Pressed, 0, Top, KeyWidth, _RowHeight)
                End If
                If Drums Then
                    G.DrawLine(Line, 0, Top + _RowHeight - 1, KeyWidth, Top + _RowHeight - 1)
                    ' Pitches without a drum name fall back to their note name, drawn in gray.
                    Dim Hit As String = MidiNames.DrumName(P)
                    ' Names are drawn only when rows are at least 9 px tall.
                    If _RowHeight >= 9 Then
                        TextRenderer.DrawText(G, If(Hit = "", MidiNames.NoteName(P), Hit), Font,
                            New Rectangle(4, Top, 98, _RowHeight), If(Hit = "", Color.Gray, Color.Black),
                            TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or
                            TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                    End If
                Else
                    If IsBlack(P) Then
                        ' A black key is a dark bar 62 px long from the left edge.
                        G.FillRectangle(Black, 0, Top, 62, _RowHeight)
                    ElseIf P Mod 12 = 0 OrElse P Mod 12 = 5 Then
                        G.DrawLine(Line, 0, Top + _RowHeight - 1, KeyWidth, Top + _RowHeight - 1)
                    End If
                    ' C rows are labeled once rows are at least 8 px tall.
                    If P Mod 12 = 0 AndAlso _RowHeight >= 8 Then
                        TextRenderer.DrawText(G, MidiNames.NoteName(P), Font, New Rectangle(64, Top, 36, _RowHeight),
                            Color.DimGray, TextFormatFlags.VerticalCenter Or TextFormatFlags.Right Or
                            TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                    End If
                End If
            Next
        End Using
        Using Edge As New Pen(Color.FromArgb(90, 90, 90))
            G.DrawLine(Edge, KeyWidth - 1, Strip.Top, KeyWidth - 1, Strip.Bottom)
        End Using
        G.ResetClip()
    End Sub

    ''' <summary>The lines across a span of ticks, bar, beat and grid alike, with whether each
    ''' falls on a bar and on a beat.</summary>
    Private Iterator Function Lines(Now_ As MidiScore, FirstTick As Long, LastTick As Long,
                                    Grid As Long) As IEnumerable(Of (Tick As Long, Beat As Boolean, Half As Boolean))
        ' Pixels per tick are measured over one quarter note at FirstTick, so the density reflects
        ' the tempo at the view's start: a 800-px lane, a 4 s span and a 0.5 s quarter at Ppq 480
        ' give about 0.208.
        Dim Meters As List(Of MidiMeter) = Now_.Meters(), Timing_ As TempoMap = Now_.Timing(),
            PixelsPerTick As Double = LaneWidth / Math.Max(0.000001, _View.Span) *
                (Timing_.TickToSeconds(FirstTick + Now_.Ppq) - Timing_.TickToSeconds(FirstTick)) / Now_.Ppq
        For K As Integer = 0 To Meters.Count - 1
            Dim Current As MidiMeter = Meters(K),
                After_ As Long = If(K + 1 < Meters.Count, Meters(K + 1).Tick, Long.MaxValue)
            ' Meters that end before the view are skipped, and the loop stops at the first meter
            ' that starts after it.
            If After_ <= FirstTick Then Continue For
            If Current.Tick > LastTick Then Exit For
            ' The beat is a whole note over the denominator: at Ppq 480, 3/4 gives a 480-tick beat
            ' and a 1440-tick bar, and 6/8 gives 240 and 1440.
            Dim Beat As Long = Math.Max(1L, Now_.Ppq * 4L \ Current.Denominator),
                Bar As Long = Beat * Current.Numerator,
                Step_ As Long = If(Grid * PixelsPerTick >= 6, Math.Min(Grid, Beat),
                                    If(Beat * PixelsPerTick >= 6, Beat, Bar))
            Dim Subdivisions As Long = 1
            ' When even a bar is under 6 px, lines fall every 2, 4, 8 and so on bars, up to 1024.
            While Bar * Subdivisions * PixelsPerTick < 6 AndAlso Subdivisions < 1024L
                Subdivisions *= 2
            End While
            If Step_ = Bar Then Step_ = Bar * Subdivisions
            Dim Begins As Long = Math.Max(Current.Tick, FirstTick),
                Line As Long = Current.Tick + ((Begins - Current.Tick) \ Step_) * Step_,
                Ends As Long = Math.Min(After_ - 1, LastTick)
            While Line <= Ends
                Dim Since As Long = Line - Current.Tick
                ' The first flag marks a line on a bar and the second a line on a beat, both
                ' counted from the meter's start.
                Yield (Line, Since Mod Bar = 0, Since Mod Beat = 0)
                Line += Step_
            End While
        Next
    End Function

End Class
