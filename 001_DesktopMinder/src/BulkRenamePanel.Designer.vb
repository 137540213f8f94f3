Partial NotInheritable Class BulkRenamePanel
    Inherits UserControl

    ' The stack of group cards, the preview of the new names, the status line and the
    ' tooltips.
    Private ReadOnly Stack As FlowLayoutPanel
    Private ReadOnly Shown_ As ListView
    Private ReadOnly Said As Label
    Private ReadOnly Tips As ToolTip

    ' After a change the preview is not computed straight away: each change starts the
    ' countdown again, and only a pause makes the preview come.
    Private WithEvents Settle As Timer

    ' Telling the host of the changed rules also waits for a pause in the editing.
    Private WithEvents Remember As Timer

    Protected Overrides Sub Dispose(disposing As Boolean)

        ' Rules edited just before closing are still told to the host.
        If disposing Then
            Flush()
            Settle.Dispose()
            Remember.Dispose()
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
