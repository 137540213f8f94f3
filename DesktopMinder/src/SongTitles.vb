Imports System.IO
Imports FenreVel

Public NotInheritable Class SongTitles

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The title from the file's tags, or else the tidied file name.
    ''' </summary>
    Public Shared Function Of_(FullPath As String) As String
        ' This is worked out before the Try, so a failure here is not caught by this function.
        Dim FileName = PlaylistBox.Tidied(FullPath)
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return FileName
            If Not File.Exists(FullPath) Then Return FileName
            Dim Value = AudioFacts.Of_(FullPath).Title
            If String.IsNullOrWhiteSpace(Value) Then Return FileName
            Return Value.Trim()
        Catch
            Return FileName
        End Try
    End Function

    ''' <summary>
    ''' The genre from the file's tags, or empty.
    ''' </summary>
    Public Shared Function GenreOf(FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            If Not File.Exists(FullPath) Then Return ""
            ' This gives an empty string, never Nothing, when the tag is missing or reading fails.
            Return If(AudioFacts.Of_(FullPath).Genre, "").Trim()
        Catch
            Return ""
        End Try
    End Function
End Class
