Imports System.Drawing
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

' ===========================================
' === The Contacts you carry, and the room they ride in ===
'
'   THE LIST (this class) is one address book: one view over
'   a set of Contacts. It reads them in, writes them back, and
'   answers the questions you ask of the set: which are picked
'   out by a FIND, which carry a CATEGORY, what the categories
'   themselves are and how many cards each holds, which one
'   belongs to a given EMAIL ADDRESS, and which cards merge
'   into it. It knows nothing of forms or lists or viewers.
'
'   A list whose path is a .vcf or .vcard file is one vCard
'   holding every Contact. Any other path is a BOOK: a folder
'   with one vCard per Contact, marked by a hidden
'   Contacts.dmini. When a book meets a file holding several
'   Contacts, the next save gives each of them a card of its
'   own and sets the original aside as "<yourfile>.split".
' ===========================================

Public Class ContactList
    Public Const Everyone As String = "Everyone"  ' get-all, from a File or a Book.

    Public Const FileName As String = "MyContacts.vcf"
    Public Const ImagesFolderName As String = "Images"
    Public Const HouseName As String = "Contacts"
    Public Const MarkerName As String = "Contacts.dmini"

    Private _Contacts As New List(Of Contact)
    Private _FullPath As String = ""

    Public ReadOnly Property FullPath As String
        Get
            Return _FullPath
        End Get
    End Property

    ' A List announces when it has changed, so that every
    ' frontend looking at it may refresh as one.
    ' Raised on the posting thread, a plain .NET event.
    Public Event Changed()

    ' The book's change counter: ticked by every change and
    ' every read. A viewer compares the value it saw with
    ' this, so as to know whether to re-read the book.
    Private _Revision As Integer = 0

    Public ReadOnly Property Revision As Integer
        Get
            Return Threading.Volatile.Read(_Revision)
        End Get
    End Property

    ' Announce that the contacts changed: tick the revision,
    ' then tell whoever is listening that they should re-read.
    Private Sub Announce()
        Threading.Interlocked.Increment(_Revision)
        RaiseEvent Changed()
    End Sub

    Public Sub New(NewPath As String)
        _FullPath = If(NewPath, "")
    End Sub

    ' Everything that isn't a ".vcf" or ".vcard" is a Book.
    Public ReadOnly Property IsBook As Boolean
        Get
            Return Not (FullPath = "" OrElse IsVCard(FullPath))
        End Get
    End Property
    Public ReadOnly Property Contacts As IReadOnlyList(Of Contact)
        Get
            Return _Contacts
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return _Contacts.Count
        End Get
    End Property
    Public Shared Function ImagesFolderFor(ListPath As String) As String
        If String.IsNullOrEmpty(ListPath) Then
            Return ""
        Else
            Return Path.Combine(Path.GetDirectoryName(ListPath), ImagesFolderName)
        End If
    End Function
    Public ReadOnly Property ImagesFolder As String
        Get
            Return ImagesFolderFor(FullPath)
        End Get
    End Property

    ' IsVCard only names the thing by its file's suffix alone,
    '   with no look at the file itself.
    ' -------------------------------------------
    Public Shared Function IsVCard(FullPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FullPath) Then Return False
            Dim ending As String = Path.GetExtension(FullPath).ToLowerInvariant()
            Return ending = ".vcf" OrElse ending = ".vcard"
        Catch ex As Exception
            Return False
        End Try
    End Function
    '   Sniffed looks AT whatever is at the path: it is a vCard if
    '   its first 16 letters start with "BEGIN:VCARD".
    ' -------------------------------------------
    Public Shared Function Sniffed(FullPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return False
            Using reader As New StreamReader(FullPath, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                Dim head(15) As Char
                Dim n As Integer = reader.Read(head, 0, head.Length)
                Return New String(head, 0, n).TrimStart().StartsWith("BEGIN:VCARD", StringComparison.OrdinalIgnoreCase)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Ensure that the file's folder exists, and that the file
    '   exists either as a real file or as an empty one.
    ' -------------------------------------------
    Public Shared Function Ready(ListPath As String) As String
        Try
            If String.IsNullOrEmpty(ListPath) Then Return ""
            Dim folder As String = Path.GetDirectoryName(ListPath)
            If folder <> "" AndAlso Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If
            If Not File.Exists(ListPath) Then
                '   Begin it as an empty vCard, to be saved into.
                File.WriteAllText(ListPath, "", New UTF8Encoding(False))
            End If
            Return ListPath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' ---- Reading and writing the vCard ---------
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return _Contacts.Count = 0
        End Get
    End Property
    Public Sub Load()
        '   The reading schemes of a Book are different from those of a PlainFile.
        If IsBook Then LoadBook() Else LoadFile()
    End Sub
    Private Sub LoadFile()
        _Contacts = VCard.ReadFile(FullPath)
        '   A reload presents the saved file afresh, so an open viewer
        '   must let go of what it sees.
        Threading.Interlocked.Increment(_Revision)
        '   Tidy the contacts as we read them: any with no uid gets one,
        '   photos are housed, and anything tidied is saved back.
        Dim changes As Integer = 0
        For Each oneContact In _Contacts
            If oneContact.Uid = "" Then
                oneContact.Uid = Contact.NewUid()
                changes += 1
            End If
            If HousePhoto(oneContact) Then changes += 1
            If Tidied(oneContact) OrElse oneContact.Respelled Then changes += 1
            oneContact.Respelled = False
        Next
        If changes > 0 Then Save()
    End Sub

    ' Tidy a card when it is read in from a vCard:
    '   - Drop system Categories and the X-ABLABEL / X-ABADR extras.
    '   - Capitalize each Category.
    '   - Drop duplicate Categories.
    ' -------------------------------------------
    Private Shared Function Tidied(Card As Contact) As Boolean
        Dim Dumped = Card.Categories.RemoveAll(AddressOf VCard.IsSystemCategory)
        Dumped += Card.Extras.RemoveAll(Function(X) X.Name.Equals("X-ABLABEL", StringComparison.OrdinalIgnoreCase) OrElse X.Name.Equals("X-ABADR", StringComparison.OrdinalIgnoreCase))
        For i = 0 To Card.Categories.Count - 1
            Dim Uplifted = Contact.Capitalized(Card.Categories(i))
            If Uplifted <> Card.Categories(i) Then
                Card.Categories(i) = Uplifted
                Dumped += 1
            End If
        Next
        Dim seen As New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
        Dumped += Card.Categories.RemoveAll(Function(C) Not seen.Add(C))

        Return Dumped > 0
    End Function

    Public Sub Save()
        '   The writing schemes of a Book are different from those of a PlainFile.
        If IsBook Then SaveBook() Else SaveFile()
    End Sub
    Private Sub SaveFile()
        '   One writer at a time: each save builds a file of its own
        '   and Replace puts it in.
        SyncLock Writing
            Dim folder As String = Path.GetDirectoryName(FullPath)
            If folder <> "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Dim temporary As String = FullPath & ".writing"
            File.WriteAllText(temporary, VCard.Written(_Contacts, Nothing), New UTF8Encoding(False))

            '   Old File, Replace it. New File: just Move it here.
            If File.Exists(FullPath) Then
                File.Replace(temporary, FullPath, Nothing)
            Else
                File.Move(temporary, FullPath)
            End If
        End SyncLock
    End Sub

    ' Mark a contact as changed and to be saved.
    Public Sub Touch(Card As Contact)
        If Card Is Nothing Then Return
        Card.Revision = DateTime.UtcNow
        Card.Unsaved = True
        Announce()
    End Sub

    ' Adding, removing, and finding a Contact in this List.
    Public Function Find(Uid As String) As Contact
        If String.IsNullOrEmpty(Uid) Then Return Nothing
        Return _Contacts.FirstOrDefault(Function(C) C.Uid.Equals(Uid, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Sub Add(Card As Contact)
        If Card Is Nothing Then Return
        If Card.Uid = "" Then Card.Uid = Contact.NewUid()
        If Card.Revision Is Nothing Then Card.Revision = DateTime.UtcNow
        HousePhoto(Card)
        Card.Unsaved = True
        _Contacts.Add(Card)
        Announce()
    End Sub
    Public Function Remove(Card As Contact) As Boolean
        If Card Is Nothing OrElse Not _Contacts.Remove(Card) Then Return False
        DropPhoto(Card)
        Discard(Card)
        Announce()
        Return True
    End Function
    Public Function Remove(Cards As IEnumerable(Of Contact)) As Integer
        Dim removed As Integer = 0
        For Each Card In If(Cards, Array.Empty(Of Contact)()).ToList()
            If _Contacts.Remove(Card) Then
                DropPhoto(Card)
                Discard(Card)
                removed += 1
            End If
        Next
        If removed > 0 Then Announce()
        Return removed
    End Function

    ' Discard a Contact's own card file, when it is no longer in
    '   the list; the next save of the book recycles it.
    Private Sub Discard(Card As Contact)
        If Not IsBook OrElse Card.FilePath = "" Then Exit Sub
        SyncLock Discarded
            Discarded.Add(Card.FilePath)
        End SyncLock
    End Sub
    ' Files holding several Contacts, to be set aside once split.
    Private ReadOnly Divided As New List(Of String)
    Private ReadOnly Discarded As New List(Of String)
    Private ReadOnly Writing As New Object()


    ' Emailing:
    ' ---------
    '   We want to find the Contact for a given email address.
    ' ---------

    ' An index of addresses, rebuilt only when the book has changed.
    Private AddressBook As Dictionary(Of String, Contact) = Nothing
    Private AddressBookRevision As Integer = -1
    Private AddressBookCount As Integer = -1
    Private ReadOnly Addressing As New Object()

    ' Return the Contact this address belongs to, or nothing.
    ' -------------------------------------------
    Public Function WithEmail(Address As String) As Contact
        Dim Wanted As String = Bare(Address)
        If Wanted = "" Then Return Nothing
        Dim Found As Contact = Nothing
        Emails().TryGetValue(Wanted, Found)
        Return Found
    End Function
    Private Shared Function Bare(Address As String) As String
        Dim Trimmed = (If(Address, "")).Trim().Trim("<"c, ">"c).Trim()
        If Trimmed.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase) Then
            Trimmed = Trimmed.Substring(7).Trim()
        End If
        Return Trimmed
    End Function

    ' Each address and nothing more, to the Contact that answers to it.
    Private Function Emails() As Dictionary(Of String, Contact)
        SyncLock Addressing
            Dim Tag = Revision
            If AddressBook IsNot Nothing AndAlso AddressBookRevision = Tag AndAlso AddressBookCount = _Contacts.Count Then Return AddressBook
            '   Build a fresh index; should the list change while we read
            '   it, try again, up to four times.
            Dim Fresh As Dictionary(Of String, Contact) = Nothing
            For attempt As Integer = 1 To 4
                Try
                    Dim Across As New Dictionary(Of String, Contact)(StringComparer.OrdinalIgnoreCase)
                    For Each Card In _Contacts.ToArray()
                        For Each Email In Card.Emails.ToArray()
                            Dim Address As String = Bare(Email.Value)
                            If Address <> "" AndAlso Not Across.ContainsKey(Address) Then Across(Address) = Card
                        Next
                    Next
                    Fresh = Across
                    Exit For
                Catch ex As InvalidOperationException
                    '   _Contacts (or that Card, or Card.Emails) changed while it was read.
                Catch ex As ArgumentException
                    '   Ditto.
                End Try
            Next
            '   Four attempts were not enough: carry forward our last
            '   index, or hand an empty one, if it has none at all.
            If Fresh Is Nothing Then Return If(AddressBook, New Dictionary(Of String, Contact)(StringComparer.OrdinalIgnoreCase))
            AddressBook = Fresh
            AddressBookRevision = Tag
            AddressBookCount = _Contacts.Count
            Return Fresh
        End SyncLock
    End Function


    ' Searching
    ' ---------

    ' All our contacts in order, by sort name.
    Public Function Sorted() As List(Of Contact)
        Return _Contacts.OrderBy(Function(C) C.SortName, StringComparer.CurrentCultureIgnoreCase).ToList()
    End Function

    ' The Contacts in a Find; all, when the Find is empty.
    Public Function Search(Text As String) As List(Of Contact)
        Dim Wanted As String = If(Text, "").Trim()
        If Wanted = "" Then Return Sorted()
        Return Sorted().Where(Function(C) Matches(C, Wanted)).ToList()
    End Function

    ' Does a Contact answer a Find? We look at its name, organization,
    '   title, note, categories, emails, phones, web addresses and addresses.
    Private Shared Function Matches(Card As Contact, Wanted As String) As Boolean
        Dim Texts As New List(Of String) From {Card.DisplayName, Card.Nickname, Card.Organization, Card.Title, Card.Note, Card.CategoryList}
        Texts.AddRange(Card.Emails.Select(Function(F) F.Value))
        Texts.AddRange(Card.Phones.Select(Function(F) F.Value))
        Texts.AddRange(Card.Urls.Select(Function(F) F.Value))
        Texts.AddRange(Card.Addresses.Select(Function(A) A.OneLine))
        Return Texts.Any(Function(T) Not (T Is Nothing) AndAlso T.IndexOf(Wanted, StringComparison.CurrentCultureIgnoreCase) >= 0)
    End Function


    ' Categories
    ' ---------

    ' All of the Categories, by name, each with its count.
    '   The first, EVERYONE, is the list's every Contact.
    Public Function Categories() As List(Of KeyValuePair(Of String, Integer))
        Dim Tally As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        Dim Names As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each Card In _Contacts
            For Each Cat In Card.Categories
                If Not Tally.ContainsKey(Cat) Then
                    Tally(Cat) = 0
                    Names(Cat) = Cat
                End If
                Tally(Cat) += 1
            Next
        Next

        Dim All As New List(Of KeyValuePair(Of String, Integer)) From {New KeyValuePair(Of String, Integer)(Everyone, _Contacts.Count)}
        For Each Cat In Tally.Keys.OrderBy(Function(N) N, StringComparer.CurrentCultureIgnoreCase)
            All.Add(New KeyValuePair(Of String, Integer)(Names(Cat), Tally(Cat)))
        Next
        Return All
    End Function

    '   Categories without EVERYONE.
    Public Function CategoryNames() As List(Of String)
        Return Categories().Skip(1).Select(Function(P) P.Key).ToList()
    End Function


    ' The Contacts in a Category, sorted; all of them for EVERYONE.
    Public Function InCategory(Name As String) As List(Of Contact)
        If String.IsNullOrWhiteSpace(Name) OrElse Name.Equals(Everyone, StringComparison.OrdinalIgnoreCase) Then Return Sorted()
        Return Sorted().Where(Function(C) C.HasCategory(Name)).ToList()
    End Function

    ' Put the cards into a Category; returns how many changed.
    Public Function Categorize(Cards As IEnumerable(Of Contact), Name As String) As Integer
        Dim CategorizedContacts As Integer = 0
        For Each Card In If(Cards, Array.Empty(Of Contact)())
            If Card.AddCategory(Name) Then
                Card.Revision = DateTime.UtcNow
                Card.Unsaved = True
                CategorizedContacts += 1
            End If
        Next
        If CategorizedContacts > 0 Then Announce()
        Return CategorizedContacts
    End Function
    ' Take the cards out of a Category; returns how many changed.
    ' -------------------------------------------
    Public Function Uncategorize(Cards As IEnumerable(Of Contact), Name As String) As Integer
        Dim CategorizedContacts As Integer = 0
        For Each Card In If(Cards, Array.Empty(Of Contact)())
            If Card.RemoveCategory(Name) Then
                Card.Revision = DateTime.UtcNow
                Card.Unsaved = True
                CategorizedContacts += 1
            End If
        Next
        If CategorizedContacts > 0 Then Announce()
        Return CategorizedContacts
    End Function
    ' Rename a Category on every card that carries it, then save.
    ' -------------------------------------------
    Public Function RenameCategory(Name As String, NewName As String) As Integer
        Dim RenameTo As String = Contact.Capitalized(NewName)
        If String.IsNullOrWhiteSpace(Name) OrElse RenameTo = "" OrElse IsReserved(RenameTo) Then Return 0
        Dim Renamed As Integer = 0
        For Each Card In _Contacts.ToArray()
            If Card.HasCategory(Name) Then
                '   A card that already carries the new name just loses the old one.
                If Card.HasCategory(RenameTo) AndAlso Not RenameTo.Equals(Name.Trim(), StringComparison.CurrentCultureIgnoreCase) Then
                    Card.RemoveCategory(Name)
                Else
                    Dim index As Integer = Card.Categories.FindIndex(Function(C) C.Equals(Name.Trim(), StringComparison.OrdinalIgnoreCase))
                    Card.Categories(index) = RenameTo
                End If
                Card.Revision = DateTime.UtcNow
                Card.Unsaved = True
                Renamed += 1
            End If
        Next
        If Renamed > 0 Then
            Announce()
            Save()
        End If
        Return Renamed
    End Function
    ' Take a Category off every card, then save.
    ' -------------------------------------------
    Public Function DeleteCategory(Name As String) As Integer
        Dim Removed = Uncategorize(_Contacts.Where(Function(C) C.HasCategory(Name)).ToList(), Name)
        If Removed > 0 Then Save()
        Return Removed
    End Function


    ' ===========================================
    '   Merging in from Elsewhere
    ' ===========================================

    ' Merge a vCard file into this List: a card we already keep
    '   fills what our contact lacks, any other card is added.
    Public Function MergeFile(OtherPath As String) As MergeReport
        Return Merge(File.ReadAllText(OtherPath, Encoding.UTF8))
    End Function

    ' Merge a vCard held right here as text.
    ' -------------------------------------------
    Public Function Merge(Text As String) As MergeReport
        SyncLock Writing
            Return Merged(Text)
        End SyncLock
    End Function

    Private Function Merged(Text As String) As MergeReport
        Dim Report As New MergeReport()
        Dim Incoming As List(Of Contact)
        Try
            Incoming = VCard.Parse(Text)
        Catch ex As Exception
            Report.Skipped = 1
            Return Report
        End Try

        For Each Card As Contact In Incoming
            If Card.DisplayName = "" AndAlso Card.Emails.Count = 0 AndAlso Card.Phones.Count = 0 Then
                Report.Skipped += 1
                Continue For
            End If
            Dim Mine As Contact = Match(Card)
            If Mine Is Nothing Then
                Add(Card)
                Report.Added += 1
            ElseIf Folded(Mine, Card) Then
                Mine.Revision = DateTime.UtcNow
                Mine.Unsaved = True
                Report.Updated += 1
            Else
                Report.Unchanged += 1
            End If
        Next

        If Report.Added + Report.Updated > 0 Then Announce()
        Return Report
    End Function

    ' The Contact an incoming card matches: first by its uid,
    '   then by its name -- a DisplayName only matches one Contact.
    ' -------------------------------------------
    Public Function Match(Incoming As Contact) As Contact
        If Incoming Is Nothing Then Return Nothing

        If Incoming.Uid <> "" Then
            Dim Mine As Contact = Find(Incoming.Uid)
            If Mine IsNot Nothing Then Return Mine
        End If

        Dim Name As String = Incoming.DisplayName
        If Name = "" Then
            '   No name at all: match a Contact sharing its details.
            Return _Contacts.FirstOrDefault(Function(C) C.SharesContactWith(Incoming))
        End If

        Dim NameMates As List(Of Contact) = _Contacts.Where(Function(C) C.DisplayName.Equals(Name, StringComparison.CurrentCultureIgnoreCase)).ToList()
        If NameMates.Count = 0 Then Return Nothing
        '   Of the namesakes, the one sharing its details; else the only
        '   one, when the incoming card has no details to compare.
        Dim YouAreHere As Contact = NameMates.FirstOrDefault(Function(C) C.SharesContactWith(Incoming))
        If YouAreHere IsNot Nothing Then Return YouAreHere
        If NameMates.Count = 1 AndAlso Incoming.Emails.Count = 0 AndAlso Incoming.Phones.Count = 0 Then Return NameMates.Single()

        Return Nothing
    End Function


    '------------------------------------------------- Contacts merging --
    ' Folding incoming onto our Contact: we fill only what our
    ' Contact lacks, and never overwrite where they differ.
    ' -------------------------------------------------------------------
    Private Function Folded(Mine As Contact, Incoming As Contact) As Boolean
        Dim Changed As Boolean = False

        Changed = Filled(Mine.FormattedName, Incoming.FormattedName, Sub(V) Mine.FormattedName = V) Or Changed
        Changed = Filled(Mine.Family, Incoming.Family, Sub(V) Mine.Family = V) Or Changed
        Changed = Filled(Mine.Given, Incoming.Given, Sub(V) Mine.Given = V) Or Changed
        Changed = Filled(Mine.Additional, Incoming.Additional, Sub(V) Mine.Additional = V) Or Changed
        Changed = Filled(Mine.Prefix, Incoming.Prefix, Sub(V) Mine.Prefix = V) Or Changed
        Changed = Filled(Mine.Suffix, Incoming.Suffix, Sub(V) Mine.Suffix = V) Or Changed
        Changed = Filled(Mine.Nickname, Incoming.Nickname, Sub(V) Mine.Nickname = V) Or Changed
        Changed = Filled(Mine.Organization, Incoming.Organization, Sub(V) Mine.Organization = V) Or Changed
        Changed = Filled(Mine.Department, Incoming.Department, Sub(V) Mine.Department = V) Or Changed
        Changed = Filled(Mine.Title, Incoming.Title, Sub(V) Mine.Title = V) Or Changed
        Changed = Filled(Mine.Role, Incoming.Role, Sub(V) Mine.Role = V) Or Changed
        Changed = Filled(Mine.Birthday, Incoming.Birthday, Sub(V) Mine.Birthday = V) Or Changed
        Changed = Filled(Mine.Anniversary, Incoming.Anniversary, Sub(V) Mine.Anniversary = V) Or Changed
        Changed = Filled(Mine.Gender, Incoming.Gender, Sub(V) Mine.Gender = V) Or Changed
        Changed = Filled(Mine.Note, Incoming.Note, Sub(V) Mine.Note = V) Or Changed

        '   An "individual" takes on any other kind the incoming card names.
        If Mine.Kind = "individual" AndAlso Incoming.Kind <> "individual" AndAlso Incoming.Kind <> "" Then
            Mine.Kind = Incoming.Kind
            Changed = True
        End If

        ' Phones, emails, web addresses and addresses we do not have yet:
        Changed = Listed(Mine.Phones, Incoming.Phones, Function(A, B) Contact.Digits(A.Value) = Contact.Digits(B.Value) AndAlso Contact.Digits(A.Value) <> "") Or Changed
        Changed = Listed(Mine.Emails, Incoming.Emails, Function(A, B) A.Value.Equals(B.Value, StringComparison.OrdinalIgnoreCase)) Or Changed
        Changed = Listed(Mine.Urls, Incoming.Urls, Function(A, B) A.Value.Equals(B.Value, StringComparison.OrdinalIgnoreCase)) Or Changed
        Changed = Listed(Mine.Addresses, Incoming.Addresses, Function(A, B) A.OneLine.Equals(B.OneLine, StringComparison.CurrentCultureIgnoreCase)) Or Changed

        '     Borrow any new Category from the incoming card.
        For Each Cat In Incoming.Categories
            If Mine.AddCategory(Cat) Then Changed = True
        Next

        ' Extras and Links we do not have yet.
        For Each E In Incoming.Extras
            If Not Mine.Extras.Any(Function(X) X.Name.Equals(E.Name, StringComparison.OrdinalIgnoreCase) AndAlso X.Value = E.Value) Then
                Mine.Extras.Add(E) : Changed = True
            End If
        Next
        For Each L In Incoming.Links
            If Not Mine.Links.Any(Function(X) X.Value.Equals(L.Value, StringComparison.OrdinalIgnoreCase)) Then
                Mine.Links.Add(New ContactLink() With {.Kinds = New List(Of String)(L.Kinds), .Value = L.Value, .Name = L.Name}) : Changed = True
            End If
        Next

        ' A photo, only when we have none.
        If Mine.Photo = "" AndAlso Mine.PhotoBytes Is Nothing Then
            If Incoming.PhotoBytes IsNot Nothing Then
                Mine.PhotoBytes = Incoming.PhotoBytes
                Mine.PhotoType = Incoming.PhotoType
                HousePhoto(Mine)
                Changed = True
            ElseIf Incoming.Photo <> "" Then
                Mine.Photo = Incoming.Photo : Changed = True
            End If
        End If

        Return Changed
    End Function

    ' Fill through `Setter` only when `Had` is blank and `Offered` is not.
    ' -------------------------------------------
    Private Shared Function Filled(Had As String, Offered As String, Setter As Action(Of String)) As Boolean
        If String.IsNullOrWhiteSpace(Had) AndAlso Not String.IsNullOrWhiteSpace(Offered) Then
            Setter(Offered.Trim())
            Return True
        End If
        Return False
    End Function

    ' Add to `Had` each thing in `Offered` that is not blank and that
    '   no thing already in `Had` is the `Same` as.
    ' -------------------------------------------
    Private Shared Function Listed(Of FieldType As ContactField)(Had As List(Of FieldType), Offered As List(Of FieldType), Same As Func(Of FieldType, FieldType, Boolean)) As Boolean
        Dim Changed As Boolean = False
        For Each Also In Offered
            If Also.Value.Trim() <> "" AndAlso Not Had.Any(Function(H) Same(H, Also)) Then
                Had.Add(Also) : Changed = True
            End If
        Next
        Return Changed
    End Function

    ' ===========================================
    '   PICTURES ABOUT PEOPLE
    ' ===========================================

    ' Absolute path of a Contact's picture file, or "" for none
    '   or for a web picture.
    Public Function PhotoPath(Card As Contact) As String
        If Card Is Nothing OrElse Card.Photo = "" Then Return ""
        Dim Photo As String = Card.Photo
        Try
            If Photo.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse Photo.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                '   The Web: not a local picture.
                Return ""
            ElseIf Photo.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then
                Return New Uri(Photo).LocalPath
            ElseIf Path.IsPathRooted(Photo) Then
                Return Photo
            Else
                Dim baseFolder As String = If(IsBook, FullPath, Path.GetDirectoryName(FullPath))
                Return Path.GetFullPath(Path.Combine(baseFolder, Photo.Replace("/"c, Path.DirectorySeparatorChar)))
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Is a Contact's Photo a web address?
    ' -------------------------------------------
    Public Shared Function PhotoIsWeb(Card As Contact) As Boolean
        If Card Is Nothing Then Return False
        Return Card.Photo.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse Card.Photo.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
    End Function

    ' Set a picture the user chose. A picture with a web source keeps
    '   that source, marked as the user's own pick.
    ' ===========================================
    Public Sub SetPhoto(Card As Contact, Bytes As Byte(), Optional TypeWord As String = "")
        If Card Is Nothing Then Return
        Dim source As String = PhotoSource(Card)
        Dim print As String = ExtraValue(Card, FingerprintName)
        Dim checked As String = ExtraValue(Card, CheckedName)
        ForgetSource(Card)
        Place(Card, Bytes, TypeWord)
        If source = "" OrElse Bytes Is Nothing OrElse Bytes.Length = 0 Then Return
        PutExtra(Card, SourceName, source)
        PutExtra(Card, FingerprintName, print)
        PutExtra(Card, CheckedName, checked)
        '   Our user's pick, kept.
        PutExtra(Card, ChosenName, "1")
    End Sub
    ' Our user made it their own pick against its source.
    Public Shared Function PhotoChosen(Card As Contact) As Boolean
        Return Card IsNot Nothing AndAlso ExtraValue(Card, ChosenName) = "1"
    End Function

    ' Give a Contact a photo from bytes: house it, set the type,
    '   put the card to save, and tell everyone that it changed.
    ' -------------------------------------------
    Private Sub Place(Card As Contact, Bytes As Byte(), Optional TypeWord As String = "")
        If Card Is Nothing Then Return
        DropPhoto(Card)
        If Bytes Is Nothing OrElse Bytes.Length = 0 Then
            Card.Photo = "" : Card.PhotoBytes = Nothing : Card.PhotoType = ""
        Else
            Card.PhotoBytes = Bytes
            Card.PhotoType = If(TypeWord = "", VCard.Sniffed(Bytes), TypeWord)
            HousePhoto(Card)
        End If
        Card.Revision = DateTime.UtcNow
        Card.Unsaved = True
        Announce()
    End Sub

    ' The photo a Contact wears, read from a file; its extension
    '   names its type. A missing file leaves it be.
    ' -------------------------------------------
    Public Sub SetPhotoFile(Card As Contact, PicturePath As String)
        If Card Is Nothing OrElse String.IsNullOrEmpty(PicturePath) OrElse Not File.Exists(PicturePath) Then Return
        SetPhoto(Card, File.ReadAllBytes(PicturePath), VCard.TypeWord(Path.GetExtension(PicturePath).TrimStart("."c)))
    End Sub

    '   Set a web address as a Contact's photo.
    ' -------------------------------------------
    Public Sub SetPhotoUrl(Card As Contact, Address As String)
        If Card Is Nothing Then Return
        DropPhoto(Card)
        ForgetSource(Card)
        Card.Photo = If(Address, "").Trim()
        Card.PhotoBytes = Nothing
        Card.PhotoType = ""
        Card.Revision = DateTime.UtcNow
        Card.Unsaved = True
        Announce()
    End Sub

    ' ======================================================================
    '   One central place to ask the web for a picture.
    ' ----------------------------------------------------------------------
    Private Shared ReadOnly Web As HttpClient = MadeWeb()

    ' The most of a picture we take in off the web.
    ' -------------------------------------------
    Private Const LongestPicture As Long = 12L * 1024 * 1024

    ' Make the web client, with a time limit so as not to hang.
    ' -------------------------------------------
    Private Shared Function MadeWeb() As HttpClient
        Dim pictureWeb As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
        pictureWeb.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (Desktop Minder)")
        Return pictureWeb
    End Function

    ' How pictures are fetched; replaceable.
    Public Shared Property PictureFetcher As Func(Of String, CancellationToken, Task(Of Byte())) = AddressOf FetchFromWeb

    ' The cards whose photo is a web address.
    Public Shared Function WebPictures(Cards As IEnumerable(Of Contact)) As List(Of Contact)
        Return (If(Cards, Array.Empty(Of Contact)())).Where(AddressOf PhotoIsWeb).ToList()
    End Function

    ' A picture with a source is rechecked at the source only this
    '   long after its last check.
    ' -------------------------------------------
    Public Shared Property RecheckAfter As TimeSpan = TimeSpan.FromDays(30)

    Public Shared Property Clock As Func(Of DateTime) = Function() DateTime.UtcNow

    Private Const SourceName As String = "X-DM-PHOTO-SOURCE"
    Private Const CheckedName As String = "X-DM-PHOTO-CHECKED"
    Private Const FingerprintName As String = "X-DM-PHOTO-HASH"
    Private Const ChosenName As String = "X-DM-PHOTO-CHOSEN"
    Private Const PendingName As String = "X-DM-PHOTO-PENDING"

    Private Shared Function ExtraValue(Card As Contact, Name As String) As String
        Dim E As ContactExtra = Card.Extras.FirstOrDefault(Function(X) X.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
        Return If(E Is Nothing, "", E.Value.Trim())
    End Function
    Private Shared Sub PutExtra(Card As Contact, Name As String, Value As String)
        Card.Extras.RemoveAll(Function(X) X.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
        If Value <> "" Then Card.Extras.Add(New ContactExtra With {.Name = Name, .Value = Value})
    End Sub

    ' Our picture's own source and check date.
    ' -------------------------------------------
    Public Shared Function PhotoSource(Card As Contact) As String
        If Card Is Nothing Then Return ""
        '   A web picture's address is itself its source.
        If PhotoIsWeb(Card) Then Return Card.Photo.Trim()
        Return ExtraValue(Card, SourceName)
    End Function
    Public Shared Function PhotoChecked(Card As Contact) As DateTime
        Dim checkedAt As DateTime
        If Card IsNot Nothing AndAlso DateTime.TryParse(ExtraValue(Card, CheckedName), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, checkedAt) Then
            Return checkedAt.ToUniversalTime()
        End If
        Return DateTime.MinValue
    End Function
    Private Shared Sub ForgetSource(Card As Contact)
        PutExtra(Card, SourceName, "")
        PutExtra(Card, CheckedName, "")
        PutExtra(Card, FingerprintName, "")
        PutExtra(Card, ChosenName, "")
        PutExtra(Card, PendingName, "")
    End Sub

    ' Is a picture's source due for a check?
    Public Shared Function PictureDue(Card As Contact, Optional Force As Boolean = False) As Boolean
        If Card Is Nothing Then Return False
        '   A web card is always due.
        If PhotoIsWeb(Card) Then Return True
        '   A card without a source is never due.
        If ExtraValue(Card, SourceName) = "" Then Return False
        If Force Then Return True
        '   An unsettled find is due again.
        If ExtraValue(Card, PendingName) = "1" Then Return True
        '   Our picture is missing.
        If (If(Card.PhotoBytes Is Nothing, False, Card.PhotoBytes.Length > 0)) = False Then Return True
        Return Clock.Invoke().Subtract(PhotoChecked(Card)) >= RecheckAfter
    End Function

    ' Which of the cards are due now.
    ' -------------------------------------------
    Public Shared Function PicturesDue(Cards As IEnumerable(Of Contact), Optional Force As Boolean = False) As List(Of Contact)
        Return (If(Cards, Array.Empty(Of Contact)())).Where(Function(C) PictureDue(C, Force)).ToList()
    End Function

    Private Shared Function Fingerprint(Bytes As Byte()) As String
        Return ToHexString(SHA1.Create().ComputeHash(Bytes))
    End Function

    Private Shared Function Today() As String
        Return Clock.Invoke().ToString("o", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' What a fetched picture means for a card: a user's own pick that
    '   differs from its source is disputed; the same picture is current;
    '   anything else is brought in.
    Private Function Taken(Card As Contact, Address As String, Got As Byte()) As Looked
        Dim print As String = Fingerprint(Got)
        Dim held As Byte() = PhotoBytesOf(Card)
        Dim hasPhoto As Boolean = held IsNot Nothing AndAlso held.Length > 0
        Dim known As String = ExtraValue(Card, FingerprintName)
        If hasPhoto AndAlso PhotoChosen(Card) Then
            If known <> "" AndAlso known <> print Then Return Looked.Disputed
            PutExtra(Card, FingerprintName, print)
            PutExtra(Card, CheckedName, Today())
            PutExtra(Card, PendingName, "")
            Card.Unsaved = True
            Return Looked.Current
        ElseIf hasPhoto AndAlso print = known Then
            PutExtra(Card, CheckedName, Today())
            Card.Unsaved = True
            Return Looked.Current
        Else
            SetPhotoFromWeb(Card, Got, Address)
            Return Looked.Brought
        End If
    End Function

    ' Wear a picture fetched from the web, remembering its source.
    Public Sub SetPhotoFromWeb(Card As Contact, Bytes As Byte(), Address As String)
        If Card Is Nothing OrElse Bytes Is Nothing OrElse Bytes.Length = 0 Then Return
        Place(Card, Bytes)
        PutExtra(Card, SourceName, Address)
        PutExtra(Card, FingerprintName, Fingerprint(Bytes))
        PutExtra(Card, CheckedName, Today())
        PutExtra(Card, ChosenName, "")
        PutExtra(Card, PendingName, "")
    End Sub

    ' Our user takes the picture found on the web.
    Public Sub UseWebPicture(Found As PictureDispute)
        If Found Is Nothing Then Return
        SetPhotoFromWeb(Found.Card, Found.Bytes, Found.Address)
    End Sub

    '   Our user keeps their own pick over the one found on the web.
    Public Sub KeepChosenPicture(Found As PictureDispute)
        If Found Is Nothing OrElse Found.Card Is Nothing Then Return
        PutExtra(Found.Card, FingerprintName, Found.Print)
        PutExtra(Found.Card, CheckedName, Today())
        PutExtra(Found.Card, PendingName, "")
        Found.Card.Revision = DateTime.UtcNow
        Found.Card.Unsaved = True
        Announce()
    End Sub

    ' ======================================================================
    ' Our card's Photo bytes from wherever they sit.
    ' ----------------------------------------------------------------------
    Public Function PhotoBytesOf(Card As Contact) As Byte()
        If Card Is Nothing Then Return Nothing
        If Card.PhotoBytes IsNot Nothing Then Return Card.PhotoBytes
        Dim photoFile = PhotoPath(Card)
        Try
            If photoFile <> "" AndAlso File.Exists(photoFile) Then Return File.ReadAllBytes(photoFile)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ' House a card's photo bytes. A book's cards carry their own
    '   (shrunken) bytes; a loose vCard's photos go to its Images folder.
    Private Function HousePhoto(Card As Contact) As Boolean
        If Card.PhotoBytes Is Nothing OrElse Card.PhotoBytes.Length = 0 Then Return False
        If FullPath = "" Then Return False
        If IsBook Then
            Dim Small = Shrunk(Card.PhotoBytes)
            If Small IsNot Card.PhotoBytes Then
                Card.PhotoBytes = Small
                Card.PhotoType = VCard.Sniffed(Small)
            End If
            Card.Photo = "" : Return False
        End If
        Try
            Dim kind = If(Card.PhotoType = "", VCard.Sniffed(Card.PhotoBytes), Card.PhotoType)
            If kind = "" Then kind = "jpeg"
            Dim ext = If(kind = "jpeg", "jpg", kind)
            Dim folder As String = ImagesFolder
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            If Card.Uid = "" Then Card.Uid = Contact.NewUid()
            Dim photoName = SafeName(Card.Uid) & "." & ext
            File.WriteAllBytes(Path.Combine(folder, photoName), Card.PhotoBytes)
            Card.Photo = ImagesFolderName & "/" & photoName
            Card.PhotoBytes = Nothing : Card.PhotoType = ""
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '=== Dropping a housed photo file ===
    Private Sub DropPhoto(Card As Contact)
        Try
            If IsBook Then Return
            '   Only drop a photo we know.
            If Card.Photo = "" OrElse PhotoIsWeb(Card) Then Exit Sub
            '   Only drop a photo which came from images.
            If Not Card.Photo.StartsWith(ImagesFolderName & "/", StringComparison.OrdinalIgnoreCase) Then Return
            Dim photoFile As String = PhotoPath(Card)
            If photoFile = "" Then Return
            Dim imagesRoot As String = Path.GetFullPath(ImagesFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            If Not Path.GetFullPath(photoFile).StartsWith(imagesRoot, StringComparison.OrdinalIgnoreCase) Then Return
            If File.Exists(photoFile) Then File.Delete(photoFile)
        Catch ex As Exception
        End Try
    End Sub
    ' A file name made from a vCard UID.
    ' -------------------------------------------
    Private Shared Function SafeName(Uid As String) As String
        Dim bareUid = Uid
        If bareUid.StartsWith("urn:uuid:", StringComparison.OrdinalIgnoreCase) Then bareUid = bareUid.Substring(9)
        Dim text As New StringBuilder()
        For Each letter As Char In bareUid
            If Char.IsLetterOrDigit(letter) OrElse letter = "-"c OrElse letter = "_"c Then
                text.Append(letter)
            Else
                text.Append("-"c)
            End If
        Next
        Dim name As String = text.ToString().Trim("-"c)
        Return If(name <> "", name, Guid.NewGuid().ToString("D"))
    End Function

    ' Write the cards to one vCard file, embedding their local photos
    '   if asked; returns how many were written.
    Public Function Export(Cards As IEnumerable(Of Contact), ToPath As String, Optional Embed As Boolean = True) As Integer
        Dim Chosen As List(Of Contact) = If(Cards, Array.Empty(Of Contact)()).ToList()
        Dim Embedded As Func(Of Contact, Byte()) = Nothing
        If Embed Then
            Embedded = Function(C)
                           If Not PhotoIsWeb(C) Then Return PhotoBytesOf(C)
                           Return Nothing
                       End Function
        End If
        File.WriteAllText(ToPath, VCard.Written(Chosen, Embedded), New UTF8Encoding(False))
        Return Chosen.Count
    End Function


    ' ===========================================
    '   THE BOOK: a folder of single-card vCards
    ' ===========================================

    ' Deleted card files go to the Recycle Bin, unless this is off.
    Public Shared Property RecycleDeleted As Boolean = True

    Public Const PimName As String = "PIM"

    ' The default book's folder, beside the Desktop.
    Public Shared Function HousePath() As String
        Try
            Return Path.Combine(Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)).FullName, PimName, HouseName)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Folders known to be (or not be) books, and when we looked.
    Private Shared ReadOnly KnownBooks As New Dictionary(Of String, KeyValuePair(Of Boolean, DateTime))(StringComparer.OrdinalIgnoreCase)

    ' Is this folder a book, i.e. does it hold the marker?
    Public Shared Function IsBookFolder(Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        Dim Trimmed As String = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        SyncLock KnownBooks
            Dim Known As KeyValuePair(Of Boolean, DateTime) = Nothing
            If KnownBooks.TryGetValue(Trimmed, Known) AndAlso DateTime.UtcNow - Known.Value < TimeSpan.FromMinutes(1) Then Return Known.Key
        End SyncLock
        Dim Marked As Boolean = False
        Try
            Marked = File.Exists(Path.Combine(Trimmed, MarkerName))
        Catch ex As Exception
        End Try
        SyncLock KnownBooks
            If KnownBooks.Count > 4096 Then KnownBooks.Clear()
            KnownBooks(Trimmed) = New KeyValuePair(Of Boolean, DateTime)(Marked, DateTime.UtcNow)
        End SyncLock
        Return Marked
    End Function

    Public Shared Sub ForgetBook(Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Return
        SyncLock KnownBooks
            KnownBooks.Remove(Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
        End SyncLock
    End Sub

    ' The book folder a vCard file sits in, or "".
    Public Shared Function BookHolding(CardFile As String) As String
        Try
            If Not IsVCard(CardFile) Then Return ""
            Dim Folder As String = Path.GetDirectoryName(CardFile)
            If String.IsNullOrEmpty(Folder) Then Return ""
            If IsBookFolder(Folder) Then Return Folder
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ' Make sure the folder exists and carries the hidden marker.
    Public Shared Function ReadyBook(Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""
            If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
            Dim Marker As String = Path.Combine(Folder, MarkerName)
            If Not File.Exists(Marker) Then
                File.WriteAllText(Marker, "[Contacts]" & vbCrLf, New UTF8Encoding(False))
                File.SetAttributes(Marker, File.GetAttributes(Marker) Or FileAttributes.Hidden)
                ForgetBook(Folder)
            End If
            Return Folder
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function CardFiles(Folder As String) As List(Of String)
        Try
            Return Directory.EnumerateFiles(Folder, "*.vcf").Where(AddressOf IsVCard).OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase).ToList()
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

    Public Shared Function EveryCardFile(Book As String) As List(Of String)
        Try
            If String.IsNullOrWhiteSpace(Book) OrElse Not Directory.Exists(Book) Then Return New List(Of String)
            Return CardFiles(Book)
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

    Private Shared Function SamePath(One As String, Other As String) As Boolean
        Try
            Return String.Equals(Path.GetFullPath(One), Path.GetFullPath(Other), StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' A name fit for a file, at most Longest letters, else Otherwise.
    Private Shared Function FileSafe(Name As String, Longest As Integer, Otherwise As String) As String
        Dim Safe As String = If(Name, "")
        For Each Bad As Char In Path.GetInvalidFileNameChars()
            Safe = Safe.Replace(Bad, "-"c)
        Next
        Safe = Safe.Trim().TrimEnd("."c).Trim()
        If Safe.Length > Longest Then Safe = Safe.Substring(0, Longest).TrimEnd().TrimEnd("."c)
        Return If(Safe <> "", Safe, Otherwise)
    End Function

    Private Sub LoadBook()
        Dim Found As New List(Of Contact)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If Directory.Exists(FullPath) Then
            For Each OneFile In CardFiles(FullPath)
                ReadCardFile(OneFile, Found, Seen)
            Next
        End If
        _Contacts = Found
        Threading.Interlocked.Increment(_Revision)
        If _Contacts.Any(Function(C) C.Unsaved) OrElse Divided.Count > 0 Then Save()
    End Sub

    ' Read one card file into Found. A file of several Contacts is
    '   noted to be split; a duplicate uid gets a new one.
    Private Sub ReadCardFile(OneFile As String, Found As List(Of Contact), Seen As HashSet(Of String))
        Dim Cards As List(Of Contact)
        Dim LastWrite As DateTime
        Try
            Cards = VCard.ReadFile(OneFile)
            LastWrite = File.GetLastWriteTimeUtc(OneFile)
        Catch ex As Exception
            Return
        End Try
        If Cards.Count = 0 Then Return
        If Cards.Count > 1 AndAlso Not Divided.Contains(OneFile) Then Divided.Add(OneFile)
        For Each Card In Cards
            Card.Unsaved = False
            If Cards.Count = 1 Then
                Card.FilePath = OneFile
                Card.Stamp = LastWrite
            Else
                Card.FilePath = ""
                Card.Unsaved = True
            End If
            If Card.Uid = "" Then
                Card.Uid = Contact.NewUid()
                Seen.Add(Card.Uid)
                Card.Unsaved = True
            ElseIf Not Seen.Add(Card.Uid) Then
                Dim Twin As Contact = Found.FirstOrDefault(Function(C) C.Uid.Equals(Card.Uid, StringComparison.OrdinalIgnoreCase))
                Dim Renewed As Contact = If(Twin IsNot Nothing AndAlso NamedForItself(Twin) AndAlso Not NamedForItself(Card), Card, If(Twin IsNot Nothing AndAlso NamedForItself(Card) AndAlso Not NamedForItself(Twin), Twin, Card))
                Renewed.Uid = Contact.NewUid()
                Renewed.Links.Clear()
                Renewed.Unsaved = True
                Seen.Add(Renewed.Uid)
            End If
            If Tidied(Card) OrElse Card.Respelled Then Card.Unsaved = True
            Card.Respelled = False
            Found.Add(Card)
        Next
    End Sub

    Private Sub SaveBook()
        SyncLock Writing
            If Not Directory.Exists(FullPath) Then Directory.CreateDirectory(FullPath)
            ReadyBook(FullPath)
            Dim Gone As List(Of String)
            SyncLock Discarded
                Gone = Discarded.ToList()
                Discarded.Clear()
            End SyncLock
            For Each OneFile In Gone
                Recycle(OneFile)
            Next
            For Each Card In _Contacts.ToArray()
                If Card.Unsaved Then WriteCard(Card)
            Next
            '   Files now split into cards of their own are set aside.
            For Each OneFile In Divided.ToArray()
                Try
                    If File.Exists(OneFile) Then File.Move(OneFile, FreeName(OneFile & ".split"))
                Catch ex As Exception
                End Try
                Divided.Remove(OneFile)
            Next
        End SyncLock
    End Sub

    ' Is the card's file named after the card itself ("Name" or "Name (n)")?
    Private Shared Function NamedForItself(Card As Contact) As Boolean
        If Card.FilePath = "" Then Return False
        Dim Stem As String = Path.GetFileNameWithoutExtension(Card.FilePath)
        Dim Wanted As String = FileSafe(Card.DisplayName, 80, "Contact")
        If Stem.Equals(Wanted, StringComparison.CurrentCultureIgnoreCase) Then Return True
        If Stem.Length < Wanted.Length + 3 OrElse Not Stem.EndsWith(")"c) Then Return False
        If Not Stem.StartsWith(Wanted & " (", StringComparison.CurrentCultureIgnoreCase) Then Return False
        Dim Number As String = Stem.Substring(Wanted.Length + 2, Stem.Length - Wanted.Length - 3)
        Return Number.Length > 0 AndAlso Number.All(Function(Digit) Digit >= "0"c AndAlso Digit <= "9"c)
    End Function

    ' Write one card to its own file, named after the card.
    Private Sub WriteCard(Card As Contact)
        Dim Book As String = FullPath
        Dim OldFile As String = Card.FilePath
        Dim Wanted As String = Path.Combine(Book, FileSafe(Card.DisplayName, 80, "Contact") & ".vcf")
        Dim NewFile As String = If(OldFile <> "" AndAlso SamePath(OldFile, Wanted), OldFile, FreeName(Wanted))
        '   Links carry the current name of the Contact they point to.
        For Each One In Card.Links
            Dim Other As Contact = Find(One.Value)
            If Other IsNot Nothing Then One.Name = Other.DisplayName
        Next
        Dim Temporary As String = NewFile & ".writing"
        File.WriteAllText(Temporary, VCard.WrittenOne(Card, Nothing), New UTF8Encoding(False))
        If File.Exists(NewFile) Then
            File.Replace(Temporary, NewFile, Nothing)
        Else
            File.Move(Temporary, NewFile)
        End If
        If OldFile <> "" AndAlso Not SamePath(OldFile, NewFile) AndAlso File.Exists(NewFile) Then
            Try
                If File.Exists(OldFile) Then File.Delete(OldFile)
            Catch ex As Exception
            End Try
        End If
        Card.FilePath = NewFile
        Card.Stamp = File.GetLastWriteTimeUtc(NewFile)
        Card.Unsaved = False
    End Sub

    ' A file name not yet taken: "Name (2).vcf" and onwards.
    Private Shared Function FreeName(Wanted As String) As String
        If Not File.Exists(Wanted) Then Return Wanted
        Dim Stem As String = Path.Combine(Path.GetDirectoryName(Wanted), Path.GetFileNameWithoutExtension(Wanted))
        Dim Ending As String = Path.GetExtension(Wanted)
        For Number As Integer = 2 To 9999
            Dim Candidate As String = Stem & " (" & Number & ")" & Ending
            If Not File.Exists(Candidate) Then Return Candidate
        Next
        Return Stem & " (" & Guid.NewGuid().ToString("N") & ")" & Ending
    End Function

    Private Shared Sub Recycle(OneFile As String)
        Try
            If Not File.Exists(OneFile) Then Return
            If RecycleDeleted Then
                ToRecycleBin(OneFile)
            Else
                File.Delete(OneFile)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' Bring the list in line with the book's files as they now are:
    '   changed files re-read, new ones added, vanished ones dropped.
    Public Function Rescan() As Integer
        If Not IsBook Then Return 0
        Dim Changes As Integer = 0
        SyncLock Writing
            Dim OnDisk As List(Of String) = If(Directory.Exists(FullPath), CardFiles(FullPath), New List(Of String))
            Dim ByFile As New Dictionary(Of String, Contact)(StringComparer.OrdinalIgnoreCase)
            For Each Card In _Contacts
                If Card.FilePath <> "" Then ByFile(Card.FilePath) = Card
            Next
            Dim Present As New HashSet(Of String)(OnDisk, StringComparer.OrdinalIgnoreCase)
            Dim Vanished As List(Of Contact) = _Contacts.Where(Function(C) C.FilePath <> "" AndAlso Not C.Unsaved AndAlso Not Present.Contains(C.FilePath)).ToList()
            Dim Uids As New HashSet(Of String)(_Contacts.Select(Function(C) C.Uid), StringComparer.OrdinalIgnoreCase)
            ' A card joins the book under a new uid when its own is taken.
            Dim Adopt As Action(Of Contact) = Sub(Card)
                                                  If Uids.Contains(Card.Uid) Then
                                                      Card.Uid = Contact.NewUid()
                                                      Card.Links.Clear()
                                                      Card.Unsaved = True
                                                  End If
                                                  Uids.Add(Card.Uid)
                                                  _Contacts.Add(Card)
                                              End Sub
            For Each OneFile In OnDisk
                Dim Known As Contact = Nothing
                If ByFile.TryGetValue(OneFile, Known) Then
                    Dim LastWrite As DateTime = File.GetLastWriteTimeUtc(OneFile)
                    If Not Known.Unsaved AndAlso DateTime.Compare(LastWrite, Known.Stamp) <> 0 Then
                        Dim Reread As New List(Of Contact)
                        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        ReadCardFile(OneFile, Reread, Seen)
                        If Reread.Count = 1 Then
                            Dim Index As Integer = _Contacts.IndexOf(Known)
                            If Index >= 0 Then
                                If Reread(0).Uid <> Known.Uid AndAlso Uids.Contains(Reread(0).Uid) Then Reread(0).Uid = Known.Uid
                                _Contacts(Index) = Reread(0)
                                Changes += 1
                            End If
                        ElseIf Reread.Count > 1 Then
                            Dim Index As Integer = _Contacts.IndexOf(Known)
                            If Index >= 0 Then
                                _Contacts.RemoveAt(Index)
                                Uids.Remove(Known.Uid)
                                For Each Card In Reread
                                    Adopt(Card)
                                    Changes += 1
                                Next
                            End If
                        End If
                    End If
                Else
                    Dim Arrived As New List(Of Contact)
                    Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    ReadCardFile(OneFile, Arrived, Seen)
                    For Each Card In Arrived
                        Dim Moved As Contact = Vanished.FirstOrDefault(Function(M) M.Uid.Equals(Card.Uid, StringComparison.OrdinalIgnoreCase))
                        If Moved IsNot Nothing Then
                            _Contacts(_Contacts.IndexOf(Moved)) = Card
                            Vanished.Remove(Moved)
                        Else
                            Adopt(Card)
                        End If
                        Changes += 1
                    Next
                End If
            Next
            For Each Card In Vanished
                _Contacts.Remove(Card)
                Changes += 1
            Next
        End SyncLock
        If Changes > 0 Then Announce()
        Return Changes
    End Function

    Public Const AllCaption As String = "All"

    Private Shared Function IsReserved(Name As String) As Boolean
        Dim Trimmed As String = If(Name, "").Trim()
        Return Trimmed.Equals(Everyone, StringComparison.OrdinalIgnoreCase) OrElse Trimmed.Equals(AllCaption, StringComparison.CurrentCultureIgnoreCase)
    End Function


    ' ===========================================
    '   Links between Contacts
    ' ===========================================
    Public Shared ReadOnly Property Relations As String() = New String() {"parent", "child", "spouse", "sibling", "friend", "co-worker", "neighbor", "kin", "contact"}

    ' The relation seen from the other side.
    Public Shared Function InverseOf(Relation As String) As String
        Select Case If(Relation, "").Trim().ToLowerInvariant()
            Case "parent" : Return "child"
            Case "child" : Return "parent"
            Case "spouse" : Return "spouse"
            Case "sibling" : Return "sibling"
            Case "friend" : Return "friend"
            Case "co-worker" : Return "co-worker"
            Case "colleague" : Return "colleague"
            Case "neighbor" : Return "neighbor"
            Case "kin" : Return "kin"
            Case "acquaintance" : Return "acquaintance"
            Case "co-resident" : Return "co-resident"
            Case Else : Return "contact"
        End Select
    End Function

    ' Link two Contacts both ways: Other is RelationOfOther to Card.
    Public Function Link(Card As Contact, Other As Contact, RelationOfOther As String) As Boolean
        If Card Is Nothing OrElse Other Is Nothing OrElse Card Is Other Then Return False
        If Card.Uid = "" OrElse Other.Uid = "" Then Return False
        Dim Word As String = If(String.IsNullOrWhiteSpace(RelationOfOther), "contact", RelationOfOther.Trim().ToLowerInvariant())
        Dim Linked As Boolean = SetLink(Card, Other, Word)
        Linked = SetLink(Other, Card, InverseOf(Word)) Or Linked
        If Linked Then Announce()
        Return Linked
    End Function

    Private Shared Function SetLink(Card As Contact, Other As Contact, Word As String) As Boolean
        Dim Existing As ContactLink = Card.Links.FirstOrDefault(Function(L) L.Value.Equals(Other.Uid, StringComparison.OrdinalIgnoreCase))
        If Existing Is Nothing Then
            Card.Links.Add(New ContactLink(Other.Uid, New String() {Word}) With {.Name = Other.DisplayName})
        Else
            If Existing.Kinds.Count = 1 AndAlso Existing.Kinds(0) = Word Then Return False
            Existing.Kinds = New List(Of String) From {Word}
            Existing.Name = Other.DisplayName
        End If
        Card.Revision = DateTime.UtcNow
        Card.Unsaved = True
        Return True
    End Function

    ' Remove the links between two Contacts, both ways.
    Public Function Unlink(Card As Contact, Other As Contact) As Integer
        If Card Is Nothing OrElse Other Is Nothing Then Return 0
        Dim Removed As Integer = 0
        For Each Pair As Contact() In New Contact()() {New Contact() {Card, Other}, New Contact() {Other, Card}}
            Dim Dropped As Integer = Pair(0).Links.RemoveAll(Function(L) L.Value.Equals(Pair(1).Uid, StringComparison.OrdinalIgnoreCase))
            If Dropped > 0 Then
                Pair(0).Revision = DateTime.UtcNow
                Pair(0).Unsaved = True
                Removed += Dropped
            End If
        Next
        If Removed > 0 Then Announce()
        Return Removed
    End Function

    Public Function Target(One As ContactLink) As Contact
        If One Is Nothing Then Return Nothing
        Return Find(One.Value)
    End Function

    ' Links whose target does not link back.
    Public Function OneWayLinks() As List(Of OneWayLink)
        Dim Found As New List(Of OneWayLink)
        For Each Card In _Contacts.ToArray()
            For Each One In Card.Links.ToArray()
                Dim Other As Contact = Target(One)
                If Other IsNot Nothing AndAlso Not Other.Links.Any(Function(L) L.Value.Equals(Card.Uid, StringComparison.OrdinalIgnoreCase)) Then
                    Found.Add(New OneWayLink With {.Card = Card, .Other = Other, .Relation = InverseOf(If(One.Kinds.Count > 0, One.Kinds(0), ""))})
                End If
            Next
        Next
        Return Found
    End Function

    ' Give every one-way link its way back.
    Public Function RepairLinks() As Integer
        Dim Repaired As Integer = 0
        For Each One In OneWayLinks()
            If SetLink(One.Other, One.Card, One.Relation) Then Repaired += 1
        Next
        If Repaired > 0 Then Announce()
        Return Repaired
    End Function

    ' Convert a picture's bytes into a smaller copy. The result
    '   comes back no larger than we sent it, unless it had to shrink.
    ' -------------------------------------------
    Private Shared Function Shrunk(Bytes As Byte()) As Byte()
        Try
            If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return Bytes

            Using stream As New MemoryStream(Bytes)
                Using loaded As Image = Image.FromStream(stream)
                    Dim longest As Integer = Math.Max(loaded.Width, loaded.Height)
                    Dim tooBig As Boolean = longest > PictureSide
                    '   Leave the already-small picture.
                    If Not tooBig AndAlso Bytes.Length <= 250000 Then Return Bytes

                    Dim ratio As Double = Math.Min(1.0, PictureSide / longest)
                    Dim wide As Integer = Math.Max(1, CInt(loaded.Width * ratio))
                    Dim tall As Integer = Math.Max(1, CInt(loaded.Height * ratio))
                    Using small As New Bitmap(wide, tall)
                        Using canvas As Graphics = Graphics.FromImage(small)
                            canvas.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            canvas.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                            canvas.DrawImage(loaded, 0, 0, wide, tall)
                        End Using

                        Dim kind As String = VCard.Sniffed(Bytes)
                        Dim format As System.Drawing.Imaging.ImageFormat = If(kind = "png" OrElse kind = "gif", System.Drawing.Imaging.ImageFormat.Png, System.Drawing.Imaging.ImageFormat.Jpeg)
                        Using result As New MemoryStream()
                            small.Save(result, format)
                            Dim smaller As Byte() = result.ToArray()
                            Return If(tooBig OrElse smaller.Length < Bytes.Length, smaller, Bytes)
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return Bytes
        End Try
    End Function
    ' The largest side of a smaller photo copy.
    Public Const PictureSide As Integer = 384

    ' Take the Contacts of an old single vCard into an empty book,
    '   then set the old file aside; -1 when that cannot be done.
    Public Function Absorb(LegacyFile As String) As Integer
        If Not IsBook OrElse String.IsNullOrWhiteSpace(LegacyFile) OrElse Not File.Exists(LegacyFile) Then Return -1
        If _Contacts.Count > 0 Then Return -1
        Dim Legacy As List(Of Contact) = VCard.ReadFile(LegacyFile)
        If Legacy.Count = 0 Then Return -1
        Dim Folder As String = Path.GetDirectoryName(LegacyFile)
        For Each Card In Legacy
            If Card.Photo <> "" AndAlso Card.PhotoBytes Is Nothing AndAlso Not PhotoIsWeb(Card) AndAlso Not Card.Photo.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Dim Picture As String = If(Path.IsPathRooted(Card.Photo), Card.Photo, Path.Combine(Folder, Card.Photo.Replace("/"c, Path.DirectorySeparatorChar)))
                    If File.Exists(Picture) Then
                        Card.PhotoBytes = File.ReadAllBytes(Picture)
                        Card.PhotoType = VCard.Sniffed(Card.PhotoBytes)
                        Card.Photo = ""
                    End If
                Catch ex As Exception
                End Try
            End If
            Tidied(Card)
            Add(Card)
        Next
        Save()
        If _Contacts.Any(Function(C) C.Unsaved OrElse C.FilePath = "") Then Return -1
        Try
            File.Move(LegacyFile, FreeName(LegacyFile & ".moved"))
        Catch ex As Exception
            Return -1
        End Try
        Return Legacy.Count
    End Function

    ' A link from Card to Other with no link back.
    Public Class OneWayLink
        Public Property Card As Contact
        Public Property Other As Contact
        Public Property Relation As String = ""
    End Class

    ' Check the due cards' pictures at their sources, four at a time.
    Public Async Function BringPicturesIn(Cards As IEnumerable(Of Contact), Optional Progress As Action(Of Integer, Integer) = Nothing, Optional Cancel As CancellationToken = Nothing, Optional Force As Boolean = False) As Task(Of PictureReport)
        Dim Due As List(Of Contact) = PicturesDue(Cards, Force)
        Dim FromWeb As New HashSet(Of Contact)(Due.Where(AddressOf PhotoIsWeb))
        Dim Report As New PictureReport With {.Total = Due.Count}
        Dim Done As Integer = 0
        While Done < Due.Count
            If Cancel.IsCancellationRequested Then
                Report.Canceled = True
                Exit While
            End If
            Dim Batch As List(Of Contact) = Due.Skip(Done).Take(4).ToList()
            Dim Addresses As List(Of String) = Batch.Select(Function(C) PhotoSource(C)).ToList()
            Dim Got As Byte()() = Await Task.WhenAll(Addresses.Select(Function(A) FetchPicture(A, Cancel)).ToList())
            Dim Stopped As Boolean = Cancel.IsCancellationRequested
            For i As Integer = 0 To Batch.Count - 1
                If Got(i) IsNot Nothing Then
                    Select Case Taken(Batch(i), Addresses(i), Got(i))
                        Case Looked.Brought
                            Report.Brought += 1
                        Case Looked.Disputed
                            PutExtra(Batch(i), PendingName, "1")
                            Batch(i).Unsaved = True
                            Report.Disputed.Add(New PictureDispute With {.Card = Batch(i), .Address = Addresses(i), .Bytes = Got(i), .Print = Fingerprint(Got(i)), .Since = PhotoChecked(Batch(i))})
                        Case Else
                            Report.Current += 1
                    End Select
                ElseIf Not Stopped Then
                    If FromWeb.Contains(Batch(i)) Then
                        Report.Missed.Add(Batch(i).DisplayName)
                    Else
                        PutExtra(Batch(i), CheckedName, Today())
                        Batch(i).Unsaved = True
                    End If
                End If
            Next
            If Stopped Then
                Report.Canceled = True
                Exit While
            End If
            Done += Batch.Count
            If Progress IsNot Nothing Then Progress.Invoke(Done, Due.Count)
        End While
        Return Report
    End Function

    Private Shared Async Function FetchFromWeb(Address As String, Cancel As CancellationToken) As Task(Of Byte())
        Using Request As New HttpRequestMessage(HttpMethod.Get, Address)
            Using Response As HttpResponseMessage = Await Web.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead, Cancel).ConfigureAwait(False)
                If Not Response.IsSuccessStatusCode Then Return Nothing
                If Response.Content.Headers.ContentLength.HasValue AndAlso Response.Content.Headers.ContentLength.Value > LongestPicture Then Return Nothing
                Return Await Response.Content.ReadAsByteArrayAsync().ConfigureAwait(False)
            End Using
        End Using
    End Function

    ' Fetch a picture; Nothing for no address, a failure, too large
    '   a file, or something that is not a picture.
    Public Shared Async Function FetchPicture(Address As String, Optional Cancel As CancellationToken = Nothing) As Task(Of Byte())
        Try
            If String.IsNullOrWhiteSpace(Address) Then Return Nothing
            Dim Got As Byte() = Await PictureFetcher.Invoke(Address.Trim(), Cancel)
            If Got Is Nothing OrElse Got.Length > LongestPicture OrElse VCard.Sniffed(Got) = "" Then Return Nothing
            Return Got
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Enum Looked As Integer
        Brought = 0
        Current = 1
        Missed = 2
        Disputed = 3
    End Enum

End Class
