Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Finding windows by ownership and classes rather than titles, z order only, different
''' processes, most windows have a class and a size
''' </summary>
Partial Public NotInheritable Class WindowWatch

    ''' <summary>Asks GetWindow for the owner of a window</summary>
    Private Const GW_OWNER As UInteger = 4
    ''' <summary>
    ''' Posting this asks the window to close the same way its own close button does, so it can
    ''' still refuse or prompt first.
    ''' </summary>
    Private Const WM_CLOSE As UInteger = 16

    ''' <summary>The stub frame hosting every Store app, its child is the window that matters</summary>
    Public Const PackagedFrame As String = "ApplicationFrameWindow"
    ''' <summary>
    ''' The class of the window inside that frame.
    ''' </summary>
    Public Const PackagedInside As String = "Windows.UI.Core.CoreWindow"

    ''' <summary>
    ''' Used only on a minimized window, so a window already on screen keeps its size and
    ''' position.
    ''' </summary>
    Private Const SW_RESTORE As Integer = 9
    Private Declare Unicode Function GetClassName Lib "user32.dll" (hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
    Private Declare Unicode Function GetWindowTextLength Lib "user32.dll" (hWnd As IntPtr) As Integer
    Private Declare Unicode Function PostMessage Lib "user32.dll" (hWnd As IntPtr, Msg As UInteger, wParam As IntPtr, lParam As IntPtr) As Boolean
    ''' <summary>The top level ancestor of a window, a child inside it maps back to the frame that holds it</summary>
    Private Const GA_ROOT As UInteger = 2
    ''' <summary>EnumWindows is one contiguous walk over the top level windows in z order, the order every primitive here leans on</summary>
    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    ''' <summary>
    ''' The callback runs synchronously during the call, so a lambda that captures locals is
    ''' enough and needs no pinning. Returning False stops the walk early.
    ''' </summary>
    Private Declare Function EnumWindows Lib "user32.dll" (lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    Private Declare Function IsWindowVisible Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Private Declare Function GetWindow Lib "user32.dll" (hWnd As IntPtr, uCmd As UInteger) As IntPtr
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Private Declare Function BringWindowToTop Lib "user32.dll" (hWnd As IntPtr) As Boolean
    ''' <summary>Restoring is what reopens a window the user sent to the taskbar, merely raising would not</summary>
    Private Declare Function ShowWindow Lib "user32.dll" (hWnd As IntPtr, Cmd As Integer) As Boolean
    ''' <summary>The window the user is working in at this moment, which may be a child inside a top level window</summary>
    Private Declare Function GetForegroundWindow Lib "user32.dll" () As IntPtr
    Private Declare Function GetAncestor Lib "user32.dll" (hWnd As IntPtr, Flags As UInteger) As IntPtr
    ''' <summary>Setting this index on a top level window changes its owner</summary>
    Private Const GWLP_HWNDPARENT As Integer = -8
    Private Const GWL_STYLE As Integer = -16
    Private Const WS_CHILD As Integer = &H40000000
    ''' <summary>
    ''' The pointer-sized form, so a full window handle fits in the owner slot.
    ''' </summary>
    Private Declare Function SetWindowLongPtr Lib "user32.dll" Alias "SetWindowLongPtrW" (hWnd As IntPtr, Index As Integer, NewValue As IntPtr) As IntPtr
    ''' <summary>Reading the style tells a child control from a top level window</summary>
    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongW" (hWnd As IntPtr, Index As Integer) As Integer
    ''' <summary>
    ''' Field order must match the native RECT, since GetWindowRect fills it in place.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
    Private Declare Function GetWindowRect Lib "user32.dll" (hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    Private Declare Function IsIconic Lib "user32.dll" (hWnd As IntPtr) As Boolean

    'Only shared members, nothing outside ever creates an instance
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every top level window handle worth reaching for right now
    ''' </summary>
    Public Shared Function Snapshot() As HashSet(Of IntPtr)
        ' Counts decides which windows are kept. A failure during the walk is swallowed, so
        ' the set may be partial or empty, never Nothing.
        Dim Everything As New HashSet(Of IntPtr)
        Try
            EnumWindows(Function(hWnd As IntPtr, lParam As IntPtr) As Boolean
                            If Counts(hWnd) Then Everything.Add(hWnd)
                            Return True
                        End Function, IntPtr.Zero)
        Catch ex As Exception
        End Try
        Return Everything
    End Function

    ''' <summary>
    ''' Whether a window is worth reaching for: shown, top level with no owner, not this program's
    ''' own, and titled
    ''' </summary>
    Private Shared Function Counts(hWnd As IntPtr) As Boolean
        Try
            If hWnd = IntPtr.Zero OrElse Not IsWindowVisible(hWnd) Then Return False
            If GetWindow(hWnd, GW_OWNER) <> IntPtr.Zero OrElse IsOurs(hWnd) Then Return False
            ' An untitled window is a tool or a helper, never the program itself.
            Return GetWindowTextLength(hWnd) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Whether a window belongs to this very process</summary>
    Private Shared Function IsOurs(hWnd As IntPtr) As Boolean
        Dim Pid As UInteger = 0
        GetWindowThreadProcessId(hWnd, Pid)
        ' A Pid of 0 means the handle no longer names a live window.
        Return Pid <> 0 AndAlso CInt(Pid) = Process.GetCurrentProcess().Id
    End Function

    ''' <summary>
    ''' The process that owns a window
    ''' </summary>
    Public Shared Function OwnerOf(hWnd As IntPtr) As Process
        Try
            Dim Pid As UInteger = 0
            GetWindowThreadProcessId(hWnd, Pid)
            ' This process is reported as no owner at all, so callers never act on their own
            ' windows. The caller owns the returned Process and should dispose it.
            If Pid = 0 OrElse CInt(Pid) = Process.GetCurrentProcess().Id Then Return Nothing
            Return Process.GetProcessById(CInt(Pid))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Shows and raises a window, restoring it first when it has been minimized to the taskbar</summary>
    Public Shared Sub Raise(hWnd As IntPtr)
        If hWnd = IntPtr.Zero Then Return
        Try
            ' Restore comes before raising, because raising a minimized window leaves it on
            ' the taskbar.
            If IsIconic(hWnd) Then ShowWindow(hWnd, SW_RESTORE)
            BringWindowToTop(hWnd)
            ' Windows may refuse the foreground change to a background process, and
            ' BringWindowToTop has already raised the window in z order either way.
            SetForegroundWindow(hWnd)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>A happily running old copy of the very program never counts, a fresh launch does</summary>
    Private Shared Function Fresh(hWnd As IntPtr, Since As DateTime) As Boolean
        Dim Pid As UInteger = 0
        GetWindowThreadProcessId(hWnd, Pid)
        If Pid = 0 Then Return False
        Try
            Using Created As Process = Process.GetProcessById(CInt(Pid))
                ' Two seconds of slack let a process started just before Since was taken still
                ' count. With Since at 100 s, a start at 98.5 s counts and one at 97.9 s does
                ' not.
                Return Created.StartTime >= Since.AddSeconds(-2)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A real top level window, not a child control and its own root
    ''' </summary>
    Public Shared Function IsTopLevel(hWnd As IntPtr) As Boolean
        Try
            If hWnd = IntPtr.Zero Then Return False
            ' A child control can have a root that looks like itself, so the style check comes
            ' first.
            If (GetWindowLong(hWnd, GWL_STYLE) And WS_CHILD) <> 0 Then Return False
            Return GetAncestor(hWnd, GA_ROOT) = hWnd
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Docks a window to another by making that one its owner, so it stays stacked above it</summary>
    Public Shared Sub KeepAbove(Above As IntPtr, Owner As IntPtr)
        ' A window cannot own itself, and a zero handle would clear the owner rather than set
        ' one.
        If Above = IntPtr.Zero OrElse Owner = IntPtr.Zero OrElse Above = Owner Then Return
        ' On a child window this index changes the parent rather than the owner, so only top
        ' level windows are touched.
        If Not IsTopLevel(Above) Then Return
        Try
            SetWindowLongPtr(Above, GWLP_HWNDPARENT, Owner)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The main top level window of a process identified by name and window class, the largest
    ''' one of at least the given size, a minimized one counting as the smallest
    ''' </summary>
    Public Shared Function Existing(ProcessName As String, WindowClass As String, Optional Least As Integer = 300) As IntPtr
        Dim Found As IntPtr = IntPtr.Zero
        ' Starting below 1 lets even a minimized match win when it is the only one.
        Dim BestArea As Long = -1
        Try
            EnumWindows(Function(hWnd As IntPtr, lParam As IntPtr) As Boolean
                            Try
                                If Counts(hWnd) AndAlso ClassOf(hWnd) = WindowClass Then
                                    ' A minimized window has a meaningless rect, so it skips
                                    ' the size test and gets area 1. Any visible match, for
                                    ' example 800 by 600 giving 480000, beats it.
                                    Dim Area As Long = 1
                                    If Not IsIconic(hWnd) Then
                                        Dim R As RECT
                                        ' Returning True skips this window and carries on with
                                        ' the walk.
                                        If Not GetWindowRect(hWnd, R) Then Return True
                                        Dim Width As Integer = R.Right - R.Left
                                        Dim Height As Integer = R.Bottom - R.Top
                                        ' Both sides must reach Least. With the default 300, a
                                        ' 1200 by 200 strip is passed over.
                                        If Width < Least OrElse Height < Least Then Return True
                                        ' Widened before multiplying so a large area cannot
                                        ' overflow Integer.
                                        Area = CLng(Width) * Height
                                    End If
                                    ' The cheap area test runs before the process lookup.
                                    ' Because the test is strict, the first window in z order
                                    ' wins a tie.
                                    If Area > BestArea Then
                                        ' The comparison is case sensitive and against the
                                        ' name without its extension.
                                        If ProcessOf(hWnd) = ProcessName Then
                                            Found = hWnd
                                            BestArea = Area
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            Return True
                        End Function, IntPtr.Zero)
        Catch ex As Exception
        End Try
        Return Found
    End Function

    ''' <summary>
    ''' The name of the process a window belongs to, empty when it cannot be found
    ''' </summary>
    Private Shared Function ProcessOf(hWnd As IntPtr) As String
        Try
            Dim Pid As UInteger = 0
            GetWindowThreadProcessId(hWnd, Pid)
            If Pid = 0 Then Return ""
            Using Owner As Process = Process.GetProcessById(CInt(Pid))
                Return Owner.ProcessName
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The class name of a window, taken live and never cached, empty when it cannot be read
    ''' </summary>
    Public Shared Function ClassOf(hWnd As IntPtr) As String
        Try
            ' Window class names are at most 256 characters, so this buffer never truncates
            ' one.
            Dim Name As New StringBuilder(256)
            If GetClassName(hWnd, Name, Name.Capacity) = 0 Then Return ""
            Return Name.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Closing a window politely, the very message its close button sends</summary>
    Public Shared Sub Close(hWnd As IntPtr)
        If hWnd = IntPtr.Zero Then Return
        Try
            ' PostMessage returns at once and does not wait for the window to go away.
            PostMessage(hWnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The first window that was not there before, waiting up to Patience milliseconds for it to load in
    ''' 
    ''' Unless Yielding, a window of a process started before Since belongs to somebody
    ''' else entirely which was running at the same time, and is passed over
    ''' </summary>
    Public Shared Async Function Arrival(Before As HashSet(Of IntPtr), Since As DateTime, Optional Patience As Integer = 6000, Optional Yielding As Boolean = False) As Task(Of IntPtr)
        ' The first scan happens before any wait, so a window that is already there returns
        ' immediately. Patience 6000 allows up to 31 scans, and Patience 0 allows exactly one.
        Dim Waited As Integer = 0
        Do
            For Each hWnd In Snapshot()
                ' Snapshot follows z order, so the topmost new window wins when several appear
                ' together.
                If Not Before.Contains(hWnd) AndAlso (Yielding OrElse Fresh(hWnd, Since)) Then Return hWnd
            Next
            If Waited >= Patience Then Return IntPtr.Zero
            Await Task.Delay(200)
            Waited += 200
        Loop
    End Function

    ''' <summary>
    ''' The first top level window of another process that takes the foreground
    ''' within Patience milliseconds
    ''' </summary>
    Public Shared Async Function ForegroundArrival(Optional Patience As Integer = 4000) As Task(Of IntPtr)
        Dim Waited As Integer = 0
        ' The wait comes before the first look. Patience 4000 gives 20 looks, and a Patience
        ' of 0 or below returns zero without looking.
        Do While Waited < Patience
            Await Task.Delay(200)
            Waited += 200
            Try
                ' The foreground can be a child inside another window, and the root maps it
                ' back to the top level window.
                Dim Raised As IntPtr = GetAncestor(GetForegroundWindow(), GA_ROOT)
                If Raised <> IntPtr.Zero AndAlso Counts(Raised) Then
                    Dim Pid As UInteger = 0
                    GetWindowThreadProcessId(Raised, Pid)
                    If Pid <> 0 AndAlso CInt(Pid) <> Process.GetCurrentProcess().Id Then Return Raised
                End If
            Catch ex As Exception
            End Try
        Loop
        Return IntPtr.Zero
    End Function

End Class
