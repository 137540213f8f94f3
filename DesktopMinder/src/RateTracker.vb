''' <summary>A smoothed bytes-per-second rate, fed the latest cumulative total
''' of bytes transferred each time something new is known. Exponentially
''' weighted by elapsed time. Time constant is the static
''' <see cref="RateTracker.Memory"/> below.</summary>
Public NotInheritable Class RateTracker

    Public Shared Property HistorySeconds As Double = 20

    ''' <summary> The time constant (memory) for the rate in seconds </summary>
    Public Shared Property Memory As Double = 20

    Public Shared Property WindowSeconds As Double = 45

    ''' <summary>
    ''' False until the first Sample after construction or Reset. While false, the next sample only
    ''' sets a baseline and produces no rate.
    ''' </summary>
    Private Seen As Boolean
    Private LastTotal As Long
    Private LastAt As Date
    Private _Rate As Double
    ''' <summary>The latest available rate in bytes per second</summary>
    Public ReadOnly Property BytesPerSecond As Double
        Get
            Return _Rate
        End Get
    End Property
    ''' <summary>Is it actively moving</summary>
    Public ReadOnly Property Moving As Boolean
        Get
            Return _Rate >= Trickle
        End Get
    End Property
    ''' <summary>
    ''' True only once the window holds two or more samples and the oldest is at least
    ''' HistorySeconds older than the latest, so Eta stays silent until the average rests on enough
    ''' time.
    ''' </summary>
    Public ReadOnly Property HasHistory As Boolean
        Get
            If Window.Count < 2 Then Return False
            Return (LastAt - Window.Peek.Key).TotalSeconds >= HistorySeconds
        End Get
    End Property

    Public Sub Sample(ByVal Total As Long, ByVal At As Date)
        ' A first sample, a timestamp that does not move forward, or a cumulative total that
        ' shrinks is taken as a new baseline rather than a rate step. Only a shrinking total also
        ' zeroes the rate and empties the window.
        If Not Seen OrElse At <= LastAt OrElse Total < LastTotal Then
            If Seen AndAlso Total < LastTotal Then
                _Rate = 0
                Window.Clear()
            End If
            Seen = True
            LastTotal = Total
            ' LastAt never moves backward. A sample stamped earlier than the last one keeps the
            ' later time but still adopts its total.
            LastAt = If(At > LastAt, At, LastAt)
            If Window.Count = 0 Then Window.Enqueue(New KeyValuePair(Of Date, Long)(LastAt, Total))
            Return
        End If

        ' The sample time is strictly later here, so Elapsed is positive and the division below is
        ' finite.
        Dim Elapsed As Double = (At - LastAt).TotalSeconds
        Dim Instantaneous As Double = (Total - LastTotal) / Elapsed
        ' Exponential smoothing weighted by elapsed time. With Memory 20 and a 1 s gap, Weight = 1
        ' − e^(−0.05) ≈ 0.049, so a jump from 0 to 1000 B/s moves the rate to about 49. A 20 s gap
        ' gives ≈ 0.632. The 0.1 floor keeps a zero or negative Memory from dividing by zero or
        ' inverting the weight.
        Dim Weight As Double = 1 - Math.Exp(-Elapsed / Math.Max(0.1, Memory))
        _Rate += (Instantaneous - _Rate) * Weight
        ' Snaps the rate to zero below 0.25 B/s. Otherwise the exponential decay would only
        ' approach zero and never reach it.
        If _Rate < Trickle / 4 Then
            _Rate = 0
        End If
        LastTotal = Total
        LastAt = At
        Window.Enqueue(New KeyValuePair(Of Date, Long)(At, Total))
        ' Drops samples older than WindowSeconds, but always keeps at least two. A sparse window
        ' can therefore span more than WindowSeconds.
        Do While Window.Count > 2 AndAlso (At - Window.Peek.Key).TotalSeconds > WindowSeconds
            Window.Dequeue()
        Loop
    End Sub

    Public Sub Reset()
        Seen = False
        LastTotal = 0
        LastAt = Nothing
        _Rate = 0
        Window.Clear()
    End Sub

    ''' <summary>
    ''' Pairs of (sample time, cumulative total), oldest at the head. WindowedRate and HasHistory
    ''' measure from the head to LastAt.
    ''' </summary>
    Private ReadOnly Window As New Queue(Of KeyValuePair(Of Date, Long))

    ''' <summary>
    ''' Average rate across the whole window, as bytes gained since the oldest sample divided by the
    ''' seconds since it. For example, 1,000,000 then 4,000,000 bytes 30 s later gives 100,000 B/s.
    ''' It falls back to the smoothed rate when the window has fewer than two samples or spans under
    ''' one second.
    ''' </summary>
    Public ReadOnly Property WindowedRate As Double
        Get
            If Window.Count < 2 Then Return _Rate
            Dim Then_ As KeyValuePair(Of Date, Long) = Window.Peek
            Dim Elapsed As Double = (LastAt - Then_.Key).TotalSeconds
            If Elapsed < Trickle Then Return _Rate
            Return Math.Max(0, LastTotal - Then_.Value) / Elapsed
        End Get
    End Property

    ''' <summary>
    ''' Returns nothing when nothing remains, history is too short, or the windowed rate is under
    ''' one byte per second. Otherwise it rounds up to whole seconds, so 250,000 bytes at 100,000
    ''' B/s gives 3 s.
    ''' </summary>
    Public Function Eta(ByVal Remaining As Long) As TimeSpan?
        If Remaining <= 0 OrElse Not HasHistory Then Return Nothing
        Dim Rate As Double = WindowedRate
        If Rate < Trickle Then Return Nothing
        Dim Seconds As Double = Remaining / Rate
        ' Capping at half of TimeSpan.MaxValue keeps TimeSpan.FromSeconds from overflowing on huge
        ' estimates.
        If Double.IsNaN(Seconds) OrElse Double.IsInfinity(Seconds) OrElse Seconds > TimeSpan.MaxValue.TotalSeconds / 2 Then Return Nothing
        Return TimeSpan.FromSeconds(Math.Ceiling(Seconds))
    End Function


    Public Const Trickle As Double = 1

    ''' <summary>
    ''' Formats an estimate for display, with an em dash for no value. Seconds are rounded up, then
    ''' minutes to the nearest: 89 s gives "1 min", 90 s gives "2 min", 3599 s gives "1 hr". At the
    ''' day scale minutes are dropped, so 1500 min gives "1 day 1 hr".
    ''' </summary>
    Public Shared Function Said(ByVal Left As TimeSpan?) As String
        If Not Left.HasValue Then Return "—"
        Dim Sec As Long = CLng(Math.Ceiling(Left.Value.TotalSeconds))
        If Sec < 60 Then Return Sec.ToString & " sec"
        Dim Min As Long = (Sec + 30) \ 60
        If Min < 60 Then Return Min.ToString & " min"
        Dim Hr As Long = Min \ 60, [Rem] As Long = Min Mod 60
        If Hr < 24 Then Return Hr.ToString & " hr" & If([Rem] > 0, " " & [Rem].ToString & " min", "")
        Dim Dy As Long = Hr \ 24, RemH As Long = Hr Mod 24
        Return Dy.ToString & If(Dy = 1, " day", " days") & If(RemH > 0, " " & RemH.ToString & " hr", "")
    End Function

End Class

''' <summary>How far along one item has gotten; None when there's nothing
''' to show. Immutable, relayed as values.</summary>
Public Structure TileProgress
    Implements IEquatable(Of TileProgress)

    ''' <summary>
    ''' False only in the default value, which is None. Every constructed value is shown.
    ''' </summary>
    Public ReadOnly Shown As Boolean
    ''' <summary>0 to 1.</summary>
    Public ReadOnly Fraction As Double
    Public ReadOnly Running As Boolean

    Public Shared ReadOnly None As New TileProgress

    ''' <summary>
    ''' Clamps the fraction into 0..1, so callers may pass a slightly over- or under-shooting ratio.
    ''' </summary>
    Public Sub New(ByVal NewFraction As Double, ByVal NewRunning As Boolean)
        Shown = True
        Fraction = Math.Min(1, Math.Max(0, NewFraction))
        Running = NewRunning
    End Sub

    ''' <summary>How many of the given width's pixels to fill. Anything at
    ''' all done shows at least one pixel; anything short of everything
    ''' leaves at least one unfilled.</summary>
    Public Function Filled(ByVal Inside As Integer) As Integer
        ' With Inside 100, a fraction of 0.004 rounds to 0 and is raised to 1, while 0.996 rounds
        ' to 100 and is capped at 99. The cap is applied last, so a 1-pixel width with 0.5 done
        ' fills 0.
        If Not Shown OrElse Inside <= 0 Then Return 0
        Dim N As Integer = CInt(Inside * Fraction)
        If Fraction > 0 Then N = Math.Max(1, N)
        If Fraction < 1 Then N = Math.Min(Inside - 1, N)
        Return Math.Max(0, N)
    End Function

    ''' <summary>
    ''' Compares the fraction exactly as a Double, and GetHashCode combines the same three fields so
    ''' equal values hash alike.
    ''' </summary>
    Public Overloads Function Equals(ByVal Other As TileProgress) As Boolean Implements IEquatable(Of TileProgress).Equals
        Return Shown = Other.Shown AndAlso Running = Other.Running AndAlso Fraction = Other.Fraction
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return TypeOf obj Is TileProgress AndAlso Equals(CType(obj, TileProgress))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCode.Combine(Shown, Running, Fraction)
    End Function

End Structure

''' <summary>Watches the folder tiles shown in a file viewer and tells each
''' tile how far along its download is.</summary>
Public NotInheritable Class TorrentTiles
    Implements IDisposable

    ''' <summary>
    ''' Per-folder state shared by every tile showing that path. Known means an answer has been
    ''' applied since the last reset. WasAtWork is the activity seen in that answer. InFlight blocks
    ''' a second query while one is pending.
    ''' </summary>
    Private NotInheritable Class Place
        Public Known As Boolean = False
        Public Download As Boolean = False
        Public Finished As Boolean = False
        Public WasAtWork As Boolean = False
        Public InFlight As Boolean = False
        Public Shown As TileProgress = TileProgress.None
    End Class

    ''' <summary>
    ''' Replaceable lookups that the background query calls. Inline makes Ask run the query and
    ''' apply its answer on the calling thread instead of a worker task.
    ''' </summary>
    Public Shared Property Summarize As Func(Of String, Torrenting.Summary) = AddressOf Torrenting.Describe
    Public Shared Property AtWork As Func(Of String, Boolean) = AddressOf Torrenting.IsActive
    Public Shared Property IsDownload As Func(Of String, Boolean) = AddressOf TorrentFolder.IsDownloadFolder
    Public Shared Property BeatMilliseconds As Integer = 1000
    Public Shared Property SettleMilliseconds As Integer = 120
    Public Shared Property Inline As Boolean = False

    Private ReadOnly Pane As FileViewer
    ''' <summary>
    ''' Beat re-queries watched tiles periodically; Settle delays a Look after layout events. Both
    ''' are Windows Forms timers, so their ticks run on the UI thread.
    ''' </summary>
    Private WithEvents Beat As New System.Windows.Forms.Timer
    Private WithEvents Settle As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Keyed by full path, ignoring case. Entries are created on demand and read by worker-thread
    ''' Release, hence the locking in PlaceOf.
    ''' </summary>
    Private ReadOnly Places As New Dictionary(Of String, Place)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Marks tiles this instance has already met without keeping them alive. A tile seen for the
    ''' first time resets its folder's Known flag, which forces a fresh query.
    ''' </summary>
    Private ReadOnly Judged As New Runtime.CompilerServices.ConditionalWeakTable(Of FileItemControl, Object)
    ''' <summary>
    ''' Maps each visible candidate path to its tiles. Look replaces it whole, and Heard uses it to
    ''' push answers to every tile of a path.
    ''' </summary>
    Private Candidates As New Dictionary(Of String, List(Of FileItemControl))(StringComparer.OrdinalIgnoreCase)
    Private Watching As New List(Of FileItemControl)
    Private Gone As Boolean = False
    Public Asked As Integer = 0
    Public Beats As Integer = 0

    Public Sub New(ByVal Owner As FileViewer)
        Pane = Owner
        ' The intervals are read once here with a 10 ms floor. Later changes to the shared
        ' properties affect only new instances.
        Beat.Interval = Math.Max(10, BeatMilliseconds)
        Settle.Interval = Math.Max(10, SettleMilliseconds)
        AddHandler Pane.ControlAdded, AddressOf Stirred
        AddHandler Pane.ControlRemoved, AddressOf Stirred
        AddHandler Pane.VisibleChanged, AddressOf Stirred
        AddHandler Pane.Resize, AddressOf Stirred
        AddHandler Pane.HandleCreated, AddressOf Stirred
        AddHandler Pane.ViewChanged, AddressOf Stirred
        AddHandler Pane.Relaid, AddressOf Stirred
        AddHandler Torrenting.Finished, AddressOf Finished
    End Sub

    Public ReadOnly Property Beating As Boolean
        Get
            Return Beat.Enabled
        End Get
    End Property

    Public ReadOnly Property WatchedCount As Integer
        Get
            Return Watching.Count
        End Get
    End Property

    ''' <summary>
    ''' Collapses bursts of pane events into one Look. Events arriving while Settle runs are
    ''' ignored, so the Look happens one interval after the first event.
    ''' </summary>
    Public Sub LookSoon()
        If Gone OrElse Settle.Enabled Then Return
        Settle.Start()
    End Sub

    Private Sub Stirred(ByVal sender As Object, ByVal e As EventArgs)
        LookSoon()
    End Sub

    Private Sub Settle_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Settle.Tick
        Settle.Stop()
        Look()
    End Sub

    ''' <summary>
    ''' Treats a disposed, handle-less, hidden or minimized pane as not showing. A pane with no form
    ''' counts as showing, and any exception counts as not showing.
    ''' </summary>
    Private Function Showing() As Boolean
        Try
            If Gone OrElse Pane.IsDisposed OrElse Not Pane.IsHandleCreated OrElse Not Pane.Visible Then Return False
            Dim F As Form = Pane.FindForm
            Return F Is Nothing OrElse F.WindowState <> FormWindowState.Minimized
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts only visible, non-shell folder tiles with a path, in Medium layout or with the
    ''' layout left at its zero value.
    ''' </summary>
    Private Shared Function CouldBe(ByVal Tile As FileItemControl) As Boolean
        If Tile.IsDisposed OrElse Not Tile.Visible OrElse Tile.Item Is Nothing Then Return False
        If Tile.LayoutMode <> Nothing AndAlso Tile.LayoutMode <> ItemLayout.Medium Then Return False
        Return Tile.Item.IsFolder AndAlso Not Tile.Item.IsShellItem AndAlso Tile.Item.FullName <> ""
    End Function

    ''' <summary>
    ''' Rebuilds the candidate and watch lists from tiles intersecting the client area. Each tile
    ''' immediately gets the folder's last known progress, before any new answer. Beat runs only
    ''' while some visible tile is an unfinished download. Every candidate folder is then offered to
    ''' Ask.
    ''' </summary>
    Public Sub Look()
        Try
            If Gone Then Return
            Dim NewCandidates As New Dictionary(Of String, List(Of FileItemControl))(StringComparer.OrdinalIgnoreCase)
            Dim NewWatching As New List(Of FileItemControl)
            If Showing() Then
                Dim Seen As Rectangle = Pane.ClientRectangle
                For Each Tile As FileItemControl In Pane.Controls.OfType(Of FileItemControl)()
                    If Not CouldBe(Tile) OrElse Not Seen.IntersectsWith(Tile.Bounds) Then Continue For
                    Dim Where As String = Tile.Item.FullName
                    Dim Note As Place = PlaceOf(Where)
                    Dim AlreadySeen As Object = Nothing
                    If Not Judged.TryGetValue(Tile, AlreadySeen) Then
                        Judged.Add(Tile, True)
                        Note.Known = False
                    End If
                    Dim Group As List(Of FileItemControl) = Nothing
                    If Not NewCandidates.TryGetValue(Where, Group) Then
                        Group = New List(Of FileItemControl)
                        NewCandidates(Where) = Group
                    End If
                    Group.Add(Tile)
                    If Note.Download AndAlso Not Note.Finished Then NewWatching.Add(Tile)
                    Tile.Item.DownloadProgress = Note.Shown
                Next
            End If
            Candidates = NewCandidates
            Watching = NewWatching
            Beat.Enabled = NewWatching.Count > 0
            For Each Folder As String In NewCandidates.Keys.ToList
                Ask(Folder)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Function PlaceOf(ByVal Where As String) As Place
        Dim Note As Place = Nothing
        SyncLock Places
            If Not Places.TryGetValue(Where, Note) Then
                Note = New Place
                Places(Where) = Note
            End If
        End SyncLock
        Return Note
    End Function

    ''' <summary>
    ''' Stops itself when the pane is not showing; a later Look re-enables it.
    ''' </summary>
    Private Sub Beat_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Beat.Tick
        Try
            If Gone Then Return
            If Not Showing() Then
                Beat.Enabled = False
                Return
            End If
            Beats += 1
            For Each Tile As FileItemControl In Watching.ToArray()
                If Tile.IsDisposed OrElse Tile.Item Is Nothing Then Continue For
                Ask(Tile.Item.FullName)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unknown folders are always queried. Known folders are re-queried only while active now or
    ''' active at the last answer, which allows one more query after activity stops so the final
    ''' state is captured. An exception from AtWork counts as inactive.
    ''' </summary>
    Private Sub Ask(ByVal Where As String)
        Dim Note As Place = PlaceOf(Where)
        If Note.InFlight Then Return
        Dim Active As Boolean = False
        Try
            Active = Note.Known AndAlso AtWork.Invoke(Where)
        Catch ex As Exception

        End Try
        If Note.Known AndAlso Not Active AndAlso Not Note.WasAtWork Then Return
        Note.InFlight = True
        Asked += 1
        If Inline Then
            Answer(Where)
        Else
            Task.Run(Sub() Answer(Where))
        End If
    End Sub

    ''' <summary>
    ''' Only download folders are checked for activity and summarized; any failure leaves them
    ''' treated as non-downloads. The answer is marshalled to the UI thread. If that cannot happen,
    ''' InFlight is cleared so the folder can be asked again.
    ''' </summary>
    Private Sub Answer(ByVal Where As String)
        Dim Download As Boolean = False, Working As Boolean = False, Seen As Torrenting.Summary = Nothing
        Try
            Download = IsDownload.Invoke(Where)
            If Download Then
                Working = AtWork.Invoke(Where)
                Seen = Summarize.Invoke(Where)
            End If
        Catch ex As Exception

        End Try
        If Inline Then
            Heard(Where, Download, Working, Seen)
            Return
        End If
        Try
            If Gone OrElse Pane.IsDisposed OrElse Not Pane.IsHandleCreated Then
                Release(Where)
                Return
            End If
            Pane.BeginInvoke(Sub() Heard(Where, Download, Working, Seen))
        Catch ex As Exception
            Release(Where)
        End Try
    End Sub

    Private Sub Release(ByVal Where As String)
        Dim Note As Place = Nothing
        SyncLock Places
            If Places.TryGetValue(Where, Note) Then Note.InFlight = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' A finished download, zero length or missing summary shows no bar. For example, 300 of 1200
    ''' bytes done gives a fraction of 0.25.
    ''' </summary>
    Public Shared Function ProgressOf(ByVal Seen As Torrenting.Summary) As TileProgress
        If Seen Is Nothing Then Return TileProgress.None
        Dim Total As Long = Seen.TotalLength
        If Total <= 0 OrElse Not Seen.WantedLeft Then Return TileProgress.None
        Return New TileProgress(CDbl(Seen.TotalDone) / CDbl(Total), Seen.Running)
    End Function

    ''' <summary>
    ''' Runs on the UI thread and clears InFlight even after disposal. A first answer or a change in
    ''' download or finished status triggers a Look, so the watch list and Beat follow the new
    ''' state. A repeated identical answer does not, which ends any Inline chain of Look and Ask.
    ''' </summary>
    Private Sub Heard(ByVal Where As String, ByVal Download As Boolean, ByVal Working As Boolean, ByVal Seen As Torrenting.Summary)
        Try
            Dim Note As Place = PlaceOf(Where)
            Note.InFlight = False
            If Gone Then Return
            ' Computed before the fields below overwrite the previous status.
            Dim Changed As Boolean = Not Note.Known OrElse Note.Download <> Download OrElse Note.Finished <> (Download AndAlso Seen IsNot Nothing AndAlso Not Seen.WantedLeft)
            Note.Known = True
            Note.Download = Download
            Note.WasAtWork = Working
            Note.Finished = Download AndAlso Seen IsNot Nothing AndAlso Not Seen.WantedLeft
            Note.Shown = If(Download, ProgressOf(Seen), TileProgress.None)
            Dim Group As List(Of FileItemControl) = Nothing
            If Candidates.TryGetValue(Where, Group) Then
                For Each Tile As FileItemControl In Group
                    If Tile.IsDisposed OrElse Tile.Item Is Nothing Then Continue For
                    Tile.Item.DownloadProgress = Note.Shown
                Next
            End If
            If Changed Then Look()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marshals the completion notice onto the UI thread. Trailing slashes are trimmed to match
    ''' stored paths, and only folders already tracked are reset and re-queried.
    ''' </summary>
    Private Sub Finished(ByVal Folder As String)
        Try
            If Gone OrElse Pane.IsDisposed OrElse Not Pane.IsHandleCreated Then Return
            Pane.BeginInvoke(Sub()
                                 If Gone Then Return
                                 Dim Note As Place = Nothing
                                 If Not Places.TryGetValue(Folder.TrimEnd("\"c, "/"c), Note) Then Return
                                 Note.Known = False
                                 Ask(Folder.TrimEnd("\"c, "/"c))
                             End Sub)
        Catch Ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs once. Unhooking the pane and completion events stops further callbacks, and pending
    ''' answers see Gone and return.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Gone Then Return
        Gone = True
        RemoveHandler Pane.ControlAdded, AddressOf Stirred
        RemoveHandler Pane.ControlRemoved, AddressOf Stirred
        RemoveHandler Pane.VisibleChanged, AddressOf Stirred
        RemoveHandler Pane.Resize, AddressOf Stirred
        RemoveHandler Pane.HandleCreated, AddressOf Stirred
        RemoveHandler Pane.ViewChanged, AddressOf Stirred
        RemoveHandler Pane.Relaid, AddressOf Stirred
        RemoveHandler Torrenting.Finished, AddressOf Finished
        Beat.Enabled = False
        Settle.Enabled = False
        Beat.Dispose()
        Settle.Dispose()
        Candidates.Clear()
        Watching.Clear()
    End Sub

End Class
