''' <summary>
''' An invisible helper a data grid lays over its list to turn drags on the gaps into rubber band picks. It
''' shares the list's mouse messages with the grid by subclassing rather than covering the list with a second control,
''' so the list's scrollbar keeps working.
''' </summary>
Partial Public MustInherit Class RowBand : Inherits NativeWindow : Implements IRowHost, IDisposable
    Protected ReadOnly Target As Control
    Protected ReadOnly Lasso As RowLasso
    ''' <summary>
    ''' When a press on the list is taken for the lasso.
    ''' </summary>
    Public Event Pressed()

    ''' <summary>
    ''' The handle events let the subclass follow a handle that is made after construction or made
    ''' again. If the handle already exists it is taken at once.
    ''' </summary>
    Protected Sub New(ByVal Target As Control)
        Me.Target = Target
        Me.Lasso = New RowLasso(Me)
        AddHandler Lasso.Finished, Sub() RaiseEvent Finished()
        AddHandler Target.HandleCreated, AddressOf Created
        AddHandler Target.HandleDestroyed, AddressOf Destroyed
        AddHandler Target.Disposed, AddressOf Gone
        If Target.IsHandleCreated Then AssignHandle(Target.Handle)
    End Sub

    ''' <summary>
    ''' Whether the band still hangs over the list.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return Lasso.Active
        End Get
    End Property

    Private Sub Created(sender As Object, e As EventArgs)
        ' Guarded so a handle already assigned is not assigned twice.
        If Handle = IntPtr.Zero Then AssignHandle(Target.Handle)
    End Sub

    Private Sub Destroyed(sender As Object, e As EventArgs)
        ' A handle made again is taken up by Created.
        ReleaseHandle()
    End Sub

    ''' <summary>
    ''' Lets go of the list and ends the lasso.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Target.HandleCreated, AddressOf Created
        RemoveHandler Target.HandleDestroyed, AddressOf Destroyed
        RemoveHandler Target.Disposed, AddressOf Gone
        If Handle <> IntPtr.Zero Then ReleaseHandle()
        Lasso.Dispose()
    End Sub

    ''' <summary>
    ''' When the list goes, so does its usefulness to us.
    ''' </summary>
    Private Sub Gone(sender As Object, e As EventArgs)
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Takes the presses the lasso wants before the list sees them; every other message goes on to the list.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The button up still falls through to the list. Only the lasso's own state is settled
        ' here, and a failure in it must not stop the message.
        If m.Msg = WM_LBUTTONUP AndAlso Lasso.Active Then
            Try : Lasso.Release() : Catch ex As Exception : End Try
        ElseIf m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONDBLCLK Then
            Try
                ' The low 32 bits of LParam hold x in the low word and y in the high word, both
                ' signed. Shifting left then right by 16 sign-extends x, and the arithmetic right
                ' shift gives y. For &H0014000A that is (10, 20), and a low word of &HFFFF gives x
                ' = -1.
                Dim now As Integer = BitConverter.ToInt32(BitConverter.GetBytes(m.LParam.ToInt64), 0)
                Dim spot As New Point(now << 16 >> 16, now >> 16)
                ' A double click or a Ctrl click on a row belongs to the list's own toggling, so
                ' it is never taken for the lasso.
                Dim toggle As Boolean = (Not (RowAt(spot) < 0)) AndAlso
                                        (m.Msg = WM_LBUTTONDBLCLK OrElse (RubberBand.Modifiers.Invoke And Keys.Control) = Keys.Control)
                ' Taken presses return before the base call, so the list never sees them. Once a
                ' drag runs, every further press goes to the lasso.
                If Lasso.Active OrElse (BlankAt(spot) AndAlso Not toggle) Then
                    Target.Focus() : RaiseEvent Pressed() : Lasso.Press(spot) : Return
                End If
            Catch ex As Exception : End Try
        End If
        ' Everything not returned above reaches the list, including presses whose handling threw.
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' True when the press does not land on a row at all.
    ''' </summary>
    Protected MustOverride Function BlankAt(ByVal Spot As Point) As Boolean

    Public ReadOnly Property Surface As Control Implements IRowHost.Surface
        Get
            Return Target
        End Get
    End Property

    Public MustOverride ReadOnly Property RowCount As Integer Implements IRowHost.RowCount
    Public MustOverride ReadOnly Property RowHeight As Integer Implements IRowHost.RowHeight
    Public MustOverride Function ContentTop() As Integer Implements IRowHost.ContentTop
    Public MustOverride Function RowsTop() As Integer Implements IRowHost.RowsTop
    Public MustOverride Sub Mark(ByVal Row As Integer) Implements IRowHost.Mark
    Public MustOverride Sub ScrollRows(ByVal Delta As Integer) Implements IRowHost.ScrollRows
    Public MustOverride Function RoomBelow() As Integer Implements IRowHost.RoomBelow
    Public MustOverride Function RowAt(ByVal Spot As Point) As Integer Implements IRowHost.RowAt
    Public MustOverride Function IsPicked(ByVal Row As Integer) As Boolean Implements IRowHost.IsPicked
    Public MustOverride Sub Pick(ByVal Row As Integer, ByVal Picked As Boolean) Implements IRowHost.Pick
    Public MustOverride Sub PickNone() Implements IRowHost.PickNone
    Public MustOverride Function PickedRows() As IEnumerable(Of Integer) Implements IRowHost.PickedRows
    Public MustOverride Sub BeginChanges() Implements IRowHost.BeginChanges
    Public MustOverride Sub EndChanges() Implements IRowHost.EndChanges

    ''' <summary>
    ''' When the lasso pick settles.
    ''' </summary>
    Public Event Finished()

    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Const WM_LBUTTONUP As Integer = &H202
End Class
