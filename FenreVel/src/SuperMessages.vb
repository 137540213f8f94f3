''' <summary>
''' The program's message boxes, shown over its own window in front: a message, a yes-or-no
''' question, a line to type, and the About box.
''' </summary>
Public NotInheritable Class SuperMessages

    Private Sub New()
    End Sub

    ''' <summary>The form in front of the program, or Nothing when it shows none.</summary>
    Private Shared Function Owner() As IWin32Window
        Dim Front As Form = Form.ActiveForm
        If Front Is Nothing AndAlso Application.OpenForms.Count > 0 Then Front = Application.OpenForms(0)
        Return Front
    End Function

    ''' <summary>Tells the user something, and gives back the button pressed.</summary>
    Public Shared Function MsgBox(Text As String, Optional Title As String = "",
                                  Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK,
                                  Optional Icon As MessageBoxIcon = MessageBoxIcon.None) As DialogResult
        Return MessageBox.Show(Owner(), If(Text, ""), If(Title, ""), Buttons, Icon)
    End Function

    ''' <summary>Asks a question; True when the answer is Yes.</summary>
    Public Shared Function AskBox(Question As String, Optional Title As String = "",
                                  Optional Icon As MessageBoxIcon = MessageBoxIcon.Question) As Boolean
        Return MessageBox.Show(Owner(), If(Question, ""), If(Title, ""), MessageBoxButtons.YesNo, Icon) = DialogResult.Yes
    End Function

    ''' <summary>Asks for a line of text, starting from Typed; gives back what was typed, or ""
    ''' when the box was cancelled.</summary>
    Public Shared Function InputBox(Prompt As String, Optional Title As String = "",
                                    Optional Buttons As MessageBoxButtons = MessageBoxButtons.OKCancel,
                                    Optional Typed As String = "") As String
        Using Asking As New Form With {
                .Text = If(Title, ""), .FormBorderStyle = FormBorderStyle.FixedDialog,
                .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False,
                .ShowInTaskbar = False, .ClientSize = New Size(380, 118)}
            Dim Said As New Label With {.Text = If(Prompt, ""), .AutoSize = False, .Location = New Point(12, 10), .Size = New Size(356, 36)}
            Dim Line As New TextBox With {.Text = If(Typed, ""), .Location = New Point(12, 48), .Width = 356}
            Dim Ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(212, 82)}
            Asking.Controls.AddRange({Said, Line, Ok})
            Asking.AcceptButton = Ok
            If Buttons <> MessageBoxButtons.OK Then
                Dim Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(294, 82)}
                Asking.Controls.Add(Cancel)
                Asking.CancelButton = Cancel
            Else
                Ok.Left = 294
            End If
            If Asking.ShowDialog(Owner()) <> DialogResult.OK Then Return ""
            Return Line.Text
        End Using
    End Function

    ''' <summary>Shows the About box for a program over Parent.</summary>
    Public Shared Sub AboutBox(Parent As IWin32Window, AppName As String, AppVersion As String, Copyright As String,
                               Optional PoweredBy As String = "", Optional LogoPath As String = "",
                               Optional Background As Color = Nothing)
        Using About As New FenreVel.AboutBox
            About.AppName = If(AppName, "")
            About.AppVersion = If(AppVersion, "")
            About.Copyright = If(Copyright, "")
            About.PoweredBy = If(PoweredBy, "")
            About.LogoPath = If(LogoPath, "")
            If Not Background.IsEmpty Then About.BackgroundColor = Background
            About.ShowDialog(Parent)
        End Using
    End Sub

End Class
