' An owner-drawn ListBox that paints selected rows in configurable colours and sizes rows to the
' font. OnDrawItem fills each row's background, draws the item's text and adds a focus rectangle.
' UpdateItemHeight re-measures row height whenever the font changes.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Public Class BetterListbox
    Inherits ListBox

    ''' <summary>
    ''' These start values match the DefaultValue attributes, so the designer does not write them
    ''' out.
    ''' </summary>
    Private _SelectedBackColor As Color = Color.FromArgb(15, 106, 128)
    Private _SelectedForeColor As Color = Color.White

    <Category("Appearance")> <DefaultValue(GetType(Color), "15, 106, 128")> Public Property SelectedBackColor() As Color
        Get
            Return _SelectedBackColor
        End Get
        Set(value As Color)
            _SelectedBackColor = value
            ' Invalidate followed by Update repaints at once rather than on the next idle paint.
            Invalidate()
            Update()
        End Set
    End Property

    <Category("Appearance")> <DefaultValue(GetType(Color), "White")> Public Property SelectedForeColor() As Color
        Get
            Return _SelectedForeColor
        End Get
        Set(value As Color)
            _SelectedForeColor = value
            Invalidate()
            Update()
        End Set
    End Property

    Public Sub New()
        BorderStyle = BorderStyle.Fixed3D
        DrawMode = DrawMode.OwnerDrawFixed
        ' The handle does not normally exist in the constructor yet, so this usually returns early
        ' and the height is set on a later font change.
        UpdateItemHeight()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        UpdateItemHeight()
    End Sub

    Private Sub UpdateItemHeight()
        Try
            If Not IsHandleCreated Then Exit Sub
            Using g As Graphics = CreateGraphics()
                ' "Wy" spans an ascender and a descender, so rows fit the tallest glyphs. Any
                ' failure is swallowed and the old height is kept.
                ItemHeight = CInt(g.MeasureString("Wy", Font).Height)
            End Using
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        ' Drawing can be asked for index -1, such as when the list is empty.
        If e.Index < 0 OrElse e.Index >= Items.Count Then Exit Sub

        Dim sel As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Using bg As New SolidBrush(If(sel, _SelectedBackColor, BackColor))
            e.Graphics.FillRectangle(bg, e.Bounds)
        End Using

        Using fg As New SolidBrush(If(sel, _SelectedForeColor, ForeColor))
            ' The text is inset 2 pixels right and 1 down from the row's corner.
            e.Graphics.DrawString(Items(e.Index).ToString(), Font, fg, e.Bounds.X + 2, e.Bounds.Y + 1)
        End Using

        If (e.State And DrawItemState.Focus) = DrawItemState.Focus Then
            ControlPaint.DrawFocusRectangle(e.Graphics, e.Bounds)
        End If
    End Sub

End Class
