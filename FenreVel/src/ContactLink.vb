''' <summary>A link from a contact to another in the same book (vCard RELATED): Value is the other's uid, the first kind the relation, Name the other's name when the link was written.</summary>
Public Class ContactLink
    Inherits ContactField

    Public Property Name As String = ""

    Public Sub New()
    End Sub

    Public Sub New(NewValue As String, Optional NewKinds As IEnumerable(Of String) = Nothing)
        MyBase.New(NewValue, NewKinds)
    End Sub
End Class
