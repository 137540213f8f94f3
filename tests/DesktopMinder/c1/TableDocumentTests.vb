Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports X = DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Tables: a delimited file in the grid, a spreadsheet, a table page; and the history
''' of changes a table keeps for Undo and Redo.
''' </summary>
Public Class TableDocumentTests

    ''' <summary>Types the words into a cell of the grid, as a person does.</summary>
    Private Shared Sub Typed(Grid As DataGridView, Row As Integer, Column As Integer, Words As String)
        ' BeginEdit works on the current cell, so that cell is set first. True selects its text so
        ' the new words replace it.
        Grid.CurrentCell = Grid.Rows(Row).Cells(Column)
        Grid.BeginEdit(True)
        ' The editing control of a text column is a TextBox, and setting its Text stands for the
        ' typing.
        CType(Grid.EditingControl, TextBox).Text = Words
        ' EndEdit pushes the text into the cell's value. DoEvents then lets anything posted to the
        ' message loop run before the caller checks the result.
        Grid.EndEdit()
        Application.DoEvents()
    End Sub

    ''' <summary>The command under Document > Convert to, done on the document's own file.</summary>
    Private Shared Sub Converted(Doc As Document_Base, Caption As String)
        ' The entry is found by its caption under the Document commands.
        Dim Entry = Doc.Commands.Document_Commands.Named("Convert to").Submenus.Named(Caption)
        ' The selection holds only the document's own file path, as if the file were picked in a
        ' folder.
        Entry.Does_With.Invoke(New Menu_Selection({Doc.Item.FullName}))
    End Sub

    <Fact>
    Public Sub CommaFileIsEditedInTheGridSavedAndConvertedToTabs()
        Using Bench As New DocumentBench
            ' Line feeds are used so that the saved text can be compared exactly; the save is
            ' expected to keep them.
            Dim People = Bench.Made("people.csv", "name,age" & vbLf & "Ann,31" & vbLf)
            Dim Doc = Bench.Open(People)
            Assert.IsType(Of Document_Table)(Doc)
            Bench.Host.ClickTab("Edit")
            ' Row 1 of the grid is "Ann,31", since the header line "name,age" is row 0.
            Typed(Bench.Part(Of DataGridView)(), 1, 0, "Anna")
            Bench.Close()
            ' Only the edited cell changes. The header, the other cell and the closing line feed
            ' stay as they were.
            Assert.Equal("name,age" & vbLf & "Anna,31" & vbLf, File.ReadAllText(People))

            ' The file is opened afresh because Close ended the first document. The converted file
            ' is written beside it with the same base name.
            Converted(Bench.Open(People), "Tab-Separated (.tsv)")
            Assert.Equal("name" & vbTab & "age" & vbLf & "Anna" & vbTab & "31" & vbLf, File.ReadAllText(Path.Combine(Bench.Folder, "people.tsv")))
        End Using
    End Sub

    <Fact>
    Public Sub SpreadsheetShowsEachSheetAndSavesTheCellWithItsFormulaToBeWorkedOutAgain()
        Using Bench As New DocumentBench
            Dim Book = Bench.Made("book.xlsx")
            ' Two sheets are built, each with text in A1, the number N in B1, and in C1 the
            ' formula B1*2 with its last value N*2.
            Using Doc = SpreadsheetDocument.Create(Book, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
                Dim Part = Doc.AddWorkbookPart()
                Part.Workbook = New X.Workbook(New X.Sheets())
                For N = 1 To 2
                    Dim Sheet = Part.AddNewPart(Of WorksheetPart)()
                    Sheet.Worksheet = New X.Worksheet(New X.SheetData(New X.Row(
                        New X.Cell With {.CellReference = "A1", .DataType = X.CellValues.InlineString, .InlineString = New X.InlineString(New X.Text("Sheet " & N))},
                        New X.Cell With {.CellReference = "B1", .CellValue = New X.CellValue(CStr(N))},
                        New X.Cell With {.CellReference = "C1", .CellFormula = New X.CellFormula("B1*2"), .CellValue = New X.CellValue(CStr(N * 2))}) With {.RowIndex = 1UI}))
                    ' Each Sheet entry points to its part by relationship id. For N = 1 the entry
                    ' is SheetId 1 named "Sheet1", then 2 and "Sheet2".
                    Part.Workbook.Sheets.Append(New X.Sheet With {.Id = Part.GetIdOfPart(Sheet), .SheetId = CUInt(N), .Name = "Sheet" & N})
                Next
            End Using

            Assert.IsType(Of Document_Spreadsheet)(Bench.Open(Book))
            ' One tab per sheet follows View and Edit, in workbook order.
            Assert.Equal("View|Edit|Sheet1|Sheet2", Bench.Host.TabsOffered)
            Dim Grid = Bench.Part(Of DataGridView)()
            Bench.Host.ClickTab("Sheet2")
            ' After clicking Sheet2, row 0, column 0 shows that sheet's A1 text.
            Assert.Equal("Sheet 2", Grid.Rows(0).Cells(0).FormattedValue)
            ' Switching to Edit keeps Sheet2 in the grid, so the typing below lands in its B1, as
            ' the check on Sheets(1) shows.
            Bench.Host.ClickTab("Edit")
            Typed(Grid, 0, 1, "10")
            Bench.Close()

            Using Doc = SpreadsheetDocument.Open(Book, False)
                Dim Sheets = Doc.WorkbookPart.Workbook.Sheets.Elements(Of X.Sheet)().Select(Function(S) CType(Doc.WorkbookPart.GetPartById(S.Id), WorksheetPart).Worksheet).ToList()
                ' Cell index 1 is B1 in each sheet, after A1. The first sheet keeps its 1 and the
                ' second holds the typed 10.
                Assert.Equal("1", Sheets(0).Descendants(Of X.Cell)(1).CellValue.Text)
                Assert.Equal("10", Sheets(1).Descendants(Of X.Cell)(1).CellValue.Text)
                ' The formula is kept as written. FullCalculationOnLoad asks a spreadsheet program
                ' to work every formula out again on opening, so the value stored for C1 need not
                ' match the new B1.
                Assert.Equal("B1*2", Sheets(1).Descendants(Of X.CellFormula).Single().Text)
                Assert.True(Doc.WorkbookPart.Workbook.CalculationProperties.FullCalculationOnLoad.Value)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NewSpreadsheetAndNewTablePageOpenForFillingIn()
        Using Bench As New DocumentBench
            Dim Blanks = Document_Type_Registry.Blanks()

            Dim Sheet = Blanks.Single(Function(B) B.Caption = "Spreadsheet")
            ' NameNow supplies a file name with the extension this blank uses.
            Dim Book = Bench.Made(Sheet.NameNow())
            Sheet.Make(Book)
            Assert.IsType(Of Document_Spreadsheet)(Bench.Open(Book))
            Assert.Equal("View|Edit|Sheet1", Bench.Host.TabsOffered)
            Assert.Equal("Edit", Bench.Host.TabLit)
            ' Row 0, column 0 of the new book's grid is expected to be the first cell of its first
            ' sheet, read back after Close with Workbook_Basic.
            Typed(Bench.Part(Of DataGridView)(), 0, 0, "first")
            Bench.Close()
            Assert.Equal("first", FenreVel.Workbook_Basic.Read(Book).Sheets(0).Held(0, 0))

            ' A table page: an empty file that opens on an empty two-by-two table.
            Dim Table = Blanks.Single(Function(B) B.Caption = "Table")
            ' The table page is given a name here rather than by NameNow, so the .csv written
            ' later has a known name.
            Dim Page = Bench.Made("Plan.table")
            Table.Make(Page)
            Assert.IsType(Of Document_TablePage)(Bench.Open(Page))
            Assert.Equal("Edit", Bench.Host.TabLit)
            ' The file is rewritten behind the open document. The CSV then holds Day and Mon, not
            ' the empty table, so Convert to reads the file as it stands on disk.
            File.WriteAllText(Page, Document_TablePage.PageOf("Plan", "<table><tr><th>Day</th></tr><tr><td>Mon</td></tr></table>"))
            Converted(Bench.Host.CurrentDocument, "Comma-Separated (.csv)")
            ' The header cell becomes a plain first line, and here lines end with CRLF, unlike the
            ' line feeds kept for the edited CSV.
            Assert.Equal("Day" & vbCrLf & "Mon" & vbCrLf, File.ReadAllText(Path.Combine(Bench.Folder, "Plan.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub UndoAndRedoStepThroughTheChangesOfATable()
        Using Bench As New DocumentBench
            ' A single line "a,b": row 0 of the grid holds a and b.
            Dim Doc = Bench.Open(Bench.Made("marks.csv", "a,b" & vbLf))
            Bench.Host.ClickTab("Edit")
            Dim Grid = Bench.Part(Of DataGridView)()
            ' The toolbar is looked for under the grid's parent, beside the grid.
            Dim Bar = Bench.Part(Of ToolStrip)(Grid.Parent)
            Dim Undo = Bar.Items.Cast(Of ToolStripItem).Single(Function(I) I.Text = "Undo")
            Dim Redo = Bar.Items.Cast(Of ToolStripItem).Single(Function(I) I.Text = "Redo")
            ' Two edits make two steps of history: x into column 0, then y into column 1.
            Typed(Grid, 0, 0, "x")
            Typed(Grid, 0, 1, "y")

            ' The first Undo takes back only the later edit, y.
            Undo.PerformClick()
            Assert.Equal({"x", "b"}, {Grid.Rows(0).Cells(0).FormattedValue, Grid.Rows(0).Cells(1).FormattedValue})
            Undo.PerformClick()
            Assert.Equal("a", Grid.Rows(0).Cells(0).FormattedValue)
            ' After both undos the table matches the file again, so it is no longer dirty and
            ' there is nothing left to undo.
            Assert.False(Doc.IsDirty)
            Assert.False(Undo.Enabled)
            Redo.PerformClick()
            Assert.Equal("x", Grid.Rows(0).Cells(0).FormattedValue)
            ' Redo makes the table differ from the file once more.
            Assert.True(Doc.IsDirty)

            ' A new change after an undo lets go of what could have been redone.
            Typed(Grid, 0, 1, "z")
            ' Typing z drops the step that would have redone y, so Redo is disabled.
            Assert.False(Redo.Enabled)
            Undo.PerformClick()
            ' Undoing z brings back b, the value before it, not y.
            Assert.Equal("b", Grid.Rows(0).Cells(1).FormattedValue)
        End Using
    End Sub

End Class
