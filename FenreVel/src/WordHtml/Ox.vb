Imports System.Globalization
Imports System.IO.Compression
Imports System.Xml.Linq

Namespace WordHtml

    ''' <summary>The namespaces of the WordprocessingML world, and small XML helpers.</summary>
    Friend Module Ox

        ''' <summary>
        ''' Relationship type URIs, compared with the Type attribute of entries in a part's rels.
        ''' </summary>
        Public Const RelImage      As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/image"
        Public Const RelHyperlink  As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/hyperlink"
        Public Const RelComments   As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/comments"
        Public Const RelFootnotes  As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/footnotes"
        Public Const RelEndnotes   As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/endnotes"
        Public Const RelNumbering  As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/numbering"
        Public Const RelStyles     As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/styles"
        Public Const RelTheme      As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/theme"
        Public Const RelSettings   As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/settings"
        Public Const RelOfficeDocument As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"

        ''' <summary>
        ''' Content types written to Override entries of [Content_Types].xml.
        ''' </summary>
        Public Const ContentComments  As String = "application/vnd.openxmlformats-officedocument.wordprocessingml.comments+xml"
        Public Const ContentFootnotes As String = "application/vnd.openxmlformats-officedocument.wordprocessingml.footnotes+xml"
        Public Const ContentEndnotes  As String = "application/vnd.openxmlformats-officedocument.wordprocessingml.endnotes+xml"
        Public Const ContentNumbering As String = "application/vnd.openxmlformats-officedocument.wordprocessingml.numbering+xml"

        ''' <summary>
        ''' Element and attribute names are built as W + "p" and so on. The other namespaces cover
        ''' the extension, math, compatibility, drawing and VML markup a document can carry.
        ''' </summary>
        Public ReadOnly W   As XNamespace = CType("http://schemas.openxmlformats.org/wordprocessingml/2006/main", XNamespace)
        Public ReadOnly R   As XNamespace = CType("http://schemas.openxmlformats.org/officeDocument/2006/relationships", XNamespace)
        Public ReadOnly W14 As XNamespace = CType("http://schemas.microsoft.com/office/word/2010/wordml", XNamespace)
        Public ReadOnly W15 As XNamespace = CType("http://schemas.microsoft.com/office/word/2012/wordml", XNamespace)
        Public ReadOnly M   As XNamespace = CType("http://schemas.openxmlformats.org/officeDocument/2006/math", XNamespace)
        Public ReadOnly MC  As XNamespace = CType("http://schemas.openxmlformats.org/markup-compatibility/2006", XNamespace)
        Public ReadOnly WP  As XNamespace = CType("http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing", XNamespace)
        Public ReadOnly A   As XNamespace = CType("http://schemas.openxmlformats.org/drawingml/2006/main", XNamespace)
        Public ReadOnly PIC As XNamespace = CType("http://schemas.openxmlformats.org/drawingml/2006/picture", XNamespace)
        Public ReadOnly V   As XNamespace = CType("urn:schemas-microsoft-com:vml", XNamespace)
        Public ReadOnly WPS As XNamespace = CType("http://schemas.microsoft.com/office/word/2010/wordprocessingShape", XNamespace)
        ''' <summary>
        ''' Package-level namespaces for rels and content-type parts, plus the reserved xml and
        ''' xmlns namespaces.
        ''' </summary>
        Public ReadOnly PkgRel As XNamespace = CType("http://schemas.openxmlformats.org/package/2006/relationships", XNamespace)
        Public ReadOnly CT     As XNamespace = CType("http://schemas.openxmlformats.org/package/2006/content-types", XNamespace)
        Public ReadOnly XmlNs  As XNamespace = CType("http://www.w3.org/XML/1998/namespace", XNamespace)
        Public ReadOnly Xmlns_ As XNamespace = CType("http://www.w3.org/2000/xmlns/", XNamespace)


        ''' <summary>An element's w:val as a string (empty when it is absent).</summary>
        Public Function Val(el As XElement) As String
            ' Nothing and a missing w:val both give "", so a chained Element lookup can be passed
            ' straight in. An unprefixed val attribute is not read.
            If el Is Nothing Then Return ""
            Dim a = el.Attribute(W + "val")
            Return If(a Is Nothing, "", a.Value)
        End Function

        ''' <summary>Any w:xxx attribute as a string.</summary>
        Public Function WAttr(el As XElement, name As String) As String
            ' Same null tolerance as Val, for any attribute in the W namespace.
            If el Is Nothing Then Return ""
            Dim a = el.Attribute(W + name)
            Return If(a Is Nothing, "", a.Value)
        End Function

        ''' <summary>The OOXML toggle reading for b, i, u, strike: 1 = on, -1 = off, 0 = not set.</summary>
        Public Function Toggle(el As XElement) As Integer
            ' An absent element gives 0. A present one without w:val is on, since the element
            ' alone switches the property. Only "0", "false" and "off", in any case, turn it off,
            ' and every other value counts as on.
            If el Is Nothing Then Return 0
            Dim v = Val(el)
            If v = "" Then Return 1
            Select Case v.ToLowerInvariant()
                Case "0", "false", "off" : Return -1
                Case Else : Return 1
            End Select
        End Function

        ''' <summary>Twips → a string in points ("12", "10.5").</summary>
        Public Function Pt(twips As Double) As String
            ' A twip is a twentieth of a point, so 210 gives "10.5", 240 gives "12" and 215 gives
            ' "10.75". Invariant culture keeps the dot as decimal separator whatever the machine's
            ' locale.
            Return Math.Round(twips / 20.0, 2).ToString("0.##", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' An integer parse is tried first so "12" needs no rounding. "12.0" or "1e2" then go
        ''' through Double and CInt, which rounds halves to even, so "2.5" gives 2. Nothing, "" and
        ''' other text give fallback.
        ''' </summary>
        Public Function ToInt(s As String, Optional fallback As Integer = 0) As Integer
            Dim i As Integer
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then Return i
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return CInt(d)
            Return fallback
        End Function

        ''' <summary>
        ''' Escapes text content only and leaves quotes alone. The ampersand is replaced first so
        ''' the entities added for &lt; and &gt; are not escaped again. A string with nothing to
        ''' escape comes back unchanged.
        ''' </summary>
        Public Function Esc(s As String) As String
            If s Is Nothing OrElse s.Length = 0 Then Return ""
            If s.IndexOfAny({"&"c, "<"c, ">"c}) < 0 Then Return s
            Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

        ''' <summary>
        ''' For double-quoted attribute values. Apostrophes are not escaped.
        ''' </summary>
        Public Function EscAttr(s As String) As String
            If s Is Nothing Then Return ""
            Return Esc(s).Replace("""", "&quot;")
        End Function

        ''' <summary>
        ''' Gives the local names of the direct children, prefixes dropped, joined by commas, such
        ''' as "pPr,r,r". Unlike Val, it expects a non-null element.
        ''' </summary>
        Public Function ChildNames(el As XElement) As String
            Return String.Join(",", el.Elements().Select(Function(x) x.Name.LocalName))
        End Function

    End Module
End Namespace
