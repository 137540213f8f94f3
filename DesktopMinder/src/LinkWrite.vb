''' <summary>
''' A link to be written: its name, what it points at, and its length in seconds.
''' </summary>
Public NotInheritable Class LinkWrite
    Public ReadOnly Property Name As String
    Public ReadOnly Property Target As String
    Public ReadOnly Property LengthSeconds As String

    ''' <summary>
    ''' Values are kept as given; LengthSeconds is a String and is never parsed or checked here.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Target As String, ByVal LengthSeconds As String)
        Me.Name = Name
        Me.Target = Target
        Me.LengthSeconds = LengthSeconds
    End Sub
End Class
