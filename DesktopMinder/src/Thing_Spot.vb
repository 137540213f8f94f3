''' <summary>
''' A place on a page's face, where a load handed over is dropped into that page.
''' </summary>
Friend NotInheritable Class Thing_Spot
    Inherits Thing_Base

    Private ReadOnly Page As Document_Html
    Public ReadOnly Screen As Point

    Public Sub New(OnPage As Document_Html, At As Point)
        Page = OnPage
        Screen = At
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            Return "This place on the page"
        End Get
    End Property

    Public Overrides ReadOnly Property Within As Thing_Base
        Get
            Return Page
        End Get
    End Property

    Public Overrides Function Takes(Load As Handover, Held As Keys) As Landing
        ' Whether a spot accepts a load is decided entirely by the page.
        Return Page.Accepts(Load, Held)
    End Function

    Public Overrides Sub Take(Load As Handover, Held As Keys, Context As MenuContext)
        ' Takes is asked again at drop time because the keys held may have changed since. A
        ' refused load is ignored here without a message.
        If Takes(Load, Held).Allowed Then Page.PutPictures(Load, Screen, False)
    End Sub

End Class
