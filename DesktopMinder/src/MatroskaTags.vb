Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq

Public NotInheritable Class MatroskaTags

    Public Const WrittenLine As String = "The changes are written to the file."
    Private Shared ReadOnly Extensions As String() = {".mkv", ".mka", ".mk3d"}
    ''' <summary>
    ''' Written names are set on writing. Stood names are read as the same fact and removed when
    ''' it is written.
    ''' </summary>
    Private NotInheritable Class Row
        Public ReadOnly Sheet As String
        Public ReadOnly Written As String()
        Public ReadOnly Stood As String()
        Public Sub New(SheetName As String, WrittenNames As String(), StandInNames As String())
            Sheet = SheetName
            Written = WrittenNames
            Stood = StandInNames
        End Sub
    End Class

    ' One row for every fact a film can be given under Matroska, e.g.
    ' the album is the same fact as COLLECTION/TITLE.
    Private Shared ReadOnly Rows As Row() = {
        New Row("ALBUM", {"ALBUM"}, {"COLLECTION/TITLE"}),
        New Row("ALBUMARTIST", {"ALBUMARTIST"}, {"COLLECTION/ARTIST"}),
        New Row("GROUPING", {"GROUP"}, {"GROUPING", "COLLECTION/GROUPING"}),
        New Row("YEAR", {"YEAR"}, {"DATE_RECORDED"}),
        New Row("RELEASE_YEAR", {"DATE_RELEASED"}, {"RELEASE_YEAR", "DATE_RELEASE"}),
        New Row("TRACK", {"TRACK"}, {"PART_NUMBER"}),
        New Row("LYRICS-ENG", {"LYRICS-ENG"}, {"LYRICS"})
    }
    ' These flags keep the tool's output in English and UTF-8, whatever
    ' the language and character set of the machine.
    ' Away from Windows MKVToolNix names English by its locale, en_US.
    Private Shared ReadOnly Quiet As String() = {"--ui-language", If(IO.Path.DirectorySeparatorChar = "\"c, "en", "en_US"), "--output-charset", "UTF-8"}

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Ours As String()
        Get
            ' This returns a copy, so callers cannot change the shared list.
            Return CType(Extensions.Clone(), String())
        End Get
    End Property

    Public Shared Function IsMatroska(FullPath As String) As Boolean
        If String.IsNullOrWhiteSpace(FullPath) Then Return False
        ' Trimmed and case-insensitive, so " film.MKV " counts.
        Dim Ext As String = Path.GetExtension(FullPath.Trim())
        Return Extensions.Contains(Ext, StringComparer.OrdinalIgnoreCase)
    End Function

    ' The tags written about the container itself, not the film;
    ' they never bother the customer.
    Private Shared Function IsInternal(Name As String) As Boolean
        Return Name = "DESKTOPMINDER_RECIPE" OrElse Name = "DURATION" OrElse Name = "BPS" OrElse
               Name = "NUMBER_OF_FRAMES" OrElse Name = "NUMBER_OF_BYTES" OrElse Name.StartsWith("_STATISTICS_", StringComparison.Ordinal)
    End Function

    Private Shared Function RowOf(SheetName As String) As Row
        Return Rows.FirstOrDefault(Function(R) String.Equals(R.Sheet, SheetName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function Upper(Name As String) As String
        Return If(Name, "").Trim().ToUpperInvariant()
    End Function

    Public Shared ReadOnly Property Known As String()
        Get
            Return Rows.Select(Function(R) R.Sheet).ToArray()
        End Get
    End Property

    Public Shared Function WrittenAs(SheetName As String) As String()
        Dim Name As String = Upper(SheetName)
        ' A blank name gives no spelling, so nothing is written for it.
        If Name = "" Then Return Array.Empty(Of String)()
        Dim R As Row = RowOf(Name)
        ' A name no row knows is written under itself, upper-cased, so "composer" gives
        ' COMPOSER.
        If R Is Nothing Then Return {Name}
        Return CType(R.Written.Clone(), String())
    End Function

    Public Shared Function StandIns(SheetName As String) As String()
        Dim R As Row = RowOf(Upper(SheetName))
        If R IsNot Nothing Then Return CType(R.Stood.Clone(), String())
        Return Array.Empty(Of String)()
    End Function

    Public Shared Function SheetNameOf(MatroskaName As String) As String
        Dim Name As String = Upper(MatroskaName)
        For Each R As Row In Rows
            ' Matching is ordinal after upper-casing: DATE_RECORDED gives YEAR, and an unknown
            ' name comes back upper-cased.
            If R.Written.Contains(Name) OrElse R.Stood.Contains(Name) Then Return R.Sheet
        Next
        Return Name
    End Function

    ' What the file says about the film, by the sheet's names.
    Public Shared Function Flat(Tagged As TagLib.File) As Dictionary(Of String, String)
        Dim Found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Video As TagLib.Matroska.File = TryCast(Tagged, TagLib.Matroska.File)
        If Video Is Nothing Then Return Found

        Dim Tags As TagLib.Matroska.Tag = TryCast(Video.GetTag(TagLib.TagTypes.Matroska, False), TagLib.Matroska.Tag)

        Dim SegmentTitle As String = If(Tagged.Tag Is Nothing, "", If(Tagged.Tag.Title, ""))

        ' The tags for the film, then those of the collection levels above it.
        Dim Film As New List(Of KeyValuePair(Of String, String))()
        Dim Collection As New List(Of KeyValuePair(Of String, String))()
        If Tags IsNot Nothing Then
            Film.AddRange(SimplePairs(Tags))
            Dim Holder As TagLib.Matroska.Tag = Tags.Parent
            While Holder IsNot Nothing
                ' Only level 70, the collection, is gathered. Other levels above the film are
                ' skipped.
                If Holder.TargetTypeValue = 70 Then Collection.AddRange(SimplePairs(Holder))
                Holder = Holder.Parent
            End While
        End If

        Return SheetFrom(Film, Collection, SegmentTitle)
    End Function

    ' The simple tags of one tag that hold text, in the order held, each
    ' under the name it was given.
    Private Shared Function SimplePairs(Source As TagLib.Matroska.Tag) As List(Of KeyValuePair(Of String, String))
        SimplePairs = New List(Of KeyValuePair(Of String, String))()
        For Each Spelling As KeyValuePair(Of String, List(Of TagLib.Matroska.SimpleTag)) In Source.SimpleTags
            For Each Simple As TagLib.Matroska.SimpleTag In Spelling.Value
                ' Binary simple tags and those without a value are skipped.
                If Not Simple.TagBinary AndAlso Simple.Value IsNot Nothing Then SimplePairs.Add(New KeyValuePair(Of String, String)(Spelling.Key, Simple.Value.ToString()))
            Next
        Next
    End Function

    ' What a film is known by, from the tags written about it; it needs no
    ' file to hand.
    Public Shared Function SheetFrom(Level50 As IEnumerable(Of KeyValuePair(Of String, String)), Level70 As IEnumerable(Of KeyValuePair(Of String, String)), SegmentTitle As String) As Dictionary(Of String, String)
        ' The tags about the film, then those of the collection under COLLECTION/.
        Dim Template As Dictionary(Of String, String) = Joined(Level50, "")
        For Each Field As KeyValuePair(Of String, String) In Joined(Level70, "COLLECTION/")
            ' Level-70 keys carry the prefix, so they clash only with a film tag literally
            ' named COLLECTION/...; then the collection's value wins.
            Template(Field.Key) = Field.Value
        Next

        ' Note the value for each row, under the best name it is known by, and
        ' note each of its spellings as present.
        Dim Found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Present As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each R As Row In Rows
            For Each MatroskaName As String In R.Written.Concat(R.Stood)
                Dim Value As String = Nothing
                ' The first spelling found wins: Written names before Stood ones, and film
                ' tags before COLLECTION/ ones. With YEAR and DATE_RECORDED both present,
                ' YEAR's value is shown.
                If Template.TryGetValue(MatroskaName, Value) AndAlso Not Found.ContainsKey(R.Sheet) Then Found(R.Sheet) = Value
                Present.Add(MatroskaName)
            Next
        Next

        ' Lyrics are often carried under both names, with a language and without;
        ' a plain text that differs is shown as well.
        Dim PlainLyrics As String = Nothing
        If Found.ContainsKey("LYRICS-ENG") AndAlso Template.TryGetValue("LYRICS", PlainLyrics) AndAlso Not String.Equals(PlainLyrics, Found("LYRICS-ENG"), StringComparison.Ordinal) Then Found("LYRICS") = PlainLyrics

        ' A film without a TITLE tag bears its name in the segment title.
        If Not Found.ContainsKey("TITLE") AndAlso Not Template.ContainsKey("TITLE") AndAlso Not String.IsNullOrWhiteSpace(SegmentTitle) Then Found("TITLE") = SegmentTitle.Trim()

        ' Every tag not known is shown by the name it holds; a year that is
        ' a full date keeps but its year.
        For Each Field As KeyValuePair(Of String, String) In Template
            ' A COLLECTION/ name that no row knows is not shown. Neither is a film tag whose
            ' own name holds a slash.
            If Not Present.Contains(Field.Key) AndAlso Not Field.Key.Contains("/"c) Then Found(Field.Key) = Field.Value
        Next
        For Each Spelling As String In {"YEAR", "RELEASE_YEAR"}
            Dim Value As String = Nothing
            If Found.TryGetValue(Spelling, Value) Then
                ' A date keeps its leading year, so "2019-05-04" gives "2019". A bare "2019"
                ' or "20190504" has no non-digit after four digits and is kept whole.
                Dim M As Match = Regex.Match(Value, "^(\d{4})\D.*$", RegexOptions.Singleline)
                If M.Success Then Found(Spelling) = M.Groups(1).Value
            End If
        Next

        Return Found
    End Function

    ' The pairs by their upper-cased name; the values of one name are joined
    ' by "; ", and a blank value counts as nothing said.
    Private Shared Function Joined(Pairs As IEnumerable(Of KeyValuePair(Of String, String)), Prefix As String) As Dictionary(Of String, String)
        Dim Map As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each Pair As KeyValuePair(Of String, String) In If(Pairs, Array.Empty(Of KeyValuePair(Of String, String))())
            Dim Name As String = Upper(Pair.Key)
            Dim Value As String = (If(Pair.Value, "")).Trim()
            ' Names are upper-cased before IsInternal, which compares ordinally.
            If Name = "" OrElse Value = "" OrElse IsInternal(Name) Then Continue For
            Dim Key As String = Prefix & Name
            Dim Existing As String = Nothing
            ' Repeated names are joined in order, so ARTIST "A" and ARTIST "B" give "A; B".
            Map(Key) = If(Map.TryGetValue(Key, Existing), Existing & "; " & Value, Value)
        Next
        Return Map
    End Function

    ' The arguments for writing a file's tags, replaced by those in the XML.
    ' Given TitleTouched, the title of the segment is set by its own means.
    Public Shared Function WriteArguments(FullPath As String, XmlPath As String, Title As String, TitleTouched As Boolean) As String()
        Dim Result As New List(Of String)(Quiet)
        Result.Add(FullPath)
        If TitleTouched Then
            ' --edit info must come before --set or --delete so they act on the segment info.
            Result.Add("--edit") : Result.Add("info")
            If String.IsNullOrEmpty(Title) Then
                ' An empty title deletes the property rather than writing it empty. A title of
                ' spaces is set as given.
                Result.Add("--delete") : Result.Add("title")
            Else
                Result.Add("--set") : Result.Add("title=" & Title)
            End If
        End If
        ' The global: form replaces all of the file's global tags with those in the XML, so
        ' the XML must carry every global tag, not only edited ones.
        Result.Add("--tags") : Result.Add("global:" & XmlPath)
        Return Result.ToArray()
    End Function

    ' The arguments for asking for the tags of a file, kept as XML.
    Public Shared Function ExtractArguments(FullPath As String, XmlPath As String) As String()
        ' mkvextract takes the file, then the mode "tags", then the output file.
        Return Quiet.Concat({FullPath, "tags", XmlPath}).ToArray()
    End Function

    ' Whether writing has already taken up the file; once begun it is begun,
    ' whatever it may then say.
    Public Shared Function BeganWriting(Output As String) As Boolean
        ' Quiet forces English output, which is what lets this fixed English line be matched.
        Return (If(Output, "")).IndexOf(WrittenLine, StringComparison.Ordinal) >= 0
    End Function

    Public Enum Result
        Wrote
        WroteWithWarning
        Failed
    End Enum

    ' What mkvpropedit has to say, in words for the customer.
    Public Shared Function Interpret(ExitCode As Integer, Output As String, ByRef Words As String) As Result
        ' Carriage returns go first so CRLF output splits like LF. Blank lines go so the last
        ' line used below holds text.
        Dim Lines As List(Of String) = (If(Output, "").Replace(vbCr, "").Split(ControlChars.Lf).Select(Function(L) L.Trim()).Where(Function(L) L <> "").ToList())
        ' By MKVToolNix's exit codes, 0 is success and 1 means written with warnings. Here -1
        ' means not finished in time, and any other code means failed.
        If ExitCode = 0 Then
            Words = ""
            Return Result.Wrote
        ElseIf ExitCode = 1 Then
            ' Words can be empty when code 1 comes without any Warning: line.
            Words = String.Join(" ", Prefixed(Lines, "Warning:"))
            Return Result.WroteWithWarning
        ElseIf ExitCode = -1 Then
            Words = "MKVToolNix did not finish in time, so the film was left as it was."
            Return Result.Failed
        Else
            Dim Errors As List(Of String) = Prefixed(Lines, "Error:")
            If Errors.Count > 0 Then
                Words = String.Join(" ", Errors)
            ElseIf Lines.Count > 0 Then
                Words = Lines(Lines.Count - 1)
            Else
                Words = "MKVToolNix stopped with code " & ExitCode.ToString(CultureInfo.InvariantCulture) & "."
            End If
            Return Result.Failed
        End If
    End Function

    Private Shared Function Prefixed(Lines As List(Of String), Prefix As String) As List(Of String)
        ' A prefix followed by nothing is dropped, so "Warning:" alone adds no words.
        Return Lines.Where(Function(L) L.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase)).Select(Function(L) L.Substring(Prefix.Length).Trim()).Where(Function(L) L <> "").ToList()
    End Function

    ' A Matroska tags document, to read and edit.
    Public NotInheritable Class TagsXml

        Private ReadOnly Doc As XDocument

        Private Sub New(Source As XDocument)
            Doc = Source
        End Sub

        Public Shared Function Parse(Text As String) As TagsXml
            ' Blank text counts as a file without tags.
            If String.IsNullOrWhiteSpace(Text) Then Return New TagsXml(New XDocument(New XElement("Tags")))
            ' No DTD and no resolver, so no entity is fetched or expanded.
            Dim Settings As New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
            ' A leading byte-order mark would stand before the root and fail the parse, so it
            ' is cut off.
            Using Reader As XmlReader = XmlReader.Create(New StringReader(Text.TrimStart(ChrW(&HFEFF))), Settings)
                Dim Loaded As XDocument = XDocument.Load(Reader)
                ' The root is checked by local name only. Any other root raises
                ' InvalidDataException.
                If Loaded.Root Is Nothing OrElse Not String.Equals(Loaded.Root.Name.LocalName, "Tags", StringComparison.Ordinal) Then
                    Throw New InvalidDataException("The text is not a Matroska tags document.")
                End If
                Return New TagsXml(Loaded)
            End Using
        End Function

        Private ReadOnly Property Tags As IEnumerable(Of XElement)
            Get
                Return Doc.Root.Elements("Tag")
            End Get
        End Property

        ' A tag concerning the segment itself, not one track, edition,
        ' chapter or attachment.
        Private Shared Function IsGlobal(Tag As XElement) As Boolean
            Dim Targets As XElement = Tag.Element("Targets")
            If Targets Is Nothing Then Return True
            ' Any UID element, whatever its value, ties the tag to one part and makes it
            ' non-global.
            Return Not Targets.Elements("TrackUID").Any() AndAlso
                   Not Targets.Elements("EditionUID").Any() AndAlso
                   Not Targets.Elements("ChapterUID").Any() AndAlso
                   Not Targets.Elements("AttachmentUID").Any()
        End Function

        ' The level of a global tag; nothing written meaning the film itself,
        ' in line with the default of Matroska's targets.
        Private Shared Function LevelOf(Tag As XElement) As Integer
            Dim Text As String = (If(Tag.Element("Targets")?.Element("TargetTypeValue")?.Value, "")).Trim()
            Dim Result As Integer = 0
            ' A missing or unreadable level counts as 50. A readable one is used as is, so "0"
            ' gives level 0.
            If Not Integer.TryParse(Text, Result) Then Return 50
            Return Result
        End Function

        Private Function Globals(Level As Integer) As List(Of XElement)
            ' The list is built at once, so callers may remove elements while walking it.
            Return Tags.Where(Function(T) IsGlobal(T) AndAlso LevelOf(T) = Level).ToList()
        End Function

        Private Shared Function NameOf_(Simple As XElement) As String
            Return Upper(Simple.Element("Name")?.Value)
        End Function

        Private Shared Function TextOf(Simple As XElement) As String
            Return (If(Simple.Element("String")?.Value, "")).Trim()
        End Function

        Private Shared Function Pairs(Level As IEnumerable(Of XElement)) As List(Of KeyValuePair(Of String, String))
            Pairs = New List(Of KeyValuePair(Of String, String))()
            For Each Tag As XElement In Level
                For Each Simple As XElement In Tag.Elements("Simple")
                    Pairs.Add(New KeyValuePair(Of String, String)(NameOf_(Simple), TextOf(Simple)))
                Next
            Next
        End Function

        ' What the global tags of a film say, under the names Matroska uses.
        Public Function GlobalFlat() As Dictionary(Of String, String)
            Dim Result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Only level 50 and only names as written, with no row mapping and no COLLECTION/
            ' tags.
            For Each Pair As KeyValuePair(Of String, String) In Joined(Pairs(Globals(50)), "")
                Result(Pair.Key) = Pair.Value
            Next
            Return Result
        End Function

        Public Function Sheet(SegmentTitle As String) As Dictionary(Of String, String)
            Return MatroskaTags.SheetFrom(Pairs(Globals(50)), Pairs(Globals(70)), SegmentTitle)
        End Function

        ' Sets the global tags the fields name; the others are left standing as they are.
        Public Sub Apply(Fields As IEnumerable(Of KeyValuePair(Of String, String)))
            Dim Said As Boolean = False
            For Each Field As KeyValuePair(Of String, String) In If(Fields, Array.Empty(Of KeyValuePair(Of String, String))())
                Dim Name As String = Upper(Field.Key)
                If Name = "" Then Continue For
                ' Said is set even for an empty ALBUMARTIST, so the folding knows the customer
                ' spoke.
                If Name = "ALBUMARTIST" Then Said = True
                SetOne(Name, Clean(Field.Value))
            Next
            ' A spaced 'ALBUM ARTIST' is folded into ALBUMARTIST, which means
            ' the same.
            FoldSpacedAlbumArtist(Said)
            ' Pruning comes last, because SetOne and the folding may leave a tag without
            ' simple tags.
            Prune()
        End Sub

        ' Only the characters XML may carry; a surrogate pair is kept whole.
        Private Shared Function Clean(Value As String) As String
            Dim Source As String = If(Value, "").Trim()
            Dim Result As New StringBuilder(Source.Length)
            Dim I As Integer = 0
            While I < Source.Length
                Dim C As Char = Source(I)
                If Char.IsHighSurrogate(C) AndAlso I + 1 < Source.Length AndAlso Char.IsLowSurrogate(Source(I + 1)) Then
                    Result.Append(C).Append(Source(I + 1))
                    I += 2
                Else
                    ' A lone surrogate fails IsXmlChar and is dropped.
                    If XmlConvert.IsXmlChar(C) Then Result.Append(C)
                    I += 1
                End If
            End While
            ' Trimmed again, since a removed character may uncover spaces: U+0001 then " x"
            ' gives "x".
            Return Result.ToString().Trim()
        End Function

        Private Sub SetOne(SheetName As String, Value As String)
            For Each StandInName As String In MatroskaTags.StandIns(SheetName)
                RemoveNamed(StandInName)
            Next
            For Each Spelling As String In MatroskaTags.WrittenAs(SheetName)
                ' An empty value clears every written spelling.
                If Value = "" Then
                    RemoveNamed(Spelling)
                Else
                    Put(Spelling, Value)
                End If
            Next
        End Sub

        ' Removes the global simple tags bearing the exact name given; a name
        ' under COLLECTION/ is looked for at level 70, any other slashed name is left alone.
        Private Sub RemoveNamed(Spelling As String)
            Dim Level As Integer = 50
            Dim Bare As String = Spelling
            Dim Slash As Integer = Spelling.IndexOf("/"c)
            ' A name starting with a slash does not count as slashed and is sought whole at
            ' level 50.
            If Slash > 0 Then
                ' Slashed names other than COLLECTION/ are left as they are.
                If Not String.Equals(Spelling.Substring(0, Slash), "COLLECTION", StringComparison.Ordinal) Then Return
                Level = 70
                Bare = Spelling.Substring(Slash + 1)
            End If
            For Each Tag As XElement In Globals(Level)
                For Each Simple As XElement In Tag.Elements("Simple").Where(Function(S) NameOf_(S) = Bare).ToList()
                    Simple.Remove()
                Next
            Next
        End Sub

        ' Sets the simple tag of the name to the value.
        Private Sub Put(Name As String, Value As String)
            ' Use the first matching tag that already exists; use target level 50 for the root film tag.
            Dim Tags50 As List(Of XElement) = Globals(50)
            ' Matches are gathered across all level-50 global tags, not only the first.
            ' Afterwards just one remains.
            Dim Siblings As List(Of XElement) = Tags50.SelectMany(Function(T) T.Elements("Simple")).Where(Function(S) NameOf_(S) = Name).ToList()
            If Siblings.Count = 0 Then
                Dim Holder As XElement = Tags50.FirstOrDefault()
                If Holder Is Nothing Then
                    ' An empty Targets counts as global at level 50, so later calls to
                    ' Globals(50) find this tag.
                    Holder = New XElement("Tag", New XElement("Targets"))
                    Doc.Root.AddFirst(Holder)
                End If
                Holder.Add(New XElement("Simple", New XElement("Name", Name), New XElement("String", Value)))
            Else
                Dim Keep As XElement = Siblings(0)
                ' Replace the Binary if present (we only edit String).
                Keep.Elements("Binary").Remove()
                ' If the tag already has a String set that.
                Dim S As XElement = Keep.Element("String")
                If S Is Nothing Then
                    ' Try to place the String after the Name
                    Dim N As XElement = Keep.Element("Name")
                    If N Is Nothing Then
                        Keep.AddFirst(New XElement("String", Value))
                    Else
                        N.AddAfterSelf(New XElement("String", Value))
                    End If
                Else
                    S.Value = Value
                End If
                ' Remove the other simple tags of the same name.
                For Each Extra As XElement In Siblings.Skip(1)
                    Extra.Remove()
                Next
            End If
        End Sub

        ' The spaced name goes, unless the customer has not spoken and it
        ' holds another value than ALBUMARTIST.
        Private Sub FoldSpacedAlbumArtist(Said As Boolean)
            Dim Value As String = Nothing
            ' GlobalFlat drops blank values, so a spaced tag with empty text lands here and is
            ' still removed.
            If Not GlobalFlat().TryGetValue("ALBUM ARTIST", Value) Then RemoveNamed("ALBUM ARTIST") : Return
            ' This is read through the sheet, so a COLLECTION/ARTIST also counts as an album
            ' artist already kept.
            Dim Kept As String = Nothing : If Not Sheet("").TryGetValue("ALBUMARTIST", Kept) Then Kept = ""
            If Kept = "" AndAlso Not Said Then
                ' With no album artist and the customer silent, the spaced value moves to
                ' ALBUMARTIST before the spaced tag goes.
                SetOne("ALBUMARTIST", Value)
            ElseIf Not Said AndAlso Not String.Equals(Kept, Value, StringComparison.Ordinal) Then
                ' Two differing album artists, neither from the customer: both are kept, so
                ' neither value is lost.
                Return
            End If
            ' Reached when the customer spoke or both names agree, so the spaced one adds
            ' nothing.
            RemoveNamed("ALBUM ARTIST")
        End Sub

        ' Removes the global tags left without simple tags.
        Private Sub Prune()
            ' Only global tags are pruned. An empty tag for a track or chapter stays.
            For Each T As XElement In Tags.Where(Function(T_) IsGlobal(T_) AndAlso Not T_.Elements("Simple").Any()).ToList()
                T.Remove()
            Next
        End Sub

        ' What in the document differs from the fields asked for, in words
        ' for the customer, or nothing when nothing does.
        Public Function Disagreement(Fields As IEnumerable(Of KeyValuePair(Of String, String))) As String
            ' Only level-50 tags are compared, joined as in GlobalFlat. Two simple tags of one
            ' name read as "A; B" and so differ from "A".
            Dim InFile As Dictionary(Of String, String) = GlobalFlat()
            ' Only the first difference is returned. Asking YEAR "2020" against "2019" gives:
            ' YEAR should be "2020", but the file has YEAR as "2019".
            For Each Field As KeyValuePair(Of String, String) In If(Fields, Array.Empty(Of KeyValuePair(Of String, String))())
                Dim Name As String = Upper(Field.Key)
                If Name = "" Then Continue For
                Dim Asked As String = Clean(Field.Value)
                For Each Spelling As String In MatroskaTags.WrittenAs(Name)
                    Dim Found As String = Nothing
                    Dim Has As Boolean = InFile.TryGetValue(Spelling, Found)
                    If Asked = "" Then
                        If Has Then Return Name & " should be empty, but the file still has " & Spelling & " as """ & Found & """."
                    ElseIf Not Has OrElse Not String.Equals(Found, Asked, StringComparison.Ordinal) Then
                        Return Name & " should be """ & Asked & """, but the file has " & Spelling & If(Has, " as """ & Found & """.", " empty.")
                    End If
                Next
                ' No stand-in may remain; those under COLLECTION/ are not among the film's tags.
                For Each StandIn As String In MatroskaTags.StandIns(Name)
                    If Not StandIn.Contains("/"c) AndAlso InFile.ContainsKey(StandIn) Then Return Name & " is written, but the file still has " & StandIn & "."
                Next
            Next
            Return ""
        End Function

        ' The global tags as an XML text.
        Public Function GlobalText() As String
            ' The tags are copied, so removing whitespace leaves the document itself
            ' untouched.
            Dim Written As New XElement("Tags", Tags.Where(Function(T) IsGlobal(T)).Select(Function(T) New XElement(T)))
            ' Whitespace-only text goes, so that the writer indents afresh.
            For Each Text As XText In Written.DescendantNodes().OfType(Of XText)().Where(Function(X) String.IsNullOrWhiteSpace(X.Value)).ToList()
                Text.Remove()
            Next
            Dim Settings As New XmlWriterSettings() With {
                .Encoding = New UTF8Encoding(False),
                .Indent = True,
                .IndentChars = "  ",
                .NewLineChars = ControlChars.Lf,
                .NewLineHandling = NewLineHandling.Entitize,
                .OmitXmlDeclaration = True
            }
            Using Writer As New StringWriter()
                ' The declaration is written by hand, because an XmlWriter over a StringWriter
                ' would declare the writer's UTF-16.
                Writer.Write("<?xml version=""1.0"" encoding=""UTF-8""?>" & ControlChars.Lf)
                Using XmlOut As XmlWriter = XmlWriter.Create(Writer, Settings)
                    Written.Save(XmlOut)
                End Using
                Return Writer.ToString()
            End Using
        End Function
    End Class
End Class
