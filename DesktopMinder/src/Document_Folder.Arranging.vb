' Adds naming lookups, in-place cell editing, manual ordering of files and renumbering follow-up
' to the folder list. A left press records which row was pressed and whether it was already the
' only selection. The release then starts a timer, and when it fires a TextBox is laid over the
' cell; its text is written back through the column's writer on Enter or loss of focus.
' PressedRow, PressedAlone, CellRow, CellColumn and CellBox are shared across these handlers.
' Dragging files within an unsorted list moves them before the target row but after any leading
' folders, then the resulting file-name order is ranked and saved to settings.
Imports FenreVel
Imports System.IO
Imports System.ComponentModel

Partial Public Class Document_Folder
    Inherits Document_Base

    ''' <summary>
    ''' Builds the display name from the path's last segment, whether it counts as a folder, and the
    ''' extension setting; any exception yields an empty string instead of reaching the caller.
    ''' </summary>
    Public Function NameTyped(ByVal FullPath As String, ByVal Label As String) As String
        Try
            Return FileNames.Typed(Path.GetFileName(If(FullPath, "")),
                                    FileNames.ShownAsFolder(FullPath, Directory.Exists(FullPath)),
                                    _ShowExtensions, Label)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the visible text of the first row whose tag matches the path ignoring case, or an
    ''' empty string when no row lists that path.
    ''' </summary>
    Public Function NameShown(ByVal FullPath As String) As String
        For Each R As ListViewItem In List.Items
            If String.Equals(TryCast(R.Tag, String), FullPath, StringComparison.OrdinalIgnoreCase) Then
                Return R.Text
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Forgets the pressed row and stops the timer, so a release after pressing the name band
    ''' cannot open a cell editor.
    ''' </summary>
    Private Sub NameBand_Pressed() Handles NameBand.Pressed
        PressedRow = Nothing
        PressedAlone = False
        CellPoised.Stop()
    End Sub

    Private Sub List_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles List.MouseDown
        If e.Button = MouseButtons.Left Then
            ' With a double-click time of 500, presses at ticks 10000 and 10300 give 300 < 500, so
            ' PressedQuickly is set and that release will not poise an edit; LastPress advances on
            ' every left press.
            Dim Now As Long = Net48.TickCount64
            PressedQuickly = (Now - LastPress) < SystemInformation.DoubleClickTime
            LastPress = Now
            Dim HitMe As ListViewHitTestInfo = List.HitTest(e.Location)
            PressedRow = HitMe.Item
            ' True only when the row was already the single selected row at the press, so a click
            ' that newly selects a row cannot start editing on its release.
            PressedAlone = (HitMe.Item IsNot Nothing AndAlso HitMe.Item.Selected AndAlso List.SelectedItems.Count = 1)
        End If
    End Sub

    ''' <summary>
    ''' Runs on each left release and stops the timer first, so a second click's release cancels an
    ''' edit the first click poised; every early return leaves no edit pending.
    ''' </summary>
    Private Sub Poise(ByVal e As MouseEventArgs)
        CellPoised.Stop()
        If List.IsDisposed OrElse Not List.IsHandleCreated Then Return
        If Not PressedAlone Then Return
        If PressedQuickly Then Return
        If (Control.ModifierKeys And (Keys.Control Or Keys.Shift)) <> Keys.None Then Return
        If List.View <> View.Details Then Return
        Dim Hit As ListViewHitTestInfo = List.HitTest(e.Location)
        If Hit.Item Is Nothing OrElse Hit.Item IsNot PressedRow Then Return
        If Hit.SubItem Is Nothing Then Return
        Dim I As Integer = Hit.Item.SubItems.IndexOf(Hit.SubItem)
        If I < 1 OrElse I - 1 >= Showing.Count Then Return
        Dim C As FolderColumn = ColumnFor(I, TryCast(Hit.Item.Tag, String))
        If C Is Nothing OrElse Not C.WritableFor(TryCast(Hit.Item.Tag, String)) Then Return
        CellRow = Hit.Item
        CellColumn = I
        ' Waiting 50 ms past the double-click time lets a second click's release arrive and stop
        ' the timer before it fires.
        CellPoised.Interval = SystemInformation.DoubleClickTime + 50
        CellPoised.Start()
    End Sub

    ''' <summary>
    ''' Rechecks that the row is still in this list and is still the sole selection, since either
    ''' can change during the wait.
    ''' </summary>
    Private Sub CellPoised_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles CellPoised.Tick
        CellPoised.Stop()
        Dim Item As ListViewItem = CellRow
        If Item Is Nothing OrElse Item.ListView IsNot List _
          OrElse Not Item.Selected OrElse List.SelectedItems.Count <> 1 Then Return
        EditCell(Item, CellColumn)
    End Sub

    ''' <summary>
    ''' Closes any open editor and discards its text first, so at most one box exists, then repeats
    ''' the column checks because callers other than the timer can reach it.
    ''' </summary>
    Public Sub EditCell(ByVal Row As ListViewItem, ByVal Index As Integer)
        EndCell(False)
        If Row Is Nothing Then Return
        If Index < 1 OrElse Index >= Row.SubItems.Count Then Return
        If Index - 1 >= Showing.Count Then Return
        Dim C As FolderColumn = ColumnFor(Index, TryCast(Row.Tag, String))
        If C Is Nothing OrElse Not C.WritableFor(TryCast(Row.Tag, String)) Then Return
        Dim Area As Rectangle = Row.SubItems(Index).Bounds
        ' The box spans the column's width and is never narrower than 40 pixels.
        Area.Width = List.Columns(Index).Width
        Dim Box As TextBox = New TextBox() With {.Text = Row.SubItems(Index).Text,
            .BorderStyle = BorderStyle.FixedSingle, .Font = List.Font,
            .TextAlign = If(C.Alignment = HorizontalAlignment.Right, HorizontalAlignment.Right, HorizontalAlignment.Left),
         .Bounds = New Rectangle(Area.Left, Area.Top, Math.Max(40, Area.Width), Area.Height)}
        ' EndCell reads these three fields to find the box, row and column; IsEditingCell is true
        ' while CellBox is set.
        CellBox = Box
        CellRow = Row
        CellColumn = Index
        AddHandler Box.KeyDown, Sub(s As Object, k As KeyEventArgs)
                                    If k.KeyCode = Keys.Enter Then
                                        ' SuppressKeyPress stops Enter and Escape from also being
                                        ' handled as key presses by the box.
                                        k.Handled = True : k.SuppressKeyPress = True
                                        EndCell(True)
                                    ElseIf k.KeyCode = Keys.Escape Then
                                        k.Handled = True : k.SuppressKeyPress = True
                                        EndCell(False)
                                    End If
                                End Sub
        ' Losing focus commits the text, just as Enter does.
        AddHandler Box.LostFocus, Sub() EndCell(True)
        List.Controls.Add(Box)
        Box.BringToFront()
        Box.Focus()
        Box.SelectAll()
    End Sub

    Public ReadOnly Property IsEditingCell As Boolean
        Get
            Return CellBox IsNot Nothing
        End Get
    End Property

    Public Property CellText As String
        Get
            Return If(CellBox Is Nothing, "", CellBox.Text)
        End Get
        Set(ByVal value As String)
            If CellBox Is Nothing Then Return
            CellBox.Text = If(value, "")
        End Set
    End Property

    Public Sub EndCell(ByVal Keep As Boolean)
        Dim Box As TextBox = CellBox
        If Box Is Nothing Then Return
        ' CellBox is cleared before the box is removed, so a LostFocus raised during removal
        ' re-enters, finds Nothing and returns without writing twice.
        CellBox = Nothing
        Unheld()
        Dim Row As ListViewItem = CellRow
        Dim Index As Integer = CellColumn
        ' Text is trimmed, and when it equals the current cell text nothing is written.
        Dim Word As String = Box.Text.Trim()
        FileItemControl.Released(Box)
        Try : List.Controls.Remove(Box) : Box.Dispose() : Catch : End Try
        If Not Keep OrElse Row Is Nothing Then Return
        If Index < 1 OrElse Index >= Row.SubItems.Count OrElse Index - 1 >= Showing.Count Then Return
        If Word = Row.SubItems(Index).Text Then Return
        Dim File As String = TryCast(Row.Tag, String)
        Dim C As FolderColumn = ColumnFor(Index, File)
        Dim Okay As Boolean = False
        ' Counts as written only when the column exists, is writable for this file and its writer
        ' returns True; any exception counts as failure and leads to the warning.
        Try : Okay = (C IsNot Nothing AndAlso C.WritableFor(File) AndAlso C.Writer(File, Word)) : Catch : Okay = False : End Try
        If Not Okay Then SuperMessages.MsgBox("That could not be written into " & Path.GetFileName(If(File, "")) & ".", "Edit", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        ' Shows the value read back from the file when the column has a reader, so the cell
        ' reflects what was stored; otherwise, or if reading fails, it shows the typed text.
        Try : Row.SubItems(Index).Text = If(C.Reader Is Nothing, Word, C.Reader(File)) : Catch : Row.SubItems(Index).Text = Word : End Try
    End Sub

    ''' <summary>
    ''' A right release on empty space shows the space menu; on a row it first makes that row the
    ''' only selection unless it was already selected, then builds the menu from the rows' non-empty
    ''' tags.
    ''' </summary>
    Private Sub List_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles List.MouseUp
        If e.Button = MouseButtons.Left Then
            Poise(e)
        ElseIf e.Button = MouseButtons.Right Then
            Dim Item As ListViewItem = List.GetItemAt(e.X, e.Y)
            If Item Is Nothing Then
                Pop(SpaceMenu(), e.Location, False)
            Else
                If Not Item.Selected Then List.SelectedItems.Clear() : Item.Selected = True
                Dim Paths As New List(Of String)
                For Each R As ListViewItem In List.SelectedItems
                    Dim Path As String = TryCast(R.Tag, String)
                    If Path <> "" Then Paths.Add(Path)
                Next
                If Paths.Count <> 0 Then
                    Dim Menu As ContextMenuStrip = BuildContextMenu(Paths)
                    ' The menu is made anew each time, so it goes once it closes.
                    AddHandler Menu.Closed, Sub() List.BeginInvoke(New Action(AddressOf Menu.Dispose))
                    Menu.Show(List, e.Location)
                End If
            End If
        End If
    End Sub

    Public ReadOnly Property ListedPaths As List(Of String)
        Get
            ' Tags in current display order, skipping rows without a path; each call builds a new
            ' list.
            Return List.Items.Cast(Of ListViewItem).Select(Function(R) TryCast(R.Tag, String)).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList()
        End Get
    End Property

    Private Function ListedNames() As List(Of String)
        ' File names only: entries are dropped when a directory exists at that path at the time of
        ' the call.
        Return ListedPaths.Where(Function(P) Not Directory.Exists(P)).Select(Function(P) Path.GetFileName(P)).ToList()
    End Function

    ''' <summary>
    ''' Empty names are removed before ranking, and a repeated name keeps its first position, e.g.
    ''' a, b, a ranks a as 0 and b as 1.
    ''' </summary>
    Private Sub Arrange(ByVal Names As IEnumerable(Of String))
        Arranged = If(Names, Array.Empty(Of String)()).Where(Function(N) Not String.IsNullOrEmpty(N)).ToList()
        Ranks.Clear()
        For I As Integer = 0 To Arranged.Count - 1
            If Not Ranks.ContainsKey(Arranged(I)) Then Ranks(Arranged(I)) = I
        Next
    End Sub

    Private Function Rank(ByVal Name As String) As Integer
        Dim At As Integer
        If Ranks.TryGetValue(If(Name, ""), At) Then Return At
        ' Names outside the saved order rank as Integer.MaxValue, placing them after all ranked
        ' names.
        Return Integer.MaxValue
    End Function

    ''' <summary>
    ''' Acts only on an unsorted plain-file listing, and does nothing when the target row is one of
    ''' the rows being moved.
    ''' </summary>
    Public Sub Rearrange(ByVal Paths As IList(Of String), ByVal Before As String)
        If SortKey <> NoSort OrElse Not PlainFiles() OrElse Paths Is Nothing OrElse Paths.Count = 0 Then Return
        Dim Keys As New HashSet(Of String)(Paths.Where(Function(P) Not String.IsNullOrEmpty(P)), StringComparer.OrdinalIgnoreCase)
        If Keys.Contains(If(Before, "")) Then Return
        Dim All As List(Of ListViewItem) = List.Items.Cast(Of ListViewItem).ToList()
        Dim Moving As List(Of ListViewItem) = All.Where(Function(R) Keys.Contains(TryCast(R.Tag, String))).ToList()
        If Moving.Count = 0 Then Return
        Dim Rest As List(Of ListViewItem) = All.Except(Moving).ToList()
        ' The insertion point defaults to the end when Before is empty or not found among the
        ' remaining rows.
        Dim Spot As Integer = Rest.Count
        If Not String.IsNullOrEmpty(Before) Then
            For I As Integer = 0 To Rest.Count - 1
                If String.Equals(TryCast(Rest(I).Tag, String), Before, StringComparison.OrdinalIgnoreCase) Then Spot = I : Exit For
            Next
        End If
        ' Files cannot go above leading folders: with remaining rows dirA, dirB, f1, f2 and Before
        ' dirA, Spot 0 is raised to 2, so moved rows land between dirB and f1.
        Dim Folders As Integer = 0
        Do While Folders < Rest.Count AndAlso Directory.Exists(If(TryCast(Rest(Folders).Tag, String), ""))
            Folders += 1
        Loop
        If Spot < Folders Then Spot = Folders
        Rest.InsertRange(Spot, Moving)
        List.BeginUpdate()
        Try
            ' The selection is captured before Clear because clearing drops it; the same item
            ' objects are re-added and reselected.
            Dim Selected As New HashSet(Of ListViewItem)(List.SelectedItems.Cast(Of ListViewItem)())
            List.Items.Clear()
            List.Items.AddRange(Rest.ToArray())
            For Each R As ListViewItem In Selected
                R.Selected = True
            Next
        Finally
            List.EndUpdate()
        End Try
        ' The order is rebuilt from the rows just laid out, then saved when settings exist.
        Arrange(ListedNames())
        If Settings IsNot Nothing Then Settings.SetOrder(Arranged) : Recorded(Settings.Save())
    End Sub

    ''' <summary>
    ''' Dragging a selected row carries the whole selection; dragging an unselected row carries only
    ''' that row.
    ''' </summary>
    Private Sub List_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles List.ItemDrag
        If CurrentFolder Is Nothing Then Return
        If e.Button <> MouseButtons.Left Then Return
        Dim Grabbed As ListViewItem = TryCast(e.Item, ListViewItem)
        Dim Moving As New List(Of ListViewItem)
        If Grabbed IsNot Nothing AndAlso Grabbed.Selected Then
            Moving.AddRange(List.SelectedItems.Cast(Of ListViewItem)())
        ElseIf Grabbed IsNot Nothing Then
            Moving.Add(Grabbed)
        End If
        Dim Paths As List(Of String) = Moving.Select(Function(R) TryCast(R.Tag, String)).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList()
        ' In a sorted album listing, the current displayed order becomes the manual order and
        ' sorting is turned off before the drag, so a drop can reorder the rows.
        If PlainFiles() AndAlso SortKey <> NoSort AndAlso IsAlbumListing() Then LeaveSortForDragging()
        ' Lifting tells Rearranging that the drag started here; Handover.Begin returns once the
        ' drag ends, and Finally clears the flag even if it throws.
        Lifting = True
        Try
            Handover.Begin(List, Handover.OfFiles(Paths, CurrentFolder.FullName, AddressOf RefreshView), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link)
        Finally
            Lifting = False
            HideRule()
            ' Under Mono the drag takes the button's release, so the list's Rows would keep the press
            ' and, at the next one on empty space, start renaming the pressed row, which the drop's
            ' refresh may have taken out of the list (index -1): the release is told to them here.
            List.Rows?.GetType().GetMethod("ResetMouseState", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(List.Rows, Nothing)
        End Try
    End Sub

    Private Function IsAlbumListing() As Boolean
        ' True when at least two non-folder entries are of the music kind.
        Return ListedPaths.Where(Function(P) Not Directory.Exists(P) AndAlso FileKinds.KindOf(P, False) = FileKind.Music).Count >= 2
    End Function

    Private Sub LeaveSortForDragging()
        ' The displayed file order is captured before the sort key is cleared, so the rows keep
        ' their places once unsorted.
        Arrange(ListedNames())
        SortKey = NoSort : SortAscending = True
        If Settings IsNot Nothing Then Settings.SetOrder(Arranged) : Settings.SetSort(SortKey, SortAscending) : Recorded(Settings.Save())
        ShowSortIndicator()
    End Sub

    ''' <summary>
    ''' A drag counts as reordering only when it started in this list over plain files and the
    ''' selection includes a file. While sorted, it also needs a selection, a row under the pointer
    ''' and no Control key. While unsorted, empty space counts, meaning the end of the list.
    ''' Otherwise the row under the pointer must be a file.
    ''' </summary>
    Private Function Rearranging(ByVal e As System.Windows.Forms.DragEventArgs) As Boolean
        If Not Lifting OrElse Not PlainFiles() Then Return False
        Dim Over As ListViewItem = RowAt(e)
        Dim Grabbed As List(Of ListViewItem) = List.SelectedItems.Cast(Of ListViewItem)().ToList()
        If Grabbed.Count > 0 AndAlso Not Grabbed.Any(Function(R) IsFile(R)) Then Return False
        If SortKey <> NoSort Then
            If Grabbed.Count = 0 OrElse Over Is Nothing OrElse (DropSite.HeldKeys.Invoke() And Keys.Control) = Keys.Control Then Return False
        Else
            If Over Is Nothing Then Return True
        End If
        Return IsFile(Over)
    End Function

    ''' <summary>
    ''' The file test checks the disk: a row is a file when its tag is non-empty and no directory
    ''' exists at that path.
    ''' </summary>
    Private Shared Function IsFile(ByVal Row As ListViewItem) As Boolean
        If Row Is Nothing Then Return False
        Dim Path As String = TryCast(Row.Tag, String)
        Return Path <> "" AndAlso Not Directory.Exists(Path)
    End Function

    ''' <summary>
    ''' Replays the reorder on names alone and reports whether it changes anything. For listed a, b,
    ''' c, moving c before a gives c, a, b and returns True; moving b before c gives a, b, c and
    ''' returns False.
    ''' </summary>
    Private Function WouldMove(ByVal Moving As IList(Of String), ByVal Before As String) As Boolean
        Dim Named As List(Of String) = ListedNames()
        Dim Names As New HashSet(Of String)(Moving.Select(Function(P) Path.GetFileName(P)), StringComparer.OrdinalIgnoreCase)
        If Names.Count = 0 Then Return False
        Dim Rest As List(Of String) = Named.Where(Function(N) Not Names.Contains(N)).ToList()
        Dim Spot As Integer = Rest.Count
        Dim Edge As String = If(String.IsNullOrEmpty(Before), "", Path.GetFileName(Before))
        If Edge <> "" AndAlso Names.Contains(Edge) Then Return False
        If Edge <> "" Then
            Dim At As Integer = Rest.FindIndex(Function(N) N = Edge)
            If At >= 0 Then Spot = At
        End If
        ' Moved names go back in their listed order, not the order they were passed in.
        Rest.InsertRange(Spot, Named.Where(Function(N) Names.Contains(N)))
        Return Not Rest.SequenceEqual(Named, StringComparer.OrdinalIgnoreCase)
    End Function

    Protected Overrides Sub Extras_For(ByVal Laid As Menu_Basic, ByVal Paths As IList(Of String))
        ' Errors while offering numbering are swallowed, so the rest of the menu is still built.
        Try : OfferNumbering(Laid, Paths) : Catch : End Try
    End Sub

    Private Sub OfferNumbering(ByVal Laid As Menu_Basic, ByVal Chosen As IList(Of String))
        ' Offered only for plain files and only when _MailRoot is empty.
        If _MailRoot <> "" OrElse Not PlainFiles() Then Return
        If CurrentFolder Is Nothing OrElse Chosen Is Nothing OrElse Chosen.Count = 0 OrElse List Is Nothing Then Return
        SequenceRename.Offer(Laid, ListedPaths, Chosen, Onscreen, AddressOf RefreshView, AddressOf Renumbered_)
    End Sub

    Private Sub Renumbered_(ByVal Map As IReadOnlyDictionary(Of String, String))
        If CurrentFolder IsNot Nothing Then Renumbered(CurrentFolder.FullName, Map)
    End Sub

    ''' <summary>
    ''' Copies Listing under the lock, then updates every open view of the same folder, compared
    ''' ignoring case and trailing separators; a failure in one view does not stop the others.
    ''' </summary>
    Friend Shared Sub Renumbered(ByVal FolderPath As String, ByVal Map As IReadOnlyDictionary(Of String, String))
        If String.IsNullOrEmpty(FolderPath) OrElse Map Is Nothing OrElse Map.Count = 0 Then Return
        Dim Open As List(Of Document_Folder)
        SyncLock Listing : Open = Listing.ToList() : End SyncLock
        For Each Doc As Document_Folder In Open
            Try
                If Doc.CurrentFolder Is Nothing OrElse Doc.List Is Nothing Then Continue For
                If Not String.Equals(Doc.CurrentFolder.FullName.TrimEnd(Path.DirectorySeparatorChar), FolderPath.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then Continue For
                Doc.FollowNames(Map)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Row tags take the new full paths. The map is then reduced to file names, so entries in the
    ''' saved order are renamed in place: a map from one path ending in 01 a.mp3 to one ending in 02
    ''' a.mp3 turns the ranked name 01 a.mp3 into 02 a.mp3 and keeps its position.
    ''' </summary>
    Private Sub FollowNames(ByVal Map As IReadOnlyDictionary(Of String, String))
        For Each R As ListViewItem In List.Items
            Dim Path As String = TryCast(R.Tag, String)
            Dim [New] As String = Nothing
            If Path <> "" AndAlso Map.TryGetValue(Path, [New]) Then R.Tag = [New]
        Next
        Dim Remaps As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Pair As KeyValuePair(Of String, String) In Map
            Remaps(Path.GetFileName(Pair.Key)) = Path.GetFileName(Pair.Value)
        Next
        ' The order is rebuilt and saved only when some arranged name was actually renamed.
        If Arranged.Any(Function(N) Remaps.ContainsKey(N)) Then
            Arrange(Arranged.Select(Function(N) If(Remaps.ContainsKey(N), Remaps(N), N)).ToList())
            If Settings IsNot Nothing Then Settings.SetOrder(Arranged) : Recorded(Settings.Save())
        End If
    End Sub
End Class
