' A modeless search window that looks through a website document's pages for a phrase and lists
' each hit. Ask runs SiteSearch.Run on a worker thread, which posts batches of hits back to the UI
' thread, where Arrived appends them to the list. A generation counter lets each new Ask supersede
' any older one, so late batches and late endings from a stale search are dropped. Options, window
' spot and size live in shared fields, so a later dialog reopens with the last settings, and a
' user close only hides the window. Rows lead to Choose, which selects the page in the chart, or
' to OpenAt, which opens it, both through Doc.
Imports System.Windows.Forms
Imports System.Threading

Public NotInheritable Class SiteSearchDialog

    ''' <summary>Shows the dialog without activating it or taking the focus.</summary>
    Public Shared Quiet As Boolean = False
    ''' <summary>
    ''' WinForms reads this when the window is shown; because Quiet is shared, it applies to every
    ''' instance at once.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return Quiet
        End Get
    End Property

    Private ReadOnly Doc As Document_Website

    ''' <summary>
    ''' Non-Nothing exactly while a search is running; Search_Click, Halt, Arrived and IsLooking all
    ''' test it.
    ''' </summary>
    Private Looking As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Raised by each Ask. Posted batches and the awaited ending compare their captured value with
    ''' it and stop if a newer search has started.
    ''' </summary>
    Private Generation As Integer = 0
    ''' <summary>
    ''' The same guard for Choose, so only the latest reveal writes the status line.
    ''' </summary>
    Private Choosing As Integer = 0
    ''' <summary>
    ''' Place runs once per instance; later Summons leave the window wherever it was.
    ''' </summary>
    Private Placed As Boolean = False
    ''' <summary>
    ''' Progress from the latest batch, kept so Ask can build the final summary.
    ''' </summary>
    Private Seen As Integer = 0, Total As Integer = 0
    ''' <summary>
    ''' Kept in step with Results.Items, in the same order, so a row index is also an index here;
    ''' OpenAt and Choose rely on that.
    ''' </summary>
    Private ReadOnly Listed As New List(Of SiteHit)
    ''' <summary>
    ''' Set while Recall fills the controls, so their change events don't write back half-restored
    ''' settings.
    ''' </summary>
    Private Recalling As Boolean = False

    Private Const OpenTip As String = "Open the page in the View."

    Public Sub New(NewDoc As Document_Website, SiteName As String)
        Doc = NewDoc
        Text = "Search " & SiteName
        Font = New Font("Segoe UI", 9.0!)
        AutoScaleMode = AutoScaleMode.Font
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = False : MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(780, 500) : MinimumSize = New Size(620, 400)

        Const Stretch = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Const FootKeeps = AnchorStyles.Right Or AnchorStyles.Bottom

        ' Each control is placed for the 780 by 500 client area. The anchors let the find box and
        ' the list grow while the footer buttons follow the bottom-right corner; an ampersand
        ' gives an Alt key.
        Arrange(lbl_Find, "&Find", 14, 17, 44, 23, AnchorStyles.Left Or AnchorStyles.Top)
        lbl_Find.TextAlign = ContentAlignment.MiddleLeft
        Arrange(txt_Find, "", 60, 16, 588, 23, Stretch)
        Arrange(cmd_Search, "Search", 666, 14, 100, 27, AnchorStyles.Right Or AnchorStyles.Top)

        Arrange(chk_Case, "Match &case", 60, 48, 100, 22, AnchorStyles.Left Or AnchorStyles.Top)
        Arrange(chk_Word, "&Whole word", 166, 48, 110, 22, AnchorStyles.Left Or AnchorStyles.Top)
        Arrange(chk_Accents, "Ignore &accents", 282, 48, 160, 22, AnchorStyles.Left Or AnchorStyles.Top)

        Arrange(lbl_In, "Look in", 14, 78, 44, 22, AnchorStyles.Left Or AnchorStyles.Top)
        lbl_In.TextAlign = ContentAlignment.MiddleLeft
        Arrange(chk_Text, "&Text", 60, 78, 70, 22, AnchorStyles.Left Or AnchorStyles.Top)
        Arrange(chk_Comments, "C&omments", 136, 78, 100, 22, AnchorStyles.Left Or AnchorStyles.Top)
        Arrange(chk_Code, "Co&de", 242, 78, 80, 22, AnchorStyles.Left Or AnchorStyles.Top)

        Results.View = View.Details : Results.FullRowSelect = True
        Results.HideSelection = False : Results.MultiSelect = False
        Results.ShowItemToolTips = True
        Results.Columns.Add("Page", 200) : Results.Columns.Add("Where", 220)
        Results.Columns.Add("In", 90) : Results.Columns.Add("Found", 220)
        Arrange(Results, "", 14, 110, 752, 338, AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom)

        ' UseMnemonic is off so an ampersand in a page title shows as itself, and AutoEllipsis
        ' trims long messages.
        lbl_Status.AutoEllipsis = True : lbl_Status.UseMnemonic = False
        lbl_Status.ForeColor = Color.DimGray
        lbl_Status.TextAlign = ContentAlignment.MiddleLeft
        Arrange(lbl_Status, "", 14, 458, 440, 24, AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right)

        Arrange(cmd_Select, "Select Page", 462, 456, 96, 27, FootKeeps)
        Arrange(cmd_Open, "Open Page", 564, 456, 96, 27, FootKeeps)
        Arrange(cmd_Close, "Close", 666, 456, 100, 27, FootKeeps)
        ' Escape presses Close, which only hides the window.
        CancelButton = cmd_Close

        Tips.SetToolTip(chk_Accents, "Kipu finds Kipu with its macrons, and Hawaii finds Hawai'i with its okina: the marks on letters count for nothing, and so does an apostrophe before a vowel, in the pages and in what you type.")
        Tips.SetToolTip(chk_Word, "Only where the words stand alone: Paul finds Paul and Paul's, not Pauline.")
        Tips.SetToolTip(chk_Text, "The words a visitor reads, and the page's title.")
        Tips.SetToolTip(chk_Comments, "What the author wrote for himself: HTML comments, the server's comments, and the comments in the page's code.")
        Tips.SetToolTip(chk_Code, "The tags, attributes, directives, server script, styles and scripts.")
        Tips.SetToolTip(cmd_Select, "Select the page in the chart. A double-click on it does the same.")
        Tips.SetToolTip(cmd_Open, OpenTip)

        AddHandler cmd_Search.Click, AddressOf Search_Click
        AddHandler txt_Find.KeyDown, AddressOf Find_KeyDown
        AddHandler Results.MouseDoubleClick, AddressOf List_DoubleClick
        AddHandler Doc.ShowingChanged, AddressOf Doc_ShowingChanged
        ' Enter in any option box runs the search too, as it does in the find box.
        For Each Box In {chk_Case, chk_Word, chk_Accents, chk_Text, chk_Comments, chk_Code}
            AddHandler Box.KeyDown, AddressOf Find_KeyDown
        Next Box
        AddHandler Results.KeyDown, AddressOf List_KeyDown
        AddHandler Results.SelectedIndexChanged, AddressOf List_Selected
        AddHandler Results.Resize, AddressOf List_Resize
        AddHandler cmd_Select.Click, AddressOf Select_Click
        AddHandler cmd_Open.Click, AddressOf Open_Click
        AddHandler cmd_Close.Click, Sub(s, e) Hide()
        ' Every option change and every keystroke stores the whole set of options again through
        ' Remember.
        AddHandler chk_Case.CheckedChanged, AddressOf Remember
        AddHandler chk_Word.CheckedChanged, AddressOf Remember
        AddHandler chk_Accents.CheckedChanged, AddressOf Remember
        AddHandler chk_Text.CheckedChanged, AddressOf Remember
        AddHandler chk_Comments.CheckedChanged, AddressOf Remember
        AddHandler chk_Code.CheckedChanged, AddressOf Remember
        AddHandler txt_Find.TextChanged, AddressOf Remember
        ' The handlers are already attached here, which is why Recall sets Recalling. Chosen then
        ' disables the row buttons while nothing is selected.
        Recall()
        Chosen()
        Said("")
        ListWidths()
    End Sub

    ''' <summary>
    ''' Sets the text, bounds and anchor only; Arrange also adds the control to the form.
    ''' </summary>
    Private Shared Sub Arrange_(Box As Control, Words As String, X As Integer, Y As Integer, W As Integer, H As Integer, Pinned As AnchorStyles)
        Box.Text = Words
        Box.Location = New Point(X, Y)
        Box.Size = New Size(W, H)
        Box.Anchor = Pinned
    End Sub

    Private Sub Arrange(Box As Control, Words As String, X As Integer, Y As Integer, W As Integer, H As Integer, Pinned As AnchorStyles)
        Arrange_(Box, Words, X, Y, W, H, Pinned)
        Controls.Add(Box)
    End Sub

    ''' <summary>
    ''' Shared, so the settings outlive any one dialog for the life of the process. Empty LastSpot
    ''' and LastShape mean nothing has been recorded yet.
    ''' </summary>
    Private Shared LastFind As String = ""
    Private Shared LastCase As Boolean = False
    Private Shared LastWord As Boolean = False
    Private Shared LastAccents As Boolean = True
    Private Shared LastPlaces As SitePlaces = SitePlaces.Text
    Private Shared LastSpot As Point = Point.Empty
    Private Shared LastShape As Size = Size.Empty

    Private Sub Recall()
        Recalling = True
        Try
            txt_Find.Text = LastFind
            chk_Case.Checked = LastCase
            chk_Word.Checked = LastWord
            chk_Accents.Checked = LastAccents
            chk_Text.Checked = (LastPlaces And SitePlaces.Text) <> 0
            chk_Comments.Checked = (LastPlaces And SitePlaces.Comments) <> 0
            chk_Code.Checked = (LastPlaces And SitePlaces.Code) <> 0
        Finally
            Recalling = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads through Asked, so the stored values are exactly what a search would use.
    ''' </summary>
    Private Sub Remember(sender As Object, e As EventArgs)
        If Recalling Then Return
        Dim Now As SiteQuestion = Asked()
        LastFind = Now.Pattern
        LastCase = Now.MatchCase
        LastWord = Now.WholeWord
        LastAccents = Now.IgnoreAccents
        LastPlaces = Now.Places
    End Sub

    ''' <summary>
    ''' With no place box checked, Places comes out as SitePlaces.None, which Ask refuses.
    ''' </summary>
    Public Function Asked() As SiteQuestion
        Dim Where_ As SitePlaces = SitePlaces.None
        If chk_Text.Checked Then Where_ = Where_ Or SitePlaces.Text
        If chk_Comments.Checked Then Where_ = Where_ Or SitePlaces.Comments
        If chk_Code.Checked Then Where_ = Where_ Or SitePlaces.Code
        Return New SiteQuestion With {
            .Pattern = txt_Find.Text, .MatchCase = chk_Case.Checked,
            .WholeWord = chk_Word.Checked, .IgnoreAccents = chk_Accents.Checked,
            .Places = Where_}
    End Function

    ''' <summary>
    ''' Unlike Recall, this is not guarded, so each control it sets fires Remember and becomes the
    ''' remembered setting.
    ''' </summary>
    Public Sub Put(Question As SiteQuestion)
        txt_Find.Text = Question.Pattern : chk_Case.Checked = Question.MatchCase
        chk_Word.Checked = Question.WholeWord : chk_Accents.Checked = Question.IgnoreAccents
        chk_Text.Checked = (Question.Places And SitePlaces.Text) <> 0
        chk_Comments.Checked = (Question.Places And SitePlaces.Comments) <> 0
        chk_Code.Checked = (Question.Places And SitePlaces.Code) <> 0
    End Sub

    ''' <summary>
    ''' On the first showing the window is placed and given Doc's owner form when there is one. In
    ''' Quiet mode it is neither activated nor focused.
    ''' </summary>
    Public Sub Summon()
        If Not Visible Then
            If Not Placed Then Place()
            Dim Owner = Doc.OwnerForm()
            If Owner Is Nothing Then Show() Else Show(Owner)
        End If
        If Not Quiet Then
            Activate() : txt_Find.Focus() : txt_Find.SelectAll()
        End If
    End Sub

    Private Sub Place()
        Placed = True : StartPosition = FormStartPosition.Manual
        Try
            If Quiet Then
                ' In Quiet mode the window sits 24 pixels inside the chart's top-left corner, and
                ' any remembered spot or size is ignored.
                Dim At = Doc.ChartControl().RectangleToScreen(Doc.ChartControl().ClientRectangle)
                Location = New Point(At.Left + 24, At.Top + 24)
                Return
            End If
            If LastShape <> Size.Empty Then Size = LastShape
            ' The remembered spot is used only if the window, at its current size, still overlaps
            ' some screen's working area, for example after a monitor is removed.
            If LastSpot <> Point.Empty AndAlso
               Screen.AllScreens.Any(Function(S) S.WorkingArea.IntersectsWith(New Rectangle(LastSpot, Size))) Then
                Location = LastSpot : Return
            End If
            Dim Owner = Doc.ChartControl()
            Dim W As Rectangle = Screen.FromControl(Owner).WorkingArea
            Dim Chart As Rectangle = Owner.RectangleToScreen(Owner.ClientRectangle)
            ' Aims for the chart's top-right corner, kept inside the working area. Say the area
            ' spans 0 to 1920, the chart's right edge is 1900 and Width is 780: Min(1900-780-24,
            ' 1920-780) is 1096, and Max(0, 1096) gives Left 1096.
            Location = New Point(
                Math.Max(W.Left, Math.Min(Chart.Right - Width - 24, W.Right - Width)),
                Math.Max(W.Top, Math.Min(Chart.Top + 24, W.Bottom - Height)))
        Catch ex As Exception
            ' If anything in placing fails, WinForms centres the window on its parent instead.
            StartPosition = FormStartPosition.CenterParent
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' A user close hides the window so its results survive; other reasons, such as the
        ' application exiting, close it normally.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True : Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnMove(e As EventArgs)
        MyBase.OnMove(e)
        ' Records only visible, normal-state moves, so positions while minimized or maximized, or
        ' from before the first showing, are not remembered.
        If Visible AndAlso WindowState = FormWindowState.Normal Then LastSpot = Location
    End Sub

    Protected Overrides Sub OnResizeEnd(e As EventArgs)
        MyBase.OnResizeEnd(e)
        ' OnResizeEnd follows a drag-resize by the user, so only a size the user chose is
        ' remembered.
        If WindowState = FormWindowState.Normal Then LastShape = Size
    End Sub

    Private Sub Search_Click(sender As Object, e As EventArgs)
        ' While a search runs, the button reads Stop and cancels it instead.
        If Looking IsNot Nothing Then
            Halt()
        Else
            Ask(Asked())
        End If
    End Sub

    Private Sub Find_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Marked handled, so the key press goes no further once it has started a search.
            e.Handled = True : e.SuppressKeyPress = True
            Ask(Asked())
        End If
    End Sub

    Public Sub Halt()
        If Looking IsNot Nothing Then
            ' Only asks for the stop; Ask writes the final summary once the worker returns.
            Stopped() : Said("Stopping...")
        End If
    End Sub

    Private Sub Stopped()
        Try
            ' Any exception from Cancel is ignored, so stopping never interrupts the caller.
            If Looking IsNot Nothing Then Looking.Cancel()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread from a posted callback, and also directly from Ask with the whole
    ''' final list.
    ''' </summary>
    Private Sub Arrived(Mine As Integer, Fresh As List(Of SiteHit), Done As Integer, All As Integer)
        If IsDisposed OrElse Mine <> Generation Then Return
        Seen = Done : Total = All
        If Fresh.Count > 0 Then
            ' BeginUpdate holds off repainting until the whole batch is added.
            Results.BeginUpdate()
            Try
                For Each Hit In Fresh
                    Listed.Add(Hit)
                    Results.Items.Add(New ListViewItem(
                        New String() {Hit.Title, Hit.Where, Hit.PlacesText(), Hit.Found}) With {
                        .Tag = Hit, .ToolTipText = Hit.Where & vbCrLf & Hit.Found})
                Next Hit
            Finally
                Results.EndUpdate()
            End Try
        End If
        ' Progress text shows only while searching; when Ask calls this at the end, Looking is
        ' already Nothing and the summary follows.
        If Looking IsNot Nothing Then
            Said("Looked at " & Done.ToString("N0") & " of " & All.ToString("N0") &
                 " pages; " & Count(Listed.Count, "has it", "have it") & " so far...")
        End If
    End Sub

    ''' <summary>
    ''' Count(1, "has it", "have it") gives "1 page has it", and 1234 gives "1,234 pages have it",
    ''' grouped by the current culture.
    ''' </summary>
    Private Shared Function Count(N As Integer, One As String, Many As String) As String
        Return N.ToString("N0") & If(N = 1, " page " & One, " pages " & Many)
    End Function

    ''' <summary>
    ''' A stop is checked first, so a stopped search reports how far it got even if Total is 0. For
    ''' example, 3 hits in 40 pages with 2 unread gives "Looked through 40 pages (2 could not be
    ''' read): 3 pages have it."
    ''' </summary>
    Private Shared Function Summary(Hits As Integer, Seen As Integer, Total As Integer,
            Cut As Boolean, Unread As Integer) As String
        Dim Skip As String = If(Unread = 0, "", " (" & Unread.ToString("N0") & If(Unread = 1,
            " could not be read)", " could not be read)"))
        If Cut Then Return "Stopped after " & Seen.ToString("N0") & " of " & Total.ToString("N0") &
            " pages" & Skip & ": " & If(Hits = 0, "none of them has it.", Count(Hits, "has it.", "have it."))
        If Total = 0 Then Return "There are no pages to look through."
        If Hits = 0 Then Return "Looked through " & Total.ToString("N0") & " pages" & Skip & ": none of them has it."
        Return "Looked through " & Total.ToString("N0") & " pages" & Skip & ": " & Count(Hits, "has it.", "have it.")
    End Function

    Private Sub Running(On_ As Boolean)
        cmd_Search.Text = If(On_, "Stop", "Search")
        Cursor = If(On_, Cursors.AppStarting, Cursors.Default)
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty status.
    ''' </summary>
    Private Sub Said(Words As String)
        lbl_Status.Text = If(Words, "")
    End Sub

    ''' <summary>
    ''' Returns the live list, not a snapshot, so it changes as the next search runs.
    ''' </summary>
    Public ReadOnly Property Hits As IList(Of SiteHit)
        Get
            Return Listed
        End Get
    End Property

    Public ReadOnly Property Status As String
        Get
            Return lbl_Status.Text
        End Get
    End Property

    Public ReadOnly Property IsLooking As Boolean
        Get
            Return Looking IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' One string per row: Page, Where, In and Found, joined by tabs.
    ''' </summary>
    Public Function Rows() As List(Of String)
        Dim Gone As New List(Of String)
        For Each Row As ListViewItem In Results.Items
            Gone.Add(String.Join(vbTab, Row.SubItems.Cast(Of ListViewItem.ListViewSubItem)() _
                     .Select(Function(S) S.Text)))
        Next Row
        Return Gone
    End Function

    ''' <summary>
    ''' An index out of range does nothing. Changing the selection fires List_Selected, which
    ''' updates the buttons.
    ''' </summary>
    Public Sub Mark(Index As Integer)
        If Index >= 0 AndAlso Index < Results.Items.Count Then
            Results.SelectedItems.Clear()
            Results.Items(Index).Selected = True
            Results.Items(Index).Focused = True
        End If
    End Sub

    Private Sub Chosen()
        Dim Marked As Boolean = Results.SelectedItems.Count > 0
        ' Open also needs the chart in front, since pages are opened from it.
        cmd_Select.Enabled = Marked : cmd_Open.Enabled = Marked AndAlso Doc.ChartShowing
    End Sub

    Public ReadOnly Property OpenEnabled As Boolean
        Get
            Return cmd_Open.Enabled
        End Get
    End Property

    Private Sub Doc_ShowingChanged()
        If IsDisposed Then Return
        ' ShowingChanged may be raised on another thread, so once the handle exists the work is
        ' marshalled to the UI thread.
        If IsHandleCreated AndAlso InvokeRequired Then BeginInvoke(New Action(AddressOf Doc_ShowingChanged)) : Return
        Chosen()
        Tips.SetToolTip(cmd_Open, If(Doc.ChartShowing, OpenTip,
            "Open the page in the View. Go Back to the chart first: it is behind a page now."))
    End Sub

    Private Sub List_Selected(sender As Object, e As EventArgs)
        Chosen()
    End Sub

    Private Sub List_Resize(sender As Object, e As EventArgs)
        ListWidths()
    End Sub

    ''' <summary>
    ''' The Found column takes the width left over, but never less than 160. With a 752-pixel
    ''' client, 752 - (200+220+90) gives 242.
    ''' </summary>
    Private Sub ListWidths()
        If Results.Columns.Count >= 4 Then
            Dim Others As Integer = Results.Columns(0).Width + Results.Columns(1).Width + Results.Columns(2).Width
            Results.Columns(3).Width = Math.Max(160, Results.ClientSize.Width - Others)
        End If
    End Sub

    ''' <summary>
    ''' A double-click on empty space below the rows finds no item and does nothing.
    ''' </summary>
    Private Sub List_DoubleClick(sender As Object, e As MouseEventArgs)
        Dim Row As ListViewItem = Results.GetItemAt(e.X, e.Y)
        If Row IsNot Nothing Then Choose(Row.Index)
    End Sub

    Private Sub List_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso Results.SelectedIndices.Count <> 0 Then
            e.Handled = True : e.SuppressKeyPress = True
            Choose(Results.SelectedIndices(0))
        End If
    End Sub

    Private Sub Select_Click(sender As Object, e As EventArgs)
        If Results.SelectedIndices.Count <> 0 Then Choose(Results.SelectedIndices(0))
    End Sub

    Private Sub Open_Click(sender As Object, e As EventArgs)
        If Results.SelectedIndices.Count <> 0 Then OpenAt(Results.SelectedIndices(0))
    End Sub

    Public Sub OpenAt(Index As Integer)
        ' Indexes Listed, which matches the rows, and opens the hit's page by its Folder.
        If Index < 0 OrElse Index >= Listed.Count Then Return
        If Not Doc.ChartShowing Then
            Said("Go Back to the chart first: it is behind a page now, and Open Page opens a page from it.")
            Return
        End If
        Doc.OpenPage(Listed(Index).Page.Folder)
    End Sub

    ''' <summary>Looks through the site's pages for the phrase, fills the list as hits arrive, and
    ''' keeps the hits already found when the search is stopped.</summary>
    Public Async Function Ask(Question As SiteQuestion) As Task(Of Integer)
        ' Incremented first, so the older run's queued batches and its ending both see a newer
        ' generation and stop.
        Dim Mine As Integer = Interlocked.Increment(Generation)
        ' The previous search is cancelled without waiting for it; its results are cleared along
        ' with the list.
        Stopped() : Looking = Nothing : Running(False)
        Results.Items.Clear() : Listed.Clear() : Seen = 0 : Total = 0 : Chosen()
        Dim Seeker As New SiteSeeker(Question)
        ' A non-empty Problem from SiteSeeker stops the search before any work, and its text is
        ' shown.
        If Seeker.Problem <> "" Then Said(Seeker.Problem) : Return 0
        If Question.Places = SitePlaces.None Then
            Said("Choose where to look: Text, Comments or Code.") : Return 0
        End If
        Dim Site As WebSite_Basic = Doc.SiteModel()
        If Site Is Nothing Then Said("The site has not been read yet.") : Return 0
        Dim Pause As New CancellationTokenSource()
        Looking = Pause : Running(True) : Said("Looking through the site...")
        ' The UI context is captured here so the worker's progress callback can post back to it;
        ' with no context, only the final list is shown.
        Dim Quitting As SynchronizationContext = SynchronizationContext.Current
        Dim Unread As New List(Of String)
        Dim Found As List(Of SiteHit)
        Try
            ' Unread is passed in for SiteSearch.Run to fill; only its count is used, in the
            ' summary.
            Found = Await Task.Run(Function() SiteSearch.Run(Site, Question, Pause.Token,
                Sub(Fresh, Done, All)
                    If Quitting IsNot Nothing Then Quitting.Post(
                        Sub(State) Arrived(Mine, Fresh, Done, All), Nothing)
                End Sub, Unread))
        Catch
            ' Any exception from the run ends with an empty result.
            Found = New List(Of SiteHit)()
        End Try
        ' A newer Ask owns the controls now, so this run only returns its count.
        If IsDisposed OrElse Mine <> Generation Then Return Found.Count
        Dim Stopped_ As Boolean = Pause.IsCancellationRequested
        Looking = Nothing : Running(False)
        ' If the posted batches did not add up to the final list, the rows are rebuilt from Found,
        ' which is the final word.
        If Listed.Count <> Found.Count Then
            Results.Items.Clear() : Listed.Clear()
            Arrived(Mine, Found, Seen, Total)
        End If
        Said(Summary(Found.Count, Seen, Total, Stopped_, Unread.Count))
        Chosen()
        Return Found.Count
    End Function

    ''' <summary>Selects the page of a row of results in the chart.</summary>
    Public Async Function Choose(Index As Integer) As Task(Of Boolean)
        ' An index outside Listed returns False without touching the chart or the status.
        If Index < 0 OrElse Index >= Listed.Count Then Return False
        Dim Hit As SiteHit = Listed(Index)
        Dim Shown As Boolean = False
        Dim Mine As Integer = Interlocked.Increment(Choosing)
        Try
            ' Doc.Reveal decides whether the page could be selected; an exception counts as not
            ' shown.
            Shown = Await Doc.Reveal(Hit.Page)
        Catch
            Shown = False
        End Try
        ' A newer Choose started during the await, so only its messages reach the status line.
        If IsDisposed OrElse Mine <> Choosing Then Return Shown
        ' When nothing is shown, the message depends on whether the chart is still reading;
        ' otherwise on whether the chart is visible or behind an open page.
        If Not Shown AndAlso Doc.Reading Then
            Said("The chart is still reading the site. Try again in a moment.")
        ElseIf Not Shown Then
            Said("The chart no longer has that page. Search again.")
        ElseIf Doc.ChartShowing Then
            Said("Selected in the chart: " & Hit.Title & ". Open Page opens it.")
        Else
            Said("Selected: " & Hit.Title & ". The chart is behind the page that is open; go Back to see it.")
        End If
        Return Shown
    End Function

End Class
