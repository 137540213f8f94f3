' Renames a chosen set of files and folders so they are numbered in the order the list shows them.
' Offer adds a "Filename..." entry under Normalize; clicking it calls Start, which awaits Run. Run
' filters the items, builds a SequencePlan, asks through Confirming, holds the window busy and
' calls Perform. Perform moves each step and takes project folders along, and on a failure or
' cancel PutBack undoes the moves in reverse. The shared flags Underway and Stopping allow one run
' at a time and let CancelNow stop it; the assignable Seams properties supply the dialogs and busy
' hold, and LastSaid keeps the latest message.
Imports FenreVel

Public NotInheritable Class SequenceRename
   ''' <summary>
   ''' A private constructor means nothing can create an instance; every member is Shared.
   ''' </summary>
   Private Sub New()
   End Sub


#Region "Seams"


   ''' <summary>
   ''' Gets the finished plan before anything moves; returning False ends Run as Declined with no
   ''' file touched.
   ''' </summary>
   Public Shared Property Confirming As Func(Of IWin32Window, SequencePlan, Boolean) =
         Function(Window As IWin32Window, Plan As SequencePlan) As Boolean
            Return SequenceDialog.Ask(Window, Plan)
         End Function


   ''' <summary>
   ''' Run and Start pass the owner's form here, while Perform passes Nothing when it reports
   ''' carried messages.
   ''' </summary>
   Public Shared Property Refusing As Action(Of IWin32Window, String) =
         Sub(Window As IWin32Window, Words As String)
            MessageBox.Show(Window, Words, "Normalize Filename", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
         End Sub


   ''' <summary>
   ''' Run passes CancelNow as the stop action so the hold can cancel the run, and it disposes the
   ''' returned object in its Finally block.
   ''' </summary>
   Public Shared Property Holding As Func(Of Control, Action, IDisposable) =
         Function(Owner As Control, Stop_ As Action) As IDisposable
            Return WorkingHold.Over(Owner, Stop_)
         End Function


   ''' <summary>
   ''' Run clears this first and then sets it to its final message, so it only ever describes the
   ''' latest call.
   ''' </summary>
   Public Shared Property LastSaid As String = ""


#End Region


#Region "State"


   ''' <summary>
   ''' Run sets this only after confirmation and clears it in Finally; any Run that starts while it
   ''' is True returns Busy.
   ''' </summary>
   Private Shared Underway As Boolean
   ''' <summary>
   ''' Run clears this before confirming, so a cancel left over from an earlier run has no effect;
   ''' Perform checks it before each step.
   ''' </summary>
   Private Shared Stopping As Boolean


   Public Shared ReadOnly Property IsWorking As Boolean
      Get
         Return Underway
      End Get
   End Property


   ''' <summary>
   ''' This only raises the flag: the move in progress finishes, then Perform stops at the next step
   ''' and PutBack undoes the moves made so far.
   ''' </summary>
   Public Shared Sub CancelNow()
      Stopping = True
   End Sub


#End Region


#Region "Which files are eligible"


   ''' <summary>
   ''' Rejects empty paths, settings files, names the app marks as its own, desktop.ini and
   ''' Thumbs.db in any case, and names starting "~$"; any exception counts as not eligible.
   ''' </summary>
   Public Shared Function Eligible(FullPath As String) As Boolean
      Try
         If String.IsNullOrEmpty(FullPath) Then Return False
         If Folder_Settings.IsSettingsFile(FullPath) Then Return False

         Dim Name = SequencePlan.LastName(FullPath)
         If Name = "" OrElse SettingsFiles.IsOurs(Name) Then Return False

         If Name.Equals("desktop.ini", StringComparison.OrdinalIgnoreCase) OrElse
            Name.Equals("Thumbs.db", StringComparison.OrdinalIgnoreCase) Then Return False
         If Name.StartsWith("~$", StringComparison.Ordinal) Then Return False

         Return True
      Catch
         Return False
      End Try
   End Function


   ''' <summary>
   ''' Returns False only when all three hold: the path is a project name, its project file exists,
   ''' and ItemMenu reports a non-empty claimed project. An error counts as True.
   ''' </summary>
   Private Shared Function Alone(FullPath As String) As Boolean
      Try
         Return Not ProjectFolders.IsProjectName(FullPath) OrElse
                Not IO.File.Exists(ProjectFolders.FileOf(FullPath)) OrElse
                ItemMenu.ClaimedProject(FullPath) = ""
      Catch
         Return True
      End Try
   End Function


#End Region


#Region "Offering it in the menu"


   Public Shared Sub Offer(Laid As Menu_Basic, Rows As IList(Of String), Chosen As IList(Of String),
                           Owner As Control, AfterChange As Action,
                           Followed As Action(Of IReadOnlyDictionary(Of String, String)))
      ' Adds nothing if the menu is already running an action under Normalize, or if it already
      ' has an entry whose caption starts with "Filename", so the entry never appears twice.
      If Laid Is Nothing OrElse Rows Is Nothing OrElse Chosen Is Nothing Then Exit Sub

      Dim Ok = (From One In Chosen Where Eligible(One)).ToList

      If Ok.Count = 0 Then Exit Sub
      If Ok.Any(Function(One) ShellFiles.InProtected(One)) Then Exit Sub

      Dim Norm = Laid.Document_Commands.Named("Normalize")
      If Norm IsNot Nothing AndAlso Norm.Action IsNot Nothing Then Exit Sub
      If Norm IsNot Nothing AndAlso Norm.Submenus.Any(
            Function(One) One IsNot Nothing AndAlso Not One.Is_Separator AndAlso One.Caption.StartsWith("Filename", StringComparison.Ordinal)) _
         Then Exit Sub

      Dim Folder = ""
      Try
         ' TrimEnd lets a folder path with a trailing separator still give its parent, so
         ' "C:\A\B\" gives "C:\A". On error Folder stays "", which disables the entry.
         Folder = IO.Path.GetDirectoryName(Ok(0).TrimEnd(IO.Path.DirectorySeparatorChar))
      Catch
      End Try

      ' These copies freeze the lists as they were when the menu was built, so the click is not
      ' affected by later changes to the caller's lists.
      Dim R = Rows.ToList
      Dim C = Ok.ToList

      Dim It As New Menu_Item("Filename...",
         Sub() Start(R, C, Owner, AfterChange, Followed)) With {
            .Enabled = (Folder <> "" AndAlso ShellFiles.CanModify(Folder)),
            .Tip = "Number " & If(Ok.Count = 1, "this", "these") & " in the order shown"}

      Laid.Document_Commands.Submenu("Normalize").Submenus.Insert(0, It)
   End Sub


   ''' <summary>
   ''' Gives Nothing when there is no owner, when it is disposed, or when FindForm throws.
   ''' </summary>
   Private Shared Function WindowOf(Owner As Control) As IWin32Window
      Try
         Return If(Owner Is Nothing OrElse Owner.IsDisposed, Nothing, Owner.FindForm)
      Catch
         Return Nothing
      End Try
   End Function


#End Region


#Region "Doing it"


   ''' <summary>
   ''' Undoes moves from last to first, so a project folder moved after its file goes back before
   ''' the file does. A failed move is not rethrown; it is listed as "new  (was old)".
   ''' </summary>
   Private Shared Function PutBack(Made As List(Of SequenceStep)) As List(Of String)
      Dim Stuck As New List(Of String)
      For i As Integer = Made.Count - 1 To 0 Step -1
         Dim Step_ = Made(i)
         Try
            If IO.Directory.Exists(Step_.To_) Then
               IO.Directory.Move(Step_.To_, Step_.From_)
            Else
               IO.File.Move(Step_.To_, Step_.From_)
            End If
            FileChanges.Kept(Step_.From_)
         Catch ex As Exception
            Stuck.Add(SequencePlan.LastName(Step_.To_) & "  (was " & SequencePlan.LastName(Step_.From_) & ")")
         End Try
      Next
      Return Stuck
   End Function


   ''' <summary>
   ''' This is an Async Sub called from the menu, so any exception from Run is shown here, and if
   ''' Refusing itself throws, that error is swallowed.
   ''' </summary>
   Private Shared Async Sub Start(Rows As IList(Of String), Chosen As IList(Of String),
                                  Owner As Control, AfterChange As Action,
                                  Followed As Action(Of IReadOnlyDictionary(Of String, String)))
      Try
         Await Run(Rows, Chosen, Owner, AfterChange, Followed)
      Catch ex As Exception
         Try
            Refusing.Invoke(WindowOf(Owner), "Could not number those:" & vbCrLf & vbCrLf & ex.Message)
         Catch
         End Try
      End Try
   End Sub


   Public Enum Ended
      Done
      NothingToChange
      Declined
      Refused
      Failed
      Busy
   End Enum


   ' Keeps the given items, in order, and numbers them: asks about it, puts busy over the window, changes
   ' the names, puts back what will not give way, tells what happened, and says who was renamed so the
   ' selection can follow. AfterChange is run once the renaming was tried, before any failure is told.
   ' Paced says whether to report progress and let the window paint as it goes.

   Public Shared Async Function Run(Rows As IList(Of String), Chosen As IEnumerable(Of String), Owner As Control,
                              AfterChange As Action, Followed As Action(Of IReadOnlyDictionary(Of String, String)),
                              Optional Paced As Boolean = True) As Task(Of Ended)
      LastSaid = ""
      If Underway Then
         LastSaid = "Still numbering; wait until that is done."
         MailChecks.Tell(LastSaid)
         Return Ended.Busy
      End If

      Dim Window = WindowOf(Owner)

      ' Rows and Chosen pass the same two filters, so the plan matches picked items against the
      ' same set of rows.
      Dim AllRows = (From One In Rows Where Eligible(One) AndAlso Alone(One)).ToList
      Dim Picked = (From One In Chosen Where Eligible(One) AndAlso Alone(One)).ToList

      Dim Plan = SequencePlan.Make(AllRows, Picked, SequenceStyle.FromLabel(Preferences.NumberingStyle), Nothing)

      If Plan.Problem <> "" Then
         LastSaid = Plan.Problem & vbCrLf & vbCrLf & "Nothing was renamed."
         Refusing.Invoke(Window, LastSaid)
         Return Ended.Refused
      End If

      If Plan.Changes.Count = 0 Then
         ' With Picked 3 and Reformatted, the message reads "All 3 are numbered 1 to 3 already, in
         ' the style set in Settings, " followed by the style label.
         LastSaid = If(Plan.Reformatted,
            If(Plan.Picked = 1, "That is numbered 1 already", "All " & Plan.Picked & " are numbered 1 to " & Plan.Picked & " already") &
               ", in the style set in Settings, " & Plan.Style.Label & "; nothing to change.",
            If(Plan.Picked = 1, "That is", "Those are") & " already named as they would be numbered; nothing to change.")
         MailChecks.Tell(LastSaid)
         Return Ended.NothingToChange
      End If

      Stopping = False

      If Not Confirming(Window, Plan) Then
         Return Ended.Declined
      End If

      Underway = True

      Dim Hold As IDisposable = Nothing
      Dim ErrorText As String = ""

      Try
         Hold = Holding(Owner, AddressOf CancelNow)

         ErrorText = Await Perform(Plan, Paced)
      Catch ex As Exception
         ErrorText = ex.Message
      Finally
         ' Runs even when Perform throws, so the busy hold is always released and Underway is
         ' always reset.
         If Hold IsNot Nothing Then Hold.Dispose()
         Underway = False
      End Try

      If ErrorText = "" Then
         ' Pass on who was renamed to what, so the selection can follow.
         Dim NewName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
         For Each Change In Plan.Changes
            NewName(Change.Source) = Change.Target
         Next
         Try
            Followed?.Invoke(NewName)
         Catch

         End Try

         ' With Picked 3, First 1 and Last 3, this gives "Numbered 3 items, " then style wordings
         ' of 1 and 3 joined by " to ", then the count of Extra changes if there are any.
         LastSaid = "Numbered " & If(Plan.Picked = 1, "1 item", Plan.Picked & " items") & ", " &
                    Plan.Style.Wording(Plan.First, Plan.Width) &
                    If(Plan.Last <> Plan.First, " to " & Plan.Style.Wording(Plan.Last, Plan.Width), "") &
                    ", in the order shown." &
                    If(Plan.Changes.Any(Function(One) One.Extra), " " & Plan.Changes.Where(Function(One) One.Extra).Count() & " other names were padded to match.", "")
         MailChecks.Tell(LastSaid)
      Else
         LastSaid = ErrorText
         MailChecks.Tell("Not numbered. " & ErrorText)
      End If

      Try
         ' Runs after both success and failure, before the failure dialog, so the caller refreshes
         ' before the message appears.
         AfterChange?.Invoke()
      Catch

      End Try

      If ErrorText <> "" Then
         Refusing.Invoke(Window, "Could not number them:" & vbCrLf & vbCrLf & ErrorText)
         Return Ended.Failed
      End If

      Return Ended.Done
   End Function


   ''' <summary>
   ''' Returns "" on success, or otherwise the text that explains the stop.
   ''' </summary>
   Private Shared Async Function Perform(Plan As SequencePlan, Paced As Boolean) As Task(Of String)
      Dim Steps = Plan.Steps(Nothing)
      Dim Made As New List(Of SequenceStep)
      Dim Stop_ As String = ""

      ' Before anything moves, note what kind of thing each one is (a video project, an audio project,
      ' or neither) and which project folder belongs to it, while the list and the folders are still settled.

      Dim KindOf As New Dictionary(Of String, Boolean())(StringComparer.OrdinalIgnoreCase)
      Dim ProjectOf As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each Change In Plan.Changes
         Dim Video = False, Audio = False
         Try
            Dim Project = ItemMenu.ClaimedProject(Change.Source)
            If Project <> "" Then
               Video = ProjectFolders.IsVideoProjectName(Project)
               Audio = ProjectFolders.IsAudioProjectName(Project)
               ' Only a source that exists as a file gets its project folder carried; a folder
               ' source is recorded in KindOf alone.
               If IO.File.Exists(Change.Source) Then ProjectOf(Change.Source) = Project
            End If
         Catch

         End Try
         KindOf(Change.Source) = New Boolean() {Video, Audio}
      Next

      Dim Watch = Stopwatch.StartNew()
      Dim Done = 0L
      MailChecks.Working("Renaming " & Plan.Changes.Count & If(Plan.Changes.Count = 1, " item", " items") & "...   (Esc cancels)")

      ' Plan.Steps may contain more entries than Plan.Changes, so progress counts steps.
      For Each Step_ In Steps
         If Stopping Then
            Stop_ = "Stopped, as you asked."
            Exit For
         End If
         Try
            ' LettingGo comes before the move, and a failed move is answered with Kept before
            ' rethrowing, so the outer Catch can stop the loop.
            FileChanges.LettingGo(Step_.From_)
            Try
               If IO.Directory.Exists(Step_.From_) Then
                  IO.Directory.Move(Step_.From_, Step_.To_)
               Else
                  IO.File.Move(Step_.From_, Step_.To_)
               End If
            Catch
               FileChanges.Kept(Step_.From_)
               Throw
            End Try
            Made.Add(Step_)

            ' A file that has its own project folder takes that folder along under its new name.

            Dim ChildSource As String = Nothing
            If ProjectOf.TryGetValue(Step_.From_, ChildSource) Then
               Dim ProjectTo = ProjectFolders.ProjectOf(Step_.To_)
               FileChanges.LettingGo(ChildSource)
               Try
                  IO.Directory.Move(ChildSource, ProjectTo)
               Catch
                  FileChanges.Kept(ChildSource)
                  Throw
               End Try
               ' The folder move is recorded in Made so PutBack can undo it. The folder is then
               ' filed under the new path, so if a later step moves that path again, the folder
               ' follows.
               Made.Add(New SequenceStep(ChildSource, ProjectTo))
               ProjectOf.Remove(Step_.From_)
               ProjectOf(Step_.To_) = ProjectTo
            End If
         Catch ex As Exception
            Stop_ = SequencePlan.LastName(Step_.From_) & ": " & ex.Message
            Exit For
         End Try

         ' Every so often, say how far along it is, and let the window paint so it stays alive.
         If Paced AndAlso Watch.ElapsedMilliseconds - Done > 120 Then
            Done = Watch.ElapsedMilliseconds
            MailChecks.Working("Renaming " & Made.Count & " of " & Steps.Count & "...   (Esc cancels)")
            Await Task.Yield()
         End If
      Next


      If Stop_ <> "" Then
         Dim Back = PutBack(Made)
         If Back.Count > 0 Then
            ' Lists at most 10 items that could not be put back, so the message stays short.
            Stop_ &= vbCrLf & vbCrLf & "These could not be put back, and are called what they were renamed to:" & vbCrLf & String.Join(vbCrLf, Back.Take(10))
         Else
            Stop_ &= vbCrLf & vbCrLf & "Nothing was renamed."
         End If
         Return Stop_
      End If


      Dim Carried As New List(Of String)
      ' This step uses the kinds recorded before anything moved, because after the moves the
      ' sources no longer exist under their old names. A failure on one change skips only that
      ' change.
      For Each Change In Plan.Changes
         Try
            Dim Marks = KindOf(Change.Source)
            Carried.AddRange(ItemMenu.Carried(Change.Source, Change.Target, Marks(0), Marks(1)))
         Catch

         End Try
      Next

      For Each Step_ In Made
         ' Relocations are reported only after every step has worked; a stopped run reports none.
         FileChanges.Relocated(Step_.From_, Step_.To_)
      Next

      If Carried.Count > 0 Then
         ' Repeated messages are dropped, and the result is shown with no owner window.
         Refusing.Invoke(Nothing, String.Join(vbCrLf & vbCrLf, Carried.Distinct))
      End If

      Return ""
   End Function


#End Region


End Class
