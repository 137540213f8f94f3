' Presents a MIDI file as a document that plays a rendered recording in Play mode and shows the
' score in three working modes (Notes, Roll and Source), all editing one shared edit history. Each
' view is built on first use inside Screen_. Its Tag records which history it was attached to, so
' it is attached again only after ReadScore or Discard replaces that history. Edits, undo and redo
' from every view go through TakeStep, UndoStep and RedoStep, which call ScoreChanged to refill
' the views and retune the synthesizer. Voices builds the synthesizer once on a worker task, and
' Tune chains later tunings on Tuning. Saving writes a side file, backs up the original once per
' loaded document and then swaps the side file in; shared helpers render whole files to FLAC.
Imports FenreVel

<Opens(".mid")>
<Opens(".midi")>
<Opens(".rmi")>
Partial Public Class Document_Audio_MIDI
    Inherits Document_Audio

    ''' <summary>
    ''' Undo history whose Current is the score every view edits. It is Nothing until a load
    ''' succeeds, and ReadScore or Discard replace it with a new object, so views compare their Tag
    ''' against it by reference.
    ''' </summary>
    Private History_ As Edits(Of MidiScore) = Nothing
    ''' <summary>
    ''' Message from a failed load. When it is non-empty, only Play is offered.
    ''' </summary>
    Private ScoreWhy As String = ""
    ''' <summary>
    ''' Reason the score may not be changed: a wrapped .rmi file or a read-only file. A non-empty
    ''' value makes TakeStep, UndoStep and RedoStep refuse, and it is passed to each view when
    ''' attached.
    ''' </summary>
    Private FrozenWhy As String = ""
    ''' <summary>
    ''' Set after a save that made a backup, so later saves of the same loaded score do not copy the
    ''' original again. ReadScore clears it.
    ''' </summary>
    Private KeptOriginal As Boolean = False
    ''' <summary>
    ''' Set by each successful save so ShowListen renders again even when the same channels are
    ''' selected. It is cleared once a whole-score render is presented.
    ''' </summary>
    Private Rewritten As Boolean = False

    Public Overrides ReadOnly Property SupportedModes() As DocumentMode()
        Get
            ' A score that failed to load can still be played from its recording, but the working
            ' modes would have nothing to show.
            If ScoreWhy <> "" Then Return {DocumentMode.Play}
            Return {DocumentMode.Play, DocumentMode.Notes, DocumentMode.Roll, DocumentMode.Source}
        End Get
    End Property

    ''' <summary>
    ''' True for the three modes that show the score for editing. Play is not one of them.
    ''' </summary>
    Private Shared Function Working(Mode As DocumentMode) As Boolean
        Return Mode = DocumentMode.Source OrElse Mode = DocumentMode.Roll OrElse Mode = DocumentMode.Notes
    End Function

    Public Overrides ReadOnly Property DefaultMode() As DocumentMode
        Get
            Return DocumentMode.Play
        End Get
    End Property

    Private Mode_ As DocumentMode = DocumentMode.Play
    Public ReadOnly Property Mode() As DocumentMode
        Get
            Return Mode_
        End Get
    End Property

    Public Overrides ReadOnly Property KeyMapKind() As EditorKind
        Get
            ' The MIDI key map applies only in a working mode and only when there is a screen to
            ' host an editing view.
            If Working(Mode_) AndAlso Screen_ IsNot Nothing Then Return EditorKind.Midi
            Return EditorKind.None
        End Get
    End Property

    ''' <summary>
    ''' Passes the verb to the view for the current mode. Returns false when that view has not been
    ''' built yet, or when the mode has no editing view.
    ''' </summary>
    Public Overrides Function Keyed(Verb As KeyVerb) As Boolean
        Select Case Mode_
            Case DocumentMode.Roll : Return Roll_ IsNot Nothing AndAlso Roll_.Keyed(Verb)
            Case DocumentMode.Notes : Return Notes_ IsNot Nothing AndAlso Notes_.Keyed(Verb)
            Case DocumentMode.Source : Return Source_ IsNot Nothing AndAlso Source_.Keyed(Verb)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Mode_ changes even when Screen_ is Nothing and no view is shown. Going to Play rebuilds the
    ''' listening view only when leaving a working mode, so Play to Play does nothing. Exceptions
    ''' from building a view are swallowed, and Mode_ keeps the new value.
    ''' </summary>
    Public Overrides Sub ApplyMode(Mode As DocumentMode)
        ' Captured before Mode_ is overwritten so the Play branch can test which mode is being
        ' left.
        Dim Before As DocumentMode = Mode_
        Mode_ = Mode
        If Screen_ Is Nothing Then Exit Sub
        Try
            If Mode = DocumentMode.Source Then
                ShowSource()
            ElseIf Mode = DocumentMode.Roll Then
                ShowRoll()
            ElseIf Mode = DocumentMode.Notes Then
                ShowNotes()
            ElseIf Working(Before) Then
                ShowListen()
            End If
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When true, the backup made by WrittenOver is passed to SideFile.Binned. The save message
    ''' then says the backup is in the Recycle Bin if its path no longer exists.
    ''' </summary>
    Public Shared Property Binning As Boolean = True

    Private Source_ As MidiSourceView = Nothing
    Public ReadOnly Property SourceView() As MidiSourceView
        Get
            Return Source_
        End Get
    End Property

    ''' <summary>
    ''' Nothing until a score has loaded; otherwise the history's current score, including unsaved
    ''' edits.
    ''' </summary>
    Public ReadOnly Property Score() As MidiScore
        Get
            If History_ Is Nothing Then Return Nothing
            Return History_.Current
        End Get
    End Property

    ''' <summary>
    ''' Builds the source view once and hooks its Changed event to ScoreChanged. It is attached
    ''' again only when the history object has been replaced, not on every switch. Hides the other
    ''' views, stopping the roll's playback, and shows the fonts panel.
    ''' </summary>
    Private Sub ShowSource()
        Screen_.Quiet()
        If Source_ Is Nothing Then
            Source_ = New MidiSourceView With {.Dock = DockStyle.Fill}
            Screen_.Controls.Add(Source_)
            AddHandler Source_.Changed, AddressOf ScoreChanged
        End If
        ' Tag holds the history the view was last attached to. The reference check tells whether
        ' ReadScore or Discard has made a new one since.
        If Not Object.ReferenceEquals(Source_.Tag, History_) Then
            Source_.Tag = History_
            Source_.Attach(History_, FrozenWhy)
        End If
        If Roll_ IsNot Nothing Then
            Roll_.StopPlaying()
            Roll_.Visible = False
        End If
        If Notes_ IsNot Nothing Then Notes_.Visible = False
        ShowFonts(True)
        Source_.Visible = True
        Source_.BringToFront()
    End Sub

    Private Roll_ As MidiRollView = Nothing
    Public ReadOnly Property RollView() As MidiRollView
        Get
            Return Roll_
        End Get
    End Property

    Private Sub ShowRoll()
        Screen_.Quiet()
        If Roll_ Is Nothing Then
            Roll_ = New MidiRollView With {.Dock = DockStyle.Fill}
            Roll_.UseTime(Time_)
            Screen_.Controls.Add(Roll_)
        End If
        ' Changed tells the roll it now holds a different history. The last argument says whether
        ' the shared Time_ was already set up for this history; TimeShownFor then records it, so
        ' whichever of Roll and Notes opens second for the same history is told the time view is
        ' current.
        Dim Changed As Boolean = Not Object.ReferenceEquals(Roll_.Tag, History_)
        Roll_.Tag = History_
        ' The roll gets a getter rather than a score, so it reads History_.Current whenever it
        ' calls. It also gets the edit, undo and redo routes, the synthesizer hook and the
        ' audition hooks.
        Roll_.Attach(Function() Score, AddressOf TakeStep, AddressOf UndoStep,
                     AddressOf RedoStep, AddressOf Voices, AddressOf Audition,
                     AddressOf StopAudition, FrozenWhy, Changed, Object.ReferenceEquals(TimeShownFor, History_))
        TimeShownFor = History_
        If Source_ IsNot Nothing Then Source_.Visible = False
        If Notes_ IsNot Nothing Then Notes_.Visible = False
        ShowFonts(True)
        Roll_.Visible = True
        Roll_.BringToFront()
    End Sub

    Private Notes_ As MidiNotesView = Nothing
    Public ReadOnly Property NotesView() As MidiNotesView
        Get
            Return Notes_
        End Get
    End Property

    ''' <summary>
    ''' Same steps as ShowRoll for the notes view. This view gets Time_ through its constructor and
    ''' receives no Voices hook.
    ''' </summary>
    Private Sub ShowNotes()
        Screen_.Quiet()
        If Notes_ Is Nothing Then
            Notes_ = New MidiNotesView(Time_) With {.Dock = DockStyle.Fill}
            Screen_.Controls.Add(Notes_)
        End If
        Dim Changed As Boolean = Not Object.ReferenceEquals(Notes_.Tag, History_)
        Notes_.Tag = History_
        Notes_.Attach(Function() Score, AddressOf TakeStep, AddressOf UndoStep,
                      AddressOf RedoStep, AddressOf Audition, AddressOf StopAudition,
                      FrozenWhy, Changed, Object.ReferenceEquals(TimeShownFor, History_))
        TimeShownFor = History_
        If Source_ IsNot Nothing Then Source_.Visible = False
        If Roll_ IsNot Nothing Then
            Roll_.StopPlaying()
            Roll_.Visible = False
        End If
        ShowFonts(True)
        Notes_.Visible = True
        Notes_.BringToFront()
    End Sub

    ''' <summary>
    ''' One time view, created with the document and shared by the roll and notes views.
    ''' </summary>
    Private ReadOnly Time_ As New TimeView
    ''' <summary>
    ''' History object the shared time view was last prepared for. ShowRoll and ShowNotes compare it
    ''' by reference and then set it.
    ''' </summary>
    Private TimeShownFor As Object = Nothing
    ''' <summary>
    ''' Comma-joined channel numbers of the part ShowListen last presented, such as "1,2,10", or
    ''' empty for the whole file.
    ''' </summary>
    Private PlayingPart As String = ""

    ''' <summary>
    ''' While the source view is attached to the current history, undo belongs to it, and the
    ''' FrozenWhy check here is skipped; that view was given FrozenWhy when attached. Otherwise the
    ''' shared history steps back and every view is refilled. Returns false when there is no
    ''' history, the score is frozen or nothing can be undone.
    ''' </summary>
    Private Function UndoStep() As Boolean
        If Source_ IsNot Nothing AndAlso Object.ReferenceEquals(Source_.Tag, History_) Then Return Source_.Undo()
        If History_ Is Nothing OrElse FrozenWhy <> "" OrElse Not History_.Undo() Then Return False
        ScoreChanged()
        Return True
    End Function
    ''' <summary>
    ''' Mirrors UndoStep in the other direction, with the same routing to the source view and the
    ''' same refusals.
    ''' </summary>
    Private Function RedoStep() As Boolean
        If Source_ IsNot Nothing AndAlso Object.ReferenceEquals(Source_.Tag, History_) Then Return Source_.Redo()
        If History_ Is Nothing OrElse FrozenWhy <> "" OrElse Not History_.Redo() Then Return False
        ScoreChanged()
        Return True
    End Function

    Public ReadOnly Property ListeningTo() As String
        Get
            Return PlayingPart
        End Get
    End Property

    ''' <summary>
    ''' Saves a copy of the current score, holding only the heard channels, into a folder under the
    ''' temp path. The name comes from the document, so song.mid heard on channels 1, 2 and 10
    ''' becomes "song (channels 1 2 10).mid". Returns the path, or reports the error and returns
    ''' empty.
    ''' </summary>
    Private Function PartFile(Where As String, Heard As List(Of Integer)) As String
        If History_ Is Nothing Then Return ""
        Try
            Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder Parts")
            IO.Directory.CreateDirectory(Folder)
            Dim Part As String = IO.Path.Combine(Folder, IO.Path.GetFileNameWithoutExtension(Where) _
                                    & " (channels " & String.Join(" ", Heard) & ").mid")
            ' Uses History_.Current rather than the file on disk, so unsaved edits are what get
            ' heard.
            History_.Current.OnlyChannels(Heard).Save(Part)
            Return Part
        Catch Ex As Exception
            MailChecks.Tell("The channels to be heard could not be written apart: " & Ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds a Score group only for exactly one item that is not a shell item. The group shows which
    ''' performer is installed (or what is needed), which voices the file's font plan uses, any
    ''' fonts it lacks, and whether a recording already exists.
    ''' </summary>
    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 Then Exit Sub
        If Items(0) Is Nothing OrElse Items(0).IsShellItem Then Exit Sub
        Dim Group As PropertyGroup = Sheet.GroupNamed("Score")
        If Not MidiRender.Ready Then
            Group.Add("Performer", "None installed")
            Group.Add("Needs", MidiRender.Missing)
            Exit Sub
        End If
        ' Trim drops the trailing space when Version is empty.
        Group.Add("Performer", ("FluidSynth " & MidiRender.Version).Trim)
        Dim Plan As MidiFontPlan = MidiRender.PlanFor(Items(0).FullName)
        ' A plan that chooses fonts describes its choices and lists any missing fonts. Otherwise
        ' only the default SoundFont's file name is shown.
        If Plan.Chooses Then
            Group.Add("Voices", Plan.Describe)
            If Plan.Missing.Count > 0 Then Group.Add("Missing", String.Join(", ", Plan.Missing))
        Else
            Group.Add("Voices", IO.Path.GetFileNameWithoutExtension(MidiRender.SoundFont))
        End If
        Dim Rendered = MidiRender.Rendered(Items(0).FullName)
        Group.Add("Recording", If(Rendered = "", "Not yet made", "Ready"))
    End Sub

    ''' <summary>
    ''' Read once, when Voices starts building a synthesizer, and passed to the MidiSynth
    ''' constructor.
    ''' </summary>
    Public Shared Property SilentVoices As Boolean = False
    ''' <summary>
    ''' The single background build of the synthesizer. It is kept after completion, so later
    ''' callers await the same finished task.
    ''' </summary>
    Private Voicing As System.Threading.Tasks.Task(Of MidiSynth) = Nothing

    Public ReadOnly Property FontPanel() As MidiFontPanel
        Get
            Return Fonts_
        End Get
    End Property

    Public ReadOnly Property FontsShown() As Boolean
        Get
            Return FontsBox IsNot Nothing AndAlso FontsBox.Visible
        End Get
    End Property
    Public ReadOnly Property Synth() As MidiSynth
        Get
            Return Synth_
        End Get
    End Property

    Private FontsBox As SlideBox = Nothing
    Private Fonts_ As MidiFontPanel = Nothing
    Private Synth_ As MidiSynth = Nothing

    ''' <summary>
    ''' Hides the panel when it is not wanted. Otherwise the first call builds a collapsed slide box
    ''' on the right holding the font panel. That panel is wired to the score getter, to TakeStep so
    ''' its changes go through the edit history, and to TryChannel. Later calls only refill the
    ''' panel before showing it.
    ''' </summary>
    Private Sub ShowFonts(Wanted As Boolean)
        If Screen_ Is Nothing Then Exit Sub
        If Not Wanted Then
            If FontsBox IsNot Nothing Then FontsBox.Visible = False
            Exit Sub
        End If
        If FontsBox Is Nothing Then
            Fonts_ = New MidiFontPanel With {.Dock = DockStyle.Fill}
            ' Kept hidden until the end of this method, where every path that wants the panel
            ' makes it visible.
            FontsBox = New SlideBox With {.Edge = SlideBox.Edges.Right, .Dock = DockStyle.Right,
                                          .PanelExtent = 300, .Visible = False, .AccessibleName = "SoundFonts"}
            FontsBox.AddPanel("SoundFonts", False).Controls.Add(Fonts_)
            FontsBox.Collapse()
            Screen_.Controls.Add(FontsBox)
            Fonts_.Attach(Function() Score, AddressOf TakeStep, AddressOf TryChannel)
        Else
            Fonts_.Refill()
        End If
        FontsBox.Visible = True
    End Sub

    ''' <summary>
    ''' The one route for an edit from any view. When the source view is attached to the current
    ''' history, the step goes to that view instead. Otherwise the step is tried on the current
    ''' score and added to the history only if it succeeded, and then every view refills. Returns
    ''' empty on success, or the reason the edit was refused.
    ''' </summary>
    Private Function TakeStep(Step_ As MidiStep) As String
        If History_ Is Nothing Then Return "There is no score."
        If Source_ IsNot Nothing AndAlso Object.ReferenceEquals(Source_.Tag, History_) Then Return Source_.Take(Step_)
        If FrozenWhy <> "" Then Return FrozenWhy
        Dim Result As EditResult(Of MidiScore) = Step_.Apply(History_.Current)
        If Not Result.Succeeded Then Return Result.Why
        History_.Add(Step_)
        ScoreChanged()
        Return ""
    End Function

    ''' <summary>
    ''' Returns the synthesizer, building it only once. The first caller captures the font plan, the
    ''' programs and SilentVoices on the calling thread, then creates and tunes the synth on a
    ''' worker. Any concurrent callers await that same task. If the document was disposed meanwhile,
    ''' the synth is disposed and Nothing is returned.
    ''' </summary>
    Public Async Function Voices() As System.Threading.Tasks.Task(Of MidiSynth)
        If Synth_ IsNot Nothing Then Return Synth_
        If Voicing Is Nothing Then
            Dim Opening As MidiScore = Score
            Dim Plan As MidiFontPlan = MidiRender.PlanFor(Opening)
            ' Indexed 0 to 16 so Tuned can use channel numbers 1 to 16 directly. With no score,
            ' every program is 0.
            Dim Listed As Integer() = Enumerable.Range(0, 17).Select(Function(C) If(Opening Is Nothing, 0, Opening.ProgramOf(C))).ToArray
            Dim Silent As Boolean = SilentVoices
            Voicing = System.Threading.Tasks.Task.Run(Function()
                                                          Dim Voice As New MidiSynth(Plan.Usual, Silent)
                                                          Tuned(Voice, Plan, Listed)
                                                          Return Voice
                                                      End Function)
        End If
        Dim Made As MidiSynth = Await Voicing
        If IsDisposed Then
            Made.Dispose()
            Return Nothing
        End If
        ' Only the first caller to resume stores the synth. That caller retunes it against the
        ' score as it is now, since edits may have arrived during the build.
        If Synth_ Is Nothing Then
            Synth_ = Made
            Tune()
            If Synth_.Why <> "" Then MailChecks.Tell(Synth_.Why)
        End If
        Return Synth_
    End Function

    ''' <summary>
    ''' Queues a retune of the current synth behind any earlier tuning, so tunings run one at a time
    ''' on the default scheduler in the order asked. Skipped when there is no synth or no score yet;
    ''' Voices tunes a new synth itself.
    ''' </summary>
    Private Sub Tune()
        Dim Opening As MidiScore = Score
        Dim Current As MidiSynth = Synth_
        If Current Is Nothing OrElse Opening Is Nothing Then Exit Sub
        Dim Plan As MidiFontPlan = MidiRender.PlanFor(Opening)
        ' Captured before the task runs, so later edits do not change what this tuning applies.
        Dim Programs As Integer() = Enumerable.Range(0, 17).Select(Function(C) Opening.ProgramOf(C)).ToArray
        Tuning = Tuning.ContinueWith(Sub(Before) Tuned(Current, Plan, Programs), System.Threading.Tasks.TaskScheduler.Default)
    End Sub

    ''' <summary>
    ''' For each channel from 1 to 16, sets the font from the plan group listing that channel, then
    ''' sets the channel's program. The empty key, meaning the usual font, is used when no group
    ''' lists the channel or the group is the usual font. Any exception ends the pass silently.
    ''' </summary>
    Private Shared Sub Tuned(Voice As MidiSynth, Plan As MidiFontPlan, Programs As Integer())
        Try
            If Plan.Usual <> "" Then Voice.UsualFont = Plan.Usual
            For Channel = 1 To 16
                ' When no group lists the channel, FirstOrDefault yields an empty pair whose Key
                ' is Nothing.
                Dim Group = Plan.Groups.FirstOrDefault(Function(G) G.Value.Contains(Channel))
                Dim Key As String = If(Group.Key Is Nothing OrElse String.Equals(Group.Key, Plan.Usual, StringComparison.OrdinalIgnoreCase), "", Group.Key)
                Voice.SetChannelFont(Channel, Key)
                Voice.ProgramChange(Channel, Programs(Channel))
            Next
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' AuditionsAsked counts audition requests. HushedAt holds that count as it was at the last
    ''' StopAudition.
    ''' </summary>
    Private AuditionsAsked As Integer = 0
    Private HushedAt As Integer = 0

    ''' <summary>
    ''' A note sounds only if it is still the latest request and no StopAudition came after it. For
    ''' example, if requests 1 and 2 both wait for the synth, only 2 plays. If StopAudition runs
    ''' while request 3 waits, HushedAt becomes 3 and that note stays silent.
    ''' </summary>
    Public Async Sub Audition(Channel As Integer, Pitch As Integer, Optional Velocity As Integer = 100)
        AuditionsAsked += 1
        Dim Asked As Integer = AuditionsAsked
        Dim Voice As MidiSynth = Await Voices()
        If Voice IsNot Nothing AndAlso Asked = AuditionsAsked AndAlso HushedAt < Asked Then Voice.Audition(Channel, Pitch, Velocity)
    End Sub

    Public Sub StopAudition()
        HushedAt = AuditionsAsked
        If Synth_ IsNot Nothing Then Synth_.StopAudition()
    End Sub

    ''' <summary>
    ''' Plays a short sample on one channel from the fonts panel: pitch 38 on channel 10 and 60
    ''' (middle C) on any other channel. If the synth is not built yet, it is loaded under a busy
    ''' state.
    ''' </summary>
    Private Async Sub TryChannel(Channel As Integer)
        ' A click while a build is still running is ignored rather than queued behind it.
        If Synth_ Is Nothing AndAlso Voicing IsNot Nothing AndAlso Not Voicing.IsCompleted Then Exit Sub
        Dim Voice As MidiSynth = Synth_
        If Voice Is Nothing Then
            Using New Busy(False)
                MailChecks.Working("Loading the voices...")
                Try
                    Voice = Await Voices()
                Catch Ex As Exception
                    Voice = Nothing
                End Try
                MailChecks.Working("")
            End Using
        End If
        If Voice Is Nothing OrElse IsDisposed Then Exit Sub
        Dim Pitch As Integer = If(Channel = 10, 38, 60)
        Voice.Audition(Channel, Pitch, 100)
        ' After 700 ms the note is stopped only if this same channel and pitch are still sounding.
        ' A different audition started meanwhile is left playing.
        Await System.Threading.Tasks.Task.Delay(700)
        If Voice.Sounding = CStr(Channel) & ":" & CStr(Pitch) Then Voice.StopAudition()
    End Sub

    ''' <summary>
    ''' Starts as a completed task so the first ContinueWith in Tune runs at once.
    ''' </summary>
    Private Tuning As System.Threading.Tasks.Task = System.Threading.Tasks.Task.CompletedTask

    ''' <summary>
    ''' Stops roll playback and disposes the synth. If the synth is still being built, a
    ''' continuation disposes it once the build finishes. Each step has its own Try, so a failure
    ''' does not skip the next step or the base Dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(Disposing As Boolean)
        If Disposing Then
            Try
                If Roll_ IsNot Nothing Then Roll_.StopPlaying()
            Catch Ex As Exception
            End Try
            Try
                If Synth_ IsNot Nothing Then
                    Synth_.Dispose()
                ElseIf Voicing IsNot Nothing Then
                    Voicing.ContinueWith(Sub(Made)
                                             If Made.Status = System.Threading.Tasks.TaskStatus.RanToCompletion AndAlso Made.Result IsNot Nothing Then Made.Result.Dispose()
                                         End Sub)
                End If
            Catch Ex As Exception
            End Try
            Synth_ = Nothing
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return History_ IsNot Nothing AndAlso History_.IsDirty
        End Get
    End Property

    ''' <summary>
    ''' A clean document counts as saved, and a shell item cannot be written. Settled may ask the
    ''' user and may discard the edits, so dirtiness is checked again before writing.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean
        If Not IsDirty Then Return True
        If Item Is Nothing OrElse Item.IsShellItem Then Return False
        Dim Permanent As Boolean = False
        If Not Settled(Permanent) Then Return False
        If Not IsDirty Then Return True
        Return WrittenOver(Permanent)
    End Function

    ''' <summary>
    ''' Only leaving a working mode for a mode that is not a working mode needs a check. The user
    ''' may first refuse through MayLeave, and then the score is saved before the switch is allowed.
    ''' </summary>
    Public Overrides Function AllowMode(Mode As DocumentMode) As Boolean
        If Not Working(Mode_) OrElse Working(Mode) Then Return True
        If Not MayLeave() Then Return False
        Return SaveDocument()
    End Function

    ''' <summary>
    ''' A clean document, or one with no real file, may always be left. Otherwise Settled asks, and
    ''' the score is written only when the answer was to keep the edits permanently. The result of
    ''' that write is not checked.
    ''' </summary>
    Public Overrides Function MayLeave() As Boolean
        If Not IsDirty OrElse Item Is Nothing OrElse Item.IsShellItem Then Return True
        Dim Permanent As Boolean = False
        If Not Settled(Permanent) Then Return False
        If Permanent AndAlso IsDirty Then WrittenOver(Permanent)
        Return True
    End Function

    ''' <summary>
    ''' Decides whether the edits may stand. It asks only when SaveAsking.Binless is true for the
    ''' path; otherwise it returns true with Permanent false. Yes sets Permanent, so WrittenOver
    ''' skips the backup. No discards the edits and succeeds only if the history is then clean.
    ''' Cancel refuses.
    ''' </summary>
    Private Function Settled(ByRef Permanent As Boolean) As Boolean
        Permanent = False
        If Not IsDirty OrElse Not SaveAsking.Binless(Item.FullName) Then Return True
        Select Case SaveAsking.Ask(Me, Display, IO.Path.GetFileName(Item.FullName), False)
            Case DialogResult.Yes
                Permanent = True
                Return True
            Case DialogResult.No
                Discard()
                Return Not IsDirty
            Case DialogResult.Cancel
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Reverts the history. If Reverted returns false, it reloads the file into a new history
    ''' instead, and keeps the edits if that read fails. The source view is attached again and every
    ''' view refills.
    ''' </summary>
    Private Sub Discard()
        If History_ Is Nothing Then Exit Sub
        If Not History_.Reverted() Then
            Try
                History_ = New Edits(Of MidiScore)(MidiScore.Load(Item.FullName), False, Nothing, Nothing)
            Catch Ex As Exception
                MailChecks.Tell("The score could not be read again, so the edits were kept: " & Ex.Message)
            End Try
        End If
        If Source_ IsNot Nothing Then
            Source_.Tag = History_
            Source_.Attach(History_, FrozenWhy)
        End If
        ScoreChanged()
    End Sub

    ''' <summary>
    ''' Writes the score to the path plus ".part" first, so song.mid is written as song.mid.part and
    ''' the original stays unchanged if writing fails. Unless Permanent or already done for this
    ''' score, it copies the original to a backup name and stops if that copy fails. Then the side
    ''' file is swapped in. On success the history is marked saved and Rewritten is set.
    ''' </summary>
    Private Function WrittenOver(Permanent As Boolean) As Boolean
        Dim FullPath As String = Item.FullName
        Dim FileName As String = IO.Path.GetFileName(FullPath)
        Dim Part As String = FullPath & ".part"
        Dim Problem As String = ""
        Dim Kept As String = ""
        Using New Busy(False)
            MailChecks.Working("Saving " & FileName & "...")
            Try
                History_.Current.Save(Part)
            Catch Ex As Exception
                SideFile.Tidy(Part)
                Problem = "The score could not be written: " & Ex.Message
            End Try
            If Problem = "" AndAlso Not Permanent AndAlso Not KeptOriginal Then
                Try
                    Kept = SideFile.BackupName(FullPath)
                    IO.File.Copy(FullPath, Kept)
                Catch Ex As Exception
                    SideFile.Tidy(Part)
                    Kept = ""
                    Problem = "The file as it was could not be kept, so it was not written over: " & Ex.Message
                End Try
            End If
            If Problem = "" Then
                Problem = SideFile.Swapped(Part, FullPath, "The score")
                ' When the swap reports a problem while the original is still present and the side
                ' file is gone, the backup just made is removed.
                If Problem <> "" AndAlso Kept <> "" AndAlso IO.File.Exists(FullPath) AndAlso Not IO.File.Exists(Part) Then SideFile.Tidy(Kept)
            End If
            MailChecks.Working("")
        End Using
        If Problem <> "" Then
            MessageBox.Show(If(Display Is Nothing OrElse Display.IsDisposed, Nothing, Display.FindForm()), Problem,
                            "Save " & FileName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' Kept is non-empty only when this save made the backup.
        If Kept <> "" Then
            KeptOriginal = True
            If Binning Then SideFile.Binned(Kept)
        End If
        History_.Saved()
        Rewritten = True
        MailChecks.Tell("Saved " & FileName & " as a type 1 MIDI file" &
                        If(Kept <> "", "; the file as it was is kept as " & IO.Path.GetFileName(Kept) &
                           If(IO.File.Exists(Kept), "", " in the Recycle Bin"), "") & ".")
        Return True
    End Function

    ''' <summary>
    ''' Badge images cached by side length, shared by all MIDI documents.
    ''' </summary>
    Private Shared ReadOnly Sizes As New Dictionary(Of Integer, Image)

    Public Overrides Function Badge(Side As Integer) As Image
        Return Artwork.Sized(Artwork.ForMidi(), Side, Sizes)
    End Function

    ''' <summary>
    ''' Renders each path to a FLAC file beside it, one at a time on a worker. It asks before
    ''' overwriting an existing file, with No as the default, and skips the file if declined. Files
    ''' that failed, including those that threw, are reported together in one message. AfterChange
    ''' always runs at the end, and its own exceptions are ignored.
    ''' </summary>
    Public Shared Async Sub ConvertAll(Paths As IList(Of String), Owner As Control, AfterChange As Action)
        Dim Problems As New List(Of String)
        Using New Busy(False)
            For Each Original As String In Paths
                ' The extension is replaced, so song.mid gives song.flac. Song.mid and song.midi
                ' in one folder therefore map to the same output file.
                Dim Made As String = IO.Path.ChangeExtension(Original, ".flac")
                If IO.File.Exists(Made) Then
                    If MessageBox.Show(Owner, IO.Path.GetFileName(Made) & " already exists." & vbCrLf & vbCrLf &
                                       "Overwrite it?", "Convert to FLAC", MessageBoxButtons.YesNo,
                                       MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Continue For
                End If
                Dim Recorded As Boolean = False
                Try
                    Recorded = Await System.Threading.Tasks.Task.Run(Function() MidiRender.Convert(Original, Made))
                Catch
                    Recorded = False
                End Try
                If Not Recorded Then Problems.Add(IO.Path.GetFileName(Original))
            Next
        End Using
        If Problems.Count > 0 Then MessageBox.Show(Owner, "These could not be recorded:" & vbCrLf & vbCrLf &
                                                   String.Join(vbCrLf, Problems) & vbCrLf & vbCrLf &
                                                   If(MidiRender.Ready, "FluidSynth did not produce a file for them.",
                                                       "Needs " & MidiRender.Missing & "."),
                                                   "Convert to FLAC", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Try
            If AfterChange IsNot Nothing Then AfterChange()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Single-file version of ConvertAll. Declining to overwrite returns before AfterChange runs;
    ''' otherwise AfterChange runs whether or not recording succeeded.
    ''' </summary>
    Public Shared Async Sub Convert(FullPath As String, Owner As Control, AfterChange As Action)
        Dim Performed As String = IO.Path.ChangeExtension(FullPath, ".flac")
        If IO.File.Exists(Performed) Then
            If MessageBox.Show(Owner, IO.Path.GetFileName(Performed) & " already exists." & vbCrLf & vbCrLf &
                               "Overwrite it?", "Convert to FLAC", MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        End If
        Dim Recorded As Boolean = False
        Using New Busy(False)
            Try
                Recorded = Await System.Threading.Tasks.Task.Run(Function() MidiRender.Convert(FullPath, Performed))
            Catch
                Recorded = False
            End Try
        End Using
        If Not Recorded Then MessageBox.Show(Owner, "The score could not be recorded." & vbCrLf & vbCrLf &
                                             If(MidiRender.Ready, "FluidSynth did not produce a file for it.",
                                                 "Needs " & MidiRender.Missing & "."),
                                             "Convert to FLAC", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Try
            If AfterChange IsNot Nothing Then AfterChange()
        Catch
        End Try
    End Sub

End Class
