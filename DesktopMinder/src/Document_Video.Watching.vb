' Decides what the player shows when the film is asked for: a film that already plays, the built
' film when its recorded recipe hash matches the instructions, or the old film with a notice while
' a remake is queued or made elsewhere. WatchTurn is shared by Elsewhere and Updating so that a
' notice from an older watch is dropped. The lower methods hand join, pitch and publishing
' requests to their helpers and report or swallow failures, since async subs have no caller to
' catch them.
Imports System.IO
Imports FenreVel

Partial Public Class Document_Video
    Inherits Document_Media

    'Watching the film: as soon as it is attempted, the disk
    'decides whether it is already ready. One that is already
    'right plays at once
    Private Async Function Watch(Said As ProjectFile.Reading) As Task(Of Boolean)
        If Mode_ = DocumentMode.Edit Then Return True
        If PlaysFilm() Then
            Notify("")
            Return Await Watching(FilmPath())
        End If
        If Planner.FrameCount(Instructions) = 0 Then
            Notify("") : Say("Nothing to watch yet.") : Return True
        End If
        Dim Film As String = Path.Combine(Folder, PlainName(Instructions.BuildName))
        ' The film on disk counts as right only when its recorded recipe equals this hash exactly.
        Dim WantedHash As String = Planner.Recipe(Instructions, 0, 6).Hash
        Dim FoundHash As String = ""
        If File.Exists(Film) Then
            Try
                ' Reading the recipe runs off the UI thread, and any failure is ignored, so the
                ' comparison below decides as if no recipe were read.
                FoundHash = Await Task.Run(Function() FilmRender.RecipeOf(Film))
            Catch Ex As Exception
            End Try
        End If
        If FoundHash = WantedHash Then
            'already right: just watch the film
            Notify("") : FilmMakers.Saved(Folder, WantedHash)
            Return Await Watching(Film)
        End If
        ' A read-only project cannot start a remake, so the reason is shown and the call still
        ' returns True.
        If Said.IsReadOnly Then Say(Said.Why) : Return True
        If FilmMakers.IsMaker(Folder, WantedHash) Then
            Return Await Updating(Film)
        End If
        Return Await Elsewhere(Film)
    End Function




#Region "Watch Warnings"
    Private Async Function Elsewhere(Target As String) As Task(Of Boolean)
        ' Each attempt takes a new turn, and if WatchTurn has moved on after the await, another
        ' watch began and this notice is stale.
        Dim Turn As Integer = WatchTurn + 1 : WatchTurn = Turn
        If File.Exists(Target) AndAlso Not IsEmptyFilm(Target) Then
            Await Watching(Target)
            If Turn = WatchTurn Then Notify(OutOfDateWords)
        Else
            Notify("") : Say(OutOfDateWords)
        End If
        Return True
    End Function

    'When the film is being remade, the player shows the old one
    'if it can, with a reminder that it is updating
    Private Async Function Updating(Target As String) As Task(Of Boolean)
        Dim Turn As Integer = WatchTurn + 1 : WatchTurn = Turn
        Dim HasFilm As Boolean = File.Exists(Target) AndAlso Not IsEmptyFilm(Target)
        ' RunContinuationsAsynchronously keeps code awaiting Built from running inline on the
        ' thread that completes the wait.
        Dim Wait As New TaskCompletionSource(Of Boolean)(
            TaskCreationOptions.RunContinuationsAsynchronously)
        Awaiting = Wait
        Built = Wait.Task
        ' The second argument is True only when there is no playable old film.
        RenderQueue.Post(Folder, Not HasFilm, False)
        If HasFilm Then
            Await Watching(Target)
            ' Awaiting may have been replaced while the old film started, and then this notice
            ' would no longer hold.
            If Turn = WatchTurn AndAlso
               Object.ReferenceEquals(Awaiting, Wait) Then Notify("Updating...")
        Else
            Notify("") : Say("Updating...")
        End If
        Return True
    End Function
#End Region


    Private Async Function Replay(Target As String) As Task
        Try
            Dim Played As Boolean = Await Watching(Target)
            If Not Played Then
                Say("Could not play " & Path.GetFileName(Target) & ".")
            End If
        Catch Ex As Exception
        End Try
    End Function

    Friend Async Sub Join(MomentId As String, Previous As Boolean)
        If Editor_ Is Nothing Then Exit Sub
        Try
            Await Editor_.JoinAsync(MomentId, Previous)
        Catch Ex As Exception
            ' Editor_ is read again with ?. because it may have been cleared during the await.
            Editor_?.Perform(VerbPlan.No("They could not be joined: " & Ex.Message))
        End Try
    End Sub

    Friend Async Sub PitchShift(MomentId As String)
        If Editor_ Is Nothing OrElse Session_ Is Nothing Then Exit Sub
        Try
            Dim On_ As VideoMoment = Session_.Project.MomentById(MomentId)
            If On_ Is Nothing Then Exit Sub
            Dim Pick As PitchChoice =
                PitchDialog.Asker.Invoke(DirectCast(Editor_, Control).FindForm(),
                                         MomentVerbs.Called(Session_.Project, On_))
            If Pick Is Nothing Then Exit Sub
            Await Editor_.PitchAsync(MomentId, Pick)
        Catch Ex As Exception
            Editor_?.Perform(VerbPlan.No("Its pitch could not be shifted: " & Ex.Message))
        End Try
    End Sub

    Friend Async Sub AcceptOrForget(Root As String, Owner As Control)
        Try
            Dim From As IWin32Window = If(Owner Is Nothing, Nothing, Owner.FindForm())
            If RenderQueue.IsPublishing(Root) Then Exit Sub
            Dim Choice As Publishing.AcceptChoice =
                Publishing.ChoiceForProject(Root, "film", AcceptWords(),
                                            Publishing.WhyNotYet(Root))
            ' Only Accept and Forget act, and any other decision leaves things as they are.
            Select Case Publishing.Decide.Invoke(From, Choice)
                Case Publishing.Decision.Accept : Publish(Root, Owner)
                Case Publishing.Decision.Forget : Await Forget(Root, Owner)
            End Select
        Catch Ex As Exception
        End Try
    End Sub

End Class
