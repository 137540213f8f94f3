Partial Public NotInheritable Class BulkRenamePanel

    ' ============================================================================
    ' The work of the panel: starting a rename (and a revert) and putting back the
    ' result in the panel.
    ' ============================================================================

    Private Async Sub RenameStart()
        ' This is an Async Sub, so an exception not caught here would surface unhandled on the UI
        ' thread.
        Try
            Await RenameNow(True)
        Catch Failure As Exception
            Said.Text = "Could not rename: " & Failure.Message
        End Try
    End Sub

    Private Async Sub RevertStart()
        Try
            Await RevertNow(True)
        Catch Failure As Exception
            Said.Text = "Could not revert: " & Failure.Message
        End Try
    End Sub

    ''' <summary>Renames the chosen items by the rules; shows the outcome on the status
    ''' line, tells the host, and keeps the changes for a revert.</summary>
    Public Async Function RenameNow(Optional Paced As Boolean = True) As Task(Of BulkOutcome)

        Dim Window As IWin32Window = Nothing
        ' The window is taken before the await, while the panel is still on its form.
        Try : Window = FindForm() : Catch Missed As Exception : End Try
        Said.Text = "Working out the new names..."

        ' A copy of the rules is handed over, so edits made during the await do not change the
        ' rename under way.
        Dim Result As BulkOutcome = Await BulkRenameRun.Rename(Chosen(), _Rules.Copy(), Me, Followed, Paced)
        Finish(Result, Window)
        If Result.Result = BulkOutcome.Ended.Done Then
            ' Only a finished rename replaces the record; after a failure the earlier one can
            ' still be reverted.
            LastDone = Result.Done
        End If
        Grayed()
        Return Result
    End Function

    ''' <summary>Puts back the names the last rename changed.</summary>
    Public Async Function RevertNow(Optional Paced As Boolean = True) As Task(Of BulkOutcome)

        Dim Window As IWin32Window = Nothing
        Try : Window = FindForm() : Catch Missed As Exception : End Try

        Dim Result As BulkOutcome = Await BulkRenameRun.Revert(LastDone, Me, Followed, Paced)
        Finish(Result, Window)
        If Result.Result = BulkOutcome.Ended.Done Then
            ' After a finished revert there is nothing left to put back, so Revert grays.
            LastDone = New List(Of BulkMove)
        End If
        Grayed()
        Return Result
    End Function

End Class
