Partial Class ClaudeHalf

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Release()
            Following.Dispose()
            Tip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>The timer that keeps the slide-out Claude close to the stage.</summary>
    Private WithEvents Following As Timer

    Private ReadOnly Head As Panel
    Private ReadOnly Title As Label
    Private ReadOnly Hop As Button
    Private ReadOnly Stage As Panel
    Private ReadOnly Says As Label
    Private ReadOnly Again As Button
    Private ReadOnly Tip As ToolTip

End Class
