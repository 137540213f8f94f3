Option Strict On

''' <summary>
''' One row of what a clip or a layer says of itself: the group it stands under, its name, its
''' value as shown, and the function that takes a typed value and sets it. A row with no
''' function is only shown.
''' </summary>
Public NotInheritable Class PropertyEntry

    Public Sub New(NewGroup As String, NewLabel As String, NewValue As String, NewKind As PropertyKind,
                   NewCommit As Func(Of String, String))
        Group = If(NewGroup, "")
        Label = If(NewLabel, "")
        Value = If(NewValue, "")
        Kind = NewKind
        Commit = NewCommit
    End Sub

    Public ReadOnly Property Group As String

    Public ReadOnly Property Label As String

    Public ReadOnly Property Value As String

    Public ReadOnly Property Kind As PropertyKind

    ''' <summary>
    ''' Takes the typed value and gives "" when it was taken, else the message to show.
    ''' </summary>
    Public ReadOnly Property Commit As Func(Of String, String)

End Class
