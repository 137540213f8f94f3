Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports System.Threading
''' <summary>
''' Puts the staged files into Desktop Minder's folder, and records what is
''' there once the update is complete. This is the class to be careful with,
''' because it is the only one that writes inside Desktop Minder's own folder.
''' </summary>
Public NotInheritable Class Applying

    ''' <summary>Program stops running here while this exists.</summary>
    Public Const ProgramGate As String = "Local\DesktopMinder.SingleInstance"

    ''' <summary>Where Windows keeps the installed program's version number.</summary>
    Public Const UninstallKey As String =
        "Software\Microsoft\Windows\CurrentVersion\Uninstall\{5B1E8A3C-7D42-4E0F-9C6A-DE5C70A0D1E4}_is1"

    ''' <summary>The place that version number is written; the config file sets this to the per-user one.</summary>
    Public Shared Property VersionKey As String = UninstallKey

    ''' <summary>Ending added to a file's name when it is set aside.</summary>
    Public Const AsideEnding As String = ".upd-old"

    ''' <summary>
    ''' Only shared members are used, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Waits for the program to be closed, for up to the given number of
    ''' seconds. The program is treated as closed when the gate can no longer
    ''' be found. The result is true when it closed or was never open; it is
    ''' false when it would not let go, which means the update should not take
    ''' place. This looks for the gate itself rather than trying to take it.
    ''' </summary>
    Public Shared Function WaitForProgram(Seconds As Integer, Optional Gate As String = ProgramGate) As Boolean
        ' The deadline is fixed once in UTC, so a local clock change cannot stretch or cut the
        ' wait. With zero seconds the gate is checked once only.
        Dim WaitUntil As DateTime = DateTime.UtcNow.AddSeconds(Seconds)
        Do
            Dim Found As System.Threading.Mutex = Nothing
            ' Opening only looks the gate up and does not take it. A false result means no gate of
            ' that name exists, which counts as closed.
            If Not System.Threading.Mutex.TryOpenExisting(Gate, Found) Then
                Return True
            End If
            ' The handle is let go on every pass; while this process holds it, the gate would
            ' never disappear.
            Found.Dispose()
            If DateTime.UtcNow >= WaitUntil Then
                Return False
            End If
            ' Checks every quarter second, so a 10-second wait makes about 40 checks.
            Thread.Sleep(250)
        Loop
    End Function

    ''' <summary>
    ''' Put back the files an update that got part way through set aside, so
    ''' that an install is never left halfway. It looks for the journal an
    ''' update leaves while it is putting files in place; the journal is only
    ''' there while an update is being put in, so finding one at the start
    ''' means the last one did not finish. Nothing that already finished is
    ''' put back.
    ''' </summary>
    Public Shared Sub Recover(Place As Workplace)
        Try
            If Not File.Exists(Place.JournalFile) Then
                Return
            End If

            ' Each line is target, set-aside copy and staged file, split by tabs. The set-aside
            ' field is empty when nothing was there before.
            Dim Lines() As String = File.ReadAllLines(Place.JournalFile, Encoding.UTF8)
            ' Last entry first, the reverse of the order the moves were made in.
            For i As Integer = Lines.Length - 1 To 0 Step -1
                Dim Parts() As String = Lines(i).Split(ControlChars.Tab)
                ' A line with fewer than two fields, such as a blank or cut-off last line, is
                ' skipped.
                If Parts.Length >= 2 Then
                    UndoOne(Parts(0), Parts(1), If(Parts.Length > 2, Parts(2), ""))
                End If
            Next

            ' This is reached only when every entry was put back; otherwise the journal is kept
            ' for the next try.
            File.Delete(Place.JournalFile)
            Place.Log("Put back the files an update that did not finish had set aside.")
        Catch ex As Exception
            ' A failure is only logged; the caller goes on.
            Place.Log("Recovery failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts one entry back: throws the installed file away, takes the staged
    ''' file back out of the install, and sets the set-aside copy back. A failure is thrown:
    ''' the caller decides whether the journal is kept.
    ''' </summary>
    Private Shared Sub UndoOne(Target As String, Aside As String, Staged As String)
        If File.Exists(Target) Then
            ' An entry with neither a set-aside copy nor a staged file has nothing to undo at
            ' the target, nor has one whose set-aside copy was never made.
            If (Aside <> "" OrElse Staged <> "") AndAlso (Aside = "" OrElse File.Exists(Aside)) Then
                ' When the staged file is gone, the target is moved back to the stage; when it
                ' is still there, or the stage itself was cleared meanwhile, the target is
                ' deleted.
                If Staged <> "" AndAlso Not File.Exists(Staged) AndAlso Directory.Exists(Path.GetDirectoryName(Staged)) Then
                    File.Move(Target, Staged)
                Else
                    File.Delete(Target)
                End If
            End If
        End If
        ' This must come after the target is cleared, because moving onto an existing file
        ' fails.
        If Aside <> "" AndAlso File.Exists(Aside) Then
            File.Move(Aside, Target)
        End If
    End Sub

    ''' <summary>
    ''' UpdaterOnly is the components named in the plan's UpdaterNames, Rest is all the others, and
    ''' All is both. Other and ProgramOnly, as the entrance names them, are the Rest.
    ''' </summary>
    Public Enum Subset
        UpdaterOnly
        Rest
        All
        Other = Rest
        ProgramOnly = Rest
    End Enum

    ''' <summary>
    ''' Puts a plan's files in place and records what was done. The files are
    ''' checked one last time before anything is changed, then put in, the
    ''' .NET part last. Once everything is in, what was done is recorded, and
    ''' unless only the updater's own files were put in, the version number
    ''' is written too. A set-aside copy is only thrown away once the whole
    ''' thing is done, so whatever happens part way through can put a file back.
    ''' </summary>
    Public Shared Function Apply(Place As Workplace, Plan As ReadyPlan, Which As Subset) As String
        Dim ToPut As List(Of PlannedFile) =
            Plan.Files.Where(Function(F) Wanted(Plan, F, Which)).ToList()
        ' A self-update never removes files.
        Dim ToTake As List(Of String) = If(Which = Subset.UpdaterOnly, New List(Of String)(), Plan.Remove)

        Recover(Place)
        If File.Exists(Place.JournalFile) Then
            Return "Desktop Minder was not updated; an earlier update could not be fully put back yet."
        End If

        ' Everything but the .NET part is put in first.
        ToPut = ToPut.OrderBy(Function(F) If(F.Component = ".NET", 1, 0)).ToList()

        ' Before a file is put in, a record is written of what is there now and
        ' what is meant to go there, so that whatever was there before can be
        ' put back, no matter where the update gets to. A file that is already
        ' there is set to one side under a different name rather than deleted.
        Dim Record As StreamWriter = Nothing
        ' Each entry matches a journal line, so a failure in this run can be undone without
        ' reading the journal back.
        Dim Aside As New List(Of Tuple(Of String, String, String))()
        Dim Done As New List(Of String)()
        Try
            ' First check everything is still exactly what was unpacked, so that
            ' nothing is left half changed because of trouble in the middle.
            For Each Planned In ToPut
                ' Only called so that a path leading out of the folder fails now, before anything
                ' is changed.
                InstallPath(Place.Install, Planned.Path)
                Dim StagedHere As String = Place.StagedPath(Planned.Path)
                Dim Info As New FileInfo(StagedHere)
                ' The size is checked first, so a wrong file is turned away without reading it
                ' through.
                If Not Info.Exists OrElse Info.Length <> Planned.Size Then
                    ' Returning here leaves nothing changed and no journal written.
                    Return Planned.Path & " is not where it was unpacked, or is not the size it was."
                End If
                ' The comparison is exact, so the plan's hash must be lowercase hex, as HashOf
                ' gives.
                If HashOf(StagedHere) <> Planned.Sha256 Then
                    Return Planned.Path & " has changed since it was checked, so nothing was put in place."
                End If
            Next
            For Each OldPath As String In ToTake
                InstallPath(Place.Install, OldPath)
            Next

            Directory.CreateDirectory(Place.Work)
            ' AutoFlush puts each line on disk before the move it describes. False starts a fresh
            ' journal.
            Record = New StreamWriter(Place.JournalFile, False, New UTF8Encoding(False)) With {.AutoFlush = True}

            For Each Planned In ToPut
                Dim Target As String = InstallPath(Place.Install, Planned.Path)
                Dim TheFolder As String = Path.GetDirectoryName(Target)
                If Not Directory.Exists(TheFolder) Then
                    Directory.CreateDirectory(TheFolder)
                End If
                Dim SetAside As String = ""
                If File.Exists(Target) Then
                    SetAside = FreeAside(Target)
                End If
                Dim StagedHere As String = Place.StagedPath(Planned.Path)
                ' The line is written before any move, so an interruption after a move can always
                ' be undone.
                Record.WriteLine(Target & ControlChars.Tab & SetAside & ControlChars.Tab & StagedHere)
                If SetAside <> "" Then
                    File.Move(Target, SetAside)
                End If
                ' Added before the staged file is moved, so if that move fails, the set-aside copy
                ' still goes back.
                Aside.Add(Tuple.Create(Target, SetAside, StagedHere))
                File.Move(StagedHere, Target)
                Done.Add(Planned.Path)
            Next

            For Each OldPath As String In ToTake
                Dim Target As String = InstallPath(Place.Install, OldPath)
                If File.Exists(Target) Then
                    Dim SetAside As String = FreeAside(Target)
                    ' A removal has no staged file, so its third field is left empty.
                    Record.WriteLine(Target & ControlChars.Tab & SetAside & ControlChars.Tab)
                    File.Move(Target, SetAside)
                    Aside.Add(Tuple.Create(Target, SetAside, ""))
                End If
            Next
        Catch ex As Exception
            ' The journal is closed so it can be deleted once the files are back.
            If Record IsNot Nothing Then Record.Dispose()
            ' Put every file back the way it was, so that the install is not
            ' left half changed.
            Dim AllBack As Boolean = True
            For i As Integer = Aside.Count - 1 To 0 Step -1
                Try
                    UndoOne(Aside(i).Item1, Aside(i).Item2, Aside(i).Item3)
                Catch
                    AllBack = False
                End Try
            Next
            If Not AllBack Then
                ' The journal stays, so the next Recover tries again.
                Place.Log("Could not put everything back after: " & ex.Message)
                Return "Desktop Minder was not updated, and some of its files could not be put back yet. " & ex.Message
            End If
            ' Once the files are back, the journal is deleted so the next Recover does not undo
            ' them a second time.
            Try : File.Delete(Place.JournalFile) : Catch
            End Try
            Place.Log("Put back everything after: " & ex.Message)
            Return "Desktop Minder was not updated; its files are as they were. " & ex.Message
        End Try

        ' Set-aside copies are thrown away only after every move worked. One that cannot be
        ' deleted is left for SweepAsides.
        Record.Dispose()
        For Each A In Aside
            If A.Item2 <> "" Then
                Try : File.Delete(A.Item2) : Catch
                End Try
            End If
        Next
        Try : File.Delete(Place.JournalFile) : Catch
        End Try

        ' Done after the journal is gone. A failure here is only logged, and the new files stay
        ' in.
        Remember(Place, Plan, ToPut, ToTake, Which)
        Return ""
    End Function

    ''' <summary>
    ''' Whether a file belongs to the part being done: the program's own files
    ''' for a self-update, everything else for the rest, and everything for the
    ''' whole thing.
    ''' </summary>
    Private Shared Function Wanted(Plan As ReadyPlan, F As PlannedFile, Which As Subset) As Boolean
        Dim Updater As Boolean = Plan.UpdaterNames.Contains(F.Component)
        Select Case Which
            Case Subset.UpdaterOnly : Return Updater
            Case Subset.Rest : Return Not Updater
            Case Else : Return True
        End Select
    End Function

    ''' <summary>
    ''' Gives a file already set aside a name that is not used, so that a
    ''' file of the same name cannot be overwritten by accident.
    ''' </summary>
    Private Shared Function FreeAside(Target As String) As String
        Dim Aside As String = Target & AsideEnding
        Dim N As Integer = 1
        ' An old copy of the same name is deleted if it can be. If it cannot, a numbered name is
        ' tried instead, e.g. app.exe.upd-old, then app.exe.upd-old2, then app.exe.upd-old3.
        While File.Exists(Aside)
            Try
                File.Delete(Aside)
            Catch ex As Exception
                N += 1
                Aside = Target & AsideEnding & N
            End Try
        End While
        Return Aside
    End Function

    ''' <summary>
    ''' Where a listed path goes inside the program's folder; a path that would
    ''' lead out of that folder is refused.
    ''' </summary>
    Private Shared Function InstallPath(Install As String, Relative As String) As String
        ' If Relative is rooted, Combine returns it alone, and the check below then refuses it.
        Dim Target As String = Path.Combine(Install, Relative.Replace("/"c, Path.DirectorySeparatorChar))
        ' An empty Install is taken as the current folder.
        Dim Root As String = Path.GetFullPath(If(String.IsNullOrEmpty(Install), ".", Install))
        ' The ending separator stops C:\App from accepting C:\AppOther\x.
        If Not Root.EndsWith(Path.DirectorySeparatorChar) Then Root &= Path.DirectorySeparatorChar
        ' GetFullPath resolves any "..". Case is ignored, as it is in Windows paths.
        If Not Path.GetFullPath(Target).StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException(Relative & " is not inside the program's folder.")
        End If
        Return Target
    End Function

    Private Shared Function HashOf(FilePath As String) As String
        Using Stream As FileStream = File.OpenRead(FilePath)
            Using Sha As SHA256 = SHA256.Create()
                ' 64 lowercase hex characters.
                Return BitConverter.ToString(Sha.ComputeHash(Stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    Private Shared Sub Remember(Place As Workplace, Plan As ReadyPlan, Done As List(Of PlannedFile),
                                Removed As List(Of String), Which As Subset)
        Try
            Dim State As InstallState = Place.LoadState()
            For Each Planned In Done
                ' Case is ignored so the same path is never listed twice.
                If Not State.Applied.Contains(Planned.Path, StringComparer.OrdinalIgnoreCase) Then
                    State.Applied.Add(Planned.Path)
                End If
                ' What is on disk now is what this install was updated to.
                Dim LocalFile As New FileInfo(Path.Combine(Place.Install, Planned.Path.Replace("/"c, Path.DirectorySeparatorChar)))
                ' Size and time come from disk after the move, so a later check can skip hashing
                ' when both still match. The hash comes from the plan, as it was verified before
                ' the move.
                State.Hashes(Planned.Path) = New SeenHash With {
                    .Size = LocalFile.Length, .Ticks = LocalFile.LastWriteTimeUtc.Ticks, .Sha256 = Planned.Sha256}
            Next
            For Each Gone As String In Removed
                State.Applied.RemoveAll(Function(P) String.Equals(P, Gone, StringComparison.OrdinalIgnoreCase))
                State.Hashes.Remove(Gone)
            Next
            ' A self-update leaves the recorded version alone.
            If Which <> Subset.UpdaterOnly Then
                State.LastMade = Plan.Made
                State.LastBuilt = Plan.Built
                State.Version = Plan.Version
                SetDisplayVersion(Plan.Version)
            End If
            Place.SaveState(State)
        Catch ex As Exception
            Place.Log("Could not remember what was done: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Keeps the version number that Settings reads up to date.</summary>
    Private Shared Sub SetDisplayVersion(Version As String)
        Try
            If String.IsNullOrEmpty(VersionKey) Then Return
            ' Only the current user's hive is opened. If the key is missing, nothing is written.
            Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(VersionKey, True)
                If Key IsNot Nothing Then
                    Key.SetValue("DisplayVersion", Version, RegistryValueKind.String)
                End If
            End Using
        Catch ex As Exception
            ' Not so important that it stops anything.
        End Try
    End Sub

    ''' <summary>
    ''' Clears up the stage and sweeps away the set-aside copies of older files
    ''' that were left behind.
    ''' </summary>
    Public Shared Sub Finish(Place As Workplace)
        ' A journal left means files still wait to be put back, so the stage and copies are kept.
        If File.Exists(Place.JournalFile) Then Return
        Staging.ClearStage(Place)
        SweepAsides(Place.Install)
    End Sub

    ''' <summary>Removes any set-aside copy left in the folder.</summary>
    Private Shared Sub SweepAsides(Folder As String)
        Try
            ' The trailing * also matches numbered copies such as app.exe.upd-old2. A file that
            ' cannot be deleted is skipped so the rest still go.
            For Each OldFile In Directory.EnumerateFiles(Folder, "*" & AsideEnding & "*", SearchOption.AllDirectories)
                Try
                    File.Delete(OldFile)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
