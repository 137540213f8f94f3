''' <summary>
''' A menu strip for the narrow panes: items that do not fit across flow onto another row, and the
''' strip grows to hold its rows, so nothing hides in an overflow.
''' </summary>
Public Class WrappingMenuStrip
    Inherits MenuStrip

    Public Sub New()
        LayoutStyle = ToolStripLayoutStyle.Flow
        CanOverflow = False
        AutoSize = True
    End Sub
End Class
