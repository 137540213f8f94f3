Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Draws the video track.  A video clip that carries pictures shows a filmstrip
''' of thumbnails, and its sound as the waveform under it.  A video clip
''' without sound draws its strip over the whole clip.  With Picture off, the
''' layer draws as the audio layer.
'''
''' A cell whose thumbnail is not ready yet is filled plain.  The Arrived event
''' brings a repaint when the thumbnail lands.
''' </summary>
<LayerFor(GetType(ClipVideo))>
Public Class LayerVideo
    Inherits LayerAudio

    ''' <summary>Pixels of the lane given to the filmstrip above the waveform.</summary>
    Public Const PictureBand As Integer = 48

    Private _Frames As IFrameSource

    Private Redrawing As Integer = 0

    Private Const FinestStep As Double = 0.015625R
    Private Const CoarsestStep As Double = 65536.0R

    Public Sub New()
        Carries = ChannelSet.Of(1, 2, 0)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Unhooks Arrived so the source no longer holds or calls this disposed layer.
        If disposing AndAlso _Frames IsNot Nothing Then RemoveHandler _Frames.Arrived, AddressOf FrameArrived : _Frames = Nothing

        MyBase.Dispose(disposing)

    End Sub

    ''' <summary>The source of the thumbnails the filmstrip is drawn from.</summary>
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Frames As IFrameSource
        Get
            Return _Frames
        End Get
        Set(ByVal Value As IFrameSource)

            ' Setting the same source again would add the handler twice.
            If ReferenceEquals(Value, _Frames) = False Then

                If _Frames IsNot Nothing Then RemoveHandler _Frames.Arrived, AddressOf FrameArrived
                _Frames = Value
                If _Frames IsNot Nothing Then AddHandler _Frames.Arrived, AddressOf FrameArrived
                Invalidate()

            End If

        End Set
    End Property

    Private Sub FrameArrived() 'A thumbnail was cut; repaint once the burst is handled

        If IsDisposed OrElse IsHandleCreated = False Then Exit Sub
        ' Exchange returns the old flag, so only the first arrival of a burst posts a repaint and
        ' later ones return here until it runs.
        If Interlocked.Exchange(Redrawing, 1) = 1 Then Exit Sub 'One repaint pending covers the burst

        Try
            ' Arrived may be raised on any thread, and BeginInvoke runs the repaint on the
            ' control's own thread.
            BeginInvoke(Sub()
                            ' The flag is cleared before Invalidate, so a thumbnail landing during
                            ' the repaint posts a fresh one instead of being lost.
                            Interlocked.Exchange(Redrawing, 0)
                            Invalidate()
                        End Sub)
        Catch
            ' BeginInvoke throws if the handle went away after the check above; clearing the flag
            ' keeps later arrivals from being blocked for good.
            Interlocked.Exchange(Redrawing, 0)
        End Try

    End Sub

    ''' <summary>The picture band above the waveform, when pictures are on.</summary>
    Protected Overrides ReadOnly Property BodyHeight As Integer
        Get
            If Picture = False Then Return MyBase.BodyHeight
            Return PictureBand + MyBase.BodyHeight
        End Get
    End Property

    ''' <summary>Video clips are not stretched.</summary>
    Protected Overrides Function CanStretch(ByVal Item As StretchItem) As Boolean
        Return False
    End Function

    ''' <summary>Two clips collide where they carry a kind of channel in common.</summary>
    Protected Overrides Function Collides(ByVal A As StretchItem, ByVal B As StretchItem) As Boolean

        Dim ClipA As ClipBasic = TryCast(A, ClipBasic)
        Dim ClipB As ClipBasic = TryCast(B, ClipBasic)
        ' Items that are not clips always collide.
        If ClipA Is Nothing OrElse ClipB Is Nothing Then Return True

        Return ClipA.Carries.SharesKindWith(ClipB.Carries)

    End Function

    Protected Function BandSplit(ByVal Lane As Rectangle) As Integer 'Where the picture band ends and the waveform band starts
        ' The split sits PictureBand below the lane top but at least 8 px from either edge: lane
        ' 100 to 130 splits at 122, lane 100 to 200 at 148.
        Return Math.Max(Lane.Top + 8, Math.Min(Lane.Bottom - 8, Lane.Top + PictureBand))
    End Function

    Protected Overrides Function ItemBand(ByVal Item As StretchItem, ByVal Lane As Rectangle) As (Integer, Integer)

        Dim Clip As ClipBasic = TryCast(Item, ClipBasic)
        If Clip Is Nothing OrElse Picture = False Then Return MyBase.ItemBand(Item, Lane)
        Dim Drew As Boolean = Clip.Carries.Has(ChannelKind.Picture)
        Dim Sounds As Boolean = Clip.Carries.Has(ChannelKind.Sound)
        ' Otherwise a picture-only clip takes the upper band and a sound-only clip the lower one.
        If Drew = Sounds Then Return (Lane.Top, Lane.Bottom) 'Both kinds, or neither, hold the whole lane
        Dim Split As Integer = BandSplit(Lane)
        Return If(Drew, (Lane.Top, Split), (Split, Lane.Bottom))

    End Function

    Protected Overrides Sub DrawItem(ByVal G As Graphics, ByVal Item As StretchItem, ByVal Rect As Rectangle, ByVal IsSelected As Boolean)

        Dim Clip As ClipVideo = TryCast(Item, ClipVideo)
        If Clip Is Nothing OrElse Picture = False Then

            MyBase.DrawItem(G, Item, Rect, IsSelected)
            Return

        End If

        Using Path As GraphicsPath = RoundedRectangle(Rect, 4)
            Using Shading As New SolidBrush(Shade(Clip.Fill, -60))
                G.FillPath(Shading, Path)
            End Using
        End Using

        Dim Lane As Rectangle = LaneBounds
        Dim Top As Integer = Rect.Top + BorderOver(Item, Rect)
        Dim HasStrip As Boolean = Clip.Carries.Has(ChannelKind.Picture)
        ' Whether a waveform is drawn goes by the channel count, not by Carries.
        Dim HasWave As Boolean = Clip.Channels > 0
        Dim PictureBottom As Integer = Top
        If HasStrip Then

            ' Leaves 2 px above the split for the dividing line.
            Dim StripEnd As Integer = (If(HasWave, BandSplit(Lane), Rect.Bottom)) - 2
            DrawStrip(G, Clip, Rect, Top + 2, StripEnd)
            If Excluded OrElse Idle Then
                Using Shading As New SolidBrush(Color.FromArgb(150, 20, 20, 24))
                    G.FillRectangle(Shading, Rect.Left, Top, Rect.Width, Math.Max(0, StripEnd + 2 - Top))
                End Using
            End If
            PictureBottom = StripEnd + 2
            If HasWave Then
                Using Dividing As New Pen(Shade(Clip.Fill, -20))
                    G.DrawLine(Dividing, Rect.Left, PictureBottom, Rect.Right, PictureBottom)
                End Using
            End If

        End If
        If HasWave Then DrawWave(G, Clip, Rect, PictureBottom + 2)
        If Clip.Text <> "" Then

            Dim TextLeft As Integer = Math.Max(Rect.Left, Lane.Left) + 4
            Dim TextWidth As Integer = Math.Min(Rect.Right, Lane.Right) - TextLeft - 4
            ' Narrower clips get no label.
            If TextWidth > 12 Then

                Dim TextSize As Size = TextRenderer.MeasureText(G, Clip.Text, Font, New Size(TextWidth, 16), TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)
                Dim TextSpot As New Rectangle(TextLeft - 2, Top + 2, Math.Min(TextWidth, TextSize.Width) + 4, 15)
                Using Shading As New SolidBrush(Color.FromArgb(150, 0, 0, 0)) : G.FillRectangle(Shading, TextSpot) : End Using
                TextRenderer.DrawText(G, Clip.Text, Font, New Rectangle(TextLeft, Top + 2, TextWidth, 15), Color.White, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)

            End If

        End If

        Using Path As GraphicsPath = RoundedRectangle(Rect, 4)
            Using Border As New Pen(If(IsSelected, Color.White, Shade(Clip.Fill, -20)), If(IsSelected, 2.0F, 1.0F))
                G.DrawPath(Border, Path)
            End Using
        End Using

    End Sub

    ''' <summary>The filmstrip's cells inside the view: the source time each cell shows.</summary>
    Public Function StripTimes(ByVal Clip As ClipVideo, Optional ByVal BandHeight As Integer = 44) As List(Of Double)

        Dim Result As New List(Of Double)
        If Clip Is Nothing Then Return Result

        Dim Lane As Rectangle = LaneBounds
        Dim Left As Integer = CInt(Math.Max(ToPixel(Clip.Start), Lane.Left))
        Dim Right As Integer = CInt(Math.Min(ToPixel(Clip.Finish), Lane.Right))
        For Each Cell In StripCells(Clip, Left, Right, BandHeight)
            Result.Add(Cell.SourceTime)
        Next

        Return Result

    End Function

    Private Sub DrawStrip(ByVal G As Graphics, ByVal Clip As ClipVideo, ByVal Rect As Rectangle, ByVal Top As Integer, ByVal Bottom As Integer)

        Dim Height As Integer = Bottom - Top
        If Height < 4 Then Exit Sub

        Dim Lane As Rectangle = LaneBounds
        Dim Left As Integer = Math.Max(Rect.Left + 1, Lane.Left)
        Dim Right As Integer = Math.Min(Rect.Right - 1, Lane.Right)
        If Right <= Left Then Exit Sub

        ' Must match the width StripCells uses for PerFrame, or tiles and cells drift apart.
        ' Aspect is held to 0.2 to 5 and the width to at least 8 px: height 44 at aspect 1.78
        ' gives 78 px.
        Dim Width As Integer = Math.Max(8, CInt(Height * Math.Max(0.2, Math.Min(5.0R, Clip.Aspect))))
        Dim State As GraphicsState = G.Save()
        Dim Mode As InterpolationMode = G.InterpolationMode
        G.InterpolationMode = InterpolationMode.Bilinear
        Using Fallback As New SolidBrush(Shade(Clip.Fill, -40)),
                Joint As New Pen(Color.FromArgb(90, 0, 0, 0))
            For Each Cell In StripCells(Clip, Left, Right, Height)

                Dim CellLeft As Integer = CInt(Math.Max(Left, Math.Floor(Cell.Start)))
                Dim CellRight As Integer = CInt(Math.Min(Right, Math.Ceiling(Cell.Finish)))
                If CellRight <= CellLeft Then Continue For

                Dim Spot As Rectangle = Rectangle.FromLTRB(CellLeft, Top, CellRight, Bottom)
                Dim Picture As Image = Nothing
                If _Frames IsNot Nothing Then

                    ' A thumbnail that fails to load is drawn as the plain fallback fill, like one
                    ' not ready yet.
                    Try
                        Picture = _Frames.FrameAt(Clip, Cell.SourceTime, Height)
                    Catch
                        Picture = Nothing
                    End Try

                End If
                ' The clip trims the tiles, which start at the cell's left and may overrun its
                ' right.
                G.SetClip(Spot)
                G.InterpolationMode = InterpolationMode.Bilinear
                If Picture Is Nothing Then
                    G.FillRectangle(Fallback, Spot)
                Else

                    Try
                        Dim X As Integer = CInt(Math.Max(Math.Floor(Cell.Start), Rect.Left)) 'Tile the thumbnail across the cell's width
                        Do While X < CellRight
                            G.DrawImage(Picture, New Rectangle(X, Top, Width, Height))
                            X += Width
                        Loop
                    Catch
                        G.FillRectangle(Fallback, Spot)
                    End Try

                End If
                G.DrawLine(Joint, CellLeft, Top, CellLeft, Bottom)
                ' Restore pops the saved state off the Graphics, so a new one is saved for the
                ' next cell.
                G.Restore(State) 'Puts the clip back as well as the graphics state
                State = G.Save()

            Next
        End Using
        G.InterpolationMode = Mode
        G.Restore(State)

    End Sub

    ''' <summary>
    ''' The cells the filmstrip is drawn from, with the pixels each spans and the
    ''' source time it shows.  A cell covers a power of two of source time, at
    ''' least what one thumbnail's width takes.  At most 4001 cells come of
    ''' one view.
    ''' </summary>
    Private Iterator Function StripCells(ByVal Clip As ClipVideo, ByVal Left As Integer, ByVal Right As Integer, ByVal Height As Integer) As IEnumerable(Of (Start As Double, Finish As Double, SourceTime As Double))

        Dim Lane As Rectangle = LaneBounds
        If Right <= Left OrElse Height < 4 Then Exit Function
        ' Both values divide below; with either at zero or less no cells are given.
        If View.Span <= 0.0R OrElse Clip.Speed <= 0.0R Then Exit Function

        ' Source time one thumbnail covers: its width in pixels, times timeline seconds per pixel,
        ' times speed. E.g. 78 px, a 10 s span over 1000 px and speed 1 give 0.78.
        Dim PerFrame As Double = Math.Max(8, CInt(Height * Math.Max(0.2, Math.Min(5.0R, Clip.Aspect)))) * (View.Span / Math.Max(1, Lane.Width)) * Clip.Speed
        ' Rounding up to a power of two (0.78 becomes 1.0) lines cells up on fixed source times,
        ' so a cell keeps its picture while the view scrolls. The floor of 1e-7 keeps Log away
        ' from zero.
        Dim Finest As Double = Math.Pow(2, Math.Ceiling(Math.Log(Math.Max(PerFrame, 0.0000001R), 2))) 'A power of two
        Finest = Math.Max(FinestStep, Math.Min(CoarsestStep, Finest)) 'Bounded at the zoom in and the zoom out
        Dim TimelineEnd As Double = Clip.SourceStart + Clip.Length * Clip.Speed
        Dim SourceLeft As Double = Clip.SourceStart + (FromPixel(Left) - Clip.Start) * Clip.Speed
        Dim SourceRight As Double = Clip.SourceStart + (FromPixel(Right) - Clip.Start) * Clip.Speed
        Dim StepAt As Long = CLng(Math.Floor(SourceLeft / Finest))
        Dim Last As Long = CLng(Math.Floor(Math.Min(SourceRight, TimelineEnd) / Finest))
        ' Caps one view at 4001 cells however far it is zoomed out.
        If Last - StepAt > 4000 Then Last = StepAt + 4000
        Do While StepAt <= Last

            Dim FromSource As Double = StepAt * Finest
            Dim PastSource As Double = (StepAt + 1) * Finest
            Dim FromTime As Double = Clip.Start + (FromSource - Clip.SourceStart) / Clip.Speed
            Dim PastTime As Double = Clip.Start + (PastSource - Clip.SourceStart) / Clip.Speed
            ' The first cell may start before the clip's source start, so its time is raised to
            ' that start.
            Yield (ToPixel(FromTime), ToPixel(PastTime), Math.Max(FromSource, Clip.SourceStart))
            StepAt += 1

        Loop

    End Function

End Class
