Imports System.Runtime.InteropServices

Friend Class NoticingList
    Inherits FenreVel.WallpaperListView

    ' A child window's scrollbar delivers its position messages straight to that child's window procedure,
    ' which the embedding trick does not hand to the parent window - so the owner's position memory never
    ' hears about a scroll the user makes with a scrollbar or the keyboard.  Owning the message loop itself
    ' is the only seam left: narrate the movement from here, paint the scroll-family you choose from here,
    ' and deflect the shortcut menu that Windows would otherwise raise all over a borderless embedded list.

    Private Const WM_VSCROLL As Integer = &H115
    Private Const WM_HSCROLL As Integer = &H114
    Private Const WM_MOUSEWHEEL As Integer = &H20A
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_CONTEXTMENU As Integer = &H7B
    Private Const WM_DESTROY As Integer = &H2
    Private Const LVM_GETHEADER As Integer = &H101F
    Private Const WM_PAINT As Integer = &HF
    Private Const LVM_GETTOPINDEX As Integer = 4135
    Private Const LVM_GETCOUNTPERPAGE As Integer = 4136
    Private Const MostIconRows As Integer = 4000

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Public Event Scrolled()
    Public Event HeaderMenuWanted(ByVal Where As Point)
    ' The home card of the shadowed file's mark, keyed by the raw name.
    Public ReadOnly Cloud As New Dictionary(Of String, CloudMarks.Mark)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Under Mono, the list's inner control that paints its items and takes their presses
    ''' (its own window hears no WM_PAINT); Nothing elsewhere.</summary>
    Friend ReadOnly Rows As Control = TryCast(GetType(ListView).GetField("item_control", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(Me), Control)

    Public Sub New()
        ' Where the items are painted by Rows, the cloud badges are painted on its paint.
        If Rows IsNot Nothing Then AddHandler Rows.Paint, Sub(Sender, Painted) If Cloud.Count > 0 Then PaintCloud(Painted.Graphics)
    End Sub

    ''' <summary>Starts renaming the chosen item in place, as F2 does: the focused one when it is
    ''' chosen, else the first chosen.</summary>
    Public Sub EditSelected()
        If Not LabelEdit OrElse SelectedItems.Count = 0 Then Exit Sub
        Dim Row As ListViewItem = If(FocusedItem IsNot Nothing AndAlso FocusedItem.Selected, FocusedItem, SelectedItems(0))
        Row.EnsureVisible()
        Row.BeginEdit()
    End Sub

    ''' <summary>The list's messages: a scroll is told to the owner, the cloud badges are painted
    ''' over the items, and the header's shortcut menu is handed to the owner.</summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_CONTEXTMENU AndAlso OnHeader(m.WParam) Then
            RaiseEvent HeaderMenuWanted(Spot(m.LParam))
            Return
        End If
        MyBase.WndProc(m)
        Select Case m.Msg
            Case WM_VSCROLL, WM_HSCROLL, WM_MOUSEWHEEL, WM_KEYUP
                If Not AncestorIsGoing() Then RaiseEvent Scrolled()
            Case WM_PAINT
                If Cloud.Count > 0 Then PaintCloud()
        End Select
    End Sub

    ''' <summary>Whether the window is the list's header: the one LVM_GETHEADER names, or where
    ''' user32 cannot say (under Mono) the header control the list holds.</summary>
    Private Function OnHeader(Window As IntPtr) As Boolean
        Dim Header As IntPtr = FenreVel.Tried(Function() SendMessage(Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero), IntPtr.Zero)
        If Header <> IntPtr.Zero Then Return Window = Header
        Dim Pressed As Control = Control.FromHandle(Window)
        Return Pressed IsNot Nothing AndAlso Pressed.Parent Is Me AndAlso Pressed.GetType().Name = "HeaderControl"
    End Function

    Private Sub PaintCloud(Optional Onto As Graphics = Nothing)
        Try
            Dim Count As Integer = Items.Count
            If Count = 0 Then Exit Sub
            Dim First As Integer = 0
            ' Icon views, and a paint handed over (Onto), sweep at most MostIconRows items; with 10000
            ' items, indices 0 to 3999.
            Dim Last As Integer = Math.Min(Count, MostIconRows) - 1
            If Onto Is Nothing AndAlso (View = View.Details OrElse View = View.List) Then
                ' LVM_GETTOPINDEX is honest about how far the list has been scrolled sideways, unlike
                ' the old rectangle arithmetic - and the items per page bounds the row sweep underneath
                First = Math.Max(0, SendMessage(Handle, LVM_GETTOPINDEX, IntPtr.Zero, IntPtr.Zero).ToInt32())
                ' The +1 takes in a partly shown row; with top 20 and 15 per page, rows 20 to 36,
                ' cut to the last item.
                Last = Math.Min(Count - 1, First + SendMessage(Handle, LVM_GETCOUNTPERPAGE, IntPtr.Zero, IntPtr.Zero).ToInt32() + 1)
            End If
            Dim Viewport As Rectangle = ClientRectangle
            ' This draws straight onto the window, outside a paint event (unless handed one), so the
            ' clip keeps badges inside the client area.
            Using Own As Graphics = If(Onto Is Nothing, Graphics.FromHwnd(Handle), Nothing)
                Dim Graph As Graphics = If(Onto, Own)
                Graph.SetClip(Viewport)
                For Index As Integer = First To Last
                    Dim Thing As ListViewItem = Items(Index)
                    Dim What As CloudMarks.Mark = CloudMarks.Mark.None
                    ' Only items whose Tag is a String can carry a badge; the lookup ignores case.
                    Dim Name As String = TryCast(Thing.Tag, String)
                    If Name IsNot Nothing AndAlso Cloud.TryGetValue(Name, What) Then
                        Dim Box As Rectangle = Thing.GetBounds(ItemBoundsPortion.Icon)
                        ' Items with no icon area or wholly out of view are skipped.
                        If Box.Width > 0 AndAlso Box.IntersectsWith(Viewport) Then
                            Dim Wide As Integer = CloudMarks.SideFor(Math.Min(Box.Width, Box.Height))
                            CloudMarks.Draw(Graph, Box.Left, Box.Bottom - Wide, Wide, What)
                        End If
                    End If
                Next
            End Using
        Catch Er As Exception
        End Try
    End Sub

    Private Function AncestorIsGoing() As Boolean
        Dim Seek As Control = Parent
        Do While Seek IsNot Nothing
            ' True as soon as any parent is being torn down; false for a list with no parent.
            If Seek.Disposing OrElse Seek.IsDisposed Then Return True
            Seek = Seek.Parent
        Loop
        Return False
    End Function

    Private Function Spot(ByVal Packed As IntPtr) As Point
        Dim Value As Long = Packed.ToInt64()
        ' An lParam of -1 means the menu was asked for from the keyboard and carries no position,
        ' so the badge-free corner 8,8 of the list stands in, turned to screen coordinates.
        If Value = -1L OrElse Value = &HFFFFFFFFL Then Return PointToScreen(New Point(8, 8))
        Dim ScreenX As Integer = CInt(Value And &HFFFFL)
        Dim ScreenY As Integer = CInt((Value >> 16) And &HFFFFL)
        ' Each 16-bit half is signed, since screens left of or above the main one have negative
        ' coordinates; 0xFFF6 becomes 65526, then -10.
        If ScreenX > 32767 Then ScreenX -= 65536
        If ScreenY > 32767 Then ScreenY -= 65536
        Return New Point(ScreenX, ScreenY)
    End Function
End Class
