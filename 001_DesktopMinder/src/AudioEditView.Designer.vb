Imports FenreVel

Partial NotInheritable Class AudioEditView

    ' The toolbar of actions
    Private ReadOnly Bar As SuperToolStrip
    Private WithEvents Surface As ILayerSurface

    Private WithEvents Scroll As HScrollBar
    Private WithEvents Down As VScrollBar
    Private ReadOnly Said As Label
    Private ReadOnly Readout As Label

    ' The level meter, the input's name, and the play and recording levels
    Private ReadOnly Meter As LevelMeter
    Private ReadOnly InputName As Label
    Private ReadOnly PlayLevel As VolLevel
    Private ReadOnly RecordLevel As VolLevel

    Private ReadOnly Hints As ToolTip

    Private WithEvents Tick As Timer

    ' The words beside the two level sliders
    Private ReadOnly PlayWord As Label
    Private ReadOnly RecordWord As Label

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                If Recorder IsNot Nothing Then FinishRecording()
                StopListening()
                Hushed?.Restore()
                StopPlaying()
                Tick.Dispose()
                Hints.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
