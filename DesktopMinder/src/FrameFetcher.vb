Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Reads a film's pictures the way <see cref="PlayerForm"/> shows
''' them: the decoded picture at each time, together with the exact
''' instant it is shown, carried as one <see cref="FrameStretch"/>. It
''' runs <c>ffmpeg</c> through <see cref="FfmpegPipe.RunAsync"/> under
''' <c>FenreVel.VideoConvert.Tool</c>. The film's start, end and frame
''' rate come from <c>ffprobe</c> under <c>FenreVel.VideoConvert.Prober</c>.
'''
''' One run reads a band of the film around the asked time. The
''' <c>showinfo</c> filter reports the timestamp of every decoded and
''' every kept picture, so the times come with the pictures. Decoded
''' stretches stay in a cache that is bounded by a byte budget and is
''' dropped when a film's file changes or goes away.
''' </summary>
Public NotInheritable Class FrameFetcher

    Public Const StretchFrames As Integer = 30

    ' The fetcher the program shares, keeping up to 256 MiB of pictures.
    Public Shared ReadOnly Common As New FrameFetcher(268435456L)

    ' The farthest a stretch reaches on each side of its time, in seconds.
    Private Shared ReadOnly LongestReach As New Instant(1L, 2L)
    ' What a stretch assumes when the film reports no rate at all.
    Private Shared ReadOnly UsualRate As New Instant(30L, 1L)
    ' How far past the asked time a single still is read.
    Private Shared ReadOnly Slack As New Instant(1L, 10L)

    ' A box large enough that a still keeps the film's own size.
    Private Shared ReadOnly NoCap As New Size(100000, 100000)

    ' Runs try hardware decoding first. Once a hardware run fails where
    ' a software run succeeds, hardware decoding is not tried again.
    Private Shared Hardware As Boolean = True

    ''' <summary>Lines of the form
    ''' <c>[Parsed_showinfo_0 @ ...] config in time_base: 1/1000</c>,
    ''' which give the time base of each <c>showinfo</c> filter: the first
    ''' one before the trim, the second one after it.</summary>
    Private Shared ReadOnly BaseLine As New Regex(
        "\[Parsed_showinfo_(\d) @ [^\]]*\] config in time_base: (\d+)/(\d+)",
        RegexOptions.Compiled)

    ''' <summary>Lines of the form
    ''' <c>[Parsed_showinfo_1 @ ...] n:  123 pts:  123456 ...</c>, which give
    ''' the timestamp of each picture in its filter's time base.</summary>
    Private Shared ReadOnly FrameLine As New Regex(
        "\[Parsed_showinfo_(\d) @ [^\]]*\] n:\s*\d+\s+pts:\s*(-?\d+)",
        RegexOptions.Compiled)

    ''' <summary>How far a stretch reaches on each side of its time: half
    ''' of <see cref="StretchFrames"/> frames at the film's rate, but never
    ''' more than <see cref="LongestReach"/>.</summary>
    Friend Shared Function ReachFor(ByVal Rate As Instant) As Instant
        ' A zero rate would divide by zero below, so 30 frames per second is assumed.
        If Rate <= Instant.Zero Then Rate = UsualRate
        ' Fifteen frames, half a stretch: at 60 frames per second the reach is 0.25 s; at 25 it
        ' would be 0.6 s and is cut to 0.5 s.
        Dim Reach As Instant = New Instant(30L, 2L) / Rate
        If Not (Reach < LongestReach) Then Return LongestReach
        Return Reach
    End Function

    ' What ffprobe reported about a film: its start, its end, when its
    ' first picture is shown, and its average frame rate.
    Private Structure Bounds
        Public First As Instant
        Public Last As Instant
        Public Picture As Instant
        Public Rate As Instant
        Public Stamp As String
        Public Read As Boolean
    End Structure

    ' The bounds read so far, by film.
    Private ReadOnly Facts As New Dictionary(Of String, Bounds)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>A film file's size and time of last change, so that bounds
    ''' read before a file changed are read again.</summary>
    Private Shared Function StampOf(ByVal Film As String) As String
        ' Size and last-write time together; a change in either makes the stamp differ and forces
        ' a new probe.
        Try
            Dim Info As New FileInfo(Film)
            Return Info.Length.ToString() & "|" & Info.LastWriteTimeUtc.Ticks.ToString()
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>One fetch in flight: the film it reads, the way to stop
    ''' it, and whether what it reads is stale.</summary>
    Private NotInheritable Class Watch
        ''' <summary>
        ''' Spoiled is only read and written under the Kept_ lock.
        ''' </summary>
        Public Film As String = ""
        Public Halt As CancellationTokenSource = Nothing
        Public Spoiled As Boolean = False
    End Class

    Private ReadOnly Budget As Long

    ' The kept stretches, most recently used first.
    Private ReadOnly Kept_ As New LinkedList(Of FrameStretch)

    ' The fetches running now.
    Private ReadOnly Watching As New List(Of Watch)

    Public Sub New(ByVal Budget As Long)
        ' A budget of zero or less becomes one byte, which still keeps the newest stretch.
        Me.Budget = Math.Max(1L, Budget)
        ' A film that is released or gone takes its kept pictures with it.
        AddHandler FenreVel.FileChanges.Releasing, AddressOf LetGoOf
        AddHandler FenreVel.FileChanges.Gone, AddressOf LetGoOf
    End Sub

    ''' <summary>True when ffmpeg is available.</summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return FenreVel.VideoConvert.Ready
        End Get
    End Property

    ''' <summary>The fetches running at once.</summary>
    Public ReadOnly Property Fetching As Integer
        Get
            ' Watching is guarded by the Kept_ lock, like the cache.
            SyncLock Kept_
                Return Watching.Count
            End SyncLock
        End Get
    End Property

    Private _Runs As Integer = 0
    ''' <summary>The ffmpeg runs the fetcher has made, a hardware run and
    ''' the software run that repeats it each counting. A diagnostic.</summary>
    Public ReadOnly Property Runs As Integer
        Get
            Return Me._Runs
        End Get
    End Property

    ''' <summary>A copy of <paramref name="Index"/>'s picture in
    ''' <paramref name="Stretch"/>, or Nothing once the stretch has been
    ''' released. The stretch's own picture dies with it, so a consumer
    ''' shows a copy.</summary>
    Public Function CopyOf(ByVal Stretch As FrameStretch, ByVal Index As Integer) As Bitmap
        If Stretch Is Nothing Then Return Nothing
        SyncLock Kept_
            ' Every release of a cached stretch happens under this lock, so no release can fall
            ' between the check and the copy.
            If Stretch.IsReleased OrElse Index < 0 OrElse Index >= Stretch.Count Then Return Nothing
            Return Pixels.Copied(Stretch.Picture(Index))
        End SyncLock
    End Function

    ''' <summary>Releases every kept stretch.</summary>
    Public Sub Clear()
        SyncLock Kept_
            For Each Stretch As FrameStretch In Kept_
                Stretch.Release()
            Next
            Kept_.Clear()
        End SyncLock
    End Sub

    ''' <summary>The stretch of <paramref name="Film"/> around
    ''' <paramref name="Around"/>, its pictures fitted into
    ''' <paramref name="Size"/>, from the cache or from a new run; Nothing
    ''' when it cannot be read.</summary>
    Public Async Function FetchAsync(ByVal Film As String, ByVal Around As Instant, ByVal Size As Size, ByVal Cancel As CancellationToken,
                                     Optional ByVal Priority As ProcessPriorityClass = ProcessPriorityClass.Normal) As Task(Of FrameStretch)
        If String.IsNullOrEmpty(Film) OrElse Not Ready OrElse Not File.Exists(Film) Then Return Nothing
        ' A linked source lets LetGoOf cancel this fetch alone without canceling the caller's
        ' token. The watch is registered before any work so that a file change can spoil it.
        Using Halt As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Cancel)
            Dim Asked As New Watch With {.Film = Film, .Halt = Halt}
            SyncLock Kept_
                Watching.Add(Asked)
            End SyncLock
            Try
                ' Clamped before the cache lookup, so lookups and runs use the same box.
                Return Await Fetched(Film, Around, Fitted(Size), Halt.Token, Asked, Priority).ConfigureAwait(False)
            Catch Ex As Exception
                ' Any failure, cancellation included, comes back as Nothing.
                Return Nothing
            Finally
                SyncLock Kept_
                    Watching.Remove(Asked)
                End SyncLock
            End Try
        End Using
    End Function

    ''' <summary>The picture shown at <paramref name="At"/> at the film's
    ''' own size, or Nothing.</summary>
    Public Async Function StillAsync(ByVal Film As String, ByVal At As Instant, ByVal Cancel As CancellationToken) As Task(Of Bitmap)
        If String.IsNullOrEmpty(Film) OrElse Not Ready OrElse Not File.Exists(Film) Then Return Nothing
        Using Halt As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Cancel)
            Dim Asked As New Watch With {.Film = Film, .Halt = Halt}
            SyncLock Kept_
                Watching.Add(Asked)
            End SyncLock
            Try
                Return Await FetchedStill(Film, At, Halt.Token).ConfigureAwait(False)
            Catch Ex As Exception
                Return Nothing
            Finally
                SyncLock Kept_
                    Watching.Remove(Asked)
                End SyncLock
            End Try
        End Using
    End Function

    ''' <summary>The instant the film starts.</summary>
    Public Async Function StartOfAsync(ByVal Film As String, ByVal Cancel As CancellationToken) As Task(Of Instant)
        ' There is no Ready or file check here; a film that cannot be probed throws from
        ' ReadBoundsAsync.
        If String.IsNullOrEmpty(Film) Then Return Instant.Zero
        Dim Known As Bounds = Await ReadBoundsAsync(Film, Cancel).ConfigureAwait(False)
        Return Known.First
    End Function

    ''' <summary>The instant the film ends; throws
    ''' <see cref="OperationCanceledException"/> when it is not known.</summary>
    Public Async Function EndOfAsync(ByVal Film As String, ByVal Cancel As CancellationToken) As Task(Of Instant)
        If String.IsNullOrEmpty(Film) Then Throw New OperationCanceledException()
        Dim Known As Bounds = Await ReadBoundsAsync(Film, Cancel).ConfigureAwait(False)
        ' A length of zero or less counts as unknown.
        If Known.Last <= Known.First Then Throw New OperationCanceledException()
        Return Known.Last
    End Function

    ''' <summary>The film's bounds under a fetch of its own; throws
    ''' <see cref="OperationCanceledException"/> when they cannot be read.</summary>
    Private Async Function ReadBoundsAsync(ByVal Film As String, ByVal Cancel As CancellationToken) As Task(Of Bounds)
        Using Halt As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Cancel)
            Dim Asked As New Watch With {.Film = Film, .Halt = Halt}
            SyncLock Kept_
                Watching.Add(Asked)
            End SyncLock
            Try
                ' With no watch passed, a stale read spoils every fetch of the film, this one too.
                ' That does no harm, since nothing is kept here.
                Dim Known As Bounds = Await BoundsOfAsync(Film, Halt.Token, Nothing).ConfigureAwait(False)
                ' Cancellation and an unreadable film both surface as OperationCanceledException;
                ' unlike the other public calls, nothing is turned into Nothing here.
                Halt.Token.ThrowIfCancellationRequested()
                If Not Known.Read Then Throw New OperationCanceledException()
                Return Known
            Finally
                SyncLock Kept_
                    Watching.Remove(Asked)
                End SyncLock
            End Try
        End Using
    End Function

    ''' <summary>The time of the picture shown right after
    ''' (<paramref name="Forward"/>) or right before <paramref name="At"/>,
    ''' or Nothing.</summary>
    Public Async Function NeighborAsync(ByVal Film As String, ByVal At As Instant, ByVal Forward As Boolean, ByVal Cancel As CancellationToken) As Task(Of Instant?)
        If String.IsNullOrEmpty(Film) OrElse Not Ready OrElse Not File.Exists(Film) Then Return Nothing
        Using Halt As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Cancel)
            Dim Asked As New Watch With {.Film = Film, .Halt = Halt}
            SyncLock Kept_
                Watching.Add(Asked)
            End SyncLock
            Try
                Return Await Neighbor(Film, At, Forward, Halt.Token).ConfigureAwait(False)
            Catch Ex As Exception
                Return Nothing
            Finally
                SyncLock Kept_
                    Watching.Remove(Asked)
                End SyncLock
            End Try
        End Using
    End Function

    ''' <summary>The times of the pictures shown from <paramref name="From"/>
    ''' up to <paramref name="Till"/>, in order, or Nothing.</summary>
    Public Async Function FrameTimesAsync(ByVal Film As String, ByVal From As Instant, ByVal Till As Instant, ByVal Cancel As CancellationToken) As Task(Of List(Of Instant))
        If String.IsNullOrEmpty(Film) OrElse Not Ready OrElse Not File.Exists(Film) Then Return Nothing
        Using Halt As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Cancel)
            Dim Asked As New Watch With {.Film = Film, .Halt = Halt}
            SyncLock Kept_
                Watching.Add(Asked)
            End SyncLock
            Try
                Return Await Times(Film, From, Till, Halt.Token).ConfigureAwait(False)
            Catch Ex As Exception
                Return Nothing
            Finally
                SyncLock Kept_
                    Watching.Remove(Asked)
                End SyncLock
            End Try
        End Using
    End Function

    ''' <summary>A kept stretch that serves <paramref name="Around"/>, or
    ''' else one read by a run that starts far enough before it that the
    ''' first picture decodes no later than the stretch's start.</summary>
    Private Async Function Fetched(ByVal Film As String, ByVal Around As Instant, ByVal Box As Size, ByVal Cancel As CancellationToken,
                                   ByVal Asked As Watch, ByVal Priority As ProcessPriorityClass) As Task(Of FrameStretch)
        Dim Known As Bounds = Await BoundsOfAsync(Film, Cancel, Asked).ConfigureAwait(False)
        If Cancel.IsCancellationRequested Then Return Nothing
        If Not Known.Read Then Return Nothing
        ' A time before the first picture is served by the first picture.
        If Around < Known.Picture Then Around = Known.Picture
        Dim Found As FrameStretch = Serving(Film, Around, Box)
        If Found IsNot Nothing Then Return Found
        Dim Reach As Instant = ReachFor(Known.Rate)
        Dim From As Instant = Around - Reach
        Dim Till As Instant = Around + Reach
        ' With no known duration Last equals First, and no stretch is marked as reaching the end.
        Dim ReachesEnd As Boolean = Known.Last > Known.First AndAlso Till >= Known.Last
        Dim Lead As Instant = New Instant(1L, 1L)
        ' Each retry seeks four times further back. For From at 10 s the seeks go to 9 s, then 6
        ' s, then -6 s. The loop ends when the seek falls at or before the film's start and no
        ' seek is used, or when a run fails or is canceled.
        Do
            Dim SeekAt As Instant = From - Lead
            Dim AtStart As Boolean = SeekAt <= Known.First
            Dim Run As FfmpegPipe.Result = Await Ran(Function(Hard) Arguments(Film, SeekAt, From, Till, Box, AtStart, Hard), Cancel, Priority).ConfigureAwait(False)
            If Run Is Nothing Then Return Nothing
            Dim Stretch As FrameStretch = Parsed(Film, Box, From, Till, AtStart, ReachesEnd, Run)
            ' Only retried when a seek was used; a run from the film's start that writes nothing
            ' is final.
            If Stretch Is Nothing AndAlso Not AtStart AndAlso Run.Output.Length = 0 Then
                ' The seek landed past the stretch; start further back.
                Lead *= New Instant(4L, 1L)
                Continue Do
            End If
            If Stretch Is Nothing Then Return Nothing
            ' Accepted once decoding began at or before From, so the seek skipped no picture at
            ' the stretch's start. A run from the film's start is also accepted, since nothing
            ' earlier exists.
            If Stretch.FirstDecoded <= From OrElse AtStart Then
                If Stretch.Count = 0 Then
                    Stretch.Release()
                    Return Nothing
                End If
                ' Keep fails when the film changed or was released during this run; the stretch is
                ' already released then and must not be returned.
                If Not Keep(Stretch, Asked) Then Return Nothing
                Return Stretch
            End If
            ' Decoding began after the stretch's start; start further back.
            Stretch.Release()
            Lead *= New Instant(4L, 1L)
        Loop
    End Function

    ''' <summary>The picture shown exactly at <paramref name="At"/>, read
    ''' at the film's own size, or Nothing.</summary>
    Private Async Function FetchedStill(ByVal Film As String, ByVal At As Instant, ByVal Cancel As CancellationToken) As Task(Of Bitmap)
        Dim Known As Bounds = Await BoundsOfAsync(Film, Cancel, Nothing).ConfigureAwait(False)
        If Cancel.IsCancellationRequested Then Return Nothing
        If Not Known.Read Then Return Nothing
        If At < Known.Picture Then At = Known.Picture
        Dim Till As Instant = At + Slack
        Dim ReachesEnd As Boolean = Known.Last > Known.First AndAlso Till >= Known.Last
        Dim Lead As Instant = New Instant(1L, 1L)
        Do
            Dim SeekAt As Instant = At - Lead
            Dim AtStart As Boolean = SeekAt <= Known.First
            Dim Run As FfmpegPipe.Result = Await Ran(Function(Hard) Arguments(Film, SeekAt, At, Till, NoCap, AtStart, Hard), Cancel, ProcessPriorityClass.Normal).ConfigureAwait(False)
            If Run Is Nothing Then Return Nothing
            Dim Stretch As FrameStretch = Parsed(Film, NoCap, At, Till, AtStart, ReachesEnd, Run)
            If Stretch Is Nothing AndAlso Not AtStart AndAlso Run.Output.Length = 0 Then
                Lead *= New Instant(4L, 1L)
                Continue Do
            End If
            If Stretch Is Nothing Then Return Nothing
            If Stretch.FirstDecoded <= At OrElse AtStart Then
                ' Only a picture shown exactly at At is returned. The copy is taken before the
                ' stretch is released, and a still never enters the cache.
                Dim Still As Bitmap = If(Stretch.Count > 0 AndAlso Stretch.TimeOf(0) = At, Pixels.Copied(Stretch.Picture(0)), Nothing)
                Stretch.Release()
                Return Still
            End If
            Stretch.Release()
            Lead *= New Instant(4L, 1L)
        Loop
    End Function

    ''' <summary>The nearest picture time after or before
    ''' <paramref name="At"/>, read from the picture timings alone.</summary>
    Private Async Function Neighbor(ByVal Film As String, ByVal At As Instant, ByVal Forward As Boolean, ByVal Cancel As CancellationToken) As Task(Of Instant?)
        Dim Known As Bounds = Await BoundsOfAsync(Film, Cancel, Nothing).ConfigureAwait(False)
        If Cancel.IsCancellationRequested Then Return Nothing
        If Not Known.Read Then Return Nothing
        Dim Lead As Instant = New Instant(1L, 1L)
        Do
            Dim SeekAt As Instant = At - Lead
            Dim AtStart As Boolean = SeekAt <= Known.First
            Dim Run As FfmpegPipe.Result = Await Ran(Function(Hard) NeighborArguments(Film, SeekAt, At, Forward, AtStart, Hard), Cancel, ProcessPriorityClass.Normal).ConfigureAwait(False)
            If Run Is Nothing Then Return Nothing
            Dim Stamp As Heard = Hearing(Run)
            Dim FirstDecoded As Instant? = Stamp.FirstDecoded
            Dim Nearest As Instant? = Nothing
            For Each Kept As Instant In Stamp.Kept
                ' Strictly after At, so the picture shown at At is skipped; reading three pictures
                ' leaves room for that.
                If Forward AndAlso Kept > At Then
                    If Not Nearest.HasValue OrElse Kept < Nearest.Value Then Nearest = Kept
                End If
                If Not Forward AndAlso Kept < At Then
                    If Not Nearest.HasValue OrElse Kept > Nearest.Value Then Nearest = Kept
                End If
            Next
            If Forward Then
                ' Forward needs decoding to have begun at or before At, else a picture just after
                ' At may lie before where decoding began and be missed. From the film's start,
                ' finding nothing means no picture follows At.
                If AtStart OrElse (FirstDecoded.HasValue AndAlso FirstDecoded.Value <= At) Then Return Nearest
            ElseIf Nearest.HasValue OrElse AtStart Then
                Return Nearest
            End If
            Lead *= New Instant(4L, 1L)
        Loop
    End Function

    ''' <summary>The times of the pictures shown from <paramref name="From"/>
    ''' up to <paramref name="Till"/>, read from the picture timings alone.</summary>
    Private Async Function Times(ByVal Film As String, ByVal From As Instant, ByVal Till As Instant, ByVal Cancel As CancellationToken) As Task(Of List(Of Instant))
        Dim Known As Bounds = Await BoundsOfAsync(Film, Cancel, Nothing).ConfigureAwait(False)
        If Cancel.IsCancellationRequested Then Return Nothing
        If Not Known.Read Then Return Nothing
        Dim Lead As Instant = New Instant(1L, 1L)
        Do
            Dim SeekAt As Instant = From - Lead
            Dim AtStart As Boolean = SeekAt <= Known.First
            ' Reads 0.1 s past Till and keeps times with From ≤ time < Till, so Till itself is
            ' excluded. Sorting orders the times whatever order the messages came in.
            Dim Run As FfmpegPipe.Result = Await Ran(Function(Hard) NeighborArguments(Film, SeekAt, Till + Slack, False, AtStart, Hard), Cancel, ProcessPriorityClass.Normal).ConfigureAwait(False)
            If Run Is Nothing Then Return Nothing
            Dim Stamp As Heard = Hearing(Run)
            If AtStart OrElse (Stamp.FirstDecoded.HasValue AndAlso Stamp.FirstDecoded.Value <= From) Then
                Return Stamp.Kept.Where(Function(Kept) Kept >= From AndAlso Kept < Till).OrderBy(Function(Kept) Kept).ToList()
            End If
            Lead *= New Instant(4L, 1L)
        Loop
    End Function

    ''' <summary>Runs ffmpeg with the arguments <paramref name="Built"/>
    ''' makes, with hardware decoding while it works; a failed hardware run
    ''' is repeated in software. Nothing when the run is canceled or fails.</summary>
    Private Async Function Ran(ByVal Built As Func(Of Boolean, List(Of String)), ByVal Cancel As CancellationToken,
                               Optional ByVal Priority As ProcessPriorityClass = ProcessPriorityClass.Normal) As Task(Of FfmpegPipe.Result)
        ' Hardware is Shared, so turning it off holds for every fetcher in the process. It is read
        ' once so both tries of this run agree on it.
        Dim Hard As Boolean = Hardware
        Dim Run As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, Built(Hard), Cancel, TimeSpan.FromSeconds(60L), Priority).ConfigureAwait(False)
        ' Counted whether or not the run succeeded.
        Interlocked.Increment(_Runs)
        If Run.Canceled OrElse Cancel.IsCancellationRequested Then Return Nothing
        If Run.Succeeded Then Return Run
        If Not Hard Then Return Nothing
        Run = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, Built(False), Cancel, TimeSpan.FromSeconds(60L), Priority).ConfigureAwait(False)
        Interlocked.Increment(_Runs)
        If Run.Canceled OrElse Cancel.IsCancellationRequested Then Return Nothing
        ' When the software run also fails, hardware decoding stays on for later runs.
        If Not Run.Succeeded Then Return Nothing
        ' Software decoding worked where hardware decoding did not.
        Hardware = False
        Return Run
    End Function

    ''' <summary>The film's bounds, from <see cref="Facts"/> while the file
    ''' is unchanged, else read by ffprobe. A changed file also drops what
    ''' was kept of it.</summary>
    Private Async Function BoundsOfAsync(ByVal Film As String, ByVal Cancel As CancellationToken, Optional ByVal Asked As Watch = Nothing) As Task(Of Bounds)
        ' The stamp is taken before probing, so a file that changes during the probe is stored
        ' under its old stamp and read again next time.
        Dim Stamp As String = StampOf(Film)
        Dim Stale As Boolean = False
        SyncLock Facts
            Dim Known As Bounds
            If Facts.TryGetValue(Film, Known) Then
                If Known.Stamp = Stamp Then Return Known
                Facts.Remove(Film)
                Stale = True
            End If
        End SyncLock
        ' Facts and Kept_ are never held at once here or in LetGoOf. Except spares the fetch that
        ' noticed the change, so it can still keep what it reads of the new file.
        If Stale Then Forget(Film, Asked)

        Dim Found As New Bounds With {.First = Instant.Zero, .Last = Instant.Zero, .Picture = Instant.Zero, .Stamp = Stamp}
        Dim Run As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Prober,
            {"-v", "error", "-select_streams", "v:0", "-show_entries", "format=start_time,duration:stream=start_time,avg_frame_rate", "-of", "flat", Film},
            Cancel, TimeSpan.FromSeconds(30L), ProcessPriorityClass.Normal).ConfigureAwait(False)
        ' Only a successful probe is stored; a failed one returns Read False and the next call
        ' probes again.
        If Run.Succeeded Then
            Dim Start As Instant = Instant.Zero
            Dim Length As Instant = Instant.Zero
            Dim StreamStart As Instant = Instant.Zero
            Dim HasStreamStart As Boolean = False
            Dim Rate As Instant = Instant.Zero
            Dim Value As Instant
            For Each Line As String In System.Text.Encoding.UTF8.GetString(Run.Output).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Sign As Integer = Line.IndexOf("="c)
                ' The flat format prints lines like format.duration="12.5". The quotes are
                ' trimmed, and a value that does not parse leaves its field at zero.
                If Sign >= 0 AndAlso Instant.TryParse(Line.Substring(Sign + 1).Trim(""""c), Value) Then
                    Select Case Line.Substring(0, Sign)
                        Case "format.start_time"
                            Start = Value
                        Case "format.duration"
                            Length = Value
                        Case "streams.stream.0.start_time"
                            StreamStart = Value
                            HasStreamStart = True
                        Case "streams.stream.0.avg_frame_rate"
                            ' A rate of zero or less is kept as zero, which ReachFor replaces with
                            ' UsualRate.
                            Rate = If(Value > Instant.Zero, Value, Instant.Zero)
                    End Select
                End If
            Next
            Found.First = Start
            ' An unknown duration leaves Last equal to First, which EndOfAsync and Fetched treat
            ' as no known end.
            Found.Last = Start + Length
            ' The first picture can come after the container's start: with the format at 0 and the
            ' stream at 0.5 s, Picture is 0.5 s.
            Found.Picture = If(HasStreamStart AndAlso StreamStart > Start, StreamStart, Start)
            Found.Rate = Rate
            Found.Read = True
            SyncLock Facts
                Facts(Film) = Found
            End SyncLock
        End If
        Return Found
    End Function

    ''' <summary>What a run heard of the pictures: the time the first
    ''' picture decoded at, and the times of the pictures kept.</summary>
    Private NotInheritable Class Heard
        Public FirstDecoded As Instant?
        Public ReadOnly Kept As New List(Of Instant)
    End Class

    ''' <summary>The picture times in a run's messages.</summary>
    Private Shared Function Hearing(ByVal Run As FfmpegPipe.Result) As Heard
        Dim BaseStart As Instant = Instant.Zero
        Dim BaseEnd As Instant = Instant.Zero
        For Each Match As Match In BaseLine.Matches(Run.Messages)
            Dim TimeBase As Instant = New Instant(Long.Parse(Match.Groups(2).Value), Long.Parse(Match.Groups(3).Value))
            If Match.Groups(1).Value = "0" Then
                BaseStart = TimeBase
            Else
                BaseEnd = TimeBase
            End If
        Next

        Dim Stamp As New Heard
        For Each Match As Match In FrameLine.Matches(Run.Messages)
            Dim Ticks As Long = Long.Parse(Match.Groups(2).Value)
            If Match.Groups(1).Value = "0" Then
                ' The timestamps before the trim give the instant the first
                ' picture decoded at.
                If BaseStart <> Instant.Zero Then
                    Dim Start As Instant = Instant.FromTicks(Ticks, BaseStart)
                    If Not Stamp.FirstDecoded.HasValue OrElse Start < Stamp.FirstDecoded.Value Then Stamp.FirstDecoded = Start
                End If
            ElseIf BaseEnd <> Instant.Zero Then
                Stamp.Kept.Add(Instant.FromTicks(Ticks, BaseEnd))
            End If
        Next
        Return Stamp
    End Function

    ''' <summary>The ffmpeg arguments that turn the film's pictures from
    ''' <paramref name="From"/> to <paramref name="Till"/> into bitmaps
    ''' fitted into <paramref name="Box"/>, with no audio, subtitles or data,
    ''' and <c>showinfo</c> reporting the picture times before and after
    ''' the trim.</summary>
    Private Shared Function Arguments(ByVal Film As String, ByVal SeekAt As Instant, ByVal From As Instant, ByVal Till As Instant, ByVal Box As Size,
                                      ByVal AtStart As Boolean, ByVal Hard As Boolean) As List(Of String)
        ' The showinfo lines are logged at info level, so -v info is needed for Hearing and Parsed
        ' to see any times.
        Dim Args As New List(Of String) From {"-hide_banner", "-nostats", "-v", "info"}
        If Hard Then Args.AddRange({"-hwaccel", "d3d11va"})
        ' With -seek_timestamp the -ss value is read as a timestamp in the file, not an offset
        ' from its start time, so it matches the trim's times. With AtStart no seek is given and
        ' decoding begins at the file's first picture.
        If Not AtStart Then Args.AddRange({"-seek_timestamp", "1", "-ss", SeekAt.ForCommandLine()})
        ' -copyts keeps the film's own timestamps, so the seek, the trim bounds and the showinfo
        ' times all use film time. Without it, times after an input seek would count from the seek
        ' point. -noaccurate_seek starts decoding where the seek lands, so the first showinfo
        ' reports every picture from there. Passthrough neither drops nor repeats pictures, so
        ' each bitmap matches one kept time.
        Args.AddRange({"-noaccurate_seek", "-copyts", "-i", Film, "-an", "-sn", "-dn",
            "-vf", "showinfo,trim=start=" & From.ForCommandLine() & ":end=" & Till.ForCommandLine() & ",showinfo," &
            "scale=w='trunc(iw*sar)':h=ih,setsar=1,scale=w='min(iw," & Box.Width &
            ")':h='min(ih," & Box.Height & ")':force_original_aspect_ratio=decrease",
            "-fps_mode", "passthrough",
            "-c:v", "bmp", "-f", "image2pipe", "-"})
        Return Args
    End Function

    ''' <summary>The ffmpeg arguments that only report picture times from
    ''' <paramref name="At"/> on (<paramref name="Forward"/>) or up to it,
    ''' without writing any pictures.</summary>
    Private Shared Function NeighborArguments(ByVal Film As String, ByVal SeekAt As Instant, ByVal At As Instant,
                                              ByVal Forward As Boolean, ByVal AtStart As Boolean, ByVal Hard As Boolean) As List(Of String)
        Dim Arguments As New List(Of String) From {"-hide_banner", "-nostats", "-v", "info"}
        If Hard Then Arguments.AddRange({"-hwaccel", "d3d11va"})
        If Not AtStart Then Arguments.AddRange({"-seek_timestamp", "1", "-ss", SeekAt.ForCommandLine()})
        Arguments.AddRange({"-noaccurate_seek", "-copyts", "-i", Film, "-an", "-sn", "-dn",
            "-vf", "showinfo,trim=" & If(Forward, "start=", "end=") & At.ForCommandLine() & ",showinfo"})
        If Forward Then Arguments.AddRange({"-frames:v", "3"})
        Arguments.AddRange({"-fps_mode", "passthrough",
            "-f", "null", "-"})
        Return Arguments
    End Function

    ''' <summary>The stretch a run wrote: its pictures in time order with
    ''' their times, and the time the first picture decoded at; Nothing
    ''' when the pictures and their times do not match.</summary>
    Private Shared Function Parsed(ByVal Film As String, ByVal Box As Size, ByVal From As Instant, ByVal Till As Instant,
                                   ByVal AtStart As Boolean, ByVal ReachesEnd As Boolean,
                                   ByVal Run As FfmpegPipe.Result) As FrameStretch
        ' ffmpeg tells a picture's exact times when the run reads them.
        Dim FrameTicks As New List(Of Long)
        Dim OutputTicks As New List(Of Long)
        Dim BaseStart As Instant = Instant.Zero
        Dim BaseEnd As Instant = Instant.Zero
        For Each Match As Match In BaseLine.Matches(Run.Messages)
            Dim TimeBase As Instant = New Instant(Long.Parse(Match.Groups(2).Value), Long.Parse(Match.Groups(3).Value))
            If Match.Groups(1).Value = "0" Then
                BaseStart = TimeBase
            Else
                BaseEnd = TimeBase
            End If
        Next

        For Each Match As Match In FrameLine.Matches(Run.Messages)
            Dim Ticks As Long = Long.Parse(Match.Groups(2).Value)
            If Match.Groups(1).Value = "0" Then FrameTicks.Add(Ticks) Else OutputTicks.Add(Ticks)
        Next

        Dim Data As List(Of Bitmap) = Bitmaps(Run.Output)
        ' Bitmaps and kept times that differ in number cannot be paired by index, so everything
        ' written is disposed and Nothing returned.
        If FrameTicks.Count = 0 OrElse Data.Count <> OutputTicks.Count OrElse BaseStart = Instant.Zero OrElse BaseEnd = Instant.Zero Then
            For Each Frame As Image In Data
                Frame.Dispose()
            Next
            Return Nothing
        End If

        Try
            ' Pictures and times are paired by output order, then sorted together by time.
            Dim Read = Enumerable.Range(0, OutputTicks.Count).OrderBy(Function(I) OutputTicks(I)).ToList()
            Dim FirstDecoded As Instant = Instant.FromTicks(FrameTicks.Min(), BaseStart)
            ' From the film's start, the stretch opens the film when its first kept picture is the
            ' first one decoded.
            Dim AtWindow As Boolean = AtStart AndAlso Read.Count > 0 AndAlso Instant.FromTicks(OutputTicks(Read(0)), BaseEnd) = FirstDecoded
            Return New FrameStretch(Film, Box, BaseEnd,
                Read.Select(Function(I) OutputTicks(I)).ToList(),
                Read.Select(Function(I) Data(I)).ToList(),
                FirstDecoded, From, Till, AtWindow, ReachesEnd)
        Catch
            For Each Frame As Image In Data
                Frame.Dispose()
            Next
            Return Nothing
        End Try
    End Function

    ''' <summary>The bitmaps in a run's output, split at their BMP file
    ''' headers.</summary>
    Private Shared Function Bitmaps(ByVal Data As Byte()) As List(Of Bitmap)
        Dim Frames As New List(Of Bitmap)
        Try
            Dim At As Integer = 0
            ' Each BMP file starts with "BM" and a four-byte little-endian file size at offset 2,
            ' which gives where the next one starts. Reading stops at the first bytes that are not
            ' a whole BMP.
            While At + 6 <= Data.Length AndAlso Data(At) = &H42 AndAlso Data(At + 1) = &H4D
                Dim Size As Integer = BitConverter.ToInt32(Data, At + 2)
                If Size <= 0 OrElse At + Size > Data.Length Then Exit While
                Using Stream As New IO.MemoryStream(Data, At, Size, False), Frame As New Bitmap(Stream)
                    Frames.Add(Pixels.Freed(Frame))
                End Using
                At += Size
            End While
        Catch
            For Each Frame As Image In Frames
                Frame.Dispose()
            Next
            Frames.Clear()
        End Try
        Return Frames
    End Function

    ''' <summary>The asked picture size, kept between 16×16 and
    ''' 1280×720.</summary>
    Private Shared Function Fitted(ByVal Asked As Size) As Size
        ' Each side is clamped alone: 1920×1080 becomes 1280×720, 0×0 becomes 16×16.
        Return New Size(Math.Max(16, Math.Min(1280, Asked.Width)), Math.Max(16, Math.Min(720, Asked.Height)))
    End Function

    ''' <summary>A kept stretch of the film at this size that covers
    ''' <paramref name="At"/> with a quarter of its length to spare on each
    ''' side, or up to the film's start or end; it moves to the front of
    ''' the cache.</summary>
    Private Function Serving(ByVal Film As String, ByVal At As Instant, ByVal Box As Size) As FrameStretch
        SyncLock Kept_
            Dim Node = Kept_.First
            While Node IsNot Nothing
                Dim Next_ As LinkedListNode(Of FrameStretch) = Node.Next
                Dim Kept As FrameStretch = Node.Value
                If String.Equals(Kept.Film, Film, StringComparison.OrdinalIgnoreCase) _
                        AndAlso Kept.Box = Box AndAlso Kept.Covers(At) Then
                    ' A stretch from 10 s to 11 s has a 0.25 s margin and serves 10.25 s to 10.75
                    ' s. Toward a film edge it reaches, it serves further.
                    Dim Margin As Instant = (Kept.Till - Kept.From) / New Instant(4L, 1L)
                    Dim CanGoBack As Boolean = At - Kept.From >= Margin OrElse Kept.FromStart
                    Dim CanGoForward As Boolean = Kept.Till - At >= Margin OrElse Kept.ReachesEnd
                    If CanGoBack AndAlso CanGoForward Then
                        ' Moving the match to the front keeps the list in use order for eviction
                        ' in Keep.
                        Kept_.Remove(Node)
                        Kept_.AddFirst(Node)
                        Return Kept
                    End If
                End If
                Node = Next_
            End While
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Keeps a new stretch at the front of the cache and releases
    ''' the least recently used ones past the budget. A stretch whose fetch
    ''' was spoiled meanwhile is released instead.</summary>
    Private Function Keep(ByVal Found As FrameStretch, ByVal Asked As Watch) As Boolean
        SyncLock Kept_
            ' Checked under the same lock that Forget and LetGoOf use to spoil, so a stretch of a
            ' changed or released film never enters the cache.
            If Asked.Spoiled Then
                Found.Release()
                Return False
            End If
            Kept_.AddFirst(Found)
            Dim KeptBytes As Long = Kept_.Sum(Function(S) S.Bytes)
            ' The newest stretch is always kept, even when it alone is over the budget.
            While KeptBytes > Budget AndAlso Kept_.Count > 1
                Dim Prior As FrameStretch = Kept_.Last.Value
                Kept_.RemoveLast()
                KeptBytes -= Prior.Bytes
                Prior.Release()
            End While

            Return True
        End SyncLock
    End Function

    ''' <summary>Spoils the other fetches of the film and releases its kept
    ''' stretches.</summary>
    Private Sub Forget(ByVal Film As String, Optional ByVal Except As Watch = Nothing)
        SyncLock Kept_
            For Each Running As Watch In Watching
                ' Only spoiled, not canceled: a running fetch finishes and Keep releases its
                ' stretch.
                If Running IsNot Except AndAlso String.Equals(Running.Film, Film, StringComparison.OrdinalIgnoreCase) Then Running.Spoiled = True
            Next
            Dim Node = Kept_.First
            While Node IsNot Nothing
                Dim Next_ = Node.Next
                If String.Equals(Node.Value.Film, Film, StringComparison.OrdinalIgnoreCase) Then
                    Node.Value.Release()
                    Kept_.Remove(Node)
                End If
                Node = Next_
            End While
        End SyncLock
    End Sub

    ''' <summary>When a file or folder is released or gone: spoils and stops
    ''' the fetches of the films within it, and drops their kept stretches
    ''' and bounds.</summary>
    Private Sub LetGoOf(ByVal FullPath As String)
        Dim BeenReleased As List(Of Watch)
        SyncLock Kept_
            BeenReleased = Watching.Where(Function(Running) FenreVel.FileChanges.Within(Running.Film, FullPath)).ToList()
            For Each Running In BeenReleased
                Running.Spoiled = True
            Next
            Dim Node = Kept_.First
            While Node IsNot Nothing
                Dim NextValue = Node.Next
                If FenreVel.FileChanges.Within(Node.Value.Film, FullPath) Then
                    Node.Value.Release()
                    Kept_.Remove(Node)
                End If
                Node = NextValue
            End While
        End SyncLock
        For Each Running In BeenReleased
            Try
                ' Canceling after the lock is let go keeps token callbacks, which run on this
                ' thread, from running while Kept_ is held.
                Running.Halt.Cancel()
            Catch Ex As Exception
                ' The fetch has already ended.
            End Try
        Next
        ' The bounds go too, so the next request probes the file again.
        SyncLock Facts
            For Each Film In Facts.Keys.ToList()
                If FenreVel.FileChanges.Within(Film, FullPath) Then
                    Facts.Remove(Film)
                End If
            Next
        End SyncLock
    End Sub

End Class
