Imports FenreVel

''' <summary>The document view of the torrents: one row a torrent, with the
''' speed of the data across them, read from Torrenting.</summary>
<OpensFiles()>
Partial Public Class Document_Torrents
    Inherits Document_Base

    Private Rows As TorrentList
    Private Notice As Label
    Private Graph As SpeedStrip
    Private Bar As SuperToolStrip
    Private cmd_Download As ToolStripButton

    ' Whichever verb the Download button does now: Download, or Pause while
    ' something is going.
    Private Reading As Torrenting.Verbs = Torrenting.Verbs.Download

    ' True while a verb started from the bar's button is still running.
    Private Working As Boolean = False

    ' Ticks once a second while this page is shown; stopped by Quieten.
    Private WithEvents Beat As New Timer With {.Interval = 1000}

    ' The torrents of the last fetch and the tally made from them.
    Private _All As New List(Of Torrenting.Summary)
    Private _Tally As String = ""

    ' Counts the beats in a row on which nothing was running: under three, only
    ' the speed graph is fed; at three, the list is fetched again.
    Private Quiet As Integer = 0

    ''' <summary>True when FullPath is the known torrents file.</summary>
    Public Shared Function ClaimsFile(FullPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FullPath) Then Return False
            ' GetFullPath lets different spellings of the same path match, and the compare ignores
            ' case. It can throw on a malformed path, which then claims nothing.
            Return String.Equals(IO.Path.GetFullPath(FullPath),
                                 IO.Path.GetFullPath(Torrenting.KnownPath),
                                 StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        Return "Torrents"
    End Function

    ''' <summary>
    ''' Nothing here is edited, so the page is never dirty and saving only reports success.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    Protected Overrides Function BuiltDisplay() As Control
        Dim Page As New DocumentSurface

        ' The torrents themselves, one per row.
        Rows = New TorrentList With {.Dock = DockStyle.Fill, .ShowFiles = True}

        ' A slim line of text, shown only when there is something to say.
        Notice = New Label With {.Dock = DockStyle.Top, .AutoSize = False,
            .Height = 28, .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(12, 0, 0, 0),
            .ForeColor = Color.DimGray, .BackColor = SystemColors.Window,
            .Font = New Font("Segoe UI", 9.5F), .Visible = False}

        ' The down and up speeds of all of them, fed on every beat.
        Graph = New SpeedStrip With {.Dock = DockStyle.Top}
        Graph.Series = Torrenting.Speeds("")

        ' The order of adding sets the layout. Docking runs from the last control added to the
        ' first, so Notice takes the top edge, Graph sits under it, and Rows, added first, fills
        ' what is left.
        Page.Controls.Add(Rows)
        Page.Controls.Add(Graph)
        Page.Controls.Add(Notice)

        AddHandler Rows.DoubleClick, AddressOf Rows_DoubleClick
        AddHandler Rows.KeyDown, AddressOf Rows_KeyDown
        AddHandler Rows.SelectedIndexChanged, Sub() RaiseTallyChanged()
        AddHandler Rows.RenameAsked, AddressOf Rows_RenameAsked
        Rows.ContextMenuStrip = New ContextMenuStrip
        AddHandler Rows.ContextMenuStrip.Opening,
            AddressOf RowMenu_Opening

        ' The bar holds one button: Download, or Pause while something is going.
        Bar = New SuperToolStrip With {.AutoSize = True,
            .GripStyle = ToolStripGripStyle.Hidden, .BackColor = Color.Transparent,
            .Padding = New Padding(2, 0, 0, 0),
            .Renderer = New ToolBarRenderer With {.Corner = 6}}
        cmd_Download = New ToolStripButton("Download") With {.Name = "Download",
            .DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler cmd_Download.Click, AddressOf Verb_Click
        Bar.Items.Add(cmd_Download)
        Bar.SetTip(cmd_Download, "Fetch the files of every download that is not going.")

        Return Page
    End Function

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    Protected Overrides Sub Displayed()
        Try
            ' Removing before adding keeps the handler from being joined twice.
            Beat.Start()
            RemoveHandler Torrenting.ListChanged, AddressOf List_Changed
            AddHandler Torrenting.ListChanged, AddressOf List_Changed
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub Quieten()
        Try
            Beat.Stop()
            ' ListChanged is reached through Torrenting itself, so a handler left joined would
            ' keep this page refreshing after it is hidden.
            RemoveHandler Torrenting.ListChanged, AddressOf List_Changed
        Catch ex As Exception
        End Try
    End Sub

    ' The list changed in Torrenting: refresh, on the list's own thread.
    Private Sub List_Changed()
        Try
            If Rows Is Nothing OrElse Rows.IsDisposed Then Return
            If Rows.IsHandleCreated AndAlso Rows.InvokeRequired Then
                ' BeginInvoke is used rather than Invoke, so the thread raising ListChanged does
                ' not wait for the refresh.
                Rows.BeginInvoke(New Action(Sub() Refresh()))
            Else
                Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Quieten runs first, so the timer is stopped and the handler is gone before the timer
            ' is disposed.
            Quieten()
            Try
                Beat.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        Torrenting.HearRenames()
        Refresh()
        Return Task.FromResult(True)
    End Function

    ''' <summary>
    ''' Running is judged from the last fetch. While nothing runs, the list is fetched only on every
    ''' third beat, about every three seconds, and the beats in between only feed the graph. Quiet
    ''' starts over after every fetch.
    ''' </summary>
    Private Sub Beat_Tick(sender As Object, e As EventArgs) Handles Beat.Tick
        Try
            If Not _All.Any(Function(S) S.Running) Then
                Quiet += 1
                If Quiet < 3 Then
                    Graph.Feed()
                    Return
                End If
            End If
            Quiet = 0
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Fetches every torrent from Torrenting again and updates the
    ''' rows, the speed graph, the notice, the button and the tally.</summary>
    Public Sub Refresh()
        ' Refresh can arrive late, through BeginInvoke or after an awaited verb, when the page is
        ' already gone.
        If Rows Is Nothing OrElse Rows.IsDisposed OrElse IsDisposed Then Return
        Dim Reason As String
        ' A failed fetch leaves an empty list, which also shows the nothing-is-downloading notice.
        Try
            _All = Torrenting.Everything()
        Catch ex As Exception
            _All = New List(Of Torrenting.Summary)
        End Try

        Rows.Show(_All.Select(Function(S) Torrenting.RowOf(S)).ToList())

        Graph.Feed()

        Say(If(_All.Count = 0,
               "Nothing is being downloaded. Choose Download on a .torrent file " &
               "or a magnet link to begin.", ""))

        Tools()
        Reason = TallyOf(_All)
        ' The tally is raised only when its words change, so a refresh each second does not raise
        ' it each time.
        If Reason <> _Tally Then _Tally = Reason : RaiseTallyChanged()
    End Sub

    Private Sub Say(Words As String)
        If Notice Is Nothing OrElse Notice.IsDisposed Then Return
        Notice.Text = Words
        Notice.Visible = (Words <> "")
    End Sub

    Public ReadOnly Property NoticeWords As String
        Get
            If Notice IsNot Nothing AndAlso Notice.Visible Then Return Notice.Text
            Return ""
        End Get
    End Property
    Public ReadOnly Property ListShown As TorrentList
        Get
            Return Rows
        End Get
    End Property
    Public ReadOnly Property Shown As IReadOnlyList(Of Torrenting.Summary)
        Get
            Return _All
        End Get
    End Property
    Public ReadOnly Property SpeedShown As SpeedStrip
        Get
            Return Graph
        End Get
    End Property
    Public ReadOnly Property DownloadTool As ToolStripButton
        Get
            Return cmd_Download
        End Get
    End Property
    Public ReadOnly Property ButtonReads As Torrenting.Verbs
        Get
            Return Reading
        End Get
    End Property

    Private Sub Tools()
        If Bar Is Nothing Then Return
        Dim Running As Boolean = _All.Any(Function(S) S.Running)
        Dim Downloadable As Boolean = _All.Any(
            Function(S) Not S.Running AndAlso S.Phase <> Torrenting.Phases.Complete AndAlso S.Phase <> Torrenting.Phases.SharingEnded)
        Dim Done As Boolean = _All.Any(
            Function(S) S.Phase = Torrenting.Phases.Complete OrElse
                        S.Phase = Torrenting.Phases.Sharing OrElse S.Phase = Torrenting.Phases.SharingEnded)
        ' A running torrent wins, and the button then reads Pause and is enabled unless a verb from
        ' the bar is still running. Otherwise
        ' it downloads, enabled only when some torrent is not running and is neither Complete nor
        ' SharingEnded. A Sharing torrent that is not running still counts.
        If Running Then
            ' Verb_Click goes by Reading, not by the text, so the two must be set together.
            Reading = Torrenting.Verbs.Pause
            cmd_Download.Text = "Pause"
            Bar.SetTip(cmd_Download, "Stop fetching the files of every download that is going.")
            Bar.SetReason(cmd_Download, "")
            cmd_Download.Enabled = Not Working
        Else
            Reading = Torrenting.Verbs.Download
            cmd_Download.Text = "Download"
            Bar.SetTip(cmd_Download, "Fetch the files of every download that is not going.")
            ' The reason is checked in order: an empty list first, then any finished torrent, then
            ' the rest.
            Bar.SetReason(cmd_Download,
                If(Downloadable, "",
                   If(_All.Count = 0, "there are no downloads",
                   If(Done, "every download has all it needs: choose Accept Downloads on one to finish with it",
                                "none of them has anything left to fetch"))))
            cmd_Download.Enabled = Downloadable AndAlso Not Working
        End If
    End Sub

    Public Overrides ReadOnly Property Tally As String
        Get
            Return _Tally
        End Get
    End Property

    ''' <summary>The words on a torrents page's tally.</summary>
    Public Shared Function TallyOf(All As IList(Of Torrenting.Summary)) As String
        ' For example, three torrents with one running at 2048 bytes a second down and none up
        ' give "3 torrents, 1 going, " then the speed text and " down", then the time left if
        ' LongestEta has one. Speeds under one byte a second are left out, and one torrent reads
        ' "1 torrent".
        If All Is Nothing OrElse All.Count = 0 Then Return ""
        Dim Words As New List(Of String) From {All.Count.ToString() & If(All.Count = 1, " torrent", " torrents")}
        Dim Going As Integer = All.Where(Function(S) S.Running).Count()
        If Going > 0 Then Words.Add(Going.ToString() & " going")
        Dim DownSpeed As Double = All.Sum(Function(S) S.DownBytesPerSecond)
        Dim UpSpeed As Double = All.Sum(Function(S) S.UpBytesPerSecond)
        If DownSpeed >= 1 Then Words.Add(TorrentList.SpeedText(DownSpeed) & " down")
        If UpSpeed >= 1 Then Words.Add(TorrentList.SpeedText(UpSpeed) & " up")
        Dim Remaining As TimeSpan? = Torrenting.LongestEta(All)

        If Remaining.HasValue Then Words.Add(RateTracker.Said(Remaining) & " left")
        Return String.Join(", ", Words)
    End Function

    ' ==========================================================================
    '  THE LIST'S VERBS - DOUBLE CLICK, ENTER AND THE MENUS, AND THE BUTTON ON
    '  THE BAR.
    ' ==========================================================================

    Private Sub Verb_Click()
        If Reading = Torrenting.Verbs.Pause Then
            PauseAll_Click()
        Else
            DownloadAll_Click()
        End If
    End Sub
    Private Sub GoInto(Row As Torrenting.RowInfo)
        Try
            ' A folder that no longer exists opens nothing.
            If Row Is Nothing OrElse Not IO.Directory.Exists(Row.FullPath) Then Return
            RaiseActivated(New FileItem(Row.FullPath))
        Catch ex As Exception
        End Try
    End Sub

    ' Double click and Enter open the chosen torrent's folder.
    Private Sub Rows_DoubleClick(sender As Object, e As EventArgs)
        GoInto(Rows.RowsChosen.FirstOrDefault())
    End Sub
    Private Sub Rows_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso Not e.Control AndAlso Not e.Alt Then
            ' Marking the key handled and suppressed keeps the list from acting on the Enter
            ' itself.
            e.Handled = True : e.SuppressKeyPress = True
            GoInto(Rows.RowsChosen.FirstOrDefault())
        End If
    End Sub

    ' The row menu is built anew each time it opens, for the chosen torrent.
    Private Sub RowMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Try
            Dim Menu As ContextMenuStrip = CType(sender, ContextMenuStrip)
            ' Items from the last opening are dropped first, or they would pile up.
            Menu.Items.Clear()
            Dim Row As Torrenting.RowInfo = Rows.RowsChosen.FirstOrDefault()
            ' With no chosen row the menu is not shown at all.
            If Row Is Nothing Then e.Cancel = True : Return

            Dim Folder As String = Row.FullPath
            ' About is Nothing when no fetched summary has this folder, and VerbFor is given it as
            ' is.
            Dim About As Torrenting.Summary = _All.FirstOrDefault(Function(S) String.Equals(S.Folder, Folder, StringComparison.OrdinalIgnoreCase))
            Dim Has As Torrenting.VerbState = Torrenting.VerbFor(About)

            ' Row and Folder are taken when the menu opens, so each item acts on that torrent even
            ' if the choice changes before a click.
            Menu.Items.Add(ItemMenu.Verb("Open", Sub() GoInto(Row), True,
                                         "Look at this torrent's files."))

            ' The verb the torrent's state allows now.
            Menu.Items.Add(ItemMenu.Verb(Has.Label, Sub() VerbOne(Has.Verb, Folder),
                                         Has.Enabled, SuperToolStrip.Composed(Has.Tip,
                                                                              If(Has.Enabled, "", Has.Why))))
            Menu.Items.Add(New ToolStripSeparator())
            Menu.Items.Add(ItemMenu.Verb("Open Folder", Sub() ItemMenu.ShowInExplorer(Folder), True,
                                         "Show the folder in File Explorer."))
            Menu.Items.Add(ItemMenu.Verb("Rename", Sub() Rows.BeginRename(), True,
                                         "Call the torrent's folder something else; it goes on downloading under the new name."))
            Menu.Items.Add(ItemMenu.Verb("Remove from the List", Sub() RemoveOne(Folder), True,
                                         "Stop and forget this download. The folder and the files in it stay where they are."))
        Catch ex As Exception
            e.Cancel = True
        End Try
    End Sub

    Private Sub VerbOne(Verb As Torrenting.Verbs, Where As String)
        Select Case Verb
            Case Torrenting.Verbs.Pause : PauseOne(Where)
            Case Torrenting.Verbs.Accept : AcceptOne(Where)
            ' Any verb but Pause or Accept downloads.
            Case Else : DownloadOne(Where)
        End Select
    End Sub
    Private Async Sub DownloadAll_Click()
        ' The button stays off while the verb runs, so a second click can't start it again.
        ' Refresh then sets it back through Tools from the new state.
        Working = True
        cmd_Download.Enabled = False
        Try
            Await Torrenting.StartAllAsync(Rows)
        Catch ex As Exception
        End Try
        Working = False
        ' An Async Sub has no caller to catch for it, so anything Refresh threw here would go
        ' unhandled. The verbs below wrap it for the same reason.
        Try : Refresh() : Catch : End Try
    End Sub
    Private Async Sub PauseAll_Click()
        Working = True
        cmd_Download.Enabled = False
        Try
            Await Torrenting.PauseAllAsync(Rows)
        Catch ex As Exception
        End Try
        Working = False
        Try : Refresh() : Catch : End Try
    End Sub
    Private Async Sub Rows_RenameAsked(Row As Torrenting.RowInfo, NewText As String)
        ' The list asked for a new name: rename the folder, then wait for
        ' Torrenting to settle before the list is fetched again.
        Try
            Dim Words As String = If(NewText, "").Trim()
            ' Nothing is renamed when the name is blank after trimming or unchanged. The compare
            ' is ordinal, so a change of case alone still renames. The list is fetched again
            ' either way.
            If Words <> "" AndAlso Not String.Equals(Words, Row.Name, StringComparison.Ordinal) Then
                ItemMenu.Renamed(Row.FullPath, Words, Nothing, Nothing)
                Await Torrenting.Settled()
            End If
        Catch ex As Exception
        End Try
        Try : Refresh() : Catch : End Try
    End Sub

    Private Async Sub AcceptOne(Where As String)
        Try
            Await Torrenting.AcceptAsync(Where, Rows)
        Catch ex As Exception
        End Try
        Try : Refresh() : Catch : End Try
    End Sub

    Private Async Sub DownloadOne(Where As String)
        Try
            Await Torrenting.DownloadAsync(Where, Rows, Nothing, Nothing, Nothing)
        Catch ex As Exception
        End Try
        Try : Refresh() : Catch : End Try
    End Sub

    Private Async Sub PauseOne(Where As String)
        Try
            Await Torrenting.PauseAsync(Where, Rows)
        Catch ex As Exception
        End Try
        Try : Refresh() : Catch : End Try

    End Sub

    Private Async Sub RemoveOne(Where As String)
        Try
            Await Torrenting.RemoveFromListAsync(Where, Rows)
        Catch ex As Exception
        End Try
        Try : Refresh() : Catch : End Try
    End Sub

End Class
