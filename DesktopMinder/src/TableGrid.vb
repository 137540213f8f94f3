''' <summary>
''' <para>
''' <see cref="TableGrid"/> is a double-buffered <see cref="System.Windows.Forms.DataGridView"/> that numbers its rows
''' in the row headers.
''' </para>
''' <para>
''' Tab from the last cell of the last row, or Enter on the last row, raises <see cref="TableGrid.Extending"/> instead
''' of the default navigation.
''' </para>
''' </summary>
Public Class TableGrid
    Inherits DataGridView

    ''' <summary>
    ''' <para>
    ''' Raised when Tab leaves the last cell of the last row (Across is True) or Enter is pressed on the last row
    ''' (Across is False).
    ''' </para>
    ''' </summary>
    Public Event Extending(ByVal Across As Boolean)

    Public Sub New()

        ' DoubleBuffered is protected, so only a subclass can set it; it stops flicker while row
        ' numbers repaint.
        Me.DoubleBuffered = True
    End Sub

    ''' <summary>
    ''' Tab and Enter can reach the grid through either key path, so both ask Extended first; True
    ''' suppresses the default move.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean

        If Extended(keyData) Then
            Return True
        Else
            Return MyBase.ProcessDialogKey(keyData)
        End If
    End Function

    Protected Overrides Function ProcessDataGridViewKey(ByVal e As KeyEventArgs) As Boolean

        If Extended(e.KeyData) Then
            Return True
        Else
            Return MyBase.ProcessDataGridViewKey(e)
        End If
    End Function

    ''' <summary>
    ''' <para>
    ''' Raises <see cref="TableGrid.Extending"/> when the key leaves the end of the table; returns True when the key
    ''' was handled so.
    ''' </para>
    ''' </summary>
    Private Function Extended(ByVal Key As Keys) As Boolean

        ' No current cell or no rows
        If (Me.CurrentCell Is Nothing) OrElse (Me.RowCount = 0) Then Return False

        ' Is the current row the last one
        Dim AtLast As Boolean = (Me.CurrentCell.RowIndex >= (Me.RowCount - 1))

        Dim Across As Boolean
        ' KeyData includes modifiers, so Shift+Tab or Ctrl+Enter never match and keep the default
        ' behaviour.
        Select Case Key
            Case Keys.Tab
                ' Tab leaves the table only from the last column of the last row.
                If Not AtLast OrElse (Me.CurrentCell.ColumnIndex < (Me.ColumnCount - 1)) Then Return False
                Across = True
            Case Keys.Enter
                If Not AtLast Then Return False
                Across = False
            Case Else
                Return False
        End Select

        ' Commit a pending edit first
        If Me.IsCurrentCellInEditMode Then EndEdit()

        ' The edit is committed first, so handlers see the final cell value.
        RaiseEvent Extending(Across)

        Return True

    End Function

    ''' <summary>
    ''' <para>
    ''' Draws the row number, right aligned, in the row header.
    ''' </para>
    ''' </summary>
    Protected Overrides Sub OnRowPostPaint(ByVal e As DataGridViewRowPostPaintEventArgs)

        MyBase.OnRowPostPaint(e)

        ' The row header font, or the grid's font when none is set
        Dim Head As Font = If(Me.RowHeadersDefaultCellStyle.Font, Me.Font)
        ' Keeps 6 pixels clear at the right edge; the width never drops below 1.
        Dim Area As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, Math.Max(1, Me.RowHeadersWidth - 6), e.RowBounds.Height)
        ' RowIndex is zero-based, so row 0 shows as 1; NoPrefix keeps an ampersand from being read
        ' as a mnemonic.
        TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString(), Head, Area, SystemColors.GrayText, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
    End Sub

End Class
