Imports FenreVel

''' <summary>A folder in the dark - the Forms-directed core of a
''' <see cref="System.IO.FileSystemWatcher"/>. A tab files away
''' at once giving a property sheet seen, the sheet's owner
''' <c>Control</c>, and the act to be played when what lies in that
''' folder changes. Each file moved or deleted there is
''' declared on the <see cref="FileChanges"/> master, so that other
''' panes that know those files act likewise. It settles each
''' notice apart, dropping those not for <see cref="Matters"/>, and
''' deals with them on the host window.</summary>
Public NotInheritable Class FolderEars
    Implements IDisposable

    Private ReadOnly Owner As System.Windows.Forms.Control
    Private ReadOnly Act As System.Action
    Private Ears As System.IO.FileSystemWatcher = Nothing
    ''' <summary>
    ''' The 500 ms countdown is restarted by every poke, so the act runs only after the folder has
    ''' been quiet for half a second. A Windows Forms timer ticks on the UI thread.
    ''' </summary>
    Private ReadOnly Settling As New System.Windows.Forms.Timer With {.Interval = 500}
    ''' <summary>
    ''' Each entry is (old path, new path) for a rename, or (path, "") for a delete. Watcher threads
    ''' fill it and the UI thread drains it, so every access locks it.
    ''' </summary>
    Private ReadOnly Noted As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
    Public Sub New(ByVal NewOwner As System.Windows.Forms.Control, ByVal NewAct As System.Action)
        Owner = NewOwner
        Act = NewAct
        FileChanges.Listening()
        AddHandler Settling.Tick, AddressOf Settling_Tick
    End Sub
    ''' <summary>Whether a noted change meant the pane's file sheet show obsolete;
    ''' read it to know whether to tell the user, and reset it to <c>False</c>
    ''' once shown the page grown.</summary>
    Public Property Stale As Boolean = False
    Private _Hearing As String = ""
    ''' <summary>The folder being heard - "" when at ease.</summary>
    Public ReadOnly Property Hearing As String
        Get
            Return _Hearing
        End Get
    End Property
    ''' <summary>Have the watcher hear FolderPath - no more why the folder died,
    ''' so cope. Stops what was heard before, that the worry be not doubled.
    ''' A bad path, or one not there, leaves it in peace instead ...</summary>
    Public Sub Watch(ByVal FolderPath As String, Optional ByVal Deep As Boolean = False)
        ' Stopping first means at most one watcher is ever live. A bad path therefore also ends
        ' the watch on the previous folder.
        Stop_()
        Try
            If String.IsNullOrWhiteSpace(FolderPath) OrElse Not System.IO.Directory.Exists(FolderPath) Then Return
            Ears = New System.IO.FileSystemWatcher(FolderPath) With {
                .NotifyFilter = System.IO.NotifyFilters.FileName Or System.IO.NotifyFilters.DirectoryName _
                    Or System.IO.NotifyFilters.Attributes Or System.IO.NotifyFilters.Size _
                    Or System.IO.NotifyFilters.LastWrite,
                .IncludeSubdirectories = Deep,
                .InternalBufferSize = 65536
            }
            AddHandler Ears.Created, AddressOf Heard
            AddHandler Ears.Deleted, AddressOf Heard
            AddHandler Ears.Changed, AddressOf Heard
            AddHandler Ears.Renamed, AddressOf Heard
            AddHandler Ears.Error, AddressOf Missed
            ' Raising is enabled only after every handler is attached, so no early notice arrives
            ' unhandled.
            Ears.EnableRaisingEvents = True
            ' Hearing is set only once the watcher is running. Any failure before this leaves it
            ' "".
            _Hearing = FolderPath
        Catch ex As System.Exception
            Stop_()
        End Try
    End Sub
    ''' <summary>Stop hearing that which this has.</summary>
    Public Sub Stop_()
        Try
            If Ears IsNot Nothing Then
                Ears.EnableRaisingEvents = False
                Ears.Dispose()
            End If
        Catch ex As System.Exception
        End Try
        ' Cleared even if Dispose threw, so a broken watcher is never kept.
        Ears = Nothing
        _Hearing = ""
    End Sub
    ''' <summary>A name to pay no mind to - a creak of ours or a Mailbox's own,
    ''' a desktop.ini or Thumbs.db, a scrap of a Word file left open, a leftover
    ''' temp or download half done ...</summary>
    Private Shared Function Ignored(ByVal Name As String) As Boolean
        ' An empty or missing name is not filtered out.
        If String.IsNullOrEmpty(Name) Then Return False
        Dim File As String = System.IO.Path.GetFileName(Name)
        If SettingsFiles.IsOurs(File) Then Return True
        If MailAccount.IsBookkeeping(File) Then Return True
        If File.Equals("desktop.ini", System.StringComparison.OrdinalIgnoreCase) Then Return True
        If File.Equals("Thumbs.db", System.StringComparison.OrdinalIgnoreCase) Then Return True
        If File.StartsWith("~$") Then Return True
        Select Case System.IO.Path.GetExtension(File).ToLowerInvariant()
            Case ".tmp", ".part", ".crdownload"
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Read from watcher threads and set from the UI, so Doesnt copies it once before calling it.
    ''' </summary>
    Private _Matters As System.Func(Of String, Boolean) = Nothing
    ''' <summary>What it is this folder is kept to turn away. Given a path, it is
    ''' true when taking care of that path matters to those ears - set it to
    ''' the folder's own click meaning. Each change and each rename
    ''' landing, the losing old and the landing new - is drawn for it, and
    ''' dropped when it cares for neither, that a click not cared for pokes not
    ''' a pane none have back ...</summary>
    Public Property Matters As System.Func(Of String, Boolean)
        Get
            Return _Matters
        End Get
        Set(ByVal value As System.Func(Of String, Boolean))
            _Matters = value
        End Set
    End Property
    ''' <summary>Whether this is less than sure that the path it asks about does
    ''' not matter - with no <see cref="Matters"/> set, it never is.</summary>
    Private Function Doesnt(ByVal Path As String) As Boolean
        Dim Cares As System.Func(Of String, Boolean) = Matters
        ' With no filter, or a filter that throws, the path counts as mattering. Doubt therefore
        ' errs toward reporting.
        If Cares Is Nothing Then Return False
        Try
            Return Not Cares(Path)
        Catch ex As System.Exception
            Return False
        End Try
    End Function
    ''' <summary>A change heard in the folder - noted off to it, the meaning seen,
    ''' and the host window poked into facing it ...</summary>
    Private Sub Heard(ByVal sender As System.Object, ByVal e As System.IO.FileSystemEventArgs)
        ' This runs on a watcher thread, not the UI thread. Only the lock, the flag and Poke's
        ' BeginInvoke reach shared state.
        Dim Moved As System.IO.RenamedEventArgs = TryCast(e, System.IO.RenamedEventArgs)
        If Ignored(e.Name) AndAlso (Moved Is Nothing OrElse Ignored(Moved.OldName)) Then Return
        ' A rename is dropped only when both names are ignored. A rename with one ignored side still
        ' marks the view stale, but is not announced as a move.
        Dim Quiet As Boolean = Moved IsNot Nothing AndAlso (Ignored(e.Name) OrElse Ignored(Moved.OldName))
        ' A drawing not caring for what is changed meant nothing here, let it pass ...
        If Moved IsNot Nothing Then
            ' A rename is kept when either side matters, so a move into or out of what matters is
            ' seen.
            If Doesnt(Moved.FullPath) AndAlso Doesnt(Moved.OldFullPath) Then Return
        ElseIf Doesnt(e.FullPath) Then
            Return
        End If
        ' A head lying changed is only familiar gone - a folder's stat can well shift,
        ' a quiet happening not needful to tell. A file's head is a file's own life,
        ' a live change to be sent onwards ...
        If e.ChangeType = System.IO.WatcherChangeTypes.Changed Then
            Try
                ' A folder's own Changed notice is dropped while the folder exists. One already
                ' gone fails Exists and still goes through.
                If System.IO.Directory.Exists(e.FullPath) Then Return
            Catch ex As System.Exception
            End Try
        End If
        Try
            SyncLock Noted
                ' Only renames and deletes are queued for announcing. Creates and content changes
                ' only mark the view stale.
                If Moved IsNot Nothing AndAlso Not Quiet Then
                    ' A move, the losing old before the landing new - a pair, the one
                    ' said before the other, that a mid-head burst fall to them but once,
                    ' and so to, past the Relocated heard, what tracks them ...
                    Noted.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Moved.OldFullPath, Moved.FullPath))
                ElseIf e.ChangeType = System.IO.WatcherChangeTypes.Deleted Then
                    Noted.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(e.FullPath, ""))
                End If
            End SyncLock
        Catch ex As System.Exception
        End Try
        Stale = True
        Poke()
    End Sub
    ''' <summary>Say to those nose in the folder heard all, the changes noted -
    ''' pitched back to those homed in what is spoke of, that a file opened take
    ''' the change as one of its own. A file in place meant one moved in, AFTER
    ''' - else one gone, the grave of the other said on ...</summary>
    Private Sub Announced()
        Dim Heard As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        SyncLock Noted
            If Noted.Count = 0 Then Return
            ' Copying and clearing under the lock lets FileChanges be called with the lock
            ' released. Notices arriving meanwhile go to the next batch.
            Heard = New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))(Noted)
            Noted.Clear()
        End SyncLock
        For Each Said As System.Collections.Generic.KeyValuePair(Of String, String) In Heard
            Try
                If Said.Value = "" Then
                    ' A going - named only when gone ALL, a bouncing delete answered by a
                    ' returned head, not away ...
                    If Not System.IO.File.Exists(Said.Key) AndAlso Not System.IO.Directory.Exists(Said.Key) _
                    Then FileChanges.Removed(Said.Key)
                ElseIf System.IO.File.Exists(Said.Value) OrElse System.IO.Directory.Exists(Said.Value) Then
                    FileChanges.Relocated(Said.Key, Said.Value)
                End If
            Catch ex As System.Exception
            End Try
        Next
    End Sub
    ''' <summary>The watcher in a bad way - its buffer overrun and heads drifted off.
    ''' Know of a sheet gone meaningless, but not the fit head beneath, reset ...</summary>
    Private Sub Missed(ByVal sender As System.Object, ByVal e As System.IO.ErrorEventArgs)
        ' An overflow loses notices, so some moves may never be announced. Marking stale still
        ' forces a full refresh.
        Stale = True
        Poke()
    End Sub
    ''' <summary>Send the window a word, waiting on itself for the reason to show
    ''' it, seen nor dropped to bits - as busing itself until the others have said
    ''' all with the sheet what they mean, but that they have done.</summary>
    Private Sub Poke()
        Try
            If Owner Is Nothing OrElse Owner.IsDisposed Then Return
            ' The Control itself, or when its handle not yet be made - the window that
            ' holds it, for the window stretches it to fill itself out at last ...
            Dim SendTo As System.Windows.Forms.Control = If(Owner.IsHandleCreated, Owner, Owner.FindForm)
            If SendTo Is Nothing OrElse SendTo.IsDisposed OrElse Not SendTo.IsHandleCreated Then Return
            ' Marshalled onto the UI thread, so Settling and Since are only ever touched there.
            SendTo.BeginInvoke(New System.Action(Sub()
                                                     ' A stopped timer means this is the first poke of a
                                                     ' burst, so the burst's start is recorded.
                                                     If Not Settling.Enabled Then Since = System.DateTime.UtcNow
                                                     ' With changes every 200 ms the timer alone would
                                                     ' never fire. Once a burst reaches 3 s, the tick
                                                     ' runs at once. The timer is then stopped, so the
                                                     ' next poke starts a new burst.
                                                     If System.DateTime.UtcNow - Since > System.TimeSpan.FromSeconds(3) Then
                                                         ' Three heats settle not, a folder unending the noise of itself - let some be seen,
                                                         ' and let go the next at once after, as one pushing through the crowd - rather than
                                                         ' wait past all, and not give any word of that which is yet about at all, to speak of ...
                                                         Settling_Tick(Nothing, System.EventArgs.Empty)
                                                     Else
                                                         ' Stop then Start restarts the full 500 ms
                                                         ' countdown.
                                                         Settling.Stop()
                                                         Settling.Start()
                                                     End If
                                                 End Sub))
        Catch ex As System.Exception
        End Try
    End Sub
    ''' <summary>When the last the Owning <see cref="PropertySheet"/> seen a long
    ''' Save that keeps it not honest - no call to go back on the page. Every
    ''' storming heat is not a noising, but the blanket hold: when it is, hold
    ''' off a little, for the Save not ours to interupt ...</summary>
    Public Shared Property Holding As System.Func(Of Boolean) = Function() Transfers.Deleting OrElse Archives.IsWorking OrElse MailChecks.Tidying OrElse FlatMoves.IsWorking
    ''' <summary>Of when the heat last stoked - <c>MinValue</c> when none taken.</summary>
    Private Since As System.DateTime = System.DateTime.MinValue
    Private Sub Settling_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Stopped first, so the timer cannot tick again while the act runs.
        Settling.Stop()
        ' Those celebrating the change, what is a live ear to turn to go to work - no
        ' matter if the page thought stale is about to leave sight, or already left it
        ' - by then the folder can well be the other folder ...
        Announced()
        If Stale Then
            ' By another's call, in the middle of a digging long Save that keeps it not
            ' honest - the beat to wait less acute, until it comes to stand ...
            Try
                If Holding IsNot Nothing AndAlso Holding.Invoke() Then
                    ' Retried every 500 ms while held. Stale stays True, and Since is not reset.
                    Settling.Start()
                    Return
                End If
            Catch ex As System.Exception
                ' No telling that Keeps it honest - assumed not now, the one to go.
            End Try
            Try
                ' A hidden owner keeps Stale True, so Shown performs the refresh later.
                If Owner Is Nothing OrElse Owner.IsDisposed OrElse Not Owner.Visible Then Return
            Catch ex As System.Exception
                Return
            End Try
            ' Off to them - to keep at the command longer were to let the Stale push on
            ' unseen - be what they be, whether as a guarded change, or a sheet gone ...
            Stale = False
            Try
                Using Ledger.Timing("folder change answered")
                    Act()
                End Using
            Catch ex As System.Exception
            End Try
        End If
    End Sub
    ''' <summary>Hand the Owner over to the Act - for the Act to deal with the
    ''' heard heats itself, and to not cost it a show when next brought in sight,
    ''' finding itself in a change not dealt with ...</summary>
    Public Sub Shown()
        ' Acts only if a change was left unanswered while the owner was hidden.
        If Not Stale Then Return
        Stale = False
        Try
            Act()
        Catch ex As System.Exception
        End Try
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The watcher is stopped before the timer is disposed, so no new pokes arrive for a
        ' disposed timer.
        Stop_()
        Try
            Settling.Dispose()
        Catch ex As System.Exception
        End Try
    End Sub
End Class
