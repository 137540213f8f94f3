' Docks itself to the left or right edge of its parent and shows a strip of tabs there, with a
' content area beside it where the open panels sit side by side. AddPanel pairs a SlidePanel with
' a SlideTab and links the two to each other and to this box. MyPanels holds them in strip order,
' and MyOpen holds the ascending indices of the open ones. Changes to MyOpen are followed by
' ApplyOpenState, whose Laying step shows and stacks the panels and sets this control's Width. Tab
' placement is done by LayOutTabs, which both dragging a tab (MouseDown, MouseMove, Seat, Dropped)
' and the caption lists set by Arrange feed into; after a reorder, Reopen maps the open panels to
' their new indices.
Imports System.ComponentModel

' A sidebar: a strip of tabs along one edge of the parent. Clicking a tab opens
' its panel; several panels can be open side by side.
<DesignerCategory("Code")>
<DefaultEvent("SelectionChanged")>
Public Class SlideBox
    Inherits UserControl

    ''' <summary>
    ''' Edge picks the dock of this control and of the strip, and the side the grip goes on.
    ''' </summary>
    Public Enum Edges
        Left
        Right
    End Enum

    ''' <summary>
    ''' SelectionChanged follows changes to the open set; Resized follows a grip release or a Refit
    ''' that moved an extent.
    ''' </summary>
    Public Event SelectionChanged(sender As Object, e As EventArgs)
    Public Event Resized()

    ' The tab strip hugs the parent's edge. Dock = Left or Right puts it on that side.
    Private ReadOnly Strip As New Panel
    ''' <summary>
    ''' Fills what the strip and grip leave, and holds every panel; only the open ones are visible.
    ''' </summary>
    Private ReadOnly Content As New Panel

    ' The grip sits on the inner edge of the panels; dragging it widens or
    ' narrows them.
    Private WithEvents Grip As New Panel With {.Width = 10, .Cursor = Cursors.SizeWE, .BackColor = Color.Transparent}

    ''' <summary>
    ''' Dragging is true from a grip press to its release, and while it is true ApplyOpenState skips
    ''' the Held wrapper.
    ''' </summary>
    Private Dragging As Boolean = False
    ''' <summary>
    ''' GrabbedAt is the screen X at the press and WasWide the extent at that moment, so each move
    ''' is measured from the start rather than added up.
    ''' </summary>
    Private GrabbedAt As Integer = 0
    Private WasWide As Integer = 0

    ' The panels in strip order. Which one is drawn over which is the Z order
    ' in Content.
    Private ReadOnly MyPanels As New List(Of SlidePanel)
    Private _Edge As Edges = Edges.Left
    ''' <summary>
    ''' The setter keeps this at 14 or more.
    ''' </summary>
    Private _StripThickness As Integer = 20
    ''' <summary>
    ''' Used when exactly one panel is open; the setter keeps it at 60 or more.
    ''' </summary>
    Private _PanelExtent As Integer = 280
    Private _AllowCollapse As Boolean = True

    ' The indices of the open panels.
    Private ReadOnly MyOpen As New List(Of Integer)
    ''' <summary>
    ''' Used instead of _PanelExtent when more than one panel is open.
    ''' </summary>
    Private _MultiPanelExtent As Integer = 220
    Private _Translucent As Boolean = False
    Private _Opacity As Integer = 30
    Private _StripColor As Color = SystemColors.Menu
    ''' <summary>
    ''' Color.Empty means the tabs fall back to StripColor through TabFace.
    ''' </summary>
    Private _RestingTabColor As Color = Color.Empty
    Private _TabsMatchStrip As Boolean = False

    ''' <summary>
    ''' Content is added first, so it sits at the front of the z-order and, docked Fill, is laid out
    ''' last, after the strip and the grip have taken their edges.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        Strip.Dock = DockStyle.Left
        Strip.Width = _StripThickness
        Strip.BackColor = SystemColors.Menu
        AddHandler Strip.MouseUp, AddressOf Strip_MouseUp
        Content.Dock = DockStyle.Fill
        Content.BackColor = SystemColors.Control
        Controls.Add(Content)
        Controls.Add(Strip)
        Controls.Add(Grip)
        ' With no panels yet, Laying sets Width to strip plus grip, 20 + 10 = 30 on the left edge.
        ApplyEdge()
        ApplyOpenState()
    End Sub

    ''' <summary>
    ''' Gives RestingTabColor when one is set, otherwise StripColor.
    ''' </summary>
    Friend ReadOnly Property TabFace() As Color
        Get
            If Not _RestingTabColor.IsEmpty Then Return _RestingTabColor
            Return _StripColor
        End Get
    End Property

    <Category("Appearance")>
    <Description("Color of the tab strip and its unselected tabs. System menu color by default.")>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property StripColor() As Color
        Get
            Return _StripColor
        End Get
        Set(ByVal Value As Color)
            _StripColor = Value
            Strip.BackColor = Value
            ' Invalidate(True) also repaints the tabs, whose face can take this color.
            Strip.Invalidate(True)
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property RestingTabColor() As Color
        Get
            Return _RestingTabColor
        End Get
        Set(ByVal Value As Color)
            _RestingTabColor = Value
            Strip.Invalidate(True)
        End Set
    End Property

    <Category("Appearance")>
    <DefaultValue(False)>
    <Description("Every tab wears the strip's color, so strip and tabs read as one band. Off: tabs wear their panel's color.")>
    Public Property TabsMatchStrip() As Boolean
        Get
            Return _TabsMatchStrip
        End Get
        Set(ByVal Value As Boolean)
            _TabsMatchStrip = Value
            Strip.Invalidate(True)
        End Set
    End Property

    <DefaultValue(False)>
    <Description("Show an ancestor's wallpaper through the open panel instead of a solid fill.")>
    Public Property Translucent() As Boolean
        Get
            Return _Translucent
        End Get
        Set(ByVal Value As Boolean)
            _Translucent = Value
            ' Panels already added get the new value here; AddPanel copies it into later ones.
            For Each P In MyPanels
                P.Translucent = Value
            Next
            Invalidate(True)
        End Set
    End Property

    <DefaultValue(30)>
    <Description("Tint strength over the wallpaper when Translucent is on. 0-100.")>
    Public Property Opacity() As Integer
        Get
            Return _Opacity
        End Get
        Set(ByVal Value As Integer)
            ' Clamped, so 150 becomes 100 and -5 becomes 0.
            _Opacity = Math.Max(0, Math.Min(100, Value))
            For Each P In MyPanels
                P.Opacity = _Opacity
            Next
            Invalidate(True)
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Panels() As IReadOnlyList(Of SlidePanel)
        Get
            ' Indices here are the ones used by SelectedIndex, OpenIndices and ToggleOpen, and
            ' they change when tabs are reordered.
            Return MyPanels
        End Get
    End Property

    ''' <summary>
    ''' AtEnd puts the tab in the group laid out from the bottom of the strip. The panel starts
    ''' hidden, and Laying shows it once it is open.
    ''' </summary>
    Public Function AddPanel(ByVal Caption As String, Optional AtEnd As Boolean = False) As SlidePanel
        Dim NewPanel As New SlidePanel(Caption) With {.Dock = DockStyle.Fill, .Visible = False,
            .Translucent = _Translucent, .Opacity = _Opacity, .AtEnd = AtEnd}

        ' Tab and panel point at each other, and the panel points back here, so either side can be
        ' reached from the other.
        Dim NewTab As New SlideTab(Caption, Me)
        AddHandler NewTab.MouseUp, AddressOf Tab_MouseUp
        AddHandler NewTab.MouseDown, AddressOf Tab_MouseDown
        AddHandler NewTab.MouseMove, AddressOf Tab_MouseMove
        NewTab.AllowDrop = True
        AddHandler NewTab.DragEnter, AddressOf Tab_DragEnter
        AddHandler NewTab.DragOver, AddressOf Tab_DragOver
        AddHandler NewTab.DragLeave, AddressOf Tab_DragLeave
        NewPanel.Tab = NewTab
        NewPanel.Home = Me
        NewTab.Panel = NewPanel

        ' The panel goes into MyPanels before the Reorder and LayOutTabs calls below, so they see
        ' it.
        MyPanels.Add(NewPanel)

        Content.Controls.Add(NewPanel)
        Strip.Controls.Add(NewTab)
        ' The arrangement goes by caption, so a panel added later still takes
        ' its wanted place.
        If WantedTop IsNot Nothing Then Reorder()
        LayOutTabs()

        ' The first panel added is opened; later ones stay shut.
        If MyOpen.Count = 0 AndAlso MyPanels.Count = 1 Then SelectedIndex = 0

        Return NewPanel
    End Function

    Public Sub RemovePanel(ByVal Index As Integer)
        ' An out-of-range index is ignored without an event.
        If Index < 0 OrElse Index >= MyPanels.Count Then Return

        Dim Gone As SlidePanel = MyPanels(Index)
        Strip.Controls.Remove(Gone.Tab)
        Content.Controls.Remove(Gone)
        MyPanels.RemoveAt(Index)
        ' Tab and panel are disposed after they leave both control collections.
        Gone.Tab.Dispose()
        Gone.Dispose()

        ' Open indices above the removed one move down by one: with {1, 3, 4} open, removing 3
        ' gives {1, 3}.
        Dim Kept As New List(Of Integer)
        For Each I In MyOpen
            If I <> Index Then Kept.Add(If(I > Index, I - 1, I))
        Next
        MyOpen.Clear()
        MyOpen.AddRange(Kept)

        ' When collapsing isn't allowed, the first panel is opened so one
        ' still shows.
        If MyOpen.Count = 0 AndAlso Not _AllowCollapse AndAlso MyPanels.Count > 0 Then
            MyOpen.Add(0)
        End If
        LayOutTabs()
        ApplyOpenState()
        ' Raised even when the open set did not change.
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ' Called when a panel is taken off the strip or put back on it.
    Friend Sub Rearrange(ByVal Panel As SlidePanel)
        ' A panel that isn't in this box gives -1 and is ignored.
        Dim I As Integer = MyPanels.IndexOf(Panel)
        If I >= 0 Then
            ' A panel off the strip has no tab, so it is closed.
            If Not Panel.OnStrip AndAlso MyOpen.Contains(I) Then
                MyOpen.Remove(I)
                ApplyOpenState()
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
            ' The panel stays in MyPanels, so no index moves when its tab is hidden.
            Panel.Tab.Visible = Panel.OnStrip
            LayOutTabs()
        End If
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Showing() As IReadOnlyList(Of SlidePanel)
        Get
            ' A fresh list on each read, holding only panels whose tab is on the strip.
            Return MyPanels.Where(Function(P As SlidePanel) P.OnStrip).ToList()
        End Get
    End Property

    ' Puts every panel back on the strip.
    Public Sub ShowAll()
        ' LayOutTabs runs once after the loop, and only if some panel was off the strip.
        Dim Moved As Boolean = False
        For Each P In MyPanels
            If Not P.OnStrip Then
                P.OnStrip = True
                Moved = True
            End If
        Next
        If Moved Then LayOutTabs()
    End Sub

    Public Function IndexOf(ByVal Panel As SlidePanel) As Integer
        ' -1 for a panel not in this box.
        Return MyPanels.IndexOf(Panel)
    End Function

    ' The first open panel, or -1 when collapsed. Setting it opens that panel alone.
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedIndex() As Integer
        Get
            If MyOpen.Count = 0 Then Return -1
            ' This is the lowest open index, since every path that fills MyOpen keeps it
            ' ascending.
            Return MyOpen(0)
        End Get
        Set(ByVal Value As Integer)
            Dim Chosen As Integer = Value
            ' With three panels, a value of 7 becomes -1, and that becomes 0 when collapse isn't
            ' allowed.
            If Chosen < -1 OrElse Chosen >= MyPanels.Count Then Chosen = -1
            If Chosen < 0 AndAlso Not _AllowCollapse AndAlso MyPanels.Count > 0 Then
                Chosen = 0
            End If
            ' No event when the result matches what is already open.
            If MyOpen.Count = 1 AndAlso MyOpen(0) = Chosen Then Return
            If MyOpen.Count = 0 AndAlso Chosen < 0 Then Return
            MyOpen.Clear()
            If Chosen >= 0 Then MyOpen.Add(Chosen)
            ApplyOpenState()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property OpenIndices() As IReadOnlyList(Of Integer)
        Get
            ' The live list, read-only to callers, kept ascending.
            Return MyOpen
        End Get
    End Property

    ' Opens the panel beside the others, or closes it if it is open. Has no
    ' effect if it is the only one open and collapse isn't allowed.
    Public Sub ToggleOpen(ByVal Index As Integer)
        If Index < 0 OrElse Index >= MyPanels.Count Then Return
        If MyOpen.Contains(Index) Then
            ' Refused without an event, so one panel stays open.
            If MyOpen.Count = 1 AndAlso Not _AllowCollapse Then Return
            MyOpen.Remove(Index)
        Else
            MyOpen.Add(Index)
            ' The sort keeps MyOpen ascending, which SelectedIndex relies on.
            MyOpen.Sort()
        End If
        ApplyOpenState()
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsCollapsed() As Boolean
        Get
            Return MyOpen.Count = 0
        End Get
    End Property

    Public Sub OpenOnly(ByVal Indices As IEnumerable(Of Integer))
        ' Out-of-range indices and duplicates are dropped and the rest sorted: {3, 1, 1, 9} with
        ' four panels gives {1, 3}.
        Dim ToOpen As List(Of Integer) = Indices _
            .Where(Function(I As Integer) I >= 0 AndAlso I < MyPanels.Count) _
            .Distinct _
            .OrderBy(Function(I As Integer) I) _
            .ToList
        If ToOpen.Count = 0 AndAlso Not _AllowCollapse AndAlso MyPanels.Count > 0 Then
            ToOpen.Add(0)
        End If
        ' No event when the set is unchanged.
        If ToOpen.SequenceEqual(MyOpen) Then Return
        MyOpen.Clear()
        MyOpen.AddRange(ToOpen)
        ApplyOpenState()
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ' Closes every panel, down to the bare strip.
    Public Sub Collapse()
        ' When collapse is off and panels exist, nothing happens and no event is raised.
        If _AllowCollapse OrElse MyPanels.Count <= 0 Then
            If MyOpen.Count = 0 Then Return
            MyOpen.Clear()
            ApplyOpenState()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ' Raised when a tab has been dragged to a new place on the strip.
    Public Event Reordered()

    ''' <summary>
    ''' Read only when a tab is pressed, so changing it mid-drag doesn't stop that drag.
    ''' </summary>
    <DefaultValue(True)>
    <Description("Let a tab be dragged up or down the strip to a new place.")>
    Public Property AllowReorder() As Boolean = True

    ''' <summary>
    ''' Nothing until Arrange or a dropped tab sets both lists together; while WantedTop is Nothing,
    ''' AddPanel skips Reorder.
    ''' </summary>
    Private WantedTop As List(Of String) = Nothing
    Private WantedBottom As List(Of String) = Nothing

    ' Whether an arrangement has been set, by Arrange or by dragging a tab.
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsArranged() As Boolean
        Get
            Return WantedTop IsNot Nothing
        End Get
    End Property

    ' The captions of the panels at the top of the strip, in order.
    Public Function TopCaptions() As List(Of String)
        ' Panels whose tab is off the strip are listed too, in MyPanels order.
        Return MyPanels.Where(Function(P As SlidePanel) Not P.AtEnd) _
            .Select(Function(P As SlidePanel) P.Caption).ToList()
    End Function

    ' The captions of the panels at the bottom of the strip, in order.
    Public Function EndCaptions() As List(Of String)
        Return MyPanels.Where(Function(P As SlidePanel) P.AtEnd) _
            .Select(Function(P As SlidePanel) P.Caption).ToList()
    End Function

    ' Orders the tabs by caption: those named in Top at the top, those in Bottom
    ' at the bottom. Panels not named keep their end.
    Public Sub Arrange(ByVal Top As IEnumerable(Of String), ByVal Bottom As IEnumerable(Of String))
        ' The arrangement is kept, so a panel added later still finds its place.
        WantedTop = New List(Of String)(If(Top, Enumerable.Empty(Of String)()))
        WantedBottom = New List(Of String)(If(Bottom, Enumerable.Empty(Of String)()))
        Reorder()
        LayOutTabs()
    End Sub

    ' Puts the panels in the wanted order, keeping the same panels open.
    Private Sub Reorder()
        If WantedTop Is Nothing OrElse WantedBottom Is Nothing Then Return
        ' The open panels are kept as objects, since their indices may change below.
        Dim WasOpen As List(Of SlidePanel) = MyOpen _
            .Where(Function(I As Integer) I >= 0 AndAlso I < MyPanels.Count) _
            .Select(Function(I As Integer) MyPanels(I)).ToList()
        Dim Rest As New List(Of SlidePanel)(MyPanels)
        Dim Head As New List(Of SlidePanel)
        Dim Tail As New List(Of SlidePanel)
        For Each Name As String In WantedTop
            ' Captions match ignoring case, and each name takes the first panel not yet placed, so
            ' a name listed twice places two panels of that caption.
            Dim P As SlidePanel = Rest.FirstOrDefault(Function(X As SlidePanel) String.Equals(X.Caption, Name, StringComparison.OrdinalIgnoreCase))
            If P Is Nothing Then Continue For
            Rest.Remove(P)
            P.AtEnd = False
            Head.Add(P)
        Next
        For Each Name As String In WantedBottom
            Dim P As SlidePanel = Rest.FirstOrDefault(Function(X As SlidePanel) String.Equals(X.Caption, Name, StringComparison.OrdinalIgnoreCase))
            If P Is Nothing Then Continue For
            Rest.Remove(P)
            P.AtEnd = True
            Tail.Add(P)
        Next
        ' Unnamed panels keep their group and order after the named ones: with A, B, C (at end)
        ' and D, Top = {C} and Bottom = {A} give C, B, D, A.
        Head.AddRange(Rest.Where(Function(P As SlidePanel) Not P.AtEnd))
        Tail.AddRange(Rest.Where(Function(P As SlidePanel) P.AtEnd))
        Dim Desired As List(Of SlidePanel) = Head.Concat(Tail).ToList()
        ' When the order is already right, nothing changes and the open state is left alone.
        If Desired.SequenceEqual(MyPanels) Then Return
        MyPanels.Clear()
        MyPanels.AddRange(Desired)
        Reopen(WasOpen)
    End Sub

    ' Opens the given panels again at their new indices.
    Private Sub Reopen(ByVal Open As List(Of SlidePanel))
        ' The old indices are kept so the panels are only laid out again when the indices really
        ' moved.
        Dim WasIdx As List(Of Integer) = MyOpen.ToList()
        MyOpen.Clear()
        MyOpen.AddRange(Open.Select(Function(P As SlidePanel) MyPanels.IndexOf(P)) _
            .Where(Function(I As Integer) I >= 0) _
            .OrderBy(Function(I As Integer) I))
        ' The indices have moved, so the anchor of a shift-click range is gone.
        Anchor_ = -1
        If Not WasIdx.SequenceEqual(MyOpen) Then ApplyOpenState()
    End Sub

    ''' <summary>
    ''' PressedTab is the tab under a left press; DragTab is set only once the mouse has moved past
    ''' the drag threshold.
    ''' </summary>
    Private PressedTab As SlideTab = Nothing
    Private PressedAt As Point = Point.Empty
    Private DragTab As SlideTab = Nothing
    Private GrabOffset As Integer = 0
    ''' <summary>
    ''' DragSlot and DragToEnd give the slot in the top or bottom group where the carried tab would
    ''' land.
    ''' </summary>
    Private DragSlot As Integer = 0
    Private DragToEnd As Boolean = False
    ''' <summary>
    ''' Fires once, 600 ms after a drag enters a tab, unless the hovered tab changes first.
    ''' </summary>
    Private WithEvents Springing As New Timer With {.Interval = 600}
    Private Hovered As SlideTab = Nothing

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property StripMenu() As ContextMenuStrip = Nothing

    ' Called before the strip menu is shown, to set up its items.
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property StripMenuWanted() As Action(Of ContextMenuStrip) = Nothing

    Private Anchor_ As Integer = -1

    Private Sub Strip_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Tabs have their own MouseUp, so this fires for clicks on the bare strip.
        If e.Button = MouseButtons.Right Then ShowStripMenu(e.Location)
    End Sub

    Public Sub ShowStripMenu(ByVal At As Point)
        If StripMenu Is Nothing Then Exit Sub
        ' The callback can rebuild the menu's items just before it shows.
        If StripMenuWanted IsNot Nothing Then StripMenuWanted.Invoke(StripMenu)
        StripMenu.Show(Strip, At)
    End Sub

    Private Sub Tab_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        PressedTab = Nothing
        If e.Button = MouseButtons.Left AndAlso AllowReorder Then
            PressedTab = TryCast(sender, SlideTab)
            ' MousePosition is in screen coordinates, which the later moves are compared against.
            PressedAt = MousePosition
        End If
    End Sub

    ' Starts dragging a pressed tab once the mouse has moved far enough, and
    ' carries it along the strip.
    Private Sub Tab_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim Tab As SlideTab = TryCast(sender, SlideTab)
        If Tab Is Nothing OrElse PressedTab IsNot Tab Then Return
        ' The button was released without a MouseUp reaching here, so the press is dropped.
        If (MouseButtons And MouseButtons.Left) = MouseButtons.None Then
            PressedTab = Nothing
            Return
        End If
        If DragTab Is Nothing Then
            ' Only vertical movement counts, against the system drag height.
            If Math.Abs(MousePosition.Y - PressedAt.Y) < SystemInformation.DragSize.Height Then Return
            ' With fewer than two tabs on the strip there is nothing to reorder.
            If MyPanels.Where(Function(P As SlidePanel) P.OnStrip).Count() < 2 Then Return
            DragTab = Tab
            ' -1 makes the first Seat call differ from any real slot, so the gap opens straight
            ' away.
            DragSlot = -1
            ' Pressed at strip Y 50 on a tab whose top is 40 gives 10, so with the mouse at 120
            ' the tab's top goes to 110.
            GrabOffset = Strip.PointToClient(PressedAt).Y - Tab.Top
            ' Brought to the front so it draws over the tabs it passes.
            Tab.BringToFront()
        End If
        Dim WantY As Integer = Strip.PointToClient(MousePosition).Y - GrabOffset
        ' Kept inside the strip.
        Tab.Top = Math.Max(0, Math.Min(Math.Max(0, Strip.ClientSize.Height - Tab.Height), WantY))
        Seat(Tab)
    End Sub

    ' Works out which slot the carried tab would drop into, and opens a gap there.
    Private Sub Seat(ByVal Carried As SlideTab)
        Dim Others As List(Of SlidePanel) = MyPanels.Where(Function(P As SlidePanel) P.OnStrip AndAlso P.Tab IsNot Carried).ToList()
        Dim Tops As List(Of SlidePanel) = Others.Where(Function(P As SlidePanel) Not P.AtEnd).ToList()
        Dim Bottoms As List(Of SlidePanel) = Others.Where(Function(P As SlidePanel) P.AtEnd).ToList()
        ' The carried tab's middle is what gets compared with the slot middles.
        Dim Mid As Integer = Carried.Top + Carried.Height \ 2

        ' The middle of each slot, laid out as in LayOutTabs, top group first.
        Dim TStarts As New List(Of Integer)
        Dim TY As Integer = 4
        For Each P As SlidePanel In Tops
            TStarts.Add(TY + P.Tab.Height \ 2)
            TY += P.Tab.Height + 4
        Next
        Dim BStarts As New List(Of Integer)
        ' The bottom group starts at the strip's foot but never above where the top group ended.
        Dim BY As Integer = Math.Max(TY, Strip.ClientSize.Height - 4)
        For I As Integer = Bottoms.Count - 1 To 0 Step -1
            BStarts.Insert(0, BY - Bottoms(I).Tab.Height \ 2)
            BY -= (Bottoms(I).Tab.Height + 4)
        Next

        ' The tab joins the group whose end is nearer.
        Dim TopEnd As Integer = If(Tops.Count > 0, TY - 4, 0)
        Dim BottomEnd As Integer = If(Bottoms.Count > 0, BY + 4, Strip.ClientSize.Height)
        ' With the top group ending at 100 and the bottom starting at 400, a middle at 260 is past
        ' 250 and joins the bottom group.
        Dim ToEnd As Boolean = Mid > (TopEnd + BottomEnd) \ 2
        ' The slot is the count of slot middles above the tab's middle: for 20-high tabs the
        ' middles are 14, 38, 62, so a middle of 50 gives slot 2.
        Dim Slot As Integer = (If(ToEnd, BStarts, TStarts)).Where(Function(C As Integer) C < Mid).Count()
        ' Tabs are only laid out again when the target slot or group changes.
        If Slot <> DragSlot OrElse ToEnd <> DragToEnd Then
            DragSlot = Slot
            DragToEnd = ToEnd
            LayOutTabs()
        End If
    End Sub

    ' A drop. True if one happened, for the mouse release to know not to open.
    Private Function Dropped() As Boolean
        ' Cleared on every release, whether or not a drag happened.
        PressedTab = Nothing
        If DragTab Is Nothing Then Return False
        Dim Tab As SlideTab = DragTab
        DragTab = Nothing

        Dim Panel As SlidePanel = MyPanels.FirstOrDefault(Function(P As SlidePanel) P.Tab Is Tab)
        ' The panel was removed during the drag, so the tabs are only laid out again.
        If Panel Is Nothing Then
            LayOutTabs()
            Return True
        End If

        Dim WasOpen As List(Of SlidePanel) = MyOpen _
            .Where(Function(I As Integer) I >= 0 AndAlso I < MyPanels.Count) _
            .Select(Function(I As Integer) MyPanels(I)).ToList()
        MyPanels.Remove(Panel)
        Panel.AtEnd = DragToEnd
        ' Peers are the other on-strip panels in the target group; the carried panel is already
        ' out of the list.
        Dim Peers As List(Of SlidePanel) = MyPanels.Where(Function(P As SlidePanel) P.OnStrip AndAlso P.AtEnd = DragToEnd).ToList()
        ' Goes before the peer in its slot, after the last peer when past them all, or at the very
        ' end or start when the group is empty: with top peers at indices 0, 2 and 5, slot 1 gives
        ' 2 and slot 3 gives 6.
        Dim At As Integer = If(DragSlot < Peers.Count, MyPanels.IndexOf(Peers(DragSlot)),
            If(Peers.Count > 0, MyPanels.IndexOf(Peers(Peers.Count - 1)) + 1, If(DragToEnd, MyPanels.Count, 0)))
        MyPanels.Insert(At, Panel)
        ' A move by hand becomes the arrangement.
        WantedTop = TopCaptions()
        WantedBottom = EndCaptions()
        Reopen(WasOpen)
        LayOutTabs()
        ' Raised on every completed drop, even one that lands where the tab started.
        RaiseEvent Reordered()
        Return True
    End Function

    ' Opens the tab something is dragged over once it has hovered a while.
    Private Sub Springing_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Springing.Tick
        ' Stopped first, so it opens at most once per hover.
        Springing.Stop()
        If Hovered Is Nothing Then Return
        Dim I As Integer = MyPanels.FindIndex(Function(P As SlidePanel) P.Tab Is Hovered)
        ' Adds the panel to those already open, leaving the others open.
        If I >= 0 AndAlso Not MyOpen.Contains(I) Then
            MyOpen.Add(I)
            MyOpen.Sort()
            ApplyOpenState()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub Tab_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        Waiting(TryCast(sender, SlideTab))
        ' The dragged data isn't taken here; hovering over a tab only opens it.
        e.Effect = DragDropEffects.None
    End Sub

    Private Sub Tab_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        Waiting(TryCast(sender, SlideTab))
        e.Effect = DragDropEffects.None
    End Sub

    Private Sub Tab_DragLeave(ByVal sender As Object, ByVal e As EventArgs)
        ' Leaving clears the hover, which stops the timer.
        Waiting(Nothing)
    End Sub

    ' Restarts the hover timer when the hovered tab changes.
    Private Sub Waiting(ByVal Tab As SlideTab)
        ' Repeated DragOver on the same tab doesn't restart the timer, so the delay counts from
        ' entering it.
        If Tab Is Hovered Then Return
        Hovered = Tab
        Springing.Stop()
        If Hovered IsNot Nothing Then Springing.Start()
    End Sub

    ' A click on a tab: right shows its menu, Ctrl adds or removes it, Shift opens
    ' a range, a plain click opens it alone or closes it if open.
    Private Sub Tab_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' A finished drag eats the release, so the tab isn't also clicked.
        If e.Button = MouseButtons.Left AndAlso Dropped() Then Return
        Dim Tab As SlideTab = TryCast(sender, SlideTab)
        If Tab Is Nothing Then Return
        Dim I As Integer = MyPanels.FindIndex(Function(P As SlidePanel) P.Tab Is Tab)
        If I < 0 Then Return
        ' With no TabMenu set, a right click does nothing.
        If e.Button = MouseButtons.Right Then
            Dim Menu As ContextMenuStrip = MyPanels(I).TabMenu
            If Menu IsNot Nothing Then
                Dim Wanted As Action(Of ContextMenuStrip) = MyPanels(I).TabMenuWanted
                If Wanted IsNot Nothing Then Wanted.Invoke(Menu)
                Menu.Show(Tab, e.Location)
                Return
            End If
        ElseIf e.Button = MouseButtons.Left Then
            If (ModifierKeys And Keys.Control) = Keys.Control Then
                ToggleOpen(I)
                ' The anchor moves to the Ctrl-clicked tab, whether it was opened or closed.
                Anchor_ = I
                Return
            End If
            If (ModifierKeys And Keys.Shift) = Keys.Shift Then
                ' With no anchor yet, only this tab opens; with anchor 1, Shift-clicking 4 opens 1
                ' to 4.
                OpenRange(If(Anchor_ < 0, I, Anchor_), I)
                Return
            End If
            Anchor_ = I
            ' A plain click on an open tab closes it, even with others open, unless AllowCollapse
            ' stops it.
            If MyOpen.Contains(I) Then
                ToggleOpen(I)
                Return
            End If
            SelectedIndex = I
        End If
    End Sub

    ' Opens the panels from one index to the other, both included, and no others.
    Public Sub OpenRange(ByVal FromIndex As Integer, ByVal ToIndex As Integer)
        ' Clamped to existing panels: (-2, 10) with five panels opens 0 to 4, and with no panels
        ' High is -1, so nothing happens.
        Dim Low As Integer = Math.Max(0, Math.Min(FromIndex, ToIndex))
        Dim High As Integer = Math.Min(MyPanels.Count - 1, Math.Max(FromIndex, ToIndex))
        If Low > High Then Return
        MyOpen.Clear()
        For I As Integer = Low To High
            MyOpen.Add(I)
        Next
        ApplyOpenState()
        ' Raised even if that same range was already open.
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    <DefaultValue(20)>
    <Description("Width of the tab strip itself, which is all that shows when collapsed.")>
    Public Property StripThickness() As Integer
        Get
            Return _StripThickness
        End Get
        Set(ByVal Value As Integer)
            _StripThickness = Math.Max(14, Value)
            Strip.Width = _StripThickness
            ' Tab widths are taken from the strip thickness, so the tabs are laid out again.
            LayOutTabs()
            ApplyOpenState()
        End Set
    End Property

    <DefaultValue(280)>
    <Description("Width of the open panel, over and above the strip.")>
    Public Property PanelExtent() As Integer
        Get
            Return _PanelExtent
        End Get
        Set(ByVal Value As Integer)
            _PanelExtent = Math.Max(60, Value)
            ' ApplyOpenState works this into the control's Width.
            ApplyOpenState()
        End Set
    End Property

    <DefaultValue(220)>
    <Description("Width of each panel when more than one is open side by side. Narrower than PanelExtent, so opening a second panel widens the strip without doubling it.")>
    Public Property MultiPanelExtent() As Integer
        Get
            Return _MultiPanelExtent
        End Get
        Set(ByVal Value As Integer)
            _MultiPanelExtent = Math.Max(60, Value)
            ApplyOpenState()
        End Set
    End Property

    ' Off, a panel is always open.
    <DefaultValue(True)>
    <Description("Whether clicking the open tab collapses to the bare strip.")>
    Public Property AllowCollapse() As Boolean
        Get
            Return _AllowCollapse
        End Get
        Set(ByVal Value As Boolean)
            _AllowCollapse = Value
            ' Turning collapse off while collapsed opens the first panel.
            If Not _AllowCollapse AndAlso MyOpen.Count = 0 AndAlso MyPanels.Count > 0 Then
                SelectedIndex = 0
            End If
        End Set
    End Property

    ' The grip goes on the inner edge, away from the strip.
    Private Sub PlaceGrip()
        Grip.Dock = If(_Edge = Edges.Left, DockStyle.Right, DockStyle.Left)
        ' The grip is 10 wide when the box is on the left and 5 on the right.
        Grip.Width = If(_Edge = Edges.Left, 10, 5)
        Grip.Visible = True
        Grip.Cursor = If(MyOpen.Count > 0, Cursors.SizeWE, Cursors.Default)
        ' Keeps Content at the front so its Fill dock is laid out after the grip's.
        Content.BringToFront()
    End Sub

    <DefaultValue(True)>
    <Description("Let the panels be made wider or narrower by dragging their inner edge.")>
    Public Property Resizable() As Boolean = True

    <DefaultValue(120)>
    Public Property MinExtent() As Integer = 120
    <DefaultValue(900)>
    Public Property MaxExtent() As Integer = 900

    Private Sub Grip_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Grip.MouseDown
        If Not Resizable OrElse e.Button <> MouseButtons.Left OrElse MyOpen.Count = 0 Then Return
        Dragging = True
        ' With one panel open the starting width is at least the largest open MinWidth; with
        ' several it is MultiPanelExtent.
        WasWide = If(MyOpen.Count = 1, Math.Max(_PanelExtent, OpenMin()), _MultiPanelExtent)
        ' Screen X is used because the grip moves under the mouse as the control resizes.
        GrabbedAt = Cursor.Position.X
        ' Capture keeps MouseMove coming when the cursor leaves the narrow grip.
        Grip.Capture = True
    End Sub

    Private Sub Grip_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Grip.MouseMove
        If Not Dragging Then Return
        Dim Change As Integer = Cursor.Position.X - GrabbedAt
        ' On the right edge, moving left widens.
        If _Edge = Edges.Right Then Change = -Change
        ' Starting at 280 and moving 50 to the right gives 330, within 120 to 900.
        Dim Wanted As Integer = Math.Max(MinExtent, Math.Min(MaxExtent, WasWide + Change))
        Dim OpenLow As Integer = If(MyOpen.Count = 1, OpenMin(), 0)
        ' With one panel open, the width can't go below the largest MinWidth: for 200, a wanted
        ' 150 becomes 200, or nothing happens if the extent is already at 200 or less.
        If Wanted <= OpenLow Then
            If _PanelExtent <= OpenLow Then Return
            Wanted = OpenLow
        End If
        If MyOpen.Count > 1 Then
            ' The setters call ApplyOpenState, with Dragging true, so Held is skipped.
            If Wanted <> _MultiPanelExtent Then MultiPanelExtent = Wanted
        ElseIf Wanted <> _PanelExtent Then
            PanelExtent = Wanted
        End If
    End Sub

    Private Sub Grip_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Grip.MouseUp
        Dragging = False
        Grip.Capture = False
        ' Raised on every release over the grip, whether or not a drag took place.
        RaiseEvent Resized()
    End Sub

    Private Sub Grip_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Grip.Paint
        If Not Resizable Then Return
        ' The line is drawn on the grip's side that touches the panels.
        Dim X As Integer = If(_Edge = Edges.Left, 0, Grip.Width - 1)
        Using Pen As New Pen(Color.FromArgb(40, SystemColors.ControlText))
            e.Graphics.DrawLine(Pen, X, 0, X, Grip.Height)
        End Using
    End Sub

    <DefaultValue(GetType(Edges), "Left")>
    <Description("Which side of the parent this sits on. The tab strip hugs that edge.")>
    Public Property Edge() As Edges
        Get
            Return _Edge
        End Get
        Set(ByVal Value As Edges)
            _Edge = Value
            ApplyEdge()
        End Set
    End Property

    Private Sub ApplyEdge()
        Strip.Dock = If(_Edge = Edges.Left, DockStyle.Left, DockStyle.Right)
        ' This control's own dock moves too, to that side of its parent.
        Dock = If(_Edge = Edges.Left, DockStyle.Left, DockStyle.Right)
        PlaceGrip()
        Strip.Invalidate(True)
    End Sub

    ' Shows the open panels and hides the rest, timed, and with drawing held
    ' back unless the grip is being dragged.
    Private Sub ApplyOpenState()
        ' MyOpen's indices are all in range here, so MyPanels(I) can be read directly.
        Dim NeverShown As Boolean = MyOpen.Any(Function(I As Integer) Not MyPanels(I).IsHandleCreated)
        Using Watch = Ledger.Timing("strip opened or closed")
            ' Using with Nothing disposes nothing, so Busy only wraps the layout when some open
            ' panel has never had its handle made.
            Using If(NeverShown, New Busy(False), Nothing)
                Using If(Dragging, Nothing, New Held(Me))
                    Laying()
                End Using
            End Using
        End Using
    End Sub

    Private Sub Laying()
        Content.SuspendLayout()
        ' Worked out before the loop below sets Settled, so only panels newly opened get asked for
        ' a width.
        Dim FromMemory As List(Of SlidePanel) = MyOpen.Select(Function(I As Integer) MyPanels(I)) _
            .Where(Function(P As SlidePanel) Not P.Settled AndAlso P.Snap IsNot Nothing).ToList()
        For I As Integer = 0 To MyPanels.Count - 1
            Dim Show As Boolean = MyOpen.Contains(I)
            MyPanels(I).Visible = Show
            MyPanels(I).Tab.Selected = Show
            ' Open panels are marked Settled, so their Snap isn't asked again while they stay
            ' open.
            MyPanels(I).Settled = Show
        Next
        Dim Extent As Integer = If(MyOpen.Count > 1, _MultiPanelExtent, _PanelExtent)
        Dim NeedsEach As Integer = 0
        For Each C As SlidePanel In FromMemory
            Dim Seen As Integer = Extent
            Try
                ' A Snap result of 1000 is cut to 900, and if Snap throws, the width stays as it
                ' was.
                Seen = Math.Max(MinExtent, Math.Min(MaxExtent, C.Snap(Extent, MinExtent, MaxExtent)))
            Catch ex As Exception
            End Try
            If Seen = Extent Then Continue For
            Extent = Seen
            If MyOpen.Count > 1 Then
                ' Written to the field, not the property, since the setter would call
                ' ApplyOpenState again.
                _MultiPanelExtent = Seen
            Else
                _PanelExtent = Seen
            End If
        Next
        For I As Integer = 0 To MyOpen.Count - 1
            Dim Panel As SlidePanel = MyPanels(MyOpen(I))
            ' The last open panel fills the remaining space; the rest are docked Left at a fixed
            ' width.
            Dim IsTop As Boolean = I = MyOpen.Count - 1
            ' A panel's MinWidth can raise its width above the shared extent.
            Dim Wide As Integer = Math.Max(Extent, Panel.MinWidth)
            NeedsEach += Wide
            Panel.Dock = If(IsTop, DockStyle.Fill, DockStyle.Left)
            If Not IsTop Then Panel.Width = Wide
            ' The first open panel goes to the back of the z-order, so it is docked first and sits
            ' leftmost; with three open they get 2, 1, 0.
            Content.Controls.SetChildIndex(Panel, MyOpen.Count - 1 - I)
        Next
        Content.ResumeLayout()
        Grip.Visible = True
        Grip.Cursor = If(MyOpen.Count > 0, Cursors.SizeWE, Cursors.Default)
        ' Strip 20, two panels at 220 and grip 10 give 20 + 440 + 10 = 470.
        Width = _StripThickness + NeedsEach + Grip.Width
    End Sub

    Private Function OpenMin() As Integer
        ' Returns the largest MinWidth among the open panels, or 0 when none is open.
        Dim Narrowest As Integer = 0
        For Each I As Integer In MyOpen
            Narrowest = Math.Max(Narrowest, MyPanels(I).MinWidth)
        Next
        Return Narrowest
    End Function

    Friend Sub Reflow(ByVal Panel As SlidePanel)
        ' Only an open panel can change the layout.
        If MyOpen.Any(Function(I As Integer) MyPanels(I) Is Panel) Then ApplyOpenState()
    End Sub

    Friend Sub Refit(ByVal Panel As SlidePanel)
        If Not MyOpen.Any(Function(I As Integer) MyPanels(I) Is Panel) Then Return
        ' The extents are compared before and after, and Resized is raised only if one moved.
        Dim WasExtent = _PanelExtent
        Dim WasMulti = _MultiPanelExtent
        ApplyOpenState()
        If _PanelExtent <> WasExtent OrElse _MultiPanelExtent <> WasMulti Then
            RaiseEvent Resized()
        End If
    End Sub

    Friend Sub RelayTabs()
        ' Gives other classes in the assembly a way to lay out the tabs again.
        LayOutTabs()
    End Sub

    ' Top group from the top down, bottom group from the bottom up, leaving a gap
    ' where a dragged tab would drop.
    Private Sub LayOutTabs()
        ' The top group starts 4 pixels down, and tabs are spaced 4 apart.
        Dim Y As Integer = 4
        Dim Opening As Boolean = DragTab IsNot Nothing
        ' Gap is the height left for the carried tab.
        Dim Gap As Integer = If(Opening, DragTab.Height + 4, 0)
        Dim Slot As Integer = 0
        For Each P As SlidePanel In MyPanels.Where(Function(X As SlidePanel) X.OnStrip AndAlso Not X.AtEnd AndAlso Not X.Tab Is DragTab)
            ' The gap goes before the tab that holds the target slot.
            If Opening AndAlso Not DragToEnd AndAlso Slot = DragSlot Then Y += Gap
            With P.Tab
                ' Each tab is inset 2 pixels on both sides of the strip.
                .Width = _StripThickness - 4
                .Height = .PreferredExtent
                .Location = New Point(2, Y)
            End With
            Y += P.Tab.Height + 4
            Slot += 1
        Next
        ' A target past the last top tab puts the gap after them.
        If Opening AndAlso Not DragToEnd AndAlso DragSlot >= Slot Then Y += Gap
        Dim Bottom As Integer = Math.Max(Y, Strip.ClientSize.Height - 4)
        Dim Ends As List(Of SlidePanel) = MyPanels.Where(Function(X As SlidePanel) X.OnStrip AndAlso X.AtEnd AndAlso Not X.Tab Is DragTab).ToList()
        ' In the bottom group, a slot equal to the tab count means below them all, so the gap goes
        ' at the very foot.
        If Opening AndAlso DragToEnd AndAlso DragSlot >= Ends.Count Then Bottom -= Gap
        For I As Integer = Ends.Count - 1 To 0 Step -1
            With Ends(I).Tab
                .Width = _StripThickness - 4
                .Height = .PreferredExtent
                .Location = New Point(2, Bottom - .Height)
            End With
            Bottom -= Ends(I).Tab.Height + 4
            ' After placing bottom tab I, the gap goes above it when it holds the target slot.
            If Opening AndAlso DragToEnd AndAlso DragSlot = I Then Bottom -= Gap
        Next
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' The bottom group hangs from the strip's height, so the tabs are laid out again whenever
        ' the height changes.
        LayOutTabs()
    End Sub

End Class
