Partial Public NotInheritable Class SiteSearchDialog
    Inherits Form

    Private ReadOnly lbl_Find As New Label, txt_Find As New TextBox, cmd_Search As New Button
    Private ReadOnly chk_Case As New CheckBox, chk_Word As New CheckBox, chk_Accents As New CheckBox
    Private ReadOnly lbl_In As New Label, chk_Text As New CheckBox, chk_Comments As New CheckBox, chk_Code As New CheckBox
    Private ReadOnly Results As New ListView, lbl_Status As New Label
    Private ReadOnly cmd_Select As New Button, cmd_Open As New Button, cmd_Close As New Button
    Private ReadOnly Tips As New ToolTip

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Generation += 1
            Try : RemoveHandler Doc.ShowingChanged, AddressOf Doc_ShowingChanged : Catch : End Try
            Try
                If Looking IsNot Nothing Then Looking.Cancel()
            Catch
            End Try
            Try : Tips.Dispose() : Catch : End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
