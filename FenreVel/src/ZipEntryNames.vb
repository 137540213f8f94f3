Imports System.IO

Public NotInheritable Class ZipEntryNames
    Private Sub New()
    End Sub

    ''' <summary>
    ''' What is wrong with an archive entry's name, in words the caller can show,
    ''' or an empty string if it's safe to extract.
    ''' </summary>
    Public Shared Function Unsafe(EntryPath As String) As String
        ' Callers refuse any entry for which this returns non-empty text.
        If String.IsNullOrEmpty(EntryPath) Then Return "an empty name"
        ' Longer than a real path should be.
        If EntryPath.Length > 240 Then Return "a name that is far too long"
        ' This refuses drive letters such as "C:" and stream names such as "a.txt:s".
        If EntryPath.IndexOf(":"c) >= 0 Then Return "a colon in " + EntryPath
        ' Backslashes are refused outright rather than treated as separators, so '/' is the only
        ' separator allowed.
        If EntryPath.IndexOf("\"c) >= 0 Then Return "a backslash in " + EntryPath
        ' An absolute path in the entry.
        If EntryPath.StartsWith("/", StringComparison.Ordinal) Then Return "a leading slash in " + EntryPath
        ' Any character no file name may have, except the slash that separates parts.
        If EntryPath.IndexOfAny(Path.GetInvalidFileNameChars().Where(Function(C) C <> "/"c).ToArray()) >= 0 _
            Then Return "a character no file name has in " + EntryPath
        ' Each part must be non-empty, not '.' or '..', and not end in a point or
        ' a space, which Windows would drop.
        For Each Part In EntryPath.Split("/"c)
            ' A trailing slash, as directory entries have, gives an empty last part and is
            ' refused.
            If Part = "" Then Return "an empty part in " + EntryPath
            ' A ".." part would climb out of the folder being extracted into.
            If Part = "." OrElse Part = ".." Then Return "a '" + Part + "' part in " + EntryPath
            If Part.EndsWith(".", StringComparison.Ordinal) OrElse Part.EndsWith(" ", StringComparison.Ordinal) _
                Then Return "a name Windows would change in " + EntryPath
        Next
        Return ""
    End Function
End Class
