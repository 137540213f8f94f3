Imports FenreVel

''' <summary>
''' A folder view for a contact book, which opens as a Contacts tab.
'''
''' 1. Folders that hold contact cards open in this Document subclass.
''' 2. A search box stands at the right end of the tab's bar.
''' 3. The contact verbs of the folder menu, the page menu and the drop menu are here: new contact,
'''    rename a category, delete a category, bring pictures in, and import from Google Contacts.
'''    Each works on this tab's own book.
'''
''' A contact's card is a .vcf file standing in the folder that stands for the book, and ContactFacts
''' knows the card's name, its categories and the picture it carries. So the book is its folder--
''' no roster file, none kept--and one tab can be set on a single category, written into the tab.
''' </summary>
<OpensFolders>
Public Class Document_ContactBook
    Inherits Document_Folder

    ''' <summary>
    ''' Whether contact book folders open here. The DM_CONTACTBOOK environment variable set to 0 turns it off.
    ''' </summary>
    Public Shared Property InUse As Boolean = Environment.GetEnvironmentVariable("DM_CONTACTBOOK") <> "0"

    ''' <summary>
    ''' Whether this document claims the folder: a contact book, a folder holding contact cards.
    ''' </summary>
    Public Shared Function ClaimsFolder(FullPath As String) As Boolean
        Return InUse AndAlso BookOf(FullPath) <> ""
    End Function

    ''' <summary>
    ''' The kind of folder the tab head names.
    ''' </summary>
    Public Overrides Function FolderKindText() As String
        Return "Contacts"
    End Function

    ''' <summary>
    ''' The contact book the folder is.
    ''' </summary>
    ''' <param name="Folder">The folder to look at.</param>
    ''' <returns>The book's folder, or "" when the folder is no contact book.</returns>
    Private Shared Function BookOf(Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""
            ' Trailing separators are dropped so "C:\Book\" and "C:\Book" name the same book. A
            ' path of separators alone trims to "" and names none.
            Dim Trimmed As String = Folder.TrimEnd(System.IO.Path.DirectorySeparatorChar,
                                                   System.IO.Path.AltDirectorySeparatorChar)
            If Trimmed <> "" AndAlso ContactList.IsBookFolder(Trimmed) Then Return Trimmed
        Catch ex As System.Exception
            ' A path no format cares for, which names no book.

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Whether two folder paths are the same place, quiet of a trailing separator on one.
    ''' </summary>
    Private Shared Function Same(One As String, Other As String) As Boolean
        ' Null counts as "". Case and trailing separators are ignored, so "C:\Book\" and "c:\book"
        ' are the same.
        Return String.Equals(If(One, "").TrimEnd(System.IO.Path.DirectorySeparatorChar,
                                                 System.IO.Path.AltDirectorySeparatorChar),
                             If(Other, "").TrimEnd(System.IO.Path.DirectorySeparatorChar,
                                                   System.IO.Path.AltDirectorySeparatorChar),
                             System.StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Whether the file is a vCard, the only file a contact book lists.
    ''' </summary>
    Private Shared Function IsCard(FullPath As String) As Boolean
        Return System.IO.Path.GetExtension(FullPath).Equals(".vcf", System.StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The folder that stands for the book the tab is on--asking the folder shown and then the item.
    ''' </summary>
    Private Function TheBook() As String
        Try
            ' When a folder is shown, only it is asked, even if it is no book; the item is asked
            ' only when no folder is shown.
            If FolderShown IsNot Nothing Then Return BookOf(FolderShown.FullName)
            If Item IsNot Nothing AndAlso Not Item.IsShellItem AndAlso Item.FullName <> "" Then Return BookOf(Item.FullName)
        Catch ex As System.Exception
            ' A path caught midway names no book, and the tab shows none.

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Whether the entry is held back from a book's listing: a subfolder while a category is set,
    ''' a file that is no card, a card outside the category, and one the search doesn't match.
    ''' </summary>
    Protected Overrides Function Unlisted(Entry As System.IO.FileSystemInfo) As Boolean
        Try
            ' Entries outside a book are never held back here. The entry's own parent is asked,
            ' not the tab's book.
            If BookOf(System.IO.Path.GetDirectoryName(Entry.FullName)) = "" Then Return False
            ' The field is read once, so every test below uses the same category even if it is
            ' written meanwhile.
            Dim Chosen As String = System.Threading.Volatile.Read(_Category)
            ' Subfolders list only when the tab is on Everyone.
            If TypeOf Entry Is System.IO.DirectoryInfo Then Return Chosen <> ""
            If Not IsCard(Entry.FullName) Then Return True
            If Chosen <> "" AndAlso Not ContactFacts.Of_(Entry.FullName).InCategory(Chosen) Then Return True
            Dim Matches = System.Threading.Volatile.Read(_Matches)
            ' No search set means every card passes. When a search is set, the card's path is
            ' normalized as Matching normalized the matches, and the set ignores case.
            Return Matches IsNot Nothing AndAlso Not Matches.Contains(Normal(Entry.FullName))
        Catch ex As System.Exception
            ' When a test fails, the entry is shown rather than hidden.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The look of a contact book: details, sorted by the name each card is filed as.
    ''' </summary>
    Protected Overrides Function Looks(Folder As String) As FolderLook
        If BookOf(Folder) = "" Then Return Nothing
        Return New FolderLook With {
            .SortKey = "ContactFileAs",
            .SortAscending = True,
            .Layout = "Details",
            .Columns = New List(Of String) From {"ContactFileAs", "ContactCategories",
                                                 "ContactPhone", "ContactEmail", "ContactOrganization"},
            .Extensions = False}
    End Function

    ''' <summary>
    ''' Where the folder's settings are kept--the book's own folder.
    ''' </summary>
    Protected Overrides Function SettingsHome(Folder As String) As String
        Dim Book As String = BookOf(Folder)
        ' A folder that is no book keeps its settings in itself.
        Return If(Book <> "", Book, Folder)
    End Function

    ''' <summary>
    ''' The side of the small icons. A contact book shows them bigger.
    ''' </summary>
    Protected Overrides Function SmallSide() As Integer
        If FolderShown Is Nothing OrElse BookOf(FolderShown.FullName) = "" Then Return MyBase.SmallSide
        Return 32
    End Function

    ''' <summary>
    ''' Whether files list plain--everywhere but in a contact book.
    ''' </summary>
    Protected Overrides Function PlainFiles() As Boolean
        Return FolderShown Is Nothing OrElse BookOf(FolderShown.FullName) = ""
    End Function

    ''' <summary>
    ''' A contact book is never flattened.
    ''' </summary>
    Protected Overrides Function Flattens() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The faces the tab can be set to: everyone, and each category of the book.
    ''' </summary>
    Public Overrides Function Facets() As System.Collections.Generic.IList(Of Facet)
        Dim Book As String = TheBook()
        If Book = "" Then Return MyBase.Facets()
        Dim Faces As New List(Of Facet) From {
            New Facet("Everyone", "All", "Every contact")}
        For Each CategoryOrNot As String In ContactFacts.CategoryNamesIn(Book)
            Faces.Add(New Facet(CategoryOrNot, CategoryOrNot, "Contacts in the " & CategoryOrNot & " category"))
        Next
        Return Faces
    End Function

    ''' <summary>
    ''' The face the tab shows: the category it is set to, else Everyone.
    ''' </summary>
    Public Overrides ReadOnly Property FacetNow As String
        Get
            Dim Book As String = TheBook()
            If Book = "" Then Return MyBase.FacetNow
            Dim Chosen As String = System.Threading.Volatile.Read(_Category)
            If Chosen = "" Then Return "Everyone"
            ' Matched ignoring case in the current culture, and answered in the book's own
            ' spelling. A category the book has lost reads as Everyone.
            Return If(ContactFacts.CategoryNamesIn(Book).FirstOrDefault(
                      Function(CategoryOrNot As String) CategoryOrNot.Equals(Chosen, System.StringComparison.CurrentCultureIgnoreCase)),
                      "Everyone")
        End Get
    End Property

    Public Overrides Sub ApplyFacet(Key As String)
        Dim Book As String = TheBook()
        If Book = "" Then
            MyBase.ApplyFacet(Key)
            Return
        End If
        ' A null or empty key leaves the tab as it is.
        If String.IsNullOrEmpty(Key) Then Return
        Dim New_Category As String = ""
        Dim Imagined As Boolean = False
        If Not Key.Equals("Everyone", System.StringComparison.OrdinalIgnoreCase) Then
            New_Category = ContactFacts.CategoryNamesIn(Book).FirstOrDefault(
                                        Function(CategoryOrNot As String) CategoryOrNot.Equals(Key,
                                         System.StringComparison.CurrentCultureIgnoreCase))
            ' A key naming no category of the book puts the tab on Everyone.
            If New_Category Is Nothing Then
                New_Category = ""
                Imagined = True
            End If
        End If
        ' Compared ordinally, so a change in case alone still writes the book's own spelling and
        ' relists.
        If String.Equals(New_Category, System.Threading.Volatile.Read(_Category),
                             System.StringComparison.Ordinal) Then
            ' An unknown key that finds the tab already on Everyone still relists it.
            If Imagined Then RefreshView()
            Return
        End If
        System.Threading.Volatile.Write(_Category, New_Category)
        RefreshView()
    End Sub

    Protected Overrides Function TabsKey() As String
        Dim Book As String = TheBook()
        If Book = "" Then Return MyBase.TabsKey()
        ' The key holds the book, its categories joined with "/", and the face. For example,
        ' "contacts|C:\Book|Family/Work|Work". Adding or renaming a category, or changing the
        ' face, gives a new key.
        Return "contacts|" & Book & "|" &
               String.Join("/", ContactFacts.CategoryNamesIn(Book)) & "|" & FacetNow
    End Function


    ''' <summary>
    ''' Where the tab stands now--the category a facet has set it to, ahead of the base's own line.
    ''' </summary>
    Public Overrides Function Posture() As String
        Dim Opened As String = MyBase.Posture()
        Dim Chosen As String = System.Threading.Volatile.Read(_Category)
        If Chosen = "" Then Return Opened
        ' With no base text, the posture is only the mark and the category, with no LF.
        Return TabMark & Chosen & If(Opened = "", "", vbLf & Opened)
    End Function


    ''' <summary>
    ''' Takes the category back from the line Posture wrote, and hands the rest to the base.
    ''' </summary>
    Public Overrides Sub Restore(Where As String, Said As String)
        ' Reads the line Posture wrote: "tab:Work" then LF then the base's text. For example,
        ' "tab:Work\nabc" sets the category to Work and hands "abc" to the base. A category
        ' restored here that the book no longer has is undone by Fallback after listing.
        If Said IsNot Nothing AndAlso Said.StartsWith(TabMark, System.StringComparison.Ordinal) Then
            Dim Breaks As Integer = Said.IndexOf(ControlChars.Lf)
            System.Threading.Volatile.Write(_Category, If(Breaks < 0,
                                                             Said.Substring(TabMark.Length),
                                                           Said.Substring(TabMark.Length, Breaks - TabMark.Length)))
            Said = If(Breaks < 0, "", Said.Substring(Breaks + 1))
        End If
        MyBase.Restore(Where, Said)

    End Sub

    ''' <summary>
    ''' Puts a tab set upon a category the book no longer keeps back to every contact.
    ''' </summary>
    Private Sub Fallback(Book As String)
        Dim Chosen As String = System.Threading.Volatile.Read(_Category)
        If Chosen = "" OrElse ContactFacts.CategoryNamesIn(Book).Any(Function(CategoryOrNot As String) CategoryOrNot.Equals(Chosen, System.StringComparison.CurrentCultureIgnoreCase)) Then Return
        System.Threading.Volatile.Write(_Category, "")
        ' When Later doesn't take the relisting, it runs at once.
        If Not Later(AddressOf Relisted) Then Relisted()
    End Sub


    ''' <summary>
    ''' A book's place is titled Contacts.
    ''' </summary>
    Public Overrides Function TitleOfPlace(FullPath As String) As String
        If BookOf(FullPath) <> "" Then Return "Contacts"
        Return MyBase.TitleOfPlace(FullPath)
    End Function

    Public Overrides Function TitleOf(Subject As FileItem) As String
        Try
            If Subject IsNot Nothing AndAlso Not Subject.IsShellItem AndAlso BookOf(Subject.FullName) <> "" Then Return "Contacts"
        Catch ex As System.Exception

        End Try
        Return MyBase.TitleOf(Subject)
    End Function

    ''' <summary>
    ''' The category the tab is limited to just now, as text, and "" when tab's face is Everyone.
    ''' </summary>
    Private Function CategoryNow() As String
        Return System.Threading.Volatile.Read(_Category)
    End Function

    ''' <summary>
    ''' Relists the folder the tab carries now, after the facet or the search has changed.
    ''' </summary>
    Private Sub Relisted()
        If Not IsDisposed Then RefreshView()
    End Sub

    ''' <summary>
    ''' Writes a new contact into the book, in the given category or the tab's own, and opens it.
    ''' </summary>
    Public Function NewContact(Optional Category As String = Nothing) As Boolean
        Dim Book As String = TheBook()
        If Book = "" Then Return False
        ' Nothing means the tab's category. An explicit "" files the contact in no category. The
        ' result is True when ContactVerbs returns a path.
        Return ContactVerbs.NewContact(Book, If(Category, CategoryNow()), AddressOf ActivatePath) <> ""
    End Function

    ''' <summary>
    ''' Gives a category a new name on every contact of the book that has it--and the tab's own
    ''' face follows it when the face is held on the category renamed.
    ''' </summary>
    Public Function RenameCategory(Name As String, NewName As String) As Integer
        Dim Book As String = TheBook()
        If Book = "" Then Return 0
        Return ContactVerbs.RenameCategory(Book, Name, NewName, Sub() Followed(Name, NewName))
    End Function

    ''' <summary>
    ''' Drops a category from every contact of the book.
    ''' </summary>
    Public Function DeleteCategory(Name As String) As Integer
        Dim Book As String = TheBook()
        If Book = "" Then Return 0
        Return ContactVerbs.DeleteCategory(Book, Name, Sub() Dropped(Name))
    End Function

    ''' <summary>
    ''' After a category's renaming, lets the tab's own face hold on the category by its new name.
    ''' </summary>
    Private Sub Followed(Name As String, NewName As String)
        Dim Chosen As String = CategoryNow()
        ' The old name is trimmed before it is compared, and the face takes the new name as
        ' Capitalized gives it.
        If Chosen <> "" AndAlso Chosen.Equals(If(Name, "").Trim, System.StringComparison.CurrentCultureIgnoreCase) Then
            System.Threading.Volatile.Write(_Category, FenreVel.Contact.Capitalized(NewName))
        End If
        ' The listing is redone even when the face was elsewhere, because the cards' categories
        ' changed.
        Relisted
    End Sub

    Private Sub Dropped(Name As String)
        Dim Chosen As String = CategoryNow()
        ' Deleting the category the tab is on puts the tab on Everyone.
        If Chosen <> "" AndAlso Chosen.Equals(If(Name, "").Trim, System.StringComparison.CurrentCultureIgnoreCase) Then
            System.Threading.Volatile.Write(_Category, "")
        End If
        Relisted
    End Sub

    ''' <summary>
    ''' Brings the pictures the cards hold only as a web address into the cards, of the given
    ''' category or of the face the tab is on just now.
    ''' </summary>
    Public Function BringPicturesIn(Optional Category As String = Nothing) As Task(Of PictureReport)
        Dim Book As String = TheBook()
        If Book = "" Then Return Task.FromResult(New PictureReport)
        Return ContactVerbs.BringTabPicturesIn(Book, If(Category, CategoryNow()), Onscreen, AddressOf Relisted)
    End Function

    ''' <summary>
    ''' A category's own menu: bringing in its pictures, renaming it and deleting it.
    ''' </summary>
    Public Overrides Function FacetMenu(Key As String) As System.Windows.Forms.ContextMenuStrip
        Dim Book As String = TheBook()
        If Book = "" Then Return MyBase.FacetMenu(Key)
        Dim Menu As New System.Windows.Forms.ContextMenuStrip
        ' A null key is taken as "", which gives a menu with no items. Everyone gets only the
        ' picture verb.
        Dim Bound As String = If(Key, "")
        Dim Everybody As Boolean = Bound.Equals("Everyone", System.StringComparison.OrdinalIgnoreCase)
        If Bound <> "" Then
            ' Everyone counts web pictures over the whole book; any other key counts that
            ' category's cards.
            Dim Web As Integer = ContactVerbs.WebPictureCount(Book, If(Everybody, "", Bound))
            If Web > 0 Then Menu.Items.Add(ItemMenu.Verb(
            "Bring In " & If(Everybody AndAlso Web > 1, "All ", "") & Web & If(Web = 1, " Picture", " Pictures"),
            Sub() ContactVerbs.BringTabPicturesInAsked(Book, If(Everybody, "", Bound), Onscreen, AddressOf Relisted),
            True, "Fetch the pictures that are only a web address, and put each inside its card."))
        End If
        If Bound <> "" AndAlso Not Everybody Then
            ' A separator only when the picture verb stands above.
            If Menu.Items.Count > 0 Then Menu.Items.Add(New System.Windows.Forms.ToolStripSeparator)
            Menu.Items.Add(ItemMenu.Verb("Rename Category...",
                Sub() ContactVerbs.RenameCategoryAsked(Book, Bound, Sub(NowCalled As String) Followed(Bound, NowCalled)),
                True, "Give this category another name, on every contact that has it."))
            Menu.Items.Add(ItemMenu.Verb("Delete Category",
                Sub() ContactVerbs.DeleteCategoryAsked(Book, Bound, Sub() Dropped(Bound)),
                True, "Take this category off every contact that has it. The contacts stay."))
        End If
        Return Menu
    End Function

    ''' <summary>
    ''' Contact is the only new item a contact book offers.
    ''' </summary>
    Protected Overrides Function NewItems(Where As String) As System.Collections.Generic.List(Of System.Windows.Forms.ToolStripItem)
        If BookOf(Where) = "" Then Return Nothing
        Return New List(Of System.Windows.Forms.ToolStripItem) From {ItemMenu.Verb("Contact", Sub() NewContact(),
            True, "Write a new contact. Nothing is kept until something is typed.")}
    End Function


    ''' <summary>
    ''' The book's own menu: a new contact, bringing in pictures, and importing from Google Contacts.
    ''' </summary>
    Protected Overrides Function PlaceItems(Where As String) As System.Collections.Generic.List(Of System.Windows.Forms.ToolStripItem)
        Dim Book As String = BookOf(Where)
        If Book = "" Then Return Nothing
        ' The category is taken when the menu is built, so the picture verb works on that category
        ' even if the face changes before it is clicked.
        Dim Chosen As String = CategoryNow()
        Dim Items As New List(Of System.Windows.Forms.ToolStripItem) From {ItemMenu.Verb("New Contact", Sub() NewContact(),
            True, "Write a new contact. Nothing is kept until something is typed.")}
        Dim Web As Integer = ContactVerbs.WebPictureCount(Book, Chosen)
        ' Here "All" shows for any count above one. For example, 3 pictures gives "Bring In All 3
        ' Pictures", and 1 gives "Bring In 1 Picture".
        If Web > 0 Then Items.Add(ItemMenu.Verb("Bring In " & If(Web > 1, "All ", "") & Web & If(Web = 1, " Picture", " Pictures"),
                      Sub() ContactVerbs.BringTabPicturesInAsked(Book, Chosen, Onscreen, AddressOf Relisted),
                      True, "Fetch the pictures that are only a web address, and put each inside its card."))
        Items.AddRange(GoogleItems())
        Return Items
    End Function

    ''' <summary>
    ''' On a contact book, Import from Google Contacts is offered.
    ''' </summary>
    Protected Overrides Function DocumentItems(Where As String) As System.Collections.Generic.List(Of System.Windows.Forms.ToolStripItem)
        If BookOf(Where) = "" Then Return Nothing
        Return GoogleItems
    End Function

    Private Function GoogleItems() As List(Of System.Windows.Forms.ToolStripItem)
        Return New List(Of System.Windows.Forms.ToolStripItem) From {ItemMenu.Verb("Import from Google Contacts...",
            Sub() OpenGoogle(), True, "Open Google Contacts here. Choose Export there, and the file it puts in Downloads is brought in.")}
    End Function


    ''' <summary>
    ''' The property sheet of a contact book: how many contacts it holds, and their categories when
    ''' there are not too many cards.
    ''' </summary>
    Public Overrides Sub Describing(Sheet As PropertySheet, Items As System.Collections.Generic.IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        ' Only a sheet for a single item gets the contacts group.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 Then Return
        Try
            If Items(0) Is Nothing OrElse Items(0).IsShellItem OrElse
                Not ContactList.IsBookFolder(Items(0).FullName) Then Return
            Dim Cards As List(Of String) = ContactList.EveryCardFile(Items(0).FullName)
            Dim Group As PropertyGroup = Sheet.GroupNamed("Contacts")
            Group.Add("Contacts", Cards.Count.ToString)
            ' Categories are read card by card, so past 500 cards only the count is shown.
            If Cards.Count <= 500 Then
                ' "work" and "Work" count once; the first spelling met is kept, because Add
                ' ignores a duplicate.
                Dim All_Categories As New SortedSet(Of String)(System.StringComparer.CurrentCultureIgnoreCase)
                For Each Card As String In Cards
                    ' Categories are comma-separated. For example, "Work, ,Family" gives Work and
                    ' Family, because blank pieces are dropped.
                    For Each Category As String In ContactFacts.Of_(Card).Categories.Split(","c)
                        If Category.Trim <> "" Then All_Categories.Add(Category.Trim)
                    Next
                Next
                Group.Add("Categories", String.Join(", ", All_Categories))
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' The search box at the right end of the tab's bar.
    ''' </summary>
    Private Finder As System.Windows.Forms.TextBox = Nothing
    Private Holder As System.Windows.Forms.Panel = Nothing
    Private _Pause As System.Windows.Forms.Timer = Nothing
    Private _Matches As System.Collections.Generic.HashSet(Of String) = Nothing
    Private _Searched As String = ""
    Private _SearchIn As ContactList = Nothing
    Private _SearchAt As Integer = -1
    Private _Saying As Boolean = False

    Protected Overrides Sub BarFurnished(Bar As Panel)
        Finder = New TextBox With {.Name = "Search", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9!),
                                                                                 .AccessibleName = "Search the contacts"}
        FenreVel.Net48.PlaceholderText(Finder) = "Search"
        Holder = New Panel With {.Name = "Searching", .Dock = DockStyle.Right, .Width = 232, .Padding = New Padding(6, 2, 6, 0)}
        Holder.Controls.Add(Finder)
        Bar.Controls.Add(Holder)
        _Pause = New Timer With {.Interval = 250}
        AddHandler _Pause.Tick, AddressOf Pause_Tick
        AddHandler Finder.TextChanged, AddressOf Finder_TextChanged
        AddHandler Finder.KeyDown, AddressOf Finder_KeyDown
    End Sub


    Private Sub Finder_TextChanged(sender As Object, e As EventArgs)
        ' Text written by code (while _Saying is set) never starts a search; only typing does.
        If _Saying OrElse _Pause Is Nothing Then Return
        ' Restarting the timer on each change means the search runs 250 ms after the last
        ' keystroke.
        _Pause.Stop
        _Pause.Start
    End Sub

    Private Sub Finder_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress keeps Enter and Escape from reaching the box as typed keys. Enter
            ' searches at once, and Escape clears the search.
            e.SuppressKeyPress = True
            e.Handled = True
            Try
                SearchFor(Finder.Text)
            Catch ex As System.Exception
            End Try
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            e.Handled = True
            Try
                SearchFor("")
            Catch ex As System.Exception
            End Try
        End If
    End Sub

    Private Sub Pause_Tick(sender As Object, e As EventArgs)
        If _Pause IsNot Nothing Then _Pause.Stop
        Try
            If Not IsDisposed AndAlso Finder IsNot Nothing Then SearchFor(Finder.Text)
        Catch ex As System.Exception

        End Try
    End Sub

    Public ReadOnly Property IsSearching As Boolean
        Get
            Return System.Threading.Volatile.Read(_Matches) IsNot Nothing
        End Get
    End Property

    Public Sub SearchFor(Text As String)
        Dim Book As String = TheBook()
        If Book = "" Then Return
        ' The search uses the trimmed text, while the box keeps what was typed.
        Dim Find As String = If(Text, "").Trim
        If _Pause IsNot Nothing Then _Pause.Stop
        If Finder IsNot Nothing Then
            ' The box is written only when it differs, and under _Saying, so setting it here
            ' doesn't start another search.
            If Finder.Text <> If(Text, "") Then
                _Saying = True
                Try
                    Finder.Text = If(Text, "")
                Finally
                    _Saying = False
                End Try
            End If
        End If
        Dim Before = System.Threading.Volatile.Read(_Matches)
        ' Empty text ends the search. The listing is redone only when a search was on.
        If Find = "" Then
            _Searched = ""
            _SearchIn = Nothing
            System.Threading.Volatile.Write(_Matches, Nothing)
            If Before IsNot Nothing Then Relisted()
            Return
        End If
        Dim Held As ContactList = ContactBooks.Peek(Book)
        If Held Is Nothing Then
            Using New Busy(False)
                MailChecks.Working("Reading the contacts to search them...")
                Held = ContactBooks.For(Book)
            End Using
        Else
            ' A book already loaded is brought up to date first, subject to the rescan gap. Only a
            ' book not yet loaded is read here, under Busy with a message.
            Catching(Book)
        End If
        If Held Is Nothing Then
            MailChecks.Tell("The contacts could not be read to search them.")
            Return
        End If
        _Searched = Find
        _SearchIn = Held
        ' The revision is kept so Researching can tell whether the book changed since this search.
        _SearchAt = Held.Revision
        Dim Cards = Matching(Held, Find)
        System.Threading.Volatile.Write(_Matches, Cards)
        ' Relisting happens only when the set of matches differs. Typing more letters that still
        ' match the same cards doesn't relist.
        If Before Is Nothing OrElse Not Before.SetEquals(Cards) Then Relisted()
    End Sub

    Private Shared Function Matching(Held As ContactList, Text As String) As System.Collections.Generic.HashSet(Of String)
        Dim Match As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
        For Each Card As FenreVel.Contact In Held.Search(Text)
            ' A card with no file path can't be listed, so it never matches.
            If Not String.IsNullOrEmpty(Card.FilePath) Then Match.Add(Normal(Card.FilePath))
        Next
        Return Match
    End Function

    Private Shared Function Normal(FullPath As String) As String
        Try
            Return System.IO.Path.GetFullPath(FullPath).TrimEnd(System.IO.Path.DirectorySeparatorChar,
                                                                System.IO.Path.AltDirectorySeparatorChar)
        Catch ex As System.Exception
            ' A path GetFullPath can't take is kept as it is, and still compared ignoring case.
            Return FullPath
        End Try
    End Function

    ''' <summary>
    ''' Unlike an empty search, this doesn't relist.
    ''' </summary>
    Private Sub Unsearch()
        If _Pause IsNot Nothing Then _Pause.Stop
        _Searched = ""
        _SearchIn = Nothing
        System.Threading.Volatile.Write(_Matches, Nothing)
        If Finder IsNot Nothing AndAlso Not Finder.IsDisposed AndAlso Finder.Text <> "" Then
            _Saying = True
            Try
                Finder.Text = ""
            Finally
                _Saying = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Searches again when the book has changed since it was searched last, and relists when the
    ''' matches differ.
    ''' </summary>
    Private Sub Researching(Held As ContactList)
        If Held Is Nothing OrElse System.Threading.Volatile.Read(_Matches) Is Nothing Then Return
        ' Nothing to redo when it is the same loaded list at the same revision the matches were
        ' taken from.
        If Held Is _SearchIn AndAlso Held.Revision = _SearchAt Then Return
        Dim Before = System.Threading.Volatile.Read(_Matches)
        Dim Cards = Matching(Held, _Searched)
        _SearchIn = Held
        _SearchAt = Held.Revision
        ' Equal matches leave the set and the listing untouched.
        If Before.SetEquals(Cards) Then Return
        System.Threading.Volatile.Write(_Matches, Cards)
        If Not Later(AddressOf Relisted) Then Relisted()
    End Sub

    Protected Overrides Sub Entered(Folder As String)
        Dim InBook As Boolean = TheBook() <> ""
        ' The search box shows only on a book.
        If Holder IsNot Nothing Then Holder.Visible = InBook
        If InBook Then
            Listen
        Else
            Unlisten
            Unsearch
        End If
    End Sub

    Protected Overrides Sub Departed(Folder As String)
        If IsDisposed Then Return
        ' Leaving for another book, or when no book is shown, clears the search. Moving within the
        ' same book keeps it.
        If TheBook() = "" OrElse Not Same(BookOf(Folder), TheBook()) Then Unsearch()
    End Sub

    Private _Listening As Boolean = False

    Private Sub Listen()
        ' The guard keeps a second subscription off, which would handle each import twice.
        If _Listening Then Return
        ' ContactBooks.Imported is a Shared event, so the subscription keeps this document
        ' reachable until Unlisten removes it; Dispose calls Unlisten.
        AddHandler ContactBooks.Imported, AddressOf OnImported
        _Listening = True
    End Sub

    Private Sub Unlisten()
        If Not _Listening Then Return
        RemoveHandler ContactBooks.Imported, AddressOf OnImported
        _Listening = False
    End Sub

    ''' <summary>
    ''' Brings vCard files into the book the tab is on.
    ''' </summary>
    Public Function BringIn(ParamArray VcfPaths() As String) As MergeReport
        Dim Book As String = TheBook()
        If Book = "" Then Return Nothing
        Return ContactVerbs.BringIn(Book, VcfPaths, Onscreen, AddressOf Relisted)
    End Function

    ''' <summary>
    ''' Opens Google Contacts for the book the tab is on.
    ''' </summary>
    Public Function OpenGoogle() As Boolean
        Dim Book As String = TheBook()
        If Book = "" Then Return False
        Return ContactVerbs.OpenGoogle(Book, AddressOf ActivatePath)
    End Function

    ''' <summary>
    ''' Hands an import into a book over to the page's own thread.
    ''' </summary>
    Private Sub OnImported(ListPath As String, VcfPath As String, Report As MergeReport)
        Try
            Ashore(Sub() Imported(ListPath, VcfPath, Report))
        Catch ex As System.Exception

        End Try
    End Sub

    Private Sub Imported(ListPath As String, VcfPath As String, Report As MergeReport)
        If IsDisposed OrElse Report Is Nothing Then Return
        Dim Book As String = TheBook()
        ' Imports into other books are ignored. Same ignores case and a trailing separator.
        If Book = "" OrElse Not Same(Book, ListPath) Then Return
        MailChecks.Tell(ContactVerbs.Brought(VcfPath, Report))
        Relisted()
        ' Pictures are fetched only when the import added or updated a card.
        If Report.Added + Report.Updated > 0 Then ContactVerbs.PicturesAfterImport(Book, Onscreen, AddressOf Relisted)
    End Sub

    ''' <summary>
    ''' The vCard files the Load carries that stand outside the book.
    ''' </summary>
    Private Shared Function Outside(Load As Handover, Book As String) As System.Collections.Generic.List(Of String)
        ' Only existing vCard files that some other book, or none, holds. Book paths are compared
        ' ignoring case and a trailing separator.
        Return Load.Files.Where(Function(P As String) IO.File.Exists(P) AndAlso ContactList.IsVCard(P) AndAlso Not Same(ContactList.BookHolding(P), Book)).ToList
    End Function

    ''' <summary>
    ''' Brings the cards in later when it can, so the drop is let go first.
    ''' </summary>
    Private Sub BringInSoon(Files As System.Collections.Generic.List(Of String))
        ' When Later doesn't take it, the cards are brought in at once.
        If Later(Sub() BringIn(Files.ToArray)) Then Return
        BringIn(Files.ToArray)
    End Sub

    Protected Overrides Function DropOwner(Ordinary As Thing_Base) As Thing_Base
        Return New Thing_Cards(Ordinary, Me)
    End Function

    ''' <summary>
    ''' Whether the book holds no card.
    ''' </summary>
    Private Shared Function BookIsEmpty(Book As String) As Boolean
        Return ContactList.EveryCardFile(Book).Count = 0
    End Function

    ''' <summary>
    ''' The words a contacts tab has to say of a listing empty.
    ''' </summary>
    Protected Overrides Function EmptyText() As String
        Dim Book As String = TheBook()
        If Book = "" Then Return MyBase.EmptyText()
        If IsSearching Then Return "No contact matches the search."
        If BookIsEmpty(Book) Then Return "No contacts yet. You can drop vCard files here."
        Dim Chosen As String = CategoryNow()
        Return If(Chosen = "", "No contacts.", "No contacts in the " & Chosen & " category.")
    End Function

    Protected Overrides Function EmptyOffer() As String
        Dim Book As String = TheBook()
        ' Google Contacts is offered only when the book holds no card and no search is on.
        If Book = "" OrElse IsSearching OrElse Not BookIsEmpty(Book) Then Return MyBase.EmptyOffer()
        Return "Open Google Contacts"
    End Function

    Protected Overrides Sub EmptyOffered()
        OpenGoogle()
    End Sub

    Protected Overrides Function ItemWord(Count As Integer) As String
        If TheBook() = "" Then Return MyBase.ItemWord(Count)
        Return If(Count = 1, "contact", "contacts")
    End Function

    ''' <summary>
    ''' Shared, so the gap is the same for every contacts tab.
    ''' </summary>
    Public Shared Property RescanGap As TimeSpan = TimeSpan.FromSeconds(2)
    Private _Rescanned As Date = Date.MinValue
    Private _Stuck As Boolean = False

    Protected Overrides Sub AfterListing()
        Dim Book As String = TheBook()
        If Book = "" Then Return
        ' Fallback runs before Catching, so a lost category is cleared before the book is
        ' rescanned.
        Fallback(Book)
        Catching(Book)
    End Sub

    ''' <summary>
    ''' Brings the loaded book up to date and writes it when a card is held to write back.
    ''' </summary>
    Private Sub Catching(Book As String)
        Dim Held As ContactList = ContactBooks.Peek(Book)
        If Held Is Nothing Then Return
        Dim Since As TimeSpan = Date.UtcNow - _Rescanned
        ' Rescans run at most once per RescanGap. A call inside the gap isn't dropped; it owes one
        ' run for the time left.
        If Since < RescanGap Then
            Owe(RescanGap - Since)
            Return
        End If
        _Rescanned = Date.UtcNow

        Try
            If Held.Rescan > 0 _
                OrElse Held.Contacts.Any(Function(C As Contact) C.Unsaved) Then
                Try
                    Held.Save
                    _Stuck = False
                Catch ex As Exception
                    ' A failing save is told once and tried again on later passes, and
                    ' Researching below still runs on the book as loaded.
                    If Not _Stuck Then MailChecks.Tell("The contacts could not be saved: " & ex.Message)
                    _Stuck = True
                End Try
            End If
            Researching(Held)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs one rescan owed while the gap was still open.
    ''' </summary>
    Private _Owed As Timer = Nothing

    Private Sub Owe(Wait As TimeSpan)
        If _Owed Is Nothing Then
            _Owed = New Timer
            AddHandler _Owed.Tick, AddressOf Owed_Tick
        End If
        ' A run already owed isn't pushed back by later calls, so there is at most one pending.
        If _Owed.Enabled Then Return
        ' The wait is kept between 50 ms and 60 s, plus 20 ms, so the tick falls just past the
        ' gap's end and Catching doesn't find itself still inside the gap and owe again. For
        ' example, a call 0.5 s after the last rescan owes 1.5 s, and the timer is set to 1520 ms.
        _Owed.Interval = Math.Max(50, CInt(Math.Min(60000, Wait.TotalMilliseconds)) + 20)
        _Owed.Start
    End Sub

    Private Sub Owed_Tick(sender As Object, e As EventArgs)
        If _Owed IsNot Nothing Then _Owed.Stop
        Try
            If IsDisposed Then Return
            Dim Book As String = TheBook()
            If Book <> "" Then Catching(Book)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets go of the timers and stops listening for imports.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _Owed IsNot Nothing Then
                _Owed.Stop()
                _Owed.Dispose()
                _Owed = Nothing
            End If
            If _Pause IsNot Nothing Then
                _Pause.Stop()
                _Pause.Dispose()
                _Pause = Nothing
            End If
            Unlisten()
            ' No matches are held after disposing.
            System.Threading.Volatile.Write(_Matches, Nothing)

        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' What takes a drop on a contact book.
    ''' </summary>
    Private NotInheritable Class Thing_Cards
        Inherits Thing_Base
        ''' <summary>
        ''' What would take the drop otherwise.
        ''' </summary>
        Private ReadOnly Ordinary As Thing_Base
        Private ReadOnly Whose As Document_ContactBook

        ''' <param name="Ordinary">What would take the drop otherwise.</param>
        ''' <param name="Whose">The Document_ContactBook the drop came on.</param>
        Public Sub New(Ordinary As Thing_Base, Whose As Document_ContactBook)
            Me.Ordinary = Ordinary
            Me.Whose = Whose
        End Sub

        Public Overrides ReadOnly Property Caption As String
            Get
                Return "The contacts"
            End Get
        End Property

        Public Overrides Function Takes(Load As Handover, Held As Keys) As Landing
            If Load Is Nothing Then Return Landing.No("Nothing to drop")
            Dim Book As String = Whose.TheBook()
            If Book = "" Then Return Ordinary.Takes(Load, Held)
            ' Any vCard from outside this book makes the drop a copy. Take then brings in only
            ' those outside cards, and the rest of the load is not taken.
            If Document_ContactBook.Outside(Load, Book).Count > 0 Then Return Landing.Yes(DragDropEffects.Copy, "")
            Dim Cards As List(Of String) = Load.Files()
            ' A load of files all already in this book, without butterflies, goes to the ordinary
            ' handler. Anything else is refused.
            Return If(Cards.Count > 0 AndAlso Not Load.HasButterflies AndAlso
                   Cards.All(Function(P As String) Document_ContactBook.Same(ContactList.BookHolding(P), Book)),
                        Ordinary.Takes(Load, Held), Landing.No("The contacts take vCard files"))
        End Function

        Public Overrides Sub Take(Load As Handover, Held As Keys, Context As MenuContext)
            Dim Book As String = Whose.TheBook()
            If String.IsNullOrEmpty(Book) Then
                Ordinary.Take(Load, Held, Context)
                Return
            End If
            Dim Internal = Document_ContactBook.Outside(Load, Book)
            If Internal.Count > 0 Then
                Whose.BringInSoon(Internal)
                Return
            End If
            ' The load is checked again so that a refused load does nothing.
            If Takes(Load, Held).Allowed Then Ordinary.Take(Load, Held, Context)
        End Sub
    End Class

    ''' <summary>
    ''' The category the tab is set to, or "" for every contact.
    ''' </summary>
    Private _Category As String = ""

    ''' <summary>
    ''' The mark that starts the category's line in the tab's posture.
    ''' </summary>
    Private Const TabMark As String = "tab:"

End Class
