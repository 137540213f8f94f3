' Hosts a WebView2 page limited by the Allowed predicate, under a toolbar with back, ahead,
' history and view buttons and a topic box. The browser core is created lazily: Wake runs on
' VisibleChanged and HandleCreated and posts Begin once the control is visible and has a handle.
' Begin settles the start address in Wanted, and Startup awaits the shared environment, wires the
' page events and navigates there. Each completed navigation is recorded in the WikiHistory and
' restarts a 1.5 second timer that saves it. Addresses that Allowed rejects are cancelled and
' passed to Handoff.
Imports System.Drawing
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public NotInheritable Class WikiBrowser
    Inherits UserControl
    Implements DesktopMinder.IHelpTopic

    Private Const HistoryGlyph As String = ChrW(&HE70D)
    Private Const ViewGlyph As String = ChrW(&HE8A7)

    Public Event ViewRequested(ByVal Address As String, ByVal Title As String)
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Allowed As Func(Of String, Boolean) = AddressOf WikiRules.IsWikipedia
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Handoff As Action(Of String) = AddressOf OpenOutside

    Private ReadOnly Topics As WikiHistory

    Private ReadOnly Bar As New Panel
    Private ReadOnly cmd_Back As New Button
    Private ReadOnly cmd_Ahead As New Button
    Private ReadOnly cmd_History As New Button
    Private ReadOnly cmd_View As New Button
    Private ReadOnly txt_Topic As New TextBox
    Private ReadOnly Page As WebView2 = FenreVel.ShownWhenReady(New WebView2)
    ''' <summary>
    ''' Debounce timer. Page_Completed restarts it, so the history is saved 1500 ms after the last
    ''' completed navigation rather than after each one.
    ''' </summary>
    Private ReadOnly Saver As New Timer With {.Interval = 1500}
    Private ReadOnly Tips As New ToolTip
    Private ReadOnly Glyph As Font

    ''' <summary>
    ''' Started keeps Begin from setting up the core twice; Startup clears it again on failure so a
    ''' later Wake can retry.
    ''' </summary>
    Private Started As Boolean = False
    ''' <summary>
    ''' Address to open once the core exists. Go stores it here while Page.CoreWebView2 is still
    ''' Nothing.
    ''' </summary>
    Private Wanted As String = ""
    ' Windows Find
    Private ReadOnly Finder As New DesktopMinder.FindMenu(Function() CType(New DesktopMinder.WebFindTarget(Page), DesktopMinder.IFindTarget))

    Public ReadOnly Property HelpTopic As String Implements DesktopMinder.IHelpTopic.HelpTopic
        Get
            Return "Panels/20.Wikipedia"
        End Get
    End Property

    Sub New(ByVal NewHistory As WikiHistory)
        Me.Topics = NewHistory

        Glyph = New Font(DesktopMinder.SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point)
        ' The four buttons share the glyph font and a borderless flat look; CausesValidation is
        ' off so clicking them never triggers validation.
        For Each One As Button In New Button() {cmd_Back, cmd_Ahead, cmd_History, cmd_View}
            One.Width = 30
            One.CausesValidation = False
            One.Font = Glyph
            One.TextAlign = ContentAlignment.MiddleCenter
            One.FlatStyle = FlatStyle.Flat
            One.FlatAppearance.BorderSize = 0
            One.UseVisualStyleBackColor = True
        Next
        cmd_Back.Text = ChrW(&HE72B)
        cmd_Back.Dock = DockStyle.Left
        cmd_Back.Enabled = False
        cmd_Ahead.Text = ChrW(&HE72A)
        cmd_Ahead.Dock = DockStyle.Left
        cmd_Ahead.Enabled = False
        cmd_History.Text = HistoryGlyph
        cmd_History.Dock = DockStyle.Right
        cmd_View.Text = ViewGlyph
        cmd_View.Dock = DockStyle.Right

        Tips.SetToolTip(cmd_Back, "Back")
        Tips.SetToolTip(cmd_Ahead, "Ahead")
        Tips.SetToolTip(cmd_History, "Topics you have visited")
        Tips.SetToolTip(cmd_View, "Open this page as a View")

        txt_Topic.Dock = DockStyle.Fill
        txt_Topic.BorderStyle = BorderStyle.FixedSingle

        Bar.Dock = DockStyle.Top
        Bar.Height = 28
        Bar.BackColor = Color.White
        ' Docked controls are laid out in reverse order of adding, so cmd_Back ends leftmost with
        ' cmd_Ahead beside it, cmd_History ends rightmost with cmd_View to its left, and txt_Topic
        ' fills what remains.
        Bar.Controls.Add(txt_Topic)
        Bar.Controls.Add(cmd_View)
        Bar.Controls.Add(cmd_History)
        Bar.Controls.Add(cmd_Ahead)
        Bar.Controls.Add(cmd_Back)

        Page.Dock = DockStyle.Fill
        Controls.Add(Page)
        ' Bar is added last, so it docks to the top first and Page fills the space below it.
        Controls.Add(Bar)

        AddHandler cmd_Back.Click, Sub(s, e) GoBack()
        AddHandler cmd_Ahead.Click, Sub(s, e) GoAhead()
        AddHandler cmd_View.Click, Sub(s, e) AsView()
        AddHandler cmd_History.Click, AddressOf ShowRecent
        AddHandler txt_Topic.KeyDown, AddressOf Topic_KeyDown
        AddHandler Saver.Tick, AddressOf Saver_Tick

        ' Both events call Wake because either visibility or the handle may arrive second; Wake
        ' acts only when both hold.
        AddHandler VisibleChanged, Sub(s, e) Wake()
        AddHandler HandleCreated, Sub(s, e) Wake()

        Finder.Allow(True, False, "", "This page can only be read.")
        ' The find menu is active only while this control is visible.
        AddHandler VisibleChanged, Sub(s, e)
                                       If Me.Visible Then
                                           Finder.Awake()
                                       Else
                                           Finder.Quiet()
                                       End If
                                   End Sub
    End Sub

    ''' <summary>
    ''' Forwards the page's current audio state to Announce; any exception is swallowed, leaving the
    ''' sound state as it was.
    ''' </summary>
    Private Sub Page_Sounding(ByVal sender As Object, ByVal e As Object)
        Try
            Announce(Page.CoreWebView2.IsDocumentPlayingAudio)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When audio starts, the jukebox is paused if one exists, and this control registers with
    ''' Sound, handing it PausePlayback as a callback; when audio stops, it deregisters.
    ''' </summary>
    Sub Announce(ByVal Playing As Boolean)
        If Playing Then
            Try
                DesktopMinder.Jukebox.Existing?.Pause()
            Catch ex As Exception
            End Try
            DesktopMinder.Sound.Began(Me, AddressOf PausePlayback)
        Else
            DesktopMinder.Sound.Gone(Me)
        End If
    End Sub

    Sub PausePlayback()
        Try
            If Page.CoreWebView2 Is Nothing Then Exit Sub
            ' Pauses every video and audio element; each pause is wrapped so one failing element
            ' does not stop the rest.
            Page.CoreWebView2.ExecuteScriptAsync("document.querySelectorAll('video,audio').forEach(function (m) { try { m.pause(); } " +
                                                 "catch (e) {} });")
        Catch ex As Exception
        End Try
    End Sub


    Private Sub Wake()
        If Not Started AndAlso Me.Visible AndAlso Me.IsHandleCreated Then
            Try
                ' Posts Begin to run after the current event handler returns instead of setting up
                ' the core inside it.
                BeginInvoke(Sub() Begin())
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Start address precedence: explicit StartAt, then an address already in Wanted, then the last
    ''' visited topic, then WikiRules.Home. For example, Go("x") before startup sets Wanted to "x",
    ''' and the later Begin() keeps "x".
    ''' </summary>
    Sub Begin(Optional ByVal StartAt As String = "")
        If Started Then Exit Sub
        Started = True
        If StartAt <> "" Then
            Wanted = StartAt
        ElseIf Wanted = "" Then
            Wanted = If(Topics.Last <> "", Topics.Last, WikiRules.Home)
        End If
        Startup()
    End Sub

    ReadOnly Property Showing As String
        Get
            Try
                ' Returns "" when there is no core or source, for about: pages, or on any
                ' exception; AsView treats "" as nothing to open.
                If Page.CoreWebView2 Is Nothing OrElse Page.Source Is Nothing Then Return ""
                Dim Value As String = Page.Source.AbsoluteUri
                Return If(Value.StartsWith("about:", StringComparison.OrdinalIgnoreCase), "", Value)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ReadOnly Property Muted As Boolean
        Get
            Try
                Return Page.CoreWebView2 IsNot Nothing AndAlso Page.CoreWebView2.IsMuted
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ReadOnly Property CanGoBack As Boolean
        Get
            Try
                Return Page.CoreWebView2 IsNot Nothing AndAlso Page.CoreWebView2.CanGoBack
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ReadOnly Property CanGoAhead As Boolean
        Get
            Try
                Return Page.CoreWebView2 IsNot Nothing AndAlso Page.CoreWebView2.CanGoForward
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Sub GoBack()
        If CanGoBack Then Page.CoreWebView2.GoBack()
    End Sub
    Sub GoAhead()
        If CanGoAhead Then Page.CoreWebView2.GoForward()
    End Sub

    Function Go(ByVal Address As String) As Boolean
        ' Returns False only when Allowed rejects the address. Otherwise it navigates now, or
        ' queues the address in Wanted for Startup.
        If Not Allowed(Address) Then Return False
        If Page.CoreWebView2 Is Nothing Then
            Wanted = Address
        Else
            Page.CoreWebView2.Navigate(Address)
        End If
        Return True
    End Function
    Function Ask(ByVal Typed As String) As Boolean
        ' Typed text becomes an address through WikiRules.AddressFor and then passes the same
        ' Allowed check as Go.
        Return Go(WikiRules.AddressFor(Typed))
    End Function
    Function Recent() As IList(Of WikiTopic)
        ' Takes at most 40 topics, in the order WikiHistory keeps them.
        Return Topics.Topics.Take(40).ToList
    End Function


    Sub AsView()
        Dim Address As String = Showing
        If Address = "" Then Exit Sub
        Dim Title As String = ""
        Try
            ' Reading DocumentTitle can throw, for example with no core; the fallback derives the
            ' title from the address alone.
            Title = WikiRules.TitleOf(Address, Page.CoreWebView2.DocumentTitle)
        Catch ex As Exception
            Title = WikiRules.TitleOf(Address, "")
        End Try
        RaiseEvent ViewRequested(Address, Title)
    End Sub

    Sub Flush()
        ' Stopping the timer first means a pending tick cannot save a second time.
        Saver.Stop()
        Topics.Save()
    End Sub

    Private Shared Function IsFindKey(ByVal Pressed As Keys) As Boolean
        ' Compares the full KeyData, so only Ctrl+F, F3 and Shift+F3 match, and any extra modifier
        ' does not.
        Return Pressed = (Keys.Control Or Keys.F) OrElse Pressed = Keys.F3 OrElse Pressed = (Keys.Shift Or Keys.F3)
    End Function

    ''' <summary>
    ''' Marks a find key as handled and posts it to Finder, so the search runs after the key event
    ''' completes; True tells the caller to stop.
    ''' </summary>
    Private Function FindHeard(ByVal e As KeyEventArgs) As Boolean
        If Not IsFindKey(e.KeyData) Then Return False
        e.Handled = True
        e.SuppressKeyPress = True
        Dim Pressed As Keys = e.KeyData
        Try
            Page.BeginInvoke(Sub() Finder.Handle(Pressed))
        Catch ex As Exception
        End Try
        Return True
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Catches find keys while focus is elsewhere in the control, such as the topic box, but
        ' only once the core exists.
        If IsFindKey(keyData) AndAlso Page.CoreWebView2 IsNot Nothing Then
            Finder.Handle(keyData)
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Find keys are handled first. Other F1 to F12 keys are posted to the owning Frame's Pressed,
    ''' and keys outside that range are left to the page.
    ''' </summary>
    Private Sub Page_FunctionKey(ByVal sender As Object, ByVal e As KeyEventArgs)
        If FindHeard(e) Then Exit Sub
        If e.KeyCode < Keys.F1 OrElse e.KeyCode > Keys.F12 Then Exit Sub
        e.Handled = True
        e.SuppressKeyPress = True
        Try
            Dim Form As DesktopMinder.Frame = TryCast(Page.FindForm, DesktopMinder.Frame)
            Dim Pressed As Keys = e.KeyData
            If Form IsNot Nothing Then Page.BeginInvoke(Sub() Form.Pressed(Pressed))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Page_Starting(ByVal sender As Object, ByVal e As CoreWebView2NavigationStartingEventArgs)
        ' about: navigations bypass the Allowed check.
        If e.Uri.StartsWith("about:", StringComparison.OrdinalIgnoreCase) Then Exit Sub
        If Not Allowed(e.Uri) Then
            e.Cancel = True
            Handoff.Invoke(e.Uri)
        End If
    End Sub

    Private Sub Page_NewWindow(ByVal sender As Object, ByVal e As CoreWebView2NewWindowRequestedEventArgs)
        ' Handled stops WebView2 from opening its own window. Allowed addresses load in this page
        ' instead; the rest go to Handoff.
        e.Handled = True
        If Allowed(e.Uri) Then
            Page.CoreWebView2.Navigate(e.Uri)
        Else
            Handoff.Invoke(e.Uri)
        End If
    End Sub
    Private Sub Page_Completed(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs)
        Try
            ' The back and ahead buttons are refreshed even when navigation failed, before the
            ' success check.
            cmd_Back.Enabled = CanGoBack
            cmd_Ahead.Enabled = CanGoAhead
            If Not e.IsSuccess Then Exit Sub
            If Page.Source Is Nothing Then Exit Sub
            Dim Now As String = Page.Source.AbsoluteUri
            Topics.Visit(Now, Page.CoreWebView2.DocumentTitle)
            txt_Topic.Text = WikiRules.TitleOf(Now, Page.CoreWebView2.DocumentTitle)
            ' Stop then Start restarts the interval: completions at 0 ms and 1000 ms give one save
            ' at 2500 ms.
            Saver.Stop()
            Saver.Start()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Saver_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Saver.Stop()
        Topics.Save()
    End Sub
    Private Sub Topic_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Only Enter submits; suppressing the key press keeps it from reaching the text box.
        If e.KeyCode <> Keys.Enter Then Exit Sub
        e.Handled = True
        e.SuppressKeyPress = True
        Ask(txt_Topic.Text)
    End Sub

    Private Sub ShowRecent(ByVal sender As Object, ByVal e As EventArgs)
        Dim Menu As New ContextMenuStrip
        ' The menu is rebuilt on each click; Choice is copied per item so each entry opens its own
        ' address.
        For Each One In Recent()
            Dim Choice As String = One.Address
            Dim Pick As New ToolStripMenuItem(One.Title)
            AddHandler Pick.Click, Sub(s, args) Go(Choice)
            Menu.Items.Add(Pick)
        Next
        ' An empty history shows one disabled placeholder item.
        If Menu.Items.Count = 0 Then Menu.Items.Add(New ToolStripMenuItem("No topics yet") With {.Enabled = False})

        ' Emptying and disposing are posted, so the menu is not disposed while it is still raising
        ' its Closed event.
        AddHandler Menu.Closed, Sub(s, args) BeginInvoke(Sub()
                                                             DesktopMinder.ItemMenu.Emptied(Menu.Items)
                                                             Menu.Dispose()
                                                         End Sub)
        Menu.Show(cmd_History, New Point(0, cmd_History.Height))
    End Sub

    Private Shared Sub OpenOutside(ByVal Address As String)
        Try
            Dim Where As Uri = Nothing
            ' Anything that is not an absolute http or https address is dropped silently, as is
            ' any failure to start the shell.
            If Not Uri.TryCreate(Address, UriKind.Absolute, Where) Then Exit Sub
            If Where.Scheme <> Uri.UriSchemeHttp AndAlso Where.Scheme <> Uri.UriSchemeHttps Then Exit Sub
            Process.Start(New ProcessStartInfo(Where.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deregisters from Sound, disposes Finder, stops the timer and saves the history before base
    ''' disposal. Glyph is disposed after MyBase.Dispose because the buttons use that font until
    ''' they are disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DesktopMinder.Sound.Gone(Me)
            Finder.Dispose()
            Try
                Saver.Stop()
                Saver.Dispose()
                Topics.Save()
                Tips.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
        If disposing Then Glyph?.Dispose()
    End Sub

    Private Async Sub Startup()
        Try
            Dim Engine As CoreWebView2Environment = Await DesktopMinder.Document_Formatted.SharedEnvironment()
            Await Page.EnsureCoreWebView2Async(Engine)

            Dim Settings As CoreWebView2Settings = Page.CoreWebView2.Settings
            ' Turns off the browser's own shortcut keys, so the find and function keys handled
            ' here are not also acted on by the browser.
            Settings.AreBrowserAcceleratorKeysEnabled = False
            Settings.IsStatusBarEnabled = False
            Settings.IsSwipeNavigationEnabled = False

            AddHandler Page.NavigationStarting, AddressOf Page_Starting
            ' Marking F1 to F12 and the find keys as input keys makes KeyDown fire for them, so
            ' Page_FunctionKey sees them.
            AddHandler Page.PreviewKeyDown, Sub(s, e)
                                                If (e.KeyCode >= Keys.F1 AndAlso e.KeyCode <= Keys.F12) OrElse IsFindKey(e.KeyData) Then
                                                    e.IsInputKey = True
                                                End If
                                            End Sub
            AddHandler Page.KeyDown, AddressOf Page_FunctionKey
            AddHandler Page.NavigationCompleted, AddressOf Page_Completed
            AddHandler Page.CoreWebView2.NewWindowRequested, AddressOf Page_NewWindow
            AddHandler Page.CoreWebView2.IsDocumentPlayingAudioChanged, AddressOf Page_Sounding

            ' The handlers are attached before the first Navigate, so the first page is checked by
            ' Page_Starting and recorded by Page_Completed.
            Page.CoreWebView2.Navigate(Wanted)
        Catch ex As Exception
            ' Resetting Started lets the next Wake retry the whole startup.
            Started = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when there is no core; otherwise returns the script result as ExecuteScriptAsync
    ''' reports it, a JSON-encoded string.
    ''' </summary>
    Async Function RunScript(ByVal Js As String) As Task(Of String)
        If Page.CoreWebView2 Is Nothing Then Return ""
        Return Await Page.CoreWebView2.ExecuteScriptAsync(Js)
    End Function

End Class
