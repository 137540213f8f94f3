' Stops and unregisters a torrent entry, fetches torrent metadata from a magnet link, and merges a
' magnet's announce URLs into a torrent's tracker list. Removal waits on the shared Door gate so
' only one removal runs at a time, and it touches the Entries map only under Lock. If the engine
' still holds the manager after removal, the entry is put back. Metadata fetching keeps the
' Fetching count raised while it runs and returns an empty pair on any failure.
Option Strict On
Option Explicit On
Imports System.Threading
Imports MonoTorrent
Imports MonoTorrent.Client
Imports MonoTorrent.Trackers
Partial Public NotInheritable Class Torrenting

    Private Shared Async Function LetGoForAcceptAsync(Where As String) As Task(Of String)
        Await Door.WaitAsync().ConfigureAwait(False)
        Try
            Dim ThisOne As Entry = Nothing
            SyncLock Lock
                ' An entry that is not registered gives "", the same result as a successful
                ' removal.
                If Not Entries.TryGetValue(Where, ThisOne) Then Return ""
                Entries.Remove(Where)
            End SyncLock
            ThisOne.Stopped = True
            Dim WhatHappened As String = ""
            Try
                Await ThisOne.Manager.StopAsync(TimeSpan.FromSeconds(5)).ConfigureAwait(False)
            Catch Whatever As Exception
                WhatHappened = Whatever.Message
            End Try
            Dim ThisEngine As ClientEngine = CurrentEngine
            Try
                If ThisEngine IsNot Nothing Then Await ThisEngine.RemoveAsync(ThisOne.Manager, RemoveMode.CacheDataOnly).ConfigureAwait(False)
            Catch Whatever As Exception
                ' Only the first error is kept, so a stop failure wins over a later removal
                ' failure.
                If WhatHappened = "" Then WhatHappened = Whatever.Message
            End Try
            If ThisEngine IsNot Nothing AndAlso ThisEngine.Torrents.Any(Function(Candidate) Candidate Is ThisOne.Manager) Then ' Is it still in the engine?
                If WhatHappened = "" Then WhatHappened = "it is still in the engine"
                ' The flag is cleared and the entry re-registered, so it stays tracked and the
                ' caller gets a non-empty message.
                ThisOne.Stopped = False
                SyncLock Lock
                    Entries(Where) = ThisOne
                End SyncLock
                Return WhatHappened
            End If
            Return ""
        Catch Whatever As Exception
            Return Whatever.Message
        Finally
            Door.Release()
        End Try
    End Function

    Public Shared Async Function FindOutAsync(Magnet As String, Token As CancellationToken) As Task(Of KeyValuePair(Of Torrent, Byte()))
        ' A non-empty reason means fetching is held, so the call starts network listening, reports
        ' the reason and gives an empty pair without fetching.
        Dim Why As String = HeldWhy()
        If Why <> "" Then
            ListenForNetwork()
            Say(Why, True)
            Return New KeyValuePair(Of Torrent, Byte())(Nothing, Nothing)
        End If
        ' The counter stays raised for the whole fetch and is lowered in Finally, even on failure
        ' or cancellation.
        Interlocked.Increment(Fetching)
        Try
            ' The linked source cancels on the caller's token, on FetchStopToken, or once
            ' FindingTimeout passes.
            Using CurrentToken As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Token, FetchStopToken())
                CurrentToken.CancelAfter(FindingTimeout)
                Dim WhatWeGot As Byte() = Await MetadataFetcher(Magnet, CurrentToken.Token).ConfigureAwait(False)
                Dim Recipe As Torrent = If(WhatWeGot Is Nothing, Nothing, RecipeFrom(WhatWeGot))
                ' Missing bytes and bytes that do not parse both give the same empty pair.
                If Recipe Is Nothing Then Return New KeyValuePair(Of Torrent, Byte())(Nothing, Nothing)
                Return New KeyValuePair(Of Torrent, Byte())(Recipe, WhatWeGot)
            End Using
        Catch
            ' Any exception, cancellation included, ends here, so callers must check Key for
            ' Nothing.
            Return New KeyValuePair(Of Torrent, Byte())(Nothing, Nothing)
        Finally
            Interlocked.Decrement(Fetching)
        End Try
    End Function

    Public Shared Async Function SpreadTrackersAsync(Manager As TorrentManager, Magnet As String) As Task
        Try
            If Manager.TrackerManager.Private Then Exit Function ' Bail out if it's private
            Dim CollectedAll As New List(Of Uri)
            Dim ThoseUrls As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim EveryTracker As New List(Of ITracker) ' Mappings
            For Each Level As TrackerTier In Manager.TrackerManager.Tiers
                For Each Contact As ITracker In Level.Trackers
                    EveryTracker.Add(Contact)
                    ' URLs are compared case-insensitively by absolute form, and first-seen order
                    ' is kept.
                    If ThoseUrls.Add(Contact.Uri.AbsoluteUri) Then CollectedAll.Add(Contact.Uri)
                Next
            Next
            If Magnet <> "" Then ' find out what trackers it has
                For Each This As String In MagnetLink.Parse(Magnet).AnnounceUrls
                    Dim These As Uri = Nothing
                    ' Announce URLs that are not valid absolute URIs are skipped.
                    If Uri.TryCreate(This, UriKind.Absolute, These) Then
                        If ThoseUrls.Add(These.AbsoluteUri) Then CollectedAll.Add(These)
                    End If
                Next
            End If
            ' Example: 3 tiers, 3 trackers and 3 unique URLs means nothing needs rebuilding.
            If Manager.TrackerManager.Tiers.Count = CollectedAll.Count AndAlso EveryTracker.Count = CollectedAll.Count Then Exit Function ' Close enough
            ' Every existing tracker is removed, then the merged URLs are added back in collected
            ' order.
            For Each This As ITracker In EveryTracker
                Await Manager.TrackerManager.RemoveTrackerAsync(This).ConfigureAwait(False)
            Next
            For Each This As Uri In CollectedAll
                Await Manager.TrackerManager.AddTrackerAsync(This).ConfigureAwait(False)
            Next
        Catch
        End Try
    End Function

End Class
