''' <summary>
''' Immutable holder for a search's name, address template and InSet number. It stores each value
''' exactly as given: unlike SearchEngine and SearchEngineDraft, it keeps Nothing instead of turning
''' it into an empty string.
''' </summary>
Public NotInheritable Class SearchStarter
    Private ReadOnly _Name As String
    Private ReadOnly _Template As String
    Private ReadOnly _InSet As Integer


    Public Sub New(Name As String, Template As String, InSet As Integer)
        _Name = Name
        _Template = Template
        _InSet = InSet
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

    Public ReadOnly Property InSet As Integer
        Get
            Return _InSet
        End Get
    End Property
End Class
