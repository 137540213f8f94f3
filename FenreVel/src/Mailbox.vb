Imports System.IO
Imports System.Text

''' <summary>
''' One mailbox: a folder on disk holding the messages it collected and sorted into baskets, a <c>Mailbox.dmini</c> saying whose it is, and an index naming each message and where it sits. Without the index the files still turn up, and Reconcile or Rebuild redraws it.
''' </summary>
Public Class Mailbox : Implements IDisposable
    ''' <summary>
    ''' These strings are the kind column of the journal. Replayed compares them exactly, so
    ''' changing one strands the lines already written.
    ''' </summary>
    Private Const FlagKind As String = "flag"
    Private Const BasketKind As String = "basket"
    ''' <summary>
    ''' The most a caller waits for one mailbox's guard; past it the work is left to a later pass.
    ''' </summary>
    Friend Shared ReadOnly Brief As TimeSpan = TimeSpan.FromSeconds(5)

    ''' <summary>
    ''' This runs once, before any Mailbox member is first used, so Ready has run before any message
    ''' here is loaded.
    ''' </summary>
    Shared Sub New()
        MailCharsets.Ready()
    End Sub

    ''' <summary>
    ''' The folder this mailbox was opened from.
    ''' </summary>
    Public ReadOnly Property Root As String = ""
    ''' <summary>
    ''' The account read from this folder's Mailbox.dmini.
    ''' </summary>
    Public ReadOnly Property Account As MailAccount
    ''' <summary>
    ''' The index naming every message held under Root and the basket it sits in.
    ''' </summary>
    Public ReadOnly Property Index As MailIndex

    ''' <summary>
    ''' Nothing means no shelf: lookups then search the folders. Everywhere builds it, and any step
    ''' that moves files sets it back to Nothing.
    ''' </summary>
    Private Tags As Dictionary(Of String, List(Of String)) = Nothing

    Private Sub New(ByVal FolderPath As String, ByVal Known As MailAccount, ByVal Book As MailIndex)
        _Root = FolderPath
        _Account = Known
        _Index = Book
    End Sub

    ''' <summary>
    ''' Opens the mailbox in FolderPath: reads its Mailbox.dmini, opens its index, tidies the folder and arranges it. Nothing when FolderPath is not a mailbox; WhyNot then gives the reason.
    ''' </summary>
    Public Shared Function Open(ByVal FolderPath As String) As Mailbox
        ' This is reset at the start of every attempt, so a success leaves it empty.
        _WhyNot = ""
        Try
            Dim Known As MailAccount = MailAccount.Read(FolderPath)
            If Known Is Nothing Then
                _WhyNot = "no readable Mailbox.dmini in " & FolderPath
                Return Nothing
            End If
            ' The account is read before the index is opened, so a folder without a readable
            ' Mailbox.dmini gets no index.
            Dim Book As New MailIndex(Known.IndexPath, True)
            Dim Connected As New Mailbox(FolderPath, Known, Book)
            Try
                MailStore.Tidy(FolderPath)
                Connected.Arranged()
            Catch
                Connected.Dispose()
                Throw
            End Try
            Return Connected
        Catch Ex As Exception
            _WhyNot = Ex.GetType.Name & ": " & Ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The reason the last Open on this thread gave back Nothing; empty after a successful Open. Each new attempt resets it, so ask right after a failure.
    ''' </summary>
    Public Shared ReadOnly Property WhyNot As String
        Get
            Return If(_WhyNot, "")
        End Get
    End Property
    ''' <summary>
    ''' Each thread has its own copy, and it starts as Nothing on any thread that has not run Open.
    ''' The getter turns that into an empty string.
    ''' </summary>
    <ThreadStatic>
    Private Shared _WhyNot As String

    ''' <summary>
    ''' Creates a mailbox at FolderPath for Known's account, saves the account and opens it. A blank Id gets a fresh one and a blank Machine this PC's name. Nothing on failure.
    ''' </summary>
    Public Shared Function Make(ByVal FolderPath As String, ByVal Known As MailAccount) As Mailbox
        Try
            If Known Is Nothing Then Return Nothing
            Directory.CreateDirectory(FolderPath)
            ' The guard is keyed by Id, so the Id must be set before Save and before Open arranges
            ' the folder under that guard.
            If Known.Id = "" Then Known.Id = MailAccount.Fresh()
            If Known.Machine = "" Then Known.Machine = Environment.MachineName
            If Not Known.Save() Then Return Nothing
            EnsureBaskets(FolderPath)
            Return Mailbox.Open(FolderPath)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates the basket folders under FolderPath, one per basket. Does nothing for folders already there; a folder that cannot be made does not stop the others.
    ''' </summary>
    Public Shared Sub EnsureBaskets(ByVal FolderPath As String)
        For Each Want As MailBasket In MailStore.Baskets
            ' Each basket is tried on its own. A folder that cannot be made is left for later
            ' passes.
            Try : Directory.CreateDirectory(Path.Combine(FolderPath, MailStore.Folder(Want))) : Catch Ex As Exception : End Try
        Next
    End Sub

    ''' <summary>
    ''' True when the index counts no message in any basket. Does not throw; False when the counts cannot be read.
    ''' </summary>
    Public Function Empty() As Boolean
        Try
            ' Reading the counts can fail, and then this returns False. Arranged then does not
            ' Rebuild, which wipes every row, on the strength of an index it could not read.
            Return Index.Counts().Values.Sum() = 0
        Catch : Return False : End Try
    End Function

    ''' <summary>
    ''' Under the mailbox's guard, makes sure the baskets exist, rebuilds an empty index, migrates old layouts and reconciles the index with the files. Does nothing when the guard is not granted within Brief.
    ''' </summary>
    Private Sub Arranged()
        ' Baskets are made before Rebuild, and Migrate runs before Reconcile, so Reconcile sees
        ' files in their final folders.
        Using Guard As MailLock = Locked(Brief)                                        ' One set of hands on this folder; a second run waits a little and then leaves it
            If Not Guard.Granted Then Return
            EnsureBaskets(Root)
            If Empty() Then
                Rebuild()
            End If
            Migrate()
            Reconcile()
        End Using
    End Sub

    ''' <summary>
    ''' The guard on this mailbox's account, keyed by <see cref="MailAccount.Id"/>. Waits at most Wait, sixty seconds when none is given.
    ''' </summary>
    Friend Function Locked(Optional ByVal Wait As TimeSpan? = Nothing) As MailLock
        ' With no Wait given, the wait is sixty seconds, not Brief.
        Return New MailLock(Account.Id, If(Wait, TimeSpan.FromSeconds(60)))
    End Function

    ''' <summary>
    ''' Records a message summary in the index without a file, filling in Print and Received when missing. Returns the print.
    ''' </summary>
    Public Function Noted(ByVal Summary As MailSummary) As String
        If Summary Is Nothing Then Return ""
        If Summary.Print = "" Then Summary.Print = MailStore.Printed(Summary, "")
        ' Nothing for a Date is its default value, the first of January of year 1, so this test
        ' catches an unset date.
        If Summary.Received = Nothing Then Summary.Received = Date.Now
        Index.Remember(Summary)
        Return Summary.Print
    End Function

    ''' <summary>
    ''' Fetches the indexed message Print from the server through Reach and keeps it in this mailbox.
    ''' </summary>
    Public Function Collect(ByVal Print As String, ByVal Reach As IMailPort) As StoreResult
        If Reach Is Nothing Then Return New StoreResult With {.Trouble = "There is no way to reach this mailbox's server."}
        Dim Summary As MailSummary = Index.Headline(Print)
        If Summary Is Nothing Then Return New StoreResult With {.Trouble = "That message is not in the index."}
        ' No Uid, no way to fetch a single message
        If Summary.Uid = "" Then Return New StoreResult With {.Trouble = "The server gave this message no lasting name, so it cannot be fetched on its own."}
        Dim WantUid As String = Summary.Uid
        Return Keep(Summary, Function(Into As Stream) Reach.Collect(WantUid, Into))
    End Function

    ''' <summary>
    ''' Writes the message of Summary into this mailbox through Fill, which writes it to the stream it is given and returns its length, and records it in the index. Fills in Print and Received when missing. A message already on disk is reported as Already.
    ''' </summary>
    Public Function Keep(ByVal Summary As MailSummary, ByVal Fill As Func(Of Stream, Long)) As StoreResult
        If Summary Is Nothing Then Return New StoreResult With {.Trouble = "No message."}
        If Summary.Print = "" Then Summary.Print = MailStore.Printed(Summary, "")
        If Summary.Received = Nothing Then Summary.Received = Date.Now
        ' Already on disk: nothing to write, the index only hears of it again
        Dim Known As String = OnDisk(Summary)
        If Known <> "" Then
            Index.Heard(Summary.Print, Summary.Uid)
            Return New StoreResult With {.Ok = True, .Already = True, .RelativePath = GetRelativePath(Root, Known), .Bytes = New FileInfo(Known).Length}
        End If
        ' The index notes the message before its file is written
        Index.Remember(Summary)
        ' Because the row already exists, a failed write still leaves a row to carry the Trouble
        ' text set below.
        Dim Result As StoreResult = MailStore.Written(Root, Summary, Summary.Print, Summary.Basket, Fill)
        If Not Result.Ok Then
            Index.Run("UPDATE Messages SET Trouble = @1 WHERE Print = @0", Summary.Print, Result.Trouble)   ' The row keeps the reason the write failed
            Return Result
        End If
        If Result.MessageId <> "" Then Summary.MessageId = Result.MessageId
        ' Headers taken from the server carry no body
        If String.IsNullOrEmpty(Summary.BodyText) Then Summary.BodyText = Result.TextBody
        Index.Remember(Summary, Result.RelativePath, True, Result.Sha, Result.ThreadKey)
        ' Written now, so any earlier trouble is cleared
        Index.Run("UPDATE Messages SET Trouble = '' WHERE Print = @0", Summary.Print)
        If Result.HasAttachment Then Index.Mark(Summary.Print, MailMark.HasAttachment, True)
        Shelved(Summary.Print, Path.Combine(Root, Result.RelativePath))
        Return Result
    End Function

    ''' <summary>
    ''' The full path of Summary's message on disk, searching when the index's path is stale; empty when it is not found, and a present row is then marked lost. Fills in Print when blank.
    ''' </summary>
    Public Function OnDisk(ByVal Summary As MailSummary) As String
        Try
            If Summary Is Nothing Then Return ""
            If Summary.Print = "" Then Summary.Print = MailStore.Printed(Summary, "")
            ' The index row's path, when its file is there
            Dim Recorded As MailRow = Index.Row(Summary.Print)
            If Recorded IsNot Nothing AndAlso Recorded.Present AndAlso Recorded.Path <> "" Then
                Dim Probable As String = Path.Combine(Root, Recorded.Path)
                If File.Exists(Probable) Then Return Probable
            End If
            ' Otherwise search for the file, checked against the Message-ID
            Dim Where As String = Located(Summary.Print, Summary.MessageId)
            If Where = "" Then
                ' Only a row marked present is marked lost. A row already lost or missing is left
                ' as it is.
                If Recorded IsNot Nothing AndAlso Recorded.Present Then Index.Lost(Summary.Print)
                Return ""
            End If
            Dim Moved As MailBasket? = MailStore.BasketOf(GetRelativePath(Root, Where))
            If Recorded Is Nothing OrElse Not Recorded.Present Then
                ' The basket comes from the folder the file was found in. Failing that, it comes
                ' from the row, and last from the summary.
                Adopted(Where, If(Moved, If(Recorded IsNot Nothing, Recorded.Basket, Summary.Basket)))
            ElseIf Moved IsNot Nothing Then
                ' The file moved into a basket folder; the index follows it
                Index.Relocate(Summary.Print, Moved.Value, GetRelativePath(Root, Where))
            End If
            Return Where
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Searches for the file of a message by its print, through the shelf of tags when it is built, confirming the Message-ID; otherwise MailStore searches the folders.
    ''' </summary>
    Private Function Located(ByVal Print As String, ByVal MessageId As String) As String
        If Tags IsNot Nothing Then
            Dim Candidates As List(Of String) = Nothing
            ' When the shelf is built but has no entry for this tag, the result is empty at once
            ' and no folder search is made.
            If Not Tags.TryGetValue(MailStore.TagFor(Print), Candidates) Then Return ""
            For Each Probable In Candidates.ToList()
                ' Makes sure it is not a different message
                If File.Exists(Probable) AndAlso MailStore.Agrees(Probable, MessageId) Then Return Probable
            Next
            ' The shelf had the tag but no listed file agreed, so the folders are searched after
            ' all.
            Return MailStore.Located(Root, Print, MessageId)
        End If
        Return MailStore.Located(Root, Print, MessageId)
    End Function

    ''' <summary>
    ''' Adds FullPath to the shelf under the tag of Print, when the shelf is built.
    ''' </summary>
    Private Sub Shelved(ByVal Print As String, ByVal FullPath As String)
        If Tags IsNot Nothing Then
            Dim Candidates As List(Of String) = Nothing
            Dim Sort As String = MailStore.TagFor(Print)
            If Not Tags.TryGetValue(Sort, Candidates) Then
                Candidates = New List(Of String)()
                Tags(Sort) = Candidates
            End If
            ' The same path is not listed twice, whatever its case.
            If Not Candidates.Contains(FullPath, StringComparer.OrdinalIgnoreCase) Then Candidates.Add(FullPath)
        End If
    End Sub

    ''' <summary>
    ''' The server names (Uid) of every present message whose file is on disk. Messages without a Uid are left out.
    ''' </summary>
    Public Function Collected() As HashSet(Of String)
        ' Uids are compared ordinally, so two Uids differing only in case both count.
        Collected = New HashSet(Of String)(StringComparer.Ordinal)
        For Each Row In Index.Everything()
            If Not Row.Present OrElse Row.ServerUid = "" Then Continue For
            If Row.Path <> "" AndAlso File.Exists(Path.Combine(Root, Row.Path)) Then
                Collected.Add(Row.ServerUid)
            ElseIf Whereabouts(Row.Print) <> "" Then
                Collected.Add(Row.ServerUid)
            End If
        Next
    End Function

    ''' <summary>
    ''' The full path of the message Print, following a moved file and updating the index; marks it lost and returns empty when it is not found.
    ''' </summary>
    Public Function Whereabouts(ByVal Print As String) As String
        Try
            Dim Recorded As MailRow = Index.Row(Print)
            ' A row with no path gives empty without being marked lost.
            If Recorded Is Nothing OrElse Recorded.Path = "" Then Return ""
            Dim Probable As String = Path.Combine(Root, Recorded.Path)
            If File.Exists(Probable) Then Return Probable
            Dim Kept As MailKept = Index.Kept(Print)
            Dim Moved As String = MailStore.Located(Root, Print, If(Kept Is Nothing, "", Kept.MessageId))
            If Moved <> "" Then
                Dim MovedBasket As MailBasket? = MailStore.BasketOf(GetRelativePath(Root, Moved))
                ' A file found outside any basket folder keeps the row's basket.
                Index.Relocate(Print, If(MovedBasket, Recorded.Basket), GetRelativePath(Root, Moved))
                Return Moved
            End If
            Index.Lost(Print)
            Return ""
        Catch Ex As Exception : Return "" : End Try
    End Function

    ''' <summary>
    ''' Sets or clears a flag bit of a message in the index and writes the change to the journal.
    ''' </summary>
    Public Sub Mark(ByVal Print As String, ByVal Bit As Integer, ByVal [On] As Boolean)
        Index.Mark(Print, Bit, [On])
        ' The value is written as bit=digit, for example "16=1" or "16=0", which is the form
        ' Replayed splits on "=".
        Wrote(Print, FlagKind, Bit & "=" & If([On], "1", "0"))
    End Sub

    ''' <summary>
    ''' Moves the message of this print into the basket Into, file and index together, under the mailbox's guard. False when the guard is not granted within Brief or the move fails.
    ''' </summary>
    Public Function Move(ByVal Print As String, ByVal Into As MailBasket) As Boolean
        Try
            Using Guard As MailLock = Locked(Brief)
                If Not Guard.Granted Then Return False  ' A later pass comes round again
                Return Moved(Print, Into)
            End Using
        Catch : Return False : End Try
    End Function
    ''' <summary>
    ''' Moves the message's file into the folder of Into and updates the index; the caller holds the guard. A message without a file only changes basket in the index.
    ''' </summary>
    Private Function Moved(ByVal Print As String, ByVal Into As MailBasket) As Boolean
        Try
            Dim Recorded As MailRow = Index.Row(Print)
            If Recorded Is Nothing Then Return False
            ' A row that is not present is treated as having no file, whatever its path says.
            Dim Source As String = If(Recorded.Present AndAlso Recorded.Path <> "", Path.Combine(Root, Recorded.Path), "")
            If Source = "" OrElse Not File.Exists(Source) Then
                Index.Move(Print, Into)                ' No file to move, the index takes the basket
                Return True
            End If
            Dim Destination As String = Path.Combine(Root, MailStore.Folder(Into))
            Directory.CreateDirectory(Destination)
            ' Already in the basket's folder
            If String.Equals(Path.GetDirectoryName(Source), Destination, StringComparison.OrdinalIgnoreCase) Then
                Index.Relocate(Print, Into, GetRelativePath(Root, Source))
                Return True
            End If
            Dim Target As String = Placed(Source, Into)
            If Target = "" Then Return False
            Index.Relocate(Print, Into, GetRelativePath(Root, Target))
            ' The file now lives in another folder, so the shelf would be wrong
            Tags = Nothing
            Return True
        Catch Ex As Exception : Return False : End Try
    End Function

    ''' <summary>
    ''' Moves the file Source into the folder of Into, numbering the name when it is taken. Returns the new full path, or empty when it cannot.
    ''' </summary>
    Private Function Placed(ByVal Source As String, ByVal Into As MailBasket) As String
        Dim Destination As String = Path.Combine(Root, MailStore.Folder(Into))
        Directory.CreateDirectory(Destination)
        Dim FileName As String = Path.GetFileName(Source)
        ' At most nine names are tried: the plain name, then Spaced's numbered forms for 2 to 9.
        ' When all nine exist, the result is empty.
        For Attempt As Integer = 1 To 9
            Dim Target As String = If(Attempt = 1, Path.Combine(Destination, FileName), MailStore.Spaced(Path.Combine(Destination, FileName), Attempt))
            If Not File.Exists(Target) Then
                Try
                    ' Overwrite is False, so an existing file is never replaced.
                    File.Move(Source, Target)
                    Return Target
                Catch Ex As IOException
                    ' The source is still there and the name still free: the move itself failed
                    If File.Exists(Source) AndAlso Not File.Exists(Target) Then Return ""
                    ' Otherwise another process took the name in between; try the next one
                Catch Ex As UnauthorizedAccessException
                    ' Access is denied for the move itself, and another name would not help.
                    Return ""
                End Try
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Drops the message from the index; its file, if any, stays. Unlike Discarded, which deletes the file. False for a blank print or on failure.
    ''' </summary>
    Public Function Forget(ByVal Print As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Print) Then Return False
            Index.Drop(Print)
            Return True
        Catch Ex As Exception : Return False : End Try
    End Function

    ''' <summary>
    ''' Keeps a message written on this machine in the basket Into (a draft or a queued message), first discarding the message Replacing when one is given. Returns the print, or empty on failure.
    ''' </summary>
    Public Function Drafted(ByVal Message As MimeKit.MimeMessage, ByVal Into As MailBasket, Optional ByVal Replacing As String = "") As String
        Try
            If Message Is Nothing Then Return ""
            ' The old message is discarded before the new one is kept. If keeping fails, it stays
            ' gone. Discarded acts only on Drafts and Outbox, so a Replacing print in another
            ' basket is left alone.
            If Replacing <> "" Then Discarded(Replacing)
            Dim Summary As New MailSummary With {.Basket = Into, .ToLine = Message.To.ToString(), .CcLine = Message.Cc.ToString(), .BccLine = Message.Bcc.ToString(), .Received = Date.Now}
            MailStore.Described(Message.Headers, Summary, Account.Host)
            Summary.Print = MailStore.Printed(Summary, "")
            Return If(Keep(Summary, Function(Writing As Stream)
                                        Message.WriteTo(Writing)
                                        ' The length handed back to Keep is the stream's position
                                        ' after the message is written.
                                        Return Writing.Position
                                    End Function).Ok, Summary.Print, "")
        Catch Ex As Exception : Return "" : End Try
    End Function

    ''' <summary>
    ''' Deletes a message in Drafts or Outbox: removes its file from disk and forgets it in the index. False for messages in other baskets.
    ''' </summary>
    Public Function Discarded(ByVal Print As String) As Boolean
        Try
            Dim Recorded As MailRow = Index.Row(Print)
            If Recorded Is Nothing OrElse (Recorded.Basket <> MailBasket.Drafts AndAlso Recorded.Basket <> MailBasket.Outbox) Then Return False
            If Recorded.Path <> "" Then
                ' This local named File hides System.IO.File inside the block, which is why the
                ' calls below spell out IO.File.
                Dim File As String = Path.Combine(Root, Recorded.Path)
                If IO.File.Exists(File) Then IO.File.Delete(File)
            End If
            Return Forget(Print)
        Catch Ex As Exception : Return False : End Try
    End Function

    ''' <summary>
    ''' Records the sending stage of a message in the index, with Why as the reason.
    ''' </summary>
    Public Sub Staged(ByVal Print As String, ByVal Stage As SendStage, Optional ByVal Why As String = "")
        ' The stage is stored as its integer value, so changing the numbering of SendStage changes
        ' the meaning of rows already stored.
        Index.Staged(Print, CInt(Stage), Why)
    End Sub

    ''' <summary>
    ''' Moves a message into the Outbox and marks it queued. False when the move fails; the stage is then left alone.
    ''' </summary>
    Public Function Queued(ByVal Print As String) As Boolean
        If Not Move(Print, MailBasket.Outbox) Then Return False
        ' The stage changes only after the move succeeded, so a message is never marked queued
        ' outside the Outbox.
        Staged(Print, SendStage.Queued)
        Return True
    End Function

    ''' <summary>
    ''' The journal of this mailbox, where flag changes are written so that a rebuilt index can replay them.
    ''' </summary>
    Public ReadOnly Property JournalPath As String
        Get
            Return MailAccount.JournalIn(Root)
        End Get
    End Property

    ''' <summary>
    ''' Appends one line (print, kind, value) to the journal. Failures are ignored.
    ''' </summary>
    Private Sub Wrote(ByVal Print As String, ByVal Kind As String, ByVal Value As String)
        Try
            If Print = "" Then Return
            ' All appends made here take the same gate object, so lines written from several
            ' threads do not interleave.
            Dim Gate As Object = MailAccount.JournalGate
            SyncLock Gate
                ' The line is tab separated and ends in CR LF. For example, setting bit 16 on
                ' print P appends P, a tab, "flag", a tab, "16=1".
                File.AppendAllText(JournalPath, Print & ControlChars.Tab & Kind & ControlChars.Tab & Value & ControlChars.Cr & ControlChars.Lf, Encoding.UTF8)
            End SyncLock
        Catch Ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' Renames a file to its machine-neutral name, numbering it when the name is taken. Returns the path the file ends at; FullPath when it is already neutral or cannot be renamed.
    ''' </summary>
    Private Function Soundly(ByVal FullPath As String) As String
        Try
            Dim Use As String = Path.GetFileName(FullPath)
            Dim Made As String = MailStore.Sound(Use)
            ' The comparison is ordinal, so a name differing only in case is still renamed.
            If String.Equals(Made, Use, StringComparison.Ordinal) Then Return FullPath   ' Already machine neutral
            Dim Folder As String = Path.GetDirectoryName(FullPath)
            ' Like Placed, nine names are tried. When all are taken, or the move fails, the file
            ' keeps its old name and path.
            For Attempt As Integer = 1 To 9
                Dim Target As String = If(Attempt = 1, Path.Combine(Folder, Made), MailStore.Spaced(Path.Combine(Folder, Made), Attempt))
                If Not File.Exists(Target) Then
                    File.Move(FullPath, Target)
                    Return Target
                End If
            Next
        Catch Ex As Exception : End Try
        Return FullPath
    End Function

    ''' <summary>
    ''' The full paths of every message file in the basket folders, renamed to machine-neutral names on the way. Also builds the shelf, which ties each tag to the files that carry it.
    ''' </summary>
    Private Function Everywhere() As List(Of String)
        Everywhere = New List(Of String)()
        Dim Gathered As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each Want In MailStore.Baskets
            Dim Folder As String = Path.Combine(Root, MailStore.Folder(Want))               ' Folder of the basket
            If Directory.Exists(Folder) Then
                ' The list is taken before the loop because Soundly renames files inside the
                ' folders being enumerated.
                For Each EmlPath In Directory.EnumerateFiles(Folder, "*.eml", SearchOption.AllDirectories).ToList()  ' Every file ending with '.eml'
                    Dim FinalPath As String = Soundly(EmlPath)                              ' Rename to the machine-neutral name
                    Everywhere.Add(FinalPath)
                    ' A file name without a tag is still listed but is not shelved.
                    Dim Plate As String = MailStore.TagOf(Path.GetFileName(FinalPath))
                    If Plate <> "" Then
                        Dim Candidates As List(Of String) = Nothing
                        If Not Gathered.TryGetValue(Plate, Candidates) Then
                            Candidates = New List(Of String)()
                            Gathered(Plate) = Candidates
                        End If
                        Candidates.Add(FinalPath)
                    End If
                Next
            End If
        Next
        ' The shelf is replaced whole, so entries for files that have gone disappear with it.
        Tags = Gathered
        Return Everywhere
    End Function

    ''' <summary>
    ''' Brings the index in line with the files on disk: corrects the basket of rows whose file sits in another basket folder, follows moved files by their tag, marks missing ones lost and adopts files the index does not know. Returns how many rows changed.
    ''' </summary>
    Public Function Reconcile() As Integer
        Dim Done As Integer = 0
        Try
            ' This uses the default sixty-second wait, longer than the Brief wait that Move and
            ' Arranged use.
            Using Guard As MailLock = Locked()                            ' Keeps other runs out of this mailbox meanwhile
                If Not Guard.Granted Then Return 0
                ' Everywhere has to run first. It renames files to their neutral names and builds
                ' the shelf, and the missing-file branch below reads Tags without checking it for
                ' Nothing.
                Dim Files As List(Of String) = Everywhere()
                Dim Everything As List(Of MailRow) = Index.Everything()
                Dim FullPathByRel As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each FullPath In Files
                    FullPathByRel(GetRelativePath(Root, FullPath)) = FullPath
                Next
                ' Relative paths of the files that an index row already accounts for
                Dim Claimed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim ByTag As New Dictionary(Of String, MailRow)(StringComparer.OrdinalIgnoreCase)
                ' This pass claims every existing file a present row already points at before any
                ' missing row looks for a candidate. A moved-file match therefore cannot take a
                ' file that another present row owns.
                For Each Row In Everything
                    If Row.Present AndAlso Row.Path <> "" AndAlso FullPathByRel.ContainsKey(Row.Path) Then
                        Claimed.Add(Row.Path)
                    End If
                Next
                Index.Batched(Sub()
                    For Each Row In Everything
                        If Not Row.Present Then Continue For
                        ByTag(MailStore.TagFor(Row.Print)) = Row
                        ' A row whose recorded file exists but is not among the scanned basket
                        ' .eml files matches neither branch and is left as it is.
                        If Row.Path <> "" AndAlso FullPathByRel.ContainsKey(Row.Path) Then
                            Claimed.Add(Row.Path)
                            ' The file is where the index says; check its basket
                            Dim Home As MailBasket? = MailStore.BasketOf(Row.Path)
                            If Home IsNot Nothing AndAlso Home.Value <> Row.Basket Then
                                Index.Move(Row.Print, Home.Value)
                                Done += 1
                            End If
                            Continue For
                        ElseIf Row.Path = "" OrElse Not File.Exists(Path.Combine(Root, Row.Path)) Then
                            ' The file is missing; a single unclaimed file with the same tag and the same message is taken as the moved file, otherwise the message is lost
                            Dim Candidates As List(Of String) = Nothing
                            Dim Naming As String = ""
                            If Tags.TryGetValue(MailStore.TagFor(Row.Print), Candidates) Then
                                Dim Kept As MailKept = Index.Kept(Row.Print)
                                Dim Correct As List(Of String) = Candidates.Where(Function(H) Not Claimed.Contains(GetRelativePath(Root, H)) AndAlso Same(H, Kept)).ToList()
                                ' Exactly one match is needed. Two or more unclaimed copies of the
                                ' same message leave the row marked lost rather than picking one.
                                If Correct.Count = 1 Then Naming = Correct(0)
                            End If
                            If Naming <> "" Then
                                Dim Rel As String = GetRelativePath(Root, Naming)
                                Dim Became As MailBasket? = MailStore.BasketOf(Rel)
                                Index.Relocate(Row.Print, If(Became, Row.Basket), Rel)
                                Claimed.Add(Rel)
                            Else
                                Index.Lost(Row.Print)
                            End If
                            Done += 1
                        End If
                    Next
                    For Each Pairs In FullPathByRel                       ' Files no row accounts for are adopted
                        If Not Claimed.Contains(Pairs.Key) Then
                            Dim Plate As String = MailStore.TagOf(Path.GetFileName(Pairs.Value))
                            Dim Found As MailRow = Nothing
                            ' A second copy of a message whose row already has a living file is
                            ' not adopted, so duplicates stay out of the index.
                            If Plate <> "" AndAlso ByTag.TryGetValue(Plate, Found) AndAlso Found.Path <> "" AndAlso File.Exists(Path.Combine(Root, Found.Path)) Then
                                ' Another file with this tag already holds the row; this one is left alone
                            Else
                                Dim Became As MailBasket? = MailStore.BasketOf(Pairs.Key)
                                ' Leaving is True here, so a file whose print belongs to a row
                                ' pointing at another existing file is not recorded. A Nothing
                                ' basket falls back to the enum's default member.
                                If Adopted(Pairs.Value, Became.GetValueOrDefault(), False, True) Then
                                    Done += 1
                                End If
                            End If
                        End If
                    Next
                End Sub)
            End Using
        Catch : End Try
        Return Done
    End Function

    ''' <summary>
    ''' Whether the file at FullPath is the recorded message: by Message-ID when one is recorded, otherwise by the file's hash.
    ''' </summary>
    Private Shared Function Same(ByVal FullPath As String, ByVal Recorded As MailKept) As Boolean
        If Recorded Is Nothing Then Return False
        ' A recorded Message-ID decides on its own. With neither an ID nor a hash recorded, the
        ' file never matches.
        If Recorded.MessageId <> "" Then Return MailStore.Agrees(FullPath, Recorded.MessageId)
        Return Recorded.Sha <> "" AndAlso String.Equals(MailStore.Hashed(FullPath), Recorded.Sha, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Moves the files of the old layouts (the Messages folder, year and month folders in Sent and Spam) into the basket folders, adopting those the index does not know, then deletes the emptied folders. Messages in Deleted land in the Inbox. Returns how many files moved.
    ''' </summary>
    Public Function Migrate() As Integer
        Dim Done As Integer = 0
        Try
            Using Guard As MailLock = Locked()                                  ' Keeps other runs out of this mailbox meanwhile
                If Not Guard.Granted Then Return 0
                Dim Strays As List(Of KeyValuePair(Of String, MailBasket)) = Legacy()   ' Every file that needs refiling
                If Strays.Count = 0 Then
                    ' Folders emptied by an earlier pass are cleared even when nothing is left to
                    ' move.
                    Swept()                                                     ' Only clear leftover empty folders
                Else
                    ' Rows that are not present are included, so an old file the index still names
                    ' keeps that row's basket.
                    Dim ByRel As New Dictionary(Of String, MailRow)(StringComparer.OrdinalIgnoreCase)   ' Each old file's row
                    Dim FiledTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)             ' Tags of messages already filed in a basket folder
                    For Each Row In Index.Everything()
                        If Row.Path <> "" Then ByRel(Row.Path) = Row
                        If Row.Present AndAlso MailStore.BasketOf(Row.Path) IsNot Nothing AndAlso IO.File.Exists(Path.Combine(Root, Row.Path)) Then
                            FiledTags.Add(MailStore.TagFor(Row.Print))
                        End If
                    Next
                    Index.Batched(Sub()
                        For Each Sort In Strays
                            Dim Rel As String = GetRelativePath(Root, Sort.Key)
                            Dim Record As MailRow = Nothing
                            ByRel.TryGetValue(Rel, Record)                      ' The row's basket when the index knows the file, otherwise the old folder's
                            Dim Basket As MailBasket = If(Record IsNot Nothing, Record.Basket, Sort.Value)
                            Dim Landing As String = Sort.Key
                            If Record Is Nothing Then
                                Dim Plate As String = MailStore.TagOf(Path.GetFileName(Sort.Key))
                                ' The file is skipped and stays in the old folder, which keeps
                                ' that folder from being swept.
                                If Plate <> "" AndAlso FiledTags.Contains(Plate) Then Continue For ' A copy is already filed in a basket
                            End If
                            If Record Is Nothing Then
                                ' Unknown file: adopt it first, then follow its row
                                Dim Found As String = Taken(Sort.Key, Basket, True)
                                If Found = "" Then Continue For
                                Record = Index.Row(Found)
                                If Record Is Nothing Then Continue For
                                Basket = Record.Basket
                                ' Taken may have renamed the file to its neutral name, so the path
                                ' to move is read back from the row it just wrote.
                                Landing = Path.Combine(Root, Record.Path)
                            End If
                            ' This runs after the basket is read from the row, so a message whose
                            ' row says Deleted is filed into the Inbox folder.
                            If Basket = MailBasket.Deleted Then Basket = MailBasket.Inbox
                            Dim Moved As String = Landed(Landing, Basket)
                            If Moved <> "" Then
                                Index.Relocate(Record.Print, Basket, GetRelativePath(Root, Moved))
                                Done += 1
                            End If
                        Next
                    End Sub)
                    ' Files moved between folders, so the shelf is dropped rather than patched.
                    Tags = Nothing                                              ' Files moved, so the shelf is stale
                    Swept()
                End If
            End Using
        Catch : End Try
        Return Done
    End Function

    ''' <summary>
    ''' Every message file of the old layouts with the basket it belongs to: Inbox for files under Messages, Sent or Spam for files in their year and month folders.
    ''' </summary>
    Private Function Legacy() As List(Of KeyValuePair(Of String, MailBasket))
        Legacy = New List(Of KeyValuePair(Of String, MailBasket))()
        Try
            Dim Loose As String = Path.Combine(Root, "Messages")
            If Directory.Exists(Loose) Then
                ' Every depth under Messages is taken. In Sent and Spam, only .eml files lying
                ' directly in a yyyy/mm folder count.
                For Each EmlPath In Directory.EnumerateFiles(Loose, "*.eml", SearchOption.AllDirectories)
                    Legacy.Add(New KeyValuePair(Of String, MailBasket)(EmlPath, MailBasket.Inbox))
                Next
            End If
            For Each BasketPath In {MailBasket.Sent, MailBasket.Spam}
                Dim Folder As String = Path.Combine(Root, MailStore.Folder(BasketPath))
                If Not IO.Directory.Exists(Folder) Then Continue For
                For Each YearPath In IO.Directory.EnumerateDirectories(Folder)
                    If Not IsYear(Path.GetFileName(YearPath)) Then Continue For
                    For Each MonthPath In IO.Directory.EnumerateDirectories(YearPath)
                        If Not IsMonth(Path.GetFileName(MonthPath)) Then Continue For
                        For Each EmlPath In IO.Directory.EnumerateFiles(MonthPath, "*.eml")
                            Legacy.Add(New KeyValuePair(Of String, MailBasket)(EmlPath, BasketPath))
                        Next
                    Next
                Next
            Next
        Catch : End Try
    End Function
    Private Shared Function IsYear(ByVal Name As String) As Boolean   ' A year folder: four digits
        ' Char.IsDigit accepts any Unicode decimal digit, and there is no range check, so "2024"
        ' and "0000" both pass.
        Return Name IsNot Nothing AndAlso Name.Length = 4 AndAlso Name.All(AddressOf Char.IsDigit)
    End Function
    Private Shared Function IsMonth(ByVal Name As String) As Boolean  ' A month folder: two digits, 01 to 12
        Dim Month As Integer
        ' Integer.TryParse reads only ASCII digits here, so a month must be "01" to "12". "7",
        ' "00" and "13" are rejected.
        Return Name IsNot Nothing AndAlso Name.Length = 2 AndAlso Name.All(AddressOf Char.IsDigit) AndAlso Integer.TryParse(Name, Month) AndAlso Month >= 1 AndAlso Month <= 12
    End Function

    ''' <summary>
    ''' Moves Source into the folder of Basket under its machine-neutral name, numbering it when the name is taken; a file already there with the same hash counts as landed. Returns the full path, or empty on failure.
    ''' </summary>
    Private Function Landed(ByVal Source As String, ByVal Basket As MailBasket) As String
        Try
            Dim Aside As String = Path.Combine(Root, MailStore.Folder(Basket))
            Directory.CreateDirectory(Aside)
            Dim Use As String = MailStore.Sound(Path.GetFileName(Source))
            For Attempt As Integer = 1 To 9
                Dim Target As String = If(Attempt = 1, Path.Combine(Aside, Use), MailStore.Spaced(Path.Combine(Aside, Use), Attempt))
                If File.Exists(Target) Then
                    ' A file with the same hash already under this name counts as landed. Source
                    ' is then not moved and stays where it was.
                    If MailStore.Hashed(Target) <> MailStore.Hashed(Source) Then Continue For  ' A different file holds the name
                    Return Target
                End If
                ' Overwrite is False, so a name taken in the meantime throws, and the Catch
                ' returns empty.
                File.Move(Source, Target)
                Return Target
            Next
        Catch : End Try
        Return ""
    End Function

    ''' <summary>
    ''' Deletes the emptied folders of the old layouts: everything under Messages, deepest first, then Messages itself, and the empty month folders in Sent and Spam with their year folder when a month was cleared.
    ''' </summary>
    Private Sub Swept()
        Try
            Dim Base As String = Path.Combine(Root, "Messages")
            If Directory.Exists(Base) Then
                ' A child path is always longer than its parent, so sorting by length, longest
                ' first, empties children before their parents are tried.
                Dim Gone As List(Of String) = IO.Directory.EnumerateDirectories(Base, "*", SearchOption.AllDirectories).OrderByDescending(Function(D) D.Length).ToList()
                For Each Folder In Gone
                    Vacated(Folder)
                Next
                Vacated(Base)
            End If
            For Each BasketPath In {MailBasket.Sent, MailBasket.Spam}
                Dim Folder As String = Path.Combine(Root, MailStore.Folder(BasketPath))
                If Not Directory.Exists(Folder) Then Continue For
                For Each YearPath As String In IO.Directory.EnumerateDirectories(Folder).ToList()
                    If Not IsYear(Path.GetFileName(YearPath)) Then Continue For
                    Dim MonthsCleared As Integer = 0
                    For Each MonthPath As String In IO.Directory.EnumerateDirectories(YearPath).ToList()
                        If IsMonth(Path.GetFileName(MonthPath)) AndAlso Vacated(MonthPath) Then MonthsCleared += 1
                    Next
                    ' A year folder is tried only when one of its months was removed in this pass.
                    ' An empty year folder with no month folders is kept.
                    If MonthsCleared <> 0 Then Vacated(YearPath)
                Next
            Next
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Deletes Folder when it is empty, clearing a read-only attribute first and restoring it when the delete fails. True when deleted.
    ''' </summary>
    Private Shared Function Vacated(ByVal Folder As String) As Boolean
        Try
            ' A folder holding anything, file or folder, is kept.
            If IO.Directory.EnumerateFileSystemEntries(Folder).Any() Then Return False                      ' Not empty
            Dim Attributes As FileAttributes = IO.File.GetAttributes(Folder)
            ' The read-only attribute is cleared because it can block deleting the folder.
            If Attributes.HasFlag(FileAttributes.ReadOnly) Then IO.File.SetAttributes(Folder, Attributes And Not FileAttributes.ReadOnly)
            Try
                IO.Directory.Delete(Folder, False)
                Return True
            Catch Ex As Exception
                Try : IO.File.SetAttributes(Folder, Attributes) : Catch : End Try                           ' Put the attributes back
                Return False
            End Try

        Catch : Return False : End Try

    End Function

    ''' <summary>
    ''' Clears the index and builds it again from the files on disk: every file in the basket folders, then the loose files under Messages, for which the journal is replayed. Returns how many files were adopted.
    ''' </summary>
    Public Function Rebuild() As Integer
        Dim Done As Integer = 0
        Try
            ' All rows go first, so each file adopted below has no recorded hash to clash with and
            ' keeps its own. Flags survive only through the journal replay at the end.
            Index.Run("DELETE FROM Messages")
            Index.Run("DELETE FROM People")
            Index.Run("DELETE FROM Words")
            ' Prints of the loose files adopted below
            Dim AdoptedPaths As New HashSet(Of String)(StringComparer.Ordinal)
            Index.Batched(Sub()
                              For Each Basket In MailStore.Baskets
                                  Dim Folder As String = Path.Combine(Root, MailStore.Folder(Basket))
                                  If Not Directory.Exists(Folder) Then Continue For
                                  For Each EmlPath In IO.Directory.EnumerateFiles(Folder, "*.eml", SearchOption.AllDirectories)
                                      ' Each file is recorded in the basket whose folder it lies
                                      ' in.
                                      If Adopted(EmlPath, Basket) Then Done += 1
                                  Next
                              Next
                              ' Then the loose files of the old layout, into the Inbox
                              Dim Loose As String = Path.Combine(Root, "Messages")
                              If Directory.Exists(Loose) Then
                                  For Each EmlPath In IO.Directory.EnumerateFiles(Loose, "*.eml", SearchOption.AllDirectories)
                                      ' Loose files are recorded where they lie. Moving them into
                                      ' a basket is left to Migrate.
                                      Dim Rel As String = Taken(EmlPath, MailBasket.Inbox)
                                      If Rel <> "" Then
                                          AdoptedPaths.Add(Rel)
                                          Done += 1
                                      End If
                                  Next
                              End If
                              ' Flag lines are replayed for every print. Basket lines are replayed
                              ' only for the loose files adopted above, because files in basket
                              ' folders take their basket from the folder.
                              Replayed(AdoptedPaths)
                          End Sub)
            ' Taken added entries to whatever shelf existed, and that shelf no longer matches the
            ' rebuilt index.
            Tags = Nothing
        Catch Ex As Exception : End Try
        Return Done
    End Function

    ''' <summary>
    ''' Records the file at FullPath in the index in Basket; True when recorded. With Guessing, a known row keeps its own basket; with Leaving, a file whose row already points at another existing file is not recorded.
    ''' </summary>
    Public Function Adopted(ByVal FullPath As String, ByVal Basket As MailBasket, Optional ByVal Guessing As Boolean = False, Optional ByVal Leaving As Boolean = False) As Boolean
        Return Taken(FullPath, Basket, Guessing, Leaving) <> ""
    End Function
    Private Function Taken(ByVal FullPath As String, ByVal Basket As MailBasket, Optional ByVal Guessing As Boolean = False, Optional ByVal Leaving As Boolean = False) As String
        Try
            ' The rename comes first so that the relative path stored in the index and the shelf
            ' entry both use the neutral name.
            FullPath = Soundly(FullPath)                                       ' Machine-neutral name first
            Dim Loaded As MimeKit.MimeMessage
            ' FileShare.Read lets other readers open the file meanwhile but keeps writers out
            ' while it is parsed.
            Using S As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Loaded = MimeKit.MimeMessage.Load(S)
            End Using
            If Loaded Is Nothing Then Return ""
            Dim Info As New FileInfo(FullPath)
            ' Received comes from the file's last write time, not from the message's headers.
            Dim Summary As New MailSummary With {.ToLine = Loaded.To.ToString(), .CcLine = Loaded.Cc.ToString(), .Received = Info.LastWriteTime, .Bytes = Info.Length, .Basket = Basket}
            MailStore.Described(Loaded.Headers, Summary, Account.Host)
            ' A body that cannot be read leaves BodyText blank rather than stopping the adoption.
            Try : Summary.BodyText = Loaded.TextBody : Catch : End Try   ' Reads the body of the mail
            Summary.Print = MailStore.Printed(Summary, "")
            Dim Recorded As MailRow = Index.Row(Summary.Print)
            If Guessing AndAlso Recorded IsNot Nothing Then Summary.Basket = Recorded.Basket ' A known row keeps its basket
            Dim Rel As String = GetRelativePath(Root, FullPath)
            ' The row already points at another file that exists; this one is left alone
            If Leaving AndAlso Recorded IsNot Nothing AndAlso Recorded.Present AndAlso Recorded.Path <> "" AndAlso Not String.Equals(Recorded.Path, Rel, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(Path.Combine(Root, Recorded.Path)) Then Return ""
            ' A hash that differs from the recorded one is not stored
            Dim Sha As String = MailStore.Hashed(FullPath)
            Dim Current As MailKept = Index.Kept(Summary.Print)
            If Current IsNot Nothing AndAlso Current.Sha <> "" AndAlso Not String.Equals(Current.Sha, Sha, StringComparison.OrdinalIgnoreCase) Then Sha = ""
            ' Surrounding spaces and every leading or trailing angle bracket are stripped before
            ' lowering, so "<AbC@Host>" gives "abc@host". A missing Message-ID gives an empty key.
            Dim ThreadKey As String = (If(Loaded.MessageId, "").Trim().Trim("<"c, ">"c)).ToLowerInvariant()
            Index.Remember(Summary, Rel, True, Sha, ThreadKey)
            If Loaded.Attachments IsNot Nothing AndAlso Loaded.Attachments.Any() Then Index.Mark(Summary.Print, MailMark.HasAttachment, True)  ' The message has attachments
            ' Shelved does nothing until the shelf is built.
            Shelved(Summary.Print, FullPath)
            Return Summary.Print
        Catch : Return "" : End Try
    End Function

    ''' <summary>
    ''' Replays the journal on the index: basket moves only for the prints in Legacy, flag changes for every print.
    ''' </summary>
    Private Sub Replayed(ByVal Legacy As ISet(Of String))
        Try
            If Not File.Exists(JournalPath) Then Return
            For Each Line In File.ReadAllLines(JournalPath, Encoding.UTF8)
                Dim Columns As String() = Line.Split(ControlChars.Tab)
                ' Only lines with exactly three tab-separated columns count. A value holding a tab
                ' makes its line be skipped.
                If Columns.Length <> 3 Then Continue For
                Dim Print As String = Columns(0)
                If Print = "" Then Continue For
                If Columns(1) = BasketKind Then
                    Dim Value As Integer
                    If Legacy IsNot Nothing AndAlso Legacy.Contains(Print) AndAlso Integer.TryParse(Columns(2), Value) Then Index.Move(Print, CType(Value, MailBasket))
                ElseIf Columns(1) = FlagKind Then
                    Dim Parts As String() = Columns(2).Split("="c)
                    Dim Bit As Integer
                    ' Any value other than "1" clears the bit. Lines are applied in file order, so
                    ' the last change to a bit wins.
                    If Parts.Length = 2 AndAlso Integer.TryParse(Parts(0), Bit) Then Index.Mark(Print, Bit, Parts(1) = "1")
                End If
            Next
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Closes the index and drops the shelf.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A failure closing the index does not stop the shelf from being dropped.
        Try : Index.Dispose() : Catch : End Try
        Tags = Nothing
        GC.SuppressFinalize(Me)
    End Sub
End Class
