''' <summary>
''' Result holder with three integer counters and a text reason, no logic.
''' </summary>
Public NotInheritable Class PasswordImport
    Public Property Added As Integer
    Public Property Already As Integer
    Public Property Unusable As Integer
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public Property Why As String = ""
End Class
