' Builds a small modal dialog in code that asks whether a style change applies to every paragraph
' with the named styles on the page or only to the selected ones. The button pressed is mapped to
' an HtmlScopeChoice. Through the ByRef Remember parameter, the caller also gets the state of the
' "Don't ask again" box.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows.Forms

<ExcludeFromCodeCoverage>
Friend Module ScopePrompt

    ''' <summary>Shows the every-vs-just-this prompt.</summary>
    Public Function Ask(Owner As IWin32Window, Captions As IReadOnlyList(Of String), Count As Integer, ByRef Remember As Boolean) As HtmlScopeChoice
        ' For example, {"Heading", "Quote"} becomes "Heading and Quote", which is used in both the
        ' prompt and the Every button.
        Dim List As String = String.Join(" and ", Captions)
        ' Count changes only the wording: above 1 reads "these paragraphs" and "Just These", and
        ' anything else reads "this one".
        Dim Many As Boolean = Count > 1
        Using Dlg As New Form() With {.Text = "Change Style", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .ClientSize = New Drawing.Size(460, 132)}
            Dim Prompt As New Label With {.Text = "Change every " & List & " paragraph in this page, or only " & If(Many, "these paragraphs", "this one") & "?", .Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(436, 36)}
            Dim EveryBtn As New Button With {.Text = "Every " & List, .Location = New Drawing.Point(12, 54), .Size = New Drawing.Size(170, 28), .DialogResult = DialogResult.Yes}
            Dim JustBtn As New Button With {.Text = If(Many, "Just These", "Just This One"), .Location = New Drawing.Point(188, 54), .Size = New Drawing.Size(130, 28), .DialogResult = DialogResult.No}
            Dim CancelBtn As New Button With {.Text = "Cancel", .Location = New Drawing.Point(324, 54), .Size = New Drawing.Size(124, 28), .DialogResult = DialogResult.Cancel}
            Dim ForgetCheck As New CheckBox With {.Text = "Don't ask again on this page", .AutoSize = True, .Location = New Drawing.Point(12, 98)}
            Dlg.Controls.AddRange({Prompt, EveryBtn, JustBtn, CancelBtn, ForgetCheck})
            ' Enter picks Every, and Escape picks Cancel.
            Dlg.AcceptButton = EveryBtn : Dlg.CancelButton = CancelBtn
            Dim Result As DialogResult = Dlg.ShowDialog(Owner)
            ' The checkbox is read after ShowDialog returns but before Using disposes the form. It
            ' is reported even when the user cancels.
            Remember = ForgetCheck.Checked
            Select Case Result
                Case DialogResult.Yes : Return HtmlScopeChoice.Style
                Case DialogResult.No : Return HtmlScopeChoice.Paragraph
                ' Cancel, Escape and closing from the title bar all end up here.
                Case Else : Return HtmlScopeChoice.Cancelled
            End Select
        End Using
    End Function

End Module
