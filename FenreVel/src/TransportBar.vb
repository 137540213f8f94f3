' Lays out a strip of playback buttons around a central play/pause knob, turns each button click
' into its own event, and displays state handed in from outside. Callers push that state through
' Show_, Loud, Reset and Caption, and each of these redraws through Shown. The Steps and Queue
' flags change which buttons are wanted and re-run Spread, which places the knob row, the volume
' row and the queue row. Moves of the Seek and Loudness sliders are relayed as Sought with a
' fraction and Turned with a whole-number level.
Partial Friend Class TransportBar

    Public Event Pressed()
    Public Event Sought(Fraction As Single)
    Public Event Rewound()
    Public Event Forwarded()
    Public Event Restarted()
    Friend Const RestartBy As Long = &H10000000000L

    Public Event Turned(Level As Integer)
    Public Event Hushed()
    Public Event Captioned()
    Public Event Widened()
    Public Event StepAsked(Forward As Boolean)
    Public Event Went(Forward As Boolean)
    Public Event Stirred()
    Public Event Looped()
    Public Event Emptied()

    'Remember
    Private _Queue As Boolean = False, _Looping As Integer = 0
    ''' <summary>
    ''' The last state handed in, kept so Shown can redraw when only the caption changes; SoFar and
    ''' Whole are milliseconds, as Said reads them.
    ''' </summary>
    Private Playing As Boolean = False, SoFar As Long = 0, Whole As Long = 0
    ''' <summary>
    ''' Level stays within 0 to 100 once set through Loud, and is 80 until then.
    ''' </summary>
    Private Level As Integer = 80, Silent As Boolean = False

    ''' <summary>
    ''' Show the restore image on the wide button
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property OnStage As Boolean
        Get
            Return _OnStage
        End Get
        Set(Lit As Boolean)
            ' Skips reloading the image when the value has not changed.
            If _OnStage <> Lit Then
                _OnStage = Lit
                Wide.Image = If(Lit, My.Resources.button_restore, My.Resources.button_fullscreen)
            End If
        End Set
    End Property
    Private _OnStage As Boolean = False
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property WordsLit As Boolean
        Get
            Return _WordsLit
        End Get
        Set(Lit As Boolean)
            If _WordsLit <> Lit Then
                _WordsLit = Lit
                ' When lit, the button gets a grey fill and a one-pixel border; when unlit, it
                ' goes back to transparent with no border.
                Words.BackColor = If(Lit, Color.FromArgb(80, 80, 80), Color.Transparent)
                Words.FlatAppearance.BorderSize = If(Lit, 1, 0)
                Words.FlatAppearance.BorderColor = Color.Gainsboro
            End If
        End Set
    End Property
    Private _WordsLit As Boolean = False
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property HasWords As Boolean
        Get
            Return _HasWords
        End Get
        Set(Has As Boolean)
            If _HasWords <> Has Then
                _HasWords = Has
                Words.Enabled = Has
            End If
        End Set
    End Property
    Private _HasWords As Boolean = False
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Steps As Boolean
        Get
            Return _Steps
        End Get
        Set(Has As Boolean)
            If _Steps <> Has Then
                _Steps = Has
                ' Steps decides whether the frame-step buttons join the knob row, so the layout
                ' must be redone.
                Spread()
            End If
        End Set
    End Property
    Private _Steps As Boolean = False
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Queue As Boolean
        Get
            Return _Queue
        End Get
        Set(Has As Boolean)
            If _Queue <> Has Then
                _Queue = Has

                ' The five queue buttons are shown or hidden together, matching what Wanted
                ' reports for them, so Spread never positions a hidden one.
                For Each Part As Control In {Loop_, Previous, Next_, Mix, Bin}
                    Part.Visible = Has
                Next

                ' The extra 36 pixels make room for the third row, which Spread places with its
                ' top at PlainHeight.
                Height = If(Has, QueueHeight, PlainHeight)
                Spread()
            End If
        End Set
    End Property
    ''' <summary>
    ''' PlainHeight also serves as the top of the queue row, so that row begins exactly where the
    ''' plain bar ends.
    ''' </summary>
    Friend Const PlainHeight As Integer = 100, QueueHeight As Integer = 136
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Looping As Integer
        Get
            Return _Looping
        End Get
        Set(How As Integer)
            ' Out-of-range values are clamped; for example, 5 becomes 2 and -1 becomes 0, and the
            ' image is reset on every set.
            _Looping = Math.Max(0, Math.Min(2, How))
            Select Case _Looping
                Case 1
                    Loop_.Image = My.Resources.button_loop_one
                Case 2
                    Loop_.Image = My.Resources.button_loop
                Case Else
                    Loop_.Image = My.Resources.button_loop_off
            End Select
        End Set
    End Property

    ' --- The starting point ---------------------------------------------------

    Public Sub New()

        'Start
        InitializeComponent()

        'Outside starts them
        AddHandler Knob.Click, AddressOf OnPressed
        ' Each click handler only raises the matching event, so the owner of the bar decides what
        ' a press does.
        AddHandler Rewind.Click, AddressOf OnRewound
        AddHandler Restart.Click, AddressOf OnRestarted
        AddHandler Forward.Click, AddressOf OnForwarded

        AddHandler Horn.Click, AddressOf OnHushed
        AddHandler Words.Click, AddressOf OnCaptioned
        AddHandler Wide.Click, AddressOf OnWidened

        ' Both step buttons share one event and differ only in its direction flag; Previous and
        ' Next do the same with Went.
        AddHandler StepBack.Click, AddressOf OnStepBack
        AddHandler StepForward.Click, AddressOf OnStepForward

        AddHandler Previous.Click, AddressOf OnPrevious
        AddHandler Next_.Click, AddressOf OnNext
        AddHandler Mix.Click, AddressOf OnStirred
        AddHandler Loop_.Click, AddressOf OnLooped
        AddHandler Bin.Click, AddressOf OnEmptied

        'Remember what the buttons are for
        Tips.SetToolTip(Restart, "Back to the start")
        Tips.SetToolTip(Previous, "Previous track")
        Tips.SetToolTip(Next_, "Next track")
        Tips.SetToolTip(Mix, "Shuffle the queue")
        Tips.SetToolTip(Loop_, "Repeat: off, one track, all")
        Tips.SetToolTip(Bin, "Clear the selected songs, or the whole queue if none are selected")
        Tips.SetToolTip(StepBack, "Back one frame")
        Tips.SetToolTip(StepForward, "Forward one frame")

        'Reroute
        AddHandler Seek.Moved, Sub(Fraction) RaiseEvent Sought(Fraction)
        ' The slider fraction is scaled to a whole percent; for example, 0.456 gives CInt(45.6),
        ' which is 46.
        AddHandler Loudness.Moved, Sub(Fraction) RaiseEvent Turned(CInt(Fraction * 100))

        'Set the look
        Shown()

        'Melt in
        Spread()

    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so this tooltip already exists when the
    ''' tips are set.
    ''' </summary>
    Private ReadOnly Tips As New ToolTip

    ' ---------------------------------------------------------------------------

    Private Function Wanted(Part As Control) As Boolean

        ' Queue buttons appear only in queue mode, and step buttons only when Steps is on and the
        ' queue is off, so the two groups never share the knob row.
        Select Case True
            Case Part Is Loop_, Part Is Previous, Part Is Next_, Part Is Mix, Part Is Bin : Return _Queue
            Case Part Is StepBack, Part Is StepForward : Return _Steps AndAlso Not _Queue
            Case Else : Return True
        End Select

    End Function

    ''' <summary>
    ''' Centres the wanted parts on one row with 6-pixel gaps; unwanted parts are skipped and keep
    ''' their old location.
    ''' </summary>
    Private Sub Row(Top_ As Integer, ParamArray Parts() As Control)

        Dim Has As Control() = Parts.Where(AddressOf Wanted).ToArray
        If Has.Length = 0 Then Return

        ' For example, three parts 24 pixels wide need 72 plus two gaps of 6, which is 84; on a
        ' client 300 wide they start at 108, then 138 and 168.
        Dim Width_ As Integer = Has.Sum(Function(P) P.Width) + 6 * (Has.Length - 1)
        ' When the row is wider than the client, it starts at zero and runs off the right edge
        ' rather than the left.
        Dim Left_ As Integer = Math.Max(0, (ClientSize.Width - Width_) \ 2)

        For Each Part In Has
            Part.Location = New Point(Left_, Top_)
            Left_ += Part.Width + 6
        Next

    End Sub

    ''' <summary>
    ''' Puts the knob at the horizontal centre and fans the other buttons outward from its two
    ''' sides.
    ''' </summary>
    Private Sub Direction(Top_ As Integer)

        'What shows at each side of the knob
        Dim Left_ As Control() = {StepBack, Rewind, Restart, Previous}.Where(AddressOf Wanted).ToArray
        ' Order in each list runs from nearest the knob to farthest, because the loops below walk
        ' outward.
        Dim Right_ As Control() = {StepForward, Forward, Next_}.Where(AddressOf Wanted).ToArray

        'Now stick to the middle
        Dim Gap As Integer = 6
        Dim Mid As Integer = (ClientSize.Width - Knob.Width) \ 2

        ' Each side's sum counts one gap per button, including the gap next to the knob; the gap
        ' shrinks from 6 down to a floor of 2 until both sides fit within Mid.
        Do While Gap > 2 AndAlso (Left_.Sum(Function(B) B.Width + Gap) > Mid OrElse Right_.Sum(Function(B) B.Width + Gap) > Mid)
            Gap -= 1
        Loop

        Dim LeftWidth As Integer = Left_.Sum(Function(B) B.Width + Gap)
        Dim RightWidth As Integer = Right_.Sum(Function(B) B.Width + Gap)

        Dim At As Integer = Mid
        ' If the right side would overflow, the knob is pulled left. The left-side check runs
        ' second and wins, so left buttons never start below zero.
        If At + Knob.Width + RightWidth > ClientSize.Width Then At = ClientSize.Width - Knob.Width - RightWidth
        If At - LeftWidth < 0 Then At = LeftWidth
        Knob.Location = New Point(At, Top_)

        ' Edge starts at the knob's left edge and moves left by one gap plus one button width for
        ' each button.
        Dim Edge As Integer = At
        For Each Part In Left_
            Edge -= Gap + Part.Width
            Part.Location = New Point(Edge, Top_)
        Next
        ' Right-side buttons start one gap past the knob's right edge and continue rightward.
        Edge = At + Knob.Width
        For Each Part In Right_
            Edge += Gap
            Part.Location = New Point(Edge, Top_)
            Edge += Part.Width
        Next

    End Sub

    Private Sub Spread()

        ' Visibility is set here because Row and Direction only move wanted parts and never hide
        ' the others.
        StepBack.Visible = Wanted(StepBack)
        StepForward.Visible = Wanted(StepForward)
        ' The width is fixed before Row adds it into the row's total width.
        Loudness.Size = New Size(72, Loudness.Height)

        Direction(28)
        ' Previous and Next sit in the knob row through Direction, so only Mix, Loop_ and Bin form
        ' the queue row.
        Row(64, Words, Horn, Loudness, Wide)
        Row(PlainHeight, Mix, Loop_, Bin)

        ' Row gives Loudness the same top as Horn; this line re-centres it vertically on Horn's
        ' height.
        Loudness.Top = 64 + (Horn.Height - Loudness.Height) \ 2

    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' The client width changed, so every row is centred again.
        Spread()
    End Sub

    ' --- Looks ----------------------------------------------------------------

    Private _Caption As String = ""

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(Fits As String)
            ' A null caption is treated as empty, so both the comparison and Shown's test use a
            ' real string.
            Dim Wants As String = If(Fits, "")
            If _Caption <> Wants Then
                _Caption = Wants
                ' A non-empty caption replaces the time readout in Clock until it is set back to
                ' empty.
                Shown()
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ClockText As String
        Get
            Return Clock.Text
        End Get
    End Property


    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property WordsAt As Integer
        Get
            ' Reflects the position from the most recent Spread.
            Return Words.Left
        End Get
    End Property

    Public Sub Reset()
        Playing = False
        SoFar = 0
        Whole = 0
        ' The display then shows 0:00 / 0:00 with an empty seek bar.
        Shown()
    End Sub

    Public Sub Show_(IsPlaying As Boolean, At As Long, Length As Long)
        Playing = IsPlaying
        ' Negative inputs are stored as zero.
        SoFar = Math.Max(0, At)
        Whole = Math.Max(0, Length)
        Shown()
    End Sub

    Public Sub Loud(Volume As Integer, Muted As Boolean)
        If Level <> Volume OrElse Silent <> Muted Then
            Level = Math.Max(0, Math.Min(100, Volume))
            Silent = Muted
            Shown()
        End If
    End Sub

    Private Sub Shown()
        Try

            'Knob state
            Knob.Image = If(Playing, My.Resources.button_pause, My.Resources.button_play)

            'Caption and fraction
            Clock.Text = If(_Caption <> "", _Caption, Said(SoFar) & " / " & Said(Whole))
            ' For example, 30000 of 120000 gives 0.25; a zero length gives 0 instead of dividing
            ' by zero.
            Seek.Fraction = If(Whole > 0, SoFar / Whole, 0)

            'Volume
            Horn.Image = If(Silent, My.Resources.button_unmute, My.Resources.button_mute)
            Loudness.Fraction = Level / 100
            Loudness.Faded = Silent

        Catch ex As Exception

        End Try
    End Sub

    Private Shared Function Said(Milliseconds As Long) As String
        If Milliseconds <= 0 Then Return "0:00"
        Dim Span_ As TimeSpan = TimeSpan.FromMilliseconds(Milliseconds)
        ' The colons are escaped in the format string; 3725000 ms reads as 1:02:05 and 125000 ms
        ' reads as 2:05, with minutes unpadded below an hour.
        If Span_.TotalHours >= 1 Then Return CInt(Math.Floor(Span_.TotalHours)).ToString() & Span_.ToString("\:mm\:ss")
        Return CInt(Math.Floor(Span_.TotalMinutes)).ToString() & Span_.ToString("\:ss")
    End Function

    ' --- Outsider starts ------------------------------------------------------

    Private Sub OnPressed()
        ' The parameterless handlers bound in New are accepted for Click through Visual Basic's
        ' relaxed delegate conversion.
        RaiseEvent Pressed()
    End Sub

    Private Sub OnRewound()
        RaiseEvent Rewound()
    End Sub

    Private Sub OnRestarted()
        RaiseEvent Restarted()
    End Sub

    Private Sub OnForwarded()
        RaiseEvent Forwarded()
    End Sub

    Private Sub OnHushed()
        RaiseEvent Hushed()
    End Sub

    Private Sub OnCaptioned()
        RaiseEvent Captioned()
    End Sub

    Private Sub OnWidened()
        RaiseEvent Widened()
    End Sub

    Private Sub OnStepBack()
        RaiseEvent StepAsked(False)
    End Sub

    Private Sub OnStepForward()
        RaiseEvent StepAsked(True)
    End Sub

    Private Sub OnPrevious()
        RaiseEvent Went(False)
    End Sub

    Private Sub OnNext()
        RaiseEvent Went(True)
    End Sub

    Private Sub OnStirred()
        RaiseEvent Stirred()
    End Sub

    Private Sub OnLooped()
        RaiseEvent Looped()
    End Sub

    Private Sub OnEmptied()
        ' No selection is passed with the event, so the listener decides whether to clear the
        ' selected songs or the whole queue.
        RaiseEvent Emptied()
    End Sub

End Class
