Imports System.IO
Imports System.Runtime.InteropServices

Public Class Frame
    ' The one window -- the "frame." In normal running mode it is an ordinary,
    ' decorated, movable, resizable window. In shell mode it takes over the
    ' screen: no title bar, no borders. This form is glue and chrome only: the
    ' window style, the shared top and floor bands, the side drawers, and the
    ' shutdown sequence.

    Public Sub New()
        ' Recorded before InitializeComponent creates any control, so the thread that builds the
        ' window is known from the start.
        Document_Base.Drawing = Threading.Thread.CurrentThread
        ' This must stay first!
        InitializeComponent()
        ' Keep the side-strip column exactly as wide as the bar, whatever size
        ' the designer recorded.
        RightColumn.Width = Sidebar.Width
        ' Presented to the rest of the program.
        Frame.Current = Me
        ' The jukebox player, hosted in this same window rather than on a form of
        ' its own.
        Jukebox.Player.Dock = DockStyle.Fill
        PlaylistPane.Controls.Add(Jukebox.Player)
        ' The player's "widen" button: open the player on the desktop in front.
        AddHandler Jukebox.Player.ExpandAsked, Sub()
                                                   TryCast(Desktops.SelectedTab, Desktop_General)?.OpenPlayer()
                                               End Sub
        DressSide()
        AddHandler DesktopColors.Changed, AddressOf ColorsChanged
        AddHandler Disposed,
            Sub()
                ' Desktop_Colors.Changed is a shared event and holds a reference to this form.
                ' Without this removal, a disposed frame would stay reachable and keep being
                ' called on color changes.
                RemoveHandler DesktopColors.Changed, AddressOf ColorsChanged
                ' The same for the bottom band's shared sources and the shared clock.
                RemoveHandler Transfers.Changed, AddressOf Transfers_Changed
                RemoveHandler MailChecks.Changed, AddressOf MailChecks_Changed
                RemoveHandler Loudness.Changed, AddressOf MailChecks_Changed
                RemoveHandler CloudFetch.Changed, AddressOf CloudFetch_Changed
                RemoveHandler Document_Base.TallyChanged, AddressOf Tally_Changed
                RemoveHandler Document_Formatted.Hovering, AddressOf Hovered
                RemoveHandler Clock.MouseUp, AddressOf Clock_MouseUp
                ' Cleared only if no later frame has taken its place.
                If Current Is Me Then Current = Nothing
            End Sub
        ' Explicitly turn off AutoValidate so that validation only
        ' occurs when required by events (unfocus, submit form, etc.).
        Me.AutoValidate = Windows.Forms.AutoValidate.Disable
        Me.GetType().GetProperty("DoubleBuffered",
                                 Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Me, True, Nothing)
        ' The window's style has to be settled here, before the window is
        ' created and shown.
        ApplyWindowStyle()
        ' The window stays invisible until Frame_Load has built everything.
        Opacity = 0
    End Sub

#Region " Class Globals "
    ' The living window, so the rest of the program can find it.
    Private Shared Current As Frame
    ' The plug-ins' slide-outs, each hosted on a panel of the side strip.
    Private ReadOnly SideOuts As New List(Of KeyValuePair(Of FenreVel.SlidePanel, SideOut))
    ' The calculator, hosted in a deck of its own on the side strip.
    Private CalcPane As CalculatorPane
    ' The Claude chat pane, hosted in a deck on the side strip rather than in
    ' a window of its own.
    Private ClaudeHome As ClaudePane
    ' The relevant-files search, hosted in a deck on the side strip. The
    ' desktop in front is passed to SearchPane as a function so the deck can
    ' follow the tabs.
    Private SearchHome As SearchPane
    Private SearchPanel As FenreVel.SlidePanel
    ' Where the window sat last time.
    Private WindowSettings As FenreVel.SystemRegistry
#End Region

    Private Const WM_NCACTIVATE As Integer = 134
    Private Const WM_SETTINGCHANGE As Integer = 26
    Private Const SPI_SETWORKAREA As Integer = 47
    Private Const WM_HOTKEY As Integer = 786
    Private Const MOD_ALT As Integer = 1
    Private Const VK_SNAPSHOT As Integer = 44
    ''' <summary>
    ''' Hotkey ids passed to RegisterHotKey. They must differ from one another and stay within the
    ''' application range 0 through &amp;HBFFF.
    ''' </summary>
    Private Const HotWhole As Integer = 17491
    Private Const HotWindow As Integer = 17492
    Public Const ButtonRowHeight As Integer = 40

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function RegisterWindowMessage(Name As String) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef ProcessId As UInteger) As UInteger
    End Function
    <DllImport("user32.dll")>
    Private Shared Function RegisterHotKey(hWnd As IntPtr, Id As Integer, Modifiers As Integer, Key As Integer) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function UnregisterHotKey(hWnd As IntPtr, Id As Integer) As Boolean
    End Function

    Private Shared Titled As String = ""
    Public Shared ReadOnly Property SheetTitle As String
        Get
            Return Titled
        End Get
    End Property
    Public Shared ReadOnly Property Strip As FenreVel.SlideBox
        Get
            Return Current?.Sidebar
        End Get
    End Property
    ' Whether the properties drawer is open.
    Public Shared ReadOnly Property Inspecting As Boolean
        Get
            If Current Is Nothing Then Return False
            Return Current.Sidebar.OpenIndices.Contains(Current.Sidebar.IndexOf(Current.PropertiesPane))
        End Get
    End Property
    ' The message the shell broadcasts when the taskbar is made afresh.
    Private Shared ReadOnly TaskbarCreated As Integer = FenreVel.Tried(Function() RegisterWindowMessage("TaskbarCreated"), 0)
    ' The clock in the bottom band, beside the buttons. The shadow stands the
    ' digits out over a wallpaper with light in it.
    Private Shared ReadOnly Clock As New FenreVel.ShadowLabel With {
            .BackColor = Color.Transparent, .ForeColor = Color.White, .ShadowColor = Color.FromArgb(200, 0, 0, 0), .ShadowOffset = 1, .Font = New Font("Segoe UI", 9), .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand,
            .Name = "Clock"}

    ' The progress of whatever is going on, drawn in the window's bottom band
    ' while a transfer, a cloud fetch or a mail check runs.
    Private Shared ReadOnly TransferBar As New TransfersStrip() With {.Visible = False}
    ' Whatever the pointer rests on in a document, pushed through
    ' Document_Formatted.Hovering events and shown in the bottom band.
    Private Shared ReadOnly Pointed As New FenreVel.ShadowLabel With {
            .BackColor = Color.Transparent, .ForeColor = Color.White, .ShadowColor = Color.FromArgb(200, 0, 0, 0), .ShadowOffset = 1, .Font = New Font("Segoe UI", 9), .TextAlign = ContentAlignment.MiddleLeft, .Visible = False,
            .Name = "Pointed"}
    Private Shared ReadOnly Tallied As New FenreVel.ShadowLabel With {
            .BackColor = Color.Transparent, .ForeColor = Color.White, .ShadowColor = Color.FromArgb(200, 0, 0, 0), .ShadowOffset = 1, .Font = New Font("Segoe UI", 9), .TextAlign = ContentAlignment.MiddleLeft, .Visible = False,
            .Name = "Tallied"}

    ' When the transfer bar was last drawn on screen. Drawing is the heavy part
    ' of keeping a transfer live, so notices that come much faster than the eye
    ' can follow are allowed to pass it by.
    Private Shared LastStripDrawn As Long = 0

#Region " The Windows Shell Mode "
    Private RunningAsShell As Boolean = False
    Private PowerMenu As ContextMenuStrip
    Private WithEvents TrayIcon As NotifyIcon

    ''' <summary>
    ''' A one-shot delay: its Tick handler stops it before doing anything.
    ''' </summary>
    Private WithEvents Settling As New Timer() With {.Interval = 150}

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' The screenshot hotkeys are registered only in shell mode. Since OnHandleDestroyed
        ' unregisters them, a recreated handle registers them again on the new handle.
        If Not ShellDetection.IsShellMode() Then Exit Sub
        ' The screenshot keys, systemwide: Print Screen for the whole screen,
        ' Alt+Print Screen for the window in front.
        Dim A = FenreVel.Tried(Function() RegisterHotKey(Handle, HotWhole, 0, VK_SNAPSHOT), False)
        Dim B = FenreVel.Tried(Function() RegisterHotKey(Handle, HotWindow, MOD_ALT, VK_SNAPSHOT), False)
        Hotkeyed = A OrElse B
        ' RegisterHotKey returns False when another program already holds the key combination. The
        ' result is logged so that case can be traced.
        ShotLog("registered Print Screen " & A & ", Alt+Print Screen " & B)
    End Sub
    Private Shared Sub ShotLog(Said As String)
        ' The screenshot keys registered and what each press did, so a key that
        ' nothing answers can be traced in the file.
        Try
            ' Logging failures are swallowed, so a log that cannot be written never stops a
            ' screenshot.
            File.AppendAllText(FenreVel.Busy.Log, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  screenshot: " & Said & Environment.NewLine)
        Catch
        End Try
    End Sub
    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ' Runs before the base call, while Handle is still valid. Unregistering an id that was
        ' never registered just returns False.
        FenreVel.Tried(Function() UnregisterHotKey(Handle, HotWhole), False)
        FenreVel.Tried(Function() UnregisterHotKey(Handle, HotWindow), False)
        MyBase.OnHandleDestroyed(e)
    End Sub
    ' Whether the screenshot keys are registered systemwide; where they could not be (no user32
    ' under Mono), ProcessCmdKey takes them when they reach this window.
    Private Hotkeyed As Boolean = False
    Private Sub Shoot(WindowInFront As Boolean)
        ' Takes the picture, logs what came of it, chimes when a picture was
        ' made, and says so in a bubble.
        Dim Made = Screenshots.Take(WindowInFront)
        ShotLog("key arrived (" & If(WindowInFront, "window", "whole screen") & "), " &
                If(Made = "", "no picture", Made))
        ' The chime plays only when a picture was made. The bubble shows either way, for 3.5
        ' seconds.
        If Made <> "" Then Media.SystemSounds.Asterisk.Play()
        ShotToast.Say(ShotToast.Describe(Made), 3500, Nothing)

    End Sub
    Private Sub FitWorkArea()
        Try
            Dim Area = Screen.FromControl(Me).WorkingArea

            ' Returns early when the work area is unchanged, so the window is not toggled for
            ' nothing.
            If MaximizedBounds = Area Then Exit Sub
            MaximizedBounds = Area

            ' A maximized window keeps its old size until it is restored and
            ' maximized again, so it takes on the new area.
            If WindowState = FormWindowState.Maximized Then
                ' Each state change raises Resize, so the buttons are placed twice here.
                WindowState = FormWindowState.Normal
                WindowState = FormWindowState.Maximized
            End If
        Catch
        End Try

    End Sub
    ' After the settling delay, learn whether the window in front is ours or
    ' one of the apps a desktop carries, and color the chrome to match.
    Private Sub Settling_Tick(sender As Object, e As EventArgs) Handles Settling.Tick
        ' Stopped first, so each start yields exactly one tick, even if the rest throws.
        Settling.Stop()

        Try
            Dim Host = GetForegroundWindow()
            Dim Process As UInteger = 0
            GetWindowThreadProcessId(Host, Process)
            ' Any window of this process counts as ours, including dialogs and tool windows, not
            ' only the frame.
            Dim Ours = Host = Handle OrElse Process = CUInt(Diagnostics.Process.GetCurrentProcess().Id)
            If Not Ours Then
                ' Or one of the apps the desktop in front carries.
                Dim Source = Desktops.Active
                ' CInt overflows for a process id above Integer.MaxValue. The Catch then leaves
                ' WindowActive as it was.
                Ours = Source IsNot Nothing AndAlso Source.OwnsProcess(CInt(Process))
            End If
            DesktopColors.WindowActive = Ours

        Catch

        End Try

    End Sub
    ' The messages the window answers itself: a second start asking it forward, the screenshot
    ' keys, the work area or the taskbar made afresh, and the window in front changing.
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_HOTKEY Then
            ' The key's id tells the window in front from the whole screen.
            Shoot(m.WParam.ToInt32() = HotWindow)
            Exit Sub
        End If
        If SingleInstance.WakeMessage <> 0 AndAlso m.Msg = SingleInstance.WakeMessage Then
            BringForward()
            Exit Sub
        End If
        If (m.Msg = WM_SETTINGCHANGE AndAlso m.WParam.ToInt32() = SPI_SETWORKAREA) OrElse
           (TaskbarCreated <> 0 AndAlso m.Msg = TaskbarCreated) Then FitWorkArea()
        ' Activation moving to or from this window: the chrome is coloured once it settles.
        If m.Msg = WM_NCACTIVATE Then Settling.Stop() : Settling.Start()
        MyBase.WndProc(m)
    End Sub
#End Region


#Region " Drawing "
    ' Shows a property sheet in the properties drawer. Titled remembers which
    ' sheet it was; emptied when nothing is selected.
    Public Shared Sub Present(Sheet As PropertySheet)
        Titled = If(Sheet Is Nothing, "", Sheet.Title)
        Current?.Facts.Present(Sheet)
    End Sub

    ' Opens the properties drawer, putting its tab on the strip if need be.
    Public Shared Sub OpenProperties()
        If Current Is Nothing Then Exit Sub
        ShowSideTab("Properties", True)
        ' ToggleOpen would close a drawer that is already open, so it is called only when the
        ' drawer is closed.
        If Not Inspecting Then
            Current.Sidebar.ToggleOpen(Current.Sidebar.IndexOf(Current.PropertiesPane))
        End If
    End Sub

    Public Shared Sub OpenJukebox()
        If Current Is Nothing Then Exit Sub
        ShowSideTab("Jukebox", True)
        Dim Index = Current.Sidebar.IndexOf(Current.PlaylistPane)
        ' IndexOf below zero means the panel is not on the strip. An open drawer is left open.
        If Index >= 0 AndAlso Not Current.Sidebar.OpenIndices.Contains(Index) Then
            Current.Sidebar.ToggleOpen(Index)
        End If
    End Sub

#Region " Which Side Tabs show "
    ' Every panel of the strip, with whether its tab is shown.
    Public Shared Function SideTabs() As List(Of KeyValuePair(Of String, Boolean))
        If Current Is Nothing Then Return New List(Of KeyValuePair(Of String, Boolean))
        Return Current.Sidebar.Panels.
            Select(Function(P As FenreVel.SlidePanel) New KeyValuePair(Of String, Boolean)(P.Caption, P.OnStrip)).
            ToList()
    End Function
    Public Shared Sub ShowSideTab(Caption As String, Shown As Boolean)
        ' With no frame, Wanted is Nothing and the method exits before Current is used. Captions
        ' match case-insensitively, and the first match wins.
        Dim Wanted = Current?.Sidebar.Panels.FirstOrDefault(Function(P)
                                                                Return String.Equals(P.Caption, Caption, StringComparison.OrdinalIgnoreCase)
                                                            End Function)
        If Wanted Is Nothing Then Exit Sub
        Wanted.OnStrip = Shown
        ' How the strip looks goes back to disk.
        Sidebar_Settings.Take(Current.Sidebar)
    End Sub
#End Region

#Region " Dressing the Sidebar "
    ' Hooks the plug-ins' slide-outs onto the side strip.
    Public Sub HostPlugIns()
        For Each Out As SideOut In PlugIns.SlideOuts()
            ' The frame's only strip is on the right, so a slide-out asking for another edge
            ' (Notes the left, Wikipedia the top) is hosted there too rather than dropped.
                ' Matched by object, so running this again does not host the same slide-out twice.
                ' Two different slide-outs with the same caption still get two panels.
                If Not SideOuts.Any(Function(S) ReferenceEquals(S.Value, Out)) Then
                    Dim Dock = AddSidePanel(Out.Caption, SystemColors.Window)
                    SideOuts.Add(New KeyValuePair(Of FenreVel.SlidePanel, SideOut)(Dock, Out))
                    ' The plug-in's content fills the panel.
                    Dim PlugInContent As Control = Out.Control
                    ' A missing or disposed control leaves the panel empty. The slide-out stays
                    ' recorded in SideOuts, so it is not tried again.
                    If PlugInContent IsNot Nothing AndAlso Not PlugInContent.IsDisposed Then
                        PlugInContent.Dock = DockStyle.Fill
                        Dock.Controls.Add(PlugInContent)
                    End If
                End If
        Next
        DressSide()
    End Sub
    ' The calculator gets its own deck too. It asks for the width it needs,
    ' and the strip widens the panel as far as it may.
    Private Sub HostCalculator()
        ' Hosting is done once. Later calls do nothing.
        If CalcPane IsNot Nothing Then Exit Sub
        Dim Dock = AddSidePanel("Calculator", SystemColors.Window)
        ' The calculator's request is capped at the strip's maximum. For example, asking for 420
        ' with a MaxExtent of 360 gives 360.
        CalcPane = New CalculatorPane(Sub(Wide As Integer) Sidebar.PanelExtent = Math.Min(Wide, Sidebar.MaxExtent)) With {.Dock = DockStyle.Fill}
        Dock.Controls.Add(CalcPane)
        DressSide()
    End Sub

    Public Sub HostClaude()
        ' The Claude chat gets its deck on the side strip. The pane can ask to
        ' move to the desktop in front or back to its drawer.
        If ClaudeHome IsNot Nothing Then Exit Sub
        Dim Panel = AddSidePanel("Claude", SystemColors.Window)
        ClaudeHome = ClaudePane.InPanel(Panel)
        AddHandler ClaudeHome.ExpandAsked, Sub() ClaudeToView(Panel)
        AddHandler ClaudeHome.ContractAsked, Sub() OpenClaudePanel(Panel)
        DressSide()
    End Sub

    ' Opens the chat drawer if it is not open already.
    Private Sub OpenClaudePanel(Panel As FenreVel.SlidePanel)
        Try
            Dim Index = Sidebar.IndexOf(Panel)
            ' Does nothing when the drawer is gone or already open, since ToggleOpen would close
            ' it.
            If Index < 0 OrElse Sidebar.OpenIndices.Contains(Index) Then Exit Sub
            Sidebar.ToggleOpen(Index)
        Catch ex As Exception
        End Try
    End Sub
    ' Moves the chat to the desktop in front, closing its drawer once it is there.
    Private Async Sub ClaudeToView(Panel As FenreVel.SlidePanel)
        ' An Async Sub has no Task to carry exceptions, so the Try covers the Await as well.
        Try
            Dim General = TryCast(Desktops.SelectedTab, Desktop_General)
            If General Is Nothing Then Exit Sub
            ' The drawer is closed only when OpenClaude reports success. Otherwise the chat stays
            ' in its drawer.
            If Await General.OpenClaude() Then
                ' The index is read after the Await, since the strip may have changed while
                ' waiting.
                Dim Index = Sidebar.IndexOf(Panel)
                If Index >= 0 AndAlso Sidebar.OpenIndices.Contains(Index) Then
                    Sidebar.ToggleOpen(Index)
                End If
            End If
        Catch
        End Try
    End Sub
    Public Sub HostSearch()
        ' The relevant-files search gets its deck on the side strip, searching
        ' whichever desktop is in front.
        If SearchHome IsNot Nothing Then Exit Sub
        SearchPanel = AddSidePanel("Search", SystemColors.Window)
        ' The function is called at search time, so the search follows whichever desktop tab is
        ' selected then.
        SearchHome = SearchPane.InPanel(SearchPanel, Function() TryCast(Desktops.SelectedTab, Desktop_General))
        DressSide()
    End Sub
    ' Opens the search drawer, searching for Words when some are given.
    Public Shared Sub OpenSearch(Optional Words As String = "")
        ' Does nothing before HostSearch has run.
        If Current Is Nothing OrElse Current.SearchHome Is Nothing Then Exit Sub
        ShowSideTab("Search", True)
        Dim Index = Current.Sidebar.IndexOf(Current.SearchPanel)
        If Index >= 0 AndAlso Not Current.Sidebar.OpenIndices.Contains(Index) Then
            Current.Sidebar.ToggleOpen(Index)
        End If
        ' With no words given, the drawer just opens.
        If Words <> "" Then Current.SearchHome.SearchFor(Words)
    End Sub
    Private Sub WireSideMenus()
        ' The strip and each tab keep a menu of what can be shown, built fresh
        ' each time it is asked for.
        Sidebar.StripMenu = New ContextMenuStrip()
        ' Only panels that exist now get a tab menu. Frame_Load calls this after every Host
        ' method.
        Sidebar.StripMenuWanted = AddressOf FillSideMenu
        For Each Panel In Sidebar.Panels
            Panel.TabMenu = New ContextMenuStrip()
            Panel.TabMenuWanted = AddressOf FillSideMenu
        Next
    End Sub
    Private Sub FillSideMenu(Menu As ContextMenuStrip)
        ' Clears the old items so each opening rebuilds the menu instead of appending to it.
        ItemMenu.Emptied(Menu.Items)
        Menu.Items.Add(New ToolStripLabel("Side Tabs") With {.Font = New Font("Segoe UI", 8.25!, FontStyle.Bold)})
        For Each Tab As KeyValuePair(Of String, Boolean) In SideTabs()
            Dim Caption = Tab.Key, Item As New ToolStripMenuItem(Caption) With {.Checked = Tab.Value}
            ' Item.Checked reflects the state when the menu was built, so a click flips that tab's
            ' visibility.
            AddHandler Item.Click, Sub() ShowSideTab(Caption, Not Item.Checked)
            Menu.Items.Add(Item)
        Next
    End Sub
    ' The strip takes its colors from the desktops' borders, so the two pieces
    ' belong to one another.
    Private Sub DressSide()
        Try
            Sidebar.RestingTabColor = SystemColors.Menu
            Sidebar.StripColor = DesktopColors.Border
            TopBand.BackColor = DesktopColors.Border
            RightColumn.BackColor = DesktopColors.Border
            Desktop_General.DealTabColors(Sidebar)
        Catch
        End Try
    End Sub
    Private Sub ColorsChanged()
        Try
            ' Changed can be raised while the form is disposed or before its handle exists.
            ' BeginInvoke needs a handle and runs DressSide on the UI thread later. Without a
            ' handle, DressSide is called directly.
            If IsDisposed Then Exit Sub
            If IsHandleCreated Then
                BeginInvoke(New Action(AddressOf DressSide))
            Else
                DressSide()
            End If
        Catch
        End Try
    End Sub
    Private Function AddSidePanel(Caption As String, Fill As Color) As FenreVel.SlidePanel
        Dim Panel = Sidebar.AddPanel(Caption, False)
        Panel.BackColor = Fill
        Panel.Translucent = False
        Return Panel
    End Function
#End Region

#End Region

#Region " The side drawers "
    ' The side drawers are hosted by a slide box on the right side of the window.

    Private Sub Sidebar_SelectionChanged(sender As Object, e As EventArgs) Handles Sidebar.SelectionChanged
        ' The open drawers changed: remember them, let the desktop in front
        ' describe its selection again, and place the buttons anew.
        Sidebar_Settings.Take(Sidebar)
        TryCast(Desktops.SelectedTab, Desktop_General)?.Redescribe()
        PlaceButtons()
    End Sub
    Private Sub Sidebar_Resized() Handles Sidebar.Resized
        Sidebar_Settings.Take(Sidebar)
    End Sub
    ' The side column keeps the width of the side strip.
    Private Sub Sidebar_SizeChanged(sender As Object, e As EventArgs) Handles Sidebar.SizeChanged
        ' Invalidate(True) repaints the desktops and their children after the column width
        ' changes.
        If RightColumn.Width <> Sidebar.Width Then RightColumn.Width = Sidebar.Width
        Desktops.Invalidate(True)
    End Sub
    ' The top band in the side column matches the height of the desktops' tab row.
    Private Sub Desktops_Layout(sender As Object, e As LayoutEventArgs) Handles Desktops.Layout
        Try
            ' At least 24 px. Before the tab row is laid out, DisplayRectangle.Top may be 0, which
            ' gives 24.
            Dim Band = Math.Max(24, Desktops.DisplayRectangle.Top)
            If TopBand.Height <> Band Then TopBand.Height = Band
        Catch

        End Try
    End Sub
    ' The drawers have been reordered.
    Private Sub Sidebar_Reordered() Handles Sidebar.Reordered
        Sidebar_Settings.Take(Sidebar)
    End Sub
#End Region

#Region " Keyboard window control "
    Private Sub ApplyWindowStyle()
        ' In shell mode, the window takes the whole screen and carries no furniture.
        If ShellDetection.IsShellMode() Then
            FormBorderStyle = FormBorderStyle.None
            WindowState = FormWindowState.Maximized
            ControlBox = False
        Else
            ' Otherwise the window moves and sizes like any other.
            FormBorderStyle = FormBorderStyle.Sizable
            WindowState = FormWindowState.Normal
            ControlBox = True
            MinimizeBox = True
            MaximizeBox = True
            ShowInTaskbar = True
            ' A restored window never shrinks below this.
            MinimumSize = New Size(720, 480)
            ' Remember the bounds and whether we were maximized.
            WindowSettings = New FenreVel.SystemRegistry("", Nothing)
            ' A saved maximized state is honored only when not started windowed.
            RestoreBounds_(Not Startup.IsWindowed())
            ' Unless started windowed, the window opens maximized.
            If Not Startup.IsWindowed() Then WindowState = FormWindowState.Maximized
        End If
    End Sub
    Public Function Pressed(ByVal keyData As Keys) As Boolean
        Try
            ' &H100 is WM_KEYDOWN. The wParam carries only the key code, while keyData keeps the
            ' modifiers for ProcessCmdKey. Reading Handle creates it if it does not exist yet.
            Dim msg As Message = Message.Create(Me.Handle, &H100, New IntPtr(CInt(keyData And Keys.KeyCode)), IntPtr.Zero)
            Return Me.ProcessCmdKey(msg, keyData)
        Catch
        End Try
        Return False
    End Function
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Esc brings a maximized or minimized window back to a visible size,
        ' outside shell mode.
        If keyData = Keys.Escape AndAlso WindowState <> FormWindowState.Normal AndAlso Not ShellDetection.IsShellMode() Then
            RestoreToVisible()
            Return True
        End If
        If (keyData And Keys.KeyCode) = Keys.PrintScreen AndAlso Not Hotkeyed AndAlso ShellDetection.IsShellMode() Then
            Shoot((keyData And Keys.Alt) = Keys.Alt)
            Return True
        End If
        ' F5 reloads the formatted document in front.
        If keyData = Keys.F5 Then
            ' When there is no formatted document in front, F5 falls through to the base handling.
            If TypeOf Desktops.SelectedTab Is Desktop_General Then
                Dim Formatted = TryCast(CType(Desktops.SelectedTab, Desktop_General).ActiveView?.CurrentDocument, Document_Formatted)
                If Formatted IsNot Nothing Then
                    Formatted.Reload()
                    Return True
                End If
            End If
        End If
        ' F1 opens the help page for what is in front.
        If keyData = Keys.F1 AndAlso TypeOf Desktops.SelectedTab Is Desktop_General Then
            Dim page = HelpPages.TopicFor(Me)
            CType(Desktops.SelectedTab, Desktop_General).OpenHelp(page)
            Return True
        End If
        ' Ctrl+Comma opens the Settings page.
        If keyData = (Keys.Control Or Keys.Oemcomma) AndAlso TypeOf Desktops.SelectedTab Is Desktop_General Then
            CType(Desktops.SelectedTab, Desktop_General).OpenSettings()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ' Restores the window; if it would still cover the work area, it is sized
    ' to three quarters of it and centered.
    Private Sub RestoreToVisible()
        WindowState = FormWindowState.Normal
        Dim Area = Screen.FromControl(Me).WorkingArea
        If Width >= Area.Width OrElse Height >= Area.Height Then
            ' For example, a 1920×1040 work area gives 1440×780. The result never goes below
            ' MinimumSize (720×480).
            Size = New Size(Math.Max(MinimumSize.Width, CInt(Area.Width * 0.75)), Math.Max(MinimumSize.Height, CInt(Area.Height * 0.75)))
            ' Centered within the work area using integer division.
            Location = New Point(Area.Left + (Area.Width - Width) \ 2, Area.Top + (Area.Height - Height) \ 2)
        End If
    End Sub
    Private Sub RestoreBounds_(AllowMaximized As Boolean)
        Dim W = WindowSettings.IntValue("WindowWidth", 0)
        Dim H = WindowSettings.IntValue("WindowHeight", 0)
        ' Nothing usable saved: let Windows place a window of the default size.
        If W < MinimumSize.Width OrElse H < MinimumSize.Height Then
            StartPosition = FormStartPosition.WindowsDefaultLocation
            Size = New Size(1100, 760)
            Exit Sub
        End If
        Dim Saved As New Rectangle(WindowSettings.IntValue("WindowLeft", 0), WindowSettings.IntValue("WindowTop", 0), W, H)
        ' Verify the saved position is still on some screen -- a monitor may have
        ' been disconnected. If not, let Windows place it.
        ' This prevents the window from opening out of screen.
        If Not Screen.AllScreens.Any(Function(S) S.WorkingArea.IntersectsWith(Saved)) Then
            StartPosition = FormStartPosition.WindowsDefaultLocation
            ' The saved size is kept even though Windows chooses the position.
            Size = Saved.Size
            Exit Sub
        End If
        StartPosition = FormStartPosition.Manual
        Bounds = Saved
        If AllowMaximized AndAlso WindowSettings.BoolValue("WindowMaximized", False) Then WindowState = FormWindowState.Maximized
    End Sub
    Private Sub SaveBounds()
        If WindowSettings IsNot Nothing Then
            Try
                ' A maximized window's current bounds don't reflect the restored size.
                Dim R = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
                WindowSettings.SetValue("WindowLeft", R.Left)
                WindowSettings.SetValue("WindowTop", R.Top)
                WindowSettings.SetValue("WindowWidth", R.Width)
                WindowSettings.SetValue("WindowHeight", R.Height)
                WindowSettings.SetValue("WindowMaximized", WindowState = FormWindowState.Maximized)
            Catch

            End Try
        End If
    End Sub
#End Region

#Region " Loading and Closing "
    Private Sub Frame_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Watchdog.Start()
        Task.Run(Sub()
                     FileTypes.RegisterThisProgram()
                 End Sub)
        FenreVel.MediaBox.Warm()
        ' The plug-ins start before the side strip is dressed, so their
        ' slide-outs get their decks.
        PlugIns.Start()
        HostSearch()
        HostPlugIns()
        HostCalculator()
        HostClaude()
        WireSideMenus()
        ' Saved strip settings are applied after every panel exists, including the plug-ins'
        ' panels.
        Sidebar_Settings.ApplyTo(Sidebar)

        HelpPages.Watch(Me)

        MailOutbox.Start()

        ' Lets the plug-ins find the desktop in front.
        PlugIns.DesktopInFront = Function() TryCast(Desktops.SelectedTab, Desktop_General)
        ' A progress box while the desktops are built.
        Dim Waiting = FenreVel.InitializationBox.Begin(My.Application.Info.ProductName, "Setting things up...",
            IO.Path.Combine(Application.StartupPath, "Resources", "Icon.png"), 3, Nothing, BuildVersion(), FenreVel.AboutBox.LibraryText())
        ' The Finally shows the window (Opacity was 0) and closes the progress box even if
        ' building throws. The exception still propagates afterwards.
        Try
            BuildEverything(Waiting)
            ' Renders left unfinished last time are taken up again.
            Closing_("renders resumed", AddressOf RenderQueue.TakeUp)
        Finally
            Waiting.Done(False)
            Opacity = 1
            Activate()
            StartupApps.Start()
            ' The check for updates runs once the window is up.
            Updating.CheckAtStart(Me)
            ' Torrents from last time continue.
            Torrenting.ResumeAtStart()
            Task.Run(
            Sub()
                Try
                    ' Waits 30 seconds on a pool thread before collecting, leaving startup alone.
                    Threading.Thread.Sleep(30000)
                    FilmMemory.CollectIfDue(30)
                Catch

                End Try
            End Sub)
        End Try
    End Sub
    ' Builds the desktops and the chrome around them, reporting progress.
    Private Sub BuildEverything(Waiting As FenreVel.InitializationBox)
        ' The add-a-desktop tab goes in before any desktop.
        Desktops.TabPages.Add(New Desktop_Add(Desktops))
        Waiting.Progress = 15
        Waiting.Status = "Loading your desktops..."

        Waiting.Progress = 25
        ' With no saved desktops, a Home desktop is made, so the tabs are never empty.
        If Desktops.LoadDesktops() = 0 Then
            Desktops.AddDesktop("Home", "A dashboard for starting out.", DesktopDefinition.ResolveSpecialFolder("Desktop"), "Desktop (Home)", False)
        End If
        Waiting.Progress = 70
        Desktops.PendButterfly()

        ' What's changed is shown when it is due; otherwise the first desktop.
        If Not WhatsChanged.IsDue() OrElse Not Desktops.ShowWhatsChanged() Then Desktops.SelectFirstDesktop()
        Desktops.WarmTheRest()

        Waiting.Status = "Almost there..."
        Waiting.Progress = 85
        Try
            Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch

        End Try
        ' In shell mode the Exit button opens a power menu.
        RunningAsShell = ShellDetection.IsShellMode()
        ' The power menu is built only in shell mode. Otherwise Exit closes the window.
        If RunningAsShell Then BuildPowerMenu()
        cmd_Exit.Text = "Exit"
        Controls.Add(cmd_About)
        Controls.Add(cmd_Exit)
        ' The buttons are added to the frame after the docked desktops, and brought to the front
        ' so they draw above them.
        cmd_About.BringToFront()
        cmd_Exit.BringToFront()
        PlaceButtons()
        Ticking.Start()
        ' The bottom band follows transfers, mail checks, loudness and cloud fetches.
        AddHandler Transfers.Changed, AddressOf Transfers_Changed
        AddHandler MailChecks.Changed, AddressOf MailChecks_Changed
        ' Loudness changes share the mail handler. Both just re-run Transfers_Changed.
        AddHandler Loudness.Changed, AddressOf MailChecks_Changed
        AddHandler CloudFetch.Changed, AddressOf CloudFetch_Changed
        CloudFetch.Listen()
        ' The total of the document in front.
        AddHandler Document_Base.TallyChanged, AddressOf Tally_Changed

        Task.Run(Sub() QuietSounds.RestoreLeftover())

        ' Clicking the clock opens the calendar.
        AddHandler Clock.MouseUp, AddressOf Clock_MouseUp
        AddHandler Document_Formatted.Hovering, AddressOf Hovered
    End Sub

    Private Sub Tally_Changed(sender As Object, e As EventArgs)
        Retallied()
    End Sub

    ' Shows the total of the document in front in the bottom band, when there
    ' is room and nothing else is shown there.
    Private Sub Retallied()
        Try
            Dim Source = TryCast(Desktops.SelectedTab, Desktop_General)
            Dim What = If(Source?.ActiveView?.Document?.Tally, "")
            ' The total yields to the transfer bar and the hovered text, and needs more than 60 px
            ' of room.
            Dim Wanted = What <> "" AndAlso Not StripBusy() AndAlso Not Pointed.Visible AndAlso Tallied.Parent IsNot Nothing AndAlso Tallied.Width > 60
            If Tallied.Text <> What Then Tallied.Text = What
            If Tallied.Visible <> Wanted Then Tallied.Visible = Wanted
        Catch

        End Try
    End Sub

    ' Shows what the pointer rests on, clipped in the middle to fit the room.
    Private Sub Hovered(Where As String)
        Try
            Dim What = If(Where, "").Trim()
            If What <> "" AndAlso Pointed.Width > 20 Then
                Dim Room = Pointed.Width - 4
                If TextRenderer.MeasureText(What, Pointed.Font).Width > Room Then
                    ' Middle ellipsis: N shrinks by 4 characters until the first N\2 and last N\2
                    ' characters, joined by "...", fit. For example, with 100 characters the first
                    ' try keeps 48 + 48. It stops at 12 characters even if the text is still too
                    ' wide.
                    Dim N = What.Length
                    While N > 12 AndAlso TextRenderer.MeasureText(What.Substring(0, N \ 2) & "..." & What.Substring(What.Length - N \ 2), Pointed.Font).Width > Room
                        N -= 4
                    End While
                    What = What.Substring(0, N \ 2) & "..." & What.Substring(What.Length - N \ 2)
                End If
            End If
            If Pointed.Text <> What Then Pointed.Text = What
            Pointing()
        Catch

        End Try
        ' Called after the hovered text changes, because Pointed's visibility decides whether the
        ' total may show.
        Retallied()
    End Sub
    ' The hovered text shows when there is any and the transfer bar is not busy.
    Private Sub Pointing()
        Try
            Dim Wanted = Pointed.Text <> "" AndAlso Not StripBusy() AndAlso Pointed.Parent IsNot Nothing AndAlso Pointed.Width > 20
            If Pointed.Visible <> Wanted Then Pointed.Visible = Wanted
            ' Brought to the front over Tallied, which sits in the same bounds.
            If Wanted Then Pointed.BringToFront()
        Catch

        End Try
    End Sub

#Region " The Watch "
    ' The clock is renewed every second.
    Private WithEvents Ticking As New Timer() With {.Interval = 1000}
    Private Sub Ticking_Tick(sender As Object, e As EventArgs) Handles Ticking.Tick
        Told()
        Retallied()
    End Sub
    Private Sub Told()
        Try
            If Clock.IsDisposed OrElse Clock.Parent Is Nothing Then Exit Sub
            Dim Now = Date.Now ' Just the once, to reuse
            ' The full date when it fits, otherwise the time alone.
            Dim Full = Now.ToString("D") & "    " & Now.ToShortTimeString()
            ' The 12 px is a margin around the text. When the full date plus that margin does not
            ' fit, only the short time is shown.
            Dim What = If(TextRenderer.MeasureText(Full, Clock.Font).Width + 12 <= Clock.Width, Full, Now.ToShortTimeString())
            If Clock.Text <> What Then Clock.Text = What
        Catch

        End Try
    End Sub
    Private Sub Clock_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub
        ' A release outside the label, after dragging off it, does not open the calendar.
        If Not Clock.ClientRectangle.Contains(e.Location) Then Exit Sub
        TryCast(Desktops.SelectedTab, Desktop_General)?.OpenCalendar()
    End Sub

    ' Takes the clock and the bottom-band labels back from a control that is
    ' going away.
    Public Shared Sub Reclaim(Owner As Control)
        Try
            ' The clock and the band labels are shared and are reparented onto whichever desktop
            ' is in front. Removing them from an owner that is going away keeps them from being
            ' disposed along with its children.
            If Owner IsNot Nothing AndAlso Clock.Parent Is Owner Then Owner.Controls.Remove(Clock)
            If Owner IsNot Nothing AndAlso TransferBar.Parent Is Owner Then Owner.Controls.Remove(TransferBar)
            If Owner IsNot Nothing AndAlso Pointed.Parent Is Owner Then Owner.Controls.Remove(Pointed)
            If Owner IsNot Nothing AndAlso Tallied.Parent Is Owner Then Owner.Controls.Remove(Tallied)
        Catch
        End Try
    End Sub
    ' Placed again to fit whatever size the window takes.
    Private Sub Frame_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        PlaceButtons()
    End Sub
    ' A change that starts or stops the work places the bar anew; otherwise the
    ' bar is only repainted, and drawn at most every 100 milliseconds.
    Private Sub Transfers_Changed(sender As Object, e As EventArgs)
        ' A change in busy state shows or hides the bar, which needs a new layout. Otherwise only
        ' a repaint is queued.
        If StripBusy() <> TransferBar.Visible Then PlaceButtons() Else TransferBar.Invalidate()
        Pointing()
        ' Update paints synchronously, which is expensive, so it happens at most once every 100
        ' ms. Notices 30 ms apart, for example, are drawn only every fourth time.
        If TransferBar.Visible AndAlso FenreVel.Net48.TickCount64 - LastStripDrawn >= 100 Then
            LastStripDrawn = FenreVel.Net48.TickCount64
            TransferBar.Update()
        End If
    End Sub
    Private Sub MailChecks_Changed()
        Transfers_Changed(Nothing, EventArgs.Empty)
    End Sub
    Private Sub CloudFetch_Changed()
        Transfers_Changed(Nothing, EventArgs.Empty)
        ' Cloud fetches are always painted at once, skipping the 100 ms limit.
        If TransferBar.Visible Then TransferBar.Update()
    End Sub

    ' Whether anything is going on that the transfer bar shows.
    Private Shared Function StripBusy() As Boolean
        Return Transfers.Running IsNot Nothing OrElse CloudFetch.Activity <> "" _
            OrElse MailChecks.Activity <> "" OrElse Loudness.Activity <> ""
    End Function
    Friend Sub PlaceButtons()
        Using FenreVel.Ledger.Timing("buttons placed")
            Placing()
        End Using
    End Sub
    Private Sub Placing()
        Dim Follower = TryCast(Desktops.SelectedTab, Desktop_General)
        ' The buttons follow the document band of the desktop in front, in
        ' frame coordinates.
        Dim DocBounds = ClientRectangle
        If Follower IsNot Nothing Then
            Dim Page = Follower.DocumentBand
            If Page.Width > 100 Then
                ' RectangleToClient takes screen coordinates, so DocumentBand is taken to be in
                ' screen coordinates. A band 100 px wide or narrower is ignored, and the whole
                ' client area is used.
                DocBounds = RectangleToClient(Page)
                DocBounds.Width -= Follower.DocumentArea.Padding.Right
            End If
        End If
        ' The buttons sit centered in the button row at the bottom.
        Dim ButtonY = DocBounds.Bottom - ButtonRowHeight + (ButtonRowHeight - cmd_Exit.Height) \ 2
        PlaceAt(cmd_Exit, New Point(DocBounds.Right - cmd_Exit.Width, ButtonY))
        PlaceAt(cmd_About, New Point(cmd_Exit.Left - cmd_About.Width - 8, ButtonY))
        ' The clock and the bottom-band labels live on the desktop in front,
        ' left of the buttons.
        If Follower Is Nothing OrElse Clock.IsDisposed Then Exit Sub
        Dim Floor = DocBounds.Left
        Dim Room = cmd_About.Left - 8 - Floor
        For Each Shown As Control In New Control() {Clock, TransferBar, Tallied, Pointed}
            ' Each shared band control moves to the desktop in front. A control can have only one
            ' parent, so it is removed from its old one first.
            If Shown.Parent IsNot Follower Then
                If Shown.Parent IsNot Nothing Then Shown.Parent.Controls.Remove(Shown)
                Follower.Controls.Add(Shown)
                Shown.BringToFront()
            End If
        Next
        ' A long sample date and time is measured to size the clock's widest text for the current
        ' font.
        Dim DateNaming = TextRenderer.MeasureText("Wednesday, September 30, 2026    12:00 PM", Clock.Font).Width + 12
        Dim TimeNaming = TextRenderer.MeasureText("12:00 PM", Clock.Font).Width + 12
        ' The full date only when it leaves room for the rest.
        Dim Length As Integer = If(Room >= DateNaming + 300, DateNaming, TimeNaming)
        ' Button positions are in frame coordinates. They are converted through screen coordinates
        ' into the desktop's own coordinates.
        Dim Place = Follower.PointToClient(PointToScreen(New Point(cmd_About.Left - 8 - Length, ButtonY)))
        Dim WantClock As New Rectangle(Place.X, Place.Y, Length, cmd_Exit.Height)
        If Clock.Bounds <> WantClock Then Clock.Bounds = WantClock
        ' Hidden when even the chosen width does not fit in the room left of the buttons.
        Clock.Visible = Length <= Room
        ' The rest of the band, from the left edge to the clock.
        Dim Busy = StripBusy()
        ' This can go negative when the clock takes all the room. The rectangle below clamps it to
        ' zero.
        Dim Width = Room - Length - 8
        Dim Origin = Follower.PointToClient(PointToScreen(New Point(Floor, ButtonY)))
        Dim WantWide As New Rectangle(Origin.X, Origin.Y, Math.Max(0, Width), cmd_Exit.Height)
        If TransferBar.Bounds <> WantWide Then TransferBar.Bounds = WantWide
        ' The bar shows only while something is busy and there are more than 160 px for it.
        TransferBar.Visible = Busy AndAlso Width > 160
        ' The labels share the bar's place; only one of them is visible at a time.
        If Pointed.Bounds <> WantWide Then Pointed.Bounds = WantWide
        If Tallied.Bounds <> WantWide Then Tallied.Bounds = WantWide
        Told()
        Pointing()
        Retallied()
    End Sub
    Private Shared Sub PlaceAt(Button As Control, Where As Point)
        If Button.Location <> Where Then Button.Location = Where
    End Sub
    Private Function PageBottom() As Integer
        Dim Leaf As Control = Desktops.SelectedTab
        If Leaf Is Nothing OrElse Not Leaf.IsHandleCreated Then Return ClientSize.Height
        Try
            Dim Bottom = Leaf.PointToScreen(New Point(0, Leaf.ClientSize.Height))
            Return PointToClient(Bottom).Y
        Catch
            Return ClientSize.Height
        End Try
    End Function

    ' A new desktop in front: clear the hovered text and place the buttons anew.
    Private Sub Desktops_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Desktops.SelectedIndexChanged
        Hovered("")
        PlaceButtons()
    End Sub
#End Region

#Region " The Workspace "
    ''' <summary>
    ''' True only between starting the WhenIdle wait and its continuation calling Close again.
    ''' </summary>
    Private Leaving As Boolean = False

    Private Sub Frame_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' When Windows shuts down or Task Manager closes the program, nothing is
        ' asked; otherwise the desktops may refuse to let go.
        If e.CloseReason = CloseReason.WindowsShutDown OrElse e.CloseReason = CloseReason.TaskManagerClosing Then
            SaveAsking.Unattended = True
        ElseIf Not Desktops.MayLeave() Then
            e.Cancel = True
            Exit Sub
        End If
        ' A running transfer is finished before the window closes, if the user agrees.
        Dim Running = Transfers.Running
        ' The question is skipped on the retry that follows the wait (Leaving is True) and when
        ' Windows or Task Manager ends the program, since no answer could be given then.
        If Running IsNot Nothing AndAlso Not Leaving AndAlso e.CloseReason <> CloseReason.WindowsShutDown AndAlso e.CloseReason <> CloseReason.TaskManagerClosing Then
            Dim What = Running.Verb.ToLowerInvariant() & " " &
                       If(Running.Count = 1, "1 item", Running.Count.ToString() & " items") &
                       If(Running.Into <> "", " to " & Running.Into, "")
            If Not FenreVel.SuperMessages.AskBox("Desktop Minder is still " & What & " (" & Running.Done & " of " & Running.Count & " done)." & vbCrLf & vbCrLf &
                    "It will finish before it closes, and nothing is lost, but that takes as long as it takes. Exit when it is done?",
                    "Exit", MessageBoxIcon.Warning) Then
                e.Cancel = True
                Exit Sub
            End If
        End If
        ' Transfers still waiting to start are cancelled, if the user agrees.
        Dim Leftover = Transfers.Queued().Count - If(Transfers.Running Is Nothing, 0, 1)
        If Leftover > 0 Then
            If Not FenreVel.SuperMessages.AskBox(If(Leftover = 1, "One transfer is still waiting", Leftover.ToString() & " transfers are still waiting") &
                " to start. Leave without doing it?", "Exit", MessageBoxIcon.Question) Then
                e.Cancel = True
                Exit Sub
            End If
            For Each Enqueued In Transfers.Queued()
                ' Only transfers that have not started are cancelled. The running one is left to
                ' finish through the wait below.
                If Not Enqueued.Running Then Enqueued.Cancel()
            Next
        End If
        ' While a transfer runs, closing waits for it and tries again.
        If Transfers.Running IsNot Nothing Then
            e.Cancel = True
            If Not Leaving Then
                Leaving = True
                Transfers.WhenIdle().ContinueWith(Sub(T As System.Threading.Tasks.Task)
                                                      Leaving = False
                                                      Close()
                                                  End Sub, System.Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext())
            End If
            Exit Sub
        End If
        ' The shutdown steps, each on its own so one failing doesn't stop the rest.
        Closing_("bounds", AddressOf SaveBounds)
        Closing_("desktops", Sub() Desktops.SaveDesktops(False))
        Closing_("butterfly", Sub() Desktops.KeepButterfly())
        Closing_("player", Sub() Jukebox.Hush())
        Closing_("plug-ins", AddressOf PlugIns.StopAll)
        Closing_("calculator", Sub() CalcPane?.Release())
        Closing_("claude", Sub() ClaudeHome?.Release())
        Closing_("renders", AddressOf RenderQueue.Close)
        Closing_("outbox", AddressOf MailOutbox.Stop)

        ' Comes after the desktops have been saved and the plug-ins stopped.
        Closing_("terminate", Sub() Desktops.TerminateAll())
        Closing_("render record", AddressOf RenderQueue.Record)

        ' Last step, and bounded at five seconds.
        Closing_("films", Sub() FilmMemory.Flush(TimeSpan.FromSeconds(5)))
    End Sub
    ' Runs one shutdown step; a failure is written to the log.
    Private Shared Sub Closing_(What As String, Step_ As Action)
        Try
            ' A failing step is logged with its exception type, message and stack. If the log
            ' itself cannot be written, that failure is swallowed too, so shutdown goes on.
            Step_.Invoke()
        Catch ex As Exception
            Try
                File.AppendAllText(FenreVel.Busy.Log, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  closing, " & What & " failed: " & ex.GetType().Name & ": " & ex.Message & Environment.NewLine & ex.StackTrace & Environment.NewLine)
            Catch
            End Try
        End Try
    End Sub
#End Region
#End Region

#Region " Actual Shell Mode "
    ' In shell mode the Exit button opens a power menu.
    Private Sub BuildPowerMenu()
        PowerMenu = New ContextMenuStrip()
        AddMenuItem("Switch to Explorer", AddressOf OnSwitchToExplorer)

        PowerMenu.Items.Add(New ToolStripSeparator())
        AddMenuItem("Screenshot (Print Screen)", AddressOf OnScreenshot)
        PowerMenu.Items.Add(New ToolStripSeparator())
        AddMenuItem("Lock", AddressOf OnLock)
        AddMenuItem("Sign Out", AddressOf OnSignOut)

        PowerMenu.Items.Add(New ToolStripSeparator())
        AddMenuItem("Restart", AddressOf OnRestart)
        AddMenuItem("Shut Down", AddressOf OnShutDown)
        ' Not the registered shell: testing, so leaving is allowed.
        If Not ShellDetection.IsRegisteredShell() Then
            PowerMenu.Items.Add(New ToolStripSeparator())
            AddMenuItem("Exit Desktop Minder (test mode)", AddressOf OnExitTestMode)
        End If
    End Sub
    Private Sub OnExitTestMode(sender As Object, e As EventArgs)
        Close()
    End Sub
    Private Sub AddMenuItem(Caption As String, Handler As EventHandler)
        Dim Item As New ToolStripMenuItem(Caption)
        AddHandler Item.Click, Handler
        PowerMenu.Items.Add(Item)
    End Sub
    Private Async Sub OnScreenshot(sender As Object, e As EventArgs)
        ' Let the menu fade out before the picture is taken.
        Await Task.Delay(450)
        Shoot(False)
    End Sub
    Private Sub cmd_Exit_Click(sender As Object, e As EventArgs) Handles cmd_Exit.Click
        If RunningAsShell AndAlso PowerMenu IsNot Nothing Then
            ' The menu opens upward and to the left from the button's top-right corner.
            PowerMenu.Show(cmd_Exit, New Point(cmd_Exit.Width, 0), ToolStripDropDownDirection.AboveLeft)
        Else
            Close()
        End If
    End Sub
    Private Sub OnSwitchToExplorer(sender As Object, e As EventArgs)
        If Not FenreVel.SystemTools.StartExplorerShell() Then
            FenreVel.SuperMessages.MsgBox("Could not start Explorer.", "Switch to Explorer", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Outside shell mode, starting Explorer is enough, and the program closes.
        If Not RunningAsShell Then
            Close()
            Exit Sub
        End If
        ' Explorer now has the desktop; we wait in the tray.
        Desktops.SaveDesktops(False)
        ShowTrayIcon()
        Hide()
    End Sub
    Private Sub ShowTrayIcon()
        If TrayIcon Is Nothing Then
            ' Created once and reused. It stays hidden until the line below shows it.
            TrayIcon = New NotifyIcon() With {.Text = "Desktop Minder - double-click to return", .Visible = False}
            Try
                TrayIcon.Icon = Icon
            Catch
                ' Falls back to the system application icon when the form's icon cannot be used.
                TrayIcon.Icon = SystemIcons.Application
            End Try
            Dim Hand As New ContextMenuStrip()
            Dim ReturnItem As New ToolStripMenuItem("Return to Desktop Minder")
            AddHandler ReturnItem.Click, AddressOf OnRestoreFromTray
            Hand.Items.Add(ReturnItem)
            TrayIcon.ContextMenuStrip = Hand
        End If
        TrayIcon.Visible = True
    End Sub
    Private Sub TrayIcon_DoubleClick(sender As Object, e As EventArgs) Handles TrayIcon.DoubleClick
        OnRestoreFromTray(sender, e)
    End Sub
    Friend Sub BringForward()
        ' A second launch brings the running one back to the front.
        Try
            If Not Visible Then
                ' Back from the tray.
                If TrayIcon IsNot Nothing Then TrayIcon.Visible = False
                Show()
                ' Restores to Normal when started windowed, otherwise maximized.
                WindowState = If(Startup.IsWindowed(), FormWindowState.Normal, FormWindowState.Maximized)
            ElseIf WindowState = FormWindowState.Minimized Then
                WindowState = If(Startup.IsWindowed(), FormWindowState.Normal, FormWindowState.Maximized)
            End If
            Activate()
            BringToFront()

        Catch
        End Try
    End Sub
    Private Sub OnRestoreFromTray(sender As Object, e As EventArgs)
        TrayIcon.Visible = False
        Show()
        ' Always maximizes, unlike BringForward.
        WindowState = FormWindowState.Maximized
        Activate()
    End Sub
    Private Sub OnLock(sender As Object, e As EventArgs)
        FenreVel.SystemTools.LockWorkstation()
    End Sub
    Private Sub OnSignOut(sender As Object, e As EventArgs)
        SaveBeforeLeaving()
        FenreVel.SystemTools.SignOutUser(False)
    End Sub

    ' Saves the work and restarts the computer for an update. When Windows
    ' refuses, the kept state is cleared again and False is returned.
    Friend Function RestartForUpdate() As Boolean
        SaveBeforeLeaving()
        If FenreVel.SystemTools.RestartComputer(False) Then Return True
        ' Clears the state kept by SaveBeforeLeaving, since the machine is not restarting.
        Butterflies.Clear()
        Return False
    End Function

    Private Sub OnRestart(sender As Object, e As EventArgs)
        SaveBeforeLeaving()
        If FenreVel.SystemTools.RestartComputer(False) Then Exit Sub
        Butterflies.Clear()
        Refused("restart", "Restart")
    End Sub
    Private Sub OnShutDown(sender As Object, e As EventArgs)
        SaveBeforeLeaving()
        If FenreVel.SystemTools.ShutDownComputer(False) Then Exit Sub
        Butterflies.Clear()
        Refused("shutdown", "Shut Down")
    End Sub
    Private Sub Refused(What As String, Title As String)
        ' Windows refused: log why and tell the user.
        Dim Why = "Windows refused the " & What & " request" &
                  If(FenreVel.SystemTools.LastShutdownError = 0, ".", ": " &
                  FenreVel.SystemTools.LastShutdownErrorText() & " (" & FenreVel.SystemTools.LastShutdownError & ")")
        Try
            File.AppendAllText(FenreVel.Busy.Log, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & Why & Environment.NewLine)
        Catch
        End Try
        FenreVel.SuperMessages.MsgBox(Why, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
    ' Before giving the machine away, the work is saved.
    Private Sub SaveBeforeLeaving()
        Desktops.SaveDesktops(False)
        ' A failure to keep the butterfly does not stop the player from being hushed.
        Try
            Desktops.KeepButterfly()
        Catch
        End Try
        Jukebox.Hush()
    End Sub


#End Region

#Region " About "

    ' The build date when it is known, otherwise the assembly version.
    Friend Shared Function BuildVersion() As String
        Dim Seen = FenreVel.AboutBox.Built()
        ' Nothing here is the default Date, meaning no build date is known.
        If Seen <> Nothing Then Return Seen.ToString("yyyy.MM.dd")
        Return My.Application.Info.Version.ToString()
    End Function
    Private Sub cmd_About_Click(sender As Object, e As EventArgs) Handles cmd_About.Click
        FenreVel.SuperMessages.AboutBox(Me, My.Application.Info.ProductName, BuildVersion(), My.Application.Info.Copyright,
            FenreVel.AboutBox.LibraryText(),
            IO.Path.Combine(Application.StartupPath, "Resources", "Icon.png"), Nothing)
    End Sub
#End Region

End Class
