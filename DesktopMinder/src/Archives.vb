Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SharpCompress
Imports FenreVel
'Uncompresses archive files.
Public NotInheritable Class Archives
    ''' <summary>
    ''' .Zip, .Tar, .Tar.Gz, .Gz and the others SharpCompress reads (.7z, .rar).
    ''' </summary>
    Public Enum Shape
        None
        Zip     'Handled by .NET
        Tar     'Read with SharpCompress
        TarGz   'Unzipped by .NET, then read with SharpCompress
        Gz      'Handled by .NET
        Other   '.7z, .rar, read with SharpCompress
    End Enum
    'The others SharpCompress reads: .7z and .rar.
    Private Shared ReadOnly OtherEndings As String() = {".7z", ".rar"}
    'Guards Extract.log, so two writers do not clash.
    Private Shared ReadOnly LogGate As New Object
    ''' <summary>
    ''' Whether an uncompress or compress is under way. Only one runs at a time; a second asked for
    ''' meanwhile is turned away with a word.
    ''' </summary>
    Public Shared ReadOnly Property IsWorking As Boolean
        Get
            Return Underway <> ""
        End Get
    End Property
    Private Shared Underway As String = ""
    'Cancels the uncompress or compress under way.
    Private Shared Stopping As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Starts the job, or says what is still under way and returns False.
    ''' </summary>
    Private Shared Function Begin(What As String) As Boolean
        If Underway <> "" Then
            MailChecks.Tell($"Still {Underway}; wait until that is done.")
            Return False
        Else
            Underway = What
            Return True
        End If
    End Function
    ''' <summary>
    ''' Reports progress as the work goes: gigabytes take a while, and it is good to see how far it is.
    ''' </summary>
    Private Shared Function Saying(Verb As String, Name As String, Where As Threading.SynchronizationContext) As Action(Of Long, Long)
        Return (Sub(Done As Long, Total As Long)
                    ' Total 0 shows "..." and avoids dividing by zero. For example, Done 512 MB of
                    ' Total 2 GB gives 25%. Min keeps the figure at 100 or below.
                    Dim Words As String = $"{Verb} {Name}{If(Total > 0, $": {Math.Min(100, CInt(Done * 100 \ Total))}% of {Size(Total)}", "...")}   (Esc cancels)"
                    If Where Is Nothing Then
                        MailChecks.Working(Words)
                        Return
                    End If
                    ' Reports come from the worker thread, so the words are posted to the thread
                    ' that started the job.
                    Where.Post(Sub(S) MailChecks.Working(Words), Nothing)
                End Sub)
    End Function
    Private Shared Function Size(Bytes As Long) As String
        ' For example, 1,610,612,736 bytes gives "1.5 GB". Anything under 1024 bytes shows as 1
        ' KB, never 0 KB.
        If Bytes >= 1024 ^ 3 Then Return (Bytes / 1024 ^ 3).ToString("0.0") & " GB"
        If Bytes >= 1024 ^ 2 Then Return (Bytes / 1024 ^ 2).ToString("0.0") & " MB"
        Return Math.Max(1, CInt(Bytes \ 1024)).ToString & " KB"
    End Function
    ''' <summary>
    ''' How the compressed file came to its fate, as the line in the log gives it.
    ''' </summary>
    Private Shared Function FateSaid(Fate As String, What As String, Original As String) As String
        ' These tests read the strings Replacing returns: "kept (Ctrl was held)" has to be matched
        ' by Ctrl before the exact "kept". The two must change together.
        If Fate.StartsWith("put in", StringComparison.Ordinal) Then Return $"{What} was put in the Recycle Bin."
        If Fate.StartsWith("deleted", StringComparison.Ordinal) Then Return $"{What} was deleted: {Path.GetPathRoot(Path.GetFullPath(Original))} has no Recycle Bin, and all of it is in the new one."
        If Fate.Contains("Ctrl") Then Return $"{What} was kept, as Ctrl was held."
        If Fate = "kept" Then Return $"{What} was kept, as the setting says."
        Return $"{What} was {Fate}."
    End Function
    'Whether a path can go to the Recycle Bin.
    Public Shared Property Recyclable As Func(Of String, Boolean) = AddressOf ShellFiles.Recyclable
    ''' <summary>
    ''' Whether Ctrl is held, which keeps the original after an uncompress or compress.
    ''' </summary>
    Public Shared Function KeepWanted() As Boolean
        Try
            Return (Control.ModifierKeys And Keys.Control) = Keys.Control
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Whether the path is a folder that can be compressed: it exists and is not a drive root.
    ''' </summary>
    Public Shared Function CanCompress(FullPath As String) As Boolean
        Try
            ' A drive root such as C:\ trims to "C:", whose directory name is Nothing, so it is
            ' refused.
            Return Directory.Exists(FullPath) AndAlso Path.GetDirectoryName(Path.GetFullPath(FullPath).TrimEnd(Path.DirectorySeparatorChar)) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Which kind of compressed file this is, by its name.
    ''' </summary>
    Public Shared Function ShapeOf(FullPath As String) As Shape
        Try
            If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return Shape.None
            Dim Name As String = Path.GetFileName(FullPath).ToLowerInvariant
            ' Order matters: ".tar.gz" also ends in ".gz", so it is tested before ".gz" and ".tar"
            ' or it would be taken for a plain .gz.
            If Name.EndsWith(".tar.gz", StringComparison.Ordinal) OrElse Name.EndsWith(".tgz", StringComparison.Ordinal) Then Return Shape.TarGz
            If Name.EndsWith(".zip", StringComparison.Ordinal) Then Return Shape.Zip
            If Name.EndsWith(".tar", StringComparison.Ordinal) Then Return Shape.Tar
            If Name.EndsWith(".gz", StringComparison.Ordinal) Then Return Shape.Gz
            If OtherEndings.Any(Function(E) Name.EndsWith(E, StringComparison.Ordinal)) Then Return Shape.Other
        Catch
        End Try
        Return Shape.None
    End Function
    Public Shared Function IsArchive(FullPath As String) As Boolean
        Return ShapeOf(FullPath) <> Shape.None
    End Function
    Public NotInheritable Class Done
        ''' <summary>
        ''' What was made: the folder the files came out into, or for a .gz the single file.
        ''' </summary>
        Public Made As String = ""
        Public Files As Integer = 0
        Public Bytes As Long = 0
    End Class
    'To know how far along the work is. Every piece goes by here anyway, so it can be counted as it goes.
    Private NotInheritable Class Meter
        Private ReadOnly Report As Action(Of Long, Long)
        'Cancels the work when asked.
        Private ReadOnly Stopped As CancellationToken
        Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew
        Private Last As Long = 0
        Public Total As Long = 0
        Public Done As Long = 0
        Public Basis As FileStream = Nothing  'the compressed file being read; how far in it is, is finer than counting what comes out
        Public Sub New(NewReport As Action(Of Long, Long), Optional Token As CancellationToken = Nothing)
            Report = NewReport
            Stopped = Token
        End Sub
        Public Sub Add(Count As Integer)
            Stopped.ThrowIfCancellationRequested()
            Done += Count
            ' Cancellation is checked before the throttle, so Esc takes effect even on blocks that
            ' are not reported. Last starts at 0, so the first report waits until 200 ms have
            ' passed.
            If Report Is Nothing OrElse Clock.ElapsedMilliseconds - Last < 200 Then Return 'up to five times a second
            Last = Clock.ElapsedMilliseconds
            Try
                If Basis IsNot Nothing Then
                    ' For .tar, .tar.gz and .gz no Total is known beforehand, so the position in
                    ' the compressed file gives the fraction. It is finer than counting what comes
                    ' out.
                    Report(Basis.Position, Basis.Length)
                Else
                    Report(Done, Total)
                End If
            Catch ex As Exception       'a failed report does not stop the work
            End Try
        End Sub
    End Class
    Private Shared Sub Pump(Source As Stream, Out As Stream, Counting As Meter)
        ' Cancellation is checked once per block, so work stops within 256 KB of reading.
        Dim Block(262143) As Byte  '256 KB
        Do
            Dim Count As Integer = Source.Read(Block, 0, Block.Length)
            If Count <= 0 Then Exit Do
            Out.Write(Block, 0, Count)
            If Counting IsNot Nothing Then Counting.Add(Count)
        Loop
    End Sub

    ''' <summary>
    ''' The file's name without its archive ending, and without a .partN before it.
    ''' </summary>
    Private Shared Function StemOf(FullPath As String) As String
        Dim Name As String = Path.GetFileName(FullPath)
        Dim Low As String = Name.ToLowerInvariant
        ' Longest endings come first, so Frodo.tar.gz loses ".tar.gz" and not just ".gz". The
        ' length test means a name that is only an ending, such as ".zip", falls through to the
        ' last line.
        For Each E As String In {".tar.gz", ".tgz", ".zip", ".tar", ".gz", ".7z", ".rar"}
            If Low.EndsWith(E, StringComparison.Ordinal) AndAlso Name.Length > E.Length Then
                Dim Stem As String = Name.Substring(0, Name.Length - E.Length)
                Dim D As Match = Regex.Match(Stem, "\.part\d+$", RegexOptions.IgnoreCase)
                ' Index > 0 keeps a stem that is only ".part1", so the name never becomes empty.
                If D.Success AndAlso D.Index > 0 Then Stem = Stem.Substring(0, D.Index)  'Frodo.part1.7z becomes Frodo
                Return Stem
            End If
        Next
        Return Path.GetFileNameWithoutExtension(Name)
    End Function

    ''' <summary>
    ''' A name that is not taken yet; numbers go on the end until one is free.
    ''' </summary>
    Private Shared Function Free(Folder As String, Stem As String, Extension As String) As String
        Dim Already As String = Path.Combine(Folder, Stem & Extension)
        Dim Number As Integer = 2
        While File.Exists(Already) OrElse Directory.Exists(Already)
            ' For example, Work.zip taken gives "Work (2).zip", then "Work (3).zip". A folder with
            ' the name counts as taken too.
            Already = Path.Combine(Folder, Stem & " (" & Number & ")" & Extension)
            Number += 1
        End While
        Return Already
    End Function

    ''' <summary>
    ''' Uncompresses a compressed file beside itself and returns what was made: the folder, or the single file.
    ''' </summary>
    Public Shared Function Extract(FullPath As String) As String
        ' No progress and no cancellation; it throws what Run throws.
        Return Run(FullPath, Nothing, Nothing).Made
    End Function
    ''' <summary>
    ''' Uncompresses a compressed file, reporting progress and stopping when cancelled.
    ''' </summary>
    Public Shared Function Run(FullPath As String, Optional Progress As Action(Of Long, Long) = Nothing, Optional Token As CancellationToken = Nothing) As Done
        Dim Counting As New Meter(Progress, Token)
        Dim Shaped As Shape = ShapeOf(FullPath)
        If Shaped = Shape.None Then Throw New InvalidOperationException("Not a compressed file this program reads.")
        Dim Results As New Done
        Dim Folder As String = Path.GetDirectoryName(FullPath)
        If Shaped = Shape.Gz Then  'a .gz holds one file, which goes beside it; the others get a folder of their own
            Dim Stem As String = StemOf(FullPath) 'Frodo.txt.gz
            ' Frodo.txt.gz gives Frodo.txt, so a name already taken becomes "Frodo (2).txt", not
            ' "Frodo.txt (2)".
            Dim Out As String = Free(Folder, Path.GetFileNameWithoutExtension(Stem), Path.GetExtension(Stem))
            Try
                Using Source As FileStream = File.OpenRead(FullPath)
                    Counting.Basis = Source
                    Using Packed As New GZipStream(Source, CompressionMode.Decompress)
                        Using Unpacked As New FileStream(Out, FileMode.CreateNew, FileAccess.Write)
                            Pump(Packed, Unpacked, Counting)
                        End Using
                    End Using
                End Using
                Results.Made = Out
                Results.Files = 1
                ' The size is taken from the file on disk.
                Results.Bytes = New FileInfo(Out).Length
            Catch ex As Exception   'a half-made file is taken away
                Try
                    ' Out was free before this run, so only what this run began is deleted.
                    If File.Exists(Out) Then File.Delete(Out)
                Catch
                End Try
                Throw
            End Try
            Return Results
        End If
        ' The folder's name is free, so the catch below deletes only what this run made. A cancel
        ' comes through the same catch.
        Dim Into As String = Free(Folder, StemOf(FullPath), "")
        Directory.CreateDirectory(Into)
        Try
            Dim Outs As New List(Of KeyValuePair(Of String, Long))  'name and size as each will be when it is out
            Select Case Shaped
                Case Shape.Zip
                    Using Zip As ZipArchive = ZipFile.OpenRead(FullPath)
                        ' The sum of the sizes as they will be once out, so the percentage follows
                        ' what is written.
                        Counting.Total = Zip.Entries.Sum(Function(E) E.Length)
                        For Each One As ZipArchiveEntry In Zip.Entries
                            Dim Already As String = Placed(Into, One.FullName)
                            If One.FullName.EndsWith("/", StringComparison.Ordinal) OrElse One.Name = "" Then
                                Directory.CreateDirectory(Already)
                            Else
                                Directory.CreateDirectory(Path.GetDirectoryName(Already))
                                ' CreateNew never overwrites: a name that appears twice in the
                                ' archive throws, and the whole folder is taken away.
                                Using Data As Stream = One.Open,
                                      Unpacked As New FileStream(Already, FileMode.CreateNew, FileAccess.Write)
                                    Pump(Data, Unpacked, Counting)
                                End Using
                                Try
                                    ' Set after the stream is closed, since writing would move the
                                    ' time again. A failure leaves the time of unpacking.
                                    File.SetLastWriteTime(Already, One.LastWriteTime.LocalDateTime)
                                Catch
                                End Try
                                ' The size expected is the one the archive gives, checked by
                                ' Verify once all is out.
                                Outs.Add(New KeyValuePair(Of String, Long)(Already, One.Length))
                            End If
                        Next
                    End Using
                Case Shape.Tar
                    Using Source As FileStream = File.OpenRead(FullPath)
                        Counting.Basis = Source
                        FromTar(Source, Into, Outs, Counting)
                    End Using
                Case Shape.TarGz
                    Using Source As FileStream = File.OpenRead(FullPath)
                        Counting.Basis = Source
                        Using Packed As New GZipStream(Source, CompressionMode.Decompress)
                            FromTar(Packed, Into, Outs, Counting)
                        End Using
                    End Using
                Case Shape.Other
                    FromOther(FullPath, Into, Outs, Counting)
            End Select
            Verify(Outs)
            Results.Files = Outs.Count
            Results.Bytes = Outs.Sum(Function(P) P.Value)
            ' This comes after Verify, since the paths being checked lie inside Into and would no
            ' longer be there once the inner folder has been lifted out.
            Results.Made = OneRoot(Folder, Into)
        Catch ex As Exception   'a half-made folder is taken away
            Try
                Directory.Delete(Into, True)
            Catch
            End Try
            Throw
        End Try
        Return Results
    End Function

    ''' <summary>
    ''' When all that came out is a single folder, that folder takes the place of the one made around it,
    ''' so there is no folder inside a folder of the same content.
    ''' </summary>
    Private Shared Function OneRoot(Folder As String, Into As String) As String
        Dim Moved As String = ""
        Try
            Dim Files As String() = Directory.GetFiles(Into)
            Dim Folders As String() = Directory.GetDirectories(Into)
            If Files.Length <> 0 OrElse Folders.Length <> 1 Then Return Into
            ' Into is moved aside first because the inner folder often has the same name. For
            ' example, Frodo.zip holding Frodo\ is unpacked into Frodo, which goes to "Frodo
            ' (unpacking)", and the inner folder then takes the name Frodo.
            Moved = Free(Folder, Path.GetFileName(Into) & " (unpacking)", "")  'moved aside, so the inner folder can take the name
            Directory.Move(Into, Moved)
            Dim Out As String = Free(Folder, Path.GetFileName(Folders(0)), "")
            Directory.Move(Path.Combine(Moved, Path.GetFileName(Folders(0))), Out)
            Directory.Delete(Moved, True)
            Return Out
        Catch
            Try
                ' Into is put back only when it was moved aside and nothing has taken its name
                ' since. Otherwise what is there is left as it stands.
                If Moved <> "" AndAlso Directory.Exists(Moved) AndAlso Not Directory.Exists(Into) Then Directory.Move(Moved, Into)
            Catch
            End Try
            Return Into
        End Try
    End Function
    ''' <summary>
    ''' Where an entry goes; no entry may land outside the folder, as a name with ..\ would.
    ''' </summary>
    Private Shared Function Placed(Into As String, Name As String) As String
        ' The trailing separator matters: without it, C:\Out\Frodo2\x would pass as being inside
        ' C:\Out\Frodo. Case is ignored, as it is in Windows paths.
        Dim Bound As String = Path.GetFullPath(Into).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim Already As String = Path.GetFullPath(Path.Combine(Bound, Name.Replace("/"c, Path.DirectorySeparatorChar)))
        ' An entry that names the folder itself, such as "./", lands on the folder and is allowed.
        If String.Equals(Already.TrimEnd(Path.DirectorySeparatorChar), Bound.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then Return Already ' the folder itself
        If Not Already.StartsWith(Bound, StringComparison.OrdinalIgnoreCase) Then Throw New IOException($"""{Name}"" would land outside the folder.")
        Return Already
    End Function

    ''' <summary>
    ''' Uncompresses a .tar, entry by entry as it is read.
    ''' </summary>
    Private Shared Sub FromTar(Source As Stream, Into As String, Expected As List(Of KeyValuePair(Of String, Long)), Counting As Meter)
        ' The reader reads each entry's data straight from Source. Pump reads it to the end
        ' before the next entry is asked for.
        Using Tar As SharpCompress.Readers.IReader = SharpCompress.Readers.Tar.TarReader.OpenReader(Source)
            Do While Tar.MoveToNextEntry()
                Dim One As SharpCompress.Common.IEntry = Tar.Entry
                Dim Already As String = Placed(Into, One.Key)
                If One.IsDirectory Then
                    Directory.CreateDirectory(Already)
                ' Other entry types, such as links, are passed over. They are not created and
                ' not listed for Verify.
                ElseIf String.IsNullOrEmpty(One.LinkTarget) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(Already))
                        Using Data As Stream = Tar.OpenEntryStream(), Unpacked As New FileStream(Already, FileMode.CreateNew, FileAccess.Write)
                            Pump(Data, Unpacked, Counting)
                        End Using
                        Expected.Add(New KeyValuePair(Of String, Long)(Already, One.Size))
                End If
            Loop
        End Using
    End Sub
    ''' <summary>
    ''' Uncompresses the other compressed files which SharpCompress reads: .7z and .rar.
    ''' </summary>
    Private Shared Sub FromOther(FullPath As String, Into As String, Expected As List(Of KeyValuePair(Of String, Long)), Counting As Meter)
        Using Zip As SharpCompress.Archives.IArchive = SharpCompress.Archives.ArchiveFactory.OpenArchive(FullPath, Nothing)
            Counting.Total = Zip.Entries.Where(Function(E) Not E.IsDirectory).Sum(Function(E) E.Size)
            ' In a solid archive each entry depends on the ones before it. Opening the entries one
            ' by one would decompress from the start again each time.
            If Zip.IsSolid OrElse Zip.Type = SharpCompress.Common.ArchiveType.SevenZip Then   'solid or .7z: read in one pass
                Using Reader As SharpCompress.Readers.IReader = Zip.ExtractAllEntries()
                    Do While Reader.MoveToNextEntry
                        Dim One As SharpCompress.Common.IEntry = Reader.Entry
                        If One.IsDirectory Then
                            Directory.CreateDirectory(Placed(Into, One.Key))
                            Continue Do
                        End If
                        Using Data As Stream = Reader.OpenEntryStream()
                            Put(One, Data, Into, Expected, Counting)
                        End Using
                    Loop
                End Using
            Else            'entry by entry
                For Each One As SharpCompress.Archives.IArchiveEntry In Zip.Entries
                    If One.IsDirectory Then
                        Directory.CreateDirectory(Placed(Into, One.Key))
                        Continue For
                    End If
                    Using Data As Stream = One.OpenEntryStream()
                        Put(One, Data, Into, Expected, Counting)
                    End Using
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Writes out a single entry of a compressed file.
    ''' </summary>
    Private Shared Sub Put(One As SharpCompress.Common.IEntry, Data As Stream, Into As String, Expected As List(Of KeyValuePair(Of String, Long)), Counting As Meter)
        ' Checked before any file or folder is made for the entry, so a protected entry leaves
        ' nothing half-written.
        If One.IsEncrypted Then Throw New IOException($"""{One.Key}"" is password protected.")
        Dim Already As String = Placed(Into, One.Key)
        Directory.CreateDirectory(Path.GetDirectoryName(Already))
        Using Unpacked As New FileStream(Already, FileMode.CreateNew, FileAccess.Write)
            Pump(Data, Unpacked, Counting)
        End Using
        Expected.Add(New KeyValuePair(Of String, Long)(Already, One.Size))
    End Sub
    'Every file came out, at the size the compressed file gave for it.
    Private Shared Sub Verify(Expected As List(Of KeyValuePair(Of String, Long)))
        For Each One As KeyValuePair(Of String, Long) In Expected
            Dim Found As New FileInfo(One.Key)
            If Not Found.Exists Then Throw New IOException($"""{Path.GetFileName(One.Key)}"" did not come out.")
            If Found.Length <> One.Value Then Throw New IOException($"""{Path.GetFileName(One.Key)}"" came out {Found.Length} bytes long, not {One.Value}.")
        Next
    End Sub
    'Extract.log lies beside the settings file and is kept hidden.
    Public Shared Function LogPath() As String
        Return Path.Combine(Path.GetDirectoryName(Preferences.FilePath), "Extract.log")
    End Function
    Private Shared Sub Log(Line As String)
        Try
            ' Reading, trimming and rewriting have to happen as one step, or two writers would
            ' lose lines.
            SyncLock LogGate
                Dim LogFile As String = LogPath()
                Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
                Dim Lines As New List(Of String)
                If File.Exists(LogFile) Then
                    Lines.AddRange(File.ReadAllLines(LogFile))
                    ' The hidden attribute is lifted before writing: rewriting a hidden file with
                    ' File.WriteAllLines fails with UnauthorizedAccessException.
                    File.SetAttributes(LogFile, FileAttributes.Normal)
                End If
                Lines.Add($"{Date.Now:yyyy-MM-dd HH:mm:ss}  {Line}")
                ' Only the newest 300 lines are kept. With 301 lines, the oldest is dropped.
                If Lines.Count > 300 Then Lines.RemoveRange(0, Lines.Count - 300)
                File.WriteAllLines(LogFile, Lines)
                File.SetAttributes(LogFile, FileAttributes.Hidden)
            End SyncLock
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Cancels the work under way; it stops at the next block it reads.
    ''' </summary>
    Public Shared Sub CancelNow()
        Try
            If Stopping IsNot Nothing Then Stopping.Cancel()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Uncompresses the files one after another, says what came of it and lists what failed.
    ''' </summary>
    Public Shared Async Sub ExtractAll(Paths As IEnumerable(Of String), Owner As Control, AfterChange As Action, Optional Keep As Boolean = False)
        Dim Items As List(Of String) = Paths.ToList
        ' An empty list returns before Begin, so it never takes the slot.
        If Items.Count = 0 OrElse Not Begin($"uncompressing {Path.GetFileName(Items(0))}") Then Return
        Dim Failed As New List(Of String)
        Dim Made As New List(Of String)
        ' Set inside the Try, so Finally releases it only when it was made.
        Dim Disabling As WorkingHold = Nothing
        ' Captured before the first Await. Without a context it is Nothing, and Saying then
        ' reports on whatever thread it is called from.
        Dim Where As Threading.SynchronizationContext = Threading.SynchronizationContext.Current  'progress is shown on this thread
        Dim Explained As String = ""
        ' A new source for each batch. It goes back to Nothing at the end, so a later CancelNow
        ' does nothing.
        Stopping = New CancellationTokenSource
        Dim Token As CancellationToken = Stopping.Token
        Try
            Disabling = WorkingHold.Over(Owner, AddressOf CancelNow)
            For Each One As String In Items
                Dim Shown As String = Path.GetFileName(One)
                Dim Results As Done = Nothing
                Dim Report As Action(Of Long, Long) = Saying("Uncompressing", Shown, Where)
                MailChecks.Working($"Uncompressing {Shown}...   (Esc cancels)")
                Try
                    Results = Await Task.Run(Function() Run(One, Report, Token))
                Catch ex As OperationCanceledException
                    Explained = $"Cancelled uncompressing {Shown}; what was made has been taken away and nothing else was changed."
                    Log($"CANCELLED  uncompressing {One}")
                    ' A cancel stops the remaining files too; only the one in progress has been
                    ' undone.
                    Exit For
                Catch ex As Exception
                    Failed.Add($"{Shown}: {ex.Message}") 'the other files still get uncompressed
                    Log($"FAILED  {One}  {ex.Message}")
                    ' A failed file is not put away; its original stays where it was.
                    Continue For
                End Try
                MailChecks.Working($"Putting {Shown} away...")
                ' Reached only after Run has returned, which means its Verify has passed.
                Dim Fate As String = Await Replacing(One, Owner, Keep)
                Log($"extracted  {One}  to {Results.Made}  {Results.Files} file(s), {Results.Bytes} bytes; the compressed file was {Fate}")
                Made.Add($"Uncompressed {Shown} into '{Path.GetFileName(Results.Made)}' ({Results.Files} files, {Size(Results.Bytes)}); {FateSaid(Fate, "the compressed file", One)}")
            Next
        Catch ex As Exception
            Failed.Add(ex.Message)
            Log($"FAILED  {ex.Message}")
        Finally
            ' The slot is freed before any message is shown, so an open message box does not hold
            ' it.
            If Disabling IsNot Nothing Then Disabling.Dispose()
            Underway = ""
            Stopping = Nothing
        End Try
        ' A cancel is reported instead of what was done before it.
        If Explained <> "" Then
            MailChecks.Tell(Explained)
        ElseIf Made.Count > 0 Then
            MailChecks.Tell(If(Made.Count = 1, Made(0), $"Uncompressed {Made.Count} compressed files."))
        End If
        Try
            If AfterChange IsNot Nothing Then AfterChange()
        Catch
        End Try
        If Failed.Count > 0 Then
            Try
                SuperMessages.MsgBox($"Could not uncompress:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, Failed)}{vbCrLf}{vbCrLf}The compressed file has been left as it was. Details are in {LogPath()}.", "Uncompress", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The original is taken away after the work or is kept: to the Recycle Bin if there is one, for good else.
    ''' Returns what happened as the log gives it.
    ''' </summary>
    Private Shared Async Function Replacing(Original As String, Owner As Control, Keep As Boolean) As Task(Of String)
        Try
            ' Ctrl wins over the setting.
            If Keep Then Return "kept (Ctrl was held)"
            If Not Preferences.ReplaceOriginals Then Return "kept"
            Dim Handle As IntPtr = If(Owner IsNot Nothing AndAlso Owner.IsHandleCreated, Owner.Handle, IntPtr.Zero)
            Dim Files As New List(Of String) From {Original}
            Dim ForGood As Boolean = False
            ' A drive without a Recycle Bin means deleting for good, and the flags passed to
            ' Perform follow it.
            If Not Recyclable.Invoke(Original) Then ForGood = True  'its drive has no Recycle Bin
            Desktop_General.Discarding(Files)
            Await ShellFiles.Perform(Handle, ShellFiles.Operations.DeleteItems, Files, "", True, ForGood, ForGood, False, Nothing, False)
            ' The result rests on whether the original is still there, not on Perform having
            ' returned.
            If File.Exists(Original) OrElse Directory.Exists(Original) Then Return "kept (not removed)"
            Return If(ForGood, "deleted for good", "put in the Recycle Bin")
        Catch ex As Exception
            ' Never throws: any failure leaves the original and is given in the words returned.
            Return "kept (" & ex.Message & ")"
        End Try
    End Function

    Public Shared Async Sub CompressAll(Paths As IEnumerable(Of String), Owner As Control, AfterChange As Action, Optional Keep As Boolean = False)
        Dim Items As List(Of String) = Paths.ToList
        If Items.Count = 0 OrElse Not Begin($"compressing {Path.GetFileName(Items(0))}") Then Return
        Dim Failed As New List(Of String)
        Dim Made As New List(Of String)
        Dim Disabling As WorkingHold = Nothing
        Dim Where As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Dim Explained As String = ""
        Stopping = New CancellationTokenSource
        Dim Token As CancellationToken = Stopping.Token
        Try
            Disabling = WorkingHold.Over(Owner, AddressOf CancelNow)
            For Each One As String In Items
                Dim Shown As String = Path.GetFileName(Path.GetFullPath(One).TrimEnd(Path.DirectorySeparatorChar))
                Dim Report As Action(Of Long, Long) = Saying("Compressing", Shown, Where)
                MailChecks.Working($"Compressing {Shown}...   (Esc cancels)")
                Try
                    Dim Zip As String = Await Task.Run(Function() Compress(One, Report, Token))
                    MailChecks.Working($"Putting {Shown} away...")
                    Dim Fate As String = Await Replacing(One, Owner, Keep)
                    Log($"compressed  {One}  to {Zip}; the folder was {Fate}")
                    Made.Add($"Compressed {Shown} into {Path.GetFileName(Zip)}; {FateSaid(Fate, "the folder", One)}")
                Catch ex As OperationCanceledException
                    Explained = $"Cancelled compressing {Shown}; the .zip that was being made has been taken away and nothing else was changed."
                    Log($"CANCELLED  compressing {One}")
                    Exit For
                Catch ex As Exception
                    Failed.Add($"{Shown}: {ex.Message}")
                    Log($"FAILED  compressing {One}  {ex.Message}")
                End Try
            Next
        Catch ex As Exception
            Failed.Add(ex.Message)
            Log($"FAILED  {ex.Message}")
        Finally
            If Disabling IsNot Nothing Then Disabling.Dispose()
            Underway = ""
            Stopping = Nothing
        End Try
        If Explained <> "" Then
            MailChecks.Tell(Explained)
        ElseIf Made.Count > 0 Then
            MailChecks.Tell(If(Made.Count = 1, Made(0), $"Compressed {Made.Count} folders."))
        End If
        Try
            If AfterChange IsNot Nothing Then AfterChange()
        Catch
        End Try
        If Failed.Count > 0 Then
            Try
                SuperMessages.MsgBox($"Could not compress:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, Failed)}{vbCrLf}{vbCrLf}Details are in {LogPath()}.", "Compress", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Compresses a folder into a .zip beside it, checks that every file is in it at its size,
    ''' and returns the path of the .zip. A .zip that fails the check is taken away.
    ''' </summary>
    Public Shared Function Compress(FolderPath As String, Optional Progress As Action(Of Long, Long) = Nothing, Optional Token As CancellationToken = Nothing) As String
        If Not CanCompress(FolderPath) Then Throw New InvalidOperationException("Not a folder that can be compressed.")
        ' Trimming the separator means C:\Work\ gives the name Work, not an empty one.
        Dim Way As String = Path.GetFullPath(FolderPath).TrimEnd(Path.DirectorySeparatorChar) 'C:\Work
        Dim Zip As String = Free(Path.GetDirectoryName(Way), Path.GetFileName(Way), ".zip") 'Work.zip
        Dim Counting As New Meter(Progress, Token)
        Try
            Dim Top As String = Path.GetFileName(Way) 'Work
            ' Keyed by entry name with forward slashes, as ZipArchive gives FullName, compared
            ' ordinally.
            Dim Known As New Dictionary(Of String, Long)(StringComparer.Ordinal)  'each entry's name and the file's size
            ' The files and their sizes are taken once, before anything is written. A file that
            ' grows while it is being compressed fails the check further on.
            Dim Files As String() = Directory.GetFiles(Way, "*", SearchOption.AllDirectories)
            For Each One As String In Files
                Known($"{Top}/{FenreVel.Net48.GetRelativePath(Way, One).Replace(Path.DirectorySeparatorChar, "/"c)}") = New FileInfo(One).Length
            Next
            Counting.Total = Known.Values.Sum
            Using Base As New FileStream(Zip, FileMode.CreateNew, FileAccess.Write),
                  Compressed As New ZipArchive(Base, ZipArchiveMode.Create)
                ' Only empty folders need an entry of their own; the others come from their files'
                ' paths.
                For Each Folder As String In Directory.GetDirectories(Way, "*", SearchOption.AllDirectories) 'empty folders get an entry of their own
                    If Not Directory.EnumerateFileSystemEntries(Folder).Any Then
                        Compressed.CreateEntry($"{Top}/{FenreVel.Net48.GetRelativePath(Way, Folder).Replace(Path.DirectorySeparatorChar, "/"c)}/")
                    End If
                Next
                For Each One As String In Files
                    ' Every entry starts with the folder's own name, so unpacking gives back one
                    ' folder, which OneRoot then lifts out.
                    Dim Entry As ZipArchiveEntry = Compressed.CreateEntry($"{Top}/{FenreVel.Net48.GetRelativePath(Way, One).Replace(Path.DirectorySeparatorChar, "/"c)}", CompressionLevel.Optimal)
                    Try
                        Entry.LastWriteTime = File.GetLastWriteTime(One)
                    Catch ex As Exception
                    End Try
                    ' FileShare.Read lets others read the file but not write to it while it is
                    ' copied.
                    Using Unpacked As New FileStream(One, FileMode.Open, FileAccess.Read, FileShare.Read),
                          Data As Stream = Entry.Open
                        Pump(Unpacked, Data, Counting)
                    End Using
                Next
            End Using
            ' The .zip is read back only after the writing archive has been closed, as its
            ' directory of entries is written when it is disposed.
            Using Made As ZipArchive = ZipFile.OpenRead(Zip)
                Dim Done As Integer = 0
                For Each One As ZipArchiveEntry In Made.Entries
                    ' Folder entries are not counted as files.
                    If One.FullName.EndsWith("/", StringComparison.Ordinal) Then Continue For
                    Done += 1
                    Dim Had As Long = 0
                    If Not Known.TryGetValue(One.FullName, Had) OrElse Had <> One.Length Then Throw New IOException($"""{One.FullName}"" is not in the .zip as it is in the folder.")
                Next
                ' Every name in the .zip has matched already. A count below the folder's means
                ' files are missing from the .zip.
                If Done <> Known.Count Then Throw New IOException($"The .zip holds {Done} files, and the folder has {Known.Count}.")
            End Using
        Catch ex As Exception
            Try
                If File.Exists(Zip) Then File.Delete(Zip)
            Catch
            End Try
            Throw
        End Try
        Return Zip
    End Function
End Class
