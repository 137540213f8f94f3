''' <summary>
''' Holds a file's SHA-256 with the length and last-write time, in UTC ticks, that it was computed
''' against, so the hash can be reused while both still match; Sha256 starts empty rather than
''' Nothing.
''' </summary>
Public NotInheritable Class SeenHash
    Public Sub New()
        Sha256 = ""
    End Sub

    Public Property Size As Long
        Get
            Return _Size
        End Get
        Set(value As Long)
            _Size = value
        End Set
    End Property
    Dim _Size As Long

    Public Property Ticks As Long
        Get
            Return _Ticks
        End Get
        Set(value As Long)
            _Ticks = value
        End Set
    End Property
    Dim _Ticks As Long

    Public Property Sha256 As String
        Get
            Return _Sha256
        End Get
        Set(value As String)
            _Sha256 = value
        End Set
    End Property
    Dim _Sha256 As String

End Class
