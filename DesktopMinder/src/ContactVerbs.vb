Imports FenreVel

Public NotInheritable Class ContactVerbs
   ''' <summary>
   ''' No instances are made; every member is shared.
   ''' </summary>
   Private Sub New()
   End Sub

   'Menu commands for contact cards: open several together, put them in categories or take them out, export them,
   'and bring in the pictures that are only web addresses.

   'The book and the cards of a selection, worked out once for that selection.
   Private Shared Function Cards_Held(ByVal S As Menu_Selection) As (Book As ContactList, Cards As List(Of Contact))
      ' Cached on the selection under one key, so Held, the counts, the captions and the actions
      ' read the cards once per selection. Cards is Nothing when the selection is not contact
      ' cards.
      Return S.Known("contact cards", Function() Document_Contact.CardsOf(S.Paths))
   End Function

   'Words for a menu item, once for every item it turns up as.
   Private Shared Sub Worded(ByVal Made As Menu_Item, ByVal Caption As String, ByVal Tip As String)
      Made.Caption = Caption
      Made.Tip = Tip
   End Sub

   'Add_To - the contact commands are put on the document menu.
   Friend Shared Sub Add_To(ByVal Commands As Menu_Commands)
      With Commands.Document_Commands
         ' Every enabled test below puts Held first with AndAlso. The counts read Cards without a
         ' null check, so they must only run once Held is true.
         Dim Held As Func(Of Menu_Selection, Boolean) = Function(S) Not S.On_Bar AndAlso Cards_Held(S).Cards IsNot Nothing
         Dim Whom As Func(Of Menu_Selection, String) = Function(S) If(S.Single_, "this contact", "these contacts")
         Dim WebCount As Func(Of Menu_Selection, Integer) = Function(S) ContactList.WebPictures(Cards_Held(S).Cards).Count
         ' Counts cards whose photo is no longer only a web address but still has a source, which
         ' are the pictures a refresh would ask for again.
         Dim RefreshCount As Func(Of Menu_Selection, Integer) =
            Function(S) Cards_Held(S).Cards.Where(Function(C) Not ContactList.PhotoIsWeb(C) AndAlso ContactList.PhotoSource(C) <> "").Count

         .Add_With("Open Contacts", Sub(S) OpenCards(S.Paths, GeneralCommands.Host(S).OnOpen),
                   Function(S) Held(S) AndAlso S.Count > 1 AndAlso GeneralCommands.Host(S).OnOpen IsNot Nothing).Refresh =
            Sub(S, Made) Worded(Made, "Open " & S.Count & " Contacts", "Open these contacts together, on one sheet.")
         .Add_With("Bring In Pictures", Sub(S) BringPicturesInAsked(Cards_Held(S).Book, Cards_Held(S).Cards, S.Owner, S.After_Change, False),
                   Function(S) Held(S) AndAlso WebCount(S) > 0).Refresh =
            Sub(S, Made) Worded(Made, "Bring In " & WebCount(S) & If(WebCount(S) = 1, " Picture", " Pictures"), "Fetch the pictures that are only a web address, and put each inside its card.")
         'A picture that came from the web is asked for again, and kept when it changed.
         .Add_With("Refresh Pictures", Sub(S) BringPicturesInAsked(Cards_Held(S).Book, Cards_Held(S).Cards, S.Owner, S.After_Change, True),
                   Function(S) Held(S) AndAlso RefreshCount(S) > 0).Refresh =
            Sub(S, Made) Worded(Made, "Refresh " & RefreshCount(S) & If(RefreshCount(S) = 1, " Picture", " Pictures"), "Ask the web again for the picture" & If(RefreshCount(S) = 1, "", "s") & " that came from there, and keep any that changed.")
         .Add_Made("Categories", AddressOf Categories_Of, Held).Refresh =
            Sub(S, Made) Made.Tip = "Put " & Whom(S) & " in a category, or take " & If(S.Single_, "it", "them") & " out."
         .Add_With("Export...", Sub(S) ExportAsked(S.Paths, S.Owner), Held).Refresh =
            Sub(S, Made) Worded(Made, If(S.Single_, "Export...", "Export " & S.Count & " Contacts..."), "Write " & Whom(S) & ", picture and all, to a vCard file of their own.")
      End With
   End Sub

   'The categories of the book, each checked when all of the chosen cards are in it, unchecked when none are, and
   'indeterminate when some are; choosing one puts the cards in it or takes them out.  Last comes a new category.
   Private Shared Function Categories_Of(ByVal S As Menu_Selection) As IEnumerable(Of Menu_Item)
      Dim Held = Cards_Held(S)
      Dim Made As New Menu_List

      For Each Name As String In Held.Book.CategoryNames
         ' With 3 cards and 2 in the category, Had is 2, so the item shows Indeterminate. At 0 it
         ' shows Unchecked, and at 3 it shows Checked.
         Dim Had As Integer = (From C In Held.Cards Where C.HasCategory(Name)).Count
         ' Name is the loop's own variable, so each item's action keeps the category it was made
         ' for.
         Made.Add(Name, Sub() ToggleCategory(S.Paths, Name, S.After_Change), True, "").Check_State =
            If(Had = 0, CheckState.Unchecked, If(Had = Held.Cards.Count, CheckState.Checked, CheckState.Indeterminate))
      Next

      ' With no categories the menu holds only "New Category...", with no separator above it.
      If Made.Count > 0 Then Made.Add_Separator(Nothing)
      Made.Add("New Category...", Sub() NewCategoryAsked(S.Paths, S.After_Change), True, "")
      Return Made
   End Function

   'OpenCards - all of the chosen cards opened together, on one sheet.
   'Paths - the card files that are to open together.
   'Open - Action(Of String) - handed the reference to the sheet.
   'Returns - the reference to the sheet  -  "" when there is no sheet.
   Public Shared Function OpenCards(ByVal Paths As IList(Of String), ByVal Open As Action(Of String)) As String
      Try
         Dim Merge = Document_Contact.CardsOf(Paths)
         If Merge.Cards Is Nothing Then Return ""   'NOT A CARD

         Dim Reference As String = Document_Contact.Written(Merge.Book, Merge.Cards, "")
         If Reference = "" Then
            MailChecks.Tell("Could not open " & If(Merge.Cards.Count = 1, "that contact", "those contacts") & ".")
            Return ""   'NO SHEET
         End If

         If Open IsNot Nothing Then Open(Reference)
         Return Reference
      Catch Ex As Exception
         MailChecks.Tell("Could not open those contacts: " & Ex.Message)
         Return ""
      End Try
   End Function

   'ToggleCategory - the name is taken off the chosen contacts when all of them have it, and put on them otherwise.
   'Paths - the card files the change is to happen to.
   'Name - the category in question.
   'AfterChange - run once there is anything to save. It is what repaints whatever the card is open upon.
   'Returns - how many contacts were changed.
   Public Shared Function ToggleCategory(ByVal Paths As IList(Of String), ByVal Name As String,
                                         Optional ByVal AfterChange As Action = Nothing) As Integer
      Try
         Dim Merge = Document_Contact.CardsOf(Paths)
         If Merge.Cards Is Nothing OrElse String.IsNullOrWhiteSpace(Name) Then Return 0
         ' When all cards have the category it is taken off all of them. Otherwise it is put on
         ' all of them. With 2 of 3 in it, all 3 end up in it.
         Dim Changed As Integer = If(Merge.Cards.All(Function(C) C.HasCategory(Name)),
                                     Merge.Book.Uncategorize(Merge.Cards, Name),
                                     Merge.Book.Categorize(Merge.Cards, Name))
         Return Saved(Merge.Book, Merge.Cards, Changed, AfterChange)
      Catch Ex As Exception
         MailChecks.Tell("Could not change the categories: " & Ex.Message)
         Return 0
      End Try
   End Function

   'NewCategory - the name is put on every one of the chosen contacts.  Paths - the card files the change is to
   'happen to.  Name - the category in question.  AfterChange - run once there is anything to save.  It is what
   'repaints whatever the card is open upon.  Returns how many contacts were changed.
   Public Shared Function NewCategory(ByVal Paths As IList(Of String), ByVal Name As String,
                                      Optional ByVal AfterChange As Action = Nothing) As Integer
      Try
         Dim Merge = Document_Contact.CardsOf(Paths)
         If Merge.Cards Is Nothing OrElse String.IsNullOrWhiteSpace(Name) Then Return 0
         ' The name is trimmed before it is put on the cards.
         Return Saved(Merge.Book, Merge.Cards, Merge.Book.Categorize(Merge.Cards, Name.Trim), AfterChange)
      Catch Ex As Exception
         MailChecks.Tell("Could not change the categories: " & Ex.Message)
         Return 0
      End Try
   End Function

   'NewCategoryAsked - a name is asked for, and when one comes, every one of the chosen contacts is put in it.
   'Chosen - the card files the change is to happen to.
   'AfterChange - run once there is anything to save.
   Private Shared Sub NewCategoryAsked(ByVal Chosen As IList(Of String), ByVal AfterChange As Action)
      Dim Name As String = InputBox("The category to put " & If(Chosen.Count = 1, "this contact", "these " & Chosen.Count & " contacts") & " in:",
                                    "New Category", "").Trim
      If Name <> "" Then NewCategory(Chosen, Name, AfterChange)
   End Sub

   'Saved - the book is saved once, and what is known of each changed card is forgotten, so it is read again.
   'Book - ContactList - the file the cards are in.  Cards - IEnumerable(Of Contact) - the cards the change was to hit.
   'Changed - Integer - how many contacts the change reached.  AfterChange - Action - run once there is anything to save.
   'Returns Changed - Integer
   Private Shared Function Saved(ByVal Book As ContactList, ByVal Cards As IEnumerable(Of Contact),
                                 ByVal Changed As Integer, ByVal AfterChange As Action) As Integer
      ' When nothing changed, the book is not saved and AfterChange does not run. The callers rely
      ' on 0 meaning no save happened.
      If Changed <= 0 Then Return 0
      ' The save comes before the facts are forgotten, so whatever reads them again reads the
      ' saved file.
      Book.Save()
      For Each Card In Cards
         ContactFacts.Forget(Card.FilePath)
      Next
      If AfterChange IsNot Nothing Then AfterChange()
      Return Changed
   End Function

   'Export - the chosen contacts go out into a file all of their own.  Paths - the card files to write out. ToPath -
   'the vCard file made. Returns how many cards were written.
   Public Shared Function Export(ByVal Paths As IList(Of String), ByVal ToPath As String) As Integer
      Try
         Dim Merge = Document_Contact.CardsOf(Paths)
         If Merge.Cards Is Nothing OrElse String.IsNullOrWhiteSpace(ToPath) Then Return 0

         Dim Count As Integer = Merge.Book.Export(Merge.Cards, ToPath, True)
         MailChecks.Tell(Count & If(Count = 1, " contact", " contacts") & " exported to " & System.IO.Path.GetFileName(ToPath) & ".")
         Return Count
      Catch Ex As Exception
         MailChecks.Tell("Could not export: " & Ex.Message)
         Return 0
      End Try
   End Function

   'ExportAsked - a vCard file is asked for, and the chosen cards, picture and all, are written to it.
   'Chosen - the card files to write out.  Owner - the control the dialog belongs to.
   Private Shared Sub ExportAsked(ByVal Chosen As IList(Of String), ByVal Owner As Control)
      ' Cards are read before the dialog, so a selection that is not cards never shows it, and one
      ' card can name the file. Export reads the cards again.
      Dim Cards As List(Of Contact) = Document_Contact.CardsOf(Chosen).Cards : If Cards Is Nothing Then Return

      Using SaveFile As New SaveFileDialog
         SaveFile.Title = "Export Contacts"
         SaveFile.Filter = "vCard files (*.vcf)|*.vcf"
         SaveFile.DefaultExt = "vcf"
         ' One card takes its display name, made fit for a file name. "Ann/Bo" becomes
         ' "Ann-Bo.vcf". Several cards give "Contacts.vcf".
         SaveFile.FileName = If(Cards.Count = 1, Safe(Cards(0).DisplayName), "Contacts") & ".vcf"
         ' The cast gives both branches the type IWin32Window. With no owner, the dialog is shown
         ' without one.
         If SaveFile.ShowDialog(If(Owner Is Nothing, CType(Nothing, IWin32Window), Owner.FindForm)) <> DialogResult.OK Then Return
         Export(Chosen, SaveFile.FileName)
      End Using
   End Sub

   'Safe - a name reduced to what a file can be called by.
   Private Shared Function Safe(ByVal Name As String) As String
      Dim Clean As String = Name
      For Each C In System.IO.Path.GetInvalidFileNameChars() : Clean = Clean.Replace(C, "-"c) : Next
      ' A name that is empty or only spaces once cleaned becomes "Contact".
      Return If(Clean.Trim() <> "", Clean.Trim(), "Contact")
   End Function

   'NewContact - a fresh card is started in the book.
   'BookPath - String - the folder of the book it is to go in.
   'Category - String - the category it is to be in.
   'Open - Action(Of String) - handed the reference to the sheet, when there is one.
   'Returns - the reference to the sheet  -  "" when there is no sheet.
   Public Shared Function NewContact(ByVal BookPath As String, ByVal Category As String,
                                     Optional ByVal Open As Action(Of String) = Nothing) As String
      Try
         Dim Book As ContactList = If(ContactList.IsBookFolder(BookPath), ContactBooks.For(BookPath), Nothing)
         If Book Is Nothing Then
            MailChecks.Tell("The contacts could not be opened.")
            Return ""
         End If

         ' Passing Nothing for the cards starts a blank card. A missing category becomes "".
         Dim Reference As String = Document_Contact.Written(Book, Nothing, If(Category, "").Trim)
         If Reference = "" Then
            MailChecks.Tell("Could not start a new contact.")
            Return ""
         End If

         If Open IsNot Nothing Then Open(Reference)
         Return Reference
      Catch Ex As Exception
         MailChecks.Tell("Could not start a new contact: " & Ex.Message)
         Return ""
      End Try
   End Function

   'Current - the book of a folder, rescanned, and saved when the rescan found changes or a card is unsaved.
   'BookPath - its folder.
   'Returns Book - the book - Nothing when it is not one.
   Private Shared Function Current(ByVal BookPath As String) As ContactList
      Try
         If Not ContactList.IsBookFolder(BookPath) Then Return Nothing
         Dim Book As ContactList = ContactBooks.For(BookPath)
         If Book Is Nothing Then MailChecks.Tell("The contacts could not be read.") : Return Nothing
         ' A rescan that found nothing, with no unsaved card, returns the book without saving.
         If Book.Rescan() <= 0 AndAlso Not Book.Contacts.Any(Function(C) C.Unsaved) Then Return Book
         Book.Save()
         Return Book
      Catch Ex As Exception
         MailChecks.Tell("The contacts could not be brought up to date: " & Ex.Message)
         Return Nothing
      End Try
   End Function

   'RenameCategory - the category is renamed on every contact it is on, with one save of the book.
   'BookPath - String - the folder.  Name - String - name of the category going.  NewName - String - what it is to be
   'called.  AfterChange - Action - run once there is anything to save, so that the cards open upon it repaint with
   'the new name.
   'Returns the number of contacts changed - Integer
   Public Shared Function RenameCategory(ByVal BookPath As String, ByVal Name As String, ByVal NewName As String,
                                         Optional ByVal AfterChange As Action = Nothing) As Integer
      ' Current reports its own failures and returns Nothing, so it sits outside the Try.
      Dim Book As ContactList = Current(BookPath)
      If Book Is Nothing Then Return 0

      Try
         Dim OldName As String = If(Name, "").Trim
         Dim OnCard As List(Of Contact) = (From C In Book.Contacts Where C.HasCategory(OldName)).ToList
         ' The book's rename is only tried when some card has the category. A 0 from it after that
         ' means the new name was refused, which the message below says.
         Dim Changed As Integer = If(OnCard.Count = 0, 0, Book.RenameCategory(OldName, If(NewName, "")))
         If Changed = 0 Then
            MailChecks.Tell("Could not rename " & OldName & ": " & If(OnCard.Count = 0, "no contact is in it.",
                                                                  "that is not a name a category can have."))
            Return 0
         End If
         ' Only the cards that had the old name are forgotten. They were listed before the rename.
         For Each Card In OnCard : ContactFacts.Forget(Card.FilePath) : Next
         MailChecks.Tell("Category " & OldName & " is now " & Contact.Capitalized(NewName) & " on " & Changed & If(Changed = 1, " contact.", " contacts."))
         If AfterChange IsNot Nothing Then AfterChange()
         Return Changed
      Catch Ex As Exception
         MailChecks.Tell("Could not rename " & If(Name, "").Trim & ": " & Ex.Message)
         Return 0
      End Try
   End Function

   'RenameCategoryAsked - the new name of the category is asked for.  BookPath - String - the folder.  Name - String -
   'the category going.  Followed - Action(Of String) - run with the new name once the rename is done, so a menu
   'that points to the category may point to the new name instead.
   Public Shared Sub RenameCategoryAsked(ByVal BookPath As String, ByVal Name As String, ByVal Followed As Action(Of String))
      Dim NewName As String = InputBox("The new name for " & Name & ":", "Rename Category", Name).Trim
      ' The comparison is ordinal, so a change of case alone, such as "work" to "Work", is still a
      ' rename.
      If NewName <> "" AndAlso Not NewName.Equals(Name, StringComparison.Ordinal) Then
         ' Followed runs only when the rename changed at least one contact.
         RenameCategory(BookPath, Name, NewName, Sub() Followed(NewName))
      End If
   End Sub

   'DeleteCategory - the name is taken off every one of the contacts it is on, with one save of the book.
   'BookPath - String - the folder.  Name - String - the name to take off of every one of the contacts.  AfterChange -
   'Action - run once there is anything to save.
   'Returns - Integer - how many contacts the category was taken off of.
   Public Shared Function DeleteCategory(ByVal BookPath As String, ByVal Name As String,
                                         Optional ByVal AfterChange As Action = Nothing) As Integer
      Dim Book As ContactList = Current(BookPath)
      If Book Is Nothing Then Return 0

      Try
         Dim CategoryName As String = If(Name, "").Trim
         Dim OnCard As List(Of Contact) = (From C In Book.Contacts Where C.HasCategory(CategoryName)).ToList
         Dim Changed As Integer = If(OnCard.Count = 0, 0, Book.DeleteCategory(CategoryName))
         If Changed = 0 Then MailChecks.Tell("No contact is in " & CategoryName & ".") : Return 0
         For Each Card In OnCard : ContactFacts.Forget(Card.FilePath) : Next
         MailChecks.Tell("Category " & CategoryName & " taken off " & Changed & If(Changed = 1, " contact.", " contacts."))
         If AfterChange IsNot Nothing Then AfterChange()
         Return Changed
      Catch Ex As Exception
         MailChecks.Tell("Could not delete " & If(Name, "").Trim & ": " & Ex.Message)
         Return 0
      End Try
   End Function

   'DeleteCategoryAsked - asks first, telling how many contacts the category is on.  BookPath - String - the
   'folder of the book.  Name - String - the category about to be taken off.  AfterChange - Action - run once there
   'is anything to save.
   Public Shared Sub DeleteCategoryAsked(ByVal BookPath As String, ByVal Name As String, ByVal AfterChange As Action)
      ' The count comes from each card file's facts, before the book is rescanned, so it may
      ' differ from what the delete then reaches.
      Dim Found As Integer = (From P In ContactList.EveryCardFile(BookPath) Where ContactFacts.Of_(P).InCategory(Name)).Count
      If SuperMessages.AskBox("Take " & Name & " off " & If(Found = 1, "its 1 contact", "its " & Found & " contacts") &
                              "? The contacts stay.", "Delete Category", MessageBoxIcon.Question) Then
         DeleteCategory(BookPath, Name, AfterChange)
      End If
   End Sub

   '==========================================================================================================
   'OPEN IS A PAGE

   'OpensPages - whether the Google Contacts page is opened once Downloads is being watched.
   Public Shared Property OpensPages As Boolean = True

   'WatchedFolder - the folder watched for an export.
   Public Shared Property WatchedFolder As String = ""

   '==========================================================================================================
   'IMPORT FROM GOOGLE
   'Contacts that were exported from Google Contacts are brought in, whole.

   'Brought - what is told of the contacts that were brought in.
   'VcfPath - String - the file that was taken in.  Report - MergeReport - what came of it.
   Public Shared Function Brought(ByVal VcfPath As String, ByVal Report As MergeReport) As String
      Return "Brought in from " & System.IO.Path.GetFileName(VcfPath) & ": " & Report.Summary & "."
   End Function

   'BringIn - one or more contact files exported from Google Contacts are brought in, whole.
   'BookPath - String - the open contacts folder.  Paths - IList(Of String) - the vCard files as they are handed.
   'Returns - MergeReport - what came of all of them.
   Public Shared Function BringIn(ByVal BookPath As String, ByVal Paths As IList(Of String),
                                  Optional ByVal Owner As Control = Nothing,
                                  Optional ByVal AfterChange As Action = Nothing) As MergeReport
      Try
         If Not ContactList.IsBookFolder(BookPath) OrElse Paths Is Nothing OrElse Paths.Count = 0 Then Return Nothing

         Dim Report As New MergeReport, Read As Integer = 0, Unread As New List(Of String)
         Using New Busy(True)
            MailChecks.Working("Bringing in contacts from " & If(Paths.Count = 1, System.IO.Path.GetFileName(Paths(0)), Paths.Count & " files") & "...")
            For Each Path As String In Paths

               'A FILE THAT CANNOT BE READ DOES NOT STOP THE OTHERS.
               Dim Part As MergeReport = ContactBooks.ImportInto(BookPath, Path)
               ' Nothing from the import marks a file that could not be read. It is named at the
               ' end and the other files still go in.
               If Part Is Nothing Then
                  Unread.Add(System.IO.Path.GetFileName(Path))
               Else
                  Report.Added += Part.Added : Report.Updated += Part.Updated
                  Report.Unchanged += Part.Unchanged : Report.Skipped += Part.Skipped
                  Read += 1
               End If
            Next
         End Using

         ' When no file could be read, the result is Nothing, the same as for a folder that is not
         ' a book or an empty list of paths.
         If Read = 0 Then
            MailChecks.Tell(If(Unread.Count = 1, "Could not read " & Unread(0) & ".", "Could not read those " & Unread.Count & " files."))
            Return Nothing
         End If

         ' With 3 files and 1 unreadable, the message reads "Brought in from 2 files: ...", and
         ' then names the file that could not be read.
         Dim Message As String = If(Paths.Count = 1, Brought(Paths(0), Report),
                                    "Brought in from " & Read & " files: " & Report.Summary & ".")
         If Unread.Count > 0 Then Message &= " Could not read " & String.Join(", ", Unread) & "."
         MailChecks.Tell(Message)
         ' Runs before any picture fetch, so the imported cards show at once even if pictures
         ' follow.
         If AfterChange IsNot Nothing Then AfterChange()

         'Contacts that were added or updated may have pictures that are only web addresses, so those are fetched too.
         If Report.Added + Report.Updated > 0 Then PicturesAfterImport(BookPath, Owner, AfterChange)
         Return Report
      Catch Ex As Exception
         MailChecks.Tell("Could not bring the contacts in: " & Ex.Message)
         Return Nothing
      End Try
   End Function

   'OpenGoogle - Downloads is watched for an export, and the Google Contacts page is opened.
   'BookPath - String - the open contacts folder the contacts are to come into.
   'Open     - Action(Of String) - "open this page"
   'Returns True - Boolean - when it worked.
   Public Shared Function OpenGoogle(ByVal BookPath As String, ByVal Open As Action(Of String)) As Boolean
      Try
         If Not ContactList.IsBookFolder(BookPath) Then Return False

         'DOWNLOADS IS WATCHED FOR THE EXPORT THAT IS TO COME.
         Dim Watching As Boolean = ContactBooks.WatchDownloads(BookPath, WatchedFolder)

         'THE PAGE IS A SHORTCUT KEPT IN TEMP.
         Dim Temp As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Desktop Minder")
         If Not System.IO.Directory.Exists(Temp) Then System.IO.Directory.CreateDirectory(Temp)
         Dim PagePath As String = System.IO.Path.Combine(Temp, "Google Contacts.url")
         ' An existing shortcut is reused. A failed write gives "", which the next check catches.
         If Not System.IO.File.Exists(PagePath) Then PagePath = WebShortcuts.Write(Temp, "Google Contacts", ContactBooks.GoogleContacts)
         If PagePath = "" Then
            MailChecks.Tell("Could not open Google Contacts.")
            Return False
         End If

         ' The page opens whether or not Downloads could be watched. Only the message differs.
         MailChecks.Tell(If(Watching, "Waiting for an export to land in Downloads: in Google Contacts, choose Export.",
                           "Google Contacts is opening, but Downloads could not be watched for the export. Save it, then drop the file here."))
         ' When OpensPages is off, the page is not opened, yet the call still counts as having
         ' worked.
         If OpensPages AndAlso Open IsNot Nothing Then Open(PagePath)
         Return True
      Catch Ex As Exception
         MailChecks.Tell("Could not open Google Contacts: " & Ex.Message) : Return False
      End Try
   End Function

   '==========================================================================================================
   'BRING IN PICTURES
   'A contact whose photo is only a web address has the picture fetched and put inside its card, with progress
   'shown while the pictures come in.

   'Whether pictures are being brought in now.
   Private Shared Bringing As Boolean = False

   'Stopping - cancels the bringing in.
   Private Shared Stopping As Threading.CancellationTokenSource = Nothing

   'IsBringingIn - whether pictures are being brought in now.
   Public Shared ReadOnly Property IsBringingIn As Boolean
      Get
         Return Bringing
      End Get
   End Property

   'HoldsWindow - whether the window is greyed and held while the pictures come in.  On by default.
   Public Shared Property HoldsWindow As Boolean = True

   'StopBringing - Esc - what has come in so far is kept.
   Public Shared Sub StopBringing()
      Try
         ' Cancel on a source already disposed throws, and that is ignored, so Esc does nothing
         ' harmful when no fetch is running.
         If Stopping IsNot Nothing Then Stopping.Cancel()
      Catch
      End Try
   End Sub

   'WebPictureCount - how many contacts, of a category or of everyone, have a photo that is only a web address.
   Public Shared Function WebPictureCount(ByVal BookPath As String, ByVal Category As String) As Integer
      Try
         Dim Paths As List(Of String) = ContactList.EveryCardFile(BookPath)
         ' A blank category, or "Everyone" in any case, means every card in the book.
         If Not String.IsNullOrWhiteSpace(Category) AndAlso Not Category.Equals("Everyone", StringComparison.OrdinalIgnoreCase) Then
            Paths = (From P In Paths Where ContactFacts.Of_(P).InCategory(Category)).ToList
         End If
         Return (From P In Paths Where ContactFacts.Of_(P).PhotoOnWeb).Count
      Catch
         ' Any failure reads as no web pictures.
         Return 0
      End Try
   End Function

   'FetchesAfterImport - whether the pictures that are only on the web are fetched after an import, without asking.
   Public Shared Property FetchesAfterImport As Boolean = True

   'PicturesAfterImport - contacts that came in may have only a web address for their photo - those are fetched.
   'BookPath - String - the folder of the book.
   'Owner - Control - the control the progress is shown over.
   'AfterChange - Action - run once there is anything to save.
   Public Shared Sub PicturesAfterImport(ByVal BookPath As String, ByVal Owner As Control, ByVal AfterChange As Action)
      Try
         If Not FetchesAfterImport Then Return
         Dim Book As ContactList = Current(BookPath) : If Book Is Nothing Then Return
         Dim Cards As List(Of Contact) = Book.Contacts.ToList
         If ContactList.WebPictures(Cards).Count = 0 Then Return
         BringPicturesInAsked(Book, Cards, Owner, AfterChange, False)
      Catch
         'THE IMPORT STANDS WITHOUT ITS PICTURES.
      End Try
   End Sub

   'ChecksOnOpen - whether a contact that is opened has its web picture checked for a newer one.
   Public Shared Property ChecksOnOpen As Boolean = True

   'Choosing - how the choice between the card's picture and the web's is made.
   Public Shared Property Choosing As Func(Of PictureDispute, DialogResult) = AddressOf ChoiceAsked

   'ChoiceAsked - the card's picture and the changed one from the web are shown, and the user chooses between them.
   'Found - PictureDispute - the card's picture against the one from the web.
   Private Shared Function ChoiceAsked(ByVal Found As PictureDispute) As DialogResult
      Try
         Using Choice As New PictureChoiceDialog(Found.Card.DisplayName, Found.Card.PhotoBytes, Found.Bytes, Found.Since, Found.Address)
            ' If the dialog fails, Cancel is returned, and the dispute is then left undecided.
            Return Choice.ShowDialog(Form.ActiveForm)
         End Using
      Catch
         Return DialogResult.Cancel
      End Try
   End Function

   'BringPicturesIn - the cards' pictures that are only a web address are fetched, each put inside its own card, and
   'the book is saved when anything changed.
   'Book - ContactList - the book the cards are in.  Whose - IEnumerable(Of Contact) - the cards whose pictures are
   'looked at.  Owner - Control - the control the progress is shown over.
   'AfterChange - Action - run once there is anything to save.
   'Force - Boolean - pictures that came from the web are asked for again too.
   Public Shared Async Function BringPicturesIn(ByVal Book As ContactList, ByVal Whose As IEnumerable(Of Contact),
                                                ByVal Owner As Control, Optional ByVal AfterChange As Action = Nothing,
                                                Optional ByVal Force As Boolean = False) As Task(Of PictureReport)
      If Book Is Nothing Then Return New PictureReport
      ' The flag is set before the first Await, so a second start and any open card's check both
      ' see it and stay out until the Finally clears it.
      If Bringing Then MailChecks.Tell("Still bringing pictures in; wait until that is done.") : Return New PictureReport

      Dim Cards As List(Of Contact) = ContactList.PicturesDue(Whose, Force)
      If Cards.Count = 0 Then MailChecks.Tell("No picture there is only on the web.") : Return New PictureReport

      Bringing = True
      Stopping = New Threading.CancellationTokenSource
      Dim Shut As WorkingHold = Nothing

      Dim Report As PictureReport = Nothing
      Try
         ' Esc on the hold calls StopBringing. When HoldsWindow is off, Shut stays Nothing.
         If HoldsWindow Then Shut = WorkingHold.Over(Owner, AddressOf StopBringing)   'The window is greyed and held; Esc stops.
         MailChecks.Working("Bringing in " & Cards.Count & If(Cards.Count = 1, " picture", " pictures") & "...   (Esc cancels)")
         Report = Await Book.BringPicturesIn(Cards, Sub(Done, Total) MailChecks.Working("Bringing in pictures: " & Done & " of " & Total & "...   (Esc cancels)"),
                                             Stopping.Token, Force)
      Finally
         'The window is let go, whatever happened.
         If Shut IsNot Nothing Then Shut.Dispose()
         ' Runs even when the fetch throws, so a failed run never leaves Bringing set or the
         ' window held. The exception still goes out to the caller, and nothing below runs.
         Stopping.Dispose() : Stopping = Nothing : Bringing = False
      End Try

      'Whatever came in is saved at once.
      Dim Told As String = Report.Summary & "."
      Try
         ' Each fetched, current or disputed picture counts as a change. For example, 2 brought, 1
         ' current and 1 disputed pass 4 to Saved. Disputes are not decided here, only counted.
         Dim Changed As Integer = Report.Brought + Report.Current + Report.Disputed.Count
         ' Saved forgets every card handed in, not only the ones whose picture changed.
         If Changed > 0 Then Saved(Book, Cards, Changed, AfterChange)
      Catch Ex As Exception
         Told = "The pictures came in but could not be saved: " & Ex.Message
      End Try

      'What could not be fetched stays a web address, and is named.
      If Report.Missed.Count > 0 Then
         ' At most six names are listed. With 9 missed, six are named and then "and 3 more".
         Told &= " Not had, and left on the web: " & String.Join(", ", Report.Missed.Take(6)) &
                 If(Report.Missed.Count > 6, " and " & (Report.Missed.Count - 6) & " more", "") & "."
      End If

      MailChecks.Tell(Told) : Return Report
   End Function

   'BringPicturesInAsked - BringPicturesIn, started from a menu or after an import, with any failure told.
   Public Shared Async Sub BringPicturesInAsked(ByVal Book As ContactList, ByVal Whose As IEnumerable(Of Contact),
                                                ByVal Owner As Control, ByVal AfterChange As Action, Optional ByVal Force As Boolean = False)
      Try
         Await BringPicturesIn(Book, Whose, Owner, AfterChange, Force)
      Catch Ex As Exception
         MailChecks.Tell("Could not bring the pictures in: " & Ex.Message)
      End Try
   End Sub

   'BringTabPicturesIn - the pictures of a category's contacts, or of everyone's, that are only a web address are
   'fetched, each inside its own card.
   'BookPath - String - the open contacts folder.  Category - String - the category, or "Everyone".
   'Owner - Control - the control the progress is shown over.
   'AfterChange - Action - run once there is anything to save.
   'Returns - Task(Of PictureReport)
   Public Shared Async Function BringTabPicturesIn(ByVal BookPath As String, ByVal Category As String,
                                                   ByVal Owner As Control, Optional ByVal AfterChange As Action = Nothing) As Task(Of PictureReport)
      Dim Book As ContactList = Current(BookPath)
      If Book Is Nothing Then Return New PictureReport
      Dim Cards As List(Of Contact) = If(String.IsNullOrWhiteSpace(Category) OrElse Category.Equals("Everyone", StringComparison.OrdinalIgnoreCase),
                                         Book.Contacts.ToList,
                                         Book.InCategory(Category))
      Return Await BringPicturesIn(Book, Cards, Owner, AfterChange, False)
   End Function

   'CheckOnOpen - when a contact is opened, its picture from the web is fetched if it is due, and the user chooses
   'when it differs from the card's.
   Public Shared Async Sub CheckOnOpen(ByVal Book As ContactList, ByVal Card As Contact, ByVal Finished As Action(Of Boolean))
      Try
         ' Skipped while a batch is bringing pictures in, so an opened card never fetches
         ' alongside it.
         If Not ChecksOnOpen OrElse Bringing OrElse Book Is Nothing OrElse Card Is Nothing OrElse Not Book.IsBook Then Return
         If Not ContactList.PictureDue(Card, False) Then Return
         Dim Due As New List(Of Contact) From {Card}

         ' This fetch shows no progress and has no cancel token, so Esc does not stop it.
         Dim Report As PictureReport = Await Book.BringPicturesIn(Due, Nothing, Nothing, False)
         Dim Changed As Boolean = Report.Brought > 0

         For Each Found In Report.Disputed
            ' Yes takes the web's picture and No keeps the card's. Any other answer, including the
            ' Cancel from a failed dialog, leaves that dispute undecided and unsaved as a choice.
            Select Case Choosing(Found)
               Case DialogResult.Yes : Book.UseWebPicture(Found) : Changed = True   'Take the web's
               Case DialogResult.No : Book.KeepChosenPicture(Found)           'Keep the card's
            End Select
         Next

         Dim Count As Integer = Report.Brought + Report.Current + Report.Disputed.Count
         ' No AfterChange is passed, so the open card is repainted only through Finished, and only
         ' when its picture really changed. A picture found current is saved but does not trigger
         ' Finished.
         If Count > 0 Then Saved(Book, Due, Count, Nothing)
         If Report.Brought > 0 Then MailChecks.Tell("A new picture for " & Card.DisplayName & " came from the web.")
         If Changed AndAlso Finished IsNot Nothing Then Finished(True)

      Catch
         'The card stays open as it is.
      End Try
   End Sub

   'BringTabPicturesInAsked - BringTabPicturesIn, started from a category's tab, with any failure told.
   Public Shared Async Sub BringTabPicturesInAsked(ByVal BookPath As String, ByVal Category As String,
                                                   ByVal Owner As Control, ByVal AfterChange As Action)
      Try
         Await BringTabPicturesIn(BookPath, Category, Owner, AfterChange)
      Catch Ex As Exception
         MailChecks.Tell("Could not bring the pictures in: " & Ex.Message)
      End Try
   End Sub
End Class
