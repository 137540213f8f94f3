''' <summary>
''' <para>
''' <see cref="TableFaces"/> gives the small page picture used for tables, one per side length - every request for the
''' same size hands back the very same shared drawing, painted once and kept for the life of the program; drawn by hand
''' with plain GDI+.
''' </para>
''' </summary>
Public NotInheritable Class TableFaces

    ' One made drawing per side length, kept and handed to everyone after
    Private Shared ReadOnly Kept As New Dictionary(Of Integer, Image)

    ''' <summary>
    ''' Only shared members; no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' <para>
    ''' <see cref="TableFaces.TablePage(Int32)"/> hands back the page picture at the given Side - made on the first
    ''' request at this Side, kept after.
    ''' </para>
    ''' </summary>
    Public Shared Function TablePage(ByVal Side As Integer) As Image

        ' Already kept - hand it over
        SyncLock Kept
            ' The lookup and the later store share one lock, so the dictionary is never touched by
            ' two threads at once.
            Dim Made As Image = Nothing
            If Kept.TryGetValue(Side, Made) Then Return Made
        End SyncLock

        ' Not kept yet - make it with no lock held; a failed drawing becomes Nothing
        Dim Fresh As Image = Nothing
        ' Drawing runs outside the lock, so one slow size never blocks requests for others, but
        ' two callers may draw the same size at once.
        Try
            Fresh = Draw(Side)
        Catch Falls As System.Exception
            Fresh = Nothing
        End Try

        SyncLock Kept

            ' Another caller kept a drawing in the meantime - ours is thrown away and the kept one handed over
            Dim Latest As Image = Nothing
            If Kept.TryGetValue(Side, Latest) Then

                ' Only the kept image is ever handed out, so the losing copy has no other owner.
                If Fresh IsNot Nothing Then Fresh.Dispose()
                Return Latest
            Else

                ' Keep this drawing and hand it over for the rest of the life of the program
                Kept(Side) = Fresh
                ' Nothing is kept like any drawing, so a size that failed once returns Nothing on
                ' every later request.
                Return Fresh
            End If
        End SyncLock

    End Function

    Private Shared Function Draw(ByVal Side As Integer) As Image

        ' One square slate of the requested side, at least 8 pixels, 32 bit ARGB so the corners stay transparent
        Dim Slate As New Bitmap(Math.Max(8, Side), Math.Max(8, Side), Imaging.PixelFormat.Format32bppArgb)
        Using Canvas As Graphics = Graphics.FromImage(Slate)

            ' Smooth edges and predictable results at every size
            Canvas.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            Canvas.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

            ' The page with a small margin all about
            Dim Whole As Single = Slate.Width
            Dim Page As New RectangleF(Whole * 0.1F, Whole * 0.1F, Whole * 0.8F, Whole * 0.8F)

            ' Line width - at least a hairline
            Dim LineWidth As Single = Math.Max(1.0F, Whole / 40.0F)

            ' A third of the page height
            Dim Third As Single = Page.Height / 3.0F

            ' The white page
            Using Stock As New SolidBrush(Color.White)
                Canvas.FillRectangle(Stock, Page)
            End Using

            ' The coloured header band at the top
            Using Band As New SolidBrush(Color.FromArgb(46, 125, 168))
                Canvas.FillRectangle(Band, Page.X, Page.Y, Page.Width, Third * 0.8F)
            End Using

            Using Line As New Pen(Color.FromArgb(120, 130, 140), LineWidth)

                ' Two vertical column rules
                For At As Integer = 1 To 2
                    ' At side 32 the rules fall at about 11.7 and 20.3, the page thirds.
                    Dim Rule As Single = Page.X + (Page.Width * At / 3.0F)
                    Canvas.DrawLine(Line, Rule, Page.Y, Rule, Page.Bottom)
                Next

                ' Two horizontal row rules below the header band
                Canvas.DrawLine(Line, Page.X, Page.Y + (Third * 0.8F), Page.Right, Page.Y + (Third * 0.8F))
                ' The second rule sits halfway between the header band's bottom and the page
                ' bottom.
                Canvas.DrawLine(Line, Page.X, Page.Y + (Third * 0.8F) + ((Page.Height - (Third * 0.8F)) / 2.0F), Page.Right, Page.Y + (Third * 0.8F) + ((Page.Height - (Third * 0.8F)) / 2.0F))
            End Using

            ' The page edge, a touch heavier than the rules
            Using Edge As New Pen(Color.FromArgb(60, 70, 80), LineWidth * 1.4F)
                Canvas.DrawRectangle(Edge, Page.X, Page.Y, Page.Width, Page.Height)
            End Using
        End Using
        ' The bitmap is not disposed here; the dictionary owns it, so callers must not dispose
        ' what they get.
        Return Slate

    End Function

End Class
