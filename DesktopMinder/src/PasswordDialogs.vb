' Builds and shows the password vault's modal windows with Windows Forms: a phrase prompt, a
' new-phrase prompt with checks, an entry editor, message boxes and a file picker. Small private
' factories make the form, labels, masked boxes and buttons, and each public method places them by
' hand in client pixels. Every dialog is owned by the form found through Parent, so it centres on
' that window. Each method sits in a Using block, so its form and controls are disposed as soon as
' the answer is read.
Imports FenreVel

''' <summary>Makes the password vault's windows.</summary>
Friend NotInheritable Class PasswordDialogs
    ''' <summary>
    ''' Caption shared by every vault window and message box, so they read as one tool.
    ''' </summary>
    Private Const Title As String = "Desktop Minder Passwords"

    ''' <summary>
    ''' Private constructor: the class only holds shared helpers and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns a fixed-size, DPI-scaled dialog with no maximise, minimise or taskbar button; the
    ''' caller owns it and must dispose it.
    ''' </summary>
    Private Shared Function Shaped(Caption As String, Width As Integer, Height As Integer) As Form
        Return New Form With {
            .Text = Caption,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .ShowInTaskbar = False,
            .AutoScaleMode = AutoScaleMode.Dpi,
            .ClientSize = New Size(Width, Height),
            .Font = New Font("Segoe UI", 9)}
    End Function

    ''' <summary>
    ''' Finds the window to own a dialog: the form holding Owner, or Owner itself when it sits on no
    ''' form; Nothing when Owner is missing, disposed, or the lookup throws.
    ''' </summary>
    Private Shared Function Parent(Owner As Control) As IWin32Window
        Try
            If Owner Is Nothing OrElse Owner.IsDisposed Then Return Nothing
            Return If(Owner.FindForm(), Owner)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' AutoSize is off so long text wraps inside the given box instead of widening the label.
    ''' </summary>
    Private Shared Function Said(Text As String, X As Integer, Y As Integer,
                                 Width As Integer, Height As Integer) As Label
        Return New Label With {.Text = Text,
                               .Location = New Point(X, Y),
                               .Size = New Size(Width, Height),
                               .AutoSize = False}
    End Function

    ''' <summary>
    ''' A text box that masks what is typed with the system password character.
    ''' </summary>
    Private Shared Function Hidden(X As Integer, Y As Integer, Width As Integer) As TextBox
        Return New TextBox With {.Location = New Point(X, Y),
                                 .Width = Width,
                                 .UseSystemPasswordChar = True}
    End Function

    ''' <summary>
    ''' Buttons are always 27 pixels tall; passing Nothing for Result gives DialogResult.None, so
    ''' clicking does not close the form by itself.
    ''' </summary>
    Private Shared Function Pressed(Text As String, Result As DialogResult,
                                    X As Integer, Y As Integer, Optional Width As Integer = 84) As Button
        Return New Button With {.Text = Text,
                                .DialogResult = Result,
                                .Location = New Point(X, Y),
                                .Size = New Size(Width, 27),
                                .UseVisualStyleBackColor = True}
    End Function

    ''' <summary>Asks for the phrase that locked the vault.</summary>
    Public Shared Function AskPassphrase(Owner As Control, Words As String) As String
        ' Returns Nothing on Cancel or close, so a caller can tell that apart from an empty
        ' phrase, which comes back as "".
        Using Form As Form = Shaped(Title, 440, 150)
            Dim Phrase As TextBox = Hidden(16, 62, 408)
            Dim Show As New CheckBox With {.Text = "Show", .AutoSize = True, .Location = New Point(16, 96)}
            ' Unmasks the phrase while Show is ticked and masks it again when it is cleared.
            AddHandler Show.CheckedChanged, Sub() Phrase.UseSystemPasswordChar = Not Show.Checked
            Dim Unlock As Button = Pressed("Unlock", DialogResult.OK, 252, 108, 84)
            Dim Cancel As Button = Pressed("Cancel", DialogResult.Cancel, 340, 108, 84)
            Form.Controls.AddRange({Said(Words, 16, 12, 408, 44), Phrase, Show, Unlock, Cancel})
            Form.AcceptButton = Unlock
            Form.CancelButton = Cancel
            ' Typing goes straight into the phrase box, and Enter presses Unlock through
            ' AcceptButton.
            Form.ActiveControl = Phrase
            If Form.ShowDialog(Parent(Owner)) <> DialogResult.OK Then Return Nothing
            Return Phrase.Text
        End Using
    End Function

    ''' <summary>Asks for a brand-new phrase, and makes sure it is one worth locking with.</summary>
    Public Shared Function AskNewPassphrase(Owner As Control, Words As String) As String
        Using Form As Form = Shaped(Title, 440, 262)
            Dim Phrase As TextBox = Hidden(16, 80, 408)
            Dim Again As TextBox = Hidden(16, 130, 408)
            Dim Show As New CheckBox With {.Text = "Show", .AutoSize = True, .Location = New Point(16, 160)}
            Dim Worry As Label = Said("", 16, 184, 408, 20)
            Worry.ForeColor = Color.Firebrick
            AddHandler Show.CheckedChanged, Sub()
                                                Phrase.UseSystemPasswordChar = Not Show.Checked
                                                Again.UseSystemPasswordChar = Not Show.Checked
                                            End Sub
            ' OK has no DialogResult of its own, so the form stays open until the Click handler
            ' below accepts the input.
            Dim Take As Button = Pressed("OK", Nothing, 252, 218, 84)
            Dim Cancel As Button = Pressed("Cancel", DialogResult.Cancel, 340, 218, 84)
            AddHandler Take.Click,
                Sub()
                    Dim Warning As String = ""
                    ' GoodPassphrase judges the phrase; on refusal the text it leaves in Warning
                    ' is shown in red and the dialog stays open.
                    If Not PasswordBook.GoodPassphrase(Phrase.Text, Warning) Then
                        Worry.Text = Warning
                        Phrase.Focus()
                        Return
                    End If
                    ' The two entries must match exactly, spaces at either end included.
                    If Phrase.Text <> Again.Text Then
                        Worry.Text = "The two are not the same."
                        Again.Focus()
                        Return
                    End If
                    ' Setting the form's result closes the modal loop with OK only after both
                    ' checks pass.
                    Form.DialogResult = DialogResult.OK
                End Sub
            Form.Controls.AddRange({Said(Words, 16, 12, 408, 44),
                                    Said("Passphrase", 16, 60, 200, 18), Phrase,
                                    Said("Again", 16, 110, 200, 18), Again,
                                    Show, Worry, Take, Cancel})
            Form.AcceptButton = Take
            Form.CancelButton = Cancel
            Form.ActiveControl = Phrase
            If Form.ShowDialog(Parent(Owner)) <> DialogResult.OK Then Return Nothing
            Return Phrase.Text
        End Using
    End Function

    ''' <summary>Asks for a stored password's fields.</summary>
    Public Shared Function EditEntry(Owner As Control, Subject As PasswordEntry, IsNew As Boolean) As Boolean
        ' Returns True only on OK; Subject is changed only in the OK handler, so Cancel leaves the
        ' entry as it was.
        Using Form As Form = Shaped(If(IsNew, "New Password", "Edit Password"), 520, 372)
            Dim Site As New TextBox With {.Location = New Point(112, 14), .Width = 392, .Text = Subject.Site}
            Dim Address As New TextBox With {.Location = New Point(112, 46), .Width = 392, .Text = Subject.Address}
            Dim UserName As New TextBox With {.Location = New Point(112, 78), .Width = 392, .Text = Subject.UserName}
            Dim Password As New TextBox With {.Location = New Point(112, 110), .Width = 230,
                                              .Text = Subject.Password, .UseSystemPasswordChar = True}
            Dim Show As New CheckBox With {.Text = "Show", .AutoSize = True, .Location = New Point(350, 112)}
            Dim Generate As Button = Pressed("Generate", Nothing, 412, 108, 92)
            Dim Notes As New TextBox With {.Location = New Point(112, 142), .Size = New Size(392, 150),
                                           .Multiline = True, .ScrollBars = ScrollBars.Vertical,
                                           .AcceptsReturn = True, .Text = Subject.Notes}
            ' Hooks the notes box into FindKeys with False as the second argument.
            FindKeys.Attach(Notes, False)
            Dim Worry As Label = Said("", 112, 298, 392, 20)
            Worry.ForeColor = Color.Firebrick
            AddHandler Show.CheckedChanged, Sub() Password.UseSystemPasswordChar = Not Show.Checked
            ' Fills the password box with PasswordBook.Generated(20) and ticks Show so the new
            ' value can be seen.
            AddHandler Generate.Click, Sub()
                                           Password.Text = PasswordBook.Generated(20)
                                           Show.Checked = True
                                       End Sub
            Dim Take As Button = Pressed("OK", Nothing, 336, 328, 84)
            Dim Cancel As Button = Pressed("Cancel", DialogResult.Cancel, 424, 328, 84)
            AddHandler Take.Click,
                Sub()
                    ' The site name falls back to what PasswordEntry.HostOf gives for the web
                    ' address; for example, an empty Site with any address HostOf can read is
                    ' saved under that host.
                    Dim Place As String = Site.Text.Trim()
                    If Place = "" Then Place = PasswordEntry.HostOf(Address.Text)
                    ' With neither a site nor a usable address the entry is refused and focus
                    ' returns to Site.
                    If Place = "" Then
                        Worry.Text = "Give the login a site name or a web address."
                        Site.Focus()
                        Return
                    End If
                    Subject.Site = Place
                    Subject.Address = Address.Text.Trim()
                    Subject.UserName = UserName.Text.Trim()
                    ' Password and notes are stored exactly as typed, while site, address and user
                    ' name are trimmed.
                    Subject.Password = Password.Text
                    Subject.Notes = Notes.Text
                    Form.DialogResult = DialogResult.OK
                End Sub
            Form.Controls.AddRange({Said("Site", 16, 17, 92, 18), Site,
                                    Said("Web address", 16, 49, 92, 18), Address,
                                    Said("User name", 16, 81, 92, 18), UserName,
                                    Said("Password", 16, 113, 92, 18), Password, Show, Generate,
                                    Said("Notes", 16, 145, 92, 18), Notes,
                                    Worry, Take, Cancel})
            ' No accept button, so Enter in a field never presses OK; the multiline notes box
            ' takes Enter as a new line.
            Form.AcceptButton = Nothing
            Form.CancelButton = Cancel
            Form.ActiveControl = Site
            ' The Using block disposes the form, but Subject keeps the values copied in before
            ' closing.
            Return Form.ShowDialog(Parent(Owner)) = DialogResult.OK
        End Using
    End Function

    ''' <summary>Shows a message under the vault's title.</summary>
    Public Shared Sub Tell(Owner As Control, Words As String)
        MessageBox.Show(Parent(Owner), Words, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>Asks a yes-or-no question under the vault's title.</summary>
    Public Shared Function Ask(Owner As Control, Words As String) As Boolean
        ' Button2 makes No the default, so pressing Enter answers no.
        Return MessageBox.Show(Parent(Owner), Words, Title, MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>Asks which exported passwords file to bring in.</summary>
    Public Shared Function ChooseExport(Owner As Control) As String
        ' Opens in the Downloads folder under the user's profile; CheckFileExists rejects names
        ' that do not exist before the dialog closes.
        Using Chooser As New OpenFileDialog With {
            .Title = "Bring In Passwords",
            .Filter = "Exported passwords (*.csv)|*.csv|All files (*.*)|*.*",
            .CheckFileExists = True,
            .Multiselect = False,
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Downloads"}
            ' Returns the chosen path, or Nothing when the user cancels.
            Return If(Chooser.ShowDialog(Parent(Owner)) = DialogResult.OK, Chooser.FileName, Nothing)
        End Using
    End Function
End Class
