' Builds the property sheet for selected video moments, applies a chosen timing through the edit
' session, and manages that session's lifetime: dirtiness, leaving edit mode, saving, quieting and
' release. Opening the editor takes one of two routes. It either makes a session from instructions
' already read from a project folder, or reads the film on a background task and makes a session
' from that. Watching and folder loading run the other way, reading or reusing the folder's
' instructions and handing them to Watch. Session_, Folder, Instructions and NewerWhy are shared
' by these paths, and a non-empty NewerWhy marks the project as read-only.
Partial Public Class Document_Video
    Inherits Document_Media
    Implements IHistoryOwner

#Region "Moment properties"

    ' Property sheets over the moments. Choosing a timing applies it to
    ' every moment shown.

    Private Function MomentSheet(Ids As IReadOnlyList(Of String)) As PropertySheet

        ' The session is captured once, so the timing callback built below acts on this session
        ' even if Session_ is later replaced or cleared.
        Dim Mine = Session_
        Dim Project = Mine.Project

        Dim Those As New List(Of VideoMoment)
        For Each Id In Ids
            Dim Place As Integer
            Dim Got = MomentVerbs.Locate(Project, Id, Place)
            If Got IsNot Nothing Then Those.Add(Got)
        Next
        ' Ids that Locate cannot resolve are dropped, and if none resolve, no sheet is made and
        ' callers get Nothing.
        If Those.Count = 0 Then Return Nothing

        Dim Sheet As New PropertySheet With {
            .Subtitle = If(Those.Count = 1, "Moment", "Moments")}
        Dim G = Sheet.GroupNamed(If(Those.Count = 1, "Moment", "Moments"))
        G.StartsOpen = True
        Dim Rate = Project.Rate
        If Those.Count = 1 Then
            Dim This = Those(0)
            Dim WherePlace As Integer
            ' Locate runs again only to get the moment's layer index for the Place row.
            MomentVerbs.Locate(Project, This.Id, WherePlace)
            Dim Asset = Project.AssetById(This.Asset)
            Dim OutFrame As Long
            ' FramesOf returns the start frame and hands back the end through OutFrame, so a
            ' moment at frame 100 ending at 250 shows a Length of 150 frames at the project rate.
            Dim AtFrame = MomentVerbs.FramesOf(Project, This, OutFrame)
            Sheet.Title = MomentVerbs.Called(Project, This)
            G.Add("Source", If(Asset Is Nothing, This.Asset, IO.Path.GetFileName(Asset.Name)))
            G.Add("In", VideoNouns.SourceTime(This.In))
            G.Add("Out", VideoNouns.SourceTime(This.Out))
            G.Add("Place", VideoNouns.TimeText(AtFrame, Rate) & " on " & VideoNouns.LayerCalled(WherePlace, Project.Layers.Count))
            G.Add("Length", VideoNouns.TimeText(OutFrame - AtFrame, Rate))
            G.Add("Lanes", If(This.Picture AndAlso This.Sound, "Picture and sound", If(This.Picture, "Picture", "Sound")))
            ' The timing row appears only when RateDiffers reports that the asset's rate differs
            ' from the project's.
            If MomentVerbs.RateDiffers(Project, Asset) Then
                ' The callback gets all the original Ids, not only the resolved moments.
                G.AddChoice("Timing", FrameRates.TimingName(This.Timing), {"Respect the rate", "Respect the frames"}, Function(Typed) TimingChosen(Mine, Ids, Typed), False)
            End If
        Else
            ' Starting at Long.MaxValue and 0 lets the loop find the earliest start and latest
            ' end, so moments at 100–200 and 50–120 give a span of 50 to 200.
            Dim FirstAt = Long.MaxValue
            Dim LastTo As Long = 0
            For Each One In Those
                Dim OutFrame As Long
                Dim AtFrame = MomentVerbs.FramesOf(Project, One, OutFrame)
                FirstAt = Math.Min(FirstAt, AtFrame)
                LastTo = Math.Max(LastTo, OutFrame)
            Next
            Sheet.Title = Those.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " moments"
            G.Add("Moments", Those.Count.ToString(Globalization.CultureInfo.InvariantCulture))
            G.Add("Span", VideoNouns.TimeText(FirstAt, Rate) & " to " & VideoNouns.TimeText(LastTo, Rate))
            ' With several moments, timing is offered only if every asset's rate differs, and
            ' mixed timings show an empty current value.
            If Those.All(Function(One) MomentVerbs.RateDiffers(Project, Project.AssetById(One.Asset))) Then
                Dim Same = Those.Select(Function(One) One.Timing).Distinct.Count = 1
                G.AddChoice("Timing", If(Same, FrameRates.TimingName(Those(0).Timing), ""), {"Respect the rate", "Respect the frames"}, Function(Typed) TimingChosen(Mine, Ids, Typed), False)
            End If
        End If
        Return Sheet
    End Function

    Private Shared Function TimingChosen(Mine As VideoEditSession, Ids As IEnumerable(Of String), Typed As String) As String

        ' Text that names no timing is answered with a message, a failed plan returns its reason,
        ' and otherwise the session takes the plan and its result is returned.
        Dim Wants = FrameRates.TimingOf(Typed)
        If Wants Is Nothing Then Return "That is not one of the choices."
        Dim Plan = MomentVerbs.TimingSet(Mine.Project, Ids, Wants.Value)
        If Not Plan.Ok Then Return Plan.Why
        Return Mine.Take(Plan.Doing, Nothing)
    End Function

#End Region

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' A missing or plain session never counts as dirty.
            Return Session_ IsNot Nothing AndAlso Not Session_.IsPlain AndAlso Session_.IsDirty
        End Get
    End Property

    Public Overrides Function AllowMode(Mode As DocumentMode) As Boolean

        ' Only leaving edit mode needs MayLeave, and every other change of mode is allowed.
        If Mode_ = DocumentMode.Edit AndAlso Mode <> DocumentMode.Edit Then
            Return MayLeave()
        End If
        Return True
    End Function

    Public Overrides Function MayLeave() As Boolean

        ' The user is asked only when an undecided session exists for a real item whose folder
        ' passes Binless.
        If Session_ Is Nothing OrElse Not Session_.Undecided Then Return True
        If Item Is Nothing OrElse Item.IsShellItem Then Return True
        If Not SaveAsking.Binless(Session_.Where) Then Return True
        Select Case SaveAsking.Ask(Me, Display, IO.Path.GetFileName(FilmPath()))
            ' Yes keeps the changes, No stops the saver, reverts the session and saves the
            ' reverted state, and any other answer blocks leaving.
            Case DialogResult.Yes
                Session_.Keep()
                Return True
            Case DialogResult.No
                Saver?.Stop()
                Session_.GoBack()
                SaveDocument()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function SaveDocument() As Boolean

        ' With nothing to save this succeeds. A non-empty note from Save is shown in the editor,
        ' and the result then depends on whether the session folder still exists.
        If Session_ Is Nothing OrElse Not IsDirty Then Return True
        Dim Note = Session_.Save()
        If Note = "" Then Return True
        Try
            ' Errors while writing the note are ignored.
            If Editor_ IsNot Nothing AndAlso Not Editor_.IsDisposed Then Editor_.Note = Note
        Catch ex As Exception

        End Try
        Return Not IO.Directory.Exists(Session_.Where)
    End Function

    Public Overrides Sub Quieten()
        Detach()
        PostRender()
        ' Stopping the saver and playback is best-effort, so the base Quieten always runs.
        Try
            Saver?.Stop()
            Editor_?.StopPlaying()
        Catch Ex As Exception

        End Try
        MyBase.Quieten()
    End Sub

    ''' <summary>
    ''' Detaching and leaving the queue happen first, then the saver, session and Showing are each
    ''' disposed in their own Try so one failure cannot skip the rest, and each field is cleared.
    ''' </summary>
    Private Sub LetGoOfEditing()
        Detach()
        LeaveQueue()
        Try
            If Saver IsNot Nothing Then
                Saver.Stop()
                Saver.Dispose()
                Saver = Nothing
            End If
        Catch ex As Exception

        End Try
        Try
            Session_?.Dispose()
        Catch ex As Exception

        End Try
        Session_ = Nothing
        Try
            Showing?.Dispose()
        Catch ex As Exception

        End Try
        Showing = Nothing
    End Sub


#Region "Showing the project document"

    Private Async Function OpenEditor() As Task

        Try
            ' A folder with instructions gives an editable session built from them. Without a
            ' folder, the film is read off the UI thread.
            If Session_ Is Nothing AndAlso Folder <> "" Then
                If Instructions Is Nothing Then Return
                MakeSession(Instructions, Folder, False, NewerWhy)
            ElseIf Session_ Is Nothing Then
                Dim Pointing = FilmPath()
                Editor_.Note = "Looking at the film..."
                Dim Got = Await Task.Run(Function()
                                             ' The film is read as a project of its own, or says why not.
                                             Dim Why As String = ""
                                             Return New ProjectFile.Reading With {.Project = VideoFolder.DescribeFilm(Pointing, Why), .Why = Why}
                                         End Function)
                ' The document or editor may be gone after the await, so nothing is touched then.
                If IsDisposed OrElse Editor_ Is Nothing OrElse Editor_.IsDisposed Then Return
                If Got.Project Is Nothing Then
                    Editor_.Note = Got.Why
                    Return
                End If
                ' Session_ is checked again because another path may have made a session during
                ' the await.
                If Session_ Is Nothing Then MakeSession(Got.Project, Pointing, True, "")
            End If
            If Editor_ Is Nothing OrElse Editor_.IsDisposed OrElse Session_ Is Nothing Then Return

            ' The editor is attached only if it is not already on this session, and a blank
            ' NewerWhy clears the "Looking at the film..." note.
            If Not ReferenceEquals(Editor_.Session, Session_) Then Editor_.Attach(Session_)
            Editor_.Note = NewerWhy
            Session_.KeepFootage()
            Session_.CheckFootage(False, Nothing)
            RaiseSelectionChanged()
        Catch ex As Exception
            ' Any failure is shown as the editor's note instead of being thrown.
            If Editor_ IsNot Nothing AndAlso Not Editor_.IsDisposed Then Editor_.Note = ex.Message
        End Try
    End Function

    Private Async Sub ShowWatch()

        Editor_?.StopPlaying()
        If Editor_ IsNot Nothing Then Editor_.Visible = False
        Saver?.Stop()
        ' Saving before Rewatch makes the watched content match what was just saved.
        SaveDocument()
        Await Rewatch()
    End Sub

    Private Async Function Rewatch() As Task

        If Item Is Nothing OrElse Item.IsShellItem Then Return
        WatchTurn += 1
        ' A non-plain session's folder and project replace Folder and Instructions, so watching
        ' shows the current edits.
        If Session_ IsNot Nothing AndAlso Not Session_.IsPlain Then
            Folder = Session_.Where
            Instructions = Session_.Project
        End If

        If Folder <> "" Then
            If Instructions Is Nothing Then Return
            ' The reading is read-only exactly when NewerWhy is non-empty.
            Dim Got As New ProjectFile.Reading With {.Project = Instructions, .IsReadOnly = NewerWhy <> "", .Why = NewerWhy}
            Await Watch(Got)
            Return
        End If

        ' Without a project folder, the film path is watched directly.
        Await Watching(FilmPath)
    End Function

    Private Async Function LoadFolder(Project As String) As Task(Of Boolean)

        Dim DisplayPath As String
        If String.IsNullOrWhiteSpace(Project) Then Return False
        Folder = Project
        If Not IO.Directory.Exists(Folder) Then Return False

        DisplayPath = Folder
        Try
            ' Recovery runs in the background before the instructions are read, and its failures
            ' are ignored.
            Await Task.Run(Function() ProjectFile.Recover(DisplayPath))
        Catch ex As Exception

        End Try
        Dim Got = Await Task.Run(Function() ProjectFile.Read(VideoFolder.InstructionsOf(DisplayPath)))
        ' Unreadable instructions are flagged and reported but still return True, and False comes
        ' only from a blank path or a missing directory.
        If Got.Project Is Nothing Then
            Unreadable = True
            Say(Got.Why)
            Return True
        End If
        Instructions = Got.Project
        ' The reason is kept only when the reading is read-only.
        NewerWhy = If(Got.IsReadOnly, Got.Why, "")
        JoinQueue()
        ' A session is made only if none exists, and the result of Watch becomes the load result.
        If Session_ Is Nothing Then MakeSession(Instructions, Folder, False, NewerWhy)
        Return Await Watch(Got)
    End Function
#End Region

End Class
