Option Explicit On
Option Infer Off
Option Strict On

Imports System.Drawing.Imaging
Imports System.Threading

''' <summary>The face on each moment block.</summary>
''' <remarks>
''' FaceOf lends out a bitmap already kept, or hands back Nothing and queues
''' the ask; Arrived is raised when a face comes in.  Dispose it when done.</remarks>
Friend NotInheritable Class MomentFaces
    Implements IDisposable, FenreVel.IFrameSource

    Private Shared ReadOnly FaceBox As New Size(96, 54)
    Private Const MostKept As Integer = 600
    Private Const MostWaiting As Integer = 200
    ''' <summary>How long a frame that failed is not asked for again.</summary>
    Private Shared ReadOnly Patience As TimeSpan = TimeSpan.FromSeconds(15)

    ''' <summary>The project's file for a moment's footage.</summary>
    Private ReadOnly PathOf As Func(Of VideoAsset, String)
    ''' <summary>The project for now, read when the ask comes.</summary>
    Private ReadOnly ProjectNow As Func(Of VideoProject)
    Private ReadOnly Fetcher As FrameFetcher

    ''' <summary>The bitmaps kept, under the order they arrive in for dropping.</summary>
    Private ReadOnly Kept As New Dictionary(Of String, Bitmap)
    Private ReadOnly Order As New Queue(Of String)
    ''' <summary>The asks not yet begun; the newest is taken first, and the
    ''' oldest are dropped past MostWaiting.</summary>
    Private ReadOnly Waiting As New List(Of Wanted)
    Private ReadOnly Asked As New HashSet(Of String)

    ''' <summary>Raised each time a moment face comes in.</summary>
    Public Event Arrived() Implements FenreVel.IFrameSource.Arrived

    ''' <summary>One while a worker runs; zero when none does.</summary>
    Private Working As Integer = 0
    Private ReadOnly Lasting As New Threading.CancellationTokenSource
    Private Done As Boolean = False
    ''' <summary>When the face of a key last failed; for Patience after,
    ''' no new ask is made for it.</summary>
    Private ReadOnly FailedAt As New Dictionary(Of String, Date)

    Public Sub New(
        PathOf As Func(Of VideoAsset, String),
        ProjectNow As Func(Of VideoProject),
        Fetcher As FrameFetcher)

        Me.PathOf = PathOf
        Me.ProjectNow = ProjectNow
        Me.Fetcher = Fetcher
    End Sub

    Private Shared Function KeyOf(Asset As String, At As Instant) As String
        Return Asset & "@" & At.ToString
    End Function

    ''' <summary>The picture of one moment at its In, or Nothing for now.</summary>
    Public Function FaceOf(Moment As VideoMoment) As Image
        If Moment Is Nothing Then Return Nothing
        Return PictureOf(Moment.Asset, Moment.In)
    End Function

    ''' <summary>The picture of a clip at one moment of its source, or
    ''' Nothing for now, read the same way as a face is.</summary>
    Public Function FrameAt(Clip As FenreVel.ClipVideo, SourceSeconds As Double, Height As Integer) As Image _
            Implements FenreVel.IFrameSource.FrameAt
        Dim On_ As VideoEditClip = TryCast(Clip, VideoEditClip)
        If On_ Is Nothing OrElse On_.AssetId = "" Then Return Nothing
        ' Seconds become a fraction over 4096, with negatives clamped to zero: 2.5 s gives
        ' 10240/4096. CLng rounds to the nearest tick.
        Return PictureOf(On_.AssetId, New Instant(CLng(Math.Max(0, SourceSeconds) * 4096), 4096))
    End Function

    ''' <summary>The picture of one moment of one asset, or Nothing now;
    ''' then the ask is queued.</summary>
    Private Function PictureOf(Asset As String, At As Instant) As Image
        If Done Then Return Nothing
        Dim key As String = KeyOf(Asset, At)

        SyncLock Kept
            Dim lent As Bitmap = Nothing
            ' The kept bitmap itself is lent, not a copy; callers must not dispose it, and Dispose
            ' disposes every bitmap still kept.
            If Kept.TryGetValue(key, lent) Then Return lent
            Dim failedWhen As Date = Nothing
            ' Within Patience of a failure the ask is refused, so a frame that keeps failing is
            ' tried at most once every 15 seconds unless GoOn clears the failures.
            If FailedAt.TryGetValue(key, failedWhen) AndAlso Date.UtcNow - failedWhen < Patience Then Return Nothing
            ' Asked holds each key from its ask until it fails or is dropped from Kept, so
            ' repeated asks while a face is pending or kept do not queue it twice.
            If Not Asked.Add(key) Then Return Nothing
            Waiting.Add(New Wanted With {.Key = key, .Asset = Asset, .At = At})
            Do While Waiting.Count > MostWaiting
                ' A dropped ask leaves Asked too, so the same key can be asked for again later.
                Asked.Remove(Waiting(0).Key)
                Waiting.RemoveAt(0)
            Loop
        End SyncLock

        Start()
        Return Nothing
    End Function

    ''' <summary>How many faces are kept now.</summary>
    Public ReadOnly Property Count As Integer
        Get
            SyncLock Kept
                Return Kept.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>True when one is at work or asked of now.</summary>
    Public ReadOnly Property Busy As Boolean
        Get
            SyncLock Kept
                If Waiting.Count > 0 Then Return True
            End SyncLock
            ' Working is read outside the lock, so Busy can be briefly out of date.
            Return Volatile.Read(Working) > 0
        End Get
    End Property

    ''' <summary>Start one worker, if none goes.</summary>
    Private Sub Start()
        ' Only the caller that moves Working from 0 to 1 starts a worker, so at most one runs at a
        ' time.
        If Interlocked.CompareExchange(Working, 1, 0) = 0 Then
            Task.Run(Function() Run())
        End If
    End Sub

    ''' <summary>A moment face to be made.</summary>
    Private NotInheritable Class Wanted
        Public Key As String
        Public Asset As String
        Public At As Instant
    End Class

    ''' <summary>Makes the faces asked for, newest first, until none is
    ''' left or it is disposed.</summary>
    Private Async Function Run() As Task(Of Integer)
        Try
            Do
                ' While held, wait; the asks stay queued.
                Do While Held AndAlso Not Done
                    Await Task.Delay(40).ConfigureAwait(False)
                Loop
                Dim Asked_ As Wanted = Taken()
                If Asked_ Is Nothing Then
                    ' Working is cleared before Waiting is checked again, so an ask queued just
                    ' after Taken either sees Working at 0 and starts its own worker, or is found
                    ' here.
                    Interlocked.Exchange(Working, 0)
                    SyncLock Kept
                        ' An ask may have come in after Taken: if so, take up
                        ' the work again, unless another worker has.
                        If Waiting.Count = 0 Then Exit Do
                    End SyncLock
                    ' Only reclaim the work if no new worker has claimed it since; otherwise that
                    ' worker takes the ask and this one ends.
                    If Interlocked.CompareExchange(Working, 1, 0) = 0 Then Continue Do
                    Exit Do
                End If
                Try
                    ' One failed face must not end the worker; the rest of the queue still needs
                    ' serving.
                    Await One(Asked_).ConfigureAwait(False)
                Catch
                    SyncLock Kept
                        Asked.Remove(Asked_.Key)
                        FailedAt(Asked_.Key) = Date.UtcNow
                    End SyncLock
                End Try
            Loop While Not Done
        Catch
            ' Clear Working on any escape so a later Start can launch a worker again.
            Interlocked.Exchange(Working, 0)
        End Try
        Return 0
    End Function

    ''' <summary>While True, no worker makes a face; the asks stay queued.</summary>
    Private Held As Boolean = False
    ''' <summary>Holds the workers; no face is made until GoOn.</summary>
    Public Sub Hold()
        Held = True
    End Sub

    ''' <summary>Lets the workers go on, and forgets the failures.</summary>
    Public Sub GoOn()
        SyncLock Kept
            FailedAt.Clear()
        End SyncLock
        Held = False
    End Sub

    ''' <summary>The next ask, the newest first; Nothing when none is left.</summary>
    Private Function Taken() As Wanted
        SyncLock Kept
            If Waiting.Count = 0 Then Return Nothing
            Dim Asked_ As Wanted = Waiting(Waiting.Count - 1)
            Waiting.RemoveAt(Waiting.Count - 1)
            Return Asked_
        End SyncLock
    End Function

    ''' <summary>Makes one face, keeps it, and raises Arrived.</summary>
    Private Async Function One(Asked_ As Wanted) As Task
        Dim key As String = Asked_.Key
        Dim face As Bitmap = Await Fetched(Asked_).ConfigureAwait(False)
        SyncLock Kept
            If face Is Nothing Then
                Asked.Remove(key)
                FailedAt(key) = Date.UtcNow
                Return
            End If
            ' Dispose may have run during the fetch and already cleared Kept, so the new bitmap is
            ' let go rather than kept.
            If Done Then
                face.Dispose()
                Return
            End If
            Kept(key) = face
            Order.Enqueue(key)
            ' The TryGetValue check skips keys in Order that are no longer kept.
            Do While Order.Count > MostKept
                Dim old As String = Order.Dequeue
                Dim gone As Bitmap = Nothing
                If Kept.TryGetValue(old, gone) Then
                    Kept.Remove(old)
                    Asked.Remove(old)
                    '(not disposed: it may still be lent out)
                End If
            Loop
        End SyncLock

        ' Raised on the worker's thread, outside the lock, so handlers on the UI must marshal back
        ' themselves.
        RaiseEvent Arrived()
    End Function

    ''' <summary>One face, or Nothing when it cannot be made now.</summary>
    Private Async Function Fetched(Asked_ As Wanted) As Task(Of Bitmap)
        Dim project As VideoProject = ProjectNow()
        If project Is Nothing OrElse Not FrameFetcher.Ready Then Return Nothing

        Dim asset As VideoAsset = project.AssetById(Asked_.Asset)
        If asset Is Nothing Then Return Nothing
        Dim path As String = PathOf(asset)
        If path = "" OrElse Not IO.File.Exists(path) OrElse FrameStack.IsCloudOnly(path) Then Return Nothing

        ' Hold may have come while this ask waited. Refusing here records a failure, which GoOn
        ' forgets so the frame can be asked for at once.
        If Held Then Return Nothing
        ' Lasting's token lets Dispose cancel a fetch already under way.
        Dim stretch As FrameStretch = Await Fetcher.FetchAsync(path, Asked_.At, FaceBox, Lasting.Token, ProcessPriorityClass.BelowNormal).ConfigureAwait(False)
        If stretch Is Nothing OrElse Done Then Return Nothing

        Dim i As Integer = stretch.IndexAt(Asked_.At)
        ' A negative index falls back to the first frame of the stretch.
        If i < 0 Then i = 0
        Return Fetcher.CopyOf(stretch, i)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Done Then Exit Sub
        ' Done is set first, so PictureOf makes no new asks and One keeps no new faces while the
        ' kept ones are let go.
        Done = True
        Try
            Lasting.Cancel()
        Catch ex As Exception
            '(already going)
        End Try
        SyncLock Kept
            For Each face As Bitmap In Kept.Values
                Try
                    face.Dispose()
                Catch ex As Exception
                    '(already let go)
                End Try
            Next
            Kept.Clear()
            Waiting.Clear()
        End SyncLock
    End Sub

End Class

Public NotInheritable Class MomentMark
    Public ReadOnly Property Id As String
    Public ReadOnly Property LayerId As String
    Public ReadOnly Property Start As Instant
    Public ReadOnly Property [In] As Instant
    Public ReadOnly Property Out As Instant
    Public ReadOnly Property Called As String

    Public Sub New(Id As String, LayerId As String, Start As Instant, [In] As Instant, Out As Instant, Called As String)
        Me.Id = Id
        Me.LayerId = LayerId
        Me.Start = Start
        Me.[In] = [In]
        Me.Out = Out
        ' A missing name is kept as empty, so the messages never hold Nothing.
        Me.Called = If(Called, "")
    End Sub

    ''' <summary>The mark of the moment with this id; Nothing if there is none.</summary>
    Public Shared Function Of_(Project As VideoProject, Id As String) As MomentMark
        For Each One As VideoLayer In Project.Layers
            For Each What As VideoMoment In One.Moments
                ' The first moment with this id, in layer order, wins.
                If What.Id = Id Then Return New MomentMark(What.Id, One.Id, What.Start, What.In, What.Out, MomentVerbs.Called(Project, What))
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Why the moment is not where it was marked; empty if it is.</summary>
    Public Function WhyNot(Before As VideoProject) As String
        Dim one As VideoLayer = Before.Layers.FirstOrDefault(Function(On_) On_.Id = LayerId)
        If one Is Nothing Then Return Called & " was expected on layer " & LayerId & ", and there is no such layer."

        Dim it As VideoMoment = one.Moments.FirstOrDefault(Function(What) What.Id = Id)
        If it Is Nothing Then Return Called & " was expected on " & MomentVerbs.LayerCalled(Before, LayerId) & ", and it is not there."

        If it.Start <> Start Then _
                Return Called & " was expected to start at " & MomentVerbs.TimeOf(Before, Start) &
                    ", and it starts at " & MomentVerbs.TimeOf(Before, it.Start) & "."

        If it.In <> [In] OrElse it.Out <> Out Then _
                Return Called & " was expected to run from " & [In].ToString & " to " & Out.ToString &
                    " of its footage, and it runs from " & it.In.ToString & " to " & it.Out.ToString & "."

        Return ""
    End Function
End Class

Public MustInherit Class MomentStep : Inherits VideoStep

    ''' <summary>Why the first mark whose moment is not where expected is
    ''' not; empty when all of them are.</summary>
    Protected Shared Function WhyNotAll(Before As VideoProject, Marks As IEnumerable(Of MomentMark)) As String
        For Each mark As MomentMark In Marks
            Dim why As String = mark.WhyNot(Before)
            If why <> "" Then Return why
        Next
        Return ""
    End Function

    Protected Shared Function Names(Marks As IReadOnlyList(Of MomentMark)) As String
        If Marks.Count = 1 Then Return Marks(0).Called
        ' Zero marks read as "0 moments"; the invariant culture keeps the number free of local
        ' formatting.
        Return Marks.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " moments"
    End Function
End Class

Public NotInheritable Class SplitStep : Inherits MomentStep
    Public ReadOnly Property Mark As MomentMark
    Public ReadOnly Property At As Instant
    Public ReadOnly Property NewId As String

    ''' <summary>Splits the marked moment at At; the part past it becomes a
    ''' new moment with NewId.</summary>
    Public Sub New(Mark As MomentMark, At As Instant, NewId As String, Said As String)
        Me.Mark = Mark
        Me.At = At
        Me.NewId = NewId
        Me.Said_ = Said
    End Sub

    Private ReadOnly Said_ As String

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Split " & Mark.Called & " at " & Said_
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        ' A step applied to a project where the moment has moved or changed fails with a reason
        ' instead of splitting other footage.
        Dim why As String = Mark.WhyNot(Before)
        If why <> "" Then Return EditResult(Of VideoProject).Lost(why)

        ' At times the frame rate gives the frame number. At 30 fps a split at 2.5 s is frame 75,
        ' while 1/60 s is half a frame and fails the check below.
        Dim where As Long = (At * Before.Rate).Rounded
        'The split must fall on a frame.
        If New Instant(where, 1) / Before.Rate <> At Then _
                Return EditResult(Of VideoProject).Lost("The split was expected at " & MomentVerbs.TimeOf(Before, At) & ", which is not a frame of the video now.")

        Dim after As VideoProject = Planner.Split(Before, Mark.Id, where, NewId, why)
        If after Is Nothing Then Return EditResult(Of VideoProject).Lost(why)

        Return EditResult(Of VideoProject).Made(after)
    End Function
End Class
