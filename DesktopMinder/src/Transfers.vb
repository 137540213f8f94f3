Imports System.Threading

''' <summary>
''' The file transfers (copies, moves, deletes) of the whole program, done one after another in the
''' order they were asked for. Each is a Job the strip along the window's foot tells about, and the
''' list behind it can cancel while it waits. Changed is raised on the thread that asked for the
''' job (the window's), so handlers may touch controls.
''' </summary>
Public NotInheritable Class Transfers

    Public Shared Event Changed As EventHandler

    Private Shared ReadOnly Gate As New Object
    Private Shared ReadOnly Line As New List(Of Job)
    ' The last job queued; the next starts when it ends.
    Private Shared Tail As Task = Task.CompletedTask

    Private Sub New()
    End Sub

    ''' <summary>One transfer: what it does, to how many items, into where, and how far it is.</summary>
    Public NotInheritable Class Job

        Public ReadOnly Property Verb As String
        Public ReadOnly Property Count As Integer
        Public ReadOnly Property Into As String
        Friend ReadOnly Property Deletes As Boolean
        ''' <summary>The items the transfer takes.</summary>
        Public ReadOnly Property Sources As IReadOnlyList(Of String)
        Friend ReadOnly Asker As SynchronizationContext

        Private _Done As Integer
        Private _Current As String = ""
        Private _Waiting As Boolean
        Private _Running As Boolean
        Private _Canceled As Boolean

        Friend Sub New(Verb As String, Count As Integer, Into As String, Deletes As Boolean, Optional Sources As IEnumerable(Of String) = Nothing)
            Me.Sources = If(Sources, Enumerable.Empty(Of String)()).ToList()
            Me.Verb = Verb
            Me.Count = Count
            Me.Into = If(Into, "")
            Me.Deletes = Deletes
            Asker = SynchronizationContext.Current
        End Sub

        ''' <summary>How many items are finished.</summary>
        Public Property Done As Integer
            Get
                Return _Done
            End Get
            Friend Set(value As Integer)
                _Done = value
                Tell(Me)
            End Set
        End Property

        ''' <summary>The name of the item at hand, or "".</summary>
        Public Property Current As String
            Get
                Return _Current
            End Get
            Friend Set(value As String)
                _Current = If(value, "")
                Tell(Me)
            End Set
        End Property

        ''' <summary>Whether it waits for the person's answer.</summary>
        Public Property Waiting As Boolean
            Get
                Return _Waiting
            End Get
            Friend Set(value As Boolean)
                _Waiting = value
                Tell(Me)
            End Set
        End Property

        Public Property Running As Boolean
            Get
                Return _Running
            End Get
            Friend Set(value As Boolean)
                _Running = value
                Tell(Me)
            End Set
        End Property

        Public ReadOnly Property Canceled As Boolean
            Get
                Return _Canceled
            End Get
        End Property

        ''' <summary>How much is done, from 0 to 100.</summary>
        Public ReadOnly Property Percent As Integer
            Get
                Return If(Count <= 0, 0, Math.Min(100, Done * 100 \ Count))
            End Get
        End Property

        ''' <summary>Asks it to stop: one waiting never starts, one running stops after the item at hand.</summary>
        Public Sub Cancel()
            _Canceled = True
            Tell(Me)
        End Sub

    End Class

    ''' <summary>How a transfer ended.</summary>
    Public NotInheritable Class Outcome
        ''' <summary>Every item was done, none failed and nothing was canceled.</summary>
        Public Property Completed As Boolean
        Public Property Canceled As Boolean
        ''' <summary>Where each item moved or copied went, by where it was.</summary>
        Public ReadOnly Property Landed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The items that could not be done, with why.</summary>
        Public ReadOnly Property Failed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>The transfer going on now, or Nothing.</summary>
    Public Shared ReadOnly Property Running As Job
        Get
            SyncLock Gate
                Return Line.FirstOrDefault(Function(J) J.Running)
            End SyncLock
        End Get
    End Property

    ''' <summary>Every transfer not yet over, the running one first.</summary>
    Public Shared Function Queued() As IReadOnlyList(Of Job)
        SyncLock Gate
            Return Line.ToList()
        End SyncLock
    End Function

    ''' <summary>Whether anything is being deleted or waits to be.</summary>
    Public Shared ReadOnly Property Deleting As Boolean
        Get
            SyncLock Gate
                Return Line.Any(Function(J) J.Deletes)
            End SyncLock
        End Get
    End Property

    ''' <summary>Ends when every transfer queued so far is over.</summary>
    Public Shared Function WhenIdle() As Task
        SyncLock Gate
            Return Tail
        End SyncLock
    End Function

    ''' <summary>Queues the work behind every transfer asked for before it; the work reports on the job
    ''' as it goes and fills in the outcome. A job canceled while it waits ends without working.</summary>
    Friend Shared Function Run(Made As Job, Work As Action(Of Job, Outcome)) As Task(Of Outcome)
        Dim Ended As New Outcome
        Dim Mine As Task(Of Outcome)
        SyncLock Gate
            Line.Add(Made)
            Mine = Tail.ContinueWith(Function(Before)
                                         Try
                                             If Made.Canceled Then
                                                 Ended.Canceled = True
                                             Else
                                                 Made.Running = True
                                                 Work(Made, Ended)
                                                 Ended.Canceled = Made.Canceled
                                                 Ended.Completed = Not Ended.Canceled AndAlso Ended.Failed.Count = 0
                                             End If
                                         Catch ex As Exception
                                             Ended.Completed = False
                                         Finally
                                             SyncLock Gate
                                                 Line.Remove(Made)
                                             End SyncLock
                                             Made.Running = False
                                         End Try
                                         Return Ended
                                     End Function, CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default)
            Tail = Mine
        End SyncLock
        Tell(Made)
        Return Mine
    End Function

    ' Raises Changed where the job was asked for, so the window hears it on its own thread.
    Private Shared Sub Tell(About As Job)
        Dim Where As SynchronizationContext = About.Asker
        If Where Is Nothing OrElse Where Is SynchronizationContext.Current Then
            Raise()
        Else
            Where.Post(Sub() Raise(), Nothing)
        End If
    End Sub

    Private Shared Sub Raise()
        Try
            RaiseEvent Changed(Nothing, EventArgs.Empty)
        Catch ex As Exception
        End Try
    End Sub

End Class
