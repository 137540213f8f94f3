''' <summary>
''' Immutable pair of name and address template that the new-search-engine dialog returns when
''' Create is pressed, with Nothing stored as an empty string for either value.
''' </summary>
Public NotInheritable Class SearchEngineDraft

    Private ReadOnly _Name As String
    Private ReadOnly _Template As String


    Public Sub New(Name As String, Template As String)
        _Name = If(Name, "")
        _Template = If(Template, "")
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Template As String
        Get
            Return _Template
        End Get
    End Property
End Class
