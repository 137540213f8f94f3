Imports FenreVel

''' <summary>
''' A Document that holds a table of rectangular text and lets the user
''' read it and work with it in a grid, sitting in its parent Pane.
''' Every change passes through <see cref="History"/> whole, so that it
''' can be taken back as easily as it is made.
''' </summary>
<Opens(FileKind.Table)>
Public Class Document_Table
    Inherits Document_Base


    ''' <summary>
    ''' One change of the table as it is handed to the History: its
    ''' summary in words, and what it does to the table.
    ''' </summary>
    Private NotInheritable Class TableStep
        Implements IEditStep(Of Table_Basic)

        Private ReadOnly Words As String
        Private ReadOnly Does As Action(Of Table_Basic)


        Public Sub New(ByVal Words As String, ByVal Does As Action(Of Table_Basic))
            Me.Words = Words
            Me.Does = Does
        End Sub

        Public ReadOnly Property Summary As String _
            Implements IEditStep(Of Table_Basic).Summary
            Get
                Return Words
            End Get
        End Property

        Public Function Apply(ByVal Before As Table_Basic) _
            As EditResult(Of Table_Basic) _
            Implements IEditStep(Of Table_Basic).Apply
            ' The table handed in is itself changed and handed back as the result; no copy is
            ' made here.
            Does(Before)
            Return EditResult(Of Table_Basic).Made(Before)
        End Function

    End Class


    ''' <summary>
    ''' A Verb this kind of Document lets the user do, shown on the bar,
    ''' on the cell menu and in the document's commands.
    ''' </summary>
    Public NotInheritable Class TableVerb

        ''' <summary>
        ''' The name of the Verb, wherever it shows.
        ''' </summary>
        Public ReadOnly Caption As String


        ''' <summary>
        ''' What this Verb does, in words.
        ''' </summary>
        Public ReadOnly Tip As String


        ''' <summary>
        ''' What the Verb does.
        ''' </summary>
        Public ReadOnly Does As Action


        ''' <summary>
        ''' Why the Verb cannot be done now, or "" if it can.
        ''' </summary>
        Public ReadOnly Why As Func(Of String)


        ''' <summary>
        ''' Whether the Verb is shown checked; Nothing if it never is.
        ''' </summary>
        Public ReadOnly Checks As Func(Of Boolean)


        ''' <summary>
        ''' The key that stands for this Verb, if any.
        ''' </summary>
        Public ReadOnly Key As KeyVerb


        ''' <summary>
        ''' The group the Verb is one of.
        ''' </summary>
        Public ReadOnly Group As String


        ''' <summary>
        ''' Whether the Verb is laid up as a button on the bar as well
        ''' as on the cell menu.
        ''' </summary>
        Public ReadOnly OnBar As Boolean


        Public Sub New(ByVal Caption As String, ByVal Tip As String, _
                       ByVal Does As Action, ByVal Why As Func(Of String), _
                       ByVal Group As String, _
                       Optional ByVal Checks As Func(Of Boolean) = Nothing, _
                       Optional ByVal Key As KeyVerb = Nothing, _
                       Optional ByVal OnBar As Boolean = True)
            Me.Caption = Caption
            Me.Tip = Tip
            Me.Does = Does
            Me.Why = Why
            Me.Group = Group
            Me.Checks = Checks
            Me.Key = Key
            Me.OnBar = OnBar
        End Sub

    End Class


    ''' <summary>
    ''' The kinds of file a table can be converted into.
    ''' </summary>
    Private Enum Becoming As Integer
        ''' <summary>
        ''' The order of these values is the order of the Convert to commands.
        ''' </summary>
        Page = 0
        TablePage = 1
        Comma = 2
        Tab = 3
    End Enum


    ''' <summary>
    ''' The panel that holds the grid and the bar.
    ''' </summary>
    Private Surface As Panel = Nothing


    ''' <summary>
    ''' All changes made to the cells, to be undone and redone, holding
    ''' the table as it stands.
    ''' </summary>
    Private History As Edits(Of Table_Basic) = Nothing


    ''' <summary>
    ''' How the file of the table is laid out, as read from it;
    ''' Nothing until the cells are read.
    ''' </summary>
    Private Format As TableFileFormat = Nothing


    ''' <summary>
    ''' Whether the table is only looked at or can be changed.
    ''' </summary>
    Private Mode_ As DocumentMode = DocumentMode.View


    ''' <summary>
    ''' Whether the first row is shown as a heading, bold, tinted and
    ''' kept in view.
    ''' </summary>
    Private HeadingRow_ As Boolean = False


    ''' <summary>
    ''' Whether the first column is shown as a heading, as
    ''' <see cref="HeadingRow_"/> is of the rows.
    ''' </summary>
    Private HeadingColumn_ As Boolean = False


    ''' <summary>
    ''' The font a heading is shown in, made when first needed.
    ''' </summary>
    Private BoldFace As Font = Nothing


    ''' <summary>
    ''' Whether a cell pushed by the grid has not yet been handed to the
    ''' History.
    ''' </summary>
    Private Pending As Boolean = False


    ''' <summary>
    ''' The cell held over and its new text, for
    ''' <see cref="ApplyPending"/>.
    ''' </summary>
    Private PendingRow As Integer
    Private PendingColumn As Integer
    Private PendingText As String = ""


    ''' <summary>
    ''' The grid of cells, the bar beside it, its buttons by verb, and
    ''' the label telling the size of the table.
    ''' </summary>
    Protected Grid As TableGrid = Nothing
    Protected Bar As SuperToolStrip = Nothing
    Private ReadOnly Buttons _
        As New List(Of KeyValuePair(Of TableVerb, ToolStripButton))
    Private About As ToolStripLabel = Nothing


    ''' <summary>
    ''' The columns asked for that the grid could not add.
    ''' </summary>
    Private NotShown As Integer = 0


    ''' <summary>
    ''' The verbs of the table, made once.
    ''' </summary>
    Private _Verbs As List(Of TableVerb) = Nothing


    ''' <summary>
    ''' The cells of the table as they stand in the History, or an empty
    ''' table when there is no History.
    ''' </summary>
    Protected ReadOnly Property Cells() As Table_Basic
        Get
            If History IsNot Nothing Then
                Return History.Current
            Else
                ' With no History each call gives a new empty table, and changes made to it go
                ' nowhere.
                Return New Table_Basic
            End If
        End Get
    End Property


    ''' <summary>
    ''' The History of the table.  Setting it settles any change still
    ''' pending against the old History and shows the new one.
    ''' </summary>
    Protected Property Leaf() As Edits(Of Table_Basic)
        Get
            Return History
        End Get
        Set(ByVal Value As Edits(Of Table_Basic))
            If History IsNot Nothing _
                AndAlso Not ReferenceEquals(History, Value) Then
                ' Settling comes before the History is replaced, so a cell held over goes into
                ' the History it was typed against.
                Settle()
            End If
            History = Value
            ' Anything still held belongs to the old History and is dropped rather than
            ' written into the new one.
            Pending = False
            Relist()
        End Set
    End Property


    ''' <summary>
    ''' Whether the table is open to be changed: the Mode is Edit and a
    ''' table lies in the History.
    ''' </summary>
    Protected ReadOnly Property Editing() As Boolean
        Get
            Return Mode_ = DocumentMode.Edit _
               AndAlso History IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' Whether the first row is shown as a heading.
    ''' </summary>
    Protected ReadOnly Property HeadingRowOn() As Boolean
        Get
            Return HeadingRow_
        End Get
    End Property


    ''' <summary>
    ''' Whether the first column is shown as a heading.
    ''' </summary>
    Protected ReadOnly Property HeadingColumnOn() As Boolean
        Get
            Return HeadingColumn_
        End Get
    End Property


    ''' <summary>
    ''' Makes what is seen: the grid filling the pane, with the bar at
    ''' its top edge.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Control
        Surface = New Panel With {.BackColor = Color.White}

        Grid = MakeGrid()
        AddHandler Grid.CellValueNeeded, AddressOf Grid_CellValueNeeded
        AddHandler Grid.CellValuePushed, AddressOf Grid_CellValuePushed
        AddHandler Grid.CellBeginEdit, AddressOf Grid_CellBeginEdit
        AddHandler Grid.EditingControlShowing, _
            AddressOf Grid_EditingControlShowing
        AddHandler Grid.CellFormatting, AddressOf Grid_CellFormatting
        AddHandler Grid.CellMouseDown, AddressOf Grid_CellMouseDown
        AddHandler Grid.SelectionChanged, _
            Sub() Furnish()
        AddHandler Grid.Extending, AddressOf Grid_Extending
        AddHandler Grid.MouseUp, AddressOf Grid_MouseUp

        Bar = MakeBar()

        Surface.Controls.Add(Grid)
        Surface.Controls.Add(Bar)

        Relist()

        Return Surface
    End Function


    ''' <summary>
    ''' Makes the grid that shows the table.
    ''' </summary>
    Protected Overridable Function MakeGrid _
        As TableGrid
        Dim Face As New Font("Segoe UI", 9.0!)

        Dim G As New TableGrid With {
            .Dock = DockStyle.Fill,
            .VirtualMode = True,
            .BorderStyle = BorderStyle.None,
            .BackgroundColor = Color.White,
            .Font = Face,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .AllowUserToOrderColumns = False,
            .RowHeadersVisible = True,
            .RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .MultiSelect = True,
            .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2,
            .CellBorderStyle = DataGridViewCellBorderStyle.Single,
            .GridColor = Color.Gainsboro,
            .ShowCellToolTips = False
        }
        G.RowTemplate.Height = 22
        G.ColumnHeadersHeight = 24

        Return G
    End Function


    ''' <summary>
    ''' Makes the bar that sits with the grid, with the verbs of the
    ''' table on it and the size of the table shown at its outer end.
    ''' </summary>
    Protected Overridable Function MakeBar _
        As SuperToolStrip
        Dim Bar As New SuperToolStrip With {
           .Dock = DockStyle.Top,
           .GripStyle = ToolStripGripStyle.Hidden,
           .RenderMode = ToolStripRenderMode.System,
           .BackColor = Color.White,
           .Font = New Font("Segoe UI", 9),
           .Padding = New Padding(4, 2, 4, 2),
           .ShowItemToolTips = True
        }

        'a separator is drawn between two groups of verbs
        Bar.KeyText = KeyMap.TextFor(EditorKind.Table)
        Buttons.Clear()
        Dim Group As String = ""

        For Each V As TableVerb In Verbs()
            If V.OnBar Then             'a verb shown on the cell menu only is laid up there only
                ' A separator goes only between neighbouring verbs of different groups on the
                ' bar, never before the first.
                If Group <> "" AndAlso Group <> V.Group Then
                    Bar.Items.Add(New ToolStripSeparator)
                End If
                Group = V.Group

                Dim Verb As TableVerb = V
                Dim Button As New ToolStripButton(Verb.Caption) With
                {.DisplayStyle = ToolStripItemDisplayStyle.Text}

                AddHandler Button.Click, Sub() Verb.Does()

                Bar.SetTip(Button, Verb.Caption & ": " & Verb.Tip, Verb.Key)

                Bar.Items.Add(Button)
                Buttons.Add(New KeyValuePair(Of TableVerb, ToolStripButton) _
                                          (Verb, Button))
            End If
        Next

        'the size of the table, at the far end of the bar
        Me.About = New ToolStripLabel With
                   {.Alignment = ToolStripItemAlignment.Right,
                    .ForeColor = Color.DimGray}
        Bar.Items.Add(About)

        Return Bar
    End Function


    ''' <summary>
    ''' All the Verbs this kind of Document lets the user do: over the
    ''' shape of the table, its headings, its History and the Clipboard.
    ''' </summary>
    Protected Overridable Function Verbs() _
        As IReadOnlyList(Of TableVerb)

        ' Made once and kept, so the bar, the cell menu and the Table commands all hold the
        ' same verbs.
        If _Verbs IsNot Nothing Then Return _Verbs

        Dim V As New List(Of TableVerb)

        ' Shift is read when the verb runs, not when it is made, so the same button inserts on
        ' either side.
        V.Add(New TableVerb(
            "Insert Row", "Put a new row above the row of the selected cell. " &
            "Hold Shift to put it below.",
            Sub() InsertRow((Control.ModifierKeys And Keys.Shift) = Keys.Shift),
            AddressOf WhyNoStructureChange,
            "Edit"))

        V.Add(New TableVerb(
            "Insert Column", "Put a new column to the left of the column of the selected cell. " &
            "Hold Shift to put it to the right.",
            Sub() InsertColumn((Control.ModifierKeys And Keys.Shift) = Keys.Shift),
            AddressOf WhyNoStructureChange,
            "Edit"))

        V.Add(New TableVerb(
            "Delete Row", "Delete the rows the selected cells are in.",
            AddressOf DeleteRows,
            AddressOf WhyNoStructureChange,
            "Edit"))

        V.Add(New TableVerb(
            "Delete Column", "Delete the columns the selected cells are in.",
            AddressOf DeleteColumns,
            AddressOf WhyNoStructureChange,
            "Edit"))
        ' The Below and Right forms have OnBar False, so they are on the cell menu and in the
        ' Table commands only.
        V.Add(New TableVerb(
            "Insert Row Below", "Put a new row below the row of the selected cell.",
            Sub() InsertRow(True),
            AddressOf WhyNoStructureChange,
            "Edit", , , False))

        V.Add(New TableVerb(
            "Insert Column Right", "Put a new column to the right of the column of the selected cell.",
            Sub() InsertColumn(True),
            AddressOf WhyNoStructureChange,
            "Edit", , , False))

        'the headings are a way of looking, open whenever there is a table
        V.Add(New TableVerb(
            "Heading Row", "Show the first row as a heading: " &
            "bold, on a tinted ground, and kept in view as the table scrolls. " &
            "It is a way of looking, and is not written to the file.",
            Sub() SetHeadingRow(Not HeadingRow_),
            AddressOf WhyNoTable,
            "Heading",
            Function() HeadingRow_))

        V.Add(New TableVerb(
            "Heading Column", "Show the first column as a heading, as Heading Row " &
            "does the first row. Use both for a corner.",
            Sub() SetHeadingColumn(Not HeadingColumn_),
            AddressOf WhyNoTable,
            "Heading",
            Function() HeadingColumn_))

        V.Add(New TableVerb(
            "Undo", "Take back the last change.",
            AddressOf Undo, AddressOf WhyNoUndo,
            "History", , KeyVerb.Undo))

        V.Add(New TableVerb(
            "Redo", "Make the last change taken back again.",
            AddressOf Redo, AddressOf WhyNoRedo,
            "History", , KeyVerb.Redo))

        ' The Clipboard verbs are kept off the bar; they are on the cell menu, in the Table
        ' commands and on their keys.
        V.Add(New TableVerb(
            "Cut", "Put the selected cells on the clipboard and empty them.",
            AddressOf CutCells, AddressOf WhyNoCell,
            "Clipboard", , KeyVerb.Cut, False))

        ' Copy is checked only against WhyNoCellToLookAt, so it works in View mode too.
        V.Add(New TableVerb(
            "Copy", "Put the selected cells on the clipboard, " &
            "as text with tabs between cells and as a table.",
            AddressOf CopyCells, AddressOf WhyNoCellToLookAt,
            "Clipboard", , KeyVerb.Copy, False))

        V.Add(New TableVerb(
            "Paste", "Put what is on the clipboard, " &
            "a table or text with tabs, in at the selected cell, " &
            "making the table bigger where it has to be.",
            AddressOf PasteCells, AddressOf WhyNoPaste,
            "Clipboard", , KeyVerb.Paste, False))

        _Verbs = V
        Return V
    End Function

    ''' <summary>
    ''' Tells why the table cannot be changed: there is no table, or it
    ''' is not in Edit mode; "" if it can.
    ''' </summary>
    Protected Function WhyShut() As String
        ' Every change of a cell passes this one test of History and Mode.
        If History Is Nothing Then Return "There is no table."

        If Mode_ <> DocumentMode.Edit Then
            Return "The table is only being looked at; choose Edit to change it."
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Tells why there is no table to work with; "" if there is.
    ''' </summary>
    Protected Function WhyNoTable() As String
        If History Is Nothing Then Return "There is no table."

        Return ""
    End Function

    ''' <summary>
    ''' Tells why a cell cannot be changed: beyond
    ''' <see cref="WhyShut"/>, no cell being selected.
    ''' </summary>
    Protected Function WhyNoCell() As String
        Dim Shut As String = WhyShut()
        If Shut <> "" Then Return Shut

        If ChosenCells.IsEmpty Then Return "No cell is selected."

        Return ""
    End Function

    ''' <summary>
    ''' Tells why the shape of the table cannot be changed at all;
    ''' here nothing keeps it from.
    ''' </summary>
    Protected Overridable Function WhyNoStructure() As String
        Return ""
    End Function

    ''' <summary>
    ''' Tells why the shape of the table cannot be changed at the
    ''' selected cells.
    ''' </summary>
    Private Function WhyNoStructureChange() As String
        ' A derived Document's own reason comes before the reasons of the cell.
        Dim Why As String = WhyNoStructure()
        If Why <> "" Then Return Why

        Return WhyNoCell()
    End Function

    ''' <summary>
    ''' Tells why no cell can be copied, in either mode.
    ''' </summary>
    Private Function WhyNoCellToLookAt() As String
        If History Is Nothing Then Return "There is no table."

        If ChosenCells.IsEmpty Then Return "No cell is selected."

        Return ""
    End Function

    ''' <summary>
    ''' Tells why a change cannot be taken back.
    ''' </summary>
    Private Function WhyNoUndo() As String
        Dim Shut As String = WhyShut()
        If Shut <> "" Then Return Shut

        ' History is not Nothing here, since WhyShut returns "" only when there is one.
        If History.CanUndo Then Return ""

        Return "There is nothing to undo."
    End Function

    ''' <summary>
    ''' Tells why a change taken back cannot be made again.
    ''' </summary>
    Private Function WhyNoRedo() As String
        Dim Shut As String = WhyShut()
        If Shut <> "" Then Return Shut

        If History.CanRedo Then Return ""

        Return "There is nothing to redo."
    End Function

    ''' <summary>
    ''' Tells why nothing can be pasted at the selected cell.
    ''' </summary>
    Private Function WhyNoPaste() As String
        Dim Shut As String = WhyNoCell()
        If Shut <> "" Then Return Shut

        ' Whether a table can be read from the clip is found out only on pasting.
        If HtmlClip.Offered() Then Return ""

        Return "There is nothing on the clipboard."
    End Function


    ''' <summary>
    ''' Brings the bar up to date: each button enabled or not, with its
    ''' reason, checked or not, and the size of the table shown at its
    ''' outer end.
    ''' </summary>
    Protected Sub Furnish()
        If Bar IsNot Nothing Then
            For Each kv In Buttons
                Dim Why As String = kv.Key.Why()
                ' A button is enabled exactly when its verb's Why is "", and that reason is
                ' shown beside it.
                kv.Value.Enabled = Why = ""
                Bar.SetReason(kv.Value, Why)
                ' A verb with no Checks leaves its button's Checked as it is.
                If kv.Key.Checks IsNot Nothing _
                    Then kv.Value.Checked = kv.Key.Checks()
            Next

            If About IsNot Nothing Then
                With Cells
                    ' For 1 row and 3 columns the bar reads "1 row, 3 columns". With NotShown
                    ' at 2 it adds "(the last 2 are too many to show)".
                    About.Text = .RowCount & If(.RowCount = 1, " row, ", " rows, ") _
                           & .ColumnCount & If(.ColumnCount = 1, " column", " columns") _
                           & If(NotShown > 0, " (the last " & NotShown & _
                               " are too many to show)", "")

                    ' A derived Document's note goes before the size, three spaces apart.
                    Dim Note As String = AboutNote()
                    If Note <> "" Then
                        About.Text = Note & "   " & About.Text
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' A note to show before the size of the table on the bar; here
    ''' none.
    ''' </summary>
    Protected Overridable Function AboutNote() As String
        Return ""
    End Function


    ''' <summary>
    ''' Selects the cell under the right mouse button, unless it is
    ''' already among the selected cells, so that the cell menu works
    ''' on what the user points at.
    ''' </summary>
    Private Sub Grid_CellMouseDown(ByVal sender As Object, _
                     ByVal e As DataGridViewCellMouseEventArgs)
        If e.Button = MouseButtons.Right Then
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                ' A right click inside the selection keeps it, so the menu works on all the
                ' selected cells.
                If Not Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Selected Then
                    ' A failure to move the current cell is let pass.
                    Try
                        Grid.ClearSelection()
                        Grid.CurrentCell = Grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
                        Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Selected = True
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Shows the cell menu when the right mouse button is let go of
    ''' over a cell.
    ''' </summary>
    Private Sub Grid_MouseUp(ByVal sender As Object,
                             ByVal e As MouseEventArgs)

        ' A right click over a header or empty space shows no menu.
        If e.Button = MouseButtons.Right _
          AndAlso Grid.HitTest(e.X, e.Y).Type = DataGridViewHitTestType.Cell Then

            Dim M As ContextMenuStrip = CellMenu()
            AddHandler M.Closed, Sub() M.BeginInvoke(New Action(AddressOf M.Dispose))
            M.Show(Grid, e.Location)
        End If
    End Sub


    ''' <summary>
    ''' Makes the menu shown on a cell, the verbs grouped in the order
    ''' Clipboard, Edit, Heading and History, a line between groups.
    ''' </summary>
    Protected Overridable Function CellMenu _
        As ContextMenuStrip
        ' A new menu is made each time, so each item's enabled state, reason and check are
        ' those of now.
        Dim M As ContextMenuStrip =
        ToolTips.Serve(New ContextMenuStrip)

        Dim Group As String = ""
        ' The order of the groups is fixed here, whatever the order of Verbs. A verb of a
        ' group not named here is not shown.
        For Each Group_ In {"Clipboard", "Edit", "Heading", "History"}
            For Each V In Verbs()
                If V.Group = Group_ Then
                    If Group <> "" AndAlso Group <> Group_ Then
                        M.Items.Add(New ToolStripSeparator)
                    End If
                    Group = Group_

                    Dim Why As String = V.Why()
                    Dim It As New ToolStripMenuItem(V.Caption) With
                    {.Enabled = Why = ""}
                    It.ToolTipText = Why
                    If V.Key <> Nothing Then        'show the key that stands for the verb, if there is one
                        It.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Table, V.Key)
                    End If
                    If V.Checks IsNot Nothing Then It.Checked = V.Checks()

                    Dim Verb As TableVerb = V
                    AddHandler It.Click, Sub() Verb.Does()
                    M.Items.Add(It)
                End If
            Next
        Next

        Return M
    End Function


    ''' <summary>
    ''' Declares the Table commands and the Convert to commands of
    ''' this Document.
    ''' </summary>
    Protected Overrides Sub Declare_Commands(ByVal Declared _
                                   As Menu_Commands)
        MyBase.Declare_Commands(Declared)

        Dim M As Menu_Item = Declared.Document_Commands.Submenu("Table")
        ' The Table commands apply only while this Document shows the one selected file.
        M.Offered = AddressOf Here

        For Each V In Verbs()
            Dim Verb As TableVerb = V
            Dim Knob As Menu_Item = M.Submenus.Add_With(Verb.Caption,
                Sub(S) Verb.Does(), Nothing)
            If Verb.Key <> Nothing Then Knob.Shortcut_Text = KeyMap.TextOf(EditorKind.Table, Verb.Key)
            Knob.Refresh =
                Sub(S, Entry)
                    Dim Why As String = Verb.Why()
                    Entry.Enabled = Why = ""
                    Entry.Tip = If(Why <> "", Why, Verb.Tip)
                    If Verb.Checks IsNot Nothing Then Entry.Checked = Verb.Checks()
                End Sub
        Next

        'the conversions, one for each kind the table can become
        Dim Into As Menu_Item = Declared.Document_Commands.Submenu("Convert to")

        For Each Target As Becoming In [Enum].GetValues(GetType(Becoming))
            Dim Choice As Becoming = Target

            ' A conversion is offered only for a single selected file, and only where CanMake
            ' allows.
            Into.Submenus.Add_With(CaptionOf(Choice),
                Sub(S) FileConversions.Convert(EntryFor(Choice), S.First, S.Owner),
                Function(S) S.Single_ AndAlso CanMake(S.First, Choice))
        Next
    End Sub

    ''' <summary>
    ''' Tells whether the Table commands apply to the selection: the one
    ''' file this Document shows.
    ''' </summary>
    Private Function Here(ByVal S As Menu_Selection) As Boolean
        ' Paths are compared ignoring case.
        Return Grid IsNot Nothing _
           AndAlso Item IsNot Nothing _
           AndAlso S.Single_ _
           AndAlso String.Equals(S.First, Item.FullName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The caption of the conversion into each kind of file.
    ''' </summary>
    Private Shared Function CaptionOf(ByVal Target As Becoming) As String
        Select Case Target
            Case Becoming.Page
                Return "Web Page (.html)"
            Case Becoming.TablePage
                Return "Table (.table)"
            Case Becoming.Comma
                Return "Comma-Separated (.csv)"
            Case Else
                Return "Tab-Separated (.tsv)"
        End Select
    End Function

    Private Shared Function ExtensionOf(ByVal Target As Becoming) _
        As String
        Select Case Target
            Case Becoming.Page
                Return ".html"
            Case Becoming.TablePage
                Return ".table"
            Case Becoming.Comma
                Return ".csv"
            Case Else
                Return ".tsv"
        End Select
    End Function

    ''' <summary>
    ''' Makes the conversion entry for the kind of file to become.
    ''' </summary>
    Private Shared Function EntryFor(ByVal Target As Becoming) _
        As FileConversions.Entry

        Return New FileConversions.Entry(
            CaptionOf(Target),
                Function(P As String) CanMake(P, Target),
                Function(P As String) Make(P, Target))
    End Function

    ''' <summary>
    ''' Tells whether the file at FullPath, a comma- or tab-separated
    ''' file, can be made into the Target kind.
    ''' </summary>
    Private Shared Function CanMake(ByVal FullPath As String,
        ByVal Target As Becoming) As Boolean

        Try
            Dim Extension As String =
                IO.Path.GetExtension(FullPath).ToLowerInvariant
            ' Only comma- and tab-separated files are converted.
            If Extension <> ".csv" AndAlso Extension <> ".tsv" Then
                Return False
            End If
            ' A .csv file can become a web page, a table page or a tab-separated file, but not
            ' a comma-separated one again.
            If Extension = ExtensionOf(Target) Then Return False        'the file is already of that kind

            Return IO.File.Exists(FullPath)
        Catch ex As Exception
            ' A path that cannot be taken apart counts as not convertible.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the file at FullPath into the Target kind, written beside
    ''' it under a free name, and tells the new file's path.
    ''' </summary>
    Private Shared Function Make(ByVal FullPath As String, _
                            ByVal Target As Becoming) _
                    As String
        Dim Read As TableFileRead = Table_Basic.ReadFile(FullPath)

        ' The new file never takes the name of a file or folder already there.
        Dim NewName As String = Beside(FullPath, ExtensionOf(Target))
        If Target = Becoming.Page OrElse Target = Becoming.TablePage Then
            ' The headings are set on a copy, so the table read stays as it was.
            Dim Cells As Table_Basic = Read.Table.Clone
            'the headings of the table, as kept in the settings of its folder
            Dim Heads As String = ""
            ' Settings that cannot be read leave the page without headings.
            Try
                Heads = New Folder_Settings(
                    IO.Path.GetDirectoryName(FullPath)).TableHeadings(
                    IO.Path.GetFileName(FullPath))
            Catch ex As Exception
            End Try
            Cells.HeadingRow = HasWord(Heads, "Row")
            Cells.HeadingColumn = HasWord(Heads, "Column")
            Dim Title As String = IO.Path.GetFileNameWithoutExtension(FullPath)
            Dim Page As String =
                If(Target = Becoming.TablePage,
                   Document_TablePage.PageOf(Title, Cells.ToHtml()),
                   TextConversion.PageFrom(TextForm.Page, Title, Cells.ToHtml()))
            ' Written as UTF-8 without a byte order mark.
            IO.File.WriteAllBytes(NewName, New System.Text.UTF8Encoding(False).GetBytes(Page))
        Else
            ' The layout read is kept and only the delimiter changes, so the file's other
            ' choices carry over.
            Dim Format As TableFileFormat = Read.Format.Clone
            Format.Delimiter = If(Target = Becoming.Tab,
                ControlChars.Tab, ","c)
            Table_Basic.WriteFile(NewName, Read.Table, Format)
        End If

        Return NewName
    End Function

    ''' <summary>
    ''' Tells a path in the folder of FullPath, with its name and the
    ''' Extension, clear of every file and folder there.
    ''' </summary>
    Private Shared Function Beside(ByVal FullPath As String, _
                                   ByVal Extension As String) _
                            As String
        Dim Folder As String = IO.Path.GetDirectoryName(FullPath)
        Dim Name As String = IO.Path.GetFileNameWithoutExtension(FullPath)

        Dim SuggestedPath As String = IO.Path.Combine(Folder, _
                                                      Name & Extension)
        ' Making "Sales.csv" into ".tsv" gives "Sales.tsv", then "Sales (2).tsv", "Sales
        ' (3).tsv" while those are taken. A folder of that name counts as taken.
        Dim N As Integer = 2
        While IO.File.Exists(SuggestedPath) OrElse _
              IO.Directory.Exists(SuggestedPath)
            SuggestedPath = IO.Path.Combine(Folder, _
                Name & " (" & N & ")" & Extension)
            N += 1
        End While

        Return SuggestedPath
    End Function

    ''' <summary>
    ''' Tells whether a comma-separated list holds the Word.
    ''' </summary>
    Private Shared Function HasWord(ByVal Said As String, _
                                      ByVal Word As String) _
                               As Boolean
        ' Nothing is read as "". Words are trimmed and matched ignoring case, so "row, Column"
        ' holds both "Row" and "Column", while "Rows" holds neither.
        Return (If(Said, "").Split(","c)) _
               .Any(Function(W) String.Equals(W.Trim, _
                                              Word, _
                                              StringComparison.OrdinalIgnoreCase))
    End Function


    ''' <summary>
    ''' Tells what is shown in the grid for a cell; here the text held.
    ''' </summary>
    Protected Overridable Function ShownText(ByVal Row As Integer,
                                             ByVal Column As Integer) _
                                       As String
        Return HeldText(Row, Column)
    End Function

    ''' <summary>
    ''' Tells the text the History holds for a cell.
    ''' </summary>
    Protected Overridable Function HeldText(ByVal Row As Integer,
                                            ByVal Column As Integer) _
                                      As String
        Return Cells(Row, Column)
    End Function

    ''' <summary>
    ''' Gives the grid what it shows for a cell, by
    ''' <see cref="ShownText"/>.
    ''' </summary>
    Private Sub Grid_CellValueNeeded(ByVal sender _
                                        As Object,
                                     ByVal e _
                                        As DataGridViewCellValueEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            e.Value = ShownText(e.RowIndex, e.ColumnIndex)
        End If
    End Sub


    ''' <summary>
    ''' Stops an edit begun while the table cannot be changed.
    ''' </summary>
    Private Sub Grid_CellBeginEdit(ByVal sender As Object,
                                   ByVal e As DataGridViewCellCancelEventArgs)
        ' In View mode no edit can start, so no typing begins while the table is only looked
        ' at.
        If WhyShut() <> "" Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Puts the text held for the cell, <see cref="HeldText"/>, into
    ''' the editing box, rather than what is shown.
    ''' </summary>
    Private Sub Grid_EditingControlShowing(ByVal sender As Object,
                                           ByVal e As DataGridViewEditingControlShowingEventArgs)
        Dim T As TextBox = TryCast(e.Control, TextBox)
        If T IsNot Nothing Then
            If Grid.CurrentCell IsNot Nothing Then
                ' The box is given the text held rather than the text shown, which a derived
                ' Document may make differ through ShownText.
                Dim Text As String = HeldText(Grid.CurrentCell.RowIndex, _
                                       Grid.CurrentCell.ColumnIndex)
                If Not String.Equals(T.Text, Text, _
                                     StringComparison.Ordinal) Then
                    T.Text = Text
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holds over a cell pushed by the grid, to be handed to the
    ''' History once the grid is done with it.
    ''' </summary>
    Private Sub Grid_CellValuePushed(ByVal sender _
                                        As Object,
                                     ByVal e As _
                                        DataGridViewCellValueEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            ' A cleared cell comes as Nothing and is held as "".
            Dim Text As String = If(e.Value Is Nothing, "", e.Value.ToString)
            ' Text the same as what is held is not held over, so opening and leaving a cell
            ' adds no step.
            If Not String.Equals(Text, HeldText(e.RowIndex, _
                                                e.ColumnIndex), _
                                 StringComparison.Ordinal) Then
                ' Only one cell is held at a time; a later push before ApplyPending runs
                ' replaces it.
                Pending = True
                PendingRow = e.RowIndex
                PendingColumn = e.ColumnIndex
                PendingText = Text
                'the grid is still at work on the push; apply it afterwards
                Grid.BeginInvoke(New Action(AddressOf ApplyPending))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Hands the change held over to the History, if there is one.
    ''' </summary>
    Private Sub ApplyPending()
        If Pending Then
            ' Pending is cleared before SetCell, so every queued call after the first finds
            ' nothing to do.
            Pending = False
            SetCell(PendingRow, PendingColumn, PendingText)
        End If
    End Sub


    ''' <summary>
    ''' Hands to the History any change of a cell not yet given to it,
    ''' ending an edit under way.
    ''' </summary>
    Protected Sub Settle()
        If Grid IsNot Nothing Then
            ' EndEdit pushes the typed text through Grid_CellValuePushed, which holds it over.
            ' ApplyPending straight after hands it to the History now, instead of waiting for
            ' the queued call.
            If Grid.IsCurrentCellInEditMode Then Grid.EndEdit()     'the typed text given up, to be handed to the History
            ApplyPending()
        End If
    End Sub


    ''' <summary>
    ''' Sets the alignment and look of each cell, and the bold, tinted
    ''' look of a heading.
    ''' </summary>
    Private Sub Grid_CellFormatting(ByVal sender As Object,
                                    ByVal e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            e.CellStyle.Alignment = CellAlignment(e.RowIndex, e.ColumnIndex)
            CellLook(e.RowIndex, e.ColumnIndex, e.CellStyle)

            If IsHeading(e.RowIndex, e.ColumnIndex) Then
                ' Made once from the grid's font, and let go of in Dispose.
                If BoldFace Is Nothing Then
                    BoldFace = New Font(Grid.Font, FontStyle.Bold)
                End If
                ' The heading look is laid over whatever CellLook set.
                Dim Ground As Color = CaptionColors.Paled(CaptionColors.Back, 0.3)
                e.CellStyle.Font = BoldFace
                e.CellStyle.BackColor = Ground
                e.CellStyle.ForeColor = CaptionColors.TextOn(Ground)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tells the alignment of the text of a cell; here middle left.
    ''' </summary>
    Protected Overridable Function CellAlignment(ByVal Row As Integer,
                                                 ByVal Column As Integer) _
                                           As DataGridViewContentAlignment
        Return DataGridViewContentAlignment.MiddleLeft
    End Function

    ''' <summary>
    ''' Lets a derived Document change the style of a cell; here
    ''' nothing is changed.
    ''' </summary>
    Protected Overridable Sub CellLook(ByVal Row As Integer,
                                       ByVal Column As Integer,
                                       ByVal Style As DataGridViewCellStyle)
    End Sub


    ''' <summary>
    ''' Tells whether a cell is in the heading row or heading column.
    ''' </summary>
    Protected Overridable Function IsHeading(ByVal Row As Integer,
                                             ByVal Column As Integer _
                                            ) As Boolean
        Return (HeadingRow_ AndAlso Row = 0) _
           OrElse (HeadingColumn_ AndAlso Column = 0)
    End Function


    ''' <summary>
    ''' Brings the grid's rows and columns up to the table in the
    ''' History, freezes the headings and refreshes the bar.
    ''' </summary>
    Protected Sub Relist()
        If Grid IsNot Nothing Then
            With Cells

                ' The grid shows at least one row and one column, so an empty table still
                ' offers a cell to select and type into. A 0 by 0 table is shown as 1 by 1.
                Dim WantedColumns As Integer = Math.Max(1, .ColumnCount)
                Dim WantedRows As Integer = Math.Max(1, .RowCount)

                ' Columns are taken off and added at the end only, so the columns kept keep
                ' their names.
                While Grid.ColumnCount > WantedColumns
                    Grid.Columns.RemoveAt(Grid.ColumnCount - 1)
                End While
                Try
                    While Grid.ColumnCount < WantedColumns
                        ' The grid may refuse a column. A FillWeight of 1 each keeps the
                        ' grid's bounded sum of weights growing as slowly as it can. A refusal
                        ' only stops the adding.
                        Grid.Columns.Add(
                            New DataGridViewTextBoxColumn With
                            {.Name = "C" & Grid.ColumnCount,
                             .HeaderText = Table_Basic.ColumnName(Grid.ColumnCount),
                             .SortMode = DataGridViewColumnSortMode.NotSortable,
                             .Width = 100, .FillWeight = 1.0!})
                    End While
                Catch ex As InvalidOperationException
                End Try
                'the columns the grid could not add
                NotShown = WantedColumns - Grid.ColumnCount

                ' Room for the row numbers is 22 pixels plus 8 per digit of the row count,
                ' never under 40. 1000 rows have 4 digits and get 54; 99 rows get 38, raised
                ' to 40.
                Grid.RowHeadersWidth =
                    Math.Max(40, 22 + 8 * WantedRows.ToString.Length)
                Grid.RowCount = WantedRows

                Try
                    ' A failure to freeze is let pass, so the grid is still redrawn and the
                    ' bar brought up to date.
                    Grid.Rows(0).Frozen = HeadingRow_
                    Grid.Columns(0).Frozen = HeadingColumn_
                Catch ex As Exception
                End Try
                Grid.Invalidate()
                Furnish()
            End With
        End If
    End Sub


    ''' <summary>
    ''' Selects the one cell at Row and Column, kept within the grid.
    ''' </summary>
    Protected Sub Choose(ByVal Row As Integer, _
                         ByVal Column As Integer)
        If Grid IsNot Nothing _
           AndAlso Grid.RowCount <> 0 AndAlso Grid.ColumnCount <> 0 Then

            Try
                ' Row and Column are clamped to the grid: row 10 of a 5-row grid selects row
                ' 4, and -1 selects row 0.
                Dim Cell As DataGridViewCell = Grid.Rows(Math.Max(0, Math.Min(Row, Grid.RowCount - 1))).Cells(Math.Max(0, Math.Min(Column, Grid.ColumnCount - 1)))
                Grid.ClearSelection()
                Grid.CurrentCell = Cell
                Cell.Selected = True
            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Makes one change to the whole table: tried first on a copy, and
    ''' if it changes anything, handed to the History.  Tells why it was
    ''' not made, or "" if it was made or changed nothing.
    ''' </summary>
    Protected Function Take(ByVal Summary As String, _
                            ByVal Does As Action(Of Table_Basic)) _
                     As String
        Dim Shut As String = WhyShut()
        If Shut <> "" Then Return Shut

        Try                 'tried on a copy, to see whether the cells change at all
            Dim Replica As Table_Basic = Cells.Clone
            ' The action runs here on a copy, then again in Stepped on the History's table, so
            ' it must give the same result both times. It may read only values taken before
            ' Take was called, and must keep nothing between runs.
            Does(Replica)
            ' A change that leaves every cell as it was adds no step, so Undo never has to
            ' take back nothing. It still returns "", and the caller goes on to select as if
            ' it were made.
            If Replica.SameAs(Cells) Then Return ""
        Catch ex As Exception
            ' Any failure of the action on the copy leaves the History untouched.
            Return "That could not be done."
        End Try

        Return Stepped(Summary, Does)
    End Function


    ''' <summary>
    ''' Hands one change of the table to the History and shows it.
    ''' </summary>
    Private Function Stepped(ByVal Summary As String, _
                             ByVal Does As Action(Of Table_Basic)) _
                      As String
        ' The grid is brought up to the table only after the History takes the step; a refused
        ' step leaves both as they were.
        If Not History.Add(New TableStep(Summary, Does)) Then
            Return "That could not be done."
        End If

        Relist()
        Changed()

        Return ""
    End Function

    ''' <summary>
    ''' Called after the table changes; here nothing is done.
    ''' </summary>
    Protected Overridable Sub Changed()
    End Sub


    ''' <summary>
    ''' The revision of the History, or 0 when there is none.
    ''' </summary>
    Protected ReadOnly Property Revision() As Integer
        Get
            If History IsNot Nothing Then Return History.Revision
            Return 0
        End Get
    End Property


    ''' <summary>
    ''' How the file of the table is laid out, Nothing until it is read.
    ''' </summary>
    Protected ReadOnly Property FileFormat As TableFileFormat
        Get
            Return Format
        End Get
    End Property


    ''' <summary>
    ''' Sets the cell at Row and Column to Text, as one change of the
    ''' History.  Tells why it was not set, or "".
    ''' </summary>
    Public Overridable Function SetCell(ByVal Row As Integer, _
                                 ByVal Column As Integer, _
                                 ByVal Text As String) _
                          As String
        Dim Shut As String = WhyShut()
        If Shut <> "" Then Return Shut

        ' Nothing is taken as "".
        Text = If(Text, "")
        If String.Equals(Cells(Row, Column), Text, StringComparison.Ordinal) _
            Then Return ""            'no change

        ' SetCell goes straight to the History without a trial copy, having checked for no
        ' change itself. The summary names row Row + 1, so row 0 is told as 1.
        Return Stepped("Typed in " & _
                       Table_Basic.ColumnName(Column) & _
                       (Row + 1), _
                       Sub(T) T(Row, Column) = Text)
    End Function

    ''' <summary>
    ''' Tells the rectangle of the selected cells, columns across and
    ''' rows down; Empty for none.
    ''' </summary>
    Protected Function ChosenCells() As Rectangle
        If Grid Is Nothing OrElse Grid.RowCount = 0 OrElse Grid.ColumnCount = 0 Then
            Return Rectangle.Empty
        End If
        ' With all cells selected the whole grid is given at once, without walking each
        ' selected cell.
        If Grid.AreAllCellsSelected(False) Then
            Return New Rectangle(0, _
                                 0, _
                                 Grid.ColumnCount, _
                                 Grid.RowCount)
        End If

        Dim T As Integer = Integer.MaxValue, _
            B As Integer = -1, _
            L As Integer = Integer.MaxValue, _
            R As Integer = -1
        ' The result bounds every selected cell, X for column and Y for row. Cells at column 1
        ' row 1 and at column 3 row 4 give Left 1, Top 1, Width 3, Height 4, taking in the
        ' unselected cells between.
        For Each C As DataGridViewCell In Grid.SelectedCells
            T = Math.Min(T, C.RowIndex)
            B = Math.Max(B, C.RowIndex)
            L = Math.Min(L, C.ColumnIndex)
            R = Math.Max(R, C.ColumnIndex)
        Next
        ' B stays -1 only when no cell is selected.
        If B < 0 AndAlso Grid.CurrentCell IsNot Nothing Then
            'the current cell, when none is selected
            T = Grid.CurrentCell.RowIndex
            B = T
            L = Grid.CurrentCell.ColumnIndex
            R = L
        End If
        ' Empty when there is neither a selected nor a current cell.
        If B < 0 Then Return Rectangle.Empty
        Return New Rectangle(L, _
                             T, _
                             R - L + 1, _
                             B - T + 1)
    End Function


    ''' <summary>
    ''' Puts a new row in the table above the selected cells, or below
    ''' them if Below.
    ''' </summary>
    Protected Overridable Sub InsertRow(ByVal Below As Boolean)
        Settle()
        Dim Chosen As Rectangle = ChosenCells()
        If Chosen.IsEmpty Then Return

        'the table is first made as big as the grid shows it
        Dim Rows As Integer = Grid.RowCount,
            Columns As Integer = Grid.ColumnCount,
            Middle As Integer = If(Below, Chosen.Bottom, Chosen.Top)
        ' Rectangle.Bottom is one past the last selected row, so Below puts the new row after
        ' the last one selected. With rows 2 to 4 selected, Top is 2 and Bottom is 5.
        If Take("Inserted a row",
                Sub(T)
                    ' The grid may show more than the table holds, as a 1 by 1 grid for an
                    ' empty table. The table is first grown to the grid's size, so Middle,
                    ' taken from the grid, falls within it.
                    T.EnsureSize(Rows, Columns)
                    T.InsertRow(Middle)
                End Sub) = "" Then
            ' The new row is selected, in the left column of the selection.
            Choose(Middle, Chosen.Left)
        End If
    End Sub

    ''' <summary>
    ''' Puts a new column in the table left of the selected cells, or
    ''' right of them if Right.
    ''' </summary>
    Protected Overridable Sub InsertColumn(ByVal Right As Boolean)
        Settle()
        Dim Chosen As Rectangle = ChosenCells()
        If Chosen.IsEmpty Then Return

        Dim Rows As Integer = Grid.RowCount,
            Columns As Integer = Grid.ColumnCount,
            Middle As Integer = If(Right, Chosen.Right, Chosen.Left)
        ' Right works as Below does for rows: with columns 1 to 3 selected, Left is 1 and
        ' Right is 4.
        If Take("Inserted a column",
                Sub(T)
                    T.EnsureSize(Rows, Columns)
                    T.InsertColumn(Middle)
                End Sub) = "" Then
            ' The new column is selected, in the top row of the selection.
            Choose(Chosen.Top, Middle)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the rows of the selected cells.
    ''' </summary>
    Protected Overridable Sub DeleteRows()
        Settle()
        Dim Chosen As Rectangle = ChosenCells()
        If Chosen.IsEmpty Then Return

        Dim Top As Integer = Chosen.Top,
            Bottom As Integer = Chosen.Bottom - 1
        ' Chosen.Bottom lies one past the last row, hence the - 1 above. Rows 2 to 4 selected
        ' give Top 2, Bottom 4, Height 3.
        If Take(If(Chosen.Height = 1, "Deleted a row", _
                   "Deleted " & Chosen.Height & " rows"), _
                Sub(T)
                    ' Rows go from the bottom up, so deleting one does not move the rows still
                    ' to be deleted. Every row from Top to Bottom goes, including rows between
                    ' selected cells that are not themselves selected.
                    For R As Integer = Bottom To Top Step -1
                        T.DeleteRow(R)
                    Next
                End Sub) = "" Then
            ' Choose keeps the cell within the grid, so deleting the last rows selects what is
            ' then the last row.
            Choose(Top, Chosen.Left)
        End If
    End Sub


    ''' <summary>
    ''' Deletes the columns of the selected cells.
    ''' </summary>
    Protected Overridable Sub DeleteColumns()
        Settle()
        Dim Chosen As Rectangle = ChosenCells()
        If Chosen.IsEmpty Then Return

        Dim Left As Integer = Chosen.Left,
            Right As Integer = Chosen.Right - 1
        If Take(If(Chosen.Width = 1, "Deleted a column", _
                   "Deleted " & Chosen.Width & " columns"), _
                Sub(T)
                    ' Columns go from the right, for the same reason as rows go from the
                    ' bottom.
                    For C As Integer = Right To Left Step -1
                        T.DeleteColumn(C)
                    Next
                End Sub) = "" Then
            Choose(Chosen.Top, Left)
        End If
    End Sub


    ''' <summary>
    ''' Extends the table when the grid asks, once the grid is done
    ''' with what it is doing.
    ''' </summary>
    Private Sub Grid_Extending(ByVal Across As Boolean)
        ' The grid is in the middle of its own work when it raises Extending; the table is
        ' changed after that work is done.
        Grid.BeginInvoke(Sub() Extend(Across))
    End Sub

    ''' <summary>
    ''' Makes the table bigger by a new row below the last, and selects
    ''' its cell in the current column, or in the first if Across.
    ''' </summary>
    Protected Overridable Sub Extend(ByVal Across As Boolean)
        ' This runs later, from the queue, so the mode and the grid are checked here rather
        ' than when the grid asked.
        If Grid Is Nothing OrElse Not Editing Then Return
        Settle()
        If Grid.CurrentCell Is Nothing Then Return

        Dim Column As Integer = If(Across, 0, Grid.CurrentCell.ColumnIndex),
            Rows As Integer = Grid.RowCount,
            Columns As Integer = Grid.ColumnCount
        If Take("Made a new row",
                Sub(T)
                    T.EnsureSize(Rows, Columns)
                    ' The row goes after the last one the table holds, once the table is grown
                    ' to the grid. From an empty table the grid is 1 by 1, so the table
                    ' becomes 1 row and then 2.
                    T.InsertRow(T.RowCount)
                End Sub) = "" Then
            ' Rows is the grid's row count before the change, which is the index of the new
            ' row. With 5 rows before, row 5, the sixth, is selected.
            Choose(Rows, Column)
        End If
    End Sub

    ''' <summary>
    ''' Empties the selected cells, as one change.
    ''' </summary>
    Protected Overridable Sub EmptyCells()
        Settle()
        If WhyNoCell() <> "" Then Return

        Dim Spots As New List(Of Point)
        ' Unlike ChosenCells, emptying works cell by cell, so unselected cells inside the
        ' bounding rectangle keep their text.
        If Grid.AreAllCellsSelected(False) Then
            For Row As Integer = 0 To Grid.RowCount - 1
                For Column As Integer = 0 To Grid.ColumnCount - 1
                    Spots.Add(New Point(Column, Row))
                Next
            Next
        Else
            For Each C As DataGridViewCell In Grid.SelectedCells
                Spots.Add(New Point(C.ColumnIndex, C.RowIndex))
            Next
        End If
        If Spots.Count = 0 AndAlso Grid.CurrentCell IsNot Nothing Then        'the current cell, when none is selected
            Spots.Add(New Point(Grid.CurrentCell.ColumnIndex, Grid.CurrentCell.RowIndex))
        End If

        ' When every cell to empty is already empty, no step is taken.
        If Spots.Count = 0 OrElse _
           Spots.All(Function(P As Point) _
                         Cells(P.Y, P.X) = "") _
                        Then Return

        Dim Did As String = If(Spots.Count = 1, "Emptied a cell", _
            "Emptied " & Spots.Count & " cells")
        ' Spots is made before Take and only read by the action, so both runs of it empty the
        ' same cells.
        Take(Did, Sub(T)
                      For Each XY As Point In Spots
                          T(XY.Y, XY.X) = ""
                      Next
                  End Sub)
    End Sub


    ''' <summary>
    ''' Takes back the last change of the table.
    ''' </summary>
    Public Overridable Function Undo() As Boolean
        ' A half-typed cell becomes its own step first. Undo then takes back that cell, rather
        ' than the step before it with the typing applied afterwards.
        Settle()
        If WhyNoUndo() <> "" OrElse Not History.Undo() Then Return False
        Relist()
        Changed()
        Return True
    End Function


    ''' <summary>
    ''' Makes the last change taken back again.
    ''' </summary>
    Public Overridable Function Redo() As Boolean
        ' As in Undo, a half-typed cell is handed to the History before anything is redone.
        Settle()
        If WhyNoRedo() <> "" OrElse Not History.Redo() Then Return False
        Relist()
        Changed()
        Return True
    End Function


    ''' <summary>
    ''' Shows the first row as a heading or not, and keeps the choice.
    ''' </summary>
    Private Sub SetHeadingRow(ByVal Value As Boolean)
        If HeadingRow_ <> Value Then
            HeadingRow_ = Value
            KeepHeadings()
            ' Relist freezes or unfreezes row 0 to match.
            Relist()
        End If
    End Sub

    ''' <summary>
    ''' Shows the first column as a heading or not, and keeps the choice.
    ''' </summary>
    Private Sub SetHeadingColumn(ByVal Value As Boolean)
        If HeadingColumn_ <> Value Then
            HeadingColumn_ = Value
            KeepHeadings()
            Relist()
        End If
    End Sub


    ''' <summary>
    ''' Reads the headings of the file at FullPath from the settings of
    ''' its folder.
    ''' </summary>
    Protected Sub ReadHeadings(ByVal FullPath As String)
        ' Both are cleared first, so settings that cannot be read leave no heading from a file
        ' shown earlier.
        HeadingRow_ = False : HeadingColumn_ = False
        Try
            Dim Heads As String = New Folder_Settings(
                IO.Path.GetDirectoryName(FullPath)).TableHeadings(
                IO.Path.GetFileName(FullPath))
            HeadingRow_ = HasWord(Heads, "Row")
            HeadingColumn_ = HasWord(Heads, "Column")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the headings of the table in the settings of its folder.
    ''' </summary>
    Private Sub KeepHeadings()
        ' A shell item keeps no headings; the choice then lasts only while it is shown.
        If Item IsNot Nothing AndAlso Not Item.IsShellItem Then
            Try
                ' Written as "Row,Column", "Row", "Column" or "", the form HasWord reads back.
                Dim Heads As String = String.Join(",",
                    {If(HeadingRow_, "Row", ""), If(HeadingColumn_, "Column", "")}.Where(Function(W) W <> ""))
                Dim Settings As New Folder_Settings(
                    IO.Path.GetDirectoryName(Item.FullName))
                Settings.SetTableHeadings(
                    IO.Path.GetFileName(Item.FullName), Heads)
                ' A choice that cannot be kept still stays shown.
                Settings.Save()
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Copies the selected cells to the Clipboard, as text with tabs
    ''' between cells and as an HTML table.
    ''' </summary>
    Protected Overridable Sub CopyCells()
        Dim Area As Rectangle = ChosenCells()
        If Area.IsEmpty Then Return

        ' The rectangle is copied whole, so unselected cells inside it go too. The text copied
        ' is the text held, not the text shown.
        Dim Cuts As New Table_Basic(Area.Height, Area.Width)
        For R As Integer = 0 To Area.Height - 1
            For C As Integer = 0 To Area.Width - 1
                Cuts(R, C) = HeldText(Area.Top + R, Area.Left + C)
            Next
        Next

        Try
            Dim D As New DataObject
            D.SetText(Cuts.ToClipboardText(), TextDataFormat.UnicodeText)
            D.SetData(DataFormats.Html, Cuts.ToClipboardHtml())
            ' True leaves the data on the Clipboard after the program quits. A failure to
            ' reach the Clipboard is let pass.
            Clipboard.SetDataObject(D, True)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Copies the selected cells to the Clipboard and empties them.
    ''' </summary>
    Protected Overridable Sub CutCells()
        If WhyNoCell() <> "" Then Return

        ' Copying comes first, while the cells still hold their text.
        CopyCells()
        EmptyCells()
    End Sub


    ''' <summary>
    ''' Lets a derived Document alter a table before it is pasted at Top
    ''' and Left; here it is taken as it is.
    ''' </summary>
    Protected Overridable Function ForPaste(ByVal Brought As Table_Basic,
                                            ByVal Top As Integer,
                                            ByVal Left As Integer) _
                                      As Table_Basic
        Return Brought
    End Function

    ''' <summary>
    ''' Pastes a table or tab-separated text from the Clipboard in at
    ''' the selected cell, making the table bigger where it has to be,
    ''' and selects what was pasted.
    ''' </summary>
    Protected Overridable Sub PasteCells()
        Settle()

        If WhyNoPaste() <> "" Then Return

        'an HTML table first, then plain text
        Dim Clip As HtmlClip = HtmlClip.Read()
        Dim Brought As Table_Basic = Nothing
        ' An HTML table is preferred; plain text is read only when there is no HTML or it
        ' gives no table.
        If Clip.Html <> "" Then
            Brought = Table_Basic.FromHtml(Clip.Html)
        End If
        If Brought Is Nothing AndAlso Clip.Text <> "" Then
            Brought = Table_Basic.FromClipboardText(Clip.Text)
        End If

        ' A clip that gives no cells pastes nothing and takes no step.
        If Brought IsNot Nothing AndAlso Brought.RowCount <> 0 AndAlso Brought.ColumnCount <> 0 Then
            Dim Area As Rectangle = ChosenCells()
            ' The grid's size and the place to paste are taken before the change, so both runs
            ' of the action use the same numbers.
            Dim Rows As Integer = Grid.RowCount,
                Columns As Integer = Grid.ColumnCount,
                Top As Integer = Area.Top,
                Left As Integer = Area.Left
            ' ForPaste runs once, outside the action, so both runs of the action paste the
            ' same cells.
            Dim Pasted As Table_Basic = ForPaste(Brought, Top, Left)
            If Take("Pasted",
                    Sub(T)
                        ' The table is first grown to the grid, which may show a 1 by 1 cell
                        ' for an empty table, before the pasted cells are written from Top and
                        ' Left.
                        T.EnsureSize(Rows, Columns)
                        For R As Integer = 0 To Pasted.RowCount - 1
                            For C As Integer = 0 To Pasted.ColumnCount - 1
                                T(Top + R, Left + C) = Pasted(R, C)
                            Next
                        Next
                    End Sub) = "" Then
                Choose(Top, Left)
                ' At most 10000 cells are selected one by one: 100 by 100 are, 100 by 101 are
                ' not, and then only the top left cell is selected.
                If Pasted.RowCount * Pasted.ColumnCount <= 10000 Then       'select what was pasted, unless it is very large
                    ' A cell beyond the grid, as where it could not add a column, ends the
                    ' selecting early without undoing the paste.
                    Try
                        For R As Integer = 0 To Pasted.RowCount - 1
                            For C As Integer = 0 To Pasted.ColumnCount - 1
                                Grid.Rows(Top + R).Cells(Left + C).Selected = True
                            Next
                        Next
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' The key map used while the table is shown.
    ''' </summary>
    Public Overrides ReadOnly Property KeyMapKind As EditorKind
        Get
            ' Until the grid is built there is no table key map.
            Return If(Grid IsNot Nothing, EditorKind.Table, EditorKind.None)
        End Get
    End Property

    ''' <summary>
    ''' Does the Verb of a key, telling whether the table took it.
    ''' </summary>
    Public Overrides Function Keyed(ByVal Verb As KeyVerb) As Boolean
        If Grid Is Nothing Then Return False

        Select Case Verb
            Case KeyVerb.Undo
                Undo()
            Case KeyVerb.Redo
                Redo()
            Case KeyVerb.Delete
                EmptyCells()
            Case KeyVerb.Copy
                CopyCells()
            Case KeyVerb.Cut
                CutCells()
            Case KeyVerb.Paste
                PasteCells()
            Case KeyVerb.SelectAll
                Grid.SelectAll()
            Case Else
                Return False
        End Select

        ' Every verb above counts as taken even when it did nothing, so the key goes no
        ' further.
        Return True
    End Function


    ''' <summary>
    ''' The table can be looked at or edited.
    ''' </summary>
    Public Overrides ReadOnly Property _
        SupportedModes() As DocumentMode()
        Get
            Return {DocumentMode.View, DocumentMode.Edit}
        End Get
    End Property

    ''' <summary>
    ''' An empty table opens for editing, any other for looking at.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultMode() As DocumentMode
        Get
            ' The table as opened decides, not the table as it now stands.
            If History IsNot Nothing _
               AndAlso History.Original.RowCount = 0 Then

                Return DocumentMode.Edit
            End If
            Return DocumentMode.View
        End Get
    End Property

    ''' <summary>
    ''' Changes the mode of the table, settling any edit when leaving
    ''' Edit mode.
    ''' </summary>
    Public Overrides Sub ApplyMode(ByVal Mode As DocumentMode)
        ' Settle comes before the mode changes. SetCell refuses every change once the Mode is
        ' no longer Edit, and the typed text would be lost.
        If Grid IsNot Nothing AndAlso Mode <> DocumentMode.Edit Then
            Settle()
        End If

        Mode_ = Mode
        If Grid IsNot Nothing Then
            Grid.Invalidate()
            Furnish()
        End If
    End Sub


    ''' <summary>
    ''' Reads the table from the file and shows it.
    ''' </summary>
    Protected Overrides Function LoadDocument(ByVal NewItem As _
                                      FileItem) As Task(Of Boolean)

        If NewItem Is Nothing Then Return Task.FromResult(False)

        Try
            ' A failed read leaves the History from before as it was.
            Dim CellSet As Table_Basic = ReadCells(NewItem.FullName)

            History = New Edits(Of Table_Basic)(CellSet, _
                False, Function(T) T.Clone)
            Pending = False
            ' Headings are read before Relist, which freezes them.
            ReadHeadings(NewItem.FullName)

            Relist()

            Return Task.FromResult(True)
        Catch ex As Exception
            SuperMessages.MsgBox("Could not open " & NewItem.Title & ":" _
                & vbCrLf & vbCrLf & ex.Message, "Open", _
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Task.FromResult(False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the cells of the file at FullPath, keeping how the file is
    ''' laid out.
    ''' </summary>
    Protected Overridable Function ReadCells(ByVal FullPath As String) _
                                   As Table_Basic
        Dim Read As TableFileRead = Table_Basic.ReadFile(FullPath)
        Format = Read.Format
        ' A file with no rows is given EndsWithLine, so what is first typed into an empty file
        ' is written with it set.
        If Read.Table.RowCount = 0 Then Format.EndsWithLine = True
        Return Read.Table
    End Function

    ''' <summary>
    ''' Writes the table to the file at FullPath, laid out as it was read.
    ''' </summary>
    Protected Overridable Sub WriteCells(ByVal FullPath As String, _
                               ByVal Table As Table_Basic)
        Table_Basic.WriteFile(FullPath, Table, Format)
    End Sub


    ''' <summary>
    ''' Whether the table has changes not yet saved, counting a cell
    ''' being typed in.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return History IsNot Nothing AndAlso _
                   (History.IsDirty OrElse HalfTyped())
        End Get
    End Property


    ''' <summary>
    ''' Whether a cell has been typed in but not yet handed to the
    ''' History.
    ''' </summary>
    Protected Function HalfTyped() As Boolean
        If Pending Then Return True

        Try
            If Grid Is Nothing OrElse Not Grid.IsCurrentCellInEditMode _
                Then Return False
            Dim T As TextBox = TryCast(Grid.EditingControl, TextBox),
                C As DataGridViewCell = Grid.CurrentCell
            If T Is Nothing OrElse C Is Nothing Then Return False
            ' An edit opened but left as it was does not count, since the box starts with the
            ' held text.
            Return Not String.Equals(T.Text, _
                                     HeldText(C.RowIndex, C.ColumnIndex), _
                                     StringComparison.Ordinal)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the table to its file.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean
        If Item Is Nothing OrElse Item.IsShellItem _
           OrElse History Is Nothing Then Return False
        ' A cell still being typed in is handed to the History first, so it is written and
        ' counted as a change.
        Settle()
        If Not History.IsDirty Then Return True
        Try
            WriteCells(Item.FullName, History.Current)
            ' Reached only when the write succeeds; a failed write leaves the History dirty.
            History.Saved()
            Return True
        Catch ex As Exception
            SuperMessages.MsgBox("Could not save " & Item.Title & ":" _
                & vbCrLf & vbCrLf & ex.Message, "Save", _
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' A table offers no blank new file.
    ''' </summary>
    Public Overrides Function Blank() As NewFile
        Return Nothing
    End Function


    ''' <summary>
    ''' Lets go of the heading font.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If BoldFace IsNot Nothing Then BoldFace.Dispose()
            BoldFace = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Adds the number of rows and columns of a single item to the
    ''' property sheet.
    ''' </summary>
    Public Overrides Sub Describing(ByVal Sheet As PropertySheet, _
                       ByVal Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        ' Only a single item is described.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 _
            Then Return
        DescribeContent(Sheet.GroupNamed("Content"), Items(0))
    End Sub

    ''' <summary>
    ''' Adds the number of rows and columns of the Subject to Group:
    ''' from the History when it is the file shown, otherwise read from
    ''' the file in the background.
    ''' </summary>
    Protected Overridable Sub DescribeContent(ByVal Group As _
                                                 PropertyGroup, _
                                    ByVal Subject As FileItem)
        ' The file shown is counted from the History, so changes not yet saved are counted.
        If History IsNot Nothing _
           AndAlso Item IsNot Nothing _
           AndAlso String.Equals(Item.FullName, _
                                 Subject.FullName, _
                                 StringComparison.OrdinalIgnoreCase) _
           Then
            Group.Add("Rows", History.Current.RowCount.ToString("N0"))
            Group.Add("Columns", History.Current.ColumnCount.ToString("N0"))
        Else
            Dim RowsRow As PropertyRow = Group.AddPending("Rows"),
                ColumnsRow As PropertyRow = Group.AddPending("Columns"),
                Path As String = Subject.FullName
            ' Any other file is read in the background, its rows shown pending until then.
            Task.Run(
                Sub()
                    Try
                        Dim Read As TableFileRead =
                            Table_Basic.ReadFile(Path)
                        RowsRow.Value = _
                            Read.Table.RowCount.ToString("N0")
                        ColumnsRow.Value = _
                            Read.Table.ColumnCount.ToString("N0")
                    Catch ex As Exception
                        ' A file that cannot be read says so under Rows and leaves Columns
                        ' blank.
                        RowsRow.Value = "(could not be read)"
                        ColumnsRow.Value = ""
                    End Try
                End Sub)
        End If
    End Sub

End Class
