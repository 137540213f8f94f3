Imports Microsoft.Web.WebView2.WinForms

Partial Class SearchPane

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler SearchEngines.Changed, AddressOf EnginesChanged
            Sound.Gone(Me)
            Finder.Dispose()
            Try
                Tips.Dispose()
            Catch ex As Exception

            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly Bar As New Panel
    Private ReadOnly cmd_Back As New Button
    Private ReadOnly cmd_Ahead As New Button
    Private ReadOnly cbo_Engine As New ComboBox
    Private ReadOnly txt_Words As New TextBox

    Private ReadOnly Page As WebView2 = FenreVel.ShownWhenReady(New WebView2)
    Private ReadOnly lbl_None As New Label

    ''' <summary>The tips of the bar's buttons and boxes.</summary>
    Private ReadOnly Tips As New ToolTip
End Class
