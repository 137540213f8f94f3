''' <summary>
''' The settings file beside the program wins, then the embedded default, then a single Home
''' desktop.
''' </summary>
Public Class DesktopDefinitions
    Inherits List(Of DesktopDefinition)

    Public Const FileName = "DesktopDefinitions.xml"


    Public Sub New()
        Dim loaded = False

        'Try to load from the file paths
        Try
            loaded = ReadFrom(IO.Path.Combine(Application.StartupPath, FileName))
        Catch ex As Exception
            'no error handlers in ctor
        End Try

        'Fallback to default XML
        If Not loaded Then
            Try
                ' Returns Nothing when no resource of this name exists. That case is left to the
                ' default below.
                Using res As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(FileName)
                    If res IsNot Nothing Then
                        loaded = ReadFrom(XDocument.Load(res))
                    End If
                End Using
            Catch ex As Exception
                'no error handlers in ctor
            End Try
        End If

        ' After construction the list is never empty.
        If Me.Count = 0 Then
            Me.Add(New DesktopDefinition("Home",
                                         "A dashboard for starting out.",
                                         "Desktop",
                                         "Desktop (Home)"))
        End If
    End Sub

    Private Function ReadFrom(FilePath As String) As Boolean
        If Not IO.File.Exists(FilePath) Then Return False

        Dim doc = XDocument.Load(FilePath)
        Return ReadFrom(doc)
    End Function

    Private Function ReadFrom(Document As XDocument) As Boolean
        If Document.Root Is Nothing Then Return False

        Dim Found As New List(Of DesktopDefinition)

        For Each xd In Document.Root.Elements("Desktop")
            Dim t = If(CStr(xd.Attribute("Title")), "").Trim
            Dim f = If(CStr(xd.Attribute("Folder")), "").Trim

            ' Entries missing a title or folder are skipped. The element's text is the
            ' description.
            If t <> "" AndAlso f <> "" Then
                Found.Add(New DesktopDefinition(t,
                                              xd.Value.Trim,
                                              f,
                                              If(CStr(xd.Attribute("Background")), "").Trim))
            End If
        Next
        ' Contents are replaced only when at least one valid entry was read. A file with none
        ' counts as not loaded, so the next fallback runs.
        If Found.Count > 0 Then
            Me.Clear()
            Me.AddRange(Found)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scans the disk for Desktop folders that exist beyond the Roster and are not listed in OnRoster: builds a list.
    ''' </summary>
    ''' <param name="OnRoster">Files to exclude: they are current desktops</param>
    ''' <param name="Beside">Optional folder path: the parent location of folders to lookup: defaults to Level() if empty</param>
    ''' <returns></returns>
    Public Function Previously(OnRoster As IEnumerable(Of String), Optional Beside As String = "") As List(Of DesktopDefinition)
        Dim R As New List(Of DesktopDefinition)

        'Build a list of files to exclude 
        Dim MineFolders As New List(Of String)(OnRoster)
        For Each d In Me
            MineFolders.Add(d.DesktopPath)
        Next

        'Scan to see if we can pick up titles, descriptions, wallpapers. Also see if they left their location.
        Dim Known = DesktopsKnown.All
        Try

            Dim LevelFolder = If(Beside <> "", Beside, DesktopDefinition.Level())
            Dim ThereFolders = If(LevelFolder <> "" AndAlso IO.Directory.Exists(LevelFolder),
                                        IO.Directory.EnumerateDirectories(LevelFolder),
                                        Enumerable.Empty(Of String))
            For Each x In ThereFolders
                Try
                    ' Skips folders on the roster and folders already defined here. A folder known
                    ' by the title it was given is left to the known desktops below, which keep it.
                    If MineFolders.Any(Function(T) DesktopDefinition.SameFolder(T, x)) Then Continue For
                    If Known.Any(Function(K) DesktopDefinition.SameFolder(K.Folder, x)) Then Continue For
                    Dim SessionFile = SettingsFiles.Existing(x)
                    If SessionFile = "" Then Continue For

                    Dim Ini As New FenreVel.IniFile(SessionFile)
                    ' A settings file with no Desktop keys does not make the folder a desktop.
                    If Ini.ReadFailed OrElse Ini.Keys("Desktop").Count = 0 Then Continue For

                    ' The folder path is passed as the title for now. The loop after the scan
                    ' turns it into a readable title.
                    R.Add(New DesktopDefinition(x,
                                                Ini.ValueOr("Desktop", "Description", ""),
                                                x,
                                                Ini.ValueOr("Desktop", "Background", "")) With {.IsPrevious = True})
                Catch ex As Exception
                    'Deliberately blank
                End Try
            Next
        Catch ex As Exception
            'Deliberalte blank (odd folder names, etc.)
        End Try

        'get a list of current titles, this should not change
        Dim AllTitles = New List(Of String)(Me.Select(Function(D) D.Title))

        'Avoid problems with titles now we have more
        For Each d In R
            Dim Local = DesktopDefinition.TitleOf(d.Title)
            ' If the unwrapped title clashes with a current one (ignoring case), the plain folder
            ' name is used instead. Each title is added to AllTitles, so later previous desktops
            ' are checked against it too.
            d.Title = If(AllTitles.Contains(Local, StringComparer.OrdinalIgnoreCase), IO.Path.GetFileName(d.DesktopPath), Local)
            AllTitles.Add(d.Title)
        Next

        'Now check SESSIONS
        For Each hs In Known
            Try
                ' Known entries are skipped when their folder is gone, or when it is already
                ' listed or was found by the scan.
                If Not IO.Directory.Exists(hs.Folder) Then Continue For
                If MineFolders.Any(Function(T) DesktopDefinition.SameFolder(T, hs.Folder)) Then Continue For
                If R.Any(Function(F) DesktopDefinition.SameFolder(F.DesktopPath, hs.Folder)) Then Continue For
                'We now have a desktop missing a definition: add it
                Dim Title = hs.Title
                Dim Ctr = 2
                ' Appends " (2)", " (3)" and so on until the title is unique, ignoring case. For
                ' example, with "Work" and "Work (2)" taken, the result is "Work (3)".
                While AllTitles.Contains(Title, StringComparer.OrdinalIgnoreCase) = True
                    Title = hs.Title & " (" & Ctr.ToString & ")"
                    Ctr += 1
                End While
                Dim Desc = ""
                Dim Back = ""
                ' A missing or unreadable settings file leaves the description and background
                ' blank.
                Dim SessionFile = SettingsFiles.Existing(hs.Folder)
                If SessionFile <> "" Then
                    Dim Ini As New FenreVel.IniFile(SessionFile)
                    If Not Ini.ReadFailed Then
                        Desc = Ini.ValueOr("Desktop", "Description", "")
                        Back = Ini.ValueOr("Desktop", "Background", "")
                    End If
                End If
                R.Add(New DesktopDefinition(Title, Desc, hs.Folder, Back) With {.IsPrevious = True})
                AllTitles.Add(Title)
            Catch ex As Exception

            End Try
        Next

        'Finally put them in order...
        R.Sort(Function(A, B) String.Compare(A.Title, B.Title, StringComparison.CurrentCultureIgnoreCase))
        Return R
    End Function

End Class

Public Class DesktopDefinition
    Public Title As String
    Public Description As String
    Public DesktopPath As String
    Public BackgroundImagePath As String
    Private _BackgroundImage As Image = Nothing
    Private BackgroundLoaded As Boolean = False
    Public IsPrevious As Boolean = False
    Public ReadOnly Property BackgroundImage As Image
        Get
            ' The flag caches a Nothing result too, so a failed lookup is not repeated. Changing
            ' BackgroundImagePath after the first read has no effect.
            If Not BackgroundLoaded Then
                _BackgroundImage = ResolveBackgroundImage(BackgroundImagePath)
                BackgroundLoaded = True
            End If
            Return _BackgroundImage
        End Get
    End Property

    ''' <summary>
    ''' Defines a FolderTree that does not exist and may not be created by default.
    ''' </summary>
    ''' <param name="Title">Any title to show the user</param>
    ''' <param name="Description">Any description to show the user</param>
    ''' <param name="RelativeDesktopPath">Humanised Relative Path for LookIn</param>
    Public Sub New(Title As String, Description As String, RelativeDesktopPath As String, Optional BackgroundImagePath As String = "")
        Me.Title = Title
        Me.Description = Description
        ' The folder is resolved once here. Later changes to known folders do not move it.
        Me.DesktopPath = ResolveFolder(RelativeDesktopPath)
        Me.BackgroundImagePath = BackgroundImagePath
    End Sub

    Public Shared Function ResolveBackgroundImage(NameOrPath As String) As Image
        If String.IsNullOrWhiteSpace(NameOrPath) Then Return Nothing

        'if the string is a color we do a small solid bitmap
        Dim cr = ColorOf(NameOrPath)
        ' Color.Empty means the text is not a colour, so the name is tried as a resource, then as
        ' a path.
        If Not cr.IsEmpty Then
            ' A small 16:9 solid swatch. The colour comes only from "#RRGGBB".
            Dim bmp = New Bitmap(64, 36)
            Using g = Graphics.FromImage(bmp)
                g.Clear(cr)
            End Using
            Return bmp
        End If

        'First, try embedded resources by name
        Try
            ' Resource names are tried before files, so a resource wins over a file path with the
            ' same text.
            Dim img = TryCast(My.Resources.ResourceManager.GetObject(NameOrPath), Image)
            If img IsNot Nothing Then
                Return img
            End If
        Catch ex As Exception
            'No error handling in property 
        End Try

        'Second, try as a full path
        Try
            If IO.File.Exists(NameOrPath) Then
                ' Image.FromStream needs its stream open for the image's lifetime. Copying into a
                ' new Bitmap lets the stream close, and reading the bytes first means the file is
                ' not held open.
                Using ms As New IO.MemoryStream(IO.File.ReadAllBytes(NameOrPath))
                    Using src = Image.FromStream(ms)
                        Return New Bitmap(src)
                    End Using
                End Using
            End If
        Catch ex As Exception
            'No error handling in property 
        End Try

        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return Title
    End Function

    Public Shared Function ColorName(Value As System.Drawing.Color) As String
        Return "#" & Value.R.ToString("X2") & Value.G.ToString("X2") & Value.B.ToString("X2")
    End Function

    Public Shared Function ColorOf(NameOrPath As String) As System.Drawing.Color
        If NameOrPath Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(NameOrPath, "^#[0-9A-Fa-f]{6}$") Then
            Return System.Drawing.Color.Empty
        End If

        ' For example, "#FF8000" gives 255, 128, 0, always fully opaque. ColorName writes this
        ' same form without alpha.
        Dim red = Convert.ToInt32(NameOrPath.Substring(1, 2), 16)
        Dim green = Convert.ToInt32(NameOrPath.Substring(3, 2), 16)
        Dim blue = Convert.ToInt32(NameOrPath.Substring(5, 2), 16)
        Return System.Drawing.Color.FromArgb(255, red, green, blue)
    End Function

    Public Shared Function ResolveFolder(Spec As String) As String
        If String.IsNullOrWhiteSpace(Spec) Then Return ""

        'Allow "{Music}Radio" and friends so the definitions file is not parochial to one machine
        If Spec.StartsWith("{"c) Then
            Dim EndBrace = Spec.IndexOf("}"c)
            ' EndBrace > 1 requires a name inside the braces, so "{}" falls through. An unknown
            ' name gives "" and also falls through, leaving the braces in the relative path.
            If EndBrace > 1 Then
                Dim Base = KnownFolder(Spec.Substring(1, EndBrace - 1))
                ' Leading separators are trimmed because Path.Combine returns the second argument
                ' alone when it is rooted, and "\Radio" is rooted.
                Dim Rest = Spec.Substring(EndBrace + 1).TrimStart("\"c, "/"c)
                If Base <> "" Then Return If(Rest = "", Base, IO.Path.Combine(Base, Rest))
            End If
        End If

        'old behaviour, relative to the folder holding the desktop
        Return ResolveSpecialFolder(Spec)
    End Function

    'Shell folders that may have been moved by OneDrive, then the actual user profile.
    Private Shared Function KnownFolder(Named As String) As String
        Try
            Select Case Named.Trim.ToLowerInvariant
                Case "music"
                    Return PlacedOrHome(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), "Music")
                Case "pictures"
                    Return PlacedOrHome(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "Pictures")
                Case "videos"
                    Return PlacedOrHome(Environment.GetFolderPath(Environment.SpecialFolder.MyVideos), "Videos")
                Case "home"
                    Return HomeFolder()
            End Select
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Shared Function PlacedOrHome(Placed As String, Name As String) As String
        ' GetFolderPath gives "" when the shell folder is not defined.
        If Placed = "" Then Return IO.Path.Combine(HomeFolder(), Name)
        Return Placed
    End Function

    ''' <summary>
    ''' The folder holding the Desktop folders: derived from Level()
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function HomeFolder() As String
        'Start with the location of the active level of Desktops
        Dim Level = DesktopDefinition.Level()
        ' Level() is tried first, so HomeFolder and the "{Home}" spec both resolve to the folder
        ' holding the Desktop folder when it exists.
        If Level <> "" AndAlso IO.Directory.Exists(Level) Then Return Level

        'Second best: OneDrive location
        For Each cand In {"OneDrive", "OneDriveConsumer", "OneDriveCommercial"}
            Try
                Dim v = Environment.GetEnvironmentVariable(cand)
                If Not String.IsNullOrWhiteSpace(v) AndAlso IO.Directory.Exists(v) Then Return v
            Catch ex As Exception
                'Deliberately blank
            End Try
        Next

        'Last resort
        Return Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
    End Function

    Public Shared Function Level() As String
        Try
            ' GetParent returns Nothing for a root, and the resulting exception gives "".
            Return IO.Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)).FullName
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reverse of the naming convence for Nth Desktops
    ''' </summary>
    ''' <param name="FolderName"></param>
    ''' <returns>Title if the folder fits our convention, else FolderName abandoning the attempt </returns>
    Public Shared Function TitleOf(FolderName As String) As String
        Dim Local = IO.Path.GetFileName(If(FolderName, "").TrimEnd("\"c, "/"c))
        If Local.StartsWith("Desktop (", StringComparison.OrdinalIgnoreCase) AndAlso
            Local.EndsWith(")"c) AndAlso
            Local.Length > 10 Then

            ' "Desktop (" is 9 characters, so this drops it and the closing bracket. For example
            ' "Desktop (Work)" has length 14 and gives Substring(9, 4) = "Work". Length > 10 means
            ' at least one character sits inside the brackets.
            Return Local.Substring(9, Local.Length - 10)
        End If
        Return Local
    End Function

    ''' <summary>
    ''' File Paths sometimens have / and \\ mixes, etc.
    ''' </summary>
    ''' <param name="One"></param>
    ''' <param name="Other"></param>
    ''' <returns></returns>
    Public Shared Function SameFolder(One As String, Other As String) As Boolean
        Try
            ' GetFullPath evens out separators and relative segments before the case-insensitive
            ' compare. Paths that cannot be parsed never match.
            Return String.Equals(IO.Path.GetFullPath(One).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar),
                                         IO.Path.GetFullPath(Other).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar),
                                         StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does this folder currently appear to be an active desktop
    ''' </summary>
    ''' <param name="Folder"></param>
    ''' <returns></returns>
    Public Shared Function WasDesktop(Folder As String) As Boolean
        Try
            Dim SessionFile = SettingsFiles.Existing(Folder)
            If SessionFile = "" Then Return False
            Dim Ini As New FenreVel.IniFile(SessionFile)
            Return Ini.ReadFailed OrElse Ini.Keys("Desktop").Count > 0
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Delete this previous desktop completely: return T/F success
    ''' </summary>
    ''' <param name="Recycle"></param>
    ''' <returns></returns>
    Public Function Forget(Optional Recycle As Boolean = True) As Boolean
        ' Only previous desktops can be forgotten. The store entry is removed before the settings
        ' file is deleted, so it stays removed even if the deletion fails. The folder itself is
        ' never deleted.
        If Not IsPrevious Then Return False
        'Remove from the hidden session store
        DesktopsKnown.Forget(DesktopPath)
        'Now delete the session file
        Try
            Dim Target = SettingsFiles.Existing(DesktopPath)
            ' With no settings file there is nothing left to delete, so this counts as success.
            If Target = "" Then Return True
            If Recycle Then
                FenreVel.ToRecycleBin(Target)
            Else
                ' Clears read-only so File.Delete does not fail on such a file.
                IO.File.SetAttributes(Target, IO.FileAttributes.Normal)
                IO.File.Delete(Target)
            End If
            ' Success is judged by the file being gone, whichever way it was deleted.
            Return Not IO.File.Exists(Target)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Relative paths are resolved beside the Desktop folder
    ''' </summary>
    ''' <param name="RelativePath"></param>
    ''' <returns></returns>
    Public Shared Function ResolveSpecialFolder(RelativePath As String) As String
        If Not IO.Path.IsPathRooted(RelativePath) Then
            'This is, so far as I know, the right way to decide a level
            Return IO.Path.Combine(IO.Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)).FullName, RelativePath)
        End If

        Return RelativePath
    End Function

    Public Sub CreateFolder()
        If Not IO.Directory.Exists(Me.DesktopPath) Then
            IO.Directory.CreateDirectory(Me.DesktopPath)
        End If
    End Sub

End Class

''' <summary>
''' A private list of previous desktops: kept for reuse.
''' </summary>
Public NotInheritable Class DesktopsKnown

    Public NotInheritable Class Entry
        Public Property Title As String = ""
        Public Property Folder As String = ""
    End Class

    ''' <summary>
    ''' Serialises read-modify-write of the store within this process.
    ''' </summary>
    Private Shared ReadOnly Gate As Object = New Object
    Public Shared Property StorePath As String = IO.Path.Combine(IconLibrary.Norbenia(), "Desktop Minder Desktops.dmini")

    Private Const Section = "Desktops"
    Private Sub New()
    End Sub

    Private Shared Function Same(One As String, Other As String) As Boolean
        Return DesktopDefinition.SameFolder(If(One, ""), If(Other, ""))
    End Function

    Public Shared Function All() As List(Of Entry)
        SyncLock Gate
            ' Each call reads afresh, so edits to the returned list are not saved.
            Return Read()
        End SyncLock
    End Function

    Public Shared Function Remember(Title As String, Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Title) OrElse String.IsNullOrWhiteSpace(Folder) Then Return False

        SyncLock Gate
            Try
                Dim Held = Read()
                ' Folders are stored as full paths without a trailing separator.
                Dim AtFolder = IO.Path.GetFullPath(Folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
                Dim Existing = Held.FirstOrDefault(Function(E) Same(E.Folder, AtFolder))
                If Existing Is Nothing Then
                    Held.Add(New Entry With {.Title = Title.Trim, .Folder = AtFolder})
                Else
                    ' An unchanged title returns False without writing, so False means either
                    ' nothing changed or the write failed.
                    If Existing.Title = Title.Trim Then Return False
                    Existing.Title = Title.Trim
                End If
                Return Write(Held)
            Catch ex As Exception
                Return False
            End Try
        End SyncLock
    End Function

    Public Shared Function Forget(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False

        SyncLock Gate
            Try
                Dim Held = Read()
                ' Nothing matched, so the store is not rewritten.
                If Held.RemoveAll(Function(E) Same(E.Folder, Folder)) = 0 Then Return False
                Return Write(Held)
            Catch ex As Exception
                Return False
            End Try
        End SyncLock
    End Function

    Private Shared Function Read() As List(Of Entry)
        Dim Held As New List(Of Entry)
        Try
            Dim ini As New FenreVel.IniFile(StorePath)
            If Not ini.Exists OrElse ini.ReadFailed Then Return Held
            Dim Count As Integer = 0
            ' An unparseable Count is read as zero entries. Keys are Folder1..FolderN and
            ' Title1..TitleN.
            Integer.TryParse(ini.ValueOr(Section, "Count", "0"), Count)
            For i = 1 To Count
                Dim F = ini.ValueOr(Section, "Folder" & i.ToString, "")
                Dim T = ini.ValueOr(Section, "Title" & i.ToString, "")
                If F <> "" AndAlso T <> "" Then Held.Add(New Entry With {.Title = T, .Folder = F})
            Next
        Catch ex As Exception

        End Try
        Return Held
    End Function

    Private Shared Function Write(Held As List(Of Entry)) As Boolean
        Try
            ' Makes sure the store's folder exists before saving.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(StorePath))
            Dim ini As New FenreVel.IniFile(StorePath)
            ' An unreadable store is not overwritten.
            If ini.ReadFailed Then Return False
            Dim Count As Integer = 0
            Integer.TryParse(ini.ValueOr(Section, "Count", "0"), Count)
            ' Clears keys up to the larger of the old and new counts before renumbering. For
            ' example, with an old Count of 5 and 3 entries now, Folder4, Folder5, Title4 and
            ' Title5 are removed rather than left stale.
            For i = 1 To Math.Max(Count, Held.Count)
                ini.Remove(Section, "Folder" & i.ToString)
                ini.Remove(Section, "Title" & i.ToString)
            Next
            ini.Value(Section, "Count") = Held.Count.ToString
            For i = 0 To Held.Count - 1
                ini.Value(Section, "Folder" & (i + 1).ToString) = Held(i).Folder
                ini.Value(Section, "Title" & (i + 1).ToString) = Held(i).Title
            Next
            Return ini.Save(True)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
