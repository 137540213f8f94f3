Imports System.IO
Imports FenreVel
Imports MonoTorrent

<OpensFolders>
<OpensFiles>
<Opens(FileKind.Download)>
Public Class Document_Torrent
    Inherits Document_Base

    'The single table of torrent files.
    Private Rows As TorrentList

    'The words shown above the list.
    Private Notice As Label

    Private Bar As SuperToolStrip
    Private cmd_Download As ToolStripButton
    'The verb cmd_Download stands for right now; set by Tools and read by
    'Verb_Click, so the button says and does the same.
    Private Reading As Torrenting.Verbs = Torrenting.Verbs.Download
    Private cmd_Torrents As ToolStripButton

    'How many files download at once. Sits on the bar beside the download,
    'because that is where it acts.
    Private lbl_AtOnce As ToolStripLabel
    Private num_AtOnce As NumericUpDown
    Private host_AtOnce As ToolStripControlHost

    'The speeds, above the list.
    Private Graph As SpeedStrip
    'True while the box is being set from the engine's own number rather than
    'taken from the person, so the number never bounces back at them.
    Private SettingAtOnce As Boolean = False

    'Once a second; refreshes the listing.
    Private WithEvents Beat As New Timer With {.Interval = 1000}

    'What was opened. Folder is set when it is a download folder, Magnet
    'when it is a magnet link; Wanted is the torrent read from a torrent
    'file or found for a magnet link.
    Private Subject As String = ""
    Private Folder As String = ""
    Private Magnet As String = ""
    Private Wanted As Torrent = Nothing

    'The torrent's own bytes when Wanted was found for a magnet link, or
    'Nothing.
    Private WantedBytes As Byte() = Nothing

    'A torrent not yet downloading shows a preview of what is in it, built
    'once and kept; a file left out is remembered by its place in the file
    'list.
    Private Preview As Torrenting.Summary = Nothing
    Private ReadOnly Skips As New HashSet(Of Integer)

    'Counts the openings ever asked for, so a late answer for an earlier
    'one is dropped; see Quieten.
    Private Opening As Integer = 0

    'Cancels the search for what a magnet link holds.
    Private Asking As System.Threading.CancellationTokenSource = Nothing

    'Why there is nothing to show, or empty.
    Private Failed As String = ""

    'The file list as it stands, or Nothing when there is no list at all.
    Private _Summary As Torrenting.Summary = Nothing

    'The last tally, so TallyChanged is raised only when it changes.
    Private _Tally As String = ""

    'How many beats in a row the transfer is still, so that a quiet beat
    'can be skipped.
    Private Quiet As Integer = 0

    Private Shared ReadOnly Badged As New Dictionary(Of String, Image)(StringComparer.Ordinal)
    Private Shared BadgedVersion As Integer = -1

    Public Shared Function ClaimsFolder(FullPath As String) As Boolean
        Return TorrentFolder.IsDownloadFolder(FullPath)
    End Function

    Public Shared Function ClaimsFile(FullPath As String) As Boolean
        Return TorrentFolder.MagnetOf(FullPath) <> ""
    End Function

    Public Overrides Function FolderKindText() As String
        Return "Download"
    End Function

    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        Return "Files"
    End Function

    'A torrent does not save; its download writes the files as it goes.
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    Public Overrides Function Badge(Side As Integer) As Image
        Return TorrentFaces.TorrentFile(Side)
    End Function

    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then
            Return Nothing
        End If
        Try
            If Directory.Exists(FullPath) Then
                If Not ClaimsFolder(FullPath) Then
                    Return FileItem.ShellPicture(FullPath, Side, OrIcon)
                End If
                'A download folder gets the folder's own figure with a torrent
                'badge over it, one for a finished download and one for a
                'download still coming.
                Dim Figure As Image = DocumentFaces.Quick(New DirectoryInfo(FullPath), Side, "")
                Dim Held As Boolean = TorrentFolder.IsComplete(FullPath)
                ' The key holds only the side and whether the download is complete, so every
                ' download folder at one size and state shares one image, for example "32|here".
                Dim Key As String = $"{Side}|{If(Held, "here", "coming")}"
                ' Badged and BadgedVersion are shared by every instance and are read and reset
                ' together under this lock.
                SyncLock Badged
                    ' When DocumentFaces.Version moves on, every cached image is thrown away and
                    ' made again.
                    If BadgedVersion <> DocumentFaces.Version Then
                        Badged.Clear()
                        BadgedVersion = DocumentFaces.Version
                    End If
                    Dim Hit As Image = Nothing
                    If Badged.TryGetValue(Key, Hit) Then Return Hit
                    Dim Made As Image = If(Held, TorrentFaces.OverlaidMagnet(Figure), TorrentFaces.Overlaid(Figure))
                    Badged(Key) = Made
                    Return Made
                End SyncLock
            End If
            If TorrentFolder.MagnetOf(FullPath) <> "" Then
                Return TorrentFaces.Magnet(Side)
            End If
            If TorrentFolder.IsTorrentFile(FullPath) Then Return TorrentFaces.TorrentFile(Side)
        Catch ex As Exception
        End Try
        ' Reached for any path not handled above and after any exception, so a thumbnail is always
        ' asked of the shell as a last resort.
        Return FileItem.ShellPicture(FullPath, Side, OrIcon)
    End Function

    '---------------------------------------------------------- commands --

    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        With Declared.Document_Commands
            ' The entry appears only off the bar, for a single item that Verb_For answers. Refresh
            ' sets its words from the same state.
            .Add_With("Download", AddressOf Run_Verb, Function(S) Not S.On_Bar AndAlso S.Single_ AndAlso Verb_For(S) IsNot Nothing).Refresh =
                Sub(S, Made)
                    Dim state As Torrenting.VerbState = Verb_For(S)
                    Made.Caption = state.Label
                    Made.Enabled = state.Enabled
                    Made.Tip = SuperToolStrip.Composed(state.Tip, If(state.Enabled, "", state.Why))
                End Sub
        End With
    End Sub

    'What the Download verb is right now and what would answer it, read
    'beside one file; the bar above calls the same Tools, so the menu and
    'the button say and do the same.
    Private Shared Function Verb_For(S As Menu_Selection) As Torrenting.VerbState
        Return S.Known(Of Torrenting.VerbState)("Document_Torrent.Verb",
                                    Function()
                                        If Directory.Exists(S.First) Then
                                            ' A folder that is not a download folder gets no verb,
                                            ' so the entry is hidden.
                                            Return If(ClaimsFolder(S.First), Torrenting.VerbFor(Torrenting.Describe(S.First)), Nothing)
                                        End If
                                        If Not TorrentFolder.IsTorrentFile(S.First) AndAlso TorrentFolder.MagnetOf(S.First) = "" Then Return Nothing
                                        Dim Parent As String = Path.GetDirectoryName(S.First)
                                        ' The download makes a folder beside the file, so the
                                        ' file's parent must be writable. A path with no parent
                                        ' cannot download.
                                        Dim CanDownload As Boolean = Parent IsNot Nothing AndAlso ShellFiles.CanModify(Parent)
                                        Return New Torrenting.VerbState With {.Enabled = CanDownload,
                                                                   .Tip = If(CanDownload, "Make a folder for these files beside this one and fetch them into it.",
                                                                             "The folder this is in cannot be written to, so there is no place for the download.")}
                                    End Function)
    End Function

    'The verb run from a menu, beside the file it was asked for.
    Private Shared Async Sub Run_Verb(S As Menu_Selection)
        Try
            ' A Nothing from Verb_For throws here and is swallowed, so nothing runs.
            Select Case Verb_For(S).Verb
                Case Torrenting.Verbs.Accept
                    Await Torrenting.AcceptAsync(S.First, S.Owner)
                Case Torrenting.Verbs.Pause
                    Await Torrenting.PauseAsync(S.First, S.Owner)
                Case Else
                    Await Torrenting.DownloadAsync(S.First, S.Owner, Nothing, Nothing, Nothing)
            End Select
        Catch ex As Exception
        End Try
        Try
            ' S.Changed is called whatever the verb's outcome, even after an error.
            S.Changed()
        Catch ex As Exception
        End Try
    End Sub

    '------------------------------------------------------------ display --

    Protected Overrides Function BuiltDisplay() As Control
        Dim Surface As New DocumentSurface
        Rows = New TorrentList With {.Dock = DockStyle.Fill, .ShowChecks = True, .DragsOut = True}
        Notice = New Label With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 28, .TextAlign = ContentAlignment.MiddleLeft,
                                 .Padding = New Padding(12, 0, 0, 0), .ForeColor = Color.DimGray, .BackColor = SystemColors.Window,
                                 .Font = New Font("Segoe UI", 9.5F), .Visible = False}
        Graph = New SpeedStrip With {.Dock = DockStyle.Top, .Visible = False}
        Surface.Controls.Add(Rows)
        Surface.Controls.Add(Graph)
        Surface.Controls.Add(Notice)
        AddHandler Rows.DoubleClick, AddressOf Rows_DoubleClick
        AddHandler Rows.RenameAsked, AddressOf Rows_RenameAsked
        AddHandler Rows.ChecksChanged, AddressOf Rows_ChecksChanged
        AddHandler Rows.SelectedIndexChanged, Sub() RaiseTallyChanged()
        Rows.ContextMenuStrip = New ContextMenuStrip
        AddHandler Rows.ContextMenuStrip.Opening, AddressOf RowMenu_Opening
        Bar = New SuperToolStrip With {.AutoSize = True, .GripStyle = ToolStripGripStyle.Hidden, .BackColor = Color.Transparent, .Padding = New Padding(2, 0, 0, 0)}
        Bar.Renderer = New ToolBarRenderer With {.Corner = 6}
        cmd_Download = New ToolStripButton("Download") With {.Name = "Download", .DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler cmd_Download.Click, Sub() Verb_Click()
        Bar.Items.Add(cmd_Download)
        Bar.SetTip(cmd_Download, "Fetch these files into a folder.")
        lbl_AtOnce = New ToolStripLabel("Files at once") With {.Margin = New Padding(10, 1, 2, 2)}
        ' 0 means every file at once; 3 is only the starting figure until Drawn reads the engine's
        ' own number.
        num_AtOnce = New TypedBox With {.Minimum = 0, .Maximum = 99, .Value = 3, .Width = 48, .TextAlign = HorizontalAlignment.Right}
        host_AtOnce = New ToolStripControlHost(num_AtOnce) With {.Name = "FilesAtOnce", .AutoSize = False, .Size = New Size(54, 24),
                                                                 .Margin = New Padding(0, 1, 2, 1)}
        AddHandler num_AtOnce.ValueChanged, AddressOf AtOnce_Changed
        ' Leave, LostFocus, Validated and Enter all settle the typed text, so a half-typed entry
        ' is put right however the person leaves the box.
        AddHandler num_AtOnce.Leave, AddressOf AtOnce_Typed
        AddHandler num_AtOnce.LostFocus, AddressOf AtOnce_Typed
        AddHandler num_AtOnce.Validated, AddressOf AtOnce_Typed
        AddHandler num_AtOnce.KeyDown, AddressOf AtOnce_Key
        Bar.Items.Add(lbl_AtOnce)
        Bar.Items.Add(host_AtOnce)
        Bar.SetTip(host_AtOnce, "How many files are fetched at once; the rest wait their turn. A file that is asked for but getting nothing does not count, so another is started in its place. 0 fetches them all together.")
        Bar.SetTip(lbl_AtOnce, "How many files are fetched at once; the rest wait their turn. A file that is asked for but getting nothing does not count, so another is started in its place. 0 fetches them all together.")
        cmd_Torrents = New ToolStripButton("Torrents") With {.Name = "Torrents", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Alignment = ToolStripItemAlignment.Right}
        ' Opens the list of every download as an ordinary file.
        AddHandler cmd_Torrents.Click, Sub() RaiseActivated(New FileItem(Torrenting.ListFile()))
        Bar.Items.Add(cmd_Torrents)
        Bar.SetTip(cmd_Torrents, "See every download at once.")
        Return Surface
    End Function

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    Protected Overrides Sub Displayed()
        Try
            Beat.Start()
        Catch ex As Exception
        End Try
    End Sub

    '--------------------------------------------------------- putting away --

    Public Overrides Sub Quieten()
        Try
            Beat.Stop()
        Catch ex As Exception
        End Try
        'A search still waiting for its answer is no longer wanted.
        Try
            If Asking IsNot Nothing Then Asking.Cancel()
        Catch ex As Exception
        End Try
        'Any answer still on its way belongs to an opening that is over.
        Opening += 1
    End Sub

    Protected Overrides Sub Dispose(Disposing As Boolean)
        If Disposing Then
            ' Quieten runs first so the beat is stopped and any search is cancelled before they
            ' are disposed.
            Quieten()
            Try
                Beat.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Asking IsNot Nothing Then Asking.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(Disposing)
    End Sub

    '------------------------------------------------------------ the beat --

    Private Sub Beat_Tick(sender As Object, e As EventArgs) Handles Beat.Tick
        Try
            ' A torrent that is neither running nor failed is refreshed only on every third beat,
            ' so a still download is read about every three seconds instead of every second. With
            ' no summary yet, or after a failure, every beat refreshes, so an arriving file list
            ' or a changed error shows within a second.
            If _Summary IsNot Nothing AndAlso Not _Summary.Running AndAlso _Summary.Phase <> Torrenting.Phases.Failed Then
                Quiet += 1
                If Quiet < 3 Then Return
            End If
            ' Reset only after a refresh, so the count starts again from zero after each quiet
            ' refresh.
            Quiet = 0
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    '------------------------------------------------------------ showing --

    Public Sub Refresh()
        If Rows Is Nothing OrElse Rows.IsDisposed OrElse IsDisposed Then Return
        Dim Seen As Torrenting.Summary = Nothing
        Try
            If Folder <> "" Then
                Seen = Torrenting.Describe(Folder)
                ' Failed is set only here and when opening. A folder whose .torrent is missing
                ' keeps this reason while Seen stays Nothing.
                If Seen Is Nothing Then Failed = "This folder has no .torrent in it, so there is no list of files to show."
            ElseIf Wanted IsNot Nothing Then
                ' Built once and reused on every beat. Only ChooseFiles or a new opening clear it,
                ' and then it is built again with the current Skips.
                If Preview Is Nothing Then Preview = Torrenting.Preview(Wanted, "", Skips)
                Seen = Preview
            End If
        Catch ex As Exception
            ' A throw leaves Failed as it was, so the notice falls back to the last reason or to
            ' "Opening...".
            Seen = Nothing
        End Try
        _Summary = Seen
        'The download folder, for dragging rows out of the list.
        Rows.DragFrom = Folder
        Rows.Show(If(Seen Is Nothing, New List(Of Torrenting.RowInfo), Seen.Rows))
        Say(WordsOver(Seen))
        Tools(Seen)
        Drawn(Seen)
        Dim This As String = TallyOf(Seen)
        ' TallyChanged is raised only when the text differs from the last tally, not on every
        ' beat.
        If This <> _Tally Then
            _Tally = This
            RaiseTallyChanged()
        End If
    End Sub

    'What the words over the list should say.
    Private Function WordsOver(Seen As Torrenting.Summary) As String
        If Seen IsNot Nothing Then
            ' A failure is reported before an empty list, so a failed torrent with no rows still
            ' says why it stopped.
            If Seen.Phase = Torrenting.Phases.Failed Then Return "The download stopped: " & If(Seen.Problem = "", "the engine reported an error.", Seen.Problem)
            If Seen.Rows.Count = 0 Then Return "There are no files in this torrent."
            Return Seen.Notice
        End If
        If Failed <> "" Then Return Failed
        If Magnet <> "" Then Return "Finding out what is in it..."
        Return "Opening..."
    End Function

    Private Sub Say(Words As String)
        If Notice Is Nothing OrElse Notice.IsDisposed Then Return
        Notice.Text = Words
        Notice.Visible = (Words <> "")
    End Sub

    'The words over the list, or empty when none are shown.
    Public ReadOnly Property NoticeWords As String
        Get
            Return If(Notice IsNot Nothing AndAlso Notice.Visible, Notice.Text, "")
        End Get
    End Property

    'The list of files as it is now being shown.
    Public ReadOnly Property ListShown As TorrentList
        Get
            Return Rows
        End Get
    End Property

    'The one button there is; ButtonReads says which verb it stands for.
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

    'The bar itself.
    Public ReadOnly Property ToolStrip As SuperToolStrip
        Get
            Return Bar
        End Get
    End Property

    'The file list as it stands: which files there are, which are wanted,
    'how each is doing and what the torrent is doing.
    Public ReadOnly Property Shown As Torrenting.Summary
        Get
            Return _Summary
        End Get
    End Property

    'The folder this torrent leaves its files in, or empty when it has none.
    Public ReadOnly Property DownloadFolder As String
        Get
            Return Folder
        End Get
    End Property

    'The speeds, drawn.
    Public ReadOnly Property SpeedShown As SpeedStrip
        Get
            Return Graph
        End Get
    End Property

    'The box in which the person says how many files download at once.
    Public ReadOnly Property AtOnceBox As NumericUpDown
        Get
            Return num_AtOnce
        End Get
    End Property

    'The button that opens the list of every download.
    Public ReadOnly Property TorrentsTool As ToolStripButton
        Get
            Return cmd_Torrents
        End Get
    End Property

    Private Sub Drawn(Seen As Torrenting.Summary)
        Try
            ' The graph and the files-at-once box only apply once there is a download folder and a
            ' summary to read.
            Dim Going As Boolean = (Folder <> "" AndAlso Seen IsNot Nothing)
            If Graph IsNot Nothing Then
                If Graph.Visible <> Going Then Graph.Visible = Going
                If Going Then
                    Dim Speeds As SpeedSeries = Torrenting.Speeds(Folder)
                    If Not Object.ReferenceEquals(Graph.Series, Speeds) Then Graph.Series = Speeds
                    Graph.Feed()
                End If
            End If
            If host_AtOnce IsNot Nothing Then
                host_AtOnce.Enabled = Going
                lbl_AtOnce.Enabled = Going
                Bar.SetReason(host_AtOnce, If(Going, "", "the files have not been given a folder yet"))
                ' The engine's number is not pushed into the box while the person is in it, so
                ' their typing is not overwritten. The value is clamped to the box's 0 to 99.
                If Going AndAlso Not num_AtOnce.Focused AndAlso num_AtOnce.Value <> Seen.FilesAtOnce Then
                    SettingAtOnce = True
                    Try
                        num_AtOnce.Value = Math.Max(num_AtOnce.Minimum, Math.Min(num_AtOnce.Maximum, Seen.FilesAtOnce))
                    Finally
                        SettingAtOnce = False
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    'The engine takes the new number at once.
    Private Sub AtOnce_Changed(sender As Object, e As EventArgs)
        ' SettingAtOnce keeps the engine's own number from being sent back to it. Without a folder
        ' there is no download to set.
        If SettingAtOnce OrElse Folder = "" Then Return
        Try
            Torrenting.SetFilesAtOnce(Folder, CInt(num_AtOnce.Value))
        Catch ex As Exception
        End Try
    End Sub

    'What is left in the box when the person is done typing is settled into
    'a number.
    Private Sub AtOnce_Typed(sender As Object, e As EventArgs)
        If SettingAtOnce Then Return
        Dim Box As TypedBox = TryCast(num_AtOnce, TypedBox)
        If Box IsNot Nothing Then Box.Settle()
    End Sub

    Private Sub AtOnce_Key(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.Handled = True
        e.SuppressKeyPress = True
        AtOnce_Typed(sender, e)
    End Sub

    'The bar's Download button: which verb it stands for, its words and
    'whether it can be pressed.
    Private Sub Tools(Seen As Torrenting.Summary)
        If Bar Is Nothing Then Return
        Dim state As Torrenting.VerbState = Torrenting.VerbFor(Seen)
        ' The reason is replaced only when there is no summary. A magnet whose list is still
        ' coming gets a different reason from one that failed.
        If Seen Is Nothing Then state.Why = If(Magnet <> "" AndAlso Failed = "", "The list of files has not arrived yet.", "There is no torrent to download.")
        ' While a download is being accepted, the button is disabled whatever verb VerbFor chose.
        If Folder <> "" AndAlso Torrenting.IsAccepting(Folder) Then
            state.Enabled = False
            state.Why = "It is being accepted."
        End If
        ' Stored so Verb_Click does the verb the button's words name, even if the summary changes
        ' between the refresh and the click.
        Reading = state.Verb
        If cmd_Download.Text <> state.Label Then cmd_Download.Text = state.Label
        Bar.SetTip(cmd_Download, state.Tip)
        Bar.SetReason(cmd_Download, If(state.Enabled, "", state.Why))
        cmd_Download.Enabled = state.Enabled
    End Sub

    Public Overrides ReadOnly Property Tally As String
        Get
            Return _Tally
        End Get
    End Property

    'How many files are wanted, how much of the whole is done, what the
    'torrent is doing, how fast it goes and how long is left.
    Public Shared Function TallyOf(Seen As Torrenting.Summary) As String
        If Seen Is Nothing Then Return ""
        Dim Parts As New List(Of String)
        ' Example: 5 rows with 3 wanted reads "3 files (2 unchecked)"; 1 of 1 reads "1 file".
        Parts.Add(Seen.FilesWanted & If(Seen.FilesWanted = 1, " file", " files") & If(Seen.FilesWanted < Seen.Rows.Count, $" ({Seen.Rows.Count - Seen.FilesWanted} unchecked)", ""))
        Dim Len As Long = Seen.TotalLength
        Dim Done As Long = Seen.TotalDone
        ' An empty or zero-length torrent reads 100%. Otherwise the figure is floored and held at
        ' 99 until every byte is done, so a nearly finished download never reads 100% early.
        ' Example: Done 999,999 of Len 1,000,000 gives 99.9999, floored to 99; Done 1,000,000
        ' gives 100%.
        Parts.Add(If(Len <= 0, "100%", If(Done >= Len, "100%", $"{Math.Min(99, CInt(Math.Floor(Done * 100.0 / Len)))}%")) & " of " & TorrentList.SizeText(Len))
        Select Case Seen.Phase
            Case Torrenting.Phases.Paused
                Parts.Add("paused")
            Case Torrenting.Phases.WaitingForConnection
                Parts.Add("waiting for " & Seen.WaitingFor)
            Case Torrenting.Phases.Checking
                Parts.Add("checking what is here")
            Case Torrenting.Phases.Sharing
                Parts.Add("sharing")
            Case Torrenting.Phases.Complete
                Parts.Add("done")
            Case Torrenting.Phases.SharingEnded
                Parts.Add("shared")
        End Select
        If Seen.DownBytesPerSecond >= 1 Then Parts.Add(TorrentList.SpeedText(Seen.DownBytesPerSecond) & " down")
        If Seen.UpBytesPerSecond >= 1 Then Parts.Add(TorrentList.SpeedText(Seen.UpBytesPerSecond) & " up")
        If Seen.Eta.HasValue Then Parts.Add(RateTracker.Said(Seen.Eta) & " left")
        Return String.Join(", ", Parts)
    End Function

    'The one verb the button stands for, as Tools last set it.
    Private Sub Verb_Click()
        ' Anything but Pause or Accept starts a download.
        Select Case Reading
            Case Torrenting.Verbs.Pause : Pause_Click()
            Case Torrenting.Verbs.Accept : Accept_Click()
            Case Else : Download_Click()
        End Select
    End Sub

    'Ticks in the list choose or leave out the files they stand for.
    Private Sub Rows_ChecksChanged(Affected As List(Of Torrenting.RowInfo), Checked As Boolean)
        Try
            If _Summary Is Nothing Then Return
            ' Checked rows are matched to the summary by name, ignoring case. A name that is not
            ' found gives -1 and is dropped.
            Dim Pick As List(Of Integer) = Affected.Select(Function(R) _Summary.Rows.FindIndex(Function(O) String.Equals(O.Name, R.Name, StringComparison.OrdinalIgnoreCase))) _
                                                   .Where(Function(I) I >= 0).ToList
            ChooseFiles(Pick, Checked)
        Catch ex As Exception
        End Try
    End Sub

    'A choice goes to the engine at once while there is a download folder;
    'before that it is kept with the preview.
    Public Sub ChooseFiles(Indexes As IEnumerable(Of Integer), Checked As Boolean)
        Try
            ' With a download folder, the choice goes straight to the engine. Without one, Skips
            ' keeps the choice by the file's place in the list until the download starts.
            If Folder <> "" Then
                Torrenting.SetSkipped(Folder, Indexes, Not Checked)
            Else
                For Each I In Indexes
                    If Checked Then Skips.Remove(I) Else Skips.Add(I)
                Next
                'The preview is built again with the new choice.
                Preview = Nothing
            End If
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    Public Function ChosenIndexes() As List(Of Integer)
        If _Summary Is Nothing OrElse Rows Is Nothing Then Return New List(Of Integer)
        Return Rows.RowsChosen.Select(Function(R) _Summary.Rows.FindIndex(Function(O) String.Equals(O.Name, R.Name, StringComparison.OrdinalIgnoreCase))) _
                              .Where(Function(I) I >= 0).Distinct.OrderBy(Function(I) I).ToList
    End Function

    'The menu's Download entry, for the selected files or for all of them.
    Private Function DownloadMenuItem() As ToolStripMenuItem
        Dim Picks As List(Of Integer) = ChosenIndexes()
        Dim Everything As List(Of Integer) = Enumerable.Range(0, _Summary.Rows.Count).ToList
        Dim Selected As ToolStripMenuItem = DownloadChoice("Selected", Picks, "Choose one or more files first.", "the selected files")
        Dim AllOf As ToolStripMenuItem = DownloadChoice("All", Everything, "There are no files.", "every file")
        Dim Branch As New ToolStripMenuItem("Download")
        Branch.DropDownItems.Add(Selected)
        Branch.DropDownItems.Add(AllOf)
        Return Branch
    End Function

    'A tick shows whether all, some or none of these files are wanted;
    'clicking turns them all on, or all off when all were wanted.
    Private Function DownloadChoice(Caption As String, Indexes As List(Of Integer), WhenNone As String, Words As String) As ToolStripMenuItem
        ' Indexes must come from the current _Summary; DownloadMenuItem reads _Summary without a
        ' check, and its caller checks it first.
        Dim WishedHere As Integer = (From I In Indexes Where Not _Summary.Rows(I).Skipped).Count
        ' Counts as wanted only when there is at least one file and every one is wanted. An empty
        ' choice is never wanted, and its item is disabled.
        Dim Wished As Boolean = (Indexes.Count > 0 AndAlso WishedHere = Indexes.Count)
        Dim Some As Boolean = (WishedHere > 0 AndAlso WishedHere < Indexes.Count)
        Dim Say As String = If(Indexes.Count = 0, WhenNone, If(Wished, "Stop fetching " & Words & ".", "Fetch " & Words & "."))
        ' Wanted in full turns them all off; some or none turns them all on.
        Dim Item As ToolStripMenuItem = ItemMenu.Verb(Caption, Sub() ChooseFiles(Indexes, Not Wished), Indexes.Count > 0, Say)
        Item.CheckOnClick = False
        Item.CheckState = If(Wished, CheckState.Checked, If(Some, CheckState.Indeterminate, CheckState.Unchecked))
        Return Item
    End Function

    Private Sub Rows_DoubleClick(sender As Object, e As EventArgs)
        Try
            Dim Row As Torrenting.RowInfo = Rows.RowsChosen.FirstOrDefault
            ' Only a row that is complete and whose file exists is opened.
            If Row Is Nothing OrElse Not Row.Complete OrElse Not File.Exists(Row.FullPath) Then Return
            RaiseActivated(New FileItem(Row.FullPath))
        Catch ex As Exception
        End Try
    End Sub

    'The list's own menu, built each time it opens.
    Private Sub RowMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Try
            Dim Menu As ContextMenuStrip = CType(sender, ContextMenuStrip)
            Menu.Items.Clear()
            Dim Picked As Torrenting.RowInfo = Rows.RowsChosen.FirstOrDefault
            ' The Download branch needs both rows and a summary, because DownloadMenuItem reads
            ' _Summary.
            If Rows.Items.Count > 0 AndAlso Not _Summary Is Nothing Then Menu.Items.Add(DownloadMenuItem)
            If Picked Is Nothing Then
                ' A menu with nothing in it is not opened.
                If Menu.Items.Count = 0 Then e.Cancel = True
                Return
            End If
            If Menu.Items.Count > 0 Then Menu.Items.Add(New ToolStripSeparator)
            Dim Path As String = Picked.FullPath
            Dim Finished As Boolean = File.Exists(Path)
            'A file still arriving sits under its name with ".!mt" added.
            Dim Arriving As String = Path & ".!mt"
            ' While a file is still arriving, Show in File Explorer points at its ".!mt" file
            ' instead.
            Dim Tagged As Boolean = (Not Finished AndAlso File.Exists(Arriving))
            Menu.Items.Add(ItemMenu.Verb("Open", Sub() RaiseActivated(New FileItem(Path)), Finished AndAlso Picked.Complete, If(Finished AndAlso Picked.Complete, "", "The file has not all arrived yet.")))
            Menu.Items.Add(ItemMenu.Verb("Show in File Explorer", Sub() ItemMenu.ShowInExplorer(If(Finished, Path, Arriving)),
                                        Finished OrElse Tagged, ""))
            Menu.Items.Add(ItemMenu.Verb("Rename", Sub() Rows.BeginRename, Folder <> "", If(Folder <> "", "Call the file something else; it goes on arriving under the new name.", "The files have not been given a folder yet.")))
        Catch ex As Exception
            e.Cancel = True
        End Try
    End Sub

    'A rename asked for inside the list goes to the engine with the new name.
    Private Async Sub Rows_RenameAsked(Row As Torrenting.RowInfo, NewText As String)
        Try
            If _Summary Is Nothing Then Return
            If Folder = "" Then
                Torrenting.Say.Invoke("Did not rename " & Row.Name & ": the files have not been given a folder yet.", True)
                Return
            End If
            ' A row that is no longer in the current summary gives -1, and nothing is renamed.
            Dim Index As Integer = _Summary.Rows.IndexOf(Row)
            If Index < 0 Then Return
            Dim Leaf As String = If(NewText, "").Trim
            ' A row's name may carry a folder inside the torrent, such as "Season 1\ep1.mkv". When
            ' the typed name repeats that same folder, the folder is cut off so only the leaf goes
            ' to the engine. "Season 1\ep01.mkv" and "ep01.mkv" both give "ep01.mkv". The folder
            ' match ignores case.
            Dim Slash As Integer = Row.Name.LastIndexOf("\"c)
            Dim Inside As String = If(Slash >= 0, Row.Name.Substring(0, Slash + 1), "")
            Dim Tail As String = If(Inside <> "" AndAlso Leaf.StartsWith(Inside, StringComparison.OrdinalIgnoreCase), Leaf.Substring(Inside.Length), Leaf)
            ' A non-empty answer is the reason the rename did not happen.
            Dim Why As String = Torrenting.RenameFile(Folder, Index, Tail)
            If Why <> "" Then Torrenting.Say.Invoke("Did not rename " & Row.Name & ": " & Why, True)
            ' The refresh below runs only after this wait, and it also runs when the rename failed
            ' or threw.
            Await Torrenting.Settled()
        Catch ex As Exception
        End Try
        Try
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    'A number box that, once the person is done typing, puts back its own
    'value when what is typed is not a whole number.
    Public NotInheritable Class TypedBox
        Inherits NumericUpDown

        Public Sub Settle()
            Try
                ValidateEditText()
                Dim Ignore As Integer
                ' ValidateEditText runs first so a valid number in the text becomes the value. If
                ' the text is still not a whole number in the current culture, the box shows its
                ' value again.
                If Not Integer.TryParse(Text.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.CurrentCulture, Ignore) Then
                    Text = Convert.ToInt32(MyBase.Value).ToString
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class

    'Starts the download; a torrent that gets a new folder opens that folder.
    Private Async Sub Download_Click()
        Try
            ' Disabled during the call; the Refresh at the end lets Tools decide whether it comes
            ' back on.
            cmd_Download.Enabled = False
            Dim Seen As Torrenting.DownloadResult = Await Torrenting.DownloadAsync(If(Folder <> "", Folder, Subject), Rows, Wanted, WantedBytes,
                                                                        If(Folder = "", Skips.ToList, Nothing))
            ' Only a first start, from a file or magnet with no folder yet, opens the new folder.
            ' The Return skips the Refresh because another view takes over.
            If Seen.Folder <> "" AndAlso Folder = "" AndAlso Not IsDisposed Then
                RaiseActivated(New FileItem(Seen.Folder))
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    'Stops getting the files for the time being; the files stay where they are.
    Private Async Sub Pause_Click()
        Try
            cmd_Download.Enabled = False
            Await Torrenting.PauseAsync(Folder, Rows)
        Catch ex As Exception
        End Try
        Try
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    'Accepts the download; once accepted, its folder is opened.
    Private Async Sub Accept_Click()
        Try
            cmd_Download.Enabled = False
            Dim Seen As Torrenting.AcceptResult = Await Torrenting.AcceptAsync(Folder, Rows)
            ' An accepted download opens its folder and skips the Refresh below; a refused one
            ' refreshes in place.
            If Seen.Accepted AndAlso Not IsDisposed Then
                RaiseActivated(New FileItem(Seen.Folder))
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    '------------------------------------------------------------ opening --

    Protected Overrides Async Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        ' Each opening takes a new number. Any answer that arrives carrying an older number is
        ' dropped, here and in FindOut. Quieten also moves the number on, so an answer arriving
        ' after Quieten is dropped too.
        Opening += 1
        Dim Mine As Integer = Opening
        Subject = ""
        Folder = ""
        Magnet = ""
        Wanted = Nothing
        WantedBytes = Nothing
        Preview = Nothing
        Skips.Clear()
        Failed = ""
        _Summary = Nothing
        ' Shell items and nameless items show a notice instead of a list, and still count as
        ' opened.
        If NewItem Is Nothing OrElse NewItem.IsShellItem OrElse String.IsNullOrEmpty(NewItem.FullName) Then
            Failed = "There is nothing here."
            Refresh()
            Return True
        End If
        Subject = NewItem.FullName
        ' A download folder is checked first, so a path that is a download folder is never treated
        ' as a magnet link or a torrent file.
        Folder = TorrentFolder.FolderOf(Subject)
        If Folder <> "" Then
            Refresh()
            Return True
        End If
        Magnet = TorrentFolder.MagnetOf(Subject)
        If Magnet <> "" Then
            'What the link holds is asked for in the background.
            FindOut(Mine)
            Refresh()
            Return True
        End If
        If Not TorrentFolder.IsTorrentFile(Subject) Then
            Failed = "This is neither a torrent file nor a magnet link."
            Refresh()
            Return True
        End If
        'The torrent file is read away from the window.
        Dim Source As String = Subject
        Wanted = Await Task.Run(Function() Torrenting.Recipe(Source))
        ' A newer opening or a disposed view makes this answer stale; it is dropped without
        ' touching the fields.
        If Mine <> Opening OrElse IsDisposed Then Return True
        If Wanted Is Nothing Then Failed = "This is not a torrent file this program can read."
        Refresh()
        Return True
    End Function

    'Asks what a magnet link holds; an answer for an opening that is over
    'is dropped.
    Private Async Function FindOut(Mine As Integer) As Task
        Try
            ' Only one search runs at a time; starting a new one cancels the previous one.
            If Asking IsNot Nothing Then Asking.Cancel()
            Asking = New System.Threading.CancellationTokenSource
            Dim Seen As KeyValuePair(Of Torrent, Byte()) = Await Torrenting.FindOutAsync(Magnet, Asking.Token)
            ' Checked after the await, because Quieten or a new opening may have come while the
            ' search ran.
            If Mine <> Opening OrElse IsDisposed Then Return
            If Seen.Key Is Nothing Then
                Failed = If(Torrenting.HeldWhy() <> "", Torrenting.HeldWhy(), "Nobody has said what is in it. Open it again to ask once more.")
            Else
                Wanted = Seen.Key
                WantedBytes = Seen.Value
            End If
            Refresh()
        Catch ex As Exception
        End Try
    End Function

End Class
