' Handles the per-folder view preferences and the column layout of a folder window. Watched mode,
' extension visibility and column widths are kept in Folder_Settings for the current folder. A
' change is saved, pushed to other open views of the same folder, and followed by a re-navigation.
' When a save fails, the value is held in the Unwritten fields and reapplied by Unforgotten until
' the settings folder changes. ChooseColumns picks the shown columns, RebuildHeaders lays them
' out, and width drags are saved after the Keeper timer fires.
Option Explicit On
Option Infer Off
Option Strict On

Imports FenreVel

Partial Public Class Document_Folder
    Inherits Document_Base


    ''' <summary>
    ''' Any failure constructing or reading the settings counts as not hiding. The "Hide" text
    ''' matches WatchedShows.Hide.ToString(), which WatchedIn writes.
    ''' </summary>
    Public Shared Function HidingWatched(FolderPath As String) As Boolean
        Try
            Return New Folder_Settings(FolderPath).WatchedMode() = "Hide"
        Catch
            Return False
        End Try
    End Function

    Public Shared Function HideWatchedIn(FolderPath As String, Hide As Boolean) As Boolean
        Return WatchedIn(FolderPath, If(Hide, WatchedShows.Hide, WatchedShows.All))
    End Function

    ''' <summary>
    ''' The views are snapshotted under the Listing lock and filtered to those showing FolderPath,
    ''' comparing case-insensitively and ignoring one trailing separator style. For example,
    ''' "C:\Docs\" matches "c:\docs". The settings are saved before any view changes. A failed save
    ''' returns False and leaves every view untouched.
    ''' </summary>
    Public Shared Function WatchedIn(FolderPath As String, Mode As WatchedShows) As Boolean 'Sets the whole folder's watched mode, and tells every view of it
        Dim Found As New List(Of Document_Folder)
        SyncLock Listing
            Found = Listing.ToList()
        End SyncLock
        Found.RemoveAll(Function(F) F.CurrentFolder Is Nothing OrElse Not String.Equals(F.CurrentFolder.FullName.TrimEnd(IO.Path.DirectorySeparatorChar), FolderPath.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase))
        Try
            Dim Settings As New Folder_Settings(FolderPath)
            Settings.SetWatchedMode(Mode.ToString())
            If Not Settings.Save() Then Return False
        Catch
            Return False
        End Try
        SayWatchedChanged(FolderPath)
        For Each Listed As Document_Folder In Found
            Try
                ' The folder is checked again because a view may have been disposed or navigated
                ' away after the snapshot. Each view's own WatchedShown setter skips views already
                ' in Mode.
                If Not Listed.IsDisposed AndAlso Listed.CurrentFolder IsNot Nothing AndAlso String.Equals(Listed.CurrentFolder.FullName.TrimEnd(IO.Path.DirectorySeparatorChar), FolderPath.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then Listed.WatchedShown = Mode
            Catch

            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' Setting False only reverts Hide to All. A view in Only mode stays in Only.
    ''' </summary>
    Public Property HideWatched As Boolean 'The old, two-state watched shortcut: on hides the watched
        Get
            Return _Watched = WatchedShows.Hide
        End Get
        Set(Hide As Boolean)
            If Hide Then
                Me.WatchedShown = WatchedShows.Hide
            ElseIf _Watched = WatchedShows.Hide Then
                Me.WatchedShown = WatchedShows.All
            End If
        End Set
    End Property

    Private Function WatchedMenu() As ToolStripMenuItem
        Return WatchedChoices(Function() _Watched, Sub(Mode) Me.WatchedShown = Mode)
    End Function

    ''' <summary>
    ''' The three items appear in the order Only, Hide, All, and each carries its mode in Tag. Check
    ''' marks are computed once here and then recomputed from Now on every DropDownOpening. This
    ''' keeps them correct when the mode changed through another menu or another view.
    ''' </summary>
    Public Shared Function WatchedChoices(Now As Func(Of WatchedShows), Pick As Action(Of WatchedShows)) As ToolStripMenuItem
        Dim Heading As New ToolStripMenuItem("Watched")
        For Each Choice As KeyValuePair(Of String, WatchedShows) In {New KeyValuePair(Of String, WatchedShows)("Only", WatchedShows.Only), New KeyValuePair(Of String, WatchedShows)("Hide", WatchedShows.Hide), New KeyValuePair(Of String, WatchedShows)("All", WatchedShows.All)}
            Dim Item As New ToolStripMenuItem(Choice.Key) With {.Tag = Choice.Value, .Checked = Now() = Choice.Value}
            AddHandler Item.Click, Sub() Pick(Choice.Value)
            Heading.DropDownItems.Add(Item)
        Next
        AddHandler Heading.DropDownOpening, Sub()
                                                For Each Item As ToolStripMenuItem In Heading.DropDownItems
                                                    Item.Checked = Now() = CType(Item.Tag, WatchedShows)
                                                Next
                                            End Sub
        Return Heading
    End Function

    Public Property WatchedShown As WatchedShows
        Get
            Return _Watched
        End Get
        Set(Mode As WatchedShows)
            If _Watched = Mode Then Exit Property
            _Watched = Mode
            If Settings IsNot Nothing Then
                Settings.SetWatchedMode(Mode.ToString())
                Recorded(Settings.Save(), Nothing, Nothing, Mode, Nothing)
            End If
            If CurrentFolder IsNot Nothing Then SayWatchedChanged(CurrentFolder.FullName)
            If CurrentFolder IsNot Nothing Then NavigateTo(CurrentFolder.FullName, False, False, False)
        End Set
    End Property

    ''' <summary>
    ''' Pending values belong to the folder SettingsFolder() names. Moving to a different one
    ''' discards everything held for the old folder. A null argument leaves that preference's
    ''' pending value as it was, so several failed saves accumulate. The notice is shown once per
    ''' folder until the pending state is cleared.
    ''' </summary>
    Private Sub Unsaved(Hidden As Boolean?, Extensions As Boolean?, Watched As WatchedShows?, Flat As Boolean?)
        If CurrentFolder Is Nothing Then Exit Sub
        If Not String.Equals(Unwritten, SettingsFolder(), StringComparison.OrdinalIgnoreCase) Then
            Unwritten = SettingsFolder()
            UnwrittenHidden = Nothing
            UnwrittenExtensions = Nothing
            UnwrittenWatched = Nothing
            UnwrittenFlat = Nothing
            UnwrittenSaid = False
        End If
        If Hidden IsNot Nothing Then UnwrittenHidden = Hidden
        If Extensions IsNot Nothing Then UnwrittenExtensions = Extensions
        If Watched IsNot Nothing Then UnwrittenWatched = Watched
        If Flat IsNot Nothing Then UnwrittenFlat = Flat
        If UnwrittenSaid Then
            Exit Sub 'Said once is enough; a folder that will not write, will not write
        End If
        UnwrittenSaid = True
        SuperMessages.MsgBox(New IO.DirectoryInfo(Unwritten).Name & " cannot be written to, so it cannot remember this. It will look this way until you leave it.", "Folder", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' A failed save is passed on to Unsaved. A successful save for the same folder clears all
    ''' pending values, because the settings now hold them.
    ''' </summary>
    Private Sub Recorded(Took As Boolean, Optional Hidden As Boolean? = Nothing, Optional Extensions As Boolean? = Nothing, Optional Watched As WatchedShows? = Nothing, Optional Flat As Boolean? = Nothing)
        If Not Took Then
            Unsaved(Hidden, Extensions, Watched, Flat)
        ElseIf CurrentFolder IsNot Nothing AndAlso String.Equals(Unwritten, SettingsFolder(), StringComparison.OrdinalIgnoreCase) Then
            Unwritten = ""
            UnwrittenHidden = Nothing
            UnwrittenExtensions = Nothing
            UnwrittenWatched = Nothing
            UnwrittenFlat = Nothing
            UnwrittenSaid = False

        End If
    End Sub

    ''' <summary>
    ''' The backing fields are written directly, not the properties, so restoring neither saves
    ''' again nor triggers a navigation.
    ''' </summary>
    Private Sub Unforgotten() 'Dig back the unsaved preferences, if still meant for this folder; otherwise forget them
        If CurrentFolder IsNot Nothing AndAlso String.Equals(Unwritten, SettingsFolder(), StringComparison.OrdinalIgnoreCase) Then
            If UnwrittenHidden IsNot Nothing Then _ShowHidden = CBool(UnwrittenHidden)
            If UnwrittenExtensions IsNot Nothing Then _ShowExtensions = CBool(UnwrittenExtensions)
            If UnwrittenWatched IsNot Nothing Then _Watched = CType(UnwrittenWatched, WatchedShows)
            If UnwrittenFlat IsNot Nothing Then _Flat = CBool(UnwrittenFlat)
        Else
            Unwritten = ""
            UnwrittenHidden = Nothing
            UnwrittenExtensions = Nothing
            UnwrittenWatched = Nothing
            UnwrittenFlat = Nothing
            UnwrittenSaid = False

        End If
    End Sub

    Public Property ShowExtensions As Boolean
        Get
            Return _ShowExtensions
        End Get
        Set(Show As Boolean)
            If _ShowExtensions = Show Then Exit Property
            _ShowExtensions = Show
            If Settings IsNot Nothing Then
                ' A value equal to the general setting is stored as Nothing, which removes this
                ' folder's override. After that, PreferencesChanged lets later general changes
                ' reach the folder.
                Settings.SetShowExtensions(If(Show <> ExtensionsUnsaid(), New Boolean?(Show), Nothing))
                Recorded(Settings.Save(), Nothing, Show, Nothing, Nothing)
            End If
            If CurrentFolder IsNot Nothing Then NavigateTo(CurrentFolder.FullName, False, False, False)
        End Set
    End Property

    ''' <summary>
    ''' Brings a folder without its own extensions choice in line with the general setting,
    ''' re-navigating only when the value actually changes. Errors are swallowed.
    ''' </summary>
    Private Sub PreferencesChanged()
        Try
            If IsDisposed OrElse Settings Is Nothing OrElse CurrentFolder Is Nothing Then Exit Sub
            If Settings.ShowExtensions() IsNot Nothing OrElse UnwrittenExtensions IsNot Nothing Then Exit Sub 'Set for this folder, so the general setting does not reach it
            Dim General As Boolean = ExtensionsUnsaid()
            If General = _ShowExtensions Then Exit Sub
            _ShowExtensions = General
            NavigateTo(CurrentFolder.FullName, False, False, False)
        Catch
        End Try
    End Sub

    Private Sub ThemeChanged()
        Try
            If IsDisposed OrElse CurrentFolder Is Nothing Then Exit Sub
            Dim Fol As String = CurrentFolder.FullName
            ' Only mailbox, basket, PIM folders, or a folder whose last path part is "Mail"
            ' refresh here.
            If Mailboxes.IsMailbox(Fol) OrElse Mailboxes.BasketOf(Fol).HasValue OrElse Mailboxes.IsPimFolder(Fol) OrElse String.Equals(IO.Path.GetFileName(Fol.TrimEnd(IO.Path.DirectorySeparatorChar)), "Mail", StringComparison.OrdinalIgnoreCase) Then
                RefreshView() 'Mail views follow the theme
            End If
        Catch
        End Try
    End Sub

    Private Sub FacesChanged()
        ' The disposal and folder checks run inside the delegate, so they see the state at the
        ' moment it executes.
        Ashore(Sub()
                   Try
                       If IsDisposed OrElse CurrentFolder Is Nothing Then Exit Sub
                       RefreshView()
                   Catch
                   End Try
               End Sub)
    End Sub

    ''' <summary>
    ''' With hidden items shown, every entry passes. Otherwise mail bookkeeping entries, unlisted
    ''' entries and entries with the Hidden attribute are dropped. An entry whose attributes cannot
    ''' be read is treated as not worth showing.
    ''' </summary>
    Private Function Worth(Entry As IO.FileSystemInfo) As Boolean
        If _ShowHidden Then Return True
        Try
            If _MailRoot <> "" AndAlso Mailboxes.Bookkeeping(Entry.Name, String.Equals(_MailRoot, CurrentFolder.FullName.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)) Then Return False
            If Unlisted(Entry) Then Return False
            Return Not Entry.Attributes.HasFlag(IO.FileAttributes.Hidden)
        Catch
            Return False
        End Try
    End Function

    Private Sub ChooseColumns(Everything As List(Of IO.FileSystemInfo))
        Dim There As New HashSet(Of FileKind)
        For Each Item As IO.FileSystemInfo In Everything
            There.Add(FileKinds.KindOf(Item.FullName, TypeOf Item Is IO.DirectoryInfo))
        Next
        ' Kinds are sorted by their numeric value, so the same mix of files always yields the same
        ' order.
        Present = There.OrderBy(Function(K) CInt(K)).ToList()
        Possible = FolderColumns.RelevantFor(Present).Where(AddressOf Answerable).ToList()
        If _FlatOn Then Possible.Insert(0, FolderColumns.FlatFolder)
        ' The requested column keys come from the first non-empty source among: the folder's own
        ' settings, the stored look, the mailbox set, and the defaults for the kinds present.
        Dim Asked As List(Of String) = Settings.Columns()
        If Asked.Count = 0 Then
            Dim OnFile As FolderLook = Looks(CurrentFolder.FullName)
            If OnFile IsNot Nothing AndAlso OnFile.Columns IsNot Nothing Then Asked = OnFile.Columns.ToList()
            If Asked.Count = 0 Then Asked = Mailboxes.ColumnsFor(CurrentFolder.FullName) 'The built-in set for a special folder like this one
            If Asked.Count = 0 Then Asked = FolderColumns.DefaultsFor(Present)
        End If
        ' Shown columns keep the order of Possible, not the order of the request list.
        Showing = Possible.Where(Function(C) Asked.Contains(C.Key)).ToList()
        ' In flat mode the folder column is forced to the front unless the settings hide it. It
        ' was also added to Possible above so it can be chosen.
        If _FlatOn AndAlso Not Settings.FolderHidden() AndAlso Not Showing.Contains(FolderColumns.FlatFolder) Then Showing.Insert(0, FolderColumns.FlatFolder)
        Dim ByKind As New Dictionary(Of FileKind, FolderColumn())
        For Each Kind As FileKind In Present
            ' Each kind gets its own resolved reader array, parallel to Showing.
            ByKind(Kind) = Showing.Select(Function(C) FolderColumns.Resolve(C.Key, Kind)).ToArray()
        Next
        Readers = ByKind
        RebuildHeaders()
    End Sub

    Private Function Answerable(Column As FolderColumn) As Boolean
        ' Ordinary columns always pass. Shell-provided columns pass only when PlainFiles() holds
        ' and ShellDetails knows the name.
        Return Not Column.FromShell OrElse (PlainFiles() AndAlso ShellDetails.Knows(Column.ShellName))
    End Function

    ''' <summary>
    ''' Index 0 is the Name column, so Index 1 maps to Showing(0). For example, with two shown
    ''' columns, Index 3 gives 3 - 1 = 2, which is not below 2, so Nothing is returned. The kind is
    ''' resolved as a file, never a directory.
    ''' </summary>
    Private Function ColumnFor(Index As Integer, FullPath As String) As FolderColumn
        If Index >= 1 AndAlso Index - 1 < Showing.Count AndAlso Not String.IsNullOrEmpty(FullPath) Then
            Return FolderColumns.Resolve(Showing(Index - 1).Key, FileKinds.KindOf(FullPath, False))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a fresh list of keys in display order, without the Name column.
    ''' </summary>
    Public ReadOnly Property ShownColumns() As List(Of String)
        Get
            Return Showing.Select(Function(C) C.Key).ToList()
        End Get
    End Property

    Private Sub RebuildHeaders()
        Dim Asked As String = If(CurrentFolder Is Nothing, "", CurrentFolder.FullName)
        ' The signature is the folder path plus the ordered keys, for example "C:\Docs|size,date".
        ' The expected column count adds one for Name.
        Dim Wanted As String = Asked & "|" & String.Join(",", Showing.Select(Function(c) c.Key))
        If Wanted = HeadedFor AndAlso List.Columns.Count = Showing.Count + 1 Then Exit Sub 'Already as wanted, so to change nothing, so no flicker
        ' While Heading is set, List_ColumnWidthChanged ignores the width events that clearing and
        ' adding columns raise.
        Heading = True
        Try
            List.Columns.Clear()
            Given.Clear() 'The record goes with the columns, so checking it again agrees
            List.Columns.Add("Name", WidthFor("Name", 260))
            For Each Column As FolderColumn In Showing
                List.Columns.Add(Column.Caption, WidthFor(Column.Key, Column.Width), Column.Alignment)
            Next
            For Index As Integer = 0 To List.Columns.Count - 1
                Given(KeyForColumn(Index)) = List.Columns(Index).Width 'The width the system will hand back, so to know a change going in from a change coming out
            Next
        Finally
            Heading = False
        End Try

        HeadedFor = Wanted
    End Sub

    ''' <summary>
    ''' A stored width of zero or more is used, raised to Narrowest when smaller. The value carried
    ''' from an earlier drag comes next, and the column's own default comes last.
    ''' </summary>
    Private Function WidthFor(Key As String, Otherwise As Integer) As Integer
        Dim Carrying As Integer = If(Settings Is Nothing, -1, Settings.Width(Key))
        If Carrying >= 0 Then Return Math.Max(Narrowest, Carrying)
        If Carried.TryGetValue(Key, Carrying) Then Return Math.Max(Narrowest, Carrying)
        Return Otherwise

    End Function

    Private Sub List_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles List.ColumnWidthChanged
        If Heading OrElse List.View <> View.Details Then Exit Sub
        Dim Key As String = KeyForColumn(e.ColumnIndex)
        If Key = "" Then Exit Sub 'Not a column meant for this folder, so not one to save
        Dim Now As Integer = List.Columns(e.ColumnIndex).Width
        Dim Was As Integer
        ' A key missing from Given is a width the code set rather than a user drag, so it is only
        ' recorded.
        If Not Given.TryGetValue(Key, Was) Then
            Given(Key) = Now 'We asked for it, so to know it
            Exit Sub
        End If
        If Was = Now Then Exit Sub
        Given(Key) = Now
        Carried(Key) = Now 'Carry it on, if the system loses it again
        If Settings IsNot Nothing Then
            Settings.SetWidth(Key, Now)
            Unkept = True
            ' Restarting the timer on every change means a continuous drag produces a single save
            ' once the timer fires.
            Keeper.Stop()
            Keeper.Start()
        End If
    End Sub

    Private Sub Keeper_Tick(sender As Object, e As EventArgs) Handles Keeper.Tick
        KeepWidths()
    End Sub

    ''' <summary>
    ''' Saves only when a width changed since the last save, and swallows save failures.
    ''' </summary>
    Private Sub KeepWidths()
        Keeper.Stop()
        If Not Unkept Then Exit Sub
        Unkept = False
        Try
            If Settings IsNot Nothing Then Settings.Save()
        Catch

        End Try
    End Sub

    Private Sub FitList()
        If List Is Nothing OrElse List.View <> View.List OrElse Not List.IsHandleCreated OrElse List.Items.Count = 0 Then Exit Sub
        Dim Longest As Integer = 0
        For Each Item As ListViewItem In List.Items
            Longest = Math.Max(Longest, TextRenderer.MeasureText(Item.Text, List.Font, Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine).Width)
        Next
        ' The width is the longest item text plus the icon width plus 16 pixels of padding. For
        ' example, 180 + 16 + 16 = 212.
        Measured = Longest + Icons.ImageSize.Width + 16
        Refit()
    End Sub

    Private Sub Refit()
        If Measured <= 0 OrElse List Is Nothing OrElse List.View <> View.List OrElse Not List.IsHandleCreated Then Exit Sub
        ' With a client width of 300, the cap is max(120, 292) = 292, so 212 is kept. With 100,
        ' the cap is max(120, 92) = 120, so the column becomes 120.
        Dim Sticks As Integer = Math.Min(Measured, Math.Max(120, List.ClientSize.Width - 8)) 'Holds back the scrollbar when in
        SendMessage(List.Handle, LVM_SETCOLUMNWIDTH, IntPtr.Zero, New IntPtr(Sticks))
    End Sub

    Private Sub List_HandleCreated(sender As Object, e As EventArgs) Handles List.HandleCreated
        Later(AddressOf FitList) 'Measure in a moment, once the list has settled
    End Sub

    ''' <summary>
    ''' Each call builds a new menu, so its choices reflect the state at the time of the call.
    ''' </summary>
    Public Function ColumnsMenu() As ContextMenuStrip
        Dim Menu As New ContextMenuStrip()
        AddColumnChoices(Menu.Items)
        Return Menu
    End Function

End Class
