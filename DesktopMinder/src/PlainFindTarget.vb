' Adapts a HighlightBox to the IFindTarget interface, so a FindDialog can read its text and
' selection, move the selection to a match, replace text, and mark matches. Every asynchronous
' member does its work at once on the box and hands back an already finished task. The box's
' ReadOnlyChanged and TextChanged events are passed on as LockChanged and TextEdited. After
' Dispose drops the box, IsGone and IsLocked both report True.
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks

''' <summary>
''' A <see cref="FindDialog"/> target over a <see cref="HighlightBox"/>
''' </summary>
Public NotInheritable Class PlainFindTarget
    Implements IFindTarget

    ''' <summary>
    ''' Used to pause and resume the box's drawing
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function


    ''' <summary>
    ''' With a wParam of zero, this message stops the box from repainting, and with one it lets it
    ''' repaint again.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = &HB

    ''' <summary>
    ''' Handles clauses below hook this field's events, and setting it to Nothing in Dispose unhooks
    ''' them.
    ''' </summary>
    Private WithEvents Box As HighlightBox

    Public Sub New(ByVal Editor As HighlightBox)
        Box = Editor
    End Sub

    Public Event LockChanged As EventHandler Implements IFindTarget.LockChanged
    Public Event TextEdited As EventHandler Implements IFindTarget.TextEdited

    Private Sub Box_ReadOnlyChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Box.ReadOnlyChanged
        RaiseEvent LockChanged(Me, e)
    End Sub
    Private Sub Box_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Box.TextChanged
        RaiseEvent TextEdited(Me, e)
    End Sub

    Public ReadOnly Property IsGone() As Boolean Implements IFindTarget.IsGone
        Get
            Return Box Is Nothing OrElse Box.IsDisposed
        End Get
    End Property

    Public ReadOnly Property IsLocked() As Boolean Implements IFindTarget.IsLocked
        Get
            ' A box that is gone also counts as locked.
            Return Box Is Nothing OrElse Box.ReadOnly
        End Get
    End Property

    Public ReadOnly Property IgnoresBreaks() As Boolean Implements IFindTarget.IgnoresBreaks
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The form holding the box
    ''' </summary>
    Public ReadOnly Property OwnerForm() As Form Implements IFindTarget.OwnerForm
        Get
            Return Box.FindForm
        End Get
    End Property

    ''' <summary>
    ''' The box's client area on screen
    ''' </summary>
    Public ReadOnly Property ScreenBounds() As Rectangle Implements IFindTarget.ScreenBounds
        Get
            Return Box.RectangleToScreen(Box.ClientRectangle)
        End Get
    End Property

    ''' <summary>
    ''' The box's whole text
    ''' </summary>
    Public Function TextAsync() As System.Threading.Tasks.Task(Of String) Implements IFindTarget.TextAsync
        Return Task.FromResult(Box.Text)
    End Function

    Public Function SelectionAsync() As Task(Of TextSpan) Implements IFindTarget.SelectionAsync
        Return Task.FromResult(New TextSpan(Box.SelectionStart, Box.SelectionLength))
    End Function

    Public ReadOnly Property Marked() As Integer Implements IFindTarget.Marked
        Get
            Return Box.Marked
        End Get
    End Property

    ''' <summary>
    ''' There is no default pattern in this box
    ''' </summary>
    Public Function SeedAsync() As Task(Of String) Implements IFindTarget.SeedAsync
        Return Task.FromResult("")
    End Function

    Public Function ShowAsync(ByVal Span As TextSpan) As Task Implements IFindTarget.ShowAsync
        Box.Select(Span.Start, Span.Length)
        Box.ScrollToCaret()
        Return Task.CompletedTask
    End Function

    Public Function ReplaceAsync(ByVal Span As TextSpan, ByVal With_ As String) As Task(Of Boolean) Implements IFindTarget.ReplaceAsync
        Box.Select(Span.Start, Span.Length)
        Box.SelectedText = With_
        ' Afterwards the selection covers the new text: replacing span (10, 3) with "abcde"
        ' selects 10 to 15.
        Box.Select(Span.Start, With_.Length)
        Return Task.FromResult(True)
    End Function

    Public Function ReplaceAllAsync(ByVal Spans As System.Collections.Generic.IList(Of TextSpan), ByVal With_ As System.Collections.Generic.IList(Of String), ByVal CaretAt As Integer) As Task(Of Integer) Implements IFindTarget.ReplaceAllAsync
        ' Drawing is paused so the edits do not each repaint, and Finally turns it back on even if
        ' a replacement throws.
        Stilled(True)
        Try
            ' Spans are replaced from last to first, so earlier offsets still hold. For spans at 2
            ' and 8, replacing "foo" with "x" at 8 first leaves 2 valid, while the other order
            ' would move the second span to 6. This relies on the spans being in ascending order
            ' and not overlapping.
            For Count As Integer = Spans.Count - 1 To 0 Step -1
                Box.Select(Spans(Count).Start, Spans(Count).Length)
                Box.SelectedText = With_(Count)
            Next Count
        Finally
            Stilled(False)
        End Try

        ' The text may have shrunk, so CaretAt is capped at the new length: CaretAt 50 with 40
        ' characters left puts the caret at 40.
        Box.Select(Math.Min(CaretAt, Box.TextLength), 0)
        Box.ScrollToCaret()
        ' Each span is replaced, so the count returned is the number of spans.
        Return Task.FromResult(Spans.Count)
    End Function

    Public Function MarkAsync(ByVal Spans As System.Collections.Generic.IList(Of TextSpan)) As Task Implements IFindTarget.MarkAsync
        Box.Mark(Spans)
        Return Task.CompletedTask
    End Function

    Public Function UnmarkAsync() As Task Implements IFindTarget.UnmarkAsync
        Box.Unmark()
        Return Task.CompletedTask
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the reference is released; the box itself is not disposed.
        Box = Nothing
    End Sub

    Private Sub Stilled(ByVal Still As Boolean)
        If Box.IsHandleCreated Then
            ' Without a window handle there is no window to send the message to, so nothing is
            ' done.
            SendMessage(Box.Handle, WM_SETREDRAW, If(Still, IntPtr.Zero, New IntPtr(1)), IntPtr.Zero)
            If Not Still Then
                ' Turning drawing back on does not by itself repaint the edits, so the box is
                ' invalidated.
                Box.Invalidate()
            End If
        End If
    End Sub

End Class
