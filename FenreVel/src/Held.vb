Imports System.Runtime.InteropServices

''' <summary>Holds back repainting of a window while many changes are made.</summary>
Partial Public NotInheritable Class Held
    Implements IDisposable
    ''' <param name="who">A control whose form is held; nothing is held when the
    ''' control is not showing.</param>
    Public Sub New(ByVal who As Control)
        ' Holds the control's whole form. A hidden control, or one with no form, holds
        ' nothing.
        Me.New(If(who IsNot Nothing AndAlso who.Visible, who.FindForm(), Nothing), True)
    End Sub

    ''' <summary>Holds back repainting of the given control alone.</summary>
    Public Shared Function Local(ByVal who As Control) As Held
        Return New Held(who, False)
    End Function

    Private Sub New(ByVal target As Control, ByVal entire As Boolean)
        Whole = entire
        ' Without a live, visible handle, nothing is counted or sent and the hold is marked
        ' done at once.
        If target Is Nothing OrElse target.IsDisposed OrElse Not target.IsHandleCreated OrElse Not target.Visible Then
            Done = True
            Return
        End If
        ' A fully transparent form is left as it is.
        Dim Window = TryCast(target, Form)
        If Window IsNot Nothing AndAlso Window.Opacity <= 0 Then
            Done = True
            Return
        End If
        Held_ = target
        ' Read only after IsHandleCreated, so this never creates a handle.
        Handle = target.Handle
        Dim Depth As Integer
        ' A handle not yet in the table leaves Depth at 0.
        Depths.TryGetValue(Handle, Depth)
        ' Holds nest per window: two holds on one form leave a count of 2.
        Depths(Handle) = Depth + 1
        ' Only the first hold on a window turns its redraw off
        If Depth = 0 Then Send(False)
    End Sub

    ''' <summary>Ends the hold; the last hold on a window lets it paint again and repaints it,
    ''' children and all, at once for a whole form.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Done Then Return
        Done = True
        Dim Depth As Integer = Depths(Handle) - 1
        If Depth > 0 Then
            Depths(Handle) = Depth
            Return
        End If
        Depths.Remove(Handle)
        If Held_.IsDisposed OrElse Not Held_.IsHandleCreated Then Return
        Send(True)
    End Sub

    ''' <summary>Turns the window's redraw off, or on again with a repaint. Where user32 or its
    ''' entry is missing (Mono), the repaint is asked of the control itself.</summary>
    Private Sub Send(ByVal Redraw As Boolean)
        Try
            SendMessage(Handle, WM_SETREDRAW, New IntPtr(If(Redraw, 1, 0)), IntPtr.Zero)
            If Redraw Then RedrawWindow(Handle, IntPtr.Zero, IntPtr.Zero, RDW_INVALIDATE Or RDW_ERASE Or RDW_ALLCHILDREN Or If(Whole, RDW_UPDATENOW, 0UI))
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            If Redraw Then Held_.Invalidate(True)
        End Try
    End Sub

#Region "Con"
    Private Const WM_SETREDRAW As Integer = &HB, RDW_INVALIDATE As UInteger = &H1, RDW_ERASE As UInteger = &H4,
                 RDW_ALLCHILDREN As UInteger = &H80, RDW_UPDATENOW As UInteger = &H100
    Private ReadOnly Held_ As Control, Handle As IntPtr, Whole As Boolean
    Private Done As Boolean
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr,
                                        ByVal lParam As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="RedrawWindow")>
    Private Shared Function RedrawWindow(ByVal hWnd As IntPtr, ByVal lprcUpdate As IntPtr, ByVal hrgnUpdate As IntPtr,
                                         ByVal flags As UInteger) As Boolean
    End Function

    ' Open holds for each window handle
    Private Shared ReadOnly Depths As New Dictionary(Of IntPtr, Integer)

#End Region

End Class
