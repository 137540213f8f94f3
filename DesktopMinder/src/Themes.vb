''' <summary>
''' A theme: a named piece of CSS laid over a page, either shipped with the program or
''' the person's own.
''' </summary>
Friend NotInheritable Class Theme

    ''' <summary>The name of the theme.</summary>
    Public ReadOnly Name As String

    ''' <summary>The CSS, which lays the style down.</summary>
    Public ReadOnly Css As String

    ''' <summary>Whether this theme ships with the program rather than being the person's own.</summary>
    Public ReadOnly BuiltIn As Boolean

    Public Sub New(NewName As String, NewCss As String, NewBuiltIn As Boolean)
        Name = NewName
        Css = NewCss
        BuiltIn = NewBuiltIn
    End Sub

    ''' <summary>
    ''' A short stamp of this theme's content, which changes when its CSS changes and
    ''' not when it is renamed.
    ''' </summary>
    Public ReadOnly Property Fingerprint As String
        Get
            ' Only the CSS goes in, so renaming keeps the same stamp. It is worked out again
            ' on every read.
            Return Themes.FingerprintOf(Css)
        End Get
    End Property

End Class

''' <summary>
''' The theme a page ends up with: whether one was found, its name, the fingerprint of
''' its content, the CSS itself and any tweaks.
''' </summary>
Friend NotInheritable Class ThemeUse

    Public Found As Boolean
    Public Name As String
    Public Fingerprint As String
    Public Css As String
    Public Tweaks As String

    ''' <summary>
    ''' Every text field starts as "" rather than Nothing, so callers can read them without
    ''' checks. Found starts False until a theme is found.
    ''' </summary>
    Public Sub New()
        Name = ""
        Fingerprint = ""
        Css = ""
        Tweaks = ""
    End Sub

End Class
