' Shows a music library folder as a document with two interchangeable displays: a chart of nested
' nodes and a virtual list of tracks that can appear as a names list, a detail grid or cover
' icons. LoadDocument reads the library on a worker thread into a Contents snapshot, sorts it,
' builds the columns and the chart, then starts a background sync; a change notice from that sync
' comes back through OnLibraryUpdated into LibraryChanged, which reads the library again. Opening
' is bumped on each load and on disposal, so awaited work that finds a different value discards
' its result. Generation is bumped on each list relayout, so queued column reads and cover fetches
' for the old layout drop out. Entries always holds what the list shows: either Ordered, the whole
' library, or a search result.
Imports System.Collections.Concurrent
Imports FenreVel

<OpensFolders>
Public Class Document_Library : Inherits Document_Base

    Private Bar As Panel
    Private Heading As Label
    Private Views As MenuStrip
    Private ReadOnly ViewMenu As New ToolStripMenuItem("View")
    Private WithEvents Search As TextBox
    ''' <summary>
    ''' Debounces the search box: each keystroke restarts this timer, so Find runs once, 300 ms
    ''' after the last change.
    ''' </summary>
    Private WithEvents Pause As New Timer With {.Interval = 300}
    ''' <summary>
    ''' Coalesces repaints: cover and column-value arrivals only start this timer if it is idle, so
    ''' a burst of arrivals yields one Invalidate after 120 ms.
    ''' </summary>
    Private WithEvents Mending As New Timer With {.Interval = 120}
    ''' <summary>
    ''' Sweeps Pending cover requests older than Patience, so albums whose covers never arrived can
    ''' be asked for again.
    ''' </summary>
    Private WithEvents Retry As New Timer With {.Interval = 4300}
    Private WithEvents Tracks As NoticingList
    Private WithEvents TrackBand As ListBand
    Private Plate As Panel
    Private WithEvents Chart As OrgChart
    ''' <summary>
    ''' Chart model built from the current Data by MakeCharts; Nothing until the first successful
    ''' load.
    ''' </summary>
    Private Charts As LibraryChart = Nothing
    ''' <summary>
    ''' Cover images for the icon views; after PutAway, index 0 is the placeholder and each album
    ''' picture follows at the index recorded in Slots.
    ''' </summary>
    Private ReadOnly Covers As New ImageList
    Private Book As MusicLibrary = Nothing
    Private Root As String = ""
    Private Searching As Boolean = False
    Private Data As Contents = Nothing
    ''' <summary>
    ''' True from the start of LoadDocument until its result is applied or it fails; sorting,
    ''' searching, column toggles and reloads all refuse to run while it is set.
    ''' </summary>
    Private Loading As Boolean = False
    ''' <summary>
    ''' Load token: LoadDocument and Dispose increment it, and every awaited or background
    ''' continuation captures it first and gives up if it has changed.
    ''' </summary>
    Private Opening As Integer = 0
    ''' <summary>
    ''' Every library row in the current sort order; Entries points at this same list whenever no
    ''' search is active.
    ''' </summary>
    Private Ordered As New List(Of Entry)

    ''' <summary>
    ''' Default sort key; Sorted treats the row order Reading returns as already ordered by this key
    ''' and only reverses it for descending.
    ''' </summary>
    Private Const ArtistKey As String = "AlbumArtist"

    ''' <summary>
    ''' Display styles; the menu is built from an explicit array in this same order, and each item's
    ''' Tag holds the boxed value that Styled compares with _Style.
    ''' </summary>
    Private Enum ListStyle
        Chart
        Names
        Details
        ExtraLarge
        Large
        Medium
    End Enum

    ''' <summary>
    ''' Lets the host decide whether a folder opens as a library document, deferring entirely to
    ''' Libraries.IsRoot.
    ''' </summary>
    Public Shared Function ClaimsFolder(FullPath As String) As Boolean
        Return Libraries.IsRoot(FullPath)
    End Function

    ''' <summary>
    ''' Adds the launcher, loudness and scan commands on top of the commands the base document
    ''' declares.
    ''' </summary>
    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        LauncherCommands.Add_To(Declared, Nothing)
        Document_Audio.Add_Loudness_Commands(Declared, True, Nothing)
        ScanDialog.Add_To(Declared)
    End Sub

    ''' <summary>
    ''' Creates and arranges every control; it runs from BuiltDisplay and must run before anything
    ''' that touches Tracks, Chart, Heading or Search.
    ''' </summary>
    Private Sub Furnish()
        Bar = New Panel
        Heading = New Label
        Views = New MenuStrip
        Search = New TextBox
        Tracks = New NoticingList
        Chart = New OrgChart
        Plate = New Panel

        With Heading
            .Dock = DockStyle.Left
            .AutoSize = True
            .TextAlign = ContentAlignment.MiddleLeft
            .Padding = New Padding(8, 0, 0, 0)
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
            .ForeColor = Color.DimGray
            .Text = "Library"
        End With

        With Views
            .Dock = DockStyle.Left
            .AutoSize = False
            .Width = 52
            .GripStyle = ToolStripGripStyle.Hidden
            .BackColor = Color.White
            .Font = New Font("Segoe UI", 9)
            .Padding = New Padding(0)
            .Items.Add(ViewMenu)
        End With

        ' One menu item per style; the loop value is copied into Style so each click handler
        ' captures its own style rather than the loop variable.
        For Each S In {ListStyle.Chart, ListStyle.Names, ListStyle.Details, ListStyle.ExtraLarge, ListStyle.Large, ListStyle.Medium}
            Dim Style = S
            Dim Choice As New ToolStripMenuItem(Worded(Style))
            ' The boxed enum lets Styled re-check items by comparing CInt(Tag) with _Style.
            Choice.Tag = CObj(Style)
            Choice.Checked = (Style = _Style)
            AddHandler Choice.Click, Sub() UseStyle(Style)
            ViewMenu.DropDownItems.Add(Choice)
        Next

        With Search
            .Dock = DockStyle.Right
            .Width = 240
            .Font = New Font("Segoe UI", 9)
        End With
        FenreVel.Net48.PlaceholderText(Search) = "Search titles, albums, artists, genres"

        ' Search docks right while Views and Heading dock left; WinForms lays out docked controls
        ' by z-order, so the order of these Add calls decides which left-docked control sits at
        ' the edge.
        With Bar
            .Dock = DockStyle.Top
            .Height = 28
            .BackColor = Color.White
            .Padding = New Padding(0, 2, 6, 2)
            .Controls.Add(Search)
            .Controls.Add(Views)
            .Controls.Add(Heading)
        End With

        ' Starts at 128 px with 32-bit colour so covers keep transparency; PutAway resizes it for
        ' each icon style.
        With Covers
            .ImageSize = New Size(128, 128)
            .ColorDepth = ColorDepth.Depth32Bit
        End With

        With Tracks
            .Dock = DockStyle.Fill
            .View = View.Details
            ' Rows are not stored in the control: RetrieveVirtualItem builds each one on demand
            ' from Entries, so VirtualListSize must always equal Entries.Count.
            .VirtualMode = True
            .FullRowSelect = True
            .HideSelection = False
            .MultiSelect = True
            .BorderStyle = BorderStyle.None
            .BackColor = Color.White
            .Font = New Font("Segoe UI", 9)
        End With

        TrackColumns()
        ' While TrackBand reports Active, the selection handlers stay silent and one notice is
        ' raised from its Finished event instead.
        TrackBand = ListBand.Attach(Tracks)

        With Chart
            .Dock = DockStyle.Fill
            .BackColor = Color.White
        End With

        With Plate
            .Dock = DockStyle.Fill
            .Controls.Add(Tracks)
            .Controls.Add(Chart)
        End With

        ' Exactly one of the list and the chart is visible; the chart is the starting style.
        Tracks.Visible = (_Style <> ListStyle.Chart)
        Chart.Visible = (_Style = ListStyle.Chart)
    End Sub

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    ''' <summary>
    ''' Builds the controls and hands back Plate, which hosts both the list and the chart.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Control
        Furnish()
        Return Plate
    End Function

    ''' <summary>
    ''' Reports the heading text, or an empty string before the controls exist.
    ''' </summary>
    Public ReadOnly Property HeadingSays As String
        Get
            Return If(Heading IsNot Nothing, Heading.Text, "")
        End Get
    End Property

    ''' <summary>
    ''' Incrementing Opening first makes any pending load, sort, reload or sync message see a stale
    ''' token and stop; the static Updated event is unhooked so the shared publisher no longer calls
    ''' into this document.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Opening += 1
            RemoveHandler LibraryLive.Updated, AddressOf OnLibraryUpdated
            Try
                ' Timers are stopped before disposal, and pending width changes are saved now
                ' because the Keep timer will not fire again; any failure here is ignored so base
                ' disposal still runs.
                Pause.Stop() : Mending.Stop() : Retry.Stop() : Keep.Stop()
                If Remembered IsNot Nothing Then Remembered.Save()
                Keep.Dispose() : Pause.Dispose() : Mending.Dispose() : Retry.Dispose() : Covers.Dispose()
            Catch Ex As Exception
            End Try
            ' Drops the snapshot, the column-value cache and both cover maps so nothing from this
            ' library outlives the document.
            Data = Nothing
            Heard.Clear()
            Ordered = New List(Of Entry)
            Entries = New List(Of Entry)
            Slots.Clear() : Pending.Clear()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public ReadOnly Property Library As MusicLibrary
        Get
            Return Book
        End Get
    End Property
    ''' <summary>
    ''' Sorting blocks a second SortBy while one is awaiting its background sort.
    ''' </summary>
    Private SortKey As String = ArtistKey, SortAscending As Boolean = True, Sorting As Boolean = False

    ''' <summary>
    ''' A column is either built-in, with Cell computing text straight from the track, or a folder
    ''' column with Made, whose values are read in the background; only Cell columns can be sorted,
    ''' and only they appear at the top level of the header menu.
    ''' </summary>
    Private NotInheritable Class LibColumn
        Public Key As String
        Public Caption As String
        Public Rank As Integer
        Public Align As HorizontalAlignment = HorizontalAlignment.Left
        Public Width As Integer = 120
        Public Cell As Func(Of LibraryTrack, String) = Nothing
        Public Made As FolderColumn = Nothing
    End Class

    ''' <summary>
    ''' Built once on first use and then shared by every library document.
    ''' </summary>
    Private Shared _Catalog As List(Of LibColumn) = Nothing
    ''' <summary>
    ''' Lists the built-in columns with fixed ranks, then adds each music folder column that has a
    ''' Reader and a key not already used, and orders all by Rank; for example Disc (rank 3) sorts
    ''' ahead of Track (rank 5), so Disc is the leftmost column when both are shown.
    ''' </summary>
    Private Shared Function Catalog() As List(Of LibColumn)
        If _Catalog IsNot Nothing Then Return _Catalog
        Dim List As New List(Of LibColumn)
        ' A track number of zero or less shows as an empty cell.
        List.Add(New LibColumn With {.Key = "Track", .Caption = "#", .Rank = 5, .Align = HorizontalAlignment.Right, .Width = 40,
            .Cell = Function(T) If(T.Number > 0, T.Number.ToString, "")})
        List.Add(New LibColumn With {.Key = "Title", .Caption = "Title", .Rank = 10, .Width = 280, .Cell = Function(T) T.Title})
        List.Add(New LibColumn With {.Key = "Album", .Caption = "Album", .Rank = 22, .Width = 200, .Cell = Function(T) T.Album})

        Dim ArtistNames As LibColumn = New LibColumn With {.Key = ArtistKey, .Caption = "Album Artist", .Rank = 24, .Width = 160, .Cell = Function(T) T.Artist}
        List.Add(ArtistNames)

        List.Add(New LibColumn With {.Key = "Genre", .Caption = "Genre", .Rank = 30, .Width = 110,
            .Cell = Function(T) T.Genre})
        List.Add(New LibColumn With {.Key = "Disc", .Caption = "Disc", .Rank = 3, .Align = HorizontalAlignment.Right, .Width = 45,
            .Cell = Function(T) If(T.Disc > 0, T.Disc.ToString, "")})
        List.Add(New LibColumn With {.Key = "Length", .Caption = "Length", .Rank = 200, .Align = HorizontalAlignment.Right, .Width = 60,
            .Cell = Function(T) Timed(T.Seconds)})
        List.Add(New LibColumn With {.Key = "Codec", .Caption = "Codec", .Rank = 205, .Width = 60,
            .Cell = Function(T) T.Codec})
        ' Keys compare case-insensitively, so a folder column keyed "title" is skipped because the
        ' built-in Title already exists.
        Dim Seen As New HashSet(Of String)(List.Select(Function(C) C.Key), StringComparer.OrdinalIgnoreCase)
        For Each E In FolderColumns.OfKind(FileKind.Music)
            If Not E.Reader Is Nothing AndAlso Not Seen.Contains(E.Key) Then
                Seen.Add(E.Key)
                List.Add(New LibColumn With {.Key = E.Key, .Caption = E.Caption, .Rank = E.Rank, .Align = E.Alignment, .Width = E.Width,
                    .Made = E})
            End If
        Next
        ' OrderBy is stable, so columns with equal Rank keep the order they were added in.
        _Catalog = List.OrderBy(Function(C) C.Rank).ToList
        Return _Catalog
    End Function

    ''' <summary>
    ''' Columns currently in the list in display order; item i of this list matches list column i
    ''' and sub-item i of every row.
    ''' </summary>
    Private Showing As New List(Of LibColumn)
    ''' <summary>
    ''' Default column set when the folder has no remembered choice or none of its keys still exist.
    ''' </summary>
    Private Shared ReadOnly Standard() As String = {"Track", "Title", "Album", ArtistKey, "Genre", "Length", "Codec"}

    ''' <summary>
    ''' Takes the remembered keys, or Standard when there are none, and keeps the catalog columns
    ''' they name, so the display order follows Rank rather than saved order; saved
    ''' {"Genre","Title"} yields Title (10) then Genre (30), and unknown keys are dropped.
    ''' </summary>
    Private Function Chosen_() As List(Of LibColumn)
        Dim Said As List(Of String) = If(Remembered Is Nothing, New List(Of String), Remembered.Columns())
        If Said.Count = 0 Then Said = Standard.ToList
        Dim Chose As List(Of LibColumn) = Catalog().Where(Function(C) Said.Contains(C.Key, StringComparer.OrdinalIgnoreCase)).ToList
        ' If every remembered key is unknown, falls back to the standard set instead of showing no
        ' columns.
        If Chose.Count = 0 Then Chose = Catalog().Where(Function(C) Standard.Contains(C.Key)).ToList
        Return Chose
    End Function

    ''' <summary>
    ''' Uses the folder's saved width for the column, treating a negative answer as no saved width
    ''' and using the catalog default.
    ''' </summary>
    Private Function WidthOf(Column As LibColumn) As Integer
        Dim Said = If(Remembered Is Nothing, -1, Remembered.Width(Column.Key))
        Return If(Said >= 0, Said, Column.Width)
    End Function

    ''' <summary>
    ''' Set while this code resizes columns itself, so ColumnWidthChanged does not save those widths
    ''' as the user's choice.
    ''' </summary>
    Private Building As Boolean = False
    ''' <summary>
    ''' Refills Showing only when it is empty, then drops the selection and row count before
    ''' replacing the columns; the rows come back on the next Show.
    ''' </summary>
    Private Sub TrackColumns()
        If Showing.Count = 0 Then Showing = Chosen_()
        Building = True
        Try
            Tracks.SelectedIndices.Clear()
            Tracks.VirtualListSize = 0
            Tracks.Columns.Clear()
            For Each C In Showing
                Tracks.Columns.Add(C.Caption, WidthOf(C), C.Align)
            Next
        Finally
            Building = False
        End Try
        ShowSortIndicator()
    End Sub

    ''' <summary>
    ''' Rebuilds the columns and reshows the same rows, carrying the selection when 1000 rows or
    ''' fewer are selected, so a large selection does not cost a scan.
    ''' </summary>
    Private Sub Relayout()
        Dim Chosen As List(Of Entry) = If(Tracks.SelectedIndices.Count <= 1000, ChosenEntries(), Nothing)
        Showing = Chosen_()
        TrackColumns()
        Show(Entries, Carry:=Chosen)
    End Sub

    ''' <summary>
    ''' Adds a column that is not shown or removes one that is, saves the choice at once, and
    ''' resorts by artist when the sort column disappears.
    ''' </summary>
    Private Sub ToggleColumn(Key As String)
        If Remembered Is Nothing OrElse Book Is Nothing OrElse Loading OrElse Data Is Nothing Then Exit Sub
        Dim Set_ = Showing.Select(Function(C) C.Key).ToList
        Dim At As Integer = Set_.FindIndex(Function(K) K.Equals(Key, StringComparison.OrdinalIgnoreCase))
        If At >= 0 Then
            ' Removing the last remaining column is refused so the grid always has at least one.
            If Set_.Count <= 1 Then Exit Sub
            Set_.RemoveAt(At)
        Else
            Set_.Add(Key)
        End If
        Remembered.SetColumns(Set_)
        Remembered.Save()
        If Not Set_.Contains(SortKey, StringComparer.OrdinalIgnoreCase) Then
            SortKey = ArtistKey : SortAscending = True
            ' Whole is True here, so sorting by artist just reuses the library row order; search
            ' results are left as they are and only Ordered changes.
            Ordered = Sorted(Data.Rows, SortKey, SortAscending, True)
            If Not Searching Then Entries = Ordered
        End If
        Relayout()
    End Sub

    ''' <summary>
    ''' Built-in columns go at the top level and folder columns into a submenu named after the music
    ''' kind; each item is checked when its key is in Showing and toggles that key when clicked.
    ''' </summary>
    Private Sub Tracks_HeaderMenuWanted(Where As Point) Handles Tracks.HeaderMenuWanted
        Dim Spec As New ContextMenuStrip
        Spec.Items.Add(New ToolStripLabel("Columns") With {.Font = New Font("Segoe UI", 9, FontStyle.Bold)})
        Spec.Items.Add(New ToolStripSeparator)
        Dim Extra As New ToolStripMenuItem(FolderColumns.KindName(FileKind.Music))
        For Each C In Catalog()
            Dim Key = C.Key
            Dim Choice As New ToolStripMenuItem(C.Caption) With {.Checked = Showing.Any(Function(S) S.Key.Equals(Key, StringComparison.OrdinalIgnoreCase))}
            AddHandler Choice.Click, Sub() ToggleColumn(Key)
            If C.Cell IsNot Nothing Then Spec.Items.Add(Choice) Else Extra.DropDownItems.Add(Choice)
        Next
        If Extra.DropDownItems.Count > 0 Then Spec.Items.Add(Extra)
        ' Disposal is posted with BeginInvoke so the menu is not disposed while its own Closed
        ' event is still running.
        AddHandler Spec.Closed, Sub() Tracks.BeginInvoke(New Action(Sub() Spec.Dispose()))
        Spec.Show(Where)
    End Sub

    ''' <summary>
    ''' Per-folder settings for column set and widths; Nothing until a load succeeds, which disables
    ''' column toggles and width saving.
    ''' </summary>
    Private Remembered As Folder_Settings = Nothing
    ''' <summary>
    ''' Debounces width saves: each width change restarts it, so dragging a divider writes the
    ''' settings once, 800 ms after the drag stops.
    ''' </summary>
    Private WithEvents Keep As New Timer With {.Interval = 800}
    ''' <summary>
    ''' Only widths in the detail grid are stored; widths set by code under Building and the names
    ''' view's single column are ignored.
    ''' </summary>
    Private Sub Tracks_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles Tracks.ColumnWidthChanged
        If Building OrElse Remembered Is Nothing OrElse _Style <> ListStyle.Details Then Exit Sub
        If e.ColumnIndex < 0 OrElse e.ColumnIndex >= Showing.Count Then Exit Sub
        Remembered.SetWidth(Showing(e.ColumnIndex).Key, Tracks.Columns(e.ColumnIndex).Width)
        Keep.Stop() : Keep.Start()
    End Sub

    Private Sub Keep_Tick(sender As Object, e As EventArgs) Handles Keep.Tick
        Keep.Stop()
        Try
            If Remembered IsNot Nothing Then Remembered.Save()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Built-in columns answer at once; folder columns look in the Heard cache under "key|path",
    ''' and on a miss queue at most one read per slot through Asking and show an empty cell until
    ''' the value arrives and Mending repaints.
    ''' </summary>
    Private Function CellText(Column As LibColumn, Track As LibraryTrack, Index As Integer) As String
        If Column.Cell IsNot Nothing Then Return Column.Cell(Track)
        Dim Slot As String = Column.Key & "|" & Track.Path
        Dim Value As String = Nothing
        If Heard.TryGetValue(Slot, Value) Then Return Value
        If Asking.TryAdd(Slot, 0) Then ReadLater(Column, Track.Path, Slot, Index)
        Return ""
    End Function

    ''' <summary>
    ''' Folder column values by "key|path", written by reader threads and read on the UI thread;
    ''' entries survive relayouts and are only cleared on disposal.
    ''' </summary>
    Private ReadOnly Heard As New ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Slots with a read queued or running; each is removed when its job ends, even if the job was
    ''' skipped, so a later paint can ask again.
    ''' </summary>
    Private ReadOnly Asking As New ConcurrentDictionary(Of String, Byte)
    Private ReadJobs As New ConcurrentQueue(Of Action)
    Private Readers As Integer = 0
    ''' <summary>
    ''' Queues a read that is skipped if the list was relaid out since (Generation changed) or the
    ''' row has drifted more than Reach rows from what is on screen; a failing reader stores an
    ''' empty value, so it is not retried while cached.
    ''' </summary>
    Private Sub ReadLater(Column As LibColumn, FullPath As String, Slot As String, Index As Integer)
        Dim Made As Integer = Generation
        ReadJobs.Enqueue(
            Sub()
                Try
                    If Made <> Generation OrElse Not Near(Index) Then Exit Sub
                    Dim Said As String = ""
                    Try
                        Said = If(Column.Made.Reader(FullPath), "")
                    Catch Ex As Exception
                        Said = ""
                    End Try
                    Heard(Slot) = Said
                    ' Posts to the UI thread to start Mending, so many arriving values repaint the
                    ' list once.
                    Ashore(Sub()
                               If IsDisposed OrElse Mending.Enabled Then Exit Sub
                               Mending.Start()
                           End Sub)
                Catch Ex As Exception
                Finally
                    Dim Gone As Byte = 0
                    Asking.TryRemove(Slot, Gone)
                End Try
            End Sub)
        ' At most two reader threads run: with two already running the count becomes 3, is taken
        ' back to 2, and the job waits in the queue for an existing worker.
        If Threading.Interlocked.Increment(Readers) <= 2 Then
            Dim Worker As New Threading.Thread(AddressOf ReadJobsThrough) With {.IsBackground = True, .Name = "Library column reader"}
            Worker.Start()
        Else
            Threading.Interlocked.Decrement(Readers)
        End If
    End Sub

    ''' <summary>
    ''' Drains the queue, gives back its reader slot in Finally, then looks again: a job queued
    ''' after the last empty dequeue but before the decrement may have found two readers and started
    ''' none, so this worker reclaims a slot and runs on.
    ''' </summary>
    Private Sub ReadJobsThrough()
        Try
            Dim Read As Action = Nothing
            While ReadJobs.TryDequeue(Read)
                Read()
            End While
        Finally
            Threading.Interlocked.Decrement(Readers)
        End Try
        If Not ReadJobs.IsEmpty Then
            If Threading.Interlocked.Increment(Readers) <= 2 Then
                ReadJobsThrough()
            Else
                Threading.Interlocked.Decrement(Readers)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Caption of the sort column plus direction, for example "Album Artist ascending"; an unknown
    ''' key is shown as the raw key.
    ''' </summary>
    Public ReadOnly Property OrderedBy As String
        Get
            Dim Col As LibColumn = Catalog().FirstOrDefault(Function(C) C.Key = SortKey)
            Return If(Col IsNot Nothing, Col.Caption, SortKey) & If(SortAscending, " ascending", " descending")
        End Get
    End Property

    Public ReadOnly Property ColumnsShown As List(Of String)
        Get
            Return Showing.Select(Function(C) C.Caption).ToList()
        End Get
    End Property

    Public Sub ToggleColumnKey(Key As String)
        ToggleColumn(Key)
    End Sub

    ''' <summary>
    ''' The clicked index refers to Showing, which matches the list columns one for one.
    ''' </summary>
    Private Sub Tracks_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles Tracks.ColumnClick
        SortBy(e.Column)
    End Sub

    ''' <summary>
    ''' Sorts off the UI thread and applies the result only if no load or disposal happened
    ''' meanwhile; while searching it orders just the current results and also resorts Ordered, so
    ''' leaving the search keeps the chosen order.
    ''' </summary>
    Public Async Sub SortBy(Column As Integer)
        ' Folder columns have no Cell and cannot be sorted, so clicking their header does nothing.
        If Tracks Is Nothing OrElse Sorting OrElse Book Is Nothing OrElse Loading OrElse Data Is Nothing OrElse Column < 0 OrElse Column >= Showing.Count OrElse Showing(Column).Cell Is Nothing Then Exit Sub
        Dim Key As String = Showing(Column).Key
        ' Clicking the current sort column flips direction; any other column starts ascending, so
        ' clicking Title twice gives ascending then descending.
        Dim Ascending As Boolean = If(Key = SortKey, Not SortAscending, True)
        Dim Mine As Integer = Opening
        Sorting = True
        Using New Busy(True)
            Try
                Dim WasSearching As Boolean = Searching
                Dim Rows As List(Of Entry) = If(WasSearching, Entries, Data.Rows)
                ' Whole is False for search results because they are not in library order, so the
                ' artist shortcut must not be used on them.
                Dim Laid As List(Of Entry) = Await Task.Run(Function() Sorted(Rows, Key, Ascending, Not WasSearching))
                If Mine <> Opening OrElse IsDisposed Then Exit Sub
                SortKey = Key
                SortAscending = Ascending
                ShowSortIndicator()
                ' Searching is read again after the await because the search may have started or
                ' ended while the sort ran.
                If Searching Then
                    FindingsOrdered = True
                    ShowSortIndicator()
                    Show(Laid, True)
                    Ordered = Sorted(Data.Rows, Key, Ascending, True)
                Else
                    Ordered = Laid
                    Rearrange(True)
                End If
            Catch Ex As Exception
            Finally
                Sorting = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' False right after a search, so no arrow shows over results in the order the search returned;
    ''' set once the user sorts those results.
    ''' </summary>
    Private FindingsOrdered As Boolean = False
    ''' <summary>
    ''' Appends "  ^" or "  v" to the sort column's caption in the detail grid only; the loop stops
    ''' at the shorter of the two column lists in case they differ in length.
    ''' </summary>
    Private Sub ShowSortIndicator()
        If Tracks Is Nothing OrElse _Style <> ListStyle.Details Then Exit Sub
        For C As Integer = 0 To Math.Min(Tracks.Columns.Count, Showing.Count) - 1
            Dim Said As Boolean = (Showing(C).Key = SortKey) AndAlso (Not Searching OrElse FindingsOrdered)
            Try
                Tracks.Columns(C).Text = Showing(C).Caption & If(Said, If(SortAscending, "  ^", "  v"), "")
            Catch Ex As InvalidOperationException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns a new list; the artist key over the whole library reuses the incoming order
    ''' (reversed for descending), text keys compare ordinal and case-insensitive, numeric keys by
    ''' value, and any other key, including folder columns, falls back to artist; OrderBy is stable,
    ''' so ties keep their incoming order.
    ''' </summary>
    Private Shared Function Sorted(Rows As List(Of Entry), Key As String, Ascending As Boolean, Optional Whole As Boolean = False) As List(Of Entry)
        Dim How As StringComparer = StringComparer.OrdinalIgnoreCase
        If Whole AndAlso Key = ArtistKey Then Return If(Ascending, Rows.ToList, Rows.AsEnumerable.Reverse.ToList)
        Dim Slice As IEnumerable(Of Entry)
        Select Case Key
            ' Numeric keys sort by value, so track 10 comes after track 9 rather than after track
            ' 1.
            Case "Track" : Slice = Ordering(Rows, Function(E) E.Track.Number, Ascending)
            Case "Disc" : Slice = Ordering(Rows, Function(E) E.Track.Disc, Ascending)
            Case "Title" : Slice = Ordering(Rows, Function(E) E.Track.Title, How, Ascending)
            Case "Album" : Slice = Ordering(Rows, Function(E) E.Track.Album, How, Ascending)
            Case "Length" : Slice = Ordering(Rows, Function(E) E.Track.Seconds, Ascending)
            Case "Genre" : Slice = Ordering(Rows, Function(E) E.Track.Genre, How, Ascending)
            Case "Codec" : Slice = Ordering(Rows, Function(E) E.Track.Codec, How, Ascending)
            Case Else : Slice = Ordering(Rows, Function(E) E.Track.Artist, How, Ascending)
        End Select
        Return Slice.ToList
    End Function

    ''' <summary>
    ''' Orders by a key with its default comparer, ascending or descending.
    ''' </summary>
    Private Shared Function Ordering(Of K)(Rows As List(Of Entry), Key As Func(Of Entry, K), Ascending As Boolean) As IEnumerable(Of Entry)
        Return If(Ascending, Rows.OrderBy(Key), Rows.OrderByDescending(Key))
    End Function

    ''' <summary>
    ''' Orders by a key with a given comparer, used for the case-insensitive text columns.
    ''' </summary>
    Private Shared Function Ordering(Of K)(Rows As List(Of Entry), Key As Func(Of Entry, K), How As IComparer(Of K), Ascending As Boolean) As IEnumerable(Of Entry)
        Return If(Ascending, Rows.OrderBy(Key, How), Rows.OrderByDescending(Key, How))
    End Function

    ''' <summary>
    ''' Rows are compared by reference, since no Equals is shown; Data.Rows and Ordered share the
    ''' same objects so a selection survives re-sorting, while search results are new objects and
    ''' reload carry-over goes by track Id instead.
    ''' </summary>
    Private NotInheritable Class Entry
        Public Track As LibraryTrack
    End Class

    ''' <summary>
    ''' Snapshot produced by one read: the tracks, one Entry per track, albums by id for cover
    ''' lookup, and the counts line shown in the heading.
    ''' </summary>
    Private NotInheritable Class Contents
        Public Tracks As List(Of LibraryTrack)
        Public Rows As List(Of Entry)
        Public Albums As Dictionary(Of Long, LibraryAlbum)
        Public Counted As String = ""
    End Class

    ''' <summary>
    ''' Opens its own MusicLibrary at the same location, copies ViewedFrom, reads every track, the
    ''' three counts and the albums from Albums(0), and disposes it before returning; a later album
    ''' with the same id replaces an earlier one.
    ''' </summary>
    Private Shared Function Reading(Asked As MusicLibrary) As Contents
        Dim Giving As Contents
        Using Read As New MusicLibrary(Asked.Location, False)
            Read.ViewedFrom = Asked.ViewedFrom
            Giving = New Contents With {.Tracks = Read.AllTracks(), .Albums = New Dictionary(Of Long, LibraryAlbum)}
            Giving.Counted = Read.Count("Artists") & " artists, " & Read.Count("Albums") & " albums, " & Read.Count("Tracks") & " tracks"
            Giving.Rows = Giving.Tracks.Select(Function(T) New Entry With {.Track = T}).ToList
            For Each A In Read.Albums(0)
                Giving.Albums(A.Id) = A
            Next
        End Using
        Return Giving
    End Function

    ''' <summary>
    ''' Refreshes after the library on disk changed: calls from other threads are posted to the UI
    ''' thread, and the read and sort run on a worker with the sort settings captured beforehand.
    ''' </summary>
    Private Async Sub LibraryChanged()
        Try
            If IsDisposed OrElse Heading Is Nothing OrElse Heading.IsDisposed Then Exit Sub
            If Heading.InvokeRequired Then
                Heading.BeginInvoke(New Action(Sub() LibraryChanged()))
                Exit Sub
            End If
            If Book Is Nothing OrElse Loading Then Exit Sub
            ' Changes that arrive during a reload set Again, so any number of them collapse into
            ' exactly one more reload afterwards.
            If Reloading Then
                Again = True
                Exit Sub
            End If
        Catch Ex As Exception
            Exit Sub
        End Try
        Try
            Reloading = True
            Dim Mine As Integer = Opening
            Dim Asked As MusicLibrary = Book
            Dim Read As Contents = Nothing
            Dim Laid As List(Of Entry) = Nothing
            Dim Key As String = SortKey
            Dim Ascending As Boolean = SortAscending
            Await Task.Run(Sub()
                               Read = Reading(Asked)
                               Laid = Sorted(Read.Rows, Key, Ascending, True)
                           End Sub)
            If Mine <> Opening OrElse IsDisposed Then Exit Sub
            ' Selection is kept by track Id because the fresh snapshot has new Entry objects.
            Dim Picked As New HashSet(Of Long)(If(Data IsNot Nothing, ChosenTracks().Select(Function(T) T.Id).ToList, New List(Of Long)))
            Dim Full As List(Of String) = Chart.OpenChain.Select(Function(N) N.Caption).ToList
            Dim Lead As LibraryTrack = LibraryChart.TrackOf(Chart.Selected)
            ' Rebuilds the full caption path from the real root: with StartAbove {"X","Y"} and
            ' open chain {"Z","W"}, Full becomes {"X","Y","Z","W"} with Cut 2, so StandChart can
            ' restore the same hidden top.
            Dim Cut As Integer = If(StartAbove Is Nothing, 0, StartAbove.Count)
            If StartAbove IsNot Nothing Then Full.InsertRange(0, StartAbove)
            Data = Read
            Ordered = Laid
            Heading.Text = Read.Counted
            Charts = MakeCharts(Read)
            StandChart(Full, Cut, If(Lead Is Nothing, 0, Lead.Id))
            If Searching AndAlso Not String.IsNullOrWhiteSpace(Search.Text) Then
                Find(Search.Text)
            Else
                Dim Carry As List(Of Entry) = If(Picked.Count = 0, Nothing, Laid.Where(Function(E) Picked.Contains(E.Track.Id)).ToList)
                ' Announce is False, so a background refresh does not raise a selection change.
                Show(Ordered, False, Nothing, False, Carry)
            End If
        Catch Ex As Exception
        Finally
            Reloading = False
        End Try
        If Again Then
            Again = False
            LibraryChanged()
        End If
    End Sub

    ''' <summary>
    ''' Rejects shell items, resets state and shows an empty list, then locates and reads the
    ''' library on a worker; returns False only when no library exists at the path, and True on
    ''' success, on a read error shown in the heading, or when a newer load or disposal made this
    ''' one stale.
    ''' </summary>
    Protected Overrides Async Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return False
        Root = NewItem.FullName
        Book = Nothing
        Data = Nothing
        Ordered = New List(Of Entry)
        Searching = False
        Opening += 1
        Dim Mine As Integer = Opening
        Dim Where As String = Root
        Loading = True
        Heading.Text = "Opening the library..."
        ' Clears the old rows immediately, without a selection notice, while the new library is
        ' read.
        Show(New List(Of Entry), False, Nothing, False, Nothing)
        Dim Found As MusicLibrary = Nothing
        Dim Read As Contents = Nothing
        Dim Laid As List(Of Entry) = Nothing
        Dim Settings As Folder_Settings = Nothing
        Try
            Await Task.Run(Sub()
                               Found = Libraries.For_(Where)
                               If Found IsNot Nothing Then
                                   Read = Reading(Found)
                                   Settings = New Folder_Settings(Where)
                                   Laid = Sorted(Read.Rows, SortKey, SortAscending, True)
                               End If
                           End Sub)
        Catch Ex As Exception
            If Mine = Opening AndAlso Not IsDisposed Then
                Loading = False
                Heading.Text = "The library could not be read"
            End If
            ' A read failure leaves the heading explaining it and the list empty.
            Return True
        End Try
        If Mine <> Opening OrElse IsDisposed Then Return True
        If Found Is Nothing Then
            Loading = False
            Heading.Text = "No library here"
            Return False
        End If
        Book = Found
        Data = Read
        Ordered = Laid
        Loading = False
        Remembered = Settings
        ' Columns are chosen only now because they depend on the folder settings just loaded.
        Showing = Chosen_()
        TrackColumns()
        Heading.Text = Read.Counted
        ShowSortIndicator()
        Charts = MakeCharts(Read)
        StartAbove = Nothing
        Chart.Roots = Charts.Roots()
        ' Removing before adding keeps exactly one subscription when the same document loads
        ' repeatedly.
        RemoveHandler LibraryLive.Updated, AddressOf OnLibraryUpdated
        AddHandler LibraryLive.Updated, AddressOf OnLibraryUpdated
        StartSync(Where, Mine)
        ' Text typed during loading is honoured once the data is in place.
        If Not String.IsNullOrWhiteSpace(Search.Text) Then
            Find(Search.Text)
        Else
            Rearrange()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shows the whole library in the current order, optionally keeping the selection.
    ''' </summary>
    Private Sub Rearrange(Optional Keeping As Boolean = False, Optional Look As View? = Nothing)
        Show(Ordered, Keeping, Look)
    End Sub

    ''' <summary>
    ''' Replaces the rows shown: a Carry list wins over keeping the current selection, which is only
    ''' captured for 1000 rows or fewer; selection events stay quiet throughout, the first
    ''' reselected row is scrolled into view, and one notice is raised when Announce is set.
    ''' </summary>
    Private Sub Show(Laid As List(Of Entry), Optional Keeping As Boolean = False, Optional Look As View? = Nothing, Optional Announce As Boolean = True, Optional Carry As List(Of Entry) = Nothing)
        Dim Chosen As List(Of Entry) = If(Carry, If(Keeping AndAlso Tracks.SelectedIndices.Count <= 1000, ChosenEntries(), Nothing))
        Dim First As Integer = -1
        Quiet = True
        Tracks.BeginUpdate()
        Try
            Tracks.SelectedIndices.Clear()
            ' Row count is set to zero before Entries is swapped and before any view change, so
            ' the control never asks for rows of a list that no longer matches its count.
            Tracks.VirtualListSize = 0
            If Look.HasValue AndAlso Tracks.View <> Look.Value Then Tracks.View = Look.Value
            Entries = Laid
            Tracks.VirtualListSize = Entries.Count
            ' Bumping Generation and clearing Pending drops cover fetches and column reads made
            ' for the old rows; Unknown resets the visible window so every row counts as near
            ' until rows are requested.
            Pending.Clear() : Generation += 1 : Unknown()
            If Chosen IsNot Nothing AndAlso Chosen.Count > 0 Then
                Dim Wanted As New HashSet(Of Entry)(Chosen)
                For I As Integer = 0 To Entries.Count - 1
                    If Wanted.Contains(Entries(I)) Then
                        Tracks.SelectedIndices.Add(I)
                        If First < 0 Then First = I
                        ' Stops scanning once every wanted row is selected.
                        If Tracks.SelectedIndices.Count >= Wanted.Count Then Exit For
                    End If
                Next
            End If
        Finally
            Tracks.EndUpdate()
            Quiet = False
        End Try
        If First >= 0 Then Tracks.EnsureVisible(First)
        FitNames()
        If Announce Then RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' Native list-view message that sets a column's width; sent after the managed width change so
    ''' the list view's own column width follows.
    ''' </summary>
    Private Const LVM_SETCOLUMNWIDTH As Integer = &H101E
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' How many of the longest names are measured to size the names column.
    ''' </summary>
    Private Const Longest As Integer = 24
    ''' <summary>
    ''' Sizes the names column from the 24 longest titles by character count instead of measuring
    ''' every row: widest measured width plus 16, capped at client width minus 8 but never below
    ''' 120; widest 300 px in a 500 px list gives min(316, 492) = 316, and in a 100 px list gives
    ''' 120.
    ''' </summary>
    Private Sub FitNames()
        If Tracks Is Nothing OrElse _Style <> ListStyle.Names OrElse Not Tracks.IsHandleCreated OrElse Entries.Count = 0 Then Exit Sub
        Dim Pool As New List(Of String)
        For Each E In Entries
            Lengthiest(Pool, If(String.IsNullOrEmpty(E.Track.Title), IO.Path.GetFileNameWithoutExtension(E.Track.Path), E.Track.Title))
        Next
        Dim Ruler As Integer = 0
        Dim Measure As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
        For Each Name In Pool
            Ruler = Math.Max(Ruler, TextRenderer.MeasureText(Name, Tracks.Font, Size.Empty, Measure).Width)
        Next
        Dim Fit As Integer = Math.Min(Ruler + 16, Math.Max(120, Tracks.ClientSize.Width - 8))
        Building = True
        Try
            If Tracks.Columns.Count > 0 Then Tracks.Columns(0).Width = Fit
        Finally
            Building = False
        End Try
        SendMessage(Tracks.Handle, LVM_SETCOLUMNWIDTH, IntPtr.Zero, New IntPtr(Fit))
    End Sub

    ''' <summary>
    ''' Fills the pool up to Longest, then replaces its shortest name when the new one is longer;
    ''' character counts only approximate the pixel widths measured later.
    ''' </summary>
    Private Shared Sub Lengthiest(Pool As List(Of String), Said As String)
        If Said Is Nothing Then Exit Sub
        If Pool.Count < Longest Then Pool.Add(Said) : Exit Sub
        Dim Shortest As Integer = 0
        For I As Integer = 1 To Pool.Count - 1
            If Pool(I).Length < Pool(Shortest).Length Then Shortest = I
        Next
        If Said.Length > Pool(Shortest).Length Then Pool(Shortest) = Said
    End Sub

    ''' <summary>
    ''' Width of the first row's rectangle in the names view, or 0 in any other state.
    ''' </summary>
    Public ReadOnly Property NamesWidth As Integer
        Get
            Return If(Tracks Is Nothing OrElse _Style <> ListStyle.Names OrElse Not Tracks.IsHandleCreated OrElse Entries.Count = 0, 0, Tracks.GetItemRect(0).Width)
        End Get
    End Property

    ''' <summary>
    ''' FitNames needs a window handle, so the fit is retried once the handle exists.
    ''' </summary>
    Private Sub Tracks_HandleCreated(sender As Object, e As EventArgs) Handles Tracks.HandleCreated
        FitNames()
    End Sub

    ''' <summary>
    ''' Matches against the menu captions case-insensitively, so "list details" selects the detail
    ''' grid; returns False when no caption matches.
    ''' </summary>
    Public Function ShowAs(Caption As String) As Boolean
        For Each S As ListStyle In System.Enum.GetValues(GetType(ListStyle))
            If String.Equals(Worded(S), Caption, StringComparison.OrdinalIgnoreCase) Then
                UseStyle(S) : Return True
            End If
        Next
        Return False
    End Function

    Public ReadOnly Property ShownAs As String
        Get
            Return Worded(_Style)
        End Get
    End Property

    ''' <summary>
    ''' Caption for each style; Names is "List" and Details is "List Details", and anything else
    ''' reads as Medium.
    ''' </summary>
    Private Shared Function Worded(Style As ListStyle) As String
        Select Case Style
            Case ListStyle.Chart : Return "Chart"
            Case ListStyle.Names : Return "List"
            Case ListStyle.Details : Return "List Details"
            Case ListStyle.ExtraLarge : Return "Extra Large Icons"
            Case ListStyle.Large : Return "Large Icons"
            Case Else : Return "Medium Icons"
        End Select
    End Function

    Private _Style As ListStyle = ListStyle.Chart
    ''' <summary>
    ''' Does nothing when the style is unchanged; the change runs inside a Busy scope.
    ''' </summary>
    Private Sub UseStyle(Choice As ListStyle)
        If Tracks Is Nothing OrElse Choice = _Style Then Exit Sub
        Using New Busy(False)
            Styled(Choice)
        End Using
    End Sub

    ''' <summary>
    ''' Switches which control is visible and updates the check marks; the chart style returns early
    ''' after announcing, since selection then comes from the chart, while list styles bump
    ''' Generation, prepare or drop covers and switch the view.
    ''' </summary>
    Private Sub Styled(Choice As ListStyle)
        _Style = Choice
        Tracks.Visible = (Choice <> ListStyle.Chart)
        Chart.Visible = (Choice = ListStyle.Chart)
        For Each Choose As ToolStripMenuItem In ViewMenu.DropDownItems.OfType(Of ToolStripMenuItem)()
            Choose.Checked = (Choose.Tag IsNot Nothing AndAlso CInt(Choose.Tag) = _Style)
        Next

        If Choice = ListStyle.Chart Then RaiseSelectionChanged() : Exit Sub

        ' Pending cover and column work for the previous look is abandoned.
        Generation += 1 : Pending.Clear()
        Dim Look As View
        Select Case Choice
            Case ListStyle.Names
                Look = View.List
                Unlit()

            Case ListStyle.Details
                ' The names view may have resized column 0 with FitNames, so its saved width is
                ' restored without saving it again.
                If Tracks.Columns.Count > 0 AndAlso Showing.Count > 0 Then
                    Building = True
                    Try
                        Tracks.Columns(0).Width = WidthOf(Showing(0))
                    Finally
                        Building = False
                    End Try
                End If
                Look = View.Details
                Unlit()

            Case Else
                ' Icon styles rebuild the cover list at the style's size, with only the
                ' placeholder at index 0.
                PutAway(SideOf(Choice))
                Tracks.LargeImageList = Covers
                Look = View.LargeIcon
        End Select

        For Each Choose As ToolStripMenuItem In ViewMenu.DropDownItems.OfType(Of ToolStripMenuItem)()
            Choose.Checked = (Choose.Tag IsNot Nothing AndAlso CInt(Choose.Tag) = _Style)
        Next
        Viewed(Look)
        Tracks.Invalidate()
        FitNames()
        ShowSortIndicator()
    End Sub

    Private Const Carried As Integer = 20000
    ''' <summary>
    ''' Switches the view on a virtual list by emptying it, changing the view and restoring the row
    ''' count; up to 20000 selected rows are reselected, a larger selection is dropped and
    ''' announced, and the first kept row, or else the first row recently on screen, is scrolled
    ''' into view.
    ''' </summary>
    Private Sub Viewed(Look As View)
        If Tracks.View = Look Then Exit Sub
        Dim Total As Integer = Tracks.VirtualListSize
        Dim Kept As New List(Of Integer)
        Dim HadMany As Boolean = False
        ' -1 when no row has been requested since the last reset, so there is no position to
        ' return to.
        Dim FirstShown As Integer = If(ViewTo = Integer.MaxValue, -1, ViewFrom)
        If Tracks.SelectedIndices.Count <= Carried Then
            For Each I As Integer In Tracks.SelectedIndices
                Kept.Add(I)
            Next
        ElseIf Tracks.SelectedIndices.Count > 0 Then
            HadMany = True
        End If
        Quiet = True
        Try
            Tracks.SelectedIndices.Clear()
            Tracks.VirtualListSize = 0
            Tracks.View = Look
            Tracks.VirtualListSize = Total
            For Each I In Kept
                If I >= 0 AndAlso I < Total Then Tracks.SelectedIndices.Add(I)
            Next
        Finally
            Quiet = False
        End Try
        If Kept.Count > 0 AndAlso Kept(0) >= 0 AndAlso Kept(0) < Total Then
            Tracks.EnsureVisible(Kept(0))
        ElseIf FirstShown >= 0 AndAlso FirstShown < Total Then
            Tracks.EnsureVisible(FirstShown)
        End If
        If HadMany Then RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' Layout counter compared by queued reads and cover callbacks to drop work for an older
    ''' layout.
    ''' </summary>
    Private Generation As Integer = 0
    ''' <summary>
    ''' Estimated range of rows on screen, built from row requests; ViewTo at Integer.MaxValue means
    ''' nothing is known yet.
    ''' </summary>
    Private ViewFrom As Integer = 0, ViewTo As Integer = Integer.MaxValue
    Private BucketAt As Long = 0
    Private CurFrom As Integer = Integer.MaxValue, CurTo As Integer = -1
    Private PrevFrom As Integer = Integer.MaxValue, PrevTo As Integer = -1

    Private Sub Unknown()
        ViewFrom = 0
        ViewTo = Integer.MaxValue
        BucketAt = 0
        CurFrom = Integer.MaxValue : CurTo = -1
        PrevFrom = Integer.MaxValue : PrevTo = -1
    End Sub

    ''' <summary>
    ''' Groups row requests into 120 ms buckets and keeps the previous bucket when the new one
    ''' starts within 300 ms: rows 40–60 asked at 0 ms and 80–100 at 200 ms give a window of 40–100,
    ''' while a request for row 500 at 700 ms starts afresh with 500–500.
    ''' </summary>
    Private Sub Noted(Index As Integer)
        Dim Now As Long = FenreVel.Net48.TickCount64
        If Now - BucketAt > 120 Then
            If Now - BucketAt > 300 Then
                PrevFrom = Integer.MaxValue : PrevTo = -1
            Else
                PrevFrom = CurFrom : PrevTo = CurTo
            End If
            CurFrom = Index : CurTo = Index : BucketAt = Now
        Else
            If Index < CurFrom Then CurFrom = Index
            If Index > CurTo Then CurTo = Index
        End If
        ViewFrom = Math.Min(PrevFrom, CurFrom)
        ViewTo = Math.Max(PrevTo, CurTo)
    End Sub

    Private Function InView(Index As Integer) As Boolean
        Return Index >= ViewFrom AndAlso Index <= ViewTo
    End Function

    Private Const Reach As Integer = 600
    ''' <summary>
    ''' Treats every row as near while the window is unknown; otherwise allows Reach rows either
    ''' side, so a window of 1000–1040 counts rows 400 to 1640 as near, and Long arithmetic keeps
    ''' the subtraction from overflowing.
    ''' </summary>
    Private Function Near(Index As Integer) As Boolean
        Dim Low As Long = ViewFrom, High As Long = ViewTo
        If High >= Integer.MaxValue Then Return True
        Return Index >= Low - Reach AndAlso Index <= High + Reach
    End Function

    ''' <summary>
    ''' Album id to its image index in Covers.
    ''' </summary>
    Private ReadOnly Slots As New Dictionary(Of Long, Integer)
    ''' <summary>
    ''' Album id to the tick when its cover was requested.
    ''' </summary>
    Private ReadOnly Pending As New Dictionary(Of Long, Long)
    ''' <summary>
    ''' Milliseconds a cover request is trusted before it may be asked again.
    ''' </summary>
    Private Const Patience As Integer = 4000

    ''' <summary>
    ''' Empties the cover list at a new side length and puts the placeholder at index 0, which every
    ''' row without a cover keeps showing.
    ''' </summary>
    Private Sub PutAway(Side As Integer)
        Covers.Images.Clear()
        Covers.ImageSize = New Size(Side, Side)
        Slots.Clear()
        Covers.Images.Add(Waiting(Side))
    End Sub

    ''' <summary>
    ''' Empties the covers without a placeholder, for the names and detail views that show no icons.
    ''' </summary>
    Private Sub Unlit()
        Covers.Images.Clear()
        Slots.Clear()
    End Sub

    ''' <summary>
    ''' Draws the placeholder: a pale square with a note glyph sized at 45% of the side, never below
    ''' 8 px.
    ''' </summary>
    Private Shared Function Waiting(Side As Integer) As Image
        Dim Look As New Bitmap(Side, Side)
        Using Paint = Graphics.FromImage(Look)
            Paint.Clear(Color.FromArgb(236, 238, 242))
            Paint.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using Glyph As New Font("Segoe UI Symbol", Math.Max(8.0F, Side * 0.45F), FontStyle.Regular, GraphicsUnit.Pixel)
                Using Tone As New SolidBrush(Color.FromArgb(170, 176, 188))
                    Dim Middle As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    Paint.DrawString("♫", Glyph, Tone, New RectangleF(0, 0, Side, Side), Middle)
                End Using
            End Using
        End Using
        Return Look
    End Function

    ''' <summary>
    ''' Byte budget for cover pixels at 4 bytes each: 256 px covers allow 67108864 / 262144 = 256
    ''' images, 32 px allow 16384, and Worn never allows fewer than 64.
    ''' </summary>
    Private Const CoverRoom As Integer = 64 * 1024 * 1024
    ''' <summary>
    ''' Returns the album's slot when cached, or the placeholder 0 while a request younger than
    ''' Patience is pending; otherwise it picks the album's cover file, else the album folder, else
    ''' the track's folder, records the request and asks IconLoader, handing it a still-wanted test
    ''' (same Generation and near the view), Worn as the callback, the side and an in-view test.
    ''' </summary>
    Private Function CoverFor(Track As LibraryTrack, Index As Integer) As Integer
        Dim Mine = Generation
        Dim Slot As Integer = 0
        If Slots.TryGetValue(Track.AlbumId, Slot) Then Return Slot
        Dim Asked As Long = 0
        If Pending.TryGetValue(Track.AlbumId, Asked) AndAlso FenreVel.Net48.TickCount64 - Asked < Patience Then Return 0
        Dim Whereof = "", AlbumCover = ""
        Try
            Dim Album As LibraryAlbum = Nothing
            If Data IsNot Nothing AndAlso Data.Albums.TryGetValue(Track.AlbumId, Album) Then
                Whereof = Album.Folder
                If Album.Cover <> "" AndAlso Whereof <> "" Then AlbumCover = IO.Path.Combine(Whereof, Album.Cover)
            End If
            If Whereof = "" Then Whereof = IO.Path.GetDirectoryName(Track.Path)
        Catch Ex As Exception
        End Try
        ' This local Showing, the path handed to the loader, hides the column list field within
        ' this method.
        Dim Showing = If(AlbumCover <> "", AlbumCover, Whereof)
        ' With no path or no Onscreen value nothing is requested and the placeholder stays.
        If String.IsNullOrEmpty(Showing) OrElse Onscreen Is Nothing Then Return 0
        Pending(Track.AlbumId) = FenreVel.Net48.TickCount64
        If Not Retry.Enabled Then Retry.Start()
        IconLoader.Fetch(Showing, Onscreen, Function() Mine = Generation AndAlso Near(Index), Sub(Large, Small) Worn(Track.AlbumId, Large, Mine), SideOf(_Style), Function() InView(Index), False, True)
        Return 0
    End Function

    ''' <summary>
    ''' Cover side for each style; Medium and any other style use 32 px.
    ''' </summary>
    Private Shared Function SideOf(Style As ListStyle) As Integer
        Select Case Style
            Case ListStyle.ExtraLarge : Return 256
            Case ListStyle.Large : Return 128
            Case Else : Return 32
        End Select
    End Function

    ''' <summary>
    ''' Forgets requests older than Patience and repaints, so visible rows call CoverFor again and
    ''' re-request those covers; it keeps rescheduling itself while requests remain.
    ''' </summary>
    Private Sub Retry_Tick(sender As Object, e As EventArgs) Handles Retry.Tick
        Retry.Stop()
        Try
            Dim Now As Long = FenreVel.Net48.TickCount64
            Dim Gone As New List(Of Long)
            For Each A In Pending
                If Now - A.Value >= Patience Then Gone.Add(A.Key)
            Next
            For Each A In Gone
                Pending.Remove(A)
            Next
            If Gone.Count > 0 AndAlso Tracks IsNot Nothing AndAlso Not Tracks.IsDisposed Then Tracks.Invalidate()
            If Pending.Count > 0 Then Retry.Start()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores an arrived cover unless it is stale or the view shows no icons; when the list reaches
    ''' the budget, PutAway empties it back to the placeholder and all slots, so covers are fetched
    ''' again as rows repaint; at 128 px that happens at 1024 images.
    ''' </summary>
    Private Sub Worn(AlbumId As Long, Picture As Image, Mine As Integer)
        Try
            If Picture Is Nothing OrElse Mine <> Generation OrElse _Style = ListStyle.Details OrElse _Style = ListStyle.Names Then Exit Sub
            Pending.Remove(AlbumId) : If Slots.ContainsKey(AlbumId) Then Exit Sub
            Dim Side As Integer = Covers.ImageSize.Width
            If Covers.Images.Count >= Math.Max(64, CoverRoom \ (Side * Side * 4)) Then PutAway(Side)
            Covers.Images.Add(Document_Folder.Fitted(Picture, Side))
            Slots(AlbumId) = Covers.Images.Count - 1
            If Not Mending.Enabled Then Mending.Start()
        Catch Ex As Exception
        End Try
    End Sub

    Private Sub Mending_Tick(sender As Object, e As EventArgs) Handles Mending.Tick
        Mending.Stop()
        Try
            If Tracks IsNot Nothing AndAlso Not Tracks.IsDisposed Then Tracks.Invalidate()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each request widens the on-screen estimate; an index outside Entries gets an empty row
    ''' instead of failing.
    ''' </summary>
    Private Sub Tracks_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs) Handles Tracks.RetrieveVirtualItem
        If e.ItemIndex >= 0 AndAlso e.ItemIndex < Entries.Count Then
            Noted(e.ItemIndex)
            e.Item = RowFor(Entries(e.ItemIndex), e.ItemIndex)
        Else
            e.Item = New ListViewItem("")
        End If
    End Sub

    ''' <summary>
    ''' Icon and names views get one cell with the title, or the file name when the title is empty,
    ''' plus a cover slot except in the names view; the detail grid gets one cell per column in
    ''' Showing.
    ''' </summary>
    Private Function RowFor(One As Entry, Index As Integer) As ListViewItem
        Dim Full = _Style = ListStyle.Details
        If Not Full Then
            Dim Thumb As New ListViewItem(If(String.IsNullOrEmpty(One.Track.Title), IO.Path.GetFileNameWithoutExtension(One.Track.Path), One.Track.Title)) With {.Tag = One, .ImageIndex = If(_Style = ListStyle.Names, -1, CoverFor(One.Track, Index))}
            Return Padded(Thumb)
        End If
        Dim T As LibraryTrack = One.Track
        Dim Row As New ListViewItem(CellText(Showing(0), T, Index)) With {.Tag = One}
        For I As Integer = 1 To Showing.Count - 1
            Row.SubItems.Add(CellText(Showing(I), T, Index))
        Next
        Return Row
    End Function

    ''' <summary>
    ''' Gives the item as many sub-items as the list has columns.
    ''' </summary>
    Private Function Padded(Row As ListViewItem) As ListViewItem
        While Row.SubItems.Count < Tracks.Columns.Count
            Row.SubItems.Add("")
        End While
        Return Row
    End Function

    ''' <summary>
    ''' Formats as h:mm:ss from one hour up and m:ss below: 3725 seconds gives "1:02:05", 185 gives
    ''' "3:05", and zero or less gives an empty cell.
    ''' </summary>
    Private Shared Function Timed(Seconds As Double) As String
        If Seconds <= 0 Then Return ""
        Dim Length As TimeSpan = TimeSpan.FromSeconds(Seconds)
        Return If(Length.TotalHours >= 1, Length.ToString("h\:mm\:ss"), Length.ToString("m\:ss"))
    End Function

    ''' <summary>
    ''' Set while code changes the selection, so the handlers do not announce each change.
    ''' </summary>
    Private Quiet As Boolean = False

    ''' <summary>
    ''' Announces only non-empty selections and stays silent while code is selecting or a band
    ''' operation is active.
    ''' </summary>
    Private Sub Tracks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tracks.SelectedIndexChanged
        If Quiet Then Exit Sub
        If TrackBand IsNot Nothing AndAlso TrackBand.Active Then Exit Sub
        If Tracks.SelectedIndices.Count > 0 Then RaiseSelectionChanged()
    End Sub

    Private Sub Tracks_VirtualItemsSelectionRangeChanged(sender As Object, e As ListViewVirtualItemsSelectionRangeChangedEventArgs) Handles Tracks.VirtualItemsSelectionRangeChanged
        If Quiet Then Exit Sub
        If TrackBand IsNot Nothing AndAlso TrackBand.Active Then Exit Sub
        If Tracks.SelectedIndices.Count > 0 Then RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' Raises the one notice held back while the band operation ran.
    ''' </summary>
    Private Sub TrackBand_Finished() Handles TrackBand.Finished
        If Tracks.SelectedIndices.Count > 0 Then RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' Maps selected indices to entries, skipping any index outside Entries.
    ''' </summary>
    Private Function ChosenEntries() As List(Of Entry)
        Dim Chosen As New List(Of Entry)
        For Each I As Integer In Tracks.SelectedIndices
            If I >= 0 AndAlso I < Entries.Count Then Chosen.Add(Entries(I))
        Next
        Return Chosen
    End Function

    Private Function ChosenTracks() As List(Of LibraryTrack)
        Return ChosenEntries().Select(Function(E) E.Track).ToList
    End Function

    ''' <summary>
    ''' Distinct non-empty paths of the selected tracks, compared case-insensitively.
    ''' </summary>
    Private Function ChosenPaths() As List(Of String)
        Return ChosenTracks().Select(Function(T) T.Path).Where(Function(P) Not String.IsNullOrEmpty(P)).Distinct(StringComparer.OrdinalIgnoreCase).ToList
    End Function

    ''' <summary>
    ''' Dragging a row that is not selected selects only that row first; only paths that still exist
    ''' are dragged, and nothing starts when none do.
    ''' </summary>
    Private Sub Tracks_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles Tracks.ItemDrag
        If e.Button <> MouseButtons.Left OrElse Quiet Then Exit Sub
        Dim Row = TryCast(e.Item, ListViewItem)
        If Row IsNot Nothing AndAlso Not Tracks.SelectedIndices.Contains(Row.Index) Then
            Tracks.SelectedIndices.Clear()
            Tracks.SelectedIndices.Add(Row.Index)
        End If
        Dim What As List(Of String) = ChosenPaths()
        Dim Gone As List(Of String) = What.Where(Function(P) IO.File.Exists(P) OrElse IO.Directory.Exists(P)).ToList
        If Gone.Count = 0 Then Exit Sub
        Handover.Begin(Tracks, Handover.OfFiles(Gone, "", Nothing), DragDropEffects.Copy Or DragDropEffects.Link Or DragDropEffects.Move)
    End Sub

    ''' <summary>
    ''' Right-clicking an unselected row selects just that row, then shows a menu built for the
    ''' selected paths and disposes it after it closes.
    ''' </summary>
    Private Sub Tracks_MouseUp(sender As Object, e As MouseEventArgs) Handles Tracks.MouseUp
        If e.Button <> MouseButtons.Right OrElse Quiet Then Exit Sub
        Dim Under = Tracks.HitTest(e.Location)
        If Under.Item Is Nothing Then Exit Sub
        If Not Tracks.SelectedIndices.Contains(Under.Item.Index) Then Tracks.SelectedIndices.Clear() : Tracks.SelectedIndices.Add(Under.Item.Index)
        Dim Chosen As List(Of String) = ChosenPaths()
        If Chosen.Count = 0 Then Exit Sub
        Dim Menu As ContextMenuStrip = BuildContextMenu(Chosen)
        AddHandler Menu.Closed, Sub() Tracks.BeginInvoke(New Action(Sub() Menu.Dispose()))
        Menu.Show(Tracks, e.Location)
    End Sub

    Private Sub Search_TextChanged(sender As Object, e As EventArgs) Handles Search.TextChanged
        Pause.Stop() : Pause.Start()
    End Sub

    Private Sub Pause_Tick(sender As Object, e As EventArgs) Handles Pause.Tick
        Pause.Stop()
        Find(Search.Text)
    End Sub

    ''' <summary>
    ''' Blank words leave search; otherwise the chart style switches to the detail grid and up to
    ''' 200 matches become new rows, shown in search order without a sort arrow.
    ''' </summary>
    Public Sub Find(Words As String)
        If Book Is Nothing OrElse Loading Then Exit Sub
        If String.IsNullOrWhiteSpace(Words) Then LeaveSearch() : Exit Sub
        If _Style = ListStyle.Chart Then UseStyle(ListStyle.Details)

        Searching = True : FindingsOrdered = False : ShowSortIndicator()
        Dim Dug As New List(Of Entry)
        For Each T In Book.Search(Words, 200)
            Dug.Add(New Entry With {.Track = T})
        Next

        Show(Dug)
    End Sub

    ''' <summary>
    ''' Returns to the whole library in its current order without keeping the search selection.
    ''' </summary>
    Private Sub LeaveSearch()
        If Not Searching Then Exit Sub
        Searching = False : ShowSortIndicator()
        Rearrange()
    End Sub

    ''' <summary>
    ''' Count includes the placeholder image.
    ''' </summary>
    Public ReadOnly Property CoversKept As Integer
        Get
            Return Covers.Images.Count
        End Get
    End Property

    ''' <summary>
    ''' Number of albums with a cover slot.
    ''' </summary>
    Public ReadOnly Property CoversHeld As Integer
        Get
            Return Slots.Count
        End Get
    End Property

    ''' <summary>
    ''' Selects every row with notices suppressed, and raises none afterwards.
    ''' </summary>
    Public Sub PickAll()
        If Tracks Is Nothing Then Exit Sub
        Quiet = True
        Try
            For I As Integer = 0 To Entries.Count - 1
                Tracks.SelectedIndices.Add(I)
            Next
        Finally
            Quiet = False
        End Try
    End Sub

    ''' <summary>
    ''' Setting the text goes through the same debounce as typing.
    ''' </summary>
    Public Sub TypeSearch(Words As String)
        If Search IsNot Nothing Then Search.Text = Words
    End Sub

    ''' <summary>
    ''' Forces a full paint of the list; the bitmap is thrown away and only the painting it causes
    ''' matters.
    ''' </summary>
    Public Sub DrawNow()
        If Tracks Is Nothing OrElse Tracks.IsDisposed OrElse Tracks.Width < 1 OrElse Tracks.Height < 1 Then Exit Sub
        Using Pic As New Bitmap(Tracks.Width, Tracks.Height)
            Tracks.DrawToBitmap(Pic, New Rectangle(0, 0, Pic.Width, Pic.Height))
        End Using
    End Sub

    Public ReadOnly Property IsReading As Boolean
        Get
            Return Loading
        End Get
    End Property

    Public ReadOnly Property TrackRows As Integer
        Get
            Return Entries.Count
        End Get
    End Property

    Private Entries As New List(Of Entry)
    ''' <summary>
    ''' Titles of the rows shown, in display order.
    ''' </summary>
    Public Function Said() As List(Of String)
        Return Entries.Select(Function(E) E.Track.Title).ToList()
    End Function

    ''' <summary>
    ''' Selects and reveals the first row whose title equals the words case-insensitively, and
    ''' reports whether one was found.
    ''' </summary>
    Public Function Choose(Words As String) As Boolean
        If Tracks Is Nothing OrElse String.IsNullOrEmpty(Words) Then Return False
        For I As Integer = 0 To Entries.Count - 1
            If Entries(I).Track.Title.Equals(Words, StringComparison.OrdinalIgnoreCase) Then
                Tracks.SelectedIndices.Clear() : Tracks.SelectedIndices.Add(I) : Tracks.EnsureVisible(I) : Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' In the chart style the selected chart track is the selection; otherwise the selected rows
    ''' are; when neither yields anything, the base document's selection is returned.
    ''' </summary>
    Public Overrides Function SelectedItems() As IList(Of FileItem)
        Dim Picked As New List(Of FileItem)
        If Tracks Is Nothing Then Return Picked
        If _Style = ListStyle.Chart Then
            Try
                Dim Lead = LibraryChart.TrackOf(Chart.Selected)
                If Lead IsNot Nothing Then Picked.Add(New FileItem(New IO.FileInfo(Lead.Path)))
            Catch Ex As Exception
            End Try
            Return If(Picked.Count = 0, MyBase.SelectedItems(), Picked)
        End If

        Try
            For Each T As LibraryTrack In ChosenTracks()
                Picked.Add(New FileItem(New IO.FileInfo(T.Path)))
            Next
        Catch Ex As Exception
        End Try
        Return If(Picked.Count = 0, MyBase.SelectedItems(), Picked)
    End Function

    Private Sub Tracks_DoubleClick(sender As Object, e As EventArgs) Handles Tracks.DoubleClick
        OpenChosen()
    End Sub

    Public Function ChartRoots() As List(Of String)
        Return If(Chart Is Nothing, New List(Of String), Chart.Roots.Select(Function(N) N.Caption).ToList)
    End Function
    ''' <summary>
    ''' Opens roots and then children by caption, matching exactly or as a prefix before " (", so
    ''' "Rock" matches "Rock (12)"; returns the child captions of the last node, or an empty list as
    ''' soon as a name matches nothing.
    ''' </summary>
    Public Function ChartOpen(ParamArray Names() As String) As List(Of String)
        Dim Reached As New List(Of String)
        If Chart Is Nothing Then Return Reached
        Dim Views = Chart.Roots
        Dim Node As ChartNode = Nothing
        For Each Name In Names
            Node = Views.FirstOrDefault(Function(N) N.Caption.Equals(Name, StringComparison.OrdinalIgnoreCase) OrElse N.Caption.StartsWith(Name & " (", StringComparison.OrdinalIgnoreCase))
            If Node Is Nothing Then Return Reached
            Chart.Open(Node)
            Views = If(Node.Children, New List(Of ChartNode))
        Next
        Return Views.Select(Function(N) N.Caption).ToList
    End Function

    ''' <summary>
    ''' Repaints the chart whenever the model reports new pictures.
    ''' </summary>
    Private Function MakeCharts(Read As Contents) As LibraryChart
        Dim Made As New LibraryChart(Read.Tracks, Read.Albums)
        AddHandler Made.Pictured, Sub()
                                      If Chart IsNot Nothing AndAlso Not Chart.IsDisposed Then Chart.Invalidate()
                                  End Sub
        Return Made
    End Function

    Public Shared Property SyncEvery As TimeSpan = TimeSpan.FromMinutes(2)

    ''' <summary>
    ''' Shared by all library documents: roots with a sync running, and the UTC time each root's
    ''' last sync ended; keys have trailing separators trimmed.
    ''' </summary>
    Private Shared ReadOnly Syncing As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly SyncedAt As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Syncs local libraries only, one at a time per root and at most once per SyncEvery; progress
    ''' text reaches the heading at most every 400 ms, the heading returns to the counts afterwards,
    ''' and a published, changed report is announced so open documents reload.
    ''' </summary>
    Private Sub StartSync(Where As String, Mine As Integer)
        If Where = "" OrElse MusicLibrary.IsRemote(Where) Then Exit Sub
        Dim Key As String = Where.TrimEnd(IO.Path.DirectorySeparatorChar)
        SyncLock Syncing
            Dim At As DateTime = Nothing
            If Syncing.Contains(Key) Then Exit Sub
            If SyncedAt.TryGetValue(Key, At) AndAlso DateTime.UtcNow - At < SyncEvery Then Exit Sub
            Syncing.Add(Key)
        End SyncLock
        Dim At_ As Long = Stopwatch.GetTimestamp
        Task.Run(Sub()
                     Dim Report As LibraryScan.Report = Nothing
                     Try
                         Report = LibraryScan.Sync(Where, Sub(Artist)
                                                              If FenreVel.Net48.GetElapsedTime(At_).TotalMilliseconds >= 400 Then
                                                                  At_ = Stopwatch.GetTimestamp
                                                                  Said(Mine, "Bringing the library up to date: " & Artist)
                                                              End If
                                                          End Sub, Nothing)
                     Catch
                     End Try
                     ' Runs whether the sync succeeded or threw, so the root is never left marked
                     ' as syncing.
                     SyncLock Syncing
                         Syncing.Remove(Key)
                         SyncedAt(Key) = DateTime.UtcNow
                     End SyncLock
                     Said(Mine, "")
                     If Report IsNot Nothing AndAlso Report.Published AndAlso Report.Changed Then LibraryLive.Announced(Where)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Posts heading text to the UI thread, ignoring it if another load has started; empty words
    ''' restore the library counts.
    ''' </summary>
    Private Sub Said(Mine As Integer, Words As String)
        Try
            If IsDisposed OrElse Heading Is Nothing OrElse Heading.IsDisposed Then Exit Sub
            Heading.BeginInvoke(New Action(
            Sub()
                If Mine <> Opening OrElse IsDisposed Then Exit Sub
                Heading.Text = If(Words = "", If(Data Is Nothing, Heading.Text, Data.Counted), Words)
            End Sub))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only to changes for this document's root, compared case-insensitively without
    ''' trailing separators; LibraryChanged handles the move to the UI thread.
    ''' </summary>
    Private Sub OnLibraryUpdated(Root_ As String)
        If Root = "" OrElse Not String.Equals(Root_.TrimEnd(IO.Path.DirectorySeparatorChar), Root.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then Exit Sub
        LibraryChanged()
    End Sub
    ''' <summary>
    ''' Captions of the chart levels hidden above the current top, from the real root down; Nothing
    ''' when the chart starts at the top.
    ''' </summary>
    Private StartAbove As List(Of String) = Nothing
    ''' <summary>
    ''' Reloading marks a reload in progress, and Again asks for one more when it ends.
    ''' </summary>
    Private Reloading As Boolean = False, Again As Boolean = False
    Public Function ChartStartsAfter() As List(Of String)
        Return If(StartAbove, New List(Of String))
    End Function

    Public Function ChartChain() As List(Of String)
        Return If(Chart Is Nothing, New List(Of String), Chart.OpenChain.Select(Function(N) N.Caption).ToList)
    End Function

    Public Sub ChartStartHereAt(Index As Integer)
        If Chart IsNot Nothing AndAlso Index >= 0 AndAlso Index < Chart.OpenChain.Count Then StartHere(Chart.OpenChain(Index))
    End Sub

    ''' <summary>
    ''' A negative index asks about the first root; returns the item texts of the menu that node
    ''' would show.
    ''' </summary>
    Public Function ChartMenuAt(Index As Integer) As List(Of String)
        Dim Node = If(Index < 0, If(Chart.Roots.Count > 0, Chart.Roots(0), Nothing), If(Index < Chart.OpenChain.Count, Chart.OpenChain(Index), Nothing))
        Using Spec = MenuFor(Node)
            Return Spec.Items.Cast(Of ToolStripItem)().Select(Function(I) I.Text).ToList
        End Using
    End Function

    ''' <summary>
    ''' Uses the folder's last path segment, or the whole trimmed path when there is no segment,
    ''' followed by " (Music Library)".
    ''' </summary>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        If Subject Is Nothing Then Return ""
        Try
            Dim Label = IO.Path.GetFileName(Subject.FullName.TrimEnd(IO.Path.DirectorySeparatorChar))
            If Label = "" Then Label = Subject.FullName.TrimEnd(IO.Path.DirectorySeparatorChar)
            Return Label & " (Music Library)"
        Catch
            Return MyBase.TitleOf(Subject)
        End Try
    End Function

    ''' <summary>
    ''' For a single file-system item, reuses the open library when it is this document's root and
    ''' otherwise looks one up, then adds the three counts and, when it parses, the scan time in
    ''' local short format.
    ''' </summary>
    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse Items(0) Is Nothing OrElse Items(0).IsShellItem OrElse Loading Then Exit Sub
        Try
            Dim Book As MusicLibrary = Nothing
            If Not Me.Book Is Nothing AndAlso String.Equals(Items(0).FullName.TrimEnd(IO.Path.DirectorySeparatorChar), Root.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                Book = Me.Book
            Else
                Book = Libraries.For_(Items(0).FullName)
            End If
            If Book Is Nothing Then Exit Sub
            Dim Group As PropertyGroup = Sheet.GroupNamed("Library")
            Group.Add("Artists", Book.Count("Artists").ToString())
            Group.Add("Albums", Book.Count("Albums").ToString())
            Group.Add("Tracks", Book.Count("Tracks").ToString())
            Dim Scanned As Date
            If Date.TryParse(Book.Setting("ScannedAt"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, Scanned) Then
                Group.Add("Scanned", Scanned.ToLocalTime().ToString("g"))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Selecting a branch that is not a track also opens it, then selection is announced.
    ''' </summary>
    Private Sub Chart_NodeSelected(Node As ChartNode) Handles Chart.NodeSelected
        If Node Is Nothing Then Exit Sub
        If LibraryChart.TrackOf(Node) Is Nothing AndAlso Node.HasChildren Then Chart.Open(Node)
        RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' Opening a track activates its file when it still exists; opening a branch expands it.
    ''' </summary>
    Private Sub Chart_NodeOpened(Node As ChartNode) Handles Chart.NodeOpened
        Dim T As LibraryTrack = LibraryChart.TrackOf(Node)
        If T Is Nothing Then
            If Node IsNot Nothing AndAlso Node.HasChildren Then Chart.Open(Node)
        ElseIf IO.File.Exists(T.Path) Then
            RaiseActivated(New FileItem(T.Path))
        End If
    End Sub

    ''' <summary>
    ''' Children are computed only when the chart first asks for them; with no model a node gets an
    ''' empty list.
    ''' </summary>
    Private Sub Chart_ChildrenWanted(Node As ChartNode) Handles Chart.ChildrenWanted
        If Charts Is Nothing Then Node.Children = New List(Of ChartNode) : Exit Sub
        Node.Children = If(Charts.ChildrenOf(Node), New List(Of ChartNode))
    End Sub

    ''' <summary>
    ''' Full lists captions from the real root and Cut how many to hide: with Full {"A","B","C","D"}
    ''' and Cut 2 it opens A, B, C, makes a detached copy of C the sole root, stores {"A","B"} in
    ''' StartAbove and reopens C then D; an out-of-range Cut, or a path that no longer reaches that
    ''' deep, shows the whole chart.
    ''' </summary>
    Private Sub StandChart(Full As List(Of String), Cut As Integer, TrackId As Long)
        StartAbove = Nothing : Chart.Roots = Charts.Roots()
        If Cut <= 0 OrElse Cut >= Full.Count Then ReopenChart(Full, TrackId) : Exit Sub
        ReopenChart(Full.Take(Cut + 1).ToList, 0)
        Dim Open = Chart.OpenChain
        If Open.Count <= Cut Then Chart.Roots = Charts.Roots() : ReopenChart(Full, TrackId) : Exit Sub
        StartAbove = Full.Take(Cut).ToList
        Chart.Roots = New List(Of ChartNode) From {Charts.Alone(Open(Cut))}
        ReopenChart(Full.Skip(Cut).ToList, TrackId)
    End Sub

    ''' <summary>
    ''' Shows the node's menu unless it has no items, disposing it after it closes.
    ''' </summary>
    Private Sub Chart_NodeMenuWanted(Node As ChartNode, Location As Point) Handles Chart.NodeMenuWanted
        Try
            Dim Spec As ContextMenuStrip = MenuFor(Node)
            If Spec.Items.Count = 0 Then Spec.Dispose() : Exit Sub
            AddHandler Spec.Closed, Sub()
                                        If Chart IsNot Nothing AndAlso Not Chart.IsDisposed Then Chart.BeginInvoke(New Action(Sub() Spec.Dispose()))
                                    End Sub
            Spec.Show(Chart, Location)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The visible top of a cut chart offers Start at Top, a branch that is not a track offers
    ''' Start Here, and anything else gets an empty menu.
    ''' </summary>
    Public Function MenuFor(Node As ChartNode) As ContextMenuStrip
        Dim Spec As New ContextMenuStrip
        If Node Is Nothing OrElse Chart Is Nothing Then Return Spec
        If StartAbove IsNot Nothing AndAlso Chart.Roots.Count > 0 AndAlso Node Is Chart.Roots(0) Then
            Spec.Items.Add(ItemMenu.Verb("Start at Top", AddressOf StartAtTop, True, "Show the six boxes again, from the top."))
        ElseIf Node.HasChildren AndAlso LibraryChart.TrackOf(Node) Is Nothing Then
            Spec.Items.Add(ItemMenu.Verb("Start Here", Sub() StartHere(Node), True, "Make this the top of the chart, with nothing above it shown."))
        End If
        Return Spec
    End Function

    ''' <summary>
    ''' Walks Parent links to the visible root, prefixes StartAbove, appends the node and any open
    ''' nodes below it, and cuts at the node's depth: with StartAbove {"A"} and node C under B, Full
    ''' is {"A","B","C"} and Cut is 2.
    ''' </summary>
    Public Sub StartHere(Node As ChartNode)
        If Node Is Nothing OrElse Charts Is Nothing OrElse LibraryChart.TrackOf(Node) IsNot Nothing Then Exit Sub
        Dim Full As New List(Of String)
        Dim Up As ChartNode = Node.Parent
        While Up IsNot Nothing
            Full.Insert(0, Up.Caption) : Up = Up.Parent
        End While
        Dim Cut As Integer = Full.Count + If(StartAbove Is Nothing, 0, StartAbove.Count)
        If StartAbove IsNot Nothing Then Full.InsertRange(0, StartAbove)
        Full.Add(Node.Caption)
        Dim After As Boolean = False
        For Each N In Chart.OpenChain
            If After Then Full.Add(N.Caption)
            If N Is Node Then After = True
        Next
        Dim Lead = LibraryChart.TrackOf(Chart.Selected)
        StandChart(Full, Cut, If(Lead Is Nothing, 0, Lead.Id))
    End Sub

    ''' <summary>
    ''' Restores the hidden prefix ahead of the open chain and rebuilds with no cut, keeping the
    ''' selected track.
    ''' </summary>
    Public Sub StartAtTop()
        If StartAbove Is Nothing Then Exit Sub
        Dim Full = Chart.OpenChain.Select(Function(N) N.Caption).ToList()
        Full.InsertRange(0, StartAbove)
        Dim Lead = LibraryChart.TrackOf(Chart.Selected)
        StandChart(Full, 0, If(Lead Is Nothing, 0, Lead.Id))
    End Sub

    ''' <summary>
    ''' Opens nodes by caption, ignoring case, until one is missing, then selects the track with the
    ''' given id among the last level's children; failures are ignored.
    ''' </summary>
    Private Sub ReopenChart(Captions As List(Of String), TrackId As Long)
        Try
            Dim Views = Chart.Roots
            Dim Node As ChartNode = Nothing
            For Each Name In Captions
                Node = Views.FirstOrDefault(Function(N) N.Caption.Equals(Name, StringComparison.OrdinalIgnoreCase))
                If Node Is Nothing Then Exit For
                Chart.Open(Node)
                Views = If(Node.Children, New List(Of ChartNode))
            Next
            If TrackId > 0 Then
                Dim Pick = Views.FirstOrDefault(Function(N) Not LibraryChart.TrackOf(N) Is Nothing AndAlso LibraryChart.TrackOf(N).Id = TrackId)
                If Pick IsNot Nothing Then Chart.Selected = Pick
            End If
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens only the first selected track, and only when its file exists.
    ''' </summary>
    Public Sub OpenChosen()
        If Tracks Is Nothing Then Exit Sub
        Dim Many = ChosenEntries()
        If Many.Count = 0 OrElse Not IO.File.Exists(Many(0).Track.Path) Then Exit Sub
        RaiseActivated(New FileItem(Many(0).Track.Path))
    End Sub

    ''' <summary>
    ''' The library view holds no unsaved changes, and saving reports success without writing
    ''' anything.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function
End Class
