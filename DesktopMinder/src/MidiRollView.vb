Imports System.Threading
Imports FenreVel

''' A MIDI editor: the roll indoors, layers of what a channel consists of outdoors. It is
''' the roll already used, joined to a window, exactly as the WAV's waveform and the ABC's
''' staff are. What a channel consists of is drawn beneath the roll as notes set low - to
''' hear them, to learn from them, and to read down to what comes next - and it takes no
''' notice of the channel being worked on, drawing every bit the same. What the roll owns
''' is owned here to pass further, the play switch to speak from, the channel suggested
''' and chosen.
''' So that a long score does not bring every layer drawn at once, the layers stand one
''' above the other in what is made here and what is not, as the layers of an ABC score
''' stand below the title - the channels walked through by scrolling. What this programme
''' suggests a channel with is what stands at the top of the layers; held to is a layer
''' grabbed outdoors.
Public Class MidiRollView
    Inherits Panel

    Private ReadOnly Bar As New SuperToolStrip
    Private ReadOnly ChannelLabel As New ToolStripLabel("Channel")
    Private ReadOnly ChannelList As New ToolStripComboBox With {
        .DropDownStyle = ComboBoxStyle.DropDownList, .AutoSize = False, .Width = 210}
    Private ReadOnly PlayItem As New ToolStripButton("Play")
    Private ReadOnly GridLabel As New ToolStripLabel("Grid")
    Private ReadOnly GridList As New ToolStripComboBox With {
        .DropDownStyle = ComboBoxStyle.DropDownList, .AutoSize = False, .Width = 70}
    Private ReadOnly DeleteItem As New ToolStripButton("Delete")
    Private ReadOnly UndoItem As New ToolStripButton("Undo")
    Private ReadOnly RedoItem As New ToolStripButton("Redo")
    Private ReadOnly Status As New Label
    Private ReadOnly Hints As New ToolTip With {.ShowAlways = True}

    ' The line that zooms; above the panel that holds what a channel consists of, so that
    ' the two share the time as the roll above them does, and so that a wide score is not
    ' forced onto the width of the split around it.
    Private ReadOnly Zoom As New ZoomBar
    Private ReadOnly ZoomHost As New Panel
    Private ReadOnly LayersHost As New Panel
    Private ReadOnly Stack As New Panel
    Private ReadOnly LayersScroll As New VScrollBar
    Private ReadOnly Divider As New Splitter
    Private ReadOnly RollHost As New Panel
    Private ReadOnly RollScroll As New VScrollBar
    Private ReadOnly Roll_ As New MidiRoll
    Private Time As New TimeView     ' A new clock until the programme brings a shared one.
    Private ReadOnly Layers_ As New List(Of LayerMIDI)
    Private Channel_ As Integer = 1
    Private Filling As Boolean
    Private Opened As Boolean
    Private GetScore As Func(Of MidiScore) = Function() Nothing
    Private Undoing As Func(Of Boolean) = Function() False
    Private Redoing As Func(Of Boolean) = Function() False
    Private Voicing As Func(Of Task(Of MidiSynth)) = Nothing

    ' Whether fitting the score in once keeps the room already set, as a score offered to
    ' someone fixed. A fresh file shows all it contains, and keeps the view so.
    Private KeepingRange As Boolean = False

    ' The number of layers the roll pane was last sized for; a number changing the room is
    ' filled for once, as the layers fill it when their channels are swapped.
    Private LayersSized As Integer = -1

    ' What is being played, kept from the timer's ticking; the synth's notes are let off
    ' when it stops, whoever asked it to.
    Private ReadOnly Ticker As New System.Windows.Forms.Timer With {.Interval = 30}
    Private Player As Thread = Nothing
    Private Stopping As CancellationTokenSource = Nothing
    Private PlayFrom As Double = 0
    Private PlayClock As Stopwatch = Nothing
    Private PlayEnds As Double = 0
    Private PlayVoice As MidiSynth = Nothing
    Private Starting As Boolean = False

    ' The beats a window keeps to: the lengths set between and to quarter notes and the like.
    Private Shared ReadOnly Grids() As (Label As String, Value As Integer) = {("1/32", 32),
            ("1/16", 16), ("1/8", 8), ("1/4", 4), ("1/2", 2), ("Bar", 1)}

    Public Sub New()

        Dim Font_ As New Font("Segoe UI", 9.0!)
        BackColor = Color.FromArgb(36, 36, 36)

        With Bar
            .Dock = DockStyle.Top
            .GripStyle = ToolStripGripStyle.Hidden
            .RenderMode = ToolStripRenderMode.System
            .BackColor = Color.White
            .Font = Font_
            .Padding = New Padding(4, 2, 4, 2)
            .ShowItemToolTips = True
        End With
        ChannelList.ToolTipText = "Channel: Choose the channel to work on; its notes are drawn solid and the others faint (or press its layer)"
        ChannelLabel.ToolTipText = ChannelList.ToolTipText
        GridList.ToolTipText = "Grid: Choose what a note's start and end snap to, and how long a new note is (hold Shift to place freely)"
        GridLabel.ToolTipText = GridList.ToolTipText
        Bar.KeyText = KeyMap.TextFor(EditorKind.Midi)
        Bar.SetTip(PlayItem, "Play: Play from the playhead, as the score now stands", KeyVerb.Play)
        Bar.SetTip(DeleteItem, "Delete: Delete the chosen notes", KeyVerb.Delete)
        Bar.SetTip(UndoItem, "Undo: Take back the last change", KeyVerb.Undo)
        Bar.SetTip(RedoItem, "Redo: Make the last change taken back again", KeyVerb.Redo)
        For Each Item In Grids
            GridList.Items.Add(Item.Label)
        Next
        ' Set before the handler is added, so filling the list does not write back to the roll.
        ' FindIndex gives -1 when the roll's grid is not in Grids, leaving none chosen.
        GridList.SelectedIndex = Array.FindIndex(Grids, Function(G) G.Value = Roll_.GridDivision)
        AddHandler ChannelList.SelectedIndexChanged, AddressOf ChannelPicked
        AddHandler GridList.SelectedIndexChanged, Sub()
                                                      ' Max covers the -1 index an empty selection gives.
                                                      Roll_.GridDivision = Grids(Math.Max(0, GridList.SelectedIndex)).Value
                                                  End Sub
        AddHandler PlayItem.Click, Sub() TogglePlay()
        AddHandler DeleteItem.Click, Sub() Roll_.DeleteNotes(Roll_.Chosen.ToList)
        AddHandler UndoItem.Click, Sub() Undo()
        AddHandler RedoItem.Click, Sub() Redo()
        Bar.Items.AddRange({ChannelLabel, ChannelList, New ToolStripSeparator, PlayItem, New ToolStripSeparator,
                            GridLabel, GridList, New ToolStripSeparator, DeleteItem, UndoItem, RedoItem})

        ' The line that says what happens, along the bottom.
        With Status
            .Dock = DockStyle.Bottom
            .Height = 22
            .Font = Font_
            .BackColor = Color.White
            .ForeColor = Color.DimGray
            .Padding = New Padding(6, 3, 6, 0)
        End With

        ' The zoom bar of every editor, its line held against the time the roll is at, and
        ' kept clear on the right by the vertical scrollbar's width.
        Dim VerticalBarWidth = SystemInformation.VerticalScrollBarWidth
        With ZoomHost
            .Dock = DockStyle.Top
            .Height = Zoom.Height
            ' The right padding matches RollScroll's width, so the zoom bar's timeline spans the
            ' same width as the roll beside its scrollbar.
            .Padding = New Padding(0, 0, VerticalBarWidth, 0)
        End With
        With Zoom
            .Dock = DockStyle.Fill
            .View = Time
            .LeftInset = 104
        End With
        ZoomHost.Controls.Add(Zoom)

        ' The layers, in a pane of their own height below the zoom bar: filled with wherever
        ' the cursor is, so that a wheel turning over them is not turning the roll below.
        With LayersHost
            .Dock = DockStyle.Top
            .Height = 140
        End With
        LayersScroll.Dock = DockStyle.Right
        Stack.Dock = DockStyle.Fill
        AddHandler Stack.Resize, Sub() Arrange()
        AddHandler LayersScroll.ValueChanged, Sub() Arrange()
        LayersHost.Controls.Add(Stack)
        LayersHost.Controls.Add(LayersScroll)

        ' A divider for the channels' layers set against the roll's room, dragged as one
        ' does a window's pane, even in the part of the window parted by drawing.
        Divider.Dock = DockStyle.Top
        ' A Splitter resizes the control docked just before it, here LayersHost.
        Divider.Height = 5
        Divider.BackColor = Color.FromArgb(70, 70, 74)
        Hints.SetToolTip(Divider, "Divider: Drag up or down to give the channels' layers less room or more")

        ' The roll, on its own all the room the window holds, with the vertical bar by it.
        With RollHost
            .Dock = DockStyle.Fill
        End With
        RollScroll.Dock = DockStyle.Right
        Roll_.Dock = DockStyle.Fill
        Roll_.View = Time
        RollHost.Controls.Add(Roll_)
        RollHost.Controls.Add(RollScroll)
        AddHandler RollScroll.ValueChanged, Sub() Roll_.ScrollTop = RollScroll.Value
        AddHandler Roll_.ScrollChanged, AddressOf RollScrolled
        AddHandler Roll_.Said, Sub(Words) Say(Words)
        AddHandler Roll_.SelectionChanged, Sub() Furnish()
        AddHandler Roll_.PlayAsked, Sub() TogglePlay()

        ' Docked in order so that the filling pulls room away working in: the layers and
        ' the zoom bar above get room across the whole width, the divider above them, the
        ' bar below the roll at what is left between it and the time below, and the roll
        ' the rest.
        Controls.Add(RollHost)       ' Filled first, given what the others' room is drawn from.
        Controls.Add(Divider)
        Controls.Add(LayersHost)
        Controls.Add(ZoomHost)
        Controls.Add(Status)
        Controls.Add(Bar)
        AddHandler Ticker.Tick, AddressOf Ticked

    End Sub

    ''' Joins the editor to the score's windows, the taking and the undoings and redoings,
    ''' the hearing and the hushing of the verbs, the voices that sound the piano with,
    ''' and what keeps the roll from bringing notes into being, as reading beside writing.
    Friend Sub Attach(Score As Func(Of MidiScore), Take As Func(Of MidiStep, String),
                Undo As Func(Of Boolean), Redo As Func(Of Boolean),
                Voices As Func(Of Task(Of MidiSynth)), Hear As Action(Of Integer, Integer, Integer), Hush As Action,
                FrozenWhy As String, Optional Fresh As Boolean = True, Optional KeepRange As Boolean = False)
        ' Missing delegates become ones returning Nothing or False, so later calls need no checks.
        ' Voicing stays Nothing, and StartPlaying then does nothing.
        GetScore = If(Score, Function() Nothing)
        Undoing = If(Undo, Function() False)
        Redoing = If(Redo, Function() False)
        Voicing = Voices
        Roll_.GetScore = GetScore
        Roll_.Taking = Take
        Roll_.Hearing = Hear
        Roll_.Hushing = Hush
        Roll_.FrozenWhy = If(FrozenWhy, "")
        If Fresh Then
            ' A fresh attach clears Opened, so the next Refill again picks the first channel with
            ' notes and, unless KeepRange is set, resets the view range.
            Opened = False
            KeepingRange = KeepRange
        End If
        Refill()
    End Sub

    ''' Puts the line that zooms in at the room of the score in and what the composing of a
    ''' track walks in, joining them one to another as the take of a lower is aligned to
    ''' with that of the roll above it.
    Public Sub UseTime(Shared_ As TimeView)
        ' Nothing, or the clock already in use, changes nothing.
        If Shared_ Is Nothing OrElse Object.ReferenceEquals(Shared_, Time) Then Exit Sub
        Time = Shared_
        Zoom.View = Shared_
        Roll_.View = Shared_
        For Each Lane In Layers_
            Lane.View = Shared_
        Next
    End Sub

    Public ReadOnly Property Roll As MidiRoll
        Get
            Return Roll_
        End Get
    End Property

    Public ReadOnly Property Layers As IReadOnlyList(Of LayerMIDI)
        Get
            Return Layers_
        End Get
    End Property

    Public ReadOnly Property View As TimeView
        Get
            Return Time
        End Get
    End Property

    ' The MIDI editor says answers to questions the way the waveform does, the amounts and
    ' the names are numbers and not words.
    Public ReadOnly Property Saying As String
        Get
            Return Status.Text
        End Get
    End Property

    Private ReadOnly Property Score As MidiScore
        Get
            Return GetScore()
        End Get
    End Property

    Private Sub Say(Words As String)
        Status.Text = If(Words, "")
    End Sub

    ' The channel at work, and the layer at the top of the others; pressing a layer brings
    ' its channel into the work, the same way.
    Public ReadOnly Property Channel As Integer
        Get
            Return Channel_
        End Get
    End Property

    Public Sub SelectChannel(Number As Integer)
        ' Clamped to 1 through 16: 0 becomes 1 and 20 becomes 16. The roll is told the channel
        ' even when it is unchanged; Refill and the centring happen only on a change.
        Dim Wanted = Math.Max(1, Math.Min(16, Number))
        Dim Changed = (Wanted <> Channel_)
        Channel_ = Wanted
        Roll_.Channel = Wanted
        If Changed Then
            Refill()
            Roll_.CenterOn(Roll_.MiddleOf(Wanted))
            Say("Working on channel " & Wanted & ": " & Instrument(Wanted) & ".")
        End If
    End Sub

    ' What a channel is, by its number - the instrument, as a track names it.
    Private Function Instrument(Number As Integer) As String
        Dim Score_ = Score
        If Score_ Is Nothing Then Return ""
        Dim Track = Score_.TrackFor(Number, False)
        If Track Is Nothing OrElse Track.Items.Count = 0 Then Return If(Number = 10, "Drums", "nothing yet")
        Dim Name = Track.Name
        Return Score_.Instrument(Number) & If(Name <> "", " (" & Name & ")", "")
    End Function

    Private Sub ChannelPicked(sender As Object, e As EventArgs)
        If Filling OrElse ChannelList.SelectedIndex < 0 Then Exit Sub
        SelectChannel(ChannelList.SelectedIndex + 1)
    End Sub

    ' A layer held to brings with it the channel it takes part in.
    Private Sub LayerChosen(Lane As LayerMIDI)
        ' Ignored while Filling, so rebuilding the layers does not change the channel.
        If Not Filling Then SelectChannel(Lane.Channel)
    End Sub

    ''' Fills the channels list, the layers and the roll with the score as it now stands,
    ''' into being the first time, then unpredictable.
    Public Sub Refill()
        Dim Score_ = Score
        ' While Filling is set, setting SelectedIndex below or rebuilding layers does not come
        ' back through ChannelPicked or LayerChosen into SelectChannel and Refill. Finally clears
        ' it even if filling throws.
        Filling = True
        Try
            Dim Length As Long = 0
            If Score_ IsNot Nothing Then
                For Each Item In Score_.Listing
                    ' A note counts to its end, with negative lengths taken as 0; other items
                    ' count only at their tick.
                    Length = Math.Max(Length, Item.Tick + If(Item.Kind = MidiItemKind.Note, Math.Max(0L, Item.Length), 0L))
                Next
            End If
            Dim LengthSeconds = If(Score_ Is Nothing, 0.0, Score_.Seconds(Length))
            ' The timeline runs to the last note's end plus 2 seconds, and never less than 8. A
            ' 3-second score gets 0 to 8; a 20-second one gets 0 to 22.
            Time.SetLimits(0, Math.Max(8, LengthSeconds + 2))

            ' The channels are about: those brought to rest with, and the others the score
            ' contains. The channel at work is always among them, however little its notes.
            Dim Present As New List(Of Integer)
            If Score_ IsNot Nothing Then Present.AddRange(Score_.Channels)
            ' The working channel always gets a layer and a place in the list, even with no notes.
            If Not Present.Contains(Channel_) Then Present.Add(Channel_)
            Present.Sort()

            ' The layers go on being what they are; an instrument taken away, unmade and
            ' unmade by the channels are not about.
            For Each Stale In Layers_.Where(Function(L) Not Present.Contains(L.Channel)).ToList
                Layers_.Remove(Stale)
                Stack.Controls.Remove(Stale)
                RemoveHandler Stale.Chosen, AddressOf LayerChosen
                RemoveHandler Stale.HeightChanged, AddressOf Arrange
                RemoveHandler Stale.ExcludedChanged, AddressOf Dimmed
                RemoveHandler Stale.IncludedChanged, AddressOf Dimmed
                Stale.Dispose()
            Next
            For Each LayerNumber In Present
                If Not Layers_.Any(Function(L) L.Channel = LayerNumber) Then
                    Dim Lane As New LayerMIDI With {.Channel = LayerNumber, .NoteColor = MidiRoll.ChannelColor(LayerNumber), .View = Time}
                    AddHandler Lane.Chosen, AddressOf LayerChosen
                    AddHandler Lane.HeightChanged, AddressOf Arrange
                    AddHandler Lane.ExcludedChanged, AddressOf Dimmed
                    AddHandler Lane.IncludedChanged, AddressOf Dimmed
                    Layers_.Add(Lane)
                    Stack.Controls.Add(Lane)
                End If
            Next
            ' New layers are appended at the end, so the list is sorted again by channel number;
            ' index 0 is then the lowest channel.
            Layers_.Sort(Function(A, B) A.Channel.CompareTo(B.Channel))

            ' What each layer holds: its channel's notes, as numbers whose time is that of
            ' the file.
            Dim Timing = If(Score_ Is Nothing, Nothing, Score_.Timing)
            For Index = 0 To Layers_.Count - 1
                Dim Lane = Layers_(Index)
                Lane.ShowRuler = (Index = 0)          ' The notes' range reads once, from the lowest.
                Lane.Current = (Lane.Channel = Channel_)
                ' The row a layer is, its number and what it consists of.
                Lane.LayerName = Lane.Channel & "  " & If(Lane.Channel = 10, "Drums", If(Score_ Is Nothing, "", Score_.Instrument(Lane.Channel)))
                Dim Notes As New List(Of MidiClipNote)
                If Score_ IsNot Nothing Then
                    Dim Track = Score_.TrackFor(Lane.Channel, False)
                    If Track IsNot Nothing Then
                        For Each Item In Track.Notes
                            Notes.Add(New MidiClipNote(Timing.TickToSeconds(Item.Tick),
                                    Timing.TickToSeconds(Item.Tick + Math.Max(0L, Item.Length)), Item.Number, Item.Value))
                        Next
                    End If
                End If
                ' Each layer is given Time.Maximum, so all layers share the timeline's padded
                ' length.
                Lane.Show(Notes, Time.Maximum, If(Score_ Is Nothing, "", Score_.TrackFor(Lane.Channel, False)?.Name))
            Next
            LayerRule.Show(Layers_)
            Arrange()

            ' The channels to choose from; the list is told on again only as it must be.
            Dim Names As New List(Of String)
            For Number = 1 To 16
                Names.Add(Number & "  " & Instrument(Number))
            Next
            ' Items are replaced only when a name has changed; clearing the list every time would
            ' drop its selection.
            If ChannelList.Items.Count <> 16 OrElse
                    Not Enumerable.Range(0, 16).All(Function(I) CStr(ChannelList.Items(I)) = Names(I)) Then
                ChannelList.Items.Clear()
                ChannelList.Items.AddRange(Names.Cast(Of Object).ToArray)
            End If
            ' Channel_ is kept in 1 to 16, so this is index 0 to 15.
            ChannelList.SelectedIndex = Channel_ - 1
        Finally
            Filling = False
        End Try

        Roll_.Channel = Channel_
        Roll_.Refill()

        If Not Opened AndAlso Score_ IsNot Nothing Then
            ' Opened is set before SelectChannel, which calls Refill again. That inner Refill then
            ' skips this block rather than repeating it.
            Opened = True
            ' Beginning a piano works on the first channel of the score that the sounds it
            ' keeps for the piano draw with - left as it found if the voices are not told
            ' on, or the score has nothing in them.
            Dim First = Score_.Channels.Where(Function(C) Score_.TrackFor(C, True).Notes.Any).DefaultIfEmpty(1).First
            If First <> Channel_ Then
                SelectChannel(First)
            Else
                Roll_.CenterOn(Roll_.MiddleOf(Channel_))
            End If
            If Not KeepingRange Then
                ' A fresh score shows its first 30 seconds, or all of it if shorter.
                Time.SetRange(0, Math.Min(Time.Maximum, 30))
            End If
        End If
        Furnish()

    End Sub

    ''' Gives each layer the room a score offers it, every one's whole, as the stack of
    ''' the channels' layers grows or is drawn together with the window.
    Private Sub Arrange()
        Dim Rows = CInt(Layers_.Sum(Function(L) L.Height))
        Dim Page As Integer = Math.Max(1, Stack.ClientSize.Height)
        LayersScroll.Maximum = Math.Max(0, Rows)
        LayersScroll.LargeChange = Page
        LayersScroll.SmallChange = 20
        LayersScroll.Enabled = (Rows > Page)
        ' Disabled means every layer fits, so the value goes back to 0 and the layers are drawn
        ' from the top.
        If Not LayersScroll.Enabled AndAlso LayersScroll.Value <> 0 Then LayersScroll.Value = 0

        ' The stack moves up alone as the wheel is; each layer fills the stack's width from
        ' its top on down the Stack in turn.
        Dim Top = -If(LayersScroll.Enabled, Math.Min(LayersScroll.Value, Math.Max(0, Rows - Page)), 0)
        For Each Lane In Layers_
            Lane.SetBounds(0, Top, Stack.ClientSize.Width, Lane.Height)
            Top += Lane.Height
        Next
    End Sub

    ''' Gives the pane of the layers room enough for a handful of them, whenever their
    ''' number changes the room that must be given them, as the wav's pane does at the
    ''' opening of a channel.
    Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
        If Layers_.Count <> LayersSized AndAlso Layers_.Count > 0 Then
            LayersSized = Layers_.Count
            ' Room for the first four layers plus 2, no less than 60 and no more than half the
            ' panel, unless half is under 60. Four layers of 50 want 202; in a 300-high panel that
            ' is held to 150. This runs only when the layer count changes, so a height dragged
            ' with the divider stays until then.
            Dim Wanted = CInt(Layers_.Take(4).Sum(Function(L) L.Height)) + 2
            LayersHost.Height = Math.Max(60, Math.Min(Wanted, Math.Max(60, ClientSize.Height \ 2)))
        End If
        MyBase.OnLayout(levent)
    End Sub

    ' The vertical scroll bar's room against that of the roll's notes.
    Private Sub RollScrolled()
        RollScroll.Minimum = 0
        RollScroll.LargeChange = Math.Max(1, Roll_.ClientSize.Height - 20)
        RollScroll.SmallChange = Roll_.RowHeight
        ' A scrollbar's Value tops out at Maximum - LargeChange + 1, so this lets it reach exactly
        ' MaxScroll. MaxScroll 500 and LargeChange 280 give Maximum 779, and 779 - 280 + 1 = 500.
        RollScroll.Maximum = Roll_.MaxScroll + RollScroll.LargeChange - 1
        If RollScroll.Value <> Roll_.ScrollTop Then RollScroll.Value = Math.Max(0, Math.Min(Roll_.MaxScroll, Roll_.ScrollTop))
    End Sub

    Private Sub Furnish()
        ' The roll's own reason comes before the lack of a score.
        Dim Frozen = If(Roll_.FrozenWhy <> "", Roll_.FrozenWhy, If(Score Is Nothing, "There is no score.", ""))
        ' Delete needs chosen notes. Undo and Redo are enabled whenever the roll is not frozen,
        ' and say so at the click when there is nothing to do.
        DeleteItem.Enabled = (Frozen = "" AndAlso Roll_.Chosen.Count > 0)
        UndoItem.Enabled = (Frozen = "")
        RedoItem.Enabled = (Frozen = "")
        Bar.SetReason(DeleteItem, If(Frozen <> "", Frozen, If(DeleteItem.Enabled, "", "No note is chosen.")))
        Bar.SetReason(UndoItem, Frozen)
        Bar.SetReason(RedoItem, Frozen)
        ' The play switch changes its face as the piano plays, and what it is read to do.
        PlayItem.Text = If(Playing, "Stop", "Play")
        Bar.SetTip(PlayItem, If(Playing, "Stop: Stop playing", "Play: Play from the playhead, as the score now stands"), KeyVerb.Play)
    End Sub

    Public Function Undo() As Boolean
        Dim Done = Undoing()
        If Not Done Then Say("There is nothing to undo.")
        Return Done
    End Function

    Public Function Redo() As Boolean
        Dim Done = Redoing()
        If Not Done Then Say("There is nothing to redo.")
        Return Done
    End Function

    Friend Function Keyed(Verb As KeyVerb) As Boolean
        Select Case Verb
            Case KeyVerb.Undo
                Undo()
            Case KeyVerb.Redo
                Redo()
            Case KeyVerb.ZoomIn
                ' 1.25 and 0.8 multiply to 1, so zooming in then out about the same centre gives
                ' back the same span.
                Time.ZoomAbout((Time.Start + Time.Finish) / 2, 1.25)
            Case KeyVerb.ZoomOut
                Time.ZoomAbout((Time.Start + Time.Finish) / 2, 0.8)
            Case KeyVerb.ZoomFit
                Time.ShowAll()
            Case Else
                ' Verbs not handled here go to the roll, whose answer is returned; the ones above
                ' always return True.
                Return Roll_.Keyed(Verb)
        End Select
        Return True
    End Function

    ' The way the holding and the excluding will be is the business of the layers together.
    Private Sub Dimmed()
        LayerRule.Show(Layers_)
    End Sub

    ''' What is to be heard, the channels heard with, or Nothing for all of them - an
    ''' isolation held to in one channel speaking in all three tabs, and one for none
    ''' revealing what is included.
    Public Function AudibleChannels() As List(Of Integer)
        Dim Score_ = Score
        If Score_ Is Nothing Then Return Nothing
        Dim Present = Score_.Channels
        Dim AnyIncluded = LayerRule.AnyOf(Layers_, Function(L) L.Included)
        Dim Played = Present.Where(Function(C)
                                       Dim Lane = Layers_.FirstOrDefault(Function(L) L.Channel = C)
                                       Return LayerRule.TakesPart(Lane IsNot Nothing AndAlso Lane.Excluded,
                                                                  Lane IsNot Nothing AndAlso Lane.Included, AnyIncluded)
                                   End Function).ToList
        ' Nothing means every channel plays; a list means some are left out. A channel with no
        ' layer counts as neither excluded nor included.
        Return If(Played.Count = Present.Count, Nothing, Played)
    End Function

    ''' Whether the piano is playing - the channels worked with not changing it at all.
    Public ReadOnly Property Playing As Boolean
        Get
            Return Player IsNot Nothing
        End Get
    End Property

    ' What is read to be heard again is chosen to play from, as it stands at that moment,
    ' as the ABC editor plays.
    Private Sub TogglePlay()
        If Playing Then
            StopPlaying()
        Else
            StartPlaying()
        End If
    End Sub

    ' The voices are fetched, the score is read into cues from the playhead on, and a
    ' thread of its own speaks them while the timer moves the line.
    Public Async Sub StartPlaying()
        If Playing OrElse Starting OrElse Voicing Is Nothing Then Exit Sub
        Dim Score_ = Score
        If Score_ Is Nothing Then Exit Sub
        ' Starting blocks a second start while the voices load across the Await; the play state is
        ' set up only once they arrive.
        Starting = True
        Dim Voice As MidiSynth = Nothing
        Using Waiting As New Busy(False)
            Say("Loading the voices...")
            Try
                Voice = Await Voicing()
            Catch ex As Exception
                Voice = Nothing
            End Try
        End Using
        Starting = False
        ' The panel may have been disposed while the voices loaded. A failure in Voicing also
        ' arrives here, as Nothing.
        If Voice Is Nothing OrElse IsDisposed Then
            Say("There are no voices to play the score with.")
            Exit Sub
        End If

        Dim Audible = AudibleChannels()
        ' Starting at or near the end rewinds to the start. Maximum is the score's length plus 2
        ' seconds, so for a 10-second score Maximum is 12, and a playhead at 9.9 or later plays
        ' from 0.
        Dim From = If(Time.Position >= Time.Maximum - 2.1, 0.0, Time.Position)
        Dim Timing = Score_.Timing
        Dim Cues As New List(Of Cue)
        ' Settings from before the playhead are spoken first, so the voices start as the
        ' score has them at that point.
        Dim Before As New List(Of Cue)
        For Each Item In Score_.Listing
            If Item.Channel >= 1 Then
                If Audible Is Nothing OrElse Audible.Contains(Item.Channel) Then
                    Dim Seconds = Timing.TickToSeconds(Item.Tick)
                    Select Case Item.Kind
                        Case MidiItemKind.Note
                            ' A note starting before the playhead is skipped along with its off,
                            ' so a note already held at the playhead is not heard.
                            If Seconds < From Then Continue For
                            Cues.Add(New Cue With {.Seconds = Seconds, .Kind = 3, .Channel = Item.Channel, .Number = Item.Number, .Value = Item.Value})
                            ' The off is at least one tick after the on. With a zero length both
                            ' would share a moment and, since offs sort first, the note would be
                            ' left sounding.
                            Cues.Add(New Cue With {.Seconds = Timing.TickToSeconds(Item.Tick + Math.Max(1L, Item.Length)), .Kind = 0, .Channel = Item.Channel, .Number = Item.Number})
                        Case MidiItemKind.ControlChange, MidiItemKind.ProgramChange
                            Dim Setting As New Cue With {
                                .Seconds = Math.Max(Seconds, From),
                                .Kind = If(Item.Kind = MidiItemKind.ProgramChange, 1, 2),
                                .Channel = Item.Channel,
                                .Number = Item.Number,
                                .Value = Item.Value}
                            If Seconds < From Then
                                Before.Add(Setting)
                            Else
                                Cues.Add(Setting)
                            End If
                    End Select
                End If
            End If
        Next
        ' Settings from before the playhead keep their score order and go first, all stamped at
        ' the playhead, so the voices are set up before any note sounds. The rest sort by time,
        ' then by Kind. At one moment, offs go before programme and control changes, and those go
        ' before note-ons. A note that ends where the same pitch starts again is released before
        ' it restarts. OrderBy is stable, so ties keep score order.
        Cues = Before.Concat(Cues.OrderBy(Function(C) C.Seconds).ThenBy(Function(C) C.Kind)).ToList
        PlayFrom = From
        ' With no cues the end is the playhead itself, so the ticker stops play 0.3 seconds later.
        PlayEnds = If(Cues.Count <> 0, Cues.Max(Function(C) C.Seconds), From)
        PlayVoice = Voice
        Stopping = New CancellationTokenSource
        PlayClock = Stopwatch.StartNew
        Dim Token = Stopping.Token
        ' The token and stopwatch are copied to locals for the thread, since StopPlaying sets the
        ' fields to Nothing while the thread may still be running.
        Dim Clock = PlayClock
        ' A background thread, so it does not keep the process alive; it is stopped through Token.
        Player = New Thread(Sub() Perform(Voice, Cues, From, Clock, Token)) With {
            .IsBackground = True, .Name = "Roll Play", .Priority = ThreadPriority.AboveNormal}
        Player.Start()
        Ticker.Start()
        Say("Playing" & If(Audible Is Nothing, "", " channels " & String.Join(", ", Audible) & " (the others left out)") & ".")
        Furnish()
    End Sub

    ' A cue read in ready to be spoken, with what it is spoken with; in order of the time
    ' in seconds and, the same moment, of what gives way before what speaks.
    Private Structure Cue
        Public Seconds As Double
        Public Kind As Integer    ' 0 off, 1 programme, 2 control, 3 note on.
        Public Channel As Integer
        Public Number As Integer
        Public Value As Integer
    End Structure

    ' Given time, such is spoken on a thread of its own and let off when 'play' is unsaid
    ' with it, lifeless as an object is, the waiting of its 'sleep' in his going on, its
    ' deciding to stop by which deciding in his understanding the going on protections
    ' outdoors, indoors the work against the seconds' speaking.
    Private Shared Sub Perform(Voice As MidiSynth, Cues As List(Of Cue), From As Double,
                     Clock As Stopwatch, Token As CancellationToken)
        ' Shared, so it reads no fields of the panel; everything it uses comes in as arguments.
        Dim Spoken = 0
        ' Cues are checked against the stopwatch every 2 milliseconds, so each is spoken up to a
        ' couple of milliseconds late plus any wait for the thread to be scheduled. Cancellation
        ' is seen on the next pass.
        Do While Spoken < Cues.Count AndAlso Not Token.IsCancellationRequested
            Dim Where = From + Clock.Elapsed.TotalSeconds
            Do While Spoken < Cues.Count AndAlso Cues(Spoken).Seconds <= Where
                Dim C = Cues(Spoken)
                Select Case C.Kind
                    Case 0
                        Voice.NoteOff(C.Channel, C.Number)
                    Case 1
                        Voice.ProgramChange(C.Channel, C.Number)
                    Case 2
                        Voice.ControlChange(C.Channel, C.Number, C.Value)
                    Case 3
                        Voice.NoteOn(C.Channel, C.Number, C.Value)
                End Select
                Spoken += 1
            Loop
            Thread.Sleep(2)
        Loop
    End Sub

    ' The line follows what sounds, and the piano coming to its end stops it.
    Private Sub Ticked(sender As Object, e As EventArgs)
        ' A tick still queued after StopPlaying finds PlayClock Nothing and does nothing.
        If PlayClock Is Nothing Then Exit Sub
        Dim Where = PlayFrom + PlayClock.Elapsed.TotalSeconds
        Time.Position = Where
        If Where > Time.Finish Then Time.SetRange(Where - Time.Span * 0.1, Where + Time.Span * 0.9)
        ' Play stops 0.3 seconds after the last cue, or sooner once the thread has spoken
        ' everything and the line is past the end.
        If Where > PlayEnds + 0.3 OrElse (Player IsNot Nothing AndAlso Not Player.IsAlive AndAlso Where > PlayEnds) Then
            StopPlaying()
        End If
    End Sub

    ' Whatever and the piano is speaking is hushed, the line stands still, and nothing
    ' else is undone - that being given and to come again, et cetera.
    Public Sub StopPlaying()
        Ticker.Stop()
        If Stopping IsNot Nothing Then Stopping.Cancel()
        If Player IsNot Nothing Then
            Try
                ' Waits at most half a second for the thread to see the cancellation; all notes
                ' are let off after that wait.
                Player.Join(500)
            Catch ex As Exception

            End Try
        End If
        Player = Nothing
        Stopping = Nothing
        PlayClock = Nothing
        Dim Voice = PlayVoice
        PlayVoice = Nothing
        If Voice IsNot Nothing Then
            ' This releases notes whose off cue was never reached because play stopped.
            Voice.AllNotesOff()
            Dim Score_ = Score
            If Score_ IsNot Nothing Then
                ' Every channel's programme is set back to the score's own, since programme cues
                ' spoken during play, or carried from before the playhead, may have changed it.
                For Number = 1 To 16
                    Voice.ProgramChange(Number, Score_.ProgramOf(Number))
                Next
            End If
        End If
        ' StopPlaying also runs from Dispose; the status and buttons are not touched once
        ' disposed.
        If Not IsDisposed Then
            Say("")
            Furnish()
        End If
    End Sub

    ' The voices are released when the roll is no more.
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' StopPlaying runs first because it stops the Ticker, which is disposed next.
            Try : StopPlaying() : Catch ex As Exception : End Try
            Ticker.Dispose()
            Hints.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
