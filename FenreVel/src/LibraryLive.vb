Imports System.Threading
Imports System.Collections.Concurrent

Public NotInheritable Class LibraryLive

    Private Sub New()
    End Sub

    ''' <summary>Raised on the main/UI thread after a library rescans.</summary>
    Public Shared Event Updated(Root As String)

    ' ------------------------------------------------------------- tuning --
    Public Shared Property Settle As Integer = 1500      ' quiet pause before rescanning
    Private Shared Started As Boolean = False
    Private Shared Context As SynchronizationContext = Nothing
    Private Shared ReadOnly Waiting As New Dictionary(Of String, List(Of String))(
        StringComparer.OrdinalIgnoreCase)               ' root -> touched paths
    Private Shared ReadOnly Lock As New Object()
    Private Shared Timer_ As Threading.Timer = Nothing

    ''' <summary>Wire the watcher into the live updater (idempotent).</summary>
    Public Shared Sub Start()
        If Started Then Return
        Started = True
        ' The context is captured here, so without one Updated is raised on the timer thread.
        Context = SynchronizationContext.Current
        ' Both paths are touched so that a move between libraries rescans both.
        AddHandler FileChanges.Moved, Sub(Old As String, New_ As String)
                                          Touched(Old)
                                          Touched(New_)
                                      End Sub
        AddHandler FileChanges.Gone, AddressOf Touched
        AddHandler FileChanges.Stayed, AddressOf Touched
    End Sub

    ''' <summary>Note that FullPath changed (created/removed/renamed). The owning
    ''' library re-reads after Settle of quiet; the library itself is checked
    ''' for lazily (cache, else a probe for the marker file).</summary>
    Public Shared Sub Touched(FullPath As String)
        Try
            Dim Root As String = RootOf(FullPath)
            If Root = "" Then Return
            SyncLock Lock
                Dim Bucket As List(Of String) = Nothing
                If Not Waiting.TryGetValue(Root, Bucket) Then
                    Bucket = New List(Of String)()
                    Waiting(Root) = Bucket
                End If
                ' Each root records at most 5000 paths, but extra touches still reset the timer.
                If Bucket.Count < 5000 Then Bucket.Add(FullPath)
                If Timer_ Is Nothing Then
                    ' The timer fires once (no period), and every later touch pushes it back by
                    ' Settle, so Drain runs only after Settle ms without any touch.
                    Timer_ = New Threading.Timer(AddressOf Drain, Nothing, Settle, Timeout.Infinite)
                Else
                    Timer_.Change(Settle, Timeout.Infinite)
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Drain(State As Object)
        Dim Batch As Dictionary(Of String, List(Of String))
        SyncLock Lock
            ' The batch is copied and cleared under the lock so Refresh runs unlocked; touches
            ' arriving during a drain go into the next batch.
            Batch = New Dictionary(Of String, List(Of String))(Waiting, StringComparer.OrdinalIgnoreCase)
            Waiting.Clear()
        End SyncLock
        For Each KV As KeyValuePair(Of String, List(Of String)) In Batch
            Try
                ' A failing root is skipped without stopping the others.
                If LibraryScan.Refresh(KV.Key, KV.Value).Changed Then Announce(KV.Key)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>Raise <see cref="Updated"/> after an explicit foreground re-read
    ''' (mediascan) so it drives the same redraw as a background drain.</summary>
    Public Shared Sub Announced(Root As String)
        If Not String.IsNullOrWhiteSpace(Root) Then Announce(Root)
    End Sub

    Private Shared Sub Announce(Root As String)
        If Context IsNot Nothing Then
            Context.Post(Sub(State) RaiseEvent Updated(Root), Nothing)
        Else
            RaiseEvent Updated(Root)
        End If
    End Sub

    ' ------------------------------------------------- known libraries cache --
    Private Shared ReadOnly Known As New ConcurrentDictionary(Of String, KeyValuePair(Of String, Long))(
        StringComparer.OrdinalIgnoreCase)
    ''' <summary>Drop the remembered "this folder is/isn't a library" answers
    ''' (call on import/remove/mediascan so changes re-probe immediately).</summary>
    Public Shared Sub Forget()
        Known.Clear()
    End Sub

    ''' <summary>The nearest ancestor of FullPath that contains a
    ''' library marker, or "" if none — bounded so a stray path can't walk forever.</summary>
    Public Shared Function RootOf(FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse MusicLibrary.IsRemote(FullPath) Then Return ""
            ' The trailing separator is trimmed so a folder path starts from its parent, not
            ' itself.
            Dim Dir As String = IO.Path.GetDirectoryName(FullPath.TrimEnd(IO.Path.DirectorySeparatorChar))
            Dim I As Integer = 1
            Do Until String.IsNullOrEmpty(Dir)
                If HasLibrary(Dir) Then
                    ' A drive root such as "C:\" keeps its separator; any other folder is returned
                    ' without a trailing one.
                    Return If(String.Equals(IO.Path.GetPathRoot(Dir), Dir, StringComparison.OrdinalIgnoreCase), Dir, Dir.TrimEnd(IO.Path.DirectorySeparatorChar))
                End If
                Dir = IO.Path.GetDirectoryName(Dir)
                I += 1
                ' At most five ancestor folders are probed.
                If I > 5 Then Exit Do                       ' a library is a shallow folder
            Loop
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ' LibraryLive owns its cache — a pure stat of the marker, answered once per
    ' enclosing folder (time-bounded), so classifying never depends on a
    ' marker parse having succeeded.
    Private Shared Function HasLibrary(Folder As String) As Boolean
        Dim Now_ As Long = Net48.TickCount64
        Dim Hit As KeyValuePair(Of String, Long) = Nothing
        ' The key holds the folder when a marker was found and "" when not; the value is the tick
        ' at which the answer expires.
        If Known.TryGetValue(Folder, Hit) AndAlso Hit.Value > Now_ Then Return Hit.Key <> ""
        Dim R As Boolean = False
        Try
            R = IO.File.Exists(MusicLibrary.At(Folder))
        Catch ex As Exception
        End Try
        ' The whole cache is dropped once it passes 8192 folders, which keeps it bounded.
        If Known.Count > 8192 Then Known.Clear()
        ' Positive answers are kept for 600000 ms (10 minutes), negative ones for 60000 ms (1
        ' minute), so a newly added marker is noticed within a minute.
        Known(Folder) = New KeyValuePair(Of String, Long)(If(R, Folder, ""), Now_ + If(R, 600000L, 60000L))
        Return R
    End Function
End Class
