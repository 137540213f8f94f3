' Reads a spreadsheet package into plain string tables and writes edited tables back into it. Read
' loads the shared string table and a StyleBook once, then streams each worksheet part; ReadCell
' turns every cell into a held text, a shown text and a flag byte, and ShiftFormula rebuilds the
' formula of each shared-formula follower from its master. Write compares the edited tables with
' the ones that were read, copies the file to a temporary file and patches only the differing
' cells through ApplyChanges, EditSheet and SetContent, then swaps the copy in with File.Replace.
' Sheets are matched between reading and writing by sheet id, or by name when there is no id, so
' the list order from Read must be kept.
Imports Math = System.Math
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

' The format-aware back end of the app: the one class that
' touches a workbook file, in either direction.  Reading opens
' the file, walks its sheets, and turns every cell into a held
' text (a formula or what a person would type) and its shown
' value (the text a person sees).  Writing changes nothing more
' than it must: the held cells that differ from the file are
' patched into the sheet parts, the shared string table is not
' touched but new text is written as inline strings, leaving
' every attribute the app never reads exactly as the other
' program left them.
'
' The app never sees the document: it hands over only plain
' values, as tables of strings and a list of sheets, and takes
' the same back.
Public NotInheritable Class Workbook_Basic

#Region "The workbook, read into memory as tables and names"

    ' The sheets in the workbook's order, hidden ones too, and
    ' whether the workbook counts its dates from 1904.
    Private ReadOnly _Sheets As New List(Of WorkbookSheet)
    Private _Date1904 As Boolean

    ''' <summary>
    ''' Three alternatives: a single cell such as $B12 (groups ca, cl, ra, rn), a whole-column range
    ''' such as A:$C (a1, l1, a2, l2), and a whole-row range such as 3:$5 (b1, n1, b2, n2). The
    ''' lookbehind rejects a letter, digit, underscore or dot in front, so the tail of a longer name
    ''' is not taken. The lookaheads reject a following letter, digit, underscore, dot, '(' (a
    ''' function call such as LOG10) or '!' (a sheet name). They also reject a colon, a name and
    ''' '!', so the first sheet of a sheet range is left alone.
    ''' </summary>
    Private Const CellPattern As String = "(?<![A-Za-z0-9_.])(?:(?<ca>\$?)(?<cl>[A-Za-z]{1,3})(?<ra>\$?)(?<rn>[0-9]+)(?![A-Za-z0-9_(.!])(?!:[A-Za-z0-9_.$]+!)|(?<a1>\$?)(?<l1>[A-Za-z]{1,3}):(?<a2>\$?)(?<l2>[A-Za-z]{1,3})(?![A-Za-z0-9_(.!])|(?<b1>\$?)(?<n1>[0-9]+):(?<b2>\$?)(?<n2>[0-9]+)(?![A-Za-z0-9_(.!]))"
    ''' <summary>
    ''' Matches the _xHHHH_ escape that the file format uses for characters XML cannot hold, with
    ''' exactly four hex digits in group 1.
    ''' </summary>
    Private Shared ReadOnly EscapedChar As New Regex("_x([0-9A-Fa-f]{4})_", RegexOptions.Compiled)
    Private Shared ReadOnly CellFinder As New Regex(CellPattern, RegexOptions.Compiled)
    ''' <summary>
    ''' The error values a cell can hold; IsErrorLiteral compares against them ignoring case.
    ''' </summary>
    Private Shared ReadOnly ErrorLiterals As String() = {"#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A"}
    ''' <summary>
    ''' Typed elapsed time: any number of hours, one or two digits of minutes, and optional seconds
    ''' with a fraction after a dot or comma, such as "27:05:30,5".
    ''' </summary>
    Private Shared ReadOnly ElapsedTyped As New Regex("^\s*(\d+):(\d{1,2})(?::(\d{1,2}(?:[.,]\d+)?))?\s*$", RegexOptions.Compiled)

    ''' <summary>
    ''' Only Read creates instances, so Sheets and Date1904 are filled from a file.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Every sheet is read, a hidden one too; a sheet that is not
    ' a worksheet comes back with empty tables.
    Public ReadOnly Property Sheets As IReadOnlyList(Of WorkbookSheet)
        Get
            Return _Sheets
        End Get
    End Property

    ' True when the workbook counts date serial numbers from 1904
    ' instead of 1900.
    Public ReadOnly Property Date1904 As Boolean
        Get
            Return _Date1904
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Writes a new workbook with one empty sheet named Sheet1 (sheet id 1) and a minimal
    ''' stylesheet. The sheet part must exist before the Sheet element is built, because GetIdOfPart
    ''' supplies its relationship id.
    ''' </summary>
    Public Shared Sub Create(FilePath As String)
        Using Doc = SpreadsheetDocument.Create(FilePath, SpreadsheetDocumentType.Workbook)
            Dim Book = Doc.AddWorkbookPart()
            Dim SheetPart = Book.AddNewPart(Of WorksheetPart)()
            SheetPart.Worksheet = New Worksheet(New SheetData())
            Book.AddNewPart(Of WorkbookStylesPart)().Stylesheet = PlainStylesheet()
            Book.Workbook = New Workbook(
                New Spreadsheet.Sheets(
                    New Sheet() With {.Id = Book.GetIdOfPart(SheetPart), .SheetId = 1UI, .Name = "Sheet1"}))
            ' Only the workbook element is saved here; disposing the document at End Using writes
            ' the rest of the package.
            Book.Workbook.Save()
        End Using
    End Sub

    ''' <summary>
    ''' Every index in this stylesheet points at entry 0, so style index 0 means Calibri 11 with no
    ''' fill or border. The first two fills (None and Gray125) fill the two slots that the format
    ''' reserves.
    ''' </summary>
    Private Shared Function PlainStylesheet() As Stylesheet
        Dim TextFont As New DocumentFormat.OpenXml.Spreadsheet.Font(
            New FontSize() With {.Val = 11.0},
            New FontName() With {.Val = "Calibri"},
            New FontFamilyNumbering() With {.Val = 2})
        Dim NoBorder As New Border(New LeftBorder(), New RightBorder(), New TopBorder(), New BottomBorder(), New DiagonalBorder())
        Return New Stylesheet(
            New Fonts(TextFont) With {.Count = 1UI},
            New Fills(
                New Fill(New PatternFill() With {.PatternType = PatternValues.None}),
                New Fill(New PatternFill() With {.PatternType = PatternValues.Gray125})) With {.Count = 2UI},
            New Borders(NoBorder) With {.Count = 1UI},
            New CellStyleFormats(New CellFormat() With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI}) With {.Count = 1UI},
            New CellFormats(New CellFormat() With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .FormatId = 0UI}) With {.Count = 1UI},
            New CellStyles(New CellStyle() With {.Name = "Normal", .FormatId = 0UI, .BuiltinId = 0UI}) With {.Count = 1UI})
    End Function

#Region "Reading a workbook"

    Public Shared Function Read(FilePath As String) As Workbook_Basic
        ' The share flags let the file be read while another program holds it open for writing or
        ' deleting.
        Using Input As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
            ' Opened read-only: Read never changes the file.
            Using Doc = SpreadsheetDocument.Open(Input, False)
                Dim Book = Doc.WorkbookPart
                If Book Is Nothing OrElse Book.Workbook Is Nothing Then
                    Throw New InvalidDataException("This file has no workbook in it.")
                End If
                Dim Result As New Workbook_Basic()
                Dim Props = Book.Workbook.WorkbookProperties
                ' A missing date1904 attribute counts as false, so serials count from 1900.
                Dim Is1904 = Props IsNot Nothing AndAlso Props.Date1904 IsNot Nothing AndAlso Props.Date1904.HasValue AndAlso Props.Date1904.Value
                Result._Date1904 = Is1904
                ' Shared strings and styles are loaded once and passed to every sheet, since cells
                ' of all sheets index into the same tables.
                Dim SharedStrings = LoadSharedStrings(Book)
                Dim Styles = StyleBook.Load(Book)
                If Book.Workbook.Sheets IsNot Nothing Then
                    For Each One In Book.Workbook.Sheets.Elements(Of Sheet)()
                        Dim Name As String = If(One.Name Is Nothing, "", If(One.Name.Value, ""))
                        ' Any state other than visible counts as hidden, so veryHidden sheets are
                        ' flagged too.
                        Dim Hidden = One.State IsNot Nothing AndAlso One.State.HasValue AndAlso Not One.State.Value.Equals(SheetStateValues.Visible)
                        Dim Id As String = If(One.Id IsNot Nothing, One.Id.Value, Nothing)
                        ' -1 marks a missing sheet id; FindSheet then matches the sheet by name.
                        Dim SheetId As Long = If(One.SheetId IsNot Nothing AndAlso One.SheetId.HasValue, CLng(One.SheetId.Value), -1L)
                        Dim Part As WorksheetPart = Nothing
                        If Id IsNot Nothing Then
                            ' TryCast yields Nothing for a part that is not a worksheet, such as a
                            ' chart sheet.
                            Part = TryCast(Book.GetPartById(Id), WorksheetPart)
                        End If
                        If Part Is Nothing Then
                            ' A sheet without a worksheet part still gets an entry, marked as not
                            ' a worksheet, so list positions match the workbook's sheet order;
                            ' Write and ApplyChanges address sheets by that position.
                            Result._Sheets.Add(New WorkbookSheet(Name, Hidden, SheetId, False, New Table_Basic(), New Table_Basic(), New List(Of Byte())))
                        Else
                            Result._Sheets.Add(ReadWorksheet(Part, Name, Hidden, SheetId, SharedStrings, Styles, Is1904))
                        End If
                    Next
                End If
                Return Result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Streams the shared string table; the position of each si entry is the number a cell of type
    ''' "s" stores. An empty si still adds "", so later positions stay aligned.
    ''' </summary>
    Private Shared Function LoadSharedStrings(Book As WorkbookPart) As List(Of String)
        Dim Result As New List(Of String)
        If Book.SharedStringTablePart Is Nothing Then Return Result
        Using Input = Book.SharedStringTablePart.GetStream(FileMode.Open, FileAccess.Read)
            ' A part carrying a DTD makes the reader throw instead of processing it.
            Using Reader = XmlReader.Create(Input, New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit})
                While Reader.Read()
                    If Reader.NodeType = XmlNodeType.Element AndAlso Reader.LocalName = "si" Then
                        Result.Add(If(Reader.IsEmptyElement, "", ReadRichText(Reader)))
                    End If
                End While
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Expects the reader on the start tag of an si or is element. It joins the text of every t
    ''' below it, plain or inside rich-text runs, and skips rPh phonetic runs whose text is not
    ''' shown. It returns with the reader on the matching end tag, so callers must advance past it.
    ''' </summary>
    Private Shared Function ReadRichText(Reader As XmlReader) As String
        Dim Result As New StringBuilder()
        Dim Depth = Reader.Depth
        Reader.Read()
        While Reader.Depth > Depth
            If Reader.NodeType = XmlNodeType.Element Then
                Select Case Reader.LocalName
                    Case "t"
                        ' ReadElementContentAsString moves the reader past the t end tag, so no
                        ' extra Read is needed here.
                        Result.Append(Reader.ReadElementContentAsString())
                    Case "rPh"
                        Reader.Skip()
                    Case Else
                        Reader.Read()
                End Select
            Else
                Reader.Read()
            End If
        End While
        ' Escapes are undone once on the joined text, so an escape split across runs is still
        ' found.
        Return Unescape(Result.ToString())
    End Function

    ''' <summary>
    ''' A text without "_x" cannot hold an escape and is returned as is. Example: "A_x000D_B"
    ''' becomes "A", a carriage return, "B".
    ''' </summary>
    Private Shared Function Unescape(Text As String) As String
        If Text.IndexOf("_x", StringComparison.Ordinal) < 0 Then Return Text
        Return EscapedChar.Replace(Text, Function(M) ChrW(Convert.ToInt32(M.Groups(1).Value, 16)).ToString())
    End Function

    ''' <summary>
    ''' The reverse of Unescape. First, any text that already looks like an escape gets its
    ''' underscore escaped as _x005F_, so "_x0041_" becomes "_x005F_x0041_" and reads back
    ''' unchanged. Then control characters other than tab, line feed and carriage return, and U+FFFE
    ''' and U+FFFF, none of which XML can hold, become _xHHHH_.
    ''' </summary>
    Private Shared Function Escape(Text As String) As String
        Dim Result = Text
        If Result.IndexOf("_x", StringComparison.Ordinal) >= 0 Then
            Result = EscapedChar.Replace(Result, "_x005F_x$1_")
        End If
        Dim Builder As StringBuilder = Nothing
        For Index = 0 To Result.Length - 1
            Dim One = Result(Index)
            Dim Bad = One < " "c AndAlso One <> ControlChars.Tab AndAlso One <> ControlChars.Lf AndAlso One <> ControlChars.Cr OrElse AscW(One) = 65534 OrElse AscW(One) = 65535
            If Bad AndAlso Builder Is Nothing Then
                ' The builder is created only at the first character that needs escaping, seeded
                ' with the characters before it; a text that needs no escaping is returned without
                ' copying.
                Builder = New StringBuilder(Result, 0, Index, Result.Length + 16)
            End If
            If Builder IsNot Nothing Then
                If Bad Then
                    Builder.Append("_x").Append(AscW(One).ToString("X4", CultureInfo.InvariantCulture)).Append("_"c)
                Else
                    Builder.Append(One)
                End If
            End If
        Next
        If Builder IsNot Nothing Then Return Builder.ToString()
        Return Result
    End Function

    ''' <summary>
    ''' Parses a plain A1 reference (no $) into zero-based row and column. Letters count in base 26
    ''' with A as 1, so "AB12" gives 1*26+2 = 28 and row 12, returned as Row 11, Column 27. The caps
    ''' on columns (16384) and rows (1048576) are checked inside the loops, so a long input fails
    ''' before Long can overflow.
    ''' </summary>
    Friend Shared Function TryParseRef(Text As String, ByRef Row As Integer, ByRef Column As Integer) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Dim Index = 0
        Dim ColumnNumber As Long = 0
        While Index < Text.Length AndAlso ((Text(Index) >= "A"c AndAlso Text(Index) <= "Z"c) OrElse (Text(Index) >= "a"c AndAlso Text(Index) <= "z"c))
            ColumnNumber = ColumnNumber * 26 + (AscW(Char.ToUpperInvariant(Text(Index))) - 64)
            If ColumnNumber > 16384 Then Return False
            Index += 1
        End While
        ' Index 0 means no letters; Index at the end means letters with no digits.
        If Index = 0 OrElse Index >= Text.Length Then Return False
        Dim RowNumber As Long = 0
        While Index < Text.Length
            If Text(Index) < "0"c OrElse Text(Index) > "9"c Then Return False
            RowNumber = RowNumber * 10 + (AscW(Text(Index)) - 48)
            If RowNumber > 1048576 Then Return False
            Index += 1
        End While
        ' A row of 0, as in "A0", is not a cell.
        If RowNumber < 1 Then Return False
        Row = CInt(RowNumber) - 1
        Column = CInt(ColumnNumber) - 1
        Return True
    End Function

    ''' <summary>
    ''' Moves the relative references in a formula by the given offsets, the way a shared formula
    ''' reads in a follower cell. The formula is split into code and literal runs: double-quoted
    ''' strings, single-quoted sheet names and bracketed parts are copied verbatim, and only the
    ''' code between them goes through ShiftCode. Inside quotes a doubled quote is an escaped quote;
    ''' brackets have no such escape.
    ''' </summary>
    Public Shared Function ShiftFormula(Formula As String, RowOffset As Integer, ColumnOffset As Integer) As String
        If RowOffset = 0 AndAlso ColumnOffset = 0 Then Return Formula
        Dim Result As New StringBuilder()
        Dim Code As New StringBuilder()
        Dim Index = 0
        While Index < Formula.Length
            Dim One = Formula(Index)
            Dim Closer As Char = ChrW(0)
            If One = """"c Then
                Closer = """"c
            ElseIf One = "'"c Then
                Closer = "'"c
            ElseIf One = "["c Then
                Closer = "]"c
            End If
            If Closer = ChrW(0) Then
                Code.Append(One)
                Index += 1
            Else
                Result.Append(ShiftCode(Code.ToString(), RowOffset, ColumnOffset))
                Code.Clear()
                Dim Scan = Index + 1
                While Scan < Formula.Length
                    If Formula(Scan) = Closer Then
                        ' A closer followed by the same closer is an escaped quote and is stepped
                        ' over; for ']' the first one ends the run.
                        If Scan + 1 >= Formula.Length OrElse Formula(Scan + 1) <> Closer OrElse Closer = "]"c Then
                            Exit While
                        End If
                        Scan += 2
                    Else
                        Scan += 1
                    End If
                End While
                ' With no closer, Scan ran off the end; clamping copies the rest of the formula as
                ' one literal run.
                Dim EndAt = Math.Min(Scan, Formula.Length - 1)
                Result.Append(Formula, Index, EndAt - Index + 1)
                Index = EndAt + 1
            End If
        End While
        Result.Append(ShiftCode(Code.ToString(), RowOffset, ColumnOffset))
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Rewrites each reference that CellFinder matches. If any part of a reference moves off the
    ''' grid, the whole reference becomes #REF!. Example with RowOffset 2 and ColumnOffset 1:
    ''' "A1+$B$2" becomes "B3+$B$2".
    ''' </summary>
    Private Shared Function ShiftCode(Code As String, RowOffset As Integer, ColumnOffset As Integer) As String
        If Code.Length = 0 Then Return Code
        Return CellFinder.Replace(Code,
            Function(M As Match) As String
                Dim Bad As Boolean = False
                ' Text shaped like a reference but outside the grid is taken as a name and kept,
                ' such as "XYZ1", whose column XYZ lies past the last column.
                If Not IsOnSheet(M) Then Return M.Value
                Dim Moved As String
                If M.Groups("rn").Success Then
                    Moved = MoveColumn(M.Groups("ca").Value, M.Groups("cl").Value, ColumnOffset, Bad) & MoveRow(M.Groups("ra").Value, M.Groups("rn").Value, RowOffset, Bad)
                ElseIf M.Groups("l1").Success Then
                    Moved = MoveColumn(M.Groups("a1").Value, M.Groups("l1").Value, ColumnOffset, Bad) & ":" & MoveColumn(M.Groups("a2").Value, M.Groups("l2").Value, ColumnOffset, Bad)
                Else
                    Moved = MoveRow(M.Groups("b1").Value, M.Groups("n1").Value, RowOffset, Bad) & ":" & MoveRow(M.Groups("b2").Value, M.Groups("n2").Value, RowOffset, Bad)
                End If
                Return If(Bad, "#REF!", Moved)
            End Function)
    End Function

    Private Shared Function IsOnSheet(M As Match) As Boolean
        For Each Key In New String() {"cl", "l1", "l2"}
            If M.Groups(Key).Success AndAlso Table_Basic.ColumnIndex(M.Groups(Key).Value) > 16383 Then Return False
        Next
        For Each Key In New String() {"rn", "n1", "n2"}
            If M.Groups(Key).Success Then
                Dim Number As Long
                If Not Long.TryParse(M.Groups(Key).Value, NumberStyles.None, CultureInfo.InvariantCulture, Number) OrElse Number < 1 OrElse Number > 1048576 Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' A $-anchored column is kept, only upper-cased. Otherwise the zero-based index is moved; a
    ''' result left of A or past the last column sets Bad.
    ''' </summary>
    Private Shared Function MoveColumn(Anchor As String, Letters As String, Offset As Integer, ByRef Bad As Boolean) As String
        If Anchor = "$" Then Return "$" & Letters.ToUpperInvariant()
        Dim Index = Table_Basic.ColumnIndex(Letters) + Offset
        If Index < 0 OrElse Index > 16383 Then
            Bad = True
            Return ""
        End If
        Return Table_Basic.ColumnName(Index)
    End Function

    ''' <summary>
    ''' A $-anchored row is kept. Otherwise the row moves, and a result below 1 or past the last row
    ''' sets Bad. IsOnSheet has already limited the digits, so the parse only fails on input that
    ''' CellFinder would not give.
    ''' </summary>
    Private Shared Function MoveRow(Anchor As String, Digits As String, Offset As Integer, ByRef Bad As Boolean) As String
        If Anchor = "$" Then Return "$" & Digits
        Dim Number As Long
        If Not Long.TryParse(Digits, NumberStyles.None, CultureInfo.InvariantCulture, Number) Then
            Bad = True
            Return ""
        End If
        Number += Offset
        If Number < 1 OrElse Number > 1048576 Then
            Bad = True
            Return ""
        End If
        Return Number.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Streams one worksheet part and fills the held and shown tables plus per-row flag arrays.
    ''' RowIndex and ColumnIndex follow the position of the last row and cell, so an element without
    ''' an r attribute takes the next row or column. Masters maps each shared-formula group to its
    ''' master formula for this sheet only; a follower whose master has not been read yet gets no
    ''' formula.
    ''' </summary>
    Private Shared Function ReadWorksheet(Part As WorksheetPart, Name As String, Hidden As Boolean, SheetId As Long, Strings As List(Of String), Styles As StyleBook, Date1904 As Boolean) As WorkbookSheet
        Dim RefRow, RefColumn As Integer
        Dim Held As New Table_Basic()
        Dim Shown As New Table_Basic()
        Dim Flags As New List(Of Byte())
        Dim Masters As New Dictionary(Of Long, SharedMaster)
        Dim RowIndex = -1
        Dim ColumnIndex = -1
        ' Row and c elements are only taken while inside sheetData.
        Dim InData = False
        Using Input = Part.GetStream(FileMode.Open, FileAccess.Read)
            Using Reader = XmlReader.Create(Input, New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit})
                While Reader.Read()
                    If Reader.NodeType = XmlNodeType.EndElement Then
                        If Reader.LocalName = "sheetData" Then InData = False
                    ElseIf Reader.NodeType = XmlNodeType.Element Then
                        Select Case Reader.LocalName
                            Case "sheetData"
                                InData = Not Reader.IsEmptyElement
                            Case "row"
                                If InData Then
                                    Dim RowText = Reader.GetAttribute("r")
                                    Dim Parsed As Integer
                                    ' The r attribute is 1-based; a missing or unparsable r means
                                    ' the row after the previous one. Resetting ColumnIndex makes
                                    ' cells without r start at column A.
                                    RowIndex = If(RowText IsNot Nothing AndAlso Integer.TryParse(RowText, NumberStyles.None, CultureInfo.InvariantCulture, Parsed), Parsed - 1, RowIndex + 1)
                                    ColumnIndex = -1
                                End If
                            Case "c"
                                If InData Then
                                    Dim Column = ColumnIndex + 1
                                    If TryParseRef(Reader.GetAttribute("r"), RefRow, RefColumn) Then
                                        Column = RefColumn
                                    End If
                                    ColumnIndex = Column
                                    Dim Style As Integer = 0
                                    ' A missing or unparsable s leaves Style at 0, the default
                                    ' format.
                                    Integer.TryParse(Reader.GetAttribute("s"), NumberStyles.None, CultureInfo.InvariantCulture, Style)
                                    ' A cell without a t attribute holds a number.
                                    Dim TypeName = If(Reader.GetAttribute("t"), "n")
                                    Dim Raw As String = Nothing
                                    Dim InlineText As String = Nothing
                                    Dim Body As String = Nothing
                                    Dim IsShared = False
                                    Dim Group As Long = -1
                                    ' Walks the cell's children: f is the formula, v the cached
                                    ' value, is an inline string. Anything else is skipped whole.
                                    If Not Reader.IsEmptyElement Then
                                        Dim Depth = Reader.Depth
                                        Reader.Read()
                                        While Reader.Depth > Depth
                                            If Reader.NodeType <> XmlNodeType.Element Then
                                                Reader.Read()
                                            Else
                                                Select Case Reader.LocalName
                                                    Case "f"
                                                        ' The si group index is only read when present; -1
                                                        ' marks a formula with no group.
                                                        IsShared = Reader.GetAttribute("t") = "shared"
                                                        If Not Long.TryParse(Reader.GetAttribute("si"), NumberStyles.None, CultureInfo.InvariantCulture, Group) Then
                                                            Group = -1
                                                        End If
                                                        Body = Reader.ReadElementContentAsString()
                                                    Case "v"
                                                        Raw = Reader.ReadElementContentAsString()
                                                    Case "is"
                                                        InlineText = If(Reader.IsEmptyElement, "", ReadRichText(Reader))
                                                        ' ReadRichText leaves the reader on the is end tag,
                                                        ' or on the empty is element, so one Read moves on
                                                        ' to the next child.
                                                        Reader.Read()
                                                    Case Else
                                                        Reader.Skip()
                                                End Select
                                            End If
                                        End While
                                    End If
                                    Dim HeldText As String = Nothing
                                    Dim ShownText As String = Nothing
                                    Dim Flag As Byte = 0
                                    ' ReadCell returns False for a cell with nothing to hold, such
                                    ' as an empty styled cell, so nothing is stored for it.
                                    If ReadCell(TypeName, Style, Raw, InlineText, Body, IsShared, Group, RowIndex, Column, Strings, Styles, Date1904, Masters, HeldText, ShownText, Flag) Then
                                        Held(RowIndex, Column) = HeldText
                                        Shown(RowIndex, Column) = ShownText
                                        If Flag <> 0 Then
                                            ' Flags is a list with one byte array per row, Nothing
                                            ' for rows without flags. Arrays start at least 8 long
                                            ' and at least double when they grow: column 20 in a
                                            ' new row gives length 21, then column 30 gives
                                            ' Max(31, 42) = 42.
                                            While Flags.Count <= RowIndex
                                                Flags.Add(Nothing)
                                            End While
                                            Dim Line = Flags(RowIndex)
                                            If Line Is Nothing Then
                                                Line = New Byte(Math.Max(Column + 1, 8) - 1) {}
                                            ElseIf Line.Length <= Column Then
                                                Array.Resize(Line, Math.Max(Column + 1, Line.Length * 2))
                                            End If
                                            Line(Column) = Flag
                                            Flags(RowIndex) = Line
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                End While
            End Using
        End Using
        Return New WorkbookSheet(Name, Hidden, SheetId, True, Held, Shown, Flags)
    End Function

    ''' <summary>
    ''' Works out a cell's held text, shown text and flags. Kind records what the cached value is: 0
    ''' none, 1 number, 2 text, 3 boolean, 4 error. For a shared group, a cell with formula text is
    ''' the master and is stored in Masters; a cell without text takes the master's formula shifted
    ''' by its distance. Example: master B2 holds "A1*2", so the follower B4 gets "A3*2".
    ''' </summary>
    Private Shared Function ReadCell(TypeName As String, Style As Integer, Raw As String, InlineText As String, Body As String, IsShared As Boolean, Group As Long, Row As Integer, Column As Integer, Strings As List(Of String), Styles As StyleBook, Date1904 As Boolean, Masters As Dictionary(Of Long, SharedMaster), ByRef HeldText As String, ByRef ShownText As String, ByRef Flag As Byte) As Boolean
        Dim Formula As String = Nothing
        If IsShared AndAlso Group >= 0 Then
            If Not String.IsNullOrEmpty(Body) Then
                Masters(Group) = New SharedMaster(Body, Row, Column)
                Formula = Body
            Else
                Dim Master As SharedMaster = Nothing
                If Masters.TryGetValue(Group, Master) Then
                    Formula = ShiftFormula(Master.Text, Row - Master.Row, Column - Master.Column)
                End If
            End If
        ElseIf Not String.IsNullOrEmpty(Body) Then
            Formula = Body
        End If
        Dim Kind = 0
        Dim Number As Double = 0
        Dim Value As String = Nothing
        Select Case TypeName
            Case "s"
                Dim Index As Integer
                ' A string index past the end of the table leaves Kind at 0, as if the cell had no
                ' value.
                If Raw IsNot Nothing AndAlso Integer.TryParse(Raw, NumberStyles.None, CultureInfo.InvariantCulture, Index) AndAlso Index < Strings.Count Then
                    Value = Strings(Index)
                    Kind = 2
                End If
            Case "str"
                Value = If(Raw Is Nothing, "", Unescape(Raw))
                Kind = 2
            Case "inlineStr"
                If InlineText IsNot Nothing Then
                    Value = InlineText
                    Kind = 2
                End If
            Case "b"
                If Raw IsNot Nothing Then
                    ' Booleans are shown and held as TRUE or FALSE, accepting "1" or "true" in the
                    ' file.
                    Value = If(Raw.Trim() = "1" OrElse Raw.Trim().Equals("true", StringComparison.OrdinalIgnoreCase), "TRUE", "FALSE")
                    Kind = 3
                End If
            Case "e"
                If Raw IsNot Nothing Then
                    Value = Raw
                    Kind = 4
                End If
            Case "d"
                Dim Stamp As DateTime
                ' A cell of type "d" stores an ISO date, which is turned into a serial number so
                ' it is formatted like any other date number.
                If Raw IsNot Nothing AndAlso DateTime.TryParse(Raw, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, Stamp) Then
                    Number = NumberFormats.ToSerial(Stamp, Date1904)
                    Kind = 1
                End If
            Case Else
                ' For type "n" and any unknown type, a value that parses as an invariant number is
                ' a number; a value that does not is kept as text.
                If Not String.IsNullOrEmpty(Raw) Then
                    If Double.TryParse(Raw, NumberStyles.Float, CultureInfo.InvariantCulture, Number) Then
                        Kind = 1
                    Else
                        Value = Raw
                        Kind = 2
                    End If
                End If
        End Select
        Dim Shown = ""
        ' Numbers are flagged right-aligned and booleans and errors centred; text gets no
        ' alignment flag.
        If Kind = 1 Then
            Shown = Styles.Show(Number, Style, Date1904)
            Flag = WorkbookSheet.RightFlag
        ElseIf Kind = 2 Then
            Shown = Value
        ElseIf Kind >= 3 Then
            Shown = Value
            Flag = WorkbookSheet.CenterFlag
        End If
        ' A formula cell is kept even when it has no cached value. ResultFlag records that the
        ' file had a cached result for it.
        If Formula IsNot Nothing Then
            ' The held formula is in the form typed, which TryFormula takes back to the file's.
            HeldText = "=" & If(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = ",", ToInvariantFormula(Formula, True), Formula)
            ShownText = Shown
            Flag = Flag Or WorkbookSheet.FormulaFlag
            If Raw IsNot Nothing Then
                Flag = Flag Or WorkbookSheet.ResultFlag
            End If
            Return True
        End If
        If Kind = 0 Then Return False
        If Kind = 1 Then
            ' The held text for a number is the form that SetContent parses back into the same
            ' number: h:mm:ss for elapsed-time styles (not for negatives), local date text for
            ' date styles, otherwise 15 significant digits in the current culture.
            If Number >= 0 AndAlso Styles.ElapsedStyle(Style) Then
                HeldText = ElapsedText(Number)
            ElseIf Styles.DateStyle(Style) Then
                HeldText = DateText(Number, Date1904)
            Else
                HeldText = Number.ToString("G15", CultureInfo.CurrentCulture)
            End If
        ElseIf Kind = 2 Then
            ' Text that SetContent would take for another kind gets a leading apostrophe, which
            ' SetContent strips again. Example: the text "12" in a General cell is held as "'12".
            HeldText = If(WouldChangeKind(Value, Style, Styles), "'" & Value, Value)
        Else
            HeldText = Value
        End If
        ShownText = Shown
        ' An empty text value holds nothing, so the cell is not stored.
        Return HeldText.Length > 0
    End Function

    ''' <summary>
    ''' Tells whether plain text, written back as it is, would be taken by SetContent for a formula,
    ''' error, boolean, number, elapsed time or date, so ReadCell must guard it with an apostrophe.
    ''' Text starting with a letter stops after the boolean test.
    ''' </summary>
    Private Shared Function WouldChangeKind(Text As String, Style As Integer, Styles As StyleBook) As Boolean
        If Text.Length = 0 Then Return False
        Dim First = Text(0)
        Dim Number As Double
        If First = "="c OrElse First = "'"c Then Return True
        If First = "#"c AndAlso IsErrorLiteral(Text) Then Return True
        If Text.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse Text.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then Return True
        If Char.IsLetter(First) Then Return False
        If TryNumber(Text, Number) Then Return True
        If Styles.ElapsedStyle(Style) AndAlso TryElapsed(Text, Number) Then Return True
        Dim Stamp As DateTime
        If Styles.DateStyle(Style) AndAlso DateTime.TryParse(Text, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, Stamp) Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function IsErrorLiteral(Text As String) As Boolean
        For Each Literal In ErrorLiterals
            If Text.Equals(Literal, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes a serial day count as hours:minutes:seconds, with hours not wrapped at 24. Rounding
    ''' to milliseconds first keeps a value like 59.9999 seconds from showing as 59. Example:
    ''' 3725.25 seconds gives 1 hour, 2 minutes, 5.25 seconds, written "1:02:05.25".
    ''' </summary>
    Private Shared Function ElapsedText(Serial As Double) As String
        Dim Total = Math.Round(Serial * 86400.0, 3)
        Dim Hours = CLng(Math.Floor(Total / 3600.0))
        Dim Rest = Total - Hours * 3600.0
        Dim Minutes = CInt(Math.Floor(Rest / 60.0))
        Dim Seconds = Rest - Minutes * 60.0
        Dim Whole = CInt(Math.Floor(Seconds))
        Dim SecondText = Whole.ToString("00", CultureInfo.InvariantCulture)
        ' Fractional seconds are added only when at least a millisecond remains, so whole seconds
        ' have no decimal point.
        If Seconds - Whole > 0.0005 Then
            SecondText &= (Seconds - Whole).ToString(".###", CultureInfo.InvariantCulture)
        End If
        Return Hours.ToString(CultureInfo.InvariantCulture) & ":" & Minutes.ToString("00", CultureInfo.InvariantCulture) & ":" & SecondText
    End Function

    ''' <summary>
    ''' The reverse of ElapsedText: hours are unbounded, but minutes and seconds must be under 60.
    ''' Example: "27:30" gives (27*3600 + 30*60) / 86400 = 1.1458333 days.
    ''' </summary>
    Private Shared Function TryElapsed(Text As String, ByRef Serial As Double) As Boolean
        Dim Found = ElapsedTyped.Match(Text)
        If Not Found.Success Then Return False
        Dim Hours, Minutes As Double
        Dim Seconds As Double = 0
        If Not Double.TryParse(Found.Groups(1).Value, NumberStyles.None, CultureInfo.InvariantCulture, Hours) Then Return False
        Minutes = Double.Parse(Found.Groups(2).Value, CultureInfo.InvariantCulture)
        If Found.Groups(3).Success Then
            Seconds = Double.Parse(Found.Groups(3).Value.Replace(","c, "."c), CultureInfo.InvariantCulture)
        End If
        If Minutes >= 60 OrElse Seconds >= 60 Then Return False
        Serial = (Hours * 3600 + Minutes * 60 + Seconds) / 86400
        Return True
    End Function

    ''' <summary>
    ''' A serial below 1 is a time of day and shows as a time; one at midnight shows as a date only;
    ''' otherwise both. A serial that NumberFormats cannot turn into a date stays a number.
    ''' </summary>
    Private Shared Function DateText(Serial As Double, Date1904 As Boolean) As String
        Dim Stamp As DateTime? = NumberFormats.ToDateTime(Serial, Date1904)
        If Not Stamp.HasValue Then
            Return Serial.ToString("G15", CultureInfo.CurrentCulture)
        End If
        Dim Value = Stamp.Value
        If Serial < 1 Then
            Return Value.ToString("T", CultureInfo.CurrentCulture)
        ElseIf Value.TimeOfDay = TimeSpan.Zero Then
            Return Value.ToString("d", CultureInfo.CurrentCulture)
        End If
        Return Value.ToString("d", CultureInfo.CurrentCulture) & " " & Value.ToString("T", CultureInfo.CurrentCulture)
    End Function

#End Region

    ''' <summary>
    ''' Returns False, leaving the file untouched, when no held table differs from the one read.
    ''' Changes are collected row by row, and by column within a row; EditSheet depends on that
    ''' order. A sheet whose entry in Held is missing or Nothing is skipped.
    ''' </summary>
    Public Shared Function Write(FilePath As String, Sheets As IReadOnlyList(Of WorkbookSheet), Held As IReadOnlyList(Of Table_Basic)) As Boolean
        Dim Changes As New Dictionary(Of Integer, List(Of CellChange))
        Dim AnyChange = False
        Dim FullPath, TempPath As String
        For SheetIndex = 0 To Sheets.Count - 1
            If SheetIndex < Held.Count AndAlso Held(SheetIndex) IsNot Nothing Then
                Dim Before = Sheets(SheetIndex).Held
                Dim After = Held(SheetIndex)
                Dim Found As List(Of CellChange) = Nothing
                ' The loops cover the larger extent of both tables, so cells that were cleared and
                ' cells that were added both count.
                For Row = 0 To Math.Max(Before.RowCount, After.RowCount) - 1
                    For Column = 0 To Math.Max(Before.ColumnCount, After.ColumnCount) - 1
                        Dim Text = After(Row, Column)
                        If Not String.Equals(Before(Row, Column), Text, StringComparison.Ordinal) Then
                            If Found Is Nothing Then Found = New List(Of CellChange)
                            Found.Add(New CellChange With {.Row = Row, .Column = Column, .Text = Text})
                        End If
                    Next
                Next
                If Found IsNot Nothing Then
                    Changes(SheetIndex) = Found
                    AnyChange = True
                End If
            End If
        Next
        If Not AnyChange Then Return False
        FullPath = Path.GetFullPath(FilePath)
        ' The temporary file sits in the same folder as the target, which File.Replace needs;
        ' eight random hex digits keep its name apart from others.
        TempPath = Path.Combine(Path.GetDirectoryName(FullPath), Path.GetFileName(FullPath) & "." & Guid.NewGuid().ToString("N").Substring(0, 8) & ".tmp")
        ' A read-only target is rejected before any copy is made.
        If (File.GetAttributes(FullPath) And FileAttributes.ReadOnly) <> 0 Then
            Throw New UnauthorizedAccessException(Path.GetFileName(FullPath) & " is marked read-only.")
        End If
        Try
            File.Copy(FullPath, TempPath)
            ' File.Copy carries the attributes over, so ReadOnly is cleared on the copy before it
            ' is opened for writing.
            File.SetAttributes(TempPath, File.GetAttributes(TempPath) And Not FileAttributes.ReadOnly)
            ' Disposing the document saves the edited package into the temporary file before the
            ' swap.
            Using Doc = SpreadsheetDocument.Open(TempPath, True)
                ApplyChanges(Doc, Sheets, Changes)
            End Using
            ' The original is replaced only after the copy has been fully written.
            File.Replace(TempPath, FullPath, Nothing)
        Catch
            Try
                If File.Exists(TempPath) Then
                    File.SetAttributes(TempPath, FileAttributes.Normal)
                    File.Delete(TempPath)
                End If
            Catch
            End Try
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The date system and styles are read from the file being written. After the cells change, the
    ''' calculation chain is deleted and a full recalculation on load is requested, since cached
    ''' results of dependent formulas no longer match and the chain can list cells that no longer
    ''' hold formulas.
    ''' </summary>
    Private Shared Sub ApplyChanges(Doc As SpreadsheetDocument, Sheets As IReadOnlyList(Of WorkbookSheet), Changes As Dictionary(Of Integer, List(Of CellChange)))
        Dim Book = Doc.WorkbookPart
        Dim Root = Book.Workbook
        Dim Props = Root.WorkbookProperties
        Dim Is1904 = Props IsNot Nothing AndAlso Props.Date1904 IsNot Nothing AndAlso Props.Date1904.HasValue AndAlso Props.Date1904.Value
        Dim Styles = StyleBook.Load(Book)
        Dim Calc As CalculationProperties
        For Each Pair In Changes
            Dim Known = Sheets(Pair.Key)
            If Not Known.IsWorksheet Then
                ' A change on a sheet that was read as a non-worksheet cannot be written, so the
                ' save fails instead of dropping it.
                Throw New InvalidOperationException("Sheet """ & Known.Name & """ is not a worksheet and cannot be changed.")
            End If
            Dim Part = FindSheet(Book, Known)
            If Part Is Nothing Then
                Throw New InvalidOperationException("Sheet """ & Known.Name & """ is not in the file any more: another program has changed it. Open the file again.")
            End If
            EditSheet(Part, Pair.Value, Styles, Is1904)
        Next
        If Book.CalculationChainPart IsNot Nothing Then
            Book.DeletePart(Book.CalculationChainPart)
        End If
        Calc = Root.CalculationProperties
        If Calc Is Nothing Then
            Calc = New CalculationProperties()
            Root.CalculationProperties = Calc
        End If
        Calc.FullCalculationOnLoad = True
    End Sub

    ''' <summary>
    ''' Finds the worksheet part for a sheet that was read, by sheet id when one was read, otherwise
    ''' by exact name. An id that does not resolve, or a part that is not a worksheet, gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function FindSheet(Part As WorkbookPart, Known As WorkbookSheet) As WorksheetPart
        If Part.Workbook.Sheets Is Nothing Then Return Nothing
        For Each One In Part.Workbook.Sheets.Elements(Of Sheet)()
            Dim Same As Boolean
            If Known.SheetId >= 0 Then
                Same = One.SheetId IsNot Nothing AndAlso One.SheetId.HasValue AndAlso CLng(One.SheetId.Value) = Known.SheetId
            Else
                Same = One.Name IsNot Nothing AndAlso String.Equals(One.Name.Value, Known.Name, StringComparison.Ordinal)
            End If
            If Same AndAlso One.Id IsNot Nothing AndAlso Not String.IsNullOrEmpty(One.Id.Value) Then
                Try
                    Return TryCast(Part.GetPartById(One.Id.Value), WorksheetPart)
                Catch ex As ArgumentOutOfRangeException
                    Return Nothing
                End Try
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Packs a zero-based position into one key. 20000 exceeds the largest column index, so keys
    ''' never collide: row 2, column 3 gives 40003.
    ''' </summary>
    Private Shared Function PositionKey(Row As Integer, Column As Integer) As Long
        Return Row * 20000L + Column
    End Function

    ''' <summary>
    ''' Returns the group index of a shared formula, or -1 for any other cell. IsMaster is set when
    ''' the formula has text, which marks the group's master.
    ''' </summary>
    Private Shared Function SharedKey(One As Cell, ByRef IsMaster As Boolean) As Long
        IsMaster = False
        Dim Formula = One.CellFormula
        If Formula Is Nothing OrElse Formula.FormulaType Is Nothing OrElse Not Formula.FormulaType.HasValue Then
            Return -1
        End If
        If Not Formula.FormulaType.Value.Equals(CellFormulaValues.[Shared]) OrElse Formula.SharedIndex Is Nothing OrElse Not Formula.SharedIndex.HasValue Then
            Return -1
        End If
        IsMaster = Not String.IsNullOrEmpty(Formula.Text)
        Return Formula.SharedIndex.Value
    End Function

    ''' <summary>
    ''' Tells whether any change lands on the master cell of a shared group. Only rows that hold
    ''' changes are searched; RowNumbers is 1-based, hence the +1, and BinarySearch expects it in
    ''' ascending order.
    ''' </summary>
    Private Shared Function HoldsSharedMaster(Rows As List(Of Row), RowNumbers As List(Of Integer), Changes As List(Of CellChange)) As Boolean
        Dim IsMaster As Boolean
        Dim Positions As New HashSet(Of Long)
        Dim ChangedRows As New HashSet(Of Integer)
        For Each Change In Changes
            Positions.Add(PositionKey(Change.Row, Change.Column))
            ChangedRows.Add(Change.Row)
        Next
        For Each RowNumber In ChangedRows
            Dim Place = RowNumbers.BinarySearch(RowNumber + 1)
            If Place >= 0 Then
                For Each Pair In CellsWithColumns(Rows(Place))
                    If SharedKey(Pair.Key, IsMaster) >= 0 Then
                        If IsMaster AndAlso Positions.Contains(PositionKey(RowNumber, Pair.Value)) Then
                            Return True
                        End If
                    End If
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Once a master cell is overwritten, its followers lose the text they derive from. So every
    ''' follower of a touched master gets its own full formula, shifted from the master, and stops
    ''' being shared. The whole sheet is scanned, since followers can sit in any row. Groups whose
    ''' master is untouched stay shared.
    ''' </summary>
    Private Shared Sub UnshareFormulas(Rows As List(Of Row), RowNumbers As List(Of Integer), Touched As HashSet(Of Long))
        Dim Groups As New Dictionary(Of Long, SharedGroup)
        Dim IsMaster As Boolean
        For Index = 0 To Rows.Count - 1
            For Each Pair In CellsWithColumns(Rows(Index))
                Dim Key = SharedKey(Pair.Key, IsMaster)
                If Key >= 0 Then
                    Dim Entry As SharedGroup = Nothing
                    If Not Groups.TryGetValue(Key, Entry) Then
                        Entry = New SharedGroup()
                        Groups(Key) = Entry
                    End If
                    If IsMaster Then
                        Entry.Text = Pair.Key.CellFormula.Text
                        Entry.MasterRow = RowNumbers(Index) - 1
                        Entry.MasterColumn = Pair.Value
                    Else
                        Entry.Followers.Add(Pair.Key)
                        Entry.FollowerRow.Add(RowNumbers(Index) - 1)
                        Entry.FollowerColumn.Add(Pair.Value)
                    End If
                End If
            Next
        Next
        For Each Group In Groups.Values
            ' A group whose master was never found has Text Nothing and is left alone.
            If Group.Text IsNot Nothing AndAlso Touched.Contains(PositionKey(Group.MasterRow, Group.MasterColumn)) Then
                For Index = 0 To Group.Followers.Count - 1
                    Dim Formula = Group.Followers(Index).CellFormula
                    Formula.Text = ShiftFormula(Group.Text, Group.FollowerRow(Index) - Group.MasterRow, Group.FollowerColumn(Index) - Group.MasterColumn)
                    ' Clearing the type, group index and range turns the follower into an ordinary
                    ' formula.
                    Formula.FormulaType = Nothing
                    Formula.SharedIndex = Nothing
                    Formula.Reference = Nothing
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies one sheet's changes to its XML. Rows are indexed with 1-based numbers, implied from
    ''' the previous row when r is missing, and shared formulas are split up first if a master is
    ''' overwritten. Then, for each run of changes in the same row, the row is found or created in
    ''' order, its cells are indexed by column, and each change is applied; finally the dimension is
    ''' widened to cover the written cells.
    ''' </summary>
    Private Shared Sub EditSheet(Part As WorksheetPart, Changes As List(Of CellChange), Styles As StyleBook, Date1904 As Boolean)
        Dim Page = Part.Worksheet
        Dim Grid = Page.GetFirstChild(Of SheetData)()
        If Grid Is Nothing Then
            Grid = AddSheetData(Page)
        End If
        Dim Rows As New List(Of Row)
        Dim RowNumbers As New List(Of Integer)
        Dim Previous = 0
        For Each Existing In Grid.Elements(Of Row)()
            Dim Number = If(Existing.RowIndex IsNot Nothing AndAlso Existing.RowIndex.HasValue, CInt(Existing.RowIndex.Value), Previous + 1)
            Previous = Number
            Rows.Add(Existing)
            RowNumbers.Add(Number)
        Next
        Dim Touched As New HashSet(Of Long)
        For Each Change In Changes
            Touched.Add(PositionKey(Change.Row, Change.Column))
        Next
        If HoldsSharedMaster(Rows, RowNumbers, Changes) Then
            UnshareFormulas(Rows, RowNumbers, Touched)
        End If
        Dim LastRow = -1
        Dim LastColumn = -1
        Dim FirstRow = Integer.MaxValue
        Dim FirstColumn = Integer.MaxValue
        Dim Index = 0
        Dim RefRow, RefColumn As Integer
        While Index < Changes.Count
            Dim TargetRow = Changes(Index).Row
            ' BinarySearch gives the bitwise complement of the insertion point when the row is
            ' missing; inserting there keeps rows ascending in both the XML and the lists.
            Dim Place = RowNumbers.BinarySearch(TargetRow + 1)
            Dim Line As Row
            If Place >= 0 Then
                Line = Rows(Place)
            Else
                Place = Not Place
                Line = New Row() With {.RowIndex = CUInt(TargetRow + 1)}
                If Place < Rows.Count Then
                    Grid.InsertBefore(Line, Rows(Place))
                Else
                    Grid.AppendChild(Line)
                End If
                Rows.Insert(Place, Line)
                RowNumbers.Insert(Place, TargetRow + 1)
            End If
            Dim Cells As New List(Of Cell)
            Dim CellColumns As New List(Of Integer)
            Dim Seen = -1
            For Each One In Line.Elements(Of Cell)()
                Dim Column = Seen + 1
                If One.CellReference IsNot Nothing AndAlso TryParseRef(One.CellReference.Value, RefRow, RefColumn) Then
                    Column = RefColumn
                Else
                    ' A cell without r gets one written, so its column stays fixed once cells are
                    ' inserted before it.
                    One.CellReference = Table_Basic.ColumnName(Column) & (TargetRow + 1).ToString(CultureInfo.InvariantCulture)
                End If
                Seen = Column
                Cells.Add(One)
                CellColumns.Add(Column)
            Next
            Dim Added = False
            ' Changes arrive sorted by row, so this inner loop takes every change of the current
            ' row.
            While Index < Changes.Count AndAlso Changes(Index).Row = TargetRow
                Dim Change = Changes(Index)
                Index += 1
                ' CellColumns is kept ascending, so a missing column's complement is the position
                ' to insert at.
                Dim Spot = CellColumns.BinarySearch(Change.Column)
                Dim Target As Cell
                If Spot >= 0 Then
                    Target = Cells(Spot)
                Else
                    ' Clearing a cell that does not exist needs no work.
                    If Change.Text.Length = 0 Then Continue While
                    Spot = Not Spot
                    Target = New Cell() With {.CellReference = Table_Basic.ColumnName(Change.Column) & (TargetRow + 1).ToString(CultureInfo.InvariantCulture)}
                    ' A new cell takes the row's style when the row has a custom format, otherwise
                    ' the style of the column range it falls in.
                    Dim Style = DefaultStyle(Page, Line, Change.Column)
                    If Style > 0UI Then
                        Target.StyleIndex = Style
                    End If
                    If Spot < Cells.Count Then
                        Line.InsertBefore(Target, Cells(Spot))
                    Else
                        Line.AppendChild(Target)
                    End If
                    Cells.Insert(Spot, Target)
                    CellColumns.Insert(Spot, Change.Column)
                    Added = True
                End If
                ' SetContent returning False means the cell is now empty and unstyled, so its
                ' element is removed. Only cells left with content widen the dimension.
                If SetContent(Target, Change.Text, Styles, Date1904) Then
                    If Change.Row > LastRow Then LastRow = Change.Row
                    If Change.Column > LastColumn Then LastColumn = Change.Column
                    If Change.Row < FirstRow Then FirstRow = Change.Row
                    If Change.Column < FirstColumn Then FirstColumn = Change.Column
                Else
                    Target.Remove()
                    Cells.RemoveAt(Spot)
                    CellColumns.RemoveAt(Spot)
                End If
            End While
            ' The row's spans attribute is only a hint and may no longer cover an added cell, so
            ' it is dropped.
            If Added AndAlso Line.Spans IsNot Nothing Then
                Line.Spans = Nothing
            End If
        End While
        WidenDimension(Page, FirstRow, FirstColumn, LastRow, LastColumn)
    End Sub

    ''' <summary>
    ''' Column ranges in cols are 1-based and inclusive; the first range that covers the column and
    ''' has a style wins. No match gives style 0.
    ''' </summary>
    Private Shared Function DefaultStyle(Sheet As Worksheet, Line As Row, Column As Integer) As UInteger
        If Line.CustomFormat IsNot Nothing AndAlso Line.CustomFormat.HasValue AndAlso Line.CustomFormat.Value AndAlso Line.StyleIndex IsNot Nothing AndAlso Line.StyleIndex.HasValue Then
            Return Line.StyleIndex.Value
        End If
        Dim Widths = Sheet.GetFirstChild(Of Columns)()
        If Widths Is Nothing Then Return 0UI
        For Each One In Widths.Elements(Of Spreadsheet.Column)()
            If One.Min IsNot Nothing AndAlso One.Max IsNot Nothing AndAlso One.Style IsNot Nothing AndAlso One.Min.HasValue AndAlso One.Max.HasValue AndAlso One.Style.HasValue AndAlso Column + 1 >= CLng(One.Min.Value) AndAlso Column + 1 <= CLng(One.Max.Value) Then
                Return One.Style.Value
            End If
        Next
        Return 0UI
    End Function

    ''' <summary>
    ''' Adds sheetData after whichever of sheetPr, dimension, sheetViews, sheetFormatPr and cols
    ''' come last, matching where the schema places it, or first when none are present.
    ''' </summary>
    Private Shared Function AddSheetData(Sheet As Worksheet) As SheetData
        Dim NewData As New SheetData()
        Dim After As OpenXmlElement = Nothing
        For Each Child In Sheet.ChildElements
            If TypeOf Child Is SheetProperties OrElse TypeOf Child Is SheetDimension OrElse TypeOf Child Is SheetViews OrElse TypeOf Child Is SheetFormatProperties OrElse TypeOf Child Is Columns Then
                After = Child
            End If
        Next
        If After Is Nothing Then
            Sheet.InsertAt(NewData, 0)
        Else
            Sheet.InsertAfter(NewData, After)
        End If
        Return NewData
    End Function

    ''' <summary>
    ''' Only grows an existing dimension reference; a missing or unparsable one is left as it is. A
    ''' single-cell reference such as "A1" counts as a one-cell range. Example: "B2:D5" with a
    ''' change at row index 9, column 0 becomes "A2:D10".
    ''' </summary>
    Private Shared Sub WidenDimension(Sheet As Worksheet, FirstRow As Integer, FirstColumn As Integer, LastRow As Integer, LastColumn As Integer)
        Dim Dimension As SheetDimension
        Dim Parts As String()
        Dim TopRow, LeftColumn, BottomRow, RightColumn As Integer
        If LastRow < 0 Then Return
        Dimension = Sheet.SheetDimension
        If Dimension Is Nothing OrElse Dimension.Reference Is Nothing OrElse Not Dimension.Reference.HasValue Then Return
        Parts = Dimension.Reference.Value.Split({":"c}, StringSplitOptions.None)
        If Not TryParseRef(Parts(0), TopRow, LeftColumn) Then Return
        If Parts.Length > 1 Then
            If Not TryParseRef(Parts(1), BottomRow, RightColumn) Then Return
        Else
            BottomRow = TopRow
            RightColumn = LeftColumn
        End If
        TopRow = Math.Min(TopRow, FirstRow)
        LeftColumn = Math.Min(LeftColumn, FirstColumn)
        BottomRow = Math.Max(BottomRow, LastRow)
        RightColumn = Math.Max(RightColumn, LastColumn)
        Dimension.Reference = Table_Basic.ColumnName(LeftColumn) & (TopRow + 1).ToString(CultureInfo.InvariantCulture) & ":" & Table_Basic.ColumnName(RightColumn) & (BottomRow + 1).ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Clears the old formula, value, inline string and type but keeps the style. Input is then
    ''' tried in order: formula, apostrophe text, text style, error, number, elapsed time, date,
    ''' boolean, and finally text. It returns False only when the text is empty (or a lone
    ''' apostrophe) and the cell has no style, so EditSheet removes the element.
    ''' </summary>
    Private Shared Function SetContent(Target As Cell, Text As String, Styles As StyleBook, Date1904 As Boolean) As Boolean
        Dim Style = If(Target.StyleIndex IsNot Nothing AndAlso Target.StyleIndex.HasValue, CInt(Target.StyleIndex.Value), 0)
        If Target.CellFormula IsNot Nothing Then Target.CellFormula.Remove()
        If Target.CellValue IsNot Nothing Then Target.CellValue.Remove()
        If Target.InlineString IsNot Nothing Then Target.InlineString.Remove()
        Target.DataType = Nothing
        Dim Styled = Target.StyleIndex IsNot Nothing AndAlso Target.StyleIndex.HasValue
        Dim Number As Double
        ' A lone apostrophe means an empty cell, just as "'" in front of text means the rest is
        ' text.
        If Text.Length = 0 OrElse Text = "'" Then Return Styled
        If Text.Length > 1 AndAlso Text(0) = "="c Then
            Dim Formula As String = Nothing
            ' A formula that fails TryFormula is kept as text, with the '=' included.
            If TryFormula(Text.Substring(1), Formula) Then
                Target.CellFormula = New CellFormula(Formula)
            Else
                SetText(Target, Text)
            End If
            Return True
        End If
        If Text(0) = "'"c Then
            SetText(Target, Text.Substring(1))
            Return True
        End If
        ' In a text-formatted cell, what is typed is kept as text, so "007" stays "007".
        If Styles.TextStyle(Style) Then
            SetText(Target, Text)
            Return True
        End If
        If IsErrorLiteral(Text) Then
            Target.DataType = CellValues.[Error]
            Target.CellValue = New CellValue(Text.ToUpperInvariant())
            Return True
        End If
        ' Numbers are stored in invariant round-trip form; "12%" is stored as 0.12.
        If TryNumber(Text, Number) Then
            Target.CellValue = New CellValue(Number.ToString("R", CultureInfo.InvariantCulture))
            Return True
        End If
        If Styles.ElapsedStyle(Style) AndAlso TryElapsed(Text, Number) Then
            Target.CellValue = New CellValue(Number.ToString("R", CultureInfo.InvariantCulture))
            Return True
        End If
        Dim Stamp As DateTime
        If Styles.DateStyle(Style) AndAlso DateTime.TryParse(Text, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, Stamp) Then
            ' With NoCurrentDateDefault, a time typed without a date parses onto
            ' DateTime.MinValue, so only the fraction of a day is stored: "18:00" gives 0.75.
            Number = If(DateTime.Compare(Stamp.Date, DateTime.MinValue) = 0, Stamp.TimeOfDay.TotalDays, NumberFormats.ToSerial(Stamp, Date1904))
            Target.CellValue = New CellValue(Number.ToString("R", CultureInfo.InvariantCulture))
            Return True
        End If
        If Text.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse Text.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then
            Target.DataType = CellValues.[Boolean]
            Target.CellValue = New CellValue(If(Text.Equals("TRUE", StringComparison.OrdinalIgnoreCase), "1", "0"))
            Return True
        End If
        SetText(Target, Text)
        Return True
    End Function

    ''' <summary>
    ''' New text goes into an inline string instead of the shared string table. xml:space="preserve"
    ''' keeps leading and trailing spaces.
    ''' </summary>
    Private Shared Sub SetText(Target As Cell, Text As String)
        Target.DataType = CellValues.InlineString
        Target.InlineString = New InlineString(
            New DocumentFormat.OpenXml.Spreadsheet.Text(Escape(Text)) With {.Space = SpaceProcessingModeValues.Preserve})
    End Sub

    ''' <summary>
    ''' A light syntax check of a typed formula, without its '='. It rejects control characters,
    ''' unclosed quotes or brackets, unbalanced parentheses or braces, a trailing operator or
    ''' separator, and a leading binary operator, ')' or '%'. On success Formula gets the invariant
    ''' form. Example: "SUM(A1" and "A1+" fail, "-A1" passes.
    ''' </summary>
    Public Shared Function TryFormula(Typed As String, ByRef Formula As String) As Boolean
        Formula = Nothing
        If String.IsNullOrWhiteSpace(Typed) Then Return False
        Dim Code = Typed
        If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            Code = ToInvariantFormula(Code)
        End If
        Dim Depth = 0
        Dim Braces = 0
        Dim Last As Char = " "c
        Dim Index = 0
        Dim First As Char
        While Index < Code.Length
            Dim One = Code(Index)
            If One < " "c AndAlso One <> ControlChars.Tab AndAlso One <> ControlChars.Lf AndAlso One <> ControlChars.Cr Then
                Return False
            End If
            Dim Closer As Char = ChrW(0)
            If One = """"c Then
                Closer = """"c
            ElseIf One = "'"c Then
                Closer = "'"c
            ElseIf One = "["c Then
                Closer = "]"c
            End If
            If Closer <> ChrW(0) Then
                Dim Scan = Index + 1
                Dim Closed = False
                While Scan < Code.Length
                    If Code(Scan) = Closer Then
                        If Closer <> "]"c AndAlso Scan + 1 < Code.Length AndAlso Code(Scan + 1) = Closer Then
                            Scan += 2
                            Continue While
                        End If
                        Closed = True
                        Exit While
                    End If
                    Scan += 1
                End While
                If Not Closed Then Return False
                ' After a quoted or bracketed run, Last becomes its closing character, so a
                ' formula ending in a string does not count as ending in an operator.
                Last = Closer
                Index = Scan + 1
            Else
                Select Case One
                    Case "("c
                        Depth += 1
                    Case ")"c
                        Depth -= 1
                        If Depth < 0 Then Return False
                    Case "{"c
                        Braces += 1
                    Case "}"c
                        Braces -= 1
                        If Braces < 0 Then Return False
                End Select
                If Not Char.IsWhiteSpace(One) Then
                    Last = One
                End If
                Index += 1
            End If
        End While
        If Depth <> 0 OrElse Braces <> 0 Then Return False
        If "+-*/^&=<>,:".IndexOf(Last) >= 0 Then Return False
        ' Code still holds a non-space character: blank input was rejected, and ToInvariantFormula
        ' only swaps single characters.
        First = Code.TrimStart()(0)
        If "*/^&=<>,:)%".IndexOf(First) >= 0 Then Return False
        Formula = Code
        Return True
    End Function

    ''' <summary>
    ''' For cultures with a decimal comma, this rewrites typed separators to the invariant form
    ''' stored in the file, or, Back, a formula stored in the file to the typed form. Text inside
    ''' double or single quotes is copied unchanged.
    ''' </summary>
    Private Shared Function ToInvariantFormula(Typed As String, Optional Back As Boolean = False) As String
        ' Example with Back False: "ROUND(1,5;0)" becomes "ROUND(1.5,0)"; with Back True, the
        ' reverse. A comma or dot counts as a decimal mark only between two digits. A doubled
        ' quote closes and reopens the quoted run, so its contents are still copied.
        Dim Result As New StringBuilder(Typed.Length)
        Dim Quote As Char = ChrW(0)
        For Index = 0 To Typed.Length - 1
            Dim One = Typed(Index)
            If Quote <> ChrW(0) Then
                Result.Append(One)
                If One = Quote Then
                    Quote = ChrW(0)
                End If
            ElseIf One = """"c OrElse One = "'"c Then
                Quote = One
                Result.Append(One)
            ElseIf One = If(Back, ","c, ";"c) Then
                Result.Append(If(Back, ";"c, ","c))
            ElseIf One = If(Back, "."c, ","c) AndAlso Index > 0 AndAlso Index + 1 < Typed.Length AndAlso Char.IsDigit(Typed(Index - 1)) AndAlso Char.IsDigit(Typed(Index + 1)) Then
                Result.Append(If(Back, ","c, "."c))
            Else
                Result.Append(One)
            End If
        Next
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Parses a typed number in the current culture; a trailing '%' divides by 100. When a group
    ''' separator appears, the whole part must be grouped properly: a first group of 1 to 3 digits
    ''' after any sign, then groups of exactly 3. In en-US "1,234.5" passes and "12,34" fails. NaN
    ''' and infinities are rejected.
    ''' </summary>
    Private Shared Function TryNumber(Text As String, ByRef Value As Double) As Boolean
        Dim Trimmed = Text.Trim()
        If Trimmed.Length = 0 Then Return False
        Dim Percent = Trimmed.EndsWith("%", StringComparison.Ordinal)
        If Percent Then
            Trimmed = Trimmed.Substring(0, Trimmed.Length - 1).TrimEnd()
        End If
        If Trimmed.Length = 0 Then Return False
        Dim Culture = CultureInfo.CurrentCulture
        Dim GroupSeparator = Culture.NumberFormat.NumberGroupSeparator
        If GroupSeparator.Length > 0 AndAlso Trimmed.IndexOf(GroupSeparator, StringComparison.Ordinal) >= 0 Then
            Dim WholePart = Trimmed
            Dim DecimalAt = WholePart.IndexOf(Culture.NumberFormat.NumberDecimalSeparator, StringComparison.Ordinal)
            If DecimalAt >= 0 Then
                WholePart = WholePart.Substring(0, DecimalAt)
            End If
            ' An exponent is cut off before the groups are checked, so "1,000E3" is judged on
            ' "1,000".
            Dim ExponentAt = WholePart.IndexOfAny(New Char() {"e"c, "E"c})
            If ExponentAt >= 0 Then
                WholePart = WholePart.Substring(0, ExponentAt)
            End If
            Dim Groups = WholePart.Split(New String() {GroupSeparator}, StringSplitOptions.None)
            Dim Lead = Groups(0).TrimStart("+"c, "-"c, " "c)
            If Lead.Length < 1 OrElse Lead.Length > 3 Then Return False
            For Index = 1 To Groups.Length - 1
                If Groups(Index).Length <> 3 Then Return False
            Next
        End If
        If Not Double.TryParse(Trimmed, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, Culture, Value) Then
            Return False
        End If
        If Double.IsNaN(Value) OrElse Double.IsInfinity(Value) Then Return False
        If Percent Then
            Value = Value / 100
        End If
        Return True
    End Function

    ''' <summary>
    ''' Pairs each cell with its zero-based column, using the same rule as ReadWorksheet: a cell
    ''' without a usable r takes the column after the previous cell.
    ''' </summary>
    Private Shared Iterator Function CellsWithColumns(Line As Row) As IEnumerable(Of KeyValuePair(Of Cell, Integer))
        Dim Previous = -1
        Dim RefRow, RefColumn As Integer
        For Each One In Line.Elements(Of Cell)()
            Dim Column = Previous + 1
            If One.CellReference IsNot Nothing AndAlso TryParseRef(One.CellReference.Value, RefRow, RefColumn) Then
                Column = RefColumn
            End If
            Previous = Column
            Yield New KeyValuePair(Of Cell, Integer)(One, Column)
        Next
    End Function

    ''' <summary>
    ''' A shared group's master formula with its zero-based row and column, used by ReadCell to
    ''' shift followers.
    ''' </summary>
    Private NotInheritable Class SharedMaster
        Public ReadOnly Text As String
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer

        Public Sub New(Text As String, Row As Integer, Column As Integer)
            Me.Text = Text
            Me.Row = Row
            Me.Column = Column
        End Sub
    End Class

    ''' <summary>
    ''' Per-style facts held in parallel lists, indexed by a cell's style index (its position in
    ''' cellXfs). Any index outside the lists counts as the plain default format. Load streams the
    ''' styles part and loads only the numFmts and cellXfs elements. A built-in format id has no
    ''' code, so NumberFormats works from the id alone.
    ''' </summary>
    Private NotInheritable Class StyleBook
        Public NumberFormatId As New List(Of UInteger)
        Public Code As New List(Of String)
        Public IsDate As New List(Of Boolean)
        Public IsText As New List(Of Boolean)
        Public IsElapsed As New List(Of Boolean)
        ''' <summary>
        ''' A bracketed run of h, m or s, as in "[h]:mm:ss", shows elapsed time that does not wrap
        ''' at a day.
        ''' </summary>
        Private Shared ReadOnly ElapsedCode As New Regex("\[(h+|m+|s+)\]", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Public Shared Function Load(Book As WorkbookPart) As StyleBook
            Dim Result As New StyleBook()
            If Book.WorkbookStylesPart Is Nothing Then Return Result
            Dim Codes As New Dictionary(Of UInteger, String)
            Dim Ids As New List(Of UInteger)
            Using Reader = OpenXmlReader.Create(Book.WorkbookStylesPart)
                While Reader.Read()
                    If Reader.IsStartElement Then
                        If Reader.ElementType Is GetType(NumberingFormats) Then
                            Dim Formats = CType(Reader.LoadCurrentElement(), NumberingFormats)
                            For Each One In Formats.Elements(Of NumberingFormat)()
                                If One.NumberFormatId IsNot Nothing AndAlso One.NumberFormatId.HasValue AndAlso One.FormatCode IsNot Nothing Then
                                    Codes(One.NumberFormatId.Value) = If(One.FormatCode.Value, "")
                                End If
                            Next
                        ElseIf Reader.ElementType Is GetType(CellFormats) Then
                            Dim Formats = CType(Reader.LoadCurrentElement(), CellFormats)
                            For Each One In Formats.Elements(Of CellFormat)()
                                ' The order of cellXfs entries gives the style index; a missing
                                ' numFmtId means format 0.
                                Ids.Add(If(One.NumberFormatId IsNot Nothing AndAlso One.NumberFormatId.HasValue, One.NumberFormatId.Value, 0UI))
                            Next
                        End If
                    End If
                End While
            End Using
            For Each Id In Ids
                Dim FormatCode As String = Nothing
                ' An id with no custom code is a built-in format, stored with an empty code.
                If Not Codes.TryGetValue(Id, FormatCode) Then
                    FormatCode = ""
                End If
                Result.NumberFormatId.Add(Id)
                Result.Code.Add(FormatCode)
                Result.IsDate.Add(NumberFormats.IsDate(Id, FormatCode))
                Dim FirstSection = FormatCode.Split({";"c}, StringSplitOptions.None)(0).Trim()
                ' A custom format is text when its first section is "@"; with no custom code, only
                ' built-in id 49 counts as text.
                Result.IsText.Add(If(FormatCode.Length = 0, Id = 49UI, FirstSection = "@"))
                Result.IsElapsed.Add(Id = 46UI OrElse ElapsedCode.IsMatch(FormatCode))
            Next
            Return Result
        End Function

        Public Function DateStyle(Index As Integer) As Boolean
            Return Index >= 0 AndAlso Index < IsDate.Count AndAlso IsDate(Index)
        End Function

        Public Function TextStyle(Index As Integer) As Boolean
            Return Index >= 0 AndAlso Index < IsText.Count AndAlso IsText(Index)
        End Function

        Public Function ElapsedStyle(Index As Integer) As Boolean
            Return Index >= 0 AndAlso Index < IsElapsed.Count AndAlso IsElapsed(Index)
        End Function

        ''' <summary>
        ''' An unknown style index is shown with format 0 and no code.
        ''' </summary>
        Public Function Show(Value As Double, Index As Integer, Date1904 As Boolean) As String
            If Index >= 0 AndAlso Index < NumberFormatId.Count Then
                Return NumberFormats.Show(Value, NumberFormatId(Index), Code(Index), Date1904)
            End If
            Return NumberFormats.Show(Value, 0UI, "", Date1904)
        End Function
    End Class

    ''' <summary>
    ''' One shared group while UnshareFormulas scans a sheet. Text stays Nothing until the master is
    ''' seen; the three follower lists run in parallel, with zero-based positions.
    ''' </summary>
    Private NotInheritable Class SharedGroup
        Public MasterRow As Integer
        Public MasterColumn As Integer
        Public Text As String
        Public ReadOnly Followers As New List(Of Cell)
        Public ReadOnly FollowerRow As New List(Of Integer)
        Public ReadOnly FollowerColumn As New List(Of Integer)
    End Class

    ''' <summary>
    ''' One differing cell from Write, with a zero-based position. Empty Text means the cell is
    ''' cleared.
    ''' </summary>
    Private Structure CellChange
        Public Row As Integer
        Public Column As Integer
        Public Text As String
    End Structure

End Class
