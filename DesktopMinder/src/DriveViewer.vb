Public Class DriveViewer

	'   The computer window.

	Inherits FileViewer

	' ---- This PC ---------------------------------------------------------------------------------

	Private Const ThisPCFolder As Integer = 17

	Public Overrides ReadOnly Property HelpTopic As String
		Get
			Return "Documents/02.Launchers#ThisPCAndTheRecycleBin"
		End Get
	End Property

	Protected Overrides ReadOnly Property ShowsDownloadProgress As Boolean
		Get
			Return False
		End Get
	End Property

	Public Sub New()
		AllowDrop = False
		ShellWatch.Start()
		AddHandler ShellWatch.DrivesChanged, AddressOf Drives_Changed
		Opener = AddressOf OpenedHere
	End Sub

	'   The Settings icon sits among the links: a click on it opens the preferences.

	Private Function OpenedHere(Item As FileItem) As Task(Of Boolean)
		Try
			' Only the settings marker is handled here. False is returned for every other item,
			' and when the desktop is not a Desktop_General.
			If Item Is Nothing OrElse Not String.Equals(Item.ItemPath, SettingsMarker, StringComparison.Ordinal) Then Return Task.FromResult(False)
			Dim Desktop As Desktop_General = TryCast(MyDesktop, Desktop_General)
			If Desktop Is Nothing Then Return Task.FromResult(False)
			Return Desktop.OpenPreferences()
		Catch ex As Exception
			Return Task.FromResult(False)
		End Try
	End Function

	'   Any change to the drives means the same thing - start again from what is true now.

	Private Sub Drives_Changed()
		' BeginInvoke needs a window handle, so drive events that arrive before the handle exists
		' or after disposal are dropped.
		If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
		If InvokeRequired Then
			Try : BeginInvoke(New Action(AddressOf Rebuild)) : Catch ex As Exception : End Try
		Else
			Rebuild()
		End If
	End Sub

	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			' The handler is taken off ShellWatch so that later drive events no longer reach this
			' view.
			RemoveHandler ShellWatch.DrivesChanged, AddressOf Drives_Changed
			Fresh.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

#Region "Keeping the numbers true"

	'   A drive's fullness changes over time.  Every so often, and only while this is on the
	'   screen, it is remeasured; a drive whose reading is still running is not read again.

	Private Const CheckEvery As Integer = 20000

	Private WithEvents Fresh As New Timer With {.Interval = CheckEvery}

	Protected Overrides Sub OnVisibleChanged(e As EventArgs)
		MyBase.OnVisibleChanged(e)
		' The timer runs only while the view is visible. CheckEvery is in milliseconds, so it
		' fires every 20 seconds.
		Fresh.Enabled = Visible
		If Visible Then Measure()
	End Sub

	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)
		' Measure does nothing without a handle. If the view became visible before its handle
		' existed, this is where the first reading starts.
		If Visible Then Measure()
	End Sub

	Private Sub Fresh_Tick(sender As Object, e As EventArgs) Handles Fresh.Tick
		Measure()
	End Sub

	Private Function ToRead() As List(Of KeyValuePair(Of String, FileItem))

		'   The folders on the screen that have room to show their fullness.

		Dim Read As New List(Of KeyValuePair(Of String, FileItem))
		For Each C In Controls.OfType(Of FileItemControl)()
			Dim Item As FileItem = C.Item
			' Namespace items and files have no disk space to show.
			If Item Is Nothing OrElse Item.IsShellItem OrElse Not Item.IsFolder Then Continue For
			Dim Root As String = Item.FullName
			If Not Volumes.HasRoomToShow(Root) Then Continue For
			Read.Add(New KeyValuePair(Of String, FileItem)(Root, Item))
		Next
		Return Read

	End Function

	'   The last known fullness of each drive, and the drives being read right now.

	Private ReadOnly Held As New Dictionary(Of String, DiskSpace)(StringComparer.OrdinalIgnoreCase)
	Private ReadOnly Reading As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

	'   The disk is read off the screen's thread; the answer is handed back to it.

	Public Sub Measure()
		Try
			If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
			For Each Read In ToRead()
				Dim Root As String = Read.Key
				If Reading.Add(Root) Then
					' The disk is read on a pool thread because a slow or sleeping drive can take
					' a long time to answer. Reading.Add returns False while an earlier read of
					' the same root is still out, so each root has at most one read in flight.
					Task.Run(New Action(Sub()
											Dim Found As DiskSpace = Volumes.SpaceOn(Root)
											Try
												' The control can be disposed between the check and
												' the call. The catch absorbs the BeginInvoke
												' failure that follows.
												If Not IsDisposed Then BeginInvoke(New Action(Sub() Heard(Root, Found)))
											Catch ex As Exception
											End Try
										End Sub))
				End If
			Next
		Catch ex As Exception
		End Try
	End Sub

	Public Sub MeasureNow()
		For Each Read In ToRead()
			Heard(Read.Key, Volumes.SpaceOn(Read.Key))
		Next
	End Sub

	Private Sub Heard(Root As String, Found As DiskSpace)
		' This runs on the screen's thread through BeginInvoke, so Reading and Held are only
		' changed there. The root is released first, so the next tick can read it again even if
		' this answer is unknown.
		Reading.Remove(Root)
		If IsDisposed Then Exit Sub
		' An unknown reading never overwrites a known one, so a drive that briefly fails to answer
		' keeps its last figures.
		If Found.Known Then Held(Root) = Found
		For Each C In Controls.OfType(Of FileItemControl)()
			Dim Item As FileItem = C.Item
			If Item Is Nothing OrElse Item.IsShellItem OrElse Not String.Equals(Item.FullName, Root, StringComparison.OrdinalIgnoreCase) Then Continue For
			If Found.Known Then Item.Fullness = Found
		Next
	End Sub

#End Region

	' ---- The contents --------------------------------------------------------------------------

	Public Overrides ReadOnly Property FolderPath As String
		Get
			Return "::ThisPC"
		End Get
	End Property

	Public Overrides Function Accepts(Entry As IO.FileSystemInfo) As Boolean
		Return False
	End Function

#Region "Renaming"

	Public Overrides ReadOnly Property CanChangeItems As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property CanRenameItems As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Function CurrentNameFor(FullPath As String) As String
		If String.Equals(FullPath, SettingsMarker, StringComparison.Ordinal) Then Return "Desktop Minder Settings"
		Return Volumes.NameOf_(FullPath)
	End Function

	Public Overrides Function RenameTarget(FullPath As String, NewName As String) As Boolean
		If String.Equals(FullPath, SettingsMarker, StringComparison.Ordinal) Then
			' The settings entry cannot really be renamed. Rebuilding puts its fixed title back,
			' and True is still returned.
			Rebuild()
			Return True
		End If
		If Volumes.Rename(FullPath, NewName) Then Rebuild()
		Return True
	End Function

	Protected Overrides Sub ThemeChanged()
		Try
			If IsDisposed Then Exit Sub
			If InvokeRequired Then
				BeginInvoke(New Action(AddressOf ThemeChanged))
				Exit Sub
			End If
			Rebuild()
		Catch ex As Exception
		End Try
	End Sub

#End Region

	Public Overrides ReadOnly Property Branches As Boolean
		Get
			Return False
		End Get
	End Property

	Private Const SettingsMarker As String = "::DesktopMinderSettings"

	Public Overrides Sub Rebuild()

		Using New FenreVel.Busy(False)
			Restarting()
			SuspendLayout()
			ClearItems()
			Pending = False
			FlowDirection = If(FlowsDown(ViewMode), Windows.Forms.FlowDirection.TopDown, Windows.Forms.FlowDirection.LeftToRight)
			WrapContents = True

			Dim Layout_ As ItemLayout = LayoutForView()
			' Tiles use 64-pixel pictures; every other layout uses 32.
			Dim Side = If(Layout_ = ItemLayout.AsTile, 64, 32)

			' The list is sorted by display name, ignoring case, in the current culture. Settings
			' is added after the loop, so it always comes last.
			For Each Found In Sorted(Enumerate())
				Try
					Dim Item As FileItem = Build(Found, Side)
					If Item IsNot Nothing Then
						Item.LeavesRoomForFullness = True
						'   The drives go in with their fullness already known, so the space
						'   shows the moment they do; the few that are not known yet are filled
						'   in when their own reading lands.
						Dim Space As DiskSpace = Nothing
						' ClearItems has just thrown away the old items. Held puts the last known
						' fullness back at once instead of leaving it blank until the next
						' reading.
						If Item.IsFolder AndAlso Held.TryGetValue(Item.FullName, Space) Then Item.Fullness = Space
						AddItem(Item).LayoutMode = Layout_
					End If
				Catch ex As Exception
				End Try
			Next

			'   The program's settings sit among the drives.

			Try
				Dim Settings As New FileItem("Desktop Minder Settings", SettingsMarker,
					SettingsPicture(Side), "Program settings", SettingsPicture(16))
				' Settings reserves the same room as the drives, so all items share one size.
				Settings.LeavesRoomForFullness = True
				AddItem(Settings).LayoutMode = Layout_
			Catch ex As Exception
			End Try

			ResumeLayout()
		End Using

		Measure()

	End Sub

	'   The settings icon: the theme's own, else the icon library's, else the program's.

	Private Shared Function SettingsPicture(Side As Integer) As Drawing.Image
		Try
			Dim Named As String = IconLibrary.Named("DesktopMinderSettings")
			Dim Own As Drawing.Image = FolderIcons.ThemedPicture("DesktopMinderSettings", Named, Side)
			If Own IsNot Nothing Then Return Own
			If Named <> "" Then
				Dim FromLibrary As Drawing.Image = FolderIcons.Pictured(Named, Side)
				If FromLibrary IsNot Nothing Then Return FromLibrary
			End If
		Catch ex As Exception
		End Try
		Return FileItem.LoadShellIcon(Application.ExecutablePath, Side <= 16)
	End Function

	' ---- What the computer holds ---------------------------------------------------------------

	'   One entry of This PC's namespace - a drive, the Recycle Bin, a library and the like - as
	'   the shell names and describes it.

	Public Structure Attached
		Public Name, Location As String
		Public OnDisk As Boolean
		Public Kind As String
	End Structure

	Public Shared Function Enumerate() As List(Of Attached)

		Dim Found As New List(Of Attached)
		Try
			'   The shell lists This PC's contents.
			Dim Computer As Shell32.Shell =
				DirectCast(Activator.CreateInstance(Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("13709620-C279-11CE-A49E-444553540000"))), Shell32.Shell)
			Dim Contents As Shell32.Folder = Computer.NameSpace(ThisPCFolder)
			If Contents Is Nothing Then Return Found
			' A single bad item is skipped. If the shell itself fails, whatever was found so far
			' is returned, which may be an empty list.
			For Each Item As Shell32.FolderItem In Contents.Items
				Try
					Found.Add(New Attached With {.Name = If(Item.Name, ""), .Location = If(Item.Path, ""), .OnDisk = Item.IsFileSystem, .Kind = Describes(Item)})
				Catch ex As Exception
				End Try
			Next
		Catch ex As Exception
		End Try
		' Without the shell (off Windows), the PC's own drives stand in for This PC.
		If Found.Count = 0 Then
			For Each Drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
				Try
					If Drive.IsReady AndAlso Drive.TotalSize > 0 AndAlso (Drive.DriveType = IO.DriveType.Fixed OrElse Drive.DriveType = IO.DriveType.Removable OrElse Drive.DriveType = IO.DriveType.Network OrElse Drive.DriveType = IO.DriveType.CDRom) Then
						Found.Add(New Attached With {.Name = Volumes.TitleOf(Drive.Name), .Location = Drive.Name, .OnDisk = True, .Kind = Drive.DriveType.ToString() & " drive"})
					End If
				Catch ex As Exception
				End Try
			Next
		End If
		Return Found

	End Function

	'   One item out of This PC: something on the disk is built from its path, a namespace item
	'   from its name.

	Private Shared Function Build(Found As Attached, Side As Integer) As FileItem

		' Only a folder that can actually be reached becomes a path-based item. Only those items
		' are picked up by ToRead and measured.
		If Found.OnDisk AndAlso Found.Location <> "" AndAlso Readable(Found.Location) Then
			Dim AsFolder As New FileItem(Found.Location)
			If Found.Name <> "" Then AsFolder.Title = Found.Name
			Return AsFolder
		End If

		Dim Title As String = If(Found.Name <> "", Found.Name, Found.Location)
		If Title = "" Then Return Nothing

		' With no location, the title stands in as the path for icon lookup.
		Dim Path As String = If(Found.Location <> "", Found.Location, Title)
		' The stock drive picture is used only above 32 pixels, which here means tile view (64).
		' Otherwise the shell's own icon is used.
		Dim Special As Drawing.Image = If(Side > 32 AndAlso Found.Location <> "" AndAlso Volumes.IsDrive(Found.Location),
			StockIcons.ForDrive(Found.Location, Side), Nothing)
		Return New FileItem(Title, Found.Location,
			If(Special, FileItem.LoadShellIcon(Path, False)), Found.Kind, FileItem.LoadShellIcon(Path, True))

	End Function

	Private Shared Function Describes(Entry As Shell32.FolderItem) As String
		Try
			Return If(Entry.Type, "")
		Catch ex As Exception
			Return ""
		End Try
	End Function

	Private Shared Function Readable(Location As String) As Boolean
		Try
			Return Reach.FolderExists(Location)
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Function Sorted(All As List(Of Attached)) As IEnumerable(Of Attached)
		Return All.OrderBy(Function(E) E.Name, StringComparer.CurrentCultureIgnoreCase)
	End Function


End Class
