' Shows a picture in one of two modes and turns mouse and key input into selection, panning, zoom
' and cropping requests that the owner acts on. In the plain view the picture is fitted or shown
' at actual size, and the panel's own scroll bars move it. In editing mode a separate placement
' (_Zoom, Origin, Fitted) maps picture pixels onto the canvas. A cached sheet holds the
' background, the checkerboard, the picture and the selection wash, and overlays are drawn over it
' on each paint. Left drags build a gesture in picture space, and OnMouseUp turns it into a Mask
' that it raises through Chose; the control never changes Selection itself. Every change that
' alters the sheet goes through Stale, and every change of placement goes through Moved, so the
' cached sheet and the outline stay in step with the view.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports FenreVel

Friend NotInheritable Class PictureCanvas : Inherits Panel

    ''' <summary>
    ''' The tools a left press can use while editing. Pointer pans, carries the selection or works
    ''' the frame; Box, Freehand and Brush start a selection gesture.
    ''' </summary>
    Public Enum Pointing
        Pointer
        Box
        Freehand
        Brush
    End Enum

#Region "State"

#Region "Shown"

    ''' <summary>
    ''' Setting Picture to a new image of the same size keeps the zoom, the scroll position and any
    ''' crop frame. A change of size, or Nothing, resets the whole view.
    ''' </summary>
    Private _Picture As Image
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Picture As Image
        Get
            Return _Picture
        End Get
        Set(value As Image)
            ' Example: swapping one 800x600 image for another leaves SizeChanged False, so only
            ' the sheet is rebuilt. Going from 800x600 to 1024x768 lets go of the frame and refits
            ' the picture.
            Dim Was As Size = If(value Is Nothing, Size.Empty, value.Size)
            Dim SizeChanged As Boolean = value Is Nothing OrElse Was <> ShownSize
            ShownSize = Was
            _Picture = value
            If SizeChanged Then
                ' A frame held in the old picture's pixels may not fit the new picture, so it is
                ' let go. FrameLetGo tells the owner.
                LetGoFrame()
                Actual = False
                AutoScrollMinSize = Size.Empty
                AutoScrollPosition = Point.Empty
                Fitted = True
                Refit()
            End If
            Stale()
        End Set
    End Property
    ''' <summary>
    ''' Size of the last picture set, kept only so the setter can tell whether the size changed.
    ''' </summary>
    Private ShownSize As Size

    ''' <summary>
    ''' While set, Preview is drawn in place of Picture. In editing mode it is scaled through
    ''' RateX/RateY onto the picture's own pixel space, and both the selection wash and the marching
    ''' ants are hidden.
    ''' </summary>
    Private _Preview As Image
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Preview As Image
        Get
            Return _Preview
        End Get
        Set(value As Image)
            _Preview = value
            Stale()
        End Set
    End Property

    ''' <summary>
    ''' Stored only when non-empty. Everywhere else, a _Selection that is not Nothing means there
    ''' are selected pixels to draw.
    ''' </summary>
    Private _Selection As Mask
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Selection As Mask
        Get
            Return _Selection
        End Get
        Set(value As Mask)
            ' The outline, its screen copy and the coarsened mask all come from the old mask, so
            ' they are dropped before the new one is kept.
            _Selection = value
            Ants?.Dispose()
            Ants = Nothing
            AntsOnScreen?.Dispose()
            AntsOnScreen = Nothing
            Coarse = Nothing
            ' A mask whose Any is False is stored as Nothing. Passing Nothing likewise leaves no
            ' outline, so the timer below stays off.
            If value IsNot Nothing AndAlso value.Any Then Ants = value.Outline(250000) Else _Selection = Nothing
            ' The ants march only while editing, visible and outlined. The IsDisposed check
            ' matters because Dispose has already disposed Marching.
            If Not IsDisposed Then Marching.Enabled = _Editing AndAlso Ants IsNot Nothing AndAlso Visible
            Stale()
        End Set
    End Property

    Private _Editing As Boolean
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Editing As Boolean
        Get
            Return _Editing
        End Get
        Set(value As Boolean)
            ' Setting the same value again is a no-op. This keeps a gesture, a frame or the
            ' current zoom from being reset for nothing.
            If _Editing = value Then Return
            _Editing = value
            ' Any half-made gesture or drag is dropped. Leaving editing also lets go of the frame,
            ' because the frame is only drawn and hit-tested in editing mode.
            Canceled()
            If Not value Then LetGoFrame()
            Actual = False
            AutoScrollMinSize = Size.Empty
            AutoScrollPosition = Point.Empty
            ' The panel's scroll bars serve only the plain view. Editing pans by moving Origin
            ' instead, so the scroll state is cleared on both switches.
            AutoScroll = Not value
            ' The control takes focus and tab stops only while editing. That is how arrow keys,
            ' Space and Enter reach it for frame nudging and space-drag panning.
            SetStyle(ControlStyles.Selectable, value)
            TabStop = value
            Fitted = True
            Refit()
            If Not IsDisposed Then Marching.Enabled = value AndAlso Ants IsNot Nothing AndAlso Visible
            Cursor = Pointer()
            Stale()
        End Set
    End Property
    ''' <summary>The default arrow while not editing; while editing, a hand when framing or with the
    ''' pointer tool, a crosshair otherwise.</summary>
    Private Function Pointer() As Cursor
        If Not _Editing Then Return Cursors.Default
        Return If(Framing OrElse _Tool = Pointing.Pointer, Cursors.Hand, Cursors.Cross)
    End Function

    Private _Tool As Pointing
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Tool As Pointing
        Get
            Return _Tool
        End Get
        Set(value As Pointing)
            ' Switching tools mid-drag abandons the drag rather than finishing it with the new
            ' tool's rules.
            _Tool = value
            Canceled()
            Cursor = Pointer()
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Diameter in canvas pixels, not picture pixels. Finished divides it by the zoom, so a size of
    ''' 40 at zoom 2 dabs a radius of 10 picture pixels.
    ''' </summary>
    Private _BrushSize As Integer
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property BrushSize As Integer
        Get
            Return _BrushSize
        End Get
        Set(value As Integer)
            _BrushSize = value
        End Set
    End Property

    ''' <summary>A key verb resized the brush.</summary>
    Public Event BrushResized(Size As Integer)

    ''' <summary>
    ''' The join used for a new selection gesture when neither Alt nor Shift is held at the press.
    ''' </summary>
    Private _Combining As Mask.Joining
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Combining As Mask.Joining
        Get
            Return _Combining
        End Get
        Set(value As Mask.Joining)
            _Combining = value
        End Set
    End Property

#End Region

#Region "Events"

    ''' <summary>Picture right-clicked while editing.</summary>
    ''' <param name="OnScreen">Where on the canvas.</param>
    Public Event Pointed(At As Point, OnScreen As Point)

    ''' <summary>Right mouse button clicked on the canvas while not editing.</summary>
    Public Event Asked(OnScreen As Point)

    ''' <summary>A shape fit for selection made.</summary>
    Public Event Chose(Made As Mask, How As Mask.Joining)

    ''' <summary>The selected content begins being dragged.</summary>
    Public Event Carried()

    ''' <summary>Cropping confirmed on this picture area.</summary>
    Public Event FrameConfirmed(Area As Rectangle)

    ''' <summary>Frame let go.</summary>
    Public Event FrameLetGo()

#End Region

#End Region

#Region "Placement"

    ''' <summary>
    ''' Actual is the plain view's actual-size toggle. _Zoom and Origin place the picture in editing
    ''' mode, where a canvas point equals Origin plus the picture point times _Zoom.
    ''' </summary>
    Private Actual As Boolean
    Private _Zoom As Single
    Private Origin As PointF
    ''' <summary>
    ''' While True, resizing the control refits the picture. Any zoom, pan or actual-size action
    ''' sets it False.
    ''' </summary>
    Private Fitted As Boolean

    ''' <summary>Screen pixels per picture pixel.</summary>
    Public ReadOnly Property Zoom As Single
        Get
            ' In the plain view the scale is read off the placed rectangle. Example: a
            ' 2000-pixel-wide picture placed 992 pixels wide gives 0.496.
            If Not _Editing Then
                Dim Shown As Rectangle = Placed()
                Return If(_Picture Is Nothing OrElse _Picture.Width = 0, 1!, CSng(Shown.Width / _Picture.Width))
            End If
            Return _Zoom
        End Get
    End Property

    ''' <summary>
    ''' Samples at the centre of the canvas pixel and then floors. Example: at zoom 2 with Origin
    ''' (10,10), canvas (13,13) maps to (13.5-10)/2 = 1.75, which is picture pixel (1,1).
    ''' </summary>
    Public Function PictureAt(OnCanvas As Point) As Point
        Dim At As PointF = ToPicture(New PointF(OnCanvas.X + 0.5!, OnCanvas.Y + 0.5!))
        Return New Point(CInt(Math.Floor(At.X)), CInt(Math.Floor(At.Y)))
    End Function

    ''' <summary>
    ''' Returns Nothing off the picture, and also when there is no picture.
    ''' </summary>
    Public Function PointInPicture(OnCanvas As Point) As Point?
        If _Picture Is Nothing Then Return Nothing
        Dim Pt As Point = PictureAt(OnCanvas)
        If Pt.X < 0 OrElse Pt.Y < 0 OrElse Pt.X >= _Picture.Width OrElse Pt.Y >= _Picture.Height Then Return Nothing
        Return Pt
    End Function

    Private Function ToPicture(OnCanvas As PointF) As PointF
        ' In editing mode this is the exact inverse of ToCanvas.
        If _Editing Then Return New PointF((OnCanvas.X - Origin.X) / _Zoom, (OnCanvas.Y - Origin.Y) / _Zoom)
        ' In the plain view the placed rectangle's rounding can give slightly different X and Y
        ' scales, so each axis is divided by its own shown size. A zero-sized placement gives
        ' PointF.Empty rather than a division by zero.
        Dim Shown As Rectangle = Placed()
        If _Picture Is Nothing OrElse Shown.Width = 0 OrElse Shown.Height = 0 Then Return PointF.Empty
        Return New PointF((OnCanvas.X - Shown.X) * _Picture.Width / Shown.Width,
                          (OnCanvas.Y - Shown.Y) * _Picture.Height / Shown.Height)
    End Function

    ''' <summary>
    ''' Uses the editing placement whatever the mode, so only editing paths (gestures, frame,
    ''' outline) call it.
    ''' </summary>
    Private Function ToCanvas(InPicture As PointF) As PointF
        Return New PointF(Origin.X + InPicture.X * _Zoom, Origin.Y + InPicture.Y * _Zoom)
    End Function

    ''' <summary>
    ''' Where the plain view draws the picture. When Actual is True it is also offset by the scroll
    ''' position.
    ''' </summary>
    Private Function Placed() As Rectangle
        If _Picture Is Nothing Then Return Rectangle.Empty
        Dim Client As Rectangle = ClientRectangle
        Dim Wide As Integer = _Picture.Width, Tall As Integer = _Picture.Height
        If Not Actual Then
            ' The fit leaves 8 pixels of margin on every side and never enlarges the picture.
            ' Example: 1600x1200 in an 816x616 client gives min(800/1600, 600/1200) = 0.5, so the
            ' picture is drawn 800x600 at (8,8).
            Dim Ratio As Double = Math.Min(1, Math.Min((Client.Width - 16) / CDbl(Wide), (Client.Height - 16) / CDbl(Tall)))
            Wide = Math.Max(1, CInt(Wide * Ratio))
            Tall = Math.Max(1, CInt(Tall * Ratio))
        End If
        ' A picture wider than the client starts at 0 rather than off the left edge.
        ' AutoScrollPosition, which is negative once scrolled, then shifts it.
        Dim Left As Integer = Math.Max(0, (Client.Width - Wide) \ 2)
        Dim Top As Integer = Math.Max(0, (Client.Height - Tall) \ 2)
        If Actual Then
            Left += AutoScrollPosition.X
            Top += AutoScrollPosition.Y
        End If
        Return New Rectangle(Left, Top, Wide, Tall)
    End Function

    Private Function Laid() As RectangleF
        If _Picture Is Nothing Then Return RectangleF.Empty
        Return New RectangleF(Origin.X, Origin.Y, _Picture.Width * _Zoom, _Picture.Height * _Zoom)
    End Function

    ''' <summary>
    ''' The same margin and no-enlarge rule as Placed, used for the editing zoom. The result is
    ''' floored at 0.01 so a client narrower than the margin cannot give a zero or negative zoom.
    ''' </summary>
    Private Function Fitting() As Single
        If _Picture Is Nothing Then Return 1
        Dim Cell As Size = ClientSize
        Dim Ratio As Double = Math.Min(1, Math.Min((Cell.Width - 16) / CDbl(_Picture.Width), (Cell.Height - 16) / CDbl(_Picture.Height)))
        Return CType(Math.Max(0.01, Ratio), Single)
    End Function

    Public Sub Fit()
        Fitted = True
        Refit()
        Stale()
    End Sub

    ''' <summary>
    ''' One picture pixel per canvas pixel, centred. Moved then clamps the origin through Kept.
    ''' </summary>
    Public Sub ActualSize()
        If _Picture Is Nothing Then Return
        Fitted = False
        _Zoom = 1!
        Origin = Whole(New PointF((ClientSize.Width - _Picture.Width) / 2!, (ClientSize.Height - _Picture.Height) / 2!))
        Moved()
    End Sub

    ''' <summary>
    ''' Recomputes the fitted zoom and centres the picture. It does nothing outside editing, without
    ''' a picture, or once the user has zoomed or panned away from the fit.
    ''' </summary>
    Private Sub Refit()
        If Not _Editing OrElse _Picture Is Nothing OrElse Not Fitted Then Return
        Dim Cell As Size = ClientSize
        _Zoom = Fitting()
        Origin = Whole(New PointF((Cell.Width - _Picture.Width * _Zoom) / 2!, (Cell.Height - _Picture.Height * _Zoom) / 2!))
        Moved()
    End Sub

    ''' <summary>
    ''' Rounds the origin to whole canvas pixels, so the picture's edges and its pixel grid start on
    ''' pixel boundaries.
    ''' </summary>
    Private Shared Function Whole(At As PointF) As PointF
        Return New PointF(CSng(Math.Round(CDbl(At.X))), CSng(Math.Round(CDbl(At.Y))))
    End Function

    ''' <summary>
    ''' Keeps the picture point under Around fixed while zooming. Example: at zoom 1, Origin (0,0),
    ''' Around (100,100) and factor 2, the picture point is (100,100), so Origin becomes (100-200,
    ''' 100-200) = (-100,-100) and that point still lands at 100.
    ''' </summary>
    Public Sub ZoomBy(Factor As Single, Around As PointF)
        If _Picture Is Nothing Then Return
        Dim At As PointF = ToPicture(Around)
        ' The zoom is clamped to 2%..6400%. At either bound a further step leaves the zoom
        ' unchanged, and Kept may then shift the origin.
        _Zoom = Math.Max(0.02!, Math.Min(64!, _Zoom * Factor))
        Origin = Whole(New PointF(Around.X - At.X * _Zoom, Around.Y - At.Y * _Zoom))
        Fitted = False
        Moved()
    End Sub

    ''' <summary>
    ''' Along an axis where the scaled picture fits in the client, the picture is centred. Otherwise
    ''' the origin is clamped so no gap opens at either edge. Example: client 800 wide and picture
    ''' 1000 wide at zoom 1 allow X in [-200, 0], so X = 50 becomes 0.
    ''' </summary>
    Private Function Kept(At As PointF) As PointF
        If _Picture Is Nothing Then Return At
        Dim Cell As Size = ClientSize
        Dim Wide As Single = _Picture.Width * _Zoom, Tall As Single = _Picture.Height * _Zoom
        Dim OffX As Single = If(Wide <= Cell.Width, (Cell.Width - Wide) / 2!,
                               Math.Max(Cell.Width - Wide, Math.Min(0, At.X)))
        Dim OffY As Single = If(Tall <= Cell.Height, (Cell.Height - Tall) / 2!,
                               Math.Max(Cell.Height - Tall, Math.Min(0, At.Y)))
        Return Whole(New PointF(OffX, OffY))
    End Function

    ''' <summary>
    ''' Every change of placement ends here. The origin is clamped, and the on-screen outline is
    ''' dropped because it was transformed with the old zoom and origin.
    ''' </summary>
    Private Sub Moved()
        Origin = Kept(Origin)
        AntsOnScreen?.Dispose()
        AntsOnScreen = Nothing
        Stale()
    End Sub

    ''' <summary>
    ''' The plain view recomputes Placed on each paint, so only editing needs work here: refit while
    ''' fitted, otherwise reclamp the origin for the new client size.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If Not _Editing Then Return
        If Fitted Then Refit() Else Moved()
        Stale()
    End Sub

#End Region

#Region "Drawing"

    ''' <summary>
    ''' Backdrop of the editing sheet around the picture.
    ''' </summary>
    Private Shared ReadOnly Ground As Color = Color.FromArgb(24, 24, 24)

    ''' <summary>
    ''' One shared 16x16 tile of two greys in 8-pixel squares, painted under the picture so its
    ''' transparent parts show as a checkerboard.
    ''' </summary>
    Private Shared ReadOnly Checks As TextureBrush = Checkered()

    Private Shared Function Checkered() As TextureBrush
        Dim Strip As New Bitmap(16, 16)
        Using Ink As Graphics = Graphics.FromImage(Strip)
            Ink.Clear(Color.FromArgb(204, 204, 204))
            Using Dark As New SolidBrush(Color.FromArgb(160, 160, 160))
                Ink.FillRectangle(Dark, 0, 0, 8, 8)
                Ink.FillRectangle(Dark, 8, 8, 8, 8)
            End Using
        End Using
        Return New TextureBrush(Strip)
    End Function

    ''' <summary>
    ''' Sheet caches, at client size, the background, the checkerboard, the picture and the
    ''' selection wash. SheetGood is False until the next paint rebuilds it.
    ''' </summary>
    Private Sheet As Bitmap, SheetGood As Boolean

    ''' <summary>
    ''' Changes that alter the sheet must call this rather than Invalidate alone. Otherwise OnPaint
    ''' would reuse the cached sheet and show the old content.
    ''' </summary>
    Private Sub Stale()
        SheetGood = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Only the plain view, or an empty control, needs clearing. In editing mode the sheet
        ' covers the whole client.
        If _Picture Is Nothing OrElse Not _Editing Then
            Using Backdrop As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(Backdrop, ClientRectangle)
            End Using
        End If
        If _Picture Is Nothing Then Return
        ' The plain view draws straight from the image every paint, with no sheet and no overlays.
        If Not _Editing Then
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
            Try
                e.Graphics.DrawImage(If(_Preview, _Picture), Placed())
            Catch ex As Exception
            End Try
        Else
            Try
                ' The sheet is rebuilt only when stale or resized. The ants, the frame and the
                ' gestures are drawn fresh over it, so timer ticks and mouse moves need only
                ' Invalidate.
                If Not SheetGood OrElse Sheet Is Nothing OrElse Sheet.Size <> ClientSize Then Laid_Out()
                e.Graphics.DrawImageUnscaled(Sheet, 0, 0)
                ' The ants are hidden under a preview or a frame, under the same conditions that
                ' hide the wash in Laid_Out.
                If _Selection IsNot Nothing AndAlso _Preview Is Nothing AndAlso Not Framing Then Marched(e.Graphics)
                If Framing Then DrawFrame(e.Graphics)
                Gestured(e.Graphics)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>The interpolation for drawing the picture: nearest neighbour when zoomed in on a source
    ''' no larger than the picture, so pixels stay sharp; smooth bilinear otherwise.</summary>
    Friend Shared Function Sampling(Zoom As Single, Across As Single, Down As Single) As InterpolationMode
        ' Example: at zoom 4, a half-size preview (Across = Down = 0.5) gets nearest neighbour.
        ' Zoom 0.5, or a preview larger than the picture, gets bilinear.
        If Zoom >= 1 AndAlso Across <= 1 AndAlso Down <= 1 Then Return InterpolationMode.NearestNeighbor
        Return InterpolationMode.HighQualityBilinear
    End Function

    ''' <summary>
    ''' Rebuilds the sheet. The bitmap is reused when the client size is unchanged, and a zero-sized
    ''' client still gets a 1x1 sheet.
    ''' </summary>
    Private Sub Laid_Out()
        Dim Wide As Integer = Math.Max(1, ClientSize.Width), Tall As Integer = Math.Max(1, ClientSize.Height)
        If Sheet Is Nothing OrElse Sheet.Width <> Wide OrElse Sheet.Height <> Tall Then
            Sheet?.Dispose()
            Sheet = New Bitmap(Wide, Tall, PixelFormat.Format32bppPArgb)
        End If
        Using Ink As Graphics = Graphics.FromImage(Sheet)
            Ink.Clear(Ground)
            ' Only the part of the scaled picture inside the client is drawn. A picture panned
            ' fully out of view leaves just the background.
            Dim ImageBounds As RectangleF = RectangleF.Intersect(Laid(), New RectangleF(0, 0, Wide, Tall))
            If ImageBounds.Width > 0 AndAlso ImageBounds.Height > 0 Then
                Ink.FillRectangle(Checks, ImageBounds)
                Dim Source As Image = If(_Preview, _Picture)
                ' RateX and RateY convert picture pixels to source pixels, so a preview at another
                ' size still covers the picture's area.
                Dim RateX As Single = CSng(Source.Width) / CSng(_Picture.Width)
                Dim RateY As Single = CSng(Source.Height) / CSng(_Picture.Height)
                ' Maps the visible canvas rectangle back to source pixels. Example: Origin X =
                ' -100 at zoom 2 gives a visible left edge at picture X 50, which is source X 25
                ' for a half-size preview.
                Dim Read As New RectangleF((ImageBounds.X - Origin.X) / _Zoom * RateX,
                                           (ImageBounds.Y - Origin.Y) / _Zoom * RateY,
                                           ImageBounds.Width / _Zoom * RateX, ImageBounds.Height / _Zoom * RateY)
                If Sampling(_Zoom, RateX, RateY) = InterpolationMode.NearestNeighbor Then
                    Ink.InterpolationMode = InterpolationMode.NearestNeighbor : Ink.PixelOffsetMode = PixelOffsetMode.Half
                Else
                    Ink.InterpolationMode = InterpolationMode.HighQualityBilinear : Ink.PixelOffsetMode = PixelOffsetMode.HighQuality
                End If
                Ink.DrawImage(Source, ImageBounds, Read, GraphicsUnit.Pixel)
                ' The wash is baked into the sheet under the same conditions as the ants. A change
                ' of selection, preview or frame therefore needs Stale.
                If _Selection IsNot Nothing AndAlso _Preview Is Nothing AndAlso Not Framing Then
                    Using Wash As Bitmap = Washed(Wide, Tall)
                        Ink.DrawImageUnscaled(Wash, 0, 0)
                    End Using
                End If
            End If
        End Using
        SheetGood = True
    End Sub

    ''' <summary>
    ''' Builds a client-sized ARGB buffer in which each canvas pixel, sampled at its centre, gets a
    ''' translucent blue when its mask value is at least 128. Every other pixel stays 0, which is
    ''' fully transparent.
    ''' </summary>
    Private Function Washed(Wide As Integer, Tall As Integer) As Bitmap
        Dim Page(Wide * Tall - 1) As Integer, Wash As Integer = Color.FromArgb(64, 70, 140, 255).ToArgb()
        ' When zoomed below 1, a coarsened mask is read instead. Example: zoom 0.25 gives Step_ 4
        ' and Unit 1, one coarse cell per canvas pixel. Zoom 0.4 gives floor(2.5) = 2 and Unit
        ' 0.8.
        Dim Step_ As Integer = Math.Max(1, CInt(Math.Floor(1.0 / _Zoom)))
        Dim Lined As Mask = If(Step_ > 1, Coarsened(Step_), _Selection)
        Dim Unit As Single = _Zoom * Step_
        For DY As Integer = 0 To Tall - 1
            ' Rows outside the mask are skipped whole, so a picture panned mostly away costs
            ' little.
            Dim SY As Integer = CInt(Math.Floor((DY + 0.5! - Origin.Y) / Unit))
            If SY < 0 OrElse SY >= Lined.Height Then Continue For
            For DX As Integer = 0 To Wide - 1
                Dim SX As Integer = CInt(Math.Floor((DX + 0.5! - Origin.X) / Unit))
                If SX >= 0 AndAlso SX < Lined.Width AndAlso Lined(SX, SY) >= 128 Then Page(DY * Wide + DX) = Wash
            Next
        Next
        ' Pixels.Made wraps the buffer as the bitmap that Laid_Out draws over the sheet and then
        ' disposes.
        Return Pixels.Made(Wide, Tall, Page, Nothing)
    End Function

    ''' <summary>
    ''' The last coarsened mask and its step. It is reused while the step holds and dropped whenever
    ''' Selection is set.
    ''' </summary>
    Private Coarse As Mask, CoarseStep As Integer

    Private Function Coarsened(Step_ As Integer) As Mask
        If Coarse IsNot Nothing AndAlso CoarseStep = Step_ Then Return Coarse
        Coarse = _Selection.Blocked(Step_)
        CoarseStep = Step_
        Return Coarse
    End Function

    ''' <summary>
    ''' Ticks every 100 ms while an outline is shown in editing mode.
    ''' </summary>
    Private WithEvents Marching As New Timer With {.Interval = 100}
    Private Ants As Drawing2D.GraphicsPath
    Private AntsOnScreen As Drawing2D.GraphicsPath
    ''' <summary>
    ''' Dash offset for the black pen. It cycles 0..7, the length of one 4-on, 4-off dash period, so
    ''' the dashes appear to march.
    ''' </summary>
    Private Stride_ As Single

    ''' <summary>
    ''' Does nothing until the first paint has built AntsOnScreen, and nothing while a frame hides
    ''' the ants.
    ''' </summary>
    Private Sub Marching_Tick(sender As Object, e As EventArgs) Handles Marching.Tick
        If IsDisposed OrElse Not Visible OrElse AntsOnScreen Is Nothing OrElse Framing Then Return
        Stride_ = (Stride_ + 1) Mod 8
        Dim Area As RectangleF = AntsOnScreen.GetBounds()
        ' Only the outline's bounds, widened by 2 pixels for the pen, are repainted. The cached
        ' sheet makes that repaint cheap.
        Area.Inflate(2, 2)
        Invalidate(Rectangle.Ceiling(Area))
    End Sub

    ''' <summary>
    ''' Ants holds the outline in picture pixels. It is transformed to the canvas once per placement
    ''' and kept until Moved or Selection drops it.
    ''' </summary>
    Private Sub Marched(Ink As Graphics)
        If Ants Is Nothing Then Return
        If AntsOnScreen Is Nothing Then
            AntsOnScreen = CType(Ants.Clone(), Drawing2D.GraphicsPath)
            Using Place As New Matrix(_Zoom, 0, 0, _Zoom, Origin.X, Origin.Y)
                AntsOnScreen.Transform(Place)
            End Using
        End If
        Ink.SmoothingMode = SmoothingMode.None
        Ink.PixelOffsetMode = PixelOffsetMode.None
        ' A solid white line with black dashes over it keeps the outline visible on both light and
        ' dark pixels.
        Using Pale As New Pen(Color.White, 1)
            Ink.DrawPath(Pale, AntsOnScreen)
        End Using
        Using Dark As New Pen(Color.Black, 1)
            Dark.DashPattern = {4, 4}
            Dark.DashOffset = Stride_
            Ink.DrawPath(Dark, AntsOnScreen)
        End Using
    End Sub

    ''' <summary>
    ''' Points of the drag under way, in picture pixels; Nothing when none is under way. Joining is
    ''' the join fixed at the press.
    ''' </summary>
    Private Gesture As List(Of PointF)
    Private Joining As Mask.Joining

    ''' <summary>
    ''' Ends any press, drag or gesture without raising events. Clearing Holding makes the coming
    ''' button release do nothing.
    ''' </summary>
    Private Sub Canceled()
        Gesture = Nothing
        FrameGrip = CropGrip.None
        Panning = False : PanWaiting = False : CarryWaiting = False
        Holding = Nothing
        Cursor = Pointer()
        Invalidate()
    End Sub

#End Region

#Region "Mouse"

    ''' <summary>
    ''' The button that owns the current press, or Nothing. While one is held, other presses are
    ''' ignored.
    ''' </summary>
    Private Holding As MouseButtons
    ''' <summary>
    ''' PanWaiting is a pointer press that becomes a pan once it moves past half the drag size.
    ''' </summary>
    Private Panning As Boolean, PanWaiting As Boolean, PanFrom As Point
    ''' <summary>
    ''' CarryWaiting is a press on selected pixels that raises Carried once it moves past the full
    ''' drag size.
    ''' </summary>
    Private CarryWaiting As Boolean, CarryFrom As Point
    Private Pressed As Point
    ''' <summary>Where the current right-button gesture started, or Integer.MinValue across when the press
    ''' wasn't seen, so it won't answer a right click.</summary>
    Private RightFrom As Point
    Private SpaceDown As Boolean

    ''' <summary>
    ''' Decides in order: right presses only record where they began, then frame grips, then panning
    ''' or carrying, and last a selection gesture.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not _Editing OrElse _Picture Is Nothing Then Return
        If Not Focused Then Focus()
        ' A second button pressed during a drag is ignored, so the drag keeps a single owner.
        If Holding <> Nothing Then Return
        ' The right button never holds. Its release is judged against RightFrom in OnMouseUp.
        If e.Button = MouseButtons.Right Then
            RightFrom = e.Location
            Return
        End If
        Pressed = e.Location
        ' With Space held, a left press pans even over a grip.
        If Framing AndAlso e.Button = MouseButtons.Left AndAlso Not SpaceDown Then
            Dim Grip As CropGrip = FrameGripAt(e.Location)
            If Grip <> CropGrip.None Then
                Holding = MouseButtons.Left
                FrameGrip = Grip
                ' FrameWas and FrameFrom fix the drag's starting frame and point, so each move is
                ' computed from the press rather than adding up rounding errors.
                FrameWas = _Frame
                FrameFrom = ToPicture(e.Location)
                FrameGrab = GrabOffset(Grip, FrameFrom)
                Return
            End If
        End If
        ' The middle button and Space-drag pan at once. A left press with the pointer tool or over
        ' a frame waits to learn whether it is a click, a pan or a carry.
        If e.Button = MouseButtons.Middle OrElse (e.Button = MouseButtons.Left AndAlso (_Tool = Pointing.Pointer OrElse SpaceDown OrElse Framing)) Then
            Holding = e.Button
            PanFrom = e.Location
            If e.Button = MouseButtons.Middle OrElse SpaceDown Then
                Panning = True
                Cursor = Cursors.SizeAll
                Return
            End If
            ' Carrying starts only on a selected pixel inside the picture, and not while framing.
            Dim At As Point? = PointInPicture(e.Location)
            If Not Framing AndAlso _Selection IsNot Nothing AndAlso At.HasValue AndAlso _Selection.Contains(At.Value) Then
                CarryFrom = e.Location
                CarryWaiting = True
                Return
            End If
            ' A pointer press anywhere else waits to become a pan, and it ends with no effect if
            ' the mouse does not move.
            PanWaiting = True
            Return
        End If
        If e.Button = MouseButtons.Left Then
            ' Alt takes away from the selection and Shift adds to it; otherwise the Combining
            ' setting applies. Alt wins when both are held.
            If (ModifierKeys And Keys.Alt) = Keys.Alt Then
                Joining = Mask.Joining.Taking
            ElseIf (ModifierKeys And Keys.Shift) = Keys.Shift Then
                Joining = Mask.Joining.Adding
            Else
                Joining = _Combining
            End If
            ' The brush only adds or takes away. Example: with Combining set to Replacing, a plain
            ' brush stroke adds.
            If _Tool = Pointing.Brush AndAlso Joining <> Mask.Joining.Taking Then Joining = Mask.Joining.Adding
            Holding = MouseButtons.Left
            ' Points are stored in picture pixels, so the gesture stays put if the view is
            ' repainted.
            Gesture = New List(Of PointF) From {ToPicture(e.Location)}
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Works through the same priority as OnMouseDown: grip drag, carry wait, pan, then gesture
    ''' points.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not _Editing Then Return
        ' While a grip is dragged, nothing else reacts to the move.
        If FrameGrip <> CropGrip.None Then PullFrame(e.Location) : Return
        ' Only while no button is held, the cursor previews what a press here would grab.
        If Framing AndAlso Holding = Nothing Then Cursor = CursorFor(FrameGripAt(e.Location))
        ' Until the move leaves the drag rectangle nothing happens. Past it, the press is handed
        ' over through Carried, and Holding is cleared so the release does nothing here.
        If CarryWaiting Then
            Dim Drag As Size = SystemInformation.DragSize
            If Math.Abs(e.X - CarryFrom.X) < Drag.Width AndAlso Math.Abs(e.Y - CarryFrom.Y) < Drag.Height Then Return
            CarryWaiting = False : Holding = Nothing
            RaiseEvent Carried() : Return
        End If
        ' Panning starts past half the drag size, sooner than carrying does. Example: with a 4x4
        ' drag size, a move of 3 pixels starts the pan.
        If PanWaiting Then
            Dim Drag As Size = SystemInformation.DragSize
            If Math.Abs(e.X - PanFrom.X) > Drag.Width \ 2 OrElse Math.Abs(e.Y - PanFrom.Y) > Drag.Height \ 2 Then
                PanWaiting = False
                Panning = True
                Cursor = Cursors.SizeAll
            End If
        End If
        If Panning Then
            ' Pans by the step since the last move. PanFrom moves each time, so clamping at an
            ' edge does not build up lag.
            Dim By_X As Integer = e.X - PanFrom.X, By_Y As Integer = e.Y - PanFrom.Y
            If By_X = 0 AndAlso By_Y = 0 Then Return
            PanFrom = e.Location
            Dim Was As PointF = Origin
            Origin = Kept(New PointF(Origin.X + By_X, Origin.Y + By_Y))
            ' When Kept clamps the origin back to where it was, nothing is repainted and Fitted
            ' stays as it was.
            If Origin = Was Then Return
            Fitted = False
            Moved()
            Return
        End If
        ' The brush ring follows the cursor whether or not a stroke is under way.
        If _Tool = Pointing.Brush AndAlso Not Framing Then Rung(e.Location)
        If Gesture Is Nothing Then Return
        Dim At As PointF = ToPicture(e.Location)
        Select Case _Tool
            Case Pointing.Box
                ' A box keeps just two points: the anchor, and the corner under the cursor.
                If Gesture.Count = 1 Then Gesture.Add(At) Else Gesture(1) = At
            Case Pointing.Freehand, Pointing.Brush
                ' A point is added only after a move of 2 or more canvas pixels, measured as the
                ' sum of the X and Y steps. The density therefore follows the screen, not the
                ' zoom.
                Dim Last As PointF = ToCanvas(Gesture(Gesture.Count - 1))
                If Math.Abs(Last.X - e.X) + Math.Abs(Last.Y - e.Y) >= 2 Then Gesture.Add(At)
        End Select
        Invalidate()
    End Sub

    ''' <summary>Last brush ring's area on the canvas, empty when none.</summary>
    Private Ring As Rectangle

    ''' <summary>
    ''' Repaints both the old ring and the new one. 2 pixels are added on each side for the pen.
    ''' Example: brush 20 at (100,100) gives (88,88,24,24).
    ''' </summary>
    Private Sub Rung(Where As Point)
        Dim Area As New Rectangle(Where.X - BrushSize \ 2 - 2, Where.Y - BrushSize \ 2 - 2, BrushSize + 4, BrushSize + 4)
        If Not Ring.IsEmpty Then Invalidate(Ring)
        Invalidate(Area)
        Ring = Area
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Once the mouse leaves, the last ring is erased.
        If Ring.IsEmpty Then Return
        Invalidate(Ring) : Ring = Nothing
    End Sub

    ''' <summary>
    ''' Losing capture while a button is held ends the drag without a result.
    ''' </summary>
    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        If Holding <> Nothing AndAlso Not Capture Then Canceled()
    End Sub

    ''' <summary>
    ''' A right release with no left or middle press under way is a click in the plain view. In
    ''' editing mode it counts only when it comes within 6 pixels (X plus Y) of a press this control
    ''' saw.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Right AndAlso Holding = Nothing Then
            Dim Clicked As Boolean = RightFrom.X <> Integer.MinValue AndAlso
                                     Math.Abs(e.X - RightFrom.X) + Math.Abs(e.Y - RightFrom.Y) < 6
            ' The start is forgotten after each release, so a later release without a seen press
            ' cannot count as a click.
            RightFrom = New Point(Integer.MinValue, 0)
            ' Asked fires for any right release in the plain view, whatever the distance.
            If Not _Editing Then RaiseEvent Asked(e.Location) : Return
            If Clicked AndAlso _Picture IsNot Nothing Then RaiseEvent Pointed(PictureAt(e.Location), e.Location) : Return
            Return
        End If
        ' Only the button that began the press can end it.
        If Holding = Nothing OrElse e.Button <> Holding Then Return
        Holding = Nothing
        ' After a grip drag, the cursor is set from what lies under it now.
        If FrameGrip <> CropGrip.None Then FrameGrip = CropGrip.None : Cursor = If(Framing, CursorFor(FrameGripAt(e.Location)), Pointer()) : Return
        ' A pan, a carry that never left the drag rectangle, or an unmoved pointer press ends with
        ' nothing chosen.
        If Panning OrElse PanWaiting OrElse CarryWaiting Then Panning = False : PanWaiting = False : CarryWaiting = False : Cursor = Pointer() : Return
        If Gesture Is Nothing OrElse _Picture Is Nothing Then Return
        ' The gesture is cleared before Finished runs, so its dashed trace is gone by the next
        ' paint.
        Dim Done As List(Of PointF) = Gesture : Gesture = Nothing : Invalidate()
        Dim Area As Mask = Finished(Done)
        ' An empty box or freehand gesture with a zero-valued Joining raises Chose with Nothing
        ' and Replacing. A stroke that yields no mask under any other join raises nothing.
        If Area Is Nothing AndAlso _Tool <> Pointing.Brush AndAlso Joining = Nothing Then RaiseEvent Chose(Nothing, Mask.Joining.Replacing) : Return
        If Area IsNot Nothing Then RaiseEvent Chose(Area, Joining)
    End Sub

    ''' <summary>The selection the gesture made, in picture space.</summary>
    Private Function Finished(Done As List(Of PointF)) As Mask
        ' Builds the mask at the picture's full size from the gesture points.
        Dim Wide As Integer = _Picture.Width, Tall As Integer = _Picture.Height
        Select Case _Tool
            Case Pointing.Box
                ' Corners are rounded to whole pixels. Example: a drag from (10.4, 5.6) to (12.6,
                ' 5.2) gives left 10, right 13, top 5 and bottom 6, a 3x1 box. A box under one
                ' pixel either way yields Nothing.
                If Done.Count < 2 Then Return Nothing
                Dim A As PointF = Done(0), B As PointF = Done(1)
                Dim Box As Rectangle = Rectangle.FromLTRB(CInt(Math.Round(CDbl(Math.Min(A.X, B.X)))), CInt(Math.Round(CDbl(Math.Min(A.Y, B.Y)))),
                                                          CInt(Math.Round(CDbl(Math.Max(A.X, B.X)))), CInt(Math.Round(CDbl(Math.Max(A.Y, B.Y)))))
                If Box.Width < 1 OrElse Box.Height < 1 Then Return Nothing
                Return Mask.Box(Wide, Tall, Box)
            Case Pointing.Freehand
                ' Fewer than three points cannot enclose an area.
                If Done.Count < 3 Then Return Nothing
                Return Mask.Outlined(Wide, Tall, Done)
            ' Dabs discs along every leg, starting with a dab at the first point, so even a single
            ' click leaves a disc.
            Case Pointing.Brush
                Dim Made As New Mask(Wide, Tall)
                ' Converts the canvas-pixel diameter to a picture-pixel radius.
                Dim Radius As Single = BrushSize / 2! / _Zoom
                Dim Step_ As PointF = Done(0)
                Made.Dab(Step_, Radius, True)
                For I As Integer = 1 To Done.Count - 1
                    Dim At As PointF = Done(I)
                    Dim Leg As Single = CSng(Math.Sqrt(Math.Pow(At.X - Step_.X, 2) + Math.Pow(At.Y - Step_.Y, 2)))
                    ' Dabs are spaced at most half a radius apart, and never closer than 0.5
                    ' pixels. Example: radius 10 and a leg of 25 give spacing 5, so 5 dabs, the
                    ' last one on the leg's end point.
                    Dim Steps As Integer = Math.Max(1, CInt(Math.Ceiling(Leg / Math.Max(0.5!, Radius / 2!))))
                    For U As Integer = 1 To Steps
                        Dim F As Single = CSng(U) / CSng(Steps)
                        Made.Dab(New PointF(Step_.X + (At.X - Step_.X) * F, Step_.Y + (At.Y - Step_.Y) * F), Radius, True)
                    Next
                    Step_ = At
                Next
                Return Made
        End Select
        Return Nothing
    End Function

#End Region

#Region "Gestures"

    ''' <summary>
    ''' Draws the live brush ring and the gesture trace over the sheet.
    ''' </summary>
    Private Sub Gestured(Ink As Graphics)
        Ink.SmoothingMode = SmoothingMode.AntiAlias
        ' The ring is hidden while panning or framing, since a left press there would not paint.
        If _Tool = Pointing.Brush AndAlso Not Panning AndAlso Not Framing Then
            ' Reads the live mouse position, so repaints from other causes still draw the ring at
            ' the cursor.
            Dim Where As Point = PointToClient(MousePosition)
            If ClientRectangle.Contains(Where) Then
                Using Pale As New Pen(Color.FromArgb(200, Color.White), 1)
                    Ink.DrawEllipse(Pale, Where.X - BrushSize / 2.0!, Where.Y - BrushSize / 2.0!, BrushSize, BrushSize)
                End Using
            End If
        End If
        If Gesture Is Nothing Then Return
        ' Stored picture points are mapped back to the canvas for drawing.
        Dim Shown() As PointF = (From P As PointF In Gesture Select ToCanvas(P)).ToArray()
        Using Traced As New Pen(Color.White, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Select Case _Tool
                Case Pointing.Box
                    If Shown.Length < 2 Then Return
                    Dim Rect As RectangleF = RectangleF.FromLTRB(Math.Min(Shown(0).X, Shown(1).X), Math.Min(Shown(0).Y, Shown(1).Y),
                                                                 Math.Max(Shown(0).X, Shown(1).X), Math.Max(Shown(0).Y, Shown(1).Y))
                    Ink.DrawRectangle(Traced, Rect.X, Rect.Y, Rect.Width, Rect.Height)
                Case Pointing.Freehand
                    If Shown.Length >= 2 Then Ink.DrawLines(Traced, Shown)
                Case Pointing.Brush
                    ' The stroke is drawn BrushSize pixels wide with round caps, the same width as
                    ' the ring. A stroke of one point is shown as a filled disc.
                    Using Sweep As New Pen(Color.FromArgb(90, 70, 140, 255), BrushSize) With {.StartCap = LineCap.Round, .EndCap = LineCap.Round, .LineJoin = LineJoin.Round}
                        If Shown.Length >= 2 Then
                            Ink.DrawLines(Sweep, Shown)
                        Else
                            Using Dab As New SolidBrush(Sweep.Color)
                                Ink.FillEllipse(Dab, Shown(0).X - BrushSize / 2.0!, Shown(0).Y - BrushSize / 2.0!, BrushSize, BrushSize)
                            End Using
                        End If
                    End Using
            End Select
        End Using
    End Sub

#End Region

#Region "Frame"

    ''' <summary>
    ''' The crop frame in picture pixels. An empty rectangle means no frame, and Framing reads it
    ''' that way.
    ''' </summary>
    Private _Frame As Rectangle
    ''' <summary>Whether a cropping frame is shown.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Framing As Boolean
        Get
            Return Not _Frame.IsEmpty
        End Get
    End Property
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property FrameArea As Rectangle
        Get
            Return _Frame
        End Get
    End Property
    ''' <summary>
    ''' The crop shape. Its Resizable, HasEdges, Dragged and Slid members decide which grips exist
    ''' and how a drag or a nudge reshapes the frame.
    ''' </summary>
    Private _FrameShape As CropShape
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property FrameShape As CropShape
        Get
            Return _FrameShape
        End Get
    End Property
    ''' <summary>
    ''' FrameGrip is the grip being dragged, or None. FrameGrab is how far the press lay from the
    ''' grabbed edges, in picture pixels.
    ''' </summary>
    Private FrameGrip As CropGrip, FrameWas As Rectangle, FrameFrom, FrameGrab As PointF

    ''' <summary>
    ''' How many canvas pixels outside an edge still count as grabbing it.
    ''' </summary>
    Private Const Near As Single = 7

    ''' <summary>Shows a cropping frame over the picture.</summary>
    ''' <param name="Area">The area, in the image's pixels.</param>
    ''' <param name="Shape">The shape the area takes.</param>
    Public Sub PutFrame(Area As Rectangle, Shape As CropShape)
        ' Ignored outside editing, without a picture or for an empty area. A shape of Nothing
        ' becomes CropShape.Loose.
        If Not _Editing OrElse _Picture Is Nothing OrElse Area.IsEmpty Then Return
        Canceled()
        _Frame = Area
        ' Putting a frame up cancels any drag, and Stale rebuilds the sheet because the wash is
        ' left out while framing.
        _FrameShape = If(Shape, CropShape.Loose)
        Cursor = Pointer()
        Stale()
    End Sub
    ''' <summary>Ends the shown frame.</summary>
    Public Sub EndFrame()
        ' Ends the frame without raising FrameLetGo. The owner calls this, so it needs no echo.
        If _Frame.IsEmpty Then Return
        _Frame = Rectangle.Empty : Canceled()
        Stale()
    End Sub
    ''' <summary>
    ''' Used when this control drops the frame itself (on Escape, a change of picture size or
    ''' leaving editing), so the owner hears of it.
    ''' </summary>
    Private Sub LetGoFrame()
        If _Frame.IsEmpty Then Return
        EndFrame()
        RaiseEvent FrameLetGo()
    End Sub

    ''' <summary>
    ''' CropShape.Slid is given the picture size as well as the offset.
    ''' </summary>
    Friend Sub NudgeFrame(DX As Integer, DY As Integer)
        If _Frame.IsEmpty OrElse _Picture Is Nothing Then Return
        Dim Was As Rectangle = CropShape.Slid(_Frame, DX, DY, _Picture.Size)
        ' Moving the frame changes only the overlay, so Invalidate is enough and the sheet is
        ' reused.
        If Was <> _Frame Then _Frame = Was : Invalidate()
    End Sub

    ''' <summary>
    ''' Reshapes the frame from the state saved at the press.
    ''' </summary>
    Private Sub PullFrame(At As Point)
        If _Picture Is Nothing Then Return
        Dim Here As PointF = ToPicture(At)
        Dim Was As Rectangle
        ' Inside drags slide the saved frame by the whole-pixel offset from the press point.
        If FrameGrip = CropGrip.Inside Then
            Was = CropShape.Slid(FrameWas, CInt(Math.Round(CDbl(Here.X - FrameFrom.X))), CInt(Math.Round(CDbl(Here.Y - FrameFrom.Y))), _Picture.Size)
        Else
            ' The point passed is where the grabbed edge should sit. Example: grabbing the left
            ' edge at X 100 with a press at 103 gives FrameGrab 3; with the cursor at 150 the edge
            ' goes to 147.
            Was = _FrameShape.Dragged(FrameWas, FrameGrip, New Point(CInt(Math.Round(CDbl(Here.X - FrameGrab.X))), CInt(Math.Round(CDbl(Here.Y - FrameGrab.Y)))), _Picture.Size)
        End If
        If Was <> _Frame Then _Frame = Was : Invalidate()
    End Sub

    ''' <summary>
    ''' Left is tested before Right and Top before Bottom, so at most one edge per axis is used. An
    ''' axis that was not grabbed gets 0.
    ''' </summary>
    Private Function GrabOffset(Grip As CropGrip, At As PointF) As PointF
        Dim X As Single = 0, Y As Single = 0
        ' The CropGrip values are tested as bit flags, so a corner grip carries both of its edges.
        If (Grip And CropGrip.Left) <> CropGrip.None Then
            X = At.X - _Frame.Left
        ElseIf (Grip And CropGrip.Right) <> CropGrip.None Then
            X = At.X - _Frame.Right
        End If
        If (Grip And CropGrip.Top) <> CropGrip.None Then
            Y = At.Y - _Frame.Top
        ElseIf (Grip And CropGrip.Bottom) <> CropGrip.None Then
            Y = At.Y - _Frame.Bottom
        End If
        Return New PointF(X, Y)
    End Function

    ''' <summary>Which grip of the frame is at this point, in canvas coordinates.</summary>
    Friend Function FrameGripAt(OnCanvas As Point) As CropGrip
        ' Works in canvas pixels. An edge is grabbed from Near pixels outside it to GripX or GripY
        ' inside it.
        If _Frame.IsEmpty Then Return CropGrip.None
        Dim LT As PointF = ToCanvas(New PointF(_Frame.Left, _Frame.Top)), RB As PointF = ToCanvas(New PointF(_Frame.Right, _Frame.Bottom))
        Dim At_X As Single = OnCanvas.X, At_Y As Single = OnCanvas.Y
        Dim Grip As CropGrip = CropGrip.None
        ' Shapes that are not resizable have no grips, only Inside.
        If _FrameShape.Resizable Then
            Dim Across As Boolean = At_X >= LT.X - Near AndAlso At_X <= RB.X + Near
            Dim Across_Y As Boolean = At_Y >= LT.Y - Near AndAlso At_Y <= RB.Y + Near
            ' On frames under 21 canvas pixels the inner reach shrinks to a third of the size,
            ' leaving room for Inside. Example: a frame 12 pixels wide grabs left from 7 outside
            ' to 4 inside.
            Dim GripX As Single = Math.Min(Near, (RB.X - LT.X) / 3)
            Dim GripY As Single = Math.Min(Near, (RB.Y - LT.Y) / 3)
            If Across_Y Then
                Dim Left As Single = At_X - LT.X, Right As Single = RB.X - At_X
                Dim L As Boolean = Left >= -Near AndAlso Left <= GripX, R As Boolean = Right >= -Near AndAlso Right <= GripX
                ' When both edges are in reach, the nearer one wins, with ties going to left or
                ' top.
                If L AndAlso (Not R OrElse Math.Abs(Left) <= Math.Abs(Right)) Then
                    Grip = Grip Or CropGrip.Left
                ElseIf R Then
                    Grip = Grip Or CropGrip.Right
                End If
            End If
            If Across Then
                Dim Top As Single = At_Y - LT.Y, Bottom As Single = RB.Y - At_Y
                Dim T As Boolean = Top >= -Near AndAlso Top <= GripY, B As Boolean = Bottom >= -Near AndAlso Bottom <= GripY
                If T AndAlso (Not B OrElse Math.Abs(Top) <= Math.Abs(Bottom)) Then
                    Grip = Grip Or CropGrip.Top
                ElseIf B Then
                    Grip = Grip Or CropGrip.Bottom
                End If
            End If
            Dim HasX As Boolean = (Grip And (CropGrip.Left Or CropGrip.Right)) <> CropGrip.None
            Dim HasY As Boolean = (Grip And (CropGrip.Top Or CropGrip.Bottom)) <> CropGrip.None
            ' Shapes without edge grips accept only corners, where a horizontal and a vertical
            ' edge are both grabbed.
            If Not _FrameShape.HasEdges AndAlso (Not HasX OrElse Not HasY) Then Grip = CropGrip.None
        End If
        If Grip <> CropGrip.None Then Return Grip
        ' Past all grips, a point inside the frame slides it, and a point elsewhere grabs nothing.
        If At_X >= LT.X AndAlso At_X <= RB.X AndAlso At_Y >= LT.Y AndAlso At_Y <= RB.Y Then Return CropGrip.Inside
        Return CropGrip.None
    End Function
    ''' <summary>
    ''' Only the edge bits pick the arrow. Inside gives the move cursor, and None gives the hand
    ''' used for panning while framing.
    ''' </summary>
    Private Shared Function CursorFor(Grip As CropGrip) As Cursor
        Select Case Grip And (CropGrip.Left Or CropGrip.Top Or CropGrip.Right Or CropGrip.Bottom)
            Case CropGrip.Left Or CropGrip.Top, CropGrip.Right Or CropGrip.Bottom : Return Cursors.SizeNWSE
            Case CropGrip.Top Or CropGrip.Right, CropGrip.Left Or CropGrip.Bottom : Return Cursors.SizeNESW
            Case CropGrip.Left, CropGrip.Right : Return Cursors.SizeWE
            Case CropGrip.Top, CropGrip.Bottom : Return Cursors.SizeNS
        End Select
        ' Reached only when no edge bit is set.
        Return If(Grip = CropGrip.Inside, Cursors.SizeAll, Cursors.Hand)
    End Function

    ''' <summary>
    ''' Paints the frame overlay in canvas pixels: dimming, guides, outline, handles and a size
    ''' caption.
    ''' </summary>
    Private Sub DrawFrame(Ink As Graphics)
        ' Both corners are rounded, so the rectangle lines up with whole canvas pixels.
        Dim LT As PointF = ToCanvas(New PointF(_Frame.Left, _Frame.Top)), RB As PointF = ToCanvas(New PointF(_Frame.Right, _Frame.Bottom))
        Dim Area As New Rectangle(CInt(Math.Round(CDbl(LT.X))), CInt(Math.Round(CDbl(LT.Y))),
                               CInt(Math.Round(CDbl(RB.X))) - CInt(Math.Round(CDbl(LT.X))), CInt(Math.Round(CDbl(RB.Y))) - CInt(Math.Round(CDbl(LT.Y))))
        Ink.SmoothingMode = SmoothingMode.None
        Ink.PixelOffsetMode = PixelOffsetMode.None
        ' Dims only the visible part of the picture outside the frame. The background beyond the
        ' picture stays as it is.
        Dim Shown As Rectangle = Rectangle.Intersect(Rectangle.Round(Laid()), ClientRectangle)
        If Not Shown.IsEmpty Then
            Using Around As New Region(Shown)
                Around.Exclude(Area)
                Using Hide As New SolidBrush(Color.FromArgb(130, 0, 0, 0))
                    Ink.FillRegion(Hide, Around)
                End Using
            End Using
        End If
        ' Thirds guides appear only when the frame is at least 60 pixels each way.
        If Area.Width >= 60 AndAlso Area.Height >= 60 Then
            Using Lined As New Pen(Color.FromArgb(90, 255, 255, 255), 1)
                For I As Integer = 1 To 2
                    Dim X As Integer = Area.Left + Area.Width * I \ 3, Y As Integer = Area.Top + Area.Height * I \ 3
                    Ink.DrawLine(Lined, X, Area.Top, X, Area.Bottom) : Ink.DrawLine(Lined, Area.Left, Y, Area.Right, Y)
                Next
            End Using
        End If
        Using Pale As New Pen(Color.White, 1)
            Ink.DrawRectangle(Pale, Area)
        End Using
        Using Dark As New Pen(Color.Black, 1)
            Dark.DashPattern = {4, 4}
            Ink.DrawRectangle(Dark, Area)
        End Using
        If _FrameShape.Resizable Then
            Dim MidX As Integer = Area.Left + Area.Width \ 2, MidY As Integer = Area.Top + Area.Height \ 2
            Dim Spots As New List(Of Point) From {
                New Point(Area.Left, Area.Top), New Point(Area.Right, Area.Top),
                New Point(Area.Left, Area.Bottom), New Point(Area.Right, Area.Bottom)}
            ' Edge-midpoint handles are added only for shapes that allow edge grips, matching
            ' FrameGripAt.
            If _FrameShape.HasEdges Then Spots.AddRange({New Point(MidX, Area.Top), New Point(MidX, Area.Bottom),
                                 New Point(Area.Left, MidY), New Point(Area.Right, MidY)})
            For Each P As Point In Spots
                Dim Spot As New Rectangle(P.X - 4, P.Y - 4, 8, 8)
                Ink.FillRectangle(Brushes.White, Spot) : Ink.DrawRectangle(Pens.Black, Spot)
            Next
        End If
        ' The caption gives the size in picture pixels, plus the ratio's description for ratio
        ' shapes.
        Dim Caption As String = _Frame.Width & " x " & _Frame.Height
        If _FrameShape.Kind = CropKind.Ratio Then Caption &= "   " & _FrameShape.Described()
        Dim Measuring As SizeF = Ink.MeasureString(Caption, FrameFont)
        ' The caption sits at the frame's top-left but is pushed back inside the client. Example:
        ' client 500 wide, text 120 wide and frame left at 450 give min(454, 372) = 372.
        Dim Fit_X As Integer = Math.Max(4, Math.Min(Area.Left + 4, ClientSize.Width - CInt(Math.Round(CDbl(Measuring.Width))) - 8))
        Dim Fit_Y As Integer = Math.Max(4, Math.Min(Area.Top + 4, ClientSize.Height - CInt(Math.Round(CDbl(Measuring.Height))) - 8))
        Using Shade As New SolidBrush(Color.FromArgb(170, 0, 0, 0))
            Ink.FillRectangle(Shade, Fit_X - 3, Fit_Y - 1, CInt(Math.Round(CDbl(Measuring.Width))) + 4, CInt(Math.Round(CDbl(Measuring.Height))) + 2)
        End Using
        Ink.DrawString(Caption, FrameFont, Brushes.White, Fit_X, Fit_Y)
    End Sub
    Private Shared ReadOnly FrameFont As New Font("Segoe UI", 8.5!)

#End Region

#Region "Input"

    ''' <summary>
    ''' In editing mode a double-click inside the frame confirms it, and one on a grip does nothing.
    ''' With the pointer tool it switches between fit and actual size. In the plain view it toggles
    ''' actual size.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If _Picture Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        If _Editing Then
            ' A grip is tested first, so a double-click on a grip does nothing.
            If Framing AndAlso FrameGripAt(e.Location) <> CropGrip.None Then
                If FrameGripAt(e.Location) = CropGrip.Inside Then RaiseEvent FrameConfirmed(_Frame)
            ElseIf _Tool = Pointing.Pointer Then
                ' Compares with a tolerance, since _Zoom and Fitting are floats.
                If Math.Abs(_Zoom - Fitting()) < 0.0001! Then ActualSize() Else Fit()
            End If
            Return
        End If
        ' Setting the scroll minimum to the picture's size makes the panel show scroll bars at
        ' actual size.
        Actual = Not Actual
        AutoScrollMinSize = If(Actual, _Picture.Size, Size.Empty)
        AutoScrollPosition = Point.Empty
        Invalidate()
    End Sub

    ''' <summary>
    ''' Placed reads AutoScrollPosition, so each scroll needs a repaint.
    ''' </summary>
    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
        MyBase.OnScroll(se)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Canvas pixels moved per wheel notch or pan key.
    ''' </summary>
    Private Const PanStep As Single = 40

    ''' <summary>
    ''' In the plain view the panel scrolls itself. In editing mode the wheel zooms or pans, and it
    ''' is ignored during a gesture.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        If Not _Editing Then MyBase.OnMouseWheel(e) : Invalidate() : Return
        ' Zooming or panning mid-gesture would shift the view under a gesture that is still being
        ' drawn.
        If Gesture IsNot Nothing Then Return
        ' Wheel.Use picks the action from the held modifiers and the plain-wheel setting for
        ' images.
        Select Case Wheel.Use(Control.ModifierKeys, KeyMap.PlainWheel(EditorKind.Image))
            Case WheelUse.Zoom : ZoomBy(CSng(Wheel.ZoomFactor(e.Delta)), e.Location)
            ' Each event pans one fixed PanStep in the direction of Delta, whatever the size of
            ' Delta.
            Case WheelUse.PanTime : Origin = New PointF(Origin.X + Math.Sign(e.Delta) * PanStep, Origin.Y) : Fitted = False : Moved()
            Case Else : Origin = New PointF(Origin.X, Origin.Y + Math.Sign(e.Delta) * PanStep) : Fitted = False : Moved()
        End Select
    End Sub

    ''' <summary>
    ''' While editing, the arrows reach the control as input rather than moving focus.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            Case Keys.Left, Keys.Up, Keys.Right, Keys.Down : Return _Editing
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    ''' <summary>
    ''' While a frame is shown, Enter confirms it and Escape lets it go. Arrows nudge it by 1 pixel,
    ''' or by 10 with Shift.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If _Editing AndAlso Framing Then
            ' With any other modifier, the arrows, Enter and Escape fall through to the checks
            ' below.
            Select Case keyData And Keys.Modifiers
                Case Keys.None, Keys.Shift
                    Dim Step_ As Integer = If((keyData And Keys.Modifiers) = Keys.Shift, 10, 1)
                    Select Case keyData And Keys.KeyCode
                        Case Keys.Enter : If (keyData And Keys.Modifiers) = Keys.None Then RaiseEvent FrameConfirmed(_Frame) : Return True
                        Case Keys.Escape : If (keyData And Keys.Modifiers) = Keys.None Then LetGoFrame() : Return True
                        Case Keys.Left : NudgeFrame(-Step_, 0) : Return True
                        Case Keys.Right : NudgeFrame(Step_, 0) : Return True
                        Case Keys.Up : NudgeFrame(0, -Step_) : Return True
                        Case Keys.Down : NudgeFrame(0, Step_) : Return True
                    End Select
            End Select
            ' Delete, Ctrl+C and Ctrl+X are taken and dropped while framing, so they cannot act on
            ' the selection behind the frame.
            Select Case keyData
                Case Keys.Delete, Keys.Control Or Keys.C, Keys.Control Or Keys.X : Return True
            End Select
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' True while a gesture is under way.
    ''' </summary>
    Friend ReadOnly Property Drawing As Boolean
        Get
            Return Gesture IsNot Nothing
        End Get
    End Property

    ''' <summary>Takes the view verbs while editing: zooming, fitting, actual size, brush size and panning.
    ''' Returns whether the verb was taken.</summary>
    Public Function Viewed(Verb As FenreVel.KeyVerb) As Boolean
        ' Returns False outside editing so the owner can handle the verb itself. View changes wait
        ' while a gesture is drawn.
        If Not _Editing Then Return False
        Dim Center As New PointF(ClientSize.Width / 2!, ClientSize.Height / 2!)
        Select Case Verb
            Case KeyVerb.ZoomIn : If Not Drawing Then ZoomBy(1.25!, Center)
            Case KeyVerb.ZoomOut : If Not Drawing Then ZoomBy(0.8!, Center)
            Case KeyVerb.ZoomFit : If Not Drawing Then Fit()
            Case KeyVerb.ZoomActual : If Not Drawing Then ActualSize()
            ' Each step is a factor of 1.25, with a floor of 4. Resizing works mid-stroke and
            ' shows at once in the ring.
            Case KeyVerb.BrushSmaller : BrushSize = Math.Max(4, CInt(Math.Round(BrushSize / 1.25))) : Invalidate() : RaiseEvent BrushResized(BrushSize)
            ' The added pixel makes small sizes grow visibly. Example: 4 goes to 5 + 1 = 6, then
            ' to 8 + 1 = 9. The ceiling is 400.
            Case KeyVerb.BrushLarger : BrushSize = Math.Min(400, CInt(Math.Round(BrushSize * 1.25)) + 1) : Invalidate() : RaiseEvent BrushResized(BrushSize)
            Case KeyVerb.PanLeft, KeyVerb.PanRight, KeyVerb.PanUp, KeyVerb.PanDown
                If Not Drawing Then
                    Dim DX As Single = If(Verb = KeyVerb.PanRight, PanStep, If(Verb = KeyVerb.PanLeft, -PanStep, 0))
                    Dim DY As Single = If(Verb = KeyVerb.PanDown, PanStep, If(Verb = KeyVerb.PanUp, -PanStep, 0))
                    ' Each pan verb moves Origin by PanStep, and Moved clamps the result.
                    Origin = New PointF(Origin.X + DX, Origin.Y + DY) : Fitted = False : Moved()
                End If
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Space held turns left drags into pans.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Space Then SpaceDown = True
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        MyBase.OnKeyUp(e)
        If e.KeyCode = Keys.Space Then SpaceDown = False
    End Sub

    ''' <summary>
    ''' Cleared on focus loss, since the key-up may go to another control.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        SpaceDown = False
    End Sub

#End Region

#Region "Life"

    ''' <summary>
    ''' Hidden controls stop the timer. Showing the control again restarts it only if an outline
    ''' exists in editing mode.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Not IsDisposed Then Marching.Enabled = Visible AndAlso _Editing AndAlso Ants IsNot Nothing
    End Sub

    ''' <summary>
    ''' The timer is stopped and disposed first, which is why the setters check IsDisposed before
    ''' touching Marching.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Marching.Stop()
            Marching.Dispose()
            Ants?.Dispose()
            Ants = Nothing
            AntsOnScreen?.Dispose()
            AntsOnScreen = Nothing
            Sheet?.Dispose()
            Sheet = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
