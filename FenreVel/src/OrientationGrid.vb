Imports System.ComponentModel

''' <summary>
''' A three by three grid of places, one of them chosen: where something goes in a box, one of the
''' nine <see cref="Orientations"/>. Clicking a cell, or an arrow key, chooses it.
''' </summary>
<DesignerCategory("Code"), DefaultEvent("OrientationChanged")>
Public Class OrientationGrid : Inherits Control

    ''' <summary>
    ''' The chosen place, which the code reads as Row * 3 + Column; it starts at Center, matching
    ''' the DefaultValue on Orientation.
    ''' </summary>
    Private Chosen As Orientations = Orientations.Center

    Public Event OrientationChanged(sender As Object, e As EventArgs)

    Public Sub New()
        ' Selectable lets the grid take focus, so the arrow keys reach it. ResizeRedraw repaints
        ' the cells whenever a resize changes their size, and double buffering with all painting
        ' in WM_PAINT keeps the redraw from flickering.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.Selectable, True)
        Size = New Size(90, 90)
    End Sub

    <Category("Behavior"), DefaultValue(GetType(Orientations), "Center")>
    Public Property Orientation As Orientations
        Get
            Return Chosen
        End Get
        Set(Value As Orientations)
            ' A value outside the nine is taken as the middle.
            If Value < Orientations.TopLeft OrElse Value > Orientations.BottomRight Then Value = Orientations.Center
            ' Setting the current value again neither repaints nor raises OrientationChanged.
            If Value = Chosen Then Return
            Chosen = Value
            Invalidate()
            RaiseEvent OrientationChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>The cell of the place in row Row and column Column, each 0 to 2.</summary>
    Private Function Cell(Row As Integer, Column As Integer) As Rectangle
        ' Integer division can leave up to two pixels unused at the right and bottom; a 92 by 91
        ' area gives 30 by 30 cells.
        Dim Wide As Integer = ClientSize.Width \ 3, High As Integer = ClientSize.Height \ 3
        Return New Rectangle(Column * Wide, Row * High, Wide, High)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(BackColor)
        For Place As Integer = 0 To 8
            ' Place runs row by row, so place 5 is row 1, column 2, the same numbering the mouse
            ' and key handlers build.
            Dim Box As Rectangle = Cell(Place \ 3, Place Mod 3)
            ' Shrinking by 3 on each side leaves a gap between neighbouring cells.
            Box.Inflate(-3, -3)
            Dim Face As Color = If(Place = Chosen, SystemColors.Highlight, SystemColors.ControlLight)
            Using Fill As New SolidBrush(Face)
                e.Graphics.FillRectangle(Fill, Box)
            End Using
            e.Graphics.DrawRectangle(SystemPens.ControlDark, Box)
        Next
        If Focused Then ControlPaint.DrawFocusRectangle(e.Graphics, ClientRectangle)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        ' Focus is taken before these checks, so a click with any button focuses the grid. Below 3
        ' pixels a cell would be zero wide.
        If e.Button <> MouseButtons.Left OrElse ClientSize.Width < 3 OrElse ClientSize.Height < 3 Then Return
        ' The point is scaled by 3 and divided by the width: X = 65 in a 90-wide grid gives 195 \
        ' 90 = 2. The clamps keep points on or past the edges in 0 to 2.
        Dim Column As Integer = Math.Min(2, Math.Max(0, e.X * 3 \ ClientSize.Width))
        Dim Row As Integer = Math.Min(2, Math.Max(0, e.Y * 3 \ ClientSize.Height))
        Orientation = CType(Row * 3 + Column, Orientations)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            ' Without this the arrow keys would move focus to another control instead of reaching
            ' OnKeyDown.
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down : Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Moves stop at the edge rather than wrapping, so Left from column 0 stays in column 0.
        Dim Row As Integer = Chosen \ 3, Column As Integer = Chosen Mod 3
        Select Case e.KeyCode
            Case Keys.Left : Column = Math.Max(0, Column - 1)
            Case Keys.Right : Column = Math.Min(2, Column + 1)
            Case Keys.Up : Row = Math.Max(0, Row - 1)
            Case Keys.Down : Row = Math.Min(2, Row + 1)
            Case Else : Return
        End Select
        ' Only the four arrows are marked handled; any other key returned above, untouched.
        e.Handled = True
        Orientation = CType(Row * 3 + Column, Orientations)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        ' The repaint draws or clears the focus rectangle in OnPaint.
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub
End Class
