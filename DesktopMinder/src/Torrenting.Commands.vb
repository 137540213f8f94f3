Option Strict On

Imports FenreVel
Imports MonoTorrent
Imports System.Threading

Partial Public NotInheritable Class Torrenting

    ''' <summary>
    ''' The settings that downloads are made with.
    ''' </summary>
    Public NotInheritable Class Limits

        Public Shared Property DownloadBytesPerSecond As Integer = 0

        Public Shared Property UploadBytesPerSecond As Integer = 0

        Public Shared Property Mode As DownloadSettings.ShareModes = DownloadSettings.ShareModes.Ratio

        Public Shared Property ShareHours As Integer = 24

        Public Shared Property KeepSharing As Boolean = False

        Public Shared Property ResumeUnfinished As Boolean = False

        Public Shared Property FilesAtOnce As Integer = 3

        Public Shared Property Port As Integer = DownloadSettings.DefaultPort

        Public Shared Property FindPeersWidely As Boolean = True

        Public Shared Property PreferEncryption As Boolean = True

        Public Shared Property OpenThePort As Boolean = True

        Public Shared Property Connections As Integer = 100

        Public Shared Property UploadSlots As Integer = 4

        Public Shared Property DiskCacheBytes As Integer = 8388608

        Public Shared Property OpenFiles As Integer = 20

        Public Shared Property SeedRatio As Double = 1

        Public Shared Property RequiredConnection As String = ""

        Private Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' What one line of the list on the page holds: what it is called,
    ''' how big it is and how much of it is here, what it is doing, the
    ''' speed and the time left, and where its file is.
    ''' </summary>
    Public NotInheritable Class RowInfo

        ''' <summary>
        ''' What the file is called.
        ''' </summary>
        Public Property Name As String = ""

        ''' <summary>
        ''' How long the file is, in bytes.
        ''' </summary>
        Public Property Length As Long = 0

        ''' <summary>
        ''' How many bytes of it are here.
        ''' </summary>
        Public Property Done As Long = 0

        ''' <summary>
        ''' What it is doing.
        ''' </summary>
        Public Property State As String = ""

        ''' <summary>
        ''' The speed it is going at, in bytes a second.
        ''' </summary>
        Public Property BytesPerSecond As Double = 0

        ''' <summary>
        ''' The time left, if it is known.
        ''' </summary>
        Public Property Eta As TimeSpan? = Nothing

        ''' <summary>
        ''' Where the file is.
        ''' </summary>
        Public Property FullPath As String = ""

        Public Property FilesText As String = ""

        ''' <summary>
        ''' Whether this is a folder of a torrent, or one file of it.
        ''' </summary>
        Public Property IsFolder As Boolean = False

        ''' <summary>
        ''' Whether it is not to be fetched.
        ''' </summary>
        Public Property Skipped As Boolean = False

        ''' <summary>
        ''' Whether all of it is here.
        ''' </summary>
        Public ReadOnly Property Complete As Boolean
            Get
                ' A zero-length row is complete with nothing here, and Done beyond Length counts
                ' as complete too.
                Return (Length = 0) OrElse (Done >= Length)
            End Get
        End Property

        ''' <summary>
        ''' The fraction of it that is here, from 0 to 1.
        ''' </summary>
        Public ReadOnly Property Fraction As Double
            Get
                ' No length, or a negative one, counts as all here.
                If Length <= 0 Then
                    Return 1
                End If

                ' Clamped to 0..1: Done 25 of 100 gives 0.25, and Done 150 of 100 gives 1.
                Return Math.Min(1, Math.Max(0, CDbl(Done) / CDbl(Length)))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' What the page shows one torrent as: the whole folder first, then
    ''' every file below.
    ''' </summary>
    Partial Public NotInheritable Class Summary

        ''' <summary>
        ''' The name of the thing.
        ''' </summary>
        Public Property Name As String = ""

        ''' <summary>
        ''' How far the torrent has come in fetching it.
        ''' </summary>
        Public Property Phase As Torrenting.Phases = Torrenting.Phases.Preview

        ''' <summary>
        ''' The whole folder first, then the files of the torrent.
        ''' </summary>
        Public Property Rows As New List(Of RowInfo)

        Public Property DownBytesPerSecond As Double = 0

        Public Property UpBytesPerSecond As Double = 0

        Public Property Eta As TimeSpan? = Nothing

        Public Property Folder As String = ""

        Public Property Problem As String = ""

        Public Property WaitingFor As String = ""

        ''' <summary>
        ''' How many files this is fetching at the same time.
        ''' </summary>
        Public Property FilesAtOnce As Integer = 3

        ''' <summary>
        ''' How many rows are not skipped.
        ''' </summary>
        Public ReadOnly Property FilesWanted As Integer
            Get
                ' Counts every row in Rows, whatever its kind.
                Return Rows.Where(Function(R) Not R.Skipped).Count()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Forgets the downloads of the known folders that any of
    ''' <paramref name="Paths"/> names; a folder that is no download any
    ''' more is forgotten on the page too.
    ''' </summary>
    Private Shared Sub ForgetStale(Paths As IEnumerable(Of String))

        For Each Where In KnownFolders()
            ' A folder that fails is skipped, so the others are still handled.
            Try
                If Not Paths.Any(Function(Path) PathsMatch(Where, Path)) Then
                    Continue For
                End If

                TorrentFolder.Forget(Where)

                ' Only a folder that is gone, is no download folder, or has no recipe is dropped
                ' from the page. A folder that still qualifies stays listed.
                If Not (IO.Directory.Exists(Where) AndAlso TorrentFolder.IsDownloadFolder(Where) AndAlso (TorrentFolder.RecipeOf(Where) <> "")) Then
                    Forget(Where)
                    DocumentFaces.Refreshed(Where)
                End If
            Catch ex As Exception
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Whether one path is the other, or lies in it.
    ''' </summary>
    Private Shared Function PathsMatch(Where As String, Other As String) As Boolean
        Return FileChanges.Within(Where, Other) OrElse FileChanges.Within(Other, Where)
    End Function

    ''' <summary>
    ''' The longest time left among those of
    ''' <paramref name="Everything_"/> that are running.
    ''' </summary>
    Public Shared Function LongestEta(Everything_ As IEnumerable(Of Summary)) As TimeSpan?

        LongestEta = Nothing

        For Each Work_ In Everything_
            ' Only running summaries with a known time count. The result is Nothing if there are
            ' none.
            If Work_.Running AndAlso Work_.Eta.HasValue AndAlso
               (Not LongestEta.HasValue OrElse Work_.Eta.Value > LongestEta.Value) Then
                LongestEta = Work_.Eta
            End If
        Next

    End Function

    ''' <summary>
    ''' Whether a download into the folder is working right now.
    ''' </summary>
    Public Shared Function IsActive(Folder As String) As Boolean

        Try
            Dim Kept As Entry = Nothing

            SyncLock Lock
                ' The key is normalised, so different spellings of one folder find the same entry.
                Entries.TryGetValue(Normal(Folder), Kept)
            End SyncLock

            Return (Kept IsNot Nothing) AndAlso Working(Kept)
        Catch ex As Exception
            ' Any error answers "not active".
            Return False
        End Try

    End Function

    ''' <summary>
    ''' What the Download button should say for <paramref name="Seen"/>,
    ''' its tip, and whether it should be on at all - if not, why.
    ''' </summary>
    Public Shared Function VerbFor(Seen As Summary) As VerbState
        Dim State As New VerbState

        If Seen Is Nothing Then
            '  There is no torrent.
            State.Tip = DownloadTip(False)
            State.Enabled = False
            State.Why = "There is no torrent to download."

            Return State
        End If

        Dim AlreadyHere = (Seen.Folder <> "")

        ' Rows.Count > 0 keeps an empty summary from counting as all unchecked. While it is
        ' running, Pause is still offered so the download can be stopped.
        If (Seen.Rows.Count > 0) AndAlso (Seen.FilesWanted = 0) Then
            '  Every file is unchecked.
            If Seen.Running Then
                State.Verb = Verbs.Pause
                State.Label = PauseLabel
                State.Tip = PauseTip
            Else
                State.Tip = DownloadTip(AlreadyHere)
                State.Enabled = False
                State.Why = NothingCheckedWhy
            End If
        Else
            Select Case Seen.Phase
                ' This range depends on the order of Phases. Reordering that enum changes which
                ' phases offer Accept.
                Case Phases.Sharing To Phases.SharingEnded
                    State.Verb = Verbs.Accept
                    State.Label = AcceptLabel

                    ' For example, with 5 rows of which 3 are wanted, the tip ends ", and the 2
                    ' unchecked files are deleted for good.".
                    Dim Unwanted = (Seen.Rows.Count - Seen.FilesWanted)
                    State.Tip = "Make this an ordinary folder of the files you wanted: the torrent file and the notes about the download are deleted and sharing stops" & If(Unwanted > 0,
                                    ", and the " & Unwanted.ToString() & " unchecked " & If(Unwanted = 1, "file is", "files are") & " deleted for good.",
                                    ".")

                Case Else
                    If Seen.Running Then
                        State.Verb = Verbs.Pause
                        State.Label = PauseLabel
                        State.Tip = PauseTip
                    Else
                        State.Tip = DownloadTip(AlreadyHere)
                    End If
            End Select
        End If

        Return State
    End Function

    Private Shared Function DownloadTip(HasFolder As Boolean) As String

        If Not HasFolder Then
            Return "Make a folder for these files beside this one and fetch them into it."
        Else
            Return "Fetch the files that are still missing."
        End If

    End Function

    ''' <summary>
    ''' Whether the folder is being made an ordinary folder right now.
    ''' </summary>
    Public Shared Function IsAccepting(Folder As String) As Boolean
        ' A blank folder is never accepting, and Normal is not called on it.
        If String.IsNullOrWhiteSpace(Folder) Then
            Return False
        End If

        SyncLock Accepting
            Return Accepting.Contains(Normal(Folder))
        End SyncLock
    End Function

    ''' <summary>
    ''' Why not every wanted file of <paramref name="Listed"/> is whole
    ''' in <paramref name="Where"/> - "" if they all are.
    ''' </summary>
    Private Shared Function WhyNotWhole(Where As String, Listed As Torrent, Skips As ISet(Of Integer),
                                        Names As IDictionary(Of Integer, String)) As String

        For File = 0 To Listed.Files.Count - 1
            ' Skipped files and empty files are not checked, so an empty file need not exist at
            ' all.
            If Skips.Contains(File) OrElse (Listed.Files(File).Length <= 0) Then
                Continue For
            End If

            Dim Full_ = TorrentFolder.PlaceOf(Where, Listed.Files(File).Path, File, Names)

            Try
                ' A file counts as whole when it exists with exactly the listed length.
                If IO.File.Exists(Full_) AndAlso (New IO.FileInfo(Full_).Length = Listed.Files(File).Length) Then
                    Continue For
                End If
            Catch ex As Exception
                ' The first file that fails ends the search, and its path is shown with
                ' backslashes.
                Return Listed.Files(File).Path.Replace("/"c, "\"c) & " cannot be looked at: " & ex.Message
            End Try

            Return Listed.Files(File).Path.Replace("/"c, "\"c) & " has not all arrived yet."
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Why the file <paramref name="FullPath"/> in
    ''' <paramref name="Where"/> cannot be deleted right now - "" if it
    ''' can.
    ''' </summary>
    Private Shared Function CannotDelete(Where As String, FullPath As String) As String

        Try
            ' A file that is not there counts as deletable.
            If Not IO.File.Exists(FullPath) Then
                Return ""
            End If

            ' Opening with FileShare.None succeeds only while no other handle holds the file. The
            ' stream is closed at once, so this test leaves nothing open, and a refusal goes to
            ' Unable as the reason.
            Using CheckLock = New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using

            Return ""
        Catch ex As Exception
            Return Unable(Where, FullPath, ex)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the file <paramref name="FullPath"/> in
    ''' <paramref name="Where"/>, and every folder holding it that is
    ''' empty then, up to <paramref name="Where"/>.
    ''' </summary>
    ''' <param name="Done">
    ''' Whether the file was deleted.
    ''' </param>
    Private Shared Function DeleteFor(Where As String, FullPath As String, ByRef Done As Boolean) As String

        Done = False

        Try
            ' Only files inside Where are deleted, and never Where itself. Where is compared as
            ' given, so it must already be in the Normal form.
            If Not FileChanges.Within(FullPath, Where) OrElse String.Equals(Normal(FullPath), Where, StringComparison.OrdinalIgnoreCase) Then
                Return ""
            End If

            If Not IO.File.Exists(FullPath) Then
                Return ""
            End If

            IO.File.Delete(FullPath)
            ' Done stays True even if an error follows, because the file itself is already gone.
            Done = True

            Dim Container = IO.Path.GetDirectoryName(FullPath)

            ' Walks up the folders holding the file, deleting each one left empty. It stops at
            ' Where, which is never deleted, at the first folder that still holds anything, or at
            ' the first error.
            Do While Not String.IsNullOrEmpty(Container) AndAlso
                     FileChanges.Within(Container, Where) AndAlso
                     (Not String.Equals(Normal(Container), Where, StringComparison.OrdinalIgnoreCase))
                Try
                    ' A folder with anything left in it stops the walk, since the folders above it
                    ' cannot be empty either.
                    If IO.Directory.EnumerateFileSystemEntries(Container).Any() Then
                        Exit Do
                    End If

                    IO.Directory.Delete(Container)
                Catch ex As Exception
                    Exit Do
                End Try

                Container = IO.Path.GetDirectoryName(Container)
            Loop

            Return ""
        Catch ex As Exception

            Return Unable(Where, FullPath, ex)
        End Try

    End Function

    Private Shared Function Unable(Where As String, FullPath As String, ex As Exception) As String

        ' The name is given relative to Where: with Where "C:\D" and FullPath "C:\D\a\b.txt",
        ' Substring(5) gives "a\b.txt". Math.Min keeps Substring in range when FullPath is no
        ' longer than Where.
        Dim File_ = If(FileChanges.Within(FullPath, Where), FullPath.Substring(Math.Min(FullPath.Length, Where.Length + 1)), IO.Path.GetFileName(FullPath))

        If TypeOf ex Is UnauthorizedAccessException Then
            Return File_ & " cannot be deleted: access to it is denied."
        ElseIf TypeOf ex Is IO.IOException Then
            Return File_ & " cannot be deleted: another program is using it."
        Else
            Return File_ & " cannot be deleted: " & ex.Message
        End If

    End Function

    ''' <summary>
    ''' Deletes one file: "" when it is gone or was never there, else why it cannot be.
    ''' </summary>
    ''' <param name="Deleted">
    ''' Whether this call deleted it.
    ''' </param>
    Private Shared Function TryDelete(FullPath As String, Optional ByRef Deleted As Boolean = False) As String
        Deleted = False
        Try
            If Not IO.File.Exists(FullPath) Then Return ""
            IO.File.SetAttributes(FullPath, IO.FileAttributes.Normal)
            IO.File.Delete(FullPath)
            Deleted = True
            Return ""
        Catch ex As Exception
            Return Unable(IO.Path.GetDirectoryName(FullPath), FullPath, ex)
        End Try
    End Function

    ''' <summary>
    ''' Counts one more or one less wait on <paramref name="Cover"/>,
    ''' and shows the wait cursor on it while any wait is counted.
    ''' </summary>
    Private Shared Sub Waiting(Cover As Control, On_ As Boolean)
        Try
            If (Cover Is Nothing) OrElse (Cover.IsDisposed) OrElse (Not GuardsCommands) Then
                Return
            End If

            SyncLock WaitCounts
                Dim Asked = 0
                WaitCounts.TryGetValue(Cover, Asked)
                ' The count never goes below zero, so an extra "off" without an "on" leaves it at
                ' 0. At 0 the control is removed, so only controls with a wait stay in WaitCounts.
                Asked = Math.Max(0, Asked + If(On_, 1, -1))

                If Asked = 0 Then
                    WaitCounts.Remove(Cover)
                Else
                    WaitCounts(Cover) = Asked
                End If
            End SyncLock

            ' UseWaitCursor is set on the control's own thread. BeginInvoke posts the change
            ' without blocking this thread.
            If Cover.IsHandleCreated AndAlso (Cover.InvokeRequired) Then
                Cover.BeginInvoke(Sub() ShowWaiting(Cover))
            Else
                ShowWaiting(Cover)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the wait cursor on <paramref name="Cover"/> while any wait
    ''' on it is counted.
    ''' </summary>
    Private Shared Sub ShowWaiting(Cover As Control)
        Try
            If Cover.IsDisposed Then
                Return
            End If

            Dim Needed = 0

            SyncLock WaitCounts
                ' The count is read when this runs, not when it was posted, so calls that were
                ' queued out of order still show the latest count.
                WaitCounts.TryGetValue(Cover, Needed)
            End SyncLock

            Cover.UseWaitCursor = (Needed > 0)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The form of <paramref name="Owner"/>, or Owner itself if it has
    ''' none - or Nothing if it is closed.
    ''' </summary>
    Private Shared Function WindowOf(Owner As Control) As Control
        Try
            ' For a control on a form this is the form; for one on no form it is the control
            ' itself.
            Return If(Owner Is Nothing OrElse Owner.IsDisposed, Nothing, If(Owner.FindForm(), Owner))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks <paramref name="Key"/> as being <paramref name="Being"/>,
    ''' unless something is being done on it or on every folder already;
    ''' then says so and returns False.
    ''' </summary>
    Private Shared Function BeginCommand(Key As String, Being As String, Optional Whose As String = "") As Boolean

        ' Without the guard every command may start and nothing is recorded, so EndCommand then
        ' has nothing to remove.
        If Not GuardsCommands Then
            Return True
        End If

        Dim Why_ As String = ""

        ' Checking and recording under one lock keeps two callers from both starting on the same
        ' key.
        SyncLock Commands
            Dim Doing_ = ""

            If Commands.TryGetValue(Key, Doing_) Then
                ' For example, a key ending in "Film" that is already recorded gives "Film is
                ' being " followed by the recorded text and " already.".
                Why_ = If(Whose = "", System.IO.Path.GetFileName(Key) & " is", Whose) & " being " & Doing_ & " already."
            ElseIf Key <> "*" AndAlso (Commands.ContainsKey("*")) Then
                Why_ = System.IO.Path.GetFileName(Key) & " is being " & (Commands("*")) & " with the others already."
            Else
                Commands(Key) = Being
            End If
        End SyncLock

        If Why_ <> "" Then
            ' Said after the lock is released, so Say never runs while Commands is held.
            Say.Invoke(Why_, True)

            Return False
        End If

        Return True
    End Function

    Private Shared Sub EndCommand(Key As String)
        SyncLock Commands
            Commands.Remove(Key)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Whether something is being done on this folder, or on every
    ''' folder, right now.
    ''' </summary>
    Public Shared Function IsBusy(Folder As String) As Boolean

        SyncLock Commands
            ' A folder is busy also while a command on every folder runs.
            Return Commands.ContainsKey(Normal(Folder)) OrElse (Commands.ContainsKey("*"))
        End SyncLock
    End Function

    Private Shared Sub RaiseListChanged()
        Try
            ' Errors from handlers are swallowed so that they never reach the code that changed
            ' the list.
            RaiseEvent ListChanged()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub SaidOnStrip(Words As String, Result As Boolean)
        Try
            If Result Then
                MailChecks.TellFromAnywhere(Words)
            ElseIf Thread.CurrentThread Is Document_Base.Drawing Then
                MailChecks.Working(Words)
            Else
                MailChecks.TellFromAnywhere(Words)
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
