Imports System.IO
Imports System.Threading
Imports FenreVel

Public NotInheritable Class RenderQueue

    '----------------------------------------------------------------------
    ' Every edit asks for a fresh film of its video's folder. Films are made
    ' one at a time on a background thread, urgent ones first.
    '
    ' An edit while a film is being made does not stop it at once: once the
    ' running job knows its recipe, the instructions are read again, and the
    ' job is stopped only if they have changed since.
    '
    ' A film finished while a viewer shows the old one is held back, and put
    ' in place once no viewer uses it.
    '
    ' When a place is being released by something else, work that reads from
    ' it is suspended until the place stays or moves, or the patience runs
    ' out.
    '
    ' Accepting the changes makes the film in full quality and puts it and
    ' the folder in their published place, but only if the instructions are
    ' still the ones the film was made from.
    '
    ' Work left over at a close is written down and taken up again at the
    ' next start.
    '----------------------------------------------------------------------

    Private Shared ReadOnly Gate As New Object

    ' Work not yet taken up, in the order it was asked
    Private Shared ReadOnly Waiting As New List(Of Job)

    ' The job being worked on, or Nothing
    Private Shared Running As Job = Nothing

    ' Films made while a viewer shows the old one, waiting to be put in place
    Private Shared ReadOnly HeldBack As New Dictionary(Of String, Held)

    ' Work to be taken up again at the next start
    Private Shared ReadOnly Recorded As New List(Of Job)

    ' Places where work must wait, each to an end at some time
    Private Shared ReadOnly Suspended As New List(Of Suspension)
    ''' <summary>
    ''' How long a suspension lasts when neither a stay nor a move is heard for the place.
    ''' </summary>
    Private Shared ReadOnly Patience As TimeSpan = TimeSpan.FromSeconds(60)

    ' Work to be done once a folder's video is no longer being needed,
    ' each with the folder it is waiting for
    Private Shared ReadOnly Afterwards As New List(Of KeyValuePair(Of String, Action))

    ''' <summary>
    ''' Each viewer is called with a film and says whether it shows it. A viewer that throws counts
    ''' as not showing.
    ''' </summary>
    Private Shared ReadOnly Watchers As New List(Of Func(Of String, Boolean))

    ' Wakes the worker when there is new work
    Private Shared ReadOnly Wake As New SemaphoreSlim(0)

    Private Shared Worker As Threading.Thread = Nothing
    Private Shared Generation As Integer = 0
    Private Shared Closing As Boolean = False

    Private Shared Context As Threading.SynchronizationContext = Nothing

    ' Set while the queue itself is moving or replacing files, so that the
    ' change messages about them are ignored
    Private Shared Announcing As Boolean = False

    ' A replacement for the film maker, when set
    Public Shared Property Maker As Func(Of Job, Threading.CancellationToken, Task(Of FilmRender.Outcome))
    Public Shared Property WorkRoot As String = ""
    Public Shared Property PendingFile As String = ""

    Public Shared ReadOnly Property Installing As Boolean
        Get
            ' True while the queue is moving or replacing its own files.
            Return Announcing
        End Get
    End Property

    '----------------------------------------------------------------------
    ' How many films have been started
    '----------------------------------------------------------------------

    Private Shared _Begun As Integer

    Public Shared ReadOnly Property Begun As Integer
        Get
            ' Begun is raised with Interlocked and read here without the gate.
            Return Threading.Volatile.Read(_Begun)
        End Get
    End Property

    '----------------------------------------------------------------------
    ' Raised whenever a piece of work ends, with why it ended as it did. It
    ' is raised on the context first listened on, when there is one.
    '----------------------------------------------------------------------

    Public Shared Event Finished(Folder As String, Said As Result)

    '----------------------------------------------------------------------
    ' The progress of an acceptance being made, a fraction from nothing to
    ' everything, raised on the context first listened on when there is one
    '----------------------------------------------------------------------

    Public Shared Event Progressed(Folder As String, Fraction As Double)

    ''' <summary>
    ''' Only shared members, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

    '----------------------------------------------------------------------
    ' One piece of work, for making or accepting one video's film, and the
    ' progress of making it so far
    '----------------------------------------------------------------------

    Public NotInheritable Class Job
        Public Property Folder As String = ""
        Public Property Urgent As Boolean = False
        Public Property Publish As Boolean = False
        Public Property Adopts As Boolean = False
        ''' <summary>
        ''' Set only from the record at the next start. An empty value accepts any recipe.
        ''' </summary>
        Public Property ExpectedHash As String = ""
        ' The recipe of the instructions being made, once it is known
        Public Property Hash As String = ""
        Public Property Project As VideoProject
        Public Property Target As String = ""
        ' The files the script reads, from the instructions
        Public Property Sources As New List(Of String)
        ''' <summary>
        ''' Set when the job comes to rest. From then on CancelPublish leaves it alone and Halt
        ''' stops waiting for it.
        ''' </summary>
        Friend Settling As Boolean = False
        ''' <summary>
        ''' The generation when the job was made. A job from before a reset is never put back in the
        ''' line, whether by suspension, retry or change.
        ''' </summary>
        Friend Born As Integer = Generation
        Friend Cause As Causes = Causes.None
        Friend Stopper As New Threading.CancellationTokenSource
        ''' <summary>
        ''' Counts the retries already made. A retry is added only while this is below 3.
        ''' </summary>
        Friend Tries As Integer = 0
    End Class

    Private NotInheritable Class Held
        Public Job As Job
        Public Plan As FilmRender.Staging
    End Class

    Private NotInheritable Class Suspension
        Public Where As String
        Public Expires As DateTime
    End Class

    Friend Enum Causes
        None
        Superseded
        ' Stopped only until the file change is heard that says it may run again
        Suspended
        Dropped
        Closing
        ' Work to accept changes that the user wanted to stop
        Canceled
    End Enum

    '----------------------------------------------------------------------
    ' What becomes of a job worked on
    ' Published is a film made ready and then seen to have been put in place
    '----------------------------------------------------------------------

    Public Enum Outcomes
        Made
        UpToDate
        Empty
        Held
        Failed
        Dropped
        Elsewhere
        Published
    End Enum

    Public NotInheritable Class Result
        Public Property Folder As String = ""
        Public Property Outcome As Outcomes
        Public Property Why As String = ""
        Public Property Note As String = ""
        ' The film the job is about
        Public Property Film As String = ""
    End Class

    '----------------------------------------------------------------------
    ' Ask for a folder's film. A job already waiting for the folder is used
    ' again, and a running one for it is checked to see whether it is still
    ' current.
    '----------------------------------------------------------------------

    Public Shared Sub Post(Folder As String, Optional Urgent As Boolean = False,
                           Optional Adopt As Boolean = False)
        If String.IsNullOrWhiteSpace(Folder) Then Exit Sub
        Listening()
        Dim Key = KeyOf(Folder)
        Dim Superseded As Job = Nothing
        Dim ClearPlan As FilmRender.Staging = Nothing
        SyncLock Gate
            If Closing Then
                ' Closing is no place for new work, but it is remembered so
                ' that the next start makes it
                Recorded.Add(New Job With {.Folder = Folder})
                Exit Sub
            End If
            ' While an acceptance is waiting or under way, an edit adds nothing. The acceptance
            ' checks the instructions itself before anything is replaced.
            If IsBeingPublished(Key) Then Exit Sub
            Dim Held As Held = Nothing
            If HeldBack.TryGetValue(Key, Held) Then
                ' A new edit makes the film waiting for the viewer out of date
                HeldBack.Remove(Key)
                ClearPlan = Held.Plan
            End If
            Dim Already = Waiting.FirstOrDefault(
                Function(One As Job) KeyOf(One.Folder) = Key)
            If Already IsNot Nothing Then
                Already.Urgent = Already.Urgent OrElse Urgent
                Already.Adopts = Already.Adopts OrElse Adopt
                ' A fresh edit clears the recipe a recorded job was queued for, so the job is not
                ' dropped as out of date at 1079.
                Already.ExpectedHash = ""
            Else
                Waiting.Add(New Job With {
                    .Folder = Folder, .Urgent = Urgent, .Adopts = Adopt})
            End If
            If Running IsNot Nothing AndAlso KeyOf(Running.Folder) = Key Then
                ' The running job is checked against the instructions once it
                ' knows its recipe
                Running.Urgent = Running.Urgent OrElse Urgent
                Running.Adopts = Running.Adopts OrElse Adopt
                Superseded = Running
            End If
            ' Called inside the gate, so the check for a live worker and the start of a new one
            ' are not raced.
            Started()
        End SyncLock
        If ClearPlan IsNot Nothing Then FilmRender.Discard(ClearPlan)
        Wake.Release()
        ' Recheck sleeps while it waits, so it runs on the thread pool instead of the caller's
        ' thread.
        If Superseded IsNot Nothing Then Task.Run(Sub() Recheck(Superseded, Key))
    End Sub

    Private Shared Function IsBeingPublished(Key As String) As Boolean
        Return (Running IsNot Nothing AndAlso Running.Publish AndAlso
            KeyOf(Running.Folder) = Key) OrElse
            Waiting.Any(Function(One As Job) One.Publish AndAlso KeyOf(One.Folder) = Key)
    End Function

    '----------------------------------------------------------------------
    ' Accepting the changes makes the video's film in full quality, and the
    ' folder is given the place its project has for it. While an acceptance
    ' is in the line or being made, an edit asks for nothing more.
    '----------------------------------------------------------------------

    Public Shared Sub PostPublish(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Exit Sub
        Listening()
        ' The folder is kept without a trailing separator, and the published target is built from
        ' it.
        Dim Trimmed = Folder.TrimEnd(Path.DirectorySeparatorChar,
                                     Path.AltDirectorySeparatorChar)
        Dim Key = KeyOf(Trimmed)
        Dim Stopping As Job = Nothing
        Dim ClearPlan As FilmRender.Staging = Nothing
        SyncLock Gate
            If Closing Then Exit Sub
            If IsBeingPublished(Key) Then Exit Sub
            Dim Held As Held = Nothing
            If HeldBack.TryGetValue(Key, Held) Then
                ' The acceptance to come takes the place of the film waiting
                ' for the viewer
                HeldBack.Remove(Key)
                ClearPlan = Held.Plan
            End If
            ' The acceptance takes the place of every waiting job for the folder.
            Waiting.RemoveAll(Function(One As Job) KeyOf(One.Folder) = Key)
            If Running IsNot Nothing AndAlso KeyOf(Running.Folder) = Key Then
                ' The acceptance takes the place of the film being made, so
                ' it is stopped
                Running.Cause = Causes.Superseded
                Stopping = Running
            End If
            Waiting.Add(New Job With {.Folder = Trimmed, .Urgent = True, .Publish = True})
            Started()
        End SyncLock
        If ClearPlan IsNot Nothing Then FilmRender.Discard(ClearPlan)
        ' Cancel runs the token's callbacks on this thread, so it is called only after the gate is
        ' let go.
        If Stopping IsNot Nothing Then Stopping.Stopper.Cancel()
        Wake.Release()
    End Sub

    '----------------------------------------------------------------------
    ' A video left with nothing to make no longer needs what is kept for it,
    ' so that is let go. The folder itself stays.
    '----------------------------------------------------------------------

    Friend Shared Sub Unmade(Folder As String)

        Document_VideoProject.Forget(Folder)
        FilmMakers.Forget(Folder)

        Try
            ' The work folder is looked up by Build.mp4 in the folder.
            Dim Work = FilmRender.WorkFolderOf(WorkRoot, Path.Combine(Folder, "Build.mp4"))
            If IO.Directory.Exists(Work) Then IO.Directory.Delete(Work, True)
        Catch Ex As Exception
            ' A stubborn leftover is cleaned up the next time

        End Try

    End Sub

    ''' <summary>
    ''' Whether an acceptance for this folder is waiting or under way, so
    ''' that it may not be accepted again yet. False in all the other cases.
    ''' </summary>
    Public Shared Function IsPublishing(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        SyncLock Gate
            Return IsBeingPublished(KeyOf(Folder))
        End SyncLock
    End Function

    '----------------------------------------------------------------------
    ' Stops an acceptance the user no longer wants. One still in the line is
    ' dropped at once; one being made is stopped, unless it is already
    ' settling, in which case it runs to the end.
    '----------------------------------------------------------------------

    Public Shared Sub CancelPublish(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Exit Sub
        Dim Key = KeyOf(Folder)
        Dim Stopping As Job = Nothing
        Dim Dropped As List(Of Job)
        SyncLock Gate
            Dropped = Waiting.Where(Function(One As Job) One.Publish AndAlso
                KeyOf(One.Folder) = Key).ToList()
            Waiting.RemoveAll(Function(One As Job) One.Publish AndAlso
                KeyOf(One.Folder) = Key)
            ' A settling job is already being put in place and its stopper no longer reaches it,
            ' so it is left to finish.
            If Running IsNot Nothing AndAlso Running.Publish AndAlso
                KeyOf(Running.Folder) = Key AndAlso Not Running.Settling Then
                ' Reported as dropped once the job comes to rest
                Running.Cause = Causes.Canceled
                Stopping = Running
            End If
        End SyncLock
        ' The landings are not awaited here, and each reports its drop on the context.
        For Each One In Dropped
            Landed(One, New Result With {.Folder = One.Folder,
                .Outcome = Outcomes.Dropped, .Why = "Accepting the changes was canceled."})
        Next
        If Dropped.Count > 0 Then Concluded(Key)
        If Stopping IsNot Nothing Then Stopping.Stopper.Cancel()
    End Sub

    '----------------------------------------------------------------------
    ' Once the running job knows its recipe, the instructions are read again.
    ' If they still give the same recipe, the waiting copy of the job is not
    ' needed and goes; otherwise the running job is stopped so that the
    ' waiting one makes the newer film.
    '----------------------------------------------------------------------

    Private Shared Sub Recheck(Under As Job, Key As String)

        ' Waits up to 250 × 20 ms, about 5 seconds, for the running job to learn its recipe, and
        ' gives up at once if the job stops running.
        For Time = 0 To 249

            If Under.Hash <> "" Then Exit For

            SyncLock Gate
                If Not ReferenceEquals(Running, Under) Then Exit Sub
            End SyncLock

            Threading.Thread.Sleep(20)

        Next

        Dim Reading As ProjectFile.Reading
        Dim Recipe = ""

        Try
            Reading = ProjectFile.Read(VideoFolder.InstructionsOf(Under.Folder))
            If Reading.Project Is Nothing OrElse Reading.IsReadOnly Then Exit Sub
            ' Recipe(Project, 0, 6) must match the arguments used in Producing, SameInstructions
            ' and Record, or the recipes compared would never agree.
            Recipe = Planner.Recipe(Reading.Project, 0, 6).Hash
        Catch Ex As Exception
            ' Instructions that can not be read leave both jobs as they are
            Exit Sub
        End Try

        Dim Cancel As Boolean = False

        SyncLock Gate
            ' The job may have ended during the read, so it is checked again under the gate before
            ' either job is touched.
            If Not ReferenceEquals(Running, Under) Then Exit Sub
            If Recipe = Under.Hash Then
                Waiting.RemoveAll(Function(One As Job) KeyOf(One.Folder) = Key)
            Else
                ' With Superseded as the cause, Stopped neither requeues nor reports the job, so
                ' only the waiting copy goes on.
                Under.Cause = Causes.Superseded
                Cancel = True
            End If
        End SyncLock

        If Cancel Then Under.Stopper.Cancel()

    End Sub

    '----------------------------------------------------------------------
    ' Whether a job for the folder is running or waiting
    '----------------------------------------------------------------------

    Public Shared Function Wants(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        Dim Key = KeyOf(Folder)
        SyncLock Gate
            If Running IsNot Nothing AndAlso KeyOf(Running.Folder) = Key Then Return True
            Return Waiting.Any(Function(One As Job) KeyOf(One.Folder) = Key)
        End SyncLock
    End Function

    ''' <summary>
    ''' Whether the folder's film is made from its instructions as they stand now: the recipe the
    ''' film carries is the instructions' own. False when either cannot be read.
    ''' </summary>
    Public Shared Function IsCurrent(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        Try
            Dim Reading = ProjectFile.Read(VideoFolder.InstructionsOf(Folder))
            If Reading.Project Is Nothing Then Return False
            Dim Film = Path.Combine(Folder, BuildNameOf(Reading.Project))
            Return File.Exists(Film) AndAlso FilmRender.RecipeOf(Film) = Planner.Recipe(Reading.Project, 0, 6).Hash
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function IsHeld(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        SyncLock Gate
            Return HeldBack.ContainsKey(KeyOf(Folder))
        End SyncLock
    End Function

    Public Shared ReadOnly Property IsBusy As Boolean
        Get
            SyncLock Gate
                Return Running IsNot Nothing OrElse Waiting.Count > 0
            End SyncLock
        End Get
    End Property

    ' The folders waiting, in the order they were asked
    Public Shared ReadOnly Property Line As IReadOnlyList(Of String)
        Get
            SyncLock Gate
                Return Waiting.Select(Function(One As Job) One.Folder).ToList()
            End SyncLock
        End Get
    End Property

    ' The folder whose video is being made, or empty
    Public Shared ReadOnly Property Making As String
        Get
            SyncLock Gate
                Return If(Running Is Nothing, "", Running.Folder)
            End SyncLock
        End Get
    End Property

    '----------------------------------------------------------------------
    ' A viewer is a function that says whether a film is being shown. A film
    ' a viewer shows is not replaced; the new one is held back until no
    ' viewer uses it.
    '----------------------------------------------------------------------

    Public Shared Sub Watching(Viewer As Func(Of String, Boolean))
        If Viewer Is Nothing Then Exit Sub
        SyncLock Gate
            If Not Watchers.Contains(Viewer) Then Watchers.Add(Viewer)
        End SyncLock
    End Sub

    Public Shared Sub Unwatching(Viewer As Func(Of String, Boolean))
        SyncLock Gate
            Watchers.Remove(Viewer)
        End SyncLock
        ' Without this viewer, held films may now be free, so each is tried at once.
        InstallAll()
    End Sub

    Private Shared Function InUse(Film As String) As Boolean
        Dim Viewing As List(Of Func(Of String, Boolean))
        SyncLock Gate
            ' The viewers are copied under the gate and called outside it, so a viewer runs
            ' without the gate held.
            Viewing = Watchers.ToList()
        End SyncLock
        For Each Viewing_ In Viewing
            Try
                If Viewing_(Film) Then Return True
            Catch Ex As Exception
                ' One failing viewer does not speak for the others

            End Try
        Next
        Return False
    End Function

    '----------------------------------------------------------------------
    ' A film held for a viewer is put in its place when no viewer uses it
    '----------------------------------------------------------------------

    Public Shared Sub Install(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Exit Sub
        Dim Key = KeyOf(Folder)
        Dim Held As Held = Nothing
        SyncLock Gate
            If Not HeldBack.TryGetValue(Key, Held) Then Exit Sub
            If Closing Then Exit Sub
        End SyncLock
        ' Viewers are asked outside the gate, and the removal is checked again, because a Post or
        ' another Install may have taken the held film in the meantime.
        If InUse(Held.Plan.Target) Then Exit Sub
        SyncLock Gate
            ' Only the caller that removes the entry puts the film in place, so it is placed at
            ' most once.
            If Not HeldBack.Remove(Key) Then Exit Sub
        End SyncLock
        RaiseFinished(Putting(Held.Job, Held.Plan))
        Concluded(Key)
    End Sub

    Private Shared Sub InstallAll()
        Dim Waiting As List(Of String)
        SyncLock Gate
            Waiting = HeldBack.Values.Select(Function(One As Held) One.Job.Folder).ToList()
        End SyncLock
        For Each Waiting_ In Waiting
            Install(Waiting_)
        Next
    End Sub

    '----------------------------------------------------------------------
    ' Something to be done once no job for a folder is running or waiting.
    ' If there is none, or the queue is closing, it is done at once.
    '----------------------------------------------------------------------

    Public Shared Sub WhenDone(Folder As String, Then_ As Action)
        If Then_ Is Nothing Then Exit Sub
        If Not String.IsNullOrWhiteSpace(Folder) Then
            SyncLock Gate
                ' During a close the action runs at once, since Close has already run the deferred
                ' ones.
                If Not Closing AndAlso
                    (Waiting.Any(Function(One As Job) KeyOf(One.Folder) = KeyOf(Folder)) OrElse
                    (Running IsNot Nothing AndAlso KeyOf(Running.Folder) = KeyOf(Folder))) Then
                    Afterwards.Add(New KeyValuePair(Of String, Action)(KeyOf(Folder), Then_))
                    Exit Sub
                End If
            End SyncLock
        End If
        Try
            Then_.Invoke()
        Catch Ex As Exception
            ' Only a tidying up

        End Try
    End Sub

    Private Shared Sub Concluded(Key As String)
        Dim Run As New List(Of Action)
        SyncLock Gate
            ' The actions wait while a job for the folder is still running or waiting, for example
            ' a retry just queued.
            If Running IsNot Nothing AndAlso KeyOf(Running.Folder) = Key Then Exit Sub
            If Waiting.Any(Function(One As Job) KeyOf(One.Folder) = Key) Then Exit Sub
            ' Walking backward lets entries be removed by index, and inserting at the front keeps
            ' the actions in the order they were added.
            For I = Afterwards.Count - 1 To 0 Step -1
                If Afterwards(I).Key = Key Then
                    Run.Insert(0, Afterwards(I).Value)
                    Afterwards.RemoveAt(I)
                End If
            Next
        End SyncLock
        For Each Run_ In Run
            Try
                Run_.Invoke()
            Catch Ex As Exception

            End Try
        Next
    End Sub

    '----------------------------------------------------------------------
    ' Starts listening for file changes. The context first listened on is
    ' kept, so that the events about the work are raised there.
    '----------------------------------------------------------------------

    Public Shared Sub Listening()
        FileChanges.Listening()
        ' The first context seen is kept until Reset clears it.
        If Context Is Nothing Then
            Dim Here = Threading.SynchronizationContext.Current
            If Here IsNot Nothing Then Context = Here
        End If
    End Sub

    '----------------------------------------------------------------------
    ' The worker thread is started when there is work and none is alive. It
    ' carries the generation it was started in, and ends once a reset has
    ' moved the generation on.
    '----------------------------------------------------------------------

    Private Shared Sub Started()
        ' After a reset, Worker is Nothing, so the next work starts a new thread in the new
        ' generation.
        If Worker Is Nothing OrElse Not Worker.IsAlive Then
            Dim Mine = Generation
            Worker = New Threading.Thread(Sub() Working(Mine)) With {
                .IsBackground = True,
                .Priority = Threading.ThreadPriority.BelowNormal,
                .Name = "Render queue"}
            Worker.Start()
        End If
    End Sub

    '----------------------------------------------------------------------
    ' Take the next job up and make the film, and wait for new work when
    ' there is nothing to do.
    '----------------------------------------------------------------------

    Private Shared Sub Working(Mine As Integer)
        Do
            Dim One As Job = Nothing
            SyncLock Gate
                If Mine <> Generation Then Exit Sub
                One = Chosen()
                If One IsNot Nothing Then
                    Waiting.Remove(One)
                    Running = One
                End If
            End SyncLock
            If One Is Nothing Then
                ' The timeout lets suspensions that have run out be noticed even when nothing
                ' releases the semaphore.
                Wake.Wait(500)
                Continue Do
            End If
            Try
                ' This is a thread of its own, and Make never comes back to a context, so blocking
                ' here is only a wait.
                Make(One).GetAwaiter().GetResult()
            Catch Ex As Exception
                Landed(One, New Result With {.Folder = One.Folder,
                    .Outcome = Outcomes.Failed, .Why = "Could not update: " & Ex.Message
                    }).GetAwaiter().GetResult()
            End Try
            SyncLock Gate
                ' Producing may have cleared Running already, or a reset may have, so only this
                ' job is cleared.
                If ReferenceEquals(Running, One) Then Running = Nothing
            End SyncLock
            ' Called after Running is cleared, so the actions waiting on the folder can run once
            ' no job for it is left.
            Concluded(KeyOf(One.Folder))
        Loop
    End Sub

    ' The first urgent job that is not suspended, or else the first job that
    ' is not suspended
    Private Shared Function Chosen() As Job
        Dim Now = DateTime.UtcNow
        ' Suspensions that have run out are dropped here, at most 60 seconds after they began.
        Suspended.RemoveAll(Function(One As Suspension) One.Expires < Now)
        Dim Preferred As Job = Nothing
        For Each One In Waiting
            If Not IsSuspended(One) Then
                If One.Urgent Then Return One
                If Preferred Is Nothing Then Preferred = One
            End If
        Next
        Return Preferred
    End Function

    Private Shared Function IsSuspended(One As Job) As Boolean
        For Each Pause In Suspended
            If Touches(One, Pause.Where) Then Return True
        Next
        Return False
    End Function

    ' Whether the job's folder and the place lie one within the other, or
    ' the job reads a file within the place
    Private Shared Function Touches(One As Job, Where As String) As Boolean
        If FileChanges.Within(One.Folder, Where) OrElse FileChanges.Within(Where, One.Folder) Then Return True
        For Each Source In One.Sources
            If FileChanges.Within(Source, Where) Then Return True
        Next
        Return False
    End Function

    ' A suspended job goes back in the line; one stopped by a close is
    ' remembered for the next start; a canceled acceptance is reported as
    ' dropped
    Private Shared Function Stopped(One As Job) As Task

        Dim Cause As Causes
        SyncLock Gate
            Cause = One.Cause
            Select Case Cause
                Case Causes.Suspended
                    One.Cause = Causes.None
                    ' A fresh stopper, so the earlier cancellation does not stop the next run.
                    One.Stopper = New Threading.CancellationTokenSource
                    If One.Born = Generation Then Waiting.Add(One)
                Case Causes.Closing
                    ' Made again at the next start
                    If Not One.Publish AndAlso Not Recorded.Contains(One) Then Recorded.Add(One)
            End Select
        End SyncLock
        If Cause = Causes.Canceled Then
            Return Landed(One, New Result With {
                .Folder = One.Folder, .Outcome = Outcomes.Dropped,
                .Why = "Accepting the changes was canceled."})
        End If
        Return Task.CompletedTask

    End Function

    Private Shared Sub Progressing(Folder As String, Fraction As Double)
        Dim RaiseProgressed As Action = Sub() RaiseEvent Progressed(Folder, Fraction)
        Dim Where = Context
        Try
            If Where Is Nothing Then
                RaiseProgressed.Invoke()
            Else
                Where.Post(Sub(State As Object) RaiseProgressed.Invoke(), Nothing)
            End If
        Catch Ex As Exception
            ' A progress report that can not be delivered is simply lost

        End Try
    End Sub

    Private Shared Function SourcesOf(Project As VideoProject,
                                      Folder As String) As List(Of String)

        Dim Files = New List(Of String)
        Dim Used = New HashSet(Of String)
        For Each Layer_ In Project.Layers
            For Each Moment_ In Layer_.Moments
                Used.Add(Moment_.Asset)
            Next
        Next
        For Each Asset_ In Project.Assets
            ' Only assets used by some moment count, and an asset whose file can not be worked out
            ' is left out.
            If Not Used.Contains(Asset_.Id) Then Continue For
            Dim File = ""
            Try
                File = FilmRender.SourcePathOf(Folder, Asset_)
            Catch Ex As Exception
                ' Nothing for an asset that can not be worked out
            End Try
            If File <> "" Then Files.Add(File)
        Next

        Return Files

    End Function

    '----------------------------------------------------------------------
    ' The film whose tags carry on into the new film: the previous build,
    ' else the folder's original. A preview whose target is already there
    ' carries nothing.
    '----------------------------------------------------------------------

    Private Shared Function TagsComeFrom(Folder As String, Target As String,
                                         Accepting As Boolean) As String
        Try
            If Not Accepting AndAlso IO.File.Exists(Target) Then Return ""
            Dim Film = Path.Combine(Folder, "Build.mp4")
            If IO.File.Exists(Film) AndAlso Not Document_Video.IsEmptyFilm(Film) Then Return Film
            Dim Original = VideoFolder.OriginalOf(Folder)
            If Original <> "" AndAlso Not Document_Video.IsEmptyFilm(Original) Then Return Original
        Catch Ex As Exception
            ' No tags are carried when the films can not be read

        End Try
        Return ""
    End Function

    '----------------------------------------------------------------------
    ' A job comes to rest: with a plan, the film is put in place (or held
    ' for a viewer), and the result is reported on the listening context
    '----------------------------------------------------------------------

    Private Shared Function Landed(One As Job, Said As Result,
                                   Optional Plan As FilmRender.Staging = Nothing) As Task
        ' Settling is set before the landing is posted, so CancelPublish and Halt see at once that
        ' the job has only its landing left.
        One.Settling = True
        ' Continuations run apart from TrySetResult, so the worker does not go on inside the
        ' context's call.
        Dim Done As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim Settle As Action =
            Sub()
                Try
                    Dim Outcome = Said
                    If Plan IsNot Nothing Then Outcome = Landing(One, Plan)
                    RaiseFinished(Outcome)
                Catch Ex As Exception

                Finally
                    Done.TrySetResult(True)
                End Try
            End Sub
        Dim Where = Context
        If Where Is Nothing Then
            Settle.Invoke()
        Else
            Where.Post(Sub(State As Object) Settle.Invoke(), Nothing)
        End If
        ' When there is a context, the worker waits here until the context has run the landing.
        Return Done.Task
    End Function

    Private Shared Function Landing(One As Job, Plan As FilmRender.Staging) As Result
        Dim Key = KeyOf(One.Folder)
        SyncLock Gate
            ' At a close the film is not put in place. The job is remembered for the next start,
            ' unless it is an acceptance.
            If Closing Then
                If Not One.Publish AndAlso Not Recorded.Contains(One) Then Recorded.Add(One)
                FilmRender.Discard(Plan)
                Return New Result With {.Folder = One.Folder, .Outcome = Outcomes.Dropped,
                    .Film = Plan.Target}
            End If
        End SyncLock
        If One.Publish Then
            Return Published(One, Plan)
        ElseIf InUse(Plan.Target) Then
            Dim Born As Integer
            SyncLock Gate
                HeldBack(Key) = New Held With {.Job = One, .Plan = Plan}
                Born = Generation
            End SyncLock
            ' Not awaited: the held film is tried again in the background every half second.
            Patiently(One.Folder, Born)
            Return New Result With {.Folder = One.Folder, .Outcome = Outcomes.Held,
                .Film = Plan.Target}
        Else
            Return Putting(One, Plan)
        End If
    End Function

    Private Shared Function Putting(One As Job, Plan As FilmRender.Staging) As Result
        If One.Publish Then Return Published(One, Plan)

        Dim Had = IO.File.Exists(Plan.Target)
        Dim Retry As Boolean = False
        Dim Why = ""

        ' A target already made from this recipe is left in place and the new film is discarded.
        If Had AndAlso One.Hash <> "" Then
            Dim Current = ""
            Try
                ' A film only in the cloud is not read. Its recipe stays empty and the new film is
                ' put in place.
                If Not FrameStack.IsCloudOnly(Plan.Target) Then Current = FilmRender.RecipeOf(Plan.Target)
            Catch Ex As Exception

            End Try
            If Current = One.Hash Then
                FilmRender.Discard(Plan)
                FilmMakers.Saved(One.Folder, One.Hash)
                Return New Result With {.Folder = One.Folder, .Outcome = Outcomes.UpToDate,
                    .Film = Plan.Target}
            End If
        End If

        ' Announcing makes HeardReleasing, HeardStayed and HeardMoved ignore the changes the queue
        ' makes itself.
        Announcing = True
        Try
            If Had Then FileChanges.LettingGo(Plan.Target)
            Try
                Why = FilmRender.Install(Plan, Retry)
            Finally
                ' Kept always follows LettingGo, even when the install throws.
                If Had Then FileChanges.Kept(Plan.Target)
            End Try
        Finally
            Announcing = False
        End Try

        ' A failed install that may be retried queues a new job, with at most three more tries.
        ' Publish is never set here, because acceptances leave at 788.
        If Retry Then
            SyncLock Gate
                If One.Tries < 3 AndAlso One.Born = Generation Then
                    Waiting.Add(New Job With {.Folder = One.Folder, .Urgent = One.Urgent,
                        .Tries = One.Tries + 1, .Adopts = One.Adopts})
                End If
            End SyncLock
            Wake.Release()
            Return New Result With {.Folder = One.Folder, .Outcome = Outcomes.Failed,
                .Why = Why, .Film = Plan.Target}
        ElseIf Why <> "" Then
            Return New Result With {.Folder = One.Folder, .Outcome = Outcomes.Failed,
                .Why = "Could not update: " & Why, .Film = Plan.Target}
        Else
            If One.Hash <> "" Then FilmMakers.Saved(One.Folder, One.Hash)
            Return New Result With {.Folder = One.Folder, .Outcome = Outcomes.Made,
                .Film = Plan.Target}
        End If
    End Function

    '----------------------------------------------------------------------
    ' The accepted film and the folder are put in their published place,
    ' but only while the instructions are still the ones the film was made
    ' from
    '----------------------------------------------------------------------

    Private Shared Function Published(One As Job, Plan As FilmRender.Staging) As Result
        Dim Folder = One.Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim Finished = ProjectFolders.FileOf(Folder)
        Dim Failing As Func(Of String, Result) =
            Function(Why As String) New Result With {.Folder = One.Folder,
                .Outcome = Outcomes.Failed, .Why = Why, .Film = Plan.Target}

        ' Sources that changed during making start a new acceptance, with at most three more
        ' tries. The plan is discarded either way.
        Dim Changed = FilmRender.ChangedSince(Plan)
        If Changed <> "" Then
            FilmRender.Discard(Plan)
            SyncLock Gate
                If One.Tries < 3 AndAlso One.Born = Generation Then
                    Waiting.Add(New Job With {.Folder = One.Folder, .Urgent = True,
                        .Publish = True, .Tries = One.Tries + 1})
                End If
            End SyncLock
            Wake.Release()
            Return Failing(Changed & " The film is being made again.")
        ElseIf Not SameInstructions(Folder, One.Hash) Then
            FilmRender.Discard(Plan)
            Return Failing("The video was changed while its film was being made, so nothing was replaced. Accept the changes again.")
        ElseIf Finished = "" Then
            FilmRender.Discard(Plan)
            Return Failing("That is not a video's project, so nothing was replaced.")
        End If

        Dim ReadyFile = ""
        Dim Problem = FilmRender.ReadyToPlace(Plan, ReadyFile)
        If Problem <> "" Then
            FilmRender.Discard(Plan)
            Return Failing("The new film could not be got ready to be put in place, so nothing was replaced: " & Problem)
        End If

        Dim Had = IO.File.Exists(Finished)
        Dim Note = ""
        Announcing = True
        Try
            FileChanges.LettingGo(Finished)
            FileChanges.LettingGo(Folder)
            ' The instructions are read again after the places are let go, because they may have
            ' changed since the first check.
            If Not SameInstructions(Folder, One.Hash) Then
                Told(Finished, Folder)
                FilmRender.Discard(Plan)
                Return Failing("The video was changed while its film was being made, so nothing was replaced. Accept the changes again.")
            End If
            Dim Placing = Publishing.PutInPlace(Folder, ReadyFile, Nothing, "Accepting changes")
            If Placing.Item1 <> "" Then
                ' Every LettingGo that is not followed by a move is answered with Kept, so
                ' listeners do not stay waiting on the place.
                Told(Finished, Folder)
                ' When the message names the ready file, the staging is kept, so the file it names
                ' stays.
                If Not Placing.Item1.Contains(ReadyFile) Then FilmRender.Discard(Plan)
                Return Failing(Placing.Item1)
            End If
            FilmRender.Placed(Plan)
            Note = Placing.Item2
            ' If the folder is still there, only its cached project is forgotten. If it was taken
            ' into the published place, everything kept for it is let go.
            If IO.Directory.Exists(Folder) Then
                Document_VideoProject.Forget(Folder)
            Else
                Unmade(Folder)
            End If
            If Had Then
                FileChanges.Kept(Finished)
            Else
                ' With no finished file before, the folder is reported as having become the
                ' finished file.
                FileChanges.Relocated(Folder, Finished)
            End If
            If IO.Directory.Exists(Folder) Then
                FileChanges.Kept(Folder)
            Else
                FileChanges.Removed(Folder)
            End If
        Finally
            Announcing = False
        End Try

        Return New Result With {.Folder = One.Folder, .Outcome = Outcomes.Published,
            .Film = Plan.Target, .Note = Note}
    End Function

    Private Shared Sub Told(Finished As String, Folder As String)
        FileChanges.Kept(Finished)
        FileChanges.Kept(Folder)
    End Sub

    Private Shared Function SameInstructions(Folder As String, Hash As String) As Boolean
        Try
            ' A failure to read counts as changed instructions, so nothing is replaced.
            Dim Reading = ProjectFile.Read(VideoFolder.InstructionsOf(Folder))
            Return Reading.Project IsNot Nothing AndAlso
                Planner.Recipe(Reading.Project, 0, 6).Hash = Hash
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub RaiseFinished(Said As Result)
        If Said Is Nothing Then Exit Sub
        Try
            RaiseEvent Finished(Said.Folder, Said)
        Catch Ex As Exception

        End Try
    End Sub

    Private Shared Function BuildNameOf(Project As VideoProject) As String
        Dim Name = Path.GetFileName(If(Project.BuildName, ""))
        If Name <> "" Then Return Name
        Return "Build.mp4"
    End Function

    '----------------------------------------------------------------------
    ' Where the target is missing but the folder holds exactly one other
    ' film made by a recipe, that film is moved to the target. The film
    ' moved is returned, or empty.
    '----------------------------------------------------------------------

    Public Shared Function OwnFilm(Folder As String, Target As String) As String
        Try
            If IO.File.Exists(Target) Then Return ""
            Dim Original = VideoFolder.OriginalOf(Folder)
            Dim Extension = Path.GetExtension(Target)
            Dim Found = ""
            For Each Candidate In IO.Directory.EnumerateFiles(Folder)
                If String.Equals(Path.GetExtension(Candidate), Extension, StringComparison.OrdinalIgnoreCase) Then
                    If Original = "" OrElse Not String.Equals(Candidate, Original, StringComparison.OrdinalIgnoreCase) Then
                        If Not FrameStack.IsCloudOnly(Candidate) AndAlso
                            (IO.File.GetAttributes(Candidate) And FileAttributes.Hidden) = 0 AndAlso
                            TagFields.Recipe(Candidate) <> "" Then
                            ' A second candidate makes the choice unclear, so nothing is moved.
                            If Found <> "" Then Return ""
                            Found = Candidate
                        End If
                    End If
                End If
            Next
            If Found = "" Then Return ""
            Announcing = True
            Try
                FileChanges.LettingGo(Found)
                Try
                    IO.File.Move(Found, Target)
                Catch Ex As Exception
                    ' When the move fails, the film is announced as kept where it was.
                    FileChanges.Kept(Found)
                    Return ""
                End Try
                FileChanges.Relocated(Found, Target)
            Finally
                Announcing = False
            End Try
            Return Found
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function KeyOf(Folder As String) As String
        Try
            ' Keys ignore case and a trailing separator, so "C:\Videos\A\" and "c:\videos\a" give
            ' the same key. When the path can not be resolved, the lowercased text is used as it
            ' is.
            Return Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar,
                Path.AltDirectorySeparatorChar).ToLowerInvariant()
        Catch Ex As Exception
            Return If(Folder, "").ToLowerInvariant()
        End Try
    End Function

    '----------------------------------------------------------------------
    ' Making one job, and laying it to rest if it was stopped
    '----------------------------------------------------------------------

    Private Shared Async Function Make(One As Job) As Task
        Dim Interrupted As Boolean = False
        Try
            Await Producing(One).ConfigureAwait(False)
        Catch Ex As Exception When One.Stopper.IsCancellationRequested
            Interrupted = True
        End Try
        If Interrupted Then Await Stopped(One).ConfigureAwait(False)
    End Function

    Private Shared Async Function Producing(One As Job) As Task

        If One.Stopper.IsCancellationRequested Then
            Await Stopped(One).ConfigureAwait(False)
            Return
        End If

        Dim Folder = One.Folder

        If Not IO.Directory.Exists(Folder) Then
            ' A missing folder after a stop was asked for is treated as a stop, not as a drop.
            If One.Stopper.IsCancellationRequested Then
                Await Stopped(One).ConfigureAwait(False)
                Return
            End If
            Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.Dropped,
                .Why = "The video's folder is not there."}).ConfigureAwait(False)
            Return
        End If

        Dim Instructions = VideoFolder.InstructionsOf(Folder)
        Dim Reading As ProjectFile.Reading = If(Instructions = "", Nothing, ProjectFile.Read(Instructions))
        If Reading Is Nothing OrElse Reading.Project Is Nothing Then
            If One.Stopper.IsCancellationRequested Then
                Await Stopped(One).ConfigureAwait(False)
                Return
            End If
            Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.Failed,
                .Why = If(Reading Is Nothing, "There are no instructions in this folder.", Reading.Why)
                }).ConfigureAwait(False)
            Return
        End If

        If Reading.IsReadOnly Then
            Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.Failed,
                .Why = Reading.Why}).ConfigureAwait(False)
            Return
        End If

        Dim Project = Reading.Project
        Dim Target = If(One.Publish,
            If(ProjectFolders.FileOf(Folder) <> "", ProjectFolders.FileOf(Folder),
                Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)),
            Path.Combine(Folder, BuildNameOf(Project)))
        One.Project = Project
        One.Target = Target
        ' A lone film made by a recipe is moved to the target first, so the up-to-date check below
        ' can find it.
        If Not One.Publish Then OwnFilm(Folder, Target)

        If Planner.FrameCount(Project) = 0 Then
            If One.Publish Then
                Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.Failed,
                    .Why = "There is nothing in the video to accept yet.", .Film = Target}).ConfigureAwait(False)
                Return
            End If
            Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.Empty,
                .Why = "Nothing to watch yet.", .Film = Target}).ConfigureAwait(False)
            Return
        End If

        Dim Hash = Planner.Recipe(Project, 0, 6).Hash
        One.Hash = Hash
        ' A job taken up from the record is dropped when the instructions no longer give the
        ' recipe written down at the close.
        If One.ExpectedHash <> "" AndAlso One.ExpectedHash <> Hash Then
            Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.Dropped,
                .Why = "The instructions are not the ones this film was queued for."}).ConfigureAwait(False)
            Return
        End If

        If Not One.Publish Then
            Try
                ' A target that is only in the cloud counts as up to date without being read, and
                ' the maker is saved only when the target can be read.
                If IO.File.Exists(Target) AndAlso
                    (FrameStack.IsCloudOnly(Target) OrElse FilmRender.RecipeOf(Target) = Hash) Then
                    If Not FrameStack.IsCloudOnly(Target) Then FilmMakers.Saved(Folder, Hash)
                    Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.UpToDate,
                        .Film = Target}).ConfigureAwait(False)
                    Return
                End If
            Catch Ex As Exception
                ' A film that can not be read is simply made again
            End Try
            ' Adopting makes this PC the maker of the recipe. Otherwise only the PC that is the
            ' maker of the recipe makes its film.
            If One.Adopts Then
                FilmMakers.Saved(Folder, Hash)
            ElseIf Not FilmMakers.IsMaker(Folder, Hash) Then
                Await Landed(One, New Result With {.Folder = Folder, .Outcome = Outcomes.Elsewhere,
                    .Film = Target,
                    .Why = "Out of date: the video was changed on the other PC, which makes its film."
                    }).ConfigureAwait(False)
                Return
            End If
        End If

        Dim Sources = SourcesOf(Project, Folder)
        SyncLock Gate
            ' The files read are known only now, so the suspension check is repeated here. A job
            ' that touches a suspended place goes back in the line with a fresh stopper and clears
            ' Running itself. The worker then leaves Running alone, because it is no longer this
            ' job.
            One.Sources = Sources
            If IsSuspended(One) Then
                One.Cause = Causes.None
                One.Stopper = New Threading.CancellationTokenSource
                If One.Born = Generation Then Waiting.Add(One)
                Running = Nothing
                Return
            End If
        End SyncLock

        If One.Stopper.IsCancellationRequested Then
            Await Stopped(One).ConfigureAwait(False)
            Return
        End If

        Threading.Interlocked.Increment(_Begun)

        Dim Rendered As FilmRender.Outcome = Nothing
        Try
            Dim Custom = Maker
            If Custom IsNot Nothing Then
                Rendered = Await Custom.Invoke(One, One.Stopper.Token).ConfigureAwait(False)
            Else
                Dim Options As New FilmRender.Options With {
                    .Hold = True, .WorkRoot = WorkRoot,
                    .PriorityNow = Function() If(One.Urgent, ProcessPriorityClass.Normal, ProcessPriorityClass.BelowNormal)}
                If One.Publish Then
                    Options.Quality = FilmRender.Quality.Publish
                    Options.PriorityNow = Function() ProcessPriorityClass.Normal
                    Options.CarryFrom = TagsComeFrom(Folder, Target, True)
                    Options.Progress = Sub(Fraction As Double) Progressing(Folder, Fraction)
                Else
                    Options.CarryFrom = TagsComeFrom(Folder, Target, False)
                End If
                Rendered = Await FilmRender.RenderAsync(Project, Folder, Target, Options,
                    One.Stopper.Token).ConfigureAwait(False)
            End If
        Catch Ex As Exception
            Rendered = New FilmRender.Outcome With {.Why = "Could not update: " & Ex.Message}
        End Try

        If Rendered Is Nothing Then Rendered = New FilmRender.Outcome With {.Why = "Could not update."}

        ' The stopper is checked even when the render did not report itself canceled, so a stop
        ' asked late still counts.
        If Rendered.Canceled OrElse One.Stopper.IsCancellationRequested Then
            FilmRender.Discard(Rendered.Staging)
            Await Stopped(One).ConfigureAwait(False)
            Return
        End If

        ' Sources changed during making, so a fresh job is queued and this one ends without a
        ' result. After three tries the film is landed as it is.
        If Rendered.Changed AndAlso One.Tries < 3 Then
            SyncLock Gate
                One.Tries += 1
                If One.Born = Generation Then
                    Waiting.Add(New Job With {.Folder = One.Folder, .Urgent = One.Urgent,
                        .Tries = One.Tries, .Publish = One.Publish, .Adopts = One.Adopts})
                End If
            End SyncLock
            FilmRender.Discard(Rendered.Staging)
            Return
        End If

        If Rendered.Staging IsNot Nothing Then
            Await Landed(One, Nothing, Rendered.Staging).ConfigureAwait(False)
            Return
        End If

        Dim Said As New Result With {.Folder = Folder, .Film = Target}
        If Rendered.Made Then
            Said.Outcome = Outcomes.Made
        ElseIf Rendered.UpToDate Then
            Said.Outcome = Outcomes.UpToDate
        ElseIf Rendered.Why = "Nothing to watch yet." Then
            Said.Outcome = Outcomes.Empty
            Said.Why = Rendered.Why
        Else
            Said.Outcome = Outcomes.Failed
            Said.Why = If(Rendered.Why <> "", Rendered.Why, "Could not update.")
        End If
        Await Landed(One, Said).ConfigureAwait(False)

    End Function

    '----------------------------------------------------------------------
    ' A film held for a viewer is tried again every half second, until it is
    ' put in place, let go, or the queue is closed or reset
    '----------------------------------------------------------------------

    Private Shared Async Function Patiently(Folder As String, Born As Integer) As Task
        Try
            Do
                ' Each attempt is posted to the context, like the rest of the landing.
                Await Task.Delay(500).ConfigureAwait(False)
                SyncLock Gate
                    If Born <> Generation OrElse Closing OrElse
                        Not HeldBack.ContainsKey(KeyOf(Folder)) Then Return
                End SyncLock
                Dim Where = Context
                If Where Is Nothing Then
                    Install(Folder)
                Else
                    Where.Post(Sub(State As Object) Install(Folder), Nothing)
                End If
            Loop
        Catch Ex As Exception

        End Try
    End Function

    '----------------------------------------------------------------------
    ' The queue listens for file changes from its first use
    '----------------------------------------------------------------------

    Shared Sub New()
        ' Static handlers, added on the first use of the class and never removed.
        AddHandler FileChanges.Releasing, AddressOf HeardReleasing
        AddHandler FileChanges.Stayed, AddressOf HeardStayed
        AddHandler FileChanges.Moved, AddressOf HeardMoved
        AddHandler FileChanges.Gone, AddressOf HeardGone
    End Sub

    Private Shared Sub HeardReleasing(Where As String)
        If Announcing OrElse String.IsNullOrWhiteSpace(Where) Then Exit Sub
        Dim Stop_ As Job = Nothing
        Dim Descending As New List(Of FilmRender.Staging)
        SyncLock Gate
            ' Work reading from the place is held back for the patience, 60 seconds, unless a stay
            ' or move is heard sooner.
            Suspended.Add(New Suspension With {
                .Where = Where, .Expires = DateTime.UtcNow + Patience})
            ' A running job that touches the place is stopped and suspended
            If Running IsNot Nothing AndAlso Touches(Running, Where) Then
                Running.Cause = Causes.Suspended
                Stop_ = Running
            End If
            ' A film held for a viewer inside the place is let go
            For Each Waiting_ In HeldBack.Keys.ToList()
                If FileChanges.Within(HeldBack(Waiting_).Job.Folder, Where) Then
                    Descending.Add(HeldBack(Waiting_).Plan)
                    HeldBack.Remove(Waiting_)
                End If
            Next
        End SyncLock
        For Each Inflight In Descending
            FilmRender.Discard(Inflight)
        Next
        ' Halt runs after the gate is let go, so the stopping job can take the gate while it
        ' settles.
        Halt(Stop_)
    End Sub

    ' Asks a job to stop and waits up to three seconds for it to settle or
    ' end, so that its files are let go before the caller goes on
    Private Shared Sub Halt(Stop_ As Job)
        If Stop_ Is Nothing Then Exit Sub
        Stop_.Stopper.Cancel()
        For Time = 0 To 299
            ' A settling job waits on the context for its landing, which may be the thread in
            ' Halt, so Halt stops waiting once the job is settling. It waits at most 300 × 10 ms,
            ' about 3 seconds.
            If Stop_.Settling OrElse Not IsRunning(Stop_) Then Exit For
            Threading.Thread.Sleep(10)
        Next
    End Sub

    Private Shared Function IsRunning(One As Job) As Boolean
        SyncLock Gate
            Return ReferenceEquals(Running, One)
        End SyncLock
    End Function

    ' The place stays where it was, so the work suspended for it may run again
    Private Shared Sub HeardStayed(Where As String)
        If Announcing OrElse String.IsNullOrWhiteSpace(Where) Then Exit Sub
        SyncLock Gate
            ' Suspensions for the place and for any place within it are lifted.
            Suspended.RemoveAll(Function(One As Suspension) _
                String.Equals(One.Where, Where, StringComparison.OrdinalIgnoreCase) OrElse
                FileChanges.Within(One.Where, Where))
        End SyncLock
        Wake.Release()
    End Sub

    ' Jobs within a moved place follow it to its new place
    Private Shared Sub HeardMoved(Was As String, Now_ As String)
        If Announcing OrElse String.IsNullOrWhiteSpace(Was) Then Exit Sub
        FilmMakers.Moved(Was, Now_)
        SyncLock Gate
            Suspended.RemoveAll(Function(One As Suspension) _
                FileChanges.Within(One.Where, Was))
            For Each One In Waiting
                If FileChanges.Within(One.Folder, Was) Then
                    ' Waiting and running jobs follow the move. Held films keep their old folder.
                    One.Folder = FileChanges.Rebased(One.Folder, Was, Now_)
                End If
            Next
            If Running IsNot Nothing AndAlso FileChanges.Within(Running.Folder, Was) Then
                Running.Folder = FileChanges.Rebased(Running.Folder, Was, Now_)
            End If
        End SyncLock
        Wake.Release()
    End Sub

    ' Work within a place that is gone is dropped
    Private Shared Sub HeardGone(Where As String)
        ' Unlike the other handlers, this one is not silenced by Announcing.
        If String.IsNullOrWhiteSpace(Where) Then Exit Sub
        Dim Gone As New List(Of String)
        Dim Stop_ As Job = Nothing
        Dim Descending As New List(Of FilmRender.Staging)
        SyncLock Gate
            ' Only waiting jobs whose folder is within the place are dropped. A job that merely
            ' reads a file there stays in the line.
            Gone.AddRange(Waiting.Where(Function(One As Job) Touches(One, Where) AndAlso
                FileChanges.Within(One.Folder, Where)).Select(Function(One As Job) KeyOf(One.Folder)))
            Waiting.RemoveAll(Function(One As Job) Touches(One, Where) AndAlso
                FileChanges.Within(One.Folder, Where))
            ' The running job is stopped if it reads from the place at all. Dropped as the cause
            ' means Stopped neither requeues nor reports it.
            If Running IsNot Nothing AndAlso Touches(Running, Where) Then
                Running.Cause = Causes.Dropped
                Stop_ = Running
            End If
            ' A film held for a viewer inside the place is let go
            For Each Waiting_ In HeldBack.Keys.ToList()
                If FileChanges.Within(HeldBack(Waiting_).Job.Folder, Where) Then
                    Descending.Add(HeldBack(Waiting_).Plan)
                    HeldBack.Remove(Waiting_)
                End If
            Next
        End SyncLock
        For Each Inflight In Descending
            FilmRender.Discard(Inflight)
        Next
        Halt(Stop_)
        For Each Gone_ In Gone
            Concluded(Gone_)
        Next
    End Sub

    '----------------------------------------------------------------------
    ' Closing stops the running job and remembers it, with the waiting and
    ' held work, for the next start. Acceptances are not remembered.
    '----------------------------------------------------------------------

    Public Shared Sub Close()
        Dim Stop_ As Job = Nothing
        Dim Leftover As List(Of KeyValuePair(Of String, Action))
        SyncLock Gate
            Closing = True
            If Running IsNot Nothing Then
                Running.Cause = Causes.Closing
                ' The running job is recorded now, in case it ends without passing through
                ' Stopped.
                If Not Running.Publish AndAlso Not Recorded.Contains(Running) Then Recorded.Add(Running)
                Stop_ = Running
            End If
            ' Work still waiting is remembered for the next start
            Recorded.AddRange(Waiting.Where(Function(One As Job) _
                Not One.Publish AndAlso Not Recorded.Contains(One)))
            Waiting.Clear()
            For Each Descending In HeldBack.Values
                If Not Recorded.Contains(Descending.Job) Then Recorded.Add(Descending.Job)
            Next
            Leftover = Afterwards.ToList()
            Afterwards.Clear()
        End SyncLock
        ' The running job is given up to 3 seconds to let its files go before the deferred actions
        ' run.
        Halt(Stop_)
        For Each Deferring In Leftover
            Try
                Deferring.Value.Invoke()
            Catch Ex As Exception

            End Try
        Next
        ' Held films are discarded last. Their jobs were recorded above, so they are made again at
        ' the next start.
        SyncLock Gate
            For Each Kept In HeldBack.Values
                FilmRender.Discard(Kept.Plan)
            Next
            HeldBack.Clear()
        End SyncLock
    End Sub

    '----------------------------------------------------------------------
    ' Write down the work left at the close, each folder on a line with the
    ' recipe it was to be made from, so that the next start takes it up
    ' again. With nothing left, the record is removed.
    '----------------------------------------------------------------------

    Public Shared Sub Record()
        Dim Lines As New List(Of String)
        Dim Seen As New HashSet(Of String)

        Dim Recording As List(Of Job)
        SyncLock Gate
            Recording = Recorded.ToList()
        End SyncLock

        For Each Kept_ In Recording

            Try
                ' Each folder is written once, and folders that are gone are skipped.
                If Not Seen.Add(KeyOf(Kept_.Folder)) Then Continue For
                If Not IO.Directory.Exists(Kept_.Folder) Then Continue For
                Dim Stamp = Kept_.Hash
                ' A job stopped before it knew its recipe gets the recipe the instructions give
                ' now.
                If Stamp = "" Then
                    Dim Reading = ProjectFile.Read(VideoFolder.InstructionsOf(Kept_.Folder))
                    If Reading.Project IsNot Nothing Then Stamp = Planner.Recipe(Reading.Project, 0, 6).Hash
                End If
                ' One line per folder: the folder, a tab, and the recipe.
                Lines.Add(Kept_.Folder & vbTab & Stamp)
            Catch Ex As Exception

            End Try

        Next

        Dim Path = PendingPath()
        Try
            If Lines.Count = 0 Then
                If IO.File.Exists(Path) Then IO.File.Delete(Path)
            Else
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
                IO.File.WriteAllLines(Path, Lines)
            End If
        Catch Ex As Exception

        End Try

    End Sub

    '----------------------------------------------------------------------
    ' Put in the line the work written down at the last close. A folder that
    ' is gone, or already waiting, is skipped.
    '----------------------------------------------------------------------

    Public Shared Sub TakeUp()
        Listening()
        Dim Path = PendingPath()
        Dim Lines = Array.Empty(Of String)()
        Try
            If IO.File.Exists(Path) Then
                Lines = IO.File.ReadAllLines(Path)
                ' The record is deleted once read, so one start takes it up only once.
                IO.File.Delete(Path)
            End If
        Catch Ex As Exception

        End Try
        Dim Posted = False
        SyncLock Gate
            For Each Entry In Lines
                Dim Word = Entry.Split(vbTab)
                If Word.Length = 0 OrElse Word(0) = "" OrElse
                    Not IO.Directory.Exists(Word(0)) Then Continue For
                If Waiting.Any(Function(One As Job) KeyOf(One.Folder) = KeyOf(Word(0))) Then
                    Continue For
                End If
                Waiting.Add(New Job With
                    {.Folder = Word(0), .ExpectedHash = If(Word.Length > 1, Word(1), "")})
                Posted = True
            Next
            ' Started is called inside the gate, so only one worker is started.
            If Posted Then Started()
        End SyncLock
        If Posted Then Wake.Release()
        ' Leftover work folders are cleaned up off this thread
        Task.Run(Sub() RenderWork.Clean(AddressOf IsMaking))
    End Sub

    Private Shared Function IsMaking() As Boolean
        SyncLock Gate
            Return Running IsNot Nothing
        End SyncLock
    End Function

    Private Shared Function PendingPath() As String
        ' By default, the record lives under local application data.
        Return If(PendingFile <> "", PendingFile,
            Path.Combine(Environment.GetFolderPath(
            Environment.SpecialFolder.LocalApplicationData),
            "Desktop Minder", "RenderPending.txt"))
    End Function

    '----------------------------------------------------------------------
    ' Cancel everything and forget the record, so that the queue starts
    ' afresh
    '----------------------------------------------------------------------

    Public Shared Sub Reset()

        Dim Stop_ As Job = Nothing
        Dim Plans As List(Of Held)

        SyncLock Gate
            If Running IsNot Nothing Then
                Running.Cause = Causes.Dropped
                Stop_ = Running
            End If
            Waiting.Clear()
            Recorded.Clear()
            Suspended.Clear()
            Afterwards.Clear()
            Watchers.Clear()
            Plans = HeldBack.Values.ToList()
            HeldBack.Clear()
            Closing = False
            ' Moving the generation on ends the old worker at its next turn and stops Patiently.
            ' It also keeps any job born before now from going back in the line, since every
            ' requeue checks Born against Generation.
            Generation += 1
            Context = Nothing
        End SyncLock

        If Stop_ IsNot Nothing Then Stop_.Stopper.Cancel()
        For Each Kept In Plans
            FilmRender.Discard(Kept.Plan)
        Next

        Wake.Release()

        Dim WorkThread = Worker
        If WorkThread IsNot Nothing AndAlso WorkThread IsNot Threading.Thread.CurrentThread Then
            ' The worker is given two seconds to end, unless Reset is called from the worker
            ' itself.
            WorkThread.Join(2000)
        End If

        SyncLock Gate
            Worker = Nothing
            Running = Nothing
        End SyncLock

        ' These are cleared only after the worker has ended or given up waiting.
        Maker = Nothing
        WorkRoot = ""
        PendingFile = ""
        Threading.Interlocked.Exchange(_Begun, 0)

    End Sub

End Class
