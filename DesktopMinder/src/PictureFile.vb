Imports FenreVel
Imports ImageMagick
Imports System.IO

''' <summary>
''' Checks whether a picture file can be written back over, and writes an edited picture back
''' over its file, carrying over what belonged to the file.
''' </summary>
Friend NotInheritable Class PictureFile

    ''' <summary>
    ''' Returns the length stored in TargetPath, or 0 when the device name is unknown; Binned relies
    ''' on that 0.
    ''' </summary>
    Private Declare Unicode Function QueryDosDevice Lib "kernel32.dll" (DeviceName As String, TargetPath As System.Text.StringBuilder, Max As Integer) As Integer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Why the file whose full path is given cannot be written back over, or "" when it can.
    ''' The file may be missing, an icon, of a kind that cannot be written, read-only, made of
    ''' several frames, a photo with a moving picture attached, a file named as a JPEG that is
    ''' really of another kind, or deeper in color than the editor keeps.
    ''' </summary>
    Public Shared Function Unwritable(FullPath As String) As String
        Try
            ' The checks run in this order and the first that fails gives the reason, so a missing
            ' file is never asked about its frames or depth.
            If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then
                Return "The file is not there to write back to."
            End If
            If FullPath.EndsWith(".ico", StringComparison.OrdinalIgnoreCase) Then
                Return "An icon holds several pictures at different sizes; working on one would throw the others away."
            End If
            If PictureConvert.KindOf(FullPath) Is Nothing Then
                Return "Pictures of this kind can be looked at here, but not written back."
            End If
            If (File.GetAttributes(FullPath) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                Return "The file is read-only."
            End If
            ' Frames and a moving picture are checked before the Ping, as a Ping describes only
            ' the first picture.
            Dim frames As Integer = FramesIn(FullPath)
            If frames > 1 Then
                Return "This picture has " & CStr(frames) & " frames; working on it would keep only the first."
            End If
            If Moving(FullPath) Then Return "This photo has a moving picture attached; writing it back would lose it."
            Using image As New MagickImage
                ' Ping reads the head of the file and no pixels, which is enough for Format and
                ' Depth.
                image.Ping(FullPath)
                ' A file named as a JPEG but really of another kind would become a JPEG when
                ' written back; ImageMagick calls a real one Jpeg, Jpg or Pjpeg.
                If PictureConvert.KindOf(FullPath).Format = MagickFormat.Jpeg _
                        AndAlso image.Format <> MagickFormat.Jpeg _
                        AndAlso image.Format <> MagickFormat.Jpg _
                        AndAlso image.Format <> MagickFormat.Pjpeg Then
                    Return "This file is really a " & image.Format.ToString.ToUpperInvariant _
                            & " picture named " & Path.GetExtension(FullPath) _
                            & "; writing it back as one would change what it is."
                End If
                ' Depth is bits per channel, so a 16-bit PNG gives 16 here.
                If image.Depth > 8 Then
                    Return "This picture has more color depth than the editor keeps; writing it back would lose it."
                End If
            End Using
            Return ""
        Catch ex As Exception
            ' Any failure, such as the file going away between checks, gives a reason instead of
            ' throwing, so "" only ever means every check passed.
            Return "The file could not be looked at closely enough to write it back."
        End Try
    End Function

    ''' <summary>
    ''' The number of pictures a file holds, as closely as a quick look can say: a PNG by its
    ''' chunks, an AVIF by its brand, a GIF, TIFF or WebP through ImageMagick; any other file is
    ''' taken for one picture.
    ''' </summary>
    Private Shared Function FramesIn(FullPath As String) As Integer
        ' Judged by the name alone, so a renamed file is counted as the kind its name says.
        Select Case Path.GetExtension(FullPath).ToLowerInvariant()
            Case ".png" : Return PngFrames(FullPath)
            ' AvifSequence says only yes or no, so 2 stands for any sequence.
            Case ".avif" : Return If(AvifSequence(FullPath), 2, 1)
            Case ".gif", ".tif", ".tiff", ".webp"
                Try
                    Using collection As New MagickImageCollection
                        collection.Ping(FullPath)
                        ' An empty collection still counts as one picture, never zero.
                        Return Math.Max(1, collection.Count)
                    End Using
                Catch ex As Exception
                    ' A file ImageMagick cannot ping counts as one picture here; the Ping in
                    ' Unwritable then has its own say.
                    Return 1
                End Try
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>
    ''' The frames a PNG holds, read from an animation chunk that comes before the first picture
    ''' data.  A file without one, or that will not be read, is taken for a single picture.
    ''' </summary>
    Private Shared Function PngFrames(FullPath As String) As Integer
        Try
            Using stream As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim head(7) As Byte
                ' The 8-byte signature is skipped, not checked.
                If stream.Read(head, 0, 8) <> 8 Then Return 1
                Dim heading(7) As Byte
                ' Each chunk starts with a 4-byte big-endian length and a 4-byte type.
                Do While stream.Read(heading, 0, 8) = 8
                    ' Bytes 00 00 00 0D give a length of 13.
                    Dim length As Long = CLng(heading(0)) << 24 Or CLng(heading(1)) << 16 _
                            Or CLng(heading(2)) << 8 Or heading(3)
                    Dim kind As String = System.Text.Encoding.ASCII.GetString(heading, 4, 4)
                    ' An animation chunk must come before the first picture data, so reaching IDAT
                    ' means a still picture.
                    If kind = "IDAT" Then Return 1                  ' the first bit of the picture itself
                    If kind = "acTL" Then                           ' how many frames it plays
                        Dim tag(3) As Byte
                        ' An animation chunk cut short still counts as animated.
                        If stream.Read(tag, 0, 4) <> 4 Then Return 2
                        ' Max keeps a count of 0, 1, or one that turns negative from a high byte
                        ' of 128 or more, reported as animated.
                        Return Math.Max(2, CInt(tag(0)) << 24 Or CInt(tag(1)) << 16 Or CInt(tag(2)) << 8 Or tag(3))
                    End If
                    ' Skips the chunk's data and its 4-byte CRC.
                    stream.Seek(length + 4, SeekOrigin.Current)
                Loop
            End Using
        Catch ex As Exception
        End Try
        ' Reached when the file ends before any picture data, or on a read error.
        Return 1
    End Function

    ''' <summary>
    ''' Whether an AVIF file is a sequence of pictures, as the "avis" brand in its head says.
    ''' </summary>
    Private Shared Function AvifSequence(FullPath As String) As Boolean
        Try
            Using stream As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' Only the first 64 bytes are searched, so a brand listed beyond them is missed.
                Dim head(63) As Byte
                Dim count As Integer = stream.Read(head, 0, head.Length)
                ' A file shorter than 64 bytes is decoded only as far as it was read.
                Return Text.Encoding.ASCII.GetString(head, 0, count).Contains("avis")
            End Using
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Whether a JPEG file carries a moving picture: markup naming one near the start of the
    ''' file, or a video or motion photo data after the end of the JPEG itself.  A file that
    ''' cannot be made sense of is taken for one without a moving picture.
    ''' </summary>
    Private Shared Function Moving(FullPath As String) As Boolean
        ' Only these two names are looked at; a JPEG named otherwise is taken as still.
        If Path.GetExtension(FullPath).ToLowerInvariant() <> ".jpg" _
                AndAlso Path.GetExtension(FullPath).ToLowerInvariant() <> ".jpeg" Then Return False
        Try
            Dim bytes() As Byte = File.ReadAllBytes(FullPath)
            ' The first 256 KiB (262144 bytes) are searched for markup naming a motion photo.
            Dim beginning As String = System.Text.Encoding.ASCII.GetString(bytes, 0, Math.Min(bytes.Length, 262144))
            If beginning.Contains("MotionPhoto") OrElse beginning.Contains("MicroVideo") Then Return True
            Dim ending As Integer = EndOfJpeg(bytes)
            ' Trailing data of 64 bytes or less is taken as padding, not a video.
            If ending <= 0 OrElse bytes.Length - ending <= 64 Then Return False
            Dim after As String = System.Text.Encoding.ASCII.GetString(bytes, ending, bytes.Length - ending)
            ' "ftyp" begins the first box of an MP4 or QuickTime video.
            Return after.Contains("ftyp") OrElse after.Contains("MotionPhoto_Data")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The offset just past the mark that ends the JPEG in the given bytes.  A file whose
    ''' structure cannot be followed gives -1.
    ''' </summary>
    Private Shared Function EndOfJpeg(Bytes() As Byte) As Integer
        ' A JPEG must open with FF D8.
        If Bytes.Length < 4 OrElse Bytes(0) <> &HFF OrElse Bytes(1) <> &HD8 Then Return -1
        Dim i As Integer = 2
        ' Keeping i + 3 inside the array lets the two length bytes be read.
        Do While i + 3 < Bytes.Length
            ' A byte other than FF where a marker should be means the structure is lost.
            If Bytes(i) <> &HFF Then Return -1
            Dim mark As Byte = Bytes(i + 1)
            If mark = &HD9 Then Return i + 2                ' the picture's own end
            If mark = &HFF Then                             ' a fill byte
                i += 1
            ElseIf mark = 1 OrElse (mark >= &HD0 AndAlso mark <= &HD7) Then
                i += 2                                      ' a marker with no length of its own
            Else                                            ' a segment that carries a length
                ' The length counts its own two bytes, so FF E0 00 10 moves i on by 2 + 16 = 18.
                Dim length As Integer = CInt(Bytes(i + 2)) << 8 Or Bytes(i + 3)
                i += 2 + length
                ' After the scan header, the coded data is walked to the next FF not followed by
                ' 00 (a stuffed byte) or a restart mark; i is left on that FF.
                If mark = &HDA Then                         ' the picture data, up to the next marker
                    Do While i + 1 < Bytes.Length
                        If Bytes(i) = &HFF AndAlso Bytes(i + 1) <> 0 _
                                AndAlso (Bytes(i + 1) < &HD0 OrElse Bytes(i + 1) > &HD7) Then Exit Do
                        i += 1
                    Loop
                End If
            End If
        Loop
        ' The bytes ran out before the end mark.
        Return -1
    End Function

    ''' <summary>
    ''' Writes a picture back over the file whose full path is given, carrying over what belonged
    ''' to the file, through a side file that is then brought into its place.  It returns an
    ''' explanation when the file could not be written, and "" when the file is now as the
    ''' picture is.  When KeepOriginal is set the file as it was is first copied under a name of
    ''' its own, which is given back in KeptAt; when that copy goes to the Recycle Bin, KeptAt
    ''' says so.
    ''' </summary>
    Public Shared Function Write(Edited As Bitmap, FullPath As String, KeepOriginal As Boolean, ByRef KeptAt As String, Optional Tags As IReadOnlyDictionary(Of String, String) = Nothing) As String
        ' Cleared first so every early return leaves it "".
        KeptAt = ""
        Dim Kind As PictureConvert.Kind = PictureConvert.KindOf(FullPath)
        If Kind Is Nothing Then Return "Pictures of this kind cannot be written back."
        ' The side file sits in the same folder as the file; one left from an earlier try is
        ' written over by FileMode.Create.
        Dim WorkingName As String = FullPath & ".part"
        Dim Saved As String
        Try
            Using Made As MagickImage = FromBitmap(Edited)
                Carried(FullPath, Made, Kind)
                ' The given tags are put after the file's own metadata is carried, so they come
                ' last.
                PictureTags.Put(Made, Tags, Kind)
                Using stream As New IO.FileStream(WorkingName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                    Made.Write(stream, Kind.Format)
                    ' Pushed through to disk before the swap, so the file is never replaced by
                    ' data still in a buffer.
                    stream.Flush(True)
                End Using
            End Using
        Catch ex As Exception
            ' The file itself has not been touched yet; only the side file is removed.
            Tidy(WorkingName)
            Return "The picture could not be written: " & ex.Message
        End Try
        Saved = ""
        ' The copy is made after the side file is complete and before the swap; when it cannot be
        ' made, nothing is written over.
        If KeepOriginal Then
            Try
                Saved = BackupName(FullPath)
                ' File.Copy without overwrite throws when that name is already taken.
                File.Copy(FullPath, Saved)
            Catch ex As Exception
                Tidy(WorkingName)
                Return "The file as it was could not be kept, so it was not written over: " & ex.Message
            End Try
        End If
        Dim Complaint As String = Swapped(WorkingName, FullPath)
        If Complaint <> "" Then
            ' The kept copy is removed only when the file is still in place and the side file is
            ' gone; otherwise it is left.
            If Saved <> "" AndAlso File.Exists(FullPath) AndAlso Not File.Exists(WorkingName) Then Tidy(Saved)
            Return Complaint
        End If
        If Saved <> "" Then
            KeptAt = Path.GetFileName(Saved)
            If Document_Image.Binning AndAlso Binned(Saved) Then
                Try
                    FenreVel.ToRecycleBin(Saved)
                    ' KeptAt becomes "Recycle Bin" only once the copy is really gone; otherwise it
                    ' keeps the file name.
                    If Not File.Exists(Saved) Then KeptAt = "Recycle Bin"
                Catch ex As Exception
                    ' The file stays where it is.
                End Try
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Brings a side file into the place of the file at FullPath; "" is given when the picture
    ''' is now in its place, an explanation otherwise.
    ''' </summary>
    Private Shared Function Swapped(Side As String, FullPath As String) As String
        Return SideFile.Swapped(Side, FullPath, "The picture")
    End Function

    ''' <summary>
    ''' The edited picture as one flat picture for the codec, passed through a PNG in memory,
    ''' touching no disk.
    ''' </summary>
    Private Shared Function FromBitmap(Edited As Bitmap) As MagickImage
        Using memory As New MemoryStream
            ' PNG is lossless and keeps the alpha channel.
            Edited.Save(memory, System.Drawing.Imaging.ImageFormat.Png)
            ' Rewound so the codec reads from the start.
            memory.Position = 0
            Return New MagickImage(memory)
        End Using
    End Function

    ''' <summary>
    ''' Carries over to the picture what belongs to the file at FullPath: its Exif, an RGB color
    ''' profile, its XMP and IPTC, its resolution, comment, attributes and quality.  Then the
    ''' picture is set upright, given its quality when its kind is lossy, and laid on white when
    ''' its kind holds no see-through places.
    ''' </summary>
    Private Shared Sub Carried(FullPath As String, Made As MagickImage, Kind As PictureConvert.Kind)
        ' Used when the file gives no quality from 50 to 100; a lossy kind is then written at 90.
        Dim Wanting As UInteger = 90
        Try
            Using source As New MagickImage
                ' WebP and PNG are decoded in full; other kinds are only pinged, which reads no
                ' pixels.
                If Kind.Format = MagickFormat.WebP OrElse Kind.Format = MagickFormat.Png Then
                    source.Read(FullPath)
                Else
                    source.Ping(FullPath)
                End If
                ' The Exif goes over with its orientation reset, as the pixels are written upright.
                Dim exif = source.GetExifProfile()
                If exif IsNot Nothing Then
                    ' 1 is top-left, the plain upright orientation.
                    exif.SetValue(ExifTag.Orientation, 1US)
                    Made.SetProfile(exif)
                End If
                ' A color profile goes over only when it is made for RGB, as the pixels written are.
                Dim icc = source.GetProfile("icc")
                If icc IsNot Nothing Then
                    Dim data As Byte() = icc.ToByteArray()
                    ' Bytes 16 to 19 of an ICC header name its color space; RGB is written with a
                    ' trailing space.
                    If data IsNot Nothing AndAlso data.Length >= 20 _
                            AndAlso Text.Encoding.ASCII.GetString(data, 16, 4) = "RGB " Then _
                            Made.SetProfile(icc)
                End If
                Dim xmp = source.GetXmpProfile()
                If xmp IsNot Nothing Then Made.SetProfile(xmp)
                Dim iptc = source.GetIptcProfile()
                If iptc IsNot Nothing Then Made.SetProfile(iptc)
                Made.Density = source.Density
                ' A failure here still lets the quality below be carried.
                Try
                    If Not String.IsNullOrEmpty(source.Comment) Then Made.Comment = source.Comment
                    For Each other As String In source.AttributeNames
                        ' Attributes named with a colon belong to a codec and are left behind.
                        If Not other.Contains(":") _
                                AndAlso Not other.Equals("comment", StringComparison.OrdinalIgnoreCase) Then
                            Dim word As String = source.GetAttribute(other)
                            If word IsNot Nothing Then Made.SetAttribute(other, word)
                        End If
                    Next
                Catch ex As Exception
                End Try
                ' A file saved at 60 is taken as 60 and written at 75; a quality of 0 or above 100
                ' is ignored.
                If source.Quality >= 50 AndAlso source.Quality <= 100 Then Wanting = source.Quality
            End Using
        Catch ex As Exception
            ' A file not there yet has nothing to carry. Any other failure stops the write, so a
            ' file is never written over without what belonged to it.
            If File.Exists(FullPath) Then Throw
        End Try
        ' Set after the Exif is carried, so the picture itself is marked upright as well.
        Made.Orientation = OrientationType.TopLeft
        ' A lossy kind is written at the quality the file had, but never below 75.
        If Kind.Lossy Then Made.Quality = Math.Max(75UI, Wanting)
        ' Where the kind holds no see-through places, the picture is laid on white.
        If Not HoldsSeeThrough(Kind) Then
            Made.BackgroundColor = MagickColors.White
            ' See-through places become white rather than whatever lies beneath the alpha.
            Made.Alpha(AlphaOption.Remove)
        End If
    End Sub

    ''' <summary>
    ''' Whether a picture of the given kind can hold see-through places; JPEG and BMP are taken
    ''' as not, and so is a kind that is not known.
    ''' </summary>
    Public Shared Function HoldsSeeThrough(Kind As PictureConvert.Kind) As Boolean
        If Kind Is Nothing Then Return False
        Return Kind.Format <> MagickFormat.Jpeg AndAlso Kind.Format <> MagickFormat.Bmp
    End Function

    ''' <summary>
    ''' An unknown kind gives False.
    ''' </summary>
    Public Shared Function HoldsSeeThrough(FullPath As String) As Boolean
        Return HoldsSeeThrough(PictureConvert.KindOf(FullPath))
    End Function

    ''' <summary>
    ''' Whether a kept copy of the file at FullPath would be sent to the Recycle Bin.
    ''' </summary>
    Public Shared Function Bins(FullPath As String) As Boolean
        Return Document_Image.Binning AndAlso Binned(FullPath)
    End Function

    ''' <summary>
    ''' Whether the file at FullPath lies on a fixed local drive with a Recycle Bin of its own:
    ''' not on a network path, not on a removable drive, and not on a drive letter that points
    ''' at a folder.
    ''' </summary>
    Friend Shared Function Binned(FullPath As String) As Boolean
        Try
            ' A relative path is resolved against the current directory first.
            Dim root As String = Path.GetPathRoot(Path.GetFullPath(FullPath))
            ' A network path has no Recycle Bin of its own here.
            If String.IsNullOrEmpty(root) OrElse root.StartsWith("\\") Then Return False
            If New DriveInfo(root).DriveType <> DriveType.Fixed Then Return False
            ' A drive letter made to point at a folder names its target with \??\ in front.
            Dim device As New System.Text.StringBuilder(1024)
            ' QueryDosDevice takes "C:" with no trailing backslash; a 0 result, or no kernel32 to
            ' ask (away from Windows), leaves the drive taken as plain.
            Try
                If QueryDosDevice(root.TrimEnd("\"c), device, device.Capacity) > 0 _
                        AndAlso device.ToString.StartsWith("\??\") Then Return False
            Catch ex As TypeLoadException
            End Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A name of its own for a kept copy of the file at FullPath.
    ''' </summary>
    Private Shared Function BackupName(FullPath As String) As String
        Return SideFile.BackupName(FullPath)
    End Function

    ''' <summary>
    ''' Clears away a side file left behind, if there is one.
    ''' </summary>
    Private Shared Sub Tidy(Side As String)
        SideFile.Tidy(Side)
    End Sub

End Class
