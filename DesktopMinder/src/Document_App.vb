Imports System.Runtime.InteropServices
<Opens(".exe")>
Partial Public Class Document_App
    Inherits Document_Base

    ' =====================================================================
    ' DOCUMENT_APP.VB — hosts another desktop program
    '
    ' This Document Type waits for the main window of the program it was
    ' asked to show.  When that window arrives, the Document docks it over
    ' its Face or reparents it into the Face.  If no window has turned up
    ' within 30 seconds, the Document lets go.
    ' =====================================================================

    ' --- DOCUMENT AND TYPE IDENTITY ---------------------------------

#Region "DOCUMENT IDENTIFICATION"
    Public Overrides ReadOnly Property KeepsAlive As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property KeptApart As Boolean
        Get
            Return True
        End Get
    End Property

    ' The identity a Document wears: "program:{nonce}/{full path of the
    ' program file}".

    Public Overrides ReadOnly Property Whereabouts As String
        Get
            Return Key_
        End Get
    End Property

    ''' <summary>
    ''' Empty until LoadDocument accepts an item.
    ''' </summary>
    Private Key_ As String = ""

    ' --- THE WINDOW IT SHOWS ----------------------------------------

    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNOACTIVATE As Integer = 4
    Private Const SW_RESTORE As Integer = 9
    Private Const WM_CLOSE As UInt32 = &H10

    ' The program's main window, handed in through Arrived and docked
    ' over or reparented into the Face.  Zero until the window settles.

    Private Handle_ As IntPtr = System.IntPtr.Zero

    ''' <summary>
    ''' The process that owns the adopted window, as handed to
    ''' <see cref="Arrived"/>.
    ''' </summary>
    Private Process_ As Process = Nothing

    ' The Face: a plain Document-owned panel the program window is
    ' reparented into and then stretched to fill.

    Private Face As Panel

    Private LostAt As Date = Nothing
    Private Closing As Boolean = False
    Private Told As Boolean = False
    Private Says As Label
    Private Resting As Boolean = False
    Private FrameWasInFront As Boolean = False

    ' --- SHIP: handing off a program to be won --------------------

#Region "TAKE OVER AND WIN"

    Private Title_ As String = "Program"
    Private Home As Desktop_Base = Nothing
    ''' <summary>
    ''' Shared by every instance. Each read or write of it takes a lock on it.
    ''' </summary>
    Private Shared ReadOnly Live As New List(Of Document_App)

    ' All the Documents that have loaded a program.

    Public Shared Function Arrived(FullName As String,
                                   hWnd As IntPtr,
                                   Optional Owner As Process = Nothing,
                                   Optional On_ As Control = Nothing) As Boolean
        ' Only a Document still waiting for this program and holding no window can win. When On_
        ' is given, the Document's Home must be On_, or it has no Home and its Face lies inside
        ' On_.
        Dim Winner As Document_App = Waiting(FullName, On_)
        If Winner Is Nothing Then
            ' Nobody wants it: show it ourselves.
            Try
                ' An unclaimed window is restored from minimised, so the user still gets a usable
                ' program. Any failure is ignored, and False tells the caller the window was not
                ' adopted.
                If IsIconic(hWnd) Then ShowWindow(hWnd, SW_RESTORE)
            Catch Ex As Exception
                ' oh, never mind.
            End Try
            Return False
        End If
        ' Set before Take so that ProcessGone and NextWindow see the owner. A Nothing owner makes
        ' ProcessGone report True.
        Winner.Process_ = Owner
        Return Winner.Take(hWnd)
    End Function

    Public Shared Sub LetGoOn(Desktop As Desktop_Base)
        If Desktop Is Nothing Then Return

        Dim Lost As List(Of Document_App)
        ' Copy the matches while holding the lock, then undock outside it, so ViewDock never runs
        ' while Live is locked.
        SyncLock Live
            Lost = Live.Where(Function(Doc) Doc.Handle_ <> IntPtr.Zero AndAlso
                             Doc.Home Is Desktop).ToList()
        End SyncLock

        For Each Doc As Document_App In Lost
            ViewDock.Undock(Doc.Handle_)
        Next
    End Sub

    Public Shared Sub Failed(FullName As String, Optional On_ As Control = Nothing)
        Dim Loser As Document_App = Waiting(FullName, On_)
        If Loser Is Nothing Then Return
        ' It waits no more, and its view stays to say so, as the Calculator drawer does, until it
        ' is closed.
        SyncLock Live
            Live.Remove(Loser)
        End SyncLock
        Loser.Wait(False)
        Loser.Patience.Stop()
        Loser.Says.Text = Loser.Title_ & " did not open."
    End Sub

    ' The Document this resulting window should go to: the first one waiting
    ' for this very program which does not show a window yet.
    Private Shared Function Waiting(FullName As String,
                                    Optional On_ As Control = Nothing) As Document_App
        ' A null or empty name matches no Document.
        If String.IsNullOrEmpty(FullName) Then Return Nothing
        SyncLock Live
            ' Paths compare ordinally and ignore case. With On_ Nothing, a Document on any desktop
            ' matches.
            Return Live.FirstOrDefault(Function(Doc) Not Doc.IsDisposed AndAlso
                                      Doc.Handle_ = IntPtr.Zero AndAlso
                                      Doc.Item IsNot Nothing AndAlso
                                      String.Equals(Doc.Item.FullName, FullName,
                                                    StringComparison.OrdinalIgnoreCase) AndAlso
                                      ((On_ Is Nothing) OrElse
                                       (Doc.Home Is On_) OrElse
                                       (Doc.Home Is Nothing AndAlso Doc.Face IsNot Nothing AndAlso
                                        Not Doc.Face.IsDisposed AndAlso
                                        On_.Contains(Doc.Face))))
        End SyncLock
    End Function
#End Region

    ' --- TITLE AND SELF-DECLARATION ---------------------------------

#Region "TITLE AND SELF-DESCRIPTIONS"
    ''' <summary>
    ''' The item's own title, else the program's file name without its
    ''' extension.
    ''' </summary>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        ' Only a missing subject falls back to "Program". An empty Title is kept, because If()
        ' only replaces Nothing.
        If Subject Is Nothing Then Return "Program"
        Return If(Subject.Title, IO.Path.GetFileNameWithoutExtension(Subject.FullName))
    End Function

    ''' <summary>
    ''' A hosted program never has anything of ours to save.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Nothing to save, so saving always succeeds.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    Public Overrides Sub Quieten()
        ' Nothing is to be quiet about for a program.
    End Sub
#End Region


    Private Hourglass As FenreVel.Busy = Nothing
    ''' <summary>
    ''' Ticks every 200 ms while a window is held. It is stopped in Take before Settle, then
    ''' restarted.
    ''' </summary>
    Private WithEvents Following As New Timer With {.Interval = 200}
    ''' <summary>
    ''' Fires once per start, because its tick handler stops it first.
    ''' </summary>
    Private WithEvents Patience As New Timer With {.Interval = 30000}   ' 30 seconds
    Private Bar As MenuStrip
    Private WithEvents Making As ToolStripMenuItem
    Private Const SaveEventStem As String = "Desktop Minder: Set Up Email Save "

    Private Sub Wait(On_ As Boolean)
        If On_ Then
            ' Repeated calls keep one Busy, so the hourglass never stacks.
            If Hourglass Is Nothing Then Hourglass = New FenreVel.Busy(True)
        Else
            If Hourglass IsNot Nothing Then
                Hourglass.Dispose()
                Hourglass = Nothing
            End If
        End If
    End Sub

    ''' <summary>If no window has arrived in time, we let it go.</summary>
    Private Sub Patience_Tick(sender As Object, e As EventArgs) Handles Patience.Tick
        Patience.Stop()
        ' A window taken in time leaves Handle_ set, so a late tick does nothing.
        If Handle_ = IntPtr.Zero Then
            Gone()
        End If
    End Sub

    ' --- Bar --------------------------------------------------------
    Private Sub BuildBar()
        ' Hidden until LoadDocument finds the Set Up Email program.
        Bar = New MenuStrip() With {.AutoSize = False, .GripStyle = ToolStripGripStyle.Hidden, .BackColor = Color.White,
            .Font = New Font("Segoe UI Symbol", 11), .Padding = New Padding(0), .Visible = False}
        Making = New ToolStripMenuItem("✔") With {.ForeColor = Color.ForestGreen, .ToolTipText = "Create email account"}
        Bar.Items.Add(Making)
    End Sub

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    ' --- CREATING ITS DISPLAY -------------------------------------

    ' The substance of Create Document: build the bar and raise the Face.
    ' The program window itself arrives later, through Arrived.

    Protected Overrides Function BuiltDisplay() As Control
        BuildBar()

        ' The label fills the Face and shows status text. A reparented window covers it.
        Face = New Panel() With {.BackColor = SystemColors.ControlDark}
        Says = New Label() With {.Dock = DockStyle.Fill,
                                 .TextAlign = ContentAlignment.MiddleCenter,
                                 .ForeColor = SystemColors.ControlLight,
                                 .Font = New Font("Segoe UI", 11)}
        Face.Controls.Add(Says)

        ' Keep the reparented window stretched over the Face.
        AddHandler Face.Resize, Sub() Settle()

        Return Face
    End Function

#End Region

    ' --- LOADING AND SAVING ------------------------------------------------
    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        ' Shell items and items without a path are refused before joining Live or starting the
        ' timers.
        If NewItem Is Nothing OrElse NewItem.IsShellItem OrElse
           String.IsNullOrEmpty(NewItem.FullName) Then
            Return Task.FromResult(False)
        End If

        Title_ = TitleOf(NewItem)
        ' Shown only when the file name without extension is "Set Up Email", in any case.
        If Bar IsNot Nothing Then _
            Bar.Visible = String.Equals(IO.Path.GetFileNameWithoutExtension(NewItem.FullName),
                                        "Set Up Email", StringComparison.OrdinalIgnoreCase)

        ' Give it an identity: this program instance, and this one launched.
        Key_ = "program:" & Guid.NewGuid().ToString("N") & "/" & NewItem.FullName

        ' Remember the Desktop this Document sits on, if any.
        Home = DesktopAbove()

        ' Joining Live makes this Document a candidate in Waiting. The Contains check keeps a
        ' second load from adding it twice.
        SyncLock Live
            If Not Live.Contains(Me) Then Live.Add(Me)
        End SyncLock

        ' Show the Face as showing a placeholder of a window coming to show.
        If Says IsNot Nothing Then
            Says.Text = "Starting " & Title_ & "..."
        End If

        ' Show the hourglass and start waiting, and if our new window has
        ' not been attached within 30 seconds, let go of it.
        Wait(True)
        ' Restarts the full 30-second count on every load.
        Patience.Start()
        Return Task.FromResult(True)
    End Function

    ''' <summary> Take Control and Start to Win </summary>
    Private Overloads Function Take(hWnd As IntPtr) As Boolean
        ' Stopped first, so no exit path below leaves a pending give-up or a spinning hourglass.
        Patience.Stop()
        Wait(False)
        If hWnd = IntPtr.Zero OrElse Not IsWindow(hWnd) Then
            Gone()
            Return False
        End If

        ' A window is its host's alone; if another Document already shows
        ' this window, we back off and let it go.
        Dim Held As Boolean
        SyncLock Live
            ' Disposed Documents do not count as holding the window.
            Held = Live.Any(Function(Doc) Doc IsNot Me AndAlso Not Doc.IsDisposed AndAlso
                                        Doc.Handle_ = hWnd)
        End SyncLock
        If Held Then
            Gone()
            Return False
        End If

        ' If we're closing this, just close it without displaying it; it's
        ' no good to us anymore.
        If Closing Then
            ' PostMessage returns at once, so closing never waits on the program. Errors are
            ' dropped and the Document still gives up.
            Try
                If IsIconic(hWnd) Then ShowWindow(hWnd, SW_RESTORE)
                PostMessage(hWnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            Catch Ex As Exception
                ' you just have to let it go at some point.
            End Try

            Gone()
            Return False
        End If

        ' It's ours — show it seamlessly in our display.
        Handle_ = hWnd
        Following.Stop()
        ' Settle reads Handle_, so it is set just before the call. On failure it is cleared, so
        ' other Documents' Held check no longer counts this window, and the window is restored for
        ' the user.
        If Not Settle() Then
            Handle_ = IntPtr.Zero
            Try
                ShowWindow(hWnd, SW_RESTORE)
            Catch Ex As Exception
            End Try

            Gone()
            Return False
        End If

        If Says IsNot Nothing Then Says.Text = Title_ & " is running here."
        Following.Start()
        Return True
    End Function

    ' Gone stops the waiting and the timers, disposes of a resting Document
    ' and reports it vanished.  It is called when we give up on a program
    ' whose window never became ours.

    Private Sub Gone()
        Wait(False)
        Following.Stop()
        Patience.Stop()
        ' Only a resting Document disposes itself here. Vanished is raised either way.
        If Me.Resting Then
            Me.Dispose()
        End If
        RaiseVanished()
    End Sub

    ' --- Comes into view and takes control -----------------------------------

#Region "WINDOW TO DOCUMENT AND VICE VERSA"
    ''' <summary>
    ''' Tries, in order: fit if already reparented, follow if docked, reparent into the Face, else
    ''' dock over the Face's screen area. False when there is no window, or the Face is gone or has
    ''' no handle yet.
    ''' </summary>
    Private Function Settle() As Boolean
        Try
            If Handle_ = IntPtr.Zero OrElse Face Is Nothing OrElse
               Face.IsDisposed OrElse Not Face.IsHandleCreated Then
                Return False
            End If

            ' A resting Document reports success without moving the window.
            If Resting Then Return True

            If ViewDock.IsParented(Handle_) Then
                ViewDock.Fit(Handle_, Face)
                Return True
            End If

            Dim Top As Control = Face.TopLevelControl
            ' Zero when the top-level form has no handle yet.
            Dim Owner As IntPtr = If(Top IsNot Nothing AndAlso Top.IsHandleCreated,
                                     Top.Handle, IntPtr.Zero)
            ' Screen coordinates, because a docked window is not a child of the Face.
            Dim Area As Rectangle = Face.RectangleToScreen(Face.ClientRectangle)

            ' A docked window just follows the Face's area.
            If ViewDock.IsDocked(Handle_) Then
                ViewDock.Follow(Handle_, Area, False)
                Return True
            End If

            ' Otherwise try to move the window into the Face.
            If ViewDock.Parent(Handle_, Face) Then Return True

            ' Failing that, dock it over the Face's area on the owner window.
            Return ViewDock.Dock(Handle_, Owner, Area)

        Catch Ex As Exception
            ' A window that cannot be docked this time may be caught by
            ' a later Resize or re-take
            Return False
        End Try
    End Function

    Private Function DesktopAbove() As Desktop_Base
        Try
            Dim Climb As Control = Face
            ' Walks up from the Face. Nothing if the Face is unset or has no Desktop ancestor.
            While Climb IsNot Nothing AndAlso Not TypeOf Climb Is Desktop_Base
                Climb = Climb.Parent
            End While
            Return TryCast(Climb, Desktop_Base)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Hands a window to the Desktop this Document belongs to, or else to
    ''' the Desktop above the Face.
    ''' </summary>
    ''' <param name="hWnd">Window Handle to reattach</param>
    Private Sub Attach(hWnd As IntPtr)
        Try
            ' Home, fixed at load, wins. Otherwise the Desktop is searched for now.
            Dim Desktop As Desktop_Base = If(Home, DesktopAbove())
            If Desktop IsNot Nothing Then
                Desktop.AttachWindow(hWnd)
            End If
        Catch Ex As Exception
            ' WELL BUGGER IT ALL
        End Try
    End Sub
#End Region

    ' Whether the Face is up and visible.

    Private Function Shown() As Boolean
        Try
            Return Face IsNot Nothing AndAlso Not Face.IsDisposed AndAlso
                   Face.IsHandleCreated AndAlso Face.Visible
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ' --- FINDING OUT IF WINDOW IS STILL THERE ----------------------------------

    ' Is the program still here?

    Private Function ProcessGone() As Boolean
        Try
            ' No process, or one whose state cannot be read, counts as gone.
            Return Process_ Is Nothing OrElse Process_.HasExited
        Catch Ex As Exception
            Return True     ' comes the same thing in the end.
        End Try
    End Function

    ' The next window the program presents: its current main window, if that
    ' is a live window other than the one we already hold.

    Private Function NextWindow() As IntPtr
        Try
            ' Process caches MainWindowHandle, so Refresh is needed to see a newly shown window.
            Process_.Refresh()
            Dim Next_ As IntPtr = Process_.MainWindowHandle
            ' Zero means nothing new: no main window, the one already held, or a dead handle.
            If Next_ = IntPtr.Zero OrElse Next_ = Handle_ OrElse
               Not IsWindow(Next_) Then
                Return IntPtr.Zero
            End If
            Return Next_
        Catch Ex As Exception
            Return IntPtr.Zero
        End Try
    End Function

    ' --- KEEPING UP WITH THE WINDOW ----------------------------------

    ''' <summary>
    ''' Keeps the held window over the Face, hides a window docked over it while the Face is out
    ''' of sight, and follows the program to its next window, letting go once it is gone.
    ''' </summary>
    Private Sub Following_Tick(sender As Object, e As EventArgs) Handles Following.Tick
        If Handle_ = IntPtr.Zero Then
            Following.Stop()
            Return
        End If
        Try
            If Not IsWindow(Handle_) Then
                ' A program may swap windows, as from a splash to its main window.
                Dim Next_ As IntPtr = If(ProcessGone(), IntPtr.Zero, NextWindow())
                Dim Lost As IntPtr = Handle_
                If Next_ <> IntPtr.Zero Then
                    ViewDock.Undock(Lost)
                    Handle_ = IntPtr.Zero
                    LostAt = Nothing
                    Take(Next_)
                    Return
                End If
                ' Two seconds' grace before a living program's window counts as gone.
                If LostAt = Nothing Then LostAt = Date.Now
                If Not ProcessGone() AndAlso Date.Now - LostAt < TimeSpan.FromSeconds(2) Then Return
                ViewDock.Undock(Lost)
                Handle_ = IntPtr.Zero
                If Not Told AndAlso Says IsNot Nothing Then Says.Text = Title_ & " has closed."
                Told = True
                Gone()
                Return
            End If
            LostAt = Nothing
            ' A window docked over the Face (not inside it) is hidden while the Face is not shown.
            Dim Top As Form = TryCast(Face.TopLevelControl, Form)
            Dim InFront As Boolean = Shown() AndAlso Top IsNot Nothing AndAlso Top.WindowState <> FormWindowState.Minimized
            If Not ViewDock.IsParented(Handle_) AndAlso InFront <> FrameWasInFront Then
                ShowWindow(Handle_, If(InFront, SW_SHOWNOACTIVATE, SW_HIDE))
            End If
            FrameWasInFront = InFront
            If InFront Then Settle()
        Catch Ex As Exception
            ' A window that cannot be reached this tick may be on the next.
        End Try
    End Sub

    ''' <summary>
    ''' The bar's tick asks the Set Up Email program shown here to save the account, through the
    ''' event it waits on: the stem and its window's handle.
    ''' </summary>
    Private Sub Making_Click(sender As Object, e As EventArgs) Handles Making.Click
        If Handle_ = IntPtr.Zero Then Return
        Try
            Using Asked = Threading.EventWaitHandle.OpenExisting(SaveEventStem & Handle_.ToInt64.ToString)
                Asked.Set()
            End Using
        Catch Ex As Exception
            If Says IsNot Nothing Then Says.Text = Title_ & " could not be asked to save."
        End Try
    End Sub

    ''' <summary>
    ''' Closes the program shown here: its window is let go and asked to close, and the view is
    ''' told it vanished. A program still on its way is closed when its window arrives.
    ''' </summary>
    Public Sub CloseProgram()
        Closing = True
        Dim Held As IntPtr = Handle_
        If Held <> IntPtr.Zero Then
            Handle_ = IntPtr.Zero
            Try
                ViewDock.Undock(Held)
                If IsIconic(Held) Then ShowWindow(Held, SW_RESTORE)
                PostMessage(Held, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            Catch Ex As Exception
            End Try
        End If
        Gone()
    End Sub

    ' --- WIN32 P/INVOKE ---------------------------------------------

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, Cmd As Integer) As Boolean : End Function
    <DllImport("user32.dll")>
    Private Shared Function IsWindow(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean : End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function PostMessage(hWnd As IntPtr, Msg As UInt32,
                                        wParam As IntPtr, lParam As IntPtr) As Boolean : End Function

    <DllImport("user32.dll")>
    Private Shared Function IsIconic(hWnd As IntPtr) As Boolean : End Function
End Class
