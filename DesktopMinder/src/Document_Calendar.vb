' Shows one month of calendar events in a grid, with a list of calendars and their colour
' swatches, a panel for the chosen day, and a row of notices from the calendar engines. Events and
' calendars are read from CalendarSink for the 42 days on screen. New, edited and deleted events
' are written back at once, and only calendars marked IsLocal can be changed. Once Displayed has
' run, background work goes two ways: SyncNow and Pulling refresh every ready engine, while
' EnsureCovered queues missing date ranges into Wanted, and the Pause timer passes them to
' PullWanted. Both ways rescan the sink and hand Repaint to Ashore. The public shared delegates
' and RangeDelayMs belong to the type and not to one instance, so reassigning them changes every
' calendar document.
Imports System.ComponentModel
Imports System.Windows.Forms
Public Class Document_Calendar : Inherits Document_Base

    ''' <summary>
    ''' Every assignment goes through FirstOf, so _Month always holds day 1 at midnight, and
    ''' AddMonths on it never has to clamp a day such as the 31st.
    ''' </summary>
    Private _Month As Date = FirstOf(Clock.Invoke())

    Private ReadOnly Tips As New ToolTip
    ''' <summary>
    ''' FillList clears and refills this list on each repaint, one 12x12 chip per calendar row, in
    ''' the same order as the rows.
    ''' </summary>
    Private ReadOnly Swatches As New ImageList With {.ImageSize = New Size(12, 12), .ColorDepth = ColorDepth.Depth32Bit}

    ''' <summary>
    ''' Everything that needs the current time reads it through this delegate: the starting month,
    ''' today's cell, the retry window in EnsureCovered and the "Updated" status text.
    ''' </summary>
    Public Shared Clock As Func(Of Date) = Function() Date.Now
    ''' <summary>
    ''' EnsureCovered waits this long before it pulls the queued ranges; zero or less pulls them at
    ''' once without the Pause timer.
    ''' </summary>
    Public Shared RangeDelayMs As Integer = 400

    ''' <summary>
    ''' The instance code only reaches Showing, Confirm and Opening through these shared fields,
    ''' which start out pointing at the private methods below.
    ''' </summary>
    Public Shared Showing As Action(Of Document_Calendar, String) = AddressOf Shown_
    Public Shared Confirm As Func(Of IWin32Window, String, Boolean) = AddressOf Confirmed_
    Public Shared Opening As Action(Of String) = AddressOf Launch_

    ''' <summary>
    ''' Any failure to start the shell is swallowed, so a bad launch leaves the view as it was.
    ''' </summary>
    Private Shared Sub Launch_(ByVal Address As String)
        Try
            Process.Start(New ProcessStartInfo(Address) With {.UseShellExecute = True})
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function IsOpenable(ByVal Address As String) As Boolean
        Dim Made As Uri = Nothing
        Return Uri.TryCreate(Address, UriKind.Absolute, Made) AndAlso Made.Scheme = Uri.UriSchemeHttps
    End Function

    ''' <summary>
    ''' Every address this class launches goes through this check first, so Opening only ever
    ''' receives absolute https addresses from here.
    ''' </summary>
    Private Sub Open_(ByVal Address As String)
        If IsOpenable(Address) Then Opening.Invoke(Address)
    End Sub

    ''' <summary>
    ''' No is the default button, so pressing Enter without choosing declines; only an explicit Yes
    ''' returns True.
    ''' </summary>
    Private Shared Function Confirmed_(ByVal Owner As IWin32Window, ByVal Words As String) As Boolean
        Return MessageBox.Show(Owner, Words, "Desktop Minder", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Creates the temp folder on first use and reuses an existing shortcut file as it stands; a
    ''' new one is written only when the file is missing. An empty path from Write raises nothing,
    ''' and every exception is swallowed.
    ''' </summary>
    Private Shared Sub Shown_(ByVal Doc As Document_Calendar, ByVal Address As String)
        Try
            Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder")
            If Not IO.Directory.Exists(Folder) Then IO.Directory.CreateDirectory(Folder)
            Dim Path As String = IO.Path.Combine(Folder, "Google Calendar.url")
            If Not IO.File.Exists(Path) Then Path = WebShortcuts.Write(Folder, "Google Calendar", Address)
            If Path <> "" Then Doc.RaiseActivated(New FileItem(Path))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only year and month: 17 March at 15:40 becomes 1 March at 00:00.
    ''' </summary>
    Private Shared Function FirstOf(ByVal Which As Date) As Date
        Return New Date(Which.Year, Which.Month, 1)
    End Function

    ''' <summary>
    ''' Read again from the current culture on each call, so the grid layout and the coverage range
    ''' in EnsureCovered always use the same first weekday.
    ''' </summary>
    Private Shared Function FirstDay() As System.DayOfWeek
        Return Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
    End Function

    ''' <summary>
    ''' The title depends on _Month, so MonthChanged raises TitleChanged after every step of the
    ''' month.
    ''' </summary>
    Public Overrides Function TitleOf(ByVal Subject As FileItem) As String
        If Subject Is Nothing Then Return "Calendar"
        Return "Calendar - " & _Month.ToString("MMMM yyyy", Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Overrides Function VerbCaption(ByVal Mode As DocumentMode) As String
        Return "Month"
    End Function

    ''' <summary>
    ''' There is no file behind this document: loading completes synchronously with True. IsDirty
    ''' and SaveDocument are fixed because edits go straight to CalendarSink in Changed_ and
    ''' DeleteSelected.
    ''' </summary>
    Protected Overrides Function LoadDocument(ByVal NewItem As FileItem) As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    Public ReadOnly Property Month As Date
        Get
            Return _Month
        End Get
    End Property

    ''' <summary>
    ''' Falls back to today's date until BuiltDisplay has created the grid.
    ''' </summary>
    Public ReadOnly Property SelectedDay As Date
        Get
            If Grid Is Nothing Then Return Clock.Invoke().Date
            Return Grid.SelectedDay
        End Get
    End Property

    ''' <summary>
    ''' A new filtered list is built on every read; SourcesMenu uses Known directly, so disabled
    ''' engines still appear there.
    ''' </summary>
    Public ReadOnly Property Engines As IReadOnlyList(Of Engine_Calendar)
        Get
            Return Engine_Registry.Known(Of Engine_Calendar)().Where(Function(E) E.Enabled).ToList()
        End Get
    End Property

    ''' <summary>
    ''' NoticeShowing and NoticeText mirror Rows, which Noticed rebuilds on each Repaint; the text
    ''' joins the rows with line feeds.
    ''' </summary>
    Public ReadOnly Property NoticeShowing As Boolean
        Get
            Return Rows.Count > 0
        End Get
    End Property

    Public ReadOnly Property NoticeText As String
        Get
            Return String.Join(vbLf, Rows)
        End Get
    End Property

    ''' <summary>
    ''' A half-open window from local midnight to the next midnight, so an event starting exactly at
    ''' the next midnight belongs to the following day.
    ''' </summary>
    Public Function EntriesOn(ByVal Which As Date) As List(Of CalendarEvent)
        Return CalendarSink.Events(Which.Date, Which.Date.AddDays(1), TimeZoneInfo.Local)
    End Function

    ''' <summary>
    ''' These controls stay Nothing until Furnish runs, which is why Repaint, PaintMonth and
    ''' SelectedDay check Grid first.
    ''' </summary>
    Private Grid As CalendarGrid
    Private CalendarList As ListView
    Private DayHeading As Label
    Private DayList As ListBox
    Private Details As TextBox
    Private NoticePanel As FlowLayoutPanel
    Private Bar As Panel
    Private Heading As Label
    Private cmd_Prior As Button
    Private cmd_Next As Button
    Private cmd_Today As Button
    Private cmd_Sources As Button
    Private cmd_Refresh As Button
    Private cmd_NewEvent As Button
    Private cmd_Edit As Button
    Private cmd_Delete As Button
    Private cmd_OpenPage As Button
    Private cmd_Join As Button
    Private StatusLabel As Label

    Protected Overrides Function BuiltDisplay() As Control
        Dim Surface As New DocumentSurface()
        Furnish(Surface)
        Return Surface
    End Function

    ''' <summary>
    ''' Docked controls are laid out in reverse order of adding, so the Fill control in each
    ''' container is added first and takes what is left. In Bar, Prior, Next, Today and Refresh line
    ''' up from the left edge, Sources sits at the right edge with StatusLabel beside it, and
    ''' Heading fills the middle. In the day panel, DayHeading, Buttons and Addresses stack at the
    ''' top, Details sits at the bottom and DayList fills the rest.
    ''' </summary>
    Private Sub Furnish(ByVal Surface As DocumentSurface)
        Grid = New CalendarGrid With {.Dock = DockStyle.Fill}

        Dim Day As New Panel With {.Dock = DockStyle.Right, .Width = 290, .BackColor = Color.White}
        DayHeading = New Label With {.Dock = DockStyle.Top, .Height = 26, .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(6, 0, 0, 0)}
        DayList = New ListBox With {.Dock = DockStyle.Fill, .FormattingEnabled = True, .IntegralHeight = False, .BorderStyle = BorderStyle.None}
        Details = New TextBox With {.Dock = DockStyle.Bottom, .Height = 190, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.White, .BorderStyle = BorderStyle.None, .Font = New Font("Segoe UI", 9.0F)}
        FindKeys.Attach(Details, True)

        CalendarList = New ListView With {.Dock = DockStyle.Left, .Width = 190, .View = View.Details, .CheckBoxes = True, .HeaderStyle = ColumnHeaderStyle.None, .FullRowSelect = True, .HideSelection = True, .ShowItemToolTips = True, .SmallImageList = Swatches, .BorderStyle = BorderStyle.None}
        CalendarList.Columns.Add("Calendar", 170)

        NoticePanel = New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Visible = False}
        Bar = New Panel With {.Dock = DockStyle.Top, .Height = 28, .BackColor = Color.White, .Padding = New Padding(0, 2, 6, 2)}
        Heading = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .Padding = New Padding(8, 0, 0, 0)}
        cmd_Prior = New Button
        cmd_Next = New Button
        cmd_Today = New Button
        cmd_Sources = New Button
        cmd_Refresh = New Button
        StatusLabel = New Label With {.Dock = DockStyle.Right, .Width = 230, .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Segoe UI", 8.0F), .ForeColor = Color.DimGray, .AutoEllipsis = True}
        ' Glyphed sets a fixed width of 30 and the glyph font; Today and Sources then override the
        ' font and width so their text fits.
        Glyphed(cmd_Prior, ChrW(&HE76B), "The month before")
        Glyphed(cmd_Next, ChrW(&HE76C), "The next month")
        Glyphed(cmd_Today, "Today", "Back to today")
        cmd_Today.Font = New Font("Segoe UI", 8.5F) : cmd_Today.Width = 54
        Glyphed(cmd_Sources, "Sources", "Where calendars come from")
        cmd_Sources.Font = New Font("Segoe UI", 8.5F) : cmd_Sources.Width = 64 : cmd_Sources.Dock = DockStyle.Right
        Glyphed(cmd_Refresh, ChrW(&HE72C), "Check for changes now")
        Bar.Controls.Add(Heading)
        Bar.Controls.Add(StatusLabel)
        Bar.Controls.Add(cmd_Sources)
        Bar.Controls.Add(cmd_Refresh)
        Bar.Controls.Add(cmd_Today)
        Bar.Controls.Add(cmd_Next)
        Bar.Controls.Add(cmd_Prior)
        cmd_NewEvent = New Button With {.Text = "New Event...", .AutoSize = True}
        cmd_Edit = New Button With {.Text = "Edit...", .AutoSize = True, .Enabled = False}
        cmd_Delete = New Button With {.Text = "Delete", .AutoSize = True, .Enabled = False}
        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = False, .Padding = New Padding(3, 2, 0, 2)}
        Buttons.Controls.AddRange({cmd_NewEvent, cmd_Edit, cmd_Delete})
        cmd_OpenPage = New Button With {.Text = "", .AutoSize = True, .Visible = False}
        cmd_Join = New Button With {.Text = "Join Meeting", .AutoSize = True, .Visible = False}
        Dim Addresses As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = False, .Padding = New Padding(3, 0, 0, 2)}
        Addresses.Controls.AddRange({cmd_OpenPage, cmd_Join})
        Day.Controls.Add(DayList)
        Day.Controls.Add(Details)
        Day.Controls.Add(Addresses)
        Day.Controls.Add(Buttons)
        Day.Controls.Add(DayHeading)

        Surface.Controls.Add(Grid)
        Surface.Controls.Add(Day)
        Surface.Controls.Add(CalendarList)
        ' NoticePanel is added last, so it docks first and spans the full width above the list,
        ' grid and day panel.
        Surface.Controls.Add(NoticePanel)

        AddHandler Grid.DayChosen, AddressOf Grid_DayChosen
        AddHandler Grid.EntryChosen, AddressOf Grid_EntryChosen
        AddHandler Grid.MonthStepped, AddressOf Grid_MonthStepped
        AddHandler CalendarList.ItemChecked, AddressOf CalendarList_ItemChecked
        AddHandler DayList.Format, AddressOf DayList_Format
        AddHandler DayList.SelectedIndexChanged, AddressOf DayList_SelectedIndexChanged
        AddHandler cmd_Prior.Click, Sub() StepMonth(-1)
        AddHandler cmd_Next.Click, Sub() StepMonth(1)
        AddHandler cmd_Today.Click, Sub() GoToday()
        AddHandler cmd_Sources.Click, AddressOf cmd_Sources_Click
        ' Refresh asks for a forced pull; the poll timer, visibility changes and engine changes
        ' all ask for a non-forced one.
        AddHandler cmd_Refresh.Click, Sub() Started(SyncNow(True))
        AddHandler cmd_NewEvent.Click, Sub() NewEvent()
        AddHandler cmd_Edit.Click, Sub() EditSelected()
        AddHandler cmd_Delete.Click, Sub() DeleteSelected()
        AddHandler cmd_OpenPage.Click, AddressOf cmd_OpenPage_Click
        ' The selection is read again at click time, and the join address still has to pass
        ' IsOpenable inside Open_.
        AddHandler cmd_Join.Click, Sub()
                                       Dim Picked As CalendarEvent = Selected()
                                       If Picked IsNot Nothing Then Open_(Picked.JoinAddress)
                                   End Sub

        ' Label editing is switched on for the whole list; CalendarList_BeforeLabelEdit cancels it
        ' for calendars that are not local.
        CalendarList.LabelEdit = True
        AddHandler CalendarList.BeforeLabelEdit, AddressOf CalendarList_BeforeLabelEdit
        AddHandler CalendarList.AfterLabelEdit, AddressOf CalendarList_AfterLabelEdit
        AddHandler CalendarList.MouseUp, AddressOf CalendarList_MouseUp

        ' Both timers are created with the instance, but Poll only starts in Displayed, and Pause
        ' only starts in EnsureCovered.
        AddHandler Poll.Tick, Sub() Tick()
        AddHandler Pause.Tick, AddressOf Pause_Tick
    End Sub

    ''' <summary>
    ''' Fire and forget: the continuation only runs on fault and reads T.Exception, which marks the
    ''' task's exception as observed.
    ''' </summary>
    Private Shared Sub Started(ByVal Run As Task(Of Boolean))
        Run.ContinueWith(Function(T) T.Exception, TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    ''' <summary>
    ''' Every glyph button gets a flat, borderless style with a tooltip and is passed to
    ''' GlyphButtons.Keep.
    ''' </summary>
    Private Sub Glyphed(ByVal Button As Button, ByVal Glyph As String, ByVal Tip As String)
        Button.Dock = DockStyle.Left : Button.Width = 30 : Button.Text = Glyph : Button.Font = New Font(SettingsShortcuts.GlyphFace(), 10.0F, FontStyle.Regular, GraphicsUnit.Point) : Button.TextAlign = ContentAlignment.MiddleCenter : Button.FlatStyle = FlatStyle.Flat
        With Button.FlatAppearance : .BorderSize = 0 : End With : Button.UseVisualStyleBackColor = True
        Tips.SetToolTip(Button, Tip) : GlyphButtons.Keep(Button)
    End Sub

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    ''' <summary>
    ''' Makes Displayed subscribe and start Poll only once however often it runs; Dispose reads it
    ''' to know whether there is anything to unsubscribe.
    ''' </summary>
    Private Listening As Boolean = False

    ''' <summary>
    ''' Paints first from what the sink already holds, then starts a non-forced sync only if
    ''' visible, and finally queues pulls for any range the current month lacks.
    ''' </summary>
    Protected Overrides Sub Displayed()
        If Not Listening Then
            Listening = True
            AddHandler Engine_Base.Changed, AddressOf EnginesChanged
            If Onscreen IsNot Nothing Then AddHandler Onscreen.VisibleChanged, AddressOf Onscreen_VisibleChanged
            Poll.Start()
        End If
        Repaint()
        If Active Then Started(SyncNow(False))
        EnsureCovered()
    End Sub

    ''' <summary>
    ''' Engine_Base.Changed is shared, so this instance stays subscribed until Dispose removes the
    ''' handler. The work goes through Ashore, the same route the sync paths use for Repaint, and
    ''' any exception is swallowed.
    ''' </summary>
    Private Sub EnginesChanged()
        Try
            Ashore(New Action(Sub()
                                  Repaint()
                                  If Active Then Started(SyncNow(False))
                              End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fires both when shown and when hidden; Active is False when hidden, so only showing starts a
    ''' sync.
    ''' </summary>
    Private Sub Onscreen_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Active Then Started(SyncNow(False))
    End Sub

    ''' <summary>
    ''' Aborting is read-only and never replaced, so once canceled the token stays canceled for
    ''' every later Refresh and PullRange this instance starts.
    ''' </summary>
    Public Overrides Sub Quieten()
        Try : Aborting.Cancel() : Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' Cancels running work before unsubscribing and before disposing the timers, tooltips and
    ''' image list; Listening keeps the unsubscribe from running when Displayed never ran.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Quieten()
            If Listening Then
                Listening = False
                RemoveHandler Engine_Base.Changed, AddressOf EnginesChanged
                Try
                    If Onscreen IsNot Nothing Then RemoveHandler Onscreen.VisibleChanged, AddressOf Onscreen_VisibleChanged
                Catch ex As Exception
                End Try
            End If
            Poll.Stop() : Poll.Dispose()
            Pause.Stop() : Pause.Dispose()
            Tips.Dispose() : Swatches.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' By may be any integer: from 1 January 2024, StepMonth(-1) gives 1 December 2023 and
    ''' StepMonth(14) gives 1 March 2025.
    ''' </summary>
    Public Sub StepMonth(ByVal By As Integer)
        _Month = FirstOf(_Month.AddMonths(By))
        MonthChanged()
    End Sub

    ''' <summary>
    ''' The month is painted first with the old selected day, and then the grid is moved to today's
    ''' date.
    ''' </summary>
    Public Sub GoToday()
        _Month = FirstOf(Clock.Invoke())
        MonthChanged()
        If Grid IsNot Nothing Then Grid.SelectedDay = Clock.Invoke().Date
    End Sub

    ''' <summary>
    ''' A failure while raising the title is ignored so that the grid and coverage still update.
    ''' </summary>
    Private Sub MonthChanged()
        Try : RaiseTitleChanged() : Catch ex As Exception : End Try
        PaintMonth()
        EnsureCovered()
    End Sub

    Private Sub Grid_DayChosen(ByVal Which As Date)
        FillDay(Which)
    End Sub

    ''' <summary>
    ''' Matches on both Id and CalendarId, so the same Id in two calendars picks the right row. The
    ''' first match wins, and no match leaves the selection as it was.
    ''' </summary>
    Private Sub Grid_EntryChosen(ByVal Entry As CalendarEvent)
        For I As Integer = 0 To DayList.Items.Count - 1
            Dim Found As CalendarEvent = TryCast(DayList.Items(I), CalendarEvent)
            If Found IsNot Nothing AndAlso Found.Id = Entry.Id AndAlso Found.CalendarId = Entry.CalendarId Then DayList.SelectedIndex = I : Return
        Next
    End Sub

    Private Sub Grid_MonthStepped(ByVal By As Integer)
        StepMonth(By)
    End Sub

    ''' <summary>
    ''' Reads the calendar list once and shares it among the list, the grid and the notices; the
    ''' status text shows the last message Pulling stored.
    ''' </summary>
    Private Sub Repaint()
        If Grid Is Nothing Then Return
        Dim Calendars As List(Of CalendarInfo) = CalendarSink.Calendars()
        StatusLabel.Text = _Said
        FillList(Calendars)
        PaintMonth(Calendars)
        Noticed(Calendars)
    End Sub

    ''' <summary>
    ''' The grid always shows 42 cells, six weeks of seven days, from FirstCell, so events are
    ''' queried over that same span. The day panel is then refilled so it matches the events just
    ''' loaded.
    ''' </summary>
    Private Sub PaintMonth(Optional ByVal Calendars As List(Of CalendarInfo) = Nothing)
        If Grid Is Nothing Then Return
        If Calendars Is Nothing Then Calendars = CalendarSink.Calendars()
        Dim First As Date = CalendarLayout.FirstCell(_Month, FirstDay())
        Grid.SetMonth(_Month, Clock.Invoke().Date, FirstDay())
        Grid.SetEvents(CalendarSink.Events(First, First.AddDays(42), TimeZoneInfo.Local), Calendars.ToDictionary(Function(C) C.Id))
        Heading.Text = _Month.ToString("MMMM yyyy", Globalization.CultureInfo.CurrentCulture)
        FillDay(Grid.SelectedDay)
    End Sub

    ''' <summary>
    ''' The tooltip for a calendar row: local calendars, calendars whose engine is installed, and
    ''' calendars whose engine name no longer resolves.
    ''' </summary>
    Private Function SourceOf(ByVal Info As CalendarInfo) As String
        If Info.IsLocal Then Return "On this computer"
        Dim Engine As Engine_Base = Engine_Registry.Named(Info.Engine)
        Return If(Engine Is Nothing, "Source not installed", Engine.DisplayName)
    End Function

    ''' <summary>
    ''' True while FillList adds rows, because adding checked items can raise ItemChecked; without
    ''' it, each repaint would write SetShown back for every calendar.
    ''' </summary>
    Private Filling As Boolean = False

    ''' <summary>
    ''' Images and items are cleared together, so each row's ImageIndex is its own chip, and its Tag
    ''' holds the calendar Id that every list handler reads.
    ''' </summary>
    Private Sub FillList(ByVal Calendars As List(Of CalendarInfo))
        Filling = True
        Try
            CalendarList.Items.Clear()
            Swatches.Images.Clear()
            For Each Info As CalendarInfo In Calendars
                Dim Chip As New Bitmap(12, 12)
                Using Drawn As Graphics = Graphics.FromImage(Chip) : Drawn.Clear(Info.Background) : End Using
                Swatches.Images.Add(Chip)
                CalendarList.Items.Add(New ListViewItem(Info.Name) With {.Checked = Info.Shown, .ImageIndex = Swatches.Images.Count - 1, .Tag = Info.Id, .ToolTipText = SourceOf(Info)})
            Next
        Finally
            Filling = False
        End Try
    End Sub

    ''' <summary>
    ''' Persists the box, then repaints; only turning a calendar on can need new data, so only that
    ''' case calls EnsureCovered.
    ''' </summary>
    Private Sub CalendarList_ItemChecked(ByVal sender As Object, ByVal e As ItemCheckedEventArgs)
        If Filling Then Return
        CalendarSink.SetShown(CStr(e.Item.Tag), e.Item.Checked)
        PaintMonth()
        If e.Item.Checked Then EnsureCovered()
    End Sub

    ''' <summary>
    ''' Descending on AllDay puts all-day entries first (True after False, reversed), then timed
    ''' ones by start: a holiday, then 08:00, then 14:00. Details is cleared because the list loses
    ''' its selection.
    ''' </summary>
    Private Sub FillDay(ByVal Which As Date)
        DayHeading.Text = Which.ToString("dddd, MMMM d", Globalization.CultureInfo.CurrentCulture)
        DayList.Items.Clear()
        Details.Text = ""
        For Each Entry As CalendarEvent In EntriesOn(Which).OrderByDescending(Function(E) E.AllDay).ThenBy(Function(E) E.Start)
            DayList.Items.Add(Entry)
        Next
    End Sub

    ''' <summary>
    ''' Text is built when each item is drawn: in en-US, "All day  Holiday" or "9:00 AM  Standup".
    ''' </summary>
    Private Sub DayList_Format(ByVal sender As Object, ByVal e As ListControlConvertEventArgs)
        Dim Entry As CalendarEvent = TryCast(e.ListItem, CalendarEvent)
        If Entry IsNot Nothing Then e.Value = If(Entry.AllDay, "All day", Entry.Start.ToString("t", Globalization.CultureInfo.CurrentCulture)) & "  " & Entry.Title
    End Sub

    ''' <summary>
    ''' Edit and Delete are enabled only for events in a local calendar, with a tooltip explaining
    ''' why otherwise. The page button needs a non-local calendar whose engine has a non-empty
    ''' OpenLabel, and Join needs a JoinAddress.
    ''' </summary>
    Private Sub DayList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim Picked As CalendarEvent = TryCast(DayList.SelectedItem, CalendarEvent)
        Dim Owner As CalendarInfo = If(Picked Is Nothing, Nothing, CalendarSink.CalendarOf(Picked.CalendarId))
        Dim Mine As Boolean = Owner IsNot Nothing AndAlso Owner.IsLocal
        cmd_Edit.Enabled = Mine : cmd_Delete.Enabled = Mine
        Dim Reason As String = If(Picked Is Nothing OrElse Mine, "", "This calendar comes from its source and is read-only here.")
        Tips.SetToolTip(cmd_Edit, Reason) : Tips.SetToolTip(cmd_Delete, Reason)
        Dim Engine As Engine_Calendar = If(Owner Is Nothing OrElse Owner.IsLocal, Nothing, TryCast(Engine_Registry.Named(Owner.Engine), Engine_Calendar))
        cmd_OpenPage.Visible = Engine IsNot Nothing AndAlso Engine.OpenLabel <> ""
        cmd_OpenPage.Text = If(cmd_OpenPage.Visible, Engine.OpenLabel, "")
        cmd_Join.Visible = Picked IsNot Nothing AndAlso Picked.JoinAddress <> ""
        If Picked Is Nothing Then
            Details.Text = ""
            Return
        End If
        Dim [When] As String
        ' All-day or multi-day events show dates only: Start Mon 4 Mar with LastDay Wed 6 Mar
        ' gives "Mon Mar 4 - Wed Mar 6". A timed single-day event gives "Mon Mar 4, 9:00 AM -
        ' 10:00 AM" in en-US.
        If Picked.AllDay OrElse Picked.LastDay > Picked.Start.Date Then
            [When] = Picked.Start.ToString("ddd MMM d", Globalization.CultureInfo.CurrentCulture) & If(Picked.LastDay > Picked.Start.Date, " - " & Picked.LastDay.ToString("ddd MMM d", Globalization.CultureInfo.CurrentCulture), "")
        Else
            [When] = Picked.Start.ToString("ddd MMM d, ", Globalization.CultureInfo.CurrentCulture) & Picked.Start.ToString("t", Globalization.CultureInfo.CurrentCulture) & " - " & Picked.Finish.ToString("t", Globalization.CultureInfo.CurrentCulture)
        End If
        Dim Lines As New List(Of String) From {Picked.Title, [When]}
        If Owner IsNot Nothing Then Lines.Add(Owner.Name)
        If Picked.Place <> "" Then Lines.Add(Picked.Place)
        ' A multiline TextBox only breaks lines at CR LF, so bare line feeds in the notes are
        ' widened; a blank line separates the notes from the header lines.
        If Picked.Notes <> "" Then Lines.Add("") : Lines.Add(Picked.Notes.Replace(vbLf, vbCrLf))
        Details.Text = String.Join(vbCrLf, Lines)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the view is not on a form, so dialogs then open without an owner.
    ''' </summary>
    Private Function DialogOwner() As IWin32Window
        Try : Return Onscreen?.FindForm() : Catch ex As Exception : Return Nothing : End Try
    End Function

    Private Function Selected() As CalendarEvent
        Return TryCast(DayList.SelectedItem, CalendarEvent)
    End Function

    ''' <summary>
    ''' Makes sure one local calendar exists by creating one called "Calendar" when there is none.
    ''' The starter event runs from 09:00 to 10:00 on the selected day in the first local calendar.
    ''' </summary>
    Public Sub NewEvent()
        Dim Writable As List(Of CalendarInfo) = CalendarSink.Calendars().Where(Function(C) C.IsLocal).ToList()
        If Writable.Count = 0 Then
            CalendarSink.NewCalendar("Calendar")
            Writable = CalendarSink.Calendars().Where(Function(C) C.IsLocal).ToList()
        End If
        Dim Chosen As Date = SelectedDay.Date
        Dim Starter As New CalendarEvent With {.CalendarId = Writable(0).Id, .Start = Chosen.AddHours(9), .Finish = Chosen.AddHours(10)}
        Changed_(CalendarEventDialog.Asking.Invoke(DialogOwner(), Starter, Writable), Nothing)
    End Sub

    ''' <summary>
    ''' Only events in a local calendar can be edited. The dialog gets a copy, so the shown event
    ''' stays untouched unless the save succeeds, and Picked is passed so Changed_ can spot a move
    ''' between calendars.
    ''' </summary>
    Public Sub EditSelected()
        Dim Picked As CalendarEvent = Selected()
        If Picked Is Nothing Then Return
        Dim Owner As CalendarInfo = CalendarSink.CalendarOf(Picked.CalendarId)
        If Owner Is Nothing OrElse Not Owner.IsLocal Then Return
        Dim Writable As List(Of CalendarInfo) = CalendarSink.Calendars().Where(Function(C) C.IsLocal).ToList()
        Changed_(CalendarEventDialog.Asking.Invoke(DialogOwner(), Picked.Copy(), Writable), Picked)
    End Sub

    ''' <summary>
    ''' Nothing from the dialog means no change. The old event is deleted from its former calendar
    ''' only after the new one saved, so a failed save never removes the original.
    ''' </summary>
    Private Sub Changed_(ByVal Made As CalendarEvent, ByVal Was As CalendarEvent)
        If Made Is Nothing Then Return
        If Not CalendarSink.Save(Made, TimeZoneInfo.Local) Then Return
        If Was IsNot Nothing AndAlso Was.CalendarId <> Made.CalendarId Then CalendarSink.Delete(Was.CalendarId, Was.Id)
        Repaint()
    End Sub

    ''' <summary>
    ''' An empty title is shown as "(no title)"; the delete and the repaint both happen only when
    ''' confirmed.
    ''' </summary>
    Public Sub DeleteSelected()
        Dim Picked As CalendarEvent = Selected()
        If Picked Is Nothing Then Return
        Dim Owner As CalendarInfo = CalendarSink.CalendarOf(Picked.CalendarId)
        If Owner Is Nothing OrElse Not Owner.IsLocal Then Return
        If Confirm.Invoke(DialogOwner(), "Delete """ & If(Picked.Title = "", "(no title)", Picked.Title) & """?") Then CalendarSink.Delete(Picked.CalendarId, Picked.Id) : Repaint()
    End Sub

    ''' <summary>
    ''' Repaints first so the new calendar's row exists before BeginRename searches the list for its
    ''' Id.
    ''' </summary>
    Public Sub NewCalendar()
        Dim Made As CalendarInfo = CalendarSink.NewCalendar("Calendar")
        Repaint()
        BeginRename(Made.Id)
    End Sub

    ''' <summary>
    ''' Finds the row by the Id held in its Tag and starts editing the first match; a missing row
    ''' simply does nothing, and exceptions are swallowed.
    ''' </summary>
    Private Sub BeginRename(ByVal Id As String)
        Try
            For Each Item As ListViewItem In CalendarList.Items
                If CStr(Item.Tag) = Id Then Item.Selected = True : Item.BeginEdit() : Exit For
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rejects names that are empty or only spaces and calendars that are not local; otherwise the
    ''' name is trimmed, so "  Work " becomes "Work".
    ''' </summary>
    Public Function RenameCalendar(ByVal Id As String, ByVal NewName As String) As Boolean
        If String.IsNullOrWhiteSpace(NewName) Then Return False
        Dim Owner As CalendarInfo = CalendarSink.CalendarOf(Id)
        If Owner Is Nothing OrElse Not Owner.IsLocal Then Return False
        Return CalendarSink.Rename(Id, NewName.Trim())
    End Function

    ''' <summary>
    ''' An orphan is a calendar that is not local and whose engine name does not resolve in the
    ''' registry; an unknown Id is never an orphan.
    ''' </summary>
    Private Function IsOrphan(ByVal Id As String) As Boolean
        Dim Calendar As CalendarInfo = CalendarSink.CalendarOf(Id)
        Return Calendar IsNot Nothing AndAlso Not Calendar.IsLocal AndAlso Engine_Registry.Named(Calendar.Engine) Is Nothing
    End Function

    ''' <summary>
    ''' Local calendars and orphans can be deleted, each with its own question; a calendar from an
    ''' installed engine returns without asking. The Orphan flag is passed on to CalendarSink.
    ''' </summary>
    Public Sub DeleteCalendar(ByVal Id As String)
        Dim Calendar As CalendarInfo = CalendarSink.CalendarOf(Id)
        If Calendar Is Nothing Then Return
        Dim Orphan As Boolean = IsOrphan(Id)
        If Not Calendar.IsLocal AndAlso Not Orphan Then Return
        Dim Words As String = If(Orphan, "This calendar came from a source that is not installed on this computer. Remove its saved copy here and on your other PCs?", "Delete the calendar """ & Calendar.Name & """ and all its events?")
        If Confirm.Invoke(DialogOwner(), Words) Then CalendarSink.DeleteCalendar(Id, Orphan) : Repaint()
    End Sub

    ''' <summary>
    ''' Uses the same rules as CalendarList_BeforeLabelEdit and DeleteCalendar, so a menu item is
    ''' enabled exactly when its action would proceed.
    ''' </summary>
    Public Function CalendarMenu(ByVal Id As String) As ContextMenuStrip
        Dim Calendar As CalendarInfo = CalendarSink.CalendarOf(Id)
        Dim Menu As New ContextMenuStrip
        Menu.Items.Add(ItemMenu.Verb("Rename", Sub() BeginRename(Id), Calendar IsNot Nothing AndAlso Calendar.IsLocal, ""))
        Menu.Items.Add(ItemMenu.Verb("Delete Calendar...", Sub() DeleteCalendar(Id), Calendar IsNot Nothing AndAlso (Calendar.IsLocal OrElse IsOrphan(Id)), ""))
        Return Menu
    End Function

    Private Sub CalendarList_BeforeLabelEdit(ByVal sender As Object, ByVal e As LabelEditEventArgs)
        Dim Calendar As CalendarInfo = CalendarSink.CalendarOf(CStr(CalendarList.Items(e.Item).Tag))
        If Calendar Is Nothing OrElse Not Calendar.IsLocal Then e.CancelEdit = True
    End Sub

    ''' <summary>
    ''' A Nothing label means the edit ended without a new name. A rejected rename cancels so the
    ''' old text stays, and Repaint, which rebuilds every item, is handed to Later instead of
    ''' running inside the ListView's own edit event.
    ''' </summary>
    Private Sub CalendarList_AfterLabelEdit(ByVal sender As Object, ByVal e As LabelEditEventArgs)
        If e.Label Is Nothing Then Return
        If Not RenameCalendar(CStr(CalendarList.Items(e.Item).Tag), e.Label) Then e.CancelEdit = True
        Later(Sub() Repaint())
    End Sub

    ''' <summary>
    ''' Only a right-click on an item opens the menu; it is disposed through Later after Closed, not
    ''' inside the Closed handler.
    ''' </summary>
    Private Sub CalendarList_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        Dim Item As ListViewItem = CalendarList.GetItemAt(e.X, e.Y)
        If Item Is Nothing Then Return
        Dim Menu As ContextMenuStrip = CalendarMenu(CStr(Item.Tag))
        AddHandler Menu.Closed, Sub() Later(Sub() Menu.Dispose())
        Menu.Show(CalendarList, e.Location)
    End Sub

    ''' <summary>
    ''' The engine builds the page address, but it still goes through Open_, so only an absolute
    ''' https address is launched.
    ''' </summary>
    Private Sub cmd_OpenPage_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim Picked As CalendarEvent = Selected()
        If Picked Is Nothing Then Return
        Dim Owner As CalendarInfo = CalendarSink.CalendarOf(Picked.CalendarId)
        Dim Engine As Engine_Calendar = If(Owner Is Nothing, Nothing, TryCast(Engine_Registry.Named(Owner.Engine), Engine_Calendar))
        If Engine IsNot Nothing Then Open_(Engine.PageOf(Picked))
    End Sub

    ''' <summary>
    ''' The status text; Pulling replaces it only when at least one engine actually ran, so
    ''' otherwise the last status stays.
    ''' </summary>
    Private _Said As String = ""

    Public ReadOnly Property Said As String
        Get
            Return _Said
        End Get
    End Property

    ''' <summary>
    ''' Refreshing is set while the SyncNow loop runs. Ranging counts PullWanted runs still going,
    ''' and more than one can overlap because each Pause tick or immediate pull starts another.
    ''' </summary>
    Private Refreshing As Boolean = False

    Private Ranging As Integer = 0

    Public ReadOnly Property Busy As Boolean
        Get
            Return Refreshing OrElse Ranging > 0
        End Get
    End Property

    ''' <summary>
    ''' Sync requests that arrive during a pass are folded into one more pass; AgainForce is
    ''' combined with OR so a forced request is never lost to a later plain one.
    ''' </summary>
    Private Again As Boolean = False

    Private AgainForce As Boolean = False

    Private ReadOnly Aborting As New Threading.CancellationTokenSource()
    ''' <summary>
    ''' 5 * 60 * 1000 = 300000 ms, one non-forced sync every five minutes while visible; this is the
    ''' Windows Forms timer, so Tick runs on the UI thread.
    ''' </summary>
    Private ReadOnly Poll As New Timer With {.Interval = 5 * 60 * 1000}
    Private ReadOnly Pause As New Timer
    ''' <summary>
    ''' Wanted holds one pending range per engine, and a later request overwrites an earlier one.
    ''' Asked records when each engine and first-cell pair was last requested.
    ''' </summary>
    Private ReadOnly Wanted As New Dictionary(Of Engine_Calendar, Date())
    Private ReadOnly Asked As New Dictionary(Of String, Date)

    ''' <summary>
    ''' Visible only counts while neither the document nor its surface is disposed, so hidden or
    ''' torn-down views never start a sync.
    ''' </summary>
    Private ReadOnly Property Active As Boolean
        Get
            Dim Surface As Control = Onscreen
            Return Not IsDisposed AndAlso Surface IsNot Nothing AndAlso Not Surface.IsDisposed AndAlso Surface.Visible
        End Get
    End Property

    Public Sub Tick()
        If Active Then Started(SyncNow(False))
    End Sub

    ''' <summary>
    ''' Skips engines that are not Ready or that the sink already covers for the 42-day span. A key
    ''' such as Key plus "|2024-02-25" is not asked again until Engine_Base.RetryAfter has passed.
    ''' Pause is restarted each time, so with a 400 ms delay, three quick month steps 200 ms apart
    ''' lead to one pull 400 ms after the last step.
    ''' </summary>
    Private Sub EnsureCovered()
        If IsDisposed OrElse Onscreen Is Nothing Then Return
        Dim First As Date = CalendarLayout.FirstCell(_Month, FirstDay())
        Dim Last As Date = First.AddDays(42)
        For Each Engine As Engine_Calendar In Engines.ToList()
            If Engine.Standing() <> EngineStanding.Ready Then Continue For
            If CalendarSink.Covers(Engine.Key, First, Last) Then Continue For
            Dim AskKey As String = Engine.Key & "|" & First.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim LastAsked As Date
            If Asked.TryGetValue(AskKey, LastAsked) AndAlso Clock.Invoke() - LastAsked < Engine_Base.RetryAfter Then Continue For
            Asked(AskKey) = Clock.Invoke()
            Wanted(Engine) = New Date() {First, Last}
        Next
        If Wanted.Count = 0 Then Return
        If RangeDelayMs <= 0 Then Started(PullWanted()) Else Pause.Stop() : Pause.Interval = RangeDelayMs : Pause.Start()
    End Sub

    ''' <summary>
    ''' Pause acts as a one-shot timer: it stops itself before pulling.
    ''' </summary>
    Private Sub Pause_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Pause.Stop()
        Started(PullWanted())
    End Sub

    Private Rows As New List(Of String)

    ''' <summary>
    ''' Old rows are removed and disposed before rebuilding. An engine whose Notice throws is
    ''' skipped, and the "No calendars yet." row appears only when no engine posted a notice and
    ''' there are no calendars at all.
    ''' </summary>
    Private Sub Noticed(ByVal Calendars As List(Of CalendarInfo))
        Rows.Clear()
        For Each Control As Control In NoticePanel.Controls.Cast(Of Control)().ToList()
            NoticePanel.Controls.Remove(Control)
            Control.Dispose()
        Next
        Dim Owner As IWin32Window = Nothing
        Try : Owner = Onscreen?.FindForm() : Catch ex As Exception : End Try
        For Each Engine As Engine_Calendar In Engines
            Dim Note As EngineNotice = Nothing
            Try : Note = Engine.Notice(Owner) : Catch ex As Exception : End Try
            If Note IsNot Nothing Then AddRow(Note.Text, Note.Actions)
        Next
        If Rows.Count = 0 AndAlso Calendars.Count = 0 Then AddRow("No calendars yet.", New List(Of EngineVerb) From {New EngineVerb With {.Caption = "New Calendar", .Does = AddressOf NewCalendar}})
        NoticePanel.Visible = (Rows.Count > 0)
    End Sub

    ''' <summary>
    ''' Does is copied into a local so each button's lambda calls its own verb's action; a Nothing
    ''' action does nothing, and exceptions from the action are swallowed.
    ''' </summary>
    Private Sub AddRow(ByVal Text As String, ByVal Actions As IList(Of EngineVerb))
        Rows.Add(Text)
        Dim Row As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .BackColor = Color.LightYellow, .Padding = New Padding(6, 3, 6, 3)}
        Row.Controls.Add(New Label With {.Text = Text, .AutoSize = True, .Margin = New Padding(0, 6, 12, 0), .BackColor = Color.LightYellow})
        For Each Action As EngineVerb In Actions
            Dim Does As System.Action = Action.Does
            Dim Button As New Button With {.Text = Action.Caption, .AutoSize = True, .Enabled = Action.Enabled}
            If Action.Tip <> "" Then Tips.SetToolTip(Button, Action.Tip)
            AddHandler Button.Click, Sub(sender, e)
                                         Try
                                             If Does IsNot Nothing Then Does.Invoke()
                                         Catch ex As Exception
                                         End Try
                                     End Sub
            Row.Controls.Add(Button)
        Next
        NoticePanel.Controls.Add(Row)
    End Sub

    ''' <summary>
    ''' Lists every known engine, enabled or not, each with its own verbs as a submenu; the web item
    ''' goes through the shared Showing delegate.
    ''' </summary>
    Public Function SourcesMenu() As ContextMenuStrip
        Dim Menu As New ContextMenuStrip()
        Dim Owner As IWin32Window = Nothing
        Try : Owner = Onscreen?.FindForm() : Catch ex As Exception : End Try
        Menu.Items.Add(ItemMenu.Verb("New Calendar", Sub() NewCalendar(), True))
        Menu.Items.Add(New ToolStripSeparator)
        For Each Engine As Engine_Calendar In Engine_Registry.Known(Of Engine_Calendar)()
            Dim Item As New ToolStripMenuItem(Engine.DisplayName)
            For Each Action As EngineVerb In Engine.Verbs(Owner)
                Item.DropDownItems.Add(ItemMenu.Verb(Action.Caption, Action.Does, Action.Enabled, Action.Tip))
            Next
            Menu.Items.Add(Item)
        Next
        Menu.Items.Add(New ToolStripSeparator)
        Menu.Items.Add(ItemMenu.Verb("Google Calendar on the Web", Sub() Showing.Invoke(Me, "https://calendar.google.com/"), True))
        Return Menu
    End Function

    Private Sub cmd_Sources_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim Menu As ContextMenuStrip = SourcesMenu()
            AddHandler Menu.Closed, Sub() Later(Sub() Menu.Dispose())
            Menu.Show(cmd_Sources, New Point(0, cmd_Sources.Height))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A call made while a sync is running only sets Again, and AgainForce when forced, then
    ''' returns True at once without waiting. The running call loops until no new request came in: a
    ''' plain sync with one forced click during it runs a second, forced pass. Refreshing is reset
    ''' in Finally even when a pass throws.
    ''' </summary>
    Public Async Function SyncNow(ByVal Force As Boolean) As Task(Of Boolean)
        If IsDisposed Then Return False
        If Refreshing Then Again = True : AgainForce = AgainForce OrElse Force : Return True
        Refreshing = True
        Dim Result As Boolean = True
        Try
            Dim Pull As Boolean = Force
            Do
                ' Both flags are cleared before the await, so only requests that arrive during
                ' this pass schedule another one.
                Again = False : AgainForce = False
                Result = Await Pulling(Pull)
                If IsDisposed Then Return False
                Pull = AgainForce
            Loop While Again
        Catch ex As Exception
            Result = False
        Finally
            Refreshing = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Engines are refreshed one after another. Skipped or canceled reports are not counted, and Ok
    ''' or Partial count as success. If one engine fails offline and another fails for another
    ''' reason, both messages are shown joined by "  |  ".
    ''' </summary>
    Private Async Function Pulling(ByVal Force As Boolean) As Task(Of Boolean)
        Dim Said As New List(Of String)
        Dim Counted As Integer = 0
        Dim [Partial] As Boolean = False
        Dim AllOffline As Boolean = True
        For Each Engine As Engine_Calendar In Engines.ToList()
            If Engine.Standing() <> EngineStanding.Ready Then Continue For
            ' Passes today's date, the current time, the local time zone, the shared cancel token
            ' and the force flag.
            Dim Report As EngineReport = Await Engine.Refresh(Clock.Invoke().Date, Clock.Invoke(), TimeZoneInfo.Local, Aborting.Token, Force)
            If IsDisposed Then Return False
            If Report.Skipped OrElse Report.Canceled Then Continue For
            Counted += 1
            If Report.Ok OrElse Report.Partial Then
                If Report.Partial Then [Partial] = True
                Continue For
            End If
            Said.Add(Engine.DisplayName & ": " & If(Report.Trouble <> "", Report.Trouble, "could not update"))
            If Not Report.Offline Then AllOffline = False
        Next
        ' With no engine counted, _Said keeps its previous text; the "Offline" message needs every
        ' failing engine to report Offline.
        If Counted > 0 Then
            If Said.Count = 0 Then
                _Said = "Updated " & Clock.Invoke().ToString("t", Globalization.CultureInfo.CurrentCulture) & If([Partial], " (some calendars could not be read)", "")
            ElseIf AllOffline Then
                _Said = "Offline: showing the saved events."
            Else
                _Said = String.Join("  |  ", Said)
            End If
        End If
        ' The rescan and repaint happen even when every engine failed; the result is True whenever
        ' nothing failed, including when nothing ran.
        CalendarSink.Rescan()
        Ashore(Sub() Repaint())
        Return (Said.Count = 0)
    End Function

    ''' <summary>
    ''' Takes a snapshot and clears Wanted before awaiting, so EnsureCovered can queue new ranges
    ''' meanwhile. Each range is widened by a month on both sides: 25 Feb to 7 Apr is asked as 25
    ''' Jan to 7 May. Reports are not inspected, and an exception returns False without a repaint.
    ''' </summary>
    Private Async Function PullWanted() As Task(Of Boolean)
        Dim Asking As List(Of KeyValuePair(Of Engine_Calendar, Date())) = Wanted.ToList()
        Wanted.Clear()
        Ranging += 1
        Try
            For Each Item As KeyValuePair(Of Engine_Calendar, Date()) In Asking
                Dim First As Date = Item.Value(0)
                Dim Last As Date = Item.Value(1)
                Dim Result As EngineReport = Await Item.Key.PullRange(First.AddMonths(-1), Last.AddMonths(1), TimeZoneInfo.Local, Aborting.Token)
                If IsDisposed Then Return False
            Next
            CalendarSink.Rescan()
            Ashore(Sub() Repaint())
            Return True
        Catch ex As Exception
            Return False
        Finally
            Ranging -= 1
        End Try
    End Function

End Class
