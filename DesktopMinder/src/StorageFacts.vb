Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' The "Storage" group of the property sheet, the one thing every kind of
''' object has: a file, a folder, a drive, a selection of several. Size,
''' dates, name. It reads no file content, so it costs little even on
''' ten thousand files.
''' It remembers the cluster size it asked about, so on a hundred files it asks
''' once per drive, and it weighs a folder underneath on a thread so the window
''' comes up at once instead of while it walks the tree.
''' </summary>
Public NotInheritable Class StorageFacts

#Region "Kernel32"

	''' <summary>The local size of a file on its own, without asking for the whole drive.</summary>
	<Runtime.InteropServices.DllImport("kernel32.dll",
	CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
	Private Shared Function GetCompressedFileSizeW(FileName As String, ByRef HighOrder As UInteger) As UInteger
	End Function

	''' <summary>
	''' The raw disk figures, which never touch the contents of a file and so
	''' do not count as opening it. The drive is asked by its root, never by the object.
	''' </summary>
	<Runtime.InteropServices.DllImport("kernel32.dll",
	CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
	Private Shared Function GetDiskFreeSpaceW(RootPath As String,
	ByRef SectorsPerCluster As UInteger, ByRef BytesPerSector As UInteger,
	ByRef FreeClusters As UInteger, ByRef TotalClusters As UInteger) As Boolean
	End Function

#End Region

	''' <summary>
	''' Cluster size by drive root; a drive is not going to change its
	''' cluster size.
	''' </summary>
	Private Shared ReadOnly Clusters As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)

	Private Sub New()
	End Sub

	''' <summary>Fills <paramref name="Sheet"/> with the Storage group for <paramref name="Items"/>, one of its things or several.</summary>
	Public Shared Sub Describe(Sheet As PropertySheet, Items As IList(Of FileItem))
		If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count = 0 Then Exit Sub

		If Items.Count = 1 Then
			One(Sheet, Items(0))
		Else
			Many(Sheet, Items)
		End If
	End Sub

	Private Shared Sub One(Sheet As PropertySheet, Item As FileItem)
		Dim Group As PropertyGroup = Sheet.GroupNamed("Storage")

		' A thing that is not on a file system at all, the Desktop itself,
		' the Recycle Bin, has no length and no cluster: only its name,
		' the kind it sorted up as, and, where Windows will say, where it lives.
		If Item.IsShellItem Then
			' An empty KindName falls back to "Device".
			Dim Typed As String = If(Item.KindName <> "", Item.KindName, "Device")

			Group.Add("Name", Item.Title)
			Group.Add("Type", Typed)
			' Namespace paths starting "::" and bare names get no Location row.
			If Somewhere(Item.ItemPath) Then Group.Add("Location", Item.ItemPath)

			Sheet.Title = Item.Title
			Sheet.Subtitle = Typed
			Sheet.Icon = Item.Image

			Exit Sub
		End If

		Dim Path As String = Item.IconPath
		If String.IsNullOrEmpty(Path) Then Exit Sub

		' Directory.Exists decides the kind. A path that is neither a folder nor an existing file
		' leaves the sheet unfilled, title included.
		Dim IsFolder As Boolean = Directory.Exists(Path)
		Dim Facts As FileSystemInfo
		Try
			Facts = If(IsFolder, CType(New DirectoryInfo(Path), FileSystemInfo), New FileInfo(Path))
			If Not Facts.Exists Then Exit Sub
		Catch Ex As Exception
			Exit Sub
		End Try

		Sheet.Title = Facts.Name
		Sheet.Subtitle = Describes(Path, IsFolder)
		Sheet.Icon = Item.Image

		Group.Add("Name", Facts.Name)
		Group.Add("Type", Sheet.Subtitle)
		Group.Add("Location", Whereabouts(Path))

		' A folder's size is added up over everything underneath, and that
		' can take seconds on a thick tree, so it is offered as a thing you
		' press for and the dates arrive at once.
		If IsFolder Then
			Dim SizeRow As PropertyRow = Nothing
			' SizeRow is declared first so the lambda can capture it. The lambda runs only when
			' pressed, by which time AddPress has returned the row.
			SizeRow = Group.AddPress("Size", "Calculate Size", Sub()
																   SizeRow.Pending = True
																   Weigh({Path}, SizeRow)
															   End Sub)
		Else
			Group.Add("Size", Both(LengthOf(Facts), OnDisk(Path)))
		End If

		Group.Add("Created", Stamp(SafeTime(Function() Facts.CreationTime)))
		Group.Add("Modified", Stamp(SafeTime(Function() Facts.LastWriteTime)))
		Group.Add("Accessed", Stamp(SafeTime(Function() Facts.LastAccessTime)))

		' What is known of the volume a drive letter stands at, not claimed of a
		' folder that is only somewhere on it.
		If Volumes.IsDrive(Path) Then Capacity(Group, Path)
		ApplicationFacts.Describe(Sheet, Path)
		Handled(Sheet, {Path}, IsFolder)
	End Sub

	Private Shared Sub Many(Sheet As PropertySheet, Items As IList(Of FileItem))
		' Shell items and empty paths are dropped, so the count in the title can be lower than the
		' selection. The icon still comes from the first selected item.
		Dim Paths As List(Of String) = (From I In Items Where Not I.IsShellItem Select P = I.IconPath
									   Where P <> "").ToList
		If Paths.Count = 0 Then Exit Sub

		Dim Group As PropertyGroup = Sheet.GroupNamed("Storage")
		' Anything that is not an existing directory counts as a file, a missing path included.
		Dim Folders As Integer = (From P In Paths Where IO.Directory.Exists(P)).Count
		Dim Files As Integer = Paths.Count - Folders

		Sheet.Title = Paths.Count.ToString("N0") & " items selected"
		Sheet.Subtitle = Tally(Folders, Files)
		Sheet.Icon = Items(0).Image

		Group.Add("Name", "(various)")
		Group.Add("Type", Sheet.Subtitle)
		Group.Add("Location", Common(Paths))

		Dim SizeRow As PropertyRow = Nothing

		' As in One, the row exists by the time the press runs.
		SizeRow = Group.AddPress("Size", "Calculate Combined Size", Sub()
																		SizeRow.Pending = True
																		Weigh(Paths, SizeRow)
																	End Sub)

		Group.Add("Created", Shared_(Paths, Function(P) Stamp(SafeTime(Function() Made(P)))))
		Group.Add("Modified", Shared_(Paths, Function(P) Stamp(SafeTime(Function() Changed(P)))))
		Group.Add("Accessed", Shared_(Paths, Function(P) Stamp(SafeTime(Function() Touched(P)))))

		Handled(Sheet, Paths, Folders > 0)
	End Sub

	''' <summary>Used, free and total space of the drive at <paramref name="FullPath"/>, and its file system.</summary>
	Private Shared Sub Capacity(Group As PropertyGroup, FullPath As String)
		Try
			Dim Drive As New DriveInfo(FullPath)
			If Not Drive.IsReady Then Exit Sub

			Dim Total As Long = Drive.TotalSize
			If Total <= 0 Then Exit Sub

			Dim Free As Long = Drive.TotalFreeSpace
			Dim Used As Long = Total - Free

			Group.Add("Used", Roughly(Used))
			Group.Add("Free", Roughly(Free))
			Group.Add("Capacity", Roughly(Total))
			Group.Add("File system", If(Drive.DriveFormat, ""))
			' For example, 750 GB used of 1,000 GB shows "75%". Total was checked above 0, so the
			' division is defined.
			Group.AddGauge("Capacity", 0.0, Total, Used, (CDbl(Used) / CDbl(Total)).ToString("0%"), Short_(Free) & " free")
		Catch Ex As Exception
		End Try
	End Sub

	''' <summary>A size in its largest unit only, without the byte count behind it.</summary>
	Private Shared Function Short_(Bytes As Long) As String
		Dim Text As String = Roughly(Bytes)
		Dim Cut As Integer = Text.IndexOf(" (", StringComparison.Ordinal)

		' Below 1,024 bytes, and for the empty text of a negative size, there is no " (" part, so
		' the text is returned whole.
		If Cut <= 0 Then Return Text

		Return Text.Substring(0, Cut)
	End Function

	''' <summary>How it is being handled: hidden, read-only, the search index, System.</summary>
	Private Shared Sub Handled(Sheet As PropertySheet, Paths As IList(Of String), AnyFolders As Boolean)
		Dim Group As PropertyGroup = Sheet.GroupNamed("Handling")

		' A drive gets only the search index row.
		If Paths.Any(AddressOf Volumes.IsDrive) Then
			Indexed(Group, Paths)

			Exit Sub
		End If

		Dim ReadOnly_ As PropertyRow = Tick(Group, Paths, "Read-only", FileAttributes.ReadOnly)
		Tick(Group, Paths, "Hidden", FileAttributes.Hidden)
		Dim SystemFile As PropertyRow = Tick(Group, Paths, "System", FileAttributes.System)

		' On a folder read-only means that Explorer has been given an icon
		' to show for it, which is nothing to do with the folder's own permissions.
		If AnyFolders Then
			ReadOnly_.Footnote = "On a folder this does not mean read-only. Windows sets " &
			"it to mark a folder that has been customized."
			SystemFile.Footnote = "Set on any folder with its own icon, so Explorer knows " &
			"to read its desktop.ini."
		End If

		Indexed(Group, Paths)

		' Only files can carry the mark of having come from another computer,
		' so folders are left out before asking.
		Dim Files As List(Of String) = (From P In Paths Where Not IO.Directory.Exists(P)).ToList
		' Files holds only the paths that are not directories, so only those are checked and
		' counted.
		Dim Blocked As List(Of String) = Files.Where(AddressOf Handling.IsBlocked).ToList
		Dim Removes As PropertyRow = Nothing

		If Blocked.Count <> 0 Then
			' If every file is blocked the box is ticked; a partial mix shows an indeterminate
			' box.
			Dim AsAWhole As Boolean = (Blocked.Count = Files.Count)
			Removes = Group.AddTick("Blocked", If(AsAWhole, True, CType(Nothing, Boolean?)), Sub(Wanted)
																								' Ticking the box again does nothing; only clearing
																								' it acts.
																								If Not Wanted Then
																									' Clearing it cannot be undone here,
																									' so the row is switched off afterwards.
																									For Each Path In Blocked
																										Handling.Unblock(Path)
																									Next
																									Removes.Ticked = False
																									Removes.Enabled = False
																								End If
																							End Sub)
			Removes.Footnote = "Came from another computer. Clear the tick to allow it to run."
		End If
	End Sub

	''' <summary>The search index tick row.</summary>
	''' <remarks>
	''' The attribute says the content is not indexed, so the box shows
	''' the opposite of the bit.
	''' </remarks>
	Private Shared Sub Indexed(Group As PropertyGroup, Paths As IList(Of String))
		' Inverted: a set NotContentIndexed bit shows as an empty box.
		Dim Searchable As PropertyRow = Tick(Group, Paths, "Indexed", FileAttributes.NotContentIndexed, True)

		Searchable.Footnote = "Search looks inside this, not only at its name. Applies to " &
								"what is selected; Explorer also offers to apply it to " &
								"everything inside, and this does not."
	End Sub

	''' <summary>Adds a tick for <paramref name="Which"/> across <paramref name="Paths"/>.</summary>
	''' <param name="Inverted">The box is the opposite face of the switch, as with <c>Indexed</c> above.</param>
	Private Shared Function Tick(Group As PropertyGroup, Paths As IList(Of String),
								 Label As String, Which As System.IO.FileAttributes,
								 Optional Inverted As Boolean = False) As PropertyRow
		Dim Paths_ As IList(Of String) = Paths
		Dim Bit As System.IO.FileAttributes = Which
		Dim Reverses As Boolean = Inverted

		Dim Reading As Func(Of String, Boolean?) = Function(P)
													   Dim Set_ As System.Nullable(Of Boolean) =
															Handling.IsSet(P, Bit)

													   ' An unread path stays Nothing rather than being
													   ' inverted.
													   If Not Set_.HasValue Then Return Nothing

													   Return If(Reverses, Not Set_.Value, Set_.Value)
												   End Function

		Dim Current As System.Nullable(Of Boolean) = Handling.Agreed(Paths_, Reading)

		Dim Row As PropertyRow = Nothing
		' Row is captured before assignment in the same way; the handler runs only after AddTick
		' returns.
		Row = Group.AddTick(Label, Current, Sub(Wanted)
												' This maps the box back to the bit. For Indexed,
												' ticking gives Wanted True, which clears
												' NotContentIndexed.
												Dim Set_ As Boolean = If(Reverses, Not Wanted, Wanted)

												For Each Path In Paths_
													Handling.SetFlag(Path, Bit, Set_)
												Next
												' A read-only change is passed on so the
												' rest of the program can look again.
												If Bit = FileAttributes.ReadOnly Then
													Desktop_General.Reconsidered(Paths_)
												End If

												' The row is read back from disk after writing, so
												' it shows what actually took across every path.
												Row.Ticked = Handling.Agreed(Paths_, Reading)
											End Sub)
		Return Row
	End Function

	''' <summary>Fills in what the items weigh, in a thread, because a thick folder takes seconds to walk.</summary>
	Private Shared Sub Weigh(Paths As IEnumerable(Of String), Row As PropertyRow)
		' The paths are copied before the thread starts, so the walk never enumerates the caller's
		' collection later on.
		Dim On_ As List(Of String) = Paths.ToList

		Task.Run(Sub()
					 Dim Length As Long = 0
					 Dim OnADisk As Long = 0
					 Dim FilesCount As Long = 0

					 Try
						 For Each Path In On_
							 ' A folder that cannot be read is passed over by the walk itself,
							 ' so it does not end the whole count.
							 For Each File In Underneath(Path)
								 Try
									 Length += New FileInfo(File).Length
									 OnADisk += OnDisk(File)
									 FilesCount += 1
								 Catch Ex As Exception
									 ' A file that goes away during the enumeration
									 ' is skipped rather than losing the whole count.
								 End Try
							 Next
						 Next

						 Row.Value = Both(Length, OnADisk) & " in " & FilesCount.ToString("N0") & " files"
					 Catch Ex As Exception
						 Row.Value = "(could not be read)"
					 End Try
				 End Sub)
	End Sub

	''' <summary>Every file underneath <paramref name="FullPath"/>, or the file itself.</summary>
	Private Shared Function Underneath(FullPath As String) As IEnumerable(Of String)
		Try
			' A plain file yields itself, so files and folders share one loop in Weigh.
			If Not Directory.Exists(FullPath) Then Return {FullPath}

			Return Walk(FullPath)
		Catch Ex As Exception
			Return Enumerable.Empty(Of String)
		End Try
	End Function

	''' <summary>Every file under <paramref name="Folder"/>, passing over any folder that cannot be read.</summary>
	Private Shared Iterator Function Walk(Folder As String) As IEnumerable(Of String)
		Dim Files As String() = {}
		Dim Folders As String() = {}

		Try
			Files = Directory.GetFiles(Folder)
		Catch Ex As Exception
		End Try

		Try
			Folders = Directory.GetDirectories(Folder)
		Catch Ex As Exception
		End Try

		For Each File In Files
			Yield File
		Next

		For Each Inner In Folders
			For Each File In Walk(Inner)
				Yield File
			Next
		Next
	End Function

	''' <summary>What the file takes up on disk, rounded up to whole clusters.</summary>
	Private Shared Function OnDisk(FullPath As String) As Long
		Try
			Dim HighOrder As UInteger = 0
			Dim LowOrder As UInteger = GetCompressedFileSizeW(FullPath, HighOrder)
			' UInteger.MaxValue is also a valid low half for a large file, so it means failure
			' only when the last Win32 error is set. SetLastError:=True on the import is what
			' makes that error readable.
			If LowOrder = UInteger.MaxValue AndAlso Runtime.InteropServices.Marshal.GetLastWin32Error() <> 0 Then
				Return 0
			End If
			' The result comes back as two 32-bit halves. For example, HighOrder 1 and LowOrder 0
			' give 4,294,967,296 bytes.
			Dim Length As Long = (CLng(HighOrder) << 32) Or LowOrder
			Dim ClusterSize As Long = ClusterOn(FullPath)

			' With no cluster size known, the compressed length is reported as it is.
			If ClusterSize <= 0 Then Return Length

			' Length / ClusterSize divides as Double, so Ceiling rounds up to whole clusters. For
			' example, 5,000 bytes on 4,096-byte clusters gives 2 clusters, or 8,192. A
			' zero-length file stays 0.
			Return CLng(Math.Ceiling(Length / ClusterSize)) * ClusterSize
		Catch Ex As Exception
			Return 0
		End Try
	End Function

	''' <summary>The cluster size of the drive <paramref name="FullPath"/> stands on.</summary>
	Private Shared Function ClusterOn(FullPath As String) As Long
		Try
			Dim Root As String = Path.GetPathRoot(FullPath)
			If String.IsNullOrEmpty(Root) Then Return 0

			SyncLock Clusters
				Dim Known As Long = Nothing
				If Clusters.TryGetValue(Root, Known) Then Return Known
			End SyncLock

			' This is slow and happens only once per drive.
			Dim SectorsPerCluster As UInteger, BytesPerSector As UInteger, Free As UInteger, Total As UInteger
			Dim Size As Long = 0

			If GetDiskFreeSpaceW(Root, SectorsPerCluster, BytesPerSector, Free, Total) Then
				Size = CLng(SectorsPerCluster) * CLng(BytesPerSector)
			End If

			' A failed query is stored as 0 as well, so that drive is not asked again and OnDisk
			' falls back to the plain length. Two threads may both query a root between the locks;
			' they store the same value.
			SyncLock Clusters
				Clusters(Root) = Size
			End SyncLock

			Return Size
		Catch Ex As Exception
			Return 0
		End Try
	End Function

	''' <summary>The Size row: the length, and what it takes on disk.</summary>
	Private Shared Function Both(Length As Long, Room As Long) As String
		If Length < 0 Then Return ""
		' When OnDisk failed or returned 0, only the length is shown.
		If Room <= 0 Then Return Roughly(Length)

		Return Roughly(Length) & vbCrLf & Roughly(Room) & " on disk"
	End Function

	''' <summary>Bytes in the largest unit that fits, with the exact count behind it.</summary>
	Private Shared Function Roughly(Bytes As Long) As String
		If Bytes < 0 Then Return ""
		' For example, 1,536 bytes gives "1.5 KB (1,536 bytes)". GB is the largest unit, so 2 TB
		' shows as "2,048.00 GB". The N formats follow the current culture.
		If Bytes < 1024 Then Return Bytes.ToString("N0") & " bytes"

		Dim Scaled As String
		If Bytes < 1024 * 1024 Then
			Scaled = (Bytes / 1024).ToString("N1") & " KB"
		ElseIf Bytes < 1024L * 1024 * 1024 Then
			Scaled = (Bytes / 1048576.0).ToString("N1") & " MB"
		Else
			Scaled = (Bytes / 1073741824.0).ToString("N2") & " GB"
		End If

		Return Scaled & " (" & Bytes.ToString("N0") & " bytes)"
	End Function

	''' <summary>The selection in a "1 folder, 2 files" shape.</summary>
	Private Shared Function Tally(Folders As Integer, Files As Integer) As String
		Dim Parts As New List(Of String)

		If Folders > 0 Then Parts.Add(Folders.ToString("N0") & If(Folders = 1, " folder", " folders"))
		If Files > 0 Then Parts.Add(Files.ToString("N0") & If(Files = 1, " file", " files"))

		Return String.Join(", ", Parts)
	End Function

	''' <summary>The answer all paths share, or "(various)" where they differ.</summary>
	Private Shared Function Shared_(Paths As IEnumerable(Of String),
									Ask As Func(Of String, String)) As String
		Dim Common_ As String = Nothing

		For Each Path In Paths
			Dim Answer As String = Ask(Path)
			' Nothing marks "no answer yet". With no paths at all the result is "".
			If Common_ Is Nothing Then
				Common_ = Answer
			ElseIf Common_ <> Answer Then
				Return "(various)"
			End If
		Next

		Return If(Common_, "")
	End Function

	Private Shared Function Common(Paths As IEnumerable(Of String)) As String
		Return Shared_(Paths, AddressOf Whereabouts)
	End Function

	''' <summary>True where Location is a place Windows would actually name: an absolute path.</summary>
	Private Shared Function Somewhere(Location As String) As Boolean
		If String.IsNullOrWhiteSpace(Location) Then Return False

		' Namespace GUIDs: desktop items may be placed into special CLSIDs.
		If Location.StartsWith("::") Then Return False

		' Just a colon, such as "Drive C:", is not a place we can open.
		Return Location.Contains(":\") OrElse Location.StartsWith("\\")
	End Function

	''' <summary>The Type of something, the word File Explorer uses.</summary>
	''' <remarks>Falls back to the extension where nothing better is known.</remarks>
	Public Shared Function Describes(FullPath As String, AsFolder As Boolean) As String
		' This is checked first, so a drive root is never described as a folder.
		If Volumes.IsDrive(FullPath) Then Return "Drive"

		' Asked of the Registry, this is the word that Explorer puts into this field.
		If AsFolder Then
			Dim Typed As String = Document_Type_Registry.KindTextOf(FullPath)

			Return If(Typed <> "", Typed, "Folder")
		End If

		Dim Kind As FenreVel.FileKind = FenreVel.FileKinds.KindOf(FullPath, False)
		If Kind <> FenreVel.FileKind.Unknown Then Return FolderColumns.TypeText(Kind)

		Dim Extension As String = Path.GetExtension(FullPath)

		If Extension = "" Then Return "File"

		' For example, "a.xyz" gives "XYZ file". Only the last extension counts.
		Return Extension.TrimStart("."c).ToUpperInvariant & " file"
	End Function

	Private Shared Function Whereabouts(FullPath As String) As String
		Try
			If Volumes.IsDrive(FullPath) Then Return FullPath

			' The trailing separator is trimmed first, so "C:\Work\" gives "C:\" and not
			' "C:\Work".
			Dim Parent As String = Path.GetDirectoryName(FullPath.TrimEnd(Path.DirectorySeparatorChar))

			' GetDirectoryName returns nothing for a root, and then the path itself is shown.
			Return If(String.IsNullOrEmpty(Parent), FullPath, Parent)
		Catch Ex As Exception
			Return FullPath
		End Try
	End Function

	''' <summary>Length, which a folder does not have.</summary>
	Private Shared Function LengthOf(Facts As FileSystemInfo) As Long
		Dim File As FileInfo = TryCast(Facts, FileInfo)

		' -1 marks "no length"; Both turns any negative length into an empty Size.
		If File Is Nothing Then Return -1
		Try
			Return File.Length
		Catch Ex As Exception
			Return -1
		End Try
	End Function

	' The dates are the file system's own, for a file or a folder alike.

	Private Shared Function Made(FullPath As String) As DateTime
		Return If(Directory.Exists(FullPath) = False, New FileInfo(FullPath).CreationTime,
				  New DirectoryInfo(FullPath).CreationTime)
	End Function

	Private Shared Function Changed(FullPath As String) As DateTime
		Return If(Directory.Exists(FullPath) = False, New FileInfo(FullPath).LastWriteTime,
				  New DirectoryInfo(FullPath).LastWriteTime)
	End Function

	Private Shared Function Touched(FullPath As String) As DateTime
		Return If(Directory.Exists(FullPath) = False, New FileInfo(FullPath).LastAccessTime,
				  New DirectoryInfo(FullPath).LastAccessTime)
	End Function

	' A timestamp that cannot be read comes back as a thrown exception;
	' this turns that into nothing instead.
	Private Shared Function SafeTime(Ask As Func(Of DateTime)) As DateTime
		Try
			Return Ask()
		Catch Ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>A moment as the user's own clock says it, or nothing where there is no moment to say.</summary>
	Private Shared Function Stamp(Moment As DateTime) As String
		' Nothing here is the default DateTime, which SafeTime returns on failure. Moments before
		' 1980 are shown empty too.
		If Moment = Nothing OrElse Moment.Year < 1980 Then Return ""

		Return LocalDates.ForFacts(Moment)
	End Function

End Class
