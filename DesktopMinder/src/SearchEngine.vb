''' <summary>
''' Immutable record of a search engine: a display name, a pathname and an address template, with
''' Nothing stored as an empty string for each. CanSearch asks SearchRules whether the template
''' holds the search placeholder, and ToString returns the name so lists show it.
''' </summary>
Public NotInheritable Class SearchEngine
    Private ReadOnly _Name As String
    Private ReadOnly _Pathname As String
    Private ReadOnly _Template As String


    Public Sub New(Name As String, Pathname As String, Template As String)
        _Name = If(Name, "")
        _Pathname = If(Pathname, "")
        _Template = If(Template, "")
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Pathname As String
        Get
            Return _Pathname
        End Get
    End Property

    Public ReadOnly Property Template As String
        Get
            Return _Template
        End Get
    End Property

    Public ReadOnly Property CanSearch As Boolean
        Get
            Return SearchRules.HasPlaceholder(_Template)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _Name
    End Function
End Class
