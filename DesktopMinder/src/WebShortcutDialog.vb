''' <summary>
''' Asks for a website's address, and the name its shortcut goes by: the name follows the address
''' (WebShortcuts.NameFor) until it is typed over. Create stays grayed until the address is a web
''' address.
''' </summary>
Public NotInheritable Class WebShortcutDialog
    Inherits Form

    Private ReadOnly txt_Name As TextBox
    Private ReadOnly txt_Address As TextBox
    Private ReadOnly cmd_Create As Button
    Private ReadOnly cmd_Cancel As Button
    ''' <summary>
    ''' Named becomes True once the user has typed a non-empty name, and from then on AddressChanged
    ''' leaves the name box alone.
    ''' </summary>
    Private Named As Boolean = False

    Public Sub New()
        Text = "New Web Shortcut"
        Font = New Font("Segoe UI", 9)
        AutoScaleMode = AutoScaleMode.Font
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 120)

        Dim AddressLabel As New Label With {.Text = "Web address", .AutoSize = True, .Location = New Point(12, 17)}
        txt_Address = New TextBox With {.Name = "ws_AddressBox", .Location = New Point(112, 14), .Size = New Size(356, 24)}
        Dim NameLabel As New Label With {.Text = "Name", .AutoSize = True, .Location = New Point(12, 51)}
        txt_Name = New TextBox With {.Name = "ws_NameBox", .Location = New Point(112, 48), .Size = New Size(356, 24)}

        cmd_Create = New Button With {.Name = "ws_Create", .Text = "Create", .Size = New Size(84, 28), .Location = New Point(296, 84),
                                      .DialogResult = DialogResult.OK, .UseVisualStyleBackColor = True, .Enabled = False}
        cmd_Cancel = New Button With {.Name = "ws_Cancel", .Text = "Cancel", .Size = New Size(84, 28), .Location = New Point(384, 84),
                                      .DialogResult = DialogResult.Cancel, .UseVisualStyleBackColor = True}

        Controls.AddRange(New Control() {AddressLabel, txt_Address, NameLabel, txt_Name, cmd_Create, cmd_Cancel})
        AcceptButton = cmd_Create
        CancelButton = cmd_Cancel

        AddHandler txt_Address.TextChanged, AddressOf AddressChanged
        ' The Focused test means only the user's own typing changes Named: AddressChanged writing
        ' into the box also raises TextChanged, but the box is not focused then. Clearing the box
        ' by hand sets Named back to False, so the name follows the address again.
        AddHandler txt_Name.TextChanged, Sub() If txt_Name.Focused Then Named = (txt_Name.Text.Trim <> "")
    End Sub

    ''' <summary>The name the shortcut is saved under.</summary>
    Public ReadOnly Property SiteName As String
        Get
            Dim Typed As String = txt_Name.Text.Trim
            ' A blank name box falls back to the name derived from the address.
            Return If(Typed = "", WebShortcuts.NameFor(Address), Typed)
        End Get
    End Property

    ''' <summary>The web address; one typed without its scheme gets https://.</summary>
    Public ReadOnly Property Address As String
        Get
            Dim Typed As String = txt_Address.Text.Trim
            If Typed <> "" AndAlso Not Typed.Contains("://") Then Typed = "https://" & Typed
            Return Typed
        End Get
    End Property

    Private Sub AddressChanged(sender As Object, e As EventArgs)
        Dim Parsed As Uri = Nothing
        cmd_Create.Enabled = Uri.TryCreate(Address, UriKind.Absolute, Parsed) AndAlso
                             (Parsed.Scheme = Uri.UriSchemeHttp OrElse Parsed.Scheme = Uri.UriSchemeHttps) AndAlso Parsed.Host <> ""
        ' An address that fails the test empties an unnamed name box.
        If Not Named Then txt_Name.Text = If(cmd_Create.Enabled, WebShortcuts.NameFor(Address), "")
    End Sub
End Class
