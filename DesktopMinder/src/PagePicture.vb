''' <summary>
''' A picture dropped on a page, taken as the page's own copy: a carried png,
''' the file exactly when a page can show its kind, else a png fit to the width
''' a page keeps.
''' </summary>
Friend NotInheritable Class PagePicture

    ''' <summary>The picture's bytes, the file exactly, or a png.</summary>
    Public ReadOnly Bytes As Byte()

    ''' <summary>The kind of what lies in Bytes.</summary>
    Public ReadOnly Mime As String

    ''' <summary>The alternative text a picture carries, taken from its file name.</summary>
    Public ReadOnly Alt As String

    ''' <summary>The widest a converted picture is brought to; a web page wants a width, not a camera's.</summary>
    Private Const Widest As Integer = 1600

    ''' <summary>The file kinds a page can show as they are, by extension.</summary>
    Private Shared ReadOnly Kinds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {".jpg", "image/jpeg"},
        {".jpeg", "image/jpeg"},
        {".jfif", "image/jpeg"},
        {".png", "image/png"},
        {".gif", "image/gif"},
        {".webp", "image/webp"},
        {".svg", "image/svg+xml"},
        {".bmp", "image/bmp"},
        {".avif", "image/avif"}}

    Private Sub New(NewBytes As Byte(), NewMime As String, NewAlt As String)
        Bytes = NewBytes
        Mime = NewMime
        Alt = NewAlt
    End Sub

    ''' <summary>Whether a load carries a picture a page keeps as its own, and the word that turns it away otherwise.</summary>
    Public Shared Function Would(Load As Handover, Held As Keys) As Landing
        If Load Is Nothing Then Return Landing.No("Nothing to drop")
        If Not Load.Documents.OfType(Of Document_Image).Any() Then Return Landing.No("Only pictures can be dropped on a page")
        ' A page only copies, so a drop with Control held, which asks for a copy, is taken as
        ' any other; the original stays where it is.
        Return Landing.Yes(DragDropEffects.Copy, "")
    End Function

    ''' <summary>Every picture a load carries, taken in its own bytes, ready to be given a place and a name on a page.</summary>
    Public Shared Function From(Load As Handover, Why As List(Of String)) As List(Of PagePicture)
        ' Why must be a list, since each refused or unreadable picture adds its reason to it.
        Dim Took As New List(Of PagePicture)
        If Load Is Nothing Then Return Took
        For Each Pic As Document_Image In Load.Documents.OfType(Of Document_Image)()
            ' A picture that fails adds a reason and the rest are still taken, so the list can be
            ' shorter than the load, or empty.
            Try
                Dim Picture As PagePicture = Taken(Pic, Why)
                If Picture IsNot Nothing Then Took.Add(Picture)
            Catch Ex As Exception
                Why.Add("A picture could not be read: " & Ex.Message)
            End Try
        Next
        Return Took
    End Function

    ''' <summary>One picture a page will own: a carried png, the file as it is when a page can show its kind, else a png of the bitmap fit to the width a page keeps.</summary>
    Private Shared Function Taken(Pic As Document_Image, Why As List(Of String)) As PagePicture
        ' A carried png is kept as it is, with no alt text; an empty one is turned away.
        If Pic.IsButterfly Then
            Dim Png As Byte() = Pic.CarriedPng()
            If Png Is Nothing OrElse Png.Length = 0 Then Why.Add("A picture could not be read.") : Return Nothing
            Return New PagePicture(Png, "image/png", "")
        End If
        Dim Path As String = Pic.Item.FullName
        Dim Alt As String = Said(IO.Path.GetFileNameWithoutExtension(Path))
        Dim Kind As String = Nothing
        ' A known extension is enough to keep the file as it is; its content is not decoded. Only
        ' other kinds are decoded and re-encoded.
        If Kinds.TryGetValue(IO.Path.GetExtension(Path), Kind) Then
            ' A showable kind is copied byte for byte, up to 30 MiB (31,457,280 bytes); a larger
            ' file is turned away with a reason, not an exception.
            If New IO.FileInfo(Path).Length > 30L * 1048576L Then Why.Add(IO.Path.GetFileName(Path) & " is too big to put on a page (" & 30L.ToString() & " MB at most).") : Return Nothing
            Return New PagePicture(IO.File.ReadAllBytes(Path), Kind, Alt)
        End If
        ' Any other kind is decoded and saved as a png fit to Widest; a failed decode adds a
        ' reason and gives Nothing.
        Using Whole As Image = Document_Image.Decoded(Path)
            If Whole Is Nothing Then Why.Add(IO.Path.GetFileName(Path) & " could not be read as a picture.") : Return Nothing
            Using Fitted As Bitmap = Fitted_(Whole)
                Using Out As New IO.MemoryStream()
                    Fitted.Save(Out, Imaging.ImageFormat.Png)
                    Return New PagePicture(Out.ToArray(), "image/png", Alt)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Whole brought onto a bitmap no wider than a page keeps, else an equal copy.</summary>
    Private Shared Function Fitted_(Whole As Image) As Bitmap
        ' Only the width is capped, and the height follows the same scale: 4000x3000 scales by 0.4
        ' to 1600x1200. A picture 1600 or narrower keeps its size.
        Dim Scale As Double = If(Whole.Width > Widest, Widest / Whole.Width, 1)
        ' Math.Max keeps each side at least 1 pixel, so a very thin picture never asks for a
        ' zero-sized bitmap.
        Dim Brought As New Bitmap(Math.Max(1, CInt(Whole.Width * Scale)),
                                  Math.Max(1, CInt(Whole.Height * Scale)),
                                  Imaging.PixelFormat.Format32bppArgb)
        Using G As Graphics = Graphics.FromImage(Brought)
            G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            G.DrawImage(Whole, 0, 0, Brought.Width, Brought.Height)
        End Using
        Return Brought
    End Function

    ''' <summary>The words a file name stands for, underscores and hyphens turned to spaces, runs of space said once.</summary>
    Private Shared Function Said(FileName As String) As String
        ' "my__holiday-photo" becomes "my holiday photo"; Nothing gives "".
        Return System.Text.RegularExpressions.Regex.Replace(If(FileName, "").Replace("_"c, " "c).Replace("-"c, " "c), "\s+", " ").Trim()
    End Function

End Class
