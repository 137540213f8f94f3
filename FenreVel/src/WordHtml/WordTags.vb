' Reads and writes the metadata of Word files. Both reading and writing of ".doc" files are handed
' to WordDocTags. For ".docx" and ".docm", Read finds the core, extended and custom property parts
' through the package relationships, using fixed fallback paths when needed. It turns the elements
' listed in Standards into text tags, custom properties into typed tags or facts, and dates and
' counts into display facts. Write runs TagEdit, PartEditor and SafeSave in a fixed order, and
' QuickTitle is a separate lightweight path that reads the ZIP archive directly.
Imports System.IO
Imports System.IO.Compression
Imports System.Globalization
Imports System.Xml
Imports System.Xml.Linq

Namespace WordHtml

    ''' <summary>The metadata ("tags") of a Word file. A ".docx" keeps them in separate parts: the core properties (core.xml), the extended properties (app.xml) and the custom properties (custom.xml). This class reads them, and writes the changed ones back.</summary>
    Public NotInheritable Class WordTags

        ''' <summary>
        ''' Relationship type URIs; they are compared with the Type attribute of entries in
        ''' "_rels/.rels" to locate each property part.
        ''' </summary>
        Friend Const RelCore As String =
            "http://schemas.openxmlformats.org/package/2006/relationships/metadata/core-properties"
        Friend Const RelExtended As String =
            "http://schemas.openxmlformats.org/officeDocument/2006/relationships/extended-properties"
        Friend Const RelCustom As String =
            "http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties"

        Friend Const CtCore As String =
            "application/vnd.openxmlformats-package.core-properties+xml"
        Friend Const CtExtended As String =
            "application/vnd.openxmlformats-officedocument.extended-properties+xml"
        Friend Const CtCustom As String =
            "application/vnd.openxmlformats-officedocument.custom-properties+xml"

        Friend Const CustomFmtId As String = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"

        ''' <summary>
        ''' XML namespaces of the property parts; joined with a local name through the + operator,
        ''' they give the XName values used in Standards and in the lookups below.
        ''' </summary>
        Friend Shared ReadOnly CP As XNamespace =
            "http://schemas.openxmlformats.org/package/2006/metadata/core-properties"
        Friend Shared ReadOnly DC As XNamespace =
            "http://purl.org/dc/elements/1.1/"
        Friend Shared ReadOnly DCTerms As XNamespace =
            "http://purl.org/dc/terms/"
        Friend Shared ReadOnly XSI As XNamespace =
            "http://www.w3.org/2001/XMLSchema-instance"
        Friend Shared ReadOnly EP As XNamespace =
            "http://schemas.openxmlformats.org/officeDocument/2006/extended-properties"
        Friend Shared ReadOnly CUST As XNamespace =
            "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties"
        Friend Shared ReadOnly VT As XNamespace =
            "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes"

        ''' <summary>The standard tags, with the part and the element each one lives in.</summary>
        Friend Shared ReadOnly Standards As StandardDef() = {
            New StandardDef With {.Key = "title", .Caption = "Title", .Part = "c"c, .Name = DC + "title"},
            New StandardDef With {.Key = "subject", .Caption = "Subject", .Part = "c"c, .Name = DC + "subject"},
            New StandardDef With {.Key = "author", .Caption = "Author", .Part = "c"c, .Name = DC + "creator"},
            New StandardDef With {.Key = "keywords", .Caption = "Keywords", .Part = "c"c, .Name = CP + "keywords"},
            New StandardDef With {.Key = "description", .Caption = "Description", .Part = "c"c, .Name = DC + "description"},
            New StandardDef With {.Key = "category", .Caption = "Category", .Part = "c"c, .Name = CP + "category"},
            New StandardDef With {.Key = "status", .Caption = "Status", .Part = "c"c, .Name = CP + "contentStatus"},
            New StandardDef With {.Key = "company", .Caption = "Company", .Part = "a"c, .Name = EP + "Company"},
            New StandardDef With {.Key = "manager", .Caption = "Manager", .Part = "a"c, .Name = EP + "Manager"},
            New StandardDef With {.Key = "hyperlinkBase", .Caption = "Hyperlink base", .Part = "a"c, .Name = EP + "HyperlinkBase"}}

        ''' <summary>One standard tag: the key, the display name, the element name in the ".docx", and in which part it lives – "c" the core.xml, "a" the app.xml.
        ''' The custom tags are not listed here.</summary>
        Friend NotInheritable Class StandardDef
            Public Key As String
            Public Caption As String
            ''' <summary>
            ''' ReadDocx treats any value other than "c" as the app.xml part.
            ''' </summary>
            Public Part As Char
            Public Name As XName
        End Class

        ''' <summary>
        ''' All members are Shared, so the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>The keys and display names of the standard tags.</summary>
        Public Shared ReadOnly Property StandardCaptions As IReadOnlyList(Of KeyValuePair(Of String, String))
            Get
                ' A new list is built on every call; its order follows Standards.
                Return Standards _
                    .Select(Function(s) New KeyValuePair(Of String, String)(s.Key, s.Caption)) _
                    .ToList()
            End Get
        End Property

        ''' <summary>Whether the file is a Word file at all.</summary>
        Public Shared Function IsWordFile(path As String) As Boolean
            ' GetExtension includes the leading dot, and lowering makes the check
            ' case-insensitive, so "REPORT.DOCX" passes; only the name is checked, never the
            ' content.
            Dim ext As String = IO.Path.GetExtension(path).ToLowerInvariant()
            Return ext = ".docx" OrElse ext = ".doc" OrElse ext = ".docm"
        End Function

        ''' <summary>The title, quickly: reads only the core properties part. Returns "" when the title cannot be read.</summary>
        Public Shared Function QuickTitle(path As String) As String
            ' Any failure, such as a missing file, a corrupt archive or malformed XML, falls
            ' through to the Catch and yields "". A ".doc" file also yields "", because only
            ' ZIP-based files are opened.
            Try
                Dim ext As String = IO.Path.GetExtension(path).ToLowerInvariant()
                If ext <> ".docx" AndAlso ext <> ".docm" Then Return ""
                ' The archive is opened directly rather than through DocxPackage, so at most two
                ' entries are read.
                Using zip = ZipFile.OpenRead(path)
                    ' Default location, used when the relationships name no core part.
                    Dim corePart As String = "docProps/core.xml"
                    Dim relE = zip.GetEntry("_rels/.rels")
                    If relE IsNot Nothing Then
                        Using s = relE.Open()
                            For Each r As XElement In XDocument.Load(s).Root.Elements(Ox.PkgRel + "Relationship")
                                ' The loop does not stop at a match, so with several core
                                ' relationships the last one wins. The leading slash is trimmed
                                ' because ZIP entry names have none, so "/docProps/core.xml"
                                ' becomes "docProps/core.xml".
                                If CStr(r.Attribute("Type")) = RelCore Then _
                                    corePart = CStr(r.Attribute("Target")).TrimStart("/"c)
                            Next
                        End Using
                    End If
                    Dim coreE = zip.GetEntry(corePart)
                    If coreE Is Nothing Then Return ""
                    Using s = coreE.Open()
                        ' When the root has no dc:title element, the ?. operator gives Nothing and
                        ' the If returns "".
                        Return If(XDocument.Load(s).Root.Element(DC + "title")?.Value, "")
                    End Using
                End Using
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>Reads the tags and the facts from the file, according to its file type.</summary>
        Public Shared Function Read(path As String) As WordTagSet
            ' Only ".doc" is routed to WordDocTags; every other extension, ".docm" included, is
            ' read as a ZIP package.
            If IO.Path.GetExtension(path).ToLowerInvariant() = ".doc" Then Return WordDocTags.Read(path)

            Return ReadDocx(New DocxPackage(path, True))
        End Function

        ''' <summary>Writes the given tags into the file. Only the given tags are written, the rest is left alone.</summary>
        Public Shared Function Write(path As String,
                                     changed As IEnumerable(Of WordTag),
                                     Optional stamp As StampPolicy = StampPolicy.WordLike,
                                     Optional userName As String = "",
                                     Optional backupFolder As String = "") As WordWriteResult
            ' The ".doc" branch sits outside the Try and receives neither stamp nor userName. The
            ' changed tags are materialized into a list before being passed on.
            If IO.Path.GetExtension(path).ToLowerInvariant() = ".doc" Then _
                Return WordDocTags.Write(path, changed.ToList(), backupFolder)

            ' On the package path, any exception becomes a failed WordWriteResult carrying the
            ' exception message instead of propagating to the caller.
            Try
                Dim pkg As New DocxPackage(path, False)
                Dim editor As New PartEditor(pkg, pkg.MainPartName())
                Dim tags As New TagEdit(pkg, editor)

                ' When Apply reports that no tag differed, a success result is returned before any
                ' stamping or saving, so the file stays untouched.
                If Not tags.Apply(changed) Then _
                    Return New WordWriteResult(True, "The tags were already as given.",
                                               True, "")

                ' The steps run in this order: stamp, commit the tag parts, flush the editor, then
                ' save editor.Output. The output is read only after Flush.
                tags.Stamp(stamp, userName)
                tags.Commit()
                editor.Flush()
                Return SafeSave.Commit(pkg, editor.Output, path, backupFolder, Nothing)
            Catch ex As Exception
                Return _
                    New WordWriteResult(False, "The tags could not be written: " & ex.Message,
                                        False, "")
            End Try
        End Function

        ''' <summary>
        ''' Returns the target of the first relationship of the given type whose TargetMode is not
        ''' "External", with its leading slash trimmed. When there is no such relationship, it
        ''' returns the fallback if the package contains that entry, and "" otherwise. For example,
        ''' "/docProps/app.xml" becomes "docProps/app.xml".
        ''' </summary>
        Friend Shared Function PartOf(pkg As DocxPackage, relType As String, fallback As String) As String
            Dim doc As XDocument = pkg.Xml("_rels/.rels")
            If doc IsNot Nothing Then
                For Each r As XElement In doc.Root.Elements(Ox.PkgRel + "Relationship")
                    If CStr(r.Attribute("Type")) = relType _
                        AndAlso Not String.Equals(
                            CStr(r.Attribute("TargetMode")), "External",
                            StringComparison.OrdinalIgnoreCase) _
                        Then Return CStr(r.Attribute("Target")).TrimStart("/"c)
                Next
            End If
            ' A name found through a relationship is returned without a Has check; callers such as
            ' ReadDocx do that check themselves.
            Return If(pkg.Has(fallback), fallback, "")
        End Function

        Private Shared Function ReadDocx(pkg As DocxPackage) As WordTagSet
            Dim tags As New List(Of WordTag)
            Dim facts As New List(Of WordFact)

            ' In which part lives what, according to the package relationships.
            Dim corePart As String = PartOf(pkg, RelCore, "docProps/core.xml")
            Dim appPart As String = PartOf(pkg, RelExtended, "docProps/app.xml")
            Dim custPart As String = PartOf(pkg, RelCustom, "docProps/custom.xml")

            ' A part is loaded only when it was named and exists; otherwise it stays Nothing, so a
            ' missing part gives empty values instead of an error.
            Dim core As XDocument =
                If(corePart <> "" AndAlso pkg.Has(corePart), pkg.Xml(corePart), Nothing)
            Dim app As XDocument =
                If(appPart <> "" AndAlso pkg.Has(appPart), pkg.Xml(appPart), Nothing)
            Dim cust As XDocument =
                If(custPart <> "" AndAlso pkg.Has(custPart), pkg.Xml(custPart), Nothing)

            ' First the standard tags.
            For Each s In Standards
                Dim doc As XDocument = If(s.Part = "c"c, core, app)
                ' The ?. operator makes el Nothing when the part is missing, so every standard tag
                ' is still added, with value "". The list therefore always starts with one entry
                ' per Standards item, in that order.
                Dim el As XElement = doc?.Root.Element(s.Name)
                tags.Add(New WordTag With {
                    .Key = s.Key,
                    .Caption = s.Caption,
                    .Kind = TagKind.Text,
                    .Value = If(el Is Nothing, "", el.Value)})
            Next

            ' The custom tags of known types as tags, the others as facts.
            If cust IsNot Nothing Then
                ' Each custom property carries its value as its first child element. A property
                ' without a name attribute is skipped, and one without a child becomes an empty
                ' text tag.
                For Each pr In cust.Root.Elements(WordTags.CUST + "property")
                    Dim nm As String = CStr(pr.Attribute("name"))
                    If nm Is Nothing Then Continue For
                    Dim v As XElement = pr.Elements().FirstOrDefault()
                    Dim kind As TagKind
                    Dim txt As String = ""

                    If v Is Nothing Then
                        tags.Add(WordTag.Custom(nm, TagKind.Text, ""))
                    ElseIf CustomKind(v, kind, txt) Then
                        tags.Add(WordTag.Custom(nm, kind, txt))
                    Else
                        ' A value of a type not mapped by CustomKind is kept as a read-only fact,
                        ' holding the element's raw text.
                        facts.Add(New WordFact("Custom (other types)", nm, v.Value))
                    End If
                Next
            End If

            ' The document facts are appended after any custom-property facts.
            AddFacts(facts, core, app, pkg)

            Return New WordTagSet(tags, facts, "docx")
        End Function

        ''' <summary>The kind of a custom tag's value in the ".docx". Returns whether it can be given as a tag (True) or must be given as a fact (False).</summary>
        Friend Shared Function CustomKind(v As XElement, ByRef kind As TagKind, ByRef text As String) As Boolean
            ' Only the local name is checked, not the namespace. When the function returns False,
            ' kind and text are left as the caller passed them.
            Select Case v.Name.LocalName
                Case "lpwstr", "lpstr", "bstr"
                    kind = TagKind.Text : text = v.Value
                Case "i1", "i2", "i4", "i8", "int", "ui1", "ui2", "ui4", "ui8", "uint",
                     "r4", "r8", "decimal"
                    kind = TagKind.Number : text = v.Value
                Case "bool"
                    kind = TagKind.YesNo
                    ' Booleans are normalized: "1" or "True" in any case gives "true", and every
                    ' other value, "0" included, gives "false".
                    text = If(v.Value = "1" OrElse v.Value.ToLowerInvariant() = "true",
                        "true", "false")
                Case "filetime", "date"
                    kind = TagKind.Date : text = v.Value
                Case Else
                    Return False
            End Select
            Return True
        End Function

        ''' <summary>
        ''' The input is parsed as UTC, with AssumeUniversal for strings without an offset. It is
        ''' then converted to local time and formatted with "g", the short date and short time of
        ''' the current culture. Unparsable input, Nothing included, is returned unchanged.
        ''' </summary>
        Private Shared Function Shown(date_ As String) As String
            Dim value As DateTime
            If DateTime.TryParse(date_, CultureInfo.InvariantCulture,
                                 DateTimeStyles.AdjustToUniversal Or
                                 DateTimeStyles.AssumeUniversal, value) _
                Then _
                Return value.ToLocalTime().ToString("g", CultureInfo.CurrentCulture)
            Return date_
        End Function

        Private Shared Sub AddFacts(facts As List(Of WordFact), core As XDocument,
                                    app As XDocument, pkg As DocxPackage)
            ' VB string comparison treats Nothing as equal to "", so absent elements (Nothing via
            ' ?.) and empty values add no fact.
            Dim add As Action(Of String, String, String) =
                Sub(group As String, caption As String, value As String) _
                    If value <> "" Then facts.Add(New WordFact(group, caption, value))

            If core IsNot Nothing Then
                add("Document", "Created", Shown(core.Root.Element(DCTerms + "created")?.Value))
                add("Document", "Modified", Shown(core.Root.Element(DCTerms + "modified")?.Value))
                add("Document", "Last modified by", core.Root.Element(CP + "lastModifiedBy")?.Value)
                add("Document", "Revision", core.Root.Element(CP + "revision")?.Value)
                add("Document", "Last printed", Shown(core.Root.Element(CP + "lastPrinted")?.Value))
                add("Document", "Language", core.Root.Element(DC + "language")?.Value)
            End If

            If app IsNot Nothing Then
                Dim time As String = app.Root.Element(EP + "TotalTime")?.Value
                ' The element's presence is checked, not its content, and the value is shown as
                ' minutes: "42" becomes "42 min".
                If time IsNot Nothing _
                    Then add("Document", "Editing time", time & " min")
                add("Document", "Template", app.Root.Element(EP + "Template")?.Value)
                Dim prog As String = app.Root.Element(EP + "Application")?.Value
                Dim vers As String = app.Root.Element(EP + "AppVersion")?.Value
                ' A missing Application value concatenates as empty. If both elements are missing
                ' the result is "" and no fact is added; if only the version is present, the value
                ' starts with a space.
                add("Document", "Program", prog & If(vers IsNot Nothing, " " & vers, ""))

                ' Each statistic is parsed as a Long and shown with group separators of the
                ' current culture, so "12345" becomes "12,345" under an English culture.
                ' Non-numeric or missing counts are skipped.
                For Each kv In {
                    (Name:="Pages", Caption:="Pages"),
                    (Name:="Words", Caption:="Words"),
                    (Name:="Characters", Caption:="Characters"),
                    (Name:="CharactersWithSpaces", Caption:="Characters (with spaces)"),
                    (Name:="Lines", Caption:="Lines"),
                    (Name:="Paragraphs", Caption:="Paragraphs")}
                    Dim txt As String = app.Root.Element(EP + kv.Name)?.Value
                    Dim n As Long
                    If txt IsNot Nothing AndAlso Long.TryParse(txt, n) _
                        Then _
                        add("Content", kv.Caption,
                            n.ToString("N0", CultureInfo.CurrentCulture))
                Next
            End If
        End Sub
    End Class
End Namespace
