Imports System.IO
Imports System.Security.Cryptography
Imports FenreVel

''' <summary>
''' The central registry for watching that lives away from the video files. Every record sits in this one
''' file, keyed by a code of the film's location, so the watching already made does not move when a folder
''' moves or is renamed. An older record in a folder's settings file is still read, and is cleared once the
''' film has a record here. A film that is gone keeps its record until Collect throws it away.
''' </summary>
Public NotInheritable Class FilmMemory

    Private Sub New()
    End Sub

    Private Shared ReadOnly Gate As New Object

    Private Const Section As String = "Watched"

    Public Shared Property StorePath As String = Path.Combine(IconLibrary.Norbenia, "Desktop Minder Watched" & ".dmini")

    ' The most records kept, so that the file, which is read every time some watching is asked for,
    ' never becomes too large to search quickly.
    Private Const MostListed = 20000

    ' The list last read, with the stamp of the file it was read from. StateOf is called many times in
    ' direct succession by each folder while it is drawn, so the same list serves all of that, and it is
    ' read again only when the file has changed. It is read under its own lock, so that two folders asking
    ' at the same time do not read it twice.
    Private Shared ReadOnly Reading_ As New Object
    Private Shared Listed As IniFile = Nothing
    Private Shared ListedPath As String = ""
    Private Shared ListedStamp As (Changed As DateTime, Size As Long) = (DateTime.MinValue, -1L)

    Private Const Housekeeping As String = "Housekeeping"

    ' Films that are closed are put down in turn, oldest first, by one worker, so that closing a film
    ' never waits on the file.
    Private Shared ReadOnly Line As New Object
    Private Shared ReadOnly Waiting As New Queue(Of Tuple(Of String, Long, Long))
    Private Shared Worker As Threading.Thread = Nothing

    ' Whether a film was seen to be watched by its tags, with the change time of the file it was read at.
    ' A file that has changed since is read again.
    Private Shared ReadOnly Kept As New Dictionary(Of String, Tuple(Of Long, Boolean)) _
        (StringComparer.OrdinalIgnoreCase)
    Private Const MostKept = 5000

    ''' <summary>
    ''' Told the path of a film whose tags are about to be read.
    ''' </summary>
    Public Shared Reading As Action(Of String) = Nothing

    ''' <summary>
    ''' The short key of a film's record, a code of its full path.
    ''' </summary>
    Public Shared Function KeyOf(FullPath As String) As String
        ' The path is lowercased before hashing, so paths differing only in case share one key.
        Dim Code = FenreVel.Net48.Sha256Data(System.Text.Encoding.UTF8.GetBytes(Normal(FullPath).ToLowerInvariant))
        ' Only the first 12 of the 32 hash bytes are used, which gives a 24-character key.
        Return FenreVel.Net48.ToHexString(Code).Substring(0, 24).ToLowerInvariant
    End Function

    ''' <summary>
    ''' The full path in its standard form, without a trailing separator, so that one and the
    ''' same film is never kept under two keys.
    ''' </summary>
    Private Shared Function Normal(FullPath As String) As String
        Try
            ' A relative path is resolved against the current directory. "C:\Films\" and
            ' "C:\Films" give the same key.
            Return Path.GetFullPath(If(FullPath, "")).
                TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Catch
            ' A path GetFullPath rejects is used as given, so it still gets a key.
            Return If(FullPath, "")
        End Try
    End Function

    ''' <summary>
    ''' A whole record is one line, then | and then the film's full path in its standard form.
    ''' </summary>
    Private Shared Function LineOf(Said As String) As String
        Dim At = (If(Said, "")).IndexOf("|"c)
        If At >= 0 Then Return Said.Substring(0, At)
        Return If(Said, "")
    End Function

    Private Shared Function PathOf(Said As String) As String
        Dim At = (If(Said, "")).IndexOf("|"c)
        If At >= 0 Then Return Said.Substring(At + 1)
        Return ""
    End Function

    ''' <summary>
    ''' Put the file down safely, which is to say in another file, and swap it for the file which is
    ''' in use, so that what reads the file at its time of saving never sees a file half saved.
    ''' </summary>
    Private Shared Function Stored(Book As IniFile) As Boolean
        Try
            IO.Directory.CreateDirectory(Path.GetDirectoryName(StorePath))
            Dim Part = StorePath & ".part"
            If Book.SaveAs(Part, False) = False Then Return False
            ' The part file is forced to disk before it replaces the list.
            Using Saved As New FileStream(Part, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                Saved.Flush(True)
            End Using
            Dim Attributes As FileAttributes = FileAttributes.Hidden
            ' The new file takes the list's attributes, or Hidden for the first list.
            If IO.File.Exists(StorePath) Then Attributes = IO.File.GetAttributes(StorePath)
            IO.File.SetAttributes(Part, Attributes)
            ' An empty answer from Swapped is taken as success.
            Return SideFile.Swapped(Part, StorePath, "The list of what was watched") = ""
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The change time of the file and the length of the file.
    ''' </summary>
    Private Shared Function StampOfList() As (Changed As DateTime, Size As Long)
        Try
            Dim Info As New IO.FileInfo(StorePath)
            If Info.Exists = True Then Return (Info.LastWriteTimeUtc, Info.Length)
        Catch
        End Try
        Return (DateTime.MinValue, -1L)
    End Function

    ''' <summary>
    ''' The list as last read, read again only when the file has changed since.
    ''' </summary>
    Private Shared Function List() As IniFile
        SyncLock Reading_
            Dim Stamp = StampOfList()
            ' The file is read again when nothing has been read yet, when StorePath has been
            ' changed, or when the file's write time or length differs from the last read.
            If Listed Is Nothing OrElse ListedPath <> StorePath OrElse Stamp.Equals(ListedStamp) = False Then
                Dim Fresh As New IniFile(StorePath)
                ' If the file cannot be read for the present, the list last read of the same file is
                ' returned instead, until it can be read once more.
                If Fresh.ReadFailed = True Then
                    ' A failed read is returned for this call only. It is not kept and the stamp
                    ' is not updated, so the next call tries the file again.
                    Return If(Listed IsNot Nothing AndAlso ListedPath = StorePath, Listed, Fresh)
                End If
                Listed = Fresh
                ListedPath = StorePath
                ListedStamp = Stamp
            End If
            Return Listed
        End SyncLock
    End Function

    ''' <summary>
    ''' Forget everything read.
    ''' </summary>
    Public Shared Sub Reread()
        SyncLock Reading_
            Listed = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' The record of a film in the list, or Nothing.
    ''' </summary>
    Private Shared Function KeptOf(FullPath As String) As WatchRules.JournalEntry
        Try
            ' A path without a file name, such as one ending in a separator, never has a record.
            If String.IsNullOrEmpty(Path.GetFileName(If(FullPath, ""))) Then Return Nothing
            Return WatchRules.ParseKept(LineOf(List.ValueOr(Section, KeyOf(FullPath), "")))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The film state a record stands for. A position that counts as finished is watched, with nothing
    ''' left to resume.
    ''' </summary>
    Private Shared Function StateFrom(Entry As WatchRules.JournalEntry) As FilmState
        Select Case Entry.Kind
            Case WatchRules.WatchKind.Done
                Return New FilmState(Entry.WhenUtc, Nothing)
            Case WatchRules.WatchKind.Never
                Return FilmState.Never
        End Select
        ' A finished position is reported as watched with no resume point.
        If WatchRules.IsFinished((Entry.Position), Entry.Length) = True Then
            Return New FilmState((Entry.WhenUtc), Nothing)
        End If
        Return New FilmState((Entry.WhenUtc), Entry.Position)
    End Function

    ''' <summary>
    ''' The present state of a film: its record in the list first, then its record in the folder's
    ''' settings file, then the file's own tags.
    ''' </summary>
    Public Shared Function StateOf(FullPath As String) As FilmState
        Dim Entry = KeptOf(FullPath)
        ' A Never record in the list also ends the search, so an older folder record or the tags
        ' are never consulted.
        If Entry IsNot Nothing Then Return StateFrom(Entry)
        Dim Journal = JournalOf(FullPath)
        If Journal IsNot Nothing Then Return StateFrom(Journal)
        Return StateFromTags(FullPath)
    End Function

    Private Shared Function StateFromTags(FullPath As String) As FilmState
        Try
            ' A file that lives only in the cloud is not read for its tags.
            If FrameStack.IsCloudOnly(FullPath) = True Then Return FilmState.Never
            Dim Tags = TagFields.Read(FullPath)
            Dim Field = ""
            Dim [When] As DateTime? = Nothing
            If Tags.TryGetValue("LASTWATCHED", Field) = True Then
                [When] = WatchRules.ParseStamp(Field)
            End If
            Dim [Resume] As Long? = Nothing
            If Tags.TryGetValue("RESUMEPOINT", Field) = True Then
                [Resume] = WatchRules.ParseSeconds(Field)
            End If
            ' When neither tag is present, the film was never seen. A resume point alone gives a
            ' state without a watch time.
            If [When] Is Nothing AndAlso [Resume] Is Nothing Then Return FilmState.Never
            Return New FilmState([When], [Resume])
        Catch
            Return FilmState.Never
        End Try
    End Function

    ''' <summary>
    ''' When the film was last watched, as a text. An empty text when it never was.
    ''' </summary>
    Public Shared Function LastWatchedText(FullPath As String) As String
        Dim State = StateOf(FullPath)
        If State.LastWatchedUtc Is Nothing Then Return ""
        Return WatchRules.LocalText(State.LastWatchedUtc.Value)
    End Function

    ''' <summary>
    ''' Yes in the case of a movie that was watched only. If the movie is not watched then an empty text.
    ''' </summary>
    Public Shared Function WatchedText(FullPath As String) As String
        ' This goes through IsFinished, which caches what the tags said, unlike StateOf.
        If IsFinished(FullPath) = False Then Return ""
        Return "Yes"
    End Function

    Public Shared Function ResumeAtText(FullPath As String) As String
        Dim State = StateOf(FullPath)
        If State.ResumeSeconds Is Nothing Then Return ""
        Return WatchRules.ResumeText(State.ResumeSeconds.Value)
    End Function

    ''' <summary>
    ''' The film's older record in its folder's settings file, or Nothing.
    ''' </summary>
    Private Shared Function JournalOf(FullPath As String) As WatchRules.JournalEntry
        Try
            Dim Name = Path.GetFileName(If(FullPath, ""))
            Dim Dir = Path.GetDirectoryName(If(FullPath, ""))
            If String.IsNullOrEmpty(Dir) OrElse WatchRules.Keyable(Name) = False Then Return Nothing
            Return WatchRules.ParseJournal(New Folder_Settings(Dir).Watching(Name))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Note how far a film was played. A film without a length is not noted.
    ''' </summary>
    Public Shared Function Checkpoint(FullPath As String, PositionSeconds As Long, LengthSeconds As Long) As Boolean
        If WatchRules.Counts(PositionSeconds) = False OrElse LengthSeconds <= 0 Then Return False
        Return Put(FullPath, WatchRules.JournalText(PositionSeconds, LengthSeconds, DateTime.UtcNow))
    End Function

    ''' <summary>
    ''' Mark a film as watched or as not watched.
    ''' </summary>
    Public Shared Function Mark(FullPath As String, Watched As Boolean) As Boolean
        ' A film that was never seen has nothing to unmark.
        If Watched = False AndAlso ListUnreadable() = False _
            AndAlso KeptOf(FullPath) Is Nothing AndAlso StateOf(FullPath).Seen = False Then Return True
        ' Unmarking writes a Never record rather than removing one, so the folder record and the
        ' file's tags no longer count for this film.
        Dim Done = Put(FullPath, If(Watched, WatchRules.DoneText(DateTime.UtcNow), WatchRules.NeverText(DateTime.UtcNow)))
        If Done = True AndAlso Watched = True Then
            ' FreeUp is called only after a successful mark as watched.
            Pinning.FreeUp(FullPath)
        End If
        Return Done
    End Function

    ''' <summary>
    ''' Whether the list cannot be read.
    ''' </summary>
    Private Shared Function ListUnreadable() As Boolean
        Try
            ' The file is read afresh, because List hands back its older copy when a read fails.
            Return New IniFile(StorePath).ReadFailed
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Write a film's record into the list, and drop what was kept of it elsewhere.
    ''' </summary>
    Private Shared Function Put(FullPath As String, Line As String) As Boolean
        If String.IsNullOrEmpty(Path.GetFileName(If(FullPath, ""))) Then Return False
        SyncLock Gate
            Try
                Dim Book As New IniFile(StorePath)
                ' A list that cannot be read is never saved over.
                If Book.ReadFailed = True Then Return False
                ' The stored value is the record, then "|", then the normal path. Collect tests
                ' the file through this path, since the key cannot be turned back into one. LineOf
                ' and PathOf split at the first "|", so the record text itself must not contain
                ' "|".
                Book.Value(Section, KeyOf(FullPath)) = String.Concat(Line, "|", Normal(FullPath))
                Trimmed(Book)
                If Stored(Book) = False Then Return False
            Catch
                Return False
            End Try
            ' Put takes Gate and then Reading_, and List never takes Gate, so the two locks are
            ' never taken in the opposite order. Clearing the cached list here means the next read
            ' sees this write even if the file's stamp looks unchanged.
            SyncLock Reading_
                Listed = Nothing
            End SyncLock
        End SyncLock
        ' The folder record is cleared only after the list was saved with the film's record, and
        ' outside Gate.
        DropOlder(FullPath)
        Forget(FullPath)
        Return True
    End Function

    ''' <summary>
    ''' Keep the list within MostListed records: when it holds more, the oldest are dropped down to 18000.
    ''' </summary>
    Private Shared Sub Trimmed(Book As IniFile)
        Dim Listed = Book.Keys(Section)
        ' With 20001 records, the 2001 oldest are removed, which leaves 18000. A record that
        ' cannot be parsed counts as oldest and goes first.
        If Listed.Count <= MostListed Then Return
        Dim Stamped As New List(Of KeyValuePair(Of String, DateTime))
        For Each Key In Listed
            Dim Entry = WatchRules.ParseKept(LineOf(Book.ValueOr(Section, Key, "")))
            Stamped.Add(New KeyValuePair(Of String, DateTime)(Key, If(Entry Is Nothing, DateTime.MinValue, Entry.WhenUtc)))
        Next
        For Each Item In (From P In Stamped Order By P.Value Take Listed.Count - 18000)
            Book.Remove(Section, Item.Key)
        Next
    End Sub

    ''' <summary>
    ''' Clear the film's older record in its folder's settings file, now that the list holds it.
    ''' </summary>
    Private Shared Sub DropOlder(FullPath As String)
        Try
            Dim Name = Path.GetFileName(If(FullPath, ""))
            Dim Dir = Path.GetDirectoryName(If(FullPath, ""))
            If String.IsNullOrEmpty(Dir) OrElse WatchRules.Keyable(Name) = False _
                OrElse IO.Directory.Exists(Dir) = False Then Return
            Dim Journal As New Folder_Settings(Dir)
            ' Nothing is saved when the folder holds no record for the film.
            If Journal.Watching(Name) = "" Then Return
            Journal.SetWatching(Name, "")
            Journal.Save()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Forget a film's watching: its older folder record, what its tags said and its record in the list.
    ''' </summary>
    Public Shared Sub Cleared(FullPath As String)
        Try
            DropOlder(FullPath)
            Forget(FullPath)
            ' Nothing in the list to clear.
            If List.ValueOr(Section, KeyOf(FullPath), "") = "" Then Return
            SyncLock Gate
                Dim Book As New IniFile(StorePath)
                ' A list that cannot be read is never saved over.
                If Book.ReadFailed = True Then Return
                Book.Remove(Section, KeyOf(FullPath))
                If Stored(Book) = True Then Reread()
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Whether a film's file is gone. A path without root, a network path or a drive that is not ready
    ''' never counts as gone.
    ''' </summary>
    Private Shared Function Missing(FullPath As String) As Boolean
        Try
            Dim Root = Path.GetPathRoot(FullPath)
            ' A network path never counts as gone.
            If String.IsNullOrEmpty(Root) OrElse Root.StartsWith("\\", StringComparison.Ordinal) Then Return False
            ' A drive that is not ready, such as one unplugged, keeps its films' records.
            If New IO.DriveInfo(Root).IsReady = False Then Return False
            ' A path that is a folder counts as present.
            Return IO.File.Exists(FullPath) = False AndAlso IO.Directory.Exists(FullPath) = False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Throw away the records of films whose files are gone, and note when this was done.
    ''' Returns how many records were thrown away.
    ''' </summary>
    Public Shared Function Collect() As Integer
        SyncLock Gate
            Try
                Dim Book As New IniFile(StorePath)
                ' Without a readable list, nothing is removed and no time is written, so
                ' CollectIfDue tries again on its next call.
                If Book.ReadFailed = True OrElse Book.Exists = False Then Return 0
                Dim Dead As New List(Of String)
                For Each Key In Book.Keys(Section)
                    Dim Path = PathOf(Book.ValueOr(Section, Key, ""))
                    ' A record without a path is always kept.
                    If Path <> "" AndAlso FilmMemory.Missing(Path) Then Dead.Add(Key)
                Next
                For Each Key In Dead
                    Book.Remove(Section, Key)
                Next
                ' The time of this collection is kept, so that the next one is known to be due.
                Book.Value(Housekeeping, "Collected") = WatchRules.StampText(DateTime.UtcNow)
                ' When saving fails, the time is not kept either.
                If Stored(Book) = False Then Return 0
                Reread()
                Return Dead.Count
            Catch
                Return 0
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Collect when the last collection was at least Days ago.
    ''' </summary>
    Public Shared Function CollectIfDue(Optional Days As Integer = 30) As Integer
        Try
            If IO.File.Exists(StorePath) = False Then Return 0
            Dim Last = WatchRules.ParseStamp(List.ValueOr(Housekeeping, "Collected", ""))
            ' A missing or unreadable time collects at once. Last collected 10 days ago with the
            ' default of 30 days, nothing is done.
            If Last IsNot Nothing AndAlso (DateTime.UtcNow - Last.Value < TimeSpan.FromDays(Days)) Then Return 0
            Return Collect()
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Put down how far a closed film was played, in turn, without waiting on the file.
    ''' </summary>
    Public Shared Sub Close(FullPath As String, PositionSeconds As Long, LengthSeconds As Long)
        SyncLock Line
            Waiting.Enqueue(Tuple.Create(Of String, Long, Long)(FullPath, PositionSeconds, LengthSeconds))
            ' Worker is cleared inside this same lock when Work finds the queue empty, so a film
            ' queued after that always gets a new worker.
            If Worker Is Nothing Then
                ' IsBackground is False, so the process does not end while closed films are still
                ' being put down.
                Worker = New Threading.Thread(AddressOf Work) With {.IsBackground = False, .Name = "Films being put down"}
                Worker.Start()
            End If
        End SyncLock
    End Sub

    Private Shared Sub Work()
        Do
            Dim Item As Tuple(Of String, Long, Long)
            SyncLock Line
                If Waiting.Count = 0 Then
                    Worker = Nothing
                    Exit Do
                End If
                Item = Waiting.Dequeue()
            End SyncLock
            Settling(Item.Item1, Item.Item2, Item.Item3)
        Loop
    End Sub

    ''' <summary>
    ''' Put down one closed film, trying a few times while the list is busy.
    ''' </summary>
    Private Shared Sub Settling(FullPath As String, PositionSeconds As Long, LengthSeconds As Long)
        Try
            ' Input that Checkpoint would refuse is stopped here, so it is not retried four times.
            If WatchRules.Counts(PositionSeconds) = False OrElse LengthSeconds <= 0 Then Return
            ' Four attempts with 250 ms of sleep after each failure, the last one included, wait
            ' about one second in all. After the fourth failure the position is dropped.
            For Attempt = 1 To 4
                If Checkpoint(FullPath, PositionSeconds, LengthSeconds) = True Then
                    If WatchRules.IsFinished(PositionSeconds, LengthSeconds) = True Then Pinning.FreeUp(FullPath)
                    Exit For
                End If
                Threading.Thread.Sleep(250)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Wait at most Timeout for the closed films still waiting to be put down. False when the wait ran out.
    ''' </summary>
    Public Shared Function Flush(Timeout As TimeSpan) As Boolean
        Dim Round As Threading.Thread
        SyncLock Line
            ' Only the worker running now is joined. Join returns False when Timeout runs out.
            Round = Worker
        End SyncLock
        If Round Is Nothing Then Return True
        Try
            Return Round.Join(Timeout)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whether a film was watched to its end.
    ''' </summary>
    Public Shared Function IsFinished(FullPath As String, Optional Journal As Folder_Settings = Nothing) As Boolean
        Try
            Dim Name = Path.GetFileName(If(FullPath, ""))
            Dim Dir = Path.GetDirectoryName(If(FullPath, ""))
            If String.IsNullOrEmpty(Dir) Then Return False
            Dim Entry = KeptOf(FullPath)
            If Entry IsNot Nothing Then
                ' When the list holds a record, it decides, and a Never record gives False.
                Return Entry.Kind = WatchRules.WatchKind.Done _
                    OrElse (Entry.Kind = WatchRules.WatchKind.Place _
                    AndAlso WatchRules.IsFinished(Entry.Position, Entry.Length))
            End If
            If WatchRules.Keyable(Name) = True Then
                ' A caller that already holds the folder's settings can pass them in, so they are
                ' not read again.
                Dim Saved = WatchRules.ParseJournal((If(Journal, New Folder_Settings(Dir))).Watching(Name))
                If Saved IsNot Nothing Then Return WatchRules.IsFinished(Saved.Position, Saved.Length)
            End If
            If FrameStack.IsCloudOnly(FullPath) = True Then Return False
            ' Cached answers are tied to the file's write time, so a file changed since is read
            ' again.
            Dim Changed = IO.File.GetLastWriteTimeUtc(FullPath).Ticks
            SyncLock Kept
                Dim Saved As Tuple(Of Long, Boolean) = Nothing
                If Kept.TryGetValue(FullPath, Saved) = True AndAlso Saved.Item1 = Changed Then Return Saved.Item2
            End SyncLock
            ' Reading is told only when the tags are really read, not when the cache answers.
            If Reading IsNot Nothing Then Reading.Invoke(FullPath)
            Dim Watched = StateFromTags(FullPath).Finished
            SyncLock Kept
                ' Kept never grows past MostKept films.
                If Kept.Count >= MostKept Then Kept.Clear()
                Kept(FullPath) = Tuple.Create(Of Long, Boolean)(Changed, Watched)
            End SyncLock
            Return Watched
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Forget what the film's tags were last seen to say.
    ''' </summary>
    Public Shared Sub Forget(FullPath As String)
        SyncLock Kept
            ' A null path removes nothing and does not throw.
            Kept.Remove(If(FullPath, ""))
        End SyncLock
    End Sub

End Class
