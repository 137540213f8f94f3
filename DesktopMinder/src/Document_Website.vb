' Shows a website folder as a document: a chart of its pages, read from a WebSite_Basic model,
' under a toolbar of View, Sort and Search buttons. Rebuild opens the model and rebuilds the chain
' of opened nodes from a saved line of "|"-separated parts, whose first part may name a start
' folder after a ">" mark. Listen puts a FileSystemWatcher on the site, and its events set Stale
' when a change matters. Awaken rereads a stale site, but only while the chart view is shown.
' Showing raises ShowingChanged from Displayed, Awaken, Quieten and the surface's visibility, and
' Dispose stops the timer and watcher before it releases the controls it owns.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports FenreVel

<OpensFolders>
Partial Public Class Document_Website
    Inherits Document_Base

    ''' <summary>
    ''' Public and shared, so it can be replaced; by default it shows an information box with a
    ''' single OK button.
    ''' </summary>
    Public Shared Complain As Action(Of String, String) = AddressOf Complained_

    ' --- Pictures ---------------------------------------------------------
    Private Const PictureSide As Integer = 44
    ''' <summary>
    ''' Shared by every instance of the class, so pictures put here are kept across documents.
    ''' </summary>
    Private Shared ReadOnly PageFaces As New Dictionary(Of Integer, Image)

    ' The face of a node that heads a section of the site.
    Private Shared ReadOnly SectionFaces As New Dictionary(Of Integer, Image)

    ' --- Members ----------------------------------------------------------
    ' The chart being shown.
    Private Chart As OrgChart

    ' Shown in the panel while the site is being read.
    Private Notice As Label

    Private Bar As SuperToolStrip
    Private cmd_Sort As ToolStripButton
    Private cmd_Search As ToolStripButton
    Private cmd_View As ToolStripButton

    Private Ground As DocumentSurface
    Private Tree As SiteFolders
    ''' <summary>
    ''' Starts in the chart view; Awaken only rereads a stale site while this is
    ''' SiteView.Organization.
    ''' </summary>
    Private Shown As SiteView = SiteView.Organization

    Private TreeLine As String = ""
    Private Making As Boolean = False

    ' The searching window for a site, while one may be open.
    Private Searching As SiteSearchDialog

    ' True while the site window is seen, False while it is not.
    Private OnShow As Boolean = False
    ''' <summary>
    ''' Raised only by Showing, and only when OnShow really changes.
    ''' </summary>
    Public Event ShowingChanged As ShowingChangedEventHandler

    ' The model of the site, as it is made of the file system.
    Private Model As WebSite_Basic

    ' The site: its folder.
    Private _Site As String = ""

    ' Counted up when the document is disposed.
    Private Opening As Integer = 0

    Private ReadOnly Filling As New Dictionary(Of ChartNode, Task)
    ''' <summary>
    ''' Ticks every 60 ms into Settle_Tick; Quieten stops it and Dispose releases it.
    ''' </summary>
    Private ReadOnly Settle As New System.Windows.Forms.Timer With {.Interval = 60}
    ''' <summary>
    ''' Set by Relocated to the chart's line just before the site is loaded again at its new place.
    ''' </summary>
    Private Restoring As String = Nothing
    ''' <summary>
    ''' The selected node's path, already rebased from the old folder to the new one, so it names a
    ''' folder that exists after the move.
    ''' </summary>
    Private RestoringSelected As String = ""
    Private Shadows Written As String = Nothing
    Private Started As String = ""
    ''' <summary>
    ''' A first line part beginning with this mark names a start folder: "&gt;Design\Home" gives
    ''' FullPathOf("Design\Home"), while a lone "&gt;" is ignored.
    ''' </summary>
    Private Const StartMark As Char = ">"c
    Private Hearing As Boolean = False
    Private Loading As Boolean = False
    ''' <summary>
    ''' An Integer rather than a Boolean so watcher threads can set it with Interlocked.Exchange;
    ''' any value but 0 means the chart may no longer match the disk.
    ''' </summary>
    Private Stale As Integer = 0
    Private Rereading As Boolean = False

    ' Watches the site's folder for changes.
    Private Ears As FileSystemWatcher = Nothing
    ''' <summary>
    ''' The folder being watched, or "" when nothing is; Matters counts every change as mattering
    ''' while this is "".
    ''' </summary>
    Private EarsOn As String = ""
    ''' <summary>
    ''' UTC ticks, read with Interlocked.Read; Matters ignores project-file writes made before this
    ''' moment.
    ''' </summary>
    Private QuietUntil As Long = 0L

    Public Shared FillsMade As Integer = 0

    Private ColorSlideout As SlideBox
    Private ColorsPanel As ColorPanel

    Private TreeAt As String = ""

    ' --- the Commands it offers ---------------------------------------------
    Private Const NewPageWords As String = "New Child Page..."
    Private Const TitleWords As String = "Change Title..."
    Private Const TitleTip As String = "Give this page another title. Its folder, which is its address, keeps its name."
    ''' <summary>
    ''' Public and shared, so it can be replaced; by default it goes to Asked_.
    ''' </summary>
    Public Shared Asking As Func(Of String, String, String, String) = AddressOf Asked_
    Private Const DeleteWords As String = "Delete Page"
    Private Const DeleteTip As String = "Delete this page's folder, with its pictures and every page beneath it, and take them out of the project."
    ''' <summary>
    ''' Public and shared, so it can be replaced; by default it goes to Confirmed_.
    ''' </summary>
    Public Shared Confirming As Func(Of String, String, Boolean) = AddressOf Confirmed_
    Private Const EarlierWords As String = "Move Earlier"
    Private Const LaterWords As String = "Move Later"
    Private Const MoveTip As String = "Change this page's place among the pages of its parent, by numbering them: no folder is renamed and no address changes."

    Public Shared DoubleClickedAt As Long = 0L
    Public Shared ItemMadeAt As Long = 0L
    Private Carrying As ChartNode = Nothing

    Private Const SearchTip As String = "Look through the site's pages for words, in their text, comments or code, and select the pages that have them."
    ''' <summary>
    ''' One slot, so only one caller holds the gate at a time.
    ''' </summary>
    Private ReadOnly RevealGate As New SemaphoreSlim(1, 1)
    Private Shared ReadOnly Badges As New Dictionary(Of Integer, Image)
    ''' <summary>
    ''' Keyed without regard to letter case, so keys differing only in case share one picture.
    ''' </summary>
    Private Shared ReadOnly Favicons As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

    ' --- Stamp ------------------------------------------------------------
    Public Shared Function ClaimsFolder(FullPath As String) As Boolean
        Return Websites.IsWebsite(FullPath)
    End Function
    Public Overrides Function FolderKindText() As String
        Return "Website"
    End Function

    Private Shared Sub Complained_(Words As String, Title As String)
        FenreVel.SuperMessages.MsgBox(Words, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Shared Function InfoOf(Node As ChartNode) As NodeInfo
        ' A null node, or a Tag that is not a NodeInfo, gives Nothing instead of throwing.
        Return TryCast(Node?.Tag, NodeInfo)
    End Function

    Private Sub Showing(Now_ As Boolean)
        ' Returning early when nothing changed keeps the repeated calls from Displayed, Awaken and
        ' SurfaceToggled from raising the event twice.
        If OnShow = Now_ Then Return
        OnShow = Now_
        RaiseEvent ShowingChanged()
    End Sub
    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        Return "Site"
    End Function

    ' A site never has anything unsaved.
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' Together with SaveDocument returning True without writing anything, the host never
            ' has anything to save for a site.
            Return False
        End Get
    End Property
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function
    Public ReadOnly Property Site As String
        Get
            Return _Site
        End Get
    End Property

    ' --- The folder was moved somewhere else -------------------------------
    ' Forget what was known of the old place, and load the site at its new
    ' place, keeping the chart's line and selection.
    Public Overrides Sub Relocated(OldPath As String, NewPath As String)
        Try
            ' Nothing happens unless a site is loaded and FileChanges.Within matches it against
            ' the moved path, and nothing happens if the rebased folder does not exist.
            If _Site = "" OrElse Not FileChanges.Within(_Site, OldPath) Then Return
            Dim move As String = FileChanges.Rebased(_Site, OldPath, NewPath)
            If Not IO.Directory.Exists(move) Then Return
            ' Cached knowledge is dropped under both paths, so nothing stale for either place is
            ' reused by the reload.
            Websites.ForgetUnder(OldPath)
            Websites.ForgetUnder(NewPath)
            WebSite_Basic.ForgetUnder(OldPath)
            ' The line and selection are taken before LoadDocument replaces the chart, so the
            ' reload can reopen the same nodes.
            Restoring = ChartLine()
            RestoringSelected =
                If(Chart Is Nothing, "",
                FileChanges.Rebased(If(InfoOf(Chart.Selected)?.Path, ""), OldPath, NewPath))
            Dim load As FileItem
            ' An open colors panel is pointed at the new folder's colors file; an empty file name
            ' leaves it unchanged.
            If ColorsOut() Then
                Dim file As String = SiteColors.FileOf(move)
                If file <> "" Then ColorsPanel.Open(file)
            End If
            ' The current Item is kept when its path lies within the new folder; otherwise a
            ' FileItem is made for the folder itself.
            If Item IsNot Nothing AndAlso FileChanges.Within(Item.FullName, move) Then
                load = Item
            Else
                load = New FileItem(move)
            End If
            LoadDocument(load)
        Catch ex As Exception
        End Try
    End Sub

    ' --- The display --------------------------------------------------------
    Protected Overrides Function BuiltDisplay() As Control
        ' The Fill chart is added before the Top notice, because WinForms docks the last-added
        ' control first; the notice takes the top strip and the chart fills what is left.
        Dim Surface As New DocumentSurface
        Chart = New OrgChart With {.Dock = DockStyle.Fill}
        ' Hidden until Say gives it text.
        Notice = New Label With {
            .Dock = DockStyle.Top,
            .AutoSize = False,
            .Height = 28,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(12, 0, 0, 0),
            .ForeColor = Color.DimGray,
            .BackColor = SystemColors.Window,
            .Font = New Font("Segoe UI", 9.5F),
            .Visible = False}
        Surface.Controls.Add(Chart)
        Surface.Controls.Add(Notice)
        Ground = Surface
        AddHandler Surface.ParentChanged, AddressOf SurfaceParented
        AddHandler Surface.VisibleChanged, AddressOf SurfaceToggled
        AddHandler Chart.NodeSelected, AddressOf Chart_NodeSelected
        AddHandler Chart.NodeOpened, AddressOf Opened
        AddHandler Chart.NodeMenuWanted, AddressOf Chart_NodeMenuWanted
        AddHandler Chart.ChildrenWanted, AddressOf Chart_ChildrenWanted
        AddHandler Chart.DragStarted, AddressOf Chart_DragStarted
        ' A click on empty chart space selects the site as a whole.
        AddHandler Chart.BareClicked, Sub() SelectSite()
        Chart.AllowDrop = True
        ' Entering and moving over the chart share one handler, so the drop mark is right from the
        ' drag's first event.
        AddHandler Chart.DragEnter, AddressOf Chart_DragOver
        AddHandler Chart.DragOver, AddressOf Chart_DragOver
        AddHandler Chart.DragLeave, AddressOf DropLeft
        AddHandler Chart.DragDrop, AddressOf Chart_DragDrop
        AddHandler Settle.Tick, AddressOf Settle_Tick

        Bar = New SuperToolStrip With {
            .AutoSize = True,
            .GripStyle = ToolStripGripStyle.Hidden,
            .BackColor = Color.Transparent,
            .Padding = New Padding(2, 0, 0, 0),
            .Renderer = New ToolBarRenderer With {.Corner = 6}}

        cmd_View = New ToolStripButton("View") With {.Name = "View", .DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler cmd_View.Click, AddressOf ShowViewMenu
        Bar.Items.Add(cmd_View)
        Bar.SetTip(cmd_View, "Show the site as a chart of its pages or as a tree of its folders; or see it in File Explorer, in Visual Studio, or as it is hosted.")

        cmd_Sort = New ToolStripButton("Sort") With {.Name = "Sort", .DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler cmd_Sort.Click, AddressOf ShowSortMenu
        Bar.Items.Add(cmd_Sort)
        Bar.SetTip(cmd_Sort, "The order the pages of a row are shown in. It changes how the chart is looked at, not the site.")

        cmd_Search = New ToolStripButton("Search") With {.Name = "Search", .DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler cmd_Search.Click, AddressOf OpenSearch
        Bar.Items.Add(cmd_Search)
        Bar.SetTip(cmd_Search, SearchTip)

        ' The chart starts in the current desktop selection colors.
        Recolor()
        Return Surface
    End Function

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    Protected Overrides Sub Displayed()
        Showing(True)
        ListTree()
        ' Hearing makes sure the handler is added only once; Dispose removes it again.
        If Not Hearing Then
            Hearing = True
            AddHandler DesktopColors.Changed, AddressOf Colors_Changed
        End If
    End Sub

    Private Sub Recolor()
        ' Skipped when the chart is missing or disposed, and any failure to set the colors is
        ' ignored.
        If Chart IsNot Nothing AndAlso Not Chart.IsDisposed Then
            Try
                Chart.SelectionColor = DesktopColors.Selection
                Chart.SelectionTextColor = DesktopColors.SelectionText
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Colors_Changed()
        Ashore(AddressOf Recolor)
    End Sub

    Public Overrides ReadOnly Property KeepsAlive As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reports the document as not shown and stops the Settle timer, so no tick runs while it
    ''' sleeps.
    ''' </summary>
    Public Overrides Sub Quieten()
        Showing(False)
        Try
            Settle.Stop()
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Awaken()
        Showing(True)
        ListTree()
        ' A change seen while another view was shown leaves Stale set, so the chart is reread the
        ' next time it wakes in the chart view.
        If Stale <> 0 AndAlso Model IsNot Nothing AndAlso Shown = SiteView.Organization Then
            Reread()
        End If
    End Sub

    Public ReadOnly Property NeedsReading As Boolean
        Get
            Return Stale <> 0
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The timer and watcher are stopped first, so no tick or file event reaches parts that
            ' are being released.
            Opening += 1
            Quieten()
            Unlisten()
            ' Each release has its own Try, so one failure does not keep the rest from being
            ' released.
            Try
                If Searching IsNot Nothing Then Searching.Dispose()
            Catch ex As Exception
            End Try
            Searching = Nothing
            If Hearing Then
                Hearing = False
                RemoveHandler DesktopColors.Changed, AddressOf Colors_Changed
            End If
            Try
                If ColorsPanel IsNot Nothing Then ColorsPanel.Dispose()
            Catch ex As Exception
            End Try
            Try
                Settle.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Chart IsNot Nothing AndAlso Not Chart.IsDisposed Then Chart.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Tree IsNot Nothing AndAlso Not Tree.IsDisposed Then Tree.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' --- Building the chart ---------------------------------------------------
    Private Shared Function RootNode(Root As String) As ChartNode
        ' Named by the folder's last segment, with the full path as its tip; HasChildren is True,
        ' so the chart offers to open it before any children are read.
        Return New ChartNode(Path.GetFileName(Root), Websites.SupportFace(Root, PictureSide)) With {
            .Tag = New NodeInfo(Root, NodeKind.Root),
            .HasChildren = True,
            .Tip = Root}
    End Function

    ''' <summary>
    ''' A Start that resolves to a node gives a one-node list; otherwise the list has one root node
    ''' per model root, and a missing model gives an empty list.
    ''' </summary>
    Private Shared Function Tops(Model_ As WebSite_Basic, Start As String) As List(Of ChartNode)
        Dim Found As New List(Of ChartNode)
        If Model_ Is Nothing Then Return Found
        Dim First As ChartNode = If(String.IsNullOrEmpty(Start), Nothing, NodeFor(Model_, Start))
        If First IsNot Nothing Then
            Found.Add(First)
            Return Found
        End If
        For Each Root As String In Model_.Roots()
            Found.Add(RootNode(Root))
        Next
        Return Found
    End Function

    Private Shared Function NodeFor(Model_ As WebSite_Basic, Folder As String) As ChartNode
        Try
            ' A missing folder, a folder the model cannot make relative, or one that is neither a
            ' root, a page nor a design folder gives Nothing, and so does any exception.
            If Not Directory.Exists(Folder) Then Return Nothing
            Dim Relative As String = Model_.RelativeTo(Folder)
            If Relative = "" Then Return Nothing
            ' Roots are checked before pages, so a root folder always becomes a root node.
            For Each Root As String In Model_.Roots()
                If SamePath(Root, Folder) Then Return RootNode(Root)
            Next
            If Model_.IsPage(Folder) Then Return PageNode(Model_, Folder)
            If LiesInDesign(Model_, Relative) Then Return FolderNode(Model_, Folder)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Shared Function LiesInDesign(Model_ As WebSite_Basic, Relative As String) As Boolean
        ' Splits only on "\". For "Design\Styles\Icons" the loop checks "Design\Styles" and
        ' returns False if it is a page; the last part is never checked, and "Design" alone is
        ' False.
        Dim Parts As String() = Relative.Split({"\"c}, StringSplitOptions.None)
        If Parts.Length < 2 OrElse Not String.Equals(Parts(0), "Design", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim SoFar As String = Parts(0)
        For i As Integer = 1 To Parts.Length - 2
            SoFar = SoFar & "\" & Parts(i)
            If Model_.IsPage(Model_.FullPathOf(SoFar)) Then Return False
        Next
        Return True
    End Function

    Private Shared Function StartIn(Model_ As WebSite_Basic, Parts As String()) As String
        ' Gives "" unless the first part is the mark followed by at least one character.
        If Parts.Length = 0 OrElse Parts(0).Length < 2 OrElse Parts(0)(0) <> StartMark Then Return ""
        Return Model_.FullPathOf(Parts(0).Substring(1))
    End Function

    Private Shared Function Took(Top As IList(Of ChartNode), Start As String) As String
        ' Start is kept only when Tops really produced that single node; otherwise "" sends TopOf
        ' and the caller back to the roots.
        If Start <> "" AndAlso Top.Count = 1 Then
            If SamePath(InfoOf(Top(0))?.Path, Start) Then Return Start
        End If
        Return ""
    End Function

    Private Shared Function TopOf(Top As IList(Of ChartNode), Parts As String(), Start As String) As ChartNode
        If Top Is Nothing OrElse Top.Count = 0 Then Return Nothing
        ' With a start, the only node is the top. Otherwise the root whose folder name equals the
        ' first part, ignoring case, is chosen, so parts ("Main", "Main\About") pick the root
        ' named Main, falling back to the first root.
        If Start <> "" Then Return Top(0)
        Dim First As String = If(Parts.Length > 0, Parts(0), "")
        Return If(Top.FirstOrDefault(Function(N) String.Equals(Path.GetFileName(InfoOf(N)?.Path), First, StringComparison.OrdinalIgnoreCase)), Top(0))
    End Function

    Private Sub Say(Words As String)
        If Notice IsNot Nothing AndAlso Not Notice.IsDisposed Then
            Notice.Text = Words
            ' An empty string hides the notice rather than showing a blank strip.
            Notice.Visible = Words <> ""
        End If
    End Sub

    ' --- Watching the site's folder -----------------------------------------
    Private Sub Listen(Where As String)
        ' The same folder, compared without regard to case, keeps the current watcher; any other
        ' folder replaces it.
        If Ears IsNot Nothing AndAlso String.Equals(EarsOn, Where, StringComparison.OrdinalIgnoreCase) Then Return
        Unlisten()
        Try
            Ears = New FileSystemWatcher(Where) With {
                .IncludeSubdirectories = True,
                .InternalBufferSize = 65536,
                .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite}
            AddHandler Ears.Created, AddressOf SiteChanged
            AddHandler Ears.Deleted, AddressOf SiteChanged
            AddHandler Ears.Renamed, AddressOf SiteChanged
            AddHandler Ears.Changed, AddressOf SiteChanged
            ' A watcher error, such as a full buffer, can lose changes, so the site is marked
            ' stale.
            AddHandler Ears.Error, Sub(sender As Object, e As ErrorEventArgs) Interlocked.Exchange(Stale, 1)
            Ears.EnableRaisingEvents = True
            EarsOn = Where
        Catch ex As Exception
            ' A folder that cannot be watched is marked stale at once, since its changes will not
            ' be heard.
            Ears = Nothing
            EarsOn = ""
            Interlocked.Exchange(Stale, 1)
        End Try
    End Sub

    Private Sub Unlisten()
        ' The fields are cleared before the old watcher is stopped, so Listen and Matters stop
        ' using it at once.
        Dim Old As FileSystemWatcher = Ears
        Ears = Nothing
        EarsOn = ""
        If Old Is Nothing Then Return
        Try
            Old.EnableRaisingEvents = False
            Old.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SiteChanged(sender As Object, e As FileSystemEventArgs)
        Try
            ' Watcher events come on other threads, so Stale is set with Interlocked.Exchange.
            If Matters(e.FullPath, e.ChangeType) Then Interlocked.Exchange(Stale, 1)
            ' The old name of a rename is also tested, as if it were deleted: renaming "About" to
            ' "_About" matters through its old path, and "_draft" to "About" through its new one.
            If e.ChangeType = WatcherChangeTypes.Renamed Then
                Dim OldFullPath As String = DirectCast(e, RenamedEventArgs).OldFullPath
                If Matters(OldFullPath, WatcherChangeTypes.Deleted) Then Interlocked.Exchange(Stale, 1)
            End If
        Catch ex As Exception
            Interlocked.Exchange(Stale, 1)
        End Try
    End Sub

    ' Whether a change at this path may change the chart.
    Private Function Matters(FullPath As String, Kind As WatcherChangeTypes) As Boolean
        ' Paths it cannot place, such as null or ones outside the watched folder, are counted as
        ' mattering.
        If String.IsNullOrEmpty(FullPath) OrElse EarsOn = "" Then Return True
        If Not FullPath.StartsWith(EarsOn, StringComparison.OrdinalIgnoreCase) Then Return True
        Dim Parts As String() = FullPath.Substring(EarsOn.Length).Split(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
        ' No parts means the watched folder itself, which does not matter.
        If Parts.Length = 0 Then Return False
        For Each Part As String In Parts
            ' Any segment beginning with "_" or "." hides the whole path, so "\_private\x.aspx"
            ' never matters.
            If Part.StartsWith("_", StringComparison.Ordinal) OrElse Part.StartsWith(".", StringComparison.Ordinal) Then Return False
        Next
        If Websites.IsMachinery(Parts(0)) Then Return False
        If String.Equals(Parts(Parts.Length - 1), "Desktop.dmini", StringComparison.OrdinalIgnoreCase) Then Return False
        ' Created, Deleted and Renamed changes matter for every path left. Content writes matter
        ' only for .aspx files, and for .vbproj or .csproj files once QuietUntil has passed, so a
        ' write to a .css file is ignored.
        If Kind = WatcherChangeTypes.Changed Then
            Dim Extension As String = Path.GetExtension(Parts(Parts.Length - 1))
            If String.Equals(Extension, ".aspx", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(Extension, ".vbproj", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Extension, ".csproj", StringComparison.OrdinalIgnoreCase) Then
                Return Date.UtcNow.Ticks >= Interlocked.Read(QuietUntil)
            End If
            Return False
        End If
        Return True
    End Function

    ' --- Reading the site -----------------------------------------------------
    Private Shared Function Rebuild(Where As String, Line As String) As Rebuilt
        ' Only a model that cannot be opened gives Nothing; a line that cannot be followed still
        ' gives the model with its roots.
        Dim Model_ As WebSite_Basic = WebSite_Basic.Open(Where)
        If Model_ Is Nothing Then Return Nothing
        ' Empty parts are dropped. After the first part, each one is a path relative to the model,
        ' and each names a child of the node before it.
        Dim Parts As String() = If(Line, "").Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Start As String = StartIn(Model_, Parts)
        Dim Made As New Rebuilt With {.Model = Model_}
        Made.Roots.AddRange(Tops(Model_, Start))
        Made.Start = Took(Made.Roots, Start)
        Dim Node As ChartNode = TopOf(Made.Roots, Parts, Made.Start)
        If Node Is Nothing Then Return Made
        Node.Children = ChildrenOf(Model_, InfoOf(Node))
        Made.Chain.Add(Node)
        ' For "Main|Main\About|Main\About\Team" the chain is Main, About and Team, each with its
        ' children read; the walk stops at the first part not found among the current children.
        For i As Integer = 1 To Parts.Length - 1
            Dim Target As String = Model_.FullPathOf(Parts(i))
            Dim Child As ChartNode = Node.Children.FirstOrDefault(Function(N) SamePath(InfoOf(N)?.Path, Target))
            If Child Is Nothing Then Exit For
            Child.Children = ChildrenOf(Model_, InfoOf(Child))
            Made.Chain.Add(Child)
            Node = Child
        Next
        Return Made
    End Function

    Private Sub Chart_ChildrenWanted(Node As ChartNode)
        Filled(Node)
    End Sub

    ' The surface got a parent: the folder tree can be filled now.
    Private Sub SurfaceParented(sender As Object, e As EventArgs)
        ListTree()
    End Sub

    ' The surface was shown or hidden.
    Private Sub SurfaceToggled(sender As Object, e As EventArgs)
        ' The surface's own Visible decides whether it is shown, and the folder tree is only
        ' filled while it is seen.
        Dim Seen As Boolean = Ground IsNot Nothing AndAlso Ground.Visible
        Showing(Seen)
        If Seen Then ListTree()
    End Sub

    ' A drag left the chart: no drop place is marked any more.
    Private Sub DropLeft(sender As Object, e As EventArgs)
        ' Clears the drop mark, unless the chart is gone or disposed.
        If Chart IsNot Nothing AndAlso Not Chart.IsDisposed Then Chart.MarkDrop(Nothing, False)
    End Sub
End Class
