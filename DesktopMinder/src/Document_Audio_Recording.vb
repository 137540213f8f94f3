Imports System.ComponentModel
Imports FenreVel
Imports NAudio.Wave

<Opens(FileKind.Audio)>
Public Class Document_Audio_Recording
    Inherits Document_Audio
    Implements IHistoryOwner

    'The recording's words. Spoken over a saved recording until its editor
    'opens, or shown without a recording to play.
    Private Words As Label = Nothing

    'Whether the document is meant to show Play or Edit.
    Private Mode_ As DocumentMode = DocumentMode.Play
    'The editor. It opens beside the player only when the document is asked
    'to Edit, and a recording with no project holds no editor at all.
    Private Editor_ As AudioEditView = Nothing
    'The editing over this file: the copied project, the layers on screen,
    'and the history that writes any of it back.
    Private Session_ As AudioEditSession = Nothing
    Private WithEvents Saver As Timer = Nothing
    'The audio opening behind the editor. Silence and the player wait on it.
    Private Opening As Task = Task.CompletedTask
    'The recording's own project folder, when it lives in one: its words,
    'its set and its building. Empty when the sound file stands alone.
    Private Folder As String = ""
    'The script read from inside that folder, for the recording that is
    'only listened to, and kept to lead the editor when one opens.
    Private Instructions As AudioProject = Nothing
    'The project's instructions could not be read, so the recording is only
    'played.
    Private Unreadable As Boolean = False
    'Why the project opens read-only. Only ever words that belong on screen.
    Private NewerWhy As String = ""
    'Changes are saved this long after the last one.
    Private Const SaveAfterMilliseconds As Integer = 3000
    'A number that continues with each new listen.
    Private ListenTurn As Integer = 0
    'The build running behind the player. A new one may stop the old.
    Private Building As Threading.CancellationTokenSource = Nothing
    'The menu opened over a layer or the whole recording.
    Private Showing As ContextMenuStrip = Nothing

    ' --- Setting Up For This Program ---

    'The blank a new recording starts from: an empty project folder at
    '48 kHz in stereo.
    Public Overrides Function Blank() As NewFile
        Return New NewFile("Audio", ".flac.edit", Sub(Where) AudioFolder.MakeBlank(Where, 48000, 2), "", 0, "Audio")
    End Function

    ' --- Setting Up The Screen ---

    'Builds itself with a black screen beneath its words, so nothing shows
    'through it while there is nothing to say.
    Protected Overrides Function BuiltDisplay() As Control
        Dim Display = MyBase.BuiltDisplay
        Words = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.Gainsboro, .BackColor = Color.Black, .Font = New Drawing.Font("Segoe UI", 12), .Visible = False}
        Screen_.Controls.Add(Words)
        Return Display
    End Function

    'Give the words and place the box at the center of every part's screen.
    'A recording's words speak while it is heard; the editor draws its own.
    Protected Sub Say(Message As String)
        ' While Edit is shown, words are ignored, so they never cover the editor.
        If Words Is Nothing OrElse Mode_ = DocumentMode.Edit Then Exit Sub
        ' Nothing is treated as empty, and empty words hide the label.
        Words.Text = If(Message, "") : Words.Visible = Words.Text <> ""
        If Words.Visible Then Words.BringToFront()
    End Sub

    'The words now spoken over a recording, or nothing when it plays for
    'itself. Shown in the project's section of the properties sheet.
    Public ReadOnly Property Saying As String
        Get
            Return If(Words IsNot Nothing AndAlso Words.Visible, Words.Text, "")
        End Get
    End Property

    'Every recording can play, however broken or brief: the play verbs serve
    'as well as any. The editor only opens when the project's instructions
    'can be read, because Edit over anything less brings nothing.
    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            If Unreadable Then Return {DocumentMode.Play}
            Return {DocumentMode.Play, DocumentMode.Edit}
        End Get
    End Property

    'A recording the program could get started with opens where it is still
    'being refined: the editor when there is anything to refine, the player
    'otherwise. One beyond what the program undertakes, or one that would
    'not open, listens.
    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            Try
                If Unreadable Then Return DocumentMode.Play
                ' An open session is asked first, because its project is newer than the
                ' instructions read at load.
                If Session_ IsNot Nothing Then Return If(Session_.Project.HasSound, DocumentMode.Edit, DocumentMode.Play)
                If Folder <> "" AndAlso Instructions IsNot Nothing Then Return If(Instructions.HasSound, DocumentMode.Edit, DocumentMode.Play)
                ' A file of its own with no sound yet opens in Edit, so recording can begin. Any
                ' exception falls through to Play.
                If Folder = "" AndAlso Item IsNot Nothing AndAlso Not Item.IsShellItem AndAlso Not AudioFolder.HoldsSound(RecordingPath) Then Return DocumentMode.Edit
            Catch ex As Exception
            End Try
            Return DocumentMode.Play
        End Get
    End Property

    'Change the main display to show either edit or play view.
    Public Overrides Sub ApplyMode(Mode As DocumentMode)
        ' The mode is remembered before the screen check, so a mode asked for before the display
        ' is built still applies once it is shown.
        Dim Was = Mode_ : Mode_ = Mode
        If Screen_ Is Nothing Then Exit Sub
        Try
            If Mode = DocumentMode.Edit Then ShowEdit()
            ' Leaving the editor means listening again: the player on the
            ' screen may be heard rather than the editor's own copy.
            If Mode = DocumentMode.Play AndAlso Was = DocumentMode.Edit Then ShowListen()
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property Mode As DocumentMode
        Get
            Return Mode_
        End Get
    End Property

    'Edit tab gets its own keys over the box, so the program's own
    'shortcuts do not fire when trying to write.
    Public Overrides ReadOnly Property KeyMapKind As EditorKind
        Get
            ' Without an editor, no audio key map applies, even in Edit.
            If Mode_ <> DocumentMode.Edit OrElse Editor_ Is Nothing Then Return EditorKind.None
            Return EditorKind.Audio
        End Get
    End Property

    'Keys over the box while it is shown for editing. The whole editor
    'works over the words for itself.
    Public Overrides Function Keyed(Verb As KeyVerb) As Boolean
        Return Mode_ = DocumentMode.Edit AndAlso Editor_ IsNot Nothing AndAlso Editor_.Keyed(Verb)
    End Function

    'The sound file the document stands for, or nothing for a shell item.
    Private Function RecordingPath() As String
        If Item Is Nothing OrElse Item.IsShellItem Then Return ""
        Return ProjectFolders.FileFor(Item.FullName)
    End Function

    'The editor, once one has opened.
    Friend ReadOnly Property Editor As AudioEditView
        Get
            Return Editor_
        End Get
    End Property

    'The editing over this file, once it has begun.
    Public ReadOnly Property Session As AudioEditSession
        Get
            Return Session_
        End Get
    End Property

    'Done when the editor's audio has opened.
    Public ReadOnly Property EditReady As Task
        Get
            Return Opening
        End Get
    End Property

    Public Overrides ReadOnly Property HoldsFile As Boolean
        Get
            Return True
        End Get
    End Property

    'Opens the editor beside the player, over the recording's project, or
    'silence when there is none. A sound file standing alone is brought in:
    'hearing one and changing it must be one motion.
    Private Sub ShowEdit()
        If Item Is Nothing OrElse Item.IsShellItem Then Exit Sub
        ' Any player build under way is disowned before the editor takes the screen.
        CancelBuild()
        Screen_.Quiet()
        'The editor carries the words itself, so the recording's do not
        'speak over its waveform.
        If Words IsNot Nothing Then Words.Text = "" : Words.Visible = False
        If Editor_ Is Nothing Then
            ' The editor is made once, and its handlers are added once; later visits to Edit reuse
            ' it.
            Editor_ = New AudioEditView With {.Dock = DockStyle.Fill}
            AddHandler Editor_.Sounding, AddressOf EditSounding
            AddHandler Editor_.SelectionChanged, Sub() RaiseSelectionChanged()
            AddHandler Editor_.Reshaped, Sub() RaiseSelectionChanged()
            AddHandler Editor_.PublishAsked, AddressOf PublishAsked_
            AddHandler Editor_.LoudnessAsked, AddressOf LoudnessAsked_
            AddHandler Editor_.TagsAsked, AddressOf TagsAsked_
            AddHandler Editor_.MenuAsked, AddressOf ShowMenu
            Screen_.Controls.Add(Editor_)
        End If
        Editor_.Visible = True : Editor_.BringToFront()
        'Hearing the audio takes a moment. It is made while the editor stays
        'blank and silent, then leads it.
        Opening = OpenEditor()
    End Sub

    'Puts the editing over a project on file into its words. Plain is true
    'when the sound file stands alone and not yet adopted as a recording.
    Private Sub MakeSession(Opened As AudioProject, Where As String, Plain As Boolean, Newer As String)
        Session_ = New AudioEditSession(Opened, Where, Plain, Newer)
        AddHandler Session_.Changed, AddressOf SessionChanged
        AddHandler Session_.Converted, AddressOf SessionConverted
        ' One timer serves every session this document holds. A session made after a forget reuses
        ' it.
        If Saver Is Nothing Then Saver = New Timer With {.Interval = SaveAfterMilliseconds}
    End Sub

    'Remember that edits have been made: saved a little later, not at once.
    Private Sub SessionChanged()
        ' Stop then Start restarts the count, so the save comes 3000 ms after the last change. A
        ' burst of edits is saved once.
        If Saver IsNot Nothing Then Saver.Stop() : Saver.Start()
        ' The selection change is raised later, outside the session's Changed event.
        Later(Sub() RaiseSelectionChanged())
    End Sub

    Private Sub Saver_Tick(sender As Object, e As EventArgs) Handles Saver.Tick
        ' The timer stops before saving: a save that throws is swallowed and not retried every 3
        ' seconds. The next change starts the timer again.
        Saver.Stop()
        Try
            Me.SaveDocument()
        Catch
        End Try
    End Sub

    'A sound file standing alone was brought in or laid down: the editor now
    'rests on its project, and is the one that plays it.
    Private Sub SessionConverted(Worked As Boolean)
        If Not Worked Then Exit Sub
        ' The document now rests on the session's folder and project in place of the standalone
        ' file.
        Folder = Session_.Where : Instructions = Session_.Project
        Document_AudioProject.Forget(Folder)
    End Sub

    'Hearing the project takes over: nothing else is heard beside it.
    Private Sub EditSounding()
        ' The jukebox pausing is best effort, so a failure there does not stop the editor
        ' sounding.
        Try : Jukebox.Existing?.Pause() : Catch ex As Exception : End Try
        ' EditSilenced is handed over to be called when another part is heard.
        Sound.Began(Me, AddressOf EditSilenced)
    End Sub

    'Another part was heard: the editor yields with a fade.
    Private Sub EditSilenced()
        Try : Editor_?.StopPlaying() : Catch ex As Exception : End Try
    End Sub

    'Shows plainly, once the callback says to. Gives the effect of quickness
    Private Function PresentPlain(FullPath As String) As Task(Of Boolean)
        Dress(FullPath)
        Return PresentFile(FullPath)
    End Function

    'Whatever was building the listening stops working on it. A fresh turn
    'disowns the build that ends in silence as the new one takes the screen.
    Private Sub CancelBuild()
        ' Raising the turn is what disowns a build already awaited. Cancelling the token alone
        ' would not stop a build that has already returned from writing to the screen.
        ListenTurn += 1
        Try : Building?.Cancel() : Catch ex As Exception : End Try
    End Sub

    'Whether the player can read what the editor could open, so that one
    'beside it takes the project over instead of being told to build it
    'twice. Only a folder that is settled and open, whose document takes
    'the recording from disk alone: a folder the editor is writing leaves
    'its parts inside it.
    Private Function PlaysRecording() As Boolean
        Dim My_File = RecordingPath()
        ' The player takes the project over only when the sound file exists, holds sound, and its
        ' folder is not pending.
        Return My_File <> "" AndAlso Folder <> "" AndAlso IO.File.Exists(My_File) AndAlso AudioFolder.HoldsSound(My_File) AndAlso Not ProjectFolders.IsPending(Folder)
    End Function

    'Reads the recording either as its project -or a file that must find
    'one of its own-, adopting the project when one stands beside a file
    'that never gave it a home, laying the construction site aside.
    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing Then Return Task.FromResult(False)
        'A folder holds these sounds without being the player's kind, so it
        'may be played by its files, the editor's alone, or both at once
        If NewItem.IsShellItem Then Return MyBase.LoadDocument(NewItem)
        Dim My_Project = ProjectFolders.ProjectFor(NewItem.FullName)
        ' Only a project folder with instructions is opened as a project. Otherwise Folder is
        ' cleared and the file stands alone.
        If My_Project <> "" AndAlso AudioFolder.InstructionsOf(My_Project) <> "" Then Return LoadFolder(My_Project)
        Folder = ""
        ' A file with no sound yet still loads, showing words in place of a player.
        If Not AudioFolder.HoldsSound(NewItem.FullName) Then Say("Nothing recorded yet.") : Return Task.FromResult(True)
        Return MyBase.LoadDocument(NewItem)
    End Function

    'Checks whether recording has been changed or not.
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return Session_ IsNot Nothing AndAlso Session_.IsDirty
        End Get
    End Property

    'Saves the recording. The saving happens in the history; whatever could
    '_not_ save spoke its own regret already.
    Public Overrides Function SaveDocument() As Boolean
        ' With no session there is nothing unsaved, so saving succeeds.
        If Session_ Is Nothing Then Return True
        ' An empty answer from Save means it worked; any words count as failure.
        Return Session_.Save = ""
    End Function

    'Leaving the editor asks what became of the changes first, so a save
    'that has sat too short does not throw any away unseen. Reading only
    'carries a promise no button was asked to confirm.
    Public Overrides Function AllowMode(Mode As DocumentMode) As Boolean
        ' Only leaving Edit asks; staying in Edit or moving between other modes passes.
        Return Mode_ <> DocumentMode.Edit OrElse Mode = DocumentMode.Edit OrElse MayLeave()
    End Function

    'A recording adopted in place is named for you, and the changes you
    'made to it would vanish with the folder. The three answers are to
    'Accept, to start again from what the sound file always was, or to
    'stay here.
    Public Overrides Function MayLeave() As Boolean
        Dim Line = RecordingPath()
        ' The prompt is only needed for an undecided session on a real file whose folder
        ' SaveAsking.Binless reports. Every other case leaves at once.
        If Session_ Is Nothing OrElse Not Session_.Undecided OrElse Item Is Nothing OrElse Item.IsShellItem OrElse Not SaveAsking.Binless(Session_.Where) Then Return True
        Select Case SaveAsking.Ask(Me, Display, IO.Path.GetFileName(Line), False)
            Case DialogResult.Yes
                Session_.Keep() : Return True
            Case DialogResult.No
                'The discard waits no save of its own: nothing of the copy
                'is to survive
                Saver?.Stop()
                Session_.GoBack()
                Me.SaveDocument()
                Return True
            Case DialogResult.Cancel
                Return False
        End Select
        Return True
    End Function

    ' --- Verb Handling ---

    'Why the editor could not undertake The verb, when it could not.
    Friend Function WhyNotVerb(Verb As String, Layer As Integer) As String
        If Editor_ IsNot Nothing Then Return Editor_.WhyNot(Verb, Layer)
        Return "The Edit tab is not open."
    End Function

    'Undertakes the verb on its own; a layer answer speaks inside the editor.
    Friend Sub PerformVerb(Verb As String, Layer As Integer, Amount As Double)
        Editor_?.Perform(Verb, Layer, Amount)
    End Sub

    'The selection's words for a clipboard verb, or nothing when no words are.
    Friend Function ChosenWords() As String
        Return If(Editor_ Is Nothing, "", Editor_.ChosenWords)
    End Function

    'The layer the selection is on, or the first chosen one when the
    'selection spans several, so a layer-level verb has a place to act.
    Friend Function FirstChosen() As Integer
        If Editor_ Is Nothing Then Return 0
        Dim Layers = Editor_.ChosenLayers
        ' With no layer chosen, layer 0 is used.
        Return If(Layers.Count = 0, 0, Layers(0))
    End Function

    'One layer's name, for the menu and the properties sheet; "Layer"
    'itself when the project or the layer is not there.
    Friend Function LayerNamed(Layer As Integer) As String
        ' An index out of range, or no session, gives "Layer" instead of throwing.
        Return If(Session_ Is Nothing OrElse Layer < 0 OrElse Layer >= Session_.Project.Layers.Count, "Layer", Session_.Project.Layers(Layer).Name)
    End Function

    'Whether the layer carries What: "exclude" names it left out of the
    'build, anything else whether it is included. False when either the
    'project or the layer is not there.
    Friend Function LayerIs(Layer As Integer, What As String) As Boolean
        If Session_ Is Nothing OrElse Layer < 0 OrElse Layer >= Session_.Project.Layers.Count Then Return False
        ' Only the exact lowercase "exclude" reads Excluded; any other value reads Included.
        If What = "exclude" Then Return Session_.Project.Layers(Layer).Excluded
        Return Session_.Project.Layers(Layer).Included
    End Function

    Friend Function ThingOn(Layer As Integer, InSelection As Boolean) As Thing_Base
        Return If(InSelection, New Thing_AudioSelection(Me), New Thing_AudioLayer(Me, Layer))
    End Function

    'The menu for the selection or a layer; The box's menu alone is swapped
    'for these inside the chain menu's Edit leaf.
    Public Function MenuAt(Layer As Integer, InSelection As Boolean) As ContextMenuStrip
        ' When no editor is open, the menu is owned by Onscreen instead.
        Return ChainMenu.Built(ThingOn(Layer, InSelection), If(Editor_, Onscreen), Nothing)
    End Function

    'Takes a right click on the layer, or the view itself, shows the
    'recording's menu over the place clicked.
    Private Sub ShowMenu(Layer As Integer, InSelection As Boolean, Owner As Control, At As Point)
        Try
            ' The earlier menu is disposed before a new one is built, so only one is held at a
            ' time.
            Showing?.Dispose()
            Showing = ChainMenu.Built(ThingOn(Layer, InSelection), Owner, Nothing)
            ' An empty menu is not shown.
            If (Showing.Items).Count > 0 Then Showing.Show(Owner, At)
        Catch
        End Try
    End Sub

    'Opens the tags dialogue for the project's script.
    Private Sub TagsAsked_()
        Try
            If Session_ Is Nothing OrElse Editor_ Is Nothing Then Exit Sub
            TagsDialog.Edit(Editor_.FindForm, TagSource_())
        Catch
        End Try
    End Sub

    'The tags of the project being edited. Until the script carries its
    'own, it still holds whatever the file it is built from carries; when
    'the user accepts tags, the script keeps those and no more.
    Friend Function TagSource_() As TagSource
        Dim Mine = Session_
        ' The session is captured once, so the dialogue's reads and writes stay on the session
        ' that was open when it opened, even if Session_ is replaced later.
        Return New ScriptTagSource(IO.Path.GetFileName(Mine.Key), ScriptTagSource.ForRecordings, Nothing, Function() Document_Audio_Recording.CurrentTags(Mine), Function(Fields) Document_Audio_Recording.PutTags(Mine, Fields))
    End Function

    'The tags of the file the project is built from -what the build would
    'carry with nothing of the script read over it- in the order found
    'when they were written.
    Private Shared Function OriginalTags(Mine As AudioEditSession) As List(Of KeyValuePair(Of String, String))
        Dim Made As New List(Of KeyValuePair(Of String, String))
        Try
            ' For a plain session, Where is the sound file itself. For a project, the original is
            ' looked up through its folder.
            Dim Original = If(Mine.IsPlain, Mine.Where, AudioFolder.OriginalOf(Mine.Where))
            If Original = "" OrElse Not IO.File.Exists(Original) Then Return Made
            For Each Field In TagFields.Read(Original)
                ' Gain fields and empty values are left out, so a gain measured earlier is not
                ' carried into a new measurement.
                If Not TagClipboard.IsGain(Field.Key) AndAlso Field.Value <> "" Then Made.Add(Field)
            Next
        Catch
        End Try
        Return Made
    End Function

    'The tags as the build will carry them.
    Private Shared Function CurrentTags(Mine As AudioEditSession) As Dictionary(Of String, String)
        Dim Made As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Fields As IEnumerable(Of KeyValuePair(Of String, String)) = OriginalTags(Mine)
        ' Once the script holds any tags, the file's tags are not merged in: the script's tags
        ' replace them entirely.
        If Mine.Project.Script.Tags.Count > 0 Then Fields = Mine.Project.Script.Tags
        For Each Field In Fields : Made(Field.Key) = Field.Value : Next
        Return Made
    End Function

    'Sets the project's tags. A project writing its first script's tags
    'begins where the file beside it left off. False when the script wrote
    'nothing.
    Private Shared Function PutTags(Mine As AudioEditSession, Fields As IEnumerable(Of KeyValuePair(Of String, String))) As Boolean
        Dim Next_ As New List(Of KeyValuePair(Of String, String))
        ' When the script has no tags yet, the file's own tags go first and the new fields after
        ' them. When CurrentTags reads the list back, a later field with the same key wins,
        ' compared case-insensitively, so a new field overrides the file's.
        If Mine.Project.Script.Tags.Count = 0 Then Next_.AddRange(OriginalTags(Mine))
        Next_.AddRange(Fields)
        Return Mine.Take(AudioStep.Tagging(Next_)) = ""
    End Function

    'The loudness the recording is to be normalized toward, asked of the
    'person. Through a field certain things speak into, standing for a test.
    Friend Shared Property TargetAsked As Func(Of IWin32Window, Double, Double?) = AddressOf AskTarget

    Private Shared Function AskTarget(Owner As IWin32Window, Starting As Double) As Double?
        ' The starting value and the parse both use the invariant culture, so a decimal is written
        ' with a dot whatever the user's settings. For example, -16.5 shows as "-16.5" and -18 as
        ' "-18". A trailing "LUFS" typed by the user is removed before parsing.
        Dim Typed = InputBox("The loudness to aim for, in LUFS." & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) & "-18 is ReplayGain's own, which music players level to. Podcasts use about -16, streaming services -14, broadcast -23.", "Normalize Loudness", Starting.ToString("0.##", Globalization.CultureInfo.InvariantCulture)).Replace("LUFS", "").Trim
        Dim My_Target As Double
        If Not Double.TryParse(Typed, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, My_Target) Then Return Nothing
        ' A typed value without its minus sign is taken as meant negative: "18" becomes -18.
        If My_Target > 0 Then My_Target = -My_Target 'LUFS are negative numbers
        ' Only -40 to -5 LUFS inclusive is accepted. Anything outside it, an empty entry or a
        ' cancelled box all return Nothing, and nothing is normalized.
        If My_Target > -5 OrElse My_Target < -40 Then Return Nothing
        Return My_Target
    End Function

    'What an accept of this recording does to the project, for the prompt
    'that asks first.
    Private Shared Function AcceptWords() As String
        Return "makes the final recording at full quality from what you have done and puts it where the recording is. It then asks whether the project is kept, so you can go on editing it later, or deleted."
    End Function

    'What a forget of this recording amounts to, named for the outcome.
    '[Alone] is whether the recording is a file found without a project of
    'its own, so a discarded file is spoken of as the small thing it is.
    Private Shared Function ForgottenWords(Outcome As Publishing.ForgetOutcome, Alone As Boolean) As String
        Select Case Outcome
            Case Publishing.ForgetOutcome.ProjectDiscarded
                Return If(Alone, "The recording was discarded.", "Every change was forgotten.")
            Case Publishing.ForgetOutcome.WentBack
                Return "Every change since you last accepted was forgotten."
            Case Else
                Return ""
        End Select
    End Function

    'What a forget of this recording's changes means for the room on the
    'screen: the copy under them wakes with whatever the world holds now.
    Private Sub Forgotten(Outcome As Publishing.ForgetOutcome)
        Try
            Saver?.Stop()
            CancelBuild()
            If Session_ IsNot Nothing Then
                RemoveHandler Session_.Changed, AddressOf SessionChanged
                RemoveHandler Session_.Converted, AddressOf SessionConverted
                Session_.Dispose() : Session_ = Nothing
            End If
            ' The folder is kept aside before Folder is cleared, because a project kept after the
            ' forget is read back from it.
            Dim WasFolder = Folder
            Folder = "" : Instructions = Nothing : NewerWhy = ""
            'A project kept after the changes comes back as it last stood;
            'a discarded one never reaches this, for the document goes with it
            If Outcome = Publishing.ForgetOutcome.WentBack AndAlso IO.Directory.Exists(WasFolder) Then
                Dim Reading = AudioProjectFile.Read(AudioFolder.InstructionsOf(WasFolder))
                If Reading.Project IsNot Nothing Then
                    Folder = WasFolder : Instructions = Reading.Project
                    NewerWhy = If(Reading.IsReadOnly, Reading.Why, "")
                    MakeSession(Instructions, Folder, False, NewerWhy)
                End If
            End If
            ' Without a live editor, the state is reset and nothing more is shown.
            If Editor_ Is Nothing OrElse Editor_.IsDisposed Then Exit Sub
            If Session_ IsNot Nothing Then
                Editor_.Attach(Session_)
            ElseIf IO.File.Exists(RecordingPath()) Then
                'A recording adopted in place never had that file taken from
                'it: the editing may begin again at once, over the sound file
                'itself
                Opening = OpenEditor()
            End If
            RaiseSelectionChanged()
        Catch
        End Try
    End Sub

    'A result's words to the editor that shows how the work went. No words
    'clear the line.
    Private Sub PublishTells(Message As String)
        Try
            If Editor_ IsNot Nothing AndAlso Not Editor_.IsDisposed Then Editor_.Note = Message
        Catch
        End Try
    End Sub

    'Add verbs that are unique to this document.
    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        HistoryMenu.Add_To(Declared, Function(S As Menu_Selection) As IHistoryOwner
                                         ' History is offered only for a single selected item that
                                         ' is this document's file, compared case-insensitively.
                                         If Session_ Is Nothing OrElse Not S.Single_ OrElse Item Is Nothing OrElse Not String.Equals(S.First, Item.FullName, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                                         Return Me
                                     End Function)
        Dim FolderOf As Func(Of Menu_Selection, String) = Function(S As Menu_Selection)
                                                              Return S.Known("audio project", Function()
                                                                                                  Dim Found = If(S.Single_, ProjectFolders.ProjectFor(S.First), "")
                                                                                                  ' Only a folder that Document_AudioProject claims
                                                                                                  ' counts as an audio project; otherwise the verbs
                                                                                                  ' stay hidden.
                                                                                                  If Not Document_AudioProject.ClaimsFolder(Found) Then Return ""
                                                                                                  Return Found
                                                                                              End Function)
                                                          End Function
        ' Here is true only when the selected project is the one this document is editing. Accept
        ' then goes through the session; any other folder goes through AcceptFolder.
        Dim Here As Func(Of Menu_Selection, Boolean) = Function(S As Menu_Selection) Session_ IsNot Nothing AndAlso Folder <> "" AndAlso String.Equals(FolderOf(S), Folder, StringComparison.OrdinalIgnoreCase)
        Dim AudioProject As Func(Of Menu_Selection, Boolean) = Function(S As Menu_Selection) FolderOf(S) <> ""
        Declared.Document_Commands.Add_With("Accept Changes?", Sub(S)
                                                                   If Here(S) Then
                                                                       AcceptOrForget()
                                                                   Else
                                                                       AcceptFolder(FolderOf(S), S.Owner)
                                                                   End If
                                                               End Sub, AudioProject).Refresh = _
            Sub(S, Made)
                Dim Because = AudioPublish.WhyNot(FolderOf(S))
                ' The verb is disabled while the folder is being accepted, so a second accept
                ' cannot start over it.
                Made.Enabled = Not AudioPublish.IsPublishing(FolderOf(S))
                Made.Tip = If(Because <> "", Because & " Changes can still be forgotten.", "Make the final recording at full quality and put it where the recording is, or forget the changes. It asks first.")
            End Sub
        ' The open project is passed only when the selection is this session's folder, so edits
        ' not yet saved are included. Any other folder is read from disk.
        Declared.Document_Commands.Add_With("Copy ffmpeg Command", Sub(S) CopyCommand(FolderOf(S), If(Here(S), Session_.Project, Nothing), S.Owner), AudioProject).Tip = "Put on the clipboard the ffmpeg command that makes this recording from its script, to run by hand or to give to another tool. Nothing is cut: it reads the project's files where the script says."

    End Sub

    'Copies the command ffmpeg runs to make the project's recording from
    'its script, mixed from the files where the script says, so it runs as
    'is. [Open] is the project being edited here, or Nothing when [Root] is
    'no recording's open project, which is read instead.
    Private Shared Async Sub CopyCommand(Root As String, Open As AudioProject, Owner As Control)
        Dim WhoAsked = If(Owner Is Nothing, Nothing, Owner.FindForm)
        Try
            ' The project is read from disk only when no open project was given.
            Dim My_Project = If(Open, AudioProjectFile.Read(AudioFolder.InstructionsOf(Root)).Project)
            If My_Project Is Nothing Then MessageBox.Show(WhoAsked, "The project's instructions could not be read.", "ffmpeg Command", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
            Dim Taken As String = IO.Path.GetFileNameWithoutExtension(ProjectFolders.FileNameOf(Root))
            ' The output is named after the recording inside Root. For example, a name of
            ' "Talk.flac" gives "Talk (export).flac".
            Dim Plan = Await FilmRender.PlanSoundAsync(My_Project.Script, Root, IO.Path.Combine(Root, Taken & " (export).flac"), Threading.CancellationToken.None)
            If Plan.Why <> "" Then MessageBox.Show(WhoAsked, Plan.Why, "ffmpeg Command", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
            Clipboard.SetText(Plan.Command)
            MessageBox.Show(WhoAsked, "The ffmpeg command that makes this recording is on the clipboard.", "ffmpeg Command", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch
        End Try
    End Sub

    ' --- The properties sheet ---

    'Its own section, asked for through the leads when an editor shows its
    'recording; a player of the project's parts shows its real files for itself.
    Public Overrides Function OwnSubject() As PropertySheet
        If Session_ Is Nothing OrElse Item Is Nothing OrElse Mode_ <> DocumentMode.Edit Then Return Nothing
        Dim Mine As AudioEditSession = Session_
        Dim P = Mine.Project
        Dim Section As New PropertySheet With {.Title = IO.Path.GetFileNameWithoutExtension(RecordingPath()), .Subtitle = "Audio", .FileFactsFollow = True}
        Dim IO_ = Section.GroupNamed("Recording") : IO_.StartsOpen = True
        Dim My_Inputs = AudioInput.All(True)
        Dim Chosen = AudioInput.Preferred(My_Inputs)
        If My_Inputs.Count = 0 Then
            IO_.Add("Input", "none found")
        Else
            IO_.AddChoice("Input", If(Chosen Is Nothing, "", Chosen.Name), My_Inputs.Select(Function(I) I.Name), Function(Typed)
                                                                                                                     Dim Found = My_Inputs.FirstOrDefault(Function(I) String.Equals(I.Name, Typed, StringComparison.OrdinalIgnoreCase))
                                                                                                                     ' Typed names are matched case-insensitively. An
                                                                                                                     ' unknown name leaves the chosen input as it was.
                                                                                                                     If Found Is Nothing Then Return "That is not one of the inputs."
                                                                                                                     AudioInput.Chosen = Found.Id
                                                                                                                     ' The refresh is left for later, so the editor is
                                                                                                                     ' not redrawn from inside the sheet's own callback.
                                                                                                                     Later(Sub() Editor_?.Refresh())
                                                                                                                     Return ""
                                                                                                                 End Function, False)
        End If
        ' The rate is at least 1, so a rate of 0 cannot divide the length by zero. At 48000, a
        ' length of 96000 shows as 2 seconds.
        Dim Rate = Math.Max(1, P.Rate)
        IO_.Add("Length", WaveformView.Stamp(P.Length / Rate, 0.001))
        ' 44100 shows as "44.1 kHz" and 48000 as "48 kHz". The separator follows the current
        ' culture.
        IO_.Add("Sample rate", (P.Rate / 1000).ToString("0.###") & " kHz")
        ' Any count other than 1 is shown as Stereo.
        IO_.Add("Channels", If(P.Channels = 1, "Mono", "Stereo"))
        Section.Lead("Recording")
        Return Section
    End Function

    ' --- History ---

    Private ReadOnly Property History_() As IHistory Implements IHistoryOwner.History
        Get
            Return If(Session_ Is Nothing, Nothing, Session_.History)
        End Get
    End Property

    Private ReadOnly Property Holder_() As Thing_Base Implements IHistoryOwner.Holder
        Get
            Return Me
        End Get
    End Property

    Private ReadOnly Property Subject_() As String Implements IHistoryOwner.Subject
        Get
            Return "Recording"
        End Get
    End Property

    'Offers Save Now for the recording.
    Private ReadOnly Property OffersWrite_() As Boolean Implements IHistoryOwner.OffersWrite
        Get
            Return True
        End Get
    End Property

    Private Sub WritePending_() Implements IHistoryOwner.WriteNow
        SaveDocument()
    End Sub

    Public Function Undo() As Boolean Implements IHistoryOwner.Undo
        Return Session_ IsNot Nothing AndAlso Session_.Undo
    End Function

    Public Function Redo() As Boolean Implements IHistoryOwner.Redo
        Return Session_ IsNot Nothing AndAlso Session_.Redo
    End Function

    'Steps through the history to its state at ToCount, for the history
    'panel.
    Friend Sub Rewind(ToCount As Integer)
        Session_?.Rewind(ToCount)
    End Sub

    Private Sub Rewind_(ToCount As Integer) Implements IHistoryOwner.Rewind
        Rewind(ToCount)
    End Sub

    'Leaves out one step of the live history, for the panel's right click.
    Friend Sub TakeOut(Index As Integer)
        Session_?.TakeOut(Index)
    End Sub

    Private Sub TakeOut_(Index As Integer) Implements IHistoryOwner.TakeOut
        TakeOut(Index)
    End Sub

    ' --- Ending The Program ---

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                CancelBuild()
                'A live recording is stopped and kept. At closedown no answer
                'could be heard.
                If Editor_ IsNot Nothing AndAlso Editor_.IsRecording Then Editor_.FinishRecording()
                Saver?.Stop()
                ' At closedown the session is saved without asking, because no dialogue could be
                ' answered then.
                If Session_ IsNot Nothing Then Session_.Save() : Session_.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Opens and plays the audio"

    'Opens the audio for editing and puts the editor over it: the project
    'folder's when there is one, or a project made over a sound file that
    'stands alone.
    Private Async Function OpenEditor() As Task
        Try
            If Session_ Is Nothing Then
                If Folder <> "" Then
                    'A project being assembled: the copy goes on it while the
                    'parts are listened over and kept
                    If Instructions Is Nothing Then Exit Function
                    MakeSession(Instructions, Folder, False, NewerWhy)
                Else
                    'Someone's sound file, standing alone on the computer's
                    'file system.
                    Dim My_File = RecordingPath()
                    Editor_.Note = "Looking at the recording..."
                    Dim Attempt = Await Task.Run(Function()
                                                     Dim Why = ""
                                                     Dim My_Project = AudioFolder.Describe(My_File, Why)
                                                     Return (My_Project, Why)
                                                 End Function)
                    ' The description ran on another thread. The document or the editor may have
                    ' closed before it returned.
                    If Me.IsDisposed OrElse Editor_ Is Nothing OrElse Editor_.IsDisposed Then Exit Function
                    'The copy of a sound file opens in place too: the edits
                    'make a project over it, and the project's first acceptance
                    'renders the recording and finishes the work
                    If Attempt.Item1 Is Nothing Then Editor_.Note = Attempt.Item2 : Exit Function
                    ' Checked again after the await: another opening may have made a session
                    ' meanwhile, and a second one would leave the first with its handlers still
                    ' attached.
                    If Session_ Is Nothing Then MakeSession(Attempt.Item1, My_File, True, "")
                End If
            End If
            If Editor_ Is Nothing OrElse Editor_.IsDisposed OrElse Session_ Is Nothing Then Exit Function
            ' A session is attached only when the editor is not already showing it, so opening
            ' again does not reset an editor already on this session.
            If Not ReferenceEquals(Editor_.Session, Session_) Then Editor_.Attach(Session_)
            Editor_.Note = NewerWhy
            RaiseSelectionChanged()
        Catch
        End Try
    End Function

    'Leaves the editor for the player: a live recording is finished, the
    'changes are saved, and the recording is heard again as it now stands.
    Private Async Sub ShowListen()
        Try
            If Editor_ IsNot Nothing AndAlso Editor_.IsRecording Then Editor_.FinishRecording()
            ' A live recording is finished and playback stopped before the save below, so the save
            ' follows the editor's last state.
            Editor_?.StopPlaying() : If Editor_ IsNot Nothing Then Editor_.Visible = False
            If Session_ IsNot Nothing Then Saver?.Stop() : Me.SaveDocument()
            Await Relisten()
        Catch
        End Try
    End Sub

    ' --- The sound on the screen ---

    'The sound that the user listens to over the recording's words: the
    'build of the project, or the plain audio of a file standing alone.
    Private Async Function Relisten() As Task
        Dim My_File = RecordingPath()
        If Item Is Nothing OrElse Item.IsShellItem Then Exit Function
        ' After a conversion, the session's folder and project become the ones listened to.
        If Session_ IsNot Nothing AndAlso Not Session_.IsPlain Then Folder = Session_.Where : Instructions = Session_.Project
        If Folder = "" Then
            If AudioFolder.HoldsSound(My_File) Then Say("") : Await PresentPlain(My_File) Else Say("Nothing recorded yet.")
            Exit Function
        End If
        If Instructions Is Nothing Then Exit Function
        Await Listening()
    End Function

    ' --- The sound made from the project ---

    'Builds the recording from the project and puts it into words: the
    'sound made from the parts is how the recording stands until the
    'recording is accepted. True when the built sound stands in words, and
    'true as well -spoken too- when there is no sound yet.
    Private Async Function Listening() As Task(Of Boolean)
        ' In Edit the editor plays its own copy, so no build is started for the player.
        If Mode_ = DocumentMode.Edit Then Return True
        'A file listening plainly already sits in words. Its build was given
        'when the project was brought in, and is listened to the same way.
        If PlaysRecording() Then Say("") : Return Await PresentPlain(RecordingPath())
        'Listening works over nothing older than what the editor reads
        Dim My_Project = If(Session_ IsNot Nothing, Session_.Project, Instructions)
        If My_Project Is Nothing OrElse Not My_Project.HasSound Then Say("Nothing recorded yet.") : Return True
        Dim BuildPath = IO.Path.Combine(Folder, "Build.flac")
        ' A build that is current for this project is played as it is, without rebuilding.
        If AudioBuild.IsCurrent(Folder, My_Project) Then Say("") : Dress(BuildPath) : Return Await PresentFile(BuildPath)
        CancelBuild()
        ' The turn is read after CancelBuild has raised it, so this build owns the current turn.
        ' Any later CancelBuild, from ShowEdit or another listen, makes the check after the await
        ' fail.
        Dim My_Turn = ListenTurn
        Dim Hush As New Threading.CancellationTokenSource
        Building = Hush
        Say("Getting it ready to play...")
        ' The folder is copied before the await: the lambda and the build keep the folder they
        ' started with even if Folder is changed or cleared meanwhile.
        Dim Taken = Folder
        Dim Made As String = Await AudioBuild.MakeAsync(My_Project, Function(One) ProjectFolders.SourcePath(Taken, One.Name), Taken, Hush.Token)
        ' A newer turn, a switch to Edit or a closed document all mean the screen has moved on
        ' since this build began. The finished build is then dropped here without saying anything,
        ' so it cannot cover the editor or a later listen.
        If IsDisposed OrElse My_Turn <> ListenTurn OrElse Mode_ = DocumentMode.Edit Then Return True
        ' Words from the build mean it failed; they are shown instead of playing.
        If Made <> "" Then Say(Made) : Return True
        Say("") : Dress(BuildPath) : Return Await PresentFile(BuildPath)
    End Function

    'Opens the recording's project folder: reads its instructions, opens
    'the editing over them and listens. A project that cannot be read is
    'only played, with the reason in its words.
    Private Async Function LoadFolder(Project As String) As Task(Of Boolean)
        Folder = Project
        ' Folder is set even when the directory is missing, and the load then reports failure.
        If Not IO.Directory.Exists(Folder) Then Return False
        Dim Taken = Folder
        Dim Reading = Await Task.Run(Function() AudioProjectFile.Read(AudioFolder.InstructionsOf(Taken)))
        ' An unreadable project still opens: it is limited to Play, and the reason is shown.
        If Reading.Project Is Nothing Then Unreadable = True : Say(Reading.Why) : Return True
        Instructions = Reading.Project
        NewerWhy = If(Reading.IsReadOnly, Reading.Why, "")
        ' The session is made here so that the editor, when opened, can attach without reading the
        ' project again.
        If Session_ Is Nothing Then MakeSession(Instructions, Folder, False, NewerWhy)
        Return Await Listening()
    End Function

    ' --- Loudness ---

    'The editor asks for the recording's loudness to be normalized.
    Private Async Sub LoudnessAsked_()
        Try
            Await NormalizeLoudness()
        Catch
        End Try
    End Sub

    'Asks for a loudness to aim for, then ties the recording to it: a sound
    'file standing alone is normalized in its own tags, a project in the
    'tags of its script. The editor is silenced and shows it is measuring
    'meanwhile.
    Friend Async Function NormalizeLoudness() As Task
        If Session_ Is Nothing OrElse Editor_ Is Nothing Then Exit Function
        If Not Loudness.Ready Then PublishTells("Needs " & AudioConvert.Missing) : Exit Function
        Dim Mine = Editor_
        Dim My_Target = Loudness.TargetOf(CurrentTags(Session_))
        ' NaN means the tags name no target yet, so -18 is offered as the starting value.
        If Double.IsNaN(My_Target) Then My_Target = -18 'A new recording goes to ReplayGain's own
        Dim Target = TargetAsked.Invoke(Mine.FindForm, My_Target)
        If Not Target.HasValue Then Exit Function
        ' Both values are read before any await. A conversion during the measuring cannot send the
        ' result to a different file or switch the path taken.
        Dim My_Project = Session_.Where, InFile = Session_.IsPlain 'The same project can change across awaits
        ' The editor is held in Mine so the Finally clears Measuring on the same editor it set,
        ' even when the measuring throws.
        Mine.StopPlaying() : Mine.Measuring = True
        Try
            Dim Answer As String
            If InFile Then
                PublishTells("Measuring the loudness...")
                Dim Outcome = Await Loudness.NormalizeAsync({My_Project}, False, False, Threading.CancellationToken.None, Nothing, Target.Value)
                ' Success needs at least one track written and no failures; a null outcome counts
                ' as failure.
                Answer = If(Outcome IsNot Nothing AndAlso Outcome.Failed.Count = 0 AndAlso Outcome.Tracks > 0, "Loudness normalized: the tags now say how far to bring it to " & Target.Value.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " LUFS.", "The loudness could not be written to the recording's tags.")
            Else
                Answer = Await NormalizeProject(Target.Value)
            End If
            If IsDisposed Then Exit Function
            PublishTells(Answer)
        Finally
            ' The editor may have closed during the await, so it is checked before being touched.
            If Not Mine.IsDisposed Then Mine.Measuring = False
        End Try
    End Function

    'Measures the project's build, making it first when it is not current,
    'then holds its loudness to the target in the tags of the project's
    'script. Returns what the project's editor puts on the screen: what
    'became of it, "" when the session changed meanwhile.
    Private Async Function NormalizeProject(Target As Double) As Task(Of String)
        Dim My_Session = Session_
        If My_Session Is Nothing OrElse Folder = "" Then Return "The recording has no project to hear yet."
        Dim Taken As String = Folder, BuildPath = IO.Path.Combine(Taken, "Build.flac")
        If Not AudioBuild.IsCurrent(Taken, My_Session.Project) Then
            PublishTells("Getting the sound ready...")
            Dim Made As String = Await AudioBuild.MakeAsync(My_Session.Project, Function(One) ProjectFolders.SourcePath(Taken, One.Name), Taken, Threading.CancellationToken.None)
            If Made <> "" Then Return Made
        End If
        PublishTells("Measuring the loudness...")
        Dim Fields = Await Loudness.TagsForAsync(BuildPath, Target, Threading.CancellationToken.None)
        If Fields Is Nothing Then Return "The loudness could not be heard: there is nothing in the recording but silence, or it could not be read."
        ' The measuring took a while. If the document closed or the session was replaced in that
        ' time, the tags would go to a session no longer shown. An empty answer then clears the
        ' editor's line instead.
        If IsDisposed OrElse Session_ IsNot My_Session Then Return ""
        If Not PutTags(My_Session, Fields) Then Return "The loudness could not be written to the project's tags."
        Dim Amount = ""
        For Each Field In Fields
            ' The last track gain field found gives the amount; without one, the amount is left
            ' empty in the message.
            If String.Equals(Field.Key, "REPLAYGAIN_TRACK_GAIN", StringComparison.OrdinalIgnoreCase) Then Amount = Field.Value
        Next
        Return "Loudness normalized: the tags say " & Amount & ", to bring it to " & Target.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " LUFS. The sound itself is not changed; it is heard again when the changes are accepted."
    End Function

    ' --- Forgetting and saving ---

    'The editor's Accept button: asks whether the changes are accepted or
    'forgotten.
    Private Async Sub PublishAsked_()
        Try
            Await AcceptOrForget()
        Catch
        End Try
    End Sub

    'Asks whether the project's changes are accepted into the recording or
    'forgotten, and does as answered.
    Friend Async Function AcceptOrForget() As Task
        ' A plain sound file has no project to accept or forget until it has been brought into
        ' one.
        If Session_ Is Nothing OrElse Folder = "" OrElse Session_.IsPlain Then Exit Function
        Dim TheEditor = Editor_
        Dim WhoAsked As IWin32Window = If(TheEditor Is Nothing, Nothing, TheEditor.FindForm)
        Dim Because = AudioPublish.WhyNot(Folder)
        ' WhyNot's own reason takes precedence; the empty-sound reason is used only when WhyNot
        ' gave none.
        If Because = "" AndAlso Not Session_.Project.HasSound Then Because = "There is no sound yet to accept."
        Select Case Publishing.Decide.Invoke(WhoAsked, Publishing.ChoiceForProject(Folder, "recording", AcceptWords(), Because))
            Case Publishing.Decision.Accept : Await PublishThis()
            Case Publishing.Decision.Forget : Await ForgetThis()
        End Select
    End Function

    'Makes the recording official from the project. The waiting changes
    'are saved first, so the final recording carries them all.
    Friend Async Function PublishThis() As Task
        If Session_ Is Nothing OrElse Folder = "" OrElse Session_.IsPlain Then Exit Function
        Dim TheEditor = Editor_
        Saver?.Stop()
        ' Publishing goes ahead only after a save that worked and left nothing dirty; otherwise
        ' the final recording would miss changes.
        If Not Me.SaveDocument OrElse Session_.IsDirty Then PublishTells("The recording could not be saved, so its changes were not accepted.") : Exit Function
        Dim WhoAsked As IWin32Window = If(TheEditor Is Nothing, Nothing, TheEditor.FindForm)
        Try
            If TheEditor IsNot Nothing Then TheEditor.StopPlaying()
            Screen_?.Quiet()
        Catch
        End Try
        If TheEditor IsNot Nothing Then TheEditor.Publishing = True
        Dim Result As AudioPublish.Result = Nothing
        Try
            Result = Await AudioPublish.RunAsync(WhoAsked, Folder, Sub(Message)
                                                                       ' Keep is called each time a message comes back from
                                                                       ' the publish, before that message is shown.
                                                                       Session_?.Keep()
                                                                       PublishTells(Message)
                                                                   End Sub)
        Finally
            If TheEditor IsNot Nothing AndAlso Not TheEditor.IsDisposed Then TheEditor.Publishing = False
        End Try
        If Result.Why <> "" Then
            Try
                Publishing.Warn.Invoke(WhoAsked, Result.Why)
            Catch
            End Try
        End If
        ' The document may have closed during the publish; then the outcome is only warned about,
        ' not written to the editor.
        If Not IsDisposed Then
            If Result.Why <> "" Then
                PublishTells(Result.Why)
            ElseIf Result.Published Then
                PublishTells("Accepted." & If(Result.Note <> "", " " & Result.Note, ""))
            Else
                PublishTells("")
            End If
        End If
    End Function

    'Forgets the project's changes, or the project itself, as the person
    'chooses in the prompt that follows.
    Friend Async Function ForgetThis() As Task
        If Session_ Is Nothing OrElse Folder = "" OrElse Session_.IsPlain Then Exit Function
        ' A forget is refused while the same folder is being accepted.
        If AudioPublish.IsPublishing(Folder) Then PublishTells("Its changes are being accepted now.") : Exit Function
        Dim TheEditor = Editor_
        Dim WhoAsked As IWin32Window = If(TheEditor Is Nothing, Nothing, TheEditor.FindForm)
        Dim WasFolder = Folder
        ' Alone is decided before the forget runs, while the file is still in the state it was in
        ' when asked.
        Dim Alone = Not IO.File.Exists(ProjectFolders.FileOf(WasFolder)) 'Found without a project of its own
        Try
            If TheEditor IsNot Nothing Then TheEditor.StopPlaying()
            Screen_?.Quiet()
        Catch
        End Try
        If TheEditor IsNot Nothing Then TheEditor.Publishing = True
        Dim Done As (String, Boolean, String, Publishing.ForgetOutcome) = ("", False, "", Publishing.ForgetOutcome.NothingDone)
        Try
            ' The timer is stopped inside the forget's callback, so a timed save cannot write the
            ' session while the forget is under way.
            Done = Await Publishing.ForgetProjectAsync(WasFolder, Sub()
                                                                      Saver?.Stop()
                                                                      Session_?.Keep()
                                                                  End Sub, AddressOf PublishTells, Sub() Document_AudioProject.Forget(WasFolder))
        Finally
            If TheEditor IsNot Nothing AndAlso Not TheEditor.IsDisposed Then TheEditor.Publishing = False
        End Try
        Dim Words = ForgottenWords(Done.Item4, Alone)
        Try
            ' An error is shown as a warning only when Item2 is set. Without an error, any extra
            ' words in Item3 are shown together with the outcome.
            If Done.Item1 <> "" AndAlso Done.Item2 Then
                Publishing.WarnForget.Invoke(WhoAsked, Done.Item1)
            ElseIf Done.Item1 = "" AndAlso Done.Item3 <> "" Then
                Publishing.WarnForget.Invoke(WhoAsked, Words & " " & Done.Item3)
            End If
        Catch
        End Try
        If Not IsDisposed Then
            ' Forgotten rebuilds the session only when the forget raised no error and actually did
            ' something; otherwise the open session stays as it was.
            If Done.Item1 = "" AndAlso Done.Item4 <> Publishing.ForgetOutcome.NothingDone Then Forgotten(Done.Item4)
            ' The note shows the error when there is one; otherwise the outcome's words when Item2
            ' is set; otherwise it is cleared.
            PublishTells(If(Done.Item1 <> "", Done.Item1, If(Done.Item2, Words & If(Done.Item3 <> "", " " & Done.Item3, ""), "")))
        End If
    End Function

    'Accepts a recording project that is not the one open here.
    Private Shared Async Sub PublishFolder(Root As String, Owner As Control)
        Dim WhoAsked As IWin32Window = If(Owner Is Nothing, Nothing, Owner.FindForm)
        Try
            Dim Result = Await AudioPublish.RunAsync(WhoAsked, Root, Nothing)
            If Result.Why <> "" Then
                Publishing.Warn.Invoke(WhoAsked, Result.Why)
            ElseIf Result.Note <> "" Then
                MessageBox.Show(WhoAsked, "Accepted. " & Result.Note, "Accept Changes", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch
        End Try
    End Sub

    'Asks whether a recording project that is not the one open here is
    'accepted or forgotten.
    Private Shared Async Sub AcceptFolder(Root As String, Owner As Control)
        Try
            Dim WhoAsked As IWin32Window = If(Owner Is Nothing, Nothing, Owner.FindForm)
            If AudioPublish.IsPublishing(Root) Then Exit Sub
            Select Case Publishing.Decide.Invoke(WhoAsked, Publishing.ChoiceForProject(Root, "recording", AcceptWords(), AudioPublish.WhyNot(Root)))
                ' PublishFolder is not awaited; AcceptFolder returns while it runs, and its errors
                ' are caught inside it.
                Case Publishing.Decision.Accept : PublishFolder(Root, Owner)
                Case Publishing.Decision.Forget : Await ForgetFolder(Root, Owner)
            End Select
        Catch
        End Try
    End Sub

    'Forgets a recording project that is not the one open here.
    Private Shared Async Function ForgetFolder(Root As String, Owner As Control) As Task
        Dim WhoAsked As IWin32Window = If(Owner Is Nothing, Nothing, Owner.FindForm)
        Try
            If AudioPublish.IsPublishing(Root) Then Exit Function
            Dim Alone = Not IO.File.Exists(ProjectFolders.FileOf(Root))
            Dim Done = Await Publishing.ForgetProjectAsync(Root, Nothing, Nothing, Sub() Document_AudioProject.Forget(Root))
            If Done.Item1 <> "" Then
                Publishing.WarnForget.Invoke(WhoAsked, Done.Item1)
            ElseIf Done.Item3 <> "" Then
                Publishing.WarnForget.Invoke(WhoAsked, ForgottenWords(Done.Item4, Alone) & " " & Done.Item3)
            End If
        Catch
        End Try
    End Function

#End Region

End Class
