''' <summary>
''' The program's command line: its switches (/name, -name or --name, in any case) and the file or
''' folder it was given to open, the first argument that is not a switch.
''' </summary>
Public Class CommandLineArgs

    ''' <summary>The arguments after the program's own name.</summary>
    Private ReadOnly Given As String() = Environment.GetCommandLineArgs().Skip(1).ToArray()

    ''' <summary>Whether the switch Name was given: "/shell", "-shell" and "--Shell" all give Has("shell").</summary>
    Public Function Has(Name As String) As Boolean
        Return Given.Any(Function(One) IsSwitch(One) AndAlso One.TrimStart("/"c, "-"c).Equals(Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The first argument that is not a switch, or "" when there is none.</summary>
    Public ReadOnly Property InputFile As String
        Get
            Return If(Given.FirstOrDefault(Function(One) Not IsSwitch(One)), "")
        End Get
    End Property

    ''' <summary>
    ''' A switch starts with - or /; a path such as /home/ann/Mail, which holds a second separator,
    ''' is a file, not a switch.
    ''' </summary>
    Private Shared Function IsSwitch(One As String) As Boolean
        If One.StartsWith("-", StringComparison.Ordinal) Then Return True
        Return One.StartsWith("/", StringComparison.Ordinal) AndAlso One.IndexOfAny({"/"c, "\"c}, 1) < 0
    End Function

End Class
