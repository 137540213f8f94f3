Imports FenreVel
Imports Microsoft.Win32

''' <summary>The programs that open when your computer does, and a starter for each of them</summary>
Public NotInheritable Class StartupApps

    ''' <summary>The three places a windows program can be set to open itself</summary>
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const RunOnceKey As String = "Software\Microsoft\Windows\CurrentVersion\RunOnce"
    Private Const ApprovedKey As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\StartupApproved\"

    Private Sub New()
    End Sub

    ''' <summary>One thing told to open when the computer does, and which side you keep it on</summary>
    Public NotInheritable Class Entry

        Public Name As String = ""
        Public CommandLine As String = ""
        Public Enabled As Boolean = True
        Public Source As String = ""

    End Class

    ''' <summary>Every thing set to open on the next boot, enabled or not</summary>
    Public Shared Function Listed() As List(Of Entry)
        Dim Every As New List(Of Entry)()

        FromKey(Every, Registry.LocalMachine, RunKey, "Run", "HKLM Run")
        FromKey(Every, Registry.CurrentUser, RunKey, "Run", "HKCU Run")

        'A run once entry goes after it has gone, so a working toggle is how to keep it
        'from coming straight back from the key outside
        FromKey(Every, Registry.CurrentUser, RunOnceKey, "", "HKCU RunOnce")

        FromFolder(Every, Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup), "common Startup")
        FromFolder(Every, Environment.GetFolderPath(Environment.SpecialFolder.Startup), "Startup")

        Return Every
    End Function

    Private Shared Sub FromKey(Into As List(Of Entry), Root As RegistryKey, Sub_ As String, Approved As String, Source As String)
        Try
            Using Reads As RegistryKey = Root.OpenSubKey(Sub_)
                If Reads Is Nothing Then Exit Sub

                For Each Named As String In Reads.GetValueNames()

                    ' A value that is missing or not text reads as empty and is skipped, so every
                    ' entry kept has a command line.
                    Dim Command As String = If(Reads.GetValue(Named)?.ToString(), "").Trim()

                    If Command = "" Then Continue For

                    ' Run once has no approved list of its own, so its entries always count as on;
                    ' the Run keys ask the approved key under the same root.
                    Into.Add(New Entry With {.Name = Named, .CommandLine = Command, .Source = Source,
                             .Enabled = (Approved = "" OrElse IsApproved(Root, Approved, Named))})
                Next
            End Using
        Catch Do_ As Exception
        End Try
    End Sub

    Private Shared Sub FromFolder(Into As List(Of Entry), Folder As String, Source As String)
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not IO.Directory.Exists(Folder) Then Exit Sub

            ' The root hangs on the exact label given for the user's own folder; any other label
            ' reads the machine's approved list.
            Dim Root As RegistryKey = If(Source = "Startup", Registry.CurrentUser, Registry.LocalMachine)

            For Each Where As String In IO.Directory.EnumerateFiles(Folder)

                ' The desktop.ini file only holds how the folder looks, so it is no program to
                ' list.
                If IO.Path.GetFileName(Where).Equals("desktop.ini", StringComparison.OrdinalIgnoreCase) Then Continue For

                ' The path is wrapped in quotes so a folder with spaces still reads back whole,
                ' with no arguments after it.
                Into.Add(New Entry With {.Name = IO.Path.GetFileName(Where), .CommandLine = """" & Where & """",
                         .Source = Source, .Enabled = IsApproved(Root, "StartupFolder", IO.Path.GetFileName(Where))})
            Next
        Catch Do_ As Exception
        End Try
    End Sub

    Private Shared Function IsApproved(Root As RegistryKey, Where As String, Name As String) As Boolean
        Try
            Using Reads As RegistryKey = Root.OpenSubKey(ApprovedKey & Where)

                Dim Was As Byte() = TryCast(Reads?.GetValue(Name), Byte())

                ' No approval value at all means the entry has never been turned off.
                If Was Is Nothing OrElse Was.Length = 0 Then Return True

                'Windows records the first byte of the key as an odd number when it has
                'been turned off by hand in the startup apps list of the settings window
                Return (Was(0) And 1) = 0
            End Using
        Catch
            ' A key that cannot be read leaves the entry on, as Windows would.
            Return True
        End Try
    End Function

    ''' <summary>A line that is to open this very application again</summary>
    Private Shared Function IsOurs(CommandLine As String) As Boolean
        Try
            Dim What As String = Program(CommandLine)

            ' The file name alone also counts, so a copy of this program somewhere else is not
            ' started a second time.
            Return What.Equals(Application.ExecutablePath, StringComparison.OrdinalIgnoreCase) OrElse
                   IO.Path.GetFileName(What).Equals(IO.Path.GetFileName(Application.ExecutablePath), StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    '''<summary>To start one of these just as windows started it, and its own words</summary>
    Private Shared Function Launch(One As Entry) As Boolean
        Try
            Dim What As String = Program(One.CommandLine)

            If What = "" Then Return False

            ' Span trims the line just as this one does, so the cut falls right after the program;
            ' "a.exe -x" leaves "-x".
            Dim Args As String = One.CommandLine.Trim().Substring(Span(One.CommandLine)).Trim()

            Process.Start(New ProcessStartInfo(What, Args) With {.UseShellExecute = True})

            Return True
        Catch Say As Exception
            ' A log that cannot be written is let go, so one failed start never stops the rest.
            Try : IO.File.AppendAllText(Busy.Log, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  startup app " & One.Name & " (" & One.Source & ") did not start: " & Say.Message & Environment.NewLine) : Catch : End Try
            Return False
        End Try
    End Function

    ''' <summary>The program a line of startup tells, no matter how many twists it wears</summary>
    Public Shared Function Program(CommandLine As String) As String
        Dim Line_ As String = If(CommandLine, "").Trim()

        If Line_ = "" Then Return ""

        If Line_.StartsWith("""") Then
            Dim Until_ As Integer = Line_.IndexOf(""""c, 1)
            ' A closing quote with something inside gives the path between them; "\"C:\x y\a.exe\"
            ' -m" gives C:\x y\a.exe. Without one, the quotes are only stripped.
            Return If(Until_ > 1, Line_.Substring(1, Until_ - 1), Line_.Trim(""""c))
        End If

        Dim Space_ As Integer = Cut(Line_)
        ' A trimmed line cannot begin with a space, so anything found here is after the program;
        ' "a.exe /min" gives a.exe.
        Return If(Space_ > 0, Line_.Substring(0, Space_), Line_)
    End Function

    Private Shared Function Span(CommandLine As String) As Integer
        Dim Line_ As String = CommandLine.Trim()

        If Line_.StartsWith("""") Then
            Dim Until_ As Integer = Line_.IndexOf(""""c, 1)
            ' One past the closing quote, so the rest is the arguments; "\"a.exe\" -x" gives 7.
            Return If(Until_ > 1, Until_ + 1, Line_.Length)
        End If

        Dim Space_ As Integer = Cut(Line_)
        Return If(Space_ > 0, Space_, Line_.Length)
    End Function

    ''' <summary>Where an unquoted program ends: the first space after which the part before is a file, as windows reads it</summary>
    Private Shared Function Cut(Line_ As String) As Integer
        Dim At As Integer = Line_.IndexOf(" "c)
        Do While At > 0
            If IO.File.Exists(Line_.Substring(0, At)) Then Return At
            At = Line_.IndexOf(" "c, At + 1)
        Loop
        If IO.File.Exists(Line_) Then Return -1
        Return Line_.IndexOf(" "c)
    End Function

    ''' <summary>To take a run once thing out of the key it goes from</summary>
    Private Shared Sub Forget(Name As String)
        Try
            Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(RunOnceKey, True)
                ' No key or no value is no error here.
                Key?.DeleteValue(Name, False)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>To start each of the listed programs, as windows started them, a moment
    ''' apart, and give back how many of them opened</summary>
    Public Shared Async Function Start() As Task(Of Integer)
        ' Outside shell mode nothing is started and the count is nought.
        If Not ShellDetection.IsShellMode() Then Return 0

        Dim Started As Integer = 0

        For Each One As Entry In Listed()

            If Not One.Enabled OrElse IsOurs(One.CommandLine) Then Continue For

            ' The start runs off this thread, so a slow one does not hold up the window.
            If Await Task.Run(Function() Launch(One)) Then Started += 1

            ' A run once entry is taken out after any try, started or not.
            If One.Source = "HKCU RunOnce" Then Forget(One.Name)

            ' The pause comes after failed starts too, so each is spaced the same.
            Await Task.Delay(750)
        Next

        Return Started
    End Function

End Class
