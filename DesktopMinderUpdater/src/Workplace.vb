' Derives every path the updater uses from one install folder, placing all its own files under a
' work folder inside it, and guards paths read from the update list so they cannot leave their
' base folder. It loads and saves the install state as JSON, keeps a self-trimming log, and hashes
' installed files with SHA-256. HashOfInstalled reuses and refreshes the cached hashes inside the
' state it is given, so new entries persist only once that state is passed to SaveState.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Encoding
Imports System.Text.Json

Public NotInheritable Class Workplace

    Public ReadOnly Property Install As String
        Get
            Return _Install
        End Get
    End Property
    Dim _Install As String

    Public ReadOnly Property Work As String
        Get
            Return _Work
        End Get
    End Property
    Dim _Work As String

    Public ReadOnly Property Downloads As String
        Get
            Return _Downloads
        End Get
    End Property
    Dim _Downloads As String

    Public ReadOnly Property Stage As String
        Get
            Return _Stage
        End Get
    End Property
    Dim _Stage As String

    Public ReadOnly Property ReadyFile As String
        Get
            Return _ReadyFile
        End Get
    End Property
    Dim _ReadyFile As String

    Public ReadOnly Property StateFile As String
        Get
            Return _StateFile
        End Get
    End Property
    Dim _StateFile As String

    Public ReadOnly Property JournalFile As String
        Get
            Return _JournalFile
        End Get
    End Property
    Dim _JournalFile As String

    Public ReadOnly Property LogFile As String
        Get
            Return _LogFile
        End Get
    End Property
    Dim _LogFile As String

    'The three folders and the files created there for later use
    Public Sub New(InstallFolder As String)
        ' GetFullPath makes the folder absolute, and the trailing separator is trimmed so C:\App\
        ' and C:\App yield the same Install.
        _Install = IO.Path.GetFullPath(InstallFolder).TrimEnd(IO.Path.DirectorySeparatorChar)
        _Work = IO.Path.Combine(Install, ComponentList.WorkFolder)
        _Downloads = IO.Path.Combine(Work, "download")
        _Stage = IO.Path.Combine(Work, "stage")
        _ReadyFile = IO.Path.Combine(Work, "ready.json")
        _StateFile = IO.Path.Combine(Work, "state.json")
        _JournalFile = IO.Path.Combine(Work, "journal.txt")
        _LogFile = IO.Path.Combine(Work, "updater.log")
    End Sub

    'The same path, with the folders replaced with the slashes from the updatelist
    Public Function StagedPath(Relative As String) As String
        Return Within(Stage, Relative)
    End Function

    'Combine a path from the updatelist with a folder, refusing any that ends up outside it
    Private Shared Function Within(Base As String, Relative As String) As String
        ' List paths use forward slashes, turned here into the platform separator; if Relative is
        ' rooted, Combine returns it alone, and the check below rejects it unless it lies under
        ' Base.
        Dim combined = IO.Path.Combine(Base, Relative.Replace("/"c, IO.Path.DirectorySeparatorChar))
        ' The root ends in exactly one separator so a sibling such as C:\App2 cannot pass a prefix
        ' test against C:\App.
        Dim root = IO.Path.GetFullPath(Base).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        ' GetFullPath resolves .. segments, so Base C:\App\stage with Relative ../x becomes
        ' C:\App\x and throws; case is ignored.
        If Not IO.Path.GetFullPath(combined).StartsWith(root, StringComparison.OrdinalIgnoreCase) Then _
            Throw New IO.InvalidDataException("Path outside its folder: " & Relative)
        ' The combined path is returned without normalising; the full form serves only the check.
        Return combined
    End Function

    'Get the state file that has tha last build, the last hashes seen, which cab
    Public Function LoadState() As InstallState
        Try
            If IO.File.Exists(StateFile) Then
                ' Nothing options gives default serializer settings, matching the plain Serialize
                ' call in SaveState.
                Dim state As InstallState = JsonSerializer.Deserialize(Of InstallState)(
                    IO.File.ReadAllText(StateFile, UTF8), CType(Nothing, JsonSerializerOptions))
                If state IsNot Nothing Then
                    'Missing lists are restored empty
                    If state.Hashes Is Nothing Then _
                        state.Hashes = New Dictionary(Of String, SeenHash)(StringComparer.OrdinalIgnoreCase)
                    If state.Applied Is Nothing Then state.Applied = New List(Of String)
                    ' Copying the dictionary makes its keys case-insensitive; stored keys
                    ' differing only by case make the copy throw, which the catch turns into an
                    ' empty state.
                    Return New InstallState With {
                        .LastMade = state.LastMade, .LastBuilt = state.LastBuilt, .Version = state.Version,
                             .Applied = state.Applied,
                        .Hashes = New Dictionary(Of String, SeenHash)(state.Hashes, StringComparer.OrdinalIgnoreCase)}
                End If
            End If
        Catch ex As Exception
            'Corrupt or missing state is treated as no state
        End Try
        ' Reached when the file is absent, holds JSON null, or anything above threw.
        Return New InstallState
    End Function

    'Save the state, write first then kill old
    Public Sub SaveState(State As InstallState)
        IO.Directory.CreateDirectory(Work)
        ' Writing a side file first leaves the old state whole if the write fails midway.
        Dim tmp = StateFile & ".new"
        IO.File.WriteAllText(tmp, JsonSerializer.Serialize(State), New UTF8Encoding(False))
        ' Replace needs an existing destination, so the first save moves the file into place;
        ' Nothing means no backup copy is kept.
        If IO.File.Exists(StateFile) Then IO.File.Replace(tmp, StateFile, Nothing) Else IO.File.Move(tmp, StateFile)
    End Sub

    'Add the date and time to the log, truncate when it gets too long
    Public Sub Log(Text As String)
        Try
            IO.Directory.CreateDirectory(Work)
            ' Once the log passes 200000 bytes it is deleted and restarts with this line, keeping
            ' it near that size.
            If IO.File.Exists(LogFile) AndAlso New IO.FileInfo(LogFile).Length > 200000 Then _
                IO.File.Delete(LogFile)
            IO.File.AppendAllText(LogFile, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & Text & vbCrLf)
        Catch ex As Exception
            'Logging never breaks the function
        End Try
    End Sub

    'Get the hash of a file installed with the has stored from the old install, when new hashes are cached back
    Public Function HashOfInstalled(State As InstallState, Relative As String,
                                    Token As Threading.CancellationToken) As String
        Try
            ' A path escaping the install folder throws here and the general catch returns an
            ' empty string.
            Dim path = Within(Install, Relative)
            Dim info As New FileInfo(path)
            ' An empty result covers a missing file, a refused path and any read failure alike.
            If Not info.Exists Then Return ""
            Dim seen As SeenHash = Nothing
            ' The cache is used only when both size and UTC write ticks match; a file rewritten at
            ' the same length but a newer time is hashed again.
            If State.Hashes.TryGetValue(Relative, seen) AndAlso seen.Size = info.Length _
                AndAlso seen.Ticks = info.LastWriteTimeUtc.Ticks Then Return seen.Sha256
            Using file As New IO.FileStream(path, IO.FileMode.Open,
                                            IO.FileAccess.Read, IO.FileShare.ReadWrite Or FileShare.Delete, 81920)
                Using hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                    Dim buffer(81919) As Byte
                    Do
                        ' Cancellation is checked before each 80 KB read, so a large file can be
                        ' abandoned midway.
                        Token.ThrowIfCancellationRequested()
                        Dim read = file.Read(buffer, 0, buffer.Length)
                        If read = 0 Then Exit Do
                        hash.AppendData(buffer, 0, read)
                    Loop
                    ' Yields 64 lowercase hex characters with the dashes removed.
                    Dim sha = BitConverter.ToString(hash.GetHashAndReset()).Replace("-", "").ToLowerInvariant()
                    ' Size and time come from info read before hashing, so a file changed during
                    ' the read is recorded with its earlier stamp.
                    State.Hashes(Relative) = New SeenHash With {.Size = info.Length,
                                                                .Ticks = info.LastWriteTimeUtc.Ticks, .Sha256 = sha}
                    Return sha
                End Using
            End Using
        Catch ex As OperationCanceledException
            ' Rethrown so cancellation stops the caller instead of looking like a missing file.
            Throw
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
