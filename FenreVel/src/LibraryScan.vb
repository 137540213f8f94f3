Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Keeps the library database in step with one root folder. A full scan and an update in place
''' share one gate per root, and each artist is written in a transaction of its own.
''' </summary>
Public Class LibraryScan

    'The pseudo-album that tracks lying loose in an artist folder are gathered into.
    Const LooseTitle As String = "(Loose Tracks)"

    'The gate of each library folder, for this process; Gate answers.
    Private Shared ReadOnly Gates As New ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    'A folder name gives the year on a "(2021) " start; a file name gives a track its number.
    Private Shared ReadOnly Dated As New Regex("^\((\d{4})\)\s*", RegexOptions.Compiled)
    ''' <summary>
    ''' For example "07 - Song.mp3" gives 7 and "[12]_x.flac" gives 12. "2021-x.mp3" gives nothing,
    ''' since at most three digits may come before the separator.
    ''' </summary>
    Private Shared ReadOnly Leading As New Regex("^\[?(\d{1,3})\]?[\s.\-_]", RegexOptions.Compiled)

    'Building the library up, new, in the temporary sister file, and
    'setting that in for the library only once, whole.
    Public Shared Function Run(ByVal Root As String, Optional ByVal Progress As Action(Of String) = Nothing, Optional ByVal Cancel As CancellationToken = Nothing) As Report
        Return Scan(Root, Progress, Cancel, False)
    End Function

    'Bringing the library file up to date with the folder inside it, in place,
    'once there is a scanned library file to keep.
    Public Shared Function Sync(ByVal Root As String, Optional ByVal Progress As Action(Of String) = Nothing, Optional ByVal Cancel As CancellationToken = Nothing) As Report
        Return Scan(Root, Progress, Cancel, True)
    End Function

    'The root's scan gate, kept for this process.
    Friend Shared Function Gate(ByVal Root As String) As Object
        ' Gives one lock object per root. Case and a trailing separator are ignored, so
        ' "D:\Music\" and "d:\music" share a gate. A null root maps to "" and still gets a gate.
        Return Gates.GetOrAdd(If(Root, "").TrimEnd(Path.DirectorySeparatorChar), Function(K) New Object())
    End Function

    Private Shared Function Scan(ByVal Root As String, ByVal Progress As Action(Of String), ByVal Cancel As CancellationToken, ByVal InPlace As Boolean) As Report
        Dim Told As New Report()
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Dim Book As String = MusicLibrary.At(Root)
        ' In place, Part is the live library file itself, so every write below lands in it
        ' directly.
        Dim Part As String = If(InPlace, Book, Book & ".part")
        Dim Gated As Boolean = False

        'One scan of a folder at a time: an update in place is given up when
        'another scan holds the gate; a full scan waits for its turn.
        If InPlace Then
            ' Monitor.Enter is reentrant on the same thread, so a caller already holding this gate
            ' gets straight through.
            Gated = Monitor.TryEnter(Gate(Root))
            If Not Gated Then
                Told.Trouble = "Already being brought up to date."
                Return Told
            End If
        Else
            Monitor.Enter(Gate(Root))
            Gated = True
        End If

        Try
            ' This check sits inside Try, after the gate is taken, so Finally always releases the
            ' gate.
            If String.IsNullOrWhiteSpace(Root) OrElse Not Directory.Exists(Root) Then
                Told.Trouble = "No such folder."
                Return Told
            End If

            If InPlace Then
                If Not File.Exists(Book) Then
                    Told.Trouble = "Not scanned yet."
                    Return Told
                End If
                If Not Fits(Book) Then
                    Told.Trouble = "Scanned in another shape: scan it again."
                    Return Told
                End If
            Else
                'A leftover partial from before, if the process was killed mid-run, is thrown away.
                If File.Exists(Part) Then File.Delete(Part)
            End If

            'Working on a copy of the library already scanned, when there is one that fits;
            'otherwise building up in the temporary file, from nothing.
            If Not InPlace AndAlso File.Exists(Book) AndAlso Fits(Book) Then File.Copy(Book, Part, True)

            Using [Lib] As New MusicLibrary(Part, True)
                If InPlace AndAlso Not Mine([Lib], Root) Then
                    Told.Trouble = "Scanned from somewhere else."
                    Return Told
                End If
                Walk([Lib], Root, Told, Progress, Cancel)

                ' A full run stops here with its partial file deleted in Finally. An update in
                ' place keeps the artists already committed.
                If Cancel.IsCancellationRequested Then
                    Told.Trouble = "Canceled."
                    Return Told
                End If

                ' Mine and Fits read these settings on later runs, so they are written only after
                ' a whole walk.
                [Lib].SetSetting("Root", Root)
                [Lib].SetSetting("ScannedAt", DateTime.UtcNow.ToString("o"))
                [Lib].SetSetting("SchemaVersion", 1.ToString())

                ' Compacts the new file before it replaces the library. An update in place skips
                ' this.
                If Not InPlace Then [Lib].Run("VACUUM")

                Told.Artists = CInt([Lib].Count("Artists"))
                Told.Albums = CInt([Lib].Count("Albums"))
                Told.Tracks = CInt([Lib].Count("Tracks"))
            End Using

            If InPlace Then
                'The library brought up to date where it sits; nothing to move.
                Told.Published = True
            Else
                'Putting the new library file in place, tried again while another holds it open.
                For Attempt As Integer = 1 To 5
                    Try
                        If File.Exists(Book) Then File.Delete(Book)
                        File.Move(Part, Book)
                        Told.Published = True
                        Exit For
                    Catch Ex As IOException
                        Thread.Sleep(500)
                    End Try
                Next
                If Not Told.Published Then Told.Trouble = "The library file is in use."
            End If

        Catch Ex As Exception
            Told.Trouble = Ex.Message
        Finally
            ' Only a full run may delete Part. In place, Part is the library itself.
            If Not InPlace AndAlso Not Told.Published Then
                Try
                    ' When only the move failed, the finished file is kept. The next full run
                    ' deletes it before building.
                    If Told.Trouble <> "The library file is in use." AndAlso File.Exists(Part) Then File.Delete(Part)
                Catch Ex As Exception
                End Try
            End If
            If Gated Then Monitor.Exit(Gate(Root))
            Told.Seconds = Clock.Elapsed.TotalSeconds
        End Try

        Return Told
    End Function

    'The library file is brought up to date in place only when it was scanned from this root.
    Private Shared Function Mine(ByVal Book As MusicLibrary, ByVal Root As String) As Boolean
        Dim Made As String = Book.Setting("Root")
        ' A library with no recorded root is never taken as this root's. The comparison ignores
        ' case and a trailing separator.
        Return Made <> "" AndAlso String.Equals(Made.TrimEnd(Path.DirectorySeparatorChar), Root.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
    End Function

    'Bringing the library up to date with the few paths that have been touched inside it,
    'without scanning the whole folder. The artist folders are the units here; each touched
    'path is taken back to its artist folder, and that artist is read again.
    Public Shared Function Refresh(ByVal Root As String, ByVal Touched As IEnumerable(Of String)) As Report
        Dim Told As New Report()
        Dim Clock As Stopwatch = Stopwatch.StartNew()

        Try
            ' With nothing to do, the report comes back unpublished and with no Trouble text.
            If String.IsNullOrWhiteSpace(Root) OrElse Touched Is Nothing Then Return Told
            Dim Base As String = Root.TrimEnd(Path.DirectorySeparatorChar)

            'Each touched artist, once.
            Dim Artists As New List(Of String)()
            For Each T As String In Touched
                Dim One As String = ArtistFolderOf(Base, T)
                If One <> "" AndAlso Not Artists.Contains(One, StringComparer.OrdinalIgnoreCase) Then
                    Artists.Add(One)
                End If
            Next
            If Artists.Count = 0 Then Return Told

            'One at a time with the root's whole scan or another refresh.
            SyncLock Gate(Root)
                Dim Book As String = MusicLibrary.At(Root)
                ' A library that is missing, of another schema or from another root is left alone,
                ' again with no Trouble text.
                If Not File.Exists(Book) OrElse Not Fits(Book) Then Return Told

                Using [Lib] As New MusicLibrary(Book, True)
                    If Not Mine([Lib], Root) Then Return Told

                    For Each One As String In Artists
                        Try
                            'The artist folder as it is spelled on disk, whatever case the touched path gave it.
                            'An artist whose folder is gone has its albums dropped.
                            Dim Named As String = Spelled(Base, One)
                            Using Deal As SqliteTransaction = [Lib].Connection.BeginTransaction()
                                ' This set is Ordinal, unlike the one in Walk. The albums found
                                ' must be spelled as stored, which is why the artist folder's disk
                                ' spelling from Spelled is used.
                                Dim Counted As New HashSet(Of String)(StringComparer.Ordinal)
                                If Directory.Exists(Named) AndAlso Not MusicLibrary.Overlooked(Named) Then
                                    ReadArtist([Lib], Named, Counted, Told, Nothing)
                                End If
                                ' Runs even when the folder is gone. Counted is then empty, so
                                ' every album under it is dropped.
                                DropUnseen([Lib], Named, Counted, Told)
                                Deal.Commit()
                            End Using
                        Catch Ex As Exception
                            'An artist that fails is noted; the others are still read.
                            Told.Trouble = Ex.Message
                        End Try
                    Next

                    'Artists left with no albums are dropped.
                    [Lib].Run("DELETE FROM Artists WHERE Id NOT IN (SELECT DISTINCT ArtistId FROM Albums)")
                    [Lib].SetSetting("ScannedAt", DateTime.UtcNow.ToString("o"))
                End Using
            End SyncLock

            ' Set even when some artists failed; Trouble then holds the last failure.
            Told.Published = True
        Catch Ex As Exception
            Told.Trouble = Ex.Message
        Finally
            Told.Seconds = Clock.Elapsed.TotalSeconds
        End Try

        Return Told
    End Function

    'The artist folder a touched path lies in, or "" when the path is outside the root,
    'is one of the entries the scan passes over, or is a file lying at the top.
    Private Shared Function ArtistFolderOf(ByVal Base As String, ByVal FullPath As String) As String
        If String.IsNullOrWhiteSpace(FullPath) Then Return ""
        Dim Rest As String = FullPath.TrimEnd(Path.DirectorySeparatorChar)
        If Not Rest.StartsWith(Base & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If
        'The first piece after the root is the artist folder.
        Dim Remainder As String = Rest.Substring(Base.Length + 1)
        Dim Split As Integer = Remainder.IndexOf(Path.DirectorySeparatorChar)
        ' Split < 0 means the entry lies directly under the root. These names are never artist
        ' folders.
        If Split < 0 AndAlso (Remainder.StartsWith("Norbenia Library", StringComparison.OrdinalIgnoreCase) OrElse
                              Remainder.StartsWith(".") OrElse Remainder.StartsWith("$") OrElse
                              Remainder.Equals("desktop.ini", StringComparison.OrdinalIgnoreCase) OrElse
                              Remainder.Equals("Thumbs.db", StringComparison.OrdinalIgnoreCase)) Then
            Return ""
        End If
        ' A top-level entry that no longer exists passes this check. It is taken as an artist
        ' folder, so its albums are dropped.
        If Split < 0 AndAlso File.Exists(Rest) Then Return ""
        ' For example "D:\Music\Ana\Live\01.mp3" gives "D:\Music\Ana".
        Return Base & Path.DirectorySeparatorChar & If(Split < 0, Remainder, Remainder.Substring(0, Split))
    End Function

    'The folder under the root with the same name in its case on disk; the name as given otherwise.
    Private Shared Function Spelled(ByVal Base As String, ByVal Named As String) As String
        Try
            If Directory.Exists(Named) Then
                Dim Leaf As String = Path.GetFileName(Named)
                ' Returns the first folder whose name matches ignoring case. The name given is
                ' used only when none matches.
                For Each Folder As String In Directory.EnumerateDirectories(Base)
                    If String.Equals(Path.GetFileName(Folder), Leaf, StringComparison.OrdinalIgnoreCase) Then
                        Return Folder
                    End If
                Next
            End If
        Catch Ex As Exception
        End Try
        Return Named
    End Function

    Private Shared Sub DropUnseen(ByVal Book As MusicLibrary, ByVal ArtistFolder As String, ByVal Seen As HashSet(Of String), ByVal Told As Report)
        ' LIKE wildcards and the escape character itself are escaped. "D:\M\A_B" becomes
        ' "D:\\M\\A\_B", and the added "\\%" matches only paths below that folder.
        Dim Escaped As String = ArtistFolder.Replace("\", "\\").Replace("%", "\%").Replace("_", "\_")
        For Each Pair As KeyValuePair(Of Long, String) In Pairs(Book,
             "SELECT Id, Folder FROM Albums WHERE Folder = @0 COLLATE NOCASE OR Folder LIKE @1 ESCAPE '\'",
             ArtistFolder, Escaped & "\\%")
            If Not Seen.Contains(Pair.Value) Then
                DropAlbum(Book, Pair.Key)
                Told.Removed += 1
            End If
        Next
        ' The artist row goes only once no album points to it.
        Book.Run("DELETE FROM Artists WHERE Folder = @0 COLLATE NOCASE AND Id NOT IN (SELECT DISTINCT ArtistId FROM Albums)", ArtistFolder)
    End Sub

    Private Shared Function Pairs(ByVal Book As MusicLibrary, ByVal Sql As String, ByVal ParamArray Args As Object()) As List(Of KeyValuePair(Of Long, String))
        Dim Rows As New List(Of KeyValuePair(Of Long, String))()
        Using Cmd As SqliteCommand = Book.Made(Sql, Args), Rd As SqliteDataReader = Cmd.ExecuteReader()
            While Rd.Read()
                Rows.Add(New KeyValuePair(Of Long, String)(Rd.GetInt64(0), Rd.GetString(1)))
            End While
        End Using
        Return Rows
    End Function

    'A library file fits only when it names this schema version.
    Private Shared Function Fits(ByVal DbPath As String) As Boolean
        Try
            Using [Lib] As New MusicLibrary(DbPath, False)
                Return [Lib].Setting("SchemaVersion") = 1.ToString()
            End Using
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub Walk(ByVal Book As MusicLibrary, ByVal Root As String, ByVal Told As Report, ByVal Progress As Action(Of String), ByVal Cancel As CancellationToken)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        'Each artist is read in a transaction of its own.
        For Each Artist As String In Directory.EnumerateDirectories(Root).OrderBy(Function(F) F, StringComparer.CurrentCultureIgnoreCase)
            ' Cancellation is checked between artists, so a started artist always finishes and
            ' commits.
            If Cancel.IsCancellationRequested Then Exit For
            If MusicLibrary.Overlooked(Artist) Then Continue For
            Using Deal As SqliteTransaction = Book.Connection.BeginTransaction()
                ReadArtist(Book, Artist, Seen, Told, Progress)
                Deal.Commit()
            End Using
        Next

        ' A partial walk must not reach the drop pass, or every album not yet reached would be
        ' removed.
        If Cancel.IsCancellationRequested Then Return

        Using Deal As SqliteTransaction = Book.Connection.BeginTransaction()
            ' An empty Seen yields NOT IN (''), which keeps the SQL valid and drops every album.
            For Each Fallen As Long In Rows(Book, "SELECT Id FROM Albums WHERE Folder NOT IN (" & Quoted(Seen) & ")")
                DropAlbum(Book, Fallen)
                Told.Removed += 1
            Next
            ' Each artist left with no albums counts toward Removed.
            For Each Gone As Long In Rows(Book, "SELECT Id FROM Artists WHERE Id NOT IN (SELECT DISTINCT ArtistId FROM Albums)")
                Book.Run("DELETE FROM Artists WHERE Id = @0", Gone)
                Told.Removed += 1
            Next
            Deal.Commit()
        End Using
    End Sub

    'One artist, his own albums and his own loose tunes both, the loose ones gathered to a pseudo album.
    Private Shared Sub ReadArtist(ByVal Book As MusicLibrary, ByVal ArtistFolder As String, ByVal Seen As HashSet(Of String), ByVal Told As Report, ByVal Progress As Action(Of String))
        Dim Named As String = Path.GetFileName(ArtistFolder)

        Dim Albums As New List(Of String)()
        ' An artist folder that cannot be listed yields no albums, but its loose tracks are still
        ' checked.
        Try
            For Each F As String In Directory.EnumerateDirectories(ArtistFolder)
                If MusicLibrary.Overlooked(F) Then Continue For
                If AlbumArt.HoldsMusic(F) Then Albums.Add(F)
            Next
        Catch Ex As Exception
        End Try
        Dim Loose As Boolean = AlbumArt.HoldsMusic(ArtistFolder)
        ' An artist with no music gets no row. A full scan then drops its old albums, because they
        ' are not in Seen.
        If Albums.Count = 0 AndAlso Not Loose Then Exit Sub

        If Progress IsNot Nothing Then Progress(Named)

        ' The artist row must exist first, since every album row needs its Id.
        Dim ArtistId As Long = Artist(Book, Named, ArtistFolder)

        Seen.Add(ArtistFolder)
        For Each Folder As String In Albums.OrderBy(Function(F) F, StringComparer.CurrentCultureIgnoreCase)
            Seen.Add(Folder)
            ReadAlbum(Book, ArtistId, Folder, Told)
        Next

        If Loose Then
            Seen.Add(ArtistFolder)
            ReadAlbum(Book, ArtistId, ArtistFolder, Told, LooseTitle)
        End If
    End Sub

    Private Shared Function Quoted(ByVal Paths As IEnumerable(Of String)) As String
        ' Paths are inlined as literals with single quotes doubled, so a name like "Guns 'n'
        ' Roses" stays one literal.
        Dim Literals As List(Of String) = Paths.Select(Function(P) "'" & P.Replace("'", "''") & "'").ToList()
        If Literals.Count = 0 Then Return "''"
        Return String.Join(",", Literals)
    End Function

    Private Shared Function Rows(ByVal Book As MusicLibrary, ByVal Sql As String) As List(Of Long)
        Dim Numbers As New List(Of Long)()
        Using Cmd As SqliteCommand = Book.Made(Sql), Rd As SqliteDataReader = Cmd.ExecuteReader()
            While Rd.Read()
                Numbers.Add(Rd.GetInt64(0))
            End While
        End Using
        Return Numbers
    End Function

    Private Shared Function Artist(ByVal Book As MusicLibrary, ByVal Name As String, ByVal Folder As String) As Long
        Dim Art As String = Path.GetFileName(AlbumArt.Named(Folder))
        Book.Run("INSERT INTO Artists (Name, Folder, Cover) VALUES (@0, @1, @2) " &
                 "ON CONFLICT (Folder) DO UPDATE SET Name = excluded.Name, Cover = excluded.Cover",
                 Name, Folder, If(Art, ""))
        ' The Id is looked up by folder because the insert may have turned into an update.
        Return CLng(Book.Scalar("SELECT Id FROM Artists WHERE Folder = @0", Folder))
    End Function

    'TitleOverride, when given, overrides the year and title a folder's name would have given.
    Private Shared Sub ReadAlbum(ByVal Book As MusicLibrary, ByVal ArtistId As Long, ByVal Folder As String, ByVal Told As Report, Optional ByVal TitleOverride As String = "")
        Dim Files As List(Of FileInfo) = Music(Folder)
        Dim Stamp As String = Stamped(Folder, Files)

        Dim Kept As Object = Book.Scalar("SELECT Stamp FROM Albums WHERE Folder = @0", Folder)
        ' A null or DBNull stamp means the album is new. An equal stamp skips reading tags
        ' altogether.
        If Kept IsNot Nothing AndAlso Kept IsNot DBNull.Value AndAlso CStr(Kept) = Stamp Then
            Told.AlbumsSkipped += 1
            Exit Sub
        End If

        Dim Named As String = Path.GetFileName(Folder)
        Dim Year As Integer = 0
        Dim Title As String = TitleOverride
        If Title = "" Then
            Dim Mark As Match = Dated.Match(Named)
            If Mark.Success Then
                ' For example "(2021) Blue" gives Year 2021 and Title "Blue". Without the mark,
                ' Year stays 0 and the whole name is the title.
                Year = Integer.Parse(Mark.Groups(1).Value)
                Title = Named.Substring(Mark.Length).Trim()
            Else
                Title = Named
            End If
        End If
        Dim Cover As String = Path.GetFileName(AlbumArt.Named(Folder))

        Book.Run("INSERT INTO Albums (ArtistId, Title, Year, Folder, Cover, Stamp) " &
                 "VALUES (@0, @1, @2, @3, @4, @5) " &
                 "ON CONFLICT (Folder) DO UPDATE SET ArtistId = excluded.ArtistId, Title = excluded.Title, " &
                 "Year = excluded.Year, Cover = excluded.Cover, Stamp = excluded.Stamp",
                 ArtistId, Title, Year, Folder, If(Cover, ""), Stamp)
        Dim AlbumId As Long = CLng(Book.Scalar("SELECT Id FROM Albums WHERE Folder = @0", Folder))

        ' A changed album is read whole, so no stale track rows survive.
        DropTracks(Book, AlbumId)

        Dim ArtistName As String = CStr(Book.Scalar("SELECT Name FROM Artists WHERE Id = @0", ArtistId))
        For Each Track As FileInfo In Files
            ReadTrack(Book, ArtistId, ArtistName, AlbumId, Title, Track)
        Next

        Told.AlbumsRead += 1
    End Sub

    Private Shared Function Music(ByVal Folder As String) As List(Of FileInfo)
        Try
            Return New DirectoryInfo(Folder).EnumerateFiles().
                   Where(Function(F) Playback.IsSound(F.FullName)).
                   OrderBy(Function(F) F.Name, StringComparer.CurrentCultureIgnoreCase).ToList()
        Catch Ex As Exception
            ' An unreadable folder counts as having no music. Its stamp then shows 0 files.
            Return New List(Of FileInfo)()
        End Try
    End Function

    'The mark an album is kept under, read again only when it changes:
    'the folder's date, the count of files, the newest file date and the total size.
    Private Shared Function Stamped(ByVal Folder As String, ByVal Files As List(Of FileInfo)) As String
        Dim Newest As Long = 0
        Dim Weight As Long = 0
        For Each One As FileInfo In Files
            Newest = Math.Max(Newest, One.LastWriteTimeUtc.Ticks)
            Weight += One.Length
        Next
        Dim Whole As Long = 0
        Try
            Whole = Directory.GetLastWriteTimeUtc(Folder).Ticks
        Catch Ex As Exception
        End Try
        ' For example a folder date W, 12 files, newest date N and 104857600 bytes give
        ' "W|12|N|104857600". Any change in one part forces a re-read. An unreadable folder date
        ' counts as 0.
        Return Whole & "|" & Files.Count & "|" & Newest & "|" & Weight
    End Function

    Private Shared Sub DropTracks(ByVal Book As MusicLibrary, ByVal AlbumId As Long)
        ' AlbumId is a Long, so concatenating it cannot break the SQL.
        For Each Gone As Long In Rows(Book, "SELECT Id FROM Tracks WHERE AlbumId = " & AlbumId)
            ' Word rows share their rowid with the track's Id. They must go while the track Ids
            ' can still be listed.
            Book.Run("DELETE FROM Words WHERE rowid = @0", Gone)
        Next
        Book.Run("DELETE FROM Tracks WHERE AlbumId = @0", AlbumId)
    End Sub

    Private Shared Sub DropAlbum(ByVal Book As MusicLibrary, ByVal AlbumId As Long)
        DropTracks(Book, AlbumId)
        Book.Run("DELETE FROM Albums WHERE Id = @0", AlbumId)
    End Sub

    Private Shared Sub ReadTrack(ByVal Book As MusicLibrary, ByVal ArtistId As Long, ByVal ArtistName As String, ByVal AlbumId As Long, ByVal AlbumTitle As String, ByVal Track As FileInfo)
        Dim Title As String = ""
        Dim Number As Integer = 0
        Dim Disc As Integer = 0
        Dim Genre As String = ""
        Dim Seconds As Double = 0
        Dim Bitrate As Integer = 0
        ' For example ".flac" gives "FLAC".
        Dim Codec As String = Track.Extension.TrimStart("."c).ToUpperInvariant()
        Dim HasCover As Boolean = False
        Dim Composer As String = ""
        Dim Performer As String = ""

        ' A tag failure keeps whatever was read before it and leaves the rest at defaults. The
        ' track is still stored.
        Try
            Using Mine As TagLib.File = TagLib.File.Create(Track.FullName)
                Title = If(Mine.Tag.Title, "").Trim()
                Number = CInt(Mine.Tag.Track)
                Disc = CInt(Mine.Tag.Disc)
                Genre = If(Mine.Tag.FirstGenre, "").Trim()
                Composer = If(Mine.Tag.FirstComposer, "").Trim()
                ' Falls back to the album artist when the file names no performer.
                Performer = If(Mine.Tag.FirstPerformer, If(Mine.Tag.FirstAlbumArtist, "")).Trim()
                HasCover = (Mine.Tag.Pictures IsNot Nothing AndAlso Mine.Tag.Pictures.Length > 0)
                If Mine.Properties IsNot Nothing Then
                    Seconds = Mine.Properties.Duration.TotalSeconds
                    Bitrate = Mine.Properties.AudioBitrate
                End If
            End Using
        Catch Ex As Exception
        End Try

        If Title = "" Then Title = PlaylistBox.Tidied(Track.FullName)
        If Number = 0 Then Number = Numbered(Track.Name)

        Book.Run("INSERT INTO Tracks (AlbumId, ArtistId, Path, Title, Number, Disc, Genre, Seconds, Bitrate, Codec, Size, Modified, HasCover, Composer, Performer) " &
                 "VALUES (@0, @1, @2, @3, @4, @5, @6, @7, @8, @9, @10, @11, @12, @13, @14)",
                 AlbumId, ArtistId, Track.FullName, Title, Number, Disc, Genre, Seconds, Bitrate, Codec,
                 Track.Length, Track.LastWriteTimeUtc.Ticks, If(HasCover, 1, 0), Composer, Performer)

        ' Read straight after a plain INSERT on the same connection, so it is this track's Id.
        Dim TrackId As Long = CLng(Book.Scalar("SELECT last_insert_rowid()"))

        Book.Run("INSERT INTO Words (rowid, Title, Album, Artist, Genre) VALUES (@0, @1, @2, @3, @4)",
                 TrackId, Title, AlbumTitle, ArtistName, Genre)
    End Sub

    Private Shared Function Numbered(ByVal FileName As String) As Integer
        Dim Mark As Match = Leading.Match(FileName)
        If Not Mark.Success Then Return 0
        Dim Found As Integer = 0
        ' At most three digits always parse, so this gives 0 to 999.
        If Integer.TryParse(Mark.Groups(1).Value, Found) Then Return Found
        Return 0
    End Function

    Public Class Report
        Public Property Artists As Integer
        Public Property Albums As Integer
        Public Property Tracks As Integer
        Public Property AlbumsRead As Integer
        Public Property AlbumsSkipped As Integer
        Public Property Removed As Integer
        Public Property Seconds As Double
        Public Property Published As Boolean
        Public Property Trouble As String = ""

        'True when an album was read again or something was removed.
        Public ReadOnly Property Changed As Boolean
            Get
                ' Albums skipped as unchanged do not count as a change.
                Return AlbumsRead > 0 OrElse Removed > 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Artists & " artists, " & Albums & " albums, " & Tracks & " tracks; " &
                   AlbumsRead & " albums read, " & AlbumsSkipped & " unchanged, " & Removed & " removed; " &
                   Seconds.ToString("0.0") & " s" &
                   If(Published, "", " (not published: " & Trouble & ")")
        End Function
    End Class

End Class
