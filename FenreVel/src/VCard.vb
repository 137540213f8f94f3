Imports System.IO
Imports System.Text

''' <summary>
''' Reads and writes vCard text (versions 2.1, 3.0 and 4.0 are read; 3.0 is written): one Contact
''' for each BEGIN:VCARD ... END:VCARD. What a Contact has no field for is kept as an extra and
''' written back as it came.
''' </summary>
Public NotInheritable Class VCard
    ''' <summary>
    ''' Every member is Shared, so the constructor is private and no VCard object is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The longest line written before it is folded.</summary>
    Private Const Widest As Integer = 75

    ''' <summary>Categories a program adds on its own (Google's "myContacts", "starred"), not chosen by the user.</summary>
    Public Shared Function IsSystemCategory(Name As String) As Boolean
        ' Trimming first means blank or Nothing names count as system categories, as does any name
        ' starting with "*". The list compare ignores case, so " STARRED " is a system category
        ' and "Friends" is not.
        Dim Said As String = If(Name, "").Trim()
        Return Said = "" OrElse Said.StartsWith("*") OrElse
               {"myContacts", "starred", "Starred in Android", "System Group: My Contacts"}.Contains(Said, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>The cards in a vCard file; none when there is no file.</summary>
    Public Shared Function ReadFile(FullPath As String) As List(Of Contact)
        ' A missing path or file gives an empty list rather than Nothing, so callers can loop over
        ' the result without a check.
        If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return New List(Of Contact)
        Dim Cards As List(Of Contact) = Parse(File.ReadAllText(FullPath, Encoding.UTF8))
        For Each Card In Cards
            ' Each card remembers the file it came from.
            Card.ReadFrom = FullPath
        Next
        Return Cards
    End Function

    ''' <summary>The picture kind of an image's bytes, as vCard names it ("jpeg", "png", "gif", "bmp", "webp"), or "" for no picture.</summary>
    Public Shared Function Sniffed(Bytes As Byte()) As String
        ' Four bytes is the fewest any of these checks reads, so the length guard also keeps the
        ' indexes below in range.
        If Bytes Is Nothing OrElse Bytes.Length < 4 Then Return ""
        If Bytes(0) = &HFF AndAlso Bytes(1) = &HD8 Then Return "jpeg"
        If Bytes(0) = &H89 AndAlso Bytes(1) = &H50 AndAlso Bytes(2) = &H4E AndAlso Bytes(3) = &H47 Then Return "png"
        If Bytes(0) = &H47 AndAlso Bytes(1) = &H49 AndAlso Bytes(2) = &H46 Then Return "gif"
        If Bytes(0) = &H42 AndAlso Bytes(1) = &H4D Then Return "bmp"
        ' WebP needs 12 bytes because it reads a second tag at offset 8.
        If Bytes.Length >= 12 AndAlso Encoding.ASCII.GetString(Bytes, 0, 4) = "RIFF" AndAlso Encoding.ASCII.GetString(Bytes, 8, 4) = "WEBP" Then Return "webp"
        Return ""
    End Function

    ''' <summary>The picture kind a file ending names: "jpg" gives "jpeg".</summary>
    Public Shared Function TypeWord(Extension As String) As String
        ' Case, spaces and a leading dot are dropped, so ".JPG" gives "jpeg", "PNG" gives "png"
        ' and Nothing gives "".
        Dim Word As String = If(Extension, "").Trim().TrimStart("."c).ToLowerInvariant()
        Return If(Word = "jpg" OrElse Word = "jpe", "jpeg", Word)
    End Function

    ''' <summary>The cards in vCard text.</summary>
    Public Shared Function Parse(Text As String) As List(Of Contact)
        ' Card is Nothing between cards, and lines outside BEGIN/END are ignored. Version is reset
        ' for each card.
        Dim Cards As New List(Of Contact)
        Dim Card As Contact = Nothing
        Dim Version As String = ""
        For Each Line As String In Unfolded(If(Text, ""))
            Dim Colon As Integer = Line.IndexOf(":"c)
            If Colon <= 0 Then Continue For
            Dim Head As String() = Line.Substring(0, Colon).Split(";"c)
            Dim Name As String = Head(0).Trim()
            ' A group prefix is removed, so "item1.EMAIL" is handled as "EMAIL".
            If Name.Contains(".") Then Name = Name.Substring(Name.LastIndexOf("."c) + 1)
            Name = Name.ToUpperInvariant()
            ' The parameters are joined back without the name. They are used for the
            ' quoted-printable test and kept whole for extras.
            Dim Params As String = String.Join(";", Head.Skip(1))
            Dim Raw As String = Line.Substring(Colon + 1)
            ' A second BEGIN before an END starts over, so the unfinished card is dropped, not
            ' added.
            If Name = "BEGIN" AndAlso Raw.Trim().Equals("VCARD", StringComparison.OrdinalIgnoreCase) Then
                Card = New Contact With {.Kind = "individual"}
                Version = ""
                Continue For
            End If
            If Card Is Nothing Then Continue For
            ' Any END property closes the card, whatever its value.
            If Name = "END" Then
                Cards.Add(Card)
                Card = Nothing
                Continue For
            End If
            Dim Kinds As List(Of String) = KindsOf(Head.Skip(1))
            ' vCard 2.1 may write a value in quoted-printable.
            If Params.IndexOf("QUOTED-PRINTABLE", StringComparison.OrdinalIgnoreCase) >= 0 Then Raw = Printable(Raw)
            Select Case Name
                ' Only the "2.1" version marks the card as Respelled.
                Case "VERSION" : Version = Raw.Trim() : If Version = "2.1" Then Card.Respelled = True
                Case "UID" : Card.Uid = Plain(Raw)
                Case "KIND", "X-ADDRESSBOOKSERVER-KIND" : Card.Kind = Plain(Raw).ToLowerInvariant()
                Case "FN" : Card.FormattedName = Plain(Raw)
                Case "N"
                    ' N parts go in the order family, given, additional, prefix, suffix. Parts
                    ' that are missing become "".
                    Dim Parts As List(Of String) = Pieces(Raw)
                    Card.Family = Part(Parts, 0) : Card.Given = Part(Parts, 1) : Card.Additional = Part(Parts, 2)
                    Card.Prefix = Part(Parts, 3) : Card.Suffix = Part(Parts, 4)
                Case "NICKNAME" : Card.Nickname = Plain(Raw)
                Case "ORG"
                    Dim Parts As List(Of String) = Pieces(Raw)
                    ' "Acme;Sales;East" gives Organization "Acme" and Department "Sales, East".
                    ' Empty units after the first are left out of the join.
                    Card.Organization = Part(Parts, 0) : Card.Department = String.Join(", ", Parts.Skip(1).Where(Function(P) P <> ""))
                Case "TITLE" : Card.Title = Plain(Raw)
                Case "ROLE" : Card.Role = Plain(Raw)
                Case "BDAY" : Card.Birthday = Plain(Raw)
                Case "ANNIVERSARY", "X-ANNIVERSARY" : Card.Anniversary = Plain(Raw)
                Case "GENDER", "X-GENDER" : Card.Gender = Plain(Raw)
                Case "NOTE" : Card.Note = Plain(Raw)
                Case "REV"
                    Dim Stamp As Date
                    ' The general parser is tried first, then the compact forms. If neither
                    ' parses, Revision keeps its previous value.
                    If Date.TryParse(Plain(Raw), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, Stamp) OrElse
                       Date.TryParseExact(Plain(Raw), {"yyyyMMdd'T'HHmmss'Z'", "yyyyMMdd'T'HHmmssK", "yyyyMMdd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, Stamp) Then Card.Revision = Stamp
                Case "PHOTO" : Pictured(Card, Params, Raw.Trim())
                Case "TEL" : Card.Phones.Add(Fielded(New ContactField(Plain(Raw)), Kinds))
                Case "EMAIL" : Card.Emails.Add(Fielded(New ContactField(Plain(Raw)), Kinds))
                Case "URL" : Card.Urls.Add(Fielded(New ContactField(Plain(Raw)), Kinds))
                Case "ADR"
                    Dim Parts As List(Of String) = Pieces(Raw)
                    Dim Address As New ContactAddress With {.PoBox = Part(Parts, 0), .Extended = Part(Parts, 1), .Street = Part(Parts, 2),
                        .Locality = Part(Parts, 3), .Region = Part(Parts, 4), .PostalCode = Part(Parts, 5), .Country = Part(Parts, 6)}
                    ' A LABEL parameter wins as the address's display text. Without one, the text
                    ' is built from the parts.
                    Address.Value = ParamValue(Head.Skip(1), "LABEL")
                    If Address.Value = "" Then Address.Value = Address.OneLine
                    Card.Addresses.Add(Fielded(Address, Kinds))
                Case "CATEGORIES"
                    ' Categories split only at unescaped commas. Blank names are skipped.
                    For Each Named In Pieces(Raw, ","c)
                        If Named.Trim() <> "" Then Card.Categories.Add(Named.Trim())
                    Next
                Case "RELATED"
                    Dim Link As New ContactLink(Plain(Raw)) With {.Name = ParamValue(Head.Skip(1), "X-NAME")}
                    Card.Links.Add(Fielded(Link, Kinds))
                ' These properties are dropped, not kept as extras, so they are not written back.
                ' VERSION is always rewritten anyway.
                Case "PRODID", "PROFILE", "SOURCE", "NAME"
                Case Else
                    ' An extra keeps the upper-cased name without its group prefix, plus the raw
                    ' parameters and the raw value. The value has already been decoded when it was
                    ' quoted-printable.
                    Card.Extras.Add(New ContactExtra With {.Name = Name, .Parameters = Params, .Value = Raw})
            End Select
        Next
        Return Cards
    End Function

    ''' <summary>The cards as one vCard text. Embedded, when given, hands the picture bytes to write within a card instead of its picture's address.</summary>
    Public Shared Function Written(Cards As IEnumerable(Of Contact), Embedded As Func(Of Contact, Byte())) As String
        Dim Text As New StringBuilder()
        ' A Nothing sequence gives "".
        For Each Card In If(Cards, Array.Empty(Of Contact)())
            Text.Append(WrittenOne(Card, Embedded))
        Next
        Return Text.ToString()
    End Function

    ''' <summary>One card as vCard 3.0 text.</summary>
    Public Shared Function WrittenOne(Card As Contact, Embedded As Func(Of Contact, Byte())) As String
        Dim Text As New StringBuilder()
        ' Every property goes through Folded, so no written line is longer than Widest.
        Dim Put = Sub(Head As String, Value As String) Folded(Text, Head & ":" & Value)
        Put("BEGIN", "VCARD")
        Put("VERSION", "3.0")
        If Card.Uid <> "" Then Put("UID", Escaped(Card.Uid))
        ' "individual" is left out because Parse sets it as the default for every new card.
        If Card.Kind <> "" AndAlso Card.Kind <> "individual" Then Put("KIND", Escaped(Card.Kind))
        ' FN is written from DisplayName, not from FormattedName.
        Put("FN", Escaped(Card.DisplayName))
        Put("N", String.Join(";", {Card.Family, Card.Given, Card.Additional, Card.Prefix, Card.Suffix}.Select(AddressOf Escaped)))
        If Card.Nickname <> "" Then Put("NICKNAME", Escaped(Card.Nickname))
        ' The department is escaped as one unit. "Sales, East" is written as "Sales\, East" and
        ' reads back as a single Department "Sales, East".
        If Card.Organization <> "" OrElse Card.Department <> "" Then Put("ORG", Escaped(Card.Organization) & If(Card.Department = "", "", ";" & Escaped(Card.Department)))
        If Card.Title <> "" Then Put("TITLE", Escaped(Card.Title))
        If Card.Role <> "" Then Put("ROLE", Escaped(Card.Role))
        If Card.Birthday <> "" Then Put("BDAY", Escaped(Card.Birthday))
        If Card.Anniversary <> "" Then Put("ANNIVERSARY", Escaped(Card.Anniversary))
        If Card.Gender <> "" Then Put("GENDER", Escaped(Card.Gender))
        For Each Field In Card.Phones : Put("TEL" & Typed(Field), Escaped(Field.Value)) : Next
        For Each Field In Card.Emails : Put("EMAIL" & Typed(Field), Escaped(Field.Value)) : Next
        For Each Field In Card.Urls : Put("URL" & Typed(Field), Escaped(Field.Value)) : Next
        For Each Address In Card.Addresses
            ' LABEL is written only when the text differs from the one Parse would rebuild. Double
            ' quotes become single quotes because the parameter value is wrapped in double quotes.
            Dim Label As String = If(Address.Value <> "" AndAlso Address.Value <> Address.OneLine, ";LABEL=""" & Address.Value.Replace("""", "'") & """", "")
            Put("ADR" & Typed(Address) & Label, String.Join(";", {Address.PoBox, Address.Extended, Address.Street, Address.Locality, Address.Region, Address.PostalCode, Address.Country}.Select(AddressOf Escaped)))
        Next
        If Card.Categories.Count > 0 Then Put("CATEGORIES", String.Join(",", Card.Categories.Select(AddressOf Escaped)))
        If Card.Note <> "" Then Put("NOTE", Escaped(Card.Note))
        ' Bytes from Embedded take priority over PhotoBytes. When Embedded is given, the kind is
        ' sniffed, because PhotoType describes the stored bytes.
        Dim Bytes As Byte() = If(Embedded Is Nothing, Nothing, Embedded(Card))
        If Bytes Is Nothing Then Bytes = Card.PhotoBytes
        If Bytes IsNot Nothing AndAlso Bytes.Length > 0 Then
            Dim Kind As String = If(Card.PhotoType <> "" AndAlso Embedded Is Nothing, Card.PhotoType, Sniffed(Bytes))
            ' When the kind cannot be told, the photo is labelled JPEG.
            Put("PHOTO;ENCODING=b;TYPE=" & If(Kind = "", "JPEG", Kind.ToUpperInvariant()), Convert.ToBase64String(Bytes))
        ElseIf Card.Photo <> "" Then
            ' The photo address is written only when there are no bytes to embed.
            Put("PHOTO;VALUE=uri", Card.Photo)
        End If
        For Each Link In Card.Links
            Put("RELATED" & Typed(Link) & If(Link.Name = "", "", ";X-NAME=""" & Link.Name.Replace("""", "'") & """"), Escaped(Link.Value))
        Next
        For Each Extra In Card.Extras
            ' Extras are not escaped, because their values were kept raw when read.
            Put(Extra.Name & If(Extra.Parameters = "", "", ";" & Extra.Parameters), Extra.Value)
        Next
        ' A card with no Revision is stamped with the current UTC time, in the compact form Parse
        ' accepts.
        Put("REV", If(Card.Revision, Date.UtcNow).ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'", Globalization.CultureInfo.InvariantCulture))
        Put("END", "VCARD")
        Return Text.ToString()
    End Function

    ''' <summary>The lines of vCard text, each folded line joined back to the one it continues.</summary>
    Private Shared Function Unfolded(Text As String) As List(Of String)
        Dim Lines As New List(Of String)
        ' Every kind of line break becomes LF before splitting.
        For Each Line As String In Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            ' A line starting with a space or tab continues the previous line, and that one
            ' leading character is removed.
            If Lines.Count > 0 AndAlso Line.Length > 0 AndAlso (Line(0) = " "c OrElse Line(0) = ControlChars.Tab) Then
                Lines(Lines.Count - 1) &= Line.Substring(1)
            ElseIf Lines.Count > 0 AndAlso Lines(Lines.Count - 1).EndsWith("=") AndAlso Lines(Lines.Count - 1).IndexOf("QUOTED-PRINTABLE", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' A quoted-printable soft break carries on onto the next line.
                Lines(Lines.Count - 1) = Lines(Lines.Count - 1).Substring(0, Lines(Lines.Count - 1).Length - 1) & Line
            Else
                Lines.Add(Line)
            End If
        Next
        Return Lines
    End Function

    ''' <summary>Writes one property line, folded at Widest characters with a leading space on each following line.</summary>
    Private Shared Sub Folded(Text As StringBuilder, Line As String)
        Dim At As Integer = 0
        Do
            ' Later lines take one character fewer because their leading space counts toward the
            ' width. A 160-character line becomes pieces of 75, 74 and 11.
            Dim Take As Integer = Math.Min(If(At = 0, Widest, Widest - 1), Line.Length - At)
            ' A surrogate pair is never split between two lines.
            If At + Take < Line.Length AndAlso Char.IsHighSurrogate(Line(At + Take - 1)) Then Take -= 1
            ' Each piece ends in CRLF. An empty line still writes one CRLF, since the loop runs at
            ' least once.
            Text.Append(If(At = 0, "", " ") & Line.Substring(At, Take) & vbCrLf)
            At += Take
        Loop While At < Line.Length
    End Sub

    ''' <summary>A text value with \, ; , and line breaks escaped.</summary>
    Private Shared Function Escaped(Value As String) As String
        ' Backslashes are doubled first so the backslashes added by later escapes are not doubled
        ' again. "a;b\c" gives "a\;b\\c".
        Return If(Value, "").Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
    End Function

    ''' <summary>A text value with its escapes undone.</summary>
    Private Shared Function Plain(Value As String) As String
        Dim Text As New StringBuilder()
        Dim I As Integer = 0
        While I < Value.Length
            If Value(I) = "\"c AndAlso I + 1 < Value.Length Then
                I += 1
                ' "\n" and "\N" become a line feed. Any other escaped character stands for itself,
                ' so "\;" gives ";" and "\\" gives "\".
                Text.Append(If(Value(I) = "n"c OrElse Value(I) = "N"c, vbLf, Value(I).ToString()))
            Else
                ' A lone backslash at the very end is kept as it is.
                Text.Append(Value(I))
            End If
            I += 1
        End While
        ' The result is trimmed, so surrounding spaces in a value are lost.
        Return Text.ToString().Trim()
    End Function

    ''' <summary>A structured value cut at each unescaped separator, each piece with its escapes undone.</summary>
    Private Shared Function Pieces(Value As String, Optional Separator As Char = ";"c) As List(Of String)
        Dim Found As New List(Of String)
        Dim Start As Integer = 0
        For I As Integer = 0 To Value.Length
            If I = Value.Length OrElse (Value(I) = Separator AndAlso Not Escaping(Value, I)) Then
                ' Escapes are undone only after splitting, so an escaped separator never cuts a
                ' piece.
                Found.Add(Plain(Value.Substring(Start, I - Start)))
                Start = I + 1
            End If
        Next
        Return Found
    End Function

    ''' <summary>Whether the character at I is escaped by an odd run of backslashes before it.</summary>
    Private Shared Function Escaping(Value As String, I As Integer) As Boolean
        Dim Slashes As Integer = 0
        While I - Slashes - 1 >= 0 AndAlso Value(I - Slashes - 1) = "\"c
            Slashes += 1
        End While
        Return Slashes Mod 2 = 1
    End Function

    Private Shared Function Part(Parts As List(Of String), Index As Integer) As String
        ' An index past the end gives "" instead of failing.
        Return If(Index < Parts.Count, Parts(Index), "")
    End Function

    ''' <summary>The TYPE words of a property's parameters, bare 2.1 words and PREF=1 included.</summary>
    Private Shared Function KindsOf(Params As IEnumerable(Of String)) As List(Of String)
        Dim Kinds As New List(Of String)
        For Each Param In Params
            Dim Equal As Integer = Param.IndexOf("="c)
            ' A bare word with no "=", as vCard 2.1 writes it, is treated as a TYPE value.
            Dim Key As String = If(Equal < 0, "TYPE", Param.Substring(0, Equal).Trim().ToUpperInvariant())
            Dim Value As String = If(Equal < 0, Param, Param.Substring(Equal + 1)).Trim().Trim(""""c)
            ' PREF with any value is recorded as the kind "pref".
            If Key = "PREF" Then
                Kinds.Add("pref")
            ElseIf Key = "TYPE" Then
                ' "TYPE=WORK,VOICE" gives "work" and "voice". Other keys such as CHARSET are
                ' ignored.
                Kinds.AddRange(Value.Split(","c).Select(Function(K) K.Trim().ToLowerInvariant()).Where(Function(K) K <> "" AndAlso K <> "internet" AndAlso K <> "x400"))
            End If
        Next
        Return Kinds
    End Function

    Private Shared Function ParamValue(Params As IEnumerable(Of String), Key As String) As String
        For Each Param In Params
            Dim Equal As Integer = Param.IndexOf("="c)
            ' The first matching key wins. Its value has surrounding quotes trimmed and escapes
            ' undone, and a key with nothing before "=" never matches.
            If Equal > 0 AndAlso Param.Substring(0, Equal).Trim().Equals(Key, StringComparison.OrdinalIgnoreCase) Then Return Plain(Param.Substring(Equal + 1).Trim().Trim(""""c))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The same object comes back, typed as given, so it can be added straight to a typed list.
    ''' </summary>
    Private Shared Function Fielded(Of FieldType As ContactField)(Field As FieldType, Kinds As List(Of String)) As FieldType
        For Each Kind In Kinds
            Field.AddKind(Kind)
        Next
        Return Field
    End Function

    ''' <summary>";TYPE=home,pref" for a field's kinds and preference, or "".</summary>
    Private Shared Function Typed(Field As ContactField) As String
        ' Words is a copy, so adding "pref" leaves the field's own Kinds unchanged. A preferred
        ' "home" field gives ";TYPE=home,pref".
        Dim Words As New List(Of String)(Field.Kinds)
        If Field.Preferred Then Words.Add("pref")
        Return If(Words.Count = 0, "", ";TYPE=" & String.Join(",", Words))
    End Function

    ''' <summary>Takes a PHOTO property: its bytes when carried within (base64 or a data: address), else its address.</summary>
    Private Shared Sub Pictured(Card As Contact, Params As String, Raw As String)
        Try
            Dim Upper As String = Params.ToUpperInvariant()
            ' A data: address is checked before the parameters, and only the text after ";base64,"
            ' is decoded.
            If Raw.StartsWith("data:", StringComparison.OrdinalIgnoreCase) AndAlso Raw.Contains(";base64,") Then
                Card.PhotoBytes = Convert.FromBase64String(Raw.Substring(Raw.IndexOf(";base64,") + 8))
            ElseIf Upper.Contains("ENCODING=B") OrElse Upper.Contains("ENCODING=BASE64") OrElse Upper.Split(";"c).Contains("BASE64") Then
                ' Spaces are removed first, which clears any left inside the base64 text.
                Card.PhotoBytes = Convert.FromBase64String(Raw.Replace(" ", ""))
            Else
                ' A photo kept as an address returns early, so PhotoType is not changed.
                Card.Photo = Raw
                Return
            End If
            ' The type is sniffed from the decoded bytes, not taken from the parameters.
            Card.PhotoType = Sniffed(Card.PhotoBytes)
        Catch Ex As FormatException
            ' A picture that will not decode is left off the card.
        End Try
    End Sub

    ''' <summary>Quoted-printable text (=C3=A9 and the like) decoded as UTF-8.</summary>
    Private Shared Function Printable(Value As String) As String
        Dim Bytes As New List(Of Byte)
        Dim I As Integer = 0
        While I < Value.Length
            ' An "=" needs two hex digits after it to be decoded. Otherwise it is kept as a
            ' literal character.
            If Value(I) = "="c AndAlso I + 2 < Value.Length AndAlso Uri.IsHexDigit(Value(I + 1)) AndAlso Uri.IsHexDigit(Value(I + 2)) Then
                Bytes.Add(Convert.ToByte(Value.Substring(I + 1, 2), 16))
                I += 3
            Else
                ' Plain characters are added as their UTF-8 bytes so they mix with the decoded
                ' escapes.
                Bytes.AddRange(Encoding.UTF8.GetBytes(Value(I).ToString()))
                I += 1
            End If
        End While
        ' All bytes are decoded together, so a character spread over several escapes becomes one
        ' character.
        Return Encoding.UTF8.GetString(Bytes.ToArray())
    End Function
End Class
