Imports NAudio.Wave
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Raises and lowers the audio priority of playback. Raise and Lower are
''' counted: while any player holds the line, the process runs at High
''' priority, and the last to let go restores what it was before.
''' ThisThread boosts the calling thread to Highest and, once per thread,
''' to "Pro Audio" multimedia scheduling (via AvSetMmThreadCharacteristicsW).
''' </summary>
Public Module SoundPriority

    ''' <summary>Whether this thread has been blessed already.</summary>
    <ThreadStatic> Private Boosted As Boolean

    ''' <summary>Boost the calling thread's multimedia-class scheduling.
    ''' Windows only; a failure elsewhere is swallowed by the caller.</summary>
    <DllImport("avrt.dll", CharSet:=CharSet.Unicode, SetLastError:=True, EntryPoint:="AvSetMmThreadCharacteristicsW")> _
    Private Function AvSetMmThreadCharacteristicsW(TaskName As String, ByRef TaskIndex As Integer) As IntPtr
    End Function

    Private ReadOnly Gate As New Object
    Private Holders As Integer = 0
    Private Before As ProcessPriorityClass = ProcessPriorityClass.Normal
    Private Changed As Boolean = False

    ''' <summary>Current players' standing out for sound.</summary>
    Public ReadOnly Property Holding As Integer
        Get
            SyncLock Gate
                Return Holders
            End SyncLock
        End Get
    End Property

    ''' <summary>A player's voice taking station — the first standing out
    ''' bumps the process up to High priority when it was lower, and the
    ''' last standing down puts it back.</summary>
    Public Sub Raise()
        SyncLock Gate
            Holders += 1
            ' Only the first holder records the old priority and raises it.
            If Holders > 1 Then Exit Sub
            Try
                Using Me_ = Process.GetCurrentProcess
                    Before = Me_.PriorityClass
                    ' High and RealTime are left as they are, so Lower has nothing to restore.
                    If Before = ProcessPriorityClass.Idle OrElse Before = ProcessPriorityClass.BelowNormal OrElse Before = ProcessPriorityClass.Normal OrElse Before = ProcessPriorityClass.AboveNormal _
                        Then Me_.PriorityClass = ProcessPriorityClass.High : Changed = True
                End Using
            Catch ex As Exception
                ' If reading or setting the priority fails, Lower will not restore it.
                Changed = False
            End Try
        End SyncLock
    End Sub

    ''' <summary>A player's voice standing its station down.</summary>
    Public Sub Lower()
        SyncLock Gate
            ' An unmatched Lower is ignored, so the count never goes below zero.
            If Holders <= 0 Then Exit Sub
            Holders -= 1
            If Holders > 0 Then Exit Sub
            ' Only restore the priority when Raise changed it.
            If Changed Then
                Try
                    Using Me_ = Process.GetCurrentProcess
                        Me_.PriorityClass = Before
                    End Using
                Catch ex As Exception
                End Try
            End If
            Changed = False
        End SyncLock
    End Sub

    ''' <summary>Boost the calling thread's voice — Highest thread priority,
    ''' and once per non-pool thread a go at "Pro Audio" scheduling.
    ''' Called by the play-thread loop; idempotent.</summary>
    Public Sub ThisThread()
        Dim Me_ = Thread.CurrentThread
        If Me_.Priority <> ThreadPriority.Highest Then
            Try : Me_.Priority = ThreadPriority.Highest : Catch ex As Exception : End Try
        End If
        ' Pool threads are skipped because the "Pro Audio" class stays on a thread until
        ' reverted, and it would follow the thread back into the pool.
        If Not Boosted AndAlso Not Me_.IsThreadPoolThread Then
            ' Boosted is per thread and is set before the call, so a failing call is never
            ' retried on that thread.
            Boosted = True
            Try
                Dim Task = 0
                AvSetMmThreadCharacteristicsW("Pro Audio", Task)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>Wraps the given source (feeder) so that each read first
    ''' boosts the thread doing the reading.</summary>
    Public Function Ahead(Source As IWaveProvider) As IWaveProvider
        Return New Raised(Source)
    End Function

    Private NotInheritable Class Raised : Implements IWaveProvider
        Private ReadOnly Inner As IWaveProvider
        Public Sub New(NewInner As IWaveProvider)
            Inner = NewInner
        End Sub
        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return Inner.WaveFormat
            End Get
        End Property
        Public Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer Implements IWaveProvider.Read
            ' The boost runs on every Read, so whichever thread pulls the audio gets raised.
            ' After the first Read it only checks the thread priority.
            SoundPriority.ThisThread()
            Return Inner.Read(Buffer, Offset, Count)
        End Function
    End Class

End Module
