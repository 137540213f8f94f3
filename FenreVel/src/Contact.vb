''' <summary>One person or organization.</summary>
Public Class Contact
    ''' <summary>A stable identifier, if the source supplies one (e.g. a UUID).</summary>
    Public Property Uid As String = ""
    ''' <summary>individual, org, group or location.</summary>
    Public Property Kind As String = "individual"
    Public Property FormattedName As String = ""
    Public Property Family As String = ""
    Public Property Given As String = ""
    Public Property Additional As String = ""
    Public Property Prefix As String = ""
    Public Property Suffix As String = ""
    Public Property Nickname As String = ""

    Public Property Organization As String = ""
    Public Property Department As String = ""
    Public Property Title As String = ""
    Public Property Role As String = ""

    ''' <summary>As text.</summary>
    Public Property Birthday As String = ""
    Public Property Anniversary As String = ""
    Public Property Gender As String = ""
    Public Property Note As String = ""

    ''' <summary>An external reference; PhotoBytes holds a photo when carried.</summary>
    Public Property Photo As String = ""
    Public Property PhotoBytes As Byte() = Nothing
    Public Property PhotoType As String = ""

    ''' <summary>When the contact record last changed, if known.</summary>
    Public Property Revision As DateTime?
    Public Property Phones As List(Of ContactField) = New List(Of ContactField)
    Public Property Emails As List(Of ContactField) = New List(Of ContactField)
    Public Property Addresses As List(Of ContactAddress) = New List(Of ContactAddress)
    Public Property Urls As List(Of ContactField) = New List(Of ContactField)
    Public Property Categories As List(Of String) = New List(Of String)
    Public Property Extras As List(Of ContactExtra) = New List(Of ContactExtra)
    Public Property Links As List(Of ContactLink) = New List(Of ContactLink)

    Public Property ReadFrom As String = ""
    Public Property FilePath As String = ""
    ''' <summary>
    ''' Left unassigned, this holds DateTime.MinValue, because Nothing converts to the default value
    ''' of a DateTime.
    ''' </summary>
    Public Property Stamp As DateTime = Nothing
    Public Property Unsaved As Boolean = False
    Public ReadOnly Property HasPhoto As Boolean
        Get
            ' True for either an external photo reference or carried photo bytes. A photo
            ' reference made only of spaces does not count, and neither does an empty byte array.
            Return Photo.Trim <> "" OrElse (PhotoBytes IsNot Nothing AndAlso PhotoBytes.Length > 0)
        End Get
    End Property
    Public Property Respelled As Boolean = False
    ''' <summary>The best name for display.</summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' Falls back in a fixed order: the trimmed formatted name, then the composed name
            ' parts, then the organization, then the first email, then the first phone. It returns
            ' an empty string only when all of these are empty.
            If FormattedName.Trim <> "" Then Return FormattedName.Trim
            Dim composed = ComposedName
            If composed <> "" Then Return composed
            If Organization.Trim <> "" Then Return Organization.Trim
            If Emails.Count > 0 Then Return Emails(0).Value
            If Phones.Count > 0 Then Return Phones(0).Value
            Return ""
        End Get
    End Property

    ''' <summary>The composed parts, to supply FormattedName.</summary>
    Public ReadOnly Property ComposedName As String
        Get
            ' Joins the non-blank parts in the order prefix, given, additional, family. It then
            ' appends the suffix after a comma. For example, Prefix "Dr", Given "Ann", Family
            ' "Lee" and Suffix "Jr" give "Dr Ann Lee, Jr". A lone suffix is returned without the
            ' comma.
            Dim parts As New List(Of String)
            For Each p In {Prefix, Given, Additional, Family}
                If Not String.IsNullOrWhiteSpace(p) Then parts.Add(p.Trim)
            Next
            Dim composed = String.Join(" ", parts)
            If Not String.IsNullOrWhiteSpace(Suffix) Then
                composed = If(composed = "", Suffix.Trim, composed & ", " & Suffix.Trim)
            End If
            Return composed
        End Get
    End Property

    ''' <summary>The family-name-first form for alphabetizing, or the display name when there is no family name.</summary>
    Public ReadOnly Property SortName As String
        Get
            ' Family "Lee" with Given "Ann" gives "Lee, Ann". A family name alone gives "Lee".
            ' Without a family name, the result falls back to DisplayName.
            If Family.Trim <> "" Then Return If(Given.Trim <> "", Family.Trim & ", " & Given.Trim, Family.Trim)
            Return DisplayName
        End Get
    End Property

    ''' <summary>An org kind, or a contact that has only an organization name.</summary>
    Public ReadOnly Property IsOrganization As Boolean
        Get
            ' The kind comparison ignores case. The second test treats a contact as an
            ' organization when it has no family, given or formatted name but does have an
            ' organization.
            Return Kind.Equals("org", StringComparison.OrdinalIgnoreCase) OrElse
                   (Family.Trim = "" AndAlso Given.Trim = "" AndAlso FormattedName.Trim = "" AndAlso Organization.Trim <> "")
        End Get
    End Property

    ''' <summary>
    ''' Parses typed text into the name parts, clearing all of them first so no old part survives.
    ''' Text with a comma is read as family first and then rebuilt into FormattedName. Text without
    ''' a comma keeps the typed text as FormattedName. Nickname is left unchanged.
    ''' </summary>
    Public Sub SetName(Typed As String)
        FormattedName = If(Typed, "").Trim
        Family = ""
        Given = ""
        Additional = ""
        Prefix = ""
        Suffix = ""
        If FormattedName = "" Then Return
        ' "Lee, Ann Marie" gives Family "Lee", Given "Ann" and Additional "Marie". FormattedName
        ' then becomes "Ann Marie Lee". Because the text contains a comma, the split always yields
        ' at least two parts.
        If FormattedName.Contains(","c) Then
            Dim parts = FormattedName.Split(","c)
            Family = parts(0).Trim
            Dim rest = parts(1).Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If rest.Length > 0 Then Given = rest(0)
            If rest.Length > 1 Then Additional = String.Join(" ", rest.Skip(1))
            FormattedName = ComposedName
            Return
        End If
        ' "Dr. Ann Marie Lee Jr." gives Prefix "Dr.", Suffix "Jr.", Given "Ann", Additional
        ' "Marie" and Family "Lee". Runs of spaces are ignored.
        Dim words = FormattedName.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList
        ' The count check means a single word such as "Dr" is kept as a given name rather than
        ' taken as a prefix.
        If words.Count > 1 AndAlso IsPrefix(words(0)) Then
            Prefix = words(0)
            words.RemoveAt(0)
        End If

        ' This is checked after the prefix is removed, so "Dr Jr" keeps "Jr" as the given name,
        ' since only one word remains.
        If words.Count > 1 AndAlso IsSuffix(words(words.Count - 1)) Then
            Suffix = words(words.Count - 1)
            words.RemoveAt(words.Count - 1)
        End If

        ' One remaining word becomes the given name. With two or more words, the first is the
        ' given name, the last is the family name, and any words between them become Additional.
        If words.Count = 1 Then
            Given = words(0)
        ElseIf words.Count >= 2 Then
            Given = words(0)
            Family = words(words.Count - 1)
            If words.Count > 2 Then Additional = String.Join(" ", words.Skip(1).Take(words.Count - 2))
        End If
    End Sub

    ''' <summary>
    ''' Trailing dots and case are ignored, so "Dr." and "DR" both match "dr".
    ''' </summary>
    Private Shared Function IsPrefix(Word As String) As Boolean
        Dim w = Word.TrimEnd("."c).ToLowerInvariant
        Return {"mr", "mrs", "ms", "miss", "dr", "prof", "rev", "sir", "dame", "hon", "capt", "col", "sgt", "lt"}.Contains(w)
    End Function

    Private Shared Function IsSuffix(Word As String) As Boolean
        Dim w = Word.TrimEnd("."c).ToLowerInvariant
        Return {"jr", "sr", "ii", "iii", "iv", "esq", "phd", "md", "dds", "cpa"}.Contains(w)
    End Function

    ''' <summary>
    ''' Matches on the trimmed name, ignoring case. A blank name never matches.
    ''' </summary>
    Public Function HasCategory(Name As String) As Boolean
        If String.IsNullOrWhiteSpace(Name) Then Return False
        Return Categories.Any(Function(C) C.Equals(Name.Trim, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Only a first character that is lower case is changed, using the current culture. The rest of
    ''' the text keeps its case, so "new york" becomes "New york".
    ''' </summary>
    Public Shared Function Capitalized(Name As String) As String
        Dim clean = If(Name, "").Trim
        If clean = "" OrElse Not Char.IsLower(clean(0)) Then Return clean
        Return Char.ToUpper(clean(0), Globalization.CultureInfo.CurrentCulture) & clean.Substring(1)
    End Function

    ''' <summary>
    ''' Refuses blank names and names already present, ignoring case. It returns True only when a
    ''' category was actually added.
    ''' </summary>
    Public Function AddCategory(Name As String) As Boolean
        If String.IsNullOrWhiteSpace(Name) OrElse HasCategory(Name) Then Return False
        Categories.Add(Capitalized(Name))
        Return True
    End Function

    Public Function RemoveCategory(Name As String) As Boolean
        If String.IsNullOrWhiteSpace(Name) Then Return False
        Return Categories.RemoveAll(Function(C) C.Equals(Name.Trim, StringComparison.OrdinalIgnoreCase)) > 0
    End Function

    ''' <summary>
    ''' Replaces the whole list. Each comma-separated word goes through AddCategory, so blanks and
    ''' case-insensitive duplicates are dropped. For example, "work, Work, ,home" gives "Work" and
    ''' "Home".
    ''' </summary>
    Public Sub SetCategories(Typed As String)
        Categories = New List(Of String)
        For Each word In If(Typed, "").Split(","c)
            AddCategory(word)
        Next
    End Sub

    Public ReadOnly Property CategoryList As String
        Get
            Return String.Join(", ", Categories)
        End Get
    End Property

    Public ReadOnly Property MainPhone As String
        Get
            Return First(Phones)
        End Get
    End Property

    Public ReadOnly Property MainEmail As String
        Get
            Return First(Emails)
        End Get
    End Property

    Public ReadOnly Property MainUrl As String
        Get
            Return First(Urls)
        End Get
    End Property

    Public ReadOnly Property MainAddress As ContactAddress
        Get
            If Addresses.Count = 0 Then Return Nothing
            ' Prefers the first address marked preferred, otherwise the first address. It returns
            ' Nothing when there are no addresses.
            Return If(Addresses.FirstOrDefault(Function(A) A.Preferred), Addresses(0))
        End Get
    End Property

    ''' <summary>
    ''' Shared by MainPhone, MainEmail and MainUrl. It picks the first preferred field, otherwise
    ''' the first field, and returns an empty string for a missing or empty list.
    ''' </summary>
    Private Shared Function First(Fields As List(Of ContactField)) As String
        If Fields Is Nothing OrElse Fields.Count = 0 Then Return ""
        Return If(Fields.FirstOrDefault(Function(F) F.Preferred), Fields(0)).Value
    End Function

    Public Sub SetPhones(Typed As String)
        Phones = Relisted(Phones, Typed)
    End Sub

    Public Sub SetEmails(Typed As String)
        Emails = Relisted(Emails, Typed)
    End Sub

    Public Sub SetUrls(Typed As String)
        Urls = Relisted(Urls, Typed)
    End Sub

    ''' <summary>
    ''' Rebuilds a field list from typed text split on commas or semicolons. When a typed value
    ''' matches an existing field, ignoring case, that existing object is reused, so its kinds and
    ''' preferred flag survive the edit. New values become fresh fields, and values that are no
    ''' longer typed are dropped.
    ''' </summary>
    Private Shared Function Relisted(Had As List(Of ContactField), Typed As String) As List(Of ContactField)
        Dim Wanted As New List(Of ContactField)
        For Each Part In If(Typed, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim V = Part.Trim
            If V = "" Then Continue For
            Dim Field = Had.FirstOrDefault(Function(F) F.Value.Equals(V, StringComparison.OrdinalIgnoreCase))
            Wanted.Add(If(Field, New ContactField(V)))
        Next
        Return Wanted
    End Function

    ''' <summary>
    ''' Keeps only digit characters, so "(555) 123-4567" becomes "5551234567". Null input gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function Digits(Phone As String) As String
        If Phone Is Nothing Then Return ""
        Dim Sb As New Text.StringBuilder
        For Each Ch In Phone
            If Char.IsDigit(Ch) Then Sb.Append(Ch)
        Next
        Return Sb.ToString
    End Function
    ''' <summary>
    ''' Two contacts share a contact point when any email matches ignoring case, or when any phone
    ''' matches on its digits alone. The check stops at the first match found.
    ''' </summary>
    Public Function SharesContactWith(Other As Contact) As Boolean
        If Other Is Nothing Then Return False
        For Each Mine In Emails
            If Other.Emails.Any(Function(E) E.Value.Equals(Mine.Value, StringComparison.OrdinalIgnoreCase)) Then Return True
        Next
        For Each Mine In Phones
            Dim MyDigits = Digits(Mine.Value)
            ' Phones with fewer than 7 digits are never compared, so short codes and extensions
            ' alone do not create a match.
            If MyDigits.Length >= 7 AndAlso Other.Phones.Any(Function(P) Digits(P.Value) = MyDigits) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds a URN from a new GUID in hyphenated "D" format.
    ''' </summary>
    Public Shared Function NewUid() As String
        Return "urn:uuid:" & Guid.NewGuid.ToString("D")
    End Function

    ''' <summary>
    ''' MemberwiseClone copies the scalar properties. Each list and its field, address and link
    ''' objects are then rebuilt, so that editing the copy's lists or their entries does not change
    ''' this contact's lists.
    ''' </summary>
    Public Function Clone() As Contact
        Dim Copy = DirectCast(MemberwiseClone(), Contact)
        Copy.Phones = Phones.Select(Function(F) New ContactField With {.Kinds = New List(Of String)(F.Kinds), .Value = F.Value, .Preferred = F.Preferred}).ToList
        Copy.Emails = Emails.Select(Function(F) New ContactField With {.Kinds = New List(Of String)(F.Kinds), .Value = F.Value, .Preferred = F.Preferred}).ToList
        Copy.Urls = Urls.Select(Function(F) New ContactField With {.Kinds = New List(Of String)(F.Kinds), .Value = F.Value, .Preferred = F.Preferred}).ToList
        Copy.Addresses = Addresses.Select(Function(A) New ContactAddress With {.Kinds = New List(Of String)(A.Kinds), .Value = A.Value, .Preferred = A.Preferred, .PoBox = A.PoBox, .Extended = A.Extended, .Street = A.Street, .Locality = A.Locality, .Region = A.Region, .PostalCode = A.PostalCode, .Country = A.Country}).ToList
        Copy.Categories = New List(Of String)(Categories)
        Copy.Links = Links.Select(Function(L) New ContactLink With {.Kinds = New List(Of String)(L.Kinds), .Value = L.Value, .Preferred = L.Preferred, .Name = L.Name}).ToList
        Copy.Extras = Extras.Select(Function(X) New ContactExtra With {.Name = X.Name, .Parameters = X.Parameters, .Value = X.Value}).ToList
        ' The byte array is copied as well, so changing the copy's photo bytes leaves the
        ' original's photo intact.
        If PhotoBytes IsNot Nothing Then Copy.PhotoBytes = DirectCast(PhotoBytes.Clone(), Byte())
        Return Copy
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
