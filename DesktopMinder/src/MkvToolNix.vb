Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Finds and runs the MKVToolNix command line tools mkvpropedit.exe (edits Matroska header
''' fields in place) and mkvextract.exe (pulls attachments, chapters, tags and tracks out of a
''' Matroska file). Nothing is bundled: the tools are a free install the user picks, found in
''' the chosen place, the shelf, the usual install folders or on PATH.
''' </summary>
Public NotInheritable Class MkvToolNix

#Region "Tools"

    ''' <summary>
    ''' Folder name of the tools under the shelf and inside a WinGet package.
    ''' </summary>
    Public Const Key As String = "mkvtoolnix"

    ''' <summary>
    ''' Tool that edits Matroska header fields directly in place.
    ''' </summary>
    Public Const PropEditExe As String = "mkvpropedit.exe"

    ''' <summary>
    ''' Tool that pulls attachments, chapters and tags out of a Matroska file. It lives in the
    ''' same folder as mkvpropedit.exe.
    ''' </summary>
    Public Const ExtractExe As String = "mkvextract.exe"

    ''' <summary>
    ''' Page with the free MKVToolNix downloads.
    ''' </summary>
    Public Const DownloadPage As String = "https://mkvtoolnix.download/downloads.html"

#End Region

#Region "Found In Folder"

    ''' <summary>
    ''' Folder from the settings that is searched instead of all other places when not Nothing.
    ''' </summary>
    Public Shared Property [Override] As String = Nothing

    ''' <summary>
    ''' Last search result: a full path, "" when nothing was found, or Nothing before any search.
    ''' </summary>
    Private Shared Found As String = Nothing

    ''' <summary>
    ''' When the last search was done.
    ''' </summary>
    Private Shared FoundAt As DateTime = DateTime.MinValue

    ''' <summary>
    ''' How long a failed search is believed before searching again.
    ''' </summary>
    Private Shared ReadOnly Believed As TimeSpan = TimeSpan.FromSeconds(10)

#End Region

    ''' <summary>
    ''' Every member is Shared, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Forgets the cached tool path so the next lookup searches for it again.
    ''' </summary>
    Public Shared Sub LookAgain()
        ' The next PropEdit call then searches even inside the 10 second window.
        Found = Nothing
    End Sub

    ''' <summary>
    ''' Full path of mkvpropedit.exe, or "" when it can't be found. A found path is reused while
    ''' the file still exists; a failed search is believed for a short while.
    ''' </summary>
    Public Shared Function PropEdit() As String
        ' A set Override replaces every other place and skips the cache; an empty or blank
        ' Override always gives "".
        If [Override] IsNot Nothing Then Return In_([Override])

        ' A cached path is reused only while the file exists; if it was removed, the search runs
        ' again.
        If Found IsNot Nothing Then
            If Found <> "" Then
                If File.Exists(Found) Then Return Found
            ElseIf DateTime.UtcNow - FoundAt < Believed Then
                Return ""
            End If
        End If

        Dim Exe As String = Search()
        ' FoundAt is also set on success, but it is only read for a cached "".
        FoundAt = DateTime.UtcNow
        Found = Exe

        Return Exe
    End Function

    ''' <summary>
    ''' Full path of mkvextract.exe next to the found mkvpropedit.exe, or "" when either is missing.
    ''' </summary>
    Public Shared Function Extract() As String
        Dim Edit As String = PropEdit()
        ' mkvextract.exe is only looked for in the folder where mkvpropedit.exe was found.
        If Edit = "" Then Return ""

        Try
            Dim Pull As String = Path.Combine(Path.GetDirectoryName(Edit), ExtractExe)
            ' Away from Windows the tools carry no .exe, as mkvpropedit itself.
            If Not Edit.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then Pull = Path.ChangeExtension(Pull, Nothing)
            If File.Exists(Pull) Then Return Pull
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' The places to look for the tools, with the WinGet package folder as a wildcard pattern.
    ''' </summary>
    Public Shared Function Places() As List(Of String)
        ' The wildcard entry is only for listing; no file exists under a path with "*", and Search
        ' uses the expanded package folders.
        Return Folders(False)
    End Function

    ''' <summary>
    ''' Where to look for the tools, surest first: the chosen exe's folder, the shelf, WinGet
    ''' packages, the program folders, a tools folder and every folder on PATH.
    ''' </summary>
    ''' <param name="Expand">True to list the actual WinGet package folders, False for the pattern</param>
    Private Shared Function Folders(Expand As Boolean) As List(Of String)
        Dim Suggests As New List(Of String)
        Try
            Dim Exe As String = Helpers.Chosen(PropEditExe)
            If Exe <> "" Then Suggests.Add(Path.GetDirectoryName(Exe))
        Catch
        End Try

        Suggests.Add(Helpers.ShelfFor(Key))

        Dim Local As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim Packages As String = Path.Combine(Local, "Microsoft", "WinGet", "Packages")
        If Expand Then
            Try
                If Directory.Exists(Packages) Then
                    ' Each package folder is tried with its mkvtoolnix subfolder first, then on
                    ' its own.
                    For Each Unpack As String In Directory.GetDirectories(Packages, "MoritzBunkus.MKVToolNix_*")
                        Suggests.Add(Path.Combine(Unpack, Key))
                        Suggests.Add(Unpack)
                    Next
                End If
            Catch
            End Try
        Else
            Suggests.Add(Path.Combine(Packages, "MoritzBunkus.MKVToolNix_*", Key))
        End If

        Suggests.Add(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "MKVToolNix"))
        Suggests.Add(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "MKVToolNix"))
        Suggests.Add(Path.Combine(Local, "Programs", "MKVToolNix"))
        Suggests.Add("C:\Tools\MKVToolNix")

        For Each Part As String In If(Environment.GetEnvironmentVariable("PATH"), "").Split(Path.PathSeparator)
            ' Blank PATH entries, such as those from ";;" or a trailing ";", are skipped.
            If Part.Trim() <> "" Then Suggests.Add(Part.Trim())
        Next

        Return Suggests

    End Function

    ''' <summary>
    ''' Looks through all places and returns the first mkvpropedit.exe found, or "".
    ''' </summary>
    Private Shared Function Search() As String
        ' The first hit wins, so the order built in Folders decides which install is used.
        For Each Folder As String In Folders(True)
            Dim Exe As String = In_(Folder)
            If Exe <> "" Then Return Exe
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Full path of mkvpropedit.exe in Folder, or "" when it isn't there.
    ''' </summary>
    Private Shared Function In_(Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""
            Dim Exe As String = Path.Combine(Folder, PropEditExe)
            If File.Exists(Exe) Then Return Exe
            ' Away from Windows the same tool carries no .exe.
            Exe = Path.ChangeExtension(Exe, Nothing)
            If Path.DirectorySeparatorChar <> "\"c AndAlso File.Exists(Exe) Then Return Exe
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Version number from a tool's first output line like "mkvpropedit v95.0 ('...') 64-bit".
    ''' </summary>
    ''' <param name="FirstLine">First line of the tool's version output</param>
    ''' <returns>Version number or "" when the line has none</returns>
    Public Shared Function ParseVersion(FirstLine As String) As String
        If String.IsNullOrWhiteSpace(FirstLine) Then Return ""

        ' "mkvpropedit v95.0 ('...') 64-bit" gives "95.0" and "mkvextract.exe v9.1.2" gives
        ' "9.1.2"; without the "v", as in "mkvpropedit 95.0", the result is "".
        Dim Hit As Match = Regex.Match(FirstLine, "^\s*mkv\w+(?:\.exe)?\s+v(\d+(?:\.\d+)*)\b", RegexOptions.IgnoreCase)
        Return If(Hit.Success, Hit.Groups(1).Value, "")

    End Function

#Region "Runs of mkvpropedit"

    ''' <summary>
    ''' Runs a tool with separate arguments and waits at most Patience for it to finish.
    ''' </summary>
    Public Shared Function Run(Exe As String, Arguments As IEnumerable(Of String), Patience As TimeSpan) As Ran
        Return Execute(Exe, Arguments, Patience, CancellationToken.None)
    End Function

    ''' <summary>
    ''' Runs a tool on a background thread; cancelling kills the tool.
    ''' </summary>
    Public Shared Function RunAsync(Exe As String, Arguments As IEnumerable(Of String), Patience As TimeSpan, Cancel As CancellationToken) As Task(Of Ran)
        Return Task.Run(Function() Execute(Exe, Arguments, Patience, Cancel))
    End Function

    ''' <summary>
    ''' Starts the tool hidden, passes each argument as its own item (never one command line
    ''' string), collects standard output and error, and kills it when it runs too long or is
    ''' cancelled.
    ''' </summary>
    Private Shared Function Execute(Exe As String, Arguments As IEnumerable(Of String), Patience As TimeSpan, Cancel As CancellationToken) As Ran
        Dim Result As New Ran
        Dim Info As New ProcessStartInfo(Exe) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8
        }

        ' Nothing for Arguments runs the tool with no arguments.
        For Each Argument As String In If(Arguments, Array.Empty(Of String)())
            FenreVel.Net48.ArgumentList(Info).Add(Argument)
        Next

        Dim Output As New StringBuilder
        Dim Collect As DataReceivedEventHandler =
            Sub(Sender As Object, E As DataReceivedEventArgs)
                If E.Data IsNot Nothing Then
                    ' Output and error lines arrive on separate pool threads, so every access to
                    ' the builder takes this lock.
                    SyncLock Output
                        Output.AppendLine(E.Data)
                    End SyncLock
                End If
            End Sub

        Try
            Using Tool As New Process With {.StartInfo = Info}
                AddHandler Tool.OutputDataReceived, Collect
                AddHandler Tool.ErrorDataReceived, Collect
                Tool.Start()
                Try
                    ' Closing input gives the tool end of file at once, so it can never sit
                    ' waiting for keyboard input until Patience runs out.
                    Tool.StandardInput.Close()
                Catch
                End Try
                Tool.BeginOutputReadLine()
                Tool.BeginErrorReadLine()

                Using Registration As CancellationTokenRegistration = Cancel.Register(
                    Sub()
                        Try
                            ' Kill throws when the tool has already exited, which is harmless here.
                            Tool.Kill()
                        Catch
                        End Try
                    End Sub)
                    ' Patience is capped at Integer.MaxValue milliseconds (about 24.8 days), so 30
                    ' days (2,592,000,000 ms) does not overflow CInt.
                    If Tool.WaitForExit(CInt(Math.Min(Patience.TotalMilliseconds, Integer.MaxValue))) Then
                        ' The timed wait can return before the redirected output is fully read;
                        ' this untimed call also waits for both streams to reach their end, so the
                        ' last lines are not lost.
                        Tool.WaitForExit()
                        ' A cancelled run exits because the registration killed it, so its real
                        ' exit code is replaced by -1, while TimedOut stays False.
                        Result.ExitCode = If(Cancel.IsCancellationRequested, -1, Tool.ExitCode)
                    Else
                        Try
                            Tool.Kill()
                        Catch
                        End Try
                        Try
                            ' Waiting after the kill lets the process and its output readers
                            ' finish before the Process is disposed.
                            Tool.WaitForExit()
                        Catch
                        End Try
                        Result.TimedOut = True
                        Result.ExitCode = -1
                    End If
                End Using
            End Using
        Catch Ex As Exception
            SyncLock Output
                Output.AppendLine(Ex.Message)
            End SyncLock
            ' A missing or unstartable Exe ends here, with the exception message as the only
            ' output.
            Result.ExitCode = -1
        End Try

        SyncLock Output
            Result.Output = Output.ToString().TrimEnd()
        End SyncLock

        Return Result
    End Function

    ''' <summary>
    ''' Outcome of one run of a tool.
    ''' </summary>
    Public NotInheritable Class Ran

        ''' <summary>
        ''' The tool's exit code; -1 when it couldn't start, timed out or was cancelled.
        ''' </summary>
        Public Property ExitCode As Integer = -1

        ''' <summary>
        ''' Standard output and error lines joined, or the error message when the run failed.
        ''' </summary>
        Public Property Output As String = ""

        ''' <summary>
        ''' Whether the tool was killed because it ran longer than allowed.
        ''' </summary>
        Public Property TimedOut As Boolean = False

    End Class

#End Region

End Class
