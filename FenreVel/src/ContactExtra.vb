''' <summary>A vCard property the contact keeps without reading it (X-... and the like), written back as it came.</summary>
Public Class ContactExtra
    Public Property Name As String = ""
    ''' <summary>The parameters as written after the name, without the leading ";" ("TYPE=home").</summary>
    Public Property Parameters As String = ""
    Public Property Value As String = ""
End Class
