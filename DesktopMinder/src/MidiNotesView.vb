' A panel that stacks a tool bar, a zoom strip, the staves with their own vertical scroll bar, and
' a status line, with one TimeView shared by the zoom strip and the staves. Attach passes the
' host's delegates for the score, changes, undo, redo and listening to this view and the staves,
' then calls Refill. Refill sets the time limits from the score's last note end and lays the
' staves out again. The staves report back through events: scrolling resizes the scroll bar,
' spoken text goes to the status line, and selection changes re-enable the buttons through
' Furnish.
Imports System.Drawing
Imports System.Windows.Forms
Imports FenreVel

''' <summary>A MIDI score painted as written music on staves, with a bar above to choose the staves' size, delete the chosen notes, undo and redo, the same time and zoom as the score's other views, and a status line below.</summary>
Public Class MidiNotesView
    Inherits Panel

    Private ReadOnly Bar As New SuperToolStrip()
    Private ReadOnly SizeLabel As New ToolStripLabel("Size")
    Private ReadOnly SizeList As New ToolStripComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .AutoSize = False, .Width = 80}
    Private ReadOnly DeleteItem As New ToolStripButton("Delete")
    Private ReadOnly UndoItem As New ToolStripButton("Undo")
    Private ReadOnly RedoItem As New ToolStripButton("Redo")
    Private ReadOnly Status As New Label()
    Private ReadOnly Zoom As New ZoomBar()
    Private ReadOnly ZoomHost As New Panel()
    Private ReadOnly StavesHost As New Panel()
    Private ReadOnly StavesScroll As New VScrollBar()
    Private ReadOnly Staves_ As New MidiStaves()

    ''' <summary>The staves' sizes set aside for a choice beside their names, each a space's gap in pixels.</summary>
    Private Shared ReadOnly Sizes() As (Name As String, Space As Integer) = {("Small", 6), ("Medium", 8), ("Large", 11)}
    ''' <summary>
    ''' Shared with the zoom strip and the staves so both show the same span; it is the caller's
    ''' view when one is given, else a fresh one.
    ''' </summary>
    Private Time As TimeView
    ''' <summary>
    ''' These defaults let Refill, Furnish, Undo and Redo run before Attach, reading as no score and
    ''' nothing to undo or redo.
    ''' </summary>
    Private GetScore As Func(Of MidiScore) = Function() Nothing
    Private Undoing As Func(Of Boolean) = Function() False
    Private Redoing As Func(Of Boolean) = Function() False
    ''' <summary>
    ''' False until a Refill with a score has set the opening twelve-second range; Attach resets it
    ''' to KeepRange when Fresh.
    ''' </summary>
    Private Opened As Boolean = False

    Public Sub New(Optional Shared_ As TimeView = Nothing)
        Time = If(Shared_, New TimeView())
        Dim Font As New Font("Segoe UI", 9.0F)
        BackColor = Color.FromArgb(36, 36, 36)
        With Bar
            .Dock = DockStyle.Top
            .GripStyle = ToolStripGripStyle.Hidden
            .RenderMode = ToolStripRenderMode.System
            .BackColor = Color.White
            .Font = Font
            .Padding = New Padding(4, 2, 4, 2)
            .ShowItemToolTips = True
        End With
        SizeList.ToolTipText = "Size: Choose how large the staves are drawn"
        SizeLabel.ToolTipText = SizeList.ToolTipText
        Bar.KeyText = KeyMap.TextFor(EditorKind.Midi)
        Bar.SetTip(DeleteItem, "Delete: Delete the chosen notes", KeyVerb.Delete)
        Bar.SetTip(UndoItem, "Undo: Take back the last change", KeyVerb.Undo)
        Bar.SetTip(RedoItem, "Redo: Make the last change taken back again", KeyVerb.Redo)
        For Each Choice In Sizes
            SizeList.Items.Add(Choice.Name)
        Next
        ' FindIndex gives -1 when the staves' starting Space is not listed, leaving nothing
        ' chosen; the handler is added afterwards, so this first choice does not set Space again.
        SizeList.SelectedIndex = Array.FindIndex(Sizes, Function(S) S.Space = Staves_.Space)
        ' Math.Max turns an index of -1 into the first size.
        AddHandler SizeList.SelectedIndexChanged, Sub() Staves_.Space = Sizes(Math.Max(0, SizeList.SelectedIndex)).Space
        AddHandler DeleteItem.Click, Sub() Staves_.DeleteChosen()
        AddHandler UndoItem.Click, Sub() Undo()
        AddHandler RedoItem.Click, Sub() Redo()
        Bar.Items.AddRange(New ToolStripItem() {SizeLabel, SizeList, New ToolStripSeparator(), DeleteItem, UndoItem, RedoItem})
        With Status
            .Dock = DockStyle.Bottom
            .Height = 22
            .Font = Font
            .BackColor = Color.White
            .ForeColor = Color.DimGray
            .Padding = New Padding(6, 3, 6, 0)
            .Text = "Press a note to hear it; drag it up or down, or use the arrows, to move it a line or space in the key."
        End With
        ' The zoom strip is padded by the scroll bar's width so its time axis ends where the
        ' staves end, since StavesScroll takes that width on their right.
        Dim Reserve As Integer = SystemInformation.VerticalScrollBarWidth
        With ZoomHost
            .Dock = DockStyle.Top
            .Height = Zoom.Height
            .Padding = New Padding(0, 0, Reserve, 0)
        End With
        With Zoom
            .Dock = DockStyle.Fill
            .View = Time
            ' The zoom axis starts where the staves' notes start; it is set again in Refill and
            ' StavesScrolled because the header width can change.
            .LeftInset = Staves_.HeaderWidth
        End With
        ZoomHost.Controls.Add(Zoom)
        StavesHost.Dock = DockStyle.Fill
        StavesScroll.Dock = DockStyle.Right
        With Staves_
            .Dock = DockStyle.Fill
            .View = Time
        End With
        StavesHost.Controls.Add(Staves_)
        StavesHost.Controls.Add(StavesScroll)
        ' Scroll bar to staves here, staves back to the scroll bar in StavesScrolled, which only
        ' writes Value when it differs, so the two do not feed each other without end.
        AddHandler StavesScroll.ValueChanged, Sub() Staves_.ScrollTop = StavesScroll.Value
        AddHandler Staves_.ScrollChanged, AddressOf StavesScrolled
        AddHandler Staves_.Said, Sub(Words As String) Status.Text = If(Words, "")
        AddHandler Staves_.SelectionChanged, Sub() Furnish()
        ' Docking runs from the last added control to the first, so Bar takes the top edge, Status
        ' the bottom, ZoomHost the top below Bar, and StavesHost fills what is left.
        Controls.Add(StavesHost)
        Controls.Add(ZoomHost)
        Controls.Add(Status)
        Controls.Add(Bar)
    End Sub

    ''' <summary>Hooked up to the score, the way a change is taken, undo and redo, the press-to-hear the staves drive, why a stall refuses, and whether a fresh score keeps the time range the caller keeps.</summary>
    Friend Sub Attach(Score As Func(Of MidiScore), Take As Func(Of MidiStep, String), Undo As Func(Of Boolean), Redo As Func(Of Boolean), Hear As Action(Of Integer, Integer, Integer), Hush As Action, FrozenWhy As String, Optional Fresh As Boolean = True, Optional KeepRange As Boolean = False)
        Me.GetScore = If(Score, Function() Nothing)
        Me.Undoing = If(Undo, Function() False)
        Me.Redoing = If(Redo, Function() False)
        ' The field is passed after its Nothing has been replaced, so the staves get a delegate
        ' even when Score was Nothing.
        Staves_.GetScore = GetScore
        Staves_.Taking = Take
        Staves_.Hearing = Hear
        Staves_.Hushing = Hush
        Staves_.FrozenWhy = If(FrozenWhy, "")
        ' With Fresh False the opened state is kept, and so is the range; KeepRange True counts
        ' the score as already opened, so Refill leaves the caller's range.
        If Fresh Then Opened = KeepRange
        Refill()
    End Sub

    Public ReadOnly Property Staves As MidiStaves
        Get
            Return Staves_
        End Get
    End Property

    Public ReadOnly Property View As TimeView
        Get
            Return Time
        End Get
    End Property

    Public ReadOnly Property Saying As String
        Get
            Return Status.Text
        End Get
    End Property

    ''' <summary>After a change from outside, fits the time limits to the score — a score first opened shows its first twelve seconds — then lays the staves out again and sets the bar's buttons.</summary>
    Public Sub Refill()
        Dim Score As MidiScore = GetScore()
        Dim Edge As Long = 0
        If Score IsNot Nothing Then
            For Each Note As MidiItem In Score.Notes()
                ' Negative lengths count as zero; a note at tick 960 of length 480 pushes Edge to
                ' 1440.
                Edge = Math.Max(Edge, Note.Tick + Math.Max(0L, Note.Length))
            Next
        End If
        ' Runs before Through so Written.Finish reflects the new layout.
        Staves_.Refill()
        Dim Through As Double = If(Score Is Nothing, 0.0, Math.Max(Score.Seconds(Edge), Score.Seconds(Staves_.Written.Finish)))
        ' At least eight seconds, and two past the end: a score ending at 10 s gives 12, one
        ' ending at 3 s gives 8.
        Time.SetLimits(0, Math.Max(8.0, Through + 2.0))
        Zoom.LeftInset = Staves_.HeaderWidth
        If Not Opened AndAlso Score IsNot Nothing Then
            Opened = True
            ' With limits of 0 to 8 this shows all eight seconds; with 0 to 30 it shows 0 to 12.
            Time.SetRange(0, Math.Min(Time.Maximum, 12.0))
        End If
        Furnish()
    End Sub

    Private Sub StavesScrolled()
        Zoom.LeftInset = Staves_.HeaderWidth
        StavesScroll.Minimum = 0
        StavesScroll.LargeChange = Math.Max(1, Staves_.ClientSize.Height - 20)
        StavesScroll.SmallChange = Staves_.Space * 2
        ' A scroll bar's highest reachable Value is Maximum − LargeChange + 1, so adding
        ' LargeChange − 1 makes that MaxScroll: MaxScroll 500 and LargeChange 380 give Maximum 879
        ' and a top of 500.
        StavesScroll.Maximum = Staves_.MaxScroll + StavesScroll.LargeChange - 1
        StavesScroll.Enabled = Staves_.MaxScroll > 0
        ' Clamped so Value stays within the bar's range.
        If StavesScroll.Value <> Staves_.ScrollTop Then StavesScroll.Value = Math.Max(0, Math.Min(Staves_.MaxScroll, Staves_.ScrollTop))
    End Sub

    Private Sub Furnish()
        ' The staves' own reason comes first, then a missing score; an empty string means editing
        ' is allowed.
        Dim Frozen As String = If(Staves_.FrozenWhy <> "", Staves_.FrozenWhy, If(GetScore() Is Nothing, "There is no score.", ""))
        DeleteItem.Enabled = Frozen = "" AndAlso Staves_.Chosen.Count > 0
        UndoItem.Enabled = Frozen = ""
        RedoItem.Enabled = Frozen = ""
        ' Delete also says why when nothing is chosen; Undo and Redo only show the frozen reason.
        Bar.SetReason(DeleteItem, If(Frozen <> "", Frozen, If(DeleteItem.Enabled, "", "No note is chosen.")))
        Bar.SetReason(UndoItem, Frozen)
        Bar.SetReason(RedoItem, Frozen)
    End Sub

    Public Function Undo() As Boolean
        Dim Done As Boolean = Undoing()
        If Not Done Then Status.Text = "There is nothing to undo."
        Return Done
    End Function

    Public Function Redo() As Boolean
        Dim Done As Boolean = Redoing()
        If Not Done Then Status.Text = "There is nothing to redo."
        Return Done
    End Function

    ''' <summary>From the one keymap — the view's own verbs to undo the change and redo it, zoom and show the whole to set the time showing, and the rest to the staves.</summary>
    Friend Function Keyed(Verb As KeyVerb) As Boolean
        Select Case Verb
            Case KeyVerb.Undo
                Undo()
            Case KeyVerb.Redo
                Redo()
            Case KeyVerb.ZoomIn
                ' Zooms about the middle of the span shown; 1.25 and 0.8 multiply to one.
                Time.ZoomAbout((Time.Start + Time.Finish) / 2.0, 1.25)
            Case KeyVerb.ZoomOut
                Time.ZoomAbout((Time.Start + Time.Finish) / 2.0, 0.8)
            Case KeyVerb.ZoomFit
                Time.ShowAll()
            Case Else
                ' Other verbs go to the staves, which report whether they used them; the view's
                ' own verbs report True even when undo or redo had nothing to do.
                Return Staves_.Keyed(Verb)
        End Select
        Return True
    End Function

End Class
