''' <summary>
''' Builds the Upload menu for a site and runs the upload chosen from it, telling the user how it
''' goes through status text and message boxes. A menu verb calls UploadAsync. That method gets a
''' complete Host account, checks that Web Deploy is present and claims the one upload slot that
''' HostUpload.Begin hands out. It then finds the changed files off the UI thread, and for a
''' whole-site upload whose code changed it gives the slot back and passes over to
''' UploadWithCodeAsync, which builds with the publish profile. Otherwise it checks the changed
''' files with the host, sends them, removes from the host what is gone here, notes the time of a
''' whole-site upload and may open the destination address. Progress goes to the caller's
''' synchronization context through Say, and each upload method gives its slot back with
''' HostUpload.Finish in a Finally block.
''' </summary>
Public NotInheritable Class HostUploadVerbs

   ''' <summary>
   ''' Caption of every message box here and the start of most status lines.
   ''' </summary>
   Private Const Title As String = "Upload to Host"

   ''' <summary>
   ''' Only Shared members are used, so the constructor is private.
   ''' </summary>
   Private Sub New()
   End Sub

   ''' <summary>
   ''' The Upload menu for a site. Given a page, it offers the page on its own and, when the page
   ''' has pages beneath it, the page and its children. It always offers the whole site, and it
   ''' offers a way to stop an upload that is under way.
   ''' </summary>
   Public Shared Function SiteItems(Site As String, Over As Control, Optional Page As String = "",
                                    Optional HasPagesBeneath As Boolean = False,
                                    Optional HandOn As Action(Of String) = Nothing) As List(Of ToolStripItem)
      ' Verbs ends up holding the single "Upload" item, and every verb goes into that item's
      ' drop-down.
      Dim Verbs As New List(Of ToolStripItem)
      Dim Sending As New ToolStripMenuItem("Upload")
      ' Page verbs appear only for a non-empty page that HostUpload.IsPage accepts; otherwise the
      ' drop-down holds Site and, while one runs, Stop.
      If Page <> "" AndAlso HostUpload.IsPage(Page) = True Then
         ' For a page with code behind, the third argument is False and the text points to Upload
         ' > Site, the path that builds.
         Dim Built As Boolean = HostUpload.HasCodeBehind(Page)
         ' The verb lambdas start UploadAsync and drop the Task it returns, so its result string
         ' is not looked at here; UploadAsync tells the user itself.
         Sending.DropDownItems.Add(ItemMenu.Verb("Page",
                                                 Sub() UploadAsync(Over, Site, Page, HostUpload.Reach.OnePage,
                                                                   HandOn),
                                                 Not Built,
                                                 If(Built,
                                                    "This page has code behind it, which has to be built first: Upload > Site sends it.",
                                                    "Send this page's own changed files to the web host, and take off the host what was the page's and is gone.")))
         If HasPagesBeneath = True Then
            Sending.DropDownItems.Add(ItemMenu.Verb("Page and Children",
                                                    Sub() UploadAsync(Over, Site, Page, HostUpload.Reach.PageAndBelow,
                                                                      HandOn),
                                                    True,
                                                    "Send this page and every page beneath it, and take off the host what is gone from them."))
         End If
      End If
      ' Site passes the site folder as both Site and Source with Reach.SiteContent, the only verb
      ' here that can lead on to a build.
      Sending.DropDownItems.Add(ItemMenu.Verb("Site",
                                              Sub() UploadAsync(Over, Site, Site, HostUpload.Reach.SiteContent,
                                                                HandOn),
                                              True,
                                              "Send everything of the site that has changed, and take off the host what is gone. If the site's code has changed, the site is built first, as Visual Studio does."))
      ' Whether Stop is offered depends on HostUpload.UnderWay at the moment the menu is built.
      If HostUpload.UnderWay = True Then
         Sending.DropDownItems.Add(New ToolStripSeparator)
         Sending.DropDownItems.Add(ItemMenu.Verb("Stop Uploading",
                                                 Sub() HostUpload.StopNow(),
                                                 True,
                                                 "Stop the upload that is under way. What was already sent stays there."))
      End If
      Verbs.Add(Sending)
      Return Verbs
   End Function

   ''' <summary>
   ''' Tells the user how the upload goes. A result is told at once; progress is posted to the
   ''' caller's context and shown only while the upload is still under way.
   ''' </summary>
   Private Shared Sub Say(Where As Threading.SynchronizationContext,
                          Words As String, Result As Boolean)
      ' A result is told at once. Progress is posted, and UnderWay is checked only when the post
      ' runs, so a progress line still queued after the upload ended is dropped and cannot replace
      ' the final result. Without a context, progress is told like a result. An exception while
      ' telling is caught and goes no further.
      Try
         If Result = True Then
            MailChecks.TellFromAnywhere(Words)
         ElseIf Where IsNot Nothing Then
            Where.Post(Sub(State As Object)
                          If HostUpload.UnderWay = True Then MailChecks.Working(Words)
                       End Sub, Nothing)
         Else
            MailChecks.TellFromAnywhere(Words)
         End If
      Catch Ex As Exception
      End Try
   End Sub

   ''' <summary>
   ''' A file's name for display, without the site folder's name in front of it.
   ''' </summary>
   Private Shared Function Shown(Name As String, Account As HostAccount) As String
      ' Example: SiteName " /web/ " gives "web\", so "web/pages/a.aspx" becomes "pages\a.aspx"; a
      ' name without that prefix, compared case-insensitively, comes back with its slashes turned.
      Dim At As String = Account.SiteName.Trim.Trim("/"c).Replace("/"c, "\"c) & "\"
      Name = Name.Replace("/"c, "\"c)
      If Name.StartsWith(At, StringComparison.OrdinalIgnoreCase) = False Then Return Name
      Return Name.Substring(At.Length)
   End Function

   ''' <summary>
   ''' Opens the account's destination address after an upload, when the account asks for it
   ''' and the address is an http or https one.
   ''' </summary>
   Private Shared Sub OpenAfter(Account As HostAccount, HandOn As Action(Of String))
      Try
         ' Nothing opens unless the account asks for it and gives a non-empty address that parses
         ' as absolute with the http or https scheme.
         If Account.OpenAfter = False OrElse Account.DestinationUrl = "" then return
         Dim Where As Uri = Nothing
         If Uri.TryCreate(Account.DestinationUrl, UriKind.Absolute, Where) = False then return
         If Where.Scheme <> Uri.UriSchemeHttp AndAlso Where.Scheme <> Uri.UriSchemeHttps then return
         ' The normalized AbsoluteUri goes with HandOn to InternetVerbs.Opening; an exception here
         ' is caught and goes no further.
         InternetVerbs.Opening.Invoke(Where.AbsoluteUri, HandOn)
      Catch Ex As Exception
      End Try
   End Sub

   ''' <summary>
   ''' The site's Host account, asked for when it is not yet complete; nothing when there is not
   ''' one and one is not set.
   ''' </summary>
   Private Shared Async Function AccountFor(Over As Control,
                                            Site As String) As Task(Of HostAccount)
      ' A complete account is returned without asking anything.
      Dim Account As HostAccount = HostAccount.Of_(Site)
      If Account.Complete = True Then Return Account
      ' AndAlso short-circuits, so FromBookAsync is tried only when the missing part is exactly
      ' "the password", and completeness is checked again after it.
      If Account.Missing = "the password" AndAlso
         Await Account.FromBookAsync(Over) = True AndAlso
         Account.Complete = True Then Return Account
      ' Over may be Nothing, so the message box may have no owner form.
      Dim Form As IWin32Window = Over?.FindForm
      If MessageBox.Show(Form, "Upload to Host needs the Host account of this site first (it " &
                         "is missing " & Account.Missing & "). Set it up now?", Title,
                         MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes then return Nothing
      ' A Nothing from the dialog ends the lookup; callers turn Nothing into "No Host account.".
      Account = HostAccountDialog.Ask(Form, Site)
      If Account Is Nothing Then Return Nothing
      If Account.Complete = True Then Return Account
      ' The dialog returned an account that is still incomplete, so the user is told and no
      ' account is used.
      MessageBox.Show(Form, "The Host account is still missing " & Account.Missing & ".",
                      Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Return Nothing
   End Function

   ''' <summary>
   ''' Sends a page, a page and the pages beneath it, or the site to its host, and removes from
   ''' the host what is no longer here. When the site's code has changed, the site is built and
   ''' sent instead. Returns an empty string when done, else what went wrong.
   ''' </summary>
   Public Shared Async Function UploadAsync(Over As Control, Site As String, Source As String, Kind As HostUpload.Reach,
                                            Optional HandOn As Action(Of String) = Nothing) As Task(Of String)
      ' Where is taken before the first Await so that progress goes back to the caller's context,
      ' and ConfigureAwait(True) keeps the continuations, and so the message boxes, on that
      ' context.
      Dim Form As IWin32Window = Over?.FindForm
      Dim Where As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
      Dim Account As HostAccount = Await AccountFor(Over, Site)
      If Account Is Nothing Then Return "No Host account."
      ' Unusable gives an empty string when the account can be used, else the reason.
      Dim Reason As String = HostUpload.Unusable(Account)
      If Reason <> "" Then
         MessageBox.Show(Form, Reason, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
         Return Reason
      End If
      If HostTools.WebDeploy = "" Then
         Dim Needed As String = "Web Deploy is not on this computer. Settings > Helpers says " &
                                "where to get it."
         MessageBox.Show(Form, Needed, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
         Return Needed
      End If
      ' Begin gives Nothing while another upload holds the slot. The checks above return before a
      ' slot is claimed, which is why they sit outside the Try whose Finally gives it back.
      Dim Going As Threading.CancellationTokenSource = HostUpload.Begin
      If Going Is Nothing Then
         Dim Already As String = "An upload is under way already."
         MessageBox.Show(Form, Already, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
         Return Already
      End If
      Try
         ' Example: Source "C:\Web\Pages\" loses its trailing backslash, so Name is "Pages"; a
         ' whole-site upload is called "the site".
         Dim Name As String = If(Kind = HostUpload.Reach.SiteContent, "the site",
                                 IO.Path.GetFileName(Source.TrimEnd("\"c)))
         ' DateTime.MinValue means there is no record, which also leaves LastWords empty.
         Dim Last As DateTime = HostAccount.LastUploaded(Site)
         Dim Started As DateTime = DateTime.UtcNow
         Dim Sent As List(Of String) = Nothing
         Dim BuiltHere As Integer = 0, InTheFolder As Integer = 0
         Dim LastWords As String = If(Last > DateTime.MinValue, Last.ToLocalTime.ToString("g"), "")
         Say(Where, Title & If(Last > DateTime.MinValue,
                               ": looking for what has changed in " & Name & " since " & LastWords & "...",
                               ": there is no record of the site having been sent, so all of " & Name & " is looked at..."),
             False)
         Dim What As HostUpload.Changes = Nothing
         Try
            ' The project is opened and the changes found on the thread pool. Nothing comes back
            ' when the project cannot be opened, and Project.IsIncluded is handed to ChangedSince.
            ' Cancelling through Going raises OperationCanceledException, which ends here as
            ' "Stopped.".
            What = Await Task.Run(Of HostUpload.Changes)(
                      Function()
                         Dim Project As WebSite_Basic = WebSite_Basic.Open(Site)
                         If Project Is Nothing Then Return Nothing
                         Return HostUpload.ChangedSince(Site, Source, Kind, Last, Going.Token,
                                                        AddressOf Project.IsIncluded)
                      End Function).ConfigureAwait(True)
         Catch Ex As OperationCanceledException
            Say(Where, "Upload to Host stopped.", True)
            Return "Stopped."
         End Try
         If What Is Nothing Then
            Dim NotOurs As String = "The site's project file could not be read, so there is no " &
                                    "telling which files are the site's. Nothing was sent."
            Say(Where, Title & ": " & NotOurs, True)
            MessageBox.Show(Form, NotOurs, Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return NotOurs
         End If
         ' Sent stays Nothing when ChangedSince gave no file list; the steps below then preview
         ' and send by Source and Kind instead. The two counts feed only the notes in the final
         ' message.
         Sent = What.Files
         BuiltHere = What.Coded.Count
         InTheFolder = What.Outside.Count
         ' Only a whole-site upload switches to building, and only when Coded or Code lists files.
         If Kind = HostUpload.Reach.SiteContent Then
            Dim Built As List(Of String) = What.Coded.Concat(What.Code).ToList
            If Built.Count > 0 Then
               ' The slot is given back first because UploadWithCodeAsync claims its own through
               ' Begin and would otherwise find one under way.
               HostUpload.Finish(Going)
               ' Example: six files give the first four relative names and then ", and 2 more".
               Dim NamedFiles As String = String.Join(", ", Built.Take(4).Select(Function(One As String) FenreVel.Net48.GetRelativePath(Site, One))) &
                                     If(Built.Count > 4, ", and " & CStr(Built.Count - 4) & " more", "")
               Return Await UploadWithCodeAsync(Over, Site,
                                                If(Last > DateTime.MinValue,
                                                   "changed: " & NamedFiles,
                                                   "no record of a last sending"), HandOn).ConfigureAwait(True)
            End If
         End If
         Dim OnTheSite As List(Of String) = New List(Of String)
         Dim Unreadable As String = ""
         Say(Where, Title & ": asking " & Account.HostName & " what it has that is no longer here...", False)
         ' Before anything is sent, the host is asked what it has that is gone here. If it cannot
         ' say, the reason is kept, nothing is removed and the upload goes on.
         Dim Present As HostUpload.Leftovers =
            Await HostUpload.LeftoversAsync(Account, Site, Source, Kind,
                                            Going.Token).ConfigureAwait(True)
         If Present.Stopped = True Then
            Say(Where, "Upload to Host stopped.", True)
            Return "Stopped."
         ElseIf Present.Worked = True Then
            OnTheSite = Present.Places
         Else
            Unreadable = Present.Why
         End If
         Dim Moved As HostUpload.Outcome
         ' An empty list means nothing to send. A non-empty list is checked with SyncFilesAsync
         ' (True here, False when sending), and with no list at all PreviewAsync compares by
         ' Source and Kind. Moved.Files gives the count used in the progress lines.
         If Sent IsNot Nothing AndAlso Sent.Count = 0 Then
            Moved = New HostUpload.Outcome With {.Worked = True}
         Else
            If Sent IsNot Nothing Then
               Say(Where, Title & ": asking " & Account.HostName & " about " & CStr(Sent.Count) &
                   If(Sent.Count = 1, " changed file...", " changed files..."), False)
            Else
               Say(Where, Title & ": looking at what is different for " & Name & "...", False)
            End If
            If Sent IsNot Nothing Then
               Moved = Await HostUpload.SyncFilesAsync(Account, Site, Sent, True, Nothing, Going.Token).ConfigureAwait(True)
            Else
               Moved = Await HostUpload.PreviewAsync(Account, Site, Source, Kind, Going.Token).ConfigureAwait(True)
            End If
         End If
         ' A stop is only reported in the status, while a failure also gets a message box; either
         ' way Why is returned.
         If Moved.Worked = False Then
            Say(Where, If(Moved.Stopped, "Upload to Host stopped.",
                          Title & ": " & Moved.Why), True)
            If Moved.Stopped = False Then
               MessageBox.Show(Form, Moved.Why, Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return Moved.Why
         End If
         ' Example: BuiltHere 1 and InTheFolder 3 give "; 1 page with code was left for Upload >
         ' Site; 3 changed files are not in the project".
         Dim Left As String = ""
         If BuiltHere > 0 Then
            Left &= "; " & CStr(BuiltHere) & If(BuiltHere = 1, " page with code was", " pages with code were") &
                    " left for Upload > Site"
         End If
         If InTheFolder > 0 Then
            Left &= "; " & CStr(InTheFolder) & If(InTheFolder = 1, " changed file is", " changed files are") &
                    " not in the project"
         End If
         If Unreadable <> "" Then Left &= "; nothing was removed, since the host would not say what it has"
         ' Nothing to send or remove still counts as done: a whole-site upload notes Started, but
         ' the destination is not opened.
         If Moved.Files.Count = 0 AndAlso OnTheSite.Count = 0 Then
            Say(Where, Title & ": " & If(Sent IsNot Nothing AndAlso Sent.Count = 0,
                  "nothing in " & Name & " has changed since it was last sent (" & LastWords & ")",
                  "the host already has " & Name & " as it is here") & Left & ".", True)
            If Kind = HostUpload.Reach.SiteContent Then HostAccount.NoteUploaded(Site, Started)
            Return ""
         End If
         Dim Placed As Integer = 0
         ' Sending takes the same branch as the check: SyncFilesAsync with False for a known list,
         ' SendAsync otherwise.
         If Moved.Files.Count > 0 Then
            Say(Where, Title & ": sending " & CStr(Moved.Files.Count) & If(Moved.Files.Count = 1, " file", " files") &
                " to " & Account.HostName & "...", False)
            Dim Sending As HostUpload.Outcome =
               If(Sent IsNot Nothing,
                  Await HostUpload.SyncFilesAsync(Account, Site, Sent, False,
                     Sub(Number As Integer, Item As String)
                        ' Math.Min keeps the counter within the checked total, so with 5 files
                        ' checked a report of 6 still shows "5 of 5".
                        Say(Where, Title & ": " & CStr(Math.Min(Number, Moved.Files.Count)) &
                               " of " & CStr(Moved.Files.Count) & " -- " & Shown(Item, Account), False)
                     End Sub,
                     Going.Token).ConfigureAwait(True),
                  Await HostUpload.SendAsync(Account, Site, Source, Kind,
                     Sub(Number As Integer, Item As String)
                        Say(Where, Title & ": " & CStr(Math.Min(Number, Moved.Files.Count)) &
                               " of " & CStr(Moved.Files.Count) & " -- " & Shown(Item, Account), False)
                     End Sub,
                     Going.Token).ConfigureAwait(True))
            ' Files already sent stay on the host, and the message tells the user that sending
            ' again carries on.
            If Sending.Stopped Then
               Say(Where, "Upload to Host stopped. What was already sent is there.", True)
               Return "Stopped."
            ElseIf Sending.Worked = False Then
               Say(Where, Title & " failed: " & Sending.Why, True)
               MessageBox.Show(Form, "The upload failed: " & Sending.Why & vbCrLf & vbCrLf &
                               "What was already sent is on the host; sending again carries on.",
                               Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
               Return Sending.Why
            End If
            ' Placed is the number actually sent, not the number checked, and it shapes the later
            ' messages.
            Placed = Sending.Files.Count
         End If
         Dim Wiped As String = ""
         ' Removal comes after sending and only when the host listed leftovers.
         If OnTheSite.Count > 0 Then
            Say(Where, Title & ": removing " & CStr(OnTheSite.Count) & If(OnTheSite.Count = 1, " thing", " things") &
                " from " & Account.HostName & "...", False)
            Dim Taken As HostUpload.Outcome =
               Await HostUpload.RemoveAsync(Account, OnTheSite,
                  Sub(Number As Integer, Item As String)
                     Say(Where, Title & ": removing " & Shown(Item, Account), False)
                  End Sub,
                  Going.Token).ConfigureAwait(True)
            If Taken.Stopped = True Then
               Say(Where, "Upload to Host stopped. What was sent is there; not everything that was " &
                          "to be removed was.", True)
               Return "Stopped."
            ElseIf Taken.Worked = False Then
               Say(Where, Title & ": sent, but removing failed: " & Taken.Why, True)
               ' The wording says whether files were sent before removing failed.
               MessageBox.Show(Form, If(Placed > 0, "The files were sent, but removing ", "Removing ") &
                  "what is no longer here failed: " & Taken.Why, Title, MessageBoxButtons.OK,
                  MessageBoxIcon.Warning)
               Return Taken.Why
            End If
            Wiped = " and removed " & CStr(OnTheSite.Count) & If(OnTheSite.Count = 1, " thing", " things") &
                    " no longer here"
         End If
         ' Only a whole-site upload moves LastUploaded; page uploads leave it alone, so the next
         ' site upload still looks back to the last site upload.
         If Kind = HostUpload.Reach.SiteContent Then HostAccount.NoteUploaded(Site, Started)
         Say(Where, Title & ": sent " & CStr(Placed) & If(Placed = 1, " file", " files") &
             " to " & Account.HostName & Wiped & Left & ".", True)
         OpenAfter(Account, HandOn)
         Return ""
      Catch Ex As Exception
         ' Any other exception is reported in the status line only, and its message is returned.
         Say(Where, Title & " failed: " & Ex.Message, True)
         Return Ex.Message
      Finally
         ' This runs on every return after Begin, including the hand-over to UploadWithCodeAsync,
         ' where the slot was already given back.
         HostUpload.Finish(Going)
      End Try
   End Function

   ''' <summary>
   ''' Builds the site with its Web Deploy publish profile and sends it to its Host account.
   ''' Returns an empty string when done, else what went wrong.
   ''' </summary>
   Public Shared Async Function UploadWithCodeAsync(Over As Control, Site As String, Optional Because As String = "",
                                                    Optional HandOn As Action(Of String) = Nothing) As Task(Of String)
      Dim Form As IWin32Window = Over?.FindForm
      Dim Where As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
      Dim Account As HostAccount = Await AccountFor(Over, Site)
      If Account Is Nothing Then Return "No Host account."
      Dim Project As WebSite_Basic = Nothing
      Try
         ' An exception while opening the project is caught and leaves Project Nothing, which
         ' counts as no project to build.
         Project = Await Task.Run(Function() WebSite_Basic.Open(Site)).ConfigureAwait(True)
      Catch Ex As Exception
      End Try
      Dim ProjectFile As String = If(Project Is Nothing, "", Project.ProjectFile)
      Dim Profile As String = HostAccount.Profile(Site)
      Dim Reason As String = ""
      ' The reasons are checked in order (project file, publish profile, then the account), and
      ' only the first one found is shown.
      If ProjectFile = "" Then Reason = "The site has no project to build."
      If Reason = "" AndAlso Profile = "" Then
         Reason = "Building needs the site's Web Deploy publish profile, which Visual Studio " &
                  "makes the first time it publishes the site."
      End If
      If Reason = "" Then Reason = HostUpload.Unusable(Account)
      If Reason <> "" Then
         MessageBox.Show(Form, Reason, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
         Return Reason
      End If
      ' Started is taken before the build, and it is the time noted on success.
      Dim Started As DateTime = DateTime.UtcNow
      Dim Going As Threading.CancellationTokenSource = HostUpload.Begin
      If Going Is Nothing Then
         Reason = "An upload is under way already."
         MessageBox.Show(Form, Reason, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
         Return Reason
      End If
      ' Holding times the whole build and send for the heartbeat and the final message.
      Dim Holding As Stopwatch = Stopwatch.StartNew
      Dim Last As String = ""
      ' The timer fires at once (due time 0) and then every 1000 ms on a thread-pool thread. Each
      ' tick posts the elapsed whole seconds and the latest non-blank output line, for example
      ' "..., 12 s -- " followed by that line.
      Dim Beat As New Threading.Timer(
      Sub(State As Object)
         Say(Where, Title & ": building and sending the site" &
               If(Because = "", "", " (" & Because & ")") & ", " &
               CStr(CInt(Holding.Elapsed.TotalSeconds)) & " s" &
               If(Last = "", "", " -- " & Last), False)
      End Sub, Nothing, 0, 1000)
      Try
         Dim Way As HostUpload.Outcome =
            Await HostUpload.BuildAndSendAsync(Account, ProjectFile, IO.Path.GetFileNameWithoutExtension(Profile),
                                               Sub(Line As String)
                                                  ' Last is written here by the output callback and
                                                  ' read by the timer ticks.
                                                  If String.IsNullOrWhiteSpace(Line) = False Then Last = Line.Trim
                                               End Sub, Going.Token).ConfigureAwait(True)
         ' The heartbeat stops before the result is told; a tick already posted is still checked
         ' against UnderWay when it runs.
         Beat.Dispose()
         If Way.Stopped = True Then
            Say(Where, "Upload to Host stopped.", True)
            Return "Stopped."
         ElseIf Way.Worked = False Then
            Say(Where, Title & " failed: " & Way.Why, True)
            MessageBox.Show(Form, "The site was not sent: " & Way.Why, Title, MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return Way.Why
         End If
         ' The upload time is noted only after a successful build and send.
         HostAccount.NoteUploaded(Site, Started)
         Say(Where, Title & ": the site was built and sent to " & Account.HostName & " in " &
             CStr(CInt(Holding.Elapsed.TotalSeconds)) & " s.", True)
         OpenAfter(Account, HandOn)
         Return ""
      Catch Ex As Exception
         Say(Where, Title & " failed: " & Ex.Message, True)
         Return Ex.Message
      Finally
         Try
            ' The timer is disposed again here for the exception path; disposing a Threading.Timer
            ' more than once has no effect, and any exception is caught before the slot is given
            ' back.
            Beat.Dispose()
         Catch Ex As Exception
         End Try
         HostUpload.Finish(Going)
      End Try
   End Function

End Class
