' Turns a chosen set of paths and rename rules into a checked list of moves, then performs those
' moves on disk one at a time, undoing every completed step if the run is stopped or a move fails.
' Prepare filters and dedupes the choice, builds entries, asks BulkRenamer for the plan, checks it
' against the disk in DiskProblem, and turns the changing entries into BulkMove records in
' MakeMoves. Rename and Revert both funnel into Execute, which holds the spinner, runs Perform and
' reports through MailChecks. The shared Underway and Stopping flags tie these together: Underway
' refuses a second run while one is going, and Stopping, set by CancelNow, is read before each
' step.
Imports System.IO

''' <summary>Works out the renames that <see cref="BulkRenamer"/> plans
''' for the chosen items, checks them against the disk, and carries
''' them out or puts them back.</summary>
Public NotInheritable Class BulkRenameRun

    ''' <summary>
    ''' The class only holds shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Holds a spinner over the screen.  See <see cref="WorkingHold.Over"/>.</summary>
    Public Shared Property Holding As Func(Of Control, Action, IDisposable) =
        Function(Owner, Stop_) WorkingHold.Over(Owner, Stop_)

    ''' <summary>True while the renames are going.</summary>
    Public Shared ReadOnly Property IsWorking As Boolean
        Get
            Return Underway
        End Get
    End Property
    ''' <summary>
    ''' Set in Execute before the spinner appears and cleared in its Finally, so Rename and Revert
    ''' answer Busy for the whole run, including across the awaits in Perform.
    ''' </summary>
    Private Shared Underway As Boolean = False

    ''' <summary>Asks the renames to stop; the one under way
    ''' finishes first.</summary>
    Public Shared Sub CancelNow()
        ' Only raises the flag; Perform reads it before each step, so a move already started still
        ' completes, and then everything made so far is put back.
        Stopping = True
    End Sub
    ''' <summary>
    ''' Reset to False at the start of each Execute, so a cancel asked between runs does not stop
    ''' the next one.
    ''' </summary>
    Private Shared Stopping As Boolean = False

    ''' <summary>Lets a test make the disk say no to the n-th rename
    ''' in <see cref="Perform"/>; 0 for never.  Nothing sets it but
    ''' the test.</summary>
    Public Shared Property Breaking As Integer = 0

#Region "Filtering the choice"

    ''' <summary>The path without spaces around it or separators
    ''' at its end.</summary>
    Private Shared Function Plain(FullPath As String) As String
        ' Null counts as empty; " C:\Work\a.txt\ " becomes "C:\Work\a.txt", so one item chosen
        ' with and without a trailing separator counts once in Prepare's case-insensitive set.
        Return If(FullPath, "").Trim.TrimEnd(
            Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>Whether a file or folder is there.</summary>
    Private Shared Function Exists(FullPath As String) As Boolean
        ' Both kinds are checked because an entry may be a file or a folder; the clash checks in
        ' DiskProblem and Revert rely on this.
        Return File.Exists(FullPath) OrElse Directory.Exists(FullPath)
    End Function

    ''' <summary>The names in one folder.</summary>
    Private Shared Function NamesIn(Folder As String) As IEnumerable(Of String)
        ' Handed to BulkRenamer.Plan as its way of looking into a folder; it yields bare names,
        ' without the folder path, and ToList finishes the listing before returning.
        Return Directory.EnumerateFileSystemEntries(Folder) _
            .Select(Function(P) Path.GetFileName(P)).ToList()
    End Function

#End Region

#Region "Working out the whole"

    ''' <summary>The work set out, before anything is touched.</summary>
    Public Shared Function Prepare(Chosen As IEnumerable(Of String), Rules As BulkRules,
                                   Optional Now_ As Date = Nothing) As BulkJob
        ' A non-empty Problem is what Rename reads as a refusal, so every early return below
        ' either sets it or leaves it unset.
        Dim Job As New BulkJob With {.Rules = Rules}
        ' A Date cannot be Nothing, so this compares against the default Date value; passing that
        ' value, or nothing, uses the current time.
        If Now_ = Nothing Then Now_ = Now

        ' A claimed project folder stands for its unit file, and a path
        ' chosen twice counts once.
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Distinct As New List(Of String)
        ' A null choice behaves as an empty one and ends with "Nothing is chosen to rename."
        For Each P As String In If(Chosen, Enumerable.Empty(Of String)())
            ' The project folder is mapped to its unit file before the dedupe, so a claimed folder
            ' and its unit file chosen together become one entry.
            Dim Chose As String = AsPair(Plain(P))
            ' Blank paths and repeats, compared without case, are dropped without a skip note.
            If Chose = "" OrElse Not Seen.Add(Chose) Then Continue For
            ' Eligibility is checked before protection, so an item failing both is reported only
            ' as the program's or Windows' own.
            If Not SequenceRename.Eligible(Chose) Then
                Job.Skipped.Add(Path.GetFileName(Chose) & " is the program's or Windows' own, and is left alone")
                Continue For
            End If
            If ShellFiles.InProtected(Chose) Then
                Job.Skipped.Add(Path.GetFileName(Chose) & " is in a folder that is looked at here and never changed")
                Continue For
            End If
            Distinct.Add(Chose)
        Next
        ' Existence is checked in a second pass after all filtering; a path that has vanished
        ' becomes a skip note and does not fail the job.
        For Each P As String In Distinct
            Dim It As BulkEntry = EntryFor(P)
            If It Is Nothing Then
                Job.Skipped.Add(Path.GetFileName(P) & " is not there any more")
            Else
                Job.Entries.Add(It)
            End If
        Next
        ' With no entries, the first skip note becomes the message; choosing only two protected
        ' files reports the first of them. An empty plan is set so callers can read Plan without a
        ' null check.
        If Job.Entries.Count = 0 Then
            Job.Problem = If(Job.Skipped.Count > 0,
                "Nothing chosen can be renamed here: " & Job.Skipped(0) & ".",
                "Nothing is chosen to rename.")
            Job.Plan = New BulkPlan
            Return Job
        End If
        ' The planner sees only the BulkItem records, in Entries order, plus NamesIn for looking
        ' into folders.
        Job.Plan = BulkRenamer.Plan(Job.Entries.Select(Function(E) E.Item).ToList(),
                                    Rules, Now_, AddressOf NamesIn)
        If Job.Plan.FirstProblem <> "" Then
            Job.Problem = Job.Plan.FirstProblem
            Return Job
        End If
        ' When every planned name equals the current one, the job returns with no problem and no
        ' moves, which Rename reports as nothing to change.
        If Job.Plan.ChangedCount = 0 Then Return Job
        ' Moves are built only after the disk checks pass, so a refused job gets no moves from
        ' here.
        Job.Problem = DiskProblem(Job)
        If Job.Problem = "" Then MakeMoves(Job)
        Return Job
    End Function

    ''' <summary>Goes from a project folder to its unit file,
    ''' as long as an edit project is claiming it.</summary>
    Private Shared Function AsPair(Full As String) As String
        ' Any failure while probing the folder leaves the path as given.
        Try
            If Full = "" OrElse Not ProjectFolders.IsProjectName(Full) _
                    OrElse Not Directory.Exists(Full) Then Return Full
            ' Only a folder claimed by an edit project stands for its unit file; an unclaimed
            ' folder with a project name is renamed as a folder.
            If ItemMenu.ClaimedProject(Full) = "" Then Return Full
            Dim File_ As String = ProjectFolders.FileOf(Full)
            ' If the unit file is missing, the folder itself is kept.
            Return If(File.Exists(File_), File_, Full)
        Catch ex As Exception
            Return Full
        End Try
    End Function

    ''' <summary>The record of one full path, nothing if gone.</summary>
    Private Shared Function EntryFor(Full As String) As BulkEntry
        ' The folder check comes first, so a path that is a folder is read through DirectoryInfo.
        Dim IsFolder As Boolean = Directory.Exists(Full)
        Dim Info As FileSystemInfo
        If IsFolder Then
            Info = New DirectoryInfo(Full)
        ElseIf File.Exists(Full) Then
            Info = New FileInfo(Full)
        Else
            Return Nothing
        End If
        ' A claimed project folder is listed by its unit file's name and
        ' marked with a suffix; a file notes the project that claims it.
        Dim Name As String = Path.GetFileName(Full)
        Dim Suffix As String = ""
        Dim Project As String = ""
        If IsFolder Then
            ' A claimed folder arrives here when AsPair kept it, as when its unit file was not
            ' found; it is still planned under the unit file's name and treated as a file, and
            ' ".edit" marks that Source is the folder.
            If ProjectFolders.IsProjectName(Full) AndAlso
                    ItemMenu.ClaimedProject(Full) <> "" Then
                Name = ProjectFolders.FileNameOf(Full)
                Suffix = ".edit"
                IsFolder = False
            End If
        Else
            ' Project holds the claiming project's path, or "" when none; DiskProblem checks it
            ' and MakeMoves moves it alongside the file.
            Project = ItemMenu.ClaimedProject(Full)
        End If
        ' Parent is the folder that holds the item on disk; for a suffixed entry that is the
        ' project folder's parent.
        Dim One As New BulkItem(Name, Path.GetDirectoryName(Full), IsFolder)
        ' If the attributes cannot be read, the item is still listed, just without dates or the
        ' hidden flag.
        Try
            One.Created = Info.CreationTime
            One.Modified = Info.LastWriteTime
            One.Accessed = Info.LastAccessTime
            One.Hidden = (Info.Attributes And FileAttributes.Hidden) <> 0
        Catch ex As Exception
            ' The date fields stay empty.
        End Try
        ' Source keeps the real disk path, which for a suffixed entry is the folder, while Item
        ' carries the name the planner works on.
        Return New BulkEntry With {.Source = Full, .Item = One,
                                   .Suffix = Suffix, .Project = Project}
    End Function

    ''' <summary>The first reason the disk cannot take the job,
    ''' "" if none.</summary>
    Private Shared Function DiskProblem(Job As BulkJob) As String
        ' What is moving away frees its name for another.
        Dim Arranged As New Dictionary(Of String, BulkEntry)(StringComparer.OrdinalIgnoreCase)
        Dim Moving As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' This first pass collects every source that will move, and its project, so a target equal
        ' to something leaving is not counted as taken; swapping a.txt and b.txt passes this
        ' check.
        For Each One As BulkEntry In Job.Entries
            If Job.TargetOf(One) <> One.Source Then
                Moving.Add(One.Source)
                If One.Project <> "" Then Moving.Add(One.Project)
            End If
        Next
        ' This second pass returns at the first problem, so only one reason is given per job, and
        ' entries that keep their names are not checked at all.
        For Each One As BulkEntry In Job.Entries
            Dim Target As String = Job.TargetOf(One)
            If Target = One.Source Then Continue For
            Dim Folder As String = One.Item.Parent
            Dim WasCalled As String = Path.GetFileName(One.Source)
            ' Folder-level refusals come before any name clash is looked at.
            If Not ShellFiles.CanModify(Folder) Then
                Return Quote(WasCalled) & " is in " & Folder & ", which is not yours to change."
            End If
            If ClosedFolders.Closed(Folder) Then
                Return Quote(WasCalled) & " is in a download that has not been accepted yet, so its files keep the names they came with."
            End If
            ' Files with a project and suffixed entries get the extension and blank-name checks
            ' before the clash checks.
            If One.Project <> "" OrElse One.Suffix <> "" Then
                Dim PairProblem_ As String = PairProblem(One, Target)
                If PairProblem_ <> "" Then Return PairProblem_
            End If
            ' Arranged holds every target already claimed in this job, compared without case; two
            ' entries planned to one name are reported by their original names.
            If Arranged.ContainsKey(Target) Then
                Return Quote(Path.GetFileName(Arranged(Target).Source)) & " and " & Quote(WasCalled) & " would both end up as " & Quote(Path.GetFileName(Target)) & "."
            End If
            Arranged.Add(Target, One)
            ' A name held by something that is not moving is a clash; the last condition lets a
            ' case-only rename such as a.txt to A.txt pass, since the target then exists as the
            ' item itself.
            If Exists(Target) AndAlso Not Moving.Contains(Target) _
                    AndAlso Not String.Equals(Target, One.Source, StringComparison.OrdinalIgnoreCase) Then
                Return Quote(WasCalled) & " would be called " & Quote(Path.GetFileName(Target)) & ", but there is already something called that."
            End If
            If One.Project <> "" Then
                ' The project's new name must be free too.
                Dim AtTarget As String = ProjectFolders.ProjectOf(Target)
                If Arranged.ContainsKey(AtTarget) OrElse (Exists(AtTarget) AndAlso Not Moving.Contains(AtTarget)) Then
                    Return Quote(WasCalled) & " would be called " & Quote(Path.GetFileName(Target)) & ", but there is already an edit project called " & Quote(Path.GetFileName(AtTarget)) & "."
                End If
                Arranged(AtTarget) = One
            End If
            If One.Suffix <> "" Then
                ' For a suffixed entry, Target is the folder's new path; its unit file's new path
                ' must also be free, unless FileOf gives "".
                Dim FileAtTarget As String = ProjectFolders.FileOf(Target)
                If FileAtTarget <> "" AndAlso (Arranged.ContainsKey(FileAtTarget) _
                        OrElse (Exists(FileAtTarget) AndAlso Not Moving.Contains(FileAtTarget))) Then
                    Return Quote(ProjectFolders.FileNameOf(One.Source)) & " would be called " & Quote(ProjectFolders.FileNameOf(Target)) & ", but there is already something called that."
                End If
            End If
        Next
        ' "" means every changing entry passed.
        Return ""
    End Function

    ''' <summary>The first thing wrong with renaming a unit file or a
    ''' file with an edit project, "" if nothing.</summary>
    Private Shared Function PairProblem(One As BulkEntry, Target As String) As String
        ' For a suffixed entry both names are the unit file's, derived from the folder paths;
        ' otherwise they are the plain file names.
        Dim WasCalled As String = If(One.Suffix <> "",
            ProjectFolders.FileNameOf(One.Source), Path.GetFileName(One.Source))
        Dim BecomesCalled As String = If(One.Suffix <> "",
            ProjectFolders.FileNameOf(Target), Path.GetFileName(Target))
        ' The extension comparison ignores case: report.DOCX to report.docx passes, while
        ' report.docx to report.txt is refused.
        If Not String.Equals(Path.GetExtension(WasCalled),
                Path.GetExtension(BecomesCalled), StringComparison.OrdinalIgnoreCase) Then
            Return Quote(WasCalled) & If(One.Suffix <> "",
                " is being edited", " has an edit project beside it") &
                ", so it cannot change its extension: that would turn it into another kind of file. Accept or forget the changes first."
        End If
        ' A name that would be only an extension, such as ".docx" or "   .docx", is refused.
        If Path.GetFileNameWithoutExtension(BecomesCalled).Trim = "" Then _
            Return Quote(WasCalled) & " would have no name before " &
            Path.GetExtension(BecomesCalled) & ", and so would no longer be what it is being edited as."
        Return ""
    End Function

    Private Shared Function Quote(Name As String) As String
        Return """" & Name & """"
    End Function

    ''' <summary>Turns the entries that are changing into moves,
    ''' with the project first wherever one is named.</summary>
    Private Shared Sub MakeMoves(Job As BulkJob)
        ' Follows Entries order; for a file with a project, the project's move, flagged by the
        ' third argument, is added ahead of the file's own move.
        For Each One As BulkEntry In Job.Entries
            Dim Target As String = Job.TargetOf(One)
            If Target = One.Source Then Continue For
            If One.Project <> "" Then _
                Job.Moves.Add(New BulkMove(One.Project, ProjectFolders.ProjectOf(Target), True))
            Job.Moves.Add(New BulkMove(One.Source, Target, False))
        Next
    End Sub

    ''' <summary>An outcome that ends a run before any rename; it is
    ''' told to the user unless the run was only busy.</summary>
    Private Shared Function Said(How As BulkOutcome.Ended, Words As String) As BulkOutcome
        Dim Given As New BulkOutcome With {.Result = How, .Said = Words}
        ' Busy endings are returned silently; every other ending here is also passed to
        ' MailChecks.Tell.
        If How <> BulkOutcome.Ended.Busy Then MailChecks.Tell(Words)
        Return Given
    End Function

#End Region

#Region "Doing the renames"

    ''' <summary>Puts back, last first, the names made so far; the ones
    ''' that would not go are named, for the message.</summary>
    Private Shared Function PutBack(Made As List(Of SequenceStep)) As List(Of String)
        Dim Failed As New List(Of String)
        ' Undoing last first is needed when names are reused: for the steps a→t, b→a, t→b, undoing
        ' t→b first frees t, then b and a go back in turn, while forward order would fail at once.
        For I As Integer = Made.Count - 1 To 0 Step -1
            Dim Step_ As SequenceStep = Made(I)
            Try
                ' The current name is checked as a folder first, otherwise it is moved back as a
                ' file.
                If Directory.Exists(Step_.To_) Then
                    Directory.Move(Step_.To_, Step_.From_)
                Else
                    File.Move(Step_.To_, Step_.From_)
                End If
                ' Failures are collected rather than thrown, so one stuck item does not stop the
                ' rest from going back.
                FenreVel.FileChanges.Kept(Step_.From_)
            Catch ex As Exception
                ' Each failure reads as the current name followed by "(was" and the original name.
                Failed.Add(SequencePlan.LastName(Step_.To_) & "  (was " &
                           SequencePlan.LastName(Step_.From_) & ")")
            End Try
        Next
        Return Failed
    End Function

    ''' <summary>Plans and then renames the chosen, putting all of
    ''' them back when stopped or when the disk will not do.</summary>
    Public Shared Async Function Rename(Chosen As IEnumerable(Of String), Rules As BulkRules,
                                          Owner As Control,
                                          Followed As Action(Of IReadOnlyDictionary(Of String, String)),
                                          Optional Paced As Boolean = True) As Task(Of BulkOutcome)
        ' Checked before any planning, so a busy call touches nothing.
        If Underway Then
            Return Said(BulkOutcome.Ended.Busy, "Still renaming; wait until that is done.")
        End If
        MailChecks.Working("Working out the new names...")
        ' Prepare runs synchronously before the first await.
        Dim Job As BulkJob = Prepare(Chosen, Rules)
        If Job.Problem <> "" Then
            Return Said(BulkOutcome.Ended.Refused, Job.Problem & " Nothing was renamed.")
        End If
        ' No moves and no problem means every entry already has its planned name; the wording
        ' follows the number of entries.
        If Job.Moves.Count = 0 Then
            Return Said(BulkOutcome.Ended.NothingToChange,
                If(Job.Entries.Count = 1, "That already has", "Those already have") &
                " the names the rules give; nothing to change.")
        End If
        Dim Given As BulkOutcome = Await Execute(Job.Moves, Owner, Followed, Paced, "Renaming")
        If Given.Result = BulkOutcome.Ended.Done Then
            ' Job.Changing is used rather than the move count, since a file with a project adds
            ' two moves.
            Dim Done As Integer = Job.Changing
            ' Execute's Said carries the follow-up notes, each led by a space, so they land after
            ' the summary, as in "Renamed 3 items. 2 left alone by the filters."
            Given.Said = "Renamed " & If(Done = 1, "1 item", Done & " items") & "." &
                If(Job.Plan.LeftOut > 0, " " & Job.Plan.LeftOut & " left alone by the filters.", "") &
                If(Job.Skipped.Count > 0, " " & Job.Skipped.Count & " not for renaming here.", "") &
                Given.Said
            MailChecks.Tell(Given.Said)
        End If
        Return Given
    End Function

    ''' <summary>Puts back the moves a rename made, each by its
    ''' <see cref="BulkMove.Back"/>; refuses when the disk no longer
    ''' has things as that rename left them.</summary>
    Public Shared Async Function Revert(Done As IList(Of BulkMove), Owner As Control,
                                          Followed As Action(Of IReadOnlyDictionary(Of String, String)),
                                          Optional Paced As Boolean = True) As Task(Of BulkOutcome)
        If Underway Then
            Return Said(BulkOutcome.Ended.Busy, "Still renaming; wait until that is done.")
        End If
        If Done Is Nothing OrElse Done.Count = 0 Then _
            Return Said(BulkOutcome.Ended.NothingToChange, "There is nothing to revert.")
        ' Each recorded move is reversed by its own Back, keeping the order of Done.
        Dim Back As List(Of BulkMove) = Done.Select(Function(M) M.Back()).ToList()
        ' Arriving holds the current names that are about to move away, so a target held by one of
        ' them counts as free.
        Dim Arriving As New HashSet(Of String)(
            Back.Select(Function(M) M.Source), StringComparer.OrdinalIgnoreCase)
        ' Every move is checked before any is made, so a refusal changes nothing on disk.
        For Each M As BulkMove In Back
            If Not Exists(M.Source) Then _
                Return Said(BulkOutcome.Ended.Refused,
                    Quote(Path.GetFileName(M.Source)) & " is not there any more, so the last rename cannot be reverted. Nothing was changed.")
            ' The same case-only exception as in DiskProblem applies.
            If Exists(M.Target) AndAlso Not Arriving.Contains(M.Target) _
                    AndAlso Not String.Equals(M.Target, M.Source, StringComparison.OrdinalIgnoreCase) Then
                Return Said(BulkOutcome.Ended.Refused,
                    "Something else is now called " & Quote(Path.GetFileName(M.Target)) & ", so the last rename cannot be reverted. Nothing was changed.")
            End If
        Next
        Dim Given As BulkOutcome = Await Execute(Back, Owner, Followed, Paced, "Putting back")
        If Given.Result = BulkOutcome.Ended.Done Then
            ' Only moves without WithFile are counted as names.
            Dim Returned As Integer = Back.Where(Function(M) Not M.WithFile).Count
            Given.Said = "Put back " & If(Returned = 1, "1 name", Returned & " names") & "." & Given.Said
            MailChecks.Tell(Given.Said)
        End If
        Return Given
    End Function

    ''' <summary>Makes the moves one at a time under the spinner,
    ''' putting the lot back if it comes to that.</summary>
    Private Shared Async Function Execute(Moves As IList(Of BulkMove), Owner As Control,
                                          Followed As Action(Of IReadOnlyDictionary(Of String, String)),
                                          Paced As Boolean, Verb As String) As Task(Of BulkOutcome)
        Dim Put_ As New BulkOutcome
        ' Both flags are set before the first await, so a call arriving during the run sees
        ' Underway.
        Stopping = False
        Underway = True
        Dim takeIt As IDisposable = Nothing
        Dim Stopped As String = ""
        Dim Made As New List(Of SequenceStep)
        Dim Complaints As New List(Of String)
        Try
            ' Holding is a settable property, so the spinner can be replaced; it is given
            ' CancelNow as its stop action.
            takeIt = Holding.Invoke(Owner, AddressOf CancelNow)
            Stopped = Await Perform(Moves, Paced, Verb, Made, Complaints)
        Catch ex As Exception
            ' An exception from Holding or Perform becomes the failure message; Perform puts back
            ' its own failed steps before returning.
            Stopped = ex.Message
        Finally
            ' The spinner is closed and Underway cleared even on failure, and before the follow-up
            ' below runs.
            If takeIt IsNot Nothing Then takeIt.Dispose()
            Underway = False
        End Try
        If Stopped = "" Then
            ' A failure in the caller's follow-up does not undo the renames.
            Dim Following As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Following maps each old path to its new one, project moves included, and Done keeps
            ' every move so Revert can reverse the run.
            For Each M As BulkMove In Moves
                Following(M.Source) = M.Target
                Put_.Done.Add(M)
            Next
            Try
                If Followed IsNot Nothing Then Followed(Following)
            Catch ex As Exception
            End Try
            Put_.Result = BulkOutcome.Ended.Done
            ' Duplicate notes are dropped; the rest are joined with spaces and led by one, ready
            ' to append to a summary.
            Put_.Said = If(Complaints.Count > 0, " " & String.Join(" ", Complaints.Distinct()), "")
        Else
            Put_.Result = BulkOutcome.Ended.Failed
            Put_.Said = Stopped
            ' The failure is told here, and the same text is returned for the caller.
            MailChecks.Tell("Not renamed. " & Stopped)
        End If
        Return Put_
    End Function

    ''' <summary>Renames the moves one at a time, each by <see
    ''' cref="File.Move"/> or <see cref="Directory.Move"/>.  Each is told
    ''' as being let go of so the folder watcher does not see it going
    ''' by.  "" when through, else what went wrong, with everything
    ''' put back.</summary>
    Private Shared Async Function Perform(Moves As IList(Of BulkMove), Paced As Boolean,
                                          Verb As String, Made As List(Of SequenceStep),
                                          Complaints As List(Of String)) As Task(Of String)
        ' Each move becomes a change in a SequencePlan, and the disk steps come from Steps; the
        ' opening message counts moves while progress counts steps.
        Dim Plan As New SequencePlan
        For Each M As BulkMove In Moves
            Plan.Changes.Add(New SequenceChange(M.Source, M.Target, False))
        Next
        Dim Steps As List(Of SequenceStep) = Plan.Steps(Nothing)
        Dim Stopped As String = ""
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Dim Showed As Long = 0
        MailChecks.Working(Verb & " " & Moves.Count & If(Moves.Count = 1, " item", " items") & "...   (Esc cancels)")
        For Each Step_ As SequenceStep In Steps
            ' Read before each step; a move in progress is never interrupted.
            If Stopping Then
                Stopped = "Stopped, as you asked."
                Exit For
            End If
            Try
                ' Breaking = 2 lets the first step complete and fails the second, so the put-back
                ' path runs.
                If Breaking > 0 AndAlso Made.Count + 1 = Breaking Then _
                    Throw New IOException("The disk said no (a test asked for this failure).")
                ' The watcher is told before the move; if the move throws, Kept withdraws that
                ' notice and the error reaches the outer Catch.
                FenreVel.FileChanges.LettingGo(Step_.From_)
                Try
                    If Directory.Exists(Step_.From_) Then
                        Directory.Move(Step_.From_, Step_.To_)
                    Else
                        File.Move(Step_.From_, Step_.To_)
                    End If
                Catch
                    FenreVel.FileChanges.Kept(Step_.From_)
                    Throw
                End Try
                ' Made records only completed steps, which is what PutBack undoes.
                Made.Add(Step_)
            Catch ex As Exception
                ' The message names the item by its current last name, then the error.
                Stopped = SequencePlan.LastName(Step_.From_) & ": " & ex.Message
                Exit For
            End Try
            ' With Paced, progress is shown at most about every 120 ms, and the yield lets the
            ' window handle input such as Esc; with Paced False the loop never awaits, so a cancel
            ' from the window cannot arrive mid-run.
            If Paced AndAlso Clock.ElapsedMilliseconds - Showed > 120 Then
                Showed = Clock.ElapsedMilliseconds
                MailChecks.Working(Verb & " " & Made.Count & " of " & Steps.Count &
                    "...   (Esc cancels)")
                Await Task.Yield()
            End If
        Next
        If Stopped <> "" Then
            ' Nothing is kept halfway: put it all back.
            Dim StillOut As List(Of String) = PutBack(Made)
            Made.Clear()
            If StillOut.Count > 0 Then
                ' At most ten stuck items are listed in the message.
                Stopped &= vbCrLf & vbCrLf &
                    "These could not be put back, and are called what they were renamed to:" & vbCrLf &
                    String.Join(vbCrLf, StillOut.Take(10))
            Else
                Stopped &= vbCrLf & vbCrLf & "Nothing was renamed."
            End If
            Return Stopped
        End If
        For Each M As BulkMove In Moves
            Try
                ' Follow-up runs only after every step succeeded; a target that is a claimed
                ' project folder gets the video and audio flags, and its notes are flattened onto
                ' one line.
                If ProjectFolders.IsProjectName(M.Target) AndAlso Directory.Exists(M.Target) AndAlso
                        ItemMenu.ClaimedProject(M.Target) <> "" Then
                    For Each Fix As String In ItemMenu.Carried(M.Source, M.Target,
                            ProjectFolders.IsVideoProjectName(M.Target),
                            ProjectFolders.IsAudioProjectName(M.Target))
                        Complaints.Add(Fix.Replace(vbCrLf & vbCrLf, " ").Replace(vbCrLf, " "))
                    Next
                    ' Skips the general call below, so a project folder is not carried twice.
                    Continue For
                End If
                ' Any exception in one move's follow-up is ignored, and the remaining moves still
                ' get theirs.
                Complaints.AddRange(ItemMenu.Carried(M.Source, M.Target, False, False))
            Catch ex As Exception
            End Try
        Next
        ' The watcher hears about the new places only after all the follow-up calls.
        For Each Step_ As SequenceStep In Made
            FenreVel.FileChanges.Relocated(Step_.From_, Step_.To_)
        Next
        ' "" means every step completed and nothing was put back.
        Return ""
    End Function

#End Region

End Class
