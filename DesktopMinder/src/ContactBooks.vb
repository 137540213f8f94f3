Imports FenreVel

''' <summary>
''' Every contact book open anywhere in the app.  <see cref="FenreVel.ContactList"/>
''' is opened from one file and kept in sync with it, so all users of a book must share one
''' instance: tables built later must hold the instance, and imports and edits have to reach
''' them.  So there is one instance per file, and every table builder looks it up here
''' rather than opening its own.  Two copies of one book can only drift apart and lose one
''' another's edits.
''' </summary>
Public NotInheritable Class ContactBooks
    Public Const GoogleContacts As String = "https://contacts.google.com/"
    Private Shared ReadOnly Gate As New Object

    ''' <summary>
    ''' Keys are full paths compared without regard to case, so two spellings of one file that
    ''' differ only in case share one instance.
    ''' </summary>
    Private Shared ReadOnly Opened As New Dictionary(Of String, ContactList)(StringComparer.OrdinalIgnoreCase)
    '    One instance per file.

    Private Shared Watcher As IO.FileSystemWatcher = Nothing
    Private Shared WatchingFor As String = ""
    '    Only one folder is watched at a time, and the book it reports into.  A folder has
    '    one importer; watching a second switches the first off.

    Private Shared WatchStarted As DateTime = DateTime.MinValue
    '    The watch is not left to run forever: once it has run longer than WatchPatience,
    '    the next arrival stops it instead of being brought in.

    Private Sub New()
    End Sub

    ''' <summary>
    ''' For the book at this file, opened and loaded, or nothing if the file cannot be
    ''' read.  Asking for the same file twice gives the same instance: there is only
    ''' one copy of each book in the app.
    ''' </summary>
    Public Shared Function [For](FullPath As String) As ContactList
        If String.IsNullOrWhiteSpace(FullPath) Then Return Nothing
        ' A relative path or one with ".." becomes the same key as the plain full path.
        Dim Full = IO.Path.GetFullPath(FullPath)
        SyncLock Gate
            Dim ListOpen As ContactList = Nothing
            If Opened.TryGetValue(Full, ListOpen) Then Return ListOpen
            Try
                ' Load runs before the book is stored, so a file that fails to load leaves no
                ' entry, and the next call tries it again.
                Dim List As New ContactList(Full) : List.Load()
                Opened(Full) = List
                Return List
            Catch ex As Exception
                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The instance for that file, but only if something already opened it: the answer
    ''' when the book must not be opened just for that.
    ''' </summary>
    Public Shared Function Peek(FullPath As String) As ContactList
        If String.IsNullOrWhiteSpace(FullPath) Then Return Nothing
        Try
            Dim Full = IO.Path.GetFullPath(FullPath)
            SyncLock Gate
                Dim ListOpen As ContactList = Nothing
                ' A full path still carrying a trailing separator also finds a book stored
                ' under the bare name.
                If Opened.TryGetValue(Full, ListOpen) _
                   OrElse Opened.TryGetValue(Full.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), ListOpen) Then Return ListOpen
            End SyncLock
        Catch ex As Exception
            '    A path with a character the system will not take.
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Let go of the instance for that file, so the next <see cref="[For]"/> loads it afresh.
    ''' For use when the file has been changed from outside and the open copy is stale.
    ''' </summary>
    Public Shared Sub Forget(FullPath As String)
        If String.IsNullOrWhiteSpace(FullPath) Then Return
        SyncLock Gate
            ' Removing a file that was never opened does nothing.  Whoever already holds the
            ' old instance keeps it; only later calls to For get the fresh one.
            Opened.Remove(IO.Path.GetFullPath(FullPath))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Have the book ready for a desktop, creating the book if need be, and filling an
    ''' empty book from a card file left on the desktop, with a shortcut to the book.
    ''' Empty if the desktop is not on disk, as for a copy still under the name the user
    ''' was asked to choose.
    ''' </summary>
    Public Shared Function Ready(DesktopFolder As String) As String
        Try
            If String.IsNullOrWhiteSpace(DesktopFolder) Then Return ""
            '    One book for the whole shell, in its PIM folder, shared by every desktop.
            Dim Shell = IO.Path.GetDirectoryName(DesktopFolder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
            ' A desktop at the root of a drive has no parent to keep a book in.
            If String.IsNullOrEmpty(Shell) Then Return ""
            Dim BookFile = ContactList.ReadyBook(IO.Path.Combine(Shell, "PIM", "Contacts"))
            If BookFile = "" Then Return ""
            Dim Port = IO.Path.Combine(DesktopFolder, "MyContacts.vcf")
            If IO.File.Exists(Port) Then
                Dim List = [For](BookFile)
                ' Only an empty book is filled, so a card file left on the desktop is not
                ' absorbed again each time; Absorb is not even called otherwise.  The shortcut
                ' is made only when at least one card went in.
                If List IsNot Nothing AndAlso List.IsEmpty AndAlso List.Absorb(Port) > 0 Then
                    Try
                        Dim Shortcut = IO.Path.Combine(DesktopFolder, "Contacts.lnk")
                        If Not IO.File.Exists(Shortcut) Then Shortcuts.Write(Shortcut, New Shortcuts.Link With {.Target = BookFile})
                    Catch ex As Exception
                        '   The shortcut is a comfort: the cards themselves were the job.
                    End Try
                End If
            End If
            Return BookFile
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Merge a .vcf into the open book that lives at that file.  The book handed in is
    ''' the same instance any table is holding, so the open tables see the cards arrive.
    ''' </summary>
    Public Shared Function ImportInto(ListPath As String, VcfPath As String) As MergeReport
        Try
            Dim Catalogue = [For](ListPath)
            If Catalogue Is Nothing OrElse Not IO.File.Exists(VcfPath) Then Return Nothing
            Dim Report = Catalogue.MergeFile(VcfPath)
            ' A file that adds and updates nothing leaves the book file unwritten.
            If Report.Added + Report.Updated > 0 Then Catalogue.Save()
            Return Report
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Raised whenever cards are brought in, to whichever open view wants to
    ''' refresh itself: the book imported into, the file that brought them, and
    ''' what went in.
    ''' </summary>
    Public Shared Event Imported(ListPath As String, VcfPath As String, Report As MergeReport)

    ''' <summary>
    ''' How long a watched folder is kept watching before it is let go.  Shortened
    ''' by whatever tests want it to lapse.
    ''' </summary>
    Public Shared Property WatchPatience As TimeSpan = TimeSpan.FromMinutes(30)

    Public Shared ReadOnly Property Watching As Boolean
        Get
            SyncLock Gate
                Return Watcher IsNot Nothing
            End SyncLock
        End Get
    End Property
    Public Shared ReadOnly Property WatchingInto As String
        Get
            SyncLock Gate
                Return If(Watcher Is Nothing, "", WatchingFor)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Watch the downloads folder, or the folder given, for an exporter dropping its
    ''' file in: while the watch lasts, a .vcf that lands there is brought into the
    ''' book at ListPath, with no dialog asking whether it should be.
    ''' </summary>
    Public Shared Function WatchDownloads(ListPath As String, Optional Folder As String = "") As Boolean
        Try
            Dim Downloads = If(Folder = "", KnownFolders.Downloads(), Folder)
            If Downloads = "" OrElse Not IO.Directory.Exists(Downloads) OrElse String.IsNullOrWhiteSpace(ListPath) Then Return False
            SyncLock Gate
                '   One folder is watched at a time: the last one asked for is
                '   the one in use.
                StopWatchingInside()
                Dim NewWatcher = New IO.FileSystemWatcher(Downloads) With
                    {.Filter = "*.vcf", .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite, .IncludeSubdirectories = False}
                AddHandler NewWatcher.Created, AddressOf Landed
                ' Renamed is handled too, so a file that arrives under another name and is
                ' then renamed to .vcf is still seen.
                AddHandler NewWatcher.Renamed, AddressOf Landed
                NewWatcher.EnableRaisingEvents = True
                Watcher = NewWatcher
                ' Stored as a full path so that Arrived can match it against the full path of
                ' the book it imported into.
                WatchingFor = IO.Path.GetFullPath(ListPath)
                ' UTC, so a change of local clock does not stretch or cut the patience.
                WatchStarted = DateTime.UtcNow
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' No folder is being watched any longer.
    ''' </summary>
    Public Shared Sub StopWatching()
        SyncLock Gate
            StopWatchingInside()
        End SyncLock
    End Sub
    Private Shared Sub StopWatchingInside()
        If Watcher Is Nothing Then Return
        Try
            Watcher.EnableRaisingEvents = False
            Watcher.Dispose()
        Catch ex As Exception
        End Try
        Watcher = Nothing : WatchingFor = ""
    End Sub

    Private Shared Sub Landed(sender As Object, e As IO.FileSystemEventArgs)
        Dim ListPath As String
        SyncLock Gate
            ' An event raised after the watch was stopped is ignored.
            If Watcher Is Nothing Then Return
            ' Patience is checked only when something arrives: a late file stops the watch and
            ' is not brought in.
            If DateTime.UtcNow - WatchStarted > WatchPatience Then
                StopWatchingInside()
                Return
            End If
            ' Copied under the lock, since a later WatchDownloads may change the book while
            ' the import thread runs.
            ListPath = WatchingFor
        End SyncLock
        Dim VcfPath = e.FullPath
        ' The name is checked again here, so only a name ending in .vcf, in any case, is ever
        ' imported.
        If Not VcfPath.EndsWith(".vcf", StringComparison.OrdinalIgnoreCase) Then Return
        ' The waiting is done on its own thread so the watcher's callback returns at once; a
        ' background thread does not keep the app open.
        Dim Settle As New Threading.Thread(Sub() Settled(ListPath, VcfPath)) With {.IsBackground = True, .Name = "Contacts import"}
        Settle.Start()
    End Sub

    ''' <summary>
    ''' Wait for an arriving file to be in the folder for good, not only laid down
    ''' by half, then bring it in.
    ''' </summary>
    Public Shared Sub Settled(ListPath As String, VcfPath As String)
        Try
            ' LastSeen starts at -1 so the first reading never counts as settled.  At most 61
            ' readings are taken, 250 ms apart: about 15 seconds.
            Dim LastSeen As Long = -1 : Dim Tries = 0
            Do
                ' A file deleted or moved away while waiting is not imported.
                Threading.Thread.Sleep(250) : If Not IO.File.Exists(VcfPath) Then Return
                Dim Seen = New IO.FileInfo(VcfPath).Length
                If Seen = LastSeen AndAlso Seen > 0 AndAlso Readable(VcfPath) Then Exit Do
                LastSeen = Seen : Tries += 1
            Loop While Tries <= 60
            ' A file that never settled is left alone, and the watch keeps running.
            If Tries > 60 Then Return
            Arrived(ListPath, VcfPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Bring that file into that book, and stop the watch if it was for that book: one
    ''' drop is what the watch waits for.  Raises <see cref="Imported"/>.
    ''' </summary>
    Public Shared Function Arrived(ListPath As String, VcfPath As String) As MergeReport
        Dim Report = ImportInto(ListPath, VcfPath)
        ' A failed import leaves the watch running and raises nothing.
        If Report Is Nothing Then Return Nothing
        SyncLock Gate
            If Watcher IsNot Nothing AndAlso WatchingFor.Equals(IO.Path.GetFullPath(ListPath), StringComparison.OrdinalIgnoreCase) Then StopWatchingInside()
        End SyncLock
        ' Raised on the caller's thread, which for a watched drop is the import thread, not
        ' the UI thread.
        RaiseEvent Imported(ListPath, VcfPath, Report)
        Return Report
    End Function
    Private Shared Function Readable(FullPath As String) As Boolean
        Try
            ' With FileShare.Read the open fails while another process still has the file open
            ' for writing.
            Using IO.File.Open(FullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read) : Return True : End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
