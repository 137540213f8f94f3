Imports Microsoft.Data.Sqlite

''' <summary>
''' Shared music library — a Norbenia Library.db kept at the root of a music folder, often on
''' a network share, for everyone who can reach it to browse. This reads and builds its
''' Library/Artists/Albums/Tracks/Words schema.
''' </summary>
Public NotInheritable Class MusicLibrary
    Implements IDisposable

    ''' <summary>
    ''' The catalogue file sits directly in the music root folder, so every machine that can
    ''' reach the share finds it by the same name.
    ''' </summary>
    Public Const FileName As String = "Norbenia Library.db"
    Public Const SchemaVersion As Integer = 1

    Public Shared Function At(Root As String) As String
        ' A blank root gives an empty path rather than a bare file name, and Exists relies on
        ' that to answer False.
        If String.IsNullOrWhiteSpace(Root) Then Return ""
        Return IO.Path.Combine(Root, FileName)
    End Function

    Public Shared Function Exists(Root As String) As Boolean
        Try
            Return At(Root) <> "" AndAlso IO.File.Exists(At(Root))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function Eligible(Root As String, Optional Sample As Integer = 12,
                                    Optional Needed As Integer = 3) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Root) OrElse Not IO.Directory.Exists(Root) Then Return False
            Dim Seen As Integer = 0, Kept As Integer = 0
            For Each Folder In IO.Directory.EnumerateDirectories(Root)
                If Overlooked(Folder) Then Continue For
                Seen += 1 : If IsArtist(Folder) Then Kept += 1
                ' Stops as soon as Needed artist folders are found, so a large root is not
                ' walked in full.
                If Kept >= Needed Then Return True
                ' Only folders that are not overlooked count towards Sample.
                If Seen >= Sample Then Exit For
            Next
            ' After the sample runs out, the folder still qualifies when at least two artist
            ' folders were found and they make up at least half of those seen. With 2 found
            ' out of 4 it qualifies (2*2 >= 4); with 2 found out of 5 it does not.
            Return Kept >= 2 AndAlso Kept * 2 >= Seen
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A folder counts as an artist when any subfolder that is not overlooked holds music; a
    ''' folder that cannot be listed counts as not an artist.
    ''' </summary>
    Friend Shared Function IsArtist(Folder As String) As Boolean
        Try
            For Each Subfolder In IO.Directory.EnumerateDirectories(Folder)
                If Not Overlooked(Subfolder) AndAlso AlbumArt.HoldsMusic(Subfolder) Then Return True
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    Friend Shared Function Overlooked(Folder As String) As Boolean
        ' The trailing separator is trimmed first so that a path ending in one still yields
        ' its last name; a drive root yields an empty name and is overlooked.
        Dim Name As String = IO.Path.GetFileName(Folder.TrimEnd(IO.Path.DirectorySeparatorChar))
        If Name = "" Then Return True
        If Name.StartsWith(".") OrElse Name.StartsWith("$") Then Return True
        If Name.Equals("System Volume Information", StringComparison.OrdinalIgnoreCase) Then Return True
        If Name.Equals("(Playlists)", StringComparison.OrdinalIgnoreCase) Then Return True
        Try
            ' If the attributes cannot be read, the folder is not skipped on that account.
            If (IO.File.GetAttributes(Folder) And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden Then Return True
        Catch
        End Try
        Return False
    End Function

    Public ReadOnly Property Location As String

    ''' <param name="Writable">Only the indexer opens it for writing — it creates the
    '''     tables, search index, and -- when the schema has moved on -- migrates. A reader
    '''     opens read-only, so a stale database holding off the write lock never blocks it.</param>
    Public Sub New(DbPath As String, Optional Writable As Boolean = False)
        Location = DbPath
        ' Readers try to clear a journal left by a crash before opening read-only, because a
        ' read-only open cannot roll it back itself.
        If Not Writable Then Recovered(DbPath)
        Dim Opened As New SqliteConnectionStringBuilder With {
            .DataSource = DbPath,
            .Mode = If(Writable, SqliteOpenMode.ReadWriteCreate, SqliteOpenMode.ReadOnly),
            .Pooling = False,
            .DefaultTimeout = 15}
        Link = New SqliteConnection(Opened.ConnectionString)
        Link.Open()
        If Writable Then Prepare()
    End Sub

    ''' <summary>
    ''' A read-only open cannot roll back a <c>-journal</c> left behind by a crash, so a
    ''' database that is in fact intact would stay unreadable. When such a journal sits
    ''' beside a local database, opening it once for writing lets SQLite roll the journal
    ''' back and delete it, leaving the file readable again. Any failure is ignored.
    ''' </summary>
    Private Shared Sub Recovered(DbPath As String)
        Try
            ' Recovery is attempted only when a local database and its -journal both exist.
            ' Remote databases are never opened for writing here.
            If String.IsNullOrEmpty(DbPath) OrElse Not IO.File.Exists(DbPath & "-journal") OrElse
               Not IO.File.Exists(DbPath) OrElse IsRemote(DbPath) Then Return
            Dim Opened As New SqliteConnectionStringBuilder With {
                .DataSource = DbPath,
                .Mode = SqliteOpenMode.ReadWrite,
                .Pooling = False,
                .DefaultTimeout = 15}
            Using Repair As New SqliteConnection(Opened.ConnectionString)
                Repair.Open()
                Using Probe As SqliteCommand = Repair.CreateCommand()
                    ' Any read makes SQLite notice the journal and roll it back; this query is
                    ' just the cheapest read available.
                    Probe.CommandText = "SELECT COUNT(*) FROM sqlite_master"
                    Probe.ExecuteScalar()
                End Using
            End Using
        Catch
        End Try
    End Sub

    Private ReadOnly Link As SqliteConnection

    Friend ReadOnly Property Connection As SqliteConnection
        Get
            Return Link
        End Get
    End Property

    Private Sub Prepare()
        ' In DELETE mode the database stays a single file, apart from a journal that exists
        ' only during a write. That matters because Mirror copies only the .db file.
        Run("PRAGMA journal_mode = DELETE")

        Run("CREATE TABLE IF NOT EXISTS Library (Key TEXT PRIMARY KEY, Value TEXT)")
        Run("CREATE TABLE IF NOT EXISTS Artists (" &
            "Id INTEGER PRIMARY KEY, Name TEXT NOT NULL, Folder TEXT NOT NULL UNIQUE," &
            " Cover TEXT NOT NULL DEFAULT '')")
        Run("CREATE TABLE IF NOT EXISTS Albums (" &
            "Id INTEGER PRIMARY KEY, ArtistId INTEGER NOT NULL, Title TEXT NOT NULL," &
            " Year INTEGER NOT NULL DEFAULT 0, Folder TEXT NOT NULL UNIQUE," &
            " Cover TEXT NOT NULL DEFAULT '', Stamp TEXT NOT NULL DEFAULT '')")
        Run("CREATE TABLE IF NOT EXISTS Tracks (" &
            "Id INTEGER PRIMARY KEY, AlbumId INTEGER NOT NULL, ArtistId INTEGER NOT NULL," &
            " Path TEXT NOT NULL UNIQUE, Title TEXT NOT NULL," &
            " Number INTEGER NOT NULL DEFAULT 0, Disc INTEGER NOT NULL DEFAULT 0," &
            " Genre TEXT NOT NULL DEFAULT '', Seconds REAL NOT NULL DEFAULT 0," &
            " Bitrate INTEGER NOT NULL DEFAULT 0, Codec TEXT NOT NULL DEFAULT ''," &
            " Size INTEGER NOT NULL DEFAULT 0, Modified INTEGER NOT NULL DEFAULT 0," &
            " HasCover INTEGER NOT NULL DEFAULT 0," &
            " Composer TEXT NOT NULL DEFAULT ''," &
            " Performer TEXT NOT NULL DEFAULT '')")
        Run("CREATE INDEX IF NOT EXISTS Albums_Artist ON Albums (ArtistId)")
        Run("CREATE INDEX IF NOT EXISTS Tracks_Album ON Tracks (AlbumId)")
        Run("CREATE INDEX IF NOT EXISTS Tracks_Artist ON Tracks (ArtistId)")
        Run("CREATE INDEX IF NOT EXISTS Tracks_Genre ON Tracks (Genre)")

        Run("CREATE VIRTUAL TABLE IF NOT EXISTS Words USING fts5 " &
            "(Title, Album, Artist, Genre, tokenize = 'unicode61')")

        ' This migrates a database built before Composer existed. Both columns are added and
        ' every album Stamp is emptied in one transaction, so all three changes land together
        ' or not at all.
        If Not HasColumn("Composer") Then
            Using Transaction As SqliteTransaction = Link.BeginTransaction()
                Run("ALTER TABLE Tracks ADD COLUMN Composer TEXT NOT NULL DEFAULT ''")
                Run("ALTER TABLE Tracks ADD COLUMN Performer TEXT NOT NULL DEFAULT ''")
                Run("UPDATE Albums SET Stamp = ''")
                Transaction.Commit()
            End Using
        End If

        ' The version is written only when none is stored yet; an existing value is never
        ' overwritten.
        If Setting("SchemaVersion") = "" Then SetSetting("SchemaVersion", SchemaVersion.ToString())
    End Sub

    ''' <summary>
    ''' Whether the Tracks table already carries the column — used so a database the
    ''' app's own indexer built before the column existed is migrated rather than rebuilt.
    ''' </summary>
    Private Function HasColumn(Name As String) As Boolean
        Try
            ' Any failure here reads as "column absent".
            Using Tell As SqliteCommand = Made("SELECT COUNT(*) FROM pragma_table_info('Tracks') WHERE name = @0", Name)
                Return CLng(Tell.ExecuteScalar()) > 0
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The SELECT list for a track, with its three joins. A database the app's own
    ''' indexer built before Composer and Performer joined a track reads back with
    ''' those two fields empty rather than as a failed query.
    ''' </summary>
    Private ComposerHeld As Boolean = False

    Private Function TrackColumns() As String
        ' Only a positive answer is cached, so a database lacking the column is checked again
        ' on every call.
        If Not ComposerHeld Then ComposerHeld = HasColumn("Composer")
        ' The column order must match the ordinals in Read, 0 through 17. The trailing space
        ' keeps the callers' "FROM" from running into the last column.
        Return "T.Id, T.AlbumId, T.ArtistId, T.Path, T.Title, B.Title, A.Name, " &
               "T.Number, T.Disc, T.Genre, T.Seconds, T.Bitrate, T.Codec, T.Size, " &
               "T.Modified, T.HasCover, " &
               If(ComposerHeld, "T.Composer, T.Performer ", "'' AS Composer, '' AS Performer ")
    End Function

    Friend Sub Run(Sql As String, ParamArray Args() As Object)
        Using Cmd As SqliteCommand = Made(Sql, Args)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Scalar(Sql As String, ParamArray Args() As Object) As Object
        Using Cmd As SqliteCommand = Made(Sql, Args)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Friend Function Made(Sql As String, ParamArray Args() As Object) As SqliteCommand
        Dim Cmd As SqliteCommand = Link.CreateCommand()
        Cmd.CommandText = Sql
        For N As Integer = 0 To Args.Length - 1
            ' Parameters are named @0, @1 and so on by position, and a Nothing argument is
            ' sent as SQL NULL.
            Cmd.Parameters.AddWithValue("@" & N.ToString(), If(Args(N), DBNull.Value))
        Next
        Return Cmd
    End Function

    Public Function Setting(Key As String) As String
        Try
            Dim Held As Object = Scalar("SELECT Value FROM Library WHERE Key = @0", Key)
            ' A missing key, a NULL value or a failed query all come back as "".
            Return If(Held Is Nothing OrElse Held Is DBNull.Value, "", CStr(Held))
        Catch
            Return ""
        End Try
    End Function

    Friend Sub SetSetting(Key As String, Value As String)
        Run("INSERT INTO Library (Key, Value) VALUES (@0, @1) " &
            "ON CONFLICT (Key) DO UPDATE SET Value = excluded.Value", Key, Value)
        ' This keeps the cached Root in step with what was just written.
        If Key = "Root" Then RootSeen = Value
    End Sub

    Private RootSeen As String = Nothing

    Public ReadOnly Property Root As String
        Get
            ' Nothing means "not read yet". An empty result is cached too, so a library with
            ' no Root is asked only once.
            If RootSeen Is Nothing Then RootSeen = Setting("Root")
            Return RootSeen
        End Get
    End Property

    ''' <summary>
    ''' The folder the reader reached the library through, such as a drive letter that
    ''' maps the same share differently on another machine. Paths stored under Root are
    ''' handed back rebased onto it; the stored paths themselves are never rewritten.
    ''' </summary>
    Public Property ViewedFrom As String = ""

    ''' <summary>
    ''' This maps a stored path from Root onto ViewedFrom. With Root "\\host\music" and
    ''' ViewedFrom "M:\", "\\host\music\A\B" becomes "M:\A\B" and the root itself becomes "M:\".
    ''' Matching ignores case.
    ''' </summary>
    Private Function Seen(Stored As String) As String
        If String.IsNullOrEmpty(Stored) OrElse String.IsNullOrEmpty(ViewedFrom) Then Return Stored
        Dim Actual As String = Root
        If String.IsNullOrEmpty(Actual) Then Return Stored
        Dim Kept As String = Actual.TrimEnd(IO.Path.DirectorySeparatorChar)
        Dim Reached As String = ViewedFrom.TrimEnd(IO.Path.DirectorySeparatorChar)
        If String.Equals(Kept, Reached, StringComparison.OrdinalIgnoreCase) Then Return Stored
        If String.Equals(Stored.TrimEnd(IO.Path.DirectorySeparatorChar), Kept, StringComparison.OrdinalIgnoreCase) Then Return Reached & IO.Path.DirectorySeparatorChar
        ' The separator after Kept keeps a sibling such as "\\host\musicbox" from being
        ' rebased.
        If Stored.StartsWith(Kept & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Return Reached & Stored.Substring(Kept.Length)
        Return Stored
    End Function

    Public Function Artists() As List(Of LibraryArtist)
        Dim Held As New List(Of LibraryArtist)
        Using Cmd As SqliteCommand = Made(
            "SELECT A.Id, A.Name, A.Folder, A.Cover, IFNULL(BC.N, 0), IFNULL(TC.N, 0) " &
            "FROM Artists A " &
            "LEFT JOIN (SELECT ArtistId, COUNT(*) AS N FROM Albums GROUP BY ArtistId) BC ON BC.ArtistId = A.Id " &
            "LEFT JOIN (SELECT ArtistId, COUNT(*) AS N FROM Tracks GROUP BY ArtistId) TC ON TC.ArtistId = A.Id " &
            "ORDER BY A.Name COLLATE NOCASE")
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Held.Add(New LibraryArtist With {
                        .Id = Reader.GetInt64(0), .Name = Reader.GetString(1),
                        .Folder = Seen(Reader.GetString(2)), .Cover = Reader.GetString(3),
                        .Albums = Reader.GetInt32(4), .Tracks = Reader.GetInt32(5)})
                End While
            End Using
        End Using
        Return Held
    End Function

    Public Function Albums(Optional ArtistId As Long = 0) As List(Of LibraryAlbum)
        Dim Held As New List(Of LibraryAlbum)
        ' ArtistId is always bound as @0 even when unused. A value of 0 or less lists every
        ' album.
        Dim Chosen As String = If(ArtistId > 0, "WHERE B.ArtistId = @0 ", "")
        Dim Sql As String = "SELECT B.Id, B.ArtistId, A.Name, B.Title, B.Year, " &
            "B.Folder, B.Cover, IFNULL(TC.N, 0) FROM Albums B " &
            "JOIN Artists A ON A.Id = B.ArtistId " &
            "LEFT JOIN (SELECT AlbumId, COUNT(*) AS N FROM Tracks GROUP BY AlbumId) TC ON TC.AlbumId = B.Id " &
            Chosen & "ORDER BY A.Name COLLATE NOCASE, B.Year, B.Title COLLATE NOCASE"
        Using Cmd As SqliteCommand = Made(Sql, ArtistId)
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Held.Add(New LibraryAlbum With {
                        .Id = Reader.GetInt64(0), .ArtistId = Reader.GetInt64(1),
                        .Artist = Reader.GetString(2), .Title = Reader.GetString(3),
                        .Year = Reader.GetInt32(4), .Folder = Seen(Reader.GetString(5)),
                        .Cover = Reader.GetString(6), .Tracks = Reader.GetInt32(7)})
                End While
            End Using
        End Using
        Return Held
    End Function

    Public Function Tracks(AlbumId As Long) As List(Of LibraryTrack)
        ' Both joins are inner, so a track whose album or artist row is missing is left out.
        Return Read(
            "SELECT " & TrackColumns() & "FROM Tracks T " &
            "JOIN Albums B ON B.Id = T.AlbumId " &
            "JOIN Artists A ON A.Id = T.ArtistId " &
            "WHERE T.AlbumId = @0 ORDER BY T.Disc, T.Number, T.Path COLLATE NOCASE", AlbumId)
    End Function

    Public Function AllTracks() As List(Of LibraryTrack)
        Return Read(
            "SELECT " & TrackColumns() & "FROM Tracks T " &
            "JOIN Albums B ON B.Id = T.AlbumId " &
            "JOIN Artists A ON A.Id = T.ArtistId " &
            "ORDER BY A.Name COLLATE NOCASE, B.Year, B.Title COLLATE NOCASE, " &
            "T.Disc, T.Number, T.Path COLLATE NOCASE")
    End Function

    Public Function TracksInGenre(Genre As String) As List(Of LibraryTrack)
        ' An empty genre returns nothing without querying. Otherwise the genre matches
        ' regardless of case.
        If String.IsNullOrEmpty(Genre) Then Return New List(Of LibraryTrack)
        Return Read(
            "SELECT " & TrackColumns() & "FROM Tracks T " &
            "JOIN Albums B ON B.Id = T.AlbumId " &
            "JOIN Artists A ON A.Id = T.ArtistId " &
            "WHERE T.Genre = @0 COLLATE NOCASE " &
            "ORDER BY A.Name COLLATE NOCASE, B.Year, B.Title COLLATE NOCASE, " &
            "T.Disc, T.Number, T.Path COLLATE NOCASE", Genre)
    End Function

    ''' <remarks>The typed words are kept from becoming FTS5 query syntax: quotes,
    '''     asterisks and parentheses are stripped, and every word is then held in double
    '''     quotes and read as a prefix, so a word not yet finished still finds its matches.</remarks>
    Public Function Search(Words As String, Optional Most As Integer = 200) As List(Of LibraryTrack)
        Dim Made As String = Phrased(Words)
        ' When nothing usable is left after cleaning, the result is empty and no query is run.
        If Made = "" Then Return New List(Of LibraryTrack)
        Return Read(
            "SELECT " & TrackColumns() & "FROM Words W " &
            "JOIN Tracks T ON T.Id = W.rowid " &
            "JOIN Albums B ON B.Id = T.AlbumId " &
            "JOIN Artists A ON A.Id = T.ArtistId " &
            "WHERE Words MATCH @0 ORDER BY rank LIMIT @1", Made, Most)
    End Function

    Private Shared Function Phrased(Words As String) As String
        If String.IsNullOrWhiteSpace(Words) Then Return ""
        Dim Kept As New List(Of String)
        For Each Word In Words.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            ' Input such as 'beat* (live),' becomes "beat"* "live"*. Under FTS5 both prefixes
            ' must match.
            Dim Bare As String = Word.Replace("""", "").Replace("*", "").Replace("(", "").Replace(")", "").Trim()
            If Bare = "" Then Continue For
            Kept.Add("""" & Bare & """*")
        Next
        Return String.Join(" ", Kept)
    End Function

    Public Function Genres() As List(Of KeyValuePair(Of String, Integer))
        Dim Held As New List(Of KeyValuePair(Of String, Integer))
        Using Cmd As SqliteCommand = Made(
            "SELECT Genre, COUNT(*) FROM Tracks WHERE Genre <> '' " &
            "GROUP BY Genre ORDER BY COUNT(*) DESC, Genre COLLATE NOCASE")
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Held.Add(New KeyValuePair(Of String, Integer)(Reader.GetString(0), Reader.GetInt32(1)))
                End While
            End Using
        End Using
        Return Held
    End Function

    ''' <param name="Table">Artists, Albums, or Tracks only: the name goes where a
    '''     parameter cannot, and is never anything but one of those three.</param>
    Public Function Count(Table As String) As Long
        Select Case Table
            Case "Artists", "Albums", "Tracks"
                Return CLng(Scalar("SELECT COUNT(*) FROM " & Table))
            Case Else
                ' Any other table name yields 0 and no query is run.
                Return 0
        End Select
    End Function

    Private Function Read(Sql As String, ParamArray Args() As Object) As List(Of LibraryTrack)
        Dim Held As New List(Of LibraryTrack)
        Using Cmd As SqliteCommand = Made(Sql, Args)
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Held.Add(New LibraryTrack With {
                        .Id = Reader.GetInt64(0), .AlbumId = Reader.GetInt64(1),
                        .ArtistId = Reader.GetInt64(2), .Path = Seen(Reader.GetString(3)),
                        .Title = Reader.GetString(4), .Album = Reader.GetString(5),
                        .Artist = Reader.GetString(6), .Number = Reader.GetInt32(7),
                        .Disc = Reader.GetInt32(8), .Genre = Reader.GetString(9),
                        .Seconds = Reader.GetDouble(10), .Bitrate = Reader.GetInt32(11),
                        .Codec = Reader.GetString(12), .Size = Reader.GetInt64(13),
                        .Modified = Reader.GetInt64(14), .HasCover = Reader.GetInt32(15) <> 0,
                        .Composer = Reader.GetString(16), .Performer = Reader.GetString(17)})
                End While
            End Using
        End Using
        Return Held
    End Function

    ''' <remarks>The local folder where copies of databases found on network shares are kept.</remarks>
    Public Shared ReadOnly Property Shelf As String
        Get
            Return IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Libraries")
        End Get
    End Property

    Public Shared Function Mirror(SharedDb As String) As String
        If String.IsNullOrWhiteSpace(SharedDb) Then Return ""
        Try
            Dim Reached As New IO.FileInfo(SharedDb)
            Dim Copy As String = IO.Path.Combine(Shelf, Stamp(SharedDb) & ".db")
            Dim Held As New IO.FileInfo(Copy)
            ' When the share cannot be reached, the last mirror is returned if there is one,
            ' otherwise "".
            If Not Reached.Exists Then Return If(Held.Exists, Copy, "")
            ' A database that is not on the network is used in place and never copied.
            If Not IsRemote(SharedDb) Then Return SharedDb
            ' An intact local copy in exact step with the original needs no reading at all.
            If Held.Exists AndAlso Held.Length = Reached.Length AndAlso Held.LastWriteTimeUtc = Reached.LastWriteTimeUtc Then Return Copy
            ' A read through a slow link waits for what is read from the share; a local
            ' copy slows nothing down, and the one in place today is still read while the
            ' next rides in beside it.
            IO.Directory.CreateDirectory(Shelf)
            Dim Incoming As String = Copy & ".part"
            ' The copy lands as a .part file first, so a copy that fails partway never takes
            ' the mirror's name.
            IO.File.Copy(SharedDb, Incoming, True)
            ' Matching the original's write time lets the size-and-time check above skip the
            ' next copy.
            IO.File.SetLastWriteTimeUtc(Incoming, Reached.LastWriteTimeUtc)
            Try
                If IO.File.Exists(Copy) Then IO.File.Delete(Copy)
                IO.File.Move(Incoming, Copy)
            Catch When IO.File.Exists(Copy)
                ' The mirror still in use is kept; the fresh copy is dropped and taken again next time.
                Try : IO.File.Delete(Incoming) : Catch : End Try
            End Try
            Return Copy
        Catch
            ' Any other failure, including while copying, gives "".
            Return ""
        End Try
    End Function

    Public Shared Function IsRemote(FullPath As String) As Boolean
        Try
            ' A UNC path is taken as remote without asking the drive.
            If FullPath.StartsWith("\\") Then Return True
            Dim Rooted As String = IO.Path.GetPathRoot(FullPath)
            If String.IsNullOrEmpty(Rooted) Then Return False
            ' A mapped drive counts as remote only when Windows reports it as a network drive.
            Return New IO.DriveInfo(Rooted).DriveType = IO.DriveType.Network
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A stable name for the database at <c>FullPath</c>, derived from where it
    ''' lives, so a share keeps to one mirror name across every restart.
    ''' </summary>
    Private Shared Function Stamp(FullPath As String) As String
        Using Hash As Security.Cryptography.SHA1 = Security.Cryptography.SHA1.Create()
            ' The name is the first 16 hex digits (64 bits) of the SHA-1 of the lower-cased
            ' path. Casing differences share one mirror, but the same share reached through a
            ' drive letter and through a UNC path gets two.
            Return BitConverter.ToString(Hash.ComputeHash(Text.Encoding.UTF8.GetBytes(FullPath.ToLowerInvariant()))).Replace("-", "").ToLowerInvariant().Substring(0, 16)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Errors while closing are ignored, so Dispose never throws.
        Try : Link.Dispose() : Catch : End Try
    End Sub

End Class
