Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class Desktop_Base : Inherits TabPage

    ''' <summary>
    ''' A reference to the virtual desktop manager that was created by the desktop browser so that the
    ''' desktop pages don't have to create their own instance of it.
    ''' </summary>
    Public VirtualDesktopManager As DesktopManagement.IVirtualDesktopManager

    ''' <summary>
    ''' Holds the desktop ID for a virtual desktop that has been assigned to this desktop. We keep it
    ''' to avoid slowing down the system by repeatedly getting it and also to use when the hosting
    ''' window cannot currently be examined or manipulated.
    ''' </summary>
    Private _AssignedDesktop As Guid

    ''' <summary>
    ''' Defines the method we use to report the desktop we are assigned to.
    ''' This is necessary as some desktop "pages" may not yet have windows, which can stop access to
    ''' the virtual desktop manager API. If these places ask the "desktop" for its assigned desktop,
    ''' we just hope the control's handle has been created so we ask the API, and eventually it will
    ''' be.
    ''' </summary>
    ReadOnly Property AssignedDesktop As Guid
        Get
            ' A non-empty ID is cached for good, and without a manager the result stays
            ' Guid.Empty. Guid.Empty means the ID is not yet known, so every call repeats the
            ' lookup until one succeeds.
            If _AssignedDesktop <> Guid.Empty OrElse VirtualDesktopManager Is Nothing Then Return _AssignedDesktop
            Try
                Dim Tab = TopLevelControl
                ' The lookup uses the hosting top-level window, not this page. Reading Handle
                ' would force the handle to be created, so an uncreated handle returns Guid.Empty
                ' and the ID is tried again later.
                If Tab Is Nothing OrElse Not Tab.IsHandleCreated Then Return Nothing
                Dim DesktopId As Guid
                ' The call returns an HRESULT, and only 0 (S_OK) caches the ID. A failure leaves
                ' the cache empty so the next read retries.
                If VirtualDesktopManager.GetWindowDesktopId(Tab.Handle, DesktopId) = 0 Then
                    _AssignedDesktop = DesktopId
                End If
            Catch ex As Exception
                ' Ignore the error.
            End Try
            ' After an exception this is still Guid.Empty unless an earlier call cached an ID.
            Return _AssignedDesktop
        End Get
    End Property

    ''' <summary>
    ''' These are the COM class and interface identifiers for creating the shell's virtual desktop
    ''' manager through CoCreateInstance. They must match the registration exactly.
    ''' </summary>
    Public Shared ReadOnly CLSID_VirtualDesktopManager As New Guid("AA509086-5CA9-4C25-8F95-589D3C07B48A")
    Public Shared ReadOnly IID_IVirtualDesktopManager As New Guid("A5CD92FF-29BE-454C-8D04-D82879FB3F1B")

    ''' <summary>
    ''' These context values are bit flags that can be combined with Or.
    ''' </summary>
    Private Enum CLSCTX As UInteger
        CLSCTX_INPROC_SERVER = 1
        CLSCTX_INPROC_HANDLER = 2
        CLSCTX_LOCAL_SERVER = 4
        CLSCTX_REMOTE_SERVER = 16
#Disable Warning IDE1006 ' Naming Styles
    End Enum
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' The result is an HRESULT. On success ppv holds an interface pointer carrying a reference
    ''' that the caller must release.
    ''' </summary>
    <DllImport("ole32.dll")> Private Shared Function CoCreateInstance(
        ByRef clsid As Guid, pUnkOuter As IntPtr, dwClsContext As UInteger, ByRef iid As Guid, <Out> ByRef ppv As IntPtr) As Integer
    End Function

    ' Track processes the launcher has started, and the windows they create when we have found them
    ''' <summary>
    ''' Every process that a desktop launches because the user asks for it should be registered in this list.
    ''' This allows the other listings to be set up for each process. Only processes that have actually
    ''' been launched by a desktop can be closed from this list.
    ''' </summary>
    Private ReadOnly LaunchedProcesses As New List(Of Process)

    ''' <summary>
    ''' Every window that actually belongs to a process that we launch should come here so we can track
    ''' their title in other places and also involve them when other windows are being pushed around.
    ''' </summary>
    Private ReadOnly ProcessWindows As New List(Of IntPtr)

    ''' <summary>
    ''' Every window that we have in any manner adopted, including by moving it into our frame window,
    ''' is listed here. This allows us to close the windows again when we go away, and in future to
    ''' return the windows to their original size and position before we got control of them. If the
    ''' user does not adopt a window but just "opens" an application window, this list is not used,
    ''' but the window is in ProcessWindows so that it can track its title into the tab page of this
    ''' desktop.
    ''' </summary>
    Private ReadOnly AdoptedWindows As New List(Of IntPtr)

    ''' <summary>
    ''' Tracks the window that was in front when we were requested to bring all the windows to our
    ''' desktop, to (re)activate it after everything has settled.
    ''' </summary>
    Dim FocusedWindow As IntPtr

    ''' <summary>
    ''' These flags and show commands are the Win32 values passed to SetWindowPos and ShowWindow.
    ''' SW_SHOWNOACTIVATE shows a window without taking focus from the current one.
    ''' </summary>
    Const SWP_NOSIZE As UInt32 = &H1
    Const SWP_NOMOVE As UInt32 = &H2
    Const SWP_NOACTIVATE As UInt32 = &H10
    Shared ReadOnly HWND_TOP As New IntPtr(0)
    Const SW_HIDE As Integer = 0
    Const SW_SHOWNOACTIVATE As Integer = 4
    Const SW_RESTORE As Integer = 9

    <DllImport("user32.dll")> Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function IsWindow(hWnd As IntPtr) As Boolean : End Function

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a call returned False.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean : End Function

    <DllImport("user32.dll")> Private Shared Function IsIconic(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function BringWindowToTop(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function GetForegroundWindow() As IntPtr : End Function
    ''' <summary>
    ''' The image is drawn directly only when it is unscaled and covers the whole client area.
    ''' Otherwise the base class paints it, and fills whatever the image leaves uncovered.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Dim BackgroundImage = Me.BackgroundImage
        If BackgroundImage IsNot Nothing AndAlso Me.BackgroundImageLayout = ImageLayout.None Then
            If BackgroundImage.Width >= Me.ClientSize.Width AndAlso BackgroundImage.Height >= Me.ClientSize.Height Then
                e.Graphics.DrawImage(BackgroundImage, 0, 0, BackgroundImage.Width, BackgroundImage.Height)
                Exit Sub    ' Don't let base class draw it again, or we see two images which looks odd
            End If
        End If
        MyBase.OnPaintBackground(e)
    End Sub
    ''' <summary>
    ''' Show the launcher so the user can start a new process
    ''' </summary>
    ''' <param name="FolderPath">Optional parameter naming the folder where the launcher should look
    ''' for applications. This is to accommodate collections.</param>
    Public Overridable Sub OpenLauncher(FolderPath As String)

    End Sub

    ''' <summary>
    ''' Show the application launcher on this desktop or some other application folder if the first
    ''' argument is given. This shows the launcher without taking it out of an active state.
    ''' </summary>
    ''' <param name="FolderPath">Optional parameter naming the folder where the launcher should look
    ''' for applications if not showing the standard application menu. Collections use this.</param>
    Public Overridable Sub ShowLauncher(FolderPath As String)

    End Sub

    ''' <summary>
    ''' Lift the application launcher onto the tab that this desktop is on and show it ready to start
    ''' an application.
    ''' </summary>
    ''' <param name="FolderPath">Optional parameter naming a folder for this launcher to look for
    ''' applications rather than the standard application tree. Used when we have a collection open.
    ''' </param>
    Public Overridable Sub RaiseLauncher(FolderPath As String)

    End Sub

    ''' <summary>
    ''' When a process is launched from this tab page, it should be registered with the tab page by
    ''' calling this method, so that it can be tracked and its window controlled and terminated.
    ''' </summary>
    ''' <param name="NewProcess">The process that was just launched from this tab page</param>
    Public Sub RegisterProcess(NewProcess As Process)
        ' Don't register the same process more than once
        If NewProcess IsNot Nothing AndAlso Not LaunchedProcesses.Any(Function(P) P.Id = NewProcess.Id) Then _
            LaunchedProcesses.Add(NewProcess)
    End Sub

    ''' <summary>
    ''' Check if the given process was launched from this tab. Just checks to see if this process was
    ''' launched from this tab and if its window should be  manipulated with this tab.
    ''' </summary>
    ''' <param name="ProcessId">The ID of the process to check</param>
    ''' <returns>True if this tab launched the process, false if not</returns>
    Public Function OwnsProcess(ProcessId As Integer) As Boolean
        ' Check if we have the given process
        Return LaunchedProcesses.Any(Function(P) SafeProcessId(P) = ProcessId)

    End Function

    ''' <summary>
    ''' Read Process.Id safely, in case the process has just exited in a race condition.
    ''' Returns -1 for those processes whose Id cannot be read, so callers can simply
    ''' compare the result with a requested Id.
    ''' </summary>
    ''' <param name="P">The process to examine safely</param>
    ''' <returns>The output process ID, or -1 if the process has exited</returns>
    Private Shared Function SafeProcessId(P As Process) As Integer
        ' Reading Id can throw once the Process object no longer refers to a live process. Real
        ' process IDs are never negative, so -1 never matches a requested ID.
        Try
            Return P.Id
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' If we can relocate the given file onto this display, do so.
    ''' </summary>
    ''' <param name="Item">The file to be opened. We could bypass the application menu.</param>
    ''' <returns>True if the file will be shown on a tab, false if not able. Indicates if the
    ''' positioning of new windows should be attempted.</returns>
    Public Overridable Function TryOpenInline(Item As FileItem) As Task(Of Boolean)
        ' This base page cannot open files inline, so False tells the caller to launch and
        ' position windows normally. Derived pages override this.
        Return Task.FromResult(False)

    End Function

    ''' <summary>
    ''' Take control of the given window, which is assumed to belong to a process we have launched.
    ''' We do not move, resize or change it in any way unless we subsequently adopt it.
    ''' </summary>
    ''' <param name="hwnd">The handle for the window to be taken over.</param>
    Public Sub AttachWindow(hwnd As IntPtr)
        ' Zero handles and child windows are ignored, and a handle already listed is not added
        ' twice.
        If hwnd = IntPtr.Zero OrElse Not WindowWatch.IsTopLevel(hwnd) Then Exit Sub
        If ProcessWindows.Contains(hwnd) Then Exit Sub
        ' In shell mode the window is kept above the frame window so it moves with the shell.
        ProcessWindows.Add(hwnd)
        ' Set the window to top level in shell mode, so it follows the shell around
        If ShellDetection.IsShellMode() Then WindowWatch.KeepAbove(hwnd, Desktop_Tabs.FrameHandle)
    End Sub

    ''' <summary>
    ''' Take control of the given window, which is assumed to belong to a process we have launched.
    ''' We record it as adopted so that it is closed along with this desktop.
    ''' </summary>
    ''' <param name="hwnd">The handle for the window to be taken over.</param>
    Public Sub AdoptWindow(hwnd As IntPtr)
        ' This check keeps a zero handle out of AdoptedWindows. A non-zero window that
        ' AttachWindow rejects as not top level is still recorded as adopted.
        If hwnd = IntPtr.Zero Then Exit Sub
        AttachWindow(hwnd)
        ' Record that we have adopted this window so we can close it when we're done
        If Not AdoptedWindows.Contains(hwnd) Then AdoptedWindows.Add(hwnd)
    End Sub

    ''' <summary>
    ''' Check whether we have adopted the given window into our frame and therefore will resize and
    ''' reposition it. Used to direct messages to windows.
    ''' </summary>
    ''' <param name="hwnd">The window we are checking</param>
    ''' <returns>True if we adopted the window, false if we simply attached it</returns>
    Public Function HasAdopted(hwnd As IntPtr) As Boolean
        Return AdoptedWindows.Contains(hwnd)
    End Function

    Public Sub AttachProcess(hwnd As IntPtr)
        AttachWindow(hwnd)
    End Sub

    ''' <summary>
    ''' Hide all the windows that we have adopted or those that our processes created.
    ''' This is useful when changing to another desktop, or when another tab is overlaying them.
    ''' </summary>
    Public Overridable Sub HideAll()
        ' Iterate the process windows and hide them all.
        PruneDeadWindows()
        ' Dead handles are pruned first so hiding only touches live windows. Only ProcessWindows
        ' is walked, which includes every top-level window that was adopted.
        ' The window in front is noted when it is one of ours, so ShowAll can bring it back.
        If ProcessWindows.Count > 0 Then
            Dim Front As IntPtr = GetForegroundWindow()
            If ProcessWindows.Contains(Front) Then FocusedWindow = Front
        End If
        For Each W In ProcessWindows
            ShowWindow(W, SW_HIDE)
        Next W
    End Sub

    ''' <summary>
    ''' Show again the windows that HideAll hid, without taking the focus, above the others; then
    ''' bring back to the front the window that was in front, when one is known.
    ''' </summary>
    Public Overridable Sub ShowAll()
        PruneDeadWindows()
        For Each W In ProcessWindows
            ShowWindow(W, If(IsIconic(W), SW_RESTORE, SW_SHOWNOACTIVATE))
            SetWindowPos(W, HWND_TOP, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
        Next W
        If FocusedWindow <> IntPtr.Zero AndAlso IsWindow(FocusedWindow) Then
            BringWindowToTop(FocusedWindow)
            SetForegroundWindow(FocusedWindow)
        End If
    End Sub

    ''' <summary>
    ''' Forget the windows that have gone away since they were recorded.
    ''' </summary>
    Private Sub PruneDeadWindows()
        ProcessWindows.RemoveAll(Function(W) Not IsWindow(W))
        AdoptedWindows.RemoveAll(Function(W) Not IsWindow(W))
        If FocusedWindow <> IntPtr.Zero AndAlso Not IsWindow(FocusedWindow) Then FocusedWindow = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Close every window and terminate every process associated with this desktop tab.
    ''' </summary>
    Public Overridable Sub TerminateAll()
        ' Normally we hide everything when we close the tab. Don't do that here or we will animate
        ' each window appearing, waiting for it to be closed, before it is discarded.
        ShowAll()

        ' Cancel any deferred or pending work before the launched processes are terminated,
        ' so no late callback resurrects a closed tab or reopens a window into it.
        Document_App.LetGoOn(Me)

        ' Remove the processes we launched
        For Each P In LaunchedProcesses.ToList

            ' If we have termination providers implemented in the desktop page, this would be a
            ' convenient place to ask them to shut down any subsidiary processes that is not
            ' associated with a process with a window by just calling the termination providers.
            ' Ask nicely, wait a decent interval, then insist.
            Try
                ' CloseMainWindow returns False when there is no main window or the close message
                ' cannot be sent. In that case there is no wait, and the process goes straight to
                ' Kill below.
                If P.HasExited Then Continue For
                ' The wait is capped at 3 seconds per process, so closing many stubborn processes
                ' can take several seconds.
                If P.CloseMainWindow Then P.WaitForExit(3000)

                ' Now for those who won't answer nicely
                If Not P.HasExited Then P.Kill()
            Catch ex As Exception
                ' Ignore the process and loop around. Kill may throw an exception, for example,
                ' if the process ends before we finish it.
            End Try
        Next P

        ' Close the windows we adopted. Don't close the windows async from the tab page as we have to
        ' complete our operation before it's workable.
        For Each W In AdoptedWindows.ToList
            ' Some adopted windows will be owned by the launched processes, so they'll be closed
            ' before we start. This code will not start a process as the window no longer exists.
            If IsWindow(W) Then WindowWatch.Close(W)
        Next W

        ' And finally, forget the processes and windows we recorded
        For Each P In LaunchedProcesses
            P.Dispose()
        Next P
        LaunchedProcesses.Clear()
        ' These lists are cleared even when closing or killing failed, so this desktop stops
        ' tracking those processes and windows.
        ProcessWindows.Clear()
        AdoptedWindows.Clear()
        FocusedWindow = IntPtr.Zero

    End Sub

End Class
