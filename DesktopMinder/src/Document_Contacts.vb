Option Explicit On
Option Strict On

''' <summary>
''' The document that holds a book of contacts, showing it in a list whose rows are
''' the people and whose columns are the things said of them. The things set in the
''' list can be changed, opened in a page of their own, found, joined together by a
''' category, exported, and brought in from other lists.
''' </summary>
''' <remarks>
''' A book edits in memory and is written back on a pause, and again when the
''' document lets go of it.
''' </remarks>
<OpensFiles>
<OpensFolders>
Public Class Document_Contacts
    Inherits Document_Base

    ' ========== Documents that claim a file ==========

    ''' <summary>
    ''' Whether a document of this kind takes the file at the given path: a vCard
    ''' file whose lines name no book of their own.
    ''' </summary>
    Public Shared Function ClaimsFile(FullPath As String) As Boolean

        ' A vCard file whose lines name a book of its own is not claimed here.
        Return FenreVel.ContactList.IsVCard(FullPath) AndAlso
               FenreVel.ContactList.BookHolding(FullPath) = ""

    End Function

    ''' <summary>
    ''' Whether a document of this kind takes the folder at the given path, the
    ''' whole book of contacts in it, unless a book document is already in use.
    ''' </summary>
    Public Shared Function ClaimsFolder(FullPath As String) As Boolean

        ' A book folder is only claimed while no book document is in use.
        Return FenreVel.ContactList.IsBookFolder(FullPath) AndAlso
               Not Document_ContactBook.InUse

    End Function

    Public Overrides Function FolderKindText() As String

        Return "Contacts"

    End Function

    ' ========== The plaque that names a people's document ==========

    ''' <summary>
    ''' The plaque mark, in the place of the toolbars and the tabs.
    ''' </summary>
    Public Shared Function ContactBadge(Side As Integer) As Drawing.Image

        ' The shared cache may be reached from more than one document at once. A mark that
        ' fails to draw gives Nothing and is not kept, so the next call tries again.
        SyncLock Badges
            Dim Mark As Drawing.Image = Nothing
            If Badges.TryGetValue(Side, Mark) Then Return Mark
            Try
                Dim Frame As Drawing.Image = SettingsShortcuts.Drawn(CChar(Document_Contacts.BadgeGlyph), Side)
                Badges(Side) = Frame
                Return Frame
            Catch
                Return Nothing
            End Try
        End SyncLock

    End Function

    ''' <summary>
    ''' The plaque's mark, kept once for each size of it.
    ''' </summary>
    Private Shared ReadOnly Badges As New Generic.Dictionary(Of Integer, Drawing.Image)

    Public Overrides Function Badge(Side As Integer) As Drawing.Image

        Return ContactBadge(Side)

    End Function

    Public Const NewGlyph As String = ChrW(&HE710)
    Public Const EditGlyph As String = ChrW(&HE70F)
    Public Const BadgeGlyph As String = ChrW(&HE77B)

    Private Bar As Panel
    Private Heading As Label
    Private WithEvents cmd_New As Button
    Private WithEvents cmd_Edit As Button
    Private WithEvents cmd_Delete As Button
    Private WithEvents Search As TextBox
    ''' <summary>
    ''' Typing in the search and changes to the book both restart this 250 ms wait, so the grid
    ''' is refilled once they settle.
    ''' </summary>
    Private WithEvents Pause As New Timer With {.Interval = 250}
    Private ReadOnly Tips As New ToolTip

    Private Body As Panel
    Private WithEvents Grid As DataGridView
    Private Notice As Panel
    Private lbl_Notice As Label
    Private WithEvents cmd_Google As Button
    Private WithEvents cmd_NotNow As Button
    Private Status As Label

    ''' <summary>
    ''' The book that is in the window.
    ''' </summary>
    Private Book As FenreVel.ContactList = Nothing

    ''' <summary>
    ''' The contacts as the window lays them, so that a row finds the card on it.
    ''' </summary>
    Private Shown As New Generic.List(Of FenreVel.Contact)

    ''' <summary>
    ''' The category the window shows, or "Everyone" for every contact. It is kept
    ''' here rather than passed to the book, because the window shows by it and
    ''' never changes the book with it.
    ''' </summary>
    Private _Category As String = "Everyone"

    ''' <summary>
    ''' True only while Refill rebuilds the rows. Selection and edit events raised by that
    ''' rebuild are passed over, and a Refill reached from inside one returns at once.
    ''' </summary>
    Private Filling As Boolean = False
    ''' <summary>
    ''' Once set, by a new contact, an import or "Not now", the offer stays hidden even when the
    ''' book is empty. Nothing shown here sets it back to False, and LoadDocument leaves it as
    ''' it was.
    ''' </summary>
    Private Declined As Boolean = False
    Private Offering As Boolean = False

    ''' <summary>
    ''' The shrunken faces the list shows, caught once for each picture.
    ''' </summary>
    Private ReadOnly Faces As New Generic.Dictionary(Of String, Drawing.Image)(StringComparer.OrdinalIgnoreCase)
    Private Const FaceColumn As Integer = 0
    Private Const NameColumn As Integer = 1
    Private Const CategoriesColumn As Integer = 2
    Private Const PhoneColumn As Integer = 3
    Private Const EmailColumn As Integer = 4
    Private Const OrganizationColumn As Integer = 5

    ''' <summary>
    ''' Whether the document has changes waiting to be saved.
    ''' </summary>
    Private Owed As Boolean = False

    ''' <summary>
    ''' The wait before writing owed changes: a minute by default, shortened for book folders in
    ''' LoadDocument.
    ''' </summary>
    Private WithEvents Flush As New Timer With {.Interval = 60000}

    ''' <summary>
    ''' Whether pictures are being brought in to this book, to keep that from
    ''' running twice at once.
    ''' </summary>
    Private BringingIn As Boolean = False

    ''' <summary>
    ''' The cancelling of the bringing in that is under way.
    ''' </summary>
    Private Stopping As Threading.CancellationTokenSource = Nothing

    ''' <summary>
    ''' The grid's menu last shown, let go when the next is made or the document goes.
    ''' </summary>
    Private Menued As ContextMenuStrip = Nothing

    Protected Overrides Function BuiltDisplay() As Control

        Furnish()

        Return Body

    End Function

    Private Sub Furnish()

        Bar = New Panel
        Heading = New Label
        cmd_New = New Button
        cmd_Edit = New Button
        cmd_Delete = New Button
        Search = New TextBox
        Body = New Panel
        Notice = New Panel
        lbl_Notice = New Label
        cmd_Google = New Button
        cmd_NotNow = New Button
        Status = New Label
        Grid = New DataGridView

        Dim MainFont = New Font("Segoe UI", 9.0F)

        With Heading
            .Dock = DockStyle.Left
            .AutoSize = True
            .TextAlign = ContentAlignment.MiddleLeft
            .Padding = New Padding(8, 0, 4, 0)
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
            .ForeColor = System.Drawing.Color.DimGray
            .Text = "Contacts"
        End With

        Glyphed(cmd_New, Document_Contacts.NewGlyph, "New contact")
        Glyphed(cmd_Edit, Document_Contacts.EditGlyph, "Edit the selected contacts")
        Glyphed(cmd_Delete, ChrW(&HE74D), "Delete the selected contacts")
        With cmd_Delete
            .Name = "Delete"
            .AccessibleName = "Delete the selected contacts"
            .TabStop = False
            .CausesValidation = False
            ' Delete and Edit wait for a row to be chosen.
            .Enabled = False
        End With

        With Search
            .Dock = DockStyle.Right
            .Width = 220
            .Font = MainFont
            FenreVel.Net48.PlaceholderText(Search) = "Search"
        End With

        ' Controls docked to one side are laid out from the last added, so Heading, added
        ' last, sits at the far left and the buttons follow it in the order New, Edit, Delete.
        With Bar
            .Dock = DockStyle.Top
            .Height = 28
            .BackColor = System.Drawing.Color.White
            .Padding = New Padding(0, 2, 6, 2)
            .Controls.Add(Search)
            .Controls.Add(Me.cmd_Delete)
            .Controls.Add(Me.cmd_Edit)
            .Controls.Add(Me.cmd_New)
            .Controls.Add(Heading)
        End With

        With Grid
            .Dock = DockStyle.Fill
            .BorderStyle = BorderStyle.None
            .BackgroundColor = System.Drawing.Color.White
            .Font = MainFont
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeRows = False
            .RowHeadersVisible = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = True
            .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            .GridColor = System.Drawing.Color.Gainsboro
            .StandardTab = True
        End With
        Grid.RowTemplate.Height = 36
        ' A drop is taken when any dropped file is an existing vCard; only those files are
        ' brought in, each on its own.
        DropSite.Attach(Grid, New Thing_Taker(
                           "The contacts",
                           Function(Load As Handover) If(
                               Load.Files().Any(Function(P) IO.File.Exists(P) AndAlso FenreVel.ContactList.IsVCard(P)),
                               Landing.Yes(DragDropEffects.Copy, ""),
                               Landing.No("The contacts take vCard files")),
                           Sub(Load As Handover)
                               For Each VcfPath In Load.Files().
                                                  Where(Function(P) IO.File.Exists(P) AndAlso FenreVel.ContactList.IsVCard(P))
                                   BringIn(VcfPath)
                               Next
                           End Sub), Nothing, Nothing, Nothing, Nothing)

        ' The picture comes first, for the eye to catch before reading what is said.
        Dim FaceColumn As New DataGridViewImageColumn() With {.HeaderText = "",
                                                              .Width = 40,
                                                              .ReadOnly = True,
                                                              .ImageLayout = DataGridViewImageCellLayout.Zoom}
        ' Without this a row with no picture shows the column's missing-image mark instead of
        ' an empty cell.
        FaceColumn.DefaultCellStyle.NullValue = Nothing
        Grid.Columns.Add(FaceColumn)
        Grid.Columns.Add(TextColumn("Name", 200))
        Grid.Columns.Add(TextColumn("Categories", 150))
        Grid.Columns.Add(TextColumn("Phone", 130))
        Grid.Columns.Add(TextColumn("Email", 200))
        Grid.Columns.Add(TextColumn("Organization", 160))
        FenreVel.GridBand.Attach(Grid, 1)

        With lbl_Notice
            .Dock = DockStyle.Fill
            .Font = MainFont
            .Padding = New Padding(10, 6, 10, 0)
            .Text = "No contacts yet. Google Contacts can be opened as a page here; choose Export there, and the file it puts in Downloads is brought in. Or drop any vCard file on this list."
        End With
        With cmd_Google
            .Text = "Open Google Contacts"
            .Font = MainFont
            .Size = New Drawing.Size(150, 26)
            .UseVisualStyleBackColor = True
        End With
        With cmd_NotNow
            .Text = "Not now"
            .Font = MainFont
            .Size = New Drawing.Size(80, 26)
            .UseVisualStyleBackColor = True
        End With
        Dim OfferButtons As New FlowLayoutPanel With {.Dock = DockStyle.Right,
                                                      .Width = 250,
                                                      .FlowDirection = FlowDirection.LeftToRight,
                                                      .Padding = New Padding(0, 20, 0, 0),
                                                      .WrapContents = False}
        OfferButtons.Controls.Add(cmd_Google)
        OfferButtons.Controls.Add(cmd_NotNow)
        With Notice
            .Dock = DockStyle.Top
            .Height = 70
            .BackColor = System.Drawing.Color.LightYellow
            .Visible = False
            .Controls.Add(lbl_Notice)
            .Controls.Add(OfferButtons)
        End With

        With Status
            .Dock = DockStyle.Bottom
            .Height = 22
            .Font = New Font("Segoe UI", 8.5F)
            .ForeColor = System.Drawing.Color.DimGray
            .Padding = New Padding(8, 0, 0, 0)
            .TextAlign = ContentAlignment.MiddleLeft
            .Visible = False
        End With

        ' The filling grid is added first so it is laid out last and takes only the room left
        ' between the notice and the status line.
        With Body
            .Dock = DockStyle.Fill
            .BackColor = System.Drawing.Color.White
            .Controls.Add(Grid)
            .Controls.Add(Notice)
            .Controls.Add(Status)
        End With

    End Sub

    Private Sub Glyphed(Button As Button, Glyph As String, Tip As String)

        With Button
            .Dock = DockStyle.Left
            .Width = 30
            .Text = Glyph
            .Font = New Drawing.Font(SettingsShortcuts.GlyphFace(), 10, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .UseVisualStyleBackColor = True
        End With
        Tips.SetToolTip(Button, Tip)
        GlyphButtons.Keep(Button)

    End Sub

    Private Shared Function TextColumn(Header As String, Width As Integer) As DataGridViewTextBoxColumn

        Dim Column As New DataGridViewTextBoxColumn
        Column.HeaderText = Header
        Column.Name = Header
        Column.Width = Width
        ' Sorting stays off so that row i always shows Shown(i); EditCell indexes Shown by the
        ' row number and would reach the wrong card if the rows could be reordered.
        Column.SortMode = DataGridViewColumnSortMode.NotSortable
        Return Column

    End Function


    Public Overrides ReadOnly Property Toolbar As Control
        Get

            Return Bar

        End Get
    End Property

    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)

        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return Task.FromResult(False)

        ' The old book's handler is removed before Book is replaced, and the shared Imported
        ' handler is removed before it is added again, so loading twice never hooks it twice.
        Unhooked()

        Book = ContactBooks.For(NewItem.FullName)
        If Book Is Nothing Then Return Task.FromResult(False)

        If Book.IsBook Then
            Book.Rescan()
            ' A book folder saves after at most 3 seconds. Math.Min keeps a shorter delay
            ' already set through SaveDelay.
            Flush.Interval = Math.Min(Flush.Interval, 3000)
        End If

        ' Both handlers are removed again in Unhooked, which Dispose and the next load call.
        AddHandler Book.Changed, AddressOf OnBookChanged

        AddHandler ContactBooks.Imported, AddressOf OnImported

        _Category = "Everyone"

        Refill()

        Return Task.FromResult(True)

    End Function

    Private Sub Unhooked()

        If Book IsNot Nothing Then RemoveHandler Book.Changed, AddressOf OnBookChanged
        RemoveHandler ContactBooks.Imported, AddressOf OnImported

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)

        If disposing Then

            Try

                ' The save comes first, while the book and timer are still there; a failure in
                ' it is swallowed so the rest of the teardown still runs.
                SaveDocument()

            Catch Fault As Exception

            End Try

            ' A picture fetch still running is cancelled before the document goes.
            StopBringing()

            Flush.Dispose()
            Pause.Stop()
            Pause.Dispose()
            Tips.Dispose()
            If Menued IsNot Nothing Then Menued.Dispose()

            Unhooked()

            For Each Face As Drawing.Image In Faces.Values

                Try

                    Face.Dispose()

                Catch

                End Try

            Next
            Faces.Clear()

        End If

        MyBase.Dispose(disposing)

    End Sub

    ' ========== The facets ==========

    Public ReadOnly Property Contacts As FenreVel.ContactList
        Get

            Return Book

        End Get
    End Property

    Public ReadOnly Property Category As String
        Get

            Return _Category

        End Get
    End Property

    ''' <summary>
    ''' Sets the window showing only the contacts in the category, or, for
    ''' "Everyone" or "", all of them again.
    ''' </summary>
    Public Sub ShowCategory(Name As String)

        ' A blank name means everyone; any other is kept trimmed.
        _Category = If(String.IsNullOrWhiteSpace(Name), "Everyone", Name.Trim())
        Refill()

    End Sub

    ''' <summary>
    ''' How many rows the window holds right now.
    ''' </summary>
    Public ReadOnly Property RowCount As Integer
        Get

            If Grid Is Nothing Then Return 0

            Return Grid.Rows.Count

        End Get
    End Property

    ''' <summary>
    ''' What the window shows of its groups, each caption and the number of
    ''' contacts under it, joined by "|".
    ''' </summary>
    Public Function GroupsShown() As String

        ' Each group becomes its caption, a space and its count, as in "All 12|Family 3".
        Return String.Join("|", Parts().
                           Select(Function(P) CaptionOf(P.Key) & " " & P.Value))

    End Function

    ' ========== The contacts under a document ==========

    Private Function Parts() As Generic.List(Of Generic.KeyValuePair(Of String, Integer))

        If Book Is Nothing Then Return New Generic.List(Of Generic.KeyValuePair(Of String, Integer))

        Return Book.Categories()

    End Function

    Private Shared Function CaptionOf(Key As String) As String

        '   The part that holds every contact is shown as "All".

        Return If(Key.Equals("Everyone", StringComparison.OrdinalIgnoreCase), "All", Key)

    End Function

    Public Overrides Function Facets() As Generic.IList(Of Facet)

        Dim Found As New Generic.List(Of Facet)

        For Each Part In Parts()

            If Part.Key.Equals("Everyone", StringComparison.OrdinalIgnoreCase) Then

                Found.Add(New Facet(Part.Key, CaptionOf(Part.Key), "Every contact"))

            Else

                Found.Add(New Facet(Part.Key, Part.Key, "Contacts in the " & Part.Key & " category"))

            End If

        Next

        Return Found

    End Function

    Public Overrides ReadOnly Property FacetNow As String
        Get

            ' With no book there is no facet in use.
            Return If(Book Is Nothing, "", _Category)

        End Get
    End Property

    Public Overrides Sub ApplyFacet(Key As String)

        ShowCategory(Key)

    End Sub

    ''' <summary>
    ''' The menu for a facet of the document, offering to bring in the web pictures
    ''' of the contacts it narrows them to.
    ''' </summary>
    Public Overrides Function FacetMenu(Key As String) As ContextMenuStrip

        If Book Is Nothing Then Return Nothing

        Dim Menu As New ContextMenuStrip
        Dim All As Boolean = Key.Equals("Everyone", StringComparison.OrdinalIgnoreCase)
        ' A blank key gets an empty menu.
        If Key <> "" Then

            Dim Under As List(Of FenreVel.Contact) = If(All,
                                                        Book.Contacts.ToList(),
                                                        Book.InCategory(Key))
            Dim Waiting As Integer = FenreVel.ContactList.WebPictures(Under).Count
            ' "All" is only put in for the everyone facet with more than one picture, as in
            ' "Bring In All 5 Pictures" or "Bring In 1 Picture".
            If Waiting > 0 Then Menu.Items.Add(ItemMenu.Verb(
                                               "Bring In " &
                                               If(All AndAlso Waiting > 1, "All ", "") & Waiting &
                                               If(Waiting = 1, " Picture", " Pictures"),
                                               Sub() BringPicturesInAsked(Under), True, ""))

        End If
        Return Menu

    End Function

    ''' <summary>
    ''' Whether the offer to import contacts is showing in the window.
    ''' </summary>
    Public ReadOnly Property NoticeShowing As Boolean
        Get

            Return Offering

        End Get
    End Property

    Private Sub Refill()

        ' Nothing is filled before Furnish has made the columns, after the grid is gone, or
        ' while a fill is already under way.
        If Book Is Nothing OrElse Filling OrElse Grid Is Nothing OrElse
           Grid.IsDisposed OrElse Grid.Columns.Count = 0 Then Return
        Filling = True
        Try

            ' The rows are made anew below, so the choice is remembered by Uid and set again
            ' afterwards. A chosen card that no longer passes the search or category is left
            ' unchosen.
            Dim WasChosen As HashSet(Of String) = New HashSet(Of String)(Chosen().
                                                                         Select(Function(C) C.Uid),
                                                                         StringComparer.OrdinalIgnoreCase)

            ' A category no longer in the book falls back to showing everyone.
            If Not _Category.Equals("Everyone", StringComparison.OrdinalIgnoreCase) AndAlso
               Not Parts().Any(Function(P) P.Key.Equals(_Category,
                                                         StringComparison.CurrentCultureIgnoreCase)) Then _Category = "Everyone"

            ' The search narrows first, then the category.
            Dim What As List(Of FenreVel.Contact) = Book.Search(Search.Text)
            If Not _Category.Equals("Everyone", StringComparison.OrdinalIgnoreCase) Then What = What.Where(Function(C) C.HasCategory(_Category)).ToList()

            Grid.SuspendLayout()
            Grid.Rows.Clear()
            ' Shown is the same list, in the same order, as the rows about to be added, so row
            ' i and Shown(i) are one card until the next refill.
            Shown = What
            For Each Card In What

                Dim AtRow As Integer = Grid.Rows.Add(FaceOf(Card), Card.DisplayName, Card.CategoryList,
                                                     Card.MainPhone, Card.MainEmail, Card.Organization)
                Grid.Rows(AtRow).Tag = Card

            Next
            ' The rows just added may come in with one already chosen; clearing first leaves
            ' only the remembered cards chosen.
            Grid.ClearSelection()
            For Each ARow As DataGridViewRow In Grid.Rows

                Dim Card As FenreVel.Contact = TryCast(ARow.Tag, FenreVel.Contact)
                If Card IsNot Nothing AndAlso WasChosen.Contains(Card.Uid) Then ARow.Selected = True

            Next
            Grid.ResumeLayout()

            ' The count is of the whole book, not of the rows the search and category leave.
            Heading.Text = Book.Count & If(Book.Count = 1, " contact", " contacts")
            ' The offer shows only for an empty book whose offer has not been turned down.
            Offering = Book.IsEmpty AndAlso Not Declined
            Notice.Visible = Offering

            ' These are set here as well because SelectionChanged is passed over while Filling
            ' is true.
            cmd_Edit.Enabled = Grid.SelectedRows.Count > 0
            cmd_Delete.Enabled = Grid.SelectedRows.Count > 0

            ' Categories and their counts may have changed, so the facets are told.
            RaiseFacetsChanged()

        Finally
            ' Filling is cleared even when a step fails, or every later Refill would return at
            ' once.
            Filling = False
        End Try

    End Sub

    Private Function FaceOf(Card As FenreVel.Contact) As Drawing.Image

        If Card Is Nothing OrElse Not Card.HasPhoto Then Return Nothing

        ' The key changes whenever the picture does. A card with Uid "7f" and 2048 picture
        ' bytes is kept under "7f|" & Photo & "|2048", so new bytes make a new entry; old
        ' entries stay until Dispose.
        Dim MustBe As String = Card.Uid & "|" & Card.Photo & "|" & If(Card.PhotoBytes Is Nothing, 0, Card.PhotoBytes.Length)
        Dim Kept As Drawing.Image = Nothing
        If Faces.TryGetValue(MustBe, Kept) Then Return Kept

        Dim Shrunk As Drawing.Image = Nothing
        Try

            Dim Bytes() As Byte = Book.PhotoBytesOf(Card)
            If Bytes IsNot Nothing AndAlso Bytes.Length > 0 Then

                Using Frame As New IO.MemoryStream(Bytes)

                    Using Big As System.Drawing.Image = System.Drawing.Image.FromStream(Frame)
                        ' 32 by 32 fits the 36-pixel rows and the 40-pixel picture column.
                        Shrunk = New Drawing.Bitmap(Big, New Drawing.Size(32, 32))
                    End Using
                End Using
            End If
        Catch Failed As Exception
            Shrunk = Nothing
        End Try

        ' A picture that could not be read is kept as Nothing too, so it is not decoded again
        ' on every refill until its key changes.
        Faces(MustBe) = Shrunk
        Return Shrunk

    End Function

    ''' <summary>
    ''' An empty text hides the status line.
    ''' </summary>
    Private Sub Said(Text As String)

        If Status Is Nothing Then Return
        Status.Text = Text
        Status.Visible = Text <> ""

    End Sub

    ''' <summary>
    ''' The changing of the book. Changes can come in bursts, so the window is
    ''' refilled only once the pause has run out.
    ''' </summary>
    Private Sub OnBookChanged()

        Try

            If Onscreen Is Nothing OrElse Onscreen.IsDisposed Then Return
            Dim Bit As Control = Document_Base.Reachable(Onscreen)
            ' The book may change off the drawing thread, and the pause timer has to be
            ' started on it, so the start is posted there. With no control to post through and
            ' not on the drawing thread, the change is dropped.
            If Bit IsNot Nothing AndAlso Bit.InvokeRequired Then

                Bit.BeginInvoke(Sub() Pause.Start())

            ElseIf Bit IsNot Nothing OrElse Document_Base.OnDrawingThread Then

                ' Starting again after a stop makes a burst of changes give one refill, 250 ms
                ' after the last of them.
                Pause.Stop()
                Pause.Start()
            End If
        Catch Failed As Exception

        End Try

    End Sub
    Private Sub Pause_Tick(sender As Object, e As EventArgs) Handles Pause.Tick

        ' Stopping here makes the pause fire once for each burst rather than every 250 ms.
        Pause.Stop()
        Refill()

    End Sub
    Private Sub Search_TextChanged(sender As Object, e As EventArgs) Handles Search.TextChanged

        Pause.Stop()
        Pause.Start()

    End Sub

    Private Sub Grid_SelectionChanged(sender As Object, e As EventArgs) Handles Grid.SelectionChanged

        If Filling Then Return
        cmd_Edit.Enabled = Grid.SelectedRows.Count > 0
        cmd_Delete.Enabled = Grid.SelectedRows.Count > 0

    End Sub

    Private Sub Grid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles Grid.CellEndEdit

        If Filling OrElse e.RowIndex < 0 OrElse e.RowIndex >= Grid.Rows.Count Then Return
        Dim Card As FenreVel.Contact = TryCast(Grid.Rows(e.RowIndex).Tag, FenreVel.Contact)
        If Card Is Nothing Then Return
        Dim Value As String = If(Grid(e.ColumnIndex, e.RowIndex).Value Is Nothing, "", Grid(e.ColumnIndex, e.RowIndex).Value.ToString())
        ' The column's Name is its header text, set in TextColumn, and Applied switches on
        ' that name, so renaming a header changes which edits reach the card. The picture
        ' column has no name and so falls to Case Else.
        Applied(Card, Grid.Columns(e.ColumnIndex).Name, Value)

    End Sub

    ''' <summary>
    ''' Changes one cell of the shown row, as typing into the grid would.
    ''' </summary>
    Public Sub EditCell(Row As Integer, Column As String, Typed As String)

        ' A row outside the rows shown is ignored.
        If Row >= 0 AndAlso Row < Shown.Count Then Applied(Shown(Row), Column, Typed)

    End Sub

    ''' <summary>
    ''' The change of one thing about one card, by the name of the grid's column.
    ''' Nothing is touched when the value is the same as before.
    ''' </summary>
    Private Sub Applied(Card As FenreVel.Contact, Column As String, Typed As String)

        ' Nothing becomes "", and the value is trimmed. A value equal to the old one, compared
        ' with case, changes nothing and marks nothing owed.
        Dim Value As String = (If(Typed, "")).Trim()
        Select Case Column

            Case "Name"
                If Value = Card.DisplayName Then Return
                Card.SetName(Value)

            Case "Categories"
                If Value = Card.CategoryList Then Return
                Card.SetCategories(Value)

            Case "Phone"
                If Value = Card.MainPhone Then Return
                ReplacedMain(Card.Phones, Value)

            Case "Email"
                If Value = Card.MainEmail Then Return
                ReplacedMain(Card.Emails, Value)

            Case "Organization"
                If Value = Card.Organization Then Return
                Card.Organization = Value

            Case Else
                Return

        End Select
        ' Every change that gets this far marks the card and restarts the save wait.
        Book.Touch(Card)
        Saved()

    End Sub

    ''' <summary>
    ''' The change of a card's main value of a kind: the preferred one, or else the
    ''' first, is changed; an empty value removes it, and a card with none gets a
    ''' new one.
    ''' </summary>
    Private Shared Sub ReplacedMain(Fields As Generic.List(Of FenreVel.ContactField), Typed As String)

        ' The preferred value is the main one; failing that, the first.
        Dim Main As FenreVel.ContactField = Fields.FirstOrDefault(Function(F) F.Preferred)
        If Main Is Nothing AndAlso Fields.Count > 0 Then Main = Fields(0)
        ' An empty value removes the main one; a card with none gets a new value with no
        ' types; otherwise the main one is overwritten in place.
        If Typed = "" Then
            If Main IsNot Nothing Then Fields.Remove(Main)
        ElseIf Main Is Nothing Then
            Fields.Add(New FenreVel.ContactField(Typed, {}))
        Else
            Main.Value = Typed
        End If

    End Sub

    ' ========== Saving a book on a pause ==========

    Private Sub Saved()

        ' Each change restarts the wait, so the book is written one interval after the last
        ' change, not after the first.
        Owed = True
        Flush.Stop()
        Flush.Start()

    End Sub


    Private Sub Flush_Tick(sender As Object, e As EventArgs) Handles Flush.Tick

        SaveDocument()

    End Sub

    Public Property SaveDelay As Integer
        Get

            Return Flush.Interval

        End Get
        Set(value As Integer)

            ' A forms Timer does not take an interval below 1, so smaller values are raised to
            ' 1 ms.
            Flush.Interval = Math.Max(1, value)

        End Set
    End Property

    Public Function Chosen() As Generic.List(Of FenreVel.Contact)

        '   The contacts set in the chosen rows.

        Dim Picked As New Generic.List(Of FenreVel.Contact)
        If Grid Is Nothing Then Return Picked
        ' Rows are walked in grid order, so the cards come back in the order shown rather than
        ' the order they were clicked.
        For Each ARow As DataGridViewRow In Grid.Rows

            If Not ARow.Selected Then Continue For
            Dim Card As FenreVel.Contact = TryCast(ARow.Tag, FenreVel.Contact)
            If Card IsNot Nothing Then Picked.Add(Card)

        Next

        Return Picked

    End Function

    ''' <summary>
    ''' The rows of the given contacts chosen, and the rest left out. What is not
    ''' shown chooses nothing.
    ''' </summary>
    Public Sub SelectRows(Uids As IEnumerable(Of String))

        ' Nothing counts as no Uids, which leaves every row unchosen.
        Dim Minded As New Generic.HashSet(Of String)(If(Uids, Array.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
        Grid.ClearSelection()
        For Each ARow As DataGridViewRow In Grid.Rows

            Dim Card As FenreVel.Contact = TryCast(ARow.Tag, FenreVel.Contact)
            If Card IsNot Nothing AndAlso Minded.Contains(Card.Uid) Then ARow.Selected = True

        Next

    End Sub

    Public Overrides Function SelectedItems() As Generic.IList(Of FileItem)

        Return MyBase.SelectedItems

    End Function

    ''' <summary>
    ''' The opening of the menu by the right button of the mouse on a row.
    ''' </summary>
    Private Sub Grid_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles Grid.CellMouseDown

        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 Then Return
        ' Right-clicking a row outside the choice makes it the only one chosen; on a chosen
        ' row the whole choice is kept, so the menu acts on all of it.
        If Not Grid.Rows(e.RowIndex).Selected Then

            Grid.ClearSelection()
            Grid.Rows(e.RowIndex).Selected = True

        End If
        If Menued IsNot Nothing Then Menued.Dispose()
        Menued = MenuFor()
        Menued.Show(Cursor.Position)

    End Sub

    Private Sub Grid_MouseUp(sender As Object, e As MouseEventArgs) Handles Grid.MouseUp

        ' Rows are handled by CellMouseDown. A right-click elsewhere clears the choice, so the
        ' menu offers only a new contact and pictures.
        If e.Button <> MouseButtons.Right OrElse Grid.HitTest(e.X, e.Y).RowIndex >= 0 Then Return
        Grid.ClearSelection()
        If Menued IsNot Nothing Then Menued.Dispose()
        Menued = MenuFor()
        Menued.Show(Grid, e.Location)

    End Sub
    Private Sub Grid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles Grid.CellDoubleClick

        If e.RowIndex < 0 Then Return
        EditChosen()

    End Sub

    ''' <summary>
    ''' The menu for the chosen contacts together: opening them, turning a category
    ''' on and off, exporting and deleting; only creation and pictures when none is
    ''' chosen.
    ''' </summary>
    Public Function MenuFor() As ContextMenuStrip

        Dim Menu As New ContextMenuStrip
        Dim Under As List(Of FenreVel.Contact) = Chosen()
        Menu.Items.Add(ItemMenu.Verb("New Contact", Sub() NewContact(), True, ""))
        ' With nothing chosen, pictures are counted over every row shown, and only then is
        ' "All" put in the caption.
        Dim Waiting As Integer = FenreVel.ContactList.WebPictures(If(Under.Count > 0, Under, Shown)).Count
        If Waiting > 0 Then Menu.Items.Add(ItemMenu.Verb(
                                           "Bring In " &
                                           If(Under.Count = 0 AndAlso Waiting > 1, "All ", "") & Waiting &
                                           If(Waiting = 1, " Picture", " Pictures"),
                                           Sub() BringPicturesInAsked(If(Under.Count > 0, Under, Shown.ToList())), True, ""))

        ' Everything below needs at least one chosen contact.
        If Under.Count = 0 Then Return Menu

        Menu.Items.Add(ItemMenu.Verb(If(Under.Count = 1, "Open", "Open " & Under.Count & " Contacts"),
                                     Sub() EditChosen(), True, ""))

        Dim PartsMenu As New ToolStripMenuItem("Categories")
        For Each Named In Book.CategoryNames()

            Dim AnItem As ToolStripMenuItem = ItemMenu.Verb(Named,
                                                            Sub() ToggleCategory(Named), True, "")
            Dim Held As Integer = Under.Where(Function(C) C.HasCategory(Named)).Count()
            ' Held against the number chosen: none holding it is unchecked, all is checked,
            ' some is indeterminate. With 3 chosen and 2 holding, the mark is indeterminate.
            AnItem.CheckState = If(Held = 0,
                                   CheckState.Unchecked,
                                   If(Held = Under.Count, CheckState.Checked, CheckState.Indeterminate))
            PartsMenu.DropDownItems.Add(AnItem)

        Next
        ' The separator is only put in when there are names above it.
        If PartsMenu.DropDownItems.Count > 0 Then PartsMenu.DropDownItems.Add(New ToolStripSeparator())
        PartsMenu.DropDownItems.Add(ItemMenu.Verb("New Category...", Sub() NewCategory(), True, ""))
        Menu.Items.Add(PartsMenu)
        Menu.Items.Add(ItemMenu.Verb(If(Under.Count = 1, "Export...", "Export " & Under.Count & " Contacts..."),
                                     Sub() ExportAsked(), True, ""))
        Menu.Items.Add(New ToolStripSeparator())
        Menu.Items.Add(ItemMenu.Verb(If(Under.Count = 1, "Delete", "Delete " & Under.Count & " Contacts"),
                                     Sub() DeleteChosen(False), True, ""))
        Return Menu

    End Function

    ''' <summary>
    ''' The category that a new contact starts in, or "" for none.
    ''' </summary>
    Private Function StartsIn() As String

        ' Outside "Everyone", a new contact starts in the category shown.
        If Not _Category.Equals("Everyone", StringComparison.OrdinalIgnoreCase) Then Return _Category
        Return ""

    End Function

    ''' <summary>
    ''' Sets a category on the chosen contacts, or takes it away from all of them if
    ''' each holds it already.
    ''' </summary>
    Public Sub ToggleCategory(Name As String)

        Dim Under As List(Of FenreVel.Contact) = Chosen()
        If Under.Count = 0 OrElse String.IsNullOrWhiteSpace(Name) Then Return
        ' The category is taken away only when every chosen contact holds it; a mixed choice
        ' has it set on all. Saved is called either way.
        If Under.All(Function(C) C.HasCategory(Name)) Then

            Book.Uncategorize(Under, Name)

        Else

            Book.Categorize(Under, Name)

        End If
        Saved()

    End Sub

    Private Sub NewCategory()

        Dim Under As List(Of FenreVel.Contact) = Chosen()
        If Under.Count = 0 Then Return
        ' InputBox gives "" when cancelled, which the check below turns into doing nothing.
        Dim Name As String = InputBox("The category to put " & If(Under.Count = 1, "this contact",
                                                                  "these " & Under.Count & " contacts") & " in:",
                                      "New Category").Trim()
        If Name = "" Then Return
        Book.Categorize(Under, Name)
        Saved()

    End Sub


    ''' <summary>
    ''' Deletes the chosen contacts, asking first unless Sure; gives back how many
    ''' were deleted.
    ''' </summary>
    Public Function DeleteChosen(Sure As Boolean) As Integer

        Dim Under As List(Of FenreVel.Contact) = Chosen()
        If Under.Count = 0 Then Return 0
        ' Sure skips the question. A "No" deletes nothing and gives back 0.
        If Not Sure AndAlso Not FenreVel.SuperMessages.AskBox(
            If(Under.Count = 1, "Delete " & Under(0).DisplayName & "?",
               "Delete these " & Under.Count & " contacts?"), "", MessageBoxIcon.Question) Then Return 0
        Dim GottenRidOf As Integer = Book.Remove(Under)
        ' Nothing is marked owed when the book removed no contact.
        If GottenRidOf > 0 Then Saved()
        Return GottenRidOf

    End Function

    ' ========== Bringing pictures into the contacts ==========

    ''' <summary>
    ''' Cancels the bringing in that is under way, if there is one.
    ''' </summary>
    Private Sub StopBringing()

        Try

            ' A failure to cancel is swallowed so Dispose carries on.
            If Stopping IsNot Nothing Then Stopping.Cancel()

        Catch Failed As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Whether pictures are being brought in to this book now.
    ''' </summary>
    Public ReadOnly Property IsBringingIn As Boolean
        Get

            Return BringingIn

        End Get
    End Property

    ''' <summary>
    ''' Whether the window is held while the pictures are brought in.
    ''' </summary>
    Public Property HoldsWindow As Boolean = True

    ''' <summary>
    ''' Exports the chosen contacts to a vCard file; gives back how many went.
    ''' </summary>
    Public Function ExportChosen(ToPath As String) As Integer

        Dim Under As List(Of FenreVel.Contact) = Chosen()
        If Under.Count = 0 OrElse String.IsNullOrWhiteSpace(ToPath) Then Return 0
        Try

            Dim Exported As Integer = Book.Export(Under, ToPath, True)
            ' Only the file name is said, not its folder.
            Said(Exported & If(Exported = 1, " contact", " contacts") & " exported to " & IO.Path.GetFileName(ToPath))
            Return Exported

        Catch Failed As Exception

            ' A failed export is said in the status line and counts as 0.
            Said("Could not export: " & Failed.Message)
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Brings in the pictures of the given contacts, or of those shown, that are
    ''' only on the web.
    ''' </summary>
    Public Async Function BringPicturesIn(Optional Whose As IEnumerable(Of FenreVel.Contact) = Nothing) As Task(Of FenreVel.PictureReport)

        If Book Is Nothing Then Return New FenreVel.PictureReport

        ' Only one fetch runs at a time for a document; a second call is told so and gets an
        ' empty report.
        If BringingIn Then

            MailChecks.Tell("Still bringing pictures in; wait until that is done.")
            Return New FenreVel.PictureReport

        End If

        ' With no contacts given, the rows shown are used.
        Dim HasOne As List(Of FenreVel.Contact) = FenreVel.ContactList.WebPictures(If(Whose, Shown))
        If HasOne.Count = 0 Then

            MailChecks.Tell("No picture there is only on the web.")
            Return New FenreVel.PictureReport

        End If

        ' The flag is set before the first Await so a second call made while this one waits is
        ' turned back.
        BringingIn = True
        Stopping = New Threading.CancellationTokenSource
        Dim Window As WorkingHold = Nothing
        Dim Brought As FenreVel.PictureReport = Nothing
        Try

            ' The hold calls StopBringing when it is cancelled, which cancels the token given
            ' to the book.
            If HoldsWindow Then Window = WorkingHold.Over(Onscreen, AddressOf StopBringing)
            MailChecks.Working("Bringing in " & HasOne.Count &
                               If(HasOne.Count = 1, " picture", " pictures") & "...   (Esc cancels)")
            Brought = Await Book.BringPicturesIn(
                HasOne, Sub(Done, Total) MailChecks.Working(
                        "Bringing in pictures: " & Done & " of " & Total & "...   (Esc cancels)"), Stopping.Token, False)

        Finally

            ' This runs on failure and on cancel as well; Stopping is put back to Nothing so a
            ' later StopBringing does nothing.
            If Window IsNot Nothing Then Window.Dispose()
            Stopping.Dispose()
            Stopping = Nothing
            BringingIn = False

        End Try

        ' Only pictures actually brought in mark the book as owed.
        If Brought.Brought > 0 Then Saved()
        MailChecks.Tell(Brought.Summary & ".")
        ' At most six names are listed. With 9 missed, six are named and " and 3 more."
        ' follows.
        If Brought.Missed.Count > 0 Then Said("Not had, and left on the web: " &
                                              String.Join(", ", Brought.Missed.Take(6)) &
                                              If(Brought.Missed.Count > 6,
                                                 " and " & (Brought.Missed.Count - 6) & " more",
                                                 "") & ".")
        Return Brought

    End Function

    Private Async Sub BringPicturesInAsked(Whose As IEnumerable(Of FenreVel.Contact))

        ' This is an Async Sub reached from a menu, so a failure is caught here; uncaught, it
        ' would be raised on the drawing thread's context.
        Try

            Await BringPicturesIn(Whose)

        Catch Failed As Exception

            MailChecks.Tell("Could not bring the pictures in: " & Failed.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Asks where to export the chosen contacts, and exports them there.
    ''' </summary>
    Private Sub ExportAsked()

        Dim Under As List(Of FenreVel.Contact) = Chosen()
        If Under.Count = 0 Then Return
        Using AskingFor As New SaveFileDialog

            AskingFor.Title = "Export Contacts"
            AskingFor.Filter = "vCard files (*.vcf)|*.vcf"
            AskingFor.DefaultExt = "vcf"
            ' One contact is offered its own name as the file name, several are offered
            ' "Contacts".
            AskingFor.FileName = If(Under.Count = 1, Safe(Under(0).DisplayName), "Contacts") & ".vcf"
            If AskingFor.ShowDialog(Onscreen?.FindForm()) <> System.Windows.Forms.DialogResult.OK Then Return
            ExportChosen(AskingFor.FileName)

        End Using

    End Sub

    Private Shared Function Safe(Name As String) As String

        '   The name with the characters a file name cannot hold replaced.

        Dim Called As String = Name
        For Each Riven As Char In IO.Path.GetInvalidFileNameChars()
            Called = Called.Replace(Riven, "-"c)
        Next
        ' Each character a file name cannot hold becomes "-", so "A/B" gives "A-B"; a name
        ' left blank gives "Contact".
        Return If(Called.Trim() = "", "Contact", Called.Trim())

    End Function


    Private Sub cmd_New_Click(sender As Object, e As EventArgs) Handles cmd_New.Click

        NewContact()

    End Sub

    Private Sub cmd_Edit_Click(sender As Object, e As EventArgs) Handles cmd_Edit.Click

        EditChosen()

    End Sub

    Private Sub cmd_Delete_Click(sender As Object, e As EventArgs) Handles cmd_Delete.Click

        DeleteChosen(False)

    End Sub

    ' ========== The pages of the cards ==========

    ''' <summary>
    ''' Opens a new card to be filled in for the book. Gives back whether a page
    ''' was opened.
    ''' </summary>
    Public Function NewContact() As Boolean

        If Book Is Nothing Then Return False

        ' Beginning a contact turns down the import offer as well.
        Declined = True

        Return Opened(Nothing)

    End Function

    ''' <summary>
    ''' Opens the chosen cards. Gives back whether a page was opened.
    ''' </summary>
    Public Function EditChosen() As Boolean

        Dim Under As List(Of FenreVel.Contact) = Chosen()
        If Under.Count = 0 Then Return False
        Return Opened(Under)

    End Function

    Private Function Opened(Cards As IEnumerable(Of FenreVel.Contact)) As Boolean

        '   What was in hand is saved first.

        SaveDocument()

        ' Nothing for Cards opens a blank card that starts in the category shown. An empty
        ' path means no page was written.
        Dim Taken As String = Document_Contact.Written(Book, Cards, StartsIn())
        If Taken = "" Then Return False

        RaiseActivated(New FileItem(Taken))
        Return True

    End Function

    ' ========== Bringing contacts in from Google, and from other listings ==========

    Private Sub cmd_Google_Click(sender As Object, e As EventArgs) Handles cmd_Google.Click

        OpenGoogle()

    End Sub

    Private Sub cmd_NotNow_Click(sender As Object, e As EventArgs) Handles cmd_NotNow.Click

        DeclineImport()

    End Sub

    ''' <summary>
    ''' Says that the offer to import is not wanted now, and hides it.
    ''' </summary>
    Public Sub DeclineImport()

        Declined = True
        Offering = False
        Notice.Visible = False

    End Sub

    Public Function OpenGoogle() As Boolean

        '   Downloads is watched for the export, which is then brought in to this
        ' book; the page is opened as a web shortcut.

        If Book Is Nothing Then Return False

        DeclineImport()
        Try

            ' Downloads is watched before the page opens, so an export that lands quickly is
            ' still caught.
            ContactBooks.WatchDownloads(Book.FullPath, "")
            Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder")
            If Not IO.Directory.Exists(Folder) Then IO.Directory.CreateDirectory(Folder)
            Dim Page As String = IO.Path.Combine(Folder, "Google Contacts.url")
            ' A shortcut left from before is used again; an empty path from the writer means
            ' it could not be made.
            If Not IO.File.Exists(Page) Then Page = WebShortcuts.Write(Folder, "Google Contacts", ContactBooks.GoogleContacts)
            If Page = "" Then Return False
            Said("Waiting for an export to land in Downloads...")
            RaiseActivated(New FileItem(Page))
            Return True
        Catch Failed As Exception
            ' Any failure along the way gives False with no message.
            Return False
        End Try

    End Function

    Private Sub OnImported(ListPath As String, VcfPath As String, Report As FenreVel.MergeReport)

        '   Only an import into this book's own list is shown here.

        Try

            ' Imported comes for every book; paths are compared without case.
            If Book Is Nothing OrElse Not ListPath.Equals(Book.FullPath,
                                                          StringComparison.OrdinalIgnoreCase) Then Return
            Ashore(Sub()
                       Declined = True
                       Said("Brought in from " & IO.Path.GetFileName(VcfPath) & ": " & Report.Summary)
                       Refill()
                   End Sub)

        Catch Failed As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Brings into this book the contacts of the vCard file at the given path.
    ''' Gives back the report, or Nothing when the file could not be read.
    ''' </summary>
    Public Function BringIn(VcfPath As String) As FenreVel.MergeReport

        If Book Is Nothing Then Return Nothing

        ' Nothing back means the file could not be read; nothing else is changed then.
        Dim Reported As FenreVel.MergeReport = ContactBooks.ImportInto(Book.FullPath, VcfPath)
        If Reported Is Nothing Then

            Said("Could not read " & IO.Path.GetFileName(VcfPath))

        Else

            Declined = True
            Said("Brought in from " & IO.Path.GetFileName(VcfPath) & ": " & Reported.Summary)
            Refill()

        End If
        Return Reported

    End Function

    Public Overrides Function TitleOf(Subject As FileItem) As String

        If Subject Is Nothing Then Return "Contacts"

        Try

            ' A book folder is titled "Contacts"; a file "Work.vcf" is titled "Work
            ' (Contacts)".
            If FenreVel.ContactList.IsBookFolder(Subject.FullName) Then

                Return "Contacts"

            Else

                Return IO.Path.GetFileNameWithoutExtension(Subject.FullName) & " (Contacts)"

            End If

        Catch Failed As Exception

            Return MyBase.TitleOf(Subject)

        End Try

    End Function

    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))

        '   For a single item, how many contacts the book holds and its categories.

        MyBase.Describing(Sheet, Items)

        ' The count and categories are only added when one item is described and a book is
        ' loaded.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse Book Is Nothing Then Return

        Try

            Dim First As PropertyGroup = Sheet.GroupNamed("Contacts")
            First.Add("Contacts", Book.Count.ToString())
            First.Add("Categories", String.Join(", ", Book.CategoryNames()))

        Catch Failed As Exception

        End Try

    End Sub

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get

            Return Owed

        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean

        ' The timer is stopped first so a tick already due does not save again. When the save
        ' fails, Owed stays True, but nothing restarts the timer; only a later change, page
        ' opening or disposal tries again.
        Flush.Stop()
        ' Nothing owed, or no book, counts as a good save.
        If Not Owed OrElse Book Is Nothing Then Return True

        Try

            Book.Save()
            Owed = False
            Return True

        Catch Failed As Exception

            Said("Could not save: " & Failed.Message)
            Return False

        End Try
    End Function

End Class
