' A file pane that lists the Recycle Bin's contents in place of a real folder, with one FileItem
' per bin entry. Rebuild repopulates the items in the current sort order and records each entry by
' path in Deleted, which Chosen later uses to turn selected controls back into bin entries.
' Context menus offer restore and permanent deletion for the selection, or restore and vaporize
' for the whole bin. Each action awaits its RecycleBin call and then rebuilds; restores also
' rebuild every launcher pane on the enclosing Desktop_General.
Imports System.IO
Imports FenreVel

Public Class RecycleViewer : Inherits FileViewer

    ''' <summary>
    ''' Maps each listed item's path, ignoring case, to its bin entry. Rebuild fills it and Chosen
    ''' reads it, so an item with no entry here can never be restored or deleted.
    ''' </summary>
    Private ReadOnly Deleted As New Dictionary(Of String, RecycleBin.Entry)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Blocks a second DeleteSelected while an awaited permanent delete is still running; it is set
    ''' before the await and cleared in Finally.
    ''' </summary>
    Private Vaporizing As Boolean = False

    Protected Overrides ReadOnly Property ShowsDownloadProgress As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HelpTopic As String
        Get
            Return "Documents/02.Launchers#ThisPCAndTheRecycleBin"
        End Get
    End Property

    Public Sub New()
        OpenOnDoubleClick = False
    End Sub

    Public Overrides ReadOnly Property FolderPath As String
        Get
            ' A pseudo path marking this pane as the bin view rather than a directory on disk.
            Return "::RecycleBin"
        End Get
    End Property

    Public Overrides Function Accepts(Entry As FileSystemInfo) As Boolean
        Return Entry IsNot Nothing
    End Function

    Public Overrides ReadOnly Property CanMoveItems As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Branches As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub Rebuild()

        Using busy As New Busy(False)
            Restarting()
            SuspendLayout()
            ClearItems()
            ' Cleared together with the items so that Chosen cannot return entries from an earlier
            ' listing.
            Deleted.Clear()
            Pending = False

            FlowDirection = If(FlowsDown(ViewMode), FlowDirection.TopDown, FlowDirection.LeftToRight)
            WrapContents = True

            Dim Kind = LayoutForView()
            For Each Gone In Sorted(RecycleBin.Items)
                ' An entry whose item cannot be built is skipped silently.
                Try
                    Dim Control As New FileItem(Gone.Path)
                    Control.Title = Gone.Name
                    AddItem(Control).LayoutMode = Kind
                    ' Written only after AddItem succeeds, so failed entries get no mapping. Two
                    ' entries with the same path keep only the later one.
                    Deleted(Gone.Path) = Gone
                Catch ex As Exception
                End Try
            Next

            ResumeLayout()
        End Using
    End Sub

    Private Function Sorted(All As List(Of RecycleBin.Entry)) As IEnumerable(Of RecycleBin.Entry)
        ' Picks the sort key from SortBy; any other value sorts by display name.
        Select Case SortBy
            Case PaneSort.Kind : Return Ordered(All, Function(E) KindOfEntry(E))
            Case PaneSort.Modified : Return Ordered(All, Function(E) SafeWriteTime(E.Path))
            Case PaneSort.Size : Return Ordered(All, Function(E) SafeLength(E.Path))
            Case Else : Return Ordered(All, Function(E) E.Name)
        End Select
    End Function

    Private Function Ordered(Of TKey)(All As List(Of RecycleBin.Entry), _
                                      Key As Func(Of RecycleBin.Entry, TKey)) _
                                      As IEnumerable(Of RecycleBin.Entry)
        ' Ties always fall back to ascending name, even in a descending sort. For example, two
        ' 100-byte entries "b" and "a" sorted by size descending come out as "a" then "b".
        If SortDescending Then
            Return All.OrderByDescending(Key).ThenBy(Function(E) E.Name)
        Else
            Return All.OrderBy(Key).ThenBy(Function(E) E.Name)
        End If
    End Function

    Private Shared Function KindOfEntry(Gone As RecycleBin.Entry) As String
        Try
            ' An empty kind on failure makes such entries sort first when ascending.
            Return FileKinds.KindOf(Gone.Name, Directory.Exists(Gone.Path)).ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function SafeWriteTime(Path As String) As DateTime
        Try
            Return New FileInfo(Path).LastWriteTime
        Catch ex As Exception
            ' Nothing here is DateTime.MinValue, so entries that cannot be read sort as the
            ' oldest.
            Return Nothing
        End Try
    End Function

    Private Shared Function SafeLength(Path As String) As Long
        Try
            Return New FileInfo(Path).Length
        Catch ex As Exception
            ' FileInfo.Length throws for folders and missing paths, so these get -1 and sort
            ' before zero-length files when ascending.
            Return -1
        End Try
    End Function


    Private Function Chosen() As List(Of RecycleBin.Entry)
        Dim Out As New List(Of RecycleBin.Entry)
        ' Only selected controls whose ItemPath is in Deleted make it into the result.
        For Each Item In From X In Controls.OfType(Of FileItemControl)() Where X.Selected
            Dim Gone As RecycleBin.Entry = Nothing
            If Item.Item IsNot Nothing AndAlso Deleted.TryGetValue(Item.Item.ItemPath, Gone) Then Out.Add(Gone)
        Next
        Return Out
    End Function

    Private Function OwnerHandle() As IntPtr
        Try
            ' FindForm returns Nothing when the pane is not on a form. The exception is caught and
            ' the zero handle is used instead.
            Return FindForm.Handle
        Catch ex As Exception
            Return IntPtr.Zero
        End Try
    End Function

    Public Sub ClearEverything()
        Dim All = RecycleBin.Items

        If All.Count = 0 Then
            SuperMessages.MsgBox("The Recycle Bin is already empty.", "Vaporize All",
                                 MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If SuperMessages.AskBox("Permanently delete all " & All.Count.ToString & _
                                " items?" & vbCrLf & vbCrLf & "This cannot be undone.", _
                                "Vaporize All", MessageBoxIcon.Warning) Then
            ' Only this pane is rebuilt afterward; RefreshEverything is not called here.
            RecycleBin.ClearAll(OwnerHandle)
            Rebuild()
        End If
    End Sub

    Public Overrides Function ItemMenuFor(Clicked As FileItemControl) As ContextMenuStrip
        If Clicked Is Nothing Then Return Nothing

        ' Right-clicking an unselected item replaces the selection with that item alone.
        ' Right-clicking a selected item keeps the whole multi-selection.
        If Not Clicked.Selected Then
            For Each X In Controls.OfType(Of FileItemControl)() : X.Selected = False : Next
            Clicked.Selected = True
        End If

        Dim Plural = Chosen.Count > 1
        ' Chosen rescans the controls on each call, so this is a second scan that checks the
        ' selection actually maps to bin entries.
        If Chosen.Count = 0 Then Return Nothing

        Dim Menu As New ContextMenuStrip

        Dim Restore As New ToolStripMenuItem("Restore")
        Restore.ToolTipText = If(Plural, "Put these back where they were deleted from.",
                                 "Put this back where it was deleted from.")
        AddHandler Restore.Click, Sub() RestoreSelected()
        Menu.Items.Add(Restore)

        Menu.Items.Add(New ToolStripSeparator)

        Dim Delete As New ToolStripMenuItem("Delete")
        Delete.ToolTipText = If(Plural, "Delete these for good. They cannot be restored afterward.",
                                "Delete this for good. It cannot be restored afterward.")
        AddHandler Delete.Click, Sub() DeleteSelected()
        Menu.Items.Add(Delete)

        Return Menu
    End Function

    Public Overrides Function BlankMenu() As ContextMenuStrip
        Dim Menu As New ContextMenuStrip

        Dim Everything As New ToolStripMenuItem("Restore All")
        AddHandler Everything.Click, Sub() RestoreEverything()
        Menu.Items.Add(Everything)

        Dim Clear As New ToolStripMenuItem("Vaporize All")
        AddHandler Clear.Click, Sub() ClearEverything()
        Menu.Items.Add(Clear)

        Return Menu
    End Function

    Public Overrides Function CanDeleteSelected() As Boolean
        Try
            ' Any failure while scanning the controls is reported as nothing to delete.
            Return Chosen.Count > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub RefreshEverything()
        Rebuild()

        ' Returns after rebuilding only this pane when it is not inside a Desktop_General.
        Dim Desktop = TryCast(FindDesktop, Desktop_General)
        If Desktop Is Nothing Then Return
        For Each Pane In Desktop.LauncherPanes
            If Pane IsNot Nothing Then Pane.Rebuild()
        Next
    End Sub

    Private Function FindDesktop() As Control
        ' Walks up the parent chain and returns the nearest Desktop_General ancestor.
        Dim C = Parent
        Do While C IsNot Nothing
            If TypeOf C Is Desktop_General Then Return C
            C = C.Parent
        Loop
        Return Nothing
    End Function

    Public Async Sub RestoreSelected()
        Dim Gone = Chosen()
        If Gone.Count = 0 Then
            SuperMessages.MsgBox("Select something to restore first.", "Restore",
                                 MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' RefreshEverything runs only after the restore finishes, so the rebuilt listings reflect
        ' its result.
        Await RecycleBin.Restore(Gone, OwnerHandle)
        RefreshEverything()
    End Sub

    Public Async Sub RestoreEverything()
        Dim All = RecycleBin.Items
        If All.Count = 0 Then Return

        If Not SuperMessages.AskBox("Put all " & All.Count.ToString & _
                                    " items back where they came from?", _
                                    "Restore All", MessageBoxIcon.Question) Then Return

        ' Restores everything without checking Chosen, then refreshes every pane just as a
        ' selected restore does.
        Await RecycleBin.RestoreAll(OwnerHandle)
        RefreshEverything()
    End Sub

    Public Overrides Async Sub DeleteSelected()

        Dim Gone = Chosen()
        ' Also returns quietly, with no message, while an earlier permanent delete is still in
        ' progress.
        If Gone.Count = 0 OrElse Vaporizing Then Return

        ' One entry named a.txt shows as "a.txt" in quotes; three entries show as 3 items.
        Dim What = If(Gone.Count = 1, """" & Gone(0).Name & """",
                      Gone.Count.ToString & " items")

        If Not SuperMessages.AskBox("Permanently delete " & What & "?" & vbCrLf & vbCrLf & _
                                    "This cannot be undone.", "Delete", MessageBoxIcon.Warning) Then Return

        Vaporizing = True
        Try
            Await RecycleBin.DeletePermanently(Gone, OwnerHandle)
            ' Rebuild is skipped if the delete throws, but Finally still clears Vaporizing so
            ' later deletes are not blocked.
            Rebuild()
        Finally
            Vaporizing = False
        End Try
    End Sub

End Class
