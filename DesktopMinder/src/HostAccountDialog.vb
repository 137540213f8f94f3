Imports System.Threading

''' <summary>
''' One website's account on an ordinary Web host, all on one page: the server address, the account
''' it gave, and where the site ends up for the world to see. The password is never written into the
''' site's files; Windows seals it for this computer alone. Opens already filled from record.
''' </summary>
Public NotInheritable Class HostAccountDialog
    Inherits Form

    Private ReadOnly Site As String
    Private ReadOnly Account As HostAccount
    Private ReadOnly txt_Server, txt_SiteName, txt_User, txt_Password As New TextBox
    Private ReadOnly chk_Save As New CheckBox
    Private ReadOnly txt_Destination As New TextBox
    Private ReadOnly chk_Open As New CheckBox
    Private ReadOnly cmd_Validate As New Button
    Private ReadOnly lbl_Result As New Label
    Private ReadOnly cmd_Save, cmd_Cancel As New Button
    Private ReadOnly Tips As New ToolTip
    ' Holds the check that is running, so that it can be stopped.
    Private Checking As CancellationTokenSource = Nothing
    Private Saved As HostAccount

    Public Sub New(SiteFolder As String)
        Site = SiteFolder
        Account = HostAccount.Of_(SiteFolder)
        Text = "Host Account"
        ' Set before the controls are added, so those without a font of their own take this one.
        Font = New Font("Segoe UI", 9)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 434)
        ' Enter runs Save_Click, and Esc closes the window as Cancel.
        AcceptButton = cmd_Save
        CancelButton = cmd_Cancel

        Dim lbl_Title As New Label With {
            .Text = "Where " & System.IO.Path.GetFileName(SiteFolder.TrimEnd("\"c)) & " is uploaded",
            .Font = New Font("Segoe UI", 11, FontStyle.Bold), .AutoSize = True, .Location = New Point(18, 14)}
        Dim lbl_Sub As New Label With {
            .Text = "The web host's address for your site and the account it gave you. " &
                    "Desktop Minder sends pages with Web Deploy.",
            .ForeColor = Color.DimGray, .AutoSize = False, .Size = New Size(524, 34), .Location = New Point(18, 42)}
        Controls.AddRange({lbl_Title, lbl_Sub})

        ' Each row: its caption then its box, the two lined up.
        Dim RowTop As Integer = 86
        Row("Server:", txt_Server, RowTop, "https://host.example.net:8172/msdeploy.axd?site=name")
        Row("Site name:", txt_SiteName, RowTop + 34, "The name your host gave the site.")
        Row("User name:", txt_User, RowTop + 68, "")
        Row("Password:", txt_Password, RowTop + 102,
            "Sealed by Windows for you on this computer; it is never written into the site's files.")
        txt_Password.UseSystemPasswordChar = True
        chk_Save.Text = "Save password"
        chk_Save.AutoSize = True
        chk_Save.Location = New Point(136, RowTop + 134)
        Controls.Add(chk_Save)
        Row("Destination URL:", txt_Destination, RowTop + 164,
            "A page of the live site to open when an upload is done.")
        chk_Open.Text = "Open it when an upload is done"
        chk_Open.AutoSize = True
        chk_Open.Location = New Point(136, RowTop + 196)
        Controls.Add(chk_Open)

        ' Asks the host whether it accepts the account; nothing is changed.
        cmd_Validate.Text = "Validate Connection"
        cmd_Validate.Size = New Size(140, 28)
        cmd_Validate.Location = New Point(136, RowTop + 232)
        cmd_Validate.UseVisualStyleBackColor = True
        Tips.SetToolTip(cmd_Validate,
            "Asks the host whether it accepts this account. Nothing is sent or changed.")
        AddHandler cmd_Validate.Click, AddressOf Validate_Click
        Controls.Add(cmd_Validate)
        lbl_Result.AutoSize = False
        lbl_Result.Size = New Size(406, 34)
        lbl_Result.Location = New Point(136, RowTop + 266)
        Controls.Add(lbl_Result)

        cmd_Save.Text = "Save"
        cmd_Save.Size = New Size(84, 28)
        ' Save sits left of Cancel with an 8 pixel gap and an 18 pixel right margin: 560 - 18 - 84
        ' - 8 - 84 = 366 for Save, and 458 for Cancel.
        cmd_Save.Location = New Point(ClientSize.Width - 18 - 84 - 8 - 84, ClientSize.Height - 40)
        cmd_Save.UseVisualStyleBackColor = True
        AddHandler cmd_Save.Click, AddressOf Save_Click
        Controls.Add(cmd_Save)
        cmd_Cancel.Text = "Cancel"
        cmd_Cancel.Size = New Size(84, 28)
        cmd_Cancel.Location = New Point(ClientSize.Width - 18 - 84, ClientSize.Height - 40)
        cmd_Cancel.DialogResult = DialogResult.Cancel
        cmd_Cancel.UseVisualStyleBackColor = True
        Controls.Add(cmd_Cancel)

        Show_(Account)
    End Sub

    ''' <summary>
    ''' Grows the window so nothing runs off it: the row placement above is hand-done, so it is
    ''' measured here and the window made as large as what is on it, and not one pixel short of the
    ''' buttons.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Fit()
    End Sub

    Private Sub Fit()
        Try
            Dim Margin As Integer = Math.Max(12, cmd_Cancel.Height \ 2)
            ' The window only grows. Cancel's bottom is 434 - 40 + 28 = 422, and the margin is
            ' Max(12, 28 \ 2) = 14, so the height becomes 436. The width stays 560, because the
            ' rightmost edge is 542 plus 18.
            Dim NeededH As Integer = CInt(Controls.Cast(Of Control)().Max(Function(One) One.Bottom)) + Margin
            Dim NeededW As Integer = CInt(Controls.Cast(Of Control)().Max(Function(One) One.Right)) + 18
            ClientSize = New Size(Math.Max(ClientSize.Width, NeededW), Math.Max(ClientSize.Height, NeededH))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Row(Caption As String, Box As TextBox, Y As Integer, Tip As String)
        Dim CaptionLabel As New Label With {
            .Text = Caption, .AutoSize = False, .Size = New Size(112, 22),
            .TextAlign = ContentAlignment.MiddleRight, .Location = New Point(18, Y)}
        Box.Location = New Point(136, Y)
        Box.Size = New Size(406, 23)
        If Tip <> "" Then
            Tips.SetToolTip(Box, Tip)
        End If
        Controls.AddRange(New Control() {CaptionLabel, Box})
    End Sub

    Private Sub Show_(From As HostAccount)
        txt_Server.Text = From.Server
        txt_SiteName.Text = From.SiteName
        txt_User.Text = From.UserName
        txt_Password.Text = From.Password
        chk_Save.Checked = From.SavePassword
        txt_Destination.Text = From.DestinationUrl
        chk_Open.Checked = From.OpenAfter
    End Sub

    ''' <summary>
    ''' What is on the page as an account, for testing or keeping.
    ''' </summary>
    Private Function Typed() As HostAccount
        ' The password is kept exactly as typed because spaces can belong to it; every other field
        ' is trimmed.
        Return New HostAccount(Site) With {
            .Server = txt_Server.Text.Trim(), .SiteName = txt_SiteName.Text.Trim(),
            .UserName = txt_User.Text.Trim(), .Password = txt_Password.Text,
            .SavePassword = chk_Save.Checked, .DestinationUrl = txt_Destination.Text.Trim(),
            .OpenAfter = chk_Open.Checked}
    End Function

    Private Sub Say(Words As String, Bad As Boolean)
        lbl_Result.Text = Words
        lbl_Result.ForeColor = If(Bad, Color.Firebrick, Color.DarkGreen)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' A check still running is asked to stop and let go, or the account would fight the host
        ' through a window that is no longer there.
        Try
            Checking?.Cancel()
        Catch ex As Exception
        End Try
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Asks whether the host accepts the account, on this same page and without saving anything.
    ''' </summary>
    Private Async Sub Validate_Click(sender As Object, e As EventArgs)
        ' A click while a check is running is the Stop button: it only cancels, and the running
        ' call's Finally puts the button back. This keeps at most one check going.
        If Checking IsNot Nothing Then
            Checking.Cancel()
            Return
        End If
        Dim Check As HostAccount = Typed()
        ' An empty answer means the account can be tried; anything else is the reason shown.
        Dim Why As String = HostUpload.Unusable(Check)
        If Why <> "" Then
            Say(Why, True)
            Return
        End If
        Checking = New CancellationTokenSource()
        cmd_Validate.Text = "Stop"
        Say("Asking the host...", False)
        ' Say colours anything not bad green, so the waiting text is set back to grey.
        lbl_Result.ForeColor = Color.DimGray
        Try
            ' ConfigureAwait(True) resumes on the window's thread, which the label and button
            ' updates below require.
            Dim Result = Await HostUpload.ValidateAsync(Check, Checking.Token).ConfigureAwait(True)
            ' The window may have closed during the wait, and closing cancels the check; a
            ' disposed form's controls must not be touched.
            If IsDisposed Then
                Return
            End If
            If Result.Worked Then
                Say("The host accepted this account.", False)
            ElseIf Result.Stopped Then
                Say("Stopped.", False)
                lbl_Result.ForeColor = Color.DimGray
            Else
                Say(Result.Why, True)
            End If
        Catch ex As Exception
            If Not IsDisposed Then
                Say(ex.Message, True)
            End If
        Finally
            Try
                Checking.Dispose()
            Catch ex As Exception
            End Try
            ' Cleared on every path, including the early return when the window is gone, so the
            ' next click starts a new check instead of cancelling a dead one.
            Checking = Nothing
            If Not IsDisposed Then
                cmd_Validate.Text = "Validate Connection"
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows what is on record and asks the record, because the record may be waiting for Windows
    ''' to give it back before it will say whether there is an account on it at all.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Run again once shown. Since Fit never shrinks the window, running it twice does no harm.
        Fit()
        Try
            If txt_Password.Text = "" Then
                If Await Account.FromBookAsync(Me) Then
                    ' Checked again after the wait, so a password typed in the meantime is not
                    ' overwritten by the one on record.
                    If Not IsDisposed AndAlso txt_Password.Text = "" Then
                        txt_Password.Text = Account.Password
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Async Sub Save_Click(sender As Object, e As EventArgs)
        Dim Want = Typed()
        ' An empty reason means it went in; otherwise the dialog stays open and shows why.
        Dim Why As String = Want.Save()
        If Why <> "" Then
            Say("Not saved: " & Why, True)
            Return
        End If
        ' Writing to the book must not lock the dialog.
        Try
            ' A failure here is swallowed. The dialog still closes with OK, because Save has
            ' already accepted the account.
            Await Want.ToBookAsync(Me)
        Catch ex As Exception
        End Try
        ' If the window closed during the wait, Saved stays Nothing and Ask returns Nothing.
        If Not IsDisposed Then
            Saved = Want
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Asks for the site's host account, filled from book and file. Nothing, on a cancel or a save
    ''' that would not go in.
    ''' </summary>
    Public Shared Function Ask(Over As IWin32Window, SiteFolder As String) As HostAccount
        Using Dialog As New HostAccountDialog(SiteFolder)
            ' Only Save_Click sets OK. Cancel, Esc and the close box all return Nothing.
            If Dialog.ShowDialog(Over) <> DialogResult.OK Then
                Return Nothing
            End If
            Return Dialog.Saved
        End Using
    End Function

End Class
