Imports System.IO
Imports System.Text.RegularExpressions
Imports FenreVel

''' <summary>
''' A film kept as chapters: several video files in one folder named alike but for a number at
''' the end, such as "Journey 1.mp4", "Journey 2.mp4".
''' </summary>
Public NotInheritable Class Chapters
    Private Shared ReadOnly Numbered As New Regex("^(.*?)[\s._-]*(?:part|chapter|ch|pt)?[\s._-]*\d+$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Sub New()
    End Sub

    ''' <summary>True when the folder holds two or more chapters of one film; of the film named
    ''' Film, or of any film when Film is "". A missing or unreadable folder holds none.</summary>
    Public Shared Function HasChapters(ByVal Folder As String, ByVal Film As String) As Boolean
        Try
            If String.IsNullOrEmpty(Folder) OrElse Not Directory.Exists(Folder) Then Return False
            Dim Counted As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each One In Directory.EnumerateFiles(Folder)
                If FileKinds.KindOf(One, False) <> FileKind.Videos Then Continue For
                Dim Found = Numbered.Match(Path.GetFileNameWithoutExtension(One))
                If Not Found.Success OrElse Found.Groups(1).Value.Trim() = "" Then Continue For
                Dim Stem As String = Found.Groups(1).Value.Trim()
                If Film <> "" AndAlso Not String.Equals(Stem, Film, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim Seen As Integer = 0
                Counted.TryGetValue(Stem, Seen)
                If Seen + 1 >= 2 Then Return True
                Counted(Stem) = Seen + 1
            Next
        Catch Ex As Exception
        End Try
        Return False
    End Function
End Class
