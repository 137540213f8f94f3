Imports System.Diagnostics

''' <summary>
''' A ledger of how long the drawing thread spent on its larger jobs. Each job is timed with
''' <c>Using Ledger.Timing("what")</c> or noted with Note; Since reads back what was noted since it
''' was last read, the longest first, so the watchdog can say what the thread was busy with when
''' it fell silent.
''' </summary>
Public NotInheritable Class Ledger

    Private Sub New()
    End Sub

    ''' <summary>At most this many notes are kept between two readings; the oldest go first.</summary>
    Private Const Kept As Integer = 256

    Private Shared ReadOnly Notes As New List(Of KeyValuePair(Of String, Long))

    ''' <summary>Times a job until the returned timer is disposed, then notes it.</summary>
    Public Shared Function Timing(What As String) As IDisposable
        Return New Timer(What)
    End Function

    ''' <summary>Notes a job and how long it took.</summary>
    Public Shared Sub Note(What As String, Milliseconds As Long)
        SyncLock Notes
            If Notes.Count >= Kept Then Notes.RemoveAt(0)
            Notes.Add(New KeyValuePair(Of String, Long)(If(What, ""), Milliseconds))
        End SyncLock
    End Sub

    ''' <summary>What was noted since the last reading, such as "desktop furnished 1520 ms,
    ''' buttons placed 12 ms", longest first, or "nothing noted"; the ledger starts afresh.</summary>
    Public Shared Function Since() As String
        Dim Read As List(Of KeyValuePair(Of String, Long))
        SyncLock Notes
            Read = Notes.ToList()
            Notes.Clear()
        End SyncLock
        If Read.Count = 0 Then Return "nothing noted"
        Return String.Join(", ", Read.OrderByDescending(Function(One) One.Value).Take(8).
                           Select(Function(One) One.Key & " " & One.Value.ToString() & " ms"))
    End Function

    Private NotInheritable Class Timer
        Implements IDisposable

        Private ReadOnly What As String
        Private ReadOnly Watch As Stopwatch = Stopwatch.StartNew()
        Private Done As Boolean = False

        Public Sub New(NewWhat As String)
            What = NewWhat
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Done Then Exit Sub
            Done = True
            Note(What, Watch.ElapsedMilliseconds)
        End Sub
    End Class

End Class
