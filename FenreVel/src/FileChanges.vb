Imports System.Threading

''' <summary>
''' Where the program tells itself of the files it moves, renames and deletes, so that every pane,
''' player and list that holds one of them follows. Before a file is moved it is let go: those
''' that hold it open release it (Releasing). Afterwards it has moved (Moved), gone (Gone), or
''' stayed where it was after all (Stayed).
''' </summary>
Public NotInheritable Class FileChanges

    Private Sub New()
    End Sub

    Public Shared Event Releasing(FullPath As String)
    Public Shared Event Moved(OldPath As String, NewPath As String)
    Public Shared Event Gone(FullPath As String)
    Public Shared Event Stayed(FullPath As String)

    ' The drawing thread first listened on, where the notices after a change are raised.
    Private Shared Context As SynchronizationContext = Nothing

    ' The paths let go and not yet settled, once for each letting go.
    Private Shared ReadOnly LetGo As New List(Of String)

    ''' <summary>
    ''' Starts listening. The first drawing thread that listens keeps the notices after a change
    ''' (Moved, Gone, Stayed), so they are raised there whatever thread made the change; Releasing
    ''' is raised at once on the thread letting go, because the holders must let go before the
    ''' change is made.
    ''' </summary>
    Public Shared Sub Listening()
        If Context Is Nothing Then Context = SynchronizationContext.Current
    End Sub

    ''' <summary>The file or folder is about to be moved, renamed or deleted: its holders let go.</summary>
    Public Shared Sub LettingGo(FullPath As String)
        If String.IsNullOrEmpty(FullPath) Then Return
        SyncLock LetGo
            LetGo.Add(FullPath)
        End SyncLock
        RaiseEvent Releasing(FullPath)
    End Sub

    ''' <summary>
    ''' Lets the file or folder go, then waits up to Milliseconds for nothing to hold it open.
    ''' </summary>
    Public Shared Sub LettingGoAndWait(FullPath As String, Milliseconds As Integer)
        LettingGo(FullPath)
        Dim Clock = Stopwatch.StartNew()
        Do While Held(FullPath) AndAlso Clock.ElapsedMilliseconds < Milliseconds
            Thread.Sleep(50)
        Loop
    End Sub

    ' Whether a file, or any file in the folder, is still open somewhere.
    Private Shared Function Held(FullPath As String) As Boolean
        Try
            Dim Files = If(IO.Directory.Exists(FullPath),
                           IO.Directory.EnumerateFiles(FullPath, "*", IO.SearchOption.AllDirectories),
                           If(IO.File.Exists(FullPath), {FullPath}, Array.Empty(Of String)()))
            For Each One In Files
                Try
                    Using IO.File.Open(One, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                    End Using
                Catch ex As IO.IOException
                    Return True
                Catch ex As UnauthorizedAccessException
                    ' A read-only file is not held for all that.
                End Try
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>What was let go stayed where it was.</summary>
    Public Shared Sub Kept(FullPath As String)
        Settled(FullPath)
        Told(Sub() RaiseEvent Stayed(FullPath))
    End Sub

    ''' <summary>The file or folder at OldPath is now at NewPath.</summary>
    Public Shared Sub Relocated(OldPath As String, NewPath As String)
        Settled(OldPath)
        Told(Sub() RaiseEvent Moved(OldPath, NewPath))
    End Sub

    ''' <summary>The file or folder is gone.</summary>
    Public Shared Sub Removed(FullPath As String)
        Settled(FullPath)
        Told(Sub() RaiseEvent Gone(FullPath))
    End Sub

    Private Shared Sub Settled(FullPath As String)
        SyncLock LetGo
            Dim At = LetGo.FindIndex(Function(One) String.Equals(One, FullPath, StringComparison.OrdinalIgnoreCase))
            If At >= 0 Then LetGo.RemoveAt(At)
        End SyncLock
    End Sub

    Private Shared Sub Told(Notice As Action)
        Dim There = Context
        If There Is Nothing OrElse SynchronizationContext.Current Is There Then
            Notice()
        Else
            There.Post(Sub(State) Notice(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Whether something in or around the path has been let go and not yet settled: it is being
    ''' moved, renamed or deleted.
    ''' </summary>
    Public Shared Function Adjusting(FullPath As String) As Boolean
        SyncLock LetGo
            Return LetGo.Any(Function(One) Within(One, FullPath) OrElse Within(FullPath, One))
        End SyncLock
    End Function

    ''' <summary>Whether the path is the folder itself or lies anywhere in it.</summary>
    Public Shared Function Within(FullPath As String, Folder As String) As Boolean
        If String.IsNullOrEmpty(FullPath) OrElse String.IsNullOrEmpty(Folder) Then Return False
        Dim Root = Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim Path = FullPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        If String.Equals(Path, Root, StringComparison.OrdinalIgnoreCase) Then Return True
        Return Path.Length > Root.Length AndAlso
               Path.StartsWith(Root, StringComparison.OrdinalIgnoreCase) AndAlso
               (Path(Root.Length) = IO.Path.DirectorySeparatorChar OrElse Path(Root.Length) = IO.Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' The path once OldRoot has become NewRoot: C:\A\B\c.mp3 with C:\A moved to D:\X gives
    ''' D:\X\B\c.mp3. A path outside OldRoot comes back as it was.
    ''' </summary>
    Public Shared Function Rebased(FullPath As String, OldRoot As String, NewRoot As String) As String
        If Not Within(FullPath, OldRoot) Then Return FullPath
        Dim Root = OldRoot.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim Rest = FullPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).Substring(Root.Length)
        Return NewRoot.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & Rest
    End Function

End Class
