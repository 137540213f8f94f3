Imports System.Runtime.InteropServices

Partial Public NotInheritable Class ClaudeHalf
    Inherits Panel

    ''' <summary>The names of the process and window class of Claude.</summary>
    Private Const ClaudeProcess As String = "claude"
    Private Const ClaudeClass As String = "Chrome_WidgetWin_1"

    ''' <summary>The package of Claude. If it changes, it is fixed here.</summary>
    Private Const ClaudeApp As String = "shell:AppsFolder\Claude_pzs8sxrjxfjjc!Claude"

    ''' <summary>The app id of the package of Claude.</summary>
    Private Const ClaudeAppId As String = "Claude_pzs8sxrjxfjjc!Claude"

    ''' <summary>The width Claude is designed for.</summary>
    Public Const Expected As Integer = 616

    ''' <summary>Yes if the place Claude is put back to is checked against the screens, so it is not put
    ''' where no screen shows it.</summary>
    Public Shared Property CheckScreens As Boolean = True

    ''' <summary>The window that is in front, by default the actual foreground window.</summary>
    Public Shared Property Foreground As Func(Of IntPtr) = AddressOf GetForegroundWindow

    ''' <summary>The file where what the Minder took from Claude is noted.</summary>
    Public Shared Property Record As String = IO.Path.Combine(IconLibrary.Norbenia, "PlugInData", "Claude", "Taken.txt")

    ''' <summary>The task still doing anything for Claude, kept so another is not sent onto it.</summary>
    Private Shared Working As Task = Nothing

    Private Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private Shared ReadOnly HWND_NOTOPMOST As New IntPtr(-2)
    Private Const PatienceMs As Integer = 500
    Private Const SW_HIDE As Integer = 0
    Private Const SW_MAXIMIZE As Integer = 3
    Private Const SW_SHOWNOACTIVATE As Integer = 4
    Private Const SW_RESTORE As Integer = 9
    Private Const WM_GETMINMAXINFO As UInteger = &H24UI
    Private Const SMTO_ABORTIFHUNG As UInteger = 2
    Private Const SWP_NOZORDER As UInteger = &H4UI
    Private Const SWP_NOACTIVATE As UInteger = &H10UI
    Private Const SWP_FRAMECHANGED As UInteger = &H20UI
    Private Const SWP_ASYNCWINDOWPOS As UInteger = &H4000UI
    Private Const SWP_NOSIZE As UInteger = &H1UI
    Private Const SWP_NOMOVE As UInteger = &H2UI
    Private Const GWL_STYLE As Integer = -16
    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_EX_TOPMOST As Long = &H8L
    Private Const GW_HWNDPREV As UInteger = 3

    <DllImport("user32.dll", EntryPoint:="IsWindow")>
    Private Shared Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="IsWindowVisible")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="IsZoomed")>
    Private Shared Function IsZoomed(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="IsIconic")>
    Private Shared Function IsIconic(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindowAsync")>
    Private Shared Function ShowWindow(hWnd As IntPtr, Cmd As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef Rect As RECT) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, After As IntPtr, X As Integer, Y As Integer, W As Integer, H As Integer, Flags As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="IsHungAppWindow")>
    Private Shared Function IsHungAppWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindow")>
    Private Shared Function GetWindow(hWnd As IntPtr, Command As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId")>
    Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef ProcessId As UInteger) As UInteger
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLongPtrW")>
    Private Shared Function GetWindowLongPtr(hWnd As IntPtr, Index As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLongPtrW")>
    Private Shared Function SetWindowLongPtr(hWnd As IntPtr, Index As Integer, NewValue As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)>
    Private Shared Function SendMessageTimeout(hWnd As IntPtr, Msg As UInteger, wParam As IntPtr, lParam As IntPtr, Flags As UInteger, Timeout As UInteger, ByRef Result As IntPtr) As IntPtr
    End Function

    ''' <summary>Yes if work for Claude is still running and so Claude must not be driven again.</summary>
    Private Shared Function Stuck() As Boolean
        ' Nothing means no work has run yet.
        Return Working IsNot Nothing AndAlso Not Working.IsCompleted
    End Function

    ''' <summary>Runs work, but does not wait longer than a moment where Claude is slow to answer.
    ''' Giving up does not stop the work for Claude, which keeps going on its own behind.</summary>
    Private Shared Function Careful(Of TResult)(Work As Func(Of TResult), Otherwise As TResult) As TResult
        ' While work from an earlier call is still running, nothing new is started and Otherwise
        ' comes back at once. This keeps a hung Claude from piling up blocked threads.
        If Stuck() Then Return Otherwise
        Dim Job = Task.Run(Work)
        ' Working stays set even after the wait below gives up, so every later call returns
        ' Otherwise until that job really ends.
        Working = Job
        Try
            ' A faulted job makes Wait throw, and a timed-out wait returns false. Both end in
            ' Otherwise, so a caller can't tell a refusal from slowness unless Otherwise is a
            ' value Work never returns.
            If Job.Wait(PatienceMs) Then Return Job.Result
        Catch Ex As Exception
        End Try
        Return Otherwise
    End Function

    Public Event HopAsked()
    Public Event WidthWanted(Wide As Integer)

    ''' <summary>The function that finds the window of Claude.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property Find As Func(Of IntPtr)

    ''' <summary>The function that starts Claude when there is not one.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property Start As Func(Of Boolean)

    ''' <summary>How long to seek Claude out once it has been started, in milliseconds.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property Patience As Integer

    ''' <summary>The window of Claude that is held.</summary>
    Private Window As IntPtr
    Private Launching As Boolean
    Private Released As Boolean
    Private NoStart As Boolean
    Private Tried As Boolean
    Private Remembered As Boolean
    Private Original As Rectangle
    Private OriginalStyle As IntPtr
    Private WasZoomed As Boolean
    Private LastSize As Size
    Private Settled As Boolean
    Private Wanting As Integer
    Private Waited As Integer
    Private Floating As Boolean
    Private FloatedAt As Size
    Private Away_ As Boolean

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Away As Boolean
        Get
            Return Away_
        End Get
        Set(Value As Boolean)
            Away_ = Value
            Hop.Text = If(Value, ChrW(&HE73F), ChrW(&HE8A7))
            Tip.SetToolTip(Hop, If(Value, "Return Claude to the slide-out", "Open Claude in a View"))
            ' Switching between slide-out and View starts the fit tries, floating and size
            ' tracking afresh.
            Waited = 0
            Floating = False
            LastSize = Nothing
            Settled = False
        End Set
    End Property

    Public Sub New()
        Find = AddressOf FindClaude
        Start = AddressOf StartClaude
        Patience = 15000
        Tip = New ToolTip()
        Head = New Panel With {.Dock = DockStyle.Top, .Height = 30}
        Title = New Label With {.Text = "Claude", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        Hop = New Button With {.Dock = DockStyle.Right, .Width = 34, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe MDL2 Assets", 10)}
        Hop.FlatAppearance.BorderSize = 0
        Head.Controls.Add(Title)
        Head.Controls.Add(Hop)
        Stage = New Panel With {.Dock = DockStyle.Fill}
        Says = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = SystemColors.GrayText}
        Again = New Button With {.Text = "Try Again", .Dock = DockStyle.Bottom, .Height = 34, .Visible = False}
        Stage.Controls.Add(Says)
        Stage.Controls.Add(Again)
        Controls.Add(Stage)
        Controls.Add(Head)
        AddHandler Hop.Click, Sub() RaiseEvent HopAsked()
        AddHandler Again.Click, Sub()
                                    ' Again starts Claude even after it was closed.
                                    NoStart = False
                                    Tried = False
                                    Say("")
                                    If Not Launching Then Seek()
                                End Sub
        Away = False
        Following = New Timer With {.Interval = 250}
        Following.Start()
    End Sub

    ''' <summary>
    ''' Seeks Claude once the pane shows, keeps it on the stage and just above the form while the
    ''' form is in front, and hides it while the pane is out of sight.
    ''' </summary>
    Private Sub Following_Tick(sender As Object, e As EventArgs) Handles Following.Tick
        If Released OrElse IsDisposed Then Return
        Try
            Dim Showing As Boolean = OnShow()
            ' The stage has settled once it shows at the same size on two ticks running.
            Settled = Showing AndAlso Stage.Size = LastSize
            LastSize = Stage.Size
            If Window <> IntPtr.Zero AndAlso Not IsWindow(Window) Then
                ' Claude was closed: it is let go, and the next seek does not start another.
                ViewDock.Undock(Window)
                Window = IntPtr.Zero
                ClearRecord()
                Forget()
                NoStart = True
                Tried = False
            End If
            If Window = IntPtr.Zero Then
                If Showing AndAlso Not Launching AndAlso Not Tried Then Seek()
                Return
            End If
            If IsHungAppWindow(Window) Then Return
            If ViewDock.IsDocked(Window) Then
                Dim Seen As Boolean = IsWindowVisible(Window)
                If Showing AndAlso Not Seen Then ShowWindow(Window, SW_SHOWNOACTIVATE)
                If Not Showing AndAlso Seen Then ShowWindow(Window, SW_HIDE)
            End If
            If Not Showing Then Return
            If Place() AndAlso ViewDock.IsDocked(Window) Then
                ' While the form is in front, Claude rides just above it.
                Dim Form = FindForm()
                If Form IsNot Nothing AndAlso Foreground.Invoke() = Form.Handle Then
                    SetWindowPos(Window, JustAbove(Form.Handle), 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE Or SWP_ASYNCWINDOWPOS)
                End If
            End If
        Catch Ex As Exception
            ' A window that cannot be reached this tick may be on the next.
        End Try
    End Sub

    ''' <summary>Gives Claude back as it was found, still running, and stops following it.</summary>
    Public Sub Release()
        If Released Then Return
        Released = True
        Following?.Stop()
        If Window = IntPtr.Zero Then Return
        Try
            If IsWindow(Window) Then PutBack() Else ClearRecord()
        Catch Ex As Exception
        End Try
        Forget()
        Window = IntPtr.Zero
    End Sub

    ''' <summary>The least size Claude's window will take, empty when it does not answer.</summary>
    Private Shared Function LeastSize(hWnd As IntPtr) As Size
        Dim Room As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(MINMAXINFO)))
        Try
            Marshal.StructureToPtr(New MINMAXINFO, Room, False)
            Dim Result As IntPtr
            ' A hung or slow Claude gives up after PatienceMs, and the size is unknown.
            If SendMessageTimeout(hWnd, WM_GETMINMAXINFO, IntPtr.Zero, Room, SMTO_ABORTIFHUNG, PatienceMs, Result) = IntPtr.Zero Then Return Size.Empty
            Dim Info = CType(Marshal.PtrToStructure(Room, GetType(MINMAXINFO)), MINMAXINFO)
            Return New Size(Math.Max(0, Info.MinTrack.X), Math.Max(0, Info.MinTrack.Y))
        Catch Ex As Exception
            Return Size.Empty
        Finally
            Marshal.FreeHGlobal(Room)
        End Try
    End Function

    ''' <summary>
    ''' Lets Claude out of the stage to float where it was, telling why; it stays out until the
    ''' stage changes size. Always False, for Claude is not placed.
    ''' </summary>
    Private Function LetOut(Why As String) As Boolean
        If ViewDock.IsDocked(Window) Then PutBack()
        Forget()
        Floating = True
        FloatedAt = Stage.Size
        Say(Why)
        Return False
    End Function

    ''' <summary>The width last asked of the form for Claude.</summary>
    Public ReadOnly Property Wants As Integer
        Get
            Return Wanting
        End Get
    End Property

    ''' <summary>The window of Claude that is held.</summary>
    Public ReadOnly Property Held As IntPtr
        Get
            Return Window
        End Get
    End Property

    ''' <summary>The words shown on the stage.</summary>
    Public ReadOnly Property Saying As String
        Get
            Return Says.Text
        End Get
    End Property

    ''' <summary>Yes if we are on a form that is showing.</summary>
    Private Function OnShow() As Boolean
        ' Any failure while asking about the form counts as not showing.
        Try
            Dim Form = FindForm()
            Return IsHandleCreated AndAlso Visible AndAlso Form IsNot Nothing AndAlso Form.Visible AndAlso Form.WindowState <> FormWindowState.Minimized
        Catch Ex As Exception
        End Try
        Return False
    End Function

#Region "Style"

    ''' <summary>Where the stage is on the screen.</summary>
    Private Function StageRect() As Rectangle
        Return Stage.RectangleToScreen(Stage.ClientRectangle)
    End Function

    ''' <summary>Yes if the window is always to be in front.</summary>
    Private Shared Function IsTopmost(hWnd As IntPtr) As Boolean
        Return (GetWindowLongPtr(hWnd, GWL_EXSTYLE).ToInt64 And WS_EX_TOPMOST) <> 0
    End Function

    Private Shared Function PidOf(hWnd As IntPtr) As UInteger
        Dim Pid As UInteger = 0
        GetWindowThreadProcessId(hWnd, Pid)
        Return Pid
    End Function

    ''' <summary>The window to put Claude after, so it is just above the given one.
    ''' HWND_NOTOPMOST if it is not always at top already.</summary>
    Private Function JustAbove(Under As IntPtr) As IntPtr
        Dim Higher = GetWindow(Under, GW_HWNDPREV)
        ' Claude's own window is skipped, so it is placed relative to the window above it.
        If Higher = Window Then Higher = GetWindow(Higher, GW_HWNDPREV)
        ' HWND_NOTOPMOST is returned when nothing is above or the window above is not topmost,
        ' which keeps Claude out of the topmost band.
        If Higher = IntPtr.Zero OrElse Not IsTopmost(Higher) Then Return HWND_NOTOPMOST
        Return Higher
    End Function

#End Region

#Region "Place"

    Private Sub Say(Text As String, Optional Offer As Boolean = False)
        If Says.Text <> Text Then Says.Text = Text
        If Again.Visible <> Offer Then Again.Visible = Offer
    End Sub

    ''' <summary>Asks the form to be as wide as Claude wants.</summary>
    Private Sub Demand(Wide As Integer)
        ' While Away no width is asked, and the same width is never asked twice in a row.
        If Away_ OrElse Wide = Wanting Then Return
        Wanting = Wide
        RaiseEvent WidthWanted(Wide)
    End Sub

    ''' <summary>Puts Claude into the stage. False if that could not be done this time.</summary>
    Private Function Place() As Boolean
        If Released OrElse Window = IntPtr.Zero OrElse Not IsWindow(Window) Then Return False

        If Floating Then
            ' A Claude that was let out stays out until the stage changes size from FloatedAt.
            If Stage.Size = FloatedAt Then Return False
            Floating = False
            Waited = 0
        End If

        '========================
        '= Take Claude in
        '========================

        If Not ViewDock.IsDocked(Window) Then
            'Only while showing, for on a hidden form the stage has no size.
            If Not Settled Then Return False

            'Ask for the width Claude needs at least, and let it out if the stage is still too small.
            Dim Need = LeastSize(Window)
            If Need.Width > 0 Then Demand(Need.Width)
            Dim Room = StageRect()
            ' Each side needs at least 100 pixels even when the least size is unknown. For
            ' example, a least size of 616 by 0 needs room of at least 616 by 100.
            If Room.Width < Math.Max(Need.Width, 100) OrElse Room.Height < Math.Max(Need.Height, 100) Then Return Cramped(Need)

            ' The place is noted before docking moves Claude, and the record is written only after
            ' the dock took. A crash in between leaves no record pointing at an undocked window.
            Remember()
            FindForm()
            Dim Taken = Window
            ' Nothing means busy, slow or failed, and False means ViewDock refused. A nullable
            ' keeps the two apart, so only a real refusal lets Claude out.
            Dim Docked = Careful(Of Boolean?)(Function() ViewDock.Dock(Taken, IntPtr.Zero, Room), Nothing)
            ' Without an answer the dock is tried again on a later Place instead of giving up.
            If Not Docked.HasValue Then Return False
            If Not Docked.Value Then Return LetOut("Claude will not take the size of this place.")

            WriteRecord()
            Waited = 0
            Say("", False)
        End If

        '=========================
        '= Keep what is there

        'A maximized Claude is restored first.
        If IsZoomed(Window) Then ShowWindow(Window, SW_RESTORE)

        Dim Bounds As Rectangle = StageRect(), Have As Rectangle = RectOf(Window)

        'Move it onto the stage again if it has drifted.
        If Not NearTo(Have, Bounds) Then
            Dim Target = Window
            Careful(Function() As Boolean
                        ViewDock.Follow(Target, Bounds, True)
                        Return True
                    End Function, False)
            ' This is read again because Follow may have moved Claude. If Careful gave up, the old
            ' place may still come back.
            Have = RectOf(Window)
        End If

        ' A window at most 2 pixels larger than the stage still counts as fitting.
        If Have.Width > Bounds.Width + 2 OrElse Have.Height > Bounds.Height + 2 OrElse Bounds.Width < 100 OrElse Bounds.Height < 100 Then
            If Settled Then
                If Have.Width > Bounds.Width + 2 Then
                    'Claude is wider than the stage: ask the form for its width.
                    Demand(Have.Width)
                    ' The stage is read again because WidthWanted handlers run before this line
                    ' and may have widened the form.
                    Bounds = StageRect()
                End If
                If Have.Width > Bounds.Width + 2 OrElse Have.Height > Bounds.Height + 2 OrElse Bounds.Width < 100 OrElse Bounds.Height < 100 Then Return Cramped(Have.Size)
            End If
        End If

        Waited = 0
        Return True
    End Function

    ''' <summary>Where the window is on the screen.</summary>
    Private Function RectOf(hWnd As IntPtr) As Rectangle
        Dim Rect As RECT
        GetWindowRect(hWnd, Rect)
        Return New Rectangle(Rect.Left, Rect.Top, Rect.Right - Rect.Left, Rect.Bottom - Rect.Top)
    End Function

    ''' <summary>Yes if the two places are the same give or take a step.</summary>
    Private Shared Function NearTo(A As Rectangle, B As Rectangle) As Boolean
        ' Each edge and each size may differ by up to 2 pixels.
        Return Math.Abs(A.X - B.X) <= 2 AndAlso Math.Abs(A.Y - B.Y) <= 2 AndAlso Math.Abs(A.Width - B.Width) <= 2 AndAlso Math.Abs(A.Height - B.Height) <= 2
    End Function

    ''' <summary>Claude does not fit on the stage.</summary>
    Private Function Cramped(Least As Size) As Boolean
        If Not Settled Then Return False

        'Claude's size may still settle, so it gets a few tries before it is let out, unless it is away.
        If Not Away_ AndAlso Waited < 3 Then
            Waited += 1
            Return False
        End If

        ' For example, a least size of 616 by 0 reads "Claude needs 616 pixels across and there is
        ' not that much room here."
        Return LetOut("Claude needs " & If(Least.Width > 0, Least.Width.ToString, "more") & " pixels across" & If(Least.Height > 0, " and " & Least.Height & " down", "") & " and there is not that much room here.")
    End Function

    ''' <summary>Notes the place and look of Claude before it is taken, so it can be put back.</summary>
    Private Sub Remember()
        If Remembered Then Return
        Remembered = True

        ' A minimized window notes nothing and Original stays empty, so PutBack then only undocks.
        ' Remembered is already set, so this is not tried again until Forget.
        If IsIconic(Window) Then Return
        OriginalStyle = GetWindowLongPtr(Window, GWL_STYLE)
        WasZoomed = IsZoomed(Window)
        ' Claude is restored before its bounds are read, so Original holds the normal place.
        ' WasZoomed brings the maximize back in PutBack.
        If WasZoomed Then ShowWindow(Window, SW_RESTORE)
        Original = RectOf(Window)
    End Sub

    ''' <summary>Puts Claude back to the place and look it had before it was taken.</summary>
    Private Sub PutBack()
        Try
            'Let Claude go from the top band and from the dock.
            SetWindowPos(Window, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
            Dim Freed = Window
            Dim Undocked = Careful(Function() As Boolean
                                       ViewDock.Undock(Freed)
                                       Return True
                                   End Function, False)
            ' Without an answer the record is kept, so a later start can still put Claude back.
            If Not Undocked Then Return
            ClearRecord()

            ' Rectangle.Empty here means nothing was noted.
            If Original = Rectangle.Empty Then Return 'Nothing was noted to put back

            'If the old place is on no screen any more, put it on the main screen.
            Dim Place = Original
            If CheckScreens AndAlso Not OnAScreen(Place) Then
                Dim Area = Screen.PrimaryScreen.WorkingArea
                ' The window is moved 40 pixels in from the main working area and shrunk to fit
                ' with 40 pixels spare on each side. For example, with an area of 1920 by 1040 at
                ' 0,0, an 800 by 1200 window becomes 800 by 960 at 40,40.
                Place = New Rectangle(Area.X + 40, Area.Y + 40, Math.Min(Place.Width, Area.Width - 80), Math.Min(Place.Height, Area.Height - 80))
            End If
            SetWindowPos(Window, IntPtr.Zero, Place.X, Place.Y, Place.Width, Place.Height, SWP_NOACTIVATE Or SWP_NOZORDER Or SWP_FRAMECHANGED)

            ' The maximize comes after the bounds are set, so un-maximizing later returns to
            ' Place.
            If WasZoomed Then ShowWindow(Window, SW_MAXIMIZE)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Yes if the place shows on one of the screens that exist now.</summary>
    Private Shared Function OnAScreen(Where As Rectangle) As Boolean
        For Each Shown In Screen.AllScreens
            ' Only a band 40 pixels high at the top of the place is tested. It must share at least
            ' 100 by 20 pixels with some working area.
            Dim Common = Rectangle.Intersect(New Rectangle(Where.X, Where.Y, Where.Width, 40), Shown.WorkingArea)
            If Common.Width >= 100 AndAlso Common.Height >= 20 Then Return True
        Next
        Return False
    End Function

    ''' <summary>Writes down what the Minder took from Claude.</summary>
    Private Sub WriteRecord()
        Try
            ' Nothing is written when no place was noted, so Mend never gets a record without
            ' Rect.
            If Original = Nothing Then Return
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Record))
            ' The record has four Key=value lines, such as "Rect=100,50,800,600" and "Zoomed=1",
            ' which Mend reads back.
            IO.File.WriteAllLines(Record, {"Window=" & Window.ToInt64, "Style=" & OriginalStyle.ToInt64, "Rect=" & Original.X & "," & Original.Y & "," & Original.Width & "," & Original.Height, "Zoomed=" & If(WasZoomed, 1, 0)})
        Catch Ex As Exception
        End Try
    End Sub

    Private Shared Sub ClearRecord()
        Try
            If IO.File.Exists(Record) Then IO.File.Delete(Record)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Puts Claude back as noted when an earlier run took it and could not give it back.</summary>
    Private Sub Mend(Found As IntPtr)
        Try
            If IO.File.Exists(Record) = False Then Return

            Dim Lines As New Dictionary(Of String, String)
            For Each Line In IO.File.ReadAllLines(Record)
                Dim Bar = Line.IndexOf("="c)
                ' Lines without a key before "=" are skipped, and a repeated key keeps its last
                ' value.
                If Bar > 0 Then Lines(Line.Substring(0, Bar)) = Line.Substring(Bar + 1)
            Next
            ' The record is deleted before it is used, so a record that throws below is not tried
            ' again on every start.
            ClearRecord()

            If ViewDock.IsDocked(Found) Then Return
            ' A handle noted in an earlier run may now belong to another window. Only an exact
            ' match is put back.
            If Lines.ContainsKey("Window") = False OrElse Lines("Window") <> Found.ToInt64.ToString Then Return

            ' A missing Rect, Style or Zoomed line throws, and the Catch below stops the mend
            ' there.
            Dim Place = Lines("Rect").Split(","c)
            Dim Style = Long.Parse(Lines("Style"))

            ' This is asynchronous so a hung Claude can't block this thread.
            SetWindowPos(Found, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE Or SWP_ASYNCWINDOWPOS)
            Careful(Function() As Boolean
                        SetWindowLongPtr(Found, GWL_STYLE, New IntPtr(Style))
                        Return True
                    End Function, False)
            SetWindowPos(Found, IntPtr.Zero, Integer.Parse(Place(0)), Integer.Parse(Place(1)), Integer.Parse(Place(2)), Integer.Parse(Place(3)), SWP_NOACTIVATE Or SWP_NOZORDER Or SWP_FRAMECHANGED)
            If Lines("Zoomed") = "1" Then ShowWindow(Found, SW_MAXIMIZE)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Forgets the noted place and look of Claude.</summary>
    Private Sub Forget()
        Remembered = False
        Original = Nothing
        OriginalStyle = IntPtr.Zero
        WasZoomed = False
    End Sub

#End Region

#Region "Launch"

    ''' <summary>Looks for a running Claude.</summary>
    Private Shared Function FindClaude() As IntPtr
        Return WindowWatch.Existing(ClaudeProcess, ClaudeClass, 300)
    End Function

    ''' <summary>Why Claude could not be started the last time.</summary>
    Private Shared StartFailure As String = ""

    ''' <summary>Starts Claude from its package.</summary>
    Private Shared Function StartClaude() As Boolean
        Dim Win32 As Integer
        'Start it by its app id first, and outside shell mode through the shell as well.
        If PackagedApps.Start(ClaudeAppId, Win32) Then
            StartFailure = ""
            Return True
        Else
            ' The code is shown as eight hex digits, so 5 reads "0x00000005".
            StartFailure = "Windows would not start it (0x" & Win32.ToString("X8") & ")."
            If ShellDetection.IsShellMode = False Then
                Try
                    Process.Start(New ProcessStartInfo(ClaudeApp) With {.UseShellExecute = True})
                    StartFailure = ""
                    Return True
                Catch Ex As Exception
                    StartFailure = Ex.Message
                    Return False
                End Try
            End If
            Return False
        End If
    End Function

#End Region

#Region "Window"

    ''' <summary>Looks for Claude anew, and starts it when none is running.</summary>
    Private Async Sub Seek()
        Launching = True
        Try
            Say("Looking for Claude...")
            'Looking may take long, so it is done in the background.
            Dim Finder = Find
            Dim Found = Await Task.Run(Function() Finder())
            ' Release or disposal may have happened during the await, so nothing more is done to
            ' Claude then.
            If Released OrElse IsDisposed Then Return

            ' NoStart holds for one seek only and is cleared here.
            If Found = IntPtr.Zero AndAlso NoStart Then
                'Claude was closed: do not start another one.
                NoStart = False
                Tried = True
                Say("Claude was closed.", True)
                Return
            End If

            'Not found: start it and wait for its window.
            If Found = IntPtr.Zero Then
                Dim Starter = Start
                If Await Task.Run(Function() Starter()) = False Then
                    Tried = True
                    Say("Claude could not be started. " & StartFailure)
                    Return
                End If
                Say("Starting Claude...")
                ' This local hides the field of the same name. The field's count of fit tries is
                ' untouched while waiting for the start.
                Dim Waited As Integer = 0
                ' The window is polled every 300 ms until Patience runs out. For example, Patience
                ' 15000 allows up to 50 looks.
                Do While Found = IntPtr.Zero AndAlso Waited < Patience AndAlso Not IsDisposed AndAlso Not Released
                    Await Task.Delay(300)
                    Waited += 300
                    Found = Await Task.Run(Function() Finder())
                Loop
            End If

            Tried = True
            NoStart = False
            If Released OrElse IsDisposed Then Return
            If Found = IntPtr.Zero Then
                Say("Claude did not open.", True)
                Return
            End If

            'Put back what an earlier run may have left taken.
            Mend(Found)
            Window = Found
            Say("")
            Place()
        Catch Ex As Exception
            Tried = True
            Say("Claude did not open.", True)
        Finally
            Launching = False
        End Try
    End Sub

#End Region

    Private Structure MINMAXINFO
        Public Reserved As POINT
        Public MaxSize As POINT
        Public MaxPosition As POINT
        Public MinTrack As POINT
        Public MaxTrack As POINT
    End Structure

    Private Structure POINT
        Public X As Integer
        Public Y As Integer
    End Structure

    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

End Class
