''' <summary>
''' A quality tally — the four ledger counters, kept in a little pie
''' chart (XQ gold, HQ silver, SQ black, LQ clay). Count each track's
''' quality into it, or read a folder's desktop.ini tally back out, and
''' turn the result into a folder icon that stamps the ledger at a glance.
''' The tally itself also lives readable in the desktop.ini
''' [NorbeniaAudio] section, so the icon is only ever the pretty outside.
''' </summary>
Public Class QualityTally

    ''' <summary>The desktop.ini section the tally's counters live under.</summary>
    Public Const TallySection As String = "NorbeniaAudio"
    ''' <summary>The folder's desktop.ini — home of the tally, the icon reference, and the infotip.</summary>
    Public Const DesktopIni As String = "desktop.ini"
    ''' <summary>The icon Windows draws for the folder.</summary>
    Public Const IconFile As String = "Folder.ico"

    ''' <summary>Icon frames this size or larger show the folder's cover art, when it has one, rather than the chart.</summary>
    Private Const CoverFromEdge As Integer = 256
    Private Shared ReadOnly IconSizes As Integer() = {256, 128, 64, 48, 32, 16}
    Private Shared ReadOnly CoverNames As String() = {"cover", "front"}
    ''' <summary>
    ''' Images with these names are never candidates, not even as the largest-image fallback.
    ''' </summary>
    Private Shared ReadOnly NotACover As String() = {"folder", "albumart", "albumartsmall"}
    Private Shared ReadOnly ImageExtensions As String() = {".jpg", ".jpeg", ".png", ".bmp", ".gif"}

    ''' <summary>The tally, box by box.</summary>
    Public ReadOnly Property Chart As PieChart
    ''' <summary>The shimmer image handed to each tally's chart.</summary>
    Private Shared _Shimmer As Image

    ''' <summary>Begin a tally — one empty box per quality.</summary>
    Public Sub New()
        _Chart = New PieChart(Shimmer)
        ' Slices are read by AudioQuality value throughout this class, so these four adds must
        ' stay in that enum's order.
        _Chart.Add(Color.Gold, "XQ", 0)
        _Chart.Add(Color.Silver, "HQ", 0)
        _Chart.Add(Color.Black, "SQ", 0)
        _Chart.Add(Color.SandyBrown, "LQ", 0)
    End Sub

    ''' <summary>Add Count tracks of this Grade to the tally.</summary>
    Public Sub Add(Grade As SuperAudio.AudioQuality, Optional Count As Single = 1)
        _Chart.Slices(Grade).Value += Count
    End Sub

    ''' <summary>Add one track to the tally by its bitrate, when a bitrate is known.</summary>
    Public Sub AddBitrate(Kbps As Integer)
        ' Zero or negative means the bitrate is unknown, and the track is not counted.
        If Kbps > 0 Then Add(SuperAudio.Extensions.QualityOf(Kbps))
    End Sub

    ''' <summary>Add one audio file to the tally, when its quality can be heard.</summary>
    Public Sub AddTrack(File As IO.FileInfo)
        ' A file that cannot be opened or read is left out silently, so the tally simply ends
        ' one track short.
        Try
            Using Decode = TagLib.File.Create(File.FullName)
                Dim Kbps = SuperAudio.Extensions.BitrateOf(File, Decode.Properties)
                ' An unknown bitrate skips the track rather than counting it as the lowest
                ' grade.
                If Kbps <= 0 Then Exit Sub
                ' Properties may be Nothing. Sample rate and bit depth then go in as 0.
                Dim Hz = If(Decode.Properties Is Nothing, 0, Decode.Properties.AudioSampleRate)
                Dim Bits = If(Decode.Properties Is Nothing, 0, Decode.Properties.BitsPerSample)
                Add(SuperAudio.Extensions.QualityOf(Kbps, SuperAudio.Extensions.LosslessKind(File, Decode.Properties), Hz, Bits))
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Add each one-step-down subfolder's stamped ledger to this tally.</summary>
    Public Sub AddSubfolderTallies(Folder As IO.DirectoryInfo)
        Dim Subfolders As System.Collections.Generic.IEnumerable(Of IO.DirectoryInfo)
        Try
            ' ToList lists the folder inside the Try, so a folder that cannot be listed adds
            ' nothing instead of failing partway.
            Subfolders = Folder.EnumerateDirectories.ToList
        Catch ex As Exception
            Exit Sub
        End Try
        For Each Subfolder In Subfolders
            ' Only a subfolder's stamped desktop.ini counts, never its files. A subfolder that
            ' was never stamped adds nothing.
            Dim SubTally = ReadTally(Subfolder)
            If SubTally Is Nothing Then Continue For
            For Each Grade As SuperAudio.AudioQuality In System.Enum.GetValues(GetType(SuperAudio.AudioQuality))
                _Chart.Slices(Grade).Value += SubTally.Chart.Slices(Grade).Value
            Next
        Next
    End Sub

    ''' <summary>The tally's weight across every box.</summary>
    Public ReadOnly Property Total As Single
        Get
            Return _Chart.Total
        End Get
    End Property

    ''' <summary>The tally as words, for the infotip.</summary>
    Public Overrides Function ToString() As String
        Return _Chart.ToString()
    End Function

    ''' <summary>Whether a file is one of the audio files the tally counts.</summary>
    Public Shared Function IsAudioFile(File As IO.FileInfo) As Boolean
        Return FileKinds.IsRecording(File.FullName) OrElse String.Equals(File.Extension, ".mp4", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Count a folder's audio files into a tally. With IncludeSubfolders,
    ''' also fold in the stamped ledgers of the one-step-down subfolders.</summary>
    Public Shared Function GradeFolder(Folder As IO.DirectoryInfo, Optional IncludeSubfolders As Boolean = False) As QualityTally
        Dim Tally As New QualityTally
        Try
            ' A listing error partway through stops counting, but tracks already added stay in
            ' the tally.
            For Each File As IO.FileInfo In Folder.EnumerateFiles
                If IsAudioFile(File) Then Tally.AddTrack(File)
            Next
        Catch ex As Exception
        End Try
        If IncludeSubfolders Then Tally.AddSubfolderTallies(Folder)
        Return Tally
    End Function

    ''' <summary>Read a folder's tally back from its desktop.ini — Nothing when
    ''' the folder carries no readable ledger.</summary>
    Public Shared Function ReadTally(Folder As IO.DirectoryInfo) As QualityTally
        Dim Ini = IO.Path.Combine(Folder.FullName, DesktopIni)
        If Not IO.File.Exists(Ini) Then Return Nothing
        Try
            Using S As New Settings(Ini)
                Dim Tally As New QualityTally
                Dim Any = False
                For Each Grade As SuperAudio.AudioQuality In System.Enum.GetValues(GetType(SuperAudio.AudioQuality))
                    Dim N As Single
                    ' Counts are stored under each grade's enum name, so renaming an
                    ' AudioQuality member orphans every stored value. Missing, unparseable,
                    ' zero or negative values are skipped.
                    If Single.TryParse(S.GetValue(TallySection, Grade.ToString, "0"), N) AndAlso N > 0 Then
                        Tally.Chart.Slices(Grade).Value += N
                        Any = True
                    End If
                Next
                ' A ledger of all zeros comes back Nothing, the same as no ledger at all.
                Return If(Any, Tally, Nothing)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Stamp the tally onto a folder — the Folder.ico, the infotip, the
    ''' hidden ico, and the system attribute.</summary>
    Public Sub Stamp(Folder As IO.DirectoryInfo)
        ' An empty tally leaves the folder untouched. If SaveIcon throws, the metadata and
        ' attributes are not written either.
        If Total = 0 Then Exit Sub
        SaveIcon(IO.Path.Combine(Folder.FullName, IconFile), Folder)
        WriteMetadata(Folder)
        ApplyAttributes(Folder)
    End Sub

    ''' <summary>Write the tally into the desktop.ini [NorbeniaAudio] section —
    ''' the counters, plus the icon reference and infotip Explorer draws
    ''' from. The [.ShellClassInfo] is the one Explorer reads.</summary>
    Private Sub WriteMetadata(Folder As IO.DirectoryInfo)
        Using S As New Settings(IO.Path.Combine(Folder.FullName, DesktopIni))
            ' Explorer takes the icon from [.ShellClassInfo], where ",0" names the first icon
            ' in the file.
            S.SetValue(".ShellClassInfo", "IconResource", IconFile & ",0")
            S.SetValue(".ShellClassInfo", "InfoTip", ToString)

            For Each Grade As SuperAudio.AudioQuality In System.Enum.GetValues(GetType(SuperAudio.AudioQuality))
                ' CInt rounds half to even, so fractional counts are stored rounded. For
                ' example 2.5 tracks is written as 2 and 3.5 as 4.
                S.SetValue(TallySection, Grade.ToString, CInt(_Chart.Slices(Grade).Value).ToString)
            Next
            S.Save(False)
        End Using
    End Sub

    ''' <summary>Post-save: hide the ico, flag the folder as a system folder.
    ''' The ini is left visible.</summary>
    Private Shared Sub ApplyAttributes(Folder As IO.DirectoryInfo)
        Try
            Dim Ico = IO.Path.Combine(Folder.FullName, IconFile)
            ' SetAttributes replaces every attribute, so the ico ends up Hidden alone, with
            ' ReadOnly or Archive cleared.
            If IO.File.Exists(Ico) Then IO.File.SetAttributes(Ico, IO.FileAttributes.Hidden)
            ' The DirectoryInfo caches attributes, so it is refreshed before they are OR-ed.
            ' Explorer only applies a desktop.ini to a folder marked System or ReadOnly.
            Folder.Refresh()
            Folder.Attributes = Folder.Attributes Or IO.FileAttributes.System
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Build the tally's icon frames (cover art at the largest sizes,
    ''' the chart below) in memory, then write them — the old icon's
    ''' attributes cleared first.</summary>
    Private Sub SaveIcon(IconPath As String, Folder As IO.DirectoryInfo)
        Dim Frames As New List(Of Bitmap)
        Dim Cover = CoverArt(Folder)
        Try
            For Each Edge In IconSizes
                ' Only the 256 frame can take the cover. Without a cover, every size is the
                ' chart.
                If Edge >= CoverFromEdge AndAlso Cover IsNot Nothing Then
                    Frames.Add(CoverFrame(Cover, Edge))
                Else
                    Frames.Add(_Chart.Image(New Size(Edge, Edge), _Chart.Overlay))
                End If
            Next
            ' An icon from an earlier stamp was left Hidden by ApplyAttributes. Resetting it
            ' to Normal first lets the writer replace it.
            If IO.File.Exists(IconPath) Then IO.File.SetAttributes(IconPath, IO.FileAttributes.Normal)
            Using Writer As New IconStreamWriter(IconPath)
                For Each Frame In Frames
                    Writer.Add(Frame)
                Next
                Writer.Write()
            End Using
        Finally
            ' The cover and the frames are disposed even when writing fails.
            Cover?.Dispose()
            For Each Frame In Frames
                Frame.Dispose()
            Next
        End Try
    End Sub

    ''' <summary>Fit a cover to a small square frame for the folder ico — the
    ''' middle square crop, scaled to Edge at 96 dpi.</summary>
    Private Shared Function CoverFrame(Cover As Image, Edge As Integer) As Bitmap
        Dim Frame As New Bitmap(Edge, Edge, Imaging.PixelFormat.Format32bppArgb)
        Frame.SetResolution(96, 96)
        Using G = Graphics.FromImage(Frame)
            G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            G.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            ' This takes the middle square. For example, a 600×500 cover gives Side 500, read
            ' from x 50, y 0.
            Dim Side = Math.Min(Cover.Width, Cover.Height)
            G.DrawImage(Cover,
                        New Rectangle(0, 0, Edge, Edge),
                        (Cover.Width - Side) \ 2, (Cover.Height - Side) \ 2, Side, Side,
                        GraphicsUnit.Pixel)
        End Using
        Return Frame
    End Function

    ''' <summary>The folder's albumart, straight off disk — a cover or front
    ''' image first, else the largest image. Nothing when the folder shows no art.</summary>
    Private Shared Function CoverArt(Folder As IO.DirectoryInfo) As Image
        Try
            Dim Candidates = Folder.EnumerateFiles.
            Where(Function(F) ImageExtensions.Contains(F.Extension, StringComparer.OrdinalIgnoreCase)).
            Where(Function(F) Not NotACover.Contains(IO.Path.GetFileNameWithoutExtension(F.Name), StringComparer.OrdinalIgnoreCase)).
            ToList
            If Candidates.Count = 0 Then Return Nothing
            Dim Cover As IO.FileInfo = Nothing
            For Each Name In CoverNames
                Dim CoverName = Name
                Cover = Candidates.FirstOrDefault(Function(F) String.Equals(IO.Path.GetFileNameWithoutExtension(F.Name), CoverName, StringComparison.OrdinalIgnoreCase))
                If Cover IsNot Nothing Then Exit For
            Next
            ' The fallback picks the largest file by byte size, not by pixel size.
            If Cover Is Nothing Then _
            Cover = Candidates.OrderByDescending(Function(F) F.Length).First
            ' The bytes are read into memory so the image file is not held open or locked. The
            ' result is copied into a new Bitmap because GDI+ needs an image's source stream
            ' to stay open for the image's whole life, and this stream closes here.
            Using From As New IO.MemoryStream(IO.File.ReadAllBytes(Cover.FullName))
                Using Loaded = System.Drawing.Image.FromStream(From)
                    Return New Bitmap(Loaded)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The shimmer image, loaded once from the embedded resource;
    ''' Nothing when it cannot be read.</summary>
    Private Shared ReadOnly Property Shimmer As Image
        Get
            ' A failed load leaves Nothing, so every later read tries again.
            If _Shimmer Is Nothing Then
                Try
                    Using Stream = GetType(QualityTally).Assembly.GetManifestResourceStream("FenreVel.Shimmer.jpg")
                        If Stream IsNot Nothing Then
                            Using Source = Image.FromStream(Stream)
                                _Shimmer = New Bitmap(Source)
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    _Shimmer = Nothing
                End Try
            End If
            Return _Shimmer
        End Get
    End Property

End Class
