<System.ComponentModel.DesignerCategory("Code")>
Partial Class DocumentSurface

    ''' <summary>
    ''' The designer half declares no members, so construction only sets this colour.
    ''' </summary>
    Public Sub New()
        ' Paint the host white so that, before a document arrives, the
        ' control reads as an empty sheet of paper.
        Me.BackColor = Color.White
    End Sub

End Class
