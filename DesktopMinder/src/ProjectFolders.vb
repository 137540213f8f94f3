' Maps a finished media file to its companion folder, which sits beside it under the same name
' plus ".edit", and back again, and builds the paths of working files inside that folder. Plain
' and NameOf_ normalise the input. IsProjectName is the gate most public methods check first, and
' FileOf and FileNameOf strip the suffix off again. Existence questions go through injectable
' FileExists and DirectoryExists delegates wrapped by SafelyAsked; overloads pass the real File
' and Directory checks. Unshadowed hides a project folder from a listing when its finished file is
' listed too. The naming helpers build display, rename and copy names that keep the inner
' extension.
Imports System.IO
Imports System.Text.RegularExpressions
Imports FenreVel

Public NotInheritable Class ProjectFolders
    ''' <summary>
    ''' Suffix appended to the whole finished file name, extension included, so "song.mp3" pairs
    ''' with "song.mp3.edit".
    ''' </summary>
    Public Const Extension As String = ".edit"
    Public Const StagingStem As String = "Accepting"
    Public Const AcceptedNoteName As String = "Accepted.ini"
    Public Const AcceptedCopyEnding As String = " (accepted).xml"
    ''' <summary>
    ''' Appended after the full project folder name, giving for example "song.mp3.edit.dmtmp".
    ''' </summary>
    Public Const MakingExtension As String = ".dmtmp"

    ''' <summary>
    ''' Matches a trailing " (copy)" or " (copy N)", with any whitespace before it and any letter
    ''' case, anchored at the end of the stem; CopyName uses it so repeated copies do not pile up
    ''' suffixes.
    ''' </summary>
    Private Shared ReadOnly CopyEnding As New Regex(
        "\s*\(copy(?:\s+\d+)?\)$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Trims whitespace and then trailing separators, so "C:\Music\" and "C:\Music" compare alike;
    ''' null or blank input gives "".
    ''' </summary>
    Private Shared Function Plain(ByVal Path_ As String) As String
        If String.IsNullOrWhiteSpace(Path_) Then Return ""
        Return Path_.Trim().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Hash key for Unshadowed: the same as Plain but with '/' turned into '\', so both spellings
    ''' of one path collide.
    ''' </summary>
    Private Shared Function Key(ByVal Path_ As String) As String
        Return Plain(Path_).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Returns the last path segment, or "" when the path names only a root: "C:\" becomes "C:"
    ''' after Plain and is rejected, and "\\server\share" is rejected because at most two segments
    ''' follow the leading double separator.
    ''' </summary>
    Private Shared Function NameOf_(ByVal Path_ As String) As String
        Dim P As String = Plain(Path_)
        If P = "" Then Return ""
        Dim Slash As Integer = P.LastIndexOfAny({Path.DirectorySeparatorChar,
                                                 Path.AltDirectorySeparatorChar})
        If Slash < 0 Then Return If(P.Length = 2 AndAlso P(1) = ":"c, "", P)
        If P.Length > 2 AndAlso (P(0) = "\"c OrElse P(0) = "/"c) AndAlso
           (P(1) = "\"c OrElse P(1) = "/"c) AndAlso
           P.Substring(2).Split({Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar},
                                StringSplitOptions.RemoveEmptyEntries).Length <= 2 Then Return ""
        Return P.Substring(Slash + 1)
    End Function

    ''' <summary>
    ''' A bare drive or share root yields "" because NameOf_ finds no name to suffix.
    ''' </summary>
    Public Shared Function ProjectOf(ByVal FinishedFile As String) As String
        If NameOf_(FinishedFile) = "" Then Return ""
        Return Plain(FinishedFile) & Extension
    End Function

    Public Shared Function IsProjectName(ByVal NameOrPath As String) As Boolean
        Dim Last As String = NameOf_(NameOrPath)
        ' Rejects ".edit" on its own, and the final check rejects names such as "  .edit" whose
        ' part before the suffix is blank.
        If Last.Length <= Extension.Length Then Return False
        If Not Last.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) Then Return False
        Return Last.Substring(0, Last.Length - Extension.Length).Trim() <> ""
    End Function

    Public Shared Function FileOf(ByVal ProjectFolder As String) As String
        If Not IsProjectName(ProjectFolder) Then Return ""
        Dim Outer As String = Plain(ProjectFolder)
        ' Because Plain trims the same way NameOf_ does, cutting Extension.Length chars removes
        ' exactly the matched suffix, whatever its case: "D:\M\song.mp3.EDIT" gives
        ' "D:\M\song.mp3".
        Return Outer.Substring(0, Outer.Length - Extension.Length)
    End Function

    Public Shared Function FileNameOf(ByVal ProjectFolder As String) As String
        If Not IsProjectName(ProjectFolder) Then Return ""
        Dim Outer As String = NameOf_(ProjectFolder)
        Return Outer.Substring(0, Outer.Length - Extension.Length)
    End Function

    Public Shared Function InnerExtension(ByVal ProjectFolder As String) As String
        ' Gives ".mp3" for "song.mp3.edit" and "" when the inner name has no extension.
        Dim Inner As String = FileNameOf(ProjectFolder)
        If Inner = "" Then Return ""
        Return Path.GetExtension(Inner)
    End Function

    ''' <summary>
    ''' Rejects inner names such as ".mp3" that have an extension but no stem.
    ''' </summary>
    Private Shared Function HasStem(ByVal Inner As String) As Boolean
        Return Path.GetFileNameWithoutExtension(Inner).Trim() <> ""
    End Function

    Public Shared Function IsAudioProjectName(ByVal NameOrPath As String) As Boolean
        Dim Inner As String = FileNameOf(NameOrPath)
        Return Inner <> "" AndAlso HasStem(Inner) AndAlso AudioFolder.IsAudioName(Inner)
    End Function

    Public Shared Function IsVideoProjectName(ByVal NameOrPath As String) As Boolean
        Dim Inner As String = FileNameOf(NameOrPath)
        Return Inner <> "" AndAlso HasStem(Inner) AndAlso VideoFolder.IsFilmName(Inner)
    End Function

    Public Shared Function IsPictureProjectName(ByVal NameOrPath As String) As Boolean
        Dim Inner As String = FileNameOf(NameOrPath)
        Return Inner <> "" AndAlso HasStem(Inner) AndAlso PictureConvert.KindOf(Inner) IsNot Nothing
    End Function

    Public Shared Function IsClaimedPictureProject(ByVal NameOrPath As String) As Boolean
        Return IsPictureProjectName(NameOrPath) AndAlso
               PictureProject.ClaimsFolder(NameOrPath.TrimEnd(Path.DirectorySeparatorChar,
                                                              Path.AltDirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' Turns a project folder into its finished file and returns any other path only normalised.
    ''' </summary>
    Public Shared Function FileFor(ByVal PathOfEither As String) As String
        If IsProjectName(PathOfEither) Then Return FileOf(PathOfEither)
        Return Plain(PathOfEither)
    End Function

    ''' <summary>
    ''' An audio or video project folder is returned as is. A plain audio or film file gets its
    ''' ".edit" folder, but only when DirectoryExists confirms that folder; otherwise the result is
    ''' "".
    ''' </summary>
    Public Shared Function ProjectFor(ByVal PathOfEither As String,
                                      ByVal DirectoryExists As Func(Of String, Boolean)) As String

        If Plain(PathOfEither) = "" Then Return ""
        If IsAudioProjectName(PathOfEither) OrElse IsVideoProjectName(PathOfEither) Then Return Plain(PathOfEither)

        Dim Name As String = NameOf_(PathOfEither)
        If Not AudioFolder.IsAudioName(Name) AndAlso Not VideoFolder.IsFilmName(Name) Then Return ""

        Dim Companion As String = ProjectOf(PathOfEither)
        Return If(Companion <> "" AndAlso SafelyAsked(DirectoryExists, Companion), Companion, "")
    End Function

    Public Shared Function ProjectFor(ByVal PathOfEither As String) As String
        Return ProjectFor(PathOfEither, AddressOf Directory.Exists)
    End Function

    ''' <summary>
    ''' Goes to the other half of the pair. A project folder gives its finished file if FileExists
    ''' confirms it, else ""; anything else is resolved by ProjectFor.
    ''' </summary>
    Public Shared Function Companion(ByVal PathOfEither As String,
                                     ByVal FileExists As Func(Of String, Boolean),
                                     ByVal DirectoryExists As Func(Of String, Boolean)) As String

        If IsAudioProjectName(PathOfEither) OrElse IsVideoProjectName(PathOfEither) Then
            Dim Inner As String = FileOf(PathOfEither)
            Return If(SafelyAsked(FileExists, Inner), Inner, "")
        End If
        Return ProjectFor(PathOfEither, DirectoryExists)
    End Function

    Public Shared Function Companion(ByVal PathOfEither As String) As String
        Return Companion(PathOfEither, AddressOf File.Exists, AddressOf Directory.Exists)
    End Function

    ''' <summary>
    ''' A null delegate or a delegate that throws counts as "no", so the callers' disk probes never
    ''' raise.
    ''' </summary>
    Private Shared Function SafelyAsked(ByVal Question As Func(Of String, Boolean),
                                        ByVal Path_ As String) As Boolean
        Try
            Return Question IsNot Nothing AndAlso Question(Path_)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves a name stored relative to the project folder. Absolute names, drive-qualified ones
    ''' such as "C:x", and any ".." segment give "", so the result stays under the folder.
    ''' </summary>
    Public Shared Function SourcePath(ByVal ProjectFolder As String,
                                      ByVal RelativeName As String,
                                      ByVal FileExists As Func(Of String, Boolean)) As String

        If Not IsProjectName(ProjectFolder) Then Return ""
        If String.IsNullOrWhiteSpace(RelativeName) Then Return ""

        Dim Model As String = RelativeName.Replace(Path.AltDirectorySeparatorChar,
                                                   Path.DirectorySeparatorChar)
        If Model.StartsWith(Path.DirectorySeparatorChar) OrElse
           (Model.Length > 1 AndAlso Model(1) = ":"c) Then Return ""
        For Each Part As String In Model.Split(Path.DirectorySeparatorChar)
            If Part = ".." Then Return ""
        Next

        Dim Outer As String = Plain(ProjectFolder) & Path.DirectorySeparatorChar & Model
        ' The copy inside the folder wins. For "D:\M\song.mp3.edit" and "song.mp3" that is
        ' "D:\M\song.mp3.edit\song.mp3"; failing that, the finished file beside the folder,
        ' "D:\M\song.mp3", is tried.
        If SafelyAsked(FileExists, Outer) Then Return Outer

        If String.Equals(Model, FileNameOf(ProjectFolder), StringComparison.OrdinalIgnoreCase) Then
            Dim Inner As String = FileOf(ProjectFolder)
            If SafelyAsked(FileExists, Inner) Then Return Inner
        End If
        ' When neither file exists the in-folder path is still returned, so callers get somewhere
        ' to write.
        Return Outer
    End Function

    Public Shared Function SourcePath(ByVal ProjectFolder As String,
                                      ByVal RelativeName As String) As String
        Return SourcePath(ProjectFolder, RelativeName, AddressOf File.Exists)
    End Function

    Public Shared Function StagingPath(ByVal ProjectFolder As String) As String
        If Not IsProjectName(ProjectFolder) Then Return ""
        ' Keeps the inner extension, so "song.mp3.edit" stages into "Accepting.mp3".
        Return Plain(ProjectFolder) & Path.DirectorySeparatorChar &
               StagingStem & InnerExtension(ProjectFolder)
    End Function

    Public Shared Function AcceptedNotePath(ByVal ProjectFolder As String) As String
        If Not IsProjectName(ProjectFolder) Then Return ""
        Return Plain(ProjectFolder) & Path.DirectorySeparatorChar & AcceptedNoteName
    End Function

    Public Shared Function AcceptedInstructionsPath(ByVal ProjectFolder As String) As String
        If Not IsProjectName(ProjectFolder) Then Return ""
        ' For "song.mp3.edit" this is "song.mp3 (accepted).xml" inside the folder.
        Return Plain(ProjectFolder) & Path.DirectorySeparatorChar &
               FileNameOf(ProjectFolder) & AcceptedCopyEnding
    End Function

    Public Shared Function MakingPath(ByVal FinishedFile As String) As String
        Dim Outer As String = ProjectOf(FinishedFile)
        If Outer <> "" Then Return Outer & MakingExtension
        Return ""
    End Function

    Public Shared Function IsMakingName(ByVal NameOrPath As String) As Boolean
        Dim Last As String = NameOf_(NameOrPath)
        If Not Last.EndsWith(MakingExtension, StringComparison.OrdinalIgnoreCase) Then Return False
        ' The name without ".dmtmp" must itself pass IsProjectName, so "x.dmtmp" alone is not a
        ' making name.
        Return IsProjectName(Last.Substring(0, Last.Length - MakingExtension.Length))
    End Function

    ''' <summary>
    ''' Pending means instructions exist and are strictly newer than the acceptance note: no note
    ''' gives True, while equal timestamps or no instructions give False.
    ''' </summary>
    Public Shared Function IsPending(ByVal InstructionsWritten As DateTime?,
                                     ByVal NoteWritten As DateTime?) As Boolean
        If Not InstructionsWritten.HasValue Then Return False
        If Not NoteWritten.HasValue Then Return True
        Return InstructionsWritten.Value > NoteWritten.Value
    End Function

    Public Shared Function IsPending(ByVal ProjectFolder As String) As Boolean
        Try
            If Not IsProjectName(ProjectFolder) Then Return False
            ' The instructions path comes from ProjectFile.PathFor. Missing files map to Nothing
            ' through WrittenAt, and any exception reads as not pending.
            Return IsPending(WrittenAt(ProjectFile.PathFor(Plain(ProjectFolder))),
                             WrittenAt(AcceptedNotePath(ProjectFolder)))
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function WrittenAt(ByVal File_ As String) As DateTime?
        If Not File.Exists(File_) Then Return Nothing
        ' UTC times are used so both timestamps compare without local-time shifts.
        Return File.GetLastWriteTimeUtc(File_)
    End Function

    Public Shared Function IsShadowed(ByVal ProjectFolder As String,
                                      ByVal FileExists As Func(Of String, Boolean)) As Boolean
        ' Only audio, video and claimed picture projects can be shadowed; other ".edit" folders
        ' stay visible.
        If Not IsAudioProjectName(ProjectFolder) AndAlso
           Not IsVideoProjectName(ProjectFolder) AndAlso
           Not IsClaimedPictureProject(ProjectFolder) Then Return False
        Return SafelyAsked(FileExists, FileOf(ProjectFolder))
    End Function

    Public Shared Function Unshadowed(Of T)(ByVal Entries As IEnumerable(Of T),
                                            ByVal PathOf As Func(Of T, String),
                                            ByVal IsFolder As Func(Of T, Boolean),
                                            ByVal ShowHidden As Boolean) As List(Of T)

        ' Null input yields an empty list rather than an exception.
        If Entries Is Nothing Then Return New List(Of T)

        ' Copied once because the entries are walked twice and the source may not be
        ' re-enumerable.
        Dim All As New List(Of T)(Entries)
        If ShowHidden Then Return All

        ' Collects only the file entries of this same listing, so a folder is hidden only when its
        ' finished file appears among the entries, not merely on disk.
        Dim Files As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each E As T In All
            If Not IsFolder(E) Then Files.Add(Key(PathOf(E)))
        Next

        Dim Shown As New List(Of T)
        For Each E As T In All
            Dim P As String = PathOf(E)
            ' Entry order is kept. For example, "song.mp3.edit" is dropped when "song.mp3" is
            ' among the files, and kept when it is not.
            If IsFolder(E) AndAlso
               (IsAudioProjectName(P) OrElse IsVideoProjectName(P) OrElse IsClaimedPictureProject(P)) AndAlso
               Files.Contains(Key(FileOf(P))) Then Continue For
            Shown.Add(E)
        Next
        Return Shown
    End Function

    Public Shared Function Unshadowed(ByVal Entries As IEnumerable(Of FileSystemInfo),
                                      ByVal ShowHidden As Boolean) As List(Of FileSystemInfo)
        Return Unshadowed(Of FileSystemInfo)(Entries,
                                             Function(E As FileSystemInfo) E.FullName,
                                             Function(E As FileSystemInfo) TypeOf E Is DirectoryInfo,
                                             ShowHidden)
    End Function

    Public Shared Function ShownName(ByVal ProjectFolder As String,
                                     ByVal WithExtensions As Boolean) As String
        Dim Inner As String = FileNameOf(ProjectFolder)
        If Inner = "" Then Return ""
        ' Only audio and video projects lose the inner extension when extensions are hidden:
        ' "song.mp3.edit" shows as "song", but "pic.png.edit" shows as "pic.png".
        If WithExtensions OrElse
           (Not IsAudioProjectName(ProjectFolder) AndAlso Not IsVideoProjectName(ProjectFolder)) Then Return Inner
        Return Path.GetFileNameWithoutExtension(Inner)
    End Function

    ''' <summary>
    ''' The inverse of ShownName, building a folder name from a typed label. With extensions hidden,
    ''' label "Mix" on "song.mp3.edit" gives "Mix.mp3.edit"; with them shown the label must carry
    ''' its own extension and gives "Mix.edit".
    ''' </summary>
    Public Shared Function TypedName(ByVal ProjectFolder As String,
                                     ByVal WithExtensions As Boolean,
                                     ByVal Label As String) As String
        Dim Name As String = If(Label, "").Trim()
        If Name = "" OrElse Not IsProjectName(ProjectFolder) Then Return ""
        Return Name &
               If(WithExtensions OrElse
                  (Not IsAudioProjectName(ProjectFolder) AndAlso Not IsVideoProjectName(ProjectFolder)),
                  "", InnerExtension(ProjectFolder)) & Extension
    End Function

    Public Shared Function KeepsFormat(ByVal ProjectFolder As String,
                                       ByVal NewName As String) As Boolean
        If Not IsProjectName(ProjectFolder) OrElse Not IsProjectName(NewName) Then Return False
        ' Compares inner extensions without regard to case, so "a.mp3.edit" renamed to
        ' "b.MP3.edit" keeps its format.
        Return String.Equals(InnerExtension(ProjectFolder), InnerExtension(NewName),
                             StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function CopyName(ByVal ProjectFolder As String,
                                    ByVal Number As Integer) As String
        Dim Inner As String = FileNameOf(ProjectFolder)
        If Inner = "" Then Return ""
        Dim Extension_ As String = Path.GetExtension(Inner)
        Dim Work As String = Inner.Substring(0, Inner.Length - Extension_.Length)
        Dim Base As String = CopyEnding.Replace(Work, "")
        ' If the whole stem was a copy marker, stripping it would leave nothing, so the stem is
        ' kept unchanged.
        If Base = "" Then Base = Work
        ' "song (copy 2).mp3.edit" with Number 3 gives "song (copy 3).mp3.edit", and Number 0 or
        ' less gives "song (copy).mp3.edit". The number is formatted with the invariant culture.
        Return Base &
               If(Number <= 0, " (copy)", " (copy " & Number.ToString(Globalization.CultureInfo.InvariantCulture) & ")") &
               Extension_ & Extension
    End Function
End Class
