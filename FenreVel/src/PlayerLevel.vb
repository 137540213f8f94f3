''' <summary>
''' Holds one process-wide volume level and mute flag in shared fields, and raises Changed only when
''' a setter actually alters a stored value.
''' </summary>
Public NotInheritable Class PlayerLevel

    Private Shared _Volume As Integer = 80
    Private Shared _Muted As Boolean = False

    ''' <summary>
    ''' The private constructor stops instances from being created, so all use goes through the
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Raised when the level settings change
    ''' </summary>
    Public Shared Event Changed()

    ''' <summary>
    ''' Volume
    ''' </summary>
    Public Shared Property Volume As Integer
        Get
            Return _Volume
        End Get
        Set(value As Integer)
            Dim Clamped As Integer = Math.Max(0, Math.Min(100, value))
            ' Comparing after clamping means setting 150 while the volume is already 100 raises no
            ' event.
            If Clamped = _Volume Then Return
            _Volume = Clamped
            RaiseEvent Changed()
        End Set
    End Property

    ''' <summary>
    ''' Muted flag
    ''' </summary>
    Public Shared Property Muted As Boolean
        Get
            Return _Muted
        End Get
        Set(value As Boolean)
            If value = _Muted Then Return
            _Muted = value
            RaiseEvent Changed()
        End Set
    End Property

End Class
