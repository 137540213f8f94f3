Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports FenreVel

''' <summary>
''' The layer stack of a picture document, drawn as a strip of rows, top first. Each row
''' shows the layer's thumbnail, its name, its Exclude and Include boxes and an opacity
''' slider. Edits write straight to the owning Document_Image, so its own undo covers them.
''' Rows can be renamed, dragged into a new order, managed from a context menu, and files
''' or bitmaps dropped on the strip become new layers.
''' </summary>
Friend NotInheritable Class PictureLayerStrip
    Inherits Control

#Region "Fields"

    ''' <summary>The owning document, read and edited, never held.</summary>
    Private ReadOnly Doc As Document_Image

    ''' <summary>The rows this builds to mirror the document's layers, top first.</summary>
    Private ReadOnly Rows As New List(Of Row)

    ''' <summary>Each layer's thumbnail cached here, keyed by its bits.</summary>
    Private ReadOnly Thumbs As New Dictionary(Of PictureBits, Bitmap)

    '''<summary>
    '''Pixels of the row list scrolled off the top when the pile runs deep.
    '''</summary>
    Private ScrollY As Integer = 0

    ''' <summary>The scrollbar on the card's own right edge when the pile runs deep.</summary>
    Private ReadOnly Bar As New VScrollBar() With {.Dock = DockStyle.Right, .Visible = False, .TabStop = False}

    ''' <summary>The rename box dropped straight over the row being renamed.</summary>
    Private ReadOnly Editor As New TextBox() With {.Visible = False, .BorderStyle = BorderStyle.FixedSingle}

    ''' <summary>Which layer is being renamed, zero when none.</summary>
    Private EditingId As Integer = 0

    ''' <summary>Which row is held waiting on a drag, zero when none.</summary>
    Private PressedId As Integer = 0

    ''' <summary>Where the hand went down, so a drag must travel past the drag size before it steals the click.</summary>
    Private PressedAt As Point

    ''' <summary>The drag is a reorder, the hand travelled far enough.</summary>
    Private Reordering As Boolean = False

    ''' <summary>The gap the drop lands in, by rank, from zero to the count.</summary>
    Private GapAt As Integer = -1

    ''' <summary>Which row's slider is held sliding, zero when none.</summary>
    Private SlidingId As Integer = 0

    ''' <summary>The strength the slider holds, committed when the hand lets go.</summary>
    Private SlidingTo As Double = 0

    '''<summary>
    '''The context menu last shown, disposed when the next one opens.
    '''</summary>
    Private Showing As ContextMenuStrip = Nothing

    ''' <summary>The parent whose resizes this listens to, Nothing when none.</summary>
    Private Hosted As Control = Nothing

    ''' <summary>How many rows the card means to show at most.</summary>
    Private Const RowsShown As Integer = 4

#End Region

#Region "Sizing"

    ' The proportions this card is drawn from, pixels of a reference 96 dpi:
    ' a thumbnail 40 square, and two lines to a row to give the boxes and slider
    ' a grab of their own.
    ' <summary>Pixels at 96 dpi scaled to this card's dpi.</summary>
    Private Function Scaled(Pixels_ As Integer) As Integer
        ' At 120 dpi, 40 becomes 50.
        Return CInt(Pixels_ * FenreVel.Net48.DeviceDpi(Me) / 96.0)
    End Function
    ' <summary>One line's drawing room, its height in this card's font.</summary>
    Private Function LineHeight() As Integer
        ' The line gets two pixels over the font's measured height, and never less than 16
        ' scaled pixels.
        Return Math.Max(Me.Scaled(16), TextRenderer.MeasureText("Ag", Me.Font).Height + 2)
    End Function
    ' <summary>One inner breath.</summary>
    Private Function Pad() As Integer
        Return Me.Scaled(4)
    End Function
    ' <summary>The thumbnail's square at this dpi.</summary>
    Private Function ThumbSide() As Integer
        Return Me.Scaled(40)
    End Function
    ' <summary>One row's drawn height, two lines of room to a row whatever the thumbnail, so the boxes and the slider have grabs of their own.</summary>
    Friend Function RowHeight() As Integer
        ' At 96 dpi the thumbnail gives 40 + 8 = 48. A 17 pixel line gives 34 + 12 = 46, so
        ' the row is 48.
        Return Math.Max(Me.ThumbSide() + 2 * Me.Pad(), 2 * Me.LineHeight() + 3 * Me.Pad())
    End Function
    ' <summary>The square of a check box.</summary>
    Private Function BoxSide() As Integer
        Return Me.Scaled(13)
    End Function
    ' <summary>The width a row has to draw in, which is the card less the scrollbar whenever it shows.</summary>
    Private Function Usable() As Integer
        Return Me.ClientSize.Width - If(Me.Bar.Visible, Me.Bar.Width, 0)
    End Function
    ' <summary>The top a row sits drawn at this instant, with the pile's scrolling rolled in.</summary>
    Private Function TopOf(Index As Integer) As Integer
        Return Index * Me.RowHeight() - Me.ScrollY
    End Function
    ' <summary>The height the pile would take unscrolled.</summary>
    Private Function Contents() As Integer
        Return Me.Rows.Count * Me.RowHeight()
    End Function
    ' <summary>The width the words take in this card's font.</summary>
    Private Function Wide(Words As String) As Integer
        ' An unbounded width stops wrapping. The flags match the ones used when drawing, so
        ' the measure agrees with what is drawn.
        Return TextRenderer.MeasureText(Words, Me.Font, New Size(Integer.MaxValue, 0), TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix).Width
    End Function
    ' <summary>The thumbnail's square, centered down the row.</summary>
    Private Function ThumbRect(Index As Integer) As Rectangle
        Return New Rectangle(Me.Pad() + 1, Me.TopOf(Index) + (Me.RowHeight() - Me.ThumbSide()) \ 2, Me.ThumbSide(), Me.ThumbSide())
    End Function
    ' <summary>Where the words and boxes start, past the thumbnail's square and an inner breath.</summary>
    Private Function InnerLeft() As Integer
        Return Me.Pad() + 1 + Me.ThumbSide() + Me.Pad()
    End Function
    ' <summary>The row's name's room, the first line.</summary>
    Private Function NameRect(Index As Integer) As Rectangle
        ' Width stays at least 1 when the card is narrower than the name's left edge.
        Return New Rectangle(Me.InnerLeft(), Me.TopOf(Index) + Me.Pad(), Math.Max(1, Me.Usable() - Me.InnerLeft() - Me.Pad()), Me.LineHeight())
    End Function
    ' <summary>The top the second line starts at.</summary>
    Private Function SecondLineTop(Index As Integer) As Integer
        Return Me.TopOf(Index) + Me.Pad() * 2 + Me.LineHeight()
    End Function
    ' <summary>The width a box is granted, the square, a breath, the words, two breaths to the grab's edge.</summary>
    Private Function BoxWidth(Words As String) As Integer
        Return Me.BoxSide() + Me.Pad() + Me.Wide(Words) + Me.Pad() * 2
    End Function
    ' <summary>Exclude's box and word on the second line.</summary>
    Private Function ExcludeRect(Index As Integer) As Rectangle
        Return New Rectangle(Me.InnerLeft(), Me.SecondLineTop(Index), Me.BoxWidth("Exclude"), Me.LineHeight())
    End Function
    ' <summary>Include's beside Exclude's on the same line.</summary>
    Private Function IncludeRect(Index As Integer) As Rectangle
        Dim E = Me.ExcludeRect(Index)
        Return New Rectangle(E.Right, E.Top, Me.BoxWidth("Include"), Me.LineHeight())
    End Function
    ' <summary>The room the percent beside the slider is granted.</summary>
    Private Function PercentWidth() As Integer
        Return Me.Wide("100%") + Me.Pad()
    End Function
    ' <summary>The slider's grab, the rest of the second line to the right of the boxes, less the percent.</summary>
    Private Function SliderRect(Index As Integer) As Rectangle
        Dim I = Me.IncludeRect(Index)
        Dim Left = I.Right + Me.Pad()
        ' The slider keeps at least 40 scaled pixels, even if that runs past the card's right
        ' edge.
        Return New Rectangle(Left, I.Top, Math.Max(Me.Scaled(40), Me.Usable() - Left - Me.Pad() - Me.PercentWidth()), Me.LineHeight())
    End Function
    ' <summary>The drawn track, the grab less the knob's travel at each end, so a full strength stays within.</summary>
    Private Function TrackRect(Index As Integer) As Rectangle
        Dim S = Me.SliderRect(Index)
        Dim Travel = Me.Scaled(6)
        ' The ends are held in by 6 scaled pixels, one more than the knob's radius of 5. A
        ' knob at 0 or at full strength therefore stays inside the grab.
        Return New Rectangle(S.Left + Travel, S.Top, Math.Max(1, S.Width - 2 * Travel), S.Height)
    End Function
    ' <summary>Which part of a row a point over it is on.</summary>
    Private Function PartAt(Index As Integer, At As Point) As Part
        If Me.NameRect(Index).Contains(At) Then Return Part.Name
        If Me.ExcludeRect(Index).Contains(At) Then Return Part.Exclude
        If Me.IncludeRect(Index).Contains(At) Then Return Part.Include
        If Me.SliderRect(Index).Contains(At) Then Return Part.Opacity
        If Me.ThumbRect(Index).Contains(At) Then Return Part.Thumb
        Return Part.None
    End Function
    ' <summary>Which row a point falls on, -1 when it falls past the last.</summary>
    Private Function RowAt(At As Point) As Integer
        If At.Y < 0 OrElse Me.Rows.Count = 0 Then Return -1
        ' ScrollY is added back to turn a point on screen into a place in the unscrolled pile.
        Dim Rank = (At.Y + Me.ScrollY) \ Me.RowHeight()
        Return If(Rank >= 0 AndAlso Rank < Me.Rows.Count, Rank, -1)
    End Function
    ' <summary>That layer's row, -1 when it is not in this pile.</summary>
    Private Function IndexOfId(Id As Integer) As Integer
        For Each Index In Enumerable.Range(0, Me.Rows.Count)
            If Me.Rows(Index).Id = Id Then Return Index
        Next
        Return -1
    End Function

#End Region

#Region "Public surface for tests"

    ' <summary>The layers this covers, top first.</summary>
    Friend Function RowIds() As Integer()
        Return Me.Rows.Select(Function(R) R.Id).ToArray()
    End Function
    ' <summary>The names the rows show.</summary>
    Friend Function RowNames() As String()
        Return Me.Rows.Select(Function(R) R.Name).ToArray()
    End Function
    ''' <summary>The layer with the document's attention, highlighted.</summary>
    Friend ReadOnly Property ActiveId As Integer
        Get
            Return Me.Doc.ActiveLayerId
        End Get
    End Property
    ' <summary>The center of one of a layer's parts, looked up from the part's own drawn room instead of a guessed offset.</summary>
    Friend Function CenterOf(Id As Integer, Which As String) As Point
        Dim Index = Me.IndexOfId(Id)
        If Index < 0 Then Return Point.Empty
        Dim R As Rectangle
        Select Case Which.ToLowerInvariant()
            Case "thumb" : R = Me.ThumbRect(Index)
            Case "name" : R = Me.NameRect(Index)
            Case "exclude" : R = Me.ExcludeRect(Index)
            Case "include" : R = Me.IncludeRect(Index)
            Case "opacity" : R = Me.SliderRect(Index)
            Case Else : Return Point.Empty
        End Select
        Return New Point(R.Left + R.Width \ 2, R.Top + R.Height \ 2)
    End Function
    ' <summary>Where along the slider a strength sits on its track.</summary>
    Friend Function OpacityAt(Id As Integer, Strength As Double) As Point
        Dim Index = Me.IndexOfId(Id)
        If Index < 0 Then Return Point.Empty
        Dim T = Me.TrackRect(Index)
        Return New Point(T.Left + CInt(Math.Max(0.0, Math.Min(1.0, Strength)) * T.Width), T.Top + T.Height \ 2)
    End Function
    ' <summary>A point on the seam above that rank, where a reorder gap is drawn.</summary>
    Friend Function GapPoint(Index As Integer) As Point
        ' A rank scrolled above the top gives the card's top edge. One pixel down, the gap
        ' rounding in OnMouseMove lands on this same rank.
        Return New Point(Me.Pad() * 3, Math.Max(0, Me.TopOf(Index)) + 1)
    End Function
    ' <summary>The empty spot under the last row drawn.</summary>
    Friend Function GroundPoint() As Point
        ' This is one pixel below the last row, clamped into the card, and two pixels in from
        ' the usable right edge.
        Return New Point(Math.Max(1, Me.Usable() - 2), Math.Max(0, Math.Min(Me.ClientSize.Height - 1, Me.Contents() - Me.ScrollY + 1)))
    End Function
    ' <summary>How high the card means to be, its topmost rows while the pile has them, never more than a third of the parent so the picture keeps its ground.</summary>
    Friend Function FittedHeight() As Integer
        ' Wanted is at most four rows, and the cap is a third of the parent but never under
        ' one row. The result is never under one row, even with no layers. With six rows of 48
        ' in a parent 300 high, Wanted is 192, Cap is 100, and the card is 100.
        Dim Wanted = Math.Min(Me.Rows.Count, RowsShown) * Me.RowHeight()
        Dim Cap = If(Me.Parent Is Nothing, Integer.MaxValue, Math.Max(Me.RowHeight(), Me.Parent.ClientSize.Height \ 3))
        Return Math.Max(Me.RowHeight(), Math.Min(Wanted, Cap))
    End Function
    ' <summary>Whether a rename box is showing.</summary>
    Friend ReadOnly Property IsRenaming As Boolean
        Get
            Return Me.Editor.Visible
        End Get
    End Property
    ' <summary>The rename box itself.</summary>
    Friend ReadOnly Property NameEditor As TextBox
        Get
            Return Me.Editor
        End Get
    End Property
    ' <summary>Whether the scrollbar shows on the card's right edge.</summary>
    Friend ReadOnly Property IsScrolling As Boolean
        Get
            Return Me.Bar.Visible
        End Get
    End Property

#End Region

#Region "Show"

    Friend Sub New(Document As Document_Image)
        Me.Doc = Document
        ' StandardDoubleClick is what lets e.Clicks reach 2 for rename. Selectable lets the
        ' strip take focus so its keys reach ProcessCmdKey.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.StandardDoubleClick Or ControlStyles.Selectable Or ControlStyles.StandardClick Or
                    ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Me.TabStop = True
        Me.AllowDrop = True
        Me.BackColor = SystemColors.Window
        Me.ForeColor = SystemColors.ControlText
        Me.Font = SystemFonts.MessageBoxFont
        ' The card starts one row high. Fitted sets the real height once the rows are read.
        Me.Height = Me.RowHeight()
        Me.Controls.Add(Me.Bar)
        Me.Controls.Add(Me.Editor)

        AddHandler Me.Bar.Scroll, Sub(Sender As Object, E As ScrollEventArgs)
                                      Me.ScrollY = E.NewValue
                                      ' The rename box sits over its row, so when the card scrolls it closes
                                      ' rather than be left over the wrong layer.
                                      Me.HideEditor(True)
                                      Me.Invalidate()
                                  End Sub
        AddHandler Me.Editor.KeyDown, AddressOf Me.EditorKey
        AddHandler Me.Editor.Leave, Sub(Sender As Object, E As EventArgs)
                                        Me.HideEditor(True)
                                    End Sub
        AddHandler Me.Doc.LayersChanged, AddressOf Me.LayersChanged_
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler Me.Doc.LayersChanged, AddressOf Me.LayersChanged_
            For Each Picture In Me.Thumbs.Values
                If Picture IsNot Nothing Then Picture.Dispose()
            Next
            Me.Thumbs.Clear()
            If Me.Showing IsNot Nothing Then Me.Showing.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub LayersChanged_(Sender As Object, E As EventArgs)
        Me.Reconcile()
    End Sub

#End Region

#Region "Reconcile"

    Friend Sub Reconcile()
        ' A LayersChanged or resize that reaches a disposed strip does nothing.
        If Me.IsDisposed Then Exit Sub
        Dim Layers_ = Me.Doc.Layers
        ' Rows is rebuilt from the document every time, so every row is a fresh snapshot.
        Me.Rows.Clear()
        If Layers_ IsNot Nothing Then
            For Each One In Layers_.Layers
                Me.Rows.Add(New Row With {
                    .Id = One.Id,
                    .Name = If(One.Name <> "", One.Name, "Layer " & One.Id),
                    .Opacity = One.Opacity,
                    .Exclude = One.Exclude,
                    .Include = One.Include,
                    .Takes = Layers_.Takes(One),
                    .Bits = One.Bits})
                ' While the slider is held, the row shows the strength it holds; the document is told when the hand lets go.
                If Me.SlidingId = One.Id Then Me.Rows(Me.Rows.Count - 1).Opacity = Me.SlidingTo
                ' Thumbnails are keyed by the layer's bits, so one is reused while a layer
                ' keeps the same bits and rebuilt when they change. A failed thumbnail is
                ' stored as Nothing and is not retried until then, or until the dpi changes.
                If Not Me.Thumbs.ContainsKey(One.Bits) Then Me.Thumbs(One.Bits) = Me.Pictured(One.Picture)
            Next
            ' ToList takes the keys first, because removing from the dictionary while
            ' enumerating its keys would throw. A thumbnail goes once no row holds its bits by
            ' reference.
            For Each Gone In Me.Thumbs.Keys.Where(Function(K) Not Me.Rows.Any(Function(R) ReferenceEquals(R.Bits, K))).ToList()
                If Me.Thumbs(Gone) IsNot Nothing Then Me.Thumbs(Gone).Dispose()
                Me.Thumbs.Remove(Gone)
            Next
        End If
        Me.Fitted()
        ' This runs after Fitted, so the scrollbar's range is current when the active row is
        ' brought into view.
        If Me.Doc.ActiveLayerId <> 0 Then Me.Seen(Me.Doc.ActiveLayerId)
        ' The layer being renamed is gone, so its box closes without writing.
        If Me.EditingId <> 0 AndAlso Me.IndexOfId(Me.EditingId) < 0 Then Me.HideEditor(False)
        Me.Invalidate()
    End Sub

    ' <summary>One layer's thumbnail, the whole layer fitted to the square with its own alpha kept.</summary>
    Private Function Pictured(Layer As Bitmap) As Bitmap
        Dim Target As Bitmap = Nothing
        Try
            Dim S = Me.ThumbSide()
            Target = New Bitmap(S, S, PixelFormat.Format32bppArgb)
            Using G As Graphics = Graphics.FromImage(Target)
                G.InterpolationMode = InterpolationMode.HighQualityBilinear
                G.PixelOffsetMode = PixelOffsetMode.HighQuality
                ' The whole layer fits inside the square with its aspect kept. An 800 by 400
                ' layer at a side of 40 fits at 0.05, giving 40 by 20, centered 10 down.
                ' Max(1) keeps a very thin layer visible. Any failure yields Nothing, and the
                ' row shows only the checkered ground.
                Dim Fit = Math.Min(CDbl(S) / Layer.Width, CDbl(S) / Layer.Height)
                Dim W = Math.Max(1, CInt(Layer.Width * Fit))
                Dim H = Math.Max(1, CInt(Layer.Height * Fit))
                G.DrawImage(Layer, New Rectangle((S - W) \ 2, (S - H) \ 2, W, H), 0, 0, Layer.Width, Layer.Height, GraphicsUnit.Pixel)
            End Using
            Return Target
        Catch Ex As Exception
            If Target IsNot Nothing Then Target.Dispose()
            Return Nothing
        End Try
    End Function

    ' <summary>Fits the card's height to the rows and decides the scroll.</summary>
    Private Sub Fitted()
        Dim Wanted = Me.FittedHeight()
        If Me.Height <> Wanted Then Me.Height = Wanted
        ' Unseen is the number of pixels of rows that do not fit, and it is zero or less when
        ' all of them fit.
        Dim Unseen = Me.Contents() - Me.ClientSize.Height
        Me.Bar.Visible = Unseen > 0
        If Me.Bar.Visible Then
            Me.Bar.Minimum = 0
            Me.Bar.LargeChange = Math.Max(1, Me.ClientSize.Height)
            Me.Bar.SmallChange = Math.Max(1, Me.RowHeight() \ 2)
            ' Maximum is one less than the content height, so that with LargeChange set to the
            ' card's height the top value equals the hidden pixels.
            Me.Bar.Maximum = Me.Contents() - 1
            ' After the pile shrinks, the old scroll may point past the end, so it is clamped.
            Me.ScrollY = Math.Max(0, Math.Min(Me.ScrollY, Unseen))
            ' The scrollbar's highest reachable value is Maximum - LargeChange + 1. With 240
            ' pixels of rows in a 120 pixel card, that is 239 - 120 + 1 = 120, the same as
            ' Unseen.
            Me.Bar.Value = Math.Min(Me.ScrollY, Math.Max(0, Me.Bar.Maximum - Me.Bar.LargeChange + 1))
        Else
            Me.ScrollY = 0
        End If
    End Sub

    ' <summary>Brings a layer's row into view when it is scrolled out.</summary>
    Private Sub Seen(Id As Integer)
        Dim Index = Me.IndexOfId(Id)
        If Index < 0 OrElse Not Me.Bar.Visible Then Exit Sub
        ' A row above the view is brought to the top. A row below it is brought to the bottom.
        ' A row already in full view leaves ScrollY alone.
        Dim Top = Index * Me.RowHeight()
        If Top < Me.ScrollY Then
            Me.ScrollY = Top
        ElseIf Top + Me.RowHeight() > Me.ScrollY + Me.ClientSize.Height Then
            Me.ScrollY = Top + Me.RowHeight() - Me.ClientSize.Height
        End If
        Dim Unseen = Me.Contents() - Me.ClientSize.Height
        Me.ScrollY = Math.Max(0, Math.Min(Me.ScrollY, Unseen))
        Me.Bar.Value = Math.Min(Me.ScrollY, Math.Max(0, Me.Bar.Maximum - Me.Bar.LargeChange + 1))
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        ' The old parent stops being listened to, whether the strip moved, was removed or was
        ' given the same parent again, so no parent is subscribed twice.
        If Me.Hosted IsNot Nothing Then RemoveHandler Me.Hosted.Resize, AddressOf Me.ParentResized
        Me.Hosted = Me.Parent
        If Me.Parent IsNot Nothing Then AddHandler Me.Parent.Resize, AddressOf Me.ParentResized
    End Sub

    Private Sub ParentResized(Sender As Object, E As EventArgs)
        If Me.IsDisposed Then Exit Sub
        Me.Fitted()
    End Sub

    Protected Overrides Sub OnDpiChangedAfterParent(e As EventArgs)
        MyBase.OnDpiChangedAfterParent(e)
        ' Thumbnails are made at the old dpi's side, so all of them are dropped and rebuilt at
        ' the new one.
        For Each Picture In Me.Thumbs.Values
            If Picture IsNot Nothing Then Picture.Dispose()
        Next
        Me.Thumbs.Clear()
        Me.Reconcile()
    End Sub

#End Region

#Region "Draw"

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim G = e.Graphics
        G.Clear(Me.BackColor)
        Dim Active = Me.Doc.ActiveLayerId
        ' The rows draw only the slice of the pile that the scrollbar has brought up.
        Dim W = Me.Usable()
        For Index = 0 To Me.Rows.Count - 1
            Dim T = Me.TopOf(Index)
            ' Rows wholly above the view are skipped. The first row starting below the view
            ' ends the loop, since every later row is lower still.
            If T + Me.RowHeight() < 0 Then Continue For
            If T > Me.ClientSize.Height Then Exit For
            Me.Drawn(G, Me.Rows(Index), Index, W, Me.Rows(Index).Id = Active)
        Next
        ' The seam a reorder drop lands at, a bar across the width.
        If Me.Reordering AndAlso Me.GapAt >= 0 Then
            ' The seam is drawn one pixel above the rows' boundary, so it straddles the line
            ' between them.
            Dim Seam = Me.GapAt * Me.RowHeight() - Me.ScrollY
            Using Bar As New SolidBrush(SystemColors.Highlight)
                G.FillRectangle(Bar, 0, Seam - 1, W, Math.Max(2, Me.Scaled(2)))
            End Using
        End If
        ' A hairline of the divider's tone across the top.
        If Me.Rows.Count <> 0 Then
            Using Roof As New Pen(SystemColors.ControlDark)
                G.DrawLine(Roof, 0, 0, W, 0)
            End Using
        End If
    End Sub

    ' <summary>Draws one row into G, the tint and the highlight stripe for the active one, the thumbnail over a checkered ground, then the name, two boxes and the opacity slider.</summary>
    Private Sub Drawn(G As Graphics, One As Row, Index As Integer, Width_ As Integer, Active As Boolean)
        Dim RowArea = New Rectangle(0, Me.TopOf(Index), Width_, Me.RowHeight())
        If Active Then
            Using Fill As New SolidBrush(Color.FromArgb(48, SystemColors.Highlight))
                G.FillRectangle(Fill, RowArea)
            End Using
            Using Stripe As New SolidBrush(SystemColors.Highlight)
                G.FillRectangle(Stripe, RowArea.Left, RowArea.Top, Math.Max(3, Me.Scaled(3)), RowArea.Height)
            End Using
        End If
        ' A hairline of the divider's tone along the bottom of every row.
        Using Line As New Pen(SystemColors.ControlLight)
            G.DrawLine(Line, 0, RowArea.Bottom - 1, Width_, RowArea.Bottom - 1)
        End Using

        Dim Ink = If(One.Takes, Me.ForeColor, SystemColors.GrayText)

        ' The thumbnail over a checkered square that shows where its alpha leaves a hole.
        ' A layer that does not take shows dimmer.
        Dim Square = Me.ThumbRect(Index)
        Me.Checkered(G, Square)
        Dim Picture As Bitmap = Nothing
        Me.Thumbs.TryGetValue(One.Bits, Picture)
        If Picture IsNot Nothing Then
            Try
                Using Dim_ As New ImageAttributes()
                    ' A new ColorMatrix is the identity, so setting only Matrix33 scales alpha
                    ' alone. Layers that do not take are drawn at 35% of their own alpha.
                    Dim_.SetColorMatrix(New ColorMatrix() With {.Matrix33 = If(One.Takes, 1.0F, 0.35F)})
                    G.DrawImage(Picture, Square, 0, 0, Picture.Width, Picture.Height, GraphicsUnit.Pixel, Dim_)
                End Using
            Catch Ex As Exception
                ' A thumbnail that cannot be drawn waits for the next round.
            End Try
        End If
        Using Edge As New Pen(SystemColors.ControlDark)
            G.DrawRectangle(Edge, Square.Left, Square.Top, Square.Width - 1, Square.Height - 1)
        End Using

        ' The name, in the ink the layer's standing takes.
        TextRenderer.DrawText(G, One.Name, Me.Font, Me.NameRect(Index), Ink, TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)

        ' The two boxes, each with its word, checked where it is on.
        Me.Box(G, Me.ExcludeRect(Index), "Exclude", One.Exclude)
        Me.Box(G, Me.IncludeRect(Index), "Include", One.Include)

        ' The slider's track and the strength on it.
        Dim Track = Me.TrackRect(Index)
        Dim Strength = If(Me.SlidingId = One.Id, Me.SlidingTo, One.Opacity)
        Dim Along = Track.Top + Track.Height \ 2
        ' Smoothing is restored afterwards, so the checkers and edges that follow stay crisp.
        Dim Held = G.SmoothingMode
        G.SmoothingMode = SmoothingMode.AntiAlias
        Using Rail As New Pen(SystemColors.ControlDark, Math.Max(2.0F, CSng(Me.Scaled(3))))
            G.DrawLine(Rail, Track.Left, Along, Track.Right, Along)
        End Using
        ' Full strength puts the knob's center on the track's right edge.
        Dim Center = Track.Left + CInt(Strength * Track.Width)
        Dim DotR = Me.Scaled(5)
        Using Dot As New SolidBrush(If(Me.SlidingId = One.Id, SystemColors.Highlight, SystemColors.ControlDarkDark))
            G.FillEllipse(Dot, Center - DotR, Along - DotR, DotR * 2, DotR * 2)
        End Using
        G.SmoothingMode = Held

        ' The percent to the right of the slider.
        Dim S = Me.SliderRect(Index)
        ' CInt rounds halves to even, so 0.125 shows as 12%.
        TextRenderer.DrawText(G, CInt(Strength * 100) & "%", Me.Font,
                              New Rectangle(S.Right, S.Top, Me.PercentWidth(), S.Height), Ink, TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
    End Sub

    ' <summary>A check box, its word beside it, the tick drawn when it is on.</summary>
    Private Sub Box(G As Graphics, Area As Rectangle, Words As String, Ticked As Boolean)
        Dim Side = Me.BoxSide()
        Dim Square = New Rectangle(Area.Left, Area.Top + (Area.Height - Side) \ 2, Side, Side)
        Using Well As New SolidBrush(SystemColors.Window)
            G.FillRectangle(Well, Square)
        End Using
        Using Edge As New Pen(SystemColors.ControlDarkDark)
            G.DrawRectangle(Edge, Square.Left, Square.Top, Square.Width - 1, Square.Height - 1)
        End Using
        If Ticked Then
            Dim Held = G.SmoothingMode
            G.SmoothingMode = SmoothingMode.AntiAlias
            Using Ink As New Pen(SystemColors.ControlText, Math.Max(2.0F, CSng(Me.Scaled(2))))
                ' On a 13 pixel box the tick runs from (2, 6) to (5, 9) and then to (10, 3),
                ' measured from the box's corner.
                G.DrawLines(Ink, New Point() {New Point(Square.Left + Side \ 5, Square.Top + Side \ 2),
                                              New Point(Square.Left + Side * 2 \ 5, Square.Top + Side * 7 \ 10),
                                              New Point(Square.Right - Side \ 5 - 1, Square.Top + Side \ 4)})
            End Using
            G.SmoothingMode = Held
        End If
        TextRenderer.DrawText(G, Words, Me.Font,
                              New Rectangle(Square.Right + Me.Pad(), Area.Top, Math.Max(1, Area.Right - Square.Right - Me.Pad()), Area.Height),
                              Me.ForeColor, TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
    End Sub

    ' <summary>The checkered ground a layer's holes show through, clipped to Area.</summary>
    Private Sub Checkered(G As Graphics, Area As Rectangle)
        Dim C = Math.Max(4, Me.Scaled(6))
        ' SetClip replaces the clip, so the old one is put back at the end. The loops run one
        ' cell past each edge so a partial cell is filled, and the clip trims the overhang.
        Dim Was = G.Clip
        G.SetClip(Area)
        Using Light As New SolidBrush(Color.White)
            G.FillRectangle(Light, Area)
        End Using
        Using Dark As New SolidBrush(Color.FromArgb(&HCC, &HCC, &HCC))
            For Y = 0 To Area.Height \ C
                For X = 0 To Area.Width \ C
                    If (X + Y) Mod 2 = 1 Then
                        G.FillRectangle(Dark, Area.Left + X * C, Area.Top + Y * C, C, C)
                    End If
                Next
            Next
        End Using
        G.Clip = Was
        Was.Dispose()
    End Sub

#End Region

#Region "Hand"

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' A press anywhere on the strip closes an open rename and keeps what was typed.
        Me.HideEditor(True)
        If Me.CanFocus Then Me.Focus()
        Dim Index = Me.RowAt(e.Location)
        If Index < 0 Then Exit Sub
        Dim One = Me.Rows(Index)
        Me.Doc.Activate(One.Id)
        ' The rank is looked up again, so a rebuild of Rows during Activate cannot leave Index
        ' on another layer. One still holds the values read before activation.
        Index = Me.IndexOfId(One.Id)
        ' A right press only activates the row. Its menu opens on the mouse up.
        If Index < 0 OrElse e.Button <> MouseButtons.Left Then Exit Sub
        Select Case Me.PartAt(Index, e.Location)
            Case Part.Exclude : Me.Doc.SetExclude(One.Id, Not One.Exclude)
            Case Part.Include : Me.Doc.SetInclude(One.Id, Not One.Include)
            Case Part.Opacity
                Me.SlidingId = One.Id
                ' Capture keeps the slide going when the hand leaves the strip, and Slid
                ' clamps the strength to 0 through 1.
                Me.Capture = True
                Me.Slid(e.X)
            Case Part.Name
                If e.Clicks >= 2 Then
                    Me.BeginRename(One.Id)
                Else
                    ' One click holds the row, so a drag can start a reorder.
                    Me.Pressed(One.Id, e.Location)
                End If
            Case Else : Me.Pressed(One.Id, e.Location)
        End Select
    End Sub

    ' <summary>Holds a row waiting, the press turns into a reorder should the hand roam far enough, so a steady click stays a click.</summary>
    Private Sub Pressed(Id As Integer, At As Point)
        Me.PressedId = Id
        Me.PressedAt = At
        Me.Capture = True
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Me.SlidingId <> 0 Then
            Me.Slid(e.X)
            Exit Sub
        End If
        If Me.PressedId = 0 Then Exit Sub
        Dim Reach = SystemInformation.DragSize
        If Not Me.Reordering Then
            ' The press stays a click until the hand passes the system drag size on either
            ' axis.
            If Math.Abs(e.X - Me.PressedAt.X) < Reach.Width AndAlso Math.Abs(e.Y - Me.PressedAt.Y) < Reach.Height Then Exit Sub
            Me.Reordering = True
            Me.Cursor = Cursors.SizeNS
        End If
        ' The gap lands between ranks only, the nearest seam to the hand.
        Dim Gap = (e.Y + Me.ScrollY + Me.RowHeight() \ 2) \ Me.RowHeight()
        ' The gap is clamped from 0, above the top row, to Count, below the last.
        Me.GapAt = Math.Max(0, Math.Min(Me.Rows.Count, Gap))
        Me.Invalidate()
    End Sub

    ' <summary>The slider's strength follows the hand.</summary>
    Private Sub Slid(X As Integer)
        Dim Index = Me.IndexOfId(Me.SlidingId)
        If Index < 0 Then Exit Sub
        Dim T = Me.TrackRect(Index)
        ' This maps the hand onto the track, 0 at its left end and 1 at its right. With a
        ' track at Left 100 and Width 200, X 150 gives 0.25. TrackRect's width is at least 1,
        ' so there is no division by zero.
        Me.SlidingTo = Math.Max(0.0, Math.Min(1.0, CDbl(X - T.Left) / T.Width))
        Me.Rows(Index).Opacity = Me.SlidingTo
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Me.SlidingId <> 0 Then
            ' The id and strength are read, and SlidingId is cleared, before Capture is
            ' released and before Reconcile. Otherwise the capture handler would wipe them.
            ' Reconcile would also keep painting the held strength over the document's value.
            Dim Id = Me.SlidingId
            Dim Strength = Me.SlidingTo
            Me.SlidingId = 0
            Me.Capture = False
            Me.Doc.SetOpacity(Id, Strength)
            Me.Reconcile()
            Exit Sub
        End If
        ' The press state is copied out before Capture is released, because releasing it
        ' raises OnMouseCaptureChanged, which zeroes these fields.
        Dim Held = Me.PressedId
        Dim Dragged = Me.Reordering
        Dim Gap = Me.GapAt
        Me.PressedId = 0
        Me.Reordering = False
        Me.GapAt = -1
        Me.Capture = False
        Me.Cursor = Cursors.Default
        If Dragged AndAlso Held <> 0 Then
            Dim From = Me.IndexOfId(Held)
            If From >= 0 Then
                ' A gap counts seams in the pile before the row leaves it, so a gap below the
                ' held row sits one rank lower once the row is lifted out. With four rows,
                ' dragging rank 1 to gap 3 lands it at rank 2. Gap 1 or gap 2 there leaves it
                ' where it was.
                Dim Into = If(Gap > From, Gap - 1, Gap)
                ' A drop back where the row started asks the document nothing.
                If Into <> From Then Me.Doc.MoveLayer(Held, Into)
            End If
            ' This repaint clears the seam bar.
            Me.Invalidate()
            Exit Sub
        End If
        If e.Button = MouseButtons.Right Then
            Dim Index = Me.RowAt(e.Location)
            ' A right click past the last row passes id 0, so the menu holds only New Layer.
            Me.Menu_(If(Index >= 0, Me.Rows(Index).Id, 0), e.Location)
        End If
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Capture lost without a mouse up drops the press, the reorder and the slide without
        ' telling the document anything.
        If Not Me.Capture AndAlso (Me.Reordering OrElse Me.PressedId <> 0 OrElse Me.SlidingId <> 0) Then
            Me.PressedId = 0
            Me.Reordering = False
            Me.GapAt = -1
            Me.SlidingId = 0
            Me.Cursor = Cursors.Default
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If Not Me.Bar.Visible Then Exit Sub
        Me.HideEditor(True)
        Dim Unseen = Me.Contents() - Me.ClientSize.Height
        ' This scrolls half a row per wheel notch whatever the delta's size. At a row height
        ' of 48, one notch up subtracts 24 from ScrollY, clamped to 0 through Unseen.
        Me.ScrollY = Math.Max(0, Math.Min(Unseen, Me.ScrollY - Math.Sign(e.Delta) * Me.RowHeight() \ 2))
        Me.Bar.Value = Math.Min(Me.ScrollY, Math.Max(0, Me.Bar.Maximum - Me.Bar.LargeChange + 1))
        Me.Invalidate()
    End Sub

    ' <summary>The context menu for a layer, or just New Layer when Id names none.</summary>
    Friend Function MenuFor(Id As Integer) As ContextMenuStrip
        Dim Showing_ As New ContextMenuStrip()
        Dim Index = Me.IndexOfId(Id)
        Showing_.Items.Add(Me.Item("New Layer", Sub()
                                                    ' The right-clicked layer is activated first, so the
                                                    ' new layer is made with that one active.
                                                    If Id <> 0 Then Me.Doc.Activate(Id)
                                                    Me.Doc.NewLayer("", Nothing, -1)
                                                End Sub))
        If Index < 0 Then Return Showing_
        Showing_.Items.Add(Me.Item("Duplicate Layer", Sub() Me.Doc.DuplicateLayer(Id)))
        Showing_.Items.Add(Me.Item("Rename...", Sub() Me.BeginRename(Id)))
        If Me.Rows.Count > 1 Then Showing_.Items.Add(New ToolStripSeparator())
        ' Index is the rank when the menu is built, so the move targets are fixed at that
        ' moment.
        If Index > 0 Then Showing_.Items.Add(Me.Item("Move Up", Sub() Me.Doc.MoveLayer(Id, Index - 1)))
        If Index < Me.Rows.Count - 1 Then Showing_.Items.Add(Me.Item("Move Down", Sub() Me.Doc.MoveLayer(Id, Index + 1)))
        If Me.Doc.CanMergeDown(Id) Then Showing_.Items.Add(Me.Item("Merge Down", Sub() Me.Doc.MergeDown(Id)))
        If Me.Rows.Count > 1 Then
            Showing_.Items.Add(New ToolStripSeparator())
            Showing_.Items.Add(Me.Item("Delete Layer", Sub() Me.Doc.DeleteLayer(Id)))
        End If
        Return Showing_
    End Function

    Private Function Item(Words As String, Does As Action) As ToolStripMenuItem
        Dim Thing As New ToolStripMenuItem(Words)
        AddHandler Thing.Click, Sub(Sender As Object, E As EventArgs)
                                    Does.Invoke()
                                End Sub
        Return Thing
    End Function

    '''<summary>
    '''Shows the context menu where the strip was right clicked, disposing the one shown before.
    '''</summary>
    Private Sub Menu_(Id As Integer, At As Point)
        ' Only one menu is alive at a time. The last one is disposed along with the strip.
        If Me.Showing IsNot Nothing Then Me.Showing.Dispose()
        Me.Showing = Me.MenuFor(Id)
        Me.Showing.Show(Me, At)
    End Sub

#End Region

#Region "Rename"

    ' <summary>Opens the rename box over a layer's name.</summary>
    Friend Sub BeginRename(Id As Integer)
        Dim Index = Me.IndexOfId(Id)
        If Index < 0 Then Exit Sub
        ' Scroll the row into view first, so the box lands over it.
        Me.Seen(Id)
        Me.Invalidate()
        Index = Me.IndexOfId(Id)
        Me.EditingId = Id
        Me.Editor.Font = Me.Font
        ' The box is one pixel larger on each side than the name's room, so its border sits
        ' around the name.
        Me.Editor.Bounds = New Rectangle(Me.NameRect(Index).Left - 1, Me.NameRect(Index).Top - 1, Me.NameRect(Index).Width + 2, Me.NameRect(Index).Height + 2)
        Me.Editor.Text = Me.Rows(Index).Name
        Me.Editor.Visible = True
        If Me.CanFocus Then Me.Editor.Focus()
        Me.Editor.SelectAll()
    End Sub

    ' <summary>Closes the rename box, Keep writing the name into the layer.</summary>
    Friend Sub HideEditor(Keep As Boolean, Optional Refocus As Boolean = False)
        If Not Me.Editor.Visible Then Exit Sub
        Dim Id = Me.EditingId
        ' The box is hidden and EditingId cleared before anything moves focus. Hiding a
        ' focused box can raise Leave, whose HideEditor(True) then finds the box hidden and
        ' returns. So Escape never turns into a commit.
        Dim Named = Me.Editor.Text.Trim()
        Me.EditingId = 0
        Me.Editor.Visible = False
        If Refocus AndAlso Me.CanFocus Then Me.Focus()
        Dim Index = Me.IndexOfId(Id)
        ' Blank names, names of only spaces, and the unchanged name are not written. Neither
        ' is a layer that has left the pile.
        If Keep AndAlso Index >= 0 AndAlso Named <> "" AndAlso Named <> Me.Rows(Index).Name Then Me.Doc.RenameLayer(Id, Named)
    End Sub

    Private Sub EditorKey(Sender As Object, E As KeyEventArgs)
        ' Enter keeps the name, Escape drops it.
        If E.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter and Escape out of the text box and away
            ' from the form.
            E.SuppressKeyPress = True
            Me.HideEditor(True, True)
        ElseIf E.KeyCode = Keys.Escape Then
            E.SuppressKeyPress = True
            Me.HideEditor(False, True)
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' While the rename box shows, the strip leaves the keys to it.
        If Me.Editor.Visible Then Return MyBase.ProcessCmdKey(msg, keyData)
        Select Case keyData
            Case Keys.Delete
                ' Delete is taken even when it does nothing, so that the last layer is never
                ' deleted from here. The menu follows the same rule.
                If Me.Rows.Count > 1 Then Me.Doc.DeleteLayer(Me.Doc.ActiveLayerId)
                Return True
            Case Keys.F2
                Me.BeginRename(Me.Doc.ActiveLayerId)
                Return True
            Case Keys.Control Or Keys.Z
                Me.Doc.Undo()
                Return True
            Case Keys.Control Or Keys.Y, Keys.Control Or Keys.Shift Or Keys.Z
                Me.Doc.Redo()
                Return True
            Case Keys.Control Or Keys.V
                ' The document's answer is returned, so when nothing is pasted the key goes on
                ' to the rest of the form.
                Return Me.Doc.PasteAsLayer()
            ' The arrows step through the layers and stop short of either end.
            Case Keys.Up
                Me.Step_(-1)
                Return True
            Case Keys.Down
                Me.Step_(1)
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ' <summary>One row along the pile, the active layer set through the document.</summary>
    Private Sub Step_(By As Integer)
        ' An active id not in the pile gives -1 + By. Down then reaches rank 0, the top row,
        ' and Up falls outside and does nothing.
        Dim Index = Me.IndexOfId(Me.Doc.ActiveLayerId) + By
        If Index >= 0 AndAlso Index < Me.Rows.Count Then Me.Doc.Activate(Me.Rows(Index).Id)
    End Sub

    Friend Function Keyed(KeyData As Keys) As Boolean
        Return Me.ProcessCmdKey(Nothing, KeyData)
    End Function

#End Region

#Region "Drag and drop"

    Protected Overrides Sub OnDragEnter(drgevent As DragEventArgs)
        MyBase.OnDragEnter(drgevent)
        drgevent.Effect = If(Wanted(drgevent.Data), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Protected Overrides Sub OnDragOver(drgevent As DragEventArgs)
        MyBase.OnDragOver(drgevent)
        drgevent.Effect = If(Wanted(drgevent.Data), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ' <summary>Dropped files or a dropped bitmap become new layers.</summary>
    Protected Overrides Sub OnDragDrop(drgevent As DragEventArgs)
        MyBase.OnDragDrop(drgevent)
        If drgevent.Data Is Nothing Then Exit Sub
        ' When files and a bitmap are both offered, the files win.
        If drgevent.Data.GetDataPresent(DataFormats.FileDrop) Then
            Me.TakeFiles(TryCast(drgevent.Data.GetData(DataFormats.FileDrop), String()))
        ElseIf drgevent.Data.GetDataPresent(DataFormats.Bitmap) Then
            Dim Pic As Image = TryCast(drgevent.Data.GetData(DataFormats.Bitmap), Image)
            If Pic IsNot Nothing Then Me.Doc.NewLayerFrom(Pic, "Dropped")
        End If
    End Sub

    Friend Shared Function Wanted(Data As IDataObject) As Boolean
        If Data Is Nothing Then Return False
        If Data.GetDataPresent(DataFormats.Bitmap) Then Return True
        If Not Data.GetDataPresent(DataFormats.FileDrop) Then Return False
        Dim Files As String() = Nothing
        Try
            Files = TryCast(Data.GetData(DataFormats.FileDrop), String())
        Catch Ex As Exception
        End Try
        ' A file list that cannot be read is still accepted, and the drop decides. A readable
        ' list needs at least one file of a kind PictureConvert knows.
        Return Files Is Nothing OrElse Files.Any(Function(One) PictureConvert.KindOf(One) IsNot Nothing)
    End Function

    ' <summary>Every existing file among the paths that the document takes becomes a new layer, in the order dropped, and the count is how many did.</summary>
    Friend Function TakeFiles(Paths As IEnumerable(Of String)) As Integer
        If Paths Is Nothing Then Return 0
        Dim Count = 0
        For Each One In Paths
            ' Nothing paths and missing files are skipped. Only the files the document
            ' accepted count.
            If One IsNot Nothing AndAlso IO.File.Exists(One) AndAlso Me.Doc.NewLayerFromFile(One) Then Count += 1
        Next
        Return Count
    End Function

#End Region

#Region "Proof"

    ' <summary>The whole card drawn into a picture, for a test.</summary>
    Friend Function Snapshot() As Bitmap
        ' A Bitmap needs a positive size, so an unsized card still yields a 1 by 1 picture.
        Dim Target As New Bitmap(Math.Max(1, Me.Width), Math.Max(1, Me.Height))
        Me.DrawToBitmap(Target, New Rectangle(0, 0, Me.Width, Me.Height))
        Return Target
    End Function

#End Region

#Region "Types"

    ''' <summary>What one row shows for a layer, read once so drawing asks the document no more.</summary>
    Private NotInheritable Class Row
        Friend Id As Integer
        Friend Name As String
        Friend Opacity As Double
        Friend Exclude As Boolean
        Friend Include As Boolean
        Friend Takes As Boolean
        Friend Bits As PictureBits
    End Class

    ''' <summary>One part of a row: the thumbnail, the name, the two boxes or the opacity slider.</summary>
    Private Enum Part
        None
        Thumb
        Name
        Exclude
        Include
        Opacity
    End Enum

#End Region

End Class
