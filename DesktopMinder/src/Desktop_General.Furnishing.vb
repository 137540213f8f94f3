Partial Public Class Desktop_General
    Inherits Desktop_Base

    ''' <summary>
    ''' Which DesktopItems tab you're looking at.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
       <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property TabNames As String
        Get
            ' This returns all the names as words, delimited by |s.
            Furnish()
            ' Keys and values are escaped, so a "|" or "=" inside a name cannot break the format.
            ' For example, DesktopItems named "A|B" is stored as "DesktopItems=A%7CB". Keys are
            ' sorted ignoring case, so the same names always give the same string.
            Dim Delimiter As String = Between
            ' And Build it.
            Return String.Join(Delimiter, NamedTabs.OrderBy(Function(P) P.Key, StringComparer.OrdinalIgnoreCase).Select(Function(P) Uri.EscapeDataString(P.Key) & "=" & Uri.EscapeDataString(P.Value)))
        End Get
        Set(Value As String)
            ' Furnish runs first, so the labels set below land on built launchers. It returns at
            ' once when already built or furnishing.
            Furnish()
            ' The setter replaces every name rather than merging. Nothing or "" clears all names.
            NamedTabs.Clear()
            Dim Waiting As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Added Case Insensitive, 2026.05.08.
            For Each Part In (If(Value, "").Split("|"c))
                ' The string is split on "|" before unescaping, so only real delimiters split it.
                Dim Separator As Integer = Part.IndexOf("="c)
                ' Parts with no "=", or with "=" first (an empty key), are skipped.
                If Separator > 0 Then
                    Dim View_Name As String = Uri.UnescapeDataString(Part.Substring(0, Separator))
                    ' Blank values are dropped, so that tab ends up with no custom label.
                    Dim Tab_Words As String = Uri.UnescapeDataString(Part.Substring(Separator + 1)).Trim
                    If Tab_Words <> "" Then
                        ' A name whose pane maps to a different current pane is held in Waiting
                        ' rather than applied to a pane that no longer exists under that name.
                        If PaneNames.CurrentPane(View_Name) <> View_Name Then Waiting(View_Name) = Tab_Words Else _
                        NamedTabs(View_Name) = Tab_Words
                    End If
                End If
            Next
            ' Only when DesktopItems got no name of its own does it inherit one, from the first
            ' retired pane in RetiredPanes order that had a stored name. All other waiting names
            ' are dropped.
            If Not NamedTabs.ContainsKey("DesktopItems") Then
                For Each S In PaneNames.RetiredPanes
                    Dim Hold As String = ""
                    If Waiting.TryGetValue(S, Hold) Then
                        NamedTabs("DesktopItems") = Hold
                        Exit For
                    End If
                Next
            End If
            ' Every pane's label is rewritten, including to "" for panes without a name, so labels
            ' left from before are cleared.
            SayTabNames()
        End Set
    End Property
    ''' <summary>
    ''' Applies the names as tab names.
    ''' This expects NamedTabs to be set.
    ''' </summary>
    Private Sub SayTabNames()
        For Each Who In AllPanes
            If Who IsNot Nothing AndAlso Who.Name <> "" Then
                Dim Tab = PanelFor(Who)
                If Tab IsNot Nothing Then
                    Dim Tab_Words As String = ""
                    NamedTabs.TryGetValue(Who.Name, Tab_Words)
                    Tab.TabLabel = If(Tab_Words, "")
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Delegates whoever to ask what a tab should say.
    ''' </summary>
    Public Shared Property TabNamer As Func(Of String, String)
    Private Shared Function AskTabName(Now_ As String) As String
        Return InputBox("What should this tab say?", "Rename Tab", Now_)
    End Function
    ''' <summary>
    ''' Gives a tab a new name.
    ''' </summary>
    Public Function RenameTab(Pane As FileViewer, Words As String) As Boolean
        ' The pane must be named and one of AllPanes; otherwise nothing changes and False is
        ' returned.
        If Pane Is Nothing OrElse Pane.Name = "" OrElse Not AllPanes.Contains(Pane) Then Return False
        Dim Tab = PanelFor(Pane)
        If Tab Is Nothing Then Return False
        Dim NewName = (If(Words, "").Trim)
        ' A blank name, or one equal to the caption in the current culture ignoring case, removes
        ' the custom name rather than storing a copy of the caption. For example, renaming
        ' "Documents" to "documents" clears it.
        If NewName = "" OrElse String.Equals(NewName, Tab.Caption, StringComparison.CurrentCultureIgnoreCase) Then
            NamedTabs.Remove(Pane.Name)
            Tab.TabLabel = ""
        Else
            NamedTabs(Pane.Name) = NewName
            Tab.TabLabel = NewName
        End If
        ' The change is persisted only while Awake.
        If Awake Then Remember()
        Return True
    End Function
    Private Sub AskRenameTab(Pane As FileViewer)
        Try
            Dim Panel = PanelFor(Pane)
            If Panel Is Nothing Then Exit Sub
            ' Any exception from the prompt or the rename is swallowed, so the menu click never
            ' throws.
            Dim NewName As String = TabNamer.Invoke(Panel.TabLabel)
            ' A blank answer, as InputBox returns when cancelled, leaves the name as is. RenameTab
            ' itself would treat blank as clearing the name.
            If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
            RenameTab(Pane, NewName)
        Catch ex As Exception
            ' Never mind, not urgent.
        End Try
    End Sub
    ' The standard menu all one level strips should get.
    Private Sub FillStandardMenu(Menu As ContextMenuStrip, Tab As FenreVel.SlidePanel)
        '_____                                                                        _____
        ' _____  Fires when right clicked, menu content is blasted clean every time.  _____
        '     18th.09.2025 at 0432.                                                      '

        ' We take out our old content.
        ItemMenu.Emptied(Menu.Items)
        With Menu
            ' Pane stays Nothing when no named pane owns this tab; the rename item is then left
            ' out.
            Dim Pane As FileViewer = AllPanes.FirstOrDefault(Function(P) P.Name <> "" AndAlso PanelFor(P) Is Tab)
            If Pane IsNot Nothing Then
                Dim RenameItem As New ToolStripMenuItem("Rename Tab...")
                AddHandler RenameItem.Click, Sub() AskRenameTab(Pane)
                .Items.Add(RenameItem)
                .Items.Add(New ToolStripSeparator())
            End If
            ' Pane may be Nothing here.
            .Items.Add(CloseItemFor(Pane, Tab))
            .Items.Add(CloseAllItem())
            ' The list.
            AddStandardList(Menu, False)
        End With
    End Sub
    ' Name Tabs by Contents.
    Private Sub NameTabsByContents()
        '_____                                                 _____
        ' _____  Fires once the Items have all been laid out.  _____
        '     15th.12.2025 at 1638.                               '
        ' No parameters.
        AddHandler DesktopItems.Relaid, AddressOf NameItemsTab
    End Sub

    ''' <summary>
    ''' Finds which tab strip panel Viewer is in, directly or not.
    ''' </summary>
    Private Shared Function PanelOf(Viewer As Control) As FenreVel.SlidePanel
        ' Viewer itself is checked first, and the nearest SlidePanel wins. The result is Nothing
        ' when there is none.
        Dim Who As Control = Viewer
        Do While Who IsNot Nothing
            Dim Panel = TryCast(Who, FenreVel.SlidePanel)
            If Panel IsNot Nothing Then Return Panel
            Who = Who.Parent
        Loop
        Return Nothing
    End Function
    ''' <summary>
    ''' Gives Pane the given tab name for now.
    ''' </summary>
    Private Sub AttachTabName(Pane As FileViewer, Words As String)
        ' Not once restored.
        If Restored Then Exit Sub
        ' Nor when a name was already named.
        If NamedTabs.ContainsKey(Pane.Name) Then Exit Sub
        ' Otherwise, we find our tab.
        Dim Tab = PanelOf(Pane)
        ' A name equal to the caption is not stored. Names already set or restored are never
        ' overwritten here.
        If Tab Is Nothing OrElse String.Equals(Words, Tab.Caption, StringComparison.CurrentCultureIgnoreCase) Then Exit Sub
        NamedTabs(Pane.Name) = Words
        Tab.TabLabel = Words
        If Awake Then Remember()
    End Sub


    ' Background Image, and some associated junk.

    ' Refits the BackgroundImage once resizing settles.
    Private WithEvents Refitting As New Timer With {.Interval = 150}
    ''' <summary>
    ''' Started in the constructor, it ticks every 2.5 seconds.
    ''' </summary>
    Private WithEvents Missing As New Timer With {.Interval = 2500}
    ' Tick names pane that hasn't appeared, just once, matters not.
    Private Property MissedOnce As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ' The BackgroundImage we display.
    Public Overrides Property BackgroundImage As Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(Value As Image)
            ' The getter returns the fitted bitmap, not this value; WallpaperImage gives the
            ' unfitted one.
            Wallpaper = Value : Refit()
        End Set
    End Property
    Private _BackgroundStyle As PictureStyle = PictureStyle.Fill
    ''' <summary>
    ''' The way the background image shows.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property BackgroundStyle As PictureStyle
        Get
            Return _BackgroundStyle
        End Get
        Set(Value As PictureStyle)
            ' Setting the same style does nothing, which avoids a refit.
            If _BackgroundStyle = Value Then Exit Property
            _BackgroundStyle = Value
            ' Just set it.
            If Wallpaper IsNot Nothing Then Refit() : Invalidate(True)
        End Set
    End Property
    '_____                      _____
    ' _____  Wears a new style.  _____
    '     2nd.05.2026 at 2014.       '
    ' Changes the style, redraws it, remembers it.
    Public Sub WearStyle(Style As PictureStyle)
        BackgroundStyle = Style
        ' Only WearStyle persists the style; setting BackgroundStyle alone does not.
        Remember()
    End Sub
    ''' <summary>
    ''' Our base image sans the background color.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property WallpaperImage As Image
        Get
            Return Wallpaper
        End Get
    End Property
    Private Function Wanted() As Size
        ' The ClientSize of our form, or our own.
        Dim F As Form = FindForm()
        ' The form's client size is used when there is a form, so the wallpaper fits the window
        ' rather than this control.
        Return If(F Is Nothing, ClientSize, F.ClientSize)
    End Function
    ''' <summary>
    ''' The Bitmap covering the desktop.
    ''' </summary>
    Private Property Covered As Bitmap = Nothing
    ''' <summary>
    ''' Refits the background at a moment expected to be stable.
    ''' </summary>
    Private Sub Refit()
        ' We first recover the former covering.
        Dim Former = Covered
        ' We stop showing it soon.
        Covered = Nothing
        Dim Size = Wanted()
        Try
            ' With no wallpaper, or a zero size on either side, the wallpaper (or Nothing) is
            ' shown unfitted.
            If Wallpaper Is Nothing OrElse Size.Width <= 0 OrElse Size.Height <= 0 OrElse _
            Wallpaper.Width <= 0 OrElse Wallpaper.Height <= 0 Then MyBase.BackgroundImage = Wallpaper : Exit Try
            ' When the background name has its own color, the style is forced to Fill, whatever
            ' BackgroundStyle says.
            Dim Style = If(DesktopDefinition.ColorOf(BackgroundImageName).IsEmpty, _BackgroundStyle, PictureStyle.Fill)
            ' We ate the color already.
            Dim New_ = PictureStyles.Laid(Wallpaper, Size, Style, SystemColors.Control)
            ' Covered keeps the fitted bitmap so the next Refit can dispose it.
            Covered = New_ : MyBase.BackgroundImage = New_
        Catch ex As Exception
            ' No match, whack the image in directly.
            MyBase.BackgroundImage = Wallpaper
        End Try
        Try
            ' The old covering is disposed only after the new one is assigned to the base image,
            ' so the control never holds a disposed bitmap.
            If Former IsNot Nothing Then Former.Dispose()
        Catch ex As Exception
            ' Pffft!
        End Try
    End Sub
    ' Ditto.
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' We certainly resized.
        If Wallpaper IsNot Nothing Then Refitting.Stop() : Refitting.Start()
    End Sub
    ' Fires when it's time.
    Private Sub Refitting_Tick(sender As Object, e As EventArgs) Handles Refitting.Tick
        '_____                                   _____
        ' _____  Fires when we've resized stably.  _____
        '     20th.04.2025 at 2307.                    '

        ' When the covering already fits, we leave it.
        Refitting.Stop()
        ' A covering already the wanted size is kept, for example after resizing back to the same
        ' size.
        If Covered IsNot Nothing AndAlso Covered.Size = Wanted() Then Exit Sub
        Refit()
    End Sub
    ''' <summary>
    ''' Creates a desktop on the MinderTabs we belong to.
    ''' </summary>
    ''' <param name="Later">
    ''' Tell me that we're created later when so.
    ''' Meaning, don't build just yet. Takes time.
    ''' </param>
    Public Sub New(Desktops As Desktop_Tabs, Optional Later As Boolean = False)
        MyDesktops = Desktops
        ' Necessary, no pun.
        InitializeComponent()
        ' With Later set, launchers are not built here; Furnish builds them, normally on first
        ' visibility.
        If Not Later Then Built = True : BuildLaunchers() : _Furnished = True
        AddHandler Disposed, AddressOf DesktopClosed
        ' Style this new strip.
        DressStrips()
        AddHandler DesktopColors.Changed, AddressOf ColorsChanged
        AddHandler Disposed, AddressOf DesktopLeft
        ' Living is locked while adding, because it is shared by every desktop.
        SyncLock Living
            Living.Add(Me)
        End SyncLock
        AddHandler Disposed, AddressOf DesktopApart
        Missing.Start()
        AddHandler Disposed, AddressOf MissingApart
        Panes.StripMenu = New ContextMenuStrip
        ' The strip menu is rebuilt from scratch each time it is wanted.
        Panes.StripMenuWanted = AddressOf FillStandardMenu
        AddHandler Disposed, AddressOf ContextsApart
    End Sub
    ' What a closed desktop lets go of: the programs shown on it, the colour news, its place among
    ' the living desktops, the watch for missing folders, and its strip menu.
    Private Sub DesktopClosed(sender As Object, e As EventArgs)
        Document_App.LetGoOn(Me)
    End Sub
    Private Sub DesktopLeft(sender As Object, e As EventArgs)
        RemoveHandler DesktopColors.Changed, AddressOf ColorsChanged
    End Sub
    Private Sub DesktopApart(sender As Object, e As EventArgs)
        SyncLock Living
            Living.Remove(Me)
        End SyncLock
    End Sub
    Private Sub MissingApart(sender As Object, e As EventArgs)
        Missing.Stop()
        Missing.Dispose()
    End Sub
    Private Sub ContextsApart(sender As Object, e As EventArgs)
        Panes.StripMenu?.Dispose()
    End Sub
    Private _Furnished As Boolean = False
    ''' <summary>
    ''' Whether we've built our launchers.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Furnished As Boolean
        Get
            Return _Furnished
        End Get
    End Property
    ''' <summary>
    ''' Lays us out by Laying now when built, otherwise keeps it for when we furnish.
    ''' </summary>
    Friend Sub LaidOutBy(Laying As Action)
        If Laying Is Nothing Then Exit Sub
        ' If not yet built, only the last Laying passed in is kept and run by Furnish.
        If Built OrElse _Furnished Then
            Laying.Invoke()
            Exit Sub
        End If
        KeptLayout = Laying
    End Sub
    ' We're now furnishing.
    Private Furnishing As Boolean = False
    ' We're now building our location.
    Private Built As Boolean = False
    '_____                                                                  _____
    ' _____  Furnished yet? Just before handle is created, maybe even sooner.  _____
    '     17th.09.2025 at 1624.                                                   '
    ' We do not bother if we're already.
    ' It takes at-the-very-least 1.5 seconds to build, so take it out to the very little stage.
    ''' <summary>
    ''' Furnish us, jiggers it up.
    ''' </summary>
    Public Sub Furnish()
        ' Constructed, do not bother.
        If _Furnished OrElse Built OrElse Furnishing Then Exit Sub
        ' A desktop is disposed, do not bother.
        If IsDisposed Then Exit Sub
        ' Well, we begin.
        Furnishing = True
        Dim Ok As Boolean = False
        Try
            ' Busy.
            Using New FenreVel.Busy(True)
                ' And held.
                Using New FenreVel.Held(Me)
                    Using FenreVel.Ledger.Timing("desktop furnished")
                        BuildLaunchers() : Built = True
                        ' Lay out all our panes as was kept for us.
                        Dim K = KeptLayout : KeptLayout = Nothing
                        If K IsNot Nothing Then K.Invoke()
                        Ok = True
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Do not crash here.
            ' On failure we log to the busy log and stay not _Furnished.
            Try
                IO.File.AppendAllText(FenreVel.Busy.Log, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  furnishing {Title} failed: {ex.GetType().Name}: {ex.Message}{Environment.NewLine}")
            Catch
            End Try
        Finally
            ' Built is set even when building failed, so Furnish never retries; _Furnished stays
            ' False in that case.
            Built = True : Furnishing = False
        End Try
        ' Set _Furnished on success only.
        _Furnished = Ok
        ' Finally, panes that vanished while we weren't built still have a launcher
        ' to clean up. We only do that once furnishing has worked.
        If Ok AndAlso GoneMeanwhile.Count > 0 Then
            ' The list is copied and cleared before PanesGone runs, so names gone meanwhile are
            ' handled once; if PanesGone throws they are not retried.
            Dim Cleaned = GoneMeanwhile.ToList
            GoneMeanwhile.Clear()
            Try
                PanesGone(Cleaned, True)
            Catch
                ' Not critical.
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Just the one who'll be the face of our VHost.
    ''' </summary>
    Private WantedDocument As String = ""
    ''' <summary>
    ''' The one we want to open at the start, when we hopefully start.
    ''' </summary>
    Private WantedOpen As String = ""

    ''' <summary>
    ''' Fires upon attaining visibility, better furnishing of our launchers.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' Furnishing is attempted only while not built, visible, with a handle and not disposed.
        If Built OrElse Not Visible OrElse Not IsHandleCreated OrElse IsDisposed Then Exit Sub
        Try
            ' Furnish is queued until after the visibility change, and the state is checked again
            ' when it runs, since it may have changed by then.
            BeginInvoke(Sub()
                            ' Just in case.
                            If Not Built AndAlso Not IsDisposed AndAlso Visible AndAlso InFront Then Furnish()
                        End Sub)
        Catch ex As Exception
            '__
        End Try
    End Sub
    ''' <summary>
    ''' Our twelve standard panes in order.
    ''' </summary>
    Private Function StandardPanes() As FileViewer()
        '_____                                                     _____
        ' _____  Our twelve standard panes, starting from the left.  _____
        '     7th.02.2025 at 2217.                                      '
        Return {ThisPC, PublicDesktop, DesktopItems, MyDocuments, MyPictures, MyVideos, MyMusic, MyDownloads, PIM, Soundfonts, WindowsSettings, Recycled}
    End Function
    Private Sub DressStrips()
        '_____                                       _____
        ' _____  Colors, fonts, the lot, of our strips.  _____
        '     23rd.08.2023 (Nah!).                           '
        Try
            Panes.RestingTabColor = SystemColors.Menu
            Panes.StripColor = DesktopColors.Border
        Catch ex As Exception
            ' Pity.
        End Try
    End Sub
    ''' <summary>
    ''' Deals the palette lazily on the strip in question, also.
    ''' </summary>
    Friend Shared Sub DealTabColors(Strip As FenreVel.SlideBox)
        ' Colors are dealt without repeats until the palette runs out, then it is refilled. For
        ' example, with 4 palette colors and 6 uncolored tabs, the first 4 differ and the last 2
        ' differ from each other. Tabs that already have a color keep it.
        Dim Coloring As New List(Of Color)(LauncherPalette)
        For Each Tab As FenreVel.SlidePanel In Strip.Panels
            If Tab.TabColor.IsEmpty Then
                If Coloring.Count = 0 Then Coloring.AddRange(LauncherPalette)
                Dim Pick As Integer = Dice.Next(Coloring.Count)
                Tab.TabColor = Coloring(Pick)
                Coloring.RemoveAt(Pick)
            End If
        Next
    End Sub
    ' If we can, we recolor now.
    Private Sub ColorsChanged()
        '_____                                 _____
        ' _____  Fires when we change a color.  _____
        '     21st.02.2024 at 1548.                 '
        ' No parameters.
        Try
            ' Might as well.
            If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(New MethodInvoker(AddressOf DressStrips))
        Catch ex As Exception
            ' It can wait.
        End Try
    End Sub

    ''' <summary>
    ''' The stack of Document_Hosts on my desktop.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Views As IReadOnlyList(Of Document_Host)
        Get
            Return ViewList
        End Get
    End Property
    ''' <summary>
    ''' The one to the fore of my desktop.
    ''' Returns nothing when none are open.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ActiveView As Document_Host
        Get
            ' The focused view comes first, then LastView if it is still open, then the first
            ' view.
            If ViewList.Count = 0 Then Return Nothing
            For Each View In ViewList
                If View.ContainsFocus Then Return View
            Next
            ' None to the 'fore.
            If LastView IsNot Nothing AndAlso ViewList.Contains(LastView) Then Return LastView
            ' Well, the first one.
            Return ViewList(0)
        End Get
    End Property
    ''' <summary>
    ''' The first of our views, or nothing when none are open.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PrimaryView As Document_Host
        Get
            Return If(ViewList.Count = 0, Nothing, ViewList(0))
        End Get
    End Property
    Private Function AddView() As Document_Host
        '_____                                             _____
        ' _____  Yet another Document_Host, a new view spot.  _____
        '     12th.11.2025 at 1844.
        ' So creates and readies.
        Dim New_Host As New Document_Host With {.Dock = DockStyle.Fill}
        ' Ready up.
        New_Host.Opener = Function(Item) OpenIn(Item, New_Host)
        AddHandler New_Host.ItemActivated, Sub(Item) Activated(Item, New_Host)
        AddHandler New_Host.LauncherWanted, Sub(FullPath) ShowFolderPane(FullPath, False)
        AddHandler New_Host.SubjectChanged, Sub() Subject_Changed(New_Host)
        ViewList.Add(New_Host)
        ' Adds.
        DocumentArea.Controls.Add(New_Host)
        ' Returns.
        Return New_Host
    End Function
    '_____                                                                 _____
    ' _____  For any old control, Who is, returns our Document_Host at work.  _____
    '     9th.02.2026.
    ' Walks our family tree, returns the first one we find.
    ''' <summary>
    ''' Finds the Document_Host that Who is in, or the active view of the desktop we reach.
    ''' </summary>
    Public Shared Function ViewOf(Who As Control) As Document_Host
        Dim Whom As Control = Who
        ' The walk stops at the first Desktop_General. A Document_Host on the way wins; otherwise
        ' that desktop's active view is used, or Nothing when no desktop is reached.
        Do While Whom IsNot Nothing AndAlso Not TypeOf Whom Is Desktop_General
            Dim Host = TryCast(Whom, Document_Host)
            If Host IsNot Nothing Then Return Host
            Whom = Whom.Parent
        Loop
        ' When we reached a desktop, its active view.
        Dim Desktop = TryCast(Whom, Desktop_General)
        Return If(Desktop Is Nothing, Nothing, Desktop.ActiveView)
    End Function
    ''' <summary>
    ''' Whether one of my views, other than Except, shows the given file.
    ''' </summary>
    Friend Function ShowingFile(FullPath As String, Except As Document_Host) As Boolean
        '_____                                              _____
        ' _____  Tells whether a File is being served on us.  _____
        '     20th.03.2026.                                      '
        For Each Head In ViewList
            ' Except is compared by reference. A view that throws counts as not showing the file.
            If Head IsNot Except Then
                Try
                    If Head.IsShowing(FullPath) Then Return True
                Catch ex As Exception
                    ' Never mind that one.
                End Try
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' The one Document_Host of our Views, other than Except, that can give the given file, if any.
    ''' </summary>
    Friend Function ViewGiving(FullPath As String, Except As Document_Host) As Document_Host
        ' Goes through our Views list.
        For Each Head In ViewList
            If Head IsNot Except Then
                Try
                    ' The first view in list order that can give the file wins.
                    If Head.CanGive(FullPath) Then Return Head
                Catch ex As Exception
                    ' Never mind that one.
                End Try
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' When the active view can go back.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoBack As Boolean
        Get
            Return ActiveView IsNot Nothing AndAlso ActiveView.CanGoBack
        End Get
    End Property
    ''' <summary>
    ''' We back!
    ''' </summary>
    '_____                                     _____
    ' _____  Tell the active view to go back.  _____
    '     29th.01.2026.                            '
    ' Reports Outcome.
    Public Function GoBack() As Task(Of Boolean)
        ' With no views the task completes as False, without touching any view.
        Return If(ActiveView Is Nothing, Task.FromResult(False), ActiveView.Back())
    End Function
    ''' <summary>
    ''' Goes back to the wanted document of the active view.
    ''' </summary>
    '_____                                               _____
    ' _____  Goes back to the wanted document of a view.  _____
    '     2nd.05.2026 at 1515.                                 '
    ' Does.
    Public Function GoBackDocument() As Task(Of Boolean)
        Return If(ActiveView Is Nothing, Task.FromResult(False), ActiveView.BackDocument())
    End Function
    ''' <summary>
    ''' When the active view can go back to a document.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoBackDocument As Boolean
        Get
            Return ActiveView IsNot Nothing AndAlso ActiveView.CanGoBackDocument
        End Get
    End Property
    ''' <summary>
    ''' Goes up to the parent folder.
    ''' </summary>
    '_____                             _____
    ' _____  Goes up for the .ActiveView.  _____
    '     2nd.05.2026 at 1515.             '
    ' Does.
    Public Function GoUp() As Task(Of Boolean)
        Return If(ActiveView Is Nothing, Task.FromResult(False), ActiveView.Up())
    End Function
    ''' <summary>
    ''' Whether we can go up.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoUp As Boolean
        Get
            Return ActiveView IsNot Nothing AndAlso ActiveView.CanGoUp
        End Get
    End Property
    ''' <summary>
    ''' Whether the active view can go ahead.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoAhead As Boolean
        Get
            Return ActiveView IsNot Nothing AndAlso ActiveView.CanGoAhead
        End Get
    End Property
    ''' <summary>
    ''' Goes ahead.
    ''' </summary>
    '_____                              _____
    ' _____  Goes Ahead at the .ActiveView.  _____
    '     7th.03.2026.                           '
    ' Outs.
    Public Function GoAhead() As Task(Of Boolean)
        Return If(ActiveView Is Nothing, Task.FromResult(False), ActiveView.GoAhead())
    End Function
    ''' <summary>
    ''' The name of this launcher.
    ''' That's the Text property of this tab.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Title As String
        Get
            Return Me.Text
        End Get
        Set(Value As String)
            Me.Text = Value
        End Set
    End Property
    Private _Description As String = ""
    ''' <summary>
    ''' Describes us, the launcher.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as "".
            _Description = If(Value, "")
            Tipped()
        End Set
    End Property
    Private Sub Tipped()
        Try
            Dim DesktopPath As String = DesktopFolderPath
            ' Shows path and description on two lines, or just whichever one is not empty. For
            ' example, "C:\D" with "Work" gives "C:\D", a newline, then "Work".
            Me.ToolTipText = If(_Description = "", DesktopPath, If(DesktopPath = "", _Description, DesktopPath & Environment.NewLine & _Description))
        Catch ex As Exception
            ' Thank you.
        End Try
    End Sub
    Private _BackgroundImageName As String = ""
    ''' <summary>
    ''' The name of our current background image.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property BackgroundImageName As String
        Get
            Return _BackgroundImageName
        End Get
        Set(Value As String)
            _BackgroundImageName = Value
        End Set
    End Property
    ''' <summary>
    ''' The path to the DesktopFolder on the HDD.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property DesktopFolderPath As String
        Get
            ' We're ready to give the directory we're pointing at.
            Return If(_DesktopFolder Is Nothing, "", _DesktopFolder.FullName)
        End Get
        Set(ByVal Value As String)
            ' We're ready to point elsewhere.
            _DesktopFolder = New IO.DirectoryInfo(Value)
            Tipped()
            CreateFolder()
            ' Populate waits until a handle exists.
            If IsHandleCreated Then Populate()
        End Set
    End Property
    ' To contain our DesktopItems.

    ' We create our directory without consultation.
    Public Sub CreateFolder()
        ' DesktopFolderPath must be set before this is called.
        Dim DesktopFolder As String = _DesktopFolder.FullName
        If Not IO.Directory.Exists(DesktopFolder) Then IO.Directory.CreateDirectory(DesktopFolder)
    End Sub
End Class
