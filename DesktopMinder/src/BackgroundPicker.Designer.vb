Partial Class BackgroundPicker

    Private WithEvents cmb_Picture As New ComboBox
    Private WithEvents cmd_Browse As New Button
    Private WithEvents pic_Preview As New PictureBox
    Private PanelKind As New FlowLayoutPanel
    Private WithEvents rb_Image As New RadioButton
    Private WithEvents rb_Color As New RadioButton
    Private PanelColors As New FlowLayoutPanel
    Private WithEvents btn_More As New Button
    Private ReadOnly Tips As New ToolTip

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Owned?.Dispose()
            Owned = Nothing
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
