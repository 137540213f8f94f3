' A Windows Forms dialog that either sets up a new POP mailbox or edits the settings of an
' existing MailAccount. The constructor moves the designer's controls into a scrolling body panel
' and a fixed footer, fills in defaults, and switches into edit mode when it is given an account.
' Typing an address drives guesses for the folder name, the servers and the user name until the
' user types in those boxes, which the Suggesting, Naming and Filling flags track. Check Server
' probes the host on a pool thread and, for Gmail, may open a helper that makes an App Key. OK
' signs in through Tried, then saves the edited account with Applied or builds a new mailbox with
' Made. A named event tied to the window handle lets another process press OK.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports FenreVel
Imports MailKit.Security

Public Class Wizard

    ''' <summary>
    ''' The order matches the items the constructor adds to cbo_Kind (index 0 is POP, index 1 is
    ''' Gmail), because Kind casts SelectedIndex straight to this enum.
    ''' </summary>
    Private Enum Kinds
        Own
        Gmail
    End Enum

    Private Const GmailPop As String = "pop.gmail.com"
    Private Const GmailSmtp As String = "smtp.gmail.com"
    Private Const AppPasswords As String = "https://myaccount.google.com/apppasswords"
    Private Const GmailPopSetting As String = "https://mail.google.com/mail/u/0/#settings/fwdandpop"

    ''' <summary>
    ''' While True, Guess rewrites the host, SMTP and user boxes from the address. It is cleared
    ''' once the user types in any of those boxes, and in edit mode. Changing the kind sets it
    ''' again.
    ''' </summary>
    Private Suggesting As Boolean = True
    ''' <summary>
    ''' While True, Guess rewrites the folder name from the address or the kind. It is cleared once
    ''' the user types a name, and in edit mode.
    ''' </summary>
    Private Naming As Boolean = True
    ''' <summary>
    ''' Set by Fill around text changes made in code, so the TextChanged handlers clear Suggesting
    ''' or Naming only for real typing.
    ''' </summary>
    Private Filling As Boolean = False
    ''' <summary>
    ''' True while a sign-in or a saved-key test runs on a pool thread. It stops Escape from closing
    ''' the dialog and stops OK, typed or signalled, from starting a second run.
    ''' </summary>
    Private Busy As Boolean = False
    ''' <summary>
    ''' Nothing when a new mailbox is being made. Otherwise it is the account being edited, and its
    ''' presence switches edit mode on throughout.
    ''' </summary>
    Private ReadOnly Existing As MailAccount
    ''' <summary>
    ''' Holds the last failure message from Applied or Build, and the complaint shown to the user
    ''' adds it below its own text.
    ''' </summary>
    Private Trouble As String = ""

    Private Body As Panel
    Private Foot As Panel
    ''' <summary>
    ''' The display-name format passed to GetUserNameEx, so Fullname gets the user's full display
    ''' name rather than a login.
    ''' </summary>
    Private Const NameDisplay As Integer = 3

    ''' <summary>
    ''' When set, it replaces the Google helper dialog. It gets WantKey and returns success under
    ''' the same contract as GoogleHelped.
    ''' </summary>
    Friend InsteadOfGoogle As Func(Of Boolean, Boolean) = Nothing
    ''' <summary>
    ''' The Copy or Move choice that the helper last set in Gmail during this dialog. It stays
    ''' Nothing until the helper reports doing so, and OK compares against it so it does not ask the
    ''' user twice.
    ''' </summary>
    Private HelpedKeeping As GmailHelper.Keeping? = Nothing
    ''' <summary>
    ''' The GetAncestor flag that asks for the root window of the chain.
    ''' </summary>
    Private Const GA_ROOT As UInteger = 2

    ''' <summary>
    ''' The event name is this stem followed by the window handle as a decimal number, so a process
    ''' that knows the handle can signal it and press OK.
    ''' </summary>
    Public Const SaveEventStem As String = "Desktop Minder: Set Up Email Save "

    Private SaveAsked As Threading.EventWaitHandle = Nothing
    Private SaveWatch As Threading.RegisteredWaitHandle = Nothing
    ''' <summary>
    ''' Set when the user goes on after the server refused the password. Settled then warns that the
    ''' mailbox has no password yet.
    ''' </summary>
    Private Rejected As Boolean = False

    <DllImport("secur32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetUserNameEx(
        ByVal Format As Integer,
        ByVal Name As System.Text.StringBuilder,
        ByRef Size As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetFocus")> Private Shared Function FocusedWindow() As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="SetFocus", SetLastError:=True)>
    Private Shared Function FocusWindow(ByVal hWnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Private Shared Function GetAncestor(
        ByVal hWnd As IntPtr, ByVal Flags As UInteger) As IntPtr
    End Function
    <DllImport("user32.dll")> Private Shared Function GetWindowThreadProcessId(
        ByVal hWnd As IntPtr, ByRef ProcessId As UInteger) As UInteger
    End Function
    <DllImport("kernel32.dll", EntryPoint:="GetCurrentThreadId")> Private Shared Function ThreadId() As UInteger
    End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function AttachThreadInput(
        ByVal From As UInteger,
        ByVal [To] As UInteger,
        ByVal Attach As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' GetFocus, SetFocus and GetCurrentThreadId. Where Windows' user32 and kernel32 lack them
    ''' (Mono), the form's active control is the focus, focus is given through the control, and the
    ''' thread is 0, as HostThread gives there too, so no input is joined.
    ''' </summary>
    Private Function GetFocus() As IntPtr
        ' Only a missing library or entry point is caught. Any other exception from the native
        ' call propagates.
        Try
            Return FocusedWindow()
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return If(ActiveControl Is Nothing, IntPtr.Zero, ActiveControl.Handle)
        End Try
    End Function

    Private Shared Function SetFocus(ByVal hWnd As IntPtr) As IntPtr
        Try
            Return FocusWindow(hWnd)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Control.FromHandle(hWnd)?.Focus()
            Return IntPtr.Zero
        End Try
    End Function

    Private Shared Function GetCurrentThreadId() As UInteger
        Try
            Return ThreadId()
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The Finally always resets Filling, even when a TextChanged handler throws. Without it, later
    ''' typing would never clear Suggesting or Naming.
    ''' </summary>
    Private Sub Fill(Box As TextBox, What As String)
        Filling = True
        Try
            Box.Text = What
        Finally
            Filling = False
        End Try
    End Sub

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Existing is set before SelectedIndex changes from -1 to 0, because that change runs
    ''' cbo_Kind_SelectedIndexChanged, whose Placed already consults Existing.
    ''' </summary>
    Public Sub New(Known As MailAccount)
        InitializeComponent()
        ' Scrolled has to come after InitializeComponent, because it moves the controls the
        ' designer has already placed on the form.
        Scrolled()
        ' If the icon cannot be extracted, the form keeps its default icon.
        Try
            Me.Icon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch ex As Exception
        End Try
        Existing = Known
        cbo_Kind.Items.Add("POP email account")
        cbo_Kind.Items.Add("Gmail")
        cbo_Kind.SelectedIndex = 0
        txt_Name.Text = Fullname()
        Told()
        Placed()
        ' Edit mode runs last so that it overrides the defaults filled in above.
        If Existing IsNot Nothing Then Editing()
    End Sub

    ''' <summary>
    ''' The order matters here. Setting the kind first runs the kind handler, which may fill in
    ''' Gmail defaults and a "Gmail" folder name and sets Suggesting again. Suggesting and Naming
    ''' are then cleared before the stored values are filled over those defaults.
    ''' </summary>
    Private Sub Editing()
        Text = "Mailbox Settings"
        cmd_OK.Text = "Save"
        ' Gmail is recognised only by a host equal to pop.gmail.com, ignoring case. Any other host
        ' opens as a POP account.
        cbo_Kind.SelectedIndex = If(Existing.Host.Equals(GmailPop, StringComparison.OrdinalIgnoreCase), 1, 0)
        Suggesting = False
        Naming = False
        cbo_Kind.Enabled = False
        ' TrimEnd removes a trailing separator so that GetFileName does not return an empty
        ' string; for example, a root ending in "Mail\Work\" shows "Work". The folder already
        ' exists, so the name box is locked.
        Fill(txt_Called, IO.Path.GetFileName(Existing.Root.TrimEnd(IO.Path.DirectorySeparatorChar)))
        txt_Called.Enabled = False
        Fill(txt_Name, Existing.DisplayName)
        Fill(txt_Address, Existing.Address)
        Fill(txt_Host, Existing.Host)
        Fill(txt_Port, Existing.Port.ToString)
        chk_Ssl.Checked = Existing.Ssl
        Fill(txt_User, Existing.Username)
        opt_Copy.Checked = Existing.LeaveOnServer
        opt_Move.Checked = Not Existing.LeaveOnServer
        ' Called after the radio buttons are set, so the controls that depend on Move match the
        ' stored choice.
        Offered()
        Fill(txt_Smtp, Existing.SmtpHost)
        Fill(txt_SmtpPort, Existing.SmtpPort.ToString)
        chk_SelfSpam.Checked = Existing.SpamSelf
        chk_Bitcoin.Checked = Existing.SpamBitcoin
        chk_Age.Checked = Existing.SpamAge
        chk_Feeds.Checked = Existing.SpamFeeds
        chk_Replace.Checked = Existing.NewsletterReplace
        ' Setting Value outside Minimum to Maximum throws, so each stored number is clamped first.
        ' For example, 500 becomes 99 if Maximum is 99, and -3 becomes the Minimum.
        nud_NewsKeep.Value = Math.Max(nud_NewsKeep.Minimum, Math.Min(nud_NewsKeep.Maximum, Existing.NewsletterKeep))
        nud_Keep.Value = Math.Max(nud_Keep.Minimum, Math.Min(nud_Keep.Maximum, Existing.SpamKeepHours))
        nud_Crowd.Value = Math.Max(nud_Crowd.Minimum, Math.Min(nud_Crowd.Maximum, Existing.SpamStrangers))
        nud_Known.Value = Math.Max(nud_Known.Minimum, Math.Min(nud_Known.Maximum, Existing.SpamKnownPercent))
        ' The label is refreshed directly, because ValueChanged does not fire when the value is
        ' the same as before.
        Kept()
        Offered()
        ' In Gmail mode the key box is read-only (see Keyed), so the placeholder only tells
        ' whether a key is already saved. It replaces the placeholder that Keyed set.
        If Kind = Kinds.Gmail Then
            lbl_Password.Text = "App Key"
            txt_Password.PlaceholderText = If(Existing.SignedIn,
                "one is saved; Check Server makes a new one if it is refused",
                "none saved on this computer yet; Check Server makes one")
        Else
            If Existing.SignedIn Then
                lbl_Password.Text = "New Password"
                txt_Password.PlaceholderText = "leave empty to keep the one already saved"
            Else
                lbl_Password.Text = "Password"
                txt_Password.PlaceholderText = "none saved on this computer yet"
            End If
        End If
        ' Placed now shows the account's actual Root instead of a path built from the name box.
        Told()
        Placed()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Attached.Under(Me, Attached.Minder())
        ' Fitted runs after loading, once the final bounds are known.
        Fitted()
    End Sub

    ''' <summary>
    ''' Controls from the top down to the OK button's top go into a scrolling Body, and the OK and
    ''' Cancel buttons go into a Foot of the original bottom height. For example, a client height of
    ''' 600 and an OK button with top 560 and bottom 585 give Bottomless 15 and DialogSpace 545. The
    ''' Foot is then 55 high, and the buttons move up by 545 to a top of 15.
    ''' </summary>
    Private Sub Scrolled()
        SuspendLayout()
        Try
            Dim Bottomless As Integer = ClientSize.Height - cmd_OK.Bottom
            Dim DialogSpace As Integer = Math.Max(0, cmd_OK.Top - Bottomless)

            ' Both start at the size they will have once docked: a new panel is 200 wide, and the
            ' right-anchored controls moved into it would keep their distance from that edge.
            Body = New Panel() With {
                .Dock = DockStyle.Fill,
                .AutoScroll = True,
                .Size = New Size(ClientSize.Width, DialogSpace),
                .TabIndex = 0
            }

            Foot = New Panel() With {
                .Dock = DockStyle.Bottom,
                .Size = New Size(ClientSize.Width, ClientSize.Height - DialogSpace),
                .TabIndex = 1
            }

            ' The list is a copy, because adding a control to a panel removes it from the form's
            ' Controls, and that would break enumerating the live collection.
            For Each Held As Control In Controls.Cast(Of Control).ToList()
                If Held Is cmd_OK OrElse Held Is cmd_Cancel Then
                    ' The buttons are anchored top-right so they stay at the right edge when the
                    ' docked Foot widens.
                    Held.Anchor = AnchorStyles.Top Or AnchorStyles.Right
                    Foot.Controls.Add(Held)
                    Held.Top -= DialogSpace
                Else
                    Body.Controls.Add(Held)
                End If
            Next

            ' Keeps the gap between the lowest control and the old button area as scroll margin.
            ' For example, a lowest bottom of 520 with DialogSpace 545 gives 25. If Body has no
            ' controls, Max throws, and the Catch leaves both panels off the form.
            Body.AutoScrollMargin = New Size(0, Math.Max(0,
                DialogSpace - Body.Controls.Cast(Of Control)().Max(Function(C) C.Bottom)))

            ' Foot, added last, is docked first, so Body fills only the space above it.
            Controls.Add(Body)
            Controls.Add(Foot)
        Catch
        Finally
            ' The layout resumes in Finally, so it is never left suspended when the move fails.
            ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when Scrolled has put Body on the form. A form taller than the working area is cut
    ''' to that height and widened by one scrollbar width, so the scrollbar that appears does not
    ''' cover the content. Then both edges are clamped onto the screen. For example, a 1200-high
    ''' form on a 1040-high working area becomes 1040 high with Y set to the area's top.
    ''' </summary>
    Private Sub Fitted()
        Try
            If Body Is Nothing OrElse Body.Parent IsNot Me Then Exit Sub
            Dim Screen As Rectangle = Windows.Forms.Screen.FromControl(Me).WorkingArea
            Dim At As Rectangle = Bounds
            If At.Height > Screen.Height Then
                At.Height = Screen.Height
                At.Width = Math.Min(Screen.Width, At.Width + SystemInformation.VerticalScrollBarWidth)
            End If
            At.X = Math.Max(Screen.Left, Math.Min(At.X, Screen.Right - At.Width))
            At.Y = Math.Max(Screen.Top, Math.Min(At.Y, Screen.Bottom - At.Height))
            If At <> Bounds Then
                StartPosition = FormStartPosition.Manual
                Bounds = At
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tries the Windows display name first. If that is empty or unavailable, it falls back to the
    ''' login with its first letter capitalised, so "jdoe" becomes "Jdoe". An empty login gives "".
    ''' </summary>
    Private Shared Function Fullname() As String
        Try
            ' Length is the buffer size in characters, passed in and written back by
            ' GetUserNameEx.
            Dim Length As Integer = 256
            Dim Name As New StringBuilder(Length)
            If GetUserNameEx(NameDisplay, Name, Length) AndAlso Name.ToString.Trim <> "" Then Return Name.ToString.Trim
        Catch
        End Try
        Try
            Dim Login As String = Environment.UserName
            If Login = "" Then Return ""
            Return Char.ToUpperInvariant(Login(0)) & Login.Substring(1)
        Catch
            Return ""
        End Try
    End Function

    Private ReadOnly Property Kind As Kinds
        Get
            ' Max maps -1 (no selection) to Own, so the cast always gives a defined member.
            Return CType(Math.Max(0, cbo_Kind.SelectedIndex), Kinds)
        End Get
    End Property

    ''' <summary>
    ''' Switching the kind turns suggestions on again. Gmail fills fixed server values through Fill,
    ''' so Suggesting survives. POP leaves those boxes for Guess to rewrite from the address.
    ''' </summary>
    Private Sub cbo_Kind_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbo_Kind.SelectedIndexChanged
        Suggesting = True
        If Kind = Kinds.Gmail Then
            Fill(txt_Host, GmailPop)
            Fill(txt_Port, "995")
            chk_Ssl.Checked = True
            Fill(txt_Smtp, GmailSmtp)
            Fill(txt_SmtpPort, "587")
            lbl_Password.Text = "App Key"
            Keyed(True)
        Else
            lbl_Password.Text = "Password"
            Keyed(False)
        End If
        Told()
        Guess()
        Placed()
    End Sub

    Private Sub Told()
        If Kind = Kinds.Gmail Then
            Note("Gmail does not take your Google password here, so it is given a key of its own. Press Check Server: Google opens in a window, you sign in there, and the key is made and put in the App Key box for you, and Gmail is set to Copy or Move to match your choice below. There is nothing to type or copy.")
        Else
            Note("Most hosts call the server mail.yourdomain, which is what gets filled in below. Check Server will say whether that name is really the one its certificate expects.")
        End If
    End Sub

    ''' <summary>
    ''' Links comes in pairs of text to find and target. Only the first occurrence of each text is
    ''' linked, and text that is not found gets no link. An odd last item is dropped: with three
    ''' items, 3 \ 2 - 1 = 0, so only one pair is read.
    ''' </summary>
    Private Sub Note(What As String, ParamArray Links() As String)
        lnk_Note.Text = What
        lnk_Note.Links.Clear()
        For Pair As Integer = 0 To Links.Length \ 2 - 1
            Dim ThisOne As String = Links(Pair * 2)
            Dim At As Integer = What.IndexOf(ThisOne, StringComparison.Ordinal)
            If At >= 0 Then lnk_Note.Links.Add(At, ThisOne.Length, Links(Pair * 2 + 1))
        Next
    End Sub

    Private Sub lnk_Note_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnk_Note.LinkClicked
        Try
            ' Opens the link's target through the shell. Any failure is ignored, so the click
            ' simply does nothing.
            Process.Start(New ProcessStartInfo(CStr(e.Link.LinkData)) With {.UseShellExecute = True})
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txt_Address_TextChanged(sender As Object, e As EventArgs) Handles txt_Address.TextChanged
        Guess()
        Placed()
    End Sub

    Private Sub Guess()
        Dim Address As String = txt_Address.Text.Trim
        Dim Point = Address.LastIndexOf("@"c)
        Dim HasAtSign As Boolean = Point > 0 AndAlso Point < Address.Length - 1

        If Naming Then
            If Kind = Kinds.Gmail Then
                Fill(txt_Called, "Gmail")
            ElseIf HasAtSign Then
                Dim Offered As String = Housing.Called(Address)
                If Offered <> "" Then Fill(txt_Called, Offered)
            ElseIf txt_Called.Text = "Gmail" Then
                Fill(txt_Called, "")
            End If
        End If

        If Suggesting AndAlso HasAtSign AndAlso Kind <> Kinds.Gmail Then
            Dim Domain As String = Address.Substring(Point + 1)
            ' A domain with no dot stops here, which also skips the user guess below. For example,
            ' "me@localhost" fills in neither the servers nor the user.
            If Domain.IndexOf("."c) < 0 Then Exit Sub
            Fill(txt_Host, "mail." & Domain)
            Fill(txt_Smtp, "mail." & Domain)
        End If

        ' The whole address becomes the user name, for Gmail as well.
        If Suggesting AndAlso HasAtSign Then Fill(txt_User, Address)
    End Sub

    Private Sub Servers_TextChanged(sender As Object, e As EventArgs) Handles txt_Host.TextChanged, txt_Smtp.TextChanged, txt_User.TextChanged
        ' Only real typing turns suggestions off. Text set through Fill leaves them on.
        If Not Filling Then Suggesting = False
        Offered()
    End Sub

    Private Sub Offered()
        ' The newsletter and spam-retention controls are enabled only when Move is chosen.
        chk_Replace.Enabled = opt_Move.Checked
        nud_NewsKeep.Enabled = opt_Move.Checked
        lbl_NewsKeep.Enabled = opt_Move.Checked
        lbl_NewsDay.Enabled = opt_Move.Checked
        nud_Keep.Enabled = opt_Move.Checked
        lbl_Keep.Enabled = opt_Move.Checked
        lbl_Days.Enabled = opt_Move.Checked
    End Sub

    Private Sub Collecting_CheckedChanged(sender As Object, e As EventArgs) Handles opt_Copy.CheckedChanged, opt_Move.CheckedChanged
        chk_Replace.Enabled = opt_Move.Checked
        nud_NewsKeep.Enabled = opt_Move.Checked
        lbl_NewsKeep.Enabled = opt_Move.Checked
        lbl_NewsDay.Enabled = opt_Move.Checked
        nud_Keep.Enabled = opt_Move.Checked
        lbl_Keep.Enabled = opt_Move.Checked
        lbl_Days.Enabled = opt_Move.Checked
    End Sub

    Private Sub nud_Keep_ValueChanged(sender As Object, e As EventArgs) Handles nud_Keep.ValueChanged
        Kept()
    End Sub

    Private Sub Kept()
        ' Chooses the wording for 0, for 1 and for every other number of hours.
        lbl_Days.Text = If(nud_Keep.Value = 0D, "hours: deleted as soon as the host has let go of it",
            If(nud_Keep.Value = 1D, "hour, then delete it", "hours, then delete it"))
    End Sub

    Private Sub txt_Called_TextChanged(sender As Object, e As EventArgs) Handles txt_Called.TextChanged
        ' Typing a name stops Guess from replacing it. A name set through Fill does not.
        If Not Filling Then Naming = False
        Placed()
    End Sub

    ''' <summary>
    ''' In edit mode it shows the real Root. Otherwise it shows the folder that Housing.Legal gives
    ''' for the typed name under Housing.HousePath. An empty legal name, or any error, leaves the
    ''' label blank.
    ''' </summary>
    Private Sub Placed()
        If Existing IsNot Nothing Then
            lbl_Where.Text = "Its mail is kept in " & Existing.Root
            Exit Sub
        End If
        Try
            Dim Folder As String = Housing.Legal(txt_Called.Text)
            If Folder = "" Then lbl_Where.Text = "" Else lbl_Where.Text = "Its mail will be kept in " & IO.Path.Combine(Housing.HousePath, Folder)
        Catch ex As Exception
            lbl_Where.Text = ""
        End Try
    End Sub

    Private Sub chk_Show_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Show.CheckedChanged
        ' The Gmail key is never masked, because it is made by the helper and the box is
        ' read-only.
        txt_Password.UseSystemPasswordChar = Not chk_Show.Checked AndAlso Kind <> Kinds.Gmail
    End Sub

    ''' <summary>
    ''' In Gmail mode the key box becomes read-only and unmasked and the Show box is hidden, because
    ''' the helper fills in the key.
    ''' </summary>
    Private Sub Keyed(Gmail As Boolean)
        txt_Password.ReadOnly = Gmail
        txt_Password.UseSystemPasswordChar = Not Gmail AndAlso Not chk_Show.Checked
        chk_Show.Visible = Not Gmail
        txt_Password.PlaceholderText = If(Gmail, "Check Server makes it, with your help", "")
    End Sub

    Private Function GmailKeeps() As GmailHelper.Keeping
        Return If(opt_Move.Checked, GmailHelper.Keeping.Move, GmailHelper.Keeping.Copy)
    End Function

    ''' <summary>
    ''' Uses InsteadOfGoogle when it is set, and the real helper dialog otherwise.
    ''' </summary>
    Private Function GmailHelped(WantKey As Boolean) As Boolean
        If InsteadOfGoogle IsNot Nothing Then Return InsteadOfGoogle(WantKey)
        Return GoogleHelped(WantKey)
    End Function

    ''' <summary>
    ''' Returns True when a key was made, or when no key was wanted and the helper was only asked to
    ''' set Gmail's Copy or Move. HelpedKeeping is recorded only when the helper reports that it set
    ''' Gmail.
    ''' </summary>
    Private Function GoogleHelped(WantKey As Boolean) As Boolean
        Using Help As New GmailHelper(GmailKeeps, WantKey)
            Help.ShowDialog(Me)
            If Help.Key <> "" Then
                Fill(txt_Password, Help.Key)
                Announce("The App Key is made and in the box.", Drawing.Color.DarkGreen)
            End If
            If Help.GmailSet Then HelpedKeeping = GmailKeeps
            Return Help.Key <> "" OrElse Not WantKey
        End Using
    End Function

    Private Sub Wizard_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape AndAlso Not Busy Then Close()
    End Sub

    Private Sub cmd_Cancel_Click(sender As Object, e As EventArgs) Handles cmd_Cancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Returns the thread that owns this form's root window, or 0 when the form is its own root or
    ''' the calls fail. Tabbed joins input with that thread only when it differs from the current
    ''' one. The process id that GetWindowThreadProcessId writes back is not used.
    ''' </summary>
    Private Function HostThread() As UInteger
        Try
            Dim Top As IntPtr = GetAncestor(Handle, GA_ROOT)
            If Top = IntPtr.Zero OrElse Top = Handle Then Return 0
            Dim Id As UInteger
            Return GetWindowThreadProcessId(Top, Id)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Unwatch runs first because a handle can be recreated. The event is AutoReset, so each signal
    ''' gives one press. The wait has no timeout and is not one-shot, so it keeps listening until
    ''' Unwatch. Any failure leaves the dialog without remote pressing.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Try
            Unwatch()
            SaveAsked = New Threading.EventWaitHandle(False,
                Threading.EventResetMode.AutoReset, SaveEventStem & Handle.ToInt64.ToString)
            SaveWatch = Threading.ThreadPool.RegisterWaitForSingleObject(
                SaveAsked,
                Sub(State As Object, TimedOut As Boolean)
                    If Not TimedOut Then
                        Try
                            ' The callback runs on a pool thread, so Pressed is sent to the UI
                            ' thread with BeginInvoke. The Catch covers a handle destroyed in
                            ' between.
                            If IsHandleCreated Then BeginInvoke(New Action(Sub() Pressed()))
                        Catch
                        End Try
                    End If
                End Sub, Nothing, -1, False)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        Unwatch()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub Unwatch()
        Try
            ' The wait is unregistered before the event is disposed, so the pool stops waiting
            ' before the event goes away.
            SaveWatch?.Unregister(Nothing)
            SaveAsked?.Dispose()
        Catch
        End Try
        SaveWatch = Nothing
        SaveAsked = Nothing
    End Sub

    Private Sub Pressed()
        ' A signalled press follows the same rule as a typed one: it is ignored while busy or
        ' while OK is disabled.
        If Not Busy AndAlso cmd_OK.Enabled Then cmd_OK_Click(cmd_OK, EventArgs.Empty)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message,
                                               keyData As Keys) As Boolean
        ' Tab is handled here so that focus moves through the controls inside the Body and Foot
        ' panels in the dialog's own order. Returning True swallows the key.
        If keyData = Keys.Tab OrElse keyData = (Keys.Shift Or Keys.Tab) Then
            Tabbed(keyData = Keys.Tab)
            Return True
        ElseIf keyData = Keys.Enter Then
            ' Enter clicks a focused button and submits from any other control. A ComboBox is left
            ' to the base handling so its list can handle Enter.
            Dim Here As Control = Control.FromChildHandle(GetFocus)
            If TypeOf Here Is Button Then CType(Here, Button).PerformClick() : Return True
            If Not TypeOf Here Is ComboBox Then Pressed() : Return True
        ElseIf keyData = Keys.Escape AndAlso Not Busy Then
            Close() : Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Walks the tab order for up to 200 steps and wraps at either end. Going forward it restarts
    ''' from the first control (passing Nothing), and going back from the last (passing Me). It
    ''' stops on the first control that Takes accepts, or when it is back where it started.
    ''' </summary>
    Private Sub Tabbed(Forward As Boolean)
        Dim Here As Control = Control.FromChildHandle(GetFocus())
        If Here Is Nothing OrElse Here Is Me Then Here = ActiveControl
        Dim Looking As Control = Here
        For Step1 As Integer = 1 To 200
            Looking = GetNextControl(Looking, Forward)
            If Looking Is Nothing Then Looking = GetNextControl(If(Forward, Nothing, Me), Forward)
            If Looking Is Nothing OrElse Looking Is Here Then Exit For
            If Takes(Looking) Then
                Dim Goal As IntPtr = Looking.Handle
                If TypeOf Looking Is NumericUpDown Then
                    ' A NumericUpDown takes focus through its inner text box, so that text box's
                    ' handle becomes the target.
                    Dim Box As TextBox = Looking.Controls.OfType(Of TextBox)().FirstOrDefault
                    If Box IsNot Nothing Then Goal = Box.Handle
                End If
                Dim RootThread As UInteger = HostThread()
                Dim Ours As UInteger = GetCurrentThreadId()
                ' SetFocus only reaches windows whose thread shares input with the caller. When
                ' the root window belongs to another thread, the two inputs are joined first and
                ' parted again afterwards.
                If RootThread <> 0 AndAlso RootThread <> Ours Then AttachThreadInput(Ours, RootThread, True)
                SetFocus(Goal)
                If RootThread <> 0 AndAlso RootThread <> Ours Then AttachThreadInput(Ours, RootThread, False)
                ' Scrolls Body so that the newly focused control is visible.
                If Body IsNot Nothing Then Body.ScrollControlIntoView(Looking)
                If TypeOf Looking Is TextBox Then CType(Looking, TextBox).SelectAll()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refuses controls that cannot or should not take focus, including labels and containers. In a
    ''' radio group only the checked button is a stop; for example, with Copy checked, Tab lands on
    ''' Copy and skips Move. If no button in the group is checked, every button counts.
    ''' </summary>
    Private Function Takes(One As Control) As Boolean
        If One Is Nothing OrElse Not One.TabStop OrElse Not One.Enabled OrElse Not One.IsHandleCreated Then Return False
        If TypeOf One Is Label OrElse TypeOf One Is GroupBox OrElse TypeOf One Is Panel Then Return False
        Dim Button As RadioButton = TryCast(One, RadioButton)
        If Button IsNot Nothing AndAlso Not Button.Checked AndAlso Button.Parent IsNot Nothing AndAlso
           Button.Parent.Controls.OfType(Of RadioButton)().Any(Function(R) R.Checked) Then Return False
        Return True
    End Function

    Private Function HasSavedKey() As Boolean
        ' True only when editing a Gmail account that has a saved key and the key box is empty,
        ' which means Check Server should test that saved key.
        Return Kind = Kinds.Gmail AndAlso Existing IsNot Nothing AndAlso txt_Password.Text.Trim = "" AndAlso Existing.SignedIn
    End Function

    ''' <summary>
    ''' Works means the server accepted the key. Refused means it rejected the key outright.
    ''' Unreadable means no stored key could be read. Unknown covers any other failure and temporary
    ''' refusals.
    ''' </summary>
    Friend Enum KeyState
        Works
        Refused
        Unreadable
        Unknown
    End Enum

    ''' <summary>
    ''' Shared and free of controls, so it can run on a pool thread. HasUids serves only as a
    ''' sign-in probe, and its result is ignored. An authentication failure counts as Refused unless
    ''' the server's last error says it is temporary.
    ''' </summary>
    Friend Shared Function SavedKeyTried(Known As MailAccount, Server As String,
                                         Port As Integer, Ssl As Boolean, User As String) As KeyState
        Using Log As New IO.MemoryStream()
            Try
                Dim Key As String = Known.Secret
                If Key = "" Then Return KeyState.Unreadable
                Dim Service As New Pop3Service() With {
                    .Host = Server, .Port = Port, .UseSsl = Ssl,
                    .Username = User, .Password = Key, .Transcript = Log}
                Service.HasUids()
                Return KeyState.Works
            Catch ex As AuthenticationException
                Return If(Passing(Log), KeyState.Unknown, KeyState.Refused)
            Catch ex As Exception
                Return KeyState.Unknown
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Finds the server's last "S: -ERR" line in the transcript and reports whether it carries one
    ''' of the POP3 response codes that mark a refusal as temporary. For example, "S: -ERR
    ''' [SYS/TEMP] try later" gives True. Any error while reading gives False.
    ''' </summary>
    Private Shared Function Passing(Log As IO.MemoryStream) As Boolean
        Try
            Dim Reply As String = ""
            For Each Line As String In Encoding.UTF8.GetString(Log.ToArray).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim What As String = Line.TrimEnd(ControlChars.Cr)
                If What.StartsWith("S: -ERR", StringComparison.Ordinal) Then Reply = What
            Next
            For Each Marker As String In New String() {"[SYS/TEMP]", "[LOGIN-DELAY]", "[IN-USE]"}
                If Reply.IndexOf(Marker, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Sub Announce(What As String, Ink As Color)
        lbl_Result.ForeColor = Ink
        lbl_Result.Text = What
    End Sub

    ''' <summary>
    ''' Used only in edit mode. It copies every field onto Existing, saves the account, and only
    ''' then stores the secret. An empty secret keeps the saved one. On any failure it sets Trouble
    ''' and returns False.
    ''' </summary>
    Friend Function Applied(Secret As String) As Boolean
        Try
            If Existing Is Nothing Then Return False
            Existing.DisplayName = txt_Name.Text.Trim
            Existing.Address = txt_Address.Text.Trim
            Existing.Host = txt_Host.Text.Trim
            ' A blank, non-numeric, zero or negative port falls back to 995 (POP) or, below, to
            ' 587 (SMTP).
            Existing.Port = Numbered(txt_Port.Text, 995)
            Existing.Ssl = chk_Ssl.Checked
            Existing.Username = SignedInAs(Existing.Address)
            Existing.SmtpHost = txt_Smtp.Text.Trim
            Existing.SmtpPort = Numbered(txt_SmtpPort.Text, 587)
            Existing.LeaveOnServer = opt_Copy.Checked
            Existing.SpamSelf = chk_SelfSpam.Checked
            Existing.SpamBitcoin = chk_Bitcoin.Checked
            Existing.SpamAge = chk_Age.Checked
            Existing.SpamFeeds = chk_Feeds.Checked
            Existing.NewsletterReplace = chk_Replace.Checked
            Existing.NewsletterKeep = CInt(nud_NewsKeep.Value)
            Existing.SpamKeepHours = CInt(nud_Keep.Value)
            Existing.SpamStrangers = CInt(nud_Crowd.Value)
            Existing.SpamKnownPercent = CInt(nud_Known.Value)
            ' The machine name is written only when none is recorded yet.
            If Existing.Machine = "" Then Existing.Machine = Environment.MachineName
            If Not Existing.Save Then Trouble = "The marker file could not be written." : Return False
            If Secret <> "" Then Existing.Remember(Secret)
            Return True
        Catch ex As Exception
            Trouble = ex.Message
            Return False
        End Try
    End Function

    Private Function NeedsKey() As Boolean
        ' For a new account this is True whenever the box is empty. For an edited one, a saved
        ' sign-in counts as having a key.
        Return txt_Password.Text.Trim = "" AndAlso (Existing Is Nothing OrElse Not Existing.SignedIn)
    End Function

    ''' <summary>
    ''' The typed user name wins, and a blank user name falls back to the address.
    ''' </summary>
    Private Function SignedInAs(Address As String) As String
        Dim Given As String = txt_User.Text.Trim
        Return If(Given <> "", Given, Address)
    End Function

    ''' <summary>
    ''' Shared so that it can run on a pool thread. It returns "" when the sign-in works, and
    ''' otherwise a message built by Explained from the session transcript.
    ''' </summary>
    Friend Shared Function Tried(Server As String, Port As Integer, Ssl As Boolean, User As String, Secret As String) As String
        Using Log As New IO.MemoryStream()
            Try
                Dim Service As New Pop3Service() With {
                    .Host = Server, .Port = Port, .UseSsl = Ssl,
                    .Username = User, .Password = Secret, .Transcript = Log}
                Service.HasUids()
                Return ""
            Catch ex As Exception
                Return Explained(ex, Log, Server, Port, Ssl, User, Secret)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The report masks every occurrence of the secret in the transcript, keeps the text after the
    ''' last "S: " line as the server's last words, and overwrites the report file under local
    ''' application data on each failure. If any of this fails, only the exception's own message is
    ''' returned.
    ''' </summary>
    Private Shared Function Explained(Why As Exception, Log As IO.MemoryStream,
                                      Server As String, Port As Integer, Ssl As Boolean,
                                      User As String, Secret As String) As String
        Dim What As String = Why.Message
        Try
            Dim Said As String = Encoding.UTF8.GetString(Log.ToArray)
            If Secret <> "" Then Said = Said.Replace(Secret, "<password>")
            Dim Answered As String = ""
            For Each Line As String In Said.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Spoke As String = Line.TrimEnd(ControlChars.Cr)
                If Spoke.StartsWith("S: ", StringComparison.Ordinal) Then Answered = Spoke.Substring(3)
            Next
            Dim Directory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Set Up Email")
            IO.Directory.CreateDirectory(Directory)
            Dim Report As String = IO.Path.Combine(Directory, "last-signin.log")
            IO.File.WriteAllText(Report,
                "Sign-in attempt at " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & ControlChars.CrLf &
                "Server  " & Server & ":" & Port.ToString & If(Ssl, "  (encrypted)", "  (NOT encrypted)") & ControlChars.CrLf &
                "User    " & User & ControlChars.CrLf &
                "Result  " & Why.GetType.Name & ": " & Why.Message & ControlChars.CrLf & ControlChars.CrLf &
                "What was said (the password is left out):" & ControlChars.CrLf & Said)
            If Answered <> "" Then What &= vbCrLf & vbCrLf & "The server's last words: " & Answered
            What &= vbCrLf & vbCrLf & "Everything it said, without the password, is in:" & vbCrLf & Report
        Catch
        End Try
        Return What
    End Function

    ''' <summary>
    ''' Housing.Free picks a folder under House for the typed name. The secret is stored only after
    ''' Mailbox.Make has succeeded. It returns the folder, or "" with Trouble set.
    ''' </summary>
    Friend Function Build(House As String, Address As String, Secret As String) As String
        Dim Folder As String = Housing.Free(House, txt_Called.Text)
        Try
            Dim Mine As New MailAccount(Folder) With {
                .Transport = "POP",
                .Address = Address,
                .DisplayName = txt_Name.Text.Trim,
                .Host = txt_Host.Text.Trim,
                .Port = Numbered(txt_Port.Text, 995),
                .Ssl = chk_Ssl.Checked,
                .Username = SignedInAs(Address),
                .SmtpHost = txt_Smtp.Text.Trim,
                .SmtpPort = Numbered(txt_SmtpPort.Text, 587),
                .LeaveOnServer = opt_Copy.Checked,
                .SpamSelf = chk_SelfSpam.Checked,
                .SpamBitcoin = chk_Bitcoin.Checked,
                .SpamAge = chk_Age.Checked,
                .SpamFeeds = chk_Feeds.Checked,
                .NewsletterReplace = chk_Replace.Checked,
                .NewsletterKeep = CInt(nud_NewsKeep.Value),
                .SpamKeepHours = CInt(nud_Keep.Value),
                .SpamStrangers = CInt(nud_Crowd.Value),
                .SpamKnownPercent = CInt(nud_Known.Value)}
            Using Box As Mailbox = Mailbox.Make(Folder, Mine)
                If Box Is Nothing Then Trouble = "It could not be made in " & Folder & "." : Return ""
            End Using
            If Secret <> "" Then Mine.Remember(Secret)
            Return Folder
        Catch ex As Exception
            Trouble = ex.Message
            Return ""
        End Try
    End Function

    Private Sub Made(House As String, Address As String, Secret As String)
        Dim Folder As String = Build(House, Address, Secret)
        If Folder = "" Then
            Complain("The mailbox could not be made." & If(Trouble <> "", vbCrLf & vbCrLf & Trouble, ""))
            Exit Sub
        End If
        ' Settled mentions the link only when Housing.Point returns a non-empty value.
        Settled(Folder, Housing.Point(IO.Path.GetFileName(Folder), Folder))
    End Sub

    ''' <summary>
    ''' Rejected decides both the wording and the icon. The dialog closes once the message is
    ''' dismissed.
    ''' </summary>
    Private Sub Settled(Folder As String, Link As String)
        Dim Name As String = IO.Path.GetFileName(Folder)
        Dim Words As String
        If Rejected Then
            Words = "The mailbox " & Name & " is made, but it has no password yet." & ControlChars.CrLf & ControlChars.CrLf &
            "The server did not accept the one you typed, so nothing has been saved and no mail will be collected until it has one."
        Else
            Words = "The mailbox " & Name & " is made and you are signed in."
        End If
        Words &= vbCrLf & vbCrLf & "Where to find it" & vbCrLf
        If Link <> "" Then Words &= "  In Desktop Minder: the " & IO.Path.GetFileNameWithoutExtension(Link) & " icon in Apps on your Home desktop, next to Set Up Email." & vbCrLf
        Words &= "  On disk: " & Folder & vbCrLf & vbCrLf
        If Rejected Then
            Words &= "To give it a password: in Desktop Minder open the Mail folder, right-click " & Name & " and choose Sign In."
        Else
            Words &= "Open it and press Check Mail."
        End If
        MessageBox.Show(Me, Words,
            "Set Up Email", MessageBoxButtons.OK, If(Rejected, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        Close()
    End Sub

    Private Sub Complain(What As String)
        MessageBox.Show(Me, What, "Set Up Email", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Returns Ok unchanged. When Ok is False it first explains the problem and focuses the named
    ''' control, if there is one.
    ''' </summary>
    Private Function Wanted(Ok As Boolean, Said As String, Which As Control) As Boolean
        If Ok Then Return True
        MessageBox.Show(Me, Said, "Set Up Email", MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Which IsNot Nothing Then Which.Focus()
        Return False
    End Function

    ''' <summary>
    ''' Only disables the buttons and shows the wait cursor. Callers set Busy themselves, because
    ''' Busy is what stops Escape and remote presses.
    ''' </summary>
    Private Sub Working(Yes As Boolean)
        cmd_OK.Enabled = Not Yes
        cmd_Check.Enabled = Not Yes
        cmd_Cancel.Enabled = Not Yes
        Cursor = If(Yes, Cursors.WaitCursor, Cursors.Default)
    End Sub

    ''' <summary>
    ''' For example, " 110 " gives 110, while "0", "-5", "abc" or Nothing give Fallback.
    ''' </summary>
    Private Shared Function Numbered(Said As String, Fallback As Integer) As Integer
        Dim Number As Integer
        If Integer.TryParse(If(Said, "").Trim, Number) AndAlso Number > 0 Then Return Number
        Return Fallback
    End Function

    Private Async Sub cmd_Check_Click(sender As Object, e As EventArgs) Handles cmd_Check.Click
        Await Checking()
    End Sub

    ''' <summary>
    ''' A Gmail account without any key first goes to the helper, and if no key is made it stops
    ''' there. Otherwise the host is probed on a pool thread. An unreached host or failed probe is
    ''' reported, a good answer leads to the saved-key test when one exists, and a certificate-name
    ''' problem may offer the name the certificate expects.
    ''' </summary>
    Friend Async Function Checking() As Task
        Dim Host As String = txt_Host.Text.Trim
        Dim Port As Integer = Numbered(txt_Port.Text, 995)
        Dim Ssl As Boolean = chk_Ssl.Checked
        Dim User As String = SignedInAs(txt_Address.Text.Trim)
        ' Read before the helper can fill the key box, because a filled box would make HasSavedKey
        ' False.
        Dim KeySaved As Boolean = HasSavedKey()

        If Host = "" Then Announce("Name the server first.", Drawing.Color.Firebrick) : Exit Function
        If Kind = Kinds.Gmail AndAlso NeedsKey() Then
            cmd_Check.Enabled = False
            Try
                If Not GmailHelped(True) Then Announce("No App Key was made, so Gmail cannot be collected from yet. Press Check Server to try again.", Drawing.Color.Firebrick) : Exit Function
            Finally
                cmd_Check.Enabled = True
            End Try
        End If

        cmd_Check.Enabled = False
        Announce("Knocking on " & Host & "...", Drawing.Color.DimGray)
        Dim Answer As ProbeResult = Await Task.Run(Function() MailProbe.Knock(Host, Port, Ssl))
        cmd_Check.Enabled = True

        If Answer Is Nothing Then Announce("No answer.", Drawing.Color.Firebrick) : Exit Function
        If Not Answer.Reached Then Announce(Answer.Trouble, Drawing.Color.Firebrick) : Exit Function

        If Answer.Ok Then
            If KeySaved Then
                Await SavedKeyChecked(Host, Port, Ssl, User)
            Else
                Dim Said As String = "The server answered" & If(Answer.Greeting = "", ".", ": " & Answer.Greeting)
                ' A default Expires value is treated as unknown, so no date is shown.
                If Ssl AndAlso Answer.Expires <> Nothing Then
                    Said &= "  Its certificate is good until " & Answer.Expires.ToString("d MMMM yyyy") & "."
                End If
                Announce(Said, Drawing.Color.DarkGreen)
            End If
            Exit Function
        End If

        Announce(Answer.Trouble, Drawing.Color.Firebrick)
        If Answer.Instead <> "" AndAlso Not Answer.Instead.Equals(Host, StringComparison.OrdinalIgnoreCase) AndAlso
           MessageBox.Show(Me, Answer.Trouble & ControlChars.CrLf & ControlChars.CrLf & "Use " & Answer.Instead & " instead? It is the same machine, named the way its certificate expects, which is what encryption needs.",
           "Check Server", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' Suggestions are turned off so the accepted name is not replaced from the address
            ' later.
            Suggesting = False
            txt_Host.Text = Answer.Instead
            ' The SMTP box changes only when it still held the old host name.
            If txt_Smtp.Text.Equals(Host, StringComparison.OrdinalIgnoreCase) Then txt_Smtp.Text = Answer.Instead
            Announce("Changed to " & Answer.Instead & ". Check it again.", Drawing.Color.DimGray)
        End If
    End Function

    Private Async Function SavedKeyChecked(Server As String, Port As Integer, Ssl As Boolean, User As String) As Task
        ' A local copy that the pool-thread lambda captures.
        Dim Existing As MailAccount = Me.Existing
        Busy = True
        Working(True)
        Announce("The server answered. Testing the saved App Key...", Drawing.Color.DimGray)
        Dim State As KeyState = Await Task.Run(Function() SavedKeyTried(Existing, Server, Port, Ssl, User))
        Working(False)
        Busy = False
        ' Works and Unknown end the check. Unreadable and Refused (the Case Else) fall through to
        ' make a new key.
        Select Case State
            Case KeyState.Works
                Announce("The server answered, and the saved App Key still works.", Drawing.Color.DarkGreen)
                Exit Function
            Case KeyState.Unknown
                Announce("The server answered, but the saved App Key could not be tested just now. Press Check Server to try again.", Drawing.Color.Firebrick)
                Exit Function
            Case KeyState.Unreadable
                Announce("The saved App Key cannot be read on this computer. Opening Google for a new one...", Drawing.Color.Firebrick)
            Case Else
                Announce("Google no longer accepts the saved App Key: changing your Google password cancels it. Opening Google for a new one...", Drawing.Color.Firebrick)
        End Select
        cmd_Check.Enabled = False
        Dim Remade As Boolean
        Try
            Remade = GmailHelped(True)
        Finally
            cmd_Check.Enabled = True
        End Try
        If Remade Then
            Announce("The new App Key is made and in the box. Press Save to keep it.", Drawing.Color.DarkGreen)
        Else
            Announce("No new App Key was made, so the saved one still does not work. Press Check Server to try again.", Drawing.Color.Firebrick)
        End If
    End Function

    ''' <summary>
    ''' Validates the form, then creates or checks a Gmail key when one is needed. A sign-in is
    ''' tested whenever the mailbox is new or a secret was typed, so an edit with an empty password
    ''' keeps the saved one untested. Then it applies the edit or makes the mailbox.
    ''' </summary>
    Private Async Sub cmd_OK_Click(sender As Object, e As EventArgs) Handles cmd_OK.Click
        If Busy Then Exit Sub
        Dim Address As String = txt_Address.Text.Trim
        Dim Server As String = txt_Host.Text.Trim
        Dim Secret As String = txt_Password.Text
        If Not Wanted(Address <> "", "A mailbox needs an email address.", txt_Address) Then Exit Sub
        ' Only needs an "@" that is not first, so "a@" passes here.
        If Not Wanted(Address.LastIndexOf("@"c) > 0, "That does not look like an email address.", txt_Address) Then Exit Sub
        If Not Wanted(Server <> "", "A mailbox needs to know which server its mail comes from.", txt_Host) Then Exit Sub

        Dim House As String = ""
        If Existing Is Nothing Then
            If Not Wanted(Housing.Legal(txt_Called.Text) <> "", "A mailbox needs a name to be filed under.", txt_Called) Then Exit Sub
            ' The House is needed only for a new mailbox. An edited one keeps its existing Root.
            House = Housing.House
            If Not Wanted(House <> "", "There is nowhere to keep mail: the Social desktop's folder could not be found or made.", Nothing) Then Exit Sub
        End If

        Dim Answer As String = ""
        If Kind = Kinds.Gmail Then
            ' A Gmail edit that switches Copy/Move offers to tell Gmail too, unless the helper
            ' already set Gmail to that same choice in this dialog.
            If NeedsKey() Then
                If Not GmailHelped(True) Then Exit Sub
                ' Reads the key again, because the helper put the new one into the box.
                Secret = txt_Password.Text
            ElseIf Existing IsNot Nothing AndAlso
                   If(HelpedKeeping.HasValue, HelpedKeeping.Value <> GmailKeeps(), Existing.LeaveOnServer <> opt_Copy.Checked) AndAlso
                   MessageBox.Show(Me, "Gmail keeps or deletes its own copy of collected mail, so it has to be told about this change too." & ControlChars.CrLf & ControlChars.CrLf & "Open Google now, to set it?", "Set Up Email",
                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                GmailHelped(False)
            End If
        End If

        If Existing Is Nothing OrElse Secret <> "" Then
            Dim Port As Integer = Numbered(txt_Port.Text, 995)
            Dim Ssl As Boolean = chk_Ssl.Checked
            Dim User As String = SignedInAs(Address)
            Busy = True
            Working(True)
            Announce("Signing in to " & Server & "...", Drawing.Color.DimGray)
            ' The values are copied into locals first, and Tried is Shared, so the pool thread
            ' never touches a control.
            Answer = Await Task.Run(Function() Tried(Server, Port, Ssl, User, Secret))
            Working(False)
            Busy = False
        End If

        If Answer <> "" Then
            Announce("The server did not accept that sign-in.", Drawing.Color.Firebrick)
            If MessageBox.Show(Me, "The server did not accept that sign-in." & vbCrLf & vbCrLf & Answer & vbCrLf & vbCrLf &
                       If(Pop3Transport.Googles(Server), "Gmail takes only the App Key Google makes for it, and only with POP switched on in Gmail's settings. Clear the box and press Check Server to have both done again." & vbCrLf & vbCrLf, "") &
                       "Go back and correct it?" & vbCrLf & vbCrLf &
                       "Yes: go back to the form." & vbCrLf &
                       If(Existing Is Nothing, "No: make the mailbox anyway, without a password. You can sign in to it later from Desktop Minder.",
                          "No: save the other settings and leave the password as it was."),
                       If(Existing Is Nothing, "Set Up Email", "Mailbox Settings"),
                       MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                ' Yes goes back to the form with the password selected. Nothing has been saved at
                ' this point.
                txt_Password.Focus() : txt_Password.SelectAll() : Exit Sub
            End If
            ' No carries on without a password, and Rejected makes Settled say so.
            Secret = ""
            Rejected = True
        End If

        If Existing IsNot Nothing Then
            If Applied(Secret) Then Close() Else Complain("The settings could not be saved." & If(Trouble <> "", vbCrLf & vbCrLf & Trouble, ""))
        Else
            Made(House, Address, Secret)
        End If
    End Sub

End Class
