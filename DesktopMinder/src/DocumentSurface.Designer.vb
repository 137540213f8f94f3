Partial Class DocumentSurface
    Inherits UserControl

End Class
