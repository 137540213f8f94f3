' Draws torrent marks with GDI+ at any requested size and caches each one under a kind-plus-size
' key, so later calls for the same key return the same Image instance. Each mark is drawn through
' Held, which runs the drawing function only when the key is missing, on a square canvas from
' Canvas that Smooth sets to antialiased drawing. Overlaid and OverlaidMagnet make a fresh copy of
' a caller's image and stamp a cached badge, sized from that image's height, into its lower right
' corner. DownArrow and Rounded supply the shapes shared by several marks.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The marks for torrents, drawn in code rather than loaded from asset files:
''' a .torrent file, a magnet, and corner badges laid over other images.
''' </summary>
Public NotInheritable Class TorrentFaces

    ''' <summary>
    ''' Every mark drawn, kept for the life of the process. A mark that failed
    ''' to draw is kept as Nothing.
    ''' </summary>
    Private Shared ReadOnly Kept As New Dictionary(Of String, Image)

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "the marks"

    ''' <summary>
    ''' Looks up the key under the lock but draws outside it, so a slow drawing does not block other
    ''' lookups. It then checks again under the lock: if another thread stored the key in the
    ''' meantime, the new drawing is disposed and the stored one is returned, so each key keeps
    ''' exactly one image.
    ''' </summary>
    Private Shared Function Held(ByVal Key As String, ByVal Make As Func(Of Image)) As Image
        SyncLock Kept
            Dim Had As Image = Nothing
            If Kept.TryGetValue(Key, Had) Then Return Had
        End SyncLock
        Dim Drawn As Image = Nothing
        ' An exception from Make becomes Nothing, and callers such as Corner check for that value.
        Try
            Drawn = Make()
        Catch ex As Exception
            Drawn = Nothing
        End Try
        SyncLock Kept
            Dim Took As Image = Nothing
            If Kept.TryGetValue(Key, Took) Then
                If Drawn IsNot Nothing Then Drawn.Dispose()
                Return Took
            End If
            ' Nothing is stored as well, so a key whose drawing threw is never drawn again and
            ' always returns Nothing afterwards.
            Kept(Key) = Drawn
            Return Drawn
        End SyncLock
    End Function

    ''' <summary>
    ''' Sides below 8 are raised to 8, so the bitmap can be larger than the requested Side. For that
    ''' reason each drawing reads S from Face.Width, not from Side. For example, Side 4 is cached
    ''' under "|4" but drawn 8 by 8.
    ''' </summary>
    Private Shared Function Canvas(ByVal Side As Integer) As Bitmap
        Dim S As Integer = Math.Max(8, Side)
        Return New Bitmap(S, S, PixelFormat.Format32bppArgb)
    End Function
    Private Shared Sub Smooth(ByVal Ink As Graphics)
        Ink.SmoothingMode = SmoothingMode.AntiAlias
        Ink.InterpolationMode = InterpolationMode.HighQualityBicubic
        Ink.PixelOffsetMode = PixelOffsetMode.HighQuality
    End Sub
    ''' <summary>
    ''' A down arrow inside Box: a shaft, a head of two strokes and a base bar,
    ''' drawn with round caps and joins.
    ''' </summary>
    Private Shared Sub DownArrow(ByVal Ink As Graphics, ByVal Box As RectangleF, ByVal Thick As Single, ByVal Ink_ As Color)
        ' Reach is 30% of the box width. The head's apex sits Thick*1.8 above the bottom, which
        ' leaves a gap above the base bar, and the bar spans 2.4*Reach. For example, with width 10
        ' and Thick 2: Reach is 3, the apex is at Bottom-3.6, the strokes start at Bottom-6.6 and
        ' the bar runs from X-3.6 to X+3.6.
        Dim X As Single = Box.X + Box.Width / 2.0F
        Dim Top As Single = Box.Y
        Dim Bottom As Single = Box.Bottom
        Dim Reach As Single = Box.Width * 0.3F
        Using Pen As New Pen(Ink_, Thick) With {.StartCap = LineCap.Round,
                                                .EndCap = LineCap.Round,
                                                .LineJoin = LineJoin.Round}
            ' The shaft ends exactly at the apex, so it meets both head strokes there.
            Ink.DrawLine(Pen, X, Top, X, Bottom - Thick * 1.8F)
            Ink.DrawLine(Pen, X - Reach, Bottom - Thick * 1.8F - Reach, X, Bottom - Thick * 1.8F)
            Ink.DrawLine(Pen, X + Reach, Bottom - Thick * 1.8F - Reach, X, Bottom - Thick * 1.8F)
            Ink.DrawLine(Pen, X - Reach * 1.2F, Bottom, X + Reach * 1.2F, Bottom)
        End Using
    End Sub
    ''' <summary>
    ''' The .torrent file: a rounded blue page with a white down arrow.
    ''' </summary>
    Public Shared Function TorrentFile(ByVal Side As Integer) As Image
        Return TorrentFaces.Held("torrent|" & Side.ToString,
                    Function() As Image
                        Dim Face As Bitmap = TorrentFaces.Canvas(Side)
                        Using Ink As Graphics = Graphics.FromImage(Face)
                            TorrentFaces.Smooth(Ink)
                            Dim S As Single = Face.Width
                            ' The page is 72% of the canvas wide and 88% tall, with 14% margins
                            ' left and right and 6% top and bottom. At S=32 that is a box at
                            ' (4.48, 1.92) measuring 23.04 by 28.16.
                            Dim Box As New RectangleF(S * 0.14F, S * 0.06F, S * 0.72F, S * 0.88F)
                            Using Page As GraphicsPath = TorrentFaces.Rounded(Box, S * 0.12F)
                                ' A gradient angle of 90 runs top to bottom, so the lighter blue
                                ' is at the top.
                                Using Fill As New LinearGradientBrush(Box, Color.FromArgb(52, 152, 219), Color.FromArgb(24, 90, 160), 90.0F)
                                    Ink.FillPath(Fill, Page)
                                End Using
                                Using Edge As New Pen(Color.FromArgb(20, 70, 130), Math.Max(1.0F, S / 40.0F))
                                    Ink.DrawPath(Edge, Page)
                                End Using
                            End Using
                            ' The arrow box is centred horizontally (0.32 + 0.36/2 = 0.5). Its
                            ' stroke is at least 1.5 wide and grows as S/11, about 2.9 at S=32.
                            TorrentFaces.DownArrow(Ink, New RectangleF(S * 0.32F, S * 0.24F, S * 0.36F, S * 0.5F), Math.Max(1.5F, S / 11.0F), Color.White)
                        End Using
                        Return Face
                    End Function)
    End Function

    ''' <summary>
    ''' Draws a U-shaped band with a pen Thick wide: two legs from Lifted down to Bend, joined by a
    ''' half circle below, with light pole tips above Lifted.
    ''' </summary>
    Public Shared Function Magnet(ByVal Side As Integer) As Image
        Return TorrentFaces.Held("magnet|" & Side.ToString,
                    Function() As Image
                        Dim Face As Bitmap = TorrentFaces.Canvas(Side)
                        Using Ink As Graphics = Graphics.FromImage(Face)
                            TorrentFaces.Smooth(Ink)
                            Dim S As Single = Face.Width
                            Dim Thick As Single = S * 0.24F
                            Dim Left As Single = S * 0.26F
                            Dim Right As Single = S * 0.74F
                            Dim Bend As Single = S * 0.5F
                            Dim Lifted As Single = S * 0.34F
                            ' The red band, open at the top.
                            Using Band As New Pen(Color.FromArgb(206, 52, 52), Thick) With {.StartCap = LineCap.Flat, .EndCap = LineCap.Flat}
                                Ink.DrawLine(Band, Left, Lifted, Left, Bend)
                                Ink.DrawLine(Band, Right, Lifted, Right, Bend)
                                ' The arc's square has a side of Right-Left (0.48S) and is centred
                                ' on (0.5S, Bend). Angles run clockwise from the x-axis, so a
                                ' sweep from 0 to 180 passes through the bottom and draws the
                                ' lower half joining the two legs.
                                Ink.DrawArc(Band, Left, Bend - (Right - Left) / 2.0F, Right - Left, Right - Left, 0.0F, 180.0F)
                            End Using
                            ' The two light pole tips above the band.
                            Using Tip As New Pen(Color.FromArgb(225, 228, 232), Thick) With {.StartCap = LineCap.Flat, .EndCap = LineCap.Flat}
                                ' Flat caps make the tips butt against the band without
                                ' overlapping it.
                                Ink.DrawLine(Tip, Left, S * 0.1F, Left, Lifted)
                                Ink.DrawLine(Tip, Right, S * 0.1F, Right, Lifted)
                            End Using
                            ' An outline around both pole tips.
                            Using Edge As New Pen(Color.FromArgb(110, 30, 30), Math.Max(1.0F, S / 48.0F))
                                ' Each outline traces one tip exactly. Thick and Lifted-0.1S are
                                ' both 0.24 of S, so each tip is a square.
                                Ink.DrawRectangle(Edge, Left - Thick / 2.0F, S * 0.1F, Thick, Lifted - S * 0.1F)
                                Ink.DrawRectangle(Edge, Right - Thick / 2.0F, S * 0.1F, Thick, Lifted - S * 0.1F)
                            End Using
                        End Using
                        Return Face
                    End Function)
    End Function

    ''' <summary>
    ''' The corner badge for a downloaded file: a blue disk with a white rim and
    ''' a white down arrow.
    ''' </summary>
    Private Shared Function Badge(ByVal Side As Integer) As Image
        Return TorrentFaces.Held("badge|" & Side.ToString,
                    Function() As Image
                        Dim Face As Bitmap = TorrentFaces.Canvas(Side)
                        Using Ink As Graphics = Graphics.FromImage(Face)
                            TorrentFaces.Smooth(Ink)
                            Dim S As Single = Face.Width
                            ' Round is inset by half the rim width because the pen is centred on
                            ' the ellipse; the inset keeps the white rim inside the bitmap. At
                            ' S=16, Thick is about 1.14 and the ellipse spans 0.57 to 15.43.
                            Dim Thick As Single = Math.Max(1.0F, S / 14.0F)
                            Dim Round As New RectangleF(Thick / 2.0F, Thick / 2.0F, S - Thick, S - Thick)
                            Using Disk As New SolidBrush(Color.FromArgb(30, 120, 210))
                                Ink.FillEllipse(Disk, Round)
                            End Using
                            Using Rim As New Pen(Color.White, Thick)
                                Ink.DrawEllipse(Rim, Round)
                            End Using
                            TorrentFaces.DownArrow(Ink, New RectangleF(S * 0.3F, S * 0.2F, S * 0.4F, S * 0.58F), Math.Max(1.2F, S / 9.0F), Color.White)
                        End Using
                        Return Face
                    End Function)
    End Function
    ''' <summary>
    ''' The corner badge for a magnet link: a red horseshoe shape with a white
    ''' outline, its upper part lightened and a dark edge drawn around it.
    ''' </summary>
    Private Shared Function MagnetBadge(ByVal Side As Integer) As Image
        Return TorrentFaces.Held("magnetbadge|" & Side.ToString,
                    Function() As Image
                        Dim Face As Bitmap = TorrentFaces.Canvas(Side)
                        Using Ink As Graphics = Graphics.FromImage(Face)
                            TorrentFaces.Smooth(Ink)
                            Dim S As Single = Face.Width
                            ' Offset leaves room for the outline pen, which is 2*Thick wide and
                            ' centred on the path, so it reaches Thick beyond the shape. Body is
                            ' the horseshoe's outer width, Fold each arm's width, and Foot the
                            ' inner gap (0.28 of Body). At S=18: Thick 2, Offset 2.5, Body 13,
                            ' Fold 4.68, Shoulder 9, Foot 3.64.
                            Dim Thick As Single = Math.Max(1.0F, S / 9.0F)
                            Dim Offset As Single = Thick + 0.5F
                            Dim Body As Single = S - Offset * 2.0F
                            Dim Fold As Single = Body * 0.36F
                            Dim Top As Single = Offset
                            Dim Shoulder As Single = Top + Body / 2.0F
                            Dim Foot As Single = Body - Fold * 2.0F
                            Using Page As New GraphicsPath
                                ' The path goes down the outer right edge and around the outer
                                ' lower half circle from right to left. It then goes up the left
                                ' side and across the left arm's top, down its inner edge, and
                                ' around the inner arc from left to right (the negative sweep
                                ' passes through the bottom). Finally it goes up the inner right
                                ' edge, and CloseFigure runs across the right arm's top back to
                                ' the start.
                                Page.AddLine(Offset + Body, Top, Offset + Body, Shoulder)
                                Page.AddArc(New RectangleF(Offset, Top, Body, Body), 0.0F, 180.0F)
                                Page.AddLine(Offset, Shoulder, Offset, Top)
                                Page.AddLine(Offset, Top, Offset + Fold, Top)
                                Page.AddLine(Offset + Fold, Top, Offset + Fold, Shoulder)
                                Page.AddArc(New RectangleF(Offset + Fold, Shoulder - Foot / 2.0F, Foot, Foot), 180.0F, -180.0F)
                                Page.AddLine(Offset + Body - Fold, Shoulder, Offset + Body - Fold, Top)
                                Page.CloseFigure()
                                ' The wide outline is drawn before the fill, so the fill covers
                                ' its inner half and leaves a white border about Thick wide.
                                Using Outline As New Pen(Color.White, Thick * 2.0F) With {.LineJoin = LineJoin.Round}
                                    Ink.DrawPath(Outline, Page)
                                End Using
                                Using Paper As New SolidBrush(Color.FromArgb(206, 52, 52))
                                    Ink.FillPath(Paper, Page)
                                End Using
                                ' The clip limits the lighter fill to the top 30% of Body, the arm
                                ' tips. At S=18 it covers y from 0 to 6.4.
                                Ink.SetClip(New RectangleF(0.0F, 0.0F, S, Top + Body * 0.3F))
                                Using Text As New SolidBrush(Color.FromArgb(222, 226, 231))
                                    Ink.FillPath(Text, Page)
                                End Using
                                ' The clip is reset so the dark edge goes around the whole shape.
                                Ink.ResetClip()
                                Using Edge As New Pen(Color.FromArgb(110, 30, 30), Math.Max(0.75F, S / 40.0F)) With {.LineJoin = LineJoin.Round}
                                    Ink.DrawPath(Edge, Page)
                                End Using
                            End Using
                        End Using
                        Return Face
                    End Function)
    End Function
    ''' <summary>
    ''' Under with the download badge in its lower right corner.
    ''' </summary>
    Public Shared Function Overlaid(ByVal Under As Image) As Image
        ' The badge side is 0.52 of the image's height.
        Return TorrentFaces.Corner(Under, AddressOf Badge, 0.52F)
    End Function

    ''' <summary>
    ''' Under with the magnet badge in its lower right corner.
    ''' </summary>
    Public Shared Function OverlaidMagnet(ByVal Under As Image) As Image
        ' The magnet badge is a little larger, 0.58 of the height.
        Return TorrentFaces.Corner(Under, AddressOf MagnetBadge, 0.58F)
    End Function

    ''' <summary>
    ''' A copy of Under with the mark drawn by Plate laid over its lower right
    ''' corner, the mark's side Fraction of Under's height and at least 9.
    ''' </summary>
    Private Shared Function Corner(ByVal Under As Image, ByVal Plate As Func(Of Integer, Image), ByVal Fraction As Single) As Image
        ' The result is a new bitmap on each call and is not cached; Under is only read.
        If Under Is Nothing Then Return Nothing
        Dim Face As New Bitmap(Under.Width, Under.Height, PixelFormat.Format32bppArgb)
        ' An exception while drawing is swallowed, and Face is still returned with whatever had
        ' been drawn.
        Try
            Using Ink As Graphics = Graphics.FromImage(Face)
                TorrentFaces.Smooth(Ink)
                Ink.DrawImage(Under, 0, 0, Under.Width, Under.Height)
                ' For example, with Under 32 high and Fraction 0.52, CInt(16.64) gives 17, so the
                ' badge is drawn at (Width-17, Height-17). With a height of 16, CInt(8.32) gives
                ' 8, which is raised to 9.
                Dim Side As Integer = Math.Max(9, CInt(Under.Height * Fraction))
                Dim Mark As Image = Plate(Side)
                ' Mark is Nothing when the badge failed to draw; the copy is then returned without
                ' a badge.
                If Mark IsNot Nothing Then Ink.DrawImage(Mark, Under.Width - Side, Under.Height - Side, Side, Side)
            End Using
        Catch ex As Exception
        End Try
        Return Face
    End Function

    ''' <summary>
    ''' A rectangle with rounded corners of the given radius.
    ''' </summary>
    Private Shared Function Rounded(ByVal Box As RectangleF, ByVal Radius As Single) As GraphicsPath
        ' Four quarter arcs of diameter 2*Radius go clockwise from the top left corner. AddArc
        ' joins each arc to the previous one with a straight edge, and CloseFigure closes the last
        ' edge. The caller owns and disposes the returned path.
        Dim Diameter As Single = Radius * 2.0F
        Dim Shape As New GraphicsPath
        Shape.AddArc(Box.X, Box.Y, Diameter, Diameter, 180.0F, 90.0F)
        Shape.AddArc(Box.Right - Diameter, Box.Y, Diameter, Diameter, 270.0F, 90.0F)
        Shape.AddArc(Box.Right - Diameter, Box.Bottom - Diameter, Diameter, Diameter, 0.0F, 90.0F)
        Shape.AddArc(Box.X, Box.Bottom - Diameter, Diameter, Diameter, 90.0F, 90.0F)
        Shape.CloseFigure()
        Return Shape
    End Function

#End Region

End Class
