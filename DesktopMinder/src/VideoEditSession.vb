Imports FenreVel

''' <summary>
''' An open video project being edited: its history of edits, where it is kept, and the footage files it uses.
''' </summary>
Partial Public NotInheritable Class VideoEditSession
    Implements IDisposable

    ''' <summary>
    ''' Where may be Nothing and is kept as "". Only a project, not a plain film, has its file
    ''' stamped here, so a plain film keeps OnDisk at (MinValue, -1) until it is converted.
    ''' </summary>
    Public Sub New(Opened As VideoProject, Where As String, Plain As Boolean, Optional Newer As String = "")
        Edits_ = New Edits(Of VideoProject)(Opened, True, Nothing, Nothing)
        ' Trailing separators are trimmed, so "Films\Trip\" and "Films\Trip" give the same Where,
        ' Key and footage lookups.
        _Path = If(Where, "").TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        _IsPlain = Plain
        NewerWhy = If(Newer, "")
        Remember(Opened)
        If Not Plain Then
            ' This stamp lets Save tell whether the project file was changed elsewhere after it
            ' was opened here.
            OnDisk = Stamp()
        End If
    End Sub

    ''' <summary>
    ''' The history of edits made to the project.
    ''' </summary>
    Public ReadOnly Property History As Edits(Of VideoProject)
        Get
            Return Edits_
        End Get
    End Property
    Private ReadOnly Edits_ As Edits(Of VideoProject)

    ''' <summary> The project as it stands after the edits. </summary>
    Public ReadOnly Property Project As VideoProject
        Get
            Return Edits_.Current
        End Get
    End Property

    ''' <summary>
    ''' Where the project is kept, without a trailing separator.
    ''' </summary>
    Public ReadOnly Property Where As String
        Get
            Return _Path
        End Get
    End Property
    Private _Path As String

    ''' <summary>
    ''' Follows _Path, so it changes when a plain film is converted into a project.
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return ProjectFolders.FileFor(_Path)
        End Get
    End Property

    ''' <summary> Whether this is a plain film file not yet converted into a project. 
    ''' Cleared once it has been converted. </summary>
    Public ReadOnly Property IsPlain As Boolean
        Get
            Return _IsPlain
        End Get
    End Property
    Private _IsPlain As Boolean

    ''' <summary> Whether there is anything yet to be saved. </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return Edits_.IsDirty
        End Get
    End Property

    ''' <summary> Revision of the project (matches history). </summary>
    Public ReadOnly Property Revision As Integer
        Get
            Return Edits_.Revision
        End Get
    End Property

    ''' <summary> Why no change may be made or saved; empty when changes are allowed. </summary>
    Public ReadOnly Property ReadOnlyWhy As String
        Get
            Return NewerWhy
        End Get
    End Property
    Private ReadOnly NewerWhy As String

    ''' <summary>
    ''' Footage paths already found, keyed by the asset's id and name.
    ''' </summary>
    Private ReadOnly Found As New Dictionary(Of String, String)

    ''' <summary>
    ''' Source spans of footage whose start has been read from the file.
    ''' </summary>
    Private ReadOnly Spans As New Dictionary(Of String, SourceSpan)

    ''' <summary>
    ''' Keys of footage whose start has already been asked for.
    ''' </summary>
    Private ReadOnly Asked As New HashSet(Of String)

    ''' <summary>
    ''' The widest source span the project's moments use of each footage.
    ''' </summary>
    Private ReadOnly Widest As New Dictionary(Of String, SourceSpan)

    ''' <summary>
    ''' Records where a footage file begins.
    ''' </summary>
    ''' <param name="Asset">The footage that begins there.</param>
    Public Sub Know(Asset As VideoAsset, Begins As Instant)
        SyncLock Spans
            ' The span runs from Begins for the asset's length: Begins 2 s and Length 10 s give 2
            ' s to 12 s. A later call for the same key replaces the span.
            Spans(KeyOf(Asset)) = New SourceSpan(Begins, Begins + Asset.Length)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Where a footage file begins, or zero when not yet known.
    ''' </summary>
    Public Function BeginOf(Asset As VideoAsset) As Instant
        SyncLock Spans
            Dim FoundSpan As SourceSpan
            If Spans.TryGetValue(KeyOf(Asset), FoundSpan) Then
                Return FoundSpan.From
            End If
        End SyncLock
        ' Callers cannot tell a start that is not yet known from footage that truly begins at
        ' zero.
        Return Instant.Zero
    End Function

    ''' <summary>
    ''' Reads in the background where each footage file begins, where that is not yet known.
    ''' </summary>
    Public Sub Warm()

        ' Nothing to do when disposed or when frames cannot be fetched yet.
        If Disposed OrElse Not FrameFetcher.Ready Then
            Exit Sub
        End If

        For Each Piece As VideoAsset In Edits_.Current.Assets
            Dim AssetId As VideoAsset = Piece
            SyncLock Spans
                ' Asked is never cleared here, so footage that was skipped or whose read failed is
                ' not asked for again by later calls.
                If Spans.ContainsKey(KeyOf(AssetId)) OrElse Not Asked.Add(KeyOf(AssetId)) Then
                    Continue For
                End If
            End SyncLock
            ' Not awaited: Warm returns before any start is read, and failures are dropped
            ' silently.
            Task.Run(Async Function()
                         Try
                             ' Files that are only in the cloud are not opened for this.
                             Dim FilePath As String = PathOf(AssetId)
                             If FilePath = "" OrElse Not IO.File.Exists(FilePath) OrElse FrameStack.IsCloudOnly(FilePath) Then
                                 Return
                             End If
                             Dim FoundStart As Instant = Await FrameFetcher.Common.StartOfAsync(FilePath, Threading.CancellationToken.None).ConfigureAwait(False)
                             Know(AssetId, FoundStart)
                         Catch
                         End Try
                     End Function)
        Next

    End Sub

    ''' <summary>
    ''' The status of a footage file (Fine, Changed or Missing), with the reason.
    ''' </summary>
    Public NotInheritable Class AssetNote
        Public ReadOnly Property Mark As AssetMark
        Public ReadOnly Property Why As String
        Public Sub New(Mark As AssetMark, Why As String)
            Me.Mark = Mark
            Me.Why = Why
        End Sub
    End Class
    ''' <summary> Statuses other than Fine, keyed by the asset's id. </summary>
    Private ReadOnly Notes As New Dictionary(Of String, AssetNote)
    ''' <summary>
    ''' The asset list last checked, compared by reference. Only a new list object starts a new
    ''' check, and Nothing makes the first call always check.
    ''' </summary>
    Private Looked As IReadOnlyList(Of VideoAsset) = Nothing
    Private Checking As Task = Task.CompletedTask
    ''' <summary> Counts the checks started, so only the latest one keeps its statuses. </summary>
    Private Round As Integer = 0
    ''' <summary> Raised when a check of the footage is done. </summary>
    Public Event Checked()

    ''' <summary> The status of an asset. </summary>
    Public Function NoteOf(AssetId As String) As AssetNote
        SyncLock Notes
            Dim Found As AssetNote = Nothing
            If Notes.TryGetValue(AssetId, Found) Then
                Return Found
            End If
        End SyncLock
        ' Ids that were never checked also come back as Fine.
        Return New AssetNote(AssetMark.Fine, "")
    End Function

    ''' <summary> The status mark of an asset. </summary>
    Public Function MarkOf(AssetId As String) As AssetMark
        Return NoteOf(AssetId).Mark
    End Function

    ''' <summary>
    ''' Checks each footage file against the project.
    ''' </summary>
    ''' <param name="Always">Checks the footage even when the assets have not changed since the last check.</param>
    Public Function CheckFootage(Optional Always As Boolean = False, Optional Prober As Func(Of String, Task(Of FilmRender.SourceFacts)) = Nothing) As Task

        If Disposed Then
            Return Task.CompletedTask
        End If

        ' Nothing new to check when the assets have not changed. 
        Dim Assets As IReadOnlyList(Of VideoAsset) = Edits_.Current.Assets
        ' When the assets are the same list object, the running or finished check is returned
        ' instead of starting another.
        If Not Always AndAlso ReferenceEquals(Assets, Looked) Then
            Return Checking
        End If
        Looked = Assets
        Dim Video As VideoProject = Edits_.Current
        ' The project is taken now, so the check works on this snapshot even if edits follow.
        Threading.Interlocked.Increment(Round)
        Checking = LookedFor(Video, Prober)
        Return Checking

    End Function

    ''' <summary> Completes when the latest check of the footage is done. </summary>
    Public ReadOnly Property FootageChecked As Task
        Get
            Return Checking
        End Get
    End Property

    ''' <summary>
    ''' Checks each asset of the project and keeps the statuses found.
    ''' </summary>
    Private Async Function LookedFor(Video As VideoProject, Prober As Func(Of String, Task(Of FilmRender.SourceFacts))) As Task
        Dim Mine As Integer = Threading.Volatile.Read(Round)
        Dim Fresh As Dictionary(Of String, AssetNote) = Nothing
        Try
            ' Assets are examined one after another. A later asset with the same Id overwrites the
            ' earlier result.
            Fresh = Await Task.Run(Async Function()
                                       Dim Made As New Dictionary(Of String, AssetNote)
                                       For Each Piece As VideoAsset In Video.Assets
                                           Made(Piece.Id) = Await Examined(Video, Piece, Prober).ConfigureAwait(False)
                                       Next
                                       Return Made
                                   End Function)
        Catch
            ' On any failure the previous notes stay, and Checked is not raised.
            Fresh = Nothing
        End Try
        If Disposed OrElse Fresh Is Nothing Then
            Return
        End If
        SyncLock Notes
            If Mine <> Threading.Volatile.Read(Round) Then
                Return
            End If
            ' Notes is replaced as a whole and keeps only marks other than Fine. NoteOf reports
            ' Fine for every id left out.
            Notes.Clear()
            For Each Found As KeyValuePair(Of String, AssetNote) In Fresh
                If Found.Value.Mark <> AssetMark.Fine Then
                    Notes(Found.Key) = Found.Value
                End If
            Next
        End SyncLock
        RaiseEvent Checked()
    End Function

    ''' <summary>
    ''' The footage file an asset uses, or "" when none is found.
    ''' </summary>
    ''' <param name="Asset">The asset to find the media file for.</param>
    Public Function PathOf(Asset As VideoAsset) As String

        If Asset Is Nothing Then
            Return ""
        End If

        ' A plain film has only its own file, as asset a1.
        If _IsPlain Then
            ' A plain film has no other footage, so every other id gives "".
            Return If(Asset.Id = "a1", _Path, "")
        End If

        ' A path found before is reused while the file is still there.
        Dim Key As String = Asset.Id & "|" & Asset.Name
        SyncLock Found
            Dim Path As String = Nothing
            ' A cached path is used only while its file exists. Otherwise it is looked up again.
            If Found.TryGetValue(Key, Path) AndAlso IO.File.Exists(Path) Then
                Return Path
            End If
        End SyncLock

        ' Otherwise the path is looked up and kept.
        Dim Resolved As String = FilmRender.SourcePathOf(_Path, Asset)
        If Resolved <> "" Then
            SyncLock Found
                Found(Key) = Resolved
            End SyncLock
        End If
        Return Resolved

    End Function

    ''' <summary>The key of an asset: its id and its name.</summary>
    Private Shared Function KeyOf(Asset As VideoAsset) As String
        Return Asset.Id & "|" & Asset.Name
    End Function

    ''' <summary>
    ''' Widens the span kept for each footage to cover the project's moments.
    ''' </summary>
    Private Sub Remember(Project As VideoProject)
        ' Spans only ever widen and are never narrowed. A moment that is removed still counts.
        ' Moments 2–5 and 4–9 give 2–9. Moments whose asset is not in the project are skipped.
        SyncLock Widest
            For Each Layer As VideoLayer In Project.Layers
                For Each Moment As VideoMoment In Layer.Moments
                    Dim Piece As VideoAsset = Project.AssetById(Moment.Asset)
                    If Piece Is Nothing Then
                        Continue For
                    End If
                    Dim PieceKey As String = KeyOf(Piece)
                    Dim Had As SourceSpan
                    If Widest.TryGetValue(PieceKey, Had) Then
                        Widest(PieceKey) = New SourceSpan(If(Moment.In < Had.From, Moment.In, Had.From),
                                                          If(Moment.Out > Had.Till, Moment.Out, Had.Till))
                    Else
                        Widest(PieceKey) = New SourceSpan(Moment.In, Moment.Out)
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The source span of a footage file: as read from the file when known, 
    ''' else the widest span the moments use, else from zero for the asset's length.
    ''' </summary>
    Public Function SpanOf(Asset As VideoAsset) As SourceSpan
        SyncLock Spans
            Dim Found As SourceSpan
            If Spans.TryGetValue(KeyOf(Asset), Found) Then Return Found
        End SyncLock
        ' Widest is brought up to date with the current project before it is read.
        Remember(Edits_.Current)
        SyncLock Widest
            Dim Had As SourceSpan
            If Widest.TryGetValue(KeyOf(Asset), Had) Then Return Had
        End SyncLock
        ' The last fallback runs from zero for the asset's length: Length 10 s gives 0–10 s.
        Return New SourceSpan(Instant.Zero, Asset.Length)
    End Function

    ''' <summary>
    ''' Applies a step to the project and adds it to the history.
    ''' </summary>
    ''' <param name="Writing">Called with the project's path before the step is added; returns why it failed.</param>
    ''' <returns>Why it could not be done; empty when done.</returns>
    Public Function Take(Doing As VideoStep, Optional Writing As Func(Of String, String) = Nothing) As String

        If Disposed OrElse Doing Is Nothing Then
            Return "There is nothing to do."
        End If
        If NewerWhy <> "" Then
            Return NewerWhy
        End If
        ' This result only tells whether the step can be applied. The history is given the step
        ' itself.
        Dim Applying As EditResult(Of VideoProject) = Doing.Apply(Edits_.Current)
        If Not Applying.Succeeded Then
            Return Applying.Why
        End If
        If _IsPlain Then
            ' A plain film is converted before Writing runs, so Writing gets the project folder's
            ' path. If conversion fails, nothing is added. If Writing fails after conversion, the
            ' session stays converted.
            Dim Failure As String = Convert()
            If Failure <> "" Then Return Failure
        End If
        If Writing IsNot Nothing Then
            Dim Failure As String = Writing(_Path)
            If Failure <> "" Then
                Return Failure
            End If
        End If

        ' Remembering the project before and after the step keeps spans covered for the moments on
        ' both sides, so undo still finds them.
        Remember(Edits_.Current)
        If Not Edits_.Add(Doing) Then
            Return "That could not be done."
        End If
        Remember(Edits_.Current)
        RaiseEvent Changed()
        ' Reads the start of any footage the step brought in.
        Warm()
        Return ""

    End Function

    Public Event Changed()

    ''' <summary>
    ''' Raised with a message for the user.
    ''' </summary>
    Public Event Told(Message As String)

    ''' <summary>
    ''' Raised when a plain film is about to be converted into a project.
    ''' </summary>
    Public Event Converting()

    ''' <summary>
    ''' Raised when the conversion of a plain film is over, with whether it worked.
    ''' </summary>
    Public Event Converted(Worked As Boolean)

    ''' <summary>
    ''' Converts the plain film into a project folder.
    ''' </summary>
    Private Function Convert() As String

        RaiseEvent Converting()

        Dim Why As String = ""
        Try
            Using New Busy(False)
                ' The film is converted as it was first opened. The step being taken is added to
                ' the history afterwards.
                Why = VideoFolder.Convert(_Path, Edits_.Original)
            End Using
        Catch Oops As Exception
            Why = "The film was not made into a video: " & Oops.Message
        End Try
        If Why = "" Then
            ' After conversion the session points at the project folder. The stamp and Kept make
            ' Save treat the file as already written here.
            _Path = ProjectFolders.ProjectOf(_Path)
            _IsPlain = False
            OnDisk = Stamp()
            Kept = True
        End If
        ' Converting is always followed by Converted, whether or not the conversion worked.
        RaiseEvent Converted(Why = "")
        Return Why

    End Function

    ''' <summary>
    ''' Sets the background of the video of the session to the colour chosen, as a step that can
    ''' be undone; "" when it is set or already so, otherwise why not.
    ''' </summary>
    Public Shared Function ToBackground(Session As VideoEditSession, Chosen As Color) As String
        If Session Is Nothing Then Return "The video is not open for editing."
        Dim Was As Color = Session.Project.Background
        If Was.R = Chosen.R AndAlso Was.G = Chosen.G AndAlso Was.B = Chosen.B Then Return ""
        Return Session.Take(New BackgroundStep(Was, Chosen), Nothing)
    End Function

    ''' <summary>Whether the session has been closed.</summary>
    Public ReadOnly Property IsGone As Boolean
        Get
            Return Disposed
        End Get
    End Property

    ''' <summary>
    ''' Marks a footage as missing, found so outside a check of the footage (its file was looked
    ''' for and is not there), and tells the marks changed.
    ''' </summary>
    Public Sub MarkMissing(AssetId As String)
        If Disposed Then Exit Sub
        Dim Piece As VideoAsset = Edits_.Current.AssetById(AssetId)
        SyncLock Notes
            Notes(AssetId) = New AssetNote(AssetMark.Missing, "Missing: " & If(Piece Is Nothing, AssetId, LayerRows.NameOf_(Piece)))
        End SyncLock
        RaiseEvent Checked()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose does nothing. Pins are released before the history is disposed.
        If Disposed Then Exit Sub
        Disposed = True
        LetGoOfFootage()
        Edits_.Dispose()
    End Sub
    Private Disposed As Boolean = False

    ''' <summary>
    ''' Undoes the last step.
    ''' </summary>
    Public Function Undo() As Boolean
        If Not Edits_.Undo() Then
            Return False
        End If
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>
    ''' Redoes what was undone.
    ''' </summary>
    Public Function Redo() As Boolean
        If Not Edits_.Redo() Then
            Return False
        End If
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>
    ''' Rewinds the history to the given count of steps.
    ''' </summary>
    Public Sub Rewind(ToCount As Integer)
        ' Changed is raised only when Rewind reports that something moved.
        If Edits_.Rewind(ToCount) Then RaiseEvent Changed()
    End Sub

    Public Function TakeOut(Index As Integer) As Boolean
        If Not Edits_.Remove(Index) Then
            Return False
        End If
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>
    ''' The project file's write time and length when it was last read or written here.
    ''' </summary>
    Private OnDisk As (Written As DateTime, Length As Long) = (DateTime.MinValue, -1L)
    ''' <summary>
    ''' Set once the project file has been written by this session, either by a save or by
    ''' conversion.
    ''' </summary>
    Private Kept As Boolean = False

    Private Function Stamp() As (Written As DateTime, Length As Long)
        Try
            Dim Info As New IO.FileInfo(ProjectFile.PathFor(_Path))
            If Info.Exists Then
                Return (Info.LastWriteTimeUtc, Info.Length)
            End If
        Catch Oops As Exception
        End Try
        ' Nothing is DateTime.MinValue, so a missing or unreadable file stamps the same as "no
        ' stamp".
        Return (Nothing, -1)
    End Function

    ''' <summary>
    ''' Saves the project to disk.
    ''' </summary>
    ''' <returns>Why it could not be saved; empty when saved or nothing to save.</returns>
    Public Function Save() As String
        ' Plain films and histories with nothing to save report success without writing.
        If Disposed OrElse _IsPlain OrElse Not Edits_.IsDirty Then
            Return ""
        End If
        If NewerWhy <> "" Then
            Return NewerWhy
        End If
        Dim WithoutBackups As Boolean = SaveAsking.Binless(ProjectFile.PathFor(_Path))
        ' Whether the file on disk was changed elsewhere since it was last read or written here.
        Dim Overwrites As Boolean = (Kept OrElse (WithoutBackups AndAlso OnDisk.Length >= 0)) AndAlso Not Stamp().Equals(OnDisk)
        Dim Returned As String = ""
        ' When Binless, the flag is just Overwrites. Otherwise it is also set on this session's
        ' first write, while Kept is still False.
        Dim Why As String = ProjectFile.Write(Edits_.Current, ProjectFile.PathFor(_Path), If(WithoutBackups, Overwrites, Not Kept OrElse Overwrites), Returned)
        If Why <> "" Then
            RaiseEvent Told(Why)
            Return Why
        End If
        Kept = True
        ' The stamp is retaken after writing, so this session's own save is not later mistaken for
        ' a change made elsewhere.
        OnDisk = Stamp()
        Edits_.Saved()
        Try
            ' Failing to record the render hash does not fail the save.
            If Planner.FrameCount(Edits_.Current) > 0 Then FilmMakers.Saved(_Path, Planner.Recipe(Edits_.Current, 0, 6).Hash)
        Catch Oops As Exception
        End Try
        If Overwrites Then
            RaiseEvent Told("Changes from the other PC were set aside" & If(Returned <> "", " (" & Returned & ")", "") & ".")
        End If
        Return ""
    End Function

    Public ReadOnly Property Undecided As Boolean
        Get
            ' A disposed session or a plain film is never undecided.
            Return Not Disposed AndAlso Not _IsPlain AndAlso Edits_.Undecided
        End Get
    End Property

    Public Sub Keep()
        If Disposed Then Exit Sub
        Edits_.Decide()
    End Sub

    Public Function GoBack() As Boolean
        If Disposed OrElse Not Edits_.GoBackToAgreed() Then
            Return False
        End If
        RaiseEvent Changed()
        Return True
    End Function
End Class
