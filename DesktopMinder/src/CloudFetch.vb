Imports FenreVel

''' <summary>
''' Tells, in the status layer, that a file is being downloaded from OneDrive, or is
''' still being opened, while something waits on it.
''' </summary>
Public NotInheritable Class CloudFetch

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Raised when <see cref="Activity"/> changes.
    ''' </summary>
    Public Shared Event Changed()

    Private Shared _Said As String = ""

    ''' <summary>WORDS being said RIGHT NOW: NOTHING ("") if none is.</summary>
    Public Shared ReadOnly Property Activity As String
        Get
            Return _Said
        End Get
    End Property

    ' Latest ticket given out; a newer one wins.
    Private Shared Latest As Integer = 0

    ''' <summary>Starts telling that <paramref name="Item"/> is being downloaded, if it is cloud-only. Returns the ticket to hand to <see cref="Finish"/>, or 0 if nothing is told.</summary>
    Public Shared Function Begin(Item As FileItem) As Integer
        Try
            If Item Is Nothing OrElse Item.IsShellItem Then Return 0
            Dim Path As String = Item.FullName
            If String.IsNullOrWhiteSpace(Path) OrElse Not FrameStack.IsCloudOnly(Path) Then Return 0
            ' Begin and Waiting draw from the same counter, so only the most recent teller may
            ' clear the words.
            Latest += 1
            Say(Downloading(Path))
            Return Latest
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>Stops telling, if <paramref name="Mine"/> is still the latest ticket.</summary>
    Public Shared Sub Finish(Mine As Integer)
        ' Ticket 0 told nothing. An older ticket finishing never clears a newer one's words.
        If Mine <> 0 AndAlso Mine = Latest Then Say("")
    End Sub

    ''' <summary>Seconds a wait lasts before an ordinary file is told as Opening.</summary>
    Public Shared Property Patience As Double = 2.0

    ' Ticker runs only while a wait is on.
    Private Shared WithEvents Ticker As Timer

    Private Shared Waiter As Object = Nothing
    Private Shared Wanted As String = ""
    Private Shared Since As Long = 0
    Private Shared Mine As Integer = 0

    ''' <summary>Listens to the waits of <see cref="MediaBox"/>.</summary>
    Public Shared Sub Listen()
        ' A Ticker marks Listen as done, so the MediaBox handlers are added only once.
        If Ticker IsNot Nothing Then Return
        Ticker = New Timer With {.Interval = 500}
        AddHandler MediaBox.WaitBegun, AddressOf Waiting
        AddHandler MediaBox.WaitOver, AddressOf WaitOver
    End Sub

    ''' <summary>A wait has begun: <paramref name="Who"/> waits on <paramref name="FullPath"/>.</summary>
    Public Shared Sub Waiting(Who As Object, FullPath As String)
        If Who Is Nothing OrElse String.IsNullOrWhiteSpace(FullPath) Then Return
        ' Only one wait is followed. A new Waiting replaces the waiter, and the earlier
        ' waiter's WaitOver is then ignored.
        Waiter = Who : Wanted = FullPath
        Since = System.Diagnostics.Stopwatch.GetTimestamp()
        Latest += 1 : Mine = Latest
        Ticker?.Start()
        ' Ticked at once so a cloud-only file shows Downloading without waiting the first 500
        ' ms.
        Tick()
    End Sub

    ''' <summary>The wait of <paramref name="Who"/> is over.</summary>
    Public Shared Sub WaitOver(Who As Object)
        If Who Is Nothing OrElse Not ReferenceEquals(Who, Waiter) Then Return
        Waiter = Nothing : Wanted = ""
        Ticker?.Stop()
        ' Clears only if no Begin has taken a newer ticket since this wait began.
        If Mine = Latest Then Say("")
        Mine = 0
    End Sub

    Private Shared Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
        Tick()
    End Sub

    ''' <summary>Tells "Downloading" while the wanted file is still cloud-only, else "Opening" once the wait has outlasted <see cref="Patience"/>.</summary>
    Public Shared Sub Tick()

        If Waiter Is Nothing Then Ticker?.Stop() : Return

        ' A later Begin owns the words, and this wait stays silent until it is over.
        If Mine <> Latest Then Return

        Dim Words As String = ""
        ' Example: with Patience 2.0 and 500 ms ticks, an ordinary file shows Opening from the
        ' first tick at least 2 s after the wait began. Before that, Words stays "" and the
        ' text is cleared.
        If FrameStack.IsCloudOnly(Wanted) Then Words = Downloading(Wanted) _
        Else If FenreVel.Net48.GetElapsedTime(Since).TotalSeconds >= Patience Then Words = "Opening " & Called(Wanted) & "..."
        Say(Words)
    End Sub

    Private Shared Function Downloading(FullPath As String) As String
        Return "Downloading " & Called(FullPath) & " from OneDrive..."
    End Function
    Private Shared Function Called(FullPath As String) As String
        ' The trailing separator is trimmed so a folder path still yields its own name.
        Return IO.Path.GetFileName(FullPath.TrimEnd(IO.Path.DirectorySeparatorChar))
    End Function

    Private Shared Sub Say(Words As String)
        ' Repeated words raise nothing, so ticks saying the same thing do not fire Changed.
        If Words = _Said Then Return
        _Said = Words
        RaiseEvent Changed()
    End Sub

End Class
