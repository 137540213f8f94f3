Partial Public NotInheritable Class Torrenting

    '================================================================================================
    ' LETTING GO
    '
    ' Stops every transfer under a set of paths without removing it, so it can be started again.
    '================================================================================================
    ''' <summary>
    ''' <para>
    ''' Lets go of every transfer whose folder lies underneath one of the given paths.
    ''' </para>
    ''' <para>
    ''' Each folder is first reserved with a command, so no other command can work on it
    ''' meanwhile. If any folder is already busy, the reservations made so far are ended and
    ''' Nothing is returned.
    ''' </para>
    ''' </summary>
    ''' <param name="Paths">
    ''' The paths whose transfers are to be let go.
    ''' </param>
    ''' <param name="Owner">
    ''' The control whose window shows the busy state while transfers are let go.
    ''' </param>
    ''' <param name="Keep">
    ''' End the reservations once the transfers have been let go.
    ''' </param>
    Public Shared Async Function LetGoUnderAsync(
        Paths As System.Collections.Generic.IEnumerable(Of String), Owner As Control, Optional Keep As Boolean = False) _
            As Task(Of ShellHold)

        Dim Shell = New ShellHold

        Dim Under As List(Of String)
        SyncLock Lock
            Under = (From E In Entries.Values
                     Where Paths.Any(Function(P) FenreVel.FileChanges.Within(E.Folder, P))
                     Select E.Folder).ToList
        End SyncLock

        ' Commands are searched too, so folders in use but not listed are also reserved.
        SyncLock Commands
            Under.AddRange(From C In Commands.Keys
                           Where Paths.Any(Function(P) FenreVel.FileChanges.Within(C, P)))
        End SyncLock

        ' A folder both listed and under a running command appears once, so it is reserved and
        ' ended once.
        Under = Under.Distinct(System.StringComparer.OrdinalIgnoreCase).ToList

        ' Nothing is under the paths, so nothing is let go.
        If Under.Count = 0 Then Return Shell

        ' Reserve every folder; if one is already busy, release what was reserved and give up.
        For Each Used As String In Under
            If Not BeginCommand(Used, "let go of", "") Then
                For Each Done In Shell.Keys
                    EndCommand(Done)
                Next Done
                ' Nothing means a folder was already busy; an empty ShellHold means nothing lay
                ' under the paths.
                Return Nothing
            End If
            ' Added only after a successful reservation, so a rollback ends just the folders this
            ' call reserved.
            Shell.Keys.Add(Used)
        Next Used

        ' The window shows it is busy until everything has been let go.
        Dim UI = WindowOf(Owner)
        Waiting(UI, True)
        Dim Finished = False
        Try
            For Each Rip In Under

                Say("Letting go of " & System.IO.Path.GetFileName(Rip) & "...", False)

                ' Folders are released one at a time; if one fails, the rest stay unreleased and
                ' the error propagates after the reservations are ended.
                Shell.Folders.AddRange(Await ReleaseAsync(Rip, True))
            Next Rip
            Finished = True
        Finally
            ' Runs even on failure, so the window never stays busy.
            Waiting(UI, False)

            ' End the reservations when asked to, or when letting go failed.
            If Keep OrElse Not Finished Then
                For Each Release In Shell.Keys
                    EndCommand(Release)
                Next Release
                ' Cleared so the caller does not end these reservations a second time.
                Shell.Keys.Clear()
            End If
        End Try

        ' Some things were let go of after all
        If Shell.Folders.Count > 0 Then RaiseListChanged()

        Return Shell

    End Function

End Class
