Imports System.ComponentModel

''' <summary>The whole panel for renaming files in bulk: a group of parameters per
''' numbered step of the renaming process, with a Filters group, the Preview and the
''' Rename buttons, and a small Reset.  It is self-contained so it can live inside a
''' SlideBox without the rest of the form caring: the host calls <see cref="Attach" />
''' with a way of getting the chosen items and then acts on the result it is given.</summary>
<DesignerCategory("Code")>
Partial Public NotInheritable Class BulkRenamePanel
    Inherits UserControl

    ''' <summary>Items shown on the preview; more are counted and summed up.</summary>
    Public Const PreviewLimit As Integer = 500

    ''' <summary>The most items it computes on its own for the preview; above that it
    ''' does the work only on request, so the panel stays snappy.</summary>
    Private Const LiveLimit As Integer = 200

    ''' <summary>Raised whenever the rules are changed in a real way (a value ticked, typed
    ''' or changed), so the host can save the text of them for the next run of the program.</summary>
    Public Event RulesEdited()

    ''' <summary>Where this panel tells the user that a rename (or revert) went wrong.
    ''' The host may replace it; by default it is a plain message box owned by the form
    ''' the panel is on.</summary>
    Public Shared Property Telling As Action(Of IWin32Window, String) =
        Sub(Window, Words) MessageBox.Show(Window, Words, "Bulk Rename",
                                           MessageBoxButtons.OK, MessageBoxIcon.Warning)

    ' The rules, how the host gets the chosen items and learns of the renames, and the
    ' record of the last rename's changes for the revert.
    Private _Rules As BulkRules
    ''' <summary>
    ''' Nothing until Attach is called. Chosen() then gives an empty list, so the buttons gray as if
    ''' nothing were selected.
    ''' </summary>
    Private ChosenNow As Func(Of IList(Of String))
    Private Followed As Action(Of IReadOnlyDictionary(Of String, String))
    Private AfterChange As Action
    ''' <summary>
    ''' Grayed reads its Count, so it must never be Nothing. It is replaced only after a rename ends
    ''' Done, and emptied only after a revert ends Done.
    ''' </summary>
    Private LastDone As IList(Of BulkMove)

    ' The field controls (one per rule or filter value), the functions that copy the
    ' values from the rules into the controls, the group bodies, the ticks of the groups,
    ' and the buttons with the reasons they are grayed.
    Private ReadOnly Fields As Dictionary(Of String, Control)
    Private ReadOnly Loaders As List(Of Action)
    Private ReadOnly Bodies As List(Of Control)
    Private ReadOnly Ons As Dictionary(Of String, CheckBox)
    Private ReadOnly Buttons As Dictionary(Of String, Button)
    Private ReadOnly Why As Dictionary(Of String, String)

    ' True while the fields are being set from the rules, so the change of a value does
    ' not write the same value back into the rules.
    Private Loading As Boolean

    ' Whether the rules changed since the preview was last shown; and the fields of the
    ' rules by name.
    Private PreviewDue As Boolean
    ''' <summary>
    ''' The names of the public instance fields of BulkRules. Every field name given to Box, Number,
    ''' Check or Choice must be among them, or building the groups throws KeyNotFoundException.
    ''' </summary>
    Private Shared ReadOnly Settings As Dictionary(Of String, Reflection.FieldInfo)

    Shared Sub New()

        Settings = GetType(BulkRules).GetFields(Reflection.BindingFlags.Instance Or
                                                Reflection.BindingFlags.Public) _
                 .ToDictionary(Function(F) F.Name)
    End Sub

    ''' <summary>Hands the panel to the host: Chosen says the item names the renames work
    ''' on, Told is given the changed names after a rename, and Afterwards is done after
    ''' a rename (to update lists kept elsewhere).</summary>
    Public Sub Attach(Chosen As Func(Of IList(Of String)),
                      Told As Action(Of IReadOnlyDictionary(Of String, String)),
                      Afterwards As Action)

        ChosenNow = Chosen
        Followed = Told
        AfterChange = Afterwards
        ' The buttons are grayed for the new source straight away, and the preview follows once
        ' Settle runs.
        SelectionChanged()
    End Sub

    ''' <summary>Tells the panel the selection in the host's list changed: the preview is
    ''' computed once Settle runs.</summary>
    Public Sub SelectionChanged()

        Grayed()
        ' A Windows Forms Timer that is already running is not restarted by Start. The Stop is
        ' what restarts the full wait.
        Settle.Stop()
        Settle.Start()
    End Sub

    ''' <summary>The rules in their readable form, to be kept and given back by
    ''' <see cref="UseRules" />.</summary>
    Public Function RulesText() As String

        Return _Rules.ToText()
    End Function

    ''' <summary>Sets the panel up with these rules: shown on the fields, with the preview
    ''' computed soon.</summary>
    Public Sub UseRules(Text As String)

        ' The text given is replaced whole. Fields for values it does not set show whatever
        ' BulkRules.FromText leaves in them.
        _Rules = BulkRules.FromText(Text)
        Reload()
        Grayed()
        ' When more than LiveLimit items are chosen, this makes Settle clear the old preview and
        ' ask for Preview to be pressed.
        PreviewDue = True
        Settle.Stop()
        Settle.Start()
    End Sub

    ' These let the panel be inspected from outside.
    Public Function CurrentRules() As BulkRules

        Return _Rules
    End Function

    Public Function FieldControl(Name As String) As Control

        Dim One As Control = Nothing
        ' An unknown name gives Nothing.
        Fields.TryGetValue(Name, One)
        Return One
    End Function

    Public Function ButtonNamed(Label As String) As Button

        Dim One As Button = Nothing
        Buttons.TryGetValue(Label, One)
        Return One
    End Function
    Public Function WhyGray(Label As String) As String

        Dim How As String = ""
        ' An unknown label gives Nothing, not "", because TryGetValue resets its output on a miss.
        Why.TryGetValue(Label, How)
        Return How
    End Function

    Public Function StatusLine() As String

        Return Said.Text
    End Function

    Public Function PreviewRows() As List(Of String())

        Dim Rows As New List(Of String())
        For Each Item As ListViewItem In Shown_.Items
            ' Columns are the old name, then the new name or a note, then the problem text kept in
            ' Tag (or "").
            Rows.Add({Item.Text,
                      If(Item.SubItems.Count > 1, Item.SubItems(1).Text, ""),
                      If(TryCast(Item.Tag, String), "")})
        Next
        Return Rows
    End Function

    ' The state of a button. When its conditions are not met, the button is grayed and
    ' its tooltip tells why; it can still be pressed, and then says the reason.
    Private Sub Gray(Label As String, Reason As String, Tip As String)

        ' The only labels are "Preview", "Reset", "Revert" and "Rename"; any other throws.
        Dim One As Button = Buttons(Label)

        Why(Label) = Reason
        ' The button stays enabled, so that pressing it can show the reason on the status line.
        One.ForeColor = If(Reason = "", SystemColors.ControlText, SystemColors.GrayText)
        Tips.SetToolTip(One, If(Reason = "", Tip, Reason))
    End Sub

    Private Sub Pressed(Label As String)

        ' The buttons are grayed afresh first, so the reason checked is the state now, not the one
        ' at the last tick.
        Grayed()
        If Why(Label) <> "" Then
            Said.Text = Why(Label)
            Return
        End If
        Select Case Label
            Case "Preview" : Preview(True)
            Case "Reset" : ResetRules()
            Case "Revert" : RevertStart()
            Case "Rename" : RenameStart()
        End Select
    End Sub

    ''' <summary>All rules back to clear; not a file is touched.</summary>
    Public Sub ResetRules()

        _Rules = New BulkRules
        Reload()
        ' This counts as an edit, so the host is told and the preview follows.
        Edited()
        Said.Text = "The rules are clear."
    End Sub

    Private Sub Finish(Result As BulkOutcome, Window As IWin32Window)

        Said.Text = Result.Said
        ' An exception from the host's callback is swallowed, so the status line and the preview
        ' still update.
        Try
            If Result.Result = BulkOutcome.Ended.Done AndAlso AfterChange IsNot Nothing Then AfterChange()
        Catch
        End Try
        If Result.Result = BulkOutcome.Ended.Failed Then
            Try
                ' Only a Failed outcome gets a message box; other outcomes show only on the status
                ' line.
                Telling.Invoke(Window, "Could not rename them:" & vbCrLf & vbCrLf & Result.Said)
            Catch
            End Try
        End If
        ' The preview is stale after a rename; it is recomputed once Settle runs.
        PreviewDue = True
        Settle.Stop()
        Settle.Start()
    End Sub

    ''' <summary>Puts the panel on a collapsed SlideBox at the right edge, as the host
    ''' shows it.</summary>
    Friend Shared Function Pullout(Panel As BulkRenamePanel) As FenreVel.SlideBox

        ' Hidden at first; the host decides when to show it.
        Dim Slide As New FenreVel.SlideBox With {
            .Edge = FenreVel.SlideBox.Edges.Right,
            .Dock = DockStyle.Right,
            .PanelExtent = 360,
            .Visible = False,
            .AccessibleName = "Bulk Rename"}

        Slide.AddPanel("Bulk Rename", False).Controls.Add(Panel)
        Slide.Collapse()
        Return Slide
    End Function

End Class
