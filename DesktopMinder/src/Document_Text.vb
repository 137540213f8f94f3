''' <summary>A document of text.</summary>
Public MustInherit Class Document_Text
    Inherits Document_Base

    '''<summary>The view mode of a text document is called Read.</summary>
    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        ' Only the View caption changes; other modes keep the base captions.
        If Mode = DocumentMode.View Then Return "Read"
        Return MyBase.VerbCaption(Mode)
    End Function
End Class
