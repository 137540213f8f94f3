Imports Microsoft.Data.Sqlite

''' <summary>
''' A mailbox's index: one SQLite file kept beside the account's log, naming every message by its
''' print with where its file sits, its basket, its headers and its standing on the host. The files
''' are the mail; the index only finds them fast, and Mailbox.Rebuild can draw it again from them.
''' Messages holds the rows, People the senders seen, Words the searchable text, Mailbox the
''' index's own settings.
''' </summary>
Public NotInheritable Class MailIndex
    Implements IDisposable

    Private ReadOnly Link As SqliteConnection
    Private ReadOnly Gate As New Object
    ''' <summary>The transaction Batched has open, which every command joins; Nothing outside one.</summary>
    Private Current As SqliteTransaction = Nothing

    ''' <summary>The columns a row is read from, in the order Read takes them.</summary>
    Private Const Columns As String = "Id, Print, ServerUid, Basket, Path, Present, FromName, FromAddress, ToLine, CcLine, Subject, Sent, Received, Bytes, Flags, SpamScore, SpamReason, ServerState, Filed, SendState, Trouble"

    Public Sub New(DbPath As String, Optional Writable As Boolean = False)
        If Writable Then IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(DbPath)))
        Dim Opened As New SqliteConnectionStringBuilder With {
            .DataSource = DbPath,
            .Mode = If(Writable, SqliteOpenMode.ReadWriteCreate, SqliteOpenMode.ReadWrite),
            .Pooling = False,
            .DefaultTimeout = 15}
        Link = New SqliteConnection(Opened.ConnectionString)
        Link.Open()
        Run("CREATE TABLE IF NOT EXISTS Mailbox (Key TEXT PRIMARY KEY, Value TEXT)")
        Run("CREATE TABLE IF NOT EXISTS Messages (" &
            "Id INTEGER PRIMARY KEY, Print TEXT NOT NULL UNIQUE, ServerUid TEXT NOT NULL DEFAULT ''," &
            " Basket INTEGER NOT NULL DEFAULT 0, Path TEXT NOT NULL DEFAULT '', Present INTEGER NOT NULL DEFAULT 0," &
            " FromName TEXT NOT NULL DEFAULT '', FromAddress TEXT NOT NULL DEFAULT '', ToLine TEXT NOT NULL DEFAULT ''," &
            " CcLine TEXT NOT NULL DEFAULT '', Subject TEXT NOT NULL DEFAULT '', Sent INTEGER NOT NULL DEFAULT 0," &
            " Received INTEGER NOT NULL DEFAULT 0, Bytes INTEGER NOT NULL DEFAULT 0, Flags INTEGER NOT NULL DEFAULT 0," &
            " SpamScore REAL NOT NULL DEFAULT 0, SpamReason TEXT NOT NULL DEFAULT '', ServerState INTEGER NOT NULL DEFAULT 0," &
            " Filed INTEGER NOT NULL DEFAULT 0, SendState INTEGER NOT NULL DEFAULT 0, Trouble TEXT NOT NULL DEFAULT ''," &
            " MessageId TEXT NOT NULL DEFAULT '', Sha TEXT NOT NULL DEFAULT '', ThreadKey TEXT NOT NULL DEFAULT '')")
        Run("CREATE INDEX IF NOT EXISTS Messages_Basket ON Messages (Basket)")
        Run("CREATE TABLE IF NOT EXISTS People (Address TEXT PRIMARY KEY COLLATE NOCASE, Name TEXT NOT NULL DEFAULT '')")
        Run("CREATE VIRTUAL TABLE IF NOT EXISTS Words USING fts5 (Print UNINDEXED, Subject, Sender, Body, tokenize = 'unicode61')")
    End Sub

    ''' <summary>Runs a statement; its values are @0, @1 and on, in order.</summary>
    Public Sub Run(Sql As String, ParamArray Args() As Object)
        SyncLock Gate
            Using Cmd As SqliteCommand = Made(Sql, Args)
                Cmd.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    Private Function Scalar(Sql As String, ParamArray Args() As Object) As Object
        SyncLock Gate
            Using Cmd As SqliteCommand = Made(Sql, Args)
                Return Cmd.ExecuteScalar()
            End Using
        End SyncLock
    End Function

    Private Function Made(Sql As String, Args() As Object) As SqliteCommand
        Dim Cmd As SqliteCommand = Link.CreateCommand()
        Cmd.CommandText = Sql
        Cmd.Transaction = Current
        For N As Integer = 0 To Args.Length - 1
            Cmd.Parameters.AddWithValue("@" & N.ToString(), If(Args(N), DBNull.Value))
        Next
        Return Cmd
    End Function

    ''' <summary>Runs Work as one transaction, so many changes land together and fast; a failure takes them all back.</summary>
    Public Sub Batched(Work As Action)
        SyncLock Gate
            ' A batch inside a batch joins the one already open.
            If Current IsNot Nothing Then Work() : Return
            Using Transaction As SqliteTransaction = Link.BeginTransaction()
                Current = Transaction
                Try
                    Work()
                    Transaction.Commit()
                Finally
                    Current = Nothing
                End Try
            End Using
        End SyncLock
    End Sub

    ''' <summary>Notes a message: a new row, or the headers, basket and score brought up to date. Given a path, the file is recorded present there, with its hash (an empty one leaves the hash recorded) and thread key.</summary>
    Public Sub Remember(Summary As MailSummary, Optional Relative As String = Nothing, Optional Present As Boolean = False, Optional Sha As String = "", Optional ThreadKey As String = "")
        If Summary Is Nothing OrElse Summary.Print = "" Then Return
        Run("INSERT INTO Messages (Print, ServerUid, Basket, FromName, FromAddress, ToLine, CcLine, Subject, Sent, Received, Bytes, SpamScore, SpamReason, MessageId, Filed) " &
            "VALUES (@0, @1, @2, @3, @4, @5, @6, @7, @8, @9, @10, @11, @12, @13, @14) " &
            "ON CONFLICT (Print) DO UPDATE SET ServerUid = CASE WHEN excluded.ServerUid <> '' THEN excluded.ServerUid ELSE ServerUid END," &
            " Basket = excluded.Basket, FromName = excluded.FromName, FromAddress = excluded.FromAddress, ToLine = excluded.ToLine," &
            " CcLine = excluded.CcLine, Subject = excluded.Subject, Sent = excluded.Sent, Received = excluded.Received," &
            " Bytes = CASE WHEN excluded.Bytes > 0 THEN excluded.Bytes ELSE Bytes END, SpamScore = excluded.SpamScore," &
            " SpamReason = excluded.SpamReason, MessageId = CASE WHEN excluded.MessageId <> '' THEN excluded.MessageId ELSE MessageId END",
            Summary.Print, If(Summary.Uid, ""), CInt(Summary.Basket), If(Summary.FromName, ""), If(Summary.FromAddress, ""),
            If(Summary.ToLine, ""), If(Summary.CcLine, ""), If(Summary.Subject, ""), Summary.Date.Ticks, Summary.Received.Ticks,
            Summary.Bytes, Summary.SpamScore, If(Summary.ScoreReason, ""), If(Summary.MessageId, ""), Date.Now.Ticks)
        If Relative IsNot Nothing Then
            Run("UPDATE Messages SET Path = @1, Present = @2, Sha = CASE WHEN @3 <> '' THEN @3 ELSE Sha END, ThreadKey = CASE WHEN @4 <> '' THEN @4 ELSE ThreadKey END WHERE Print = @0",
                Summary.Print, Relative, If(Present, 1, 0), If(Sha, ""), If(ThreadKey, ""))
        End If
        If Summary.FromAddress <> "" Then Run("INSERT INTO People (Address, Name) VALUES (@0, @1) ON CONFLICT (Address) DO UPDATE SET Name = CASE WHEN excluded.Name <> '' THEN excluded.Name ELSE Name END", Summary.FromAddress, If(Summary.FromName, ""))
        Run("DELETE FROM Words WHERE Print = @0", Summary.Print)
        Run("INSERT INTO Words (Print, Subject, Sender, Body) VALUES (@0, @1, @2, @3)", Summary.Print, If(Summary.Subject, ""), If(Summary.FromName, "") & " " & If(Summary.FromAddress, ""), If(Summary.BodyText, ""))
    End Sub

    ''' <summary>The row of a print, or Nothing.</summary>
    Public Function Row(Print As String) As MailRow
        Return Rowed("SELECT " & Columns & " FROM Messages WHERE Print = @0", Print).FirstOrDefault()
    End Function

    ''' <summary>The rows in a basket, newest first; with Matching, only those whose subject, sender or text hold those words.</summary>
    Public Function Rows(Basket As MailBasket, Matching As String) As List(Of MailRow)
        If String.IsNullOrWhiteSpace(Matching) Then Return Rowed("SELECT " & Columns & " FROM Messages WHERE Basket = @0 ORDER BY Received DESC", CInt(Basket))
        ' Each word is quoted, so what is typed is searched for and never read as the search syntax.
        Dim Wanted As String = String.Join(" ", Matching.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(W) """" & W.Replace("""", """""") & """"))
        Return Rowed("SELECT " & Columns & " FROM Messages WHERE Basket = @0 AND Print IN (SELECT Print FROM Words WHERE Words MATCH @1) ORDER BY Received DESC", CInt(Basket), Wanted)
    End Function

    ''' <summary>Every row, in every basket.</summary>
    Public Function Everything() As List(Of MailRow)
        Return Rowed("SELECT " & Columns & " FROM Messages ORDER BY Id")
    End Function

    ''' <summary>The rows the host was asked to delete and has not yet been seen to.</summary>
    Public Function Asked() As List(Of MailRow)
        Return Rowed("SELECT " & Columns & " FROM Messages WHERE ServerState = @0", HostState.Asked)
    End Function

    ''' <summary>The server names of the messages asked off the host or seen gone from it.</summary>
    Public Function SweptUids() As HashSet(Of String)
        Return New HashSet(Of String)(Rowed("SELECT " & Columns & " FROM Messages WHERE ServerUid <> '' AND ServerState IN (@0, @1)", HostState.Asked, HostState.Gone).Select(Function(R) R.ServerUid), StringComparer.Ordinal)
    End Function

    ''' <summary>The count of rows in each basket.</summary>
    Public Function Counts() As Dictionary(Of MailBasket, Integer)
        Dim Tally As New Dictionary(Of MailBasket, Integer)
        SyncLock Gate
            Using Cmd As SqliteCommand = Made("SELECT Basket, COUNT(*) FROM Messages GROUP BY Basket", {})
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    While Reader.Read()
                        Tally(CType(Reader.GetInt32(0), MailBasket)) = Reader.GetInt32(1)
                    End While
                End Using
            End Using
        End SyncLock
        Return Tally
    End Function

    ''' <summary>The summary a row gives of its message, or Nothing.</summary>
    Public Function Headline(Print As String) As MailSummary
        Dim Found As MailRow = Row(Print)
        If Found Is Nothing Then Return Nothing
        Return New MailSummary With {.Print = Found.Print, .Uid = Found.ServerUid, .Basket = Found.Basket, .FromName = Found.FromName,
                                     .FromAddress = Found.FromAddress, .ToLine = Found.ToLine, .CcLine = Found.CcLine, .Subject = Found.Subject,
                                     .[Date] = Found.Sent, .Received = Found.Received, .Bytes = Found.Bytes, .SpamScore = Found.SpamScore,
                                     .ScoreReason = Found.SpamReason, .MessageId = Kept(Print).MessageId}
    End Function

    ''' <summary>The hash and Message-ID recorded for a print's file, or Nothing.</summary>
    Public Function Kept(Print As String) As MailKept
        SyncLock Gate
            Using Cmd As SqliteCommand = Made("SELECT Sha, MessageId, Bytes FROM Messages WHERE Print = @0", {Print})
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    If Not Reader.Read() Then Return Nothing
                    Return New MailKept With {.Sha = Reader.GetString(0), .MessageId = Reader.GetString(1), .Bytes = Reader.GetInt64(2)}
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>The host lists the message under Uid now; a message seen gone but listed again is held there once more.</summary>
    Public Sub Heard(Print As String, Uid As String, Optional Live As HashSet(Of String) = Nothing)
        If String.IsNullOrEmpty(Uid) Then Return
        Run("UPDATE Messages SET ServerUid = @1 WHERE Print = @0", Print, Uid)
        If Live IsNot Nothing AndAlso Live.Contains(Uid) Then Run("UPDATE Messages SET ServerState = @1 WHERE Print = @0 AND ServerState = @2", Print, HostState.Held, HostState.Gone)
    End Sub

    ''' <summary>The message's file is not where it was, nor anywhere else.</summary>
    Public Sub Lost(Print As String)
        Run("UPDATE Messages SET Present = 0 WHERE Print = @0", Print)
    End Sub

    ''' <summary>Sets or clears one of the MailMark bits.</summary>
    Public Sub Mark(Print As String, Bit As Integer, [On] As Boolean)
        Run(If([On], "UPDATE Messages SET Flags = Flags | @1 WHERE Print = @0", "UPDATE Messages SET Flags = Flags & ~@1 WHERE Print = @0"), Print, Bit)
    End Sub

    ''' <summary>The message is filed in another basket.</summary>
    Public Sub Move(Print As String, Basket As MailBasket)
        Run("UPDATE Messages SET Basket = @1, Filed = @2 WHERE Print = @0 AND Basket <> @1", Print, CInt(Basket), Date.Now.Ticks)
    End Sub

    ''' <summary>The message's file is found at Relative, in Basket.</summary>
    Public Sub Relocate(Print As String, Basket As MailBasket, Relative As String)
        Move(Print, Basket)
        Run("UPDATE Messages SET Path = @1, Present = 1 WHERE Print = @0", Print, Relative)
    End Sub

    ''' <summary>The row is dropped; the file, if any, is not touched.</summary>
    Public Sub Drop(Print As String)
        Run("DELETE FROM Messages WHERE Print = @0", Print)
        Run("DELETE FROM Words WHERE Print = @0", Print)
    End Sub

    ''' <summary>The sending stage of a message written here, with the reason.</summary>
    Public Sub Staged(Print As String, Stage As Integer, Why As String)
        Run("UPDATE Messages SET SendState = @1, Trouble = @2 WHERE Print = @0", Print, Stage, If(Why, ""))
    End Sub

    ''' <summary>The sender found in the headers, for a row that had none.</summary>
    Public Sub Addressed(Print As String, FromName As String, FromAddress As String)
        Run("UPDATE Messages SET FromName = @1, FromAddress = @2 WHERE Print = @0", Print, If(FromName, ""), If(FromAddress, ""))
    End Sub

    ''' <summary>The message's standing on the host, one of the HostState values.</summary>
    Public Sub Hosted(Print As String, State As Integer)
        Run("UPDATE Messages SET ServerState = @1 WHERE Print = @0", Print, State)
    End Sub

    ''' <summary>The Message-ID recorded for the file is forgotten, so the host is never asked to delete on its strength.</summary>
    Public Sub Unnamed(Print As String)
        Run("UPDATE Messages SET MessageId = '' WHERE Print = @0", Print)
    End Sub

    ''' <summary>One of the index's own settings; "" when it is not set.</summary>
    Public Function Setting(Key As String) As String
        Dim Held As Object = Scalar("SELECT Value FROM Mailbox WHERE Key = @0", Key)
        Return If(Held Is Nothing OrElse Held Is DBNull.Value, "", CStr(Held))
    End Function

    Public Sub SetSetting(Key As String, Value As String)
        Run("INSERT INTO Mailbox (Key, Value) VALUES (@0, @1) ON CONFLICT (Key) DO UPDATE SET Value = excluded.Value", Key, If(Value, ""))
    End Sub

    Private Function Rowed(Sql As String, ParamArray Args() As Object) As List(Of MailRow)
        Dim Found As New List(Of MailRow)
        SyncLock Gate
            Using Cmd As SqliteCommand = Made(Sql, Args)
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    While Reader.Read()
                        Found.Add(New MailRow With {
                            .Id = Reader.GetInt64(0), .Print = Reader.GetString(1), .ServerUid = Reader.GetString(2),
                            .Basket = CType(Reader.GetInt32(3), MailBasket), .Path = Reader.GetString(4), .Present = Reader.GetInt32(5) <> 0,
                            .FromName = Reader.GetString(6), .FromAddress = Reader.GetString(7), .ToLine = Reader.GetString(8),
                            .CcLine = Reader.GetString(9), .Subject = Reader.GetString(10), .Sent = New Date(Reader.GetInt64(11)),
                            .Received = New Date(Reader.GetInt64(12)), .Bytes = Reader.GetInt64(13), .Flags = Reader.GetInt32(14),
                            .SpamScore = Reader.GetDouble(15), .SpamReason = Reader.GetString(16), .ServerState = Reader.GetInt32(17),
                            .Filed = New Date(Reader.GetInt64(18)), .SendState = Reader.GetInt32(19), .Trouble = Reader.GetString(20)})
                    End While
                End Using
            End Using
        End SyncLock
        Return Found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Link.Dispose()
    End Sub
End Class
