Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32


''' <summary> Finds and opens things in Visual Studio. </summary>
''' <remarks>
''' <para>Visual Studio is located through the <c>devenv.exe</c> shortcut filed under
''' <c>App Paths</c> for the machine. If that shortcut is not filed, the COM class the
''' <c>.sln</c> extension resolves to is tried.</para>
''' </remarks>
Public NotInheritable Class VisualStudio

    ''' <summary> The error Windows gives when an application needs to be elevated. </summary>
    Const ElevationRequired = 740

    Private Sub New()

    End Sub

    ''' <summary> Returns the path of Visual Studio, <c>""</c> if it is not installed. </summary>
    Public Shared Function Devenv() As String

        ' The App Paths entry may hold a quoted path, so it is unquoted before it is looked
        ' for on disk.
        Dim Path = Unquoted(ReadDefault(Registry.LocalMachine,
                                        "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\devenv.exe"))
        If Path <> "" AndAlso File.Exists(Path) Then Return Path

        Try
            Dim Progid = ReadDefault(Registry.ClassesRoot, "VisualStudio.Solution\CurVer")
            If Progid <> "" Then

                Dim Clsid = ReadDefault(Registry.ClassesRoot, Progid & "\CLSID")
                If Clsid <> "" Then

                    ' The server entry is a command line, so only its executable is kept.
                    Path = Unquoted(ReadDefault(Registry.ClassesRoot, "CLSID\" & Clsid & "\LocalServer32"))
                    If Path <> "" AndAlso File.Exists(Path) Then Return Path

                End If

            End If
        Catch Ex As Exception
            ' The registration could not be read, so Visual Studio is taken as not installed
        End Try

        Return ""

    End Function

    ''' <summary> Opens Visual Studio on <paramref name="Target"/> - a solution, a project or
    ''' a folder. </summary>
    ''' <remarks>
    ''' <para>Returns <c>""</c> when it opens, or the reason it did not.</para>
    ''' </remarks>
    Public Shared Function Open(Target As String, Owner As Control) As String

        Dim Program = Devenv()
        If Program = "" Then Return "Visual Studio is not installed on this computer."

        Dim Started As Process = Nothing
        Try
            ' It is started directly first. A folder target works in itself, and a file works
            ' in the folder that holds it.
            Started = Process.Start(New ProcessStartInfo(Program) With {
                .Arguments = """" & Target & """",
                .UseShellExecute = False,
                .WorkingDirectory = If(Directory.Exists(Target), Target, Path.GetDirectoryName(Target))})

        Catch Ex As Win32Exception When Ex.NativeErrorCode = ElevationRequired
            ' Error 740 comes when the executable asks to run elevated. Going through the
            ' shell lets Windows show the elevation prompt instead.
            Try
                Started = Process.Start(New ProcessStartInfo(Program) With {
                    .Arguments = """" & Target & """",
                    .UseShellExecute = True,
                    .WorkingDirectory = If(Directory.Exists(Target), Target, Path.GetDirectoryName(Target))})
            Catch ShellEx As Exception
                Return "Visual Studio would not start: " & ShellEx.Message
            End Try

        Catch Ex As Exception
            Return "Visual Studio would not start: " & Ex.Message

        End Try

        ' Start gives Nothing when no new process was started, which the shell path can do.
        If Started Is Nothing Then Return "Visual Studio would not start."

        Dim Desk = Desktop_General.Around(Owner)
        If Desk IsNot Nothing Then Desk.RegisterProcess(Started)

        ' This is not awaited, so Open returns at once while the window is sought in the
        ' background.
        BringForward(Started)

        Return ""

    End Function

    ''' <summary>
    ''' A missing key, an unreadable key or a default value that is not text all read as "".
    ''' </summary>
    Private Shared Function ReadDefault(Hive As RegistryKey, KeyPath As String) As String

        Try
            Using Key = Hive.OpenSubKey(KeyPath)
                If Key Is Nothing Then Return ""
                Return TryCast(Key.GetValue(""), String) & ""
            End Using
        Catch Ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary> The executable of a shell command, whichever way the command is quoted. </summary>
    Private Shared Function Unquoted(Command As String) As String

        Dim Path = (Command & "").Trim
        If Path = "" Then Return ""
        ' A quoted command is the text up to the closing quote, so "C:\VS\devenv.exe" /x gives
        ' C:\VS\devenv.exe. With no closing quote, or nothing between the quotes, the quotes
        ' are trimmed off instead.
        If Path.StartsWith("""") Then
            Dim Close = Path.IndexOf(""""c, 1)
            Return If(Close > 1, Path.Substring(1, Close - 1), Path.Trim(""""c))
        End If

        ' An unquoted command is cut after the first .exe, so spaces in the path survive:
        ' C:\VS 1\devenv.exe /x gives C:\VS 1\devenv.exe. With no .exe the whole text is kept.
        Dim Exe = Path.IndexOf(".exe", StringComparison.OrdinalIgnoreCase)
        Return If(Exe > 0, Path.Substring(0, Exe + 4), Path)

    End Function

    ''' <summary> Brings the main window of a newly started Visual Studio to the front. </summary>
    Private Shared Async Function BringForward(Started As Process) As Task

        ' There are at most 150 passes 100 ms apart, about 15 seconds, and an exit ends the
        ' watch at once.
        For Attempts = 1 To 150
            Await Task.Delay(100)
            ' Refresh drops cached process data, so the exit and the window are seen afresh.
            Started.Refresh()
            If Started.HasExited Then Exit Function

            Dim Window = Started.MainWindowHandle
            If Window <> IntPtr.Zero Then
                Try
                    WindowWatch.Raise(Window)
                Catch Ex As Exception
                    ' The window was closed before the raise reached it
                End Try
            End If

            ' A window found in the first nine passes is raised again on each later pass. From
            ' the tenth pass on, the first raise ends the watch.
            If Attempts >= 10 AndAlso Window <> IntPtr.Zero Then Exit For
        Next

    End Function

End Class
