Imports FenreVel

Partial Public Class Document_Website
    Inherits Document_Base

    ' The site's folders, the folder layer, made the first time it is shown.
    ' The layer the site shows as.
    ' The folders open in the tree, relative to the site, kept in the site's settings.

    ' The site's colors slideout and its panel.

    ' Tree's folder commands.

    ' The function that, handed a wording and a title, asks the person to confirm. Its answer is whether they did.

    Private Shared Function ChildrenOf(Model_ As WebSite_Basic, Info As NodeInfo) As List(Of ChartNode)
        ' Every call is counted, across all windows, even one that returns an empty list.
        Threading.Interlocked.Increment(FillsMade)
        Dim _List As New List(Of ChartNode)
        If Model_ Is Nothing OrElse Info Is Nothing Then Return _List

        ' AndAlso binds before OrElse, so any folder, or a page whose own folder is named Design,
        ' lists every entry under it, files included. Every other page lists only the pages shown
        ' beneath it.
        If Info.Kind = NodeKind.Folder OrElse Info.Kind = NodeKind.Page AndAlso String.Equals(IO.Path.GetFileName(Info.Path), "Design", StringComparison.OrdinalIgnoreCase) Then
            For Each Item As String In Model_.EntriesUnder(Info.Path)
                If IO.Directory.Exists(Item) Then
                    _List.Add(If(Model_.IsPage(Item), PageNode(Model_, Item), FolderNode(Model_, Item)))
                Else
                    _List.Add(New ChartNode(IO.Path.GetFileName(Item), DocumentFaces.GetIcon(New IO.FileInfo(Item), PictureSide, "")) With {
                              .Tag = New NodeInfo(Item, NodeKind.File),
                              .[Dim] = Not Model_.IsIncluded(Item),
                              .Tip = Model_.RelativeTo(Item)})
                End If
            Next
        Else
            ' The pages underneath this one.
            For Each Page In Model_.PagesShown(Info.Path)
                _List.Add(PageNode(Model_, Page))
            Next
        End If
        Return _List
    End Function

    ' The node of a page on the chart.
    Private Shared Function PageNode(Model_ As WebSite_Basic, Page As String) As ChartNode
        ' A page with pages under it gets the site picture and is marked as having children.
        Dim _Open As Boolean = Model_.HasPagesUnder(Page)
        Dim Side As Image = If(_Open, Artwork.Sized(Artwork.ForWebsite(), PictureSide, SectionFaces),
                                      Artwork.Sized(Artwork.ForWebPage(), PictureSide, PageFaces))
        Dim Info As New NodeInfo(Page, NodeKind.Page)
        ' The page's own thumbnail, when it has one: shown instead of the standard picture once it is kept,
        ' otherwise wanted.
        Dim Thumb As String = Model_.ThumbnailOf(Page)
        If Thumb <> "" Then
            Dim Pic As Image = PageThumbnails.Kept(Thumb, PictureSide)
            If Pic IsNot Nothing Then
                Side = Pic
            Else
                Info.Wants = Thumb
            End If
        End If
        Return New ChartNode(Model_.TitleOf(Page), Side) With {
            .Tag = Info,
            .HasChildren = _Open,
            .Muted = Not Model_.IsPublished(Page),
            .[Dim] = Not Model_.IsIncluded(Page),
            .Tip = Model_.RelativeTo(Page)
        }
    End Function

    ' The node of a folder on the chart.
    Private Shared Function FolderNode(Model_ As WebSite_Basic, Folder As String) As ChartNode
        Return New ChartNode(IO.Path.GetFileName(Folder), DocumentFaces.Quick(New IO.DirectoryInfo(Folder), PictureSide, "")) With {
            .Tag = New NodeInfo(Folder, NodeKind.Folder),
            .HasChildren = True,
            .[Dim] = Not Model_.IsIncluded(Folder),
            .Tip = Model_.RelativeTo(Folder)
        }
    End Function

    Private Shared Function SamePath(A As String, B As String) As Boolean
        If A Is Nothing OrElse B Is Nothing Then Return False
        ' Trailing separators are ignored and case does not count, so "C:\Site\" matches
        ' "c:\site". Nothing never matches, not even Nothing.
        Return String.Equals(A.TrimEnd(IO.Path.DirectorySeparatorChar), B.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
    End Function

    ' The node on the chart whose folder, or page, this is, or nothing.
    Public Function NodeOf(FullPath As String) As ChartNode
        If Chart Is Nothing OrElse String.IsNullOrEmpty(FullPath) Then Return Nothing

        ' Only nodes in rows now on the chart are searched, so a page in a closed branch gives
        ' Nothing.
        For Row = 0 To Chart.RowCount - 1
            For Each Item As ChartNode In Chart.RowNodes(Row)
                If SamePath(InfoOf(Item)?.Path, FullPath) Then Return Item
            Next
        Next
        Return Nothing
    End Function

    Private Function ChartLine() As String
        If Chart Is Nothing OrElse Model Is Nothing Then Return ""

        Dim Parts As New List(Of String)
        ' The folders along the chart's open chain, made relative to the site.
        For Each Item As ChartNode In Chart.OpenChain
            Dim Info As NodeInfo = InfoOf(Item)
            If Info Is Nothing Then Continue For

            ' The first part is the name of the chart's top node. When the chart started at a
            ' page, the first part is instead that page relative to the site, marked with ">".
            ' Every later part is relative to the site, and the parts are joined by "|".
            If Parts.Count > 0 Then
                Parts.Add(Model.RelativeTo(Info.Path))
            ElseIf Started <> "" Then
                Parts.Add(">" & Model.RelativeTo(Info.Path))
            Else
                Parts.Add(IO.Path.GetFileName(Info.Path))
            End If
        Next
        ' Nothing open on the chart: keep where it started.
        If Parts.Count = 0 AndAlso Started <> "" Then Parts.Add(">" & Model.RelativeTo(Started))
        Return String.Join("|", Parts)
    End Function

    Private Sub Remember()
        If Model Is Nothing Then Return

        Dim _Line As String = ChartLine()
        ' Writing only on a change.
        If _Line = Written Then Return

        ' Written is set before the save, so a save that throws is not tried again until the line
        ' changes.
        Written = _Line
        Try
            Dim _Settings As New Folder_Settings(Model.Root)
            _Settings.SetChart(_Line)
            _Settings.Save()
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function Posture() As String
        Dim _Where As String = ChartLine()
        Dim OnIt As String = If(Chart IsNot Nothing, If(InfoOf(Chart.Selected)?.Path, ""), "")
        If _Where = "" AndAlso OnIt = "" Then Return ""

        ' The open chain comes first, then a line feed, then the selected path. Restore splits on
        ' that first line feed.
        Return _Where & If(OnIt = "", "", vbLf & OnIt)
    End Function

    Public Overrides Sub Restore(Where As String, Said As String)
        Said = If(Said, "")
        ' Only the first line feed splits, so everything after it is kept whole as the selected
        ' path.
        Dim BreakAt As Integer = Said.IndexOf(ControlChars.Lf)
        Restoring = If(BreakAt < 0, Said, Said.Substring(0, BreakAt))
        RestoringSelected = If(BreakAt < 0, "", Said.Substring(BreakAt + 1))
        ' Until there are a model and a chart, the two are only left in Restoring and
        ' RestoringSelected. When both exist, the fields are cleared and Stood works from the
        ' local copies.
        If Model IsNot Nothing AndAlso Chart IsNot Nothing Then
            Dim Chain As String = Restoring
            Dim Picked As String = RestoringSelected
            Restoring = Nothing
            RestoringSelected = ""
            Stood(Opening, Chain, Picked)
        End If
    End Sub

    ' The menu of layers the View button drops: the organization, or the folders.
    Public Function ViewMenu() As ContextMenuStrip
        Dim Menu As New ContextMenuStrip
        Dim OrganizationItem As ToolStripMenuItem = ItemMenu.Verb("Organization", Sub() ShowAs(SiteView.Organization), True,
                "The site's pages by their titles, each beneath the page it belongs to.")
        OrganizationItem.Checked = (Shown = SiteView.Organization)
        Menu.Items.Add(OrganizationItem)
        Dim FolderItem As ToolStripMenuItem = ItemMenu.Verb("Folder", Sub() ShowAs(SiteView.Folder), True,
                "The site's folders by their names, the ones that only group pages among them.")
        FolderItem.Checked = (Shown = SiteView.Folder)
        Menu.Items.Add(FolderItem)
        Menu.Items.Add(New ToolStripSeparator)
        ' The site's own properties, its Host account among them.
        Menu.Items.Add(ItemMenu.Verb("Properties", Sub() ShowSiteProperties(), True,
                "The site's own properties, its Host account among them, in the Properties slide-out."))

        Dim HasColors As Boolean = SiteColors.FileOf(_Site) <> ""
        Dim ColorsItem As ToolStripMenuItem = ItemMenu.Verb("Colors", Sub() ToggleColors(), HasColors,
                If(HasColors, "The site's colors: a color wheel, the palette, and which shade each color of the site follows, kept in its colors file as you change them.",
                   "This site has no colors file (Design\Styles\*SiteColors.css) to work on."))
        ColorsItem.Checked = ColorsOut()
        Menu.Items.Add(ColorsItem)

        Menu.Items.Add(ItemMenu.Verb("File Explorer", Sub() OpenInFileExplorer(), True,
                "Open the site's folder in Windows' File Explorer."))
        Menu.Items.Add(ItemMenu.Verb("Visual Studio", Sub() OpenInVisualStudio(_Site, Chart), True,
                "Open the site's solution, or its project, in Visual Studio."))

        Menu.Items.Add(ItemMenu.Verb("Hosted", Sub() InternetVerbs.Go(_Site, _Site, Chart, AddressOf Activate), True,
                "Open this site on the Internet, at the address it is hosted at."))
        Return Menu
    End Function

    ' Whether the site's colors slideout is out.
    Friend Function ColorsOut() As Boolean
        ' A slideout that is collapsed, hidden or disposed counts as not out.
        Return ColorSlideout IsNot Nothing AndAlso Not ColorSlideout.IsDisposed AndAlso
               ColorSlideout.Visible AndAlso ColorSlideout.OpenIndices.Contains(0)
    End Function

    Friend ReadOnly Property ColorPanelShown As ColorPanel
        Get
            Return ColorsPanel
        End Get
    End Property

    ' The colors slideout, opened on the site's own colors file. Closed, it is collapsed rather than thrown away.
    Friend Sub ToggleColors()
        Dim ColorsFile As String = SiteColors.FileOf(_Site)
        If ColorsFile = "" OrElse Ground Is Nothing Then Return

        Try
            If ColorsOut() Then
                ColorSlideout.Collapse()
                Return
            End If

            ' The slideout and its panel are made once and stay in the surface. Each later showing
            ' opens the colors file again.
            If ColorSlideout Is Nothing Then
                ColorsPanel = New ColorPanel With {.Dock = DockStyle.Fill}
                ColorSlideout = New SlideBox With {
                    .Edge = SlideBox.Edges.Right, .Dock = DockStyle.Right, .PanelExtent = 380,
                    .AccessibleName = "Colors"}
                ColorSlideout.AddPanel("Colors", False).Controls.Add(ColorsPanel)
                Ground.Controls.Add(ColorSlideout)
            End If

            ColorsPanel.Open(ColorsFile)
            ColorSlideout.Visible = True
            If Not ColorSlideout.OpenIndices.Contains(0) Then ColorSlideout.OpenOnly({0})

        Catch ex As Exception
        End Try
    End Sub

    Public Shared Property Exploring As Action(Of String)

    ' To show the site's own properties, the site's Host account among them, in their slide-out.
    Public Sub ShowSiteProperties()
        ' The chart's selection is taken off first.
        SelectSite()
        Try
            Frame.OpenProperties()
        Catch ex As Exception
        End Try
    End Sub

    ' The chart's selection taken off, so that the site itself is the subject.
    Private Sub SelectSite()
        Try
            If Chart IsNot Nothing AndAlso Not Chart.IsDisposed Then Chart.Selected = Nothing
            ' In the folder layer with a tree, the tree's selection stands and nothing is raised
            ' here.
            If Tree IsNot Nothing AndAlso Shown = SiteView.Folder Then Return

            ' Stopping the timer first keeps a pending tick from raising the selection a second
            ' time.
            Settle.Stop()
            RaiseSelectionChanged()
        Catch ex As Exception
        End Try
    End Sub

    ' Open the site's own folder in File Explorer.
    Private Sub OpenInFileExplorer()
        Try
            If _Site <> "" AndAlso IO.Directory.Exists(_Site) Then Exploring.Invoke(_Site)
        Catch ex As Exception
        End Try
    End Sub

    ' The menu of how the site's pages are ordered.
    Public Function SortMenu() As ContextMenuStrip
        Dim Menu As New ContextMenuStrip
        ' With no model the site's own order is shown as chosen.
        Dim Sorted As WebSite_Basic.SiteSorts = If(Model Is Nothing, WebSite_Basic.SiteSorts.Site, Model.Shows)
        Dim Ordered As Boolean = Model IsNot Nothing AndAlso Shown = SiteView.Organization
        Dim AddSort As Action(Of String, WebSite_Basic.SiteSorts, String) =
            Sub(Words As String, By As WebSite_Basic.SiteSorts, Tip As String)
                Dim Item As ToolStripMenuItem = ItemMenu.Verb(Words, Sub() SortBy(By), True, Tip)
                ' A sort is ticked only in the organization layer, and only with a model.
                Item.Checked = Ordered AndAlso Sorted = By
                Menu.Items.Add(Item)
            End Sub
        AddSort("Site Order", WebSite_Basic.SiteSorts.Site, "The order the site itself gives each page's pages, which is what its visitors see.")
        AddSort("Title", WebSite_Basic.SiteSorts.Title, "By what each page is called.")
        AddSort("Name", WebSite_Basic.SiteSorts.Name, "By the name of each page's folder.")
        AddSort("Date", WebSite_Basic.SiteSorts.Date, "By the latest of each page's Posted, Occurred and Updated dates. Pages that say none come first, by name.")
        Return Menu
    End Function

    ' The View and Sort buttons drop their menus under themselves.
    Private Sub ShowViewMenu(sender As Object, e As EventArgs)
        Dropped(ViewMenu(), cmd_View)
    End Sub

    Private Sub ShowSortMenu(sender As Object, e As EventArgs)
        Dropped(SortMenu(), cmd_Sort)
    End Sub

    Private Sub Dropped(Menu As ContextMenuStrip, Under As ToolStripItem)
        ' Disposal goes through Later so the menu is not disposed from inside its own Closed event.
        AddHandler Menu.Closed, Sub() Later(Sub() Menu.Dispose())
        Menu.Show(Bar, New Point(Under.Bounds.Left, Under.Bounds.Bottom))
    End Sub

    ' The way the pages of the chart are ordered.
    Public ReadOnly Property SortedBy As WebSite_Basic.SiteSorts
        Get
            Return If(Model Is Nothing, WebSite_Basic.SiteSorts.Site, Model.Shows)
        End Get
    End Property

    ' The layer the site shows as.
    Public ReadOnly Property ShownAs As SiteView
        Get
            Return Shown
        End Get
    End Property

    ' The site's folders, the folder layer.
    Public Function FolderTree() As SiteFolders
        Return Tree
    End Function

    ' Showing the site as a chosen layer, from a menu of layers.
    Public Sub ShowAs(Wanted As SiteView)
        Switched(Wanted, ByThePerson:=True)
    End Sub

    ' Showing the site as a chosen layer.
    Private Sub Switched(Wanted As SiteView, ByThePerson As Boolean)
        ' Asking again for the layer already shown does nothing. The one exception is Folder
        ' before its tree is made. The folder layer needs a model.
        If Chart Is Nothing OrElse Chart.IsDisposed OrElse Ground Is Nothing OrElse
           (Wanted = Shown AndAlso (Wanted = SiteView.Organization OrElse Tree IsNot Nothing)) OrElse
           Wanted = SiteView.Folder AndAlso Model Is Nothing Then Return

        ' The folder at the point before, read off this layer as it is.
        Dim Asking As String = If(ByThePerson, SelectedFolder(), "")
        Shown = Wanted

        If Wanted = SiteView.Folder Then
            If Tree Is Nothing Then MakeTree()
            Chart.Visible = False
            Tree.Visible = True
            TreeAt = Asking
            ListTree()
        Else
            If Tree IsNot Nothing Then Tree.Visible = False
            Chart.Visible = True
            ShownInChart(Asking)
        End If

        ' Only a switch the person makes is written to the site's settings.
        If ByThePerson Then RememberView()
        ' The timer is restarted, not just started, so the selection is raised once after the
        ' switch.
        Settle.Stop()
        Settle.Start()
    End Sub

    ' The folder at the point of a layer, a folder and a page as themselves, a file as its folder.
    Private Function SelectedFolder() As String
        Try
            If Shown = SiteView.Folder Then Return If(Tree Is Nothing, "", Tree.Chosen)

            Dim Info As NodeInfo = If(Chart Is Nothing, Nothing, InfoOf(Chart.Selected))
            If Info Is Nothing Then Return ""
            ' A file stands for the folder it lies in.
            Return If(Info.Kind = NodeKind.File, IO.Path.GetDirectoryName(Info.Path), Info.Path)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub MakeTree()
        Tree = New SiteFolders With {
            .Dock = DockStyle.Fill, .Visible = False, .BackColor = SystemColors.Window, .ForeColor = SystemColors.WindowText}
        Tree.Parts = If(Model Is Nothing, Nothing, Model.Roots().ToList)
        Tree.Opener = AddressOf OpenedInTree
        Tree.Extra_Commands = TreeCommands()
        Tree.Point(_Site)
        If Model IsNot Nothing AndAlso TreeLine <> "" Then
            Dim SiteModel As WebSite_Basic = Model
            ' Each "|"-separated part is taken relative to the site's root. Empty parts are
            ' dropped.
            Tree.OpenFolders = TreeLine.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(One) IO.Path.Combine(SiteModel.Root, One)).ToList
        End If
        AddHandler Tree.SelectionChanged, AddressOf Tree_SelectionChanged
        AddHandler Tree.ViewChanged, AddressOf Tree_ViewChanged
        ' First in the surface, so that it is laid out before the chart's own slideout's.
        Ground.Controls.Add(Tree)
        Ground.Controls.SetChildIndex(Tree, 0)
    End Sub

    Private Sub DropTree()
        Dim Folders As SiteFolders = Tree
        ' Tree is cleared before its handlers are removed and it is disposed, so nothing here
        ' reaches a tree being thrown away.
        Tree = Nothing
        TreeAt = ""
        If Folders Is Nothing Then Return

        Try
            RemoveHandler Folders.SelectionChanged, AddressOf Tree_SelectionChanged
            RemoveHandler Folders.ViewChanged, AddressOf Tree_ViewChanged
            If Ground IsNot Nothing Then Ground.Controls.Remove(Folders)
            Folders.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ListTree()
        Try
            If Tree Is Nothing OrElse Shown <> SiteView.Folder Then Return

            ' Filling waits until the surface has a parent. On that early return TreeAt is kept,
            ' so the next call still reveals it.
            If Tree.Pending Then
                If Ground Is Nothing OrElse Ground.Parent Is Nothing Then Return

                Tree.EnsureFilled()
            End If

            If TreeAt <> "" Then
                Dim At As String = TreeAt
                ' TreeAt is cleared before Reveal, so each asked-for folder is revealed once.
                TreeAt = ""
                Tree.Reveal(At)
                RememberTree()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' A folder was selected in the tree: the selection is raised once it settles.
    Private Sub Tree_SelectionChanged()
        Settle.Stop()
        Settle.Start()
    End Sub

    ' The folders open in the tree changed, and are kept.
    Private Sub Tree_ViewChanged(sender As Object, e As EventArgs)
        RememberTree()
    End Sub

    ' Double click: a page is activated, a folder with folders under it is opened within the tree, and any
    ' other is activated.
    Private Function OpenedInTree(One As FileItem) As Task(Of Boolean)
        Try
            If One Is Nothing OrElse One.IsShellItem OrElse Tree Is Nothing Then Return Task.FromResult(False)

            Dim _Path As String = One.FullName
            If Model IsNot Nothing AndAlso Model.IsPage(_Path) Then
                Activate(_Path)
            ElseIf Tree.HasFolders(_Path) Then
                ' The tree is held in a local, so the later open acts on this tree even after Tree
                ' is dropped or replaced.
                Dim Folders As SiteFolders = Tree
                Later(Sub() Folders.Expand(_Path, True))
            Else
                Activate(_Path)
            End If
        Catch ex As Exception
        End Try
        ' True is returned even when activating or opening threw. False only for no item, a shell
        ' item, or no tree.
        Return Task.FromResult(True)
    End Function

    Private Function TreeCommands() As Menu_Commands
        Dim M As New Menu_Commands
        ' A new page is made only in a folder that may hold a page.
        M.Document_Commands.Add_With(NewPageWords, Sub(S As Menu_Selection) NewChildPage(S.First, Nothing),
                                     Function(S As Menu_Selection) S.Single_ AndAlso TakesPages(Model, S.First)
                                     ).Tip = "Make a new, empty page in this folder."
        ' A page's title changes; its folder, which is its address, stays.
        M.Document_Commands.Add_With(TitleWords, Sub(S As Menu_Selection) ChangeTitle(S.First, Nothing),
                                     Function(S As Menu_Selection) S.Single_ AndAlso Model IsNot Nothing AndAlso Model.IsPage(S.First)
                                     ).Tip = TitleTip
        Return M
    End Function

    ' The nearest folder, going up, that is one of the site's roots, a page, or lies in Design.
    Private Shared Function NearestBox(Model_ As WebSite_Basic, Folder As String) As String
        Try
            ' At most 41 steps up. The search ends with "" once the folder leaves the site and
            ' RelativeTo gives "", or at a drive root, where GetDirectoryName gives Nothing.
            For Counting = 0 To 40
                If String.IsNullOrEmpty(Folder) Then Return ""

                Dim _Relative As String = Model_.RelativeTo(Folder)
                If _Relative = "" Then Return ""

                If IO.Directory.Exists(Folder) AndAlso
                   (Model_.Roots.Any(Function(Root) String.Equals(Folder, Root, StringComparison.OrdinalIgnoreCase)) OrElse
                    Model_.IsPage(Folder) OrElse LiesInDesign(Model_, _Relative)) Then Return Folder

                Folder = IO.Path.GetDirectoryName(Folder)
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Sub RememberView()
        If Model Is Nothing Then Return

        Try
            Dim _Settings As New Folder_Settings(Model.Root)
            _Settings.SetSiteView(If(Shown = SiteView.Folder, "Folder", ""))
            _Settings.Save()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RememberTree()
        If Model Is Nothing OrElse Tree Is Nothing Then Return

        Try
            Dim SiteModel As WebSite_Basic = Model
            ' Paths that give "" relative to the site are left out. Settings are written only when
            ' the line differs from the one kept.
            Dim Line As String = String.Join("|", Tree.OpenFolders.Select(Function(One) SiteModel.RelativeTo(One)).Where(Function(One) One <> ""))
            If Line = TreeLine Then Return

            TreeLine = Line
            Dim _Settings As New Folder_Settings(Model.Root)
            _Settings.SetSiteTree(Line)
            _Settings.Save()
        Catch ex As Exception
        End Try
    End Sub

    ' The words, a title, and what was had before, asked.
    Private Shared Function Asked_(Words As String, Title As String, Was As String) As String
        Return InputBox(Words, Title, Was)
    End Function

    ' Whether a folder is a place pages can be made in: a page can, and so can any folder of the site outside
    ' Design.
    Private Shared Function TakesPages(Model_ As WebSite_Basic, Folder As String) As Boolean
        Try
            If Model_ Is Nothing OrElse String.IsNullOrEmpty(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return False
            Dim _Relative As String = Model_.RelativeTo(Folder)
            If _Relative = "" Then Return False

            If Model_.IsPage(Folder) Then Return True
            ' A page inside Design still takes pages, because IsPage is tried first. Otherwise
            ' Design and anything under "Design\" are refused: "Design\Styles" gives False, while
            ' "Designs" gives True.
            Return Not (String.Equals(_Relative, "Design", StringComparison.OrdinalIgnoreCase) OrElse
                        _Relative.StartsWith("Design\", StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' The words and a title, asked Yes or No, No being the default.
    Private Shared Function Confirmed_(Words As String, Title As String) As Boolean
        ' No is the default, so Enter answers No.
        Return MessageBox.Show(Words, Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                               MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ' To delete a page and every page beneath it, asked first when there are pages beneath it.
    Public Sub DeletePage(Page As String)
        Dim SiteModel As WebSite_Basic = Model
        If SiteModel Is Nothing OrElse Making OrElse Chart Is Nothing OrElse Chart.IsDisposed OrElse
           Not SiteModel.IsPage(Page) OrElse Not ItemMenu.CanDelete({Page}) Then Return

        Dim Whole As Boolean = SiteModel.HasPagesUnder(Page)
        Dim What As String = "the page """ & SiteModel.TitleOf(Page) & """" & If(Whole, " and every page beneath it", "")
        ' The question is put only when there are pages beneath, ShellFiles.ForGoodAsked() is
        ' False and the page can go to the Recycle Bin. In every other case ItemMenu.Delete is
        ' reached without it.
        If Whole AndAlso
           Not ShellFiles.ForGoodAsked() AndAlso ShellFiles.AllRecyclable({Page}) AndAlso
           Not Confirming("Delete " & What & "?" & vbCrLf & vbCrLf & "They go to the Recycle Bin, and are taken out" &
                          " of the project.", SiteModel.Name) Then Return

        ' Where the page was: its parent page, or else its folder.
        Dim Back As String = SiteModel.ParentPageOf(Page)
        ' The trailing separator is trimmed so that GetDirectoryName gives the parent and not the
        ' page itself: "C:\Site\About\" gives "C:\Site". At a drive root GetDirectoryName gives
        ' Nothing, which becomes "".
        If Back = "" Then Back = If(IO.Path.GetDirectoryName(Page.TrimEnd(IO.Path.DirectorySeparatorChar)), "")
        ItemMenu.Delete({Page}, Chart, Sub() Deleted(SiteModel, Page, Back), Nothing, What, Nothing)
    End Sub

    Public ReadOnly Property StartsAt As String
        Get
            Return Started
        End Get
    End Property

    ' The chart's selection changed: a page, or a node with children that is not a file, is opened.
    Private Sub Chart_NodeSelected(Node As ChartNode)
        Dim Info As NodeInfo = InfoOf(Node)
        If Info IsNot Nothing AndAlso (Info.Kind = NodeKind.Page OrElse
                                       Node.HasChildren AndAlso Info.Kind <> NodeKind.File) AndAlso Not Node.IsOpen Then
            Chart.Open(Node)
            Remember()
        End If
        ' Every selection restarts the timer, so a quick run of selections raises the change once,
        ' after the last.
        Settle.Stop()
        Settle.Start()
    End Sub

    Private Sub Settle_Tick(sender As Object, e As EventArgs)
        Settle.Stop()
        RaiseSelectionChanged()
    End Sub

    Public Sub Pick(Node As ChartNode)
        If Chart Is Nothing OrElse Node Is Nothing Then Return

        ' The node is selected and then handled as if the person had chosen it.
        Chart.Selected = Node
        Chart_NodeSelected(Node)
    End Sub

    Public Sub Opened(Node As ChartNode)
        ' The time is taken even when the node carries no info.
        DoubleClickedAt = Stopwatch.GetTimestamp
        Dim Info As NodeInfo = InfoOf(Node)
        If Info Is Nothing OrElse Chart Is Nothing Then Return

        ' A node with children, a page or a folder opens on the chart; anything else is activated.
        If Node.HasChildren OrElse Info.Kind = NodeKind.Page OrElse Info.Kind = NodeKind.Folder Then
            Chart.Open(Node)
            Remember()
        Else
            Activate(Info.Path)
        End If
    End Sub

    Private Sub Activate(FullPath As String)
        Try
            Dim Item As New FileItem(FullPath)
            ' If the FileItem cannot be made, neither the time is taken nor Activated raised.
            ItemMadeAt = Stopwatch.GetTimestamp
            RaiseActivated(Item)
        Catch ex As Exception
        End Try
    End Sub
End Class
