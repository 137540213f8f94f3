Imports System.IO
Imports FenreVel

Partial Public Class Desktop_General
	Inherits Desktop_Base

	''' <summary> Points the standard launcher panes at their folders once the tab's
	''' handle exists. Runs on the UI thread. </summary>
	Public Sub Populate() Handles Me.HandleCreated
		' Without a desktop folder no pane is pointed.
		If _DesktopFolder Is Nothing Then Return
		'The standard launcher panes know their tabs and desktop and report view changes here.
		For Each P As FileViewer In StandardPanes()
			P.MyDesktopTabs = MyDesktops
			P.MyDesktop = Me
			' Removing before adding keeps a single subscription when the handle is created again
			' and this runs a second time.
			RemoveHandler P.ViewChanged, AddressOf Pane_ViewChanged
			AddHandler P.ViewChanged, AddressOf Pane_ViewChanged
		Next
		PublicDesktop.Point(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)))
		DesktopItems.Point(_DesktopFolder.FullName)
		Fill(MyDocuments, Environment.SpecialFolder.MyDocuments)
		Fill(MyPictures, Environment.SpecialFolder.MyPictures)
		Fill(MyVideos, Environment.SpecialFolder.MyVideos)
		Fill(MyMusic, Environment.SpecialFolder.MyMusic)
        FillPath(MyDownloads, KnownFolders.Downloads)
		WindowsSettings.Point(SettingsShortcuts.Folder)
		If PimFolders.PimPath <> "" Then
            PIM.Point(PimFolders.PimPath)
        End If
		FillPath(Soundfonts, SoundfontsFolder(True))
		'Home prepares the mail setup and, on a first run, the welcome page.
        If IsHome Then
            ' Mail setup needs the desktop folder to exist already.
            If Directory.Exists(_DesktopFolder.FullName) Then MailSetup.Ready(_DesktopFolder.FullName)
            'Nothing asked to show yet: show the welcome page.
            If Not Awake AndAlso WantedDocument = "" Then WantedDocument = WelcomePage.Ready(_DesktopFolder.FullName)
        End If
		'Social: ensure the Mailboxes folder exists
        If IsSocial AndAlso Directory.Exists(_DesktopFolder.FullName) Then Mailboxes.Ready(_DesktopFolder.FullName)
		'This PC and the Recycle Bin are filled later, when needed - no wasted IO.
        ThisPC.Pending = True
        ' Pending panes are filled by the trickle, not now.
        Recycled.Pending = True
		'Already awake: fill the open panes now.
		If Awake Then Listing()
	End Sub
    ''' <summary> Every FileViewer in the panes' panels. </summary>
    Private Function Viewers() As List(Of FileViewer)
		Return Panes.Panels.SelectMany(Function(P) P.Controls.OfType(Of FileViewer)()).ToList
	End Function
    Private Function OpenViewers() As List(Of FileViewer)
		' Open indices outside the panels are skipped.
		Return Panes.OpenIndices.Where(Function(I) I >= 0 AndAlso I < Panes.Panels.Count) _
			.SelectMany(Function(I) Panes.Panels(I).Controls.OfType(Of FileViewer)()).ToList
	End Function
	'Fills the open panes at once, then trickles the rest.
    Private Sub Listing()
		Try
			Using Ledger.Timing("open panes listed")
				Using New Busy(False)
					For Each P As FileViewer In OpenViewers()
						' A throw ends this pass early; the trickle still follows.
						P.EnsureFilled()
					Next
				End Using
			End Using
		Catch ex As Exception
			'A failing pane must not stop the tab
		End Try
		Trickle()
	End Sub
	Private Sub Trickle()
		' Only one chain of Continue_ runs at a time; a second call while one is running does
		' nothing.
		If Trickling Then Return
		Trickling = True
		Continue_()
	End Sub
	Private Sub Continue_()
		Try
			' Without its own handle the tab continues on its form's handle.
			Dim Host As Control = If(Not IsHandleCreated, FindForm(), CType(Me, Control))
			'Without a handle there is nothing to continue on.
			If IsDisposed OrElse Host Is Nothing OrElse Not Host.IsHandleCreated Then
				Trickling = False
				Return
			End If
            ' The open pass is warming before the desktop has woken; it fills quietly and paces
            ' itself by timer.
            Dim OpenPass As Boolean = Warmed AndAlso Not Awake
			Dim [Next] As FileViewer = Viewers.FirstOrDefault(
				Function(P) P.Pending AndAlso (P.Visible OrElse Not Heavy(P)))
            'No pane left pending: done.
            If [Next] Is Nothing Then Trickling = False : WarmedThrough() : Return
			' Quiet is restored in the Finally, so a throwing pane cannot leave Busy muted.
			If OpenPass Then Busy.Quiet = True
            'During the open pass, fill quietly.
            Try
				[Next].EnsureFilled()
			Finally
				If OpenPass Then Busy.Quiet = False
			End Try
            ' Pending is cleared only after a successful fill; on a throw the pane stays pending
            ' and is picked first by the next trickle.
            [Next].Pending = False
            'The open pass pauses between panes; otherwise the next one follows when the UI is idle.
            If OpenPass Then
				' Each timer stops itself in its tick, so it fires once, 400 ms after the previous
				' pane.
				Dim Timing As New Timer With {.Interval = 400}
				AddHandler Timing.Tick, Sub()
											Timing.Stop()
											Continue_()
										End Sub
				Timing.Start()
			Else
				' Queuing the next step lets the UI handle its messages between panes instead of
				' filling them all in one call.
				Host.BeginInvoke(New Action(AddressOf Continue_))
            End If
		Catch ex As Exception
			' A failure ends the trickle but still runs whatever waited for warming.
			Trickling = False
			WarmedThrough()
        End Try
	End Sub
	Private Shared Function Heavy(Pane As FileViewer) As Boolean
		Return TypeOf Pane Is RecycleViewer OrElse TypeOf Pane Is DriveViewer OrElse TypeOf Pane Is LibraryViewer
	End Function
	Public Sub Warm(Optional Then_ As Action = Nothing)
		' When warming is not needed, the callback runs at once on the caller's thread.
		If Awake OrElse Warmed OrElse IsDisposed OrElse Not Built Then
			If Then_ IsNot Nothing Then Then_()
			Return
		End If
		' Warmed is set before trickling so Continue_ already sees the open pass.
		Warmed = True
		AfterWarm = Then_
        Trickle()
        ' When Continue_ quits for lack of a handle it does not run the callback, so it runs here.
        ' If a trickle was already running, the callback waits for it to finish.
        If Not Trickling Then WarmedThrough()
    End Sub
    ''' <summary> Warming is through: run what was waiting for it, once. </summary>
    Private Sub WarmedThrough()
		' The callback is taken and cleared before it is invoked, so it runs once even if it
		' starts warming again.
		Dim Then_ As Action = AfterWarm
		AfterWarm = Nothing
		If Then_ IsNot Nothing Then
			Try
				Then_()
			Catch
            End Try
		End If
	End Sub
    ''' <summary> Points the pane at a special folder, if that folder exists. </summary>
    Private Shared Sub Fill(Pane As FileViewer, Which As Environment.SpecialFolder)
		Try
			Dim Where As String = Environment.GetFolderPath(Which)
			' GetFolderPath gives "" when the folder is not available on this system.
			If Where = "" OrElse Not Directory.Exists(Where) Then Return
			Pane.Point(Where)
		Catch
            'A missing folder leaves the pane empty
        End Try
	End Sub
	''' <summary> The folder of SoundFont files: Soundfonts in the desktop level folder.
	''' Empty when there is no level. Making creates it. </summary>
    Public Shared Function SoundfontsFolder(Optional Making As Boolean = False) As String
        Dim Level As String = DesktopDefinition.Level
        If Level = "" Then Return ""
        Dim Folder As String = Path.Combine(Level, "Soundfonts")
        If Making Then
            Try
                ' A failed creation is ignored; the path is returned anyway.
                Directory.CreateDirectory(Folder)
            Catch
            End Try
        End If
        Return Folder
    End Function
	''' <summary> Points the pane at the given folder, if that folder exists. </summary>
    Private Shared Sub FillPath(Pane As FileViewer, Where As String)
		Try
			If Where = "" OrElse Not Directory.Exists(Where) Then Return
			Pane.Point(Where)
		Catch
            'A missing folder leaves the pane empty
        End Try
	End Sub
	'The panes that launch folders.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LauncherPanes As FileViewer()
        Get
            Furnish()
			Dim P As New List(Of FileViewer)
			P.Add(ThisPC)
			P.Add(PublicDesktop)
			P.Add(DesktopItems)
			P.Add(MyDocuments)
			P.Add(MyPictures)
			P.Add(MyVideos)
			P.Add(MyMusic)
			P.Add(MyDownloads)
			P.Add(PIM)
			P.Add(Soundfonts)
			P.Add(WindowsSettings)
			Return P.ToArray
		End Get
	End Property
	''' <summary> The living desktop whose Desktop folder is the given folder.
	''' Nothing when there is none. </summary>
    Public Shared Function ForFolder(Folder As String) As Desktop_General
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return Nothing
            ' A full path without a trailing separator, compared ignoring case, so "...\Desktop\"
            ' matches "...\Desktop". A path GetFullPath rejects ends in Nothing.
            Dim Path_ As String = IO.Path.GetFullPath(Folder).TrimEnd(IO.Path.DirectorySeparatorChar)
            SyncLock Living
                For Each Desktop As Desktop_General In Living
                    If Not Desktop.IsDisposed AndAlso Desktop._DesktopFolder IsNot Nothing AndAlso
                       Desktop.DesktopFolderPath.TrimEnd(IO.Path.DirectorySeparatorChar).Equals(Path_, StringComparison.OrdinalIgnoreCase) Then Return Desktop
                Next
            End SyncLock
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary> Every folder a living Desktop is now showing: its Desktop folder
    ''' plus the folder of each pane in it. </summary>
    Public Shared Function FoldersShown() As List(Of String)
        Dim Folders As New List(Of String)
        Dim Living_ As List(Of Desktop_General)
        SyncLock Living
            ' The list is copied under the lock so the control walk runs outside it.
            Living_ = Living.ToList
        End SyncLock
        For Each Desktop As Desktop_General In Living_
            Try
                If Desktop.IsDisposed Then Continue For
                If Desktop.DesktopFolderPath <> "" Then Folders.Add(Desktop.DesktopFolderPath)
                'A worklist rather than recursion
                Dim Items As New Stack(Of Control)
                Items.Push(Desktop)
                While Items.Count > 0
                    Dim Item As Control = Items.Pop
                    Dim View As FileViewer = TryCast(Item, FileViewer)
                    If Not View Is Nothing AndAlso Not String.IsNullOrWhiteSpace(View.FolderPath) Then Folders.Add(View.FolderPath)
                    For Each Child As Control In Item.Controls
                        Items.Push(Child)
                    Next
                End While
            Catch
            End Try
        Next
        Return Folders.Distinct(StringComparer.OrdinalIgnoreCase).ToList
    End Function

    ''' <summary> True if the given folder is the Desktop folder of some living Desktop. </summary>
    Public Shared Function IsDesktopFolder(Folder As String) As Boolean
        Return ForFolder(Folder) IsNot Nothing
    End Function

    ''' <summary> The Desktop this control is in, or Nothing. </summary>
    Public Shared Function Holding(Who As Control) As Desktop_General
        Dim Root As Control = Who
        ' Who itself counts; Nothing when no ancestor is a Desktop_General.
        While Root IsNot Nothing AndAlso Not TypeOf Root Is Desktop_General : Root = Root.Parent : End While
        Return TryCast(Root, Desktop_General)
    End Function
    ''' <summary> The given paths changed on disc: every view of a living Desktop
    ''' that shows one of them refreshes. </summary>
    Public Shared Sub Reconsidered(Paths As IEnumerable(Of String))
        If Paths Is Nothing Then Return
        ' Paths is read once, since it is tested again for every view.
        Dim Now As List(Of String) = Paths.ToList
        Dim Living_ As List(Of Desktop_General)
        SyncLock Living
            Living_ = Living.ToList
        End SyncLock
        For Each Desktop As Desktop_General In Living_
            Try
                If Desktop.IsDisposed Then Continue For
                For Each View As Document_Host In Desktop.ViewList
                    If Now.Any(Function(Path) View.IsShowing(Path)) Then View.RefreshModes()
                Next
            Catch
            End Try
        Next
    End Sub
    ''' <summary> The given paths have gone: forget their changes and clear them from
    ''' the panes. A Desktop not built yet keeps them until it is. </summary>
    Public Shared Sub Discarding(Paths As IEnumerable(Of String))
        If Paths Is Nothing Then Return
        Dim Gone As List(Of String) = Paths.ToList
        For Each Path As String In Gone
            ' Changes are forgotten for every path, whether or not any desktop is built.
            FileChanges.Removed(Path)
        Next
        Dim Living_ As List(Of Desktop_General)
        SyncLock Living
            Living_ = Living.ToList
        End SyncLock
        For Each Desktop As Desktop_General In Living_
            Try
                If Desktop.IsDisposed Then Continue For
                If Not Desktop.Built Then
                    ' A desktop not built yet keeps the paths and clears its panes later.
                    Desktop.GoneMeanwhile.AddRange(Gone)
                    Continue For
                End If
                Desktop.PanesGone(Gone, True)
            Catch
            End Try
        Next
    End Sub
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property OwnerTabs As Desktop_Tabs
        Get
            Return MyDesktops
        End Get
    End Property
    ''' <summary> The .dmini settings file in this desktop's folder; empty when
    ''' there is no folder. Not created here. </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SettingsFile As String
        Get
            If _DesktopFolder Is Nothing Then Return ""
            Return Path.Combine(_DesktopFolder.FullName, "Desktop.dmini")
        End Get
    End Property
    ''' <summary> Open this desktop's .dmini file in its view tab, creating an empty one
    ''' first when there is none. True if opening succeeded. </summary>
    Public Function OpenSettings() As Task(Of Boolean)
        Try
            Dim Path As String = SettingsFile
            If Path = "" Then Return Task.FromResult(False)
            CreateFolder()
            'Use the existing settings file, or create an empty hidden one.
            Dim Existing As String = SettingsFiles.Existing(_DesktopFolder.FullName)
            If Existing = "" Then
                IO.File.WriteAllText(Path, "")
                ' Hidden is set only on a file just created here.
                IO.File.SetAttributes(Path, FileAttributes.Hidden)
                Existing = Path
            End If
            ' The tab is selected first so the file opens in the visible tab.
            If Not MyDesktops Is Nothing AndAlso Not MyDesktops.SelectedTab Is Me Then MyDesktops.SelectedTab = Me
            Return TryOpenInline(New FileItem(Existing))
        Catch
            Return Task.FromResult(False)
        End Try
    End Function
    ''' <summary> Open the preferences file in this Desktop's view tab, creating an
    ''' empty one first when there is none. True if opening succeeded. </summary>
    Public Function OpenPreferences() As Task(Of Boolean)
        Try
            Dim Path As String = Preferences.FilePath
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
            Dim Existing As String = Preferences.Existing
            If Existing = "" Then
                IO.File.WriteAllText(Path, "")
                IO.File.SetAttributes(Path, FileAttributes.Hidden)
                Existing = Path
            End If
            If Not MyDesktops Is Nothing AndAlso Not MyDesktops.SelectedTab Is Me Then MyDesktops.SelectedTab = Me
            Return TryOpenInline(New FileItem(Existing))
        Catch
            Return Task.FromResult(False)
        End Try
    End Function
    ''' <summary> Open the calendar in this Desktop's view tab. </summary>
    Public Function OpenCalendar() As Task(Of Boolean)
        Try
            If Not MyDesktops Is Nothing AndAlso Not MyDesktops.SelectedTab Is Me Then MyDesktops.SelectedTab = Me
            Return ActiveView.OpenDocument(New FileItem("Calendar", "", Nothing, "Calendar", Nothing), GetType(Document_Calendar), Nothing)
        Catch
            Return Task.FromResult(False)
        End Try
    End Function

    ''' <summary> This Desktop is Social - its tab is titled <c>Social</c>. </summary>
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsSocial As Boolean
        Get
            Return Title.Equals(Desktop_Add.SocialTitle, StringComparison.InvariantCultureIgnoreCase)
        End Get
    End Property
    ''' <summary> This Desktop is Home - its tab is titled <c>Home</c>. </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsHome As Boolean
        Get
            Return Title.Equals("Home", StringComparison.InvariantCultureIgnoreCase)
        End Get
    End Property

    ''' <summary> The given file is about to move away: close it wherever this Desktop shows it.
    ''' </summary>
    ''' <returns> True if some view closed it. </returns>
    Public Function Releasing(FullPath As String) As Boolean
        Dim Closed As Boolean = False
        ' A copy is iterated, so views closing cannot disturb the loop.
        For Each Host As Document_Host In ViewList.ToList
            ' Every view forgets the path, even one not showing it.
            Host.Forget(FullPath)
            If Host.IsShowing(FullPath) Then
				'A document kept apart stays open.
                If Not Host.CurrentDocument Is Nothing AndAlso Host.CurrentDocument.KeptApart Then Continue For
                ' Lent is set for the close and put back when the view declines, so it stays set
                ' only on views that closed.
                Host.Lent = True
                If Host.CloseDocument(False) Then Closed = True Else Host.Lent = False
			End If
        Next
        Return Closed
    End Function
    ''' <summary> Opens the item in this Desktop's active view. </summary>
    Public Overrides Function TryOpenInline(Item As FileItem) As Task(Of Boolean)
        Return OpenIn(Item, ActiveView)
    End Function
    ''' <summary> True for a .url shortcut with an address the web document does not decline. </summary>
    Private Shared Function IsWebPage(Item As FileItem) As Boolean
        Try
            Return Item IsNot Nothing AndAlso
                   String.Equals(IO.Path.GetExtension(Item.FullName), ".url", StringComparison.OrdinalIgnoreCase) AndAlso
                   Document_Web.AddressIn(Item.FullName) <> "" AndAlso Not Document_Web.Declines(Item.FullName)
        Catch
            Return False
        End Try
    End Function
    ''' <summary> The path this Desktop wants shown: the one asked for, else the document
    ''' its primary view shows. </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property OpenDocumentPath As String
        Get
            Try
                'A document asked for and not shown yet comes first
                If WantedDocument <> "" Then Return WantedDocument
                Dim View As Document_Host = PrimaryView
                Dim Document As Document_Base = View.CurrentDocument
                ' For butterfly or kept-apart documents the path is the view's remembered file,
                ' not the document's item.
                If Not Document Is Nothing AndAlso (Document.IsButterfly OrElse Document.KeptApart) Then Return View.RememberedFile 'The file the view remembers
                If Document Is Nothing OrElse Document.Item Is Nothing Then Return ""
                'Shell items have no file path.
                If Document.Item.IsShellItem Then Return ""
                Return If(Document.Item.FullName, "")
            Catch
                Return ""
            End Try
        End Get
        Set(Path As String)
            ' Nothing becomes "", and surrounding spaces are dropped.
            WantedDocument = If(Path, "").Trim
        End Set
    End Property
    ''' <summary> Asks to show the what's-changed page when this desktop wakes.
    ''' True if there is such a page and the desktop is not awake yet. </summary>
    Public Function ShowWhatsChanged() As Boolean
        ' Only before waking: ShowAll reads WantedDocument on the first showing alone.
        If Awake OrElse _DesktopFolder Is Nothing Then Return False
        Dim Page As String = WhatsChanged.Page(_DesktopFolder.FullName)
        If Page = "" Then Return False
        WantedDocument = Page
        Return True
    End Function
    ''' <summary> Shows the desktop; the first time, it wakes and opens the document
    ''' it wanted shown. </summary>
    Public Overrides Sub ShowAll()
        Furnish()
        MyBase.ShowAll()
        Stale = True
        Redescribe()
        If Not Awake Then
            ' Awake is set first so the wake-up runs once.
            Awake = True
            Dim Wanted As String = WantedDocument
            'Opened once the desktop is shown
            WantedDocument = ""
            WantedOpen = OpenLaunchers
            ' The sweep runs after the showing completes; without a handle it is skipped.
            Try : BeginInvoke(New Action(Sub() Waking(Wanted))) : Catch : End Try
		End If
	End Sub
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property PendingButterfly As Butterflies.Note
        Get
            Return _PendingButterfly
        End Get
        Set(Value As Butterflies.Note)
            _PendingButterfly = Value
        End Set
	End Property
	''' <summary> The panes' looks keyed for the settings file; forgotten folders
	''' map to Nothing. </summary>
    Friend Function FolderLooks() As Dictionary(Of String, String)
		Dim Lines As New Dictionary(Of String, String)
		For Each Pair As KeyValuePair(Of String, String) In Looks
			' Forgotten folders are written after the looks, so a folder in both ends up Nothing.
			Lines(PaneLooks.KeyFor(Pair.Key)) = Pair.Value
		Next
		For Each Folder As String In Forgotten
			Lines(PaneLooks.KeyFor(Folder)) = Nothing
		Next
		Return Lines
	End Function
	Friend Sub FolderLooksWritten()
		' Called once written, so each removal is written only once.
		Forgotten.Clear()
	End Sub
	''' <summary> Reads the looks from the settings file; keys that name no launcher
	''' and empty looks are skipped. </summary>
    Friend Sub FolderLooksRead(Lines As IDictionary(Of String, String))
		For Each Pair As KeyValuePair(Of String, String) In Lines
			Dim Key As String = PaneLooks.LauncherOf(Pair.Key)
			' A blank look leaves any look already held unchanged.
			If Key <> "" AndAlso Not String.IsNullOrWhiteSpace(Pair.Value) Then Looks(Key) = Pair.Value
		Next
	End Sub
	Private Sub Wearing(Viewer As FileViewer, Key As String)
		Dim Look As String = Nothing
		If Looks.TryGetValue(Key, Look) Then PaneLooks.Apply(Viewer, Look)
	End Sub
	Private Sub Watching(Viewer As FileViewer, Key As String)
		AddHandler Viewer.ViewChanged, Sub(How As Object, Args As EventArgs)
										   ' Any view change takes the pane's folder off the
										   ' forgotten list.
										   Forgotten.Remove(CType(How, FileViewer).FolderPath)
									   End Sub
	End Sub
	''' <summary> The tint of a launcher: the one it earned, else a random palette colour
	''' no launcher has yet (any palette colour when all are taken). </summary>
	Public Function TintFor(Key As String) As Color
		Dim Tint As Color
		If FolderTints.TryGetValue(Key, Tint) Then Return Tint
		' Free colours are those no launcher holds yet; with six palette colours and four taken,
		' the pick is random among the remaining two. The choice is stored so the key keeps it on
		' later calls.
		Dim Free As List(Of Color) = LauncherPalette.Where(Function(C) Not FolderTints.Values.Any(Function(V) V = C)).ToList
		Dim Chosen As Color = If(Free.Count > 0, Free(Dice.Next(Free.Count)), LauncherPalette(Dice.Next(LauncherPalette.Length)))
		FolderTints(Key) = Chosen
		Return Chosen
	End Function
	''' <summary> The launchers' tints as stored on disc: "Key=RRGGBB;Key=RRGGBB". </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property PaneColors As String
        Get
			Furnish()
            ' Alpha is dropped, so a tint is stored as six hex digits, e.g.
            ' "Docs=1E90FF;Music=FFA500".
            Return String.Join(";",
                FolderTints.Select(Function(P) P.Key + "=" + P.Value.R.ToString("X2") + P.Value.G.ToString("X2") + P.Value.B.ToString("X2")))
        End Get
        Set
			Furnish()
            For Each Entry As String In If(Value, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim Marker As Integer = Entry.LastIndexOf("="c)
                ' Only "Key=RRGGBB" entries pass: the marker must sit exactly seven characters
                ' from the end, so "Docs=1E90FF" (length 11, marker 4) is kept. LastIndexOf lets a
                ' key hold "=", and a marker at 0 means an empty key.
                If Marker <= 0 OrElse Marker <> Entry.Length - 7 Then Continue For
                Dim Key As String = Entry.Substring(0, Marker).Trim
                Dim Value_ As Integer
                If Key <> "" AndAlso Integer.TryParse(Entry.Substring(Marker + 1),
                    Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, Value_) Then FolderTints(Key) = Color.FromArgb(255, (Value_ >> 16) And 255, (Value_ >> 8) And 255, Value_ And 255)
            Next
        End Set
    End Property
	''' <summary> The launcher panes and the Recycle Bin. </summary>
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property AllPanes As FileViewer()
        Get
			Return LauncherPanes.Concat({Recycled}).ToArray()
		End Get
    End Property
    ''' <summary> The view a subject opens in: the view it came from while that is
    ''' still here, else the active view. </summary>
    Private ReadOnly Property SubjectView As Document_Host
        Get
            ' The source view is used only while it is still among this desktop's views.
            If Not SubjectSource Is Nothing AndAlso ViewList.Contains(SubjectSource) Then Return SubjectSource
            Return ActiveView
        End Get
    End Property
    Private ReadOnly Property Inspecting As Boolean
        Get
            Return Frame.Inspecting
        End Get
	End Property
End Class
