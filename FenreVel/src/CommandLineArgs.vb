''' <summary>
''' The program's own command line: its switches (/name, -name, /name:value) and the first plain
''' argument, the file or folder it was asked to open. An argument naming a file or folder that
''' is there is never taken for a switch, so a path that starts with a slash stays a path.
''' </summary>
Public NotInheritable Class CommandLineArgs

    Private ReadOnly Switches As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The first argument that is not a switch; "" when there is none.</summary>
    Public ReadOnly Property InputFile As String = ""

    Public Sub New()
        For Each Arg As String In Environment.GetCommandLineArgs().Skip(1)
            If String.IsNullOrWhiteSpace(Arg) Then Continue For
            Dim IsPath As Boolean = IO.File.Exists(Arg) OrElse IO.Directory.Exists(Arg)
            If Not IsPath AndAlso Arg.Length > 1 AndAlso (Arg.StartsWith("/") OrElse Arg.StartsWith("-")) Then
                Dim Body As String = Arg.TrimStart("/"c, "-"c)
                Dim Mark As Integer = Body.IndexOfAny({":"c, "="c})
                If Mark > 0 Then Switches(Body.Substring(0, Mark)) = Body.Substring(Mark + 1) Else Switches(Body) = ""
            ElseIf _InputFile = "" Then
                _InputFile = Arg
            End If
        Next
    End Sub

    ''' <summary>Whether the switch was given, in any case, with or without a value.</summary>
    Public Function Has(Name As String) As Boolean
        Return Switches.ContainsKey(If(Name, "").TrimStart("/"c, "-"c))
    End Function

End Class
