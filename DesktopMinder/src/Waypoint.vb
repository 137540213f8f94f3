''' <summary>
''' Immutable record pairing three text values with an asynchronous Boolean-returning action, all
''' set once in the constructor.
''' </summary>
Public NotInheritable Class Waypoint

    Public ReadOnly Property Label As String
    Public ReadOnly Property Where As String
    Public ReadOnly Property Face As String

    Public ReadOnly Property Go As Func(Of Task(Of Boolean))

    Public Sub New(
        ByVal NewLabel As String,
        ByVal NewWhere As String,
        ByVal NewFace As String,
        ByVal NewGo As Func(Of Task(Of Boolean)))

        ' Null strings become empty strings, so the three text properties are never Nothing.
        _Label = If(NewLabel, "")
        _Where = If(NewWhere, "")
        _Face = If(NewFace, "")
        ' Unlike the strings, Go is stored as given and may be Nothing.
        _Go = NewGo

    End Sub

End Class
