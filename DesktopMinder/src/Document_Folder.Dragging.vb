' Supports a folder list view: drag feedback and reordering, keyboard verbs, deletion, the status
' tally, the bulk-rename slide-out and teardown. During a drag, Rearranged either draws an insert
' rule at a gap between file rows (details view) or highlights the row under the pointer, and on
' the drop hands the selected files to Rearrange. Keyboard verbs and deletes are refused while a
' name or cell is being edited. A delete holds Removing until its completion callback clears it
' and Reckoned refreshes the buttons and tally. Free space is fetched off the UI thread and posted
' back, and the bulk-rename rules and open state are kept per host view and put back when that
' view is shown.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports FenreVel

Partial Public Class Document_Folder
    Inherits Document_Base

    ' The mailbox this folder belongs to, if any.

    ' Rename-in-place: the editing box over the name being renamed.

    ' Drag-and-drop insert line and the row it is aimed at.

    ' A removal is running until its delete completes.

    ' Available space on this folder's volume (bytes, -1 when not yet
    ' known), and whether that figure is being worked out right now.

    ' Bulk rename: a panel that renames the selected names by rules.

    ' Every folder view made here.

    Private Function ThingUnder(At As Point) As Thing_Base
        ' GetItemAt takes client coordinates, so At must already be relative to the list. Only a
        ' row tagged with the path of an existing directory gives a drop target; file rows and
        ' blank space give Nothing.
        Dim Row As ListViewItem = List.GetItemAt(At.X, At.Y)
        If Row Is Nothing Then Return Nothing
        Dim Place As String = TryCast(Row.Tag, String)
        ' In VB a Nothing string compares equal to "", so a row with no Tag fails this test like
        ' an empty one.
        If Place <> "" AndAlso Directory.Exists(Place) Then Return New Thing_Place(Place, Nothing)
        Return Nothing
    End Function

    ''' <summary>
    ''' Any insert rule is cleared first, so the rule and a row highlight never show together. A
    ''' target that is not a Thing_Place, or one with no matching row, leaves no row highlighted.
    ''' </summary>
    Private Sub Light(Target As Thing_Base)
        HideRule()
        Dim Place As Thing_Place = TryCast(Target, Thing_Place)
        If Place Is Nothing Then
            Aim(Nothing)
            Return
        End If
        For Each Row As ListViewItem In List.Items
            Dim Item As String = TryCast(Row.Tag, String)
            ' Both paths go through PaneDrag.Settles, so they are compared in the same form.
            If Item <> "" AndAlso PaneDrag.Settles(Item) = PaneDrag.Settles(Place.Path) Then
                Aim(Row)
                Return
            End If
        Next
        Aim(Nothing)
    End Sub

    ''' <summary>
    ''' A False result means this drag is not a reordering of this list, and the event is left for
    ''' other handling. Otherwise the event is claimed as a Move, and Before names the row the moved
    ''' items should land in front of.
    ''' </summary>
    Private Function Rearranged(e As DragEventArgs) As Boolean
        If Not Rearranging(e) Then Return False
        e.Effect = DragDropEffects.Move
        Dim Before As String
        Dim LineY As Integer = -1
        Dim Row As ListViewItem = Nothing
        If List.View = View.Details Then
            Before = GapAt(e, LineY)
        Else
            Row = RowAt(e)
            ' In icon and list views the row under the pointer is the target, and empty space
            ' gives an empty Before.
            Before = If(Row Is Nothing, "", TryCast(Row.Tag, String))
        End If
        ' On the drop itself the feedback is cleared and the move is made; while still hovering,
        ' only the rule or highlight is drawn.
        If Site.Dropping Then
            Aim(Nothing)
            HideRule()
            ' Only rows that IsFile accepts are moved; any folders selected with them stay where
            ' they are.
            Dim Moving As List(Of String) = List.SelectedItems.Cast(Of ListViewItem)() _
                .Where(Function(R As ListViewItem) IsFile(R)) _
                .Select(Function(R As ListViewItem) TryCast(R.Tag, String)).ToList()
            ' In a sorted view, a drop that would not change the order returns without leaving the
            ' sort. Only a real move switches the view to its manual order.
            If SortKey <> NoSort Then
                If Not WouldMove(Moving, Before) Then Return True
                LeaveSortForDragging()
            End If
            Rearrange(Moving, Before)
        ElseIf LineY >= 0 Then
            Aim(Nothing)
            ShowRule(LineY)
        Else
            Aim(Row)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Walks the rows in list order, counting only rows tagged with a path that is not an existing
    ''' folder, so the gap is always between files. The first such row whose midpoint lies below the
    ''' pointer is returned, with the line at its top. For example, a row spanning 40 to 60 has its
    ''' midpoint at 50 (40 + 20 \ 2): a pointer at 45 returns that row with the line at 40, and a
    ''' pointer at 55 moves on to the next row.
    ''' </summary>
    Private Function GapAt(e As DragEventArgs, ByRef LineY As Integer) As String
        Dim At As Point = List.PointToClient(New Point(e.X, e.Y))
        Dim Last As Rectangle = Rectangle.Empty
        For Each Row As ListViewItem In List.Items
            Dim Item As String = TryCast(Row.Tag, String)
            If Not String.IsNullOrEmpty(Item) AndAlso Not Directory.Exists(Item) Then
                Dim Bounds As Rectangle = Row.GetBounds(ItemBoundsPortion.Entire)
                If At.Y < Bounds.Top + Bounds.Height \ 2 Then
                    LineY = Bounds.Top
                    Return Item
                End If
                Last = Bounds
            End If
        Next
        ' Past every file row, the line goes under the last one and Before is empty. With no file
        ' rows at all, the line sits at 0.
        LineY = If(Last.IsEmpty, 0, Last.Bottom)
        Return ""
    End Function

    ''' <summary>
    ''' The 2-pixel rule is made on first use as a child of the list, and made again if it has been
    ''' disposed. Each call recolours it, stretches it across the client width from LineY - 1 so
    ''' that it straddles the gap, and brings it in front of the rows.
    ''' </summary>
    Private Sub ShowRule(LineY As Integer)
        If RuleLine Is Nothing OrElse RuleLine.IsDisposed Then
            RuleLine = New DropRule With {.Height = 2}
            List.Controls.Add(RuleLine)
        End If
        RuleLine.BackColor = DesktopColors.Selection
        RuleLine.SetBounds(0, LineY - 1, List.ClientSize.Width, 2)
        If Not RuleLine.Visible Then RuleLine.Visible = True
        RuleLine.BringToFront()
    End Sub

    Private Sub HideRule()
        If RuleLine IsNot Nothing AndAlso Not RuleLine.IsDisposed AndAlso RuleLine.Visible Then
            RuleLine.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Any failure in converting the point counts as no row under the pointer.
    ''' </summary>
    Private Function RowAt(e As DragEventArgs) As ListViewItem
        Try
            Dim At As Point = List.PointToClient(New Point(e.X, e.Y))
            Return List.GetItemAt(At.X, At.Y)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only one row is highlighted at a time, and Aiming tracks it. Asking for the same row again
    ''' returns at once, so repeated drag-over events do not repaint. The old row gets the list
    ''' colours back only while it still belongs to a ListView.
    ''' </summary>
    Private Sub Aim(Row As ListViewItem)
        If Row Is Aiming Then Return
        If Aiming IsNot Nothing AndAlso Aiming.ListView IsNot Nothing Then
            Aiming.BackColor = List.BackColor
            Aiming.ForeColor = List.ForeColor
        End If
        Aiming = Row
        If Aiming IsNot Nothing Then
            Aiming.BackColor = DesktopColors.Selection
            Aiming.ForeColor = DesktopColors.SelectionText
        End If
    End Sub

    ''' <summary>
    ''' A folder claimed by a registered document type is opened by the base class as that document.
    ''' Any other folder is navigated to in this view, and anything that is not a folder goes to the
    ''' base class.
    ''' </summary>
    Protected Overrides Sub ActivatePath(FullPath As String)
        If Directory.Exists(FullPath) Then
            If Document_Type_Registry.ClaimedBy(FullPath) IsNot Nothing Then
                MyBase.ActivatePath(FullPath)
                Return
            End If
            NavigateTo(FullPath, True, False, False)
            Return
        End If
        MyBase.ActivatePath(FullPath)
    End Sub

    ''' <summary>
    ''' Re-lists by navigating again to the folder already shown; before any folder is set this does
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub RefreshView()
        If CurrentFolder IsNot Nothing Then
            NavigateTo(CurrentFolder.FullName, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Made once, on first use after Onscreen exists, with Relist as its callback. It is Nothing
    ''' before that, and Dispose releases it.
    ''' </summary>
    Private ReadOnly Property Ears As FolderEars
        Get
            If Onscreen Is Nothing Then Return Nothing
            If _Ears Is Nothing Then _Ears = New FolderEars(Onscreen, AddressOf Relist)
            Return _Ears
        End Get
    End Property

    ''' <summary>
    ''' False lets the key go elsewhere, so F5 and Delete reach the edit box while a rename or cell
    ''' edit is open.
    ''' </summary>
    Friend Function Refreshed(keyData As Keys) As Boolean
        If keyData <> Keys.F5 OrElse Naming OrElse CellBox IsNot Nothing Then Return False
        RefreshView()
        Return True
    End Function

    Public Function Deleted(keyData As Keys) As Boolean
        If keyData <> Keys.Delete OrElse Naming OrElse CellBox IsNot Nothing Then Return False
        Return DeleteChosen(False)
    End Function

    Public Overrides ReadOnly Property KeyMapKind As EditorKind
        Get
            Return EditorKind.Folder
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the verb was handled here. Every verb is refused while there is no
    ''' list or while an edit is open.
    ''' </summary>
    Public Overrides Function Keyed(Verb As KeyVerb) As Boolean
        If List Is Nothing OrElse Naming OrElse CellBox IsNot Nothing Then Return False
        Select Case Verb
            Case KeyVerb.Delete
                Return Deleted(Keys.Delete)
            Case KeyVerb.SelectAll
                Return SelectedAll(Keys.Control Or Keys.A)
            Case KeyVerb.Deselect
                If List.SelectedItems.Count = 0 Then Return False
                List.SelectedItems.Clear()
                Return True
            Case KeyVerb.Copy, KeyVerb.Cut
                Dim Rows As List(Of String) = ChosenRows()
                If Rows.Count = 0 Then Return False
                ' A cut takes the rows away from here, so it needs them to be deletable, just as a
                ' delete does.
                If Verb = KeyVerb.Cut AndAlso Not ItemMenu.CanDelete(Rows) Then Return False
                ItemMenu.Hold(Rows, Verb = KeyVerb.Cut)
                Return True
            Case KeyVerb.Paste
                Dim Target As String = Here()
                ' Pasting needs a folder shown, something held, a target that can be changed and a
                ' folder that is not closed. RefreshView is passed so that the list is re-listed
                ' afterwards.
                If Target = "" OrElse Not ItemMenu.Waiting() OrElse Not ShellFiles.CanModify(Target) OrElse ClosedFolders.Closed(Target) Then Return False
                ItemMenu.Paste(Target, List, AddressOf RefreshView)
                Return True
            Case KeyVerb.Refresh
                Return Refreshed(Keys.F5)
            Case KeyVerb.Rename
                Dim Rows As List(Of String) = ChosenRows()
                If Rows.Count <> 1 Then Return False
                EditName(Rows(0))
                Return True
            Case KeyVerb.Open
                Dim Rows As List(Of String) = ChosenRows()
                If Rows.Count = 0 Then Return False
                ' Paths open in list order, and the loop stops right after the first folder. Files
                ' listed before that folder have been opened; anything after it is not.
                For Each One As String In Rows
                    OpenPath(One)
                    If Directory.Exists(One) Then Exit For
                Next
                Return True
            Case KeyVerb.GoUp
                If cmd_Up Is Nothing OrElse Not cmd_Up.Enabled Then Return False
                ' The Up button's own click handler is reused, and only while that button exists
                ' and is enabled.
                cmd_Up_Click(Nothing, Nothing)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' TrashCan comes from the toolbar button and uses TrashTargets, which in Spam with nothing
    ''' chosen means every message; the Delete key passes False. Removing stops a second delete from
    ''' starting before the first one's callback clears it. The button stays disabled until
    ''' Reckoned, run from that callback, sets it again.
    ''' </summary>
    Public Function DeleteChosen(Optional TrashCan As Boolean = False) As Boolean
        If Naming OrElse CellBox IsNot Nothing OrElse Removing Then Return False
        Dim Targets As List(Of String) = If(TrashCan, TrashTargets(), ChosenRows())
        If Not ItemMenu.CanDelete(Targets) Then Return False
        Removing = True
        If cmd_Delete IsNot Nothing Then cmd_Delete.Enabled = False
        ItemMenu.Delete(Targets, List, AddressOf Caught,
                        Sub()
                            Removing = False
                            Reckoned()
                        End Sub, "", DeleteAsks.ViewAbove(List))
        Return True
    End Function

    Private Sub DeleteClicked()
        DeleteChosen(True)
    End Sub

    Private Sub SpamClicked()
        Try
            Dim Rows As List(Of String) = ChosenRows()
            ' Reporting needs exactly one chosen row and a mailbox root; any error is swallowed.
            If Rows.Count <> 1 OrElse _MailRoot = "" Then Return
            MailVerbs.Accusing(Rows(0), _MailRoot, Onscreen, AddressOf Caught, Nothing)
        Catch
        End Try
    End Sub

    Private Function ChosenRows() As List(Of String)
        Return RowsOf(True)
    End Function

    ''' <summary>
    ''' Gives Nothing rather than an empty list when the list is gone or reading it fails.
    ''' </summary>
    Public Overrides Function ShownPaths() As IReadOnlyList(Of String)
        Try
            If List Is Nothing OrElse List.IsDisposed Then Return Nothing
            Return ListedPaths
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Paths come in list order. Rows with a null or empty Tag are skipped in both modes.
    ''' </summary>
    Private Function RowsOf(SelectedOnly As Boolean) As List(Of String)
        Dim Found As New List(Of String)
        If List Is Nothing Then Return Found
        For Each Row As ListViewItem In List.Items
            If Not SelectedOnly OrElse Row.Selected Then
                Dim Item As String = TryCast(Row.Tag, String)
                If Not String.IsNullOrEmpty(Item) Then Found.Add(Item)
            End If
        Next
        Return Found
    End Function

    ''' <summary>
    ''' A remote folder never counts as Spam, and neither does any folder whose check fails.
    ''' </summary>
    Private Function InSpam() As Boolean
        Try
            If CurrentFolder Is Nothing OrElse Volumes.IsRemote(CurrentFolder.FullName) Then Return False
            Dim Basket As MailBasket? = Mailboxes.BasketOf(CurrentFolder.FullName)
            Return Basket.HasValue AndAlso Basket.Value = MailBasket.Spam
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For example: in Spam with 2 rows chosen, those 2 are returned; in Spam with none chosen,
    ''' every deletable row is returned; outside Spam, the selection is returned even when it is
    ''' empty.
    ''' </summary>
    Private Function TrashTargets() As List(Of String)
        Dim Chosen As List(Of String) = ChosenRows()
        If Chosen.Count > 0 OrElse Not InSpam() Then Return Chosen
        Return EveryMessage()
    End Function

    Private Function EveryMessage() As List(Of String)
        Dim All As List(Of String) = RowsOf(False)
        ' Each row is tested on its own, so one row that cannot be deleted does not hold back the
        ' rest.
        Return All.Where(Function(One As String) ItemMenu.CanDelete(New String() {One})).ToList()
    End Function

    ''' <summary>
    ''' With 3 of 120 rows chosen this reads "3 of 120 selected". With none chosen it gives the
    ''' count, the hidden count and then the free space. The space is added only when the cached
    ''' figure is known (0 or more) and was worked out for this same folder, compared without regard
    ''' to case.
    ''' </summary>
    Public Overrides ReadOnly Property Tally As String
        Get
            Try
                If List Is Nothing OrElse List.IsDisposed Then Return ""
                Dim Total As Integer = List.Items.Count
                Dim Chosen As Integer = List.SelectedIndices.Count
                If Chosen > 0 Then
                    Return Chosen.ToString("N0") & " of " & Total.ToString("N0") & " selected"
                End If
                Dim Said As String = If(Total = 0, "Empty", Total.ToString("N0") & " " & ItemWord(Total))
                Said = Said & ", " & _HiddenHere.ToString("N0") & " hidden"
                If CurrentFolder IsNot Nothing AndAlso _Room >= 0L AndAlso
                   String.Equals(_RoomOn, CurrentFolder.FullName, StringComparison.OrdinalIgnoreCase) Then
                    Said = Said & ", " & Volumes.Roomy(_Room) & " available space"
                End If
                Return Said
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The figure is reused for ten seconds for the same folder. Moving to another folder sets it
    ''' back to -1 straight away, so the tally leaves out the old figure. _RoomAsking allows only
    ''' one query at a time. Without a SynchronizationContext there is nowhere to post the answer,
    ''' so nothing is asked.
    ''' </summary>
    Private Sub Roomed()
        Try
            If IsDisposed OrElse CurrentFolder Is Nothing Then Return
            Dim Folder As String = CurrentFolder.FullName
            Dim Same As Boolean = String.Equals(_RoomOn, Folder, StringComparison.OrdinalIgnoreCase)
            If Same Then
                If (DateTime.UtcNow - _RoomAt).TotalSeconds < 10.0 Then Return
            End If
            If Not Same Then _Room = -1L
            If _RoomAsking Then Return
            Dim Context As SynchronizationContext = SynchronizationContext.Current
            If Context Is Nothing Then Return
            _RoomAsking = True
            Task.Run(Sub()
                         Dim Free As Int64 = -1L
                         Try
                             ' If the drive cannot be read, Free stays -1 and the tally leaves the
                             ' space out.
                             Free = New DriveInfo(Path.GetPathRoot(Folder)).AvailableFreeSpace
                         Catch
                         End Try
                         ' The answer is applied on the captured context. _RoomOn records which
                         ' folder it belongs to, so a late answer for a folder since left does not
                         ' show in Tally.
                         Context.Post(Sub(State As Object)
                                          _RoomAsking = False
                                          _RoomOn = Folder
                                          _RoomAt = DateTime.UtcNow
                                          _Room = Free
                                          If Not IsDisposed Then RaiseTallyChanged()
                                      End Sub, Nothing)
                     End Sub)
        Catch
            ' If the query could not be started, the flag is cleared so a later call can try
            ' again.
            _RoomAsking = False
        End Try
    End Sub

    ''' <summary>
    ''' Run after selection changes and when a delete completes. It recomputes the tally and the
    ''' toolbar, each part in its own Try so that a failure in one still leaves the other updated.
    ''' </summary>
    Private Sub Reckoned()
        RaiseTallyChanged()
        Try
            If cmd_Spam IsNot Nothing AndAlso Not cmd_Spam.IsDisposed Then
                ' Reporting spam needs the Spam button shown, exactly one row chosen and no mail
                ' check running for this mailbox.
                cmd_Spam.Enabled = _SpamShown AndAlso ChosenRows().Count = 1 AndAlso Not MailChecks.IsRunning(_MailRoot)
            End If
        Catch
        End Try
        Try
            If cmd_Delete Is Nothing OrElse cmd_Delete.IsDisposed Then Return
            Dim Chosen As List(Of String) = ChosenRows()
            Dim Everything As Boolean = Chosen.Count = 0 AndAlso InSpam()
            ' In Spam with nothing chosen, the button is judged on every message and relabelled.
            ' The tooltip is rewritten only when the label actually changes.
            cmd_Delete.Enabled = ItemMenu.CanDelete(If(Everything, EveryMessage(), Chosen))
            Dim Said As String = If(Everything, "Delete every message in Spam", "Delete the selected items")
            If cmd_Delete.AccessibleName <> Said Then
                cmd_Delete.AccessibleName = Said
                Tips.SetToolTip(cmd_Delete, Said)
            End If
        Catch
        End Try
    End Sub

    Friend Function SelectedAll(keyData As Keys) As Boolean
        If keyData <> (Keys.Control Or Keys.A) OrElse Naming OrElse CellBox IsNot Nothing Then Return False
        If List Is Nothing OrElse List.Items.Count = 0 Then Return False
        ' The Finally makes sure EndUpdate always runs, so the list redraws once and is never left
        ' frozen if a selection handler throws.
        List.BeginUpdate()
        Try
            For Each Row As ListViewItem In List.Items
                Row.Selected = True
            Next
        Finally
            List.EndUpdate()
        End Try
        Return True
    End Function

    Friend Sub Reappeared()
        If _Ears IsNot Nothing Then _Ears.Shown()
        ' Seen again, a renaming lost while hidden is offered once more.
        BulkRestore()
    End Sub

    Public ReadOnly Property RenamePanel As BulkRenamePanel
        Get
            Return BulkPanel
        End Get
    End Property

    Public ReadOnly Property RenamePullout As SlideBox
        Get
            Return BulkOut
        End Get
    End Property

    ''' <summary>
    ''' Never offered for a mailbox or with no folder shown. Otherwise Flattens must hold and
    ''' FlatTree must give no reason against, an empty reason meaning it is allowed.
    ''' </summary>
    Protected Overridable Function BulkRenames() As Boolean
        Try
            If _MailRoot <> "" OrElse CurrentFolder Is Nothing Then Return False
            If Not Flattens() Then Return False
            Return FlatTree.WhyNotFlattened(CurrentFolder.FullName) = ""
        Catch
            Return False
        End Try
    End Function

    Private Sub BulkFit()
        If BulkOut Is Nothing Then Return
        Dim Shown As Boolean = BulkRenames()
        ' The slide-out is shown or hidden to match, and then the settings of the current view are
        ' put back.
        If BulkOut.Visible <> Shown Then BulkOut.Visible = Shown
        BulkRestore()
    End Sub

    ' Put this view's own bulk settings back, once its panel exists.
    Private Sub BulkRestore()
        If BulkOut Is Nothing OrElse BulkPanel Is Nothing Then Return
        Dim Shown As Document_Host = Nothing
        Try
            Shown = Desktop_General.ViewOf(Onscreen)
        Catch
        End Try
        ' BulkRestored records the host view last restored, so repeated calls for the same view do
        ' nothing and a switch to another view loads that view's settings. BulkRestoring stops
        ' BulkToggled from saving the very state being restored.
        If Shown Is Nothing OrElse Shown Is BulkRestored Then Return
        BulkRestored = Shown
        BulkRestoring = True
        Try
            Dim Rules As String = BulkRenameMemory.Rules(Shown)
            If Rules <> "" Then BulkPanel.UseRules(Rules)
            ' Section 0 is the renaming. It is toggled only when the remembered state differs from
            ' what is showing.
            If BulkRenameMemory.Opened(Shown) <> BulkOut.OpenIndices.Contains(0) Then
                BulkOut.ToggleOpen(0)
            End If
        Catch
        Finally
            BulkRestoring = False
        End Try
    End Sub

    ' The bulk-rename slide-out being opened or closed: remember it for
    ' this view.
    Private Sub BulkToggled(sender As Object, e As EventArgs)
        ' Toggles caused by BulkRestore are not saved back.
        If BulkRestoring OrElse BulkOut Is Nothing Then Return
        Dim Open As Boolean = BulkOut.OpenIndices.Contains(0)
        Try
            BulkRenameMemory.RememberOpen(Desktop_General.ViewOf(Onscreen), Open)
        Catch
        End Try
        ' Coming open, the renaming catches up with the selection.
        If Open AndAlso BulkPanel IsNot Nothing Then BulkPanel.SelectionChanged()
    End Sub

    ' The rules put down on the panel, kept for this view at once.
    Private Sub BulkRulesEdited()
        Try
            BulkRenameMemory.RememberRules(Desktop_General.ViewOf(Onscreen),
                                           BulkPanel.RulesText())
        Catch
        End Try
    End Sub

    ' The names being shown changed: the renaming keeps pace with the
    ' selection.
    Private Sub BulkSelectionChanged()
        If BulkPanel IsNot Nothing AndAlso BulkOut IsNot Nothing _
           AndAlso BulkOut.Visible AndAlso BulkOut.OpenIndices.Contains(0) Then
            BulkPanel.SelectionChanged()
        End If
    End Sub

    ' Open or close the renaming.
    Public Sub BulkToggle()
        If BulkOut Is Nothing OrElse Not BulkRenames() Then Return
        BulkOut.ToggleOpen(0)
    End Sub

    Private Function BulkMenuItem() As ToolStripMenuItem
        Dim cmd_Bulk As New ToolStripMenuItem("Bulk Rename")
        ' A fresh menu entry is built on each call, and its enabled and checked state is read at
        ' that moment by BulkStated.
        AddHandler cmd_Bulk.Click, AddressOf BulkToggle
        BulkStated(cmd_Bulk)
        Return cmd_Bulk
    End Function

    ' Whether the renaming is worked out here, and open right now.
    Private Sub BulkStated(Entry As ToolStripMenuItem)
        Dim Allowed As Boolean = BulkRenames()
        Entry.Enabled = Allowed
        Entry.Checked = Allowed AndAlso BulkOut IsNot Nothing _
                        AndAlso BulkOut.Visible AndAlso BulkOut.OpenIndices.Contains(0)
        ' Enabled alone does not say why: the tip does.
        Entry.ToolTipText = If(Allowed,
            "Rename the selected items by rules: the slide-out on the right",
            "Bulk Rename is not offered here: the names in this folder are kept by what it holds (mail, contacts, the program's own folders)")
    End Sub

    ''' <summary>
    ''' The handlers on shared events are removed, and this view is taken out of Listing, so that
    ''' nothing shared keeps a disposed view. Hearing makes sure this is done only once.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Waiting_(False)
            KeepWidths()
            Try
                If CurrentFolder IsNot Nothing Then Departed(CurrentFolder.FullName)
            Catch
            End Try
            If Hearing Then
                RemoveHandler Preferences.Changed, AddressOf PreferencesChanged
                RemoveHandler AppTheme.Changed, AddressOf ThemeChanged
                RemoveHandler DocumentFaces.Changed, AddressOf FacesChanged
                RemoveHandler DocumentFaces.PathRefreshed, AddressOf FaceOfPathChanged
                RemoveHandler MailChecks.Changed, AddressOf MailChanged
                Hearing = False
                ' Listing is shared, so it is changed under the same lock that other code takes on
                ' it.
                SyncLock Listing
                    Listing.Remove(Me)
                End SyncLock
            End If
            MailHour.Stop()
            MailHour.Dispose()
            If _HearingMail Then
                RemoveHandler MailReading.Marked, AddressOf MailMarked
                _HearingMail = False
            End If
            If _Ears IsNot Nothing Then _Ears.Dispose()
            Tips.Dispose()
            Dresser.Dispose()
            Sweep.Dispose()
            Setter.Dispose()
            Keeper.Dispose()
        End If
        MyBase.Dispose(disposing)
        ' The bold font of the unread rows goes only once the list drawing them is gone.
        If disposing AndAlso _Bold IsNot Nothing Then _Bold.Dispose()
    End Sub

    Public Overrides Function TitleOf(Subject As FileItem) As String
        Try
            ' A mailbox whose account has a display name or an address is titled by
            ' MailChecks.Called. A mail basket uses TitleOfPlace when that is not empty. Anything
            ' else, or any error, falls back to the base title.
            If Subject IsNot Nothing AndAlso Mailboxes.IsMailbox(Subject.FullName) Then
                Dim Account As MailAccount = MailAccount.Read(Subject.FullName)
                If Account IsNot Nothing Then
                    If Account.DisplayName <> "" OrElse Account.Address <> "" Then
                        Return MailChecks.Called(Account, Subject.FullName)
                    End If
                End If
            End If
            If Subject IsNot Nothing Then
                If Mailboxes.BasketOf(Subject.FullName).HasValue Then
                    Dim Title As String = TitleOfPlace(Subject.FullName)
                    If Title <> "" Then Return Title
                End If
            End If
        Catch
        End Try
        Return MyBase.TitleOf(Subject)
    End Function

    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        ' The base sheet is filled first, and then the mail details are added to it.
        MyBase.Describing(Sheet, Items)
        MailVerbs.Describe(Sheet, Items)
    End Sub

End Class
