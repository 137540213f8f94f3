Partial Public Class VideoEditView

    ' The surface's selection changed
    Public Event SelectionChanged()

    ' The surface asks for its menu, at the point the ask came from
    Public Event MenuAsked(ByVal At As Point)

End Class
