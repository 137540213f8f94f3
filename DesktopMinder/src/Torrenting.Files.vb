Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Threading
Imports System.Web
Imports FenreVel
Imports SharpCompress
Imports System.Text.Json
Imports System.Net.Http.Headers
Imports System.IO.Compression
Imports System.Text.Json.Serialization.Metadata
Imports Microsoft.VisualBasic.ApplicationServices
Imports FenreVel.FileChanges
Imports Microsoft.Win32
Imports System.Threading.ThreadPool
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports DesktopMinder.DownloadSettings
Imports DesktopMinder.TorrentFolder
Imports MonoTorrent
Imports MonoTorrent.BEncoding
Imports MonoTorrent.Client

Partial Public NotInheritable Class Torrenting

    ''' <summary>
    ''' Returns a copy, so callers can change it without touching the live entry. A running
    ''' torrent's set is used before the one on disk. Any error gives an empty set.
    ''' </summary>
    Public Shared Function SkippedOf(Folder As String) As HashSet(Of Integer)
        Try
            Dim Where As String = Normal(Folder)
            Dim One As Entry = Nothing
            SyncLock Lock
                Entries.TryGetValue(Where, One)
            End SyncLock
            If One IsNot Nothing Then
                Return New HashSet(Of Integer)(One.Skipped)
            End If
            Return TorrentFolder.ReadSkipped(Where)
        Catch ex As Exception
            Return New HashSet(Of Integer)
        End Try
    End Function

    Public Shared Function SetSkipped(Folder As String, Indexes As IEnumerable(Of Integer), Skip As Boolean) As Boolean
        SkippedAsked += 1
        Try
            Dim Where As String = Normal(Folder)
            If Not TorrentFolder.IsDownloadFolder(Where) Then Return False
            Dim Listed As Torrent = Recipe(TorrentFolder.RecipeOf(Where))
            ' When the recipe cannot be read, the upper bound is Integer.MaxValue, so every
            ' non-negative index is accepted.
            Dim Count As Integer = If(Listed Is Nothing, Integer.MaxValue, Listed.Files.Count)
            Dim Skipped As HashSet(Of Integer) = TorrentFolder.ReadSkipped(Where)
            Dim Changed As Boolean = False
            For Each Index As Integer In Indexes
                If Index >= 0 AndAlso Index < Count Then
                    If Skip Then
                        If Skipped.Add(Index) Then Changed = True
                    ElseIf Skipped.Remove(Index) Then
                        Changed = True
                    End If
                End If
            Next
            ' Nothing actually changed, so nothing is written, and this still counts as success.
            If Not Changed Then Return True
            If Not TorrentFolder.WriteSkipped(Where, Skipped) Then Return False
            Dim One As Entry = Nothing
            SyncLock Lock
                Entries.TryGetValue(Where, One)
            End SyncLock
            ' With no live entry, completion is worked out again from the files on disk.
            If One Is Nothing Then
                SettleNote(Where, Listed)
            Else
                ' This must be a new set instance. Measure notices the changed reference and
                ' restarts the overall rate.
                One.Skipped = New HashSet(Of Integer)(Skipped)
                One.LastGrowth = DateTime.UtcNow
                SkipChangedAsync(One)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub SettleNote(Where As String, Listed As Torrent)
        Try
            If Listed Is Nothing Then Return
            Dim Skipped As HashSet(Of Integer) = TorrentFolder.ReadSkipped(Where)
            Dim Names As Dictionary(Of Integer, String) = TorrentFolder.ReadNames(Where)
            Dim Wanted As Integer = 0
            Dim Missing As Boolean = False
            For I As Integer = 0 To Listed.Files.Count - 1
                If Not Skipped.Contains(I) Then
                    Wanted += 1
                    Dim Place As String = TorrentFolder.PlaceOf(Where, Listed.Files(I).Path, I, Names)
                    If Listed.Files(I).Length > 0 Then
                        ' A file counts as missing when it is absent or its size differs from the
                        ' recipe. Zero-length files are never missing.
                        If Not File.Exists(Place) OrElse (New FileInfo(Place)).Length <> Listed.Files(I).Length Then
                            Missing = True
                        End If
                    End If
                End If
            Next
            Dim Info As TorrentFolder.Facts = TorrentFolder.Read(Where)
            If Missing AndAlso Info.Complete Then
                ' Reopening a finished torrent also clears SharingDone, so sharing is judged again
                ' after it completes.
                Info.Complete = False
                Info.SharingDone = False
                TorrentFolder.Write(Where, Info)
                DocumentFaces.Refreshed(Where)
            ElseIf Not Missing AndAlso Wanted > 0 AndAlso Not Info.Complete Then
                Info.Complete = True
                Info.FinishedTicks = DateTime.UtcNow.Ticks
                TorrentFolder.Write(Where, Info)
                DocumentFaces.Refreshed(Where)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function NameFor(TorrentPath As String, Index As Integer, Names As IDictionary(Of Integer, String)) As String
        Dim Given As String = Nothing
        If Names IsNot Nothing AndAlso Names.TryGetValue(Index, Given) Then
            Return Given
        End If
        Return TorrentPath.Replace("/"c, "\"c)
    End Function

    Private Shared Sub PutBack(From_ As String, To_ As String)
        Try
            ' A same-path move, ignoring case, does nothing. An existing destination is never
            ' overwritten.
            If String.Equals(From_, To_, StringComparison.OrdinalIgnoreCase) Then Return
            If Not File.Exists(From_) OrElse File.Exists(To_) Then Return
            Directory.CreateDirectory(Path.GetDirectoryName(To_))
            File.Move(From_, To_)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub HearRenames()
        If Not Hearing Then
            Hearing = True
            AddHandler FileChanges.Releasing, AddressOf Heard_Releasing
            AddHandler FileChanges.Moved, AddressOf Heard_Moved
            AddHandler FileChanges.Stayed, AddressOf Heard_Stayed
        End If
    End Sub

    Private Shared Function TouchedBy(Entry_ As Entry, FullPath As String) As Boolean
        ' Checks both directions, so moving a parent of the torrent folder also counts.
        Return FileChanges.Within(Entry_.Folder, FullPath) OrElse FileChanges.Within(FullPath, Entry_.Folder)
    End Function

    Private Shared Sub Heard_Moved(OldPath As String, NewPath As String)
        Try
            Dim Following As Task = FollowAsync(OldPath, NewPath)
            SyncLock Followers
                ' Completed follow tasks are pruned here, so the list only keeps moves still in
                ' flight.
                Followers.RemoveAll(Function(T) T.IsCompleted)
                Followers.Add(Following)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Something under a download is about to be moved or deleted: the downloads it touches are
    ''' let go of and parked, so the shell finds the files free; a moment at most is waited.
    ''' </summary>
    Private Shared Sub Heard_Releasing(FullPath As String)
        Try
            Dim Touched As Boolean
            SyncLock Lock
                Touched = Entries.Values.Any(Function(E) E.Matches(FullPath))
            End SyncLock
            If Not Touched Then Return
            Task.Run(Function() ReleaseAsync(FullPath, True)).Wait(StopLimit + StopLimit + TimeSpan.FromSeconds(1))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' What was let go of stayed where it was: the downloads parked for it start again.
    ''' </summary>
    Private Shared Sub Heard_Stayed(FullPath As String)
        Try
            Dim Following As Task = StartParkedAsync(Function(Parked) PathsMatch(Parked.Folder, FullPath), Nothing, Nothing)
            SyncLock Followers
                Followers.RemoveAll(Function(T) T.IsCompleted)
                Followers.Add(Following)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function Settled() As Task
        Dim All As Task()
        SyncLock Followers
            All = Followers.ToArray()
        End SyncLock
        ' This waits only for moves heard before the call. Later ones are not included.
        Return Task.WhenAll(All)
    End Function

    Private Shared Sub Renamed(Holder As String, OldPath As String, NewPath As String)
        Dim RecipePath As String = TorrentFolder.RecipeOf(Holder)
        Dim Listed As Torrent = If(RecipePath = "", Nothing, Recipe(RecipePath))
        If Listed IsNot Nothing Then
            Dim Names As Dictionary(Of Integer, String) = TorrentFolder.ReadNames(Holder)
            Dim OldFull As String = TorrentFolder.FinishedName(Path.GetFullPath(OldPath))
            Dim NewFull As String = TorrentFolder.FinishedName(Path.GetFullPath(NewPath))
            Dim All As IList(Of ITorrentFile) = Listed.Files
            Dim Changed As Boolean = False
            For I As Integer = 0 To All.Count - 1
                Dim Original As String = All(I).Path.Replace("/"c, "\"c)
                Dim Place As String = Path.GetFullPath(TorrentFolder.PlaceOf(Holder, Original, I, Names))
                Dim Moved As String = Nothing
                If String.Equals(Place, OldFull, StringComparison.OrdinalIgnoreCase) Then
                    Moved = NewFull
                ElseIf Place.StartsWith(OldFull.TrimEnd("\"c) & "\", StringComparison.OrdinalIgnoreCase) Then
                    Moved = NewFull.TrimEnd("\"c) & Place.Substring(OldFull.TrimEnd("\"c).Length)
                End If
                If Moved IsNot Nothing Then
                    ' Inside the holder the name is stored relative to it. Outside, it is stored
                    ' as a full path.
                    Dim Given As String = If(FileChanges.Within(Moved, Holder), Moved.Substring(Path.GetFullPath(Holder).TrimEnd("\"c).Length).TrimStart("\"c), Moved)
                    ' A name equal to the torrent's own path drops the override rather than
                    ' storing it.
                    If String.Equals(Given, Original, StringComparison.OrdinalIgnoreCase) Then
                        Names.Remove(I)
                    Else
                        Names(I) = Given
                    End If
                    Changed = True
                End If
            Next
            If Changed Then
                TorrentFolder.WriteNames(Holder, Names)
            End If
        End If
    End Sub

    Private Shared Sub Rekey(Before As String, After As String)
        SyncLock SeriesBook
            Dim Series As SpeedSeries = Nothing
            If SeriesBook.TryGetValue(Normal(Before), Series) Then
                SeriesBook.Remove(Normal(Before))
                SeriesBook(Normal(After)) = Series
            End If
        End SyncLock
    End Sub

    Public Shared Function RenameFile(Folder As String, Index As Integer, NewName As String) As String
        Try
            Dim Info As Summary = Describe(Normal(Folder))
            If Info Is Nothing OrElse Index < 0 OrElse Index >= Info.Rows.Count Then
                Return "That file is not in this torrent."
            End If
            Dim Wanted As String = If(NewName, "").Trim()
            If Wanted = "" Then Return "A file needs a name."
            If Wanted.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                Return "A file name cannot have these characters in it: \ / : * ? "" < > |"
            End If
            If Wanted.EndsWith(".") Then Return "A file name cannot end with a period."
            Dim OldFull As String = Path.GetFullPath(Info.Rows(Index).FullPath)
            Dim NewFull As String = Path.Combine(Path.GetDirectoryName(OldFull), Wanted)
            ' An ordinal match means nothing changed. A case-only change skips the clash check
            ' below, because it targets the same file.
            If String.Equals(NewFull, OldFull, StringComparison.Ordinal) Then Return ""
            If Not String.Equals(NewFull, OldFull, StringComparison.OrdinalIgnoreCase) Then
                ' A partial ".!mt" file with the new name also counts as a clash.
                If File.Exists(NewFull) OrElse Directory.Exists(NewFull) OrElse File.Exists(NewFull & ".!mt") Then
                    Return "There is already something called " & Wanted & " here."
                End If
            End If
            ' The file may exist in finished or partial form, or not yet at all. If it is absent,
            ' nothing moves, but Relocated still records the new name.
            Dim Present As String = If(File.Exists(OldFull), OldFull, If(File.Exists(OldFull & ".!mt"), OldFull & ".!mt", ""))
            Dim Suffix As String = If(Present <> "" AndAlso TorrentFolder.IsPartialName(Present), ".!mt", "")
            ' LettingGo comes before the move. Kept undoes it on failure, and Relocated confirms
            ' it on success.
            FileChanges.LettingGo(If(Present <> "", Present, OldFull))
            Try
                If Present <> "" Then
                    Directory.CreateDirectory(Path.GetDirectoryName(NewFull))
                    File.Move(Present, NewFull & Suffix)
                End If
            Catch ex As Exception
                FileChanges.Kept(If(Present <> "", Present, OldFull))
                Return "It could not be renamed: " & ex.Message
            End Try
            FileChanges.Relocated(If(Present <> "", Present, OldFull), NewFull & Suffix)
            Return ""
        Catch ex As Exception
            Return "It could not be renamed: " & ex.Message
        End Try
    End Function

    Private Shared Sub Measure(One As Entry, At As DateTime)
        Dim Live As IList(Of ITorrentManagerFile) = One.Manager.Files
        Dim Skipped As HashSet(Of Integer) = One.Skipped
        Dim Wanted As Long = 0
        ' A new skip set resets the overall rate. LastWanted = -1 makes the next sample count as
        ' growth, because Wanted is never negative.
        If Not ReferenceEquals(Skipped, One.SampledSkipped) Then
            One.SampledSkipped = Skipped
            One.Whole.Reset()
            One.LastWanted = -1
        End If
        ' Math.Min guards against the live file list and the tracks differing in length.
        For I As Integer = 0 To Math.Min(Live.Count, One.Files.Length) - 1
            Dim Track As FileTrack = One.Files(I)
            Dim Current As ITorrentManagerFile = Live(I)
            Track.Whole = Track.Length = 0 OrElse Current.BitField.AllTrue
            ' Done is capped at Length - 1 until every piece is present. For example, Length 1000
            ' at 99.96% rounds to 1000 and is held at 999.
            Track.Done = If(Track.Whole, Track.Length, CLng(Math.Min(CDbl(Track.Length - 1), Math.Round(Track.Length * Current.BitField.PercentComplete / 100))))
            Track.FullPath = Current.DownloadCompleteFullPath
            ' Exchange clears the flag atomically, so each request resets the rate exactly once.
            If Interlocked.Exchange(Track.Forget, 0) = 1 Then
                Track.Rate.Reset()
            End If
            Track.Rate.Sample(Track.Done, At)
            If Not Skipped.Contains(I) Then
                Wanted += Track.Done
            End If
        Next
        ' LastGrowth moves only when wanted bytes rise. SoftQuiet times idleness from it.
        If Wanted > One.LastWanted Then
            One.LastGrowth = At
        End If
        One.LastWanted = Wanted
        One.Whole.Sample(Wanted, At)
        Account(One)
    End Sub

    Private Shared Function WantedWhole(One As Entry) As Boolean
        Dim Skipped As HashSet(Of Integer) = One.Skipped
        Dim Wanted As Boolean = False
        For I As Integer = 0 To One.Files.Length - 1
            If Not Skipped.Contains(I) Then
                Wanted = True
                If Not One.Files(I).Whole Then Return False
            End If
        Next
        ' This is False when every file is skipped, so an all-skipped torrent never finishes.
        Return Wanted
    End Function

    Private Shared Sub Finish(One As Entry)
        ' Noted is set before any write, and Finished is raised even if saving the facts fails.
        ' Handler exceptions are swallowed.
        One.Noted = True
        Try
            Dim Info As TorrentFolder.Facts = TorrentFolder.Read(One.Folder)
            Info.Complete = True
            Info.Paused = False
            One.FinishedAt = DateTime.UtcNow
            Info.FinishedTicks = One.FinishedAt.Ticks
            TorrentFolder.Write(One.Folder, Info)
            SaveResumeAsync(One)
            DocumentFaces.Refreshed(One.Folder)
        Catch ex As Exception
        End Try
        Try
            RaiseEvent Finished(One.Folder)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function TargetReached(Mode As DownloadSettings.ShareModes, Ratio As Double, Hours As Integer, Sent As Long, Size As Long, FinishedUtc As DateTime, NowUtc As DateTime) As Boolean
        Select Case Mode
            Case DownloadSettings.ShareModes.Never
                Return True
            Case DownloadSettings.ShareModes.Always
                Return False
            Case DownloadSettings.ShareModes.Hours
                ' Hours mode is never reached before a finish time is recorded.
                Return FinishedUtc <> DateTime.MinValue AndAlso (NowUtc - FinishedUtc).TotalHours >= Hours
            Case Else
                ' A ratio of zero or less is never reached. For example, Ratio 1.5 on 2 GB needs 3
                ' GB sent.
                Return Ratio > 0 AndAlso Sent >= Ratio * Size
        End Select
    End Function

    Public Shared Function SentSoFar(Folder As String) As Long
        Try
            Dim One As Entry = Nothing
            SyncLock Lock
                Entries.TryGetValue(Normal(Folder), One)
            End SyncLock
            If One IsNot Nothing Then
                Account(One)
                Return One.Sent
            End If
            Return TorrentFolder.Read(Folder).SentBytes
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Shared Sub Account(One As Entry)
        ' Locked per entry because both SentSoFar and Measure call this.
        SyncLock One
            Dim Total As Long = One.Manager.Monitor.DataBytesSent
            Dim Delta As Long = Total - One.LastMonitor
            ' The monitor counter went backwards, so it restarted. Its whole total is new upload.
            ' For example, last 500 and now 200 adds 200.
            If Delta < 0 Then
                Delta = Total
            End If
            One.Sent += Delta
            One.LastMonitor = Total
        End SyncLock
    End Sub

    Private Shared Function SoftQuiet(One As Entry, Now_ As DateTime) As Boolean
        If Not ReleasesPaused Then Return False
        ' Quiet time counts from the later of the last growth and the pause.
        Dim Since As DateTime = If(One.LastGrowth > One.PausedAt, One.LastGrowth, One.PausedAt)
        Return (Now_ - Since).TotalSeconds >= IdleSeconds
    End Function

    Private Shared Function Working(One As Entry) As Boolean
        ' A soft entry counts as working until it has been quiet for IdleSeconds.
        If One.Soft Then
            Return Not SoftQuiet(One, DateTime.UtcNow)
        End If
        Select Case One.Manager.State
            Case TorrentState.Starting, TorrentState.Downloading, TorrentState.Seeding, TorrentState.Hashing, TorrentState.Metadata, TorrentState.FetchingHashes
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Sub AtExit(Sender As Object, E As EventArgs)
        Try
            ' Waits at most 4 seconds, so exit is not held up longer.
            Task.Run(Function() LetGo(True, False)).Wait(4000)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Shutdown()
        Try
            ' Waits at most 10 seconds.
            LetGo(True, False).Wait(10000)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function HeldWhy() As String
        Dim Needed As String = Limits.RequiredConnection
        ' An empty result means nothing is held.
        If String.IsNullOrEmpty(Needed) OrElse NetworkGuard.IsUp(Needed) Then
            Return ""
        ElseIf NetworkGuard.IsAnyVpn(Needed) Then
            Return "Held: " & NetworkGuard.NotConnected(Needed) & ". Connect one, then choose Download."
        Else
            Return "Held: " & NetworkGuard.NotConnected(Needed) & ". Connect it, then choose Download."
        End If
    End Function

    Public Shared ReadOnly Property WaitingForConnection As String
        Get
            SyncLock Lock
                Return If(Cut, NetworkGuard.Awaited(CutFor), "")
            End SyncLock
        End Get
    End Property

    Private Shared Function WaitingNow(Where As String) As String
        SyncLock Lock
            If Cut Then
                ' During start-up every folder waits. Otherwise only folders in Waiters do.
                If PendingStartUp OrElse Waiters.Contains(Where) Then
                    Return NetworkGuard.Awaited(CutFor)
                End If
            End If
        End SyncLock
        Return ""
    End Function

End Class
