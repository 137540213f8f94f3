''' <summary>
''' The version and build time of this library, FenreVel, for About boxes.
''' </summary>
Public NotInheritable Class LibVersion
    Private Sub New()
    End Sub

    ''' <summary>The library's version as year.month.day, the way its builds are numbered:
    ''' 2024.05.03 for version 2024.5.3.</summary>
    Public Shared Function GetLibraryVersion() As String
        Dim Version As Version = GetType(LibVersion).Assembly.GetName().Version
        Return Version.Major & "." & Version.Minor.ToString("00") & "." & Math.Max(0, Version.Build).ToString("00")
    End Function

    ''' <summary>The last write time of the library's file, or Nothing when it cannot be read.</summary>
    Public Shared Function LibraryBuilt() As DateTime
        Try
            Dim Library As String = GetType(LibVersion).Assembly.Location
            If Library = "" OrElse Not IO.File.Exists(Library) Then Return Nothing
            Return IO.File.GetLastWriteTime(Library)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
