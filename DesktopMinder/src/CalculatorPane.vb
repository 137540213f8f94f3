Imports System.Runtime.InteropServices

'''<summary>Shows Windows Calculator inside Calendar's Calculator view.</summary>
Partial Friend NotInheritable Class CalculatorPane
    Inherits Panel

    ''' <summary>
    ''' ShowWindow commands passed as Cmd: 0 hides a window, 4 shows it without taking focus.
    ''' </summary>
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNOACTIVATE As Integer = 4

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, Cmd As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef Rect As RECT) As Boolean
    End Function

    Private ReadOnly Says As Label
    Private ReadOnly Widen As Action(Of Integer)
    Private WithEvents Following As Timer
    Private Window As IntPtr
    Private Launching As Boolean
    Private Gave As Boolean
    Private FrameWasInFront As Boolean

    '''<summary>Makes the pane; Widen is asked for a wider view when Calculator does not fit.</summary>
    Public Sub New(Widen As Action(Of Integer))
        Me.Widen = Widen
        Says = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                               .ForeColor = SystemColors.GrayText, .Text = "Starting Calculator..."}
        Controls.Add(Says)
        Following = New Timer With {.Interval = 250}
        Following.Start()
    End Sub

    '''<summary>
    ''' Starts Calculator once the view shows, keeps its window over the pane, and hides it while
    ''' the view is out of sight.
    '''</summary>
    Private Sub Following_Tick(sender As Object, e As EventArgs) Handles Following.Tick
        Try
            Dim Showing As Boolean = OnShow()
            If Window <> IntPtr.Zero AndAlso Not IsWindow(Window) Then
                ' Calculator was closed: it is forgotten and not started again on its own.
                ViewDock.Undock(Window)
                Window = IntPtr.Zero
                Gave = True
                Says.Text = "Calculator was closed."
            End If
            If Window = IntPtr.Zero Then
                If Showing AndAlso Not Launching AndAlso Not Gave Then Launch()
                Return
            End If
            If Showing <> FrameWasInFront Then ShowWindow(Window, If(Showing, SW_SHOWNOACTIVATE, SW_HIDE))
            FrameWasInFront = Showing
            If Showing Then Place()
        Catch
            ' A window that cannot be reached this tick may be on the next.
        End Try
    End Sub

    '''<summary>Gives Calculator's window back to the desktop, still running.</summary>
    Public Sub Release()
        Following.Stop()
        If Window = IntPtr.Zero Then Return
        Try
            ViewDock.Undock(Window)
            If Not IsWindowVisible(Window) Then ShowWindow(Window, SW_SHOWNOACTIVATE)
        Catch
        End Try
        Window = IntPtr.Zero
    End Sub

    '''<summary>True when the view can embed the window now.</summary>
    Private Function OnShow() As Boolean
        Try
            Dim F As Form = FindForm()
            ' Embedding needs a created handle, a visible pane of at least 100 by 100, and a
            ' visible form that is not minimised. Any exception counts as "not now".
            Return IsHandleCreated AndAlso
               Visible AndAlso Width >= 100 AndAlso Height >= 100 AndAlso F IsNot Nothing AndAlso
               F.Visible AndAlso F.WindowState <> FormWindowState.Minimized
        Catch
            Return False
        End Try
    End Function

    '''<summary>Attach or reposition the embedded window when the view shows it.</summary>
    Private Sub Place()
        ' The user can close Calculator at any time, so a stale handle is dropped here rather
        ' than docked.
        If Window = IntPtr.Zero OrElse Not IsWindow(Window) Then Return

        Dim R As Rectangle = RectangleToScreen(ClientRectangle)
        If Not ViewDock.IsDocked(Window) Then
            ' When docking fails, the owner is asked to widen by the window's width plus the
            ' pane's border plus a 24 margin. For example, 340 + (304 - 300) + 24 = 368.
            If Not ViewDock.Dock(Window, If(FindForm() Is Nothing, IntPtr.Zero, FindForm().Handle), R) Then
                Widen?.Invoke(Wanted() + Math.Max(0, Width - R.Width) + 24)
                Return
            End If
        End If
        Dim Real As RECT, Wide As Integer
        GetWindowRect(Window, Real)
        Wide = Real.Right - Real.Left
        ' Up to 8 pixels of overhang is tolerated, so small frame differences do not cause
        ' repeated widening. A 380-wide window in a 360-wide pane asks for 404.
        If Wide > R.Width + 8 Then
            Widen?.Invoke(Wide + 24)
            Return
        End If

        ViewDock.Follow(Window, R, False)
    End Sub

    ''' <summary>
    ''' At least 340. If GetWindowRect fails, Real stays zero and 340 is used.
    ''' </summary>
    Private Function Wanted() As Integer
        Try
            Dim Real As RECT
            GetWindowRect(Window, Real)
            Return Math.Max(Real.Right - Real.Left, 340)
        Catch
            Return 340
        End Try
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The timer is stopped before disposal so no tick runs against a disposed pane.
            Following.Stop()
            Following.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '''<summary>Start Calculator and embed its top-level window.</summary>
    '''<remarks>
    ''' The packaged Calculator app is started first; when that fails and this
    ''' program is the shell, the pane reports it. Otherwise calc.exe is started
    ''' as a fallback and the newly arrived window is docked.
    '''</remarks>
    Private Async Sub Launch()
        ' Launching covers the whole attempt and is cleared in Finally, even on failure.
        Launching = True
        Try
            ' The snapshot and time are taken before starting, so Arrival can tell the new
            ' window from ones already open.
            Dim Seen = WindowWatch.Snapshot()
            Dim Since = Date.Now
            Dim Result = Await PackagedApps.StartAsync("Microsoft.WindowsCalculator_8wekyb3d8bbwe!App")
            ' The await can finish after the pane has been disposed. Its label must not be
            ' touched then.
            If IsDisposed Then Return
            ' Item1 reports success. Item2 is shown as an 8-digit hex code.
            If Not Result.Item1 AndAlso ShellDetection.IsShellMode() Then
                Gave = True
                Says.Text = "Calculator will not start without Explorer, and Desktop Minder is the shell (0x" & Result.Item2.ToString("X8") & ")."
                Return
            End If
            If Not Result.Item1 Then Process.Start(New ProcessStartInfo("calc.exe") With {.UseShellExecute = True, .WindowStyle = ProcessWindowStyle.Minimized})

            ' Given no window within 6000, Arrival returns zero.
            Dim Arrived As IntPtr = Await WindowWatch.Arrival(Seen, Since, 6000, False)
            If IsDisposed Then Return
            If Arrived = IntPtr.Zero Then
                Gave = True
                Says.Text = "Calculator did not open."
                Return
            End If
            Window = Arrived
            Gave = False
            Place()

        Catch
            Gave = True
            Says.Text = "Calculator did not open."
        Finally
            Launching = False
        End Try
    End Sub

End Class
