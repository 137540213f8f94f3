' Connects a video document to a shared background render queue and to file-change notices, and
' builds its property sheet and editor answers. JoinQueue subscribes four handlers and LeaveQueue
' removes the same four. RenderedOne and PublishProgressed act only on reports whose path matches
' Folder. Bring Up to Date and Accept each store a fresh completion source in Awaiting and expose
' its task as Built. RenderedOne later completes that source with True, and Detach completes it
' with False. In Edit mode, outcomes go to the editor's note. In Play mode they go through Notify,
' Say and Replay on the screen.
Imports FenreVel
Imports System.Globalization
Imports System.IO

Partial Public Class Document_Video
    Inherits Document_Media
    Implements IHistoryOwner

    '''<summary>Reacts to one finished pass of whatever joining had
    '''    queued here, whether this joined it alone or with others.</summary>
    Private Sub RenderedOne(Where As String, Said As RenderQueue.Result)
        ' The queue raises Finished for every folder it handles, so this handler first filters on
        ' its own Folder. Trailing separators are trimmed and case is ignored, so "C:\V\Proj\"
        ' matches "c:\v\proj".
        Try
            If IsDisposed OrElse Folder = "" OrElse Said Is Nothing Then Return
            If Not String.Equals(Where.TrimEnd(IO.Path.DirectorySeparatorChar),
                Folder.TrimEnd(IO.Path.DirectorySeparatorChar),
                StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
            ' Awaiting is taken and cleared before anything is reported. A second Finished for the
            ' same folder therefore finds no wait and completes nothing twice.
            Dim Done = Awaiting
            Awaiting = Nothing
            ' Clearing PublishWords means PublishSaid stops repeating an old "Accepting changes...
            ' n%" once a pass has finished.
            PublishWords = ""
            Try

                ' The queue's own film path wins. When it is empty, the path is Folder joined with
                ' PlainName of the build name, or of "" when there are no instructions.
                Dim Final = If(Said.Film = "", IO.Path.Combine(Folder,
                    PlainName(If(Instructions Is Nothing, "", Instructions.BuildName))), Said.Film)
                ' In Edit mode, only the editor's note changes, and only when a Bring Up to Date
                ' or Accept was waiting. Nothing is replayed, and the Finally block still
                ' completes the wait.
                If Mode_ = DocumentMode.Edit Then
                    If Done IsNot Nothing AndAlso Editor_ IsNot Nothing AndAlso Not Editor_.IsDisposed Then
                        Select Case Said.Outcome
                            Case RenderQueue.Outcomes.Failed
                                Editor_.Note = If(Said.Why = "", "Could not update.", Said.Why)
                            Case RenderQueue.Outcomes.Held
                                Editor_.Note = "A newer film is ready."
                            Case RenderQueue.Outcomes.Elsewhere
                                Editor_.Note = "Out of date: the video was changed on the other PC. Bring Up to Date makes the film here."
                            Case RenderQueue.Outcomes.Dropped
                                Editor_.Note = If(Said.Why = "", "The film was not made.", Said.Why)
                            Case RenderQueue.Outcomes.Published
                                Editor_.Note = "Accepted." + If(Said.Note = "", "", " " + Said.Note)
                            Case Else
                                Editor_.Note = "The film is up to date."
                        End Select
                    End If
                    Return
                End If

                ' Present decides whether a bad outcome is shown as a notice over a film that can
                ' still play, or said in place of a film.
                Dim Present = IO.File.Exists(Final) AndAlso Not IsEmptyFilm(Final)

                Select Case Said.Outcome
                    ' A freshly made film is always replayed. Here, as at every Replay in this
                    ' file, WatchTurn is incremented just before the call.
                    Case RenderQueue.Outcomes.Made
                        Notify("")
                        WatchTurn += 1
                        Replay(Final)
                    ' Up to date only matters to a waiting request. It replays only when the
                    ' screen has no source, so a film that is already playing is not restarted.
                    Case RenderQueue.Outcomes.UpToDate
                        If Done IsNot Nothing Then
                            Notify("")
                            If Screen_ IsNot Nothing AndAlso Screen_.Source = "" Then
                                WatchTurn += 1
                                Replay(Final)
                            End If
                        End If
                    Case RenderQueue.Outcomes.Empty
                        If Done IsNot Nothing Then
                            Screen_?.Quiet()
                            Notify("")
                            Say("Nothing to watch yet.")
                        End If
                    Case RenderQueue.Outcomes.Held
                        Notify("A newer film is ready")
                    Case RenderQueue.Outcomes.Elsewhere
                        ' A change made on the other PC is reported when a request was waiting or
                        ' a screen exists. It shows as a notice if an older film can still be
                        ' watched, and is said instead otherwise.
                        If Done IsNot Nothing OrElse Screen_ IsNot Nothing Then
                            If Present Then
                                Notify(OutOfDateWords)
                            Else
                                Notify("")
                                Say(OutOfDateWords)
                            End If
                        End If
                    Case RenderQueue.Outcomes.Dropped
                        If Done IsNot Nothing Then Notify(Said.Why)
                    Case RenderQueue.Outcomes.Published
                        Notify("Accepted." + If(Said.Note = "", "", " " + Said.Note))
                    Case RenderQueue.Outcomes.Failed
                        ' On failure, an existing film is kept, and reloaded only if the screen is
                        ' empty. The reason, or "Could not update." when it is blank, is shown as
                        ' a notice. With no film, the reason is said instead.
                        If Present Then
                            If Screen_ IsNot Nothing AndAlso Screen_.Source = "" Then
                                WatchTurn += 1
                                Replay(Final)
                            End If
                            Notify(If(Said.Why = "", "Could not update.", Said.Why))
                        Else
                            Notify("")
                            Say(If(Said.Why = "", "Could not update.", Said.Why))
                        End If
                    ' Outcomes not listed above clear the notice, but only for a waiting request.
                    Case Else
                        If Done IsNot Nothing Then Notify("")
                End Select
            Finally
                ' Runs on every path after the folder check, including the Edit-mode return.
                ' TrySetResult does nothing if the task has already finished.
                Done?.TrySetResult(True)
            End Try
        Catch ex As Exception
        End Try
    End Sub

    '''<summary>Whether this document is showing the named film, its
    '''    audio playing.</summary>
    Private Function FilmInUse(Film As String) As Boolean
        Try
            ' True only in Play mode, when the screen's source equals Film ignoring case and the
            ' screen reports that it is playing.
            If IsDisposed OrElse Mode_ <> DocumentMode.Play OrElse Screen_ Is Nothing OrElse String.IsNullOrEmpty(Film) Then Return False
            If Not String.Equals(Screen_.Source, Film, StringComparison.OrdinalIgnoreCase) Then Return False
            Return Screen_.IsPlaying
        Catch ex As Exception
            Return False
        End Try
    End Function

    '''<summary>Once the film is still, lets a held folder be joined
    '''    later.</summary>
    Private Sub FilmStilled()
        Try
            If IsDisposed OrElse Folder = "" Then Return
            ' Nothing is scheduled unless the queue is holding this folder.
            If Not RenderQueue.IsHeld(Folder) Then Return
            ' Folder is copied so the deferred Install uses the folder as it was now, even if
            ' Forgotten clears Folder before Later runs.
            Dim Which = Folder
            Later(Sub()
                      RenderQueue.Install(Which)
                  End Sub)
        Catch ex As Exception
        End Try
    End Sub

    '''<summary>Lets the film go when it is being changed elsewhere, so
    '''    the old audio lets go of it.</summary>
    Private Sub FilmLettingGo(Where As String)
        Try
            ' Only acts in Play mode, on a screen that has a played film loaded.
            If IsDisposed OrElse Screen_ Is Nothing OrElse Played = "" OrElse Mode_ <> DocumentMode.Play Then Return
            If Screen_.Source = "" Then Return
            ' Quiets playback only when FileChanges.Within places the played film inside Where, so
            ' unrelated releases leave the audio running.
            If Not FileChanges.Within(Played, Where) Then Return
            Screen_.Quiet()
        Catch ex As Exception
        End Try
    End Sub

    '''<summary>Restarts the audio when the film was left alone.</summary>
    Private Sub FilmStayed(Where As String)
        Try
            ' Mirrors FilmLettingGo: while the queue reports Installing, replay is left alone.
            If RenderQueue.Installing Then Return
            If IsDisposed OrElse Screen_ Is Nothing OrElse Played = "" OrElse Mode_ <> DocumentMode.Play Then Return
            ' A non-empty source means the film was never quieted, so there is nothing to restart.
            If Screen_.Source <> "" Then Return
            ' The film must still exist, because the change may have removed it.
            If Not FileChanges.Within(Played, Where) OrElse Not File.Exists(Played) Then Return
            WatchTurn += 1
            Replay(Played)
        Catch ex As Exception
        End Try
    End Sub

    '''<summary>Joins this document's project into the shared queue, so
    '''    what it makes is collected and published. Does nothing when
    '''    already joined.</summary>
    Private Sub JoinQueue()
        ' The Joined flag stops handlers being added twice, which would run every handler twice
        ' per event. LeaveQueue relies on the same flag.
        If Joined Then Return
        Joined = True
        ' Listening is called before the handlers are attached, and Watching(Using_) after.
        ' LeaveQueue undoes these steps with Unwatching(Using_).
        RenderQueue.Listening()
        AddHandler RenderQueue.Finished, AddressOf RenderedOne
        AddHandler RenderQueue.Progressed, AddressOf PublishProgressed
        AddHandler FileChanges.Releasing, AddressOf FilmLettingGo
        AddHandler FileChanges.Stayed, AddressOf FilmStayed
        RenderQueue.Watching(Using_)
    End Sub

    '''<summary>Stops listening to the shared queue.</summary>
    Private Sub LeaveQueue()
        ' Must remove exactly the handlers JoinQueue added, or the shared queue keeps calling into
        ' this document.
        If Not Joined Then Return
        Joined = False
        RemoveHandler RenderQueue.Finished, AddressOf RenderedOne
        RemoveHandler RenderQueue.Progressed, AddressOf PublishProgressed
        RemoveHandler FileChanges.Releasing, AddressOf FilmLettingGo
        RemoveHandler FileChanges.Stayed, AddressOf FilmStayed
        RenderQueue.Unwatching(Using_)
    End Sub

    '''<summary>Ends the wait of a Bring Up to Date or an Accept, so it
    '''    is reported as not done.</summary>
    Private Sub Detach()
        ' Awaiting is cleared before completion, so a later Finished for this folder finds no wait
        ' and does not report. Anything awaiting Built sees False.
        Dim Done = Awaiting
        Awaiting = Nothing
        Done?.TrySetResult(False)
    End Sub

    '''<summary>Starts the background joining that keeps the final film
    '''    up to date with the instructions.</summary>
    Private Sub PostRender()
        Try
            ' No pass is posted without a folder or instructions, for unreadable instructions, or
            ' when NewerWhy gives a read-only reason.
            If Folder = "" OrElse Instructions Is Nothing OrElse Unreadable OrElse NewerWhy <> "" Then Return
            If Session_ IsNot Nothing Then
                ' Plain or dirty sessions are skipped, so a background pass is only posted after
                ' the session has been saved.
                If Session_.IsPlain Then Return
                If Session_.IsDirty Then Return
            End If
            If Not Directory.Exists(Folder) Then Return
            ' Posts only when ProjectFolders marks the folder as pending. It posts with both flags
            ' False, while BringUpToDate posts with both True.
            If Not ProjectFolders.IsPending(Folder) Then Return
            RenderQueue.Post(Folder, False, False)
        Catch ex As Exception
        End Try
    End Sub

    '''<summary>Whether the folder shows a video project.</summary>
    Protected Shared Function IsAVideo(FullPath As String) As Boolean
        Try
            ' A missing folder, or an exception from the claim check, counts as not a video.
            Return Directory.Exists(FullPath) AndAlso Document_VideoProject.ClaimsFolder(FullPath)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Is_Video(S As Menu_Selection) As Boolean
        ' True only for a selection of a single item that is a video project folder.
        Return S.Single_ AndAlso IsAVideo(S.First)
    End Function

    Private Shared Function Beside(S As Menu_Selection) As String
        ' Asks the selection for its value under the key "project beside", and supplies
        ' ProjectFolders.ProjectFor of the first item as the way to compute it.
        Return S.Known("project beside", Function() ProjectFolders.ProjectFor(S.First))
    End Function

    '''<summary>Adds the video menu commands shared by every viewing.</summary>
    Private Sub Add_Video_Commands(Declared As Menu_Commands)
        Jukebox.Add_Play_Commands(Declared, AddressOf Is_Video,
            Function(S) As IEnumerable(Of String)
                ' The play command looks for the fixed name Build.mp4 in the selected folder. It
                ' offers no film when that file is missing or counts as an empty film.
                Dim Film = IO.Path.Combine(S.First, "Build.mp4")
                If Not IO.File.Exists(Film) OrElse IsEmptyFilm(Film) Then Return {}
                Return {Film}
            End Function)
        ' Bring Up to Date appears only for a single video folder whose film OutOfDate reports as
        ' stale.
        Add_Bring_Up(Declared, Function(S) Is_Video(S) AndAlso OutOfDate(S.First))
        ' Root gives the selected folder, or "" for anything else. Both accept commands below stay
        ' hidden on "".
        Add_Accept(Declared, Function(S) If(Is_Video(S), S.First, ""))
        LauncherCommands.Add_To(Declared, AddressOf Is_Video)
    End Sub

    '''<summary>Adds the command that re-makes the film from the
    '''    current instructions, in the background. Where decides when it
    '''    appears.</summary>
    Private Sub Add_Bring_Up(Declared As Menu_Commands, Where As Func(Of Menu_Selection, Boolean))
        Declared.Document_Commands.Add_With("Bring Up to Date",
            Sub(S) BringUpToDate(),
            Where).Tip = "Make the film this video's instructions now describe, in the background. If the video was changed on the other PC, this PC makes the film from now on."
    End Sub

    '''<summary>Adds the commands that accept the changes to the project
    '''    in Root, or stop accepting them.</summary>
    Private Sub Add_Accept(Declared As Menu_Commands, Root As Func(Of Menu_Selection, String))
        ' Cancel appears only while a wait is pending and the folder is not being adjusted. It
        ' calls Detach, which ends the local wait with False.
        Declared.Document_Commands.Add_With("Cancel Accepting Changes",
            Sub(S) Detach(),
            Function(S) Awaiting IsNot Nothing AndAlso Root(S) <> "" AndAlso
                Not FileChanges.Adjusting(Root(S))).Tip = "Stop making the final film. The video stays as it is."
        ' Accept is offered only when that root is not already publishing, is not being adjusted,
        ' and the queue calls it current.
        Declared.Document_Commands.Add_With("Accept Changes?",
            Sub(S) Publish(Root(S), Onscreen),
            Function(S) Root(S) <> "" AndAlso
                Not RenderQueue.IsPublishing(Root(S)) AndAlso Not FileChanges.Adjusting(Root(S)) AndAlso
                RenderQueue.IsCurrent(Root(S)))
    End Sub

    Public Overrides Function OwnSubject() As PropertySheet
        ' Gives no sheet without a session or item. A plain session gets no sheet outside Edit
        ' mode.
        If Session_ Is Nothing OrElse Item Is Nothing OrElse
            (Session_.IsPlain AndAlso Mode_ <> DocumentMode.Edit) Then Return Nothing
        If Mode_ = DocumentMode.Edit AndAlso Editor_ IsNot Nothing Then
            Dim Picked = Chosen
            ' When moments are selected in the editor, their sheet replaces the video sheet.
            If Picked.Count > 0 Then Return MomentSheet(Picked)
        End If
        ' Instructions and Mine are locals, so every editor below acts on this session, even if
        ' Session_ is later replaced, as Forgotten does.
        Dim Instructions = Session_.Project
        Dim Mine = Session_
        ' The title is the "Title" tag when set, otherwise the film's file name without its
        ' extension.
        Dim Sheet As New PropertySheet With {.Title = If(Instructions.Tag("Title") = "",
            Path.GetFileNameWithoutExtension(FilmPath()), Instructions.Tag("Title")), .Subtitle = "Video",
            .FileFactsFollow = True}
        Dim Group = Sheet.GroupNamed("Video")
        Group.StartsOpen = True
        ' Each offered tag becomes a number or text row. Every row's setter returns "" on success
        ' or a reason to show.
        For Each Spec In FilmTags.Offered
            If Spec.Numeric Then
                Group.AddNumber(Spec.Caption, Instructions.Tag(Spec.Caption), Spec.Least, Spec.Most,
                    Function(Typed) FilmTags.Type(Mine, Spec.Caption, Typed), True, True)
            Else
                Group.AddText(Spec.Caption, Instructions.Tag(Spec.Caption),
                    Function(Typed) FilmTags.Type(Mine, Spec.Caption, Typed), True)
            End If
        Next
        ' Width and height rows accept 16 to 7680. Sized then rounds odd values up.
        Group.AddNumber("Width", Instructions.Width.ToString, 16, 7680,
            Function(Typed) Sized(Mine, Typed, True), True, False)
        Group.AddNumber("Height", Instructions.Height.ToString, 16, 7680,
            Function(Typed) Sized(Mine, Typed, False), True, False)
        Group.AddChoice("Frame rate", FrameRates.Named(Instructions.Rate), FrameRates.Choices,
            Function(Typed) FrameRates.Choose(Mine, Typed), False)
        Group.AddChoice("Other frame rates", FrameRates.TimingName(Instructions.OtherRates),
            {"Respect the rate", "Respect the frames"},
            Function(Typed) FrameRates.ChooseTiming(Mine, Typed), False)
        Group.AddColor("Background", Instructions.Background, Function(Typed) VideoEditSession.ToBackground(Mine, Typed))
        ' Layer count is limited to 1 to 99 here. ByLayers turns a change into a single step.
        Group.AddNumber("Layers", Instructions.Layers.Count.ToString, 1, 99,
            Function(Typed) ByLayers(Mine, Typed), True, False)
        Sheet.Lead("Video")
        Return Sheet
    End Function

    '''<summary>Changes the width or the height; says why not when the
    '''    value can not be read or taken.</summary>
    Private Function Sized(Mine As VideoEditSession, Typed As String, IsWidth As Boolean) As String
        Dim Value As Integer
        ' A null entry is read as "". Parsing uses the invariant culture, so digits do not depend
        ' on regional settings.
        If Not Integer.TryParse(If(Typed, "").Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, Value) Then
            Return "A number of pixels, please."
        End If
        ' Value And 1 is 1 only for odd numbers, so odd sizes round up: 1081 becomes 1082, and
        ' 1080 stays 1080.
        Dim Even = Value + (Value And 1)
        Dim Instructions = Mine.Project
        Dim Width = If(IsWidth, Even, Instructions.Width)
        Dim Height = If(IsWidth, Instructions.Height, Even)
        ' The step records both the old and the new size. The dimension that was not typed keeps
        ' its current value.
        Dim Why = Mine.Take(New SizeStep(Instructions.Width, Instructions.Height, Width, Height), Nothing)
        ' When the typed value was rounded and the step was taken, a deferred
        ' RaiseSelectionChanged lets listeners rebuild from the stored even value.
        If Why = "" AndAlso Even <> Value Then Later(Sub() RaiseSelectionChanged())
        Return Why
    End Function

    '''<summary>Sets how many layers the video has; says why not when the
    '''    value can not be read or taken.</summary>
    Private Function ByLayers(Mine As VideoEditSession, Typed As String) As String
        Dim Value As Integer
        If Not Integer.TryParse(If(Typed, "").Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, Value) Then
            Return "A number of layers, please."
        End If
        Dim Count = Mine.Project.Layers.Count
        ' An unchanged count returns "" without taking a step.
        If Value = Count Then Return ""
        Return Mine.Take(New LayerCountStep(Count, Value), Nothing)
    End Function

    '''<summary>The change history of the session, if any.</summary>
    Private ReadOnly Property History As IHistory Implements IHistoryOwner.History
        Get
            ' Returns Nothing when there is no session.
            Return If(Session_?.History, Nothing)
        End Get
    End Property

    Private ReadOnly Property Holder As Thing_Base Implements IHistoryOwner.Holder
        Get
            Return Me
        End Get
    End Property

    Private ReadOnly Property Subject As String Implements IHistoryOwner.Subject
        Get
            Return "Video"
        End Get
    End Property

    Private ReadOnly Property OffersWrite As Boolean Implements IHistoryOwner.OffersWrite
        Get
            ' Write is always offered, and WriteNow simply saves the document.
            Return True
        End Get
    End Property

    Private Sub WriteNow() Implements IHistoryOwner.WriteNow
        SaveDocument()
    End Sub

    Public Function Undo() As Boolean Implements IHistoryOwner.Undo
        ' Without a session, Undo and Redo report False.
        Return Session_ IsNot Nothing AndAlso Session_.Undo()
    End Function

    Public Function Redo() As Boolean Implements IHistoryOwner.Redo
        Return Session_ IsNot Nothing AndAlso Session_.Redo()
    End Function

    Friend Sub Rewind(ToCount As Integer)
        Session_?.Rewind(ToCount)
    End Sub

    ''' <summary>
    ''' The interface members forward to the Friend methods, so callers inside the assembly and
    ''' history views share one path to the session.
    ''' </summary>
    Private Sub History_Rewind(ToCount As Integer) Implements IHistoryOwner.Rewind
        Rewind(ToCount)
    End Sub

    Friend Sub TakeOut(Index As Integer)
        Session_?.TakeOut(Index)
    End Sub

    Private Sub History_TakeOut(Index As Integer) Implements IHistoryOwner.TakeOut
        TakeOut(Index)
    End Sub

    Public ReadOnly Property Chosen As IReadOnlyList(Of String)
        Get
            ' Outside Edit mode, or with no editor, the selection is empty rather than Nothing.
            If Editor_ Is Nothing OrElse Mode_ <> DocumentMode.Edit Then Return {}
            Return Editor_.Surface.Selected
        End Get
    End Property

    Public ReadOnly Property ChosenLayers As IReadOnlyList(Of String)
        Get
            If Editor_ Is Nothing OrElse Mode_ <> DocumentMode.Edit Then Return {}
            Return Editor_.Surface.SelectedLayers
        End Get
    End Property

    Friend ReadOnly Property OnLayers As Boolean
        Get
            ' True only when the editor's surface is the layers view.
            Return Editor_ IsNot Nothing AndAlso TypeOf Editor_.Surface Is VideoLayersView
        End Get
    End Property

    '''<summary>The playhead of the open editor; zero when there is no
    '''    open editor.</summary>
    Public ReadOnly Property Playhead As Long
        Get
            Return If(Editor_ Is Nothing, 0L, Editor_.Surface.Playhead)
        End Get
    End Property

    '''<summary>Performs the verb on the open editor; an empty string when
    '''    OK, and otherwise why not.</summary>
    Friend Function Perform(Plan As VerbPlan) As String
        ' Without an editor, a plan that is missing or Ok gets "The video is not open for
        ' editing.". A plan that already failed keeps its own Why.
        Return If(Editor_ Is Nothing, If(Plan Is Nothing OrElse Plan.Ok, "The video is not open for editing.", Plan.Why), Editor_.Perform(Plan))
    End Function

    '''<summary>Why the moment can not be joined to its neighbour now;
    '''    empty when it can.</summary>
    Friend Function WhyNotJoin(MomentId As String, Previous As Boolean) As String
        If Editor_ Is Nothing OrElse Session_ Is Nothing Then Return "The video is not open for editing."
        ' A join still in progress blocks another join. Otherwise MomentVerbs decides from the
        ' current project.
        If Editor_.Joining Then Return "A join is being made."
        Return MomentVerbs.Joining(Session_.Project, MomentId, Previous).Why
    End Function

    '''<summary>Why the pitch of the moment can not be changed now;
    '''    empty when it can.</summary>
    Friend Function WhyNotPitch(MomentId As String) As String
        If Editor_ Is Nothing OrElse Session_ Is Nothing Then Return "The video is not open for editing."
        ' Checks run in order and the first reason wins: editor busy, read-only session, moment
        ' gone, no sound, missing converter.
        If Editor_.Joining OrElse Editor_.Pitching Then Return "A clip is being made now."
        If Session_.ReadOnlyWhy <> "" Then Return Session_.ReadOnlyWhy
        Dim Moment = Session_.Project.MomentById(MomentId)
        If Moment Is Nothing Then Return "That clip is no longer there."
        If Not Moment.Sound Then Return "The clip has no sound to shift."
        If Not VideoConvert.Ready Then Return "Shifting the pitch needs " + VideoConvert.Missing
        Return ""
    End Function

    Friend Sub ShowProperties()
        ' A failure to open the properties is ignored, but the selection change is still raised
        ' afterwards.
        Try
            Frame.OpenProperties()
        Catch ex As Exception
        End Try
        RaiseSelectionChanged()
    End Sub

    '''<summary>What is under the point in the editor, or the video
    '''    itself.</summary>
    Friend Function ThingInRows(At As Point) As Thing_Base
        ' Outside Edit mode, or without a session, the video itself is the answer.
        If Editor_ Is Nothing OrElse Mode_ <> DocumentMode.Edit OrElse Session_ Is Nothing Then Return Me
        Dim HitHere = Editor_.Surface.PointedAt(At)
        ' The order gives priority to seam, then moment, then gap, then layer. A seam is built
        ' from the ids of its left and right moments plus the hit moment.
        If HitHere.SeamLeft IsNot Nothing Then
            Return New Thing_Seam(Me, HitHere.SeamLeft.Id, HitHere.SeamRight.Id, HitHere.Moment.Id)
        End If
        If HitHere.Moment IsNot Nothing Then Return New Thing_Moment(Me, HitHere.Moment.Id)
        If HitHere.Gap IsNot Nothing Then Return New Thing_Gap(Me, HitHere.Gap)
        ' A negative Layer means no layer was hit.
        If HitHere.Layer >= 0 Then Return New Thing_VideoLayer(Me, HitHere.Layer)
        Return Me
    End Function

    Public Function MenuAt(At As Point) As ContextMenuStrip
        ' The menu anchors on the editor's surface area when an editor exists, otherwise on
        ' Onscreen.
        Return ChainMenu.Built(ThingInRows(At), If(Editor_ Is Nothing, Onscreen, Editor_.Surface.Area), Nothing)
    End Function

    Private Function OutOfDate(Root As String) As Boolean
        Try
            ' Plain sessions, read-only projects, documents without a folder, and instructions
            ' with zero frames are never out of date.
            If Session_ Is Nothing OrElse Session_.IsPlain OrElse NewerWhy <> "" OrElse Folder = "" Then Return False
            Dim Instructions = Session_.Project
            If Planner.FrameCount(Instructions) = 0L Then Return False
            ' The film path uses the selection's Root, but the open session's instructions.
            Dim Film = Path.Combine(Root, PlainName(Instructions.BuildName))
            ' A missing film always counts as out of date.
            If Not File.Exists(Film) Then Return True
            ' A cloud-only film is treated as current, so its recipe is not read.
            If FrameStack.IsCloudOnly(Film) Then Return False
            ' Stale when the recipe stored with the film differs from the hash Planner computes
            ' for the current instructions.
            Return FilmRender.RecipeOf(Film) <> Planner.Recipe(Instructions, 0L, 6).Hash
        Catch ex As Exception
            Return False
        End Try
    End Function

    '''<summary>Saves, then starts a new pass over the final film of the
    '''    project in Folder, so that it takes the current state of the
    '''    instructions. The pass runs in the background.</summary>
    Friend Sub BringUpToDate()
        If Session_ Is Nothing OrElse Session_.IsPlain OrElse Folder = "" Then Return
        ' The auto-saver is stopped before the explicit save, so only the current state is written
        ' before posting.
        If Saver IsNot Nothing Then Saver.Stop()
        SaveDocument()
        ' RunContinuationsAsynchronously keeps code awaiting Built from running inline inside
        ' RenderedOne's Finally or inside Detach.
        Dim Wait As New TaskCompletionSource(Of Boolean)(
            TaskCreationOptions.RunContinuationsAsynchronously)
        ' Awaiting and Built point at the same new task. RenderedOne completes it with True, and
        ' Detach with False.
        Awaiting = Wait
        Built = Wait.Task
        If Editor_ IsNot Nothing Then Editor_.Note = "Bringing the film up to date..."
        If Mode_ = DocumentMode.Play Then Notify("Updating...")
        ' Both flags are True here, unlike the background post in PostRender.
        RenderQueue.Post(Folder, True, True)
    End Sub

    '''<summary>What Accept said most recently, for a viewing that just
    '''    appeared.</summary>
    Public ReadOnly Property PublishSaid As String
        Get
            ' Lets a viewing that opens mid-publish show the last progress text straight away.
            Return PublishWords
        End Get
    End Property

    '''<summary>The text of what Accept does.</summary>
    Private Shared Function AcceptWords() As String
        Return "makes the final film at full quality from what you have done and puts it where the film is. It then asks whether the project is kept, so you can go on editing it later, or deleted."
    End Function

    '''<summary>What is said after changes were forgotten, depending on
    '''    the outcome and on Alone.</summary>
    Private Shared Function ForgottenWords(Outcome As Publishing.ForgetOutcome, Alone As Boolean) As String
        ' ProjectDiscarded says "The video was discarded." when Alone, and "Every change was
        ' forgotten." otherwise. Other outcomes give "".
        Select Case Outcome
            Case Publishing.ForgetOutcome.ProjectDiscarded
                Return If(Alone, "The video was discarded.", "Every change was forgotten.")
            Case Publishing.ForgetOutcome.WentBack
                Return "Every change since you last accepted was forgotten."
            Case Else
                Return ""
        End Select
    End Function

    '''<summary>Saves the project if there are unsaved changes, asks
    '''    whether to accept them, and then waits on the final film.</summary>
    Friend Sub Publish(Root As String, Owner As Control)
        Try
            ' Saving is required only when Root is this document's own folder. It must succeed and
            ' leave the session clean, or nothing is accepted.
            If Session_ IsNot Nothing AndAlso String.Equals(Root, Folder, StringComparison.OrdinalIgnoreCase) Then
                If Saver IsNot Nothing Then Saver.Stop()
                If Not SaveDocument() OrElse Session_.IsDirty Then
                    PublishTells("The video could not be saved, so its changes were not accepted.")
                    Return
                End If
            End If
            Dim Why As String = ""
            ' A refusal with an empty Why stays silent, so a cancelled question shows no message.
            If Not Publishing.Ask(If(Owner Is Nothing, Nothing, Owner.FindForm), Root, Why) Then
                If Why <> "" Then PublishTells(Why)
                Return
            End If
            If Session_ IsNot Nothing AndAlso String.Equals(Root, Folder, StringComparison.OrdinalIgnoreCase) Then
                ' Keep is called only after the question was answered yes.
                Session_.Keep()
            End If
            ' Only this document's own folder starts a wait. It shows 0% at once, and later
            ' Progressed and Finished reports carry it on.
            If String.Equals(Root, Folder, StringComparison.OrdinalIgnoreCase) Then
                Dim Wait As New TaskCompletionSource(Of Boolean)(
                    TaskCreationOptions.RunContinuationsAsynchronously)
                Awaiting = Wait
                Built = Wait.Task
                PublishProgressed(Root, 0)
            End If
        Catch ex As Exception
            ' Any exception in saving or asking is reported with its message instead of being
            ' thrown.
            PublishTells("Could not accept the changes: " + ex.Message)
        End Try
    End Sub

    '''<summary>Forgets every change since accepting, reloading the
    '''    project from disk so that this video goes back to its last
    '''    accepted state, or leaves it without a project when it was
    '''    discarded.</summary>
    Private Sub Forgotten(Outcome As Publishing.ForgetOutcome)
        Try
            ' Saving stops and any pending wait ends with False before the session is torn down.
            If Saver IsNot Nothing Then Saver.Stop()
            Detach()
            If Session_ IsNot Nothing Then
                ' Handlers are removed before Dispose, so the old session cannot call back into
                ' this document.
                RemoveHandler Session_.Changed, AddressOf SessionChanged
                RemoveHandler Session_.Converting, AddressOf SessionConverting
                RemoveHandler Session_.Converted, AddressOf SessionConverted
                RemoveHandler Session_.Checked, AddressOf FootageLooked
                Session_.Dispose()
                Session_ = Nothing
            End If
            Dim Was = Folder
            ' Folder, instructions and NewerWhy are cleared first. They are refilled only when
            ' going back finds readable instructions on disk.
            Folder = ""
            Instructions = Nothing
            NewerWhy = ""
            If Outcome = Publishing.ForgetOutcome.WentBack AndAlso Directory.Exists(Was) Then
                Dim Read = ProjectFile.Read(VideoFolder.InstructionsOf(Was))
                If Read.Project IsNot Nothing Then
                    Folder = Was
                    Instructions = Read.Project
                    ' A read-only result keeps its reason in NewerWhy, which also blocks
                    ' PostRender and OutOfDate.
                    NewerWhy = If(Read.IsReadOnly, Read.Why, "")
                    MakeSession(Instructions, Folder, False, NewerWhy)
                End If
            Else
                ' A discarded project no longer belongs in the shared queue.
                LeaveQueue()
            End If
            If Mode_ = DocumentMode.Play AndAlso Screen_ IsNot Nothing Then
                WatchTurn += 1
                ' In Play mode, the screen is refreshed to show whatever film now exists.
                Rewatch()
            End If
            If Editor_ Is Nothing OrElse Editor_.IsDisposed Then Return
            If Session_ IsNot Nothing Then
                ' A rebuilt session is handed to the open editor. Without one, an editor is
                ' reopened only if a film file still exists.
                Editor_.Attach(Session_)
            ElseIf File.Exists(FilmPath()) Then
                Opening = OpenEditor()
            End If
            RaiseSelectionChanged()
        Catch ex As Exception
        End Try
    End Sub

    '''<summary>Shows a message telling why Accept did nothing.</summary>
    Private Sub PublishTells(Message As String)
        ' Clearing PublishWords stops PublishSaid showing progress from an earlier attempt.
        PublishWords = ""
        If Editor_ IsNot Nothing AndAlso Not Editor_.IsDisposed Then
            Editor_.Note = Message
        End If
        Notify(Message)
    End Sub

    '''<summary>Shows the publishing of the project in Where as a
    '''    percentage, in the editor and wherever the film is
    '''    shown.</summary>
    Private Sub PublishProgressed(Where As String, Fraction As Double)
        Try
            If IsDisposed OrElse Folder = "" Then Return
            ' Uses the same trimmed, case-insensitive folder match as RenderedOne.
            If Not String.Equals(Where.TrimEnd(IO.Path.DirectorySeparatorChar),
                Folder.TrimEnd(IO.Path.DirectorySeparatorChar),
                StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
            ' CInt rounds halves to even, so a fraction of 0.125 shows 12% and 0.5 shows 50%.
            PublishWords = "Accepting changes... " + CInt(Fraction * 100).ToString(CultureInfo.InvariantCulture) + "%"
            If Editor_ IsNot Nothing AndAlso Not Editor_.IsDisposed Then
                Editor_.Note = PublishWords
            End If
            Notify(PublishWords)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub EditMenu(At As Point)
        Try
            Dim Menu = MenuAt(At)
            ' The previous menu is disposed before the new one replaces it. The menu is shown only
            ' when it has items.
            Showing?.Dispose()
            Showing = Menu
            If Menu.Items.Count > 0 Then Menu.Show(Editor_.Surface.Area, At)
        Catch ex As Exception
        End Try
    End Sub

End Class
