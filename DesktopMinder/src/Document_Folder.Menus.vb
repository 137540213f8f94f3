' Builds the folder view's menus: the column chooser, the Document menu of things to make, Sort,
' View with its layouts and toggles, and the menu of the list's empty space. Menus with dropdowns
' are built with a placeholder entry and refilled on DropDownOpening, so ticks and enabled entries
' follow the folder as it is when the menu opens. Layout choices run through Choose into ViewMode
' and IconSide, which save a layout string made by Stated; Reading turns that string back into a
' view and icon side. New items are made in the folder that Here returns, then Arrive sets Awaited
' so that Reached can select the item, and maybe start renaming it, once the refreshed listing
' holds it. Icons go into the small and large image lists in pairs, so one slot index names the
' same picture in both.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports System.Runtime.InteropServices
Imports System.Runtime.Versioning
Imports FenreVel
Imports ReusableTasks

Imports System.Windows.Forms.VisualStyles.VisualStyleElement


Partial Public Class Document_Folder
    Inherits Document_Base

    'checks here are/were with IO.Directory.Exists


    'the value of SortKey when a manual sort is known to need to preserve the present listing order.

#Region "opening"
#End Region 'opening

    ''' <summary>
    ''' Fills a column chooser: a bold heading, the flat-folder column only while _FlatOn, the
    ''' columns every kind has, then one submenu for each file kind present. Columns that Answerable
    ''' rejects are left out, and a kind left with none gets no submenu at all.
    ''' </summary>
    Private Sub AddColumnChoices(Into As ToolStripItemCollection)
        Into.Add(New ToolStripLabel("Columns") With {.Font = Boldface})
        Into.Add(New ToolStripSeparator)
        If _FlatOn Then
            Into.Add(ColumnChoice(FolderColumns.FlatFolder))
        End If
        For Each Column As FolderColumn In FolderColumns.Universal.Where(AddressOf Answerable)
            Into.Add(ColumnChoice(Column))
        Next
        For Each Kind As FileKind In Present
            Dim These As List(Of FolderColumn) = FolderColumns.OfKind(Kind).Where(AddressOf Answerable).ToList
            If These.Count = 0 Then Continue For
            Dim Sub_ As New ToolStripMenuItem(FolderColumns.KindName(Kind))
            For Each Column As FolderColumn In These
                Sub_.DropDownItems.Add(ColumnChoice(Column))
            Next
            Into.Add(Sub_)
        Next
    End Sub

    ''' <summary>
    ''' The entry is ticked when a shown column has the same key. The key is copied to a local so
    ''' the click toggles that column by its key.
    ''' </summary>
    Private Function ColumnChoice(Column As FolderColumn) As ToolStripMenuItem
        Dim Key As String = Column.Key
        Dim Choice As New ToolStripMenuItem(Column.Caption) With {
            .Checked = Showing.Any(Function(c As FolderColumn) c.Key = Key)
        }
        AddHandler Choice.Click, Sub(Me_, e) ToggleColumn(Key)
        Return Choice
    End Function

    ''' <summary>
    ''' The header reports a screen point, so the menu is popped with OnScreen True.
    ''' </summary>
    Private Sub List_HeaderMenuWanted(Where As Point) Handles List.HeaderMenuWanted
        Pop(ColumnsMenu(), Where, True)
    End Sub

    Public Property ViewMode As View
        Get
            Return List.View
        End Get
        Set(wanted As View)
            ' Setting the view already in use does nothing: no refit, no save and no restart of
            ' Sweep.
            If List.View = wanted Then Exit Property
            List.View = wanted
            FitList()
            If Settings IsNot Nothing Then
                RememberLayout(wanted.ToString)
                Recorded(Settings.Save)
            End If
            ' Stop then Start makes Sweep begin again from this change rather than carry on from
            ' an earlier start.
            Sweep.Stop()
            Sweep.Start()
        End Set
    End Property

    Private Sub RememberLayout(Value As String)

        ' Details is saved with SetLaidOutAlways rather than SetLaidOut when the folder would
        ' otherwise open another way: Mailboxes gives it a layout, its recorded look names a
        ' layout other than Details, or LayoutForPictures picks one from its picture count. Any
        ' other value, or Details with none of these, goes through SetLaidOut.
        If Value = "Details" AndAlso CurrentFolder IsNot Nothing AndAlso
           (Mailboxes.LayoutFor(CurrentFolder.FullName) <> "" OrElse LaidOutOtherwise() OrElse OpensOnPictures()) Then _
            Settings.SetLaidOutAlways(Value) : Exit Sub

        Settings.SetLaidOut(Value)
    End Sub

    Private Function LaidOutOtherwise() As Boolean
        ' Without a current folder, or without a recorded look for it, this is False.
        Dim Look As FolderLook = If(CurrentFolder Is Nothing, Nothing, Looks(CurrentFolder.FullName))
        Return Look IsNot Nothing AndAlso Look.Layout <> "" AndAlso Not Look.Layout.Equals("Details", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function Enlarged(Icon As Image) As Image
        ' At medium side or below, or when the icon is already as wide as the big side, the icon
        ' is used as it is.
        If Icon Is Nothing OrElse _Side <= MediumSide Then Return Icon
        If Icon.Width >= BigSide() Then Return Icon
        Dim Enlarge As Bitmap = Nothing
        Try
            '    16:14:27.046729  7000 Desktop_Minder.rte ERROR:     System.ArgumentException: Parameter is not valid.
            ' When I make a registry shortcut 



            Enlarge = New Bitmap(BigSide(), BigSide())
            Using g = System.Drawing.Graphics.FromImage(Enlarge)
                g.DrawImage(Icon, (Enlarge.Width - Icon.Width) \ 2, (Enlarge.Height - Icon.Height) \ 2, Icon.Width, Icon.Height)
            End Using
            Return Enlarge

        Catch ex As Exception
            ' The half-made bitmap is disposed and the original icon is used instead, so a failure
            ' still yields a picture.
            If Enlarge IsNot Nothing Then Enlarge.Dispose()
            Return Icon
        End Try
    End Function

    Private Function Remember(Key As String, Small As Image, Large As Image) As Integer
        ' An empty key or a missing image gives -1, and so does a failed add; a key seen before
        ' gets back its old slot without adding anything.
        If Key = "" OrElse Small Is Nothing OrElse Large Is Nothing Then Return -1
        Dim Found As Integer
        If Slots.TryGetValue(Key, Found) Then Return Found
        ' The new slot is the count before adding, because Add appends at the end of the list.
        Dim Wanted As Integer = Icons.Images.Count
        Try
            Icons.Images.Add(Small)
            Big.Images.Add(Large)
        Catch ex As Exception

        End Try
        ' If either Add threw, Level trims the longer list back so both stay the same length, and
        ' the count check then returns -1 without recording the key.
        Level()
        If Icons.Images.Count <> Wanted + 1 Then Return -1
        Slots(Key) = Wanted
        Return Wanted
    End Function

    Friend Shared Function Fitted(Picture As Image, Side As Integer) As Image
        ' Square pictures come back unchanged, whatever their size; only non-square ones are
        ' fitted.
        If Picture Is Nothing OrElse Side <= 0 Then Return Picture
        If Picture.Width = Picture.Height Then Return Picture
        Try
            Dim Square As New Bitmap(Side, Side, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(Square)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                g.Clear(Color.Transparent)
                ' The smaller ratio keeps the whole picture inside the square. A 200×100 picture
                ' into 64 gives 0.32, so it becomes 64×32 and is drawn at (0, 16).
                Dim Ratio As Double = Math.Min(Side / Picture.Width, Side / Picture.Height)
                ' Math.Max keeps a very thin picture at least one pixel across.
                Dim Width As Integer = Math.Max(1, CInt(Picture.Width * Ratio))
                Dim Height As Integer = Math.Max(1, CInt(Picture.Height * Ratio))
                g.DrawImage(Picture, New Rectangle((Side - Width) \ 2, (Side - Height) \ 2, Width, Height))
            End Using
            Return Square
        Catch ex As Exception
            Return Picture
        End Try
    End Function

    ''' <summary>
    ''' Trims whichever image list is longer from its end until both hold the same count, so a slot
    ''' in Icons and the same slot in Big match. An exception stops the trimming where it stands.
    ''' </summary>
    Private Sub Level()
        Try
            Do While Icons.Images.Count > Big.Images.Count
                Icons.Images.RemoveAt(Icons.Images.Count - 1)
            Loop
            Do While Big.Images.Count > Icons.Images.Count
                Big.Images.RemoveAt(Big.Images.Count - 1)
            Loop
        Catch ex As Exception

        End Try
    End Sub

    Private Function Filing() As ToolStripMenuItem
        Dim File As New ToolStripMenuItem("Document")
        ' The empty entry gives the item a dropdown to open; FillFiling replaces it with the real
        ' entries each time it opens.
        File.DropDownItems.Add(New ToolStripMenuItem(""))
        AddHandler File.DropDownOpening, Sub(_Menu, _Event) FillFiling(File)
        Return File
    End Function

    Private Function Here() As String
        ' Only a folder that exists as a directory now is returned; otherwise, or if the check
        ' throws, the result is empty, which the New entries and Paste treat as nowhere to act.
        Dim Folder As String = PasteInto()
        Try
            If Folder <> "" AndAlso IO.Directory.Exists(Folder) Then Return Folder
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Function ChosenPaths() As List(Of String)
        Dim Paths As New List(Of String)
        If List Is Nothing Then Return Paths
        For Each Item As ListViewItem In List.SelectedItems
            ' Each item's Tag holds its path; items whose Tag is not a non-empty string are
            ' skipped.
            Dim Path As String = TryCast(Item.Tag, String)
            If Not String.IsNullOrEmpty(Path) Then Paths.Add(Path)
        Next
        Return Paths
    End Function

    Private Sub AddFolder()
        Dim Folder As String = Here()
        If Folder = "" OrElse ClosedFolders.Closed(Folder) Then Exit Sub
        ' The name is taken from the present time to the second.
        Dim Leaf As String = "Folder_" & Date.Now.ToString("yyMMdd_HHmmss")
        Dim Full As String = IO.Path.Combine(Folder, Leaf)
        Dim Count As Integer
        ' A name already used by a file or a folder gets -1, -2 and so on appended, for at most
        ' 100 tries.
        Do While (IO.File.Exists(Full) OrElse IO.Directory.Exists(Full)) AndAlso Count < 100
            Count += 1
            Full = IO.Path.Combine(Folder, Leaf & "-" & CStr(Count))
        Loop
        Try
            IO.Directory.CreateDirectory(Full)
        Catch ex As Exception
            SuperMessages.MsgBox("Could not make " & IO.Path.GetFileName(Full) & ":" & vbCrLf & vbCrLf & ex.Message,
                                 "New", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
        ' True asks for the new folder to be put into renaming once it shows in the list.
        Arrive(Full, True)
    End Sub

    Private Sub AddNew(Kind As NewFile)
        Dim Folder As String = Here()
        If Kind Is Nothing OrElse Folder = "" OrElse ClosedFolders.Closed(Folder) Then Exit Sub
        ' ItemMenu.Free chooses a name not yet taken in the folder, and the kind's Make delegate
        ' writes the file under it.
        Dim Full As String = ItemMenu.Free(Folder, Kind)
        Try
            Kind.Make.Invoke(Full)
        Catch ex As Exception
            SuperMessages.MsgBox("Could not make " & IO.Path.GetFileName(Full) & ":" & vbCrLf & vbCrLf & ex.Message,
                                 "New", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
        Arrive(Full, True)
    End Sub

    Private Sub AddWebShortcut()
        Dim Folder As String = Here()
        If Folder = "" OrElse ClosedFolders.Closed(Folder) Then Exit Sub
        Using AskFor As New WebShortcutDialog
            ' The dialog is owned by the form holding Onscreen, when there is one.
            If AskFor.ShowDialog(Onscreen?.FindForm) <> DialogResult.OK Then Exit Sub
            ' Write returns the path it made; an empty result means no shortcut was written.
            Dim Written As String = WebShortcuts.Write(Folder, AskFor.SiteName, AskFor.Address)
            If Written = "" Then
                SuperMessages.MsgBox("Could not make a shortcut to " & AskFor.Address & ".",
                                     "New Shortcut", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' False: the shortcut is selected but not put into renaming.
            Arrive(Written, False)
        End Using
    End Sub

    Private Sub AddProgramShortcut()
        Dim Folder As String = Here()
        If Folder = "" OrElse ClosedFolders.Closed(Folder) Then Exit Sub
        Dim Program As String = ProgramShortcuts.Choose(Onscreen)
        ' An empty path from Choose means no program was picked.
        If Program = "" Then Exit Sub
        Dim Written As String = ProgramShortcuts.Write(Folder, Program)
        If Written = "" Then
            SuperMessages.MsgBox("Could not make a shortcut to " & IO.Path.GetFileName(Program) & ".",
                                 "New Shortcut", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Arrive(Written, False)
    End Sub

    Private Sub AddSocialSites()
        Dim Folder As String = Here()
        If Folder = "" OrElse ClosedFolders.Closed(Folder) Then Exit Sub
        Dim Last As String = ""
        ' Sites that already have a shortcut in the folder are skipped, so repeating this makes no
        ' duplicates.
        For Each Site As WebShortcuts.Site In WebShortcuts.Social
            If WebShortcuts.Has(Folder, Site.Name) Then Continue For
            Dim Made As String = WebShortcuts.Write(Folder, Site.Name, Site.Address)
            If Made <> "" Then Last = Made
        Next
        ' Only the last shortcut written is selected; if none were written, the view is not
        ' refreshed.
        If Last <> "" Then Arrive(Last, False)
    End Sub

    Private Sub Arrive(FullPath As String, Naming_ As Boolean)
        ' Reached reads Awaited and AwaitedNaming once the refreshed listing is in place.
        Awaited = FullPath
        AwaitedNaming = Naming_
        RefreshView()
    End Sub

    Private Sub Reached()
        'NavigateTo will still have completed when dropped here

        Dim Wanted As String = Awaited
        ' The awaited item is found by the path in its Tag.
        Dim Item As ListViewItem = List.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i As ListViewItem) CStr(i.Tag) = Wanted)
        If Item Is Nothing Then
            ' While the folder is on a remote volume the wait is kept, so a later listing can
            ' still select the item; anywhere else it is dropped.
            If CurrentFolder Is Nothing OrElse Not Volumes.IsRemote(CurrentFolder.FullName) Then Awaited = ""
            Exit Sub
        End If
        Awaited = ""
        ' The new item becomes the only selection, gets focus and is scrolled into view.
        List.SelectedItems.Clear()
        Item.Selected = True
        Item.Focused = True
        Item.EnsureVisible()
        ' Renaming is started through Later rather than at once.
        If AwaitedNaming Then Later(Sub() EditName(CStr(Item.Tag)))
    End Sub

    Private Sub Unheld()
        ' The flag is cleared before the relist is queued, so one debt gives one relist.
        If Not Owed Then Exit Sub
        Owed = False
        Later(Sub() Relist())
    End Sub

    Private Function Sorting() As ToolStripMenuItem
        Dim Sort_ As New ToolStripMenuItem("Sort")
        ' The empty entry lets the menu open; FillSort replaces it each time.
        Sort_.DropDownItems.Add(New ToolStripMenuItem(""))
        AddHandler Sort_.DropDownOpening, Sub(Menu, _Event) FillSort(Sort_)
        Return Sort_

    End Function

    Public Sub SortOn(Key As String, Ascending As Boolean)
        ' An empty key is ignored, and so is None (NoSort) while the folder's files are not plain.
        If String.IsNullOrEmpty(Key) OrElse (Key = NoSort AndAlso Not PlainFiles()) Then Exit Sub
        ' Moving to None from a real sort with no hand order yet captures the present listing
        ' order as the arranged order and saves it, so None starts from what is on screen.
        If Key = NoSort AndAlso SortKey <> NoSort AndAlso Arranged.Count = 0 Then
            Arrange(ListedNames)
            If Settings IsNot Nothing Then Settings.SetOrder(Arranged)
        End If
        SortKey = Key
        SortAscending = Ascending
        If Settings IsNot Nothing Then
            Settings.SetSort(SortKey, SortAscending)
            Recorded(Settings.Save)
        End If
        ' Navigating to the same folder again relists it in the new order.
        If CurrentFolder IsNot Nothing Then NavigateTo(CurrentFolder.FullName, False, False, False)
    End Sub

    Public ReadOnly Property SortedBy As String
        Get
            Return SortKey
        End Get
    End Property

    Public ReadOnly Property SortedAscending As Boolean
        Get
            Return SortAscending
        End Get
    End Property

    ''' <summary>
    ''' The direction a newly chosen key starts in: Name, Type and Folder ascending, every other key
    ''' descending.
    ''' </summary>
    Private Shared Function Natural(Key As String) As Boolean
        Return Key = "Name" OrElse Key = "Type" OrElse Key = "Folder"
    End Function

    Private Function Layouts() As ToolStripMenuItem
        Dim Arrange_ As New ToolStripMenuItem("View")

        ' Each layout entry's Tag holds the string Stated makes for it, which FillLayouts compares
        ' to tick the layout in use.
        Add(Arrange_, "List", View.List)
        Add(Arrange_, "List Details", View.Details)
        Add(Arrange_, "Extra Large Icons", View.LargeIcon, ExtraLargeSide)
        Add(Arrange_, "Large Icons", View.LargeIcon, LargeSide)
        Add(Arrange_, "Medium Icons", View.LargeIcon)

        Arrange_.DropDownItems.Add(New ToolStripSeparator)

        ' FillLayouts finds this and the other toggles by caption, so a changed caption must also
        ' be changed there.
        Dim Show As New ToolStripMenuItem("Hidden") With {.CheckOnClick = True}
        AddHandler Show.Click, AddressOf ToggleHidden
        Arrange_.DropDownItems.Add(Show)

        Dim Extensions As New ToolStripMenuItem("Extensions") With {.CheckOnClick = True}
        AddHandler Extensions.Click, AddressOf ToggleExtensions
        Arrange_.DropDownItems.Add(Extensions)

        Dim WatchedItem As ToolStripMenuItem = WatchedMenu()
        Arrange_.DropDownItems.Add(WatchedItem)

        Arrange_.DropDownItems.Add(FlattenItem())
        Arrange_.DropDownItems.Add(BulkMenuItem())

        Arrange_.DropDownItems.Add(New ToolStripSeparator)
        ' The shortcut text is only shown; it comes from KeyMap for the folder editor's Refresh.
        Dim Re As New ToolStripMenuItem("Refresh") With {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Folder, KeyVerb.Refresh)}
        AddHandler Re.Click, Sub() RefreshView()
        Arrange_.DropDownItems.Add(Re)
        ' The ticks are brought up to date each time the menu opens, not when it is built.
        AddHandler Arrange_.DropDownOpening, Sub(Menu, _Event) FillLayouts(TryCast(Menu, ToolStripMenuItem))
        Return Arrange_
    End Function

    ' The Hidden entry of the View menu: hidden items shown, or not.
    Private Sub ToggleHidden(sender As Object, e As EventArgs)
        ShowHidden = Not ShowHidden
    End Sub

    ' The Extensions entry of the View menu: extensions shown, or not.
    Private Sub ToggleExtensions(sender As Object, e As EventArgs)
        ShowExtensions = Not ShowExtensions
    End Sub

    Private Function FlattenItem() As ToolStripMenuItem
        Dim Flat As New ToolStripMenuItem("Flatten")
        ' The click flips Flatten; FlattenStated sets how the entry looks, here and again on each
        ' opening.
        AddHandler Flat.Click, Sub() Flatten = Not Flatten
        FlattenStated(Flat)
        Return Flat
    End Function

    Private Sub FlattenStated(Entry As ToolStripMenuItem)
        ' An empty reason means flattening is allowed; a check that throws leaves it empty.
        Dim WhyNot As String = ""
        Try
            If CurrentFolder IsNot Nothing Then WhyNot = FlatTree.WhyNotFlattened(CurrentFolder.FullName)
        Catch ex As Exception
        End Try
        ' The entry is hidden when Flattens is False, and disabled, with the reason in its
        ' tooltip, when FlatTree gives one.
        Entry.Visible = Flattens()
        Entry.Enabled = (WhyNot = "")
        Entry.Checked = IsFlattened
        Entry.ToolTipText = If(WhyNot = "", "Lists everything in the folders below as well, in one list", "Flatten, but " & WhyNot)
    End Sub

    Private Sub Add(Menu As ToolStripMenuItem, Caption As String, Wanted As View, Optional Side As Integer = MediumSide)
        ' Medium Icons takes the default MediumSide, so its Tag is plain LargeIcon rather than a
        ' side.
        Dim Added As New ToolStripMenuItem(Caption) With {.Tag = Stated(Wanted, Side)}
        AddHandler Added.Click, Sub(What_, e) Choose(Wanted, Side)
        Menu.DropDownItems.Add(Added)
    End Sub

    Public Property IconSide As Integer
        Get
            Return _Side
        End Get
        Set(wanted As Integer)
            ' Setting the side already in use does nothing, even if the view is not icons.
            If _Side = wanted Then Exit Property
            _Side = wanted
            If Settings IsNot Nothing Then
                RememberLayout(Stated(View.LargeIcon, _Side))
                Recorded(Settings.Save)
            End If
            ' The view is set directly, not through ViewMode, so FitList and the Sweep restart do
            ' not run here; the relist by NavigateTo follows instead.
            List.View = View.LargeIcon
            If Me.CurrentFolder IsNot Nothing Then NavigateTo(CurrentFolder.FullName, False, False, False)
        End Set
    End Property

    ''' <summary>
    ''' Starts a saved layout for icons larger than medium, followed by the side in pixels.
    ''' </summary>
    Private Const SidePrefix As String = "Icons:"

    Private Shared Function Stated(Wanted As View, Side As Integer) As String
        ' Views other than icons are saved by their name, such as List or Details; icons at medium
        ' or below as LargeIcon; larger ones as the prefix and the side, so a side of 96 gives
        ' Icons:96.
        If Wanted <> View.LargeIcon Then Return Wanted.ToString
        If Side <= MediumSide Then Return View.LargeIcon.ToString
        Return SidePrefix & Side.ToString
    End Function

    Private Function BigSide() As Integer
        ' The large image list is sized by the chosen icon side.
        Return _Side
    End Function

    Private Sub Reading(Said As String)
        ' The side goes back to medium first, so a saved layout without a side leaves medium
        ' icons.
        _Side = MediumSide
        If Said Is Nothing OrElse Not Said.StartsWith(SidePrefix, StringComparison.OrdinalIgnoreCase) Then
            ' The word ExtraLarge is also read, as the largest side in icon view; any other string
            ' leaves the view as it is.
            If String.Equals(Said, "ExtraLarge", StringComparison.OrdinalIgnoreCase) Then _Side = ExtraLargeSide : List.View = View.LargeIcon
        Else
            Dim Wanted As Integer
            ' The number is clamped to MediumSide through ExtraLargeSide; a number that will not
            ' parse keeps MediumSide but still switches to icons.
            If Integer.TryParse(Said.Substring(SidePrefix.Length), Wanted) Then _Side = Math.Max(MediumSide, Math.Min(ExtraLargeSide, Wanted))
            List.View = View.LargeIcon
        End If
    End Sub

    Private Shared Function Offered(Wanted As View) As Boolean
        Select Case Wanted
            ' Only Details, List and LargeIcon are offered; SmallIcon and Tile give False.
            Case View.Details, View.List
                Return True
        End Select
        Return Wanted = View.LargeIcon
    End Function

    Private Function Showing_() As String
        ' The layout in use, as the same string the layout entries keep in their Tag.
        Return Stated(List.View, _Side)
    End Function
#Region "opening"

    Private Sub Choose(Wanted As View, Side As Integer)
        ' A choice is pinned when the folder is still deciding how to open, or opened on a layout
        ' picked from its pictures; both states end here either way.
        Dim Pinning As Boolean = _Deciding OrElse _OpenedAs <> ""
        _Deciding = False
        _OpenedAs = ""
        ' Icons at the same side go through ViewMode only; at a new side IconSide saves and
        ' relists.
        If Wanted = View.LargeIcon Then
            If _Side = Side Then
                ViewMode = View.LargeIcon
            Else
                IconSide = Side
            End If
        Else
            ' IconSide switches the list to icons, so ViewMode must come after it for the wanted
            ' view to be the one left.
            IconSide = MediumSide
            ViewMode = Wanted
        End If
        If Pinning Then Pinned(Wanted, If(Wanted <> View.LargeIcon, MediumSide, Side))
    End Sub

    Private Sub Pinned(Wanted As View, Side As Integer)
        ' Nothing is pinned when the folder already has a saved layout, or when the view on screen
        ' does not match the choice.
        If Settings Is Nothing OrElse Settings.LaidOut() <> "" Then Exit Sub
        Dim Pin As String = Stated(Wanted, Side)
        If Showing_() = Pin Then Settings.SetLaidOutAlways(Pin) : Recorded(Settings.Save)
    End Sub

    Private Function Opening(Said As String) As String
        ' Needs a current folder. Folders are told apart by their Keyed path, ignoring case, and a
        ' new folder resets the opening state.
        Dim Current As String = Keyed(CurrentFolder.FullName)
        Dim Was As Boolean = Not String.Equals(Current, _OpeningOf, StringComparison.OrdinalIgnoreCase)
        If Was Then
            _OpeningOf = Current
            _OpenedAs = ""
            _Deciding = False
        End If
        ' A saved layout wins and ends any deciding.
        If Said <> "" Then
            _OpenedAs = ""
            _Deciding = False
            Return Said
        Else
            ' The first call in a new folder returns empty and starts deciding; later calls in the
            ' same folder return the layout Decided chose.
            If Was Then _Deciding = True
            Return _OpenedAs
        End If
    End Function

    Private Sub Decided()
        _Deciding = False
        ' A folder with a saved layout keeps it and is not laid out by its pictures.
        If Settings Is Nothing OrElse Settings.LaidOut() <> "" Then Exit Sub
        ' Uses the counts that CountPictures left from the listing.
        _OpenedAs = LayoutForPictures(_PicturesHere, _ShownHere)
        If _OpenedAs = "" Then Exit Sub
        Reading(_OpenedAs)
        ' The large image list is resized to the side that Reading set.
        Big.ImageSize = New Size(BigSide, BigSide)

    End Sub

    Private Sub CountPictures(Everything As List(Of IO.FileSystemInfo))
        Dim ImageCount As Integer
        For Each Entry As IO.FileSystemInfo In Everything
            ' Folders never count as pictures but are counted in the total; 3 folders and 5 files,
            ' 4 of them pictures, give 4 and 8.
            If Not TypeOf Entry Is IO.DirectoryInfo AndAlso FileKinds.KindOf(Entry.FullName, False) = FileKind.Picture Then ImageCount += 1
        Next
        _PicturesHere = ImageCount
        _ShownHere = Everything.Count
    End Sub

    Private Function OpensOnPictures() As Boolean
        ' True when LayoutForPictures would choose a layout from the present counts.
        Return LayoutForPictures(_PicturesHere, _ShownHere) <> ""
    End Function

#End Region 'opening

    Private Sub AddLayout(Menu As ContextMenuStrip, Caption As String, Wanted As View, Optional Side As Integer = MediumSide)
        ' The tick is set as the entry is made, since this menu is built anew for each showing.
        Dim Added As New ToolStripMenuItem(Caption) With {
            .Checked = (Showing_() = Stated(Wanted, Side))
        }
        AddHandler Added.Click, Sub(What_, e) Choose(Wanted, Side)
        Menu.Items.Add(Added)
    End Sub

    ''' <summary>
    ''' The Document menu as it opens: what can be made here (a folder, each kind of new file, the
    ''' shortcuts, and what this kind of folder adds), then Paste and what the place itself offers.
    ''' </summary>
    Private Sub FillFiling(Menu As ToolStripMenuItem)
        ' Clearing also removes the placeholder, and the entries are rebuilt for the present
        ' folder and clipboard.
        Menu.DropDownItems.Clear()
        For Each Item As ToolStripItem In SpaceItems()
            Menu.DropDownItems.Add(Item)
        Next
    End Sub

    ''' <summary>
    ''' The menu of the list's empty space: the Document menu's entries, then the views and Refresh.
    ''' </summary>
    Private Function SpaceMenu() As ContextMenuStrip
        Dim Menu As New ContextMenuStrip()
        ' SpaceItems makes new items on each call, so this menu and the Document menu hold
        ' separate objects; a ToolStripItem belongs to only one strip at a time.
        Menu.Items.AddRange(SpaceItems().ToArray())
        Menu.Items.Add(New ToolStripSeparator)
        AddLayout(Menu, "List", View.List)
        AddLayout(Menu, "List Details", View.Details)
        AddLayout(Menu, "Extra Large Icons", View.LargeIcon, ExtraLargeSide)
        AddLayout(Menu, "Large Icons", View.LargeIcon, LargeSide)
        AddLayout(Menu, "Medium Icons", View.LargeIcon)
        Menu.Items.Add(New ToolStripSeparator)
        Dim Re As New ToolStripMenuItem("Refresh") With {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Folder, KeyVerb.Refresh)}
        AddHandler Re.Click, Sub(s, e) RefreshView()
        Menu.Items.Add(Re)
        Return Menu
    End Function

    Private Function SpaceItems() As List(Of ToolStripItem)
        Dim Items As New List(Of ToolStripItem)
        Dim Where As String = Here()
        ' New and Paste are enabled only when the folder exists, is not closed and
        ' ShellFiles.CanModify allows it.
        Dim Changeable As Boolean = Where <> "" AndAlso Not ClosedFolders.Closed(Where) AndAlso ShellFiles.CanModify(Where)

        Dim Making As New ToolStripMenuItem("New") With {.Enabled = Changeable}
        Dim Folder As New ToolStripMenuItem("Folder")
        AddHandler Folder.Click, Sub(s, e) AddFolder()
        Making.DropDownItems.Add(Folder)
        Dim Shortcut As New ToolStripMenuItem("Shortcut")
        Dim Web As New ToolStripMenuItem("Website...")
        AddHandler Web.Click, Sub(s, e) AddWebShortcut()
        Dim App As New ToolStripMenuItem("App...")
        AddHandler App.Click, Sub(s, e) AddProgramShortcut()
        Dim Social As New ToolStripMenuItem("Social Sites")
        AddHandler Social.Click, Sub(s, e) AddSocialSites()
        Shortcut.DropDownItems.AddRange(New ToolStripItem() {Web, App, Social})
        Making.DropDownItems.Add(Shortcut)
        ' The separator is added only when there are kinds of blank file to list after it.
        Dim Kinds As List(Of NewFile) = Document_Type_Registry.Blanks()
        If Kinds.Count > 0 Then Making.DropDownItems.Add(New ToolStripSeparator)
        ' Kinds are ordered by Rank, then by Caption.
        For Each Kind As NewFile In Kinds.OrderBy(Function(K) K.Rank).ThenBy(Function(K) K.Caption)
            Dim Blank As NewFile = Kind
            Dim Entry As New ToolStripMenuItem(Blank.Caption)
            AddHandler Entry.Click, Sub(s, e) AddNew(Blank)
            Making.DropDownItems.Add(Entry)
        Next
        ' Entries the folder's own kind adds go last, after a separator.
        Dim Own As List(Of ToolStripItem) = If(Where = "", Nothing, NewItems(Where))
        If Own IsNot Nothing AndAlso Own.Count > 0 Then
            Making.DropDownItems.Add(New ToolStripSeparator)
            Making.DropDownItems.AddRange(Own.ToArray())
        End If
        Items.Add(Making)

        ' Paste also needs ItemMenu.Waiting; after pasting into Where, the view is refreshed.
        Dim Pasting As New ToolStripMenuItem("Paste") With {.Enabled = Changeable AndAlso ItemMenu.Waiting()}
        AddHandler Pasting.Click, Sub(s, e) ItemMenu.Paste(Where, List, AddressOf RefreshView)
        Items.Add(Pasting)

        ' What the place itself offers follows a separator, and only when there is a folder.
        Dim Placed As List(Of ToolStripItem) = If(Where = "", Nothing, PlaceItems(Where))
        If Placed IsNot Nothing AndAlso Placed.Count > 0 Then
            Items.Add(New ToolStripSeparator)
            Items.AddRange(Placed)
        End If
        Return Items
    End Function

    ''' <summary>
    ''' The Sort menu as it opens: Name and each column shown, None (the order arranged by hand)
    ''' where the files are plain, then the direction; the present choices ticked.
    ''' </summary>
    Private Sub FillSort(Menu As ToolStripMenuItem)
        Menu.DropDownItems.Clear()
        ' Name is always offered first, then each shown column by its key and caption.
        Dim Keys As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)(FolderColumns.NameKey, "Name")}
        For Each Column As FolderColumn In Showing
            Keys.Add(New KeyValuePair(Of String, String)(Column.Key, Column.Caption))
        Next
        If PlainFiles() Then Keys.Add(New KeyValuePair(Of String, String)(NoSort, "None"))
        For Each Pair As KeyValuePair(Of String, String) In Keys
            Dim Key As String = Pair.Key
            Dim Item As New ToolStripMenuItem(Pair.Value) With {.Checked = String.Equals(Key, SortKey, StringComparison.OrdinalIgnoreCase)}
            ' Choosing the ticked key again keeps its direction; a new key starts in the direction
            ' Natural gives it.
            AddHandler Item.Click, Sub(s, e) SortOn(Key, If(String.Equals(Key, SortKey, StringComparison.OrdinalIgnoreCase), SortAscending, Natural(Key)))
            Menu.DropDownItems.Add(Item)
        Next
        Menu.DropDownItems.Add(New ToolStripSeparator)
        ' The direction entries are disabled under None, where the order is the one arranged by
        ' hand.
        Dim Up As New ToolStripMenuItem("Ascending") With {.Checked = SortAscending, .Enabled = SortKey <> NoSort}
        AddHandler Up.Click, Sub(s, e) SortOn(SortKey, True)
        Dim Down As New ToolStripMenuItem("Descending") With {.Checked = Not SortAscending, .Enabled = SortKey <> NoSort}
        AddHandler Down.Click, Sub(s, e) SortOn(SortKey, False)
        Menu.DropDownItems.Add(Up)
        Menu.DropDownItems.Add(Down)
    End Sub

    ''' <summary>
    ''' The View menu as it opens: the layout in use ticked, and Hidden, Extensions, Flatten and
    ''' Bulk Rename showing how they stand.
    ''' </summary>
    Private Sub FillLayouts(Menu As ToolStripMenuItem)
        If Menu Is Nothing Then Return
        Dim Now As String = Showing_()
        ' Separators fail the cast and are skipped; entries with a string Tag are layouts, the
        ' others are matched by caption.
        For Each Item As ToolStripItem In Menu.DropDownItems
            Dim Entry As ToolStripMenuItem = TryCast(Item, ToolStripMenuItem)
            If Entry Is Nothing Then Continue For
            If TypeOf Entry.Tag Is String Then
                Entry.Checked = (CStr(Entry.Tag) = Now)
            ElseIf Entry.Text = "Hidden" Then
                Entry.Checked = ShowHidden
            ElseIf Entry.Text = "Extensions" Then
                Entry.Checked = ShowExtensions
            ElseIf Entry.Text = "Flatten" Then
                FlattenStated(Entry)
            ElseIf Entry.Text = "Bulk Rename" Then
                BulkStated(Entry)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A column's entry in the columns menu: shows the column when hidden, hides it when shown,
    ''' and keeps the choice as the folder's.
    ''' </summary>
    Private Sub ToggleColumn(Key As String)
        ' Shown tells which way to toggle: a shown column is hidden, a hidden one shown.
        Dim Shown As Boolean = Showing.Any(Function(C As FolderColumn) C.Key = Key)
        If Settings IsNot Nothing Then
            ' The Folder column is kept as its own hidden flag, true when it was shown until now.
            If Key = FolderColumns.FolderKey Then
                Settings.SetFolderHidden(Shown)
            Else
                ' The other columns are saved as the list of shown keys, with the Folder key left
                ' out; a newly shown column goes on the end.
                Dim Keys As List(Of String) = Showing.Where(Function(C As FolderColumn) C.Key <> FolderColumns.FolderKey).Select(Function(C As FolderColumn) C.Key).ToList()
                If Shown Then Keys.Remove(Key) Else Keys.Add(Key)
                Settings.SetColumns(Keys)
            End If
            Recorded(Settings.Save)
        End If
        ' The view is refreshed even without settings, though nothing is saved then.
        RefreshView()
    End Sub

    ''' <summary>
    ''' Shows a menu over the list: at a point on the screen (OnScreen) or in the list's own
    ''' coordinates.
    ''' </summary>
    Private Sub Pop(Menu As ContextMenuStrip, Where As Point, OnScreen As Boolean)
        ' Nothing is shown when there is no menu, or the list is missing or disposed.
        If Menu Is Nothing OrElse List Is Nothing OrElse List.IsDisposed Then Return
        If OnScreen Then
            Menu.Show(Where)
        Else
            Menu.Show(List, Where)
        End If
    End Sub

End Class
