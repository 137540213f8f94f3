Imports System.Threading
Imports FenreVel

Partial Public Class VideoEditView

    ' The surface moved the playhead: while playing, playing goes on from there
    Private Sub RowsMoved(ByVal Frame As Long)
        ' While playing, the time base restarts at the new frame. OnPlayer is cleared, so Follow
        ' puts the footage on afresh rather than taking it as continuing.
        If Playing Then
            PlayFrame = Frame
            PlayStamp = Stopwatch.GetTimestamp()
            OnPlayer = Nothing
            Follow(Frame)
        End If
        Moved()
    End Sub

    Private Sub RowsExcluded(ByVal Layer As Integer)
        Dim Was = MixOf(Layer)
        ' Excluded flips and Included is kept.
        SwitchTaken(Layer, Was, New LayerMix(Was.Volume, Was.Pan, Not Was.Excluded, Was.Included))
    End Sub
    Private Sub RowsIncluded(ByVal Layer As Integer)
        Dim Was = MixOf(Layer)
        Dim Toggled = Not Was.Included
        ' Turning Included on clears Excluded, while turning it off keeps Excluded. For example,
        ' excluded and not included becomes included and not excluded.
        SwitchTaken(Layer, Was, New LayerMix(Was.Volume, Was.Pan, Was.Excluded AndAlso Not Toggled, Toggled))
    End Sub

    Private Function MixOf(ByVal Layer As Integer) As LayerMix
        ' No session or an index out of range gives a plain mix: volume 1, pan 0, neither flag.
        If Session_ Is Nothing OrElse Layer < 0 OrElse Layer >= Session_.Project.Layers.Count Then Return New LayerMix(1, 0, False, False)
        Return LayerMix.Of_(Session_.Project.Layers(Layer))
    End Function
    Private Sub SwitchTaken(ByVal Layer As Integer, ByVal Was As LayerMix, ByVal Now_ As LayerMix)
        If Session_ Is Nothing OrElse Layer < 0 OrElse Layer >= Session_.Project.Layers.Count Then Return
        Dim Line = Session_.Project.Layers(Layer)
        ' The step carries both the old and the new mix of the layer, named by its place among the
        ' layers.
        Dim Wish = Session_.Take(New MixStep(New MixStep.Change() {New MixStep.Change(Line.Id, VideoNouns.LayerName(Layer, Session_.Project.Layers.Count), Was, Now_)}), Nothing)
        If Wish <> "" Then Note = Wish
    End Sub

    Private Sub RowsAsked(ByVal What As VideoSurfaceAsk)
        If Session_ Is Nothing Then Return
        Select Case What
            Case VideoSurfaceAsk.PlayPause : PlayOrPause()
            Case VideoSurfaceAsk.Undo : Session_.Undo()
            Case VideoSurfaceAsk.Redo : Session_.Redo()
        End Select
    End Sub

    ' A key verb for the view: Copy holds the first selected moment, Paste
    ' puts a copy of it at the playhead, and the surface takes the rest
    Friend Function Keyed(ByVal Verb As KeyVerb) As Boolean
        If Session_ Is Nothing Then Return False
        Select Case Verb
            Case KeyVerb.Copy
                Dim Took = Surface_.Selected
                ' Only the first selected moment is held. An empty selection leaves the key to
                ' others by returning False.
                If Took.Count = 0 Then Return False
                Held = Took(0)
                Note = "Copied. Paste puts a copy at the playhead."
                Return True
            Case KeyVerb.Paste
                If Held = "" Then Return False
                Dim Found As Integer
                ' The held moment may have been deleted since Copy, and then the hold is dropped.
                ' Found is its place, passed on to Copied.
                If MomentVerbs.Locate(Session_.Project, Held, Found) Is Nothing Then
                    Held = ""
                    Note = "The moment that was copied is gone."
                    Return True
                End If
                Perform(MomentVerbs.Copied(Session_.Project, Held, Surface_.Playhead, Found))
                Return True
            Case Else
                Return Surface_.Keyed(Verb)
        End Select
    End Function

    ' Repaints the picture at the playhead: a later painting cancels the one
    ' under way, and what this returns is the painting a save can wait on
    Public Function Repaint() As Task
        If Session_ Is Nothing Then Return Task.CompletedTask
        If Painting IsNot Nothing Then Painting.Cancel()
        ' Project, playhead and size are taken now, so later changes do not alter this painting; a
        ' later Repaint cancels it.
        Dim This = New CancellationTokenSource()
        Painting = This
        PaintNumber += 1
        Dim Number = PaintNumber
        Dim One = Session_.Project
        Dim Where = Surface_.Playhead
        Dim Size = FrameStack.FittedSize(One, Pic.ClientSize)
        Dim Pathed As Func(Of VideoAsset, String) = AddressOf Session_.PathOf
        _Settled = Painted(One, Pathed, Where, Size, This, Number)
        Return _Settled
    End Function

    Private Async Function Painted(ByVal Video As VideoProject,
                                    ByVal Pathed As Func(Of VideoAsset, String), ByVal Frame As Long,
                                    ByVal Size As Size, ByVal Mine As CancellationTokenSource, ByVal Number As Integer) As Task
        Dim Done As FrameStack.Outcome = Nothing
        Try
            Done = Await Task.Run(Function() FrameStack.StackAsync(Video, Pathed, Frame, Size, FrameFetcher.Common, Mine.Token))
        Catch Ex As OperationCanceledException
            Done = Nothing
        Catch Ex As Exception
            If Not IsDisposed AndAlso Number = PaintNumber AndAlso Not Mine.IsCancellationRequested Then Note = "The picture could not be painted: " & Ex.Message
            Done = Nothing
        End Try
        ' A stale or cancelled painting's picture is never shown, so it is disposed here.
        If Done Is Nothing OrElse Done.Picture Is Nothing OrElse IsDisposed OrElse Number <> PaintNumber OrElse Mine.IsCancellationRequested Then
            ' Another painting's turn, or the view put away: the picture is
            ' let go of
            If Done IsNot Nothing AndAlso Done.Picture IsNot Nothing Then Done.Picture.Dispose()
            Return
        End If
        Pic.Show(Done.Picture)
        Drawn = Frame.ToString
        Saying(Done)
    End Function

    ' What the painting found about the footage, said on the note line:
    ' the software needed to make a frame, the footage that is missing, or
    ' the footage that is not on this PC ("Missing: ..." and "Changed: ..."
    ' are otherwise left to the check's words)
    Private Sub Saying(ByVal Made As FrameStack.Outcome)
        Dim Told As String = ""
        If Made.NoFfmpeg Then
            Told = "Needs " & VideoConvert.Missing
        ElseIf Made.Missing.Count > 0 Then
            Told = "Missing: " & String.Join(", ", Made.Missing.Select(AddressOf LayerRows.NameOfFile))
        ElseIf Made.InTheCloud.Count > 0 Then
            Told = String.Join(", ", Made.InTheCloud) & " is in the cloud, and is not on this PC yet."
        End If
        If Told <> "" Then
            Note = Told
        ElseIf Said = "" OrElse Note = Said Then
            ' Back to nothing said about the footage (while the check's word
            ' still stands, it is left be)
            If Not If(Session_ Is Nothing, False, Session_.Project.Assets.Any(Function(A) Session_.MarkOf(A.Id) <> AssetMark.Fine)) Then
                ' Only this method's own words are cleared. "Changed: " is left for the check, and
                ' nothing is cleared while any asset is marked.
                If Note.StartsWith("Missing: ", StringComparison.Ordinal) OrElse Note.StartsWith("Needs ", StringComparison.Ordinal) OrElse Note.EndsWith("is not on this PC yet.", StringComparison.Ordinal) Then Note = ""
            End If
        End If
    End Sub

End Class
