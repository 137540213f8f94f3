Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports FenreVel
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' <see cref="Tab.ModeSearch"/>: a search engine and words to look for
''' above the page that engine finds.
''' </summary>
''' <remarks>
''' <para>
''' Below a bar that sets it up: a combo box of the engines in
''' <see cref="SearchEngines"/>, a box to type in, and Back and Ahead
''' buttons for the page. The engine's address has the words typed
''' in the bar spliced into it.
''' </para>
''' <para>
''' The page is a <see cref="WebView2"/>; <see cref="SearchPane.PhoneAgent"/>
''' sets it to tell sites, for every engine alike, to serve their phone
''' page, which fits well in this narrow panel. Navigation keeps to the
''' page: a link to any other address opens in the View
''' (<see cref="SearchRules.Decide"/>).
''' </para>
''' </remarks>
Partial Public NotInheritable Class SearchPane
    Inherits UserControl
    Implements IHelpTopic

    Public Const Caption As String = "Search"

    ''' <summary>The narrowest the panel may be, in pixels at 96 dpi.</summary>
    Public Const MinimumWidth As Integer = 360

    ''' <summary>Opens an address in the View; whether it was opened.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Opener As Func(Of String, Boolean)

    ''' <summary>Tells the user something.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Telling As Action(Of String) = AddressOf MailChecks.TellFromAnywhere

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HelpTopic As String Implements IHelpTopic.HelpTopic
        Get
            Return "Panels/30.Search"
        End Get
    End Property

    Private Const NotAWebPage As String = "This link does not go to a web page, so it has not been opened."
    Private Const NotOpened As String = "The page could not be opened in the View."

    ''' <summary>For knowing what window a shortcut file opens in.</summary>
    Private ReadOnly Front As Func(Of Desktop_General)

    ''' <summary>
    ''' Set by Begin; cleared when Startup fails, so that Wake can try again.
    ''' </summary>
    Private Started As Boolean = False
    ''' <summary>Whether <see cref="Engines"/> matches
    ''' <see cref="SearchEngines"/> yet.</summary>
    Private Filled As Boolean = False

    ''' <summary>While <see cref="Refill"/> is making the list, so that no
    ''' change of the selection goes saving the engine.</summary>
    Private Filling As Boolean = False
    ''' <summary>
    ''' Kept in the same order as the combo box's items, so indexes of one match the other.
    ''' </summary>
    Private Engines As New List(Of SearchEngine)
    ''' <summary>The engine in use; Nothing when there are no engines.</summary>
    Private InUse_ As SearchEngine = Nothing

    ''' <summary>The address the page is to show, kept until the page is
    ''' ready for it.</summary>
    Private Wanted As String = ""
    ''' <summary>The address the panel went to itself, so that
    ''' <see cref="Page_Starting"/> can tell the panel going from a going done
    ''' by a link.</summary>
    Private Intended As String = ""
    ''' <summary>The <see cref="SearchEngine.Name"/> and
    ''' <see cref="SearchEngine.Template"/> of the engine the page was last
    ''' set to.</summary>
    Private ShownKey As String = ""

    ''' <summary>While the panel is going back or ahead itself, so that
    ''' <see cref="Page_Starting"/> does not turn back the page gone to
    ''' that way.</summary>
    Private Passing As Boolean = False

    ''' <summary>Finds words in <see cref="Page"/> for Control+F, F3
    ''' and Shift+F3.</summary>
    Private ReadOnly Finder As New FindMenu(Function() New WebFindTarget(Page))

    ''' <param name="DesktopInFront">What window a shortcut file opens in,
    ''' so that it can be opened in the View.</param>
    Public Sub New(DesktopInFront As Func(Of Desktop_General))

        Front = DesktopInFront
        ' The default opener; it can be replaced after construction.
        Opener = AddressOf OpenInView

        ' the buttons show glyphs of an icon font.
        Dim Glyphs As New Font(SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point)
        For Each Arrow In {cmd_Back, cmd_Ahead}
            Arrow.CausesValidation = False
            Arrow.Font = Glyphs
            Arrow.TextAlign = ContentAlignment.MiddleCenter
            Arrow.FlatStyle = FlatStyle.Flat
            Arrow.FlatAppearance.BorderSize = 0
            Arrow.UseVisualStyleBackColor = True
            Arrow.Enabled = False
        Next
        cmd_Back.Text = ChrW(&HE72B)
        cmd_Ahead.Text = ChrW(&HE72A)

        cbo_Engine.DropDownStyle = ComboBoxStyle.DropDownList
        cbo_Engine.Enabled = False
        txt_Words.BorderStyle = BorderStyle.FixedSingle
        txt_Words.Enabled = True

        With lbl_None
            .Dock = DockStyle.Fill
            .AutoSize = False
            .TextAlign = ContentAlignment.MiddleCenter
            .Padding = New Padding(16)
            .ForeColor = SystemColors.GrayText
            .BackColor = SystemColors.Window
            .Text = "No search engines. Settings > Search makes one, or puts back" _
                & " the ones Desktop Minder came with."
            .Visible = False
        End With

        With Bar
            .Dock = DockStyle.Top
            .BackColor = SystemColors.Window
            .Height = Math.Max(28, cbo_Engine.Height + 8)
            .Controls.Add(cmd_Back)
            .Controls.Add(cmd_Ahead)
            .Controls.Add(cbo_Engine)
            .Controls.Add(txt_Words)
        End With

        Page.Dock = DockStyle.Fill

        Controls.Add(lbl_None)
        Controls.Add(Page)
        Controls.Add(Bar)

        Tips.SetToolTip(cmd_Back, "Back")
        Tips.SetToolTip(cmd_Ahead, "Ahead")
        Tips.SetToolTip(cbo_Engine,
            "Which search engine to use. Settings > Search makes new ones.")
        Tips.SetToolTip(txt_Words, "Words to search for. Press Enter.")

        AddHandler Bar.SizeChanged, Sub() Arrange()
        AddHandler cmd_Back.Click, Sub() GoBack()
        AddHandler cmd_Ahead.Click, Sub() GoAhead()
        AddHandler txt_Words.KeyDown, AddressOf Words_KeyDown
        AddHandler cbo_Engine.DropDown, AddressOf Engine_DropDown
        AddHandler cbo_Engine.SelectionChangeCommitted, AddressOf Engine_Chosen
        AddHandler VisibleChanged, AddressOf Pane_VisibleChanged
        AddHandler HandleCreated, Sub() Wake()

        Finder.Allow(True, False, "", "This page can only be read.")

        ' the finder listens to the keys only while the panel is visible.
        AddHandler VisibleChanged,
            Sub()
                If Visible Then
                    Finder.Awake()
                Else
                    Finder.Quiet()
                End If
            End Sub

        ' A shared event holds the panel alive until Dispose removes this handler.
        AddHandler SearchEngines.Changed, AddressOf EnginesChanged

        Arrange()
    End Sub

    ''' <summary>
    ''' A new search panel in <paramref name="Panel"/>: a
    ''' <see cref="SearchPane"/> filling it, and its narrowest width.
    ''' </summary>
    Public Shared Function InPanel(Panel As SlidePanel,
                                   DesktopInFront As Func(Of Desktop_General)) As SearchPane
        Dim Showing As New SearchPane(DesktopInFront) With {.Dock = DockStyle.Fill}
        Panel.Controls.Add(Showing)
        ' A dpi below 96 counts as 96. At 144 dpi the narrowest width is 360 * 144 \ 96 = 540.
        Panel.MinWidth = (MinimumWidth * Math.Max(FenreVel.Net48.DeviceDpi(Panel), 96)) \ 96
        ' the tab's tip names the engine in use.
        Panel.TabTipWanted = Function() As String
                                 Dim E = Showing.InUse
                                 If E IsNot Nothing Then Return "Search with " & E.Name
                                 Return "Search: no search engines"
                             End Function
        Return Showing
    End Function

    ''' <summary>The engine in use; Nothing when there are none.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property InUse As SearchEngine
        Get
            EnsureFilled()
            Return InUse_
        End Get
    End Property

    ''' <summary>The names of the engines in the list.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property EngineNames As List(Of String)
        Get
            EnsureFilled()
            Return Engines.Select(Function(E) E.Name).ToList()
        End Get
    End Property

    ''' <summary>The name chosen in the engine list, or "".</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ChosenName As String
        Get
            EnsureFilled()
            If cbo_Engine.SelectedItem IsNot Nothing Then Return cbo_Engine.SelectedItem.ToString
            Return ""
        End Get
    End Property

    ''' <summary>The words typed in the bar.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Words As String
        Get
            Return txt_Words.Text
        End Get
    End Property

    ''' <summary>Whether words can be typed in the bar.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanType As Boolean
        Get
            EnsureFilled()
            Return Not txt_Words.ReadOnly
        End Get
    End Property

    ''' <summary>The tip of the words box.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property WordsTip As String
        Get
            EnsureFilled()
            Return Tips.GetToolTip(txt_Words)
        End Get
    End Property

    ''' <summary>Whether the note that there are no engines shows.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ShowsNoEngines As Boolean
        Get
            EnsureFilled()
            Return lbl_None.Visible
        End Get
    End Property

    ''' <summary>The address the page was last asked to show.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Asked As String
        Get
            Return Wanted
        End Get
    End Property

    ''' <summary>The address the page shows, or "" for none.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Showing As String
        Get
            Try
                ' An about: page counts as no page; any failure reading the source gives "".
                If Page.CoreWebView2 Is Nothing OrElse Page.Source Is Nothing Then Return ""
                Dim Here As String = Page.Source.AbsoluteUri
                Return If(Here.StartsWith("about:", StringComparison.OrdinalIgnoreCase), "", Here)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>The title of the page, or "".</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PageTitle As String
        Get
            Try
                Return If(Page.CoreWebView2 Is Nothing, "", Page.CoreWebView2.DocumentTitle)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>Whether there is a page to go back to.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoBack As Boolean
        Get
            Try
                Return Page.CoreWebView2 IsNot Nothing AndAlso Page.CoreWebView2.CanGoBack
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>Whether there is a page to go ahead to.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoAhead As Boolean
        Get
            Try
                Return Page.CoreWebView2 IsNot Nothing AndAlso Page.CoreWebView2.CanGoForward
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary><paramref name="Pixels"/> at 96 dpi, for this screen.</summary>
    Private Function Scaled(Pixels As Integer) As Integer
        ' Integer division rounds down: 30 at 120 dpi gives 37.
        Return (Pixels * Math.Max(FenreVel.Net48.DeviceDpi(Me), 96)) \ 96
    End Function

    ''' <summary>Where the buttons and boxes are, at this size.</summary>
    Private Sub Arrange()
        Dim Mid As Integer = Bar.ClientSize.Height
        Dim All As Integer = Bar.ClientSize.Width
        Dim Side As Integer = Scaled(30)
        cmd_Back.SetBounds(0, 0, Side, Mid)
        cmd_Ahead.SetBounds(Side, 0, Side, Mid)
        ' Two buttons and a gap: 64 at 96 dpi.
        Dim AtX As Integer = CInt(Side * 2 + Scaled(4))
        ' the engine list between 60 and 120 pixels wide; the words take
        ' what is left.
        Dim Engine As Integer = Math.Max(Scaled(60), Math.Min(Scaled(120), All - AtX - Scaled(100)))
        cbo_Engine.SetBounds(AtX, Math.Max(0, (Mid - cbo_Engine.Height) \ 2), Engine, cbo_Engine.Height)
        Dim Words As Integer = CInt(AtX + Engine + Scaled(4))
        ' The words box takes the rest less a 4-pixel margin, but is never narrower than 20 at 96
        ' dpi.
        txt_Words.SetBounds(Words, Math.Max(0, (Mid - txt_Words.Height) \ 2), Math.Max(Scaled(20), All - Words - Scaled(4)), txt_Words.Height)
    End Sub

    ''' <summary>Fills in the engine list if that is not yet done.</summary>
    Private Sub EnsureFilled()
        If Not Filled Then Refill()
    End Sub

    ''' <summary>The engine list filled from <see cref="SearchEngines"/>.
    ''' </summary>
    Private Sub Refill()
        ' Set before the work, so a Refill that throws is not tried again by EnsureFilled.
        Filled = True
        Engines = SearchEngines.All()
        InUse_ = SearchEngines.Current()
        Filling = True
        Try
            cbo_Engine.BeginUpdate()
            cbo_Engine.Items.Clear()
            For Each E In Engines : cbo_Engine.Items.Add(E.Name) : Next
            If InUse_ IsNot Nothing Then _
                cbo_Engine.SelectedIndex = Engines.FindIndex(Function(E) E.Name = InUse_.Name)
        Finally
            cbo_Engine.EndUpdate()
            Filling = False
        End Try
        Dress()
    End Sub

    ''' <summary>What the bar shows: the words box open only for an
    ''' engine that can take words in its address.</summary>
    Private Sub Dress()
        Dim Nothing_ As Boolean = (InUse_ Is Nothing)
        Dim Plain As Boolean = Not Nothing_ AndAlso Not InUse_.CanSearch
        cbo_Engine.Enabled = Not Nothing_
        txt_Words.ReadOnly = Nothing_ OrElse Plain
        ' a box that cannot be typed in is greyed and skipped by Tab.
        txt_Words.TabStop = Not txt_Words.ReadOnly
        txt_Words.BackColor = If(txt_Words.ReadOnly, SystemColors.Control, SystemColors.Window)
        txt_Words.ForeColor = If(txt_Words.ReadOnly, SystemColors.GrayText, SystemColors.WindowText)
        Tips.SetToolTip(txt_Words,
                        If(Nothing_, "There are no search engines. Settings > Search makes one.",
                           If(Plain, InUse_.Name & " has no place for the words in its address," _
                                         & " so search in its page below.",
                              "Words to search for. Press Enter.")))
        lbl_None.Visible = Nothing_
        ' The note goes in front of the page, which fills the same space.
        If Nothing_ Then lbl_None.BringToFront()
    End Sub

    ''' <summary>The engines in <see cref="SearchEngines"/> changed: take the
    ''' change in, on the panel's own thread.</summary>
    Private Sub EnginesChanged()
        Try
            If IsDisposed Then Return
            ' Before the handle exists, InvokeRequired is False and Follow runs on the thread that
            ' raised Changed.
            If IsHandleCreated AndAlso InvokeRequired Then
                ' BeginInvoke throws if the handle goes between the check and the call; the catch
                ' below takes that.
                BeginInvoke(New Action(AddressOf Follow))
            Else
                Follow()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Take <see cref="SearchEngines"/> in and the changes with
    ''' it.</summary>
    Private Sub Follow()
        ' Before the first fill there is nothing to bring up to date; EnsureFilled reads the fresh
        ' list then.
        If IsDisposed OrElse Not Filled Then Return
        ' Refill replaces InUse_, so the key must be compared after it.
        Refill()
        ' the page follows a change of the engine in use, its name or its
        ' template.
        If KeyOf(InUse_) <> ShownKey Then Reload()
    End Sub

    ''' <summary>Something telling one engine from another: its name
    ''' and its template.</summary>
    ''' <param name="Engine">The engine, which can be Nothing.</param>
    Private Shared Function KeyOf(Engine As SearchEngine) As String
        If Engine Is Nothing Then Return ""
        ' The key changes when either the name or the template changes; no engine gives "".
        Return Engine.Name & vbTab & Engine.Template
    End Function

    ''' <summary>The page shows the words typed in the bar searched for
    ''' with the engine in use.</summary>
    Private Sub Reload()
        ' The key is recorded before going, so a Follow for the same engine does not reload the
        ' page again.
        ShownKey = KeyOf(InUse_)
        Go(AddressFor(txt_Words.Text))
    End Sub

    ''' <summary>The address that searches for <paramref name="Said"/> with
    ''' the engine in use: its template with the words put in it, the
    ''' template itself when it has no place for them, or "" when there is
    ''' no engine. <seealso cref="SearchRules.QueryAddress"/></summary>
    Private Function AddressFor(Said As String) As String
        If InUse_ Is Nothing Then Return ""
        ' An engine with no place for words shows its trimmed template as it is.
        If Not InUse_.CanSearch Then Return InUse_.Template.Trim
        Return SearchRules.QueryAddress(InUse_.Template, Said)
    End Function

    ''' <summary>An engine chosen in the list becomes the one in use.</summary>
    Private Sub Engine_Chosen(sender As Object, e As EventArgs)
        If Filling OrElse cbo_Engine.SelectedItem Is Nothing Then Return
        ' Nothing loads here; the page follows only when SearchEngines.Changed reaches Follow.
        SearchEngines.CurrentName = cbo_Engine.SelectedItem.ToString
    End Sub

    ''' <summary>The list opening: refilled first if the engines have
    ''' changed.</summary>
    Private Sub Engine_DropDown(sender As Object, e As EventArgs)
        Try
            Dim Fresh = SearchEngines.All()
            ' Only names, in order, are compared here; a template changed under the same name does
            ' not refill on opening the list.
            Dim Same = (Fresh.Count = Engines.Count)
            ' name for name: two lists of the same length may still differ.
            If Same Then
                For I = 0 To Fresh.Count - 1
                    If Fresh(I).Name <> Engines(I).Name Then
                        Same = False
                        Exit For
                    End If
                Next
            End If
            If Not Same Then Follow()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Searches for <paramref name="Said"/> with the engine in
    ''' use: the words put in the bar and the page loaded with them.
    ''' </summary>
    Public Sub SearchFor(Said As String)
        EnsureFilled()
        ' Nothing becomes "".
        txt_Words.Text = If(Said, "")
        ' With no engine, the words stay in the box and Wanted is not changed.
        If InUse_ Is Nothing Then Return
        ShownKey = KeyOf(InUse_)
        Go(AddressFor(txt_Words.Text))
    End Sub

    ''' <summary>Loads <paramref name="Address"/> on the page, and keeps it
    ''' for when there is not yet a page to go to.</summary>
    Private Sub Go(Address As String)
        Wanted = Address
        ' With no address, or before the page is ready, the address waits in Wanted; Startup
        ' visits it once the page exists.
        If Address = "" OrElse Page.CoreWebView2 Is Nothing Then Return
        Visit(Address)
    End Sub

    ''' <summary>Points the page to <paramref name="Address"/> without
    ''' taking the going for a link that was followed.</summary>
    Private Sub Visit(Address As String)
        Try
            ' Set before Navigate, so Page_Starting sees this address as the panel's own.
            Intended = Address
            Page.CoreWebView2.Navigate(Address)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Back: to the page looked at before
    ''' (<see cref="CanGoBack"/>).</summary>
    Public Sub GoBack()
        ' CanGoBack is False too when there is no CoreWebView2 yet, so the call below needs one.
        If Not CanGoBack Then Return
        Passing = True
        Page.CoreWebView2.GoBack()
    End Sub

    ''' <summary>Ahead: to the page again, when gone from by back
    ''' (<see cref="CanGoAhead"/>).</summary>
    Public Sub GoAhead()
        If Not CanGoAhead Then Return
        Passing = True
        Page.CoreWebView2.GoForward()
    End Sub

    ''' <summary>Searches for the words typed in the box when Enter is
    ''' pressed in it (unless the box is read only).
    ''' </summary>
    Private Sub Words_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ' Enter is swallowed even when the box is read only, so the box never takes the key.
        e.Handled = True
        e.SuppressKeyPress = True
        If txt_Words.ReadOnly Then Return
        SearchFor(txt_Words.Text)
    End Sub

    ''' <summary>The page is to go to <paramref name="Target"/>: kept in the
    ''' page, sent to the View, or dropped (see
    ''' <see cref="SearchRules.Decide"/>). Returns the way chosen.</summary>
    Public Function Route(Target As String, IsClick As Boolean,
                          IsMainFrame As Boolean) As SearchWay
        EnsureFilled()
        Dim Way = SearchRules.Decide(If(InUse_ Is Nothing, "", InUse_.Template),
                                     Target, IsClick, IsMainFrame)
        Select Case Way
            Case SearchWay.ToView
                ' A missing Opener counts as not opened. The target is trimmed and unwrapped
                ' before it is handed over.
                If Not (If(Opener Is Nothing, False, Opener(SearchRules.Unwrap((If(Target, "")).Trim)))) Then _
                    Say(NotOpened)
            Case SearchWay.Drop
                ' A javascript: link is dropped without a word; every other drop is told.
                If Not (If(Target, "").TrimStart.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase)) Then _
                    Say(NotAWebPage)
        End Select
        Return Way
    End Function

    Private Sub Say(What As String)
        Try
            Telling?.Invoke(What)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The page is about to go somewhere not asked by the panel itself:
    ''' cancelled unless <see cref="Route"/> keeps it in the page.
    ''' </summary>
    Private Sub Page_Starting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        Try
            ' Set only by GoBack and GoAhead. The first navigation after it passes without Route,
            ' and the flag clears. Page_Moved clears it too, so a back or ahead that starts no
            ' navigation cannot let a later link through.
            If Passing Then Passing = False : Return
            ' A navigation the panel started with Visit passes untouched. The match against e.Uri
            ' is exact and case-sensitive.
            If e.Uri = Intended Then Return
            ' Every navigation seen here is taken as the main frame's.
            If Route(e.Uri, e.IsUserInitiated, True) <> SearchWay.Stay Then e.Cancel = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A link that asks for a window of its own never gets one: when the
    ''' user asked for it, it is routed (see <see cref="Route"/>), and a web
    ''' page that stays in the search opens in this page.
    ''' </summary>
    Private Sub Page_NewWindow(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        Try
            ' Handled is set before anything else, so no new window opens even for a request the
            ' user did not make or when Route throws.
            e.Handled = True
            If Not e.IsUserInitiated Then Return
            ' Only addresses beginning with "http" (which covers https) open here when Route says
            ' Stay; anything else that would stay is dropped.
            If Route(e.Uri, True, True) = SearchWay.Stay AndAlso e.Uri.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then _
                Visit(e.Uri)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Links to anything else but web pages (mail links, file
    ''' links…) are routed by the panel, and are not given over to the
    ''' program registered for them.</summary>
    Private Sub Page_Launching(sender As Object, e As CoreWebView2LaunchingExternalUriSchemeEventArgs)
        Try
            ' Cancelled first, so the registered program is never started, even when Route throws.
            e.Cancel = True
            Route(e.Uri, e.IsUserInitiated, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>The page moved: the Back and Ahead buttons follow
    ''' whether there is somewhere to go.</summary>
    Private Sub Page_Moved(sender As Object, e As EventArgs)
        Try
            Passing = False
            cmd_Back.Enabled = CanGoBack
            cmd_Ahead.Enabled = CanGoAhead
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Control+F, F3 and Shift+F3: the keys of the finder.</summary>
    Private Shared Function IsFindKey(Pressed As Keys) As Boolean
        ' KeyData holds the modifiers too, so only these exact chords match; Control+Shift+F is
        ' not a find key.
        Return Pressed = (Keys.Control Or Keys.F) OrElse
               Pressed = Keys.F3 OrElse
               Pressed = (Keys.Shift Or Keys.F3)
    End Function

    ''' <summary>
    ''' A key pressed in the page handed to the finder when
    ''' <see cref="IsFindKey"/>: whether the key was dealt with.
    ''' </summary>
    Private Function FindHeard(e As KeyEventArgs) As Boolean
        If Not IsFindKey(e.KeyData) Then Return False
        e.Handled = True
        e.SuppressKeyPress = True
        Dim Pressed = e.KeyData
        Try
            ' The finder runs after this key event has returned.
            Page.BeginInvoke(New Action(Sub() Finder.Handle(Pressed)))
        Catch ex As Exception

        End Try
        Return True
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' the finder's keys go to the finder once there is a page to search.
        If IsFindKey(keyData) AndAlso Not (Page.CoreWebView2 Is Nothing) Then
            Finder.Handle(keyData)
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub Page_FunctionKey(sender As Object, e As KeyEventArgs)
        If FindHeard(e) Then
            Return
        End If
        ' F1 to F12 are consecutive Keys values, so one range covers them; other keys stay with
        ' the page.
        If e.KeyCode < Keys.F1 OrElse e.KeyCode > Keys.F12 Then Return
        e.Handled = True
        e.SuppressKeyPress = True
        Try
            ' the F keys go to the window the panel is in.
            Dim Host = TryCast(Page.FindForm, Frame)
            Dim Pressed = e.KeyData
            If Host IsNot Nothing Then _
                Page.BeginInvoke(New Action(Sub() Host.Pressed(Pressed)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A shortcut file to the web page at <paramref name="Address"/>, for
    ''' the View to open; "" if it is not a web address or the file could
    ''' not be made.
    ''' </summary>
    Public Shared Function ShortcutFor(Address As String) As String
        Try
            Dim UriHere As Uri = Nothing
            Dim Goes As Boolean = Uri.TryCreate(If(Address, ""), UriKind.Absolute, UriHere)
            ' Only http and https addresses get a shortcut; anything else, or an address that does
            ' not parse, gives "".
            If Not Goes OrElse (UriHere.Scheme <> Uri.UriSchemeHttp AndAlso UriHere.Scheme <> Uri.UriSchemeHttps) Then Return ""
            Dim Store = IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder", "Links")
            IO.Directory.CreateDirectory(Store)
            For Each Old In IO.Directory.EnumerateFiles(Store, "*.url")
                ' Shortcut files last written more than seven days ago are removed on every call;
                ' one that cannot be deleted is left.
                If IO.File.GetLastWriteTime(Old) < DateTime.Now.AddDays(-7) Then
                    Try
                        IO.File.Delete(Old)
                    Catch ex As Exception

                    End Try
                End If
            Next
            Dim Name As String = UriHere.Host
            For Each C In IO.Path.GetInvalidFileNameChars()
                Name = Name.Replace(C, "_"c)
            Next
            Dim Shortcut As String = IO.Path.Combine(Store, Name & " " &
                (Address.GetHashCode() And &HFFFFFF).ToString("x6") & ".url")
            IO.File.WriteAllText(Shortcut, "[InternetShortcut]" & vbCrLf &
                                 "URL=" & Address & vbCrLf)
            Return Shortcut
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Opens the web page at <paramref name="Address"/> in the
    ''' View, through a shortcut file (<see cref="ShortcutFor"
    ''' />).</summary>
    ''' <returns>Whether the opening was started.</returns>
    Private Function OpenInView(Address As String) As Boolean
        Dim Shortcut As String = ShortcutFor(Address)
        If Shortcut = "" Then Return False
        Dim Window As Desktop_General = Nothing
        Try
            Window = If(Front Is Nothing, Nothing, Front())
        Catch ex As Exception

        End Try
        If Window Is Nothing Then Return False
        ' True means only that the opening started. A failure is told later from the continuation,
        ' and a cancelled opening is told nothing.
        Window.TryOpenInline(New FileItem(Shortcut)).ContinueWith(
            Sub(Done As Task(Of Boolean))
                ' Result is read only when the task neither faulted nor was cancelled.
                If Done.IsFaulted OrElse (Not Done.IsCanceled AndAlso Not Done.Result) Then _
                Say(NotOpened)
            End Sub)
        Return True
    End Function

    Private Sub Pane_VisibleChanged(sender As Object, e As EventArgs)
        Wake()
        ' the words box takes the focus, but only while this window is the
        ' active one.
        If Visible Then TakeTheBox()
    End Sub

    Private Sub TakeTheBox()
        Try
            Dim Window = FindForm()
            ' Focus is taken only while this window is the active one, so showing the panel never
            ' pulls focus from another window.
            If Window Is Nothing OrElse Not ReferenceEquals(Form.ActiveForm, Window) Then Return
            If txt_Words.CanFocus AndAlso Not txt_Words.ReadOnly Then txt_Words.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Wake()
        ' Begin runs once, and only while the panel is visible and has a handle. BeginInvoke puts
        ' it after the VisibleChanged or HandleCreated that called this.
        If Started OrElse Not Visible OrElse Not IsHandleCreated Then Return
        Try
            BeginInvoke(New Action(AddressOf Begin))
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Begin()
        If Started Then Return
        Started = True
        EnsureFilled()
        ' A Wanted already set means SearchFor came before the page was ready; that search is
        ' kept.
        If Wanted = "" AndAlso InUse_ IsNot Nothing Then
            ShownKey = KeyOf(InUse_)
            Wanted = AddressFor(txt_Words.Text)
        End If
        Startup()
    End Sub

    ''' <summary>
    ''' The search tab tells sites it is a phone, whichever engine is in use,
    ''' because a phone page fits this narrow panel better than a desktop
    ''' one: the Chrome version of <paramref name="Current"/> is kept.
    ''' </summary>
    ''' <param name="Current">The desktop agent string.</param>
    Friend Shared Function PhoneAgent(Current As String) As String
        Dim Version As String = "130.0.0.0"
        Dim Mark = Regex.Match(If(Current, ""), "Chrome/(\d+(\.\d+){0,3})")
        If Mark.Success Then Version = Mark.Groups(1).Value
        Return "Mozilla/5.0 (Linux; Android 14; Pixel 8) AppleWebKit/537.36 (KHTML, like Gecko)" &
               " Chrome/" & Version & " Mobile Safari/537.36"
    End Function

    ''' <summary>The major Chrome version in <paramref name="Agent"/>, or
    ''' "130" when there is none.</summary>
    Private Shared Function MajorOf(Agent As String) As String
        Dim Major = Regex.Match(If(Agent, ""), "Chrome/(\d+)")
        ' "Chrome/126.0.6478.127" gives "126".
        Return If(Major.Success, Major.Groups(1).Value, "130")
    End Function

    ''' <summary>The page started or stopped playing sound.</summary>
    Private Sub Page_Sounding(sender As Object, e As Object)
        Try
            Announce(Page.CoreWebView2.IsDocumentPlayingAudio)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The page playing sound pauses the <see cref="Jukebox"/> and is told
    ''' to <see cref="Sound"/>, which can pause it again
    ''' (<see cref="PausePlayback"/>); the page falling silent is told too.
    ''' </summary>
    Public Sub Announce(Playing As Boolean)
        If Playing Then
            Try
                ' With no jukebox there is nothing to pause.
                Jukebox.Existing?.Pause()
            Catch ex As Exception

            End Try
            Sound.Began(Me, AddressOf PausePlayback)
        Else
            Sound.Gone(Me)
        End If
    End Sub

    ''' <summary>Pauses every video and audio on the page.</summary>
    Public Sub PausePlayback()
        Try
            If Page.CoreWebView2 Is Nothing Then Return
            ' The script is not awaited. Each element is paused in its own try, so one that throws
            ' does not stop the rest.
            Page.CoreWebView2.ExecuteScriptAsync("document.querySelectorAll('video,audio').forEach(function (m) { try { m.pause(); } catch (e) {} });")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Makes the page ready and sets it up; a failure leaves the
    ''' panel to try again when it is next woken.</summary>
    Private Async Sub Startup()
        Try
            Dim Env = Await Document_Formatted.SharedEnvironment()
            Await Page.EnsureCoreWebView2Async(Env)
            Dim WebSettings = Page.CoreWebView2.Settings
            ' The browser's own shortcuts are off, so Control+F and the F keys do not reach the
            ' browser's own handling.
            WebSettings.AreBrowserAcceleratorKeysEnabled = False
            WebSettings.IsStatusBarEnabled = False
            WebSettings.IsSwipeNavigationEnabled = False
            ' The agent is set before AskedForPhone, which reads it back from Settings.
            WebSettings.UserAgent = PhoneAgent(WebSettings.UserAgent)
            Await AskedForPhone()
            AddHandler Page.NavigationStarting, AddressOf Page_Starting
            ' the F keys and the finder's keys reach the KeyDown of the page.
            AddHandler Page.PreviewKeyDown,
                Sub(s, e)
                    If (e.KeyCode >= Keys.F1 AndAlso e.KeyCode <= Keys.F12) OrElse
                            IsFindKey(e.KeyData) Then
                        ' Marked as input keys so they reach Page.KeyDown and are not taken by the
                        ' form as dialog keys.
                        e.IsInputKey = True
                    End If
                End Sub
            AddHandler Page.KeyDown, AddressOf Page_FunctionKey
            AddHandler Page.NavigationCompleted, AddressOf Page_Moved
            AddHandler Page.SourceChanged, AddressOf Page_Moved
            ' Page_Moved hangs on three events, so the buttons follow whichever of them comes.
            AddHandler Page.CoreWebView2.HistoryChanged, Sub(s, e) Page_Moved(s, EventArgs.Empty)
            AddHandler Page.CoreWebView2.NewWindowRequested, AddressOf Page_NewWindow
            AddHandler Page.CoreWebView2.LaunchingExternalUriScheme, AddressOf Page_Launching
            AddHandler Page.CoreWebView2.IsDocumentPlayingAudioChanged, AddressOf Page_Sounding
            ' The address asked for before the page was ready.
            If Wanted <> "" Then Visit(Wanted)
        Catch ex As Exception
            ' Started goes back to False, so the next Wake tries the whole start again.
            Started = False
        End Try
    End Sub

    ''' <summary>
    ''' Tells sites through the DevTools protocol that the page is a phone,
    ''' with the agent string of <see cref="PhoneAgent"/> and client hints
    ''' to match.
    ''' </summary>
    Private Async Function AskedForPhone() As Task
        Try
            Dim ViaSend As CoreWebView2 = Page.CoreWebView2
            Dim What As String = ViaSend.Settings.UserAgent
            ' The agent is serialized as a JSON string, so quotes and backslashes in it are
            ' escaped. The brand version is the major from MajorOf.
            Dim Agent As String = "{""userAgent"":" & System.Text.Json.JsonSerializer.Serialize(What) &
                                  ",""userAgentMetadata"":{""platform"":""Android"",""platformVersion"":""14.0.0""" &
                                  ",""model"":""Pixel 8"",""mobile"":true,""architecture"":"""",""bitness"":""""" &
                                  ",""wow64"":false,""brands"":[{""brand"":""Chromium"",""version"":""" & MajorOf(What) & """}" &
                                  ",{""brand"":""Not_A Brand"",""version"":""24""}]}}"
            Await ViaSend.CallDevToolsProtocolMethodAsync("Emulation.setUserAgentOverride", Agent)
        Catch ex As Exception

        End Try
    End Function
End Class
