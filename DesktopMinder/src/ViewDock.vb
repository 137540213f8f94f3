' Holds running program windows in place in one of two ways. Parent makes a window a borderless
' child of a control, and Fit resizes it to that control's client area. Dock strips the frame,
' gives the window an owner and lays it over a screen rectangle, and Follow keeps it on that
' rectangle. Both paths record the window's earlier style and owner in one shared table keyed by
' handle, which Undock and UndockAll use to give them back. A handle enters the table once, so
' later Parent or Dock calls for it return early, and Fit and Follow drop entries whose window no
' longer exists.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Holds a running program on screen - parents its real window into a control
''' area, the way a program window is held inside a container. The window keeps
''' running the whole time, so it is the live window that is placed, not a
''' captured picture of it.
''' </summary>
Public NotInheritable Class ViewDock

    ''' <summary>
    ''' Every member is shared, and the private constructor keeps any instance from being made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sequential layout and field order match the native RECT, so it can be passed by reference to
    ''' user32.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure POINT
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Length must hold the marshalled size before SetWindowPlacement, as Follow sets it; fields
    ''' left unset stay zero.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WINDOWPLACEMENT
        Public Length As Integer
        Public Flags As Integer
        Public ShowCmd As Integer
        Public MinPosition As POINT
        Public MaxPosition As POINT
        Public NormalPosition As RECT
    End Structure

    ''' <summary>
    ''' The pointer-sized forms read and write the whole value, so the saved style and owner handle
    ''' come back unchanged when restored.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowLongPtrW")>
    Private Shared Function GetWindowLongPtr(hWnd As IntPtr, Index As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLongPtrW")>
    Private Shared Function SetWindowLongPtr(hWnd As IntPtr, Index As Integer, NewValue As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, After As IntPtr, X As Integer,
                                         Y As Integer, W As Integer, H As Integer, Flags As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef Rect As RECT) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="IsWindow")>
    Private Shared Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="IsIconic")>
    Private Shared Function IsIconic(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetParent")>
    Private Shared Function SetParent(hWndChild As IntPtr, hWndNewParent As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Private Shared Function ShowWindow(hWnd As IntPtr, Cmd As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Writes at most Count characters of the class name into Name; the return value is not used
    ''' here.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Unicode)>
    Private Shared Function GetClassName(hWnd As IntPtr, Name As System.Text.StringBuilder,
                                         Count As Integer) As Integer
    End Function

    ' The window's class name tells whether the program owns its window itself
    ' or is hosted by a frame. A self-contained window tucks into a panel; a
    ' packaged app carries its host frame with it and stays outside. The class
    ' named ApplicationFrameWindow is that frame.

    Public Shared Function IsPackaged(hWnd As IntPtr) As Boolean
        ' The buffer holds 64 characters, and an exception counts as not packaged, so Parent goes
        ' ahead with the window.
        Try
            Dim Name As New System.Text.StringBuilder(64)
            GetClassName(hWnd, Name, Name.Capacity)
            Return Name.ToString() = "ApplicationFrameWindow"
        Catch ex As Exception
            Debug.WriteLine(ex)
            Return False
        End Try
    End Function

    Private Shared ReadOnly HWND_TOP As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Style masks are Long so they combine with the ToInt64 value of the style under Option
    ''' Strict.
    ''' </summary>
    Private Const WS_CHILD As Long = &H40000000L
    Private Const WS_POPUP As Long = &H80000000L
    Private Const GWL_STYLE As Integer = -16
    Private Const GWLP_HWNDPARENT As Integer = -8
    Private Const WS_CAPTION As Long = &HC00000
    Private Const WS_THICKFRAME As Long = &H40000
    Private Const WS_MINIMIZEBOX As Long = &H20000
    Private Const WS_MAXIMIZEBOX As Long = &H10000
    Private Const WS_SYSMENU As Long = &H80000
    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_NOSIZE As UInteger = &H1
    Private Const SWP_NOZORDER As UInteger = &H4
    Private Const SWP_NOACTIVATE As UInteger = &H10
    Private Const SWP_FRAMECHANGED As UInteger = &H20
    Private Const SWP_NOOWNERZORDER As UInteger = &H200
    Private Const SW_RESTORE As Integer = 9
    Private Const SW_SHOW As Integer = 5
    Private Const SW_SHOWNORMAL As Integer = 1

    <DllImport("user32.dll", EntryPoint:="SetWindowPlacement")>
    Private Shared Function SetWindowPlacement(hWnd As IntPtr, ByRef Placement As WINDOWPLACEMENT) As Boolean
    End Function

    ''' <summary>
    ''' Holds what is remembered about one held window. Style and Owner are the values from before
    ''' the change, kept for Undock. Placed is the last rectangle set, which lets Fit and Follow
    ''' skip unchanged sizes. Parented is true when Parent made it a child and false when Dock only
    ''' gave it an owner.
    ''' </summary>
    Private NotInheritable Class Docked
        Public Handle As IntPtr
        Public Style As IntPtr
        Public Owner As IntPtr
        Public Placed As Rectangle
        Public Parented As Boolean = False
    End Class

    ''' <summary>
    ''' Shared by every method here; an entry lives from a successful Parent or Dock until Undock,
    ''' or until Fit or Follow find the window gone.
    ''' </summary>
    Private Shared ReadOnly Held As New Dictionary(Of IntPtr, Docked)

    ''' <summary>Pull a program window into the control area and hold it there until it is undocked.</summary>
    Public Shared Function Parent(hWnd As IntPtr, Panel As Control) As Boolean
        ' SetParent needs the panel's handle, so a missing window, a disposed panel or a panel
        ' without a handle returns False with nothing changed.
        If hWnd = IntPtr.Zero OrElse Not IsWindow(hWnd) OrElse Panel Is Nothing OrElse
           Panel.IsDisposed OrElse Not Panel.IsHandleCreated Then Return False
        If IsPackaged(hWnd) Then Return False
        Try
            Dim H As Docked = Nothing
            ' An already held window is not parented again. The result reports whether it was
            ' parented, so a window held by Dock gives False here and stays docked.
            If Held.TryGetValue(hWnd, H) Then Return H.Parented
            ' Style and owner are read before any change so that Undock can put back the original
            ' values.
            H = New Docked With {.Handle = hWnd, .Style = GetWindowLongPtr(hWnd, GWL_STYLE),
                                   .Owner = GetWindowLongPtr(hWnd, GWLP_HWNDPARENT), .Parented = True}
            If IsIconic(hWnd) Then ShowWindow(hWnd, SW_RESTORE)
            ' Clears the caption, frame, box, system-menu and popup bits and sets WS_CHILD, since
            ' a window cannot be both a child and a popup.
            Dim S As Long = (H.Style.ToInt64() And Not (WS_CAPTION Or WS_THICKFRAME Or
                             WS_MINIMIZEBOX Or WS_MAXIMIZEBOX Or WS_SYSMENU Or WS_POPUP)) Or WS_CHILD
            SetWindowLongPtr(hWnd, GWL_STYLE, New IntPtr(S))
            ' On failure the saved style is written back and nothing is recorded, so the window
            ' keeps its old style and stays top-level.
            If SetParent(hWnd, Panel.Handle) = IntPtr.Zero Then
                SetWindowLongPtr(hWnd, GWL_STYLE, H.Style)
                Return False
            End If
            ' The window is recorded only once it has a parent, so IsDocked and Undock see only
            ' windows that were changed.
            Held(hWnd) = H
            Dim Rect As Rectangle = Panel.ClientRectangle
            ' 0,0 is relative to the panel now that it is the parent, and SWP_FRAMECHANGED makes
            ' the new style take effect. A panel whose client area is 800 by 600 gets a window
            ' covering 0,0 to 800,600.
            SetWindowPos(hWnd, IntPtr.Zero, 0, 0, Rect.Width, Rect.Height, SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_FRAMECHANGED)
            ShowWindow(hWnd, SW_SHOW)
            H.Placed = Rect
            Return True
        Catch ex As Exception
            Debug.WriteLine(ex)
            Return False
        End Try
    End Function


    Public Shared Function IsParented(hWnd As IntPtr) As Boolean
        Dim H As Docked = Nothing
        Return Held.TryGetValue(hWnd, H) AndAlso H.Parented
    End Function


    ''' <summary>
    ''' Meant to be called when the panel may have resized. It does nothing for unknown windows, for
    ''' windows held only by Dock, or for an unusable panel.
    ''' </summary>
    Public Shared Sub Fit(hWnd As IntPtr, Panel As Control)
        Dim H As Docked = Nothing
        If Held.TryGetValue(hWnd, H) AndAlso H.Parented AndAlso
         Panel IsNot Nothing AndAlso Not Panel.IsDisposed AndAlso Panel.IsHandleCreated Then
            If Not IsWindow(hWnd) Then
                Held.Remove(hWnd) ' The window is gone, so forget it
                Return
            End If
            Dim Rect As Rectangle = Panel.ClientRectangle
            ' Compares with the last placement so that repeated calls without a size change make
            ' no native call. Placed changes only if SetWindowPos does not throw.
            If H.Placed <> Rect Then
                Try
                    SetWindowPos(hWnd, IntPtr.Zero, 0, 0, Rect.Width, Rect.Height, SWP_NOZORDER Or SWP_NOACTIVATE)
                    H.Placed = Rect
                Catch ex As Exception
                    Debug.WriteLine(ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' True for any held window, whether Parent or Dock took it.
    ''' </summary>
    Public Shared Function IsDocked(hWnd As IntPtr) As Boolean
        Return Held.ContainsKey(hWnd)
    End Function

    ''' <summary>
    ''' Holds a program window over an area of the screen without parenting it: the frame is
    ''' stripped, the window is owned by Owner so it stays above it, and it is placed over Area (screen
    ''' coordinates). Follow keeps it there, and Undock gives back its style and owner.
    ''' </summary>
    Public Shared Function Dock(hWnd As IntPtr, Owner As IntPtr, Area As Rectangle) As Boolean
        If hWnd = IntPtr.Zero Then Return False
        Try
            If Not IsWindow(hWnd) Then Return False
            ' Unlike Parent, the early return below reports True for any held window, including
            ' one that Parent made a child.
            Dim H As Docked = Nothing
            ' A window already held keeps the style and owner it had before it was first docked.
            If Held.TryGetValue(hWnd, H) Then Return True
            H = New Docked With {.Handle = hWnd, .Style = GetWindowLongPtr(hWnd, GWL_STYLE),
                                   .Owner = GetWindowLongPtr(hWnd, GWLP_HWNDPARENT), .Parented = False}
            If IsIconic(hWnd) Then ShowWindow(hWnd, SW_RESTORE)
            ' Only the frame bits are cleared. The window stays top-level, unlike under Parent,
            ' which also clears WS_POPUP and sets WS_CHILD.
            Dim S As Long = H.Style.ToInt64() And Not (WS_CAPTION Or WS_THICKFRAME Or WS_MINIMIZEBOX Or WS_MAXIMIZEBOX Or WS_SYSMENU)
            SetWindowLongPtr(hWnd, GWL_STYLE, New IntPtr(S))
            ' On a top-level window this index sets the owner, which keeps the window above Owner
            ' in the stacking order.
            SetWindowLongPtr(hWnd, GWLP_HWNDPARENT, Owner)
            Held(hWnd) = H
            ' Area is in screen coordinates because the window has no parent. SWP_NOOWNERZORDER
            ' raises this window without moving its owner, and SWP_FRAMECHANGED applies the
            ' stripped frame.
            SetWindowPos(hWnd, HWND_TOP, Area.X, Area.Y, Area.Width, Area.Height, SWP_NOACTIVATE Or SWP_NOOWNERZORDER Or SWP_FRAMECHANGED)
            ShowWindow(hWnd, SW_SHOW)
            H.Placed = Area
            Return True
        Catch ex As Exception
            Debug.WriteLine(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves any held window onto Over. Force repeats the move even when Over equals the last
    ''' placement.
    ''' </summary>
    Public Shared Sub Follow(hWnd As IntPtr, Over As Rectangle, Optional Force As Boolean = False)
        Dim H As Docked = Nothing
        If Held.TryGetValue(hWnd, H) Then
            If Not IsWindow(hWnd) Then
                Held.Remove(hWnd) ' The window is gone, so forget it
                Return
            End If
            ' Areas under 100 pixels wide or high leave the window where it is; an area of 800 by
            ' 60 changes nothing.
            If Over.Width < 100 OrElse Over.Height < 100 Then Return
            Try
                ' For a minimised window the unchanged-area check is skipped, so it is always
                ' restored and moved.
                If IsIconic(hWnd) Then
                    ' A minimised window is given its normal position over the area before it is moved
                    Dim Placement As New WINDOWPLACEMENT With {
                        .Length = Marshal.SizeOf(GetType(WINDOWPLACEMENT)),
                        .ShowCmd = SW_SHOWNORMAL,
                        .NormalPosition = New RECT With {.Left = Over.Left, .Top = Over.Top, .Right = Over.Right, .Bottom = Over.Bottom}}
                    SetWindowPlacement(hWnd, Placement)
                ElseIf H.Placed = Over AndAlso Not Force Then
                    Return
                End If
                ' SWP_NOZORDER keeps the stacking order, so following an area does not bring the
                ' window to the front; Raise does that separately.
                SetWindowPos(hWnd, IntPtr.Zero, Over.X, Over.Y, Over.Width, Over.Height, SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER)
                H.Placed = Over
            Catch ex As Exception
                Debug.WriteLine(ex)
            End Try
        End If
    End Sub

    ' Lift the window to the top without moving, sizing or activating it.
    Public Shared Sub Raise(hWnd As IntPtr)
        ' Works on any window, held or not; a zero or destroyed handle is ignored.
        If hWnd = IntPtr.Zero OrElse Not IsWindow(hWnd) Then Return
        Try
            SetWindowPos(hWnd, HWND_TOP, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
        Catch ex As Exception
            Debug.WriteLine(ex)
        End Try
    End Sub

    Public Shared Sub Undock(hWnd As IntPtr)
        Dim H As Docked = Nothing
        ' The entry is removed before any native call, so a window that is gone or fails to
        ' restore is still forgotten, and a second Undock does nothing.
        If Held.TryGetValue(hWnd, H) Then
            Held.Remove(hWnd)
            If IsWindow(hWnd) Then
                Try
                    If H.Parented Then
                        ' A parented window comes back top-level near the top-left of the primary
                        ' screen's working area, at least 400 by 300. A panel last 350 by 500
                        ' gives a window at the working-area origin plus 40,40, sized 400 by 500.
                        Dim Keep As Rectangle = H.Placed
                        Dim Area As Rectangle = Screen.PrimaryScreen.WorkingArea
                        ' Detaching first makes the window top-level again, and then the saved
                        ' style and owner put back what Parent changed.
                        SetParent(hWnd, IntPtr.Zero)
                        SetWindowLongPtr(hWnd, GWL_STYLE, H.Style)
                        SetWindowLongPtr(hWnd, GWLP_HWNDPARENT, H.Owner)
                        SetWindowPos(hWnd, HWND_TOP, Area.X + 40, Area.Y + 40,
                                     Math.Max(400, Keep.Width), Math.Max(300, Keep.Height),
                                     SWP_FRAMECHANGED Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER)
                        ShowWindow(hWnd, SW_SHOW)
                    Else
                        ' Dock changed only the style and owner, so those are restored and the
                        ' frame is recomputed in place, leaving position and size as Follow last
                        ' set them.
                        SetWindowLongPtr(hWnd, GWL_STYLE, H.Style)
                        SetWindowLongPtr(hWnd, GWLP_HWNDPARENT, H.Owner)
                        SetWindowPos(hWnd, HWND_TOP, 0, 0, 0, 0,
                                     SWP_NOMOVE Or SWP_NOSIZE Or SWP_FRAMECHANGED Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER)
                    End If
                Catch ex As Exception
                    Debug.WriteLine(ex)
                End Try
            End If
        End If
    End Sub

    Public Shared Sub UndockAll()
        ' The keys are copied to a list first because Undock removes entries from Held during the
        ' loop.
        For Each Key In Held.Keys.ToList()
            Undock(Key)
        Next
    End Sub

End Class
