Imports System.Drawing.Drawing2D

''' <summary>
''' Builds the bitmaps an HTML editor's buttons wear, drawn fresh rather
''' than read off any system imagery. The set covers the glyphs a rich-text
''' tool needs: alignment, flow, lists, indentation, links, clearing, undo
''' and redo, text color, highlight, and color swatches.
''' </summary>
''' <remarks>
''' The drawing surface is a 32-bpp ARGB image, with anti-aliasing, text
''' rendering, and pixel offset all set for smooth output. Strokes are given
''' round caps so the rules end cleanly.
''' </remarks>
Friend Module Pictures
   ''' <summary>The bitmap's side length, in pixels.</summary>
   Private Const Side As Integer = 32

   ''' <summary>
   ''' Returns a blank 32-bpp ARGB drawing surface, Side pixels square.
   ''' </summary>
   Private Function Canvas() As Bitmap
      ' The 32-bpp ARGB format keeps an alpha channel, so pixels a glyph never touches stay
      ' transparent and let the button face show through.
      Return New Bitmap(Side, Side, Imaging.PixelFormat.Format32bppArgb)
   End Function

   ''' <summary>
   ''' Wraps a bitmap in a graphics drawing with anti-aliasing, text rendering,
   ''' and high-quality pixel offset, the common first move of every drawing
   ''' routine below.
   ''' </summary>
   Private Function Soft(ByVal Image As Bitmap) As Graphics
      ' The caller owns the returned Graphics and must dispose it. Every routine here wraps it in
      ' Using.
      Dim G As Graphics = Graphics.FromImage(Image)
      G.SmoothingMode = SmoothingMode.AntiAlias
      G.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
      G.PixelOffsetMode = PixelOffsetMode.HighQuality
      Return G
   End Function

   ''' <summary>
   ''' The stroke the glyphs are drawn with: a dark grey, two point six pixels
   ''' across, with round caps.
   ''' </summary>
   Private Function Ink() As Pen
      ' A new pen is made on each call, and the caller disposes it.
      Dim P As New Pen(Color.FromArgb(64, 64, 64), 2.6F)
      P.StartCap = LineCap.Round
      P.EndCap = LineCap.Round
      Return P
   End Function

   ''' <summary>Draws one text rule between two points on the ink pen.</summary>
   Private Sub Rule(ByVal G As Graphics, ByVal Pen As Pen, ByVal X1 As Single, ByVal X2 As Single, ByVal Y As Single)
      G.DrawLine(Pen, X1, Y, X2, Y)
   End Sub

   ''' <summary>
   ''' Draws one of the glyphs.
   ''' </summary>
   Public Function Draw(ByVal Kind As Glyph) As Bitmap
      ' All glyph coordinates are literal numbers laid out for a 32-pixel canvas, so changing Side
      ' does not rescale them. The caller owns the returned bitmap.
      Dim Bitmap As Bitmap = Canvas()
      Using G As Graphics = Soft(Bitmap), Pen As Pen = Ink()
         Select Case Kind
            Case Glyph.AlignLeft
               ' The rules sit on rows 6, 13, 20 and 27, seven pixels apart. The alignment glyphs
               ' share the full-width first and third rules and differ only in the short rules.
               Rule(G, Pen, 4, 28, 6)
               Rule(G, Pen, 4, 18, 13)
               Rule(G, Pen, 4, 28, 20)
               Rule(G, Pen, 4, 14, 27)
            Case Glyph.AlignCenter
               Rule(G, Pen, 4, 28, 6)
               ' Both short rules are centered on x = 16, the middle of the canvas: (9 + 23) / 2
               ' and (11 + 21) / 2.
               Rule(G, Pen, 9, 23, 13)
               Rule(G, Pen, 4, 28, 20)
               Rule(G, Pen, 11, 21, 27)
            Case Glyph.AlignRight
               Rule(G, Pen, 4, 28, 6)
               ' The short rules end at 28, the same right edge as the full-width rules.
               Rule(G, Pen, 14, 28, 13)
               Rule(G, Pen, 4, 28, 20)
               Rule(G, Pen, 18, 28, 27)
            Case Glyph.Justify
               Rule(G, Pen, 4, 28, 6)
               Rule(G, Pen, 4, 28, 13)
               Rule(G, Pen, 4, 28, 20)
               Rule(G, Pen, 4, 28, 27)
            Case Glyph.FlowLeft, Glyph.FlowRight 'text floating around a picture
               Dim Left As Boolean = (Kind = Glyph.FlowLeft)
               ' The picture is 10 pixels wide. On the left it covers x 3 to 13, and the text
               ' starts at 17. On the right it covers 19 to 29, and the text ends at 16.
               Dim PictureX As Single = If(Left, 3, 19) 'the picture to the left or right
               Dim RuleFrom As Single = If(Left, 17, 4) 'the text beside it
               Dim RuleTo As Single = If(Left, 29, 16)
               G.FillRectangle(Brushes.DimGray, PictureX, 4, 10, 13)
               ' The triangle is mirrored between the two cases, so the mark flips with the
               ' picture's side.
               Dim Small As PointF() = If(Left, {New PointF(PictureX + 2, 10.5F), New PointF(PictureX + 8, 7), New PointF(PictureX + 8, 14)},
                                                {New PointF(PictureX + 8, 10.5F), New PointF(PictureX + 2, 7), New PointF(PictureX + 2, 14)})
               G.FillPolygon(Brushes.White, Small)
               Rule(G, Pen, RuleFrom, RuleTo, 6)
               Rule(G, Pen, RuleFrom, RuleTo, 12)
               Rule(G, Pen, RuleFrom, RuleTo, 17)
               ' The picture ends at y = 17, so the last two rules run below it and can take the
               ' whole width.
               Rule(G, Pen, 4, 28, 23)
               Rule(G, Pen, 4, 22, 29)
            Case Glyph.Bullets
               For Index As Integer = 0 To 2
                  ' Rows fall at y = 7, 16 and 25. The dot's top is Y - 2.8 and its size is 5.6,
                  ' so it is centered on the rule's row.
                  Dim Y As Single = 7 + Index * 9
                  G.FillEllipse(Brushes.DimGray, 3, Y - 2.8F, 5.6F, 5.6F)
                  Rule(G, Pen, 13, 29, Y)
               Next
            Case Glyph.Numbers
               ' This size is in points, unlike the pixel sizes elsewhere here, so its pixel
               ' height follows the bitmap's resolution.
               Using Number As New Font("Segoe UI", 8.5F, FontStyle.Bold, GraphicsUnit.Point)
                  For Index As Integer = 0 To 2
                     Dim Y As Single = 7 + Index * 9
                     ' The string's top is set 8 pixels above the rule row, so the digit lines up
                     ' beside its rule.
                     G.DrawString((Index + 1).ToString(), Number, Brushes.DimGray, 1, Y - 8)
                     Rule(G, Pen, 14, 29, Y)
                  Next
               End Using
            Case Glyph.Indent, Glyph.Outdent
               Rule(G, Pen, 4, 28, 5)
               Rule(G, Pen, 16, 28, 12)
               Rule(G, Pen, 16, 28, 20)
               Rule(G, Pen, 4, 28, 27)
               ' The rules on rows 12 and 20 start at x = 16, which leaves x 4 to 12 free for the
               ' arrow. The arrow's tip is at x = 12 for Indent and at x = 4 for Outdent.
               Dim Arrow As PointF() = If(Kind = Glyph.Indent,
                                          {New PointF(4, 11), New PointF(12, 16), New PointF(4, 21)},
                                          {New PointF(12, 11), New PointF(4, 16), New PointF(12, 21)})
               G.FillPolygon(Brushes.DimGray, Arrow)
            Case Glyph.Link 'two chain links on a diagonal
               ' The origin moves to the canvas center before rotating, so both links turn about
               ' the middle. The ellipses span x -14 to 1 and -1 to 14, so they overlap around the
               ' origin.
               G.TranslateTransform(16, 16)
               G.RotateTransform(-45)
               G.DrawEllipse(Pen, -14, -5.5F, 15, 11)
               G.DrawEllipse(Pen, -1, -5.5F, 15, 11)
            Case Glyph.Clear
               Using Font As New Font("Segoe UI", 15, FontStyle.Bold, GraphicsUnit.Pixel)
                  G.DrawString("T", Font, Brushes.DimGray, 2, 3)
               End Using
               Dim Red As New Pen(Color.FromArgb(200, 40, 40), 3)
               Red.StartCap = LineCap.Round
               Red.EndCap = LineCap.Round
               Using Cross As Pen = Red
                  G.DrawLine(Cross, 17, 16, 28, 28)
                  G.DrawLine(Cross, 28, 16, 17, 28)
               End Using
            Case Glyph.Undo, Glyph.Redo
               Using Font As New Font("Segoe UI Symbol", 20, FontStyle.Regular, GraphicsUnit.Pixel) 'carries the standard arrow glyphs
                  G.DrawString(CStr(If(Kind = Glyph.Undo, ChrW(&H21B6), ChrW(&H21B7))), Font, Brushes.DimGray, 1, 3)
               End Using
         End Select
      End Using
      ' A Kind that no case handles falls through, and the result is the blank transparent canvas.
      Return Bitmap
   End Function

   ''' <summary>
   ''' Draws an A above a bar in the given color, the standard sign of a text
   ''' color button.
   ''' </summary>
   Public Function TextColor(ByVal Value As Color) As Bitmap
      Dim Bitmap As Bitmap = Canvas()
      Using G As Graphics = Soft(Bitmap)
         Using Font As New Font("Segoe UI", 19, FontStyle.Bold, GraphicsUnit.Pixel)
            G.DrawString("A", Font, Brushes.DimGray, 5, 1)
         End Using
         Using Brush As New SolidBrush(Value)
            ' Only the bar, rows 24 to 29, carries the given color. The letter stays dim grey
            ' whatever the value.
            G.FillRectangle(Brush, 3, 24, 26, 6)
         End Using
      End Using
      Return Bitmap
   End Function

   ''' <summary>
   ''' Draws a marker band, a bit of text on a background surface.
   ''' </summary>
   Public Function Highlight(ByVal Value As Color) As Bitmap
      Dim Bitmap As Bitmap = Canvas()
      Using G As Graphics = Soft(Bitmap)
         Using Brush As New SolidBrush(Value)
            ' The steps run in order: fill, then text, then outline. The outline is drawn last so
            ' it lies over the fill's edge.
            G.FillRectangle(Brush, 2, 5, 28, 19)
         End Using
         Using Font As New Font("Segoe UI", 15, FontStyle.Bold, GraphicsUnit.Pixel)
            G.DrawString("ab", Font, Brushes.Black, 3, 5)
         End Using
         Using Pen As New Pen(Color.FromArgb(140, 140, 140), 1.5F)
            G.DrawRectangle(Pen, 2, 5, 28, 19)
         End Using
      End Using
      Return Bitmap
   End Function

   ''' <summary>
   ''' A solid swatch of the given color with a thin outline, sixteen pixels
   ''' square.
   ''' </summary>
   Public Function Swatch(ByVal Value As Color) As Bitmap
      Dim Bitmap As New Bitmap(16, 16, Imaging.PixelFormat.Format32bppArgb)
      ' The graphics is not wrapped by Soft, so there is no anti-aliasing and the small swatch
      ' keeps crisp edges.
      Using G As Graphics = Graphics.FromImage(Bitmap)
         Using Brush As New SolidBrush(Value)
            G.FillRectangle(Brush, 1, 1, 14, 14)
         End Using
         ' DrawRectangle covers width + 1 pixels, so 13 here outlines x 1 to 14, exactly the
         ' 14-pixel fill.
         G.DrawRectangle(Pens.Gray, 1, 1, 13, 13)
      End Using
      Return Bitmap
   End Function
End Module
