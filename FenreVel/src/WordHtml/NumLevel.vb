' Holds one numbering level's settings, defaulting to a decimal "%1." list starting at 1; IsBullet
' is true only for the bullet format.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Namespace WordHtml
Friend NotInheritable Class NumLevel
    Public Format As String = "decimal"
    Public Text As String = "%1."
    Public Start As Integer = 1
    Public Restart As Integer = -1
    Public ReadOnly Property IsBullet As Boolean
        Get
            Return Format = "bullet"
        End Get
    End Property
End Class
End Namespace
