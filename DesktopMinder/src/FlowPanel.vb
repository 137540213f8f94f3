Imports System.ComponentModel
Imports FenreVel

''' <summary>
''' A panel that flows its tiles in wrapping rows or columns, scrolls them on its own glass scrollbars,
''' shows only the tiles near the view, and handles click, keyboard and marquee selection
''' </summary>
Public Class FlowPanel : Inherits System.Windows.Forms.Panel

#Region "Properties"
    Public Const BarThickness As Integer = 12    ' thickness of each scrollbar, in pixels
    Private _Opacity As Integer = 20
    Private _ShadowOffset As Integer = 10
    Private _MultiSelect As Boolean = False
    Private _OpenOnDoubleClick As Boolean = True

    Public MyDesktop As Desktop_Base
    Public MyDesktopTabs As TabControl


    Private _FlowDirection As System.Windows.Forms.FlowDirection = System.Windows.Forms.FlowDirection.LeftToRight
    Private _WrapContents As Boolean = True
    Private WithEvents Bar As New GlassScrollBar     ' scrollbar on the right side
    Private WithEvents Sideways As New GlassScrollBar     ' bottom scrollbar in cross-flow mode, so sideways movement rides its own bar
    Private ReadOnly Natural As New Dictionary(Of Control, Rectangle)    ' each child's own size and flow position, before scrolling
    Private Extent As Size = Size.Empty    ' the bounds of every child, and the padding, as laid out
    Private Placing As Boolean = False    ' guard against the moves of the Items re-entering the layout Events they raise

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, True)
        TabStop = True

        Bar.Orientation = Orientation.Vertical
        Bar.Dock = DockStyle.Right
        Bar.Width = BarThickness
        Bar.SmallChange = 40
        Controls.Add(Bar)

        Sideways.Orientation = Orientation.Horizontal
        Sideways.Dock = DockStyle.Bottom
        Sideways.Height = BarThickness
        Sideways.SmallChange = 40
        Sideways.Visible = False
        Controls.Add(Sideways)
    End Sub


    ''' <summary>
    ''' transparent background for the panel. Opacity: how much to fill the panel background color (fully opaque = can't see thru)
    ''' </summary>
    <DefaultValue(20)>
    <Description("Specifies the opacity of the background. Valid values are 0 (fully transparent) to 100 (fully opaque).")>
    Public Property Opacity As Integer
        Get
            Return _Opacity
        End Get
        Set
            ' The range is 0 to 100 inclusive. Anything else throws before either the panel or the
            ' bars change.
            If Value < 0 OrElse Value > 100 Then Throw New ArgumentOutOfRangeException("Opacity must be between 0 and 100.")
            _Opacity = Value
            Dressed()
            Invalidate()
        End Set
    End Property

    <DefaultValue(True)>
    <Description("Specifies whether an item in the panel should open automatically if double-clicked.")>
    Public Property OpenOnDoubleClick As Boolean
        Get
            Return _OpenOnDoubleClick
        End Get
        Set
            _OpenOnDoubleClick = Value
        End Set
    End Property

    <DefaultValue(10)>
    <Description("Specifies the opacity of the background. Valid values are 0 (fully transparent) to 100 (fully opaque).")>
    Public Property ShadowOffset As Integer
        Get
            Return _ShadowOffset
        End Get
        Set
            If Value < 0 OrElse Value > 30 Then Throw New ArgumentOutOfRangeException("Opacity must be between 0 and 30.")
            _ShadowOffset = Value
        End Set
    End Property

    <DefaultValue(False)>
    <Description("Specifies whether only one, or more than one, item can be selected at once. Valid values are True or False.")>
    Public Property MultiSelect As Boolean
        Get
            Return _MultiSelect
        End Get
        Set
            _MultiSelect = Value
        End Set
    End Property

    ''' <summary>
    ''' which way the tiles flow: LeftToRight/RightToLeft cross from side to side, TopDown/BottomUp stack up and down
    ''' </summary>
    <DefaultValue(GetType(System.Windows.Forms.FlowDirection), "LeftToRight")>
    Public Property FlowDirection As System.Windows.Forms.FlowDirection
        Get
            Return _FlowDirection
        End Get
        Set(value As System.Windows.Forms.FlowDirection)
            ' The panel is laid out again only when the value actually changes.
            If _FlowDirection <> value Then _FlowDirection = value : PerformLayout()
        End Set
    End Property

    ''' <summary>
    ''' when the tiles stop fitting in the width, wrap them onto a fresh row instead of spilling sideways
    ''' </summary>
    <DefaultValue(True)>
    Public Property WrapContents As Boolean
        Get
            Return _WrapContents
        End Get
        Set(value As Boolean)
            If _WrapContents <> value Then _WrapContents = value : PerformLayout()
        End Set
    End Property

    ''' <summary>
    ''' keep the vertical scrollbar visible even while the contents fit, so adjacent panes show the same
    ''' scrollbar and line up at the bottom
    ''' </summary>
    <DefaultValue(True)>
    <Description("Keep the vertical scrollbar visible even when the contents fit, so panes share a common edge.")>
    Public Property AlwaysShowScrollBar As Boolean = True

    ''' <summary>
    ''' whether tiles flow across in rows, so the content scrolls up and down on the side bar.
    ''' The column modes scroll sideways on the bottom bar instead
    ''' </summary>
    Private ReadOnly Property Across As Boolean
        Get
            Return _FlowDirection <> System.Windows.Forms.FlowDirection.TopDown AndAlso _FlowDirection <> System.Windows.Forms.FlowDirection.BottomUp
        End Get
    End Property

    ''' <summary>
    ''' Return the child Controls other than the scrollbars
    ''' </summary>
    ''' <returns>the tiles in the FlowPanel</returns>
    Protected Function Items() As List(Of Control)
        ' Child order is flow order. The scrollbars are excluded so they are never measured or
        ' moved as tiles.
        Return Controls.Cast(Of Control).Where(Function(C) Not TypeOf C Is GlassScrollBar).ToList
    End Function

    ''' <summary>
    ''' drop a ready-made Control onto the canvas, hidden until the layout places it
    ''' </summary>
    ''' <remarks>it doesn't have to find a spot for a new tile, or manage the selection state</remarks>
    Public Sub Adopt(ByVal Item As Control)
        ' The tile stays hidden until Place finds it within a screen of the view.
        If Item IsNot Nothing Then Item.Visible = False : Controls.Add(Item)
    End Sub

    ''' <summary>
    ''' remove and dispose all the items in the FlowPanel
    ''' </summary>
    Public Sub ClearItems()
        LastClicked = Nothing    ' 'last clicked' is meaningless when all of the items are erased

        SuspendLayout()
        Try
            For Each Item In Items() : Controls.Remove(Item) : Item.Dispose() : Next
            Natural.Clear() : Extent = Size.Empty
            ' Natural is emptied before these writes, so any re-place that a value change causes
            ' finds nothing to move.
            Bar.Value = 0 : Sideways.Value = 0    ' nothing left to scroll past
        Finally
            ' No layout is run here, because Natural and Extent were already emptied by hand.
            ResumeLayout(performLayout:=False)
        End Try

        Touch()    ' the selection has been wiped out with the items
    End Sub

#End Region

#Region "Layout Code"

    ''' <summary>
    ''' the client area left over for the tiles once the visible scrollbars are taken out
    ''' </summary>
    Private Function Field() As Rectangle
        ' The size never drops below zero, so a panel squeezed smaller than its bars still yields
        ' a valid rectangle.
        Return New Rectangle(0, 0, Math.Max(0, ClientSize.Width - If(Bar.Visible, Bar.Width, 0)), Math.Max(0, ClientSize.Height - If(Sideways.Visible, Sideways.Height, 0)))
    End Function

    ''' <summary>
    ''' lay the Controls out
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
        ' Place moves and shows tiles, and those moves raise layout events of their own. Returning
        ' here stops them from re-entering the measure-and-place loop.
        If Placing Then Return

        MyBase.OnLayout(levent)

        ' measure and place once, then again whenever a tile has taken a size of its own, up to four times
        Measure() : Place()

        ' There are at most four extra passes, so a tile that keeps changing its own size cannot
        ' loop forever. After the last pass, Natural may still hold a stale size.
        For Remeasure = 0 To 3
            If Not Resized() Then Exit For
            Measure() : Place()
        Next
    End Sub

    ''' <summary>
    ''' a tile has changed its own size since it was measured?
    ''' </summary>
    '''
    ''' <returns>Whether it takes a fresh pass</returns>
    Private Function Resized() As Boolean
        ' Natural holds the size read during the last Measure. A tile that sized itself when shown
        ' or built no longer matches, and its row needs re-measuring.
        For Each Reading In Natural
            If Reading.Key.Size <> Reading.Value.Size Then Return True
        Next
        Return False
    End Function    ' a tile has changed its own size since it was measured?

    ''' <summary>
    ''' read each control into Natural, wrapping the row at the right edge (or the column at the bottom)
    ''' </summary>
    Private Sub Measure()
        Dim Field As Rectangle = Me.Field()
        Dim Left As Integer = Padding.Left    ' where the next tile crosses, from the left
        Dim Top As Integer = Padding.Top    ' where the next tile drops, from the top
        Dim Ridge As Integer = 0    ' how thick the row or column is, so far
        Natural.Clear()

        For Each Item In Items()
            Dim XAcross As Integer = Item.Width + Item.Margin.Horizontal
            Dim XDown As Integer = Item.Height + Item.Margin.Vertical

            If Across Then
                ' A row wraps only when it already holds a tile, so a tile wider than the field
                ' gets a row of its own instead of an empty row. For example, with a field 300
                ' wide, no padding and tiles 120 wide including margins, the third tile starts at
                ' 240, and 240 + 120 > 300, so it wraps.
                If WrapContents AndAlso Left > Padding.Left AndAlso Left + XAcross > Field.Width Then Left = Padding.Left : Top += Ridge : Ridge = 0
                Natural(Item) = New Rectangle(Left + Item.Margin.Left, Top + Item.Margin.Top, Item.Width, Item.Height) : Left += XAcross : Ridge = Math.Max(Ridge, XDown)    ' what's the thickest thing in this pass?
            Else
                If WrapContents AndAlso Top > Padding.Top AndAlso Top + XDown > Field.Height Then Top = Padding.Top : Left += Ridge : Ridge = 0
                Natural(Item) = New Rectangle(Left + Item.Margin.Left, Top + Item.Margin.Top, Item.Width, Item.Height) : Top += XDown : Ridge = Math.Max(Ridge, XAcross)    ' what's the thickest thing in this pass?
            End If
        Next

        ' Top only advances at a wrap, so the last row's thickness is added here. For example, two
        ' rows of 100-high tiles with padding 10 give 10 + 100 + 100 + 10 = 220.
        Extent = If(Not Across, New Size(Left + Ridge + Padding.Right, Field.Height), New Size(Field.Width, Top + Ridge + Padding.Bottom))    ' the whole laid-out area, for the scroll limits

        ' rows scroll on the side bar

        Dim VisibleBar As Boolean = Across AndAlso Extent.Height > Field.Height    ' only a row flow that overflows uses the side bar
        ' Unless AlwaysShowScrollBar is False, the side bar stays docked and keeps its width even
        ' while disabled, so Field() does not change when the content fits. The wheel checks
        ' Enabled before scrolling.
        Bar.Enabled = VisibleBar    ' disable the side bar when it has nothing to scroll
        If Bar.Visible <> (AlwaysShowScrollBar OrElse VisibleBar) Then Bar.Visible = (AlwaysShowScrollBar OrElse VisibleBar)    ' hide it when not asked to stay and not needed
        Bar.LargeChange = Math.Max(1, Field.Height) : Bar.Maximum = If(VisibleBar, Extent.Height - 1, 0)
        ' The value is clamped to 0 through Extent.Height - Field.Height, so content that shrank
        ' cannot leave the view past its end. For example, an extent of 1000 and a field of 400
        ' allow values up to 600.
        Bar.Value = Math.Max(0, Math.Min(Bar.Value, Math.Max(0, Extent.Height - Field.Height)))

        ' columns scroll on the bottom bar

        Dim VisibleSideways As Boolean = Not Across AndAlso Extent.Width > Field.Width    ' only a column flow that overflows uses the bottom bar
        Sideways.LargeChange = Math.Max(1, Field.Width) : Sideways.Maximum = If(VisibleSideways, Extent.Width - 1, 0)
        Sideways.Value = Math.Max(0, Math.Min(Sideways.Value, Math.Max(0, Extent.Width - Field.Width)))

        If Sideways.Visible <> VisibleSideways Then Sideways.Visible = VisibleSideways    ' show it, or hide it, if needed
    End Sub    ' read each control into Natural

    ''' <summary>
    ''' move each control into place: shift its cached place by the live scroll, show the tiles within a
    ''' screen of the view and hide the rest. Redraw is held while a tile without a Handle comes into view
    ''' </summary>
    Private Sub Place()
        If Placing Then Return
        Placing = True

        Dim Shield As Held = Nothing    ' freeze the redraw while new tiles are built
        SuspendLayout()
        Try
            ' The side bar's value counts only in row mode, and the bottom bar's only while it is
            ' shown. A stale value on the other bar therefore never shifts the tiles.
            Dim Pan As New Point(If(Sideways.Visible, Sideways.Value, 0), If(Across, Bar.Value, 0))
            Dim Field As Rectangle = Me.Field()
            ' Widening the field by one full screen on each side keeps the tiles just outside the
            ' view placed and shown, so a short scroll finds them already built. For example, a
            ' 400-pixel-high field becomes a band from -400 to 800.
            If Across Then Field.Inflate(0, Field.Height) Else Field.Inflate(Field.Width, 0)
            Dim ColdStart As Boolean = False
            ' This first pass only looks for a tile entering the band without a window handle.
            ' Redraw is held only in that case, and the scan stops at the first such tile.
            For Each Cached In Natural
                If Cached.Key.IsHandleCreated Then Continue For
                Dim Peek As Rectangle = Cached.Value : Peek.Offset(-Pan.X, -Pan.Y)
                If Field.IntersectsWith(Peek) Then ColdStart = True : Exit For
            Next
            Shield = If(ColdStart, Held.Local(Me), Nothing)
            For Each Cached In Natural
                Dim Item As Control = Cached.Key
                Dim Bound As Rectangle = Cached.Value : Bound.Offset(-Pan.X, -Pan.Y)    ' current place, after the live scroll
                If Field.IntersectsWith(Bound) Then
                    ' tiles near the view get their bounds and are shown
                    If Item.Bounds <> Bound Then Item.Bounds = Bound
                    If Not Item.Visible Then Item.Visible = True
                ElseIf Item.Visible Then
                    ' A hidden tile keeps its last bounds. Natural still holds its flow place, so
                    ' it is placed again when it comes back near the view.
                    Item.Visible = False    ' keeps its layout bounds
                End If
            Next
        Finally
            ResumeLayout(performLayout:=False)
            Placing = False
            ' The shield is disposed last, after layout resumes and Placing is cleared, so the
            ' tiles shown in this pass are in place when redraw returns.
            Shield?.Dispose()
        End Try
    End Sub    ' move each control into place

    ''' <summary>
    ''' re-place and repaint after a scroll, and tell the host
    ''' </summary>
    Private Sub Scrolled()
        ' The repaint includes the child tiles as well as the panel.
        Place() : Invalidate(True) : OnScrolled()
    End Sub

    ''' <summary>
    ''' a host can override this to load more items as the scroll approaches the end
    ''' </summary>
    Protected Overridable Sub OnScrolled() : End Sub

    ''' <summary>
    ''' less than two screens are left to scroll?
    ''' </summary>
    Protected ReadOnly Property NearTheEnd As Boolean
        Get
            Dim Field As Rectangle = Me.Field()
            ' For example, with a field 400 high, an extent of 2000 and a value of 1200, 1200 +
            ' 800 >= 2000, so this is True. In column mode without a bottom bar, the scroll counts
            ' as 0.
            Return If(Across, Bar.Value + 2 * Field.Height >= Extent.Height, (If(Sideways.Visible, Sideways.Value, 0) + 2 * Field.Width >= Extent.Width))
        End Get
    End Property
    ''' <summary>
    ''' either scrollbar moved
    ''' </summary>
    Private Sub Bar_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Bar.ValueChanged, Sideways.ValueChanged
        Scrolled()
    End Sub

    ''' <summary>
    ''' scroll so that the child's tile is shown in the FlowPanel
    ''' </summary>
    ''' <param name="item">child to scroll into view</param>
    Public Sub ScrollIntoView(ByVal Item As Control)
        Dim Bound As Rectangle
        ' A tile not yet measured, such as one just adopted before a layout, has no place to
        ' scroll to.
        If Item Is Nothing OrElse Not Natural.TryGetValue(Item, Bound) Then Return

        Dim Field As Rectangle = Me.Field()
        If Across Then
            If Bound.Top < Bar.Value Then
                Bar.Value = Math.Max(0, Bound.Top - 4)
            ElseIf Bound.Bottom > Bar.Value + Field.Height Then
                ' A 4-pixel gap is kept past the tile's edge, and the value is capped at the last
                ' scroll position.
                Bar.Value = Math.Min(Math.Max(0, Extent.Height - Field.Height), Bound.Bottom - Field.Height + 4)
            End If
        ElseIf Sideways.Visible Then
            If Bound.Left < Sideways.Value Then
                Sideways.Value = Math.Max(0, Bound.Left - 4)
            ElseIf Bound.Right > Sideways.Value + Field.Width Then
                Sideways.Value = Math.Min(Math.Max(0, Extent.Width - Field.Width), Bound.Right - Field.Width + 4)
            End If
        End If
    End Sub    ' scroll so that the child's control is shown in the flowPanel

    ''' <summary>
    ''' the first tile in view, so the scroll can hold its place across a reload
    ''' </summary>
    ''' <remarks>ref'd variable Offset has to be declared in the calling Sub </remarks>
    Protected Function FirstShown(ByRef Offset As Integer) As Control
        Dim Pan As Integer = If(Across, Bar.Value, If(Sideways.Visible, Sideways.Value, 0))
        If Pan <= 0 Then Return Nothing    ' not scrolled, nothing to hold
        For Each Item In Items()
            Dim Bound As Rectangle
            ' Tiles are checked in child order. The first one whose far edge passes the scroll
            ' position is the first row or column still partly in view, so Offset is zero or
            ' negative. For example, Top 380 at scroll 400 gives -20.
            If Natural.TryGetValue(Item, Bound) AndAlso If(Across, Bound.Bottom > Pan, Bound.Right > Pan) Then
                Offset = (If(Across, Bound.Top, Bound.Left)) - Pan   ' keep it pointing to the same Tile, to stay in place
                Return Item
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' scroll so the anchored tile sits at the same offset it had before
    ''' </summary>
    Protected Sub PutFirst(ByVal Item As Control, ByVal Offset As Integer)
        Dim Bound As Rectangle
        If Item IsNot Nothing AndAlso Natural.TryGetValue(Item, Bound) Then
            Dim Field As Rectangle = Me.Field()
            If Across Then
                ' This is the inverse of FirstShown. For example, if the tile now sits at Top 980
                ' with Offset -20, the value becomes 1000, clamped to the scroll range.
                Bar.Value = Math.Max(0, Math.Min(Math.Max(0, Extent.Height - Field.Height), Bound.Top - Offset))
            ElseIf Sideways.Visible Then
                Sideways.Value = Math.Max(0, Math.Min(Math.Max(0, Extent.Width - Field.Width), Bound.Left - Offset))
            End If
        End If
    End Sub

#End Region


#Region "Mouse Wheel code"

    ''' <summary>
    ''' enable scrolling through all items using the mouse wheel
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseWheel(e)

        ' One notch is 120. Integer division drops partial deltas, so a smooth wheel must add up
        ' to a whole notch before anything scrolls. For example, a Delta of -240 gives -2, and the
        ' value rises by 2 * 40 * 3 = 240.
        Dim Scroll As Integer = e.Delta \ 120
        If Scroll = 0 Then Return    ' less than a whole notch

        If Across Then
            ' rows scroll on the side bar, three small steps per notch, and only when there is something to scroll
            If Not Bar.Enabled Then Return
            ' This is the furthest scroll position, the same limit the layout clamps to.
            Dim Bottom As Integer = Math.Max(0, Extent.Height - Field.Height)
            Bar.Value = Math.Max(0, Math.Min(Bottom, Bar.Value - Scroll * Bar.SmallChange * 3))
        ElseIf Sideways.Visible Then
            Dim Right As Integer = Math.Max(0, Extent.Width - Field.Width)
            Sideways.Value = Math.Max(0, Math.Min(Right, Sideways.Value - Scroll * Sideways.SmallChange * 3))
        End If
        Dim Handled As HandledMouseEventArgs = TryCast(e, HandledMouseEventArgs)
        If Handled IsNot Nothing Then Handled.Handled = True    ' eat the event, so a parent container won't scroll too
    End Sub    ' enable scrolling through all items using the mouse wheel

#End Region

#Region "Selection code"

    ' LastClicked is used to configure the behavior of Shift-Click multiselect
    Private LastClicked As FileItemControl = Nothing    ' which UserControl object was last clicked?
    Public Event SelectionChanged()
    Public Event SelectionTouched()    ' the selection may have changed without a click, e.g. when the items were cleared

    Private TouchPosted As Boolean = False

    ''' <summary>
    ''' A call posted by BeginInvoke does not run once the handle is gone. Without this reset,
    ''' TouchPosted would stay True and Touch would never post again.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        TouchPosted = False
        MyBase.OnHandleDestroyed(e)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        TouchPosted = False
        MyBase.OnHandleCreated(e)
    End Sub

    ''' <summary>
    ''' tell interested parties that the selection may have changed underneath
    ''' </summary>
    ''' <remarks>the signal is posted asynchronously to prevent recursion</remarks>
    Friend Sub Touch()
        ' if the async Signal is already outstanding, no need to ask again, until its not
        If TouchPosted OrElse IsDisposed OrElse Not IsHandleCreated Then Return

        ' The flag is cleared inside the callback before the event is raised, so a handler that
        ' calls Touch can post a fresh signal.
        TouchPosted = True
        Try
            BeginInvoke(New Action(Sub()
                                       TouchPosted = False
                                       ' The panel can be disposed between posting and running, so
                                       ' this is checked again here.
                                       If Not IsDisposed Then RaiseEvent SelectionTouched()
                                   End Sub))    ' send signal to recipients
        Catch ex As Exception
            ' BeginInvoke can fail if the handle goes away after the check above. Clearing the
            ' flag lets a later Touch post again.
            TouchPosted = False
        End Try
    End Sub

    ' drag-box (marquee) selection state: where the drag began, which tiles were already selected
    '     when Control was held, and the marquee window itself
    Private Banding As Boolean = False
    Private BandFrom As Point = Point.Empty
    Private ReadOnly Kept As New List(Of FileItemControl)
    Private Band As Marquee = Nothing    ' the drag marquee, a layered window

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' a left-button down on the empty workspace starts a marquee selection

        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso MultiSelect Then
            If Not Focused Then Focus()
            Dim Adding As Boolean = IsControlPressed()

            ' with Control held, the tiles already selected stay selected
            Kept.Clear()
            ' Kept is filled only when Control is held, so a plain drag keeps nothing.
            For Each Item In Controls.OfType(Of FileItemControl)    ' similar in MouseMove
                If Adding AndAlso Item.Selected Then Kept.Add(Item)
            Next

            ' without Control, the drag starts a fresh selection
            If Not Adding Then Cleared()

            ' The start is kept in screen coordinates, like every rectangle compared during the
            ' drag.
            Banding = True : BandFrom = PointToScreen(e.Location)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not Banding OrElse e.Button <> System.Windows.Forms.MouseButtons.Left Then Return

        Dim Box As Rectangle = Spanning(BandFrom, PointToScreen(e.Location))
        Dim Within As Rectangle = Rectangle.Intersect(Box, RectangleToScreen(ClientRectangle))    ' marked selection is limited to what is actually seen
        ' The marquee is not created until the drag passes the system drag size in either
        ' direction, so a plain click on empty space does not flash it.
        If Band Is Nothing AndAlso Box.Width < SystemInformation.DragSize.Width AndAlso Box.Height < SystemInformation.DragSize.Height Then Return

        Shown(Box)

        ' the rectangle is recalculated constantly, so update the selection each time
        Dim Changed As Boolean = False
        For Each Item In Controls.OfType(Of FileItemControl)    ' similar in MouseDown
            ' Tiles kept from a control-drag stay selected whatever the box covers. Any other tile
            ' is selected exactly while it touches the part of the box inside the panel.
            Dim Inside As Boolean = Kept.Contains(Item) OrElse Item.RectangleToScreen(Item.ClientRectangle).IntersectsWith(Within)    ' Within is given in screen coordinates
            If Item.Selected <> Inside Then Item.Selected = Inside : Changed = True
        Next
        If Changed Then RaiseEvent SelectionChanged()
    End Sub    ' set Item selection state to reflect the Controls under the marquee

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Banding is set only by a left-button down with MultiSelect on, so other mouse-ups end
        ' nothing.
        If Not Banding Then Return

        Banding = False
        Kept.Clear()
        Hidden()
    End Sub    ' end the marquee selection

    ''' <summary>
    ''' deselect every tile, and tell the host if anything changed
    ''' </summary>
    Private Sub Cleared()
        Dim Changed As Boolean = False
        For Each Item In Controls.OfType(Of FileItemControl)
            If Item.Selected Then Item.Selected = False : Changed = True
        Next
        If Changed Then RaiseEvent SelectionChanged()
    End Sub

    ''' <summary>
    ''' A rectangle spanning two screen-coordinate points that represent opposite corners,
    ''' regardless of which direction the rectangle was drawn.
    ''' </summary>
    ''' <param name="A">One corner of the rectangle, in screen coordinates</param>
    ''' <param name="B">Another corner of the rectangle, in screen coordinates</param>
    ''' <returns>Rectangle spanning two screen-coordinate points.</returns>
    ''' <remarks>
    ''' Any two points on a rectangle define that rectangle if they represent opposite corners.
    ''' There are two combinations of opposite corners, but this function returns the same rectangle
    ''' regardless of which combination is passed in. 
    ''' 
    ''' If a line segment defined by two points is parallel to the x or y axis, this funciton returns
    ''' an empty rectangle representing that line segment.
    ''' </remarks>
    Private Shared Function Spanning(ByVal A As Point, ByVal B As Point) As Rectangle
        Return New Rectangle(Math.Min(A.X, B.X), Math.Min(A.Y, B.Y), Math.Abs(A.X - B.X), Math.Abs(A.Y - B.Y))
    End Function

    ''' <summary>
    ''' light up Box as Marquee
    ''' </summary>
    Private Sub Shown(ByVal Box As Rectangle)
        ' create the marquee once, then move the same layered window over the part of Box inside the panel
        Try
            ' Setting the owner keeps the marquee above the form it belongs to.
            If Band Is Nothing Then Band = New Marquee : Band.Owner = FindForm()
            Dim Within As Rectangle = Rectangle.Intersect(Box, RectangleToScreen(ClientRectangle))
            ' When the box leaves the panel entirely, the window is hidden but kept for the rest
            ' of the drag.
            If Within.Width <= 0 OrElse Within.Height <= 0 Then Band.Hide() : Return
            Band.Bounds = Within
            If Not Band.Visible Then Band.Show()
        Catch ex As Exception
        End Try
    End Sub    ' display marquee

    ''' <summary>
    ''' remove the marquee
    ''' </summary>
    Private Sub Hidden()
        Try
            If Band IsNot Nothing Then
                Band.Hide()
                ' The window is disposed at the end of every drag, and the next drag builds a new
                ' one.
                Band.Dispose()
            End If
        Catch ex As Exception
        End Try
        ' This is cleared even if Hide or Dispose threw, so the next drag starts fresh.
        Band = Nothing
    End Sub    ' remove marquee

    ''' <summary>
    ''' a tile was left-clicked: update the selection and tell the host
    ''' </summary>
    ''' <param name="sender">Which UserControl is left click</param>
    ''' <param name="e">the click's event arguments</param>
    Public Overridable Sub OnItemLeftClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Choose(sender, e)
        RaiseEvent SelectionChanged()
    End Sub

    ''' <summary>
    ''' select the clicked FileItemControl, following the modifier keys held
    ''' </summary>
    ''' <param name="sender">which Control was clicked</param>
    ''' <param name="e">Mouse Click events</param>
    Private Sub Choose(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Item As FileItemControl = TryCast(sender, FileItemControl)
        If Item Is Nothing Then Return
        If Not Focused Then Focus()

        Choosing(Item, IsControlPressed(), IsShiftPressed())
    End Sub

    ''' <summary>
    ''' select just Item, or extend the selection the way the modifier keys ask for
    ''' </summary>
    '''
    ''' <param name="Item">the tile chosen</param>
    ''' <param name="WithControl">whether the control key is held</param>
    ''' <param name="WithShift">whether the shift key is held</param>
    Public Sub Choosing(ByVal Item As FileItemControl, ByVal WithControl As Boolean, ByVal WithShift As Boolean)
        If Item Is Nothing Then Return
        Dim Members As List(Of FileItemControl) = Controls.OfType(Of FileItemControl).ToList

        ' With MultiSelect off, a control-click deselects every tile, including the one clicked,
        ' because only a click without Control selects it.
        If Not MultiSelect OrElse (Not WithControl AndAlso Not WithShift) Then
            ' a plain click selects only this tile
            For Each Member In Members : Member.Selected = False : Next
            If Not WithControl Then Item.Selected = True
            LastClicked = Item
        ElseIf Not WithShift Then
            ' a control-click toggles the tile
            Item.Selected = Not Item.Selected
            LastClicked = Item
        Else
            ' multiselect, and a shiftkey was pressed
            Dim Origin As FileItemControl = If(LastClicked IsNot Nothing AndAlso Members.Contains(LastClicked), LastClicked, Members.FirstOrDefault)
            Dim From As Integer = Members.IndexOf(Origin)
            Dim Landing As Integer = Members.IndexOf(Item)
            If From < 0 Then From = Landing    ' nothing selected yet to range from: just land on the one clicked

            ' select the range from LastClicked To Item; without the control key, everything else is deselected
            Dim Low As Integer = Math.Min(From, Landing) : Dim High As Integer = Math.Max(From, Landing)
            For Index = 0 To Members.Count - 1
                If Index >= Low AndAlso Index <= High Then
                    Members(Index).Selected = True
                ElseIf Not WithControl Then            ' Shift was pressed
                    Members(Index).Selected = False
                End If
            Next

            ' The anchor stays on the origin, so successive shift-clicks all range from the same
            ' tile.
            LastClicked = Origin    ' leave LastClicked where it is, in case there are more Calls with Shift
        End If
    End Sub

#Region "Keyboard moves the lead (focused) tile"

    ' the lead tile is the one carrying focus, so the arrow keys have something to move. Every move scrolls
    '     it into view and collapses the selection onto it, just as a click does
    Private Lead As FileItemControl = Nothing

    ' every tile in the panel's order. FileItemControl has no Index of its own, so its order is where
    '     it sits among the panel's children
    Private Function ShownTiles() As List(Of FileItemControl)
        Return Controls.OfType(Of FileItemControl).ToList
    End Function

    ' the tile a move starts from: the lead if it is still selected and still in the panel, otherwise the
    '     last selected tile. Nothing when nothing is selected at all
    Private Function Starting(ByVal All As List(Of FileItemControl)) As FileItemControl
        ' Lead is checked against All because a removed tile can still be referenced here.
        Return If(Lead IsNot Nothing AndAlso All.Contains(Lead) AndAlso Lead.Selected, Lead, All.LastOrDefault(Function(T) T.Selected))
    End Function

    ' moving is landing the lead on a tile: collapse the selection onto it, scroll it into view, and tell
    '     the host, exactly as a click would
    Private Function Landed(ByVal Target As FileItemControl, ByVal Extend As Boolean) As Boolean
        If Target Is Nothing Then Return False
        ' extending selects the run from the start tile to the target, the way shift-click builds it
        Choosing(Target, WithControl:=False, WithShift:=Extend AndAlso MultiSelect)
        Lead = Target
        ScrollIntoView(Target)
        RaiseEvent SelectionChanged()
        Return True
    End Function

    ''' <summary>
    ''' Move the lead one way: one tile along the list for Across, or to the nearest row above or
    ''' below for Down, landing on the tile closest to the same column
    ''' </summary>
    Public Function Arrowed(ByVal Across As Integer, ByVal Down As Integer, ByVal Extend As Boolean) As Boolean
        Dim All As List(Of FileItemControl) = ShownTiles()
        If All.Count = 0 Then Return False
        Dim From As FileItemControl = Starting(All)
        If From Is Nothing Then Return Landed(All(0), Extend)
        Dim Toward As FileItemControl = From
        If Across <> 0 Then
            ' one tile over, clamped against the arrow running off the end
            Toward = All(Math.Max(0, Math.Min(All.Count - 1, All.IndexOf(From) + Across)))
        ElseIf Down <> 0 Then
            ' the nearest row in the direction pressed, at the tile closest to the same column
            Dim Spot As Integer = From.Left + From.Width \ 2
            ' Tops within 2 pixels of each other count as the same row. Live bounds are used, but
            ' the comparison is only relative, so the scroll position does not matter.
            Dim Ahead As List(Of FileItemControl) = All.Where(Function(T) If(Down > 0, T.Top > From.Top + 2, T.Top < From.Top - 2)).ToList
            If Ahead.Count > 0 Then
                Dim Top As Integer = If(Down > 0, Ahead.Min(Function(T) T.Top), Ahead.Max(Function(T) T.Top))
                ' Of the tiles in the nearest row, the one whose center is closest to the starting
                ' tile's center wins.
                Toward = Ahead.Where(Function(T) Math.Abs(T.Top - Top) <= 2).OrderBy(Function(T) Math.Abs(T.Left + T.Width \ 2 - Spot)).First
            End If
        End If
        Return Landed(Toward, Extend)
    End Function

    Public Function ChoosingAll() As Boolean
        Dim Everything As List(Of FileItemControl) = ShownTiles()
        If Everything.Count = 0 OrElse Not MultiSelect Then Return False
        For Each Member In Everything : Member.Selected = True : Next
        ' The first tile becomes the anchor only if none exists, so a later shift-click ranges
        ' from it.
        If LastClicked Is Nothing Then LastClicked = Everything(0)
        RaiseEvent SelectionChanged()
        Return True
    End Function

    ''' <summary>
    ''' deselect every tile and drop the lead. Return False when there was nothing selected to let go
    ''' </summary>
    Public Function LettingGoOfAll() As Boolean
        Dim Selected As List(Of FileItemControl) = ShownTiles().Where(Function(T) T.Selected).ToList
        If Selected.Count = 0 Then Return False
        For Each Member In Selected : Member.Selected = False : Next
        Lead = Nothing
        RaiseEvent SelectionChanged()
        Return True
    End Function

    ''' <summary>
    ''' Jump the lead to the first or last tile, and select the run from it to the one already there
    ''' </summary>
    Public Function MovingToEnd(ByVal Last As Boolean, ByVal Extend As Boolean) As Boolean
        Dim All As List(Of FileItemControl) = ShownTiles()
        If All.Count = 0 Then Return False
        Return Landed(If(Last, All(All.Count - 1), All(0)), Extend)
    End Function

    ''' <summary>
    ''' reads the modifier keys; replaceable, so tests can supply their own
    ''' </summary>
    Public Shared Property Modifiers As Func(Of Keys) = Function() Control.ModifierKeys

    Protected Shared Function IsControlPressed() As Boolean
        Return (Modifiers.Invoke() And Keys.Control) = Keys.Control
    End Function    ' is the Control key down?

    Protected Shared Function IsShiftPressed() As Boolean
        Return (Modifiers.Invoke() And Keys.Shift) = Keys.Shift
    End Function    ' is the Shift key down?

    ''' <summary>
    ''' remove a tile from the panel, forgetting it as the shift-click origin
    ''' </summary>
    '''
    ''' <param name="item">the Item which is about to be removed</param>
    Public Sub RemoveItem(ByVal item As FileItemControl)
        ' Lead is not cleared here. Starting ignores a lead that is no longer among the children.
        If ReferenceEquals(LastClicked, item) Then LastClicked = Nothing
        Controls.Remove(item)
    End Sub

#End Region

#End Region

#Region "Visuals"

    Private _Translucent As Boolean = False

    ''' <summary>
    ''' show the desktop wallpaper through the pane, instead of a solid fill
    ''' </summary>
    <DefaultValue(False)>
    <Description("Show the desktop wallpaper through this pane instead of a solid fill.")>
    Public Property Translucent As Boolean
        Set(value As Boolean)
            _Translucent = value
            Dressed()
            Invalidate()
        End Set
        Get
            Return _Translucent
        End Get
    End Property

    ''' <summary>
    ''' pass the translucency, tint and backdrop on to both scrollbars
    ''' </summary>
    Private Sub Dressed()
        For Each Pane In {Bar, Sideways}
            ' The bars get the same backdrop, so the join reads as one surface.
            Pane.Translucent = _Translucent : Pane.Tint = _Opacity : Pane.BackColor = BackColor    ' same backdrop, so the splice reads as one surface
        Next
    End Sub

    ''' <summary>
    ''' spread the backdrop into the scrollbars, so a translucent pane is all of a piece
    ''' </summary>
    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)
        Dressed()
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' time the background painting
        Using Ledger.Timing("pane background painted")
            If _Translucent Then
                WallpaperBackground.Paint(Me, e, _Opacity)    ' the wallpaper, tinted by Opacity
            Else
                MyBase.OnPaintBackground(e)
            End If
        End Using
    End Sub    ' paint the FlowPanel background

    ''' <summary>
    ''' draw the panel's drop shadow
    ''' </summary>
    ''' <param name="g">the Graphics object used to paint the drop shadow</param>
    Public Sub DrawShadow(ByVal g As Graphics)
        ' a translucent black rectangle, offset down and to the right
        Using ShadowBrush As New SolidBrush(System.Drawing.Color.FromArgb(50, Color.Black))
            ' Left and Top are the panel's place in its parent, so g must draw in the parent's
            ' coordinates. The shadow has the panel's own size.
            Dim DestinationRectangle = New Rectangle(Left + _ShadowOffset, Top + _ShadowOffset, Width, Height)
            g.FillRectangle(ShadowBrush, DestinationRectangle)
        End Using
    End Sub

    ''' <summary>
    ''' the drag marquee, a translucent layered window that neither takes focus nor catches the mouse
    ''' </summary>
    Private NotInheritable Class Marquee : Inherits Form

        Public Sub New()
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.None : ShowInTaskbar = False : StartPosition = FormStartPosition.Manual
            BackColor = Color.FromArgb(0, 120, 215) : Opacity = 0.3 : Size = New Size(1, 1)
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                Dim Standard As CreateParams = MyBase.CreateParams
                ' The new flags are ORed onto the base styles, so the standard ones are kept.
                Standard.ExStyle = Standard.ExStyle Or &H8000000 Or &H80 Or &H20
                Return Standard
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' The outline is drawn 1 pixel short, because a drawn rectangle covers one pixel more
            ' than its width and height.
            MyBase.OnPaint(e) : Using Ink As New Pen(Color.FromArgb(0, 84, 153)) : e.Graphics.DrawRectangle(Ink, 0, 0, Width - 1, Height - 1) : End Using
        End Sub
    End Class

#End Region

End Class    'FlowPanel
