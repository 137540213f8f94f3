Imports FenreVel

''' <summary>
''' A contact card opened in a document window, editable as a card.
''' File-type support lives in <see cref="Document_Contacts"/>; this document
''' opens both .contact files and vCards.
''' </summary>
<OpensFiles>
<Opens(FileKind.Contact)>
Public Class Document_Contact
	Inherits Document_Base

	Public Const Extension As String = ".contact"

	Public Shared Function ClaimsFile(FullPath As String) As Boolean
		Try
			If String.IsNullOrEmpty(FullPath) Then Return False
			' A .contact file is claimed by its extension alone. Any other file is claimed only if
			' a book holds it, and errors count as not claimed.
			If IO.Path.GetExtension(FullPath).Equals(Extension, StringComparison.OrdinalIgnoreCase) Then Return True

			Return ContactList.BookHolding(FullPath) <> ""
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Where .contact files are written for contacts that are passed on to
	''' another document window.
	''' </summary>
	Public Shared ReadOnly Property Folder As String
		Get
			Return IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder", "Contacts")
		End Get
	End Property

	''' <summary>
	''' Writes a .contact file carrying the path of <paramref name="Book"/>
	''' and the Uid of each card in <paramref name="Cards"/>, in Folder, named
	''' after the cards, and returns the path written, or "" on failure.  With
	''' no cards it stands for a new contact, and <paramref name="Category"/>
	''' is written as the category that contact is to go into.
	''' </summary>
	Public Shared Function Written(Book As ContactList, Cards As IEnumerable(Of Contact), Optional Category As String = "") As String
		Try
			If Book Is Nothing Then Return ""

			' A missing Cards list and null entries both count as no cards.
			Dim Live As List(Of Contact) = If(Cards, Array.Empty(Of Contact)()).Where(Function(C) C IsNot Nothing).ToList()

			Dim Name As String
			If Live.Count = 0 Then
				Name = "New Contact" & If(Category <> "", " (" & Category & ")", "")
			ElseIf Live.Count = 1 Then
				Name = Live(0).DisplayName
			Else
				' With three cards whose first is "Ann", the name is "Ann and 2 more".
				Name = Live(0).DisplayName & " and " & (Live.Count - 1) & " more"
			End If
			If Name.Trim = "" Then Name = "Contact"

			Dim Out As New Text.StringBuilder
			Out.AppendLine("[Contact]")
			Out.AppendLine("List=" & Book.FullPath)
			For Each Card As Contact In Live
				Out.AppendLine("Uid=" & Card.Uid)
			Next
			' Category is written only for a new contact. CategoryOf returns the first Category
			' line.
			If Live.Count = 0 AndAlso Category <> "" Then
				Out.AppendLine("Category=" & Category)
			End If

			If Not IO.Directory.Exists(Folder) Then IO.Directory.CreateDirectory(Folder)
			' Cards with the same display name map to one path, and the later write replaces the
			' earlier file.
			Dim ContactPath As String = IO.Path.Combine(Folder, Safe(Name) & Extension)
			IO.File.WriteAllText(ContactPath, Out.ToString(), New Text.UTF8Encoding(False))
			Return ContactPath
		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Reads a .contact file: the path of the address book it names and the
	''' Uid of every card named.  True only when the file names a book.
	''' </summary>
	Public Shared Function Read(FullPath As String, ByRef ListPath As String, ByRef Uids As List(Of String)) As Boolean
		ListPath = ""
		Uids = New List(Of String)
		Try
			If Not IO.File.Exists(FullPath) Then Return False

			For Each Line As String In IO.File.ReadAllLines(FullPath)
				Dim Value As String = Line.Trim()
				If Value.StartsWith("List=", StringComparison.OrdinalIgnoreCase) Then
					' When several List lines appear, the last one wins. Uid lines are kept in
					' file order.
					ListPath = Value.Substring(5).Trim()
				ElseIf Value.StartsWith("Uid=", StringComparison.OrdinalIgnoreCase) Then
					Dim Uid As String = Value.Substring(4).Trim()
					If Uid <> "" Then Uids.Add(Uid)
				End If
			Next

			' A file naming no book is rejected even if it lists Uids.
			Return ListPath <> ""
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' The category a .contact file carries, or "" when it carries none.
	''' </summary>
	Public Shared Function CategoryOf(FullPath As String) As String
		Try
			If Not IO.File.Exists(FullPath) Then Return ""

			For Each Line As String In IO.File.ReadAllLines(FullPath)
				Dim Value As String = Line.Trim()
				If Value.StartsWith("Category=", StringComparison.OrdinalIgnoreCase) Then
					Return Value.Substring(9).Trim()
				End If
			Next
		Catch ex As Exception
		End Try
		Return ""
	End Function

	''' <summary>
	''' A file name for the contact: invalid characters replaced, cut to
	''' 80 characters.
	''' </summary>
	Private Shared Function Safe(Name As String) As String
		Dim Result As String = Name
		For Each Bad As Char In IO.Path.GetInvalidFileNameChars()
			Result = Result.Replace(Bad, "-"c)
		Next
		' Windows does not keep trailing dots in file names, so they are trimmed here.
		Result = Result.Trim().TrimEnd("."c)
		If Result.Length > 80 Then Result = Result.Substring(0, 80)
		' A name such as "..." trims to "" and falls back to "Contact".
		Return If(Result <> "", Result, "Contact")
	End Function

	Private WithEvents Sheet As ContactSheet
	Private Book As ContactList = Nothing
	Private Status As Label
	Private Owed As Boolean = False
	Private WithEvents Flush As New Timer With {.Interval = 60000}

	Protected Overrides Function BuiltDisplay() As Control
		Sheet = New ContactSheet()

		Status = New Label
		With Status
			.Dock = DockStyle.Bottom
			.Height = 22
			.Font = New Font("Segoe UI", 8.5F)
			.ForeColor = Color.DimGray
			.Padding = New Padding(8, 0, 0, 0)
			.TextAlign = ContentAlignment.MiddleLeft
			.Visible = False
		End With

		Sheet.Dock = DockStyle.Fill

		Dim Surface As New DocumentSurface()
		Surface.Controls.Add(Sheet)
		Surface.Controls.Add(Status)
		Return Surface
	End Function

	''' <summary>
	''' Shows the contact: a .contact file names the book and the cards; a vCard
	''' is resolved to the card it holds in its book.
	''' </summary>
	Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
		' Shell items have no file of their own to read.
		If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return Task.FromResult(False)

		Dim BookPath As String = ""
		Dim Uids As List(Of String) = Nothing
		Dim Category As String = ""

		If IO.Path.GetExtension(NewItem.FullName).Equals(Extension, StringComparison.OrdinalIgnoreCase) Then
			If Not Read(NewItem.FullName, BookPath, Uids) Then Return Task.FromResult(False)
			Category = CategoryOf(NewItem.FullName)
		Else
			' a vCard: the book is the one holding it, the card the one read from it
			BookPath = ContactList.BookHolding(NewItem.FullName)
			If BookPath = "" Then Return Task.FromResult(False)

			Dim Found As Contact = CardOf(NewItem.FullName, Nothing)
			If Found Is Nothing Then Return Task.FromResult(False)
			Uids = New List(Of String) From {Found.Uid}
		End If

		Book = ContactBooks.For(BookPath)
		If Book Is Nothing Then Return Task.FromResult(False)

		Dim Shown As List(Of Contact) = (From U As String In Uids Select Book.Find(U)).Where(Function(C) C IsNot Nothing).ToList()

		' It named cards and the book holds none of them.
		If Uids.Count > 0 AndAlso Shown.Count = 0 Then Return Task.FromResult(False)

		Sheet.NewCategory = Category

		Sheet.Present(Book, Shown)
		Owed = False
		Flush.Stop()

		If Shown.Count = 1 AndAlso Shown(0).FilePath <> "" Then
			' These locals hold the card and book as opened now, so the callback does not follow
			' the Book field if it changes later.
			Dim OnlyCard As Contact = Shown(0)
			Dim OnlyBook As ContactList = Book
			ContactVerbs.CheckOnOpen(OnlyBook, OnlyCard, Sub(Changed As Boolean)
				' The lookup reports back later, possibly after this document was disposed or
				' loaded something else. It re-shows the card only while the sheet has no unsaved
				' edits and still shows exactly the card opened here, so typed changes and newer
				' loads are never overwritten.
				If Not IsDisposed AndAlso Sheet IsNot Nothing AndAlso Not Sheet.IsChanged _
					AndAlso Sheet.Shown.Count = 1 AndAlso ReferenceEquals(Sheet.Shown(0), OnlyCard) Then
					Sheet.Present(OnlyBook, New Contact() {OnlyCard})
				End If
			End Sub)
		End If

		Return Task.FromResult(True)
	End Function

	''' <summary>
	''' True if the two paths name the same file, ignoring case.
	''' </summary>
	Private Shared Function SameFile(One As String, Other As String) As Boolean
		Try
			' An empty first path never matches, and paths that cannot be resolved count as
			' different.
			Return One <> "" AndAlso String.Equals(IO.Path.GetFullPath(One), IO.Path.GetFullPath(Other), StringComparison.OrdinalIgnoreCase)
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' A linked contact was opened: saves pending edits, writes a .contact for
	''' the linked card and opens it.
	''' </summary>
	Private Sub Sheet_LinkOpened(Other As Contact) Handles Sheet.LinkOpened
		Try
			' Edits are saved first, so the window opened for the link reads the book as it now
			' stands.
			SaveDocument()
			Dim Passed As String = Document_Contact.Written(Book, New Contact() {Other})
			If Passed <> "" Then RaiseActivated(New FileItem(Passed))
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' The contact sheet shown.
	''' </summary>
	Public ReadOnly Property Contents As ContactSheet
		Get
			Return Sheet
		End Get
	End Property

	''' <summary>
	''' The address book the shown contacts belong to.
	''' </summary>
	Public ReadOnly Property Contacts As ContactList
		Get
			Return Book
		End Get
	End Property

	Private Sub Sheet_Edited() Handles Sheet.Edited
		Owed = True
		' Restarting the timer on every edit puts the save one interval after the last edit, not
		' the first. With the default 60000, typing for five minutes saves one minute after the
		' last keystroke.
		Flush.Stop()
		Flush.Start()
	End Sub

	Private Sub Flush_Tick(Sender As Object, E As EventArgs) Handles Flush.Tick
		SaveDocument()
	End Sub

	Public Property SaveDelay As Integer
		Get
			Return Flush.Interval
		End Get
		Set(value As Integer)
			' A Windows Forms timer rejects intervals below 1, so smaller values become 1.
			Flush.Interval = Math.Max(1, value)
		End Set
	End Property

	Public Overrides ReadOnly Property IsDirty As Boolean
		Get
			Return If(Sheet Is Nothing, Owed, Owed OrElse Sheet.IsChanged)
		End Get
	End Property

	Public Overrides Function SaveDocument() As Boolean
		' Stops any pending tick so a manual save is not followed by a second one.
		Flush.Stop()

		If Book Is Nothing Then Return True
		If Not IsDirty Then Return True

		Try
			' A new contact that is still new after applying is not saved.
			Dim WasNew As Boolean = Sheet.IsNew
			' Applying may turn a new contact into a real card. If it is still new afterwards,
			' nothing is saved, and Owed is cleared so it stops counting as dirty.
			Sheet.Apply()
			If WasNew AndAlso Sheet.IsNew Then
				Owed = False
				Return True
			End If

			Book.Save()

			Owed = False
			Status.Visible = False
			Return True
		Catch ex As Exception
			' Owed stays set, so the document stays dirty and a later save tries again.
			Status.Text = "Could not save: " & ex.Message
			Status.Visible = True
			Return False
		End Try
	End Function

	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			Try
				' Pending edits are saved before disposal, and a failure must not stop disposal.
				' The timer is disposed only after the save has stopped it.
				SaveDocument()
			Catch ex As Exception
			End Try
			Flush.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' The name the contact carries with "(Contact)" behind it, or
	''' "(Contacts)" for several: from the cards a .contact file names, or from
	''' the card a vCard holds.
	''' </summary>
	Public Overrides Function TitleOf(Subject As FileItem) As String
		If Subject Is Nothing Then Return "Contact"
		Try
			If IO.Path.GetExtension(Subject.FullName).Equals(Extension, StringComparison.OrdinalIgnoreCase) Then
				Dim BookPath As String = ""
				Dim Uids As List(Of String) = Nothing
				If Not Read(Subject.FullName, BookPath, Uids) Then Return MyBase.TitleOf(Subject)
				' A .contact with no Uids is a new contact, whatever category it carries.
				If Uids.Count = 0 Then Return "New Contact"

				Dim Holder As ContactList = ContactBooks.For(BookPath)
				Dim Names As List(Of String) = (From U As String In Uids Select Found = Holder?.Find(U) Where Found IsNot Nothing Select Found.DisplayName).ToList()
				' When no named card is in the book, the title falls back on the file name.
				If Names.Count = 0 Then Return IO.Path.GetFileNameWithoutExtension(Subject.FullName) & " (Contact)"
				If Names.Count = 1 Then Return Names(0) & " (Contact)"
				' With three names the title is "Ann and 2 more (Contacts)".
				Return Names(0) & " and " & (Names.Count - 1) & " more (Contacts)"
			Else
				Dim BookPath As String = ContactList.BookHolding(Subject.FullName)
				Dim B As ContactList = If(BookPath = "", Nothing, ContactBooks.For(BookPath))
				' A vCard's title comes from the card matched by file path in its book, not from
				' reading the file.
				Dim Card As Contact = If(B Is Nothing, Nothing, B.Contacts.FirstOrDefault(Function(C) SameFile(C.FilePath, Subject.FullName)))
				Return If(Card Is Nothing, MyBase.TitleOf(Subject), Card.DisplayName & " (Contact)")
			End If
		Catch ex As Exception
			Return MyBase.TitleOf(Subject)
		End Try
	End Function

	''' <summary>
	''' The badge of a contact.
	''' </summary>
	Public Overrides Function Badge(Side As Integer) As Image
		Return Document_Contacts.ContactBadge(Side)
	End Function

	''' <summary>
	''' The columns shown for contacts, with the categories, phone, email and
	''' organization columns made editable.
	''' </summary>
	Public Overrides Function Columns() As IEnumerable(Of FolderColumn)
		Dim Listed As List(Of FolderColumn) = ContactFacts.Columns().ToList()

		For Each Column As FolderColumn In Listed
			Select Case Column.Key
				Case "ContactCategories", "ContactPhone", "ContactEmail", "ContactOrganization"
					' The key is copied so each writer keeps the key of its own column.
					Dim Key As String = Column.Key
					Column.Writer = Function(FullPath As String, Typed As String) Document_Contact.Edited(FullPath, Key, Typed)
					Column.Editable = AddressOf InABook
			End Select
		Next

		Return Listed
	End Function

	''' <summary>
	''' True if an address book holds the contact file.
	''' </summary>
	Private Shared Function InABook(FullPath As String) As Boolean
		Return ContactList.BookHolding(FullPath) <> ""
	End Function

	''' <summary>
	''' A contact's thumbnail is its photo, if it has one.
	''' </summary>
	Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
		Try
			' Only files a book holds can show a photo. Any failure falls back to the base
			' thumbnail.
			If ContactList.BookHolding(FullPath) <> "" AndAlso ContactFacts.Of_(FullPath).HasPhoto Then
				Dim Portrait As Bitmap = ContactFacts.Portrait(FullPath, Side)
				If Portrait IsNot Nothing Then Return Portrait
			End If
		Catch ex As Exception
		End Try
		Return MyBase.Thumbnail(FullPath, Side, OrIcon)
	End Function

	''' <summary>
	''' The commands the document offers.
	''' </summary>
	Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
		MyBase.Declare_Commands(Declared)
		ContactVerbs.Add_To(Declared)
	End Sub

	''' <summary>
	''' Adds the contact's name, sort name, organization, phone, email and
	''' categories to the property sheet.
	''' </summary>
	Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
		MyBase.Describing(Sheet, Items)
		' Contact details are shown only for a single selected file that is not a shell item.
		If Sheet IsNot Nothing AndAlso Items IsNot Nothing AndAlso Items.Count = 1 AndAlso Items(0) IsNot Nothing AndAlso Not Items(0).IsShellItem Then
			Try
				Dim File As ContactFacts = ContactFacts.Of_(Items(0).FullName)
				' A file with no contact name adds nothing.
				If File.Name = "" Then Return

				Dim ContactGroup As PropertyGroup = Sheet.GroupNamed("Contact")
				ContactGroup.Add("Name", File.Name)
				If File.SortName <> "" Then ContactGroup.Add("File As", File.SortName)
				If File.Organization <> "" Then ContactGroup.Add("Organization", File.Organization)
				If File.Phone <> "" Then ContactGroup.Add("Phone", File.Phone)
				If File.Email <> "" Then ContactGroup.Add("Email", File.Email)
				If File.Categories <> "" Then ContactGroup.Add("Categories", File.Categories)
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' The card a contact file holds in its address book.
	''' </summary>
	''' <param name="Book">The book it lives in.</param>
	Private Shared Function CardOf(FullPath As String, ByRef Book As ContactList) As Contact
		Book = Nothing
		Dim BookPath As String = ContactList.BookHolding(FullPath)
		If BookPath = "" Then Return Nothing

		Dim OwnerBook As ContactList = ContactBooks.For(BookPath)
		If OwnerBook Is Nothing Then Return Nothing

		' Not found: rescan the book and look again.
		Dim Card As Contact = OwnerBook.Contacts.FirstOrDefault(Function(C) SameFile(C.FilePath, FullPath))
		' The book is rescanned only on a miss, and searched again only when the rescan reports
		' something.
		If Card Is Nothing AndAlso OwnerBook.Rescan() > 0 Then
			Card = OwnerBook.Contacts.FirstOrDefault(Function(C) SameFile(C.FilePath, FullPath))
		End If
		If Card Is Nothing Then Return Nothing

		' Book is set only together with a card, so callers get either both or neither.
		Book = OwnerBook
		Return Card
	End Function

	''' <summary>
	''' Resolves paths to their cards, all in one book.  Returns the book and
	''' the cards, or (Nothing, Nothing) when a path is no card of a book or
	''' the cards belong to different books.
	''' </summary>
	Public Shared Function CardsOf(Paths As IEnumerable(Of String)) As (Book As ContactList, Cards As List(Of Contact))
		Dim OwnerBook As ContactList = Nothing
		Try
			Dim Found As New List(Of Contact)
			For Each Path As String In If(Paths, Array.Empty(Of String)())
				Dim Book As ContactList = Nothing
				Dim Card As Contact = CardOf(Path, Book)
				If Card Is Nothing OrElse Not Book.IsBook Then Return (Nothing, Nothing)

				If OwnerBook Is Nothing Then OwnerBook = Book
				' Books are compared as instances. Paths spread over two books give no result.
				If Not ReferenceEquals(OwnerBook, Book) Then Return (Nothing, Nothing)

				Found.Add(Card)
			Next
			' No paths give (Nothing, Nothing), not an empty list.
			If Found.Count = 0 Then Return (Nothing, Nothing)

			Return (OwnerBook, Found)
		Catch ex As Exception
			Return (Nothing, Nothing)
		End Try
	End Function

	''' <summary>
	''' True if the path is an existing vCard that a book holds as a card, so
	''' renaming the file renames the contact.
	''' </summary>
	Public Shared Function RenamesAsContact(FullPath As String) As Boolean
		Try
			If String.IsNullOrEmpty(FullPath) OrElse Not ContactList.IsVCard(FullPath) OrElse Not IO.File.Exists(FullPath) Then Return False
			If ContactList.BookHolding(FullPath) = "" Then Return False

			Return CardOf(FullPath, Nothing) IsNot Nothing
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' A vCard renamed gives its contact the new name.  True when a card was
	''' so named.
	''' </summary>
	Public Shared Function Renamed(FullPath As String, NowCalled As String) As Boolean
		Dim CardBook As ContactList = Nothing
		Dim Card As Contact = CardOf(FullPath, CardBook)
		If Card Is Nothing Then Return False

		Dim Name As String = If(NowCalled, "").Trim()
		' The new name may come with the file's extension.
		For Each Extension As String In {".vcf", ".vcard"}
			If Name.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) Then
				Name = Name.Substring(0, Name.Length - Extension.Length).Trim()
				Exit For
			End If
		Next
		' The comparison is case-sensitive, so a change of case alone still renames the card.
		If Name = "" OrElse String.Equals(Name, IO.Path.GetFileNameWithoutExtension(FullPath), StringComparison.Ordinal) Then Return False

		Card.SetName(Name)
		CardBook.Touch(Card)

		' Saving may give the card a new file path, so Card.FilePath is read only after this.
		CardBook.Save()
		ContactFacts.Forget(FullPath)
		' Cached facts are dropped under both the old path and the new one.
		ContactFacts.Forget(Card.FilePath)

		' Whatever had the old path open moves to the new one.
		FileChanges.Relocated(FullPath, Card.FilePath)

		Return True
	End Function

	''' <summary>
	''' Writes an edit made in a column to the card the path names.  True when
	''' the edit was saved or the field already held it.
	''' </summary>
	Private Shared Function Edited(FullPath As String, Key As String, Typed As String) As Boolean
		Try
			Dim Book As ContactList = Nothing
			Dim Card As Contact = CardOf(FullPath, Book)
			If Card Is Nothing Then Return False

			' A null entry counts as empty, and the text is trimmed before comparing.
			Dim Text As String = If(Typed, "").Trim()
			Select Case Key
				Case "ContactCategories"
					' An unchanged value returns True without rewriting the book.
					If Text = Card.CategoryList Then Return True
					Card.SetCategories(Text)
				Case "ContactPhone"
					If Text = Card.MainPhone Then Return True
					ReplacedMain(Card.Phones, Text)
				Case "ContactEmail"
					If Text = Card.MainEmail Then Return True
					ReplacedMain(Card.Emails, Text)
				Case "ContactOrganization"
					If Text = Card.Organization Then Return True
					Card.Organization = Text
				Case Else
					' Other columns are not writable here.
					Return False
			End Select

			Book.Touch(Card)
			Book.Save()

			' The facts read from this file are stale now.
			ContactFacts.Forget(FullPath)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Puts the typed value into the preferred field, or the first; adds a
	''' field when there is none, and removes it when the value is empty.
	''' </summary>
	Private Shared Sub ReplacedMain(Fields As List(Of ContactField), Typed As String)
		' The preferred field takes the value. With none preferred, the first field takes it.
		Dim Taking As ContactField = Fields.FirstOrDefault(Function(F) F.Preferred)
		If Taking Is Nothing AndAlso Fields.Count > 0 Then Taking = Fields(0)
		If Typed = "" Then
			' An empty value removes that one field and leaves any others.
			If Taking IsNot Nothing Then Fields.Remove(Taking)
		ElseIf Taking Is Nothing Then
			' A field added here has no types.
			Fields.Add(New ContactField(Typed, New String() {}))
		Else
			Taking.Value = Typed
		End If
	End Sub

End Class
