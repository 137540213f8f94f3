Imports System.IO
Imports System.Threading

''' <summary>
''' The master of file changes. Whoever moves, renames or deletes a file or folder says so here,
''' and whoever holds one (a view, a player, a queue) hears of it and follows:
''' <list type="bullet">
''' <item>LettingGo: it is about to change; holders let go of it (Releasing).</item>
''' <item>Kept: the change did not happen; holders may take it up again (Stayed).</item>
''' <item>Relocated: it moved (Moved), and Removed: it is gone (Gone).</item>
''' </list>
''' A path counts as adjusting from LettingGo until it is kept, relocated or removed. The events
''' are raised on the thread that first listened (the drawing thread), and the raiser waits for
''' them, so a holder has let go by the time LettingGo returns.
''' </summary>
Public NotInheritable Class FileChanges

    Private Sub New()
    End Sub

    Public Shared Event Moved(OldPath As String, NewPath As String)
    Public Shared Event Gone(FullPath As String)
    Public Shared Event Releasing(FullPath As String)
    Public Shared Event Stayed(FullPath As String)

    Private Shared Context As SynchronizationContext = Nothing
    ''' <summary>The paths let go of and not yet settled, one entry for each LettingGo.</summary>
    Private Shared ReadOnly Letting As New List(Of String)

    ''' <summary>Keeps the thread that listens first, so the events are raised there.</summary>
    Public Shared Sub Listening()
        If Context Is Nothing Then Context = SynchronizationContext.Current
    End Sub

    ''' <summary>FullPath is about to be moved, renamed, rewritten or deleted.</summary>
    Public Shared Sub LettingGo(FullPath As String)
        If String.IsNullOrEmpty(FullPath) Then Exit Sub
        SyncLock Letting
            Letting.Add(Normal(FullPath))
        End SyncLock
        Raise(Sub() RaiseEvent Releasing(FullPath))
    End Sub

    ''' <summary>LettingGo, then waits up to Milliseconds for a file to be free of its holders.</summary>
    Public Shared Sub LettingGoAndWait(FullPath As String, Milliseconds As Integer)
        LettingGo(FullPath)
        Dim Until As Date = Date.UtcNow.AddMilliseconds(Milliseconds)
        Do While File.Exists(FullPath) AndAlso Date.UtcNow < Until
            Try
                Using Alone As New FileStream(FullPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
                Exit Do
            Catch ex As IOException
                Thread.Sleep(50)
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>The change to FullPath did not happen: it stays where it was.</summary>
    Public Shared Sub Kept(FullPath As String)
        If String.IsNullOrEmpty(FullPath) Then Exit Sub
        Settled(FullPath)
        Raise(Sub() RaiseEvent Stayed(FullPath))
    End Sub

    ''' <summary>OldPath now lies at NewPath.</summary>
    Public Shared Sub Relocated(OldPath As String, NewPath As String)
        If String.IsNullOrEmpty(OldPath) OrElse String.IsNullOrEmpty(NewPath) Then Exit Sub
        Settled(OldPath)
        Raise(Sub() RaiseEvent Moved(OldPath, NewPath))
    End Sub

    ''' <summary>FullPath is gone.</summary>
    Public Shared Sub Removed(FullPath As String)
        If String.IsNullOrEmpty(FullPath) Then Exit Sub
        Settled(FullPath)
        Raise(Sub() RaiseEvent Gone(FullPath))
    End Sub

    ''' <summary>Whether FullPath, or something within it, is let go of and not yet settled.</summary>
    Public Shared Function Adjusting(FullPath As String) As Boolean
        If String.IsNullOrEmpty(FullPath) Then Return False
        SyncLock Letting
            Return Letting.Any(Function(One) Within(One, FullPath))
        End SyncLock
    End Function

    ''' <summary>Whether FullPath is Root or lies anywhere below it. Case is ignored.</summary>
    Public Shared Function Within(FullPath As String, Root As String) As Boolean
        If String.IsNullOrEmpty(FullPath) OrElse String.IsNullOrEmpty(Root) Then Return False
        Dim Path_ As String = Normal(FullPath), Base As String = Normal(Root)
        If String.Equals(Path_, Base, StringComparison.OrdinalIgnoreCase) Then Return True
        ' The separator stops "C:\Music" from holding "C:\Musical".
        Return Path_.StartsWith(If(Base.EndsWith(Path.DirectorySeparatorChar), Base, Base & Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Where FullPath lies once OldRoot has moved to NewRoot; FullPath as it is when it
    ''' is not within OldRoot.</summary>
    Public Shared Function Rebased(FullPath As String, OldRoot As String, NewRoot As String) As String
        If Not Within(FullPath, OldRoot) Then Return FullPath
        Dim Rest As String = Normal(FullPath).Substring(Normal(OldRoot).Length).TrimStart(Path.DirectorySeparatorChar)
        Return If(Rest = "", NewRoot, Path.Combine(NewRoot, Rest))
    End Function

    ''' <summary>A path made whole, with both separators alike and none at the end.</summary>
    Private Shared Function Normal(FullPath As String) As String
        Dim Made As String = FullPath.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar)
        Try
            Made = Path.GetFullPath(Made)
        Catch ex As Exception
        End Try
        Dim Trimmed As String = Made.TrimEnd(Path.DirectorySeparatorChar)
        ' A root such as "C:\" or "/" keeps its separator.
        Return If(Trimmed = "" OrElse Trimmed.EndsWith(":"), Made, Trimmed)
    End Function

    Private Shared Sub Settled(FullPath As String)
        Dim Key As String = Normal(FullPath)
        SyncLock Letting
            Dim At As Integer = Letting.FindIndex(Function(One) String.Equals(One, Key, StringComparison.OrdinalIgnoreCase))
            If At >= 0 Then Letting.RemoveAt(At)
        End SyncLock
    End Sub

    ''' <summary>Raises an event on the listening thread, and waits for it; raised at once when
    ''' already there, or when nobody listened from a thread with a context.</summary>
    Private Shared Sub Raise(Telling As Action)
        Dim Home As SynchronizationContext = Context
        If Home Is Nothing OrElse Home Is SynchronizationContext.Current Then
            Telling()
        Else
            Home.Send(Sub(State) Telling(), Nothing)
        End If
    End Sub

End Class
