''' <summary>Puts together the lines telling of a folder - taken from the properties
''' (the PropertiesWaiting) made of it selected, as the shell's own Properties tells of a
''' file. Not a source to take currency of, unlike its file counterpart - only the flat.</summary>
Public NotInheritable Class FolderFacts
    ''' <summary>Group to put what concerns folders in. Not its own name, as files and
    ''' folders both be told of in the one sheet - to keep what is told of a folder, and
    ''' what of a file, set by a sender and a key both, tells ...</summary>
    Public Const FolderGroup As String = "Folder"
    ''' <summary>What a tab called a folder that can not be unloaded holds is given, so,
    ''' a videos or songs too as the other projects, be told of that come the videos or
    ''' songs put in ...</summary>
    Public Const ProjectCaption As String = "Project"
    ''' <summary>... what it, whether it be left be unsaved, or be not kept in a file ...</summary>
    Public Const ProjectBeingEdited As String = "Being edited"
    ''' <summary>... what it, whether it be left be saved to be shown across the others ...</summary>
    Public Const ProjectKept As String = "Kept"
    ''' <summary>... and what it, when it be no project ...</summary>
    Public Const ProjectNone As String = "None"
    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>Gives those facts the Sheet has only to take - its icon, its size, the
    ''' _files_ held in it, and whether their names be known ... - it given but one
    ''' thing selected, and it a folder, a folder given lines of its own, what others
    ''' of other things filed therein see past, not its own, for it be opened with a
    ''' click as the other folders, not unloaded to be seen ... That all place and kind
    ''' able to be told of. Each answer then given, by no effort waiting ...</summary>
    Public Shared Sub Describe(ByVal Sheet As PropertySheet, ByVal Items As System.Collections.Generic.IList(Of FileItem))
        ' Only a single selection is described; no selection or several selections add nothing.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 Then Return
        Dim Item As FileItem = Items(0)
        If Item Is Nothing OrElse Item.IsShellItem Then Return
        Dim FullPath As String = Item.IconPath
        If String.IsNullOrEmpty(FullPath) Then Return
        ' Its home seen - betwixt a project when it within one, and not ...
        Project(Sheet, FullPath)
        ' Only a real folder, and no project's, gets the folder's own lines ...
        If Not System.IO.Directory.Exists(FullPath) _
        OrElse Document_VideoProject.ClaimsFolder(FullPath) _
        OrElse Document_AudioProject.ClaimsFolder(FullPath) Then Return
        ' A project folder gets only its project row, never these folder rows.
        Dim Folder As PropertyGroup = Sheet.GroupNamed(FolderGroup)
        ' What value most to be gave comes only in time - the contents by way of the disk,
        ' the image of the desktop.ini by reading what is between its lines. So, what be
        ' yet need fill it by the _Look_, held fast in Pending but itself close at hand
        ' that it be short to show of value, for ourselves a buzz visibly gone.
        Dim Holds As PropertyRow = Folder.AddPending("Contains")
        Dim Picture As PropertyRow = Folder.AddPending("Custom icon")
        Dim Remembers As PropertyRow = Folder.AddPending("Settings")
        ' Hidden for a Remote one, that it be a stillness - rather than an unsettling to
        ' lie in wait over the network ...
        Hiding(Folder, FullPath)
        ' Away off the blocking call of the disk, so the click not at a stop while the
        ' others be weighed ...
        Look(FullPath, Holds, Picture, Remembers)
    End Sub
    ''' <summary>The project which Folder is one of, if a song or a video ProjectFolder
    ''' here therein, or ""'... Not only the song BEING worked in its ProjectFolder (one
    ''' with a File of its own in it) or one of its loadables (one without, it got at by
    ''' the board over it) her to be, but the folder of it, be-booked of etc. The folder,
    ''' that it can be next told that it one at all. The project as good as the name too
    ''' that it be so: no "Work in Songs" nor "Work in Videos" a project, that it be
    ''' needfully empty so long ...</summary>
    Public Shared Function ProjectOf(ByVal FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            ' A project-named path counts only if it is an existing folder an audio or video
            ' project claims.
            If ProjectFolders.IsProjectName(FullPath) Then Return If(Claimed(FullPath), FullPath, "")
            ' Otherwise only an existing file can belong to a project. A plain folder gives "".
            If Not System.IO.File.Exists(FullPath) Then Return ""
            Dim Folder As String = ProjectFolders.ProjectFor(FullPath)
            Return If(Folder <> "" AndAlso Claimed(Folder), Folder, "")
        Catch ex As System.Exception
            Return ""
        End Try
    End Function
    ''' <summary>Whether Folder a project - it a folder, and one an audio or video
    ''' project is ...</summary>
    Private Shared Function Claimed(ByVal Folder As String) As Boolean
        Return System.IO.Directory.Exists(Folder) _
            AndAlso (Document_AudioProject.ClaimsFolder(Folder) OrElse Document_VideoProject.ClaimsFolder(Folder))
    End Function
    ''' <summary>How the project of FullPath comes all about, or ""'... "Being edited"
    ''' when in an ongoing edit, found betwixt her to be an opening or an opening within
    ''' it, e.g. a Document_File; "Kept" as it out of an edit and so, kept in a File, not
    ''' opened to be betwix; or "None" for a plain song or film closed, whence another
    ''' project can again be opened of ...</summary>
    Public Shared Function ProjectState(ByVal FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            Dim Project As String = ProjectOf(FullPath)
            ' "Being edited" when the project is pending or its file is missing; otherwise "Kept".
            If Project <> "" Then Return If(ProjectFolders.IsPending(Project) OrElse Not System.IO.File.Exists(ProjectFolders.FileOf(Project)), FolderFacts.ProjectBeingEdited, ProjectKept)
            ' No project of it: or a song or a video Folder, and so will be one to open close,
            ' whence another is again to, or "" when neither ...
            If Not System.IO.File.Exists(FullPath) Then Return ""
            Dim Named As String = System.IO.Path.GetFileName(FullPath)
            ' "None" is only for an existing file with an audio or video name. Anything else gives
            ' "" and no row.
            Return If(AudioFolder.IsAudioName(Named) OrElse VideoFolder.IsFilmName(Named), ProjectNone, "")
        Catch ex As System.Exception
            Return ""
        End Try
    End Function
    ''' <summary>What project is FullPath in, with Storage holding what be few and
    ''' quick - got in a nimble back - and the dirt-heavy size on the disk only given
    ''' second, that first the gain be shown to begin at all, that millions and millions
    ''' compared in a miss-slow show nothing of good ...</summary>
    Private Shared Sub Project(ByVal Sheet As PropertySheet, ByVal FullPath As String)
        Dim State As String = ProjectState(FullPath)
        If State = "" Then Return
        Dim Storage As PropertyGroup = Sheet.GroupNamed("Storage")
        ' A file outside any project gets no size.
        If State = ProjectNone Then
            Storage.Add(ProjectCaption, State)
            Return
        End If
        Dim Folder As String = ProjectOf(FullPath)
        Dim Row As PropertyRow = Storage.Add(ProjectCaption, State)
        ' With its size yet needful thought through behind a disk grind miss-quick, thought
        ' later through, that the others not slow down be not with it ...
        Task.Run(Sub()
                     Dim Size As Long = SizeOfFolder(Folder)
                     If Size < 0 Then Return
                     Row.Value = State & " (" & Plainly(Size) & ")"
                 End Sub)
    End Sub
    ''' <summary>Adds up the size of whatever is in Folder, all its subfolders too -
    ''' -1 when naught to one may be ...</summary>
    Private Shared Function SizeOfFolder(ByVal Folder As String) As Long
        Try
            Dim Total As Long = 0
            ' One unreadable subfolder throws here and aborts the whole count, giving -1.
            For Each File As System.IO.FileInfo In New System.IO.DirectoryInfo(Folder).EnumerateFiles("*", System.IO.SearchOption.AllDirectories)
                Total += File.Length
            Next
            Return Total
        Catch ex As System.Exception
            Return -1
        End Try
    End Function
    ''' <summary>A byte count as a plain N1 Mega or N0 bytes, to something like
    ''' ExplorerPage's View - not caring as a gauged bar - bytes at a tell ...</summary>
    Private Shared Function Plainly(ByVal Bytes As Long) As String
        ' Thresholds are powers of two: 1023 gives "1,023 bytes", 1536 gives "1.5 KB", and
        ' 3221225472 gives "3.00 GB".
        If Bytes < 2 ^ 10 Then Return Bytes.ToString("N0") & " bytes"
        If Bytes < 2 ^ 20 Then Return (Bytes / 2 ^ 10).ToString("N1") & " KB"
        If Bytes < 2 ^ 30 Then Return (Bytes / 2 ^ 20).ToString("N1") & " MB"
        Return (Bytes / 2 ^ 30).ToString("N2") & " GB"
    End Function
    ''' <summary>Bids by the question of whether at a walk away of Remote - long and
    ''' alone, loading the hide of the web seen into - being wished to taken not unthought,
    ''' unhidden being but auto - before it be bid of what comes of the agenda ...</summary>
    Private Shared Sub Hiding(ByVal Group As PropertyGroup, ByVal FullPath As String)
        ' Remote volumes get no tick at all.
        If Volumes.IsRemote(FullPath) Then Return
        ' Declared first so the callback can refer to its own row.
        Dim OnOff As PropertyRow = Nothing
        ' Put to the deed by a sequel, the tick then set to what the folder truly holds,
        ' its mode out of reach to reset it made of not unthought ...
        OnOff = Group.AddTick("Hide watched videos", Document_Folder.HidingWatched(FullPath),
                              Sub(Wanted As Boolean)
                                  Document_Folder.HideWatchedIn(FullPath, Wanted)
                                  ' Re-read after setting, so the tick shows what the folder
                                  ' actually holds rather than what was asked for.
                                  OnOff.Ticked = Document_Folder.HidingWatched(FullPath)
                              End Sub)
    End Sub
    ''' <summary>Set Holds, Picture and Remembers' Value in the background - the cold
    ''' start of the disk, counted be not read with it, take where they will take all, a
    ''' little at a time - not with the REST of UI, which AFTER bids takes the select not
    ''' to where the answer comes, if later, likely. Every Row still held in Pending, that
    ''' the SAME select be not in the one spot, then called not over, later, out of behind
    ''' not spoke for - the _guard_, that everything good be good not bad in the late own name
    ''' ... For the buzz where it points ever obvious, even see not in the sheet itself,
    ''' that it not want in some click come-and-passed.</summary>
    Private Shared Sub Look(ByVal FullPath As String, ByVal Holds As PropertyRow, ByVal Picture As PropertyRow, ByVal Remembers As PropertyRow)
        Task.Run(Sub()
                     ' The three values are worked out in turn in one task. A slow count therefore
                     ' delays the icon and settings rows.
                     Holds.Value = Tally(FullPath)
                     Picture.Value = IconIn(FullPath)
                     Remembers.Value = SettingsIn(FullPath)
                 End Sub)
    End Sub
    ''' <summary>Tells what about FullPath, folder by folder and file by file - taken
    ''' a non-recursive look over its bare top-most contents. FullPath only of outsides
    ''' seen with what is in, held open, its shape not seen ...</summary>
    Private Shared Function Tally(ByVal FullPath As String) As String
        Try
            Dim Head As New System.IO.DirectoryInfo(FullPath)
            ' Top level only; both counts walk every entry.
            Dim Folders As Integer = Head.EnumerateDirectories().Count
            Dim Files As Integer = Head.EnumerateFiles().Count
            If Folders = 0 AndAlso Files = 0 Then Return "Nothing"
            Dim What As New System.Collections.Generic.List(Of String)
            If Folders > 0 Then
                What.Add(Folders.ToString("N0") & If(Folders = 1, " folder", " folders"))
            End If
            If Files > 0 Then
                What.Add(Files.ToString("N0") & If(Files = 1, " file", " files"))
            End If
            Return String.Join(", ", What)
        Catch ex As System.Exception
            Return "(could not be read)"
        End Try
    End Function
    ''' <summary>What own cap be in FullPath, by what an own desktop.ini utters as
    ''' such, "none" meaning an own, emptied of its file - out of what Pick be to pick ...</summary>
    Private Shared Function IconIn(ByVal FullPath As String) As String
        Try
            Dim IniFile As String = System.IO.Path.Combine(FullPath, "desktop.ini")
            ' Shows the same "None" text as ProjectNone.
            If Not System.IO.File.Exists(IniFile) Then Return ProjectNone
            For Each Line As String In System.IO.File.ReadAllLines(IniFile)
                Dim EachLine As String = Line.Trim()
                ' The first line in the file carrying either key wins.
                For Each Word As String In {"IconResource", "IconFile"}
                    If EachLine.StartsWith(Word & "=", System.StringComparison.OrdinalIgnoreCase) Then
                        Dim Cap As String = EachLine.Substring(Word.Length + 1).Trim()
                        ' IconFile be but plain, and IconResource the letting into a library -
                        ' its index after the last comma - what of little use, it not kept ...
                        Dim Comma As Integer = Cap.LastIndexOf(","c)
                        ' Drops a trailing resource index, so "icons.dll,3" gives "icons.dll". A
                        ' comma at position 0 is kept.
                        If Comma > 0 Then Cap = Cap.Substring(0, Comma)
                        Return If(Cap = "", ProjectNone, Cap.Trim())
                    End If
                Next
            Next
            ' A desktop.ini with neither key.
            Return "None (but has a desktop.ini)"
        Catch ex As System.Exception
            ' An unreadable desktop.ini leaves the row empty.
            Return ""
        End Try
    End Function
    ''' <summary>What of the settings FullPath what is said to keep ...</summary>
    Private Shared Function SettingsIn(ByVal FullPath As String) As String
        Try
            Dim File As String = SettingsFiles.Existing(FullPath)
            If File <> "" Then Return "Its own, in " & System.IO.Path.GetFileName(File)
            Return "None of its own"
        Catch ex As System.Exception
            Return ""
        End Try
    End Function
End Class
