Imports System.IO

<OpensFolders>
Public Class Document_AudioProject
    Inherits Document_Audio_Recording

    ' (whether-it-is, stamp) of every audio-project folder we have already
    ' looked at, so that Display-Areas can ask about each of their several
    ' thousand Documents over and over without some of them re-opening the
    ' same folder behind our back.  A stamped entry is forgotten, and looked
    ' at again, from time to time: a project can gain or lose its standing
    ' contract while one of us is running.
    Private Shared ReadOnly Known As New Dictionary(Of String, KeyValuePair(Of Boolean, DateTime))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' True when the folder has an audio-project name and instructions are found for it.
    ''' The answer is remembered for a minute.
    ''' </summary>
    Public Shared Function ClaimsFolder(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False

        ' ok, strip the crap.
        Dim Key As String = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' Folders without a project name never reach the cache or the disk.
        If Not ProjectFolders.IsAudioProjectName(Key) Then Return False

        SyncLock Known
            Dim Looked = New KeyValuePair(Of Boolean, DateTime)()
            ' An entry older than a minute counts as missing, so each folder's standing is checked
            ' again at most about once a minute.
            If Known.TryGetValue(Key, Looked) AndAlso DateTime.UtcNow - Looked.Value < TimeSpan.FromMinutes(1) Then
                Return Looked.Key
            End If
        End SyncLock

        ' This runs outside the lock so slow disk access never blocks other callers; two threads
        ' may both look, and the later write stands.
        Dim Claims As Boolean = AudioFolder.InstructionsOf(Key) <> ""

        SyncLock Known
            ' Past 4096 entries the whole cache is dropped rather than trimmed, which keeps it
            ' bounded; every folder is then simply looked at again.
            If Known.Count > 4096 Then Known.Clear()
            Known(Key) = New KeyValuePair(Of Boolean, DateTime)(Claims, DateTime.UtcNow)
        End SyncLock
        Return Claims
    End Function

    Public Shared Sub Forget(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Return

        SyncLock Known
            ' Trimmed exactly as in ClaimsFolder, or a path with a trailing separator would miss
            ' the stored entry.
            Known.Remove(Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
        End SyncLock
    End Sub

    Public Overrides Function FolderKindText() As String
        Return "Music"
    End Function

    Public Overrides Function TitleOf(Subject As FileItem) As String
        If Subject Is Nothing Then Return ""

        Dim Name As String = ProjectFolders.FileNameOf(Subject.FullName)

        Return If(Name <> "", Name, MyBase.TitleOf(Subject))
    End Function

    ''' <summary>
    ''' A disc picture if there is one, otherwise the music artwork.
    ''' </summary>
    Public Overrides Function Badge(Side As Integer) As Image
        Return If(Document_Audio.DiscFor("", Side, True), Artwork.Sized(Artwork.ForMusic(), Side, New Dictionary(Of Integer, Image)()))
    End Function

    ''' <summary>
    ''' Let's choose the doc_parent (manager) to supply the thumbnail here, please!
    ''' </summary>
    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing

        ' if the FullPath is not a project folder, the shell gives us its picture directly.
        ' otherwise we look for the project's playable recording (or its original) to take the picture from.

        Dim Playable As String = ""
        Try
            ' ok, if the folder is a recording folder, give us that thumbnail now.
            If Directory.Exists(FullPath) AndAlso Document_AudioProject.ClaimsFolder(FullPath) Then

                ' ok so Playable is the playable file, or else the original.
                Playable = AudioFolder.PlayableOf(FullPath)
                If Playable = "" Then Playable = AudioFolder.OriginalOf(FullPath)

            Else
                Return FileItem.ShellPicture(FullPath, Side, OrIcon)
            End If
        Catch ex As Exception
            ' A failed check leaves no recording, so the result falls back to a disc picture or
            ' the badge, never the shell picture.
            Playable = ""
        End Try

        ' a disc picture for the folder, if there is one, comes first
        If OrIcon Then
            Dim Disc As Image = Document_Audio.DiscFor(FullPath, Side, False)
            If Disc IsNot Nothing Then Return New Bitmap(Disc)
        End If

        If Playable = "" Then Return Badge(Side)

        ' (Document_Audio_Recording.thumbnail this playable path.)
        Dim Picture As Image = MyBase.Thumbnail(Playable, Side, OrIcon)

        If Picture Is Nothing Then Return Badge(Side)

        Try
            ' A new Bitmap gives the caller an image of its own.
            Return New Bitmap(Picture)
        Catch ex As Exception
            Return Badge(Side)
        End Try

    End Function


End Class
