' supplies the program's artwork as GDI+ images, either fixed icons read from a Resources folder
' or square thumbnails built from a caller's picture. The For helpers only build a file name and
' pass it to Named, which tries each folder from Places in turn and caches the outcome for the
' life of the process. Every loader copies the file into a fresh Bitmap inside a Using block, so
' the file is released at once. Filmed and Sized draw onto new square bitmaps, with Filmed using
' Rounded for its corners, and failures inside these methods return Nothing instead of throwing
Imports FenreVel.SuperAudio

Public NotInheritable Class Artwork
    ''' <summary>
    ''' no instances can be made; every member is Shared
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared Music As Image = Nothing
    Private Shared Looked As Boolean = False

    Public Shared Function ForMusic() As Image
        If Looked Then Return Music
        ' set before the attempt, so a missing or unreadable cover is tried only once and later
        ' calls get the cached Nothing
        Looked = True
        Try
            Dim P = IO.Path.Combine(Application.StartupPath, "Resources", "NoCover.png")
            If Not IO.File.Exists(P) Then Return Nothing
            Using L = Image.FromFile(P)
                ' copying into a new Bitmap lets L be disposed, which releases the lock that
                ' Image.FromFile keeps on the file
                Music = New Bitmap(L)
            End Using
        Catch ex As Exception
            Music = Nothing
        End Try
        Return Music
    End Function

    'shared cache around Named so each picture is read off disk only once
    Private Shared ReadOnly Carried As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function Named(ByVal FileName As String) As Image
        ' the lock makes the lookup, the load and the store one step, so two threads cannot load
        ' the same file twice; every caller gets the same cached Image object
        SyncLock Carried
            Dim B As Image = Nothing
            ' a cached Nothing also counts as a hit, so a file missing on the first request is
            ' never searched for again
            If Carried.TryGetValue(FileName, B) Then Return B
            For Each P In Places(FileName)
                Try
                    If Not IO.File.Exists(P) Then Continue For
                    Using L = Image.FromFile(P)
                        B = New Bitmap(L)
                    End Using
                    Exit For
                Catch ex As Exception
                    ' a corrupt file in one place falls through to the next candidate folder
                    B = Nothing
                End Try
            Next
            ' the result is stored even when it is Nothing
            Carried(FileName) = B
            Return B
        End SyncLock
    End Function

    'candidate places for an art file: the Resources folder under the app startup path and under the folder the running assembly lives in, searched in order until one holds the file
    Private Shared Function Places(ByVal FileName As String) As IEnumerable(Of String)
        Dim Candidates As New List(Of String)
        Try
            Candidates.Add(Application.StartupPath)
        Catch ex As Exception
        End Try
        Try
            Dim A = IO.Path.GetDirectoryName(GetType(Artwork).Assembly.Location)
            ' skipped when the assembly reports no location, which leaves the empty string
            If A <> "" Then Candidates.Add(A)
        Catch ex As Exception
        End Try
        ' Distinct drops the second folder when it matches the startup path, so the same file is
        ' not tried twice; the startup path stays first
        Return Candidates.Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(R) IO.Path.Combine(R, "Resources", FileName)).ToList()
    End Function

    Public Shared Function ForMidi() As Image
        Return Named("MIDI.png")
    End Function

    Public Shared Function ForQuality(ByVal Quality As AudioQuality, Optional ByVal Editing As Boolean = False) As Image
        ' the quality's ToString name is spliced into the file name, with an x added before .png
        ' when Editing is set
        Return Named("Disc " & Quality.ToString() & If(Editing, "x", "") & ".png")
    End Function

    Public Shared Function ForSoundEffect(Optional ByVal Editing As Boolean = False) As Image
        ' gives Disc SFX.png, or Disc SFXx.png when Editing is set
        Return Named("Disc SFX" & If(Editing, "x", "") & ".png")
    End Function

    Public Shared Function ForVideo() As Image
        Return Named("Video.png")
    End Function

    Public Shared Function ForWebPage() As Image
        Return Named("WebPage.png")
    End Function

    Public Shared Function ForWebsite() As Image
        Return Named("WebSite.png")
    End Function

    Public Shared Function ForWebsiteControl() As Image
        Return Named("WebSiteControl.png")
    End Function

    Public Shared Function ForWebGateways() As Image
        Return Named("WebGateways.png")
    End Function

    Public Shared Function ForWebDesign() As Image
        Return Named("WebDesign.png")
    End Function

    'carries a still picture into a square thumbnail framed as a film strip: a dark rounded backdrop, the picture centre-cropped to fill the middle, and a column of light sprocket squares down each side
    Public Shared Function Filmed(ByVal Picture As Image, ByVal Side As Integer) As Image
        If Picture Is Nothing OrElse Side <= 0 Then Return Nothing
        Try
            Dim B As Bitmap = New Bitmap(Side, Side, Imaging.PixelFormat.Format32bppPArgb)
            Using G = Graphics.FromImage(B)
                G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                G.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                G.Clear(Color.Transparent)
                ' corner radius is a twelfth of the side, e.g. Side 48 gives 4
                Dim R = Math.Max(1, Side \ 12)
                ' Side - 1 keeps the right and bottom edges of the path inside the bitmap
                Using Round = Rounded(New Rectangle(0, 0, Side - 1, Side - 1), R)
                    Using D As New SolidBrush(Color.FromArgb(28, 28, 28))
                        G.FillPath(D, Round)
                    End Using
                End Using
                'the picture sits between the strips, inset far enough to leave room for the sprockets
                Dim Margin = Math.Max(2, CInt(Side * 0.17))
                Dim Top = Math.Max(1, CInt(Side * 0.06))
                ' for Side 48, Margin is CInt(8.16) = 8 and Top is CInt(2.88) = 3, so Inner is 32
                ' wide and 42 tall starting at (8, 3)
                Dim Inner As New Rectangle(Margin, Top, Side - Margin * 2, Side - Top * 2)
                ' the larger ratio makes the picture cover Inner fully, so the overflow gets
                ' cropped; a 100x100 picture at Side 48 scales by 0.42 to 42x42 and is drawn from
                ' x = 3
                Dim Scale As Double = Math.Max(Inner.Width / Picture.Width, Inner.Height / Picture.Height)
                Dim DW As Integer = Math.Max(1, CInt(Math.Ceiling(Picture.Width * Scale)))
                Dim DH As Integer = Math.Max(1, CInt(Math.Ceiling(Picture.Height * Scale)))
                ' the clip trims the overflow so the picture does not paint over the sprocket
                ' columns
                G.SetClip(Inner)
                G.DrawImage(Picture, New Rectangle(Inner.Left + (Inner.Width - DW) \ 2, Inner.Top + (Inner.Height - DH) \ 2, DW, DH))
                G.ResetClip()
                Dim Cell = Math.Max(1, CInt(Side * 0.075))
                Dim Rows As Integer = If(Side >= 48, 5, If(Side >= 24, 3, 2))
                ' rows share the height between the top and bottom insets; Side 48 gives Gap 8.4
                ' and Cell CInt(3.6) = 4, so the first sprocket sits at Y = CInt(5.2) = 5, LeftX =
                ' 2 and RightX = 42
                Dim Gap As Double = CDbl(Side - Top * 2) / Rows
                Using Swatch As New SolidBrush(Color.FromArgb(235, 235, 235))
                    For I As Integer = 0 To Rows - 1
                        Dim Y As Integer = CInt(Top + Gap * I + (Gap - Cell) / 2)
                        Dim LeftX As Integer = (Margin - Cell) \ 2
                        Dim RightX As Integer = Side - Margin + (Margin - Cell) \ 2
                        ' cells under 4 pixels are filled as plain squares instead of rounded
                        ' paths
                        If Cell >= 4 Then
                            Using SL As Drawing2D.GraphicsPath = Rounded(New Rectangle(LeftX, Y, Cell, Cell), Math.Max(1, Cell \ 4))
                                G.FillPath(Swatch, SL)
                            End Using
                            Using SR As Drawing2D.GraphicsPath = Rounded(New Rectangle(RightX, Y, Cell, Cell), Math.Max(1, Cell \ 4))
                                G.FillPath(Swatch, SR)
                            End Using
                        Else
                            G.FillRectangle(Swatch, LeftX, Y, Cell, Cell)
                            G.FillRectangle(Swatch, RightX, Y, Cell, Cell)
                        End If
                    Next
                End Using
            End Using
            ' unlike Sized, nothing is cached here, so each call builds a new bitmap
            Return B
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function Rounded(ByVal Box As Rectangle, ByVal Radius As Integer) As Drawing2D.GraphicsPath
        Dim P As New Drawing2D.GraphicsPath()
        Dim D As Integer = Radius * 2
        ' a zero radius, or corners wider than the box, falls back to a plain rectangle so the
        ' arcs never overlap
        If D <= 0 OrElse D > Math.Min(Box.Width, Box.Height) Then
            P.AddRectangle(Box)
            Return P
        End If
        ' arcs run clockwise from the top-left corner, and GDI+ joins each arc to the next with a
        ' straight edge; CloseFigure adds the last edge up the left side
        P.AddArc(Box.Left, Box.Top, D, D, 180, 90)
        P.AddArc(Box.Right - D, Box.Top, D, D, 270, 90)
        P.AddArc(Box.Right - D, Box.Bottom - D, D, D, 0, 90)
        P.AddArc(Box.Left, Box.Bottom - D, D, D, 90, 90)
        P.CloseFigure()
        Return P
    End Function

    'fits a still picture into a transparent square of the given side, aspect kept and centred; cached per side in the caller's dictionary
    Public Shared Function Sized(ByVal Picture As Image, ByVal Side As Integer, ByVal Kept As Dictionary(Of Integer, Image)) As Image
        If Picture Is Nothing OrElse Side <= 0 Then Return Nothing
        ' the cache key is Side alone, so each dictionary stands for one picture; handing a
        ' different picture with the same dictionary returns the earlier image
        SyncLock Kept
            Dim B As Image = Nothing
            If Kept.TryGetValue(Side, B) Then Return B
            Try
                Dim Matted As Bitmap = New Bitmap(Side, Side, Imaging.PixelFormat.Format32bppPArgb)
                Using G = Graphics.FromImage(Matted)
                    G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    G.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                    G.Clear(Color.Transparent)
                    ' the smaller ratio keeps the whole picture inside the square; a 200x100
                    ' picture at Side 48 scales by 0.24 to 48x24 and is drawn at (0, 12)
                    Dim Scale As Double = Math.Min(CDbl(Side) / Picture.Width, CDbl(Side) / Picture.Height)
                    Dim DW As Integer = Math.Max(1, CInt(Picture.Width * Scale))
                    Dim DH As Integer = Math.Max(1, CInt(Picture.Height * Scale))
                    G.DrawImage(Picture, New Rectangle((Side - DW) \ 2, (Side - DH) \ 2, DW, DH))
                End Using
                B = Matted
            Catch ex As Exception
                B = Nothing
            End Try
            ' a failed render is cached as Nothing too, so that side is not retried
            Kept(Side) = B
            Return B
        End SyncLock
    End Function
End Class
