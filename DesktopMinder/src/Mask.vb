Imports System.Drawing.Drawing2D

''' <summary>A brush's cover - one byte per pixel of the area it reaches: 255 is fully covered, 0 untouched, the values between a part-covered edge. A mask is plain data so that selection, cutouts, flood fill and the eraser are all one shape of thing.</summary>
Public NotInheritable Class Mask

    ''' <summary>The mask's width, in pixels.</summary>
    Public ReadOnly Width As Integer

    ''' <summary>The mask's height, in pixels.</summary>
    Public ReadOnly Height As Integer

    'The cover's bytes, one per pixel, rows running top to bottom and across to the right
    Private ReadOnly Cover As Byte()

    ''' <summary>The cover reaching full - a pixel the mask takes entirely.</summary>
    Public Const Full As Byte = 255

    ''' <summary>
    ''' The line between taken and not: a cover of 128 or more counts as chosen everywhere.
    ''' </summary>
    Private Const Half As Byte = 128

    ''' <summary>Starts a new mask of the given width and height, empty to begin with.</summary>
    Public Sub New(Width As Integer, Height As Integer)
        Me.Width = Math.Max(0, Width)
        Me.Height = Math.Max(0, Height)
        ' A zero width or height gives an empty array. The clamps above keep a negative size from
        ' reaching ReDim.
        ReDim Cover(Me.Width * Me.Height - 1)
    End Sub

    ''' <summary>
    ''' Keeps the array given, without copying; Copy hands it a clone.
    ''' </summary>
    Private Sub New(Width As Integer, Height As Integer, Cover As Byte())
        Me.Width = Width
        Me.Height = Height
        Me.Cover = Cover
    End Sub

    ''' <summary>The cover at a point - zero anywhere off the mask too.</summary>
    Default Public ReadOnly Property Item(X As Integer, Y As Integer) As Byte
        Get
            ' Off the mask reads as zero, so Contains and Outline take the area beyond as not
            ' chosen.
            If X < 0 OrElse Y < 0 OrElse X >= Width OrElse Y >= Height Then Return 0
            Return Cover(Y * Width + X)
        End Get
    End Property

    ''' <summary>The cover at a byte of the row-by-row bytes, for the places that walk the buffer direct.</summary>
    Public ReadOnly Property At(Index As Integer) As Byte
        Get
            ' Unlike Item, this has no bounds check: Index must lie from 0 to Width times Height
            ' less one.
            Return Cover(Index)
        End Get
    End Property

    ''' <summary>True where the mask takes the point.</summary>
    Public Function Contains(Where As Point) As Boolean
        Return Me(Where.X, Where.Y) >= Half
    End Function

    ''' <summary>True when the picture is the same size as the mask.</summary>
    Public Function Fits(Picture As Image) As Boolean
        Return Picture IsNot Nothing AndAlso Picture.Width = Width AndAlso Picture.Height = Height
    End Function

    ''' <summary>A copy of the mask.</summary>
    Public Function Copy() As Mask
        Return New Mask(Width, Height, CType(Cover.Clone(), Byte()))
    End Function

    ''' <summary>How many pixels the mask takes.</summary>
    Public Function Count() As Integer
        Dim Total As Integer = 0
        For Each Value In Cover
            If Value >= Half Then Total += 1
        Next
        Return Total
    End Function

    ''' <summary>True when the mask takes anything at all.</summary>
    Public Function Any() As Boolean
        For Each Value In Cover
            If Value >= Half Then Return True
        Next
        Return False
    End Function

    ''' <summary>The small box holding everything the mask takes - an empty box when it takes nothing.</summary>
    Public Function Bounds() As Rectangle
        Dim Left = Width
        Dim Top = Height
        Dim Right = -1
        Dim Bottom = -1
        For Y = 0 To Height - 1
            Dim RowAt = Y * Width
            For X = 0 To Width - 1
                If Cover(RowAt + X) >= Half Then
                    If X < Left Then Left = X
                    If X > Right Then Right = X
                    If Y < Top Then Top = Y
                    Bottom = Y
                End If
            Next
        Next
        ' Right below 0 means nothing was taken. Otherwise right and bottom go one past, as
        ' FromLTRB takes them exclusive: columns 3 to 5 give a width of 3.
        Return If(Right < 0, Rectangle.Empty, Rectangle.FromLTRB(Left, Top, Right + 1, Bottom + 1))
    End Function

    ''' <summary>A mask taking every pixel of the area - the mask that comes with the drop of a picture.</summary>
    Public Shared Function Everything(Width As Integer, Height As Integer) As Mask
        Dim Made As New Mask(Width, Height)
        For I = 0 To Made.Cover.Length - 1 : Made.Cover(I) = Full : Next
        Return Made
    End Function

    ''' <summary>A mask taking the box's part of the area.</summary>
    Public Shared Function Box(Width As Integer, Height As Integer, Area As Rectangle) As Mask
        Dim Made As New Mask(Width, Height)
        ' No overlap gives an empty box, and nothing is filled.
        Dim Inside = Rectangle.Intersect(Area, New Rectangle(0, 0, Width, Height))
        For Y = Inside.Top To Inside.Bottom - 1
            For X = Inside.Left To Inside.Right - 1 : Made.Cover(Y * Width + X) = Full : Next
        Next
        Return Made
    End Function

    ''' <summary>A mask taking the shape's part of the area - a pixel taken when its centre lies inside the polygon.</summary>
    Public Shared Function Outlined(Width As Integer, Height As Integer, Outline As IList(Of PointF)) As Mask
        Dim Made As New Mask(Width, Height)
        If Outline Is Nothing OrElse Outline.Count < 3 Then Return Made
        Dim Crossings As New List(Of Double)
        For Y = 0 To Height - 1
            Dim Line = Y + 0.5
            Crossings.Clear()
            For I = 0 To Outline.Count - 1
                Dim P = Outline(I)
                Dim Q = Outline((I + 1) Mod Outline.Count)
                ' The half-open test counts a vertex on the scan line once, not twice, and skips
                ' level edges, so Q.Y - P.Y below is never zero.
                If (P.Y <= Line AndAlso Q.Y > Line) OrElse (Q.Y <= Line AndAlso P.Y > Line) Then
                    Crossings.Add(P.X + (Line - P.Y) / (Q.Y - P.Y) * (Q.X - P.X))
                End If
            Next
            Crossings.Sort()
            ' Crossings are paired in sorted order: inside from the first to the second, outside
            ' to the third, and so on. Where an outline overlaps itself, the overlap is left out.
            For I = 0 To Crossings.Count - 2 Step 2
                ' The first pixel whose centre lies at or past the crossing: 2.3 gives 2 (centre
                ' 2.5), 2.7 gives 3. ToX finds the last centre at or before the far crossing: 7.4
                ' gives 6.
                Dim FromX = Math.Max(0, CInt(Math.Ceiling(Crossings(I) - 0.5)))
                Dim ToX = Math.Min(Width - 1, CInt(Math.Floor(Crossings(I + 1) - 0.5)))
                For X = FromX To ToX : Made.Cover(Y * Width + X) = Full : Next
            Next
        Next
        Return Made
    End Function

    ''' <summary>Touches the mask with a brush round on a point - covering it when Adding, clearing it when not.</summary>
    Public Sub Dab(Center As PointF, Radius As Single, Adding As Boolean)
        ' Even a zero or negative radius reaches pixel centres within half a pixel.
        Dim Reach = Math.Max(0.5F, Radius)
        Dim FromX = Math.Max(0, CInt(Math.Floor(Center.X - Reach)))
        Dim ToX = Math.Min(Width - 1, CInt(Math.Ceiling(Center.X + Reach)))
        Dim FromY = Math.Max(0, CInt(Math.Floor(Center.Y - Reach)))
        ' Far off the mask, From passes To and the loops do not run.
        Dim ToY = Math.Min(Height - 1, CInt(Math.Ceiling(Center.Y + Reach)))
        Dim ReachSquared = Reach * Reach
        'The new cover every pixel of the dab comes to
        Dim New_ = If(Adding, Full, CByte(0))
        For Y = FromY To ToY
            Dim DeltaY = Y + 0.5F - Center.Y
            For X = FromX To ToX
                Dim DeltaX = X + 0.5F - Center.X
                ' Cover goes straight to full or zero, so a dab leaves no part-covered edge.
                If DeltaX * DeltaX + DeltaY * DeltaY <= ReachSquared Then Cover(Y * Width + X) = New_
            Next
        Next
        'The point itself always dabs, so a click always touches the pixel beneath it
        Dim PixelX = CInt(Math.Floor(Center.X))
        Dim PixelY = CInt(Math.Floor(Center.Y))
        If PixelX >= 0 AndAlso PixelY >= 0 AndAlso PixelX < Width AndAlso PixelY < Height Then Cover(PixelY * Width + PixelX) = New_
    End Sub

    ''' <summary>A mask taking the picture's part matching the colour - within a tolerance of the colour. The values are the flat picture's, one whole number a pixel, alpha in the top byte.</summary>
    Public Shared Function Similar(Values As Integer(), Width As Integer, Height As Integer, Target As Integer, Tolerance As Double) As Mask
        Dim Made As New Mask(Width, Height)
        Dim Reach = Pixels.Reach(Tolerance)
        ' Values must hold Width times Height pixels in the mask's row order, each index naming
        ' the same pixel in both.
        For I = 0 To Values.Length - 1
            If Pixels.Near(Values(I), Target, Reach) Then Made.Cover(I) = Full
        Next
        Return Made
    End Function

    ''' <summary>A mask taking the part of the picture joined to the point by parts of a like colour - spread four ways, a wave outward, until the parts run beyond the tolerance round the seed's colour.</summary>
    Public Shared Function Patch(Values As Integer(), Width As Integer, Height As Integer, Seed As Point, Tolerance As Double) As Mask
        Dim Made As New Mask(Width, Height)
        ' A seed off the picture gives an empty mask.
        If Seed.X < 0 OrElse Seed.Y < 0 OrElse Seed.X >= Width OrElse Seed.Y >= Height Then Return Made
        Dim Reach = Pixels.Reach(Tolerance)
        ' Every pixel is measured against the seed's colour, not its neighbour's, so the patch
        ' cannot creep along a slow gradient beyond the tolerance.
        Dim Target = Values(Seed.Y * Width + Seed.X)
        Dim Waiting As New Queue(Of Integer)
        Dim First = Seed.Y * Width + Seed.X
        ' Marked before it is queued, and Visit reads a zero cover as not yet seen, so no pixel is
        ' queued twice.
        Made.Cover(First) = Full
        Waiting.Enqueue(First)
        While Waiting.Count > 0
            Dim Index = Waiting.Dequeue()
            ' Left and right steps are checked on X so the spread never wraps from one row's end
            ' to the next row's start. Up and down are checked on the index against the first and
            ' last rows.
            Dim X = Index Mod Width
            If X > 0 Then Visit(Made, Values, Index - 1, Target, Reach, Waiting)
            If X < Width - 1 Then Visit(Made, Values, Index + 1, Target, Reach, Waiting)
            If Index >= Width Then Visit(Made, Values, Index - Width, Target, Reach, Waiting)
            If Index < Values.Length - Width Then Visit(Made, Values, Index + Width, Target, Reach, Waiting)
        End While
        Return Made
    End Function

    Private Shared Sub Visit(Made As Mask, Values As Integer(), Index As Integer, Target As Integer, Reach As Integer, Waiting As Queue(Of Integer))
        If Made.Cover(Index) = 0 AndAlso Pixels.Near(Values(Index), Target, Reach) Then
            Made.Cover(Index) = Full
            Waiting.Enqueue(Index)
        End If
    End Sub

    ''' <summary>How a new mask is joined to the one already chosen.</summary>
    Public Enum Joining
        ''' <summary>The new mask stands in for the old.</summary>
        Replacing = 0
        ''' <summary>The new mask is added to the old, whichever part is greater kept.</summary>
        Adding = 1
        ''' <summary>The new mask is taken from the old.</summary>
        Taking = 2
        ''' <summary>Only the part the new mask shares with the old is kept.</summary>
        Intersecting = 3
    End Enum

    ''' <summary>Joins a new mask to the one already chosen - replacing it, adding to it, taking from it, or keeping only what both share. When nothing was chosen or the sizes differ, taking and intersecting give nothing and the other joins give the new mask.</summary>
    Public Shared Function Joined(Was As Mask, Fresh As Mask, How As Joining) As Mask
        ' With no new mask the old one is returned as it is, whatever the join.
        If Fresh Is Nothing Then Return Was
        ' The mask returned here and below is Fresh itself, not a copy.
        If Was Is Nothing OrElse Was.Width <> Fresh.Width OrElse Was.Height <> Fresh.Height Then Return If(How = Joining.Taking OrElse How = Joining.Intersecting, Nothing, Fresh)
        If How = Joining.Replacing Then Return Fresh
        ' Worked on a copy so Was stays as it was.
        Dim Made = Was.Copy()
        For I = 0 To Made.Cover.Length - 1
            Select Case How
                Case Joining.Adding : Made.Cover(I) = Math.Max(Made.Cover(I), Fresh.Cover(I))
                Case Joining.Intersecting : Made.Cover(I) = Math.Min(Made.Cover(I), Fresh.Cover(I))
                ' The Taking case. It is reckoned in Integer so a negative difference cannot
                ' overflow a Byte, then held at 0: 200 less 50 is 150, 200 less 255 is 0.
                Case Else : Made.Cover(I) = CByte(Math.Max(0, CInt(Made.Cover(I)) - Fresh.Cover(I)))
            End Select
        Next
        Return Made
    End Function

    ''' <summary>A copy of the mask the other way about - the pixels it keeps swapped for the pixels it leaves.</summary>
    Public Function Inverted() As Mask
        Dim Made As New Mask(Width, Height)
        For I = 0 To Cover.Length - 1
            ' Part cover turns too: 200 becomes 55, and 128 (taken) becomes 127 (not).
            Made.Cover(I) = CByte(255 - Cover(I))
        Next
        Return Made
    End Function

    ''' <summary>The part of the mask meeting the given area.</summary>
    Public Function Cut(Area As Rectangle) As Mask
        ' An area off the mask gives a 0 by 0 mask. The result starts at the overlap's top left.
        Dim Inside = Rectangle.Intersect(Area, New Rectangle(0, 0, Width, Height))
        Dim Made As New Mask(Inside.Width, Inside.Height)
        For Y = 0 To Inside.Height - 1
            Array.Copy(Cover, (Inside.Top + Y) * Width + Inside.Left, Made.Cover, Y * Inside.Width, Inside.Width)
        Next
        Return Made
    End Function

    '*******************************************************************************************
    '*****************  Reshaping  *************************************************************
    '*******************************************************************************************

    ''' <summary>A coarser mask - a pixel for each block of the given size, taken when the mask takes any pixel of the block.</summary>
    Public Function Blocked(By As Integer) As Mask
        ' Returns this same mask, not a copy, so a later Dab on the result marks this one too.
        If By <= 1 Then Return Me
        ' Rounded up so a part block at the end still gets a pixel: width 10 by 4 gives 3, the
        ' last holding 2 columns.
        Dim WidthOf = (Width + By - 1) \ By
        Dim HeightOf = (Height + By - 1) \ By
        Dim Made As New Mask(WidthOf, HeightOf)
        For Y = 0 To Height - 1
            Dim RowAt = Y * Width
            Dim CoarseAt = (Y \ By) * WidthOf
            For X = 0 To Width - 1
                If Cover(RowAt + X) >= Half Then Made.Cover(CoarseAt + X \ By) = Full
            Next
        Next
        Return Made
    End Function

    ''' <summary>The mask laid across a new size - each new pixel taking the cover of the nearest pixel of the old.</summary>
    Public Function Scaled(NewWidth As Integer, NewHeight As Integer) As Mask
        Dim Made As New Mask(NewWidth, NewHeight)
        ' With nothing to sample, the new mask stays empty. A new size of zero never reaches the
        ' divide, as its loop does not run.
        If Width = 0 OrElse Height = 0 Then Return Made
        For Y = 0 To NewHeight - 1
            ' Sampled at the centre of each new pixel: height 4 to 2 takes old rows 1 and 3. The
            ' Min keeps rounding from stepping past the last row.
            Dim OwnY = Math.Min(Height - 1, CInt(Math.Floor((Y + 0.5) * Height / NewHeight)))
            For X = 0 To NewWidth - 1
                Dim OwnX = Math.Min(Width - 1, CInt(Math.Floor((X + 0.5) * Width / NewWidth)))
                Made.Cover(Y * NewWidth + X) = Cover(OwnY * Width + OwnX)
            Next
        Next
        Return Made
    End Function

    ''' <summary>The mask widened by about the given number of pixels, a pixel added to it when it lies within that reach of it.</summary>
    Public Function Grown(By As Integer) As Mask
        If By <= 0 Then Return Copy()
        ' Squared distances are set against By squared, so no root is taken. By 3 gives 9: a pixel
        ' 2 across and 2 down (8) is added, one 3 across and 1 down (10) is not.
        Dim Distance = Distances(Function(I) Cover(I) >= Half)
        Dim Reach = CDbl(By) * By
        Dim Made As New Mask(Width, Height)
        For I = 0 To Cover.Length - 1
            ' The result is hard-edged; the old mask's part cover is lost.
            Made.Cover(I) = If(Distance(I) <= Reach, Full, CByte(0))
        Next
        Return Made
    End Function

    ''' <summary>The mask shrunk by about the given number of pixels, a pixel kept only when it lies further than that from any pixel the mask does not take and from the edge of the area.</summary>
    Public Function Shrunk(By As Integer) As Mask
        If By <= 0 Then Return Copy()
        Dim Distance = Distances(Function(I) Cover(I) < Half)
        Dim Reach = CDbl(By) * By
        Dim Made As New Mask(Width, Height)
        For Y = 0 To Height - 1
            'The reach of the edges above and below, that the side edges are cut as they run past
            Dim Vertical = Math.Min(Y + 1, Height - Y)
            For X = 0 To Width - 1
                Dim Where = Y * Width + X
                'The distance to the edge of the area, counted as lying outside the mask
                Dim ToEdge = Math.Min(Vertical, Math.Min(X + 1, Width - X))
                ' ToEdge counts the pixel itself and is squared to match Distance. With By 2 the
                ' reach is 4: a pixel at X 1 has an edge depth of 4 and is dropped, one at X 2 has
                ' 9 and is kept.
                Dim Depth = Math.Min(Distance(Where), CDbl(ToEdge) * ToEdge)
                Made.Cover(Where) = If(Depth > Reach, Full, CByte(0))
            Next
        Next
        Return Made
    End Function

    ''' <summary>The mask softened by about the given number of pixels - three passes of a sliding average across and down, near to a smooth blur.</summary>
    Public Function Feathered(By As Integer) As Mask
        If By <= 0 Then Return Copy()
        Dim Work(Cover.Length - 1) As Double
        For I = 0 To Cover.Length - 1
            Work(I) = Cover(I)
        Next
        ' By 1 still gives a radius of 1, a window of 3. By 5 gives radius 2, a window of 5.
        Dim Radius = Math.Max(1, By \ 2)
        For Pass = 1 To 3
            Work = Averaged(Work, Radius, True)
            Work = Averaged(Work, Radius, False)
        Next
        Dim Made As New Mask(Width, Height)
        For I = 0 To Cover.Length - 1
            Made.Cover(I) = CByte(Math.Max(0, Math.Min(255, Math.Round(Work(I)))))
        Next
        Return Made
    End Function

    'The values averaged over the lines of the area, sliding averages so the time does not grow with the radius
    Private Function Averaged(Work As Double(), Radius As Integer, Across As Boolean) As Double()
        Dim Out(Work.Length - 1) As Double
        Dim Lines = If(Across, Height, Width)
        Dim Length = If(Across, Width, Height)
        ' Always divides by the whole window, even where it runs off the line, so the area beyond
        ' counts as zero and cover fades at the sides. A full row with radius 1 gives 170 at its
        ' first pixel.
        Dim Reach = CDbl(2 * Radius + 1)
        For Line = 0 To Lines - 1
            Dim Sum As Double = 0
            'The first reach, cut as the field starts
            For K = 0 To Math.Min(Radius, Length - 1)
                Sum += Work(IndexOf(Line, K, Across))
            Next
            For K = 0 To Length - 1
                ' Written before the window slides. At K it holds K - Radius to K + Radius; next,
                ' K + Radius + 1 comes in and K - Radius goes out.
                Out(IndexOf(Line, K, Across)) = Sum / Reach
                Dim ToAdd = K + Radius + 1
                Dim ToLeave = K - Radius
                If ToAdd < Length Then Sum += Work(IndexOf(Line, ToAdd, Across))
                If ToLeave >= 0 Then Sum -= Work(IndexOf(Line, ToLeave, Across))
            Next
        Next
        Return Out
    End Function

    Private Function IndexOf(Line As Integer, K As Integer, Across As Boolean) As Integer
        Return If(Across, Line * Width + K, K * Width + Line)
    End Function

    'The distance of every pixel to the nearest pixel that holds - a grid of the distance squared, sunk a row then a column by the parabolas of Felzenszwalb and Huttenlocher
    Private Function Distances(Holds As Func(Of Integer, Boolean)) As Double()
        Dim Made(Cover.Length - 1) As Double
        For I = 0 To Cover.Length - 1
            ' A far but finite value rather than infinity, so the differences taken in Squared
            ' stay numbers and never turn to NaN. When nothing holds, every distance stays near
            ' this value, so Grown gives an empty mask and Shrunk goes by the edge alone.
            Made(I) = If(Holds(I), 0, 1.0E+20)
        Next
        Dim Long_ = Math.Max(Width, Height)
        ' Sized for the longer side and reused for each row and column; each call reads only its
        ' first N entries.
        Dim Along(Long_ - 1) As Double
        Dim AlongTo(Long_ - 1) As Double
        Dim AlongFrom(Long_ - 1) As Integer
        Dim Cut(Long_) As Double
        For Y = 0 To Height - 1
            For X = 0 To Width - 1 : Along(X) = Made(Y * Width + X) : Next
            ' Rows first, then columns over the row results. Together the two passes give the
            ' exact squared distance, not an estimate.
            Squared(Along, Width, AlongTo, AlongFrom, Cut)
            For X = 0 To Width - 1 : Made(Y * Width + X) = AlongTo(X) : Next
        Next
        For X = 0 To Width - 1
            For Y = 0 To Height - 1 : Along(Y) = Made(Y * Width + X) : Next
            Squared(Along, Height, AlongTo, AlongFrom, Cut)
            For Y = 0 To Height - 1 : Made(Y * Width + X) = AlongTo(Y) : Next
        Next
        Return Made
    End Function

    Private Shared Sub Squared(F As Double(), N As Integer, D As Double(), V As Integer(), Z As Double())
        If N = 0 Then Return
        Dim K = 0
        V(0) = 0
        Z(0) = Double.NegativeInfinity
        Z(1) = Double.PositiveInfinity
        For Q = 1 To N - 1
            Dim S As Double
            Dim P = V(K)
            Do
                ' Where the parabola rising from Q meets the one from P. Each is (x - p) squared
                ' plus F(p), so they cross at ((F(Q)+Q²) - (F(P)+P²)) / (2Q - 2P). Q always lies
                ' past P, so this never divides by zero.
                S = ((F(Q) + CDbl(Q) * Q) - (F(P) + CDbl(P) * P)) / (2.0 * Q - 2.0 * P)
                ' A crossing left of the last kept one means P's parabola is lowest nowhere, so it
                ' is dropped and the one before it tried. K falls to -1 only when all are dropped,
                ' and the next step puts Q first.
                If S > Z(K) Then Exit Do
                K -= 1
                If K >= 0 Then P = V(K) Else Exit Do
            Loop
            K += 1
            V(K) = Q
            Z(K) = S
            ' Z holds one entry more than V, the last always open to the right, hence Cut sized
            ' one over the longer side.
            Z(K + 1) = Double.PositiveInfinity
        Next
        K = 0
        For Q = 0 To N - 1
            ' Moves on to the parabola lowest at Q. Q only grows, so K never goes back.
            Do While Z(K + 1) < Q
                K += 1
            Loop
            Dim P = V(K)
            D(Q) = (CDbl(Q) - P) * (CDbl(Q) - P) + F(P)
        Next
    End Sub

    ''' <summary>The edges of the mask - the sides between where it reaches and where it does not, walked row by row and column by column, so the canvas can draw where the mask lies. Nothing when there are more edges than the limit.</summary>
    Public Function Outline(Optional Limit As Integer = 250000) As GraphicsPath
        Dim Path As New GraphicsPath()
        Dim Edges As Integer = 0
        ' Y runs to Height and X to Width, one past the last, so the bottom and right sides are
        ' found and a run reaching the end is closed.
        For Y = 0 To Height
            Dim RunStart = -1
            For X = 0 To Width
                Dim Edge = X < Width AndAlso Inside(X, Y - 1) <> Inside(X, Y)
                If Edge AndAlso RunStart < 0 Then RunStart = X
                If Not Edge AndAlso RunStart >= 0 Then
                    ' Each run of neighbouring edge pieces becomes one line.
                    Path.StartFigure() : Path.AddLine(RunStart, Y, X, Y) : Edges += 1 : RunStart = -1
                End If
            Next
            ' Checked after each row or column, so the count can pass the limit by up to one row's
            ' worth before the path is given up. A path returned is the caller's to dispose.
            If Edges > Limit Then Path.Dispose() : Return Nothing
        Next
        For X = 0 To Width
            Dim RunStart = -1
            For Y = 0 To Height
                Dim Edge = Y < Height AndAlso Inside(X - 1, Y) <> Inside(X, Y)
                If Edge AndAlso RunStart < 0 Then RunStart = Y
                If Not Edge AndAlso RunStart >= 0 Then
                    Path.StartFigure() : Path.AddLine(X, RunStart, X, Y) : Edges += 1 : RunStart = -1
                End If
            Next
            If Edges > Limit Then Path.Dispose() : Return Nothing
        Next
        Return Path
    End Function

    Private Function Inside(X As Integer, Y As Integer) As Boolean
        Return Me(X, Y) >= Half
    End Function

End Class
