' Collects edits to a Word package's XML parts and new binary parts in memory, then serialises
' them into one name-to-bytes map. The constructor finds the styles, numbering and theme parts
' through the main part's relationships. The main relationships, content types, settings and
' package-level relationships are loaded only when first needed. Each loaded document has a dirty
' flag, and Flush writes out only flagged documents, plus every document given to SetXml and every
' image added. Relationship ids, revision and drawing ids, and numbering ids are each chosen one
' above the highest value already present, so new entries do not collide with existing ones.
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq

Namespace WordHtml

    ''' <summary>Mutable overlay on a DocxPackage; edits the styles, numbering and settings parts and
    ''' the document rels and content types. <see cref="Output"/> holds every part mutated this session.</summary>
    Friend NotInheritable Class PartEditor


        Private ReadOnly _pkg As DocxPackage
        Private ReadOnly _mainPart As String
        ''' <summary>
        ''' Whole replacement documents keyed by part name, ignoring case. Flush writes them after
        ''' the tracked parts, so an entry here wins over a tracked part with the same name.
        ''' </summary>
        Private ReadOnly Edited As New Dictionary(Of String, XDocument)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Bytes of new media parts created by AddImage, keyed by their full part name.
        ''' </summary>
        Private ReadOnly Binary As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly StylesDoc As XDocument
        Public ReadOnly ThemeDoc As XDocument
        ''' <summary>
        ''' Public and writable because DefaultNumbering may create the numbering document after
        ''' construction.
        ''' </summary>
        Public NumberingDoc As XDocument
        Private ReadOnly StylesPart As String
        Private NumberingPart As String
        Private RelsDoc As XDocument
        Private TypesDoc As XDocument
        Private StylesDirty, NumberingDirty, RelsDirty, TypesDirty As Boolean
        Private SettingsDoc As XDocument
        Private SettingsDirty As Boolean

        ''' <summary>
        ''' -1 means the main part has not been scanned yet. CountIds replaces both counters on the
        ''' first call to either Next method.
        ''' </summary>
        Private RevisionCounter As Integer = -1
        Private DrawingCounter As Integer = -1
        Public Sub New(pkg As DocxPackage, mainPart As String)
            _pkg = pkg : _mainPart = mainPart
            ' Each related part name is empty when the main part has no relationship of that type,
            ' and the matching document then stays Nothing.
            StylesPart = pkg.RelatedPart(mainPart, RelStyles)
            NumberingPart = pkg.RelatedPart(mainPart, RelNumbering)
            Dim themePart = pkg.RelatedPart(mainPart, RelTheme)
            If StylesPart <> "" Then StylesDoc = pkg.Xml(StylesPart)
            If NumberingPart <> "" Then NumberingDoc = pkg.Xml(NumberingPart)
            If themePart <> "" Then ThemeDoc = pkg.Xml(themePart)
        End Sub

        Private Function Rels() As XDocument
            If RelsDoc Is Nothing Then
                ' Loaded on first use and cached. If the main part has no relationships file, an
                ' empty Relationships root is created, and Flush writes it once RelsDirty is set.
                RelsDoc = _pkg.Xml(DocxPackage.RelsNameOf(_mainPart))
                If RelsDoc Is Nothing Then RelsDoc = New XDocument(New XElement(PkgRel + "Relationships"))
            End If : Return RelsDoc
        End Function

        Private Function Types() As XDocument
            If TypesDoc Is Nothing Then TypesDoc = _pkg.Xml("[Content_Types].xml")
            Return TypesDoc
        End Function

        ''' <summary>
        ''' Takes the highest number after "rId" among existing relationships and adds one. For
        ''' example, rId1, rId3 and rId7 give rId8. Ids without the "rId" prefix are ignored.
        ''' </summary>
        Private Function NewRelId() As String
            Dim mx = 0
            For Each e In Rels().Root.Elements()
                Dim id = e.Attribute("Id")?.Value
                If id IsNot Nothing AndAlso id.StartsWith("rId") Then mx = Math.Max(mx, ToInt(id.Substring(3), 0))
            Next
            Return "rId" & (mx + 1)
        End Function

        Private Function AddRel(type As String, target As String, external As Boolean) As String
            Dim id = NewRelId()
            Dim r As New XElement(PkgRel + "Relationship", New XAttribute("Id", id), New XAttribute("Type", type), New XAttribute("Target", target))
            If external Then r.Add(New XAttribute("TargetMode", "External"))
            ' Appends to the cached relationships document, so the change is saved only when Flush
            ' runs.
            Rels().Root.Add(r) : RelsDirty = True
            Return id
        End Function

        ''' <summary>
        ''' Compares extensions ignoring case, so a second image of the same type adds no duplicate
        ''' Default entry.
        ''' </summary>
        Private Sub EnsureDefault(ext As String, contentType As String)
            For Each e In Types().Root.Elements(CT + "Default")
                If String.Equals(e.Attribute("Extension")?.Value, ext, StringComparison.OrdinalIgnoreCase) Then Return
            Next
            Types().Root.AddFirst(New XElement(CT + "Default", New XAttribute("Extension", ext), New XAttribute("ContentType", contentType)))
            TypesDirty = True
        End Sub

        Private Sub EnsureOverride(partName As String, contentType As String)
            For Each e In Types().Root.Elements(CT + "Override")
                ' PartName values in the content types document carry a leading slash, while part
                ' names here do not. "word/comments.xml" is therefore matched against
                ' "/word/comments.xml".
                If String.Equals(e.Attribute("PartName")?.Value, "/" & partName, StringComparison.OrdinalIgnoreCase) Then Return
            Next
            Types().Root.Add(New XElement(CT + "Override", New XAttribute("PartName", "/" & partName), New XAttribute("ContentType", contentType)))
            TypesDirty = True
        End Sub


        ''' <summary>
        ''' Reuses an existing external hyperlink relationship with exactly the same target.
        ''' Repeated links to one address therefore share a single relationship id.
        ''' </summary>
        Public Function AddHyperlink(href As String) As String
            For Each e In Rels().Root.Elements()
                If e.Attribute("Type")?.Value = RelHyperlink AndAlso e.Attribute("Target")?.Value = href AndAlso e.Attribute("TargetMode")?.Value = "External" Then Return e.Attribute("Id")?.Value
            Next
            Return AddRel(RelHyperlink, href, True)
        End Function

        ''' <summary>
        ''' Picks the first free name, checking both the package and images added earlier in this
        ''' session. If image1.png already exists, the new image becomes word/media/image2.png with
        ''' relationship target media/image2.png. The content type is built from the extension, for
        ''' example image/png.
        ''' </summary>
        Public Function AddImage(bytes As Byte(), ext As String) As String
            Dim idx = 1, name As String
            Do
                name = "word/media/image" & idx & "." & ext : idx += 1
            Loop While _pkg.Has(name) OrElse Binary.ContainsKey(name)
            Binary(name) = bytes : EnsureDefault(ext, "image/" & ext)
            Return AddRel(RelImage, "media/" & Path.GetFileName(name), False)
        End Function

        ''' <summary>
        ''' Scans the main part as stored in the package. Any w:id attribute counts toward the
        ''' revision counter, and only wp:docPr elements count toward the drawing counter. Changes
        ''' held in Edited are therefore not part of the scan.
        ''' </summary>
        Private Sub CountIds()
            Dim main = _pkg.Xml(_mainPart)
            Dim revId = 0, drawId = 0
            For Each e In main.Descendants()
                Dim a = e.Attribute(W + "id")
                If a IsNot Nothing Then revId = Math.Max(revId, ToInt(a.Value, 0))
                If e.Name = WP + "docPr" Then drawId = Math.Max(drawId, ToInt(e.Attribute("id")?.Value, 0))
            Next
            RevisionCounter = revId
            DrawingCounter = drawId
        End Sub

        ''' <summary>
        ''' Each call returns one more than the previous call, starting above the highest w:id found
        ''' in the main part.
        ''' </summary>
        Public Function NextRevisionId() As Integer
            If RevisionCounter < 0 Then CountIds()
            RevisionCounter += 1
            Return RevisionCounter
        End Function

        Public Function NextDrawingId() As Integer
            If DrawingCounter < 0 Then CountIds()
            DrawingCounter += 1
            Return DrawingCounter
        End Function

        ''' <summary>
        ''' Looks only at direct children of the related part's root and reads the package copy.
        ''' Documents passed to SetXml are not consulted. Returns 0 when the main part has no
        ''' relationship of that type.
        ''' </summary>
        Public Function MaxId(relType As String, elementName As String) As Integer
            Dim part = _pkg.RelatedPart(_mainPart, relType)
            If part = "" Then Return 0
            Dim m = 0
            For Each e In _pkg.Xml(part).Root.Elements(W + elementName) : m = Math.Max(m, ToInt(WAttr(e, "id"), 0)) : Next
            Return m
        End Function

        ''' <summary>
        ''' Falls back to "Normal" both when there is no styles part and when no paragraph style is
        ''' marked as the default.
        ''' </summary>
        Private Function DefaultParagraphId() As String
            If StylesDoc Is Nothing Then Return "Normal"
            For Each s In StylesDoc.Root.Elements(W + "style")
                If WAttr(s, "type") = "paragraph" AndAlso WAttr(s, "default") = "1" Then Return WAttr(s, "styleId")
            Next
            Return "Normal"
        End Function

        ''' <summary>
        ''' An exact styleId match is tried across all styles before any name match. Name matches
        ''' ignore case, so "heading 1" finds a style whose id is "Heading1".
        ''' </summary>
        Private Function FindStyle(idOrName As String) As XElement
            If StylesDoc Is Nothing Then Return Nothing
            For Each s In StylesDoc.Root.Elements(W + "style")
                If WAttr(s, "styleId") = idOrName Then Return s
            Next
            For Each s In StylesDoc.Root.Elements(W + "style")
                If String.Equals(Ox.Val(s.Element(W + "name")), idOrName, StringComparison.OrdinalIgnoreCase) Then Return s
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Style templates without a namespace declaration. "@@" marks where EnsureStyle puts the
        ''' default paragraph style id, as the base style and the next style.
        ''' </summary>
        Private Shared ReadOnly Builtins As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
            {"Hyperlink", "<w:style w:type=""character"" w:styleId=""Hyperlink""><w:name w:val=""Hyperlink""/><w:uiPriority w:val=""99""/><w:unhideWhenUsed/><w:rPr><w:color w:val=""0563C1""/><w:u w:val=""single""/></w:rPr></w:style>"},
            {"FootnoteReference", "<w:style w:type=""character"" w:styleId=""FootnoteReference""><w:name w:val=""footnote reference""/><w:uiPriority w:val=""99""/><w:semiHidden/><w:unhideWhenUsed/><w:rPr><w:vertAlign w:val=""superscript""/></w:rPr></w:style>"},
            {"EndnoteReference", "<w:style w:type=""character"" w:styleId=""EndnoteReference""><w:name w:val=""endnote reference""/><w:uiPriority w:val=""99""/><w:semiHidden/><w:unhideWhenUsed/><w:rPr><w:vertAlign w:val=""superscript""/></w:rPr></w:style>"},
            {"CommentReference", "<w:style w:type=""character"" w:styleId=""CommentReference""><w:name w:val=""annotation reference""/><w:uiPriority w:val=""99""/><w:semiHidden/><w:unhideWhenUsed/><w:rPr><w:sz w:val=""16""/><w:szCs w:val=""16""/></w:rPr></w:style>"},
            {"FootnoteText", "<w:style w:type=""paragraph"" w:styleId=""FootnoteText""><w:name w:val=""footnote text""/><w:basedOn w:val=""@@""/><w:uiPriority w:val=""99""/><w:unhideWhenUsed/><w:pPr><w:spacing w:after=""0"" w:line=""240"" w:lineRule=""auto""/></w:pPr><w:rPr><w:sz w:val=""20""/><w:szCs w:val=""20""/></w:rPr></w:style>"},
            {"EndnoteText", "<w:style w:type=""paragraph"" w:styleId=""EndnoteText""><w:name w:val=""endnote text""/><w:basedOn w:val=""@@""/><w:uiPriority w:val=""99""/><w:unhideWhenUsed/><w:pPr><w:spacing w:after=""0"" w:line=""240"" w:lineRule=""auto""/></w:pPr><w:rPr><w:sz w:val=""20""/><w:szCs w:val=""20""/></w:rPr></w:style>"},
            {"CommentText", "<w:style w:type=""paragraph"" w:styleId=""CommentText""><w:name w:val=""annotation text""/><w:basedOn w:val=""@@""/><w:uiPriority w:val=""99""/><w:unhideWhenUsed/><w:pPr><w:spacing w:line=""240"" w:lineRule=""auto""/></w:pPr><w:rPr><w:sz w:val=""20""/><w:szCs w:val=""20""/></w:rPr></w:style>"},
            {"Quote", "<w:style w:type=""paragraph"" w:styleId=""Quote""><w:name w:val=""Quote""/><w:basedOn w:val=""@@""/><w:next w:val=""@@""/><w:uiPriority w:val=""29""/><w:qFormat/><w:pPr><w:spacing w:before=""200"" w:after=""160""/><w:ind w:left=""864"" w:right=""864""/><w:jc w:val=""center""/></w:pPr><w:rPr><w:i/><w:iCs/></w:rPr></w:style>"}
        }

        ''' <summary>
        ''' Returns the id of a style found by id or name. Otherwise it adds a template from
        ''' Builtins and returns the requested id. It returns an empty string when there is no
        ''' styles part or no template for that id. Because the fragment is parsed alone, the w
        ''' prefix must be declared on it before parsing.
        ''' </summary>
        Public Function EnsureStyle(id As String) As String
            Dim existing = FindStyle(id)
            If existing IsNot Nothing Then Return WAttr(existing, "styleId")
            If StylesDoc Is Nothing OrElse Not Builtins.ContainsKey(id) Then Return ""
            Dim xml = Builtins(id).Replace("@@", DefaultParagraphId())
            StylesDoc.Root.Add(XElement.Parse(xml.Replace("<w:style ", "<w:style xmlns:w=""" & W.NamespaceName & """ ")))
            StylesDirty = True
            Return id
        End Function

        ''' <summary>
        ''' Font sizes in half-points, as w:sz is defined in WordprocessingML. Level 1 gets 32,
        ''' which is 16 points.
        ''' </summary>
        Private Shared ReadOnly HeadingSizes() As Integer = {32, 26, 24, 22, 22, 22}
        Public Function EnsureHeadingStyle(level As Integer) As String
            ' Clamps the level into 1 to 6, so 0 becomes 1 and 9 becomes 6, keeping it inside
            ' HeadingSizes.
            level = Math.Max(1, Math.Min(6, level))
            ' Looks up by style name, which also matches a style whose id differs from "HeadingN".
            ' That id is what the method returns.
            Dim existing = FindStyle("heading " & level)
            If existing IsNot Nothing Then Return WAttr(existing, "styleId")
            If StylesDoc Is Nothing Then Return ""
            Dim def = DefaultParagraphId()
            ' outlineLvl is zero-based, so level 3 gets outline level 2.
            Dim xml = "<w:style xmlns:w=""" & W.NamespaceName & """ w:type=""paragraph"" w:styleId=""Heading" & level & """><w:name w:val=""heading " & level & """/><w:basedOn w:val=""" & def & """/><w:next w:val=""" & def & """/><w:uiPriority w:val=""9""/><w:qFormat/><w:pPr><w:keepNext/><w:keepLines/><w:spacing w:before=""240"" w:after=""0""/><w:outlineLvl w:val=""" & (level - 1) & """/></w:pPr><w:rPr><w:sz w:val=""" & HeadingSizes(level - 1) & """/><w:szCs w:val=""" & HeadingSizes(level - 1) & """/></w:rPr></w:style>"
            StylesDoc.Root.Add(XElement.Parse(xml)) : StylesDirty = True
            Return "Heading" & level
        End Function

        ''' <summary>
        ''' First reuses any num whose abstract definition has a level-0 format matching the
        ''' request. A bullet format suits unordered lists, and any other format suits ordered ones.
        ''' Returns that numId.
        ''' </summary>
        Public Function DefaultNumbering(ordered As Boolean) As Integer
            If NumberingDoc IsNot Nothing Then
                For Each n In NumberingDoc.Root.Elements(W + "num")
                    Dim ab = Ox.Val(n.Element(W + "abstractNumId"))
                    Dim lvl = NumberingDoc.Root.Elements(W + "abstractNum").FirstOrDefault(Function(a) WAttr(a, "abstractNumId") = ab)?.Elements(W + "lvl").FirstOrDefault(Function(l) WAttr(l, "ilvl") = "0")
                    If lvl IsNot Nothing AndAlso (Ox.Val(lvl.Element(W + "numFmt")) = "bullet") <> ordered Then Return ToInt(WAttr(n, "numId"), 0)
                Next
            End If
            If NumberingDoc Is Nothing Then
                ' When the document has no numbering part, one is created at a fixed name. It gets
                ' a relationship and a content type override so Flush output is reachable.
                NumberingPart = "word/numbering.xml"
                NumberingDoc = New XDocument(New XElement(W + "numbering", New XAttribute(XNamespace.Xmlns + "w", W.NamespaceName)))
                AddRel(RelNumbering, "numbering.xml", False) : EnsureOverride(NumberingPart, ContentNumbering)
            End If
            ' maxAb starts at -1, so the first abstract definition in an empty part gets id 0.
            ' maxNum starts at 0, so the first num gets id 1.
            Dim maxAb = -1, maxNum = 0
            For Each a As XElement In NumberingDoc.Root.Elements(W + "abstractNum") : maxAb = Math.Max(maxAb, ToInt(WAttr(a, "abstractNumId"), 0)) : Next
            For Each n In NumberingDoc.Root.Elements(W + "num") : maxNum = Math.Max(maxNum, ToInt(WAttr(n, "numId"), 0)) : Next
            Dim abstractNum = New XElement(W + "abstractNum", New XAttribute(W + "abstractNumId", maxAb + 1), New XElement(W + "multiLevelType", New XAttribute(W + "val", "hybridMultilevel")))
            ' Builds all nine levels. Ordered lists cycle decimal, lowerLetter and lowerRoman,
            ' with level text "%1.", "%2." and so on. Unordered lists alternate the bullet
            ' character and "o". Indents step by 720 twips, so level index 2 gets left 2160 with a
            ' 360 hanging indent.
            For i = 0 To 8
                abstractNum.Add(New XElement(W + "lvl", New XAttribute(W + "ilvl", i), New XElement(W + "start", New XAttribute(W + "val", "1")),
                    New XElement(W + "numFmt", New XAttribute(W + "val", If(ordered, If(i Mod 3 = 0, "decimal", If(i Mod 3 = 1, "lowerLetter", "lowerRoman")), "bullet"))),
                    New XElement(W + "lvlText", New XAttribute(W + "val", If(ordered, "%" & (i + 1) & ".", If(i Mod 2 = 0, ChrW(&H2022).ToString(), "o")))),
                    New XElement(W + "lvlJc", New XAttribute(W + "val", "left")),
                    New XElement(W + "pPr", New XElement(W + "ind", New XAttribute(W + "left", 720 * (i + 1)), New XAttribute(W + "hanging", "360")))))
            Next
            ' Inserts after the last existing abstractNum so that every abstractNum stays ahead of
            ' the num elements.
            Dim anchor = NumberingDoc.Root.Elements(W + "abstractNum").LastOrDefault()
            If anchor IsNot Nothing Then anchor.AddAfterSelf(abstractNum) Else NumberingDoc.Root.AddFirst(abstractNum)
            Dim num = New XElement(W + "num", New XAttribute(W + "numId", maxNum + 1), New XElement(W + "abstractNumId", New XAttribute(W + "val", maxAb + 1)))
            ' The new num goes before numIdMacAtCleanup when it exists, so that element stays at
            ' the end.
            Dim m = NumberingDoc.Root.Element(W + "numIdMacAtCleanup")
            If m IsNot Nothing Then m.AddBeforeSelf(num) Else NumberingDoc.Root.Add(num)
            NumberingDirty = True : Return maxNum + 1
        End Function

        ''' <summary>
        ''' Replaces any earlier document for the same part. The document is serialised only at
        ''' Flush, so later changes to it are still saved.
        ''' </summary>
        Public Sub SetXml(partName As String, doc As XDocument)
            Edited(partName) = doc
        End Sub

        Public Function NewCommentsDoc() As XDocument
            Return New XDocument(New XElement(W + "comments", New XAttribute(XNamespace.Xmlns + "w", W.NamespaceName)))
        End Function

        ''' <summary>
        ''' Registers the relationship and content type for a fixed comments part name. The caller
        ''' fills the part through SetXml, using that name as the key.
        ''' </summary>
        Public Function CreateCommentsPart() As String
            AddRel(RelComments, "comments.xml", False) : EnsureOverride("word/comments.xml", ContentComments)
            Return "word/comments.xml"
        End Function


        ''' <summary>
        ''' Builds the separator note (id -1) and continuation separator note (id 0).
        ''' CreateNotesPart then references these ids from settings.
        ''' </summary>
        Public Function NewNotesDoc(isFoot As Boolean) As XDocument
            Dim one = If(isFoot, "footnote", "endnote")
            Dim parent = New XElement(W + (one & "s"), New XAttribute(XNamespace.Xmlns + "w", W.NamespaceName))
            parent.Add(New XElement(W + one, New XAttribute(W + "type", "separator"), New XAttribute(W + "id", "-1"),
                       New XElement(W + "p", New XElement(W + "pPr", New XElement(W + "spacing", New XAttribute(W + "after", "0"), New XAttribute(W + "line", "240"), New XAttribute(W + "lineRule", "auto"))), New XElement(W + "r", New XElement(W + "separator")))))
            parent.Add(New XElement(W + one, New XAttribute(W + "type", "continuationSeparator"), New XAttribute(W + "id", "0"),
                       New XElement(W + "p", New XElement(W + "pPr", New XElement(W + "spacing", New XAttribute(W + "after", "0"), New XAttribute(W + "line", "240"), New XAttribute(W + "lineRule", "auto"))), New XElement(W + "r", New XElement(W + "continuationSeparator")))))
            Return New XDocument(parent)
        End Function

        Public Function CreateNotesPart(isFoot As Boolean) As String
            Dim one = If(isFoot, "footnote", "endnote")
            Dim part = "word/" & one & "s.xml"
            ' Besides the relationship and override, footnotePr or endnotePr in settings is
            ' pointed at the two separator notes. This happens only when the document has a
            ' settings part and lacks that element.
            AddRel(If(isFoot, RelFootnotes, RelEndnotes), one & "s.xml", False) : EnsureOverride(part, If(isFoot, ContentFootnotes, ContentEndnotes))
            Dim se = _pkg.RelatedPart(_mainPart, RelSettings)
            If se <> "" Then
                If SettingsDoc Is Nothing Then SettingsDoc = _pkg.Xml(se)
                Dim prName = W + (one & "Pr")
                If SettingsDoc.Root.Element(prName) Is Nothing Then
                    Dim pr = New XElement(prName, New XElement(W + one, New XAttribute(W + "id", "-1")), New XElement(W + one, New XAttribute(W + "id", "0")))
                    ' Footnote properties go before endnotePr, and endnote properties go before
                    ' compat. When neither anchor exists, the element is appended to the settings
                    ' root.
                    Dim anchor = SettingsDoc.Root.Element(W + If(isFoot, "endnotePr", "compat"))
                    If anchor Is Nothing Then anchor = SettingsDoc.Root.Element(W + "compat")
                    If anchor IsNot Nothing Then anchor.AddBeforeSelf(pr) Else SettingsDoc.Root.Add(pr)
                    SettingsDirty = True
                End If
            End If
            Return part
        End Function

        ''' <summary>
        ''' Removes comment extension records whose paraId is in the given list, with matching
        ''' ignoring case. An empty list does nothing. Each related part that is visited is stored
        ''' in Edited even if nothing was removed.
        ''' </summary>
        Public Sub DropCommentRecords(paraIds As List(Of String))
            If paraIds.Count = 0 Then Return
            Dim drop As New HashSet(Of String)(paraIds, StringComparer.OrdinalIgnoreCase)
            Dim durable As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim ids2016 As XNamespace = "http://schemas.microsoft.com/office/word/2016/wordml/cid"
            Dim ids2018 As XNamespace = "http://schemas.microsoft.com/office/word/2018/wordml/cex"
            For Each rel In _pkg.RelsOf(_mainPart).Values
                If rel.External Then Continue For
                Dim part = DocxPackage.Resolve(_mainPart, rel.Target)
                If rel.Type.EndsWith("/commentsExtended") Then
                    Dim doc = _pkg.Xml(part)
                    For Each e In doc.Root.Elements(W15 + "commentEx").ToList()
                        If drop.Contains(e.Attribute(W15 + "paraId")?.Value) Then e.Remove()
                    Next
                    Edited(part) = doc
                ElseIf rel.Type.EndsWith("/commentsIds") Then
                    Dim doc = _pkg.Xml(part)
                    For Each e In doc.Root.Elements(ids2016 + "commentId").ToList()
                        ' Records each removed comment's durableId, because the extensible records
                        ' are keyed by durableId rather than paraId.
                        If drop.Contains(e.Attribute(ids2016 + "paraId")?.Value) Then durable.Add(e.Attribute(ids2016 + "durableId")?.Value) : e.Remove()
                    Next
                    Edited(part) = doc
                End If
            Next
            ' Runs as a second pass so that every durableId has been gathered before any
            ' extensible record is checked, whatever order the relationships come in.
            For Each rel In _pkg.RelsOf(_mainPart).Values
                If rel.External OrElse Not rel.Type.EndsWith("/commentsExtensible") Then Continue For
                Dim part = DocxPackage.Resolve(_mainPart, rel.Target)
                Dim doc = _pkg.Xml(part)
                For Each e In doc.Root.Elements(ids2018 + "commentExtensible").ToList()
                    If durable.Contains(e.Attribute(ids2018 + "durableId")?.Value) Then e.Remove()
                Next
                Edited(part) = doc
            Next
        End Sub

        Private RootRelsDoc As XDocument
        Private RootRelsDirty As Boolean

        ''' <summary>
        ''' Works on the package-level relationships, creating an empty set if none exists. A
        ''' relationship is added only if none of the given type is present. The content type
        ''' override is ensured on every call.
        ''' </summary>
        Public Sub EnsurePackagePart(partName As String, contentType As String, relType As String)
            If RootRelsDoc Is Nothing Then
                RootRelsDoc = _pkg.Xml("_rels/.rels")
                If RootRelsDoc Is Nothing Then RootRelsDoc = New XDocument(New XElement(PkgRel + "Relationships"))
            End If
            If Not RootRelsDoc.Root.Elements().Any(Function(r) r.Attribute("Type")?.Value = relType) Then
                ' Follows the same rule as NewRelId, applied to the package-level relationships
                ' instead of the main part's.
                Dim mx = 0
                For Each r As XElement In RootRelsDoc.Root.Elements()
                    Dim id = r.Attribute("Id")?.Value
                    If id IsNot Nothing AndAlso id.StartsWith("rId") Then mx = Math.Max(mx, ToInt(id.Substring(3), 0))
                Next
                RootRelsDoc.Root.Add(New XElement(PkgRel + "Relationship", New XAttribute("Id", "rId" & (mx + 1)), New XAttribute("Type", relType), New XAttribute("Target", partName)))
                RootRelsDirty = True
            End If
            EnsureOverride(partName, contentType)
        End Sub

        ''' <summary>
        ''' Copies each dirty document and every stored document and image into Output, leaving
        ''' clean parts out. Calling it again overwrites the same keys with current content.
        ''' </summary>
        Public Sub Flush()
            If StylesDirty Then Output(StylesPart) = DocxPackage.ToBytes(StylesDoc)
            If NumberingDirty Then Output(NumberingPart) = DocxPackage.ToBytes(NumberingDoc)
            ' Resolves the settings part name again, because the constructor does not keep it.
            If SettingsDirty Then Output(_pkg.RelatedPart(_mainPart, RelSettings)) = DocxPackage.ToBytes(SettingsDoc)
            If RelsDirty Then Output(DocxPackage.RelsNameOf(_mainPart)) = DocxPackage.ToBytes(RelsDoc)
            If TypesDirty Then Output("[Content_Types].xml") = DocxPackage.ToBytes(TypesDoc)
            If RootRelsDirty Then Output("_rels/.rels") = DocxPackage.ToBytes(RootRelsDoc)
            For Each kv In Edited : Output(kv.Key) = DocxPackage.ToBytes(kv.Value) : Next
            For Each kv In Binary : Output(kv.Key) = kv.Value : Next
        End Sub

        ''' <summary>
        ''' Filled only by Flush and keyed by part name ignoring case. Before the first Flush it is
        ''' empty.
        ''' </summary>
        Private _Output As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Output As Dictionary(Of String, Byte())
            Get
                Return _Output
            End Get
        End Property
    End Class
End Namespace
