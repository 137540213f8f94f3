' Draws a scrollable organisation chart of ChartNode boxes in rows and turns mouse and key input
' into selection, drag, menu and open requests that it raises as events. Relayout calls Measure,
' which walks from the roots down the chain of open nodes, wraps each row into bands that fit the
' width, and rebuilds Rows and Boxes. Painting, hit testing, scrolling and key navigation all read
' those two structures in layout coordinates and shift them by AutoScrollPosition. Opening a node
' closes any open sibling, so each row after the first holds the children of the single open node
' above it. Changes to nodes, sizes or the open chain must end in Relayout; colour and caption
' changes only repaint.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' Lays the chart out as rows, one for the roots and one for the children of each
''' open node; a trunk runs from the open parent down to the bus line above the row
''' of its children.
''' </summary>
<DesignerCategory("Code"),
 DefaultEvent(NameOf(OrgChart.NodeSelected))>
Public Class OrgChart
    Inherits ScrollableControl

    ''' <summary>
    ''' The control raises these but never acts on them itself: NodeOpened comes from a double click
    ''' or Enter and does not open anything, so a handler has to call Open.
    ''' </summary>
    Public Event NodeSelected(ByVal Node As ChartNode)
    Public Event NodeOpened(ByVal Node As ChartNode)
    Public Event NodeMenuWanted(ByVal Node As ChartNode, ByVal Location As Point)
    ''' <summary>
    ''' Raised from OpenOne when an opening node has no Children list yet, before its children are
    ''' adopted, so a handler that fills Children synchronously gets them adopted and laid out in
    ''' the same call.
    ''' </summary>
    Public Event ChildrenWanted(ByVal Node As ChartNode)
    Public Event DragStarted(ByVal Node As ChartNode)
    Public Event BareClicked()

    ''' <summary>
    ''' Margin is both the padding round the chart and the drop from a bus line down to the tops of
    ''' the boxes under it.
    ''' </summary>
    Private Const Margin As Integer = 12
    Private Const Drop As Integer = 12
    Private Const LineGap As Integer = 12
    ''' <summary>
    ''' Corner is the box corner radius, and also the offset used for the trunk elbow and the x of
    ''' the band riser.
    ''' </summary>
    Private Const Corner As Integer = 6

    ''' <summary>
    ''' Rows and Boxes are both cleared and rebuilt by every Measure; a node missing from Boxes is
    ''' not on screen, and BoundsOf, ScrollTo and InvalidateBox then do nothing for it.
    ''' </summary>
    Private ReadOnly Rows As New List(Of RowLayout)
    Private ReadOnly Boxes As New Dictionary(Of ChartNode, Placed)
    ''' <summary>
    ''' Total layout height, including the bottom margin, handed to AutoScrollMinSize.
    ''' </summary>
    Private Tall As Integer = 0
    ''' <summary>
    ''' Guards Relayout against re-entry, because changing AutoScrollMinSize can change the client
    ''' size and call back through OnClientSizeChanged.
    ''' </summary>
    Private Relaying As Boolean = False

    ''' <summary>
    ''' Pressed is the node under a left button press until a release, a drag or a double click
    ''' clears it; PressedBare records that the press landed on empty space.
    ''' </summary>
    Private Pressed As ChartNode = Nothing
    Private PressedAt As Point
    Private Dragged As Boolean = False
    Private Hovered As ChartNode = Nothing
    Private ReadOnly Tip As New ToolTip() With {.ShowAlways = True}
    ''' <summary>
    ''' The node next to which a drop strip is drawn, and whether the strip is on its right side.
    ''' </summary>
    Private Marked As ChartNode = Nothing
    Private MarkedAfter As Boolean = False
    Private PressedBare As Boolean = False

    Public Sub New()
        MyBase.New()
        ' UserPaint with double buffering lets OnPaint draw everything without flicker, and
        ' Selectable with TabStop lets the control take focus so that OnKeyDown gets the arrow
        ' keys.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable Or ControlStyles.SupportsTransparentBackColor, True)
        BackColor = SystemColors.Window
        ForeColor = SystemColors.ControlText
        AutoScroll = True
        TabStop = True
        Size = New Size(400, 300)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The tooltip is owned by this control alone, so it is disposed here together with it.
        If disposing Then Tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub

#Region "The data"

    Private _Roots As IList(Of ChartNode) = New List(Of ChartNode)
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Roots As IList(Of ChartNode)
        Get
            Return _Roots
        End Get
        Set(ByVal value As IList(Of ChartNode))
            ' The old roots and all of their open descendants are closed first, so nodes taken out
            ' of the chart do not stay flagged as open.
            For Each Node In _Roots
                Shut(Node)
            Next
            ' The selection is dropped without raising NodeSelected, because the old selected node
            ' may not belong to the new roots.
            If _Selected IsNot Nothing Then _Selected.IsSelected = False
            _Selected = Nothing
            ' A null list becomes an empty one, so Measure and OpenOne can always enumerate
            ' _Roots.
            _Roots = If(value, New List(Of ChartNode))
            For Each Root In _Roots
                ' Roots have no parent; Measure sets this again on every layout, but clearing it
                ' here lets Open stop its ancestor walk at once.
                Root.Parent = Nothing
            Next
            Relayout()
        End Set
    End Property

    Private _Selected As ChartNode = Nothing
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Selected As ChartNode
        Get
            Return _Selected
        End Get
        Set(ByVal value As ChartNode)
            ' Setting the property does not raise NodeSelected; only Choose, reached through mouse
            ' and keys, does.
            If value IsNot _Selected Then
                ' -- move the flag first, then repaint both boxes
                Dim Was As ChartNode = _Selected
                If Was IsNot Nothing Then Was.IsSelected = False
                _Selected = value
                If value IsNot Nothing Then value.IsSelected = True
                ' Both boxes are repainted only if they are laid out at present, because
                ' InvalidateBox finds nothing for a node missing from Boxes.
                InvalidateBox(Was)
                InvalidateBox(value)
            End If
        End Set
    End Property

#End Region

#Region "Opening and closing"

    ' -- Only one node in a row is open at a time: opening a node closes any open
    ' -- sibling, and the children of the open node make up the next row.

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property OpenChain() As IReadOnlyList(Of ChartNode)
        Get
            ' Collects each row's open node from the top down, so the list runs from an open root
            ' to the deepest open node; the last row usually has none open.
            Dim Open As New List(Of ChartNode)
            For Each Row In Rows
                If Row.Open IsNot Nothing Then Open.Add(Row.Open)
            Next
            Return Open
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property RowCount() As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' An index outside zero to RowCount minus one yields an empty list rather than an exception.
    ''' </summary>
    Public Function RowNodes(ByVal Row As Integer) As IReadOnlyList(Of ChartNode)
        Dim Nodes As New List(Of ChartNode)
        If Row >= 0 AndAlso Row < Rows.Count Then
            For Each Place In Rows(Row).Members
                Nodes.Add(Place.Node)
            Next
        End If
        Return Nodes
    End Function

    ''' <summary>Opens a node and, from the top down, any ancestor not yet open, closing
    ''' open siblings on the way, so the node's children are laid down as the next row.</summary>
    Public Sub Open(ByVal Node As ChartNode)
        If Node Is Nothing Then Exit Sub
        ' Ancestors are inserted at the front, so the list runs from the root downward and each
        ' ancestor is opened only after its own parent is open.
        Dim Ancestors As New List(Of ChartNode)
        Dim Ancestor As ChartNode = Node.Parent
        Do While Ancestor IsNot Nothing
            Ancestors.Insert(0, Ancestor)
            Ancestor = Ancestor.Parent
        Loop
        For Each Ancestor In Ancestors
            ' Opening from the top means OpenOne always shuts open siblings within the row that is
            ' actually shown.
            If Not Ancestor.IsOpen Then OpenOne(Ancestor)
        Next
        OpenOne(Node)
        ' One Relayout covers the whole chain instead of one per node opened.
        Relayout()
    End Sub

    ''' <summary>
    ''' Closes every other open node among the siblings, with their open descendants, then flags
    ''' this node open, asks for its children when it has none and adopts them.
    ''' </summary>
    Private Sub OpenOne(ByVal Node As ChartNode)
        If Node.IsOpen Then Exit Sub
        ' A root's siblings are the other roots; other nodes use their parent's Children, which
        ' may be Nothing.
        Dim Sibling As IList(Of ChartNode) = If(Node.Parent Is Nothing, _Roots, Node.Parent.Children)
        If Sibling IsNot Nothing Then
            For Each Child In Sibling
                If Child IsNot Node AndAlso Child.IsOpen Then Shut(Child)
            Next
        End If
        Node.IsOpen = True
        If Node.Children Is Nothing Then RaiseEvent ChildrenWanted(Node)
        ' Adopt runs after ChildrenWanted, so children a handler filled in during the event get
        ' this node as their parent.
        Adopt(Node)
    End Sub

    Public Sub Close(ByVal Node As ChartNode)
        If Node Is Nothing OrElse Not Node.IsOpen Then Exit Sub
        Shut(Node)
        Relayout()
    End Sub

    ''' <summary>
    ''' Closes the node and, recursively, every open node below it, so nothing deep in the tree
    ''' stays open once its ancestor is shut.
    ''' </summary>
    Private Shared Sub Shut(ByVal Node As ChartNode)
        Node.IsOpen = False
        If Node.Children Is Nothing Then Exit Sub
        For Each Child In Node.Children
            If Child.IsOpen Then Shut(Child)
        Next
    End Sub

    ''' <summary>
    ''' Points each child's Parent back at this node; Escape, Open and OpenOne all rely on Parent.
    ''' </summary>
    Private Shared Sub Adopt(ByVal Node As ChartNode)
        If Node.Children Is Nothing Then Exit Sub
        For Each Child In Node.Children
            Child.Parent = Node
        Next
    End Sub

    ''' <summary>Give a node a fresh set of children -- the work of a search or a
    ''' re-scan -- adopting them and laying the chart out again.</summary>
    Public Sub Refill(ByVal Node As ChartNode)
        ' The caller has already replaced the children; they only need their Parent set before the
        ' chart is measured again.
        If Node IsNot Nothing Then Adopt(Node)
        Relayout()
    End Sub

    ''' <summary>
    ''' A caption change repaints only this box and does not resize it; text that does not fit is
    ''' ellipsised by PaintBox.
    ''' </summary>
    Public Sub Rename(ByVal Node As ChartNode, ByVal Caption As String)
        If Node Is Nothing Then Exit Sub
        Node.Caption = Caption
        InvalidateBox(Node)
    End Sub

    Public Sub SetPicture(ByVal Node As ChartNode, ByVal Picture As Image)
        If Node Is Nothing Then Exit Sub
        Node.Picture = Picture
        InvalidateBox(Node)
    End Sub

    Public Sub SetDim(ByVal Node As ChartNode, ByVal IsDim As Boolean)
        If Node Is Nothing Then Exit Sub
        Node.Dim = IsDim
        InvalidateBox(Node)
    End Sub

    Public Sub ScrollTo(ByVal Node As ChartNode)
        Dim Place As Placed = Nothing
        If Node Is Nothing OrElse Not Boxes.TryGetValue(Node, Place) Then Exit Sub
        ' AutoScrollPosition reads back negative when scrolled, so negating it gives how far down
        ' the view starts in layout coordinates.
        Dim Top As Integer = -AutoScrollPosition.Y
        Dim Height As Integer = ClientSize.Height
        ' Scrolls only as far as needed, keeping a margin of space round the box. For example,
        ' with the view at 0 and 300 high, a box at 500 to 556 sets the position to 556 + 12 - 300
        ' = 268.
        If Place.Box.Top - Margin < Top Then
            ' X stays 0 because AutoScrollMinSize is always given a width of 0, so the chart never
            ' scrolls sideways.
            AutoScrollPosition = New Point(0, Math.Max(0, Place.Box.Top - Margin))
        ElseIf Place.Box.Bottom + Margin > Top + Height Then
            AutoScrollPosition = New Point(0, Math.Max(0, Place.Box.Bottom + Margin - Height))
        End If
        Invalidate()
    End Sub

    Public Function NodeAt(ByVal Where As Point) As ChartNode
        Dim Place As Placed = PlaceAt(Where)
        Return If(Place Is Nothing, Nothing, Place.Node)
    End Function

    Public Function BoundsOf(ByVal Node As ChartNode) As Rectangle
        Dim Place As Placed = Nothing
        ' Returns client coordinates: the stored box in layout coordinates is shifted by the
        ' scroll offset, and Rectangle.Empty means the node is not laid out.
        If Node Is Nothing OrElse Not Boxes.TryGetValue(Node, Place) Then Return Rectangle.Empty
        Dim Box As Rectangle = Place.Box
        Box.Offset(AutoScrollPosition)
        Return Box
    End Function

    Private Function PlaceAt(ByVal Where As Point) As Placed
        ' Converts client coordinates to layout coordinates by undoing the scroll offset, the
        ' reverse of BoundsOf.
        Dim At As Point = New Point(Where.X - AutoScrollPosition.X, Where.Y - AutoScrollPosition.Y)
        For Each Row In Rows
            ' Rows are tested on their vertical span first so that only one row's boxes are
            ' searched.
            If At.Y < Row.Top OrElse At.Y >= Row.Bottom Then Continue For
            For Each Place In Row.Members
                If Place.Box.Contains(At) Then Return Place
            Next
        Next
        Return Nothing
    End Function

    Private Sub InvalidateBox(ByVal Node As ChartNode)
        Dim Where As Rectangle = BoundsOf(Node)
        If Where.IsEmpty Then Exit Sub
        ' A few pixels round the box are repainted too, so pixels drawn along its edge are
        ' covered.
        Where.Inflate(3, 3)
        Invalidate(Where)
    End Sub

#End Region

#Region "The look"

    Private _BoxWidth As Integer = 190
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BoxWidth As Integer
        Get
            Return _BoxWidth
        End Get
        Set(ByVal value As Integer)
            ' Each size setter clamps to a lower bound and lays out again; the colour setters
            ' below only repaint.
            _BoxWidth = Math.Max(40, value)
            Relayout()
        End Set
    End Property

    Private _BoxHeight As Integer = 56
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BoxHeight As Integer
        Get
            Return _BoxHeight
        End Get
        Set(ByVal value As Integer)
            _BoxHeight = Math.Max(24, value)
            Relayout()
        End Set
    End Property

    Private _RowGap As Integer = 36
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property RowGap As Integer
        Get
            Return _RowGap
        End Get
        Set(ByVal value As Integer)
            _RowGap = Math.Max(16, value)
            Relayout()
        End Set
    End Property

    Private _BoxGap As Integer = 14
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BoxGap As Integer
        Get
            Return _BoxGap
        End Get
        Set(ByVal value As Integer)
            _BoxGap = Math.Max(0, value)
            Relayout()
        End Set
    End Property

    Private _BoxColor As Color = SystemColors.Window
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BoxColor As Color
        Get
            Return _BoxColor
        End Get
        Set(ByVal value As Color)
            _BoxColor = value
            Invalidate()
        End Set
    End Property

    Private _BoxBorderColor As Color = SystemColors.ControlDark
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BoxBorderColor As Color
        Get
            Return _BoxBorderColor
        End Get
        Set(ByVal value As Color)
            _BoxBorderColor = value
            Invalidate()
        End Set
    End Property

    Private _LineColor As Color = SystemColors.ControlDark
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LineColor As Color
        Get
            Return _LineColor
        End Get
        Set(ByVal value As Color)
            _LineColor = value
            Invalidate()
        End Set
    End Property

    Private _SelectionColor As Color = SystemColors.Highlight
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectionColor As Color
        Get
            Return _SelectionColor
        End Get
        Set(ByVal value As Color)
            _SelectionColor = value
            Invalidate()
        End Set
    End Property

    Private _SelectionTextColor As Color = SystemColors.HighlightText
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectionTextColor As Color
        Get
            Return _SelectionTextColor
        End Get
        Set(ByVal value As Color)
            _SelectionTextColor = value
            Invalidate()
        End Set
    End Property

    Private _DimTextColor As Color = SystemColors.GrayText
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DimTextColor As Color
        Get
            Return _DimTextColor
        End Get
        Set(ByVal value As Color)
            _DimTextColor = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "The layout"

    Public Sub Relayout()
        ' A call that comes in while a layout is already under way returns at once, leaving the
        ' outer call to finish.
        If Relaying Then Exit Sub
        Relaying = True
        Try
            Using Held.Local(Me)
                Dim Wide As Integer = ClientSize.Width
                ' The first measurement uses the width before the vertical scroll bar responds to
                ' the new height.
                Measure(Wide)
                AutoScrollMinSize = New Size(0, Tall)
                ' -- a vertical bar left over from the old range makes the control
                ' -- a little narrower, so one more measurement settles it.
                If ClientSize.Width <> Wide Then Measure(ClientSize.Width) : AutoScrollMinSize = New Size(0, Tall)
            End Using
        Finally
            Relaying = False
        End Try
        ' A selected node that is no longer laid out, for example below a node just closed, is
        ' quietly deselected without raising NodeSelected.
        If _Selected IsNot Nothing AndAlso Not Boxes.ContainsKey(_Selected) Then
            _Selected.IsSelected = False : _Selected = Nothing
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Rebuilds Rows and Boxes for a given client width: the roots form row 0 and each further row
    ''' holds the children of the one open node in the row above. Each row wraps into bands of
    ''' Across boxes, every band but the root row's has a bus line Margin above its boxes, and the
    ''' trunk and elbow fields record how that row joins its parent.
    ''' </summary>
    Private Sub Measure(ByVal Wide As Integer)
        Rows.Clear()
        Boxes.Clear()
        ' Counts how many boxes fit across between the margins, each but the last followed by a
        ' gap. With width 432, boxes of 190 and gaps of 14: (432 - 24 + 14) \ 204 = 2; at width
        ' 400 it is 1, and never less than 1.
        Dim Across As Integer = Math.Max(1, (Wide - Margin * 2 + _BoxGap) \ (_BoxWidth + _BoxGap))
        Dim Top As Integer = Margin
        Dim Row As IList(Of ChartNode) = _Roots
        Dim Parent As ChartNode = Nothing
        Dim Above As Placed = Nothing
        Dim Depth As Integer = 0
        Do While Row IsNot Nothing AndAlso Row.Count > 0
            Dim Laid As New RowLayout()
            Laid.RiserX = Corner
            For Each Node In Row
                ' Parents are set again on every layout, so a row's Parent links always match what
                ' is shown even if Adopt was skipped.
                Node.Parent = Parent
                If Node.IsOpen Then
                    ' The first open node in the row wins and any later open one is shut, keeping
                    ' the chain a single path down.
                    If Laid.Open Is Nothing Then Laid.Open = Node Else Shut(Node)
                End If
            Next
            If Above IsNot Nothing Then
                Dim PrevLaid As RowLayout = Rows(Rows.Count - 1)
                ' -- the trunk drops from the middle of the parent box; when the parent's
                ' -- row runs on below it, the trunk turns along to the right hand edge.
                Laid.TrunkX = Above.Box.Left + Above.Box.Width \ 2
                ' The trunk starts at the bottom of the parent box, not at the row's Top, so
                ' painting culls rows on TrunkTop.
                Laid.TrunkTop = Above.Box.Bottom
                ' When the parent is not in the last band of its row, a straight trunk would cross
                ' the boxes below it; instead the trunk drops Corner pixels into the band gap,
                ' runs right to Wide minus Corner, which is right of every box, and comes down
                ' there.
                If Above.Box.Bottom < PrevLaid.Bottom Then
                    Laid.ElbowY = Above.Box.Bottom + Corner
                    Laid.ElbowX = Wide - Corner
                End If
                ' The bus of this row sits RowGap minus Margin below the previous row and its
                ' boxes a further Margin down, so the boxes of two rows are exactly RowGap apart:
                ' 36 by default.
                Top = PrevLaid.Bottom + (_RowGap - Margin)
            End If
            Laid.Top = Top
            ' Bands is the ceiling of Count over Across; for example 5 children with 2 across make
            ' 3 bands.
            Dim Bands As Integer = (Row.Count + Across - 1) \ Across
            For Band As Integer = 0 To Bands - 1
                Dim LineAt As New BusLine()
                ' The root row has no parent, so its bands keep BusY at -1 and the boxes start at
                ' Top; every other band puts its bus at Top and its boxes Margin lower.
                If Depth = 0 Then LineAt.BoxTop = Top Else LineAt.BusY = Top : LineAt.BoxTop = Top + Margin
                For Slot As Integer = 0 To Across - 1
                    Dim At As Integer = Band * Across + Slot
                    If At >= Row.Count Then Exit For
                    Dim Place As New Placed With {.Node = Row(At), .Box = New Rectangle(Margin + Slot * (_BoxWidth + _BoxGap), LineAt.BoxTop, _BoxWidth, _BoxHeight), .Row = Depth, .Index = At}
                    Laid.Members.Add(Place)
                    Boxes(Place.Node) = Place
                    ' Each drop is the horizontal centre of a box, where its short line meets the
                    ' bus.
                    LineAt.Drops.Add(Place.Box.Left + _BoxWidth \ 2)
                Next
                ' -- the first band's bar reaches the trunk; the others start at the riser
                Dim Stem As Integer = If(Laid.ElbowX >= 0, Laid.ElbowX, Laid.TrunkX)
                If Band = 0 Then
                    LineAt.BusLeft = Math.Min(Stem, LineAt.Drops(0))
                    ' With several bands the first bar also reaches left to the riser, which links
                    ' it to the bars of the lower bands.
                    If Bands > 1 Then LineAt.BusLeft = Math.Min(LineAt.BusLeft, Laid.RiserX)
                    LineAt.BusRight = Math.Max(Stem, LineAt.Drops(LineAt.Drops.Count - 1))
                Else
                    LineAt.BusLeft = Laid.RiserX
                    LineAt.BusRight = LineAt.Drops(LineAt.Drops.Count - 1)
                End If
                Laid.Lines.Add(LineAt)
                ' Bands follow each other LineGap apart. With Top T, 2 bands and default sizes,
                ' band 0 has its bus at T and boxes at T + 12 to T + 68, and band 1 has its bus at
                ' T + 80 and boxes at T + 92, so Bottom is T + 148.
                Top = LineAt.BoxTop + _BoxHeight
                If Band < Bands - 1 Then Top += LineGap
            Next
            Laid.Bottom = Top
            Rows.Add(Laid)
            ' The loop ends at the first row without an open node, so rows below a closed node are
            ' never measured.
            If Laid.Open Is Nothing Then Exit Do
            Parent = Laid.Open
            Above = Boxes(Laid.Open)
            Row = Laid.Open.Children
            Depth += 1
        Loop
        ' Tall is the Top reached after the last band plus the bottom margin; with no roots, no
        ' rows are laid and it is just twice Margin.
        Tall = Top + Margin
    End Sub

    Protected Overrides Sub OnClientSizeChanged(ByVal e As EventArgs)
        MyBase.OnClientSizeChanged(e)
        ' Skipped during Relayout, whose own second measurement already handles a width change
        ' caused by the scroll bar.
        If Not Relaying Then Relayout()
    End Sub

    Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
        MyBase.OnScroll(se)
        ' Scrolling moves every line and box, so the whole client area is repainted instead of
        ' relying on the scrolled pixels.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Invalidate()
    End Sub

#End Region

#Region "Drawing"

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim Surface As Graphics = e.Graphics
        Surface.SmoothingMode = SmoothingMode.AntiAlias
        Surface.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim Shift As Point = AutoScrollPosition
        Dim Clip As Rectangle = e.ClipRectangle
        ' The clip rectangle is moved into layout coordinates so it can be compared with the
        ' stored rows and boxes directly.
        Clip.Offset(-Shift.X, -Shift.Y)
        Using Ink As New Pen(_LineColor, 1)
            For Each Row In Rows
                ' Lines are drawn before boxes so boxes sit on top; the root row has no trunk and
                ' is skipped, and a row is culled on TrunkTop because its trunk starts up in the
                ' parent's row.
                If Row.TrunkX < 0 OrElse Row.Bottom < Clip.Top OrElse Row.TrunkTop > Clip.Bottom Then Continue For
                Dim LineAt As BusLine = Row.Lines(0)
                ' With an elbow, the trunk is three segments: down to ElbowY, right to ElbowX,
                ' then down to the first bus.
                If Row.ElbowX >= 0 Then
                    Surface.DrawLine(Ink, Row.TrunkX + Shift.X, Row.TrunkTop + Shift.Y, Row.TrunkX + Shift.X, Row.ElbowY + Shift.Y)
                    Surface.DrawLine(Ink, Row.TrunkX + Shift.X, Row.ElbowY + Shift.Y, Row.ElbowX + Shift.X, Row.ElbowY + Shift.Y)
                    Surface.DrawLine(Ink, Row.ElbowX + Shift.X, Row.ElbowY + Shift.Y, Row.ElbowX + Shift.X, LineAt.BusY + Shift.Y)
                Else
                    Surface.DrawLine(Ink, Row.TrunkX + Shift.X, Row.TrunkTop + Shift.Y, Row.TrunkX + Shift.X, LineAt.BusY + Shift.Y)
                End If
                If Row.Lines.Count > 1 Then
                    Dim Last As BusLine = Row.Lines(Row.Lines.Count - 1)
                    ' The riser at RiserX joins the first band's bus to the last one; each lower
                    ' bar begins at RiserX, so it touches this line.
                    Surface.DrawLine(Ink, Row.RiserX + Shift.X, LineAt.BusY + Shift.Y, Row.RiserX + Shift.X, Last.BusY + Shift.Y)
                End If
                For Each LoopLine In Row.Lines
                    Surface.DrawLine(Ink, LoopLine.BusLeft + Shift.X, LoopLine.BusY + Shift.Y, LoopLine.BusRight + Shift.X, LoopLine.BusY + Shift.Y)
                    For Each Tail In LoopLine.Drops
                        ' Each drop runs from its band's bus down to the top of the box it leads
                        ' to.
                        Surface.DrawLine(Ink, Tail + Shift.X, LoopLine.BusY + Shift.Y, Tail + Shift.X, LoopLine.BoxTop + Shift.Y)
                    Next
                Next
            Next
        End Using
        For Each Row In Rows
            If Row.Bottom < Clip.Top OrElse Row.Top > Clip.Bottom Then Continue For
            For Each Place In Row.Members
                If Place.Box.IntersectsWith(Clip) Then PaintBox(Surface, Place, Shift)
            Next
        Next
        ' -- show where a dragged node would land
        Dim Mark As Placed = Nothing
        ' The strip is drawn only while the marked node is laid out, so marking a node in a closed
        ' branch shows nothing.
        If Marked IsNot Nothing AndAlso Boxes.TryGetValue(Marked, Mark) Then
            ' A 4 pixel strip sits 2 pixels outside the box, at Right + 2 when after or Left - 6
            ' when before, so it lands in the gap between boxes.
            Dim Strip As Rectangle = New Rectangle(If(MarkedAfter, Mark.Box.Right + 2, Mark.Box.Left - 6) + Shift.X, Mark.Box.Top + Shift.Y, 4, Mark.Box.Height)
            Using Ink As New SolidBrush(SelectionColor)
                Surface.FillRectangle(Ink, Strip)
            End Using
        End If
    End Sub

    Public Sub MarkDrop(ByVal Node As ChartNode, Optional ByVal After As Boolean = False)
        ' Calling again with the same node and side does not repaint; Nothing clears the mark
        ' whatever After says.
        If Node Is Marked AndAlso (Node Is Nothing OrElse After = MarkedAfter) Then Exit Sub
        Marked = Node : MarkedAfter = After
        Invalidate()
    End Sub

    ''' <summary>The place a dragged node would land, or nothing when none is marked</summary>
    Public ReadOnly Property DropMark As Tuple(Of ChartNode, Boolean)
        Get
            ' Item2 is True when the drop would go after the marked node rather than before it.
            Return If(Marked Is Nothing, Nothing, Tuple.Create(Of ChartNode, Boolean)(Marked, MarkedAfter))
        End Get
    End Property

    Private Sub PaintBox(ByVal Surface As Graphics, ByVal Place As Placed, ByVal Shift As Point)
        Dim Node As ChartNode = Place.Node
        Dim Box As Rectangle = Place.Box
        Box.Offset(Shift)
        Dim Picked As Boolean = Node.IsSelected
        ' The shape is one pixel narrower and shorter so the border pen's right and bottom edges
        ' land inside the box.
        Dim Shape As Rectangle = New Rectangle(Box.X, Box.Y, Box.Width - 1, Box.Height - 1)
        Using Round As GraphicsPath = Rounded(Shape, Corner)
            Using Fill As New SolidBrush(If(Picked, _SelectionColor, _BoxColor))
                Surface.FillPath(Fill, Round)
            End Using
            ' -- an open node that is not selected gets a thicker ring in the selection colour
            If Node.IsOpen AndAlso Not Picked Then
                Dim Inset As Rectangle = Shape
                Inset.Inflate(-1, -1)
                Using Ring As New Pen(_SelectionColor, 2)
                    Using RoundIn As GraphicsPath = Rounded(Inset, Corner - 1)
                        Surface.DrawPath(Ring, RoundIn)
                    End Using
                End Using
            Else
                Using Ink As New Pen(_BoxBorderColor, 1)
                    Surface.DrawPath(Ink, Round)
                End Using
            End If
        End Using
        Dim NameLeft As Integer = Box.X + 8
        If Node.Picture IsNot Nothing Then
            ' The picture sits in a square inset 6 pixels from the top left, BoxHeight - 12 wide;
            ' with the default 56 that is 44, and the caption starts 6 pixels right of it.
            Dim Side As Integer = _BoxHeight - 12
            Dim Slot As Rectangle = New Rectangle(Box.X + 6, Box.Y + 6, Side, Side)
            PaintPicture(Surface, Node.Picture, Slot, Node.Dim)
            NameLeft = Slot.Right + 6
        End If
        Dim Words As String = Node.Caption
        If Words <> "" Then
            ' Selection colour wins over dim, and both Dim and Muted nodes use the dim colour;
            ' Muted also switches to italic.
            Dim Tone As Color = If(Picked, _SelectionTextColor, If(Node.Dim OrElse Node.Muted, _DimTextColor, ForeColor))
            Dim Face As Font = If(Node.Muted, New Font(Font, FontStyle.Italic), Font)
            Dim Flags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis Or
                                           TextFormatFlags.TextBoxControl Or TextFormatFlags.NoPadding
            ' At most two lines of the control font fit, or less if the box is shorter; the
            ' measured height is capped at this and the text is centred vertically within the box.
            Dim TopSpace As Integer = Math.Min(Font.Height * 2, Box.Height - 8)
            Dim TextWide As Integer = Math.Max(1, Box.Right - 8 - NameLeft)
            Dim Lines As Size = TextRenderer.MeasureText(Surface, Words, Face, New Size(TextWide, TopSpace), Flags)
            Dim Height As Integer = Math.Min(TopSpace, Lines.Height)
            Dim Where As Rectangle = New Rectangle(NameLeft, Box.Y + (Box.Height - Height) \ 2, TextWide, Height)
            TextRenderer.DrawText(Surface, Words, Face, Where, Tone, Flags)
            ' Only an italic font made here is disposed; the control's own Font must stay alive.
            If Not ReferenceEquals(Face, Font) Then Face.Dispose()
        End If
        ' -- a chevron along the bottom says there is something below
        If Node.HasChildren Then
            Dim MidX As Integer = Box.X + Box.Width \ 2
            Dim Low As Integer = Box.Bottom - 4
            Using Ink As New Pen(If(Picked, _SelectionTextColor, _LineColor), 1.5)
                Ink.LineJoin = LineJoin.Round
                Surface.DrawLines(Ink, {New Point(MidX - 4, Low - 4), New Point(MidX, Low), New Point(MidX + 4, Low - 4)})
            End Using
        End If
    End Sub

    Private Shared Sub PaintPicture(ByVal Surface As Graphics, ByVal Picture As Image, ByVal Slot As Rectangle, ByVal Faint As Boolean)
        Dim SourceWide As Integer, SourceHigh As Integer
        ' If reading the picture's size throws, the picture is skipped instead of breaking the
        ' paint.
        Try
            SourceWide = Picture.Width : SourceHigh = Picture.Height
        Catch ex As Exception
            Exit Sub
        End Try
        If SourceWide <= 0 OrElse SourceHigh <= 0 Then Exit Sub
        ' Scales by the smaller ratio so the whole picture fits the slot without distortion, then
        ' centres it. For example, 100 by 50 in a 44 slot gives 0.44, a 44 by 22 target placed 11
        ' pixels down.
        Dim Factor As Double = Math.Min(Slot.Width / SourceWide, Slot.Height / SourceHigh)
        Dim Target As Rectangle = New Rectangle(0, 0, Math.Max(1, CInt(SourceWide * Factor)), Math.Max(1, CInt(SourceHigh * Factor)))
        Target.X = Slot.X + (Slot.Width - Target.Width) \ 2
        Target.Y = Slot.Y + (Slot.Height - Target.Height) \ 2
        Dim OldStyle As InterpolationMode = Surface.InterpolationMode
        Surface.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        Try
            If Faint Then
                Using Ghost As New Imaging.ImageAttributes()
                    ' Matrix33 scales the alpha channel, so a dim picture is drawn at half its
                    ' opacity.
                    Dim Fade As New Imaging.ColorMatrix() With {.Matrix33 = 0.5F}
                    Ghost.SetColorMatrix(Fade, Imaging.ColorMatrixFlag.Default, Imaging.ColorAdjustType.Bitmap)
                    Surface.DrawImage(Picture, Target, 0, 0, SourceWide, SourceHigh, GraphicsUnit.Pixel, Ghost)
                End Using
            Else
                Surface.DrawImage(Picture, Target)
            End If
        Catch ex As Exception
            ' -- a picture that cannot be drawn is no reason to take the chart down with it.
        Finally
            ' The interpolation mode is restored even when drawing fails, so later drawing on the
            ' shared surface is unaffected.
            Surface.InterpolationMode = OldStyle
        End Try
    End Sub

    Private Shared Function Rounded(ByVal R As Rectangle, ByVal Radius As Integer) As GraphicsPath
        Dim Path As New GraphicsPath()
        ' The diameter is capped at the smaller side of the rectangle and kept at least 1, so very
        ' small boxes still give valid arcs.
        Dim Diameter As Integer = Math.Max(1, Math.Min(Radius * 2, Math.Min(R.Width, R.Height)))
        ' The four corner arcs run clockwise from the top left, and CloseFigure adds the straight
        ' sides between them.
        Path.AddArc(R.X, R.Y, Diameter, Diameter, 180, 90)
        Path.AddArc(R.Right - Diameter, R.Y, Diameter, Diameter, 270, 90)
        Path.AddArc(R.Right - Diameter, R.Bottom - Diameter, Diameter, Diameter, 0, 90)
        Path.AddArc(R.X, R.Bottom - Diameter, Diameter, Diameter, 90, 90)
        Path.CloseFigure()
        Return Path
    End Function

#End Region

#Region "Mouse and keys"

    Protected Overridable Sub TakeFocus()
        If CanFocus AndAlso Not Focused Then Focus()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        TakeFocus()
        If e.Button = MouseButtons.Left Then
            Pressed = NodeAt(e.Location)
            ' Remembered so that a release on empty space counts as a bare click only when the
            ' press was on empty space as well.
            PressedBare = Pressed Is Nothing
            PressedAt = e.Location
            Dragged = False
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Pressed IsNot Nothing AndAlso Not Dragged AndAlso (e.Button And MouseButtons.Left) = MouseButtons.Left Then
            Dim Drag As Size = SystemInformation.DragSize
            ' A drag starts once the pointer moves more than half the system drag size on either
            ' axis away from the press.
            If Math.Abs(e.X - PressedAt.X) > Drag.Width \ 2 OrElse Math.Abs(e.Y - PressedAt.Y) > Drag.Height \ 2 Then
                Dragged = True
                Dim Node As ChartNode = Pressed
                ' Pressed is cleared so the later release does not also select the node that was
                ' dragged.
                Pressed = Nothing
                RaiseEvent DragStarted(Node)
                Exit Sub
            End If
        End If
        Dim Under As ChartNode = NodeAt(e.Location)
        ' The tooltip text is set only when the node under the pointer changes, not on every move.
        If Under IsNot Hovered Then
            Hovered = Under
            Tip.SetToolTip(Me, If(Under Is Nothing, "", Under.Tip))
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        If Hovered IsNot Nothing Then
            Hovered = Nothing
            Tip.SetToolTip(Me, "")
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            Dim Node As ChartNode = Pressed
            Pressed = Nothing
            ' A left click selects only when released over the same node it was pressed on and no
            ' drag has begun.
            If Node IsNot Nothing AndAlso Not Dragged AndAlso NodeAt(e.Location) Is Node Then Choose(Node)
            If Node Is Nothing AndAlso PressedBare AndAlso NodeAt(e.Location) Is Nothing Then RaiseEvent BareClicked()
            PressedBare = False
            Dragged = False
        ElseIf e.Button = MouseButtons.Right Then
            Dim Node As ChartNode = NodeAt(e.Location)
            ' A right click selects the node under the pointer first; the menu event is raised
            ' even over empty space, with a null node and the point in client coordinates.
            If Node IsNot Nothing Then Choose(Node)
            RaiseEvent NodeMenuWanted(Node, e.Location)
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If e.Button = MouseButtons.Left Then
            Dim Node As ChartNode = NodeAt(e.Location)
            If Node IsNot Nothing Then
                ' Pressed is cleared so the mouse-up that follows the double click does not act as
                ' a further click on the node.
                Pressed = Nothing
                RaiseEvent NodeOpened(Node)
            End If
        End If
    End Sub

    ''' <summary>
    ''' NodeSelected is raised only when the selection actually changes, unlike setting Selected,
    ''' which raises nothing.
    ''' </summary>
    Private Sub Choose(ByVal Node As ChartNode)
        If Node Is _Selected Then Exit Sub
        Selected = Node
        RaiseEvent NodeSelected(Node)
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Without this, Enter, Escape and the arrow keys would be taken as dialog keys and never
        ' reach OnKeyDown.
        Select Case keyData And Keys.KeyCode
            Case Keys.Enter, Keys.Escape, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Handled Then Exit Sub
        Dim Place As Placed = Nothing
        If _Selected IsNot Nothing Then Boxes.TryGetValue(_Selected, Place)
        Select Case e.KeyCode
            Case Keys.Enter
                If _Selected IsNot Nothing Then RaiseEvent NodeOpened(_Selected)
                e.Handled = True
            Case Keys.Escape
                If _Selected IsNot Nothing AndAlso _Selected.Parent IsNot Nothing Then
                    ' Escape moves the selection up to the parent and scrolls it into view; at a
                    ' root it does nothing.
                    Choose(_Selected.Parent)
                    ScrollTo(_Selected)
                End If
                e.Handled = True
            Case Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Dim Target As ChartNode = Nothing
                If Place Is Nothing Then
                    ' With no laid-out selection, any arrow key picks the first root.
                    If Rows.Count > 0 AndAlso Rows(0).Members.Count > 0 Then Target = Rows(0).Members(0).Node
                ElseIf e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right Then
                    Dim Row As RowLayout = Rows(Place.Row)
                    ' Index is the position in the whole row, not the band, so Right at the end of
                    ' one band goes on to the first box of the next band.
                    Dim At As Integer = Place.Index + If(e.KeyCode = Keys.Left, -1, 1)
                    If At >= 0 AndAlso At < Row.Members.Count Then Target = Row.Members(At).Node
                Else
                    Target = Nearest(Place, e.KeyCode = Keys.Up)
                End If
                If Target IsNot Nothing Then
                    Choose(Target)
                    ScrollTo(Target)
                End If
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Searches every laid-out box above or below the given one for the smallest vertical distance
    ''' between box tops, breaking ties on the horizontal distance between centres; boxes whose top
    ''' matches, such as the rest of the same band, are skipped. A lower band of the same row is
    ''' therefore found before the next row.
    ''' </summary>
    Private Function Nearest(ByVal From As Placed, ByVal Upward As Boolean) As ChartNode
        Dim Best As Placed = Nothing
        Dim BestRise As Integer = 0
        Dim BestSide As Integer = 0
        Dim MidX As Integer = From.Box.Left + From.Box.Width \ 2
        For Each Row In Rows
            For Each Place In Row.Members
                If Place.Box.Top = From.Box.Top Then Continue For
                If Upward AndAlso Place.Box.Top > From.Box.Top Then Continue For
                If Not Upward AndAlso Place.Box.Top < From.Box.Top Then Continue For
                Dim Rise As Integer = Math.Abs(Place.Box.Top - From.Box.Top)
                Dim Side As Integer = Math.Abs(Place.Box.Left + Place.Box.Width \ 2 - MidX)
                ' On a full tie the box found first, which is the leftmost one, is kept.
                If Best Is Nothing OrElse Rise < BestRise OrElse (Rise = BestRise AndAlso Side < BestSide) Then
                    Best = Place
                    BestRise = Rise
                    BestSide = Side
                End If
            Next
        Next
        Return If(Best Is Nothing, Nothing, Best.Node)
    End Function

#End Region

    ''' <summary>
    ''' Row is the index of this row in Rows and Index the node's position in that row's list; the
    ''' key handler uses both to step left and right.
    ''' </summary>
    Private NotInheritable Class Placed
        Public Node As ChartNode
        Public Box As Rectangle
        Public Row As Integer
        Public Index As Integer
    End Class

    Private NotInheritable Class BusLine
        ''' <summary>
        ''' BusY stays -1 in root row bands, which have no bus line.
        ''' </summary>
        Public BusY As Integer = -1
        Public BusLeft As Integer
        Public BusRight As Integer
        ''' <summary>
        ''' Top edge of the boxes in this band; drops end here.
        ''' </summary>
        Public BoxTop As Integer
        Public ReadOnly Drops As New List(Of Integer)
    End Class

    Private NotInheritable Class RowLayout
        Public Open As ChartNode
        Public ReadOnly Members As New List(Of Placed)
        Public ReadOnly Lines As New List(Of BusLine)
        Public Top As Integer
        Public Bottom As Integer
        ' -- where the trunk from the parent above comes down, and where it turns
        ' -- along to the right hand edge when the parent's row runs on below it
        Public TrunkX As Integer = -1, TrunkTop As Integer = -1
        Public ElbowY As Integer = -1, ElbowX As Integer = -1
        ' -- where the riser joining the bars of several bands stands
        Public RiserX As Integer
    End Class

End Class
