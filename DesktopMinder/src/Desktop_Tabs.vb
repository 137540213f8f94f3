Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports FenreVel

Partial Public Class Desktop_Tabs
    Inherits TabControl

    ' The logo is a real first TabPage, drawn specially.
    Private BadgeImage As Image = Nothing
    Private BadgeText As String = ""
    Private LogoTab As TabPage = Nothing
    Private Const BadgeSide As Integer = 33
    Private Const BadgeGap As Integer = 8
    Private Const BadgeEdge As Integer = 6
    ' The last real tab that was chosen, so a selection of the logo can be
    ' put back on it.
    Private LastRealIndex As Integer = 0
    ' The words on a tab are set smaller than the default font the + page is
    ' set in.
    Private Const StripPoints As Single = 10.5
    ' The words beside the picture drop by this much.
    Private Const BadgeDrop As Integer = 5
    ' The window the strip was last seen on.
    Private KnownHost As Form
    ' The desktop whose panes are currently shown.
    Private ActiveDesktopTab As Desktop_Base
    Public Sub New()
        DrawMode = TabDrawMode.OwnerDrawFixed
        ShowToolTips = True
        ' All tabs are on one row. Padding and font chosen to fit beside
        ' the badge.
        Padding = New Point(3, 3)
        AllowDrop = True
        AddLogo()
        ' The strip's colours follow the configurable scheme. Nothing else
        ' will repaint the strip if they change, so it does it itself.
        AddHandler DesktopColors.Changed, AddressOf CaptionChanged
    End Sub
    Private Sub CaptionChanged()
        ' A colour is read when each tab is drawn, so all that is needed is
        ' for them to be drawn again. Done through the main thread, in case a
        ' colour is changed while a refresh is under way on another.
        Try
            ' BeginInvoke needs a window handle, so a strip not yet created or already disposed is
            ' not repainted.
            If IsHandleCreated AndAlso Not IsDisposed Then
                BeginInvoke(Sub()
                                Invalidate(True)
                            End Sub)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' DesktopColors.Changed is shared, so without removal the event would keep this strip
            ' alive and call into it after disposal.
            RemoveHandler DesktopColors.Changed, AddressOf CaptionChanged
            ' The tip for a name being typed is not part of the strip's
            ' children, so nothing else will ever dispose it.
            NameNotice.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private Shared Function SerifFamily() As FontFamily
        ' The words on a tab are set in a fine serif such as these, when this
        ' system has one.
        For Each FamilyName In {"Georgia", "Cambria", "Constantia", "Palatino Linotype", "Times New Roman"}
            Try
                Dim Candidate As New FontFamily(FamilyName)
                ' A family that lacks the style would quietly substitute one.
                If Candidate.IsStyleAvailable(FontStyle.Bold) AndAlso Candidate.IsStyleAvailable(FontStyle.Regular) Then Return Candidate
            Catch ex As Exception
            End Try
        Next
        Return FontFamily.GenericSerif
    End Function

    ' The strip's own font, a bold and a regular, so the selected tab can
    ' stand out without the font being changed as the tab is selected.
    Private Shared ReadOnly StripFont As New Font(SerifFamily(), StripPoints, FontStyle.Bold)
    Private Shared ReadOnly StripFontPlain As New Font(SerifFamily(), StripPoints, FontStyle.Regular)

    ' The badge font is loaded from its file through a private collection.
    Private Shared ReadOnly BadgeFont As Font = PrivateFonts.From(IO.Path.Combine(Application.StartupPath, "Fonts", "AquilineTwo.ttf"), 16, FontStyle.Regular, "Times New Roman")
    ' The font of each page, not the strip's serif one.
    Private Shared ReadOnly PageFont As New Font("Segoe UI", 9)
    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' The font is fixed before the strip is laid out, so the window's
        ' contents are moved into place once.
        If Not StripFont.Equals(Font) Then Font = StripFont
        ' The strip is kept as tall as a row in a larger font needs, so the
        ' picture fits into it.
        Dim Needed As Integer
        Using Measured As New Font("Segoe UI", 14, FontStyle.Bold)
            Needed = HeightUnder(Measured)
        End Using
        If Needed > 0 Then
            ' A fixed height, with no width, so the strip still fills the
            ' width of the window.
            If ItemSize.Height < Needed Then ItemSize = New Size(0, Needed)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 if the measuring strip cannot be made, which callers take as no answer.
    ''' </summary>
    Private Function HeightUnder(Shown As Font) As Integer
        ' Measures the height of one tab's row, drawn in the given font: one
        ' tab of the same kind is placed in a control of its own.
        Try
            ' The same padding and draw mode as this strip, so only the font differs.
            Using Pretend As New TabControl
                Pretend.Font = Shown
                Pretend.Padding = Padding
                Pretend.DrawMode = DrawMode
                Pretend.TabPages.Add("x")
                Pretend.CreateControl()
                Return Pretend.ItemSize.Height
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        ' Each desktop and the + page are set in the page font, whatever
        ' font the window that made them had.
        If e.Control IsNot Nothing Then e.Control.Font = PageFont
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= TabPages.Count Then Exit Sub
        Dim IsSelected As Boolean = (e.Index = SelectedIndex)
        Dim Area As Rectangle = e.Bounds
        ' Every tab's ground is the caption colour.
        Using Ground As New SolidBrush(DesktopColors.Border)
            e.Graphics.FillRectangle(Ground, Area)
        End Using
        If Carrying AndAlso e.Index = Landing_ AndAlso Landing_ <> Lifting Then
            ' The place the carried tab would go, marked on the strip itself.
            Using Mark As New SolidBrush(DesktopColors.Selection)
                ' The mark sits on the side the carried tab will be inserted: the left edge when
                ' moving left, the right edge when moving right.
                If Landing_ < Lifting Then
                    e.Graphics.FillRectangle(Mark, Area.Left, Area.Top, 3, Area.Height)
                Else
                    e.Graphics.FillRectangle(Mark, Area.Right - 3, Area.Top, 3, Area.Height)
                End If
            End Using
        End If
        If IsLogo(TabPages(e.Index)) Then
            DrawBadge(e.Graphics, Area)
        Else
            TextRenderer.DrawText(e.Graphics, TabPages(e.Index).Text, If(IsSelected, StripFont, StripFontPlain), Area, DesktopColors.BorderText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        End If
    End Sub
    Private Sub DrawBadge(ByVal Canvas As Graphics, ByVal Area As Rectangle)
        Dim FromLeft As Integer = Area.Left + BadgeEdge
        If BadgeImage IsNot Nothing Then
            ' The picture is centred in the tab's height.
            Dim Height As Integer = Math.Min(BadgeSide, Math.Max(4, Area.Height - 4))
            Canvas.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            Canvas.DrawImage(BadgeImage, New Rectangle(FromLeft, Area.Top + (Area.Height - Height) \ 2, Height, Height))
            FromLeft += Height + BadgeGap
        End If
        If BadgeText = "" Then Exit Sub
        ' The words are set on the baseline the strip's font would have,
        ' dropped a little.
        Dim WordsTop As Single = BaselineIn(Area, StripFont, Canvas) - AscentOf(BadgeFont, Canvas) + BadgeDrop
        Canvas.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
        Using Ink As New SolidBrush(DesktopColors.BorderText)
            Canvas.DrawString(BadgeText, BadgeFont, Ink, FromLeft, WordsTop, StringFormat.GenericTypographic)
        End Using
    End Sub
    Private Shared Function AscentOf(ByVal Shown As Font, ByVal Canvas As Graphics) As Single
        ' From the font's own metrics.
        Dim Family As FontFamily = Shown.FontFamily
        Dim LineSpacing As Integer = Family.GetLineSpacing(Shown.Style)
        If LineSpacing = 0 Then Return Shown.GetHeight(Canvas)
        ' Ascent in pixels is the height scaled by cell ascent over line spacing: at 20 pixels
        ' high, an ascent of 1500 over a spacing of 2000 gives 15. A font reporting no line
        ' spacing falls back to its full height.
        Return Shown.GetHeight(Canvas) * Family.GetCellAscent(Shown.Style) / LineSpacing
    End Function
    Private Shared Function BaselineIn(ByVal Area As Rectangle, ByVal Shown As Font, ByVal Canvas As Graphics) As Single
        ' Drawn centred, as the image is.
        Return Area.Top + (Area.Height - Shown.GetHeight(Canvas)) / 2 + AscentOf(Shown, Canvas)
    End Function
    Private Sub AddLogo()
        Try
            Dim LogoPath As String = IO.Path.Combine(Application.StartupPath, "Resources", "Icon.png")
            ' Without the icon there is no logo tab at all, and the user's name is not shown
            ' either.
            If Not IO.File.Exists(LogoPath) Then Exit Sub
            Using File As Image = Image.FromFile(LogoPath)
                ' Copied into a new bitmap at BadgeSide, so the file can be closed as soon as the
                ' Using ends.
                BadgeImage = New Bitmap(File, New Size(BadgeSide, BadgeSide))
            End Using
            BadgeText = SystemTools.UserDisplayName()
            ' The spacer is made the width of the badge and the word whole,
            ' whatever font they are set in.
            LogoTab = New TabPage(SpacerFor(BadgeWidth, StripFont))
            ' Added during construction, before any desktop, so the logo is always tab 0.
            TabPages.Add(LogoTab)
        Catch ex As Exception
            ' If any part of the icon cannot be read, there is no logo.
            BadgeImage = Nothing : LogoTab = Nothing
        End Try
    End Sub

    Private Function BadgeWidth() As Integer
        ' The width the logo needs: an edge each side, the picture, a gap,
        ' and the word's width measured whole.
        Dim Width As Integer = BadgeEdge + BadgeEdge
        ' The full BadgeSide is counted even though the drawn picture may be smaller in a short
        ' tab.
        If BadgeImage IsNot Nothing Then Width += BadgeSide
        If BadgeImage IsNot Nothing AndAlso BadgeText <> "" Then Width += BadgeGap
        If BadgeText = "" Then Return Width
        Using Probe As New Bitmap(1, 1)
            Using Canvas As Graphics = Graphics.FromImage(Probe)
                ' Measured with the same typographic format DrawString uses, on a 1 by 1 bitmap
                ' made for the purpose.
                Return Width + CInt(Math.Ceiling(Canvas.MeasureString(BadgeText, BadgeFont, Integer.MaxValue, StringFormat.GenericTypographic).Width))
            End Using
        End Using
    End Function

    Private Shared Function SpacerFor(ByVal Wanted As Integer, ByVal Shown As Font) As String
        ' The spacer is measured in the width a space takes in the given
        ' font, so the chosen width and the drawn width cannot disagree.
        Dim Blank As String = New String(" "c, 10)
        ' Ten spaces are measured together to get a width per space. If they measure 30, the pitch
        ' is 3, and a wanted 100 gives 34 spaces.
        Dim PerSpace As Integer = TextRenderer.MeasureText(Blank, Shown, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width
        ' At least 1, so the division never divides by zero.
        Dim Pitch As Double = Math.Max(1, PerSpace / 10)
        Return New String(" "c, CInt(Math.Ceiling(Wanted / Pitch)))
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HasLogo() As Boolean
        Get
            Return LogoTab IsNot Nothing
        End Get
    End Property
    Public Function IsLogo(ByVal Page As TabPage) As Boolean
        ' False whenever there is no logo, even when Page is Nothing.
        Return LogoTab IsNot Nothing AndAlso Page Is LogoTab
    End Function
    Public Function FirstRealIndex() As Integer
        For Index As Integer = 0 To TabPages.Count - 1
            If Not IsLogo(TabPages(Index)) Then Return Index
        Next
        ' Returns TabPages.Count when only the logo is there; callers check that against Count
        ' before selecting.
        Return TabPages.Count
    End Function

    Public Sub SelectFirstDesktop()
        ' The desktop last shown is preferred, if it is still there.
        If Landing() Then Exit Sub
        Dim Index As Integer = FirstRealIndex()
        If Index < TabPages.Count Then SelectedIndex = Index
    End Sub

    Public Sub WarmTheRest()
        ' The desktops not being seen are warmed one after another, a moment
        ' after start.
        Dim t As New Timer() With {.Interval = 2500}
        AddHandler t.Tick, Sub()
                               ' Stopped and disposed within its first Tick, so it fires once.
                               t.Stop()
                               t.Dispose()
                               Try
                                   ' The desktops to warm are picked when the timer fires, not
                                   ' when it was set, leaving out the one being shown.
                                   Dim Waiting As New Queue(Of Desktop_General)(From P In TabPages.OfType(Of Desktop_General)() Where P IsNot ActiveDesktopTab)
                                   WarmNext(Waiting)
                               Catch ex As Exception
                               End Try
                           End Sub
        t.Start()
    End Sub
    Private Sub WarmNext(ByVal Waiting As Queue(Of Desktop_General))
        Try
            If Waiting.Count = 0 OrElse IsDisposed Then Exit Sub
            Dim Desktop As Desktop_General = Waiting.Dequeue()
            ' Skips to the next one without waiting.
            If Desktop Is Nothing OrElse Desktop.IsDisposed Then WarmNext(Waiting) : Exit Sub
            ' Each desktop calls back when warmed, so only one warms at a time; a desktop disposed
            ' meanwhile is skipped.
            Desktop.Warm(Sub() WarmNext(Waiting))
        Catch ex As Exception
        End Try
    End Sub
    Public Function ShowWhatsChanged() As Boolean
        ' Shown on Home.
        Dim Listing As Desktop_General = TabPages.OfType(Of Desktop_General)().FirstOrDefault(Function(D) IsHome(D))
        If Listing Is Nothing OrElse Not Listing.ShowWhatsChanged() Then Return False
        SelectHome()
        Return True
    End Function
    Public Sub SelectHome()
        Dim Home As Desktop_General = TabPages.OfType(Of Desktop_General)().FirstOrDefault(Function(D) IsHome(D))
        If Home Is Nothing Then SelectFirstDesktop() : Exit Sub
        SelectedTab = Home
        SwitchTo(Home)
    End Sub
    Private WithEvents TabMenu As New ContextMenuStrip
    Private Menued As Desktop_General = Nothing
    Private Sub OfferMenu(ByVal Page As Desktop_General, ByVal At As Point)
        ' The desktop right-clicked, kept for the menu's handlers, which may differ from the one
        ' selected.
        Menued = Page
        ' Rebuilt at every right-click, so handlers on earlier items never add up.
        TabMenu.Items.Clear()
        Dim Rename As New ToolStripMenuItem("Rename") With {.Enabled = Not Page.IsHome}
        AddHandler Rename.Click, AddressOf BeginRename_Click
        TabMenu.Items.Add(Rename)
        ' Close puts the desktop away and keeps it; Delete forgets it.
        Dim Closes As New ToolStripMenuItem("Close Desktop") With {.Enabled = CanClose(Page)}
        Closes.ToolTipText = "Put this desktop away but keep it as it is. The + page offers it again, laid out as it was left."
        AddHandler Closes.Click, AddressOf CloseDesktop_Click
        TabMenu.Items.Add(Closes)
        Dim Deletes As New ToolStripMenuItem("Delete Desktop") With {.Enabled = CanDelete(Page)}
        Deletes.ToolTipText = "Forget this desktop: it is taken off the + page too, and the layout kept in its folder is removed. The folder and its files stay."
        AddHandler Deletes.Click, AddressOf DeleteDesktop_Click
        TabMenu.Items.Add(Deletes)
        TabMenu.Items.Add(New ToolStripSeparator())
        ' The settings of the right-clicked desktop.
        Dim Settings As New ToolStripMenuItem("Desktop Settings...")
        AddHandler Settings.Click, AddressOf DesktopSettings_Click
        TabMenu.Items.Add(Settings)
        Dim Preferences As New ToolStripMenuItem("Desktop Minder Settings...")
        AddHandler Preferences.Click, AddressOf MinderSettings_Click
        TabMenu.Items.Add(Preferences)
        TabMenu.Items.Add(New ToolStripSeparator())
        Dim Reporting As New ToolStripMenuItem("Report Bug...")
        Reporting.ToolTipText = "Write to us about something that went wrong. The message opens ready, with the version of Desktop Minder and of Windows in it for you to read; nothing is sent until you press Send."
        AddHandler Reporting.Click, AddressOf ReportBug_Click
        TabMenu.Items.Add(Reporting)
        TabMenu.Show(Me, At)
    End Sub
    Protected Overrides Sub OnSelecting(ByVal e As TabControlCancelEventArgs)
        ' The logo can never be chosen by the user; a selection made in code is turned aside in
        ' Switched.
        If IsLogo(e.TabPage) Then e.Cancel = True : Exit Sub
        MyBase.OnSelecting(e)
    End Sub
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        ' A name being typed is finished before the selection moves.
        If NameHost IsNot Nothing Then EndRename(True)
        Dim Frozen = Freeze()
        Try
            Switched(e)
        Finally
            Thaw(Frozen)
        End Try
    End Sub
    Private Sub Switched(ByVal e As EventArgs)
        MyBase.OnSelectedIndexChanged(e) ' Respond as normal
        If IsLogo(SelectedTab) Then
            ' Put the selection on the last real tab that was chosen, if it is
            ' still there, else on the first real tab.
            Dim Wanted As Integer = LastRealIndex
            ' LastRealIndex may be out of range or on the logo after tabs were removed or moved.
            If Wanted < 0 OrElse Wanted >= TabPages.Count OrElse IsLogo(TabPages(Wanted)) Then Wanted = FirstRealIndex()
            If Wanted < TabPages.Count Then SelectedIndex = Wanted
            Exit Sub
        End If
        ' Setting SelectedIndex above enters this method again for the real tab, so the outer call
        ' leaves without switching or saving.
        LastRealIndex = SelectedIndex
        SwitchTo(TryCast(SelectedTab, Desktop_Base))
        ' Not while the desktops are being read back, so restoring does not rewrite the roster.
        If Loaded Then SaveRoster()  ' Record which desktop opens next time
    End Sub
    ' Whether the roster may be written now, and if not, why: not while the
    ' desktops are still being read back, nor while the strip or its window
    ' are coming apart.
    Public ReadOnly Property RosterHeld() As String
        Get
            If Building Then Return "the desktops were still being read back"
            If Disposing OrElse IsDisposed Then Return "the strip was coming apart"
            ' The window the strip was on is remembered while it is known.
            Dim Into = FindForm()
            If Into IsNot Nothing Then KnownHost = Into
            If KnownHost IsNot Nothing Then
                ' A strip taken off the window it was on must not write a roster that would then
                ' miss desktops.
                If Into Is Nothing Then Return "the strip had been taken off its window"
                If KnownHost.Disposing OrElse KnownHost.IsDisposed Then Return "the window was coming apart"
            End If
            Return ""
        End Get
    End Property

    ' The strip's layout is held while tabs are switched or moved.
    Private Function Freeze() As Held
        Return New Held(Me)
    End Function
    Private Sub Thaw(ByVal Frozen As Held)
        Frozen.Dispose()
    End Sub

    ' Finds the desktop on which the given file is already being shown, if
    ' any.
    Public Function Holding(ByVal FullPath As String, ByVal Except As Document_Host) As Desktop_General
        If String.IsNullOrEmpty(FullPath) Then Return Nothing
        For Each Desktop In TabPages.OfType(Of Desktop_General)()
            If Desktop.ShowingFile(FullPath, Except) Then Return Desktop
        Next
        Return Nothing
    End Function

    ' The desktops other than the given one.
    Public Function OtherDesktops(ByVal Than As Desktop_General) As List(Of Desktop_General)
        Return TabPages.OfType(Of Desktop_General)().Where(Function(D) D IsNot Than AndAlso Not D.IsDisposed).ToList()
    End Function

    Public ReadOnly Property Active() As Desktop_Base
        Get
            Return ActiveDesktopTab
        End Get
    End Property
    Private Sub SwitchTo(ByVal NewTab As Desktop_Base)
        ' Selecting the tab already shown does nothing.
        If NewTab Is ActiveDesktopTab Then Exit Sub
        ' Pause refresh on the outgoing desktop before pulling out its panes,
        ' then restart it when the incoming desktop resumes
        If ActiveDesktopTab IsNot Nothing Then
            ' Monitoring stops before the outgoing panes are hidden, and starts after the new ones
            ' are shown.
            StopMonitoring()
            ActiveDesktopTab.HideAll()

            ' Remember the desktop that was left, so that if the one being
            ' shown goes the attention can be taken back
            Dim Left As Desktop_General = TryCast(ActiveDesktopTab, Desktop_General)
            ' Only a Desktop_General is remembered, so the + page is never returned to.
            If Left IsNot Nothing Then PreviousDesktop = Left
        End If

        ActiveDesktopTab = NewTab
        If NewTab IsNot Nothing Then
            NewTab.ShowAll()
            StartMonitoring(NewTab)
        End If
    End Sub

    ' Returns whether leaving keeps nothing waiting. Every desktop's views
    ' are asked, not just the one shown.
    Public Function MayLeave() As Boolean
        ' Copied, not iterated, as the collection may change.
        For Each Desktop In TabPages.OfType(Of Desktop_General)().ToList()
            For Each View In Desktop.Views.ToList()
                If Not View.MayLeave() Then Return False
            Next
        Next
        Return True
    End Function

    Public Sub TerminateAll()
        ' Monitoring stops before the panes are undocked and each desktop terminated.
        StopMonitoring()
        ViewDock.UndockAll()
        For Each Desktop In TabPages.OfType(Of Desktop_Base)()
            Desktop.TerminateAll()
        Next
    End Sub

    ' The Butterfly being shown on the active desktop is kept for the next
    ' start, the active view's first.
    Public Sub KeepButterfly()
        Dim Showing As Desktop_General = TryCast(Active, Desktop_General)
        If Showing IsNot Nothing Then
            ' The active view is put first and the rest keep their order; the first view showing a
            ' Butterfly is kept.
            Dim Host As Document_Host = Showing.Views.OrderBy(Function(V) If(V Is Showing.ActiveView, 0, 1)).FirstOrDefault(Function(V) V.ShowingButterfly IsNot Nothing)
            If Host IsNot Nothing Then
                Butterflies.Keep(Host.ShowingButterfly, Showing.Title, Host.RememberedFile)
                Exit Sub
            End If
            If Showing.PendingButterfly IsNot Nothing Then
                Butterflies.Save(Showing.PendingButterfly)
                Exit Sub
            End If
        End If
        ' When nothing is shown or pending, any Butterfly kept earlier is cleared.
        Butterflies.Clear()
    End Sub

    ' A kept Butterfly is handed to the desktop it was kept for.
    Public Sub PendButterfly()
        Dim Pending As Butterflies.Note = Butterflies.Take()
        If Pending Is Nothing Then Exit Sub
        ' Matched on title without regard to case; with no match, the kept Butterfly is dropped
        ' and logged.
        Dim Target As Desktop_General = TabPages.OfType(Of Desktop_General)().FirstOrDefault(Function(D) String.Equals(D.Title, Pending.Desktop, StringComparison.CurrentCultureIgnoreCase))
        If Target Is Nothing Then
            Butterflies.Logged("the desktop " & Pending.Desktop & " is not there, and its Butterfly is let go")
            Exit Sub
        End If
        Target.PendingButterfly = Pending
    End Sub

    ' The desktop left when the one in front is taken away.
    Private PreviousDesktop As Desktop_General = Nothing

    <DllImport("user32.dll")>
    Private Shared Function SetWinEventHook(ByVal eventMin As UInteger, ByVal eventMax As UInteger, ByVal hmodWinEventProc As IntPtr,
                                            ByVal lpfnWinEventProc As WinEventDelegate, ByVal idProcess As UInteger, ByVal idThread As UInteger, ByVal dwFlags As UInteger) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function UnhookWinEvent(ByVal hWinEventHook As IntPtr) As Boolean
    End Function
    Private Delegate Sub WinEventDelegate(ByVal hWinEventHook As IntPtr, ByVal eventType As UInteger, ByVal hwnd As IntPtr, ByVal idObject As Integer, ByVal idChild As Integer, ByVal dwEventThread As UInteger, ByVal dwmsEventTime As UInteger)
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
    End Function
    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetWindow(ByVal hWnd As IntPtr, ByVal uCmd As UInteger) As IntPtr
    End Function
    Private Const EVENT_SYSTEM_FOREGROUND As UInteger = 3
    Private Const EVENT_OBJECT_CREATE As UInteger = &H8000UI
    Private Const WINEVENT_OUTOFCONTEXT As UInteger = 0
    Private Const WINEVENT_SKIPOWNPROCESS As UInteger = 2
    Private Const OBJID_WINDOW As Integer = 0
    Private Const CHILDID_SELF As Integer = 0
    Private Const GW_OWNER As UInteger = 4
    ''' <summary>
    ''' Kept in a shared field for as long as the hook is set, so the delegate handed to native code
    ''' is not collected while Windows can still call it.
    ''' </summary>
    Private Shared HookProc As WinEventDelegate
    Private Shared HookHandle As IntPtr
    Private Shared ActiveDesktop As Desktop_Base = Nothing
    ' Watches windows of other processes coming to the front or being
    ' created, for the desktop being shown.
    Public Shared Sub StartMonitoring(ByVal Desktop As Desktop_Base)
        ' Any earlier hook is removed first, so one hook at most is set, shared by every strip.
        StopMonitoring()
        ActiveDesktop = Desktop
        Try
            ' A failure to read the window handle leaves the earlier FrameHandle in place.
            FrameHandle = If(Desktop.TopLevelControl Is Nothing, IntPtr.Zero, Desktop.TopLevelControl.Handle)
        Catch ex As Exception
        End Try
        HookProc = AddressOf WinEventCallback
        ' One hook for every event number from foreground changes up to object creation, for all
        ' processes and threads, skipping this process's own windows.
        Try
            HookHandle = SetWinEventHook(EVENT_SYSTEM_FOREGROUND, EVENT_OBJECT_CREATE, IntPtr.Zero, HookProc, 0, 0, WINEVENT_SKIPOWNPROCESS)
        Catch ex As Exception
            ' No hook where there is no user32: the desktop shows on, hearing of no other windows.
            HookHandle = IntPtr.Zero
        End Try
    End Sub
    ' Takes the hook away; the desktop shown no longer hears of other windows.
    Public Shared Sub StopMonitoring()
        If HookHandle <> IntPtr.Zero Then
            Try
                UnhookWinEvent(HookHandle)
            Catch ex As Exception
            End Try
        End If
        HookHandle = IntPtr.Zero
        HookProc = Nothing
        ActiveDesktop = Nothing
    End Sub
    ' A window of another process came to the front or was made. A top-level window of a process
    ' started from the desktop being shown is taken by that desktop.
    Private Shared Sub WinEventCallback(ByVal hWinEventHook As IntPtr, ByVal eventType As UInteger, ByVal hwnd As IntPtr, ByVal idObject As Integer, ByVal idChild As Integer, ByVal dwEventThread As UInteger, ByVal dwmsEventTime As UInteger)
        Try
            If ActiveDesktop Is Nothing OrElse hwnd = IntPtr.Zero Then Exit Sub
            If idObject <> OBJID_WINDOW OrElse idChild <> CHILDID_SELF Then Exit Sub
            If eventType <> EVENT_SYSTEM_FOREGROUND AndAlso eventType <> EVENT_OBJECT_CREATE Then Exit Sub
            ' An owned window (a dialog) goes along with its owner.
            If GetWindow(hwnd, GW_OWNER) <> IntPtr.Zero Then Exit Sub
            Dim Pid As UInteger
            GetWindowThreadProcessId(hwnd, Pid)
            If ActiveDesktop.OwnsProcess(CInt(Pid)) Then ActiveDesktop.AttachWindow(hwnd)
        Catch ex As Exception
        End Try
    End Sub
    Friend Shared FrameHandle As IntPtr = IntPtr.Zero

#Region " Tray roster "
    ' The list of desktops is kept in the registry: DesktopCount is how many
    ' there are, each under its number.
    Private Const KeyCount As String = "DesktopCount"
    Private Const KeyPrefix As String = "Desktop"
    Private Const KeyActive As String = "ActiveDesktop"
    Private _Registry As SystemRegistry
    Private ReadOnly Property Registry() As SystemRegistry
        Get
            ' Made on first use, not in the constructor.
            If _Registry Is Nothing Then _Registry = New SystemRegistry("")
            Return _Registry
        End Get
    End Property

    ' The pane names the registry once keyed the panes by, in the order of
    ' their numbers.
    Private Shared ReadOnly RetiredPaneOrder As String() = {"PublicDesktop", "PrivateApps", "PrivateFolders", "PrivateFiles"}

    Private Function IsHome(Page As TabPage) As Boolean
        ' Home is recognised by its tab text alone, in any case.
        Return Page IsNot Nothing AndAlso Page.Text.Equals("Home", StringComparison.InvariantCultureIgnoreCase)
    End Function

    Private Function Movable(ByVal Index As Integer) As Boolean
        ' Only a desktop moves, not the Home tab and the spacer
        If Index < 0 OrElse Index >= TabPages.Count Then Return False
        Dim Page As TabPage = TabPages(Index)
        ' The logo, Home and the + page are never dragged.
        Return TypeOf Page Is Desktop_General AndAlso Not IsHome(Page)
    End Function

    Private Function TabAt(ByVal Where As Point) As Integer
        ' The tab at a point of the strip, in the strip's own coordinates
        For Index As Integer = 0 To TabPages.Count - 1
            If GetTabRect(Index).Contains(Where) Then Return Index
        Next
        Return -1
    End Function

    Private WithEvents Hovering As New Timer With {.Interval = 700}
    Private HoverOver As Integer = -1

    Protected Overrides Sub OnDragOver(ByVal e As System.Windows.Forms.DragEventArgs)
        ' Something dragged over the tab of a desktop not selected shows that
        ' desktop after a moment, so it might be dropped there
        MyBase.OnDragOver(e)
        ' The strip itself never accepts a drop; hovering only switches desktops.
        e.Effect = DragDropEffects.None
        Dim Index As Integer = TabAt(PointToClient(New Point(e.X, e.Y)))
        If Index < 0 OrElse Not TypeOf TabPages(Index) Is Desktop_General Then Hovering.Stop() : HoverOver = -1 : Exit Sub
        If Index = SelectedIndex Then Hovering.Stop() : HoverOver = -1 : Exit Sub
        ' Else restart the wait if a new one is being passed
        If Index <> HoverOver Then HoverOver = Index : Hovering.Stop() : Hovering.Start()
    End Sub

    Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
        MyBase.OnDragLeave(e)
        Hovering.Stop() : HoverOver = -1
    End Sub

    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)
        Hovering.Stop() : HoverOver = -1
        e.Effect = DragDropEffects.None
    End Sub

    Private Sub Hovering_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Hovering.Tick
        Hovering.Stop()
        ' Checked again, as tabs may have changed during the wait.
        If HoverOver >= 0 AndAlso HoverOver < TabPages.Count Then SelectedIndex = HoverOver
        HoverOver = -1
    End Sub

    Private Const WM_LBUTTONDOWN As Integer = &H201, WM_ERASEBKGND As Integer = &H14, WM_PAINT As Integer = &HF, WM_PRINTCLIENT As Integer = &H318
    Private ShowingAtPress As Integer = -1

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The selected tab at the moment of the press. While a name is being
        ' typed, the press arms no renaming.
        If m.Msg = WM_LBUTTONDOWN Then ShowingAtPress = If(NameHost Is Nothing, SelectedIndex, -1)
        ' Painting is done after the base has drawn, so the caption colour covers the system's
        ' edges.
        MyBase.WndProc(m)
        ' The parts of the control outside the tabs and the page are painted
        ' in the caption colour.
        Select Case m.Msg
            Case WM_ERASEBKGND : WashStrip(m.WParam)
            Case WM_PAINT : Edged(IntPtr.Zero)
            ' For WM_PRINTCLIENT the device context comes in WParam.
            Case WM_PRINTCLIENT : Edged(m.WParam)
        End Select
    End Sub

    Private Sub Edged(ByVal Hdc As IntPtr)
        ' Paints over the control's own edges around the page and beyond the
        ' last tab.
        Try
            If Not IsHandleCreated Then Exit Sub
            Dim Area As Rectangle = DisplayRectangle
            Dim Fit As Rectangle = ClientRectangle
            ' Starts 2 pixels above the page, to cover the border line drawn along its top.
            Dim Above As Integer = Math.Max(0, Area.Top - 2)
            Using G As Graphics = If(Hdc = IntPtr.Zero, Graphics.FromHwnd(Handle), Graphics.FromHdc(Hdc))
                Using Bg As New SolidBrush(DesktopColors.Border)
                    G.FillRectangle(Bg, Fit.Left, Above, Math.Max(0, Area.Left - Fit.Left), Fit.Bottom - Above)
                    G.FillRectangle(Bg, Area.Right, Above, Math.Max(0, Fit.Right - Area.Right), Fit.Bottom - Above)
                    G.FillRectangle(Bg, Fit.Left, Area.Bottom, Fit.Width, Math.Max(0, Fit.Bottom - Area.Bottom))
                    If TabCount > 0 Then
                        Dim Last As Integer = GetTabRect(TabCount - 1).Right
                        ' The strip beyond the last tab, only when the tabs do not reach the right
                        ' edge.
                        If Last < Fit.Right Then G.FillRectangle(Bg, Last, Fit.Top, Fit.Right - Last, Math.Max(0, Area.Top - Fit.Top))
                    End If
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub WashStrip(ByVal Hdc As IntPtr)
        ' The background outside the page is erased in the caption colour
        ' rather than white.
        Try
            ' Nothing is painted without a device context.
            If Hdc = IntPtr.Zero OrElse Not IsHandleCreated Then Exit Sub
            Dim Area As Rectangle = DisplayRectangle
            Dim Fit As Rectangle = ClientRectangle
            Using G As Graphics = Graphics.FromHdc(Hdc)
                Using Bg As New SolidBrush(DesktopColors.Border)
                    G.FillRectangle(Bg, Fit.Left, Fit.Top, Fit.Width, Math.Max(0, Area.Top - Fit.Top))
                    G.FillRectangle(Bg, Fit.Left, Area.Top, Math.Max(0, Area.Left - Fit.Left), Area.Height)
                    G.FillRectangle(Bg, Area.Right, Area.Top, Math.Max(0, Fit.Right - Area.Right), Area.Height)
                    G.FillRectangle(Bg, Fit.Left, Area.Bottom, Fit.Width, Math.Max(0, Fit.Bottom - Area.Bottom))
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Tab dragging "
    ' The tabs can be moved along the strip by dragging, while the Home tab
    ' stays where it is.
    Private Lifting As Integer = -1
    Private LiftedAt As Point = Point.Empty
    Private Carrying As Boolean = False
    Private Landing_ As Integer = -1
    Private RenameArmed As Integer = -1
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' The tab held and where it was pressed are remembered, to be
        ' followed once the movement passes the drag threshold
        MyBase.OnMouseDown(e)
        ' Every press starts with no drag and no rename pending.
        Lifting = -1 : Carrying = False : Landing_ = -1 : RenameArmed = -1
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim Index As Integer = TabAt(e.Location)
        If Movable(Index) Then
            Lifting = Index : LiftedAt = e.Location
            ' A renaming is offered only on a click on the desktop that was
            ' already the one shown, not the one being selected by this click
            If Index = ShowingAtPress Then RenameArmed = Index
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Lifting < 0 OrElse e.Button <> MouseButtons.Left Then Exit Sub
        If Not Carrying Then
            ' Nothing is carried until the pointer moves past the system drag size, so a plain
            ' click still selects.
            If Math.Abs(e.X - LiftedAt.X) < SystemInformation.DragSize.Width AndAlso
               Math.Abs(e.Y - LiftedAt.Y) < SystemInformation.DragSize.Height Then Exit Sub
            Carrying = True : Cursor = Cursors.SizeWE
        End If
        Dim Index As Integer = TabAt(e.Location)
        Dim Landing As Integer = If(Movable(Index), Index, -1)
        ' Over a tab that cannot move, Landing_ is -1 and the drop is cancelled. Repainted only
        ' when the landing changes.
        If Landing <> Landing_ Then Landing_ = Landing : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Right Then
            Dim Index As Integer = TabAt(e.Location)
            If Index >= 0 AndAlso Index < TabPages.Count Then
                Dim Page As Desktop_General = TryCast(TabPages(Index), Desktop_General)
                ' Only a desktop's tab offers the menu; the logo and the + page do not.
                If Page IsNot Nothing Then OfferMenu(Page, e.Location)
            End If
            Exit Sub
        End If
        Dim Held As Integer = Lifting, Onto As Integer = Landing_
        Dim WasCarrying As Boolean = Carrying, Pressed As Integer = RenameArmed
        ' The state is cleared before anything is acted on, so code it runs sees a strip at rest.
        Lifting = -1 : Carrying = False : Landing_ = -1 : RenameArmed = -1 : Cursor = Cursors.Default
        If Not WasCarrying Then
            ' A rename starts only when the release is over the same tab that was pressed.
            If Pressed >= 0 AndAlso Pressed < TabPages.Count AndAlso Pressed = TabAt(e.Location) Then
                Dim Page As Desktop_General = TryCast(TabPages(Pressed), Desktop_General)
                ' Begun after the mouse handling ends, so the new box keeps the focus.
                If Page IsNot Nothing Then BeginInvoke(Sub() BeginRename(Page))
            End If
            Exit Sub
        End If
        Invalidate()
        If Held < 0 OrElse Onto < 0 OrElse Onto = Held OrElse Held >= TabPages.Count Then Exit Sub
        MoveDesktop(TryCast(TabPages(Held), Desktop_General), Onto)
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(ByVal e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Capture lost in the middle of a drag, other than by the release itself, cancels the
        ' drag.
        If Capture OrElse (Lifting < 0 AndAlso Not Carrying) Then Exit Sub
        Lifting = -1 : Carrying = False : Landing_ = -1 : Cursor = Cursors.Default : Invalidate()
    End Sub

    ' The name being changed on a tab, in an editor laid over the tab.
    Private NameHost As Panel = Nothing
    Private NameBox As TextBox = Nothing
    Private Naming As Desktop_General = Nothing
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property NameBeingEdited() As Desktop_General
        Get
            Return Naming
        End Get
    End Property
    ' The editor where the renaming is taking place.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property NameEditor() As TextBox
        Get
            Return NameBox
        End Get
    End Property
    Private ClosingName As Boolean = False
    Private ReadOnly NameNotice As New ToolTip
    Private Const LongestName As Integer = 60

    Public Function BeginRename(ByVal Page As Desktop_General) As Boolean
        If Page Is Nothing OrElse Page.IsDisposed OrElse Page.IsHome Then Return False
        ' Not while the editor cannot be placed over the strip
        If Parent Is Nothing OrElse Not IsHandleCreated OrElse TabPages.IndexOf(Page) < 0 Then Return False
        ' Any name already being typed on another tab is applied first.
        EndRename(True)
        Naming = Page
        ' No frame, filled with the caption colour, so the box itself is not
        ' seen and the name appears to be edited in place
        NameBox = New TextBox() With {.BorderStyle = BorderStyle.None, .Font = StripFont, .TextAlign = HorizontalAlignment.Center, .BackColor = DesktopColors.Border, .ForeColor = DesktopColors.BorderText, .MaxLength = LongestName, .Text = Page.Title}
        NameHost = New Panel() With {.BackColor = DesktopColors.Border, .BorderStyle = BorderStyle.FixedSingle}
        NameHost.Controls.Add(NameBox)
        AddHandler NameBox.KeyDown, AddressOf NameBox_KeyDown
        AddHandler NameBox.TextChanged, AddressOf NameBox_TextChanged
        AddHandler NameBox.Leave, AddressOf NameBox_Leave
        ' Added to the strip's parent, not to the strip, so it lies over the tabs rather than
        ' inside a page.
        Parent.Controls.Add(NameHost)
        NameHost.BringToFront()
        FitNameBox()
        NameBox.Focus() : NameBox.SelectAll()
        Return True
    End Function

    Private Sub FitNameBox()
        ' The editor laid over the tab it names, and grown to the text shown
        ' in it
        If NameHost Is Nothing OrElse NameBox Is Nothing OrElse Naming Is Nothing Then Exit Sub
        Dim Index As Integer = TabPages.IndexOf(Naming)
        If Index < 0 Then Exit Sub
        Dim Tab As Rectangle = GetTabRect(Index)
        Dim Origin As Point = Parent.PointToClient(PointToScreen(Tab.Location))
        ' Ten pixels are added to the measured text for the box's own margins.
        Dim TextWidth As Integer = TextRenderer.MeasureText(NameBox.Text, StripFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width + 10
        ' A tab 80 wide whose text measures 120 gets 130, but never more than the parent has to
        ' the right of the tab, and never less than the tab.
        Dim Largest As Integer = Math.Max(Tab.Width, Parent.ClientSize.Width - Origin.X)
        Dim Wide As Integer = Math.Min(Math.Max(Tab.Width, TextWidth), Largest)
        NameHost.SetBounds(Origin.X, Origin.Y, Wide, Tab.Height)
        Dim Area As Size = NameHost.ClientSize
        NameBox.Width = Math.Max(10, Area.Width - 4)
        NameBox.Location = New Point(2, Math.Max(0, (Area.Height - NameBox.Height) \ 2))
    End Sub

    Public Sub EndRename(ByVal Apply As Boolean)
        ' The editor is taken away, and the name in it applied if wanted
        If NameHost Is Nothing OrElse ClosingName Then Exit Sub
        ' Removing the host moves the focus and raises Leave on the box, which calls back here;
        ' ClosingName and the fields cleared first make that second call do nothing.
        ClosingName = True
        Try
            Dim Page As Desktop_General = Naming
            Dim Named As String = If(NameBox Is Nothing, "", NameBox.Text)
            Dim Host As Panel = NameHost
            NameHost = Nothing : NameBox = Nothing : Naming = Nothing
            Try
                NameNotice.Hide(Host)
            Catch ex As Exception
            End Try
            If Host.Parent IsNot Nothing Then Host.Parent.Controls.Remove(Host)
            ' Disposed a moment later, as this may run inside one of the box's own events.
            BeginInvoke(Sub() Host.Dispose())
            If Apply AndAlso Page IsNot Nothing AndAlso Not Page.IsDisposed Then
                Dim Why As String = ""
                ' Any reason for a refusal is dropped here; the name is simply not changed.
                Rename(Page, Named, Why)
            End If
        Finally
            ClosingName = False
        End Try
    End Sub

    Public Function CommitRename() As Boolean
        If NameBox Is Nothing OrElse Naming Is Nothing Then Return False
        Dim Named As String = NameBox.Text.Trim()
        ' An empty or unchanged name closes the editor without renaming and counts as done.
        If Named = "" OrElse Named = Naming.Title Then EndRename(False) : Return True
        Dim Why As String = ""
        If Rename(Naming, Named, Why) Then EndRename(False) : Return True
        ' The renaming refused, the editor is kept and the reason shown
        ' beneath it
        NameNotice.Show(Why, NameHost, 0, NameHost.Height + 2, 3000)
        Return False
    End Function
    Private Sub NameBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                ' SuppressKeyPress keeps the key from reaching the box, which would otherwise
                ' chime on Enter or Escape.
                e.SuppressKeyPress = True
                ' The editor is already gone by the time focus returns to the strip, so the Leave
                ' this raises finds nothing to end.
                If CommitRename() Then Focus()
            Case Keys.Escape
                e.SuppressKeyPress = True : EndRename(False) : Focus()
        End Select
    End Sub
    Private Sub NameBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' A reason is taken away as the name is corrected
        If NameHost IsNot Nothing Then
            Try : NameNotice.Hide(NameHost) : Catch ex As Exception : End Try
            FitNameBox()
        End If
    End Sub
    Private Sub NameBox_Leave(ByVal sender As Object, ByVal e As EventArgs)
        EndRename(True)
    End Sub
#End Region

    ''' <summary>
    ''' Home and the logo stay at the front and the + page at the end. With logo, Home, A, B, C, +
    ''' the landing is clamped to 2..4, so a request for 5 lands at 4.
    ''' </summary>
    Public Function MoveDesktop(ByVal Which As Desktop_General, ByVal ToIndex As Integer) As Boolean
        ' A desktop moved somewhere among the desktops, after Home
        If Which Is Nothing OrElse IsHome(Which) Then Return False
        Dim Now As Integer = TabPages.IndexOf(Which)
        If Now < 0 Then Return False
        Dim First As Integer = FirstRealIndex()
        If First < TabPages.Count AndAlso IsHome(TabPages(First)) Then First += 1
        Dim Last As Integer = -1
        For Index As Integer = 0 To TabPages.Count - 1
            If TypeOf TabPages(Index) Is Desktop_General Then Last = Index
        Next
        Dim Landing As Integer = Math.Max(First, Math.Min(Last, ToIndex))
        If Landing = Now Then Return False
        Dim Frozen = Freeze()
        Try
            ' The selection rides with the tab
            Dim Chosen As TabPage = SelectedTab
            ' The index is applied after removal, so a tab dragged rightward ends up at the
            ' landing slot, on the far side of the tab it was dropped on, as the drop mark drawn
            ' in OnDrawItem shows.
            TabPages.Remove(Which)
            TabPages.Insert(Landing, Which)
            If Chosen IsNot Nothing AndAlso TabPages.Contains(Chosen) Then SelectedTab = Chosen
        Finally
            Thaw(Frozen)
        End Try
        ' The number of desktops is unchanged, so the roster is not allowed to shrink.
        SaveDesktops(False)
        Return True
    End Function

    Private Function InsertPositionFor(ByVal Title As String) As Integer
        ' Home always goes first; any other desktop goes before the + page.
        If Title.Equals("Home", StringComparison.InvariantCultureIgnoreCase) Then Return FirstRealIndex()
        Dim Place As TabPage = TabPages.OfType(Of Desktop_Add)().FirstOrDefault()
        If Place Is Nothing Then Return TabPages.Count
        Return TabPages.IndexOf(Place)
    End Function

#Region " Desktops "
    Public ReadOnly Property DesktopCount() As Integer
        Get
            Return TabPages.OfType(Of Desktop_General)().Count()
        End Get
    End Property

    Public Sub RemoveDesktop(ByVal Target As Desktop_General)
        If Target Is Nothing Then Exit Sub
        ' The attention goes to the desktop showing, or if the one leaving is
        ' showing, to the one shown before it, else to the first other one
        Dim Showing As TabPage = SelectedTab
        Dim Earlier As Desktop_General
        If Not Object.ReferenceEquals(Showing, Target) Then
            Earlier = TryCast(Showing, Desktop_General)
        ElseIf PreviousDesktop IsNot Nothing AndAlso PreviousDesktop IsNot Target AndAlso TabPages.Contains(PreviousDesktop) Then
            Earlier = PreviousDesktop
        Else
            Earlier = TabPages.OfType(Of Desktop_General)().FirstOrDefault(Function(D) D IsNot Target)
        End If
        If PreviousDesktop Is Target Then PreviousDesktop = Nothing
        ' Stop the refresh on the desktop that is leaving before its panes
        ' are taken off it
        If ActiveDesktopTab Is Target Then StopMonitoring() : ActiveDesktopTab = Nothing
        Target.TerminateAll()
        TabPages.Remove(Target)
        If Earlier IsNot Nothing AndAlso TabPages.Contains(Earlier) Then
            SelectedTab = Earlier
            SwitchTo(Earlier)
        End If
        ' Disposed last, once it is off the strip and nothing selects it.
        Target.Dispose()
    End Sub

    Public Function HasDesktop(ByVal Title As String) As Boolean
        Return TabPages.OfType(Of Desktop_General)().Any(Function(D) D.Title.Equals(Title, StringComparison.InvariantCultureIgnoreCase))
    End Function

    Public Function Rename(ByVal Which As Desktop_General, ByVal NewName As String, ByRef Why As String) As Boolean
        ' Gives a desktop another name, stored in the roster
        Why = ""
        If Which Is Nothing Then Return False
        Dim Named As String = If(NewName, "").Trim()
        If Which.IsHome Then Why = "Home keeps its name." : Return False
        If Named = "" Then Why = "Give the desktop a name." : Return False
        ' Titles clash regardless of case, but a change of case alone on the same desktop is
        ' allowed.
        If Not Named.Equals(Which.Title, StringComparison.InvariantCultureIgnoreCase) AndAlso HasDesktop(Named) Then
            Why = "There is already a desktop called " & Named & "."
            Return False
        End If
        ' Exact match only, so a case change still goes on to be saved.
        If Which.Title = Named Then Return True
        Which.Title = Named
        SaveRoster()
        Return True
    End Function

    Public Function CanDelete(ByVal Which As Desktop_General) As Boolean
        ' Home may not be deleted, nor the last desktop
        If Which Is Nothing OrElse Which.IsHome OrElse Not TabPages.Contains(Which) Then Return False
        ' Home is counted, so a desktop can be closed or deleted only while some other desktop
        ' remains.
        Return DesktopCount > 1
    End Function

    ''' <summary>
    ''' Returns True once the work is queued; the removal itself happens later and its failures are
    ''' swallowed.
    ''' </summary>
    Public Function DeleteDesktop(ByVal Which As Desktop_General, Optional ByVal Sure As Boolean = False) As Boolean
        ' Deleting goes further than closing: the desktop is taken off the
        ' strip and off the + page, and its layout in the folder is removed;
        ' the folder and its files are left alone
        If Not CanDelete(Which) Then Return False
        If Not Sure AndAlso Not SuperMessages.AskBox("Delete the " & Which.Title & " desktop?" & vbCrLf & vbCrLf &
                                                     "It will be taken off your desktops and out of the list the + page offers, and anything launched from it will be closed. Its settings in the folder (how it was laid out) are removed too, so a desktop made on that folder again starts fresh. The folder and what is in it are left alone." & vbCrLf & vbCrLf &
                                                     "To put it away and keep it as it is, use Close Desktop instead.",
                                                     "Delete Desktop", MessageBoxIcon.Warning) Then Return False
        ' Read now, as the desktop is gone by the time the queued work runs.
        Dim FolderPath As String = Which.DesktopFolderPath
        Try
            ' Done a moment later, as this is called from the menu of the very
            ' tab it takes away
            BeginInvoke(Sub()
                            Try
                                Dim Showing As Boolean = Object.ReferenceEquals(SelectedTab, Which)
                                RemoveDesktop(Which)
                                If Showing Then SelectHome()
                                DesktopsKnown.Forget(FolderPath)
                                ' The layout file is only forgotten when no other desktop on the
                                ' strip still uses the same folder.
                                If Not TabPages.OfType(Of Desktop_General)().Any(Function(D) SameFolder(D.DesktopFolderPath, FolderPath)) AndAlso
                                   Not New Desktop_Store(FolderPath).Forget() Then
                                    Noted("forgetting the desktop in " & FolderPath, New IO.IOException("its Desktop.dmini could not be changed"))
                                End If
                                ' True lets the roster become shorter.
                                SaveDesktops(True)
                            Catch ex As Exception
                            End Try
                        End Sub)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ' Put away without being forgotten: it leaves the strip, but its
    ' settings are kept in its folder and the + page offers it again.
    Public Function CanClose(ByVal Which As Desktop_General) As Boolean
        Return CanDelete(Which)
    End Function
    Public Function CloseDesktop(ByVal Which As Desktop_General) As Boolean
        If Not CanClose(Which) Then Return False
        Dim Named As String = Which.Title
        Dim FolderPath As String = Which.DesktopFolderPath
        Try
            BeginInvoke(Sub()
                            Try
                                Try
                                    ' Stored before removal, while the desktop and its panes are
                                    ' still whole.
                                    Store(Which)
                                Catch ex As Exception
                                    ' The desktop still closes if it could not
                                    ' be stored
                                    Noted("storing " & Named, ex)
                                End Try
                                ' Remembered, so the + page offers it again
                                DesktopsKnown.Remember(Named, FolderPath)
                                Dim Showing As Boolean = Object.ReferenceEquals(SelectedTab, Which)
                                RemoveDesktop(Which)
                                If Showing Then SelectHome()
                                ' True lets the roster become shorter.
                                SaveDesktops(True)
                            Catch ex As Exception
                            End Try
                        End Sub)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ' The desktop for a folder chosen on the + page; if one is already on
    ' the strip, it is selected instead.
    Public Function NewDesktopFor(ByVal FolderPath As String) As Desktop_General
        If String.IsNullOrWhiteSpace(FolderPath) OrElse Not IO.Directory.Exists(FolderPath) Then Return Nothing
        ' One folder gives at most one desktop on the strip; paths that differ only in case or a
        ' trailing separator count as the same.
        Dim Existing As Desktop_General = TabPages.OfType(Of Desktop_General)().FirstOrDefault(Function(D) SameFolder(D.DesktopFolderPath, FolderPath))
        If Existing IsNot Nothing Then
            SelectedTab = Existing
            Return Existing
        End If
        ' The title a known folder had is used again, and a number is added
        ' if the name is taken
        Dim Named As String = Document_Host.Named(FolderPath).Trim()
        If Named = "" Then Named = KeyPrefix
        Dim Known As DesktopsKnown.Entry = DesktopsKnown.All().FirstOrDefault(Function(E) SameFolder(E.Folder, FolderPath))
        If Known IsNot Nothing Then Named = Known.Title
        Dim Name As String = Named
        Dim Count As Integer = 2
        While HasDesktop(Name)
            Name = Named & " (" & Count.ToString() & ")"
            Count += 1
        End While
        Dim KeptAway As New Desktop_Store(FolderPath)
        Dim Made As Desktop_General = AddDesktopAsLeft(Name, KeptAway.Value("Description"), FolderPath, KeptAway.Value("Background"))
        SelectedTab = Made
        DesktopsKnown.Remember(Name, FolderPath)
        SaveDesktops(False)
        Return Made
    End Function

    ' Made off the settings of a desktop put away, so that it looks the way
    ' it was left.
    Public Function AddDesktopAsLeft(ByVal Title As String, ByVal Description As String, ByVal FolderPath As String, ByVal BackgroundName As String) As Desktop_General
        Dim Desktop As Desktop_General = AddDesktop(Title, Description, FolderPath, BackgroundName, False)
        Try
            Dim Kept As New Desktop_Store(FolderPath)
            ' Panes are only laid out when the folder has kept open panes. The prefix given is
            ' used for the registry fallbacks.
            If Kept.Has("OpenPanes") Then LoadPanes("Reopened", Kept, Desktop)
        Catch ex As Exception
            Noted("bringing back " & Title, ex)
        End Try
        Return Desktop
    End Function

    Private Shared Function SameFolder(ByVal One As String, ByVal Other As String) As Boolean
        ' One folder named two ways, whatever the trailing separator or case
        Try
            ' Both sides are made absolute first; a path that cannot be made absolute matches
            ' nothing.
            Return String.Equals(IO.Path.GetFullPath(One).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), IO.Path.GetFullPath(Other).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function AddDesktop(ByVal Title As String, ByVal Description As String, ByVal FolderPath As String, ByVal BackgroundName As String, Optional ByVal Later As Boolean = False) As Desktop_General
        ' A desktop and its page, put before the + page
        Dim Desktop As New Desktop_General(Me, Later)
        Desktop.Title = Title
        Desktop.Description = Description
        Desktop.BackgroundImageName = BackgroundName
        Desktop.BackgroundImage = DesktopDefinition.ResolveBackgroundImage(BackgroundName)
        Desktop.DesktopFolderPath = FolderPath
        Dim Showing As TabPage = SelectedTab
        TabPages.Insert(InsertPositionFor(Title), Desktop)
        ' Mono's strip keeps the number selected, not the page, when a page goes in before it.
        If Showing IsNot Nothing AndAlso SelectedTab IsNot Showing Then SelectedTab = Showing
        If Desktop.WearsOutsidePicture() Then
            Desktop.Wear(Desktop.BackgroundImageName)
            ' SaveDesktops is held while Building, so the write asked for by a worn picture waits
            ' until LoadDesktops finishes.
            If Building Then WriteWhenBuilt = True
        End If
        Return Desktop
    End Function

    Public Function LoadDesktops() As Integer
        ' Restores the desktops listed in the registry; returns how many were
        ' made. A desktop that cannot be restored now is kept on the roster
        ' so it is tried again.
        Dim Listed As Integer = Registry.IntValue(KeyCount, 0)
        Dim Restored As Integer = 0
        Unrestored.Clear() : Loaded = False : Building = True : WriteWhenBuilt = False
        ' Every slot up to RosterReach is read, not just DesktopCount of them, so entries written
        ' past the count are still found. Reading stops at the first empty title beyond the count,
        ' and titles already on the strip are skipped.
        For Index As Integer = 0 To RosterReach - 1
            Dim Prefix As String = KeyPrefix & Index.ToString()
            Dim Named As String = Registry.Value(Prefix & "_Title")
            Dim Folder As String = Registry.Value(Prefix & "_FolderPath")
            If Index >= Listed AndAlso Named = "" Then Exit For
            If Named = "" OrElse Folder = "" OrElse HasDesktop(Named) Then Continue For
            Try
                Dim Kept As New Desktop_Store(Folder)
                LoadPanes(Prefix, Kept, AddDesktop(Named, Either(Kept, Prefix, "Description"), Folder, BackgroundOf(Kept, Prefix), True))
                Restored += 1
            Catch ex As Exception
                ' A desktop that fails is kept in Unrestored, so the roster writers put it back
                ' under a number and it is tried again at the next start.
                Unrestored.Add((Named, Folder))
            End Try
        Next
        ' Loaded stays False during the read so selection changes made while restoring do not
        ' write the roster.
        Loaded = True : Building = False
        If WriteWhenBuilt Then WriteWhenBuilt = False : SaveDesktops(False)
        Return Restored
    End Function
    Private ReadOnly Unrestored As New List(Of (Title As String, Folder As String))
    Public ReadOnly Property UnrestoredTitles() As IEnumerable(Of String)
        Get
            Return Unrestored.Select(Function(D) D.Title).ToList()
        End Get
    End Property
    Private Loaded As Boolean = False
    Private Building As Boolean = False
    Private WriteWhenBuilt As Boolean = False

    Private Const RosterReach As Integer = 64

    Private Function Landing() As Boolean
        ' Selects the desktop that was active last time, if it is there
        Dim Wanted As String = Registry.Value(KeyActive)
        If Wanted = "" Then Return False
        For Each Desktop In TabPages.OfType(Of Desktop_General)()
            If String.Equals(Desktop.Title, Wanted, StringComparison.CurrentCultureIgnoreCase) Then SelectedTab = Desktop : Return True
        Next
        Return False
    End Function
    Private Function Either(ByVal Kept As Desktop_Store, ByVal Prefix As String, ByVal Named As String) As String
        ' The value kept in the desktop's folder, where there is one,
        ' otherwise the registry's
        Dim Value As String = Kept.Value(Named)
        ' An empty value in the folder counts as none.
        Return If(Value <> "", Value, Registry.Value(Prefix & "_" & Named))
    End Function
    Private Function BackgroundOf(ByVal Kept As Desktop_Store, ByVal Prefix As String) As String
        ' The background kept in the folder, else the registry's
        If Kept.Has("Background") Then Return Kept.Value("Background")
        Return Registry.Value(Prefix & "_Background")
    End Function
    Private Shared Sub Store(ByVal Desktop As Desktop_General)
        ' Writes the desktop's settings and pane looks to its folder. A
        ' desktop not yet furnished only has what changed written.
        If Not Desktop.Furnished Then StoreUnvisited(Desktop) : Exit Sub
        Dim Fields As New Dictionary(Of String, String) From {
            {"Description", Desktop.Description},
            {"Background", Desktop.BackgroundImageName},
            {"OpenPanes", Desktop.OpenLaunchers},
            {"Pinned", Desktop.PinnedFolders},
            {"HiddenPanes", Desktop.HiddenPanes},
            {"ShownPanes", Desktop.ShownPanes}
        }
        Fields.Add("PaneWidth", Desktop.LauncherExtent.ToString())
        Fields.Add("PaneOrder", Desktop.PaneOrder)
        Fields.Add("Document", Desktop.OpenDocumentPath)
        Fields.Add("OpenFolders", Desktop.OpenFolders)
        Fields.Add("PaneColors", Desktop.PaneColors)
        Fields.Add("TabNames", Desktop.TabNames)
        Fields.Add("BackgroundStyle", Desktop.BackgroundStyle.ToString())
        Dim Looks As New Dictionary(Of String, String)
        For Each Pane In Desktop.AllPanes
            If Pane IsNot Nothing AndAlso Pane.Name <> "" Then Looks(Pane.Name) = PaneLooks.Line(Pane)
        Next
        ' The looks under retired pane names are taken out of the file
        For Each Retired In PaneNames.RetiredPanes
            Looks(Retired) = Nothing
        Next
        For Each Folder In Desktop.FolderLooks()
            Looks(Folder.Key) = Folder.Value
        Next
        ' Folder looks are marked as written only when the save succeeded.
        If (New Desktop_Store(Desktop.DesktopFolderPath)).Save(Fields, Looks) Then Desktop.FolderLooksWritten()
    End Sub
    Private Shared Sub StoreUnvisited(ByVal Desktop As Desktop_General)
        ' For a desktop not yet looked at, only what differs from the file is
        ' written
        Dim Kept As New Desktop_Store(Desktop.DesktopFolderPath)
        If Not Kept.Usable Then Exit Sub
        Dim Fields As New Dictionary(Of String, String)
        For Each Entry In New Dictionary(Of String, String) From {
            {"Description", If(Desktop.Description, "")},
            {"Background", If(Desktop.BackgroundImageName, "")},
            {"Document", If(Desktop.OpenDocumentPath, "")}
        }
            ' Compared trimmed, with a missing value taken as empty, so spacing alone does not
            ' cause a write.
            If (If(Kept.Value(Entry.Key), "")).Trim() <> Entry.Value.Trim() Then Fields(Entry.Key) = Entry.Value
        Next
        If PictureStyles.Parse(Kept.Value("BackgroundStyle")) <> Desktop.BackgroundStyle Then Fields("BackgroundStyle") = Desktop.BackgroundStyle.ToString()
        ' Nothing is written when every value already matches the file.
        If Fields.Count > 0 Then Kept.Save(Fields, New Dictionary(Of String, String))
    End Sub
    Private Function SavedPane(ByVal Prefix As String, ByVal Pane As FileViewer) As String
        ' A pane's looks as the registry kept them, by name, or under the
        ' number the pane once had
        Dim Remembered As String = Registry.Value(Prefix & "_Pane_" & Pane.Name)
        If Remembered <> "" Then Return Remembered
        ' A pane with no entry under its name may be kept under the number it had: PrivateFolders
        ' is read from _Pane2.
        Dim Order As Integer = Array.IndexOf(RetiredPaneOrder, Pane.Name)
        Return If(Order < 0, "", Registry.Value(Prefix & "_Pane" & Order.ToString()))
    End Function
    Private Sub LoadPanes(ByVal Prefix As String, ByVal Kept As Desktop_Store, ByVal Desktop As Desktop_General)
        ' A desktop's settings given back from its folder; the panes are laid
        ' out once the desktop is ready for them
        If Desktop Is Nothing Then Exit Sub
        Desktop.Restored = True
        Desktop.BackgroundStyle = PictureStyles.Parse(Kept.Value("BackgroundStyle"))
        Desktop.OpenDocumentPath = Kept.Value("Document")
        Desktop.LaidOutBy(Sub() LayOutPanes(Prefix, Kept, Desktop))
    End Sub
    Private Sub LayOutPanes(ByVal Prefix As String, ByVal Kept As Desktop_Store, ByVal Desktop As Desktop_General)
        ' Each pane is given the looks it was kept with; the registry's old
        ' looks are used where the folder has none
        Desktop.TabNames = Kept.Value("TabNames")
        Desktop.PinnedFolders = Either(Kept, Prefix, "Pinned")
        Desktop.HiddenPanes = Either(Kept, Prefix, "HiddenPanes")
        Desktop.ShownPanes = Either(Kept, Prefix, "ShownPanes")
        Dim Width As Integer
        If Integer.TryParse(Either(Kept, Prefix, "PaneWidth"), Width) Then Desktop.LauncherExtent = Width
        For Each Pane In Desktop.AllPanes
            If Pane Is Nothing OrElse Pane.Name = "" Then Continue For
            Dim Looks As String = Kept.Pane(Pane.Name)
            If Looks = "" Then Looks = SavedPane(Prefix, Pane)
            ' The desktop items pane may still be kept under one of the names
            ' it had before
            If Looks = "" AndAlso Pane.Name = "DesktopItems" Then
                For Each Retired In PaneNames.RetiredPanes
                    Looks = Kept.Pane(Retired)
                    If Looks <> "" Then Exit For
                Next
            End If
            PaneLooks.Apply(Pane, Looks)
        Next
        Desktop.FolderLooksRead(Kept.EveryPane())
        Desktop.PaneColors = Kept.Value("PaneColors")
        Desktop.PaneOrder = Kept.Value("PaneOrder")
        ' Colours and order are set before ApplyKept; open folders and launchers after it.
        Desktop.ApplyKept()
        Desktop.OpenFolders = Kept.Value("OpenFolders")
        Desktop.OpenLaunchers = Either(Kept, Prefix, "OpenPanes")
    End Sub

    Private Function Away(ByVal All As List(Of Desktop_General)) As List(Of (Title As String, Folder As String))
        ' The desktops that could not be restored yet and are not on the
        ' strip
        Return Unrestored.Where(Function(M) Not All.Any(Function(D) String.Equals(D.Title, M.Title, StringComparison.CurrentCultureIgnoreCase))).ToList()
    End Function
    Private Sub WriteRoster(ByVal All As List(Of Desktop_General), ByVal Listed As Integer, ByVal Previous As Integer)
        For Index As Integer = 0 To All.Count - 1
            Dim Prefix As String = KeyPrefix & Index.ToString()
            Registry.Value(Prefix & "_Title") = All(Index).Title
            Registry.Value(Prefix & "_FolderPath") = All(Index).DesktopFolderPath
        Next
        ' The unrestored desktops are kept, so they are tried again
        Dim Number As Integer = All.Count
        ' Unrestored desktops are numbered after those on the strip.
        For Each Missing In Away(All)
            Dim Prefix As String = KeyPrefix & Number.ToString()
            Registry.Value(Prefix & "_Title") = Missing.Title : Registry.Value(Prefix & "_FolderPath") = Missing.Folder
            Number += 1
        Next
        ' Entries beyond the list are removed
        For Old As Integer = Listed To Math.Max(Previous, RosterReach) - 1
            Dim Prefix As String = KeyPrefix & Old.ToString()
            Registry.DeleteValue(Prefix & "_Title") : Registry.DeleteValue(Prefix & "_Description") : Registry.DeleteValue(Prefix & "_FolderPath") : Registry.DeleteValue(Prefix & "_Background")
            Registry.DeleteValue(Prefix & "_OpenPanes") : Registry.DeleteValue(Prefix & "_Pinned") : Registry.DeleteValue(Prefix & "_HiddenPanes") : Registry.DeleteValue(Prefix & "_ShownPanes")
            Registry.DeleteValue(Prefix & "_PaneWidth") : Registry.DeleteValue(Prefix & "_SideWidth")
            For Each Retired In RetiredPaneOrder : Registry.DeleteValue(Prefix & "_Pane_" & Retired) : Next
            Registry.DeleteValue(Prefix & "_Pane_ThisPC")
            For Other As Integer = 0 To RetiredPaneOrder.Length - 1 : Registry.DeleteValue(Prefix & "_Pane" & Other.ToString()) : Next
        Next
        ' Listed is the new length passed in by SaveDesktops.
        Registry.SetValue(KeyCount, Listed)
        Dim Showing As Desktop_General = TryCast(SelectedTab, Desktop_General)
        If Showing IsNot Nothing Then Registry.Value(KeyActive) = Showing.Title
    End Sub
    Public Sub SaveRoster()
        ' Only the order, titles, count and active desktop are written, and
        ' only where they differ
        Try
            If RosterHeld <> "" Then Exit Sub
            Dim All As List(Of Desktop_General) = TabPages.OfType(Of Desktop_General)().ToList()
            ' A roster is never shortened here. If the strip plus the unrestored desktops come to
            ' 3 while DesktopCount says 4, nothing is written; only SaveDesktops with Shrinking
            ' lets the count drop.
            If All.Count + Away(All).Count < Registry.IntValue(KeyCount, 0) Then Exit Sub
            Dim Number As Integer = 0
            For Each Desktop In All
                Dim Prefix As String = KeyPrefix & Number.ToString()
                If Registry.Value(Prefix & "_Title") <> Desktop.Title Then Registry.Value(Prefix & "_Title") = Desktop.Title
                If Registry.Value(Prefix & "_FolderPath") <> Desktop.DesktopFolderPath Then Registry.Value(Prefix & "_FolderPath") = Desktop.DesktopFolderPath
                Number += 1
            Next
            For Each Missing In Away(All)
                Dim Prefix As String = KeyPrefix & Number.ToString()
                Registry.Value(Prefix & "_Title") = Missing.Title : Registry.Value(Prefix & "_FolderPath") = Missing.Folder
                Number += 1
            Next
            If Registry.IntValue(KeyCount, 0) <> Number Then Registry.SetValue(KeyCount, Number)
            Dim Showing As Desktop_General = TryCast(SelectedTab, Desktop_General)
            If Showing IsNot Nothing AndAlso Registry.Value(KeyActive) <> Showing.Title Then Registry.Value(KeyActive) = Showing.Title
        Catch ex As Exception
        End Try
    End Sub
    Public Sub SaveDesktops(Optional ByVal Shrinking As Boolean = False)
        ' Writes the roster and each desktop's settings in its folder
        Try
            ' An empty string means the roster may be written.
            Dim Held As String = Me.RosterHeld
            If Held <> "" Then
                ' Nothing is saved while the roster is held; that is only
                ' noted once the desktops have been read back
                If Not Building Then Noted("keeping the roster", New InvalidOperationException(Held & ", so nothing was saved"))
                Exit Sub
            End If
            Dim All As List(Of Desktop_General) = TabPages.OfType(Of Desktop_General)().ToList()
            Dim Listed As Integer = Registry.IntValue(KeyCount, 0)
            Dim Previous As Integer = All.Count + Away(All).Count
            ' A roster is not shortened unless a desktop was closed or deleted
            If Previous < Listed AndAlso Not Shrinking Then
                Noted("keeping the roster", New InvalidOperationException("it was left alone: " & Previous.ToString() & " desktop(s) on the strip against " & Listed.ToString() & " on the roster, with no close or delete to account for it"))
            Else
                ' The arguments are the new length and then the old one: entries from the new
                ' length up to the larger of the old length and RosterReach are cleared. With 3
                ' desktops now and 5 before, Desktop3 to Desktop63 are cleared and DesktopCount
                ' becomes 3.
                WriteRoster(All, Previous, Listed)
            End If
            For Each Desktop In All
                ' One desktop that cannot be stored does not stop the rest
                Try
                    Store(Desktop)
                Catch ex As Exception
                    Noted("storing " & Desktop.Title, ex)
                End Try
            Next
        Catch ex As Exception
            Noted("saving the desktops", ex)
        End Try
    End Sub

    ' A failed storing is logged, not buried.
    Private Shared Sub Noted(ByVal What As String, ByVal ex As Exception)
        ' Failures of the log itself are swallowed, so logging never throws.
        Try : IO.File.AppendAllText(Busy.Log, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & What & " failed: " & ex.GetType().Name & ": " & ex.Message & Environment.NewLine) : Catch : End Try
    End Sub
#End Region

    Private Sub BeginRename_Click()
        ' Begun a moment later, once the menu has closed
        Dim N As Desktop_General = Menued
        ' Begun a moment later, once the menu has closed, so the box keeps the focus.
        If N IsNot Nothing AndAlso Not N.IsDisposed Then BeginInvoke(Sub() BeginRename(N))
    End Sub

    Private Sub CloseDesktop_Click()
        Dim Desktop As Desktop_General = Menued
        If Desktop Is Nothing OrElse Desktop.IsDisposed Then Exit Sub
        CloseDesktop(Desktop)
    End Sub

    Private Sub DeleteDesktop_Click()
        Dim Desktop As Desktop_General = Menued
        If Desktop Is Nothing OrElse Desktop.IsDisposed Then Exit Sub
        DeleteDesktop(Desktop, False)
    End Sub

    Private Sub DesktopSettings_Click()
        ' For the desktop that was right-clicked, not the one selected
        Dim Desktop As Desktop_General = Menued
        If Desktop Is Nothing OrElse Desktop.IsDisposed Then Exit Sub
        Desktop.OpenSettings()
    End Sub

    Private Sub MinderSettings_Click()
        ' The selected desktop is preferred, and the right-clicked one used when the + page is
        ' selected.
        Dim Desktop As Desktop_General = If(TryCast(SelectedTab, Desktop_General), Menued)
        If Desktop Is Nothing OrElse Desktop.IsDisposed Then Exit Sub
        Desktop.OpenPreferences()
    End Sub

    Private Sub ReportBug_Click()
        ' The selected desktop is preferred, and the right-clicked one used when the + page is
        ' selected.
        Dim Desktop As Desktop_General = If(TryCast(SelectedTab, Desktop_General), Menued)
        If Desktop Is Nothing OrElse Desktop.IsDisposed Then Exit Sub
        BugReporting.Report(Desktop)
    End Sub
End Class
