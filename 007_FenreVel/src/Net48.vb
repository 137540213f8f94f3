''' <summary>
''' What net48 and Mono lack of the newer .NET the code was written for, done the net48 way.
''' </summary>
Public Module Net48

    ''' <summary>
    ''' The one command line that stands for separate arguments, as ProcessStartInfo.ArgumentList
    ''' gives them on newer .NET: each argument in double quotes, a quote in it escaped, and the
    ''' backslashes before a quote doubled, so Windows and Mono both read it back the same.
    ''' </summary>
    Public Function ArgumentLine(Arguments As IEnumerable(Of String)) As String
        Dim Line As New System.Text.StringBuilder
        For Each Argument As String In If(Arguments, Array.Empty(Of String)())
            If Line.Length > 0 Then Line.Append(" "c)
            Line.Append(""""c)
            Dim Slashes As Integer = 0
            For Each C As Char In If(Argument, "")
                If C = "\"c Then
                    Slashes += 1
                    Continue For
                End If
                ' Backslashes count only before a quote: there they are doubled and the quote escaped.
                If C = """"c Then Line.Append("\"c, Slashes * 2 + 1) Else Line.Append("\"c, Slashes)
                Slashes = 0
                Line.Append(C)
            Next
            ' The closing quote follows, so trailing backslashes are doubled too.
            Line.Append("\"c, Slashes * 2).Append(""""c)
        Next
        Return Line.ToString()
    End Function

End Module
