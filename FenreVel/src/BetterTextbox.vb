' A flat-bordered TextBox whose Ctrl+V and right-click menu paste only plain text, which it
' inserts itself at the selection. The context menu is rebuilt each time it opens, and it stays
' hidden when there is nothing to paste.
Imports System.Windows.Forms

Public Class BetterTextbox
    Inherits TextBox

    Public Sub New()
        BorderStyle = BorderStyle.FixedSingle

        Dim NewMenu As New ContextMenuStrip
        AddHandler NewMenu.Opening, AddressOf OnContextMenuOpening
        ContextMenuStrip = NewMenu
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef Msg As Message, KeyData As Keys) As Boolean
        ' Ctrl+V is always consumed, even with no text on the clipboard, so the base paste never
        ' runs.
        If KeyData = (Keys.Control Or Keys.V) Then
            If Clipboard.ContainsText(TextDataFormat.Text) Then
                PasteFromClipboard()
            End If
            Return True
        End If

        Return MyBase.ProcessCmdKey(Msg, KeyData)
    End Function

    ''' <summary>
    ''' Replaces the selection and leaves the caret after the inserted text. With "abcd", start 1,
    ''' length 2 and "XY", the result is "aXYd" with the caret at 3.
    ''' </summary>
    Private Sub PasteFromClipboard()
        If [ReadOnly] Then Return
        Dim clipVal As String = Clipboard.GetText(TextDataFormat.Text)
        Dim selectionIndex As Integer = SelectionStart
        Text = Text.
        Remove(selectionIndex, SelectionLength).
        Insert(selectionIndex, clipVal)
        SelectionStart = selectionIndex + clipVal.Length
        SelectionLength = 0
    End Sub

    ''' <summary>
    ''' Opening an empty menu is cancelled, so nothing appears when the clipboard holds no text.
    ''' </summary>
    Private Sub OnContextMenuOpening(Sender As Object, E As System.ComponentModel.CancelEventArgs)
        Dim ContextMenu As ContextMenuStrip = DirectCast(Sender, ContextMenuStrip)
        ContextMenu.Items.Clear()

        If Clipboard.ContainsText(TextDataFormat.Text) Then
            Dim itemBox As New ToolStripMenuItem("Paste")
            AddHandler itemBox.Click, Sub(S, Ev) PasteFromClipboard()
            ContextMenu.Items.Add(itemBox)
        End If

        If ContextMenu.Items.Count = 0 Then E.Cancel = True
    End Sub

End Class
