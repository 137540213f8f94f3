''' <summary>Comparisons between the paths of dragged entries and the folders they are
''' dragged onto.</summary>
Public NotInheritable Class PaneDrag
    Private Sub New()
    End Sub

    ''' <summary>Whether a dragged Entry may not be dropped into the named Folder, because the
    ''' Folder is that same Entry or lies somewhere within it. Should the comparison fail,
    ''' the answer is True, so that nothing is moved.</summary>
    ''' <returns>If and as so.</returns>
    Public Shared Function Swallows(Entry As String, ToFolder As String) As Boolean
        Try
            Dim Member = Settles(Entry)
            Dim Dad = Settles(ToFolder)
            ' The separator is appended so that a sibling sharing a prefix, such as C:\AB
            ' beside C:\A, is not taken as lying within.
            If Member = Dad Then Return True Else Return Dad.StartsWith(Member & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        Catch
            ' A failed comparison blocks the drop rather than risk moving a folder into
            ' itself.
            Return True
        End Try
    End Function

    ''' <summary>Whether the FullPath is the Folder itself or lies anywhere beneath it.
    ''' Empty paths, or a failed comparison, give False.</summary>
    ''' <returns>If and so it is.</returns>
    Public Shared Function Within(FullPath As String, Folder As String) As Boolean
        Try
            ' Settles makes every empty path "", so without this check two empty paths would
            ' count as within.
            If String.IsNullOrWhiteSpace(FullPath) OrElse String.IsNullOrWhiteSpace(Folder) Then Return False
            Dim Child = Settles(FullPath)
            Dim Father = Settles(Folder)
            If Child = Father Then Return True Else Return Child.StartsWith(Father & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function


    ''' <summary>The Canonical version of the Path for comparison: the full path, without a
    ''' trailing separator, in upper case. Should the Path be impossible to make full,
    ''' it is only trimmed and upper-cased as best as can be.</summary>
    ''' <returns>The canonical form of the Path, or "" for an empty one.</returns>
    Public Shared Function Settles(FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            ' GetFullPath resolves "..", so C:\A\..\B compares as C:\B. The trim makes C:\A\
            ' equal C:\A.
            Return IO.Path.GetFullPath(FullPath).TrimEnd(IO.Path.DirectorySeparatorChar).ToUpperInvariant()
        Catch
            ' Falls back to the raw text, so a comparison can still be made when GetFullPath
            ' throws.
            Return If(FullPath, "").TrimEnd(IO.Path.DirectorySeparatorChar).ToUpperInvariant()
        End Try
    End Function
End Class
