' Loads big and small shell icons for file views on six background STA threads and hands them back
' on the UI thread. Fetch queues a Job in the Pile kept for its owning control, pulses Gate and
' starts the threads once. Each thread loops in Serve: Take waits on Gate until a job is free and
' not Holding, Next_ drops empty or disposed piles, and Chosen picks the job by priority. Serve
' checks again that the job is still wanted, draws both sizes through FileItem.RealIcon, then
' posts WhenReady through BeginInvoke to the owner or its form.
Imports System.IO
Imports System.Threading
Imports FenreVel

Public NotInheritable Class IconLoader

    'Shell icons for file views, drawn by a few STA threads. Each owning control
    'keeps its own pile; shown windows and the items in view go first.
    Private Shared ReadOnly Piles As New List(Of Pile)()
    ''' <summary>
    ''' Lock for Piles, Hands and Held, and also the monitor that worker threads wait on in Take.
    ''' </summary>
    Private Shared ReadOnly Gate As Object = New Object()
    ''' <summary>
    ''' Filled once by Start and never cleared, so a non-empty list means the threads are already
    ''' running.
    ''' </summary>
    Private Shared ReadOnly Hands As New List(Of Thread)()
    Private Const Many As Integer = 6
    ''' <summary>
    ''' Read and written only under Gate; see Holding.
    ''' </summary>
    Private Shared Held As Boolean = False

    'How many jobs at the head of a shown pile are checked for being in view.
    Public Shared Property Glance As Integer = 48

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing is queued for an empty path or a missing owner. BigSide is raised to at least 32, so
    ''' 16 becomes 32. Jobs are not merged: asking twice for one path queues two jobs.
    ''' </summary>
    Public Shared Sub Fetch(FullPath As String, Owner As Control, StillWanted As Func(Of Boolean),
                            WhenReady As Action(Of Image, Image), Optional BigSide As Integer = 32,
                            Optional InView As Func(Of Boolean) = Nothing, Optional WantSmall As Boolean = True,
                            Optional OnlyIfPresent As Boolean = False)
        If Not String.IsNullOrEmpty(FullPath) AndAlso Owner IsNot Nothing Then
            Dim Work As New Job With {.FullPath = FullPath, .Owner = Owner, .StillWanted = StillWanted,
                                      .InView = InView, .WhenReady = WhenReady, .BigSide = Math.Max(32, BigSide),
                                      .WantSmall = WantSmall, .OnlyIfPresent = OnlyIfPresent}
            SyncLock Gate
                ' Piles are matched by reference to the owning control, so each control has at
                ' most one pile.
                Dim Heap As Pile = Piles.FirstOrDefault(Function(P) P.Owner Is Owner)
                If Heap Is Nothing Then
                    Heap = New Pile With {.Owner = Owner}
                    Piles.Add(Heap)
                End If
                Heap.Jobs.Add(Work)
                ' Wakes one thread waiting in Take, enough for the one job just added.
                Monitor.Pulse(Gate)
            End SyncLock
            ' Called after the lock is released; Start takes Gate itself and does nothing after
            ' the first call.
            Start()
        End If
    End Sub

    Private Shared Sub Start()
        SyncLock Gate
            ' Checked under Gate, so two Fetch calls racing here cannot both start a set of
            ' threads.
            If Hands.Count > 0 Then Return
            For Number As Integer = 1 To Many
                Dim Hand As New Thread(AddressOf Serve) With {
                    .IsBackground = True,
                    .Name = "Shell icons " & Number.ToString(),
                    .Priority = ThreadPriority.BelowNormal}
                ' The apartment state has to be set before Start, or the thread would not run as
                ' STA.
                Hand.SetApartmentState(ApartmentState.STA)
                Hands.Add(Hand)
                Hand.Start()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Never returns. Any exception from a job is swallowed, so one bad path costs only that job
    ''' and never the thread.
    ''' </summary>
    Private Shared Sub Serve()
        While True
            Dim Work As Job = Take()
            Try
                ' Next_ already checked this under Gate; the owner may have changed since then.
                ' Missing paths are skipped only when the caller asked for OnlyIfPresent.
                If Not Wanted(Work) Then Continue While
                If Work.OnlyIfPresent AndAlso Not File.Exists(Work.FullPath) AndAlso Not Directory.Exists(Work.FullPath) Then Continue While
                Dim Big As Image = FileItem.RealIcon(Work.FullPath, Work.BigSide)
                Dim Small As Image = If(Work.WantSmall, FileItem.RealIcon(Work.FullPath, 16), Nothing)
                ' When neither size could be drawn, WhenReady is never called for this job.
                If Big Is Nothing AndAlso Small Is Nothing Then Continue While

                'The window may have moved on while the shell was drawing.
                If Not Wanted(Work) Then Continue While

                Dim Target As Control = Wire(Work.Owner)
                If Target Is Nothing Then Continue While
                ' Wanted is checked a third time on the UI thread, because the owner can be
                ' disposed between posting and running.
                Target.BeginInvoke(Sub()
                                       If Wanted(Work) Then
                                           Using Ledger.Timing("icon delivered")
                                               Work.WhenReady(Big, Small)
                                           End Using
                                       End If
                                   End Sub)
            Catch Ex As Exception
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Diagnostic text with one entry per pile, e.g. a label, then its job count, then "(shown)".
    ''' Piles are pruned only in Next_, so a disposed owner can still appear here as "(gone)".
    ''' </summary>
    Public Shared Function Outstanding() As String
        SyncLock Gate
            Dim Lines As New List(Of String)()
            For Each Heap As Pile In Piles
                Dim Label As String = "?"
                ' Reading the owner's name can throw, for example when called off the UI thread;
                ' the label then stays "?".
                Try
                    Label = Heap.Owner.GetType().Name & " """ & Heap.Owner.Name & """"
                Catch Ex As Exception
                End Try
                Lines.Add(Label & ": " & Heap.Jobs.Count & If(Shown(Heap.Owner), " (shown)", " (hidden)") & If(Gone(Heap.Owner), " (gone)", ""))
            Next
            Return If(Lines.Count = 0, "(nothing waiting)", String.Join("; ", Lines))
        End SyncLock
    End Function

    'While held, the threads take no new work.
    Public Shared Property Holding As Boolean
        Get
            SyncLock Gate
                Return Held
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Gate
                Held = value
                ' Wakes every waiting thread so each one rechecks Held. On release they go back to
                ' taking work, and while held they go back to waiting.
                Monitor.PulseAll(Gate)
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Loops because a wake-up does not promise a job: another thread may have taken it, or Held
    ''' may still be set.
    ''' </summary>
    Private Shared Function Take() As Job
        SyncLock Gate
            Do
                If Not Held Then
                    Dim Work As Job = Next_()
                    If Work IsNot Nothing Then Return Work
                End If
                Monitor.Wait(Gate)
            Loop
        End SyncLock
    End Function

    ''' <summary>
    ''' A job taken by Chosen is already out of its pile, so an unwanted one is simply dropped and
    ''' the loop picks again. Returns Nothing only when no pile has a job left.
    ''' </summary>
    Private Shared Function Next_() As Job
        Dim Work As Job
        Do
            Piles.RemoveAll(Function(P As Pile) P.Jobs.Count = 0 OrElse Gone(P.Owner))
            Work = Chosen()
            If Work Is Nothing Then Return Nothing
        Loop While Not Wanted(Work)
        Return Work
    End Function

    'In view on a shown window first, then anything on a shown window, then the rest.
    Private Shared Function Chosen() As Job
        ' Only the first Glance jobs of each shown pile are tried with InView. With Glance 48 and
        ' a pile of 200 jobs, jobs 48 to 199 can win only in the later passes. When Glance is 0 or
        ' less, this pass does nothing.
        For Each Heap As Pile In Piles
            If Shown(Heap.Owner) Then
                For Index As Integer = 0 To Math.Min(Heap.Jobs.Count, Glance) - 1
                    If Seen(Heap.Jobs(Index)) Then Return Lifted(Heap, Index)
                Next
            End If
        Next
        ' Next_ has just removed empty piles, so index 0 exists in every pile reached here.
        For Each Heap As Pile In Piles
            If Shown(Heap.Owner) Then Return Lifted(Heap, 0)
        Next
        ' Piles keep the order in which they were made, so the first owner that asked wins among
        ' hidden ones.
        For Each Heap As Pile In Piles
            If Heap.Jobs.Count > 0 Then Return Lifted(Heap, 0)
        Next
        Return Nothing
    End Function

    Private Shared Function Lifted(Heap As Pile, Index As Integer) As Job
        Dim Work As Job = Heap.Jobs(Index)
        Heap.Jobs.RemoveAt(Index)
        Return Work
    End Function

    Private Shared Function Shown(Owner As Control) As Boolean
        Try
            ' Shown means only "visible and not disposed"; it does not check whether the window is
            ' covered or on screen.
            Return Owner IsNot Nothing AndAlso Not Owner.IsDisposed AndAlso Owner.Visible
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Gone(Owner As Control) As Boolean
        Try
            Return Owner Is Nothing OrElse Owner.IsDisposed
        Catch Ex As Exception
            Return True
        End Try
    End Function

    Private Shared Function Seen(Work As Job) As Boolean
        Try
            ' A job without InView never wins the first pass in Chosen. A throwing callback counts
            ' as not in view.
            Return Work.InView IsNot Nothing AndAlso Work.InView()
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Wanted(Work As Job) As Boolean
        Try
            If Work Is Nothing Then Return False
            If Work.Owner Is Nothing OrElse Work.Owner.IsDisposed Then Return False
            ' A missing StillWanted callback means always wanted. One that throws makes the job
            ' unwanted.
            If Work.StillWanted IsNot Nothing AndAlso Not Work.StillWanted() Then Return False
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    'The control to deliver through: the owner, or its form if the owner has no handle yet.
    Private Shared Function Wire(Owner As Control) As Control
        Try
            If Owner Is Nothing OrElse Owner.IsDisposed Then Return Nothing
            ' BeginInvoke needs a window handle; with none on the owner or its form, the icons are
            ' dropped.
            If Owner.IsHandleCreated Then Return Owner
            Dim Host As Control = Owner.FindForm()
            If Host IsNot Nothing AndAlso Not Host.IsDisposed AndAlso Host.IsHandleCreated Then Return Host
            Return Nothing
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' One request. FullPath and Owner are never empty here, since Fetch checks them first.
    ''' </summary>
    Private NotInheritable Class Job
        Public FullPath As String
        Public Owner As Control
        Public StillWanted As Func(Of Boolean)
        Public InView As Func(Of Boolean)
        Public WhenReady As Action(Of Image, Image)
        Public BigSide As Integer
        Public WantSmall As Boolean = True
        Public OnlyIfPresent As Boolean = False
    End Class

    ''' <summary>
    ''' The jobs for one owner, taken from the head unless Chosen finds an in-view one further down.
    ''' </summary>
    Private NotInheritable Class Pile
        Public Owner As Control
        Public ReadOnly Jobs As New List(Of Job)()
    End Class

End Class
