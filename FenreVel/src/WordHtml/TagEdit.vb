Imports System.Globalization
Imports System.Xml.Linq

Namespace WordHtml
''' <summary>Writes changed WordTags into the metadata parts through one
''' PartEditor, so a batch of tag edits lands as a single part rewrite per
''' part.  It touches only what the tags change - document.xml is never read
''' here, the body is byte-identical.</summary>
Friend NotInheritable Class TagEdit

    Private ReadOnly _pkg As DocxPackage
    Private ReadOnly _editor As PartEditor
    Private CoreDoc, AppDoc, CustomDoc As XDocument
    Private ReadOnly CoreName, AppName, CustomName As String
    Private CoreMade, AppMade, CustomMade As Boolean
    Private CoreTouched, AppTouched, CustomTouched As Boolean

    Public Sub New(pkg As DocxPackage, editor As PartEditor)
        _pkg = pkg
        _editor = editor
        ' Each part name comes from the package relationship of that type, so a package that keeps
        ' its metadata at a non-standard path is edited in place.
        CoreName = Pick(WordTags.RelCore, "docProps/core.xml")
        AppName = Pick(WordTags.RelExtended, "docProps/app.xml")
        CustomName = Pick(WordTags.RelCustom, "docProps/custom.xml")
        ' Each part is loaded once, here. Every edit in the batch works on these in-memory
        ' documents, and Commit writes them back.
        If pkg.Has(CoreName) Then CoreDoc = pkg.Xml(CoreName)
        If pkg.Has(AppName) Then AppDoc = pkg.Xml(AppName)
        If pkg.Has(CustomName) Then CustomDoc = pkg.Xml(CustomName)
    End Sub

    ' Fall back to the conventional path only when the package names no part.
    Private Function Pick(relType As String, fallback As String) As String
        Dim fromPkg = WordTags.PartOf(_pkg, relType, fallback)
        ' An empty result still falls back, even though the fallback was already handed to PartOf.
        Return If(fromPkg = "", fallback, fromPkg)
    End Function

    ' A document missing a part entirely is given a fresh, empty one - these
    ' parts are optional in OOXML.  The part is registered with the editor
    ' separately, and only once a tag actually lands there, so a no-op Apply
    ' leaves the package untouched.
    Private Function Core() As XDocument
        If CoreDoc Is Nothing Then
            CoreDoc = New XDocument(New XElement(WordTags.CP + "coreProperties",
                New XAttribute(XNamespace.Xmlns + "cp", WordTags.CP.NamespaceName),
                New XAttribute(XNamespace.Xmlns + "dc", WordTags.DC.NamespaceName),
                New XAttribute(XNamespace.Xmlns + "dcterms", WordTags.DCTerms.NamespaceName),
                New XAttribute(XNamespace.Xmlns + "xsi", WordTags.XSI.NamespaceName)))
            CoreMade = True
        End If
        CoreTouched = True
        Return CoreDoc
    End Function

    Private Function App() As XDocument
        If AppDoc Is Nothing Then
            AppDoc = New XDocument(New XElement(WordTags.EP + "Properties",
                New XAttribute(XNamespace.Xmlns + "vt", WordTags.VT.NamespaceName)))
            AppMade = True
        End If
        AppTouched = True
        Return AppDoc
    End Function

    Private Function Custom() As XDocument
        If CustomDoc Is Nothing Then
            CustomDoc = New XDocument(New XElement(WordTags.CUST + "Properties",
                New XAttribute(XNamespace.Xmlns + "vt", WordTags.VT.NamespaceName)))
            CustomMade = True
        End If
        CustomTouched = True
        Return CustomDoc
    End Function

    ''' <summary>Writes the changed tags; returns True iff something changed.
    ''' Tags that are neither custom nor standard are skipped.</summary>
    Public Function Apply(changed As IEnumerable(Of WordTag)) As Boolean
        Dim any As Boolean = False
        For Each tag In changed
            ' Only keys with the custom: prefix (any case) are custom. Every other key goes to
            ' SetStandard, which returns False for a key it doesn't know.
            If tag.Key.StartsWith("custom:", StringComparison.OrdinalIgnoreCase) Then
                If SetCustom(tag) Then any = True
            ElseIf SetStandard(tag) Then
                any = True
            End If
        Next
        Return any
    End Function

    Private Function SetStandard(tag As WordTag) As Boolean
        ' Standard keys match case-insensitively, and the first definition with that key wins.
        Dim def = WordTags.Standards.FirstOrDefault(Function(s) String.Equals(s.Key, tag.Key, StringComparison.OrdinalIgnoreCase))
        If def Is Nothing Then Return False
        Dim value = If(tag.Value, "")
        ' This reads the part as loaded, without creating it. When the part is absent, srcDoc is
        ' Nothing, so existing is Nothing too.
        Dim srcDoc = If(def.Part = "c"c, CoreDoc, AppDoc)
        Dim existing = srcDoc?.Root.Element(def.Name)
        ' Already what it should be; write nothing.
        If If(existing Is Nothing, "", existing.Value) = value Then Return False
        ' Empty means remove the tag again; removing nothing that isn't there is
        ' a no-op.  Checked before Core()/App() would materialise the part.
        If value = "" AndAlso existing Is Nothing Then Return False
        ' existing was found in the same document that Core()/App() return, so removing or editing
        ' it changes the part that Commit writes.
        Dim doc = If(def.Part = "c"c, Core(), App())
        If value = "" Then
            existing.Remove()          ' a property emptied is a property removed
        ElseIf existing Is Nothing Then
            doc.Root.Add(New XElement(def.Name, value))
        Else
            existing.Value = value
        End If
        Return True
    End Function

    Private Function SetCustom(tag As WordTag) As Boolean
        ' "custom:" is seven characters long, so this leaves the bare property name. For example,
        ' "Custom:Client" gives "Client".
        Dim name = tag.Key.Substring(7)
        Dim existing = CustomDoc?.Root.Elements(WordTags.CUST + "property").
            FirstOrDefault(Function(p) CStr(p.Attribute("name")) = name)
        ' For custom tags, removal is driven by tag.Remove and not by an empty value. An empty
        ' text tag with Remove False writes an empty property.
        If tag.Remove Then
            If existing Is Nothing Then Return False
            ' Called only to mark the part as touched. existing already belongs to CustomDoc.
            Custom()
            existing.Remove()
            Return True
        End If
        Dim val = ValueElement(tag)
        If val Is Nothing Then Return False
        Dim vElem As XElement
        If existing IsNot Nothing Then
            vElem = existing.Elements().FirstOrDefault()
            ' Both the vt type and the text must match to skip the write. Text "5" changing from
            ' lpwstr to i4 still rewrites the property.
            If vElem IsNot Nothing AndAlso vElem.Name = val.Name AndAlso vElem.Value = val.Value Then Return False
            Custom()
            existing.RemoveNodes()
            existing.Add(val)
        Else
            Dim doc = Custom()
            ' nextPid starts at 1, so the new pid is never below 2 and is one above the highest
            ' pid read.
            Dim nextPid = 1
            For Each p In doc.Root.Elements(WordTags.CUST + "property")
                nextPid = Math.Max(nextPid, Ox.ToInt(CStr(p.Attribute("pid")), 0))
            Next
            doc.Root.Add(New XElement(WordTags.CUST + "property",
                New XAttribute("fmtid", WordTags.CustomFmtId),
                New XAttribute("pid", nextPid + 1),
                New XAttribute("name", name),
                val))
        End If
        Return True
    End Function

    ' The canonical ECMA-376 vt: value element, typed by the tag's kind.
    Private Shared Function ValueElement(tag As WordTag) As XElement
        Dim t = If(tag.Value, "")
        Select Case tag.Kind
            Case TagKind.Number
                Dim d As Double
                ' Text that doesn't parse returns Nothing, and SetCustom then skips the tag.
                If Not Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return Nothing
                Dim i As Integer
                ' Whole numbers in Int32 range become vt:i4; anything else becomes vt:r8 in
                ' round-trip form. For example, "42" gives i4 42, while "3.5" and "3000000000"
                ' give r8.
                If Int32.TryParse(t, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                    Return New XElement(WordTags.VT + "i4", i.ToString(CultureInfo.InvariantCulture))
                End If
                Return New XElement(WordTags.VT + "r8", d.ToString("R", CultureInfo.InvariantCulture))
            Case TagKind.Date
                Dim dt As Date
                ' Text without an offset is taken as UTC, and text with one is converted to UTC.
                ' Fractions of a second are dropped on output.
                If Not Date.TryParse(t, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dt) Then Return Nothing
                Return New XElement(WordTags.VT + "filetime", dt.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture))
            Case TagKind.YesNo
                Return New XElement(WordTags.VT + "bool",
                    If(t.ToLowerInvariant() = "true" OrElse t = "1" OrElse t.ToLowerInvariant() = "yes", "true", "false"))
            Case Else
                Return New XElement(WordTags.VT + "lpwstr", t)
        End Select
    End Function

    ''' <summary>Moves dcterms:modified to now.  Under WordLike, cp:lastModifiedBy
    ''' is set too when a user is given (never invented: with no user it stays),
    ''' and cp:revision is bumped if the document tracks it.</summary>
    Public Sub Stamp(policy As StampPolicy, user As String)
        ' Stamp never creates the core part, so a package without one stays without.
        If policy = StampPolicy.None OrElse CoreDoc Is Nothing Then Return
        Dim r = CoreDoc.Root
        Dim now = Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)
        Dim mod_ = r.Element(WordTags.DCTerms + "modified")
        If mod_ Is Nothing Then
            ' The type attribute is required on dcterms:modified; W3CDTF matches the format of
            ' now.
            mod_ = New XElement(WordTags.DCTerms + "modified", New XAttribute(WordTags.XSI + "type", "dcterms:W3CDTF"))
            r.Add(mod_)
        End If
        mod_.Value = now
        CoreTouched = True
        If policy = StampPolicy.WordLike Then
            If user <> "" Then
                Dim lm = r.Element(WordTags.CP + "lastModifiedBy")
                If lm Is Nothing Then
                    r.Add(New XElement(WordTags.CP + "lastModifiedBy", user))
                Else
                    lm.Value = user
                End If
            End If
            Dim rev = r.Element(WordTags.CP + "revision")
            Dim n As Integer
            ' The revision is bumped only when it is present and an integer, so "7" becomes "8". A
            ' missing or non-numeric revision is left alone.
            If rev IsNot Nothing AndAlso Integer.TryParse(rev.Value, n) Then
                rev.Value = (n + 1).ToString(CultureInfo.InvariantCulture)
            End If
        End If
    End Sub

    ''' <summary>Register with the editor the metadata parts changed in this
    ''' batch - and only those; a part made here is also added to the package.</summary>
    Public Sub Commit()
        ' A part is written only if this batch touched it. EnsurePackagePart runs only for a part
        ' made here, since an existing part already has its content type and relationship.
        If CoreTouched AndAlso CoreDoc IsNot Nothing Then
            _editor.SetXml(CoreName, CoreDoc)
            If CoreMade Then _editor.EnsurePackagePart(CoreName, WordTags.CtCore, WordTags.RelCore)
        End If
        If AppTouched AndAlso AppDoc IsNot Nothing Then
            _editor.SetXml(AppName, AppDoc)
            If AppMade Then _editor.EnsurePackagePart(AppName, WordTags.CtExtended, WordTags.RelExtended)
        End If
        If CustomTouched AndAlso CustomDoc IsNot Nothing Then
            _editor.SetXml(CustomName, CustomDoc)
            If CustomMade Then _editor.EnsurePackagePart(CustomName, WordTags.CtCustom, WordTags.RelCustom)
        End If
    End Sub

End Class
End Namespace
