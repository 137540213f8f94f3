Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO
Imports System.Text.Json

''' <summary>
''' The entrance of Desktop Minder's Updater. With /check or /look it reads
''' the list of pieces and stages what is new; with /apply it puts the staged
''' pieces in their places, the Updater's own first; with /recover it sets
''' straight a putting that was cut off.
'''
''' What it learns is handed back in lines of its output:
'''
'''   PROGRESS|Percent|Words   how far the pulling has gone
'''   RESULT|Outcome|Words     how a /check or /look came to an end
'''   RESULT|Applied|Words     that the pieces are now in their places
'''   RESULT|Failed|Words      that it could not go on
''' </summary>
Public Module Program

    '''<summary>What is allowed to be the result of the day.</summary>
    Public Const AppliedOk As Integer = 0
    Public Const AppliedNot As Integer = 1

    Public Function Main(Args As String()) As Integer
        ' By default the copy to update is the folder the Updater itself runs from.
        Dim Install As String = System.AppContext.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim ListAt As Uri = Nothing
        Dim Command As String = ""
        Dim Restart As Boolean = False
        Dim Continuing As Boolean = False
        Dim Anywhere As Boolean = False
        Dim Gate As String = Applying.ProgramGate
        Dim OwnKey As String = ""

        For Each Argument As String In Args
            If Argument.StartsWith("/install:", StringComparison.OrdinalIgnoreCase) Then
                Install = Argument.Substring(9).Trim(""""c).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            ElseIf Argument.StartsWith("/list:", StringComparison.OrdinalIgnoreCase) Then
                ' An address that cannot be parsed leaves ListAt as Nothing.
                Uri.TryCreate(Argument.Substring(6).Trim(""""c), UriKind.Absolute, ListAt)
            ElseIf Argument.StartsWith("/versionkey:", StringComparison.OrdinalIgnoreCase) Then
                Applying.VersionKey = Argument.Substring(12).Trim(""""c)
            ElseIf Argument.StartsWith("/publickey:", StringComparison.OrdinalIgnoreCase) Then
                OwnKey = Argument.Substring(11).Trim(""""c)
            ElseIf Argument.StartsWith("/gate:", StringComparison.OrdinalIgnoreCase) Then
                Gate = Argument.Substring(6).Trim(""""c)
            ElseIf String.Equals(Argument, "/restart", StringComparison.OrdinalIgnoreCase) Then
                Restart = True
            ElseIf String.Equals(Argument, "/continue", StringComparison.OrdinalIgnoreCase) Then
                Continuing = True
            ElseIf String.Equals(Argument, "/anywhere", StringComparison.OrdinalIgnoreCase) Then
                Anywhere = True
            ElseIf Argument.StartsWith("/", StringComparison.Ordinal) Then
                ' Any other slash argument becomes the command, and the last one wins: "/check
                ' /apply" applies. An unknown one reaches Case Else.
                Command = Argument.Substring(1).ToLowerInvariant()
            End If
        Next
        If ListAt IsNot Nothing AndAlso ListAt.Scheme <> System.Uri.UriSchemeHttps Then
            ' Plain http is accepted only for a loopback address.
            If ListAt.Scheme <> Uri.UriSchemeHttp OrElse Not ListAt.IsLoopback Then
                Result("Failed", "A list of pieces must be on https.")
                Return Failure(Command)
            End If
        End If
        ' A key of one's own may be given on the command line anyway, and ought thus
        ' not to bring an unknown list made elsewhere to life; it is only believed of
        ' a list that sits on this computer.
        If OwnKey <> "" Then
            If ListAt Is Nothing OrElse Not ListAt.IsLoopback Then
                Result("Failed", "A key of one's own is only for a list on this computer.")
                Return Failure(Command)
            End If
        End If
        Dim Place As New Workplace(Install)
        ' /anywhere skips this check for an uninstaller beside the program.
        If Not Anywhere AndAlso (Not Directory.Exists(Install) OrElse Directory.GetFiles(Install, "unins*.exe").Length = 0) Then
            Result("Failed", "This copy was not put here by Setup, so it is not updated.")
            Return Failure(Command)
        End If
        Try
            Select Case Command
                Case "check"
                    Return Checking(Place, ListAt, OwnKey, LookOnly:=False)
                Case "look"
                    Return Checking(Place, ListAt, OwnKey, LookOnly:=True)
                Case "apply"
                    Return Putting(Place, Restart, Continuing, Gate, Args)
                Case "recover"
                    Applying.Recover(Place)
                    Return AppliedOk
                Case Else
                    Result("Failed", "Say /check, /apply or /recover.")
                    ' An unknown command exits with 1 even when the command was written as
                    ' check or look.
                    Return 1
            End Select
        Catch ex As Exception
            ' The log keeps the whole exception, while the output line carries only the
            ' message.
            Place.Log("Stopped: " & ex.ToString())
            Result("Failed", ex.Message)
            Return Failure(Command)
        End Try
    End Function

    '''<summary>What the exit code is when the day ends without a build in
    ''' place, more so if the return of it was wished for.</summary>
    Private Function Failure(Command As String) As Integer
        ' A failed /check or /look exits with 6, and every other command exits with 1.
        If Command = "check" OrElse Command = "look" Then Return 6
        Return 1
    End Function

    Private Sub Result(Name As String, Words As String)
        ' Line breaks are flattened so a result is always one output line. The words may still
        ' hold "|", so a reader should take everything after the second "|".
        Console.Out.WriteLine("RESULT|" & Name & "|" & Words.Replace(vbCr, " ").Replace(vbLf, " "))
        ' Flushed so the reader sees each line while this process is still running.
        Console.Out.Flush()
    End Sub

    ''' <summary>Carries a /check or a /look out, in a fashion that no one's
    ''' work is prevented by it.</summary>
    Private Function Checking(Place As Workplace, ListAt As Uri, OwnKey As String, LookOnly As Boolean) As Integer
        ' Failing to lower the priority is ignored.
        Try : Process.GetCurrentProcess().PriorityClass = ProcessPriorityClass.BelowNormal : Catch : End Try
        ' A putting that was cut off is set straight before anything new is staged.
        Applying.Recover(Place)
        Dim LastPercent As Integer = -1
        Dim Reading As StageResult = Staging.RunAsync(New UpdateOptions() With {
            .Install = Place.Install,
            .ListAddress = ListAt,
            .LookOnly = LookOnly,
            .PublicKey = If(OwnKey <> "", OwnKey, UpdateKeys.PublicKey),
            .Progress = Sub(Percent As Integer, Words As String)
                            ' LastPercent starts at -1, so the first report is always written.
                            ' After that, a line is written only when the percent changes,
                            ' except that "Downloading" lines always pass.
                            If Percent <> LastPercent OrElse Words.StartsWith("Downloading", StringComparison.Ordinal) Then
                                LastPercent = Percent
                                Console.Out.WriteLine("PROGRESS|" & Percent & "|" & Words)
                                Console.Out.Flush()
                            End If
                        End Sub}).GetAwaiter().GetResult()
        Place.Log(Reading.Outcome.ToString() & ": " & Reading.Detail)
        Result(Reading.Outcome.ToString(), Reading.Detail)
        ' The exit code is the numeric value of the outcome.
        Return CInt(Reading.Outcome)
    End Function

    ''' <summary>Puts the pieces that are waiting in their places.</summary>
    Private Function Putting(Place As Workplace, Restart As Boolean, Continuing As Boolean, Gate As String, Args As String()) As Integer
        If Not Applying.WaitForProgram(120, Gate) Then
            Result("Failed", "Desktop Minder is still running, so it was not updated now.")
            Return AppliedNot
        End If
        ' The state in the middle of a putting is set straight, even if the run had
        ' otherwise been abandoned, before another run is carried out.
        Applying.Recover(Place)
        Dim Plan As ReadyPlan = Nothing
        If File.Exists(Place.ReadyFile) Then Plan = ReadyPlan.FromJson(File.ReadAllText(Place.ReadyFile))
        ' An unreadable ready file and a plan with neither files nor removals both count as
        ' nothing waiting.
        If Plan Is Nothing OrElse (Plan.Files.Count = 0 AndAlso Plan.Remove.Count = 0) Then
            Result("Failed", "There is nothing waiting to be put in place.")
            Return AppliedNot
        End If

        ' In the first run only the Updater's own components are put in place, and then the
        ' new Updater is started with /continue. That second run skips this block.
        If Plan.ChangesUpdater AndAlso Not Continuing Then
            Dim Problem As String = Applying.Apply(Place, Plan, Applying.Subset.UpdaterOnly)
            If Problem <> "" Then
                Result("Failed", Problem)
                If Restart Then StartProgram(Place)
                Return AppliedNot
            End If
            Dim NewUpdater As String = Path.Combine(Place.Install, "Desktop Minder Updater.exe")
            ' If the new Updater is not there, this run goes on and puts the program's pieces
            ' in place itself.
            If File.Exists(NewUpdater) Then
                ' Each argument is quoted, so paths with spaces reach the new Updater intact.
                ' /restart travels along with the rest.
                Dim Next_ As New ProcessStartInfo(NewUpdater) With {.UseShellExecute = False, .CreateNoWindow = True}
                Next_.Arguments = String.Join(" ", Args.Concat({"/continue"}).Select(AddressOf Quoted))
                ' This run ends at once with success. The result line and any restart come
                ' from the new process.
                Process.Start(Next_)
                Return AppliedOk
            End If
        End If

        ' Other is used when nothing of the Updater is in the plan or it was put in place by
        ' an earlier run. ProgramOnly is used when this same run has just put it in place.
        Dim ProgramProblem As String = Applying.Apply(Place, Plan, If(Continuing OrElse Not Plan.ChangesUpdater(), Applying.Subset.Other, Applying.Subset.ProgramOnly))
        If ProgramProblem <> "" Then
            Place.Log("Not applied: " & ProgramProblem)
            Staging.ClearStage(Place)
            Result("Failed", ProgramProblem)
            ' With /restart, the program is started again even after a failure, so it is not
            ' left closed.
            If Restart Then StartProgram(Place)
            Return AppliedNot
        End If
        ' Finish runs before the result is written, so "Applied" is only reported once it has
        ' returned.
        Applying.Finish(Place)
        Place.Log("Applied version " & Plan.Version & " (" & Plan.Files.Count & " files).")
        Result("Applied", "Desktop Minder " & Plan.Version & " is in place.")
        If Restart Then StartProgram(Place)
        Return AppliedOk
    End Function

    ''' <summary>One argument in quotes, its quotes and the backslashes before them
    ''' escaped, so the new process reads it back as it was.</summary>
    Private Function Quoted(Argument As String) As String
        Return """" & Text.RegularExpressions.Regex.Replace(Text.RegularExpressions.Regex.Replace(Argument, "(\\*)""", "$1$1\"""), "(\\+)$", "$1$1") & """"
    End Function

    Private Sub StartProgram(Place As Workplace)
        Try
            Dim Program As String = Path.Combine(Place.Install, "Desktop Minder.exe")
            ' The program is started through the shell and runs from the install folder.
            If File.Exists(Program) Then Process.Start(New System.Diagnostics.ProcessStartInfo(Program) With {
                                                                          .UseShellExecute = True, .WorkingDirectory = Place.Install})
        Catch ex As Exception
            Place.Log("Could not start Desktop Minder: " & ex.Message)
        End Try
    End Sub

End Module
