Imports FenreVel
Imports ImageMagick
Imports System.Text

#Disable Warning IDE1006 ' Naming Styles

''' <summary> The tags written in a picture file, and the steps for reading them and for
''' writing them back. <br/>
''' A tag can sit in three places: the picture's XMP, its EXIF and its IPTC profile. Reading
''' takes the first value found; writing puts the same value into all three, so every
''' program finds the tags no matter which place it looks in. <br/>
''' The values are kept as plain text, name to value. </summary>
Public NotInheritable Class PictureTags

    ' The tags we can both read and write, in the order Windows shows them. Value "" for a
    ' name means no such tag in this picture. Ratings are 1 to 5 stars.
    Public Const Title = "Title"
    Public Const Description = "Description"
    Public Const Tags = "Tags"
    Public Const Rating = "Rating"
    Public Const Author = "Author"
    Public Const Copyright = "Copyright"

    ''' <summary> Every tag we know, in the order Windows shows them. </summary>
    Public Shared ReadOnly Names As String() _
            = {Title, Description, Tags, Rating, Author, Copyright}

    ' =============================================================================
    ' The XML namespaces of the parts of a picture's XMP that carry these tags.
    ' =============================================================================

    Private Shared ReadOnly Rdf As XNamespace _
            = XNamespace.Get("http://www.w3.org/1999/02/22-rdf-syntax-ns#")
    Private Shared ReadOnly Dc As XNamespace _
            = XNamespace.Get("http://purl.org/dc/elements/1.1/")
    Private Shared ReadOnly Xmp As XNamespace _
            = XNamespace.Get("http://ns.adobe.com/xap/1.0/")
    Private Shared ReadOnly Ms As XNamespace _
            = XNamespace.Get("http://ns.microsoft.com/photo/1.0/")
    Private Shared ReadOnly Meta As XNamespace _
            = XNamespace.Get("adobe:ns:meta/")

    Private Sub New()
    End Sub

    ''' <summary> A set of all the tags, every name kept as "". </summary>
    Public Shared Function Blank() As Dictionary(Of String, String)
        ' Names are matched without regard to case, so "rating" and "Rating" are the same tag.
        Dim Set_ As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Name As String In Names
            Set_(Name) = ""
        Next
        Return Set_
    End Function

    ''' <summary> Makes a value ready to keep: line breaks made alike and the text trimmed.
    ''' Tags are joined with "; ", the rating becomes its star number, the description keeps
    ''' its lines and every other tag is made one line. </summary>
    Public Shared Function Cleaned(Name As String, Value As String) As String
        ' CRLF is replaced before a lone CR; the other way round, each CRLF would become two line
        ' breaks.
        Dim Text As String = If(Value, "").Replace(vbCrLf, vbLf) _
                            .Replace(vbCr, vbLf).Trim
        ' For example, "cat;Dog" and a new line then " cat" gives "cat; Dog". The first spelling
        ' of a double is kept.
        If String.Equals(Name, PictureTags.Tags, StringComparison.OrdinalIgnoreCase) _
            Then Return String.Join("; ", Listed(Text))
        If String.Equals(Name, PictureTags.Rating, StringComparison.OrdinalIgnoreCase) _
            Then Return Stars(Text)
        If String.Equals(Name, PictureTags.Description, StringComparison.OrdinalIgnoreCase) _
            Then Return Text
        Return Text.Replace(vbLf, " ").Trim
    End Function

    ''' <summary> Breaks a text into its names, dropping the blanks and the doubles. </summary>
    Public Shared Function Listed(Text As String) As List(Of String)
        Dim Result As New List(Of String)
        For Each Name As String In If(Text, "").Split({";"c, Chr(10), Chr(13)})
            Dim N As String = (Name).Trim
            If N <> "" AndAlso Not Result.Contains(N, StringComparer.OrdinalIgnoreCase) _
                Then Result.Add(N)
        Next
        Return Result
    End Function

    ''' <summary> The number of stars a text gives, or "" for none. </summary>
    Private Shared Function Stars(Text As String) As String
        Dim Star As Integer
        ' "0", "6", "4.5" and "" all give "", meaning no rating.
        If Integer.TryParse(If(Text, "").Trim, Star) AndAlso Star >= 1 AndAlso Star <= 5 _
            Then Return Star.ToString
        Return ""
    End Function

    ''' <summary> The percent rating (1-99) for a star number. </summary>
    Private Shared Function PercentOf(Stars_ As Integer) As Integer
        ' Callers pass only 1 to 5, so Case Else stands for 5 stars.
        Select Case Stars_
            Case 1 : Return 1
            Case 2 : Return 25
            Case 3 : Return 50
            Case 4 : Return 75
            Case Else : Return 99
        End Select
    End Function

    ''' <summary> The star number for a percent rating (1-99). </summary>
    Private Shared Function StarsOf(Percent As Integer) As String
        ' The limits lie midway between the percents PercentOf gives (1, 25, 50, 75, 99), so every
        ' star number survives the trip there and back. For example, 40 gives "3" and 90 gives
        ' "5".
        If Percent <= 0 Then Return "" 'No rating at all
        If Percent <= 12 Then Return "1"
        If Percent <= 37 Then Return "2"
        If Percent <= 62 Then Return "3"
        If Percent <= 87 Then Return "4"
        Return "5"
    End Function

    ''' <summary> Every tag whose value in <paramref name="Now_"/> differs from the one in
    ''' <paramref name="Was"/>, with its new value. Both values are cleaned before
    ''' they are compared. </summary>
    Public Shared Function Changed(Was As IReadOnlyDictionary(Of String, String),
                               Now_ As IReadOnlyDictionary(Of String, String)) _
                               As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Name As String In PictureTags.Names
            Dim Before As String = Cleaned(Name, ValueOf(Was, Name))
            Dim After As String = Cleaned(Name, ValueOf(Now_, Name))
            ' Values are compared after cleaning, so "3 " against "3" is no change. A tag that was
            ' cleared is returned with "", which Put takes to mean "take it out".
            If Before <> After Then Result(Name) = After
        Next
        Return Result
    End Function

    ''' <summary> What the set holds for a name: "" if there is no such tag or no value. </summary>
    Private Shared Function ValueOf(Set_ As IReadOnlyDictionary(Of String, String),
                                Name As String) As String
        Dim Value As String = Nothing
        If Set_ IsNot Nothing AndAlso Set_.TryGetValue(Name, Value) Then
            Return If(Value, "")
        End If
        Return ""
    End Function

    ''' <summary> The tags as opened, with the values of every tag step taken since laid
    ''' over them in order; the later step wins. </summary>
    Public Shared Function Folded(Opened As IReadOnlyDictionary(Of String, String),
                                Steps As IEnumerable(Of Object)) As Dictionary(Of String, String)
        ' Starting from Blank gives every name a value, even ones missing from Opened.
        Dim Result As Dictionary(Of String, String) = PictureTags.Blank()
        For Each Name As String In Names
            Result(Name) = Cleaned(Name, ValueOf(Opened, Name))
        Next
        For Each Done As Object In Steps
            Dim Step_ As TagsStep = TryCast(Done, TagsStep)
            ' Only TagsStep entries carry tag values; other steps are skipped.
            If Step_ Is Nothing Then Continue For
            For Each Pair As KeyValuePair(Of String, String) In Step_.Fields
                Result(Pair.Key) = Cleaned(Pair.Key, Pair.Value)
            Next
        Next
        Return Result
    End Function

#Region "Reading the tags"

    ''' <summary> The tags a picture file holds, read from its XMP, then its EXIF and IPTC
    ''' profiles. The first place that holds a value for a tag wins. </summary>
    Public Shared Function Read(FullPath As String) As Dictionary(Of String, String)
        ' Any failure while reading gives back this blank set, so a file that cannot be read looks
        ' like a file with no tags.
        Dim Said As Dictionary(Of String, String) = PictureTags.Blank

        Try
            Dim Kind As PictureConvert.Kind = PictureConvert.KindOf(FullPath)

            Using Image_ As New MagickImage

                ' Some formats are read whole; the rest are pinged, which brings the
                ' profiles without the pixels.
                If Kind IsNot Nothing AndAlso (Kind.Format = MagickFormat.WebP OrElse
                                           Kind.Format = MagickFormat.Png) Then
                    Image_.Read(FullPath)
                Else
                    ' Kind Nothing, an unknown format, is pinged too.
                    Image_.Ping(FullPath)
                End If

                ReadFrom(Image_, Said)
            End Using

        Catch ex As Exception
            'If there is no tag at all, dont worry
        End Try

        Return Said
    End Function

    ''' <summary> Lays in what an image has in its three tag places. </summary>
    Private Shared Sub ReadFrom(Image_ As IMagickImage(Of Byte),
                            Said As Dictionary(Of String, String))
        ' The order of the three calls is the order of precedence. Take keeps the first non-empty
        ' value, so XMP beats EXIF, and EXIF beats IPTC.
        Dim Xmp As XDocument = XmpOf(Image_.GetXmpProfile)
        If Xmp IsNot Nothing Then FromXmp(Xmp, Said)
        Dim Exif As IExifProfile = Image_.GetExifProfile
        If Exif IsNot Nothing Then FromExif(Exif, Said)
        Dim iptc As IIptcProfile = Image_.GetIptcProfile
        If iptc IsNot Nothing Then FromIptc(iptc, Said)
    End Sub

    ''' <summary> Keeps the cleaned Value under a Name, unless it is empty or the name
    ''' already has a value. </summary>
    Private Shared Sub Take(Into As Dictionary(Of String, String), Name As String, Value As String)
        Dim Kept As String = Cleaned(Name, Value)
        ' Into(Name) throws for a name that is not in the set. Read starts from Blank, so every
        ' name in Names is present.
        If Kept <> "" AndAlso Into(Name) = "" Then Into(Name) = Kept
    End Sub

    ''' <summary> The XMP of a profile as a document; nothing if there is none or it can't
    ''' be parsed. </summary>
    Private Shared Function XmpOf(Profile As IXmpProfile) As XDocument
        Try
            If Profile Is Nothing Then Return Nothing
            Dim Bytes() As Byte = CType(Profile, IImageProfile).ToByteArray
            If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return Nothing
            ' Null letters are turned into spaces and a leading byte-order mark is dropped before
            ' parsing. Anything that still fails to parse gives Nothing.
            Dim Text As String = Encoding.UTF8.GetString(Bytes).Replace(vbNullChar, " ").Trim
            If Text.Length > 0 AndAlso Text(0) = ChrW(&HFEFF) Then Text = Text.Substring(1)
            Return XDocument.Parse(Text)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary> The text of a language-alternative property: the x-default item, or the
    ''' first item when there is none. </summary>
    Private Shared Function Alternative(Property_ As XElement) As String
        If Property_ Is Nothing Then Return ""
        Dim Items As List(Of XElement) = Property_.Descendants(PictureTags.Rdf + "li").ToList
        ' The property may hold its text directly, with no rdf:li items.
        If Items.Count = 0 Then Return If(Property_.HasElements, "", Property_.Value)
        Dim Picked As XElement = Items _
            .FirstOrDefault(Function(I) String.Equals(I.Attribute(XNamespace.Xml + "lang")?.Value,
                                                      "x-default", StringComparison.OrdinalIgnoreCase))
        Return If(Picked, Items(0)).Value
    End Function

    ''' <summary> The items of a list-valued property (a Bag or a Seq), trimmed, blanks dropped. </summary>
    Private Shared Function Entries(Property_ As XElement) As List(Of String)
        If Property_ Is Nothing Then Return New List(Of String)
        Dim Result As List(Of String) = Property_.Descendants(Rdf + "li") _
            .[Select](Function(I) (I.Value).Trim) _
            .Where(Function(S) S <> "").ToList
        ' The same fallback as in Alternative: the property's own text when there are no items.
        If Result.Count = 0 AndAlso Not Property_.HasElements AndAlso (Property_.Value).Trim <> "" _
            Then Result.Add((Property_.Value).Trim)
        Return Result
    End Function

    ''' <summary> Lays in what an XMP block has. </summary>
    Private Shared Sub FromXmp(Doc As XDocument, Said As Dictionary(Of String, String))
        ' Every Description in the packet is read. A tag found in an earlier one wins over a later
        ' one.
        For Each D As XElement In Doc.Descendants(Rdf + PictureTags.Description)
            Take(Said, Title, Alternative(D.Element(Dc + "title")))
            Take(Said, PictureTags.Description, Alternative(D.Element(Dc + "description")))
            Take(Said, Tags, String.Join("; ", Entries(D.Element(Dc + "subject"))))
            Take(Said, Author, String.Join("; ", Entries(D.Element(Dc + "creator"))))
            Take(Said, Copyright, Alternative(D.Element(Dc + "rights")))

            ' The star rating (1-5); failing that, the Microsoft percent rating, turned
            ' into stars.
            Dim Star As String = If(D.Attribute(Xmp + Rating)?.Value,
                                    D.Element(Xmp + Rating)?.Value)
            Take(Said, PictureTags.Rating, Stars(Star))
            ' The percent rating is read only when no usable star rating was found, whether in
            ' this Description or an earlier one.
            If Said(PictureTags.Rating) = "" Then
                Dim Percent As Integer
                If Integer.TryParse(If(D.Attribute(Ms + Rating)?.Value,
                                       D.Element(Ms + Rating)?.Value), Percent) _
                            Then Take(Said, PictureTags.Rating, StarsOf(Percent))
            End If
        Next
    End Sub

    ''' <summary> The text of an EXIF tag stored as UTF-16 bytes, without the trailing nulls. </summary>
    Private Shared Function Wide(Exif As IExifProfile, Tag As ExifTag(Of Byte())) As String
        Dim Value_ As IExifValue(Of Byte()) = Exif.GetValue(Tag)
        If Value_ Is Nothing OrElse Value_.Value Is Nothing Then Return ""
        ' The stored text ends in a null letter, and padding may add more, so all trailing nulls
        ' are cut.
        Return Encoding.Unicode.GetString(Value_.Value).TrimEnd(Chr(0)).Trim
    End Function

    ''' <summary> The text of an EXIF string tag, cut off at the first null. </summary>
    Private Shared Function Plain(Exif As IExifProfile, Tag As ExifTag(Of String)) As String
        Dim Value_ As IExifValue(Of String) = Exif.GetValue(Tag)
        If Value_ Is Nothing OrElse Value_.Value Is Nothing Then Return ""
        Dim Said As String = Value_.Value, At_ As Integer = Said.IndexOf(Chr(0))
        Return (If(At_ >= 0, Said.Substring(0, At_), Said)).Trim
    End Function

    ''' <summary> Lays in what an EXIF profile has. Texts come both as plain strings and as
    ''' the Windows UTF-16 tags. The rating comes as stars 1-5, or failing that as a
    ''' percent (1-99). </summary>
    Private Shared Sub FromExif(Exif As IExifProfile, Said As Dictionary(Of String, String))
        Take(Said, Title, Wide(Exif, ExifTag.XPTitle))
        Take(Said, PictureTags.Description, Plain(Exif, ExifTag.ImageDescription))
        ' ImageDescription is taken before XPComment, so the plain text wins when both are set.
        Take(Said, PictureTags.Description, Wide(Exif, ExifTag.XPComment))
        Take(Said, Tags, Wide(Exif, ExifTag.XPKeywords))
        Take(Said, Author, Plain(Exif, ExifTag.Artist))
        Take(Said, Author, Wide(Exif, ExifTag.XPAuthor))
        Take(Said, Copyright, Plain(Exif, ExifTag.Copyright))

        Dim Star As IExifValue(Of UShort) = Exif.GetValue(ExifTag.Rating)
        ' A star value outside 1 to 5 gives "", which lets the percent below have its say.
        If Star IsNot Nothing Then Take(Said, Rating, Stars(Star.Value.ToString))
        If Said(PictureTags.Rating) = "" Then
            Dim Percent As IExifValue(Of UShort) = Exif.GetValue(ExifTag.RatingPercent)
            If Percent IsNot Nothing Then Take(Said, Rating, StarsOf(Percent.Value))
        End If
    End Sub

    ''' <summary> The text of one IPTC tag, or "". </summary>
    Private Shared Function Said_(iptc As IIptcProfile, Tag As IptcTag) As String
        Dim Value_ As IIptcValue = iptc.GetValue(Tag)
        Return If(Value_ Is Nothing, "", If(Value_.Value, ""))
    End Function

    ''' <summary> Lays in what an IPTC profile has; the keywords are joined in order. </summary>
    Private Shared Sub FromIptc(iptc As IIptcProfile, Said As Dictionary(Of String, String))
        Take(Said, Title, Said_(iptc, IptcTag.Title))
        Take(Said, PictureTags.Description, Said_(iptc, IptcTag.Caption))
        ' Doubles among the IPTC keywords are dropped when Take cleans the joined text.
        Take(Said, Tags, String.Join("; ", iptc.GetAllValues(IptcTag.Keyword).Select(Function(V) V.Value)))
        Take(Said, Author, Said_(iptc, IptcTag.Byline))
        Take(Said, Copyright, Said_(iptc, IptcTag.CopyrightNotice))
    End Sub

#End Region

#Region "Writing the tags"

    ''' <summary> Lays the Fields values into the XMP, the EXIF and the IPTC of an image, so
    ''' every program finds the tags no matter which of the three it looks in. A value of
    ''' Nothing or "" takes a tag out. Names not in Fields stay untouched. </summary>
    Public Shared Sub Put(Made As MagickImage, Fields As IReadOnlyDictionary(Of String, String),
                      Kind As PictureConvert.Kind)
        ' With nothing to lay in, the image's profiles are left exactly as they were.
        If Made Is Nothing OrElse Fields Is Nothing OrElse Fields.Count = 0 Then Return

        ' The new values, cleaned; names not in Fields stay untouched.
        Dim after As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Name As String In PictureTags.Names
            If Fields.ContainsKey(Name) Then
                ' after is keyed by the spellings in Names, whatever case Fields used. The Select
                ' Case statements in PutXmp and PutExif compare keys exactly, so they rely on
                ' this.
                after(Name) = PictureTags.Cleaned(Name, ValueOf(Fields, Name)) ' Update
            End If
        Next
        ' Fields with only unknown names write nothing at all.
        If after.Count = 0 Then Return

        ' XMP, EXIF and IPTC are written in this order, and only the IPTC step catches its own
        ' failures.
        PutXmp(Made, after)
        PutExif(Made, after, Kind)
        PutIptc(Made, after)
    End Sub

    ''' <summary> The skeleton of an XMP block, with an empty Description beneath it. </summary>
    Private Shared Function Skeleton() As XDocument
        Return New XDocument(
            New XElement(PictureTags.Meta + "xmpmeta",
                New XAttribute(XNamespace.Xmlns + "x", PictureTags.Meta.NamespaceName),
                New XElement(PictureTags.Rdf + "RDF",
                    New XAttribute(XNamespace.Xmlns + "rdf", PictureTags.Rdf.NamespaceName),
                    New XElement(PictureTags.Rdf + PictureTags.Description, New XAttribute(PictureTags.Rdf + "about", "")))))
    End Function

    ''' <summary> Every XMP name a tag can be stored under. </summary>
    Private Shared Function XmpNames(Name As String) As XName()
        Select Case Name
            Case PictureTags.Title : Return {PictureTags.Dc + "title"}
            Case PictureTags.Description : Return {PictureTags.Dc + "description"}
            ' Keywords are also kept under MicrosoftPhoto:LastKeywordXMP. That copy is only taken
            ' out and never written back, so it cannot go stale beside dc:subject.
            Case PictureTags.Tags : Return {PictureTags.Dc + "subject", PictureTags.Ms + "LastKeywordXMP"}
            Case PictureTags.Rating : Return {PictureTags.Xmp + "Rating", PictureTags.Ms + "Rating"}
            Case PictureTags.Author : Return {PictureTags.Dc + "creator"}
            Case Else : Return {PictureTags.Dc + "rights"} ' copyright
        End Select
    End Function

    ''' <summary> A language-alternative property element with one x-default item. </summary>
    Private Shared Function Alt(Name As XName, Value As String) As XElement
        Return New XElement(Name,
            New XElement(PictureTags.Rdf + "Alt",
                New XElement(PictureTags.Rdf + "li",
                    New XAttribute(XNamespace.Xml + "lang", "x-default"), Value)))
    End Function

    ''' <summary> A list-valued property element. </summary>
    Private Shared Function Collection(Name As XName, Kind As XName, Values As IEnumerable(Of String)) As XElement
        Return New XElement(Name,
            New XElement(Kind, Values.[Select](
                Function(V) New XElement(PictureTags.Rdf + "li", V))))
    End Function

    ''' <summary> Lays the Fields values into the XMP of an image. What other programs wrote
    ''' stays; every old value of a name we write is taken out, and the new value is added
    ''' to the first Description. The rating is written both as stars and as the Microsoft
    ''' percent. </summary>
    Private Shared Sub PutXmp(Made As MagickImage, Fields As Dictionary(Of String, String))
        Dim Prof As IXmpProfile = Made.GetXmpProfile
        Dim Xmp As XDocument = XmpOf(Prof)
        ' XMP that exists but cannot be parsed is left as it is. A fresh skeleton here would throw
        ' away whatever other programs wrote in it.
        If Xmp Is Nothing AndAlso Prof IsNot Nothing Then Return ' XMP we cannot read - leave it alone

        If Xmp Is Nothing Then Xmp = Skeleton()
        Dim Parts As List(Of XElement) = Xmp.Descendants(Rdf + PictureTags.Description).ToList
        If Parts.Count = 0 Then
            Dim Under As XElement = Xmp.Descendants(PictureTags.Rdf + "RDF").FirstOrDefault
            ' With no rdf:RDF element there is nowhere to add a Description, so the XMP is not
            ' rewritten.
            If Under Is Nothing Then Return
            Dim Own As New XElement(PictureTags.Rdf + PictureTags.Description, New XAttribute(PictureTags.Rdf + "about", ""))
            Under.Add(Own)
            Parts.Add(Own)
        End If

        ' Out with the old value of every name we write, as an element or as an attribute.
        For Each Pair As KeyValuePair(Of String, String) In Fields
            For Each Name As XName In XmpNames(Pair.Key)
                For Each Part As XElement In Parts
                    Part.Elements(Name).Remove()
                    Part.Attribute(Name)?.Remove()
                Next
            Next
        Next

        ' In with the new values, in the first Description, with the namespaces prefixed.
        Dim Own_ As XElement = Parts(0)
        Prefixed(Own_, "dc", PictureTags.Dc)
        Prefixed(Own_, "xmp", PictureTags.Xmp)
        Prefixed(Own_, "MicrosoftPhoto", PictureTags.Ms)
        For Each Pair As KeyValuePair(Of String, String) In Fields
            ' The old value was already taken out above, so an empty value needs nothing more.
            If Pair.Value = "" Then Continue For ' out is already done
            Select Case Pair.Key
                Case PictureTags.Title : Own_.Add(Alt(PictureTags.Dc + "title", Pair.Value))
                Case PictureTags.Description : Own_.Add(Alt(PictureTags.Dc + "description", Pair.Value))
                Case PictureTags.Tags : Own_.Add(Collection(PictureTags.Dc + "subject", PictureTags.Rdf + "Bag", PictureTags.Listed(Pair.Value)))
                Case PictureTags.Author : Own_.Add(Collection(PictureTags.Dc + "creator", PictureTags.Rdf + "Seq", PictureTags.Listed(Pair.Value)))
                Case PictureTags.Copyright : Own_.Add(Alt(PictureTags.Dc + "rights", Pair.Value))
                Case PictureTags.Rating
                    Own_.Add(New XElement(PictureTags.Xmp + "Rating", Pair.Value))
                    ' Integer.Parse cannot fail here, because Cleaned has turned the rating into
                    ' "1" to "5" or "", and "" was skipped above. For example, "3" is written as
                    ' xmp:Rating 3 and MicrosoftPhoto:Rating 50.
                    Own_.Add(New XElement(PictureTags.Ms + "Rating", PercentOf(Integer.Parse(Pair.Value)).ToString))
            End Select
        Next

        ' A Description left with no children and no attributes but rdf:about goes out,
        ' as long as it is not the only one.
        For Each Part As XElement In Xmp.Descendants(Rdf + PictureTags.Description).ToList
            If Part.HasElements OrElse Part.Attributes().Any(
                Function(A) Not A.IsNamespaceDeclaration AndAlso A.Name <> Rdf + "about") _
                OrElse Xmp.Descendants(Rdf + PictureTags.Description).Count <= 1 Then Continue For
            Part.Remove()
        Next

        Dim Packet As String = "<?xpacket begin=""" & ChrW(&HFEFF) & """ id=""W5M0MpCehiHzreSzNTczkc9d""?>" _
                               & Xmp.Root.ToString(SaveOptions.DisableFormatting) _
                               & "<?xpacket end=""w""?>"
        ' The new packet replaces the whole XMP profile.
        Made.SetProfile(New XmpProfile(Encoding.UTF8.GetBytes(Packet)))
    End Sub

    ''' <summary> Declares a namespace with the given prefix, unless it already has one. </summary>
    Private Shared Sub Prefixed(Part As XElement, Prefix As String, Space As XNamespace)
        ' GetPrefixOfNamespace also looks at the ancestors, so a prefix declared higher up is
        ' reused and not declared twice.
        If Part.GetPrefixOfNamespace(Space) Is Nothing Then
            Part.SetAttributeValue(XNamespace.Xmlns + Prefix, Space.NamespaceName)
        End If
    End Sub

    ''' <summary> Whether a new EXIF profile may be added to a picture of this format. </summary>
    Private Shared Function WritesExif(Kind As PictureConvert.Kind) As Boolean
        If Kind Is Nothing Then Return False
        Return Kind.Format = MagickFormat.Jpeg OrElse Kind.Format = MagickFormat.Jpg _
            OrElse Kind.Format = MagickFormat.Pjpeg OrElse Kind.Format = MagickFormat.Tiff _
            OrElse Kind.Format = MagickFormat.Tif
    End Function

    ''' <summary> Whether every letter of a text is ASCII, so a plain EXIF string can hold it. </summary>
    Private Shared Function IsAscii(Text As String) As Boolean
        Return Text.All(Function(C As Char) C < ChrW(128))
    End Function

    ''' <summary> The UTF-16 bytes of a text with a closing null, as the Windows EXIF tags hold it. </summary>
    Private Shared Function WideBytes(Text As String) As Byte()
        Return Encoding.Unicode.GetBytes(Text & vbNullChar)
    End Function

    ''' <summary> Sets a UTF-16 EXIF tag; empty takes the tag out. </summary>
    Private Shared Sub SetWide(Exif As IExifProfile, Tag As ExifTag(Of Byte()), Value As String)
        If Value = "" Then
            Exif.RemoveValue(Tag)
        Else
            Exif.SetValue(Tag, WideBytes(Value))
        End If
    End Sub

    ''' <summary> Sets a plain EXIF string tag; empty or non-ASCII text takes the tag out. </summary>
    Private Shared Sub SetPlain(Exif As IExifProfile, Tag As ExifTag(Of String), Value As String)
        If Value = "" OrElse Not IsAscii(Value) Then
            Exif.RemoveValue(Tag)
        Else
            Exif.SetValue(Tag, Value)
        End If
    End Sub

    ''' <summary> Lays the Fields values into the EXIF profile of an image. A new profile is
    ''' only made for formats that take one. The rating is written both as stars and as a
    ''' percent. </summary>
    Private Shared Sub PutExif(Made As MagickImage, Fields As Dictionary(Of String, String),
                           Kind As PictureConvert.Kind)
        Dim Exif As IExifProfile = Made.GetExifProfile
        If Exif Is Nothing Then
            ' An existing EXIF profile is updated in any format. A new one is made only for JPEG
            ' and TIFF.
            If Not WritesExif(Kind) Then Return
            Exif = New ExifProfile
        End If

        For Each Pair As KeyValuePair(Of String, String) In Fields
            Select Case Pair.Key
                Case PictureTags.Title : SetWide(Exif, ExifTag.XPTitle, Pair.Value)
                Case PictureTags.Description
                    SetPlain(Exif, ExifTag.ImageDescription, Pair.Value)
                    SetWide(Exif, ExifTag.XPComment, Pair.Value)
                ' Keywords are joined without spaces here. Reading splits on ";" and trims each
                ' part, so "a;b" reads back as "a; b".
                Case PictureTags.Tags : SetWide(Exif, ExifTag.XPKeywords, String.Join(";", Listed(Pair.Value)))
                Case PictureTags.Author
                    SetPlain(Exif, ExifTag.Artist, Pair.Value)
                    SetWide(Exif, ExifTag.XPAuthor, Pair.Value)
                Case PictureTags.Copyright : SetPlain(Exif, ExifTag.Copyright, Pair.Value)
                Case PictureTags.Rating
                    If Pair.Value = "" Then
                        Exif.RemoveValue(ExifTag.Rating)
                        Exif.RemoveValue(ExifTag.RatingPercent)
                    Else
                        ' For example, 4 stars is written as Rating 4 and RatingPercent 75.
                        Exif.SetValue(ExifTag.Rating, CUShort(Integer.Parse(Pair.Value)))
                        Exif.SetValue(ExifTag.RatingPercent, CUShort(PercentOf(Integer.Parse(Pair.Value))))
                    End If
            End Select
        Next
        Made.SetProfile(Exif)
    End Sub

    ''' <summary> Lays the Fields values into the IPTC profile of an image, if it has one,
    ''' each value cut to the length IPTC allows. </summary>
    Private Shared Sub PutIptc(Made As MagickImage, Fields As Dictionary(Of String, String))
        Dim iptc As IIptcProfile = Made.GetIptcProfile
        ' IPTC is updated only when the picture already has a profile; none is ever created.
        If iptc Is Nothing Then Return
        ' A failure here is swallowed. The XMP and EXIF are already set by then, so they keep the
        ' new values.
        Try
            For Each Pair As KeyValuePair(Of String, String) In Fields
                Select Case Pair.Key
                    Case PictureTags.Title : Reset(iptc, IptcTag.Title, {Pair.Value}, 64)
                    Case PictureTags.Description : Reset(iptc, IptcTag.Caption, {Pair.Value}, 2000)
                    Case PictureTags.Tags : Reset(iptc, IptcTag.Keyword, Listed(Pair.Value), 64)
                    Case PictureTags.Author : Reset(iptc, IptcTag.Byline, {Pair.Value}, 32)
                    Case PictureTags.Copyright : Reset(iptc, IptcTag.CopyrightNotice, {Pair.Value}, 128)
                End Select
            Next
            Made.SetProfile(iptc)
        Catch ex As Exception
            'If the profile cannot be written, dont worry
        End Try
    End Sub

    ''' <summary> Takes a tag's values out of an IPTC profile and sets the new ones, each cut
    ''' to at most Longest letters; empty values are dropped. </summary>
    Private Shared Sub Reset(iptc As IIptcProfile, Tag As IptcTag, Values As IEnumerable(Of String), Longest As Integer)
        ' All old values go even when Values is empty or all blank, which is how a tag is cleared.
        iptc.RemoveValue(Tag)
        For Each Word As String In Values
            If Word = "" Then Continue For
            ' For example, a 70-letter keyword keeps only its first 64 letters.
            iptc.SetValue(Tag, If(Word.Length > Longest, Word.Substring(0, Longest), Word))
        Next
    End Sub

#End Region

#Region "Summary"
    ''' <summary> A tag's name, lower-cased. </summary>
    Private Shared Function Lowered(Name As String) As String
        Return Name.ToLowerInvariant
    End Function

    ''' <summary> A short sentence naming the tags in a change, such as
    ''' "Changed the title and rating", or "Cleared the ..." when one tag is emptied. </summary>
    Public Shared Function Summary(Fields As IReadOnlyDictionary(Of String, String)) As String
        ' Tags are named in the order of Names, not the order of Fields, and keys outside Names
        ' are left out. For example, Rating and Title give "Changed the title and rating", and
        ' three tags give "title, tags and rating".
        Dim Listed As List(Of String) _
                = Names.Where(Function(N) Fields.ContainsKey(N)).Select(Function(N) Lowered(N)).ToList
        If Listed.Count = 0 Then Return "Changed the tags"
        Dim List_ As String = If(Listed.Count = 1, Listed(0),
                                 String.Join(", ", Listed.Take(Listed.Count - 1)) &
                                 " and " & Listed(Listed.Count - 1))
        ' "Cleared" is used only when Fields holds exactly one entry and its value is "". Several
        ' cleared tags still read "Changed".
        Return If(Fields.Count = 1 AndAlso Fields.Values.First = "", "Cleared the ", "Changed the ") & List_
    End Function
#End Region


End Class
#Enable Warning IDE1006 ' Naming Styles
