''' <summary>A calendar source: pulls a range of days of events from a source, one pull at a
''' time, with pulls in flight cancellable at once.</summary>
Partial Public MustInherit Class Engine_Calendar
    Inherits Engine_Base

    Public NotOverridable Overrides ReadOnly Property Kind As String
        Get
            Return "Calendar"
        End Get
    End Property

    ''' <summary>The range a calendar minder pulls around a day, counted from the first of its
    ''' month: a year back and two years and a month ahead.</summary>
    Public Shared Sub WantedWindow(Around As Date, ByRef FromDay As Date, ByRef ToDay As Date)
        ' Counting from the first of the month gives every day of a month the same window.
        Dim MonthOf As Date = New Date(Around.Year, Around.Month, 1)
        FromDay = MonthOf.AddMonths(-12)
        ' For a day in March this runs from the first of March a year before to the first of April
        ' two years after.
        ToDay = MonthOf.AddMonths(25)
    End Sub

    ''' <summary>Pulls down the calendar events of a range of days from the source.</summary>
    ''' <param name="FromDay">The day the window opens.</param>
    ''' <param name="ToDay">The day the window closes.</param>
    ''' <param name="Zone">The zone the calendar is watched in.</param>
    ''' <param name="Cancel">Stops the pull.</param>
    Public MustOverride Function Pull(FromDay As Date, ToDay As Date, Zone As TimeZoneInfo,
                                      Cancel As Threading.CancellationToken) As Task(Of EngineReport)

    ' One pull at a time (Door); every pull is linked with Aborting, which CancelPulls swaps
    ' out and cancels to stop the pulls already in flight.
    Private ReadOnly Door As New Threading.SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Not ReadOnly because CancelPulls swaps it. Read and swap it only under AbortingLock.
    ''' </summary>
    Private Aborting As New Threading.CancellationTokenSource()
    Private ReadOnly AbortingLock As New Object

    Private Function Linked(Cancel As Threading.CancellationToken) As Threading.CancellationTokenSource
        SyncLock AbortingLock
            ' Linking under the lock means a pull joins either the source about to be cancelled or
            ' its replacement, and never one that is half-swapped.
            Return Threading.CancellationTokenSource.CreateLinkedTokenSource(Cancel, Aborting.Token)
        End SyncLock
    End Function

    Private Shared Function Said(Trouble As String, Canceled As Boolean, At As Date) As EngineReport
        Return New EngineReport With {.Trouble = Trouble, .Canceled = Canceled, .At = At}
    End Function

    ''' <summary>Cancels the pulls in flight at once and puts a fresh canceller in place for
    ''' the pulls to come.</summary>
    Public Sub CancelPulls()
        Dim Canceller As Threading.CancellationTokenSource
        SyncLock AbortingLock
            Canceller = Aborting
            ' The fresh source is in place before the old one is cancelled, so pulls that start
            ' afterwards are not stopped.
            Aborting = New Threading.CancellationTokenSource()
        End SyncLock
        Try
            ' This runs outside the lock so cancel callbacks never run while AbortingLock is held.
            ' Exceptions from those callbacks are dropped.
            Canceller.Cancel()
        Catch
        End Try
    End Sub

    ''' <summary>What an open of this source ought to be labelled; empty by default.</summary>
    Public Overridable ReadOnly Property OpenLabel As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>What page an event belongs to; by default its Page.</summary>
    Public Overridable Function PageOf(Entry As CalendarEvent) As String
        Return Entry.Page
    End Function

    ''' <summary>Pulls the wanted window around a day, one pull at a time, unless the source is
    ''' not due and Force is not set.</summary>
    ''' <param name="Cancel">Stops the pull.</param>
    ''' <param name="Force">Pulls even when no refresh is due.</param>
    Public Async Function Refresh(Around As Date, Now_ As Date, Zone As TimeZoneInfo, Cancel As Threading.CancellationToken, Optional Force As Boolean = False) As Task(Of EngineReport)
        Dim FromDay As Date
        Dim ToDay As Date
        WantedWindow(Around, FromDay, ToDay)
        Try
            ' A cancelled wait returns before the Try that releases Door, because Door was never
            ' taken.
            Await Door.WaitAsync(Cancel).ConfigureAwait(False)
        Catch Stopped As OperationCanceledException
            Return Said("", True, Now_)
        End Try
        Try
            ' Due is checked only after Door is taken, so a pull that just finished is taken into
            ' account.
            If Not Force AndAlso Not Due(Now_) Then
                Return New EngineReport With {.Ok = True, .Skipped = True, .At = Now_}
            End If
            Using Squeezed As Threading.CancellationTokenSource = Linked(Cancel)
                ' The pull runs on the pool while Door is held, so a second pull waits for it.
                Dim Report As EngineReport
                Try
                    Report = Await Task.Run(Function() Pull(FromDay, ToDay, Zone, Squeezed.Token)).ConfigureAwait(False)
                Catch Stopped As OperationCanceledException
                    Report = Said("", True, Now_)
                Catch Fail As Exception
                    Report = Said(Fail.Message, False, Now_)
                End Try
                If Report Is Nothing Then Report = Said("The source gave no answer.", False, Now_)
                ' At is always Now_, whatever Pull set.
                Report.At = Now_
                ' A cancelled report counts as neither pulled nor failed, so the refresh schedule
                ' stays as it was.
                If Report.Ok OrElse Report.Partial Then
                    Pulled(Now_)
                ElseIf Not Report.Canceled Then
                    Failed(Now_)
                End If
                Return Report
            End Using
        Finally
            Door.Release()
        End Try
    End Function

    ''' <summary>Pulls a given range of days, one pull at a time.</summary>
    Public Async Function PullRange(FromDay As Date, ToDay As Date, Zone As TimeZoneInfo, Cancel As Threading.CancellationToken) As Task(Of EngineReport)
        Try
            ' Unlike Refresh, this ignores Due and never calls Pulled or Failed.
            Await Door.WaitAsync(Cancel).ConfigureAwait(False)
        Catch Stopped As OperationCanceledException
            Return Said("", True, DateTime.Now)
        End Try
        Try
            Using Squeezed As Threading.CancellationTokenSource = Linked(Cancel)
                Try
                    Dim Report As EngineReport
                    Report = Await Task.Run(Function() Pull(FromDay, ToDay, Zone, Squeezed.Token)).ConfigureAwait(False)
                    If Report Is Nothing Then Report = Said("The source gave no answer.", False, DateTime.Now)
                    Return Report
                Catch Stopped As OperationCanceledException
                    Return Said("", True, DateTime.Now)
                Catch Fail As Exception
                    Return Said(Fail.Message, False, DateTime.Now)
                End Try
            End Using
        Finally
            Door.Release()
        End Try
    End Function

    ''' <summary>Cancels the pulls in flight, waits for the door, and carries out Does while no
    ''' pull can run.</summary>
    Public Async Function Quiesced(Does As Func(Of Task)) As Task
        CancelPulls()
        ' The wait has no token, so it lasts until the running pull ends.
        Await Door.WaitAsync().ConfigureAwait(False)
        Try
            Await Does().ConfigureAwait(False)
        Finally
            Door.Release()
        End Try
    End Function

End Class
