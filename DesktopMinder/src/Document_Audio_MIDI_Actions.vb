' Loads the MIDI document, builds its listening view and declares its menu command. Loading reads
' the score on a worker into a new history, then reuses or renders a recording and presents it.
' ShowListen renders again when the roll's audible channels or a save change what should be heard.
' ScoreChanged is the hook that every edit path and the load call to refill the views and retune
' the synthesizer.
Imports FenreVel

Partial Public Class Document_Audio_MIDI
    Inherits Document_Audio

    ''' <summary>
    ''' Renders only the roll's audible channels through PartFile when the roll reports any, and the
    ''' saved file itself otherwise. No work is done when the same selection is already playing and
    ''' nothing was saved since.
    ''' </summary>
    Private Async Sub ShowListen()
        '
        ' THE LISTENING VIEW.
        '
        ' First put down whatever is being shown.
        '
        If Source_ IsNot Nothing Then Source_.Visible = False
        If Notes_ IsNot Nothing Then Notes_.Visible = False
        If Roll_ IsNot Nothing Then
            Roll_.StopPlaying()
            Roll_.Visible = False
        End If
        ShowFonts(False)
        If Synth_ IsNot Nothing Then Synth_.AllNotesOff()
        If Item Is Nothing OrElse Item.IsShellItem Then Exit Sub
        ' With no roll built, Heard is Nothing and Want is empty, meaning the whole file. Channels
        ' 1, 2 and 10 give Want "1,2,10".
        Dim Heard As List(Of Integer) = If(Roll_ Is Nothing, Nothing, Roll_.AudibleChannels())
        Dim Want As String = If(Heard Is Nothing, "", String.Join(",", Heard))
        If Not Rewritten AndAlso Want = PlayingPart Then Exit Sub
        '
        ' Part of the score is rendered as its own file, of only the channels
        ' heard, as Roll plays it.
        '
        Dim FullPath As String = Item.FullName
        Dim ToRender As String = FullPath
        If Want <> "" Then
            ToRender = PartFile(FullPath, Heard)
            If ToRender = "" Then Exit Sub
        End If
        Dim Performed As String = ""
        Using New Busy(False)
            MailChecks.Working("Performing " & IO.Path.GetFileName(FullPath) _
                & If(Want = "", "", " (channels " & Want.Replace(",", ", ") & ")") & "...")
            Try
                Performed = Await MidiRender.RenderAsync(ToRender)
            Catch
                Performed = ""
            End Try
            MailChecks.Working("")
        End Using
        ' The user may have gone back to a working mode or closed the document during the render,
        ' so the result is dropped.
        If IsDisposed OrElse Working(Mode_) Then Exit Sub
        If Performed = "" Then
            MailChecks.Tell("The changed score could not be performed: " _
                & If(MidiRender.Ready, "FluidSynth did not produce a recording.",
                     "needs " + MidiRender.Missing + "."))
            Exit Sub
        End If
        ' Only a whole-file render reflects what was saved, so only it clears Rewritten. Part
        ' files come from the score in memory.
        If Want = "" Then Rewritten = False
        PlayingPart = Want
        If Want <> "" Then MailChecks.Tell("Listen plays channels " + Want.Replace(",", ", ") _
                    + ": the others are left out by Exclude or Include on the Roll tab.")
        Await PresentFile(Performed)
    End Sub

    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        Dim Documents As Menu_List = Declared.Document_Commands
        ' The command is offered only when every selected path is an existing MIDI file. Refresh
        ' disables it, with a tip naming what is needed, when the renderer is not ready.
        Dim Convert As Menu_Item = Documents.Add_With("Convert to FLAC",
            Sub(S As Menu_Selection) ConvertAll(S.Paths, S.Owner, S.After_Change),
            Function(S As Menu_Selection) S.Count > 0 AndAlso
                S.Paths.All(Function(P) MidiRender.IsMidi(P) AndAlso IO.File.Exists(P)))
        Convert.Refresh = Sub(S As Menu_Selection, Made As Menu_Item)
                              Made.Enabled = MidiRender.Ready
                              If Not Made.Enabled Then Made.Tip = "Needs " & MidiRender.Missing
                          End Sub
    End Sub

    ''' <summary>
    ''' Clears all per-file state before loading, so a failed load leaves no history from an earlier
    ''' file. The load error goes into ScoreWhy. The .rmi reason takes precedence over the read-only
    ''' reason.
    ''' </summary>
    Private Async Function ReadScore(FullPath As String) As Task
        History_ = Nothing
        ScoreWhy = ""
        FrozenWhy = ""
        KeptOriginal = False
        Rewritten = False
        PlayingPart = ""
        Dim Score_ As MidiScore = Nothing
        Try
            Score_ = Await Task.Run(Function() MidiScore.Load(FullPath))
        Catch Ex As Exception
            ScoreWhy = Ex.Message
            Return
        End Try
        History_ = New Edits(Of MidiScore)(Score_, False, Nothing, Nothing)
        If MidiScore.IsWrapped(FullPath) Then
            FrozenWhy = "A .rmi file wraps its score in a RIFF file, " _
                & "which is not written back here: it can be read but not changed."
        ElseIf IsReadOnlyFile Then
            FrozenWhy = "The file is read-only: it can be read but not changed."
        End If
    End Function

    ''' <summary>
    ''' Reports any fonts the score's plan lacks. Then it reuses an existing recording, or renders
    ''' one when the renderer is ready. Returns false when there is no recording, even if the score
    ''' loaded for the working modes.
    ''' </summary>
    Protected Overrides Async Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return False
        Await ReadScore(NewItem.FullName)
        ScoreChanged()
        If Score IsNot Nothing Then
            Dim Lacking As String = MidiRender.PlanFor(Score).MissingText()
            If Lacking <> "" Then MailChecks.Tell(Lacking)
        End If
        Dim Recording As String = MidiRender.Rendered(NewItem.FullName)
        If Recording = "" AndAlso MidiRender.Ready Then
            Using New Busy(False)
                Try
                    Recording = Await MidiRender.RenderAsync(NewItem.FullName)
                Catch Ex As Exception
                    Recording = ""
                End Try
            End Using
        End If
        If Recording = "" Then Return False
        Dress(NewItem.FullName)
        Return Screen_.Present(Recording)
    End Function

    ''' <summary>
    ''' Refills each view that has been built, then retunes. After a load, when no view or synth
    ''' exists yet, nothing here acts, because Tune also skips without a synth.
    ''' </summary>
    Private Sub ScoreChanged()
        If Fonts_ IsNot Nothing Then Fonts_.Refill()
        If Roll_ IsNot Nothing Then Roll_.Refill()
        If Notes_ IsNot Nothing Then Notes_.Refill()
        Tune()
    End Sub

End Class
