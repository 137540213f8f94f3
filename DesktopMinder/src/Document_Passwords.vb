Imports System.IO
Imports Microsoft.VisualBasic.CompilerServices
Imports FenreVel

''' <summary>
''' The document a .dmpass file opens as: a book of logins, locked until it is opened
''' with a key this PC holds or with the passphrase.
'''
'''   Unlock   Keys this PC holds are tried first, with no question; the passphrase is
'''            asked for only when none of those opens it, and this PC is then given a
'''            key. A book with no keys yet is set up with a new passphrase.
'''   Listing  The logins, filtered as you type, with New, Edit, Delete, Copy, Import,
'''            Change Passphrase and Lock; each change is written to disk at once. A
'''            copied password is wiped from the clipboard after a while.
'''   Idle     Left unlocked, the book locks itself after a quiet while of no use.
''' </summary>
<Opens(".dmpass")> Partial Public Class Document_Passwords
    Inherits Document_Base

    Private Book As PasswordBook = Nothing
    Private Surface As DocumentSurface
    Private LockedPane As Panel
    Private Words As Label
    Private cmd_Unlock As Button
    Private ListingPane As Panel
    Private WithEvents Finder As TextBox
    Private WithEvents Rows As ListView
    Private Foot As Label
    Private Bar As MenuStrip
    Private Menus As New List(Of ToolStripMenuItem)
    Private Unlocking As Boolean = False
    ''' <summary>
    ''' Kept in UTC so a change of local clock does not shorten or stretch the idle time.
    ''' </summary>
    Private Touched As Date = Date.UtcNow
    ''' <summary>
    ''' Ticks every 15 seconds.
    ''' </summary>
    Private WithEvents Watch As New Timer With {.Interval = 15000}
    Private WithEvents Wipe As New Timer
    Private Copied As String = Nothing

    Private Const WordsOpen = "Your passwords are locked."
    Private Const WordsStart = "Your passwords are not set up yet. Choose a passphrase to begin."

    ''' <summary> Whether a file, once loaded, starts unlocking at once; left switched
    ''' off, the Unlock button opens it instead. </summary>
    Public Shared Property UnlockOnOpen As Boolean = True
    ''' <summary> The minutes allowed to pass, unused, before an open book locks
    ''' itself; every use of it resets the count. </summary>
    Public Shared Property IdleMinutes As Integer = 10
    ''' <summary> The seconds a copied password stays on the clipboard before it is
    ''' wiped. </summary>
    Public Shared Property ClipboardSeconds As Integer = 30
    ''' <summary> The usual password file, in the home folder. </summary>
    Public Shared ReadOnly Property DefaultFile As String
        Get
            Return IO.Path.Combine(DesktopDefinition.HomeFolder(), "Passwords.dmpass")
        End Get
    End Property

    ''' <summary> The usual password file, created empty where it is missing; "" when
    ''' that fails. </summary>
    Public Shared Function EnsureFile() As String
        Try
            Dim FullPath = DefaultFile
            ' An existing file is never overwritten; a missing one is created with zero bytes.
            If Not File.Exists(FullPath) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullPath))
                File.WriteAllBytes(FullPath, Array.Empty(Of Byte))
            End If
            Return FullPath
        Catch ex As Exception
            ' Any failure, such as a folder that cannot be made, returns "".
            Return ""
        End Try
    End Function

    Protected Overrides Function BuiltDisplay() As Control
        Surface = New DocumentSurface()
        ' Until the book is open the body shows this.
        LockedPane = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        Words = New Label With {.AutoSize = False, .Size = New Size(560, 60),
                    .TextAlign = ContentAlignment.MiddleCenter,
                    .Font = New Font("Segoe UI", 11), .ForeColor = Color.DimGray}
        cmd_Unlock = New Button With {.Text = "Unlock", .Size = New Size(130, 32),
                    .Font = New Font("Segoe UI", 9.5!), .UseVisualStyleBackColor = True}
        AddHandler cmd_Unlock.Click, Sub() StartUnlock()
        LockedPane.Controls.AddRange({Words, cmd_Unlock})
        AddHandler LockedPane.Resize, Sub() CenterLocked()
        ' The logins: each row the site, the user name, the address, and when it
        ' last changed.
        Rows = New ListView With {.Dock = DockStyle.Fill, .View = View.Details,
                    .FullRowSelect = True, .HideSelection = False, .MultiSelect = False,
                    .Font = New Font("Segoe UI", 9), .BorderStyle = BorderStyle.None}
        Rows.Columns.Add("Site", 220)
        Rows.Columns.Add("User name", 200)
        Rows.Columns.Add("Address", 280)
        Rows.Columns.Add("Changed", 110)
        Finder = New TextBox With {.Dock = DockStyle.Top,
                    .Font = New Font("Segoe UI", 10)}
        FenreVel.Net48.PlaceholderText(Finder) = "Search"
        Foot = New Label With {.Dock = DockStyle.Bottom, .Height = 24,
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .Padding = New Padding(6, 0, 0, 0),
                    .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8.5!)}
        ListingPane = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White,
                    .Visible = False}
        ' Controls added later dock first: Finder takes the top, Foot the bottom, and Rows fills
        ' what is left.
        ListingPane.Controls.Add(Rows)
        ListingPane.Controls.Add(Foot)
        ListingPane.Controls.Add(Finder)
        BuildBar()
        Rows.ContextMenuStrip = BuildMenu()
        ' Both panes fill the surface; ShowLocked and ShowListing keep only one visible.
        Surface.Controls.Add(ListingPane)
        Surface.Controls.Add(LockedPane)
        ' The watch locks the book when it is left open and unused.
        Watch.Start()
        ' A web login kept from the browser is saved, and the listing refreshed while
        ' the book is open.
        AddHandler WebLogins.Kept, AddressOf OnWebLoginKept
        ' With no file loaded yet, the page shows the locked words and the Unlock button.
        ShowLocked()
        Return Surface
    End Function

    Private Sub BuildBar()
        Bar = New MenuStrip With {.AutoSize = False, .GripStyle = ToolStripGripStyle.Hidden,
                    .BackColor = Color.White, .Font = New Font("Segoe UI", 9),
                    .Padding = New Padding(0)}
        Dim Menu As New ToolStripMenuItem("Passwords")
        Menu.DropDownItems.AddRange(Verbs().ToArray)
        AddHandler Menu.DropDownOpening, Sub() ShowVerbs()
        Bar.Items.Add(Menu)
    End Sub

    Private Function BuildMenu() As ContextMenuStrip
        Dim Theirs As New ContextMenuStrip
        Theirs.Items.AddRange(Verbs().ToArray)
        AddHandler Theirs.Opening, Sub() ShowVerbs()
        Return Theirs
    End Function

    Private Function Verb(Caption As String, Does As Action) As ToolStripMenuItem
        Dim M As New ToolStripMenuItem(Caption)
        ' Each verb resets the idle count before it runs. An exception is told to the user instead
        ' of escaping the menu click.
        AddHandler M.Click, Sub()
                                ' Any use of the book resets how long it may stand
                                ' open.
                                Touched = Date.UtcNow
                                Try
                                    Does()
                                Catch ex As Exception
                                    Teller.Invoke(Surface, "That did not work: " & ex.Message)
                                End Try
                            End Sub
        ' Verbs is built twice, once for the bar and once for the context menu, so each caption
        ' appears twice here and ShowVerbs sets both.
        Menus.Add(M)
        Return M
    End Function

    Private Function Verbs() As List(Of ToolStripItem)
        Return New List(Of ToolStripItem) From {
            Verb("New...", AddressOf NewLogin),
            Verb("Edit...", AddressOf EditSelected),
            Verb("Delete", AddressOf DeleteSelected),
            New ToolStripSeparator,
            Verb("Copy User Name", AddressOf CopyUserName),
            Verb("Copy Password", AddressOf CopyPassword),
            New ToolStripSeparator,
            Verb("Import...", AddressOf ImportAsked),
            Verb("Change Passphrase...", AddressOf ChangePassphraseAsked),
            New ToolStripSeparator,
            Verb("Lock", AddressOf Lock)}
    End Function

    ''' <summary> Verbs that need the book open stay disabled while it is shut; those
    ''' that act on a login stay disabled until one is picked. </summary>
    Private Sub ShowVerbs()
        Dim Open = Book IsNot Nothing AndAlso Book.IsUnlocked
        ' Picked is never True while the book is shut.
        Dim Picked = Open AndAlso Rows IsNot Nothing AndAlso Rows.SelectedItems.Count > 0
        For Each V In Menus
            ' Verbs are told apart by caption, so a caption renamed in Verbs must be renamed here
            ' too. Any other caption falls to Picked.
            Select Case V.Text
                Case "New...", "Import...", "Change Passphrase...", "Lock"
                    V.Enabled = Open
                Case Else
                    V.Enabled = Picked
            End Select
        Next
    End Sub

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    Private Sub CenterLocked()
        If LockedPane Is Nothing OrElse Words Is Nothing Then
            Return
        End If
        ' The words sit 70 pixels above the middle: a pane 400 high puts them at 130. Math.Max
        ' keeps both controls on the pane when it is small.
        Words.Location = New Point(Math.Max(0, (LockedPane.ClientSize.Width - Words.Width) \ 2),
                                   Math.Max(0, LockedPane.ClientSize.Height \ 2 - 70))
        cmd_Unlock.Location = New Point(Math.Max(0, (LockedPane.ClientSize.Width - cmd_Unlock.Width) \ 2),
                                        Words.Bottom + 12)
    End Sub

    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        ' Shell items and nameless files are refused.
        If NewItem Is Nothing OrElse NewItem.IsShellItem OrElse NewItem.FullName = "" Then
            Return Task.FromResult(False)
        End If
        ' The previous book is released before the new one replaces it.
        If Book IsNot Nothing Then
            Book.Dispose()
        End If
        Book = PasswordBook.Open(NewItem.FullName)
        ShowLocked()
        If UnlockOnOpen Then
            ' The new page is shown and answering before the unlock begins.
            Later(Sub() StartUnlock())
        End If
        Return Task.FromResult(True)
    End Function

    Public Overrides Function TitleOf(Subject As FileItem) As String
        Return "Passwords"
    End Function

    ''' <summary> Whether the book is shut, or no file is loaded. </summary>
    Public ReadOnly Property IsLocked As Boolean
        Get
            Return Book Is Nothing OrElse Not Book.IsUnlocked
        End Get
    End Property

    ''' <summary> The book itself, or Nothing until a file is loaded. </summary>
    Public ReadOnly Property Passwords As PasswordBook
        Get
            Return Book
        End Get
    End Property

    ''' <summary> The words on the locked page. </summary>
    Public ReadOnly Property LockedSays As String
        Get
            If Words IsNot Nothing Then
                Return Words.Text
            End If
            Return ""
        End Get
    End Property

    ''' <summary> Shows the locked page: why a file could not be read, the offer to set
    ''' one up, or the Unlock button. </summary>
    Private Sub ShowLocked()
        If LockedPane Is Nothing Then
            Return
        End If
        ' A file that could not be read shows why, and has no button to press.
        If Book IsNot Nothing AndAlso Book.ReadFailed Then
            Words.Text = Book.WhyNot
            cmd_Unlock.Visible = False
        ElseIf Book IsNot Nothing AndAlso Not Book.HasKeys Then
            Words.Text = WordsStart
            cmd_Unlock.Text = "Set Up"
            cmd_Unlock.Visible = True
        Else
            Words.Text = WordsOpen
            cmd_Unlock.Text = "Unlock"
            cmd_Unlock.Visible = True
        End If
        ListingPane.Visible = False
        LockedPane.Visible = True
        CenterLocked()
        ShowVerbs()
    End Sub

    Private Sub StartUnlock()
        Try
            UnlockAsync()
        Catch ex As Exception
        End Try
    End Sub

    Private Function Opened() As Boolean
        ' The idle count starts from the moment of opening, not from the last use before it.
        Touched = Date.UtcNow
        ShowListing()
        Return True
    End Function

    ''' <summary> Locks the book, writing what was left unsaved first. Safe to call with
    ''' the book already locked. </summary>
    Public Sub Lock()
        If Book IsNot Nothing Then
            ' Unsaved changes are written before the book is locked; when that write fails the
            ' book stays open, so the changes are not lost.
            Try
                If Book.IsUnlocked AndAlso Book.IsDirty Then
                    If Not SaveNow() Then
                        Touched = Date.UtcNow
                        Return
                    End If
                End If
            Catch
                Touched = Date.UtcNow
                Return
            End Try
            ' The book is disposed and read again from its own file, so the document keeps a
            ' locked book for the same path rather than Nothing. The save above runs first, so the
            ' read sees the last write.
            Dim Theirs = Book.FullPath
            Book.Dispose()
            Book = PasswordBook.Open(Theirs)
            ' Rows are cleared so no site or user name stays in the hidden listing, and Listed is
            ' empty while shut.
            If Rows IsNot Nothing Then
                Rows.Items.Clear()
            End If
            ' Clearing the search fires Finder_TextChanged. Its FillRows returns at once because
            ' the new book is locked.
            If Finder IsNot Nothing Then
                Finder.Text = ""
            End If
            ShowLocked()
        End If
    End Sub

    Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
        CheckIdle()
    End Sub

    ''' <summary> Locks the open book once IdleMinutes have passed without use; called
    ''' on each tick of the watch. </summary>
    Public Sub CheckIdle()
        ' The watch ticks every 15 seconds, so with IdleMinutes = 10 the book locks between 10:00
        ' and 10:15 after the last use. Zero or less locks it on the next tick.
        If Book IsNot Nothing AndAlso Book.IsUnlocked AndAlso
           (Date.UtcNow - Touched).TotalMinutes >= IdleMinutes Then
            Lock()
        End If
    End Sub

    ''' <summary> With the book unlocked the body shows the logins. </summary>
    Private Sub ShowListing()
        If ListingPane Is Nothing Then
            Return
        End If
        LockedPane.Visible = False
        ListingPane.Visible = True
        FillRows()
        ShowVerbs()
        Finder.Focus()
    End Sub

    ''' <summary> Fills the listing with the logins that match the search, and the foot
    ''' line with their count; ChooseId, or else the login selected before, stays
    ''' selected. </summary>
    Private Sub FillRows(Optional ChooseId As String = "")
        If Rows Is Nothing OrElse Book Is Nothing OrElse Not Book.IsUnlocked Then
            Return
        End If
        ' Read before Rows.Items.Clear, which would lose the current selection. ChooseId wins over
        ' it.
        Dim Keeping = If(ChooseId <> "", ChooseId, If(Rows.SelectedItems.Count > 0, CStr(Rows.SelectedItems(0).Tag), ""))
        ' EndUpdate sits in Finally so the list redraws even when Matching or a row throws.
        Rows.BeginUpdate()
        Try
            Rows.Items.Clear()
            For Each E In Book.Matching(Finder.Text)
                ' The Tag holds the login's Id. Selected and Choose find logins by it, never by
                ' the shown text.
                Dim Line As New ListViewItem(If(E.Damaged, E.Site & "  (failed its check)", E.Site)) With {.Tag = E.Id}
                Line.SubItems.Add(E.UserName)
                Line.SubItems.Add(E.Address)
                Line.SubItems.Add(E.Changed.ToLocalTime.ToShortDateString)
                If E.Damaged Then
                    Line.ForeColor = Color.Firebrick
                End If
                Rows.Items.Add(Line)
                If E.Id = Keeping Then
                    Line.Selected = True
                End If
            Next
        Finally
            Rows.EndUpdate()
        End Try
        Dim All = Book.Entries.Count
        Dim Seen = Rows.Items.Count
        ' With no search the foot reads "12 passwords" or "1 password". With one it reads "3 of 12
        ' passwords". A search of only spaces counts as none here, though Matching gets the text
        ' untrimmed.
        Foot.Text = If(Finder.Text.Trim = "", All & If(All = 1, " password", " passwords"), Seen & " of " & All & " passwords") _
                  & If(Book.DamagedCount > 0, "; " & Book.DamagedCount & " failed their check (changed outside Desktop Minder, or damaged). Edit one to set it right.", "")
        Foot.ForeColor = If(Book.DamagedCount > 0, Color.Firebrick, Color.DimGray)
    End Sub

    ''' <summary> What the logins listing shows, one site each, in the order shown;
    ''' empty while the book is shut. </summary>
    Public ReadOnly Property Listed As List(Of String)
        Get
            If Rows IsNot Nothing Then
                ' Damaged rows are listed with their "(failed its check)" suffix, as shown.
                Return (From L In Rows.Items.Cast(Of ListViewItem)() Select L.Text).ToList
            End If
            Return New List(Of String)
        End Get
    End Property

    ''' <summary> Searches the open listing, filtering what is shown as it changes. </summary>
    Public Sub Search(Text As String)
        If Finder IsNot Nothing Then
            ' Nothing searches for empty text, showing every login.
            Finder.Text = If(Text, "")
        End If
    End Sub

    ''' <summary> Selects the login with this identity; False when it is not shown. </summary>
    Public Function Choose(Id As String) As Boolean
        If Rows Is Nothing Then
            Return False
        End If
        For Each L As ListViewItem In Rows.Items
            If CStr(L.Tag) = Id Then
                L.Selected = True
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary> Using the listing keeps it from going unused and locking itself. </summary>
    Private Sub Finder_TextChanged(sender As Object, e As EventArgs) Handles Finder.TextChanged
        Touched = Date.UtcNow
        FillRows()
    End Sub

    Private Sub Rows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Rows.SelectedIndexChanged
        Touched = Date.UtcNow
        ShowVerbs()
    End Sub

    Private Sub Rows_DoubleClick(sender As Object, e As EventArgs) Handles Rows.DoubleClick
        EditSelected()
    End Sub

    ''' <summary> Enter edits the login at hand, and Delete deletes it, the way most
    ''' lists behave. </summary>
    Private Sub Rows_KeyDown(sender As Object, e As KeyEventArgs) Handles Rows.KeyDown
        Touched = Date.UtcNow
        If e.KeyCode = Keys.Enter Then
            ' Marked handled so the list does not act on the key itself.
            e.Handled = True
            EditSelected()
        ElseIf e.KeyCode = Keys.Delete Then
            e.Handled = True
            DeleteSelected()
        End If
    End Sub

    ''' <summary> The login at hand, Nothing while the book is shut or no row is
    ''' selected. </summary>
    Private Function Selected() As PasswordEntry
        If Book Is Nothing OrElse Not Book.IsUnlocked OrElse Rows Is Nothing OrElse
           Rows.SelectedItems.Count = 0 Then
            Return Nothing
        End If
        ' The login comes from the book by Id, so it reflects the book, not the row text.
        Return Book.Find(CStr(Rows.SelectedItems(0).Tag))
    End Function

    ''' <summary> Writes the book to disk at once, so that a session which never closes
    ''' cleanly still keeps its last change. </summary>
    Private Function SaveNow() As Boolean
        Return WriteBook(Book, Surface)
    End Function

    ''' <summary> Writes a book, and says so when that fails; the change is kept in
    ''' memory until it can be written. </summary>
    Public Shared Function WriteBook(Book As PasswordBook, Owner As Control) As Boolean
        Dim WhyNot As String = ""
        If Book.Save(WhyNot) Then
            Return True
        End If
        Teller.Invoke(Owner, WhyNot & vbCrLf & vbCrLf & "Your change is kept for now; it will be written when the file can be.")
        Return False
    End Function

    ''' <summary> A login kept from the browser: while the book is open it is written
    ''' and the listing refreshed. </summary>
    Private Sub OnWebLoginKept(Sender As Object, E As EventArgs)
        Try
            ' A login kept after the document is gone, or while the book is shut, is ignored here.
            If Book Is Nothing OrElse Not Book.IsUnlocked OrElse Surface Is Nothing OrElse Surface.IsDisposed Then
                Return
            End If
            Dim WhyNot As String = ""
            ' The listing is refreshed only when the write succeeds.
            If Book.Save(WhyNot) Then
                FillRows()
            End If
        Catch
        End Try
    End Sub

    ''' <summary> Asks for a new login and adds it; False while the book is shut or the
    ''' asking is given up. </summary>
    Public Function NewLogin() As Boolean
        If IsLocked Then
            Return False
        End If
        Dim E As New PasswordEntry
        If Not Editor(Surface, E, True) Then
            Return False
        End If
        ' The save result is not checked; a failed write leaves the change in memory.
        Book.Add(E)
        SaveNow()
        ' The new Id is passed so the added login is selected, even if the search would keep its
        ' old selection.
        FillRows(E.Id)
        Return True
    End Function

    Public Function EditSelected() As Boolean
        Dim Theirs = Selected()
        If Theirs Is Nothing Then
            Return False
        End If
        ' A copy is edited so that a cancelled edit leaves the stored login untouched. Update then
        ' puts it back by Id.
        Dim Editing = Theirs.Copy
        If Not Editor(Surface, Editing, False) Then
            Return False
        End If
        Book.Update(Editing)
        SaveNow()
        FillRows(Editing.Id)
        Return True
    End Function

    Public Function DeleteSelected() As Boolean
        Dim Theirs = Selected()
        If Theirs Is Nothing Then
            Return False
        End If
        If Not Asker(Surface, "Delete the password for " & Theirs.Site & If(Theirs.UserName <> "", " (" & Theirs.UserName & ")", "") & "?") Then
            Return False
        End If
        Book.Remove(Theirs.Id)
        SaveNow()
        FillRows()
        Return True
    End Function

    Public Function CopyUserName() As Boolean
        Dim Theirs = Selected()
        ' An empty user name copies nothing and returns False. CopyPassword does the same for an
        ' empty password.
        If Theirs Is Nothing OrElse Theirs.UserName = "" Then
            Return False
        End If
        Copier.Invoke(Theirs.UserName)
        Return True
    End Function

    Public Function CopyPassword() As Boolean
        Dim Theirs = Selected()
        If Theirs Is Nothing OrElse Theirs.Password = "" Then
            Return False
        End If
        Copier.Invoke(Theirs.Password)
        ' Remembered so the wipe clears only this text and never something copied since.
        Copied = Theirs.Password
        ' Stopping first restarts the count, so a second copy gets its own full wait.
        Wipe.Stop()
        ' Interval is in milliseconds: 30 seconds gives 30000. Zero or a negative value still
        ' waits 1 second. Above 2147483 seconds the multiplication overflows, after the password
        ' is already on the clipboard.
        Wipe.Interval = Math.Max(1, ClipboardSeconds) * 1000
        Wipe.Start()
        Return True
    End Function

    ''' <summary> The copied password leaves the clipboard again, so that it is not
    ''' left sitting there, to be pasted by mistake long after. </summary>
    Private Sub Wipe_Tick(sender As Object, e As EventArgs) Handles Wipe.Tick
        ' Stopped first so each copy is wiped once, not on every tick.
        Wipe.Stop()
        WipeClipboard()
    End Sub

    Private Sub WipeClipboard()
        If Copied IsNot Nothing Then
            Try
                ' The clipboard can be held by another program; that failure is passed over, not
                ' reported.
                If Clipboard.ContainsText() AndAlso Clipboard.GetText() = Copied Then
                    ' Only this password is taken off again; whatever was copied
                    ' since stays.
                    Clipboard.Clear()
                End If
            Catch
            End Try
            ' Forgotten whether or not the clipboard still held it, so a later wipe does nothing.
            Copied = Nothing
        End If
    End Sub

    Private Shared Sub PutOnClipboard(Text As String)
        Try
            ' Clipboard history and clipboard monitors are asked to leave the text out.
            Dim Theirs As New DataObject
            Theirs.SetText(Text)
            Theirs.SetData("ExcludeClipboardContentFromMonitorProcessing", New Byte() {1})
            ' True keeps the text on the clipboard after the program exits.
            Clipboard.SetDataObject(Theirs, True)
        Catch
            Try
                ' When the data object cannot be set, plain text is put instead, without the
                ' exclusion marker.
                Clipboard.SetText(Text)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary> Asks which file to bring the logins in from, then says how it went.
    ''' </summary>
    Public Function ImportAsked() As Boolean
        If IsLocked Then
            Return False
        End If
        Dim Theirs = Chooser(Surface)
        If String.IsNullOrEmpty(Theirs) Then
            Return False
        End If
        Return ImportFrom(Theirs)
    End Function

    ''' <summary> Brings the logins in from the file named, and says how many came out
    ''' of it; False if the file could not be had or the book was shut. </summary>
    Public Function ImportFrom(FullPath As String) As Boolean
        If IsLocked Then
            Return False
        End If
        Dim Reading As String
        Try
            Reading = File.ReadAllText(FullPath)
        Catch Ex As Exception
            Teller.Invoke(Surface, "That file could not be read: " & Ex.Message)
            Return False
        End Try
        Dim Brought = Book.ImportCsv(Reading)
        ' A reason from ImportCsv ends the import with nothing written and the listing as it was.
        If Brought.Why <> "" Then
            Teller.Invoke(Surface, Brought.Why)
            Return False
        End If
        ' The book is written only when something was added.
        If Brought.Added > 0 Then
            SaveNow()
        End If
        FillRows()
        ' For example: "Brought in 3 passwords; 2 were here already."
        Teller.Invoke(Surface, "Brought in " & Brought.Added & If(Brought.Added = 1, " password", " passwords") &
             If(Brought.Already > 0, "; " & Brought.Already & " were here already", "") &
             If(Brought.Unusable > 0, "; " & Brought.Unusable & " had no password and were left out", "") & ".")
        ' The file holds the passwords in plain text; deleting it is offered, not
        ' forced.
        If Asker(Surface, "The file you brought them in from holds every one of those passwords in plain text. Delete it now?" & vbCrLf & vbCrLf & FullPath) Then
            ErasePlainFile(FullPath)
        End If
        Return True
    End Function

    ''' <summary> Overwrites a plain-text file with zeros, then deletes it; what fails
    ''' passes silently. </summary>
    Private Shared Sub ErasePlainFile(FullPath As String)
        Try
            Dim Length As Long = New FileInfo(FullPath).Length
            ' The file is zeroed at its own length, capped at Integer.MaxValue bytes. A 0-byte
            ' file gives New Byte(-1), an empty array.
            File.WriteAllBytes(FullPath, New Byte(CInt(Math.Min(Length, Integer.MaxValue)) - 1) {})
        Catch
        End Try
        Try
            ' Deleting is tried even when the overwrite failed.
            File.Delete(FullPath)
        Catch
        End Try
    End Sub

    ''' <summary> Asks for a new passphrase until the book takes one or the asking is
    ''' given up, then writes the book. </summary>
    Public Function ChangePassphraseAsked() As Boolean
        If IsLocked Then
            Return False
        End If
        Dim First = "Choose a new passphrase. The one you have now stops working for this file on every PC; each PC that has already opened it keeps its own key and goes on opening it as it does now."
        Do
            Dim Theirs = NewPhraser(Surface, First)
            If Theirs Is Nothing Then
                Return False
            End If
            Dim WhyNot As String = ""
            ' A passphrase the book refuses is explained and asked for again; giving up returns
            ' False with nothing written.
            If Book.ChangePassphrase(Theirs, WhyNot) Then
                Exit Do
            End If
            Teller.Invoke(Surface, WhyNot)
        Loop
        SaveNow()
        Teller.Invoke(Surface, "Your passphrase is changed.")
        Return True
    End Function

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' A locked book never counts as having changes.
            Return Book IsNot Nothing AndAlso Book.IsUnlocked AndAlso Book.IsDirty
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        If Not IsDirty Then
            Return True
        End If
        Return SaveNow()
    End Function

    ''' <summary> The book was written at each change, so leaving is always allowed. </summary>
    Public Overrides Function MayLeave() As Boolean
        Return True
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                ' Removed so the event no longer reaches this disposed document.
                RemoveHandler WebLogins.Kept, AddressOf OnWebLoginKept
                Watch.Stop()
                Watch.Dispose()
                Wipe.Stop()
                ' A password still waiting to be wiped is taken off before its timer goes.
                WipeClipboard()
                Wipe.Dispose()
                If Book IsNot Nothing Then
                    If Book.IsUnlocked AndAlso Book.IsDirty Then
                        Dim WhyNot As String = ""
                        ' Save is called directly rather than through WriteBook, so no dialog is
                        ' shown during disposal.
                        Book.Save(WhyNot)
                    End If
                    Book.Dispose()
                End If
            Catch
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary> Unlocks the book: a file that cannot be read stays locked, one with no
    ''' keys yet is set up, any other is opened. Returns whether it opened. </summary>
    Public Async Function UnlockAsync() As Task(Of Boolean)
        ' Both Later and the Unlock button can start this. The flag keeps a second unlock from
        ' starting while the first waits on a dialog.
        If Book Is Nothing OrElse Unlocking Then
            Return False
        End If
        If Book.IsUnlocked Then
            Return True
        End If
        Unlocking = True
        Try
            If Book.ReadFailed Then
                ShowLocked()
                Return False
            End If
            If Not Book.HasKeys Then
                Return Await StartBookAsync()
            End If
            If Await OpenBookAsync(Book, Surface) Then
                Return Opened()
            End If
            ShowLocked()
            Return False
        Finally
            ' Reset on every exit, including a failed dialog, so the next click can try again.
            Unlocking = False
        End Try
    End Function

    ''' <summary> Opens a locked book: this PC's own keys first, with no question, and
    ''' the passphrase only when none of them opens it. A Hello key that did not open
    ''' it is put in place once the passphrase does, and this PC is given a key if it
    ''' holds none. </summary>
    Public Shared Async Function OpenBookAsync(Book As PasswordBook, Owner As Control) As Task(Of Boolean)
        If Book Is Nothing OrElse Book.ReadFailed OrElse Not Book.HasKeys Then
            Return False
        End If
        If Book.IsUnlocked Then
            Return True
        End If
        Dim Lifted As Byte() = Nothing
        ' The Hello key is tried before the Windows key. Bytes that fail to open the book are kept
        ' in Lifted rather than dropped.
        If Book.HasMachineKey("Hello", Nothing) Then
            Dim HelloBytes = Await HelloKey(False)
            If HelloBytes IsNot Nothing Then
                If Book.UnlockWithMachine("Hello", HelloBytes, Nothing) Then
                    Return True
                End If
                Lifted = HelloBytes
            End If
        End If
        If Book.HasMachineKey("Windows", Nothing) Then
            Dim WindowsBytes = WindowsKey(False)
            If WindowsBytes IsNot Nothing AndAlso Book.UnlockWithMachine("Windows", WindowsBytes, Nothing) Then
                Return True
            End If
        End If
        ' The wording depends on whether this PC was ever given a key to the book.
        Dim WhyNot As String = If(Book.HasMachineKey("Hello", Nothing) OrElse Book.HasMachineKey("Windows", Nothing),
            "Type your passphrase to open your passwords.",
            "This PC has not opened these passwords before. Type your passphrase; it is asked for once on each PC.")
        Dim Theirs As String
        Do
            Theirs = Phraser(Owner, WhyNot)
            If Theirs Is Nothing Then
                Return False
            End If
            ' A wrong passphrase asks again; only cancelling the dialog ends the loop.
            If Book.UnlockWith(Theirs) Then
                Exit Do
            End If
            WhyNot = "That is not the passphrase. Try again."
        Loop
        ' A Hello key that this PC produced but that did not open the book is stored again only
        ' now, after the passphrase has proved the right to it, so the next unlock on this PC
        ' needs no question.
        If Lifted IsNot Nothing Then
            Book.AddMachineKey("Hello", Lifted, Nothing)
            WriteBook(Book, Owner)
        End If
        ' The passphrase opened the book, so this PC is given a key here if the book still holds
        ' none.
        Await GiveKeyAsync(Book, Owner)
        Return True
    End Function

    ''' <summary> Sets up a book that has no keys yet: a passphrase is chosen, this PC
    ''' is given its key, and the book is written and opened. </summary>
    Private Async Function StartBookAsync() As Task(Of Boolean)
        Dim First = "Choose a passphrase for your passwords. It is the only way in on a new or rebuilt PC, and it cannot be found out or reset, so keep it somewhere safe. At least 10 characters; a few words together are easy to remember."
        Dim Theirs As String
        Do
            Theirs = NewPhraser(Surface, First)
            If Theirs Is Nothing Then
                ShowLocked()
                Return False
            End If
            Dim WhyNot As String = ""
            ' Refused passphrases loop the same way. Giving up leaves the book with no keys and
            ' the locked page showing.
            If Book.Start(Theirs, WhyNot) Then
                Exit Do
            End If
            Teller.Invoke(Surface, WhyNot)
        Loop
        ' GiveKeyAsync writes only when it adds a key; SaveNow writes the book either way.
        Await GiveKeyAsync(Book, Surface)
        SaveNow()
        Return Opened()
    End Function

    ''' <summary> Gives this PC a key to the book when it holds none: a Hello key where
    ''' one can be had, else a Windows one; the book is written when a key is added. </summary>
    Private Shared Async Function GiveKeyAsync(Book As PasswordBook, Owner As Control) As Task
        ' Any machine key already in the book stops this, so a book that holds only a key of the
        ' other kind is left as it is.
        If Book.HasMachineKey("Hello", Nothing) OrElse Book.HasMachineKey("Windows", Nothing) Then
            Return
        End If
        Dim HelloBytes = Await HelloKey(True)
        If HelloBytes IsNot Nothing AndAlso Book.AddMachineKey("Hello", HelloBytes, Nothing) Then
            WriteBook(Book, Owner)
            Return
        End If
        Dim WindowsBytes = WindowsKey(True)
        If WindowsBytes IsNot Nothing AndAlso Book.AddMachineKey("Windows", WindowsBytes, Nothing) Then
            WriteBook(Book, Owner)
        End If
    End Function

#Region "Dialogs and keys, each of which can be replaced"
    ''' <summary> Asks for the passphrase of a book; Nothing when given up. </summary>
    Public Shared Property Phraser As Func(Of Control, String, String) = AddressOf PasswordDialogs.AskPassphrase
    ''' <summary> Asks for a new passphrase; Nothing when given up. </summary>
    Public Shared Property NewPhraser As Func(Of Control, String, String) = AddressOf PasswordDialogs.AskNewPassphrase
    ''' <summary> Edits a login, new or not; True when it was kept. </summary>
    Public Shared Property Editor As Func(Of Control, PasswordEntry, Boolean, Boolean) = AddressOf PasswordDialogs.EditEntry
    ''' <summary> Tells something. </summary>
    Public Shared Property Teller As Action(Of Control, String) = AddressOf PasswordDialogs.Tell
    ''' <summary> Asks a yes-or-no question. </summary>
    Public Shared Property Asker As Func(Of Control, String, Boolean) = AddressOf PasswordDialogs.Ask
    ''' <summary> Asks for the file to bring logins in from; empty when given up. </summary>
    Public Shared Property Chooser As Func(Of Control, String) = AddressOf PasswordDialogs.ChooseExport
    ''' <summary> This PC's Hello key, or Nothing where there is none; the flag is True
    ''' when this PC is being given a key. </summary>
    Public Shared Property HelloKey As Func(Of Boolean, Task(Of Byte())) = AddressOf MachineKeys.HelloKeyAsync
    ''' <summary> As above, with the Windows key. </summary>
    Public Shared Property WindowsKey As Func(Of Boolean, Byte()) = AddressOf MachineKeys.WindowsKey
    ''' <summary> Puts text on the clipboard. </summary>
    Public Shared Property Copier As Action(Of String) = AddressOf PutOnClipboard
#End Region

End Class
