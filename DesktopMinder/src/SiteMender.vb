Imports System.Threading
Imports FenreVel

''' <summary>
''' Puts right the absolute folder paths named inside a website's own settings files
''' (the *.user files beside it and IIS Express's applicationhost.config under its .vs
''' folder) once a folder changes name or moves to a new parent. Only a path that fails
''' to resolve is touched: one that names an object on the disk is left as it stands.
''' </summary>
Public NotInheritable Class SiteMender
    ''' <summary>
    ''' Background mends queued or running, read by Settled.
    ''' </summary>
    Private Shared Outstanding As Integer
    Private Shared Listening As Integer

    ''' <summary>
    ''' The website folders that have already been tidied and left unchanged, remembered
    ''' with the state of the files that named them, so a website need not be read again
    ''' until one of its settings files is touched.
    ''' </summary>
    Private Shared ReadOnly Clean As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Stops a second files-changed event from tidying a website beside the first,
    ''' the two overlapping and turning each other's edits into a torn settings file.
    ''' </summary>
    Private Shared ReadOnly Mending As New Object

    ''' <summary>The problems already told of, so the log is not filled with one line each save.</summary>
    Private Shared ReadOnly Told As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Matches a drive-rooted path in raw file text, entities such as &amp;amp; included. The
    ''' lookbehind stops a match from starting inside a word. Quotes, angle brackets, semicolons and
    ''' line ends close a match, so paths in a semicolon list come out one by one. Spaces are
    ''' allowed, so a match may carry trailing blanks, which callers trim.
    ''' </summary>
    Private Shared ReadOnly PathText As New Text.RegularExpressions.Regex(
        "(?<![A-Za-z0-9])[A-Za-z]:\\(?:&(?:amp|lt|gt|quot|apos|#\d+);|[^""'<>|?*;\r\n])*",
        Text.RegularExpressions.RegexOptions.Compiled)
    Private Shared ReadOnly VirtualDirectory As New Text.RegularExpressions.Regex(
        "<virtualDirectory\b[^>]*>", Text.RegularExpressions.RegexOptions.IgnoreCase Or
        Text.RegularExpressions.RegexOptions.Compiled)
    Private Shared ReadOnly SiteName As New Text.RegularExpressions.Regex(
        "<site\b[^>]*?\bname\s*=\s*""(?<name>[^""]*)""",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)
    Private Shared ReadOnly RootDirectory As New Text.RegularExpressions.Regex(
        "\bpath\s*=\s*""/""", Text.RegularExpressions.RegexOptions.IgnoreCase Or
        Text.RegularExpressions.RegexOptions.Compiled)
    Private Shared ReadOnly PhysicalPath As New Text.RegularExpressions.Regex(
        "\bphysicalPath\s*=\s*""(?<where>[^""]*)""",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)

    Private Sub New()
    End Sub

    ''' <summary>Starts watching the folder moves, once only.</summary>
    Public Shared Sub Listen()
        ' Only the first call adds the handler, even when several threads call at once.
        If Interlocked.Exchange(Listening, 1) = 0 Then AddHandler FileChanges.Moved, AddressOf Heard
    End Sub

    ''' <summary>
    ''' Any failure is dropped here so it never reaches whatever raised Moved.
    ''' </summary>
    Private Shared Sub Heard(OldPath As String, NewPath As String)
        Try
            Dim Moved As String = NewPath
            Dim Forgotten As New List(Of String)
            For Each Where As String In WebSite_Basic.ForgetUnder(OldPath)
                ' Rebased now, while the old and new places are at hand; mended later in the
                ' background.
                Forgotten.Add(FileChanges.Rebased(Where, OldPath, Moved))
            Next
            ' What was known about the folders under the old place and the new
            ' one is forgotten, so both are looked at afresh.
            Websites.ForgetUnder(OldPath)
            Websites.ForgetUnder(Moved)
            SyncLock Clean
                ' The keys are copied first because removing entries while enumerating the
                ' dictionary throws.
                For Each Remembered As String In Clean.Keys.ToList()
                    If FileChanges.Within(Remembered, OldPath) Then Clean.Remove(Remembered)
                Next
            End SyncLock
            Run(
                Sub()
                    ' By the time the task runs, the folder may have moved again or gone.
                    If Not IO.Directory.Exists(Moved) Then Exit Sub
                    If Websites.IsWebsite(Moved) Then
                        ' Its own settings files misnamed it whether
                        ' or not their own roots moved.
                        SiteStyles.Forget()
                        SiteFrame.Forget()
                        Mend(Moved)
                    End If
                    ' The websites that were under the old place are mended at
                    ' the places they have moved to.
                    For Each Where As String In Forgotten
                        If IO.Directory.Exists(Where) Then Mend(Where)
                    Next
                End Sub)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Tidies a website in the background, given as the website's own folder.
    ''' </summary>
    Public Shared Sub Background(Site As String)
        Run(Sub() Mend(Site))
    End Sub

    Private Shared Sub Run(Work As Action)
        ' Counted before the task is queued, so Settled sees the work before it starts; Finally
        ' uncounts it even when it throws.
        Interlocked.Increment(Outstanding)
        Task.Run(Sub()
                     Try
                         Work()
                     Catch
                     Finally
                         Interlocked.Decrement(Outstanding)
                     End Try
                 End Sub)
    End Sub
    ''' <summary>Gives the mends already begun time enough to finish; for the edits made around a folder's rename.</summary>
    Public Shared Function Settled(Optional Milliseconds As Integer = 15000) As Boolean
        Dim Limit As Date = Date.UtcNow.AddMilliseconds(Milliseconds)
        ' Returns True at once when nothing is outstanding, and False if the limit passes first.
        ' Mends queued during the wait are waited for too.
        Do Until Volatile.Read(Outstanding) <= 0
            If Date.UtcNow > Limit Then Return False
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Mends a website's settings files where the folders they name fail to resolve,
    ''' returning the number of files mended. A website already checked and found
    ''' clean is passed over while the state of its settings files is unchanged.
    ''' </summary>
    Public Shared Function Mend(Site As String) As Integer
        Try
            If String.IsNullOrWhiteSpace(Site) Then Return 0
            ' Trailing separators are trimmed so "C:\Web\" and "C:\Web" share one entry in Clean.
            Dim Root As String = IO.Path.GetFullPath(Site).TrimEnd(
                IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            If Not IO.Directory.Exists(Root) Then Return 0
            ' One lock serves all websites, so mends run one at a time even for different folders.
            SyncLock Mending
                Dim Files As List(Of String) = Candidates(Root)
                If Files.Count = 0 Then Return 0
                Dim Seen As String = Signature(Files)
                ' Clean has its own short lock so Heard can forget entries without waiting for a
                ' mend in progress.
                SyncLock Clean
                    Dim Found As String = Nothing
                    If Clean.TryGetValue(Root, Found) AndAlso Found = Seen Then Return 0
                End SyncLock
                Dim Mended As Integer = 0
                Dim Clear As Boolean = True
                Dim Undecided As Boolean = False
                For Each Where As String In Files
                    Select Case MendFile(Where, Root, Undecided)
                        Case 1
                            Mended += 1
                        ' A file left alone (2) or still failing (-1) keeps the website from being
                        ' remembered, so it is tried again on the next call.
                        Case -1, 2
                            Clear = False
                    End Select
                Next

                ' Only a website whose files were all settled, with no doubt
                ' left, is remembered as clean.
                If Clear AndAlso Not Undecided Then
                    ' The signature is taken afresh because the files just written have new times
                    ' and sizes; keeping the earlier one would make the next call read everything
                    ' again.
                    Dim After As String = Signature(Candidates(Root))
                    SyncLock Clean
                        ' Past 256 websites the whole memory is dropped; the only cost is reading
                        ' those websites again.
                        If Clean.Count > 256 Then Clean.Clear()
                        Clean(Root) = After
                    End SyncLock
                End If
                Return Mended
            End SyncLock
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>The *.user files beside the website and each applicationhost.config under its .vs folder.</summary>
    Private Shared Function Candidates(Root As String) As List(Of String)
        Dim Files As New List(Of String)
        Try
            ' Only *.user files directly in the root are taken; a failure here still lets the .vs
            ' search run.
            Files.AddRange(IO.Directory.GetFiles(Root, "*.user", IO.SearchOption.TopDirectoryOnly))
        Catch ex As Exception
        End Try
        Try
            Dim VsFolder As String = IO.Path.Combine(Root, ".vs")
            If IO.Directory.Exists(VsFolder) Then
                For Each SubFolder As String In IO.Directory.GetDirectories(VsFolder)
                    Dim SettingsFile As String = IO.Path.Combine(SubFolder, "config", "applicationhost.config")
                    If IO.File.Exists(SettingsFile) Then Files.Add(SettingsFile)
                Next
            End If
        Catch ex As Exception
        End Try
        Return Files
    End Function

    ''' <summary>Makes the files their signature: each name with when, how big and how it is set.</summary>
    Private Shared Function Signature(Files As IEnumerable(Of String)) As String
        Dim Made As New Text.StringBuilder()
        For Each Where As String In Files
            Try
                Dim Information As New IO.FileInfo(Where)
                ' A file that cannot be read is left out. Attributes count too, so a file going
                ' offline changes the signature. Example: "C:\Web\a.user|<ticks>|1204|32;".
                Made.Append(Where).Append("|").Append(Information.LastWriteTimeUtc.Ticks).Append("|").Append(Information.Length).Append("|").Append(CInt(Information.Attributes)).Append(";")
            Catch ex As Exception
            End Try
        Next
        Return Made.ToString()
    End Function

    ''' <summary>Mends one file: 1 for mended, 0 for left as it stands, 2 for deliberately left alone, and -1 for a problem still standing.</summary>
    Private Shared Function MendFile(Where As String, Root As String, ByRef Undecided As Boolean) As Integer
        Try
            ' Offline, recall on open and recall on data access: a file held
            ' elsewhere is not pulled down to be read.
            If (IO.File.GetAttributes(Where) And (IO.FileAttributes.Offline Or
                CType(&H40000, IO.FileAttributes) Or CType(&H400000, IO.FileAttributes))) <> 0 Then Return 2
            Dim Bytes As Byte() = IO.File.ReadAllBytes(Where)
            Dim Start As Integer = 0
            Dim Coding As Text.Encoding
            ' Each coding throws on invalid bytes, so a file not truly in it drops to the Latin-1
            ' reading instead of being read with replacement characters.
            If Bytes.Length >= 3 AndAlso Bytes(0) = &HEF AndAlso Bytes(1) = &HBB AndAlso Bytes(2) = &HBF Then
                Coding = New Text.UTF8Encoding(False, True)
                Start = 3
            ElseIf Bytes.Length >= 2 AndAlso Bytes(0) = &HFF AndAlso Bytes(1) = &HFE Then
                Coding = New Text.UnicodeEncoding(False, False, True)
                Start = 2
            ElseIf Bytes.Length >= 2 AndAlso Bytes(0) = &HFE AndAlso Bytes(1) = &HFF Then
                Coding = New Text.UnicodeEncoding(True, False, True)
                Start = 2
            Else
                Coding = New Text.UTF8Encoding(False, True)
            End If
            Dim Content As String
            Dim LatinRead As Boolean = False
            Try
                Content = Coding.GetString(Bytes, Start, Bytes.Length - Start)
            Catch ex As Text.DecoderFallbackException
                ' Latin-1 maps every byte to one character, so this read never fails and the bytes
                ' come back unchanged when written.
                Coding = Text.Encoding.GetEncoding("iso-8859-1", Text.EncoderFallback.ExceptionFallback, Text.DecoderFallback.ExceptionFallback)
                Content = Coding.GetString(Bytes, Start, Bytes.Length - Start)
                LatinRead = True
            End Try
            Dim Mended As String = Examined(Content, Root, Where, Undecided)
            If Mended Is Nothing Then Return 0
            ' Latin-1 only stands in for an unknown coding. Any byte survives it, but a character
            ' above 127 written this way may not match the file's real coding.
            If LatinRead AndAlso Root.Any(Function(C As Char) C > ChrW(127)) Then
                LoggedOnce(Where, $"could not put right the folder named in {Where}: the file is not UTF-8 and the new folder's name is not plain ASCII")
                Return -1
            End If
            ' Re-encoding the text as read must give back the original bytes exactly; otherwise
            ' the write would change more of the file than the mended paths.
            Dim Rewritten As Byte() = Coding.GetBytes(Content)
            If Rewritten.Length <> Bytes.Length - Start Then
                LoggedOnce(Where, $"could not put right the folder named in {Where}: the file does not read back as itself")
                Return -1
            End If
            For I As Integer = 0 To Rewritten.Length - 1
                If Rewritten(I) <> Bytes(Start + I) Then
                    LoggedOnce(Where, $"could not put right the folder named in {Where}: the file does not read back as itself")
                    Return -1
                End If
            Next
            Dim Written As Byte() = Coding.GetBytes(Mended)
            ' The written bytes are decoded again, so a character the coding cannot carry is
            ' caught before anything is written.
            If Coding.GetString(Written) <> Mended Then
                LoggedOnce(Where, $"could not put right the folder named in {Where}: the new name does not fit the file's coding")
                Return -1
            End If
            ' The bytes before Start are copied from the original, so the byte order mark stays as
            ' it was.
            Dim Joined As Byte() = New Byte(Start + Written.Length - 1) {}
            Array.Copy(Bytes, 0, Joined, 0, Start)
            Array.Copy(Written, 0, Joined, Start, Written.Length)
            IO.File.WriteAllBytes(Where, Joined)
            Return 1
        Catch ex As Exception
            LoggedOnce(Where, $"could not put right the folder named in {Where}: {ex.Message}")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The testing entry: rewrites a text as a settings file would be, the file kind
    ''' being taken from the name it has.
    ''' </summary>
    Public Shared Function Rewritten(Text As String, Root As String, Optional FileName As String = "") As String
        Dim Undecided As Boolean = False
        Return Examined(Text, Root, FileName, Undecided)
    End Function

    ''' <summary>
    ''' Finds the paths inside a text that name an object in a root left behind, and
    ''' names them for that root; Nothing comes back when the text stands as it is.
    ''' </summary>
    Private Shared Function Examined(Text As String, Root As String, FileName As String, ByRef Undecided As Boolean) As String
        Try
            Dim Olds As New List(Of String)
            ' Old names are compared in the raw, entity-encoded form the files hold, so the new
            ' root is written encoded the same way.
            Dim RootText As String = Root.Replace("&", "&amp;")
            If IO.Path.GetFileName(FileName).Equals("applicationhost.config", StringComparison.OrdinalIgnoreCase) Then
                ' Only the root virtual directory of a site named after the
                ' website's project, or after the folder that holds the config,
                ' is taken as the website's own.
                Dim Became As String = IO.Path.GetFileNameWithoutExtension(Websites.ProjectIn(Root))
                ' For C:\Web\.vs\Shop\config\applicationhost.config this is "Shop".
                Dim Named As String = IO.Path.GetFileName(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(FileName)))
                For Each Holder As System.Text.RegularExpressions.Match In VirtualDirectory.Matches(Text)
                    If RootDirectory.IsMatch(Holder.Value) Then
                        Dim Folder As System.Text.RegularExpressions.Match = PhysicalPath.Match(Holder.Value)
                        If Folder.Success Then
                            Dim Site As String = ""
                            ' The last site opened before this virtual directory is taken as its
                            ' owner.
                            For Each Owner As System.Text.RegularExpressions.Match In SiteName.Matches(Text.Substring(0, Holder.Index))
                                Site = Net.WebUtility.HtmlDecode(Owner.Groups("name").Value)
                            Next
                            If Site <> "" AndAlso (Site.Equals(Became, StringComparison.OrdinalIgnoreCase) OrElse
                                                   Site.Equals(Named, StringComparison.OrdinalIgnoreCase)) Then
                                ' The trailing backslash is trimmed so "C:\Old\" and "C:\Old" are
                                ' recorded once and compare with matches trimmed the same way.
                                Dim Where As String = Folder.Groups("where").Value.Trim().TrimEnd("\"c)
                                If System.Text.RegularExpressions.Regex.IsMatch(Where, "^[A-Za-z]:\\") AndAlso
                                   Not IsHere(Where, Root) Then
                                    If IO.Directory.Exists(Net.WebUtility.HtmlDecode(Where)) Then
                                        Undecided = True
                                    Else
                                        ' The site's own root is recorded whole when it is
                                        ' missing; unlike other paths, its tail need not stand
                                        ' under the root.
                                        AddOld(Olds, Where)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            For Each FoundText As System.Text.RegularExpressions.Match In PathText.Matches(Text)
                Dim Replace As String = OldFolderOf(FoundText.Value.TrimEnd(), Root, Undecided)
                If Replace <> "" Then AddOld(Olds, Replace)
            Next
            If Olds.Count = 0 Then Return Nothing
            ' The longest names go first, so a path is not cut short by a
            ' shorter name that it lies under.
            Olds.Sort(Function(A As String, B As String) B.Length.CompareTo(A.Length))
            Dim Changed As Boolean = False
            Dim Mended As String = PathText.Replace(Text, Function(Found As System.Text.RegularExpressions.Match) As String
                                                              Dim Value As String = Found.Value
                                                              Dim Trimmed As String = Value.TrimEnd()
                                                              For Each Old As String In Olds
                                                                  ' The next character must end the name, so an old
                                                                  ' "C:\Web" never rewrites "C:\Website". The rest
                                                                  ' comes from Value, not Trimmed, so trailing blanks
                                                                  ' are kept.
                                                                  If Trimmed.StartsWith(Old, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                     (Trimmed.Length = Old.Length OrElse Trimmed(Old.Length) = "\"c) Then
                                                                      Changed = True
                                                                      Return RootText & Value.Substring(Old.Length)
                                                                  End If
                                                              Next
                                                              Return Value
                                                          End Function)
            ' Nothing comes back when the text did not change, so the caller writes nothing.
            Return If(Changed AndAlso Not String.Equals(Mended, Text, StringComparison.Ordinal), Mended, Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Records a folder not among what stands, once.</summary>
    Private Shared Sub AddOld(Olds As List(Of String), Raw As String)
        For Each Known As String In Olds
            If String.Equals(Known, Raw, StringComparison.OrdinalIgnoreCase) Then Return
        Next
        Olds.Add(Raw)
    End Sub

    ''' <summary>Whether a path, once decoded, is the root or lies within it.</summary>
    Private Shared Function IsHere(Raw As String, Root As String) As Boolean
        Try
            Return FileChanges.Within(Net.WebUtility.HtmlDecode(Raw), Root)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>The folder to name when the path holds one not among what stands, or nothing when the whole reference is left alone.</summary>
    Private Shared Function OldFolderOf(Raw As String, Root As String, ByRef Undecided As Boolean) As String
        Try
            Dim Whole As String = Raw.TrimEnd("\"c)
            If IsHere(Whole, Root) Then Return ""
            Dim Decoded As String = Net.WebUtility.HtmlDecode(Whole)
            If IO.File.Exists(Decoded) OrElse IO.Directory.Exists(Decoded) Then
                ' A path that still resolves is never rewritten. If its tail also stands under the
                ' root, there is no telling which one is meant, so the website is not remembered
                ' as clean.
                If TailCut(Whole.Split("\"c), Root) >= 0 Then Undecided = True
                Return ""
            End If
            Dim Names As String() = Whole.Split("\"c)
            Dim Cut As Integer = TailCut(Names, Root)
            If Cut < 0 Then Return ""
            ' The old folder still stands, so the reference may be meant as it is; it is left, and
            ' the website stays unremembered.
            If IO.Directory.Exists(Net.WebUtility.HtmlDecode(String.Join("\"c, Names, 0, Cut))) Then
                Undecided = True
                Return ""
            End If
            ' In the example above this gives "C:\Old\Web", which Examined then replaces to make
            ' "D:\Web\bin\app.dll".
            Return String.Join("\"c, Names, 0, Cut)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Drops leading folder names from a full path until the rest stands under the
    ''' root, and gives how many were dropped; -1 when no such rest is found.
    ''' </summary>
    Private Shared Function TailCut(Names As String(), Root As String) As Integer
        Try
            ' Shorter cuts are tried first, so the longest tail that stands under the root wins.
            ' The drive and the first folder are always in the dropped part, and the tail always
            ' keeps at least two names. Example: for "C:\Old\Web\bin\app.dll" under root "D:\Web",
            ' cut 2 tries "Web\bin\app.dll", then cut 3 finds "D:\Web\bin\app.dll" and gives 3.
            For Cut As Integer = 2 To Names.Length - 2
                Dim Raw As String = Net.WebUtility.HtmlDecode(String.Join("\"c, Names, Cut, Names.Length - Cut))
                Dim Joined As String = IO.Path.Combine(Root, Raw)
                If IO.File.Exists(Joined) OrElse IO.Directory.Exists(Joined) Then Return Cut
            Next
        Catch
        End Try
        Return -1
    End Function

    Private Shared Sub LoggedOnce(Key As String, What As String)
        SyncLock Told
            ' The key joins file and message, so a new problem with the same file is still told.
            ' The set never empties, so a repeat stays silent for the life of the process.
            If Not Told.Add(Key & "|" & What) Then Exit Sub
        End SyncLock
        ' Written outside the lock so a slow log write never holds up other threads.
        Logged(What)
    End Sub

    Private Shared Sub Logged(What As String)
        Try
            IO.File.AppendAllText(Busy.Log, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  site mender, {What}{Environment.NewLine}")
        Catch
        End Try
    End Sub
End Class
