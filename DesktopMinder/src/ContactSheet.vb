Imports FenreVel

''' <summary>
''' One contact's card: name, nickname, organization, title, phones, emails, web,
''' address, birthday, note, its categories, links and picture, as a sheet to
''' read and edit. Present puts one or more contacts in; Shown gives them back
''' and IsChanged tells whether anything was touched. Given no contacts, the
''' sheet makes a new one, which Made holds while IsNew is true. Apply copies
''' the sheet onto the contacts, and into the book when one is given. Several
''' contacts show a value where they agree and no value where they vary; a field
''' counts as changed only once it is touched, so the rest are left as they are.
''' </summary>
Public Partial Class ContactSheet
    Inherits UserControl
    'The book, or Nothing when the sheet works without one.
    Private Book As ContactList = Nothing
    'The contacts being looked at and changed, at least one once presented.
    Private Cards As New List(Of Contact)
    'The new contact being filled in, or Nothing when there is none.
    Private Fresh As Contact = Nothing
    'Each box, with the text it was filled with.
    Private ReadOnly Started As New Dictionary(Of Control, String)
    'The boxes by name, for the look from outside.
    Private ReadOnly Boxes As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    'The state each category was found in, by name.
    Private ReadOnly CategoryWas As New Dictionary(Of String, CheckState)(StringComparer.CurrentCultureIgnoreCase)
    'A picture taken but not applied yet, as bytes or as a web address, both empty for none, with whether it changed.
    Private PhotoBytes As Byte() = Nothing
    Private PhotoUrl As String = ""
    ''' <summary>
    ''' The two are never both set; PhotoChanged with both empty means the picture is taken off on
    ''' Apply.
    ''' </summary>
    Private PhotoChanged As Boolean = False
    'True while showing the cards' values, so the edits that makes are not reported as made.
    Private Filling As Boolean = False
    'True once a new contact has been applied.
    Private Added As Boolean = False
    'The text shown in a box when the values differ.
    Private Const Various As String = "(various)"
    ''' <summary>
    ''' One row of the links area: the contact linked to, its uid, name and relation,
    ''' with the relation the link was found with (Nothing when it was added), kept until Apply.
    ''' </summary>
    Private NotInheritable Class LinkRow
        Public Other As Contact
        Public Uid As String = ""
        Public Name As String = ""
        Public Relation As String = ""
        Public Was As String = Nothing
    End Class
    ''' <summary>The links shown, one for each link of the contact.</summary>
    Private ReadOnly Links As New List(Of LinkRow)
    ''' <summary>The links taken off again, for Apply to take off the book.</summary>
    Private ReadOnly Unlinked As New List(Of LinkRow)
    ''' <summary>
    ''' Raised when something on the sheet is edited, so the window can mark its tab as changed.
    ''' </summary>
    Public Event Edited()
    ''' <summary>
    ''' Raised when a link is opened, with the contact it points at, and the
    ''' window opens it, since the area only shows what is in the book.
    ''' </summary>
    Public Event LinkOpened(Other As Contact)

    ''' <summary>
    '''     A category a new contact gets when it is applied.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property NewCategory As String = ""
    ''' <summary>The web address of the picture shown as a web link, or empty.</summary>
    Private WebPicture As String = ""
    ''' <summary>The tips the parts of the sheet give.</summary>
    Private ReadOnly Tips As New ToolTip
    ''' <summary>
    ''' Creates the sheet, empty, taking pictures dropped onto the picture box.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Drops are let in with a picture or any file that exists; whether the file holds a
        ' picture is only found out when it is shown.
        DropSite.Attach(
            pic_Photo, New Thing_Taker("The photo",
            Function(Load As Handover) If(Load.FirstPicture() IsNot Nothing OrElse
                              Load.Files().Any(AddressOf IO.File.Exists),
                           Landing.Yes(DragDropEffects.Copy, ""),
                           Landing.No("The photo takes a picture")),
                              AddressOf Photographed),
            Nothing, Nothing, Nothing, Nothing)
        'The boxes, by name.
        Boxes("Name") = txt_Name
        Boxes("Nickname") = txt_Nickname
        Boxes("Organization") = txt_Organization
        Boxes("Title") = txt_Title
        Boxes("Phones") = txt_Phones
        Boxes("Emails") = txt_Emails
        Boxes("Web") = txt_Web
        Boxes("Address") = txt_Address
        Boxes("Birthday") = txt_Birthday
        Boxes("Note") = txt_Note
        'Any edit of a box reports the sheet edited.
        For Each Box As Control In Boxes.Values
            AddHandler Box.TextChanged, AddressOf OnEdited
        Next
        For Each Field As TextBox In {txt_Phones, txt_Emails, txt_Web, txt_Address, txt_Note}
            FindKeys.Attach(Field, True)
        Next
    End Sub

    ''' <summary>
    ''' A sheet already given the contacts to work on.
    ''' </summary>
    ''' <param name="NewBook">The book, or nothing.</param>
    ''' <param name="NewCards">The contacts to work on.</param>
    Public Sub New(NewBook As ContactList, NewCards As IEnumerable(Of Contact))
        ' Runs InitializeComponent first, since Present fills the controls.
        Me.New()
        Present(NewBook, NewCards)

    End Sub

    ''' <summary>
    ''' Takes up contacts to work on, one or more; with none, a new contact is made.
    ''' </summary>
    ''' <param name="NewBook">The book, or nothing.</param>
    ''' <param name="NewCards">The contacts.</param>
    Public Sub Present(NewBook As ContactList, NewCards As IEnumerable(Of Contact))
        Book = NewBook
        ' Nothing for the list, and Nothing items in it, are allowed.
        Cards = (If(NewCards, Array.Empty(Of Contact)())).
            Where(Function(C) C IsNot Nothing).ToList()
        Fresh = Nothing
        Added = False
        If Cards.Count = 0 Then
            'A sheet with nothing to work on is a sheet for a new contact.
            Fresh = New Contact
            Cards.Add(Fresh)
        End If
        ' The picture state is reset here since Filled does not touch it.
        PhotoBytes = Nothing
        PhotoUrl = ""
        PhotoChanged = False
        BroughtRaw = Nothing
        BroughtAddress = ""
        'Filling with the values if they agree, no values if they vary.
        Filled()
    End Sub

    ''' <summary>
    ''' The contacts the sheet is going to change, in order.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Shown As IReadOnlyList(Of Contact)
        Get
            Return Cards
        End Get
    End Property

    ''' <summary>
    ''' The new contact, or nothing when one is not being made.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Made As Contact
        Get
            Return Fresh
        End Get
    End Property

    ''' <summary>
    ''' True for a new contact, before it is applied.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsNew As Boolean
        Get
            Return Fresh IsNot Nothing AndAlso Not Added
        End Get
    End Property

    ''' <summary>
    ''' A caption for the sheet's pane: the name of the one contact, or of the first and how many more.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Caption As String
        Get
            If IsNew Then Return "New Contact"
            ' Before Present, Cards is empty. Example: three cards, the first named Ann, give "Ann
            ' and 2 more".
            If Cards.Count = 0 Then Return "Contact"
            Dim Named As String = If(Cards(0).DisplayName = "", "Contact", Cards(0).DisplayName)
            Return If(Cards.Count = 1, Named, Named & " and " & (Cards.Count - 1) & " more")
        End Get
    End Property

    ''' <summary>
    ''' Fills every box from the cards, the common value if they agree, Various if they do not.
    ''' </summary>
    Private Sub Filled()
        Filling = True
        Try
            ' The lists are filled before the texts, since clearing a combo box's items can reset
            ' its text, which would then differ from Started.
            Offered(txt_Organization, Function(C) C.Organization)
            Offered(txt_Title, Function(C) C.Title)
            Displayed(txt_Name, Function(C) C.DisplayName)
            Displayed(txt_Nickname, Function(C) C.Nickname)
            Displayed(txt_Organization, Function(C) C.Organization)
            Displayed(txt_Title, Function(C) C.Title)
            Displayed(txt_Phones, Function(C) Listed(C.Phones))
            Displayed(txt_Emails, Function(C) Listed(C.Emails))
            Displayed(txt_Web, Function(C) Listed(C.Urls))
            Displayed(txt_Address, Function(C) If(C.MainAddress Is Nothing, "", C.MainAddress.Lines))
            Displayed(txt_Birthday, Function(C) C.Birthday)
            Displayed(txt_Note, Function(C) C.Note)
            'Every category in the book and in any of the cards, marked as many cards have it.
            Dim Names As New List(Of String)
            If Book IsNot Nothing Then
                Names.AddRange(Book.CategoryNames())
            End If
            For Each Card As Contact In Cards
                For Each Category As String In Card.Categories
                    ' Each name is kept once whatever its case, with the book's spelling first.
                    If Not Names.Any(Function(N) N.Equals(Category, StringComparison.CurrentCultureIgnoreCase)) _
                        Then Names.Add(Category)
                Next
            Next
            Names.Sort(StringComparer.CurrentCultureIgnoreCase)
            lst_Categories.Items.Clear()
            CategoryWas.Clear()
            For Each Name As String In Names
                Dim Had As Integer = Cards.Where(Function(C) C.HasCategory(Name)).Count()
                ' Example: of 3 cards, 2 have "Work", so it shows Indeterminate; 0 gives
                ' Unchecked, 3 gives Checked.
                Dim State As CheckState = If(Had = 0, CheckState.Unchecked, If(Had = Cards.Count, CheckState.Checked, CheckState.Indeterminate))
                Dim Index As Integer = lst_Categories.Items.Add(Name)
                lst_Categories.SetItemCheckState(Index, State)
                CategoryWas(Name) = State
            Next
            'The links area, for a single contact in a book.
            LinksFilled()
            'The picture, shown when all the cards have the same one, from the book or as a web address.
            ShowPicture(Nothing)
            ' A picture inside the book is keyed by the contact's uid, so two cards with inside
            ' pictures always count as different, even with the same bytes. Example: cards with
            ' "a.png" and "A.PNG" give one key; a third with an inside picture makes two, and the
            ' note says they differ.
            Dim Photos As List(Of String) = Cards.Select(Function(C) If(C.Photo <> "", C.Photo, If(C.HasPhoto, "inside:" & C.Uid, ""))).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If Photos.Count = 1 AndAlso Photos(0) <> "" Then
                If ContactList.PhotoIsWeb(Cards(0)) Then
                    ShowWeb(Cards(0).Photo)
                Else
                    ShowPicture(If(Book Is Nothing, Nothing, Book.PhotoBytesOf(Cards(0))))
                End If
            ElseIf Photos.Count > 1 Then
                'Different pictures among the cards; one chosen here goes on them all.
                lbl_PhotoInfo.Text =
                "Different pictures. One chosen here goes on all " & Cards.Count & "."
            End If
        Finally
            Filling = False
        End Try

    End Sub

    ''' <summary>
    ''' Fills a box's list with the values the book and the cards have, to choose from.
    ''' </summary>
    Private Sub Offered(Box As ComboBox, Getter As Func(Of Contact, String))
        Dim Values As New List(Of String)
        ' The cards are added since a contact shown may not be in the book. Values are trimmed and
        ' kept once whatever their case, with the first spelling met.
        For Each Card As Contact In If(Book Is Nothing, Cards, Book.Contacts.Concat(Cards))
            Dim Value As String = (If(Getter(Card), "")).Trim()
            If Value <> "" AndAlso Not Values.Any(Function(V) V.Equals(Value, StringComparison.CurrentCultureIgnoreCase)) Then
                Values.Add(Value)
            End If
        Next
        Values.Sort(StringComparer.CurrentCultureIgnoreCase)
        Box.BeginUpdate()
        Box.Items.Clear()
        For Each Value As String In Values
            Box.Items.Add(Value)
        Next
        Box.EndUpdate()
    End Sub

    ''' <summary>
    ''' Fills a box with the cards' value if they all have the same, and with no value if they differ.
    ''' </summary>
    Private Sub Displayed(Box As Control, Getter As Func(Of Contact, String))
        ' Distinct compares with case, so "Acme" and "ACME" count as varying, while the
        ' organization list offers only one of them.
        Dim Values As List(Of String) = Cards.Select(Function(C) If(Getter(C), "")).Distinct().ToList()
        Dim HasPrompt As TextBox = TryCast(Box, TextBox)
        If Values.Count = 1 Then
            Box.Text = Values(0)
            ' The placeholder is reset since an earlier fill may have left Various in it; the
            ' birthday box gets its hint back.
            If HasPrompt IsNot Nothing Then FenreVel.Net48.PlaceholderText(HasPrompt) = If(Box Is txt_Birthday, "1970-02-15, or --02-15 without the year", "")
        Else
            ' A text box shows varying values as its placeholder over empty text, so Started holds
            ' "". Left empty, the box counts as untouched; any text typed goes onto every card. A
            ' combo box has no placeholder and shows Various as its text.
            If HasPrompt IsNot Nothing Then
                Box.Text = ""
                FenreVel.Net48.PlaceholderText(HasPrompt) = Various
            Else
                Box.Text = Various
            End If
        End If
        Started(Box) = Box.Text
    End Sub

    ''' <summary>
    ''' True if the box's text differs from what it was filled with.
    ''' </summary>
    Private Function Changed(Box As Control) As Boolean
        Dim Start As String = Nothing
        If Not Started.TryGetValue(Box, Start) Then Return False
        Return Box.Text <> Start
    End Function

    ''' <summary>
    ''' True when any box, category, link or the picture has been changed.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsChanged As Boolean
        Get
            If PhotoChanged OrElse LinksChanged() Then Return True
            If Boxes.Values.Any(AddressOf Changed) Then Return True
            For Count As Integer = 0 To lst_Categories.Items.Count - 1
                Dim Was As CheckState = CheckState.Unchecked
                CategoryWas.TryGetValue(lst_Categories.Items(Count).ToString(), Was)
                If lst_Categories.GetItemCheckState(Count) <> Was Then Return True
            Next
            Return False
        End Get
    End Property

    'A change of a box's text reports the sheet edited, save while filling.
    Private Sub OnEdited(sender As Object, e As EventArgs)
        If Filling Then Return
        RaiseEvent Edited()
    End Sub

    'A category's new state is set only after ItemCheck, so the edit is reported once it is in place.
    Private Sub lst_Categories_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lst_Categories.ItemCheck
        If Filling Then Return
        If IsHandleCreated Then
            ' ItemCheck fires before the list holds the new state, so Edited is posted to run
            ' after it; a handler reading IsChanged at once would still see the old state. Without
            ' a window handle there is nothing to post to, so it is raised at once.
            BeginInvoke(New Action(Sub() RaiseEvent Edited()))
        Else
            RaiseEvent Edited()
        End If
    End Sub

    ''' <summary>
    ''' The text of a box, by name; empty for a name that is not a box.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Default Public Property Field(Name As String) As String
        Get
            Dim Box As Control = Nothing
            If Not Boxes.TryGetValue(Name, Box) Then Return ""
            Return Box.Text
        End Get
        Set(value As String)
            Dim Box As Control = Nothing
            ' This raises TextChanged, and so Edited, and the box counts as changed if it differs
            ' from what it was filled with. Nothing is written as "".
            If Boxes.TryGetValue(Name, Box) Then Box.Text = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' True if the box shows that the values vary.
    ''' </summary>
    Public Function IsVarious(Name As String) As Boolean
        Dim Box As Control = Nothing
        If Not Boxes.TryGetValue(Name, Box) Then Return False
        'A text box shows varying values as its placeholder.
        Dim Holder As TextBox = TryCast(Box, TextBox)
        If Holder IsNot Nothing Then
            ' Typed text makes the box no longer various, though the placeholder still reads
            ' Various.
            Return Holder.Text = "" AndAlso FenreVel.Net48.PlaceholderText(Holder) = Various
        End If
        Return Box.Text = Various
    End Function

    ''' <summary>
    ''' The values offered in a box's list, in order.
    ''' </summary>
    Public Function Offers(Name As String) As List(Of String)
        Dim Box As Control = Nothing
        Dim Offering As ComboBox = If(Boxes.TryGetValue(Name, Box), TryCast(Box, ComboBox), Nothing)
        If Offering Is Nothing Then Return New List(Of String)
        Return Offering.Items.Cast(Of Object)().Select(Function(I) I.ToString()).ToList()
    End Function

    ''' <summary>
    ''' The state, by name, of a category in the list.
    ''' </summary>
    Public Function CategoryState(Name As String) As CheckState
        For Count As Integer = 0 To lst_Categories.Items.Count - 1
            If lst_Categories.Items(Count).ToString().Equals(Name, StringComparison.CurrentCultureIgnoreCase) Then
                Return lst_Categories.GetItemCheckState(Count)
            End If
        Next
        Return CheckState.Unchecked
    End Function

    ''' <summary>
    ''' Sets a category checked or not, added to the list if not there.
    ''' </summary>
    Public Sub SetCategory(Name As String, Checked As Boolean)
        If String.IsNullOrWhiteSpace(Name) Then Return
        Name = Name.Trim()
        For Count As Integer = 0 To lst_Categories.Items.Count - 1
            If lst_Categories.Items(Count).ToString().Equals(Name, StringComparison.CurrentCultureIgnoreCase) Then
                lst_Categories.SetItemCheckState(Count, If(Checked, CheckState.Checked, CheckState.Unchecked))
                Return
            End If
        Next
        'No category goes in a card until Apply.
        Dim Index As Integer = lst_Categories.Items.Add(Name)
        lst_Categories.SetItemCheckState(Index, If(Checked, CheckState.Checked, CheckState.Unchecked))
        ' Recorded as Unchecked, so a new category checked here counts as a change and Apply puts
        ' it on every card; one left unchecked does nothing.
        CategoryWas(Name) = CheckState.Unchecked
    End Sub

    ''' <summary>
    ''' Adds the category named in the box to the list, checked, then clears the box.
    ''' </summary>
    Private Sub cmd_AddCategory_Click(sender As Object, e As EventArgs) Handles cmd_AddCategory.Click
        SetCategory(txt_NewCategory.Text, True)
        txt_NewCategory.Text = ""
    End Sub

    ''' <summary>
    ''' The fields as the box shows them, one a line, each with its label in parentheses.
    ''' </summary>
    Private Shared Function Listed(Fields As List(Of ContactField)) As String
        ' Blank values are left out; each label follows in parentheses, in the form Parsed reads
        ' back.
        Return String.Join(vbCrLf, From F In Fields Where F.Value.Trim() <> "" Select F.Value.Trim() & If(F.Label = "", "", " (" & F.Label & ")"))
    End Function

    ''' <summary>
    ''' The fields a box holds, one a line, each with the labels written after it in parentheses;
    ''' a field the card had with the same value is kept, with its kinds unless new labels are given.
    ''' </summary>
    ''' <param name="Typed">What is written.</param>
    ''' <param name="Had">The fields the card has now.</param>
    Private Shared Function Parsed(Typed As String, Had As List(Of ContactField)) As List(Of ContactField)
        Dim Fields As New List(Of ContactField)
        ' A ";" also separates, so "555 1; 555 2" gives two fields.
        For Each Taken As String In (If(Typed, "")).Split({vbCrLf, vbLf, ";"}, StringSplitOptions.RemoveEmptyEntries)
            Dim Line As String = Taken.Trim()
            If Line = "" Then Continue For
            Dim Labels As New List(Of String)
            'A line ending with labels in parentheses, separated by commas, takes them as its kinds.
            If Line.EndsWith(")") Then
                Dim At As Integer = Line.LastIndexOf("("c)
                If At > 0 Then
                    Labels.AddRange(Line.Substring(At + 1, Line.Length - At - 2).Split(","c).Select(Function(K) K.Trim()).Where(Function(K) K <> ""))
                    Line = Line.Substring(0, At).Trim()
                End If
            End If
            'The field the card had with that value, so its kinds and preference are not lost.
            Dim Field As ContactField = Had.FirstOrDefault(Function(F) F.Value.Trim().Equals(Line, StringComparison.OrdinalIgnoreCase))
            If Field Is Nothing Then Field = New ContactField(Line, New String() {})
            If Labels.Count > 0 Then
                ' Labels written replace the field's kinds; with none written, the kinds it had
                ' stay.
                Field.Kinds = New List(Of String)
                For Each Named As String In Labels
                    Field.AddKind(Named)
                Next
            End If
            Fields.Add(Field)
        Next
        Return Fields
    End Function

    ''' <summary>
    ''' Replaces the contact's main address with what is written, read as street, further lines,
    ''' city line and country; an empty box takes the address off.
    ''' </summary>
    Private Shared Sub ReplacedAddress(Card As Contact, Typed As String)
        Dim Parts As List(Of String) = (If(Typed, "")).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(L) L.Trim()).Where(Function(L) L <> "").ToList()
        Dim Address As ContactAddress = Card.MainAddress
        If Parts.Count = 0 Then
            'Nothing written: the main address is taken off.
            If Address IsNot Nothing Then Card.Addresses.Remove(Address)
            Return
        End If
        'The address rebuilt from the lines, with the old one's kinds and preference kept.
        Dim Kept As New ContactAddress
        If Address IsNot Nothing Then
            Kept.Kinds = New List(Of String)(Address.Kinds)
            Kept.Preferred = Address.Preferred
        End If
        'At least three lines with a last one without digits: that one is the country.
        If Parts.Count >= 3 AndAlso Not Parts(Parts.Count - 1).Any(Function(C) Char.IsDigit(C)) Then
            Kept.Country = Parts(Parts.Count - 1)
            Parts.RemoveAt(Parts.Count - 1)
        End If
        'The last line left is the city, then after a comma the region and the postcode,
        'the postcode being the last word with a digit.
        If Parts.Count >= 2 Then
            Dim Rest As String = Parts(Parts.Count - 1)
            Parts.RemoveAt(Parts.Count - 1)
            Dim Comma As Integer = Rest.IndexOf(","c)
            If Comma >= 0 Then
                Kept.Locality = Rest.Substring(0, Comma).Trim()
                Dim Words As List(Of String) = Rest.Substring(Comma + 1).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
                Dim Code As String = Words.LastOrDefault(Function(W) W.Any(AddressOf Char.IsDigit))
                If Code IsNot Nothing Then
                    Kept.PostalCode = Code
                    Words.Remove(Code)
                End If
                Kept.Region = String.Join(" ", Words)
            Else
                Kept.Locality = Rest
            End If
        End If
        Kept.Street = Parts(0)
        If Parts.Count > 1 Then Kept.Extended = String.Join(", ", Parts.Skip(1))
        Kept.Value = Kept.OneLine
        'Put in place of the old one, or added.
        If Address IsNot Nothing Then
            ' Put in the old one's place, so its position in the list is kept.
            Card.Addresses(Card.Addresses.IndexOf(Address)) = Kept
        Else
            Card.Addresses.Add(Kept)
        End If
    End Sub

    ''' <summary>
    ''' Puts the links of the contact into the area, when there is a book and a single contact.
    ''' </summary>
    Private Sub LinksFilled()
        Links.Clear()
        Unlinked.Clear()
        'Without a book the area is hidden; with more than one contact it stays empty.
        Dim Available As Boolean = Book IsNot Nothing AndAlso Book.IsBook
        grp_Links.Visible = Available
        If Available AndAlso Cards.Count = 1 Then
            For Each Link As ContactLink In Cards(0).Links
                Dim Other As Contact = Book.Target(Link)
                ' The first kind is the relation; with none, it is "contact".
                Dim Named As String = If(Link.Kinds.Count > 0, Link.Kinds(0), "contact")
                Links.Add(New LinkRow With {.Other = Other, .Uid = Link.Value, .Relation = Named, .Was = Named,
                                            .Name = If(Other IsNot Nothing, Other.DisplayName,
                                                       If(Link.Name <> "", Link.Name, "(a contact that is not here)"))})
            Next
        End If
        ' This also answers CanLink.
        cmd_LinkAdd.Enabled = Available AndAlso Cards.Count = 1
        lbl_LinksInfo.Text =
            If(Available AndAlso Cards.Count > 1, "Links are made one contact at a time.",
               "Double-click one to open it.")
        RefreshLinks()
    End Sub

    ''' <summary>
    ''' Shows the links as rows, by name.
    ''' </summary>
    Private Sub RefreshLinks()
        lst_Links.BeginUpdate()
        lst_Links.Items.Clear()
        ' Sorted by name, so rows are found through their Tag, never by index into Links.
        For Each Link In Links.OrderBy(Function(R) R.Name, StringComparer.CurrentCultureIgnoreCase)
            Dim Item As New ListViewItem(Link.Name) With {.Tag = Link}
            If Link.Other Is Nothing Then Item.ForeColor = Color.Gray
            Item.SubItems.Add(Link.Relation)
            Item.SubItems.Add(If(Link.Other Is Nothing, "", Link.Other.CategoryList))
            lst_Links.Items.Add(Item)
        Next
        lst_Links.EndUpdate()
        ' The rebuilt list has no selection.
        cmd_LinkRemove.Enabled = False
    End Sub

    ''' <summary>
    ''' True when a link is added, taken off, or has its relation changed.
    ''' </summary>
    Private Function LinksChanged() As Boolean
        If Unlinked.Count > 0 Then Return True
        ' Was is Nothing for a link added on the sheet.
        Return Links.Any(Function(R) R.Was Is Nothing OrElse R.Was <> R.Relation)
    End Function

    ''' <summary>
    ''' True when the contact can have links, so when there is a book.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LinksAvailable As Boolean
        Get
            Return grp_Links.Visible
        End Get
    End Property

    ''' <summary>
    ''' True when a link can be made now, a single contact being looked at and a book there.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanLink As Boolean
        Get
            Return cmd_LinkAdd.Enabled
        End Get
    End Property

    ''' <summary>
    ''' The name and relation of each link as it shows, in order.
    ''' </summary>
    Public Function LinksShown() As List(Of String)
        Return lst_Links.Items.Cast(Of ListViewItem)().
            Select(Function(I) I.Text & ": " & I.SubItems(1).Text).ToList()
    End Function

    ''' <summary>
    ''' Adds a link to the contact with the relation given, or changes the relation of one already there.
    ''' </summary>
    Public Sub LinkTo(Other As Contact, Relation As String)
        ' A link needs a book for which IsBook holds, a single card, and a contact other than that
        ' card.
        If Book Is Nothing OrElse Not Book.IsBook OrElse Cards.Count <> 1 OrElse Other Is Nothing OrElse
            ReferenceEquals(Other, Cards(0)) Then Return
        ' Example: " Sister " is kept as "sister", and a blank relation as "contact".
        Dim Word As String = If(String.IsNullOrWhiteSpace(Relation), "contact", Relation.Trim().ToLowerInvariant())
        'A link with the contact already there just has its relation changed, one is added otherwise.
        Dim Have As LinkRow = Links.FirstOrDefault(Function(R) R.Uid.Equals(Other.Uid, StringComparison.OrdinalIgnoreCase))
        If Have Is Nothing Then
            Links.Add(New LinkRow With {.Other = Other, .Uid = Other.Uid, .Name = Other.DisplayName, .Relation = Word})
        Else
            Have.Relation = Word
            Have.Other = Other
            Have.Name = Other.DisplayName
        End If
        RefreshLinks()
        RaiseEvent Edited()
    End Sub

    ''' <summary>
    ''' Takes off the link with the contact; a link that was there before is remembered for Apply.
    ''' </summary>
    Public Sub UnlinkFrom(Other As Contact)
        If Other Is Nothing Then Return
        Dim Have As LinkRow = Links.FirstOrDefault(Function(R) R.Uid.Equals(Other.Uid, StringComparison.OrdinalIgnoreCase))
        If Have Is Nothing Then Return
        Links.Remove(Have)
        ' A link added on the sheet and taken off again never reached the book, so it is just
        ' dropped.
        If Have.Was IsNot Nothing Then Unlinked.Add(Have)
        RefreshLinks()
        RaiseEvent Edited()
    End Sub

    ''' <summary>
    ''' Shows the dialog to pick a contact to link to, and links to the one chosen.
    ''' </summary>
    Private Sub cmd_LinkAdd_Click(sender As Object, e As EventArgs) Handles cmd_LinkAdd.Click
        If Book Is Nothing OrElse Cards.Count <> 1 Then Return
        Using Dialog As New LinkDialog(Book, Cards(0))
            If Dialog.ShowDialog(Me) <> DialogResult.OK OrElse Dialog.Chosen Is Nothing Then Return
            LinkTo(Dialog.Chosen, Dialog.Relation)
        End Using
    End Sub

    ''' <summary>
    ''' Takes off the link selected in the area.
    ''' </summary>
    Private Sub cmd_LinkRemove_Click(sender As Object, e As EventArgs) Handles cmd_LinkRemove.Click
        If lst_Links.SelectedItems.Count = 0 Then Return
        Dim Taken As LinkRow = TryCast(lst_Links.SelectedItems(0).Tag, LinkRow)
        If Taken Is Nothing Then Return
        Links.Remove(Taken)
        'Only a link there before is to be taken off the book.
        If Taken.Was IsNot Nothing Then Unlinked.Add(Taken)
        RefreshLinks()
        RaiseEvent Edited()
    End Sub

    ''' <summary>
    ''' Makes the unlink button answer to the selection of a link.
    ''' </summary>
    Private Sub lst_Links_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_Links.SelectedIndexChanged
        cmd_LinkRemove.Enabled = lst_Links.SelectedItems.Count > 0
    End Sub

    ''' <summary>
    ''' Asks the window to open the contact a link goes to, as the sheet does not own it.
    ''' </summary>
    Private Sub lst_Links_DoubleClick(sender As Object, e As EventArgs) Handles lst_Links.DoubleClick
        If lst_Links.SelectedItems.Count = 0 Then Return
        Dim Opened As LinkRow = TryCast(lst_Links.SelectedItems(0).Tag, LinkRow)
        If Opened IsNot Nothing AndAlso Opened.Other IsNot Nothing Then RaiseEvent LinkOpened(Opened.Other)
    End Sub

    ''' <summary>
    ''' Makes the contact's links in the book match the sheet: the links taken off are removed,
    ''' and the ones to a contact in the book are made when new or changed.
    ''' </summary>
    ''' <param name="Touched">The contacts changed here.</param>
    Private Sub LinksApplied(Card As Contact, Touched As HashSet(Of Contact))
        If Book Is Nothing OrElse Not Book.IsBook Then Return
        ' Removals run before the links are made, so a link taken off and made again on the sheet
        ' ends up in the book.
        For Each Gone As LinkRow In Unlinked
            If Gone.Other IsNot Nothing Then
                Book.Unlink(Card, Gone.Other)
            Else
                'The other contact is not in the book, so only the link in this one is taken off.
                Card.Links.RemoveAll(Function(L) L.Value.Equals(Gone.Uid, StringComparison.OrdinalIgnoreCase))
                Touched.Add(Card)
            End If
        Next
        For Each Shown As LinkRow In Links
            'Just a name, with nobody to point at, or an unchanged link, is left as it is.
            If Shown.Other Is Nothing OrElse
               (Shown.Was IsNot Nothing AndAlso Shown.Was = Shown.Relation) Then Continue For
            Book.Link(Card, Shown.Other, Shown.Relation)
        Next

    End Sub

    ''' <summary>
    ''' Shows a web address as the picture, ready to be brought in.
    ''' </summary>
    Private Sub ShowWeb(Address As String)
        WebPicture = (If(Address, "")).Trim()
        lbl_PhotoInfo.Text = "Only a link to the web, not in the card yet."
        Tips.SetToolTip(lbl_PhotoInfo, WebPicture)
        cmd_BringIn.Enabled = WebPicture <> ""
    End Sub

    ''' <summary>
    ''' Shows the picture given, the one shown before disposed; Nothing for none.
    ''' </summary>
    Private Sub ShowPicture(Bytes As Byte())
        Dim Had As Image = pic_Photo.Image
        ' Taken out of the box before it is disposed, so the box never holds a disposed image.
        pic_Photo.Image = Nothing
        If Had IsNot Nothing Then Had.Dispose()
        WebPicture = ""
        cmd_BringIn.Enabled = False
        Tips.SetToolTip(lbl_PhotoInfo, "")
        If Bytes Is Nothing OrElse Bytes.Length = 0 Then
            lbl_PhotoInfo.Text = "Drop a picture here, or paste one."
            Return
        End If
        Try
            Using Stream As New IO.MemoryStream(Bytes)
                'An image from FromStream keeps reading its stream, so it is copied into a
                'bitmap of its own, which stays good once the stream is closed.
                Using Picture As Image = Image.FromStream(Stream)
                    'By way of the Bitmap constructor so the frames and extras are dropped from a gif or an icon.
                    pic_Photo.Image = New Bitmap(Picture)
                End Using
            End Using
            lbl_PhotoInfo.Text = pic_Photo.Image.Width & " x " & pic_Photo.Image.Height
        Catch ex As Exception
            lbl_PhotoInfo.Text = "Not a picture that can be shown."
        End Try
    End Sub

    ''' <summary>
    ''' Takes up a picture, given as bytes, shown here, made the picture of the contacts on Apply.
    ''' </summary>
    Public Sub TakePhoto(Bytes As Byte())
        ' With no bytes, the picture taken before stays.
        If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return
        ' Any picture taken here drops the web origin of one brought in earlier; BringIn sets it
        ' again afterwards.
        BroughtRaw = Nothing
        BroughtAddress = ""
        PhotoBytes = Bytes
        PhotoUrl = ""
        PhotoChanged = True
        ' Shown only after being taken, so bytes that cannot be shown are still applied; only the
        ' note tells.
        ShowPicture(Bytes)
        RaiseEvent Edited()
    End Sub

    ''' <summary>
    ''' Takes up a picture as a web address, shown here as a web link.
    ''' </summary>
    Public Sub TakePhotoUrl(Address As String)
        If String.IsNullOrWhiteSpace(Address) Then Return
        PhotoBytes = Nothing
        PhotoUrl = Address.Trim()
        PhotoChanged = True
        ShowPicture(Nothing)
        ' After ShowPicture, which clears WebPicture and disables Bring In.
        ShowWeb(PhotoUrl)
        RaiseEvent Edited()
    End Sub

    ''' <summary>
    ''' Takes the picture off the contacts on Apply.
    ''' </summary>
    Public Sub RemovePhoto()
        PhotoBytes = Nothing
        PhotoUrl = ""
        PhotoChanged = True
        ShowPicture(Nothing)
        lbl_PhotoInfo.Text = "No picture."
        RaiseEvent Edited()
    End Sub

    ''' <summary>
    ''' Opens the file dialog to pick a picture.
    ''' </summary>
    Private Sub cmd_Browse_Click(sender As Object, e As EventArgs) Handles cmd_Browse.Click
        Using Dialog As New OpenFileDialog With {.Title = "Picture", .Filter = "Pictures|*.jpg;*.jpeg;*.png;*.gif;*.bmp;*.webp|All files|*.*"}
            If Dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                TakePhoto(IO.File.ReadAllBytes(Dialog.FileName))
            Catch ex As Exception
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Takes a picture off the clipboard, a bitmap or a file copied.
    ''' </summary>
    Private Sub cmd_Paste_Click(sender As Object, e As EventArgs) Handles cmd_Paste.Click
        Try
            ' A bitmap on the clipboard comes first and is stored as png; of copied files, only
            ' the first that exists is taken.
            If Clipboard.ContainsImage() Then
                Using Picture As Image = Clipboard.GetImage()
                    TakePhoto(AsPng(Picture))
                End Using
            ElseIf Clipboard.ContainsFileDropList() Then
                For Each Copied As String In Clipboard.GetFileDropList()
                    If IO.File.Exists(Copied) Then
                        TakePhoto(IO.File.ReadAllBytes(Copied))
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the web address of a picture, taken as is.
    ''' </summary>
    Private Sub cmd_Web_Click(sender As Object, e As EventArgs) Handles cmd_Web.Click
        ' Cancel gives "", which changes nothing. The box starts with the address taken before.
        Dim Address As String = InputBox("The picture's web address:", "Picture on the Web", PhotoUrl).Trim()
        If Address <> "" Then TakePhotoUrl(Address)
    End Sub

    ''' <summary>
    ''' True when a web picture can be brought into the card here.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanBringIn As Boolean
        Get
            ' Bring In is disabled while a fetch runs, so the button's state counts as well as the
            ' address.
            Return WebPicture <> "" AndAlso cmd_BringIn.Enabled
        End Get
    End Property

    ''' <summary>
    ''' The line shown under the picture.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PictureNote As String
        Get
            Return lbl_PhotoInfo.Text
        End Get
    End Property

    Private Sub cmd_Remove_Click(sender As Object, e As EventArgs) Handles cmd_Remove.Click
        RemovePhoto()
    End Sub
    ''' <summary>
    ''' The picture a drop brings: a picture itself, or else the first file that exists.
    ''' </summary>
    Private Sub Photographed(Load As Handover)
        Try
            Dim PictureOf As Document_Image = Load.FirstPicture()
            ' A picture for which IsButterfly is false is not taken; the first existing file is
            ' used instead.
            If PictureOf IsNot Nothing AndAlso PictureOf.IsButterfly Then
                TakePhoto(PictureOf.CarriedPng())
            Else
                Dim File As String = Load.Files().FirstOrDefault(AddressOf IO.File.Exists)
                If File IsNot Nothing Then TakePhoto(IO.File.ReadAllBytes(File))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A picture as png bytes, whatever the format it came in.
    ''' </summary>
    Private Shared Function AsPng(Picture As Image) As Byte()
        Using Stream As New IO.MemoryStream()
            Picture.Save(Stream, Imaging.ImageFormat.Png)
            ' Read out before the stream is disposed.
            Return Stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Copies what was changed on the sheet onto the contacts, and into the book when there is one, and returns how many were changed.
    ''' </summary>
    Public Function Apply() As Integer
        ' A set, so a contact changed in several ways counts once and the result is a number of
        ' contacts. Example: three cards with the name and a category changed give 3.
        Dim Touched As New HashSet(Of Contact)
        For Each Card As Contact In Cards
            If Changed(txt_Name) Then
                Card.SetName(txt_Name.Text)
                Touched.Add(Card)
            End If
            If Changed(txt_Nickname) Then
                Card.Nickname = txt_Nickname.Text.Trim()
                Touched.Add(Card)
            End If
            If Changed(txt_Organization) Then
                Card.Organization = txt_Organization.Text.Trim()
                Touched.Add(Card)
            End If
            If Changed(txt_Title) Then
                Card.Title = txt_Title.Text.Trim()
                Touched.Add(Card)
            End If
            If Changed(txt_Birthday) Then
                Card.Birthday = txt_Birthday.Text.Trim()
                Touched.Add(Card)
            End If
            If Changed(txt_Note) Then
                Card.Note = txt_Note.Text.Trim()
                Touched.Add(Card)
            End If
            If Changed(txt_Phones) Then
                Card.Phones = Parsed(txt_Phones.Text, Card.Phones)
                Touched.Add(Card)
            End If
            If Changed(txt_Emails) Then
                Card.Emails = Parsed(txt_Emails.Text, Card.Emails)
                Touched.Add(Card)
            End If
            If Changed(txt_Web) Then
                Card.Urls = Parsed(txt_Web.Text, Card.Urls)
                Touched.Add(Card)
            End If
            If Changed(txt_Address) Then
                ReplacedAddress(Card, txt_Address.Text)
                Touched.Add(Card)
            End If
        Next
        'Categories whose state was changed, put on or taken off every card.
        For Count As Integer = 0 To lst_Categories.Items.Count - 1
            Dim Name As String = lst_Categories.Items(Count).ToString()
            Dim State As CheckState = lst_Categories.GetItemCheckState(Count)
            Dim Was As CheckState = CheckState.Unchecked
            CategoryWas.TryGetValue(Name, Was)
            ' Only a state that differs from the one found is acted on, and only Checked or
            ' Unchecked act; an item left Indeterminate leaves every card as it was. Example: with
            ' 3 cards and "Work" on 2, checking it adds it to the third.
            If State <> Was Then
                For Each Card As Contact In Cards
                    If State = CheckState.Checked AndAlso Card.AddCategory(Name) Then Touched.Add(Card)
                    If State = CheckState.Unchecked AndAlso Card.RemoveCategory(Name) Then Touched.Add(Card)
                Next
            End If
        Next
        'The picture, only with a book to put it into.
        If PhotoChanged AndAlso Book IsNot Nothing Then
            For Each Card As Contact In Cards
                ' This tests for the same array, not equal bytes. Any picture taken after Bring In
                ' puts a new array in PhotoBytes and clears BroughtRaw, so only the fetched
                ' picture is saved with its web address.
                If PhotoBytes IsNot Nothing AndAlso BroughtRaw IsNot Nothing AndAlso ReferenceEquals(PhotoBytes, BroughtRaw) Then
                    Book.SetPhotoFromWeb(Card, BroughtRaw, BroughtAddress)
                ElseIf PhotoBytes IsNot Nothing Then
                    Book.SetPhoto(Card, PhotoBytes, "")
                ElseIf PhotoUrl <> "" Then
                    Book.SetPhotoUrl(Card, PhotoUrl)
                Else
                    Book.SetPhoto(Card, Nothing, "")
                End If
                Touched.Add(Card)
            Next
        End If
        If IsNew Then
            'No contact without a name is made.
            If Fresh.DisplayName = "" Then Return 0
            'The new contact gets the new category, and goes into the book.
            If NewCategory <> "" Then Fresh.AddCategory(NewCategory)
            If Book IsNot Nothing Then Book.Add(Fresh)
            ' After Book.Add, so the new contact is in the book when its links are made.
            LinksApplied(Fresh, Touched)
            ' Set before Filled, so IsNew and Caption no longer treat the contact as new.
            Added = True
            If Book IsNot Nothing Then PhotoChanged = False
            'The sheet shows the contact as it now is.
            Filled()
            Return 1
        End If
        'A single contact's changed links go into the book, and the contact counts as changed.
        If Cards.Count = 1 AndAlso LinksChanged() Then
            LinksApplied(Cards(0), Touched)
            Touched.Add(Cards(0))
        End If
        If Book IsNot Nothing Then
            For Each Card As Contact In Touched
                Book.Touch(Card)
            Next
            PhotoChanged = False
        End If
        ' Last, since Filled resets Started, CategoryWas, Links and Unlinked from the cards;
        ' afterwards the boxes, categories and links count as unchanged.
        Filled()
        Return Touched.Count
    End Function

    ' BEGIN Bring In 🌐
    Private BroughtRaw As Byte() = Nothing
    Private BroughtAddress As String = ""
    Private Async Sub cmd_BringIn_Click(sender As Object, e As EventArgs) Handles cmd_BringIn.Click
        Await BringIn()
    End Sub
    ''' <summary>
    '''     Brings the web picture shown into the sheet as bytes.
    ''' </summary>
    ''' <returns>True if done, false if otherwise.</returns>
    Public Async Function BringIn() As Task(Of Boolean)
        If WebPicture = "" Then Return False
        Dim Address As String = WebPicture
        Dim Showing As List(Of Contact) = Cards
        ' Disabled while fetching, so the button cannot start a second fetch; ShowWeb enables it
        ' again when the fetch fails.
        cmd_BringIn.Enabled = False
        lbl_PhotoInfo.Text = "Bringing the picture in..."
        Dim Raw As Byte() = Nothing
        Try
            Raw = Await ContactList.FetchPicture(Address, Threading.CancellationToken.None)
        Catch ex As Exception
            'A picture that does not come in stays a web link.
        End Try
        ' The fetch can end after the sheet has been closed; from then on no control or picture
        ' state is touched.
        If IsDisposed Then Return False
        ' Another picture taken, or other contacts presented, while fetching: the result is dropped.
        If Not ReferenceEquals(Showing, Cards) OrElse WebPicture <> Address Then Return False
        If Raw Is Nothing Then
            'Nothing came in; the link stays and can be tried again.
            ShowWeb(Address)
            ' After ShowWeb, which sets its own note.
            lbl_PhotoInfo.Text = "That picture could not be had; it stays on the web."
            Return False
        End If
        'The picture taken, remembered as brought from that address for Apply.
        TakePhoto(Raw)
        ' Set only after TakePhoto, which clears BroughtRaw and BroughtAddress. Set before it,
        ' they would be wiped and Apply would store the picture as plain bytes with no address.
        BroughtRaw = Raw
        BroughtAddress = Address
        Return True
    End Function

    ' END Bring In 🌐

End Class
