Imports System.IO
Imports FenreVel


Partial Public Class Document_Video : Inherits Document_Media : Implements IHistoryOwner

    ''' <summary>Whether a file of that name is in the film, that
    ''' either is a real file or can follow to one.</summary>
    Private Async Function FindFor(AssetId As String) As Task(Of String)
        If Session_ Is Nothing OrElse Session_.IsPlain OrElse Folder = "" Then Return "The video has no folder of files to look in."
        Dim session = Session_, asset = session.Project.AssetById(AssetId)
        If asset Is Nothing Then Return "There is no such file in the video."
        Dim hasLink = Reference.Names(asset.Name), display = LayerRows.NameOf_(asset)
        Dim target = "", name = ""

        If Not hasLink Then
            ' A file of the folder just the size the footage was stands for it.
            name = Await Task.Run(Function() AssetFiles.Lookalike(Folder, asset, session.Project.Assets.Select(Function(One) One.Name).ToList()))
            If name <> "" Then target = Path.Combine(Folder, name)
        End If
        ' With no name known, the user is asked; a blank answer ends quietly with no change.
        If target = "" Then
            target = Finding.Invoke(display)
            If String.IsNullOrWhiteSpace(target) Then Return ""
        End If
        If Not File.Exists(target) Then Return $"{Path.GetFileName(target)} is not there."

        Dim facts = Await DropPlan.ProbedAsync(target)
        If facts Is Nothing Then Return $"Cannot read {Path.GetFileName(target)}."
        If Not facts.HasPicture AndAlso Not facts.HasSound Then Return $"{Path.GetFileName(target)} has no picture or sound that can be used."

        ' Invariant culture with at most three decimals keeps the written length the same on any
        ' Windows locale: 2.5 becomes "2.5", never "2,5", and 1.23456 becomes "1.235".
        Dim length = facts.Ends - facts.Start, seconds = length.Seconds.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        ' A linked file keeps its name; only where the link points, and its length, change.
        If hasLink Then
            If Not Reference.Write(Path.Combine(Folder, asset.Name), target, seconds) Then Return $"The link {asset.Name} could not be written."
            name = asset.Name
        ElseIf name = "" Then
            ' Already a file of this folder needs no link made.
            If String.Equals(Path.GetDirectoryName(Path.GetFullPath(target)), Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                ' Both sides are full paths, and the folder's trailing separator is trimmed, so
                ' "C:\Film\" still matches "C:\Film".
                name = Path.GetFileName(target)
            Else
                name = AssetFiles.LinkInto(Folder, target, Nothing, seconds)
                If name = "" Then Return $"A link to {Path.GetFileName(target)} could not be made."
            End If
        End If

        Dim problem = ""
        ' A step is taken only when name, size or length changed, so finding the same file again
        ' adds nothing to the history.
        If name <> asset.Name OrElse facts.Size <> asset.Size OrElse length <> asset.Length Then problem = session.Take(New AssetPointsStep(asset.Id, asset.Name, asset.Size, asset.Length, name, facts.Size, length), Nothing)
        If problem <> "" Then
            If Editor_ IsNot Nothing Then Editor_.Perform(VerbPlan.No(problem))
            Return problem
        End If

        ' The project is updated before the footage is checked again.
        session.Keep(New String() {target})
        Await session.CheckFootage(True, Nothing)

        Try
            If Editor_ IsNot Nothing AndAlso Not Editor_.IsDisposed Then Editor_.Repaint()
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>Delivered a file, from outside the program. The
    ''' video decides what it can do with the file that was
    ''' delivered. The plan is worked out in the background, for a
    ''' large film takes a moment the window should not.</summary>
    Private Async Function DroppedOnto(Files As List(Of String), Layer As Integer, Frame As Long) As Task(Of String)
        If Session_ Is Nothing OrElse Mode_ <> DocumentMode.Edit Then Return "The video is not open for editing."
        Dim session = Session_, film = session.Project, links = LinksInto()
        ' Snap width and playhead are read here, on the window's thread, before the plan leaves
        ' it.
        Dim snap = If(Editor_ Is Nothing, 0L, Editor_.Surface.SnapFramesWide())
        Dim playAt = Playhead

        Dim plan = Await Task.Run(Function() DropPlan.PlanAsync(film, links, AddressOf session.PathOf, Files, Layer, Frame, Nothing, snap, playAt))
        ' What the plan took in from outside is kept,
        ' whether or not the placing then goes through,
        ' for what is not needed can wait its turn.
        If plan.InTheCloud.Count > 0 Then session.Keep(plan.InTheCloud)
        If Not plan.Ok Then
            If Editor_ IsNot Nothing Then Editor_.Perform(VerbPlan.No(plan.Why))
            Return plan.Why
        End If

        Dim writes = plan.Writes
        Dim problem = session.Take(plan.Doing, Function(W) LinksWritten(W, writes))
        If problem <> "" Then
            If Editor_ IsNot Nothing Then Editor_.Perform(VerbPlan.No(problem))
            Return problem
        End If
        ' The placed clips become the selection.
        If Editor_ IsNot Nothing Then Editor_.ClearRefusal() : Editor_.Surface.Choose(plan.Doing.Placed.Select(Function(P) P.Moment.Id))
        session.Keep(plan.Uses)
        Await session.CheckFootage(True, Nothing)
        Return ""
    End Function

End Class
