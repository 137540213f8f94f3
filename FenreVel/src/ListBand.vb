' Lets row-based code work with a ListView's native rows by turning each RowBand query and command
' into Win32 messages sent to the list's handle. Geometry comes from the first row's rectangle and
' the header's window height. Selection and focus are read and written per row through item-state
' messages. Instances come only from Attach, and every member sends to List.Handle, so the list's
' handle must exist before they are used.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>A band ridden over a .NET ListView, its rows as real items.</summary>
Public NotInheritable Class ListBand
    Inherits RowBand

    ''' <summary>The wrapped list</summary>
    Private ReadOnly List As ListView

    Private Sub New(ByVal List As ListView)
        MyBase.New(List)
        Me.List = List
    End Sub

    <StructLayout(LayoutKind.Sequential)>
    Private Structure Rect
        Public Left, Top, Right, Bottom As Integer
    End Structure

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal Window As IntPtr, ByVal Msg As Integer, ByVal W As IntPtr, ByVal L As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function SendRect(ByVal Window As IntPtr, ByVal Msg As Integer, ByVal W As IntPtr, ByRef L As Rect) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(ByVal Window As IntPtr, ByRef Box As Rect) As Boolean
    End Function

    Const LVM_GETITEMRECT As Integer = 4110
    Const LVM_GETNEXTITEM As Integer = 4108
    Const LVM_SCROLL As Integer = 4116
    Const LVM_GETTOPINDEX As Integer = 4135
    Const LVM_GETCOUNTPERPAGE As Integer = 4136
    Const LVM_SETITEMSTATE As Integer = 4139
    Const LVM_GETITEMSTATE As Integer = 4140
    Const LVM_GETHEADER As Integer = 4127
    Const LVM_SETSELECTIONMARK As Integer = 4163
    Const WM_VSCROLL As Integer = 277
    Const SB_ENDSCROLL As Integer = 8
    Const LVIS_FOCUSED As Integer = &H1
    Const LVIS_SELECTED As Integer = &H2
    Const LVNI_SELECTED As Integer = &H2
    Const LVIF_STATE As Integer = &H8
    Const LVIR_BOUNDS As Integer = 0

    ''' <summary>Asks a list to ride its rows.</summary>
    Public Shared Function Attach(ByVal List As ListView) As ListBand
        Return New ListBand(List)
    End Function

    ''' <summary>True when a point lies over no row, or in the first column past the row's text.</summary>
    Protected Overrides Function BlankAt(ByVal Spot As Point) As Boolean

        If List.View <> View.Details OrElse List.MultiSelect = False Then Return False

        Dim Info As ListViewHitTestInfo = List.HitTest(Spot)
        If Info.Item Is Nothing Then Return True 'It falls on no row at all
        Dim Stub As Rectangle = Info.Item.GetBounds(ItemBoundsPortion.Label)
        ' Points left of the label, over the icon or check box, count as part of the row.
        If Spot.X < Stub.Left OrElse List.Columns.Count = 0 Then Return False
        Dim FirstBound As Integer = Info.Item.GetBounds(ItemBoundsPortion.Entire).Left + List.Columns(0).Width
        If Spot.X >= FirstBound Then Return False
        ' The text is measured on a single unbounded line, so Reach is its full width, not a
        ' wrapped width. With the label at x=20 and text 50 pixels wide, points past x=76 are
        ' blank.
        Dim Reach As Integer = TextRenderer.MeasureText(Info.Item.Text, If(Info.Item.Font, List.Font), New Size(Integer.MaxValue, Math.Max(1, Stub.Height)), TextFormatFlags.NoPrefix).Width
        Return Spot.X > Stub.Left + Reach + 6

    End Function

    ''' <summary>
    ''' Asks for row 0's rectangle in client coordinates. The message reads Left as the portion to
    ''' return, so LVIR_BOUNDS must be set before sending.
    ''' </summary>
    Private Function FirstRow() As Rect
        FirstRow = New Rect
        FirstRow.Left = LVIR_BOUNDS
        SendRect(List.Handle, LVM_GETITEMRECT, IntPtr.Zero, FirstRow)
    End Function

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            If List.VirtualMode = False Then Return List.Items.Count
            Return List.VirtualListSize
        End Get
    End Property

    Public Overrides ReadOnly Property RowHeight As Integer
        Get
            ' With no rows there is no first row to measure, so 16 pixels stands in.
            If RowCount = 0 Then Return 16
            Dim Item As Rect = FirstRow()
            Return Math.Max(1, Item.Bottom - Item.Top)
        End Get
    End Property

    Public Overrides Function ContentTop() As Integer
        If RowCount = 0 Then Return 0
        ' Scrolling down moves row 0 above the client area, so its Top goes negative; negating it
        ' gives how far the content has scrolled.
        Return -(FirstRow().Top)
    End Function

    Public Overrides Function RowsTop() As Integer

        ' The header's own window height is the space taken above the rows; 0 when the list has no
        ' header.
        Dim Header As IntPtr = SendMessage(List.Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero)
        If Header = IntPtr.Zero Then Return 0
        Dim Seat As Rect
        GetWindowRect(Header, Seat)
        Return Math.Max(0, Seat.Bottom - Seat.Top)

    End Function

    Public Overrides Sub ScrollRows(ByVal Delta As Integer)
        ' In Details view LVM_SCROLL takes its vertical amount in pixels, so rows are converted
        ' with RowHeight. The end-scroll message that follows lets the list finish the scroll as
        ' if the scrollbar were released.
        SendMessage(List.Handle, LVM_SCROLL, IntPtr.Zero, CType(Delta * RowHeight, IntPtr))
        SendMessage(List.Handle, WM_VSCROLL, CType(SB_ENDSCROLL, IntPtr), IntPtr.Zero)
    End Sub

    Public Overrides Sub Mark(ByVal Row As Integer)
        ' Focuses the row and makes it the selection mark, the anchor for shift-click ranges; the
        ' selection is left as it is.
        SetState(Row, LVIS_FOCUSED, LVIS_FOCUSED)
        SendMessage(List.Handle, LVM_SETSELECTIONMARK, IntPtr.Zero, CType(Row, IntPtr))
    End Sub

    Public Overrides Function RoomBelow() As Integer
        Dim Top As Integer = SendMessage(List.Handle, LVM_GETTOPINDEX, IntPtr.Zero, IntPtr.Zero).ToInt32()
        Dim PerPage As Integer = SendMessage(List.Handle, LVM_GETCOUNTPERPAGE, IntPtr.Zero, IntPtr.Zero).ToInt32()
        ' Counts the rows below the last fully visible one. It goes negative when the page runs
        ' past the end: 100 rows, top index 90 and 12 rows per page give -2.
        Return RowCount - (Top + PerPage)
    End Function

    Public Overrides Function RowAt(ByVal Spot As Point) As Integer
        Dim Info As ListViewHitTestInfo = List.HitTest(Spot)
        If Info.Item Is Nothing Then Return -1
        Return Info.Item.Index
    End Function

    Public Overrides Function IsPicked(ByVal Row As Integer) As Boolean
        Return (SendMessage(List.Handle, LVM_GETITEMSTATE, CType(Row, IntPtr), CType(LVIS_SELECTED, IntPtr)).ToInt32() And LVIS_SELECTED) <> 0
    End Function

    Public Overrides Sub Pick(ByVal Row As Integer, ByVal Picked As Boolean)
        SetState(Row, If(Picked, LVIS_SELECTED, 0), LVIS_SELECTED)
    End Sub

    Public Overrides Sub PickNone()
        SetState(-1, 0, LVIS_SELECTED)
    End Sub

    ''' <summary>
    ''' Builds an LVITEM by hand in 96 zeroed bytes. The mask sits at offset 0, state at offset 12
    ''' and stateMask at offset 16. Only the bits in Mask change. A Row of -1 applies the state to
    ''' every item, which is how PickNone clears the selection.
    ''' </summary>
    Private Sub SetState(ByVal Row As Integer, ByVal State As Integer, ByVal Mask As Integer)
        Dim Item As IntPtr = Marshal.AllocHGlobal(96)
        Try
            For B As Integer = 0 To 95 Step 4
                Marshal.WriteInt32(Item, B, 0)
            Next
            Marshal.WriteInt32(Item, 0, LVIF_STATE)
            Marshal.WriteInt32(Item, 12, State)
            Marshal.WriteInt32(Item, 16, Mask)
            SendMessage(List.Handle, LVM_SETITEMSTATE, CType(Row, IntPtr), Item)
        Finally
            Marshal.FreeHGlobal(Item)
        End Try
    End Sub

    Public Overrides Function PickedRows() As IEnumerable(Of Integer)
        Dim Result As New List(Of Integer)
        Dim At As Integer = -1
        Do
            ' Each call returns the next selected row after At, starting from -1. The loop ends
            ' when the list answers -1.
            At = SendMessage(List.Handle, LVM_GETNEXTITEM, CType(At, IntPtr), CType(LVNI_SELECTED, IntPtr)).ToInt32()
            If At < 0 Then Exit Do
            Result.Add(At)
        Loop
        Return Result
    End Function

    Public Overrides Sub BeginChanges()
        List.BeginUpdate()
    End Sub

    Public Overrides Sub EndChanges()
        List.EndUpdate()
    End Sub

End Class
