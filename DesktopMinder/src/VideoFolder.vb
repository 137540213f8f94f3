Imports System.Threading

Imports FenreVel
''' <summary>
''' How a film folder is seen to be a video folder, which of its
''' contents are which, and how an ordinary film is made into one.
'''
''' A film folder and a video folder are the same folder. What turns a
''' folder into a video's project folder is not the film in it but an
''' instructions file with the film's name: presence, never mind what
''' it holds.
''' </summary>
Public NotInheritable Class VideoFolder

    ''' <summary>
    ''' The name of a built film in a project folder, which is never the
    ''' film the project is of.
    ''' </summary>
    Public Const BuildName As String = "Build.mp4"

    ''' <summary>
    ''' A test switch: which step of the making should go wrong, to see
    ''' that it recovers. Leave it at 0 and the making goes through
    ''' properly.
    ''' </summary>
    Public Shared Property Breaking As Integer = 0

    ''' <summary>
    ''' Only shared members, so it is never made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The films a project can be made out of.
    ''' </summary>
    ''' <param name="Name">a plain file name</param>
    ''' <returns>true when the name is of a film</returns>
    Public Shared Function IsFilmName(Name As String) As Boolean
        Try
            ' A blank name, or any failure to tell its kind, counts as not a film.
            Return Not String.IsNullOrWhiteSpace(Name) AndAlso
                FileKinds.KindOf(Name, False) = FileKind.Film
        Catch Caught As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whether a file's name is that of an old copy kept inside the
    ''' folder: a snapshot taken before changes, or instructions put
    ''' aside as accepted. These are not the files a project is made of.
    ''' </summary>
    ''' <param name="FileName">a plain file name</param>
    ''' <returns>true when the name is of a kept copy</returns>
    Public Shared Function IsKeptCopy(FileName As String) As Boolean
        Dim Name = If(FileName, "")
        ' For example, "Holiday.mp4 (accepted).xml", or any name holding "(before changes)".
        Return Name.IndexOf("(before changes)", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            Name.EndsWith(" (accepted).xml", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The instructions of a project folder. A project folder has a
    ''' file that tells what it is, and that file is what makes a folder
    ''' into a project.
    ''' </summary>
    ''' <param name="Folder">a video folder</param>
    ''' <returns>the path of its instructions, or an empty string when
    ''' it has none, or has more than one</returns>
    Public Shared Function InstructionsOf(Folder As String) As String
        Try
            Dim Standard = ProjectFile.PathFor(Folder)
            ' The standard name wins even when other instructions files lie beside it.
            If IO.File.Exists(Standard) Then Return Standard
            Dim Found = ""
            For Each XMLFile In IO.Directory.EnumerateFiles(Folder, "*.xml")
                ' Kept copies are skipped so that a snapshot beside the instructions does not make
                ' the folder seem to have two.
                If IsKeptCopy(IO.Path.GetFileName(XMLFile)) Then Continue For
                ' A project has the one instructions file that tells
                ' what it is. With another one beside it there is no
                ' saying which one is this project, so there is none.
                If Found <> "" Then Return ""
                Found = XMLFile
            Next
            Return Found
        Catch Caught As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The film a project is of: the film with the folder's name, else
    ''' the film the instructions are named after, else the source kept
    ''' for the project.
    ''' </summary>
    ''' <param name="Folder">a video folder</param>
    ''' <returns>the path of the film, or an empty string when there
    ''' is none</returns>
    Public Shared Function OriginalOf(Folder As String) As String
        Try
            Dim Name = ProjectFolders.FileNameOf(Folder)
            If Name = "" Then Return ""
            Dim Standard = IO.Path.Combine(Folder.TrimEnd(IO.Path.DirectorySeparatorChar,
                                                          IO.Path.AltDirectorySeparatorChar), Name)
            If IO.File.Exists(Standard) Then Return Standard
            Dim Instructions = InstructionsOf(Folder)
            If Instructions <> "" Then
                ' The film the instructions are named after, never the
                ' built film.
                Dim Called = IO.Path.GetFileNameWithoutExtension(Instructions)
                For Each ThePath In IO.Directory.EnumerateFiles(Folder)
                    Dim FileName = IO.Path.GetFileName(ThePath)
                    If Not String.Equals(FileName, BuildName, StringComparison.OrdinalIgnoreCase) AndAlso
                       IsFilmName(FileName) AndAlso
                       String.Equals(FileName, Called, StringComparison.OrdinalIgnoreCase) Then
                        Return ThePath
                    End If
                Next
            End If
            ' The source kept for the project, when it is there.
            Dim Source = ProjectFolders.SourcePath(Folder, Name)
            ' A recorded source that is no longer on disk gives an empty string.
            Return If(Source <> "" AndAlso IO.File.Exists(Source), Source, "")
        Catch Caught As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Brings a project folder up to date with the name the film has.
    ''' The instructions, the copies kept before changes, the accepted
    ''' instructions and the film are given the new name, and the names
    ''' inside the project files and the note follow. Nothing is moved
    ''' when any of the new names is taken already.
    ''' </summary>
    ''' <param name="Folder">a project folder</param>
    ''' <param name="WasCalled">the name the film was called before
    ''' the change, or empty when it is taken from the instructions</param>
    ''' <returns>nothing when it is done, or how it could not be</returns>
    Public Shared Function CatchUp(Folder As String, Optional WasCalled As String = "") As String
        Try
            ' Trimmed so that GetFileName gives the folder's own name in messages rather than an
            ' empty string.
            Folder = Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Dim Called = ProjectFolders.FileNameOf(Folder)
            ' A folder whose name gives no film has nothing to catch up, and that counts as done.
            If Called = "" OrElse Not IsFilmName(Called) Then Return ""
            Dim Project = ProjectFile.PathFor(Folder)
            Dim Instructions = InstructionsOf(Folder)
            If Instructions = "" Then Return "There are no instructions in this folder."
            ' The name before it changed, when it changed, or else the
            ' name the instructions carry.
            Dim Print = If(String.IsNullOrEmpty(WasCalled),
                           IO.Path.GetFileNameWithoutExtension(Instructions), WasCalled)
            Dim Moves As New List(Of KeyValuePair(Of String, String))
            Dim NamesChosen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Files move when the film's name differs beyond case, or when the instructions are
            ' not named exactly as the standard file, which includes a difference of case only.
            If Not String.Equals(Print, Called, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(IO.Path.GetFileName(Instructions),
                                 IO.Path.GetFileName(Project),
                                 StringComparison.Ordinal) Then
                ' The instructions must be readable before anything is
                ' moved.
                Dim Reading = ProjectFile.Read(Instructions)
                If Reading.Project Is Nothing Then Return Reading.Why
                Moves.Add(New KeyValuePair(Of String, String)(Instructions, Project))
                For Each Before In IO.Directory.EnumerateFiles(Folder, Print & " (before changes)*.xml")
                    ' For example, with Print "Old.mp4", "Old.mp4 (before changes) 1.xml" keeps "
                    ' (before changes) 1.xml" and becomes "New.mp4 (before changes) 1.xml".
                    Dim After = IO.Path.GetFileName(Before).Substring(Print.Length)
                    Moves.Add(New KeyValuePair(Of String, String)(Before,
                        IO.Path.Combine(Folder, Called & After)))
                Next
                Dim Accepted = IO.Path.Combine(Folder, Print & " (accepted).xml")
                If IO.File.Exists(Accepted) Then
                    Moves.Add(New KeyValuePair(Of String, String)(Accepted, ProjectFolders.AcceptedInstructionsPath(Folder)))
                End If
                ' The film itself is renamed only when the names differ beyond case.
                If Not String.Equals(Print, Called, StringComparison.OrdinalIgnoreCase) Then
                    Dim Source = IO.Path.Combine(Folder, Print)
                    If IO.File.Exists(Source) AndAlso IsFilmName(Print) AndAlso
                       Not String.Equals(Print, BuildName, StringComparison.OrdinalIgnoreCase) Then
                        Moves.Add(New KeyValuePair(Of String, String)(Source, IO.Path.Combine(Folder, Called)))
                        ' The assets in the project files that are named after the old film are
                        ' given its new name.
                        NamesChosen(Print) = Called
                    End If
                End If
                ' Every target is checked before anything moves, so a taken name leaves the folder
                ' exactly as it was. A target that differs from its source only by case is a
                ' rename, not a clash.
                For Each Move In Moves
                    If IO.File.Exists(Move.Value) AndAlso
                       Not String.Equals(Move.Key, Move.Value, StringComparison.OrdinalIgnoreCase) Then
                        Return IO.Path.GetFileName(Folder) & " already has a file called " &
                            IO.Path.GetFileName(Move.Value) & "."
                    End If
                Next
                For Each Move In Moves
                    ' Ordinal here, so a change of case alone is still moved. A move whose source
                    ' and target are the very same string is skipped.
                    If Not String.Equals(Move.Key, Move.Value, StringComparison.Ordinal) Then IO.File.Move(Move.Key, Move.Value)
                Next
            End If
            ' A project file still open anywhere has to give this up.
            Document_VideoProject.Forget(Folder)
            ' The project file is rewritten before the accepted instructions, and the first
            ' trouble is returned before the note is touched.
            Dim Found = Retitled(Project, Called, NamesChosen)
            If Found <> "" Then Return Found
            Found = Retitled(ProjectFolders.AcceptedInstructionsPath(Folder), Called, NamesChosen)
            If Found <> "" Then Return Found
            Renoted(ProjectFolders.AcceptedNotePath(Folder), Called)
            Return ""
        Catch Caught As Exception
            ' An exception comes back as its message, and files already moved keep their new
            ' names.
            Return Caught.Message
        End Try
    End Function

    ''' <summary>
    ''' Gives the film's name to a project file, and the new names to
    ''' the assets whose files were renamed, keeping the file's time.
    ''' </summary>
    ''' <param name="InstructionsFile">a project file</param>
    ''' <param name="Called">the name of the film</param>
    ''' <param name="Names">the old names of renamed assets, each with
    ''' the name it is now called</param>
    ''' <returns>nothing when it is done or needs nothing, or how it
    ''' could not be</returns>
    Private Shared Function Retitled(InstructionsFile As String, Called As String,
                                     Names As Dictionary(Of String, String)) As String
        ' A missing file, such as absent accepted instructions, needs nothing.
        If Not IO.File.Exists(InstructionsFile) Then Return ""
        Dim Reading = ProjectFile.Read(InstructionsFile)
        If Reading.Project Is Nothing Then Return Reading.Why
        ' A read-only file is left as it is, and that counts as done.
        If Reading.IsReadOnly Then Return ""
        Dim Project = Reading.Project
        Dim Renamed = False
        ' This comparison is case-sensitive, so a change of case alone still rewrites the file.
        If Project.FilmName <> Called Then
            Project = Project.WithFilmName(Called)
            Renamed = True
        End If
        If Names.Count > 0 Then
            Dim Built As New List(Of VideoAsset)
            For Each Item In Project.Assets
                Dim Name As String = Nothing
                ' Asset names are matched ignoring case, by the dictionary's comparer.
                If Names.TryGetValue(Item.Name, Name) Then
                    Built.Add(Item.WithName(Name))
                    Renamed = True
                Else
                    Built.Add(Item)
                End If
            Next
            Project = Project.WithAssets(Built)
        End If
        ' A file needing no change is not written, so its content and time stay untouched.
        If Not Renamed Then Return ""
        ' The file keeps the time it had.
        Dim Was = IO.File.GetLastWriteTimeUtc(InstructionsFile)
        Dim Why = ""
        Dim Trouble = ProjectFile.Write(Project, InstructionsFile, False, Why)
        ' The old time is put back only after a write that succeeded.
        If Trouble = "" Then IO.File.SetLastWriteTimeUtc(InstructionsFile, Was)
        Return Trouble
    End Function

    ''' <summary>
    ''' Points a note's File= lines at the film's name, keeping the
    ''' note's time.
    ''' </summary>
    ''' <param name="Note">the note, or a path that is not a note</param>
    ''' <param name="Called">the name of the film</param>
    Private Shared Sub Renoted(Note As String, Called As String)
        If Not IO.File.Exists(Note) Then Return
        Dim Was = IO.File.GetLastWriteTimeUtc(Note)
        Dim Lines = IO.File.ReadAllLines(Note)
        Dim Changed = False
        For Line = 0 To Lines.Length - 1
            ' Any line starting "File=" in any case becomes "File=" and the film's name. When none
            ' changes, the note is not written and keeps its time.
            If Lines(Line).StartsWith("File=", StringComparison.OrdinalIgnoreCase) AndAlso
               Lines(Line) <> "File=" & Called Then
                Lines(Line) = "File=" & Called
                Changed = True
            End If
        Next
        If Changed Then
            IO.File.WriteAllLines(Note, Lines)
            IO.File.SetLastWriteTimeUtc(Note, Was)
        End If
    End Sub

    ''' <summary>
    ''' What is given to the makers. A project folder is given as the
    ''' file it holds; anything else is given as it is.
    ''' </summary>
    ''' <param name="Paths">what it has given</param>
    ''' <param name="Changed">set to true when a folder was given as
    ''' the file it holds</param>
    ''' <returns>what it gives to the makers</returns>
    Public Shared Function CopySources(Paths As IEnumerable(Of String),
                                        ByRef Changed As Boolean) As List(Of String)
        Dim Given As New List(Of String)
        Changed = False
        ' A missing list is treated as empty.
        For Each Path In If(Paths, System.Array.Empty(Of String))
            Try
                ' A folder is replaced by its file only when its name is a project's name, the
                ' folder exists and the file inside exists. Any failure in these checks passes the
                ' path on unchanged.
                If Not String.IsNullOrEmpty(Path) AndAlso
                   (ProjectFolders.IsVideoProjectName(Path) OrElse
                    ProjectFolders.IsAudioProjectName(Path)) AndAlso
                   IO.Directory.Exists(Path) Then
                    Dim Inside = ProjectFolders.FileOf(Path)
                    If IO.File.Exists(Inside) Then
                        Given.Add(Inside)
                        Changed = True
                        Continue For
                    End If
                End If
            Catch Caught As Exception
            End Try
            ' Empty entries, and anything not replaced, are passed on as they were given.
            Given.Add(Path)
        Next
        Return Given
    End Function

    ''' <summary>
    ''' Whether a file is the instructions file of a video project
    ''' folder, named after the film the folder is named for.
    ''' </summary>
    ''' <param name="FullPath">a file</param>
    ''' <returns>true when it is a project's instructions file</returns>
    Public Shared Function IsInstructions(FullPath As String) As Boolean
        Try
            ' Appending "" turns a null path into an empty one, which gives false.
            If Not (FullPath & "").EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            Dim Folder = IO.Path.GetDirectoryName(FullPath)
            ' A path with no folder gives false.
            If String.IsNullOrEmpty(Folder) OrElse Not ProjectFolders.IsVideoProjectName(Folder) Then
                Return False
            End If
            Return String.Equals(IO.Path.GetFileName(FullPath),
                ProjectFolders.FileNameOf(Folder) & ".xml", StringComparison.OrdinalIgnoreCase)
        Catch Caught As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whether a file is the film that a claimed video project folder
    ''' is of.
    ''' </summary>
    ''' <param name="FullPath">a file</param>
    ''' <returns>true when it is the film a project is of</returns>
    Public Shared Function IsOriginal(FullPath As String) As Boolean
        Try
            Dim Folder = IO.Path.GetDirectoryName(If(FullPath, ""))
            If String.IsNullOrEmpty(Folder) OrElse Not ProjectFolders.IsVideoProjectName(Folder) Then
                Return False
            End If
            ' The folder is scanned for its film only after the project claims the folder.
            Return Document_VideoProject.ClaimsFolder(Folder) AndAlso
                String.Equals(OriginalOf(Folder), FullPath, StringComparison.OrdinalIgnoreCase)
        Catch Caught As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes a film into a video project. The film and its instructions
    ''' are built in a folder beside it under a making name, and then
    ''' moved into the project folder in one step; when anything fails,
    ''' what was being made is removed and the film is left as it was.
    ''' </summary>
    ''' <param name="Film">a film file</param>
    ''' <param name="Prepared">a project to give it, or nothing when it
    ''' is to be described from the film</param>
    ''' <returns>nothing when it is done, or how it could not be made</returns>
    Public Shared Function Convert(Film As String,
                                   Optional Prepared As VideoProject = Nothing) As String
        ' Declared outside the Try so the cleanup knows what was being made. While it is empty,
        ' nothing has been made yet.
        Dim Project = ""
        Try
            If String.IsNullOrWhiteSpace(Film) Then Return "There is no film to make a video of."
            Film = Film.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Dim OldName = IO.Path.GetFileName(Film)
            ' Checked before existence so that a folder gets its own message.
            If IO.Directory.Exists(Film) Then Return OldName & " is a folder, not a film."
            If Not IO.File.Exists(Film) Then Return OldName & " is not there."
            If Not IsFilmName(OldName) Then Return OldName & " is not a film."
            ' A folder that is there already is left to what it is,
            ' never taken over.
            Dim Folder = ProjectFolders.ProjectOf(Film)
            If Folder = "" Then Return "There is no film to make a video of."
            ' A file with the folder's name blocks the making as well.
            If IO.Directory.Exists(Folder) OrElse IO.File.Exists(Folder) Then
                Return OldName & " has a project beside it already (" &
                    IO.Path.GetFileName(Folder) & "), which is not taken over."
            End If
            ' A film with content is read for what it holds, unless a
            ' project was given.
            Dim Facts As FilmRender.SourceFacts = Nothing
            ' A zero-byte film, or one given a prepared project, is never probed, so no converter
            ' is needed for it.
            If New IO.FileInfo(Film).Length <> 0 AndAlso Prepared Is Nothing Then
                If Not FenreVel.VideoConvert.Ready Then
                    Return "Needs " & FenreVel.VideoConvert.Missing
                End If
                ' The probe runs on a pool thread without the caller's synchronisation context, so
                ' blocking on it here does not wait on a thread it needs.
                Facts = Task.Run(Function() FilmRender.ProbeAsync(Film, CancellationToken.None)).GetAwaiter.GetResult()
                If Facts Is Nothing Then Return "Cannot read " & OldName & "."
            End If
            ' The film is described only when no project was given.
            Dim Chosen = If(Prepared, Described(Film, OldName, Facts))
            ' Built beside the folder, under the name a project has
            ' while it is made.
            Project = ProjectFolders.MakingPath(Film)
            ' What is left of another time is gone, and is of no
            ' account whatever it is.
            If IO.Directory.Exists(Project) Then IO.Directory.Delete(Project, True)
            ' A file with the making name is not removed; the making stops instead.
            If IO.File.Exists(Project) Then
                Return "There is already something called " & IO.Path.GetFileName(Project) &
                    " here, which is the name the project is given while it is made."
            End If
            ' All of it is prepared first. A break here is undone by
            ' leaving nothing at all.
            Broken(1)
            IO.Directory.CreateDirectory(Project)
            Broken(2)
            ' Copied, not moved, so the film beside stays as it was whatever fails later.
            IO.File.Copy(Film, IO.Path.Combine(Project, OldName))
            Pinning.Release(IO.Path.Combine(Project, OldName))
            Broken(3)
            Dim Why = ""
            ' Named as the standard instructions of the final folder, so that after the move the
            ' folder is found to be a project.
            Dim Held = ProjectFile.Write(Chosen,
                IO.Path.Combine(Project, IO.Path.GetFileName(ProjectFile.PathFor(Folder))), False, Why)
            ' A failed write goes through the same cleanup as any other failure.
            If Held <> "" Then Throw New IO.IOException(Held)
            Broken(4)
            ' The whole of it is given to the folder in one move.
            IO.Directory.Move(Project, Folder)
            ' What is held against the folder from before is no longer
            ' of any account.
            Document_VideoProject.Forget(Folder)
        Catch Caught As Exception
            Dim Why = Caught.Message
            Dim Remains = ""
            Try
                ' Only the making folder is removed, and never the project folder or the film.
                If Project <> "" AndAlso IO.Directory.Exists(Project) Then IO.Directory.Delete(Project, True)
            Catch CleanupCaught As Exception
                Remains = " (" & IO.Path.GetFileName(Project) & ", which was being made, could not be removed: " &
                    CleanupCaught.Message & ")"
            End Try
            Return "The film was not made into a video, and is as it was: " & Why & Remains
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Makes an empty video project folder, built under a temporary
    ''' name and then moved into place.
    ''' </summary>
    ''' <param name="Project">the folder the project is to be</param>
    Public Shared Sub MakeBlank(Project As String)
        Project = Project.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        If Not ProjectFolders.IsVideoProjectName(Project) Then
            Throw New IO.IOException(IO.Path.GetFileName(Project) & " is not the name of a film's project.")
        End If
        If IO.Directory.Exists(Project) OrElse IO.File.Exists(Project) Then
            Throw New IO.IOException(IO.Path.GetFileName(Project) & " is there already.")
        End If
        ' For example, "Film" is built as "Film.dmtmp". A leftover from an earlier failed run is
        ' deleted first.
        Dim Temporary = Project & ".dmtmp"
        Try
            If IO.Directory.Exists(Temporary) Then IO.Directory.Delete(Temporary, True)
            IO.Directory.CreateDirectory(Temporary)
            Dim Why = ""
            Dim Trouble = ProjectFile.Write(
                VideoProject.Blank(ProjectFolders.FileNameOf(Project)),
                IO.Path.Combine(Temporary, IO.Path.GetFileName(ProjectFile.PathFor(Project))),
                False, Why)
            If Trouble <> "" Then Throw New IO.IOException(Trouble)
            IO.Directory.Move(Temporary, Project)
            ' What is held against the folder from before is no longer
            ' of any account.
            Document_VideoProject.Forget(Project)
        Catch Caught As Exception
            Try
                If IO.Directory.Exists(Temporary) Then IO.Directory.Delete(Temporary, True)
            Catch CleanupCaught As Exception
            End Try
            ' A failure to clean up is swallowed so that the first exception is the one rethrown.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' A video project describing a film, read from the film itself.
    ''' </summary>
    ''' <param name="Film">the film</param>
    ''' <param name="Why">why it could not be described, or empty</param>
    ''' <returns>the project of the film, or nothing when it could not
    ''' be described</returns>
    Public Shared Function DescribeFilm(Film As String, ByRef Why As String) As VideoProject
        Why = ""
        Try
            If String.IsNullOrWhiteSpace(Film) OrElse Not IO.File.Exists(Film) Then
                Why = "There is no film to look at."
                Return Nothing
            End If
            Dim FileName = IO.Path.GetFileName(Film)
            If Not IsFilmName(FileName) Then
                Why = FileName & " is not a film."
                Return Nothing
            End If
            ' A zero-byte film gets a blank project without probing.
            If New IO.FileInfo(Film).Length = 0 Then Return Described(Film, FileName, Nothing)
            ' What the project holds is what is read now.
            If Not FenreVel.VideoConvert.Ready Then
                Why = "Needs " & FenreVel.VideoConvert.Missing
                Return Nothing
            End If
            Dim Facts = Task.Run(Function() FilmRender.ProbeAsync(Film, CancellationToken.None)).GetAwaiter.GetResult()
            If Facts Is Nothing Then
                Why = "Cannot read " & FileName & "."
                Return Nothing
            End If
            Return Described(Film, FileName, Facts)
        Catch Caught As Exception
            Why = "Cannot read " & IO.Path.GetFileName(Film) & ": " & Caught.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Breaks the making at the step that Breaking names, to see that
    ''' it recovers.
    ''' </summary>
    ''' <param name="Step_">the step the making is at</param>
    Private Shared Sub Broken(Step_ As Integer)
        ' Breaking is 0 by default, which matches none of the steps 1 to 4, so normal runs never
        ' throw here.
        If Breaking = Step_ Then
            Throw New IO.IOException("Broken at step " & Step_.ToString(Globalization.CultureInfo.InvariantCulture) &
                " to see that it recovers.")
        End If
    End Sub

    ''' <summary>
    ''' The project of a film: its tags, its frame size and rate, and
    ''' one moment covering the whole film.
    ''' </summary>
    Private Shared Function Described(Film As String, Called As String, Facts As FilmRender.SourceFacts) As VideoProject
        Dim Project = VideoProject.Blank(Called)
        If Facts Is Nothing Then Return Project
        Dim Tags = TagFields.Read(Film)
        For Each Pair In {
            ("TITLE", "Title"),
            ("DIRECTOR", "Director"),
            ("ARTIST", "Artist"),
            ("ALBUM", "Series"),
            ("TRACK", "Episode"),
            ("YEAR", "Year"),
            ("GENRE", "Genre")}
            Dim Given = ""
            If Tags.TryGetValue(Pair.Item1, Given) Then
                ' A track given as "3/12" keeps only "3".
                If Pair.Item1 = "TRACK" Then Given = Given.Split("/"c)(0)
                Given = Given.Trim
                ' Blank tags are left out.
                If Given <> "" Then Project = Project.WithTag(Pair.Item2, Given)
            End If
        Next
        ' The frame is the film's own size, made even.
        If Facts.HasPicture AndAlso Facts.Width > 0 AndAlso Facts.Height > 0 Then
            ' For example, 1919 by 1080 becomes 1920 by 1080.
            Project = Project.WithFrame(Even(Facts.Width), Even(Facts.Height), "FirstClip")
        End If
        If Facts.HasPicture AndAlso Facts.Rate > Instant.Zero Then
            Project = Project.WithRate(Facts.Rate, "FirstClip")
        End If
        Dim Asset = Facts.AsAsset("a1", Called)
        ' The one moment points at asset "a1", runs from the film's start to its whole-frame end,
        ' and is placed at zero.
        Dim Moment = New VideoMoment("m1", "a1", Facts.Start, VideoFolder.WholeFrames(Facts),
            Instant.Zero, Facts.HasPicture, Facts.HasSound, MomentTiming.Rate, Nothing)
        Return Project.WithAssets({Asset}).WithLayers({
                New VideoLayer("l1", {Moment}, Nothing)})
    End Function

    ''' <summary>
    ''' The end of a film, put on a whole number of frames when its
    ''' length in frames is within a thousandth of a whole number.
    ''' </summary>
    ''' <param name="Facts">what the film holds</param>
    ''' <returns>the end a video of the film is to have</returns>
    Friend Shared Function WholeFrames(Facts As FilmRender.SourceFacts) As Instant
        ' Without a picture or a rate there are no frames, so the end stays as it is.
        If Not Facts.HasPicture OrElse Facts.Rate <= Instant.Zero Then Return Facts.Ends
        Dim Frames = (Facts.Ends - Facts.Start) * Facts.Rate
        Dim Count = Frames.Rounded
        ' For example, a start of 0, an end of 10.00002 seconds and 25 frames a second give
        ' 250.0005 frames. That is within a thousandth of 250, so the end becomes 250 / 25 = 10
        ' seconds. A count of zero or less keeps the end as it is.
        If Count <= 0 OrElse Math.Abs((Frames - New Instant(Count, 1)).Seconds) > 0.001 Then Return Facts.Ends
        Return Facts.Start + New Instant(Count, 1) / Facts.Rate
    End Function

    ''' <summary>
    ''' The size, made even by adding one to an odd one.
    ''' </summary>
    Private Shared Function Even(Size As Integer) As Integer
        ' Size And 1 is 1 only for an odd size.
        Return Size + (Size And 1)
    End Function

End Class
