' Draws a horizontal lane of items, each a span from Start to Finish between Minimum and Maximum,
' and lets the mouse select, move, stretch and copy them, or carry them to another lane. Values
' map linearly to pixels through ToPixel and FromPixel over LaneBounds, and ItemRect and HitTest
' build on that mapping for painting and for picking a grip. A drag runs BeginDrag, then DragTo on
' each mouse move, then EndDrag or CancelDrag; the drag fields hold the original span, the grab
' offset and the neighbor limits that Constrain and the snapping helpers use. When TargetAt names
' another lane, that lane shows a hint through ShowHint, and on release the item goes to it
' through Add, which checks Refusal first. Overridable hooks such as Collides, ItemBand,
' IsMoveZone, HandleGripAt and the Draw methods let a subclass change the rules and the look.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms


#Region "The module"


''' <summary>
''' Many items laid along one lane.
''' </summary>
''' <remarks>
''' The lane knows only each item's Start and Finish, and the Minimum and Maximum
''' that bound them. It keeps an item inside those bounds, no shorter than
''' MinimumLength and, unless AllowOverlap is set, clear of the other items.
''' </remarks>
Public Class StretchableContainer
    Inherits Control


#Region "Events"

    ''' <summary>An item is being moved or stretched.</summary>
    Public Event ItemChanging(Item As StretchItem, Grip As StretchGrip)

    ''' <summary>The move or the stretch is now complete.</summary>
    Public Event ItemChanged(Item As StretchItem, Grip As StretchGrip)

    ''' <summary>The Selected has been changed.</summary>
    Public Event SelectionChanged()

    ''' <summary>A drop has been checked as an item is dragged over this lane.</summary>
    ''' <remarks>Why is "" when the item would fit here; otherwise it holds the reason.</remarks>
    Public Event DropChecked(Item As StretchItem, Why As String)

    ''' <summary>Raised when an item is double-clicked.</summary>
    Public Event ItemOpened(Item As StretchItem)

    ''' <summary>An item cannot be put here, and this is why.</summary>
    Public Event Refused(Item As StretchItem, Reason As String)

#End Region


#Region "Set"

    ''' <summary>The largest pixel value an item edge is drawn at.</summary>
    Private Const FarEdge As Integer = 30000

    ''' <summary>Close enough to call level.</summary>
    Private Const Tiny As Double = 0.000000001

#End Region


#Region "State"

    ''' <summary>
    ''' Items are kept in drawing order: later items paint over earlier ones and are hit-tested
    ''' first. Items exposes this list read-only, so changes go through Add, Remove and Clear.
    ''' </summary>
    Private ReadOnly _Items As New List(Of StretchItem)
    ''' <summary>
    ''' Snaps returns this list itself, so a caller edits it directly; Targets reads it afresh on
    ''' every snapped drag step.
    ''' </summary>
    Private ReadOnly _Snaps As New List(Of Double)


    Public Sub New()
        ' Double buffering with all painting in OnPaint keeps the lane from flickering.
        ' ResizeRedraw repaints when the width, and so the value-to-pixel scale, changes.
        ' Selectable lets Focus take keyboard input, so Escape reaches OnKeyDown.
        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                        ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                        ControlStyles.Selectable,
                        True)
        BackColor = Color.FromArgb(36, 36, 36)
        ForeColor = Color.White
        MyBase.Size = New Size(300, 40)
    End Sub


    ''' <summary>What is now in the lane.</summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Items As IReadOnlyList(Of StretchItem)
        Get
            Return _Items
        End Get
    End Property


    ''' <summary>Values snap to here: times of the beat, and the like.</summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Snaps As List(Of Double)
        Get
            Return _Snaps
        End Get
    End Property

#End Region


#Region "Data"

    ''' <summary>
    ''' The defaults give a range of 0 to 100; ToPixel treats a range of zero or less as a single
    ''' point at the lane's left edge.
    ''' </summary>
    Private _Minimum As Double = 0
    Private _Maximum As Double = 100
    Private _MinimumLength As Double = 0.01
    Private _HandleWidth As Integer = 6
    Private _SnapDistance As Integer = 6
    Private _RoundHandles As Boolean = False


    <Category("Behavior")>
    <DefaultValue(0.0)>
    <Description("The lowest value an item may begin at.")>
    Public Property Minimum As Double
        Get
            Return _Minimum
        End Get
        Set(value As Double)
            ' Repaints only on a real change, since every item's pixel position depends on
            ' Minimum.
            If _Minimum <> value Then
                _Minimum = value
                Invalidate()
            End If
        End Set
    End Property


    <Category("Behavior")>
    <DefaultValue(100.0)>
    <Description("The highest value an item may end at.")>
    Public Property Maximum As Double
        Get
            Return _Maximum
        End Get
        Set(value As Double)
            If _Maximum <> value Then
                _Maximum = value
                Invalidate()
            End If
        End Set
    End Property


    <Category("Behavior")>
    <DefaultValue(0.01)>
    <Description("The shortest an item can be made by dragging an edge.")>
    Public Property MinimumLength As Double
        Get
            Return _MinimumLength
        End Get
        Set(value As Double)
            ' Negative lengths are held at 0. No repaint is needed, because the value only limits
            ' later drags and TryChange.
            _MinimumLength = Math.Max(0.0, value)
        End Set
    End Property


    ''' <summary>
    ''' The backing field _AllowOverlap is read directly by TryChange, Refusal and BeginDrag.
    ''' Setting it neither repaints nor moves items that already overlap.
    ''' </summary>
    <Category("Behavior")>
    <DefaultValue(False)>
    <Description("True lets items lie over each other; False stops a drag at the neighbor.")>
    Public Property AllowOverlap As Boolean = False


    <Category("Appearance")>
    <DefaultValue(6)>
    <Description("How wide, in pixels, the grip at each end of an item is.")>
    Public Property HandleWidth As Integer
        Get
            Return _HandleWidth
        End Get
        Set(value As Integer)
            ' Held to at least 2 pixels, which DrawItem needs before it draws the grip squares.
            _HandleWidth = Math.Max(2, value)
            Invalidate()
        End Set
    End Property


    <Category("Behavior")>
    <DefaultValue(6)>
    <Description("An edge within this many pixels of a neighbor's edge snaps to it; 0 turns snapping off.")>
    Public Property SnapDistance As Integer
        Get
            Return _SnapDistance
        End Get
        Set(value As Integer)
            ' A value of 0 makes SnapReach return 0, and that turns off both SnapValue and
            ' SnapShift.
            _SnapDistance = Math.Max(0, value)
        End Set
    End Property


    <Category("Appearance")>
    <DefaultValue(False)>
    <Description("True draws an item as a rounded bar with a knob at each end, as a zoom bar is.")>
    Public Property RoundHandles As Boolean
        Get
            Return _RoundHandles
        End Get
        Set(value As Boolean)
            _RoundHandles = value
            Invalidate()
        End Set
    End Property


    ''' <summary>The item that is selected.</summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Selected As StretchItem
        Get
            Return _Selected
        End Get
        Set(value As StretchItem)
            ' Assigning the item that is already selected does nothing, so SelectionChanged fires
            ' only on an actual change. Nothing clears the selection.
            If ReferenceEquals(_Selected, value) Then Return
            _Selected = value
            Invalidate()
            RaiseEvent SelectionChanged()
        End Set
    End Property


    Private _Selected As StretchItem

#End Region


#Region "Selection"

    ''' <summary>True when the item is drawn as selected.</summary>
    Protected Overridable Function IsItemSelected(Item As StretchItem) As Boolean
        ' Only the IsSelected argument passed to DrawItem comes from here. HitTest and
        ' DrawSelectedMark compare with _Selected directly, so an override changes the look alone.
        Return ReferenceEquals(Item, _Selected)
    End Function


    ''' <summary>
    ''' Repaints and raises SelectionChanged without changing _Selected. The Selected setter
    ''' performs these same two steps itself.
    ''' </summary>
    Protected Sub OnSelectionChanged()
        Invalidate()
        RaiseEvent SelectionChanged()
    End Sub

#End Region


#Region "Pen"

    ''' <summary>
    ''' Adds Item at the end of the list, so it is drawn on top and hit first. If Refusal gives a
    ''' reason, Refused is raised and False is returned with nothing changed. On success, PutOn is
    ''' given this lane.
    ''' </summary>
    Public Function Add(Item As StretchItem) As Boolean
        Dim Why As String = Refusal(Item)
        If Why <> "" Then
            RaiseEvent Refused(Item, Why)
            Return False
        End If
        _Items.Add(Item)
        Item.PutOn(Me)
        Invalidate()
        Return True
    End Function


    Public Sub Remove(Item As StretchItem)
        ' An item that is not in the lane is ignored. The selection is cleared through the
        ' Selected setter, so SelectionChanged is raised.
        If Not _Items.Remove(Item) Then Return
        Item.PutOn(Nothing)
        If ReferenceEquals(_Selected, Item) Then Selected = Nothing
        Invalidate()
    End Sub


    Public Sub Clear()
        ' Each item is detached before the list is emptied. Selected = Nothing raises
        ' SelectionChanged only if something was selected.
        For Each Item As StretchItem In _Items
            Item.PutOn(Nothing)
        Next
        _Items.Clear()
        Selected = Nothing
        Invalidate()
    End Sub


    ''' <summary>Moves an item as given, but only if it can.</summary>
    Public Function TryChange(Item As StretchItem, NewStart As Double, NewFinish As Double) As String

        ' Returns "" on success, or else a reason. The checks run in order: membership, length,
        ' bounds, then overlap, so the first rule that fails gives the reason. Tiny lets values
        ' that differ only by rounding pass; for example, a span of 0.0099999999999 passes with
        ' MinimumLength 0.01.
        If Item Is Nothing OrElse Not _Items.Contains(Item) Then Return "It is not here."
        If NewFinish - NewStart < _MinimumLength - Tiny Then Return "It cannot be that short."
        If NewStart < _Minimum - Tiny OrElse NewFinish > _Maximum + Tiny Then
            Return "That is outside the project."
        End If

        If Not _AllowOverlap Then
            For Each Other As StretchItem In _Items
                If ReferenceEquals(Other, Item) Then Continue For
                If Not Collides(Item, Other) Then Continue For
                ' Touching ends do not count as overlap. With Other from 10 to 20, a new span from
                ' 20 to 30 passes, while 19.5 to 30 is refused.
                If NewStart < Other.Finish - Tiny AndAlso NewFinish > Other.Start + Tiny Then
                    Dim Name As String = If(Other.Text = "", "another item", Other.Text)
                    Return "That would overlap " & Name & "."
                End If
            Next
        End If

        ' An unchanged span returns success without raising events or repainting.
        If NewStart = Item.Start AndAlso NewFinish = Item.Finish Then Return ""

        Item.Start = NewStart
        Item.Finish = NewFinish
        ' Both ItemChanging and ItemChanged fire here, since the change is complete at once. The
        ' grip is reported as Body even when only one end moved.
        OnItemChanging(Item, StretchGrip.Body)
        RaiseEvent ItemChanged(Item, StretchGrip.Body)
        Invalidate()
        Return ""
    End Function

    ''' <summary>The reason why <c>Item</c> may not be added, or "" when it can.</summary>
    Protected Overridable Function Refusal(Item As StretchItem) As String
        ' Uses the same overlap rule as TryChange, applied to Item's own span. The range and
        ' MinimumLength are not checked here.
        If Item Is Nothing Then Return "There is nothing to add."
        If _Items.Contains(Item) Then Return "It is already here."

        If Not _AllowOverlap Then
            For Each Other As StretchItem In _Items
                If Not Collides(Item, Other) Then Continue For
                If Item.Start < Other.Finish - Tiny AndAlso Item.Finish > Other.Start + Tiny Then
                    Dim Name As String = If(Other.Text = "", "another item", Other.Text)
                    Return "It would overlap " & Name & "."
                End If
            Next
        End If

        Return ""
    End Function


    ''' <summary>True when two items may not overlap each other.</summary>
    Protected Overridable Function Collides(A As StretchItem, B As StretchItem) As Boolean
        ' Returning True makes every pair of items block each other when AllowOverlap is False. An
        ' override can exempt chosen pairs.
        Return True
    End Function

#End Region


#Region "Space"


    ''' <summary>
    ''' The box of the lane, leaving two pixels at the top and at the bottom.
    ''' </summary>
    Protected Overridable ReadOnly Property LaneBounds As Rectangle
        Get
            ' Uses the full width and the height less four pixels. Math.Max keeps both sides at
            ' least 1, so a collapsed control still gives a valid rectangle.
            Return New Rectangle(0, 2, Math.Max(1, ClientSize.Width),
                                 Math.Max(1, ClientSize.Height - 4))
        End Get
    End Property


    ''' <summary>Changes a value to pixel-X.</summary>
    Public Overridable Function ToPixel(Value As Double) As Single
        ' A linear map. With Minimum 0, Maximum 100 and a 300-pixel lane, the value 25 gives 0 +
        ' 25 / 100 * 300 = 75. Values outside the range map outside the lane, and Px later clamps
        ' them.
        Dim Range As Double = _Maximum - _Minimum
        Dim Lane As Rectangle = LaneBounds
        If Range <= 0 Then Return Lane.Left
        Return CSng(Lane.Left + (Value - _Minimum) / Range * Lane.Width)
    End Function


    ''' <summary>Changes a pixel-X to a value.</summary>
    Public Overridable Function FromPixel(X As Single) As Double
        Dim Lane As Rectangle = LaneBounds
        ' The inverse of ToPixel. On the same lane, X = 75 gives 0 + 75 / 300 * 100 = 25. The
        ' width is held to at least 1; with a zero range, every X returns Minimum.
        Return _Minimum + (X - Lane.Left) / Math.Max(1, Lane.Width) * (_Maximum - _Minimum)
    End Function


    ''' <summary>
    ''' A pixel position rounded to an Integer and kept within drawable bounds.
    ''' </summary>
    Private Shared Function Px(Value As Single) As Integer
        ' CInt cannot convert NaN or values beyond Integer. NaN becomes 0, and any other value is
        ' held to plus or minus FarEdge before the conversion.
        If Single.IsNaN(Value) Then Return 0
        ' Clamped values still lie far outside the client area, so an item that runs past the view
        ' keeps its far edge off-screen.
        Return CInt(Math.Max(-FarEdge, Math.Min(FarEdge, Value)))
    End Function


    ''' <summary>
    ''' The box this item fills on the lane.
    ''' </summary>
    Public Function ItemRect(Item As StretchItem) As Rectangle
        Dim Lane As Rectangle = LaneBounds
        ' Right is at least Left + 1, so a zero-length item, or one narrower than a pixel, still
        ' gets a box one pixel wide that can be hit and drawn.
        Dim Left As Integer = Px(ToPixel(Item.Start))
        Dim Right As Integer = Math.Max(Left + 1, Px(ToPixel(Item.Finish)))

        ' The vertical extent comes from ItemBand, and its bottom is likewise kept at least one
        ' pixel below its top.
        Dim Band = ItemBand(Item, Lane)

        Return Rectangle.FromLTRB(Left, Band.Item1, Right, Math.Max(Band.Item1 + 1, Band.Item2))
    End Function


    ''' <summary>Gives the upper and lower limit of an item.</summary>
    ''' <remarks>Returns the whole height of the lane. A derived class overrides
    ''' it to let an item fill only part of it.</remarks>
    Protected Overridable Function ItemBand(Item As StretchItem, Lane As Rectangle) As (Item1 As Integer, Item2 As Integer)
        Return (Lane.Top, Lane.Bottom)
    End Function


    ''' <summary>True when the point on the item is a place it can be moved by.</summary>
    Protected Overridable Function IsMoveZone(Item As StretchItem, Rect As Rectangle, At As Point) As Boolean
        ' Returning True makes the whole interior between the end grips a move zone. HitTest asks
        ' this only after both edge grips miss.
        Return True
    End Function

    ''' <summary>If where <c>At</c> lies is an extra grip spot, that grip; else <c>None</c>.</summary>
    Protected Overridable Function HandleGripAt(Item As StretchItem, Rect As Rectangle, At As Point) As StretchGrip
        ' HitTest calls this only for the selected item, before its rectangle test. A grip
        ' returned here may therefore lie outside the item's box, and it takes priority over the
        ' edges.
        Return StretchGrip.None
    End Function

#End Region


#Region "Holding"

    ''' <summary>Looks for the item at a point.</summary>
    ''' <remarks>Grip is the part of that item that was hit. Items added later are
    ''' checked first.</remarks>
    Public Function HitTest(At As Point, ByRef Grip As StretchGrip) As StretchItem
        ' Grip is reset first, so a miss, or a hit where no grip applies, reports None.
        Grip = StretchGrip.None
        If Not LaneBounds.Contains(At) Then Return Nothing

        ' Walks backward so that, where items overlap, the one drawn on top wins.
        For Index As Integer = _Items.Count - 1 To 0 Step -1
            Dim Item As StretchItem = _Items(Index)
            Dim Rect As Rectangle = ItemRect(Item)

            If ReferenceEquals(Item, _Selected) Then
                Dim Extra As StretchGrip = HandleGripAt(Item, Rect, At)
                If Extra <> StretchGrip.None Then
                    Grip = Extra
                    Return Item
                End If
            End If

            If Rect.Contains(At) Then

                ' The grip width is HandleWidth, or the bar height with round handles, but never
                ' more than a third of the item's width. The middle third therefore always stays
                ' for the body: a 12-pixel item with HandleWidth 6 gets 4-pixel grips.
                Dim Edge As Integer = Math.Min(If(_RoundHandles, Rect.Height, _HandleWidth),
                                               Rect.Width \ 3)
                ' The start grip is tested first, so it wins where both zones meet. An item that
                ' can neither stretch nor move still returns itself with Grip None, which selects
                ' it without starting a drag.
                If Item.CanStretchStart AndAlso At.X < Rect.Left + Edge Then
                    Grip = StretchGrip.StartEdge
                ElseIf Item.CanStretchFinish AndAlso At.X >= Rect.Right - Edge Then
                    Grip = StretchGrip.FinishEdge
                ElseIf Item.CanMove AndAlso IsMoveZone(Item, Rect, At) Then
                    Grip = StretchGrip.Body
                End If
                Return Item
            End If
        Next

        Return Nothing
    End Function

#End Region


#Region "Drag"

    ''' <summary>
    ''' Dragging is the item being moved, or the copy in a Ctrl-drag. It is Nothing when no drag is
    ''' running, which IsDragging, DragTo, EndDrag and CancelDrag all check.
    ''' </summary>
    Private Dragging As StretchItem
    Private DragGrip As StretchGrip = StretchGrip.None
    ''' <summary>
    ''' The span at the start of the drag. DragTo measures each step from it, and both CancelDrag
    ''' and a refused drop restore it.
    ''' </summary>
    Private DragOriginStart As Double
    Private DragOriginFinish As Double
    ''' <summary>
    ''' The distance, in values, from the grabbed end to the mouse. Keeping it stops the item from
    ''' jumping to put its edge under the pointer.
    ''' </summary>
    Private DragGrabOffset As Double
    ''' <summary>
    ''' The outer limits for this drag: the range, narrowed to the nearest blocking neighbor on each
    ''' side.
    ''' </summary>
    Private DragLower As Double
    Private DragUpper As Double
    ''' <summary>
    ''' Tells EndDrag whether to report a change, or, for a copy, whether to add it.
    ''' </summary>
    Private DragMoved As Boolean
    Private DragIsCopy As Boolean

    ''' <summary>True while the dragged item is over another lane.</summary>
    Private DragAway As Boolean
    ''' <summary>
    ''' The lane the item is over, and the span it would take there in that lane's values; EndDrag
    ''' drops the item using these.
    ''' </summary>
    Private AwayTarget As StretchableContainer
    Private AwayStart As Double
    Private AwayFinish As Double


    ''' <summary>True while a drop hint is shown on this lane.</summary>
    Private HintOn As Boolean
    ''' <summary>
    ''' The hint this lane shows while another lane drags over it. HintFits picks green or red, and
    ''' HintItem supplies the item that ItemBand places.
    ''' </summary>
    Private HintStart As Double
    Private HintFinish As Double
    Private HintFits As Boolean
    Private HintItem As StretchItem

    ''' <summary>Colour of the item being copied.</summary>
    Private DragCopyFill As Color

    ''' <summary>
    ''' True from BeginDrag until EndDrag or CancelDrag.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsDragging As Boolean
        Get
            Return Dragging IsNot Nothing
        End Get
    End Property


    ''' <summary>Begins a drag of Item by Grip at the value <c>AtValue</c>.</summary>
    Public Sub BeginDrag(Item As StretchItem, Grip As StretchGrip, ByVal AtValue As Double,
                         Optional Duplicate As Boolean = False)
        ' Grip None means nothing draggable was hit, so no drag starts. Duplicate applies only to
        ' a Body grip; a Ctrl-drag on an edge stretches the item itself.
        If Item Is Nothing OrElse Grip = StretchGrip.None Then Return
        DragIsCopy = Duplicate AndAlso Grip = StretchGrip.Body

        If DragIsCopy Then
            ' The copy is drawn at alpha 150 during the drag. Its full colour is kept in
            ' DragCopyFill and put back if the copy is dropped.
            Dragging = Item.Copy()
            DragCopyFill = Dragging.Fill
            Dragging.Fill = Color.FromArgb(150, DragCopyFill)
        Else
            Dragging = Item
        End If

        DragGrip = Grip

        ' The original span is read from Item, which for a copy is the source, so a copy starts
        ' where its source lies.
        DragOriginStart = Item.Start
        DragOriginFinish = Item.Finish
        DragMoved = False

        ' A finish grip measures the offset from Finish, and every other grip from Start. Example:
        ' grabbing the body at 27 on an item from 20 to 30 gives 7; moving to 40 then puts Start
        ' at 33 and Finish at 43.
        DragGrabOffset = If(Grip = StretchGrip.FinishEdge OrElse Grip = StretchGrip.FinishStretch _
        OrElse Grip = StretchGrip.FinishScale, AtValue - Item.Finish, AtValue - Item.Start)
        ' The hook receives the source item, not the copy.
        OnDragBegan(Item, Grip)

        DragLower = _Minimum
        DragUpper = _Maximum

        ' With overlap allowed, or for a copy, the limits stay at the full range. A copy's overlap
        ' is checked only when Add runs at the drop.
        If _AllowOverlap OrElse DragIsCopy Then Return

        ' Only neighbors lying wholly before or after the item set a limit. Example: with
        ' neighbors ending at 15 and starting at 40 around an item from 20 to 30, the drag is held
        ' between 15 and 40. A neighbor that already overlaps the item sets no limit.
        For Each Other As StretchItem In _Items
            If ReferenceEquals(Other, Item) OrElse Not Collides(Item, Other) Then Continue For
            If Other.Finish <= Item.Start + Tiny Then
                DragLower = Math.Max(DragLower, Other.Finish)
            ElseIf Other.Start >= Item.Finish - Tiny Then
                DragUpper = Math.Min(DragUpper, Other.Start)
            End If
        Next
    End Sub

    ''' <summary>The lane under the screen point; otherwise Me.</summary>
    Protected Overridable Function TargetAt(ScreenPoint As Point) As StretchableContainer
        ' Returning Me keeps every drag on this lane. An override that finds another lane under
        ' the screen point turns on dragging across lanes.
        Return Me
    End Function


    ''' <summary>Carries the dragged item over another lane.</summary>
    ''' <remarks>The item keeps its old place on this lane while it is shown as a
    ''' hint on the target lane.</remarks>
    Private Sub DragAwayTo(Target As StretchableContainer, Value As Double)

        ' The span keeps its width and is held inside the target's range. The high side is clamped
        ' first, so an item wider than the target starts at the target's Minimum. Example: on a
        ' target from 0 to 100, width 10, Value 97 and offset 2 give Start 90.
        Dim Width As Double = DragOriginFinish - DragOriginStart
        Dim NewStart As Double = Math.Max(Target.Minimum, Math.Min(Value - DragGrabOffset, Target.Maximum - Width))
        Dim NewFinish As Double = NewStart + Width

        ' Moving straight from one foreign lane to another clears the old lane's hint.
        If Not ReferenceEquals(AwayTarget, Target) AndAlso AwayTarget IsNot Nothing Then
            AwayTarget.ClearHint()
        End If

        AwayTarget = Target
        AwayStart = NewStart
        AwayFinish = NewFinish
        DragAway = True
        DragMoved = True

        ' The real item returns to its original span here while only the target shows the hint. A
        ' copy belongs to no lane, so it is left alone.
        If Not DragIsCopy Then
            Dragging.Start = DragOriginStart
            Dragging.Finish = DragOriginFinish
        End If

        ' Refusal runs on a probe made by Copy and given the new span, so the dragged item is not
        ' altered by the check.
        Dim Probe As StretchItem = Dragging.Copy()
        Probe.Start = NewStart
        Probe.Finish = NewFinish

        Target.ShowHint(Dragging, NewStart, NewFinish, Target.Refusal(Probe))
        Invalidate()
    End Sub

    Private Sub LeaveTarget()
        ' Called when the pointer comes back over this lane, and at the end of every drag.
        If AwayTarget IsNot Nothing Then AwayTarget.ClearHint()
        AwayTarget = Nothing
        DragAway = False
    End Sub


    ''' <summary>The dashed mark that shows where the item may be dropped.</summary>
    Friend Sub ShowHint(Item As StretchItem, NewStart As Double, NewFinish As Double, Why As String)
        ' Runs on the target lane, called by the lane doing the drag. An empty Why means the drop
        ' would fit, and DropChecked passes Why on to listeners.
        HintOn = True
        HintItem = Item
        HintStart = NewStart
        HintFinish = NewFinish
        HintFits = (Why = "")
        Invalidate()
        RaiseEvent DropChecked(Item, Why)
    End Sub

    Friend Sub ClearHint()
        ' Returns early when no hint is shown, so repeated calls do not repaint.
        If Not HintOn Then Return
        HintOn = False
        HintItem = Nothing
        Invalidate()
    End Sub

    ''' <summary>
    ''' RaiseEvent can raise only the events of the instance it runs in, so the dropping lane calls
    ''' this to raise ItemChanged on the receiving lane.
    ''' </summary>
    Friend Sub NotifyChanged(Item As StretchItem)
        RaiseEvent ItemChanged(Item, StretchGrip.Body)
    End Sub


    ''' <summary>Moves the drag point to the value <c>Value</c>.</summary>
    ''' <remarks>A derived class changes the limits by overriding Constrain.</remarks>
    Public Sub DragTo(Value As Double)
        ' Value is in this lane's units. A body drag first asks TargetAt what lies under the
        ' screen mouse position; if that is another lane, the drag is carried there and this
        ' lane's item is not moved.
        If Dragging Is Nothing Then Return

        If DragGrip = StretchGrip.Body Then
            Dim Target As StretchableContainer = TargetAt(MousePosition)
            If Target IsNot Nothing AndAlso Not ReferenceEquals(Target, Me) Then
                DragAwayTo(Target, Value)
                Return
            End If
        End If

        ' Back over this lane, the foreign hint is removed before the normal drag resumes.
        If DragAway Then LeaveTarget()

        ' Each step starts from the original span, not from the last one, so snapping and clamping
        ' do not build up over many moves.
        Dim NewStart As Double = DragOriginStart
        Dim NewFinish As Double = DragOriginFinish
        Select Case DragGrip
            Case StretchGrip.Body
                NewStart = Value - DragGrabOffset
                NewFinish = NewStart + (DragOriginFinish - DragOriginStart)
            Case StretchGrip.StartEdge, StretchGrip.StartStretch, StretchGrip.StartScale
                NewStart = Value - DragGrabOffset
            Case StretchGrip.FinishEdge, StretchGrip.FinishStretch, StretchGrip.FinishScale
                NewFinish = Value - DragGrabOffset
        End Select

        ' Constrain may change both ends through ByRef.
        Constrain(Dragging, DragGrip, NewStart, NewFinish, DragLower, DragUpper)

        ' Only a real change counts as movement. A click without movement leaves DragMoved False,
        ' and EndDrag then reports nothing.
        If NewStart = Dragging.Start AndAlso NewFinish = Dragging.Finish Then Return
        Dragging.Start = NewStart
        Dragging.Finish = NewFinish
        DragMoved = True
        OnItemChanging(Dragging, DragGrip)
        Invalidate()
    End Sub


    ''' <summary>Puts an end to the drag and leaves the item where it is.</summary>
    Public Sub EndDrag()
        If Dragging Is Nothing Then Return

        ' The drag state is copied into locals and cleared before any work, so Remove, Add and the
        ' events below see no drag running. The local AwayTarget is Nothing unless the drop is
        ' over another lane.
        Dim Item As StretchItem = Dragging
        Dim Grip As StretchGrip = DragGrip
        Dim Moved As Boolean = DragMoved
        Dim IsCopy As Boolean = DragIsCopy
        Dim AwayTarget As StretchableContainer = If(DragAway, Me.AwayTarget, Nothing)
        Dim AwayStart As Double = Me.AwayStart
        Dim AwayFinish As Double = Me.AwayFinish

        LeaveTarget()
        Dragging = Nothing
        DragGrip = StretchGrip.None
        DragIsCopy = False

        ' On a drop over another lane, the item takes the span worked out there. The real item
        ' leaves this lane first; if the target refuses it, it returns to its original span here
        ' and is selected again. A refused copy is simply dropped.
        If AwayTarget IsNot Nothing Then
            Item.Start = AwayStart
            Item.Finish = AwayFinish

            If IsCopy Then
                Item.Fill = DragCopyFill
            Else
                Remove(Item)
            End If

            If AwayTarget.Add(Item) Then
                AwayTarget.Selected = Item
                AwayTarget.NotifyChanged(Item)
            ElseIf Not IsCopy Then
                Item.Start = DragOriginStart
                Item.Finish = DragOriginFinish
                Add(Item)
                Selected = Item
            End If
            Invalidate()
            Return
        End If

        ' A copy is added only if it moved, so a Ctrl-click does not duplicate anything. Add may
        ' still refuse it for overlap, and it is then discarded.
        If IsCopy Then
            If Moved Then
                Item.Fill = DragCopyFill
                If Add(Item) Then
                    Selected = Item
                    RaiseEvent ItemChanged(Item, StretchGrip.Body)
                End If
            End If
        ElseIf Moved Then
            ' The item was already moved in place during the drag, so only the closing event
            ' remains.
            RaiseEvent ItemChanged(Item, Grip)
        End If

        Invalidate()
    End Sub


    ''' <summary>Puts the item back where it was before the drag.</summary>
    Public Sub CancelDrag()
        If Dragging Is Nothing Then Return
        LeaveTarget()


        ' A copy was never added, so cancelling just forgets it.
        If DragIsCopy Then
            Dragging = Nothing
            DragGrip = StretchGrip.None
            DragIsCopy = False
            Invalidate()
            Return
        End If

        ' ItemChanging reports the restored span, and no ItemChanged follows.
        Dragging.Start = DragOriginStart
        Dragging.Finish = DragOriginFinish
        OnItemChanging(Dragging, DragGrip)

        Dragging = Nothing
        DragGrip = StretchGrip.None
        Invalidate()
    End Sub


    ''' <summary>
    ''' Every drag step, a cancel and TryChange all pass through here on the way to ItemChanging.
    ''' </summary>
    Protected Overridable Sub OnItemChanging(Item As StretchItem, Grip As StretchGrip)
        RaiseEvent ItemChanging(Item, Grip)
    End Sub

    ''' <summary>
    ''' An empty hook. BeginDrag calls it with the grabbed item before the neighbor limits are
    ''' worked out.
    ''' </summary>
    Protected Overridable Sub OnDragBegan(Item As StretchItem, Grip As StretchGrip)
    End Sub


    ''' <summary>Snaps the new span and keeps it within Lower and Upper.</summary>
    Protected Overridable Sub Constrain(Item As StretchItem, Grip As StretchGrip,
                                        ByRef NewStart As Double, ByRef NewFinish As Double,
                                        Lower As Double, Upper As Double)
        ' For the body, SnapShift moves the whole span so that one end meets a mark, and the span
        ' is then pushed back inside Lower and Upper at the same width. Clamping runs last, so it
        ' can undo a snap. Example: with Lower 15 and width 10, a NewStart of 12 becomes 15 to 25.
        Select Case Grip
            Case StretchGrip.Body
                Dim Width As Double = NewFinish - NewStart
                Dim Shift As Double = SnapShift(Item, NewStart, NewFinish)
                NewStart += Shift
                NewFinish += Shift
                If NewStart < Lower Then
                    NewStart = Lower
                    NewFinish = Lower + Width
                End If
                If NewFinish > Upper Then
                    NewFinish = Upper
                    NewStart = Upper - Width
                End If
            ' The start edge is snapped, held at Lower, and then kept at least MinimumLength
            ' before Finish. The length rule runs last, so it wins over Lower.
            Case StretchGrip.StartEdge, StretchGrip.StartStretch, StretchGrip.StartScale
                NewStart = SnapValue(Item, NewStart)
                NewStart = Math.Max(NewStart, Lower)
                NewStart = Math.Min(NewStart, NewFinish - _MinimumLength)
            ' The finish edge mirrors the start: snap, hold at Upper, then keep at least
            ' MinimumLength after Start, with the length rule winning.
            Case StretchGrip.FinishEdge, StretchGrip.FinishStretch, StretchGrip.FinishScale
                NewFinish = SnapValue(Item, NewFinish)
                NewFinish = Math.Min(NewFinish, Upper)
                NewFinish = Math.Max(NewFinish, NewStart + _MinimumLength)
        End Select
    End Sub


    ''' <summary>The snap distance in values.</summary>
    Private Function SnapReach() As Double
        ' Turns SnapDistance pixels into values, using the pixel width of one value unit. Example:
        ' a range of 0 to 100 on 300 pixels gives 3 pixels per unit, so 6 pixels reach 2 units.
        If _SnapDistance <= 0 Then Return 0
        Dim PixelRange As Double = Math.Abs(ToPixel(1.0) - ToPixel(0.0))
        ' A zero or negative range makes ToPixel return the same pixel for 0 and 1, and snapping
        ' is then off.
        If PixelRange <= 0 Then Return 0
        Return _SnapDistance / PixelRange
    End Function


    ''' <summary>Every value an edge may snap to: a limit, a snap mark, or an edge of
    ''' an item other than Item.</summary>
    Private Function Targets(Item As StretchItem) As List(Of Double)
        ' Duplicate marks do no harm, since only the distance to the nearest one matters.
        Dim Found As New List(Of Double)()
        Found.Add(_Minimum)
        Found.Add(_Maximum)
        Found.AddRange(_Snaps)
        For Each Other As StretchItem In _Items
            If ReferenceEquals(Other, Item) Then Continue For
            Found.Add(Other.Start)
            Found.Add(Other.Finish)
        Next

        Return Found
    End Function


    Protected Function SnapValue(Item As StretchItem, Value As Double) As Double
        Dim Reach As Double = SnapReach()
        If Reach <= 0 Then Return Value
        ' The reach is the starting best distance, so only marks within reach count. Ties go to
        ' the later mark, because the test is <=.
        Dim Best As Double = Value
        Dim BestDist As Double = Reach
        For Each Mark As Double In Targets(Item)
            Dim Dist As Double = Math.Abs(Mark - Value)
            If Dist <= BestDist Then
                BestDist = Dist
                Best = Mark
            End If
        Next
        Return Best
    End Function

    ''' <summary>A shift that carries one end to the nearest snap value.</summary>
    Private Function SnapShift(Item As StretchItem, NewStart As Double, NewFinish As Double) As Double
        Dim Reach As Double = SnapReach()
        If Reach <= 0 Then Return 0

        Dim Shift As Double = 0
        ' Adding Tiny lets a mark lying exactly at the reach count. Each mark is tried against
        ' both ends and the smallest move wins; on a tie, the earlier mark stays, and for one mark
        ' the start end goes first.
        Dim BestDist As Double = Reach + Tiny
        For Each Mark As Double In Targets(Item)
            Dim ToStart As Double = Mark - NewStart
            Dim ToFinish As Double = Mark - NewFinish
            If Math.Abs(ToStart) < BestDist Then
                BestDist = Math.Abs(ToStart)
                Shift = ToStart
            End If
            If Math.Abs(ToFinish) < BestDist Then
                BestDist = Math.Abs(ToFinish)
                Shift = ToFinish
            End If
        Next
        Return Shift
    End Function

#End Region


#Region "Hand"

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Any press hides the tooltip. Only the left button selects and drags, and a click on
        ' empty space clears the selection, since HitTest then returns Nothing.
        HideTip()
        If e.Button <> MouseButtons.Left Then Return

        Focus()
        Dim Grip As StretchGrip
        Dim Item As StretchItem = HitTest(e.Location, Grip)
        Selected = Item
        ' Holding Ctrl at the press asks for a copy, which BeginDrag grants only for the body.
        If Item IsNot Nothing Then BeginDrag(Item, Grip, FromPixel(e.X),
                Duplicate:=(Control.ModifierKeys And Keys.Control) = Keys.Control)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' While dragging, every move goes to DragTo, and the cursor and tooltip stay as they are.
        If Dragging IsNot Nothing Then
            DragTo(FromPixel(e.X))
            Return
        End If

        Dim Grip As StretchGrip
        Dim Item As StretchItem = HitTest(e.Location, Grip)

        ' The cursor follows the grip under the pointer: four-way for the body, and sideways for
        ' any edge, stretch or scale grip.
        Select Case Grip
            Case StretchGrip.Body
                Cursor = Cursors.SizeAll
            Case StretchGrip.StartEdge, StretchGrip.FinishEdge, StretchGrip.StartStretch,
                 StretchGrip.FinishStretch, StretchGrip.StartScale, StretchGrip.FinishScale
                Cursor = Cursors.SizeWE
            Case Else
                Cursor = Cursors.Default
        End Select

        ShowTip(ItemTip(Item, Grip, e.Location))
    End Sub


    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        HideTip()
    End Sub


    ''' <summary>
    ''' Only the three basic grips have text. Other grips, including those from HandleGripAt, get
    ''' none unless this is overridden.
    ''' </summary>
    Protected Overridable Function ItemTip(Item As StretchItem, Grip As StretchGrip, At As Point) As String
        If Item Is Nothing Then Return ""
        Select Case Grip
            Case StretchGrip.StartEdge
                Return "Start: Drag to change where it begins"
            Case StretchGrip.FinishEdge
                Return "End: Drag to change where it ends"
            Case StretchGrip.Body
                Return "Move: Drag to move it (Ctrl+drag to copy it)"
            Case Else
                Return ""
        End Select
    End Function


    Private Tips As ToolTip
    Private TipShown As String = ""

    ''' <summary>Sets the text of the tooltip.</summary>
    Protected Sub ShowTip(Words As String)
        ' No tip shows while any mouse button is held. When the text is unchanged nothing is done,
        ' so SetToolTip does not run on every mouse move.
        Dim Floats As String = If(Control.MouseButtons = MouseButtons.None, If(Words, ""), "")
        If Floats = TipShown Then Return
        TipShown = Floats

        ' The ToolTip is created only when a tip is first needed, and Dispose releases it.
        If Tips Is Nothing Then
            If Floats = "" Then Return
            Tips = New ToolTip() With {.ShowAlways = True}
        End If

        Tips.SetToolTip(Me, "")
        If Floats <> "" Then Tips.SetToolTip(Me, Floats)
    End Sub

    ''' <summary>Clears the tooltip.</summary>
    Protected Sub HideTip()
        ShowTip("")
    End Sub


    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Tips IsNot Nothing Then
            Tips.Dispose()
            Tips = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub


    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Any left release ends the drag; EndDrag returns at once if no drag is running.
        If e.Button = MouseButtons.Left Then EndDrag()
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' A double-click selects the item under the pointer and raises ItemOpened; on empty space
        ' it does nothing.
        If e.Button <> MouseButtons.Left Then Return
        Dim Grip As StretchGrip
        Dim Item As StretchItem = HitTest(e.Location, Grip)
        If Item Is Nothing Then Return
        Selected = Item
        RaiseEvent ItemOpened(Item)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Escape cancels a running drag, or else clears the selection. Other keys are left to the
        ' base class.
        If e.KeyCode <> Keys.Escape Then Return
        If Dragging IsNot Nothing Then
            CancelDrag()
        Else
            Selected = Nothing
        End If
        e.Handled = True
    End Sub

#End Region


#Region "Draw"

    ''' <summary>
    ''' Paints in this order: the background, the items in list order with the selected mark, the
    ''' copy being dragged, and then the drop hint. The overlay comes after the clip is reset, so it
    ''' alone may draw outside the lane.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim G As Graphics = e.Graphics
        G.SmoothingMode = SmoothingMode.AntiAlias

        DrawBackground(G)



        G.SetClip(LaneBounds)
        For Each Item As StretchItem In _Items
            Dim Rect As Rectangle = ItemRect(Item)
            ' Items lying wholly left or right of the lane are skipped.
            If Rect.Right < LaneBounds.Left OrElse Rect.Left > LaneBounds.Right Then Continue For
            DrawItem(G, Item, Rect, IsItemSelected(Item))
            If ReferenceEquals(Item, _Selected) Then DrawSelectedMark(G, Item, Rect)
        Next

        ' A copy is drawn here only while it is over this lane; once it is away, the other lane
        ' shows it as a hint.
        If Dragging IsNot Nothing AndAlso DragIsCopy AndAlso Not DragAway Then
            DrawItem(G, Dragging, ItemRect(Dragging), False)
        End If

        If HintOn Then
            Dim Lane As Rectangle = LaneBounds
            Dim Left As Integer = Px(ToPixel(HintStart))
            ' The hint is kept at least two pixels wide and two pixels tall.
            Dim Right As Integer = Math.Max(Left + 2, Px(ToPixel(HintFinish)))
            Dim Band = If(HintItem Is Nothing,
            (Lane.Top, Lane.Bottom),
            ItemBand(HintItem, Lane))
            Dim Rect As Rectangle =
            Rectangle.FromLTRB(Left, Band.Item1, Right, Math.Max(Band.Item1 + 2, Band.Item2 - 1))
            ' Green when Refusal gave no reason, red otherwise; the fill uses the same colour at
            ' alpha 50.
            Dim Ink As Color = If(HintFits, Color.FromArgb(90, 210, 90),
                                            Color.FromArgb(220, 80, 80))
            Using Wash As New SolidBrush(Color.FromArgb(50, Ink))
                G.FillRectangle(Wash, Rect)
            End Using
            Using Rim As New Pen(Ink, 2.0F) With {.DashStyle = DashStyle.Dash}
                G.DrawRectangle(Rim, Rect)
            End Using
        End If

        G.ResetClip()
        DrawOverlay(G)
    End Sub


    ''' <summary>Draws the background in the control's colour.</summary>
    Protected Overridable Sub DrawBackground(G As Graphics)
        G.Clear(BackColor)
    End Sub


    Protected Overridable Sub DrawOverlay(G As Graphics)

    End Sub


    ''' <summary>Draws an extra mark on the selected item.</summary>
    Protected Overridable Sub DrawSelectedMark(G As Graphics, Item As StretchItem, Rect As Rectangle)
    End Sub


    ''' <summary>One item rectangle.</summary>
    Protected Overridable Sub DrawItem(G As Graphics, Item As StretchItem, Rect As Rectangle, IsSelected As Boolean)
        ' Round handles replace the whole default look.
        If _RoundHandles Then
            DrawRoundBar(G, Item, Rect, IsSelected)
            Return
        End If

        Using Body As GraphicsPath = RoundedRectangle(Rect, 4)


            ' The fill runs from 35 lighter at the top to the item's colour at the bottom. The
            ' selected item gets a 2-pixel white rim, and others a darker 1-pixel one.
            Using Wash As New LinearGradientBrush(Rect, Shade(Item.Fill, 35), Item.Fill, LinearGradientMode.Vertical)
                G.FillPath(Wash, Body)
            End Using
            Using Rim As New Pen(If(IsSelected, Color.White, Shade(Item.Fill, -60)),
                                 If(IsSelected, 2.0F, 1.0F))
                G.DrawPath(Rim, Body)
            End Using
        End Using


        ' Uses the same width rule as HitTest in square mode, so the dark grips match the hit
        ' zones. Grips narrower than 2 pixels are not drawn.
        Dim Edge As Integer = Math.Min(_HandleWidth, Rect.Width \ 3)
        If Edge >= 2 Then
            Using Bolt As New SolidBrush(Color.FromArgb(90, 0, 0, 0))
                If Item.CanStretchStart Then G.FillRectangle(Bolt, Rect.Left + 1, Rect.Top + 2, Edge, Rect.Height - 4)
                If Item.CanStretchFinish Then G.FillRectangle(Bolt, Rect.Right - Edge - 1, Rect.Top + 2, Edge, Rect.Height - 4)
            End Using
        End If


        ' The text stays between the grips and inside the visible part of the control, so an item
        ' that runs partly off-screen keeps its label in view.
        Dim TextLeft As Integer = Math.Max(Rect.Left, 0) + Edge + 3
        Dim TextRight As Integer = Math.Min(Rect.Right, ClientSize.Width) - Edge - 3
        If Item.Text <> "" AndAlso TextRight > TextLeft Then
            TextRenderer.DrawText(G, Item.Text, Font,
                                  New Rectangle(TextLeft, Rect.Top, TextRight - TextLeft, Rect.Height),
                                  ForeColor,
                                  TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or
                                  TextFormatFlags.NoPrefix Or
                                  TextFormatFlags.VerticalCenter)
        End If
    End Sub


    Private Sub DrawRoundBar(G As Graphics, Item As StretchItem, Rect As Rectangle, IsSelected As Boolean)

        ' A radius of half the height gives fully round ends.
        Using Bar As GraphicsPath = RoundedRectangle(Rect, Rect.Height \ 2)
            Using Wash As New SolidBrush(Item.Fill)
                G.FillPath(Wash, Bar)
            End Using
            Using Rim As New Pen(If(IsSelected, Color.White, Shade(Item.Fill, 50)), 1.0F)
                G.DrawPath(Rim, Bar)
            End Using
        End Using

        ' Knobs are at least 4 pixels across and are drawn only when their end lies near the
        ' visible area.
        Dim KnobSize As Integer = Math.Max(4, Rect.Height - 6)
        Using Knob As New SolidBrush(Shade(Item.Fill, 90))
            If Item.CanStretchStart AndAlso Rect.Left >= -KnobSize Then
                G.FillEllipse(Knob, Rect.Left + 3, Rect.Top + 3, KnobSize, KnobSize)
            End If
            If Item.CanStretchFinish AndAlso Rect.Right <= ClientSize.Width + KnobSize Then
                G.FillEllipse(Knob, Rect.Right - 3 - KnobSize, Rect.Top + 3, KnobSize, KnobSize)
            End If
        End Using
    End Sub


    ''' <summary>A rectangle with rounded corners.</summary>
    Protected Shared Function RoundedRectangle(Rect As Rectangle, Radius As Integer) As GraphicsPath
        Dim Path As New GraphicsPath()
        ' The radius is held to half the smaller side, so the corner arcs never overlap; below 1,
        ' the path is a plain rectangle.
        Dim R As Integer = Math.Max(0, Math.Min(Radius, Math.Min(Rect.Width, Rect.Height) \ 2))
        If R < 1 Then
            Path.AddRectangle(Rect)
            Return Path
        End If
        Dim D As Integer = R * 2
        Path.AddArc(Rect.Left, Rect.Top, D, D, 180, 90)
        Path.AddArc(Rect.Right - D, Rect.Top, D, D, 270, 90)
        Path.AddArc(Rect.Right - D, Rect.Bottom - D, D, D, 0, 90)
        Path.AddArc(Rect.Left, Rect.Bottom - D, D, D, 90, 90)
        Path.CloseFigure()
        Return Path
    End Function


    ''' <summary>
    ''' Adds Amount to each of R, G and B, clamped to 0 to 255, and keeps alpha as it is; for
    ''' example, R 240 with Amount 35 gives 255.
    ''' </summary>
    Protected Shared Function Shade(Source As Color, Amount As Integer) As Color
        Return Color.FromArgb(Source.A,
                              Math.Max(0, Math.Min(255, Source.R + Amount)),
                              Math.Max(0, Math.Min(255, Source.G + Amount)),
                              Math.Max(0, Math.Min(255, Source.B + Amount)))
    End Function

#End Region

End Class

#End Region
