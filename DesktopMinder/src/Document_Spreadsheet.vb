Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports FenreVel

'The Document_Table a spreadsheet on screen. The whole document is one Workbook_Basic -
'one Sheet per sheet-tab. Each sheet-tab is presented separately. See <Document_Table.Leaf>
'for more.
''' <summary>
''' The on screen presentation of one spreadsheet file.
''' </summary>
''' <remarks>
''' Each sheet-tab in the file appears as a separate leaf.
''' </remarks>
<Opens(FileKind.Spreadsheet)>
Public Class Document_Spreadsheet : Inherits Document_Table

    ''' <summary>
    ''' The spreadsheet we opened for this item.
    ''' </summary>
    ''' <remarks>
    ''' <para>
    ''' One Workbook_Basic holds every sheet-tab. Each is stored as a separate History for the user
    ''' to edit.
    ''' </para><para>
    ''' Each sheet records where in the workbook it came from so it can be saved back where it came
    ''' from.
    ''' </para>
    ''' </remarks>
    Private Book As Workbook_Basic = Nothing

    ''' <summary>
    ''' Opaque Edit for each sheet we can display separately. Identical in order to the index of the
    ''' sheet.
    ''' </summary>
    Private ReadOnly Histories As New List(Of Edits(Of Table_Basic))
    ''' <summary>
    ''' Which sheet-tab is now on screen.
    ''' </summary>
    Private OnShow As Integer = 0

    ''' <summary>
    ''' True when we have saved this sheet in this execution of the program. Otherwise, what we see
    ''' on screen is as Excel last worked out all its formula results.
    ''' </summary>
    ''' <remarks>
    ''' We remember what we've changed and saved in here. Otherwise, in Excel last worked out all its
    ''' formula results, so we have no need to recalulate.
    ''' </remarks>
    Private SavedHere As Boolean = False
    ''' <summary>
    ''' Slanted font. We use this to warn the user that the Facet they are looking at hasn't yet
    ''' been opened, saved and recalculated with us.
    ''' </summary>
    Private SlantedFace As Font = Nothing

    ''' <summary>
    ''' Top left row of a copy from this document. This has to be kept so that we can fix up any
    ''' cell references in formulas pasted in elsewhere into this document.
    ''' </summary>
    Private CopiedTop As Integer = 0
    ''' <summary>
    ''' Top left column of a copy from this document. This has to be kept so that we can fix up any
    ''' cell references in formulas pasted in elsewhere into this document.
    ''' </summary>
    Private CopiedLeft As Integer = 0
    ''' <summary>
    ''' Text of cells in a copy from this document. This has to be kept so that we can fix up any
    ''' cell references in formulas pasted in elsewhere into this document.
    ''' </summary>
    Private CopiedText As String = Nothing
    ''' <summary>
    ''' True if the copied text came from a cut from this document. We need to leave formulas being
    ''' pasted in elsewhere into this document alone if we just shipped them.
    ''' </summary>
    Private CopiedWasCut As Boolean = False
    ''' <summary>
    ''' True when we are cutting from this document.
    ''' </summary>
    ''' <remarks>
    ''' It is only worth remembering the corresponding CopiedWasCut is we are cutting from this
    ''' document. This is a volatile flag.
    ''' </remarks>
    Private Cutting As Boolean = False

    ''' <summary>
    ''' The sheet we open if in the file the user opened; -1 if none is suitable.
    ''' </summary>
    ''' <remarks>
    ''' Where there is more than one workable worksheet, we always prefer to open a Visible one, but
    ''' if none are Visible, we open one that is Hidden. It seems odd, but actually a sensible thing
    ''' to do for many usecases.
    ''' </remarks>
    Private Function FirstToShow(Sheets As IReadOnlyList(Of WorkbookSheet)) As Integer
        'Use the first Visible worksheet.
        For At As Integer = 0 To Sheets.Count - 1
            If Sheets(At).IsWorksheet AndAlso Not Sheets(At).Hidden Then Return At
        Next
        '... or, failing that, the first worksheet. ALL the worksheets are Hidden!
        For At As Integer = 0 To Sheets.Count - 1
            If Sheets(At).IsWorksheet Then Return At
        Next

        'Have them a blank sheet
        Return 0
    End Function

    'Many spreadsheets one per sheet-tab; top left cornet shows the current tab's name
    Public Overrides ReadOnly Property FacetsWithModes As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A Facet for each sheet-tab in our Workbook_Basic (just one of the multiple leaves).
    ''' </summary>
    Public Overrides Function Facets() As IList(Of Facet)
        'No spreadsheet read yet?
        Dim Found As New List(Of Facet)
        If Book Is Nothing Then Return Found

        For At As Integer = 0 To Book.Sheets.Count - 1
            ' The Facet key is the sheet's index in the workbook, not its place in this list, so
            ' ApplyFacet can index Histories directly.
            If Book.Sheets(At).IsWorksheet AndAlso Not Book.Sheets(At).Hidden Then _
                Found.Add(New Facet(At.ToString(CultureInfo.InvariantCulture), Book.Sheets(At).Name, ""))
        Next

        'All Hidden? Add the one we show
        If Found.Count = 0 AndAlso Book.Sheets.Count > 0 Then
            Dim At As Integer = FirstToShow(Book.Sheets)
            Found.Add(New Facet(At.ToString(CultureInfo.InvariantCulture), Book.Sheets(At).Name, ""))
        End If

        Return Found
    End Function

    ''' <summary>
    ''' The Sheet showing in the current leaf.
    ''' </summary>
    Public Overrides ReadOnly Property FacetNow As String
        Get
            Return If(Book Is Nothing, "", OnShow.ToString(CultureInfo.InvariantCulture))
        End Get
    End Property

    ''' <summary>
    ''' Shows the Sheet corresponding to this linear index in our Workbook_Basic; identical to the
    ''' index of the sheet-tab in Facets.
    ''' </summary>
    ''' <param name="Key">Tab index.</param>
    Public Overrides Sub ApplyFacet(Key As String)
        Dim Index As Integer
        ' NumberStyles.None rejects signs and spaces. Choosing the tab already shown does nothing,
        ' so its selection is not reset.
        If Book Is Nothing OrElse Not Integer.TryParse(Key, NumberStyles.None, CultureInfo.InvariantCulture, Index) _
                OrElse Index < 0 OrElse Index >= Histories.Count OrElse Index = OnShow Then Exit Sub

        ' Settle before switching so half-typed text lands in the sheet being left.
        Settle()

        OnShow = Index
        Leaf = Histories(Index)
        ' Each newly shown tab starts at the top-left cell.
        Choose(0, 0)
        RaiseFacetsChanged()
    End Sub

    ''' <summary>
    ''' The sheet baseline (Held) on screen; Nothing if we have no spreadsheet or the sheet-tab
    ''' lookup has gone a bit wrong.
    ''' </summary>
    Private Function Baseline() As WorkbookSheet
        ' OnShow may point past the sheets, so this is checked before indexing.
        If Book Is Nothing OrElse OnShow < 0 OrElse OnShow >= Book.Sheets.Count Then Return Nothing
        Return Book.Sheets(OnShow)
    End Function

    ''' <summary> <paramref name="True"/> if that cell was left unchanged (as shipped). </summary>
    Private Function Unchanged(Row As Integer, Column As Integer) As Boolean
        Dim Original As WorkbookSheet = Baseline()

        ' Ordinal comparison: any difference, even in case or spacing, counts as a change.
        Return Original IsNot Nothing AndAlso String.Equals(Original.Held(Row, Column), Cells(Row,
            Column), StringComparison.Ordinal)
    End Function

    Protected Overrides Function ShownText(Row As Integer, Column As Integer) As String
        Dim Now As String = Cells(Row, Column)

        Dim Original As WorkbookSheet = Baseline()
        If Original Is Nothing Then Return Now
        ' An edited cell shows its own text, minus any leading apostrophe.
        If Not String.Equals(Original.Held(Row, Column), Now, StringComparison.Ordinal) _
                Then Return If(Now.StartsWith("'", StringComparison.Ordinal), Now.Substring(1), Now)
        ' A formula with no stored result shows the formula itself rather than an empty value.
        If Original.IsFormula(Row, Column) AndAlso Not Original.HasResult(Row, Column) _
                Then Return Now
        ' An untouched cell shows the value as formatted in the file.
        Return Original.Shown(Row, Column)
    End Function

    Protected Overrides Function CellAlignment(Row As Integer, Column As Integer) _
            As Windows.Forms.DataGridViewContentAlignment
        'Unchanged cell -- general alignment from Excel
        Dim Original As WorkbookSheet = Baseline()
        If Original IsNot Nothing AndAlso Unchanged(Row, Column) Then
            Select Case Original.Alignment(Row, Column)
                Case SheetAlignment.Right : Return Windows.Forms.DataGridViewContentAlignment.MiddleRight
                Case SheetAlignment.Center : Return Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                Case Else : Return Windows.Forms.DataGridViewContentAlignment.MiddleLeft
            End Select
        End If


        'New cell -- numbers to right, otherwise to the left
        Dim IsNow As String = Cells(Row, Column), Number As Double
        ' Empty, formula and apostrophe-led cells go left. Numbers parse in the current culture,
        ' e.g. "1,234.5" goes right under en-US.
        Return If(IsNow = "" OrElse IsNow(0) = "="c OrElse IsNow(0) = "'"c OrElse
            Not Double.TryParse(IsNow, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, Number),
            Windows.Forms.DataGridViewContentAlignment.MiddleLeft,
            Windows.Forms.DataGridViewContentAlignment.MiddleRight)
    End Function

    Protected Overrides Sub CellLook(Row As Integer, Column As Integer, Style As _
            Windows.Forms.DataGridViewCellStyle)
        '... until we've been recalculated, show results in slanted face with gray text
        If Not Stale() Then Exit Sub
        Dim Original As WorkbookSheet = Baseline()
        ' Only untouched formula cells are greyed; their results come from the file and may be out
        ' of date.
        If Original Is Nothing OrElse Not Original.IsFormula(Row, Column) OrElse Not Unchanged(Row,
            Column) Then Exit Sub

        ' Created once and reused; Dispose releases it.
        If SlantedFace Is Nothing Then SlantedFace = New Font(Grid.Font, FontStyle.Italic)
        Style.Font = SlantedFace
        Style.ForeColor = Color.Gray
    End Sub

    ''' <summary>True when this sheet's on-screen values may not be as Excel last worked them out
    ''' and not Calculate()d since then.</summary>
    Private Function Stale() As Boolean
        ' True after a save in this run, or while edits are unsaved.
        Return SavedHere OrElse IsDirty
    End Function
    Protected Overrides Function AboutNote() As String
        Return If(Stale(), "Formula results are as Excel last worked them out", "")
    End Function

    Protected Overrides Function WhyNoStructure() As String
        Return "Rows and columns cannot yet be inserted or deleted in a spreadsheet"
    End Function

    ''' <summary>Copies the chosen cells and remembers where they came from.
    ''' </summary>
    Protected Overrides Sub CopyCells()
        Dim Where As Rectangle = ChosenCells()
        MyBase.CopyCells()
        ' The selection is taken before the base copy runs, so the noted corner is the one that
        ' was copied.
        NoteCopy(Where)
    End Sub

    ''' <summary>
    ''' Remember the source for any formula copy.
    ''' </summary>
    Protected Sub NoteCopy(Where As Rectangle)
        If Where.IsEmpty Then Exit Sub

        Dim Copied As New Table_Basic(Where.Height, Where.Width)
        For y As Integer = 0 To Where.Height - 1
            For x As Integer = 0 To Where.Width - 1
                ' Held text is recorded, so formulas are kept rather than their shown results.
                Copied(y, x) = HeldText(Where.Top + y, Where.Left + x)
            Next
        Next
        CopiedTop = Where.Top
        CopiedLeft = Where.Left
        CopiedText = Copied.ToClipboardText()
        ' Cutting is True only while CutCells runs, so a plain copy always records False here.
        CopiedWasCut = Cutting
    End Sub

    ''' <summary>
    ''' Note that cutting state (for Copiedwascut).
    ''' </summary>
    Protected Overrides Sub CutCells()
        Cutting = True
        ' Finally clears the flag even if the base cut throws; otherwise every later copy would be
        ' taken for a cut.
        Try : MyBase.CutCells() : Finally : Cutting = False : End Try
    End Sub

    ''' <summary>
    ''' Fix formulas so they relate to the copied selection positions.
    ''' </summary>
    Protected Overrides Function ForPaste(Brought As Table_Basic, Top As Integer, Left As Integer) _
            As Table_Basic
        ' Formulas are shifted only when the clipboard still holds exactly the text noted at our
        ' last copy. Text from anywhere else, or from a cut whose cells moved, is pasted as it
        ' stands.
        If CopiedText Is Nothing OrElse CopiedWasCut OrElse Brought Is Nothing Then Return Brought
        If Not String.Equals(Brought.ToClipboardText(), CopiedText, StringComparison.Ordinal) _
            Then Return Brought

        Dim Adjusted As Table_Basic = Brought.Clone()
        For y As Integer = 0 To Adjusted.RowCount - 1
            For x As Integer = 0 To Adjusted.ColumnCount - 1
                Dim Held As String = Adjusted(y, x)
                ' Each reference shifts by the distance between paste and copy corners, e.g.
                ' copied at row 2, column 1 and pasted at row 5, column 3 shifts by 3 rows and 2
                ' columns. A lone "=" is left alone.
                If Held.Length > 1 AndAlso Held(0) = "="c Then Adjusted(y, x) = "=" _
                    & Workbook_Basic.ShiftFormula(Held.Substring(1), Top - CopiedTop,
                        Left - CopiedLeft)
            Next
        Next
        Return Adjusted
    End Function

    ''' <summary> <paramref name="True"/> if we still have unsaved changes. Calculate() not
    ''' considered; sensible enough because Excel saved it last as it wanted it. </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            If HalfTyped() Then Return True
            For Each Sheet As Edits(Of Table_Basic) In Histories
                If Sheet.IsDirty Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Saves all changes to the file, writing every sheet back into it, and tells each Facet that
    ''' they have been saved.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean
        ' Shell items cannot be written, and there is nothing to save without a book.
        If Item Is Nothing OrElse Item.IsShellItem OrElse Book Is Nothing Then Return False
        Settle()
        ' Once pending typing is settled, nothing to write counts as success.
        If Not IsDirty Then Return True

        Dim Written As Boolean
        Try
            'Hold a Busy across gathering and writing, so the FileSystemWatcher watching for writes
            'doesn't reload the spreadsheet out from under us.
            Using New Busy(False)
                Dim Sheets As New List(Of Table_Basic)
                ' Sheets are gathered in History order, which matches Book.Sheets order, so Write
                ' pairs each table with the sheet it came from.
                For Index As Integer = 0 To Histories.Count - 1 _
                    : Sheets.Add(Histories(Index).Current) _
                    : Next
                Written = Workbook_Basic.Write(Item.FullName, Book.Sheets, Sheets)
            End Using
        Catch Locked As IOException When IsSharingViolation(Locked)
            ' Only a sharing or lock violation gets this advice. Other IO errors fall through to
            ' the general message.
            SuperMessages.MsgBox(Item.Title & " is open in another program (Excel?). Close it there and save again.",
                "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Catch ex As Exception
            SuperMessages.MsgBox("Could not save " & Item.Title & ":" & vbCrLf & vbCrLf & ex.Message,
                "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try

        ' When Write reports nothing written, the histories are only marked saved and the file is
        ' not re-read.
        If Written Then
            'Shown as Excel recalculated it
            SavedHere = True
            Rebase()
        Else
            '... fallback
            For Each Sheet As Edits(Of Table_Basic) In Histories _
                : Sheet.Saved() _
                : Next
        End If

        Relist()
        Return True
    End Function

    ''' <summary>
    ''' The Workbook_Basic as saved, setting up bases for the book.
    ''' </summary>
    Private Sub Rebase()
        'Excel might just still be stepping on the temp file. Short pause and another try, then just
        'take it as saved already.
        Dim Reopened As Workbook_Basic = Nothing
        ' Up to three reads with a 150 ms pause after each locked attempt, about 450 ms at most.
        ' Any other failure stops at once.
        For At As Integer = 1 To 3
            Try
                Reopened = Workbook_Basic.Read(Item.FullName)
                Exit For
            Catch Locked As IOException
                Thread.Sleep(150)
            Catch ex As Exception
                'Unreadable; no point trying again
                Exit For
            End Try
        Next
        ' A different sheet count would break the one-History-per-sheet pairing with Book, so the
        ' old Book is kept and the edits are only marked saved.
        If Reopened Is Nothing OrElse Reopened.Sheets.Count <> Histories.Count Then
            For Each Sheet As Edits(Of Table_Basic) In Histories _
                : Sheet.Saved() _
                : Next
            Exit Sub
        End If

        'Ground from what just got saved
        Book = Reopened
        Histories.Clear()
        For Each Sheet As WorkbookSheet In Reopened.Sheets
            ' The new histories start from the saved text, so undo does not reach back past this
            ' save.
            Histories.Add(New Edits(Of Table_Basic)(Sheet.Held, False, Function(T) T.Clone(), Nothing))
        Next
        ' Keeps the index within the rebuilt list.
        Leaf = Histories(Math.Min(OnShow, Histories.Count - 1))
    End Sub

    ''' <summary>True when that IOException says another process has the file open against rewrite -
    ''' only then is it worth telling the user and aborting their save.</summary>
    Private Shared Function IsSharingViolation(ex As IOException) As Boolean
        ' A Win32 failure surfaces as an IOException whose HResult carries the Win32 code in its
        ' low 16 bits, e.g. 0x80070020 masks to 32.
        Dim Code As Integer = ex.HResult And &HFFFF
        Return Code = 32 OrElse Code = 33 'ERROR_SHARING_VIOLATION, ERROR_LOCK_VIOLATION
    End Function

    ''' <summary>Whole workbook is empty; an Edit one would be closing with half of it stashed away.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            ' Edit mode only when every sheet is empty, as in a newly made file. A book with no
            ' sheets never reaches here, since loading rejects it.
            Return If(Book IsNot Nothing AndAlso Book.Sheets.All(Function(S) S.Held.RowCount = 0),
                DocumentMode.Edit, DocumentMode.View)
        End Get
    End Property

    ''' <summary>
    ''' Provides the Blank document.
    ''' </summary>
    Public Overrides Function Blank() As NewFile
        Return New NewFile("Spreadsheet", ".xlsx", Sub(FullPath As String)
            Workbook_Basic.Create(FullPath)
        End Sub, "", 0, "Spreadsheet")
    End Function

    ''' <summary>
    ''' Ensures fonts are disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(Disposing As Boolean)
        If Disposing Then
            If SlantedFace IsNot Nothing Then SlantedFace.Dispose()
            SlantedFace = Nothing
        End If
        MyBase.Dispose(Disposing)
    End Sub

    ''' <summary>
    ''' Describes the common layout classes.
    ''' </summary>
    Protected Overrides Sub DescribeContent(Group As PropertyGroup, Subject As FileItem)
        If Book IsNot Nothing AndAlso Item IsNot Nothing _
                AndAlso String.Equals(Item.FullName, Subject.FullName, StringComparison.OrdinalIgnoreCase) Then
            ' This is the open file, so counts come from memory. Rows and columns are those of the
            ' sheet on show.
            Group.Add("Sheets", Book.Sheets.Count.ToString("N0"))
            Group.Add("Rows", Cells.RowCount.ToString("N0"))
            Group.Add("Columns", Cells.ColumnCount.ToString("N0"))
            Exit Sub
        End If

        Dim SheetsRow As PropertyRow = Group.AddPending("Sheets")
        Dim RowsRow As PropertyRow = Group.AddPending("Rows")
        Dim ColumnsRow As PropertyRow = Group.AddPending("Columns")
        Dim Looking As String = Subject.FullName
        ' Another file is read in the background. Its rows and columns come from the first sheet
        ' that is not Hidden, whatever its kind, or else from sheet 0.
        Task.Run(Sub()
            Try
                Dim Read As Workbook_Basic = Workbook_Basic.Read(Looking)
                Dim First As WorkbookSheet = Read.Sheets.FirstOrDefault(Function(S) Not S.Hidden)
                If First Is Nothing AndAlso Read.Sheets.Count > 0 Then First = Read.Sheets(0)
                SheetsRow.Value = Read.Sheets.Count.ToString("N0")
                RowsRow.Value = If(First Is Nothing, "0", First.Held.RowCount.ToString("N0"))
                ColumnsRow.Value = If(First Is Nothing, "0", First.Held.ColumnCount.ToString("N0"))
            Catch ex As Exception
                ' Any read failure fills the pending rows instead of raising.
                SheetsRow.Value = "(could not be read)" : RowsRow.Value = "" : ColumnsRow.Value = ""
            End Try
        End Sub)
    End Sub

    ''' <summary>
    ''' Opens the assigned file.
    ''' </summary>
    Protected Overrides Async Function LoadDocument(NewItem As FileItem) As _
            Threading.Tasks.Task(Of Boolean)
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return False

        Dim Path As String = NewItem.FullName
        Try
            Dim Workbook As Workbook_Basic = Await Task.Run(Function() Workbook_Basic.Read(Path))
            ' An empty book is treated as a failure, so Histories(OnShow) below always has an
            ' entry.
            If Workbook.Sheets.Count = 0 Then Throw New InvalidDataException("It has no sheets.")

            'Show what we have successfully read; remember the source for EVERY tab
            Book = Workbook
            Histories.Clear()
            For Each Sheet As WorkbookSheet In Workbook.Sheets _
                : Histories.Add(New Edits(Of Table_Basic)(Sheet.Held, False, Function(T) T.Clone(), Nothing)) _
                : Next
            OnShow = FirstToShow(Workbook.Sheets)

            'Something other than what we had
            SavedHere = False
            ' A copy noted from the previous file must not shift formulas pasted into this one.
            CopiedText = Nothing
            ReadHeadings(Path)
            Leaf = Histories(OnShow)
            Return True
        Catch ex As Exception
            SuperMessages.MsgBox("Could not open " & NewItem.Title & ":" & vbCrLf & vbCrLf & ex.Message,
                "Open", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

End Class
