Imports System.IO
Imports FenreVel

''' <summary>
'''   The embedded file manager, opening a directory as a document - a toolbar above a sortable
'''   listing of the folder's contents.
''' </summary>
Partial Public Class Document_Folder
    Inherits Document_Base

#Region "Controls"

#End Region

#Region "History"

#End Region

#Region "Listing"

#End Region

#Region "Where's Mail"

#End Region

#Region "Sorting"

#End Region

#Region "Sorting"

    ''' <summary>
    '''   How two entries order by the column sorted on.
    ''' </summary>
    Private Function CompareOn(Left As FileSystemInfo, Right As FileSystemInfo) As Integer
        ' Every case returns the ascending order; only the mixed-empty case under Case Else is
        ' multiplied by the direction itself.
        Select Case SortKey
            Case "Type"
                Return String.Compare(KindForSort(Left), KindForSort(Right), StringComparison.CurrentCultureIgnoreCase)
            Case "Size"
                ' Folders and unreadable files measure -1, so ascending puts them ahead of
                ' every file, even empty ones.
                Return LengthOf(Left).CompareTo(LengthOf(Right))
            Case "Modified"
                Return Left.LastWriteTime.CompareTo(Right.LastWriteTime)
            Case "Created"
                Return Left.CreationTime.CompareTo(Right.CreationTime)
            Case "Attributes"
                Return String.Compare(Lettered(Left), Lettered(Right), StringComparison.Ordinal)
            Case "Name"
                Return ByName(Left, Right)
            Case "Folder"
                Return String.Compare(FolderOf(Left), FolderOf(Right), StringComparison.CurrentCultureIgnoreCase)
            Case Else
                Dim LeftText = SortValue(Left)
                Dim RightText = SortValue(Right)
                ' A text that isn't this column's value sorts after the ones that are, no
                ' matter which way the order turns
                If (LeftText = "") <> (RightText = "") Then Return If(LeftText = "", 1, -1) * If(SortAscending, 1, -1)
                ' A measured text resolves a unit its number doesn't carry ("9 MB", "2.5 GiB")
                If Measuring IsNot Nothing Then
                    ' Equal measures fall through to the texts, so two texts that measure
                    ' alike still come out in a fixed order.
                    Dim L = Measuring(LeftText)
                    Dim R = Measuring(RightText)
                    If L.HasValue AndAlso R.HasValue AndAlso L.Value <> R.Value Then Return L.Value.CompareTo(R.Value)
                End If
                Return Ordered(LeftText, RightText)
        End Select
    End Function

    ''' <summary>
    '''   The text a sort compares a row on, the column's reader read when it reads, the shell's
    '''   value otherwise - through Remembered, so each entry is read once per pass.
    ''' </summary>
    Private Function SortValue(Entry As FileSystemInfo) As String
        Dim Known As String = Nothing
        ' A cached "" counts as a read, so a column that failed once isn't retried this pass.
        ' With no Remembered, every call reads afresh.
        If Remembered IsNot Nothing AndAlso Remembered.TryGetValue(Entry.FullName, Known) Then Return Known
        Dim Reading = ""
        ' The column resolves per entry kind, so one key can read differently for different
        ' kinds. Nothing means this kind has no such column, and the entry sorts as empty.
        Dim Column = FolderColumns.Resolve(SortKey, FileKinds.KindOf(Entry.FullName, TypeOf Entry Is DirectoryInfo))
        Try
            If Column Is Nothing Then
                Reading = ""
            ElseIf Column.Reader IsNot Nothing Then
                Reading = If(Column.Reader.Invoke(Entry.FullName), "")
            ElseIf Column.FromShell AndAlso Details IsNot Nothing Then
                ' The shell details are looked up by the bare entry name, so they must be the
                ' listed folder's details.
                Reading = Column.Shown(If(Details.Value(Entry.Name, Column.ShellName), ""))
            End If
        Catch ex As Exception
            ' A column that reads badly reads as empty
            Reading = ""
        End Try
        If Remembered IsNot Nothing Then Remembered(Entry.FullName) = Reading
        Return Reading
    End Function

    ''' <summary>
    '''   How two texts order - as dates, as leading numbers, or as plain text, whichever both
    '''   read as, "" last.
    ''' </summary>
    Private Shared Function Ordered(Left As String, Right As String) As Integer
        Left = If(Left, "")
        Right = If(Right, "")
        ' From CompareOn only pairs that are both empty or both filled arrive here. Both empty
        ' count as equal, and a lone empty sorts last in this function's own order.
        If Left = "" OrElse Right = "" Then Return If(Left = Right, 0, If(Left = "", 1, -1))
        Dim LeftDate As Date
        Dim RightDate As Date
        ' Dates are tried before numbers. A date with a time would otherwise order by its
        ' leading day or month alone, since Leading stops at the first slash.
        If Dated(Left, LeftDate) AndAlso Dated(Right, RightDate) Then Return LeftDate.CompareTo(RightDate)
        Dim LeftNumber As Double
        Dim RightNumber As Double
        ' Equal leading numbers fall to the text, so "5 files" and "5 folders" order by their
        ' words. Unequal ones give "9 files" before "10 files".
        If Leading(Left, LeftNumber) AndAlso Leading(Right, RightNumber) AndAlso LeftNumber <> RightNumber Then Return LeftNumber.CompareTo(RightNumber)
        Return String.Compare(Left, Right, StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    '''   Whether a Text reads as a date and time in this culture.
    ''' </summary>
    Private Shared Function Dated(Text As String, ByRef Value As Date) As Boolean
        ' A time's colon is required, so a bare number or a text like "1-2" is never read as a
        ' date.
        If Text.IndexOf(":"c) < 0 Then Return False
        ' A date carries slashes or dashes or the culture's own separator
        Dim Separator = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        If Text.IndexOf("/"c) < 0 AndAlso Text.IndexOf("-"c) < 0 AndAlso
           (String.IsNullOrEmpty(Separator) OrElse Text.IndexOf(Separator, StringComparison.Ordinal) < 0) Then Return False
        Return Date.TryParse(Text, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, Value)
    End Function

    ''' <summary>
    '''   Whether a Text starts with a number - its digits, commas and periods - whatever unit
    '''   follows it ("5 files").
    ''' </summary>
    Private Shared Function Leading(Text As String, ByRef Value As Double) As Boolean
        Dim Digits = New System.Text.StringBuilder
        For Each [Char] In Text
            ' Any other character ends the number, so a leading space or minus sign yields no
            ' number. Commas and periods are parsed in the current culture, so "1,5" is 1.5
            ' where the comma is the decimal mark.
            If Not Char.IsDigit([Char]) AndAlso [Char] <> "."c AndAlso [Char] <> ","c Then Exit For
            Digits.Append([Char])
        Next
        Return Digits.Length > 0 AndAlso Double.TryParse(Digits.ToString, Value)
    End Function

    ''' <summary>
    '''   The byte count a Size sort reads for an entry, -1 for a folder or an unreadable file.
    ''' </summary>
    Private Shared Function LengthOf(Entry As FileSystemInfo) As Long
        Dim AFile = TryCast(Entry, FileInfo)
        If AFile Is Nothing Then Return -1
        Try
            Return AFile.Length
        Catch ex As Exception
            ' A file that won't tell its size sorts with the folders
            Return -1
        End Try
    End Function

    ''' <summary>
    '''   A column's header click - the same column on reclick turns the order, a new one sorts
    '''   in its natural order.
    ''' </summary>
    Private Sub List_ColumnClick(sender As Object, e As System.Windows.Forms.ColumnClickEventArgs) Handles List.ColumnClick
        Dim Key = KeyForColumn(e.Column)
        If Key = "" Then Return
        ' Keys match ignoring case. A newly chosen column starts in the direction Natural
        ' gives it.
        If Key.Equals(SortKey, StringComparison.OrdinalIgnoreCase) Then
            SortOn(Key, Not SortAscending)
        Else
            SortOn(Key, Natural(Key))
        End If
    End Sub

    ''' <summary>
    '''   The sort key of the listing's column at an Index, "" past the shown columns.
    ''' </summary>
    Private Function KeyForColumn(Index As Integer) As String
        ' Column 0 is always Name, and later columns map one for one onto Showing.
        If Index = 0 Then Return "Name"
        If Index - 1 >= Showing.Count Then Return ""
        Return Showing(Index - 1).Key
    End Function

#End Region

    ''' <summary>
    '''   Draws the sort indicator on the column the folder is sorted by.
    ''' </summary>
    Private Sub ShowSortIndicator()
        For Index = 0 To List.Columns.Count - 1
            Dim Key = KeyForColumn(Index)
            ' The listing's columns must match the name column plus Showing one for one. A
            ' column past Showing would index out of range here.
            Dim Caption = If(Index = 0, "Name", Showing(Index - 1).Caption)
            If Key.Equals(SortKey, StringComparison.OrdinalIgnoreCase) Then
                List.Columns(Index).Text = Caption & If(SortAscending, "  ^", "  v")
            Else
                List.Columns(Index).Text = Caption
            End If
        Next
    End Sub

    ''' <summary>
    '''   What kind of thing a full path names per Document_Type registration, a Folder where
    '''   no registration names it.
    ''' </summary>
    Private Shared Function FolderKind(FullPath As String) As String
        Dim Kind = Document_Type_Registry.KindTextOf(FullPath)
        Return If(Kind = "", "Folder", Kind)
    End Function

    ''' <summary>
    '''   The kind a sort compares for an entry - the document type a folder is registered as,
    '''   the described kind otherwise.
    ''' </summary>
    Private Shared Function KindForSort(Entry As FileSystemInfo) As String
        ' A folder registered as a document type sorts by that type, any other folder as a
        ' Folder, and files sort by their described kind.
        If TypeOf Entry Is DirectoryInfo Then
            Dim Kind = Document_Type_Registry.KindTextOf(Entry.FullName)
            Return If(Kind = "", "Folder", Kind)
        End If
        Return DescribeKind(Entry.FullName)
    End Function

    ''' <summary>
    '''   What kind of thing a full path names, by its file kind, or by its extension where the
    '''   kind is unknown.
    ''' </summary>
    Private Shared Function DescribeKind(FullPath As String) As String
        Dim Kind = FileKinds.KindOf(FullPath, False)
        If Kind = FileKind.Unknown Then
            ' No describer speaks this extension
            Dim Extension = System.IO.Path.GetExtension(FullPath)
            ' With no describer, "report.xyz" reads as "XYZ file", and a name without an
            ' extension reads as "File".
            Return If(Extension = "", "File", Extension.TrimStart("."c).ToUpperInvariant & " file")
        End If
        Return FolderColumns.TypeText(Kind)
    End Function

    ''' <summary>
    '''   A byte count the practical way - nothing for a folder, bytes, whole kilobytes, one
    '''   decimal megabytes and gigabytes.
    ''' </summary>
    Private Shared Function FormatSize(Bytes As Long) As String
        ' Folders pass -1 and show blank. Examples: 512 gives "512 B", 2048 gives "2 KB", and
        ' 1,572,864 gives "1.5 MB".
        If Bytes < 0 Then Return ""
        If Bytes < 1024 Then Return $"{Bytes} B"
        If Bytes < 1024 * 1024 Then Return $"{Bytes / 1024:N0} KB"
        If Bytes < 1024 * 1024 * 1024 Then Return $"{Bytes / (1024.0 * 1024):N1} MB"
        Return $"{Bytes / (1024.0 * 1024 * 1024):N1} GB"
    End Function

    ''' <summary>
    '''   Opens the folder above the current one, noting the folder climbed out of.
    ''' </summary>
    Private Sub cmd_Up_Click(sender As Object, e As EventArgs) Handles cmd_Up.Click
        Dim Target = UpTarget(CurrentFolder)
        If Target Is Nothing Then Return
        ' The child of the target on the way here, so the listing can land on it
        Dim Branch = CurrentFolder
        Try
            ' This walks up from the current folder until its parent is the target, leaving
            ' Branch as the target's child on the way here. For a mailbox that is the basket
            ' climbed past. Both paths go through Keyed and compare ignoring case.
            Do While Branch.Parent IsNot Nothing AndAlso Not String.Equals(Keyed(Branch.Parent.FullName), Keyed(Target.FullName), StringComparison.OrdinalIgnoreCase)
                Branch = Branch.Parent
            Loop
            ' Reaching the top without meeting the target means no child is noted.
            If Branch.Parent Is Nothing Then Branch = Nothing
        Catch ex As Exception
            Branch = Nothing
        End Try
        ' UpChild and UpTo are always both set or both "".
        UpChild = If(Branch Is Nothing, "", Branch.FullName)
        UpTo = If(Branch Is Nothing, "", Target.FullName)
        NavigateTo(Target.FullName, True, Shifted, True)
    End Sub

    ''' <summary>
    '''   The folder a folder's Up opens, its parent, except a local mailbox folder steps
    '''   straight past its basket to the level above.
    ''' </summary>
    Private Shared Function UpFrom(Here As DirectoryInfo) As DirectoryInfo
        If Here Is Nothing OrElse Here.Parent Is Nothing Then Return Nothing
        Try
            ' Two levels are climbed only for a local folder in a basket that has a
            ' grandparent. Any failure falls back to the plain parent.
            If Not Volumes.IsRemote(Here.FullName) AndAlso Mailboxes.BasketOf(Here.FullName).HasValue AndAlso Here.Parent.Parent IsNot Nothing Then Return Here.Parent.Parent
        Catch ex As Exception
        End Try
        Return Here.Parent
    End Function

    ''' <summary>
    '''   The folder the listing actually lays, a local mailbox's Inbox instead of the mailbox
    '''   root, where that Inbox exists.
    ''' </summary>
    Private Shared Function OnItsInbox(FolderPath As String) As String
        Try
            ' Blank, remote and non-mailbox paths come back unchanged. Any failure also
            ' returns the path as given.
            If String.IsNullOrWhiteSpace(FolderPath) OrElse Volumes.IsRemote(FolderPath) OrElse Not Mailboxes.IsMailbox(FolderPath) Then Return FolderPath
            Mailboxes.Prepare(FolderPath)
            Dim Inbox = IO.Path.Combine(FolderPath, MailStore.Folder(MailBasket.Inbox))
            ' A mailbox without an Inbox folder is laid as its root.
            Return If(IO.Directory.Exists(Inbox), Inbox, FolderPath)
        Catch ex As Exception
            Return FolderPath
        End Try
    End Function

    ''' <summary>
    '''   The mailbox root in view - the one held for the listed folder, else the local
    '''   item's - "" where none.
    ''' </summary>
    Private Function MailboxHere() As String
        ' Once a folder is listed, _MailRoot alone answers, even when it is "". The item is
        ' consulted only before the first listing.
        If CurrentFolder IsNot Nothing Then Return _MailRoot
        Try
            If Item IsNot Nothing AndAlso Not Item.IsShellItem AndAlso Item.FullName <> "" AndAlso Not Volumes.IsRemote(Item.FullName) Then Return Mailboxes.RootOf(Item.FullName)
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    '''   The host's facets over the mail in view - one for each store folder the mailbox root
    '''   holds.
    ''' </summary>
    Public Overrides Function Facets() As IList(Of Facet)
        ' A failure returns the facets gathered so far, never Nothing.
        Dim Out As New List(Of Facet)
        Try
            Dim Root = MailboxHere()
            If Root = "" Then Return Out
            ' In the store's order, where the folder is there
            For Each Basket In MailStore.Baskets
                Dim Store = MailStore.Folder(Basket)
                If IO.Directory.Exists(IO.Path.Combine(Root, Store)) Then Out.Add(New Facet(Store, Store, $"The mail in {Store}"))
            Next
        Catch ex As Exception
        End Try
        Return Out
    End Function

    ''' <summary>
    '''   The open facet, the basket of the folder in view - the Inbox's for the mailbox root
    '''   itself, "" where none.
    ''' </summary>
    Public Overrides ReadOnly Property FacetNow As String
        Get
            Try
                If MailboxHere() = "" Then Return ""
                Dim Here = If(CurrentFolder IsNot Nothing, CurrentFolder.FullName, If(Item IsNot Nothing AndAlso Not Item.IsShellItem, Item.FullName, ""))
                If Here = "" Then Return ""
                Dim Basket = Mailboxes.BasketOf(Here)
                If Basket.HasValue Then Return MailStore.Folder(Basket.Value)
                ' The mailbox root itself reports the Inbox, matching OnItsInbox laying the
                ' Inbox in place of the root.
                If Mailboxes.IsMailbox(Here) Then Return MailStore.Folder(MailBasket.Inbox)
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    ''' <summary>
    '''   Opens a store folder of the mailbox in view.
    ''' </summary>
    Public Overrides Sub ApplyFacet(Key As String)
        Dim Root = MailboxHere()
        If Root = "" OrElse String.IsNullOrEmpty(Key) Then Return
        Dim Target = IO.Path.Combine(Root, Key)
        ' The folder already open is compared ignoring case and trailing separators, so
        ' choosing it again doesn't navigate.
        If CurrentFolder IsNot Nothing AndAlso String.Equals(CurrentFolder.FullName.TrimEnd(IO.Path.DirectorySeparatorChar), Target.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then Return
        NavigateTo(Target, True, False, False)
    End Sub

    ''' <summary>
    '''   The navigation list's title for the mailbox a folder sits in, nothing for a folder
    '''   not in mail.
    ''' </summary>
    Public Overrides Function TitleOfPlace(FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Volumes.IsRemote(FullPath) Then Return ""
            Dim Root = Mailboxes.RootOf(FullPath)
            If Root = "" Then Return ""
            Return TitleOf(New FileItem(Root))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    '''   Checks the mailbox in view for mail, the busy cursor shown while the check runs.
    ''' </summary>
    Private Sub cmd_Refresh_Click(sender As Object, e As EventArgs) Handles cmd_Refresh.Click
        If _MailRoot = "" Then Return
        Dim Root = _MailRoot
        Dim Finished As Action = Sub()
                                     Try
                                         ' The callback can arrive after the document has
                                         ' closed, so a disposed list is skipped.
                                         If List IsNot Nothing AndAlso Not List.IsDisposed Then List.Cursor = Cursors.Default
                                     Catch ex As Exception
                                     End Try
                                 End Sub
        List.Cursor = Cursors.AppStarting
        ' The check may end before Check returns, so Finished is also run here when nothing is
        ' running. It only resets the cursor, so running it twice does no harm.
        MailChecks.Check(Root, Onscreen, Sub() Finished())
        If Not MailChecks.IsRunning(Root) Then Finished()
    End Sub

#Region "Host Funnel"

    ''' <summary>
    '''   Shows the refresh's state anew on the button's own thread.
    ''' </summary>
    Private Sub MailChanged()
        Try
            Dim Button = cmd_Refresh
            ' BeginInvoke needs a window handle, so a button without one is left alone.
            If Button Is Nothing OrElse Button.IsDisposed OrElse Not Button.IsHandleCreated Then Return
            If Button.InvokeRequired Then
                ' BeginInvoke posts the update without blocking the calling thread.
                Button.BeginInvoke(New Action(AddressOf MailShown))
            Else
                MailShown()
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    '''   What the refresh says now - lit while a check of the mailbox in view runs, plain
    '''   otherwise.
    ''' </summary>
    Private Sub MailShown()
        Try
            If cmd_Refresh Is Nothing OrElse cmd_Refresh.IsDisposed Then Return
            Dim Running = _MailRoot <> "" AndAlso MailChecks.IsRunning(_MailRoot)
            ' An unchanged state leaves the colours as they are. While lit, the tip is still
            ' renewed because the activity text keeps changing.
            If Running = _RefreshLit Then
                ' Only the tip changes while lit
                If Running Then Tips.SetToolTip(cmd_Refresh, RefreshTip(True))
                Return
            End If
            _RefreshLit = Running
            cmd_Refresh.BackColor = If(Running, SystemColors.Highlight, Color.Empty)
            ' Unlit, the text colour follows Enabled so a disabled button still reads as
            ' disabled.
            cmd_Refresh.ForeColor = If(Running, SystemColors.HighlightText, If(cmd_Refresh.Enabled, SystemColors.ControlText, SystemColors.GrayText))
            ' This brings back the visual-style background after the highlight colour is
            ' cleared.
            If Not Running Then cmd_Refresh.UseVisualStyleBackColor = True
            Tips.SetToolTip(cmd_Refresh, RefreshTip(Running))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    '''   The refresh's tip - the check's activity while one runs, the prompt otherwise.
    ''' </summary>
    Private Shared Function RefreshTip(Running As Boolean) As String
        If Not Running Then Return "Check Mail"
        Dim Activity = MailChecks.Activity
        Return If(Activity <> "", Activity, "Mail is being collected")
    End Function

    ''' <summary>
    '''   Whether the shift key is held.
    ''' </summary>
    Private Shared Function Shifted() As Boolean
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

#Region "Arranging"

#Region "History"

    ''' <summary>
    '''   Whether a folder can be left for the last one left.
    ''' </summary>
    Public Overrides ReadOnly Property CanGoBack As Boolean
        Get
            Return Trail.Count > 0
        End Get
    End Property

    ''' <summary>
    '''   Steps back along the history to the last folder still there, past ones lost to moves
    '''   and deletes, and keeps the folder left for going forward again.
    ''' </summary>
    Public Overrides Function GoBack() As Boolean
        ' Leaving is captured before navigating, which changes CurrentFolder.
        Dim Leaving = If(CurrentFolder Is Nothing, "", CurrentFolder.FullName)
        Do While Trail.Count > 0
            Dim Last = Trail(Trail.Count - 1)
            ' Each entry is removed before it is tested, so folders that have vanished drop
            ' off the trail for good. An existing folder that fails to open is dropped too,
            ' and the next older one is tried.
            Trail.RemoveAt(Trail.Count - 1)
            If Directory.Exists(Last) Then
                Retreating = True
                Try
                    If NavigateTo(Last, True, False, False) Then
                        ' The folder left becomes the next forward only after a successful
                        ' step back.
                        If Leaving <> "" Then Onward.Add(Leaving)
                        RaiseBackChanged()
                        Return True
                    End If
                Finally
                    ' Retreating stays set only for the NavigateTo call, and it is cleared
                    ' even if that call throws.
                    Retreating = False
                End Try
            End If
        Loop
        ' This is raised even on failure, since vanished entries may have been dropped.
        RaiseBackChanged()
        Return False
    End Function

    ''' <summary>
    '''   The trail as waypoints for the navigation list, the last folder first.
    ''' </summary>
    Public Overrides Function WayBack() As Task(Of IList(Of Waypoint))
        Dim Points As New List(Of Waypoint)
        ' At copies the loop index because a VB lambda shares a For variable across passes.
        ' Without the copy, every waypoint would hold the final index.
        For Index = Trail.Count - 1 To 0 Step -1
            Dim Where = Trail(Index)
            Dim At = Index
            Points.Add(New Waypoint(Document_Host.Named(Where), Where, Where, Function() Task.FromResult(BackTo(At, Where))))
        Next
        Return Task.FromResult(Of IList(Of Waypoint))(Points)
    End Function

    ''' <summary>
    '''   Winds the trail back to the folder chosen, the folders passed kept for going forward.
    ''' </summary>
    ''' <param name="Index">The folder's place on the trail when the list was opened, its last
    ''' trail entry where that place has changed since</param>
    ''' <param name="Where">The chosen folder</param>
    Private Function BackTo(Index As Integer, Where As String) As Boolean
        ' The trail may have changed since the list was built, so a stale index falls back to
        ' the last entry equal to Where. That fallback compares with =, while the index check
        ' ignores case.
        If Index >= Trail.Count OrElse Not String.Equals(Trail(Index), Where, StringComparison.OrdinalIgnoreCase) Then Index = Trail.FindLastIndex(Function(Point) Point = Where)
        If Index < 0 Then Return False
        If Not Directory.Exists(Where) Then
            ' A vanished choice is dropped alone, and nothing else on the trail moves.
            Trail.RemoveAt(Index)
            RaiseBackChanged()
            Return False
        End If
        Dim Leaving = If(CurrentFolder Is Nothing, "", CurrentFolder.FullName)
        ' Example: with the trail A, B, C, D, choosing B keeps C and D aside and leaves only
        ' A. On success Onward gets the folder left, then D, then C, so going forward reaches
        ' C first.
        Dim Stepping = Trail.GetRange(Index + 1, Trail.Count - Index - 1)
        Trail.RemoveRange(Index, Trail.Count - Index)
        Retreating = True
        Try
            If Directory.Exists(Where) AndAlso NavigateTo(Where, True, False, False) Then
                If Leaving <> "" Then Onward.Add(Leaving)
                For Pass = Stepping.Count - 1 To 0 Step -1 : Onward.Add(Stepping(Pass)) : Next
                RaiseBackChanged()
                Return True
            End If
        Finally
            Retreating = False
        End Try
        ' On failure the folders passed go back on the trail, but the chosen folder stays off
        ' it.
        Trail.AddRange(Stepping)
        RaiseBackChanged()
        Return False
    End Function

    ''' <summary>
    '''   Whether a folder can be gone forward to again.
    ''' </summary>
    Public Overrides ReadOnly Property CanGoAhead As Boolean
        Get
            Return Onward.Count > 0
        End Get
    End Property

    ''' <summary>
    '''   Steps forward along the folders gone back from, past ones no longer there.
    ''' </summary>
    Public Overrides Function GoAhead() As Boolean
        Do While Onward.Count > 0
            Dim Last = Onward(Onward.Count - 1)
            Onward.RemoveAt(Onward.Count - 1)
            If Directory.Exists(Last) Then
                Advancing = True
                Try
                    If NavigateTo(Last, True, False, False) Then Return True
                Finally
                    Advancing = False
                End Try
            End If
        Loop
        RaiseBackChanged()
        Return False
    End Function

    ''' <summary>
    '''   The folders gone back from, offered as waypoints for the navigation list, the nearest
    '''   first.
    ''' </summary>
    Public Overrides Function WayAhead() As Task(Of IList(Of Waypoint))
        Dim Points As New List(Of Waypoint)
        For Index = Onward.Count - 1 To 0 Step -1
            Dim Where = Onward(Index)
            Dim At = Index
            Points.Add(New Waypoint(Document_Host.Named(Where), Where, Where, Function() Task.FromResult(AheadTo(At, Where))))
        Next
        Return Task.FromResult(Of IList(Of Waypoint))(Points)
    End Function

    ''' <summary>
    '''   Winds forward to the folder chosen, the folders between brought back onto the trail.
    ''' </summary>
    ''' <param name="Index">See the Index note on BackTo</param>
    ''' <param name="Where">The chosen folder</param>
    Private Function AheadTo(Index As Integer, Where As String) As Boolean
        ' See the fallback note on BackTo; the same rules hold for Onward.
        If Index >= Onward.Count OrElse Not String.Equals(Onward(Index), Where, StringComparison.OrdinalIgnoreCase) Then Index = Onward.FindLastIndex(Function(Point) Point = Where)
        If Index < 0 Then Return False
        If Not Directory.Exists(Where) Then
            Onward.RemoveAt(Index)
            RaiseBackChanged()
            Return False
        End If
        Dim Stepping = Onward.GetRange(Index + 1, Onward.Count - Index - 1)
        Onward.RemoveRange(Index, Onward.Count - Index)
        Advancing = True
        Try
            If Directory.Exists(Where) AndAlso NavigateTo(Where, True, False, False) Then
                ' The folders passed join the trail in the order they would have been visited.
                ' With Onward X, Y, Z, choosing X adds Z then Y.
                For Pass = Stepping.Count - 1 To 0 Step -1 : Trail.Add(Stepping(Pass)) : Next
                ' The trail holds at most 24 folders, and the oldest are dropped first.
                Do While Trail.Count > 24
                    Trail.RemoveAt(0)
                Loop
                RaiseBackChanged()
                Return True
            End If
        Finally
            Advancing = False
        End Try
        Onward.AddRange(Stepping)
        RaiseBackChanged()
        Return False
    End Function

    ''' <summary>
    '''   The strip above the listing.
    ''' </summary>
    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    ''' <summary>
    '''   The path of the listed folder.
    ''' </summary>
    Public Overrides ReadOnly Property Whereabouts As String
        Get
            ' Before any folder is listed, the base document's location stands.
            If CurrentFolder Is Nothing Then Return MyBase.Whereabouts
            Return CurrentFolder.FullName
        End Get
    End Property

    ''' <summary>
    '''   Follows the listed folder when it, or a folder it lies in, has moved.
    ''' </summary>
    Public Overrides Sub Relocated(OldPath As String, NewPath As String)
        Try
            If CurrentFolder Is Nothing Then Return
            ' Only a move of the listed folder, or of a folder it lies in, changes the
            ' listing. A failed rebase leaves the listing as it was.
            If Not FileChanges.Within(CurrentFolder.FullName, OldPath) Then Return
            NavigateTo(FileChanges.Rebased(CurrentFolder.FullName, OldPath, NewPath), False, False, False)
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    '''   The renamer - the listing's own inline editor takes the keyed name.
    ''' </summary>
    Protected Overrides Function RenameEditor() As Action(Of String)
        Return AddressOf EditName
    End Function

    ''' <summary>
    '''   Puts an entry's name into inline edit in the open listing.
    ''' </summary>
    ''' <param name="FullPath">The entry</param>
    Private Sub EditName(FullPath As String)
        For Each Row As ListViewItem In List.Items
            ' Rows are tagged by full path and matched ignoring case. With no matching row,
            ' nothing is edited.
            If String.Equals(TryCast(Row.Tag, String), FullPath, StringComparison.OrdinalIgnoreCase) Then
                List.Focus()
                Row.BeginEdit()
                ' The edit must already be open, because the edit control exists only while a
                ' label is being edited.
                Narrowed(Row, FullPath)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    '''   Selects the portion of a file name an inline edit opens on, all the name but the
    '''   extension, so a rename changes the name and leaves the type alone.
    ''' </summary>
    ''' <param name="Row">The row opened for edit</param>
    ''' <param name="FullPath">The entry</param>
    Private Sub Narrowed(Row As ListViewItem, FullPath As String)
        Try
            ' Files only, a folder's name is edited whole
            If Row Is Nothing OrElse Directory.Exists(FullPath) Then Return
            ' A row whose text differs from the file name, such as one shown without its
            ' extension, keeps the whole text selected.
            If Not String.Equals(Row.Text, Path.GetFileName(FullPath), StringComparison.Ordinal) Then Return
            Dim Ending = Row.Text.LastIndexOf("."c)
            ' A name without a dot, or one starting with its only dot like ".profile", stays
            ' fully selected. For "report.final.txt" the selection is "report.final".
            If Ending <= 0 Then Return
            Dim Editor = SendMessage(List.Handle, LVM_GETEDITCONTROL, IntPtr.Zero, IntPtr.Zero)
            If Editor = IntPtr.Zero Then Return
            SendMessage(Editor, EM_SETSEL, IntPtr.Zero, New IntPtr(Ending))
        Catch ex As Exception
        End Try
    End Sub

#Region "Win32"

    ''' <summary>
    ''' Selects characters from the first position up to the second.
    ''' </summary>
    Private Const EM_SETSEL As Integer = &HB1

#End Region

#Region "Name Editing"

    ''' <summary>
    '''   Refuses inline edit for entries that mustn't be renamed, and notes that a name is being
    '''   edited otherwise.
    ''' </summary>
    Private Sub List_BeforeLabelEdit(sender As Object, e As System.Windows.Forms.LabelEditEventArgs) Handles List.BeforeLabelEdit
        Dim FullPath = TryCast(List.Items(e.Item).Tag, String)
        ' Settings files and protected entries never open for edit. Naming is set only when
        ' the edit goes ahead.
        If String.IsNullOrEmpty(FullPath) OrElse Folder_Settings.IsSettingsFile(FullPath) OrElse ShellFiles.InProtected(FullPath) Then
            e.CancelEdit = True
            Return
        End If
        Naming = True
    End Sub

    ''' <summary>
    '''   Renames the entry an inline edit ends on, the edit cancelled where the name doesn't
    '''   take (an invalid name, a taken one, a denied rename).
    ''' </summary>
    Private Sub List_AfterLabelEdit(sender As Object, e As System.Windows.Forms.LabelEditEventArgs) Handles List.AfterLabelEdit
        ' Naming and the hold are released first, since the edit has ended whether or not the
        ' rename takes.
        Naming = False
        Unheld()
        ' A Nothing label means the edit was cancelled, so nothing is renamed.
        If e.Label Is Nothing Then Return
        Dim FullPath = TryCast(List.Items(e.Item).Tag, String)
        Dim NewName = NameTyped(FullPath, e.Label)
        ' A refused rename cancels the edit, so the row keeps its old name.
        If NewName = "" OrElse Not ItemMenu.Renamed(FullPath, NewName, Nothing, Nothing) Then
            e.CancelEdit = True
            Return
        End If
        If ItemMenu.LastLanding <> "" Then
            ' The renamed entry is chosen once the listing is refreshed
            ChooseAfter = ItemMenu.LastLanding
            ' The edit is cancelled even on success, so the row keeps its old text until the
            ' refresh shows the name as it landed.
            e.CancelEdit = True
        End If
        ' Refreshed once the edit has ended
        Later(Sub()
                  RefreshView()
              End Sub)
    End Sub

#End Region

#End Region

    ''' <summary>
    '''   The letters of an entry's attributes, as the Attributes column shows them - "RH" for a
    '''   read-only hidden file.
    ''' </summary>
    Private Shared Function Lettered(Entry As FileSystemInfo) As String
        Dim Bits As Integer
        Try
            Bits = CInt(Entry.Attributes)
        Catch ex As Exception
            Return ""
        End Try
        Dim Said As New System.Text.StringBuilder
        For Each One In Letters
            If (Bits And One.Bit) <> 0 Then Said.Append(One.Letter)
        Next
        Return Said.ToString
    End Function

    ''' <summary>
    '''   How two names order the way a person reads them: case aside, and a run of digits by its
    '''   number, so "Track 9" comes before "Track 10".
    ''' </summary>
    Private Shared Function ByName(Left As FileSystemInfo, Right As FileSystemInfo) As Integer
        Dim A As String = Left.Name, B As String = Right.Name
        Dim I As Integer = 0, J As Integer = 0
        While I < A.Length AndAlso J < B.Length
            If Char.IsDigit(A(I)) AndAlso Char.IsDigit(B(J)) Then
                Dim StartA = I, StartB = J
                While I < A.Length AndAlso Char.IsDigit(A(I)) : I += 1 : End While
                While J < B.Length AndAlso Char.IsDigit(B(J)) : J += 1 : End While
                Dim DigitsA = A.Substring(StartA, I - StartA).TrimStart("0"c), DigitsB = B.Substring(StartB, J - StartB).TrimStart("0"c)
                If DigitsA.Length <> DigitsB.Length Then Return DigitsA.Length.CompareTo(DigitsB.Length)
                Dim Numbers = String.CompareOrdinal(DigitsA, DigitsB)
                If Numbers <> 0 Then Return Numbers
            Else
                Dim Letters_ = String.Compare(A(I).ToString, B(J).ToString, StringComparison.CurrentCultureIgnoreCase)
                If Letters_ <> 0 Then Return Letters_
                I += 1 : J += 1
            End If
        End While
        If (A.Length - I) <> (B.Length - J) Then Return (A.Length - I).CompareTo(B.Length - J)
        Return String.Compare(A, B, StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    '''   The folder an entry of a flat listing sits in, within the folder listed; "" at its top.
    ''' </summary>
    Private Function FolderOf(Entry As FileSystemInfo) As String
        If CurrentFolder Is Nothing Then Return ""
        Return FlatTree.Within(CurrentFolder.FullName, Entry.FullName)
    End Function

End Class
