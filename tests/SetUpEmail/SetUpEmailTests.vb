Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports FenreVel
Imports SetUpEmail
Imports Xunit

''' <summary>
''' Set Up Email: the wizard's form driven as a person would, against the local POP3
''' server that .ci/mailserver runs on 127.0.0.1 (minder@localhost, minder-secret; POP3 on 1110
''' with STLS, POP3S on 1995, its certificate made out to localhost). Mail's house is made in a
''' temporary folder: the Desktop folder the wizard sees is one there.
''' </summary>
Public Class SetUpEmailTests
    Implements IDisposable

    Private Const Address As String = "minder@localhost"
    Private Const Secret As String = "minder-secret"

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "SetUpEmailTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Desktop As String = Path.Combine(Folder, "Desktop")
    Private ReadOnly House As String = Path.Combine(Folder, "PIM", "Mail")
    Private ReadOnly WasDesktop As String = Environment.GetEnvironmentVariable("XDG_DESKTOP_DIR")
    Private ReadOnly WasContext As SynchronizationContext = SynchronizationContext.Current

    Public Sub New()
        Directory.CreateDirectory(Desktop)
        ' Mono takes the Desktop folder from XDG_DESKTOP_DIR when it is set.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Desktop)
        ' The wizard's awaits come back through the window messages pumped here.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Made As String In If(Directory.Exists(House), Directory.GetDirectories(House), {})
            Dim Known As MailAccount = MailAccount.Read(Made)
            If Known Is Nothing Then Continue For
            Known.SignOut()
            Try : File.Delete(Known.IndexPath) : Catch : End Try
        Next
        Try : Directory.Delete(Folder, True) : Catch : End Try
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", WasDesktop)
        SynchronizationContext.SetSynchronizationContext(WasContext)
    End Sub

    ''' <summary>
    ''' Answers every message box that comes up, as a person pressing Answer (or OK where that is
    ''' all there is), and keeps what each one said.
    ''' </summary>
    Private NotInheritable Class Answering
        Implements IDisposable

        Public ReadOnly Said As New List(Of String)
        Private ReadOnly Ticks As New Windows.Forms.Timer With {.Interval = 50}

        Public Sub New(Answer As DialogResult)
            AddHandler Ticks.Tick,
                Sub()
                    For Each Box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If Box.GetType().Name <> "MessageBoxForm" OrElse Not Box.Visible OrElse Box.DialogResult <> DialogResult.None Then Continue For
                        ' Mono's message box keeps its words in msgbox_text.
                        Said.Add(CStr(Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)))
                        Box.DialogResult = Answer
                    Next
                End Sub
            Ticks.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticks.Dispose()
        End Sub
    End Class

    Private Shared Function Field(Of T As Control)(Box As Wizard, Name As String) As T
        Return CType(Box.Controls.Find(Name, True).Single(), T)
    End Function

    ''' <summary>A wizard on screen with the account's address, password and incoming server filled in.</summary>
    Private Shared Function Filled(Called As String, Host As String, Port As Integer, Ssl As Boolean, Password As String) As Wizard
        Dim Box As New Wizard()
        Box.Show()
        Application.DoEvents()
        Field(Of TextBox)(Box, "txt_Called").Text = Called
        Field(Of TextBox)(Box, "txt_Address").Text = Address
        Field(Of TextBox)(Box, "txt_Password").Text = Password
        Field(Of TextBox)(Box, "txt_Host").Text = Host
        Field(Of TextBox)(Box, "txt_Port").Text = Port.ToString()
        Field(Of CheckBox)(Box, "chk_Ssl").Checked = Ssl
        Field(Of TextBox)(Box, "txt_User").Text = Address
        Return Box
    End Function

    ''' <summary>Presses a button and waits for the wizard to close.</summary>
    Private Shared Sub Pressed(Box As Wizard, Button As String)
        Field(Of Button)(Box, Button).PerformClick()
        Assert.True(Minder.Pumped(Function() Box.IsDisposed OrElse Not Box.Visible), "The wizard did not close.")
    End Sub

    ''' <summary>What the line beside Check Server says once the knock is over.</summary>
    Private Shared Function Checked(Box As Wizard) As String
        Dim Result As Label = Field(Of Label)(Box, "lbl_Result")
        Field(Of Button)(Box, "cmd_Check").PerformClick()
        Assert.True(Minder.Pumped(Function() Result.Text <> "" AndAlso Not Result.Text.StartsWith("Knocking", StringComparison.Ordinal)))
        Return Result.Text
    End Function

    <Fact>
    Public Sub CheckServerReportsTheGreetingAndTheCertificate()
        Using Box As Wizard = Filled("Local", "localhost", 1995, True, "")
            Dim Said As String = Checked(Box)
            Assert.StartsWith("The server answered: +OK", Said)
            Assert.Contains("Its certificate is good until", Said)
            Box.Close()
        End Using
    End Sub

    <Fact>
    Public Sub CheckServerSaysWhatIsWrongAndOffersTheCertificatesName()
        Using Answers As New Answering(DialogResult.Yes), Box As Wizard = Filled("Local", "127.0.0.1", 1995, True, "")
            ' The certificate is made out to localhost, so the address it was reached by is refused
            ' and the certificate's own name offered; taking it puts it in the server box.
            Assert.Equal("Changed to localhost. Check it again.", Checked(Box))
            Assert.Contains("made out to localhost, not to 127.0.0.1", Answers.Said.Single())
            Assert.Equal("localhost", Field(Of TextBox)(Box, "txt_Host").Text)
            ' Nothing listens on port 1.
            Field(Of TextBox)(Box, "txt_Port").Text = "1"
            Assert.StartsWith("Nothing answered at localhost (port 1)", Checked(Box))
            Box.Close()
        End Using
    End Sub

    <Fact>
    Public Sub OkSignsInMakesTheMailboxAndRemembersTheAccount()
        Using Answers As New Answering(DialogResult.OK)
            Pressed(Filled("Local Test", "localhost", 1110, False, Secret), "cmd_OK")
            Dim Made As String = Path.Combine(House, "Local Test")
            Assert.StartsWith("The mailbox Local Test is made and you are signed in.", Answers.Said.Single())
            Dim Known As MailAccount = MailAccount.Read(Made)
            Assert.NotNull(Known)
            Assert.Equal(Address, Known.Address)
            Assert.Equal("localhost", Known.Host)
            Assert.Equal(1110, Known.Port)
            Assert.False(Known.Ssl)
            Assert.Equal(Secret, Known.Secret())
            Assert.True(Directory.Exists(Path.Combine(Made, MailStore.Folder(MailStore.Baskets(0)))))
            ' A second mailbox of the same name gets a folder of its own.
            Pressed(Filled("Local Test", "localhost", 1995, True, Secret), "cmd_OK")
            Assert.Equal(1110, MailAccount.Read(Made).Port)
            Assert.Equal(1995, MailAccount.Read(Path.Combine(House, "Local Test (2)")).Port)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedSignInMakesTheMailboxWithoutAPasswordWhenAskedTo()
        Using Answers As New Answering(DialogResult.No)
            Pressed(Filled("Refused", "localhost", 1110, False, "not-the-secret"), "cmd_OK")
            Assert.Contains("The server did not accept that sign-in.", Answers.Said(0))
            Assert.Contains("The server's last words: -ERR", Answers.Said(0))
            Assert.StartsWith("The mailbox Refused is made, but it has no password yet.", Answers.Said(1))
            Dim Known As MailAccount = MailAccount.Read(Path.Combine(House, "Refused"))
            Assert.NotNull(Known)
            Assert.False(Known.SignedIn())
        End Using
    End Sub

    <Fact>
    Public Sub EditingAMailboxSavesAChangeWhenDesktopMinderAsks()
        Dim Root As String = Path.Combine(House, "Kept")
        Dim Known As New MailAccount(Root) With {.Address = Address, .DisplayName = "Old Name", .Host = "localhost", .Port = 1110, .Ssl = False, .Username = Address}
        Using Made As Mailbox = Mailbox.Make(Root, Known)
            Assert.NotNull(Made)
        End Using
        Known.Remember(Secret)
        Using Box As New Wizard(MailAccount.Read(Root))
            Box.Show()
            Application.DoEvents()
            Assert.Equal("Save", Field(Of Button)(Box, "cmd_OK").Text)
            Assert.Equal("Old Name", Field(Of TextBox)(Box, "txt_Name").Text)
            Field(Of TextBox)(Box, "txt_Name").Text = "New Name"
            ' As Desktop Minder's Document_App asks a wizard it holds: the event named by the stem
            ' and the window's handle.
            Using Asked As EventWaitHandle = EventWaitHandle.OpenExisting(Wizard.SaveEventStem & Box.Handle.ToInt64().ToString())
                Asked.Set()
            End Using
            Assert.True(Minder.Pumped(Function() Box.IsDisposed OrElse Not Box.Visible), "The wizard did not save and close.")
        End Using
        Dim Saved As MailAccount = MailAccount.Read(Root)
        Assert.Equal("New Name", Saved.DisplayName)
        Assert.Equal(Secret, Saved.Secret())
    End Sub

    <Fact>
    Public Sub AnEmptyAddressIsRefusedWithTheWizardsOwnMessage()
        Using Answers As New Answering(DialogResult.OK), Box As Wizard = Filled("Nobody", "localhost", 1110, False, Secret)
            Field(Of TextBox)(Box, "txt_Address").Text = ""
            Field(Of Button)(Box, "cmd_OK").PerformClick()
            Assert.True(Minder.Pumped(Function() Answers.Said.Count > 0))
            Assert.Equal("A mailbox needs an email address.", Answers.Said.Single())
            Assert.True(Box.Visible)
            Assert.False(Directory.Exists(Path.Combine(House, "Nobody")))
            Box.Close()
        End Using
    End Sub

    <Fact>
    Public Sub WithoutABrowserGmailsAppKeyIsTypedByHand()
        Using Box As New Wizard()
            Box.Show()
            Application.DoEvents()
            Field(Of ComboBox)(Box, "cbo_Kind").SelectedIndex = 1
            Field(Of TextBox)(Box, "txt_Address").Text = "someone@gmail.com"
            ' Google's window: its browser cannot start here, so the key is typed into its box.
            Dim Helped As Boolean = False
            Using Ticks As New Windows.Forms.Timer With {.Interval = 100}
                AddHandler Ticks.Tick,
                    Sub()
                        Dim Helper As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(F) F.GetType().Name = "GmailHelper" AndAlso F.Visible)
                        If Helper Is Nothing OrElse Helped Then Return
                        Dim Parts As List(Of Control) = Helper.Controls.Cast(Of Control)().SelectMany(Function(C) C.Controls.Cast(Of Control)().Concat({C})).ToList()
                        Dim Hand As TextBox = Parts.OfType(Of TextBox)().Single()
                        If Not Hand.Visible Then Return
                        Helped = True
                        Hand.Text = "abcd efgh ijkl mnop"
                        Parts.OfType(Of Button)().Single(Function(B) B.Text = "Use Key").PerformClick()
                        Parts.OfType(Of Button)().Single(Function(B) B.Text = "Cancel").PerformClick()
                    End Sub
                Ticks.Start()
                Field(Of Button)(Box, "cmd_Check").PerformClick()
                Assert.True(Minder.Pumped(Function() Field(Of TextBox)(Box, "txt_Password").Text <> ""))
            End Using
            Assert.Equal("abcdefghijklmnop", Field(Of TextBox)(Box, "txt_Password").Text)
            Assert.True(Box.Visible)
            Box.Close()
        End Using
    End Sub

    <Fact>
    Public Sub APathThatIsNotAMailboxIsRefused()
        ' Started as this test runner is, the wizard is given the test assembly's path: a file, and
        ' so no mailbox.
        Dim Given As String = New CommandLineArgs().InputFile
        Assert.True(Given <> "" AndAlso Not MailAccount.Marks(Given), "The runner gave no path to refuse.")
        Using Answers As New Answering(DialogResult.OK)
            Program.Main()
            Assert.Equal(Given & vbCrLf & vbCrLf & "is not a mailbox, so there are no settings to change.", Answers.Said.Single())
        End Using
    End Sub

End Class
