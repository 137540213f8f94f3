' Contract for objects exposing a title and a read-only list of property entries.
Option Strict On

Public Interface IHasProperties
    ReadOnly Property PropertiesTitle As String
    Function Properties() As IReadOnlyList(Of PropertyEntry)
End Interface
