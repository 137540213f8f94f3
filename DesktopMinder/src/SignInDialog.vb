Imports FenreVel

''' <summary>
''' A small form that asks for the password of a mail account and hands it
''' to the account.
''' </summary>
Public Class SignInDialog
    Private ReadOnly Account As MailAccount

    Public Sub New(ByVal ForAccount As MailAccount)
        InitializeComponent()
        Account = ForAccount

        ' Falls back from address to username to "this mailbox". With no account the name stays
        ' empty.
        Dim Names As String = If(Account Is Nothing, "", If(Account.Address <> "", Account.Address, If(Account.Username <> "", Account.Username, "this mailbox")))
        Who.Text = Names

        If Account IsNot Nothing AndAlso Account.Host <> "" Then
            Question.Text = "Sign in to collect mail from " & Account.Host & " for"
        End If
    End Sub

    ''' <summary>
    ''' Asks the user for this account's password. Returns False when the dialog was
    ''' cancelled or nothing was entered, otherwise what the account returns when it
    ''' remembers the password.
    ''' </summary>
    Public Shared Function Ask(ByVal ForAccount As MailAccount, ByVal Owner As IWin32Window) As Boolean
        If ForAccount Is Nothing Then Return False
        Using Dialog As New SignInDialog(ForAccount)
            If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return False
            ' An empty password never reaches Remember, even if the dialog closes with OK.
            If Dialog.txt_Password.Text = "" Then Return False
            Return ForAccount.Remember(Dialog.txt_Password.Text)
        End Using
    End Function

    Private Sub chk_Show_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Show.CheckedChanged
        ' Ticked means the characters are shown in plain text.
        txt_Password.UseSystemPasswordChar = Not chk_Show.Checked
    End Sub

    Private Sub txt_Password_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Password.TextChanged
        cmd_OK.Enabled = (txt_Password.Text <> "")
    End Sub

    Private Sub SignInDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The box starts empty and TextChanged has not fired yet, so OK starts disabled until
        ' something is typed.
        cmd_OK.Enabled = False
        txt_Password.Focus()
    End Sub
End Class
