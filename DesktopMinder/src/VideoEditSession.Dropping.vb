Partial Public NotInheritable Class VideoEditSession

    ''' <summary>
    ''' Finds out whether a footage file still matches, has changed, has become shorter, or is missing.
    ''' </summary>
    ''' <param name="Video">The project whose moments use the footage.</param>
    ''' <param name="Prober">Reads the facts of a file; when Nothing, the drop plan's probe is used.</param>
    Private Async Function Examined(Video As VideoProject, Asset As VideoAsset, Prober As Func(Of String, Task(Of FilmRender.SourceFacts))) As Task(Of AssetNote)

        Dim Label As String = LayerRows.NameOf_(Asset)
        Dim FilePath As String = ""
        Try
            FilePath = PathOf(Asset)
        Catch Oops As Exception
        End Try
        ' An asset with no path, or whose file is gone, is Missing.
        If FilePath = "" OrElse Not IO.File.Exists(FilePath) Then
            Return New AssetNote(AssetMark.Missing, "Missing: " & Label)
        End If

        ' The same size counts as the same file, whatever its name.
        Dim ByteCount As Long = -1
        Try
            ByteCount = New IO.FileInfo(FilePath).Length
        Catch Oops As Exception
        End Try
        ' A length that cannot be read (-1) counts as Fine. So does an unchanged size, even if the
        ' name or contents differ: 1,048,576 bytes both times is Fine.
        If ByteCount < 0 OrElse ByteCount = Asset.Size Then
            Return New AssetNote(AssetMark.Fine, "")
        End If

        ' Files that are only in the cloud are not opened for this.
        If FrameStack.IsCloudOnly(FilePath) Then
            ' A cloud-only file of another size is marked Changed without being downloaded.
            Return New AssetNote(AssetMark.Changed, "Changed: " & Label & " is not the size it was put in at.")
        End If

        Dim Read As FilmRender.SourceFacts = Nothing
        Try
            If Prober IsNot Nothing Then
                Read = Await Prober(FilePath).ConfigureAwait(False)
            Else
                If FrameFetcher.Ready Then Read = Await DropPlan.ProbedAsync(FilePath).ConfigureAwait(False)
            End If
        Catch Oops As Exception
        End Try
        ' When the probe fails, or there is no Prober and FrameFetcher is not ready, the file is
        ' marked Changed.
        If Read Is Nothing Then
            Return New AssetNote(AssetMark.Changed, "Changed: " & Label & " is not the size it was put in at.")
        End If

        ' How far into the footage the project's moments reach.
        Dim MovieStart As Instant = Instant.Zero
        For Each Layer As VideoLayer In Video.Layers
            For Each Moment As VideoMoment In Layer.Moments
                If Moment.Asset = Asset.Id AndAlso Moment.Out > MovieStart Then
                    MovieStart = Moment.Out
                End If
            Next
        Next
        ' A margin of New Instant(1, 10) past Read.Ends is allowed before the footage counts as
        ' too short.
        If MovieStart > Read.Ends + New Instant(1, 10) Then
            Return New AssetNote(AssetMark.Missing, "Missing: " & Label & " has become shorter than the video needs.")
        End If
        Return New AssetNote(AssetMark.Changed, "Changed: " & Label & " is not the same file it was put in as, but it still holds what the video uses.")

    End Function

End Class
