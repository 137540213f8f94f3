' Gives the video document its editing side: a Film group on the property sheet whose rows read
' and write the file's tags, a jump from a timeline moment to its source file, a file picker for
' footage marked missing, file drops onto editor layers, and the Play/Edit/Build mode switch. Edit
' mode builds one VideoEditView on first use, attaches drops to its surface before adding it to
' the screen, and starts OpenEditor, whose task EditReady exposes. MakeSession wires the
' VideoEditSession's events so each change restarts the Saver timer and rechecks footage, and a
' conversion makes the editor release its footage and take it up again. FindAsync and DropFiles
' both store their task in Dropped_, so DropTaken reports whichever of the two ran last. Many
' handlers here catch and discard exceptions, so a failure leaves the view as it stood rather than
' stopping the app.
Partial Public Class Document_Video
    Inherits Document_Media

    Implements IHistoryOwner

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Operator doesn't return a value on all code paths
    ''' <summary>
    ''' Shared and replaceable hook that OpenSource calls with a film's path and its start in
    ''' milliseconds; it is invoked with ?., so setting it to Nothing makes playable films do
    ''' nothing when opened from a moment.
    ''' </summary>
    Public Shared Property Showing_ As Func(Of String, Long, Boolean) = AddressOf ShownInJukebox
    Public Shared ReadOnly Property LastShown As (String, Long)
        Get
            Return LastShown_
        End Get
    End Property

    Protected Overridable Sub FilmFacts(ByVal Sheet As PropertySheet, ByVal Items As System.Collections.Generic.IList(Of FileItem))
        ' Returns early unless the sheet and list exist and hold exactly one non-null, non-shell
        ' item for which IsAVideo is false.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 _
           OrElse Items(0) Is Nothing OrElse Items(0).IsShellItem _
           OrElse IsAVideo(Items(0).FullName) Then
            Return
        End If
        ' A path that ProjectFolders ties to a project gets no Film group.
        If ProjectFolders.ProjectFor(Items(0).FullName) <> "" Then
            Return
        End If
        Try
            ' The "Film" group is fetched lazily by each branch below, so a file with nothing to
            ' show adds no empty group to the sheet.
            Dim Group As PropertyGroup = Nothing
            Dim FullPath As String = Items(0).FullName

            Dim Saved As Dictionary(Of String, String) = TagFields.Read(FullPath)
            Dim NoEditing As String = FilmTags.WhyNotEditable(FullPath)
            Dim Pinned As Boolean = False
            For Each Tag As FilmTags.FilmTag In FilmTags.OfferedFor(FullPath)
                Dim Text As String = ""
                ' A tag with no saved value comes back as Nothing from TryGetValue and is turned
                ' into "" on the next line.
                Saved.TryGetValue(Tag.Field, Text)
                Text = If(Text, "")
                ' An empty NoEditing reason means every offered tag gets an editable row, even a
                ' blank one; otherwise only tags that already hold text are listed, read-only.
                If NoEditing = "" Then
                    If Group Is Nothing Then Group = Sheet.GroupNamed("Film")
                    If Tag.Numeric Then
                        ' Numeric tags are bounded by Tag.Least and Tag.Most; the writer built by
                        ' Writing runs when the row's value is committed.
                        Group.AddNumber(Tag.Caption, Text, Tag.Least, Tag.Most, Writing(FullPath, Tag), True, True)
                    Else
                        Group.AddText(Tag.Caption, Text, Writing(FullPath, Tag), True)
                    End If
                ElseIf Text <> "" Then
                    If Group Is Nothing Then Group = Sheet.GroupNamed("Film")
                    Dim Row As PropertyRow = Group.Add(Tag.Caption, Text)
                    ' Only the first read-only row carries the reason as its footnote, so a file
                    ' with five filled tags shows the explanation once, not five times.
                    If Not Pinned Then
                        Row.Footnote = NoEditing
                        Pinned = True
                    End If
                End If
            Next
            Dim Span As String = ShellDetails.Of_(Items(0).FullName, "Length")
            If Span <> "" Then
                If Group Is Nothing Then Group = Sheet.GroupNamed("Film")
                Group.Add("Length", Span)
            End If

            ' Watch history comes from FilmMemory, not from the file, and each line is added only
            ' when its nullable value is set.
            Dim State As FilmState = FilmMemory.StateOf(Items(0).FullName)
            Dim WatchedUtc = State.LastWatchedUtc
            If WatchedUtc IsNot Nothing Then
                If Group Is Nothing Then Group = Sheet.GroupNamed("Film")
                Group.Add("Last watched", WatchRules.LocalText(State.LastWatchedUtc.Value))
            End If
            Dim ResumeAt = State.ResumeSeconds
            If ResumeAt IsNot Nothing Then
                If Group Is Nothing Then Group = Sheet.GroupNamed("Film")
                Group.Add("Resume at", WatchRules.ResumeText(State.ResumeSeconds.Value))
            End If

            ' Opening the group and leading with it happens only if at least one row was added; an
            ' exception part-way leaves whatever rows were added before it.
            If Group IsNot Nothing Then
                Group.StartsOpen = True
                Sheet.Lead(Group.Caption)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the commit callback for one tag row; it returns "" for success or no change and a
    ''' message naming the tag on failure.
    ''' </summary>
    Private Shared Function Writing(ByVal FullPath As String, ByVal Tag As FilmTags.FilmTag) As Func(Of String, String)
        Return Function(Text As String) As String
                   ' The tags are read again at commit time rather than taken from the sheet, so
                   ' the write keeps any fields changed since the sheet was built.
                   Dim Found As Dictionary(Of String, String) = TagFields.Read(FullPath)
                   ' Comparison is ordinal on trimmed text: stored "1999" and typed " 1999 "
                   ' match, so nothing is written; "1999" against "1998" goes on to the write.
                   If String.Equals(If(Text, "").Trim, If(Found.ContainsKey(Tag.Field), Found(Tag.Field), "").Trim, System.StringComparison.Ordinal) Then
                       Return ""
                   End If
                   ' The stored value is the untrimmed text, with Nothing saved as "", and the
                   ' whole field set is written back in one call.
                   Found(Tag.Field) = If(Text, "")
                   If TagFields.Write(FullPath, Found) Then
                       Return ""
                   End If
                   Return Tag.Caption & " could not be written to the file."
               End Function
    End Function
#Enable Warning BC42106 ' Operator doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Default Showing_ target: puts the film at the head of the jukebox playlist and cues it;
    ''' returns False when there is no player or any step throws, True otherwise.
    ''' </summary>
    Private Shared Function ShownInJukebox(ByVal FullPath As String, ByVal Milliseconds As Long) As Boolean
        Try
            Dim Player As FenreVel.PlaylistBox = Jukebox.Player
            If Player Is Nothing Then Return False
            Player.Insert({FullPath}, 0)
            ' The cue is applied only if track 0 is now this path (compared case-insensitively),
            ' so a rejected insert leaves the position alone while the jukebox still opens.
            If Player.Tracks.Count > 0 AndAlso String.Equals(Player.Tracks(0), FullPath, StringComparison.OrdinalIgnoreCase) Then
                Player.CueAt(0, Milliseconds)
            End If
            Frame.OpenJukebox()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the moment's source can be opened, otherwise the sentence to show;
    ''' OpenSource relies on this check before it dereferences Session_ and the moment.
    ''' </summary>
    Public Function WhyNotOpenSource(ByVal MomentId As String) As String
        If Session_ Is Nothing Then Return "The video is not open for editing."
        Dim Slot As Integer
        Dim Moment As VideoMoment = MomentVerbs.Locate(Session_.Project, MomentId, Slot)
        If Moment Is Nothing Then Return "There is no such moment."
        ' Only an asset marked Missing blocks opening; WhyNotFind below allows exactly the
        ' opposite case.
        If Session_.MarkOf(Moment.Asset) = AssetMark.Missing Then
            Return "The file cannot be found. Use Find... to say where it is now."
        End If
        Return ""
    End Function

    Friend Sub OpenSource(ByVal MomentId As String)
        If WhyNotOpenSource(MomentId) <> "" Then
            Return
        End If
        Dim Slot As Integer
        Dim Moment As VideoMoment = MomentVerbs.Locate(Session_.Project, MomentId, Slot)
        Dim Asset As VideoAsset = Session_.Project.AssetById(Moment.Asset)
        ' The session and the moment's In time are copied to locals so the continuation uses the
        ' values from this call even if Session_ is replaced while the file is being resolved.
        Dim Owner As VideoEditSession = Session_
        Dim InsideItAt As Instant = Moment.In
        ' ProjectFolders.FileFor runs on a worker task; its result is handed to Later before any
        ' view or session is touched.
        Task.Run(Of String)(Function() ProjectFolders.FileFor(Owner.PathOf(Asset))).ContinueWith(
            Sub(Found As Task(Of String))
                Later(Sub()
                          Dim FullPath As String = Found.Result
                          ' A playable film opens at the moment's start, with its In time
                          ' in milliseconds. Any other found file is only selected. An
                          ' empty result marks the asset missing.
                          If FullPath <> "" AndAlso FenreVel.Playback.IsFilm(FullPath) AndAlso HasVideo(FullPath) Then
                              Document_Video.Showing_?.Invoke(FullPath, InsideItAt.Milliseconds)
                          ElseIf FullPath <> "" Then
                              ActivatePath(FullPath)
                          ElseIf Owner IsNot Nothing AndAlso Not Owner.IsGone Then
                              Owner.MarkMissing(Asset.Id)
                          End If
                      End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Whether the film holds a picture, not only sound, as its own properties tell. A file that
    ''' cannot be read counts as none.
    ''' </summary>
    Private Shared Function HasVideo(ByVal FullPath As String) As Boolean
        Try
            Using Tagged As TagLib.File = TagLib.File.Create(FullPath)
                Return Tagged.Properties IsNot Nothing AndAlso Tagged.Properties.VideoWidth > 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handler for the session's Checked event, wired in MakeSession, so the view refreshes after
    ''' footage is checked; errors from listeners are dropped.
    ''' </summary>
    Private Sub FootageLooked()
        Try
            RaiseSelectionChanged()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With no edit session every asset reads as Fine.
    ''' </summary>
    Public Function MarkOf(ByVal AssetId As String) As AssetMark
        If Session_ IsNot Nothing Then Return Session_.MarkOf(AssetId)
        Return AssetMark.Fine
    End Function

    Public ReadOnly Property FootageChecked As Task
        Get
            ' Without a session an already-completed task is returned, so awaiting callers
            ' continue at once.
            If Session_ IsNot Nothing Then Return Session_.FootageChecked
            Return Task.CompletedTask
        End Get
    End Property

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Operator doesn't return a value on all code paths
    ''' <summary>
    ''' Shared and replaceable hook that takes a display name and returns a chosen path, or "" when
    ''' nothing is chosen.
    ''' </summary>
    Public Shared Property Finding As Func(Of String, String) = AddressOf FoundByAsking

    ''' <summary>
    ''' Shows an open-file dialog owned by the active form; cancel or any exception yields "".
    ''' </summary>
    Private Shared Function FoundByAsking(ByVal Called As String) As String
        Try
            Using Dialog As New OpenFileDialog()
                Dialog.Title = "Find " & Called
                Dialog.Filter = "Films and sounds|*.*|All files|*.*"
                Dialog.CheckFileExists = True
                If Dialog.ShowDialog(Form.ActiveForm) = DialogResult.OK Then
                    Return Dialog.FileName
                End If
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function
#Enable Warning BC42106 ' Operator doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' The task from FindFor is kept in Dropped_, so DropTaken also reports a find in progress.
    ''' </summary>
    Public Function FindAsync(ByVal AssetId As String) As Task(Of String)
        Dropped_ = FindFor(AssetId)
        Return Dropped_
    End Function

    ''' <summary>
    ''' Returns "" only when the moment exists and its asset is marked Missing; FindFootage depends
    ''' on that before reading Session_ and the moment.
    ''' </summary>
    Public Function WhyNotFind(ByVal MomentId As String) As String
        If Session_ Is Nothing Then Return "The video is not open for editing."
        Dim Slot As Integer
        Dim Moment As VideoMoment = MomentVerbs.Locate(Session_.Project, MomentId, Slot)
        If Moment Is Nothing Then Return "There is no such moment."
        If Session_.MarkOf(Moment.Asset) <> AssetMark.Missing Then
            Return "Its file is where the video expects it."
        End If
        Return ""
    End Function

    Friend Sub FindFootage(ByVal MomentId As String)
        If WhyNotFind(MomentId) <> "" Then Return
        Dim Slot As Integer
        Dim Moment As VideoMoment = MomentVerbs.Locate(Session_.Project, MomentId, Slot)
        FindAsync(Moment.Asset)
    End Sub

    Private Sub AttachDrops()
        ' Runs at most once per document: a non-null Drops, or no editor yet, makes it a no-op.
        If Drops IsNot Nothing OrElse Editor_ Is Nothing Then Return
        ' The starting target uses layer -1 and frame 0; WouldDrop refuses any layer below 0, so
        ' this placeholder never accepts a drop until DropAir rebinds it to a real layer.
        Drops = DropSite.Attach(Editor_.Surface.Area, New Thing_VideoDrop(Me, -1, 0), _
                                AddressOf DropThingAt, _
                                Sub(Target As Thing_Base)
                                End Sub, _
                                Sub()
                                    Editor_?.Surface.Area.Invalidate()
                                End Sub, AddressOf DropAir)
        ' Leaving the surface or completing a drop clears the ghost images that DropAir draws
        ' while hovering.
        AddHandler Editor_.Surface.Area.DragLeave, Sub(sender As Object, e As System.EventArgs)
                                                       Editor_?.Surface.ClearDrop()
                                                   End Sub
        AddHandler Editor_.Surface.Area.DragDrop, Sub(sender As Object, e As System.Windows.Forms.DragEventArgs)
                                                      Editor_?.Surface.ClearDrop()
                                                  End Sub
    End Sub
    ''' <summary>
    ''' Maps a client point to a drop target on the layer and frame beneath it, or Nothing when
    ''' there is no editor.
    ''' </summary>
    Private Function DropThingAt(ByVal At As Point) As Thing_Base
        If Editor_ Is Nothing Then Return Nothing
        Dim Surface As IVideoSurface = Editor_.Surface
        Return New Thing_VideoDrop(Me, Surface.LayerAt(At), Surface.FrameAtX(At.X))
    End Function

    ''' <summary>
    ''' Folder the session works in, or "" with no session; passed to DropPlan as the place links
    ''' would go.
    ''' </summary>
    Private Function LinksInto() As String
        If Session_ Is Nothing Then Return ""
        Return Session_.Where
    End Function

    ''' <summary>
    ''' Hover handler: redraws the drop ghosts and returns False on every path; while Drops reports
    ''' Dropping it does nothing.
    ''' </summary>
    Private Function DropAir(ByVal e As System.Windows.Forms.DragEventArgs) As Boolean
        Try
            If Editor_ Is Nothing OrElse Session_ Is Nothing OrElse (Drops IsNot Nothing AndAlso Drops.Dropping) Then Return False
            Dim Load As Handover = Handover.From(e.Data, False)
            Dim Surface As IVideoSurface = Editor_.Surface
            If Load Is Nothing OrElse Not Load.HasFiles Then
                Surface.ClearDrop()
                Return False
            End If
            ' Drag events carry screen coordinates, so they are converted to the surface's client
            ' space before finding the layer and frame.
            Dim At As Point = Surface.Area.PointToClient(New Point(e.X, e.Y))
            Dim Layer As Integer = Surface.LayerAt(At)
            Dim Frame As Long = Surface.FrameAtX(At.X)
            Drops?.Rebind(New Thing_VideoDrop(Me, Layer, Frame), AddressOf DropThingAt)
            Dim Plan As DropPlan = HoverPlan(Load.Files(), Layer, Frame)
            ' Ghosts are drawn even for a plan that is not Ok, with the second argument marking
            ' them as refused.
            Surface.ShowDrop(Plan.Ghosts, Not Plan.Ok)
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Expects Editor_ and Session_ to be set, as both callers check; it blocks on PlanAsync with
    ''' GetResult and returns the finished plan.
    ''' </summary>
    Private Function HoverPlan(ByVal Files As IList(Of String), ByVal Layer As Integer, ByVal Frame As Long) As DropPlan
        Dim Surface As IVideoSurface = Editor_.Surface
        Dim Plan As DropPlan = DropPlan.PlanAsync(Session_.Project, LinksInto(), Nothing, Files, Layer, _
                                                  Frame, Nothing, Surface.SnapFramesWide(), Surface.Playhead, True).GetAwaiter().GetResult()
        ' When the plan counts unknown files, the file list is passed to DropPlan.Learn before the
        ' plan is returned.
        If Plan.Unknown > 0 Then DropPlan.Learn(Files)
        Return Plan
    End Function

    Public Function WouldDrop(ByVal Load As Handover, ByVal Layer As Integer, ByVal Frame As Long) As Landing
        ' Checks run in order and the first failure gives the refusal text: editor and Edit mode,
        ' then a writable session, then files in the load, then a real layer, then the plan
        ' itself.
        If Editor_ Is Nothing OrElse Mode_ <> DocumentMode.Edit OrElse Session_ Is Nothing Then
            Return Landing.No("Open the Edit tab to put footage on a layer.")
        ElseIf Session_.ReadOnlyWhy <> "" Then
            Return Landing.No(Session_.ReadOnlyWhy)
        ElseIf Load Is Nothing OrElse Not Load.HasFiles Then
            Return Landing.No("Only films and sounds can be put on a layer.")
        ElseIf Layer < 0 Then
            Return Landing.No("Drop it on one of the layers.")
        End If
        Dim Plan As DropPlan = HoverPlan(Load.Files(), Layer, Frame)
        If Not Plan.Ok Then
            Return Landing.No(Plan.Why)
        End If
        ' An accepted drop is offered as a link, not a copy or move.
        Return Landing.Yes(DragDropEffects.Link, "")
    End Function

    Public ReadOnly Property DropTaken As Task(Of String)
        Get
            Return Dropped_
        End Get
    End Property

    ''' <summary>
    ''' The files are copied into a list once, and the resulting task replaces any earlier one in
    ''' Dropped_.
    ''' </summary>
    Public Function DropFiles(ByVal Files As IEnumerable(Of String), ByVal Layer As Integer, ByVal Frame As Long) As Task(Of String)
        Dropped_ = DroppedOnto(Files.ToList(), Layer, Frame)
        Return Dropped_
    End Function

    ''' <summary>
    ''' Writes each reference file into Into and returns "" on success or the first error's message,
    ''' after deleting the links this call already wrote.
    ''' </summary>
    Private Shared Function LinksWritten(ByVal Into As String, ByVal Writes As List(Of LinkWrite)) As String
        Dim Done As New List(Of String)()
        For Each Link As LinkWrite In Writes
            Try
                Dim Path As String = IO.Path.Combine(Into, Link.Name)
                If IO.File.Exists(Path) Then
                    Dim Found = Reference.Resolve(Path, False, False, Nothing)
                    ' An existing file whose reference resolves to the same full path
                    ' (case-insensitive) counts as done and is skipped; it is not added to Done,
                    ' so a later failure never deletes it.
                    If Found.Found AndAlso String.Equals(IO.Path.GetFullPath(Found.Path), IO.Path.GetFullPath(Link.Target), StringComparison.OrdinalIgnoreCase) Then Continue For
                    Throw New IO.IOException(Link.Name & " is a name already taken.")
                End If
                If Not Reference.Write(Path, Link.Target, Link.LengthSeconds) Then
                    Throw New IO.IOException("The link " & Link.Name & " could not be written.")
                End If
                Done.Add(Path)
            Catch ex As Exception
                ' Rollback covers only this call's writes: if the third of three links fails, the
                ' first two are deleted before the message is returned.
                For Each Written As String In Done
                    Try
                        IO.File.Delete(Written)
                    Catch inner As Exception
                    End Try
                Next
                Return ex.Message
            End Try
        Next
        Return ""
    End Function

    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            ' A document whose file cannot be read offers only Play.
            If Unreadable Then Return {DocumentMode.Play}
            Return {DocumentMode.Play, DocumentMode.Edit}
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            ' Rules are tried in order: unreadable gives Play; a session or a folder with
            ' instructions gives Build when moments exist, else Edit; a plain non-shell file that
            ' is an empty film opens in Edit; anything else, or an exception, gives Play.
            Try
                If Unreadable Then Return DocumentMode.Play
                If Session IsNot Nothing Then
                    Return If(Session.Project.HasMoments, DocumentMode.Build, DocumentMode.Edit)
                End If
                If Folder <> "" AndAlso Instructions IsNot Nothing Then
                    Return If(Instructions.HasMoments, DocumentMode.Build, DocumentMode.Edit)
                End If
                If Folder = "" AndAlso Item IsNot Nothing AndAlso Not Item.IsShellItem AndAlso IsEmptyFilm(FilmPath()) Then
                    Return DocumentMode.Edit
                End If
            Catch ex As Exception
            End Try
            Return DocumentMode.Play
        End Get
    End Property

    Public Overrides Sub ApplyMode(ByVal Mode As DocumentMode)
        Dim Before As DocumentMode = Mode_
        ' The mode is stored even when there is no screen yet, so Mode and the key handling report
        ' it before any view exists.
        Mode_ = Mode
        If Screen_ Is Nothing Then Return
        Try
            If Mode = DocumentMode.Edit Then
                ShowEdit()
            ElseIf Mode = DocumentMode.Play AndAlso Before = DocumentMode.Edit Then
                ShowWatch()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property Mode As DocumentMode
        Get
            Return Mode_
        End Get
    End Property

    Public Overrides ReadOnly Property KeyMapKind As EditorKind
        Get
            ' Key bindings for the video editor apply only while Edit mode shows an editor.
            If Mode_ <> DocumentMode.Edit OrElse Editor_ Is Nothing Then Return EditorKind.None
            Return EditorKind.Video
        End Get
    End Property

    Public Overrides Function Keyed(ByVal Verb As FenreVel.KeyVerb) As Boolean
        Return Mode_ = DocumentMode.Edit AndAlso Editor_ IsNot Nothing AndAlso Editor_.Keyed(Verb)
    End Function

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Operator doesn't return a value on all code paths
    Private Function FilmPath() As String
        ' Shell items and a missing item have no film path; otherwise the file is resolved through
        ' ProjectFolders.
        If Item Is Nothing OrElse Item.IsShellItem Then Return ""
        Return ProjectFolders.FileFor(Item.FullName)
    End Function
    Public ReadOnly Property Editor As VideoEditView
        Get
            Return Editor_
        End Get
    End Property
    Public ReadOnly Property Session As VideoEditSession
        Get
            Return Session_
        End Get
    End Property
    Public ReadOnly Property EditReady As Task
        Get
            Return Opening
        End Get
    End Property
#Enable Warning BC42106 ' Operator doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Public Overrides ReadOnly Property HoldsFile As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub ShowEdit()
        If Item Is Nothing OrElse Item.IsShellItem Then Return
        ' WatchTurn is bumped and the watch view detached, silenced and its messages cleared
        ' before the editor takes over the screen.
        WatchTurn += 1
        Detach()
        Screen_.Quiet()
        Say("")
        Notify("")
        If Folder <> "" Then RenderQueue.Install(Folder)
        ' The editor and its handlers are created once and reused on later visits to Edit, so
        ' handlers are not added twice.
        If Editor_ Is Nothing Then
            Editor_ = New VideoEditView() With {.Dock = DockStyle.Fill}
            AddHandler Editor_.Sounding, AddressOf EditSounding
            AddHandler Editor_.Clicked, Sub()
                                            RaiseSelectionChanged()
                                        End Sub
            AddHandler Editor_.SelectionChanged, Sub()
                                                     RaiseSelectionChanged()
                                                 End Sub
            AddHandler Editor_.MenuAsked, AddressOf EditMenu
            AddHandler Editor_.PublishAsked, Sub()
                                                 If Folder <> "" Then AcceptOrForget(Folder, Editor_)
                                             End Sub
            AddHandler Editor_.TagsAsked, AddressOf TagsAsked_
            ' The editor takes its drops before it joins the screen, whose own cover then leaves them
            ' to it.
            AttachDrops()
            Screen_.Controls.Add(Editor_)
        End If
        Editor_.Visible = True
        Editor_.BringToFront()
        ' Each entry into Edit starts a new OpenEditor task, which replaces the one EditReady
        ' returns.
        Opening = OpenEditor()
    End Sub

    Private Sub TagsAsked_()
        Try
            If Session_ Is Nothing OrElse Editor_ Is Nothing Then Return
            TagsDialog.Edit(Editor_.FindForm(), TagSource_())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Requires Session_ to be set; the session is captured so the dialog's read and write
    ''' callbacks stay bound to it even if Session_ changes while the dialog is open.
    ''' </summary>
    Friend Function TagSource_() As TagSource
        Dim Mine As VideoEditSession = Session_
        Return New ScriptTagSource(IO.Path.GetFileName(Mine.Key), _
                                   ScriptTagSource.ForFilms, _
                                   ScriptTagSource.FilmLabels, _
                                   Function() CurrentTags(Mine), _
                                   Function(Fields) PutTags(Mine, Fields))
    End Function

    Private Shared Function SheetName(ByVal Key As String) As String
        ' FilmRender.TagNames is read as rows of two columns, script key in column 0 and sheet
        ' name in column 1; a key with no row passes through unchanged, matched
        ' case-insensitively.
        For I As Integer = 0 To FilmRender.TagNames.GetLength(0) - 1
            If String.Equals(FilmRender.TagNames(I, 0), Key, StringComparison.OrdinalIgnoreCase) Then Return FilmRender.TagNames(I, 1)
        Next
        Return Key
    End Function

    Private Shared Function ScriptName(ByVal Name As String) As String
        For I As Integer = 0 To FilmRender.TagNames.GetLength(0) - 1
            If String.Equals(FilmRender.TagNames(I, 1), Name, StringComparison.OrdinalIgnoreCase) Then Return FilmRender.TagNames(I, 0)
        Next
        Return Name
    End Function

    Private Shared Function CurrentTags(ByVal Mine As VideoEditSession) As Dictionary(Of String, String)
        ' The page is case-insensitive, so two project keys mapping to the same sheet name leave
        ' only the later value.
        Dim Page As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Pair As KeyValuePair(Of String, String) In Mine.Project.Tags
            Page(SheetName(Pair.Key)) = Pair.Value
        Next
        Return Page
    End Function

    Private Shared Function PutTags(ByVal Mine As VideoEditSession, ByVal Fields As IEnumerable(Of KeyValuePair(Of String, String))) As Boolean
        For Each Pair As KeyValuePair(Of String, String) In Fields
            Dim Key As String = ScriptName(Pair.Key)
            ' Each field becomes one TagStep carrying the old and trimmed new value; the first
            ' step that Take rejects stops the loop and returns False, and steps already taken
            ' stay applied.
            If Mine.Take(New TagStep(Key, Mine.Project.Tag(Key), If(Pair.Value, "").Trim()), Nothing) <> "" Then Return False
        Next
        Return True
    End Function

    Private Sub MakeSession(ByVal Opened As VideoProject, ByVal Where As String, ByVal Plain As Boolean, ByVal Newer As String)
        Session_ = New VideoEditSession(Opened, Where, Plain, Newer)
        AddHandler Session_.Changed, AddressOf SessionChanged
        AddHandler Session_.Converting, AddressOf SessionConverting
        AddHandler Session_.Converted, AddressOf SessionConverted
        AddHandler Session_.Checked, AddressOf FootageLooked
        ' The save timer is made once and not started here; SessionChanged starts it.
        If Saver Is Nothing Then Saver = New System.Windows.Forms.Timer() With {.Interval = SaveAfterMilliseconds}
    End Sub

    Private Sub SessionChanged()
        If Saver IsNot Nothing Then
            ' Stopping and restarting on each change delays the save until SaveAfterMilliseconds
            ' after the last change, so a burst of edits saves once.
            Saver.Stop()
            Saver.Start()
        End If
        ' Each change rechecks footage with False, while a finished conversion in Edit mode
        ' rechecks with True.
        Session_?.CheckFootage(False, Nothing)
        Later(Sub()
                  RaiseSelectionChanged()
              End Sub)
    End Sub
    Private Sub Saver_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Saver.Tick
        ' The timer is stopped before saving so it fires once per burst; a failed save is dropped
        ' and waits for the next change.
        Saver.Stop()
        Try
            SaveDocument()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SessionConverting()
        Try
            ' The editor lets go of its footage while the session converts and takes it up again
            ' afterwards, whether or not the conversion worked.
            Editor_?.LetGoOfFootage()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SessionConverted(ByVal Worked As Boolean)
        Try
            Editor_?.TakeUpFootage()
        Catch ex As Exception
        End Try
        If Not Worked Then Return
        ' On success the document adopts the session's new folder and project, drops the cached
        ' project document for that folder and joins the render queue.
        Folder = Session_.Where
        Instructions = Session_.Project
        Document_VideoProject.Forget(Folder)
        JoinQueue()
        If Mode_ = DocumentMode.Edit Then Session_.CheckFootage(True, Nothing)
    End Sub
    Private Sub EditSounding()
        Try
            ' Editor sound pauses the jukebox first, then registers with Sound so that
            ' EditSilenced stops the editor when other sound begins.
            Jukebox.Existing?.Pause()
        Catch ex As Exception
        End Try
        Sound.Began(Me, AddressOf EditSilenced)
    End Sub

    Private Sub EditSilenced()
        Try
            Editor_?.StopPlaying()
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property FolderPath As String
        Get
            Return Folder
        End Get
    End Property

    Public ReadOnly Property Video As VideoProject
        Get
            ' Without a session the instructions loaded from the folder stand for the project.
            If Session_ Is Nothing Then Return Instructions
            Return Session_.Project
        End Get
    End Property

    Public ReadOnly Property FilmShown As String
        Get
            If Screen_ Is Nothing Then Return ""
            Return Screen_.Source
        End Get
    End Property

    Public ReadOnly Property IsBuilding As Boolean
        Get
            ' Building is judged only by whether Awaiting is set.
            Return Awaiting IsNot Nothing
        End Get
    End Property

    Public Property Built As Task

    Public ReadOnly Property Playing As Boolean
        Get
            ' With no screen the test runs on "".
            Return FilmInUse(If(Screen_ Is Nothing, "", Screen_.Source))
        End Get
    End Property


    Private Function PlaysFilm() As Boolean
        Dim FullPath As String = FilmPath()
        ' True only for a resolved, existing, non-empty film inside a folder that ProjectFolders
        ' does not report as pending.
        Return FullPath <> "" AndAlso Folder <> "" AndAlso IO.File.Exists(FullPath) AndAlso Not IsEmptyFilm(FullPath) AndAlso Not ProjectFolders.IsPending(Folder)
    End Function

    Private Shared Function PlainName(ByVal Named As String) As String
        ' "C:\Films\Cut.mp4" gives "Cut.mp4"; Nothing, "" or a path ending in a separator gives
        ' "", so "Build.mp4" is used.
        Dim Name As String = IO.Path.GetFileName(If(Named, ""))
        If Name <> "" Then Return Name
        Return "Build.mp4"
    End Function
End Class
