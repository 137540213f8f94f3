Imports System.IO
Imports FenreVel
Imports MonoTorrent

''' <summary>
''' A download folder: a folder holding the note Download.dm, which says what the folder is a
''' download of (its .torrent, the "recipe", and the magnet link it came from, if any) and how the
''' download stands. Beside the note it keeps which files are left out, the names files were given,
''' and the engine's fast-resume data. This also reads .torrent files and files holding a magnet
''' link, and finds a free place for a new download.
''' </summary>
Public NotInheritable Class TorrentFolder

    Public Const NoteName As String = "Download.dm"
    Public Const PartialSuffix As String = ".!mt"
    Private Const ResumeName As String = "Download.resume"
    Private Const Section As String = "Download"
    Private Const SkippedSection As String = "Skipped"
    Private Const NamesSection As String = "Names"

    ' The notes already read, with the stamp of the file they were read from.
    Private Shared ReadOnly Kept As New Dictionary(Of String, KeyValuePair(Of Long, Facts))(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>What the note of a download folder says.</summary>
    Public NotInheritable Class Facts
        ''' <summary>The torrent's own name.</summary>
        Public Property Name As String = ""
        ''' <summary>The .torrent in the folder, by its name.</summary>
        Public Property Recipe As String = ""
        ''' <summary>The file in the folder holding the magnet link it came from, by its name; "" when none.</summary>
        Public Property Shortcut As String = ""
        Public Property FilesAtOnce As Integer = 3
        Public Property Complete As Boolean
        Public Property Paused As Boolean
        Public Property SharingDone As Boolean
        ''' <summary>Bytes sent to others so far.</summary>
        Public Property SentBytes As Long
        ''' <summary>When it was finished, in UTC ticks; 0 when it never was.</summary>
        Public Property FinishedTicks As Long

        Friend Function Copy() As Facts
            Return DirectCast(MemberwiseClone(), Facts)
        End Function
    End Class

#Region "The folder"

    Private Shared Function NoteOf(Folder As String) As String
        Return Path.Combine(Folder, NoteName)
    End Function

    ''' <summary>Whether the folder is a download folder.</summary>
    Public Shared Function IsDownloadFolder(Folder As String) As Boolean
        Try
            Return Not String.IsNullOrWhiteSpace(Folder) AndAlso File.Exists(NoteOf(Folder))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>What the note says; a folder without a readable note gives the plain facts.</summary>
    Public Shared Function Read(Folder As String) As Facts
        Try
            Dim Note As New FileInfo(NoteOf(Folder))
            If Not Note.Exists Then Return New Facts
            Dim Stamp As Long = Note.LastWriteTimeUtc.Ticks Xor Note.Length
            Dim Key As String = Note.FullName
            SyncLock Kept
                Dim Found As KeyValuePair(Of Long, Facts) = Nothing
                If Kept.TryGetValue(Key, Found) AndAlso Found.Key = Stamp Then Return Found.Value.Copy()
            End SyncLock
            Dim Ini As New IniFile(Note.FullName)
            Dim Made As New Facts With {
                .Name = Ini.ValueOr(Section, "Name", ""),
                .Recipe = Ini.ValueOr(Section, "Recipe", ""),
                .Shortcut = Ini.ValueOr(Section, "Shortcut", ""),
                .FilesAtOnce = Number(Ini.ValueOr(Section, "FilesAtOnce", "3"), 3),
                .Complete = Ini.ValueOr(Section, "Complete", "0") = "1",
                .Paused = Ini.ValueOr(Section, "Paused", "0") = "1",
                .SharingDone = Ini.ValueOr(Section, "SharingDone", "0") = "1",
                .SentBytes = Number(Ini.ValueOr(Section, "SentBytes", "0"), 0L),
                .FinishedTicks = Number(Ini.ValueOr(Section, "FinishedTicks", "0"), 0L)}
            If Ini.ReadFailed Then Return Made
            SyncLock Kept
                If Kept.Count > 256 Then Kept.Clear()
                Kept(Key) = New KeyValuePair(Of Long, Facts)(Stamp, Made)
            End SyncLock
            Return Made.Copy()
        Catch ex As Exception
            Return New Facts
        End Try
    End Function

    ''' <summary>Writes the note, making the folder a download folder; False when it could not.</summary>
    Public Shared Function Write(Folder As String, Wanted As Facts) As Boolean
        Return Change(Folder, Sub(Ini)
                                  Ini(Section, "Name") = Wanted.Name
                                  Ini(Section, "Recipe") = Wanted.Recipe
                                  Ini(Section, "Shortcut") = Wanted.Shortcut
                                  Ini(Section, "FilesAtOnce") = Wanted.FilesAtOnce.ToString(Globalization.CultureInfo.InvariantCulture)
                                  Ini(Section, "Complete") = If(Wanted.Complete, "1", "0")
                                  Ini(Section, "Paused") = If(Wanted.Paused, "1", "0")
                                  Ini(Section, "SharingDone") = If(Wanted.SharingDone, "1", "0")
                                  Ini(Section, "SentBytes") = Wanted.SentBytes.ToString(Globalization.CultureInfo.InvariantCulture)
                                  Ini(Section, "FinishedTicks") = Wanted.FinishedTicks.ToString(Globalization.CultureInfo.InvariantCulture)
                              End Sub)
    End Function

    ' Reads the note, lets the change be made, and writes it back hidden.
    Private Shared Function Change(Folder As String, Making As Action(Of IniFile)) As Boolean
        Try
            Dim Note As String = NoteOf(Folder)
            Dim Ini As New IniFile(Note)
            ' A note that could not be read is not written over, so what it holds is not lost.
            If Ini.ReadFailed Then Return False
            Making(Ini)
            If File.Exists(Note) Then File.SetAttributes(Note, File.GetAttributes(Note) And Not FileAttributes.Hidden)
            If Not Ini.Save(True) Then Return False
            File.SetAttributes(Note, File.GetAttributes(Note) Or FileAttributes.Hidden)
            Forget(Folder)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Drops what was kept of the folder's note, so it is read again.</summary>
    Public Shared Sub Forget(Folder As String)
        Try
            SyncLock Kept
                Kept.Remove(Path.GetFullPath(NoteOf(Folder)))
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function IsComplete(Folder As String) As Boolean
        Return IsDownloadFolder(Folder) AndAlso Read(Folder).Complete
    End Function

    ''' <summary>The full path of the folder's .torrent, or "" when there is none.</summary>
    Public Shared Function RecipeOf(Folder As String) As String
        Try
            If Not IsDownloadFolder(Folder) Then Return ""
            Dim Named As String = Read(Folder).Recipe
            If Named = "" Then Return ""
            Dim Full As String = Path.Combine(Folder, Named)
            Return If(File.Exists(Full), Full, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Where the engine's fast-resume data of the folder is kept.</summary>
    Public Shared Function ResumeFileOf(Folder As String) As String
        Return Path.Combine(Folder, ResumeName)
    End Function

    ''' <summary>The files left out, by their place in the torrent.</summary>
    Public Shared Function ReadSkipped(Folder As String) As HashSet(Of Integer)
        Dim Found As New HashSet(Of Integer)
        Try
            If Not IsDownloadFolder(Folder) Then Return Found
            For Each Part As String In New IniFile(NoteOf(Folder)).ValueOr(SkippedSection, "Files", "").Split(","c)
                Dim Index As Integer
                If Integer.TryParse(Part.Trim(), Index) AndAlso Index >= 0 Then Found.Add(Index)
            Next
        Catch ex As Exception
        End Try
        Return Found
    End Function

    Public Shared Function WriteSkipped(Folder As String, Skipped As IEnumerable(Of Integer)) As Boolean
        Dim Text As String = String.Join(",", Skipped.Distinct().OrderBy(Function(I) I))
        Return Change(Folder, Sub(Ini) Ini(SkippedSection, "Files") = Text)
    End Function

    ''' <summary>The names files were given in the folder, by their place in the torrent: relative
    ''' to the folder, or full when they were moved out of it.</summary>
    Public Shared Function ReadNames(Folder As String) As Dictionary(Of Integer, String)
        Dim Found As New Dictionary(Of Integer, String)
        Try
            If Not IsDownloadFolder(Folder) Then Return Found
            Dim Ini As New IniFile(NoteOf(Folder))
            For Each Key As String In Ini.Keys(NamesSection)
                Dim Index As Integer
                Dim Given As String = Ini.ValueOr(NamesSection, Key, "")
                If Integer.TryParse(Key, Index) AndAlso Given <> "" Then Found(Index) = Given
            Next
        Catch ex As Exception
        End Try
        Return Found
    End Function

    Public Shared Function WriteNames(Folder As String, Names As IDictionary(Of Integer, String)) As Boolean
        Return Change(Folder, Sub(Ini)
                                  Ini.RemoveSection(NamesSection)
                                  For Each Pair As KeyValuePair(Of Integer, String) In Names
                                      Ini(NamesSection, Pair.Key.ToString(Globalization.CultureInfo.InvariantCulture)) = Pair.Value
                                  Next
                              End Sub)
    End Function

    ''' <summary>Where a file of the torrent lives: under the name it was given, or where the
    ''' torrent puts it in the folder.</summary>
    Public Shared Function PlaceOf(Folder As String, TorrentPath As String, Index As Integer, Names As IDictionary(Of Integer, String)) As String
        Dim Given As String = Nothing
        If Names IsNot Nothing AndAlso Names.TryGetValue(Index, Given) AndAlso Given <> "" Then
            Return If(Path.IsPathRooted(Given), Given, Path.Combine(Folder, Given))
        End If
        Return Path.Combine(Folder, TorrentPath.Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    ''' <summary>The download folder the path lies in, or "" when it lies in none.</summary>
    Public Shared Function HolderOf(FullPath As String) As String
        Try
            Dim Here As String = Path.GetDirectoryName(Path.GetFullPath(FullPath))
            Do Until String.IsNullOrEmpty(Here)
                If IsDownloadFolder(Here) Then Return Here
                Here = Path.GetDirectoryName(Here)
            Loop
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>The download folder a path stands for: the folder itself, or the folder whose .torrent
    ''' or magnet link it is; "" otherwise.</summary>
    Public Shared Function FolderOf(Source As String) As String
        Try
            If String.IsNullOrWhiteSpace(Source) Then Return ""
            Dim Full As String = Path.GetFullPath(Source).TrimEnd(Path.DirectorySeparatorChar)
            If Directory.Exists(Full) Then Return If(IsDownloadFolder(Full), Full, "")
            Dim Parent As String = Path.GetDirectoryName(Full)
            If String.IsNullOrEmpty(Parent) OrElse Not IsDownloadFolder(Parent) Then Return ""
            Dim Known As Facts = Read(Parent)
            Dim Name As String = Path.GetFileName(Full)
            If Name.Equals(Known.Recipe, StringComparison.OrdinalIgnoreCase) OrElse
                    (Known.Shortcut <> "" AndAlso Name.Equals(Known.Shortcut, StringComparison.OrdinalIgnoreCase)) Then Return Parent
        Catch ex As Exception
        End Try
        Return ""
    End Function

#End Region

#Region "Names"

    Public Shared Function IsPartialName(FullPath As String) As Boolean
        Return FullPath IsNot Nothing AndAlso FullPath.EndsWith(PartialSuffix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The name a file still arriving will have once it is whole.</summary>
    Public Shared Function FinishedName(FullPath As String) As String
        Return If(IsPartialName(FullPath), FullPath.Substring(0, FullPath.Length - PartialSuffix.Length), FullPath)
    End Function

    ''' <summary>A name that can stand for a file or folder: no characters a name cannot hold, no
    ''' dots or spaces at its end.</summary>
    Public Shared Function SafeName(Name As String) As String
        Dim Made As String = String.Concat(If(Name, "").Select(Function(C) If(Path.GetInvalidFileNameChars().Contains(C) OrElse C = "\"c OrElse C = ":"c, "_"c, C)))
        Made = Made.Trim().TrimEnd("."c, " "c)
        Return If(Made = "", "Download", Made)
    End Function

    ''' <summary>A folder beside the others in Folder, called after the torrent, not yet taken:
    ''' "Name", then "Name (2)" and on.</summary>
    Public Shared Function FreeFolder(Folder As String, Name As String) As String
        Dim Stem As String = SafeName(Name)
        Dim Made As String = Path.Combine(Folder, Stem)
        Dim Number As Integer = 2
        Do While Directory.Exists(Made) OrElse File.Exists(Made)
            Made = Path.Combine(Folder, Stem & " (" & Number.ToString() & ")")
            Number += 1
        Loop
        Return Made
    End Function

#End Region

#Region "Torrent files and magnet links"

    Public Shared Function IsTorrentFile(FullPath As String) As Boolean
        Try
            Return Not String.IsNullOrWhiteSpace(FullPath) AndAlso
                String.Equals(Path.GetExtension(FullPath), ".torrent", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(FullPath)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The torrent a .torrent file holds, or Nothing when it cannot be read.</summary>
    Public Shared Function TorrentFile(FullPath As String) As Torrent
        Return Torrenting.Recipe(FullPath)
    End Function

    ''' <summary>The magnet link a file holds - an internet shortcut (.url) to it, or a .magnet file
    ''' whose first line it is - or "" when it holds none.</summary>
    Public Shared Function MagnetOf(FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            Dim Kind As String = Path.GetExtension(FullPath).ToLowerInvariant()
            If Kind <> ".url" AndAlso Kind <> ".magnet" Then Return ""
            Dim Info As New FileInfo(FullPath)
            If Not Info.Exists OrElse Info.Length > 65536 Then Return ""
            Dim Found As String = ""
            Dim InShortcut As Boolean = False
            For Each Line As String In File.ReadAllLines(FullPath)
                Dim Text As String = Line.Trim()
                If Kind = ".magnet" Then
                    If Text = "" Then Continue For
                    Found = Text
                    Exit For
                End If
                If Text.StartsWith("[") Then
                    InShortcut = Text.Equals("[" & UrlFile.Section & "]", StringComparison.OrdinalIgnoreCase)
                ElseIf InShortcut AndAlso Text.StartsWith("URL=", StringComparison.OrdinalIgnoreCase) Then
                    Found = Text.Substring(4).Trim()
                    Exit For
                End If
            Next
            If Not Found.StartsWith("magnet:?", StringComparison.OrdinalIgnoreCase) Then Return ""
            ' Only a link that names its torrent counts.
            MagnetLink.Parse(Found)
            Return Found
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Keeps a magnet link as a small shortcut, named after what it links to, in Folder
    ''' (the Downloads folder when ""); gives its path, or "" when it could not be written.</summary>
    Public Shared Function SaveMagnet(Address As String, Folder As String) As String
        Try
            Dim Link As MagnetLink = MagnetLink.Parse(Address)
            Dim Into As String = If(String.IsNullOrWhiteSpace(Folder), KnownFolders.Downloads(), Folder)
            If String.IsNullOrWhiteSpace(Into) Then Return ""
            Directory.CreateDirectory(Into)
            Dim Stem As String = SafeName(If(String.IsNullOrWhiteSpace(Link.Name), Link.InfoHashes.V1OrV2.ToHex(), Link.Name))
            Dim Made As String = Path.Combine(Into, Stem & ".url")
            Dim Number As Integer = 2
            Do While File.Exists(Made)
                Made = Path.Combine(Into, Stem & " (" & Number.ToString() & ").url")
                Number += 1
            Loop
            File.WriteAllText(Made, "[" & UrlFile.Section & "]" & vbCrLf & "URL=" & Address & vbCrLf)
            Return Made
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

    Private Shared Function Number(Text As String, Otherwise As Integer) As Integer
        Dim Found As Integer
        Return If(Integer.TryParse(Text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Found), Found, Otherwise)
    End Function

    Private Shared Function Number(Text As String, Otherwise As Long) As Long
        Dim Found As Long
        Return If(Long.TryParse(Text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Found), Found, Otherwise)
    End Function

End Class
