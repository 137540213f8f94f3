Imports System.IO

''' <summary>
''' Small helpers for names and paths of files and folders.
''' </summary>
Public NotInheritable Class SuperFiles
    Private Sub New()
    End Sub

    ''' <summary>The file's name without its extension: "Notes" for Notes.lnk.</summary>
    Public Shared Function BaseName(ByVal File As FileSystemInfo) As String
        Return Path.GetFileNameWithoutExtension(File.Name)
    End Function

    ''' <summary>
    ''' The entry's path below StartFolder, with no leading separator: "Sub\Notes.txt" for
    ''' C:\Start\Sub\Notes.txt under C:\Start. An entry outside the folder keeps its full path.
    ''' </summary>
    Public Shared Function RelativePath(ByVal Entry As FileSystemInfo, ByVal StartFolder As String) As String
        Dim Root As String = Path.GetFullPath(StartFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Entry.FullName.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then Return Entry.FullName.Substring(Root.Length)
        Return Entry.FullName
    End Function
End Class
