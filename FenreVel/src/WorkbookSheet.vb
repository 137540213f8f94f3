Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

''' <summary>
''' A single worksheet held by a <see cref="Workbook"/>. Holds a pristine <see cref="Held"/> table and a
''' <see cref="Shown"/> table, together with a private flags matrix that tracks, per cell, whether
''' the cell holds a formula, the text alignment override, and the presence of a calculated result.
''' </summary>
Public NotInheritable Class WorkbookSheet

    ''' <summary>
    ''' A cell holds a formula value.
    ''' </summary>
    Friend Const FormulaFlag As Byte = 1
    ''' <summary>
    ''' A cell is right-aligned.
    ''' </summary>
    Friend Const RightFlag As Byte = 2
    ''' <summary>
    ''' A cell is center-aligned.
    ''' </summary>
    Friend Const CenterFlag As Byte = 4
    ''' <summary>
    ''' A cell holds a formula and a calculated result.
    ''' </summary>
    Friend Const ResultFlag As Byte = 8

    Private _Name As String
    Private _IsWorksheet As Boolean
    Private _Hidden As Boolean
    Private _Held As Table_Basic
    Private _Shown As Table_Basic
    Friend ReadOnly SheetId As Long
    Private ReadOnly _Flags As List(Of Byte())

    ''' <summary>
    ''' Creates a new sheet from the supplied name, state, tables and per-cell <paramref name="Flags"/>.
    ''' </summary>
    Friend Sub New(Name As String, Hidden As Boolean, SheetId As Long, IsWorksheet As Boolean, Held As Table_Basic, Shown As Table_Basic, Flags As List(Of Byte()))
        _Name = Name
        _Hidden = Hidden
        Me.SheetId = SheetId
        _IsWorksheet = IsWorksheet
        _Held = Held
        _Shown = Shown
        ' The list is kept by reference, not copied, so later changes by the caller show through
        ' the queries.
        _Flags = Flags
    End Sub

    '=========================================================================
    ' PROPERTIES
    '=========================================================================

    ''' <summary>
    ''' The sheet name.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Indicator of whether the sheet is a worksheet (<c>True</c>) or a chart (<c>False</c>).
    ''' </summary>
    Public ReadOnly Property IsWorksheet As Boolean
        Get
            Return _IsWorksheet
        End Get
    End Property

    ''' <summary>
    ''' Indicator of whether the sheet is hidden.
    ''' </summary>
    Public ReadOnly Property Hidden As Boolean
        Get
            Return _Hidden
        End Get
    End Property

    ''' <summary>
    ''' The pristine table of the sheet.
    ''' </summary>
    Public ReadOnly Property Held As Table_Basic
        Get
            Return _Held
        End Get
    End Property

    ''' <summary>
    ''' The shown table of the sheet.
    ''' </summary>
    Public ReadOnly Property Shown As Table_Basic
        Get
            Return _Shown
        End Get
    End Property

    ''' <summary>
    ''' The flag set of a single cell. Returns <c>0</c> when the address
    ''' falls outside the flags matrix.
    ''' </summary>
    Private Function FlagsAt(Row As Integer, Column As Integer) As Byte
        ' Any address outside the matrix, including negative indexes, reads as 0. Every query then
        ' gives False or Left rather than an error.
        If Row < 0 OrElse Column < 0 OrElse Row >= _Flags.Count Then Return CByte(0)
        Dim RowFlags As Byte() = _Flags(Row)
        ' Rows are jagged and may be Nothing, so a column past the end of a short row counts as
        ' having no flags instead of throwing.
        If RowFlags Is Nothing OrElse Column >= RowFlags.Length Then Return CByte(0)
        Return RowFlags(Column)
    End Function

    ''' <summary>
    ''' Indicator of whether the specified cell holds a formula.
    ''' </summary>
    Public Function IsFormula(Row As Integer, Column As Integer) As Boolean
        ' Only bit 1 is tested. A value of 9 (formula plus result) still counts as a formula.
        Return (FlagsAt(Row, Column) And FormulaFlag) <> 0
    End Function

    ''' <summary>
    ''' Indicator of whether the specified cell holds a calculated result.
    ''' </summary>
    Public Function HasResult(Row As Integer, Column As Integer) As Boolean
        ' Only bit 8 is tested, independent of the formula bit.
        Return (FlagsAt(Row, Column) And ResultFlag) <> 0
    End Function

    ''' <summary>
    ''' The alignment of the specified cell.
    ''' </summary>
    Public Function Alignment(Row As Integer, Column As Integer) As SheetAlignment
        Dim Value As Byte = FlagsAt(Row, Column)
        ' Right is tested before center, so a cell with both bits set (value 6) reports right
        ' alignment.
        If (Value And RightFlag) <> 0 Then Return SheetAlignment.Right
        If (Value And CenterFlag) <> 0 Then Return SheetAlignment.Center
        ' Left is the default when neither alignment bit is set, including out-of-range cells.
        Return SheetAlignment.Left
    End Function

End Class
