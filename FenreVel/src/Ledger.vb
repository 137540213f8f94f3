''' <summary>
''' Notes how long named pieces of work took, so that a stall of the drawing thread can be told
''' together with the work that ran in it.
''' </summary>
Public NotInheritable Class Ledger
    ''' <summary>Work quicker than this, in milliseconds, is not noted.</summary>
    Private Const Noteworthy As Long = 50
    ''' <summary>Only the latest notes are kept.</summary>
    Private Const Kept As Integer = 20

    Private Shared ReadOnly Gate As New Object
    Private Shared ReadOnly Notes As New List(Of String)

    Private Sub New()
    End Sub

    ''' <summary>Times the work until the answer is disposed: <c>Using Ledger.Timing("...")</c>.</summary>
    Public Shared Function Timing(ByVal What As String) As IDisposable
        Return New Watch(What)
    End Function

    ''' <summary>Notes that a piece of work took so many milliseconds. Safe on any thread.</summary>
    Public Shared Sub Note(ByVal What As String, ByVal Milliseconds As Long)
        If Milliseconds < Noteworthy Then Return
        SyncLock Gate
            Notes.Add(What & " " & Milliseconds & " ms")
            If Notes.Count > Kept Then Notes.RemoveAt(0)
        End SyncLock
    End Sub

    ''' <summary>The work noted since the last call, oldest first, and starts afresh.</summary>
    Public Shared Function Since() As String
        SyncLock Gate
            Dim Said As String = If(Notes.Count = 0, "no slow work noted", String.Join("; ", Notes))
            Notes.Clear()
            Return Said
        End SyncLock
    End Function

    Private NotInheritable Class Watch
        Implements IDisposable

        Private ReadOnly What As String
        Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()

        Public Sub New(ByVal What As String)
            Me.What = What
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Note(What, Clock.ElapsedMilliseconds)
        End Sub
    End Class
End Class
