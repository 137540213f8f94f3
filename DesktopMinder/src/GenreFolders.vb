Public NotInheritable Class GenreFolders

    'Turn a selection of tracks into a real folder of real `.lnk` shortcuts back to the library files.
    Private Sub New()
    End Sub

    'Top-level folder holding every genre folder. Lives in %TEMP% because it's derived view-state the
    'program re-builds from the library rather than something the user keeps.
    Public Shared ReadOnly Property Root As String
        Get
            Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Desktop Minder", "Genres")
        End Get
    End Property

    ' Create (rebuilding from scratch) a folder for `Genre` containing a numbered shortcut to each of
    ' `Paths`, and return that folder's path. Returns "" on any failure (e.g. no permission at Root).
    Public Shared Function Written(ByVal Genre As String, ByVal Paths As IEnumerable(Of String)) As String
        Try
            Dim dir As String = System.IO.Path.Combine(Root, Cleaned(Genre))
            ' Rebuild from scratch so shortcuts left from an earlier, longer selection never
            ' linger.
            If System.IO.Directory.Exists(dir) Then System.IO.Directory.Delete(dir, True)
            System.IO.Directory.CreateDirectory(dir)

            Dim list As List(Of String) = System.Linq.Enumerable.ToList(If(Paths, System.Linq.Enumerable.Empty(Of String)()))
            ' Numbers are padded to the count's digit width. For example, 120 tracks give width 3
            ' and names like "007 Title.lnk", so the folder sorts in selection order.
            Dim width As Integer = Math.Max(1, list.Count.ToString().Length)
            Dim pairs As New List(Of KeyValuePair(Of String, String))
            Dim n As Integer = 0
            For Each file As String In list
                n += 1
                Dim title As String = System.IO.Path.GetFileNameWithoutExtension(file)
                ' The number prefix keeps names distinct even when two tracks share a title.
                Dim linkName As String = n.ToString().PadLeft(width, "0"c) & " " & title & ".lnk"
                pairs.Add(New KeyValuePair(Of String, String)(System.IO.Path.Combine(dir, linkName), file))
            Next
            Shortcuts.Create(pairs)
            Return dir
        Catch
            Return ""
        End Try
    End Function

    'Turn a genre label into a legal, readable folder name.
    Private Shared Function Cleaned(ByVal Genre As String) As String
        ' ": " is replaced before ":" so that "Rock: Indie" becomes "Rock - Indie" without a
        ' doubled space.
        Dim s As String = (If(Genre, "")).Replace(": ", " - ").Replace(":", " - ").Trim()
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In s
            sb.Append(If(System.IO.Path.GetInvalidFileNameChars().Contains(ch), "-"c, ch))
        Next
        Dim result As String = sb.ToString().Trim()
        ' A blank label falls back to "Genre". An empty name would make dir equal Root, and the
        ' delete above would then remove every genre folder.
        Return If(result = "", "Genre", result)
    End Function

End Class
