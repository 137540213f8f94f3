Imports System.IO
Imports FenreVel

''' <summary>
''' Working out which of a dropped music collection's files stand for its recordings, and which recordings sit beside one.
''' It knows nothing of the sheet or the dialog that asks the question: it only goes looking.
''' </summary>
Partial Public NotInheritable Class Albums

    Private Sub New()
    End Sub

    ''' <summary>The kinds of recording Albums will vote between where one folder holds the same recording more than once.</summary>
    Private Shared ReadOnly Ranked As String() = {".flac", ".wav", ".m4a", ".ogg", ".oga", ".aac", ".wma", ".mp3",
                                                  ".mp4", ".mkv", ".m4v", ".mov", ".avi", ".wmv"}

    ''' <summary>Reads a dropped music collection as its recordings. Where one folder holds the same recording in several kinds,
    ''' only the one chosen by its kind comes away; every other file comes away as it is. Empty paths are dropped, and Nothing
    ''' reads as none. The walk order of <paramref name="Paths"/> is kept.</summary>
    Public Shared Function BestOfEach(ByVal Paths As IEnumerable(Of String)) As List(Of String)
        ' A Nothing collection reads as none, and empty paths are dropped before grouping, so they
        ' are never counted as recordings.
        Dim Files As List(Of String) = If(Paths, Array.Empty(Of String)()).Where(Function(ByVal P As String) Not String.IsNullOrEmpty(P)).ToList()
        If Files.Count < 2 Then Return Files    ' nothing to hang a vote on
        ' Group by the recording's name with the kind stripped, so the same recording agrees with itself in whatever form it arrived.
        Dim ByName As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim GroupOrder As New List(Of String)
        For Each P As String In Files
            Dim Key As String
            Try
                ' The key is the folder plus the name without its kind, so "C:\Music\Song.flac"
                ' and "C:\Music\Song.mp3" share "C:\Music\Song". Appending "" keeps a root path
                ' with no folder from passing Nothing.
                Key = IO.Path.Combine(IO.Path.GetDirectoryName(P) & "", IO.Path.GetFileNameWithoutExtension(P))
            Catch Ex As Exception
                ' A path that cannot be split stands as its own group and is always kept.
                Key = P
            End Try
            If Not ByName.ContainsKey(Key) Then
                ByName(Key) = New List(Of String)
                ' The dictionary does not promise an order, so the first sighting of each group is
                ' kept here to return groups in arrival order.
                GroupOrder.Add(Key)
            End If
            ByName(Key).Add(P)
        Next
        Dim Kept As New List(Of String)
        For Each Key As String In GroupOrder
            Dim InFolder As List(Of String) = ByName(Key)
            ' OrderByDescending is stable, so where two files score the same Worth, the one that
            ' arrived first is kept.
            Kept.Add(If(InFolder.Count = 1, InFolder(0), InFolder.OrderByDescending(Function(ByVal P As String) Worth(P)).First()))
        Next
        Return Kept
    End Function

    ''' <summary>What a file counts for in the vote: the earlier its kind stands in <see cref="Ranked"/>, the more. A kind not
    ''' ranked, or a path that cannot be read for its kind, counts for nothing.</summary>
    Private Shared Function Worth(ByVal FullPath As String) As Integer
        Try
            Dim At As Integer = Array.IndexOf(Ranked, IO.Path.GetExtension(FullPath).ToLowerInvariant())
            Return If(At < 0, 0, Ranked.Length - At)
        Catch Ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The recordings that sit beside the one recording: its own folder read for what can be played, sorted by name.
    ''' The list comes back empty should the file have no folder to call its own, or should the folder not be read.
    ''' </summary>
    Public Shared Function RecordingsBeside(ByVal FullPath As String) As List(Of String)
        Try
            Dim Folder As String = IO.Path.GetDirectoryName(FullPath)
            If String.IsNullOrEmpty(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return New List(Of String)
            ' Only the folder's own files are read, not its subfolders. The ordering ignores case
            ' and follows the current culture.
            Return IO.Directory.EnumerateFiles(Folder).Where(Function(ByVal F As String) AudioConvert.CanRead(F)).OrderBy(Function(ByVal F As String) F, StringComparer.CurrentCultureIgnoreCase).ToList()
        Catch Ex As Exception
            Return New List(Of String)
        End Try
    End Function

End Class
