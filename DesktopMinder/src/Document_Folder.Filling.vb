Imports System.IO
Imports FenreVel

Partial Public Class Document_Folder
    Inherits Document_Base


	Private Function Gathered(Folder As DirectoryInfo) As List(Of FileSystemInfo)
		' The folder's contents: everything below it when flattened, else its subfolders and files.
		Dim Everything As New Gathering
		' Worker entries are dropped in both the flattened and the plain listing.
		Dim Kept As Func(Of FileSystemInfo, Boolean) = Function(Entry) Not ProjectFolders.IsMakingName(Entry.Name)

		Dim Listed = Flattened(Folder, _ShowHidden)
		If Listed IsNot Nothing Then ' flattened: this folder, its subfolders and theirs
			Everything.AddRange(Listed.Where(Kept))
			LeaveOutShadowed(Everything)

		Else ' the subfolders, then the files in this folder
			Everything.AddRange(Folder.EnumerateDirectories.Where(Kept))
			If _Watched <> WatchedShows.All Then ' only the files that are up next to watch
				' The folder's settings are read once for all files, not once per file.
				Dim Settings As New Folder_Settings(Folder.FullName)
				Dim Shows = _Watched = WatchedShows.Only
				Everything.AddRange(Folder.EnumerateFiles.Where(Kept).Where(Function(File) FilmMemory.IsFinished(File.FullName, Settings) = Shows))
			Else
				Everything.AddRange(Folder.EnumerateFiles.Where(Kept))
			End If
			LeaveOutShadowed(Everything)

		End If

		Return Everything

	End Function

	Private Sub LeaveOutShadowed(Everything As Gathering)
		' Leave out the shadowed project folders, unless hidden items are shown.
		If _ShowHidden Then Return ' they are in
		Everything.Hidden += Everything.RemoveAll(Function(E) Not Worth(E)) ' hidden, unlisted and bookkeeping entries
		' RemoveAll returns how many it removed, which is added to Hidden.
		Dim Shadowed = Everything.RemoveAll(Function(E) TypeOf (E) Is DirectoryInfo AndAlso FileNames.IsShadowedProject(E.FullName))
		Everything.Hidden += Shadowed ' counted as hidden items

	End Sub

	Private Sub Shown_(Everything As List(Of FileSystemInfo)) ' on the UI thread
		' Fill the list view with these things.
		Using FenreVel.Ledger.Timing("folder view filled")
			Filled_(Everything)
		End Using
		' If flattened and that hit the cap, let the user know the tail got left out.
		If _FlatOn AndAlso _FlatTruncated AndAlso CurrentFolder IsNot Nothing Then MailChecks.Tell("Showing the first " & FlatTree.MostRows.ToString("N0") & " items of " & CurrentFolder.Name & "; its folders hold more.")
		' A failure here does not undo the filled view.
		Try
			AfterListing()
		Catch Ex As Exception
		End Try

	End Sub

	Private Sub Filled_(Everything As List(Of FileSystemInfo))

		' The items to select: those selected now, unless something else is to be chosen.
		Dim Before = (From R As ListViewItem In List.SelectedItems Select TryCast(R.Tag, String)).Where(Function(P) Not String.IsNullOrEmpty(P)).ToHashSet(StringComparer.OrdinalIgnoreCase)
		' In Visual Basic a String compared with Nothing also equals "", so this reads
		' "ChooseAfter is not empty". The same pattern appears wherever "= Nothing = False" tests
		' a string.
		If ChooseAfter = Nothing = False Then ' a delete's own choosing wins out
			Before.Clear()
			Before.Add(ChooseAfter)
			ChooseAfter = ""
		End If
		Dim Stand As String() = Nothing ' a saved posture as read: the top path, the focused path, then the selected paths
		' A back or a forward again: take the posture saved for this folder.
		If Returning = Nothing = False AndAlso CurrentFolder IsNot Nothing AndAlso String.Equals(Returning, Keyed(CurrentFolder.FullName), StringComparison.OrdinalIgnoreCase) Then
			Dim Posed As String = Nothing
			If Postures.TryGetValue(Returning, Posed) Then
				Postures.Remove(Returning)
				' Stand(0) is the top path, Stand(1) the focused path, and the rest are selected
				' paths, matching what Standing writes.
				Stand = Posed.Split({ControlChars.Lf}, StringSplitOptions.None)
				If Stand.Length > 2 Then
					For Each S In Stand.Skip(2)
						If S = Nothing = False Then Before.Add(S) ' the items which were selected
					Next
				End If
			End If
			Returning = ""
		End If
		Dim Brought As String = "" ' an item just brought in, to be chosen and shown
		' This comes after the saved posture, so a newcomer replaces the posture's selection and
		' its scrolling.
		If UpChild = Nothing = False AndAlso CurrentFolder IsNot Nothing AndAlso String.Equals(Keyed(UpTo), Keyed(CurrentFolder.FullName), StringComparison.OrdinalIgnoreCase) Then
			Brought = UpChild
			Before.Clear() ' unselect everything
			Before.Add(Brought) ' selecting the new one, so it shows
			Stand = Nothing
			UpChild = ""
			UpTo = ""
		End If
		' Also go back to just where we were, if we're in the same folder again.
		Dim FoldAt As Footing = Nothing
		' Only when no saved posture was taken and this is the folder listed last. This must run
		' before ListedFrom is overwritten just below.
		If Stand Is Nothing AndAlso CurrentFolder IsNot Nothing AndAlso String.Equals(ListedFrom, CurrentFolder.FullName, StringComparison.OrdinalIgnoreCase) Then
			FoldAt = Footed()
		End If
		ListedFrom = If(CurrentFolder?.FullName, "")
		' A plain List, rather than a Gathering, counts as none hidden.
		_HiddenHere = If(TryCast(Everything, Gathering)?.Hidden, 0) ' how many were left out, if we are told
		Roomed()

		Fetching += 1 ' a new listing begins
		Asked.Clear()
		Ahead.Clear()
		Subjects.Clear()
		Lines.Clear()
		List.Cloud.Clear()
		_InCloud = False
		Try
			' The probe path is a child of the folder. Any failure leaves _InCloud False.
			_InCloud = CurrentFolder IsNot Nothing AndAlso Pinning.InOneDrive(System.IO.Path.Combine(CurrentFolder.FullName, "x")) ' probe the folder's cloud status
		Catch Ex As Exception
		End Try
		_Qualifier = FaceQualifier() ' the current filter, worked out just once
		Context = Threading.SynchronizationContext.Current

		List.BeginUpdate() ' suspend redraw
		List.Items.Clear()
		Icons.Images.Clear()
		Big.Images.Clear()
		Slots.Clear()
		Faced.Clear()
		Dresser.Stop()
		Arrivals.Clear()
		CountPictures(Everything)
		If _Deciding Then Decided()
		ChooseColumns(Everything) ' choose which column set this view gets

		' Sort by the sort column, remembering worked-out values while sorting.
		Remembered = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		' The first column kind in Present whose sort key resolves to a column with a Measure
		' decides the sort. If none does, Measuring stays Nothing.
		Dim Column As FolderColumn = (From Kind In Present Select FolderColumns.Resolve(SortKey, Kind)).FirstOrDefault(Function(C) C IsNot Nothing AndAlso C.Measure IsNot Nothing)
		Measuring = Column?.Measure
		' Remembered and Measuring live only for the sort. Finally clears them even if Compare
		' throws.
		Try
			Everything.Sort(AddressOf Compare)
		Finally
			Remembered = Nothing
			Measuring = Nothing
		End Try

		' This folder's mail status, and listening for its changes.
		_Unread = If(_MailRoot = Nothing, Nothing, MailReading.Unread(CurrentFolder.FullName))
		' The handler is added once. Listing again must not add it a second time.
		If _MailRoot <> Nothing AndAlso _HearingMail = False Then
			AddHandler MailReading.Marked, AddressOf MailMarked
			_HearingMail = True
		End If

		AskAhead(Everything)

		' Make a row for each item, in the sorted order.
		Dim Sorted As New List(Of ListViewItem)
		For Each Entry In Everything
			Dim Item = RowFor(Entry)
			If Before.Count > 0 AndAlso Before.Contains(Entry.FullName) Then Item.Selected = True
			Sorted.Add(Item)
		Next

		' Add all list view items in one go.
		List.Items.AddRange(Sorted.ToArray)
		Spoken(Sorted.Count = 0)
		ShowSortIndicator() ' the arrow on the sort column

		List.EndUpdate() ' resume redraw

		FitList() ' size the list's columns to fit

		Footing_(FoldAt, Sorted) ' back to where the view stood before

		' A saved posture: restore its focused, top and selected items.
		If Stand IsNot Nothing AndAlso Stand.Length >= 2 AndAlso Later(Sub() Posed(Stand, Sorted)) = False Then Posed(Stand, Sorted)

		' An item just brought in: show it.
		If Brought = Nothing = False AndAlso Later(Sub() ShownRow(Brought, Sorted)) = False Then ShownRow(Brought, Sorted)

		Reckoned() ' the file quantities

		Fill(Sorted)

		Sweep.Stop()
		Sweep.Start()

		If Awaited = Nothing = False Then Reached()

	End Sub

	Private Function Standing() As String
		' This folder's posture: the path at the top of the view (in Details view), the focused path and the selected paths, one per line.
		Try
			If List Is Nothing OrElse List.Items.Count = 0 Then Return "" ' no items, nothing to keep
			Dim First As String = ""
			If List.View = View.Details Then
				Try
					First = If(TryCast(List.TopItem?.Tag, String), "") ' the TopItem could throw while the list redraws
				Catch Ex As Exception
				End Try
			End If
			Dim Active As String = If(TryCast(List.FocusedItem?.Tag, String), "") ' the path of the focused item, if any
			Dim Selected As List(Of String) = (From R As ListViewItem In List.Items Where R.Selected Select TryCast(R.Tag, String)).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList ' the selected items
			If Selected.Count = 0 AndAlso Active = "" Then ' nothing selected or focused
				' With nothing selected or focused and the view at its start, "" is returned so
				' Stored forgets the folder.
				If First = "" OrElse First = TryCast(List.Items(0).Tag, String) Then Return "" ' the view at its start: nothing to remember
			End If
			' This always gives at least two lines, even when the top or focused path is empty, so
			' a stored posture meets the Stand.Length >= 2 test. For example, "a" & vbLf & "b" &
			' vbLf & "c" & vbLf & "d" means top a, focused b, and c and d selected.
			Return String.Join(vbLf, {First, Active}.Concat(Selected))
		Catch Ex As Exception
			Return ""
		End Try

	End Function

	''' <summary>
	''' "C:\Docs\" and "C:\Docs" share the key "C:\Docs", and "C:\" becomes "C:".
	''' </summary>
	Private Shared Overloads Function Keyed(Where As String) As String
		' A folder's key, without any trailing slash.
		Return If(Where, "").TrimEnd("\"c, "/"c)

	End Function

	Private Sub Stored(Where As String)
		' Lay down this folder's posture.
		Try
			Dim View = Standing()
			If View = "" Then ' nothing to remember: forget any former posture
				Postures.Remove(Keyed(Where))
			Else
				Postures(Keyed(Where)) = View
				' Postures is held to 48 entries by removing whichever key comes first. Restore
				' does not trim.
				While Postures.Count > 48 ' keep only the latest folders
					Postures.Remove(Postures.Keys.First)
				End While
			End If
		Catch Ex As Exception
		End Try

	End Sub

	Private Sub Posed(Stood As String(), Rows As List(Of ListViewItem))
		' Restore the focused item and the top item, and bring the focused or a selected item into view.
		Try
			' This may run later, after the list has gone.
			If List Is Nothing OrElse List.IsDisposed Then Return
			Dim Find = Function(Path As String) As ListViewItem
						   If String.IsNullOrEmpty(Path) Then Return Nothing
						   ' Rows are matched only while they still belong to this list, since
						   ' this may run after a later listing replaced them.
						   Return Rows.FirstOrDefault(Function(R) R.ListView Is List AndAlso R.Tag?.ToString.Equals(Path, StringComparison.OrdinalIgnoreCase)) ' the list view's current row for this path
					   End Function

			Dim Focused = Find(Stood(1))
			If Focused Is Nothing = False Then Focused.Focused = True ' bring back the focused item
			Dim TopRow = Find(Stood(0)) ' the item that was at the top of the view
			If TopRow Is Nothing = False AndAlso List.View = View.Details Then
				Try
					List.TopItem = TopRow
				Catch Ex As Exception
				End Try
			End If
			' With nothing focused, the first selected row is brought into view instead.
			Dim Anchor = If(Focused, Rows.FirstOrDefault(Function(R) R.ListView Is List AndAlso R.Selected))
			If Anchor Is Nothing = False Then Anchor.EnsureVisible()
		Catch Ex As Exception
		End Try

	End Sub

	Private Sub ShownRow(Wanted As String, Rows As List(Of ListViewItem))
		' Focus and show a newcomer item, if it is among the rows.
		Try
			If List Is Nothing OrElse List.IsDisposed Then Return
			Dim Item = Rows.FirstOrDefault(Function(R) String.Equals(R.Tag, Wanted, StringComparison.OrdinalIgnoreCase))
			If Item Is Nothing Then Return
			Item.Focused = True
			Item.EnsureVisible()
		Catch Ex As Exception
		End Try

	End Sub

	Private Function Footed() As Footing
		' Our foothold: the first item in view, where it stands, and the paths from there on and back.
		Try
			' GetItemRect needs a created handle.
			If List Is Nothing OrElse List.IsHandleCreated = False OrElse List.Items.Count = 0 Then Return Nothing
			Dim Index As Integer = -1
			If List.View = View.Details Then ' in Details view, the top item
				Index = If(List.TopItem Is Nothing, -1, List.TopItem.Index)
			Else ' in the others, the first item in view
				Dim Visible = List.ClientRectangle
				For I = 0 To List.Items.Count - 1
					If List.GetItemRect(I).IntersectsWith(Visible) Then
						Index = I
						Exit For
					End If
				Next
			End If
			' No item falls within the client area, so there is no foothold.
			If Index < 0 Then Return Nothing
			Dim Titles As New List(Of String)
			' The paths from the foothold on, then those before it, nearest first.
			For I = Index To List.Items.Count - 1
				Titles.Add(TryCast(List.Items(I).Tag, String))
			Next
			For I = Index - 1 To 0 Step -1
				Titles.Add(TryCast(List.Items(I).Tag, String))
			Next
			Return New Footing With {
				.Paths = Titles,
				.Spot = List.GetItemRect(Index).Location}
		Catch Ex As Exception
			Return Nothing
		End Try

	End Function

	Private Sub Footing_(Foot As Footing, Rows As List(Of ListViewItem))
		' The same folder again: scroll so that the foothold item stands where it stood.
		Try
			If Foot Is Nothing OrElse Rows.Count = 0 Then Return
			If List Is Nothing OrElse List.IsHandleCreated = False Then Return
			Dim Names As New Dictionary(Of String, ListViewItem)(StringComparer.OrdinalIgnoreCase) ' the rows by path
			For Each Row In Rows
				Dim Title = TryCast(Row.Tag, String)
				If String.IsNullOrEmpty(Title) = False AndAlso Names.ContainsKey(Title) = False Then Names(Title) = Row
			Next
			Dim Spotted As ListViewItem = Nothing ' the first remembered path that is still listed
			For Each Title In Foot.Paths
				If String.IsNullOrEmpty(Title) = False AndAlso Names.TryGetValue(Title, Spotted) Then Exit For
				Spotted = Nothing
			Next
			If Spotted Is Nothing Then Return
			Dim Spot = List.GetItemRect(Spotted.Index)
			Dim DX = Spot.X - Foot.Spot.X  ' how far it has moved
			Dim DY = Spot.Y - Foot.Spot.Y
			If List.View = View.List Then ' List view scrolls by whole columns
				Dim ColumnWidth = SendMessage(List.Handle, LVM_GETCOLUMNWIDTH, IntPtr.Zero, IntPtr.Zero).ToInt32
				' Guards against a zero or negative width reported by the control.
				Dim StepX = Math.Max(1, ColumnWidth)
				' List view moves by whole columns, so one scroll may overshoot or fall short. The
				' offset is measured again after each try, and the loop stops once it is within
				' half a column. With a column width of 120, that means less than 60 pixels off.
				For Loops = 1 To 5 ' at most 5 tries
					If Math.Abs(DX) < Math.Max(1, StepX \ 2) Then Exit For
					SendMessage(List.Handle, LVM_SCROLL, New IntPtr(DX), IntPtr.Zero)
					DX = List.GetItemRect(Spotted.Index).X - Foot.Spot.X
				Next Loops
			Else
				If DX <> 0 OrElse DY <> 0 Then
					SendMessage(List.Handle, LVM_SCROLL, New IntPtr(DX), New IntPtr(DY))
				End If
			End If
		Catch Ex As Exception
		End Try

	End Sub

	Public Overrides Function Posture() As String
		Return Standing()

	End Function

	Public Overrides Sub Restore(Where As String, Said As String)
		' Take a posture saved earlier for a folder.
		If String.IsNullOrEmpty(Where) OrElse String.IsNullOrEmpty(Said) Then Return
		' This overwrites any posture already kept for the folder. Filled_ takes it when the
		' folder is returned to.
		Postures(Keyed(Where)) = Said

	End Sub

	Private Sub Waiting_(On_ As Boolean)
		' The busy cursor, on or off.
		If On_ Then
			If Hourglass Is Nothing Then Hourglass = New Busy(True)
		Else
			If Hourglass Is Nothing = False Then Hourglass.Dispose() : Hourglass = Nothing
		End If

	End Sub

	Private Sub Calmed(Mine As Integer)
		' The background listing is done: back on the UI thread.
		Try
			Dim Done As Action = Sub()
									 _FlatSpoke = False
									 MailChecks.Working("")
								 End Sub
			Dim Poster = FlatContext
			If Poster IsNot Nothing Then
				Poster.Post(Sub(State) Done(), Nothing)
				Return
			End If
			Dim Host = Onscreen
			' BeginInvoke needs a live window handle. Without one, nothing is posted.
			If Host Is Nothing OrElse Host.IsDisposed OrElse Host.IsHandleCreated = False Then Return
			If Host.InvokeRequired Then
				Host.BeginInvoke(Done)
			Else
				Done()
			End If
		Catch Ex As Exception
		End Try

	End Sub

	Private Sub FlatQuieted()
		' Stop showing the working note.
		If _FlatSpoke = False Then Return
		_FlatSpoke = False
		MailChecks.Working("")

	End Sub

	Public Sub Relist()
		' The contents of this folder have changed: list it again.
		Reread(False)

	End Sub

	Private Sub Caught()
		Relist()

	End Sub

	Private Function SettledInPlace(Found As List(Of FileSystemInfo)) As Boolean
		' A relist in place: when the new contents only lose items, remove those rows and keep the rest as they stand.
		Try
			If Found Is Nothing OrElse List Is Nothing OrElse List.IsHandleCreated = False OrElse CurrentFolder Is Nothing Then Return False
			If List.Items.Count = 0 Then Return False ' nothing on screen to reuse
			If String.Equals(ListedFrom, CurrentFolder.FullName, StringComparison.OrdinalIgnoreCase) = False Then Return False ' another folder
			Dim Keep As HashSet(Of String) = Found.Select(Function(F) F.FullName).ToHashSet(StringComparer.OrdinalIgnoreCase) ' those who stay
			Dim Gone As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) ' the paths listed now
			Dim Drop As New List(Of ListViewItem) ' rows to remove
			For Each Row As ListViewItem In List.Items
				Dim Where = TryCast(Row.Tag, String)
				' A row without a path cannot be matched, so the whole folder is listed again.
				If String.IsNullOrEmpty(Where) Then Return False
				Gone.Add(Where)
				If Keep.Contains(Where) = False Then Drop.Add(Row)
			Next
			' A relist in place only removes rows. Any path in the new contents that is not on
			' screen forces a full listing.
			If Keep.Any(Function(K) Gone.Contains(K) = False) Then Return False ' something new came in
			' When no rows are dropped, this returns True only within 4 seconds of the last
			' removal made in place. Otherwise it returns False.
			If Drop.Count = 0 Then Return (DateTime.UtcNow - InPlaceAt).TotalSeconds < EchoSeconds ' nothing taken away

			List.BeginUpdate()
			Try
				For Each Row In Drop
					List.Items.Remove(Row)
				Next
			Finally
				List.EndUpdate()
			End Try
			InPlaceAt = DateTime.UtcNow

			_HiddenHere = If(TryCast(Found, Gathering)?.Hidden, 0)
			Roomed()
			Spoken(List.Items.Count = 0)
			FitList()

			Reckoned() ' the item count
			Return True
		Catch Ex As Exception
			Return False
		End Try

	End Function

	Private Sub Reread(Deliberate As Boolean)
		' List the current folder again, on a background thread.

		If CurrentFolder IsNot Nothing Then

			Relisting += 1 ' this listing's number: earlier listings know they are outdated
			Dim Counted = Relisting
			' Counted and Mine are captured now, so the thread works with this listing's number
			' and folder even if they change.
			Dim Mine = CurrentFolder ' the current folder may change meanwhile

			If Deliberate Then Waiting_(True) ' the busy cursor when asked for

			' Calmed posts back through this context when the listing is done.
			FlatContext = Threading.SynchronizationContext.Current
			' A background thread does not keep the process alive at exit.
			Dim Lister As New Threading.Thread(Sub() StartListing(Counted, Mine, Deliberate)) With {.IsBackground = True, .Name = "Relisting"}
			' This has to be set before Start. It cannot be changed once the thread is running.
			Lister.SetApartmentState(Threading.ApartmentState.STA)
			Lister.Start()

		End If

	End Sub

	Public Property ShowHidden() As Boolean
		Get
			Return _ShowHidden
		End Get
		Set(value As Boolean)
			' An unchanged value neither saves the settings nor lists the folder again.
			If _ShowHidden = value Then Return
			_ShowHidden = value
			If Settings IsNot Nothing Then
				Settings.SetShowHidden(value)
				Recorded(Settings.Save(), value, Nothing, Nothing, Nothing)
			End If
			If CurrentFolder IsNot Nothing Then NavigateTo(CurrentFolder.FullName, False, False, False) ' show the folder again

		End Set
	End Property

	Public Property Flatten As Boolean
		Get
			Return _Flat
		End Get
		Set(value As Boolean)
			' An unchanged value neither saves the settings nor lists the folder again.
			If _Flat = value Then Return
			_Flat = value
			If Settings IsNot Nothing Then
				Settings.SetFlattened(value)
				Recorded(Settings.Save(), Nothing, Nothing, Nothing, value)
			End If
			If CurrentFolder IsNot Nothing Then NavigateTo(CurrentFolder.FullName, False, False, False) ' show the folder again

		End Set
	End Property

	Public ReadOnly Property IsFlattened As Boolean
		Get
			Return _FlatOn
		End Get
	End Property

	''' <summary>
	''' The qualifier this folder's faces are looked up by: a mail basket's own (its spam,
	''' newsletter or unknown messages), "" anywhere else.
	''' </summary>
	Private Function FaceQualifier() As String
		If CurrentFolder Is Nothing OrElse _MailRoot = "" Then Return ""
		Dim Basket = Mailboxes.BasketOf(CurrentFolder.FullName)
		If Not Basket.HasValue Then Return ""
		Select Case Basket.Value
			Case MailBasket.Spam : Return "Spam"
			Case MailBasket.Newsletters : Return "Newsletter"
			Case MailBasket.Unknown : Return "Unknown"
		End Select
		Return ""

	End Function

	''' <summary>
	''' How two entries order in the listing: by the column sorted on, turned for a descending
	''' sort, the name breaking ties; with no sort, in the order arranged by hand.
	''' </summary>
	Private Function Compare(Left As FileSystemInfo, Right As FileSystemInfo) As Integer
		If SortKey = NoSort Then
			Dim Placed = Rank(Left.Name).CompareTo(Rank(Right.Name))
			Return If(Placed <> 0, Placed, ByName(Left, Right))
		End If
		Dim Order = CompareOn(Left, Right)
		If Order = 0 AndAlso SortKey <> FolderColumns.NameKey Then Order = ByName(Left, Right)
		Return If(SortAscending, Order, -Order)

	End Function

	''' <summary>
	''' Messages marked read or unread anywhere: their rows here turn plain or bold.
	''' </summary>
	Private Sub MailMarked(Paths As IList(Of String), Read As Boolean)
		Ashore(Sub()
				   If _Unread Is Nothing OrElse List Is Nothing OrElse List.IsDisposed OrElse Paths Is Nothing Then Return
				   For Each One In Paths
					   If Read Then _Unread.Remove(One) Else _Unread.Add(One)
					   Dim Row As ListViewItem = Nothing
					   If Lines.TryGetValue(One, Row) Then Row.Font = If(Read, List.Font, BoldFont())
				   Next
			   End Sub)

	End Sub

	Private Function BoldFont() As Font
		If _Bold Is Nothing Then _Bold = New Font(List.Font, FontStyle.Bold)
		Return _Bold

	End Function

	''' <summary>
	''' Starts reading the faces of the first rows before the rows are made, so the top of the
	''' list shows its own faces at once.
	''' </summary>
	Private Sub AskAhead(Everything As List(Of FileSystemInfo))
		For Each Entry In Everything.Take(AheadRows)
			If Not DocumentFaces.NeedsReading(Entry, SmallSide(), _Qualifier) AndAlso Not DocumentFaces.NeedsReading(Entry, BigSide(), _Qualifier) Then Continue For
			Ahead(Entry.FullName) = New Foresight With {.Small = DocumentFaces.GetIconAsync(Entry, SmallSide(), _Qualifier), .Large = DocumentFaces.GetIconAsync(Entry, BigSide(), _Qualifier)}
		Next

	End Sub

	''' <summary>
	''' The row for one entry: its shown name, the quick face of its kind and the cells at hand
	''' without opening it; the cells that must be read come later (Fill), the faces that must
	''' be read when the row is in view (Sweep).
	''' </summary>
	Private Function RowFor(Entry As FileSystemInfo) As ListViewItem
		Dim IsFolder = TypeOf Entry Is DirectoryInfo
		Dim Row As New ListViewItem(FileNames.Shown(Entry.Name, FileNames.ShownAsFolder(Entry.FullName, IsFolder), _ShowExtensions)) With {.Tag = Entry.FullName}
		For Each Column In Showing
			Row.SubItems.Add(CellFor(Column.Key, Entry))
		Next
		Row.ImageIndex = Slot(DocumentFaces.Quick(Entry, SmallSide(), _Qualifier), DocumentFaces.Quick(Entry, BigSide(), _Qualifier))
		If _Unread IsNot Nothing AndAlso _Unread.Contains(Entry.FullName) Then Row.Font = BoldFont()
		Subjects(Entry.FullName) = Entry
		Lines(Entry.FullName) = Row
		' In a OneDrive folder each item carries its cloud mark, which the list paints on its icon.
		If _InCloud Then List.Cloud(Entry.FullName) = CloudMarks.MarkFor(Entry.Attributes, IsFolder)
		Return Row

	End Function

	''' <summary>
	''' The text of a column every entry has; "" for a column read from the file or the shell.
	''' </summary>
	Private Function CellFor(Key As String, Entry As FileSystemInfo) As String
		Try
			Select Case Key
				Case "Type" : Return If(TypeOf Entry Is DirectoryInfo AndAlso Document_Type_Registry.KindTextOf(Entry.FullName) = "", "Folder", KindForSort(Entry))
				Case "Size" : Return FormatSize(LengthOf(Entry))
				Case "Modified" : Return Entry.LastWriteTime.ToString("g")
				Case "Created" : Return Entry.CreationTime.ToString("g")
				Case "Attributes" : Return Lettered(Entry)
				Case FolderColumns.FolderKey : Return FolderOf(Entry)
			End Select
		Catch Ex As Exception
		End Try
		Return ""

	End Function

	''' <summary>
	''' The one index in Icons and Big of a face, added the first time the face is seen.
	''' </summary>
	Private Function Slot(Small As Image, Large As Image) As Integer
		If Small Is Nothing Then Return -1
		Dim Index As Integer
		If Faced.TryGetValue(Small, Index) Then Return Index
		Index = Remember("face:" & FacedCount, Fitted(Small, SmallSide()), Enlarged(Fitted(If(Large, Small), BigSide())))
		FacedCount += 1
		If Index >= 0 Then Faced(Small) = Index
		Return Index

	End Function

	''' <summary>
	''' Reads, off the window's thread, the cells that open their files or ask the shell, and
	''' hands them to Setter as they come. A newer listing stops the reading.
	''' </summary>
	Private Sub Fill(Rows As List(Of ListViewItem))
		If Showing.Count = 0 Then Return
		Dim Mine = Fetching
		Dim Work As New List(Of Cell)
		Dim Columns As New List(Of FolderColumn)
		For Each Row In Rows
			Dim Where = TryCast(Row.Tag, String)
			Dim Entry As FileSystemInfo = Nothing
			If Where Is Nothing OrElse Not Subjects.TryGetValue(Where, Entry) Then Continue For
			Dim Read As FolderColumn() = Nothing
			If Not Readers.TryGetValue(FileKinds.KindOf(Where, TypeOf Entry Is DirectoryInfo), Read) Then Continue For
			For I = 0 To Read.Length - 1
				If Read(I) Is Nothing OrElse Not (Read(I).Deferred OrElse Read(I).FromShell) Then Continue For
				Work.Add(New Cell With {.Line = Row, .Index = I + 1, .Text = Where})
				Columns.Add(Read(I))
			Next
		Next
		If Work.Count = 0 Then Return
		Dim Shell = Details
		Dim Reader As New Threading.Thread(
			Sub()
				For I = 0 To Work.Count - 1
					If Mine <> Fetching Then Exit For
					Dim Said As String = ""
					Try
						If Columns(I).Reader IsNot Nothing Then
							Said = Columns(I).Shown(Columns(I).Reader.Invoke(Work(I).Text))
						ElseIf Shell IsNot Nothing Then
							Said = Columns(I).Shown(Shell.Value(System.IO.Path.GetFileName(Work(I).Text), Columns(I).ShellName))
						End If
					Catch Ex As Exception
					End Try
					If Not String.IsNullOrEmpty(Said) Then Cells.Enqueue(New Cell With {.Line = Work(I).Line, .Index = Work(I).Index, .Text = Said})
					If I Mod Handful = Handful - 1 Then Ashore(Sub() Setter.Start())
				Next
				Ashore(Sub() Setter.Start())
			End Sub) With {.IsBackground = True, .Name = "Folder cells"}
		' The shell answers on a single-threaded apartment.
		Reader.SetApartmentState(Threading.ApartmentState.STA)
		Reader.Start()

	End Sub

	Private Sub Setter_Tick(sender As Object, e As EventArgs) Handles Setter.Tick
		' The cells read so far go in, a few at a time, while the list takes them.
		Dim One As Cell
		Dim Done = 0
		If List Is Nothing OrElse List.IsDisposed Then Setter.Stop() : Return
		List.BeginUpdate()
		Try
			While Done < Handful * 8 AndAlso Cells.TryDequeue(One)
				Done += 1
				If One.Line Is Nothing OrElse One.Line.ListView IsNot List OrElse One.Index >= One.Line.SubItems.Count Then Continue While
				One.Line.SubItems(One.Index).Text = One.Text
			End While
		Finally
			List.EndUpdate()
		End Try
		If Cells.IsEmpty Then Setter.Stop()

	End Sub

	Private Sub Sweep_Tick(sender As Object, e As EventArgs) Handles Sweep.Tick
		' The rows in view, and a few beyond, get their own faces read.
		Sweep.Stop()
		If List Is Nothing OrElse List.IsDisposed OrElse List.Items.Count = 0 Then Return
		Dim Seen = List.ClientRectangle
		Dim Mine = Fetching
		Dim Beyond = -1
		For Each Row As ListViewItem In List.Items
			If Beyond >= 0 Then
				Beyond += 1
				If Beyond > AheadRows Then Exit For
			ElseIf Not Row.Bounds.IntersectsWith(Seen) Then
				Continue For
			ElseIf Row.Bounds.Bottom >= Seen.Bottom Then
				Beyond = 0
			End If
			Dim Where = TryCast(Row.Tag, String)
			Dim Entry As FileSystemInfo = Nothing
			If Where Is Nothing OrElse Asked.Contains(Where) OrElse Not Subjects.TryGetValue(Where, Entry) Then Continue For
			Asked.Add(Where)
			Dim Sight As Foresight = Nothing
			If Not Ahead.TryGetValue(Where, Sight) Then
				If Not DocumentFaces.NeedsReading(Entry, SmallSide(), _Qualifier) AndAlso Not DocumentFaces.NeedsReading(Entry, BigSide(), _Qualifier) Then Continue For
				Sight = New Foresight With {.Small = DocumentFaces.GetIconAsync(Entry, SmallSide(), _Qualifier), .Large = DocumentFaces.GetIconAsync(Entry, BigSide(), _Qualifier)}
			End If
			Sight.Used = True
			Dim Line = Row
			Dim Came As Action = Sub()
									 If Mine <> Fetching OrElse Sight.Small.Result Is Nothing Then Return
									 Arrivals.Add(New Arrival With {.Line = Line, .FullPath = Where, .Small = Sight.Small.Result, .Large = Sight.Large.Result})
									 Dresser.Start()
								 End Sub
			If Sight.IsDone Then
				Came()
			Else
				Threading.Tasks.Task.WhenAll(Sight.Small, Sight.Large).ContinueWith(Sub(T) Ashore(Came))
			End If
		Next

	End Sub

	Private Sub Dresser_Tick(sender As Object, e As EventArgs) Handles Dresser.Tick
		' The faces read so far go on their rows, a handful at a time.
		Dim Taken = Arrivals.Take(Handful).ToList
		Arrivals.RemoveRange(0, Taken.Count)
		For Each One In Taken
			If One.Line.ListView IsNot List Then Continue For
			Dim Index = Slot(One.Small, One.Large)
			If Index >= 0 Then One.Line.ImageIndex = Index
		Next
		If Arrivals.Count = 0 Then Dresser.Stop()

	End Sub

	Private Sub List_Scrolled() Handles List.Scrolled
		' Rows scrolled into view want their faces.
		Sweep.Stop()
		Sweep.Start()

	End Sub

	Private Sub List_Resize(sender As Object, e As EventArgs) Handles List.Resize
		' A bigger list shows more rows, which want their faces.
		Sweep.Stop()
		Sweep.Start()

	End Sub

	''' <summary>
	''' Lists a folder on this background thread as listing number Counted, then shows it on the
	''' window's thread, unless a newer listing began meanwhile.
	''' </summary>
	Private Sub StartListing(Counted As Integer, Mine As DirectoryInfo, Deliberate As Boolean)
		ReadingFor = Counted ' this thread's listing, for the flat read's callbacks
		Dim Found As List(Of FileSystemInfo) = Nothing
		Dim Failed As Exception = Nothing
		Try
			Found = Gathered(Mine)
		Catch Ex As Exception
			Failed = Ex
		End Try
		Dim Show As Action = Sub()
								 If Deliberate Then Waiting_(False)
								 If Counted <> Relisting OrElse List Is Nothing OrElse List.IsDisposed Then Return
								 If Failed IsNot Nothing Then
									 MailChecks.Tell("Could not read " & Mine.Name & ": " & Failed.Message)
									 Return
								 End If
								 If Not SettledInPlace(Found) Then Shown_(Found)
							 End Sub
		Dim Poster = FlatContext
		If Poster IsNot Nothing Then
			Poster.Post(Sub(State) Show(), Nothing)
		Else
			Ashore(Show)
		End If
		Calmed(Counted)

	End Sub

End Class
