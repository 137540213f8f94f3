Imports System.ComponentModel

''' <summary>
'''   A cell of the property editor. At rest it behaves like a plain label, drawn in the sheet's own
'''   font. A click (or Begin) puts an editor in its place inside the cell's own panel: a drop-down
'''   for a row with choices, a calendar for a date and a text box for the rest. A colour is picked
'''   with a dialog instead. The typed value is offered to the row, and when the row refuses it the
'''   reason is shown beneath the label.
'''   &lt;br/&gt;When the row has a reset, right clicking the label offers to go back to the default.
''' </summary>
Friend NotInheritable Class EditCell : Inherits Panel
   ''' <summary>
   '''   This cell's row, which supplies what is shown and takes what is entered.
   ''' </summary>
   Private ReadOnly Row As PropertyRow
   ''' <summary>
   '''   The width the text has, used to measure the wrapped reason.
   ''' </summary>
   Private ReadOnly Room As Integer
   ''' <summary>
   '''   What the cell shows while it is not being edited.
   ''' </summary>
   Private ReadOnly Said As New Label()
   ''' <summary>
   '''   Where the cell shows the row's reason for refusing an offer, in red in small type. It is
   '''   hidden unless there is a reason.
   ''' </summary>
   Private ReadOnly Why As New Label()
   ''' <summary>
   '''   The face of a value.
   ''' </summary>
   Private ReadOnly Plain As Font = New Font("Segoe UI", 8.25F)
   ''' <summary>
   '''   The face of an empty value.
   ''' </summary>
   Private ReadOnly Faint As Font = New Font("Segoe UI", 8.25F, FontStyle.Italic)
   ''' <summary>
   '''   The face of the reason and of the default marker.
   ''' </summary>
   Private ReadOnly Small As Font = New Font("Segoe UI", 7.5F)
   ''' <summary>
   '''   The editor laid over the label while it is at work, or nothing when the cell is at rest.
   ''' </summary>
   Private Editor As Control = Nothing
   ''' <summary>
   '''   Whether the cell is being disposed, which keeps a lost focus from committing.
   ''' </summary>
   Private Going As Boolean = False
   ''' <summary>
   '''   The row's last reason for refusing an offer, "" when there is none.
   ''' </summary>
   Private Told As String = ""
   ''' <summary>
   '''   Replaces the colour dialog when set, so that picking a colour can be tested.
   ''' </summary>
   <Browsable(False)>
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Friend Property Picker As Func(Of Color, Color?) = Nothing
   ''' <summary>
   '''   Whether the date given to the calendar lay outside the range it allows and was pinned to the
   '''   nearest allowed day.
   ''' </summary>
   Private Clamped As Boolean = False
   ''' <summary>
   '''   Whether the calendar's value has been changed since it was made.
   ''' </summary>
   Private Touched As Boolean = False
   ''' <summary>
   '''   Tells the grid that the cell has started or stopped editing, or changed what it shows.
   ''' </summary>
   Public Event Reshaped()
   ''' <summary>
   '''   Makes an EditCell for a row, at rest.
   ''' </summary>
   Public Sub New(NewRow As PropertyRow, NewRoom As Integer)
      Row = NewRow
      ' At least 60 pixels, so the reason wraps into a usable width.
      Room = Math.Max(60, NewRoom)
      AutoSize = True
      AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
      Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
      Margin = New Padding(0, 1, 0, 2)
      With Said
         .AutoSize = False
         .Dock = DockStyle.Top
         .Height = 17
         .Font = Plain
         .TextAlign = ContentAlignment.MiddleLeft
      End With
      With Why
         .AutoSize = False
         .Dock = DockStyle.Top
         .Font = Small
         .ForeColor = Color.Firebrick
         .Visible = False
      End With
      ' Measured once in the small font, with 8 pixels to spare between the value and the marker.
      DefaultRoom = TextRenderer.MeasureText(DefaultWord, Small).Width + 8
      AddHandler Said.Paint, AddressOf Said_Paint
      AddHandler Said.Click, Sub() Begin()
      AddHandler Said.MouseEnter, Sub()
                                     If Row.Enabled Then Said.BackColor = SystemColors.ControlLightLight
                                  End Sub
      AddHandler Said.MouseLeave, Sub() Said.BackColor = Color.Transparent
      If Row.OnReset IsNot Nothing Then
         UseIt = New ToolStripMenuItem("Use default")
         ResetMenu = New ContextMenuStrip
         ResetMenu.Items.Add(UseIt)
         AddHandler ResetMenu.Opening, Sub(sender As Object, e As CancelEventArgs)
                                          ' Checked each time the menu opens, so the item follows
                                          ' the row's current state.
                                          UseIt.Enabled = Row.CanUseDefault
                                       End Sub
         AddHandler UseIt.Click, Sub() UseDefault()
         Said.ContextMenuStrip = ResetMenu
      End If
      ' Why is added before Said so that, with both docked to the top, the label lays out above
      ' the reason.
      Controls.Add(Why)
      Controls.Add(Said)
      ' The label matches the row before the cell is first shown.
      Settle()
   End Sub
   ''' <summary>
   '''   Whether an editor is standing in for the label.
   ''' </summary>
   <Browsable(False)>
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Public ReadOnly Property Editing As Boolean
      Get
         Return Editor IsNot Nothing
      End Get
   End Property
   ''' <summary>
   '''   The editor that stands in for the label now, or nothing when the cell is at rest.
   ''' </summary>
   <Browsable(False)>
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Public ReadOnly Property Field As Control
      Get
         Return Editor
      End Get
   End Property
   ''' <summary>
   '''   The text of the label.
   ''' </summary>
   <Browsable(False)>
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Public ReadOnly Property Shown As String
      Get
         Return Said.Text
      End Get
   End Property
   ''' <summary>
   '''   The row's last reason for refusing an offer, "" when it accepted.
   ''' </summary>
   <Browsable(False)>
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Public ReadOnly Property Reason As String
      Get
         Return Told
      End Get
   End Property
   ''' <summary>
   '''   Starts editing when the row is enabled and no editor is open: a drop-down for a choice, a
   '''   calendar for a date and a text box for the rest. A colour is picked with a dialog and
   '''   offered at once.
   ''' </summary>
   Public Sub Begin()
      ' A second click while editing, or on a disabled row, does nothing.
      If Editor IsNot Nothing OrElse Not Row.Enabled Then Return
      ' The old reason is cleared so it is not shown beneath the new editor.
      Told = ""
      Settle()
      Dim Box As ComboBox
      Dim TextEditor, TextField As TextBox
      If Row.Kind = RowKind.EditColor Then
         ' A colour row never gets an editor: Editor stays Nothing and Offer raises Reshaped.
         Choose()
         Return
      ElseIf Row.Kind = RowKind.EditChoice Then
         Box = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Top, .Font = Plain}
         If Row.MayBeEmpty Then Box.Items.Add("(none)")
         Box.Items.AddRange(Row.Choices.Cast(Of Object).ToArray)
         ' The match ignores case, in the current culture. With no match, SelectedItem stays
         ' Nothing.
         Box.SelectedItem = Row.Choices.FirstOrDefault(Function(C) String.Equals(C, Row.Value, StringComparison.CurrentCultureIgnoreCase))
         ' An empty value selects the "(none)" entry at index 0, which TextIn turns back into "".
         If Box.SelectedItem Is Nothing AndAlso Row.MayBeEmpty AndAlso Row.Value = "" Then Box.SelectedIndex = 0
         ' SelectionChangeCommitted fires only for a user's choice, so setting SelectedItem above
         ' does not commit.
         AddHandler Box.SelectionChangeCommitted, Sub() Commit()
         Editor = Box
      ElseIf Row.Kind = RowKind.EditDate Then
         Editor = DayPicker()
      Else
         TextField = New TextBox With {.Dock = DockStyle.Top, .Font = Plain, .Text = Row.Value, .BorderStyle = BorderStyle.FixedSingle}
         If Row.IsDefault Then FenreVel.Net48.PlaceholderText(TextField) = Row.Default
         If Row.Secret Then TextField.UseSystemPasswordChar = True
         Editor = TextField
      End If
      AddHandler Editor.KeyDown, AddressOf Editor_KeyDown
      AddHandler Editor.Leave, AddressOf Editor_Leave
      Said.Visible = False
      Controls.Add(Editor)
      ' Focus goes to the editor only when it can take it. From then on, leaving the editor
      ' commits.
      If Editor.CanFocus Then Editor.Focus()
      TextEditor = TryCast(Editor, TextBox)
      If TextEditor IsNot Nothing Then TextEditor.SelectAll()
      Box = TryCast(Editor, ComboBox)
      ' Dropping the list needs a handle. Without one the list stays closed.
      If Box IsNot Nothing AndAlso Box.IsHandleCreated Then Box.DroppedDown = True
      RaiseEvent Reshaped()
   End Sub
   ''' <summary>
   '''   Makes the calendar for a date. Its check box is cleared when the row has no date, and a date
   '''   outside the calendar's range is pinned to the nearest allowed day.
   ''' </summary>
   Private Function DayPicker() As DateTimePicker
      Dim Value = Row.Day
      ' These are the bounds the calendar accepts. Setting a MinDate, MaxDate or Value beyond them
      ' throws, hence the pinning below.
      Dim Earliest As New Date(1753, 1, 1)
      Dim Latest As New Date(9998, 12, 31)
      Dim Calendar = New DateTimePicker With {.Dock = DockStyle.Top,
                                              .Font = Plain,
                                              .Format = DateTimePickerFormat.Short,
                                              .ShowCheckBox = True,
                                              .MinDate = Earliest, .MaxDate = Latest}
      ' With no day the calendar shows today, unchecked, so committing it still yields "".
      Dim Shown = If(Value, Date.Today)
      If Shown < Earliest Then Shown = Earliest
      If Shown > Latest Then Shown = Latest
      Calendar.Value = Shown
      Calendar.Checked = Value.HasValue
      ' Example: a row day of 1600-05-02 is shown as 1753-01-01 and marks the date Clamped.
      ' Committing it untouched then cancels, so the row keeps its own date rather than the pinned
      ' one.
      Clamped = Value.HasValue AndAlso Value.Value.Date <> Shown.Date
      Touched = False
      ' The handler is added after Value is set, so only later changes count as touches.
      AddHandler Calendar.ValueChanged, Sub() Touched = True
      AddHandler Calendar.CloseUp, AddressOf Picker_CloseUp
      Return Calendar
   End Function
   ''' <summary>
   '''   Commits when the calendar's drop-down closes, after the calendar has finished with the event.
   ''' </summary>
   Private Sub Picker_CloseUp(sender As Object, e As EventArgs)
      If Going OrElse Editor Is Nothing Then Return
      If IsHandleCreated Then
         ' Commit disposes the calendar, so it is deferred until CloseUp has returned. With no
         ' handle there is no message loop to defer to, so it runs at once.
         BeginInvoke(New Action(AddressOf Commit))
      Else
         Commit()
      End If
   End Sub
   ''' <summary>
   '''   Picks a colour with the Picker when one is set, else with the colour dialog, and offers it.
   ''' </summary>
   Private Sub Choose()
      ' With no shade yet, the choice starts from white.
      Dim Base As Color = If(Row.Shade.IsEmpty, Color.White, Row.Shade)
      Dim Chance As Color? = Nothing
      If Picker IsNot Nothing Then
         Chance = Picker(Base)
      Else
         Using Dialog As New ColorDialog With {.Color = Base, .FullOpen = True, .AnyColor = True}
            ' Cancelling the dialog leaves Chance empty, so nothing is offered.
            If Dialog.ShowDialog(FindForm) = DialogResult.OK Then Chance = Dialog.Color
         End Using
      End If
      If Chance.HasValue Then Offer(PropertyRow.ColorText(Chance.Value))
   End Sub
   ''' <summary>
   '''   Enter accepts, Escape throws away; other keys go to the editor.
   ''' </summary>
   Private Sub Editor_KeyDown(sender As Object, e As KeyEventArgs)
      Select Case e.KeyCode
         Case Keys.Enter
            ' SuppressKeyPress keeps the key from reaching the editor as a character after it has
            ' been handled here.
            e.Handled = True
            e.SuppressKeyPress = True
            Commit()
         Case Keys.Escape
            e.Handled = True
            e.SuppressKeyPress = True
            Cancel()
      End Select
   End Sub
   ''' <summary>
   '''   Losing the focus accepts.
   ''' </summary>
   Private Sub Editor_Leave(sender As Object, e As EventArgs)
      ' A focus lost while the cell is being disposed is not taken as acceptance.
      If Not Going Then Commit()
   End Sub
   ''' <summary>
   '''   Offers what is now in the editor to the row and closes the editor.
   ''' </summary>
   Public Sub Commit()
      If Editor Is Nothing OrElse Going Then Return
      If TypeOf Editor Is DateTimePicker AndAlso Clamped AndAlso Not Touched Then
         Cancel() ' A pinned date that was not changed is not offered.
         Return
      End If
      ' The text is read before PutAway disposes the editor. PutAway runs before Offer, so the
      ' label is visible again when Settle and Reshaped run.
      Dim Typed = TextIn(Editor)
      PutAway()
      Offer(Typed)
   End Sub
   ''' <summary>
   '''   Closes the editor without offering anything.
   ''' </summary>
   Public Sub Cancel()
      If Editor Is Nothing Then Return
      Told = ""
      PutAway()
      Settle()
      RaiseEvent Reshaped()
   End Sub
   ''' <summary>
   '''   Removes and disposes the editor and shows the label again.
   ''' </summary>
   Private Sub PutAway()
      Dim Box As Control = Editor
      ' Editor is cleared before the editor is removed, because removing a focused control can
      ' raise Leave, and Commit then finds no editor and returns instead of running twice.
      Editor = Nothing
      RemoveHandler Box.KeyDown, AddressOf Editor_KeyDown
      RemoveHandler Box.Leave, AddressOf Editor_Leave
      Controls.Remove(Box)
      Box.Dispose()
      Said.Visible = True
   End Sub
   ''' <summary>
   '''   Offers a value to the row and keeps the row's reason when it refuses.
   ''' </summary>
   Private Sub Offer(Typed As String)
      Row.Commit(Typed)
      ' Told becomes whatever reason the row gives after the offer, "" when it accepted.
      Told = Row.Refusal
      Settle()
      RaiseEvent Reshaped()
   End Sub
   ''' <summary>
   '''   The value read out of an editor of any of the kinds used here. A date is "" when its check
   '''   box is cleared.
   ''' </summary>
   Private Shared Function TextIn(Box As Control) As String
      Dim Pick = TryCast(Box, ComboBox)
      If Pick IsNot Nothing Then
         Dim Value = If(Pick.SelectedItem Is Nothing, "", Pick.SelectedItem.ToString())
         ' "(none)" stands for an empty value.
         Return If(Value = "(none)", "", Value)
      End If
      Dim Calendar = TryCast(Box, DateTimePicker)
      If Calendar IsNot Nothing Then Return If(Calendar.ShowCheckBox AndAlso Not Calendar.Checked, "",
                                               PropertyRow.DayText(Calendar.Value))
      Return Box.Text
   End Function
   ''' <summary>
   '''   Asks the row to go back to its default, when it can.
   ''' </summary>
   Public Sub UseDefault()
      If Not Row.CanUseDefault Then Return
      ' An open editor is closed without offering its text, before the default is taken.
      If Editor IsNot Nothing Then Cancel()
      Row.UseDefault()
      Told = Row.Refusal
      Settle()
      RaiseEvent Reshaped()
   End Sub
   ''' <summary>
   '''   The context menu that offers the default, or nothing when the row has no reset.
   ''' </summary>
   <Browsable(False)>
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Public ReadOnly Property DefaultMenu As ContextMenuStrip
      Get
         Return ResetMenu
      End Get
   End Property
   ''' <summary>
   '''   Whether the label shows the row's default rather than a value.
   ''' </summary>
   <Browsable(False)>
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Public ReadOnly Property ShowingDefault As Boolean
      Get
         Return Defaulted
      End Get
   End Property
   ''' <summary>
   '''   Brings the label up to date with the row: its text, colour, font, cursor and padding, and the
   '''   reason beneath it.
   ''' </summary>
   Public Sub Settle()
      Dim Empty = (Row.Value = "")
      Defaulted = Row.IsDefault
      ' The default wins over "(none)". A secret always shows ten dots, whatever its length.
      Said.Text = If(Defaulted, Row.Default,
                     If(Empty, "(none)",
                     If(Row.Secret, New String("●"c, 10), Row.Value)))
      Said.ForeColor = If(Empty OrElse Not Row.Enabled, SystemColors.GrayText, SystemColors.ControlText)
      Said.Font = If(Empty, Faint, Plain)
      Said.Cursor = If(Not Row.Enabled, Cursors.Default,
                       If(Row.Kind = RowKind.EditChoice OrElse Row.Kind = RowKind.EditColor OrElse Row.Kind = RowKind.EditDate,
                          Cursors.Hand, Cursors.IBeam))
      ' A colour with a shade keeps Swatch pixels on the left, and a default keeps
      ' DefaultRoom on the right.
      Said.Padding = If(Row.Kind <> RowKind.EditColor OrElse Row.Shade.IsEmpty,
                        If(Defaulted, New Padding(0, 0, DefaultRoom, 0), New Padding(0)),
                        New Padding(Swatch, 0, If(Defaulted, DefaultRoom, 0), 0))
      Said.Invalidate()
      Why.Text = Told
      Why.Visible = (Told <> "")
      ' The height is the reason wrapped to Room, plus 3 pixels below.
      If Why.Visible Then Why.Height = TextRenderer.MeasureText(Told, Small, New Size(Room, 0),
                                                                TextFormatFlags.WordBreak).Height + 3
   End Sub
   ''' <summary>
   '''   Draws the default marker at the right of the label, and the colour swatch at its left.
   ''' </summary>
   Private Sub Said_Paint(sender As Object, e As PaintEventArgs)
      If Defaulted Then
         TextRenderer.DrawText(e.Graphics, DefaultWord, Small,
                               New Rectangle(Said.Width - DefaultRoom, 0, DefaultRoom, Said.Height),
                               SystemColors.GrayText, TextFormatFlags.Right Or
                               TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
      End If
      If Row.Kind = RowKind.EditColor AndAlso Not Row.Shade.IsEmpty Then
         Dim Size, Top As Integer
         Size = 12
         ' Centres the swatch. Example: (17 - 12) \ 2 = 2.
         Top = (Said.Height - Size) \ 2
         Using Brush As New SolidBrush(Row.Shade)
            e.Graphics.FillRectangle(Brush, 0, Top, Size, Size)
         End Using
         ' Size - 1, since DrawRectangle covers one pixel more than the width and height it is
         ' given.
         e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, Top, Size - 1, Size - 1)
      End If
   End Sub
   ''' <summary>
   '''   The width kept at the left of the label for the colour swatch.
   ''' </summary>
   Private Const Swatch As Integer = 18
   ''' <summary>
   '''   Lets go of the fonts and the menu.
   ''' </summary>
   Protected Overrides Sub Dispose(disposing As Boolean)
      If disposing Then
         ' Going is set before the base disposal removes the editor, whose Leave would otherwise
         ' commit while the fonts are already gone.
         Going = True
         Plain.Dispose()
         Faint.Dispose()
         Small.Dispose()
         ResetMenu?.Dispose()
      End If
      MyBase.Dispose(disposing)
   End Sub
   ''' <summary>
   '''   The marker drawn beside a default.
   ''' </summary>
   Private Const DefaultWord As String = "default"
   ''' <summary>
   '''   The width kept at the right of the label for the default marker.
   ''' </summary>
   Private ReadOnly DefaultRoom As Integer
   ''' <summary>
   '''   Whether the label shows the row's default.
   ''' </summary>
   Private Defaulted As Boolean = False
   ''' <summary>
   '''   The label's context menu, only when the row has a reset.
   ''' </summary>
   Private ReadOnly ResetMenu As ContextMenuStrip = Nothing
   ''' <summary>
   '''   The menu item that goes back to the default, enabled only when that is possible.
   ''' </summary>
   Private ReadOnly UseIt As ToolStripMenuItem = Nothing
End Class
