' Binds each field control to the BulkRules field of the same name by reflection. Box, Number,
' Check and Choice each look that field up once, store the control in Fields, queue a loader that
' copies the rule's value into the control, and handle the control's change event to write the
' value back and call Edited. Reload runs every loader with Loading set, so nothing is written
' back. Edited restarts the Settle and Remember timers: Settle's tick regrays the buttons and, for
' up to LiveLimit chosen items, fills the preview from BulkRenameRun.Prepare; Remember's tick
' raises RulesEdited, which Flush can also raise early.
Partial Public NotInheritable Class BulkRenamePanel

    Private Function Setting(Name As String) As Reflection.FieldInfo

        ' Settings is a Dictionary, so a name that is not a public instance field of BulkRules
        ' throws KeyNotFoundException here.
        Return Settings(Name)
    End Function

    Private Function Box(Field As String, Width As Integer, Tip As String) As TextBox

        Dim Text_ = New TextBox() With {.Width = Width, .Name = Field, .AccessibleName = Field}

        ' The field is looked up once, while the panel is built, so a wrong field name fails
        ' during the build and not at the first edit.
        Dim Setting As Reflection.FieldInfo = Me.Setting(Field)

        Fields(Field) = Text_
        Tips.SetToolTip(Text_, Tip)
        ' The loader reads _Rules when it runs, not when it was built, so after UseRules or
        ' ResetRules put in a new BulkRules, Reload shows the new values.
        Loaders.Add(Sub() Text_.Text = CStr(Setting.GetValue(_Rules)))
        AddHandler Text_.TextChanged, Sub()
                                          ' Without this guard, Reload would write every value
                                          ' straight back and call Edited for each field, marking
                                          ' the preview due and restarting both timers.
                                          If Not Loading Then
                                              Setting.SetValue(_Rules, Text_.Text)
                                              Edited()
                                          End If
                                      End Sub
        Return Text_
    End Function

    Private Function Number(Field As String, Minimum As Integer, Maximum As Integer,
                            Width As Integer, Tip As String) As NumericUpDown

        Dim Counter As New NumericUpDown() _
            With {.Minimum = Minimum, .Maximum = Maximum, .Width = Width,
                 .Name = Field, .AccessibleName = Field}

        Dim Setting As Reflection.FieldInfo = Me.Setting(Field)

        Fields(Field) = Counter
        Tips.SetToolTip(Counter, Tip)
        ' The value is clamped into the counter's range first, since NumericUpDown.Value throws
        ' outside Minimum to Maximum; a stored RemoveFirst of 1500 shows as 999.
        Loaders.Add(Sub() Counter.Value = Math.Max(Counter.Minimum,
                                                  Math.Min(Counter.Maximum, CInt(Setting.GetValue(_Rules)))))
        AddHandler Counter.ValueChanged, Sub()
                                             If Not Loading Then
                                                 Setting.SetValue(_Rules, Convert.ToInt32(Counter.Value))
                                                 Edited()
                                             End If
                                         End Sub
        Return Counter
    End Function

    Private Function Check(Field As String, Caption As String, Tip As String) As CheckBox

        Dim Flag As New CheckBox() _
            With {.Text = Caption, .AutoSize = True,
                  .Name = Field, .AccessibleName = Field,
                  .Margin = New Padding(0, 2, 8, 0)}

        Dim Setting As Reflection.FieldInfo = Me.Setting(Field)

        Fields(Field) = Flag
        Tips.SetToolTip(Flag, Tip)
        Loaders.Add(Sub() Flag.Checked = CBool(Setting.GetValue(_Rules)))
        AddHandler Flag.CheckedChanged, Sub()
                                            If Not Loading Then
                                                Setting.SetValue(_Rules, Flag.Checked)
                                                Edited()
                                            End If
                                        End Sub
        Return Flag
    End Function

    Private Function Choice(Field As String, Tip As String) As ComboBox

        Dim Setting As Reflection.FieldInfo = Me.Setting(Field)
        Dim Pick As New ComboBox() _
            With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 118,
                  .Name = Field, .AccessibleName = Field}

        ' The field must be of an enum type; the list holds each of its values in the order
        ' Enum.GetValues returns them.
        For Each One In System.Enum.GetValues(Setting.FieldType)
            Pick.Items.Add(New Entry(One, Captioned(One)))
        Next
        Fields(Field) = Pick
        Tips.SetToolTip(Pick, Tip)
        Loaders.Add(Sub()
                        ' Object.Equals on the boxed enum values compares both type and value; if
                        ' no entry matches, the selection is left as it was.
                        Dim Chosen As Object = Setting.GetValue(_Rules)
                        For Index As Integer = 0 To Pick.Items.Count - 1
                            If Object.Equals(DirectCast(Pick.Items(Index), Entry).Value, Chosen) Then
                                Pick.SelectedIndex = Index
                                Return
                            End If
                        Next
                    End Sub)
        AddHandler Pick.SelectedIndexChanged, Sub()
                                                  ' A SelectedIndex of -1 (no selection) writes
                                                  ' nothing to the rules.
                                                  If Not Loading AndAlso Pick.SelectedIndex >= 0 Then
                                                      Setting.SetValue(_Rules, DirectCast(Pick.SelectedItem, Entry).Value)
                                                      Edited()
                                                  End If
                                              End Sub
        Return Pick
    End Function

    Private Shared Function Captioned(Value As Object) As String

        Dim Word As String = Value.ToString()

        ' Every BulkBase value gets a fixed caption; any value not named in the cases, not only
        ' Alpha52, falls to "Letters (52)".
        If TypeOf Value Is BulkBase Then
            Select Case CType(Value, BulkBase)
                Case BulkBase.Binary : Return "Base 2 (Binary)"
                Case BulkBase.Octal : Return "Base 8 (Octal)"
                Case BulkBase.Decimal : Return "Base 10 (Decimal)"
                Case BulkBase.Hexadecimal : Return "Base 16 (Hex)"
                Case BulkBase.Alpha26 : Return "Letters (26)"
                Case Else : Return "Letters (52)"
            End Select
        End If
        ' Date format names are shown exactly as declared, without the spaces added below.
        If TypeOf Value Is BulkDateFormat Then
            Return Word
        End If
        Return System.Text.RegularExpressions.Regex.Replace(Word, "(?<=[a-z])(?=[A-Z])", " ") ' e.g. ByWrangle becomes By Wrangle
    End Function

    ' An item of a choice list: the value of the enum and the caption shown for it.
    Private NotInheritable Class Entry

        ''' <summary>
        ''' The boxed enum value that is written back to the rules; the Caption is only what the
        ''' list shows, through ToString.
        ''' </summary>
        Public ReadOnly Value As Object
        Public ReadOnly Caption As String

        Public Sub New(NewValue As Object, NewCaption As String)

            Value = NewValue
            Caption = NewCaption
        End Sub

        Public Overrides Function ToString() As String

            Return Caption
        End Function

    End Class

    Private Sub Reload()

        ' Loading is set inside a Try, so the Finally clears it even if a loader throws.
        Loading = True
        Try
            For Each Put In Loaders
                Put()
            Next
            For Each Flag In Ons
                If Flag.Value.Checked Then
                    ' The tick's parent is the heading and that one's parent is the group, whose
                    ' Tag is the body set by Card; the group is opened here directly because the
                    ' tick's own handler does nothing while Loading.
                    Dim Body As Control = TryCast(Flag.Value.Parent.Parent?.Tag, Control)
                    If Body IsNot Nothing AndAlso Not Body.Visible Then
                        Body.Visible = True
                        ' The arrow is the first Label in the heading, since the tick itself is a
                        ' CheckBox. Groups whose tick is clear keep whatever state they were in.
                        Dim Collapser As Label =
                            Flag.Value.Parent.Controls.OfType(Of Label)().FirstOrDefault()
                        If Collapser IsNot Nothing Then Collapser.Text = "▾"
                    End If
                End If
            Next
        Finally
            Loading = False
        End Try
    End Sub

    ''' <summary>A change happened: ask for a new preview soon, gray the buttons, and start
    ''' the pause before the host is told about the rules.</summary>
    Private Sub Edited()

        PreviewDue = True
        Grayed()
        ' Stopping then starting restarts the interval, so a run of quick edits gives one preview
        ' and one RulesEdited, after the last edit.
        Settle.Stop()
        Settle.Start()
        Remember.Stop()
        Remember.Start()
    End Sub

    ' After a pause in the editing: tell the host the rules changed.
    Private Sub Remember_Tick(sender As Object, e As EventArgs) Handles Remember.Tick

        ' The timer is stopped first because it would otherwise keep ticking and raise the event
        ' again at each interval.
        Remember.Stop()
        RaiseEvent RulesEdited()
    End Sub

    ''' <summary>Tells the host of changes not yet told (for instance when the program is
    ''' being closed).</summary>
    Public Sub Flush()

        ' Enabled is true only between an edit and Remember's tick; stopping it here keeps the
        ' tick from raising RulesEdited a second time.
        If Remember.Enabled Then
            Remember.Stop()
            RaiseEvent RulesEdited()
        End If
    End Sub

    ''' <summary>After a pause: the buttons are grayed afresh and, if not too many items
    ''' are chosen, the preview is shown; otherwise it waits for Preview to be pressed.</summary>
    Private Sub Settle_Tick(sender As Object, e As EventArgs) Handles Settle.Tick

        Settle.Stop()
        Grayed()

        Dim Count As Integer = ChosenCount()

        ' With 200 items chosen the preview is recomputed on every tick; with 201 the list is
        ' cleared and the message shown only if the rules changed since the last preview,
        ' otherwise the old preview stays.
        If Count <= LiveLimit Then
            Preview(False)
        ElseIf PreviewDue Then
            Shown_.Items.Clear()
            Said.Text = CStr(Count) & " items are chosen: press Preview to see their new names."
        End If
    End Sub

#Region "Choosing items in the main window"

    Private Function Chosen() As IList(Of String)

        Dim Names As IList(Of String)
        Try
            ' With no host attached, or when the host's function throws, the panel acts as if
            ' nothing were chosen.
            Names = If(ChosenNow Is Nothing, New List(Of String), ChosenNow())
        Catch Bad As Exception
            Names = New List(Of String)
        End Try
        Return Names
    End Function

    Private Function ChosenCount() As Integer

        Return Chosen().Count
    End Function

#End Region

#Region "Preview and Rename"

    ''' <summary>Shows the new names on the preview, or says why there are none: nothing
    ''' chosen, no group ticked, or a problem with the rules.  Asked is true when Preview
    ''' was pressed; then the busy cursor shows while it works.</summary>
    Public Sub Preview(Asked As Boolean)

        Dim Names As IList(Of String) = Chosen()
        ' Busy is only made when Preview was pressed; the Finally disposes it on every path,
        ' including the early Returns.
        Dim Busy As FenreVel.Busy = If(Asked, New FenreVel.Busy(True), Nothing)
        Try
            ' EndUpdate sits in the Finally, so the list is redrawn even after an early Return.
            Shown_.BeginUpdate()
            Shown_.Items.Clear()
            ' Cleared before the checks, so a "nothing chosen" message also counts as the preview,
            ' and Settle_Tick does not replace it with the count message.
            PreviewDue = False
            If Names.Count = 0 Then
                Said.Text = "Select the items to rename in the list."
                Return
            End If
            If Not _Rules.Says Then
                Said.Text = "Tick a group on the panel and set it up; the new names are shown here."
                Return
            End If

            Dim Job As BulkJob = BulkRenameRun.Prepare(Names, _Rules, Date.MinValue)
            Dim Shown As Integer = 0

            For Index As Integer = 0 To Job.Entries.Count - 1
                ' With 750 entries, 500 rows are shown and then a gray "... and 250 more" row.
                If Shown >= PreviewLimit Then Exit For
                Dim Entry As BulkEntry = Job.Entries(Index)
                ' Entries and Plan.Changes are read with the same index, so item Index of the plan
                ' describes entry Index.
                Dim ItemChange As BulkChange = Job.Plan.Changes(Index)
                Dim Row As New ListViewItem(Entry.Item.Name)

                ' The order counts: an item left out by the filters is gray even if a problem is
                ' recorded for it; a problem row is red, and its text goes in Tag, where
                ' PreviewRows reads it.
                If Not ItemChange.Considered Then
                    Row.SubItems.Add("(left alone by the filters)")
                    Row.ForeColor = SystemColors.GrayText
                ElseIf ItemChange.Problem <> "" Then
                    Row.SubItems.Add(ItemChange.NewName)
                    Row.ForeColor = Color.Firebrick
                    Row.Tag = ItemChange.Problem
                ElseIf ItemChange.Changes Then
                    Row.SubItems.Add(ItemChange.NewName)
                Else
                    Row.SubItems.Add("(no change)")
                    Row.ForeColor = SystemColors.GrayText
                End If
                Shown_.Items.Add(Row)
                Shown += 1
            Next
            If Job.Entries.Count > PreviewLimit Then
                Shown_.Items.Add(New ListViewItem({"... and " & CStr(Job.Entries.Count - PreviewLimit) & " more", ""}) _
                                 With {.ForeColor = SystemColors.GrayText})
            End If

            ' A problem with the whole job overrides the counts; otherwise 3 changes and 2 left
            ' out read "3 names would change. 2 left alone by the filters."
            If Job.Problem <> "" Then
                Said.Text = Job.Problem & " Nothing would be renamed."
            ElseIf Job.Plan.ChangedCount = 0 Then
                Said.Text = "No name would change."
            Else
                Said.Text = CStr(Job.Plan.ChangedCount) & If(Job.Plan.ChangedCount = 1, " name", " names") &
                            " would change." &
                            If(Job.Plan.LeftOut > 0, " " & CStr(Job.Plan.LeftOut) & " left alone by the filters.", "") &
                            If(Job.Skipped.Count > 0, " " & CStr(Job.Skipped.Count) & " not for renaming here.", "")
            End If
        Finally
            Shown_.EndUpdate()
            Busy?.Dispose()
        End Try
    End Sub

#End Region

#Region "Graying and the button presses"

    ' Whether each button can be pushed: an empty reason, or what stands in the way.
    Private Sub Grayed()

        Dim Selected As Integer = ChosenCount()
        Dim Busy As Boolean = BulkRenameRun.IsWorking

        ' The reasons are nested, so only the first one that applies is shown: a running rename
        ' comes before an empty selection, and that before unticked groups.
        Gray("Preview", If(Busy, "Still renaming.",
                           If(Selected = 0, "Nothing is selected in the list.",
                              If(Not _Rules.Says, "No group is ticked.", ""))),
             "Show the new names; nothing is renamed.")
        ' Reset does not depend on a running rename or the selection, only on the rules' text
        ' being empty.
        Gray("Reset", If(_Rules.ToText() = "", "The rules are already clear.", ""),
             "Clear every rule and filter.")
        Gray("Revert", If(Busy, "Still renaming.",
                          If(LastDone.Count = 0, "There is nothing to revert yet: no rename has been made on this panel.", "")),
             "Put back the names the last Rename changed.")
        Gray("Rename", If(Busy, "Still renaming.",
                          If(Selected = 0, "Nothing is selected in the list.",
                             If(Not _Rules.Says, "No group is ticked, so there is nothing to rename by.", ""))),
             "Rename the selected items by the rules.")
    End Sub

#End Region

End Class
