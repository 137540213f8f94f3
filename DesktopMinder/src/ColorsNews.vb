' Holds a shared event for announcing a changed colours file, plus a path comparison that matches
' colours file names.
Imports System.Drawing.Drawing2D
Imports System.IO

Friend NotInheritable Class ColorsNews
    Public Shared Event Changed(ByVal ColorsFile As String, ByVal Source As Object)

    ''' <summary>
    ''' A Nothing or empty path is dropped without raising Changed.
    ''' </summary>
    Friend Shared Sub Announce(ByVal ColorsFile As String, ByVal Source As Object)
        If String.IsNullOrEmpty(ColorsFile) Then
        Else
            RaiseEvent Changed(ColorsFile, Source)
        End If
    End Sub

    ''' <summary>
    ''' Compares full paths ignoring case. If either argument is empty it returns False, even when
    ''' both are; if GetFullPath rejects a path, it compares the raw strings instead.
    ''' </summary>
    Friend Shared Function Same(ByVal One As String, ByVal Other As String) As Boolean
        If String.IsNullOrEmpty(One) OrElse String.IsNullOrEmpty(Other) Then
            Return False
        End If
        Try
            Return String.Equals(Path.GetFullPath(One), Path.GetFullPath(Other), StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception

            Return String.Equals(One, Other, StringComparison.OrdinalIgnoreCase)
        End Try
    End Function

End Class
