Imports System.IO

''' <summary>
''' Tells whether a track is a sound effect. A short track is one unless its
''' folder settings say otherwise. Any other track is one if its genre tag or
''' its folder settings say so.
''' </summary>
Public NotInheritable Class SoundEffects

    Public Const GenreName = "Sound effect"
    Public Const ShortSeconds As Double = 10

    ''' <summary>
    ''' The answers already known, by path and write time.
    ''' </summary>
    Private Const Room = 5000
    Private Shared ReadOnly Known As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Gate As New Object

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True if the track is a sound effect. The answer is kept per path and write time.
    ''' </summary>
    Public Shared Function IsIt(FullPath As String) As Boolean
        If String.IsNullOrEmpty(FullPath) Then Return False
        Dim K = FullPath
        Try
            ' The write time is part of the key, so an edited file is judged again. If the time
            ' cannot be read, the path alone is the key.
            K &= "|" & File.GetLastWriteTimeUtc(FullPath).Ticks
        Catch
        End Try
        SyncLock Gate
            Dim Seen As Boolean
            If Known.TryGetValue(K, Seen) Then Return Seen
        End SyncLock

        ' This runs outside the lock, so two callers may both work out the same path, and the
        ' later one overwrites the entry.
        Dim Answer = Worked(FullPath)
        SyncLock Gate
            ' When the store is full, every answer is dropped at once and worked out again on
            ' later calls.
            If Known.Count >= Room Then Known.Clear()
            Known(K) = Answer
        End SyncLock
        Return Answer
    End Function

    Private Shared Function Worked(FullPath As String) As Boolean
        Try
            Dim Said = AudioFacts.Of_(FullPath)
            ' A track with no positive length is never treated as short. A short track stays a
            ' sound effect unless its folder setting is exactly "No", in any case.
            If Said.Seconds > 0 AndAlso Said.Seconds < ShortSeconds Then
                Return Not JournalOf(FullPath).SoundEffect(Path.GetFileName(FullPath)).Equals("No",
                                                                                              StringComparison.OrdinalIgnoreCase)
            End If
            If HasGenre(Said.Genre) Then Return True
            ' A longer track without the genre needs an explicit "Yes".
            Return JournalOf(FullPath).SoundEffect(Path.GetFileName(FullPath)).Equals("Yes",
                                                                                      StringComparison.OrdinalIgnoreCase)
        Catch
            ' An unreadable file is not a sound effect.
            Return False
        End Try
    End Function

    Private Shared Function HasGenre(Genre As String) As Boolean
        ' The tag may list several genres split by ";", "/" or ",". For example "Rock/Sound
        ' effect" counts.
        Return If(Genre, "").Split(New Char() {";"c, "/"c, ","c}, StringSplitOptions.RemoveEmptyEntries) _
               .Any(Function(G) G.Trim().Equals(GenreName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function JournalOf(FullPath As String) As Folder_Settings
        Return New Folder_Settings(Path.GetDirectoryName(FullPath))
    End Function

    ''' <summary>
    ''' The check state for the tracks: all, none or some of them sound effects.
    ''' </summary>
    Public Shared Function StateOf(Paths As IEnumerable(Of String)) As CheckState
        Dim All_ = 0, Effects = 0
        For Each Path In If(Paths, Array.Empty(Of String))
            All_ += 1
            If IsIt(Path) Then Effects += 1
        Next
        ' No tracks at all gives Unchecked, not Checked.
        If All_ = 0 OrElse Effects = 0 Then Return CheckState.Unchecked
        Return If(Effects = All_, CheckState.Checked, CheckState.Indeterminate)
    End Function

    ''' <summary>
    ''' Marks the tracks as sound effects or not: in the folder settings
    ''' and in the genre tag of the file itself.
    ''' Returns how many files could not be tagged.
    ''' </summary>
    Public Shared Function Mark(Paths As IEnumerable(Of String), Wanted As Boolean) As Integer
        Dim Couldnt = 0
        For Each FullPath In If(Paths, Array.Empty(Of String))
            ' Skipped paths are not counted in the returned number.
            If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Continue For
            ' A failure to save the folder settings is ignored and not counted. Only tag failures
            ' are counted.
            Try
                Dim Readings = JournalOf(FullPath)
                Readings.SetSoundEffect(Path.GetFileName(FullPath), If(Wanted, "Yes", "No"))
                Readings.Save()
            Catch
            End Try
            Try
                If Not WriteGenre(FullPath, Wanted) Then Couldnt += 1
            Catch
                Couldnt += 1
            End Try
            ' Both stores are forgotten even when writing failed, so the next check reads the file
            ' again.
            AudioFacts.Forget(FullPath)
            Forget(FullPath)
        Next
        Return Couldnt
    End Function

    Private Shared Function WriteGenre(FullPath As String, Wanted As Boolean) As Boolean
        Dim Read = TagFields.Read(FullPath)
        Dim Text = "" : If Read IsNot Nothing Then Read.TryGetValue("GENRE", Text)
        Dim GenreList = If(Text, "").Split(New Char() {";"c, "/"c, ","c}, StringSplitOptions.RemoveEmptyEntries) _
                        .Select(Function(G) G.Trim()) _
                        .Where(Function(G) G <> "").ToList()
        ' Nothing is written when the tag already agrees, and that counts as success.
        If GenreList.Any(Function(G) G.Equals(GenreName, StringComparison.OrdinalIgnoreCase)) = Wanted Then Return True
        If Wanted Then
            GenreList.Add(GenreName)
        Else
            GenreList.RemoveAll(Function(G) G.Equals(GenreName, StringComparison.OrdinalIgnoreCase))
        End If
        ' Genres are split on ";", "/" or "," here and joined with "; ". For example "Rock; Pop" becomes
        ' "Rock; Pop; Sound effect".
        Return TagFields.Write(FullPath, "GENRE", String.Join("; ", GenreList))
    End Function

    ''' <summary>
    ''' Forgets the answers for the file, so that it is asked again.
    ''' </summary>
    Public Shared Sub Forget(FullPath As String)
        Dim Prefix = FullPath & "|"
        SyncLock Gate
            ' The "|" in the prefix keeps "a.mp3" from matching "a.mp3x". The keys are copied
            ' first, because the dictionary cannot change while it is being enumerated.
            For Each Stale In Known.Keys.Where(Function(K) K.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase)).ToList()
                Known.Remove(Stale)
            Next
        End SyncLock
    End Sub
End Class
