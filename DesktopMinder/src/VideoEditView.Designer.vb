Imports FenreVel

Partial Public Class VideoEditView
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Try
                Clock.Stop()
                Clock.Dispose()
                Resting.Stop()
                Resting.Dispose()
                If Painting IsNot Nothing Then Painting.Cancel()
                Detach()
                Player?.Quiet()
                Player?.Dispose()
                Tips.Dispose()
            Catch Trouble As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly Pic As New EditPicture() With {.Dock = DockStyle.Fill}
    Private ReadOnly Bar As New SuperToolStrip() With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 30,
                                                       .BackColor = Color.White, .GripStyle = ToolStripGripStyle.Hidden,
                                                       .Padding = New Padding(2, 0, 0, 0),
                                                       .Renderer = New ToolBarRenderer() With {.Corner = 0}}
    Private ReadOnly StartButton As New ToolStripButton()
    Private ReadOnly PlayButton As New ToolStripButton()
    Private ReadOnly BackButton As New ToolStripButton()
    Private ReadOnly ForwardButton As New ToolStripButton()
    Private ReadOnly TimeLabel As New Label()
    Private ReadOnly NoteLine As New Label() With {.Dock = DockStyle.Top, .Height = 20, .ForeColor = Color.DimGray,
                                                   .BackColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft,
                                                   .Padding = New Padding(8, 0, 0, 0), .Font = New Font("Segoe UI", 8.5!)}
    Private ReadOnly Tips As New ToolTip() With {.ShowAlways = True}
    Private WithEvents Clock As New System.Windows.Forms.Timer() With {.Interval = 20}
    Private WithEvents Resting As New System.Windows.Forms.Timer() With {.Interval = 150}
    Private ReadOnly PublishButton As New ToolStripButton()
    Private ReadOnly TagsButton As New ToolStripButton()
End Class
