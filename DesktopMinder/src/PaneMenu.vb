Imports FenreVel

''' <summary>
''' Builds the menu strip at the top of every pane: the pane's caption at its
''' left, an Up button, the Document, View and Sort menus, and the Delete and
''' Close buttons. The recycle bin pane gets a strip of its own with a Bin menu.
''' </summary>
Public NotInheritable Class PaneMenu
    ''' <summary>The name of the Up button.</summary>
    Public Const UpName As String = "Up"

    ''' <summary>The longest caption the bar shows in full; longer ones are
    ''' cut short with "..." and shown whole in the tooltip.</summary>
    Private Const LongestName As Integer = 22

    ''' <summary>
    ''' Only shared members are used, so no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The place shown in the pane's tooltip: its folder, or an
    ''' empty text when it has none or the folder is a shell place.</summary>
    Private Shared Function Shown(Folder As String) As String
        ' A missing folder or one starting with "::" yields an empty text, which makes the label
        ' fall back to its caption tip.
        If String.IsNullOrWhiteSpace(Folder) OrElse Folder.StartsWith("::") Then
            Return ""
        End If
        Return Folder
    End Function

    ''' <summary>Whether a folder is marked for watched shows, is set to the
    ''' Videos kind, or directly holds at least one video file.</summary>
    Public Shared Function HoldsFilms(FolderPath As String) As Boolean
        Try
            ' An empty or missing path gives False before any settings are read. Any exception,
            ' such as a denied listing, also gives False.
            If String.IsNullOrEmpty(FolderPath) OrElse Not IO.Directory.Exists(FolderPath) Then Return False
            If Document_Folder.WatchedOf(FolderPath) <> Document_Folder.WatchedShows.All Then Return True
            If String.Equals(New Folder_Settings(FolderPath).Kind, "Videos", StringComparison.OrdinalIgnoreCase) Then Return True
            ' Only files directly in the folder are listed, and Any stops at the first video
            ' found.
            Return IO.Directory.EnumerateFiles(FolderPath).Any(Function(Name) FileKinds.KindOf(Name, False) = FileKind.Videos)

        Catch MayIgnore As Exception
            Return False
        End Try
    End Function

    ''' <summary>Builds a pane's menu strip, docks it at the pane's top and
    ''' fills it: the caption, the Up button, the Document menu, View (icon
    ''' sizes, list and tree views, hidden files, extensions, watched shows,
    ''' refresh), Sort, a Torrents item in the downloads pane, the Close
    ''' button, Delete, and Close All when asked for.</summary>
    Public Shared Function Attach(Panel As SlidePanel, Viewer As FileViewer,
                                  Optional OnClose As Action = Nothing,
                                  Optional OnCloseAll As Action = Nothing) As MenuStrip
        Dim HiddenItem As ToolStripMenuItem
        Dim ExtensionsMenu As ToolStripMenuItem
        Dim FilmItem As ToolStripMenuItem
        Dim Bar As New WrappingMenuStrip With {
            .Dock = DockStyle.Top,
            .GripStyle = ToolStripGripStyle.Hidden,
            .BackColor = Color.Transparent,
            .Font = New Font("Segoe UI", 8.25),
            .Padding = New Padding(2, 1, 0, 1)}
        ' Layout is held until every item is in. ResumeLayout(False) does not lay out at once, so
        ' layout happens once the bar joins the panel.
        Bar.SuspendLayout()
        ' The tooltip and the tab tip share one delegate, so both read the folder at hover time
        ' rather than when the bar was built.
        Dim WhereTitle As Func(Of String) = Function() Shown(Viewer.FolderPath)
        Bar.Items.Add(NameLabel(Panel.Caption, WhereTitle))
        Panel.TabTipWanted = WhereTitle
        Bar.Items.Add(UpItem(Bar, Viewer))

        Dim FileStrip As ToolStripMenuItem = FileMenuFor(Viewer)
        Bar.Items.Add(FileStrip)
        Dim ViewMenu As New ToolStripMenuItem("View")
        AddChoice(ViewMenu, "Large Icons", PaneView.LargeIcons, Viewer)
        AddChoice(ViewMenu, "Medium Icons", PaneView.MediumIcons, Viewer)
        AddChoice(ViewMenu, "List", PaneView.List, Viewer)
        AddChoice(ViewMenu, "List Top", PaneView.ListTop, Viewer)
        If Viewer.Branches Then AddChoice(ViewMenu, "Tree", PaneView.Tree, Viewer)

        ViewMenu.DropDownItems.Add(New ToolStripSeparator)
        HiddenItem = New ToolStripMenuItem("Show Hidden") With {
            .CheckOnClick = True, .Checked = Viewer.ShowHidden}
        ' CheckOnClick flips Checked before Click is raised, so the handler reads the new state.
        AddHandler HiddenItem.Click, Sub() Viewer.ShowHidden = HiddenItem.Checked
        ViewMenu.DropDownItems.Add(HiddenItem)

        ExtensionsMenu = New ToolStripMenuItem("Extensions")
        For Each Choice As FileViewer.ExtensionChoice In
            {FileViewer.ExtensionChoice.UseDefault,
             FileViewer.ExtensionChoice.Always,
             FileViewer.ExtensionChoice.Never}
            ' The tag holds the choice's number so MarkCurrent can compare it with CInt of the
            ' viewer's current choice.
            Dim ExtensionItem As New ToolStripMenuItem(Choose(Choice)) With {.Tag = CInt(Choice)}
            ' Each iteration's Choice is a separate variable, so every item sets its own value.
            AddHandler ExtensionItem.Click, Sub() Viewer.ExtensionsChoice = Choice
            ExtensionsMenu.DropDownItems.Add(ExtensionItem)
        Next
        ' Marks are set on opening, so they follow changes made outside this menu.
        AddHandler ExtensionsMenu.DropDownOpening, Sub() MarkCurrent(ExtensionsMenu, CInt(Viewer.ExtensionsChoice))
        ViewMenu.DropDownItems.Add(ExtensionsMenu)
        FilmItem = Document_Folder.WatchedChoices(Function() Document_Folder.WatchedOf(Viewer.FolderPath),
                                  Sub(Mode)
                                      If Not Document_Folder.WatchedIn(Viewer.FolderPath, Mode) Then Viewer.Rebuild()
                                  End Sub)
        FilmItem.Name = "Watched"
        ' The item stays hidden until View opens, when HoldsFilms decides for the folder shown at
        ' that moment.
        FilmItem.Visible = False
        ViewMenu.DropDownItems.Add(FilmItem)
        Dim SortMenu As ToolStripMenuItem

        ViewMenu.DropDownItems.Add(New ToolStripSeparator)
        Dim Refresher As New ToolStripMenuItem("Refresh") With
            {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Folder, KeyVerb.Refresh)}
        AddHandler Refresher.Click, Sub() Viewer.Rebuild()
        ViewMenu.DropDownItems.Add(Refresher)

        SortMenu = SortMenuFor(Viewer, True)
        ' Every opening resyncs the view check, the Watched item and Show Hidden, since the
        ' viewer's state can change without these items being clicked.
        AddHandler ViewMenu.DropDownOpening, Sub()
                                                 MarkCurrent(ViewMenu, CInt(Viewer.ViewMode))
                                                 FilmItem.Visible = HoldsFilms(Viewer.FolderPath)
                                                 HiddenItem.Checked = Viewer.ShowHidden
                                             End Sub
        Bar.Items.Add(ViewMenu)
        Bar.Items.Add(SortMenu)

        If Viewer.Name = "MyDownloads" Then
            Dim TorrentItem As New ToolStripMenuItem("Torrents") With {
                .Name = "Torrents",
                .ToolTipText = "See every download at once"}

            ' An exception leaving an Async Sub is raised on the UI context rather than to the
            ' caller, so a failed open is swallowed here.
            AddHandler TorrentItem.Click, Async Sub()
                                              Try
                                                  If Viewer.MyDesktop IsNot Nothing Then
                                                      Await Viewer.MyDesktop.TryOpenInline(New FileItem(Torrenting.ListFile()))
                                                  End If
                                              Catch
                                              End Try
                                          End Sub

            Bar.Items.Add(TorrentItem)
        End If

        ' Close and Close All are offered only when OnClose is given, and Close All needs both.
        ' Delete is added either way.
        If OnClose IsNot Nothing Then
            ' Right-aligned items are placed from the right edge in the order added, so X sits
            ' rightmost and Close All, added later, lands to its left.
            Dim CloseButton As New ToolStripMenuItem("X") With {
                .Alignment = ToolStripItemAlignment.Right,
                .Font = New Font("Segoe UI", 8.25, FontStyle.Bold),
                .ToolTipText = "Close this pane",
                .Margin = New Padding(0, 0, 2, 0)}
            AddHandler CloseButton.Click, Sub() OnClose.Invoke
            Bar.Items.Add(CloseButton)
            AddTrash(Bar, Viewer, "Delete the selected items")
            If OnCloseAll IsNot Nothing Then
                Dim AllButton As New ToolStripMenuItem("Close All") With {
                    .Alignment = ToolStripItemAlignment.Right}
                AddHandler AllButton.Click, Sub() OnCloseAll.Invoke
                Bar.Items.Add(AllButton)
            End If
        Else
            AddTrash(Bar, Viewer, "Delete the selected items")
        End If

        Bar.ResumeLayout(False)
        Panel.Controls.Add(Bar)
        PaneColumns.Attach(Panel, Viewer)
        Return Bar
    End Function

    ''' <summary>
    ''' Makes the pane's Up button: a glyph button that opens the viewer's
    ''' parent folder and is enabled only while there is one. Its state is
    ''' refreshed whenever the viewer moves, is laid out again or changes
    ''' visibility.
    ''' </summary>
    Private Shared Function UpItem(Bar As MenuStrip, Viewer As FileViewer) As ToolStripButton
        Dim Up As New ToolStripButton With {
            .Name = UpName, .AccessibleName = UpName, .ToolTipText = UpName,
            .Text = ChrW(&HE74A), .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Font = New Font(SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point), .AutoSize = False,
            .Size = New Size(26, 20), .Margin = New Padding(0, 0, 2, 0), .Enabled = False,
            .TextAlign = ContentAlignment.MiddleCenter}
        GlyphButtons.Keep(Up)
        AddHandler Up.Click, Sub(Sender, E)
                                 Try
                                     Dim Above As String = Viewer.ParentFolder
                                     ' An empty parent means there is no folder above, and the
                                     ' click does nothing.
                                     If Above <> "" AndAlso Viewer.MyDesktop IsNot Nothing Then
                                         Viewer.MyDesktop.RaiseLauncher(Above)
                                     End If
                                 Catch
                                 End Try
                             End Sub
        Dim Darken As Action = Sub()
                                   Try
                                       ' The viewer's events can still fire after the bar or the
                                       ' viewer is disposed. Then nothing is touched.
                                       If Bar.IsDisposed OrElse Viewer.IsDisposed Then Exit Sub
                                       Up.Enabled = (Viewer.ParentFolder <> "")
                                   Catch
                                   End Try
                               End Sub

        AddHandler Viewer.Pointed, Sub() Darken()
        AddHandler Viewer.Relaid, Sub() Darken()
        AddHandler Viewer.VisibleChanged, Sub() Darken()

        ' This sets the first state, since Enabled starts False and no viewer event may fire
        ' before the first move.
        Darken()
        Return Up
    End Function

    ''' <summary>Adds the pane's Delete button to the bar. It shows only
    ''' while the viewer may change its items and is enabled only while the
    ''' selection can be deleted; both are checked again when the selection
    ''' or the viewer's visibility changes.
    ''' </summary>
    Private Shared Sub AddTrash(Bar As MenuStrip, Viewer As FileViewer, Tip As String)
        Dim Trash As ToolStripButton = DeleteButton.Pinned(Tip, Sub() Viewer.DeleteSelected)
        Dim Show As Action = Sub()
                                 Try
                                     If Bar.IsDisposed OrElse Viewer.IsDisposed Then Exit Sub
                                     ' Visibility follows whether items may change, and the
                                     ' enabled state follows whether the selection can be deleted.
                                     Trash.Visible = Viewer.CanChangeItems
                                     Trash.Enabled = Viewer.CanDeleteSelected
                                 Catch
                                 End Try
                             End Sub

        AddHandler Viewer.SelectionTouched, Sub() Show()
        AddHandler Viewer.VisibleChanged, Sub() Show()
        Bar.Items.Add(Trash)
        ' This sets the first state before any selection or visibility event arrives.
        Show()
    End Sub

    ''' <summary>
    ''' Builds the bar's bold caption label. A caption longer than
    ''' <see cref="LongestName"/> is cut short with "..." and shown whole in
    ''' the tooltip. When a Where callback is given, it is asked each time the
    ''' mouse enters the label, and its answer, when not empty, becomes the
    ''' tooltip.
    ''' </summary>
    Private Shared Function NameLabel(Caption As String, Optional Where As Func(Of String) = Nothing) As ToolStripLabel
        Dim Pane As String = If(Caption, "")
        ' With LongestName 22, a 30-character caption keeps its first 19 characters, drops
        ' trailing spaces and gains "...", so it is at most 22 long. A caption of exactly 22 is
        ' shown whole.
        Dim Shownish As String = If(Pane.Length > LongestName,
            Pane.Substring(0, LongestName - 3).TrimEnd & "...", Pane)
        Dim NameItem As New ToolStripLabel(Shownish) With {
            .Font = New Font("Segoe UI", 8.25, FontStyle.Bold),
            .ForeColor = SystemColors.MenuText,
            .ToolTipText = If(Shownish = Pane, "", Pane),
            .Margin = New Padding(2, 0, 8, 0)}
        If Where IsNot Nothing Then
            AddHandler NameItem.MouseEnter,
                Sub()
                    Dim Place As String = ""
                    Try
                        Place = Where.Invoke
                    Catch
                    End Try
                    ' A non-empty answer from Where wins. Otherwise the whole caption is the tip,
                    ' but only when it was cut. If Where throws, Place stays empty and the
                    ' fallback applies.
                    NameItem.ToolTipText = If(Place <> "", Place, If(Shownish = Pane, "", Pane))
                End Sub
        End If
        Return NameItem
    End Function

    ''' <summary>
    ''' Creates a Sort menu for a viewer: Name, Type, Date Modified and Size,
    ''' then Ascending and Descending below a separator, and, when WithFolders
    ''' is set, a Folders First toggle. The current choices are checked each
    ''' time the menu opens.
    ''' </summary>
    Private Shared Function SortMenuFor(Viewer As FileViewer, WithFolders As Boolean) As ToolStripMenuItem
        Dim SortMenu As New ToolStripMenuItem("Sort")

        AddChoice(SortMenu, "Name", PaneSort.Name, Viewer)
        AddChoice(SortMenu, "Type", PaneSort.Kind, Viewer)
        AddChoice(SortMenu, "Date Modified", PaneSort.Modified, Viewer)
        AddChoice(SortMenu, "Size", PaneSort.Size, Viewer)
        SortMenu.DropDownItems.Add(New ToolStripSeparator)

        ' Ascending and Descending carry no tag, so MarkCurrent leaves them alone. They are
        ' checked separately when the menu opens.
        Dim AscendItem As New ToolStripMenuItem("Ascending")
        AddHandler AscendItem.Click, Sub() Viewer.SortDescending = False
        SortMenu.DropDownItems.Add(AscendItem)

        Dim DescendItem As New ToolStripMenuItem("Descending")
        AddHandler DescendItem.Click, Sub() Viewer.SortDescending = True
        SortMenu.DropDownItems.Add(DescendItem)

        ' The recycle bin passes False, so it gets no Folders First toggle.
        If WithFolders Then
            Dim FoldersItem As New ToolStripMenuItem("Folders First") With {
                .CheckOnClick = True, .Checked = Viewer.FoldersFirst}
            AddHandler FoldersItem.Click, Sub() Viewer.FoldersFirst = FoldersItem.Checked
            SortMenu.DropDownItems.Add(New ToolStripSeparator)
            SortMenu.DropDownItems.Add(FoldersItem)
        End If

        AddHandler SortMenu.DropDownOpening, Sub()
                                                 MarkCurrent(SortMenu, CInt(Viewer.SortBy))
                                                 AscendItem.Checked = Not Viewer.SortDescending
                                                 DescendItem.Checked = Viewer.SortDescending
                                             End Sub
        Return SortMenu
    End Function

    ''' <summary>Builds the recycle bin pane's menu strip, docked at the top:
    ''' the caption, a Bin menu with Restore, Restore All and Vaporize All,
    ''' View with the icon sizes and Refresh, Sort, and Delete.</summary>
    Public Shared Function AttachRecycle(Panel As SlidePanel, Bin As RecycleViewer) As MenuStrip
        Dim Bar As New WrappingMenuStrip With {
            .Dock = DockStyle.Top,
            .GripStyle = ToolStripGripStyle.Hidden,
            .BackColor = Color.Transparent,
            .Font = New Font("Segoe UI", 8.25),
            .Padding = New Padding(2, 1, 0, 1)}
        Bar.SuspendLayout()
        ' No Where callback is given, so the tooltip shows only a cut caption.
        Bar.Items.Add(NameLabel(Panel.Caption))

        Dim RestoreMenu As New ToolStripMenuItem("Bin")
        AddAction(RestoreMenu, "Restore", Sub() Bin.RestoreSelected())
        AddAction(RestoreMenu, "Restore All", Sub() Bin.RestoreEverything())

        RestoreMenu.DropDownItems.Add(New ToolStripSeparator)
        AddAction(RestoreMenu, "Vaporize All", Sub() Bin.ClearEverything())
        Bar.Items.Add(RestoreMenu)
        Dim ViewMenu As New ToolStripMenuItem("View")

        AddChoice(ViewMenu, "Large Icons", PaneView.LargeIcons, Bin)
        AddChoice(ViewMenu, "Medium Icons", PaneView.MediumIcons, Bin)
        AddChoice(ViewMenu, "List", PaneView.List, Bin)
        AddChoice(ViewMenu, "List Top", PaneView.ListTop, Bin)
        ViewMenu.DropDownItems.Add(New ToolStripSeparator)
        Dim Refresher As New ToolStripMenuItem("Refresh") With
            {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Folder, KeyVerb.Refresh)}
        AddHandler Refresher.Click, Sub() Bin.Rebuild
        ViewMenu.DropDownItems.Add(Refresher)
        AddHandler ViewMenu.DropDownOpening, Sub() MarkCurrent(ViewMenu, CInt(Bin.ViewMode))
        Bar.Items.Add(ViewMenu)
        Bar.Items.Add(SortMenuFor(Bin, False))
        AddTrash(Bar, Bin, "Delete the selected items for good")
        Bar.ResumeLayout(False)
        Panel.Controls.Add(Bar)

        PaneColumns.Attach(Panel, Bin)
        Return Bar
    End Function

    ''' <summary>The caption of an entry in the Extensions menu.</summary>
    Private Shared Function Choose(Choice As FileViewer.ExtensionChoice) As String
        Select Case Choice
            Case FileViewer.ExtensionChoice.Always : Return "Always Show"
            Case FileViewer.ExtensionChoice.Never : Return "Never Show"
            ' Case Else covers UseDefault and any value not named above.
            Case Else : Return "Use Default (from Settings)"
        End Select
    End Function

    ''' <summary>
    ''' Adds a menu item with the given caption to a parent menu; clicking it
    ''' runs Does.
    ''' </summary>
    Private Shared Sub AddAction(Parent As ToolStripMenuItem, Caption As String, Does As Action)
        Dim Item As New ToolStripMenuItem(Caption)
        AddHandler Item.Click, Sub() Does.Invoke
        Parent.DropDownItems.Add(Item)
    End Sub

    ''' <summary>
    ''' Adds a View choice to a parent menu, tagged with the view's number;
    ''' clicking it sets the viewer's view mode.
    ''' </summary>
    Private Shared Sub AddChoice(Parent As ToolStripMenuItem, Caption As String,
                                 Choice As PaneView, Viewer As FileViewer)
        ' The tag is an Integer because MarkCurrent compares CInt of it with the current value.
        Dim Item As New ToolStripMenuItem(Caption) With {.Tag = CInt(Choice)}
        AddHandler Item.Click, Sub() Viewer.ViewMode = Choice
        Parent.DropDownItems.Add(Item)
    End Sub

    ''' <summary>
    ''' Adds a Sort choice to a parent menu, tagged with the sort's number;
    ''' clicking it sets the viewer's sort order.
    ''' </summary>
    Private Shared Sub AddChoice(Parent As ToolStripMenuItem, Caption As String,
                                 Choice As PaneSort, Viewer As FileViewer)
        Dim Item As New ToolStripMenuItem(Caption) With {.Tag = CInt(Choice)}
        AddHandler Item.Click, Sub() Viewer.SortBy = Choice
        Parent.DropDownItems.Add(Item)
    End Sub

    ''' <summary>Checks the tagged menu items whose tag matches the current
    ''' value and unchecks the other tagged ones; untagged items are left
    ''' alone.</summary>
    Private Shared Sub MarkCurrent(Menu As ToolStripMenuItem, Current As Integer)
        Dim Choice As ToolStripMenuItem

        ' Separators and untagged items, such as Show Hidden, Refresh and Extensions, are skipped.
        ' View and Sort tags may share numbers because each menu is marked on its own.
        For Each MenuItem As ToolStripItem In Menu.DropDownItems
            Choice = TryCast(MenuItem, ToolStripMenuItem)
            If ((Choice IsNot Nothing) AndAlso
                (Choice.Tag IsNot Nothing)) Then

                Choice.Checked = ((CInt(Choice.Tag)) = Current)
            End If
        Next
    End Sub

    ''' <summary>Creates the Document menu, rebuilt each time it opens: New
    ''' and Paste when the folder can be changed, then the commands for the
    ''' selected items.
    ''' </summary>
    Private Shared Function FileMenuFor(Viewer As FileViewer) As ToolStripMenuItem
        ' The menu is rebuilt each time it opens. An item with no drop-down items opens no
        ' drop-down, so this blank item keeps Document openable until the first opening replaces
        ' it.
        Dim FileMenu As New ToolStripMenuItem("Document")
        FileMenu.DropDownItems.Add(New ToolStripMenuItem(""))
        AddHandler FileMenu.DropDownOpening,
            Sub()
                ItemMenu.Emptied(FileMenu.DropDownItems)

                ' A null path is treated as empty, which Directory.Exists reports as missing, so
                ' New and Paste are left out.
                Dim CanFiles As Boolean = Viewer.CanChangeItems AndAlso
                                   IO.Directory.Exists(If(Viewer.FolderPath, ""))

                ' For a closed folder only a grayed New is shown, and Paste is dropped as well.
                If (CanFiles AndAlso
                    ClosedFolders.Closed(Viewer.FolderPath)) Then

                    CanFiles = False
                    FileMenu.DropDownItems.Add(ClosedFolders.GrayedNew)
                End If

                Dim GotPaste As Boolean = False

                If CanFiles Then
                    Dim MakeMenu As New ToolStripMenuItem("New")
                    AddAction(MakeMenu, "Folder", Sub() Viewer.AddFolder())

                    Dim ShortcutMenu As New ToolStripMenuItem("Shortcut")
                    AddAction(ShortcutMenu, "Website...",
                              Sub()

                                  Using WebShortcutTheDialog As New WebShortcutDialog

                                      If WebShortcutTheDialog.ShowDialog(Viewer.FindForm) = DialogResult.OK Then
                                          Viewer.AddWebShortcut(WebShortcutTheDialog.SiteName, WebShortcutTheDialog.Address)
                                      End If
                                  End Using
                              End Sub)
                    AddAction(ShortcutMenu, "App...", Sub() Viewer.AddProgramShortcut())
                    AddAction(ShortcutMenu, "Social Sites", Sub() Viewer.AddSocialSites())
                    MakeMenu.DropDownItems.Add(ShortcutMenu)
                    Dim Folder As String = If(Viewer.FolderPath, "")
                    ' Mail items are offered only for a known folder that is not remote. A Nothing
                    ' result means that item is not added.
                    If Not Folder = "" AndAlso Not Volumes.IsRemote(Folder) Then
                        Dim Mail As ToolStripItem = MailVerbs.NewEmail(Folder, Viewer)
                        If Mail IsNot Nothing Then MakeMenu.DropDownItems.Add(Mail)
                        Dim Mailbox As ToolStripItem = MailVerbs.NewMailbox(Folder, Viewer,
                                                                            Sub() Viewer.Rebuild())
                        If Mailbox IsNot Nothing Then MakeMenu.DropDownItems.Add(Mailbox)
                    End If
                    ' The separator goes in only when items precede it, so the blank-file entries
                    ' never start under a lone separator.
                    If MakeMenu.DropDownItems.Count > 0 Then
                        MakeMenu.DropDownItems.Add(New ToolStripSeparator)
                    End If
                    Document_Type_Registry.AddBlanks(MakeMenu.DropDownItems,
                              Sub(Making As NewFile) Viewer.AddNew(Making))
                    ' New is disabled when nothing at all can be made.
                    MakeMenu.Enabled = (MakeMenu.DropDownItems.Count > 0)
                    FileMenu.DropDownItems.Add(MakeMenu)
                    GotPaste = True
                End If

                If CanFiles Then
                    ' The folder is taken when the menu opens, so Paste goes there even if the
                    ' viewer has moved on before the click.
                    Dim Target As String = Viewer.FolderPath
                    Dim PasteItem As New ToolStripMenuItem("Paste") With {
                        .Enabled = ((ItemMenu.Waiting AndAlso ShellFiles.CanModify(Target)))}
                    AddHandler PasteItem.Click, Sub() ItemMenu.Paste(Target, Viewer, Sub() Viewer.Rebuild())
                    FileMenu.DropDownItems.Add(PasteItem)
                    GotPaste = True
                End If

                ' The separator under New and Paste appears only when they were added.
                If GotPaste Then
                    FileMenu.DropDownItems.Add(New ToolStripSeparator)
                End If

                Dim Selected As List(Of String) = Viewer.SelectedPaths

                ' An empty selection shows one disabled line in place of the item commands.
                If (Selected.Count = 0) Then
                    FileMenu.DropDownItems.Add(New ToolStripMenuItem("Nothing Selected") With {.Enabled = False})
                Else
                    ItemMenu.Populate(FileMenu.DropDownItems, Selected, Viewer,
                             Sub(One) Viewer.OpenPath(One, True),
                             Sub() Viewer.Rebuild(),
                             Viewer.CanChangeItems, Viewer.CanRenameItems,
                             AddressOf Viewer.RenameTarget, AddressOf Viewer.CurrentNameFor,
                             Viewer.FolderPath, AddressOf Viewer.RenameInPlacePath,
                             True, Nothing, Sub(Laid) Viewer.PaneEntries(Laid, Nothing))
                End If
            End Sub

        Return FileMenu
    End Function

End Class
