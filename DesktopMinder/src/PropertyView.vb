Imports System.ComponentModel
Imports FenreVel

''' <summary>
''' The rendering of a PropertySheet: a header carrying the icon and
''' titles of the thing being inspected, above the property groups
''' in folding sections.
''' </summary>
Public Class PropertyView : Inherits UserControl

    Private ReadOnly Heading As New Panel
    Private ReadOnly Badge As New PictureBox
    Private ReadOnly Subject As New Label
    Private ReadOnly Kind As New Label
    Private ReadOnly Sections As New FoldBox
    Private ReadOnly Empty As New Label

    ' Sections opened or closed by the user, remembered across
    ' sheets so changing selection never reopens something the
    ' user closed, nor closes something the user opened. Storage
    ' starts out open.
    Private ReadOnly Left_ As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase) From {{"Storage", True}}

    ' Set while a sheet is being presented, so the section bookkeeping
    ' ignores the openings it makes.
    Private Presenting As Boolean = False

    ' The drawn control each row currently has, so a change to the
    ' row can update the very control already on the sheet.
    Private ReadOnly Showing As New Dictionary(Of PropertyRow, Control)

    ' The default note under each drawn Tick row, forgotten with
    ' everything else when the sheet clears.
    Private ReadOnly TickNotes As New Dictionary(Of PropertyRow, Label)

    ''' <summary>
    ''' The widest the name column may grow, in pixels.
    ''' </summary>
    Private Const MaxLabels As Single = 118
    Private Const DefaultNote As String = "default"

    ' Set when a row changes and the sheet cannot yet be painted, so
    ' the next time it can be shown is the first.
    Private Owed As Boolean = False

    Public Sub New()
        ' Double buffered, so the panel does not flicker while sections are rebuilt.
        SetStyle(ControlStyles.OptimizedDoubleBuffer _
                 Or ControlStyles.AllPaintingInWmPaint, True)
        BackColor = SystemColors.Control

        With Badge
            .Location = New Point(10, 10)
            .Size = New Size(32, 32)
            .SizeMode = PictureBoxSizeMode.Zoom
        End With
        With Subject
            .Location = New Point(50, 9)
            .AutoSize = False
            .Height = 19
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
            .AutoEllipsis = True
        End With
        With Kind
            .Location = New Point(50, 28)
            .AutoSize = False
            .Height = 16
            .Font = New Font("Segoe UI", 8.25!)
            .ForeColor = SystemColors.GrayText
            .AutoEllipsis = True
        End With
        With Heading
            .Dock = DockStyle.Top
            .Height = 52
            .BackColor = SystemColors.Control
            .Controls.Add(Badge)
            .Controls.Add(Subject)
            .Controls.Add(Kind)
        End With
        With Sections
            .Dock = DockStyle.Fill
            .HeaderHeight = 26
            .HeaderColor = SystemColors.ControlLight
        End With
        With Empty
            .Dock = DockStyle.Fill
            .Text = "Nothing selected."
            .TextAlign = ContentAlignment.MiddleCenter
            .ForeColor = SystemColors.GrayText
            .Visible = False
        End With

        ' Docking is applied from the last-added control back to the first, so the heading,
        ' added last, takes its strip at the top first and the two Fill controls share what is
        ' left below it. Adding the heading before them would let them slide under it.
        Controls.Add(Sections)
        Controls.Add(Empty)
        Controls.Add(Heading)

        AddHandler Sections.SectionToggled, AddressOf Sections_Toggled

        ' The view starts out saying "Nothing selected." with the heading and sections hidden.
        Present(Nothing)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Leaves the 50 pixels left of the titles plus a margin, but never below 20. Example:
        ' a client width of 300 gives titles 240 wide.
        Dim Width_ As Integer = Math.Max(20, ClientSize.Width - 60)
        Subject.Width = Width_
        Kind.Width = Width_
    End Sub

    ''' <summary>
    ''' Present a sheet, or nothing at all with a Nothing sheet or
    ''' one with no groups - then the view says "nothing selected"
    ''' rather than showing an empty shell of a sheet.
    ''' </summary>
    Public Sub Present(Sheet As PropertySheet)

        ' Anything being edited is written before the sheet it was
        ' drawn on walks away under it.
        FinishEditing()
        ' Must follow FinishEditing, which walks Showing, and must come before the sections
        ' are cleared, so rows of the old sheet stop redrawing controls that are about to go.
        Forget()
        Sections.ClearSections()

        ' A sheet with no groups is treated like no sheet at all.
        If Sheet Is Nothing OrElse Sheet.Groups.Count = 0 Then
            Heading.Visible = False
            Sections.Visible = False
            Empty.Visible = True
            Return
        End If

        Empty.Visible = False
        Heading.Visible = True
        Sections.Visible = True

        Badge.Image = Sheet.Icon
        Subject.Text = Sheet.Title
        Kind.Text = Sheet.Subtitle

        ' Layout is held off until every section has been added, not redone section by
        ' section.
        SuspendLayout()
        ' While set, Sections_Toggled records nothing, so the openings made by AddSection are
        ' not stored as the user's choice. The Finally clears it even if Fill throws;
        ' otherwise no later toggle by the user would ever be remembered.
        Presenting = True
        Try
            For Each Group As PropertyGroup In Sheet.Groups
                Dim SectionLeft As Boolean = False
                Dim InLeft As Boolean = Left_.TryGetValue(Group.Caption, SectionLeft)
                ' A section opens as the sheet asks or as the user last
                ' left it; storage opens by default, others stay closed.
                Dim Open As Boolean = If(String.Equals(Group.Caption, "Storage", StringComparison.OrdinalIgnoreCase),
                    Group.StartsOpen OrElse (Not InLeft OrElse SectionLeft),
                    Group.StartsOpen OrElse (InLeft AndAlso SectionLeft))
                Dim Section As FoldSection = Sections.AddSection(Group.Caption, Open)
                ' Only captions listed here are saved on a toggle. The case-blind test matches
                ' Left_, so "storage" and "Storage" share one entry.
                If Not Shown_.Contains(Group.Caption, StringComparer.OrdinalIgnoreCase) Then Shown_.Add(Group.Caption)
                Fill(Section, Group)
            Next
        Finally
            Presenting = False
            ResumeLayout()
        End Try
    End Sub

    Private Sub Fill(Section As FoldSection, Group As PropertyGroup)
        ' AutoSize grows the table down with the section.
        Dim Table As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2, .Margin = New Padding(0), .Padding = New Padding(0)}

        ' The name column fits the widest name, between 74 pixels and
        ' MaxLabels; the value column takes the rest.
        Dim NameWidth As Single = 74
        For Each Row As PropertyRow In Group.Rows
            If Row.Kind <> RowKind.Tick AndAlso Row.Kind <> RowKind.Gauge AndAlso Row.Kind <> RowKind.Picture Then
                ' Tick, Gauge and Picture rows span both columns and have no name cell, so
                ' they do not widen it. Example: a name measuring 90 gives 100; one measuring
                ' 150 is held to 118.
                NameWidth = Math.Max(NameWidth, Math.Min(MaxLabels, TextRenderer.MeasureText(Row.Label, Font).Width + 10))
            End If
        Next
        Table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, NameWidth))
        Table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        For Each Row As PropertyRow In Group.Rows
            If Row.Kind = RowKind.Gauge Then
                Dim Gauge As RingGauge = GaugeFor(Row)
                Table.Controls.Add(Gauge)
                Table.SetColumnSpan(Gauge, 2)
            ElseIf Row.Kind = RowKind.Picture Then
                ' Never narrower than 120, whatever the section's width.
                Dim Pic As New PictureCell(Row, Math.Max(120, Section.Width - 28))
                Table.Controls.Add(Pic)
                Table.SetColumnSpan(Pic, 2)
                Remember(Row, Pic)
            ElseIf Row.Kind = RowKind.Tick Then
                ' The Tick box spans both columns with the label in it.
                Dim Tick As CheckBox = TickFor(Row)
                Table.Controls.Add(Tick)
                Table.SetColumnSpan(Tick, 2)
                Remember(Row, Tick)

                ' Only a row with a default text gets a note line.
                If Row.[Default] <> "" Then ' A Tick box with a default gets a note under the box.
                    Dim Note As Label = DefaultNoteFor(Row)
                    Table.Controls.Add(Note)
                    Table.SetColumnSpan(Note, 2)
                    ' The note is registered only after TickFor has run, so the WearTick
                    ' inside TickFor finds no note yet. DefaultNoteFor has already dressed it.
                    TickNotes(Row) = Note
                End If
            ElseIf Row.IsEditable Then
                ' An editable row is an EditCell - the name in the left column,
                ' the cell in the right.
                Table.Controls.Add(NameFor(Row))
                ' The value cell gets what the name column and 28 pixels of section chrome
                ' leave.
                Dim Cell As New EditCell(Row, Section.Width - CInt(NameWidth) - 28) With {.Picker = ColorPicker}
                AddHandler Cell.Reshaped, AddressOf Cell_Reshaped
                Table.Controls.Add(Cell)
                Remember(Row, Cell)
            Else
                Table.Controls.Add(NameFor(Row))
                Dim Value As Control = ValueFor(Row)
                Table.Controls.Add(Value)
                Remember(Row, Value)
            End If

            If Row.Footnote <> "" Then ' A footnote shows on the next line without the label, inset a little.
                ' Wraps at the section's width less 44, but never narrower than 120.
                Dim Foot As New Label() With {.Text = Row.Footnote, .AutoSize = True,
                    .MaximumSize = New Size(Math.Max(120, Section.Width - 44), 0),
                    .Font = New Font("Segoe UI", 7.5F), .ForeColor = SystemColors.GrayText,
                    .Margin = New Padding(18, 0, 0, 6)}
                Table.Controls.Add(Foot)
                Table.SetColumnSpan(Foot, 2)
            End If
        Next

        Section.Body.Controls.Add(Table)
        ' The section's height follows the table's.
        Section.Relayout()
    End Sub

    ' A row shown as read only, labelled from inside the gauge.
    Private Function GaugeFor(Row As PropertyRow) As RingGauge
        ' Anchored to the top only, the gauge sits centred across the two columns it spans.
        Return New RingGauge() With {.Minimum = Row.Least, .Maximum = Row.Most,
            .Value = Row.Reading, .Caption = Row.Middle, .SubCaption = Row.Under,
            .Size = New Size(132, 132), .Thickness = 16,
            .RingColor = Color.FromArgb(0, 120, 215), .TrackColor = Color.FromArgb(214, 214, 214),
            .BackColor = Color.Transparent, .Margin = New Padding(0, 4, 0, 8), .Anchor = AnchorStyles.Top}
    End Function

    Private Shared Function NameFor(Row As PropertyRow) As Label
        Return New Label() With {.Text = Row.Label, .AutoSize = False, .Height = 17,
            .Dock = DockStyle.Fill, .ForeColor = SystemColors.GrayText,
            .Margin = New Padding(0, 2, 6, 1)}
    End Function

    Private Function ValueFor(Row As PropertyRow) As Control
        If Row.Kind = RowKind.Press Then Return New PressCell(Row)

        Dim Value As New Label() With {.AutoSize = False, .Dock = DockStyle.Fill, .Margin = New Padding(0, 2, 0, 1)}
        Wear(Row, Value)
        Return Value
    End Function

    ' A Tick row is drawn as a check box spanning both columns, its
    ' label inside the box.
    Private Function TickFor(Row As PropertyRow) As CheckBox
        Dim Tick As New CheckBox() With {.Text = Row.Label, .AutoSize = False, .Height = 19,
            .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.25F), .Enabled = Row.Enabled}
        ' A middle state is offered only when the row knows neither its own value nor a
        ' default.
        Tick.ThreeState = Row.Ticked Is Nothing AndAlso Row.DefaultTicked Is Nothing
        Tick.CheckState = StateOf(Row)
        AddHandler Tick.Click, Sub()
                                   ' Only a row with OnTick takes any notice of a click on its
                                   ' box.
                                   If Row.OnTick IsNot Nothing Then
                                       ' Any state but Unchecked counts as ticked. By the time
                                       ' Click is raised, the box has already moved to its new
                                       ' state.
                                       Dim NewState As Boolean = Tick.CheckState <> CheckState.Unchecked
                                       ' A click on a box that showed no decision
                                       ' yet is passed on without being stored
                                       ' as the row's own value.
                                       Dim JustDeciding As Boolean = Tick.ThreeState AndAlso Row.Ticked Is Nothing
                                       ' Once clicked, the box cycles only between checked and
                                       ' unchecked. The middle state is offered just once.
                                       Tick.ThreeState = False
                                       If Not JustDeciding Then
                                           Row.Ticked = NewState
                                           ' Redresses the box from the row, so its colour and
                                           ' note follow the stored value.
                                           WearTick(Row, Tick)
                                       End If
                                       ' Called whether or not the click was stored, after the
                                       ' row holds the new value.
                                       Row.OnTick?.Invoke(NewState)
                                   End If
                               End Sub

        ' A row that can be reset gets a menu to use its default.
        If Row.OnReset IsNot Nothing Then
            Dim NoneMenu As New ContextMenuStrip()
            Dim ResetItem As New ToolStripMenuItem("Use default")
            NoneMenu.Items.Add(ResetItem)
            ' Worked out each time the menu opens, because whether the default can be used may
            ' have changed since the box was drawn.
            AddHandler NoneMenu.Opening, Sub(sender, e) ResetItem.Enabled = Row.CanUseDefault
            AddHandler ResetItem.Click, Sub() Row.UseDefault()
            ' The menu is not among the view's child controls, so it goes with the box it
            ' belongs to.
            AddHandler Tick.Disposed, Sub() NoneMenu.Dispose()
            Tick.ContextMenuStrip = NoneMenu
        End If

        WearTick(Row, Tick)
        Return Tick
    End Function

    ' What a Tick row asks of the box - checked, unchecked or left in the
    ' middle when the row does not yet know which.
    Private Shared Function StateOf(Row As PropertyRow) As CheckState
        If Row.Ticked IsNot Nothing Then Return If(Row.Ticked.Value, CheckState.Checked, CheckState.Unchecked)
        If Row.DefaultTicked IsNot Nothing Then Return If(Row.DefaultTicked.Value, CheckState.Checked, CheckState.Unchecked)
        Return CheckState.Indeterminate
    End Function

    ' A Tick box with a default is dimmed when it is the default, and
    ' its note under the box says so.
    Private Sub WearTick(Row As PropertyRow, Box As CheckBox)
        Box.CheckState = StateOf(Row)
        Box.Enabled = Row.Enabled
        ' Rows without a default keep their colour untouched.
        If Row.Default <> "" Then Box.ForeColor = If(Row.IsDefault, SystemColors.GrayText, SystemColors.ControlText)
        Dim Note As Label = Nothing
        If TickNotes.TryGetValue(Row, Note) Then WearNote(Row, Note)
    End Sub

    Private Shared Function DefaultNoteFor(Row As PropertyRow) As Label
        Dim Note As New Label() With {.AutoSize = False, .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 7.5F), .ForeColor = SystemColors.GrayText}
        WearNote(Row, Note)
        Return Note
    End Function

    ' The note vanishes, rather than shows "default", when the row is not the default.
    Private Shared Sub WearNote(Row As PropertyRow, Note As Label)
        If Row.IsDefault Then
            Note.Text = DefaultNote
            ' Sized to the text, so the note line is exactly as tall as "default" needs.
            Note.Height = TextRenderer.MeasureText(DefaultNote, Note.Font).Height
            Note.Margin = New Padding(18, 0, 0, 6)
        Else
            Note.Text = ""
            ' With no height and no margin, a note that is not shown takes no room in the
            ' table. ShowsDefault reads its empty text as "not the default".
            Note.Height = 0
            Note.Margin = New Padding(0)
        End If
    End Sub

    Private Shared Sub Wear(Row As PropertyRow, Said As Label)
        ' The label is 17 pixels high for each line of the value.
        Dim Shown As String = If(Row.Pending, "Calculating...", Row.Value)
        Said.Text = Shown
        Said.ForeColor = If(Row.Pending, SystemColors.GrayText, SystemColors.ControlText)
        Said.Font = New Font("Segoe UI", 8.25F, If(Row.Pending, FontStyle.Italic, FontStyle.Regular))
        ' Lines are counted at line feeds only. Example: "a" & ChrW(10) & "b" gives two lines,
        ' 34 pixels; an empty value still gets one line.
        Dim Lines As Integer = Math.Max(1, Shown.Split(ChrW(10)).Length)
        Said.Height = 17 * Lines
    End Sub

    Private Sub Remember(Row As PropertyRow, Drawn As Control)
        Showing(Row) = Drawn
        AddHandler Row.Changed, AddressOf Row_Changed
    End Sub

    ' A row may change on another thread, and is then redrawn on the
    ' UI thread.
    Private Sub Row_Changed()
        If IsDisposed Then Return
        ' Nothing is asked of the handle before the sheet has one; the
        ' change is remembered, to be shown once it can be.
        If Not IsHandleCreated Then
            ' Only the last change matters, since Redraw redresses every row from its current
            ' state.
            Owed = True
            Return
        End If
        If InvokeRequired Then
            Try
                ' Queued rather than sent, so a thread raising Changed never waits on the UI
                ' thread.
                BeginInvoke(DirectCast(AddressOf Redraw, Action))
            Catch ex As Exception
                ' Disposed of as this was called.
            End Try
        Else
            Redraw()
        End If
    End Sub

    ' A sheet that changed while it could not be shown is redrawn as
    ' soon as it can be.
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If Owed Then Redraw()
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible AndAlso Owed Then Redraw()
    End Sub

    Private Sub Redraw()
        If IsDisposed Then Return
        ' Cleared first, so a change arriving during the redraw owes a new one instead of
        ' being lost.
        Owed = False
        ' Each drawn control is matched by its type and redressed from its row in place.
        For Each Pair As KeyValuePair(Of PropertyRow, Control) In Showing
            Dim Row As PropertyRow = Pair.Key
            Dim Said As Label = TryCast(Pair.Value, Label)
            If Said IsNot Nothing Then
                Wear(Row, Said)
            Else
                Dim Asked As CheckBox = TryCast(Pair.Value, CheckBox)
                If Asked IsNot Nothing Then
                    WearTick(Row, Asked)
                Else
                    ' A press cell settles its own button and value.
                    Dim Cell As PressCell = TryCast(Pair.Value, PressCell)
                    If Cell IsNot Nothing Then
                        Cell.Settle(Row)
                    Else
                        ' An edit cell picks the new value of its row up.
                        Dim Edit As EditCell = TryCast(Pair.Value, EditCell)
                        If Edit IsNot Nothing Then
                            Edit.Settle()
                        Else
                            Dim Pic As PictureCell = TryCast(Pair.Value, PictureCell)
                            If Pic IsNot Nothing Then Pic.Settle()
                        End If
                    End If
                End If
            End If
        Next
        ' A label may have grown taller.
        For Each Section As FoldSection In Sections.Sections
            ' A value may now take more or fewer lines, so every section fits its table again.
            Section.Relayout()
        Next
    End Sub

    ' Captions of every section shown so far, whose open state is
    ' remembered when the user toggles a section.
    Private ReadOnly Shown_ As New List(Of String)

    Private Sub Forget()
        For Each Pair As KeyValuePair(Of PropertyRow, Control) In Showing
            RemoveHandler Pair.Key.Changed, AddressOf Row_Changed
        Next
        Showing.Clear()
        TickNotes.Clear()
    End Sub

    ' Every cell still being edited commits what it holds.
    Private Sub FinishEditing()
        ' A copy is walked, so that a commit which ends up changing Showing cannot break the
        ' loop.
        For Each Pair As KeyValuePair(Of PropertyRow, Control) In Showing.ToList
            Dim Cell As EditCell = TryCast(Pair.Value, EditCell)
            If Cell IsNot Nothing AndAlso Cell.Editing Then Cell.Commit()
        Next
    End Sub

    ' A cell whose size changed has every section lay itself out again.
    Private Sub Cell_Reshaped()
        If Not IsDisposed Then
            For Each Section As FoldSection In Sections.Sections
                Section.Relayout()
            Next
        End If
    End Sub

    ''' <summary>
    ''' The picker a colour row hands to its EditCell; Nothing when
    ''' there is none.
    ''' </summary>
    <Browsable(False),
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ColorPicker As Func(Of Color, Color?)

    ''' <summary>
    ''' Begin editing a row, if it is drawn as an editable cell and
    ''' enabled.
    ''' </summary>
    Public Function BeginEditing(Row As PropertyRow) As Boolean
        Dim Cell As EditCell = EditCellOf(Row)
        ' False for rows not drawn, rows not drawn as an EditCell, and disabled rows.
        If Cell Is Nothing OrElse Not Row.Enabled Then Return False
        Cell.Begin()
        Return True
    End Function

    ''' <summary>
    ''' The control an editable row is edited in, or Nothing.
    ''' </summary>
    Public Function FieldOf(Row As PropertyRow) As Control
        Dim Cell As EditCell = EditCellOf(Row)
        Return If(Cell Is Nothing, Nothing, Cell.Field)
    End Function

    ''' <summary>
    ''' The value of an editable row as the sheet shows it, or ""
    ''' when the row is not drawn.
    ''' </summary>
    Public Function ShownFor(Row As PropertyRow) As String
        Dim Cell As EditCell = EditCellOf(Row)
        Return If(Cell Is Nothing, "", Cell.Shown)
    End Function

    ''' <summary>
    ''' The reason an editable row cannot be changed right now, as the
    ''' sheet says it, or "" when it can or is not drawn.
    ''' </summary>
    Public Function ReasonFor(Row As PropertyRow) As String
        Dim Cell As EditCell = EditCellOf(Row)
        Return If(Cell Is Nothing, "", Cell.Reason)
    End Function

    ''' <summary>
    ''' Whether a drawn row has its default shown: an editable one dimmed,
    ''' a Tick box carrying its default note. False when the row is not drawn.
    ''' </summary>
    Public Function ShowsDefault(Row As PropertyRow) As Boolean
        Dim Cell As EditCell = EditCellOf(Row)
        If Cell IsNot Nothing Then Return Cell.ShowingDefault
        Dim Note As Label = Nothing
        ' A Tick row shows its default exactly when its note has text.
        Return Row IsNot Nothing AndAlso TickNotes.TryGetValue(Row, Note) AndAlso Note.Text <> ""
    End Function

    ''' <summary>
    ''' The Tick box a Tick row is drawn in, or Nothing.
    ''' </summary>
    Public Function BoxOf(Row As PropertyRow) As CheckBox
        Dim Drawn As Control = Nothing
        If Row Is Nothing OrElse Not Showing.TryGetValue(Row, Drawn) Then Return Nothing
        Return TryCast(Drawn, CheckBox)
    End Function

    ''' <summary>
    ''' The default note a Tick row shows under its box, or "" for none drawn.
    ''' </summary>
    Public Function DefaultNoteOf(Row As PropertyRow) As String
        Dim Note As Label = Nothing
        Return If(Row Is Nothing OrElse Not TickNotes.TryGetValue(Row, Note), "", Note.Text)
    End Function

    ''' <summary>
    ''' The context menu with which the default of a drawn row is
    ''' restored, or Nothing.
    ''' </summary>
    Public Function MenuOf(Row As PropertyRow) As ContextMenuStrip
        Dim Cell As EditCell = EditCellOf(Row)
        If Cell IsNot Nothing Then Return Cell.DefaultMenu
        Return BoxOf(Row)?.ContextMenuStrip
    End Function

    ' The cell a row of this sheet is drawn in, or Nothing.
    Private Function EditCellOf(Row As PropertyRow) As EditCell
        Dim Drawn As Control = Nothing
        If Row Is Nothing OrElse Not Showing.TryGetValue(Row, Drawn) Then Return Nothing
        Return TryCast(Drawn, EditCell)
    End Function

    Private Sub Sections_Toggled(sender As Object, e As EventArgs)
        ' Only toggles by the user are remembered, never the openings
        ' made while a sheet is presented.
        If Not Presenting Then
            ' Every caption seen so far has its current state stored, not just the one
            ' toggled. Captions with no section on this sheet keep what they had.
            For Each Name As String In Shown_.ToList
                Dim Section As FoldSection = Sections.SectionNamed(Name)
                If Section IsNot Nothing Then Left_(Name) = Section.Open
            Next
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Unhooks Changed, so rows that outlive the view do not keep it alive or call into it.
        If disposing Then Forget()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' The row of a press button: a button that asks the row for its
    ''' value, replaced by the value once asked.
    ''' </summary>
    Private Class PressCell : Inherits Panel

        Private ReadOnly Offer As New Button
        Private ReadOnly Said As New Label

        Public Sub New(Row As PropertyRow)
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            ' Stretches across the value column, so the button and value take its full width.
            Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Margin = New Padding(0, 1, 0, 2)
            With Said
                .AutoSize = False
                .Dock = DockStyle.Top
                .Height = 17
                .Visible = False
            End With
            With Offer
                .Text = Row.PressLabel
                .AutoSize = True
                .AutoSizeMode = AutoSizeMode.GrowAndShrink
                .Dock = DockStyle.Top
                .Font = New Font("Segoe UI", 8.25!)
                AddHandler .Click, Sub() Ask(Row)
            End With
            Controls.Add(Said)
            Controls.Add(Offer)
        End Sub

        Private Sub Ask(Row As PropertyRow)
            ' The button gives way to "Calculating..." before Press runs, so a Press that
            ' answers at once still ends with its value shown through Changed and Settle.
            Offer.Visible = False
            Said.Visible = True
            Row.Pending = True
            Wear(Row, Said)
            If Row.Press IsNot Nothing Then Row.Press.Invoke()
        End Sub

        ''' <summary>
        ''' Bring the cell in line with its row after a change, showing
        ''' the value in place of the button once it is asked for.
        ''' </summary>
        Public Sub Settle(Row As PropertyRow)
            ' Once a value has been asked for, the button does not come back.
            If CInt(Row.Kind) = 0 OrElse Row.Pending Then
                Offer.Visible = False
                Said.Visible = True
            End If
            Wear(Row, Said)
        End Sub

    End Class

    ''' <summary>
    ''' The row of a Picture: its caption above the picture, which
    ''' accepts dropped files when the row takes them.
    ''' </summary>
    Private Class PictureCell : Inherits Panel

        Private ReadOnly Row As PropertyRow
        Private ReadOnly Frame As New PictureBox
        Private ReadOnly Caption As New Label
        Private Shown As String = Nothing

        Public Sub New(NewRow As PropertyRow, Width_ As Integer)
            Row = NewRow
            ' Example: a cell 200 wide gets a 120-high frame under the 17-pixel caption, 137
            ' pixels in all.
            Dim Height_ As Integer = CInt(Width_ * 0.6)
            AutoSize = False
            Size = New Size(Width_, 17 + Height_)
            Anchor = AnchorStyles.Top Or AnchorStyles.Left
            Margin = New Padding(0, 2, 0, 2)

            With Caption
                .Text = Row.Label
                .AutoSize = False
                .Height = 17
                .Width = Width_
                .ForeColor = SystemColors.GrayText
                .Dock = DockStyle.Top
            End With

            With Frame
                .Width = Width_
                .Height = Height_
                .SizeMode = PictureBoxSizeMode.Zoom
                .BorderStyle = BorderStyle.FixedSingle
                .BackColor = SystemColors.Window
                .AllowDrop = Row.OnDrop IsNot Nothing
                .Dock = DockStyle.Top
            End With

            AddHandler Frame.DragEnter, AddressOf Frame_DragEnter
            ' DragOver shares the handler, so the effect is worked out again as the drag moves
            ' over the frame.
            AddHandler Frame.DragOver, AddressOf Frame_DragEnter
            AddHandler Frame.DragDrop, AddressOf Frame_DragDrop
            AddHandler Frame.Paint, AddressOf Frame_Paint

            Controls.Add(Frame)
            Controls.Add(Caption)
            Settle()
        End Sub

        ''' <summary>
        ''' Bring the picture in line with the file the row names,
        ''' loading it only when that changed.
        ''' </summary>
        Public Sub Settle()
            Dim Value As String = If(Row.Value, "")
            ' VB compares Nothing and "" as equal, so a first settle with no file returns at
            ' once, leaving the frame empty.
            If Value = Shown Then Return
            Shown = Value
            ' Taken out of the frame before it is disposed, so the frame never paints a
            ' disposed image.
            Dim Old As Image = Frame.Image
            Frame.Image = Nothing
            Old?.Dispose()
            If Value <> "" Then
                Try
                    ' From a stream, so the file is not left locked as with Image.FromFile.
                    Using Bytes As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(Value))
                        Using Src As Image = Image.FromStream(Bytes)
                            ' Scaled down to at most twice the frame's size.
                            Dim Scale As Double = Math.Min(1, Math.Min(Frame.Width * 2 / Math.Max(1, Src.Width), Frame.Height * 2 / Math.Max(1, Src.Height)))
                            ' A copy is made, so the source image and its stream can be
                            ' disposed at the end of the Using blocks.
                            Frame.Image = New Bitmap(Src, Math.Max(1, CInt(Src.Width * Scale)), Math.Max(1, CInt(Src.Height * Scale)))
                        End Using
                    End Using
                Catch ex As Exception
                    ' An unreadable or missing file leaves the frame empty, and Frame_Paint
                    ' then explains it.
                    Frame.Image = Nothing
                End Try
            End If
            Frame.Invalidate()
        End Sub

        ' A frame with no picture says why.
        Private Sub Frame_Paint(sender As Object, e As PaintEventArgs)
            If Frame.Image Is Nothing Then
                ' A hint from the row takes precedence over both built-in messages.
                Dim Why As String = If(Row.Hint <> "", Row.Hint,
                    If(Row.Value = "", "(none)", "The picture could not be shown."))
                Using WhyFont As New Font("Segoe UI", 8.25F, FontStyle.Italic)
                    TextRenderer.DrawText(e.Graphics, Why, WhyFont, Frame.ClientRectangle, SystemColors.GrayText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                End Using
            End If
        End Sub

        Private Sub Frame_DragEnter(sender As Object, e As DragEventArgs)
            e.Effect = If(Row.OnDrop IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
        End Sub

        Private Sub Frame_DragDrop(sender As Object, e As DragEventArgs)
            Dim Complaint As String = ""
            If Row.OnDrop IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim Files As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
                If Files IsNot Nothing AndAlso Files.Length <> 0 Then
                    Try
                        ' A Nothing answer counts as no complaint, and an exception's message
                        ' becomes the complaint.
                        Complaint = If(Row.OnDrop(Files), "")
                    Catch ex As Exception
                        Complaint = ex.Message
                    End Try
                    ' A complaint is shown once the drop is all over.
                    If Complaint <> "" Then BeginInvoke(Sub() MessageBox.Show(FindForm(), Complaint, Row.Label, MessageBoxButtons.OK, MessageBoxIcon.Information))
                End If
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Dim Old As Image = Frame.Image
                Frame.Image = Nothing
                Old?.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Class
