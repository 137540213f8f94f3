Partial Class MediaScreen
    Inherits System.Windows.Forms.UserControl

    Private WithEvents Keys_ As New Timer With {.Interval = 100}
    Private WithEvents Beginning As New Timer With {.Interval = 1}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                Keys_.Stop()
                Keys_.Dispose()
                Beginning.Stop()
                Beginning.Dispose()
                Queue.Quiet()
            Catch Except As Exception

            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
