''' <summary>Reads a DataGridView as a column of rows. Row height, header height and
''' how many rows are showing change with width and font, so the grid is measured
''' each time it is asked rather than kept in copies.</summary>
Public NotInheritable Class GridBand
    Inherits RowBand

    Private ReadOnly Grid As DataGridView
    ' Column whose text ends the blank test inside a row. -1 leaves only the
    ' space outside the cells blank
    Private ReadOnly Name_ As Integer
    Private Sub New(Grid As DataGridView, NameColumn As Integer)
        MyBase.New(Grid)
        Me.Grid = Grid
        Name_ = NameColumn
    End Sub

    ' NameColumn is the column holding the row's name; Mark falls back to the
    ' first column when it is out of range
    Public Shared Function Attach(Grid As DataGridView, Optional ByVal NameColumn As Integer = -1) As GridBand
        Return New GridBand(Grid, NameColumn)
    End Function

    ' Blank only with full-row multi-select and no cell in edit: any spot outside
    ' the cells, or a spot in the name cell past the end of its text
    Protected Overrides Function BlankAt(spot As Point) As Boolean
        ' Blank spots only matter when several whole rows can be picked, and a cell being
        ' edited keeps its own clicks.
        If Not Grid.MultiSelect OrElse Grid.SelectionMode <> DataGridViewSelectionMode.FullRowSelect Then Return False
        If Grid.IsCurrentCellInEditMode Then Return False
        Dim Hit = Grid.HitTest(spot.X, spot.Y)
        ' A hit of type None is grid space with no cell, such as below the last row, so it
        ' always counts as blank.
        If Hit.Type = DataGridViewHitTestType.None Then Return True
        ' Headers and all other columns are never blank. With Name_ at -1 no cell matches,
        ' since a cell hit never has column -1.
        If Hit.Type <> DataGridViewHitTestType.Cell OrElse Hit.ColumnIndex <> Name_ Then Return False
        Dim Rect = Grid.GetCellDisplayRectangle(Hit.ColumnIndex, Hit.RowIndex, False)
        ' Width is unbounded so the text is measured on one line. Height is at least 1 because
        ' a cell scrolled out of view can give an empty rectangle.
        Dim TextWidth = TextRenderer.MeasureText(Convert.ToString(Grid(Hit.ColumnIndex, Hit.RowIndex).Value),
            If(Grid.DefaultCellStyle.Font, Grid.Font), New Size(Integer.MaxValue, Math.Max(1, Rect.Height)), TextFormatFlags.NoPrefix).Width
        ' Allows 6 px of padding on each side of the text. For a cell left of 100 and text 40
        ' wide, points past 152 are blank.
        Return spot.X > Rect.Left + 6 + TextWidth + 6
    End Function

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return Grid.Rows.Count
        End Get
    End Property

    Public Overrides ReadOnly Property RowHeight As Integer
        Get
            ' First row if there is one, else what a new row would take
            Return If(Grid.Rows.Count > 0, Math.Max(1, Grid.Rows(0).Height), Math.Max(1, Grid.RowTemplate.Height))
        End Get
    End Property

    ''' <summary>First row showing at the top of the view.</summary>
    Private Function Scrolled() As Integer
        ' FirstDisplayedScrollingRowIndex can be -1 when no row is showing, so it is clamped
        ' to 0.
        Return If(Grid.Rows.Count = 0, 0, Math.Max(0, Grid.FirstDisplayedScrollingRowIndex))
    End Function

    Public Overrides Function ContentTop() As Integer
        ' Rows scrolled out of view above, less the column header
        Dim Header = If(Grid.ColumnHeadersVisible, Grid.ColumnHeadersHeight, 0)
        ' This assumes every row has the first row's height. For 5 rows scrolled at 22 px
        ' under a 24 px header, the result is 110 - 24 = 86.
        Return Scrolled() * RowHeight - Header
    End Function

    Public Overrides Function RowsTop() As Integer
        Return If(Grid.ColumnHeadersVisible, Grid.ColumnHeadersHeight, 0)
    End Function

    Public Overrides Sub ScrollRows(delta As Integer)
        ' Move the view by delta whole rows
        If Grid.Rows.Count = 0 Then Return
        Dim Top = Scrolled() + delta
        Try
            ' A target outside the rows is ignored rather than clamped. From row 3 with delta
            ' -5 the view stays put, and a grid that refuses to scroll leaves the view as it
            ' was.
            If Top >= 0 AndAlso Top < Grid.Rows.Count Then Grid.FirstDisplayedScrollingRowIndex = Top
        Catch Missed As InvalidOperationException
        End Try
    End Sub

    ' Mark a row by moving the current cell to its name cell, keeping the selection
    Public Overrides Sub Mark(Row As Integer)
        Try
            If Row < 0 OrElse Row >= Grid.Rows.Count OrElse Grid.Columns.Count = 0 Then Return
            ' Falls back to column 0 when the name column is unset or out of range.
            Dim Name = If(Name_ >= 0 AndAlso Name_ < Grid.Columns.Count, Name_, 0)
            ' The grid cannot make a cell in a hidden column current, so a hidden column
            ' leaves the mark unchanged.
            If Not Grid.Columns(Name).Visible Then Return
            ' Already there
            If Grid.CurrentCell IsNot Nothing AndAlso Grid.CurrentCell.RowIndex = Row Then Return
            ' Moving the cell clears any other selection too
            Dim Taken = PickedRows().ToList()
            Grid.CurrentCell = Grid(Name, Row)
            ' Full-row mode selects the new current row, so the selection is cleared and the
            ' saved rows are put back. The marked row ends up picked only if it was picked
            ' before.
            Grid.ClearSelection()
            For Each Other In Taken
                ' Rows can be removed while the current cell moves, so indices past the end
                ' are skipped.
                If Other < Grid.Rows.Count Then Grid.Rows(Other).Selected = True
            Next
        Catch Missed As Exception
        End Try
    End Sub

    Public Overrides Function RoomBelow() As Integer
        ' Rows that can scroll any further down
        Return Grid.Rows.Count - (Scrolled() + Math.Max(1, Grid.DisplayedRowCount(False)))
    End Function

    Public Overrides Function RowAt(spot As Point) As Integer
        ' The grid's own hit test allows for column headers and scrolling
        Dim Hit = Grid.HitTest(spot.X, spot.Y)
        ' Row headers, column headers and empty space all give -1.
        Return If(Hit.Type = DataGridViewHitTestType.Cell, Hit.RowIndex, -1)
    End Function

    Public Overrides Function IsPicked(row As Integer) As Boolean
        ' row must be a valid index, because the grid's row collection is indexed without a
        ' check.
        Return Grid.Rows(row).Selected
    End Function

    Public Overrides Sub Pick(row As Integer, picked As Boolean)
        Grid.Rows(row).Selected = picked
    End Sub

    Public Overrides Sub PickNone()
        Grid.ClearSelection()
    End Sub

    Public Overrides Function PickedRows() As IEnumerable(Of Integer)
        ' ToList takes a copy, so callers can change the selection while walking it.
        Return Grid.SelectedRows.Cast(Of DataGridViewRow).Select(Function(R) R.Index).ToList()
    End Function

    Public Overrides Sub BeginChanges()
        ' This pauses layout only, not painting. Each call must be paired with EndChanges.
        Grid.SuspendLayout()
    End Sub

    Public Overrides Sub EndChanges()
        ' False leaves pending layout to the grid's next layout pass rather than running it
        ' here.
        Grid.ResumeLayout(False)
    End Sub
End Class
