Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports FenreVel

''' <summary>
''' A hold over a window while the program is busy, the window is disabled and covered by a
''' nearly invisible veil that shows the wait cursor and swallows all input but Escape
''' </summary>
Public NotInheritable Class WorkingHold
    Implements IDisposable

    Private Const VeilName As String = "WorkingVeil"

    Private Const WM_SETCURSOR As Integer = &H20

    Private ReadOnly Held As Control

    'The nearly invisible window laid over the held one, steals all input and paints nothing but the mouse
    Private TheVeil As Form = Nothing

    'Whether the hold is already over, set first so a second Dispose does nothing
    Private Done As Boolean = False

    'The busy state kept for as long as the hold lasts
    Private Waiting As Busy = Nothing

    Private Sub New(Window As Control)
        Held = Window
    End Sub

    ''' <summary>
    ''' Beginning a hold on the form the control sits on, or on the control itself when it has
    ''' no form; Nothing when the control is gone or the hold could not begin
    ''' </summary>
    Public Shared Function Over(Owner As Control, Optional Stop_ As Action = Nothing) As WorkingHold
        Try
            If Owner Is Nothing OrElse Owner.IsDisposed Then Return Nothing
            ' The hold covers the whole form, not just the control that asked for it.
            Dim Window As Control = If(Owner.FindForm(), Owner)
            Dim Holding As New WorkingHold(Window)
            Try
                Holding.Begin(Stop_)
            Catch ex As Exception
                'Starting out failed, whatever did get laid over the window comes off again
                'rather than being left in place forever
                Holding.Dispose()
                ' Rethrown only to reach the outer Catch, so a failed start reaches the caller
                ' as Nothing and never as an exception.
                Throw
            End Try
            Return Holding
        Catch ex As Exception
            ' Callers must allow for Nothing. A Using block over Nothing simply skips the
            ' Dispose.
            Return Nothing
        End Try
    End Function

    ''' <summary>Marks the program busy, lays the veil over a shown form and disables the held window</summary>
    Private Sub Begin(Stop_ As Action)
        ' Taken first, so Dispose releases it even if anything later in Begin fails.
        Waiting = New Busy(True)

        Dim Window As Form = TryCast(Held, Form)
        ' The veil's bounds come from the form's handle, so a form not yet created or not
        ' shown is only disabled.
        If Window IsNot Nothing AndAlso Window.IsHandleCreated AndAlso Window.Visible Then
            TheVeil = New Veil(Window, Stop_)
            ' Passing the form as owner keeps the veil stacked above it.
            TheVeil.Show(Window)
            ' Activating the veil sends keystrokes, and with them Escape, to the veil.
            TheVeil.Activate()
        End If
        ' Only the held window is disabled. The veil stays enabled, so it keeps receiving the
        ' input it swallows.
        Held.Enabled = False

    End Sub

    ''' <summary>Lifting the hold, only the first call does anything</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Done Then Return
        ' Done is set before any work, so a second or nested call returns at once.
        Done = True

        Try
            If TheVeil IsNot Nothing Then
                TheVeil.Close()
                TheVeil.Dispose()
            End If
        Catch ex As Exception
        End Try

        Try
            ' The window is enabled again before Activate, because a disabled window cannot
            ' take activation.
            Held.Enabled = True
            Dim Window As Form = TryCast(Held, Form)
            If Window IsNot Nothing AndAlso Window.Visible Then Window.Activate()
        Catch ex As Exception
        End Try

        Try
            If Waiting IsNot Nothing Then Waiting.Dispose()
        Catch ex As Exception
        End Try
        Waiting = Nothing

    End Sub

    ''' <summary>The nearly invisible window lying over the held window, it swallows all input throughout the hold</summary>
    Private NotInheritable Class Veil
        Inherits Form

        ''' <summary>What to do when the user presses Escape, the held operation's own interruption</summary>
        Private ReadOnly Wanted As Action

        Public Sub New(Over As Form, Stop_ As Action)
            Wanted = Stop_
            Name = VeilName
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual

            ' Only the client area is covered, in screen coordinates, so the title bar stays
            ' reachable.
            Bounds = Over.RectangleToScreen(Over.ClientRectangle)
            BackColor = Color.Black

            'Barely visible, yet a real window that takes the mouse and the keys
            Opacity = 0.01

            Cursor = Cursors.WaitCursor
            UseWaitCursor = True
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            'The veil alone decides the cursor, it stays the wait cursor whatever else tries to set it
            If m.Msg = WM_SETCURSOR Then
                Cursor.Current = Cursors.WaitCursor
                ' A result of 1 tells Windows the cursor is set and keeps any other handler
                ' from changing it.
                m.Result = New IntPtr(1)
                Return
            End If
            MyBase.WndProc(m)
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            'Escape is the one input that gets through the veil to the operation, the gesture
            'that asks it to halt, all other command keys are swallowed
            If keyData = Keys.Escape AndAlso Wanted IsNot Nothing Then
                Try
                    ' A failing stop action is swallowed so that a key press never brings down
                    ' the veil.
                    Wanted()
                Catch ex As Exception
                End Try
            End If
            Return True
        End Function

    End Class

End Class
