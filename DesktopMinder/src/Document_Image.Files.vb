' Reads picture files into bitmaps that belong to no stream, turned the way their EXIF orientation
' says. It makes thumbnails, marking those whose layer project is pending. It also carries the
' file commands that work on pictures on the disk: icons, the icon library, album covers and
' converting. Two shared caches, Fits and Quilled, are keyed by path, side and write times,
' guarded by SyncLock, and cleared whole when full. LoadDocument reads the file on a worker
' thread, then lets go of the old state through Forgotten before it sets Opened, Refusal and the
' OnDisk stamp. Engage and WrittenOver go on from there.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports FenreVel

Partial Public Class Document_Image

    ' The picture as read from the file, and why it may not be written back.
    Private Opened As Image, Refusal As String = ""
    ''' <summary>
    ''' Kept says whether the picture has been written here since it was opened. KeptAt says where
    ''' the file as it was went: "Recycle Bin", a file name, or "".
    ''' </summary>
    Private Kept As Boolean = False, KeptAt As String = ""
    ''' <summary>
    ''' The last write time and length of the file when it was last read or written here;
    ''' ChangedElsewhere compares against it.
    ''' </summary>
    Private OnDisk As (Modified As DateTime, Length As Long)

    Private Shared Function Stamped(FullPath As String) As (Modified As DateTime, Length As Long)
        Try
            Dim File As New IO.FileInfo(FullPath) : Return (File.LastWriteTimeUtc, File.Length)
        Catch Ex As Exception
            ' A missing or unreadable file gives a stamp with a minimum time and length -1, which
            ' no real file gives.
            Return (DateTime.MinValue, -1L)
        End Try
    End Function

    ' Thumbnails already made, and thumbnails marked as having pending changes.
    Private Shared ReadOnly Fits As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Thumbnails with the quill drawn on; this cache is cleared whole at 256 entries, and Fits at
    ''' 512.
    ''' </summary>
    Private Shared ReadOnly Quilled As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

    ' Reads a picture file into a free bitmap, turned the way its camera orientation says.
    Public Shared Function Decoded(FullPath As String) As Image
        Try
            ' An empty path or a missing file gives Nothing and does not throw.
            If String.IsNullOrEmpty(FullPath) OrElse Not IO.File.Exists(FullPath) Then Return Nothing
            ' An icon is read as its largest image. If that fails or finds none, it falls through
            ' to the ordinary decode.
            If FullPath.EndsWith(".ico", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Dim Icon As Image = Favicons.Largest(IO.File.ReadAllBytes(FullPath))
                    If Icon IsNot Nothing Then Return Icon
                Catch
                End Try
            End If
            Try
                Using Src As New IO.MemoryStream(IO.File.ReadAllBytes(FullPath))
                    Using Read As Image = Image.FromStream(Src)
                        Dim Full As Bitmap = Pixels.Freed(CType(Read, Bitmap))
                        Righted(Full, Read)
                        Return Full
                    End Using
                End Using
            Catch
                ' A file the framework cannot decode is passed to PictureConvert.
                Return PictureConvert.Decoded(FullPath)
            End Try
        Catch
            Return Nothing
        End Try
    End Function

    ' Turns the copy as the EXIF orientation tag of the picture read asks.
    Private Shared Sub Righted(Copy As Bitmap, Read As Image)
        Try
            ' Property 274 is the EXIF Orientation tag. A picture without it, or with value 1 or
            ' any unlisted value, is left as it is.
            If Not Read.PropertyIdList.Contains(274) Then Return
            Dim Orientation As Integer = BitConverter.ToUInt16(Read.GetPropertyItem(274).Value, 0)
            Select Case Orientation
                Case 2 : Copy.RotateFlip(RotateFlipType.RotateNoneFlipX)
                Case 3 : Copy.RotateFlip(RotateFlipType.RotateNoneFlipXY)
                Case 4 : Copy.RotateFlip(RotateFlipType.RotateNoneFlipY)
                Case 5 : Copy.RotateFlip(RotateFlipType.Rotate90FlipX)
                ' For example, value 6 turns the copy 90 degrees clockwise, so a 4000x3000 frame
                ' becomes 3000x4000.
                Case 6 : Copy.RotateFlip(RotateFlipType.Rotate90FlipNone)
                Case 7 : Copy.RotateFlip(RotateFlipType.Rotate90FlipY)
                Case 8 : Copy.RotateFlip(RotateFlipType.Rotate90FlipXY)
            End Select
        Catch
        End Try
    End Sub

    ' A picture whose layered changes are still pending gets a quill drawn in the corner of its thumbnail.
    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        Dim Thumb As Image = PlainThumbnail(FullPath, Side, OrIcon)
        ' Pictures of fewer than 24 pixels a side get no quill.
        If Thumb Is Nothing OrElse Side < 24 Then Return Thumb
        Try
            Dim Project As String = PictureProject.FolderFor(FullPath)
            ' Only a picture whose project folder exists and is pending gets the quill.
            If Project = "" OrElse Not IO.Directory.Exists(Project) OrElse Not PictureProject.IsPending(FullPath) Then Return Thumb
            ' The key holds both write times, so writing the picture or its instructions makes a
            ' new entry rather than finding a stale one.
            Dim Memo As String = FullPath & "|" & Side & "|" & Thumb.Width & "x" & Thumb.Height & "|" &
                IO.File.GetLastWriteTimeUtc(PictureProject.InstructionsIn(Project)).Ticks & "|" &
                IO.File.GetLastWriteTimeUtc(FullPath).Ticks
            SyncLock Quilled
                Dim Found As Image = Nothing
                If Quilled.TryGetValue(Memo, Found) AndAlso Found IsNot Nothing Then Return Found
            End SyncLock
            ' The quill is drawn on a new bitmap, leaving Thumb itself unchanged, since Thumb may
            ' be held in the Fits cache.
            Dim Marked As New Bitmap(Thumb.Width, Thumb.Height, PixelFormat.Format32bppArgb)
            Using G As Graphics = Graphics.FromImage(Marked)
                G.DrawImage(Thumb, 0, 0, Thumb.Width, Thumb.Height)
                DrawQuill(G, New Rectangle(0, 0, Thumb.Width, Thumb.Height))
            End Using
            SyncLock Quilled
                If Quilled.Count >= 256 Then Quilled.Clear()
                Quilled(Memo) = Marked
            End SyncLock
            Return Marked
        Catch
            ' Any failure gives the plain thumbnail.
            Return Thumb
        End Try
    End Function

    ' Draws the quill mark in the bottom right corner of the area.
    Friend Shared Sub DrawQuill(Ink As Graphics, Area As Rectangle)
        ' The mark is a third of the shorter side, at least 10. For example, for a 96x64 thumbnail
        ' Span is 64\3 = 21, and the mark sits at Right-22, Bottom-22.
        Dim Span As Integer = Math.Max(10, Math.Min(Area.Width, Area.Height) \ 3)
        Dim X As Integer = Area.Right - Span - 1, Y As Integer = Area.Bottom - Span - 1
        ' The caller's smoothing mode is kept and put back at the end, since the Graphics is not
        ' this method's.
        Dim Held As SmoothingMode = Ink.SmoothingMode : Ink.SmoothingMode = SmoothingMode.AntiAlias
        Using Ground As New SolidBrush(Color.FromArgb(235, 255, 255, 255)), Edge As New Pen(Color.FromArgb(150, 90, 90, 90), Math.Max(1.0F, Span / 16.0F))
            Ink.FillEllipse(Ground, X, Y, Span, Span)
            Ink.DrawEllipse(Edge, X, Y, Span - 1, Span - 1)
        End Using
        ' Maps a point given as a fraction of the mark's square into area coordinates, so the
        ' quill scales with Span.
        Dim At As Func(Of Double, Double, PointF) = Function(U As Double, V As Double) New PointF(CSng(X + U * Span), CSng(Y + V * Span))
        Using Stroke As New GraphicsPath
            ' Two curves between the same two points close the quill's body.
            Stroke.AddBezier(At(0.2, 0.82), At(0.2, 0.4), At(0.5, 0.18), At(0.82, 0.16))
            Stroke.AddBezier(At(0.82, 0.16), At(0.78, 0.5), At(0.5, 0.78), At(0.2, 0.82))
            Using Body As New SolidBrush(Color.FromArgb(255, 40, 70, 120)), Point As New Pen(Color.White, Math.Max(1.0F, Span / 20.0F))
                Ink.FillPath(Body, Stroke)
                Ink.DrawLine(Point, At(0.24, 0.78), At(0.74, 0.24))
            End Using
        End Using
        Ink.SmoothingMode = Held
    End Sub

    ' The shell's thumbnail when it has one, else the picture itself made small.
    Private Function PlainThumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        ' The shell is asked only for sides up to 256 and never for icons. Icons are decoded here,
        ' so that Decoded picks their largest image.
        If Side <= 256 AndAlso Not FullPath.EndsWith(".ico", StringComparison.OrdinalIgnoreCase) Then
            Dim Shown As Image = FileItem.ShellPicture(FullPath, Side, False)
            If Shown IsNot Nothing Then Return Shown
        End If
        Dim Memo As String = FullPath & "|" & Side
        ' When the write time cannot be read, the key is just the path and side.
        Try : Memo = Memo & "|" & IO.File.GetLastWriteTimeUtc(FullPath).Ticks : Catch : End Try
        SyncLock Fits
            Dim Found As Image = Nothing
            If Fits.TryGetValue(Memo, Found) AndAlso Found IsNot Nothing Then Return Found
        End SyncLock
        Dim Small As Image = Nothing
        Try
            Using Fresh As Image = Decoded(FullPath)
                If Fresh IsNot Nothing Then Small = Artwork.Sized(Fresh, Side, New Dictionary(Of Integer, Image))
            End Using
        Catch
            Small = Nothing
        End Try
        ' When nothing could be decoded, the base thumbnail is used and nothing is cached.
        If Small Is Nothing Then Return MyBase.Thumbnail(FullPath, Side, OrIcon)
        SyncLock Fits
            If Fits.Count >= 512 Then Fits.Clear()
            Fits(Memo) = Small
        End SyncLock
        Return Small
    End Function

    ' Makes an icon beside each picture selected.
    Private Shared Sub Iconised(S As Menu_Selection)
        Dim Parent As IWin32Window = GeneralCommands.Window_(S.Owner)
        Dim Files As List(Of String) = S.Paths.ToList
        ' Files that would be written over. A picture that is already .ico is left out, since
        ' ChangeExtension gives its own path.
        Dim Have As List(Of String) = Files.Where(Function(P) Not String.Equals(IO.Path.ChangeExtension(P, ".ico"), P, StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(IO.Path.ChangeExtension(P, ".ico"))).ToList
        ' One question covers every icon already there; No cancels the whole command.
        If Have.Count > 0 AndAlso Not SuperMessages.AskBox(
            If(Have.Count = 1, IO.Path.GetFileName(IO.Path.ChangeExtension(Have(0), ".ico")) & " is", CStr(Have.Count) & " of the icons are") &
            " already there. Replace?", "Create Icon", MessageBoxIcon.Question) Then Exit Sub
        Dim Failed As New List(Of String)
        Using New Busy(False)
            For Each F In Files
                Dim Into As String = IO.Path.ChangeExtension(F, ".ico")
                ' .ico files in the selection are skipped rather than written over themselves.
                If Not String.Equals(Into, F, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not PictureConvert.ToIcon(F, Into, Nothing) Then Failed.Add(IO.Path.GetFileName(F))
            Next
        End Using
        If Failed.Count > 0 Then
            ' At most twelve names are listed, with "..." when more failed.
            MessageBox.Show(Parent, "No icon could be made from:" & ControlChars.NewLine & ControlChars.NewLine &
                            String.Join(ControlChars.NewLine, Failed.Take(12)) & If(Failed.Count > 12, ControlChars.NewLine & "...", ""),
                            "Create Icon", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Try : S.Changed() : Catch : End Try
    End Sub

    ' Copies or moves the icons selected into the icon library.
    Private Shared Sub Shelved(S As Menu_Selection, Moving As Boolean)
        Dim Parent As IWin32Window = GeneralCommands.Window_(S.Owner)
        Dim Failed As New List(Of String)
        Using New Busy(False)
            For Each F In S.Paths.ToList
                Dim Made As String = ""
                ' Bring returns "" on failure, with the reason in Made.
                If IconLibrary.Bring(F, "", Made) = "" Then
                    Failed.Add(IO.Path.GetFileName(F) & ": " & Made)
                ElseIf Moving Then
                    Try
                        ' When moving, the original is deleted only after it has been copied, and
                        ' its attributes are cleared first so that a read-only file can be
                        ' removed.
                        Desktop_General.Discarding({F}) : IO.File.SetAttributes(F, IO.FileAttributes.Normal) : IO.File.Delete(F)
                    Catch
                        Failed.Add(IO.Path.GetFileName(F) & ": copied, but could not be removed from here")
                    End Try
                End If
            Next
        End Using
        If Failed.Count > 0 Then
            MessageBox.Show(Parent, "Not every icon went into the library:" & ControlChars.NewLine & ControlChars.NewLine &
                            String.Join(ControlChars.NewLine, Failed.Take(12)) & If(Failed.Count > 12, ControlChars.NewLine & "...", ""),
                            If(Moving, "Move to Icon Library", "Copy to Icon Library"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Try : S.Changed() : Catch : End Try
    End Sub

    ' The recordings in the picture's folder that it can be the album cover of.
    Public Shared Function RecordingsBeside(PicturePath As String) As List(Of String)
        Return Albums.RecordingsBeside(PicturePath)
    End Function

    ' Puts the picture into each recording as its cover, and says how many would not take it.
    Public Shared Function SetAlbumCover(PicturePath As String, Recordings As IEnumerable(Of String)) As Integer
        Dim Bytes As Byte(), Mime As String, Failed As Integer
        ' When the picture cannot be read, every recording counts as failed; Nothing counts as
        ' none.
        Try : Bytes = IO.File.ReadAllBytes(PicturePath) : Catch : Return If(Recordings Is Nothing, 0, Recordings.Count) : End Try
        Mime = TagFields.MimeOf(PicturePath) : Failed = 0
        For Each Recording In If(Recordings, Array.Empty(Of String)())
            If Not TagFields.SetCover(Recording, Bytes, Mime) Then Failed += 1
        Next
        Return Failed
    End Function

    Private Function Own_(S As Menu_Selection) As Boolean
        ' True only while editing, with one item selected that is this document's own file.
        Return _History IsNot Nothing AndAlso Item IsNot Nothing AndAlso S.Single_ AndAlso _
            String.Equals(S.First, Item.FullName, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Commands that work on the file are held back while this picture has changes not yet written.
    Private Sub Waits(S As Menu_Selection, Made As Menu_Item)
        ' Only a single selection of this document's own file, with changes still to write, is
        ' held back.
        If Own_(S) AndAlso Owing Then
            Made.Enabled = False
            Made.Tip = "Write the changes first: this works on the file as it is saved."
        End If
    End Sub

    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        Dim Menu As Menu_List = Declared.Document_Commands
        ' History commands are offered only when the selection is this document's own file.
        HistoryMenu.Add_To(Declared, Function(S As Menu_Selection) If(Own_(S), CType(Me, IHistoryOwner), Nothing))
        Menu.Add_Separator(Nothing)
        Menu.Add_With("Resize...",
            Sub(S As Menu_Selection)
                If Not ImageResizer.Resize(S.Paths, S.Owner, S.After_Change) Then
                    MessageBox.Show(GeneralCommands.Window_(S.Owner), "Image Resizer could not be started.", "Resize", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End Sub,
            Function(S As Menu_Selection) S.Count > 0).Refresh =
            Sub(S As Menu_Selection, Made As Menu_Item)
                ' Waits runs after the readiness check, so unwritten changes disable the command
                ' even when Image Resizer is ready.
                Made.Enabled = ImageResizer.Ready
                Made.Tip = If(ImageResizer.Ready, "", "Needs PowerToys, with Image Resizer")
                Waits(S, Made)
            End Sub

        Menu.Add_Separator(Nothing)
        ' Shelf is added twice, once for a single icon and once for several. Each set is offered
        ' only for its own count, so at most one set shows.
        Shelf(Menu, True)
        Menu.Add_Separator(Nothing)

        Menu.Add_With("Set as Desktop Background", Sub(S As Menu_Selection) Desktop_General.Around(S.Owner)?.WearCopyOf(S.First), Function(S As Menu_Selection) S.Single_).Refresh = AddressOf Waits
        ' The command is offered only when the picture's folder holds recordings.
        Menu.Add_With("Set as Album Cover", AddressOf Cover_Album, Function(S As Menu_Selection) S.Single_ AndAlso Album(S).Count > 0).Refresh = AddressOf Waits
        Dim ConvertTo As Menu_Item = Menu.Submenu("Convert to")
        ConvertTo.Offered = Function(S As Menu_Selection) S.Count > 0
        ConvertTo.Make_Submenus = AddressOf Convert_Kinds
        ConvertTo.Refresh = AddressOf Waits
        Menu.Add_Separator(Nothing)
        Shelf(Menu, False)
    End Sub

    Private Shared Sub Shelf(Block As Menu_List, One As Boolean)
        ' Offered only when every path is an .ico file and none is in the library already.
        Dim Offers As Func(Of Menu_Selection, Boolean) = Function(S) S.Count > 0 AndAlso S.Single_ = One AndAlso S.Paths.All(Function(P) P.EndsWith(".ico", StringComparison.OrdinalIgnoreCase)) AndAlso Not S.Paths.Any(AddressOf IconLibrary.Holds)
        Block.Add_With("Copy to Icon Library", Sub(S As Menu_Selection) Shelved(S, False), Offers)
        Block.Add_With("Move to Icon Library", Sub(S As Menu_Selection) Shelved(S, True), Offers)
    End Sub

    Private Shared Function Album(S As Menu_Selection) As List(Of String)
        ' The recordings are looked up through S.Known under the key "album", found by
        ' RecordingsBeside.
        Return S.Known(Of List(Of String))("album", Function() RecordingsBeside(S.First))
    End Function

    Private Shared Sub Cover_Album(S As Menu_Selection)
        Dim Parent As IWin32Window = GeneralCommands.Window_(S.Owner)
        Dim Members As List(Of String) = Album(S)
        If MessageBox.Show(Parent, "Put " & IO.Path.GetFileName(S.First) & " into the " & Members.Count &
                           If(Members.Count = 1, " recording", " recordings") & " in this folder as the cover, in place of any cover they have?",
                           "Set as Album Cover", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Dim Missed As Integer
        Using New Busy(False)
            Missed = SetAlbumCover(S.First, Members)
        End Using
        If Missed > 0 Then MessageBox.Show(Parent, Missed & " of the recordings would not take the cover.", "Set as Album Cover", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Try : S.Changed() : Catch : End Try
    End Sub

    ' The kinds a picture can be converted to; several pictures at once can only be made into icons.
    Private Shared Function Convert_Kinds(S As Menu_Selection) As IEnumerable(Of Menu_Item)
        Dim Adds As New Menu_List
        ' Several pictures can only be made into icons, each beside its picture.
        If Not S.Single_ Then
            Adds.Add("Icon (.ico)", Sub() Iconised(S), True, "")
            Return Adds
        End If
        Dim Changed As String = S.First
        Dim First As PictureConvert.Kind = PictureConvert.KindOf(Changed)
        For Each Kind_ As PictureConvert.Kind In PictureConvert.Kinds
            ' The picture's own kind is not offered.
            If Kind_ IsNot First Then
                Adds.Add(Kind_.Caption & " (" & Kind_.Extension & ")",
                         Sub()
                             If Kind_.Extension = ".ico" Then
                                 Iconised(S)
                             Else
                                 ' A plain conversion uses quality 90 and keeps the file's
                                 ' metadata.
                                 Convert(Changed, PictureConvert.Beside(Changed, Kind_), 90, False, S.Owner, S.After_Change)
                             End If
                         End Sub, True, "")
            End If
        Next
        For Each Entry As FileConversions.Entry In FileConversions.For_(Changed)
            Adds.Add(Entry.Caption, Sub() FileConversions.Convert(Entry, Changed, S.Owner), True, "")
        Next
        Adds.Add_Separator(Nothing)
        Adds.Add("Any...",
                 Sub()
                     Dim Choice As ConvertDialog.Choice = ConvertDialog.Ask(S.Owner, Changed)
                     If Choice IsNot Nothing Then Convert(Changed, Choice.Target, Choice.Quality, Choice.Strip, S.Owner, S.After_Change)
                 End Sub, True, "")
        Adds.Add("Options...",
                 Sub()
                     ' A result other than "" means something was written, so the selection is
                     ' refreshed.
                     If ConvertOptions.Ask(S.Owner, Changed) <> "" Then
                         Try
                             S.Changed()
                         Catch
                         End Try
                     End If
                 End Sub, True, "Convert with a preview: the kind, quality, bit depth, color and watermarks, and the size the file will be.")
        Return Adds
    End Function

    ' Writes the picture as another kind of file, asking before it writes over another file.
    Public Shared Async Sub Convert(FullPath As String, Target As String, Quality As Integer, Strip As Boolean, Owner As Control, AfterChange As Action)
        If String.IsNullOrEmpty(Target) Then Exit Sub
        ' Converting a file to its own path does not ask about writing over.
        Dim Same As Boolean = String.Equals(Target, FullPath, StringComparison.OrdinalIgnoreCase)
        If IO.File.Exists(Target) AndAlso Not Same AndAlso
           MessageBox.Show(Owner, IO.Path.GetFileName(Target) & " already exists." & ControlChars.NewLine & ControlChars.NewLine & "Overwrite it?",
                           "Convert", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Dim Did As Boolean = False
        Using New Busy(False)
            Try
                ' The conversion runs on a worker thread, and an exception counts as a failure.
                Did = Await Task.Run(Function() PictureConvert.Convert(FullPath, Target, Quality, Strip))
            Catch
                Did = False
            End Try
        End Using
        If Not Did Then
            MessageBox.Show(Owner, "The picture could not be written as " & IO.Path.GetFileName(Target) & ".", "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Try
            ' The change callback runs whether or not the conversion worked; its errors are
            ' swallowed.
            AfterChange?.Invoke()
        Catch
        End Try
    End Sub

    Public Overrides Function Columns() As IEnumerable(Of FolderColumn)
        Return {
            FolderColumn.Shell("Rating", "Rating", "Rating", FolderColumns.RankRating, HorizontalAlignment.Left, 90, False, FileKind.Picture),
            FolderColumn.Shell("Tags", "Tags", "Tags", 42, HorizontalAlignment.Left, 140, False, FileKind.Picture),
            FolderColumn.Shell("DateTaken", "Date taken", "Date taken", FolderColumns.RankTaken, HorizontalAlignment.Left, 140, False, FileKind.Picture),
            FolderColumn.Shell("Dimensions", "Dimensions", "Dimensions", 295, HorizontalAlignment.Left, 100, False, FileKind.Picture),
            Bare(FolderColumn.Shell("FrameWidth", "Width", "Width", FolderColumns.RankWidth, HorizontalAlignment.Right, 80, False, FileKind.Picture)),
            Bare(FolderColumn.Shell("FrameHeight", "Height", "Height", FolderColumns.RankHeight, HorizontalAlignment.Right, 80, False, FileKind.Picture)),
            FolderColumn.Shell("Resolution", "Resolution", "Horizontal resolution", 312, HorizontalAlignment.Right, 80, False, FileKind.Picture),
            FolderColumn.Shell("ColorDepth", "Color depth", "Bit depth", 314, HorizontalAlignment.Right, 80, False, FileKind.Picture),
            FolderColumn.Shell("CameraMaker", "Camera maker", "Camera maker", FolderColumns.RankCamera, HorizontalAlignment.Left, 110, False, FileKind.Picture),
            FolderColumn.Shell("CameraModel", "Camera model", "Camera model", 402, HorizontalAlignment.Left, 130, False, FileKind.Picture),
            ByFigure(FolderColumn.Shell("FStop", "F-stop", "F-stop", 404, HorizontalAlignment.Right, 60, False, FileKind.Picture)),
            ByFigure(FolderColumn.Shell("ExposureTime", "Exposure time", "Exposure time", 406, HorizontalAlignment.Right, 90, False, FileKind.Picture)),
            ByFigure(FolderColumn.Shell("ISOSpeed", "ISO speed", "ISO speed", 408, HorizontalAlignment.Right, 70, False, FileKind.Picture)),
            FolderColumn.Shell("FocalLength", "Focal length", "Focal length", 410, HorizontalAlignment.Right, 80, False, FileKind.Picture)}
    End Function

    ' A column whose values are tidied to their bare number.
    Private Shared Function Bare(Column As FolderColumn) As FolderColumn
        Column.Tidy = AddressOf FolderColumns.Number : Return Column
    End Function

    ' A column sorted by the figure in its values.
    Private Shared Function ByFigure(Column As FolderColumn) As FolderColumn
        Column.Measure = AddressOf FolderColumns.Figure : Return Column
    End Function

    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        ' Extra picture facts are given only for exactly one item that is a real file.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse Items(0) Is Nothing OrElse Items(0).IsShellItem Then Exit Sub
        Dim Group As PropertyGroup = Sheet.GroupNamed("Picture")
        Group.AddPicture("Preview", Items(0).FullName, Nothing, "")
        ' The document's own open file gives the size of the picture in memory, which may differ
        ' from the file on the disk.
        If Item IsNot Nothing AndAlso Picture IsNot Nothing AndAlso String.Equals(Item.FullName, Items(0).FullName, StringComparison.OrdinalIgnoreCase) Then
            Group.Add("Size", Picture.Width & " x " & Picture.Height) : Exit Sub
        End If
        Try
            ' ReadWrite sharing lets a file open elsewhere be read. Turning off color management
            ' and data validation keeps the read to the size and format.
            Using File As New IO.FileStream(Items(0).FullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), Read As Image = Image.FromStream(File, False, False)
                Group.Add("Size", Read.Width & " x " & Read.Height) : Group.Add("Format", Named(Read.RawFormat))
            End Using
        Catch
        End Try
    End Sub

    Private Shared Function Named(Format As ImageFormat) As String
        If Format.Equals(ImageFormat.Jpeg) Then Return "JPEG"
        If Format.Equals(ImageFormat.Png) Then Return "PNG"
        If Format.Equals(ImageFormat.Gif) Then Return "GIF"
        If Format.Equals(ImageFormat.Bmp) Then Return "BMP"
        If Format.Equals(ImageFormat.Tiff) Then Return "TIFF"
        If Format.Equals(ImageFormat.Icon) Then Return "Icon"
        Return "Picture"
    End Function

    ' Reads the picture file off the UI thread, with the reason it may not be written back.
    Protected Overrides Async Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return False
        Dim FullPath As String = NewItem.FullName
        Dim Read As Image = Nothing
        Dim Why As String = ""
        Using New Busy(False)
            Try
                Read = Await Task.Run(Function()
                                          ' The reason the file may not be written is found on the
                                          ' worker thread too, and the closure hands it out
                                          ' through Why.
                                          Why = PictureFile.Unwritable(FullPath)
                                          Return Decoded(FullPath)
                                      End Function)
            Catch
                Read = Nothing
            End Try
        End Using
        If Read Is Nothing Then Return False
        ' The document or its canvas may have gone while reading; the picture is disposed rather
        ' than kept.
        If IsDisposed OrElse Canvas Is Nothing OrElse Canvas.IsDisposed Then
            Read.Dispose()
            Return False
        End If
        Forgotten()
        Opened = Read
        Refusal = Why
        ' The stamp taken here is what ChangedElsewhere compares against until the next write.
        OnDisk = Stamped(FullPath)
        Canvas.Picture = Opened
        If Mode_ = DocumentMode.Edit Then Engage()
        Told()
        Return True
    End Function

End Class
