Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports FenreVel
Imports ImageMagick

''' <summary> Deals with pictures brought in with a paste.  A pasted page
''' holds its pictures as img tags whose src is a web address, a data
''' address, or a picture that came on the clipboard with it.  Each picture
''' is fetched or decoded, held to a size limit, made smaller when it is
''' larger than a page shows, and its tag is written again to point at the
''' copy that was kept. </summary>
Public NotInheritable Class PastedPictures

    ''' <summary> Most bytes a picture may be: 25 MB. </summary>
    Public Const MostBytes As Integer = 26214400

    ''' <summary> Most the picture may be wide, set as one size with the
    ''' most it may be high. </summary>
    Public Const MaxWide As Integer = 1024

    ''' <summary> Most a picture may be high; see <see cref="MaxWide"/>. </summary>
    Public Const MaxHigh As Integer = 600

    ''' <summary> The most a download of a picture may take before the
    ''' picture is given up.  Thirty seconds: a page left standing without
    ''' it is better than a paste held to no end by one that will not come. </summary>
    Public Shared Property Patience As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary> Gets the bytes of a picture at a web address in place of
    ''' the download this class does itself, so a test may set it and need
    ''' no network.  Nothing means the picture is downloaded. </summary>
    Public Shared Property Fetcher As Func(Of Uri, Task(Of Byte())) = Nothing

    Private Sub New()
    End Sub

#Region "Getting to the pictures a page brings in"

    ''' <summary> A picture a piece of html comes in with: where it is, and
    ''' the words the html gives for it. </summary>
    Public NotInheritable Class Found

        ''' <summary> Where the picture is: a web address, a data address,
        ''' or whatever else the html calls src. </summary>
        Public Src As String = ""

        ''' <summary> What the html calls alt. </summary>
        Public Alt As String = ""

        ''' <summary> What the html calls title. </summary>
        Public Title As String = ""

    End Class

    ''' <summary>
    ''' Singleline lets a tag span lines, and \b keeps out tags whose name only begins with img.
    ''' </summary>
    Private Shared ReadOnly ImgTag As New Regex(
        "<img\b[^>]*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>
    ''' A value may be double-quoted, single-quoted or bare; each lands in the group v.
    ''' </summary>
    Private Shared ReadOnly AttributePair As New Regex(
        "(?<name>[A-Za-z_:][-A-Za-z0-9_:.]*)\s*=\s*" &
        "(?:""(?<v>[^""]*)""|'(?<v>[^']*)'|(?<v>[^\s""'>]+))",
        RegexOptions.Singleline)

    ''' <summary> The pictures a piece of html comes in with, in the order
    ''' they stand, each address once. </summary>
    ''' <param name="Html"> The html of the page. </param>
    Public Shared Function ImagesIn(Html As String) As List(Of Found)
        Dim [Each] As New List(Of Found)
        If String.IsNullOrEmpty(Html) Then Return [Each]
        For Each Tag As Match In ImgTag.Matches(Html)
            Dim P As New Found
            For Each A As Match In AttributePair.Matches(Tag.Value)
                ' Values are html-decoded and trimmed here and in Rewritten alike. If the two ever
                ' differ, a saved picture's src would not be found in Said and its tag would be
                ' taken out.
                Dim V As String = Net.WebUtility.HtmlDecode(A.Groups("v").Value)
                Select Case A.Groups("name").Value.ToLowerInvariant()
                    Case "src" : P.Src = V.Trim()
                    Case "alt" : P.Alt = V.Trim()
                    Case "title" : P.Title = V.Trim()
                End Select
            Next
            ' Addresses are matched by exact text, case and all. For an address used twice, the
            ' first tag's alt and title are the ones kept.
            If P.Src <> "" AndAlso Not [Each].Any(Function(M) _
                    String.Equals(M.Src, P.Src, StringComparison.Ordinal)) Then [Each].Add(P)
        Next
        Return [Each]
    End Function

    ''' <summary> Whether this address is one a picture is brought in from:
    ''' a web address or a data address of a picture. </summary>
    ''' <param name="Src"> The address, small letters and big together. </param>
    Public Shared Function NeedsFile(Src As String) As Boolean
        If String.IsNullOrWhiteSpace(Src) Then Return False
        Return Src.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
               Src.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse
               Src.StartsWith("data:image/", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary> Whether the html of a paste is only pictures, nothing
    ''' written beside them but tags and spaces. </summary>
    ''' <param name="Html"> The html brought with the paste. </param>
    Public Shared Function OnlyPictures(Html As String) As Boolean
        ' Html with no picture is never only pictures, even when empty.
        If ImagesIn(Html).Count = 0 Then Return False
        Dim AsWords As String = Html
        ' Comments go first, as their text may hold a > that would leave pieces behind after tags
        ' are stripped.
        AsWords = Regex.Replace(AsWords, "<!--.*?-->", "", RegexOptions.Singleline)
        ' Head, style, script and title hold text that is never shown, so each goes whole.
        ' Otherwise its words would count as written beside the pictures.
        AsWords = Regex.Replace(AsWords,
                                "<(head|style|script|title)\b.*?</\1\s*>",
                                "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        AsWords = Regex.Replace(AsWords, "<[^>]*>", "")
        ' &nbsp; decodes to U+00A0, which is made a plain space before the test.
        Return Net.WebUtility.HtmlDecode(AsWords).Replace(ChrW(&HA0), " "c).Trim() = ""
    End Function

    ''' <summary> The dot extension the picture should have, going by its
    ''' first bytes, "" when the kind is not known. </summary>
    ''' <param name="Bytes"> The picture itself. </param>
    Public Shared Function ExtensionOf(Bytes As Byte()) As String
        ' Twelve bytes are needed because the last test reads up to byte 11.
        If Bytes Is Nothing OrElse Bytes.Length < 12 Then Return ""
        If Bytes(0) = &H89 AndAlso Bytes(1) = &H50 AndAlso Bytes(2) = &H4E AndAlso Bytes(3) = &H47 Then Return ".png"
        If Bytes(0) = &HFF AndAlso Bytes(1) = &HD8 AndAlso Bytes(2) = &HFF Then Return ".jpg"
        If Bytes(0) = &H47 AndAlso Bytes(1) = &H49 AndAlso Bytes(2) = &H46 AndAlso
           Bytes(3) = &H38 Then Return ".gif"
        If Bytes(0) = &H52 AndAlso Bytes(1) = &H49 AndAlso Bytes(2) = &H46 AndAlso
           Bytes(3) = &H46 AndAlso Bytes(8) = &H57 AndAlso Bytes(9) = &H45 AndAlso
           Bytes(10) = &H42 AndAlso Bytes(11) = &H50 Then Return ".webp"
        Return ""
    End Function

    ''' <summary> The picture written again as a png; Nothing for a drawing
    ''' kind (eps, pdf, ps, svg and the like), for nothing, and for bytes
    ''' that are no picture. </summary>
    ''' <param name="Bytes"> The picture itself. </param>
    Public Shared Function AsPng(Bytes As Byte()) As Byte()
        If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return Nothing
        Try
            Using Pic As New MagickImage(Bytes)
                Select Case Pic.Format
                    Case MagickFormat.Eps, MagickFormat.Msvg, MagickFormat.Mvg,
                         MagickFormat.Pdf, MagickFormat.Ps, MagickFormat.Svg,
                         MagickFormat.Svgz
                        Return Nothing
                End Select
                Pic.Format = MagickFormat.Png
                Return Pic.ToByteArray()
            End Using
        Catch
            ' Bytes Magick cannot read throw here, so such input gives Nothing and never an
            ' exception.
            Return Nothing
        End Try
    End Function

    ''' <summary> The stem its picture file should have: the first few words
    ''' of what the picture is, else the name of the file at its web
    ''' address, else "Picture". </summary>
    ''' <param name="Alt"> What the website has said the picture is. </param>
    ''' <param name="Src"> Where the picture is. </param>
    Public Shared Function StemFor(Alt As String, Src As String) As String
        ' Alt is cut to six words before WebSafe, so "A red fox jumping over the lazy dog" gives a
        ' stem from "A red fox jumping over the".
        Dim Stem As String = Websites.WebSafe(String.Join(" ",
            (If(Alt, "").Split({" "c, ChrW(9), ChrW(10), ChrW(13)},
               StringSplitOptions.RemoveEmptyEntries)).Take(6)))
        ' A cut at 40 characters can end in _, . or -, which are trimmed; the stem may then be
        ' under 40.
        If Stem.Length > 40 Then Stem = Stem.Substring(0, 40).TrimEnd("_"c, "."c, "-"c)
        If Stem <> "" Then Return Stem
        ' Any throw while reading the address is swallowed, so a stem is always given.
        Try
            Dim Link As Uri = Nothing
            If Uri.TryCreate(If(Src, ""), UriKind.Absolute, Link) AndAlso
               Link.Scheme.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                Dim NetName As String = Websites.WebSafe(
                    IO.Path.GetFileNameWithoutExtension(
                        Uri.UnescapeDataString(Link.AbsolutePath.TrimEnd("/"c))))
                ' A file name under four characters, or one of these general words, is passed over
                ' for "Picture".
                If NetName.Length >= 4 AndAlso
                   Not {"images", "image", "download", "photo",
                        "picture", "thumbnail", "thumb"}.Contains(NetName.ToLowerInvariant()) Then
                    Return If(NetName.Length > 40, NetName.Substring(0, 40).
                        TrimEnd("_"c, "."c, "-"c), NetName)
                End If
            End If
        Catch : End Try
        Return "Picture"
    End Function

    ''' <summary> The words for a picture too big to be brought in. </summary>
    Private Shared Function TooBig(Size As Long) As String
        ' Integer division rounds down, so 30000000 bytes shows as 28 MB, and a picture one byte
        ' past the limit shows as 25 MB.
        Return "A picture of " & CStr(Size \ 1048576) & " MB is more than a page takes (" &
            CStr(MostBytes \ 1048576) & " MB), so it was not brought in."
    End Function

    ''' <summary> An address made short enough to be shown. </summary>
    Private Shared Function Shown(Src As String) As String
        ' 57 characters and "..." keep the shown address at 60.
        If Src.Length <= 60 Then Return Src
        Return Src.Substring(0, 57) & "..."
    End Function

    ''' <summary> The html with each img tag whose address was saved written
    ''' again to point at the saved file; every other img tag is taken
    ''' out. </summary>
    ''' <param name="Html"> The html brought with the paste. </param>
    ''' <param name="Said"> Each saved picture under its address: the file,
    ''' its alt and its title. </param>
    Public Shared Function Rewritten(Html As String,
            Said As IReadOnlyDictionary(Of String, (File As String, Write As String, Seen As String))) As String
        If String.IsNullOrEmpty(Html) Then Return ""
        Return ImgTag.Replace(Html,
          Function(Tag As Match) As String
              Dim Src As String = ""
              For Each M As Match In AttributePair.Matches(Tag.Value)
                  If M.Groups("name").Value.Equals("src", StringComparison.OrdinalIgnoreCase) Then _
                     Src = Net.WebUtility.HtmlDecode(M.Groups("v").Value).Trim()
              Next
              Dim Put As (File As String, Write As String, Seen As String) = Nothing
              ' A tag with no src, or one not in Said, becomes "" and so leaves the page.
              If Src = "" OrElse Not Said.TryGetValue(Src, Put) Then Return ""
              ' None of the old tag's other attributes survive: no class, not self-closing, and
              ' marked with data-hb-file.
              Return Element(Put.File, Put.Write, Put.Seen, "", False, True)
          End Function)
    End Function

    ''' <summary> The img tag for a picture. </summary>
    ''' <param name="Name"> The address the tag's src is given. </param>
    ''' <param name="Alt"> What the website has said the picture is. </param>
    ''' <param name="Title"> The title the picture is given, if any. </param>
    ''' <param name="Side"> The class the tag is given, if any. </param>
    ''' <param name="Closed"> Whether the tag closes itself. </param>
    ''' <param name="Made"> Whether the tag is marked with data-hb-file. </param>
    Public Shared Function Element(Name As String, Alt As String, Title As String,
            Side As String, Closed As Boolean, Optional Made As Boolean = False) As String
        Dim Built = New Text.StringBuilder(
            "<img src=""" & Net.WebUtility.HtmlEncode(Name) &
            """ alt=""" & Net.WebUtility.HtmlEncode(If(Alt, "")) & """")
        If Not String.IsNullOrEmpty(Title) Then Built.Append(" title=""" & Net.WebUtility.HtmlEncode(Title) & """")
        If Not String.IsNullOrEmpty(Side) Then Built.Append(" class=""" & Side & """")
        If Made Then Built.Append(" data-hb-file=""""")
        Built.Append(If(Closed, " />", ">"))
        Return Built.ToString()
    End Function

#End Region

#Region "Fitting a picture into a page"

    ''' <summary> Writes the description and the title into the picture
    ''' file itself; a picture of more than one frame is left alone. </summary>
    ''' <param name="FullPath"> The picture file. </param>
    ''' <param name="Alt">      The description. </param>
    ''' <param name="Title">    The title. </param>
    ''' <returns> "" when it is done or there is nothing to do, else why it
    ''' could not be done. </returns>
    Public Shared Function Described(FullPath As String, Alt As String,
                                     Title As String) As String
        Dim Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Not String.IsNullOrWhiteSpace(Alt) Then Words("Description") = Alt
        If Not String.IsNullOrWhiteSpace(Title) Then Words("Title") = Title
        If Words.Count = 0 Then Return ""
        ' The picture is written beside the file and moved over it only when whole, so a failed
        ' write leaves the file as it was.
        Dim TempPath As String = FullPath & ".part"
        Try
            Dim Kind As PictureConvert.Kind = PictureConvert.KindOf(FullPath)
            If Kind Is Nothing Then Return "its kind of file cannot hold tags"
            Using Seen As New MagickImageCollection
                ' Ping reads what the frames are without decoding them all, so counting frames
                ' stays cheap.
                Seen.Ping(FullPath)
                ' Several frames are left alone, and that counts as done.
                If Seen.Count > 1 Then Return ""
            End Using
            Using Pic As New MagickImage(FullPath)
                PictureTags.Put(Pic, Words, Kind)
                Using Holds As New IO.FileStream(
                    TempPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                    Pic.Write(Holds, Kind.Format)
                    ' Flush(True) puts the bytes on disk before the move replaces the file with
                    ' them.
                    Holds.Flush(True)
                End Using
            End Using
            FenreVel.Net48.MoveFile(TempPath, FullPath, True)
            Return ""
        Catch Bad As Exception
            Try
                ' Any error while removing the part file is swallowed, so the message returned is
                ' the first error's.
                If IO.File.Exists(TempPath) Then IO.File.Delete(TempPath)
            Catch : End Try
            Return Bad.Message
        End Try
    End Function

    ''' <summary> The picture made small enough to be at most
    ''' <see cref="MaxWide"/> wide and <see cref="MaxHigh"/> high.  A picture
    ''' of more than one frame, or of an unknown kind, stays as it is. </summary>
    ''' <param name="Bytes">     The picture as it is. </param>
    ''' <param name="Extension"> The dot extension of its kind. </param>
    ''' <returns> The bytes, whether they were made smaller, and why they
    ''' could not be, if so. </returns>
    Public Shared Function Fitted(Bytes As Byte(),
                                  Extension As String) As (Bytes As Byte(), Made As Boolean, Bad As String)
        Try
            Dim Kind As New MagickImageInfo(Bytes)
            ' A picture within both limits is returned as it came and is not written again.
            If CInt(Kind.Width) <= MaxWide AndAlso CInt(Kind.Height) <= MaxHigh Then Return (Bytes, False, "")
            Dim Format As MagickFormat
            Select Case Extension.ToLowerInvariant()
                Case ".png" : Format = MagickFormat.Png
                Case ".jpg" : Format = MagickFormat.Jpg
                Case ".gif" : Format = MagickFormat.Gif
                Case ".webp" : Format = MagickFormat.WebP
                ' Only the four kinds ExtensionOf names are written again; any other is left at
                ' its own size, with no words of why.
                Case Else : Return (Bytes, False, "")
            End Select
            Using Pics As New MagickImageCollection(Bytes)
                ' A picture of several frames is handed back at its own size.
                If Pics.Count > 1 Then Return (Bytes, False, "")
                For Each Pic As IMagickImage(Of Byte) In Pics
                    ' Greater makes Resize only shrink, keeping the shape within 1024 by 600. A
                    ' 2048 by 600 picture becomes 1024 by 300, and a 1200 by 1200 one becomes 600
                    ' by 600.
                    Pic.Resize(New MagickGeometry(CUInt(MaxWide), CUInt(MaxHigh)) With {.Greater = True})
                    ' ResetPage clears the page offset and size, so the smaller picture keeps no
                    ' canvas from its old size.
                    Pic.ResetPage()
                Next
                Using Gone As New IO.MemoryStream
                    Pics.Write(Gone, Format)
                    Return (Gone.ToArray(), True, "")
                End Using
            End Using
        Catch Problem As Exception
            Return (Bytes, False, "A picture bigger than " & MaxWide & " by " & MaxHigh &
                " could not be made smaller (" & Problem.Message &
                "), so it is on the page at its own size.")
        End Try
    End Function

#End Region

#Region "Bringing a picture in"

    ''' <summary> Gets the bytes of a picture: decoded from a data address,
    ''' taken from the clipboard when it holds the only picture, or
    ''' downloaded from a web address. </summary>
    ''' <param name="Src">     The address of the picture. </param>
    ''' <param name="Clip">    What the clipboard held with the paste. </param>
    ''' <param name="OnlyOne"> Whether the paste holds only this picture. </param>
    ''' <returns> The bytes, or Nothing and why the picture was not brought
    ''' in. </returns>
    Public Shared Async Function BytesFor(Src As String, Clip As HtmlClip,
                                          OnlyOne As Boolean) As Task(Of (Bytes As Byte(), Bad As String))
        Try
            If Src.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                Dim Ending As Integer = Src.IndexOf(","c)
                ' A data address not marked base64 is taken as written-out text only when its
                ' header names svg. Its bytes are the unescaped text after the comma.
                If Ending > 0 AndAlso Not Src.Substring(0, Ending).EndsWith(";base64", StringComparison.OrdinalIgnoreCase) _
                        AndAlso Src.Substring(0, Ending).Contains("svg") Then
                    Dim Svg As Byte() = Text.Encoding.UTF8.GetBytes(Uri.UnescapeDataString(Src.Substring(Ending + 1)))
                    If Svg.Length > MostBytes Then Return (Nothing, TooBig(Svg.Length))
                    Return (Svg, "")
                End If
                ' Every other data address must be base64. One with no comma, or no ;base64 before
                ' it, is called damaged.
                If Ending < 0 OrElse Not Src.Substring(0, Ending).EndsWith(";base64", StringComparison.OrdinalIgnoreCase) Then _
                    Return (Nothing, "A picture that came with the paste is damaged and could not be read.")
                ' A body that is not base64 throws FormatException, which the last Catch reports.
                Dim Decoded As Byte() = Convert.FromBase64String(Src.Substring(Ending + 1))
                If Decoded.Length > MostBytes Then Return (Nothing, TooBig(Decoded.Length))
                Return (Decoded, "")
            End If
            ' Clip.Image is tied to no one src, so it is taken only when the paste holds this
            ' picture alone; otherwise the address is downloaded.
            If OnlyOne AndAlso Clip IsNot Nothing AndAlso Clip.Image IsNot Nothing AndAlso
               Clip.Image.Length > 0 Then
                If Clip.Image.Length > MostBytes Then Return (Nothing, TooBig(Clip.Image.Length))
                Return (Clip.Image, "")
            End If
            Dim Link As Uri = Nothing
            If Not Uri.TryCreate(Src, UriKind.Absolute, Link) OrElse
               (Link.Scheme <> Uri.UriSchemeHttp AndAlso Link.Scheme <> Uri.UriSchemeHttps) Then _
                    Return (Nothing, "The address of a picture, " & Shown(Src) &
                            ", is not one a page can bring a picture from.")
            ' A Fetcher, when set, is held to the same checks below as a download.
            Dim Found As Byte() = If(Fetcher IsNot Nothing, Await Fetcher(Link), Await FromTheWeb(Link))
            If Found Is Nothing OrElse Found.Length = 0 Then Return (Nothing, Shown(Src) & " answered with nothing.")
            If Found.Length > MostBytes Then Return (Nothing, TooBig(Found.Length))
            Return (Found, "")
        Catch Miss As OperationCanceledException
            Return (Nothing, "The picture at " & Shown(Src) & " did not arrive in " &
                    CInt(Patience.TotalSeconds) & " seconds, so it was not brought in.")
        Catch Miss As HttpRequestException
            Return (Nothing, "The picture at " & Shown(Src) & " could not be downloaded: " & Miss.Message)
        Catch Problem As Exception
            Return (Nothing, "The picture at " & Shown(Src) & " could not be brought in: " & Problem.Message)
        End Try
    End Function

    ''' <summary> Downloads the bytes at a web address, giving up past
    ''' <see cref="MostBytes"/> or <see cref="Patience"/>. </summary>
    Private Shared Async Function FromTheWeb(Web As Uri) As Task(Of Byte())
        ' A client is made for each download, with Timeout set from Patience as it stands at that
        ' moment.
        ' Timeout ends at the headers, so Limit holds the reading of the body to Patience as well.
        Using Box As New HttpClient With {.Timeout = Patience},
              Limit As New Threading.CancellationTokenSource(Patience)
            Box.DefaultRequestHeaders.UserAgent.ParseAdd(
                "Mozilla/5.0 (Windows NT 10.0; Win64; x64) DesktopMinder")
            Using Gives As HttpResponseMessage =
                        Await Box.GetAsync(Web, HttpCompletionOption.ResponseHeadersRead, Limit.Token)
                Gives.EnsureSuccessStatusCode()
                Dim Size As Long? = Gives.Content.Headers.ContentLength
                ' A missing ContentLength lets the download go on; the count kept in the loop
                ' below still holds it to MostBytes.
                If Size.HasValue AndAlso Size.Value > MostBytes Then Throw New InvalidOperationException(TooBig(Size.Value))
                ' On .NET Framework a read already waiting does not heed the token, so the stream
                ' is also closed under it when Patience runs out.
                Using Stream As IO.Stream = Await Gives.Content.ReadAsStreamAsync(),
                      Cut As Threading.CancellationTokenRegistration = Limit.Token.Register(AddressOf Stream.Dispose)
                    Using Held As New IO.MemoryStream
                        ' Array bounds in VB are last indices, so this buffer holds 81920 bytes.
                        ' The size is checked after every read, so a download stops at most one
                        ' buffer past MostBytes.
                        Dim Buffer As Byte() = New Byte(81919) {}
                        Dim Got As Integer
                        Do
                            Try
                                Got = Await Stream.ReadAsync(Buffer, 0, Buffer.Length, Limit.Token)
                            Catch Closed As Exception When Limit.IsCancellationRequested
                                Throw New OperationCanceledException(Limit.Token)
                            End Try
                            If Got > 0 Then
                                Held.Write(Buffer, 0, Got)
                                If Held.Length > MostBytes Then _
                                    Throw New InvalidOperationException(TooBig(Held.Length))
                            End If
                        Loop While Got > 0
                        Return Held.ToArray()
                    End Using
                End Using
            End Using
        End Using
    End Function

#End Region

End Class
