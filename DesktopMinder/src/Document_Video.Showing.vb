Imports FenreVel
Imports System.Threading

Partial Public Class Document_Video
    Inherits Document_Media

#Region "Forgetting the project"

    ''' <summary>Forgets this project, warns about what could not be done, and tells the open session what happened.</summary>
    Friend Async Function Forget(Root As String, Owner As Control) As Task
        Try
            Dim Mine = Session_ IsNot Nothing AndAlso String.Equals(Root, Folder, StringComparison.OrdinalIgnoreCase)
            Dim F As IWin32Window = If(Owner Is Nothing, Nothing, Owner.FindForm)
            ' While publishing, nothing is forgotten, and only the open session hears why.
            If RenderQueue.IsPublishing(Root) Then
                If Mine Then PublishTells("Its changes are being accepted now. Cancel that first.")
                Return
            End If
            ' This is read before the forget runs, so the wording describes the project as it
            ' was.
            Dim Alone = Not IO.File.Exists(ProjectFolders.FileOf(Root))
            ' Once the forget is agreed the timed save stops, so it cannot write the session
            ' meanwhile; a cleared project lets go of what was kept for making its film.
            Dim Outcome = Await Publishing.ForgetProjectAsync(Root,
                Sub()
                    If Mine Then Saver?.Stop() : Session_?.Keep()
                End Sub,
                If(Mine, New Action(Of String)(AddressOf PublishTells), Nothing),
                Sub() RenderQueue.Unmade(Root))
            Dim Words = ForgottenWords(Outcome.Item4, Alone)
            ' An error shows a dialog only when Item2 is set, and otherwise reaches just the
            ' open session.
            If Outcome.Item1 <> "" AndAlso Outcome.Item2 Then
                Publishing.WarnForget.Invoke(F, Outcome.Item1)
            ElseIf Outcome.Item1 = "" AndAlso Outcome.Item3 <> "" Then
                Publishing.WarnForget.Invoke(F, Words & " " & Outcome.Item3)
            End If
            ' The warnings above wait on the user, so the document may have closed in the
            ' meantime.
            If IsDisposed Then Return
            ' Nothing is marked forgotten after an error, or when the project was already
            ' forgotten.
            If Mine AndAlso Outcome.Item1 = "" AndAlso Outcome.Item4 <> Publishing.ForgetOutcome.NothingDone Then Forgotten(Outcome.Item4)
            If Mine Then PublishTells(If(Outcome.Item1 <> "", Outcome.Item1, If(Outcome.Item2, Words & If(Outcome.Item3 <> "", " " & Outcome.Item3, ""), "")))
        Catch
        End Try
    End Function

#End Region

#Region "Show a film"

    ''' <summary>Opens the project folder when the item lies in a project with instructions; otherwise watches the item's film.</summary>
    Protected Overrides Async Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing Then Return False
        If Not NewItem.IsShellItem Then
            Dim Project = ProjectFolders.ProjectFor(NewItem.FullName)
            ' Without instructions, the item's film is watched instead.
            If Project <> "" AndAlso VideoFolder.InstructionsOf(Project) <> "" Then Return Await LoadFolder(Project)
        End If
        Return Await Watching(ProjectFolders.FileFor(NewItem.FullName))
    End Function

    ''' <summary>Shows this film, with its no-cover picture, and starts it where it was left. False when it could not be presented.</summary>
    Protected Async Function Watching(Found As String) As Task(Of Boolean)
        Played = If(Found, "")
        Dim Turn = WatchTurn
        If IsEmptyFilm(Found) Then
            Say("Nothing to watch yet.")
            Return True
        End If
        Say("")
        If Mode_ = DocumentMode.Edit Then Return True
        Dim State As FilmState = FilmState.Never
        If Found <> "" Then
            Try
                State = Await Task.Run(Function() FilmMemory.StateOf(Found))
            Catch
            End Try
        End If
        ' A newer call to Watching changes WatchTurn, so this stale call stops here and
        ' returns True rather than reporting a failure.
        If Turn <> WatchTurn Then Return True
        Screen_.AutoPlay = False
        If Found <> "" Then
            Try
                Dim NoCover As Image = Await Task.Run(Function() Document_Audio.ListenPictureOf(Found, 512))
                If Turn <> WatchTurn Then Return True
                If NoCover IsNot Nothing Then Screen_.NoCover = NoCover
            Catch
            End Try
        End If
        If Not Await PresentFile(Found) Then Return False
        ' Removing before adding keeps a single Stilled handler however often a film is
        ' watched.
        RemoveHandler Screen_.Stilled, AddressOf FilmStilled
        AddHandler Screen_.Stilled, AddressOf FilmStilled
        ' StartFor works in seconds and StartAt takes milliseconds, so 90 seconds starts at
        ' 90000.
        If State.ResumeSeconds.HasValue Then Screen_.StartAt(WatchRules.StartFor(State.ResumeSeconds.Value, 0L) * 1000L)
        Remember()
        Return True
    End Function

    ''' <summary>Marks the selected films as watched, or as not watched when all of them already are.</summary>
    Private Shared Async Sub Mark(S As Menu_Selection)
        ' Seen is False only when every selected film is already watched, so a mixed selection
        ' is marked watched.
        Dim Seen = Not (Watching(S) = CheckState.Checked)
        ' The paths are copied to a list so the background task sees a fixed set.
        Dim Paths = S.Paths.ToList
        Dim Failed As Integer
        Using Wait As New Busy(False)
            Failed = Await Task.Run(Function() MarkAll(Paths, Seen))
        End Using
        If Failed > 0 Then
            MessageBox.Show(GeneralCommands.Window_(S.Owner), CStr(Failed) & " of the films could not be marked: your list of what you have watched could not be written. It may be open in another program, or OneDrive may not have it just now. Try again in a moment.", "Watched", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        ' The host is refreshed even when some films failed, since others may have changed.
        GeneralCommands.Host(S).Changed()
    End Sub

    ''' <summary>Converts the sound of these films into the given kind, beside each one.</summary>
    Private Shared Async Sub Sounds(Paths As IList(Of String), Flac As AudioConvert.Kind, Owner As Control, AfterChange As Action)
        If Paths Is Nothing OrElse Paths.Count = 0 OrElse Flac Is Nothing Then Return
        If Paths.Count = 1 Then
            Document_Audio.Convert(Paths(0), AudioConvert.Beside(Paths(0), Flac), Flac, Nothing, Owner, AfterChange)
            Return
        End If
        Await Document_Audio.ConvertMany(Paths, Flac, Nothing, Owner, AfterChange)
    End Sub

    ''' <summary>Records which footage is showing, and how many milliseconds into it.</summary>
    Private Async Sub ShowFootage(FullPath As String, At As Instant?)
        ' An Async Sub has no caller to catch its errors, so they are swallowed here.
        Try
            Dim Offset As Long = 0L
            If At.HasValue Then
                Dim Start As Instant = Instant.Zero
                ' Without FrameFetcher, the start is taken as Instant.Zero.
                If FrameFetcher.Ready Then
                    Start = Await FrameFetcher.Common.StartOfAsync(FullPath, CancellationToken.None)
                End If
                ' Moments before the player's zero clamp to 0.
                Offset = Math.Max(0L, (At.Value - FilmStepper.PlayerZero(FullPath, Start)).Milliseconds)
            End If
            LastShown_ = (FullPath, Offset)
            Showing_.Invoke(FullPath, Offset)
        Catch
        End Try
    End Sub

#End Region

End Class
