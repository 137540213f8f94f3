Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The tools this computer already has that the publishing panels drive: the
''' web-deploy tool (msdeploy) that sends a website to the hosting servers, and
''' the build program (MSBuild) that builds a program or a website. They are
''' installed by other programs on this computer, so they are found where they
''' register or install themselves, or wherever the Visual Studio locator
''' (vswhere) says; a place the user has chosen comes first.
''' </summary>
Public NotInheritable Class HostTools
    ''' <summary>The places of settings for the web-deploy tool.</summary>
    Public Const WebDeployKey As String = "webdeploy"

    ''' <summary>The places of settings for the build program.</summary>
    Public Const MsBuildKey As String = "msbuild"

    ''' <summary>The file-name of the web-deploy tool.</summary>
    Public Const WebDeployExe As String = "msdeploy.exe"

    ''' <summary>The file-name of the build program.</summary>
    Public Const MsBuildExe As String = "MSBuild.exe"

    ''' <summary>
    ''' The one found build program, remembered for sixty seconds at a time so
    ''' the locator is not asked on every call; a chosen place is handed back
    ''' every time, unremembered.
    ''' </summary>
    Private Shared Found_ As String = ""
    Private Shared FoundAt As Date = Date.MinValue
    Private Shared ReadOnly Gate As New Object()

    ''' <summary>
    ''' Only shared members, so no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The way to the web-deploy tool of this computer: the user's own place
    ''' first, else the one the tool registers of itself, else the regular
    ''' install place; <c>""</c> if none is found.
    ''' </summary>
    Public Shared Function WebDeploy() As String
        Try
            Dim Chosen As String = Helpers.Chosen(WebDeployExe)
            If Chosen <> "" Then Return Chosen
            ' Version 3 is tried before 4; the first whose recorded folder holds the tool wins.
            For Each Version As String In {"3", "4"}
                Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(
                    "SOFTWARE\Microsoft\IIS Extensions\MSDeploy\" & Version)
                    ' A missing key or a value that is not text gives Nothing and moves on.
                    Dim Place As String = TryCast(Key?.GetValue("InstallPath"), String)
                    If Not String.IsNullOrEmpty(Place) _
                        AndAlso File.Exists(Path.Combine(Place, WebDeployExe)) Then _
                        Return Path.Combine(Place, WebDeployExe)
                End Using
            Next
            Dim Standard As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
                "IIS", "Microsoft Web Deploy V3", WebDeployExe)
            If File.Exists(Standard) Then Return Standard
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The way to the build program of this computer: the user's own place
    ''' first, else one found by the locator and remembered for sixty seconds;
    ''' <c>""</c> if none is found.
    ''' </summary>
    Public Shared Function MsBuild() As String
        ' A chosen place bypasses the remembered answer entirely.
        Dim Chosen As String = Helpers.Chosen(MsBuildExe)
        If Chosen <> "" Then Return Chosen
        SyncLock Gate
            ' Date.MinValue makes the first call always ask, and UtcNow keeps clock changes from
            ' stretching or cutting the minute.
            If Date.UtcNow - FoundAt < TimeSpan.FromSeconds(60) Then
                ' A remembered empty answer is handed back too, so a missing locator is not asked
                ' again within the minute; a remembered place that has since vanished forces a new
                ' ask.
                If Found_ = "" OrElse File.Exists(Found_) Then Return Found_
            End If
            ' The time is set even when nothing was found.
            Found_ = Asked()
            FoundAt = Date.UtcNow
            Return Found_
        End SyncLock
    End Function

    ''' <summary>Asks the locator (vswhere); <c>""</c> when there is none or it cannot be asked.</summary>
    Private Shared Function Asked() As String
        Try
            Dim Locator As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86),
                "Microsoft Visual Studio", "Installer", "vswhere.exe")
            If Not File.Exists(Locator) Then Return ""
            Dim Asking As New ProcessStartInfo(Locator) With {
                .RedirectStandardOutput = True, .UseShellExecute = False, .CreateNoWindow = True}
            ' Each part is passed as one argument, so "*" and the search pattern reach the locator
            ' as they are.
            For Each Part As String In {"-products", "*", "-prerelease",
                "-requires", "Microsoft.Component.MSBuild",
                "-find", "MSBuild\**\Bin\MSBuild.exe"}
                FenreVel.Net48.ArgumentList(Asking).Add(Part)
            Next
            Using Finder As Process = Process.Start(Asking)
                Dim Answer As Task(Of String) = Finder.StandardOutput.ReadToEndAsync()
                ' The lock is held while asking, so a locator that hangs is killed after fifteen
                ' seconds rather than blocking every other caller.
                If Not Answer.Wait(15000) Then
                    Try
                        Finder.Kill()
                    Catch ex As Exception
                    End Try
                    Return ""
                End If
                ' Splitting on both CR and LF and dropping empty entries leaves one place per
                ' line.
                Dim Places As List(Of String) =
                    Answer.Result.Split({ControlChars.Cr, ControlChars.Lf},
                        StringSplitOptions.RemoveEmptyEntries).
                        Where(Function(One) File.Exists(One)).ToList()
                ' Among the places that exist, the last in reverse name order that has web targets
                ' wins; if none has them, the last in reverse name order is taken anyway.
                Return If(Places.OrderByDescending(Function(One) One,
                        StringComparer.OrdinalIgnoreCase).
                        FirstOrDefault(Function(One) WebTargets(One) <> ""),
                    Places.OrderByDescending(Function(One) One,
                        StringComparer.OrdinalIgnoreCase).FirstOrDefault())
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The file that lets a build program build a website, found in the
    ''' Visual Studio folders beside the given build program, newest version
    ''' folder first, or <c>""</c> if a build program there builds programs only.
    ''' </summary>
    Public Shared Function WebTargets(ByVal MsBuildPath As String) As String
        Try
            ' Three levels up from the build program is its MSBuild folder, so
            ' "C:\VS\MSBuild\Current\Bin\MSBuild.exe" gives
            ' "C:\VS\MSBuild\Microsoft\VisualStudio".
            Dim Discovered As String = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(
                Path.GetDirectoryName(MsBuildPath))), "Microsoft", "VisualStudio")
            If Not Directory.Exists(Discovered) Then Return ""
            ' Version folders are tried in reverse ordinal name order, and the first holding the
            ' targets file wins.
            For Each Version As String In Directory.GetDirectories(Discovered, "v*").
                    OrderByDescending(Function(One) One, StringComparer.OrdinalIgnoreCase)
                Dim Targets As String = Path.Combine(Version, "WebApplications",
                    "Microsoft.WebApplication.targets")
                If File.Exists(Targets) Then Return Targets
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>Tells, for the web-deploy tool at the given place, whether it is there and which version it is.</summary>
    Friend Shared Function ExamineWebDeploy(ByVal Where As String,
            ByVal Cancel As Threading.CancellationToken) As Task(Of Helpers.Verdict)
        If Where = "" OrElse Not File.Exists(Where) Then _
            Return Task.FromResult(New Helpers.Verdict With {.How = Helpers.Standing.Absent})
        Dim Holds As String = ""
        Try
            Dim Found As String = FileVersionInfo.GetVersionInfo(Where).ProductVersion
            If Not String.IsNullOrEmpty(Found) Then Holds = "Version " & Found
        Catch ex As Exception
        End Try
        ' Able does not depend on the version being readable; Called then stays "".
        Return Task.FromResult(New Helpers.Verdict With {.How = Helpers.Standing.Able,
            .Called = Holds})
    End Function

    ''' <summary>Tells, for the build program at the given place, whether it is there, which version it is and whether it can build websites.</summary>
    Friend Shared Function ExamineMsBuild(ByVal Where As String,
            ByVal Cancel As Threading.CancellationToken) As Task(Of Helpers.Verdict)
        If Where = "" OrElse Not File.Exists(Where) Then _
            Return Task.FromResult(New Helpers.Verdict With {.How = Helpers.Standing.Absent})
        Dim Holds As String = ""
        Try
            Dim Found As String = FileVersionInfo.GetVersionInfo(Where).ProductVersion
            ' Only the part before "+" is kept, so "17.8.3+abc" is shown as "Version 17.8.3".
            If Not String.IsNullOrEmpty(Found) Then Holds = "Version " & Found.Split("+"c)(0)
        Catch ex As Exception
        End Try
        ' A build program without web targets is still reported, as Partly, with the version kept.
        If WebTargets(Where) = "" Then
            Return Task.FromResult(New Helpers.Verdict With {.How = Helpers.Standing.Partly,
                .Called = Holds, .Lacking =
                "has no web publishing tools, so it can build a program but not a " &
                "website (add the ""ASP.NET and web development"" part of Visual Studio or " &
                "of its Build Tools)."})
        End If
        Return Task.FromResult(New Helpers.Verdict With {.How = Helpers.Standing.Able,
            .Called = Holds})
    End Function
End Class
