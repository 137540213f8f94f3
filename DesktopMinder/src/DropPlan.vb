Imports System.Globalization

''' <summary>Works out, without doing it, what dropping files onto a layer
''' would change: the link records to write, the new assets and moments as
''' one <see cref="DropStep"/>, and the ghosts to draw for the drop.</summary>
Public NotInheritable Class DropPlan

    Private _Writes As New List(Of LinkWrite)
    Private _Ghosts As New List(Of GhostBlock)
    Private _Uses As New List(Of String)
    Private _InTheCloud As New List(Of String)
    Public Property Unknown As Integer = 0
    Private _Why As String = ""
    Private _Doing As DropStep = Nothing

    ' What was measured of each file already probed, keyed on the file,
    ' its length and the time it was last written, so a file that has not
    ' changed is not measured a second time.
    Private Shared ReadOnly Facts As New Dictionary(Of String, FilmRender.SourceFacts)

    ''' <summary>Why the drop was refused, or "" if it was not.</summary>
    Public ReadOnly Property Why As String
        Get
            Return _Why
        End Get
    End Property

    ''' <summary>The step that does the drop, or Nothing.</summary>
    Public ReadOnly Property Doing As DropStep
        Get
            Return _Doing
        End Get
    End Property

    Public ReadOnly Property Writes As List(Of LinkWrite)
        Get
            Return _Writes
        End Get
    End Property

    Public ReadOnly Property Ghosts As List(Of GhostBlock)
        Get
            Return _Ghosts
        End Get
    End Property

    Public ReadOnly Property Uses As List(Of String)
        Get
            Return _Uses
        End Get
    End Property

    Public ReadOnly Property InTheCloud As List(Of String)
        Get
            Return _InTheCloud
        End Get
    End Property

    Public ReadOnly Property Ok As Boolean
        Get
            Return Why = ""
        End Get
    End Property

    Private Sub New()
    End Sub

    Private Shared Function Refusal(Words As String) As DropPlan
        ' A fresh plan that holds only the reason: no writes, no ghosts and no step.
        Return New DropPlan With {._Why = Words}
    End Function

    ' What makes a file worth knowing twice: the same file, with the same
    ' length and the same time it was last written. "" if it is not there.
    Private Shared Function KeyOf(FullPath As String) As String
        Try
            Dim Into As New IO.FileInfo(FullPath)
            If Not Into.Exists Then Return ""
            ' The key is the upper-cased full path, the length and the last write ticks. A file
            ' that is rewritten gets a new key, so its old facts are never returned.
            Return Into.FullName.ToUpperInvariant() & "|" &
                   Into.Length.ToString(CultureInfo.InvariantCulture) & "|" &
                   Into.LastWriteTimeUtc.Ticks.ToString(CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' Any failure gives "", which Cached and Know both treat as a file that cannot be
            ' cached.
            Return ""
        End Try
    End Function

    ''' <summary>Gives back what was measured of FullPath already, or
    ''' Nothing if it was never measured or the file has changed since.</summary>
    Public Shared Function Cached(FullPath As String) As FilmRender.SourceFacts
        Dim At = KeyOf(FullPath)
        If At = "" Then Return Nothing
        SyncLock Facts
            Dim Into As FilmRender.SourceFacts = Nothing
            If Facts.TryGetValue(At, Into) Then Return Into
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Remembers what was measured of FullPath.</summary>
    Public Shared Sub Know(FullPath As String, Said As FilmRender.SourceFacts)
        Dim At = KeyOf(FullPath)
        If At = "" OrElse Said Is Nothing Then Return
        SyncLock Facts
            ' Past 500 files the cache starts over, so it never grows
            ' without end.
            If Facts.Count > 500 Then Facts.Clear()
            Facts(At) = Said
        End SyncLock
    End Sub

    ''' <summary>Measures the dropped Paths in the background, so that they
    ''' are known by the time they are used. Files already known, gone or
    ''' only in the cloud are skipped.</summary>
    Public Shared Sub Learn(Paths As IEnumerable(Of String))
        For Each One In Paths
            Try
                ' Already known is no work.
                If Cached(One) IsNot Nothing Then Continue For
                ' Gone or cloud-only is nothing that can be measured.
                If Not IO.File.Exists(One) OrElse FrameStack.IsCloudOnly(One) Then
                    Continue For
                End If
                ' Without the converter nothing can be measured.
                If Not FenreVel.VideoConvert.Ready Then Exit For
                Dim File = One
                ' The task is not awaited. Its result reaches later plans only through Know and
                ' Cached.
                Task.Run(Function() ProbedAsync(File))
            Catch ex As Exception
            End Try
        Next
    End Sub

    ' Whether the two folders are, written one way or another, the
    ' same folder.
    Private Shared Function SameFolder(A As String, B As String) As Boolean
        Try
            ' Trailing separators are trimmed so that a folder path with or without one compares
            ' equal.
            Return String.Equals(IO.Path.GetFullPath(A).TrimEnd(IO.Path.DirectorySeparatorChar),
                                 IO.Path.GetFullPath(B).TrimEnd(IO.Path.DirectorySeparatorChar),
                                 StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Whether the two footages are the same file.
    Private Shared Function SamePlace(A As String, B As String) As Boolean
        Try
            Return String.Equals(IO.Path.GetFullPath(A), IO.Path.GetFullPath(B),
                                 StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' The number the video hands out next for ids with this prefix.
    Private Shared Function NextNumber(Video As VideoProject, Prefix As String) As Integer
        ' NextId must give the prefix followed by digits, for example "a12" gives 12. Anything
        ' else makes CInt throw.
        Return CInt(Video.NextId(Prefix).Substring(Prefix.Length))
    End Function

    ' The nearest of the usual frame rates, so a clip of 23.976 frames
    ' does not give the video an odd rate.
    Private Shared Function Snapped(Rate As Instant) As Instant
        ' Best starts as the measured rate, so with no choices the rate is kept. On a tie the
        ' first choice wins.
        Dim Best = Rate
        Dim Margin = Double.MaxValue
        For Each Choice In FrameRates.Choices
            Dim One = FrameRates.Of_(Choice)
            Dim Gap = Math.Abs(One.Seconds - Rate.Seconds)
            If Gap < Margin Then Margin = Gap : Best = One
        Next
        Return Best
    End Function

    ' A size rounded up to an even number of pixels, as 4:2:0 needs.
    Private Shared Function Even(Size As Integer) As Integer
        ' Size And 1 is 1 only for an odd size: 1079 becomes 1080, and 1080 stays 1080.
        Return Size + (Size And 1)
    End Function

    ' Refuses the drop, keeping what was already noted on the plan but
    ' writing nothing.
    Private Shared Function Refusal(Words As String, Into As DropPlan) As DropPlan
        Into._Why = Words
        ' The writes are cleared but InTheCloud is kept, so the caller still learns which files to
        ' bring down.
        Into.Writes.Clear()
        Return Into
    End Function

    ' One dropped file and what the plan makes of it.
    Private NotInheritable Class Item
        Public Dropped As String = ""          ' The file that was dropped
        Public Target As String = ""           ' The footage it stands for
        Public Asset As VideoAsset             ' The asset it goes in as
        Public IsNew As Boolean                ' Whether that asset is new
        Public Link As LinkWrite               ' The link to write for it
        Public Facts As FilmRender.SourceFacts ' What was measured of it
    End Class

    ''' <summary>Measures the file FullPath, or gives back what is already
    ''' known of it, and remembers the result. Nothing if the file cannot
    ''' be read.</summary>
    Public Shared Async Function ProbedAsync(FullPath As String) As Task(Of FilmRender.SourceFacts)
        ' A file that is already known need not be looked at.
        Dim Known = Cached(FullPath)
        If Known IsNot Nothing Then Return Known
        ' This cannot be cancelled, and it may go on off the calling thread, which is why Know
        ' locks. A file that fails to measure is not remembered, so it is tried again next time.
        Dim Probed = Await FilmRender.ProbeAsync(FullPath, Threading.CancellationToken.None).ConfigureAwait(False)
        If Probed IsNot Nothing Then Know(FullPath, Probed)
        Return Probed
    End Function

    ''' <summary>Plans dropping Files onto layer Layer of Video at Frame.
    ''' Folder is the folder of the project, "" if it has none. PathOf gives
    ''' the file an asset stands for. Prober measures a file (by default
    ''' ProbedAsync, or only what is cached when Quick). SnapWithin is how
    ''' many frames the drop may move to meet an edge or the Playhead. The
    ''' first clip with a picture sets the frame and rate of the video when
    ''' nothing has set them yet.</summary>
    Public Shared Async Function PlanAsync(Video As VideoProject, Folder As String,
                                           PathOf As Func(Of VideoAsset, String),
                                           Files As IEnumerable(Of String), Layer As Integer,
                                           Frame As Long,
                                           Optional Prober As Func(Of String, Task(Of FilmRender.SourceFacts)) = Nothing,
                                           Optional SnapWithin As Long = 0,
                                           Optional Playhead As Long = -1,
                                           Optional Quick As Boolean = False) As Task(Of DropPlan)
        If Video Is Nothing Then Return Refusal("There is no video.")
        If Layer < 0 OrElse Layer >= Video.Layers.Count Then
            Return Refusal("Drop it on one of the layers.")
        End If
        ' Files of Nothing counts as empty, and blank entries are dropped before anything is
        ' checked.
        Dim Named = If(Files, Array.Empty(Of String)()).Where(Function(One) Not String.IsNullOrWhiteSpace(One)).ToList()
        If Named.Count = 0 Then Return Refusal("Nothing to put on a layer.")

        ' This must be read before the default prober is filled in. A prober the caller gives
        ' skips the converter check further down.
        Dim AtInstance = Prober IsNot Nothing

        ' How a file is measured. Quick reads only what is known already
        ' and never opens a file.
        If Prober Is Nothing Then
            If Quick Then
                Prober = Function(One) Task.FromResult(Cached(One))
            Else
                Prober = AddressOf ProbedAsync
            End If
        End If

        Dim Result As New DropPlan
        ' In Visual Basic a Folder of Nothing equals "", so it also counts as no folder.
        Dim OnThePC = Not Folder = "" AndAlso IO.Directory.Exists(Folder)
        Dim BuildName = If(Video.BuildName, "Build.mp4")
        Dim Picked As New List(Of Item)

        ' The names given out in this drop, so no two new links share one.
        Dim Taken As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Taken once and counted on locally, so each new asset in this drop gets its own id.
        Dim FirstAsset = NextNumber(Video, "a")

        For Each One In Named
            ' The trim keeps the name of a folder path that ends in a separator.
            Dim What = IO.Path.GetFileName(One.TrimEnd(IO.Path.DirectorySeparatorChar))
            Try
                ' One folder, missing file or bad file refuses the whole drop, not just that file.
                If IO.Directory.Exists(One) Then
                    If Document_VideoProject.ClaimsFolder(One) Then
                        Return Refusal(What & " is another video, and one video inside another comes later.")
                    End If
                    Return Refusal(What & " is a folder, and only films and sounds can be put on a layer.")
                End If
                If Not IO.File.Exists(One) Then Return Refusal(What & " is not there.")
            Catch ex As Exception
                Return Refusal(What & " cannot be looked at.")
            End Try
            Dim Item As New Item With {.Dropped = One, .Target = One}
            ' A link file stands for the footage it points to.
            Dim Followed As Reference.Resolution
            If Reference.Names(One) Then
                Followed = Reference.Resolve(One, False, False, Nothing)
                If Not Followed.Found Then
                    Return Refusal("Missing: " & System.Text.RegularExpressions.Regex.Replace(What, "\.dmref", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase) &
                                   " (the link cannot find its footage).")
                End If
                Item.Target = Followed.Path
            End If

            Dim NowWhat = IO.Path.GetFileName(Item.Target)
            If FenreVel.FileKinds.KindOf(Item.Target, False) = FenreVel.FileKind.Picture Then
                Return Refusal(NowWhat & " is a still picture, and pictures on a layer come later.")
            End If
            ' A file in the video's own folder may be one of its assets
            ' already, or one of the video's own files.
            Dim OwnFile = OnThePC AndAlso SameFolder(IO.Path.GetDirectoryName(One), Folder)
            If OwnFile AndAlso AssetFiles.IsOwn(Folder, What, BuildName) Then
                Return Refusal(What & " is the video's own, and is not footage.")
            End If
            If OnThePC AndAlso
               SamePlace(Item.Target, IO.Path.Combine(Folder, BuildName)) Then
                Return Refusal("A video never uses its own film.")
            End If
            If OwnFile Then Item.Asset = Video.Assets.FirstOrDefault(Function(A) String.Equals(A.Name, What, StringComparison.OrdinalIgnoreCase))
            ' Look whether an asset already stands for this footage.
            If Item.Asset Is Nothing AndAlso Not Quick AndAlso Not PathOf Is Nothing Then
                For Each HaveThis In Video.Assets
                    Dim Matching As String = ""
                    Try
                        Matching = PathOf(HaveThis)
                    Catch ex As Exception
                    End Try
                    If Not Matching = "" AndAlso SamePlace(Matching, Item.Target) Then
                        Item.Asset = HaveThis
                        Exit For
                    End If
                Next
            End If
            ' Footage that is only in the cloud cannot be measured yet.
            If FrameStack.IsCloudOnly(Item.Target) Then
                ' This is noted before refusing, so the refusal below must be the one that keeps
                ' the plan.
                Result.InTheCloud.Add(Item.Target)
                Return Refusal(NowWhat & " is in the cloud and not on this PC yet. " &
                               "It is being brought down; drop it again in a moment.", Result)
            End If

            Dim Facts As FilmRender.SourceFacts = Nothing
            If Not Quick AndAlso Not AtInstance AndAlso Not FenreVel.VideoConvert.Ready Then
                Return Refusal("Needs " & FenreVel.VideoConvert.Missing)
            End If
            Facts = Await Prober(Item.Target)
            If Facts Is Nothing Then
                ' Quick knows only what was measured before; a file not
                ' measured yet is counted and drawn without a length.
                If Quick Then
                    Result.Unknown += 1
                    Picked.Add(Item)
                    Continue For
                End If
                Return Refusal("Cannot read " & NowWhat & ".")
            End If
            If Not Facts.HasPicture AndAlso Not Facts.HasSound Then
                Return Refusal(NowWhat & " has no picture or sound that can be used.")
            End If
            ' Zero or negative length. With a picture it is taken to be a still picture.
            If Facts.Ends - Facts.Start <= Instant.Zero Then
                Return Refusal(If(Facts.HasPicture, NowWhat & " is a still picture, and pictures on a layer come later.",
                                  NowWhat & " has no length."))
            End If
            Item.Facts = Facts
            ' The same footage dropped twice in one drop shares one asset.
            Dim PlayedAgain = Picked.FirstOrDefault(Function(E) E.Asset IsNot Nothing AndAlso SamePlace(E.Target, Item.Target))
            If Item.Asset Is Nothing AndAlso PlayedAgain IsNot Nothing Then
                Item.Asset = PlayedAgain.Asset
            End If
            If Item.Asset Is Nothing Then
                ' A file in the folder is its own asset; one from elsewhere
                ' gets a link that points to it.
                Dim AssetName As String
                If OwnFile Then
                    AssetName = What
                Else
                    ' A link already in the folder for this footage is reused, so no new link is
                    ' written.
                    Dim Known = If(OnThePC, AssetFiles.Existing(Folder, Item.Target), "")
                    If Not Known = "" Then
                        AssetName = Known
                    Else
                        AssetName = AssetFiles.NameFor(Item.Target, If(Folder, ""), Taken)
                        ' The length is written in seconds with up to three decimals, in invariant
                        ' culture: 12.5 seconds gives "12.5", and 3 gives "3".
                        Item.Link = New LinkWrite(AssetName, Item.Target,
                                                  (Facts.Ends - Facts.Start).Seconds.ToString(
                                                      "0.###", CultureInfo.InvariantCulture))
                    End If
                End If
                Item.Asset = Facts.AsAsset("a" & FirstAsset.ToString(CultureInfo.InvariantCulture), AssetName)
                Item.IsNew = True
                FirstAsset += 1
            End If
            Picked.Add(Item)
        Next

        Dim videoNow = Video
        ' The first measured clip with a picture, in the order dropped.
        Dim somethingMoving = Picked.FirstOrDefault(Function(E) E.Facts IsNot Nothing AndAlso E.Facts.HasPicture)
        ' The first clip with a picture sets the frame and the rate of a
        ' video that has none set yet.
        Dim setsFrame = False, setsRate = False
        Dim ToRate = Video.Rate
        If Not somethingMoving Is Nothing Then
            If Video.FrameSetBy = "" AndAlso somethingMoving.Facts.Width > 0 AndAlso somethingMoving.Facts.Height > 0 Then
                setsFrame = True
                videoNow = videoNow.WithFrame(Even(somethingMoving.Facts.Width), Even(somethingMoving.Facts.Height), "FirstClip")
            End If

            ' The rate is only taken from the clip while the video has no moments yet, since
            ' moments already there were placed at the old rate.
            If Video.RateSetBy = "" AndAlso Not Video.HasMoments AndAlso somethingMoving.Facts.Rate > Instant.Zero Then
                ToRate = Snapped(somethingMoving.Facts.Rate)
                setsRate = True
                videoNow = videoNow.WithRate(ToRate, "FirstClip")
            End If
        End If

        ' The new assets, and the moments for each clip.
        Dim newOnes = Picked.Where(Function(E) E.IsNew).Select(Function(E) E.Asset).ToList()
        ' The new assets go in before timing, so RateDiffers and StretchOf below can see them.
        videoNow = videoNow.WithAssets(Video.Assets.Concat(newOnes))

        Dim nextMoment = NextNumber(Video, "m")
        Dim createdMoments As New List(Of VideoMoment)
        Dim frameStretches As New List(Of Long)
        For Each E In Picked
            If E.Facts Is Nothing Then
                ' A Nothing and a 0 keep createdMoments and frameStretches in step, index for
                ' index, with Picked.
                createdMoments.Add(Nothing) : frameStretches.Add(0)
                Continue For
            End If
            Dim Time = If(MomentVerbs.RateDiffers(videoNow, E.Asset), videoNow.OtherRates, MomentTiming.Rate)
            Dim placed As New VideoMoment("m" & nextMoment.ToString(CultureInfo.InvariantCulture),
                                      E.Asset.Id, E.Facts.Start, VideoFolder.WholeFrames(E.Facts), Instant.Zero,
                                      E.Facts.HasPicture, E.Facts.HasSound, Time, Nothing)
            nextMoment += 1
            createdMoments.Add(placed)
            ' At least one frame, so every clip moves the next one along and no two measured clips
            ' share a start.
            frameStretches.Add(Math.Max(1L, Planner.EndFrame(placed, Planner.StretchOf(videoNow, placed), videoNow.Rate)))
        Next

        Dim rateChanges As Boolean = setsRate AndAlso ToRate <> Video.Rate
        ' A negative Frame is taken as 0.
        Dim where As Long = Math.Max(0, Frame)
        ' When the rate changes, the drop frame is moved into the new rate by way of time: frame
        ' 50 at 25 frames a second is 2 seconds, which is frame 60 at 30 frames a second.
        If rateChanges AndAlso Video.Rate > Instant.Zero Then where = (New Instant(Math.Max(0, Frame), 1) / Video.Rate * videoNow.Rate).Rounded()
        ' This is the drop's whole length in frames: clips of 50 and 75 frames give 125.
        Dim dropEnd = frameStretches.Sum()
        If SnapWithin > 0 Then
            ' The edges the drop may snap to. When the rate changes, the
            ' old edges no longer hold, and only the start is left.
            Dim magnets As New List(Of Long)
            If Not rateChanges Then
                magnets.AddRange(MomentVerbs.SnapFrames(Video, Nothing))
            Else
                ' Frame 0 holds at any rate, so it stays a magnet.
                magnets.Add(0)
            End If
            If Playhead >= 0 Then
                ' The playhead is moved into the new rate the same way as the drop frame.
                If rateChanges AndAlso Video.Rate > Instant.Zero Then
                    magnets.Add((New Instant(Playhead, 1) / Video.Rate * videoNow.Rate).Rounded())
                Else
                    magnets.Add(Playhead)
                End If
            End If
            ' The start of the drop snaps first, to the nearest edge.
            Dim bestFree As Long = -1L
            For Each M In magnets
                ' The comparison is strict, so on a tie the first magnet found wins.
                If Math.Abs(M - where) <= SnapWithin Then
                    If bestFree < 0 OrElse Math.Abs(M - where) < Math.Abs(bestFree - where) Then bestFree = M
                End If
            Next
            Dim bestTail As Long = -1L
            ' Failing that, the end of the drop snaps, as long as the start
            ' does not go before the first frame.
            If bestFree >= 0 Then
                where = bestFree
            Else
                For Each M In magnets
                    ' Failing a start snap, the end of the drop snaps. For example, with the drop
                    ' at 90, 125 frames long, a magnet at 220 and SnapWithin 10, the end at 215 is
                    ' 5 away, so the drop moves to 95. A magnet closer to 0 than the drop's length
                    ' is skipped, so the start never goes below frame 0.
                    If M - dropEnd >= 0 AndAlso Math.Abs(M - (where + dropEnd)) <= SnapWithin Then
                        If bestTail < 0 OrElse Math.Abs(M - (where + dropEnd)) < Math.Abs(bestTail - (where + dropEnd)) Then bestTail = M
                    End If
                Next
                If bestTail >= 0 AndAlso bestTail - dropEnd >= 0 Then where = bestTail - dropEnd
            End If
        End If

        Dim inLayer = Video.Layers(Layer).Id
        Dim placedHere As New List(Of PlacedMoment)
        Dim wasHere = where
        For index = 0 To Picked.Count - 1
            ' A clip not measured yet is drawn without a length.
            If createdMoments(index) Is Nothing Then
                ' A clip not measured yet is drawn with no width and does not move the clips after
                ' it.
                Result.Ghosts.Add(New GhostBlock(Layer, wasHere, wasHere, True, True))
                Continue For
            End If

            ' Each clip starts where the one before it ends.
            Dim setInTheLine = createdMoments(index).Changed(, , New Instant(wasHere, 1) / videoNow.Rate)
            placedHere.Add(New PlacedMoment(inLayer, setInTheLine))
            Result.Ghosts.Add(New GhostBlock(Layer, wasHere, wasHere + frameStretches(index),
                                       setInTheLine.Picture, setInTheLine.Sound))
            wasHere += frameStretches(index)
            ' Uses and Writes get only measured clips, and Writes only where a new link is needed.
            Result.Uses.Add(Picked(index).Target)
            If Not Picked(index).Link Is Nothing Then Result.Writes.Add(Picked(index).Link)
        Next
        ' With any file not measured in Quick, the plan is only for drawing: Why stays "" so Ok is
        ' True, but Doing stays Nothing.
        If Result.Unknown > 0 Then Return Result

        Dim title = If(Picked.Count = 1, "Dropped " & LayerRows.NameOf_(Picked(0).Asset),
                       "Dropped " & Picked.Count.ToString(CultureInfo.InvariantCulture) & " clips")
        Dim plan = New DropStep(newOnes, placedHere, title)
        If setsFrame Then
            plan.SetsFrame = True
            plan.FromWidth = Video.Width : plan.FromHeight = Video.Height
            plan.FromFrameSetBy = Video.FrameSetBy
            plan.ToWidth = videoNow.Width : plan.ToHeight = videoNow.Height
        End If
        If setsRate Then
            plan.SetsRate = True
            plan.FromRate = Video.Rate : plan.FromRateSetBy = Video.RateSetBy
            plan.ToRate = ToRate
        End If
        ' Try the step on the video; a step that cannot be done is refused.
        Dim applied = plan.Apply(Video)
        If Not applied.Succeeded Then
            Result._Why = applied.Why
            Result.Writes.Clear()
            Return Result
        End If
        Result._Doing = plan
        Return Result
    End Function
End Class
