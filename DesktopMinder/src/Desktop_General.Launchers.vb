Imports FenreVel
Imports FenreVel.FileKinds
Imports System.ComponentModel
Imports System.IO

Partial Public Class Desktop_General
    Inherits Desktop_Base

#Region "Panes"

    'The folder key a standard pane shows on the strip now, or "" for one off the strip or showing no folder
    Private Function FolderKeyFor(Pane As FileViewer) As String
        If Pane Is Nothing OrElse String.IsNullOrEmpty(Pane.FolderPath) OrElse Not Keeps(Pane) Then Return ""
        Return Settled(Pane.FolderPath)
    End Function

    'The folder a launcher key stands for: a library tab's key ("Albums@C:\Music") names its root after the "@"
    Private Shared Function LauncherPath(Key As String) As String
        Dim At As Integer = If(Key, "").IndexOf("@"c)
        Return If(At >= 0, Key.Substring(At + 1), If(Key, ""))
    End Function

    'Whether a pinned entry and a path are the same folder, however either is spelled
    Private Shared Function Correlates(Pinned As String, FullPath As String) As Boolean
        If String.IsNullOrWhiteSpace(Pinned) OrElse String.IsNullOrWhiteSpace(FullPath) Then Return False
        Return String.Equals(Settled(Pinned), Settled(FullPath), StringComparison.OrdinalIgnoreCase)
    End Function

    'Closes a folder pane; Unpin also takes it off the pinned launchers
    Private Sub CloseLauncherPane(Key As String, Optional Unpin As Boolean = True)
        If Unpin Then DismissFolderPane(Key) Else CloseFolderPane(Key)
    End Sub

    'The key a closable pane is known by: the folder-pane key of a library tab, else the pane's name
    Private Function ShownKey(Pane As FileViewer) As String
        Dim Tab As SlidePanel = PanelFor(Pane)
        Dim Key As String = FolderPanes.Where(Function(P) P.Value Is Tab).Select(Function(P) P.Key).FirstOrDefault
        Return If(Key, If(Pane Is Nothing, "", Pane.Name))
    End Function

    'Closes a library tab by its key, or takes a standard pane off the strip by its name
    Private Sub CloseStandard(Key As String)
        If String.IsNullOrEmpty(Key) Then Exit Sub
        If FolderPanes.ContainsKey(Key) Then
            CloseFolderPane(Key)
            Exit Sub
        End If
        Dim Pane As FileViewer = AllPanes.FirstOrDefault(Function(P) P IsNot Nothing AndAlso P.Name = Key)
        If Pane IsNot Nothing AndAlso Not Stays(Pane) Then Keep(Pane, False)
    End Sub

    'Puts a standard pane on the strip or takes it off; Items and This PC always stay
    Private Sub ToggleStandard(Pane As FileViewer)
        If Pane Is Nothing OrElse (Stays(Pane) AndAlso Keeps(Pane)) Then Exit Sub
        Keep(Pane, Not Keeps(Pane))
    End Sub

#End Region

#Region "Clicking & Inspecting"

    'Watches how long the mouse is held down,
    'to determine if the click should also show the Inspector

    'True if this desktop is the one being looked at
    Private ReadOnly Property InFront As Boolean
        Get
            ' With no tab set, this desktop is never in front.
            Return MyDesktops IsNot Nothing AndAlso MyDesktops.SelectedTab Is Me
        End Get
    End Property

    'Re-describes if the Inspector is open & this desktop is being looked at
    Friend Sub Redescribe()
        If Frame.Inspecting AndAlso Stale Then
            Describe()
        End If
    End Sub

    Private Sub Pane_ViewChanged(sender As Object, e As EventArgs)
        ' View changes before Awake are not remembered.
        If Not Awake Then Exit Sub
        Remember()
    End Sub

    Private Sub Pane_Clicked()
        Dim Pane As FileViewer = TryCast(GetFocusedPane(), FileViewer)
        If Pane Is Nothing Then Exit Sub
        ' While the left button is still down the timer decides whether to inspect; otherwise the
        ' selection is inspected at once.
        If Control.MouseButtons.HasFlag(MouseButtons.Left) Then
            WaitToInspect(Pane)
            Exit Sub
        End If
        Inspect(Pane.SelectedItems)
    End Sub
    Private Sub WaitToInspect(Pane As FileViewer)
        InspectPane = Pane
        InspectPressed = FenreVel.Net48.TickCount64
        ' The timer and its handler are made once and reused, so repeated presses don't stack Tick
        ' handlers.
        If InspectWait Is Nothing Then
            InspectWait = New Timer With {.Interval = 40}
            AddHandler InspectWait.Tick, AddressOf CheckInspect
        End If
        InspectWait.Start()
    End Sub

    'Judges a press on a pane: let go, it was a click and the pane's selection is shown; held on
    'past a second, it is a drag and nothing is shown
    Private Sub CheckInspect(sender As Object, e As EventArgs)
        If Control.MouseButtons.HasFlag(MouseButtons.Left) Then
            If FenreVel.Net48.TickCount64 - InspectPressed < 1000 Then Exit Sub
            InspectWait.Stop()
            InspectPane = Nothing
            Exit Sub
        End If
        InspectWait.Stop()
        Dim Pane As FileViewer = InspectPane
        InspectPane = Nothing
        If Pane IsNot Nothing AndAlso Not Pane.IsDisposed Then Inspect(Pane.SelectedItems)
    End Sub

    'Shows the subject for whatever the browser or editor is doing
    Private Sub Subject_Changed(Source As Document_Host)
        Inspect(Source.CurrentDocument?.SelectedItems, Source)
    End Sub

    'Shows the subject for these items
    Public Sub ShowProperties(Paths As IEnumerable(Of String))
        Try
            'Turn the paths into items
            Dim Items As New List(Of FileItem)
            ' A Nothing list is treated as empty.
            For Each Path As String In If(Paths, {})
                If String.IsNullOrWhiteSpace(Path) Then Continue For
                Items.Add(New FileItem(Path))
            Next
            ' With nothing to show, the properties pane is not opened.
            If Items.Count = 0 Then Exit Sub
            'Show the pane if necessary
            Frame.OpenProperties()
            'And show the subject
            Inspect(Items)
            'Ignore objects whose folder has gone away
        Catch ex As Exception
        End Try
    End Sub

    'Shows the subject for these items
    Public Sub Inspect(Items As IList(Of FileItem), Optional From As Document_Host = Nothing)
        Clicked = Items
        SubjectSource = From
        ' Marked stale first so an Inspector opened later still gets this subject through
        ' Redescribe.
        Stale = True
        If Inspecting Then Describe()
    End Sub

    'Gets thumbnail for a file or folder path
    Friend Shared Function PictureOf(FullPath As String, Side As Integer) As Drawing.Image
        Try
            ' Any failure, including a missing describer, yields Nothing rather than an exception.
            If String.IsNullOrEmpty(FullPath) Then Return Nothing
            'Get descriptor, if any
            Dim Desc As Document_Base = Document_Type_Registry.DescriberFor(FullPath, KindOf(FullPath, Directory.Exists(FullPath)))
            If Desc Is Nothing Then Return Nothing
            'Get thumbnail if possible
            Return Desc.Thumbnail(FullPath, Side, False)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'Shows the user what's clicked, or adjacently active
    Private Sub Describe()
        ' Leaves Stale untouched when this desktop isn't showing, so Redescribe can catch up once
        ' it is brought to the front.
        If Not InFront Then Exit Sub
        Stale = False
        Dim Desc As Document_Base = Nothing
        ' A source view that has since left ViewList is ignored.
        If SubjectSource IsNot Nothing AndAlso ViewList.Contains(SubjectSource) Then
            Desc = SubjectSource.CurrentDocument
        End If
        ' With nothing clicked, the active view's document and its selection become the subject.
        If Desc Is Nothing AndAlso (Clicked Is Nothing OrElse Clicked.Count = 0) Then
            Dim Host As Document_Host = ActiveView
            Dim Doc As Document_Base = Host?.CurrentDocument
            If Doc IsNot Nothing Then
                Desc = Doc
                SubjectSource = Host
                Clicked = Doc.SelectedItems
            End If
        End If
        Frame.Present(PropertySubjects.SheetFor(Clicked, Desc, AddressOf Owner))
    End Sub

    Private Function Owner() As Document_Base
        Dim ViewedDesc As Document_Base = SubjectView?.CurrentDocument
        ' With no item or several, the viewed document describes them, falling back to the Unknown
        ' describer.
        If Clicked Is Nothing OrElse Clicked.Count <> 1 Then Return If(ViewedDesc, Document_Type_Registry.DescriberFor(FileKind.Unknown))
        Dim Item As FileItem = Clicked(0)
        ' A single item that is the viewed document's own file reuses that open document,
        ' comparing names without case.
        If ViewedDesc IsNot Nothing AndAlso ViewedDesc.Item IsNot Nothing AndAlso
           String.Equals(ViewedDesc.Item.FullName, Item.FullName, StringComparison.OrdinalIgnoreCase) Then Return ViewedDesc
        Return Document_Type_Registry.DescriberFor(Item)
    End Function

    'The pane this desktop's focus is in
    Private Function GetFocusedPane() As Control
        For Each Pane As FileViewer In AllPanes
            ' ContainsFocus also counts focus held by a child control of the pane.
            If (Pane.Focused OrElse Pane.ContainsFocus) Then Return Pane
        Next
        ' Standard panes are checked before folder tabs.
        For Each Tab As SlidePanel In FolderPanes.Values
            For Each Pane As FileViewer In Tab.Controls.OfType(Of FileViewer)
                If (Pane.Focused OrElse Pane.ContainsFocus) Then Return Pane
            Next
        Next
        Return Nothing
    End Function

    'Opens a launcher Pane
    Public Overrides Sub OpenLauncher(FolderPath As String)
        ' A missing or blank folder is ignored without a message.
        If String.IsNullOrWhiteSpace(FolderPath) OrElse Not Directory.Exists(FolderPath) Then Exit Sub
        Using New Busy(False)
            ShowFolderPane(FolderPath)
            Pin(FolderPath, True)
        End Using
    End Sub

    'Show the pane (but don't pin it)
    Public Overrides Sub ShowLauncher(FolderPath As String)
        ShowFolderPane(FolderPath)
    End Sub

    'Show & raise the pane
    Public Overrides Sub RaiseLauncher(FolderPath As String)
        If String.IsNullOrWhiteSpace(FolderPath) Then Exit Sub
        Furnish()
        Dim Key As String = Settled(FolderPath)
        If Not FolderPanes.ContainsKey(Key) Then
            Dim Existing As FileViewer = ShownStandardFor(Key)
            ' IndexOf gives -1 when the panel is not on the strip, which falls through to opening
            ' a folder pane.
            Dim Slot As Integer = If(Existing Is Nothing, -1, Panes.IndexOf(PanelFor(Existing)))
            If Slot >= 0 Then
                Panes.SelectedIndex = Slot
                Exit Sub
            End If
        End If
        ShowFolderPane(FolderPath)
    End Sub

    'The standard pane currently showing that folder path, or Nothing
    Private Function ShownStandardFor(Key As String) As FileViewer
        Return AllPanes.FirstOrDefault(Function(Pane) FolderKeyFor(Pane) = Key)
    End Function

    'Pins FullPath to Other as a launcher -- carrying any pane look; False if Other couldn't
    Public Function AddLauncherTo(Other As Desktop_General, FullPath As String) As Boolean
        ' Refuses itself and disposed desktops, so a launcher is never copied onto the same or a
        ' dead strip.
        If Other Is Nothing OrElse Other Is Me OrElse Other.IsDisposed OrElse String.IsNullOrWhiteSpace(FullPath) Then Return False
        Dim Pane As FileViewer = LauncherFor(FullPath)
        Return Other.TakeLauncher(FullPath, If(Pane Is Nothing, "", PaneLooks.Line(Pane)))
    End Function
    'This desktop takes FullPath as a launcher, with this look line -- True if a pane is pinned
    Friend Function TakeLauncher(FullPath As String, Look As String) As Boolean
        Furnish()
        Dim Key As String = Settled(FullPath)
        ' Already open here: it is only pinned, and False says no new pane was made.
        If FolderPanes.ContainsKey(Key) Then
            Pin(Key, True)
            Return False
        End If
        ' A standard pane already shows this folder, so no launcher is added for it.
        If ShownStandardFor(Key) IsNot Nothing Then Return False
        If Not Volumes.IsRemote(FullPath) AndAlso Not Directory.Exists(FullPath) Then Return False
        ' An existing look for this key is kept rather than overwritten.
        If Look <> "" AndAlso Not Looks.ContainsKey(Key) Then Looks(Key) = Look
        ShowFolderPane(FullPath, True)
        ' ShowFolderPane can decline the path, so the pane's presence is checked before pinning.
        If Not FolderPanes.ContainsKey(Key) Then Return False
        Pin(Key, True)
        Return True
    End Function

    'The pane currently open for a folder path, if one is
    Public Function LauncherFor(FolderPath As String) As FileViewer
        If String.IsNullOrWhiteSpace(FolderPath) Then Return Nothing
        Furnish()
        Dim Tab As SlidePanel = Nothing
        If Not FolderPanes.TryGetValue(Settled(FolderPath), Tab) Then Return Nothing
        Return Tab.Controls.OfType(Of FileViewer).FirstOrDefault
    End Function

    'Opens a pane for a folder path
    Public Sub ShowFolderPane(FullPath As String, Optional Quietly As Boolean = False)
        If String.IsNullOrWhiteSpace(FullPath) Then Exit Sub
        Furnish()
        'Check if the path is valid
        If Quietly AndAlso Volumes.IsRemote(FullPath) OrElse Directory.Exists(FullPath) Then
            Using New Busy(False)
                Using New Held(Me)
                    Filling(FullPath, Quietly)
                    ' Leaving from inside the Using blocks still disposes the Held and Busy
                    ' scopes.
                    Exit Sub
                End Using
            End Using
        End If
    End Sub

    Private Sub Filling(FullPath As String, Quietly As Boolean)
        Dim Key As String = Settled(FullPath)
        Dim Tab As SlidePanel = Nothing
        'A drive letter is for the plain browse
        If FullPath.Length = 2 Then FullPath = Key
        If FolderPanes.TryGetValue(Key, Tab) Then
            Dim Idx As Integer = Panes.IndexOf(Tab)
            If Idx >= 0 Then
                If Not Quietly Then
                    Panes.SelectedIndex = Idx
                End If
                Exit Sub
            Else
                ' The key points at a tab no longer on the strip, so the stale entry is dropped
                ' and a fresh pane is built below.
                FolderPanes.Remove(Key)
            End If
        End If
        'Create new pane
        Dim NewPane As New FileViewer With {
            .BackColor = TintFor(Key),
            .Dock = DockStyle.Fill,
            .MultiSelect = True,
            .Translucent = True,
            .Opacity = PaneOpacity,
            .MyDesktopTabs = MyDesktops,
            .MyDesktop = Me
        }
        Wearing(NewPane, Key)
        Watching(NewPane, Key)
        NewPane.Point(FullPath)
        'Slide pane into a new tab
        Dim NewTab As SlidePanel = Panes.AddPanel(FolderName(FullPath), False)
        NewTab.BackColor = NewPane.BackColor
        NewTab.Controls.Add(NewPane)
        PaneMenu.Attach(NewTab, NewPane, Sub() CloseLauncherPane(Key, False), AddressOf CloseAllLaunchers)
        AttachFolderMenu(NewTab, Key)
        AddHandler NewPane.SelectionChanged, AddressOf Pane_Clicked
        AddHandler NewPane.Vanished, Sub() CloseLauncherPane(Key, False)
        'Save in lists
        FolderPanes(Key) = NewTab
        'Set file list
        If Not Quietly Then NewPane.Populate(FullPath)
        If Not Quietly Then Panes.SelectedIndex = Panes.IndexOf(NewTab)
        ' A library root also gets Artists and Albums tabs, keyed like "Albums@" plus the folder
        ' key.
        If Libraries.IsRoot(FullPath) Then Shelving(FullPath, Key)
    End Sub

    Private Sub Shelving(Root As String, Key As String)
        For Each Kind As LibraryViewer.Lists In {LibraryViewer.Lists.Artists, LibraryViewer.Lists.Albums}
            Dim LibKey As String = Kind.ToString & "@" & Key
            ' Skips kinds already on the strip, so calling this again never duplicates a library
            ' tab.
            If FolderPanes.ContainsKey(LibKey) Then Continue For
            Dim NewPane As New LibraryViewer With {
                .BackColor = TintFor(Key),
                .Dock = DockStyle.Fill,
                .MultiSelect = True,
                .Translucent = True,
                .Opacity = PaneOpacity,
                .MyDesktopTabs = MyDesktops,
                .MyDesktop = Me
            }
            Wearing(NewPane, LibKey)
            Watching(NewPane, LibKey)
            NewPane.Point(Root, Kind)
            Dim NewTab As SlidePanel = Panes.AddPanel(Kind.ToString, False)
            NewTab.BackColor = NewPane.BackColor
            NewTab.Controls.Add(NewPane)
            PaneMenu.Attach(NewTab, NewPane, Sub() CloseStandard(LibKey), AddressOf CloseAllLaunchers)
            AttachStandardMenu(NewTab)
            AddHandler NewPane.SelectionChanged, AddressOf Pane_Clicked
            FolderPanes(LibKey) = NewTab
        Next
    End Sub

    Private Sub AttachFolderMenu(Panel As SlidePanel, Key As String)
        Panel.TabMenu = New ContextMenuStrip
        Panel.TabMenuWanted = Sub(Menu As ContextMenuStrip) FillFolderMenu(Menu, Key)
    End Sub

    Friend Sub AttachStandardMenu(Panel As SlidePanel)
        Panel.TabMenu = New ContextMenuStrip
        Panel.TabMenuWanted = AddressOf FillStandardMenu
    End Sub

    Private Sub FillStandardMenu(Menu As ContextMenuStrip)
        ItemMenu.Emptied(Menu.Items)
        AddStandardList(Menu, True)
    End Sub

    Private Sub FillFolderMenu(Menu As ContextMenuStrip, Key As String)
        ItemMenu.Emptied(Menu.Items)
        ' The menu is rebuilt each time it is wanted, so the check mark shows the current pin
        ' state.
        Dim PinItem As New ToolStripMenuItem("Pin to This Desktop") With {.Checked = IsPinned(Key)}
        ' The pin state is read again at click time, so the item toggles whatever is current.
        AddHandler PinItem.Click, Sub() Pin(Key, Not IsPinned(Key))
        Menu.Items.Add(PinItem)
        Dim SharedItem As ToolStripMenuItem = AddToDesktop(Key)
        If SharedItem IsNot Nothing Then Menu.Items.Add(SharedItem)
        Menu.Items.Add(New ToolStripSeparator)
        Dim CloseItem As New ToolStripMenuItem("Close")
        AddHandler CloseItem.Click, Sub() CloseLauncherPane(Key)
        Menu.Items.Add(CloseItem)
        Menu.Items.Add(CloseAllItem)
        AddStandardList(Menu)
    End Sub

    Private Function CloseItemFor(Pane As FileViewer, Tab As SlidePanel) As ToolStripMenuItem
        Dim CloseItem As New ToolStripMenuItem("Close")
        If Pane Is Nothing Then
            'A folder pane slides back to its pin slot
            Dim Key As String = FolderPanes.Where(Function(P) P.Value Is Tab) _
                                           .Select(Function(P) P.Key).FirstOrDefault
            If Key Is Nothing Then
                CloseItem.Enabled = False
            Else
                AddHandler CloseItem.Click, Sub() RaiseLauncher(LauncherPath(Key))
            End If
        ElseIf Stays(Pane) Then
            CloseItem.Enabled = False
            CloseItem.ToolTipText = StaysWords
        Else
            AddHandler CloseItem.Click, Sub() CloseStandard(ShownKey(Pane))
        End If
        Return CloseItem
    End Function

    'One of the two standard panes that never goes away -- any desktop's
    Private Function Stays(Pane As FileViewer) As Boolean
        Return Pane Is DesktopItems OrElse Pane Is ThisPC
    End Function

    'This desktop's panes whose close can actually do something
    Private Function ClosableStandard() As List(Of FileViewer)
        ' Only named panes that are kept and aren't Items or This PC count.
        Return AllPanes.Where(Function(P) P IsNot Nothing AndAlso P.Name <> "" AndAlso Not Stays(P) AndAlso Keeps(P)).ToList
    End Function

    Private Function CloseAllItem() As ToolStripMenuItem
        Dim AllItem As New ToolStripMenuItem("Close All")
        ' Close All is disabled when only Items and This PC would remain.
        If FolderPanes.Count = 0 AndAlso ClosableStandard.Count = 0 Then
            AllItem.Enabled = False
            AllItem.ToolTipText = "Nothing but Items and This PC is on the strip."
        Else
            AddHandler AllItem.Click, Sub() CloseAllLaunchers()
        End If
        Return AllItem
    End Function

    Private Function AddToDesktop(Key As String) As ToolStripMenuItem
        If MyDesktops Is Nothing Then Return Nothing
        Dim Others As List(Of Desktop_General) = MyDesktops.OtherDesktops(Me)
        If Others.Count = 0 Then Return Nothing
        Dim SharedItem As New ToolStripMenuItem("Add to Desktop")
        For Each Other As Desktop_General In Others
            ' Each handler gets its own desktop to add to.
            Dim TheOther As Desktop_General = Other
            ' Ampersands are doubled so menus show them instead of treating them as mnemonics; a
            ' Nothing title shows as empty.
            Dim DestItem As New ToolStripMenuItem(If(TheOther.Title, "").Replace("&", "&&"))
            AddHandler DestItem.Click, Sub() AddLauncherTo(TheOther, Key)
            SharedItem.DropDownItems.Add(DestItem)
        Next
        Return SharedItem
    End Function

    Private Sub AddStandardList(Menu As ContextMenuStrip, Optional First As Boolean = False)
        If Not First Then Menu.Items.Add(New ToolStripSeparator)
        Dim PaneList As New ToolStripMenuItem("Standard Tabs")
        For Each Pane As FileViewer In AllPanes
            Dim ThisPane As FileViewer = Pane
            Dim Tab As SlidePanel = PanelFor(ThisPane)
            If Tab Is Nothing Then Continue For
            Dim ShowItem As New ToolStripMenuItem(Tab.Caption) With {.Checked = Keeps(ThisPane)}
            AddHandler ShowItem.Click, Sub() ToggleStandard(ThisPane)
            PaneList.DropDownItems.Add(ShowItem)
        Next
        Menu.Items.Add(PaneList)
        If FolderPanes.Count > 0 Then
            Dim TabList As New ToolStripMenuItem("Desktop Tabs")
            For Each Tab As KeyValuePair(Of String, SlidePanel) In
                    FolderPanes.OrderBy(Function(P) P.Value.Caption, StringComparer.CurrentCultureIgnoreCase)
                Dim TheKey As String = Tab.Key
                Dim CloseItem As New ToolStripMenuItem("Close " & Tab.Value.Caption.Replace("&", "&&"))
                AddHandler CloseItem.Click, Sub() CloseLauncherPane(TheKey)
                TabList.DropDownItems.Add(CloseItem)
            Next
            ' Close all is offered only when there is more than one tab.
            If FolderPanes.Count > 1 Then
                Dim AllTabs As New ToolStripMenuItem("Close All Desktop Tabs")
                AddHandler AllTabs.Click, Sub() CloseFolderPanes()
                TabList.DropDownItems.Add(AllTabs)
            End If
            Menu.Items.Add(TabList)
        End If
    End Sub

    Public Sub CloseFolderPanes()
        Furnish()
        Using New Held(Me)
            ' Keys are copied first so closing a pane can change FolderPanes without breaking the
            ' loop.
            For Each Key As String In FolderPanes.Keys.ToArray
                DismissFolderPane(Key)
            Next
        End Using
    End Sub

    'Unpins a folder pane and closes it
    Public Sub DismissFolderPane(Key As String)
        Furnish()
        ' Removes every pinned entry that correlates with the key, not only an exact match.
        Kept.RemoveAll(Function(P) Correlates(P, Key))
        CloseFolderPane(Key)
    End Sub

#End Region

#Region "Serialization"

    'Gets/sets pinned pane locations

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property PinnedFolders As String
        Get
            Furnish()
            ' Windows paths can't contain "|", so it serves as the separator.
            Return String.Join("|", Kept)
        End Get
        Set(value As String)
            Furnish()
            Kept.Clear()
            ' Empty and blank entries are skipped and the rest trimmed; duplicates are kept as
            ' given.
            For Each Key As String In (If(value, "").Split({"|"}, StringSplitOptions.RemoveEmptyEntries))
                If Key.Trim = "" Then Continue For
                Kept.Add(Key.Trim)
            Next
        End Set
    End Property

    'Gets/sets panes dropped off a hidden strip
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property HiddenPanes As String
        Get
            Furnish()
            Return String.Join("|", Dropped)
        End Get
        Set(value As String)
            Furnish()
            Dropped.Clear()
            Dim Relocated As New List(Of String)
            For Each Item As String In (If(value, "").Split({"|"}, StringSplitOptions.RemoveEmptyEntries))
                Dim Name As String = Item.Trim
                If Name = "" Then Continue For
                ' A name PaneNames maps elsewhere counts as relocated, not hidden; repeats of a
                ' current name are added once.
                If PaneNames.CurrentPane(Name) <> Name Then
                    Relocated.Add(Name)
                ElseIf Not Dropped.Contains(Name) Then
                    Dropped.Add(Name)
                End If
            Next
            'Hide the items pane if all the retired panes were hidden
            If PaneNames.RetiredPanes.All(Function(N) Relocated.Contains(N)) _
               AndAlso Not Dropped.Contains(NameOf(DesktopItems)) Then Dropped.Add(NameOf(DesktopItems))
        End Set
    End Property

    'Gets/sets wide/tall launcher frames
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LauncherExtent As Integer
        Get
            Furnish()
            Return Panes.PanelExtent
        End Get
        Set(value As Integer)
            Furnish()
            ' Zero or negative values leave the current extent in place.
            If value > 0 Then Panes.PanelExtent = value
        End Set
    End Property

    Private Sub Panes_Resized() Handles Panes.Resized
        Remember()
    End Sub

    'Gets/sets pane display order
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property PaneOrder As String
        Get
            Furnish()
            'Two groups, split by a double bar
            If Not Panes.IsArranged Then Return ""
            ' Example: tops A and B, ends C give "A|B||C"; the setter splits on the double bar
            ' first.
            Return String.Join("|", Panes.TopCaptions) & "||" & String.Join("|", Panes.EndCaptions)
        End Get
        Set(value As String)
            ' A blank value leaves the current arrangement as it is.
            If String.IsNullOrWhiteSpace(value) Then Exit Property
            Furnish()
            ' StringSplitOptions.None keeps an empty top group, so "||Items" still gives Groups(0)
            ' = "" and puts Items in the end group.
            Dim Groups() As String = value.Split({"||"}, StringSplitOptions.None)
            ' Seen is shared by both groups, so a name is placed once, in the first group that
            ' lists it, ignoring case.
            Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim TopPanes() As String = Translated(Groups(0), Seen)
            Dim BottomPanes() As String = If(Groups.Length > 1, Translated(Groups(1), Seen), {})
            Panes.Arrange(TopPanes, BottomPanes)
        End Set
    End Property

    Private Shared Function Translated(Group As String, Seen As HashSet(Of String)) As String()
        Dim Names As New List(Of String)
        For Each Item As String In Group.Split({"|"}, StringSplitOptions.RemoveEmptyEntries)
            Dim Name As String = PaneNames.Current(Item.Trim)
            ' Names that translate to "" are dropped.
            If Name <> "" AndAlso Seen.Add(Name) Then Names.Add(Name)
        Next
        Return Names.ToArray
    End Function

    Private Sub Panes_Reordered() Handles Panes.Reordered
        Remember()
    End Sub

    'Gets/sets the named shown panes
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShownPanes As String
        Get
            Furnish()
            Return String.Join("|", Raised)
        End Get
        Set(value As String)
            Furnish()
            Raised.Clear()
            For Each Name As String In (If(value, "").Split({"|"}, StringSplitOptions.RemoveEmptyEntries))
                Dim Pane As String = Name.Trim
                ' Only names that are still current are restored; retired names are dropped.
                If Pane = "" OrElse PaneNames.CurrentPane(Pane) <> Pane Then Continue For
                Raised.Add(Pane)
            Next
        End Set
    End Property

#End Region

#Region "Pinning and Correlation"

    'Tell if a folder is pinned
    Public Function IsPinned(FullPath As String) As Boolean
        Furnish()
        ' Matches through Correlates rather than string equality.
        Return Kept.Any(Function(P) Correlates(P, FullPath))
    End Function

    'Pin or unpin a folder path
    Public Sub Pin(FullPath As String, Wanted As Boolean)
        Furnish()
        Dim Key As String = Settled(FullPath)
        ' Every correlated entry is removed first, so pinning never leaves duplicates and
        ' unpinning clears all matches.
        Kept.RemoveAll(Function(P) Correlates(P, Key))
        If Wanted Then Kept.Add(Key)
        Remember()
    End Sub

#End Region

End Class
