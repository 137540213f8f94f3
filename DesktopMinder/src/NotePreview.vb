Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Quick previews for the desktop: the first lines of plain, RTF and HTML notes, the address in
''' a shortcut, and small picture thumbnails. Everything is Shared, and the private constructor
''' means no instance is ever made.
''' </summary>
Public NotInheritable Class NotePreview

    Private Const PlainBytes As Integer = 2048
    Private Const MarkupBytes As Integer = 32768
    Private Const MostCharacters As Integer = 400
    Private Const MostAddress As Integer = 100
    ''' <summary>
    ''' 64 * 1024 * 1024 is 67,108,864 bytes. A picture larger than that gets no thumbnail at
    ''' all.
    ''' </summary>
    Private Const MostPictureBytes As Long = 64 * 1024 * 1024

    ' The little punctuation mark that says "there's more than we showed you."
    Private Shared ReadOnly Ellipsis As String = ChrW(&H2026)

    ' The kinds of files we treat as pictures.
    Private Shared ReadOnly Pictures As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
        {".png", ".jpg", ".jpeg", ".gif", ".bmp", ".webp", ".tif", ".tiff"}

    ' What the screen last showed for a file, so a file already on screen can
    ' be shown again with no reading of its own. Keyed by path, size, time and
    ' line count, so an edited note is never shown from a past look. At most
    ' two thousand entries are kept, then they start over from scratch.
    Private Shared ReadOnly Seen As New ConcurrentDictionary(Of String, String)

    ' The fonts, colors, styles, and notes that can precede the words of an RTF
    ' file without any of them being words. These groups are dropped whole.
    Private Shared ReadOnly Silent As New HashSet(Of String)(StringComparer.Ordinal) From
        {"fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "generator"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null path is checked as "", so it has no extension and is never a picture.
    ''' </summary>
    Public Shared Function IsImage(ByVal FullPath As String) As Boolean
        Try
            Return Pictures.Contains(Path.GetExtension(If(FullPath, "")))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' The first few lines of a note's words. Blank lines at the start and at
    ' the end are left out. An ellipsis ends it if the file holds more than
    ' what is shown.
    Public Shared Function FirstLines(ByVal FullPath As String, ByVal Count As Integer) As String
        ' Worked is thrown away here, so a reading that failed and an empty note both come
        ' back as "".
        Dim Worked As Boolean = False
        Return Read(FullPath, Count, Worked)
    End Function

    ' The words of a note, read on a background thread, so seeing it later
    ' costs nothing. A file already seen with the same size and time is the
    ' very words shown before, given back with no reading at all. An empty
    ' result from a reading that did not work is not saved, so trying again
    ' later is right.
    Public Shared Function Cached(ByVal FullPath As String, ByVal Count As Integer) As Task(Of String)
        Return Task.Run(Function()
                            ' Key stays "" when the file is gone or cannot be looked at, and
                            ' then nothing is looked up or saved for it.
                            Dim Key As String = ""
                            Try
                                Dim Look As New FileInfo(FullPath)
                                If Look.Exists Then _
                                    Key = FullPath & "|" & Look.LastWriteTimeUtc.Ticks &
                                          "|" & Look.Length & "|" & Count
                            Catch ex As Exception
                                ' A key that cannot be made just means no seen-before check.
                            End Try
                            Dim Words As String = Nothing
                            If Key <> "" AndAlso Seen.TryGetValue(Key, Words) Then Return Words
                            Dim Worked As Boolean = False
                            Dim Got As String = Read(FullPath, Count, Worked)
                            ' Only a reading that worked is kept. A file that could not be
                            ' opened will be read again the next time it is asked for.
                            If Worked AndAlso Key <> "" Then
                                If Seen.Count > 2000 Then Seen.Clear()
                                Seen(Key) = Got
                            End If
                            Return Got
                        End Function)
    End Function

    ' The words of a note, or "" with Worked left False when the reading did
    ' not work at all.
    Private Shared Function Read(ByVal FullPath As String, ByVal Count As Integer, ByRef Worked As Boolean) As String
        Worked = False
        Try
            ' Worked is still False here, so a missing file is never saved into Seen.
            If String.IsNullOrWhiteSpace(FullPath) OrElse Count < 1 OrElse Not File.Exists(FullPath) Then Return ""
            Dim Kind As String = Path.GetExtension(FullPath).ToLowerInvariant()
            Dim Markup As Boolean = (Kind = ".rtf" OrElse Kind = ".html" OrElse Kind = ".htm")

            ' Shortcut files are a tiny line of code instead of words. Their
            ' address is pulled out instead, and it is that that gets shown.
            If Kind = ".url" Then
                Worked = True
                Return AboutALink(FullPath)
            End If

            ' Only the start of the file is ever read. Markup notes get a
            ' bigger start, so their words can be reached past the fonts,
            ' styles and pictures ahead of them.
            Dim Head As Byte() = BeginningOfFile(FullPath, If(Markup, MarkupBytes, PlainBytes))
            ' Worked turns True as soon as the bytes are in. A file that decodes to nothing,
            ' such as one holding a zero byte, is still a reading that worked, and its "" is
            ' saved.
            Worked = True

            If Head.Length = 0 Then Return ""
            Dim Told As String = Decoded(Head)
            If Told Is Nothing Then Return ""

            If Kind = ".rtf" Then
                Told = FromRtf(Told)
            ElseIf Kind = ".html" OrElse Kind = ".htm" Then
                Told = FromHtml(Told)
            End If
            ' The same byte limit that was read is passed on, so "longer" means longer than
            ' what was actually looked at.
            Return Trimmed(Told, Count, FileLongerThan(FullPath, If(Markup, MarkupBytes, PlainBytes)))

        Catch ex As Exception
            Worked = False
            Return ""
        End Try
    End Function

    ' A shortcut: the address of the link, with the title of the shortcut
    ' above it. "" when it will not give up an address.
    Private Shared Function AboutALink(ByVal FullPath As String) As String
        Dim Address As String = UrlFile.Value(FullPath, "URL")
        ' In VB a Nothing string also equals "" here, so a shortcut with no URL line never
        ' reaches the length check.
        If Address = "" Then Return ""
        ' Some links are long addresses. One extra character shows the
        ' reader there is more.
        If Address.Length > MostAddress Then Address = Address.Substring(0, MostAddress).TrimEnd() & Ellipsis
        Dim Title As String = Path.GetFileNameWithoutExtension(FullPath).Trim()
        If Title = "" Then Return Address
        Return Title & vbLf & Address
    End Function

    ' True when the file is bigger than the bytes that were actually read.
    Private Shared Function FileLongerThan(ByVal FullPath As String, ByVal Bytes As Integer) As Boolean
        Try
            Return New FileInfo(FullPath).Length > Bytes
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' The first Most bytes of a file, read so another program's hold on the
    ' file is no hold at all.
    Private Shared Function BeginningOfFile(ByVal FullPath As String, ByVal Most As Integer) As Byte()
        Using Look As New FileStream(FullPath, FileMode.Open, FileAccess.Read,
                                     FileShare.ReadWrite Or FileShare.Delete)
            ' Head(Most - 1) holds exactly Most bytes, with indexes 0 to Most - 1.
            Dim Head(Most - 1) As Byte
            Dim Got As Integer = 0
            ' A single Read may return fewer bytes than were asked for, so reading goes on
            ' until Most bytes are in or the file ends.
            While Got < Most
                Dim Read As Integer = Look.Read(Head, Got, Most - Got)
                If Read <= 0 Then Exit While
                Got += Read
            End While
            ' The unread tail must be cut away. Left as zeros, it would make Decoded find a
            ' zero byte and treat every short file as having no words.
            Array.Resize(Head, Got)
            Return Head
        End Using
    End Function

    ' The words the bytes spell. A byte-order mark ahead of them gives UTF-16
    ' away; a zero byte anywhere else means no words at all. Otherwise UTF-8
    ' when the bytes read as UTF-8 (a letter cut off at the end is let go),
    ' else the computer's own code page.
    Private Shared Function Decoded(ByVal Bytes As Byte()) As String
        ' The UTF-16 marks are checked before the zero-byte test, because UTF-16 words are
        ' full of zero bytes.
        If Bytes.Length >= 2 AndAlso Bytes(0) = &HFF AndAlso Bytes(1) = &HFE Then _
            Return Encoding.Unicode.GetString(Bytes, 2, Bytes.Length - 2)
        If Bytes.Length >= 2 AndAlso Bytes(0) = &HFE AndAlso Bytes(1) = &HFF Then _
            Return Encoding.BigEndianUnicode.GetString(Bytes, 2, Bytes.Length - 2)
        ' A zero byte with no UTF-16 mark ahead of it is taken as a binary file, which gives
        ' Nothing, and Read then gives "".
        If Array.IndexOf(Bytes, CByte(0)) >= 0 Then Return Nothing

        Dim At As Integer = 0
        ' A UTF-8 byte-order mark is skipped so that it does not show up as a character.
        If Bytes.Length >= 3 AndAlso Bytes(0) = &HEF AndAlso Bytes(1) = &HBB AndAlso Bytes(2) = &HBF Then At = 3

        Dim Strict As New UTF8Encoding(False, True)
        ' The read can end partway through a UTF-8 letter of up to four bytes. Dropping up to
        ' three bytes from the end lets such a cut letter go.
        For Drop As Integer = 0 To 3
            If Drop > 0 AndAlso Not CutLetter(Bytes, Bytes.Length - Drop, At) Then Continue For
            Try
                ' A bad UTF-8 byte raises DecoderFallbackException, and a count below zero on
                ' a very short head raises ArgumentOutOfRangeException. Both are
                ' ArgumentExceptions, so either one just moves on to the next shorter length.
                Return Strict.GetString(Bytes, At, Bytes.Length - At - Drop)
            Catch ex As ArgumentException
            End Try
        Next

        ' On .NET, the computer's ANSI code pages are only reachable after this provider is
        ' registered. A code page like this turns any byte into some character, so this last
        ' step always gives words.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage) _
            .GetString(Bytes, At, Bytes.Length - At)
    End Function

    ' True when the bytes from Start to the end are the opening part of a
    ' UTF-8 letter that the end of the bytes cut short.
    Private Shared Function CutLetter(ByVal Bytes As Byte(), ByVal Start As Integer, ByVal At As Integer) As Boolean
        If Start < At OrElse Start >= Bytes.Length Then Return False
        Dim Lead As Byte = Bytes(Start)
        Dim Need As Integer = If(Lead >= &HF0, 4, If(Lead >= &HE0, 3, If(Lead >= &HC0, 2, 0)))
        If Need <= Bytes.Length - Start Then Return False
        For Index As Integer = Start + 1 To Bytes.Length - 1
            If (Bytes(Index) And &HC0) <> &H80 Then Return False
        Next
        Return True
    End Function

    ' The words, with the blank lines at the start and the blank lines at the
    ' end left out, and no longer than Count lines. An ellipsis ends it when
    ' the words go on past what comes out.
    Private Shared Function Trimmed(ByVal Said As String, ByVal Count As Integer,
                                    ByVal MoreInFile As Boolean) As String
        ' CRLF, a lone CR and a lone LF all become one line break. Trailing blanks are
        ' trimmed, so a line of spaces counts as blank.
        Dim Lines As List(Of String) =
            Said.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf) _
                .Split(vbLf.Chars(0)).Select(Function(L) L.TrimEnd()).ToList()
        While Lines.Count > 0 AndAlso Lines(0) = ""
            Lines.RemoveAt(0)
        End While
        While Lines.Count > 0 AndAlso Lines(Lines.Count - 1) = ""
            Lines.RemoveAt(Lines.Count - 1)
        End While
        If Lines.Count = 0 Then Return ""

        ' With Count 3 and five lines left, the first three are kept and More is set.
        Dim More As Boolean = (Lines.Count > Count)
        If More Then Lines = Lines.Take(Count).ToList()
        Dim Joined As String = String.Join(vbLf, Lines)
        ' Very long lines are cut down to the most characters shown.
        If Joined.Length > MostCharacters Then
            ' This cut can fall in the middle of a line. More is set so that the cut is marked
            ' with an ellipsis.
            Joined = Joined.Substring(0, MostCharacters)
            More = True
        End If
        ' The file goes on past the bytes that were read. If the shown lines filled Count,
        ' words may follow, so an ellipsis is added. If fewer lines were shown, the whole note
        ' fit.
        If MoreInFile AndAlso Lines.Count >= Count Then More = True
        Return If(More, Joined.TrimEnd() & Ellipsis, Joined)
    End Function

    ' The words of an RTF note, with its control words left out and the
    ' groups that hold fonts, colors, styles, pictures and the like dropped
    ' whole.
    Private Shared Function FromRtf(ByVal Source As String) As String
        Dim Words As New StringBuilder
        ' Each "{" saves the skipping state of the outer group and each "}" brings it back. A
        ' dropped group therefore hides every group inside it and ends exactly where it
        ' closes.
        Dim Hide As New Stack(Of Boolean)
        Dim Skip As Boolean = False
        Dim Position As Integer = 0
        Dim Translator As Encoding = Nothing

        While Position < Source.Length
            Select Case Source(Position)
                Case "{"c
                    Hide.Push(Skip)
                    If Not Skip AndAlso GroupIsSilent(Source, Position + 1) Then Skip = True
                    Position += 1
                Case "}"c
                    ' A "}" with no matching "{" is ignored instead of failing, since the head
                    ' may start or end partway through a group.
                    If Hide.Count > 0 Then Skip = Hide.Pop()
                    Position += 1
                Case "\"c
                    Position += 1
                    If Position >= Source.Length Then Exit While
                    Dim Mark As Char = Source(Position)
                    If Mark = "\"c OrElse Mark = "{"c OrElse Mark = "}"c Then
                        If Not Skip Then Words.Append(Mark)
                        Position += 1
                    ElseIf Mark = "'"c Then
                        ' A letter given as two hex digits, in the Western code page.
                        Dim Pair As Integer
                        ' The two hex digits must be there and be valid. Inside a dropped
                        ' group nothing is added, but the digits are still passed over below.
                        If Position + 2 < Source.Length AndAlso
                                Integer.TryParse(Source.Substring(Position + 1, 2),
                                                 Globalization.NumberStyles.HexNumber,
                                                 Globalization.CultureInfo.InvariantCulture, Pair) AndAlso
                                Not Skip Then
                            If Translator Is Nothing Then
                                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                                Translator = Encoding.GetEncoding(1252)
                            End If
                            Words.Append(Translator.GetString(New Byte() {CByte(Pair)}))
                        End If
                        ' Three characters (the quote and two digits) are always passed over,
                        ' whether or not a letter was added.
                        Position += 3
                    ElseIf Char.IsLetter(Mark) Then
                        Dim Start As Integer = Position
                        While Position < Source.Length AndAlso Char.IsLetter(Source(Position))
                            Position += 1
                        End While
                        Dim Word As String = Source.Substring(Start, Position - Start)
                        Dim Number As String = ""
                        If Position < Source.Length AndAlso
                                (Source(Position) = "-"c OrElse Char.IsDigit(Source(Position))) Then
                            Dim NumberStart As Integer = Position
                            Position += 1
                            While Position < Source.Length AndAlso Char.IsDigit(Source(Position))
                                Position += 1
                            End While
                            Number = Source.Substring(NumberStart, Position - NumberStart)
                        End If
                        ' The blank at its end goes with the mark, not the words.
                        If Position < Source.Length AndAlso Source(Position) = " "c Then Position += 1

                        If Not Skip Then
                            If Word = "par" OrElse Word = "line" Then
                                Words.Append(vbLf)
                            ElseIf Word = "tab" Then
                                Words.Append(vbTab)
                            ElseIf Word = "u" Then
                                Dim Letter As Integer
                                If Integer.TryParse(Number, Letter) Then _
                                    Words.Append(ChrW(If(Letter < 0, Letter + 65536, Letter)))
                                If Position < Source.Length AndAlso
                                        Source(Position) <> "\"c AndAlso Source(Position) <> "{"c AndAlso
                                        Source(Position) <> "}"c Then
                                    Position += 1
                                ElseIf Position + 3 < Source.Length AndAlso
                                        Source(Position) = "\"c AndAlso Source(Position + 1) = "'"c Then
                                    Position += 4
                                End If
                            End If
                        End If
                    Else
                        ' A mark with no name; none of it is words.
                        Position += 1
                    End If
                ' Line breaks in RTF source are not words. New lines come only from \par and
                ' \line.
                Case ControlChars.Lf, ControlChars.Cr
                    Position += 1
                Case Else
                    If Not Skip Then Words.Append(Source(Position))
                    Position += 1
            End Select
        End While
        Return Words.ToString()
    End Function

    ' True when the group at this place is one of the silent kinds - picture
    ' rules, font lists, style lists, and the rest - and so is skipped as it
    ' is read.
    Private Shared Function GroupIsSilent(ByVal Source As String, ByVal Where As Integer) As Boolean
        ' Where is the character just after "{". A group is only silent when a control word
        ' opens it right there.
        If Where + 1 >= Source.Length OrElse Source(Where) <> "\"c Then Return False
        ' A group that starts with \* may be skipped by a reader that does
        ' not know it.
        If Source(Where + 1) = "*"c Then Return True

        Dim At As Integer = Where + 1
        While At < Source.Length AndAlso Char.IsLetter(Source(At))
            At += 1
        End While
        ' For "{\fonttbl{\f0 ...}}" the name read is "fonttbl", which is in Silent. Names must
        ' match in full: "pictx" would not count as "pict".
        Return Silent.Contains(Source.Substring(Where + 1, At - Where - 1))
    End Function

    ' The words of an HTML note, with its tags, comments, scripts, styles and
    ' title left out. Breaks, paragraphs and the like start new lines; runs of
    ' blanks become one, and blank lines are dropped.
    Private Shared Function FromHtml(ByVal Source As String) As String
        Dim Found As String = WithoutOpenEnd(Source)
        ' Comments go first, so that tags written inside a comment are never acted on.
        Found = Regex.Replace(Found, "<!--.*?-->", " ", RegexOptions.Singleline)
        ' Scripts, styles and titles are removed with their contents before tags are stripped.
        ' Otherwise their inner text would be left behind as words.
        Found = Regex.Replace(Found, "<(script|style|title)\b.*?</\1\s*>", " ",
                              RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' Breaks and block ends must become new lines before every remaining tag is removed,
        ' or the line structure is lost.
        Found = Regex.Replace(Found, "<br\s*/?>|</(p|div|li|tr|h[1-6])\s*>", vbLf,
                              RegexOptions.IgnoreCase)
        Found = Regex.Replace(Found, "<[^>]*>", "")

        ' Entities are decoded only after tags are gone, so a written "&lt;b&gt;" stays as
        ' words and is not mistaken for a tag.
        Found = WebUtility.HtmlDecode(Found)

        Dim Lines As IEnumerable(Of String) =
            Found.Replace(vbCr, "").Split(vbLf.Chars(0)) _
                .Select(Function(L) Regex.Replace(L, "[ \t" & ChrW(160) & "]+", " ").Trim()) _
                .Where(Function(L) L <> "")
        Return String.Join(vbLf, Lines)
    End Function

    ' The markup with any comment, script, style, title or tag that the read
    ' bytes cut off partway left out.
    Private Shared Function WithoutOpenEnd(ByVal Source As String) As String
        ' The head is cut at a fixed byte count, so a comment, script, style or title may
        ' start but not end inside it. The regexes would then miss it and its contents would
        ' leak into the words, so everything from its start is dropped.
        Dim Open As Integer = Source.LastIndexOf("<!--", StringComparison.Ordinal)
        If Open >= 0 AndAlso Source.IndexOf("-->", Open, StringComparison.Ordinal) < 0 Then
            Source = Source.Substring(0, Open)
        End If
        For Each Begin As String In {"<script", "<style", "<title"}
            Open = Source.LastIndexOf(Begin, StringComparison.OrdinalIgnoreCase)
            If Open >= 0 AndAlso
                    Source.IndexOf("</" & Begin.Substring(1), Open, StringComparison.OrdinalIgnoreCase) < 0 _
                    Then Source = Source.Substring(0, Open)
        Next
        ' A final tag cut off with no ">" is dropped for the same reason.
        Open = Source.LastIndexOf("<"c)
        If Open >= 0 AndAlso Source.IndexOf(">"c, Open) < 0 Then Source = Source.Substring(0, Open)
        Return Source
    End Function

    ' The picture shown small, as a new thing. Nothing when the file is not a
    ' picture, cannot be read, or is too large to look at.
    Public Shared Function Small(ByVal FullPath As String, ByVal Side As Integer) As Image
        Try
            ' Each check returns Nothing early. No file is opened for a path that is not a
            ' picture or is not there.
            If Side < 1 OrElse Not IsImage(FullPath) OrElse Not File.Exists(FullPath) Then Return Nothing
            ' Pictures on volumes that cannot be mapped are left alone, and
            ' nothing larger than the limit is read.
            If Not Volumes.CanBeMapped(FullPath) OrElse
                    New FileInfo(FullPath).Length > MostPictureBytes Then Return Nothing
            Using From As New FileStream(FullPath, FileMode.Open, FileAccess.Read,
                                         FileShare.ReadWrite Or FileShare.Delete)
                Using Look As Image = Image.FromStream(From, False, False)
                    If Look.Width < 1 OrElse Look.Height < 1 Then Return Nothing
                    ' A 640 by 480 picture with Side 64 gives Ratio 0.1, making it 64 by 48. A
                    ' 32 by 20 picture gets Ratio 1 and keeps its size, so a picture is never
                    ' enlarged.
                    Dim Ratio As Double = Math.Min(1, Math.Min(Side / CDbl(Look.Width),
                                                               Side / CDbl(Look.Height)))
                    Dim ToWidth As Integer = Math.Max(1, CInt(Look.Width * Ratio))
                    Dim ToHeight As Integer = Math.Max(1, CInt(Look.Height * Ratio))
                    ' Made holds its own pixels. The stream and Look can be closed when these
                    ' blocks end without harming it.
                    Dim Made As New Bitmap(ToWidth, ToHeight, PixelFormat.Format32bppArgb)
                    Try
                        Using Pen As Graphics = Graphics.FromImage(Made)
                            Pen.InterpolationMode = InterpolationMode.HighQualityBicubic
                            Pen.DrawImage(Look, 0, 0, ToWidth, ToHeight)
                        End Using
                        ' The caller owns the returned bitmap and has to dispose it. If
                        ' drawing fails, it is disposed here instead.
                        Return Made
                    Catch ex As Exception
                        Made.Dispose()
                        Return Nothing
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
