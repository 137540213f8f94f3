Partial Public NotInheritable Class VideoEditSession

    ''' <summary> The footage files this session has pinned. </summary>
    Public ReadOnly Property PinnedPaths As IReadOnlyList(Of String)
        Get
            ' A copy is taken under the lock, so callers can walk the list without holding it.
            SyncLock Pinned
                Return Pinned.ToList
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Paths that differ only in case are recorded once.
    ''' </summary>
    Private ReadOnly Pinned As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Pins the given footage files.
    ''' </summary>
    Public Sub Keep(Paths As IEnumerable(Of String))
        For Each Pin As String In Paths
            ' Only paths that Pinning.Keep accepted are recorded, so only those are released
            ' later.
            If Not Pinning.Keep(Pin) Then Continue For
            SyncLock Pinned
                Pinned.Add(Pin)
            End SyncLock
        Next
    End Sub

    ''' <summary>
    ''' Pins, in the background, the footage files that the project's moments use.
    ''' </summary>
    Public Sub KeepFootage()
        If Disposed Then
            Exit Sub
        End If
        Dim WithTheOutputs As VideoProject = Edits_.Current
        ' Only assets that some moment uses are pinned. Unused assets are left alone.
        Dim AssetNames As New HashSet(Of String)
        For Each Layer As VideoLayer In WithTheOutputs.Layers
            For Each Moment As VideoMoment In Layer.Moments
                AssetNames.Add(Moment.Asset)
            Next
        Next
        If AssetNames.Count = 0 Then
            Exit Sub
        End If
        Dim Assets As List(Of VideoAsset) = WithTheOutputs.Assets.Where(Function(A) AssetNames.Contains(A.Id)).ToList()
        ' Finding the files may take a while, so it is done in the background.
        Task.Run(Sub()
                     For Each Piece As VideoAsset In Assets
                         Try
                             Dim MediaPath As String = PathOf(Piece)
                             If MediaPath <> "" AndAlso Not Disposed Then
                                 Keep({MediaPath})
                             End If
                         Catch Oops As Exception
                         End Try
                     Next
                 End Sub)
    End Sub

    ''' <summary>
    ''' Releases the pinned footage files.
    ''' </summary>
    Private Sub LetGoOfFootage()
        Dim Releasing As List(Of String)
        SyncLock Pinned
            ' The set is copied and cleared under the lock, and the releases happen outside it. A
            ' second call finds nothing to release.
            Releasing = Pinned.ToList
            Pinned.Clear()
        End SyncLock
        If Releasing.Count = 0 Then Exit Sub
        Dim Let_Go As Action = Sub()
                                   For Each Pin As String In Releasing
                                       Pinning.Release(Pin)
                                   Next
                               End Sub
        ' _IsPlain is read at disposal time, so a film converted during the session waits for its
        ' renders.
        If _IsPlain Then
            Let_Go.Invoke()
        Else
            ' A project's files are released only once its queued renders are done.
            RenderQueue.WhenDone(_Path, Let_Go)
        End If
    End Sub

End Class
