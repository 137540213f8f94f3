''' <summary>
''' The program's busy state, held for as long as an instance lives: the first one shows the
''' wait cursor, and the cursor comes back when the last is disposed. Also where the program
''' keeps its log.
''' </summary>
Public NotInheritable Class Busy
    Implements IDisposable

    ' Busy states open at once; only the first changes the cursor.
    Private Shared Depth As Integer = 0
    Private Shared ReadOnly Gate As New Object
    Private Done As Boolean = False

    ''' <summary>
    ''' While True, a new busy state shows nothing, so work done quietly does not flicker the
    ''' cursor.
    ''' </summary>
    Public Shared Property Quiet As Boolean = False

    ''' <summary>
    ''' The log the program and its background work write to.
    ''' </summary>
    Public Shared ReadOnly Property Log As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                        "Norbenia", "Desktop Minder", "Desktop Minder.log")

    ''' <param name="Working">True while the program still answers (the arrow with the
    ''' hourglass), False for the plain wait cursor.</param>
    Public Sub New(Working As Boolean)
        SyncLock Gate
            Depth += 1
            If Depth > 1 OrElse Quiet Then Return
        End SyncLock
        Shown(If(Working, Cursors.AppStarting, Cursors.WaitCursor))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Done Then Return
        Done = True
        SyncLock Gate
            Depth -= 1
            If Depth > 0 Then Return
        End SyncLock
        Shown(Cursors.Default)
    End Sub

    Private Shared Sub Shown(Look As Cursor)
        ' The cursor belongs to the drawing thread; from any other it is left as it is.
        Try
            Cursor.Current = Look
        Catch ex As Exception
        End Try
    End Sub

End Class
