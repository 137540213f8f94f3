Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Owner-drawn ListView showing the torrents.
''' One row a torrent: Name, Size, Progress (a bar with the percent
''' painted over it), State, Speed, ETA. Clicking a column title
''' sorts on it, clicking it again turns the order round. When
''' ShowFiles is true a last Files column appears too.
''' 
''' The rows are made once; when the same torrents come again, only
''' the cells that changed are written, so the scroll position, the
''' selection and the sort stay as they are.
''' 
''' While the scrollbar thumb is held, new rows are kept back and
''' shown once it is let go, so the list never moves under the press.
''' 
''' This class knows nothing about the engine; it is given rows to
''' Show, and tells its owner when a row is to be renamed or ticked,
''' and hands finished files over when they are dragged out.
''' </summary>
Public Class TorrentList
    Inherits ListView

    ''' <summary>
    ''' Indexed by the column constants, so the order must match.
    ''' </summary>
    Public Shared ReadOnly Captions() As String = {
        "Name", "Size", "Progress", "State", "Speed", "ETA"}

    ''' <summary>
    ''' EtaText returns this and OnDrawSubItem looks for it, so both use this one string.
    ''' </summary>
    Public Shared ReadOnly ThumbsUp As String = "👍"

    Private Const NameColumn As Integer = 0
    Private Const SizeColumn As Integer = 1
    Private Const ProgressColumn As Integer = 2
    Private Const StateColumn As Integer = 3
    Private Const SpeedColumn As Integer = 4
    Private Const EtaColumn As Integer = 5
    Private Const FilesColumn As Integer = 6

    Public Const DragOutMay As DragDropEffects = DragDropEffects.Copy
    Public Const NothingFinished As String = "Only finished files can be dragged out."

    Private ReadOnly Pictures As New ImageList With {
        .ColorDepth = ColorDepth.Depth32Bit,
        .ImageSize = New Size(16, 16)}

    Private _ShowFiles As Boolean = False

    Public Sub New()
        View = View.Details
        FullRowSelect = True
        HideSelection = False
        MultiSelect = True
        BorderStyle = BorderStyle.None
        ' Needed for the OnDraw overrides to be called.
        OwnerDraw = True
        LabelEdit = True
        DoubleBuffered = True
        Font = New Font("Segoe UI", 9.0F)
        SmallImageList = Pictures
        Columns.Add(Captions(NameColumn), 300)
        Columns.Add(Captions(SizeColumn), 90).TextAlign = HorizontalAlignment.Right
        Columns.Add(Captions(ProgressColumn), 170)
        Columns.Add(Captions(StateColumn), 110)
        Columns.Add(Captions(SpeedColumn), 90).TextAlign = HorizontalAlignment.Right
        Columns.Add(Captions(EtaColumn), 80).TextAlign = HorizontalAlignment.Right
    End Sub

    ''' <summary>
    ''' Add or take away the Files column.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowFiles() As Boolean
        Get
            Return _ShowFiles
        End Get
        Set(ByVal NewFiles As Boolean)
            If NewFiles <> _ShowFiles Then
                _ShowFiles = NewFiles
                If NewFiles Then
                    Columns.Add("Files", 80).TextAlign = HorizontalAlignment.Right
                Else
                    ' The count test covers a column already gone.
                    If Columns.Count > FilesColumn Then Columns.RemoveAt(FilesColumn)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tick boxes: a ticked torrent is wanted, an unticked one is
    ''' skipped.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowChecks() As Boolean
        Get
            Return CheckBoxes
        End Get
        Set(ByVal NewChecks As Boolean)
            If NewChecks <> CheckBoxes Then
                ' Any check events raised while the boxes are switched are not passed on.
                Settling = True
                Try
                    CheckBoxes = NewChecks
                Finally
                    Settling = False
                End Try
            End If
        End Set
    End Property

    Public Event RenameAsked(Row As Torrenting.RowInfo, NewText As String)

    Public Event ChecksChanged(Rows As List(Of Torrenting.RowInfo), Checked As Boolean)

    ''' <summary>
    ''' A box was ticked or unticked. Only a change made by hand is
    ''' passed on; while this code sets the boxes itself, Settling is
    ''' true and nothing is raised, so there is no loop between the
    ''' engine and the screen.
    ''' </summary>
    Protected Overrides Sub OnItemChecked(e As ItemCheckedEventArgs)
        MyBase.OnItemChecked(e)

        If Settling Then
            Return
        End If

        Try
            Dim Check As Boolean = e.Item.Checked
            Dim All As New List(Of ListViewItem) From {e.Item}

            ' A line that is one of several selected lines was ticked or
            ' unticked: the other selected lines follow it.

            If e.Item.Selected AndAlso SelectedItems.Count > 1 Then
                Settling = True
                Try
                    ' Setting Checked re-enters OnItemChecked; Settling makes those calls return
                    ' at once.
                    For Each Other As ListViewItem In SelectedItems.Cast(Of ListViewItem).ToList
                        If Not Object.ReferenceEquals(Other, e.Item) Then
                            Other.Checked = Check
                            All.Add(Other)
                        End If
                    Next
                Finally
                    Settling = False
                End Try
            End If

            ' Lines without a row are left out of the event.
            RaiseEvent ChecksChanged(All.Select(Function(I) TryCast(I.Tag, Torrenting.RowInfo)).
                Where(Function(R) R IsNot Nothing).ToList, Check)
        Catch ex As Exception
        End Try
    End Sub

    Private Settling As Boolean = False

    Protected Overrides Sub OnAfterLabelEdit(e As LabelEditEventArgs)
        ' The edit never changes the text by itself. The owner renames through RenameAsked, and
        ' the new name comes back through Show.
        e.CancelEdit = True
        MyBase.OnAfterLabelEdit(e)

        Try
            ' Label is Nothing when the edit was cancelled.
            If e.Label Is Nothing Then Return
            If e.Item < 0 OrElse e.Item >= Items.Count Then Return
            Dim NewRow As Torrenting.RowInfo =
                TryCast(Items(e.Item).Tag, Torrenting.RowInfo)

            If NewRow IsNot Nothing Then
                RaiseEvent RenameAsked(NewRow, e.Label)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub BeginRename()
        ' Only the first chosen line is renamed.
        If SelectedItems.Count > 0 Then SelectedItems(0).BeginEdit()
    End Sub

    Public ReadOnly Property RowsShown() As List(Of Torrenting.RowInfo)
        Get
            Return Items.Cast(Of ListViewItem).
                Select(Function(I) TryCast(I.Tag, Torrenting.RowInfo)).
                Where(Function(R) R IsNot Nothing).ToList
        End Get
    End Property

    Public ReadOnly Property RowsChosen() As List(Of Torrenting.RowInfo)
        Get
            Return SelectedItems.Cast(Of ListViewItem).
                Select(Function(I) TryCast(I.Tag, Torrenting.RowInfo)).
                Where(Function(R) R IsNot Nothing).ToList
        End Get
    End Property

    ''' <summary>
    ''' Finished files can be pulled out of the app and into Explorer,
    ''' but only if the page asked for that on purpose.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DragsOut As Boolean = False

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DragFrom As String = ""

    ''' <summary>
    ''' The paths Explorer can take: finished, wanted files that exist
    ''' on disk, each path once even when it is chosen twice.
    ''' </summary>
    Public Shared Function FinishedFiles(ByVal Chosen As IEnumerable(Of Torrenting.RowInfo)) As List(Of String)
        Dim Paths As New List(Of String)
        ' Nothing is taken as no rows.
        For Each Torrent In If(Chosen, Enumerable.Empty(Of Torrenting.RowInfo))
            If Torrent Is Nothing OrElse Torrent.IsFolder OrElse Torrent.Skipped OrElse
                Not Torrent.Complete OrElse Torrent.FullPath = "" Then
                Continue For
            End If
            Try
                ' The same path in a different case is added once.
                If File.Exists(Torrent.FullPath) AndAlso
                    Not Paths.Contains(Torrent.FullPath, StringComparer.OrdinalIgnoreCase) Then
                    Paths.Add(Torrent.FullPath)
                End If
            Catch ex As Exception
            End Try
        Next
        Return Paths
    End Function

    Public Function LoadFor(ByVal Chosen As IEnumerable(Of Torrenting.RowInfo)) As Handover
        Dim Paths As List(Of String) = FinishedFiles(Chosen)

        ' None of the rows is finished, there is nothing to hand over;
        ' say so.
        If Paths.Count = 0 Then
            Try
                Torrenting.Say.Invoke(NothingFinished, True)
            Catch ex As Exception
            End Try
            ' Nothing here means OnItemDrag starts no drag.
            Return Nothing
        End If

        Dim PackUp As Handover = Handover.OfFiles(Paths, DragFrom, Nothing)
        PackUp.Limit = DragOutMay
        Return PackUp

    End Function

    ''' <summary>
    ''' The rows to drag. What is chosen, unless the line the drag began
    ''' on is not one of them, then it is pulled out on its own.
    ''' </summary>
    Public Function RowsDragged(ByVal Started As ListViewItem) As List(Of Torrenting.RowInfo)
        Dim Lines As IEnumerable(Of ListViewItem) =
            If(Started IsNot Nothing AndAlso Not Started.Selected,
               {Started},
               SelectedItems.Cast(Of ListViewItem))
        Return Lines.Select(Function(I) TryCast(I.Tag, Torrenting.RowInfo)).
            Where(Function(R) R IsNot Nothing).ToList
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Right-click a line that is not chosen and it becomes the only
        ' chosen one, so the menu acts on what is pointed at; if the
        ' line was already chosen, the choice stays as it is.

        If e.Button = MouseButtons.Right Then
            Try
                Dim Under As ListViewItem = GetItemAt(e.X, e.Y)
                If Under IsNot Nothing AndAlso Not Under.Selected Then
                    ' The selection is cleared so only the line under the pointer is chosen.
                    SelectedItems.Clear()
                    Under.Selected = True
                    Under.Focused = True
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    Protected Overrides Sub OnItemDrag(e As ItemDragEventArgs)
        MyBase.OnItemDrag(e)
        ' Only left-button drags, and only when DragsOut is set.
        If Not DragsOut OrElse e.Button <> MouseButtons.Left Then Return

        Dim Handing As Handover = LoadFor(RowsDragged(TryCast(e.Item, ListViewItem)))
        If Handing IsNot Nothing Then
            Handover.Begin(Me, Handing, DragOutMay)
        End If

    End Sub

    ''' <summary>
    ''' Put the torrents into the list.
    ''' 
    ''' If they are the same torrents the list already has, only the
    ''' cells that differ are written; untouched lines stay as they are,
    ''' no scrollbar moves, no selection moves.
    ''' 
    ''' Any other change rebuilds the list, then brings the line that
    ''' was at the top back into view.
    ''' </summary>
    Public Sub Show(ByVal Rows As IList(Of Torrenting.RowInfo))

        If ThumbHeld() Then
            ' The list must not be shuffled under the press;
            ' hold the new rows until the button is let go.
            Pending = New List(Of Torrenting.RowInfo)(Rows)
            Return
        End If

        ' Rows held back earlier are replaced by these.
        Pending = Nothing

        ' Nothing means the torrents changed, so the list is rebuilt.
        Dim Lines() As ListViewItem = Matched(Rows)

        ' The old value is kept and put back, so a caller that already set Settling keeps it.
        ' While true, the ticks Fill sets raise no ChecksChanged.
        Dim Quiet As Boolean = Settling
        Settling = True

        Try
            If Lines IsNot Nothing Then

                ' The same torrents: only write what changed.

                Dim Changed As Boolean = False

                For I As Integer = 0 To Rows.Count - 1
                    If Differs(Lines(I), Rows(I)) Then
                        If Not Changed Then
                            ' BeginUpdate only on the first change; the EndUpdate below pairs with
                            ' it only when Changed is true.
                            BeginUpdate()
                            Changed = True
                        End If
                        Fill(Lines(I), Rows(I))
                    Else
                        ' A line that did not differ still takes the new row object, so RowsShown,
                        ' the drag and the sort read the newest values.
                        Lines(I).Tag = Rows(I)
                    End If
                Next

                If Changed Then
                    Try
                        ' The values that changed may move lines; Sort uses the comparer Resort
                        ' last set.
                        If SortColumn >= 0 Then Sort()
                    Finally
                        EndUpdate()
                    End Try
                    Invalidate()
                End If

                Return
            End If

            ' The list has changed shape: rebuild it.

            Dim ByName As String = Nothing
            Dim Place As Integer = 0

            ' The top line is noted before Clear, so it can be found again.
            If TopItem IsNot Nothing Then
                Place = TopItem.Index
                ByName = TopItem.Text
            End If

            BeginUpdate()

            Try
                Items.Clear()

                For Each Row As Torrenting.RowInfo In Rows
                    Dim Line As New ListViewItem(Row.Name)

                    ' One empty cell for each column after Name, so the cell indices match the
                    ' column constants.
                    For Each Column As Integer In {SizeColumn, ProgressColumn, StateColumn, SpeedColumn, EtaColumn}
                        Line.SubItems.Add("")
                    Next

                    ' Files column
                    If _ShowFiles Then
                        Line.SubItems.Add("")
                    End If

                    Items.Add(Line)
                Next

                For I As Integer = 0 To Rows.Count - 1
                    Fill(Items(I), Rows(I))
                Next

                ' A rebuilt list is put back in the order last chosen.
                If SortColumn >= 0 Then Resort()
            Finally
                EndUpdate()
            End Try

            ' After EndUpdate, so line bounds can be read.
            BackToTop(ByName, Place)
            Invalidate()
        Finally
            Settling = Quiet
        End Try

    End Sub

    Private Pending As List(Of Torrenting.RowInfo) = Nothing
    ''' <summary>
    ''' Zero: the thumb is not held. Else: the tick of the last thumb drag.
    ''' </summary>
    Private ThumbSeen As Long = 0

    Private Function ThumbHeld() As Boolean
        If ThumbSeen = 0 Then Return False
        If (MouseButtons And MouseButtons.Left) <> MouseButtons.None Then Return True
        ' Within 1.5 seconds of the last thumb drag the thumb counts as held even with the button
        ' up, so rows coming just after the release still wait. After that the mark is cleared and
        ' Show goes ahead.
        If FenreVel.Net48.TickCount64 - ThumbSeen < 1500 Then Return True
        ThumbSeen = 0
        Return False
    End Function

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)

        ' The vertical scrollbar messages: dragging the thumb marks the
        ' press, so Show() holds back new rows until it ends.

        If m.Msg = WM_VSCROLL Then
            ' The low word of WParam is the scroll code.
            Select Case CInt(m.WParam.ToInt64() And &HFFFFL)
                Case SB_THUMBTRACK
                    ' Zero means "not held", so the mark is kept at 1 or more.
                    ThumbSeen = Math.Max(1, FenreVel.Net48.TickCount64)
                Case SB_THUMBPOSITION, SB_ENDSCROLL
                    ' The finger is up, show the last rows that came.
                    ThumbSeen = 0
                    If Pending IsNot Nothing AndAlso IsHandleCreated Then
                        ' Show runs after this message is done, not inside WndProc. ThumbSeen is
                        ' already zero, so that Show is not held back again.
                        BeginInvoke(New Action(Sub()
                                                   ShowPending()
                                               End Sub))
                    End If
            End Select
        End If

    End Sub

    Private Sub ShowPending()
        ' This runs later through BeginInvoke, by when the list may be gone.
        If IsDisposed OrElse Pending Is Nothing Then Return

        Dim Rows As List(Of Torrenting.RowInfo) = Pending
        Pending = Nothing

        Show(Rows)
    End Sub

    ''' <summary>
    ''' Are these rows the lines already on the screen, row for row?
    ''' If so, return the lines in the order of the rows.
    ''' </summary>
    Private Function Matched(Rows As IList(Of Torrenting.RowInfo)) As ListViewItem()

        ' A different count always means a rebuild.
        If Rows.Count <> Items.Count Then Return Nothing

        Dim Lines(Rows.Count - 1) As ListViewItem
        Dim SameOrder As Boolean = True

        For I As Integer = 0 To Rows.Count - 1
            Dim First As Torrenting.RowInfo = TryCast(Items(I).Tag, Torrenting.RowInfo)
            If First Is Nothing OrElse
               Not String.Equals(First.Name, Rows(I).Name, StringComparison.OrdinalIgnoreCase) Then
                SameOrder = False
                Exit For
            End If
            Lines(I) = Items(I)
        Next

        ' Example: rows A, B, C shown sorted as C, A, B. The walk fails at the first line, and the
        ' lookup below gives the lines of A, B and C in row order.
        If SameOrder Then Return Lines

        ' The order differs, as after a sort: match the rows to the
        ' lines by name. A missing or doubled name means the list has
        ' changed.

        Dim Found As New Dictionary(Of String, ListViewItem)(StringComparer.OrdinalIgnoreCase)
        For Each Line As ListViewItem In Items
            Dim Shown As Torrenting.RowInfo = TryCast(Line.Tag, Torrenting.RowInfo)
            ' Two shown lines with the same name (ignoring case) can't be told apart, so such a
            ' list is always rebuilt.
            If Shown Is Nothing OrElse Found.ContainsKey(Shown.Name) Then Return Nothing
            Found(Shown.Name) = Line
        Next

        Dim Taken As New HashSet(Of ListViewItem)
        For I As Integer = 0 To Rows.Count - 1
            Dim Line As ListViewItem = Nothing
            ' A name asked for twice in the rows would take one line twice; that is treated as a
            ' change of shape.
            If Not Found.TryGetValue(Rows(I).Name, Line) OrElse Not Taken.Add(Line) Then
                Return Nothing
            End If
            Lines(I) = Line
        Next

        Return Lines

    End Function

    ''' <summary>
    ''' Scroll the line that was at the top back to the top, found by
    ''' its name or else by its place.
    ''' </summary>
    Private Sub BackToTop(Name As String, Place As Integer)

        ' Place 0 means the first line was at the top, which a rebuild keeps anyway.
        If Items.Count = 0 OrElse Place <= 0 Then Return

        Dim At As ListViewItem = Nothing
        If Name IsNot Nothing Then
            At = Items.Cast(Of ListViewItem).
                FirstOrDefault(Function(I) String.Equals(I.Text, Name, StringComparison.OrdinalIgnoreCase))
        End If
        ' The old top line is gone: use the line now at its place, or the last line.
        If At Is Nothing Then At = Items(Math.Min(Place, Items.Count - 1))

        Try
            If Items.Count < 2 OrElse Not IsHandleCreated Then Return
            Items(0).EnsureVisible()
            ' Line height in pixels, taken from the first two lines, which is why two lines are
            ' needed.
            Dim RowHeight As Integer = Items(1).Bounds.Top - Items(0).Bounds.Top
            If RowHeight > 0 AndAlso At.Index > 0 Then
                SendMessage(Handle, LVM_SCROLL, IntPtr.Zero, New IntPtr(At.Index * RowHeight))
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Function Differs(ByVal Line As ListViewItem, ByVal Row As Torrenting.RowInfo) As Boolean
        If Line.Text <> Row.Name Then Return True
        If Line.SubItems(SizeColumn).Text <> SizeText(Row.Length) Then Return True
        If Line.SubItems(ProgressColumn).Text <> PercentText(Row) Then Return True
        If Line.SubItems(StateColumn).Text <> Row.State Then Return True
        If Line.SubItems(SpeedColumn).Text <> SpeedText(Row.BytesPerSecond) Then Return True
        If Line.SubItems(EtaColumn).Text <> EtaText(Row) Then Return True
        ' A tick means wanted, so a tick equal to Skipped is out of step.
        If CheckBoxes AndAlso Line.Checked = Row.Skipped Then Return True

        ' The Files cell is only compared while that column is shown.

        If _ShowFiles AndAlso (Line.SubItems.Count <= FilesColumn OrElse
            Line.SubItems(FilesColumn).Text <> Row.FilesText) Then Return True

        If Line.ImageKey <> PictureFor(Row) Then Return True

        ' The exact fraction and length matter too: the bar and the
        ' sort use them, not only the words.

        Dim Last As Torrenting.RowInfo = TryCast(Line.Tag, Torrenting.RowInfo)
        ' The words round. 42.1% and 42.8% both read "42%", yet the bar width differs, and "5.1
        ' MB" hides byte changes that the Size sort uses.
        Return Last Is Nothing OrElse Last.Fraction <> Row.Fraction OrElse Not Last.Length = Row.Length

    End Function

    ''' <summary>
    ''' Write a row into a line, cell by cell.
    ''' </summary>
    Private Sub Fill(ByVal Line As ListViewItem, ByVal Row As Torrenting.RowInfo)
        Line.Tag = Row

        Put(Line, NameColumn, Row.Name)
        Put(Line, SizeColumn, SizeText(Row.Length))
        Put(Line, ProgressColumn, PercentText(Row))
        Put(Line, StateColumn, Row.State)
        Put(Line, SpeedColumn, SpeedText(Row.BytesPerSecond))
        Put(Line, EtaColumn, EtaText(Row))

        ' Reached only from Show, where Settling is true.
        If CheckBoxes AndAlso Line.Checked = Row.Skipped Then
            ' The tick is set by this code; Settling keeps it from
            ' being passed on as a change made by hand.
            Line.Checked = Not Row.Skipped
        End If

        ' Lines made before the Files column was added have no Files cell; it is added to them
        ' here.
        If _ShowFiles Then
            Do While Line.SubItems.Count <= FilesColumn
                Line.SubItems.Add("")
            Loop
            Put(Line, FilesColumn, Row.FilesText)
        End If

        Dim Picking As String = PictureFor(Row)
        ' Written only when it differs.
        If Line.ImageKey <> Picking Then Line.ImageKey = Picking
    End Sub

    ''' <summary>
    ''' Pour words into a cell, unless they already say so.
    ''' </summary>
    Private Shared Sub Put(ByVal Line As ListViewItem, ByVal Cell As Integer, ByVal Words As String)
        If Cell = NameColumn Then
            If Line.Text <> Words Then Line.Text = Words
        Else
            If Line.SubItems(Cell).Text <> Words Then Line.SubItems(Cell).Text = Words
        End If
    End Sub

    Private ReadOnly EmojiFont As New Font("Segoe UI Emoji", 9.5F)

    ''' <summary>
    ''' The ETA cell: empty for a skipped torrent, a thumbs up once all
    ''' is downloaded, else the time left.
    ''' </summary>
    Public Shared Function EtaText(ByVal Row As Torrenting.RowInfo) As String
        If Row.Skipped Then Return ""
        ' The length test keeps a zero-length torrent from reading as finished.
        If Row.Length > 0 AndAlso Row.Done >= Row.Length Then Return ThumbsUp
        Return RateTracker.Said(Row.Eta)
    End Function

    ''' <summary>
    ''' The percent number written over the progress bar.
    ''' </summary>
    Public Shared Function PercentText(ByVal Row As Torrenting.RowInfo) As String
        ' 100% only once the torrent is complete; until then at most 99%.
        If Row.Complete Then Return "100%"
        ' Floor and the cap keep the percent below 100 until Complete. Example: 0.999 shows "99%",
        ' and so does 1.0 when not complete.
        Return Math.Min(99, CInt(Math.Floor(Row.Fraction * 100.0))).ToString & "%"
    End Function

    ''' <summary>
    ''' Size in words, such as "5.1 MB". Never in bytes: anything below
    ''' one KB is shown as 1 KB, whole KB are rounded up.
    ''' </summary>
    Public Shared Function SizeText(ByVal Bytes As Long) As String
        If Bytes <= 0 Then Return "0 KB"
        ' Example: 1500 bytes is 1.46 KB and shows "2 KB"; 5,347,738 bytes is 5222.4 KB, then 5.1
        ' MB.
        If Bytes < 1024 Then Return "1 KB"

        Dim Units() As String = {"KB", "MB", "GB", "TB"}
        Dim Amount As Double = Bytes / 1024.0
        Dim Place As Integer = 0
        ' Stops at TB, so 2048 TB reads "2,048.0 TB". N0 and N1 use the current culture's
        ' separators.
        Do While Amount >= 1024.0 AndAlso Place < Units.Length - 1
            Amount /= 1024.0
            Place += 1
        Loop
        Dim Shown As String = If(Place = 0,
                                Math.Ceiling(Amount).ToString("N0"),
                                Amount.ToString("N1"))
        Return Shown & " " & Units(Place)
    End Function

    ''' <summary>
    ''' Speed written with "/s" after the size; nothing for a torrent
    ''' at a standstill.
    ''' </summary>
    Public Shared Function SpeedText(ByVal BytesPerSecond As Double) As String
        If BytesPerSecond < 1 Then Return ""
        ' CLng rounds. Example: 1500.7 B/s becomes 1501 and shows "2 KB/s".
        Return SizeText(CLng(BytesPerSecond)) & "/s"
    End Function

    ''' <summary>
    ''' The key of the small picture for a row. A folder gets one
    ''' folder picture, a file the picture of its extension; an
    ''' unfinished one gets its own picture, keyed with a "!".
    ''' </summary>
    Private Function PictureFor(ByVal Row As Torrenting.RowInfo) As String
        If Row.IsFolder Then

            ' All folders share one of two pictures, made from the first folder met in that state.
            Dim Key As String = If(Row.Complete, "<folder>", "<folder>!")
            If Not Pictures.Images.ContainsKey(Key) Then
                Try
                    Dim Image As Image = Nothing
                    If System.IO.Directory.Exists(Row.FullPath) Then
                        Dim Describer As Document_Base = Document_Type_Registry.DescriberFor(Row.FullPath, FenreVel.FileKind.Folder)
                        Image = If(Describer Is Nothing,
                                  DocumentFaces.Quick(New DirectoryInfo(Row.FullPath), 16, ""),
                                  Describer.Thumbnail(Row.FullPath, 16, True))
                    End If
                    ' A folder missing on disk adds nothing, so the next row tries again.
                    If Image IsNot Nothing Then Pictures.Images.Add(Key, Image)
                Catch ex As Exception
                End Try
            End If

            Return If(Pictures.Images.ContainsKey(Key), Key, "")

        End If

        ' A file: the picture is asked for by name only, an unfinished
        ' one with the ".!mt" extension of a partial download.

        Dim Grabbed As String = Row.Name
        Dim Getting As String = If(Row.Complete, Grabbed, Grabbed & ".!mt")
        ' The picture is keyed by lower-case extension, so every file with that extension shares
        ' it.
        Dim Key_ As String = IO.Path.GetExtension(Grabbed).ToLowerInvariant &
                             If(Row.Complete, "", "!")
        If Not Pictures.Images.ContainsKey(Key_) Then
            Try
                ' The path is made under the temp folder from the name alone; the file need not be
                ' there, only its name is used.
                Dim Image As Image =
                    DocumentFaces.Quick(New IO.FileInfo(
                    IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileName(Getting))), 16, "")
                If Image IsNot Nothing Then Pictures.Images.Add(Key_, Image)
            Catch ex As Exception
            End Try
        End If

        Return If(Pictures.Images.ContainsKey(Key_), Key_, "")

    End Function

    ' The column headings are drawn by Windows.
    Protected Overrides Sub OnDrawColumnHeader(e As DrawListViewColumnHeaderEventArgs)
        e.DrawDefault = True
    End Sub

    ' The lines are drawn cell by cell in OnDrawSubItem.
    Protected Overrides Sub OnDrawItem(e As DrawListViewItemEventArgs)
        ' OnDrawSubItem draws every cell.
        e.DrawDefault = False
    End Sub

    ''' <summary>
    ''' Draw one cell: the background, then for the name the tick box,
    ''' the picture and the name; for the progress the bar; for a
    ''' finished ETA the thumbs up; else the words of the cell.
    ''' </summary>
    Protected Overrides Sub OnDrawSubItem(e As DrawListViewSubItemEventArgs)

        Dim Row As Torrenting.RowInfo = TryCast(e.Item.Tag, Torrenting.RowInfo)
        Dim Chosen As Boolean = e.Item.Selected

        Dim BackgroundColor As Color =
            If(Chosen, DesktopColors.Selection, BackColor)
        Dim TextColor As Color =
            If(Chosen, DesktopColors.SelectionText, ForeColor)

        ' The background, highlighted or not.
        Using Back As New SolidBrush(BackgroundColor)
            ' Each cell is drawn whole, so its ground is painted first.
            e.Graphics.FillRectangle(Back, e.Bounds)
        End Using

        Dim Box As Rectangle = e.Bounds

        Const EmptyTextFlags As TextFormatFlags =
            TextFormatFlags.NoPrefix Or
            TextFormatFlags.Left Or
            TextFormatFlags.VerticalCenter Or
            TextFormatFlags.SingleLine Or
            TextFormatFlags.EndEllipsis

        If e.ColumnIndex = NameColumn Then

            Dim AfterCheck As Integer = 0
            Dim ImageKey_ As String

            ' The tick box, if shown.

            If CheckBoxes Then
                Dim Size As Size =
                    CheckBoxRenderer.GetGlyphSize(e.Graphics, VisualStyles.CheckBoxState.UncheckedNormal)
                CheckBoxRenderer.DrawCheckBox(e.Graphics,
                                        New Point(Box.X + 3, Box.Y + (Box.Height - Size.Height) \ 2),
                                        If(e.Item.Checked,
                                            VisualStyles.CheckBoxState.CheckedNormal,
                                            VisualStyles.CheckBoxState.UncheckedNormal))
                ' 3 pixels before the box and 3 after it.
                AfterCheck = Size.Width + 6
            End If

            ' The 16 by 16 picture of the file or folder.

            ImageKey_ = e.Item.ImageKey
            If ImageKey_ <> "" AndAlso Pictures.Images.ContainsKey(ImageKey_) Then
                e.Graphics.DrawImage(
                    Pictures.Images(ImageKey_),
                    Box.X + 2 + AfterCheck,
                    Box.Y + (Box.Height - 16) \ 2,
                    16, 16)
            End If

            ' 22 is a 2-pixel margin, the 16-pixel picture and a 4-pixel gap. The width keeps 2
            ' more free on the right and never goes below zero.
            Box = New Rectangle(Box.X + 22 + AfterCheck, Box.Y,
                                Math.Max(0, Box.Width - 24 - AfterCheck), Box.Height)

            ' Skipped names are dimmed with grey text, unless the line
            ' is chosen.

            TextRenderer.DrawText(e.Graphics, e.SubItem.Text, Font, Box,
                If(Row IsNot Nothing AndAlso Row.Skipped AndAlso Not Chosen,
                SystemColors.GrayText, TextColor),
                EmptyTextFlags)

            Return
        End If

        ' A line with no row falls through and is drawn as text.
        If e.ColumnIndex = ProgressColumn AndAlso Row IsNot Nothing Then
            Bar(e.Graphics, Box, Row, Chosen, TextColor)
            Return
        End If

        ' The thumbs up is drawn in the emoji font.

        If e.ColumnIndex = EtaColumn AndAlso e.SubItem.Text = ThumbsUp Then
            TextRenderer.DrawText(e.Graphics, ThumbsUp, EmojiFont,
                New Rectangle(Box.X + 4, Box.Y, Math.Max(0, Box.Width - 8), Box.Height),
                TextColor,
                TextFormatFlags.NoPrefix Or TextFormatFlags.NoClipping Or
                TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or
                TextFormatFlags.Right)
            Return
        End If

        ' Any other cell: its words, aligned as its column.

        Dim FormatFlags As TextFormatFlags =
            TextFormatFlags.NoPrefix Or
            TextFormatFlags.VerticalCenter Or
            TextFormatFlags.SingleLine Or
            TextFormatFlags.EndEllipsis

        ' Alignment follows the column, as set in New.
        If Columns(e.ColumnIndex).TextAlign = HorizontalAlignment.Right Then
            FormatFlags = FormatFlags Or TextFormatFlags.Right
        Else
            FormatFlags = FormatFlags Or TextFormatFlags.Left
        End If

        TextRenderer.DrawText(e.Graphics, e.SubItem.Text, Font,
            New Rectangle(Box.X + 4, Box.Y, Math.Max(0, Box.Width - 8), Box.Height),
            TextColor, FormatFlags)

    End Sub

    ''' <summary>
    ''' The progress bar with the percent number written over it: grey
    ''' ground, blue while downloading, green once complete.
    ''' </summary>
    Private Sub Bar(ByVal Ink_ As Graphics, ByVal Box As Rectangle, ByVal Row As Torrenting.RowInfo,
        Chosen As Boolean, Ink As Color)

        Dim Slot As New Rectangle(Box.X + 4, Box.Y + 3,
                                       Math.Max(2, Box.Width - 8),
                                       Math.Max(2, Box.Height - 7))

        ' Example: a 170-wide cell gives a 162-wide slot. The inside is 160, so a fraction of 0.5
        ' fills 80 pixels.
        Dim Filled As Integer = CInt(Math.Floor((Slot.Width - 2) * Row.Fraction))
        Dim Finished As Boolean = Row.Complete

        Using Ground As New SolidBrush(
            Color.FromArgb(If(Chosen, 80, 255), 232, 232, 232))
            Ink_.FillRectangle(Ground, Slot)
        End Using
        If Filled > 0 Then
            Using Fill As New SolidBrush(
                If(Finished, Color.FromArgb(76, 175, 80), Color.FromArgb(52, 152, 219)))
                Ink_.FillRectangle(Fill, Slot.X + 1, Slot.Y + 1, Filled, Slot.Height - 2)
            End Using
        End If

        Using Edge As New Pen(Color.FromArgb(160, 160, 160))
            Ink_.DrawRectangle(Edge, Slot.X, Slot.Y, Slot.Width - 1, Slot.Height - 1)
        End Using

        ' Dark text in every state, since it sits on the light bar.
        TextRenderer.DrawText(Ink_, PercentText(Row), Font, Slot,
            Color.FromArgb(30, 30, 30),
            TextFormatFlags.NoPrefix Or TextFormatFlags.HorizontalCenter Or
            TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)

    End Sub

    Private SortColumn As Integer = -1
    Private SortAscending As Boolean = True

    ''' <summary>
    ''' A click on the sorted column turns the order round; a click on
    ''' another column sorts on it ascending.
    ''' </summary>
    Protected Overrides Sub OnColumnClick(ByVal e As ColumnClickEventArgs)
        MyBase.OnColumnClick(e)

        If e.Column = SortColumn Then
            SortAscending = Not SortAscending
        Else
            SortColumn = e.Column
            SortAscending = True
        End If

        Resort()
    End Sub

    ''' <summary>
    ''' The column the list is sorted on, or -1 when it is not sorted.
    ''' </summary>
    Public ReadOnly Property SortedOn() As Integer
        Get
            Return SortColumn
        End Get
    End Property

    ''' <summary>
    ''' Compares two lines by one column, ascending or descending; any
    ''' other column than the known ones sorts by Name.
    ''' </summary>
    Private NotInheritable Class RowOrder
        Implements IComparer

        Private ReadOnly Column As Integer
        Private ReadOnly Up As Boolean

        Public Sub New(ByVal NewColumn As Integer, ByVal NewUp As Boolean)
            Column = NewColumn
            Up = NewUp
        End Sub

        Public Function Compare(ByVal A As Object, ByVal B As Object) As Integer _
            Implements IComparer.Compare
            Dim One As Torrenting.RowInfo = TryCast(CType(A, ListViewItem).Tag, Torrenting.RowInfo)
            Dim Two As Torrenting.RowInfo = TryCast(CType(B, ListViewItem).Tag, Torrenting.RowInfo)
            ' Lines without a row compare equal to anything.
            If One Is Nothing OrElse Two Is Nothing Then Return 0

            Dim Result As Integer
            Select Case Column
                Case SizeColumn
                    Result = One.Length.CompareTo(Two.Length)
                Case ProgressColumn
                    Result = One.Fraction.CompareTo(Two.Fraction)
                Case StateColumn
                    Result = String.Compare(One.State, Two.State, StringComparison.CurrentCultureIgnoreCase)
                Case SpeedColumn
                    Result = One.BytesPerSecond.CompareTo(Two.BytesPerSecond)
                Case EtaColumn
                    ' A missing ETA sorts before any value when ascending.
                    Result = Nullable.Compare(One.Eta, Two.Eta)
                Case Else ' Name
                    Result = String.Compare(One.Name, Two.Name, StringComparison.CurrentCultureIgnoreCase)
            End Select
            ' Descending is the ascending result turned round.
            Return If(Up, Result, -Result)
        End Function
    End Class

    Private Sub Resort()
        ' A new comparer each time, since column and direction are fixed in it.
        ListViewItemSorter = New RowOrder(SortColumn, SortAscending)
        Sort()
    End Sub

    ''' <summary>
    ''' Free the pictures and the emoji font.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The image list and the emoji font were made here, so they are freed here.
        If disposing Then
            Try
                Pictures.Dispose()
                EmojiFont.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function SendMessage(ByVal Handle As IntPtr, ByVal Msg As Integer,
                                 ByVal W As IntPtr, ByVal L As IntPtr) As IntPtr
    End Function

    Private Const WM_VSCROLL As Integer = &H115
    Private Const SB_THUMBPOSITION As Integer = 4
    Private Const SB_THUMBTRACK As Integer = 5
    Private Const SB_ENDSCROLL As Integer = 8
    Private Const LVM_SCROLL As Integer = &H1014

End Class
