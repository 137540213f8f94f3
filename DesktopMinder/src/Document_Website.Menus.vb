' Manages a website document's chart and tree: what counts as the selection, dragging pages to
' reorder siblings, per-node context menus, site commands, folder thumbnails, and the
' property-sheet groups for the site and its host account. A drag works through the Carrying
' field. Chart_DragStarted sets it before Handover.Begin and clears it once Begin returns.
' DragOver and DragDrop both ask ReorderAt where the page would land, and the drop does the move
' later through PlacePage. Context menus are built fresh for each node and disposed after they
' close. A sort change is saved to the folder settings before the chart is reread.
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks

Imports FenreVel

Partial Public Class Document_Website
Inherits Document_Base

''' <summary>
''' Shared by every document; read and replaced through the Validating property, and it yields a
''' string for a host account.
''' </summary>
Private Shared _Validating As Func(Of HostAccount, Task(Of String))

''' <summary>
''' In folder view the selection is the tree's chosen path, but only when it is an existing
''' directory. In other views it is the chart's selected node, when its path exists as a file or
''' folder. Any other case, or any exception, falls back to the base selection.
''' </summary>
Public Overrides Function SelectedItems() As IList(Of FileItem)
	Try
		If Shown = SiteView.Folder AndAlso Tree IsNot Nothing Then
			Dim Picked As String = Tree.Chosen
			If Picked <> "" AndAlso Directory.Exists(Picked) Then Return New List(Of FileItem) From {New FileItem(Picked)}
			Return MyBase.SelectedItems()
		End If
		Dim One As NodeInfo = If(Chart Is Nothing, Nothing, InfoOf(Chart.Selected))
		If One IsNot Nothing AndAlso (Directory.Exists(One.Path) OrElse File.Exists(One.Path)) Then
			Return New List(Of FileItem) From {New FileItem(One.Path)}
		End If
	Catch ex As Exception

	End Try
	Return MyBase.SelectedItems()
End Function

Private Sub Chart_DragStarted(Node As ChartNode)
	Dim Info As NodeInfo = InfoOf(Node)
	' Root nodes cannot be dragged. Other nodes are offered to copy or link, as a single file with
	' its own directory as the source folder.
	If Info Is Nothing OrElse Info.Kind = NodeKind.Root OrElse Chart Is Nothing Then Return
	Carrying = Node
	Try
		Handover.Begin(Chart, Handover.OfFiles(New String() {Info.Path}, System.IO.Path.GetDirectoryName(Info.Path), Nothing), DragDropEffects.Copy Or DragDropEffects.Link)
	Catch ex As Exception

	Finally
		' Runs even if Begin throws, so no stale carried node or drop marker is left behind.
		Carrying = Nothing
		Chart.MarkDrop(Nothing, False)
	End Try
End Sub

''' <summary>
''' Returns the target node and whether to insert after it, or Nothing when no reorder is allowed. A
''' reorder needs organization view, Site sort, and two different pages that share a non-empty
''' parent. Example: a box with Left 100 and Width 61 gives a midpoint of 100 + 30 = 130. X = 131
''' inserts after the target, and X = 130 inserts before it.
''' </summary>
Public Function ReorderAt(Dragged As ChartNode, Where As Point) As Tuple(Of ChartNode, Boolean)
	Try
		If Dragged Is Nothing OrElse Model Is Nothing OrElse Chart Is Nothing OrElse Shown <> SiteView.Organization Then Return Nothing
		If Model.Shows <> WebSite_Basic.SiteSorts.Site Then Return Nothing
		Dim Target As ChartNode = Chart.NodeAt(Where)
		If Target Is Nothing OrElse Target Is Dragged Then Return Nothing
		Dim Carried As NodeInfo = InfoOf(Dragged)
		Dim Landed As NodeInfo = InfoOf(Target)
		If Carried Is Nothing OrElse Landed Is Nothing OrElse Carried.Kind <> NodeKind.Page OrElse Landed.Kind <> NodeKind.Page Then Return Nothing
		Dim Parent As String = Model.ParentPageOf(Carried.Path)
		' Top-level pages, which have an empty parent, are never reordered.
		If Parent = "" OrElse Not SamePath(Parent, Model.ParentPageOf(Landed.Path)) Then Return Nothing
		Dim Box As Rectangle = Chart.BoundsOf(Target)
		Return System.Tuple.Create(Target, Where.X > Box.Left + Box.Width \ 2)
	Catch ex As Exception

	End Try
	Return Nothing
End Function

Private Sub Chart_DragOver(sender As Object, e As DragEventArgs)
	' Carrying is set only by Chart_DragStarted, so a drag from outside the chart gets Nothing
	' here and shows no drop effect.
	Dim Spot As Tuple(Of ChartNode, Boolean) = ReorderAt(Carrying, Chart.PointToClient(New Point(e.X, e.Y)))
	If Spot Is Nothing Then
		e.Effect = DragDropEffects.None
		Chart.MarkDrop(Nothing, False)
	Else
		e.Effect = DragDropEffects.Link
		Chart.MarkDrop(Spot.Item1, Spot.Item2)
	End If
End Sub

Private Sub Chart_DragDrop(sender As Object, e As DragEventArgs)
	' The node is copied into a local because the Later callback may run after Chart_DragStarted's
	' Finally has already cleared Carrying.
	Dim Carried As ChartNode = Carrying
	Dim Spot As Tuple(Of ChartNode, Boolean) = ReorderAt(Carried, Chart.PointToClient(New Point(e.X, e.Y)))
	' The marker is cleared first, so it disappears whether or not the drop is accepted.
	Chart.MarkDrop(Nothing, False)
	If Spot Is Nothing Then Return
	Later(Sub()
		      ' Spot.Item2 is True when the drop landed on the target's right half, after it.
		      PlacePage(Carried, Spot.Item1, Spot.Item2)
	      End Sub)
End Sub

Public Sub OpenSearch()
	If Chart Is Nothing OrElse Chart.IsDisposed Then Return
	' One dialog is reused until it is disposed. Its title is the model's name, or the site
	' folder's name when there is no model.
	If Searching Is Nothing OrElse Searching.IsDisposed Then Searching = New SiteSearchDialog(Me, If(Model Is Nothing, System.IO.Path.GetFileName(_Site), Model.Name))
	Searching.Summon()
End Sub

Public ReadOnly Property SearchBox As SiteSearchDialog
	Get
		Return Searching
	End Get
End Property

Public Function SiteModel() As WebSite_Basic
	Return Model
End Function

Public Function ChartControl() As Control
	' Returns the tree in folder view while it is alive; otherwise returns the chart, which may be
	' Nothing.
	If Shown = SiteView.Folder AndAlso Tree IsNot Nothing AndAlso Not Tree.IsDisposed Then Return Tree
	Return Chart
End Function

Public Function OwnerForm() As Form
	Try
		If Chart Is Nothing OrElse Chart.IsDisposed Then Return Nothing
		Return Chart.FindForm()
	Catch ex As Exception
		Return Nothing
	End Try
End Function

Public ReadOnly Property ChartShowing As Boolean
	Get
		Return OnShow
	End Get
End Property

Public ReadOnly Property Reading As Boolean
	Get
		Return Loading OrElse Rereading
	End Get
End Property

'A page's line, counted from where the chart starts, that start marked with ">".
Private Function LineFrom(Page As SitePage) As String
	' Rewrites a pipe-separated line so that it starts at the chart's start folder. Example: the
	' line "Home|Products|Shoes" with the tag "Products" gives ">Products|Shoes". A page in the
	' start folder itself gives ">Products". A line without the tag is returned unchanged. Empty
	' segments are dropped, and the tag is matched case-insensitively.
	If Started = "" OrElse Model Is Nothing Then Return Page.Line
	Dim Tag As String = Model.RelativeTo(Started)
	If SamePath(Page.Folder, Started) Then Return ">" & Tag
	Dim Crumb As String() = If(Page.Line, "").Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
	For I As Integer = 0 To Crumb.Length - 1
		If String.Equals(Crumb(I), Tag, StringComparison.OrdinalIgnoreCase) Then Return String.Join("|", (New String() {">" & Tag}).Concat(Crumb.Skip(I + 1)))
	Next
	Return Page.Line
End Function

Public Sub OpenPage(FullPath As String)
	If Not String.IsNullOrEmpty(FullPath) Then Activate(FullPath)
End Sub

Private Sub Chart_NodeMenuWanted(Node As ChartNode, Location As Point)
	Try
		Dim Shown As ContextMenuStrip = MenuFor(Node)
		' Disposal is deferred through Later rather than done inside the Closed handler itself.
		AddHandler Shown.Closed, Sub() Later(Sub() Shown.Dispose())
		Shown.Show(Chart, Location)
	Catch ex As Exception

	End Try
End Sub

''' <summary>
''' Builds the menu in separated groups: start-point verbs, an open verb by kind, copy verbs, page
''' editing and project inclusion, search, host upload items, and finally the site toggle. A node
''' with no info gets only search, upload items and the toggle.
''' </summary>
Public Function MenuFor(Node As ChartNode) As ContextMenuStrip
	Dim Shown As New ContextMenuStrip
	Dim Info As NodeInfo = InfoOf(Node)
	If Info IsNot Nothing Then
		Dim Path As String = Info.Path
		If Model IsNot Nothing AndAlso Chart IsNot Nothing Then

			' While a start point is set, the first root offers a return to the top. Otherwise
			' non-file nodes offer Start Here, and roots offer it only when the chart has two or
			' more roots.
			If Started <> "" AndAlso Chart.Roots.Count > 0 AndAlso Node Is Chart.Roots(0) Then
				Shown.Items.Add(ItemMenu.Verb("Start at Top", Sub() StartAtTop(), True, "Show the whole site again, from the top."))
			ElseIf Info.Kind <> NodeKind.File AndAlso (Info.Kind <> NodeKind.Root OrElse Chart.Roots.Count >= 2) Then
				Shown.Items.Add(ItemMenu.Verb("Start Here", Sub() StartAt(Node), True, "Make this the top of the chart, with nothing above it shown."))
			End If
			If Shown.Items.Count > 0 Then Shown.Items.Add(New ToolStripSeparator)
		End If
		' A root opens as a page only when its folder holds Default.aspx.
		Dim Opens As Boolean = Info.Kind = NodeKind.Root AndAlso File.Exists(System.IO.Path.Combine(Path, "Default.aspx"))
		Select Case Info.Kind
			Case NodeKind.Page
				Shown.Items.Add(ItemMenu.Verb("Open Page", Sub() Activate(Path), True, "Read and edit this page in the View."))
				Shown.Items.Add(InternetVerbs.PageVerb(Path, Chart, AddressOf Activate))
			Case NodeKind.Root
				If Opens Then
					Shown.Items.Add(ItemMenu.Verb("Open Page", Sub() Activate(Path), True, "Read and edit this page in the View."))
					Shown.Items.Add(InternetVerbs.PageVerb(Path, Chart, AddressOf Activate))
				End If
			Case NodeKind.File
				Shown.Items.Add(ItemMenu.Verb("Open", Sub() Activate(Path), True, ""))
			Case NodeKind.Folder
				Shown.Items.Add(ItemMenu.Verb("Open Folder", Sub() Activate(Path), True, "List this folder's files in the View."))
		End Select
		' A separator is added only after a non-separator item, so no two separators sit together.
		If Shown.Items.Count > 0 AndAlso Not TypeOf Shown.Items(Shown.Items.Count - 1) Is ToolStripSeparator Then Shown.Items.Add(New ToolStripSeparator)
		Shown.Items.Add(ItemMenu.Verb("Copy", Sub() ItemMenu.Hold(New String() {Path}, False), True, "Copy this to the clipboard, to be pasted into a folder."))
		Shown.Items.Add(ItemMenu.Verb("Copy as Path", Sub() ItemMenu.CopyAsPath(New String() {Path}), True, "Copy where this is, in quotes, to the clipboard as text."))
		Shown.Items.Add(New ToolStripSeparator)
		If TakesPages(Model, Path) AndAlso Info.Kind <> NodeKind.Folder Then
			Shown.Items.Add(ItemMenu.Verb(NewPageWords, Sub() NewChildPage(Path), True, "Make a new, empty page beneath this one."))
		End If
		If Info.Kind = NodeKind.Page OrElse Opens Then
			If Model IsNot Nothing Then
				Shown.Items.Add(ItemMenu.Verb(TitleWords, Sub() ChangeTitle(Path), True, TitleTip))
				' Earlier and Later are offered only for pages with a parent, which matches the
				' rule ReorderAt applies to dragging.
				If Model.ParentPageOf(Path) <> "" Then
					Shown.Items.Add(ItemMenu.Verb(EarlierWords, Sub() MovePage(Node, False), True, MoveTip))
					Shown.Items.Add(ItemMenu.Verb(LaterWords, Sub() MovePage(Node, True), True, MoveTip))
				End If
			End If
		End If
		If Info.Kind <> NodeKind.Root AndAlso Model IsNot Nothing Then
			' The label and tip follow the current state, and the action asks for the opposite
			' state.
			Dim Includes As Boolean = Model.IsIncluded(Path)
			Shown.Items.Add(ItemMenu.Verb(If(Includes, "Exclude from Project", "Include in Project"), Sub() Including(Node, Not Includes), True, If(Includes, "Take this out of the web project; the file stays where it is.", "Put this into the web project, so the site builds and publishes it.")))
		End If
		If Info.Kind = NodeKind.Page AndAlso Model IsNot Nothing AndAlso ItemMenu.CanDelete({Path}) Then
			Shown.Items.Add(ItemMenu.Verb(DeleteWords, Sub() DeletePage(Path), True, DeleteTip))
		End If
		If Shown.Items.Count > 0 AndAlso Not TypeOf Shown.Items(Shown.Items.Count - 1) Is ToolStripSeparator Then Shown.Items.Add(New ToolStripSeparator)
	End If

	Shown.Items.Add(ItemMenu.Verb("Search", Sub() OpenSearch(), True, SearchTip))
	Shown.Items.Add(New ToolStripSeparator)

	' Only pages and roots pass their path; any other node passes "". HasPagesUnder is evaluated
	' only when the path is non-empty, which implies Model exists.
	Dim Page As String = If(Info IsNot Nothing AndAlso (Info.Kind = NodeKind.Page OrElse Info.Kind = NodeKind.Root) AndAlso Model IsNot Nothing, Info.Path, "")
	For Each Piece As ToolStripItem In HostUploadVerbs.SiteItems(_Site, Chart, Page, Page <> "" AndAlso Model.HasPagesUnder(Page), AddressOf Activate)
		Shown.Items.Add(Piece)
	Next

	' The site toggle appears only on the menu for a blank spot.
	If Info Is Nothing Then Shown.Items.Add(Websites.ToggleVerb(_Site, Sub() Activate(_Site)))
	Return Shown
End Function

''' <summary>
''' Walks the node tree depth-first. Each non-root node is dimmed when its path is excluded from the
''' project and undimmed when it is included.
''' </summary>
Private Sub Redimmed(Node As ChartNode, Model_ As WebSite_Basic)
	Dim Info As NodeInfo = InfoOf(Node)
	If Info Is Nothing Then Return
	If Info.Kind <> NodeKind.Root Then Chart.SetDim(Node, Not Model_.IsIncluded(Info.Path))
	If Node.Children Is Nothing Then Return
	For Each Child As ChartNode In Node.Children
		Redimmed(Child, Model_)
	Next
End Sub

Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
	MyBase.Declare_Commands(Declared)
	' Each command is offered only when Is_Site accepts the selection.
	LauncherCommands.Add_To(Declared, AddressOf Is_Site)
	InternetVerbs.Add_Site_Command(Declared, Nothing, AddressOf Is_Site)
	Add_VisualStudio_Command(Declared, AddressOf Is_Site)
	Websites.Add_Toggle_Command(Declared, AddressOf Is_Site)
End Sub

Private Shared Function Is_Site(S As Menu_Selection) As Boolean
	If Not S.Single_ Then Return False
	' Only a single selection can qualify. The answer is looked up under a fixed key through
	' S.Known, with Websites.IsWebsite on the first item supplying it.
	Return S.Known(Of Boolean)("Document_Website.Site", Function() Websites.IsWebsite(S.First))
End Function

'To open the site's Visual Studio solution, or its project.
Private Shared Sub Add_VisualStudio_Command(Declared As Menu_Commands, Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)
	' With no Where given, the command is always available.
	Declared.Document_Commands.Add_With("Open in Visual Studio",
		Sub(S As Menu_Selection) OpenInVisualStudio(S.First, S.Owner),
		Function(S As Menu_Selection) Where Is Nothing OrElse Where(S)).Tip = "Open the site's solution, or its project, in Visual Studio."
End Sub

'Shared with the site's own menu.
Public Shared Sub OpenInVisualStudio(ByVal Site As String, ByVal Owner As Control)
	If String.IsNullOrEmpty(Site) Then
		Return
	End If
	' An empty result means success; any other text is shown to the user, titled with the folder's
	' name.
	Dim Failed As String = VisualStudio.Open(Websites.OpenedBy(Site), Owner)
	If Failed <> "" Then
		SuperMessages.MsgBox(Failed, Path.GetFileName(Site), MessageBoxButtons.OK, MessageBoxIcon.Information)
	End If
End Sub

Public Overrides Function Badge(Side As Integer) As Image
	Return Artwork.Sized(Artwork.ForWebsite(), Side, Badges)
End Function

'A website folder shows its own favicon, if it has one.
Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
	' Non-folders and folders this document does not claim get the shell's picture. A claimed
	' folder gets its favicon.ico at the requested size. A missing icon, a failed load or an
	' exception falls back to the website badge.
	If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing
	Try
		If Not Directory.Exists(FullPath) OrElse Not ClaimsFolder(FullPath) Then Return FileItem.ShellPicture(FullPath, Side, OrIcon)
		Dim Icon As String = Path.Combine(FullPath, "favicon.ico")
		If File.Exists(Icon) Then
			' The key includes the size and the last-write ticks, so a resized request or a
			' changed favicon misses the old entry.
			Dim Key As String = Icon & "|" & CStr(Side) & "|" & CStr(File.GetLastWriteTimeUtc(Icon).Ticks)
			Dim Ready As Image = Nothing
			' Only the dictionary accesses are locked; the image is loaded outside the lock. Two
			' callers can therefore load the same key, and the later store wins.
			SyncLock Favicons
				If Favicons.TryGetValue(Key, Ready) Then Return Ready
			End SyncLock
			Ready = FolderIcons.Pictured(Icon, Side)
			If Ready IsNot Nothing Then
				SyncLock Favicons
					' The cache is emptied whenever it has more than 64 entries before a store, so
					' it holds at most 65 entries.
					If Favicons.Count > 64 Then Favicons.Clear()
					Favicons(Key) = Ready
				End SyncLock
				Return Ready
			End If
		End If
	Catch ex As Exception

	End Try
	Return Badge(Side)
End Function

Public Overrides Sub Describing(ByVal Sheet As PropertySheet, ByVal Items As IList(Of FileItem))
	MyBase.Describing(Sheet, Items)
	' The Website group is added only for exactly one existing folder that is not a shell item and
	' is recognized as a website.
	If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 Then Return
	Try
		If Items(0) Is Nothing OrElse Items(0).IsShellItem OrElse Not Directory.Exists(Items(0).FullName) Then Return
		If Not Websites.IsWebsite(Items(0).FullName) Then Return
		Dim g As PropertyGroup = Sheet.GroupNamed("Website")
		Dim Project As String = Websites.ProjectIn(Items(0).FullName)
		Dim Solution As String = Websites.SolutionIn(Items(0).FullName)
		If Project <> "" Then g.Add("Project", Path.GetFileName(Project))
		If Solution <> "" Then g.Add("Solution", Path.GetFileName(Solution))
		' Reports whether the folder's mark reads "Website"; any other mark is credited to the web
		' project.
		g.Add("Known by", If(Websites.Marked(Items(0).FullName) = "Website", "The mark on the folder", "Its web project"))
		DescribeHost(Sheet, Items(0).FullName)
	Catch ex As Exception

	End Try
End Sub

Public Shared Property Validating As Func(Of HostAccount, Task(Of String))
	Get
		Return _Validating
	End Get
	Set(value As Func(Of HostAccount, Task(Of String)))
		_Validating = value
	End Set
End Property

'Shows the site's host account, and keeps what is changed in it.
Private Shared Sub DescribeHost(ByVal Sheet As PropertySheet, ByVal Site As String)
	' Each field's edits go to the matching Replace method on a single HostEdits object, which is
	' bound to this site.
	Dim g As PropertyGroup = Sheet.GroupNamed("Host")
	g.StartsOpen = True
	Dim Account As HostAccount = HostAccount.Of_(Site)
	' The validation result is posted back here. With no context, the row is set on whatever
	' thread the result comes on.
	Dim Edits As New HostEdits With {.Site = Site, .Context = SynchronizationContext.Current}
	' Write points back at the same object, so it writes changes through itself.
	Edits.Write = AddressOf Edits.WriteThrough
	g.AddText("Server", Account.Server, AddressOf Edits.ReplaceServer, True).Hint = "https://host.example.net:8172/msdeploy.axd?site=name"
	g.AddText("Site name", Account.SiteName, AddressOf Edits.ReplaceSiteName, True)
	g.AddText("User name", Account.UserName, AddressOf Edits.ReplaceUserName, True)
	g.AddText("Password", Account.Password, AddressOf Edits.ReplacePassword, True).Secret = True
	g.AddTick("Save password", Account.SavePassword, AddressOf Edits.ReplaceSavePassword)
	g.AddText("Destination URL", Account.DestinationUrl, AddressOf Edits.ReplaceDestinationUrl, True)
	g.AddTick("Open it when an upload is done", Account.OpenAfter, AddressOf Edits.ReplaceOpenAfter)
	' The row is kept so the validation result can be shown in it.
	Edits.ResultRow = g.AddPress("Connection", "Validate", AddressOf Edits.Validate)
End Sub

''' <summary>
''' Carries a chart node's path and kind, which are fixed once it is made, plus a changeable Wants
''' string that starts empty.
''' </summary>
Private NotInheritable Class NodeInfo
	Public ReadOnly Path As String
	Public ReadOnly Kind As NodeKind
	Public Wants As String = ""

	Public Sub New(NewPath As String, NewKind As NodeKind)
		Path = NewPath
		Kind = NewKind
	End Sub
End Class

''' <summary>
''' Holds a model and a start path with two node lists. Both lists begin empty and cannot be swapped
''' for other lists.
''' </summary>
Private NotInheritable Class Rebuilt
	Public Model As WebSite_Basic
	Public Start As String = ""
	Public ReadOnly Roots As New List(Of ChartNode)
	Public ReadOnly Chain As New List(Of ChartNode)
End Class

Public Async Function SortBy(Which As WebSite_Basic.SiteSorts) As Task
	' Does nothing without a model, or when the sort is unchanged.
	If Model Is Nothing OrElse Model.Shows = Which Then Return
	Model.Shows = Which
	Try
		Dim Settings As New Folder_Settings(Model.Root)
		' Site sort is stored as an empty string and any other sort by its enum name. A failed
		' save is ignored, and the new sort still applies and is reread.
		Settings.SetSiteSort(If(Which = WebSite_Basic.SiteSorts.Site, "", Which.ToString()))
		Settings.Save()
	Catch ex As Exception

	End Try
	Await Reread()
End Function

End Class
