Imports System.IO
''' <summary>
''' <para>A form for editing video projects.</para>
''' </summary>
<OpensFolders>
Public Class Document_VideoProject
    Inherits Document_Video


    ''' <summary>
    ''' Maps a trimmed folder path, case-insensitively, to whether it was claimed and the UTC
    ''' time of that check.
    ''' </summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, KeyValuePair(Of Boolean, Date))(System.StringComparer.OrdinalIgnoreCase)

    Public Shared Function ClaimsFolder(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False

        ' Trailing separators are stripped so "X\" and "X" share one cache entry.
        Dim Trimmed As String = Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)

        ' Cheap name rejects need not touch the disk.
        If Not ProjectFolders.IsVideoProjectName(Trimmed) Then Return False

        SyncLock Known
            Dim Remembered As KeyValuePair(Of Boolean, Date) = Nothing
            ' Results younger than one minute are reused; older ones fall through to a fresh
            ' disk check.
            If Known.TryGetValue(Trimmed, Remembered) AndAlso
                    Date.UtcNow - Remembered.Value < TimeSpan.FromMinutes(1) Then Return Remembered.Key
        End SyncLock

        ' Ask the folder itself whether it carries an instructions file.
        Dim Claimed As Boolean = VideoFolder.InstructionsOf(Trimmed) <> ""

        SyncLock Known
            ' Past 4096 entries the whole cache is dropped, bounding its size at the cost of
            ' fresh disk checks.
            If Known.Count > 4096 Then Known.Clear()
            Known(Trimmed) = New KeyValuePair(Of Boolean, Date)(Claimed, Date.UtcNow)
        End SyncLock

        Return Claimed
    End Function

    Public Shared Sub Forget(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Return
        SyncLock Known
            ' Trimmed as in ClaimsFolder so the same entry is removed and the next call
            ' rechecks the disk.
            Known.Remove(Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
        End SyncLock
    End Sub

    Public Overrides Function FolderKindText() As String
        Return "Video"
    End Function


    ''' <inheritdoc/>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        If Subject Is Nothing Then Return ""
        Dim Film As String = ProjectFolders.FileNameOf(Subject.FullName)
        Return If(Film <> "", Film, MyBase.TitleOf(Subject))
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Badge(Side As Integer) As Image
        Return Artwork.Sized(Artwork.ForVideo(), Side, New Dictionary(Of Integer, Image))
    End Function

    ' Shows the package's film on the card, falling back to the generic badge so a
    ' project without a film stays recognizable.
    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing

        Dim Film As String = ""
        Try
            If Directory.Exists(FullPath) AndAlso ClaimsFolder(FullPath) Then Film = FilmOf(FullPath)
        Catch Ex As Exception
            ' Any failure while reading the package counts as having no film.
            Film = ""
        End Try

        ' A claimed folder without a film gets the badge; any other path gets the shell
        ' picture.
        If Film = "" Then Return If(Directory.Exists(FullPath) AndAlso ClaimsFolder(FullPath), Badge(Side), FileItem.ShellPicture(FullPath, Side, OrIcon))

        Dim Source As Image = MyBase.Thumbnail(Film, Side, OrIcon)
        If Source Is Nothing Then Return Badge(Side)

        Try
            Return New Bitmap(Source)
        Catch Ex As Exception
            Return Badge(Side)
        End Try
    End Function

    ' Best displayable film of a package, preferring the current build over the
    ' original. "" when the package films nothing. An empty film is treated as absent.
    Private Shared Function FilmOf(Folder As String) As String
        Dim Draft As String = IO.Path.Combine(Folder, "Build.mp4")
        ' The build is used only when it exists and is not empty; otherwise the original is
        ' tried.
        If File.Exists(Draft) AndAlso Not Document_Video.IsEmptyFilm(Draft) Then Return Draft
        Dim Original As String = VideoFolder.OriginalOf(Folder)
        Return If(Original <> "" AndAlso Not Document_Video.IsEmptyFilm(Original), Original, "")
    End Function

End Class
