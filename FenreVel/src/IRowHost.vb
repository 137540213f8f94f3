' Contract for a control showing scrollable, pickable rows: it reports row geometry, maps a point
' to a row, tracks which rows are picked and marked, and brackets batches of changes between
' BeginChanges and EndChanges.
Option Strict On
Public Interface IRowHost
    ReadOnly Property Surface As System.Windows.Forms.Control
    ReadOnly Property RowCount As Integer
    ReadOnly Property RowHeight As Integer
    Function ContentTop() As Integer
    Function RowsTop() As Integer
    Sub ScrollRows(Delta As Integer)
    Function RoomBelow() As Integer
    Function RowAt(Spot As Point) As Integer
    Function IsPicked(Row As Integer) As Boolean
    Sub Pick(Row As Integer, Picked As Boolean)
    Sub PickNone()
    Function PickedRows() As IEnumerable(Of Integer)
    Sub Mark(Row As Integer)
    Sub BeginChanges()
    Sub EndChanges()
End Interface
