Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' A lane of clips along a timeline. A header at its left holds the layer's
''' name, what it carries and its toggles, and an optional ruler of elapsed
''' time runs along its top. LayerBasic carries the common handling of lanes
''' and clips, so it is independent of any project's content.
''' </summary>
Public Class LayerBasic
	Inherits StretchableContainer
	Implements IHasProperties

	' The height of the ruler of elapsed time along the top.
	Public Const RulerHeight As Integer = 24
	' The width of the header at the lane's left, where the stretch timeline
	' begins.
	Public Const HeaderWidth As Integer = 104

	Public Event ExcludedChanged()
	Public Event IncludedChanged()
	Private _RangeExcluded As Boolean = False

	Private RangeDragging As Boolean = False
	Private RangeMoved As Boolean = False
	' The clip the drag of the range is limited to, or Nothing when it is in
	' the lane itself.
	Private RangeScope As StretchItem
	Private RangeAnchor As Double
	Private RangeAnchorX As Integer
	Private RangeExtends As Boolean = False
	Private RangeBaseStart As Double
	Private RangeBaseFinish As Double

	Private _Parts As List(Of HeaderPart)		' the header's parts, built on demand
	Private HeldPart As HeaderPart		' the one caught, while the mouse is down on it

	Private _LayerSelected As Boolean = False
	Private _Excluded As Boolean = False
	Private _Included As Boolean = False
	Private _Idle As Boolean = False
	Private ExcludeBox As HeaderToggle
	Private IncludeBox As HeaderToggle

	Private _View As TimeView
	Private _Carries As ChannelSet = ChannelSet.Empty
	Private _LayerName As String = ""
	Private _ShowRuler As Boolean = False

	Public Event Status(ByVal Message As String)
	Public Event AssetDropped(ByVal Clip As ClipBasic, ByVal OriginalPath As String)

	' True while a dropped file is being copied in.
	Private Dropping As Boolean = False

	' True for a layer that makes clips of the files dropped on it.
	<Category("Behavior")>
	<DefaultValue(True)>
	<Description("True when files dropped on the layer are made clips by the layer itself.")>
	Public Property TakesFiles As Boolean = True

	' A new layer of the kind that suits the clip made from a file, holding
	' that clip and named after the file; Nothing when no clip can be made of it.
	Public Shared Function CreateFrom(ByVal FilePath As String) As LayerBasic
		Dim One As ClipBasic = ClipBasic.CreateFrom(FilePath)
		' The layer's kind comes from the clip's kind, by ClipRegistry.
		If One Is Nothing Then Return Nothing
		Dim OneLayer As LayerBasic = DirectCast(Activator.CreateInstance _
		 (ClipRegistry.LayerTypeFor(One.GetType)), LayerBasic)
		OneLayer.Carries = One.Carries
		OneLayer.LayerName = Path.GetFileNameWithoutExtension(FilePath)
		OneLayer.Add(One)
		Return OneLayer
	End Function

	' The dropped files that exist and can be made clips.
	Private Shared Function DroppedFiles(ByVal Data As IDataObject) As String()
		' With no data or no file list, nothing is dropped. Files that are missing or cannot make
		' a clip are left out.
		If Data Is Nothing OrElse Not Data.GetDataPresent(DataFormats.FileDrop) Then Return Array.Empty(Of String)
		Dim Paths As String() = TryCast(Data.GetData(DataFormats.FileDrop), String())
		Return If(Paths, Array.Empty(Of String)).Where(Function(One) _
		 File.Exists(One) AndAlso ClipBasic.CanCreateFrom(One)).ToArray
	End Function

	Protected Overrides Sub OnDragEnter(ByVal drgevent As DragEventArgs)
		MyBase.OnDragEnter(drgevent)
		If TakesFiles Then drgevent.Effect = If(DroppedFiles(drgevent.Data).Length > 0 AndAlso Not Dropping, _
		 DragDropEffects.Copy, DragDropEffects.None)
	End Sub

	Protected Overrides Sub OnDragOver(ByVal drgevent As DragEventArgs)
		MyBase.OnDragOver(drgevent)
		If TakesFiles Then drgevent.Effect = If(DroppedFiles(drgevent.Data).Length > 0 AndAlso Not Dropping, _
		 DragDropEffects.Copy, DragDropEffects.None)
	End Sub

	' The height of the strip at the top of the selected clip; dragging along
	' it selects part of the clip.
	Private _SelectionBorderHeight As Integer = 7

	Private Const HandleSize As Integer = 16
	Private _HandleReach As Integer = 30
	Private PointerAt As New Point(-1000, -1000)
	Public Event HeightChanged()

	Public Sub New()
		AllowDrop = True
		Height = 60
		MinimumLength = 0.05
		_View = New TimeView
		AddHandler _View.Changed, AddressOf ViewChanged
		' The view is created and attached before MatchLimits, which reads it.
		_View.Attach(Me)
		AddHandler _View.SelectionChanged, AddressOf ViewSelectionChanged
		MatchLimits()
		AddHandler SelectionChanged, AddressOf SelectionMoved
	End Sub

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Unhooking keeps the view from holding on to, and calling into, a disposed layer.
		If disposing AndAlso _View IsNot Nothing Then
			RemoveHandler _View.Changed, AddressOf ViewChanged
			RemoveHandler _View.SelectionChanged, AddressOf ViewSelectionChanged
			_View.Detach(Me)
		End If
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' This is an Async Sub, so the form goes on running during each await. Dropping refuses a
	''' second drop until this one ends, and OnDragEnter and OnDragOver show None meanwhile.
	''' </summary>
	Protected Overrides Async Sub OnDragDrop(ByVal drgevent As DragEventArgs)
		MyBase.OnDragDrop(drgevent)
		If Dropping OrElse Not TakesFiles Then Exit Sub
		Dim Paths As String() = DroppedFiles(drgevent.Data)
		If Paths.Length = 0 Then Exit Sub
		' The drop point is read before the first await, while the event's coordinates still
		' apply.
		Dim Start As Double = FromPixel(PointToClient(New Point(drgevent.X, drgevent.Y)).X)
		Dropping = True
		UseWaitCursor = True
		Try
			' Each file that fails to copy or read is reported and skipped, and the rest go on.
			For i As Integer = 0 To Paths.Length - 1
				Dim Name As String = Path.GetFileName(Paths(i))
				RaiseEvent Status("Copying " & Name & " into the project (" & _
				 (i + 1).ToString() & " of " & Paths.Length.ToString() & ")...")

				' The file is copied to the project's own folder first, so that
				' one in a temporary place does not stand as the clip's original.
				Dim Copy As String
				Try
					Copy = Await ProjectAssets.BringAsync(Paths(i), _View.AssetFolder)
				Catch Problem As Exception
					RaiseEvent Status("Could not copy " & Name & ": " & Problem.Message)
					Continue For
				End Try

				Dim One As ClipBasic = ClipBasic.CreateFrom(Copy)
				If One Is Nothing Then
					RaiseEvent Status("Could not read " & Name & ".")
				Else
					' The length is read before Start is moved, so the clip keeps its own length
					' whatever setting Start does to Finish.
					Dim OneLength As Double = One.Length
					One.Start = Math.Max(_View.Minimum, Start)
					One.Finish = One.Start + OneLength
					' The view's end is pushed out to the clip's end, so the clip lies within the
					' limits.
					If One.Finish > _View.Maximum Then _View.SetLimits (_View.Minimum, One.Finish)
					If Add(One) Then
						Selected = One
						' The next file begins where this clip ends, so several dropped files line
						' up end to end. A refused clip does not move the start.
						Start = One.Finish
						RaiseEvent AssetDropped (One, Paths(i))
						RaiseEvent Status("Added " & One.Text & ".")
					End If
				End If
			Next
		Finally
			' The Finally block restores the cursor and the flag even when something fails.
			UseWaitCursor = False
			Dropping = False
		End Try
	End Sub

	<Category("Appearance")>
	<DefaultValue(7)>
	<Description("The height of the thick border along the top of the selected " & _
	 "clip; dragging it selects part of the clip.")>
	Public Property SelectionBorderHeight() As Integer
		Get
			Return _SelectionBorderHeight
		End Get
		Set(ByVal Value As Integer)
			' The border is kept between 2 and the ruler's height.
			_SelectionBorderHeight = Math.Max(2, Math.Min(RulerHeight, Value))
			Invalidate
		End Set
	End Property

	' In the selected clip, its border along the top selects part of it; the
	' rest of it moves it.
	Protected Overrides Function IsMoveZone(ByVal Item As StretchItem, _
	 ByVal Rect As Rectangle, ByVal At As Point) As Boolean
		' The border strip is kept only on a clip at least twice its height; on a shorter clip,
		' any point moves it.
		If ReferenceEquals(Item, Selected) AndAlso Rect.Height >= 2 * _SelectionBorderHeight Then
			Return At.Y >= Rect.Top + _SelectionBorderHeight
		End If
		Return True
	End Function

	Protected Function BorderOver(ByVal Item As StretchItem, ByVal Rect As Rectangle) As Integer
		If Not ReferenceEquals(Item, Selected) OrElse Rect.Height < 2 * _SelectionBorderHeight Then Return 0
		Return _SelectionBorderHeight
	End Function

	' The selected clip's mark: a thick border along its top for drag-selecting
	' part of it and, on the stretchable layers, the handles at each edge for
	' scaling and stretching it.
	Protected Overrides Sub DrawSelectedMark(ByVal G As Graphics, ByVal Item As StretchItem, ByVal Rect As Rectangle)
		If Rect.Height >= 2 * _SelectionBorderHeight Then
			Dim BorderArea As New Rectangle(Rect.Left, Rect.Top, Rect.Width, _SelectionBorderHeight)
			Using Fill As New SolidBrush(Color.FromArgb(235, 235, 240, 255))
				G.FillRectangle(Fill, BorderArea)
			End Using
			Using Edge As New Pen(Color.FromArgb(160, 90, 120, 190))
				G.DrawLine(Edge, BorderArea.Left, BorderArea.Bottom, _
				 BorderArea.Right, BorderArea.Bottom)
			End Using
		End If
		If Not HasStretchHandles(Item, Rect) Then Exit Sub
		For Each OnRight As Boolean In {False, True}
			If CanScale(Item) Then DrawScaleHandle(G, _
			 HandleRect(Rect, OnRight, False), OnRight)
			DrawClockHandle(G, HandleRect(Rect, OnRight, True))
		Next
	End Sub

	' Layers that admit more than the basics let their kinds decide which
	' clips stretch, and whether one that does can also be scaled; both decide
	' which handles show.
	Protected Overridable Function CanStretch(ByVal Item As StretchItem) As Boolean
		Return True
	End Function

	Protected Overridable Function CanScale(ByVal Item As StretchItem) As Boolean
		Return True
	End Function

	' How near the pointer must be to the selected clip's beginning or end
	' before its handles, for stretching it, show.
	<Category("Behavior")>
	<DefaultValue(30)>
	<Description("How near the pointer must be to the selected clip's end for " & _
	 "its stretch handles to show.")>
	Public Property HandleReach() As Integer
		Get
			Return _HandleReach
		End Get
		Set(ByVal Value As Integer)
			' The reach is never less than a handle's size, nor more than 200.
			_HandleReach = Math.Max(HandleSize, Math.Min(200, Value))
			Invalidate
		End Set
	End Property

	' A drag keeps its handles on; otherwise they show when the pointer is
	' near an end.
	Private Function HandlesVisible(ByVal Rect As Rectangle) As Boolean
		If IsDragging Then Return True
		' The pointer may be 4 pixels above or below the clip and still count as near it.
		If PointerAt.Y < Rect.Top - 4 OrElse PointerAt.Y > Rect.Bottom + 4 Then Return False
		Return Math.Abs(PointerAt.X - Rect.Left) <= _HandleReach OrElse _
		 Math.Abs(PointerAt.X - Rect.Right) <= _HandleReach
	End Function

	' The selected clip's handles show on a layer that stretches its clips,
	' when the clip is tall enough for them below its border and the pointer
	' is near enough to an end.
	Private Function HasStretchHandles(ByVal Item As StretchItem, ByVal Rect As Rectangle) As Boolean
		' With the default border of 7, a clip must be at least 43 pixels tall for its handles to
		' show.
		Return CanStretch(Item) AndAlso Rect.Height >= 32 + _SelectionBorderHeight + 4 AndAlso HandlesVisible(Rect)
	End Function

	' Records where the pointer is, redrawing when the selected clip's handles
	' appear or vanish.
	Private Sub NoticePointer(ByVal At As Point)
		Dim Grab As StretchItem = Selected
		Dim Was As Boolean = False
		Dim Now As Boolean = False
		If Grab IsNot Nothing Then
			Dim Rect As Rectangle = ItemRect(Grab)
			' Visibility is compared before and after the move, so the control redraws only when
			' the handles appear or vanish.
			Was = HandlesVisible(Rect)
			PointerAt = At
			Now = HandlesVisible(Rect)
		Else
			PointerAt = At
		End If
		If Was <> Now Then Invalidate
	End Sub

	Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
		MyBase.OnMouseLeave(e)
		' A point far off the control hides the handles once the pointer leaves.
		NoticePointer (New Point(-1000, -1000))
	End Sub

	' A handle sits just outside the edge of the end it moves: the scale
	' handle a third of the way down, the clock handle, which stretches the
	' clip in time alone, three quarters down.
	Private Const ClockGap As Integer = 3
	Private Shared Function HandleRect(ByVal Rect As Rectangle, _
	 ByVal OnRight As Boolean, ByVal Clock As Boolean) As Rectangle
		Dim X As Integer = If(OnRight, Rect.Right + ClockGap, Rect.Left - ClockGap - HandleSize)
		' For a clip with top 10 and height 50, the scale handle is centred at 27 and the clock
		' handle at 47. Each is 16 square and sits 3 pixels outside the edge.
		Dim Y As Integer = If(Clock, Rect.Top + CInt(Rect.Height * 0.74), _
		 Rect.Top + CInt(Rect.Height * 0.34))
		Return New Rectangle(X, Y - HandleSize \ 2, HandleSize, HandleSize)
	End Function

	Protected Overrides Function HandleGripAt(ByVal Item As StretchItem, _
	 ByVal Rect As Rectangle, ByVal At As Point) As StretchGrip
		If Not HasStretchHandles(Item, Rect) Then Return StretchGrip.None
		For Each OnRight As Boolean In {False, True}
			' Each side is tested for its scale handle first, then its clock handle, left side
			' before right.
			If CanScale(Item) Then
				If HandleRect(Rect, OnRight, False).Contains(At) Then
					Return If(OnRight, StretchGrip.FinishScale, StretchGrip.StartScale)
				End If
			End If
			If HandleRect(Rect, OnRight, True).Contains(At) Then
				Return If(OnRight, StretchGrip.FinishStretch, StretchGrip.StartStretch)
			End If
		Next
		Return StretchGrip.None
	End Function

	' A scale handle: a dark backing, a light frame with a bar at one side,
	' and an arrow pointing the way the end moves.
	Private Sub DrawScaleHandle(ByVal G As Graphics, ByVal Box As Rectangle, _
	 ByVal OnRight As Boolean)
		Using Back As New SolidBrush(Color.FromArgb(215, 30, 34, 44))
			G.FillRectangle(Back, Box)
		End Using
		Using Edge As New Pen(Color.FromArgb(235, 235, 240, 255), 1.5!)
			G.DrawRectangle(Edge, Box.Left, Box.Top, Box.Width - 1, Box.Height - 1)
			Dim LinePosition As Integer = If(OnRight, Box.Left + 3, Box.Right - 4)
			G.DrawLine(Edge, LinePosition, Box.Top + 3, LinePosition, Box.Bottom - 4)
		End Using
		' The direction arrow.
		Dim Tip As Integer = If(OnRight, Box.Right - 3, Box.Left + 3)
		Dim Base As Integer = If(OnRight, Box.Left + 7, Box.Right - 8)
		Dim Middle As Integer = Box.Top + Box.Height \ 2
		Using Arrow As New SolidBrush(Color.FromArgb(235, 235, 240, 255))
			G.FillPolygon(Arrow, New Point() {New Point(Tip, Middle), _
			 New Point(Base, Middle - 4), New Point(Base, Middle + 4)})
		End Using
	End Sub

	' A clock handle: a dark dial in a golden ring, with two light hands.
	Private Sub DrawClockHandle(ByVal G As Graphics, ByVal Box As Rectangle)
		' The caller's smoothing mode is restored afterwards, so later drawing is not anti-aliased
		' by accident.
		Dim Was As SmoothingMode = G.SmoothingMode
		G.SmoothingMode = SmoothingMode.AntiAlias
		Dim Dial As New Rectangle(Box.Left + 1, Box.Top + 1, Box.Width - 3, Box.Height - 3)
		Using Back As New SolidBrush(Color.FromArgb(215, 30, 34, 44))
			G.FillEllipse(Back, Dial)
		End Using
		Using Edge As New Pen(Color.FromArgb(240, 200, 70), 2!)
			G.DrawEllipse(Edge, Dial)
		End Using
		Using Hand As New Pen(Color.FromArgb(240, 240, 245), 1.5!)
			Dim Center As New Point(Dial.Left + Dial.Width \ 2, Dial.Top + Dial.Height \ 2)
			G.DrawLine(Hand, Center, New Point(Center.X, Dial.Top + 3))
			G.DrawLine(Hand, Center, New Point(Center.X + 3, Center.Y + 2))
		End Using
		G.SmoothingMode = Was
	End Sub

	' True when the time selection shows on this layer: the layer is not kept
	' out of it, and the selection lies in no clip or in one of this layer's.
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property RangeSelected() As Boolean
		Get
			If Not _View.HasSelection OrElse _RangeExcluded Then Return False
			Dim Scope As Object = _View.SelectionScope
			' A selection scoped to no clip shows on every layer that is not excluded from it. One
			' scoped to a clip shows only on the layer that holds it.
			If Scope Is Nothing Then Return True
			For Each One As StretchItem In Items
				If ReferenceEquals(One, Scope) Then Return True
			Next
			Return False
		End Get
	End Property

	' True keeps the time selection from showing on this layer.
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property RangeExcluded() As Boolean
		Get
			Return _RangeExcluded
		End Get
		Set(ByVal Value As Boolean)
			If _RangeExcluded <> Value Then
				_RangeExcluded = Value
				Invalidate
			End If
		End Set
	End Property

	Private Sub ViewSelectionChanged()
		Invalidate
	End Sub

	' Starts a drag of the time selection: over the ruler at the top, where a
	' click seeks the playhead as well, and over a clip, where it selects part
	' of it, inside it.
	Private Sub BeginRange(ByVal e As MouseEventArgs, ByVal InClip As StretchItem, _
	 Optional ByVal OnRuler As Boolean = False)
		RangeDragging = True
		RangeMoved = False
		RangeScope = InClip
		RangeAnchor = FromPixel (e.X)
		RangeAnchorX = e.X
		' Widening applies only to a lane drag with Shift held and a selection already in place.
		' The old bounds are kept so the drag can take them in.
		RangeExtends = InClip Is Nothing AndAlso (Control.ModifierKeys And Keys.Shift) = Keys.Shift AndAlso _View.HasSelection
		RangeBaseStart = _View.SelectionStart
		RangeBaseFinish = _View.SelectionFinish
		' In a clip, the anchor is held inside that clip.
		If InClip IsNot Nothing Then RangeAnchor = Math.Max(InClip.Start, _
		 Math.Min(InClip.Finish, RangeAnchor))
		' Shift+clicking the ruler selects from the playhead to where the click
		' landed, leaving the playhead where it is.
		If OnRuler AndAlso (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
			Dim MeetAt As Double = RangeAnchor
			RangeAnchor = _View.Position
			RangeExtends = False
			' Marking the range as moved keeps FinishRange from clearing the selection just made,
			' and the playhead stays where it is.
			RangeMoved = True
			_View.SetSelection (RangeAnchor, MeetAt, Nothing)
		ElseIf OnRuler Then
			_View.Position = RangeAnchor
		End If
	End Sub

	Private Sub ContinueRange(ByVal e As MouseEventArgs)
		' The pointer must move 4 pixels before a press counts as a drag, so a plain click does
		' not select a sliver of time.
		If Not RangeMoved AndAlso Math.Abs(e.X - RangeAnchorX) < 4 Then Return
		RangeMoved = True
		Dim Time As Double = FromPixel (e.X)
		If RangeScope IsNot Nothing Then
			Time = Math.Max(RangeScope.Start, Math.Min(RangeScope.Finish, Time))
			_View.SetSelection (RangeAnchor, Time, RangeScope)
		ElseIf RangeExtends Then
			' Widening keeps the previous selection and takes in the new stretch.
			_View.SetSelection (Math.Min(RangeBaseStart, Math.Min(RangeAnchor, Time)), _
			 Math.Max(RangeBaseFinish, Math.Max(RangeAnchor, Time)), Nothing)
		Else
			_View.SetSelection (RangeAnchor, Time, Nothing)
		End If
	End Sub

	Private Sub FinishRange()
		If Not RangeDragging Then Exit Sub
		RangeDragging = False
		RangeScope = Nothing
		' A press with no drag clears the time selection.
		If Not RangeMoved Then _View.ClearSelection()
	End Sub

	' A clip selected here deselects the layer itself and what is selected on
	' the other layers, there being one selection at a time.
	Private Sub SelectionMoved()
		If Selected IsNot Nothing Then
			LayerSelected = False
			ClearOthers
		End If
	End Sub

	' Deselects the clips and the layer itself on every other layer, the one
	' selection showing at a time.
	Private Sub ClearOthers()
		' The list is copied first, so whatever setting another layer's selection sets off cannot
		' alter the sequence being walked. Their SelectionMoved does nothing, their Selected being
		' Nothing, so this does not recurse.
		For Each One As LayerBasic In _View.Attached.OfType(Of LayerBasic) _
		 .ToList
			If Not ReferenceEquals(One, Me) Then
				One.Selected = Nothing
				One.LayerSelected = False
			End If
		Next
	End Sub

	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property LayerSelected() As Boolean
		Get
			Return _LayerSelected
		End Get
		Set(ByVal Value As Boolean)
			If _LayerSelected = Value Then Exit Property
			_LayerSelected = Value
			' Selecting the layer drops its clip selection. IsItemSelected then marks every clip
			' as selected.
			If Value Then Selected = Nothing
			OnSelectionChanged()
		End Set
	End Property

	' What the properties panel shows: the layer when it is selected itself,
	' else the selected clip.
	Public ReadOnly Property SelectedSubject() As IHasProperties
		Get
			If _LayerSelected Then Return Me
			Return TryCast(Selected, IHasProperties)
		End Get
	End Property

	Protected Overrides Function IsItemSelected(ByVal Item As StretchItem) As Boolean
		Return _LayerSelected OrElse MyBase.IsItemSelected(Item)
	End Function

	Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
		' Escape deselects the layer and clears the time selection, then the base sees the key.
		If e.KeyCode = Keys.Escape Then
			LayerSelected = False
			_View.ClearSelection()
		End If
		MyBase.OnKeyDown(e)
	End Sub

	' A clip may be dropped on whichever layer of the same view lies under the
	' pointer, this layer's or not.
	Protected Overrides Function TargetAt(ByVal ScreenPoint As Point) As StretchableContainer
		' The layer's own area is tested first. Over no visible layer of the view, the clip stays
		' here.
		If RectangleToScreen(ClientRectangle).Contains(ScreenPoint) Then Return Me
		For Each One As LayerBasic In _View.Attached.OfType(Of LayerBasic)
			If ReferenceEquals(One, Me) OrElse Not One.Visible Then Continue For
			If One.RectangleToScreen(One.ClientRectangle).Contains(ScreenPoint) Then Return One
		Next
		Return Me
	End Function

	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property View() As TimeView
		Get
			Return _View
		End Get
		Set(ByVal Value As TimeView)
			' Nothing is ignored, so the layer always has a view. The old view is unhooked before
			' the new one is hooked.
			If Value Is Nothing OrElse ReferenceEquals(Value, _View) Then Exit Property
			RemoveHandler _View.Changed, AddressOf ViewChanged
			RemoveHandler _View.SelectionChanged, AddressOf ViewSelectionChanged
			_View.Detach(Me)
			_View = Value
			AddHandler _View.Changed, AddressOf ViewChanged
			AddHandler _View.SelectionChanged, AddressOf ViewSelectionChanged
			_View.Attach(Me)
			MatchLimits()
			Invalidate
		End Set
	End Property

	<Category("Behavior")>
	<DefaultValue(0)>
	<Description("The number of channels of every clip on this layer; 0 for a " & _
	 "layer that has none.")>
	Public Property Channels() As Integer
		Get
			Return _Carries.Count(ChannelKind.Sound)
		End Get
		Set(ByVal Value As Integer)
			Carries = _Carries.[With](ChannelKind.Sound, Value)
		End Set
	End Property

	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property Carries() As ChannelSet
		Get
			Return _Carries
		End Get
		Set(ByVal Value As ChannelSet)
			' Nothing stands for no channels, and the height is fitted to what is carried.
			_Carries = If(Value, ChannelSet.Empty)
			FitHeight
			Invalidate
		End Set
	End Property

	Private _AutoHeight As Boolean = True
	Private Const FootHeight As Integer = 6	' the bottom margin below the header's parts

	' True lets the layer be as tall as its contents need.
	<Category("Layout")>
	<DefaultValue(True)>
	<Description("True lets the layer be as tall as its contents need.")>
	Public Property AutoHeight() As Boolean
		Get
			Return _AutoHeight
		End Get
		Set(ByVal Value As Boolean)
			_AutoHeight = Value
			FitHeight
		End Set
	End Property

	' The height the layer's body needs; taller layers say so by overriding this.
	Protected Overridable ReadOnly Property BodyHeight() As Integer
		Get
			Return 40
		End Get
	End Property

	Public Function NeededHeight() As Integer
		Dim Framing As Integer = If(_ShowRuler, RulerHeight, 0) + 2
		Dim Needing As Integer = 0
		For Each One As HeaderPart In HeaderParts()
			Needing += One.RowHeight + 2
		Next
		' The header's name and carries take 36 pixels above its parts, with a
		' margin below them; the body asks for its own height.
		Return Math.Max(Framing + 36 + Needing + FootHeight, Framing + BodyHeight + 2)
	End Function

	' Shrinks or grows to NeededHeight, raising HeightChanged so that the layers
	' below follow.
	Public Sub FitHeight()
		If Not _AutoHeight Then Exit Sub
		Dim Fit As Integer = NeededHeight()
		' HeightChanged is raised only when the height actually changes.
		If Height <> Fit Then
			Height = Fit
			RaiseEvent HeightChanged
		End If
	End Sub

	' The height is fitted again once the layer is shown, its properties set.
	Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
		' Properties set before the handle existed may have changed what the height needs.
		MyBase.OnHandleCreated(e)
		FitHeight()
	End Sub

	<Category("Behavior")>
	<DefaultValue(False)>
	<Description("True for a layer whose clips have a picture.")>
	Public Property Picture() As Boolean
		Get
			Return _Carries.Has(ChannelKind.Picture)
		End Get
		Set(ByVal Value As Boolean)
			' Turning Picture on keeps an existing count of pictures and sets 1 when there was
			' none.
			Carries = _Carries.[With](ChannelKind.Picture, If(Value, Math.Max(1, _Carries.Count(ChannelKind.Picture)), 0))
		End Set
	End Property

	<Category("Appearance")>
	<DefaultValue("")>
	<Description("What the layer is called.")>
	Public Property LayerName() As String
		Get
			Return _LayerName
		End Get
		Set(ByVal Value As String)
			_LayerName = If(Value, "")
			Invalidate
		End Set
	End Property

	<Category("Appearance")>
	<DefaultValue(False)>
	<Description("True gives the layer a ruler of elapsed time along its top.")>
	Public Property ShowRuler() As Boolean
		Get
			Return _ShowRuler
		End Get
		Set(ByVal Value As Boolean)
			_ShowRuler = Value
			FitHeight
			Invalidate
		End Set
	End Property

	<Category("Behavior")>
	<DefaultValue(False)>
	<Description("True when the layer takes no part: nothing of it is shown or heard.")>
	Public Property Excluded() As Boolean
		Get
			Return _Excluded
		End Get
		Set(ByVal Value As Boolean)
			' The toggles' handlers assign back into this property. If setting Checked raises
			' Toggled, this unchanged-value exit ends that round trip.
			If _Excluded = Value Then Exit Property
			' Exclude and Include are never both on: turning one on turns the other off. The boxes
			' are brought in line before any event is raised, and the event of the value set is
			' raised first.
			Dim Crossed As Boolean = Value AndAlso _Included
			If Crossed Then _Included = False
			_Excluded = Value
			If ExcludeBox IsNot Nothing Then ExcludeBox.Checked = _Excluded
			If IncludeBox IsNot Nothing Then IncludeBox.Checked = _Included
			Invalidate
			RaiseEvent ExcludedChanged
			If Crossed Then RaiseEvent IncludedChanged
		End Set
	End Property

	<Category("Behavior")>
	<DefaultValue(False)>
	<Description("True when this layer is among those that take part alone.")>
	Public Property Included() As Boolean
		Get
			Return _Included
		End Get
		Set(ByVal Value As Boolean)
			If _Included = Value Then Exit Property
			' This mirrors Excluded: turning Include on turns Exclude off.
			Dim Crossed As Boolean = Value AndAlso _Excluded
			If Crossed Then _Excluded = False
			_Included = Value
			If ExcludeBox IsNot Nothing Then ExcludeBox.Checked = _Excluded
			If IncludeBox IsNot Nothing Then IncludeBox.Checked = _Included
			Invalidate
			RaiseEvent IncludedChanged
			If Crossed Then RaiseEvent ExcludedChanged
		End Set
	End Property

	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property [Idle]() As Boolean
		Get
			Return _Idle
		End Get
		Set(ByVal Value As Boolean)
			If _Idle = Value Then Exit Property
			_Idle = Value
			Invalidate
		End Set
	End Property

	' The layer's name, or "Layer" when it has none.
	Public ReadOnly Property PropertiesTitle() As String Implements IHasProperties.PropertiesTitle
		Get
			Return If(_LayerName = "", "Layer", _LayerName)
		End Get
	End Property

	' The layer's properties, under "Layer"; an editable one carries the
	' function that takes an entered value and sets the property. Inheritors
	' show what they add beneath the base's.
	Public Overridable Function Properties() As IReadOnlyList(Of PropertyEntry) _
	 Implements IHasProperties.Properties
		Return New List(Of PropertyEntry) From { _
		 New PropertyEntry("Layer", "Name", _LayerName, PropertyKind.Text, _
		  Function(Value As String) As String
			  LayerName = If(Value, "").Trim()
			  Return ""
		  End Function), _
		 New PropertyEntry("Layer", "Carries", _Carries.ToString(), PropertyKind.Text, Nothing), _
		 New PropertyEntry("Layer", "Number of clips", Items.Count.ToString _
		  (System.Globalization.CultureInfo.InvariantCulture), PropertyKind.Number, Nothing), _
		 New PropertyEntry("Layer", "Exclude", If(_Excluded, "Yes", "No"), PropertyKind.YesNo, _
		  Function(Value As String) As String
			  Excluded = IsYes(Value)
			  Return ""
		  End Function), _
		 New PropertyEntry("Layer", "Include", If(_Included, "Yes", "No"), PropertyKind.YesNo, _
		  Function(Value As String) As String
			  Included = IsYes(Value)
			  Return ""
		  End Function)}
	End Function

	Private Shared Function IsYes(ByVal Text As String) As Boolean
		Dim T As String = If(Text, "").Trim().ToLowerInvariant()
		' The check is case-insensitive, and anything else, empty text included, is No.
		Return T = "yes" OrElse T = "true" OrElse T = "on" OrElse T = "1"
	End Function

	' The clips of the layer, in order.
	Public Function Clips() As IEnumerable(Of ClipBasic)
		Return Items.OfType(Of ClipBasic)()
	End Function

	' What a number of channels is called: Mono, Stereo, 5.1 and 7.1 by name,
	' else the number.
	Public Shared Function ChannelName(ByVal Count As Integer) As String
		Select Case Count
			' Zero channels has no name; a count without a name reads like "3 channels".
			Case 0 : Return ""
			Case 1 : Return "Mono"
			Case 2 : Return "Stereo"
			Case 6 : Return "5.1"
			Case 8 : Return "7.1"
			Case Else : Return Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " channels"
		End Select
	End Function

	' True when a clip of these carries fits the layer's: a kind, or more of
	' it, than the layer has does not.
	Public Function CanAccept(ByVal Clip As ChannelSet) As Boolean
		Return If(Clip, ChannelSet.Empty).FitsIn(_Carries)
	End Function

	Public Function CanAccept(ByVal ClipChannels As Integer, Optional ByVal ClipPicture As Boolean = False) As Boolean
		' The clip is taken to carry one picture or none, ClipChannels of sound, and nothing of
		' the third kind.
		Return CanAccept(ChannelSet.[Of](If(ClipPicture, 1, 0), ClipChannels, 0))
	End Function

	' A clip can be put only where its kinds of channels do not outgrow the
	' layer's.
	Protected Overrides Function Refusal(ByVal Item As StretchItem) As String
		Dim One As ClipBasic = TryCast(Item, ClipBasic)
		' Anything but a clip is refused before channels are compared; the base's rules apply
		' last.
		If One Is Nothing Then Return "Only a clip can be put on a layer."
		If Not CanAccept(One.Carries) Then _
		 Return "A " & One.Carries.KindsWords() & " clip cannot go on a " & _
		  _Carries.KindsWords() & " layer."
		Return MyBase.Refusal(Item)
	End Function

	Private Sub MatchLimits()
		Minimum = _View.Minimum
		Maximum = _View.Maximum
		' The only snap point is the playhead.
		Snaps.Clear()
		Snaps.Add(_View.Position)
	End Sub

	Private Sub ViewChanged()
		MatchLimits()
		Invalidate
	End Sub

	Public Overrides Function ToPixel(ByVal Value As Double) As Single
		Dim Span As Double = _View.Span
		Dim Lane As Rectangle = LaneBounds
		If Span <= 0 Then Return Lane.Left
		' Take Start 10, Span 20 and a lane from 104 that is 400 wide. Time 15 lands at 104 + 5/20
		' × 400 = 204. A zero span puts every time at the lane's left.
		Return CSng(Lane.Left + (Value - _View.Start) / Span * Lane.Width)
	End Function

	Public Overrides Function FromPixel(ByVal X As Single) As Double
		Dim Lane As Rectangle = LaneBounds
		' The width is at least 1, so a collapsed control never divides by zero.
		Return _View.Start + (X - Lane.Left) / Math.Max(1, Lane.Width) * _View.Span
	End Function

	Protected Overrides ReadOnly Property LaneBounds() As Rectangle
		Get
			' The lane starts below the ruler, when there is one, and 2 pixels of margin. It keeps
			' 2 pixels at the bottom and is never narrower or shorter than 1.
			Dim Header As Integer = If(_ShowRuler, RulerHeight, 0) + 2
			Return New Rectangle(HeaderWidth, Header, Math.Max(1, ClientSize.Width - HeaderWidth), _
			 Math.Max(1, ClientSize.Height - Header - 2))
		End Get
	End Property

	' A time as hours, minutes and seconds with its frames after a comma, like
	' 00:00:00,04; the frames take at least two digits.
	Public Shared Function FrameText(ByVal Seconds As Double, ByVal FrameRate As Double) As String
		' The frame rate is rounded to a whole count and the time to the nearest whole frame. At
		' 25 fps, 2.16 seconds is 54 frames, which gives "00:00:02,04". At 29.97 fps, Rate is 30.
		Dim FPS As Double = Math.Max(1.0, FrameRate)
		Dim Rate As Long = CLng(Math.Round(FPS))
		Dim Total As Long = CLng(Math.Round(Math.Max(0.0, Seconds) * FPS))
		Dim S As Long = Total \ Rate
		Dim F As Long = Total Mod Rate
		' The frames take as many digits as the highest frame number needs, at least two. At 25
		' fps the highest is 24, so two; at 120 fps it is 119, so three.
		Dim Places As Integer = Math.Max(2, (Rate - 1).ToString(System.Globalization.CultureInfo.InvariantCulture).Length)
		Return (S \ 3600).ToString("00") & ":" & (S \ 60 Mod 60).ToString("00") & _
		 ":" & (S Mod 60).ToString("00") & "," & F.ToString(New String("0"c, Places))
	End Function

	' How a time shows: in frames when the view shows frames, else to the
	' thousandth of a second.
	Public Function ShowTime(ByVal Seconds As Double) As String
		If _View.ShowFrames Then
			Return FrameText(Seconds, _View.FrameRate)
		Else
			Return TimeText(Seconds, 0.001)
		End If
	End Function

	' Reads a time written as FrameText writes it, or as seconds, minutes and
	' hours separated by colons; True when the text is one.
	Public Shared Function TryParseTime(ByVal Text As String, ByRef Seconds As Double, _
	 Optional ByVal FrameRate As Double = 30) As Boolean
		' Seconds is 0 whenever False is returned.
		Seconds = 0.0
		If String.IsNullOrWhiteSpace (Text) Then Return False
		Dim S As String = Text.Trim()
		Dim Fraction As Double = 0.0
		Dim Comma As Integer = S.IndexOf(","c)
		If Comma >= 0 Then
			Dim F As Double
			' Text after the comma counts frames, turned into seconds at FrameRate. At 30 fps,
			' "1:02,15" is 62 + 0.5 = 62.5 seconds. A text beginning with the comma counts from
			' zero.
			If Not Double.TryParse(S.Substring(Comma + 1), Globalization.NumberStyles.Float, _
			 Globalization.CultureInfo.InvariantCulture, F) OrElse F < 0 Then Return False
			Fraction = F / Math.Max(1.0, FrameRate)
			S = S.Substring(0, Comma)
			If S = "" Then S = "0"
		End If
		' Up to three parts, read as hours, minutes and seconds from the right, and each may hold
		' a fraction. "1:30.5" is 90.5 seconds.
		Dim Parts As String() = S.Split(":"c)
		If Parts.Length > 3 Then Return False
		Dim Total As Double = 0.0
		For i As Integer = 0 To Parts.Length - 1
			Dim P As Double
			If Not Double.TryParse(Parts(i), Globalization.NumberStyles.Float, _
			 Globalization.CultureInfo.InvariantCulture, P) Then Return False
			If P < 0 Then Return False
			' A minus sign in any part after the first is refused, even one that reads as zero.
			If i > 0 AndAlso Parts(i).Contains("-"c) Then Return False
			Total = Total * 60 + P
		Next
		Seconds = Total + Fraction
		Return True
	End Function

	' How far apart the ruler's marks may stand: from the hundredth of a
	' second to two hours, or, when frames show, a few frames before whole
	' seconds.
	Private Shared ReadOnly Steps As Double() = {0.01, 0.02, 0.05, 0.1, 0.2, _
	 0.5, 1.0, 2.0, 5.0, 10.0, 15.0, 30.0, 60.0, 120.0, 300.0, 600.0, 900.0, _
	 1800.0, 3600.0, 7200.0}
	Private Shared ReadOnly FrameSteps As Integer() = {1, 2, 5, 10, 15}

	Public Shared Function NiceStep(ByVal PixelsPerSecond As Double, _
	 ByVal LabelWidth As Integer, Optional ByVal FrameRate As Double = 0) As Double
		' A zero or negative scale has no sensible spacing, so the widest step is used.
		If PixelsPerSecond <= 0 Then Return Steps(Steps.Length - 1)
		If FrameRate > 0 Then
			For Each Frames As Integer In FrameSteps
				Dim Step1 As Double = Frames / FrameRate
				' With frames shown, only steps shorter than a second are counted in frames; past
				' that, only whole-second steps are taken. At 25 fps, 100 px/s and a label width
				' of 96, the 1 to 15 frame steps are all too narrow (15 frames is 60 px), so the
				' step is 1.0.
				If Frames < FrameRate AndAlso Step1 * PixelsPerSecond >= LabelWidth Then Return Step1
			Next
			For Each Step1 As Double In Steps
				If Step1 >= 1.0 AndAlso Step1 * PixelsPerSecond >= LabelWidth Then Return Step1
			Next
			Return Steps(Steps.Length - 1)
		End If
		For Each Step1 As Double In Steps
			If Step1 * PixelsPerSecond >= LabelWidth Then Return Step1
		Next
		Return Steps(Steps.Length - 1)
	End Function

	' How a time shows on the ruler: its hours, minutes and seconds and, as the
	' steps come to tenths, hundredths or thousandths of a second, those
	' decimal places.
	Public Shared Function TimeText(ByVal Seconds As Double, Optional ByVal StepSize As Double = 1.0) As String
		' Decimals follows the step size: 0.05 gives Ceiling(1.301) = 2 places. The tiny
		' subtraction keeps an exact power of ten such as 0.1 at one place when Log10 comes out a
		' hair above the whole number. The places are capped at six.
		Dim Decimals As Integer = If(StepSize >= 1.0, 0, _
		 Math.Min(6, CInt(Math.Ceiling(-Math.Log10(StepSize) - 0.000000001))))
		Dim Ticks As Long = CLng(Math.Round(Math.Pow(10.0, Decimals)))
		' With a step of 0.01, 3725.456 seconds becomes 372546 hundredths: S = 3725 and Unit = 46,
		' which gives "01:02:05.46".
		Dim Total As Long = CLng(Math.Round(Math.Max(0.0, Seconds) * Ticks))
		Dim S As Long = Total \ Ticks
		Dim Unit As Long = Total Mod Ticks
		Dim Text As String = (S \ 3600).ToString("00") & ":" & (S \ 60 Mod 60). _
		 ToString("00") & ":" & (S Mod 60).ToString("00")
		If Decimals > 0 Then Text &= "." & Unit.ToString(New String("0"c, Decimals))
		Return Text
	End Function

	' The parts the layer's header holds, in order; inheritors add the ones of
	' their own. The toggles come after, below.
	Protected Overridable Sub BuildHeader(ByVal Rows As List(Of HeaderPart))
	End Sub

	Private Function HeaderParts() As List(Of HeaderPart)
		' The parts are built once. The inheritor's parts come first and the two toggles last, and
		' every part's Changed redraws the layer.
		If _Parts Is Nothing Then
			_Parts = New List(Of HeaderPart)
			BuildHeader(_Parts)
			ExcludeBox = New HeaderToggle("Exclude", _Excluded)
			ExcludeBox.Tip = "Exclude: Click to leave this layer out: nothing of" & _
			 " it is shown or heard, and it is not published"
			AddHandler ExcludeBox.Toggled, Sub() Excluded = ExcludeBox.Checked
			_Parts.Add(ExcludeBox)
			IncludeBox = New HeaderToggle("Include", _Included)
			IncludeBox.Tip = "Include: Click so that only the layers that are included" & _
			 " take part; with none included, every layer does"
			AddHandler IncludeBox.Toggled, Sub() Included = IncludeBox.Checked
			_Parts.Add(IncludeBox)
			For Each One As HeaderPart In _Parts
				AddHandler One.Changed, AddressOf PartChanged
			Next
		End If
		' The bounds are set again on every call, because the lane's top moves when ShowRuler
		' changes. The 36 matches the 36 in NeededHeight.
		Dim Lane As Rectangle = LaneBounds
		Dim Top As Integer = Lane.Top + 36
		For Each One As HeaderPart In _Parts
			One.Bounds = New Rectangle(4, Top, 96, One.RowHeight)
			Top += One.RowHeight + 2
		Next
		Return _Parts
	End Function

	Private Sub PartChanged()
		Invalidate
	End Sub

	' The band at the header's top where the playhead's time is written; a
	' click there switches its display between frames and time.
	Private Function TimeDisplay() As Rectangle
		Return New Rectangle(6, 0, 96, RulerHeight)
	End Function

	Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
		HideTip
		' Header clicks never reach the base, so they cannot touch a clip. The first part holding
		' the point whose MouseDown returns True takes the drag.
		If e.Button = MouseButtons.Left AndAlso e.X < HeaderWidth Then
			Focus
			Dim Caught As HeaderPart = Nothing
			For Each One As HeaderPart In HeaderParts()
				If One.Bounds.Contains(e.Location) AndAlso One.MouseDown(e.Location) Then _
				 Caught = One : Exit For
			Next
			If Caught IsNot Nothing Then
				HeldPart = Caught
			ElseIf _ShowRuler AndAlso TimeDisplay.Contains(e.Location) Then
				_View.ShowFrames = Not _View.ShowFrames
			Else
				LayerSelected = True
				ClearOthers()
			End If
			Exit Sub
		End If
		' A ruler press is handled here alone and is never passed to the clips below it.
		If e.Button = MouseButtons.Left AndAlso _ShowRuler AndAlso e.Y < RulerHeight Then
			' The ruler seeks the playhead and selects time; it reaches no clip.
			Focus
			LayerSelected = False
			ClearOthers()
			BeginRange(e, Nothing, True)
			Exit Sub
		End If
		MyBase.OnMouseDown (e)
		If e.Button <> MouseButtons.Left Then Exit Sub
		' A click where nothing gets selected deselects everything; a drag on an
		' empty spot, or across a clip away from its grips, selects time.
		If Selected Is Nothing Then
			LayerSelected = False
			ClearOthers()
		End If
		Dim Grab As StretchGrip
		Dim Hit As StretchItem = HitTest(e.Location, Grab)
		' Time is selected only inside the lane, and only on empty space or on a clip away from
		' its grips.
		If LaneBounds.Contains(e.Location) AndAlso (Hit Is Nothing OrElse Grab = StretchGrip.None) Then
			BeginRange(e, Hit)
		End If
	End Sub

	Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
		NoticePointer(e.Location)
		' A caught part keeps the mouse moves even when the pointer leaves the header.
		If HeldPart IsNot Nothing Then
			HeldPart.MouseMove(e.Location)
		ElseIf RangeDragging Then
			ContinueRange(e)
		ElseIf e.X < HeaderWidth Then
			Dim Under As HeaderPart = Nothing
			For Each One As HeaderPart In HeaderParts()
				If One.Bounds.Contains(e.Location) Then Under = One : Exit For
			Next
			' The time above the parts is clicked like a part.
			Dim OverTime As Boolean = _ShowRuler AndAlso TimeDisplay.Contains(e.Location)
			Cursor = If(Under IsNot Nothing OrElse OverTime, Cursors.Hand, Cursors.Default)
			ShowTip (HeaderTipAt(e.Location, Under, OverTime))
		Else
			If _ShowRuler AndAlso TimeDisplay.Contains(e.Location) Then
				Cursor = Cursors.Hand
			Else
				MyBase.OnMouseMove (e)
			End If
		End If
	End Sub

	Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
		If HeldPart IsNot Nothing Then
			' The part is let go before the range ends and the base sees the release.
			HeldPart.MouseUp(e.Location)
			HeldPart = Nothing
		End If
		If e.Button = MouseButtons.Left Then
			FinishRange()
		End If
		MyBase.OnMouseUp (e)
	End Sub

	Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
		If e.X < HeaderWidth Then
			For Each One As HeaderPart In HeaderParts()
				If One.Bounds.Contains(e.Location) Then One.DoubleClick(e.Location)
			Next
		Else
			MyBase.OnMouseDoubleClick(e)
		End If
	End Sub

	Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
		MyBase.OnMouseWheel(e)
		If Wheel.Apply(_View, FromPixel(e.X), e.Delta, Control.ModifierKeys, Nothing, WheelUse.Scroll) AndAlso _
		 TypeOf e Is HandledMouseEventArgs Then
			CType(e, HandledMouseEventArgs).Handled = True
		End If
	End Sub

	' What a click on the header does, as its tip tells.
	Protected Overridable ReadOnly Property HeaderAction() As String
		Get
			Return "Click to select this layer and every clip on it"
		End Get
	End Property

	Private LayerTipFor As String = Nothing
	Private LayerTip As String = ""

	' The tip for a point of the header: the part's, the time's above them,
	' else the layer's own.
	Private Function HeaderTipAt(ByVal At As Point, ByVal OverPart As HeaderPart, _
	 ByVal OverTime As Boolean) As String
		If OverPart IsNot Nothing Then Return OverPart.Tip
		If OverTime Then
			Return If(_View.ShowFrames, _
			 "Time: Where the playhead is; click to show it in seconds and hundredths instead of frames", _
			 "Time: Where the playhead is; click to show it in frames instead")
		End If
		' The tip is cached against the name string itself, so assigning any other string rebuilds
		' it. The first call always builds it, Nothing not being "".
		If Not ReferenceEquals(LayerTipFor, _LayerName) Then
			LayerTipFor = _LayerName
			LayerTip = If(_LayerName = "", "Layer", _LayerName) & ": " & HeaderAction
		End If
		Return LayerTip
	End Function

	' The tip for what is under the pointer in the lane.
	Protected Overrides Function ItemTip(ByVal Item As StretchItem, ByVal Grip As StretchGrip, _
	 ByVal At As Point) As String
		If _ShowRuler AndAlso At.Y < RulerHeight AndAlso At.X >= HeaderWidth Then
			Return "Ruler: Click to put the playhead here; Shift+click to select " & _
			 "from the playhead to here; drag to select a stretch of time (Ctrl+wheel to zoom)"
		End If
		If Item Is Nothing Then
			Return If(LaneBounds.Contains(At), "Timeline: Drag to select a stretch " & _
			 "of time on every layer (Shift+drag to widen the selection)", "")
		End If
		Select Case Grip
			Case StretchGrip.Body
				Return "Clip: Drag to move it, along this layer or onto another (Ctrl+drag to copy it)"
			Case StretchGrip.StartEdge
				Return "Start: Drag to trim the clip from the front, or lengthen it"
			Case StretchGrip.FinishEdge
				Return "End: Drag to trim the clip from the end, or lengthen it"
			Case StretchGrip.StartScale, StretchGrip.FinishScale
				Return "Scale: Drag to make the clip longer or shorter, what is in it speeding up or slowing down to fit"
			Case StretchGrip.StartStretch, StretchGrip.FinishStretch
				Return "Stretch: Drag to make the clip longer or shorter in time only, what is in it kept as it is"
		End Select
		If ReferenceEquals(Item, Selected) AndAlso Item.CanMove Then _
		 Return "Selection border: Drag along it to select part of this clip"
		Return "Clip: Drag across it to select part of it"
	End Function

	Protected Overrides Sub DrawBackground(ByVal G As Graphics)
		MyBase.DrawBackground (G)
		Dim Lane As Rectangle = LaneBounds
		Using Fill As New SolidBrush(Shade(BackColor, 10))
			G.FillRectangle(Fill, Lane)
		End Using
		If _ShowRuler Then DrawRuler(G)
	End Sub

	Private Sub DrawRuler(ByVal G As Graphics)
		Using Back As New SolidBrush(Shade(BackColor, -14))
			G.FillRectangle(Back, 0, 0, ClientSize.Width, RulerHeight)
		End Using
		Dim Span As Double = _View.Span
		If Span <= 0 Then Exit Sub
		' Frame labels are wider than time labels, so they need more room between marks.
		Dim Step1 As Double = NiceStep(LaneBounds.Width / Span, If(_View.ShowFrames, 96, 84), _
		 If(_View.ShowFrames, _View.FrameRate, 0))
		Dim First As Long = CLng(Math.Floor(_View.Start / Step1))
		' First is floored and Last is ceiled, so a mark just off either end of the lane is still
		' drawn and its label can run partly into view. At 0.5 second steps over 3.2 to 7.9
		' seconds, the marks run from 3.0 to 8.0.
		Dim Last As Long = CLng(Math.Ceiling(_View.Finish / Step1))
		Using Major As New Pen(Color.FromArgb(150, 150, 150)), Minor As New Pen(Color.FromArgb(90, 90, 90))
			For i As Long = First To Last
				Dim Time As Double = i * Step1
				Dim X As Integer = CInt(ToPixel (Time))
				G.DrawLine(Major, X, RulerHeight - 11, X, RulerHeight - 1)
				For j As Integer = 1 To 4
					Dim TickX As Integer = CInt(ToPixel (Time + j * Step1 / 5))
					G.DrawLine(Minor, TickX, RulerHeight - 5, TickX, RulerHeight - 1)
				Next
				' Steps shorter than a second show their frames after a comma
				' when the view shows frames.
				Dim Legend As String = If(_View.ShowFrames AndAlso Step1 < 1.0, _
				 FrameText(Time, _View.FrameRate), TimeText(Time, Step1))
				TextRenderer.DrawText(G, Legend, Font, New Point(X + 3, 1), _
				 Color.Gainsboro, TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
			Next
		End Using
	End Sub

	Protected Overrides Sub DrawOverlay(ByVal G As Graphics)
		MyBase.DrawOverlay (G)
		Dim Lane As Rectangle = LaneBounds
		If RangeSelected Then
			Dim Left As Integer = Math.Max(Lane.Left, CInt(ToPixel(_View.SelectionStart)))
			Dim Right As Integer = Math.Min(Lane.Right, CInt(ToPixel(_View.SelectionFinish)))
			If Right > Left Then
				Using Shade As New SolidBrush(Color.FromArgb(64, 110, 170, 255))
					G.FillRectangle(Shade, Left, Lane.Top, Right - Left, Lane.Height)
				End Using
				Using Edge As New Pen(Color.FromArgb(200, 140, 190, 255))
					' An edge line is drawn only where the selection's true edge lies in the lane,
					' so a selection running out of view shows no edge at the cut.
					If CInt(ToPixel(_View.SelectionStart)) >= Lane.Left Then _
					 G.DrawLine(Edge, Left, Lane.Top, Left, Lane.Bottom)
					If CInt(ToPixel(_View.SelectionFinish)) <= Lane.Right Then _
					 G.DrawLine(Edge, Right - 1, Lane.Top, Right - 1, Lane.Bottom)
				End Using
			End If
		End If
		If _Excluded OrElse _Idle Then
			Using Shade As New SolidBrush(Color.FromArgb(120, 0, 0, 0))
				G.FillRectangle(Shade, Lane)
			End Using
		End If
		' The playhead runs down the clip area, kept apart from the header.
		G.SetClip(New Rectangle(HeaderWidth, 0, Math.Max(1, ClientSize.Width - HeaderWidth), ClientSize.Height))
		If _View.Position >= _View.Start AndAlso _View.Position <= _View.Finish Then
			Dim X As Integer = CInt(ToPixel (_View.Position))
			Using RedPen As New Pen(Color.FromArgb(230, 60, 60), 1.0!)
				G.DrawLine (RedPen, X, 0, X, ClientSize.Height)
			End Using
		End If
		G.ResetClip()
		DrawHeader(G, Lane)
	End Sub

	Private Sub DrawHeader(ByVal G As Graphics, ByVal Lane As Rectangle)
		' The header reads as selected when the layer itself is selected.
		Using Back As New SolidBrush(If(_LayerSelected, Color.FromArgb(52, 72, 104), _
		 Shade(BackColor, -6)))
			G.FillRectangle(Back, 0, 0, HeaderWidth, ClientSize.Height)
		End Using
		Using Edge As New Pen(Shade(BackColor, 30))
			G.DrawLine(Edge, HeaderWidth - 1, 0, HeaderWidth - 1, ClientSize.Height)
			G.DrawLine(Edge, 0, ClientSize.Height - 1, HeaderWidth, ClientSize.Height - 1)
		End Using
		If _ShowRuler Then
			TextRenderer.DrawText(G, If(_View.ShowFrames, _
			 FrameText(_View.Position, _View.FrameRate), _
			 TimeText(_View.Position, 0.01)), Font, TimeDisplay, _
			 Color.FromArgb(255, 120, 120), TextFormatFlags.NoPrefix Or _
			 TextFormatFlags.Top Or TextFormatFlags.Right)
		End If
		Dim Carries As String = _Carries.Words(" + ")
		TextRenderer.DrawText(G, _LayerName, Font, New Rectangle(6, Lane.Top + 2, 94, HandleSize), _
		 ForeColor, TextFormatFlags.NoPrefix Or TextFormatFlags.Top Or TextFormatFlags.EndEllipsis)
		If Carries <> "" Then
			TextRenderer.DrawText(G, Carries, Font, New Rectangle(6, Lane.Top + 18, 94, HandleSize), _
			 Color.FromArgb(150, 150, 150), TextFormatFlags.NoPrefix Or TextFormatFlags.Top Or TextFormatFlags.EndEllipsis)
		End If
		For Each One As HeaderPart In HeaderParts()
			One.Draw(G, Font, ForeColor)
		Next
	End Sub

End Class
