Option Explicit On
Option Infer Off
Option Strict On

Imports FenreVel
Imports System.Drawing.Imaging
Imports System.Threading
Imports System.Threading.Tasks

Public Class FileItemControl
    Public OpenOnDoubleClick As Boolean = True
    Public Event OnItemClicked As EventHandler
    Public Event OnItemLeftClicked As EventHandler
    Public Event OnItemDoubleClicked As EventHandler

    Private WithEvents MyItem As FileItem

    Private _Selected As Boolean = False
    Private ReadOnly OriginalBackColor As Color
    Private ReadOnly MyDesktop As Desktop_Base

    '   Air is the margin around each item.
    Public Const Air As Int32 = 3

    '   Whether the shown name keeps its extension.
    Private _Extensions As Boolean = True

    '   The fullness bar sits under the picture.
    Private Const BarHigh As Int32 = 6
    Private Const BarGap As Int32 = 3 '   space between the icon and the bar
    Private _Bar As Rectangle = Rectangle.Empty

    '   The tooltip words the usage reading over the tile, its picture and its name.
    Private Hint As ToolTip = Nothing

    '   The transfer meter sits just under the picture when there is no
    '   fullness bar; its width varies by layout.
    Private Const MeterHigh As Int32 = 5
    Private Const MeterAbove As Int32 = 1
    Private _Meter As Rectangle = Rectangle.Empty
    '   What the meter last drew -- -1 when empty, the fill width otherwise --
    '   so a redraw goes out only when the view has changed.
    Private ShownFill As Int32 = -1
    Private ShownRunning As Boolean = False
    '   Counts the meter's redraws.
    Public MeterRedrawn As Int32 = 0

    Private _Layout As ItemLayout = ItemLayout.Large

    '   Branch geometry: each depth step indents by BranchStep; a chevron,
    '   then the picture, then the name.
    Public Const BranchStep As Int32 = 16
    Public Const ChevronWide As Int32 = 14
    Public Const BranchHigh As Int32 = 20
    Private Chevron As ChevronBox = Nothing

    Private _Depth As Int32 = 0
    Private _CanExpand As Boolean = False
    Private _Expanded As Boolean = False

    Public Event ExpanderClicked()

    '   At list-top layout a file carries a short live excerpt: the first
    '   lines of its text, or its thumbnail. PreviewedPath names the asker
    '   so an answer that arrives late is dropped.
    Public Const PreviewLines As Int32 = 5
    Private Excerpt As Label = Nothing
    Private Thumb As PictureBox = Nothing
    '   The height the preview has been laid out at; zero while nothing to show.
    Private _PreviewHeight As Int32 = 0
    Private PreviewedPath As String = ""

    '   Top offset of the picture and preview on list rows.
    Private Const ContentsTop As Int32 = 2

    '   The widest a line may open to; the desktop sets this per layout.
    Private _Widest As Int32 = MostWide
    Private Const TextInset As Int32 = 26
    Private Const RowHeight As Int32 = 18
    Private Const LeastWide As Int32 = 84
    Private Const MostWide As Int32 = 220

    '   Dragging: the desktop drags the selection together.
    Private DragOrigin As Point = Point.Empty

    Private FreeInk As Color = Color.Empty

    '   While inert the tile never reads selected.
    Private _Inert As Boolean = False

    '   Whether the last left click landed on the name.
    Private _LastClickOnName As Boolean

    Public Event Activated()

    Private Editor As TextBox = Nothing
    Private Keeping As Func(Of String, Boolean) = Nothing
    '   What held the keys when the rename began, given them back when it ends.
    Private Returning As Control = Nothing
    Private ClickedAway As ClickAway = Nothing

    '   The meter's fill while a transfer runs, and while it rests.
    Public Shared ReadOnly RunningFill As Color = Color.FromArgb(52, 152, 219)
    Public Shared ReadOnly RestingFill As Color = Color.FromArgb(150, 162, 174)

    '   TileWidth is the width a tile takes at a mode; zero for the modes that do not tile.
    Public Shared Function TileWidth(ByVal Layout As ItemLayout) As Int32
        ' Only Large and Medium tile. Every other layout gives 0.
        Select Case Layout
            Case ItemLayout.Large
                Return 110
            Case ItemLayout.Medium
                Return 90
            Case Else
                Return 0
        End Select
    End Function

    '   Column is a tile's step across the desktop.
    Public Shared Function Column(ByVal Layout As ItemLayout) As Int32
        Dim Width As Int32 = TileWidth(Layout)
        ' Large steps 116 and Medium steps 96. The extra 6 equals Air on both sides of a tile.
        Return If(Width > 0, Width + 6, 0)
    End Function

    Public Sub New(ByVal anItem As FileItem, ByVal Desktop As Desktop_Base)
        ' This call is required by the designer.
        InitializeComponent()

        Margin = New System.Windows.Forms.Padding(Air)
        ' The back color is taken after InitializeComponent, so it includes the designer's
        ' setting.
        OriginalBackColor = BackColor
        Item = anItem
        MyDesktop = Desktop
        ' A changed selection color repaints a selected tile.
        AddHandler DesktopColors.Changed, AddressOf ColorsChanged
        ' A disposed tile leaves the color broadcast.
        AddHandler Disposed, Sub()
                                 RemoveHandler DesktopColors.Changed, AddressOf ColorsChanged
                                 ' Hint is made only when first needed, so it may still be
                                 ' Nothing.
                                 Hint?.Dispose()
                             End Sub
        ApplyLayout()
    End Sub

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Item() As FileItem
        Get
            Return MyItem
        End Get
        Set(ByVal value As FileItem)
            If MyItem IsNot Nothing Then
                ' The old item is unhooked, so its changes no longer reach this tile.
                RemoveHandler MyItem.OnTitleChanged, AddressOf WhenTitleChanges
                RemoveHandler MyItem.OnImageChanged, AddressOf WhenImageChanges
                RemoveHandler MyItem.OnFullnessChanged, AddressOf WhenFullnessChanges
                RemoveHandler MyItem.OnProgressChanged, AddressOf WhenProgressChanges
            End If
            MyItem = value
            If MyItem IsNot Nothing Then
                AddHandler MyItem.OnTitleChanged, AddressOf WhenTitleChanges
                AddHandler MyItem.OnImageChanged, AddressOf WhenImageChanges
                AddHandler MyItem.OnFullnessChanged, AddressOf WhenFullnessChanges
                AddHandler MyItem.OnProgressChanged, AddressOf WhenProgressChanges
                ' Once hooked, the tile takes the new item's present state.
                WhenTitleChanges()
                WhenImageChanges()
                WhenFullnessChanges()
                WhenProgressChanges()
            End If
            Invalidate()
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Extensions() As Boolean
        Get
            Return _Extensions
        End Get
        Set(value As Boolean)
            If _Extensions <> value Then
                _Extensions = value
                If MyItem IsNot Nothing Then WhenTitleChanges()
            End If
        End Set
    End Property

    '   The name to show: the item's title, with or without its extension.
    Private Function ShownTitle() As String
        If MyItem Is Nothing Then Return ""
        '   An audio or video project folder shows its project name unless
        '   it is set to show as a folder.
        If Not MyItem.IsFile AndAlso Not MyItem.IsShortcut AndAlso
           (ProjectFolders.IsAudioProjectName(MyItem.FullName) OrElse
            ProjectFolders.IsVideoProjectName(MyItem.FullName)) AndAlso
           Not FileNames.ShownAsFolder(MyItem.FullName, True) Then
            Return ProjectFolders.ShownName(MyItem.FullName, _Extensions)
        End If
        ' Shortcuts and names shown with extensions keep their whole title.
        If _Extensions OrElse MyItem.IsShortcut Then Return MyItem.Title
        If Not MyItem.IsFile AndAlso FileNames.ShownAsFolder(MyItem.FullName, Not MyItem.IsFile) Then Return MyItem.Title
        Return FileNames.Shown(MyItem.Title, False, False)
    End Function

    '   The extension hidden from the shown name, or nothing where none is hidden.
    Private Function HiddenExtension() As String
        Try
            ' Shell items never hide an extension.
            If MyItem Is Nothing OrElse MyItem.IsShellItem Then Return ""
            Dim Name As String = System.IO.Path.GetFileName(MyItem.IconPath)
            Dim Shown As String = Text.Text
            ' The shown name must be a proper prefix of the file's name. "report.txt" shown as
            ' "report" gives ".txt".
            If Name.Length > Shown.Length AndAlso
               Name.StartsWith(Shown, StringComparison.OrdinalIgnoreCase) Then
                Return Name.Substring(Shown.Length)
            End If
        Catch
        End Try
        Return ""
    End Function

    Public Sub WhenTitleChanges()
        Text.Text = ShownTitle()
        '   A Row's width follows its name.
        If _Layout = ItemLayout.Row Then ApplyLayout()
        Text.Invalidate()
    End Sub

    Public Sub WhenImageChanges()
        ' A line of items carries small pictures; a stack of tiles, large ones.
        Image.BackgroundImage = If(BesideName(), MyItem.SmallImage, MyItem.Image)
        Image.Invalidate()
    End Sub

    '   Painting.

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Bar As Rectangle
        Get
            Return _Bar
        End Get
    End Property

    Public Sub WhenFullnessChanges()
        '   The tooltip shows the usage reading over the tile, its picture and its name.
        Try
            ' Item events can arrive after disposal, so a disposed tile ignores them.
            If IsDisposed Then Exit Sub
            Dim Words As String = If(MyItem Is Nothing, "", MyItem.Fullness.Words)
            ' The tooltip is made only when there are words to show. Once it exists, an empty
            ' reading replaces the old words.
            If Hint IsNot Nothing OrElse Words <> "" Then
                If Hint Is Nothing Then Hint = New ToolTip()
                For Each Surface As Control In New Control() {Me, Image, Text}
                    Hint.SetToolTip(Surface, Words)
                Next
            End If
            If Not _Bar.IsEmpty Then Invalidate()
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Try
            PaintFullness(e.Graphics)
            PaintProgress(e.Graphics)
        Catch
        End Try
    End Sub

    '   The fullness bar is drawn live on the control surface; it turns red
    '   when the disk reads crowded.
    Private Sub PaintFullness(ByVal G As Graphics)
        If _Bar.IsEmpty Then Exit Sub
        If MyItem Is Nothing OrElse Not MyItem.Fullness.Known Then Exit Sub
        Dim Space As DiskSpace = MyItem.Fullness
        Dim Inside As Int32 = _Bar.Width - 2
        ' VB's CInt rounds halves to even. On a Large tile Inside is 78, so a share of 0.5 fills
        ' 39 pixels.
        Dim Taken As Int32 = CInt(Inside * Space.Share)
        ' The sliver comes before the cap, so a nearly full disk with some room left still stops
        ' at Inside - 1. At Inside 78 that is 77.
        If Space.Used > 0 Then Taken = Math.Max(1, Taken)   '   a trace gets a sliver
        If Space.Free > 0 Then Taken = Math.Min(Inside - 1, Taken)  '   leave some room
        DrawMeter(G, _Bar, Taken, If(Space.Crowded, Color.FromArgb(218, 38, 38), Color.FromArgb(38, 160, 218)),
                  Color.FromArgb(230, 230, 230), Color.FromArgb(188, 188, 188))
    End Sub

    '   The meters draw from one place: the track, the fill from the left,
    '   and the edge around it.
    Private Shared Sub DrawMeter(ByVal G As Graphics, ByVal Meter As Rectangle, ByVal Taken As Int32, ByVal Fill As Color, ByVal Track As Color, ByVal Edge As Color)
        Using Surface As New SolidBrush(Track), Inside As New SolidBrush(Fill), Bounds As New Pen(Edge)
            G.FillRectangle(Surface, Meter)
            ' A fill of zero or less draws only the track and the edge.
            If Taken > 0 Then G.FillRectangle(Inside, Meter.X + 1, Meter.Y + 1, Taken, Meter.Height - 2)
            ' The edge is one pixel smaller each way because the pen draws on the far pixel too.
            G.DrawRectangle(Bounds, Meter.X, Meter.Y, Meter.Width - 1, Meter.Height - 1)
        End Using
    End Sub

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Meter As Rectangle
        Get
            Return _Meter
        End Get
    End Property

    ''' <summary>
    ''' These widths match the fullness bar at each size, picture plus BranchStep: 64+16 and 32+16.
    ''' </summary>
    Private Shared Function MeterWide(ByVal Layout As ItemLayout) As Int32
        Select Case Layout
            Case ItemLayout.Large
                Return 80
            Case ItemLayout.Medium
                Return 48
            Case Else
                Return 0
        End Select
    End Function

    '   The number of pixels the meter fills from the left, or -1 when there
    '   is nothing to draw.
    Private Function MeterFill() As Int32
        If MyItem Is Nothing OrElse Not MyItem.DownloadProgress.Shown OrElse _Meter.IsEmpty Then Return -1
        Return MyItem.DownloadProgress.Filled(_Meter.Width - 2)
    End Function

    '   Redraws the meter only when what it shows has changed.
    Public Sub WhenProgressChanges()
        Try
            If IsDisposed Then Exit Sub
            Dim Filled As Int32 = MeterFill()
            Dim Running As Boolean = MyItem IsNot Nothing AndAlso MyItem.DownloadProgress.Running
            ' An empty meter (-1) is skipped whatever its running state. A shown meter redraws
            ' when its width or its running state changes, because the running state sets the fill
            ' color. For example, 40 filled while running, then 40 filled and resting, redraws
            ' once.
            If Filled = ShownFill AndAlso (Filled < 0 OrElse Running = ShownRunning) Then Exit Sub
            ShownFill = Filled
            ShownRunning = Running
            ' With no meter laid out, MeterFill gave -1. The reading is still recorded, but
            ' nothing is invalidated.
            If _Meter.IsEmpty Then Exit Sub
            MeterRedrawn += 1
            ' Only the meter's rectangle is repainted, not the whole tile.
            Invalidate(_Meter)
        Catch
        End Try
    End Sub

    '   The meter draws the transfer's fill on a track that suits the back color.
    Private Sub PaintProgress(ByVal G As Graphics)
        If _Meter.IsEmpty OrElse MyItem Is Nothing OrElse Not MyItem.DownloadProgress.Shown Then Exit Sub
        Dim Filled As Int32 = MyItem.DownloadProgress.Filled(_Meter.Width - 2)
        ' Perceived brightness uses weights 299, 587 and 114 per thousand, and alpha is ignored.
        ' (40,40,40) gives 40 and reads dark. (200,200,200) gives 200 and reads light. Pure blue
        ' (0,0,255) gives 29 and reads dark.
        Dim Dark As Boolean = (OriginalBackColor.R * 299 + OriginalBackColor.G * 587 + OriginalBackColor.B * 114) \ 1000 < 128
        Dim Track As Color = If(Dark, Color.FromArgb(64, 64, 64), Color.FromArgb(232, 232, 232))
        Dim Edge As Color = If(Dark, Color.FromArgb(120, 120, 120), Color.FromArgb(160, 160, 160))
        Dim Fill As Color = If(MyItem.DownloadProgress.Running, RunningFill, RestingFill)
        DrawMeter(G, _Meter, Filled, Fill, Track, Edge)
    End Sub

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property LayoutMode() As ItemLayout
        Get
            Return _Layout
        End Get
        Set(value As ItemLayout)
            If _Layout <> value Then
                _Layout = value
                ApplyLayout()
                If MyItem IsNot Nothing Then WhenImageChanges()
            End If
        End Set
    End Property

    '   The tile is laid out per mode: a pictured tile, a one-line row,
    '   a list line with its preview, or a tree branch.
    Private Sub ApplyLayout()
        SuspendLayout()
        ' Only Tile lays out a bar or meter, so rows, lists and branches have neither.
        _Bar = Rectangle.Empty
        _Meter = Rectangle.Empty
        If _Layout <> ItemLayout.ListTop Then HidePreview()
        '   Branch lines stand close together.
        Margin = If(_Layout = ItemLayout.Branch, New System.Windows.Forms.Padding(Air, 1, Air, 1), New System.Windows.Forms.Padding(Air))
        '   The chevron shows only on a branch.
        If _Layout <> ItemLayout.Branch AndAlso Chevron IsNot Nothing Then Chevron.Visible = False
        If _Layout = ItemLayout.Row Then
            Line_()
        ElseIf _Layout = ItemLayout.ListTop Then
            ListTop_()
        ElseIf _Layout = ItemLayout.Branch Then
            Branch_()
        Else
            Tile()
        End If
        ResumeLayout()
    End Sub

    '   The layouts that put the picture beside the name.
    Private Function BesideName() As Boolean
        Return _Layout = ItemLayout.Row OrElse _Layout = ItemLayout.ListTop OrElse _Layout = ItemLayout.Branch
    End Function

    Private Sub Tile()
        ' Large gets a 64 pixel picture, and every other tiled layout gets 32.
        Dim PictureSize As Int32 = If(_Layout = ItemLayout.Large, 64, 32)
        Dim Width As Int32 = TileWidth(_Layout)
        Dim PictureAt As Int32 = 8
        Dim TextTop As Int32 = PictureAt + PictureSize + 6
        '   An item that shows its fullness gets a bar under the picture.
        If MyItem IsNot Nothing AndAlso MyItem.LeavesRoomForFullness Then
            Dim BarWidth As Int32 = PictureSize + BranchStep
            ' A Large tile's bar sits at (15, 75), 80 by 6, and its name starts at 85. On Medium
            ' the bar is at (21, 43), 48 wide, and the name starts at 53.
            _Bar = New Rectangle((Width - BarWidth) \ 2, PictureAt + PictureSize + BarGap, BarWidth, BarHigh)
            TextTop = _Bar.Bottom + BarGap + 1
        End If
        '   Without a bar, the transfer meter takes its place.
        If _Bar.IsEmpty Then
            Dim Wide As Int32 = MeterWide(_Layout)
            ' With no bar, a Large meter sits at (15, 73), 80 by 5. On Medium it sits at (21, 41),
            ' 48 wide.
            _Meter = New Rectangle((Width - Wide) \ 2, PictureAt + PictureSize + MeterAbove, Wide, MeterHigh)
        End If
        ' A Large tile with no bar is 126 high, and 133 with a bar.
        Dim Height As Int32 = TextTop + 48
        Size = New Size(Width, Height)
        Image.Location = New Point((Width - PictureSize) \ 2, PictureAt)
        Image.Size = New Size(PictureSize, PictureSize)
        Text.Location = New Point(6, TextTop)
        Text.Size = New Size(Width - 12, 46)   '   two short lines
        Text.TextAlign = ContentAlignment.TopCenter
        Text.AutoEllipsis = True
    End Sub

    '   Line_ lays the Row layout: the small picture, then the name; the line
    '   is as wide as its name needs.
    Private Sub Line_()
        Dim LineWidth As Int32 = Measured(TextInset)
        Size = New Size(LineWidth, RowHeight)
        Image.Location = New Point(Air, 1)
        Image.Size = New Size(BranchStep, BranchStep)
        Text.Location = New Point(TextInset, 0)
        ' The name is never narrower than 8 on a narrow line.
        Text.Size = New Size(Math.Max(8, LineWidth - TextInset - 4), RowHeight)
        Text.TextAlign = ContentAlignment.MiddleLeft
        Text.AutoEllipsis = True
    End Sub

    '   Branch depth and expansion are set by the desktop that built the tree.
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Depth As Int32
        Get
            Return _Depth
        End Get
        Set(value As Int32)
            ' Negative depths count as 0.
            value = Math.Max(0, value)
            If _Depth <> value Then
                _Depth = value
                If _Layout = ItemLayout.Branch Then ApplyLayout()
            End If
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property CanExpand As Boolean
        Get
            Return _CanExpand
        End Get
        Set(value As Boolean)
            If _CanExpand <> value Then
                _CanExpand = value
                If _Layout = ItemLayout.Branch Then ApplyLayout()
            End If
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Expanded As Boolean
        Get
            Return _Expanded
        End Get
        Set(value As Boolean)
            If _Expanded <> value Then
                _Expanded = value
                If Chevron IsNot Nothing Then
                    ' The chevron exists only after an expandable branch was laid out. Until then
                    ' the state is kept, and Branch_ applies it.
                    Chevron.Open = value
                    Chevron.Invalidate()
                End If
            End If
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ChevronBounds As Rectangle
        Get
            If _Layout <> ItemLayout.Branch OrElse Not _CanExpand Then Return Rectangle.Empty
            ' This must agree with Branch_. At depth 2 the chevron is at x 33, 14 by 20.
            Return New Rectangle(_Depth * BranchStep + 1, 0, ChevronWide, BranchHigh)
        End Get
    End Property

    Private Sub Branch_()
        '   The chevron, then the picture, then the name.
        Dim PictureAt As Int32 = _Depth * BranchStep + 1 + ChevronWide + 2
        Dim NameAt As Int32 = PictureAt + BranchStep + 4
        Dim Width As Int32 = _Widest
        Size = New Size(Width, BranchHigh)
        Image.Location = New Point(PictureAt, ContentsTop)
        Image.Size = New Size(BranchStep, BranchStep)
        Text.Location = New Point(NameAt, 0)
        ' The name is never narrower than 8, even when the depth pushes it past Widest.
        Text.Size = New Size(Math.Max(8, Width - NameAt - 4), BranchHigh)
        Text.TextAlign = ContentAlignment.MiddleLeft
        Text.AutoEllipsis = True
        If _CanExpand Then
            If Chevron Is Nothing Then
                Chevron = New ChevronBox()
                ' The chevron is made once and kept, so its handlers are added only once.
                AddHandler Chevron.Pressed, Sub() RaiseEvent ExpanderClicked()
                ' A right click on the chevron opens the item's menu, as a right click on the name
                ' does.
                AddHandler Chevron.MouseUp, AddressOf Item_MouseUp
                Controls.Add(Chevron)
            End If
            Chevron.Open = _Expanded
            Chevron.ForeColor = Text.ForeColor
            Chevron.Bounds = ChevronBounds
            Chevron.Visible = True
            Chevron.Invalidate()
        ElseIf Chevron IsNot Nothing Then
            Chevron.Visible = False
        End If
    End Sub

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ExcerptText As String
        Get
            Return If(Excerpt IsNot Nothing AndAlso Excerpt.Visible, Excerpt.Text, "")
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HasThumbnail As Boolean
        Get
            Return Thumb IsNot Nothing AndAlso Thumb.Visible AndAlso Thumb.BackgroundImage IsNot Nothing
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PreviewHeight As Int32
        Get
            Return _PreviewHeight
        End Get
    End Property

    '   A list line grows to its preview when one stands ready; the preview
    '   then takes the name's place.
    Private Sub ListTop_()
        Dim LineWidth As Int32 = _Widest
        Dim Room As Int32 = Math.Max(8, LineWidth - TextInset - 4)
        ' The excerpt's height is refit to its text at the present width. A thumbnail keeps the
        ' height ShowThumbnail gave it.
        If Excerpt IsNot Nothing AndAlso Excerpt.Visible Then _PreviewHeight = ExcerptHeight(Room)
        ' Once there is a preview, the name is hidden and the preview takes its place.
        Dim Beside As Boolean = _PreviewHeight > 0
        Text.Visible = Not Beside
        Text.Location = New Point(TextInset, 0)
        Text.Size = New Size(Room, RowHeight)
        Text.TextAlign = ContentAlignment.MiddleLeft
        Text.AutoEllipsis = True
        If Beside Then
            Image.Location = New Point(Air, ContentsTop)
            ' The line is 4 taller than its preview: ContentsTop above and 2 below.
            Size = New Size(LineWidth, _PreviewHeight + 4)
            PlacePreview()
        Else
            Image.Location = New Point(Air, 1)
            Size = New Size(LineWidth, RowHeight)
        End If
        Image.Size = New Size(BranchStep, BranchStep)
        ' WantPreview returns early for a path already asked. ShowExcerpt and ShowThumbnail call
        ' ApplyLayout, which comes back here, so it does not ask again.
        WantPreview()
    End Sub

    '   The excerpt's height in whole lines, at most PreviewLines.
    Private Function ExcerptHeight(ByVal Room As Int32) As Int32
        Dim LineHeight As Int32 = Math.Max(1, Font.Height)
        Dim Ceiling As Int32 = PreviewLines * LineHeight
        Try
            Dim Preferred As Int32 = Excerpt.GetPreferredSize(New Size(Room, 0)).Height
            ' Whole lines are counted by integer division. With a line of 15 and a preferred
            ' height of 38, that is 2 lines, or 30 pixels, and never more than 5 lines.
            Dim NeedLines As Int32 = Math.Max(1, Preferred \ LineHeight)
            Return Math.Min(PreviewLines, NeedLines) * LineHeight
        Catch
            ' If measuring fails, the full PreviewLines height is used: 75 at a line of 15.
            Return Ceiling
        End Try
    End Function

    Private Sub PlacePreview()
        Dim Inset As Int32 = TextInset
        ' This reads the width ListTop_ has just set, so the preview's room matches the name's
        ' room.
        Dim Room As Int32 = Math.Max(8, Size.Width - Inset - 4)
        If Excerpt IsNot Nothing AndAlso Excerpt.Visible Then
            Excerpt.Bounds = New Rectangle(Inset, ContentsTop, Room, _PreviewHeight)
        End If
        If Thumb IsNot Nothing AndAlso Thumb.Visible Then
            Dim Shot As Image = Thumb.BackgroundImage
            Dim ThumbWidth As Int32 = Room
            If Shot IsNot Nothing AndAlso Shot.Height > 0 Then
                ' The thumbnail keeps its aspect at the preview height, capped to the room. A
                ' 400x300 shot at height 75 is 100 wide.
                ThumbWidth = Math.Max(1, Math.Min(Room, CInt(Shot.Width * _PreviewHeight / Shot.Height)))
            End If
            Thumb.Bounds = New Rectangle(Inset, ContentsTop, ThumbWidth, _PreviewHeight)
        End If
    End Sub

    Private Sub HidePreview()
        ' Clearing PreviewedPath makes a later return to ListTop ask again, and it makes answers
        ' still in flight fail StillWanted.
        _PreviewHeight = 0
        PreviewedPath = ""
        Text.Visible = True
        If Excerpt IsNot Nothing Then Excerpt.Visible = False
        If Thumb IsNot Nothing Then Thumb.Visible = False
    End Sub

    '   The preview is made in the pool; only the answer comes back to this thread.
    Private Sub WantPreview()
        If MyItem Is Nothing OrElse Not MyItem.IsFile OrElse MyItem.IsShortcut Then Exit Sub
        Dim Asked As String = ""
        Try
            Asked = MyItem.ItemPath
        Catch
        End Try
        ' The path is recorded before the work starts. Repeat asks for the same file, ignoring
        ' case, are dropped, and StillWanted checks later answers against this path.
        If Asked = "" OrElse String.Equals(Asked, PreviewedPath, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        PreviewedPath = Asked
        ' Five lines of the control's font, 75 at a line height of 15, serves both as the
        ' thumbnail size asked for and as the excerpt's first height.
        Dim Room As Int32 = PreviewLines * Math.Max(1, Font.Height)
        Dim Back As SynchronizationContext = SynchronizationContext.Current
        ' Without a synchronization context no preview is asked for.
        If Back Is Nothing Then Exit Sub
        '   A picture answers with its thumbnail; any other file with its first lines.
        If NotePreview.IsImage(Asked) Then
            ' If ShellPicture gives Nothing, NotePreview.Small is tried next.
            Task.Run(Function() If(FileItem.ShellPicture(Asked, Room, False), NotePreview.Small(Asked, Room))) _
                .ContinueWith(Sub(Done)
                                  Dim Shot As Image = Nothing
                                  Try
                                      ' Reading Result on a failed task throws. The thumbnail then
                                      ' stays Nothing, and ShowThumbnail ignores it.
                                      Shot = Done.Result
                                  Catch
                                  End Try
                                  OnThisThread(Back, Sub() ShowThumbnail(Asked, Shot, Room))
                              End Sub)
        Else
            NotePreview.Cached(Asked, PreviewLines).ContinueWith(
                Sub(Done)
                    Dim Said As String = ""
                    Try
                        Said = Done.Result
                    Catch
                    End Try
                    OnThisThread(Back, Sub() ShowExcerpt(Asked, Said, Room))
                End Sub)
        End If
    End Sub

    '   Runs the work on the control's thread, once it has a handle.
    Private Sub OnThisThread(ByVal Back As SynchronizationContext, ByVal Work As Action)
        Try
            If IsDisposed Then Exit Sub
            ' Calling BeginInvoke before a handle exists would throw, so the work waits for
            ' HandleCreated.
            If IsHandleCreated Then
                BeginInvoke(Work)
                Exit Sub
            End If
            Dim Once As EventHandler = Nothing
            Once = Sub(S, A)
                       ' The handler removes itself, so the work runs once.
                       RemoveHandler HandleCreated, Once
                       BeginInvoke(Work)
                   End Sub
            AddHandler HandleCreated, Once
        Catch
        End Try
    End Sub

    '   A late answer counts only while the line still wants the same file.
    Private Function StillWanted(ByVal Asked As String) As Boolean
        ' An answer is dropped once the tile is disposed, has left ListTop, or was asked for
        ' another path.
        Return Not IsDisposed AndAlso _Layout = ItemLayout.ListTop AndAlso
               String.Equals(Asked, PreviewedPath, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ShowExcerpt(ByVal Asked As String, ByVal Said As String, ByVal Height As Int32)
        ' An empty excerpt leaves the name showing.
        If Not StillWanted(Asked) OrElse String.IsNullOrEmpty(Said) Then Exit Sub
        If Excerpt Is Nothing Then
            ' UseMnemonic off shows ampersands as written.
            Excerpt = New Label() With {.AutoSize = False, .BackColor = Color.Transparent,
                                        .Font = Font, .UseMnemonic = False,
                                        .ForeColor = Text.ForeColor}
            Wired(Excerpt)
            Controls.Add(Excerpt)
        End If
        Excerpt.Text = Said
        Excerpt.Visible = True
        _PreviewHeight = Height
        ApplyLayout()
    End Sub

    Private Sub ShowThumbnail(ByVal Asked As String, ByVal Got As Image, ByVal Height As Int32)
        If Not StillWanted(Asked) OrElse Got Is Nothing Then Exit Sub
        If Thumb Is Nothing Then
            Thumb = New PictureBox() With {.BackColor = Color.Transparent,
                                           .BackgroundImageLayout = ImageLayout.Zoom}
            Wired(Thumb)
            AddHandler Thumb.Paint, AddressOf PaintThumbnailEdge
            Controls.Add(Thumb)
        End If
        Thumb.BackgroundImage = Got
        Thumb.Visible = True
        _PreviewHeight = Height
        ApplyLayout()
    End Sub

    '   A thin gray edge around the thumbnail.
    Private Sub PaintThumbnailEdge(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim Painted As Control = TryCast(sender, Control)
        If Painted Is Nothing OrElse Painted.Width < 2 OrElse Painted.Height < 2 Then Exit Sub
        Using Edge As New Pen(Color.FromArgb(150, 128, 128, 128))
            e.Graphics.DrawRectangle(Edge, 0, 0, Painted.Width - 1, Painted.Height - 1)
        End Using
    End Sub

    '   The preview parts answer clicks, double-clicks and drags as the name
    '   and picture do.
    Private Sub Wired(ByVal Part As Control)
        AddHandler Part.Click, AddressOf ItemDisplay_Click
        AddHandler Part.DoubleClick, AddressOf ItemDisplay_DoubleClick
        AddHandler Part.MouseDown, AddressOf Item_MouseDown
        AddHandler Part.MouseUp, AddressOf Item_MouseUp
        AddHandler Part.MouseMove, AddressOf Item_MouseMove
    End Sub

    '   Widest is the width a line may take, never below LeastWide.
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Widest As Int32
        Get
            Return _Widest
        End Get
        Set(value As Int32)
            ' Widths below LeastWide are raised to 84. Only beside-name layouts use this width, so
            ' only they re-lay.
            _Widest = Math.Max(LeastWide, value)
            If BesideName() Then ApplyLayout()
        End Set
    End Property

    '   The width the present name needs, between LeastWide and Widest.
    Private Function Measured(ByVal Inset As Int32) As Int32
        Try
            Dim Shown As String = If(Text.Text, "")
            ' An empty name takes the least width.
            If Shown = "" Then Return LeastWide
            Dim TextSize As Drawing.Size = TextRenderer.MeasureText(Shown, Text.Font)
            ' A name measuring 120 with an inset of 26 wants 152, which is then held between 84
            ' and Widest.
            Return Math.Max(LeastWide, Math.Min(_Widest, TextSize.Width + Inset + 6))
        Catch
            ' If measuring fails, the line takes the widest it may.
            Return _Widest
        End Try
    End Function

    Private Sub Item_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Image.MouseDown, Text.MouseDown, MyBase.MouseDown
        ' The press is kept in screen coordinates because picture, name and tile each report their
        ' own client points.
        If e.Button = MouseButtons.Left AndAlso Not _Inert Then DragOrigin = MousePosition
    End Sub

    Private Sub Item_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Image.MouseUp, Text.MouseUp, MyBase.MouseUp
        ' Any release ends a pending drag.
        DragOrigin = Point.Empty
        '   A right click opens the item's menu in its viewer.
        If e.Button = MouseButtons.Right AndAlso Not _Inert Then
            Dim Pane As FileViewer = TryCast(Parent, FileViewer)
            If Pane IsNot Nothing Then
                ' The point goes from the clicked part's client coordinates to the screen, then to
                ' the pane's.
                Dim At As Point = If(TypeOf sender Is Control,
                    DirectCast(sender, Control).PointToScreen(e.Location), MousePosition)
                Pane.ShowItemMenu(Me, Pane.PointToClient(At))
            End If
        End If
    End Sub

    Private Sub Item_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Image.MouseMove, Text.MouseMove, MyBase.MouseMove
        ' Point.Empty stands for no press pending.
        If e.Button <> MouseButtons.Left OrElse DragOrigin = Point.Empty Then Exit Sub
        Dim At As Point = MousePosition
        ' A drag starts only once the pointer moves at least the system drag size on one axis.
        If Math.Abs(At.X - DragOrigin.X) < SystemInformation.DragSize.Width AndAlso
           Math.Abs(At.Y - DragOrigin.Y) < SystemInformation.DragSize.Height Then Exit Sub
        ' The origin is cleared before lifting, so one press starts at most one drag.
        DragOrigin = Point.Empty
        Lifted()
    End Sub

    '   Lifted drags the selection, or this item alone, as files.
    Private Sub Lifted()
        Dim Pane As FileViewer = TryCast(Parent, FileViewer)
        If Pane Is Nothing OrElse Item Is Nothing Then Exit Sub
        Dim Carried As New List(Of FileItemControl)
        ' A selected tile carries every selected tile in its pane, itself included. An unselected
        ' tile carries only itself, even when others are selected.
        If Selected Then Carried.AddRange(Pane.Controls.OfType(Of FileItemControl)().Where(Function(C) C.Selected))
        If Carried.Count = 0 Then Carried.Add(Me)
        Dim Names As List(Of String) = (
            From C In Carried
            Where C.Item IsNot Nothing
            Select C.Item.ItemPath).ToList()
        Handover.Begin(Me, Handover.OfFiles(Names, Pane.FolderPath, AddressOf Pane.Rebuild), Pane.DragMay)
    End Sub

    '   The folder this item stands for, or nothing.
    Friend Function Behind() As String
        If MyItem Is Nothing Then Return ""
        Try
            Dim Path As String = MyItem.FullName
            If Path <> "" AndAlso Reach.FolderExists(Path) Then Return Path
        Catch
        End Try
        Return ""
    End Function

    '   A drop aimed at this tile shows it in the selection color.
    Friend Sub Aimed(Wanted As Boolean)
        ' When the aim is withdrawn, the tile shows the selection color again if it is selected,
        ' and its original color if not.
        Dim Ink As Color = If(Wanted, DesktopColors.Selection, If(_Selected, DesktopColors.Selection, OriginalBackColor))
        If BackColor <> Ink Then BackColor = Ink
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        SetStyle(System.Windows.Forms.ControlStyles.StandardDoubleClick, True)
    End Sub

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(value As Boolean)
            '   An inert tile is never selected.
            If _Inert AndAlso value Then Exit Property
            Dim Changed As Boolean = (_Selected <> value)
            _Selected = value
            ' Paint_ runs even when the value is unchanged, which reapplies the current colors.
            ' The panel is told only of a real change.
            Paint_()
            If Changed Then
                '   The owning panel hears of a changed selection.
                Try
                    TryCast(Parent, FlowPanel)?.Touch()
                Catch
                End Try
            End If
        End Set
    End Property

    Private Sub Paint_()
        ' The name is recolored only when DesktopColors reports Selection or SelectionText as
        ' changed. Otherwise it keeps its color on the selection.
        Dim Inked As Boolean = DesktopColors.IsChanged("Selection") OrElse DesktopColors.IsChanged("SelectionText")
        If _Selected Then
            BackColor = DesktopColors.Selection
            If Inked Then
                ' The free color is saved only once, so selecting again never saves the selection
                ' text color over it.
                If FreeInk.IsEmpty Then FreeInk = Text.ForeColor
                Text.ForeColor = DesktopColors.SelectionText
            End If
        Else
            BackColor = OriginalBackColor
            If Not FreeInk.IsEmpty Then
                Text.ForeColor = FreeInk
                FreeInk = Color.Empty
            End If
        End If
        ' The excerpt follows the name's color, selected or not.
        If Excerpt IsNot Nothing Then Excerpt.ForeColor = Text.ForeColor
    End Sub

    '   A changed desktop color repaints a selected tile on its own thread.
    Private Sub ColorsChanged()
        Try
            ' Paint_ is posted to the control's thread. A tile without a handle is skipped and
            ' picks up the colors the next time it is selected.
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            BeginInvoke(New Action(
                Sub()
                    If IsDisposed Then Exit Sub
                    If _Selected Then Paint_()
                End Sub))
        Catch
        End Try
    End Sub

    '   An inert tile drops and refuses the selection.
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property Inert As Boolean
        Get
            Return _Inert
        End Get
        Set(value As Boolean)
            _Inert = value
            ' Clearing Inert does not bring back a selection.
            If _Inert Then Selected = False
        End Set
    End Property

    '   True when the most recent left click landed on this tile's name.
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LastClickOnName As Boolean
        Get
            Return _LastClickOnName
        End Get
    End Property

    Public Sub ItemDisplay_Click(sender As Object, e As EventArgs) Handles Image.MouseClick, Text.MouseClick, MyBase.MouseClick
        RaiseEvent OnItemClicked(Me, e)
        Dim Mouse As System.Windows.Forms.MouseEventArgs = TryCast(e, System.Windows.Forms.MouseEventArgs)
        If Mouse IsNot Nothing AndAlso Mouse.Button = System.Windows.Forms.MouseButtons.Left Then
            ' On the name this is true. On the tile's own surface it is true only when the point
            ' falls within the name's bounds. On the picture or a preview part it is false.
            _LastClickOnName = If(ReferenceEquals(sender, Text), True,
              If(ReferenceEquals(sender, Me), Text.Bounds.Contains(Mouse.Location), False))
            RaiseEvent OnItemLeftClicked(Me, e)
        End If
    End Sub

    Private Sub ItemDisplay_DoubleClick(sender As Object, e As EventArgs) Handles Image.DoubleClick, Text.DoubleClick, MyBase.DoubleClick
        RaiseEvent Activated()
        ' With opening off, the double click is handed to listeners instead.
        If OpenOnDoubleClick Then
            OpenSesame()
        Else
            RaiseEvent OnItemDoubleClicked(Me, e)
        End If
    End Sub

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Away As IMessageFilter
        Get
            Return ClickedAway
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsRenaming As Boolean
        Get
            Return Editor IsNot Nothing
        End Get
    End Property

    '   The editor's present text and selection.
    Public Function EditedName() As (Text As String, Start As Int32, Length As Int32)?
        Dim Holder As TextBox = Editor
        If Holder Is Nothing Then Return Nothing
        Return (Holder.Text, Holder.SelectionStart, Holder.SelectionLength)
    End Function

    Public Sub RetypeName(ByVal Typed As String, ByVal Start As Int32, ByVal Length As Int32)
        Dim Holder As TextBox = Editor
        If Holder Is Nothing Then Exit Sub
        Holder.Text = Typed
        ' The selection is clamped to the new text. Typing "abc" with start 5 and length 2 selects
        ' (3, 0).
        Holder.Select(Math.Min(Start, Typed.Length), Math.Min(Length, Math.Max(0, Typed.Length - Start)))
    End Sub

    '   The editor floats over the name: one line beside the picture, or
    '   the name's own box on a tile. Enter keeps, Escape drops, and losing
    '   focus or clicking elsewhere keeps.
    Public Sub BeginRename(Keep As Func(Of String, Boolean))
        ' A rename already running, or one with no keeper, is not started.
        If IsRenaming OrElse Keep Is Nothing Then Exit Sub
        Keeping = Keep

        Dim Box As New TextBox() With {
            .Text = Text.Text,
            .Font = Text.Font,
            .BorderStyle = BorderStyle.FixedSingle,
            .Multiline = Not BesideName(),
            .Bounds = If(BesideName(),
                New Rectangle(Text.Left, Text.Top, Math.Max(60, Width - Text.Left - 2), Text.Height),
                New Rectangle(Text.Left, Text.Top, Text.Width, Text.Height)),
            .TextAlign = If(BesideName(), HorizontalAlignment.Left, HorizontalAlignment.Center)}

        Editor = Box
        Controls.Add(Box)
        Box.BringToFront()
        AddHandler Box.KeyDown, AddressOf Editor_KeyDown
        ' Losing focus keeps the typed name.
        AddHandler Box.LostFocus, Sub() EndRename(True)

        ClickedAway = New ClickAway(Me, Box)
        ' The filter sees presses anywhere in the application, so a click elsewhere can end the
        ' rename.
        Application.AddMessageFilter(ClickedAway)

        Returning = HelpPages.Innermost(FindForm())
        Box.Focus()

        '   Everything is selected but the extension, when it shows.
        Dim DotAt As Int32 = Box.Text.LastIndexOf("."c)
        ' When the extension shows in the name, the selection stops before the last dot, so
        ' "report.txt" selects "report". A leading dot, as in ".profile", or a hidden extension
        ' selects everything.
        Box.Select(0, If(DotAt > 0 AndAlso HiddenExtension() = "", DotAt, Box.Text.Length))
    End Sub

    Private Sub Editor_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                ' The key is suppressed, so it never reaches the box as input.
                e.Handled = True
                e.SuppressKeyPress = True
                EndRename(True)
            Case Keys.Escape
                e.Handled = True
                e.SuppressKeyPress = True
                EndRename(False)
        End Select
    End Sub

    Public Sub EndRename(ByVal Keep As Boolean)
        Dim Holder As TextBox = Editor
        If Holder Is Nothing Then Exit Sub
        ' Editor is cleared before anything else. Released below can move focus off the box, which
        ' raises its LostFocus and calls EndRename again; that second call then finds no editor
        ' and leaves at once.
        Editor = Nothing

        If ClickedAway IsNot Nothing Then
            Application.RemoveMessageFilter(ClickedAway)
            ClickedAway = Nothing
        End If
        ' The typed name is read before the box is disposed. Trimmed, "  notes " compares as
        ' "notes".
        Dim Now As String = Holder.Text.Trim()
        Dim Before As String = Text.Text
        ' Focus is handed back while the box is still in the tile, so the box is removed only once
        ' it no longer holds focus.
        Released(Holder)
        ' The keys go back where they were, such as to the editor of a new file opened for editing.
        If Returning IsNot Nothing AndAlso Returning.CanFocus Then Returning.Focus()
        Returning = Nothing
        Try
            Controls.Remove(Holder)
            Holder.Dispose()
        Catch
        End Try

        ' An empty, unchanged or cancelled name never reaches Keeping.
        If Keep AndAlso Now <> "" AndAlso Now <> Before AndAlso Keeping IsNot Nothing Then
            Try
                Dim Hidden As String = HiddenExtension()
                ' The hidden extension is put back, unless the typed name already ends with it.
                ' Shown "report" hides ".txt": typing "notes" keeps "notes.txt", and typing
                ' "notes.txt" stays as it is.
                If Hidden <> "" AndAlso Not Now.EndsWith(Hidden, StringComparison.OrdinalIgnoreCase) Then Now &= Hidden
                Keeping.Invoke(Now)
            Catch
            End Try
        End If
        ' The keeper is dropped whether or not the name was kept.
        Keeping = Nothing
    End Sub

    '   A focused control about to leave hands the focus back to its form first.
    Friend Shared Sub Released(ByVal Going As Control)
        Try
            If Going Is Nothing OrElse Not Going.ContainsFocus Then Exit Sub
            Dim Holding As Form = Going.FindForm()
            ' Clearing the form's active control moves focus off the leaving control first.
            If Holding IsNot Nothing Then Holding.ActiveControl = Nothing
        Catch
        End Try
    End Sub

    '   Whether the item launches a program.
    Private Function IsProgram() As Boolean
        Try
            If Item Is Nothing OrElse Item.IsShellItem Then Return False
            Return Shortcuts.Launches(Item.FullName)
        Catch
            Return False
        End Try
    End Function

    '   Closes the open slide panel that holds this item.
    Private Sub PutPanelAway()
        Try
            Dim Rack As SlideBox = Nothing
            Dim Reach As Control = Parent
            ' This walks up to the nearest SlideBox ancestor.
            While Reach IsNot Nothing AndAlso Rack Is Nothing
                Rack = TryCast(Reach, SlideBox)
                Reach = Reach.Parent
            End While
            If Rack Is Nothing Then Exit Sub
            For Each Arm As SlidePanel In Rack.Panels
                If Arm.Contains(Me) Then
                    Dim ArmI As Int32 = Rack.IndexOf(Arm)
                    ' ToggleOpen flips the state, so it is called only for a panel that is open.
                    If ArmI >= 0 AndAlso Rack.OpenIndices.Contains(ArmI) Then Rack.ToggleOpen(ArmI)
                    Exit For
                End If
            Next
        Catch
        End Try
    End Sub

    '   Opens the item: a viewer's own opener first, then a launcher for a
    '   folder of places, then a drafted mail, then the desktop's inline
    '   pane, and last the item's own run.
    Public Async Sub OpenSesame(Optional AsView As Boolean = False)
        If MyItem IsNot Nothing Then MyItem.Mend()

        ' The slide panel closes before any opener runs, and only for an item that launches a
        ' program.
        If IsProgram() Then PutPanelAway()

        Dim Viewer As FileViewer = TryCast(Me.Parent, FileViewer)
        If Viewer IsNot Nothing AndAlso Viewer.Opener IsNot Nothing AndAlso MyItem IsNot Nothing Then
            Try
                ' An opener that gives True ends the open. One that throws is passed over, and the
                ' next way is tried.
                If Await Viewer.Opener.Invoke(MyItem) Then Exit Sub
            Catch
            End Try
        End If

        ' AsView skips the launcher. A missing item never opens as a launcher.
        If Not AsView AndAlso MyDesktop IsNot Nothing AndAlso Await OpensAsLauncher(MyItem) Then
            MyDesktop.ShowLauncher(MyItem.FullName)
            Exit Sub
        End If

        '   A drafted mail's tile opens its draft.
        If MyDesktop IsNot Nothing AndAlso MyItem IsNot Nothing AndAlso Not MyItem.IsShellItem Then
            Dim Pointer As String = MailComposing.DraftPointer(MyItem.FullName)
            If Pointer <> "" AndAlso Await MyDesktop.TryOpenInline(New FileItem(Pointer)) Then Exit Sub
        End If

        If MyDesktop IsNot Nothing AndAlso Await MyDesktop.TryOpenInline(MyItem) Then Exit Sub
        MyItem.Run(MyDesktop)
    End Sub

    '   A folder opens as a launcher when it is a folder by type, not a
    '   mailbox, and holds mostly places.
    Private Shared Async Function OpensAsLauncher(ByVal Candidate As FileItem) As Task(Of Boolean)
        If Candidate Is Nothing OrElse Candidate.Kind <> FileKind.Folder Then Return False
        Dim Folder As String = Candidate.FullName
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        Dim DeclaresADirection As Boolean =
            Document_Type_Registry.OwnerFor(Candidate) Is GetType(Document_Folder)
        ' The type check runs on the calling thread, and the folder is read in the pool. AndAlso
        ' skips both the mailbox test and the folder reading when the type check fails.
        Return Await Task.Run(Function() DeclaresADirection AndAlso Not Mailboxes.IsMailbox(Folder) AndAlso MostlyPlaces(Folder))
    End Function

    '   Does the folder hold mostly places -- folders and shortcuts -- and
    '   few documents? Hidden and system entries do not count.
    Private Shared Function MostlyPlaces(ByVal Folder As String) As Boolean
        Try
            Dim Places As Int32 = 0
            Dim Documents As Int32 = 0
            For Each Child As System.IO.FileSystemInfo In New System.IO.DirectoryInfo(Folder).EnumerateFileSystemInfos()
                ' Hidden and system entries count on neither side.
                If Child.Attributes.HasFlag(System.IO.FileAttributes.Hidden) OrElse
                   Child.Attributes.HasFlag(System.IO.FileAttributes.System) Then Continue For
                If Child.Attributes.HasFlag(System.IO.FileAttributes.Directory) Then
                    '   A subfolder owned by another document type counts as a document.
                    If Document_Type_Registry.OwnerFor(New FileItem(Child.FullName)) Is GetType(Document_Folder) Then Places += 1 Else Documents += 1
                ElseIf Child.Extension.Equals(".lnk", StringComparison.OrdinalIgnoreCase) OrElse
                       Child.Extension.Equals(".url", StringComparison.OrdinalIgnoreCase) Then
                    Places += 1   '   a shortcut directs somewhere too
                Else
                    Documents += 1
                End If
            Next
            ' Places must make up at least three quarters of the counted entries. 3 places and 1
            ' document pass (12 >= 12); 2 places and 1 document fail (8 < 9). An empty folder
            ' fails.
            Return Places > 0 AndAlso (Places * 4) >= ((Places + Documents) * 3)
        Catch
            ' An unreadable folder is not a launcher.
            Return False
        End Try
    End Function

    Public Sub Terminate()
        Item.Terminate()
    End Sub

    Private NotInheritable Class ChevronBox
        Inherits Control

        Public Event Pressed()

        Private _Open As Boolean
        <ComponentModel.Browsable(False)>
        <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property Open As Boolean
            Get
                Return _Open
            End Get
            Set(value As Boolean)
                _Open = value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
            Open = False
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint, True)
            ' Quick presses on the chevron stay single presses, not double clicks.
            SetStyle(ControlStyles.StandardDoubleClick, False)
            ' Not selectable, so a press does not take focus.
            SetStyle(ControlStyles.Selectable, False)
            BackColor = Color.Transparent
            TabStop = False
        End Sub

        '   A left press raises Pressed.
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left Then RaiseEvent Pressed()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            '   A chevron in a softened ForeColor: pointing down when open,
            '   right when closed.
            Dim Middle As Int32 = Height \ 2
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using Weight As New Pen(Color.FromArgb(170, ForeColor), 1.6F)
                Weight.LineJoin = Drawing2D.LineJoin.Round
                Weight.StartCap = Drawing2D.LineCap.Round
                Weight.EndCap = Drawing2D.LineCap.Round
                If Open Then
                    e.Graphics.DrawLines(Weight, {New Point(3, Middle - 2),
                        New Point(7, Middle + 2), New Point(11, Middle - 2)})
                Else
                    e.Graphics.DrawLines(Weight, {New Point(5, Middle - 4),
                        New Point(9, Middle), New Point(5, Middle + 4)})
                End If
            End Using
        End Sub
    End Class

    '   A mouse press outside the tile and its editor ends the rename, keeping it.
    Private NotInheritable Class ClickAway
        Implements IMessageFilter

        Private Const WM_LBUTTONDOWN As Int32 = &H201
        Private Const WM_RBUTTONDOWN As Int32 = &H204
        Private Const WM_MBUTTONDOWN As Int32 = &H207
        Private Const WM_NCLBUTTONDOWN As Int32 = &HA1

        Private ReadOnly Tile As FileItemControl
        Private ReadOnly Box As TextBox

        Public Sub New(ByVal Owner As FileItemControl, ByVal Editing As TextBox)
            Tile = Owner
            Box = Editing
        End Sub

        Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If m.Msg <> WM_LBUTTONDOWN AndAlso m.Msg <> WM_RBUTTONDOWN AndAlso m.Msg <> WM_MBUTTONDOWN AndAlso m.Msg <> WM_NCLBUTTONDOWN Then Return False
            ' A press on a window that is not a forms control gives Nothing here and is ignored.
            Dim Clicked As Control = FromHandle(m.HWnd)
            If Clicked Is Nothing Then Return False
            If ReferenceEquals(Clicked, Box) Then Return False
            ' A press on any tile's chevron leaves the rename open, not only a press on this
            ' tile's own chevron.
            If ReferenceEquals(Clicked, Tile) OrElse TypeOf Clicked Is ChevronBox Then Return False
            Dim Rider As Control = Clicked
            While Rider IsNot Nothing
                ' Presses anywhere inside the tile, such as the picture, the name or a preview,
                ' leave the rename open.
                If ReferenceEquals(Rider, Tile) Then Return False
                Rider = Rider.Parent
            End While
            ' EndRename removes this filter, so the call is posted rather than made while the
            ' filter runs. The press still goes on to what was clicked.
            Tile.BeginInvoke(New Action(Sub() Tile.EndRename(True)))
            ' The filter never swallows a message.
            Return False
        End Function
    End Class
End Class
