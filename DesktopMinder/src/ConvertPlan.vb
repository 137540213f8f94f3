Imports ImageMagick

''' <summary>The whole convert job for one photo. The dialog builds
''' it, and both the live preview and the background runner apply it,
''' so a picture looks the same in the window and exported. The
''' dialog owns its copy.</summary>
Public NotInheritable Class ConvertPlan

    ''' <summary>The output shapes shown in the dialog's dropdown.
    ''' "Free ratio" and "Current Aspect" leave the picture's size as
    ''' it is; "Fixed Size" uses the width and height the person sets;
    ''' the ratios (4:3, 16:9, 1:1, and so on) crop the picture to that
    ''' shape; and the named pixel sizes give the picture exactly that
    ''' size, when it is at least that large. Listed as the free
    ''' shapes, the fixed size, the ratios, the pixel sizes, then the
    ''' social media sizes.</summary>
    Public Shared ReadOnly Shapes() As String = New String() {
        "Free ratio", "Current Aspect",
        "Fixed Size",
        "1:1", "2:1", "3:1", "3:2", "4:3", "13:9", "15:10", "16:9",
        "1280 x 720 px", "1920 x 1080 px", "800 x 500 px",
        "Facebook: Cover (820 x 312)", "Facebook: Event (1920 x 1005)",
        "Facebook: Post (1200 x 630)", "Facebook: Profile (170 x 170)",
        "Facebook: Story (1080 x 1920)",
        "Instagram: Landscape (1080 x 566)", "Instagram: Portrait (1080 x 1350)",
        "Instagram: Square (1080 x 1080)", "Instagram: Story (1080 x 1920)",
        "LinkedIn: Cover (1584 x 396)", "LinkedIn: Post (1200 x 627)",
        "LinkedIn: Profile (400 x 400)",
        "X: Header (1500 x 500)", "X: Post (1600 x 900)", "X: Profile (400 x 400)",
        "YouTube: Banner (2560 x 1440)", "YouTube: Thumbnail (1280 x 720)"
    }

    ''' <summary>The largest width or height a fixed size may ask
    ''' for.</summary>
    Public Const LargestSide As Integer = 16000

    ''' <summary>The output formats: display name, extension, the
    ''' matching ImageMagick format, and whether the format is lossy,
    ''' so that its quality setting counts. PDF is output only.</summary>
    Public Shared ReadOnly Formats() As (String, String, MagickFormat, Boolean) = {
        ("JPEG", ".jpg", ImageMagick.MagickFormat.Jpeg, True),
        ("PNG", ".png", ImageMagick.MagickFormat.Png, False),
        ("Bitmap", ".bmp", ImageMagick.MagickFormat.Bmp, False),
        ("GIF", ".gif", ImageMagick.MagickFormat.Gif, False),
        ("WebP", ".webp", ImageMagick.MagickFormat.WebP, True),
        ("AVIF", ".avif", ImageMagick.MagickFormat.Avif, True),
        ("TIFF", ".tif", ImageMagick.MagickFormat.Tiff, False),
        ("Targa", ".tga", ImageMagick.MagickFormat.Tga, False),
        ("Icon", ".ico", ImageMagick.MagickFormat.Ico, False),
        ("JPEG 2000", ".jp2", ImageMagick.MagickFormat.Jp2, False),
        ("PDF", ".pdf", ImageMagick.MagickFormat.Pdf, False)}

    ''' <summary>
    ''' Shape must be one of Shapes; FromText keeps this default for any other name. FixedWidth and
    ''' FixedHeight are only read for "Fixed Size", and 0 on one side means that side follows the
    ''' picture's aspect.
    ''' </summary>
    Public Shape As String = "Free ratio"
    Public FixedWidth As Integer = 0
    Public FixedHeight As Integer = 0

    ''' <summary>
    ''' Fill covers the target size and crops the overflow, otherwise the picture fits inside it.
    ''' KeepX and KeepY (0 to 1) place the crop window: 0 keeps the left or top edge, 0.5 the
    ''' centre, 1 the right or bottom edge.
    ''' </summary>
    Public Fill As Boolean = True
    Public KeepX As Double = 0.5
    Public KeepY As Double = 0.5

    ''' <summary>
    ''' Extension must match a Formats entry, dot included, or the output falls back to JPEG.
    ''' Quality is clamped to 1..100 when applied. BitDepth 0 means the deepest the format and
    ''' picture allow.
    ''' </summary>
    Public Extension As String = ".jpg"
    Public Quality As Integer = 85
    Public BitDepth As Integer = 8
    Public Grayscale As Boolean = False

    ''' <summary>The hue and saturation sliders, -180 to 180 each,
    ''' 0 meaning untouched.</summary>
    Public Hue As Integer = 0
    Public Saturation As Integer = 0

    ''' <summary>The two marks laid on the exported pictures. The
    ''' visible mark is drawn in the bottom right corner; the hidden
    ''' mark is written into the picture's metadata. Empty means
    ''' none.</summary>
    Public VisibleMark As String = ""
    Public HiddenMark As String = ""

    ''' <summary>
    ''' A shallow copy is enough: every field is a value or an immutable string, so the copy shares
    ''' nothing that can change.
    ''' </summary>
    Public Function Copy() As ConvertPlan
        Return DirectCast(Me.MemberwiseClone, ConvertPlan)
    End Function

    ''' <summary>The ImageMagick format for the chosen extension, JPEG
    ''' the default.</summary>
    Public Function FormatOf() As MagickFormat
        For Each F As (String, String, MagickFormat, Boolean) In Formats
            If F.Item2 = Me.Extension Then Return F.Item3
        Next
        Return ImageMagick.MagickFormat.Jpeg
    End Function

    ''' <summary>True for the formats whose quality setting counts.</summary>
    Public Function Lossy() As Boolean
        For Each F As (String, String, MagickFormat, Boolean) In Formats
            If F.Item2 = Me.Extension Then Return F.Item4
        Next
        ' An extension not in the list counts as not lossy.
        Return False
    End Function

    ''' <summary>The deepest bit depth the format holds: 16 for PNG,
    ''' TIFF and JPEG 2000, 8 for the rest.</summary>
    Public Function DeepestStored() As Integer
        If Me.Extension = ".png" OrElse Me.Extension = ".tif" OrElse Me.Extension = ".jp2" Then Return 16
        Return 8
    End Function

    ''' <summary>The settings the preview shows: the shape and the
    ''' colour changes, without quality, bit depth and marks.</summary>
    Public Sub Look(ByVal Img As MagickImage)
        Me.CropAndResize(Img)

        ' Grayscale forces saturation to the far end, 0%, before the final Grayscale call.
        Dim DSat As Double = Percent(If(Me.Grayscale, -180, Me.Saturation)),
            DHue As Double = Percent(Me.Hue)
        ' One slider step moves the percentage by 200/360, about 0.56, so ±1 still skips Modulate
        ' and ±2 (1.11) applies it.
        If Math.Abs(DSat - 100) > 1 OrElse Math.Abs(DHue - 100) > 1 Then
            Img.Modulate(New Percentage(100), New Percentage(DSat), New Percentage(DHue))
        End If

        If Me.Grayscale Then Img.Grayscale()
    End Sub

    ''' <summary>All the settings applied to the picture, quality, bit
    ''' depth and marks included. Returns True when the chosen bit
    ''' depth is deeper than the picture or the format holds.</summary>
    Public Function All(ByVal Img As MagickImage) As Boolean
        Me.Look(Img)

        ' Clamped before CUInt so a negative or oversized value cannot reach the encoder.
        Img.Quality = CUInt(Math.Max(1, Math.Min(100, Me.Quality)))

        ' Depth is only ever lowered. Examples: a 16-bit source to PNG at 8 gives 8 and no flag;
        ' an 8-bit source at 16 stays 8 and returns True; a 16-bit source to JPEG at 16 becomes 8
        ' and returns True.
        Dim BeforeDepth As Integer = CInt(Img.Depth),
            Deepest As Integer = Math.Min(BeforeDepth, Me.DeepestStored()),
            MadeSofter As Boolean = Me.BitDepth > Deepest,
            WantDepth As Integer = If(Me.BitDepth > 0, Math.Min(Me.BitDepth, Deepest), Deepest)
        If WantDepth > 0 AndAlso WantDepth < BeforeDepth Then
            Img.Depth = CUInt(WantDepth)
        End If

        ' Marks come last so Modulate and Grayscale do not tint them, and Look leaves them out of
        ' the preview.
        Me.Marks(Img)

        Return MadeSofter
    End Function

    ''' <summary>The marks laid on the picture: the visible mark drawn
    ''' faintly with a shadow in the bottom right corner, the hidden
    ''' mark written as copyright and artist into the EXIF data and as
    ''' copyright notice into the IPTC data.</summary>
    Private Sub Marks(ByVal Img As MagickImage)
        Const ChosenFont As String = "Arial"

        If Me.VisibleMark <> "" Then
            ' The text scales with the width, never below 12 points: 4000 px wide gives 100, 300
            ' px gives 12.
            Dim Size As Double = Math.Max(12L, CLng(Img.Width) \ 40L)
            Img.Settings.Font = ChosenFont
            Img.Settings.FontPointsize = Size
            ' The dark shadow is drawn first and 2 px nearer the corner, then the light text on
            ' top, so the shadow shows below and to the right.
            Img.Settings.FillColor = New MagickColor("#00000060")
            Img.Settings.StrokeColor = MagickColors.None
            Img.Annotate(Me.VisibleMark, New MagickGeometry("+8+8"), Gravity.Southeast)
            Img.Settings.FillColor = New MagickColor("#FFFFFF80")
            Img.Annotate(Me.VisibleMark, New MagickGeometry("+10+10"), Gravity.Southeast)
        End If

        If Me.HiddenMark <> "" Then
            ' An existing profile is reused so the picture's other EXIF tags survive.
            Dim Exif As IExifProfile = Img.GetExifProfile()
            If Exif Is Nothing Then Exif = New ExifProfile()
            Exif.SetValue(ImageMagick.ExifTag.Copyright, Me.HiddenMark)
            Exif.SetValue(ImageMagick.ExifTag.Artist, Me.HiddenMark)
            Img.SetProfile(Exif)

            Dim Iptc As IIptcProfile = Img.GetIptcProfile()
            If Iptc Is Nothing Then Iptc = New IptcProfile()
            Iptc.SetValue(ImageMagick.IptcTag.CopyrightNotice, Me.HiddenMark)
            Img.SetProfile(Iptc)
        End If
    End Sub

    ''' <summary>A copy of the source picture with all the settings
    ''' applied. The caller disposes it.</summary>
    Public Function Made(ByVal Source As MagickImage, ByRef Capped As Boolean) As MagickImage
        ' The settings work on a copy so Source stays unchanged for the next preview or export. On
        ' failure the copy is disposed here; on success the caller owns it.
        Dim Img As New MagickImage(Source)
        Try
            Capped = Me.All(Img)
            Return Img
        Catch
            Img.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>The converted picture encoded to bytes in memory,
    ''' without writing a file.</summary>
    Public Function Encoded(ByVal Source As MagickImage) As Byte()
        Dim DoCap As Boolean

        Using Img As MagickImage = Me.Made(Source, DoCap)
            Using Written As New System.IO.MemoryStream()
                Img.Write(Written, Me.FormatOf())
                Return Written.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>The converted picture written to the given path: to a
    ''' ".part" file beside it first, then moved in, so no half-written
    ''' file is left, and a failed write leaves no temporary. Returns ""
    ''' on success, or the error message.</summary>
    Public Function Written(ByVal Source As MagickImage,
            ByVal FullPath As String, ByRef Capped As Boolean) As String
        ' The temporary file sits in the same folder, so the final Move is a rename on the same
        ' volume.
        Dim PartFile As String = FullPath & ".part"

        Try
            Using Img As MagickImage = Me.Made(Source, Capped)
                ' FileMode.Create truncates a ".part" left by an earlier failed run.
                Using File As New System.IO.FileStream(PartFile, System.IO.FileMode.Create,
                        System.IO.FileAccess.Write, System.IO.FileShare.None)

                    Img.Write(File, Me.FormatOf())
                    ' Flushing to disk before the move keeps a crash from leaving a short file
                    ' under the final name.
                    File.Flush(True)
                End Using
            End Using

            ' An existing file at FullPath is replaced; callers that must not overwrite pass a
            ' path from FreeName.
            FenreVel.Net48.MoveFile(PartFile, FullPath, True)
            Return ""
        Catch ex As Exception
            ' A failed delete is ignored so the message returned is the original error.
            Try
                System.IO.File.Delete(PartFile)
            Catch
            End Try
            Return ex.Message
        End Try
    End Function

    ''' <summary>The wanted path if it is free, else the first free one
    ''' with " (2)", " (3)"... before the extension, so files already
    ''' written are never overwritten.</summary>
    Public Shared Function FreeName(ByVal Wanted As String) As String
        If Not System.IO.File.Exists(Wanted) Then Return Wanted

        Dim Folder As String = System.IO.Path.GetDirectoryName(Wanted),
            Stem As String = System.IO.Path.GetFileNameWithoutExtension(Wanted),
            Kind As String = System.IO.Path.GetExtension(Wanted),
            No As Integer = 2

        ' Example: with "a.jpg" and "a (2).jpg" present, the result is "a (3).jpg".
        While System.IO.File.Exists(System.IO.Path.Combine(Folder, Stem & " (" & No & ")" & Kind))
            No += 1
        End While

        Return System.IO.Path.Combine(Folder, Stem & " (" & No & ")" & Kind)
    End Function

    ''' <summary>The plan as one line of text for the settings file.
    ''' The two marks are not saved.</summary>
    Public Function ToText() As String
        ' Field order must match the indices in FromText. Invariant culture keeps "." as the
        ' decimal mark in any locale. A shape name must not contain "|".
        Return String.Join("|",
            Me.Shape, Me.FixedWidth, Me.FixedHeight, If(Me.Fill, 1, 0),
            Me.KeepX.ToString(System.Globalization.CultureInfo.InvariantCulture),
            Me.KeepY.ToString(System.Globalization.CultureInfo.InvariantCulture),
            Me.Extension, Me.Quality, Me.BitDepth,
            If(Me.Grayscale, 1, 0), Me.Hue, Me.Saturation)
    End Function

    ''' <summary>The opposite of ToText: a line back to a plan, or the
    ''' default plan when the line cannot be read.</summary>
    Public Shared Function FromText(ByVal Text As String) As ConvertPlan
        Dim Fields As String() = (If(Text, "")).Split("|"c),
            Plan As New ConvertPlan()

        ' Fewer than 12 fields gives the defaults; extra fields are ignored.
        If Fields.Length < 12 Then Return Plan

        Try
            Dim Invariant As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

            If Shapes.Contains(Fields(0)) Then Plan.Shape = Fields(0)
            Plan.FixedWidth = Math.Max(0, Math.Min(LargestSide, Integer.Parse(Fields(1))))
            Plan.FixedHeight = Math.Max(0, Math.Min(LargestSide, Integer.Parse(Fields(2))))
            Plan.Fill = (Fields(3) = "1")
            Plan.KeepX = Math.Max(0, Math.Min(1, Double.Parse(Fields(4), Invariant)))
            Plan.KeepY = Math.Max(0, Math.Min(1, Double.Parse(Fields(5), Invariant)))
            If Formats.Any(Function(F) F.Item2 = Fields(6)) Then Plan.Extension = Fields(6)
            ' Stored quality is floored at 10, above the floor of 1 used when applying.
            Plan.Quality = Math.Max(10, Math.Min(100, Integer.Parse(Fields(7))))
            ' Any depth but 16 is read as 8.
            Plan.BitDepth = If(Integer.Parse(Fields(8)) = 16, 16, 8)
            Plan.Grayscale = (Fields(9) = "1")
            Plan.Hue = Math.Max(-180, Math.Min(180, Integer.Parse(Fields(10))))
            Plan.Saturation = Math.Max(-180, Math.Min(180, Integer.Parse(Fields(11))))
        Catch ex As Exception
            ' A bad field discards the whole line, so no half-read plan is returned.
            Return New ConvertPlan()
        End Try

        Return Plan
    End Function

    ''' <summary>A slider value (-180..180) as the percentage Modulate
    ''' wants: 100 means untouched, 0 and 200 the far ends.</summary>
    Private Shared Function Percent(ByVal Slider As Integer) As Double
        ' -180 gives 0, 0 gives 100, 90 gives 150, 180 gives 200.
        Return ((Slider + 180) / 360) * 200
    End Function

    ''' <summary>The picture cropped or resized to the size the shape
    ''' asks for.</summary>
    Private Sub CropAndResize(ByVal Img As MagickImage)
        Dim W As Integer = 0, H As Integer = 0
        If Not Me.Target(CInt(Img.Width), CInt(Img.Height), W, H) Then Return

        If W > 0 AndAlso H > 0 Then
            ' Example: 4000×3000 to 1080×1080 resizes to 1440×1080, then Left = (1440-1080)×0.5 =
            ' 180.
            If Me.Fill Then
                Img.Resize(New MagickGeometry(CUInt(W), CUInt(H)) With {
                    .IgnoreAspectRatio = False, .FillArea = True})
                Dim Left As Integer = CInt((CInt(Img.Width) - W) * Me.KeepX),
                    Top As Integer = CInt((CInt(Img.Height) - H) * Me.KeepY)
                Img.Crop(New MagickGeometry(Left, Top, CUInt(W), CUInt(H)))
                ' Clears the page offset Crop leaves, which some formats would otherwise store.
                Img.ResetPage()
                Return
            End If
            ' Example: 4000×3000 into 1080×1080 gives a scale of 0.27 and 1080×810. The sizes are
            ' already in proportion, so the aspect check is off, and Max(1, …) keeps a side from
            ' reaching 0.
            Dim Scale As Double = Math.Min(W / Img.Width, H / Img.Height)
            Img.Resize(New MagickGeometry(
                CUInt(Math.Max(1, Math.Round(Img.Width * Scale))),
                CUInt(Math.Max(1, Math.Round(Img.Height * Scale)))) With {.IgnoreAspectRatio = True})
            Return
        End If

        ' Only one side was set. Example: W=800 on 4000×3000 gives 800×600.
        If W > 0 Then
            Img.Resize(CUInt(W),
                CUInt(Math.Max(1, Math.Round(Img.Height * (W / Img.Width)))))
        ElseIf H > 0 Then
            Img.Resize(CUInt(Math.Max(1, Math.Round(Img.Width * (H / Img.Height)))),
                CUInt(H))
        End If
    End Sub

    ''' <summary>The size the shape means for a source this wide and
    ''' tall, in W and H. Returns False when nothing is to change: a
    ''' free shape, no size at all, or a named pixel size larger than
    ''' the source. A ratio crops the source to that shape at the
    ''' largest size it holds.</summary>
    Public Function Target(ByVal Wide As Integer, ByVal Tall As Integer,
            ByRef W As Integer, ByRef H As Integer) As Boolean
        ' A missing shape counts as free.
        Dim Pick As String = (If(Me.Shape, "")).Trim()

        If Pick = "" OrElse Pick = "Free ratio" OrElse Pick = "Current Aspect" Then
            Return False

        ElseIf Pick = "Fixed Size" Then
            W = Math.Max(0, Math.Min(LargestSide, Me.FixedWidth))
            H = Math.Max(0, Math.Min(LargestSide, Me.FixedHeight))
            ' A fixed size with both sides 0 changes nothing.
            Return W > 0 OrElse H > 0
        End If

        Dim PxW As Integer = 0, PxH As Integer = 0
        ' "1920 x 1080 px" becomes "1920 x 1080" and splits into 1920 and 1080. A part that does
        ' not parse stays 0, so the ratio branch is tried next.
        If Pick.EndsWith(" px", StringComparison.OrdinalIgnoreCase) Then
            Dim Parts As String() = Pick.Substring(0, Pick.Length - 3).Split(New Char() {"x"c, "X"c},
                StringSplitOptions.None)
            If Parts.Length = 2 Then
                Integer.TryParse(Parts(0), PxW)
                Integer.TryParse(Parts(1), PxH)
            End If
        Else
            ' The last parentheses hold the size, as in "Facebook: Cover (820 x 312)".
            Dim Open As Integer = Pick.LastIndexOf("("c),
                Close As Integer = Pick.LastIndexOf(")"c)
            If Open >= 0 AndAlso Close > Open Then
                Dim Parts As String() = Pick.Substring(Open + 1, Close - Open - 1).Split(New Char() {"x"c, "X"c},
                    StringSplitOptions.None)
                If Parts.Length = 2 Then
                    Integer.TryParse(Parts(0), PxW)
                    Integer.TryParse(Parts(1), PxH)
                End If
            End If
        End If
        If PxW > 0 AndAlso PxH > 0 Then
            ' A source smaller on either side is left alone and never enlarged.
            If Wide < PxW OrElse Tall < PxH Then Return False
            W = PxW : H = PxH
            Return True
        End If

        Dim S As String() = Pick.Split(":"c)
        Dim RatioW As Integer, RatioH As Integer
        If S.Length = 2 AndAlso Integer.TryParse(S(0).Trim(), RatioW) AndAlso
            Integer.TryParse(S(1).Trim(), RatioH) AndAlso
            RatioW > 0 AndAlso RatioH > 0 Then

            Dim CaseAspect As Double = RatioW / RatioH
            ' Example: 4000×3000 at 16:9 is narrower than the ratio, so W=4000 and H=2250; at 1:1
            ' it is wider, so H=3000 and W=3000.
            If (Wide / Tall) > CaseAspect Then
                H = Tall
                W = CInt(H * CaseAspect)
            Else
                W = Wide
                H = CInt(W / CaseAspect)
            End If
            Return W > 0 AndAlso H > 0
        End If

        Return False
    End Function

End Class
