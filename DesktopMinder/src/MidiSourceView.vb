Imports FenreVel

''' <summary>The Source view of a MIDI file: a toolbar - New Event (a drop-down of the kinds an event can be), Delete, Undo, Redo, and a note on the right with the file's type, channels and ticks a beat - over a grid of its events, with a note line at the bottom.
''' The score is what the history holds, and the grid is its view: it re-reads the score to show it after each change, undo and redo.
''' Each change is a MidiStep; a step the score will not take is not put in, and the note line says why.</summary>
Public Class MidiSourceView
    Inherits Panel

    Public Sub New()
        Dim UiFont As New Font("Segoe UI", 9)
        BackColor = Color.White

        'The toolbar: New Event, Delete, Undo, Redo, and the note of the file.
        With Bar
            .Dock = DockStyle.Top : .GripStyle = ToolStripGripStyle.Hidden : .RenderMode = ToolStripRenderMode.System
            .BackColor = Color.White : .Font = UiFont : .Padding = New Padding(4, 2, 4, 2) : .ShowItemToolTips = True
            For Each Kind In MidiCells.Offered
                ' Each item gets its own copy, so each handler keeps its own kind.
                Dim Offer = Kind
                Dim Item As New ToolStripMenuItem(Offer.Item1)
                AddHandler Item.Click, Sub() NewEvent(Offer.Item2, Offer.Item3)
                NewButton.DropDownItems.Add(Item)
            Next
            .SetTip(NewButton, "New Event: Put in an event of the kind chosen, at the selected row's time and on its channel")
            .KeyText = KeyMap.TextFor(EditorKind.Midi)
            .SetTip(DeleteItem, "Delete: Delete the selected events", KeyVerb.Delete)
            .SetTip(UndoItem, "Undo: Take back the last change", KeyVerb.Undo)
            .SetTip(RedoItem, "Redo: Make the last change taken back again", KeyVerb.Redo)
            About.Alignment = ToolStripItemAlignment.Right
            About.ForeColor = Color.DimGray
            AddHandler DeleteItem.Click, Sub() DeleteSelected()
            AddHandler UndoItem.Click, Sub() Undo()
            AddHandler RedoItem.Click, Sub() Redo()
            .Items.AddRange({NewButton, DeleteItem, New ToolStripSeparator(), UndoItem, RedoItem, About})
        End With

        '...and the grid of the events.
        With Grid
            .Dock = DockStyle.Fill : .VirtualMode = True : .BorderStyle = BorderStyle.None : .BackgroundColor = Color.White : .Font = UiFont
            .AllowUserToAddRows = False : .AllowUserToDeleteRows = False : .AllowUserToResizeRows = False
            .AllowUserToOrderColumns = False : .RowHeadersVisible = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect : .MultiSelect = True
            .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2 : .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            .GridColor = Color.Gainsboro : .StandardTab = True
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing : .RowTemplate.Height = 22
            For Each Key In MidiCells.Keys
                Dim Column As New DataGridViewTextBoxColumn With {.Name = Key, .HeaderText = MidiCells.Header(Key), .Width = MidiCells.Width(Key), .SortMode = DataGridViewColumnSortMode.NotSortable}
                If Key = "Value" Then Column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill 'the Value column takes the rest of the width.
                If Key = "Seconds" OrElse Key = "Event" Then Column.DefaultCellStyle.ForeColor = Color.DimGray
                .Columns.Add(Column)
            Next
            AddHandler .CellValueNeeded, AddressOf Grid_CellValueNeeded
            AddHandler .CellValuePushed, AddressOf Grid_CellValuePushed
            AddHandler .CellBeginEdit, AddressOf Grid_CellBeginEdit
            AddHandler .CellMouseDown, AddressOf Grid_CellMouseDown
            ' The tools are lit again on each selection change, so Delete follows whether rows are
            ' chosen.
            AddHandler .SelectionChanged, Sub() Furnish()
            .ContextMenuStrip = BuildMenu()
        End With

        '...the note line at the bottom.
        With Status : .Dock = DockStyle.Bottom : .Height = 22 : .Font = UiFont : .ForeColor = Color.DimGray : .Padding = New Padding(6, 3, 6, 0) : End With
        ' The filling grid is added first, so the toolbar and the note line take their edges
        ' before the grid fills the rest.
        Controls.Add(Grid) : Controls.Add(Status) : Controls.Add(Bar)
    End Sub

    'The tools: the grid, the note, and the toolbar, added last so it sits on top.
    Private ReadOnly Bar As New SuperToolStrip
    Private ReadOnly NewButton As New ToolStripDropDownButton("New Event")
    Private ReadOnly DeleteItem As New ToolStripButton("Delete")
    Private ReadOnly UndoItem As New ToolStripButton("Undo")
    Private ReadOnly RedoItem As New ToolStripButton("Redo")
    Private ReadOnly About As New ToolStripLabel
    Private ReadOnly Grid As New DataGridView
    Private ReadOnly Status As New Label

#Region "The score"
    'The history of the score, the rows listed from it, and the reason the score may not be changed ("" when it may).
    Private History_ As Edits(Of MidiScore) = Nothing
    Private Rows As New List(Of MidiItem)
    Private ReadOnlyWhy As String = ""
    Public Sub Attach(History As Edits(Of MidiScore), Optional [ReadOnly] As String = "")
        ' A Nothing reason becomes "", so every check against "" means the score may be changed.
        History_ = History : ReadOnlyWhy = If([ReadOnly], "")
        Relist()
        Say(ReadOnlyWhy)
    End Sub
    Public ReadOnly Property Score As MidiScore
        Get
            Return If(History_ Is Nothing, Nothing, History_.Current)
        End Get
    End Property
    'The rows as listed, in the score's order.
    Public ReadOnly Property Listed As IReadOnlyList(Of MidiItem)
        Get
            Return Rows
        End Get
    End Property
    Public ReadOnly Property Saying As String
        Get
            Return Status.Text
        End Get
    End Property
    'The text a row's cell shows, for the tests.
    Public Function CellText(Row As Integer, Key As String) As String
        If Row < 0 OrElse Row >= Rows.Count Then Return ""
        Return MidiCells.Shown(Score, Rows(Row), Key)
    End Function
    'Re-read the score and put it into the list, keeping the chosen rows and where the edit cursor stands.
    Private Sub Relist()
        ' The cursor is kept by event Id, not by row index, because a change can move rows. The
        ' RowCount check covers a grid still longer than the list.
        Dim Chosen = ChosenIds(), Cursor = If(Grid.CurrentCell Is Nothing OrElse Grid.CurrentCell.RowIndex >= Rows.Count, -1, Rows(Grid.CurrentCell.RowIndex).Id), Column = If(Grid.CurrentCell Is Nothing, 0, Grid.CurrentCell.ColumnIndex)
        Rows = If(Score Is Nothing, New List(Of MidiItem), Score.Listing().ToList)
        ' Setting RowCount to zero first drops the grid's old rows, so every cell is asked for
        ' again through CellValueNeeded even when the count is unchanged.
        Grid.RowCount = 0 : Grid.RowCount = Rows.Count : Grid.ClearSelection()
        For Row = 0 To Rows.Count - 1
            If Rows(Row).Id = Cursor Then
                ' A cell that cannot be made current is skipped, and the cursor stays where the
                ' grid put it.
                Try : Grid.CurrentCell = Grid.Rows(Row).Cells(Column) : Catch ex As Exception : End Try
            End If
        Next
        ' Setting CurrentCell selects its row in full-row mode, so the selection is cleared again
        ' and only the rows chosen before are selected.
        Grid.ClearSelection()
        For Row = 0 To Rows.Count - 1
            If Chosen.Contains(Rows(Row).Id) Then Grid.Rows(Row).Selected = True
        Next
        Grid.Invalidate() : Furnish()
    End Sub
    'The tools lit up when they can act, with the reason when they cannot, and the note of the score: its type, channels and ticks a beat.
    Private Sub Furnish()
        ' WhyNot is keyed by the item's text, so renaming "Delete", "Undo" or "Redo" on a button
        ' leaves it always lit.
        Furnish(NewButton, WhyNot(NewButton.Text)) : Furnish(DeleteItem, WhyNot(DeleteItem.Text)) : Furnish(UndoItem, WhyNot(UndoItem.Text)) : Furnish(RedoItem, WhyNot(RedoItem.Text))
        Dim Score_ = Score
        If Score_ Is Nothing Then About.Text = "" : Return
        Dim Channels = Score_.Channels().Count
        ' For example, type 0, 3 channels and Ppq 480 read "Type 0 file, split by channel: 3
        ' channels, 480 ticks a beat. Saved as type 1 when changed."
        About.Text = "Type " & Score_.FormatRead & " file" & If(Score_.FormatRead = 0 AndAlso Channels > 1, ", split by channel", "") & ": " & Channels & If(Channels = 1, " channel", " channels") & ", " & Score_.Ppq & " ticks a beat. Saved as type 1 when changed."
    End Sub
    Private Sub Furnish(Item As ToolStripItem, Why As String)
        Item.Enabled = Why = "" : Bar.SetReason(Item, Why)
    End Sub
    'The reason a verb cannot be done now, or "" when it may.
    Private Function WhyNot(Verb As String) As String
        Dim Shut = WhyShut()
        If Shut <> "" Then Return Shut
        Select Case Verb
            Case "Delete" : If ChosenIds().Count = 0 Then Return "No event is selected."
            ' History_ is not Nothing here, since WhyShut has already returned for that case.
            Case "Undo" : If Not History_.CanUndo Then Return "There is nothing to undo."
            Case "Redo" : If Not History_.CanRedo Then Return "There is nothing to redo."
        End Select
        Return ""
    End Function
    Private Function WhyShut() As String
        If History_ Is Nothing Then Return "There is no score."
        Return ReadOnlyWhy
    End Function
    Private Sub Say(Words As String)
        Status.Text = If(Words, "")
    End Sub
    'The ids of the chosen rows' events.
    Private Function ChosenIds() As HashSet(Of Integer)
        Dim Ids As New HashSet(Of Integer)
        For Each Row As DataGridViewRow In Grid.SelectedRows
            If Row.Index >= 0 AndAlso Row.Index < Rows.Count Then Ids.Add(Rows(Row.Index).Id)
        Next
        Return Ids
    End Function
#End Region
#Region "The changes to the score"
    'Make the change a step asks for: a change the score will not take is not put in and the note says why; one that takes is added to the history and the list re-read.
    Friend Function Take(Step_ As MidiStep) As String
        If History_ Is Nothing Then Return "There is no score."
        ' A read-only score never has a step tried on it. The reason is shown again each time.
        If ReadOnlyWhy <> "" Then Say(ReadOnlyWhy) : Return ReadOnlyWhy
        Dim Result = Step_.Apply(History_.Current)
        ' The grid is repainted so a refused edit shows the score's value again, not the typed
        ' text.
        If Not Result.Succeeded Then Say(Result.Why) : Grid.Invalidate() : Return Result.Why
        History_.Add(Step_)
        ' Clearing the note drops an earlier refusal once a change goes in.
        Say("") : Relist() : RaiseEvent Changed()
        Return ""
    End Function
    'One cell changed by the text typed, through the step MidiCells.Setting makes.
    Public Function Edit(Id As Integer, Key As String, Typed As String) As String
        Return Take(MidiCells.Setting(Id, Key, Typed))
    End Function
    'An event of the kind put in at the current row's time and on its channel, else at the start on the score's first channel (or channel 1); the new event is then chosen.
    Public Function NewEvent(Kind As MidiItemKind, Optional TextType As Integer = 0) As String
        If Score Is Nothing Then Return "There is no score."
        ' With no channels, FirstOrDefault is 0 and channel 1 is used.
        Dim Moment As Long = 0, Channel = If(Score.Channels().FirstOrDefault > 0, Score.Channels().First, 1)
        If Grid.CurrentCell IsNot Nothing AndAlso Grid.CurrentCell.RowIndex >= 0 AndAlso Grid.CurrentCell.RowIndex < Rows.Count Then
            ' A row with channel 0 or less keeps the default channel.
            Dim Row = Rows(Grid.CurrentCell.RowIndex) : Moment = Row.Tick : If Row.Channel > 0 Then Channel = Row.Channel
        End If
        ' The Id the score gives next is read before the step takes it. Read after, it would point
        ' past the new event.
        Dim NewId = Score.NextIdToGive, Result = Take(MidiCells.Making(Kind, TextType, Moment, Channel))
        If Result = "" Then Choose(NewId)
        Return Result
    End Function
    'The events by their ids, each once, deleted in one change.
    Public Function Delete(Ids As IEnumerable(Of Integer)) As String
        ' Duplicate ids are dropped. An empty list makes no step and leaves the note as it is.
        Dim Targets = Ids.Distinct.ToList
        If Targets.Count = 0 Then Return ""
        Return Take(MidiCells.Deleting(Targets))
    End Function
    'The chosen events deleted, unless a cell is being edited.
    Private Sub DeleteSelected()
        ' While a cell is being edited, the Delete key belongs to the cell's text, not the rows.
        If Not Grid.IsCurrentCellInEditMode Then Delete(ChosenIds())
    End Sub
    'Take the last change back, or make it again; nothing while the score may not be changed.
    Public Function Undo() As Boolean
        ' The list is re-read only when the history really moved.
        If History_ Is Nothing OrElse ReadOnlyWhy <> "" OrElse Not History_.Undo() Then Return False
        Say("") : Relist() : RaiseEvent Changed() : Return True
    End Function
    Public Function Redo() As Boolean
        If History_ Is Nothing OrElse ReadOnlyWhy <> "" OrElse Not History_.Redo() Then Return False
        Say("") : Relist() : RaiseEvent Changed() : Return True
    End Function
#End Region
#Region "The grid"
    'Pick one event by its Id, with the cursor in its Value cell.
    Private Sub Choose(Id As Integer)
        Dim Row = Rows.FindIndex(Function(R) R.Id = Id)
        If Row < 0 Then Return
        ' A failure leaves the selection as far as it got.
        Try : Grid.ClearSelection() : Grid.CurrentCell = Grid.Rows(Row).Cells("Value") : Grid.Rows(Row).Selected = True : Catch ex As Exception : End Try
    End Sub
    'Show a cell as MidiCells shows it.
    Private Sub Grid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
        ' The grid may ask for a row past the list while RowCount is being changed.
        If e.RowIndex < 0 OrElse e.RowIndex >= Rows.Count Then Return
        e.Value = MidiCells.Shown(Score, Rows(e.RowIndex), Grid.Columns(e.ColumnIndex).Name)
    End Sub
    'Let a cell open for editing only when the score may be changed and MidiCells calls it editable.
    Private Sub Grid_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        If ReadOnlyWhy = "" AndAlso e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count AndAlso MidiCells.Editable(Rows(e.RowIndex), Grid.Columns(e.ColumnIndex).Name) Then Return
        e.Cancel = True
    End Sub
    'Change the edited cell a moment later, once the grid has closed its edit, and only when what was typed differs from what the cell shows.
    Private Sub Grid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= Rows.Count Then Return
        Dim Pushing = Rows(e.RowIndex), Key = Grid.Columns(e.ColumnIndex).Name, Typed = If(e.Value Is Nothing, "", e.Value.ToString)
        ' Unchanged text makes no step, so leaving a cell without a change adds nothing to the
        ' history.
        If Typed = MidiCells.Shown(Score, Pushing, Key) Then Return
        Dim Id = Pushing.Id
        ' The row's Id is taken now, not its index, because the deferred edit runs after the
        ' handler returns, when a Relist may have moved rows.
        BeginInvoke(Sub() Edit(Id, Key, Typed))
    End Sub
    'A right-click on an unchosen row chooses that row alone.
    Private Sub Grid_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' ColumnIndex is -1 off the cells, so column 0 is used then.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count AndAlso Not Grid.Rows(e.RowIndex).Selected Then
            Grid.ClearSelection() : Grid.CurrentCell = Grid.Rows(e.RowIndex).Cells(Math.Max(0, e.ColumnIndex)) : Grid.Rows(e.RowIndex).Selected = True
        End If
    End Sub
    'The context menu: New Event with the kinds an event can be, Delete, Undo and Redo, each lit up or not when the menu opens.
    Private Function BuildMenu() As ContextMenuStrip
        Dim Menu = ToolTips.Serve(New ContextMenuStrip)
        Dim New_ As New ToolStripMenuItem("New Event")
        For Each Kind In MidiCells.Offered
            ' Each item gets its own copy, so each handler keeps its own kind.
            Dim Offer = Kind
            Dim Item As New ToolStripMenuItem(Offer.Item1)
            AddHandler Item.Click, Sub() NewEvent(Offer.Item2, Offer.Item3)
            New_.DropDownItems.Add(Item)
        Next
        Dim Delete_ As New ToolStripMenuItem("Delete") With {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Midi, KeyVerb.Delete)}
        AddHandler Delete_.Click, Sub() DeleteSelected()
        Dim Undo_ As New ToolStripMenuItem("Undo") With {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Midi, KeyVerb.Undo)}
        AddHandler Undo_.Click, Sub() Undo()
        Dim Redo_ As New ToolStripMenuItem("Redo") With {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Midi, KeyVerb.Redo)}
        AddHandler Redo_.Click, Sub() Redo()
        Menu.Items.AddRange({New_, Delete_, New ToolStripSeparator, Undo_, Redo_})
        Dim AllItems = {New_, Delete_, Undo_, Redo_}
        AddHandler Menu.Opening, Sub(Ignore As Object, E As System.ComponentModel.CancelEventArgs)
                                     ' The same text-keyed WhyNot lights the menu, so these labels
                                     ' must match the toolbar's. "New Event" is only shut when
                                     ' there is no score or it is read-only.
                                     For Each Item In AllItems : Dim Why = WhyNot(Item.Text) : Item.Enabled = Why = "" : Item.ToolTipText = Why : Next
                                 End Sub
        Return Menu
    End Function
#End Region
    'A verb from the keys: Delete, Undo and Redo are done here; any other is left to the caller.
    Friend Function Keyed(Verb As KeyVerb) As Boolean
        Select Case Verb
            ' Delete, Undo and Redo count as handled even when they change nothing.
            Case KeyVerb.Delete : DeleteSelected()
            Case KeyVerb.Undo : Undo()
            Case KeyVerb.Redo : Redo()
            Case Else : Return False
        End Select
        Return True
    End Function
    'Raised after each change, undo and redo.
    Public Event Changed()

End Class
