' Keeps a rectangular grid of string cells, with optional heading-row and heading-column flags,
' and converts it to and from delimited text, files, HTML and the Windows HTML clipboard format.
' The grid is kept rectangular by `EnsureSize`, `EmptyRow`, the insert, delete and move methods,
' and `FromRows`, so every row list holds exactly `_Columns` entries and cells can be indexed
' directly. `ReadFile` detects the encoding, line ending and trailing line break into a
' `TableFileFormat` before parsing with `FromDelimited`, and `WriteFile` reuses that format so a
' file round-trips in the same layout. HTML import parses with AngleSharp and flattens each cell
' through `Gather` and `CellText`, which reverse the space, tab and line-break encoding that
' `ToHtml` and `HtmlText` write.
Imports System.Text
Imports System.Text.RegularExpressions
Imports AngleSharp.Dom
Imports AngleSharp.Html.Dom
Imports AngleSharp.Html.Parser

Public NotInheritable Class Table_Basic

    ''' <summary>
    ''' Row-major storage: the outer list holds rows, and each inner list holds one string per
    ''' column, never `Nothing`.
    ''' </summary>
    Private ReadOnly _Cells As New List(Of List(Of String))
    ''' <summary>
    ''' The width is stored apart from the rows, so a table with zero rows can still have columns.
    ''' </summary>
    Private _Columns As Integer
    Private _HeadingRow As Boolean
    Private _HeadingColumn As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Non-positive counts leave that dimension at zero, because `EnsureSize` only ever grows.
    ''' </summary>
    Public Sub New(Rows As Integer, Columns As Integer)
        EnsureSize(Rows, Columns)
    End Sub

    Public ReadOnly Property RowCount As Integer
        Get
            Return _Cells.Count
        End Get
    End Property

    Public ReadOnly Property ColumnCount As Integer
        Get
            Return _Columns
        End Get
    End Property

    Public Property HeadingRow As Boolean
        Get
            Return _HeadingRow
        End Get
        Set(Value As Boolean)
            _HeadingRow = Value
        End Set
    End Property

    Public Property HeadingColumn As Boolean
        Get
            Return _HeadingColumn
        End Get
        Set(Value As Boolean)
            _HeadingColumn = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading outside the grid returns "" instead of throwing. Writing to any non-negative
    ''' position grows the table to include it, so setting (4, 2) on an empty table gives 5 rows by
    ''' 3 columns. Writes with a negative index are ignored, and `Nothing` is stored as "".
    ''' </summary>
    Default Public Property Item(Row As Integer, Column As Integer) As String
        Get
            If Row < 0 OrElse Row >= _Cells.Count OrElse Column < 0 OrElse Column >= _Columns Then Return ""
            Return _Cells(Row)(Column)
        End Get
        Set(Value As String)
            If Row >= 0 AndAlso Column >= 0 Then
                EnsureSize(Row + 1, Column + 1)
                _Cells(Row)(Column) = If(Value, "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only grows, never shrinks. Existing rows are widened and `_Columns` is updated before new
    ''' rows are appended, so `EmptyRow` already creates rows at the new width.
    ''' </summary>
    Public Sub EnsureSize(Rows As Integer, Columns As Integer)
        If Columns > _Columns Then
            For Each R As List(Of String) In _Cells
                While R.Count < Columns
                    R.Add("")
                End While
            Next
            _Columns = Columns
        End If
        While _Cells.Count < Rows
            _Cells.Add(EmptyRow())
        End While
    End Sub

    Private Function EmptyRow() As List(Of String)
        Dim Row As New List(Of String)(_Columns)
        For Index As Integer = 1 To _Columns
            Row.Add("")
        Next
        Return Row
    End Function

    ''' <summary>
    ''' The position is clamped, so -3 inserts at the top and any value past the end appends.
    ''' </summary>
    Public Sub InsertRow(At As Integer)
        _Cells.Insert(Math.Max(0, Math.Min(At, _Cells.Count)), EmptyRow())
    End Sub

    ''' <summary>
    ''' Clamped like `InsertRow`. `_Columns` grows even when there are no rows, so rows added later
    ''' get the new width.
    ''' </summary>
    Public Sub InsertColumn(At As Integer)
        Dim Position As Integer = Math.Max(0, Math.Min(At, _Columns))
        For Each Row As List(Of String) In _Cells
            Row.Insert(Position, "")
        Next
        _Columns += 1
    End Sub

    Public Sub DeleteRow(At As Integer)
        If At >= 0 AndAlso At < _Cells.Count Then _Cells.RemoveAt(At)
    End Sub

    Public Sub DeleteColumn(At As Integer)
        If At < 0 OrElse At >= _Columns Then Return
        For Each Row As List(Of String) In _Cells
            Row.RemoveAt(At)
        Next
        _Columns -= 1
    End Sub

    ''' <summary>
    ''' `Target` is read after the row has been removed. For example, in a 4-row table, moving row 0
    ''' to 2 leaves 3 rows and then inserts at index 2, so the row ends up third. Targets past the
    ''' end append.
    ''' </summary>
    Public Sub MoveRow(Source As Integer, Target As Integer)
        If Source < 0 OrElse Source >= _Cells.Count Then Return
        Dim Row As List(Of String) = _Cells(Source)
        _Cells.RemoveAt(Source)
        _Cells.Insert(Math.Max(0, Math.Min(Target, _Cells.Count)), Row)
    End Sub

    Public Sub MoveColumn(Source As Integer, Target As Integer)
        If Source < 0 OrElse Source >= _Columns Then Return
        ' The column count doesn't change, so the target is clamped to the last existing column
        ' rather than to `_Columns`.
        Dim Position As Integer = Math.Max(0, Math.Min(Target, _Columns - 1))
        For Each Row As List(Of String) In _Cells
            Dim Value As String = Row(Source)
            Row.RemoveAt(Source)
            Row.Insert(Position, Value)
        Next
    End Sub

    ''' <summary>
    ''' Each row list is copied, so editing the clone's cells or structure leaves this table
    ''' unchanged.
    ''' </summary>
    Public Function Clone() As Table_Basic
        Dim Result As New Table_Basic With {
            .HeadingRow = HeadingRow,
            .HeadingColumn = HeadingColumn
        }
        Result._Columns = _Columns
        For Each Row As List(Of String) In _Cells
            Result._Cells.Add(New List(Of String)(Row))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Compares dimensions, heading flags and every cell with ordinal, case-sensitive equality. A
    ''' `Nothing` argument is unequal, and the same instance is equal without scanning.
    ''' </summary>
    Public Function SameAs(Other As Table_Basic) As Boolean
        If Other Is Nothing Then Return False
        If Object.ReferenceEquals(Other, Me) Then Return True
        If Other._Columns <> _Columns OrElse Other._Cells.Count <> _Cells.Count Then Return False
        If Other.HeadingRow <> HeadingRow OrElse Other.HeadingColumn <> HeadingColumn Then Return False
        For RowIndex As Integer = 0 To _Cells.Count - 1
            For ColumnIndex As Integer = 0 To _Columns - 1
                If Not String.Equals(_Cells(RowIndex)(ColumnIndex), Other._Cells(RowIndex)(ColumnIndex), StringComparison.Ordinal) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Spreadsheet-style letters in bijective base 26, where the decrement before each digit makes
    ''' "Z" roll over to "AA". Trace for Index 27: Position 28 becomes 27, 27 Mod 26 = 1 gives "B",
    ''' and 27 \ 26 = 1. That 1 becomes 0, giving "A". The result is "AB". Index 0 gives "A", 25
    ''' gives "Z" and 26 gives "AA".
    ''' </summary>
    Public Shared Function ColumnName(Index As Integer) As String
        If Index < 0 Then Return ""
        Dim Number As New StringBuilder
        Dim Position As Integer = Index + 1
        Do While Position > 0
            Position -= 1
            Number.Insert(0, ChrW(65 + (Position Mod 26)))
            Position \= 26
        Loop
        Return Number.ToString
    End Function

    ''' <summary>
    ''' Inverse of `ColumnName` and case-insensitive: "ab" gives 1*26 + 2 = 28, returned as 27. The
    ''' `Long` accumulator and the `MaxValue` check turn over-long names into -1 instead of
    ''' overflowing, as they do for empty names or any non-letter.
    ''' </summary>
    Public Shared Function ColumnIndex(Name As String) As Integer
        If String.IsNullOrEmpty(Name) Then Return -1
        Dim Index As Long = 0
        For Each Character As Char In Name.ToUpperInvariant
            If Character < "A"c OrElse Character > "Z"c Then Return -1
            Index = Index * 26 + (AscW(Character) - 64)
            If Index > Integer.MaxValue Then Return -1
        Next
        Return CInt(Index) - 1
    End Function

    ''' <summary>
    ''' The width is the longest row. Shorter rows are padded in place, and the given lists become
    ''' the table's rows without being copied, so callers hand over ownership.
    ''' </summary>
    Private Shared Function FromRows(Rows As List(Of List(Of String))) As Table_Basic
        Dim Result As New Table_Basic
        For Each Row As List(Of String) In Rows
            Result._Columns = Math.Max(Result._Columns, Row.Count)
        Next
        For Each Row As List(Of String) In Rows
            While Row.Count < Result._Columns
                Row.Add("")
            End While
            Result._Cells.Add(Row)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Only ".tsv" and ".tab" (in any case) select a tab. Every other extension, a missing
    ''' extension or `Nothing` gives a comma.
    ''' </summary>
    Public Shared Function DelimiterFor(FilePath As String) As Char
        Select Case IO.Path.GetExtension(If(FilePath, "")).ToLowerInvariant
            Case ".tsv", ".tab"
                Return ControlChars.Tab
            Case Else
                Return ","c
        End Select
    End Function

    ''' <summary>
    ''' A character-by-character parser. A quote starts a quoted section only when the field is
    ''' still empty and `QuotedEnd` finds a proper closing quote; otherwise the quote is kept as
    ''' literal text. So `a,"b,c",d` gives three fields with "b,c" in the middle, while `"x"y` stays
    ''' as the literal text `"x"y`.
    ''' </summary>
    Public Shared Function FromDelimited(Text As String, Delimiter As Char) As Table_Basic
        Dim Rows As New List(Of List(Of String))
        If Text Is Nothing Then Text = ""
        Dim Row As New List(Of String)
        Dim Field As New StringBuilder
        ' Tracks whether the current line has any content. A final line without a line break is
        ' then kept, but a trailing line break doesn't add an empty row.
        Dim AnyField As Boolean = False
        ' A leading U+FEFF byte-order mark left in the text is skipped, not read as cell content.
        Dim Position As Integer = If(Text.Length > 0 AndAlso Text(0) = ChrW(&HFEFF), 1, 0)
        While Position < Text.Length
            Dim Character As Char = Text(Position)
            Dim QuoteEnd As Integer = If(Character = """"c AndAlso Field.Length = 0, QuotedEnd(Text, Position, Delimiter), -1)
            If QuoteEnd > 0 Then
                ' Doubled quotes inside a quoted section become one quote. A quoted section may
                ' span line breaks.
                Field.Append(Text.Substring(Position + 1, QuoteEnd - Position - 1).Replace("""""", """"))
                Position = QuoteEnd + 1
                AnyField = True
            Else
                If Character = Delimiter Then
                    Row.Add(Field.ToString)
                    Field.Clear()
                    AnyField = True
                ElseIf Character = ControlChars.Cr OrElse Character = ControlChars.Lf Then
                    ' CRLF is consumed as one break, and a lone CR or LF also ends the row.
                    If Character = ControlChars.Cr AndAlso Position + 1 < Text.Length AndAlso Text(Position + 1) = ControlChars.Lf Then Position += 1
                    Row.Add(Field.ToString)
                    Field.Clear()
                    Rows.Add(Row)
                    Row = New List(Of String)
                    ' Each line break always adds the pending field first, so a blank line between
                    ' rows becomes a row with a single "" cell. For example, "a\n\nb" gives three
                    ' rows.
                    AnyField = False
                Else
                    Field.Append(Character)
                    AnyField = True
                End If
                Position += 1
            End If
        End While
        ' Empty text gives zero rows, and text ending in a line break adds no extra row.
        If AnyField Then
            Row.Add(Field.ToString)
            Rows.Add(Row)
        End If
        Return FromRows(Rows)
    End Function

    ''' <summary>
    ''' Returns the index of the closing quote, skipping doubled quotes. It returns -1 when the
    ''' first single quote isn't followed by the delimiter, CR, LF or end of text, or when the quote
    ''' is never closed. The caller then treats the opening quote literally.
    ''' </summary>
    Private Shared Function QuotedEnd(Text As String, Open As Integer, Delimiter As Char) As Integer
        Dim Position As Integer = Open + 1
        While Position < Text.Length
            If Text(Position) = """"c Then
                If Position + 1 < Text.Length AndAlso Text(Position + 1) = """"c Then
                    Position += 2
                    Continue While
                End If
                Dim After As Integer = Position + 1
                If After >= Text.Length OrElse Text(After) = Delimiter OrElse Text(After) = ControlChars.Cr OrElse Text(After) = ControlChars.Lf Then Return Position
                Return -1
            End If
            Position += 1
        End While
        Return -1
    End Function

    ''' <summary>
    ''' A value is quoted when it contains the delimiter, a quote, CR or LF. An empty cell in a
    ''' single-column last row with no trailing line break is also written as "". Otherwise that row
    ''' would be an empty final line, which `FromDelimited` drops. For example, rows "a" and "" are
    ''' written as `a` CRLF `""` and read back as two rows.
    ''' </summary>
    Public Function ToDelimited(Delimiter As Char, LineEnd As String, EndsWithLine As Boolean) As String
        Dim Text As New StringBuilder
        For RowIndex As Integer = 0 To _Cells.Count - 1
            Dim LastRow As Boolean = RowIndex = _Cells.Count - 1
            For ColumnIndex As Integer = 0 To _Columns - 1
                If ColumnIndex > 0 Then Text.Append(Delimiter)
                Dim Value As String = _Cells(RowIndex)(ColumnIndex)
                If (LastRow AndAlso Not EndsWithLine AndAlso _Columns = 1 AndAlso Value.Length = 0) OrElse Value.IndexOf(Delimiter) >= 0 OrElse Value.IndexOf(""""c) >= 0 OrElse Value.IndexOf(ControlChars.Cr) >= 0 OrElse Value.IndexOf(ControlChars.Lf) >= 0 Then
                    Text.Append(""""c).Append(Value.Replace("""", """""")).Append(""""c)
                Else
                    Text.Append(Value)
                End If
            Next
            ' A line end follows every row except the last, which gets one only when
            ' `EndsWithLine` is set.
            If Not LastRow OrElse EndsWithLine Then Text.Append(LineEnd)
        Next
        Return Text.ToString
    End Function

    ''' <summary>
    ''' `Decode` fills in `Format.Encoding`, and the line end and trailing-break flag come from the
    ''' decoded text. This lets `WriteFile` reproduce the file's layout.
    ''' </summary>
    Public Shared Function ReadFile(FilePath As String) As TableFileRead
        Dim Format As TableFileFormat = TableFileFormat.ForPath(FilePath)
        Dim Text As String = Decode(IO.File.ReadAllBytes(FilePath), Format)
        Format.LineEnd = LineEndOf(Text, Format.Delimiter)
        Format.EndsWithLine = Text.Length > 0 AndAlso (Text(Text.Length - 1) = ControlChars.Lf OrElse Text(Text.Length - 1) = ControlChars.Cr)
        Return New TableFileRead(FromDelimited(Text, Format.Delimiter), Format)
    End Function

    ''' <summary>
    ''' The bytes go to a temporary file next to the destination, which then replaces or becomes the
    ''' destination, so readers see either the old file or the complete new one. `Encode` may switch
    ''' `Format.Encoding` to `Utf8Bom`, changing the caller's format object.
    ''' </summary>
    Public Shared Sub WriteFile(FilePath As String, Table As Table_Basic, Format As TableFileFormat)
        Dim Buffer As Byte() = Encode(Table.ToDelimited(Format.Delimiter, Format.LineEnd, Format.EndsWithLine), Format)
        Dim Destination As String = IO.Path.GetFullPath(FilePath)
        ' The temporary file sits in the same directory, so `File.Replace` and `File.Move` stay
        ' within one volume, and the 8 random hex characters keep concurrent writes from
        ' colliding.
        Dim Temp As String = IO.Path.Combine(IO.Path.GetDirectoryName(Destination), IO.Path.GetFileName(Destination) & "." & Guid.NewGuid.ToString("N").Substring(0, 8) & ".tmp")
        Try
            IO.File.WriteAllBytes(Temp, Buffer)
            If IO.File.Exists(Destination) Then
                IO.File.Replace(Temp, Destination, Nothing)
            Else
                IO.File.Move(Temp, Destination)
            End If
        Catch
            ' A failure while deleting the temporary file is swallowed so that `Throw` rethrows
            ' the original exception.
            Try
                If IO.File.Exists(Temp) Then IO.File.Delete(Temp)
            Catch
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Registers the code-pages provider once, which runtimes without built-in code page 1252 need
    ''' before `GetEncoding(1252)` works.
    ''' </summary>
    Private Shared CodePagesReady As Boolean
    Private Shared Sub NeedCodePages()
        If CodePagesReady Then Return
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        CodePagesReady = True
    End Sub

    ''' <summary>
    ''' A BOM is checked first and stripped from the text. Without one, the strict UTF-8 decoder
    ''' throws on invalid bytes (`DecoderFallbackException` derives from `ArgumentException`), and
    ''' the bytes are then read as Windows-1252, which maps every byte. Pure ASCII therefore reads
    ''' as `Utf8`.
    ''' </summary>
    Private Shared Function Decode(Bytes As Byte(), Format As TableFileFormat) As String
        If Bytes.Length >= 3 AndAlso Bytes(0) = &HEF AndAlso Bytes(1) = &HBB AndAlso Bytes(2) = &HBF Then
            Format.Encoding = TableEncoding.Utf8Bom
            Return New UTF8Encoding(False).GetString(Bytes, 3, Bytes.Length - 3)
        End If
        If Bytes.Length >= 2 AndAlso Bytes(0) = &HFF AndAlso Bytes(1) = &HFE Then
            Format.Encoding = TableEncoding.Utf16Le
            Return Text.Encoding.Unicode.GetString(Bytes, 2, Bytes.Length - 2)
        End If
        If Bytes.Length >= 2 AndAlso Bytes(0) = &HFE AndAlso Bytes(1) = &HFF Then
            Format.Encoding = TableEncoding.Utf16Be
            Return Text.Encoding.BigEndianUnicode.GetString(Bytes, 2, Bytes.Length - 2)
        End If
        Try
            Dim Strict As New UTF8Encoding(False, True)
            Dim Content As String = Strict.GetString(Bytes)
            Format.Encoding = TableEncoding.Utf8
            Return Content
        Catch Ex As ArgumentException
            NeedCodePages()
            Format.Encoding = TableEncoding.Windows1252
            Return Text.Encoding.GetEncoding(1252).GetString(Bytes)
        End Try
    End Function

    Private Shared Function Encode(Text As String, Format As TableFileFormat) As Byte()
        ' Windows-1252 output uses an exception fallback, so any character it can't represent
        ' switches the format to UTF-8 with a BOM instead of writing replacement characters.
        If Format.Encoding = TableEncoding.Windows1252 Then
            NeedCodePages()
            Try
                Return Encoding.GetEncoding(1252, EncoderFallback.ExceptionFallback, DecoderFallback.ReplacementFallback).GetBytes(Text)
            Catch Ex As EncoderFallbackException
                Format.Encoding = TableEncoding.Utf8Bom
            End Try
        End If
        ' Each BOM format gets its signature bytes written first. Plain `Utf8` falls to `Case
        ' Else` and has no BOM.
        Select Case Format.Encoding
            Case TableEncoding.Utf8Bom
                Return {CByte(&HEF), CByte(&HBB), CByte(&HBF)}.Concat(New UTF8Encoding(False).GetBytes(Text)).ToArray
            Case TableEncoding.Utf16Le
                Return {CByte(&HFF), CByte(&HFE)}.Concat(Encoding.Unicode.GetBytes(Text)).ToArray
            Case TableEncoding.Utf16Be
                Return {CByte(&HFE), CByte(&HFF)}.Concat(Encoding.BigEndianUnicode.GetBytes(Text)).ToArray
            Case Else
                Return New UTF8Encoding(False).GetBytes(Text)
        End Select
    End Function

    ''' <summary>
    ''' Returns the first line break outside quoted fields, so breaks inside cells don't count. It
    ''' uses the same quote-at-field-start rule as `FromDelimited`. For example, a quoted "a LF b"
    ''' followed by CRLF gives CRLF. Text with no break defaults to CRLF.
    ''' </summary>
    Private Shared Function LineEndOf(Text As String, Delimiter As Char) As String
        Dim Position As Integer = 0
        While Position < Text.Length
            Dim Character As Char = Text(Position)
            Dim FieldStart As Boolean = Position = 0 OrElse Text(Position - 1) = Delimiter OrElse Text(Position - 1) = ControlChars.Cr OrElse Text(Position - 1) = ControlChars.Lf
            If Character = """"c AndAlso FieldStart Then
                Dim Finish As Integer = QuotedEnd(Text, Position, Delimiter)
                If Finish > 0 Then
                    Position = Finish + 1
                    Continue While
                End If
            End If
            If Character = ControlChars.Lf Then Return ControlChars.Lf
            If Character = ControlChars.Cr Then Return If(Position + 1 < Text.Length AndAlso Text(Position + 1) = ControlChars.Lf, ControlChars.Cr & ControlChars.Lf, ControlChars.Cr)
            Position += 1
        End While
        Return ControlChars.Cr & ControlChars.Lf
    End Function

    Public Function ToHtml() As String
        Dim Html As New StringBuilder("<table><tbody>")
        For RowIndex As Integer = 0 To _Cells.Count - 1
            Html.Append("<tr>")
            For ColumnIndex As Integer = 0 To _Columns - 1
                ' `AndAlso` binds tighter than `OrElse`, so a cell is a heading when it is in row
                ' 0 with `HeadingRow` set, or in column 0 with `HeadingColumn` set.
                Dim Tag As String = If(HeadingRow AndAlso RowIndex = 0 OrElse HeadingColumn AndAlso ColumnIndex = 0, "th", "td")
                Html.Append("<"c).Append(Tag).Append(">")
                Html.Append(HtmlText(_Cells(RowIndex)(ColumnIndex)))
                Html.Append("</").Append(Tag).Append(">")
            Next
            Html.Append("</tr>")
        Next
        Return Html.Append("</tbody></table>").ToString
    End Function

    ''' <summary>
    ''' CRLF and lone CR are normalised to LF, and each line after the first is preceded by
    ''' `&lt;br&gt;`. `&amp;`, `&lt;` and `&gt;` are escaped, so cell text can't become markup.
    ''' </summary>
    Private Shared Function HtmlText(Text As String) As String
        Dim Result As New StringBuilder
        For LineIndex As Integer = 0 To Text.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf).Split(ControlChars.Lf).Length - 1
            If LineIndex > 0 Then Result.Append("<br>")
            Dim Line As String = Text.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf).Split(ControlChars.Lf)(LineIndex)
            For Index As Integer = 0 To Line.Length - 1
                Select Case Line(Index)
                    Case "&"c
                        Result.Append("&amp;")
                    Case "<"c
                        Result.Append("&lt;")
                    Case ">"c
                        Result.Append("&gt;")
                    Case " "c
                        ' Leading, trailing and repeated spaces become &nbsp; so HTML whitespace
                        ' collapsing keeps them. For example, "a  b" becomes "a &nbsp;b". CellText
                        ' turns them back into spaces.
                        Result.Append(If(Index = 0 OrElse Index = Line.Length - 1 OrElse Line(Index - 1) = " "c, "&nbsp;", " "))
                    Case ControlChars.Tab
                        ' The `white-space:pre` style makes `Gather` keep the tab verbatim when
                        ' the HTML is read back.
                        Result.Append("<span style=""white-space:pre"">" & ControlChars.Tab & "</span>")
                    Case Else
                        Result.Append(Line(Index))
                End Select
            Next
        Next
        Return Result.ToString
    End Function

    ''' <summary>
    ''' Returns `Nothing` when there is no "&lt;table" text or no table element, and reads only the
    ''' first table. Each `colspan` beyond 1 adds empty cells, capped at 1000 per cell. The heading
    ''' flags start true and are cleared by any non-`th` cell in the first row or first position.
    ''' </summary>
    Public Shared Function FromHtml(Html As String) As Table_Basic
        If String.IsNullOrEmpty(Html) OrElse Html.IndexOf("<table", StringComparison.OrdinalIgnoreCase) < 0 Then Return Nothing
        Dim Document As IDocument = New HtmlParser().ParseDocument(Html)
        Dim HtmlTable As IHtmlTableElement = TryCast(Document.QuerySelector("table"), IHtmlTableElement)
        If HtmlTable Is Nothing Then Return Nothing
        Dim Rows As New List(Of List(Of String))
        Dim HeadingRow As Boolean = True
        Dim HeadingColumn As Boolean = True
        For Each TableRow As IHtmlTableRowElement In HtmlTable.Rows
            Dim Row As New List(Of String)
            For Each Cell As IHtmlTableCellElement In TableRow.Cells
                Dim IsHeading As Boolean = String.Equals(Cell.LocalName, "th", StringComparison.OrdinalIgnoreCase)
                If Row.Count = 0 AndAlso Not IsHeading Then HeadingColumn = False
                If Rows.Count = 0 AndAlso Not IsHeading Then HeadingRow = False
                Row.Add(CellText(Cell))
                For Span As Integer = 2 To Math.Min(Cell.ColumnSpan, 1000)
                    Row.Add("")
                Next
            Next
            ' An empty row has no heading cell, so it clears the heading column, and also the
            ' heading row when it is the first row.
            If Row.Count = 0 Then
                If Rows.Count = 0 Then HeadingRow = False
                HeadingColumn = False
            End If
            Rows.Add(Row)
        Next
        Dim Result As Table_Basic = FromRows(Rows)
        Result.HeadingRow = (Rows.Count > 0) AndAlso HeadingRow
        ' A table that is only one all-`th` row is reported as a heading row but not a heading
        ' column. For example, `<tr><th>a</th><th>b</th></tr>` gives `HeadingRow` True and
        ' `HeadingColumn` False.
        Result.HeadingColumn = (Rows.Count > 0) AndAlso HeadingColumn AndAlso (Not Result.HeadingRow OrElse Rows.Count > 1)
        Return Result
    End Function

    ''' <summary>
    ''' Spaces next to line breaks are removed, then outer spaces and LFs are trimmed. A `HardBreak`
    ''' is not trimmed, so a trailing `&lt;br&gt;` survives. A cell holding only a no-break space,
    ''' such as an `&amp;nbsp;` placeholder, becomes empty. Other no-break spaces become spaces,
    ''' undoing `HtmlText`'s `&amp;nbsp;` encoding.
    ''' </summary>
    Private Shared Function CellText(Cell As INode) As String
        Dim Text As New StringBuilder
        Gather(Cell, Text, False)
        Dim Result As String = Regex.Replace(Text.ToString, " *\n *", ControlChars.Lf)
        Result = Regex.Replace(Result, " *" & HardBreak & " *", HardBreak)
        Result = Result.Trim(" "c, ControlChars.Lf)
        If Result = NoBreakSpace Then Return ""
        Return Result.Replace(HardBreak, ControlChars.Lf).Replace(NoBreakSpace, " "c)
    End Function

    ''' <summary>
    ''' `Keeping` is inherited by descendants of any element whose style contains `white-space:pre`.
    ''' Their text is kept verbatim with line endings normalised; elsewhere, runs of HTML whitespace
    ''' collapse to one space. `&lt;br&gt;` adds `HardBreak`, `script` and `style` content is
    ''' skipped, and block elements are surrounded by line breaks.
    ''' </summary>
    Private Shared Sub Gather(Parent As INode, Text As StringBuilder, Keeping As Boolean)
        For Each Child As INode In Parent.ChildNodes
            If Child.NodeType = NodeType.Text Then
                If Keeping Then
                    Text.Append(Child.TextContent.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf))
                Else
                    Text.Append(Regex.Replace(Child.TextContent, "[ \t\r\n\f]+", " "))
                End If
            ElseIf Child.NodeType = NodeType.Element Then
                Dim Tag As String = DirectCast(Child, IElement).LocalName
                If Tag.Equals("br", StringComparison.OrdinalIgnoreCase) Then
                    Text.Append(HardBreak)
                ElseIf Not (Tag.Equals("script", StringComparison.OrdinalIgnoreCase) OrElse Tag.Equals("style", StringComparison.OrdinalIgnoreCase)) Then
                    If BlockTags.Contains(Tag) Then
                        BreakLine(Text)
                        Gather(Child, Text, Keeping)
                        BreakLine(Text)
                    ElseIf Tag.Equals("td", StringComparison.OrdinalIgnoreCase) OrElse Tag.Equals("th", StringComparison.OrdinalIgnoreCase) Then
                        ' Cells of a table nested inside a cell are separated by one space, unless
                        ' the text already ends in a space or a break.
                        If Text.Length > 0 AndAlso Text(Text.Length - 1) <> " "c AndAlso Text(Text.Length - 1) <> ControlChars.Lf AndAlso Text(Text.Length - 1) <> HardBreak Then Text.Append(" "c)
                        Gather(Child, Text, Keeping)
                    Else
                        Dim Style As String = DirectCast(Child, IElement).GetAttribute("style")
                        Gather(Child, Text, Keeping OrElse (Style IsNot Nothing AndAlso Regex.IsMatch(Style, "white-space\s*:\s*pre")))
                    End If
                End If
            End If
        Next
    End Sub

    Private Shared Sub BreakLine(Text As StringBuilder)
        ' Adds no LF at the start or after an existing break, so nested blocks such as `<div><p>`
        ' produce one line break, not several.
        If Text.Length > 0 AndAlso Text(Text.Length - 1) <> ControlChars.Lf AndAlso Text(Text.Length - 1) <> HardBreak Then Text.Append(ControlChars.Lf)
    End Sub

    ''' <summary>
    ''' A private-use character that marks a `&lt;br&gt;` break. It is kept apart from the LFs
    ''' around blocks, so `CellText`'s trimming and `BreakLine`'s merging don't remove it.
    ''' </summary>
    Private Const HardBreak As Char = ChrW(&HE000)

    Private Const NoBreakSpace As Char = ChrW(160)

    ''' <summary>
    ''' Elements whose content starts and ends on its own line in the gathered text.
    ''' </summary>
    Private Shared ReadOnly BlockTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "p", "div", "li", "ul", "ol", "tr", "table", "h1", "h2", "h3", "h4", "h5", "h6",
        "blockquote", "pre", "caption", "dd", "dt", "section"
    }

    Public Function ToClipboardText() As String
        ' Tab-separated with CRLF after every row, including the last.
        Return ToDelimited(ControlChars.Tab, ControlChars.CrLf, True)
    End Function

    Public Shared Function FromClipboardText(Text As String) As Table_Basic
        Return FromDelimited(Text, ControlChars.Tab)
    End Function

    Public Function ToClipboardHtml() As String
        Dim Html As String = ToHtml()
        ' The header is built once with zeros only to measure it. The "D10" padding gives the
        ' final header the same byte length, so the offsets computed from this one stay valid.
        Dim Prefix As String = HtmlHeader(0, 0, 0, 0)
        Dim StartHtml As Integer = Encoding.UTF8.GetByteCount(Prefix)
        ' The clipboard offsets are UTF-8 byte counts, not character counts: `StartFragment`
        ' follows the body tag and start comment, `EndFragment` follows the table, and `EndHTML`
        ' is the end of the whole string.
        Dim StartFragment As Integer = StartHtml + Encoding.UTF8.GetByteCount("<html><body>" & ControlChars.CrLf & "<!--StartFragment-->")
        Dim EndFragment As Integer = StartFragment + Encoding.UTF8.GetByteCount(Html)
        Dim EndHtml As Integer = EndFragment + Encoding.UTF8.GetByteCount("<!--EndFragment-->" & ControlChars.CrLf & "</body></html>")
        Return HtmlHeader(StartHtml, EndHtml, StartFragment, EndFragment) & "<html><body>" & ControlChars.CrLf & "<!--StartFragment-->" & Html & "<!--EndFragment-->" & ControlChars.CrLf & "</body></html>"
    End Function

    Private Shared Function HtmlHeader(StartHtml As Integer, EndHtml As Integer, StartFragment As Integer, EndFragment As Integer) As String
        ' Each offset is zero-padded to ten digits, so the header length never depends on the
        ' values.
        Return "Version:0.9" & ControlChars.CrLf &
               "StartHTML:" & StartHtml.ToString("D10") & ControlChars.CrLf &
               "EndHTML:" & EndHtml.ToString("D10") & ControlChars.CrLf &
               "StartFragment:" & StartFragment.ToString("D10") & ControlChars.CrLf &
               "EndFragment:" & EndFragment.ToString("D10") & ControlChars.CrLf
    End Function

    Public Shared Function FromClipboardHtml(Html As String) As Table_Basic
        ' The clipboard header lines don't prevent parsing, because `FromHtml` only looks for the
        ' first table element.
        Return FromHtml(Html)
    End Function

End Class
