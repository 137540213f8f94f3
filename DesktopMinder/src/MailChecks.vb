Imports System.ComponentModel
Imports FenreVel

''' <summary>
''' Checks the mailboxes: collects and sorts new mail off the window's thread, never two
''' checks of one mailbox at a time. What is being done is shown through Activity and the
''' Changed event; a check that brought new mail into the inbox raises InboxReceived.
''' Also purges a mailbox's spam and deletes chosen messages from its host.
''' </summary>
Public NotInheritable Class MailChecks
  ''' <summary>What is being said has changed</summary>
  Public Shared Event Changed()

  ''' <summary>A check brought new mail into a mailbox's inbox: the folder root, the count</summary>
  Public Shared Event InboxReceived(Root As String, Count As Integer)

  ''' <summary>An automatic check is skipped for a mailbox whose last check began this recently</summary>
  Private Shared ReadOnly NotSooner As TimeSpan = TimeSpan.FromMinutes(2)

  ''' <summary>When each mailbox last began a check (folder root, UTC)</summary>
  Private Shared ReadOnly Began As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>Guards Began and Active</summary>
  Private Shared ReadOnly Gate As New Object

  ''' <summary>Mailboxes a check is running for right now</summary>
  Private Shared ReadOnly Active As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>One judgment engine per mailbox, kept for as long as the folder is open</summary>
  Private Shared ReadOnly Judgments As New Dictionary(Of String, MailJudgment)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>Where results are brought back, the window's own thread</summary>
  Private Shared Context As System.Threading.SynchronizationContext = Nothing

  ''' <summary>What it is doing now</summary>
  Private Shared Said As String = ""

  ''' <summary>Milliseconds a result stays on the status line</summary>
  Private Const Lingers = 25000

  ''' <summary>When it goes off, a result is cleared from the status line</summary>
  Private Shared WithEvents Fading As Timer = Nothing

  ''' <summary>When each mailbox last began a spam purge (folder root, UTC)</summary>
  Private Shared ReadOnly Purged_ As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>How long to wait before purging a given mailbox's spam again</summary>
  Private Shared ReadOnly PurgeNotSooner As TimeSpan = TimeSpan.FromMinutes(5)

  ''' <summary>How a sweep throws a file away: to the recycle bin</summary>
  Public Shared Disposal As New Func(Of String, Boolean)(AddressOf Recycled)

  Private Const Agreed As String = "MoveAgreed"

  Private Const ModeSeen As String = "ModeSeen"

  ''' <summary>Milliseconds between progress lines in the log</summary>
  Private Const ProgressEvery As Long = 5000

  ''' <summary>Size at which the log is set aside and begun again</summary>
  Private Const LogLimit As Long = 1048576

  ''' <summary>Guards the log file</summary>
  Private Shared ReadOnly LogGate As New Object

  ''' <summary>What the status line says this minute; empty when there is nothing to say</summary>
  Public Shared ReadOnly Property Activity() As String
    Get
      Return Said
    End Get
  End Property

  ''' <summary>Whether a check or other work is running for this mailbox</summary>
  Public Shared Function IsRunning(Root As String) As Boolean
    If String.IsNullOrWhiteSpace(Root) Then Return False
    SyncLock Gate
      Return Active.Contains(Root.TrimEnd(IO.Path.DirectorySeparatorChar))
    End SyncLock
  End Function

  ''' <summary>The opened mail port of a mailbox that has a host, a user name and a sign-in on
  ''' this computer; else Nothing</summary>
  Public Shared Function Reached(Known As MailAccount) As IMailPort
    Try
      If Known Is Nothing Then Return Nothing
      ' VB's = treats Nothing as equal to "", so a missing Host or Username also gives Nothing.
      If Known.Host = "" OrElse Known.Username = "" Then Return Nothing
      If Not Known.SignedIn() Then Return Nothing
      Return Known.Opened()
    Catch ex As Exception
      ' Any failure to sign in or open is reported to callers the same way as having no password.
      Return Nothing
    End Try
  End Function

  ''' <summary>What to call a mailbox in what is said about it: the mailbox's own name, else its
  ''' address, else the bare folder name</summary>
  Public Shared Function Called(Known As MailAccount, Root As String) As String
    If Known IsNot Nothing Then
      If Known.DisplayName <> "" Then Return Known.DisplayName
      If Known.Address <> "" Then Return Known.Address
    End If
    ' Without TrimEnd, GetFileName of "C:\Mail\Box\" would be empty; with it, the result is "Box".
    Return IO.Path.GetFileName(If(Root, "").TrimEnd(IO.Path.DirectorySeparatorChar))
  End Function

  ''' <summary>The one judgment engine for this mailbox, made when it is first asked for and kept
  ''' for as long as the folder is open. A kept one without an address book is made again once
  ''' the book near the folder can be read.</summary>
  Public Shared Function Judgment(Root As String, Known As MailAccount) As MailJudgment
    ' Root must not be Nothing here. Trimming the end separator makes "C:\Mail\Box\" and
    ' "C:\Mail\Box" one key.
    Dim Key = Root.TrimEnd(IO.Path.DirectorySeparatorChar)
    Dim Existing As MailJudgment = Nothing
    SyncLock Gate
      Judgments.TryGetValue(Key, Existing)
    End SyncLock
    If Existing IsNot Nothing Then
      ' A kept engine is replaced only when it has no book and a book can now be read. Otherwise
      ' the existing one is returned without calling MailJudgment again.
      If Existing.Book IsNot Nothing OrElse Not BookReadable(Key) Then Return Existing
    End If
    Context = If(Threading.SynchronizationContext.Current, Context)
    Dim Made As New MailJudgment(Known, ContactBooks.For(MailJudgment.ContactsNear(Key)), "")
    SyncLock Gate
      Judgments(Key) = Made
    End SyncLock
    ' Follow changes to the address book near this folder
    MailContacts.Watch(Key, Made)
    Return Made
  End Function

  ''' <summary>Whether an address book near this folder can be found and loaded</summary>
  Private Shared Function BookReadable(Key As String) As Boolean
    Try
      Dim Near = MailJudgment.ContactsNear(Key)
      Return Near <> "" AndAlso ContactBooks.For(Near) IsNot Nothing
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>Lets a mailbox's judgment go, for a folder that is no longer open, and stops
  ''' following its address book.</summary>
  Public Shared Sub Forget(Root As String)
    If String.IsNullOrWhiteSpace(Root) Then Return
    MailContacts.Unwatch(Root.TrimEnd(IO.Path.DirectorySeparatorChar))
    SyncLock Gate
      Judgments.Remove(Root.TrimEnd(IO.Path.DirectorySeparatorChar))
    End SyncLock
  End Sub

  ''' <summary>Takes hold of a mailbox -- and nothing else may take it while it is held</summary>
  Public Shared Function Hold(Root As String) As Boolean
    If String.IsNullOrWhiteSpace(Root) Then Return False
    SyncLock Gate
      ' HashSet.Add returns False when the mailbox is already held, so only one caller gets True.
      Return Active.Add(Root.TrimEnd(IO.Path.DirectorySeparatorChar))
    End SyncLock
  End Function

  ''' <summary>
  ''' Frees a mailbox taken by Hold. Releasing one that is not held does nothing.
  ''' </summary>
  Public Shared Sub Release(Root As String)
    If String.IsNullOrWhiteSpace(Root) Then Return
    SyncLock Gate
      Active.Remove(Root.TrimEnd(IO.Path.DirectorySeparatorChar))
    End SyncLock
  End Sub

  ''' <summary>Purges a mailbox's spam in the background, if the mailbox is free and was not
  ''' purged in the last few minutes. A mailbox that leaves its mail on its host is not purged.
  ''' When something was purged, the result is said and AfterChange runs on the caller's thread.</summary>
  Public Shared Sub PurgeSpam(Root As String, AfterChange As Action)
    If String.IsNullOrWhiteSpace(Root) Then Return
    Dim Key = Root.TrimEnd(IO.Path.DirectorySeparatorChar)
    Dim Taken = False
    Try
      Dim Account = MailAccount.Read(Key)
      If Account Is Nothing OrElse Account.LeaveOnServer Then Return
      SyncLock Gate
        Dim Last As DateTime = Nothing
        ' A purge that is refused because the mailbox is held is not stamped. Only a purge that
        ' takes hold counts toward PurgeNotSooner.
        If Purged_.TryGetValue(Key, Last) AndAlso DateTime.UtcNow - Last < PurgeNotSooner Then Return
      End SyncLock
      If Not Hold(Key) Then Return
      Taken = True
      SyncLock Gate
        Purged_(Key) = DateTime.UtcNow
      End SyncLock
      Dim Name As String = Called(Account, Key)
      ' This local hides the shared Context. It is the caller's thread at call time; when that is
      ' Nothing, Done runs on the worker thread.
      Dim Context = Threading.SynchronizationContext.Current
      ' The delegate is read once here, so changing Disposal later does not affect a purge already
      ' queued.
      Dim Binned = Disposal
      Task.Run(Sub()
                 Dim Report As TidyReport = Nothing
                 Try
                   Using Folder = Mailbox.Open(Key)
                     If Folder IsNot Nothing Then Report = MailTidy.PurgeSpam(Folder, Folder.Account, Binned)
                   End Using
                 Catch ex As Exception
                 End Try
                 ' The purge frees the mailbox on the worker thread, whatever the report, before
                 ' any result is posted.
                 Release(Key)
                 If Report IsNot Nothing AndAlso Report.Purged <> 0 Then
                   Dim Done = New Action(Sub()
                                           Try
                                             Say(Name & ": " & Report.Summary, True)
                                             If AfterChange IsNot Nothing Then AfterChange()
                                           Catch ex As Exception
                                           End Try
                                         End Sub)
                   If Context Is Nothing Then
                     Done()
                   Else
                     Context.Post(Sub(State) Done(), Nothing)
                   End If
                 End If
               End Sub)
      ' Taken is cleared only once the task is queued: from here on the task frees the mailbox, so
      ' Finally must not. If Task.Run throws, Finally still frees it.
      Taken = False
    Catch ex As Exception
    Finally
      If Taken Then Release(Key)
    End Try
  End Sub

  ''' <summary>Puts a result on the status line from any thread</summary>
  Friend Shared Sub TellFromAnywhere(What As String)
    Post(Sub() Say(What, True))
  End Sub

  ''' <summary>Checks a mailbox at the user's asking: collects and sorts its new mail off the
  ''' window's thread</summary>
  Public Shared Sub Check(Root As String, Owner As Control, AfterChange As Action)
    Check(Root, Owner, AfterChange, False)
  End Sub

  ''' <summary>An automatic check: skipped without a word if one is running or began too
  ''' recently for this mailbox, and never asks the user anything</summary>
  Public Shared Sub CheckAutomatically(Root As String, Owner As Control, AfterChange As Action)
    Check(Root, Owner, AfterChange, True)
  End Sub

  ''' <summary>The check itself</summary>
  Private Shared Sub Check(Root As String, Owner As Control, AfterChange As Action, Automatic As Boolean)
    If String.IsNullOrWhiteSpace(Root) Then Return
    Dim Key = Root.TrimEnd(IO.Path.DirectorySeparatorChar)
    Dim Taken = False, Begun = False
    Dim Host = ""
    Try
      Dim Account = MailAccount.Read(Key)
      If Account Is Nothing Then
        Say("That folder does not have a mailbox's settings in it.", True)
        Return
      End If
      Host = Account.Host
      Dim Name As String = Called(Account, Key)
      ' The port is opened on the caller's thread before the mailbox is held. A mailbox with no
      ' sign-in gets no Began stamp, so every automatic check reports it again.
      Dim Reach As IMailPort = Reached(Account)
      ' No password on this computer: an automatic check says so on the status line, an
      ' asked-for one in a message box
      If Reach Is Nothing Then
        Noted(Name & ": " & If(Automatic, "automatic", "asked-for") & " check not begun: no password for it on this computer")
        If Automatic Then
          Say(Name & ": mail was not checked because there is no password for it on this computer. Choose Mail, then Sign In.", True)
        Else
          MessageBox.Show(GeneralCommands.Window_(Owner), "There is no password for " & Name & " on this computer, so its mail cannot be collected." & vbCrLf & vbCrLf & "Choose Mail, then Sign In -- or right-click the mailbox and choose Sign In.", "Check Mail", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return
      End If
      ' The test and the Add happen under one lock, so two checks of one mailbox can never both
      ' get past this point. Began is stamped only for a check that really starts.
      SyncLock Gate
        If Active.Contains(Key) Then
          ' Already running: only an asked-for check gets an answer
          If Not Automatic Then
            Noted(Name & ": asked-for check not begun: one is already running, or its mail is being sorted")
            Say(Name & ": mail is already being collected.", False)
          End If
          Return
        End If
        Dim LastBegan As DateTime = Nothing
        ' An automatic check waits until the last one began long enough ago
        If Automatic AndAlso Began.TryGetValue(Key, LastBegan) AndAlso DateTime.UtcNow - LastBegan < NotSooner Then Return
        Active.Add(Key)
        Taken = True
        Began(Key) = DateTime.UtcNow
      End SyncLock
      ' The window's thread is remembered for Post. If keeps the earlier one when this is called
      ' from a thread without a SynchronizationContext.
      Context = If(Threading.SynchronizationContext.Current, Context)
      Dim Judged As MailJudgment = Judgment(Key, Account)
      Dim Mode As SweepMode = SweepFor(Account, Name, Owner, Automatic)
      Noted(Name & ": " & If(Automatic, "automatic", "asked-for") & " check begun at " & Host & If(Mode = SweepMode.Live, ", moving from host", ", leaving the host's copies"))
      Say(Name & ": looking for new mail...")
      Task.Run(Sub() Work(Key, Name, Host, Reach, Judged, Mode, AfterChange))
      Begun = True
    Catch ex As Exception
      Noted("check could not begin for " & Key & ": " & ex.Message)
      ' Begun becomes True right after Task.Run, so the mailbox is freed here only when no Work
      ' was queued. Freeing it after Work started would let a second check run alongside the
      ' first.
      If Taken AndAlso Not Begun Then
        SyncLock Gate
          Active.Remove(Key)
        End SyncLock
      End If
      Say("Could not check mail: " & ex.Message & GoogleKeyAdvice(Host, ex.Message), True)
    End Try
  End Sub

  ''' <summary>What to do with the host's copies of collected mail: move them off the host when
  ''' sweeping is on, the host is not Google's and the mailbox does not leave its mail on the
  ''' host; else leave them</summary>
  Private Shared Function SweepFor(Known As MailAccount, Name As String, Owner As Control, Optional Automatic As Boolean = False) As SweepMode
    Try
      If Not Mailboxes.Sweeping Then Return SweepMode.Off
      ' Google's hosts are never swept, even with sweeping on.
      If Pop3Transport.Googles(Known.Host) Then Return SweepMode.Off
      If Known.LeaveOnServer Then Return SweepMode.Off
      Return SweepMode.Live
    Catch ex As Exception
      Return SweepMode.Off
    End Try
  End Function

  ''' <summary>Deletes the chosen messages' copies from the host, after the user confirms. The
  ''' copies on this computer stay.</summary>
  Public Shared Sub RemoveFromHost(Root As String, Files As IList(Of String), Owner As Control, AfterChange As Action)
    If String.IsNullOrWhiteSpace(Root) OrElse Files Is Nothing Then Return
    Dim Key = Root.TrimEnd(IO.Path.DirectorySeparatorChar)
    Dim Taken = False, Begun = False
    Try
      Dim Account = MailAccount.Read(Key)
      If Account Is Nothing Then Return
      Dim Name As String = Called(Account, Key)
      If Files.Count = 0 Then
        Say(Name & ": there are no messages here to take off the host.", True)
        Return
      End If
      Dim Reach As IMailPort = Reached(Account)
      If Reach Is Nothing Then
        MessageBox.Show(GeneralCommands.Window_(Owner), "There is no password for " & Name & " on this computer, so the host cannot be reached." & vbCrLf & vbCrLf & "Choose Mail, then Sign In -- or right-click the mailbox and choose Sign In.", "Delete from Host", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return
      End If
      ' No is the default button, and anything but Yes ends here without a change.
      If MessageBox.Show(GeneralCommands.Window_(Owner), "Delete " & Files.Count.ToString() & If(Files.Count = 1, " message", " messages") & " from " & If(Account.Host <> "", Account.Host, "the host") & "?" & vbCrLf & vbCrLf & "The copies on this computer stay where they are. A message that is not safely here is left on the host." & vbCrLf & "This cannot be undone.", "Delete from Host", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
      ' The confirmation comes before the lock, so a check may have begun while the dialog was
      ' open. That is why the test is here and not earlier.
      SyncLock Gate
        ' A check that has hold of the mailbox is rewriting its files
        If Active.Contains(Key) Then
          Say(Name & ": mail is being collected just now. Try again in a moment.", False)
          Return
        End If
        Active.Add(Key)
        Taken = True
      End SyncLock
      Context = If(Threading.SynchronizationContext.Current, Context)
      Say(Name & ": asking the host to delete " & Files.Count.ToString() & If(Files.Count = 1, " message", " messages") & "...")
      ' The new list keeps the task apart from later changes the caller makes to Files.
      Dim Picks As List(Of String) = Enumerable.ToList(Files)
      Task.Run(Sub() Removing(Key, Name, Reach, Picks, AfterChange))
      Begun = True
    Catch ex As Exception
      If Taken AndAlso Not Begun Then
        SyncLock Gate
          Active.Remove(Key)
        End SyncLock
      End If
      Say("Could not take the messages off the host: " & ex.Message, True)
    End Try
  End Sub

  ''' <summary>Does the host-delete off the window's thread, then frees the mailbox and says
  ''' the result on the window's thread</summary>
  Private Shared Sub Removing(Key As String, Name As String, Reach As IMailPort, Files As List(Of String), AfterChange As Action)
    Dim Report As SweepReport = Nothing
    Dim Found As String = ""
    Try
      Using Folder = Mailbox.Open(Key)
        If Folder Is Nothing Then
          Found = "the mailbox could not be opened" & If(Mailbox.WhyNot <> "", " (" & Mailbox.WhyNot & ")", "") & "."
        Else
          ' The index names messages by their path relative to the mailbox's root
          Dim Wanted As New HashSet(Of String)(Files.Select(Function(F) FenreVel.Net48.GetRelativePath(Folder.Root, F)), StringComparer.OrdinalIgnoreCase)
          ' Chosen files with no index entry drop out without a word.
          Dim Chosen As New List(Of String)(From R In Folder.Index.Everything() Where Wanted.Contains(R.Path) Select R.Print)
          Report = MailSweep.Manual(Folder, Reach, Chosen, Sub(What As String)
                                                             Post(Sub() Say(Name & ": " & What))
                                                           End Sub)
        End If
      End Using
    Catch ex As Exception
      Found = ex.Message
    End Try
    Post(Sub()
           ' The mailbox is freed before the result is said. Otherwise the next fade tick would
           ' see work running and keep the result up.
           SyncLock Gate
             Active.Remove(Key)
           End SyncLock
           Try
             If Report Is Nothing Then
               Say(Name & ": could not take the messages off the host: " & Found, True)
             ElseIf Report.Asked > 0 Then
               Say(Name & ":" & MailScan.Hosted(Report), True)
             Else
               Say(Name & ": nothing was deleted from the host." & MailScan.Hosted(Report), True)
             End If
           Catch ex As Exception
           End Try
           Try
             If AfterChange IsNot Nothing Then AfterChange()
           Catch ex As Exception
           End Try
         End Sub)
  End Sub

  ''' <summary>Advice for a failed sign-in at Google's servers: the App Key is cancelled when the
  ''' password changes. Empty for any other host or trouble</summary>
  Public Shared Function GoogleKeyAdvice(Host As String, Trouble As String) As String
    If Not Pop3Transport.Googles(Host) Then Return ""
    ' The match is a substring test that ignores case; a Trouble of Nothing gives no advice.
    If Trouble Is Nothing OrElse Trouble.IndexOf("authentication failed", StringComparison.OrdinalIgnoreCase) < 0 Then Return ""
    Return " Google cancels the App Key when its password changes: right-click the mailbox, choose Mailbox Settings, and press Check Server."
  End Function

  Private Shared Sub Work(Key As String, Name As String, Host As String, Reach As IMailPort,
                          Judged As MailJudgment, Mode As SweepMode, AfterChange As Action)
    Dim Found As ScanReport = Nothing
    Dim FoundAfter As String = ""
    Dim SentTrouble As String = ""
    ' Waiting outgoing mail is sent first
    MailOutbox.Remember(Key)
    Dim Took = Stopwatch.StartNew()
    Try
      ' A sending failure is logged and shown, but the check still goes on. Its text is added to
      ' the final result.
      SentTrouble = MailOutbox.Send(Key, False)
      If SentTrouble <> "" Then
        Noted(SentTrouble)
        Post(Sub() Say(SentTrouble))
      End If
    Catch ex As Exception
    End Try
    ' The inbox is listed after sending and before the scan. New mail is the set difference:
    ' before {a,b} and after {a,b,c,d} gives 2. Files that leave the inbox never lower the count.
    Dim Inbox = InboxNames(Key)
    Try
      Using Folder = Mailbox.Open(Key)
        If Folder Is Nothing Then
          FoundAfter = "the mailbox could not be opened" & If(Mailbox.WhyNot <> "", " (" & Mailbox.WhyNot & ")", "") & "."
        Else
          ' The first word is always logged: at 0 ms, 0 - (-5000) >= 5000. After that, at most one
          ' line per 5000 ms reaches the log, while the status line gets every word.
          Dim Quiet As Long = -ProgressEvery ' make sure the first word is logged
          Dim Told = New Action(Of String)(Sub(What As String)
                                             If Took.ElapsedMilliseconds - Quiet >= ProgressEvery Then
                                               Quiet = Took.ElapsedMilliseconds
                                               Noted(Name & ": " & What)
                                             End If
                                             Post(Sub() Say(Name & ": " & What))
                                           End Sub)
          Found = (New MailScan(Folder, Reach, Judged.Filter) With {.Sweeping = Mode, .Judgment = Judged, .Discard = Disposal}).Check(Told, Nothing)
        End If
      End Using
    Catch ex As Exception
      FoundAfter = ex.Message
    End Try
    ' Seconds are whole and rounded down: 4999 ms shows as 4 s.
    Noted(Name & ": check over after " & (Took.ElapsedMilliseconds \ 1000).ToString() & " s: " & If(Found IsNot Nothing, MailScan.Summed(Found), "could not check mail: " & FoundAfter))
    Dim Arrived As Integer = 0
    Try
      If Found IsNot Nothing Then
        ' New mail: files in the inbox now that were not there before the check
        Dim Afterwards As HashSet(Of String) = InboxNames(Key)
        Arrived = Enumerable.Count(Afterwards, Function(N) Not Inbox.Contains(N))
      End If
    Catch ex As Exception
      Arrived = 0
    End Try
    Post(Sub()
           ' Freeing happens in the posted callback, so on the window's thread when a Context is
           ' known. Each step below has its own Try, so a failing handler does not stop the ones
           ' after it.
           SyncLock Gate
             Active.Remove(Key)
           End SyncLock
           Try
             If Found Is Nothing Then
               Say(Name & ": could not check mail: " & FoundAfter & GoogleKeyAdvice(Host, FoundAfter) & If(SentTrouble <> "", "   " & SentTrouble, ""), True)
             Else
               Say(Name & ": " & MailScan.Summed(Found) & GoogleKeyAdvice(Host, Found.Trouble) & If(SentTrouble <> "", "   " & SentTrouble, ""), True)
             End If
           Catch ex As Exception
           End Try
           Try
             If Arrived > 0 Then RaiseEvent InboxReceived(Key, Arrived)
           Catch ex As Exception
           End Try
           Try
             If AfterChange IsNot Nothing Then AfterChange()
           Catch ex As Exception
           End Try
         End Sub)
  End Sub

  ''' <summary>Adds a line to the checking log beside the outbox's roots file; a log grown too
  ''' big is set aside first</summary>
  Private Shared Sub Noted(What As String)
    Try
      Dim Folder = IO.Path.GetDirectoryName(MailOutbox.RootsFile)
      If String.IsNullOrEmpty(Folder) Then Return
      Dim LogFile = IO.Path.Combine(Folder, "Checking.log")
      SyncLock LogGate
        IO.Directory.CreateDirectory(Folder)
        Dim Info As New IO.FileInfo(LogFile)
        ' The size is checked before appending, so the log can pass 1048576 bytes by one line.
        ' Only one old log is kept, because Move overwrites.
        If Info.Exists AndAlso Info.Length > LogLimit Then
          FenreVel.Net48.MoveFile(LogFile, IO.Path.Combine(Folder, "Checking.old.log"), True)
        End If
        IO.File.AppendAllText(LogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & What & vbCrLf)
      End SyncLock
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>The full paths of all files in a mailbox's inbox</summary>
  Private Shared Function InboxNames(Root As String) As HashSet(Of String)
    Dim Names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Try
      Dim Inbox = IO.Path.Combine(Root, MailStore.Folder(MailBasket.Inbox))
      If IO.Directory.Exists(Inbox) Then
        For Each F In IO.Directory.EnumerateFiles(Inbox, "*", IO.SearchOption.AllDirectories)
          Names.Add(F)
        Next
      End If
    Catch ex As Exception
    End Try
    Return Names
  End Function

  ''' <summary>Sends a file to the recycle bin; True when it is gone</summary>
  Friend Shared Function Recycled(Full As String) As Boolean
    Try
      If String.IsNullOrWhiteSpace(Full) OrElse Not IO.File.Exists(Full) Then Return False
      If Not PictureFile.Binned(Full) Then Return False
      ' Stamping before and after the delete makes Tidying true while the delete runs and for 1500
      ' ms afterward.
      Stamped()
      FenreVel.ToRecycleBin(Full)
      Stamped()
      ' The result is whether the file is gone afterward, not whether DeleteFile itself reported
      ' success.
      Return Not IO.File.Exists(Full)
    Catch ex As Exception
      Return False
    End Try
  End Function

  Private Shared LastRecycled As Long = 0

  Private Shared Sub Stamped()
    ' Volatile, because Tidying reads this from other threads.
    Threading.Volatile.Write(LastRecycled, FenreVel.Net48.TickCount64)
  End Sub

  Friend Shared ReadOnly Property Tidying() As Boolean
    Get
      Dim Then_ = Threading.Volatile.Read(LastRecycled)
      ' Zero means nothing was recycled yet. Stamped at tick 10000, this is true through tick
      ' 11499.
      Return Then_ <> 0 AndAlso FenreVel.Net48.TickCount64 - Then_ < 1500
    End Get
  End Property

  ''' <summary>Puts a result on the status line</summary>
  Public Shared Sub Tell(What As String)
    Say(What, True)
  End Sub

  ''' <summary>Puts what is being done on the status line</summary>
  Public Shared Sub Working(What As String)
    Say(What)
  End Sub

  Private Shared Sub Say(What As String, Optional Result As Boolean = False)
    Said = If(What, "")
    Try
      If Result Then
        If Fading Is Nothing Then Fading = New Timer With {.Interval = Lingers}
        ' Stop then Start gives the newest result the full 25000 ms.
        Fading.Stop()
        Fading.Start()
      End If
    Catch ex As Exception
    End Try
    RaiseEvent Changed()
  End Sub

  Private Shared Sub Fading_Tick(sender As Object, e As EventArgs) Handles Fading.Tick
    Fading.Stop()
    SyncLock Gate
      ' Returning here leaves the timer stopped, so the text stays until a later result restarts
      ' it.
      If Active.Count > 0 Then Return ' work is running and will say something again
    End SyncLock
    Said = ""
    RaiseEvent Changed()
  End Sub

  Private Shared Sub Post(Work As Action)
    ' Context is read once. When it is Nothing, the work runs on the calling thread.
    Dim Bringer = Context
    If Bringer Is Nothing Then
      Work()
    Else
      Bringer.Post(Sub(State) Work(), Nothing)
    End If
  End Sub

End Class
