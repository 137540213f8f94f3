''' <summary>
''' Keeps a pane's width snapped to a whole number of its viewer's columns. Snapping
''' uses the nearest column count that lies within the pane's least and most widths,
''' and never fewer than one column. The pane is snapped again whenever its viewer
''' switches to another view that has columns.
''' </summary>
Public NotInheritable Class PaneColumns
    Private Sub New()
    End Sub
    ''' <summary>Connects the panel's snapping to the viewer's columns. When the viewer switches
    ''' to another view, the panel is snapped again if that view has a column width.</summary>
    ''' <param name="Panel">The panel whose width snaps.</param>
    ''' <param name="Viewer">The viewer whose columns decide the width.</param>
    Public Shared Sub Attach(Panel As FenreVel.SlidePanel, Viewer As FileViewer)
        ' The panel asks this function for every snapped width, so snapping always follows the
        ' viewer's current column width.
        Panel.Snap = Function(Wide, Least, Most) Fitted(Panel, Viewer, Wide, Least, Most)
        ' Captured by the handler below, so a ViewChanged that leaves the view as it was does
        ' not resnap.
        Dim PrevView = Viewer.ViewMode
        AddHandler Viewer.ViewChanged, Sub(sender, e)
                                           If Viewer.ViewMode = PrevView Then Return
                                           PrevView = Viewer.ViewMode
                                           ' A view without columns is skipped, because Fitted
                                           ' would give back the width unchanged.
                                           If Viewer.ColumnWidth > 0 Then Panel.Resnap()
                                       End Sub
    End Sub
    ''' <summary>The panel's width whereat it holds the nearest whole number of columns to the
    ''' given width. The column count stays within what fits between the Least and Most
    ''' widths, and is at least one.</summary>
    ''' <returns>The width, in pixels, whereat the columns fit snug.</returns>
    Public Shared Function Fitted(Panel As FenreVel.SlidePanel, Viewer As FileViewer, Wide As Integer, Least As Integer, Most As Integer) As Integer
        ' Has no Columns, then Wide already is Snug.
        Dim Width = Viewer.ColumnWidth
        If Width <= 0 Then Return Wide

        ' Decide the Quotient by rights, and then keep it between the two barriers and give that much Columns.
        Dim Others = NotTiles(Panel, Viewer)
        ' Rounds to the nearest count, a half going up: with Others 30 and Width 100, a Wide
        ' of 280 gives 2.5, so 3 columns.
        Dim Nearest = CInt(Math.Round((Wide - Others) / Width, MidpointRounding.AwayFromZero))
        ' Rounds up, so the fewest columns that still reach Least.
        Dim Beneath = CInt(Math.Ceiling((Least - Others) / Width))
        ' Rounds down, so the most columns that stay within Most.
        Dim Beyond = CInt(Math.Floor((Most - Others) / Width))
        ' Beyond caps first and Beneath wins over it, so when Least and Most leave no whole
        ' count between them the width may pass Most. With Wide 285, Least 200 and Most 500,
        ' the counts 3, 2 and 4 give 330.
        Return Others + Math.Max(1, Math.Max(Beneath, Math.Min(Nearest, Beyond))) * Width
    End Function

    ''' <summary>The width that the panel and the viewer take up beyond their columns: the
    ''' borders and padding of both, plus a fixed 12 pixels.</summary>
    ''' <returns>The total width, in pixels, that isn't taken by columns.</returns>
    Public Shared Function NotTiles(Panel As FenreVel.SlidePanel, Viewer As FileViewer) As Integer
        ' Each Width less its ClientSize.Width is that control's border.
        Return (Panel.Width - Panel.ClientSize.Width) + Panel.Padding.Horizontal +
               (Viewer.Width - Viewer.ClientSize.Width) + Viewer.Padding.Horizontal + 12
    End Function
End Class
