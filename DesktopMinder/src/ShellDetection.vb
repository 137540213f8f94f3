Imports FenreVel

''' <summary>
''' The process is declared the Windows replacement shell when it is
''' launched with the /shell flag OR the system has been told to start it
''' as the shell.
''' </summary>
''' <remarks>
''' Winlogon\Shell is read per-user with LocalMachine as the fallback.
''' Writing it always targets this user's own area, never the machine-wide
''' value, so a standard account can set it.
''' </remarks>
Public Module ShellDetection
    Private Const WinlogonKey As String = "Software\Microsoft\Windows NT\CurrentVersion\Winlogon"
    Private Const ShellValue As String = "Shell"

    Private _Checked As Boolean = False
    Private _IsShell As Boolean = False

    ''' <summary>
    ''' The determination - computed once at first call. True only when the
    ''' process was launched with /shell, OR the system's Winlogon Shell is
    ''' this executable (a fresh process started as the Windows shell
    ''' carries no args).
    ''' </summary>
    ''' <returns>True in shell mode.</returns>
    Public Function IsShellMode() As Boolean
        ' Cached for the process, so a later SetRegisteredShell does not change this answer.
        If _Checked Then Return _IsShell
        ' When the flag is present, the registry is never read.
        _IsShell = New CommandLineArgs().Has("shell") OrElse IsRegisteredShell()
        _Checked = True
        Return _IsShell
    End Function

    ''' <summary>
    ''' Whether the system's Winlogon Shell is configured to THIS app - read
    ''' from the current user's area, falling back to the machine value, and
    ''' comparing by executable file name so a copy at any path of this
    ''' program still answers as ours.
    ''' </summary>
    ''' <returns>True when Winlogon Shell points at this program.</returns>
    Public Function IsRegisteredShell() As Boolean
        Dim Configured As String = ReadShellValue(Microsoft.Win32.Registry.CurrentUser)
        ' An empty or whitespace value in the user's area counts as unset and falls back to the
        ' machine value.
        If String.IsNullOrWhiteSpace(Configured) Then _
            Configured = ReadShellValue(Microsoft.Win32.Registry.LocalMachine)
        Return PointsAtUs(Configured)
    End Function

    ''' <summary>
    ''' Set or clear the registered shell - always in this user's own
    ''' Winlogon area, quoting our own executable so a path with spaces
    ''' launches cleanly. Reads back what resulted, so the caller judges
    ''' success against what is now true, not what was attempted.
    ''' </summary>
    ''' <param name="Wanted">True to register this program as the Windows
    ''' shell, False to clear the value.</param>
    ''' <returns>True when the result now matches Wanted.</returns>
    Public Function SetRegisteredShell(ByVal Wanted As Boolean) As Boolean
        Try
            Using Key As Microsoft.Win32.RegistryKey =
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(WinlogonKey, True)
                If Key Is Nothing Then Return False
                If Wanted Then
                    ' For example, C:\Program Files\App\app.exe is stored with surrounding quotes
                    ' so the space does not split the command.
                    Key.SetValue(ShellValue, """" & Application.ExecutablePath & """",
                        Microsoft.Win32.RegistryValueKind.String)
                Else
                    ' Clearing a value that is already absent is not an error.
                    Key.DeleteValue(ShellValue, False)
                End If
            End Using
        Catch ex As Exception
        End Try
        ' Only the user's value is read back. A machine value pointing here does not count, and
        ' clearing succeeds when the user value is gone or names another program.
        Return PointsAtUs(ReadShellValue(Microsoft.Win32.Registry.CurrentUser)) = Wanted
    End Function


    Private Function ReadShellValue(ByVal Root As Microsoft.Win32.RegistryKey) As String
        Try
            Using Key As Microsoft.Win32.RegistryKey =
                Root.OpenSubKey(WinlogonKey, False)
                If Key Is Nothing Then Return ""
                ' A missing value gives "", and a non-string value is compared as its text.
                Return If(Key.GetValue(ShellValue)?.ToString(), "")
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function PointsAtUs(ByVal Configured As String) As Boolean
        If String.IsNullOrWhiteSpace(Configured) Then Return False
        Dim FirstToken_ As String = FirstToken(Configured)
        If FirstToken_ = "" Then Return False
        Dim OurPath As String = OurExecutablePath()
        If OurPath = "" Then Return False
        If String.Equals(FirstToken_, OurPath, StringComparison.OrdinalIgnoreCase) Then Return True
        Try
            ' Any executable with the same file name in another folder also matches.
            Return String.Equals(IO.Path.GetFileName(FirstToken_),
                IO.Path.GetFileName(OurPath), StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function FirstToken(ByVal CommandLine As String) As String
        Dim Said As String = CommandLine.Trim
        If Said = "" Then Return ""
        If Said.StartsWith("""") Then
            ' For example, "C:\A B\x.exe" /arg gives C:\A B\x.exe. An empty or unclosed quote
            ' falls back to stripping quotes from both ends.
            Dim Closer As Integer = Said.IndexOf(""""c, 1)
            If Closer > 1 Then Return Said.Substring(1, Closer - 1)
            Return Said.Trim(""""c)
        End If
        Dim Space As Integer = Said.IndexOf(" "c)
        ' An unquoted command ends at its first space, so explorer.exe /x gives explorer.exe.
        Return If(Space > 0, Said.Substring(0, Space), Said)
    End Function

    Private Function OurExecutablePath() As String
        Try
            ' The program's own file, as SetRegisteredShell writes it (under Mono the main module is
            ' mono itself). An unreadable path gives "", which makes PointsAtUs answer False.
            Return If(Application.ExecutablePath, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
