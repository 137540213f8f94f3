Imports System.ComponentModel

''' <summary>
''' The thumbnail and zoom bar; dragging a handle narrows or widens the view
''' range around the focal point.
''' </summary>
Public Class ZoomBar : Inherits StretchableContainer

    ''' <summary>
    ''' The view the bar represents.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>
    Public Property View As TimeView
        Set(ByVal value As TimeView)
            '' Passing a different object in moves the connection, and adopting
            '' the view already in place alters nothing.
            If value Is Nothing OrElse ReferenceEquals(value, _View) Then Exit Property
            ' _View is set in New and the setter refuses Nothing, so there is always an old
            ' view to detach from.
            RemoveHandler _View.Changed, AddressOf ViewChanged
            _View = value
            AddHandler _View.Changed, AddressOf ViewChanged
            ' This adopts the new view's range at once, without waiting for its next Changed.
            Sync()
        End Set
        Get
            Return _View
        End Get
    End Property
    Private _View As TimeView

    ''' <summary>
    ''' The selected window, lent to the view so translation can range up to it.
    ''' </summary>
    Private ReadOnly Window As StretchItem = New StretchItem(0, 1, "")
    ''' <summary>
    ''' Syncing is true only inside Sync, so that OnItemChanging can tell a view echo from a
    ''' user drag.
    ''' </summary>
    Private Syncing As Boolean = False

    ''' <summary>
    ''' Pixels left clear at the left edge.
    ''' </summary>
    <Category("Layout"), DefaultValue(0)>
    <Description("Pixels left clear at the left edge.")>
    Public Property LeftInset As Integer
        Get
            Return _LeftInset
        End Get
        Set(ByVal value As Integer)
            ' A negative inset is treated as 0.
            _LeftInset = Math.Max(0, value)
            Invalidate()
        End Set
    End Property
    Private _LeftInset As Integer = 0

    ''' <summary>
    ''' The strip narrowed by LeftInset so the window cannot be dragged into the
    ''' left margin.
    ''' </summary>
    Protected Overrides ReadOnly Property LaneBounds As Rectangle
        Get
            Dim Plain As Rectangle = MyBase.LaneBounds

            '' The inset the edge may give, never overtaking the strip itself.
            Dim Give As Integer = Math.Min(_LeftInset, Math.Max(0, Plain.Width - 1))
            ' Example: a strip 200 wide with an inset of 30 starts 30 further right and is 170
            ' wide. An inset of 500 gives 199, which still leaves a 1-pixel lane.
            Return New Rectangle(Plain.Left + Give, Plain.Top, Plain.Width - Give, Plain.Height)
        End Get
    End Property

    ''' <summary>
    ''' When True the bar scrolls only.
    ''' </summary>
    <Category("Behavior"), DefaultValue(False)>
    <Description("True makes the bar slide the view only, as a scroll bar does.")>
    Public Property ScrollOnly As Boolean
        Set(ByVal value As Boolean)
            '' Drawing the window without its edges, the window becomes no
            ''more than the thumb, and the bar becomes exactly a scroll bar.
            Window.CanStretchStart = Not value
            Window.CanStretchFinish = Not value

            '' Ends square when the bar scrolls, since there is no mark.
            Me.RoundHandles = Not value

            '' And a thumb of its own color, different from the timeline.
            Window.Fill = If(value, Color.FromArgb(96, 96, 96), Color.FromArgb(44, 76, 120))

            '' A lower reach fits a bar that carries no handles of its own to weigh.
            Height = If(value, 16, 28)
            ' The getter reads CanStretchStart, so both stretch flags must keep being set
            ' together here.
            Invalidate()
        End Set
        Get

            '' The mode is read back from the window itself, set once at a time
            '' by the setter.
            Return Not Window.CanStretchStart
        End Get
    End Property

    Public Sub New()

        '' The bar's full reach, with rounded ends on its handles.
        Height = 28
        RoundHandles = True
        SnapDistance = 0  ' disables alignment

        '' A tinted blue-steel window sets the bar apart from the pale strip
        '' behind it.
        Window.Fill = Color.FromArgb(44, 76, 120)

        '' Track the view and hand the window its start.
        _View = New TimeView
        ' The handler is attached before Sync, so the window starts from the view's own range.
        AddHandler _View.Changed, AddressOf ViewChanged
        Sync()

        ' The window is added only after Sync has given it the view's edges.
        Add(Window)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _View IsNot Nothing Then
            ' This detaches from the view, whose Changed event otherwise holds a reference to
            ' the bar and would keep calling Sync on a disposed control.
            RemoveHandler _View.Changed, AddressOf ViewChanged
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Mirrors a change in the view onto the bar.
    ''' </summary>
    Private Sub ViewChanged()
        Sync()
    End Sub

    ''' <summary>
    ''' Fits the window to the view.
    ''' </summary>
    Private Sub Sync()
        ' The flag is raised before any assignment so that each resulting item change is
        ' ignored. Finally lowers it even if an assignment throws.
        Syncing = True
        Try
            ' The bounds and minimum span are set before Start and Finish, so the edges are
            ' placed against the new range.
            Minimum = _View.Minimum
            Maximum = _View.Maximum
            MinimumLength = _View.MinimumSpan
            Window.Start = _View.Start
            Window.Finish = _View.Finish
            Invalidate()
        Finally
            Syncing = False
        End Try
    End Sub

    ''' <summary>
    ''' Hands the window's edges to the view, for an adjustment the user makes.
    ''' </summary>
    Protected Overrides Sub OnItemChanging(ByVal Item As StretchItem, ByVal Grip As StretchGrip)
        MyBase.OnItemChanging(Item, Grip)

        '' The echo of the view's own movement is not sent back into it.
        If Syncing Then Exit Sub
        ' Both edges go over in one call, so the view sees a single range change per
        ' adjustment.
        _View.SetRange(Window.Start, Window.Finish)
    End Sub

    ''' <summary>
    ''' Turns the spot under the pointer into the words of a hover note.
    ''' </summary>
    Protected Overrides Function ItemTip(ByVal Item As StretchItem, ByVal Grip As StretchGrip, ByVal At As Point) As String
        Select Case Grip
            Case StretchGrip.StartEdge
                Return "Zoom: Drag to move where the view begins; a shorter bar shows less, closer up"
            Case StretchGrip.FinishEdge
                Return "Zoom: Drag to move where the view ends; a shorter bar shows less, closer up"
            Case StretchGrip.Body
                Return If(ScrollOnly, "Scroll: Drag to slide the view along the project", "View: Drag to slide the view along the project; drag either end to zoom")
            Case Else
                ' The general tip shows only over empty lane. Outside the lane, or over an
                ' item in an unlisted grip, no tip is given.
                If Item Is Nothing AndAlso LaneBounds.Contains(At) Then
                    Return If(ScrollOnly, "Scroll bar: Drag the bar to slide the view along the project", "Zoom bar: Drag the bar to slide the view along the project, or either of its ends to zoom in or out")
                End If
                Return ""
        End Select
    End Function
End Class
