''' <summary>Looks into a .lnk shortcut so the launcher can open it on its real target. A shortcut is a separate jump-file that Windows follows to wherever it was made to point.</summary>
Public NotInheritable Class Shortcuts
    ''' <summary>A remembered shortcut target. It is held with the version of the jump-file it was resolved for and the moment the target was last checked, so a repeat lookup does not read the shortcut again.</summary>
    Private Structure Resolved
        ''' <summary>Where the shortcut was made to point.</summary>
        Public Target As String
        ''' <summary>The version of the shortcut the target was resolved for, which lets a lookup tell whether the record still stands.</summary>
        Public Written As Date
        ''' <summary>When the target was last checked.</summary>
        Public Checked As Date
    End Structure

    ''' <summary>What is set down in a shortcut: where it points and what it does when opened.</summary>
    Public NotInheritable Class Link
        ''' <summary>Where the shortcut is made to point, exactly as it stands.</summary>
        Public Target As String = ""
        ''' <summary>A command line given to the target when it is opened, or "" where the shortcut gives none.</summary>
        Public Arguments As String = ""
        ''' <summary>The folder the target is started in, or "" where the shortcut names none.</summary>
        Public WorkingDirectory As String = ""
        ''' <summary>What the shortcut says of itself when the mouse rests upon it.</summary>
        Public Description As String = ""
    End Class

    ''' <summary>The target decided for each shortcut, keyed by the file concerned, since a repeat lookup for the same file otherwise opened the shortcut and read it again.</summary>
    Private Shared ReadOnly Cache As New Dictionary(Of String, Resolved)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>How long a remembered target of a launcher reference is trusted before it is resolved again.</summary>
    Private Shared ReadOnly ReferenceTrust As TimeSpan = TimeSpan.FromSeconds(3)

    ''' <summary>Blocks the default constructor so that nothing is made of this class.</summary>
    Private Sub New()
    End Sub

    ''' <summary>True where the file is a Windows shortcut (.lnk) or one of the launcher's own references (.dmref).</summary>
    ''' <param name="FullPath">The path of the file concerned.</param>
    ''' <returns>True if it is a .lnk or .dmref file, otherwise False.</returns>
    Public Shared Function IsShortcut(ByVal FullPath As String) As Boolean
        ' A null path makes GetExtension give Nothing, and the comparison on it then throws; the
        ' Catch turns that into False, as it does for a malformed path.
        Try
            Dim TheExtension As String = IO.Path.GetExtension(FullPath)
            Return (TheExtension.Equals(".lnk", StringComparison.OrdinalIgnoreCase) OrElse TheExtension.Equals(".dmref", StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>True where the file is a Windows shortcut, which has a suffix of .lnk.</summary>
    ''' <param name="FullPath">The path of the file concerned.</param>
    ''' <returns>True if it is a .lnk file, otherwise False.</returns>
    Public Shared Function IsLink(ByVal FullPath As String) As Boolean
        Try
            Return IO.Path.GetExtension(FullPath).Equals(".lnk", StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Returns the path the shortcut is made to point at. "" is returned where the file is no shortcut or cannot be read.</summary>
    ''' <param name="FullPath">The path of the file concerned.</param>
    ''' <returns>The path of what the shortcut targets, or "" if this cannot be found.</returns>
    Public Shared Function TargetOf(ByVal FullPath As String) As String
        If Not IsShortcut(FullPath) Then Return ""
        Dim TheWrite As Date
        Try
            ' The write time is the version a remembered target is tied to. A missing file gives a
            ' fixed early date rather than throwing, so only a path that cannot be queried ends
            ' here.
            TheWrite = IO.File.GetLastWriteTimeUtc(FullPath)
        Catch ex As Exception
            Return ""
        End Try
        'NB A target decided before is reused as long as the jump-file is unchanged. A launcher reference is resolved again once ReferenceTrust has passed, since its target may change without the file being written.
        Dim ToRef = Reference.Names(FullPath)
        Dim TheWas As Resolved
        ' The lock covers only the lookup and the store, not the resolving, so a slow read does
        ' not hold up other lookups. Two lookups of one file may both resolve it; the later store
        ' simply replaces the earlier.
        SyncLock Cache
            ' Any change of write time, earlier or later, makes the remembered target stale.
            If Cache.TryGetValue(FullPath, TheWas) AndAlso TheWas.Written = TheWrite Then
                ' With ReferenceTrust at 3 seconds, a reference checked 2 seconds ago is reused,
                ' while one checked 3 seconds ago or more is resolved again.
                If Not ToRef OrElse (Date.UtcNow - TheWas.Checked) < ReferenceTrust Then Return TheWas.Target
            End If
        End SyncLock
        Dim TheTarget As String = ""
        If ToRef Then
            TheTarget = Reference.Resolve(FullPath, False, False).Path
        Else
            Try
                ' A read that fails leaves "", and that "" is stored as well. It stands until the
                ' jump-file's write time changes or, for a reference, until ReferenceTrust passes.
                TheTarget = If(CType((New IWshRuntimeLibrary.WshShell()).CreateShortcut(FullPath), IWshRuntimeLibrary.WshShortcut).TargetPath, "")
            Catch ex As Exception
            End Try
        End If
        SyncLock Cache
            Cache(FullPath) = New Resolved With {.Target = TheTarget, .Written = TheWrite, .Checked = Date.UtcNow}
        End SyncLock
        Return TheTarget
    End Function

    ''' <summary>The file a shortcut takes its icon from, without the icon index after the comma. "" where the shortcut names none or cannot be read.</summary>
    ''' <param name="FullPath">The jump-file concerned.</param>
    ''' <returns>The file the icon is taken from, or "".</returns>
    Public Shared Function IconNamed(ByVal FullPath As String) As String
        If Not IsLink(FullPath) Then Return ""
        Try
            Dim TheLocation As String = If(CType((New IWshRuntimeLibrary.WshShell()).CreateShortcut(FullPath), IWshRuntimeLibrary.WshShortcut).IconLocation, "").Trim()
            If TheLocation = "" Then Return ""
            'NB The icon location ends in a comma and the index of the icon within the file, which is cut off here.
            Dim ToComma As Integer = TheLocation.LastIndexOf(","c)
            If ToComma >= 0 Then
                TheLocation = TheLocation.Substring(0, ToComma)
            End If
            ' Quotes are taken off after the index is cut, so "C:\x.exe",0 becomes C:\x.exe.
            TheLocation = TheLocation.Trim().Trim(""""c)
            If TheLocation = "" Then Return ""
            Return Environment.ExpandEnvironmentVariables(TheLocation)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>The icon location a jump-file sets out, with its index, or "" where nothing is set or the jump-file cannot be opened. Environment variables in it are expanded.</summary>
    ''' <param name="FullPath">The jump-file concerned.</param>
    ''' <returns>The icon location, or "".</returns>
    Public Shared Function IconSpecOf(ByVal FullPath As String) As String
        If Not IsLink(FullPath) Then Return ""
        Try
            Dim TheLocation As String = If(CType((New IWshRuntimeLibrary.WshShell()).CreateShortcut(FullPath), IWshRuntimeLibrary.WshShortcut).IconLocation, "").Trim()
            'NB A location that starts with a comma names an index but no file, so no icon is set.
            If TheLocation = "" OrElse TheLocation.StartsWith(",") Then Return ""
            Return Environment.ExpandEnvironmentVariables(TheLocation)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>What the shortcut states, or Nothing where the shortcut cannot be opened.</summary>
    ''' <param name="FullPath">The jump-file concerned.</param>
    ''' <returns>What the shortcut states, or Nothing if the shortcut cannot be opened.</returns>
    Public Shared Function Details(ByVal FullPath As String) As Link
        If Not IsLink(FullPath) Then Return Nothing
        Try
            Dim TheShortcut = CType((New IWshRuntimeLibrary.WshShell()).CreateShortcut(FullPath), IWshRuntimeLibrary.WshShortcut)
            'NB Nothing is given back as "", so callers need not tell the two apart.
            Return New Link With {.Target = If(TheShortcut.TargetPath, ""), .Arguments = If(TheShortcut.Arguments, ""), .WorkingDirectory = If(TheShortcut.WorkingDirectory, ""), .Description = If(TheShortcut.Description, "")}
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>True where the shortcut leads to a folder. Where the target cannot be found, the shortcut itself tells whether it was made for a folder.</summary>
    ''' <param name="FullPath">The jump-file concerned.</param>
    ''' <returns>True if the shortcut leads to a folder, otherwise False.</returns>
    Public Shared Function LeadsToFolder(ByVal FullPath As String) As Boolean
        If Not IsShortcut(FullPath) Then Return False
        Dim TheTarget As String = TargetOf(FullPath)
        If TheTarget <> "" Then
            ' Any other answer from Reach.Look falls through to what the header records.
            Dim TheFound As Reach.Found = Reach.Look(TheTarget)
            Select Case TheFound
                Case Reach.Found.AFile
                    Return False
                Case Reach.Found.AFolder
                    Return True
            End Select
        End If
        'NB The target is not, or not as yet, a place Windows can see, for instance on a drive that is not attached.
        Return MadeForFolder(FullPath)
    End Function

    ''' <summary>True where a Windows shortcut was made for a folder, as its header records the attributes of the target when it was made.</summary>
    ''' <param name="FullPath">The jump-file concerned.</param>
    ''' <returns>True if the shortcut was made for a folder, otherwise False.</returns>
    Public Shared Function MadeForFolder(ByVal FullPath As String) As Boolean
        Try
            If Not IsLink(FullPath) OrElse Not IO.File.Exists(FullPath) Then Return False
            ' Twenty-eight bytes, indices 0 to 27. They cover the size field at offset 0 and the
            ' four attribute bytes at offsets 24 to 27.
            Dim Stuff(27) As Byte
            Using TheStream As New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                ' A file shorter than the header cannot be read as one, and is taken as not made
                ' for a folder.
                If TheStream.Read(Stuff, 0, Stuff.Length) < Stuff.Length Then Return False
            End Using
            'NB The header of a shortcut starts with its own size, &H4C; the target's file attributes stand at offset 24, where &H10 marks a folder.
            If BitConverter.ToInt32(Stuff, 0) <> &H4C Then Return False
            Return (BitConverter.ToInt32(Stuff, 24) And &H10) = &H10
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>True where the file is an internet shortcut (.url) whose opening is declined.</summary>
    ''' <param name="FullPath">The shortcut file concerned.</param>
    ''' <returns>True if the internet shortcut is declined, otherwise False.</returns>
    Public Shared Function HandedOn(ByVal FullPath As String) As Boolean
        ' A null path is read as "", so it is no internet shortcut.
        If Not If(FullPath, "").EndsWith(".url", StringComparison.OrdinalIgnoreCase) Then Return False
        Return Document_Web.Declines(FullPath)
    End Function

    ''' <summary>True where the file can be launched: an internet shortcut (.url) by its site, a shortcut by its target, and any other file by itself.</summary>
    ''' <param name="FullPath">The path of the file concerned.</param>
    ''' <returns>True when the file may be launched, otherwise False.</returns>
    Public Shared Function Launches(ByVal FullPath As String) As Boolean
        ' This check comes before IsShortcut because a .url file is neither .lnk nor .dmref and
        ' would otherwise be judged as a plain file.
        If (If(FullPath, "").EndsWith(".url", StringComparison.OrdinalIgnoreCase)) Then Return IsSite(FullPath)
        If Not IsShortcut(FullPath) Then Return ItemMenu.IsRunnable(FullPath)
        Dim TheTarget As String = TargetOf(FullPath)
        'NB A shortcut without a target launches unless it was made for a folder.
        If TheTarget = "" Then Return Not MadeForFolder(FullPath)
        ' A target that is a folder opens rather than launches, whatever the shortcut says.
        If Reach.FolderExists(TheTarget) Then Return False
        Try
            'NB A target that is missing while its folder stands is judged by what the shortcut was made for.
            If Reach.Look(TheTarget) = Reach.Found.Nothing_ Then
                ' GetDirectoryName gives Nothing for a root such as C:\, which the next line
                ' treats as having no parent.
                Dim TheParent As String = IO.Path.GetDirectoryName(TheTarget)
                If Not String.IsNullOrEmpty(TheParent) AndAlso Reach.FolderExists(TheParent) Then Return Not MadeForFolder(FullPath)
            End If
        Catch ex As Exception
        End Try
        ' Everything not settled above is judged by the target itself.
        Return ItemMenu.IsRunnable(TheTarget)
    End Function

    ''' <summary>True where the internet shortcut does not name a usable web address, or names the root of a site without a path, query or fragment.</summary>
    ''' <param name="FullPath">The internet shortcut concerned.</param>
    ''' <returns>True where the address is missing, not a web address, or a site root; otherwise False.</returns>
    Public Shared Function IsSite(ByVal FullPath As String) As Boolean
        Try
            Dim TheSite As String = Document_Web.AddressIn(FullPath)
            If TheSite = "" Then Return True
            Dim TheUri As Uri = Nothing
            If Not Uri.TryCreate(TheSite, UriKind.Absolute, TheUri) Then Return True
            If Not Document_Web.IsWeb(TheUri) Then Return True
            Return (TheUri.AbsolutePath = "/" OrElse TheUri.AbsolutePath = "") AndAlso TheUri.Query = "" AndAlso TheUri.Fragment = ""
        Catch ex As Exception
            Return True
        End Try
    End Function


    ''' <summary>Sets the shortcut up by means of the details.</summary>
    ''' <param name="FullPath">The path of the file concerned.</param>
    ''' <param name="Details">Whatever the shortcut is being given.</param>
    ''' <returns>True if the shortcut was saved, otherwise False.</returns>
    Public Shared Function Write(ByVal FullPath As String, ByVal Details As Link) As Boolean
        If Not IsLink(FullPath) OrElse Details Is Nothing Then Return False
        Try
            Dim ToMake As IWshRuntimeLibrary.WshShortcut = CType((New IWshRuntimeLibrary.WshShell()).CreateShortcut(FullPath), IWshRuntimeLibrary.WshShortcut)
            ' An empty target is written as it stands, so it clears whatever target the shortcut
            ' had.
            ToMake.TargetPath = If(Details.Target, "")
            ToMake.Arguments = If(Details.Arguments, "")
            'NB An empty working directory leaves the one the shortcut already has.
            Dim TheDir As String = If(Details.WorkingDirectory, "").Trim()
            If TheDir <> "" Then ToMake.WorkingDirectory = TheDir
            ' Saving rewrites the jump-file, so its write time moves and TargetOf reads the new
            ' target instead of the remembered one.
            ToMake.Save()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Turns each given name-and-target pair into a shortcut that starts in the target's folder.</summary>
    ''' <param name="Links">Pairs of the path of each shortcut to make and the target it points at.</param>
    ''' <returns>The number of shortcuts that were made.</returns>
    Public Shared Function Create(ByVal Links As IEnumerable(Of KeyValuePair(Of String, String))) As Integer
        Dim Made As Integer = 0
        If Links Is Nothing Then Return Made
        ' If the shell cannot be made or the sequence itself throws, the count made so far is
        ' still returned.
        Try
            Dim TheShell As New IWshRuntimeLibrary.WshShell()
            For Each TheLink In Links
                ' A pair that fails is skipped, so one bad path does not stop the rest, and only
                ' saved shortcuts are counted.
                Try

                    Dim TheReference = CType(TheShell.CreateShortcut(TheLink.Key), IWshRuntimeLibrary.WshShortcut)
                    TheReference.TargetPath = TheLink.Value
                    ' For example, a target of C:\Tools\x.exe makes the shortcut start in
                    ' C:\Tools.
                    TheReference.WorkingDirectory = IO.Path.GetDirectoryName(TheLink.Value)
                    TheReference.Save()
                    Made += 1
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Return Made
    End Function

End Class
